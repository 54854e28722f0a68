Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

''' <summary>The printers are the CUPS queues ObsaTixA and ObsaTixB of scripts/env.sh.</summary>
Public Class PrintingTests
    ''' <summary>
    ''' The folder where each queue writes the jobs it receives to the file "&lt;queue&gt;.out".
    ''' </summary>
    Private Shared ReadOnly QueueDir As String = Environment.GetEnvironmentVariable("OBSATIX_PRINTER_DIR")

    ''' <summary>Waits at most 20 s for what another process does.</summary>
    Friend Shared Function WaitFor(pCondition As Func(Of Boolean)) As Boolean
        ' The condition is tested before each 100 ms sleep, so a condition that already holds
        ' returns True at once. False comes only after the limit has passed.
        Dim limit = DateTime.UtcNow.AddSeconds(20)
        Do Until pCondition()
            If DateTime.UtcNow > limit Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Returns True once the queue file exists and holds exactly pBytes. A partly written file
    ''' fails the comparison, so polling goes on.
    ''' </summary>
    Private Shared Function QueueFileHolds(pQueue As String, pBytes As Byte()) As Boolean
        Return WaitFor(Function() File.Exists(Path.Combine(QueueDir, pQueue & ".out")) AndAlso
                           File.ReadAllBytes(Path.Combine(QueueDir, pQueue & ".out")).SequenceEqual(pBytes))
    End Function

    <Fact>
    Public Sub ListsCupsQueues()
        Assert.Contains("ObsaTixA", Printers.GetPrintersList().Cast(Of String))
        Assert.True(Printers.Exists("ObsaTixB"))
        ' Printer names are matched case by case.
        Assert.False(Printers.Exists("obsatixb"))
        Assert.False(Printers.Exists("ObsaTixT_none"))
    End Sub

    <Fact>
    Public Sub SetDefaultPrinterByEachMethod()
        Assert.True(Printers.SetDefaultPrinter("ObsaTixB", Printers.enSetDefaultPrinterMethod.WScript))
        Assert.Equal("ObsaTixB", Printers.GetDefaultPrinter())
        ' An unknown printer is refused and the previous default is kept.
        Assert.False(Printers.SetDefaultPrinter("ObsaTixT_none"))
        Assert.Equal("ObsaTixB", Printers.GetDefaultPrinter())

        Assert.True(Printers.SetDefaultPrinter("ObsaTixA", Printers.enSetDefaultPrinterMethod.Shell))
        ' The Shell method takes effect later, so the new default is polled for.
        Assert.True(WaitFor(Function() Printers.GetDefaultPrinter() = "ObsaTixA"))

        Const WindowsKey = "Software\Microsoft\Windows NT\CurrentVersion\Windows"
        ' Makes sure the key exists before the Registry method runs; Close releases the handle
        ' that CreateSubKey returns.
        Registry.CurrentUser.CreateSubKey(WindowsKey).Close()
        Assert.True(Printers.SetDefaultPrinter("ObsaTixB", Printers.enSetDefaultPrinterMethod.Registry))
        Using k = Registry.CurrentUser.OpenSubKey(WindowsKey)
            ' The Device value has the form name,winspool,port.
            Assert.Equal("ObsaTixB,winspool,FILE:", k.GetValue("Device"))
        End Using
    End Sub

    <Fact>
    Public Sub RawJobsReachTheQueueFile()
        Assert.True(RawPrinterHelper.IsPrinter("ObsaTixA"))
        Assert.False(RawPrinterHelper.IsPrinter("ObsaTixT_none"))
        Assert.False(RawPrinterHelper.SendStringToPrinter("ObsaTixT_none", "lost"))

        ' The non-ASCII characters show that the string arrives as UTF-8 bytes. The GUID makes the
        ' content unique, so a file left by an earlier job cannot pass the check.
        Dim str = "ObsaTixT café à 5€ " & Guid.NewGuid().ToString()
        Assert.True(RawPrinterHelper.SendStringToPrinter("ObsaTixA", str))
        Assert.True(QueueFileHolds("ObsaTixA", System.Text.Encoding.UTF8.GetBytes(str)))

        ' Bytes such as 0 and 255 check that binary data arrives unchanged.
        Dim bytes = {CByte(27), CByte(64), CByte(0), CByte(255)}.Concat(Guid.NewGuid().ToByteArray()).ToArray()
        Dim tmp = Path.GetTempFileName()
        File.WriteAllBytes(tmp, bytes)
        ' The file is only read: it is sent while another reader holds it (as root, a read-only
        ' file would still open for writing).
        Using reader As New FileStream(tmp, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(RawPrinterHelper.SendFileToPrinter("ObsaTixB", tmp))
        End Using
        Assert.True(QueueFileHolds("ObsaTixB", bytes))
        File.Delete(tmp)

        ' Reversing the bytes makes ObsaTixA's expected content differ from the string it received
        ' before.
        Array.Reverse(bytes)
        ' SendBytesToPrinter takes an unmanaged pointer and a length, so the bytes are copied into
        ' task memory that is freed after the call.
        Dim p = Marshal.AllocCoTaskMem(bytes.Length)
        Marshal.Copy(bytes, 0, p, bytes.Length)
        Assert.True(RawPrinterHelper.SendBytesToPrinter("ObsaTixA", p, bytes.Length))
        Marshal.FreeCoTaskMem(p)
        Assert.True(QueueFileHolds("ObsaTixA", bytes))
    End Sub
End Class
