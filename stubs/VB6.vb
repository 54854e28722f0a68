' Stands for FixedLengthString of Microsoft.VisualBasic.Compatibility (the VB6 compatibility library,
' not to be had here): a string that always holds exactly the length it was made with.
Namespace Microsoft.VisualBasic.Compatibility.VB6
    Public Class FixedLengthString
        Private ReadOnly m_MaxChars As Integer
        Private m_Value As String

        Public Sub New(MaxChars As Integer)
            m_MaxChars = MaxChars
            Value = ""
        End Sub

        ''' <summary>Padded with spaces, or cut, to the fixed length.</summary>
        Public Property Value As String
            Get
                Return m_Value
            End Get
            Set(v As String)
                If v Is Nothing Then v = ""
                If v.Length > m_MaxChars Then
                    m_Value = v.Substring(0, m_MaxChars)
                Else
                    m_Value = v.PadRight(m_MaxChars)
                End If
            End Set
        End Property
    End Class
End Namespace
