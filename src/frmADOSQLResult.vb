Public Class frmADOSQLResult
    Inherits Form
    Public Sub New(pADOcn As ADODB.Connection, pSQLRequest As String, pHeaderText As String, pAutoResize As Boolean, pFrmParent As Form)
        Throw New NotImplementedException()
    End Sub
End Class
