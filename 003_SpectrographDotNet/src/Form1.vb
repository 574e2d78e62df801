' Main window state for a spectrograph viewer that handles live receiver streams, playback of SPS
' files and automatic receiver calibration. The constructor sets things up in a fixed order: it
' loads the saved options, copies the colour gain and offset settings, and loads the colour
' palette, falling back to the default file if that fails. It then starts the session log, builds
' the controls, registers the window, subscribes to the settings, SkyPipe, calibrator and JIS
' events, and configures the calibrator serial port. A client-only window stops there and shows
' the remote server directory once it appears. A stand-alone window goes on to start its SkyPipe
' and JIS services and logs the program start.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Set once in the constructor; when True the constructor returns before UpdateSkyPipeServer,
    ''' UpdateJisClient and the stand-alone start log entry.
    ''' </summary>
    Private ReadOnly clientOnlyInstance As Boolean
    Private ReadOnly display As New VB6PictureBox
    Private ReadOnly frequencyAxis As New FrequencyAxisControl
    Private ReadOnly timeAxis As New TimeAxisControl
    Private ReadOnly metadata As New Label
    Private ReadOnly bannerLine1 As New Label
    Private ReadOnly bannerLine2 As New Label
    Private ReadOnly cameraButton As New Button
    Private ReadOnly chartLayout As New TableLayoutPanel
    ''' <summary>
    ''' Initial status text shown before any file or stream is loaded.
    ''' </summary>
    Private ReadOnly coordinates As New ToolStripStatusLabel("Open an SPS file to begin.")
    Private ReadOnly scheduleStatus As New ToolStripStatusLabel
    Private ReadOnly progressBar As New ToolStripProgressBar
    Private ReadOnly receiverChoice As New ComboBox
    Private ReadOnly displayReceiverLabel As New Label
    Private ReadOnly gainControl As New NumericUpDown
    Private ReadOnly offsetControl As New NumericUpDown
    Private ReadOnly normalizeButton As New Button
    Private ReadOnly normalizeSweepCountControl As New NumericUpDown
    Private ReadOnly normalizeSweepLabel As New Label
    Private ReadOnly normalizeRebuildTimer As New Timer With {.Interval = 250}
    ''' <summary>
    ''' Starts with the same mode name that currentModeName holds, "Stand Alone".
    ''' </summary>
    Private ReadOnly modeMenu As New ToolStripMenuItem("Mode: Stand Alone")
    Private ReadOnly configuredReceiverMenu As New ToolStripMenuItem
    Private ReadOnly showAnnotationsMenuItem As New ToolStripMenuItem("Show &Annotations")
    Private ReadOnly localRadioStartButton As New Button
    Private ReadOnly clientDisconnectButton As New Button
    Private ReadOnly liveFirstButton As New Button
    Private ReadOnly livePreviousButton As New Button
    Private ReadOnly livePausePlayButton As New Button
    Private ReadOnly liveNextButton As New Button
    Private ReadOnly liveLastButton As New Button
    Private ReadOnly timeNavigatorButton As New Button
    Private ReadOnly fullViewButton As New Button
    Private ReadOnly liveScaleText As New TextBox
    Private ReadOnly liveNavigationPanel As New FlowLayoutPanel
    Private ReadOnly rssClient As New RssTcpClient
    Private sdrPlayControlWindow As SdrPlayControlForm
    Private ReadOnly fsxReceiver As New FsxSerialReceiver
    Private ReadOnly remoteClient As New RssRemoteClient
    Private ReadOnly legacyServer As New RssLegacyServer
    Private ReadOnly skyPipeServer As New SkyPipeUdsServer
    Private ReadOnly jisClient As New JisClient
    Private ReadOnly calibratorSerial As New CalibratorSerialService
    Private autoCalibrationActive As Boolean
    Private autoCalibrationIteration As Integer
    Private Const AutoCalibrationMaximumIterations As Integer = 120
    Private Const AutoMaximumOffsetCorrections As Integer = 24
    Private Const AutoMaximumGainCorrections As Integer = 8
    Private Const AutoMaximumCompressionAttenuationDb As Double = 12
    Private autoAttenuation As Double
    Private autoOffset As Double
    Private autoGain As Double
    Private autoOriginalAttenuation As Double
    Private autoOriginalOffset As Double
    Private autoOriginalGain As Double
    Private autoBestAttenuation As Double
    Private autoBestOffset As Double
    Private autoBestGain As Double
    ''' <summary>
    ''' Starts at positive infinity, so any finite score is lower than it.
    ''' </summary>
    Private autoBestScore As Double = Double.PositiveInfinity
    Private autoBestLow As Double
    Private autoBestMiddle As Double
    Private autoBestCompressionPoint As Double
    Private autoBestHigh As Double
    Private autoBestCompression As Double
    ''' <summary>
    ''' NaN marks "no previous value"; every comparison with NaN is False, so a test for it has to
    ''' use Double.IsNaN.
    ''' </summary>
    Private autoPreviousGain As Double = Double.NaN
    Private autoPreviousLowerSlope As Double = Double.NaN
    Private autoTuneStage As AutomaticTuneStage
    Private autoStageAfterOffset As AutomaticTuneStage
    Private autoOffsetCorrections As Integer
    ''' <summary>
    ''' Both offset search steps start at 0.25.
    ''' </summary>
    Private autoOffsetSearchStep As Double = 0.25
    Private autoOffsetSaturatedSearchStep As Double = 0.25
    ''' <summary>
    ''' NaN here and in the next five fields means the offset search has not recorded that point
    ''' yet.
    ''' </summary>
    Private autoOffsetLastClipped As Double = Double.NaN
    Private autoOffsetLastSaturated As Double = Double.NaN
    Private autoOffsetFirstMeasurable As Double = Double.NaN
    Private autoOffsetBinarySearch As Boolean
    Private autoOffsetBinaryLow As Double = Double.NaN
    Private autoOffsetBinaryHigh As Double = Double.NaN
    Private autoGainCorrections As Integer
    Private autoCompressionRestarts As Integer
    Private autoCalibrationTracePath As String = ""
    Private autoAttenuationTrialActive As Boolean
    Private autoTrialPreviousAttenuation As Double
    Private autoTrialPreviousOffset As Double
    Private autoTrialPreviousGain As Double
    Private autoTrialPreviousWeakAdc As Double
    Private autoTrialPoint2 As Double
    Private autoTrialPoint12 As Double
    Private autoTrialSlopeRatio As Double
    Private autoBridgeName As String = "receiver bridge"
    Private autoAttenuationMinimum As Double
    ''' <summary>
    ''' Default attenuation range is 0 to 59 in steps of 1.
    ''' </summary>
    Private autoAttenuationMaximum As Double = 59
    Private autoAttenuationStep As Double = 1
    ''' <summary>
    ''' Default offset range is ±100000 with a step of 1E-8.
    ''' </summary>
    Private autoOffsetMinimum As Double = -100000
    Private autoOffsetMaximum As Double = 100000
    Private autoOffsetStep As Double = 0.00000001
    Private autoOffsetAdcScale As Double
    ''' <summary>
    ''' Gain defaults to the range 1E-6 to 1000, so it stays positive.
    ''' </summary>
    Private autoGainMinimum As Double = 0.000001
    Private autoGainMaximum As Double = 1000
    Private autoRangeFillCorrections As Integer
    Private autoRangeFillPreviousGain As Double
    Private autoRangeFillPreviousOffset As Double
    Private autoCalibrationStartedUtc As Date
    Private autoFinalCalibrationConclusion As String = ""
    Private lastLoggedCalibratorLine As String = String.Empty
    Private latestJisText As String = ""
    Private lastJisStatus As String = ""
    Private activeCalibration As CalibrationData
    Private latestLiveSweep As RssSweepEventArgs
    ''' <summary>
    ''' Intervals are in milliseconds: 75 for redraw, 450 after a resize, and 33 for the live
    ''' display, which is about 30 ticks per second.
    ''' </summary>
    Private ReadOnly redrawTimer As New Timer With {.Interval = 75}
    Private ReadOnly resizeRenderTimer As New Timer With {.Interval = 450}
    Private ReadOnly liveDisplayTimer As New Timer With {.Interval = 33}
    Private cancellation As Threading.CancellationTokenSource
    Private resizeRebuildRunning As Boolean
    Private resizeRebuildRequested As Boolean
    Private currentFile As SpsFile
    Private currentRenderData As SpsRenderData
    Private currentRenderFirstSweep As Long
    Private currentRenderSweepCount As Long
    ' The sweeps currentRenderData covers; a zoom changes the view above but not these.
    Private renderDataFirstSweep, renderDataSweepCount As Long
    ''' <summary>
    ''' Per-channel Single arrays that stay Nothing until they are assigned.
    ''' </summary>
    Private correction1() As Single
    Private correction2() As Single
    Private normalization1() As Single
    Private normalization2() As Single
    Private normalizationEnabled As Boolean
    Private normalizationReferenceSweep As Long
    Private normalizationCursorDragging As Boolean
    ''' <summary>
    ''' Each queued item is a jagged UShort array, which holds one array per channel.
    ''' </summary>
    Private ReadOnly liveNormalizationHistory As New Queue(Of UShort()())
    Private ReadOnly liveNormalizationGate As New Object
    ''' <summary>
    ''' Two-element arrays, one entry per colour channel. The array references are ReadOnly, but the
    ''' constructor overwrites the defaults of 1 and 0 with ColorGain1/2 and ColorOffset1/2.
    ''' </summary>
    Private ReadOnly gains() As Decimal = {1D, 1D}
    Private ReadOnly offsets() As Decimal = {0D, 0D}
    Private updatingControls As Boolean
    Private appOptions As SpectrographOptions
    Private correctionFilePath As String = ""
    Private liveRecorder As LiveSpsRecorder
    Private _liveDisplayPaused As Boolean
    Private livePreamble As RssPreamble
    Private ReadOnly liveTimes As New Queue(Of Date)
    Private liveSessionStart As Date
    Private liveNavigationEndSweep As Long
    Private liveScaleFactor As Integer = 1
    Private liveNavigationRendering As Boolean
    Private ReadOnly pendingClockMessages As New List(Of String)
    ''' <summary>
    ''' A ConcurrentQueue, so enqueue and dequeue calls from different threads need no extra
    ''' locking.
    ''' </summary>
    Private ReadOnly liveDisplayQueue As New Concurrent.ConcurrentQueue(Of RssSweepEventArgs)
    Private liveConnectionActive As Boolean
    Private suppressImageMetadataWindow As Boolean
    Private sessionLogWindow As SessionLogForm
    Private scopeWindow As ScopeForm
    Private calibratorWindow As FormCalibrator
    Private timeNavigatorWindow As TimeNavigatorForm
    Private ReadOnly scopeReadTimer As New Timer With {.Interval = 60}
    Private ReadOnly scopePlaybackTimer As New Timer
    ''' <summary>
    ''' -1 here and in the sweep fields below means no sweep is selected.
    ''' </summary>
    Private scopePlaybackSweep As Long = -1
    Private scopePlaybackLastSweep As Long = -1
    Private scopePlaybackCursorSweep As Long = -1
    Private scopeWindowShowsPausedLiveSweep As Boolean
    Private scopeCursorDragging As Boolean
    Private chartContextSweep As Long = -1
    Private ReadOnly getRjpChartsMenuItem As New ToolStripMenuItem("Get RJP charts")
    ''' <summary>
    ''' The schedule timer ticks once a second; the server-publish timer ticks every 180000 ms,
    ''' which is 3 minutes.
    ''' </summary>
    Private ReadOnly scheduleTimer As New Timer With {.Interval = 1000}
    Private ReadOnly serverPublishTimer As New Timer With {.Interval = 180000}
    Private serverPublished As Boolean
    Private serverPublishBusy As Boolean
    Private lastServerPublicationLogState As String = ""
    Private pendingScopeSweep As Long = -1
    Private scheduleArmed As Boolean
    Private scheduleTickBusy As Boolean
    Private lastUnavailableReceiverNotice As String = ""
    Private ReadOnly annotations As New List(Of SpectrogramAnnotation)
    Private annotationFilePath As String = ""
    Private chartContextPoint As PointF = PointF.Empty
    Private liveCursorFrequencyMhz As Single = Single.NaN
    Private displayMouseInside As Boolean
    Private reviewZoomReminderVisible As Boolean
    Private annotationMode As AnnotationInteraction = AnnotationInteraction.None
    Private pendingAnnotationText As String = ""
    Private annotationTextPoint As PointF
    Private annotationDragStart As PointF
    Private annotationDragCurrent As PointF
    Private currentModeName As String = "Stand Alone"
    Private suppressRemoteSelectorAfterDisconnect As Boolean
    Private shuttingDown As Boolean
    Private currentLiveIsRemote As Boolean
    Private currentRemoteMetadata As RemoteObservationMetadata
    ''' <summary>
    ''' Reference window size of 1200×760 pixels.
    ''' </summary>
    Private ReadOnly originalWindowSize As New Size(1200, 760)
    Private ReadOnly correctionCaptureGate As New Object
    Private correctionCaptureStartedUtc As Date
    Private correctionCaptureSums()() As Double
    Private correctionCaptureSweeps As Long
    ''' <summary>
    ''' Completing this TaskCompletionSource hands a CorrectionCaptureResult to whoever awaits its
    ''' Task.
    ''' </summary>
    Private correctionCaptureCompletion As TaskCompletionSource(Of CorrectionCaptureResult)

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class still disposes, even if components.Dispose
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de Windows Forms.  
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Drawing.Size(800, 450)
        Text = "Form1"
    End Sub

    ''' <summary>
    ''' Setting this also updates the time navigator button. With no liveRecorder the button is
    ''' always visible; with a recorder it shows only while paused. For example, recording and
    ''' playing gives False, and recording and paused gives True.
    ''' </summary>
    Private Property LiveDisplayPaused As Boolean
        Get
            Return _liveDisplayPaused
        End Get
        Set(value As Boolean)
            _liveDisplayPaused = value
            timeNavigatorButton.Visible = If(liveRecorder Is Nothing, True, value)
        End Set
    End Property

    Public Sub New()
        ' Chains to the main constructor as a stand-alone (non-client-only) window.
        Me.New(clientOnly:=False)
    End Sub

    Public Sub New(clientOnly As Boolean)
        clientOnlyInstance = clientOnly
        ' Options are loaded before any control is built, so the gains, offsets, palette path and
        ' COM port are available to the steps that follow.
        appOptions = SpectrographSettings.Load()
        gains(0) = appOptions.ColorGain1
        gains(1) = appOptions.ColorGain2
        offsets(0) = appOptions.ColorOffset1
        offsets(1) = appOptions.ColorOffset2
        ' Any exception from the configured palette path falls back to the default palette. If the
        ' default also fails, that exception escapes the constructor.
        Try
            ColorPalette.Load(appOptions.ColorFilePath)
        Catch
            ColorPalette.Load(ColorPalette.DefaultFilePath)
        End Try
        ' The session log starts before the interface is built and before the first Add2Log call.
        SessionLog.BeginSession(appOptions)
        InitializeComponent()
        BuildInterface()
        ' Set after BuildInterface, so this option value takes effect once the axis controls are
        ' in place.
        timeAxis.DisplayMilliseconds = appOptions.DisplayMilliseconds
        RssInstanceManager.Register(Me)
        ' These handlers are attached in both modes, before the client-only branch, so a
        ' client-only window still receives settings, calibrator and JIS events.
        AddHandler SpectrographSettings.SettingsChanged, AddressOf SharedSettingsChanged
        AddHandler skyPipeServer.StatusChanged, AddressOf SkyPipeStatusChanged
        AddHandler calibratorSerial.StatusChanged, AddressOf CalibratorSerialStatusChanged
        AddHandler calibratorSerial.LineReceived, AddressOf CalibratorSerialLineReceived
        AddHandler jisClient.StatusChanged, AddressOf JisStatusChanged
        AddHandler jisClient.DataReceived, AddressOf JisDataReceived
        calibratorSerial.Configure(appOptions.CalibrationComPort)
        ' The early Return skips starting the SkyPipe server and the JIS client, and the
        ' stand-alone start log entry.
        If clientOnlyInstance Then
            ConfigureClientOnlyInstance()
            ' The Shown event fires when the form is first displayed, so the remote server
            ' directory opens only after the window is visible.
            AddHandler MyBase.Shown, Sub(sender, e) ShowRemoteServerDirectory()
            Add2Log("Client Only window opened.")
            Return
        End If
        UpdateSkyPipeServer()
        UpdateJisClient()
        Add2Log($"Program started. Mode: Stand Alone; receiver: {appOptions.ReceiverName}.")
    End Sub

End Class
