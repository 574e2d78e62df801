''' <summary>
''' Minimal non-usercontrol metadata model for the remote/server RSS daemon.
''' This lets headless code work with remote observing defaults and metadata
''' without depending on SpectrumControl or MainForm.
''' </summary>
Public Class RemoteObservationMetadata
    Public Property Author As String = ""
    Public Property Observatory As String = ""
    Public Property Location As String = ""
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Notes As String = ""

    ''' <summary>
    ''' The default of -1 matches neither receiver code that ReceiverCount treats as dual, so unset
    ''' metadata reports one receiver.
    ''' </summary>
    Public Property ReceiverCode As Integer = -1
    Public Property ReceiverName As String = "Remote RSS"
    Public Property ChannelCount As Integer
    Public Property LowFrequencyHz As Double
    Public Property HighFrequencyHz As Double
    ''' <summary>
    ''' ToPreamble raises any value below 1 to 1, so a zero or negative maximum never reaches the
    ''' preamble.
    ''' </summary>
    Public Property MaximumValue As Integer = 4095

    Public Property ServerVersion As String = ""
    Public Property AntennaType As String = ""
    Public Property AntennaPolarization1 As String = ""
    Public Property AntennaPolarization2 As String = ""
    Public Property Banner1 As String = ""
    Public Property Banner2 As String = ""
    Public Property IsScanning As Boolean

    Public ReadOnly Property ReceiverCount As Integer
        Get
            ' Only codes 5 and 8 report two receivers; every other code reports one.
            Return If(ReceiverCode = 5 OrElse ReceiverCode = 8, 2, 1)
        End Get
    End Property

    Public ReadOnly Property IsReady As Boolean
        Get
            ' All three checks must pass: at least one channel, a positive low edge, and a high
            ' edge strictly above it.
            Return ChannelCount > 0 AndAlso LowFrequencyHz > 0.0 AndAlso HighFrequencyHz > LowFrequencyHz
        End Get
    End Property

    ''' <summary>
    ''' Band edges become center and span, e.g. 1,000,000 to 3,000,000 Hz gives center 2,000,000 and
    ''' span 2,000,000; IsReady is not consulted, so unset edges give zero center and span.
    ''' </summary>
    Public Function ToPreamble() As RssPreamble
        Return New RssPreamble With {
            .CenterFrequencyHz = (LowFrequencyHz + HighFrequencyHz) / 2.0,
            .SpanHz = HighFrequencyHz - LowFrequencyHz,
            .OffsetHz = 0.0,
            .ChannelCount = ChannelCount,
            .ReceiverCount = ReceiverCount,
            .MaximumValue = Math.Max(1, MaximumValue),
            .RawText = "Legacy remote RSS metadata"
        }
    End Function
End Class
