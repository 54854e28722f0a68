Imports System.Drawing
Imports System.Windows.Forms

Public Class DataGridViewTools
    ''' <summary>
    ''' Supprimme les lignes selectionnées
    ''' </summary>
    Public Shared Sub DeleteSelectedRows(ByVal pDataGridView As DataGridView)
        For Each DataGridRow As DataGridViewRow In pDataGridView.SelectedRows
            ' The new-row placeholder cannot be removed from Rows, so it is skipped.
            If Not DataGridRow.IsNewRow Then
                pDataGridView.Rows.Remove(DataGridRow)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Supprimme toutes les lignes
    ''' </summary>
    ''' <param name="pDataGridView">Grille</param>
    Public Shared Sub DeleteAllRow(ByVal pDataGridView As DataGridView, Optional ByVal pNoFail As Boolean = False)
        pDataGridView.Rows.Clear()
    End Sub

    Public Enum enSelectionLignes
        Toutes
        Selectionnes
    End Enum

    Public Enum enTypeRemplace
        RemplaceDansTexte
        RemplaceContenuCelluleEntier
    End Enum

    ''' <summary>
    ''' Recherche/Remplace dans un DataGridView
    ''' </summary>
    ''' <param name="pDG">DataGridView</param>
    ''' <param name="pSelectionLignes">Selection de toutes les lignes ou les sélectionnées</param>
    ''' <param name="pSelectionColonne">Nom de la colonne souhaité</param>
    ''' <param name="pRecherche">Valeur recherchée</param>
    ''' <param name="pRemplace">Valeur de remplacement</param>
    ''' <param name="pMethodeRemplace">Méthode de remplacement : Remplace de le texte de la valeur recherchée ou remplace tout le contenu de la cellule par la valeur de remplacement</param>
    Public Shared Sub SearchAndReplace(pDG As DataGridView, pSelectionLignes As enSelectionLignes, pSelectionColonne As String, pRecherche As String, pRemplace As String, Optional pMethodeRemplace As enTypeRemplace = enTypeRemplace.RemplaceContenuCelluleEntier)
        ' Typed as IEnumerable so either Rows or SelectedRows can feed the same loop.
        Dim SelectionLignes As Collections.IEnumerable

        If pSelectionLignes = enSelectionLignes.Toutes Then
            SelectionLignes = pDG.Rows
        Else
            SelectionLignes = pDG.SelectedRows
        End If

        For Each row As DataGridViewRow In SelectionLignes
            For Each cell As DataGridViewCell In row.Cells
                ' An empty column name applies the replace to every column.
                If pSelectionColonne = "" OrElse cell.OwningColumn.Name = pSelectionColonne Then
                    ' The IndexOf test is case-sensitive. An empty search string matches every
                    ' cell, including cells with no value; inside the text it has nothing to
                    ' replace.
                    If pRecherche = "" OrElse (cell.Value IsNot Nothing AndAlso cell.Value.ToString.IndexOf(pRecherche) >= 0) Then
                        If pMethodeRemplace = enTypeRemplace.RemplaceContenuCelluleEntier Then
                            ' The replacement is written as a String whatever the column's
                            ' value type is.
                            cell.Value = pRemplace
                        ElseIf pRecherche <> "" Then
                            cell.Value = cell.Value.ToString.Replace(pRecherche, pRemplace)
                        End If
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Numerote les lignes de la grille
    ''' </summary>
    ''' <param name="pDG">Grille</param>
    Public Shared Sub NumeroteLignes(ByVal pDG As DataGridView)
        For indexLigne As Integer = 0 To pDG.RowCount - 1
            ' These header values are stored per row, so they go stale after rows are
            ' inserted, removed or sorted and must be renumbered.
            pDG.Rows(indexLigne).HeaderCell.Value = (indexLigne + 1).ToString
        Next
    End Sub

    ''' <summary>
    ''' RowPostPaint handler that draws the row index plus one over the row header on every
    ''' paint. It always follows the current order, unlike NumeroteLignes.
    ''' </summary>
    Shared Sub DrawRowNum(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        Dim dgv = DirectCast(sender, DataGridView)
        Dim num = (e.RowIndex + 1).ToString()
        ' Static, so one StringFormat is created once and shared by every grid using this
        ' handler.
        Static sf As StringFormat

        If sf Is Nothing Then
            sf = New StringFormat()
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
        End If

        Dim r As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, dgv.RowHeadersWidth, e.RowBounds.Height)
        e.Graphics.DrawString(num, dgv.Font, SystemBrushes.ControlText, r, sf)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the grid has no columns, when no column is usable, or on any
    ''' exception.
    ''' </summary>
    Public Shared Function DGVToDataTable(ByRef pDGV As DataGridView, Optional pIgnoreHideColumns As Boolean = False) As DataTable
        Try
            If pDGV.ColumnCount = 0 Then
                Return Nothing
            End If

            Dim dt As New DataTable(pDGV.Name)
            For Each dgvc As DataGridViewColumn In pDGV.Columns
                If pIgnoreHideColumns AndAlso dgvc.Visible = False Then
                    Continue For
                End If
                ' Unnamed columns are skipped because each table column is filled by name.
                If dgvc.Name = String.Empty Then
                    Continue For
                End If
                If dgvc.ValueType Is Nothing Then
                    ' Columns with no ValueType become String columns.
                    dt.Columns.Add(dgvc.Name, GetType(String))
                Else
                    dt.Columns.Add(dgvc.Name, dgvc.ValueType)
                End If
                dt.Columns(dgvc.Name).Caption = dgvc.HeaderText
            Next
            If dt.Columns.Count = 0 Then
                Return Nothing
            End If
            ' Rows includes the new-row placeholder when the grid shows one, so it is copied
            ' too.
            For Each dgvr As DataGridViewRow In pDGV.Rows
                Dim nR As DataRow = dt.NewRow
                For Each c As DataColumn In dt.Columns
                    nR.Item(c.ColumnName) = If(dgvr.Cells.Item(c.ColumnName).Value, DBNull.Value)
                Next
                dt.Rows.Add(nR)
            Next
            Return dt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Class RowTools

        ''' <summary>
        ''' Concatenates cell text and stops once anything other than commas, periods or zeros
        ''' has been seen. With pIgnoreVal0, "0,00" counts as empty; without it, that row is not
        ''' empty.
        ''' </summary>
        Public Shared Function IsEmpty(pRow As DataGridViewRow, Optional pIgnoreVal0 As Boolean = False)
            Dim All As String = ""
            Dim i As Integer = 0
            While i < pRow.Cells.Count AndAlso
                    All.Replace(",", "").Replace(".", "").Replace("0", "") = ""
                All = All & ObsaTix.Objets.GetStr(pRow.Cells(i).Value, False)
                i += 1
            End While
            If pIgnoreVal0 Then
                All = All.Replace(",", "").Replace(".", "").Replace("0", "")
            End If

            Return (All.Trim = "")
        End Function
    End Class

    Public Class ClipBoardTools
        ''' <summary>
        ''' Copie les cellules sélectionnées dans le presse papier
        ''' </summary>
        ''' <param name="pDataGridView">DataGridView</param>
        Public Shared Sub CopySelectedRows(ByVal pDataGridView As DataGridView)
            Clipboard.SetDataObject(pDataGridView.GetClipboardContent)
        End Sub

        ''' <summary>
        ''' Coupe lignes sélectionnées
        ''' </summary>
        Public Shared Sub CutSelectedRows(ByVal pDataGridView As DataGridView)
            ' Copy runs before delete so the clipboard holds the rows that get removed.
            CopySelectedRows(pDataGridView)
            DeleteSelectedRows(pDataGridView)
        End Sub

        Public Shared Function ClipBoardContainsRow() As Boolean
            Dim iData As IDataObject
            iData = Clipboard.GetDataObject
            ' Csv is one of the formats GetClipboardContent puts on the clipboard. Mono gives
            ' Nothing for an empty clipboard.
            If iData Is Nothing Then Return False
            Return (iData.GetDataPresent("Csv"))
        End Function
        Public Delegate Sub dlgCallEventModifiedRow(ByVal pRow As DataGridViewRow)

        Public Delegate Sub dlgCallEventDefaultValueNeeded(ByVal pRow As DataGridViewRow)

        ''' <summary>
        ''' Pastes clipboard lines as new rows, inserted at the smallest selected row index.
        ''' </summary>
        Public Shared Sub InsertBeforeSelectedRow(ByVal pDataGridView As DataGridView, Optional ByVal CallEventModifiedRow As dlgCallEventModifiedRow = Nothing, Optional ByVal pRefreshEveryNbLines As Integer = 1, Optional ByVal CallEventEventDefaultValueNeeded As dlgCallEventDefaultValueNeeded = Nothing)

            Dim iData As IDataObject
            Dim ClipBoardData As String
            Dim ClipBoardLines As String()

            'on récupère dans la presse papier
            iData = Clipboard.GetDataObject
            ClipBoardData = iData.GetData(DataFormats.Text)

            'on declare le delimiteur de lignes
            ' Mono's DataGridView.GetClipboardContent ends its text rows with vbLf alone.
            ClipBoardLines = ClipBoardData.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            Dim dgRowIndex As Integer = -1

            'on cherche l'index le plus petit celui de la ligne sélectionnés
            For dgCellIndex As Integer = 0 To pDataGridView.SelectedCells.Count - 1
                If dgRowIndex < 0 OrElse pDataGridView.SelectedCells(dgCellIndex).RowIndex < dgRowIndex Then
                    dgRowIndex = pDataGridView.SelectedCells(dgCellIndex).RowIndex
                    If dgRowIndex = 0 Then
                        Exit For
                    End If
                End If
            Next

            Dim idLigneItere = 0
            ' Text without a tab is treated as a single value and goes into the current cell.
            If Not ClipBoardData.Contains(vbTab) Then
                'Si pas de tabulation => c'est pas du gros du CSV on remplace la cellule active par le contenu du presse papier
                pDataGridView.CurrentCell.Value = ClipBoardData
            Else
                pDataGridView.SuspendLayout()
                Call WinFormsTools.SuspendDrawing(pDataGridView)
                For Each Ligne In ClipBoardLines
                    ' Everything up to the first tab is dropped, because each line is expected
                    ' to start with a row-header field, e.g. "1\tA\tB" gives {A, B}.
                    Dim ClipBoardColumns As String() = Ligne.Substring(Ligne.IndexOf(vbTab) + 1).Split(New String() {vbTab}, StringSplitOptions.None)
                    ' The field count must equal the visible column count. The first mismatch
                    ' stops the paste, and rows already inserted stay.
                    ' The visible columns are counted by hand: Mono's Columns.GetColumnCount answers 0.
                    If (ClipBoardColumns.Length <> pDataGridView.Columns.Cast(Of DataGridViewColumn).Count(Function(col) col.Visible)) Then
                        MsgBox("Impossible de coller les données du presse papier. Nombre de colones incorrectes", MsgBoxStyle.Exclamation, "Coller")
                        Exit For
                    End If
                    ' The insert pushes the existing row down. The index then advances, so
                    ' pasted lines keep their clipboard order.
                    pDataGridView.Rows.Insert(dgRowIndex, 1)
                    If CallEventEventDefaultValueNeeded IsNot Nothing Then
                        ' Defaults are applied before the clipboard values, so pasted values
                        ' overwrite them.
                        CallEventEventDefaultValueNeeded(pDataGridView.Rows(dgRowIndex))
                    End If
                    Dim i = 0
                    ' i advances only on visible cells, so fields map onto visible columns in
                    ' column index order.
                    For Each c As DataGridViewCell In pDataGridView.Rows(dgRowIndex).Cells
                        'Protection si les colonnes du clipboard dépasse
                        If i < ClipBoardColumns.Length Then
                            If c.Visible Then
                                If c.OwningColumn.CellType Is GetType(DataGridViewComboBoxCell) Then
                                    Dim cc As DataGridViewComboBoxCell = CType(c, DataGridViewComboBoxCell)
                                    Dim icItemsCount As Integer = cc.Items.Count
                                    Dim indexComboBoxItem As Integer = 0
                                    Dim ClipBoardValue As String = ClipBoardColumns(i)

                                    'cas pour les combo issues direct d'une vue SQL
                                    If icItemsCount > 0 AndAlso cc.Items(0).GetType Is GetType(DataRowView) Then
                                        'On itere jusqu'a trouver la valeur du Combo seulement en 0, 1, 2 & 3
                                        'Bidouille quand on a un code+lib on considere les 4 premieres colonnes
                                        While (indexComboBoxItem < icItemsCount AndAlso
                                            (CType(cc.Items(indexComboBoxItem), DataRowView)(0).ToString <> ClipBoardValue _
                                            AndAlso CType(cc.Items(indexComboBoxItem), DataRowView)(1).ToString <> ClipBoardValue _
                                            AndAlso CType(cc.Items(indexComboBoxItem), DataRowView)(2).ToString <> ClipBoardValue _
                                            AndAlso CType(cc.Items(indexComboBoxItem), DataRowView)(3).ToString <> ClipBoardValue))
                                            indexComboBoxItem += 1
                                        End While
                                        ' When nothing matches, the combo cell keeps its
                                        ' value.
                                        If (indexComboBoxItem < icItemsCount) Then
                                            'Comme à la construction le DGV ramene que le milieu donc pas le code
                                            cc.Value = CType(cc.Items(indexComboBoxItem), DataRowView)(0).ToString
                                        End If
                                    Else
                                        'On itere jusqu'a trouver la valeur du Combo
                                        While (indexComboBoxItem < icItemsCount _
                                               AndAlso cc.Items(indexComboBoxItem).ToString <> ClipBoardValue)
                                            indexComboBoxItem += 1
                                        End While
                                        If (indexComboBoxItem < icItemsCount) Then
                                            cc.Value = cc.Items(indexComboBoxItem)
                                        End If
                                    End If
                                Else
                                    c.Value = ClipBoardColumns(i)
                                End If
                                i = i + 1
                            End If
                        End If
                    Next

                    If CallEventModifiedRow IsNot Nothing Then
                        CallEventModifiedRow(pDataGridView.Rows(dgRowIndex))
                    End If

                    dgRowIndex = dgRowIndex + 1
                    idLigneItere = idLigneItere + 1
                    ' Repaints every pRefreshEveryNbLines lines. The value must be at least 1,
                    ' since 0 makes Mod throw.
                    If idLigneItere Mod pRefreshEveryNbLines = 0 Then
                        WinFormsTools.ResumeDrawing(pDataGridView)
                        Call WinFormsTools.SuspendDrawing(pDataGridView)
                    End If
                Next
                WinFormsTools.ResumeDrawing(pDataGridView)
                pDataGridView.ResumeLayout()
            End If

        End Sub

    End Class
End Class
