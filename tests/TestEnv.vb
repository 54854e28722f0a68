Imports System.Data.Odbc

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: the MariaDB connection strings that scripts/env.sh exports.</summary>
Public Module TestEnv
    ''' <summary>
    ''' Nothing when OBSATIX_ODBC is not set; tests that need MariaDB then fail when the connection
    ''' is opened.
    ''' </summary>
    Public ReadOnly Property OdbcString As String
        Get
            Return Environment.GetEnvironmentVariable("OBSATIX_ODBC")
        End Get
    End Property

    Public ReadOnly Property OdbcString2 As String
        Get
            Return Environment.GetEnvironmentVariable("OBSATIX_ODBC2")
        End Get
    End Property

    Public Function OpenOdbc(Optional pSecond As Boolean = False) As OdbcConnection
        ' pSecond picks the OBSATIX_ODBC2 string; the connection comes back open, and the caller
        ' must dispose it.
        Dim cn As New OdbcConnection(If(pSecond, OdbcString2, OdbcString))
        cn.Open()
        Return cn
    End Function
End Module
