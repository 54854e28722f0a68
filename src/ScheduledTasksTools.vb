Public Class ScheduledTasksTools
    ''' <summary>
    ''' The name and the action are each wrapped in double quotes so that each reaches schtasks as
    ''' one argument, the quotes inside the action escaped. Create waits for schtasks to finish.
    ''' Without a date, the task is set once at 00:00 today, so only Execute starts it.
    ''' </summary>
    Public Shared Sub Create(pName As String, pAction As String, Optional pForceCreate As Boolean = True, Optional pInteractive As Boolean = True)
        Process.Start("schtasks", "/create /tn " _
                                    & Chr(34) & pName & Chr(34) _
                                    & " /tr " _
                                    & Chr(34) & pAction.Replace(Chr(34), "\" & Chr(34)) & Chr(34) _
                                    & " /sc once /st 00:00" _
                                    & IIf(pForceCreate, " /F", "") _
                                    & IIf(pInteractive, " /IT", "")).WaitForExit()
    End Sub

    Public Shared Sub Create(pName As String, pAction As String, pdate As Date, Optional pForceCreate As Boolean = True, Optional pInteractive As Boolean = True)
        Process.Start("schtasks", "/create /tn " _
                                    & Chr(34) & pName & Chr(34) _
                                    & " /tr " _
                                    & Chr(34) & pAction.Replace(Chr(34), "\" & Chr(34)) & Chr(34) _
                                    & " /sc once" _
                                    & " /sd " & pdate.ToShortDateString() & " /st " & pdate.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture) _
                                    & IIf(pForceCreate, " /F", "") _
                                    & IIf(pInteractive, " /IT", "")).WaitForExit()
    End Sub

    Public Shared Sub Execute(pName As String)
        ' Process.Start returns without waiting, so a failed run is not reported to the caller.
        Process.Start("schtasks", "/RUN /TN " _
                        & Chr(34) & pName & Chr(34))
    End Sub
End Class
