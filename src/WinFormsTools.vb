' Turns a control's painting off and back on with the WM_SETREDRAW message, so a batch of changes
' is drawn once.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class WinFormsTools
    Private Declare Auto Function SendMessage Lib "user32.dll" _
            (ByVal hWnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As IntPtr,
             ByVal lParam As IntPtr) As IntPtr

    Private Const WM_SETREDRAW As Int32 = &HB

    Public Shared Sub SuspendDrawing(pControl As Control)
        SendMessage(pControl.Handle, WM_SETREDRAW, New IntPtr(0), IntPtr.Zero)
    End Sub

    Public Shared Sub ResumeDrawing(pControl As Control)
        SendMessage(pControl.Handle, WM_SETREDRAW, New IntPtr(-1), IntPtr.Zero)
        ' Re-enabling redraw does not repaint by itself, so Refresh shows changes made while
        ' suspended.
        pControl.Refresh()
    End Sub
End Class
