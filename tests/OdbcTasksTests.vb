Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO

''' <summary>The schtasks stand-in, and DSNs through unixODBC.</summary>
Public Class OdbcTasksTests
    ''' <summary>
    ''' Finds a task's line in the file named by OBSATIX_SCHTASKS_FILE, where each line starts with
    ''' the task name and a tab. It returns Nothing when the file or the task is absent. Including
    ''' the tab keeps one name from matching a longer name that starts with it.
    ''' </summary>
    Private Shared Function TaskLine(pName As String) As String
        Dim f = Environment.GetEnvironmentVariable("OBSATIX_SCHTASKS_FILE")
        If Not File.Exists(f) Then Return Nothing
        Return File.ReadAllLines(f).FirstOrDefault(Function(l) l.StartsWith(pName & vbTab))
    End Function

    <Fact>
    Public Sub CreatedTaskRunsItsAction()
        Dim flag = Path.Combine(Path.GetTempPath(), "obsatix_t_task_" & Guid.NewGuid().ToString("N"))
        ScheduledTasksTools.Create("ObsaTixT_now", "touch " & flag)
        ' The action is a shell touch, so the flag file appears only once the action has run;
        ' WaitFor polls for up to 20 s.
        ScheduledTasksTools.Execute("ObsaTixT_now")
        Assert.True(PrintingTests.WaitFor(Function() File.Exists(flag)))
        File.Delete(flag)

        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is forced so the stored date has a known format, and Finally restores it
        ' even if Create throws.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            ScheduledTasksTools.Create("ObsaTixT_dated", "touch " & flag, New Date(2031, 5, 17, 14, 30, 0))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' The line ends with the schedule kind, the date in en-US month/day/year order, the time
        ' in 24-hour form and the action.
        Assert.EndsWith(vbTab & "once" & vbTab & "5/17/2031" & vbTab & "14:30" & vbTab & "touch " & flag, TaskLine("ObsaTixT_dated"))
    End Sub

    ''' <summary>
    ''' Fills a fresh ComboBox through ListeDSNdansComboBox and reads its items back as strings;
    ''' pDriver narrows the list by driver.
    ''' </summary>
    Private Shared Function Listing(Optional pDriver As String = "") As List(Of String)
        Dim cb As New ComboBox
        ODBClib.ListeDSNdansComboBox(cb, pDriver)
        Return cb.Items.Cast(Of Object).Select(Function(o) CStr(o)).ToList()
    End Function

    <Fact>
    Public Sub DsnCreatedModifiedRemovedShowsInListing()
        Const Driver = "MariaDB Unicode", Dsn = "ObsaTixT_dsn"
        Dim odbc As New ODBClib
        ' The attributes are NUL-separated key=value pairs with an extra NUL after the last one,
        ' so the list ends with two NULs.
        Dim attrs = String.Join(vbNullChar, "DSN=" & Dsn, "Server=127.0.0.1", "Port=" & Environment.GetEnvironmentVariable("OBSATIX_DB_PORT"), "Database=obsatix") & vbNullChar
        ' A nonzero return means success, and 0 means failure, as the checks at the end show.
        Assert.NotEqual(0, odbc.CreerDSN(Driver, attrs))
        Assert.Contains(Dsn, Listing())
        Assert.Contains(Dsn, Listing("MariaDB"))
        ' A driver filter that matches nothing leaves the placeholder "(Aucun)" as the only item.
        Assert.Equal({"(Aucun)"}, Listing("ObsaTixT_nodriver"))

        Assert.NotEqual(0, odbc.ModifDSN(Driver, "DSN=" & Dsn & vbNullChar & "Database=obsatix2" & vbNullChar))
        ' Opening the connection by DSN shows that the change reached the stored definition, not
        ' just the return code.
        Using cn As New OdbcConnection("DSN=" & Dsn & ";UID=obsatix;PWD=obsatix")
            cn.Open()
            Assert.Equal("obsatix2", cn.Database)
        End Using

        Assert.NotEqual(0, odbc.SupprimerDSN(Driver, "DSN=" & Dsn & vbNullChar))
        Assert.DoesNotContain(Dsn, Listing())
        ' A DSN that is gone can be neither changed nor removed.
        Assert.Equal(0, odbc.ModifDSN(Driver, "DSN=" & Dsn & vbNullChar & "Database=obsatix" & vbNullChar))
        Assert.Equal(0, odbc.SupprimerDSN(Driver, "DSN=" & Dsn & vbNullChar))
    End Sub
End Class
