Imports System.Data.Odbc
Imports System.IO
Imports System.Threading.Tasks

''' <summary>
''' ADOTools' copy, DataTable, file, script, text, synchro, statement and background jobs
''' on MariaDB through the ADODB stand-in. Setup and checks go through plain ODBC.
''' </summary>
Public Class AdoJobsTests

    ''' <summary>
    ''' Opens an ADODB connection through ADOTools.CreateADOCnx, on the first test database or, when
    ''' pSecond is True, on the second. The copy and recode tests pass one of each, so source and
    ''' destination are always different databases.
    ''' </summary>
    Private Shared Function Cnx(Optional pSecond As Boolean = False) As ADODB.Connection
        Return ADOTools.CreateADOCnx(If(pSecond, TestEnv.OdbcString2, TestEnv.OdbcString))
    End Function

    ''' <summary>
    ''' Each statement runs in turn on its own ODBC connection from TestEnv, outside ADOTools, so
    ''' setup never depends on the code under test. A failing statement throws, and the statements
    ''' after it do not run.
    ''' </summary>
    Private Shared Sub Exec(pSecond As Boolean, ParamArray pSql() As String)
        Using cn = TestEnv.OpenOdbc(pSecond)
            For Each s In pSql
                Using cmd As New OdbcCommand(s, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>The rows of a query as text: fields joined by "|", rows by ";".</summary>
    Private Shared Function Rows(pSql As String, Optional pSecond As Boolean = False) As String
        Using cn = TestEnv.OpenOdbc(pSecond), cmd As New OdbcCommand(pSql, cn), r = cmd.ExecuteReader()
            Dim l As New List(Of String)
            While r.Read()
                ' Fields are converted with the invariant culture, so numbers and dates compare
                ' the same on any machine, and a NULL field becomes empty text. For example, rows
                ' (1,'a') and (2,NULL) give "1|a;2|", and no rows give "".
                l.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) Convert.ToString(r.GetValue(i), Globalization.CultureInfo.InvariantCulture))))
            End While
            Return String.Join(";", l)
        End Using
    End Function

    ''' <summary>A DataTable pName with the columns id (Integer) and name (String).</summary>
    Private Shared Function DT(pName As String, ParamArray pRows As Object()()) As DataTable
        Dim t As New DataTable(pName)
        t.Columns.Add("id", GetType(Integer))
        t.Columns.Add("name", GetType(String))
        ' Each array fills the columns in order, id then name, so {1, "a"} is id 1, name "a". With
        ' no arrays the table stays empty, which the tests use for an empty destination shape or a
        ' table to fill by hand.
        For Each r In pRows
            t.Rows.Add(r)
        Next
        Return t
    End Function

    Private Shared Function Params(ParamArray pNames() As String) As Collection
        ' The names go into a VB Collection, the form in which Statement.Add receives the names of
        ' its ? parameters.
        Dim c As New Collection
        For Each n In pNames
            c.Add(n)
        Next
        Return c
    End Function

    ''' <summary>
    ''' Reads the names and types of the copied table's columns in the second database, so the test
    ''' can check the shape CopyTable gives the rebuilt table.
    ''' </summary>
    Private Const Cols2 As String = "SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='obsatix2' AND TABLE_NAME='ado2_cp' ORDER BY ORDINAL_POSITION"

    <Fact>
    Public Sub CopyTable_MonoThread_RebuildsTableInOtherDatabase()
        ' The source rows cover a quote inside text, a datetime with a time part, a blob, and a
        ' row that is NULL in every column but id.
        Exec(False, "DROP TABLE IF EXISTS ado2_cp", "CREATE TABLE ado2_cp (id int, name varchar(20), amount double, note text, d datetime, b blob)",
             "INSERT INTO ado2_cp VALUES (1,'O''Neil',2.5,'x','2024-03-05 14:30:00',X'01'),(2,NULL,NULL,NULL,NULL,NULL),(3,'c',-1,'y',NULL,NULL)")
        ' The destination already has a table of that name with another shape and one row, so the
        ' expected result shows it is dropped and rebuilt from the source.
        Exec(True, "DROP TABLE IF EXISTS ado2_cp", "CREATE TABLE ado2_cp (other int)", "INSERT INTO ado2_cp VALUES (5)")
        Dim pb As New ProgressBar
        Assert.True(ADOTools.CopyTable(Cnx(), Cnx(True), "ado2_cp", ModeCompatibilite:="MSSQL", pProgressBar:=pb, pForceMonoThread:=True))
        ' dates are copied with their time; a blob is left out (NULL)
        Assert.Equal("1|O'Neil|2.5|x|03/05/2024 14:30:00|;2||0|||;3|c|-1|y||", Rows("SELECT * FROM ado2_cp ORDER BY id", True))
        ' Every column keeps its source type except the blob, which comes out as varbinary. In the
        ' row check above, row 2's NULL amount reads back as 0, while its other NULLs stay empty.
        Assert.Equal("id|int;name|varchar;amount|double;note|text;d|datetime;b|varbinary", Rows(Cols2, True))
        ' The bar is sized to the 3 source rows and ends full.
        Assert.Equal(3, pb.Maximum)
        Assert.Equal(3, pb.Value)
    End Sub

    <Fact>
    Public Sub CopyTable_BackgroundInserts_FilterAndOtherName()
        Exec(False, "DROP TABLE IF EXISTS ado2_cpb", "CREATE TABLE ado2_cpb (id int, name varchar(20))", "INSERT INTO ado2_cpb VALUES (1,'a'),(2,'b'),(3,'c'),(4,'d')")
        ' Only the table under the other name is dropped, so the copy has to create it.
        Exec(True, "DROP TABLE IF EXISTS ado2_cpb2")
        ' The filter id>1 keeps 3 of the 4 source rows, ids 2 to 4, which land in the table under
        ' the new name.
        Assert.True(ADOTools.CopyTable(Cnx(), Cnx(True), "ado2_cpb", "ado2_cpb2", pFiltre:="id>1"))
        Const Q = "SELECT * FROM ado2_cpb2 ORDER BY id"
        Assert.Equal("2|b;3|c;4|d", Rows(Q, True))
        ' a refused background insert is collected with its request, or ends the copy
        Exec(True, "DELETE FROM ado2_cpb2 WHERE id <> 3", "ALTER TABLE ado2_cpb2 ADD PRIMARY KEY (id)")
        Dim errs As New Collection
        ' With pColErreurs the refused insert is collected and the call still returns True, so ids
        ' 1, 2 and 4 are added beside the kept 3.
        Assert.True(ADOTools.CopyTable(Cnx(), Cnx(True), "ado2_cpb", "ado2_cpb2", pAppend:=True, pColErreurs:=errs))
        Assert.Equal("1|a;2|b;3|c;4|d", Rows(Q, True))
        ' Single fails unless exactly one error was collected. Its Requete is the refused
        ' statement, ending with row 3's values.
        Assert.EndsWith("VALUES ( 3,'c')", CType(errs.Cast(Of Object).Single(), ADOTools.sErreurCopie).Requete)
        ' repeated: the background insert's message must be set before its failure shows
        Dim src = Cnx(), dst = Cnx(True)
        For i = 1 To 300
            ' Without pColErreurs each run stops at its first row, id 1, which is already present,
            ' and returns False. Repeating it 300 times gives the background insert many chances
            ' to race the error check.
            Assert.False(ADOTools.CopyTable(src, dst, "ado2_cpb", "ado2_cpb2", pAppend:=True))
            Assert.Contains("Duplicate entry '1'", ADOTools.LastErrorString)
        Next
    End Sub

    <Fact>
    Public Sub CopyTable_TruncateAppendAndErrors()
        Exec(False, "DROP TABLE IF EXISTS ado2_cpe", "CREATE TABLE ado2_cpe (id int, name varchar(20))", "INSERT INTO ado2_cpe VALUES (1,'a'),(2,'b')")
        ' The destination has a primary key on id, an extra column kept with a default of 7, and a
        ' row id 9 that no source row matches.
        Exec(True, "DROP TABLE IF EXISTS ado2_cpe", "CREATE TABLE ado2_cpe (id int PRIMARY KEY, name varchar(20), kept int DEFAULT 7)", "INSERT INTO ado2_cpe (id) VALUES (9)")
        Dim src = Cnx(), dst = Cnx(True)
        Const Q = "SELECT * FROM ado2_cpe ORDER BY id"
        ' pDoNotRebuildTable empties the table and keeps its shape
        Assert.True(ADOTools.CopyTable(src, dst, "ado2_cpe", pDoNotRebuildTable:=True, pForceMonoThread:=True))
        ' Row 9 is gone and each copied row has kept = 7: the source has no kept column, so the
        ' default fills it.
        Assert.Equal("1|a|7;2|b|7", Rows(Q, True))
        ' pAppend onto a primary key: each failed insert is collected and the copy goes on
        Exec(False, "INSERT INTO ado2_cpe VALUES (3,'c')")
        Dim errs As New Collection
        Assert.True(ADOTools.CopyTable(src, dst, "ado2_cpe", pAppend:=True, pColErreurs:=errs, pForceMonoThread:=True))
        Assert.Equal("1|a|7;2|b|7;3|c|7", Rows(Q, True))
        ' Two failed inserts, ids 1 and 2, are collected, and id 3 is added.
        Assert.Equal(2, errs.Count)
        ' The Collection is indexed from 1. The collected request names the table in brackets.
        Assert.StartsWith("INSERT INTO [ado2_cpe]", CType(errs(1), ADOTools.sErreurCopie).Requete)
        ' without a collection the first error ends the copy
        ADOTools.LastErrorString = ""
        Assert.False(ADOTools.CopyTable(src, dst, "ado2_cpe", pAppend:=True, pForceMonoThread:=True))
        Assert.Contains("Duplicate", ADOTools.LastErrorString)
    End Sub

    <Fact>
    Public Sub RecodeChamp_RecodesFromTableOfOtherDatabase()
        Exec(False, "DROP TABLE IF EXISTS ado2_rc", "CREATE TABLE ado2_rc (id int, code int)", "INSERT INTO ado2_rc VALUES (1,10),(2,20),(3,30)")
        ' The recode table maps '10' to 'A' and '20' to "B's"; code 30 has no entry.
        Exec(True, "DROP TABLE IF EXISTS ado2_reco", "CREATE TABLE ado2_reco (Source varchar(10), Destination varchar(10))", "INSERT INTO ado2_reco VALUES ('10','A'),('20','B''s')")
        Assert.True(ADOTools.RecodeChamp(Cnx(), "ado2_rc", "code", Cnx(True), "ado2_reco"))
        ' Mapped codes take their destination text, with the quote kept, and the unmapped 30 keeps
        ' its value.
        Assert.Equal("1|A;2|B's;3|30", Rows("SELECT id, code FROM ado2_rc ORDER BY id"))
        ' The int column is expected to have become varchar so it can hold text codes.
        Assert.Equal("varchar", Rows("SELECT DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='obsatix' AND TABLE_NAME='ado2_rc' AND COLUMN_NAME='code'"))
    End Sub

    <Fact>
    Public Sub DataTableToDB_InsertsCommonColumnsWithProgressBar()
        Exec(False, "DROP TABLE IF EXISTS ado2_dt", "CREATE TABLE ado2_dt (id int, name varchar(20), amount double, kept int DEFAULT 7)")
        ' Row 2's Nothing fills name with DBNull, which reads back as NULL.
        Dim t = DT("ado2_dt", {1, "O'Neil"}, {2, Nothing})
        ' Both columns are added after the rows, so every cell in them starts as DBNull until one
        ' is set. The column other has no column in the database table.
        t.Columns.Add("amount", GetType(Double))
        t.Columns.Add("other", GetType(String))
        t.Rows(0)("amount") = 2.5
        Dim pb As New ProgressBar
        ' Only the columns shared by the table and the DataTable are written: other is left out,
        ' kept takes its default 7, and row 2's unset amount stays NULL.
        ADOTools.DataTableToDB(t, Cnx(), pPrgBar:=pb)
        Assert.Equal("1|O'Neil|2.5|7;2|||7", Rows("SELECT * FROM ado2_dt ORDER BY id"))
        ' Both Maximum and Value equal the DataTable's 2 rows.
        Assert.Equal(2, pb.Maximum)
        Assert.Equal(2, pb.Value)
    End Sub

    <Fact>
    Public Sub DataTableToDB_DeleteByRow_ParentTable_DeleteBefore()
        Exec(False, "DROP TABLE IF EXISTS ado2_dr", "CREATE TABLE ado2_dr (id int, name varchar(20))", "INSERT INTO ado2_dr VALUES (1,'a'),(2,'b'),(3,'c')")
        Dim cn = Cnx()
        Const Q = "SELECT * FROM ado2_dr ORDER BY id, name"
        ' by row: the rows of the DataTable's keys are replaced
        ADOTools.DataTableToDB(DT("ado2_dr", {2, "B"}, {4, "d"}), cn, pDeleteBeforeByRow:=True, pKeyFieldForDeleteByRowOrUpdate:="id")
        ' Id 2's old row 'b' is replaced by 'B', id 4 is new and inserted, and ids 1 and 3 are
        ' untouched.
        Assert.Equal("1|a;2|B;3|c;4|d", Rows(Q))
        ' parent table: the rows of a key found in the parent are deleted once, then every row is inserted
        Dim parent As New DataTable
        parent.Columns.Add("pid", GetType(Integer))
        parent.Rows.Add(1)
        parent.Rows.Add(3)
        ' The parent keys are 1 and 3, and only id 1 is in the DataTable, so the old 1|a is
        ' deleted once and both x and y go in. Id 2 is not in the parent, so the existing 2|B
        ' stays beside the new 2|z, and 3|c stays because the DataTable has no id 3.
        ADOTools.DataTableToDB(DT("ado2_dr", {1, "x"}, {1, "y"}, {2, "z"}), cn, pKeyFieldForDeleteByRowOrUpdate:="id", pParentTable:=parent, pParentTableKeys:="pid")
        Assert.Equal("1|x;1|y;2|B;2|z;3|c;4|d", Rows(Q))
        ' delete before: the table holds the DataTable's rows only
        ADOTools.DataTableToDB(DT("ado2_dr", {5, "e"}), cn, pDeleteBefore:=True)
        Assert.Equal("5|e", Rows(Q))
        ' many rows, one refused by the key: the call throws, and the rows before it stand
        Exec(False, "ALTER TABLE ado2_dr ADD PRIMARY KEY (id)")
        ' There are 300 rows with ids 6 to 305, except that i = 255 gets id 5, which is already in
        ' the table.
        Dim many = DT("ado2_dr")
        For i = 6 To 305
            many.Rows.Add(If(i = 255, 5, i), "m")
        Next
        Assert.Contains("Duplicate", Assert.Throws(Of Exception)(Sub() ADOTools.DataTableToDB(many, cn)).Message)
        ' Ids 6 to 254 (249 rows) went in before the refused row, and with the existing id 5 that
        ' makes 250 rows with a maximum of 254. No row after the refused one was inserted.
        Assert.Equal("250|254", Rows("SELECT COUNT(*), MAX(id) FROM ado2_dr"))
    End Sub

    <Fact>
    Public Sub DataTableToDB_UpdateByTextKey()
        ' Key 'a' has one row, 'b' two rows, and 'c' none, one case for each branch checked below.
        Exec(False, "DROP TABLE IF EXISTS ado2_du", "CREATE TABLE ado2_du (code varchar(5), name varchar(20))", "INSERT INTO ado2_du VALUES ('a','1'),('b','2'),('b','3')")
        Dim t As New DataTable("ado2_du")
        t.Columns.Add("code", GetType(String))
        t.Columns.Add("name", GetType(String))
        t.Rows.Add("a", "A1")
        t.Rows.Add("b", "B")
        t.Rows.Add("c", "C")
        ' one row of the key: updated; several: replaced; none: inserted
        ADOTools.DataTableToDB(t, Cnx(), pKeyFieldForDeleteByRowOrUpdate:="code", pUseUpdate:=True)
        ' 'a' is updated to A1, the two 'b' rows become one row B, and 'c' is inserted.
        Assert.Equal("a|A1;b|B;c|C", Rows("SELECT * FROM ado2_du ORDER BY code, name"))
    End Sub

    <Fact>
    Public Sub DataTableToDB_StopRequestAndRefusedCalls()
        Exec(False, "DROP TABLE IF EXISTS ado2_ds", "CREATE TABLE ado2_ds (id int, name varchar(20))")
        Dim cn = Cnx(), t = DT("ado2_ds", {1, "a"})
        ADOTools.DataTableToDB(DT("ado2_ds"), cn)
        ' a stop asked of a run without delete: it stops before its next row
        Assert.True(ADOTools.DataTableToDB_AskToStop())
        ' The result is cleared so that "Ok" can only come from the run below.
        ADOTools.DataTableToDB_ResultOfStopRequest = ""
        ADOTools.DataTableToDB(t, cn)
        Assert.Equal("Ok", ADOTools.DataTableToDB_ResultOfStopRequest)
        Assert.False(ADOTools.DataTableToDB_IsRunning)
        ' once the table was emptied, stopping is refused
        ADOTools.DataTableToDB(t, cn, pDeleteBefore:=True)
        Assert.False(ADOTools.DataTableToDB_AskToStop())
        ' Only the delete run's row is here, which shows the stopped run above inserted nothing.
        Assert.Equal("1|a", Rows("SELECT * FROM ado2_ds"))
        ' Each call combines options or names a table that DataTableToDB refuses, and each one is
        ' expected to throw.
        For Each f As Action In {
                Sub() ADOTools.DataTableToDB(t, cn, pDeleteBeforeByRow:=True, pKeyFieldForDeleteByRowOrUpdate:="id", pUseUpdate:=True),
                Sub() ADOTools.DataTableToDB(t, cn, pDeleteBeforeByRow:=True),
                Sub() ADOTools.DataTableToDB(t, cn, pUseUpdate:=True),
                Sub() ADOTools.DataTableToDB(t, cn, True, pParentTable:=t, pParentTableKeys:="id"),
                Sub() ADOTools.DataTableToDB(t, cn, pParentTable:=t),
                Sub() ADOTools.DataTableToDB(DT("ado2_missing", {1, "a"}), cn)}
            Assert.Throws(Of Exception)(f)
        Next
        ' The table is unchanged, so no refused call deleted or inserted rows before throwing.
        Assert.Equal("1|a", Rows("SELECT * FROM ado2_ds"))
    End Sub

    <Fact>
    Public Sub DataSetToDB_FillsEachTableWithProgressBars()
        Exec(False, "DROP TABLE IF EXISTS ado2_ds1", "DROP TABLE IF EXISTS ado2_ds2", "CREATE TABLE ado2_ds1 (id int, name varchar(20))",
             "CREATE TABLE ado2_ds2 (id int, name varchar(20))", "INSERT INTO ado2_ds1 VALUES (9,'old')")
        Dim ds As New DataSet
        ds.Tables.Add(DT("ado2_ds1", {1, "a"}, {2, "b"}))
        ds.Tables.Add(DT("ado2_ds2", {3, "c"}))
        Const Q = "SELECT * FROM ado2_ds1 UNION ALL SELECT * FROM ado2_ds2 ORDER BY id"
        Dim glob As New ProgressBar, etape As New ProgressBar
        ' one bar: a step a row
        ADOTools.DataSetToDB(ds, Cnx(), True, glob)
        Assert.Equal("1|a;2|b;3|c", Rows(Q))
        Assert.Equal(3, glob.Maximum)
        Assert.Equal(3, glob.Value)
        ' two bars: a step a table, a step a row of the table
        ADOTools.DataSetToDB(ds, Cnx(), True, glob, etape)
        Assert.Equal("1|a;2|b;3|c", Rows(Q))
        Assert.Equal(2, glob.Maximum)
        Assert.Equal(2, glob.Value)
        Assert.Equal(1, etape.Value)
    End Sub

    <Fact>
    Public Sub BuildCreateTableSQLFromDataTable_AccessTextRunsOnMariaDB()
        Dim t As New DataTable("ado2_ct")
        ' AllowDBNull False is expected to come out as NOT NULL, the only NO in the check below.
        t.Columns.Add("id", GetType(Integer)).AllowDBNull = False
        t.Columns.Add("big", GetType(Long))
        t.Columns.Add("small", GetType(Short))
        t.Columns.Add("tiny", GetType(Byte))
        t.Columns.Add("amount", GetType(Decimal))
        t.Columns.Add("d", GetType(Date))
        t.Columns.Add("name", GetType(String)).MaxLength = 30
        ' This column has no MaxLength set and is expected as varchar(255), while name's MaxLength
        ' of 30 gives varchar(30).
        t.Columns.Add("free", GetType(String))
        ' The True argument asks for the text run here on MariaDB. The empty name keeps the
        ' DataTable's name, ado2_ct, which is the table queried below.
        Exec(False, "DROP TABLE IF EXISTS ado2_ct", ADOTools.BuildCreateTableSQLFromDataTable(t, "", True))
        Assert.Equal("id|int||NO;big|bigint||YES;small|smallint||YES;tiny|tinyint||YES;amount|decimal||YES;d|datetime||YES;name|varchar|30|YES;free|varchar|255|YES",
                     Rows("SELECT COLUMN_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, IS_NULLABLE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='obsatix' AND TABLE_NAME='ado2_ct' ORDER BY ORDINAL_POSITION"))
        ' SQL Server text
        t.Columns("id").AutoIncrement = True
        ' Without the third argument the text uses brackets and IDENTITY. The seed 0 and step 1
        ' match the DataTable's default AutoIncrementSeed and AutoIncrementStep.
        Dim s = ADOTools.BuildCreateTableSQLFromDataTable(t, "other")
        Assert.StartsWith("CREATE TABLE [other] (" & vbLf & " [id]  int  IDENTITY(0,1)  NOT NULL ,", s)
        Assert.Contains("[amount]  decimal ,", s)
        ' A string with no MaxLength becomes nvarchar(max) here, and the last column has no
        ' trailing comma before the closing parenthesis.
        Assert.EndsWith("[free]  nvarchar(max) " & vbLf & ")", s)
        t.Columns.Add("flag", GetType(Boolean))
        ' A Boolean column has no mapping, so building the text throws with a message naming the
        ' type.
        Assert.Contains("'System.Boolean' non supportée", Assert.Throws(Of Exception)(Function() ADOTools.BuildCreateTableSQLFromDataTable(t)).Message)
    End Sub

    <Fact>
    Public Sub DataTableToSQL_ScriptRunsOnMariaDB()
        Exec(False, "DROP TABLE IF EXISTS ado2_sq", "CREATE TABLE ado2_sq (id int, name varchar(20))", "INSERT INTO ado2_sq VALUES (1,'old'),(3,'c')")
        Dim src = DT("ado2_sq", {1, "O'b"}, {2, "b"})
        ' extra is absent from the destination DataTable, so it must be left out of the script.
        src.Columns.Add("extra", GetType(String))
        Dim cn = Cnx()
        ' delete by row then insert, the columns of the destination DataTable only
        For Each s In ADOTools.DataTableToSQL(src, DT("dest"), pDeleteBeforeByRow:=True, pKeyFieldForDeleteByRowOrUpdate:="id")
            cn.Execute(s)
        Next
        ' 1|old is replaced by 1|O'b with its quote intact, 2 is added, and 3|c, absent from the
        ' DataTable, stays.
        Assert.Equal("1|O'b;2|b;3|c", Rows("SELECT * FROM ado2_sq ORDER BY id"))
        ' delete before, INSERT OR IGNORE then UPDATE by key, other separators; dates as SQL text
        Dim t = DT("t", {1, "a"})
        t.Columns.Add("d", GetType(Date))
        t.Rows(0)("d") = #3/5/2024 2:30:00 PM#
        ' The date comes out as '2024-03-05 14:30:00' whatever the culture. Each row gives an
        ' INSERT OR IGNORE followed by an UPDATE whose WHERE is 1=1 plus the name key.
        Assert.Equal({"DELETE FROM `t`", "INSERT OR IGNORE INTO `t` (`id`, `name`, `d`) VALUES (1,'a','2024-03-05 14:30:00') ;", "UPDATE `t` SET `id` = 1,`name` = 'a',`d` = '2024-03-05 14:30:00' WHERE 1=1  AND `name`='a'"},
                     ADOTools.DataTableToSQL(t, Nothing, True, False, "name", "`", "`", True).ToArray())
    End Sub

    <Fact>
    Public Sub ReqToCSV_WritesQueryResult()
        ' Row 1's name holds a double quote and row 2's name is NULL, to check quoting and empty
        ' fields.
        Exec(False, "DROP TABLE IF EXISTS ado2_csv", "CREATE TABLE ado2_csv (id int, name varchar(20))", "INSERT INTO ado2_csv VALUES (1,'a""b'),(2,NULL)")
        Dim dir = Path.Combine(Path.GetTempPath(), "ado2_csv")
        Dim cn = Cnx()
        Dim f = ADOTools.ReqToCSV(cn, "SELECT * FROM ado2_csv ORDER BY id", pSavePath:=dir, pFileName:="out")
        Assert.Equal(dir & "\out.csv", f)
        ' The header comes first, the quote inside a value is doubled within enclosing quotes, and
        ' NULL gives an empty field after the separator.
        Assert.Equal({"id;name", "1;""a""""b""", "2;"}, File.ReadAllLines(f))
        ' a name made of the base name and the time; no header, no quotes
        f = ADOTools.ReqToCSV(cn, "SELECT * FROM ado2_csv WHERE id=1", "rep", dir, pIncludeHeader:=False, pStringContainer:=False)
        ' Without pFileName the name is the base name, an underscore and 12 digits.
        Assert.Matches("\\rep_\d{12}\.csv$", f)
        Assert.Equal({"1;a""b"}, File.ReadAllLines(f))
        ' A query with no rows throws instead of writing a file.
        Assert.Equal("Pas de résultat!", Assert.Throws(Of Exception)(Function() ADOTools.ReqToCSV(cn, "SELECT * FROM ado2_csv WHERE id=0", "rep", dir)).Message)
    End Sub

    <Fact>
    Public Sub SqlBlob2File_SavesBytesOfFirstColumn()
        Exec(False, "DROP TABLE IF EXISTS ado2_blob", "CREATE TABLE ado2_blob (id int, data longblob)", "INSERT INTO ado2_blob VALUES (1, X'00FF10')")
        Dim f = Path.Combine(Path.GetTempPath(), "ado2_blob.bin")
        ' The file starts with other content, so the expected 3 bytes show it is overwritten, not
        ' appended to.
        File.WriteAllText(f, "previous content")
        ADOTools.SqlBlob2File(Cnx(), "SELECT data FROM ado2_blob WHERE id=1", f)
        Assert.Equal(New Byte() {0, 255, 16}, File.ReadAllBytes(f))
        File.Delete(f)
        ADOTools.SqlBlob2File(Cnx(), "SELECT data FROM ado2_blob WHERE id=2", f)
        ' No row has id 2, and the file was deleted above, so no file is created for an empty
        ' result.
        Assert.False(File.Exists(f))
    End Sub

    <Fact>
    Public Sub SqlExecuteScript_RunsGoBatches_SkipsErrorsOnRequest()
        Dim f = Path.GetTempFileName()
        ' Batches are split on lines of go in either case, even with surrounding spaces. The third
        ' batch inserts into a missing table.
        File.WriteAllLines(f, {"DROP TABLE IF EXISTS ado2_scr;", "CREATE TABLE ado2_scr (id int);", "go", "INSERT INTO ado2_scr VALUES (1);",
                               "INSERT INTO ado2_scr VALUES (2);", " GO ", "INSERT INTO ado2_missing VALUES (1)", "GO", "INSERT INTO ado2_scr VALUES (3)"})
        Dim cn = Cnx()
        ' With True the failing batch is skipped and the last one still runs, giving ids 1 to 3.
        ADOTools.SqlExecuteScript(cn, f, True)
        Assert.Equal("1;2;3", Rows("SELECT id FROM ado2_scr ORDER BY id"))
        Assert.ThrowsAny(Of Exception)(Sub() ADOTools.SqlExecuteScript(cn, f))
        ' The first batch drops and recreates the table, so only ids 1 and 2 remain, which shows
        ' the batch after the error did not run.
        Assert.Equal("1;2", Rows("SELECT id FROM ado2_scr ORDER BY id"))
        File.Delete(f)
    End Sub

    <Fact>
    Public Sub BuildLikeEscapeOperator_MatchesUnderscoreLiterally()
        Exec(False, "DROP TABLE IF EXISTS ado2_like", "CREATE TABLE ado2_like (name varchar(20))", "INSERT INTO ado2_like VALUES ('a_b%'),('axb%'),('a_bc')")
        ' With ! as the escape the underscore is literal while % stays a wildcard, so 'a_b%' and
        ' 'a_bc' match and 'axb%' does not.
        Assert.Equal("a_b%;a_bc", Rows("SELECT name FROM ado2_like WHERE name " & ADOTools.BuildLikeEscapeOperator("a_b%", "!") & " ORDER BY name"))
        ' SQL Server's [ escape; quotes doubled; no ESCAPE clause on request
        Assert.Equal("LIKE 'O''x\_[[]%' ESCAPE '\'", ADOTools.BuildLikeEscapeOperator("O'x_[%"))
        Assert.Equal("LIKE 'a!_b'", ADOTools.BuildLikeEscapeOperator("a_b", "!", False))
    End Sub

    <Fact>
    Public Sub ReplaceAndExistsSQLObjectInReqSql_WholeNamesOnly()
        Const Req = "SELECT * FROM Clients c JOIN ClientsOld o ON c.id=o.id WHERE @clients=1 AND x='clients-2' AND [clients].a=1"
        ' Only whole names are replaced, whatever their case: Clients and [clients]. ClientsOld,
        ' the @clients variable and the quoted 'clients-2' are kept.
        Assert.Equal("SELECT * FROM Customers c JOIN ClientsOld o ON c.id=o.id WHERE @clients=1 AND x='clients-2' AND [Customers].a=1",
                     ADOTools.ReplaceSQLObjectInReqSql(Req, "clients", "Customers"))
        ' The result is the text "True" or "False", and the match ignores case.
        Assert.Equal("True", ADOTools.ExistsSQLObjectInReqSql(Req, "CLIENTSOLD"))
        ' A variable, a string literal and a longer name that starts with the name do not count as
        ' the object.
        Assert.Equal("False", ADOTools.ExistsSQLObjectInReqSql("SELECT @ClientsOld, 'ClientsOld-1', ClientsOlder", "ClientsOld"))
    End Sub

    <Fact>
    Public Sub SynchroQuerying_CommitKeepsRollbackUndoes()
        Exec(False, "DROP TABLE IF EXISTS ado2_sy", "CREATE TABLE ado2_sy (id int)")
        Dim sq As New ADOTools.SynchroQuerying(Cnx())
        ' ExecuteQuery returns the number of rows affected, 2 here, outside any transaction.
        Assert.Equal(2, sq.ExecuteQuery("INSERT INTO ado2_sy VALUES (1), (4)"))
        sq.BeginTrans()
        sq.ExecuteQuery("INSERT INTO ado2_sy VALUES (2)")
        sq.RollbackTrans()
        sq.BeginTrans()
        sq.ExecuteQuery("INSERT INTO ado2_sy VALUES (3)")
        sq.CommitTrans()
        ' 1 and 4 were written outside a transaction, 2 was rolled back and 3 committed.
        Assert.Equal("1;3;4", Rows("SELECT id FROM ado2_sy ORDER BY id"))
    End Sub

    <Fact>
    Public Sub SynchroQuerying_BeginTransWaitsForOpenTransaction_ResetTransLock()
        Dim cn = Cnx(), sq As New ADOTools.SynchroQuerying(cn)
        sq.BeginTrans()
        ' This second BeginTrans runs on another task, because it is expected to block while the
        ' first transaction is open.
        Dim second = Task.Run(AddressOf sq.BeginTrans)
        Assert.False(second.Wait(300))
        sq.CommitTrans()
        ' Committing releases the wait, and the second task's transaction is now open on cn.
        Assert.True(second.Wait(5000))
        ' a transaction ended outside the SynchroQuerying: its lock is released by ResetTransLock
        cn.RollbackTrans()
        sq.ResetTransLock()
        Assert.True(Task.Run(AddressOf sq.BeginTrans).Wait(5000))
        sq.RollbackTrans()
    End Sub

    <Fact>
    Public Sub Statement_PreparedQueryAndNonQuery()
        Exec(False, "DROP TABLE IF EXISTS ado2_st", "CREATE TABLE ado2_st (id int, name varchar(20), d date)", "INSERT INTO ado2_st VALUES (1,'a',NULL),(2,'b',NULL)")
        Dim cn = Cnx(), noDate As Date
        ' Names left by an earlier failed run are removed first, since Add of an existing name
        ' throws, as checked below.
        For Each n In {"ado2_sel", "ado2_ins", "ado2_bad"}
            ADOTools.Statement.remove(n)
        Next
        ' Params("id") names the single ? placeholder for SetParams.
        Dim sel = ADOTools.Statement.Add("ado2_sel", "SELECT name FROM ado2_st WHERE id = ?", cn, Params("id"))
        Assert.True(sel.PrepareImediate())
        Assert.True(sel.PrepareComplete)
        sel.SetParams("id", 2)
        Assert.Equal("b", sel.ExecuteQuery().Fields(0).Value)
        Dim ins = ADOTools.Statement.Add("ado2_ins", "INSERT INTO ado2_st (id, name, d) VALUES (?, ?, ?)", cn)
        ins.SetParams("id", 3) : ins.SetParams("name", "O'c") : ins.SetParams("d", #1/2/2020#)
        ins.ExecuteNonQuery()
        ' Both Nothing and the default Date (noDate) are expected to be stored as NULL, as row 4
        ' shows.
        ins.SetParams("id", 4) : ins.SetParams("name", Nothing) : ins.SetParams("d", noDate)
        ins.ExecuteNonQuery()
        Assert.Equal("1|a|;2|b|;3|O'c|01/02/2020 00:00:00;4||", Rows("SELECT * FROM ado2_st ORDER BY id"))
        Assert.Same(ins, ADOTools.Statement.PreparedStatement("ado2_ins"))
        ' Adding a name already in use throws.
        Assert.Throws(Of Exception)(Function() ADOTools.Statement.Add("ado2_ins", "SELECT 1", cn))
        Dim bad = ADOTools.Statement.Add("ado2_bad", "SELECT * FROM ado2_missing WHERE id = ?", cn, Params("id"))
        ' Preparing against a missing table returns False and leaves its message in
        ' lastErrorString.
        Assert.False(bad.PrepareImediate())
        Assert.False(bad.PrepareComplete)
        Assert.Contains("ado2_missing", bad.lastErrorString)
        For Each n In {"ado2_sel", "ado2_ins", "ado2_bad"}
            ADOTools.Statement.remove(n)
        Next
    End Sub

    <Fact>
    Public Sub Background_Execute_StatusAndLastErrorString()
        Exec(False, "DROP TABLE IF EXISTS ado2_bg", "CREATE TABLE ado2_bg (id int)")
        Dim cn = Cnx()
        ' Called directly, it runs on this thread. The failure shows in Background_Execute_Return
        ' and LastErrorString, not as an exception.
        ADOTools.Background_Execute(cn, "INSERT INTO ado2_missing VALUES (1)")
        Assert.Equal(ADOTools.enBackground_Execute_Return.Failed, ADOTools.Background_Execute_Return)
        Assert.Contains("ado2_missing", ADOTools.LastErrorString)
        ' as CopyTable and DataTableToDB run it: on another thread
        Dim ar = ADOTools.Background_Execute.BeginInvoke(cn, "INSERT INTO ado2_bg VALUES (2)", Nothing, Nothing)
        ADOTools.Background_Execute.EndInvoke(cn, ar)
        Assert.Equal(ADOTools.enBackground_Execute_Return.Ok, ADOTools.Background_Execute_Return)
        ' The success clears the message left by the failure above.
        Assert.Equal("", ADOTools.LastErrorString)
        Assert.Equal("2", Rows("SELECT id FROM ado2_bg"))
    End Sub
End Class
