Imports System.Reflection
Imports Microsoft.Win32
Imports ObsaTix.ExecutionProperties

''' <summary>The schedule, its text and XML, clsPlanifTools and the settings dialog.</summary>
Public Class SchedulingTests
    ''' <summary>
    ''' This registry application name is used by every store in these tests, and each test's
    ''' Finally removes it.
    ''' </summary>
    Private Const App As String = "ObsaTixTestSched"
    ''' <summary>The dialog's weekday names, indexed by DayOfWeek.</summary>
    Private Shared ReadOnly Days As String() = {"Dimanche", "Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi"}

    ''' <summary>
    ''' Builds an interval schedule from a frequency, a unit, "|"-joined weekday names, "|"-joined
    ''' HH:mm-HH:mm ranges and the last run time.
    ''' </summary>
    Private Shared Function Regular(pFreq As Integer, pUnit As Interval_Type, pDays As String, pRanges As String, pLast As Date) As ExecutionProperties
        Return New ExecutionProperties With {.FreqScan = pFreq, .ExecIntervalType = pUnit, .ExecPlanifDay = pDays, .PlanifTime = pRanges, .LastExecution = pLast}
    End Function

    ''' <summary>
    ''' Builds a fixed-time schedule of type Planifié. The day is a Date for Une_fois and a
    ''' "|"-joined list otherwise, and the times are "|"-joined HH:mm values.
    ''' </summary>
    Private Shared Function Fixed(pType As Planif_Type, pDay As Object, pTimes As String, pLast As Date) As ExecutionProperties
        Return New ExecutionProperties With {.ExecutionType = Exec_Type.Planifié, .ExecPlanifType = pType, .ExecPlanifDay = pDay, .PlanifTime = pTimes, .LastExecution = pLast}
    End Function

    ''' <summary>The weekday names but today's, "|"-joined.</summary>
    Private Shared Function OtherDays() As String
        ' On a Wednesday, for example, this joins the six other names, so a list from it never
        ' holds today.
        Return String.Join("|", Days.Where(Function(d) d <> Days(Now.DayOfWeek)))
    End Function

    ''' <summary>Schedules relative to Now stay inside today: wait out the minutes around midnight.</summary>
    Private Shared Sub AwayFromMidnight()
        ' Sleeps in 5 s steps until the time is between 00:03 and 23:57. Ranges built from Now
        ' plus or minus 2 minutes then stay within one day.
        While Now.TimeOfDay < TimeSpan.FromMinutes(3) OrElse Now.TimeOfDay > New TimeSpan(23, 57, 0)
            Threading.Thread.Sleep(5000)
        End While
    End Sub

    <Fact>
    Public Sub IsExecutable_RegularMode()
        AwayFromMidnight()
        ' A last run a day ago means any interval used here has passed, so only the day and range
        ' filters decide.
        Dim old As Date = Now.AddDays(-1)
        ' Interval passed / not yet, in each unit.
        Assert.True(Regular(10, Interval_Type.minutes, Nothing, Nothing, Now.AddMinutes(-11)).isExecutable)
        Assert.False(Regular(10, Interval_Type.minutes, Nothing, Nothing, Now.AddMinutes(-9)).isExecutable)
        ' Nothing and "" both mean that no day or range restriction applies, so only the interval
        ' decides.
        Assert.False(Regular(2, Interval_Type.heures, "", "", Now.AddHours(-1)).isExecutable)
        Assert.True(Regular(30, Interval_Type.secondes, "", "", Now.AddSeconds(-31)).isExecutable)
        ' Weekday list with and without today.
        Assert.True(Regular(1, Interval_Type.minutes, Days((Now.DayOfWeek + 3) Mod 7) & "|" & Days(Now.DayOfWeek), "", old).isExecutable)
        Assert.False(Regular(1, Interval_Type.minutes, OtherDays(), "", old).isExecutable)
        ' A time range around now (second of two) and one away from it.
        Dim around As String = Now.AddMinutes(-2).ToString("HH:mm") & "-" & Now.AddMinutes(2).ToString("HH:mm")
        ' A one-hour range in the other half of the day can never hold now.
        Dim away As String = If(Now.Hour < 12, "13:00-14:00", "01:00-02:00")
        Assert.True(Regular(1, Interval_Type.minutes, Days(Now.DayOfWeek), away & "|" & around, old).isExecutable)
        ' An empty day list with only a range away from now is refused because of the range alone.
        Assert.False(Regular(1, Interval_Type.minutes, "", away, old).isExecutable)
    End Sub

    <Fact>
    Public Sub IsExecutable_FixedTimeModes()
        AwayFromMidnight()
        Dim old As Date = Now.AddDays(-1)
        ' These are HH:mm strings for one minute ago and two minutes ahead.
        Dim past As String = Now.AddMinutes(-1).ToString("HH:mm"), later As String = Now.AddMinutes(2).ToString("HH:mm")
        ' Each day: a time passed since the last run; one still to come; one already run.
        Assert.True(Fixed(Planif_Type.Chaque_jour, Nothing, later & "|" & past, old).isExecutable)
        Assert.False(Fixed(Planif_Type.Chaque_jour, Nothing, later, old).isExecutable)
        ' A last run at Now is after the past time, so that time counts as already run.
        Assert.False(Fixed(Planif_Type.Chaque_jour, Nothing, past, Now).isExecutable)
        ' Once: today, another day.
        Assert.True(Fixed(Planif_Type.Une_fois, Today, past, old).isExecutable)
        Assert.False(Fixed(Planif_Type.Une_fois, Today.AddDays(1), past, old).isExecutable)
        ' Each week, each month: a list that holds today, one that does not.
        Assert.True(Fixed(Planif_Type.Chaque_semaine, Days((Now.DayOfWeek + 1) Mod 7) & "|" & Days(Now.DayOfWeek), past, old).isExecutable)
        Assert.False(Fixed(Planif_Type.Chaque_semaine, OtherDays(), past, old).isExecutable)
        ' Now.Day Mod 28 + 1 is always a day from 1 to 28 other than today. Day 5 gives 6, day 28
        ' gives 1 and day 31 gives 4.
        Dim otherDay As String = (Now.Day Mod 28 + 1).ToString()
        Assert.True(Fixed(Planif_Type.Chaque_mois, otherDay & "|" & Now.Day, past, old).isExecutable)
        Assert.False(Fixed(Planif_Type.Chaque_mois, otherDay, past, old).isExecutable)
    End Sub

    <Fact>
    Public Sub ToString_BothModes()
        ' A new object defaults to an interval of 12 hours.
        Assert.Equal("Toutes les 12 heures", New ExecutionProperties().ToString())
        ' Days are comma-joined, and each range reads "de X à Y", joined by " et ".
        Assert.Equal("Toutes les 10 minutes les Lundi,Mardi de 08:00 à 12:00 et de 14:00 à 18:00",
                     Regular(10, Interval_Type.minutes, "Lundi|Mardi", "08:00-12:00|14:00-18:00", Now).ToString())
        ' In fixed mode, both the days and the times are comma-joined.
        Assert.Equal("Chaque mois le(s) 1,15 à 08:00,20:30", Fixed(Planif_Type.Chaque_mois, "1|15", "08:00|20:30", Now).ToString())
        Assert.Equal("Une fois le 05/03/2024 à 08:00", Fixed(Planif_Type.Une_fois, #3/5/2024#, "08:00", Now).ToString())
    End Sub

    <Fact>
    Public Sub Xml_RoundTrip_BothModes_KeepsDates()
        Dim last As Date = Now.AddDays(-3)
        ' Twenty ranges, 00:00-00:30 through 19:00-19:30, make a long schedule string. ToXML must
        ' carry it without NUL characters, and it must survive the round trip.
        Dim r As ExecutionProperties = Regular(5, Interval_Type.secondes, "Lundi|Vendredi", String.Join("|", Enumerable.Range(0, 20).Select(Function(h) $"{h:00}:00-{h:00}:30")), last)
        Assert.DoesNotContain(vbNullChar, r.ToXML())
        Dim back As ExecutionProperties = ExecutionProperties.FromXML(r.ToXML())
        Assert.Equal(r.ToString(), back.ToString())
        ' Date equality compares ticks, so the XML must keep the last run time at full precision.
        Assert.Equal(last, back.LastExecution)

        Dim f As ExecutionProperties = Fixed(Planif_Type.Une_fois, Today.AddDays(7), "08:00|20:30", last)
        back = ExecutionProperties.FromXML(f.ToXML())
        Assert.Equal(f.ToString(), back.ToString())
        Assert.Equal(Exec_Type.Planifié, back.ExecutionType)
        ' The day comes back in a form that CDate turns into the same date.
        Assert.Equal(Today.AddDays(7), CDate(back.ExecPlanifDay))
        Assert.Equal(last, back.LastExecution)
    End Sub

    <Fact>
    Public Sub PlanifTools_InMemory_LocalAndGlobalSettings()
        ' A last run two hours ago with a one-hour interval makes the schedule due now.
        Dim xml As String = Regular(1, Interval_Type.heures, "", "", Now.AddHours(-2)).ToXML()
        Try
            Objets.LocalSaveSetting(App, "S", "Job", xml)
            Objets.GlobalSaveSetting(App, "S", "Job", xml, Nothing)
            ' The object is built three ways: in memory, from the local store and from the global
            ' store. The fourth argument picks local (True) or global (False), as the read at the
            ' end of the test relies on.
            For Each p As clsPlanifTools In {New clsPlanifTools(ExecutionProperties.FromXML(xml), True),
                                             New clsPlanifTools(App, "S", "Job", True, True), New clsPlanifTools(App, "S", "Job", False, True)}
                Assert.Equal("Toutes les 1 heures", p.ToString())
                Assert.True(p.IsExecutable())
                ' The first call returns True and records the run, so an immediate second call is
                ' False.
                Assert.False(p.IsExecutable())
                Assert.InRange(p.GetLastExecDate(), Now.AddMinutes(-1), Now)
                Dim d As Date = Now.AddMinutes(-61)
                ' Moving the last run 61 minutes back makes the one-hour interval due again.
                p.SetLastExecDate(d)
                Assert.Equal(d, p.GetLastExecDate())
                Assert.True(p.IsExecutable())
            Next
            ' Each store kept its own last run; a new object reads it back.
            Assert.InRange(New clsPlanifTools(App, "S", "Job", False).GetLastExecDate(), Now.AddMinutes(-1), Now)
        Finally
            DeleteSetting(App)
            Registry.LocalMachine.DeleteSubKeyTree("Software\" & App, False)
        End Try
    End Sub

    ''' <summary>
    ''' ShowParamsWindows as a caller runs it; once the dialog shows, pSteps drives it. Each message
    ''' box raised meanwhile is closed and its text added to pLog, as is any failure inside pSteps.
    ''' </summary>
    Private Shared Function Drive(p As clsPlanifTools, pSteps As Action(Of Form), pLog As List(Of String)) As Boolean
        Dim started As Date = Now
        ' Both Windows Forms timers tick on the UI thread while ShowParamsWindows runs its modal
        ' dialog.
        Dim driver As New Timer With {.Interval = 50}, closer As New Timer With {.Interval = 50}
        AddHandler driver.Tick, Sub()
                                    Dim frm As Form = Application.OpenForms.OfType(Of frmPlanifParams).FirstOrDefault()
                                    If frm Is Nothing Then Return
                                    ' The timer is stopped before pSteps so the steps run only
                                    ' once, even if they open boxes that block.
                                    driver.Stop()
                                    Try
                                        pSteps(frm)
                                    Catch ex As Exception
                                        ' A failing assertion inside the dialog is logged and the
                                        ' form is closed, so ShowParamsWindows returns and the
                                        ' test can see the non-empty log.
                                        pLog.Add(ex.Message)
                                        frm.Close()
                                    End Try
                                End Sub
        ' A second timer: Mono does not fire a timer again while its Tick runs (the modal box).
        AddHandler closer.Tick, Sub()
                                    ' OpenForms is copied with ToList because closing a form
                                    ' changes the collection during the loop.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If Not TypeOf f Is frmPlanifParams Then
                                            ' Mono's MessageBox form keeps its text in msgbox_text.
                                            Dim text As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                            pLog.Add(If(text Is Nothing, f.Text, text.GetValue(f)))
                                            f.Close()
                                        ElseIf (Now - started).TotalSeconds > 30 Then
                                            pLog.Add("timeout")
                                            f.Close()
                                        End If
                                    Next
                                End Sub
        driver.Start()
        closer.Start()
        Try
            ' This blocks until the dialog closes. The tests expect True after Valider and False
            ' after Annuler.
            Return p.ShowParamsWindows()
        Finally
            ' Finally disposes both timers even if the call throws.
            driver.Dispose()
            closer.Dispose()
        End Try
    End Function

    Private Shared Function Ctl(pForm As Form, pName As String) As Object
        ' Returns Object, so callers reach members such as Checked by late binding. Find(...)(0)
        ' throws when no control has that name.
        Return pForm.Controls.Find(pName, True)(0)
    End Function

    ''' <summary>Replaces the rows of the dialog's time grid.</summary>
    Private Shared Sub Grid(pForm As Form, ParamArray pRows As String()())
        ' Each string array becomes one row, with cells filled left to right; calling Grid with no
        ' arrays leaves the grid empty.
        Dim g As DataGridView = Ctl(pForm, "lHoraires")
        g.Rows.Clear()
        For Each r As String() In pRows
            g.Rows.Add(r)
        Next
    End Sub

    <Fact>
    Public Sub ParamsWindow_OpensOnStoredSchedule_SavesOnValider()
        Dim log As New List(Of String)
        Try
            ' The test starts from a stored monthly schedule on days 1 and 15 at two times.
            Objets.LocalSaveSetting(App, "S", "Dlg", Fixed(Planif_Type.Chaque_mois, "1|15", "08:00|20:30", Now).ToXML())
            Dim p As New clsPlanifTools(App, "S", "Dlg", True)
            Dim toRegular As Action(Of Form) =
                Sub(f)
                    Assert.True(Ctl(f, "crExecPlanif").Checked)
                    Assert.Equal("chaque mois", CStr(Ctl(f, "cPlanifName").Text))
                    Assert.Equal("1,15", CStr(Ctl(f, "tPlanifDays").Text))
                    ' Row 1 of column DebH holds the second stored time, 20:30.
                    Assert.Equal("20:30", CStr(Ctl(f, "lHoraires").Item("DebH", 1).Value))
                    Assert.True(Ctl(f, "tPlanifDays").Visible)
                    Assert.False(Ctl(f, "tFreqScan").Visible)
                    ' The test switches the kind to daily and then to interval mode, where the
                    ' kind combo is hidden.
                    Ctl(f, "cPlanifName").Text = "chaque jour"
                    Ctl(f, "crExecRegul").Checked = True
                    Assert.True(Ctl(f, "tFreqScan").Visible)
                    Assert.False(Ctl(f, "cPlanifName").Visible)
                    Ctl(f, "chDefineRegulAv").Checked = True
                    Assert.True(Ctl(f, "lWeekDays").Visible)
                    ' the time grid gives back the weekday list's place that daily mode took
                    Assert.True(Ctl(f, "lHoraires").Bottom <= Ctl(f, "lWeekDays").Top)
                    Ctl(f, "tFreqScan").Text = "5"
                    Ctl(f, "cInterval").Text = "minutes"
                    ' lWeekDays starts at Lundi, unlike Days. Items 2 and 0 are therefore saved as
                    ' "Lundi,Mercredi" in list order, whatever order they were checked in.
                    Ctl(f, "lWeekDays").SetItemChecked(2, True)
                    Ctl(f, "lWeekDays").SetItemChecked(0, True)
                    Grid(f, {"08:00", "12:00"}, {"14:00", "18:00"})
                    Ctl(f, "bValider").PerformClick()
                End Sub
            Dim saved As Boolean = Drive(p, toRegular, log)
            Assert.Empty(log)
            Assert.True(saved)
            ' A new object reads back what Valider stored.
            Assert.Equal("Toutes les 5 minutes les Lundi,Mercredi de 08:00 à 12:00 et de 14:00 à 18:00", New clsPlanifTools(App, "S", "Dlg", True).ToString())

            Dim toOnce As Action(Of Form) =
                Sub(f)
                    ' The same p is reused, and the dialog opens on the interval schedule just
                    ' saved.
                    Assert.True(Ctl(f, "chDefineRegulAv").Checked)
                    Assert.Equal("5", CStr(Ctl(f, "tFreqScan").Text))
                    Assert.Equal("minutes", CStr(Ctl(f, "cInterval").Text))
                    Assert.Equal(2, CInt(Ctl(f, "lWeekDays").CheckedItems.Count))
                    Assert.Equal("14:00", CStr(Ctl(f, "lHoraires").Item("DebH", 1).Value))
                    Ctl(f, "crExecPlanif").Checked = True
                    Ctl(f, "cPlanifName").Text = "une fois"
                    Assert.True(Ctl(f, "cPlanifUneFois_Date").Visible)
                    Assert.False(Ctl(f, "tPlanifDays").Visible)
                    Ctl(f, "cPlanifUneFois_Date").Value = Today.AddDays(3)
                    ' For a single run, the blank first row is dropped and only 09:15 is saved.
                    Grid(f, {""}, {"09:15"})
                    Ctl(f, "bValider").PerformClick()
                End Sub
            saved = Drive(p, toOnce, log)
            Assert.Empty(log)
            Assert.True(saved)
            Assert.Equal("Une fois le " & Format(Today.AddDays(3), "dd/MM/yyyy") & " à 09:15", New clsPlanifTools(App, "S", "Dlg", True).ToString())

            ' Weekdays and no time range open; a blank first range is left out.
            Objets.LocalSaveSetting(App, "S", "Dlg", Regular(20, Interval_Type.secondes, "Lundi", Nothing, Now).ToXML())
            Dim toRange As Action(Of Form) =
                Sub(f)
                    Assert.Equal("Lundi", CStr(Ctl(f, "lWeekDays").CheckedItems(0)))
                    ' The blank first range is left out of the saved schedule.
                    Grid(f, {"", ""}, {"10:00", "11:00"})
                    Ctl(f, "bValider").PerformClick()
                End Sub
            saved = Drive(p, toRange, log)
            Assert.Empty(log)
            Assert.True(saved)
            Assert.Equal("Toutes les 20 secondes les Lundi de 10:00 à 11:00", New clsPlanifTools(App, "S", "Dlg", True).ToString())
        Finally
            DeleteSetting(App)
        End Try
    End Sub

    <Fact>
    Public Sub ParamsWindow_ValiderRefusesBadInputs_AnnulerKeeps()
        Dim log As New List(Of String)
        ' This XML is compared with the store at the end to show that nothing was written.
        Dim stored As String = Regular(3, Interval_Type.heures, "", "", Now).ToXML()
        Try
            Objets.LocalSaveSetting(App, "S", "Bad", stored)
            Dim steps As Action(Of Form) =
                Sub(f)
                    ' The case name is logged before the click, so each message box text follows
                    ' its case in the log. "closed" would appear only if a click closed the
                    ' dialog.
                    Dim valider = Sub(pCase As String)
                                      log.Add(pCase)
                                      Ctl(f, "bValider").PerformClick()
                                      If Not f.Visible Then log.Add("closed")
                                  End Sub
                    Ctl(f, "tFreqScan").Text = ""
                    valider("empty frequency")
                    Ctl(f, "tFreqScan").Text = "4"
                    Ctl(f, "chDefineRegulAv").Checked = True
                    ' "8:30" lacks the leading zero and is refused, because times must be exactly
                    ' HH:mm.
                    Grid(f, {"8:30", "09:00"})
                    valider("range 8:30")
                    Ctl(f, "crExecPlanif").Checked = True
                    Ctl(f, "cPlanifName").Text = "chaque jour"
                    Grid(f)
                    valider("no time")
                    Grid(f, {"08h30"})
                    valider("time 08h30")
                    Grid(f, {"08:30"})
                    Ctl(f, "cPlanifName").Text = "chaque mois"
                    ' The values are 32 (out of range), "1,x" (not a number) and an empty list;
                    ' the empty list gets a shorter message than the other two.
                    For Each days As String In {"32", "1,x", ""}
                        Ctl(f, "tPlanifDays").Text = days
                        valider("days " & days)
                    Next
                    Ctl(f, "cPlanifName").Text = "chaque semaine"
                    valider("no weekday")
                    ' Annuler closes the dialog without saving, so Drive returns False.
                    Ctl(f, "bAnnuler").PerformClick()
                End Sub
            Dim saved As Boolean = Drive(New clsPlanifTools(App, "S", "Bad", True), steps, log)
            Dim hours As String = "Le format des heures doit être HH:mm", badDays As String = "Veuillez définir des jours d'exécution valides (séparés par des vigules)"
            Assert.Equal({"empty frequency", "Fréquence non valide", "range 8:30", hours, "no time", "Veuillez définir au moins une heure d'exécution",
                          "time 08h30", hours, "days 32", badDays, "days 1,x", badDays, "days ", "Veuillez définir des jours", "no weekday", "Veuillez définir des jours d'exécution"}, log)
            Assert.False(saved)
            ' The store still holds the original XML after all the refused attempts.
            Assert.Equal(stored, Objets.LocalGetSetting(App, "S", "Bad", ""))
        Finally
            DeleteSetting(App)
        End Try
    End Sub
End Class
