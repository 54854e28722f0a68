Imports System.Windows.Forms

''' <summary>
''' Shared helper class around ADODB connections. It builds connection strings, reads the catalogs
''' of SQL Server, HANA and MySQL servers (plus a few Access paths), copies tables and DataTables by
''' generating SQL text, and runs single statements on a thread-pool thread through
''' Background_Execute. Only the nested SynchroQuerying and Statement classes are ever instantiated.
''' All other state is shared, so the background status and last-error fields are common to every
''' caller in the process.
''' </summary>
Public Class ADOTools

    ''' <summary>
    ''' Has the same signature as Proc_Background_Execute. Callers start it with BeginInvoke, so the
    ''' SQL text runs on a thread-pool thread while the caller goes on building the next statement.
    ''' </summary>
    Public Delegate Sub Delegate_Background_Execute(ByRef ADOdestination As ADODB.Connection, ByVal ReqSql As String)
    ''' <summary>
    ''' Status of the one tracked background statement. CopyTable and DataTableToDB set Running just
    ''' before BeginInvoke, and Proc_Background_Execute overwrites it with Ok or Failed when the
    ''' Execute returns or raises.
    ''' </summary>
    Public Enum enBackground_Execute_Return
        Running
        Ok
        Failed
    End Enum
    ''' <summary>
    ''' Proc_Background_Execute holds this lock for the whole Execute. SynchroQuerying always takes
    ''' it, and AddIndex_Access takes it when a background index is still running. A foreground
    ''' statement that takes it therefore waits until the running background statement has finished.
    ''' </summary>
    Public Shared Background_Execute_Lock As New Object
    ''' <summary>
    ''' Delegate instance bound to the private Proc_Background_Execute. CopyTable, DataTableToDB and
    ''' AddIndex_Access call BeginInvoke on it and never EndInvoke; they read the outcome from
    ''' Background_Execute_Return and the LastError fields instead.
    ''' </summary>
    Public Shared Background_Execute As Delegate_Background_Execute = AddressOf Proc_Background_Execute
    ''' <summary>
    ''' Single shared status, so only one background statement can be tracked at a time. CopyTable
    ''' and DataTableToDB poll it with DoEvents until it leaves Running before dispatching their
    ''' next statement.
    ''' </summary>
    Public Shared Background_Execute_Return As enBackground_Execute_Return
    ''' <summary>
    ''' Set by CopyTable's error handler and by AddIndex_Access from the VB Err object.
    ''' Proc_Background_Execute fills only LastErrorString and LastErrorSource.
    ''' </summary>
    Public Shared LastErrorNum As Integer
    ''' <summary>
    ''' Cleared at the start of every background statement and by DataTableToDB before its row loop.
    ''' DataTableToDB throws when it is non-empty after the last statement.
    ''' </summary>
    Public Shared LastErrorString As String
    ''' <summary>
    ''' Holds Err.Source when written by CopyTable and AddIndex_Access, but the exception stack
    ''' trace when written by Proc_Background_Execute.
    ''' </summary>
    Public Shared LastErrorSource As String
    'Partie Param Selection de version
    Public Enum enumModes As Integer
        ModeCompatible
        ModeAccess
        ModeSQLServer
    End Enum
    ''' <summary>
    ''' Read only by TableExists(connection, table). ModeAccess makes it answer with a bracketed
    ''' probe query instead of the ADOX catalog scan.
    ''' </summary>
    Public Shared OptimizationMode As enumModes = enumModes.ModeCompatible

    ''' <summary>
    ''' The numeric values are what callers store; Str2ServerType parses the member names back and
    ''' CBLoadServerType lists them. GetConnectionStringFromParameters has no branch for MySQL or
    ''' ACCESS, and SimplifiedServerType has none for ACCESS, so those values throw there.
    ''' </summary>
    Public Enum en_DataServerTypes As Integer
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
        ACCESS = 99001
    End Enum

    ''' <summary>
    ''' Each member has the same number as the matching member of en_DataServerTypes, so MSSQL,
    ''' HANADB and MySQL convert by value between the two enums. Every SQL Server version collapses
    ''' onto MSSQL through SimplifiedServerType.
    ''' </summary>
    Public Enum en_DataServerTypesSimple As Integer
        MSSQL = 1
        HANADB = 9
        MySQL = 3306
    End Enum

    ''' <summary>
    ''' One entry per INSERT that failed in CopyTable when the caller passes pColErreurs. Requete
    ''' holds the exact statement text that was sent.
    ''' </summary>
    Public Structure sErreurCopie
        Public ErrNumber As Integer
        Public ErrDescription As String
        Public ErrSource As String
        Public Requete As String
    End Structure


    ''' <summary>
    ''' Maps each SQL Server version to MSSQL and keeps HANADB and MySQL. ACCESS, or any undefined
    ''' numeric value, reaches Case Else and throws. ObjectDefinition, ObjectDropDefinition,
    ''' ObjectsDependant and RenameSQLObject pass that exception on to their callers.
    ''' </summary>
    Public Shared Function SimplifiedServerType(pServerType As ADOTools.en_DataServerTypes) As ADOTools.en_DataServerTypesSimple

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.MSSQL
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2005
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2008
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2012
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2014
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2016
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2017
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.MSSQL2019
                Return ADOTools.en_DataServerTypesSimple.MSSQL
            Case ADOTools.en_DataServerTypes.HANADB
                Return ADOTools.en_DataServerTypesSimple.HANADB
            Case ADOTools.en_DataServerTypes.MySQL
                Return ADOTools.en_DataServerTypesSimple.MySQL
            Case Else
                Throw New Exception("ADOTools.SimplifiedServerType : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
        End Select
    End Function

    ''' <summary>
    ''' Same result as GetConnectionStringFromParameters; both names take identical arguments.
    ''' </summary>
    Public Shared Function BuildConnectionString(pServer As String, pServerType As ADOTools.en_DataServerTypes, pLogin As String, pPassword As String, pAuthWin As Boolean, Optional pDB As String = Nothing) As String

        Return GetConnectionStringFromParameters(pServer, pServerType, pLogin, pPassword, pAuthWin, pDB)

    End Function

    ''' <summary>
    ''' Fills a provider template whose $[SERVER], $[Login], $[Password] and $[DB] markers are
    ''' replaced at the end. Example: server "DB1@host:30013", HANADB, login "u", password "p", no
    ''' Windows auth, 64-bit process gives
    ''' "DRIVER={HDBODBC};UID=u;PWD=p;SERVERNODE=host:30013;DATABASENAME=DB1". MySQL and ACCESS
    ''' throw because the Select lists neither.
    ''' </summary>
    Public Shared Function GetConnectionStringFromParameters(pServer As String, pServerType As ADOTools.en_DataServerTypes, pLogin As String, pPassword As String, pAuthWin As Boolean, Optional pDB As String = Nothing) As String

        Dim strCnx As String = ""
        Dim strServer As String = pServer
        Dim strDatabase As String = pDB
        Dim PortIsUsed As Boolean = False
        Dim DataBaseKey As String = ""

        'Hack pour sécu : utilisation du port forcé :30013, du coup ça pose un problème avec les multibase
        'Avec la version SDK actuelle le nom de base de données devrait se trouver avant la @
        If strServer.Contains(":30013") AndAlso strServer.Contains("@") Then
            ' Text before the first "@" becomes the database and replaces any pDB passed in; the
            ' rest, port included, becomes the server. "DB1@host:30013" splits into "DB1" and
            ' "host:30013".
            strDatabase = strServer.Substring(0, strServer.IndexOf("@"))
            strServer = strServer.Substring(strServer.IndexOf("@") + 1)
            PortIsUsed = True
        End If

        ' Only the SQL Server templates keep this prefix. The HANADB branch overwrites strCnx
        ' entirely, so for HANA the login and password markers are always in the string.
        If pAuthWin Then
            strCnx = "Integrated Security=SSPI;Data Source=$[SERVER]"
        Else
            strCnx = "Data Source=$[SERVER];User ID=$[Login];Password=$[Password]"
        End If

        ' The provider name depends on the version: SQLNCLI10 for 2008, SQLNCLI11 for 2012 and
        ' later, and SQLNCLI for the unversioned and 2005 values. Every SQL Server version uses
        ' Initial Catalog for the database.
        Select Case pServerType
            Case ADOTools.en_DataServerTypes.MSSQL2008
                strCnx = "Provider=SQLNCLI10;" & strCnx
                DataBaseKey = "Initial Catalog=$[DB]"
            Case ADOTools.en_DataServerTypes.MSSQL2012,
                 ADOTools.en_DataServerTypes.MSSQL2014,
                 ADOTools.en_DataServerTypes.MSSQL2016,
                 ADOTools.en_DataServerTypes.MSSQL2017,
                 ADOTools.en_DataServerTypes.MSSQL2019
                strCnx = "Provider=SQLNCLI11;" & strCnx
                DataBaseKey = "Initial Catalog=$[DB]"
            Case ADOTools.en_DataServerTypes.MSSQL,
                      ADOTools.en_DataServerTypes.MSSQL2005
                strCnx = "Provider=SQLNCLI;" & strCnx
                DataBaseKey = "Initial Catalog=$[DB]"
            Case ADOTools.en_DataServerTypes.HANADB
                ' The driver name follows the bitness of the running process, as reported by
                ' Objets.Is64BitProcess.
                If Objets.Is64BitProcess Then
                    strCnx = "DRIVER={HDBODBC};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                Else
                    strCnx = "DRIVER={HDBODBC32};UID=$[Login];PWD=$[Password];SERVERNODE=$[SERVER]"
                End If
                ' DATABASENAME is used only when the database was taken from a "name@host:30013"
                ' server string. A database given through pDB uses DATABASE.
                If PortIsUsed Then
                    DataBaseKey = "DATABASENAME=$[DB]"
                Else
                    DataBaseKey = "DATABASE=$[DB]"
                End If
            Case Else
                Throw New Exception("ADOTools.GetConnectionStringFromParameters : Le type de serveur '" & pServerType.ToString() & "'n'est pas géré.")
        End Select

        strCnx = strCnx.Replace("$[SERVER]", strServer)

        ' The database key is appended only for a non-empty database. With Nothing or "", the key
        ' chosen above is dropped and the connection uses the server's default.
        If Not String.IsNullOrEmpty(strDatabase) Then strCnx = (strCnx & ";" & DataBaseKey).Replace("$[DB]", strDatabase)

        ' With Windows authentication the login and password are never substituted; the SQL Server
        ' integrated template has no markers for them.
        If Not (pAuthWin) Then
            strCnx = strCnx.Replace("$[Login]", pLogin).Replace("$[Password]", pPassword)
        End If

        Return strCnx

    End Function

    ''' <summary>
    ''' Builds the string and opens it through the string overload. For HANA with a database, it
    ''' also runs SET SCHEMA so unqualified names resolve in that schema. With pDB Nothing the test
    ''' is False, because VB compares Nothing equal to "". The caller owns the open connection.
    ''' </summary>
    Public Shared Function CreateADOCnx(ByVal pServer As String, ByVal pServerType As ADOTools.en_DataServerTypes, ByVal pLogin As String, ByVal pPassword As String, ByVal pAuthWin As Boolean, Optional ByVal pDB As String = Nothing) As ADODB.Connection

        Dim strCnx As String = GetConnectionStringFromParameters(pServer, pServerType, pLogin, pPassword, pAuthWin, pDB)

        Dim Retour As ADODB.Connection = ADOTools.CreateADOCnx(strCnx)
        If pDB <> "" AndAlso pServerType = ADOTools.en_DataServerTypes.HANADB Then
            Retour.Execute("SET SCHEMA " & QuoteIdent(pDB, """", """"))
        End If

        Return Retour

    End Function

    ''' <summary>
    ''' Opens immediately, so a bad string or an unreachable server raises here. Client-side cursor
    ''' location is set on the connection before Open. The caller owns the returned connection and
    ''' closes it.
    ''' </summary>
    Public Shared Function CreateADOCnx(ByVal pCnxString As String) As ADODB.Connection

        Dim ADOcn As New ADODB.Connection

        ADOcn.ConnectionString = pCnxString
        ADOcn.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        ADOcn.Open()

        Return ADOcn

    End Function

    ''' <summary>
    ''' Sends two SELECTs in one command text. Returns True only if the provider accepts the batch
    ''' and False for any exception, so a closed connection also gives False. HANA needs FROM DUMMY
    ''' on each SELECT.
    ''' </summary>
    Public Shared Function IsMultipleStatement(pADOcn As ADODB.Connection, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim rdoTest As New ADODB.Recordset
        Try
            Dim Req As String = ""
            If pServerType = ADOTools.en_DataServerTypes.HANADB Then
                Req = "SELECT 1 FROM DUMMY;SELECT 2 FROM DUMMY"
            Else
                Req = "SELECT 1;SELECT 2"
            End If
            rdoTest.Open(Req, pADOcn)
            rdoTest.Close()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs a one-row query in each dialect; CDate converts the first column, and the recordset is
    ''' closed after reading.
    ''' </summary>
    Public Shared Function GetServerDateTime(pADOcn As ADODB.Connection, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Date

        Dim rdoTest As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                rdoTest.Open("SELECT NOW() FROM DUMMY", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                rdoTest.Open("SELECT NOW()", pADOcn)
            Case Else
                rdoTest.Open("SELECT GETDATE()", pADOcn)
        End Select

        GetServerDateTime = CDate(rdoTest.Fields(0).Value)
        rdoTest.Close()
    End Function

    ''' <summary>
    ''' Appends the first column of each row. No rows returns an empty array, never Nothing. On HANA
    ''' the list is the schemas; on SQL Server only rows of sys.databases with state 0 are listed.
    ''' </summary>
    Public Shared Function GetDataBasesList(ByRef pADOcn As ADODB.Connection, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As String()

        Dim tbBases() As String = New String() {}

        Dim rsBases As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                'Dans HANA les bases sont appelées schemas
                rsBases.Open("SELECT ""SCHEMA_NAME"" FROM ""SYS"".""SCHEMAS""", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                rsBases.Open("SELECT `SCHEMA_NAME` FROM `information_schema`.`SCHEMATA`", pADOcn)
            Case Else
                rsBases.Open("SELECT ""name"" FROM ""sys"".""databases"" WHERE ""state""=0", pADOcn)
        End Select

        Do Until rsBases.EOF
            ' Setting the upper bound to the old length grows the array by one: length 2 becomes
            ' bounds 0..2, and the new value goes to index 2.
            ReDim Preserve tbBases(tbBases.Length)
            tbBases(tbBases.Length - 1) = rsBases.Fields(0).Value.ToString()
            rsBases.MoveNext()
        Loop

        GetDataBasesList = tbBases
        rsBases.Close()

    End Function

    ''' <summary>
    ''' True when the catalog query returns at least one row. The name passes through
    ''' Objets.StrClean before being put in the literal.
    ''' </summary>
    Public Shared Function DataBaseExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim rsBases As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                rsBases.Open("SELECT 1 FROM ""SYS"".""SCHEMAS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "'", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                rsBases.Open("SELECT 1 FROM `information_schema`.`SCHEMATA` WHERE `SCHEMA_NAME` = '" & Objets.StrClean(pDataBaseName, False) & "'", pADOcn)
            Case Else
                rsBases.Open("SELECT 1 FROM ""sys"".""databases"" WHERE ""name"" = '" & Objets.StrClean(pDataBaseName, False) & "'", pADOcn)
        End Select


        DataBaseExists = rsBases.EOF = False
        rsBases.Close()

    End Function

    ''' <summary>
    ''' HANA creates a schema; other types create a database. pCollation is appended as given,
    ''' unquoted, and only when non-empty.
    ''' </summary>
    Public Shared Sub CreateDataBase(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, Optional ByVal pIsHANA As Boolean = False, Optional pCollation As String = "")

        If pIsHANA Then
            pADOcn.Execute("CREATE SCHEMA """ & Objets.StrClean(pDataBaseName, False) & """")
        Else
            Dim strReq As String = "CREATE DATABASE """ & Objets.StrClean(pDataBaseName, False) & """"
            If pCollation <> "" Then
                strReq = strReq & " COLLATE " & pCollation
            End If
            pADOcn.Execute(strReq)
        End If

    End Sub

    ''' <summary>
    ''' Wraps a name in the given delimiters and doubles every closing delimiter inside it. With
    ''' double quotes, a"b gives "a""b"; with brackets, x]y gives [x]]y].
    ''' </summary>
    Private Shared Function QuoteIdent(pName As String, pOpen As String, pClose As String) As String
        Return pOpen & pName.Replace(pClose, pClose & pClose) & pClose
    End Function

    ''' <summary>
    ''' Changes the connection's current database or schema, so every later unqualified name on this
    ''' connection resolves there until the next switch.
    ''' </summary>
    Public Shared Sub SetCurrentDataBase(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pADOcn.Execute("SET SCHEMA " & QuoteIdent(pDataBaseName, """", """"))
            Case ADOTools.en_DataServerTypes.MySQL
                pADOcn.Execute("USE " & QuoteIdent(pDataBaseName, "`", "`"))
            Case Else
                pADOcn.Execute("USE " & QuoteIdent(pDataBaseName, """", """"))
        End Select

    End Sub

    ''' <summary>
    ''' HANA lists the tables of the schema but leaves out the table types stored in SYS.TABLES.
    ''' Other types use a three-part name to read sys.tables of pDataBaseName, whatever database the
    ''' connection is on. Returns an empty array when there are no tables.
    ''' </summary>
    Public Shared Function GetTablesFromDataBase(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, Optional pIsHANA As Boolean = False) As String()

        Dim tbTables() As String = New String() {}

        Dim rsTables As New ADODB.Recordset

        If pIsHANA Then
            rsTables.Open("SELECT ""TABLE_NAME"" FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""IS_USER_DEFINED_TYPE"" <> 'TRUE'", pADOcn)
        Else
            rsTables.Open("SELECT ""name"" FROM " & QuoteIdent(pDataBaseName, """", """") & ".""sys"".""tables""", pADOcn)
        End If

        ' Same one-by-one growth as GetDataBasesList.
        Do Until rsTables.EOF
            ReDim Preserve tbTables(tbTables.Length)
            tbTables(tbTables.Length - 1) = rsTables.Fields(0).Value.ToString()
            rsTables.MoveNext()
        Loop

        GetTablesFromDataBase = tbTables
        rsTables.Close()

    End Function


    ''' <summary>
    ''' Checks whether a table exists by name on the current connection. In ModeAccess a probe query
    ''' decides. Otherwise the ADOX catalog is scanned case-insensitively, and if that raises, a
    ''' probe with a double-quoted name decides. Names may arrive bare, bracketed or double-quoted.
    ''' </summary>
    Public Shared Function TableExists(ByRef pADOcn As ADODB.Connection, ByVal pTable As String) As Boolean
        If OptimizationMode = ADOTools.enumModes.ModeAccess Then
            Try
                Dim pTB As New ADODB.Recordset
                Dim MyTable As String = pTable
                ' A bare name is bracketed; a name already starting with a bracket or a double
                ' quote is used as given.
                If Not MyTable.StartsWith("[") AndAlso Not MyTable.StartsWith("""") Then MyTable = "[" & MyTable & "]"
                ' WHERE 1=2 returns no rows but still fails when the table is missing, so any
                ' exception here means False.
                pTB.Open("SELECT * FROM " & MyTable & " WHERE 1=2", pADOcn)
                pTB.Close()
                If System.Runtime.InteropServices.Marshal.IsComObject(pTB) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pTB)

                pTB = Nothing
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If

        Try
            Dim catAdox As ADOX.Catalog
            Dim iTable As Integer

            Dim strTable As String
            strTable = pTable
            ' One leading and one trailing delimiter are removed, then the name is upper-cased;
            ' [Clients] and "clients" both become CLIENTS.
            If strTable.StartsWith("[") OrElse strTable.StartsWith("""") Then strTable = strTable.Substring(1)
            If strTable.EndsWith("]") OrElse strTable.EndsWith("""") Then strTable = strTable.Substring(0, strTable.Length - 1)
            strTable = strTable.ToUpper


            catAdox = New ADOX.Catalog
            'ouverture du catalog
            catAdox.ActiveConnection = pADOcn

            iTable = 0
            ' The loop stops on a match or on the last index, and the test below decides. With
            ' tables A, B, C and target C, iTable goes 0, 1, 2 and stops because 2 is not below 2;
            ' C matches, so the result is True. With an empty catalog, Tables(0) raises and the
            ' quoted probe in the Catch decides.
            Do While iTable < (catAdox.Tables.Count - 1) And catAdox.Tables(iTable).Name.ToUpper <> strTable
                iTable = iTable + 1
            Loop

            Return catAdox.Tables(iTable).Name.ToUpper = strTable

        Catch ex As Exception
            ' Fallback probe: a bare name is wrapped in double quotes rather than brackets.
            Try
                Dim pTB As New ADODB.Recordset
                Dim MyTable As String = pTable
                If Not MyTable.StartsWith("[") AndAlso Not MyTable.StartsWith("""") Then MyTable = """" & MyTable & """"
                pTB.Open("SELECT * FROM " & MyTable & " WHERE 1=2", pADOcn)
                pTB.Close()
                If System.Runtime.InteropServices.Marshal.IsComObject(pTB) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pTB)

                pTB = Nothing
                Return True
            Catch exint As Exception
                Return False
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Reads the catalog of pDataBaseName instead of probing, so the connection's current database
    ''' does not matter. Names pass through Objets.StrClean. True when at least one row matches.
    ''' </summary>
    Public Shared Function TableExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTB As New ADODB.Recordset

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "SELECT 1 FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""TABLE_NAME"" = '" & Objets.StrClean(pTableName, False) & "'"
                pTB.Open(Req, pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                Req = "SELECT 1 FROM `information_schema`.`TABLES` WHERE TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME='" & Objets.StrClean(pTableName, False) & "'"
                pTB.Open(Req, pADOcn)
            Case Else
                pTB.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""tables"" WHERE ""name"" = '" & Objets.StrClean(pTableName, False) & "'", pADOcn)
        End Select

        TableExists = pTB.EOF = False
        pTB.Close()

    End Function

    ''' <summary>
    ''' Case-insensitive search of the recordset's field names. With zero fields it returns False
    ''' before Fields(0) is touched.
    ''' </summary>
    Public Shared Function FieldExists(ByRef pRecordSet As ADODB.Recordset, ByVal pNomChamp As String) As Boolean

        Dim i As Integer
        Dim strChamp As String

        strChamp = pNomChamp.ToUpper
        i = 0

        If pRecordSet.Fields.Count = 0 Then Return False

        ' Same scan as in TableExists: the loop stops on a match or on the last index, and the
        ' comparison after it decides.
        Do While i < (pRecordSet.Fields.Count - 1) And pRecordSet.Fields(i).Name.ToUpper <> strChamp
            i = i + 1
        Loop

        Return pRecordSet.Fields(i).Name.ToUpper = strChamp

    End Function

    ''' <summary>
    ''' HANA and MySQL read their column catalogs. ACCESS opens an empty probe of the table and
    ''' scans its fields with FieldExists. Every other type falls out of the Select into the SQL
    ''' Server query below, which finds the table by OBJECT_NAME and so ignores its schema.
    ''' </summary>
    Public Shared Function ColumnExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT 1 FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME='" & Objets.StrClean(pTableName, False) & "' AND COLUMN_NAME='" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
                ColumnExists = pTB.EOF = False
                pTB.Close()
                Exit Function
            Case ADOTools.en_DataServerTypes.MySQL
                pTB.Open("SELECT 1 FROM `information_schema`.`COLUMNS` C WHERE TABLE_NAME = '" & Objets.StrClean(pTableName, False) & "' AND COLUMN_NAME = '" & Objets.StrClean(pColumnName, False) & "' AND TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName, False) & "'", pADOcn)
                ColumnExists = pTB.EOF = False
                pTB.Close()
                Exit Function
            Case ADOTools.en_DataServerTypes.ACCESS
                pTB.Open("SELECT * FROM [" & pTableName & "] WHERE 1=2", pADOcn)
                ColumnExists = FieldExists(pTB, pColumnName)
                pTB.Close()
                Exit Function
            Case Else


        End Select

        pTB.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""columns"" WHERE OBJECT_NAME(""object_id"") = '" & Objets.StrClean(pTableName, False) & "' AND ""name"" = '" & Objets.StrClean(pColumnName, False) & "'", pADOcn)

        ColumnExists = pTB.EOF = False
        pTB.Close()

    End Function

    ''' <summary>
    ''' Each dialect's query returns 1 for a nullable column. The column must exist: with no row,
    ''' reading Fields(0) at EOF raises an ADO error.
    ''' </summary>
    Public Shared Function ColumnIsNullable(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT CASE WHEN ""IS_NULLABLE"" = 'TRUE' THEN 1 ELSE 0 END FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME='" & Objets.StrClean(pTableName, False) & "' AND COLUMN_NAME='" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                pTB.Open("SELECT CASE WHEN IS_NULLABLE = 'YES' THEN 1 ELSE 0 END FROM `information_schema`.`COLUMNS` C WHERE TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME = '" & Objets.StrClean(pTableName, False) & "' AND COLUMN_NAME = '" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
            Case Else
                pTB.Open("SELECT is_nullable FROM " & QuoteIdent(pDataBaseName, """", """") & ".""sys"".""columns"" WHERE OBJECT_NAME(""object_id"") = '" & Objets.StrClean(pTableName, False) & "' AND ""name"" = '" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
        End Select

        ColumnIsNullable = pTB.Fields(0).Value = 1
        pTB.Close()

    End Function

    ''' <summary>
    ''' Returns the declared size. HANA gives LENGTH or 0; MySQL gives the character length, else
    ''' the numeric precision, else 0. SQL Server reads prec from syscolumns and, when that is NULL,
    ''' reruns with max_length from sys.columns. As with ColumnIsNullable, the column must exist.
    ''' </summary>
    Public Shared Function ColumnSize(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Integer

        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT COALESCE(""LENGTH"", 0) FROM PUBLIC.TABLE_COLUMNS WHERE SCHEMA_NAME='" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME='" & Objets.StrClean(pTableName, False) & "' AND COLUMN_NAME='" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                pTB.Open("SELECT COALESCE(CHARACTER_MAXIMUM_LENGTH, COALESCE(NUMERIC_PRECISION, 0)) FROM `information_schema`.`COLUMNS` C WHERE TABLE_SCHEMA = '" & Objets.StrClean(pDataBaseName, False) & "' AND TABLE_NAME = '" & Objets.StrClean(pTableName, False) & "' AND COLUMN_NAME = '" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
            Case Else
                pTB.Open("select prec from " & QuoteIdent(pDataBaseName, """", """") & ".""sys"".""syscolumns"" where OBJECT_NAME (id) = '" & Objets.StrClean(pTableName, False) & "' AND  ""name"" = '" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
                If pTB.Fields(0).Value Is DBNull.Value Then
                    pTB.Close()
                    pTB.Open("SELECT COALESCE(max_length, 0) FROM " & QuoteIdent(pDataBaseName, """", """") & ".""sys"".""columns"" WHERE OBJECT_NAME(""object_id"") = '" & Objets.StrClean(pTableName, False) & "' AND ""name"" = '" & Objets.StrClean(pColumnName, False) & "'", pADOcn)
                End If
        End Select

        ColumnSize = CInt(pTB.Fields(0).Value)
        pTB.Close()

    End Function

    ''' <summary>
    ''' Returns the name of the table's identity column, or "" when it has none; only the first row
    ''' is read. HANA matches only GENERATION_TYPE 'BY DEFAULT AS IDENTITY'. On SQL Server,
    ''' object_id() resolves the table name in the connection's current database, while sys.columns
    ''' is read from pDataBaseName.
    ''' </summary>
    Public Shared Function ColumnIdentityFormTable(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, Optional ByVal pIsHANA As Boolean = False) As String

        ' This new recordset is replaced by the one Execute returns.
        Dim Reponse As ADODB.Recordset = New ADODB.Recordset
        If pIsHANA Then
            Reponse = pADOcn.Execute("SELECT ""COLUMN_NAME"" from ""SYS"".""COLUMNS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""TABLE_NAME"" = '" & Objets.StrClean(pTableName, False) & "' AND ""GENERATION_TYPE"" = 'BY DEFAULT AS IDENTITY'")
        Else
            Reponse = pADOcn.Execute("select name from """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""columns"" where ""object_id"" = object_id('" & Objets.StrClean(pTableName, False) & "') and ""is_identity"" = 1")
        End If
        If Reponse.EOF Then
            ColumnIdentityFormTable = ""
        Else
            ColumnIdentityFormTable = CStr(Reponse.Fields(0).Value)
        End If
        Reponse.Close()

    End Function

    ''' <summary>
    ''' Only HANA is handled, and here it is the default type, unlike in the other methods. A
    ''' user-defined table type appears in SYS.TABLES with IS_USER_DEFINED_TYPE 'TRUE'; any other
    ''' server type throws.
    ''' </summary>
    Public Shared Function TypeExists(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTypeName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.HANADB) As Boolean

        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Dim Req As String = "SELECT 1 FROM ""SYS"".""TABLES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""IS_USER_DEFINED_TYPE"" = 'TRUE' AND ""TABLE_NAME"" = '" & Objets.StrClean(pTypeName, False) & "'"
                pTB.Open(Req, pADOCn)
            Case Else
                Throw New Exception("ADOTools.TypeExists : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
        End Select

        TypeExists = pTB.EOF = False
        pTB.Close()

    End Function

    ''' <summary>
    ''' One catalog query per dialect; True when a row matches. On SQL Server, sys.procedures is
    ''' read from pDataBaseName through a three-part name.
    ''' </summary>
    Public Shared Function ProcedureExists(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pProcedureName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT 1 FROM ""SYS"".""PROCEDURES"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""PROCEDURE_NAME"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn)
            Case ADOTools.en_DataServerTypes.MySQL
                pTB.Open("SELECT 1 FROM `information_schema`.`ROUTINES` WHERE `ROUTINE_TYPE` = 'PROCEDURE' AND `ROUTINE_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn)
            Case Else
                pTB.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""procedures"" WHERE ""name"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn)
        End Select

        ProcedureExists = pTB.EOF = False
        pTB.Close()

    End Function

    Public Shared Function GetParametersOfProcedure(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pProcedureName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Collection

        Dim RetCol As New Collection
        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT ""PARAMETER_NAME"" FROM ""SYS"".""PROCEDURE_PARAMETERS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""PROCEDURE_NAME"" = '" & Objets.StrClean(pProcedureName, False) & "' AND ""PARAMETER_TYPE"" = 'IN'", pADOCn)
            Case ADOTools.en_DataServerTypes.MySQL
                Throw New Exception("ADOTools.GetParametersOfProcedure : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
            Case Else
                ' RIGHT(UPPER(name), LEN(name) - 1) keeps every character but the first.
                pTB.Open("SELECT RIGHT(UPPER(p.name), LEN(p.name) - 1) AS ""name"" FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""parameters"" p INNER JOIN """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""procedures"" pr ON pr.object_id = p.object_id WHERE pr.""name"" = '" & Objets.StrClean(pProcedureName, False) & "'", pADOCn)
        End Select

        Do Until pTB.EOF
            RetCol.Add(pTB.Fields(0).Value.ToString(), pTB.Fields(0).Value.ToString())
            pTB.MoveNext()
        Loop
        pTB.Close()

        GetParametersOfProcedure = RetCol

    End Function

    ''' <summary>
    ''' Same shape as GetParametersOfProcedure. On SQL Server, parameters are joined to sys.objects
    ''' rows of the function kinds FN, IF, TF, FS and FT instead of sys.procedures.
    ''' </summary>
    Public Shared Function GetParametersOfFunction(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pFunctionName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Collection
        Dim RetCol As New Collection
        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT ""PARAMETER_NAME"" FROM ""SYS"".""FUNCTION_PARAMETERS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""FUNCTION_NAME"" = '" & Objets.StrClean(pFunctionName, False) & "' AND ""PARAMETER_TYPE"" = 'IN'", pADOCn)
            Case ADOTools.en_DataServerTypes.MySQL
                Throw New Exception("ADOTools.GetParametersOfFunction : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
            Case Else
                pTB.Open("SELECT RIGHT(UPPER(p.""name""), LEN(p.""name"") - 1) AS ""name"" FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""parameters"" p INNER JOIN """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""objects"" o ON o.""object_id"" = p.""object_id"" WHERE o.""type"" IN (N'FN', N'IF', N'TF', N'FS', N'FT') AND o.""name"" = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn)
        End Select

        Do Until pTB.EOF
            RetCol.Add(pTB.Fields(0).Value.ToString(), pTB.Fields(0).Value.ToString())
            pTB.MoveNext()
        Loop
        pTB.Close()

        GetParametersOfFunction = RetCol

    End Function

    ''' <summary>
    ''' HANA and MySQL drop a schema-qualified name. SQL Server drops the bare name, so it acts in
    ''' the connection's current database and pDataBaseName plays no part.
    ''' </summary>
    Public Shared Sub DropProcedure(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pProcedureName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "DROP PROCEDURE """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pProcedureName, False) & """"
            Case ADOTools.en_DataServerTypes.MySQL
                Req = "DROP PROCEDURE `" & Objets.StrClean(pDataBaseName, False) & "`.`" & Objets.StrClean(pProcedureName, False) & "`"
            Case Else
                Req = "DROP PROCEDURE """ & Objets.StrClean(pProcedureName, False) & """"
        End Select

        pADOCn.Execute(Req)

    End Sub

    ''' <summary>
    ''' SQL Server counts the function types FN, IF, TF, FS and FT from sys.objects of
    ''' pDataBaseName.
    ''' </summary>
    Public Shared Function FunctionExists(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pFunctionName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTB As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTB.Open("SELECT 1 FROM ""SYS"".""FUNCTIONS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""FUNCTION_NAME"" = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn)
            Case ADOTools.en_DataServerTypes.MySQL
                pTB.Open("SELECT 1 FROM `information_schema`.`ROUTINES` WHERE `ROUTINE_TYPE` = 'FUNCTION' AND `ROUTINE_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `SPECIFIC_NAME` = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn)
            Case Else
                pTB.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""objects"" WHERE ""type"" IN (N'FN', N'IF', N'TF', N'FS', N'FT') AND ""NAME"" = '" & Objets.StrClean(pFunctionName, False) & "'", pADOCn)
        End Select

        FunctionExists = pTB.EOF = False
        pTB.Close()

    End Function

    ''' <summary>
    ''' As in DropProcedure, the SQL Server form uses only the function name, in the current
    ''' database.
    ''' </summary>
    Public Shared Sub DropFunction(ByRef pADOCn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pFunctionName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "DROP FUNCTION """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pFunctionName, False) & """"
            Case ADOTools.en_DataServerTypes.MySQL
                Req = "DROP FUNCTION `" & Objets.StrClean(pDataBaseName, False) & "`.`" & Objets.StrClean(pFunctionName, False) & "`"
            Case Else
                Req = "DROP FUNCTION """ & Objets.StrClean(pFunctionName, False) & """"
        End Select

        pADOCn.Execute(Req)

    End Sub

    ''' <summary>
    ''' On SQL Server, an empty pDataBaseName reads sys.views of the current database instead of
    ''' using a three-part name.
    ''' </summary>
    Public Shared Function ViewExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pViewName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTV As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTV.Open("SELECT 1 FROM ""SYS"".""VIEWS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""VIEW_NAME"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                pTV.Open("SELECT 1 FROM `information_schema`.`VIEWS` WHERE `TABLE_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `TABLE_NAME` = '" & Objets.StrClean(pViewName, False) & "'", pADOcn)
            Case Else
                If pDataBaseName <> "" Then
                    pTV.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""views"" WHERE ""name"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn)
                Else
                    pTV.Open("SELECT 1 FROM ""sys"".""views"" WHERE ""name"" = '" & Objets.StrClean(pViewName, False) & "'", pADOcn)
                End If
        End Select

        ViewExists = pTV.EOF = False
        pTV.Close()

    End Function

    ''' <summary>
    ''' As in DropProcedure, the SQL Server form uses only the view name, in the current database.
    ''' </summary>
    Public Shared Sub DropView(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pViewName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "DROP VIEW """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pViewName, False) & """"
            Case ADOTools.en_DataServerTypes.MySQL
                Req = "DROP VIEW `" & Objets.StrClean(pDataBaseName, False) & "`.`" & Objets.StrClean(pViewName, False) & "`"
            Case Else
                Req = "DROP VIEW """ & Objets.StrClean(pViewName, False) & """"
        End Select

        pADOcn.Execute(Req)

    End Sub

    ''' <summary>
    ''' HANA returns whole rows and the others SELECT 1; only EOF is tested. On SQL Server,
    ''' OBJECT_ID takes the dbo-qualified name and resolves it in the connection's current database,
    ''' while sys.objects is read from pDataBaseName.
    ''' </summary>
    Public Shared Function TriggerExists(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTriggerName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Boolean

        Dim pTT As New ADODB.Recordset

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                pTT.Open("SELECT * FROM ""SYS"".""TRIGGERS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""TRIGGER_NAME"" = '" & Objets.StrClean(pTriggerName, False) & "'", pADOcn)
            Case ADOTools.en_DataServerTypes.MySQL
                pTT.Open("SELECT 1 FROM `information_schema`.`TRIGGERS` WHERE `TRIGGER_SCHEMA` = '" & Objets.StrClean(pDataBaseName, False) & "' AND `TRIGGER_NAME` = '" & Objets.StrClean(pTriggerName, False) & "'", pADOcn)
            Case Else
                ' Closing brackets in the name are doubled so the name stays inside [..].
                pTT.Open("SELECT 1 FROM """ & Objets.StrClean(pDataBaseName, False) & """.""sys"".""objects"" WHERE ""object_id"" = OBJECT_ID(N'[dbo].[" & Objets.StrClean(pTriggerName.Replace("]", "]]"), False) & "]') AND ""type"" = N'TR'", pADOcn)
        End Select

        TriggerExists = pTT.EOF = False
        pTT.Close()

    End Function

    ''' <summary>
    ''' HANA and MySQL drop a schema-qualified name in one statement. On SQL Server the statement
    ''' names only the trigger, so the connection switches to pDataBaseName, drops the trigger and
    ''' switches back to the database it was on.
    ''' </summary>
    Public Shared Sub DropTrigger(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTriggerName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim strReq As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                strReq = "DROP TRIGGER """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pTriggerName, False) & """"
            Case ADOTools.en_DataServerTypes.MySQL
                strReq = "DROP TRIGGER `" & Objets.StrClean(pDataBaseName, False) & "`.`" & Objets.StrClean(pTriggerName, False) & "`"
            Case Else
                ' The current database name is read first so the exact original can be restored.
                ' If the DROP raises, the switch back is skipped and the connection stays on
                ' pDataBaseName.
                Dim strCurrentDBName As String = CStr(ADOTools.GetSelect(pADOcn, "SELECT db_name()"))
                If strCurrentDBName <> pDataBaseName Then
                    pADOcn.Execute("USE " & QuoteIdent(pDataBaseName, "[", "]"))
                End If
                pADOcn.Execute("DROP TRIGGER """ & Objets.StrClean(pTriggerName, False) & """")
                If strCurrentDBName <> pDataBaseName Then
                    pADOcn.Execute("USE " & QuoteIdent(strCurrentDBName, "[", "]"))
                End If
                Exit Sub
        End Select

        pADOcn.Execute(strReq)

    End Sub

    ''' <summary>
    ''' pType is appended as raw SQL, for example "varchar(50) NULL". HANA wraps the column in ADD (
    ''' ... ). SQL Server addresses the table as database..table, so the column lands in the default
    ''' schema of that database.
    ''' </summary>
    Public Shared Sub AddColumn(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pTableName, False) & """ ADD ( """ & Objets.StrClean(pColumnName, False) & """ " & pType & ")"
            Case ADOTools.en_DataServerTypes.MySQL
                Req = "ALTER TABLE `" & Objets.StrClean(pDataBaseName, False) & "`.`" & Objets.StrClean(pTableName, False) & "` ADD `" & Objets.StrClean(pColumnName, False) & "` " & pType
            Case Else
                Req = "ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """..""" & Objets.StrClean(pTableName, False) & """ ADD """ & Objets.StrClean(pColumnName, False) & """ " & pType
        End Select

        pADOcn.Execute(Req)

    End Sub

    ''' <summary>
    ''' Same addressing as AddColumn, with each dialect's verb for changing a column: ALTER ( ... )
    ''' on HANA, MODIFY on MySQL, ALTER COLUMN on SQL Server.
    ''' </summary>
    Public Shared Sub ModifyColumn(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pColumnName As String, ByVal pType As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pTableName, False) & """ ALTER ( """ & Objets.StrClean(pColumnName, False) & """ " & pType & ")"
            Case ADOTools.en_DataServerTypes.MySQL
                Req = "ALTER TABLE `" & Objets.StrClean(pDataBaseName, False) & "`.`" & Objets.StrClean(pTableName, False) & "` MODIFY `" & Objets.StrClean(pColumnName, False) & "` " & pType
            Case Else
                Req = "ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """.." & Objets.StrClean(pTableName, False) & " ALTER COLUMN """ & Objets.StrClean(pColumnName, False) & """ " & pType
        End Select

        pADOcn.Execute(Req)

    End Sub

    '******************************************************************************************************************************************************
    Public Shared Function RenommeChamp(ByRef ADOcn As ADODB.Connection, ByVal pTable As String, ByVal pAncienNom As String, ByVal pNouveauNom As String) As Boolean
        '******************************************************************************************************************************************************
        If pNouveauNom = pAncienNom Then Return True

        ' Renames through the ADOX catalog of the connection. A same-name request already returned
        ' True above without opening the catalog.
        Dim cat As New ADOX.Catalog

        cat.ActiveConnection = ADOcn
        ' Setting the ADOX column Name renames the column in the database. A missing table or
        ' column raises instead of returning False, so True is the only value ever returned.
        cat.Tables(pTable).Columns(pAncienNom).Name = pNouveauNom
        Return True

    End Function

    ''' <summary>
    ''' Returns the stored spelling of a table or column whose name matches case-insensitively, so
    ''' generated SQL can quote it exactly. The column lookup matches the table name exactly, so
    ''' pass the stored table spelling. No match raises, because Fields(0) is read at EOF. CopyTable
    ''' uses it when pDestinationIsHanaPleaseRestoreCases is set.
    ''' </summary>
    Public Shared Function HANARestoreCase(pADOcn As ADODB.Connection, pTableName As String, Optional pColumnName As String = "") As String
        Dim pTB As New ADODB.Recordset

        If pColumnName = "" Then
            pTB.Open("SELECT TABLE_NAME FROM PUBLIC.TABLES WHERE UCASE(TABLE_NAME)=UCASE('" & Objets.StrClean(pTableName, False) & "')", pADOcn)
        Else
            pTB.Open("SELECT COLUMN_NAME FROM PUBLIC.TABLE_COLUMNS WHERE TABLE_NAME='" & Objets.StrClean(pTableName, False) & "' AND UCASE(COLUMN_NAME)=UCASE('" & Objets.StrClean(pColumnName, False) & "')", pADOcn)
        End If
        HANARestoreCase = Objets.GetStr(pTB.Fields(0).Value, False)
        pTB.Close()

    End Function


    ''' <summary>
    ''' Returns a runnable CREATE text. On HANA, the object type read from PUBLIC.OBJECTS picks the
    ''' catalog view and name column: type VIEW queries PUBLIC.VIEWS by VIEW_NAME and prefixes
    ''' CREATE VIEW "name" AS to its DEFINITION. On SQL Server, it returns DEFINITION from
    ''' sys.sql_modules of pDataBaseName; objects without a module, such as tables, give "" through
    ''' GetSelect.
    ''' </summary>
    Public Shared Function ObjectDefinition(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pObjectName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As String

        'On fait le minimum pour créer proprement une table, pb principal, la définition ne se fait pas de la même façon
        Select Case SimplifiedServerType(pServerType)
            Case ADOTools.en_DataServerTypesSimple.HANADB
                Dim ObjectType As String = CStr(ADOTools.GetSelect(pADOcn, "SELECT OBJECT_TYPE FROM PUBLIC.OBJECTS WHERE SCHEMA_NAME='" & Objets.StrClean(pDataBaseName, False) & "' AND OBJECT_NAME='" & Objets.StrClean(pObjectName, False) & "'"))
                ObjectDefinition = CStr(ADOTools.GetSelect(pADOcn, "SELECT CASE WHEN '" & ObjectType & "'='VIEW' THEN 'CREATE VIEW """ & pObjectName & """ AS ' ELSE '' END || DEFINITION FROM PUBLIC." & ObjectType & "S WHERE SCHEMA_NAME='" & Objets.StrClean(pDataBaseName, False) & "' AND " & ObjectType & "_NAME='" & Objets.StrClean(pObjectName, False) & "'"))
            Case ADOTools.en_DataServerTypesSimple.MSSQL
                ObjectDefinition = CStr(ADOTools.GetSelect(pADOcn, "SELECT DEFINITION FROM " & QuoteIdent(pDataBaseName, "[", "]") & ".sys.sql_modules T1 INNER JOIN " & QuoteIdent(pDataBaseName, "[", "]") & ".sys.objects T2 ON T2.object_id=T1.object_id WHERE name='" & Objets.StrClean(pObjectName, False) & "'"))
            Case Else
                Throw New Exception("ADOTools.ObjectDefinition : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
        End Select

    End Function

    ''' <summary>
    ''' Returns the DROP statement text without running it. HANA uses the type read from
    ''' PUBLIC.OBJECTS. SQL Server maps the function types FN, IF and TF, views, procedures and
    ''' tables to their keyword. It reads sys.objects of the current database, not pDataBaseName, so
    ''' callers switch database first, as RenameSQLObject does.
    ''' </summary>
    Public Shared Function ObjectDropDefinition(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pObjectName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As String

        Select Case SimplifiedServerType(pServerType)
            Case ADOTools.en_DataServerTypesSimple.HANADB
                Dim ObjectType As String = CStr(ADOTools.GetSelect(pADOcn, "SELECT OBJECT_TYPE FROM PUBLIC.OBJECTS WHERE SCHEMA_NAME='" & Objets.StrClean(pDataBaseName, False) & "' AND OBJECT_NAME='" & Objets.StrClean(pObjectName, False) & "'"))
                Return "DROP " & ObjectType & " """ & pObjectName & """"
            Case ADOTools.en_DataServerTypesSimple.MSSQL
                Return CStr(ADOTools.GetSelect(pADOcn, "select 'DROP '+CASE WHEN [type] IN ('FN','IF','TF') THEN 'FUNCTION' WHEN [type]='V' THEN 'VIEW' WHEN [type]='P' THEN 'PROCEDURE' WHEN [type]='U' THEN 'TABLE' END+' ['+name+']' from sys.objects where name='" & Objets.StrClean(pObjectName, False) & "'"))
            Case Else
                Throw New Exception("ADOTools.ObjectDropDefinition : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
        End Select

    End Function

    ''' <summary>
    ''' Returns a DataTable of (database or schema, dependent object name) for every object that
    ''' references pObjectName in pDataBaseName. On SQL Server it builds one UNION ALL query with a
    ''' branch per database from GetDataBasesList, since each referencing database holds its own
    ''' dependency rows. On HANA it reads PUBLIC.OBJECT_DEPENDENCIES filtered on dependency_type 1.
    ''' </summary>
    Public Shared Function ObjectsDependant(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pObjectName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As DataTable

        Dim pSrvType As ADOTools.en_DataServerTypesSimple = SimplifiedServerType(pServerType)
        Dim pTB As New ADODB.Recordset
        Dim RetDT As New System.Data.DataTable
        Dim strTableName As String = pObjectName

        Select Case pSrvType
            Case ADOTools.en_DataServerTypesSimple.MSSQL

                'on regarde si le nom de table est déjà qualifié ie. avec un point
                'pour le moment on ne gére pas les bases croisées -> on ne fait qu'un essai pour trouver un nom qualifié valide
                If Not strTableName.Contains(".") Then
                    'pas de point, on essaye d'ajouter la qualification standard "dbo"
                    strTableName = "dbo." & strTableName
                End If

                'si dans un même select on a un synonyme et la table existante, on privilégie l'objet qui fait vraiment partie de la base
                Dim DBList As String() = ADOTools.GetDataBasesList(pADOcn, en_DataServerTypes.MSSQL)
                Dim tmpStr As String = ""
                ' Every "?" is replaced by a database name: in the literal first column, in the
                ' [?] qualifiers and in the unqualified-reference test. Only references naming
                ' pDataBaseName, or unqualified references inside pDataBaseName itself, match.
                ' COLLATE gives every branch the same collation so UNION ALL can combine names
                ' from databases with different collations.
                Dim tmpReq As String = "SELECT '?', T2.name COLLATE French_CI_AS FROM [?].sys.sql_expression_dependencies T1 left join [?].sys.objects T2 on T2.object_id=t1.referencing_id where referenced_entity_name='" & Objets.StrClean(pObjectName, False) & "' and (referenced_database_name='" & Objets.StrClean(pDataBaseName, False) & "' or (referenced_database_name is null and '?'='" & Objets.StrClean(pDataBaseName, False) & "'))"
                For Each DBName As String In DBList
                    ' With databases A and B this gives "SELECT 'A', ... FROM [A].sys... UNION ALL
                    ' SELECT 'B', ... FROM [B].sys... UNION ALL ", and the trailing separator is
                    ' cut next.
                    tmpStr = tmpStr & tmpReq.Replace("?", DBName) & " UNION ALL "
                Next
                tmpStr = Objets.StrRemoveEnd(tmpStr, " UNION ALL ")
                Return ADOTools.QueryToDataTable(pADOcn, tmpStr)
            Case ADOTools.en_DataServerTypesSimple.HANADB
                Return ADOTools.QueryToDataTable(pADOcn, "select dependent_schema_name, dependent_object_name from public.object_dependencies where base_schema_name='" & Objets.StrClean(pDataBaseName, False) & "' and base_object_name='" & Objets.StrClean(pObjectName, False) & "' and dependency_type=1")
            Case Else
                Throw New Exception("ADOTools.ObjectsDependant : Le type de serveur '" & pServerType.ToString() & "' n'est pas géré.")
        End Select

    End Function

    Public Shared Function ReplaceSQLObjectInReqSql(pReqSql As String, pAncienNom As String, pNouveauNom As String) As String

        Return System.Text.RegularExpressions.Regex.Replace(pReqSql, "(?<![-@])\b" & pAncienNom & "\b(?!-)", pNouveauNom, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Uses the same pattern as ReplaceSQLObjectInReqSql and returns the string "True" or "False".
    ''' </summary>
    Public Shared Function ExistsSQLObjectInReqSql(pReqSql As String, pObjetSql As String) As String
        Return CStr(System.Text.RegularExpressions.Regex.IsMatch(pReqSql, "(?<![-@])\b" & pObjetSql & "\b(?!-)", System.Text.RegularExpressions.RegexOptions.IgnoreCase))
    End Function


    ' Renommage d'un objet SQL (View,table,fonction,procedure)
    Public Shared Sub RenameSQLObject(pADOcn As ADODB.Connection, pDataBaseName As String, pAncienNom As String, pNouveauNom As String, Optional pFichierSauvegarde As String = "", Optional pFichierCopieScriptDestination As String = "", Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL2012)

        ' Renames a view, function, procedure or table by re-creating it. Dependants are found
        ' first and optionally backed up to pFichierSauvegarde. Inside one transaction, the object
        ' is created under the new name, each dependant is dropped and re-created with the name
        ' replaced, and the old object is dropped last. When pFichierCopieScriptDestination is
        ' given, every executed statement is also written there. Any failure rolls back and
        ' rethrows.
        Dim IsMSSQL As Boolean = SimplifiedServerType(pServerType) = ADOTools.en_DataServerTypesSimple.MSSQL
        Dim strObjectDropDef As String = ""
        Dim strNewObjectDef As String = ""
        Dim strBlocStart As String = ""
        Dim strDBNameCurrent As String = ""
        strDBNameCurrent = pDataBaseName

        'Trouve la bonne base de données
        strBlocStart = CStr(IIf(IsMSSQL, "USE [" & strDBNameCurrent & "];" & vbNewLine, "SET SCHEMA """ & strDBNameCurrent & """"))
        ' Sends USE on SQL Server and SET SCHEMA otherwise. IsMSSQL only separates SQL Server from
        ' HANA, because SimplifiedServerType throws for ACCESS and ObjectsDependant throws for
        ' MySQL.
        pADOcn.Execute(strBlocStart)

        ' Dependants are read before any change, while they still reference the old name.
        Dim tbDep As DataTable = ObjectsDependant(pADOcn, pDataBaseName, pAncienNom, pServerType)
        'Sauvegarde des objets qui sont dépendants sur l'ancien nom
        If pFichierSauvegarde <> "" Then
            ' The backup holds the current definition of each dependant, followed by ";" and, on
            ' SQL Server, a GO line. A database switch is written whenever a dependant's database
            ' differs from the previous one.
            Objets.FileWrite(pFichierSauvegarde, strBlocStart & vbNewLine, False, False, Nothing)
            Objets.FileWrite(pFichierSauvegarde, "--Objet Dépendant de " & pAncienNom & vbNewLine, True, False, Nothing)

            For Each dr As DataRow In tbDep.Rows
                ' Rows come grouped by database, because each UNION ALL branch covers one
                ' database, so a switch is written only when the group changes.
                If dr(0).ToString() <> strDBNameCurrent Then
                    strDBNameCurrent = dr(0).ToString()
                    Objets.FileWrite(pFichierSauvegarde, CStr(IIf(IsMSSQL, "USE [" & strDBNameCurrent & "];" & vbNewLine, "SET SCHEMA """ & strDBNameCurrent & """;")), True, False, Nothing)
                End If
                Objets.FileWrite(pFichierSauvegarde, ADOTools.ObjectDefinition(pADOcn, dr(0).ToString(), dr(1).ToString(), pServerType) & ";" & vbNewLine & CStr(IIf(IsMSSQL, "GO" & vbNewLine, "")), True, False, Nothing)
            Next

        End If

        ' Resets to the target database for the script copy. On SQL Server the switch is rebuilt
        ' without its semicolon, which the file write adds.
        strDBNameCurrent = pDataBaseName
        If IsMSSQL Then strBlocStart = "USE [" & strDBNameCurrent & "]" & vbNewLine

        If pFichierCopieScriptDestination <> "" Then
            Objets.FileWrite(pFichierCopieScriptDestination, strBlocStart & ";" & vbNewLine, False, False, Nothing)
        End If
        pADOcn.Execute(strBlocStart)

        Try
            ' The transaction covers only statements on this connection; the script files are
            ' written as the work proceeds and are not undone on rollback.
            pADOcn.BeginTrans()

            'Récupère la déf de l'objet
            strNewObjectDef = ReplaceSQLObjectInReqSql(ADOTools.ObjectDefinition(pADOcn, pDataBaseName, pAncienNom, pServerType), pAncienNom, pNouveauNom)
            'Script sur objet principale
            If pFichierCopieScriptDestination <> "" Then
                Objets.FileWrite(pFichierCopieScriptDestination, strNewObjectDef & ";" & vbNewLine, True, False, Nothing)
            End If
            ' The new object is created first so the re-created dependants, which now reference
            ' the new name, can find it.
            pADOcn.Execute(strNewObjectDef)

            'Création des dépendances
            strDBNameCurrent = pDataBaseName
            For Each dr As DataRow In tbDep.Rows
                If dr(0).ToString() <> strDBNameCurrent Then
                    strDBNameCurrent = dr(0).ToString()
                    strBlocStart = CStr(IIf(IsMSSQL, "USE [" & strDBNameCurrent & "]" & vbNewLine, "SET SCHEMA """ & strDBNameCurrent & """"))
                    If pFichierCopieScriptDestination <> "" Then
                        Objets.FileWrite(pFichierCopieScriptDestination, strBlocStart & ";" & vbNewLine, True, False, Nothing)
                    End If
                    pADOcn.Execute(strBlocStart)
                End If

                'Get object dropdefinition
                strObjectDropDef = ADOTools.ObjectDropDefinition(pADOcn, dr(0).ToString(), dr(1).ToString(), pServerType)

                'Get object definition in case of RENAME
                strNewObjectDef = ReplaceSQLObjectInReqSql(ADOTools.ObjectDefinition(pADOcn, dr(0).ToString(), dr(1).ToString(), pServerType), pAncienNom, pNouveauNom)

                'Rename dependant object 

                If pFichierCopieScriptDestination <> "" Then
                    ' The drop text and the rewritten definition were both fetched before the drop
                    ' runs, because ObjectDefinition reads the catalog entry that the drop
                    ' removes.
                    Objets.FileWrite(pFichierCopieScriptDestination, strObjectDropDef & ";" & vbNewLine, True, False, Nothing)
                End If
                pADOcn.Execute(strObjectDropDef)
                If pFichierCopieScriptDestination <> "" Then
                    Objets.FileWrite(pFichierCopieScriptDestination, strNewObjectDef & ";" & vbNewLine, True, False, Nothing)
                End If
                pADOcn.Execute(strNewObjectDef)
            Next

            'Remise en place de la DB en cours si dans DBDepend on a eu un changement
            If strDBNameCurrent <> pDataBaseName Then
                ' Switches back so that ObjectDropDefinition, which reads the current database on
                ' SQL Server, finds the old object.
                strDBNameCurrent = pDataBaseName
                strBlocStart = CStr(IIf(IsMSSQL, "USE [" & strDBNameCurrent & "]" & vbNewLine, "SET SCHEMA """ & strDBNameCurrent & """"))
                If pFichierCopieScriptDestination <> "" Then
                    Objets.FileWrite(pFichierCopieScriptDestination, strBlocStart & ";" & vbNewLine, True, False, Nothing)
                End If
                pADOcn.Execute(strBlocStart)
            End If

            ' The old object is dropped only after every dependant has been moved to the new name.
            strObjectDropDef = ADOTools.ObjectDropDefinition(pADOcn, pDataBaseName, pAncienNom, pServerType)

            If pFichierCopieScriptDestination <> "" Then
                Objets.FileWrite(pFichierCopieScriptDestination, strObjectDropDef & ";" & vbNewLine, True, False, Nothing)
            End If
            pADOcn.Execute(strObjectDropDef)

            pADOcn.CommitTrans()

        Catch ex As Exception
            ' Rolls back everything run on the connection since BeginTrans, then rethrows the
            ' original exception.
            pADOcn.RollbackTrans()
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Returns one row per primary-key column, with columns in this order: schema, table, index
    ''' name, position in the key, column name, index type and fill factor. HANA filters on
    ''' pDataBaseName. The SQL Server query reads the current database, ordered by table and then
    ''' key position. MySQL throws.
    ''' </summary>
    Public Shared Function GetPrimaryKeysInDataBase(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As DataTable

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "SELECT i.""SCHEMA_NAME"" AS ""SCHEMA"", i.""TABLE_NAME"" AS ""TABLE"", i.""INDEX_NAME"", ic.""POSITION"", ic.""COLUMN_NAME"" AS ""COLUMN"", i.""INDEX_TYPE"" AS ""TYPE"", i.""BTREE_FILL_FACTOR"" AS ""FILL_FACTOR"" FROM ""SYS"".""INDEXES"" i INNER JOIN ""SYS"".""INDEX_COLUMNS"" ic ON ic.""SCHEMA_NAME"" = i.""SCHEMA_NAME"" AND ic.""INDEX_NAME"" = i.""INDEX_NAME"" WHERE i.""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND i.""CONSTRAINT"" = 'PRIMARY KEY'"
            Case ADOTools.en_DataServerTypes.MySQL
                Throw New InvalidOperationException("La récupération des clés primaires dans MySQL n'est pas géré.")
            Case Else
                Req = "SELECT schema_name(ta.schema_id) AS ""SCHEMA"", ta.name AS ""TABLE"", ind.name AS ""INDEX_NAME"", indcol.key_ordinal AS ""POSITION"", col.name AS ""COLUMN_NAME"", ind.type_desc AS ""TYPE"", ind.fill_factor AS ""FILL_FACTOR"" from sys.tables ta inner join sys.indexes ind on ind.object_id = ta.object_id inner join sys.index_columns indcol on indcol.object_id = ta.object_id and indcol.index_id = ind.index_id inner join sys.columns col on col.object_id = ta.object_id and col.column_id = indcol.column_id where ind.is_primary_key = 1 order by ta.name,indcol.key_ordinal"
        End Select
        GetPrimaryKeysInDataBase = ADOTools.QueryToDataTable(pADOcn, Req)

    End Function

    ''' <summary>
    ''' Returns constraint names only, added without keys. SQL Server reads sysforeignkeys of the
    ''' current database and keeps enabled constraints. It gets one row per column pair, so a
    ''' multi-column key's name appears once per column. MySQL throws.
    ''' </summary>
    Public Shared Function GetForeignKeys(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As Collection

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "SELECT ""CONSTRAINT_NAME"" FROM ""SYS"".""REFERENTIAL_CONSTRAINTS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""TABLE_NAME"" = '" & Objets.StrClean(pTableName, False) & "'"
            Case ADOTools.en_DataServerTypes.MySQL
                Throw New InvalidOperationException("La récupération des clés étrangères dans MySQL n'est pas géré.")
            Case Else
                Req = "SELECT OBJECT_NAME(CONSTID) AS CONSTRAINT_NAME FROM SYSFOREIGNKEYS WITH (NOLOCK) WHERE OBJECTPROPERTY(CONSTID, 'CNSTISDISABLED') = 0 AND OBJECT_NAME(FKEYID)='" & Objets.StrClean(pTableName, False) & "'"
        End Select

        Dim RetColl As Collection = New Collection

        For Each dr As DataRow In ADOTools.QueryToDataTable(pADOcn, Req).Rows
            RetColl.Add(dr(0))
        Next

        GetForeignKeys = RetColl

    End Function

    ''' <summary>
    ''' HANA only. Fills an FKDefinition from the first matching row. REFERENCED_SCHEMA_NAME is read
    ''' but not stored, and DeleteOnCascade is True only when DELETE_RULE is "CASCADE". With no
    ''' match, the returned FKDefinition keeps its fields at Nothing.
    ''' </summary>
    Public Shared Function GetForeignKeyDefinition(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pFKName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL) As FKDefinition

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "SELECT ""TABLE_NAME"", ""COLUMN_NAME"", ""REFERENCED_SCHEMA_NAME"", ""REFERENCED_TABLE_NAME"", ""REFERENCED_COLUMN_NAME"", ""DELETE_RULE"" FROM ""SYS"".""REFERENTIAL_CONSTRAINTS"" WHERE ""SCHEMA_NAME"" = '" & Objets.StrClean(pDataBaseName, False) & "' AND ""CONSTRAINT_NAME"" = '" & Objets.StrClean(pFKName, False) & "'"
            Case Else
                Throw New InvalidOperationException("La récupération de la définition de la clé étrangère n'est pas géré.")
        End Select

        Dim retVal As New FKDefinition()

        Dim dt As DataTable = ADOTools.QueryToDataTable(pADOcn, Req)

        If dt.Rows.Count > 0 Then
            retVal.Name = pFKName
            retVal.DataBaseName = pDataBaseName
            retVal.TableName = CStr(dt.Rows(0)(0))
            retVal.ColumnName = CStr(dt.Rows(0)(1))
            retVal.Referenced_TableName = CStr(dt.Rows(0)(3))
            retVal.Referenced_ColumnName = CStr(dt.Rows(0)(4))
            retVal.DeleteOnCascade = dt.Rows(0)(5) = "CASCADE"
        End If

        GetForeignKeyDefinition = retVal

    End Function

    ''' <summary>
    ''' HANA qualifies the table with the schema, SQL Server uses database..table, and MySQL throws.
    ''' </summary>
    Public Shared Sub DropConstraint(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pTableName As String, ByVal pConstraintName As String, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = "ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pTableName, False) & """ DROP CONSTRAINT """ & Objets.StrClean(pConstraintName, False) & """"
            Case ADOTools.en_DataServerTypes.MySQL
                Throw New InvalidOperationException("La suppression de la clé étrangère n'est pas géré.")
            Case Else
                Req = "ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """..""" & Objets.StrClean(pTableName, False) & """ DROP CONSTRAINT """ & Objets.StrClean(pConstraintName, False) & """"
        End Select

        pADOcn.Execute(Req)

    End Sub

    ''' <summary>
    ''' HANA only. The constraint name is built from the definition, not from FKDefinition.Name:
    ''' table Orders, column CustId and referenced Customers.Id give "FKOrders_CustId_Customers_Id".
    ''' The referenced table is unqualified, so it resolves in the current schema.
    ''' </summary>
    Public Shared Sub AddForeignKey(ByRef pADOcn As ADODB.Connection, ByVal pDataBaseName As String, ByVal pFKDef As FKDefinition, Optional pServerType As en_DataServerTypes = en_DataServerTypes.MSSQL)

        Dim Req As String = ""

        Select Case pServerType
            Case ADOTools.en_DataServerTypes.HANADB
                Req = CStr("ALTER TABLE """ & Objets.StrClean(pDataBaseName, False) & """.""" & Objets.StrClean(pFKDef.TableName, False) & """ ADD CONSTRAINT ""FK" & Objets.StrClean(pFKDef.TableName, False) & "_" & Objets.StrClean(pFKDef.ColumnName, False) & "_" & Objets.StrClean(pFKDef.Referenced_TableName, False) & "_" & Objets.StrClean(pFKDef.Referenced_ColumnName, False) & """ FOREIGN KEY (""" & Objets.StrClean(pFKDef.ColumnName, False) & """) REFERENCES """ & Objets.StrClean(pFKDef.Referenced_TableName, False) & """(""" & Objets.StrClean(pFKDef.Referenced_ColumnName, False) & """)" + IIf(pFKDef.DeleteOnCascade, " ON DELETE CASCADE", ""))
            Case Else
                Throw New InvalidOperationException("La création de la clé étrangère n'est pas géré.")
        End Select

        pADOcn.Execute(Req)

    End Sub

    ''' <summary>
    ''' Carries a single-column foreign key from GetForeignKeyDefinition to AddForeignKey, for
    ''' example to drop a constraint with DropConstraint and add it back.
    ''' </summary>
    Public Class FKDefinition
        Public Name As String
        Public DataBaseName As String
        Public TableName As String
        Public ColumnName As String
        Public Referenced_TableName As String
        Public Referenced_ColumnName As String
        Public DeleteOnCascade As Boolean = False
    End Class


    '******************************************************************************************************************************************************
    Public Shared Function GetRecordCount(ByRef pADOcn As ADODB.Connection, ByRef pTb As ADODB.Recordset) As Integer
        '******************************************************************************************************************************************************
        Dim iCount As Integer
        Dim pTableTmp As ADODB.Recordset
        Dim Req As String


        ' RecordCount is -1 when the cursor cannot report it. The count then comes from wrapping
        ' the recordset's Source as a derived table: Source "SELECT * FROM T" gives "SELECT
        ' COUNT(1) FROM (SELECT * FROM T)v". Source must be query text that is valid in that
        ' position.
        iCount = pTb.RecordCount

        If iCount = -1 Then
            Req = "SELECT COUNT(1) FROM (" + pTb.Source + ")v"
            pTableTmp = New ADODB.Recordset
            pTableTmp.Open(Req, pADOcn)
            iCount = CInt(pTableTmp.Fields(0).Value)
            pTableTmp.Close()
        End If

        GetRecordCount = iCount

    End Function

    ''' <summary>
    ''' A missing field gives 0 instead of raising; a present field goes through Objets.GetVal with
    ''' 0 as the fallback.
    ''' </summary>
    Public Shared Function FGetVal(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As Double

        If FieldExists(pRecordSet, pFieldName) Then
            Return Objets.GetVal(pRecordSet.Fields(pFieldName).Value, 0)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' A missing field gives ""; a present field goes through Objets.GetStr.
    ''' </summary>
    Public Shared Function FGetStr(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As String

        If FieldExists(pRecordSet, pFieldName) Then
            Return Objets.GetStr(pRecordSet.Fields(pFieldName).Value, False)
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A missing field returns Nothing (Date.MinValue), while a present field is read with
    ''' #1/1/1900# passed as the fallback, so the two cases give different dates.
    ''' </summary>
    Public Shared Function FGetDate(ByRef pRecordSet As ADODB.Recordset, ByVal pFieldName As String) As Date

        If FieldExists(pRecordSet, pFieldName) Then
            Return Objets.GetDate(pRecordSet.Fields(pFieldName).Value, #1/1/1900#)
        Else
            Return Nothing
        End If

    End Function

    '******************************************************************************************************************************************************
    Public Shared Function GetSelect(ByVal ADOcn As ADODB.Connection, ByVal ReqSql As String) As Object
        '******************************************************************************************************************************************************
        Dim RecordSet As ADODB.Recordset

        RecordSet = New ADODB.Recordset

        ' Returns the first column of the first row, or "" when there is no row; a SQL NULL comes
        ' back as DBNull.Value. The recordset is released, not closed.
        RecordSet.Open(ReqSql, ADOcn)
        If RecordSet.EOF Then
            GetSelect = ""
        Else
            GetSelect = RecordSet.Fields(0).Value
        End If
        If System.Runtime.InteropServices.Marshal.IsComObject(RecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RecordSet)
        RecordSet = Nothing

    End Function

    '******************************************************************************************************************************************************
    Public Shared Function GetSelectToCollection(ByVal ADOcn As ADODB.Connection, ByVal ReqSql As String) As Collection
        '******************************************************************************************************************************************************
        Dim RecordSet As ADODB.Recordset

        ' Collects the first column of every row, in order and without keys; an empty result gives
        ' an empty Collection.
        Dim ColRet As Collection

        RecordSet = New ADODB.Recordset
        ColRet = New Collection

        RecordSet.Open(ReqSql, ADOcn)

        Do Until RecordSet.EOF
            ColRet.Add(RecordSet.Fields.Item(0).Value)
            RecordSet.MoveNext()
        Loop

        If System.Runtime.InteropServices.Marshal.IsComObject(RecordSet) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RecordSet)
        RecordSet = Nothing

        Return ColRet

    End Function

    ''' <summary>
    ''' Body behind Background_Execute. It holds Background_Execute_Lock for the whole Execute, so
    ''' only one such statement runs at a time and foreground code that takes the lock waits.
    ''' Exceptions never leave the method; they become Failed plus LastErrorString and
    ''' LastErrorSource.
    ''' </summary>
    Private Shared Sub Proc_Background_Execute(ByRef ADOdestination As ADODB.Connection, ByVal ReqSql As String)
        SyncLock Background_Execute_Lock
            LastErrorString = ""
            ' CopyTable and DataTableToDB also set Running before BeginInvoke, so a poll made
            ' before this thread starts already sees Running rather than the previous statement's
            ' Ok.
            Background_Execute_Return = enBackground_Execute_Return.Running
            Try
                ' The options value 129 is passed as is, and no recordset is kept.
                ADOdestination.Execute(ReqSql, , 129)
                Background_Execute_Return = enBackground_Execute_Return.Ok
            Catch ex As Exception
                ADOTools.LastErrorString = ex.Message
                ADOTools.LastErrorSource = ex.StackTrace
                Background_Execute_Return = enBackground_Execute_Return.Failed
                Debug.Print("FATAL ERROR : Exception : " & ex.Message)
            End Try
        End SyncLock

    End Sub


    '******************************************************************************************************************************************************
    Public Shared Function CopyTable(ByVal ADOsource As ADODB.Connection,
                      ByVal ADOdestination As ADODB.Connection,
                      ByVal pNomTable As String,
            Optional ByVal NomTableDestination As String = "*",
            Optional ByVal ModeCompatibilite As String = "Access",
            Optional ByRef pProgressBar As System.Windows.Forms.ProgressBar = Nothing,
            Optional ByVal pFiltre As String = "",
            Optional ByVal pAppend As Boolean = False,
            Optional ByRef pColErreurs As Collection = Nothing,
            Optional ByVal pDoNotRebuildTable As Boolean = False,
            Optional ByVal pDoNotUseBrackets As Boolean = False,
            Optional ByVal pForceMonoThread As Boolean = False,
            Optional ByVal pSourceBracketOpen As String = "[",
            Optional ByVal pSourceBracketClose As String = "]",
            Optional ByVal pDestinationBracketOpen As String = "[",
            Optional ByVal pDestinationBracketClose As String = "]",
            Optional ByVal pDestinationIsHanaPleaseRestoreCases As Boolean = False) As Boolean

        '******************************************************************************************************************************************************
        Dim pTB As New ADODB.Recordset
        ' Copies a table between two connections: it reads SELECT * from the source and sends one
        ' INSERT per row to the destination, optionally truncating, dropping and creating the
        ' destination first. Unless pForceMonoThread is set, each INSERT runs in the background
        ' while the next one is built. Errors jump to L0, which retries, records into pColErreurs
        ' and resumes, or returns False.
        Dim strReq, strReq2 As String
        Dim i As Integer
        Dim strDebutInsert As String
        Dim TexteChamps As String
        Dim lCount As Long = 0
        Dim bFirst As Boolean
        Dim lChampsCount As Integer
        Dim iRetry As Integer = 0
        Dim SBInsert As Text.StringBuilder
        Dim TableName As String
        Dim Where As String
        ' The source name is bracketed unless pDoNotUseBrackets is set or the name already starts
        ' with the opening delimiter: "Clients" becomes "[Clients]".
        TableName = pNomTable.Trim()
        If Not pDoNotUseBrackets AndAlso Not TableName.StartsWith(pSourceBracketOpen) Then TableName = pSourceBracketOpen & TableName & pSourceBracketClose
        TexteChamps = ""
        Where = ""
        ' pFiltre is raw SQL appended after WHERE and is used for both the count and the copy.
        If pFiltre <> "" Then Where = " WHERE " & pFiltre

        ' "*" means the destination keeps the source's name.
        If NomTableDestination = "*" Then NomTableDestination = pNomTable.Trim()
        If Not pDoNotUseBrackets AndAlso Not NomTableDestination.StartsWith(pDestinationBracketOpen) Then NomTableDestination = pDestinationBracketOpen & NomTableDestination & pDestinationBracketClose

        ' From here on, any error, including exceptions thrown below, transfers to L0, where
        ' Resume and Resume Next decide how the copy continues.
        On Error GoTo L0


        ' The count is run only to size the progress bar, which advances by one per copied row.
        If pProgressBar IsNot Nothing Then
            pTB.Open("SELECT count(*) FROM " & TableName & Where, ADOsource)
            Debug.Print(pTB.Fields(0).Value.ToString() & " enregistrements à copier.")
            pProgressBar.Maximum = CInt(pTB.Fields(0).Value)
            pTB.Close()
        End If
        pTB = New ADODB.Recordset
        strReq = "SELECT * FROM " & TableName & Where
        pTB.Open(strReq, ADOsource)


        ' Highest field index, used as the inclusive bound of both field loops.
        lChampsCount = pTB.Fields.Count - 1

        Dim MyChampValue As Object

        Dim bAccess As Boolean
        bAccess = ModeCompatibilite = "Access"

        ' Without pAppend the destination is reset. pDoNotRebuildTable truncates an existing table
        ' and keeps its structure; otherwise an existing table is dropped. A missing table is then
        ' created from the source field types.
        If Not pAppend Then
            If pDoNotRebuildTable Then
                If TableExists(ADOdestination, NomTableDestination) Then
                    strReq = "TRUNCATE TABLE " & NomTableDestination
                    ADOdestination.Execute(strReq)
                End If
            Else
                If TableExists(ADOdestination, NomTableDestination) Then
                    strReq = "DROP TABLE " & NomTableDestination
                    ADOdestination.Execute(strReq)
                End If
            End If
            If Not TableExists(ADOdestination, NomTableDestination) Then
                strReq = "CREATE TABLE " & NomTableDestination & " ("

                strDebutInsert = ""
                ' adBinary and adVarBinary fields are left out of both the CREATE and the INSERT;
                ' adLongVarBinary fields are kept.
                For i = 0 To lChampsCount

                    If (pTB.Fields(i).Type <> ADODB.DataTypeEnum.adBinary) And (pTB.Fields(i).Type <> ADODB.DataTypeEnum.adVarBinary) Then

                        'http://www.w3schools.com/ado/ado_datatypes.asp
                        'Référence : Types de données SQL Server http://msdn.microsoft.com/fr-fr/library/ms187752(v=sql.110).aspx

                        TexteChamps = Objets.CleanNomChamp(pTB.Fields(i).Name)
                        ' Objets.CleanNomChamp may return "". Such a field is skipped here and in
                        ' the INSERT loop, so the column and value lists stay aligned.
                        If TexteChamps.Length > 0 Then
                            If Not pDoNotUseBrackets Then
                                ' Each column starts with ", ", and Mid from position 2 below
                                ' drops the leading comma: ", [A] integer, [B] text" becomes " [A]
                                ' integer, [B] text".
                                strDebutInsert = strDebutInsert & ", " & pDestinationBracketOpen & TexteChamps.Trim & pDestinationBracketClose
                            Else
                                strDebutInsert = strDebutInsert & ", " & TexteChamps.Trim & " "
                            End If

                            Select Case pTB.Fields(i).Type
                                Case ADODB.DataTypeEnum.adBSTR,
                                     ADODB.DataTypeEnum.adChar,
                                     ADODB.DataTypeEnum.adVarChar,
                                     ADODB.DataTypeEnum.adLongVarChar,
                                     ADODB.DataTypeEnum.adLongVarWChar,
                                     ADODB.DataTypeEnum.adWChar,
                                     ADODB.DataTypeEnum.adVarWChar
                                    ' Known sizes up to 8000 become varchar, except that sizes
                                    ' above 255 become text in Access mode; all other sizes become
                                    ' text. In Access mode 300 gives text, otherwise varchar; 9000
                                    ' or -1 gives text. Str puts a space before the number inside
                                    ' the parentheses.
                                    If pTB.Fields(i).DefinedSize <> -1 AndAlso (Not bAccess OrElse pTB.Fields(i).DefinedSize <= 255) AndAlso pTB.Fields(i).DefinedSize <= 8000 Then
                                        strDebutInsert = strDebutInsert & " varchar(" & Str(Objets.Min(pTB.Fields(i).DefinedSize, 8000)) & ")"
                                    Else
                                        strDebutInsert = strDebutInsert & " text"
                                    End If
                                Case ADODB.DataTypeEnum.adDate,
                                     ADODB.DataTypeEnum.adDBDate,
                                     ADODB.DataTypeEnum.adDBTime,
                                     ADODB.DataTypeEnum.adDBTimeStamp
                                    ' Access gets date; every other destination gets datetime.
                                    If ModeCompatibilite = "Access" Then strDebutInsert = strDebutInsert & " date" Else strDebutInsert = strDebutInsert & " datetime"
                                Case ADODB.DataTypeEnum.adSmallInt,
                                     ADODB.DataTypeEnum.adInteger,
                                     ADODB.DataTypeEnum.adTinyInt,
                                     ADODB.DataTypeEnum.adUnsignedTinyInt,
                                     ADODB.DataTypeEnum.adUnsignedSmallInt,
                                     ADODB.DataTypeEnum.adUnsignedInt,
                                     ADODB.DataTypeEnum.adBigInt,
                                     ADODB.DataTypeEnum.adUnsignedBigInt
                                    ' All integer widths map to integer, signed or not.
                                    strDebutInsert = strDebutInsert & " integer"

                                Case ADODB.DataTypeEnum.adSingle,
                                     ADODB.DataTypeEnum.adCurrency,
                                     ADODB.DataTypeEnum.adDouble,
                                     ADODB.DataTypeEnum.adDecimal,
                                     ADODB.DataTypeEnum.adNumeric,
                                     ADODB.DataTypeEnum.adVarNumeric
                                    ' Access gets double; every other destination gets real.
                                    If ModeCompatibilite = "Access" Then strDebutInsert = strDebutInsert & " double" Else strDebutInsert = strDebutInsert & " real"
                                Case ADODB.DataTypeEnum.adVarBinary,
                                     ADODB.DataTypeEnum.adBinary
                                    ' Binary sizes go through Objets.Min with 255.
                                    strDebutInsert = strDebutInsert & " varbinary(" & Str(Objets.Min(pTB.Fields(i).DefinedSize, 255)) & ")"
                                Case ADODB.DataTypeEnum.adLongVarBinary
                                    strDebutInsert = strDebutInsert & " varbinary(" & Str(Objets.Min(pTB.Fields(i).DefinedSize, 255)) & ")"
                                Case ADODB.DataTypeEnum.adBoolean
                                    strDebutInsert = strDebutInsert & " bit"

                                Case Else
                                    ' Unknown types show a warning dialog for that field.
                                    frmMessageBoxOO.ShowMsg("ATTENTION: type " & Str(pTB.Fields(i).Type) & " inconnu !  -champ " & pTB.Fields(i).Name & " ignoré- ", 1, "OK", Nothing, Nothing, Nothing, frmMessageBoxOO.en_TypeMsg.avertissement)
                            End Select

                        End If

                    End If

                Next i
                strReq = strReq & Mid(strDebutInsert, 2) & ")"
                ADOdestination.Execute(strReq)
            End If
        End If

        ' Stays False until the first row has built the column list of the INSERT; the same strReq
        ' prefix is then reused for every later row.
        bFirst = False

        If Not pProgressBar Is Nothing Then pProgressBar.Value = 0
        ' Starts from Ok so the first wait below neither blocks on nor rethrows a status left by
        ' earlier work.
        Background_Execute_Return = enBackground_Execute_Return.Ok

        SBInsert = New Text.StringBuilder

        Do While Not pTB.EOF

            If Not bFirst Then strReq = "INSERT INTO " & NomTableDestination & " ("

            ' The buffer is reused: it is cleared, then filled with ") VALUES (" and one value
            ' plus a comma per field.
            SBInsert.Remove(0, SBInsert.Length)
            SBInsert.Append(") VALUES (")

            For i = 0 To lChampsCount
                If (pTB.Fields(i).Type <> ADODB.DataTypeEnum.adBinary) And (pTB.Fields(i).Type <> ADODB.DataTypeEnum.adVarBinary) Then

                    TexteChamps = Objets.CleanNomChamp(pTB.Fields(i).Name)
                    MyChampValue = pTB.Fields(i).Value

                    If TexteChamps.Length > 0 Then
                        If Not bFirst Then
                            If pDestinationIsHanaPleaseRestoreCases Then
                                ' On the first row, each column name is replaced by its stored
                                ' HANA spelling, looked up with the destination name stripped of
                                ' double quotes.
                                TexteChamps = HANARestoreCase(ADOdestination, NomTableDestination.Replace("""", ""), TexteChamps)
                            End If
                            If Not pDoNotUseBrackets Then
                                strReq = strReq & " " & pDestinationBracketOpen & TexteChamps.Trim & pDestinationBracketClose & ", "
                            Else
                                strReq = strReq & TexteChamps.Trim & ", "
                            End If
                        End If


                        Select Case pTB.Fields(i).Type
                            Case ADODB.DataTypeEnum.adBSTR,
                                 ADODB.DataTypeEnum.adChar,
                                 ADODB.DataTypeEnum.adVarChar,
                                 ADODB.DataTypeEnum.adLongVarChar,
                                 ADODB.DataTypeEnum.adLongVarWChar,
                                 ADODB.DataTypeEnum.adWChar,
                                 ADODB.DataTypeEnum.adVarWChar
                                ' NULL strings are written as '' (an empty string), not as NULL.
                                If IsDBNull(MyChampValue) Then
                                    ' si on veut vide des chaine de caractere à null
                                    SBInsert.Append("'',")

                                Else
                                    SBInsert.Append("'")
                                    ' Single quotes are doubled, so O'Brien is written as
                                    ' 'O''Brien'.
                                    SBInsert.Append(Objets.GetStr(MyChampValue, False).Replace("'", "''"))
                                    SBInsert.Append("',")

                                End If
                            Case ADODB.DataTypeEnum.adDate,
                                 ADODB.DataTypeEnum.adDBDate,
                                 ADODB.DataTypeEnum.adDBTime,
                                 ADODB.DataTypeEnum.adDBTimeStamp
                                If IsDBNull(MyChampValue) Then
                                    SBInsert.Append("NULL,")
                                Else
                                    ' Access literals keep the date only, as #MM/dd/yyyy#; other
                                    ' destinations get the Objets.Date2SQL output in quotes.
                                    If bAccess Then
                                        SBInsert.Append("#")
                                        SBInsert.Append(Format(MyChampValue, "MM/dd/yyyy"))
                                        SBInsert.Append("#,")
                                    Else
                                        SBInsert.Append("'" & Objets.Date2SQL(MyChampValue, False, False) & "'")
                                        SBInsert.Append(",")
                                    End If
                                End If
                            Case ADODB.DataTypeEnum.adSmallInt,
                                 ADODB.DataTypeEnum.adInteger,
                                 ADODB.DataTypeEnum.adTinyInt,
                                 ADODB.DataTypeEnum.adUnsignedTinyInt,
                                 ADODB.DataTypeEnum.adUnsignedSmallInt,
                                 ADODB.DataTypeEnum.adUnsignedInt,
                                 ADODB.DataTypeEnum.adBigInt,
                                 ADODB.DataTypeEnum.adUnsignedBigInt,
                                 ADODB.DataTypeEnum.adBinary,
                                 ADODB.DataTypeEnum.adNumeric,
                                 ADODB.DataTypeEnum.adVarNumeric
                                ' NULL numbers become 0. Str always writes a period and puts a
                                ' leading space before non-negative values: 3.5 gives " 3.5".
                                If IsDBNull(MyChampValue) Then
                                    SBInsert.Append("0,")
                                Else
                                    SBInsert.Append(Str(MyChampValue))
                                    SBInsert.Append(",")
                                End If
                            Case ADODB.DataTypeEnum.adSingle,
                                 ADODB.DataTypeEnum.adDouble,
                                 ADODB.DataTypeEnum.adCurrency,
                                 ADODB.DataTypeEnum.adDecimal
                                If IsDBNull(MyChampValue) Then
                                    SBInsert.Append("0,")
                                Else
                                    SBInsert.Append(Str(MyChampValue))
                                    SBInsert.Append(",")
                                End If
                            ' Long binary values are not copied; the column receives NULL.
                            Case ADODB.DataTypeEnum.adVarBinary,
                                 ADODB.DataTypeEnum.adLongVarBinary
                                'blobs non copiés
                                SBInsert.Append("NULL,")
                            Case ADODB.DataTypeEnum.adBoolean
                                If IsDBNull(MyChampValue) Then
                                    SBInsert.Append("0,")
                                Else
                                    ' Booleans are written as 1 or 0, and NULL as 0.
                                    If CBool(MyChampValue) Then
                                        SBInsert.Append("1,")
                                    Else
                                        SBInsert.Append("0,")
                                    End If
                                End If
                            Case Else
                                ' An unknown type shows the warning on every row and inserts NULL.
                                frmMessageBoxOO.ShowMsg("ATTENTION: type " & Str(pTB.Fields(i).Type) & " inconnu !  -champ " & pTB.Fields(i).Name & " ignoré- ", 1, "OK", Nothing, Nothing, Nothing, frmMessageBoxOO.en_TypeMsg.avertissement)
                                SBInsert.Append("NULL,")
                        End Select
                    End If
                End If
            Next i

            ' Drops the trailing ", " once, on the row that built the column list.
            If Not bFirst Then
                'supprime les derniers ', '
                strReq = Left(strReq, Len(strReq) - 2)
            End If

            bFirst = True
            ' The previous background insert is waited for, and its failure goes to L0 with
            ' its own request (strReq2 still holds it).
            While Background_Execute_Return = enBackground_Execute_Return.Running
                System.Windows.Forms.Application.DoEvents()
            End While
            ' The status is reset to Ok before throwing, so if L0 resumes, the next wait does not
            ' raise the same failure again.
            If Background_Execute_Return = enBackground_Execute_Return.Failed Then Background_Execute_Return = enBackground_Execute_Return.Ok : Throw New Exception(LastErrorString)
            ' Joins the prefix and the values without the last comma: "INSERT INTO [T] ( [A],
            ' [B]" plus ") VALUES ('x',1" plus ")" gives "INSERT INTO [T] ( [A],  [B]) VALUES
            ' ('x',1)".
            strReq2 = strReq & SBInsert.ToString(0, SBInsert.Length - 1) & ")"

            ' In mono-thread mode the INSERT runs here, so an error jumps to L0 at once. Otherwise
            ' Running is set before BeginInvoke and the next row is built while this one runs, so
            ' at most one INSERT is in flight.
            If pForceMonoThread Then
                ADOdestination.Execute(strReq2, , 129)
            Else
                Background_Execute_Return = enBackground_Execute_Return.Running
                Background_Execute.BeginInvoke(ADOdestination, strReq2, Nothing, Nothing)
            End If

            lCount = lCount + 1

            If Not pProgressBar Is Nothing Then pProgressBar.Value += 1
            ' Keeps the UI responsive between rows.
            System.Windows.Forms.Application.DoEvents()

            pTB.MoveNext()
        Loop

        ' Waits for the last background INSERT and raises its failure through L0, as for the other
        ' rows.
        While Background_Execute_Return = enBackground_Execute_Return.Running
            System.Windows.Forms.Application.DoEvents()
        End While
        If Background_Execute_Return = enBackground_Execute_Return.Failed Then Background_Execute_Return = enBackground_Execute_Return.Ok : Throw New Exception(LastErrorString)
        pTB.Close()

        Debug.Print(lCount.ToString() & " enregistrements copiés.")

        Return True

        Exit Function
' Error target of On Error GoTo L0. Err describes the failure, and strReq2 holds the last INSERT
' sent.
L0:

        Debug.Print("CopyTable Error : Err#" & Err.Number.ToString() & " (" & Err.Description & ")")

        Debug.Print(strReq2)

        ' Resume re-runs the failing statement. iRetry is never reset, so this error code is
        ' retried twice across the whole call: counts 1 and 2 resume, and at 3 the handler gives
        ' up and falls through.
        If Err.Number = &H80004005 Then 'MySQL table doesn't exists
            iRetry = iRetry + 1
            If iRetry < 3 Then
                Resume
            Else
                Debug.Print("3 Retry failed. Abort.")
            End If
        End If

        LastErrorNum = Err.Number
        LastErrorString = Err.Description
        LastErrorSource = Err.Source

        ' When a collection is given and the error is anything other than &H80040E37, the failure
        ' is recorded and Resume Next continues with the statement after the one that failed, so
        ' the copy goes on. Without a collection, or on that code, the copy stops and returns
        ' False.
        If pColErreurs IsNot Nothing AndAlso LastErrorNum <> &H80040E37 Then
            Dim ErrCopie As sErreurCopie
            ErrCopie.ErrNumber = Err.Number
            ErrCopie.ErrDescription = Err.Description
            ErrCopie.ErrSource = Err.Source
            ErrCopie.Requete = strReq2
            pColErreurs.Add(ErrCopie)
            Resume Next
        Else
            Return False
        End If

    End Function

    '******************************************************************************************************************************************************
    Public Shared Function RecodeChamp(ByRef pADOcn As ADODB.Connection, ByVal pTable As String, ByVal pChamp As String, ByRef pADOcnReco As ADODB.Connection, ByVal pTableReco As String, Optional ByVal pChampSourceReco As String = "Source", Optional ByVal pChampDestinationReco As String = "Destination") As Boolean
        '******************************************************************************************************************************************************
        Dim pTB As New ADODB.Recordset


        ' Converts the column to VARCHAR(255). Values are copied to a temporary column, the
        ' original is dropped and the temporary one is renamed to the original name through ADOX.
        ' Then each Source/Destination pair of the mapping table, read on pADOcnReco, is applied
        ' as an UPDATE.
        pADOcn.Execute("ALTER TABLE " & pTable & " ADD COLUMN MG2Stmp" & pChamp & " VARCHAR(255)")
        pADOcn.Execute("UPDATE " & pTable & " SET MG2Stmp" & pChamp & "=" & pChamp)

        System.Windows.Forms.Application.DoEvents()


        pADOcn.Execute("ALTER TABLE " & pTable & " DROP COLUMN " & pChamp)

        ADOTools.RenommeChamp(pADOcn, pTable, "MG2Stmp" & pChamp, pChamp)

        pTB.Open("SELECT " + pChampSourceReco + "," + pChampDestinationReco + " FROM " + pTableReco, pADOcnReco)
        Do Until pTB.EOF

            ' Mappings apply in the order read, so they chain: with A to B and then B to C, a
            ' value A ends as C.
            pADOcn.Execute("UPDATE " & pTable & " SET " & pChamp & "='" & Objets.StrClean(pTB.Fields(pChampDestinationReco).Value.ToString, False) & "' WHERE " & pChamp & "='" & Objets.StrClean(pTB.Fields(pChampSourceReco).Value.ToString, False) & "'")
            System.Windows.Forms.Application.DoEvents()

            pTB.MoveNext()
        Loop
        pTB.Close()

        Return True

    End Function


    ''' <summary>
    ''' Différences entre tables
    ''' </summary>
    ''' <param name="ADOcn1">cnx à la bdd 1.</param>
    ''' <param name="ADOcn2">cnx à la bdd 2.</param>
    ''' <param name="ReqSql1">requete get data bdd 1.</param>
    ''' <param name="ReqSql2">requete get data bdd 2.</param>
    ''' <param name="ChampCle">champ clé primaire.</param>
    ''' <param name="ChampCleWhere">champ clé primaire utilisé pour die.</param>
    ''' <param name="ChampTitre">champ de libellé à afficher.</param>
    '''
    ''' <remarks>Chaque ligne d'une requête est cherchée dans l'autre requête par
    ''' "WHERE ChampCleWhere = ?" (ou "AND ..." si la requête a déjà un WHERE), ChampCleWhere étant la
    ''' clé telle qu'elle s'écrit dans ce WHERE (ex. "t.id") et ChampCle son nom de colonne dans le
    ''' résultat. Renvoie une ligne par différence, "" si les deux résultats concordent.</remarks>
    ''' 
    Public Shared Function DiffTables(ByVal ADOcn1 As ADODB.Connection,
                                      ByVal ADOcn2 As ADODB.Connection,
                                      ByVal ReqSql1 As String,
                                      ByVal ReqSql2 As String,
                                      ByVal ChampCle As String,
                                      ByVal ChampCleWhere As String,
                                      ByVal ChampTitre As String) As String

        ' Les lignes d'une requête dont la clé vaut pCle, la clé passée en paramètre.
        Dim GetRowsByKey = Function(pADOcn As ADODB.Connection, pReqSql As String, pCle As Object) As DataTable
                               ' Runs the query again with the key filter as a parameter. A WHERE
                               ' anywhere in the text, even in a subquery, makes the filter start
                               ' with AND; "SELECT * FROM T" becomes "SELECT * FROM T WHERE t.id =
                               ' ?". The single parameter is addressed by ChampCle.
                               Dim Cmd As New ADODB.Command
                               Cmd.ActiveConnection = pADOcn
                               Cmd.CommandText = pReqSql & If(Text.RegularExpressions.Regex.IsMatch(pReqSql, "\bWHERE\b", Text.RegularExpressions.RegexOptions.IgnoreCase), " AND ", " WHERE ") & ChampCleWhere & " = ?"
                               Cmd.Parameters(ChampCle).Value = pCle
                               Return RecordSetToDataTable(Cmd.Execute())
                           End Function

        Dim Diff As New Text.StringBuilder
        ' This overload takes the query first and the connection second.
        Dim dt1 As DataTable = QueryToDataTable(ReqSql1, ADOcn1)
        Dim dt2 As DataTable = QueryToDataTable(ReqSql2, ADOcn2)

        ' Each row of query 1 is looked up in query 2 by key. Only the first match is compared,
        ' column by column, over the columns both results share. Two NULLs count as equal, while
        ' one NULL counts as a difference. Example output line: "Dupont : Ville = Paris / Lyon".
        For Each r1 As DataRow In dt1.Rows
            Dim Titre As String = Objets.GetStr(r1(ChampTitre))
            Dim Rows2 As DataTable = GetRowsByKey(ADOcn2, ReqSql2, r1(ChampCle))
            If Rows2.Rows.Count = 0 Then
                Diff.Append(Titre & " : absent de la requête 2" & vbNewLine)
                Continue For
            End If
            Dim r2 As DataRow = Rows2.Rows(0)
            For Each c As DataColumn In dt1.Columns
                If Not Rows2.Columns.Contains(c.ColumnName) Then Continue For
                Dim v1 As Object = r1(c.ColumnName)
                Dim v2 As Object = r2(c.ColumnName)
                If If(IsDBNull(v1) OrElse IsDBNull(v2), IsDBNull(v1) <> IsDBNull(v2), v1 <> v2) Then
                    Diff.Append(Titre & " : " & c.ColumnName & " = " & Objets.GetStr(v1) & " / " & Objets.GetStr(v2) & vbNewLine)
                End If
            Next
        Next

        ' The reverse pass only reports rows of query 2 that have no match in query 1; values were
        ' already compared above. Each row costs one query on the other connection.
        For Each r2 As DataRow In dt2.Rows
            If GetRowsByKey(ADOcn1, ReqSql1, r2(ChampCle)).Rows.Count = 0 Then
                Diff.Append(Objets.GetStr(r2(ChampTitre)) & " : absent de la requête 1" & vbNewLine)
            End If
        Next

        Return Diff.ToString
    End Function

    ''' <summary>
    ''' Creates an index through SQL with bracketed names; pChamps is the raw column list. With
    ''' UseMultiThread, the first call starts a background CREATE INDEX. While that is still
    ''' running, the next call executes under Background_Execute_Lock and therefore waits for it.
    ''' Background failures reach only LastErrorString, not this return value.
    ''' </summary>
    Public Shared Function AddIndex_Access(ByRef ADOcn As ADODB.Connection, ByVal pTable As String, ByVal pNomIndex As String, ByVal pChamps As String, Optional ByVal UseMultiThread As Boolean = False) As Boolean

        Try
            Dim Req As String = "CREATE INDEX [" & pNomIndex & "] ON [" & pTable & "] (" & pChamps & ")"

            ' Static, so it survives between calls and tracks the last background index started by
            ' this method.
            Static AsyncResult As System.IAsyncResult = Nothing

            If Not UseMultiThread Then
                ADOcn.Execute(Req)
            Else
                If AsyncResult Is Nothing OrElse AsyncResult.IsCompleted Then
                    AsyncResult = Background_Execute.BeginInvoke(ADOcn, Req, Nothing, Nothing)
                Else
                    SyncLock Background_Execute_Lock
                        ADOcn.Execute(Req)
                    End SyncLock
                End If
            End If
            Return True

        Catch ex As Exception
            ' Inside the Catch, VB's Err object describes the caught exception.
            LastErrorNum = Err.Number
            LastErrorString = Err.Description
            LastErrorSource = Err.Source
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Removes every index of the table through DROP INDEX statements, using index names from the
    ''' ADOX catalog. The table name is first stripped of one pair of delimiters and upper-cased.
    ''' </summary>
    Public Shared Function DropAllIndexes_Access(ByRef pADOcn As ADODB.Connection, ByVal pTable As String, Optional ByVal UseMultiThread As Boolean = False) As Boolean

        Dim cat As New ADOX.Catalog

        Dim strTable As String
        strTable = pTable
        If strTable.StartsWith("[") OrElse strTable.StartsWith("""") Then strTable = strTable.Substring(1)
        If strTable.EndsWith("]") OrElse strTable.EndsWith("""") Then strTable = strTable.Substring(0, strTable.Length - 1)
        strTable = strTable.ToUpper

        cat.ActiveConnection = pADOcn

        For Each idx As ADOX.Index In cat.Tables(strTable).Indexes
            pADOcn.Execute("DROP INDEX [" & idx.Name & "] ON [" & strTable & "]")
        Next
        Return True

    End Function

    ''' <summary>
    ''' Writes every table of the DataSet with DataTableToDB, using each table's name as the
    ''' destination name. Without a step bar, the global bar's maximum is the total row count, and
    ''' DataTableToDB advances it per row without resetting it (pInitPrgBar False); 10 + 5 rows give
    ''' a maximum of 15. With a step bar, that bar is reset per table and the global bar counts
    ''' tables.
    ''' </summary>
    Public Shared Sub DataSetToDB(pDS As DataSet, pADOcn As ADODB.Connection, Optional pDeleteBefore As Boolean = False, Optional pPrgBarGlobal As ProgressBar = Nothing, Optional pPrgBarEtape As ProgressBar = Nothing)

        If pPrgBarGlobal IsNot Nothing Then

            pPrgBarGlobal.Value = 0
            If pPrgBarEtape Is Nothing Then
                Dim NbEnreg As Long = 0
                For n = 0 To pDS.Tables.Count() - 1
                    NbEnreg = NbEnreg + pDS.Tables(n).Rows.Count
                Next
                pPrgBarGlobal.Maximum = CInt(NbEnreg)
            Else
                pPrgBarGlobal.Maximum = pDS.Tables.Count()
            End If
        End If

        For n = 0 To pDS.Tables.Count() - 1
            If pPrgBarEtape Is Nothing Then
                ' The empty arguments skip pDeleteBeforeByRow, pKeyFieldForDeleteByRowOrUpdate,
                ' pParentTable and pParentTableKeys.
                DataTableToDB(pDS.Tables(n), pADOcn, pDeleteBefore,,,,, pPrgBarGlobal, False)
            Else
                DataTableToDB(pDS.Tables(n), pADOcn, pDeleteBefore,,,,, pPrgBarEtape, True)
                If pPrgBarGlobal IsNot Nothing Then pPrgBarGlobal.Value += 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds CREATE TABLE text from the DataTable columns, using pTableName or the DataTable's own
    ''' name. Only Int32, Int64, Int16, Byte, Decimal, DateTime and String are mapped; any other
    ''' type, Boolean and Double included, throws. A String with MaxLength -1 becomes varchar(255)
    ''' in Access mode and nvarchar(max) otherwise. AutoIncrement adds IDENTITY(seed,step), and
    ''' AllowDBNull False adds NOT NULL.
    ''' </summary>
    Public Shared Function BuildCreateTableSQLFromDataTable(pDT As DataTable, Optional pTableName As String = "", Optional pAccessCompatible As Boolean = False) As String

        'Pas de Check constraints, de charset spécifique, ...
        Dim Req As String = ""

        Dim NewTableName = pDT.TableName
        If pTableName <> "" Then NewTableName = pTableName

        Req = "CREATE TABLE [" & NewTableName & "] ("
        For n As Integer = 0 To pDT.Columns.Count - 1
            Req = Req & vbLf & " [" & pDT.Columns(n).ColumnName & "] "
            'Type (attention au caractère autoincrement et au champs required NOT NULL)
            'Pour tous les types : gérer AutoIncrement et AllowDBNull
            Select Case pDT.Columns(n).DataType.ToString()
                Case GetType(System.Int32).ToString()
                    Req = Req & " int "
                Case GetType(System.Int64).ToString()
                    Req = Req & " bigint "
                Case GetType(System.Int16).ToString()
                    Req = Req & " smallint"
                Case GetType(System.Byte).ToString()
                    Req = Req & " tinyint"
                Case GetType(System.Decimal).ToString()
                    If pAccessCompatible Then
                        Req = Req & " numeric "
                    Else
                        Req = Req & " decimal "
                    End If
                Case GetType(System.DateTime).ToString()
                    Req = Req & " datetime "
                Case GetType(System.String).ToString()
                    If pAccessCompatible Then
                        Req = Req & String.Format(" varchar({0}) ", If(pDT.Columns(n).MaxLength = -1, "255", pDT.Columns(n).MaxLength.ToString()))
                    Else
                        Req = Req & String.Format(" nvarchar({0}) ", If(pDT.Columns(n).MaxLength = -1, "max", pDT.Columns(n).MaxLength.ToString()))
                    End If
                Case Else
                    Throw New Exception("BuildCreateTableSQLFromDataTable : colonne de type '" & pDT.Columns(n).DataType.ToString() & "' non supportée.")
            End Select

            If pDT.Columns(n).AutoIncrement Then
                Req = Req & " IDENTITY(" & pDT.Columns(n).AutoIncrementSeed.ToString() & "," & pDT.Columns(n).AutoIncrementStep.ToString() & ") "
            End If

            If Not pDT.Columns(n).AllowDBNull Then
                Req = Req & " NOT NULL "
            End If

            Req = Req & ","

        Next

        ' Removes the trailing comma after the last column and closes the list on a new line.
        Return Req.Substring(0, Req.Length - 1) & vbLf & ")"

    End Function

    ''' <summary>
    ''' Shared run state of DataTableToDB, common to every call in the process.
    ''' </summary>
    Private Shared _DataTableToDB_IsRunning As Boolean = False
    ''' <summary>
    ''' Set to False when DataTableToDB deletes all rows first and to True on its plain path. The
    ''' update path leaves it as the previous run left it.
    ''' </summary>
    Private Shared _DataTableToDB_StopAllowed As Boolean = True
    Private Shared _DataTableToDB_StopAsked As Boolean = False
    Public Shared ReadOnly Property DataTableToDB_IsRunning As Boolean
        Get
            Return _DataTableToDB_IsRunning
        End Get
    End Property
    Public Shared ReadOnly Property DataTableToDB_StopAllowed As Boolean
        Get
            Return _DataTableToDB_StopAllowed
        End Get
    End Property
    ''' <summary>
    ''' Raises the stop flag only when stopping is allowed and returns whether the request was
    ''' accepted. DataTableToDB checks the flag at the start of each row.
    ''' </summary>
    Public Shared Function DataTableToDB_AskToStop() As Boolean
        If DataTableToDB_StopAllowed Then
            _DataTableToDB_StopAsked = True
        Else
            _DataTableToDB_StopAsked = False
        End If
        Return _DataTableToDB_StopAsked
    End Function
    ''' <summary>
    ''' Holds "Ok" when a stop was honoured, or "Impossible actuellement" when a request arrived
    ''' while stopping was not allowed.
    ''' </summary>
    Public Shared DataTableToDB_ResultOfStopRequest As String = ""

    Public Shared Sub DataTableToDB(ByRef pDT As System.Data.DataTable,
                                        pADOcn As ADODB.Connection,
                                        Optional pDeleteBefore As Boolean = False,
                                        Optional pDeleteBeforeByRow As Boolean = False,
                                        Optional pKeyFieldForDeleteByRowOrUpdate As String = "",
                                        Optional pParentTable As DataTable = Nothing,
                                        Optional pParentTableKeys As String = "",
                                        Optional pPrgBar As ProgressBar = Nothing,
                                        Optional pInitPrgBar As Boolean = True,
                    Optional ByVal pUseTransaction As Boolean = False,
                    Optional ByVal pUseUpdate As Boolean = False)
        ' Writes every row of pDT into the table named pDT.TableName, one generated statement at a
        ' time through Background_Execute. Modes are plain INSERT, a full DELETE first, a DELETE
        ' by key before each INSERT, an UPDATE by key, and parent mode, which deletes existing
        ' rows once per key group found in pParentTable. Column types come from the destination
        ' table. With pUseTransaction, the run is wrapped in BEGIN/COMMIT TRANSACTION text.
        _DataTableToDB_IsRunning = True

        Dim rdotb As New ADODB.Recordset
        Dim Req As String = ""
        Dim Reqins As String = ""
        Dim DeleteReq As String = ""
        Dim ReqWhere() As String = New String() {}
        Dim ReqWhere2FlagVal() As String = New String() {}
        Dim ReqWhere1Val() As String = New String() {}

        Dim ReqUpdate As String = ""

        Dim valReq As String = ""
        Dim sb As System.Text.StringBuilder

        Dim Verbose As String = ""
        ' Row deletion needs a key; without one the flag stays False.
        Dim DeleteByRow As Boolean = pDeleteBeforeByRow AndAlso Not String.IsNullOrEmpty(pKeyFieldForDeleteByRowOrUpdate)
        Dim ChampName As String

        Dim ProgressNeeded As Boolean = pPrgBar IsNot Nothing
        Dim ProgressTotal As Long = 0

        'Colonnes à écrire dans la table:
        Dim Cols As New Collection

        Dim ColCount As Integer

        Dim MustUpdateOneByOne As Boolean

        Dim UseUpdate As Boolean = Not String.IsNullOrEmpty(pKeyFieldForDeleteByRowOrUpdate)
        Dim DTForUpdate As DataTable = Nothing

        'Requete en cours
        Dim KeysWhere As String = ""
        Dim UpdateReq As String = ""

        'parent
        Dim ParentPresent As Boolean = pParentTable IsNot Nothing
        Dim parentKeys() As String = Nothing
        Dim ParentWhereKeys As String = ""
        Dim parentKeysVAL() As String = Nothing
        Dim parentKeysDeleted As Hashtable = Nothing

        Dim whereKeyVAL As String
        Dim whereParentKeyVal As String

        Try
            Verbose = "Avant accès table"
            'test de cohérence
            If pDeleteBeforeByRow AndAlso pUseUpdate Then
                Throw New Exception("DataTableToDB: impossible d'utiliser les paramètres pDeleteBeforeByRow et pUseUpdate simultanément")
            End If
            If String.IsNullOrEmpty(pKeyFieldForDeleteByRowOrUpdate) AndAlso pDeleteBeforeByRow Then
                Throw New Exception("DataTableToDB: Aucune clée n'a été transmise (pKeyFieldForDeleteByRowOrUpdate) pour pouvoir utiliser pDeleteBeforeByRow")
            End If
            If String.IsNullOrEmpty(pKeyFieldForDeleteByRowOrUpdate) AndAlso pUseUpdate Then
                Throw New Exception("DataTableToDB: Aucune clée n'a été transmise (pKeyFieldForDeleteByRowOrUpdate) pour pouvoir utiliser les requête d'update")
            End If
            If ParentPresent AndAlso pUseUpdate Then Throw New Exception("DataTableToDB: Impossible d'utiliser les paramètres pParentTable et pUseUpdate simultanément")
            If ParentPresent AndAlso pDeleteBefore Then Throw New Exception("DataTableToDB: Impossible d'utiliser les paramètres pParentTable et pDeleteBefore simultanément")
            If ParentPresent AndAlso pDeleteBeforeByRow Then Throw New Exception("DataTableToDB: Impossible d'utiliser les paramètres pParentTable et pDeleteBefore simultanément")
            If ParentPresent AndAlso String.IsNullOrEmpty(pParentTableKeys) Then Throw New Exception("DataTableToDB: Aucune clée n'a été transmise (pParentTableKeys) pour pouvoir utiliser pParentTable")

            Dim TableName As String = pDT.TableName
            If pUseTransaction Then
                Verbose = "START TRANSACTION"
                ' Sent as SQL text, so the dialect must accept BEGIN TRANSACTION; the matching
                ' COMMIT and ROLLBACK are sent the same way.
                pADOcn.Execute("BEGIN TRANSACTION")
            End If

            If pUseUpdate Then
                'On va chercher les clée primaire en base
                Verbose = "SELECT KEYS FOR UPDATE"
                ' Existing keys are read once; rows written during this run are not added, so
                ' later rows are matched only against what existed at the start. Key "Id" gives
                ' "SELECT Id FROM [T]".
                DTForUpdate = ADOTools.QueryToDataTable(pADOcn, "SELECT " & pKeyFieldForDeleteByRowOrUpdate & " FROM [" & TableName & "]")
            Else
                Verbose = "DELETE"
                If pDeleteBefore Then
                    pADOcn.Execute("DELETE FROM [" & TableName & "]")
                    ' After a full delete, stop requests are refused for the rest of this run.
                    _DataTableToDB_StopAllowed = False
                Else
                    _DataTableToDB_StopAllowed = True
                End If
            End If


            ' An empty probe of the destination supplies field names and ADO types. Only columns
            ' present both there and in pDT are written, in destination order; destination columns
            ' missing from pDT are left out of the INSERT.
            Verbose = "Recup colonnage"
            'on récupère les colonnes à copier
            rdotb.Open("SELECT * FROM [" & TableName & "] WHERE 1=2", pADOcn)

            For n = 0 To rdotb.Fields.Count - 1

                ChampName = rdotb.Fields(n).Name

                Try
                    If pDT.Columns.Contains(ChampName) Then
                        Cols.Add(ChampName)
                    End If
                Catch ex As Exception

                End Try

            Next

            ' Header shared by every INSERT: Cols A and B give "INSERT INTO [T] ([A], [B]) VALUES
            ' (".
            Verbose = "Construction base INSERT"
            'on crée la base de l'insert
            sb = New System.Text.StringBuilder

            sb.Append("INSERT INTO [")
            sb.Append(TableName)
            sb.Append("] (")
            For decal = 1 To Cols.Count
                sb.Append("[")
                sb.Append(Cols(decal))
                sb.Append("], ")
            Next decal
            Reqins = sb.ToString()
            Reqins = Left(Reqins, Len(Reqins) - 2)
            Reqins = Reqins & ") VALUES ("

            Verbose = "Construction base UPDATE/DELETE"
            ' For each key field, ReqWhere holds " AND [K]=", with an opening quote for text and
            ' date types; ReqWhere2FlagVal holds the closing quote or ""; ReqWhere1Val holds the
            ' bare name. Key "Id, Code", with Id integer and Code varchar, gives " AND [Id]=" with
            ' "" and " AND [Code]='" with "'". Every key must be a destination column, or the
            ' Fields lookup raises.
            If DeleteByRow OrElse pUseUpdate OrElse ParentPresent Then
                'on prépare la requete de supression par ligne
                ReqUpdate = "UPDATE [" & TableName & "] SET "
                DeleteReq = "DELETE FROM [" & TableName & "] WHERE 1=1 "
                'on sépare les champs par ","
                ReqWhere = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqWhere2FlagVal = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqWhere1Val = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                For n = 0 To ReqWhere.Length - 1
                    ChampName = ReqWhere(n).Trim()
                    'on garde le sans bracket pour la récup des valeurs du datatable
                    ReqWhere1Val(n) = ChampName
                    ReqWhere(n) = " AND [" & ChampName & "]="
                    'reqWhere2Flag
                    Select Case rdotb.Fields.Item(ChampName).Type
                        Case ADODB.DataTypeEnum.adDate,
                             ADODB.DataTypeEnum.adBSTR,
                             ADODB.DataTypeEnum.adVariant,
                             ADODB.DataTypeEnum.adChar,
                             ADODB.DataTypeEnum.adWChar,
                             ADODB.DataTypeEnum.adDBDate,
                             ADODB.DataTypeEnum.adDBTime,
                             ADODB.DataTypeEnum.adDBTimeStamp,
                             ADODB.DataTypeEnum.adPropVariant,
                             ADODB.DataTypeEnum.adVarChar,
                             ADODB.DataTypeEnum.adLongVarChar,
                             ADODB.DataTypeEnum.adVarWChar,
                             ADODB.DataTypeEnum.adLongVarWChar,
                             ADODB.DataTypeEnum.adVarBinary,
                             ADODB.DataTypeEnum.adLongVarBinary,
                             ADODB.DataTypeEnum.adArray
                            ReqWhere(n) &= "'"
                            ReqWhere2FlagVal(n) = "'"
                        Case Else
                            ReqWhere2FlagVal(n) = ""
                    End Select
                Next
            End If

            ' Parent mode pairs pParentTableKeys with the first entries of the key list by
            ' position, so the key list must be at least as long. parentKeysVAL holds the quote
            ' each parent column's type needs.
            If ParentPresent Then
                Verbose = "Construction base UPDATE/DELETE avec table parente"
                parentKeys = pParentTableKeys.Split(New Char() {","c})
                Dim pKL As Integer = parentKeys.Length
                ReDim parentKeysVAL(pKL)
                For n = 0 To pKL - 1
                    If pParentTable.Columns(parentKeys(n)).DataType Is GetType(String) OrElse pParentTable.Columns(parentKeys(n)).DataType Is GetType(Char) Then
                        parentKeysVAL(n) = "'"
                    Else
                        parentKeysVAL(n) = ""
                    End If
                Next

                parentKeysDeleted = New Hashtable
            End If

            Verbose = "Recup valeur du DT"
            'on boucle sur les enregistrements
            Dim MyRows As DataRowCollection = pDT.Rows
            Dim RowsCount As Integer = MyRows.Count

            'gestion de la barre de progression
            If ProgressNeeded Then
                ' With pInitPrgBar False, a bar shared across calls keeps its value and maximum,
                ' as DataSetToDB needs.
                If pInitPrgBar Then
                    pPrgBar.Value = 0
                    pPrgBar.Maximum = RowsCount
                End If
                ProgressTotal = pPrgBar.Maximum
            End If

            ADOTools.LastErrorString = ""
            ' Cleared so the first wait does not see a status left by earlier work.
            Background_Execute_Return = enBackground_Execute_Return.Ok

            ColCount = Cols.Count
            MustUpdateOneByOne = False

            Verbose = "Construction requêtes pour premier enregistrement"
            For ligne = 0 To RowsCount - 1

                'Permet de Stopper le Job de mise à jour
                If _DataTableToDB_StopAsked Then
                    ' A refused stop only records the message; the flag stays set, so the message
                    ' is rewritten on every later row. An accepted stop leaves the loop, and the
                    ' code after it still waits, checks errors and commits.
                    If DataTableToDB_StopAllowed Then
                        DataTableToDB_ResultOfStopRequest = "Ok"
                        _DataTableToDB_IsRunning = False
                        _DataTableToDB_StopAsked = False
                        Exit For
                    Else
                        DataTableToDB_ResultOfStopRequest = "Impossible actuellement"
                    End If
                End If

                Dim UpdateWhereReq As String = ""

                '*** On supprime les lignes de la table si demandé
                If DeleteByRow OrElse pUseUpdate Then
                    ' Builds two filters per row from the key fields. KeysWhere is for SQL, and
                    ' there DateTime keys become Format('<French date>', 'dd/mm/yyyy') without
                    ' quotes. UpdateWhereReq always uses the value's text and feeds
                    ' DataTable.Select.
                    Req = DeleteReq
                    UpdateReq = ReqUpdate
                    Dim pWhere As Integer = ReqWhere.Length, p As Integer

                    KeysWhere = ""
                    UpdateWhereReq = ""
                    For p = 0 To pWhere - 1
                        whereKeyVAL = ""

                        Select Case MyRows(ligne)(ReqWhere1Val(p)).GetType().ToString()
                            Case GetType(System.DateTime).ToString()
                                'on doit formater la date pour c'est les settings français: 2/12 <> 2 décembre
                                Try
                                    'Je passe par une function existante avec son autodétection du format, plus robuste
                                    Dim DateFR As String = "Format('" & Objets.Date2StrFr(CDate(MyRows(ligne)(ReqWhere1Val(p)))) & "', 'dd/mm/yyyy')"
                                    If DateFR <> "" Then
                                        whereKeyVAL = DateFR
                                    Else
                                        whereKeyVAL = "NULL"
                                    End If
                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                    whereKeyVAL = "NULL"
                                End Try
                                ' The quotes in the prefix are removed because the Format call is
                                ' an expression, not a literal.
                                whereKeyVAL = ReqWhere(p).Replace("'", "") & whereKeyVAL

                            Case Else
                                whereKeyVAL = ReqWhere(p) & Objets.StrClean(MyRows(ligne)(ReqWhere1Val(p)).ToString(), False) & ReqWhere2FlagVal(p)
                        End Select

                        KeysWhere = KeysWhere & whereKeyVAL
                        UpdateWhereReq = UpdateWhereReq & ReqWhere(p) & Objets.StrClean(MyRows(ligne)(ReqWhere1Val(p)).ToString(), False) & ReqWhere2FlagVal(p)
                    Next p

                    ' The row delete runs immediately on this thread, before the row's INSERT is
                    ' built.
                    If DeleteByRow Then
                        'Requete de suppression de ligne
                        Req = Req & KeysWhere

                        pADOcn.Execute(Req)
                    End If
                End If

                If pUseUpdate Then
                    Dim rowsList() As DataRow
                    rowsList = DTForUpdate.Select("1=1 " & UpdateWhereReq)
                    ' When several existing rows have this key, they are deleted and the row is
                    ' inserted; exactly one gives an UPDATE, and none gives an INSERT. Req already
                    ' holds DeleteReq here, because pUseUpdate set it above.
                    If rowsList.Length > 1 Then
                        'trop de lignes, on delete et on relance l'insert
                        Req = Req & KeysWhere
                        pADOcn.Execute(Req)
                        MustUpdateOneByOne = False
                    Else
                        'on regarde s'il s'agit d'une ligne
                        MustUpdateOneByOne = rowsList.Length > 0
                    End If
                End If

                If ParentPresent Then
                    Dim csize As Integer = parentKeys.Length

                    KeysWhere = ""
                    ParentWhereKeys = ""

                    ' For parent key OrderId and a row with OrderId 7, ParentWhereKeys is
                    ' "[OrderId]=7" and KeysWhere is " AND [OrderId]=7". If the parent table holds
                    ' 7, the first such row runs DELETE FROM [T] WHERE 1=1 AND [OrderId]=7, and
                    ' the Hashtable stops later rows of the same group from deleting again.
                    For ic = 0 To csize - 1
                        'Ajouter le Where ParentKey
                        whereParentKeyVal = Objets.StrClean(MyRows(ligne)(ReqWhere1Val(ic)).ToString(), False)
                        whereKeyVAL = parentKeysVAL(ic)

                        If ic <> 0 Then
                            ParentWhereKeys = ParentWhereKeys & " AND "
                        End If
                        ParentWhereKeys = ParentWhereKeys & "[" & parentKeys(ic) & "]=" & whereKeyVAL & whereParentKeyVal & whereKeyVAL

                        KeysWhere = KeysWhere & ReqWhere(ic) & whereParentKeyVal & ReqWhere2FlagVal(ic)

                    Next

                    If pParentTable.Select(ParentWhereKeys).Length > 0 Then
                        If Not parentKeysDeleted.ContainsKey(KeysWhere) Then
                            pADOcn.Execute("DELETE FROM [" & TableName & "] WHERE 1=1 " & KeysWhere)
                            parentKeysDeleted.Add(KeysWhere, "")

                        End If
                    End If

                End If


                ' Values follow Cols order, and in update mode each is prefixed by [Col]=. Text,
                ' variant, binary and timestamp types are quoted after Objets.StrClean. Date and
                ' time types become a Format(...) expression, and every other type goes through
                ' Objets.ValClean. A conversion error leaves an empty value for that column.
                sb = New Text.StringBuilder
                For decal = 1 To ColCount

                    ChampName = CStr(Cols.Item(decal))
                    If MustUpdateOneByOne Then
                        sb.Append("[" & ChampName & "]=")
                    End If

                    Select Case rdotb.Fields.Item(ChampName).Type
                        Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adVariant, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adDBTimeStamp, ADODB.DataTypeEnum.adPropVariant, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adLongVarBinary, ADODB.DataTypeEnum.adArray
                            'Cas des Strings
                            Try
                                sb.Append("'")
                                sb.Append(Objets.StrClean(MyRows(ligne)(ChampName).ToString(), False))
                                sb.Append("',")
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                                sb.Append("',")
                            End Try


                        Case ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBTime
                            'Cas des DATES
                            Try
                                'Je passe par une function existante avec son autodétection du format, plus robuste
                                Dim DateFR As String = "Format('" & Objets.Date2StrFr(CDate(MyRows(ligne)(ChampName))) & "', 'dd/mm/yyyy')"

                                If DateFR <> "" Then
                                    sb.Append(DateFR)
                                    sb.Append(",")
                                Else
                                    sb.Append("NULL,")
                                End If
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                                sb.Append("NULL,")
                            End Try
                        Case Else
                            'Cas des chiffres
                            Try
                                sb.Append(Objets.ValClean(MyRows(ligne)(ChampName).ToString(), False, True, True))
                                sb.Append(",")
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                                sb.Append(",")
                            End Try
                    End Select
                Next decal

                valReq = sb.ToString()

                ' Drops the trailing comma.
                valReq = Left(valReq, Len(valReq) - 1)

                ' An update looks like "UPDATE [T] SET [A]='x',[B]=1 WHERE 1=1  AND [Id]=5"; an
                ' insert is the header, the values and ") ;".
                If MustUpdateOneByOne Then
                    Verbose = UpdateReq & valReq & " WHERE 1=1 " & KeysWhere
                Else
                    Verbose = Reqins & valReq & ") ;"
                End If

                ' Waits for the previous statement so that only one is in flight, and stops the
                ' run if that statement failed.
                While Background_Execute_Return = enBackground_Execute_Return.Running
                    System.Windows.Forms.Application.DoEvents()
                End While

                If ADOTools.Background_Execute_Return = enBackground_Execute_Return.Failed Then
                    Throw New Exception(LastErrorString & vbNewLine & "LastInsert : " & Verbose & vbNewLine & LastErrorSource)
                End If

                ' Running is set before BeginInvoke for the same reason as in CopyTable: the next
                ' wait must not see the previous Ok.
                Background_Execute_Return = enBackground_Execute_Return.Running
                ADOTools.Background_Execute.BeginInvoke(pADOcn, Verbose, Nothing, Nothing)


                ' The advance is capped at the bar's maximum, which a shared bar may already have
                ' reached.
                If ProgressNeeded AndAlso pPrgBar.Value < ProgressTotal Then
                    pPrgBar.Value += 1
                    System.Windows.Forms.Application.DoEvents()
                End If

            Next ligne

            ' Waits for the last statement before checking its result and committing.
            While Background_Execute_Return = enBackground_Execute_Return.Running
                System.Windows.Forms.Application.DoEvents()
            End While

            If Background_Execute_Return = enBackground_Execute_Return.Failed Then
                Throw New Exception(LastErrorString & vbNewLine & "LastInsert : " & Verbose)
            End If

            rdotb.Close()
            If System.Runtime.InteropServices.Marshal.IsComObject(rdotb) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rdotb)

            ' Also catches an error recorded in LastErrorString even if the status was reset.
            If LastErrorString <> "" Then Throw New Exception(LastErrorString & vbNewLine & "LastInsert : " & Verbose)

            If pUseTransaction Then
                Verbose = "COMMIT TRANSACTION"
                pADOcn.Execute("COMMIT TRANSACTION")
            End If

            _DataTableToDB_IsRunning = False

        Catch ex As Exception
            ' The rollback is best effort, and its own failure is ignored. The rethrown exception
            ' wraps the original, adding the last statement built and the stack trace.
            _DataTableToDB_IsRunning = False

            If pUseTransaction Then
                Try
                    pADOcn.Execute("ROLLBACK TRANSACTION")
                Catch innex As Exception

                End Try
            End If
            Throw New Exception(ex.Message & vbNewLine & "LastInsert : " & Verbose & vbNewLine & "StackTrace : " & ex.StackTrace, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the SQL text without running it, in execution order. First comes an optional DELETE
    ''' of all rows; then, per row, an optional DELETE by key, the INSERT (INSERT OR IGNORE when
    ''' pUseINSERTorIGNOREthenUPDATE is set) and, in that mode, an UPDATE by key. Names are wrapped
    ''' in pNameSeparatorStart and pNameSeparatorEnd, so brackets or a quote character can suit the
    ''' target dialect.
    ''' </summary>
    Public Shared Function DataTableToSQL(pDTsource As DataTable,
                                        Optional pDTdest As DataTable = Nothing,
                                        Optional pDeleteBefore As Boolean = False,
                                        Optional pDeleteBeforeByRow As Boolean = False,
                                        Optional pKeyFieldForDeleteByRowOrUpdate As String = "",
                                        Optional pNameSeparatorStart As String = "[",
                                        Optional pNameSeparatorEnd As String = "]",
                                        Optional pUseINSERTorIGNOREthenUPDATE As Boolean = False) As List(Of String)

        Dim RetList As New List(Of String)

        'On gére les cas sqlite et mysql avec quote (") et Mssql HANA (["])
        Dim NSS As String = pNameSeparatorStart
        Dim NSE As String = pNameSeparatorEnd

        Dim TableName As String = Nothing

        Dim rs_read As Data.DataRowCollection = Nothing

        Dim rowMAXNbr As Integer = 0

        Dim Reqins As String = ""
        Dim valReq As String = ""
        Dim DeleteReq As String = ""
        Dim ReqWhere() As String = New String() {}
        Dim ReqWhere2FlagVal() As String = New String() {}
        Dim ReqWhere1Val() As String = New String() {}

        Dim ReqDelete As String = ""
        Dim ReqUpdate As String = ""
        Dim ReqUpdateWhere() As String = New String() {}
        Dim ReqUpdateVal() As String = New String() {}
        Dim ReqUpdateKeys() As String = New String() {}

        Dim ReqUpdateStrict As String = ""

        Dim sb As System.Text.StringBuilder = Nothing

        Dim Verbose As String = ""
        Dim DeleteByRow As Boolean = pDeleteBeforeByRow AndAlso Not String.IsNullOrEmpty(pKeyFieldForDeleteByRowOrUpdate)
        Dim ChampName As String = Nothing

        'Colonnes à écrire dans la table:
        Dim Cols As New List(Of String)

        Dim index As Integer
        Dim pWhere As Integer

        Try
            Verbose = "Avant accès table"
            TableName = pDTsource.TableName

            Verbose = "DELETE"
            'on efface tout
            If pDeleteBefore Then
                RetList.Add("DELETE FROM " & NSS & TableName & NSE)
            End If

            Verbose = "Recup colonnage"
            'on récupère les colonnes à copier
            Dim dt As DataTable = pDTsource
            ' With pDTdest, the column set and types come from it, limited to columns that
            ' pDTsource also has; the values always come from pDTsource.
            If pDTdest IsNot Nothing Then dt = pDTdest

            For n As Integer = 0 To dt.Columns.Count - 1

                ChampName = dt.Columns(n).ColumnName

                Try
                    If pDTsource.Columns.Contains(ChampName) Then
                        Cols.Add(ChampName)
                    End If
                Catch ex As Exception

                End Try

            Next

            'on crée la base de l'insert
            sb = New Text.StringBuilder

            ' INSERT OR IGNORE skips rows whose key already exists, and the UPDATE added after it
            ' then writes their values, so each row ends up either inserted or updated.
            If pUseINSERTorIGNOREthenUPDATE Then
                sb.Append("INSERT OR IGNORE INTO " & NSS)
            Else
                sb.Append("INSERT INTO " & NSS)
            End If

            sb.Append(TableName)
            sb.Append(NSE & " (")
            For decal As Integer = 0 To Cols.Count - 1
                sb.Append(NSS)
                sb.Append(Cols.Item(decal))
                sb.Append(NSE & ", ")
            Next decal
            Reqins = sb.ToString()
            Reqins = Left(Reqins, Reqins.Length - 2)
            Reqins = Reqins & ") VALUES ("

            If DeleteByRow OrElse pUseINSERTorIGNOREthenUPDATE Then
                'on prépare les requêtes de suppression et de mise à jour par ligne
                DeleteReq = "DELETE FROM " & NSS & TableName & NSE & " WHERE 1=1 "
                ReqUpdate = "UPDATE " & NSS & TableName & NSE & " SET "
                'on sépare les champs par ","
                ReqWhere = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqWhere2FlagVal = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqUpdateWhere = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqUpdateVal = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqWhere1Val = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})
                ReqUpdateKeys = pKeyFieldForDeleteByRowOrUpdate.Split(New Char() {","c})

                For n As Integer = 0 To ReqWhere.Length - 1
                    ChampName = ReqWhere(n).Trim()
                    'on garde le sans bracket pour la récup des valeurs du datatable
                    ReqWhere1Val(n) = ChampName
                    ReqUpdateKeys(n) = ChampName

                    ReqWhere(n) = " AND " & NSS & ChampName & NSE & "="
                    ReqUpdateWhere(n) = " AND " & NSS & ChampName & NSE & "="

                    Select Case Type.GetTypeCode(dt.Columns.Item(ChampName).DataType)
                        Case TypeCode.Char, TypeCode.String, TypeCode.DateTime
                            ReqWhere(n) &= "'"
                            ReqWhere2FlagVal(n) = "'"
                            ReqUpdateWhere(n) &= "'"
                            ReqUpdateVal(n) = "'"
                        Case Else
                            'Types sans quote : on met le type en commentaire
                            ReqWhere2FlagVal(n) = " /*" & dt.Columns.Item(ChampName).DataType.ToString() & "*/ "
                            ReqUpdateVal(n) = " /*" & dt.Columns.Item(ChampName).DataType.ToString() & "*/ "
                    End Select
                Next
            End If

            'on boucle sur les enregistrements
            rs_read = pDTsource.Rows
            rowMAXNbr = rs_read.Count

            LastErrorString = ""

            For ctr As Integer = 0 To rowMAXNbr - 1

                '*** On supprime les lignes de la table si demandé
                If DeleteByRow AndAlso Not pUseINSERTorIGNOREthenUPDATE AndAlso Not String.IsNullOrEmpty(pKeyFieldForDeleteByRowOrUpdate) Then
                    ' Key values are the field's ToString after Objets.StrClean, DateTime keys
                    ' included.
                    ReqDelete = DeleteReq
                    index = 0
                    pWhere = ReqWhere.Length

                    For index = 0 To pWhere - 1
                        'Ajouter le Where
                        ReqDelete = ReqDelete & ReqWhere(index) & Objets.StrClean(rs_read(ctr)(ReqWhere1Val(index)).ToString(), False) & ReqWhere2FlagVal(index)
                    Next index

                    'Requete de suppression de ligne
                    RetList.Add(ReqDelete)
                End If

                'Écriture des lignes
                sb = New Text.StringBuilder
                ' Char and String values are quoted after Objets.StrClean. DateTime values use
                ' Objets.Date2SQL in quotes, or NULL when that is empty. Other types go through
                ' Objets.ValClean. A conversion error leaves an empty value.
                For decal As Integer = 0 To Cols.Count - 1

                    ChampName = Cols.Item(decal)

                    Select Case Type.GetTypeCode(dt.Columns.Item(ChampName).DataType)
                        Case TypeCode.Char, TypeCode.String

                            Try
                                sb.Append("'")
                                sb.Append(Objets.StrClean(rs_read(ctr)(ChampName).ToString(), False))
                                sb.Append("',")
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                                sb.Append("',")
                            End Try
                        Case TypeCode.DateTime
                            Try
                                Dim DateFR As String = Objets.Date2SQL(CDate(rs_read(ctr)(ChampName)), False, False)
                                If Not String.IsNullOrEmpty(DateFR) Then
                                    sb.Append("'")
                                    sb.Append(DateFR)
                                    sb.Append("',")
                                Else
                                    sb.Append("NULL,")
                                End If
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                                sb.Append("NULL,")
                            End Try
                        Case Else
                            Try
                                sb.Append(Objets.ValClean(rs_read(ctr)(ChampName).ToString(), False, True, True))
                                sb.Append(",")
                            Catch ex As Exception
                                Debug.Print(ex.Message)
                                sb.Append(",")
                            End Try
                    End Select
                Next decal

                valReq = sb.ToString()
                ' Removes the trailing comma. At least one shared column is needed: with none,
                ' Left gets a length of -1 and raises.
                valReq = Left(valReq, valReq.Length - 1)
                valReq = valReq & ") ;"
                Verbose = Reqins & valReq
                RetList.Add(Verbose)

                ' The UPDATE sets every column, keys included, with the same value formatting as
                ' the INSERT, then filters on the keys.
                If pUseINSERTorIGNOREthenUPDATE Then
                    'on utilise insert or ignore puis update
                    'Requete de mise à jour
                    sb = New Text.StringBuilder
                    For e As Integer = 0 To Cols.Count - 1
                        ChampName = Cols.Item(e)

                        sb.Append(NSS)
                        sb.Append(Cols.Item(e))
                        sb.Append(NSE & " = ")
                        Select Case Type.GetTypeCode(dt.Columns.Item(ChampName).DataType)
                            Case TypeCode.Char, TypeCode.String

                                Try
                                    sb.Append("'")
                                    sb.Append(Objets.StrClean(rs_read(ctr)(ChampName).ToString(), False))
                                    sb.Append("',")
                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                    sb.Append("',")
                                End Try
                            Case TypeCode.DateTime
                                Try
                                    Dim DateFR As String = Objets.Date2SQL(CDate(rs_read(ctr)(ChampName)), False, False)
                                    If Not String.IsNullOrEmpty(DateFR) Then
                                        sb.Append("'")
                                        sb.Append(DateFR)
                                        sb.Append("',")
                                    Else
                                        sb.Append("NULL,")
                                    End If
                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                    sb.Append("NULL,")
                                End Try
                            Case Else
                                Try
                                    sb.Append(Objets.ValClean(rs_read(ctr)(ChampName).ToString(), False, True, True))
                                    sb.Append(",")
                                Catch ex As Exception
                                    Debug.Print(ex.Message)
                                    sb.Append(",")
                                End Try
                        End Select
                    Next

                    ReqUpdateStrict = ReqUpdate & sb.ToString()
                    ReqUpdateStrict = ReqUpdateStrict.Substring(0, ReqUpdateStrict.Length - 1)
                    ReqUpdateStrict = ReqUpdateStrict & " WHERE 1=1 "

                    'Ajout des colonnes types Where
                    For e As Integer = 0 To ReqUpdateWhere.Length - 1
                        ReqUpdateStrict = ReqUpdateStrict & ReqUpdateWhere(e) & Objets.StrClean(rs_read(ctr)(ReqUpdateKeys(e)).ToString(), False) & ReqUpdateVal(e)
                    Next

                    RetList.Add(ReqUpdateStrict)
                End If

            Next ctr

            If Not String.IsNullOrEmpty(LastErrorString) Then
                Throw New Exception(LastErrorString & vbNewLine & "LastInsert : " & Verbose)
            End If

            Return RetList

        Catch ex As Exception
            Throw New Exception(ex.Message & vbNewLine & "LastInsert : " & Verbose, ex)
        End Try

    End Function

    ''' <summary>
    ''' Creates one column per field, typed by ADOTypeToType, then copies rows from the current
    ''' position to EOF. The recordset is left open at EOF; the caller closes it.
    ''' </summary>
    Public Shared Function RecordSetToDataTable(ByRef pTB As ADODB.Recordset, Optional pTableName As String = "") As DataTable
        Dim DataTable1 As New DataTable()
        If pTableName <> "" Then DataTable1.TableName = pTableName
        For i As Integer = 0 To pTB.Fields.Count - 1
            DataTable1.Columns.Add(pTB.Fields(i).Name, ADOTypeToType(pTB.Fields(i).Type))
        Next
        Do Until pTB.EOF
            Dim Values(pTB.Fields.Count - 1) As Object
            For i As Integer = 0 To pTB.Fields.Count - 1
                Values(i) = pTB.Fields(i).Value
            Next
            DataTable1.Rows.Add(Values)
            pTB.MoveNext()
        Loop
        Return DataTable1
    End Function

    ''' <summary>
    ''' Signed and unsigned widths keep their .NET counterparts, and the currency and numeric kinds
    ''' become Decimal. adDBTime becomes TimeSpan, and any unlisted ADO type becomes Object.
    ''' </summary>
    Private Shared Function ADOTypeToType(pType As ADODB.DataTypeEnum) As Type
        Select Case pType
            Case ADODB.DataTypeEnum.adTinyInt : Return GetType(SByte)
            Case ADODB.DataTypeEnum.adUnsignedTinyInt : Return GetType(Byte)
            Case ADODB.DataTypeEnum.adSmallInt : Return GetType(Short)
            Case ADODB.DataTypeEnum.adUnsignedSmallInt : Return GetType(UShort)
            Case ADODB.DataTypeEnum.adInteger : Return GetType(Integer)
            Case ADODB.DataTypeEnum.adUnsignedInt : Return GetType(UInteger)
            Case ADODB.DataTypeEnum.adBigInt : Return GetType(Long)
            Case ADODB.DataTypeEnum.adUnsignedBigInt : Return GetType(ULong)
            Case ADODB.DataTypeEnum.adSingle : Return GetType(Single)
            Case ADODB.DataTypeEnum.adDouble : Return GetType(Double)
            Case ADODB.DataTypeEnum.adCurrency, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adVarNumeric : Return GetType(Decimal)
            Case ADODB.DataTypeEnum.adBoolean : Return GetType(Boolean)
            Case ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDBDate, ADODB.DataTypeEnum.adDBTimeStamp : Return GetType(Date)
            Case ADODB.DataTypeEnum.adDBTime : Return GetType(TimeSpan)
            Case ADODB.DataTypeEnum.adBSTR, ADODB.DataTypeEnum.adChar, ADODB.DataTypeEnum.adVarChar, ADODB.DataTypeEnum.adLongVarChar, ADODB.DataTypeEnum.adWChar, ADODB.DataTypeEnum.adVarWChar, ADODB.DataTypeEnum.adLongVarWChar : Return GetType(String)
            Case ADODB.DataTypeEnum.adBinary, ADODB.DataTypeEnum.adVarBinary, ADODB.DataTypeEnum.adLongVarBinary : Return GetType(Byte())
            Case Else : Return GetType(Object)
        End Select
    End Function

    ''' <summary>
    ''' The recordset is read to EOF and left open. This overload takes the query first; the
    ''' overload below takes the connection first and forwards here.
    ''' </summary>
    Public Shared Function QueryToDataTable(pReqSql As String, ByVal pADOCn As ADODB.Connection, Optional pTableName As String = "") As DataTable

        Dim pTb As New ADODB.Recordset
        pTb.Open(pReqSql, pADOCn)
        Return RecordSetToDataTable(pTb, pTableName)

    End Function

    ''' <summary>
    ''' Relies on the recordset using the connection's CommandTimeout, so the timeout is changed
    ''' just around Open. If Open raises, the old value is not restored.
    ''' </summary>
    Public Shared Function QueryToDataTableTimeout(pReqSql As String, ByVal pADOCn As ADODB.Connection, pTimeout As Integer, Optional pTableName As String = "") As DataTable

        Dim pTb As New ADODB.Recordset
        Dim CurrentTimeOut As Integer = pADOCn.CommandTimeout
        pADOCn.CommandTimeout = pTimeout
        pTb.Open(pReqSql, pADOCn)
        pADOCn.CommandTimeout = CurrentTimeOut
        Return RecordSetToDataTable(pTb, pTableName)

    End Function

    Public Shared Function QueryToDataTable(ByVal pADOCn As ADODB.Connection, pReqSql As String, Optional pTableName As String = "") As DataTable
        Return QueryToDataTable(pReqSql, pADOCn, pTableName)
    End Function

    ''' <summary>
    ''' Parameters.Refresh asks the provider for the procedure's parameters. Values are assigned
    ''' from ordinal 1, leaving Parameters(0), which on SQL Server providers holds the return value.
    ''' Returns the named column of the first result row, or "" when there is none; the procedure's
    ''' return value itself is not read.
    ''' </summary>
    Public Shared Function ExecuteProcedureWithReturnValue(ByRef pADOcn As ADODB.Connection, ByVal pProcedureName As String, pParameters() As Object, pColumnNameReturn As String) As Object

        Dim pCmd As New ADODB.Command
        Dim pRs As ADODB.Recordset
        Dim ordinal As Integer
        Dim param As Object

        pCmd.CommandText = pProcedureName
        pCmd.CommandType = ADODB.CommandTypeEnum.adCmdStoredProc
        pCmd.ActiveConnection = pADOcn
        pCmd.Parameters.Refresh()

        ordinal = 1
        For Each param In pParameters
            pCmd.Parameters(ordinal).Value = param
            ordinal = ordinal + 1
        Next

        pRs = pCmd.Execute()

        If pRs.EOF Then
            Return ""
        Else
            Return pRs.Fields(pColumnNameReturn).Value
        End If

    End Function

    ''' <summary>
    ''' Writes the query result as a semicolon-separated file and returns its full path; an empty
    ''' result throws. Without pFileName, the name is pBaseFileName, "_" and a yyyyMMddHHmm stamp. A
    ''' pFileName without any "." gets ".csv", and one without "\" or "/" goes under pSavePath, so
    ''' "report" becomes "C:\Temp\report.csv". The default encoding is Encoding.Default.
    ''' </summary>
    Public Shared Function ReqToCSV(pADOCn As ADODB.Connection, pReqSQL As String, Optional ByVal pBaseFileName As String = "", Optional pSavePath As String = "C:\Temp", Optional pFileName As String = "", Optional pEncoding As Text.Encoding = Nothing, Optional pIncludeHeader As Boolean = True, Optional pStringContainer As Boolean = True) As String

        Dim dt As DataTable = ADOTools.QueryToDataTable(pReqSQL, pADOCn)

        If dt.Rows.Count() = 0 Then
            Throw New Exception("Pas de résultat!")
        End If

        If Not IO.Directory.Exists(pSavePath) Then IO.Directory.CreateDirectory(pSavePath)

        Dim FileFullName As String = ""
        If pFileName = "" Then
            FileFullName = pSavePath & "\" & pBaseFileName & "_" & Now.ToString("yyyyMMddHHmm") & ".csv"
        Else
            FileFullName = pFileName
            If Not FileFullName.Contains(".") Then FileFullName = FileFullName & ".csv"
            If Not (FileFullName.Contains("\") OrElse FileFullName.Contains("/")) Then FileFullName = pSavePath & "\" & FileFullName
        End If

        Dim RetEncoding As Text.Encoding = System.Text.Encoding.Default
        If pEncoding IsNot Nothing Then RetEncoding = pEncoding
        Using writer As New IO.StreamWriter(FileFullName, False, RetEncoding)
            Objets.WriteDataTableInFile(dt, writer, ";", pIncludeHeader, pStringContainer)
        End Using

        Return FileFullName

    End Function

    ''' <summary>
    ''' Writes the first field of the first row to the file as binary, overwriting any existing
    ''' file. A static client-side cursor gives a real RecordCount, and with no rows no file is
    ''' written.
    ''' </summary>
    Public Shared Sub SqlBlob2File(pCnx As ADODB.Connection, pSQLRequest As String, pFileFullPath As String)

        Dim pStream As New ADODB.Stream

        pStream.Type = ADODB.StreamTypeEnum.adTypeBinary
        pStream.Open()
        Dim pRst As New ADODB.Recordset
        pRst.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        pRst.Open(pSQLRequest, pCnx, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
        If pRst.RecordCount > 0 Then
            pStream.Write(pRst.Fields(0).Value)
            pStream.SaveToFile(pFileFullPath, ADODB.SaveOptionsEnum.adSaveCreateOverWrite)
        End If
        pStream.Close()
        pRst.Close()

        pStream = Nothing
        pRst = Nothing

    End Sub

    ''' <summary>
    ''' Splits the script on lines that read GO after trimming, in any case, and executes each
    ''' batch; the GO line itself is not sent. Lines "CREATE ...", "go" and "SELECT 1" give two
    ''' batches. With pIgnoreErreurs, failing batches are skipped; otherwise the reader is closed
    ''' and the error rethrown.
    ''' </summary>
    Public Shared Sub SqlExecuteScript(pCnx As ADODB.Connection, pFichierScript As String, Optional pIgnoreErreurs As Boolean = False)

        Dim reader As IO.StreamReader = Nothing
        Dim sb As Text.StringBuilder = Nothing
        Dim strUneLigne As String = ""

        reader = New Global.System.IO.StreamReader(pFichierScript)

        strUneLigne = reader.ReadLine()

        Do Until strUneLigne Is Nothing

            sb = New Text.StringBuilder
            Do Until strUneLigne Is Nothing OrElse strUneLigne.Trim().ToUpper() = "GO"
                sb.Append(vbNewLine & strUneLigne)
                strUneLigne = reader.ReadLine()
            Loop

            Try
                Debug.Print(sb.ToString())
                pCnx.Execute(sb.ToString())
            Catch ex As Exception
                Debug.Print(ex.Message)
                If Not pIgnoreErreurs Then reader.Close() : Throw
            End Try

            ' After a GO, the next line is read to start the following batch; at end of file the
            ' outer loop stops.
            If strUneLigne IsNot Nothing Then strUneLigne = reader.ReadLine()
        Loop

        If reader IsNot Nothing Then reader.Close()

    End Sub

    ''' <summary>
    ''' Adds the member names in ascending value order, so HANADB (9) sits between MSSQL2014 (8) and
    ''' MSSQL2016 (10).
    ''' </summary>
    Public Shared Sub CBLoadServerType(pComboBox As ComboBox)

        For Each en As Integer In [Enum].GetValues(GetType(ADOTools.en_DataServerTypes))
            pComboBox.Items.Add(CType(en, ADOTools.en_DataServerTypes).ToString())
        Next

    End Sub

    ''' <summary>
    ''' Fills the list from the query's first column or, with pUseDuplet, from a Duplet of the first
    ''' two columns. pDoNotClear appends to the existing items. pTryKeepVal restores the previous
    ''' text when an exact match is still present.
    ''' </summary>
    Public Shared Sub CBLoadFromQuery(pComboBox As ComboBox, pADOcn As ADODB.Connection, pReqSql As String,
                Optional pTryKeepVal As Boolean = False, _
                Optional pDoNotClear As Boolean = False, _
                Optional pUseDuplet As Boolean = False)

        Dim pTB As New ADODB.Recordset
        Dim strCurVal As String = pComboBox.Text

        If Not pDoNotClear Then
            pComboBox.Items.Clear()
        End If

        pTB.Open(pReqSql, pADOcn)

        Do Until pTB.EOF
            If pUseDuplet Then
                pComboBox.Items.Add(New Duplet(Objets.GetStr(pTB.Fields(0).Value, False), Objets.GetStr(pTB.Fields(1).Value, False), Duplet.enTypeString.Value))
            Else
                pComboBox.Items.Add(Objets.GetStr(pTB.Fields(0).Value, False))
            End If
            pTB.MoveNext()
        Loop

        pTB.Close()
        If System.Runtime.InteropServices.Marshal.IsComObject(pTB) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pTB)

        If pTryKeepVal AndAlso pComboBox.FindStringExact(strCurVal) >= 0 Then
            pComboBox.Text = strCurVal
        End If

    End Sub

    ''' <summary>
    ''' Enum.Parse is case-sensitive and also accepts numeric text, so "MSSQL2012" and "7" give the
    ''' same value; unknown names raise.
    ''' </summary>
    Public Shared Function Str2ServerType(pStr As String) As ADOTools.en_DataServerTypes

        Return CType([Enum].Parse(GetType(ADOTools.en_DataServerTypes), pStr), ADOTools.en_DataServerTypes)

    End Function

    ''' <summary>
    ''' The form receives the connection and the query and runs the query itself; it is modal by
    ''' default.
    ''' </summary>
    Public Shared Sub ShowSQLResult(pADOcn As ADODB.Connection, pSQLRequest As String, Optional pHeaderText As String = "Résultat de requête", Optional pAutoResize As Boolean = False, Optional pFrmParent As Form = Nothing, Optional pModale As Boolean = True)

        Dim frmDS As New frmADOSQLResult(pADOcn, pSQLRequest, pHeaderText, pAutoResize, pFrmParent)
        If pModale Then
            frmDS.ShowDialog()
        Else
            frmDS.Show()
        End If

    End Sub

    ''' <summary>
    ''' Escapes "_" with pEscapeChar and "[" as "[[]", then applies Objets.StrClean; "%" is left as
    ''' a wildcard. "a_b[c" with "\" gives "LIKE 'a\_b[[]c' ESCAPE '\'". Neither replacement creates
    ''' the other's key, so the dictionary's order does not matter. With pWithEscape False, the
    ''' escape characters stay in the pattern but no ESCAPE clause follows.
    ''' </summary>
    Public Shared Function BuildLikeEscapeOperator(pPattern As String, Optional pEscapeChar As String = "\", Optional pWithEscape As Boolean = True) As String

        'LIKE pattern [ ESCAPE escape_character ]
        'LIKE '10! %' ESCAPE '!'
        'LIKE '%5\%%' ESCAPE '\'

        Dim DicEscape As New Dictionary(Of String, String)
        DicEscape.Add("_", pEscapeChar & "_")
        DicEscape.Add("[", "[[]")

        Dim RetPattern As String = pPattern

        For Each i In DicEscape.Keys
            RetPattern = RetPattern.Replace(i, DicEscape(i))
        Next

        Dim Retour As String

        Retour = "LIKE '" & Objets.StrClean(RetPattern, False) & "'"
        If pWithEscape Then Retour = Retour & " ESCAPE '" & pEscapeChar & "'"

        Return Retour

    End Function


    'Synchronisation de requete (via Background_Execute) à la connexion ADO
    'Un application gérant beaucoup de requete peut créer un SynchroQuerying par Connexion et avoir ainsi une synchro indépendante ajoutant un peu de flexibilité
    'Il comporte aussi les procedure de gestion de transaction Begin/Commit/Rollback qui gèrent eux-aussi les Lock
    Public Class SynchroQuerying
        ''' <summary>
        ''' The connection this instance serializes. Instances on other connections do not block
        ''' each other, except through the shared Background_Execute_Lock.
        ''' </summary>
        Private ADOcn As ADODB.Connection
        Private Instance_Lock As New Object
        'Si une transaction est en cours
        Private TransLock As Boolean = False

        Public Sub New(pADOcn As ADODB.Connection)

            ADOcn = pADOcn

        End Sub

        ''' <summary>
        ''' Takes the shared background lock first and the instance lock second, the same order as
        ''' every method here, so statements wait for any Background_Execute statement and never
        ''' interleave with it. Returns the affected-row count reported by Execute.
        ''' </summary>
        Public Function ExecuteQuery(pReqSql As String) As Integer
            Dim RecordsAffected As Object = 0
            SyncLock ADOTools.Background_Execute_Lock
                SyncLock Instance_Lock
                    ADOcn.Execute(pReqSql, RecordsAffected)
                End SyncLock
            End SyncLock
            Return RecordsAffected
        End Function

        ''' <summary>
        ''' Waits, pumping UI messages, until no transaction of this instance is open, claims the
        ''' flag, then begins the ADO transaction under both locks.
        ''' </summary>
        Public Sub BeginTrans()
            Do
                SyncLock Instance_Lock
                    If Not TransLock Then TransLock = True : Exit Do
                End SyncLock
                System.Windows.Forms.Application.DoEvents()
            Loop
            SyncLock ADOTools.Background_Execute_Lock
                SyncLock Instance_Lock
                    ADOcn.BeginTrans()
                End SyncLock
            End SyncLock
        End Sub

        ''' <summary>
        ''' TransLock is released even when the commit raises, so a later BeginTrans does not wait
        ''' forever.
        ''' </summary>
        Public Sub CommitTrans()
            Try
                SyncLock ADOTools.Background_Execute_Lock
                    SyncLock Instance_Lock
                        ADOcn.CommitTrans()
                    End SyncLock
                End SyncLock
                TransLock = False
            Catch ex As Exception
                TransLock = False
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' As with CommitTrans, the flag is cleared even when the rollback raises.
        ''' </summary>
        Public Sub RollbackTrans()
            Try
                SyncLock ADOTools.Background_Execute_Lock
                    SyncLock Instance_Lock
                        ADOcn.RollbackTrans()
                    End SyncLock
                End SyncLock
                TransLock = False
            Catch ex As Exception
                TransLock = False
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Releases the flag without touching the connection, for a transaction that ended outside
        ''' CommitTrans or RollbackTrans.
        ''' </summary>
        Public Sub ResetTransLock()
            TransLock = False
        End Sub

    End Class

    Public Class Statement

        ''' <summary>
        ''' Process-wide registry of prepared commands by name: Add inserts, remove deletes, and
        ''' PreparedStatement returns Nothing for an unknown name.
        ''' </summary>
        Private Shared _PreparedStatement As New Dictionary(Of String, ADOTools.Statement)
        Public Shared ReadOnly Property PreparedStatement(pStatementName As String) As ADOTools.Statement
            Get
                If _PreparedStatement.ContainsKey(pStatementName) Then
                    Return _PreparedStatement.Item(pStatementName)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public Shared Sub remove(pStatementName As String)
            If Exists(pStatementName) Then
                _PreparedStatement.Remove(pStatementName)
            End If
        End Sub

        Public Shared Function Exists(pStatementName As String) As Boolean
            Return _PreparedStatement.ContainsKey(pStatementName)
        End Function

        Private Command As ADODB.Command
        Private params As New Collection
        Private _PrepareComplete As Boolean = False

        Public lastErrorString As String

        'Contructeur privé, passer plutot par Add
        Private Sub New()
        End Sub

        Public ReadOnly Property PrepareComplete As Boolean
            Get
                Return _PrepareComplete
            End Get
        End Property

        ' Ajout à la liste des Statement disponibles
        Public Shared Function Add(pStatementName As String, pReqSQL As String, ByRef pAdoCN As ADODB.Connection, Optional pParams As Collection = Nothing, Optional ptimeOut As Integer = 60) As Statement

            ' Names are unique, so a second Add with the same name throws. The command is marked
            ' Prepared with the given timeout, and pParams lists the parameter names that
            ' PrepareImediate sets to NULL.
            If _PreparedStatement.ContainsKey(pStatementName) Then
                Throw New Exception("Statement already exists : " & pStatementName)
            End If

            Dim ret As New Statement()
            ret.Command = New ADODB.Command
            ret.Command.CommandText = pReqSQL
            ret.Command.ActiveConnection = pAdoCN
            ret.Command.Prepared = True
            ret.Command.CommandTimeout = ptimeOut

            If pParams IsNot Nothing Then
                Objets.CopyCol(pParams, ret.params)
            End If

            _PreparedStatement.Add(pStatementName, ret)

            Return ret

        End Function

        ''' <summary>
        ''' Runs PrepareImediate on a background thread; its result shows only through
        ''' PrepareComplete and lastErrorString.
        ''' </summary>
        Public Sub Prepare()
            Dim t As New Threading.Thread(Sub() PrepareImediate())
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>
        ''' Executes the command once with every listed parameter set to NULL so the provider
        ''' prepares it. Success sets PrepareComplete; failure stores the message and the stack
        ''' trace.
        ''' </summary>
        Public Function PrepareImediate() As Boolean

            Try
                'Initialisation des paramètres à NULL
                For Each v In params
                    Command.Parameters(v).Value = DBNull.Value
                Next

                Command.Execute()

                _PrepareComplete = True

                Return True

            Catch ex As Exception
                lastErrorString = ex.Message & vbNewLine & ex.StackTrace
                Return False
            End Try

        End Function


        ''' <summary>
        ''' Nothing becomes DBNull. For a Date, the default value (Date.MinValue) compares equal to
        ''' Nothing, so it is also sent as NULL.
        ''' </summary>
        Public Sub SetParams(pParamName As Object, pParamValue As Object)

            If TypeOf pParamValue Is Date Then
                If pParamValue = Nothing Then
                    Command.Parameters(pParamName).Value = DBNull.Value
                Else
                    Command.Parameters(pParamName).Value = pParamValue
                End If
            Else
                If pParamValue Is Nothing Then
                    Command.Parameters(pParamName).Value = DBNull.Value
                Else
                    Command.Parameters(pParamName).Value = pParamValue
                End If
            End If

        End Sub

        'ENSURE THAT PARAMS ARE SETTED BEFORE EXECUTING QUERY
        Public Function ExecuteQuery() As ADODB.Recordset
            ' The command is reused, so parameters keep the values set by earlier SetParams calls.
            Return Command.Execute()
        End Function
        Public Sub ExecuteNonQuery()
            Command.Execute()
        End Sub

    End Class


End Class
