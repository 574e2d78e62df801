' Holds every spectrograph setting as an auto-implemented property with a default initializer,
' covering station identity, display and annotation, receiver back ends, network client and server
' links, scheduling, clock and calibration. Initializers run when an instance is constructed, so
' the path and date defaults reflect the machine and the day at that moment. Copy returns a
' member-by-member clone, and because every property is a value type or an immutable String, the
' clone can be edited without changing the original.
Imports System.IO

''' <summary>
''' Store of spectrograph program options.
''' </summary>
Public Class SpectrographOptions
    Public Property ObservatoryName As String = ""
    Public Property Observer As String = ""
    Public Property EmailAddress As String = ""
    Public Property Location As String = ""
    Public Property Latitude As String = ""
    Public Property Longitude As String = ""
    Public Property TimeZone As String = ""
    Public Property Antenna As String = ""
    ''' <summary>
    ''' Decimal properties with no initializer, such as these two antenna angles, start at 0.
    ''' </summary>
    Public Property AntennaElevation As Decimal
    Public Property AntennaAzimuth As Decimal
    ''' <summary>
    ''' Both polarization settings share the same default text, "Mixed".
    ''' </summary>
    Public Property Polarization1 As String = "Mixed"
    Public Property Polarization2 As String = "Mixed"
    Public Property DataDirectory As String = ""
    Public Property LastSpsDirectory As String = ""
    Public Property AnnotationFontName As String = "Segoe UI"
    Public Property AnnotationFontSize As Single = 9
    ''' <summary>
    ''' Font style and colour are kept as Integers rather than as FontStyle and Color objects. The
    ''' style holds the enum's numeric value and the colour holds its 32-bit ARGB value, which
    ''' Color.FromArgb can turn back into a Color.
    ''' </summary>
    Public Property AnnotationFontStyle As Integer = FontStyle.Regular
    Public Property AnnotationColorArgb As Integer = Color.White.ToArgb
    Public Property ShowAnnotations As Boolean = True
    ''' <summary>
    ''' Both banner lines default to the literal token "&lt;DATE&gt;" rather than to an actual date.
    ''' </summary>
    Public Property BannerText1 As String = "<DATE>"
    Public Property BannerText2 As String = "<DATE>"
    Public Property ImageFormat As String = "PNG"
    Public Property AppendObservatoryName As Boolean = True
    Public Property SaveClientSessions As Boolean = True
    Public Property UseCorrection As Boolean
    Public Property CorrectionFilePath As String = ""
    Public Property ReceiverName As String = "FSX - 10 bit"
    Public Property RebuildFullViewOnResize As Boolean
    Public Property ShowNormalizeControls As Boolean = True
    Public Property NormalizeSweepCount As Integer = 10
    Public Property ColorFilePath As String = ""
    Public Property ColorGain1 As Decimal = 1
    Public Property ColorGain2 As Decimal = 1
    Public Property ColorOffset1 As Decimal = 0
    Public Property ColorOffset2 As Decimal = 0
    Public Property ClientHost As String = "127.0.0.1"
    Public Property ClientPort As Integer = 8888
    Public Property ServerDirectoryUrl As String = "http://specdirectory.example/cgi-bin/specpipe.cgi"
    Public Property ServerPublicAddress As String = ""
    Public Property ServerPort As Integer = 3627
    Public Property MaximumServerClients As Integer = 10
    Public Property MakeServerPublic As Boolean
    Public Property SkyPipeEnabled As Boolean
    Public Property SkyPipeHost As String = "127.0.0.1"
    Public Property SkyPipePort As Integer = 1377
    Public Property SkyPipeAverageSpectrum As Boolean = True
    Public Property SkyPipeSelectionIsFrequency As Boolean
    Public Property SkyPipeSelectedValue As Decimal = 1
    Public Property JisEnabled As Boolean
    Public Property JisHost As String = "127.0.0.1"
    Public Property JisPort As Integer = 4711
    Public Property JisProgramPath As String = "C:\Program Files (x86)\Radio Jupiter Pro 3\RJPro.exe"
    Public Property JisFields As String = "CML3 IOPHASE LMST"
    Public Property JisShowInBanner As Boolean = True
    Public Property JisAnnotateAutomatically As Boolean
    Public Property SerialComPort As Integer = 1
    ''' <summary>
    ''' FSX defaults cover 18 to 28 MHz, a 10 MHz span, split across 200 channels.
    ''' </summary>
    Public Property FsxLowerFrequencyMHz As Decimal = 18
    Public Property FsxUpperFrequencyMHz As Decimal = 28
    Public Property FsxChannelCount As Integer = 200
    Public Property FsxSweepDelay As Integer = 35
    Public Property IcomComPort As Integer = 1
    Public Property Rx888ServiceIp As String = "127.0.0.1"
    Public Property Rx888ServicePort As Integer = 8888
    ''' <summary>
    ''' Resolved from AppContext.BaseDirectory when the object is constructed, so the default points
    ''' into an RX888 folder beside the running program, for example
    ''' &lt;base&gt;\RX888\RX888toRSS.exe.
    ''' </summary>
    Public Property Rx888ServicePath As String = Path.Combine(AppContext.BaseDirectory, "RX888", "RX888toRSS.exe")
    Public Property RadioBridgeIp As String = "127.0.0.1"
    Public Property RadioBridgePort As Integer = 8888
    Public Property RadioBridgePath As String = ""
    Public Property NetworkStreamIp As String = "127.0.0.1"
    Public Property NetworkStreamPort As Integer = 8888
    Public Property NetworkStreamPath As String = ""
    Public Property RtlWideSpectrumIp As String = "127.0.0.1"
    Public Property RtlWideSpectrumPort As Integer = 8888
    Public Property RtlWideSpectrumPath As String = ""
    Public Property RtlWideTuner As String = "R820T"
    Public Property RtlWideGainDb As Decimal = 28
    Public Property RtlWideLowerFrequencyMHz As Decimal = 100
    Public Property RtlWideBandwidthMode As Integer
    Public Property RtlWideSpikeRemoval As Boolean
    Public Property RtlWideOutputMode As String = "Voltage"
    Public Property RtlWideChannelCount As Integer = 240
    Public Property RtlWidePostFftGain As Decimal = 500
    Public Property SdrPlayIp As String = "127.0.0.1"
    Public Property SdrPlayPort As Integer = 8888
    Public Property SdrPlayServicePath As String = ""
    ''' <summary>
    ''' Built under the current user's Documents folder at construction time, so the default differs
    ''' per user account.
    ''' </summary>
    Public Property SdrPlayConfigFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments),
                                                               "Radio-Sky", "Spectrograph", "SDRPlay", "RSP1B_Default.config")
    Public Property ScheduleEnabled As Boolean
    Public Property ScheduleRunDaily As Boolean
    Public Property ScheduleUseLocalTime As Boolean = False
    ''' <summary>
    ''' Date.Today is read when the object is created, so the default schedule window runs from
    ''' midnight to 01:00 of that day. An instance created on any day gets that day at 00:00 as
    ''' start and that day at 01:00 as end.
    ''' </summary>
    Public Property ScheduleStart As DateTime = Date.Today
    Public Property ScheduleEnd As DateTime = Date.Today.AddHours(1)
    Public Property UpdateInterval As Integer = 200
    Public Property ProgramPriority As String = "Normal"
    Public Property SessionLogUseUtc As Boolean = True
    Public Property DisplayMilliseconds As Boolean
    Public Property UseSntpClock As Boolean
    Public Property SntpTimeServer As String = "pool.ntp.org"
    Public Property ResetSystemClockBeforeObservation As Boolean
    Public Property CalibrationComPort As Integer = 1
    Public Property CalibrationRunAfterObservationStart As Boolean
    Public Property CalibrationDelayMinutes As Decimal = 10
    Public Property CalibrationUnattenuatedTemperatureK As Decimal = 100000000
    Public Property CalibrationRelayIsLatching As Boolean
    Public Property CalibrationStepDurationSeconds As Integer = 10
    Public Property CalibrationLossDb As Decimal
    Public Property CalibrationMinimumAttenuationDb As Decimal
    Public Property LastCalibrationFile As String = ""
    Public Property DefaultCalibrationFile As String = ""
    Public Property LastSettingsPage As String = "general"

    ''' <summary>
    ''' Creates a copy of this object
    ''' </summary>
    ''' <returns>copied object</returns>
    Public Function Copy() As SpectrographOptions
        ' MemberwiseClone copies each backing field directly. Every property here is a number,
        ' Boolean, DateTime or String, so the copy shares no mutable state and edits to it never
        ' affect this instance.
        Return DirectCast(Me.MemberwiseClone(), SpectrographOptions)
    End Function

End Class
