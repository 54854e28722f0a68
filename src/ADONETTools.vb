' Runs SQL through ADO.NET against SQL Server, OLE DB and ODBC connections: building connection
' strings, opening connections, executing statements and scripts, and reading one value, a table
' or a row-exists test. It also checks for tables, procedures, functions and views in the catalogs
' of SQL Server, HANA or MySQL. Most operations come as three overloads, one per provider, which
' differ only in their command and adapter classes. CopyTable moves a table row by row between two
' ODBC connections, with one literal INSERT per row, and reports failures through the shared
' LastError fields or a collection the caller supplies. Background_Execute runs ODBC statements
' one at a time under a shared lock and publishes the outcome in Background_Execute_Return and
' LastErrorString. The nested Statement class keeps a shared registry of named ODBC commands: a
' caller creates one with Add, may prepare it, binds values with SetParams and then executes it.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Windows.Forms

Public Class ADONETTools
    ''' <summary>
    ''' LastErrorNum, LastErrorString and LastErrorSource are shared by all callers and overwritten
    ''' by CopyTable's error handler; Proc_Background_Execute sets only the string and the source.
    ''' </summary>
    Public Shared LastErrorNum As Integer
    Public Shared LastErrorString As String
    Public Shared LastErrorSource As String
    Public Shared OptimizationMode As enumModes = enumModes.ModeCompatible

    ''' <summary>
    ''' Runs the statement on the calling thread by calling Proc_Background_Execute directly; the
    ''' outcome is read afterwards from Background_Execute_Return and LastErrorString, and a
    ''' concurrent caller waits on Background_Execute_Lock.
    ''' </summary>
    Public Shared Sub Background_Execute(ByRef ADOdestination As OdbcConnection, ReqSql As String)
        Proc_Background_Execute(ADOdestination, ReqSql)
    End Sub
    ''' <summary>
    ''' Status of the most recent Proc_Background_Execute run: Running while the statement executes,
    ''' then Ok or Failed.
    ''' </summary>
    Public Shared Background_Execute_Return As enBackground_Execute_Return
    ''' <summary>
    ''' Lock object that serialises every Proc_Background_Execute run, so the status and error
    ''' fields describe one statement at a time.
    ''' </summary>
    Public Shared Background_Execute_Lock As New Object

    ''' <summary>
    ''' Collapses each versioned SQL Server value to MSSQL and passes HANADB and MySQL through,
    ''' while ACCESS and any other value throw. For example MSSQL2016 (10) maps to
    ''' en_DataServerTypesSimple.MSSQL (1).
    ''' </summary>
    Public Shared Function SimplifiedServerType(pServerType As en_DataServerTypes) As en_DataServerTypesSimple
        Select Case pServerType

            Case en_DataServerTypes.MSSQL, en_DataServerTypes.MSSQL2005, en_DataServerTypes.MSSQL2008, en_DataServerTypes.MSSQL2012, en_DataServerTypes.MSSQL2014,
                 en_DataServerTypes.MSSQL2016, en_DataServerTypes.MSSQL2017, en_DataServerTypes.MSSQL2019
                Return en_DataServerTypesSimple.MSSQL

            Case en_DataServerTypes.HANADB
                Return en_DataServerTypesSimple.HANADB

            Case en_DataServerTypes.MySQL
                Return en_DataServerTypesSimple.MySQL


            Case Else
                Throw New Exception("ADOTools.SimplifiedServerType : Le type de serveur '" & pServerType.ToString & "' n'est pas géré.")
        End Select
    End Function

    ''' <summary>
    ''' Builds a provider-specific connection string. The provider is chosen by comparing the full
    ''' name of pCnxType, so only SqlConnection and OdbcConnection are accepted and any other type,
    ''' OLE DB included, throws.
    ''' </summary>
    Public Shared Function GetConnectionStringFromParameters(pCnxType As Type, pServer As String, pLogin As String, pPassword As String, pAuthWin As Boolean, Optional pDB As String = Nothing, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL2012) As String
        Dim ConnectionString As String = ""
        Dim StrBD As String = ""

        Select Case pCnxType.FullName
            Case GetType(System.Data.SqlClient.SqlConnection).FullName
                ' In the SqlClient branch, Windows authentication uses SSPI with no credentials;
                ' otherwise User ID and Password are embedded. Initial Catalog is appended only
                ' when pDB is not Nothing, so an empty string still adds "Initial Catalog=" with
                ' no name.
                If pAuthWin Then
                    ConnectionString = "Integrated Security=SSPI;Data Source=" & pServer
                    StrBD = "Initial Catalog=" & pDB
                Else
                    ConnectionString = "Data Source=" & pServer & ";User ID=" & pLogin & ";Password=" & pPassword
                    StrBD = "Initial Catalog=" & pDB
                End If
                If pDB IsNot Nothing Then ConnectionString = ConnectionString & ";" & StrBD
                Return ConnectionString

            Case GetType(System.Data.Odbc.OdbcConnection).FullName
                ' The ODBC branch works on copies, so the HANA rewrite below leaves pServer and
                ' pDB unchanged.
                Dim pServerName As String = pServer
                Dim pDBName As String = pDB
                Dim pHANALegacyMode As Boolean = False

                ' A server given as "db@host:30013" is split at the first "@". For
                ' "DB1@hana01:30013", pServerName becomes "hana01:30013;DATABASENAME=DB1", and the
                ' server type is forced to HANADB whatever the caller passed.
                If pServerName.Contains(":30013") AndAlso pServerName.Contains("@") Then
                    ' HANA 2.0
                    pServerName = pServerName.Substring(pServerName.IndexOf("@") + 1) & ";DATABASENAME=" & pServerName.Substring(0, pServerName.IndexOf("@"))
                    pHANALegacyMode = True
                    pServerType = en_DataServerTypes.HANADB
                End If

                ' This prefix survives only for the SQL Server drivers; the HANADB case below
                ' replaces the whole string, so a HANA string always carries UID and PWD
                ' placeholders.
                If pAuthWin Then
                    ConnectionString = "Trusted_Connection=yes;Server=$[SERVER]"
                Else
                    ConnectionString = "Server=$[SERVER];Uid=$[Login];Pwd=$[Password]"
                End If

                ' The driver follows the version: Native Client 10.0 for 2008, 11.0 for 2012
                ' and later, SQL Native Client for MSSQL and 2005. MySQL and ACCESS reach Case Else
                ' and throw.
                Select Case pServerType
                    Case en_DataServerTypes.MSSQL2008
                        ConnectionString = "Driver={SQL Server Native Client 10.0};" & ConnectionString
                        StrBD = "Database=$[DB]"
                    Case en_DataServerTypes.MSSQL2012, en_DataServerTypes.MSSQL2014, en_DataServerTypes.MSSQL2016,
                         en_DataServerTypes.MSSQL2017, en_DataServerTypes.MSSQL2019
                        ConnectionString = "Driver={SQL Server Native Client 11.0};" & ConnectionString
                        StrBD = "Database=$[DB]"
                    Case en_DataServerTypes.MSSQL, en_DataServerTypes.MSSQL2005
                        ConnectionString = "Driver={SQL Native Client};" & ConnectionString
                        StrBD = "Database=$[DB]"
                    Case en_DataServerTypes.HANADB
                        ' The HANA driver name follows the process bitness: HDBODBC for 64-bit,
                        ' HDBODBC32 for 32-bit.
                        If Objets.Is64BitProcess Then
                            ConnectionString = "DRIVER={HDBODBC};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                        Else
                            ConnectionString = "DRIVER={HDBODBC32};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                        End If
                        StrBD = "DATABASE=$[DB]"
                    Case Else
                        Throw New Exception("ADOTools.GetConnectionStringFromParameters : Le type de serveur '" & pServerType.ToString & "'n'est pas géré.")
                End Select

                ' Placeholders are filled after the driver choice so that every template shares
                ' one substitution. For the HANA example this gives
                ' "DRIVER={HDBODBC};UID=$[Login];PWD=$[Password];SERVERNODE=hana01:30013;DATABASENAME=DB1"
                ' before the credentials are filled in.
                ConnectionString = ConnectionString.Replace("$[SERVER]", pServerName)

                ' Unlike the SqlClient branch, the database clause is skipped both for Nothing and
                ' for an empty pDB.
                If Not String.IsNullOrEmpty(pDBName) Then ConnectionString = (ConnectionString & ";" & StrBD).Replace("$[DB]", pDBName)

                ' Login and password are substituted only when pAuthWin is False.
                If pAuthWin = False Then
                    ConnectionString = ConnectionString.Replace("$[Login]", pLogin).Replace("$[Password]", pPassword)
                End If

                Return ConnectionString
            Case Else
                Throw New Exception("ADONETTools.GetConnectionStringFromParameters : Le type de connexion '" & pCnxType.ToString & "'n'est pas géré !")
        End Select
    End Function
    ''' <summary>
    ''' pServerType is left at its default MSSQL2012. An ODBC connection built here therefore
    ''' gets the Native Client 11.0 driver unless pServer has the HANA "db@host:30013" form.
    ''' </summary>
    Public Shared Function CreateADONETCnx(pCnxType As Type, pServer As String, pLogin As String, pPassword As String, pAuthWin As Boolean, Optional pDB As String = Nothing) As System.Data.IDbConnection
        ' Builds the string with the default server type, then delegates to the string overload,
        ' which opens the connection.
        Dim ConnectionString As String = GetConnectionStringFromParameters(pCnxType, pServer, pLogin, pPassword, pAuthWin, pDB)
        Return CreateADONETCnx(pCnxType, ConnectionString)
    End Function
    ''' <summary>
    ''' Instantiates pCnxType through its constructor that takes a connection string and opens the
    ''' connection before returning. The caller therefore receives an open connection and owns
    ''' closing it; a failure to open propagates.
    ''' </summary>
    Public Shared Function CreateADONETCnx(pCnxType As Type, pCnxString As String) As System.Data.IDbConnection
        Dim Cnx As System.Data.IDbConnection = Activator.CreateInstance(pCnxType, pCnxString)
        Cnx.Open()

        Return Cnx
    End Function

    ''' <summary>
    ''' Each SqlExecute overload runs one non-query command. A timeout of -1 keeps the command's
    ''' default, and pIgnoreFail True swallows every exception raised while building or running the
    ''' command.
    ''' </summary>
    Public Shared Sub SqlExecute(pCnx As SqlConnection, pReqSql As String, Optional pCommandTimeout As Int32 = -1, Optional pIgnoreFail As Boolean = False)
        Try
            Dim Command As SqlCommand = New SqlCommand(pReqSql, pCnx)

            If pCommandTimeout <> -1 Then Command.CommandTimeout = pCommandTimeout
            Command.ExecuteNonQuery()

        Catch ex As Exception
            If Not pIgnoreFail Then
                Throw
            End If
        End Try
    End Sub
    Public Shared Sub SqlExecute(pCnx As OleDbConnection, pReqSql As String, Optional pCommandTimeout As Int32 = -1, Optional pIgnoreFail As Boolean = False)
        Try
            Dim Command As OleDbCommand = New OleDbCommand(pReqSql, pCnx)

            If pCommandTimeout <> -1 Then Command.CommandTimeout = pCommandTimeout
            Command.ExecuteNonQuery()

        Catch ex As Exception
            If Not pIgnoreFail Then
                Throw
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The ODBC overload also enlists the command in pCurrentTransaction. Because pIgnoreFail comes
    ''' after that parameter here, a positional caller needs five arguments to ignore failures.
    ''' </summary>
    Public Shared Sub SqlExecute(pCnx As OdbcConnection, pReqSql As String, Optional pCommandTimeout As Int32 = -1, Optional pCurrentTransaction As OdbcTransaction = Nothing, Optional pIgnoreFail As Boolean = False)
        Try
            Dim Command As OdbcCommand = New OdbcCommand(pReqSql, pCnx, pCurrentTransaction)

            If pCommandTimeout <> -1 Then Command.CommandTimeout = pCommandTimeout
            Command.ExecuteNonQuery()
        Catch ex As Exception
            If Not pIgnoreFail Then
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs a script file batch by batch: lines accumulate until one is exactly "GO" after
    ''' trimming, and each batch goes through SqlExecute. pCnx is typed Object, so the overload is
    ''' chosen at run time from the connection's actual type.
    ''' </summary>
    Public Shared Sub SqlExecuteScript(pCnx As Object, pFichierScript As String, Optional pIgnoreErreurs As Boolean = False)
        Dim sb As Text.StringBuilder
        Dim TextLine As String = ""
        Dim srScript As IO.StreamReader = Nothing

        srScript = New IO.StreamReader(pFichierScript)

        ' With pIgnoreErreurs, On Error Resume Next makes a failing statement continue with the
        ' next one, so later batches still run.
        If pIgnoreErreurs = True Then
            On Error Resume Next
        End If
        TextLine = srScript.ReadLine
        Do While TextLine IsNot Nothing
            sb = New Text.StringBuilder
            ' The GO line itself is never sent, and each line is prefixed with a newline, so a
            ' batch starts with a blank line. Lines "CREATE TABLE T (A INT)", "GO", "INSERT INTO T
            ' VALUES (1)" give two batches; the second is sent at end of file with no trailing GO.
            While TextLine IsNot Nothing AndAlso TextLine.Trim <> "GO"
                sb.Append(vbNewLine & TextLine)
                TextLine = srScript.ReadLine
            End While

            ADONETTools.SqlExecute(pCnx, sb.ToString)

            ' Skips past the GO separator. At end of file TextLine is already Nothing, so the
            ' outer loop ends.
            If TextLine IsNot Nothing Then TextLine = srScript.ReadLine
        Loop
        If srScript IsNot Nothing Then
            srScript.Close()
        End If
    End Sub

    ''' <summary>
    ''' Each GetOne overload fills a DataTable with the whole result and uses only the first row:
    ''' column 0 when pField is empty, otherwise the named column, and an unknown name makes the row
    ''' indexer throw. No row or a DBNull gives "". Any other value is converted to String on
    ''' return, so an integer 42 comes back as "42".
    ''' </summary>
    Public Shared Function GetOne(pCnx As SqlConnection, pReqSql As String, Optional pField As String = "") As String
        Dim rs As DataTable = New DataTable
        Dim da As SqlDataAdapter = New SqlDataAdapter(pReqSql, pCnx)
        da.Fill(rs)

        If rs.Rows.Count < 1 Then
            Return ""
        ElseIf pField = "" Then
            If IsDBNull(rs.Rows(0)(0)) Then
                Return ""
            Else
                Return rs.Rows(0)(0)
            End If
        Else
            If IsDBNull(rs.Rows(0)(pField)) Then
                Return ""
            Else
                Return rs.Rows(0)(pField)
            End If
        End If
    End Function
    Public Shared Function GetOne(pCnx As OleDbConnection, pReqSql As String, Optional pField As String = "") As String
        Dim rs As DataTable = New DataTable
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(pReqSql, pCnx)
        da.Fill(rs)

        If rs.Rows.Count < 1 Then
            Return ""
        ElseIf pField = "" Then
            If IsDBNull(rs.Rows(0)(0)) Then
                Return ""
            Else
                Return rs.Rows(0)(0)
            End If
        Else
            If IsDBNull(rs.Rows(0)(pField)) Then
                Return ""
            Else
                Return rs.Rows(0)(pField)
            End If
        End If
    End Function
    Public Shared Function GetOne(pCnx As OdbcConnection, pReqSql As String, Optional pField As String = "") As String
        Dim rs As DataTable = New DataTable
        Dim da As OdbcDataAdapter = New OdbcDataAdapter(pReqSql, pCnx)
        da.Fill(rs)

        If rs.Rows.Count < 1 Then
            Return ""
        ElseIf pField = "" Then
            If IsDBNull(rs.Rows(0)(0)) Then
                Return ""
            Else
                Return rs.Rows(0)(0)
            End If
        Else
            If IsDBNull(rs.Rows(0)(pField)) Then
                Return ""
            Else
                Return rs.Rows(0)(pField)
            End If
        End If
    End Function
    ''' <summary>
    ''' The GetSelect overloads forward unchanged to GetOne.
    ''' </summary>
    Public Shared Function GetSelect(pCnx As SqlConnection, pReqSql As String, Optional pField As String = "") As String
        Return ADONETTools.GetOne(pCnx, pReqSql, pField)
    End Function
    Public Shared Function GetSelect(pCnx As OleDbConnection, pReqSql As String, Optional pField As String = "") As String
        Return ADONETTools.GetOne(pCnx, pReqSql, pField)
    End Function
    Public Shared Function GetSelect(pCnx As OdbcConnection, pReqSql As String, Optional pField As String = "") As String
        Return ADONETTools.GetOne(pCnx, pReqSql, pField)
    End Function

    ''' <summary>
    ''' Each QueryToDataTable overload fills a new table, named pTableName when one is given. The
    ''' data adapter opens a closed connection for the fill and closes it again, so pCnx need not be
    ''' open here.
    ''' </summary>
    Public Shared Function QueryToDataTable(pCnx As SqlConnection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Dim rs As DataTable
        If pTableName <> "" Then
            rs = New DataTable(pTableName)
        Else
            rs = New DataTable
        End If

        Dim da As SqlDataAdapter = New SqlDataAdapter(pReqSql, pCnx)

        da.Fill(rs)
        Return rs
    End Function
    Public Shared Function QueryToDataTable(pCnx As OleDbConnection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Dim rs As DataTable
        If pTableName <> "" Then
            rs = New DataTable(pTableName)
        Else
            rs = New DataTable
        End If

        Dim da As OleDbDataAdapter = New OleDbDataAdapter(pReqSql, pCnx)

        da.Fill(rs)
        Return rs
    End Function
    Public Shared Function QueryToDataTable(pCnx As OdbcConnection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Dim rs As DataTable
        If pTableName <> "" Then
            rs = New DataTable(pTableName)
        Else
            rs = New DataTable
        End If

        Dim da As OdbcDataAdapter = New OdbcDataAdapter(pReqSql, pCnx)

        da.Fill(rs)
        Return rs
    End Function
    ''' <summary>
    ''' These overloads only swap the argument order and forward to the connection-first versions.
    ''' </summary>
    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As OleDbConnection, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pCnx, pReqSql, pTableName)
    End Function
    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As SqlConnection, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pCnx, pReqSql, pTableName)
    End Function
    Public Shared Function QueryToDataTable(pReqSql As String, pCnx As OdbcConnection, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pCnx, pReqSql, pTableName)
    End Function

    ''' <summary>
    ''' Each Exists overload loads every returned row into a table and reports whether there was at
    ''' least one, so the whole result set is transferred.
    ''' </summary>
    Public Shared Function Exists(pCnx As SqlConnection, pReqSql As String) As Boolean
        Dim rs As DataTable = New DataTable
        Dim da As SqlDataAdapter = New SqlDataAdapter(pReqSql, pCnx)

        da.Fill(rs)
        Return rs.Rows.Count > 0
    End Function
    Public Shared Function Exists(pCnx As OleDbConnection, pReqSql As String) As Boolean
        Dim rs As DataTable = New DataTable
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(pReqSql, pCnx)

        da.Fill(rs)
        Return rs.Rows.Count > 0
    End Function
    Public Shared Function Exists(pCnx As OdbcConnection, pReqSql As String) As Boolean
        Dim rs As DataTable = New DataTable
        Dim da As OdbcDataAdapter = New OdbcDataAdapter(pReqSql, pCnx)

        da.Fill(rs)
        Return rs.Rows.Count > 0
    End Function

    ' Retrouve le label d'une colonne ou d'une table d'une base HANA
    Public Shared Function HANARestoreCase(pADONETcn As OdbcConnection, pTableName As String, Optional pColumnName As String = "") As String
        ' The table lookup ignores case on both sides and returns the name as stored. The column
        ' lookup matches TABLE_NAME exactly and ignores case only for the column name, so
        ' pTableName must already carry the stored case. Single quotes are doubled before
        ' concatenation.
        Dim rs As New ADONET_ODBCRecordset
        If pColumnName = "" Then
            rs.Open("SELECT TABLE_NAME FROM PUBLIC.TABLES WHERE UCASE(TABLE_NAME)=UCASE('" & Replace(pTableName, "'", "''") & "')", pADONETcn, Nothing)
        Else
            rs.Open("SELECT COLUMN_NAME FROM PUBLIC.TABLE_COLUMNS WHERE TABLE_NAME='" & Replace(pTableName, "'", "''") & "' AND UCASE(COLUMN_NAME)=UCASE('" & Replace(pColumnName, "'", "''") & "')", pADONETcn, Nothing)
        End If
        ' The first column of the current row is returned through Objets.GetStr before the
        ' recordset is closed.
        HANARestoreCase = Objets.GetStr(rs(0).Value, False)
        rs.Close()
    End Function
    ''' <summary>
    ''' Probes with a query that returns no rows ("WHERE 1=2") but still fails when the object is
    ''' missing. A name not starting with "[" or a double quote is wrapped in square brackets. Any
    ''' exception, connection errors included, yields False.
    ''' </summary>
    Shared Function TableExists(ByRef pADONETcn As OdbcConnection, ByVal pTable As String) As Boolean
        Try


            Dim rtemp As New ADONET_ODBCRecordset
            Dim tempt As String = pTable
            If Not tempt.StartsWith("[") AndAlso Not tempt.StartsWith("""") Then
                tempt = "[" & tempt & "]"
            End If
            rtemp.Open("SELECT * FROM " & tempt & " WHERE 1=2", pADONETcn, Nothing)
            rtemp.Close()


            rtemp = Nothing
            TableExists = True
        Catch ex As Exception
            TableExists = False
        End Try
    End Function
    ''' <summary>
    ''' Asks the server catalog instead of probing: HANA's SYS.TABLES by schema, MySQL's
    ''' information_schema.TABLES, or by default the three-part name database.sys.tables. Names pass
    ''' through Objets.StrClean before being quoted, and the result is True when the recordset is
    ''' not at EOF.
    ''' </summary>
    Public Shared Function TableExists(ByRef pADONETcn As OdbcConnection, pDataBaseName As String, pTableName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim rs As New ADONET_ODBCRecordset
        Dim SQL As String = ""

        Select Case pServerType
            Case en_DataServerTypes.HANADB
                SQL = "SELECT 1 FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""TABLE_NAME"" = '" & Objets.StrClean(pTableName, False) & "'"
                rs.Open(SQL, pADONETcn, Nothing)
            Case en_DataServerTypes.MySQL
                SQL = "SELECT 1 FROM `information_schema`.`TABLES` WHERE TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME='" & Objets.StrClean(pTableName, False) & "'"
                rs.Open(SQL, pADONETcn, Nothing)
            Case Else
                rs.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""tables"" WHERE ""name"" = '" & Objets.StrClean(pTableName, False) & "'", pADONETcn, Nothing)
        End Select

        TableExists = Not rs.EOF
        rs.Close()
    End Function
    ''' <summary>
    ''' Follows the same catalog pattern for stored procedures: HANA's SYS.PROCEDURES, MySQL's
    ''' ROUTINES filtered on ROUTINE_TYPE 'PROCEDURE', or by default database.sys.procedures.
    ''' </summary>
    Public Shared Function ProcedureExists(ByRef pADOCn As OdbcConnection, pDataBaseName As String, pProcedureName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim rs As New ADONET_ODBCRecordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                rs.Open("SELECT 1 FROM ""SYS"".""PROCEDURES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""PROCEDURE_NAME"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn, Nothing)
            Case en_DataServerTypes.MySQL
                rs.Open("SELECT 1 FROM `information_schema`.`ROUTINES` WHERE `ROUTINE_TYPE` = 'PROCEDURE' AND `ROUTINE_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn, Nothing)
            Case Else
                rs.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""procedures"" WHERE ""name"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn, Nothing)
        End Select

        ProcedureExists = Not rs.EOF
        rs.Close()
    End Function
    ''' <summary>
    ''' For SQL Server, functions come from sys.objects restricted to the scalar, inline
    ''' table-valued, table-valued and CLR function type codes. HANA and MySQL use their FUNCTIONS
    ''' and ROUTINES catalogs.
    ''' </summary>
    Public Shared Function FunctionExists(ByRef pADOCn As OdbcConnection, pDataBaseName As String, pFunctionName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim rs As New ADONET_ODBCRecordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                rs.Open("SELECT 1 FROM ""SYS"".""FUNCTIONS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""FUNCTION_NAME"" = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn, Nothing)
            Case en_DataServerTypes.MySQL
                rs.Open("SELECT 1 FROM `information_schema`.`ROUTINES` WHERE `ROUTINE_TYPE` = 'FUNCTION' AND `ROUTINE_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn, Nothing)
            Case Else
                rs.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""objects"" WHERE ""type"" IN (N'FN', N'IF', N'TF', N'FS', N'FT') AND ""NAME"" = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn, Nothing)
        End Select

        FunctionExists = Not rs.EOF
        rs.Close()
    End Function
    ''' <summary>
    ''' Views are looked up in HANA's SYS.VIEWS, MySQL's information_schema.VIEWS, or by default
    ''' database.sys.views.
    ''' </summary>
    Public Shared Function ViewExists(ByRef pADOcn As OdbcConnection, pDataBaseName As String, pViewName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean
        Dim rs As New ADONET_ODBCRecordset
        Select Case pServerType
            Case en_DataServerTypes.HANADB
                rs.Open("SELECT 1 FROM ""SYS"".""VIEWS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""VIEW_NAME"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn, Nothing)
            Case en_DataServerTypes.MySQL
                rs.Open("SELECT 1 FROM `information_schema`.`VIEWS` WHERE `TABLE_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `TABLE_NAME` = '" & Objets.StrClean(pViewName, False) & "'", pADOcn, Nothing)
            Case Else
                rs.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""views"" WHERE ""name"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn, Nothing)
        End Select

        ViewExists = Not rs.EOF
        rs.Close()
    End Function

    ''' <summary>
    ''' One entry per error that CopyTable records into pColErreurs. It holds the error number,
    ''' description and source, and reqsqlins as it stood at the time of the error, which is unset
    ''' until the first INSERT is built.
    ''' </summary>
    Public Structure sErreurCopie
        Dim ErrNumber As Integer
        Dim ErrDescription As String
        Dim ErrSource As String
        Dim Requete As String
    End Structure
    ''' <summary>
    ''' Copies a table between two ODBC connections by reading the source with SELECT *, plus WHERE
    ''' pFiltre when one is given. Unless appending, it truncates the destination, or drops it and
    ''' recreates it from the source field types. It then executes one INSERT with literal values
    ''' per source row and returns True when the loop completes. On an error it returns False,
    ''' unless pColErreurs collects the error and the copy carries on.
    ''' </summary>
    Public Shared Function CopyTable(ADOsource As Odbc.OdbcConnection, ADOdestination As Odbc.OdbcConnection, pNomTable As String, Optional NomTableDestination As String = "*", Optional ModeCompatibilite As String = "Access", Optional ByRef pProgressBar As ProgressBar = Nothing, Optional pFiltre As String = "", _
    Optional pAppend As Boolean = False, Optional ByRef pColErreurs As Collection = Nothing, Optional pDoNotRebuildTable As Boolean = False, Optional pDoNotUseBrackets As Boolean = False, _
    Optional pForceMonoThread As Boolean = False, Optional pSourceBracketOpen As String = "[", Optional pSourceBracketClose As String = "]", Optional pDestinationBracketOpen As String = "[", Optional pDestinationBracketClose As String = "]", Optional pDestinationIsHanaPleaseRestoreCases As Boolean = False) As Boolean

        Dim rsource As New ADONET_ODBCRecordset
        Dim reqsql, reqsqlins As String
        Dim i As Integer
        Dim ChaineCreate As String
        Dim lCount As Long = 0
        Dim Entete As Boolean
        Dim ColCount As Integer
        Dim IsAccess As Boolean
        Dim nbErrMemFull As Integer = 0

        Dim NomTableTemp As String = pNomTable.Trim
        ' A name that already starts with the open bracket is kept as it is; otherwise it is
        ' wrapped, so "Clients" becomes "[Clients]" with the default brackets.
        If pDoNotUseBrackets = False AndAlso NomTableTemp.StartsWith(pSourceBracketOpen) = False Then
            NomTableTemp = pSourceBracketOpen & NomTableTemp & pSourceBracketClose
        End If

        Dim NomChamp As String = ""
        Dim FiltreTemp As String = ""

        If pFiltre <> "" Then
            FiltreTemp = " WHERE " & pFiltre
        End If

        ' "*" means the destination takes the trimmed source name, which is then bracketed with
        ' the destination bracket pair.
        If NomTableDestination = "*" Then
            NomTableDestination = pNomTable.Trim
        End If

        If pDoNotUseBrackets = False AndAlso NomTableDestination.StartsWith(pDestinationBracketOpen) = False Then
            NomTableDestination = pDestinationBracketOpen & NomTableDestination & pDestinationBracketClose
        End If

        ' From here on, every runtime error jumps to L0, which may retry or skip the failing
        ' statement.
        On Error GoTo L0
        ' The count query runs only when a progress bar is given, so that its Maximum matches the
        ' number of rows the filtered SELECT will return.
        If pProgressBar IsNot Nothing Then
            rsource.Open("SELECT count(*) FROM " & NomTableTemp & FiltreTemp, ADOsource, Nothing)
            Debug.Print(rsource(0).Value.ToString & " enregistrements à copier.")

            pProgressBar.Maximum = rsource.Fields(0).Value

            rsource.Close()
        End If

        rsource = New ADONET_ODBCRecordset

        reqsql = "SELECT * FROM " & NomTableTemp & FiltreTemp

        rsource.Open(reqsql, ADOsource, Nothing)
        ' ColCount is the last field index, used as the inclusive upper bound of the field loops.
        ColCount = rsource.Fields.Count - 1
        ' Only the exact string "Access" selects Access date literals.
        IsAccess = (ModeCompatibilite = "Access")

        ' In append mode the destination is used as it stands. Otherwise an existing table is
        ' truncated when pDoNotRebuildTable is set, or else dropped so that it can be recreated.
        ' These checks use the probing TableExists with the bracketed name.
        If Not pAppend Then

            If pDoNotRebuildTable Then
                If TableExists(ADOdestination, NomTableDestination) Then
                    reqsql = "TRUNCATE TABLE " & NomTableDestination
                    ADONETTools.SqlExecute(ADOdestination, reqsql)
                End If
            Else
                If TableExists(ADOdestination, NomTableDestination) Then
                    reqsql = "DROP TABLE " & NomTableDestination
                    ADONETTools.SqlExecute(ADOdestination, reqsql)
                End If
            End If
            ' Each field with a non-empty cleaned name becomes a column typed with the source
            ' field's Type text. For fields A and B whose Types read INTEGER and VARCHAR, the list
            ' is ", [A] INTEGER, [B] VARCHAR", and Mid(...,2) drops the leading comma. BINARY
            ' fields still get a column here, though the insert loop leaves them out.
            If Not TableExists(ADOdestination, NomTableDestination) Then
                reqsql = "CREATE TABLE " & NomTableDestination & " ("
                ChaineCreate = ""
                For i = 0 To ColCount
                    NomChamp = Objets.CleanNomChamp(rsource.Fields(i).Name)

                    If NomChamp.Length > 0 Then
                        If pDoNotUseBrackets = False Then
                            ChaineCreate &= ", " & pDestinationBracketOpen & NomChamp.Trim & pDestinationBracketClose
                        Else
                            ChaineCreate &= ", " & NomChamp.Trim & " "
                        End If
                        ChaineCreate &= " " & rsource.Fields(i).Type
                    End If
                Next
                reqsql &= Mid(ChaineCreate, 2) & ")"
                ADONETTools.SqlExecute(ADOdestination, reqsql)
            End If
        End If

        ' Entete records that the INSERT column list has been built. The list is built on the
        ' first row only and reused in reqsql for every later row.
        Entete = False

        If pProgressBar IsNot Nothing Then
            pProgressBar.Value = 0
        End If

        ' The VALUES part is rebuilt for every row in one reused StringBuilder.
        Dim sbValeursInsert As New Text.StringBuilder()
        Dim OField As Object

        While Not rsource.EOF
            If Entete = False Then
                reqsql = "INSERT INTO " & NomTableDestination & " ("
            End If

            sbValeursInsert.Remove(0, sbValeursInsert.Length)
            sbValeursInsert.Append(") VALUES (")

            For i = 0 To ColCount
                ' Fields whose Type holds BINARY are left out of both the column list and the
                ' values.
                If Not rsource.Fields(i).Type.Contains("BINARY") Then
                    NomChamp = Objets.CleanNomChamp(rsource.Fields(i).Name)
                    OField = rsource.Fields(i).Value

                    If NomChamp.Length > 0 Then
                        If Not Entete Then
                            ' With pDestinationIsHanaPleaseRestoreCases, each column name is
                            ' replaced by its stored case from HANA's catalog, using the
                            ' destination name with only its double quotes removed. This lookup
                            ' happens once, on the first row.
                            If pDestinationIsHanaPleaseRestoreCases Then
                                ' Si on est sur une HANA, on interroge son dico systeme pour retrouver la bonne casse.
                                NomChamp = HANARestoreCase(ADOdestination, NomTableDestination.Replace("""", ""), NomChamp)
                            End If

                            If Not pDoNotUseBrackets Then
                                reqsql &= " " & pDestinationBracketOpen & NomChamp.Trim & pDestinationBracketClose & ", "
                            Else
                                reqsql &= NomChamp.Trim & ", "
                            End If
                        End If

                        Dim TypeChamp As String = rsource.Fields(i).Type
                        ' The Type text decides the literal. CHAR types are quoted with single
                        ' quotes doubled, and NULL becomes an empty string. DATE types give NULL
                        ' for DBNull. Every other type is written with Str, and DBNull becomes 0.
                        If TypeChamp.Contains("CHAR") Then
                            If IsDBNull(OField) Then
                                sbValeursInsert.Append("'',")
                            Else
                                sbValeursInsert.Append("'")
                                sbValeursInsert.Append(Objets.GetStr(OField, False).Replace("'", "''"))
                                sbValeursInsert.Append("',")
                            End If
                        ElseIf TypeChamp.Contains("DATE") Then
                            If IsDBNull(OField) Then
                                sbValeursInsert.Append("NULL,")
                            Else
                                ' Access receives #MM/dd/yyyy# (the time part dropped, '/' the
                                ' culture's date separator). Other targets receive
                                ' 'yyyy-MM-dd HH:mm:ss'.
                                If IsAccess Then
                                    sbValeursInsert.Append("#")
                                    sbValeursInsert.Append(Format(OField, "MM/dd/yyyy"))
                                    sbValeursInsert.Append("#,")
                                Else
                                    sbValeursInsert.Append("'" & Objets.Date2SQL(OField, False, False) & "'")
                                    sbValeursInsert.Append(",")
                                End If
                            End If
                        Else
                            If IsDBNull(OField) Then
                                sbValeursInsert.Append("0,")
                            Else
                                ' Str uses a period as the decimal separator and prefixes
                                ' non-negative numbers with a space, so 3.5 is written " 3.5".
                                sbValeursInsert.Append(Str(OField))
                                sbValeursInsert.Append(",")
                            End If
                        End If
                    End If
                End If
            Next i

            ' Drops the trailing ", " from the column list once; later rows reuse the trimmed
            ' reqsql.
            If Entete = False Then reqsql = Microsoft.VisualBasic.Left(reqsql, Microsoft.VisualBasic.Len(reqsql) - 2)
            Entete = True

            ' The trailing comma of the values is cut off before the closing parenthesis. For
            ' example, NAME = O'Brien (a CHAR type) and QTY = 3 give "INSERT INTO [T] ( [NAME],
            ' [QTY]) VALUES ('O''Brien', 3)".
            reqsqlins = reqsql & sbValeursInsert.ToString(0, sbValeursInsert.Length - 1) & ")"

            ADONETTools.SqlExecute(ADOdestination, reqsqlins)

            lCount += 1

            If pProgressBar IsNot Nothing Then
                pProgressBar.Value += 1
            End If

            ' Lets the window repaint the progress bar between inserts, since the copy runs on the
            ' calling thread.
            Application.DoEvents()
            rsource.MoveNext()
        End While
        rsource.Close()
        Debug.Print(lCount.ToString & " enregistrements copiés.")

        Return True
' L0 is reached only through On Error, because the success path returns above it.
L0:
        Debug.Print("CopyTable Error : Err#" & Err.Number & " (" & Err.Description & ")")
        Debug.Print(reqsqlins)

        ' Error &H80004005 is retried with Resume, which re-runs the failing statement. The
        ' counter covers the whole call, so after the third such error the handler stops retrying
        ' and falls through.
        If Err.Number = &H80004005 Then
            nbErrMemFull += 1
            If nbErrMemFull < 3 Then Resume

            Debug.Print("3 Retry failed. Abort.")
        End If

        ' The failure is stored in the shared LastError fields whether or not the copy continues.
        LastErrorNum = Err.Number
        LastErrorString = Err.Description
        LastErrorSource = Err.Source

        ' With a collection, errors other than &H80040E37 are recorded with the current INSERT
        ' text, and Resume Next skips the failing statement, so the row is left out and the copy
        ' goes on. Without a collection, or for &H80040E37, the recordset is closed if still open
        ' and False is returned.
        If pColErreurs IsNot Nothing Then
            If LastErrorNum <> &H80040E37 Then
                Dim sr As New sErreurCopie

                sr.ErrNumber = Err.Number
                sr.ErrDescription = Err.Description
                sr.ErrSource = Err.Source
                sr.Requete = reqsqlins

                pColErreurs.Add(sr)
                Resume Next
            End If
        End If
        If rsource.DataReader IsNot Nothing Then rsource.Close()
        Return False
    End Function
    ''' <summary>
    ''' Loads the recordset's DataReader into a new table. DataTable.Load consumes the forward-only
    ''' reader, so the recordset's rows cannot be read again afterwards.
    ''' </summary>
    Public Shared Function RecordSetToDataTable(pTb As ADONET_ODBCRecordset, Optional pTableName As String = "") As DataTable
        Dim dt As New DataTable
        If pTableName <> "" Then dt.TableName = pTableName
        dt.Load(pTb.DataReader)

        RecordSetToDataTable = dt
    End Function

    ''' <summary>
    ''' The numeric values are explicit and not consecutive, and the simplified enum below reuses 1,
    ''' 9 and 3306 for MSSQL, HANADB and MySQL. Neither SimplifiedServerType nor the ODBC
    ''' connection-string builder accepts ACCESS.
    ''' </summary>
    Public Enum en_DataServerTypes
        MSSQL = 1
        MSSQL2005 = 4
        MSSQL2008 = 6
        MSSQL2012 = 7
        MSSQL2014 = 8
        MSSQL2016 = 10
        MSSQL2017 = 11
        MSSQL2019 = 15
        HANADB = 9
        MySQL = 3306
        ' Symbolique uniquement
        ACCESS = 99001
    End Enum

    Public Enum en_DataServerTypesSimple
        MSSQL = 1
        HANADB = 9
        MySQL = 3306
    End Enum

    ''' <summary>
    ''' Runs one ODBC statement under Background_Execute_Lock, first clearing LastErrorString and
    ''' setting the status to Running. Afterwards the status is Ok, or Failed with the message in
    ''' LastErrorString and the stack trace in LastErrorSource; the exception is not rethrown.
    ''' </summary>
    Private Shared Sub Proc_Background_Execute(ByRef ADONETdestination As OdbcConnection, ReqSql As String)
        SyncLock Background_Execute_Lock
            ADONETTools.LastErrorString = ""

            Background_Execute_Return = enBackground_Execute_Return.Running

            Try
                ADONETTools.SqlExecute(ADONETdestination, ReqSql)
                Background_Execute_Return = enBackground_Execute_Return.Ok
            Catch ex As Exception
                Background_Execute_Return = enBackground_Execute_Return.Failed
                ADONETTools.LastErrorString = ex.Message
                ADONETTools.LastErrorSource = ex.StackTrace
                Debug.Print("FATAL ERROR : Exception : " & ex.Message)
            End Try
        End SyncLock
    End Sub


    Public Enum enBackground_Execute_Return
        Running = 0
        Ok = 1
        Failed = 2
    End Enum
    Public Enum enumModes
        ModeCompatible
        ModeAccess
        ModeSQLServer
    End Enum
    ''' <summary>
    ''' Keeps named OdbcCommand objects in one shared dictionary for the whole process. The private
    ''' constructor forces creation through Add, which registers the statement. A caller may then
    ''' prepare it, set values with SetParams, and run ExecuteQuery, QueryToDataTable or
    ''' ExecuteNonQuery.
    ''' </summary>
    Public Class Statement
        Shared _PreparedStatement As New Dictionary(Of String, Statement)

        Private _Command As OdbcCommand
        ''' <summary>
        ''' Parameter names copied from Add's pParams; PrepareImediate reads each entry as a String.
        ''' </summary>
        Private params As New Collection
        ''' <summary>
        ''' Set only by a successful PrepareImediate.
        ''' </summary>
        Private _PrepareComplete As Boolean = False
        ''' <summary>
        ''' Receives the message and stack trace when PrepareImediate fails; a background run
        ''' started by Prepare reports failure only here.
        ''' </summary>
        Public lastErrorString As String

        Public ReadOnly Property Command As OdbcCommand
            Get
                Return _Command
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for an unknown name instead of throwing.
        ''' </summary>
        Public Shared ReadOnly Property PreparedStatement(pStatementName As String) As Statement
            Get
                If _PreparedStatement.ContainsKey(pStatementName) Then
                    Return _PreparedStatement(pStatementName)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Removing an unknown name does nothing.
        ''' </summary>
        Public Shared Sub remove(pStatementName As String)
            If Exists(pStatementName) Then
                _PreparedStatement.Remove(pStatementName)
            End If
        End Sub

        Public Shared Function Exists(pStatementName As String) As Boolean
            Return _PreparedStatement.ContainsKey(pStatementName)
        End Function

        Private Sub New()

        End Sub

        Public ReadOnly Property PrepareComplete() As Boolean
            Get
                Return _PrepareComplete
            End Get
        End Property

        ''' <summary>
        ''' A duplicate name throws before anything is created. The command keeps a reference to
        ''' pADONETCN and gets ptimeOut in seconds, 60 by default. No parameters are added here;
        ''' only their names are recorded.
        ''' </summary>
        Public Shared Function Add(pStatementName As String, pReqSQL As String, ByRef pADONETCN As OdbcConnection, Optional pParams As Collection = Nothing, Optional ptimeOut As Integer = 60) As Statement
            If _PreparedStatement.ContainsKey(pStatementName) Then
                Throw New Exception("Statement already exists : " & pStatementName)
            End If

            Dim NewStatement As New Statement
            NewStatement._Command = New OdbcCommand
            NewStatement._Command.CommandText = pReqSQL

            NewStatement._Command.Connection = pADONETCN
            NewStatement._Command.CommandTimeout = ptimeOut

            If pParams IsNot Nothing Then Objets.CopyCol(pParams, NewStatement.params)

            _PreparedStatement.Add(pStatementName, NewStatement)

            Return NewStatement
        End Function

        ''' <summary>
        ''' Runs PrepareImediate on a background thread and returns at once; callers learn the
        ''' result only through PrepareComplete and lastErrorString.
        ''' </summary>
        Public Sub Prepare()
            Dim pt As New Threading.Thread(Sub() PrepareImediate())
            pt.IsBackground = True
            pt.Start()
        End Sub

        ''' <summary>
        ''' Each recorded name gets a parameter valued DBNull, added if missing and reset if
        ''' present, before Command.Prepare runs. The ODBC provider binds parameters by position, so
        ''' the order of params fixes which ? marker each one fills.
        ''' </summary>
        Public Function PrepareImediate() As Boolean

            Try
                For Each o As String In params

                    If _Command.Parameters.Contains(o) Then
                        _Command.Parameters.Item(o).Value = DBNull.Value
                    Else
                        _Command.Parameters.AddWithValue(o, DBNull.Value)
                    End If
                Next

                _Command.Prepare()
                _PrepareComplete = True
                Return True

            Catch ex As Exception
                lastErrorString = ex.Message & vbCrLf & ex.StackTrace
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A parameter is created on first use only, so the type chosen then stays for later calls.
        ''' With pForceParamType left at 0, the type is inferred: Date gives DateTime, String gives
        ''' NVarChar of pForceParamSize characters (255 by default), and any other value, integers
        ''' and Booleans included, gives Double.
        ''' </summary>
        Public Sub SetParams(pParamName As String, pParamValue As Object, Optional pForceParamType As OdbcType = 0, Optional pForceParamSize As Integer = 255)
            If _Command.Parameters.Contains(pParamName) = False Then
                If pForceParamType = Nothing Then
                    If TypeOf pParamValue Is Date Then
                        _Command.Parameters.Add(pParamName, OdbcType.DateTime)
                    ElseIf TypeOf pParamValue Is String Then
                        _Command.Parameters.Add(pParamName, OdbcType.NVarChar, pForceParamSize)
                    Else
                        _Command.Parameters.Add(pParamName, OdbcType.Double)
                    End If
                Else
                    _Command.Parameters.Add(pParamName, pForceParamType, pForceParamSize)
                End If
            End If

            ' Nothing and an empty Date are sent as NULL; 0, an empty string and False are
            ' sent as they are.
            If pParamValue Is Nothing OrElse (TypeOf pParamValue Is Date AndAlso pParamValue = Nothing) Then
                _Command.Parameters(pParamName).Value = DBNull.Value
            Else
                _Command.Parameters(pParamName).Value = pParamValue
            End If

        End Sub

        ''' <summary>
        ''' Opens a recordset over the stored command with its current parameter values.
        ''' </summary>
        Public Function ExecuteQuery() As ADONET_ODBCRecordset
            Dim Rs As New ADONET_ODBCRecordset
            Rs.Open(_Command)

            Return Rs
        End Function

        ''' <summary>
        ''' Fills a new table through an adapter around the stored command, naming it pDataTableName
        ''' when one is given.
        ''' </summary>
        Public Function QueryToDataTable(Optional pDataTableName As String = "") As DataTable
            Dim dt As New DataTable
            If pDataTableName <> "" Then dt.TableName = pDataTableName

            Dim da As New OdbcDataAdapter(_Command)
            da.Fill(dt)

            Return dt
        End Function

        Public Sub ExecuteNonQuery()
            _Command.ExecuteNonQuery()
        End Sub
    End Class
End Class
