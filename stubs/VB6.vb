Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Class FixedLengthString
        Public Value As String
        Public Sub New(MaxChars As Integer)
        End Sub
    End Class
End Namespace
