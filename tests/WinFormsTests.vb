Imports System.Drawing

Public Class WinFormsTests
    ' A shown form with a grid of two text columns A and B holding the given rows.
    Private Shared Function NewGrid(ParamArray pRows As String()()) As DataGridView
        ' The form is shown so the grid is laid out and painted as on screen; each test closes it
        ' through FindForm.Close.
        Dim f As New Form
        Dim g As New DataGridView With {.Name = "dg", .Dock = DockStyle.Fill}
        g.Columns.Add("A", "Col A")
        g.Columns.Add("B", "Col B")
        f.Controls.Add(g)
        f.Show()
        For Each r In pRows
            g.Rows.Add(r)
        Next
        Return g
    End Function

    Private Shared Function Cells(g As DataGridView) As String
        ' The new-row placeholder is skipped; rows read "A,B" joined by "|", and a Nothing cell
        ' reads as empty.
        Return String.Join("|", g.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).Select(Function(r) r.Cells(0).Value & "," & r.Cells(1).Value))
    End Function

    <Fact>
    Public Sub Duplet_TextAndComboSelection()
        ' With code "01" and value "Paris", the four types give "Paris", "01", "01 - Paris" and
        ' "Paris (01)".
        Assert.Equal("Paris|01|01 - Paris|Paris (01)", String.Join("|",
            {Duplet.enTypeString.Value, Duplet.enTypeString.Code, Duplet.enTypeString.Code_Value, Duplet.enTypeString.Value_Code}.Select(Function(t) New Duplet("01", "Paris", t).ToString)))
        Dim cb As New ComboBox
        cb.Items.Add(New Duplet("01", "Paris"))
        cb.Items.Add(New Duplet("13", "Marseille", Duplet.enTypeString.Code_Value))
        Duplet.SelectCodeInCB(cb, "13")
        Assert.Equal("13", Duplet.SelectedCodeInCB(cb))
        Assert.Equal("13 - Marseille", cb.Text)
        Duplet.SelectCodeInCB(cb, "99")
        ' An unknown code leaves nothing selected, read back as an empty string.
        Assert.Equal("", Duplet.SelectedCodeInCB(cb))
    End Sub

    <Fact>
    Public Sub Grid_DeleteReplaceNumberToTable()
        Dim g = NewGrid({"a1", "b1"}, {"a2", "b2"}, {"a3", "0,00"})
        ' Dark (text) pixels in the header of the second row, as the grid paints it.
        Dim inked = Function()
                        Dim r = g.GetRowDisplayRectangle(1, False)
                        Dim b As New Bitmap(g.Width, g.Height)
                        g.DrawToBitmap(b, New Rectangle(0, 0, b.Width, b.Height))
                        ' Counts pixels darker than brightness 0.4 inside row 1's header, one
                        ' pixel in from each edge so that borders are left out.
                        Return (From x In Enumerable.Range(1, g.RowHeadersWidth - 2), y In Enumerable.Range(r.Top + 1, r.Height - 2)
                                Where b.GetPixel(x, y).GetBrightness < 0.4).Count
                    End Function
        Assert.Equal(0, inked())
        AddHandler g.RowPostPaint, AddressOf DataGridViewTools.DrawRowNum
        ' Once DrawRowNum handles RowPostPaint, the header gains between 5 and 200 dark pixels of
        ' painted text.
        Assert.InRange(inked(), 5, 200)
        g.Rows(0).Selected = True
        g.Rows(2).Selected = True
        ' With an empty search, whole cells of the selected rows 0 and 2 become "x", the "0,00"
        ' cell included.
        DataGridViewTools.SearchAndReplace(g, DataGridViewTools.enSelectionLignes.Selectionnes, "", "", "x")
        Assert.Equal("x,x|a2,b2|x,x", Cells(g))
        ' Searching "b" inside the text of column B turns b2 into c2 and leaves the "x" cells
        ' alone.
        DataGridViewTools.SearchAndReplace(g, DataGridViewTools.enSelectionLignes.Toutes, "B", "b", "c", DataGridViewTools.enTypeRemplace.RemplaceDansTexte)
        Assert.Equal("x,x|a2,c2|x,x", Cells(g))
        ' an empty search has nothing to replace inside the text, empty cells included
        DataGridViewTools.SearchAndReplace(g, DataGridViewTools.enSelectionLignes.Toutes, "", "", "y", DataGridViewTools.enTypeRemplace.RemplaceDansTexte)
        Assert.Equal("x,x|a2,c2|x,x", Cells(g))
        ' Rows 0 and 2 are still selected, so only a2,c2 remains.
        DataGridViewTools.DeleteSelectedRows(g)
        Assert.Equal("a2,c2", Cells(g))

        DataGridViewTools.NumeroteLignes(g)
        Assert.Equal("1", g.Rows(0).HeaderCell.Value)
        Assert.Equal("2", g.Rows(1).HeaderCell.Value)

        g.Columns("B").Visible = False
        ' True keeps only visible columns, so hidden B is dropped; the name comes from the
        ' column's Name and the caption from its header text.
        Dim dt = DataGridViewTools.DGVToDataTable(g, True)
        Assert.Equal("A", dt.Columns.Cast(Of DataColumn).Single.ColumnName)
        Assert.Equal("Col A", dt.Columns(0).Caption)
        Assert.Equal(2, dt.Rows.Count) ' the new-row placeholder comes along
        Assert.Equal("a2", dt.Rows(0)(0))
        ' A typed column: the placeholder's empty cell comes as DBNull.
        g.Columns.Add(New DataGridViewTextBoxColumn With {.Name = "Qte", .ValueType = GetType(Integer)})
        g.Rows(0).Cells("Qte").Value = 3
        Assert.Equal({3, DBNull.Value}, DataGridViewTools.DGVToDataTable(g).Rows.Cast(Of DataRow).Select(Function(r) r("Qte")))

        DataGridViewTools.DeleteAllRow(g)
        Assert.Equal("", Cells(g))
        g.FindForm.Close()
    End Sub

    <Fact>
    Public Sub RowTools_IsEmpty()
        Dim g = NewGrid({"0,00", ""}, {"", Nothing}, {"0", "1"})
        ' Row 0 holds "0,00" and "": not empty by default, but counted empty when the second
        ' argument is True.
        Assert.False(DataGridViewTools.RowTools.IsEmpty(g.Rows(0)))
        Assert.True(DataGridViewTools.RowTools.IsEmpty(g.Rows(0), True))
        Assert.True(DataGridViewTools.RowTools.IsEmpty(g.Rows(1)))
        ' The "1" keeps row 2 from being empty even with True.
        Assert.False(DataGridViewTools.RowTools.IsEmpty(g.Rows(2), True))
        g.FindForm.Close()
    End Sub

    ' Runs pAction on the next modal form that opens (a dialog the code under test shows), until
    ' the returned timer is disposed.
    Friend Shared Function OnNextDialog(pAction As Action(Of Form)) As Timer
        ' A WinForms timer ticks on the UI thread, and the modal dialog's own message loop keeps
        ' it ticking while the code under test waits.
        Dim tm As New Timer With {.Interval = 100}
        AddHandler tm.Tick, Sub()
                                For Each f As Form In Application.OpenForms
                                    If f.Modal Then
                                        ' Stopped before pAction, so the action runs once and is
                                        ' not re-entered while the dialog closes.
                                        tm.Stop()
                                        pAction(f)
                                        Exit For
                                    End If
                                Next
                            End Sub
        tm.Start()
        ' Disposing the timer, as the Using blocks do, stops any further search.
        Return tm
    End Function

    <Fact>
    Public Sub Clipboard_CopyThenPaste()
        Dim g = NewGrid({"a1", "b1"}, {"a2", "b2"}, {"a3", "b3"})
        g.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        g.ClearSelection()
        g.Rows(0).Selected = True
        g.Rows(1).Selected = True
        DataGridViewTools.ClipBoardTools.CopySelectedRows(g)
        Assert.True(DataGridViewTools.ClipBoardTools.ClipBoardContainsRow())
        g.ClearSelection()
        g.Rows(2).Selected = True
        Using OnNextDialog(Sub(f) f.Close())
            ' Any modal form this paste shows is closed by the timer; the two copied rows land
            ' before a3.
            DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
        End Using
        Assert.Equal("a1,b1|a2,b2|a1,b1|a2,b2|a3,b3", Cells(g))

        g.ClearSelection()
        g.Rows(4).Selected = True
        ' Cutting the selected row a3 removes it from the grid and leaves it on the clipboard for
        ' the paste below.
        DataGridViewTools.ClipBoardTools.CutSelectedRows(g)
        Assert.Equal("a1,b1|a2,b2|a1,b1|a2,b2", Cells(g))
        g.ClearSelection()
        g.Rows(0).Selected = True
        ' No dialog handler is set, and a modal form here would block the test, so this paste is
        ' expected to show none.
        DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
        Assert.Equal("a3,b3|a1,b1|a2,b2|a1,b1|a2,b2", Cells(g))
        g.FindForm.Close()
    End Sub

    <Fact>
    Public Sub Clipboard_PasteValueCombosCallbacksBadLine()
        Dim g = NewGrid({"a1", "b1"})
        g.SelectionMode = DataGridViewSelectionMode.CellSelect
        g.CurrentCell = g.Rows(0).Cells(1)
        Clipboard.Clear()
        ' A cleared clipboard and plain text without tabs are not taken as rows.
        Assert.False(DataGridViewTools.ClipBoardTools.ClipBoardContainsRow())
        Clipboard.SetText("v")
        Assert.False(DataGridViewTools.ClipBoardTools.ClipBoardContainsRow())
        ' Plain text goes into the current cell (row 0, column B) instead of inserting rows.
        DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g)
        Assert.Equal("a1,v", Cells(g))

        Dim plain As New DataGridViewComboBoxColumn With {.Name = "P"}
        plain.Items.AddRange("x", "y")
        Dim ref As New DataTable
        ref.Columns.Add("code") : ref.Columns.Add("lib") : ref.Columns.Add("c3") : ref.Columns.Add("c4")
        ref.Rows.Add("01", "Paris", "", "") : ref.Rows.Add("13", "Marseille", "", "")
        Dim byView As New DataGridViewComboBoxColumn With {.Name = "V", .DataSource = ref, .ValueMember = "code", .DisplayMember = "lib"}
        g.Columns.AddRange(plain, byView)
        g.Columns.Add("H", "H")
        ' H is hidden: clipboard fields never reach it, only the callback that sets it to "d".
        g.Columns("H").Visible = False
        g.CurrentCell = g.Rows(0).Cells(0)
        Dim seen As New List(Of String)
        ' Columns now run A, B, P, V, H. Each line starts with a field that no cell gets (A
        ' receives n1, not 1); the third line is too short and is expected to be rejected.
        Clipboard.SetText("1" & vbTab & "n1" & vbTab & "m" & vbTab & "y" & vbTab & "Marseille" & vbCrLf &
                          "2" & vbTab & "n2" & vbTab & "m" & vbTab & "z" & vbTab & "01" & vbCrLf & "3" & vbTab & "bad")
        Using OnNextDialog(Sub(f) f.Close())
            ' The callback that sets H runs before the one that records each row, as the recorded
            ' "/d" shows; the rejected line reaches neither.
            DataGridViewTools.ClipBoardTools.InsertBeforeSelectedRow(g,
                Sub(r) seen.Add(r.Cells("A").Value & "/" & r.Cells("H").Value),, Sub(r) r.Cells("H").Value = "d")
        End Using
        Assert.Equal({"n1/d", "n2/d"}, seen)
        Assert.Equal("y", g.Rows(0).Cells("P").Value)
        ' "Marseille" matches V's display member and is stored as its code 13; "01" on the next
        ' row is kept as a code.
        Assert.Equal("13", g.Rows(0).Cells("V").Value)
        ' "z" is not among P's items, so P stays empty.
        Assert.Null(g.Rows(1).Cells("P").Value)
        Assert.Equal("01", g.Rows(1).Cells("V").Value)
        ' Pasted rows go above the current row, pushing a1 down to row 2.
        Assert.Equal("a1", g.Rows(2).Cells("A").Value)
        g.FindForm.Close()
    End Sub
    <Fact>
    Public Sub ServerTypes_ComboAndParse()
        Dim cb As New ComboBox
        ADOTools.CBLoadServerType(cb)
        ' Eleven names are listed, MSSQL first and ACCESS last, each parsing back to the enum
        ' member of the same name.
        Assert.Equal(11, cb.Items.Count)
        Assert.Equal("MSSQL", cb.Items(0))
        Assert.Equal("ACCESS", cb.Items(10))
        For Each it As String In cb.Items
            Assert.Equal(it, ADOTools.Str2ServerType(it).ToString)
        Next
        Assert.Equal(ADOTools.en_DataServerTypes.MySQL, ADOTools.Str2ServerType("MySQL"))
        ' An unknown name is expected to throw ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() ADOTools.Str2ServerType("Oracle"))
    End Sub
    <Fact>
    Public Sub CBLoadFromQuery_ItemsDupletsKeepValue()
        ' Needs the MariaDB server named by OBSATIX_ODBC; the table is dropped and rebuilt so each
        ' run starts from these two rows.
        Dim cn = ADOTools.CreateADOCnx(TestEnv.OdbcString)
        cn.Execute("DROP TABLE IF EXISTS ui_cb; CREATE TABLE ui_cb (code varchar(5), nom varchar(20)); INSERT INTO ui_cb VALUES ('01', 'Paris'), ('13', 'Marseille')")
        Dim cb As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        ADOTools.CBLoadFromQuery(cb, cn, "SELECT nom FROM ui_cb ORDER BY code")
        cb.SelectedIndex = 1
        ' True as fourth argument keeps the selected text across the reload: ordered by name,
        ' Marseille moves from index 1 to index 0.
        ADOTools.CBLoadFromQuery(cb, cn, "SELECT nom FROM ui_cb ORDER BY nom", True)
        Assert.Equal({"Marseille", "Paris"}, cb.Items.Cast(Of String))
        Assert.Equal(0, cb.SelectedIndex)
        ' Without it, the reload leaves nothing selected.
        ADOTools.CBLoadFromQuery(cb, cn, "SELECT nom FROM ui_cb ORDER BY code")
        Assert.Equal(-1, cb.SelectedIndex)

        ADOTools.CBLoadFromQuery(cb, cn, "SELECT code, nom FROM ui_cb ORDER BY code", pUseDuplet:=True)
        ' These arguments append to the current items instead of replacing them, as Duplets, each
        ' shown by its value.
        ADOTools.CBLoadFromQuery(cb, cn, "SELECT '75', 'Paris 2'", False, True, True)
        Assert.Equal("Paris|Marseille|Paris 2", String.Join("|", cb.Items.Cast(Of Duplet)))
        Duplet.SelectCodeInCB(cb, "13")
        Assert.Equal("Marseille", cb.Text)
        ' With Duplets the kept selection follows the code, so 13 stays selected after reordering.
        ADOTools.CBLoadFromQuery(cb, cn, "SELECT code, nom FROM ui_cb ORDER BY nom", True, False, True)
        Assert.Equal("13", Duplet.SelectedCodeInCB(cb))
        cn.Execute("DROP TABLE ui_cb")
    End Sub
End Class
