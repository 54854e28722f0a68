Imports System.Data.Odbc
Imports System.Data.SqlClient

''' <summary>ADONETTools and ADONET_ODBCRecordset on MariaDB through ODBC.</summary>
Public Class AdoNetTests
    ''' <summary>
    ''' Runs each SQL string in order on the same connection, so setup lists can put DROP before
    ''' CREATE. No ignore flag is passed, so a failing statement throws and the later strings are
    ''' not run.
    ''' </summary>
    Private Shared Sub Exec(cn As OdbcConnection, ParamArray pSql() As String)
        For Each s In pSql
            ADONETTools.SqlExecute(cn, s)
        Next
    End Sub

    ''' <summary>
    ''' Flattens a result into one string, with fields joined by commas and rows by semicolons.
    ''' Values go through the invariant culture, so decimals keep a dot. DBNull converts to an empty
    ''' string, so the rows (1,'un') and (2,NULL) read "1,un;2,".
    ''' </summary>
    Private Shared Function Rows(cn As OdbcConnection, pSql As String) As String
        Dim dt = ADONETTools.QueryToDataTable(cn, pSql)
        Return String.Join(";", dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray.Select(Function(v) Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))))
    End Function

    ''' <summary>
    ''' Builds connection strings only and opens nothing, so this test needs no server.
    ''' </summary>
    <Fact>
    Public Sub ConnectionStringsAreBuiltPerTypeAndVersion()
        ' With the ODBC connection type, the server type argument chooses the driver name written
        ' into the string.
        Dim T = GetType(OdbcConnection)
        ' The SqlConnection form uses Data Source, User ID, Password and Initial Catalog, in that
        ' order.
        Assert.Equal("Data Source=srv;User ID=u;Password=p;Initial Catalog=db",
                     ADONETTools.GetConnectionStringFromParameters(GetType(SqlConnection), "srv", "u", "p", False, "db"))
        ' With integrated security, the user and password passed in are left out of the string.
        Assert.Equal("Integrated Security=SSPI;Data Source=srv",
                     ADONETTools.GetConnectionStringFromParameters(GetType(SqlConnection), "srv", "u", "p", True))
        ' The server type picks the driver: MSSQL2008 gives Native Client 10.0, MSSQL2019 gives
        ' 11.0 and MSSQL2005 gives the older SQL Native Client.
        Assert.Equal("Driver={SQL Server Native Client 10.0};Server=srv;Uid=u;Pwd=p;Database=db",
                     ADONETTools.GetConnectionStringFromParameters(T, "srv", "u", "p", False, "db", ADONETTools.en_DataServerTypes.MSSQL2008))
        ' An empty database name leaves the Database key out altogether.
        Assert.Equal("Driver={SQL Server Native Client 11.0};Server=srv;Uid=u;Pwd=p",
                     ADONETTools.GetConnectionStringFromParameters(T, "srv", "u", "p", False, "", ADONETTools.en_DataServerTypes.MSSQL2019))
        ' Trusted_Connection=yes replaces Uid and Pwd, but the database is still named.
        Assert.Equal("Driver={SQL Native Client};Trusted_Connection=yes;Server=srv;Database=db",
                     ADONETTools.GetConnectionStringFromParameters(T, "srv", "u", "p", True, "db", ADONETTools.en_DataServerTypes.MSSQL2005))
        ' db@host:30013 is HANA whatever the server type given.
        Assert.Equal("DRIVER={" & If(Environment.Is64BitProcess, "HDBODBC", "HDBODBC32") & "};UID=u;PWD=p;SERVERNODE=host:30013;DATABASENAME=db",
                     ADONETTools.GetConnectionStringFromParameters(T, "db@host:30013", "u", "p", False))
        ' Both a server type with no ODBC form here (MySQL) and a type that is not a known
        ' connection class (String) must throw.
        Assert.ThrowsAny(Of Exception)(Sub() ADONETTools.GetConnectionStringFromParameters(T, "srv", "u", "p", False, "db", ADONETTools.en_DataServerTypes.MySQL))
        Assert.ThrowsAny(Of Exception)(Sub() ADONETTools.GetConnectionStringFromParameters(GetType(String), "srv", "u", "p", False))
    End Sub

    <Fact>
    Public Sub CreateADONETCnxOpensTheConnection()
        ' CreateADONETCnx hands back a connection that is already open, and the Using block
        ' disposes it.
        Using cn As OdbcConnection = ADONETTools.CreateADONETCnx(GetType(OdbcConnection), TestEnv.OdbcString)
            Assert.Equal(ConnectionState.Open, cn.State)
            ' GetOne returns the first column of the first row as text, which here is the current
            ' database of the test connection string.
            Assert.Equal("obsatix", ADONETTools.GetOne(cn, "SELECT DATABASE()"))
        End Using
    End Sub

    <Fact>
    Public Sub SqlExecuteAndReads()
        Using cn = TestEnv.OpenOdbc()
            ' DROP IF EXISTS comes first, so a run after an earlier failed one starts from a clean
            ' table.
            Exec(cn, "DROP TABLE IF EXISTS anet_q", "CREATE TABLE anet_q (id INT, name VARCHAR(20))",
                 "INSERT INTO anet_q VALUES (1, 'un'), (2, NULL)")
            ' Without pIgnoreFail the driver's OdbcException reaches the caller as that exact
            ' type.
            Assert.Throws(Of OdbcException)(Sub() ADONETTools.SqlExecute(cn, "INSERT INTO anet_nowhere VALUES (1)"))
            ' The same failing insert with pIgnoreFail:=True returns quietly.
            ADONETTools.SqlExecute(cn, "INSERT INTO anet_nowhere VALUES (1)", pIgnoreFail:=True)

            ' GetOne takes the first selected column (name), while GetSelect with a field name
            ' picks that column; both return strings, so id comes back as "1".
            Assert.Equal("un", ADONETTools.GetOne(cn, "SELECT name, id FROM anet_q WHERE id = 1"))
            Assert.Equal("1", ADONETTools.GetSelect(cn, "SELECT name, id FROM anet_q WHERE id = 1", "id"))
            ' A NULL value and a query with no row both give "".
            Assert.Equal("", ADONETTools.GetOne(cn, "SELECT name FROM anet_q WHERE id = 2"))
            Assert.Equal("", ADONETTools.GetOne(cn, "SELECT name FROM anet_q WHERE id = 3", "name"))

            ' The third argument becomes the DataTable's TableName.
            Dim dt = ADONETTools.QueryToDataTable(cn, "SELECT * FROM anet_q ORDER BY id", "T1")
            Assert.Equal("T1", dt.TableName)
            Assert.Equal(2, dt.Rows.Count)
            ' This overload takes the query first and the connection second, and gives the same
            ' kind of table.
            Assert.Equal("un", ADONETTools.QueryToDataTable("SELECT name FROM anet_q WHERE id = 1", cn).Rows(0)(0))

            ' Exists is true as soon as the query yields a row; the value selected does not
            ' matter.
            Assert.True(ADONETTools.Exists(cn, "SELECT 1 FROM anet_q WHERE id = 2"))
            Assert.False(ADONETTools.Exists(cn, "SELECT 1 FROM anet_q WHERE id = 3"))
            Exec(cn, "DROP TABLE anet_q")
        End Using
    End Sub

    <Fact>
    Public Sub SqlExecuteScriptRunsGoBatches()
        ' The script goes to a temp file, which the Finally block deletes whether or not the
        ' asserts pass.
        Dim f = IO.Path.GetTempFileName()
        Try
            ' Lines holding only GO (surrounding spaces allowed, as in " GO ") split the batches.
            ' A statement may span lines inside a batch, as the last INSERT does. The third batch
            ' fails because its table does not exist.
            IO.File.WriteAllLines(f, {"DROP TABLE IF EXISTS anet_s;", "CREATE TABLE anet_s (id INT);", "GO",
                                      "INSERT INTO anet_s VALUES (1);", " GO ", "INSERT INTO anet_nowhere VALUES (2);", "GO",
                                      "INSERT INTO anet_s", "VALUES (3);"})
            Using cn = TestEnv.OpenOdbc()
                ' With True the failing batch is skipped and the batch after it still runs, giving
                ' ids "1;3".
                ADONETTools.SqlExecuteScript(cn, f, True)
                Assert.Equal("1;3", Rows(cn, "SELECT id FROM anet_s ORDER BY id"))

                ' Without pIgnoreErreurs the failing batch stops the script and reaches the caller.
                Assert.ThrowsAny(Of Exception)(Sub() ADONETTools.SqlExecuteScript(cn, f))
                ' On the rerun the first batch recreates the table, the insert of 1 runs, then the
                ' failing batch throws before the insert of 3.
                Assert.Equal("1", Rows(cn, "SELECT id FROM anet_s ORDER BY id"))

                ' A missing file throws, even when errors are skipped (run aside: the fault loops for ever).
                Dim missing = Threading.Tasks.Task.Run(Sub() ADONETTools.SqlExecuteScript(cn, f & ".none", True))
                ' Wait is given 10000 ms. A faulted task makes Wait throw an AggregateException
                ' whose InnerException is the FileNotFoundException. A task still running makes
                ' Wait return False, and Assert.Throws then fails.
                Assert.IsType(Of IO.FileNotFoundException)(Assert.Throws(Of AggregateException)(Function() missing.Wait(10000)).InnerException)
                Exec(cn, "DROP TABLE anet_s")
            End Using
        Finally
            IO.File.Delete(f)
        End Try
    End Sub

    <Fact>
    Public Sub ObjectsExistOnMySQL()
        ' The server type is needed by the overloads that take a database name.
        Dim My = ADONETTools.en_DataServerTypes.MySQL
        Using cn = TestEnv.OpenOdbc()
            ' A view, a procedure and a function are created beside the table, so each check has a
            ' match and a wrong-kind case.
            Exec(cn, "DROP TABLE IF EXISTS anet_e", "DROP VIEW IF EXISTS anet_ev", "DROP PROCEDURE IF EXISTS anet_ep",
                 "DROP FUNCTION IF EXISTS anet_ef", "CREATE TABLE anet_e (id INT)", "CREATE VIEW anet_ev AS SELECT id FROM anet_e",
                 "CREATE PROCEDURE anet_ep() SELECT 1", "CREATE FUNCTION anet_ef() RETURNS INT RETURN 1")

            Assert.True(ADONETTools.TableExists(cn, "anet_e"))
            ' A name in square brackets is found like the bare name.
            Assert.True(ADONETTools.TableExists(cn, "[anet_e]"))
            Assert.False(ADONETTools.TableExists(cn, "anet_none"))
            ' The four-argument overloads look in the named database only; the table is absent
            ' from obsatix2, which is another database on the same server.
            Assert.True(ADONETTools.TableExists(cn, "obsatix", "anet_e", My))
            Assert.False(ADONETTools.TableExists(cn, "obsatix2", "anet_e", My))
            Assert.True(ADONETTools.ProcedureExists(cn, "obsatix", "anet_ep", My))
            ' Procedures and functions are told apart: the function does not count as a procedure,
            ' nor the procedure as a function, and a table is not a view.
            Assert.False(ADONETTools.ProcedureExists(cn, "obsatix", "anet_ef", My))
            Assert.True(ADONETTools.FunctionExists(cn, "obsatix", "anet_ef", My))
            Assert.False(ADONETTools.FunctionExists(cn, "obsatix", "anet_ep", My))
            Assert.True(ADONETTools.ViewExists(cn, "obsatix", "anet_ev", My))
            Assert.False(ADONETTools.ViewExists(cn, "obsatix", "anet_e", My))

            Exec(cn, "DROP VIEW anet_ev", "DROP TABLE anet_e", "DROP PROCEDURE anet_ep", "DROP FUNCTION anet_ef")
        End Using
    End Sub

    <Fact>
    Public Sub RecordsetReadsToEofAndToDataTable()
        Using cn = TestEnv.OpenOdbc()
            Exec(cn, "DROP TABLE IF EXISTS anet_r", "CREATE TABLE anet_r (id INT, name VARCHAR(20))",
                 "INSERT INTO anet_r VALUES (1, 'un'), (2, 'deux'), (3, NULL)")

            ' The recordset is used cursor style: Open, read the current row, MoveNext until EOF,
            ' then Close.
            Dim rs As New ADONET_ODBCRecordset
            rs.Open("SELECT id, name FROM anet_r ORDER BY id", cn, Nothing)
            Dim seen As New List(Of String)
            While Not rs.EOF
                ' rs(0) reads by position and Fields("name") reads by name. Objets.GetStr turns
                ' the NULL of row 3 into "", giving "3=".
                seen.Add(rs(0).Value & "=" & Objets.GetStr(rs.Fields("name").Value))
                rs.MoveNext()
            End While
            rs.Close()
            Assert.Equal({"1=un", "2=deux", "3="}, seen)

            ' The same object can be opened again after Close, and with no rows EOF is true
            ' straight after Open.
            rs.Open("SELECT id FROM anet_r WHERE id > 5", cn, Nothing)
            Assert.True(rs.EOF)
            rs.Close()

            ' Open on a command, then RecordSetToDataTable takes every row, the first one included.
            rs.Open(New OdbcCommand("SELECT id, name FROM anet_r ORDER BY id", cn))
            ' The second argument names the DataTable.
            Dim dt = ADONETTools.RecordSetToDataTable(rs, "R")
            rs.Close()
            Assert.Equal("R", dt.TableName)
            ' The ids 1, 2 and 3 in order show that no row was skipped or read twice.
            Assert.Equal({1, 2, 3}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id"))))
            Exec(cn, "DROP TABLE anet_r")
        End Using
    End Sub

    <Fact>
    Public Sub CopyTableCreatesAndFillsTheDestination()
        ' The source uses the default database. The destination comes from OpenOdbc(True), which
        ' the information_schema check on obsatix2 shows is the other database.
        Using src = TestEnv.OpenOdbc(), dst = TestEnv.OpenOdbc(True)
            ' The columns cover quoted text, a decimal, binary data and a datetime, each with a
            ' NULL somewhere, so every conversion path is exercised.
            Exec(src, "DROP TABLE IF EXISTS anet_src", "CREATE TABLE anet_src (id INT, name VARCHAR(20), amount DECIMAL(10,2), bin VARBINARY(8), d DATETIME)",
                 "INSERT INTO anet_src VALUES (1, 'l''un', 1.25, 0x01, '2024-03-05 14:30:00'), (2, NULL, -3.5, 0x02, NULL), (3, 'trois', NULL, NULL, NULL)")
            Exec(dst, "DROP TABLE IF EXISTS anet_dst")
            ' The progress bar passed in gets the row count as Maximum and moves on per row: 3
            ' rows give Maximum 3 and Value 3.
            Dim bar As New ProgressBar

            ' True means the copy completed.
            Assert.True(ADONETTools.CopyTable(src, dst, "anet_src", "anet_dst", "MSSQL", bar))
            Assert.Equal(3, bar.Maximum)
            Assert.Equal(3, bar.Value)
            ' Text keeps its quote, NULL text becomes '' and a NULL number 0; binary columns are
            ' created but left empty; a date keeps its time.
            Assert.Equal("1,l'un,1.25,,03/05/2024 14:30:00;2,,-3.50,,;3,trois,0.00,,", Rows(dst, "SELECT * FROM anet_dst ORDER BY id"))
            ' The rebuilt destination keeps the source column types, one per column in ordinal
            ' order.
            Assert.Equal("id,int;name,varchar;amount,decimal;bin,varbinary;d,datetime",
                         Rows(dst, "SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = 'obsatix2' AND TABLE_NAME = 'anet_dst' ORDER BY ORDINAL_POSITION"))
        End Using
    End Sub

    <Fact>
    Public Sub CopyTableDropsTruncatesAppendsAndFilters()
        Using src = TestEnv.OpenOdbc(), dst = TestEnv.OpenOdbc(True)
            Exec(src, "DROP TABLE IF EXISTS anet_src", "CREATE TABLE anet_src (id INT, name VARCHAR(20))",
                 "INSERT INTO anet_src VALUES (1, 'un'), (2, 'deux'), (3, 'trois')")
            ' The destination starts with an extra third column and a row 9, so truncation,
            ' appending and rebuilding leave different traces.
            Exec(dst, "DROP TABLE IF EXISTS anet_dst", "CREATE TABLE anet_dst (id INT, name VARCHAR(20), extra INT)", "INSERT INTO anet_dst VALUES (9, 'neuf', 9)")
            ' Counts the destination's columns: 3 means its own structure stayed, 2 means it was
            ' rebuilt from the source.
            Dim ColumnsOfDst = "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = 'obsatix2' AND TABLE_NAME = 'anet_dst'"

            ' pDoNotRebuildTable truncates: the extra column stays.
            Assert.True(ADONETTools.CopyTable(src, dst, "anet_src", "anet_dst", pDoNotRebuildTable:=True))
            ' Row 9 is gone, the three source rows are in, and extra is NULL, which shows as an
            ' empty field.
            Assert.Equal("1,un,;2,deux,;3,trois,", Rows(dst, "SELECT * FROM anet_dst ORDER BY id"))

            ' pAppend keeps the rows and adds those of the filter.
            Assert.True(ADONETTools.CopyTable(src, dst, "anet_src", "anet_dst", pAppend:=True, pFiltre:="id > 1"))
            ' The filter id > 1 adds 2 and 3 to the existing 1, 2 and 3, giving "1;2;2;3;3".
            Assert.Equal("1;2;2;3;3", Rows(dst, "SELECT id FROM anet_dst ORDER BY id"))
            ' Appending left the three-column structure alone.
            Assert.Equal("3", ADONETTools.GetOne(dst, ColumnsOfDst))

            ' Otherwise the destination is dropped and made again from the source.
            Assert.True(ADONETTools.CopyTable(src, dst, "anet_src", "anet_dst", pFiltre:="id <> 2"))
            ' The filter id <> 2 keeps rows 1 and 3, and the table now has only the source's 2
            ' columns.
            Assert.Equal("1,un;3,trois", Rows(dst, "SELECT * FROM anet_dst ORDER BY id"))
            Assert.Equal("2", ADONETTools.GetOne(dst, ColumnsOfDst))
            Exec(dst, "DROP TABLE anet_dst")
            Exec(src, "DROP TABLE anet_src")
        End Using
    End Sub

    <Fact>
    Public Sub CopyTableCollectsFailedInserts()
        Using src = TestEnv.OpenOdbc(), dst = TestEnv.OpenOdbc(True)
            Exec(src, "DROP TABLE IF EXISTS anet_src", "CREATE TABLE anet_src (id INT, name VARCHAR(20))",
                 "INSERT INTO anet_src VALUES (1, 'un'), (2, 'deux'), (3, 'trois')")
            ' The primary key plus an existing row 2 make exactly one of the three inserts fail.
            Exec(dst, "DROP TABLE IF EXISTS anet_dst", "CREATE TABLE anet_dst (id INT PRIMARY KEY, name VARCHAR(20))", "INSERT INTO anet_dst VALUES (2, 'deja')")

            ' A VB Collection, indexed from 1, receives one sErreurCopie per failed insert.
            Dim errs As New Collection
            ' With a collection given, the copy carries on past a failure and still returns True.
            Assert.True(ADONETTools.CopyTable(src, dst, "anet_src", "anet_dst", pAppend:=True, pColErreurs:=errs))
            Assert.Equal(1, errs.Count)
            ' Requete holds the exact INSERT text built for the row, with bracketed names;
            ' comparing the whole string pins its spacing too.
            Assert.Equal("INSERT INTO [anet_dst] ( [id],  [name]) VALUES ( 2,'deux')", CType(errs(1), ADONETTools.sErreurCopie).Requete)
            ' Row 2 keeps its old value, and rows 1 and 3 were copied.
            Assert.Equal("1,un;2,deja;3,trois", Rows(dst, "SELECT * FROM anet_dst ORDER BY id"))

            ' Without a collection the first failure ends the copy.
            Assert.False(ADONETTools.CopyTable(src, dst, "anet_src", "anet_dst", pAppend:=True))
            ' All three ids now exist, so the first insert fails. CopyTable returns False and
            ' leaves its message in the shared LastErrorString.
            Assert.NotEqual("", ADONETTools.LastErrorString)
            Exec(dst, "DROP TABLE anet_dst")
            Exec(src, "DROP TABLE anet_src")
        End Using
    End Sub

    <Fact>
    Public Sub BackgroundExecuteReportsOkAndFailed()
        Using cn = TestEnv.OpenOdbc()
            ' Background_Execute returns nothing here; its outcome is read from the shared
            ' Background_Execute_Return and LastErrorString, which the second call overwrites.
            ADONETTools.Background_Execute(cn, "DROP TABLE IF EXISTS anet_b")
            Assert.Equal(ADONETTools.enBackground_Execute_Return.Ok, ADONETTools.Background_Execute_Return)
            ' After a success the error text is empty.
            Assert.Equal("", ADONETTools.LastErrorString)

            ADONETTools.Background_Execute(cn, "INSERT INTO anet_b VALUES (1)")
            Assert.Equal(ADONETTools.enBackground_Execute_Return.Failed, ADONETTools.Background_Execute_Return)
            ' The failure message names the missing table.
            Assert.Contains("anet_b", ADONETTools.LastErrorString)
        End Using
    End Sub

    <Fact>
    Public Sub StatementsArePreparedAndRun()
        Using cn = TestEnv.OpenOdbc()
            Exec(cn, "DROP TABLE IF EXISTS anet_st", "CREATE TABLE anet_st (id INT, name VARCHAR(20))")
            Try
                ' Statement.Add registers the statement under a name in a shared registry. The
                ' Collection gives one parameter name per ? placeholder, in the same order.
                Dim ins = ADONETTools.Statement.Add("anet_ins", "INSERT INTO anet_st VALUES (?, ?)", cn, New Collection From {"id", "name"})
                ' Adding a second statement under a name already registered throws.
                Assert.ThrowsAny(Of Exception)(Sub() ADONETTools.Statement.Add("anet_ins", "SELECT 1", cn))
                ' PrepareImediate returns False on failure, and its lastErrorString serves as the
                ' assert message.
                Assert.True(ins.PrepareImediate(), ins.lastErrorString)
                For Each v In {"un", "deux", "trois"}
                    ' Parameters are set by name before each run; id is the word's length, so the
                    ' rows get 2, 4 and 5.
                    ins.SetParams("id", v.Length)
                    ins.SetParams("name", v)
                    ins.ExecuteNonQuery()
                Next
                ' 0 and "" are values, not NULL.
                ins.SetParams("id", 0)
                ins.SetParams("name", "")
                ins.ExecuteNonQuery()
                Assert.Equal("1", ADONETTools.GetOne(cn, "SELECT COUNT(*) FROM anet_st WHERE id = 0 AND name = ''"))

                Dim sel = ADONETTools.Statement.Add("anet_sel", "SELECT id, name FROM anet_st WHERE id > ? ORDER BY name", cn, New Collection From {"min"})
                Assert.True(sel.PrepareImediate(), sel.lastErrorString)
                ' With id > 2, "un" (2) is left out, and ordering by name gives "deux" (4) then
                ' "trois" (5).
                sel.SetParams("min", 2)
                ' ExecuteQuery returns a recordset read with the same EOF and MoveNext loop.
                Dim rs = sel.ExecuteQuery()
                Dim seen As New List(Of String)
                While Not rs.EOF
                    seen.Add(rs.Fields("name").Value)
                    rs.MoveNext()
                End While
                rs.Close()
                Assert.Equal({"deux", "trois"}, seen)

                ' A new value reruns the same prepared statement; 4 leaves only "trois" (5).
                sel.SetParams("min", 4)
                ' PreparedStatement looks up the registered statement by name, and Single checks
                ' that exactly one row came back.
                Assert.Equal("trois", ADONETTools.Statement.PreparedStatement("anet_sel").QueryToDataTable("T").Rows.Cast(Of DataRow).Single()("name"))

                Assert.True(ADONETTools.Statement.Exists("anet_sel"))
                ADONETTools.Statement.remove("anet_sel")
                Assert.False(ADONETTools.Statement.Exists("anet_sel"))
            Finally
                ' Removing both names keeps a failed run from leaving them registered, which would
                ' make the next Add throw. anet_sel was already removed above, and removing it
                ' again passes here.
                ADONETTools.Statement.remove("anet_ins")
                ADONETTools.Statement.remove("anet_sel")
                Exec(cn, "DROP TABLE anet_st")
            End Try
        End Using
    End Sub
End Class
