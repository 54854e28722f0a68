''' <summary>ADOTools' ADO jobs (25-29, 32) on MariaDB through the ADODB stand-in, MySQL server type.</summary>
Public Class AdoTests
    Private Const MySQL As ADOTools.en_DataServerTypes = ADOTools.en_DataServerTypes.MySQL

    Private Shared Function Cnx() As ADODB.Connection
        Return ADOTools.CreateADOCnx(TestEnv.OdbcString)
    End Function

    ''' <summary>A fresh table ado_t (id, name, qty, price) holding three rows.</summary>
    Private Shared Function CnxWithTable() As ADODB.Connection
        Dim cn = Cnx()
        cn.Execute("DROP TABLE IF EXISTS ado_t; CREATE TABLE ado_t (id int PRIMARY KEY, name varchar(20) NULL, qty int, price decimal(10,2), dt datetime); " &
                   "INSERT INTO ado_t VALUES (1, 'un', 10, 1.5, '2020-01-02 03:04:05'), (2, 'deux', 20, 2.25, NULL), (3, NULL, 30, 3, NULL)")
        Return cn
    End Function

    <Fact>
    Public Sub Job29_SelectsAndDataTable()
        Dim cn = CnxWithTable()
        Assert.Equal("deux", ADOTools.GetSelect(cn, "SELECT name FROM ado_t WHERE id = 2"))
        Assert.Equal("", ADOTools.GetSelect(cn, "SELECT name FROM ado_t WHERE id = 99"))
        Dim col = ADOTools.GetSelectToCollection(cn, "SELECT qty FROM ado_t ORDER BY id")
        Assert.Equal({10, 20, 30}, col.Cast(Of Object).Select(Function(v) CInt(v)).ToArray())

        Dim dt = ADOTools.QueryToDataTable(cn, "SELECT * FROM ado_t ORDER BY id", "T")
        Assert.Equal("T", dt.TableName)
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(GetType(Integer), dt.Columns("id").DataType)
        Assert.Equal(GetType(Decimal), dt.Columns("price").DataType)
        Assert.Equal(GetType(Date), dt.Columns("dt").DataType)
        Assert.Equal(#1/2/2020 3:04:05 AM#, dt.Rows(0)("dt"))
        Assert.True(IsDBNull(dt.Rows(2)("name")))
        Assert.Equal("deux", dt.Select("id = 2")(0)("name"))
        cn.Execute("DROP TABLE ado_t")
    End Sub
End Class
