''' <summary>
''' Shows the result of a query in a read-only grid, under the given header text as title.
''' </summary>
Public Class frmADOSQLResult

    Public Sub New(pADOcn As ADODB.Connection, pSQLRequest As String, pHeaderText As String, pAutoResize As Boolean, pFrmParent As Form)

        InitializeComponent()

        Me.Text = pHeaderText
        If pAutoResize Then
            ' The columns follow the width of their content.
            dgResult.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        End If
        dgResult.DataSource = ADOTools.QueryToDataTable(pADOcn, pSQLRequest)

        If pFrmParent IsNot Nothing Then
            ' Placed by hand: CenterParent only applies to ShowDialog, and the form is shown
            ' modeless too.
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(pFrmParent.Left + (pFrmParent.Width - Me.Width) \ 2, pFrmParent.Top + (pFrmParent.Height - Me.Height) \ 2)
        End If

    End Sub
End Class
