''' <summary>
''' Measures elapsed time in ticks from Start to Stop, or up to the current time while it is still
''' running. Running is detected by _StopTime being equal to _StartTime, which Start sets and Stop
''' breaks. With AutoReset, each read of Value restarts the timer, so successive reads give lap
''' times, and ValueSeconds and ToString count as reads too.
''' </summary>
Public Class clsChrono
    'Interne
    Private _StartTime As DateTime
    Private _StopTime As DateTime

    'Properties
    Private _AutoReset As Boolean = False
    Public Sub New(Optional ByVal pAutoStart As Boolean = False, Optional ByVal pAutoReset As Boolean = False)
        AutoReset = pAutoReset
        If pAutoStart Then Start()
    End Sub

    Public Sub Start()
        _StartTime = DateTime.Now
        _StopTime = _StartTime
    End Sub

    Public Sub [Stop]()
        _StopTime = Now
    End Sub

    Public ReadOnly Property Value As Long
        Get
            Dim EndTime As DateTime = DateTime.Now
            ' Once Stop has moved _StopTime away from _StartTime, the stop time is used instead of
            ' the current time.
            If _StopTime <> _StartTime Then EndTime = _StopTime
            Value = EndTime.Ticks - _StartTime.Ticks
            If _AutoReset Then Start()
        End Get
    End Property

    Public ReadOnly Property ValueSeconds() As Double
        Get
            ' Ticks are 100 ns, so 15,432,000 ticks / 10,000,000 gives 1.5432, which rounds to
            ' 1.54.
            Return Math.Round(Value / 10000000, 2)
        End Get
    End Property

    Public ReadOnly Property StartTime As DateTime
        Get
            Return _StartTime
        End Get
    End Property

    Public ReadOnly Property StopTime As DateTime
        Get
            Return _StopTime
        End Get
    End Property

    Overrides Function ToString() As String
        ' Stops a running timer, so Value stays fixed after ToString until Start is called again.
        If _StopTime = _StartTime Then [Stop]()
        Return _StartTime.ToString() + " -> " + _StopTime.ToString() + " = " + ValueSeconds.ToString + " secs"
    End Function

    Public Property AutoReset As Boolean
        Get
            Return _AutoReset
        End Get
        Set(value As Boolean)
            _AutoReset = value
        End Set
    End Property
End Class
