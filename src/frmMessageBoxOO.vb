''' <summary>
''' Modal message box with up to three buttons of given captions; ShowMsg returns the number
''' (1 to 3) of the button pressed, 0 when the box is closed otherwise.
''' </summary>
Public Class frmMessageBoxOO

    Public Enum en_TypeMsg
        avertissement
    End Enum

    Private ButtonPressed As Integer = 0

    Public Shared Function ShowMsg(pMessage As String, pNbButtons As Integer, pButton1 As String, pButton2 As String, pButton3 As String, pTitle As String, pType As en_TypeMsg) As Integer

        Using frm As New frmMessageBoxOO
            frm.lMessage.Text = pMessage

            ' Only the first pNbButtons buttons show, and a button with no caption stays hidden.
            Dim Buttons As Button() = {frm.bButton1, frm.bButton2, frm.bButton3}
            Dim Captions As String() = {pButton1, pButton2, pButton3}
            For i As Integer = 0 To 2
                Buttons(i).Text = Captions(i)
                Buttons(i).Visible = (i < pNbButtons AndAlso Captions(i) IsNot Nothing)
            Next

            Select Case pType
                Case en_TypeMsg.avertissement
                    frm.pIcon.Image = SystemIcons.Warning.ToBitmap()
                    frm.Text = "Avertissement"
            End Select
            If pTitle IsNot Nothing Then frm.Text = pTitle

            frm.ShowDialog()
            Return frm.ButtonPressed
        End Using

    End Function

    Private Sub bButton_Click(sender As Object, e As EventArgs) Handles bButton1.Click, bButton2.Click, bButton3.Click
        ButtonPressed = If(sender Is bButton1, 1, If(sender Is bButton2, 2, 3))
        Me.Close()
    End Sub
End Class
