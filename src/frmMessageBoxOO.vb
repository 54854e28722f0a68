Public Class frmMessageBoxOO
    Inherits Form
    Public Enum en_TypeMsg
        avertissement
    End Enum
    Public Shared Function ShowMsg(pMessage As String, pNbButtons As Integer, pButton1 As String, pButton2 As String, pButton3 As String, pTitle As String, pType As en_TypeMsg) As Integer
        Throw New NotImplementedException()
    End Function
End Class
