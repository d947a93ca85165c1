' Turns per-frame calls into two readouts over windows of at least half a second: the measured
' frame rate, and the rate drawing alone would allow. Each Record call counts one frame interval
' and adds the last draw duration; when a window completes both strings are refreshed and a new
' window starts. Until then, and after Reset, both read "--".
''' <summary>
''' Accumulates frame and draw time samples into FPS readouts.
''' </summary>
Friend NotInheritable Class FrameRateMeter
    Private Const SampleSeconds As Double = 0.5

    Private sampleStart As Long
    Private frameIntervals As Integer
    Private drawSeconds As Double
    Private actual As String = "--"
    Private estimated As String = "--"

    Public ReadOnly Property ActualText As String
        Get
            Return actual
        End Get
    End Property

    Public ReadOnly Property EstimatedText As String
        Get
            Return estimated
        End Get
    End Property

    Public ReadOnly Property HasSample As Boolean
        Get
            Return actual <> "--"
        End Get
    End Property

    Public Sub Reset()
        sampleStart = 0
        frameIntervals = 0
        drawSeconds = 0
        actual = "--"
        estimated = "--"
    End Sub

    Public Sub Record(lastDrawSeconds As Double)
        Dim now = Stopwatch.GetTimestamp()
        ' A zero start means no window yet; the first call only starts timing, since an
        ' interval needs two frames.
        If sampleStart = 0 Then
            sampleStart = now
            Return
        End If

        frameIntervals += 1
        drawSeconds += lastDrawSeconds

        Dim elapsed = CDbl(now - sampleStart) / Stopwatch.Frequency
        If elapsed < SampleSeconds Then
            Return
        End If

        ' E.g. 30 intervals in 0.5 s show 60; if those frames spent 0.1 s drawing, the
        ' estimate is 30 / 0.1 = 300.
        actual = CLng(frameIntervals / elapsed).ToString(
            System.Globalization.CultureInfo.InvariantCulture)
        ' With no recorded draw time the estimate stays "--" instead of dividing by zero.
        estimated = If(drawSeconds > 0,
            CLng(frameIntervals / drawSeconds).ToString(
                System.Globalization.CultureInfo.InvariantCulture),
            "--")
        sampleStart = now
        frameIntervals = 0
        drawSeconds = 0
    End Sub
End Class
