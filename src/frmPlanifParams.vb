''' <summary>
''' Dialog that edits an ExecutionProperties object passed in through Prop. It offers a regular mode
''' (a frequency with a unit, optionally limited to checked weekdays and start-end hour ranges) and
''' a scheduled mode (daily, weekly, monthly or one-time at fixed hours). Load copies Prop into the
''' controls, and ActivateItems shows or hides controls whenever a mode option, the advanced
''' checkbox or the schedule choice changes. bValider validates the inputs and writes them back into
''' the same Prop object, with days and hours stored as strings joined by "|". ValideReturn, set
''' only by a successful validation, decides the DialogResult given on closing.
''' </summary>
Public Class frmPlanifParams

    'que seul param de cette fenetre en entrée
    Public Prop As ExecutionProperties = Nothing
    ''' <summary>
    ''' Reset in Load and set to True only just before bValider closes the form; FormClosing turns
    ''' it into OK or Abort.
    ''' </summary>
    Private ValideReturn As Boolean = False

    ''' <summary>
    ''' Single place that derives control visibility from the current choices; each event handler
    ''' below just calls it, so new controls must be handled here for both modes.
    ''' </summary>
    Private Sub ActivateItems()
        If crExecRegul.Checked = True Then 'PLANIF REGULIERE
            lPlanif.Visible = False
            cPlanifName.Visible = False
            cPlanifUneFois_Date.Visible = False
            tPlanifDays.Visible = False
            ldescDays.Visible = False
            tFreqScan.Visible = True
            cInterval.Visible = True
            chDefineRegulAv.Visible = True

            ' In regular mode the day and hour pickers appear only when advanced ranges are
            ' enabled.
            If chDefineRegulAv.Checked = True Then
                lDays.Visible = True
                lWeekDays.Visible = True
                lHeures.Visible = True
                lHoraires.Visible = True
            Else
                lDays.Visible = False
                lWeekDays.Visible = False
                lHeures.Visible = False
                lHoraires.Visible = False
            End If

            ' Regular mode uses both grid columns as a start/end range, while scheduled mode hides
            ' FinH and keeps DebH as a list of fixed times.
            DebH.HeaderText = "Début"
            FinH.HeaderText = "Fin"
            FinH.Visible = True
            lHoraires.Height = 90
        Else
            'PLANIF A HEURES FIXES
            lPlanif.Visible = True
            cPlanifName.Visible = True
            ' The date picker is shown only for "une fois", and the days-of-month text box only
            ' for "chaque mois".
            cPlanifUneFois_Date.Visible = cPlanifName.Text = "une fois"
            tPlanifDays.Visible = cPlanifName.Text = "chaque mois"
            ldescDays.Visible = tPlanifDays.Visible
            tFreqScan.Visible = False
            cInterval.Visible = False
            chDefineRegulAv.Visible = False

            ' lDays stays visible for every choice except "chaque jour", and lWeekDays only for
            ' "chaque semaine"; the texts compared here must match those written in Load and read
            ' in bValider.
            lDays.Visible = cPlanifName.Text <> "chaque jour"
            lWeekDays.Visible = cPlanifName.Text = "chaque semaine"
            lHeures.Visible = True
            lHoraires.Visible = True
            FinH.Visible = False
            DebH.HeaderText = "Horaires"

            ' When the day panel is hidden for daily runs, the hours grid grows from 90 to 154 to
            ' use the freed space.
            If cPlanifName.Text = "chaque jour" Then
                lHoraires.Height = 154
            Else
                lHoraires.Height = 90
            End If
        End If
    End Sub

    Private Sub chDefinePlage_CheckedChanged(sender As Object, e As EventArgs) Handles chDefineRegulAv.CheckedChanged
        Call ActivateItems()
    End Sub

    Private Sub crExecRegul_CheckedChanged(sender As Object, e As EventArgs) Handles crExecRegul.CheckedChanged
        Call ActivateItems()
    End Sub

    Private Sub crExecPlanif_CheckedChanged(sender As Object, e As EventArgs) Handles crExecPlanif.CheckedChanged
        Call ActivateItems()
    End Sub

    Private Sub cPlanifName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cPlanifName.SelectedIndexChanged
        Call ActivateItems()
    End Sub

    ''' <summary>
    ''' OK only after bValider succeeded; Annuler, the close box or any other close yields Abort,
    ''' which the caller can test.
    ''' </summary>
    Private Sub frmPlanifParams_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If ValideReturn = True Then
            DialogResult = Windows.Forms.DialogResult.OK
        Else
            DialogResult = Windows.Forms.DialogResult.Abort
        End If
    End Sub

    Private Sub frmPlanifParams_Load(sender As Object, e As EventArgs) Handles Me.Load
        ValideReturn = False
        ' A missing Prop is replaced by a new default object, so the later writes in bValider
        ' always have a target.
        If Prop Is Nothing Then Prop = New ExecutionProperties()
        ' Date.MinValue marks a task that has never run.
        If Prop.LastExecution = Date.MinValue Then
            tLastExec.Text = "Pas encore exécuté"
        Else
            tLastExec.Text = Format(Prop.LastExecution, "Le dd/MM/yyyy à HH:mm")
        End If

        'MODE REGULIERE
        If Prop.ExecutionType = ExecutionProperties.Exec_Type.Regulier Then
            ' Setting Checked raises CheckedChanged when the value changes, which runs
            ' ActivateItems.
            crExecRegul.Checked = True

            'INTERVALE DE BASE
            Select Case Prop.ExecIntervalType
                Case ExecutionProperties.Interval_Type.heures : cInterval.Text = "heures"
                Case ExecutionProperties.Interval_Type.minutes : cInterval.Text = "minutes"
                Case ExecutionProperties.Interval_Type.secondes : cInterval.Text = "secondes"
            End Select
            tFreqScan.Text = Prop.FreqScan.ToString()

            'PARAMETRE AVANCES
            If Prop.ExecPlanifDay <> "" OrElse Prop.PlanifTime <> "" Then
                chDefineRegulAv.Checked = True

                'PLAGES AVANCEES - JOURS
                If Prop.ExecPlanifDay <> "" Then
                    ' ExecPlanifDay holds checked weekday texts joined by "|"; each one is looked
                    ' up by its text in lWeekDays and checked.
                    For i = 0 To Prop.ExecPlanifDay.ToString().Split("|").Length - 1
                        lWeekDays.SetItemChecked(lWeekDays.Items.IndexOf(Prop.ExecPlanifDay.ToString().Split("|")(i)), True)
                    Next i
                End If

                'PLAGES AVANCEES - HORAIRES
                If Prop.PlanifTime <> "" Then
                    ' PlanifTime holds ranges like "08:00-12:00|14:00-18:00"; each range gets a
                    ' new row, split at "-" into start and end, and row index i matches segment i
                    ' because rows are added in the same order.
                    For i = 0 To Prop.PlanifTime.ToString().Split("|").Length - 1
                        Dim plage As String = Prop.PlanifTime.ToString().Split("|")(i)
                        lHoraires.Rows.Add()
                        lHoraires.Item("DebH", i).Value = plage.Split("-")(0)
                        lHoraires.Item("FinH", i).Value = plage.Split("-")(1)
                    Next i
                End If

            Else
                chDefineRegulAv.Checked = False
            End If

            'MODE PLANIFIE
        Else
            crExecPlanif.Checked = True
            Select Case Prop.ExecPlanifType
                Case ExecutionProperties.Planif_Type.Chaque_jour : cPlanifName.Text = "chaque jour"
                ' Month days are stored as "1|15|31" and shown for editing as "1,15,31".
                Case ExecutionProperties.Planif_Type.Chaque_mois : cPlanifName.Text = "chaque mois" : tPlanifDays.Text = Prop.ExecPlanifDay.ToString().Replace("|", ",")
                Case ExecutionProperties.Planif_Type.Chaque_semaine
                    cPlanifName.Text = "chaque semaine"
                    If Prop.ExecPlanifDay <> "" Then
                        For i = 0 To Prop.ExecPlanifDay.ToString().Split("|").Length - 1
                            lWeekDays.SetItemChecked(lWeekDays.Items.IndexOf(Prop.ExecPlanifDay.ToString().Split("|")(i)), True)
                        Next i
                    End If
                ' In one-time mode ExecPlanifDay carries the run date rather than days, as written
                ' back by bValider.
                Case ExecutionProperties.Planif_Type.Une_fois : cPlanifName.Text = "une fois" : cPlanifUneFois_Date.Value = Prop.ExecPlanifDay
            End Select

            If Prop.PlanifTime <> "" Then
                ' Scheduled PlanifTime is a plain list such as "08:00|14:30", one time per row in
                ' DebH only.
                For i = 0 To Prop.PlanifTime.ToString().Split("|").Length - 1
                    Dim plage As String = Prop.PlanifTime.ToString().Split("|")(i)
                    lHoraires.Rows.Add()
                    lHoraires.Item("DebH", i).Value = plage
                Next i
            End If
        End If

    End Sub

    Private Sub bAnnuler_Click(sender As Object, e As EventArgs) Handles bAnnuler.Click
        Close()
    End Sub

    Private Sub bValider_Click(sender As Object, e As EventArgs) Handles bValider.Click
        ' Checked weekdays are joined in list order, so checking items A and C gives "A|C"; modes
        ' that do not use weekdays clear or overwrite this later.
        Dim PlanifWeekDayName As Object = ""

        For i = 0 To lWeekDays.CheckedItems.Count - 1
            If i > 0 Then PlanifWeekDayName += "|"
            PlanifWeekDayName += lWeekDays.CheckedItems.Item(i).ToString()
        Next

        'MODE REGULIERE
        If crExecRegul.Checked = True Then
            If tFreqScan.Text = "" Then : MsgBox("Fréquence non valide") : Exit Sub : End If
            Dim PlanifDayHour As String = ""
            Dim plage As String
            Dim h As Integer

            If chDefineRegulAv.Checked = True Then
                For i = 0 To lHoraires.Rows.Count - 1
                    'TRAITEMENT DES HORAIRES
                    If lHoraires.Item("DebH", i).Value <> "" AndAlso lHoraires.Item("FinH", i).Value <> "" Then

                        plage = lHoraires.Item("DebH", i).Value
                        ' A time passes when it has five characters, a colon in the middle and
                        ' numeric hour and minute parts: "08:30" passes, while "8:30" or "08h30"
                        ' stop validation and leave the form open.
                        If Not (plage.Length = 5 AndAlso (plage.Substring(2, 1) = ":") AndAlso Integer.TryParse(plage.Substring(0, 2), h) AndAlso Integer.TryParse(plage.Substring(3, 2), h)) Then
                            MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                        If PlanifDayHour <> "" Then PlanifDayHour &= "|"
                        PlanifDayHour &= plage & "-"

                        plage = lHoraires.Item("FinH", i).Value
                        If Not (plage.Length = 5 AndAlso (plage.Substring(2, 1) = ":") AndAlso Integer.TryParse(plage.Substring(0, 2), h) AndAlso Integer.TryParse(plage.Substring(3, 2), h)) Then
                            MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                        PlanifDayHour &= plage
                    End If
                Next
            Else
                ' Without advanced ranges both restrictions are cleared, and Load later treats two
                ' empty strings as advanced mode being off.
                PlanifDayHour = ""
                PlanifWeekDayName = ""
            End If
            'PARAMETRES MODE REGULIRE
            Prop.ExecutionType = ExecutionProperties.Exec_Type.Regulier
            Prop.FreqScan = CInt(tFreqScan.Text)
            Select Case cInterval.Text
                Case "heures" : Prop.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                Case "minutes" : Prop.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
                Case "secondes" : Prop.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
            End Select
            ' In regular mode ExecPlanifDay keeps weekday texts and PlanifTime keeps "start-end"
            ' ranges.
            Prop.ExecPlanifDay = PlanifWeekDayName
            Prop.PlanifTime = PlanifDayHour

        Else

            'MODE PLANIFIE
            Dim PlanifDayHour As String = ""

            'ON FAIT LES CONTROLES SUR LES HEURES
            Dim plage As String
            Dim h As Integer
            For i = 0 To lHoraires.Rows.Count - 1
                ' Blank time cells are ignored; the check just after the loop requires at least
                ' one valid time.
                If lHoraires.Item("DebH", i).Value <> "" Then
                    plage = lHoraires.Item("DebH", i).Value
                    If Not (plage.Length = 5 AndAlso (plage.Substring(2, 1) = ":") AndAlso Integer.TryParse(plage.Substring(0, 2), h) AndAlso Integer.TryParse(plage.Substring(3, 2), h)) Then
                        MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    If PlanifDayHour <> "" Then PlanifDayHour &= "|"
                    PlanifDayHour &= plage
                End If
            Next
            If PlanifDayHour = "" Then
                MsgBox("Veuillez définir au moins une heure d'exécution", MsgBoxStyle.Exclamation, Me.Text)
                Exit Sub
            End If

            'PAR QUOI ON DECLANCHE LE PLANIFIE : CHAQUE JOUR, MENSUEL, HEBDO OU UNE FOIS
            Select Case cPlanifName.Text
                Case "chaque jour"
                    Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour

                Case "chaque mois"
                    PlanifWeekDayName = ""
                    ' Each comma-separated entry is trimmed and must be nonempty, come back
                    ' unchanged from StrOnlyNums and lie in 1..31. For example, "1, 15 ,31" builds
                    ' "1|15|31|", while "1,,15" or "32" stops with a message.
                    For i = 0 To tPlanifDays.Text.Split(",").Length - 1
                        Dim m As String = tPlanifDays.Text.Split(",")(i).Trim()
                        If Not String.IsNullOrEmpty(m) Then
                            If Not (Objets.StrOnlyNums(m, False, False, False) <> m OrElse Int32.Parse(m) < 1 OrElse Int32.Parse(m) > 31) Then
                                PlanifWeekDayName &= m & "|"
                            Else
                                MsgBox("Veuillez définir des jours d'exécution valides (séparés par des vigules)", MsgBoxStyle.Exclamation, Me.Text)
                                Exit Sub
                            End If
                        Else
                            MsgBox("Veuillez définir des jours", MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If
                    Next
                    ' Drops the trailing "|" added after the last accepted day.
                    PlanifWeekDayName = PlanifWeekDayName.Substring(0, PlanifWeekDayName.Length - 1)
                    If PlanifWeekDayName = "" Then
                        MsgBox("Veuillez définir des jours d'exécution valides (séparés par des vigules)", MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    Else
                        Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                    End If

                Case "chaque semaine"
                    ' Weekly mode reuses the weekday string built at the top and requires at least
                    ' one checked day.
                    If PlanifWeekDayName = "" Then
                        MsgBox("Veuillez définir des jours d'exécution", MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    Else
                        Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                    End If

                Case "une fois"
                    Prop.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                    ' The chosen date is stored in ExecPlanifDay, the field Load reads back into
                    ' the date picker.
                    PlanifWeekDayName = cPlanifUneFois_Date.Value
            End Select

            'PARAMETRES MODE PLANIFIE
            Prop.ExecutionType = ExecutionProperties.Exec_Type.Planifié
            Prop.ExecPlanifDay = PlanifWeekDayName
            Prop.PlanifTime = PlanifDayHour
        End If

        ' Every validation failure exits before any Prop field is written, so the form stays open
        ' with Prop unchanged; only this path closes with OK.
        ValideReturn = True
        Close()
    End Sub
End Class
