' Holds the shared receiver settings and turns the selected frequency range into an ExportPlan of
' contiguous FFT bins. Output bits, offset, gain and integration time go through Volatile reads
' and writes, and their setters clamp incoming values. CreateExportPlan reads InputMode and the
' start/stop frequencies at call time. In Tuner mode it centres the bins on the tuner IF, and in
' Direct mode it maps the frequencies straight to bins. The plan caps output channels at
' MaximumRssChannels.
Imports System.Threading

Friend Module Rx888OperatingSettings

    ' The RX888 is always sampled at 64 MS/s. Every input signal passes
    ' through the 32 MHz FFT. The V/H Tuner and R38/Direct paths therefore differ
    ' only in which sampled FFT bins are converted to RSS channels:
    '   V / Tuner: 4.57 MHz IF plus or minus half the requested span, span <= 9 MHz
    '   H / Direct: 0 to 32 MHz directly from the 32 MHz FFT
    Friend Const SampleRate As Double = 64000000.0
    ''' <summary>
    ''' The plan's OutputChannelCount never exceeds this, while InputBinCount may be larger.
    ''' </summary>
    Friend Const MaximumRssChannels As Integer = 512
    Friend Const TunerIfMhz As Double = 4.57
    Friend Const MaximumTunerSpanMhz As Double = 9.0
    ''' <summary>
    ''' These plain auto-properties have no clamping or Volatile access; CreateExportPlan validates
    ''' them instead.
    ''' </summary>
    Friend Property InputMode As ReceiverInputMode = ReceiverInputMode.Direct
    Friend Property StartFrequencyMhz As Double = 6.0
    Friend Property StopFrequencyMhz As Double = 13.984375
    Friend Property AttenuationSteps As UShort = 6US
    Friend Property VgaSetting As UShort = 150US
    ''' <summary>
    ''' These backing fields are accessed only through Volatile.Read or Volatile.Write in the
    ''' properties below.
    ''' </summary>
    Private outputBitsValue As Integer = 16
    Private outputOffsetValue As Integer = -15500
    Private outputGainValue As Double = 3.2
    Private integrationTimeMsValue As Double = 102.4
    Friend Property IntegrationTimeMs As Double
        Get
            Return Volatile.Read(integrationTimeMsValue)
        End Get
        Set
            ' Values are clamped to 1 ms through 60000 ms.
            Volatile.Write(integrationTimeMsValue,
                           Math.Max(1.0, Math.Min(60000.0, Value)))
        End Set
    End Property

    Friend ReadOnly Property BuffersPerRssUpdate As Integer
        Get
            ' The divisor 65536 matches the 65536 16-bit samples in each 131072-byte pipeline
            ' buffer. For the default 102.4 ms, 102.4 × 64e6 / 65536 / 1000 gives 100 buffers.
            ' CInt rounds the result, and short times are held at a minimum of 1.
            Return Math.Max(1,
                            CInt(IntegrationTimeMs * SampleRate / 65536.0 / 1000.0))
        End Get
    End Property

    Friend Enum ReceiverInputMode
        Direct = 0
        Tuner = 1
    End Enum


    Friend Property OutputBits As Integer
        Get
            Return Volatile.Read(outputBitsValue)
        End Get
        Set
            ' Any value other than 16 is stored as 12.
            Volatile.Write(outputBitsValue, If(Value = 16, 16, 12))
        End Set
    End Property

    Friend ReadOnly Property MaximumOutputValue As Integer
        Get
            Return If(OutputBits = 16, 65535, 4095)
        End Get
    End Property

    Friend ReadOnly Property MaximumOutputOffset As Integer
        Get
            ' The offset range is ±32768 for 16-bit output and ±2048 for 12-bit output.
            Return If(OutputBits = 16, 2048 * 16, 2048)
        End Get
    End Property

    Friend Property OutputOffset As Integer
        Get
            Return Volatile.Read(outputOffsetValue)
        End Get
        Set
            ' The clamp uses OutputBits at the moment of assignment. A value stored under 16-bit
            ' output, such as the default -15500, is kept unchanged if OutputBits later becomes
            ' 12.
            Dim limit = MaximumOutputOffset
            Volatile.Write(outputOffsetValue,
                           Math.Max(-limit, Math.Min(limit, Value)))
        End Set
    End Property

    Friend Property OutputGain As Double
        Get
            Return Volatile.Read(outputGainValue)
        End Get
        Set
            ' Gain is clamped to 0.1 through 16.
            Volatile.Write(outputGainValue,
                           Math.Max(0.1, Math.Min(16.0, Value)))
        End Set
    End Property

    ''' <summary>
    ''' FirstBin and InputBinCount locate the FFT bins to read. StartFrequencyHz and StopFrequencyHz
    ''' hold the user-requested frequencies, which in Tuner mode differ from the bins' own
    ''' frequencies. InvertInputSpectrum is set only in Tuner mode.
    ''' </summary>
    Friend NotInheritable Class ExportPlan
        Friend Property FirstBin As Integer
        Friend Property InputBinCount As Integer
        Friend Property OutputChannelCount As Integer
        Friend Property StartFrequencyHz As Double
        Friend Property StopFrequencyHz As Double
        Friend Property InvertInputSpectrum As Boolean

        Friend ReadOnly Property CenterFrequencyHz As Integer
            Get
                ' CInt rounds half to even. The default 6 to 13.984375 MHz range gives 9992187.5
                ' Hz, stored as 9992188, and a SpanHz of 7984375.
                Return CInt((StartFrequencyHz + StopFrequencyHz) / 2.0)
            End Get
        End Property

        Friend ReadOnly Property SpanHz As Integer
            Get
                Return CInt(StopFrequencyHz - StartFrequencyHz)
            End Get
        End Property
    End Class

    Friend Function CreateExportPlan() As ExportPlan
        ' Bin indices below are frequencies divided by this width, which is the sample rate over
        ' the FFT length.
        Const binWidthHz As Double = SampleRate / SingleFft.FftSize

        ' This check runs before the mode branch, so both modes reject an empty or reversed range.
        If StopFrequencyMhz <= StartFrequencyMhz Then
            Throw New ArgumentException(
                "Stop frequency must be greater than start frequency.")
        End If

        Dim firstBin As Integer
        Dim lastBin As Integer
        Dim invertSpectrum As Boolean

        If InputMode = ReceiverInputMode.Tuner Then
            ' V / Tuner frequencies follow the FiFi "Zoom In Mountain" convention:
            ' the tuner hardware has a 4.57 MHz IF, and values below the IF identify
            ' mirrored input bins.
            If StartFrequencyMhz < 32.0 OrElse StopFrequencyMhz > 1700.0 Then
                Throw New ArgumentOutOfRangeException(
                    "Frequency range",
                    "V / Tuner frequencies must lie between 32 and 1700 MHz.")
            End If

            Dim requestedSpanMhz = StopFrequencyMhz - StartFrequencyMhz
            If requestedSpanMhz > MaximumTunerSpanMhz Then
                Throw New ArgumentOutOfRangeException(
                    "Frequency range",
                    $"V / Tuner span is presently limited to {MaximumTunerSpanMhz:F1} MHz.")
            End If

            ' The bins are centred on the 4.57 MHz IF. For a 5 MHz span, the input runs from 2.07
            ' MHz to 7.07 MHz, whatever the RF start.
            Dim inputStartHz = (TunerIfMhz - requestedSpanMhz / 2.0) * 1000000.0
            Dim inputStopHz = (TunerIfMhz + requestedSpanMhz / 2.0) * 1000000.0
            ' Ceiling on the start and Floor on the stop keep every chosen bin inside the range.
            firstBin = CInt(Math.Ceiling(inputStartHz / binWidthHz))
            lastBin = CInt(Math.Floor(inputStopHz / binWidthHz))
            invertSpectrum = True
        Else
            firstBin = CInt(Math.Ceiling(StartFrequencyMhz * 1000000.0 / binWidthHz))
            lastBin = CInt(Math.Floor(StopFrequencyMhz * 1000000.0 / binWidthHz))

            ' A negative first bin comes only from a negative start frequency. The upper limit
            ' allows up to bin 2048.
            If firstBin < 0 OrElse lastBin > 2048 Then
                Throw New ArgumentOutOfRangeException(
                    "Frequency range",
                    "H / Direct frequencies must lie between 0 and 32 MHz.")
            End If
        End If

        ' This happens when the whole range falls between two bin centres, even though stop is
        ' greater than start.
        If lastBin < firstBin Then
            Throw New ArgumentException(
                "Stop frequency must be greater than start frequency by at least one FFT bin.")
        End If

        Dim inputBinCount = lastBin - firstBin + 1

        Return New ExportPlan() With {
            .FirstBin = firstBin,
            .InputBinCount = inputBinCount,
            .OutputChannelCount = Math.Min(inputBinCount, MaximumRssChannels),
            .StartFrequencyHz = StartFrequencyMhz * 1000000.0,
            .StopFrequencyHz = StopFrequencyMhz * 1000000.0,
            .InvertInputSpectrum = invertSpectrum
        }
    End Function

End Module
