Public Class FormsTests
    <Fact>
    Public Sub ShowMsg_ReturnsPressedButton()
        Dim seen As String = Nothing
        Using WinFormsTests.OnNextDialog(
            Sub(f)
                seen = f.Text & "|" & f.Controls.Find("lMessage", True)(0).Text & "|" &
                    String.Join(",", From b In {"bButton1", "bButton2", "bButton3"} Select c = f.Controls.Find(b, True)(0) Where c.Visible Select c.Text)
                DirectCast(f.Controls.Find("bButton2", True)(0), Button).PerformClick()
            End Sub)
            Assert.Equal(2, frmMessageBoxOO.ShowMsg("Type inconnu", 2, "Oui", "Non", "Annuler", Nothing, frmMessageBoxOO.en_TypeMsg.avertissement))
        End Using
        Assert.Equal("Avertissement|Type inconnu|Oui,Non", seen)
    End Sub
End Class
