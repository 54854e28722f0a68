Imports System.Data.Odbc
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>The rules of Objets that the SQL builders, the scheduler and ADONET_SQLRecordset rest on.</summary>
Public Class ObjetsTests
    ''' <summary>
    ''' This registry application name is used for both stores, and the Finally block removes it
    ''' from each hive.
    ''' </summary>
    Private Const App As String = "ObsaTixTestObjets"

    <Fact>
    Public Sub SqlLiterals_QuoteAndNumbers_RunOnMariaDB()
        ' The literals as DataTableToDB builds them for an INSERT: text, "1,5", "-3", a small
        ' Double's text and an empty cell.
        Dim sql As String = "SELECT '" & Objets.StrClean("l'été ''x''", False) & "', " & Objets.ValClean("1,5", False, True, True) & ", " &
            Objets.ValClean(" -3 ", False, True, True) & ", " & Objets.ValClean((0.00001).ToString(), False, True, True) & ", " &
            Objets.ValClean("", False, True, True)
        ' Each quote is doubled, the comma decimal "1,5" becomes 1.5 and the spaces around -3 are
        ' trimmed. The exponent text of a small Double passes through, and an empty cell becomes
        ' NULL.
        Assert.Equal("SELECT 'l''été ''''x''''', 1.5, -3, 1E-05, NULL", sql)
        ' Running the statement on the server checks that the literals are valid SQL, not just the
        ' expected text.
        Using cn = TestEnv.OpenOdbc(), cmd As New OdbcCommand(sql, cn), r = cmd.ExecuteReader()
            Assert.True(r.Read())
            Assert.Equal("l'été ''x''", r.GetString(0))
            Assert.Equal(1.5, Convert.ToDouble(r(1)))
            Assert.Equal(-3.0, Convert.ToDouble(r(2)))
            Assert.Equal(0.00001, Convert.ToDouble(r(3)))
            Assert.True(r.IsDBNull(4))
        End Using
    End Sub

    ''' <summary>
    ''' The writer is disposed before ToArray so that its buffer is flushed, and ToArray still works
    ''' on the closed MemoryStream. StreamWriter's default UTF-8 writes no byte-order mark, and the
    ''' newline after the last row leaves an empty last element.
    ''' </summary>
    Private Shared Function Csv(pTable As DataTable, pHeader As Boolean, pContainer As Boolean) As String()
        Using ms As New MemoryStream()
            Using w As New StreamWriter(ms)
                Objets.WriteDataTableInFile(pTable, w, ";", pHeader, pContainer)
            End Using
            Return Encoding.UTF8.GetString(ms.ToArray()).Split({Environment.NewLine}, StringSplitOptions.None)
        End Using
    End Function

    <Fact>
    Public Sub WriteDataTableInFile_HeaderAndStringContainers()
        Dim t As New DataTable
        t.Columns.Add("Nom", GetType(String))
        t.Columns.Add("Qte", GetType(Integer))
        t.Rows.Add("dit ""oui""", 2)
        t.Rows.Add(DBNull.Value, 3)
        ' With containers on, string cells are wrapped in double quotes with inner quotes doubled.
        ' A DBNull cell is written as nothing, and the integer cells are not wrapped.
        Assert.Equal({"Nom;Qte", """dit """"oui"""""";2", ";3", ""}, Csv(t, True, True))
        ' Without containers, the text goes out raw with its quotes unchanged.
        Assert.Equal({"dit ""oui"";2", ";3", ""}, Csv(t, False, False))
    End Sub

    <Fact>
    Public Sub LocalAndGlobalSettings_ReadBack_DefaultWhenMissing()
        Try
            Objets.LocalSaveSetting(App, "S", "K", "local value")
            Objets.GlobalSaveSetting(App, "S", "K", "global value", Nothing)
            Assert.Equal("local value", Objets.LocalGetSetting(App, "S", "K", "def"))
            Assert.Equal("global value", Objets.GlobalGetSetting(App, "S", "K", "def", Nothing))
            ' The machine-wide store is the LocalMachine hive.
            Assert.Equal("global value", Registry.LocalMachine.OpenSubKey("Software\" & App & "\S").GetValue("K"))
            ' A missing value or a missing section gives back the default instead of failing.
            Assert.Equal("def", Objets.LocalGetSetting(App, "S", "Missing", "def"))
            Assert.Equal("def", Objets.GlobalGetSetting(App, "S", "Missing", "def", Nothing))
            Assert.Equal("def", Objets.GlobalGetSetting(App, "NoSection", "K", "def", Nothing))
        Finally
            DeleteSetting(App)
            ' The False argument keeps the deletion from throwing when the key does not exist.
            Registry.LocalMachine.DeleteSubKeyTree("Software\" & App, False)
        End Try
    End Sub

    ''' <summary>Encrypts as StrDecrypt's doc comment says: AES-CBC, key SHA-256 of K, IV first, Base64.</summary>
    Private Shared Function Encrypt(pText As String, pKey As String) As String
        Using aes As Aes = Aes.Create(), sha As SHA256 = SHA256.Create()
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(pKey))
            ' A fixed IV of bytes 1 to 16 makes the cipher repeatable. The IV is written ahead of
            ' the cipher so the decrypter can take it from the first 16 bytes.
            aes.IV = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
            Dim plain As Byte() = Encoding.UTF8.GetBytes(pText)
            Return Convert.ToBase64String(aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)).ToArray())
        End Using
    End Function

    <Fact>
    Public Sub StrDecrypt_SameCipherAndKey_UndecipherableGivesEmpty()
        Dim secret As String = Encrypt("Données client n°42", "clé K")
        Assert.Equal("Données client n°42", Objets.StrDecrypt(secret, "clé K", False))
        ' Another key, a value not in Base64, an empty cell: "" (or the value itself on request).
        Assert.Equal("", Objets.StrDecrypt(secret, "autre clé", False))
        Assert.Equal("", Objets.StrDecrypt("en clair", "clé K", False))
        Assert.Equal("", Objets.StrDecrypt("", "clé K", False))
        ' With the last argument True, text that cannot be deciphered is returned unchanged.
        Assert.Equal("en clair", Objets.StrDecrypt("en clair", "clé K", True))

        ' ADONET_SQLRecordset with K reads the cipher through SqlClient, from a TDS peer.
        Dim peer As New TdsPeer("v", secret)
        Using cn As New SqlClient.SqlConnection(peer.ConnectionString)
            cn.Open()
            Dim rs As New ADONET_SQLRecordset With {.K = "clé K"}
            Assert.True(rs.Open(cn, "SELECT v FROM t"))
            Assert.Equal("Données client n°42", rs("v"))
            rs.MoveNext()
            Assert.True(rs.EOF)
            rs.Close()
        End Using
        ' The only batch sent is the query text unchanged, so the decryption happens after the
        ' rows are read.
        Assert.Equal({"SELECT v FROM t"}, peer.Batches)
    End Sub
End Class
