' Extends ArrayList with an add that skips items Contains already finds.
Imports System.Collections

Public Class IXVINORCollectionArrayList
    Inherits ArrayList

    Public Sub AddDistinct(pObject As Object)
        If Not Me.Contains(pObject) Then
            Me.Add(pObject)
        End If
    End Sub
End Class
