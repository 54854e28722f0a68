Imports System.Drawing.Printing
Imports Microsoft.Win32

Public Class Printers
    Public Enum enSetDefaultPrinterMethod
        Registry
        WScript
        [Shell]
    End Enum

    ''' <summary>
    ''' Function returnign the list of installed printers
    ''' </summary>
    ''' <returns> List of installed printers on the machine</returns>
    Public Shared Function GetPrintersList() As PrinterSettings.StringCollection
        ' Returns the names of the printers installed on this machine.
        GetPrintersList = PrinterSettings.InstalledPrinters
    End Function

    ''' <summary>
    ''' Function verifying the existence of a printer in the list of installed printers
    ''' </summary>
    ''' <param name="PrinterName">Printer name to verify the existence</param>
    ''' <returns>True if printer exists otherwise False</returns>
    Public Shared Function Exists(ByVal PrinterName As String) As Boolean
        For i As Integer = 0 To PrinterSettings.InstalledPrinters.Count - 1
            ' The name must match exactly, including case.
            If PrinterSettings.InstalledPrinters(i) = PrinterName Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Function returning the default printer
    ''' </summary>
    ''' <returns>Default printer name</returns>
    Public Shared Function GetDefaultPrinter() As String
        Dim settings As PrinterSettings
        ' Mono reads the default printer again only along with the list of installed printers.
        GetPrintersList()
        settings = New PrinterSettings
        Try
            ' A new PrinterSettings points at the default printer. Any exception while reading the
            ' name gives "".
            GetDefaultPrinter = settings.PrinterName
        Catch ex As Exception
            GetDefaultPrinter = ""
        Finally
            settings = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Function defining the default printer
    ''' </summary>
    ''' <param name="PrinterName">New default printer name</param>
    ''' <param name="pMethod">Selected method for changing the default printer</param>
    ''' <returns>Boolean (true = success / false = fail)</returns>
    Public Shared Function SetDefaultPrinter(ByVal PrinterName As String, Optional pMethod As enSetDefaultPrinterMethod = enSetDefaultPrinterMethod.WScript) As Boolean

        ' An enum value with no case here leaves the result at its default of False.
        Select Case pMethod
            Case enSetDefaultPrinterMethod.WScript
                Return SetDefaultPrinter_WScript(PrinterName)
            Case enSetDefaultPrinterMethod.Registry
                ' The Registry and Shell methods always report True without checking the outcome.
                SetDefaultPrinter_Registry(PrinterName)
                Return True
            Case enSetDefaultPrinterMethod.Shell
                SetDefaultPrinter_Shell(PrinterName)
                Return True
        End Select
    End Function

    Private Shared Function SetDefaultPrinter_WScript(ByVal strPrinterName As String) As Boolean
        Dim doc As PrintDocument
        Dim prtName As String
        Dim objWSH As Object
        doc = New PrintDocument

        ' The current default is saved first so it can be restored if the change fails.
        prtName = doc.PrinterSettings.PrinterName
        objWSH = CreateObject("WScript.Network")
        Try
            'Set the default printer 
            objWSH.SetDefaultPrinter(strPrinterName)
            'Set PrintDocument's printer name 
            doc.PrinterSettings.PrinterName = strPrinterName
            'Check if printer is set to be default printer 
            If doc.PrinterSettings.IsValid Then
                Return True
            Else
                'If failed to set new default printer 
                'set the previous default printer 
                objWSH.SetDefaultPrinter(prtName)
                Return False
            End If
        Catch
            'If failed to set new default printer 
            'set the previous default printer 
            objWSH.SetDefaultPrinter(prtName)
            Return False
        Finally
            objWSH = Nothing
            doc = Nothing
        End Try
    End Function

    Private Shared Sub SetDefaultPrinter_Registry(ByVal prtName As String)
        Dim regKey As RegistryKey
        Dim subKey As RegistryKey
        regKey = Registry.CurrentUser
        subKey = regKey.OpenSubKey("Software\Microsoft\Windows NT\CurrentVersion\Windows", True)
        ' The value has the form "name,winspool,FILE:", for example "Office,winspool,FILE:".
        subKey.SetValue("Device", prtName & ",winspool,FILE:")
        subKey.Flush()
        subKey.Close()
        regKey.Close()
    End Sub

    Private Shared Sub SetDefaultPrinter_Shell(ByVal PrinterName As String)
        ' The name is quoted for printui, and /y makes it the default. Shell does not wait for
        ' rundll32 to finish.
        Shell(String.Format("rundll32 printui.dll,PrintUIEntry /y /n ""{0}""", PrinterName))
    End Sub

End Class
