' Holds the scheduling properties of a task and decides whether it may run now. The first
' constructor is self-managed: before each operation it reloads the properties as XML from a local
' or global setting, keyed by AppName, Section and Clee, and saves them back after each change.
' The second constructor keeps a given or new object in memory only, and the load and save steps
' then do nothing. GetObjectData does not reload, so in self-managed mode it returns Nothing until
' another method has loaded the properties. When AutoUpdateExecDate is set, IsExecutable stamps
' the run time and saves it whenever it answers True.
Imports System.Windows.Forms

Public Class clsPlanifTools

    Private execProp As ExecutionProperties
    Public AutoUpdateExecDate As Boolean = False

    Private AppName As String
    Private Section As String
    Private Clee As String
    Private FromLocal As Boolean = False
    Private AutoManaged As Boolean = False

    ''' <summary>
    ''' Reloads on every call, so settings written by another instance are seen. An empty or absent
    ''' setting gives default properties.
    ''' </summary>
    Private Sub getObjectProperties()
        If AutoManaged Then
            Dim val As String = ""
            If FromLocal Then
                val = Objets.LocalGetSetting(AppName, Section, Clee, "")
            Else
                val = Objets.GlobalGetSetting(AppName, Section, Clee, "", Nothing)
            End If
            If (val <> "") Then
                execProp = ExecutionProperties.FromXML(val)
            Else
                execProp = New ExecutionProperties
            End If
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the stored XML with the in-memory state. Without this, self-managed changes would
    ''' be lost at the next reload.
    ''' </summary>
    Private Sub SaveObjectProperties()
        If AutoManaged Then
            If FromLocal Then
                Objets.LocalSaveSetting(AppName, Section, Clee, execProp.ToXML)
            Else
                Objets.GlobalSaveSetting(AppName, Section, Clee, execProp.ToXML, Nothing)
            End If
        End If
    End Sub

    Public Sub New(pAppName As String, pSection As String, pClee As String, Optional ByVal pFromLocal As Boolean = False, Optional ByVal pAutoUpdateExecDate As Boolean = False)
        AutoManaged = True
        AutoUpdateExecDate = pAutoUpdateExecDate
        AppName = pAppName
        Section = pSection
        Clee = pClee
        FromLocal = pFromLocal
    End Sub

    Public Sub New(Optional execPropParams As ExecutionProperties = Nothing, Optional ByVal pAutoUpdateExecDate As Boolean = False)
        AutoUpdateExecDate = pAutoUpdateExecDate
        If (execPropParams Is Nothing) Then
            execProp = New ExecutionProperties
        Else
            execProp = execPropParams
        End If
    End Sub


    Public Function GetObjectData() As ExecutionProperties
        Return execProp
    End Function

    Public Sub SetLastExecDate(pLastExec As Date)
        Call getObjectProperties()
        execProp.LastExecution = pLastExec
        Call SaveObjectProperties()
    End Sub

    Public Function GetLastExecDate() As Date
        Call getObjectProperties()
        Return execProp.LastExecution
    End Function

    Public Function ShowParamsWindows() As Boolean
        Call getObjectProperties()
        Using frm As New frmPlanifParams
            frm.Prop = execProp
            ' Only an OK result replaces and saves the properties. Any other result returns False
            ' without saving.
            If frm.ShowDialog = DialogResult.OK Then
                execProp = frm.Prop
                Call SaveObjectProperties()
                Return True
            End If
        End Using
        Return False
    End Function

    Public Function IsExecutable() As Boolean
        Call getObjectProperties()
        If execProp.isExecutable Then
            If AutoUpdateExecDate Then
                ' The run is recorded before returning True, so the caller is expected to run the
                ' task now.
                execProp.LastExecution = Now
                Call SaveObjectProperties()
            End If
            Return True
        End If
        Return False
    End Function

    Public Overrides Function ToString() As String
        Call getObjectProperties()
        Return execProp.ToString
    End Function

End Class
