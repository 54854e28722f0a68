Option Strict Off
Option Explicit On
Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.XML
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
''' <summary>
''' Holds one task's schedule in one of two modes: a repeat interval limited to optional weekdays
''' and time windows, or fixed clock times on chosen days. It saves its own fields through
''' ISerializable so it can be written to and read back from SOAP XML.
''' </summary>
<Serializable()>
Public Class ExecutionProperties
    Implements System.Runtime.Serialization.ISerializable

    Enum Exec_Type
        Planifié = 1
        Regulier = 2
    End Enum

    Enum Interval_Type
        secondes = 1
        minutes = 2
        heures = 3
    End Enum

    Enum Planif_Type
        Une_fois = 1
        Chaque_mois = 2
        Chaque_jour = 3
        Chaque_semaine = 4
    End Enum

    ''' <summary>
    ''' Derived from the private IsPlanif flag. Setting any value other than Planifié switches the
    ''' object to the regular-interval mode.
    ''' </summary>
    Public Property ExecutionType() As Exec_Type
        Get
            If IsPlanif Then
                Return Exec_Type.Planifié
            Else
                Return Exec_Type.Regulier
            End If
        End Get
        Set(ByVal value As Exec_Type)
            If value = Exec_Type.Planifié Then
                Me.IsPlanif = True
            Else
                Me.IsPlanif = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Maps the stored French unit word in Freqtype to the enum. The setter writes the exact
    ''' strings the getter matches, so the two lists must stay in step with values already saved.
    ''' </summary>
    Public Property ExecIntervalType() As Interval_Type
        Get
            Select Case Freqtype
                Case "minute"
                    Return Interval_Type.minutes
                Case "heure"
                    Return Interval_Type.heures
                Case "seconde"
                    Return Interval_Type.secondes
            End Select
        End Get
        Set(ByVal value As Interval_Type)
            Select Case value
                Case Interval_Type.minutes
                    Freqtype = "minute"
                Case Interval_Type.heures
                    Freqtype = "heure"
                Case Interval_Type.secondes
                    Freqtype = "seconde"
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The setter writes "chaque semaines" with a trailing s, and the getter matches that same
    ''' spelling, so saved data uses it too.
    ''' </summary>
    Public Property ExecPlanifType() As Planif_Type
        Get
            Select Case PlanifType
                Case "une fois"
                    Return Planif_Type.Une_fois
                Case "chaque semaines"
                    Return Planif_Type.Chaque_semaine
                Case "chaque mois"
                    Return Planif_Type.Chaque_mois
                Case "chaque jour"
                    Return Planif_Type.Chaque_jour
            End Select
        End Get
        Set(ByVal value As Planif_Type)
            Select Case value
                Case Planif_Type.Une_fois
                    PlanifType = "une fois"
                Case Planif_Type.Chaque_semaine
                    PlanifType = "chaque semaines"
                Case Planif_Type.Chaque_mois
                    PlanifType = "chaque mois"
                Case Planif_Type.Chaque_jour
                    PlanifType = "chaque jour"
            End Select
        End Set
    End Property

    ''' <summary>
    ''' PlanifLe is untyped. In planned "once" mode it holds a Date. Otherwise it holds a
    ''' pipe-separated string: French weekday names such as "Lundi|Jeudi", or day-of-month numbers
    ''' such as "1|15".
    ''' </summary>
    Public Property ExecPlanifDay() As Object
        Get
            Return PlanifLe
        End Get
        Set(ByVal value As Object)
            PlanifLe = value
        End Set
    End Property

    Public LastExecution As Date
    Private IsPlanif As Boolean = False
    ''' <summary>
    ''' The defaults, 12 with unit "heure", mean a new or fallback object repeats every 12 hours.
    ''' </summary>
    Public FreqScan As Integer = 12
    Private Freqtype As String = "heure"
    Private PlanifType As String
    ''' <summary>
    ''' In regular mode this holds "HH:mm-HH:mm" windows separated by pipes. In planned mode it
    ''' holds plain "HH:mm" times separated by pipes. An empty value in regular mode means no time
    ''' restriction.
    ''' </summary>
    Public PlanifTime As String
    Private PlanifLe As Object

    ''' <summary>
    ''' Writes the seven fields under fixed keys that the deserializing constructor reads back. Any
    ''' exception is only printed, not rethrown.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("LastExecution", LastExecution)
            info.AddValue("IsPlanif", IsPlanif)
            info.AddValue("FreqScan", FreqScan)
            info.AddValue("Freqtype", Freqtype)
            info.AddValue("PlanifType", PlanifType)
            info.AddValue("PlanifTime", PlanifTime)
            info.AddValue("PlanifLe", PlanifLe)
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters here: IsPlanif and PlanifType must be restored before PlanifLe. ExecPlanifType
    ''' reads PlanifType, and together they decide whether PlanifLe is read as a Date or as a
    ''' string.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            LastExecution = info.GetDateTime("LastExecution")
            IsPlanif = info.GetBoolean("IsPlanif")
            FreqScan = info.GetInt32("FreqScan")
            Freqtype = info.GetString("Freqtype")
            PlanifType = info.GetString("PlanifType")
            PlanifTime = info.GetString("PlanifTime")
            If IsPlanif AndAlso ExecPlanifType = Planif_Type.Une_fois Then
                PlanifLe = info.GetDateTime("PlanifLe")
            Else
                PlanifLe = info.GetString("PlanifLe")
            End If
        Catch ex As Exception
            Debug.Print(ex.Message)
        End Try
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Serializes this object with SoapFormatter into memory and returns the bytes decoded as UTF-8
    ''' text. That text is the input FromXML expects.
    ''' </summary>
    Public Function ToXML() As String
        Dim obStream As New System.IO.MemoryStream
        Dim formatter As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter
        formatter.Serialize(obStream, Me)
        Return System.Text.Encoding.UTF8.GetString(obStream.ToArray())
    End Function

    Public Shared Function FromXML(ByVal sXML As String) As ExecutionProperties
        Try
            Dim formatter As New System.Runtime.Serialization.Formatters.Soap.SoapFormatter()
            sXML = sXML.Replace(" xsi:type=""xsd:dateTime""", "") ' Mono cannot read typed dates; as text, GetDateTime converts them
            ' The buffer holds twice the character count plus one byte, and the stream wraps the
            ' whole buffer.
            Dim bytes(0 To (2 * sXML.Length())) As Byte
            System.Text.Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, bytes, 0)
            Dim obStream As New System.IO.MemoryStream(bytes)
            formatter.TypeFormat = System.Runtime.Serialization.Formatters.FormatterTypeStyle.XsdString
            Return formatter.Deserialize(obStream)
        Catch ex As Exception
            ' Any parse failure yields a default object, which repeats every 12 hours with no day
            ' or time limits.
            Return New ExecutionProperties
        End Try
    End Function

    Public Function isExecutable() As Boolean
        ' The clamp changes the stored LastExecution itself, so an unset date becomes 1980-01-01
        ' before any interval is added to it.
        If LastExecution < New Date(1980, 1, 1) Then
            LastExecution = New Date(1980, 1, 1)
        End If

        Dim conjourexc As Boolean = False
        Dim convaltime As Boolean = False

        If Not IsPlanif Then
            ' Regular mode checks three things: today's weekday is allowed, the current minute
            ' falls inside a window, and the interval has elapsed. An empty day list allows every
            ' day.
            If (Not Me.PlanifLe Is Nothing AndAlso Me.PlanifLe.ToString <> "") Then
                conjourexc = False
                Dim exccount As Integer
                exccount = PlanifLe.Split("|").Length
                For lx As Integer = 0 To exccount - 1
                    Dim laday As String = PlanifLe.Split("|")(lx)
                    Dim lejour As DayOfWeek
                    Select Case laday
                        Case "Lundi"
                            lejour = DayOfWeek.Monday
                        Case "Mardi"
                            lejour = DayOfWeek.Tuesday
                        Case "Mercredi"
                            lejour = DayOfWeek.Wednesday
                        Case "Jeudi"
                            lejour = DayOfWeek.Thursday
                        Case "Vendredi"
                            lejour = DayOfWeek.Friday
                        Case "Samedi"
                            lejour = DayOfWeek.Saturday
                        Case "Dimanche"
                            lejour = DayOfWeek.Sunday
                    End Select
                    If lejour = Now.DayOfWeek Then
                        conjourexc = True
                        Exit For
                    End If
                Next
            Else
                conjourexc = True
            End If

            If conjourexc Then
                convaltime = False
                If PlanifTime <> "" Then
                    Dim exccount As Integer = PlanifTime.Split("|".ToCharArray).Length
                    ' Both times use the fixed date 1950-01-01 and drop the seconds, so only hour
                    ' and minute are compared.
                    Dim timenow As New Date(1950, 1, 1, Format(Now, "HH"), Format(Now, "mm"), 0)
                    For lx As Integer = 0 To exccount - 1
                        Dim excnow As String = PlanifTime.Split("|")(lx)
                        Dim tstrgexcde As String = excnow.Split("-")(0)
                        Dim texcde As New Date(1950, 1, 1, CInt(tstrgexcde.Substring(0, tstrgexcde.IndexOf(":"))), CInt(tstrgexcde.Substring(tstrgexcde.IndexOf(":") + 1)), 0)
                        Dim tstrgexcfi As String = excnow.Split("-")(1)
                        Dim texcfi As New Date(1950, 1, 1, CInt(tstrgexcfi.Substring(0, tstrgexcfi.IndexOf(":"))), CInt(tstrgexcfi.Substring(tstrgexcfi.IndexOf(":") + 1)), 0)
                        ' Both bounds are exclusive. With the window "08:00-12:00", 10:30 matches
                        ' but exactly 08:00 does not. A window only matches when its start is
                        ' earlier than its end.
                        If texcde < timenow AndAlso timenow < texcfi Then
                            convaltime = True
                            Exit For
                        End If
                    Next
                Else
                    convaltime = True
                End If
            End If

            If conjourexc And convaltime Then
                Dim nextexcdate As Date
                ' The next run is LastExecution plus FreqScan in the stored unit. For example, a
                ' last run at 09:00 with 12 heures gives 21:00, and the method returns True only
                ' once Now is past 21:00.
                Select Case Me.ExecIntervalType
                    Case Interval_Type.heures
                        nextexcdate = Me.LastExecution.AddHours(Me.FreqScan)
                    Case Interval_Type.minutes
                        nextexcdate = Me.LastExecution.AddMinutes(Me.FreqScan)
                    Case Interval_Type.secondes
                        nextexcdate = Me.LastExecution.AddSeconds(Me.FreqScan)
                End Select
                If nextexcdate < Now Then Return True
            End If

        Else
            Select Case Me.ExecPlanifType
                Case Planif_Type.Chaque_jour
                    conjourexc = True
                ' Day numbers are compared as text against Now.Day.ToString, which has no leading
                ' zero. So "5" matches the 5th of the month.
                Case Planif_Type.Chaque_mois
                    Dim exccount As Integer
                    exccount = PlanifLe.Split("|").Length
                    For lx As Integer = 0 To exccount - 1
                        Dim laday As String = PlanifLe.Split("|")(lx)
                        If laday = Now.Day.ToString Then
                            conjourexc = True
                            Exit For
                        End If
                    Next
                Case Planif_Type.Chaque_semaine
                    Dim exccount As Integer
                    exccount = PlanifLe.Split("|").Length
                    For lx As Integer = 0 To exccount - 1
                        Dim laday As String = PlanifLe.Split("|")(lx)
                        Dim lejour As DayOfWeek
                        Select Case laday
                            Case "Lundi"
                                lejour = DayOfWeek.Monday
                            Case "Mardi"
                                lejour = DayOfWeek.Tuesday
                            Case "Mercredi"
                                lejour = DayOfWeek.Wednesday
                            Case "Jeudi"
                                lejour = DayOfWeek.Thursday
                            Case "Vendredi"
                                lejour = DayOfWeek.Friday
                            Case "Samedi"
                                lejour = DayOfWeek.Saturday
                            Case "Dimanche"
                                lejour = DayOfWeek.Sunday
                        End Select
                        If lejour = Now.DayOfWeek Then
                            conjourexc = True
                            Exit For
                        End If
                    Next
                Case Planif_Type.Une_fois
                    ' Both dates are formatted as dd/MM/yyyy strings, so only the calendar day is
                    ' compared, not the time.
                    If Format(Me.ExecPlanifDay, "dd/MM/yyyy") = Format(Now, "dd/MM/yyyy") Then conjourexc = True
            End Select

            ' Each "HH:mm" entry becomes a time on today's date. An entry triggers when it has
            ' already passed and is later than LastExecution. For example, with "08:00|14:00" and
            ' a last run at 08:05, the check at 14:10 returns True for the 14:00 slot.
            If conjourexc Then
                Dim excount As Integer = PlanifTime.Split("|".ToCharArray).Length
                Dim timenow As New Date(1950, 1, 1, Format(Now, "HH"), Format(Now, "mm"), 0)
                For lx As Integer = 0 To excount - 1
                    Dim excnow As String = PlanifTime.Split("|")(lx)
                    Dim ctexc As New Date(Now.Year, Now.Month, Now.Day, CInt(excnow.Substring(0, excnow.IndexOf(":"))), CInt(excnow.Substring(excnow.IndexOf(":") + 1)), 0)
                    If ctexc <= Now And ctexc > Me.LastExecution Then Return True
                Next
            End If
            Return False
        End If

        ' Reached only in regular mode when a day, time window or interval check fails.
        Return False

    End Function

    ''' <summary>
    ''' Builds a French description of the schedule. Every list is joined with separators, and the
    ''' last separator is then cut off.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim str As String = ""
        If IsPlanif Then
            Select Case Me.ExecPlanifType
                Case Planif_Type.Chaque_jour
                    str = "Chaque jour"
                Case Planif_Type.Chaque_mois
                    str = "Chaque mois"
                Case Planif_Type.Chaque_semaine
                    str = "Chaque semaine"
                Case Planif_Type.Une_fois
                    ' CDate assumes that PlanifLe holds a date value in "once" mode.
                    str = "Une fois le " & Format(CDate(Me.ExecPlanifDay), "dd/MM/yyyy")
            End Select

            If Me.ExecPlanifType = Planif_Type.Chaque_mois OrElse Me.ExecPlanifType = Planif_Type.Chaque_semaine Then
                Dim onbmois As Integer = Me.PlanifLe.Split("|").Length
                str &= " le(s) "
                For i As Integer = 0 To onbmois - 1
                    Dim amois As String = Me.PlanifLe.Split("|")(i)
                    str &= amois & ","
                Next
                ' Removes the comma left after the last day.
                str = str.Substring(0, str.Length - 1)
            End If

            str &= " à "
            Dim nbheureplanif As Integer = Me.PlanifTime.Split("|").Length
            For j As Integer = 0 To nbheureplanif - 1
                Dim lheureplanif As String = Me.PlanifTime.Split("|")(j)
                str &= lheureplanif & ","
            Next
            ' Removes the comma left after the last time, for example giving "Chaque jour à
            ' 08:00,14:00".
            str = str.Substring(0, str.Length - 1)
        Else
            ' Adds an "s" to the stored singular unit, so the defaults read "Toutes les 12
            ' heures".
            str = "Toutes les " & Me.FreqScan.ToString & " " & Me.Freqtype & "s"

            If Not Me.PlanifLe Is Nothing AndAlso Me.PlanifLe.ToString <> "" Then
                Dim onbjour As Integer = Me.PlanifLe.Split("|").Length
                str &= " les "
                For i As Integer = 0 To onbjour - 1
                    Dim ajour As String = Me.PlanifLe.Split("|")(i)
                    str &= ajour & ","
                Next
                str = str.Substring(0, str.Length - 1)
            End If

            If Me.PlanifTime <> "" Then
                Dim nbheureex As Integer = Me.PlanifTime.Split("|").Length
                str &= " de "
                For j As Integer = 0 To nbheureex - 1
                    Dim lheureex As String = Me.PlanifTime.Split("|")(j)
                    Dim heuredeb As String = lheureex.Split("-")(0)
                    Dim heurefin As String = lheureex.Split("-")(1)
                    str &= heuredeb & " à " & heurefin & " et de "
                Next
                ' Each window appends " et de ", which is 7 characters, so the last one is cut
                ' off. For example, two windows give "de 08:00 à 12:00 et de 14:00 à 18:00".
                str = str.Substring(0, str.Length - 7)
            End If
        End If
        Return str
    End Function
End Class
