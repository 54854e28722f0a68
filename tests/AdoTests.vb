''' <summary>ADOTools' ADO tools on MariaDB through the ADODB stand-in, MySQL server type.</summary>
Public Class AdoTests
    ''' <summary>
    ''' The server type is passed to every overload that needs one.
    ''' </summary>
    Private Const MySQL As ADOTools.en_DataServerTypes = ADOTools.en_DataServerTypes.MySQL
    ''' <summary>
    ''' This is the test connection's current database, as SELECT DATABASE() reports it.
    ''' </summary>
    Private Const Db As String = "obsatix"

    Private Shared Function Cnx() As ADODB.Connection
        ' Each call opens a new connection from the shared ODBC string.
        Return ADOTools.CreateADOCnx(TestEnv.OdbcString)
    End Function

    ''' <summary>A fresh table ado_t (id, name, qty, price, dt) holding three rows.</summary>
    Private Shared Function CnxWithTable() As ADODB.Connection
        Dim cn = Cnx()
        ' One Execute carries several statements separated by semicolons. The data gives row 3 a
        ' NULL name and rows 2 and 3 a NULL dt; name is nullable and qty is not, for the
        ' nullability checks.
        cn.Execute("DROP TABLE IF EXISTS ado_t; CREATE TABLE ado_t (id int PRIMARY KEY, name varchar(20) NULL, qty int NOT NULL, price decimal(10,2), dt datetime); " &
                   "INSERT INTO ado_t VALUES (1, 'un', 10, 1.5, '2020-01-02 03:04:05'), (2, 'deux', 20, 2.25, NULL), (3, NULL, 30, 3, NULL)")
        Return cn
    End Function

    ''' <summary>ado_t with a view, a function, two procedures (one without parameters) and a trigger on it.</summary>
    Private Shared Function CnxWithObjects() As ADODB.Connection
        Dim cn = CnxWithTable()
        ' ado_p returns no row when a is negative. The trigger adds 1 to qty on each insert.
        cn.Execute("DROP VIEW IF EXISTS ado_v; DROP FUNCTION IF EXISTS ado_f; DROP PROCEDURE IF EXISTS ado_p; DROP PROCEDURE IF EXISTS ado_p0; " &
                   "CREATE VIEW ado_v AS SELECT id FROM ado_t; " &
                   "CREATE FUNCTION ado_f(x INT) RETURNS INT DETERMINISTIC RETURN x * 2; " &
                   "CREATE PROCEDURE ado_p(IN a INT, IN b VARCHAR(20)) BEGIN SELECT a + 1 AS r, b AS s FROM DUAL WHERE a >= 0; END; " &
                   "CREATE PROCEDURE ado_p0() BEGIN SELECT 1; END; " &
                   "CREATE TRIGGER ado_trg BEFORE INSERT ON ado_t FOR EACH ROW SET NEW.qty = NEW.qty + 1")
        Return cn
    End Function

    Private Shared Sub DropObjects(cn As ADODB.Connection)
        ' The trigger is not named here; it goes when its table is dropped.
        cn.Execute("DROP VIEW IF EXISTS ado_v; DROP FUNCTION IF EXISTS ado_f; DROP PROCEDURE IF EXISTS ado_p; DROP PROCEDURE IF EXISTS ado_p0; DROP TABLE IF EXISTS ado_t")
    End Sub

    <Fact>
    Public Sub ConnectionStrings_PerServerType()
        ' BuildConnectionString gives the same form as GetConnectionStringFromParameters. The
        ' provider follows the server type: 2008 gives SQLNCLI10, 2019 SQLNCLI11 and 2005 SQLNCLI.
        Assert.Equal("Provider=SQLNCLI10;Data Source=srv;User ID=u;Password=p;Initial Catalog=base",
                     ADOTools.BuildConnectionString("srv", ADOTools.en_DataServerTypes.MSSQL2008, "u", "p", False, "base"))
        ' Integrated security leaves out the user and password.
        Assert.Equal("Provider=SQLNCLI11;Integrated Security=SSPI;Data Source=srv",
                     ADOTools.GetConnectionStringFromParameters("srv", ADOTools.en_DataServerTypes.MSSQL2019, "u", "p", True))
        Assert.Equal("Provider=SQLNCLI;Data Source=srv;User ID=u;Password=p",
                     ADOTools.GetConnectionStringFromParameters("srv", ADOTools.en_DataServerTypes.MSSQL2005, "u", "p", False))
        ' For HANA, "TEN@hana:30013" splits at @: the part before it becomes DATABASENAME and the
        ' part after it SERVERNODE.
        Assert.Equal("DRIVER={HDBODBC};UID=u;PWD=p;SERVERNODE=hana:30013;DATABASENAME=TEN",
                     ADOTools.GetConnectionStringFromParameters("TEN@hana:30013", ADOTools.en_DataServerTypes.HANADB, "u", "p", False))
        ' With no @ in the server, the database argument is written as DATABASE= instead.
        Assert.Equal("DRIVER={HDBODBC};UID=u;PWD=p;SERVERNODE=hana:30015;DATABASE=SCH",
                     ADOTools.GetConnectionStringFromParameters("hana:30015", ADOTools.en_DataServerTypes.HANADB, "u", "p", False, "SCH"))
        ' Assert.Throws expects the base Exception type exactly, not a subclass.
        Assert.Throws(Of Exception)(Function() ADOTools.GetConnectionStringFromParameters("srv", MySQL, "u", "p", False))

        Dim cn = ADOTools.CreateADOCnx(TestEnv.OdbcString)
        Assert.Equal(Db, ADOTools.GetSelect(cn, "SELECT DATABASE()"))
    End Sub

    <Fact>
    Public Sub ServerAndDatabases()
        Dim cn = Cnx()
        ' IsMultipleStatement is true with the test string and false once the ";Option=67108864"
        ' part is removed from it.
        Assert.True(ADOTools.IsMultipleStatement(cn, MySQL))
        Assert.False(ADOTools.IsMultipleStatement(ADOTools.CreateADOCnx(TestEnv.OdbcString.Replace(";Option=67108864", "")), MySQL))
        ' The server's clock must be within one minute of the local clock.
        Assert.InRange((ADOTools.GetServerDateTime(cn, MySQL) - Now).TotalMinutes, -1, 1)

        cn.Execute("DROP DATABASE IF EXISTS ado_db")
        Assert.False(ADOTools.DataBaseExists(cn, "ado_db", MySQL))
        ' The collation given is applied to the new database, as the @@collation_database check
        ' confirms.
        ADOTools.CreateDataBase(cn, "ado_db", False, "utf8mb4_bin")
        Try
            Assert.True(ADOTools.DataBaseExists(cn, "ado_db", MySQL))
            Assert.Contains("ado_db", ADOTools.GetDataBasesList(cn, MySQL))
            Assert.Contains(Db, ADOTools.GetDataBasesList(cn, MySQL))
            ' SetCurrentDataBase switches this connection, so the later unqualified queries run in
            ' ado_db.
            ADOTools.SetCurrentDataBase(cn, "ado_db", MySQL)
            Assert.Equal("ado_db", ADOTools.GetSelect(cn, "SELECT DATABASE()"))
            Assert.Equal("utf8mb4_bin", ADOTools.GetSelect(cn, "SELECT @@collation_database"))
        Finally
            cn.Execute("DROP DATABASE ado_db")
        End Try
    End Sub

    <Fact>
    Public Sub ExistenceAndColumns()
        Dim cn = CnxWithObjects()
        Try
            ' OptimizationMode is shared state. The Finally block sets it back to ModeCompatible
            ' so that other tests see the default.
            ADOTools.OptimizationMode = ADOTools.enumModes.ModeAccess
            Assert.True(ADOTools.TableExists(cn, "ado_t"))
            Assert.False(ADOTools.TableExists(cn, "ado_none"))
            ADOTools.OptimizationMode = ADOTools.enumModes.ModeCompatible
            ' In compatible mode, brackets and letter case are ignored, and a view counts as a
            ' table.
            Assert.True(ADOTools.TableExists(cn, "[ADO_T]"))
            Assert.True(ADOTools.TableExists(cn, "ado_v"))
            Assert.False(ADOTools.TableExists(cn, "ado_none"))
            Assert.True(ADOTools.TableExists(cn, Db, "ado_t", MySQL))
            Assert.False(ADOTools.TableExists(cn, "obsatix2", "ado_t", MySQL))

            Dim rs As New ADODB.Recordset
            rs.Open("SELECT id, name FROM ado_t", cn)
            ' FieldExists looks only at the recordset's own fields, ignoring case: qty is in the
            ' table but was not selected.
            Assert.True(ADOTools.FieldExists(rs, "NAME"))
            Assert.False(ADOTools.FieldExists(rs, "qty"))
            rs.Close()

            Assert.True(ADOTools.ColumnExists(cn, Db, "ado_t", "qty", MySQL))
            Assert.False(ADOTools.ColumnExists(cn, Db, "ado_t", "nope", MySQL))
            ' The ACCESS server type also finds the column through this connection.
            Assert.True(ADOTools.ColumnExists(cn, Db, "ado_t", "price", ADOTools.en_DataServerTypes.ACCESS))
            Assert.False(ADOTools.ColumnExists(cn, Db, "ado_t", "nope", ADOTools.en_DataServerTypes.ACCESS))
            Assert.True(ADOTools.ColumnIsNullable(cn, Db, "ado_t", "name", MySQL))
            Assert.False(ADOTools.ColumnIsNullable(cn, Db, "ado_t", "qty", MySQL))
            ' ColumnSize gives the declared length for varchar(20) and the precision 10 for
            ' decimal(10,2).
            Assert.Equal(20, ADOTools.ColumnSize(cn, Db, "ado_t", "name", MySQL))
            Assert.Equal(10, ADOTools.ColumnSize(cn, Db, "ado_t", "price", MySQL))

            ' A procedure without parameters is found too.
            Assert.True(ADOTools.ProcedureExists(cn, Db, "ado_p", MySQL))
            Assert.True(ADOTools.ProcedureExists(cn, Db, "ado_p0", MySQL))
            Assert.False(ADOTools.ProcedureExists(cn, Db, "ado_f", MySQL))
            Assert.True(ADOTools.FunctionExists(cn, Db, "ado_f", MySQL))
            Assert.False(ADOTools.FunctionExists(cn, Db, "ado_p", MySQL))
            Assert.True(ADOTools.ViewExists(cn, Db, "ado_v", MySQL))
            Assert.False(ADOTools.ViewExists(cn, Db, "ado_t", MySQL))
            Assert.True(ADOTools.TriggerExists(cn, Db, "ado_trg", MySQL))
            ' The trigger check is bound to the named database.
            Assert.False(ADOTools.TriggerExists(cn, "obsatix2", "ado_trg", MySQL))
        Finally
            ADOTools.OptimizationMode = ADOTools.enumModes.ModeCompatible
            DropObjects(cn)
        End Try
    End Sub

    <Fact>
    Public Sub DropAndAlter()
        Dim cn = CnxWithObjects()
        ' Each drop takes the database and the server type, and the checks below confirm all four
        ' are gone.
        ADOTools.DropProcedure(cn, Db, "ado_p", MySQL)
        ADOTools.DropFunction(cn, Db, "ado_f", MySQL)
        ADOTools.DropView(cn, Db, "ado_v", MySQL)
        ADOTools.DropTrigger(cn, Db, "ado_trg", MySQL)
        Assert.False(ADOTools.ProcedureExists(cn, Db, "ado_p", MySQL))
        Assert.False(ADOTools.FunctionExists(cn, Db, "ado_f", MySQL))
        Assert.False(ADOTools.ViewExists(cn, Db, "ado_v", MySQL))
        Assert.False(ADOTools.TriggerExists(cn, Db, "ado_trg", MySQL))

        ' AddColumn and ModifyColumn take the SQL type as raw text; the size moves from 5 to 40.
        ADOTools.AddColumn(cn, Db, "ado_t", "extra", "varchar(5)", MySQL)
        Assert.Equal(5, ADOTools.ColumnSize(cn, Db, "ado_t", "extra", MySQL))
        ADOTools.ModifyColumn(cn, Db, "ado_t", "extra", "varchar(40)", MySQL)
        Assert.Equal(40, ADOTools.ColumnSize(cn, Db, "ado_t", "extra", MySQL))

        ' RenommeChamp returns True and keeps the data, so row 2 is readable under the new name.
        Assert.True(ADOTools.RenommeChamp(cn, "ado_t", "name", "label"))
        Assert.False(ADOTools.ColumnExists(cn, Db, "ado_t", "name", MySQL))
        Assert.Equal("deux", ADOTools.GetSelect(cn, "SELECT label FROM ado_t WHERE id = 2"))

        ' A second index with the same name makes AddIndex_Access return False rather than throw.
        Assert.True(ADOTools.AddIndex_Access(cn, "ado_t", "ado_ix", "qty, label"))
        Assert.False(ADOTools.AddIndex_Access(cn, "ado_t", "ado_ix", "qty"))
        Dim cat As New ADOX.Catalog
        cat.ActiveConnection = cn
        ' The names are sorted in upper case, so ado_ix comes before PRIMARY.
        Assert.Equal({"ado_ix", "PRIMARY"}, cat.Tables("ado_t").Indexes.Select(Function(i) i.Name).OrderBy(Function(n) n.ToUpper()).ToArray())
        ' The bracketed table name is accepted, and the primary key goes as well, leaving no index
        ' at all.
        Assert.True(ADOTools.DropAllIndexes_Access(cn, "[ado_t]"))
        ' The catalog is reattached before the index list is read again after the drop.
        cat.ActiveConnection = cn
        Assert.Empty(cat.Tables("ado_t").Indexes)
        DropObjects(cn)

        ' SQL Server: a trigger of another database is dropped from inside it (db_name() made here)
        cn.Execute("DROP FUNCTION IF EXISTS db_name; CREATE FUNCTION db_name() RETURNS varchar(64) RETURN DATABASE(); DROP TABLE IF EXISTS obsatix2.ado_t2; " &
                   "CREATE TABLE obsatix2.ado_t2 (id int); CREATE TRIGGER obsatix2.ado_trg2 BEFORE INSERT ON obsatix2.ado_t2 FOR EACH ROW SET NEW.id = 1")
        ADOTools.DropTrigger(cn, "obsatix2", "ado_trg2")
        Assert.False(ADOTools.TriggerExists(cn, "obsatix2", "ado_trg2", MySQL))
        ' Dropping the trigger from inside obsatix2 leaves the connection back on its own
        ' database.
        Assert.Equal(Db, ADOTools.GetSelect(cn, "SELECT DATABASE()"))
        cn.Execute("DROP FUNCTION db_name; DROP TABLE obsatix2.ado_t2")
    End Sub

    <Fact>
    Public Sub SelectsCountsAndDataTables()
        Dim cn = CnxWithTable()
        Assert.Equal("deux", ADOTools.GetSelect(cn, "SELECT name FROM ado_t WHERE id = 2"))
        ' A query with no row gives "".
        Assert.Equal("", ADOTools.GetSelect(cn, "SELECT name FROM ado_t WHERE id = 99"))
        ' GetSelectToCollection holds the first column of every row, in query order.
        Dim col = ADOTools.GetSelectToCollection(cn, "SELECT qty FROM ado_t ORDER BY id")
        Assert.Equal({10, 20, 30}, col.Cast(Of Object).Select(Function(v) CInt(v)).ToArray())

        ' client cursor: the recordset's own count; forward-only server cursor: the count query on its Source
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT * FROM ado_t WHERE qty > 10", cn)
        ' Two rows have qty > 10 (20 and 30).
        Assert.Equal(2, ADOTools.GetRecordCount(cn, rs))
        rs.Close()
        rs.CursorLocation = ADODB.CursorLocationEnum.adUseServer
        rs.Open("SELECT * FROM ado_t WHERE qty > 10", cn, ADODB.CursorTypeEnum.adOpenForwardOnly)
        Assert.Equal(-1, rs.RecordCount)
        Assert.Equal(2, ADOTools.GetRecordCount(cn, rs))
        rs.Close()

        rs.Open("SELECT * FROM ado_t ORDER BY id", cn)
        ' FGetVal matches field names ignoring case and gives 0 for a field the recordset lacks;
        ' FGetStr gives "" for a missing field and for NULL.
        Assert.Equal(10, ADOTools.FGetVal(rs, "QTY"))
        Assert.Equal(1.5, ADOTools.FGetVal(rs, "price"))
        Assert.Equal(0, ADOTools.FGetVal(rs, "nope"))
        Assert.Equal("un", ADOTools.FGetStr(rs, "name"))
        Assert.Equal("", ADOTools.FGetStr(rs, "nope"))
        Assert.Equal(#1/2/2020 3:04:05 AM#, ADOTools.FGetDate(rs, "dt"))
        rs.MoveNext()
        ' A NULL date gives the fixed default in the assertion, while a missing field gives
        ' Nothing.
        Assert.Equal(#1/1/1900#, ADOTools.FGetDate(rs, "dt"))
        Assert.Equal(Nothing, ADOTools.FGetDate(rs, "nope"))
        rs.MoveNext()
        Assert.Equal("", ADOTools.FGetStr(rs, "name"))
        rs.Close()

        ' Column types follow the SQL types: int becomes Integer, varchar String, decimal Decimal
        ' and datetime Date; NULL stays DBNull.
        Dim dt = ADOTools.QueryToDataTable(cn, "SELECT * FROM ado_t ORDER BY id", "T")
        Assert.Equal("T", dt.TableName)
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(GetType(Integer), dt.Columns("id").DataType)
        Assert.Equal(GetType(String), dt.Columns("name").DataType)
        Assert.Equal(GetType(Decimal), dt.Columns("price").DataType)
        Assert.Equal(GetType(Date), dt.Columns("dt").DataType)
        Assert.Equal(#1/2/2020 3:04:05 AM#, dt.Rows(0)("dt"))
        Assert.True(IsDBNull(dt.Rows(2)("name")))
        Assert.Equal("deux", dt.Select("id = 2")(0)("name"))

        ' The 5-second timeout applies only to this query: the connection's CommandTimeout still
        ' reads 30 afterwards.
        dt = ADOTools.QueryToDataTableTimeout("SELECT id FROM ado_t", cn, 5)
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(30, cn.CommandTimeout)
        ' SLEEP(3) runs longer than the 1-second limit and throws; it uses a fresh connection.
        Assert.ThrowsAny(Of Exception)(Function() ADOTools.QueryToDataTableTimeout("SELECT SLEEP(3)", Cnx(), 1))

        rs.Open("SELECT name FROM ado_t WHERE id > 1 ORDER BY id", cn)
        ' RecordSetToDataTable keeps NULL as DBNull, so rows 2 and 3 give "deux" and NULL.
        dt = ADOTools.RecordSetToDataTable(rs)
        Assert.Equal({"deux", Nothing}, dt.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), Nothing, CStr(r(0)))).ToArray())
        cn.Execute("DROP TABLE ado_t")
    End Sub

    <Fact>
    Public Sub ProcedureWithReturnValue()
        Dim cn = CnxWithObjects()
        ' Arguments follow the procedure's parameter order, and the result column is matched
        ' ignoring case ("S" finds s). Passing a = 5 gives r = 6.
        Assert.Equal(6, CInt(ADOTools.ExecuteProcedureWithReturnValue(cn, "ado_p", {5, "cinq"}, "r")))
        Assert.Equal("cinq", ADOTools.ExecuteProcedureWithReturnValue(cn, "ado_p", {5, "cinq"}, "S"))
        ' With a = -1 the WHERE clause returns no row, so the result is "".
        Assert.Equal("", ADOTools.ExecuteProcedureWithReturnValue(cn, "ado_p", {-1, "rien"}, "r"))
        ' the connection still serves after the procedure's results
        Assert.Equal(3, CInt(ADOTools.GetSelect(cn, "SELECT COUNT(*) FROM ado_t")))
        DropObjects(cn)
    End Sub
End Class
