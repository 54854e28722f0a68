Imports System.Runtime.InteropServices
Imports System.Diagnostics

' Stands for the COM class WScript.Network (Windows Script Host), for SetDefaultPrinter: the printers
' are the CUPS queues, and the one named becomes the user's CUPS default (lpoptions -d), which
' PrinterSettings reads. CreateObject("WScript.Network") finds it by its ProgId in Stubs.dll.
<ProgId("WScript.Network")>
Public Class WshNetwork
    Public Sub SetDefaultPrinter(Printer As String)
        Dim psi As New ProcessStartInfo("lpoptions", "-d """ & Printer & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEnd() & p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New COMException("SetDefaultPrinter: " & err.Trim(), &H80070709)
        End Using
    End Sub
End Class
