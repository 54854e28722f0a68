' Pairs a code with a display text for ComboBox items: ToString picks the shown text by
' TypeString, and the shared helpers find, select and read items by Code, casting each item to
' Duplet.
Imports System.Windows.Forms

Public Class Duplet
    Public Code As String
    Public Value As String

    Public Enum enTypeString
        Code
        Value
        Code_Value
        Value_Code
    End Enum
    Public TypeString As enTypeString = enTypeString.Value

    ''' <summary>
    ''' With Code "FR" and Value "France", Code_Value gives "FR - France" and Value_Code gives
    ''' "France (FR)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case TypeString
            Case enTypeString.Value
                Return Value
            Case enTypeString.Code
                Return Code
            Case enTypeString.Code_Value
                Return Code & " - " & Value
            Case enTypeString.Value_Code
                Return Value & " (" & Code & ")"
            Case Else
                Return Value
        End Select
    End Function

    Public Shared Function RetrieveIndexOfCodeInCB(pCB As ComboBox, pCode As String)
        Dim idx As Integer = 0
        ' Linear scan for the first item whose Code equals pCode; an item that is not a Duplet
        ' throws InvalidCastException.
        While idx < pCB.Items.Count AndAlso DirectCast(pCB.Items(idx), Duplet).Code <> pCode
            idx += 1
        End While

        If idx < pCB.Items.Count AndAlso DirectCast(pCB.Items(idx), Duplet).Code = pCode Then
            RetrieveIndexOfCodeInCB = idx
        Else
            RetrieveIndexOfCodeInCB = -1
        End If
    End Function

    Public Shared Sub SelectCodeInCB(pCB As ComboBox, pCode As String)
        ' A missing code gives -1, which clears the selection.
        pCB.SelectedIndex = RetrieveIndexOfCodeInCB(pCB, pCode)
    End Sub

    Public Shared Function SelectedCodeInCB(pCB As ComboBox) As String
        If pCB.SelectedIndex < 0 Then
            Return ""
        Else
            Return DirectCast(pCB.SelectedItem, Duplet).Code
        End If
    End Function

    Public Sub New(Optional pCode As String = "", Optional pValue As String = "", Optional pTypeToString As enTypeString = enTypeString.Value)
        ' With an empty pCode nothing is stored, so Code and Value stay Nothing and TypeString
        ' stays Value.
        If pCode <> "" Then
            Me.Code = pCode
            Me.Value = pValue
            Me.TypeString = pTypeToString
        End If
    End Sub
End Class
