''' <summary>
''' A caller of the library: an ADO connection to the database named by the ODBC connection string
''' of OBSATIX_ODBC (scripts/example.sh points it at the local MariaDB), a small table written and
''' read back, then a schedule's description and whether it may run now.
''' </summary>
Module Program
    Sub Main()
        Dim cn As ADODB.Connection = ADOTools.CreateADOCnx(Environment.GetEnvironmentVariable("OBSATIX_ODBC"))
        cn.Execute("DROP TABLE IF EXISTS example_cities")
        cn.Execute("CREATE TABLE example_cities (code VARCHAR(5), name VARCHAR(40))")
        cn.Execute("INSERT INTO example_cities VALUES ('75', 'Paris'), ('69', 'Lyon'), ('13', 'Marseille')")

        Dim dt As DataTable = ADOTools.QueryToDataTable("SELECT code, name FROM example_cities ORDER BY code", cn)
        For Each row As DataRow In dt.Rows
            Console.WriteLine(row("code") & " " & row("name"))
        Next
        Console.WriteLine("GetSelect: " & ADOTools.GetSelect(cn, "SELECT name FROM example_cities WHERE code = '75'"))

        Dim schedule As New ExecutionProperties
        schedule.ExecutionType = ExecutionProperties.Exec_Type.Regulier
        schedule.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
        schedule.FreqScan = 5
        Console.WriteLine("Schedule: " & schedule.ToString() & " / isExecutable: " & schedule.isExecutable())
    End Sub
End Module
