''' <summary>
''' Drives the message box, the SQL result window and the table comparison through their real forms
''' against ODBC databases. A dialog that blocks its caller is handled by registering a callback
''' with WinFormsTests.OnNextDialog before the blocking call. The callback then reads the dialog and
''' closes it while ShowMsg or the modal ShowSQLResult waits, and the Using block limits that hook
''' to the one call. The non-modal result window is shown over a parent form that is opened first
''' and closed after the checks. Each test creates its own tables and drops them at its end.
''' </summary>
Public Class FormsTests
    <Fact>
    Public Sub ShowMsg_ReturnsPressedButton()
        Dim seen As String = Nothing
        Using WinFormsTests.OnNextDialog(
            Sub(f)
                ' Joins the title, the message and the captions of just the visible buttons. Three
                ' captions are passed with a count of 2, and the assertion below expects only
                ' "Oui,Non", so the third button stays hidden.
                seen = f.Text & "|" & f.Controls.Find("lMessage", True)(0).Text & "|" &
                    String.Join(",", From b In {"bButton1", "bButton2", "bButton3"} Select c = f.Controls.Find(b, True)(0) Where c.Visible Select c.Text)
                ' ShowMsg returns the 1-based number of the pressed button, so clicking bButton2
                ' makes it return 2.
                DirectCast(f.Controls.Find("bButton2", True)(0), Button).PerformClick()
            End Sub)
            Assert.Equal(2, frmMessageBoxOO.ShowMsg("Type inconnu", 2, "Oui", "Non", "Annuler", Nothing, frmMessageBoxOO.en_TypeMsg.avertissement))
        End Using
        Assert.Equal("Avertissement|Type inconnu|Oui,Non", seen)
    End Sub
    <Fact>
    Public Sub ShowSQLResult_GridOfQueryUnderHeader()
        Dim cn = ADOTools.CreateADOCnx(TestEnv.OdbcString)
        cn.Execute("DROP TABLE IF EXISTS ui_res; CREATE TABLE ui_res (id int, nom varchar(20)); INSERT INTO ui_res VALUES (1, 'un'), (2, 'deux')")
        Dim parent As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Drawing.Point(50, 40), .Size = New Drawing.Size(900, 700)}
        parent.Show()
        ADOTools.ShowSQLResult(cn, "SELECT id, nom FROM ui_res ORDER BY id", "Mes lignes", True, parent, False)
        Dim f = Application.OpenForms.OfType(Of frmADOSQLResult).Single
        Dim g = DirectCast(f.Controls.Find("dgResult", True)(0), DataGridView)
        Assert.Equal("Mes lignes", f.Text)
        Assert.Equal("1,un|2,deux", String.Join("|", g.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value & "," & r.Cells(1).Value)))
        Assert.True(g.ReadOnly)
        ' The window is centred on the parent by integer division. For example, a 500-wide window
        ' lands at x = 50 + (900 - 500) \ 2 = 250.
        Assert.Equal(New Drawing.Point(50 + (900 - f.Width) \ 2, 40 + (700 - f.Height) \ 2), f.Location)
        f.Close()
        parent.Close()

        Dim seen As String = Nothing
        Using WinFormsTests.OnNextDialog(Sub(d)
                                             seen = d.Text
                                             d.Close()
                                         End Sub)
            ' The call blocks until the dialog closes, so only the hook can read its title and
            ' close it.
            ADOTools.ShowSQLResult(cn, "SELECT 1", "Modale")
        End Using
        Assert.Equal("Modale", seen)
        cn.Execute("DROP TABLE ui_res")
    End Sub

    <Fact>
    Public Sub DiffTables_ValueMissingAndExtraRows()
        Dim cn1 = ADOTools.CreateADOCnx(TestEnv.OdbcString)
        Dim cn2 = ADOTools.CreateADOCnx(TestEnv.OdbcString2)
        For Each cn In {cn1, cn2}
            cn.Execute("DROP TABLE IF EXISTS ui_diff; CREATE TABLE ui_diff (id int PRIMARY KEY, nom varchar(20), qty int); INSERT INTO ui_diff VALUES (1, 'un', 10), (2, 'deux', 20), (3, 'trois', NULL)")
        Next
        Dim q1 = "SELECT d.id, d.nom, d.qty FROM ui_diff d"
        Dim q2 = "SELECT d.id, d.nom, d.qty FROM ui_diff d WHERE d.id < 10"
        ' The filter id < 10 keeps all three rows, so with identical data on both sides the result
        ' is an empty string.
        Assert.Equal("", ADOTools.DiffTables(cn1, cn2, q1, q2, "id", "d.id", "nom"))

        ' This sets up a changed qty, a row deleted on side 2 and two added rows. Id 11 fails q2's
        ' filter and is not reported. Each reported line names the row by its nom value and ends
        ' with vbNewLine.
        cn2.Execute("UPDATE ui_diff SET qty = 25 WHERE id = 2; DELETE FROM ui_diff WHERE id = 3; INSERT INTO ui_diff VALUES (4, 'quatre', 40), (11, 'onze', 1)")
        Assert.Equal("deux : qty = 20 / 25" & vbNewLine & "trois : absent de la requête 2" & vbNewLine & "quatre : absent de la requête 1" & vbNewLine,
                     ADOTools.DiffTables(cn1, cn2, q1, q2, "id", "d.id", "nom"))
        cn1.Execute("DROP TABLE ui_diff")
        cn2.Execute("DROP TABLE ui_diff")
    End Sub
End Class
