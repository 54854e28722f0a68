Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
Imports System.IO

Public Class RawPrinterHelper

    ''' <summary>
    ''' The Unicode sequential layout matches DOC_INFO_1W, which StartDocPrinterW expects at level
    ''' 1.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Structure DOCINFOW
        <MarshalAs(UnmanagedType.LPWStr)> Public pDocName As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pOutputFile As String
        <MarshalAs(UnmanagedType.LPWStr)> Public pDataType As String
    End Structure

    <DllImport("winspool.Drv", EntryPoint:="OpenPrinterW", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function OpenPrinter(src As String, ByRef hPrinter As IntPtr, pd As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function ClosePrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", EntryPoint:="StartDocPrinterW", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function StartDocPrinter(hPrinter As IntPtr, level As Integer, ByRef pDI As DOCINFOW) As Boolean
    End Function

    <DllImport("winspool.Drv", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function EndDocPrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function StartPagePrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function EndPagePrinter(hPrinter As IntPtr) As Boolean
    End Function

    <DllImport("winspool.Drv", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True,
              CallingConvention:=CallingConvention.StdCall)>
    Public Shared Function WritePrinter(hPrinter As IntPtr, pBytes As IntPtr, dwCount As Integer, ByRef dwWritten As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Envoi des bytes bruts à une imprimante
    ''' </summary>
    ''' <param name="szPrinterName">Nom de l'imprimante (par défaut : Printers.GetDefaultPrinter())</param>
    ''' <param name="pBytes">Bytes à envoyer</param>
    ''' <param name="dwCount">Nombre de bytes à envoyer</param>
    ''' <returns>Retourne TRUE si OK sinon FALSE (DEBUG : Utilisez Marshal.GetLastWin32Error())</returns>
    Public Shared Function SendBytesToPrinter(szPrinterName As String, pBytes As IntPtr, dwCount As Integer) As Boolean

        Dim hPrinter As IntPtr
        ' The "RAW" datatype makes the spooler pass the bytes to the device unchanged. pOutputFile
        ' stays Nothing, so the job goes to the printer rather than to a file.
        Dim di As New DOCINFOW With {
            .pDocName = "Impression depuis " & My.Application.Info.ProductName,
            .pDataType = "RAW"
}
        Dim dwError As Integer
        Dim dwWritten As Integer
        Dim bSuccess As Boolean = False

        ' Each step is undone only when it succeeded, in reverse order: page, then document, then
        ' printer handle.
        If RawPrinterHelper.OpenPrinter(szPrinterName, hPrinter, IntPtr.Zero) Then
            If RawPrinterHelper.StartDocPrinter(hPrinter, 1, di) Then
                If RawPrinterHelper.StartPagePrinter(hPrinter) Then
                    ' The result is True whenever WritePrinter returns True, whatever dwWritten
                    ' holds.
                    bSuccess = RawPrinterHelper.WritePrinter(hPrinter, pBytes, dwCount, dwWritten)
                    RawPrinterHelper.EndPagePrinter(hPrinter)
                End If
                RawPrinterHelper.EndDocPrinter(hPrinter)
            End If
            RawPrinterHelper.ClosePrinter(hPrinter)
        End If
        If Not bSuccess Then
            dwError = Marshal.GetLastWin32Error()
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Envoi du contenu d'un fichier à une imprimante
    ''' </summary>
    ''' <param name="szPrinterName">Nom de l'imprimante (par défaut : Printers.GetDefaultPrinter())</param>
    ''' <param name="szFileName">Fichier à envoyer</param>
    ''' <returns>Retourne TRUE si OK sinon FALSE</returns>
    Public Shared Function SendFileToPrinter(szPrinterName As String, szFileName As String) As Boolean

        Dim fs As New FileStream(szFileName, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(fs)
        ' The whole file is loaded into memory before sending.
        Dim bytes(fs.Length) As Byte
        Dim bSuccess As Boolean
        Dim pUnmanagedBytes As IntPtr

        bytes = br.ReadBytes(fs.Length)
        ' WritePrinter takes a pointer, so the bytes are copied into unmanaged memory, which is
        ' freed once the send returns.
        pUnmanagedBytes = Marshal.AllocCoTaskMem(fs.Length)
        Marshal.Copy(bytes, 0, pUnmanagedBytes, fs.Length)
        ' Send the unmanaged bytes to the printer.
        bSuccess = RawPrinterHelper.SendBytesToPrinter(szPrinterName, pUnmanagedBytes, fs.Length)

        Marshal.FreeCoTaskMem(pUnmanagedBytes)
        br.Close()
        Return bSuccess
    End Function

    ''' <summary>
    ''' Envoi d'une chaine de caractère à une imprimante
    ''' </summary>
    ''' <param name="szPrinterName">Nom de l'imprimante (par défaut : Printers.GetDefaultPrinter())</param>
    ''' <param name="szString">Chaine à ecrire</param>
    ''' <returns>Retourne TRUE si OK sinon FALSE</returns>
    Public Shared Function SendStringToPrinter(szPrinterName As String, szString As String) As Boolean
        Dim pBytes As IntPtr
        Dim dwCount As Integer
        ' dwCount is the number of bytes. StringToCoTaskMemAnsi converts the text to the
        ' system ANSI code page.
        dwCount = Text.Encoding.Default.GetByteCount(szString)
        pBytes = Marshal.StringToCoTaskMemAnsi(szString)
        Dim bSuccess As Boolean = RawPrinterHelper.SendBytesToPrinter(szPrinterName, pBytes, dwCount)
        Marshal.FreeCoTaskMem(pBytes)
        Return bSuccess
    End Function

    ''' <summary>
    ''' Opération permettant de savoir si un nom d'imprimante en tant que chaine réfère à une imprimante
    ''' </summary>
    ''' <param name="pPrinterName">Nom de l'imprimante</param>
    ''' <returns>True si pPrinterName est une imprimante</returns>
    Public Shared Function IsPrinter(pPrinterName As String) As Boolean
        Dim bSuccess As Boolean
        Dim pHandlePrinter As IntPtr

        ' Opening the printer is the test itself. The handle is closed right away and only
        ' OpenPrinter's result is returned.
        bSuccess = RawPrinterHelper.OpenPrinter(pPrinterName, pHandlePrinter, IntPtr.Zero)
        RawPrinterHelper.ClosePrinter(pHandlePrinter)

        Return bSuccess
    End Function

    Public Sub New()

    End Sub

End Class
