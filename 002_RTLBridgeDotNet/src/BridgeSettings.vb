''' <summary>
''' Bridge settings: receiver connection, tuning and spectrum processing
''' parameters.
''' </summary>
Friend Class BridgeSettings
    Public Property RtlHost As String
    Public Property RtlPort As Integer
    Public Property RssPort As Integer
    Public Property CenterFrequencyHz As Long
    Public Property OffsetHz As Long
    Public Property SampleRate As Integer
    ''' <summary>
    ''' Bins per line. Each chunk uses FftSize * 2 bytes, and the radix-2 FFT needs a power of
    ''' two.
    ''' </summary>
    Public Property FftSize As Integer
    Public Property Averages As Integer
    ''' <summary>Tuner gain in tenths of dB (e.g. 420 = 42.0 dB).</summary>
    Public Property GainTenthsDb As Integer
    Public Property TunerAgc As Boolean
    Public Property RtlAgc As Boolean
    Public Property DcBlocker As Boolean
    Public Property RemoveSpikes As Boolean
    ''' <summary>
    ''' UpdateProcessing raises this to at least 1.0. Bins above the previous line's mean times
    ''' this are flattened.
    ''' </summary>
    Public Property SpikeMultiple As Double
    Public Property DataScale As Double
End Class
