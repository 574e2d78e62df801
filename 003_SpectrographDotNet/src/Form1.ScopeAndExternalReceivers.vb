' Handles several form duties: reporting calibration results, parsing receiver-bridge control
' replies, relaying calibrator serial events, driving the scope view, editing annotations,
' applying options and launching external receiver programs. Scope requests from ShowScopeViewAt
' store the wanted sweep in pendingScopeSweep and restart scopeReadTimer, so a burst of requests
' ends in one read of the latest sweep. Playback is started by ScopePlaybackToggled, which fixes a
' visible sweep range and then lets ScopePlaybackTimerTick advance scopePlaybackSweep until it
' passes scopePlaybackLastSweep. Both paths share currentFile and liveRecorder, and they set
' scopePlaybackCursorSweep so the main display can draw the cursor. ApplyOptions compares new
' settings against a snapshot of the old ones, so listeners, publishing and correction files are
' restarted only on real changes.
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.IO

Partial Public Class Form1
    Inherits Form

#Region "Calibration and calibrator display"

    ''' <summary>Show a concise summary after automatic front-end calibration.</summary>
    ''' <remarks>This is informational only. Autocalibration already found/applied the
    ''' working settings, and this report deliberately does not invite the user to save
    ''' them immediately; saving must remain a conscious operator decision.</remarks>
    Private Sub ShowAutomaticCalibrationReport(passes As Integer, attenuation As Double, offset As Double, gain As Double, cold As Double, middle As Double, compressionPoint As Double, hot As Double, maximumAdc As Double, compressionRatio As Double, usedTrialLimit As Boolean)
        ' Picks one of three messages by the upper/lower slope ratio: 0.9 gives the first, 0.6 the
        ' second and 0.5 the third, because the cut-offs are 0.8 and 0.55.
        Dim sensitivity = If(compressionRatio >= 0.8, "Little or no upper-end compression was detected.",
                             If(compressionRatio >= 0.55, "Some upper-end compression remains. It was accepted to preserve weak-signal sensitivity.",
                                "Substantial upper-end compression remains. Extra attenuation was rejected because cold-sky sensitivity has priority."))
        ' usedTrialLimit decides whether the report says the targets were met or the best earlier
        ' settings were restored.
        Dim status = If(usedTrialLimit, "The trial limit was reached and the best measured settings were restored.",
                        "The cold and maximum-temperature levels reached their target ranges.")
        ' Each level is also shown as a fraction of maximumAdc, which the P1 format prints as a
        ' percentage. For example, cold = 1024 with maximumAdc = 4096 prints "1024.0 ADC (25.0%)".
        Dim report = "Automatic SDRPlay calibration report" & Environment.NewLine & Environment.NewLine &
                     $"Passes: {passes}" & Environment.NewLine &
                     $"Front-end attenuation: {attenuation:0.###} dB" & Environment.NewLine &
                     $"Offset: {offset:0.######}" & Environment.NewLine &
                     $"Gain: {gain:0.######}" & Environment.NewLine & Environment.NewLine &
                     $"Cold level: {cold:0.0} ADC ({(cold / maximumAdc):P1})" & Environment.NewLine &
                     $"Step 8 slope level: {middle:0.0} ADC ({(middle / maximumAdc):P1})" & Environment.NewLine &
                     $"Step 12 compression check: {compressionPoint:0.0} ADC ({(compressionPoint / maximumAdc):P1})" & Environment.NewLine &
                     $"Hot level: {hot:0.0} ADC ({(hot / maximumAdc):P1})" & Environment.NewLine &
                     $"Upper/lower slope ratio: {compressionRatio:0.000}" & Environment.NewLine & Environment.NewLine &
                     sensitivity & Environment.NewLine & Environment.NewLine &
                     status & Environment.NewLine &
                     "The settings are active but have not been permanently saved."
        ' Modal and owned by the form, so the user must dismiss it. Nothing is written to settings
        ' here.
        MessageBox.Show(Me, report, "Automatic Calibration Complete",
                        MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub


    ''' <summary>Read the current SDRPlay signal-chain values from the receiver bridge.</summary>
    ''' <remarks>ATTEN, OFFSET, and GAIN are required. Sample rate, SNR, and ADC utilization are optional.</remarks>
    Private Shared Function ParseSdrPlayControlResponse(response As String) As Dictionary(Of String, Double)
        ' Keys ignore case, so "atten=20" still satisfies the required ATTEN check below. A
        ' repeated key keeps the last value that parsed.
        Dim settings As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
        ' Reply format is "KEY=value|KEY=value". Splitting at the first '=' only means "A=1=2"
        ' yields the value text "1=2", which fails to parse and is dropped.
        For Each item In response.Split("|"c)
            Dim parts = item.Split({"="c}, 2)
            Dim value As Double
            ' Invariant culture makes "0.5" parse the same on every locale. Items that have no '='
            ' or no numeric value are skipped silently rather than rejected.
            If parts.Length = 2 AndAlso Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                settings(parts(0)) = value
            End If
        Next
        ' Only these three keys are mandatory. The first one missing raises InvalidDataException,
        ' so the caller gets either all three or an exception.
        For Each required In {"ATTEN", "OFFSET", "GAIN"}
            If Not settings.ContainsKey(required) Then
                Throw New InvalidDataException($"The receiver bridge did not return {required}.")
            End If
        Next
        Return settings
    End Function

    ''' <summary>
    ''' Reads optional keys such as sample rate or SNR, falling back to defaultValue when the bridge
    ''' left them out or their value did not parse.
    ''' </summary>
    Private Shared Function ControlSetting(settings As Dictionary(Of String, Double), name As String, defaultValue As Double) As Double
        Dim value As Double
        Return If(settings.TryGetValue(name, value), value, defaultValue)
    End Function
    ''' <summary>
    ''' Returns the squared Pearson correlation of ADC against temperature over the inclusive index
    ''' range first..last. For example, adc {10,20,30} against temperatures {100,200,300} gives 1.
    ''' The caller must keep first &lt;= last and within both arrays, because an empty range makes
    ''' Average throw.
    ''' </summary>
    Private Shared Function CalibrationRSquared(adc As Double(), temperatures As Double(), first As Integer, last As Integer) As Double
        Dim count = last - first + 1
        Dim meanT = Enumerable.Range(first, count).Average(Function(i) temperatures(i))
        Dim meanA = Enumerable.Range(first, count).Average(Function(i) adc(i))
        Dim crossProduct, temperatureSquared, adcSquared As Double
        For i = first To last
            Dim deltaTemperature = temperatures(i) - meanT
            Dim deltaAdc = adc(i) - meanA
            crossProduct += deltaTemperature * deltaAdc
            temperatureSquared += deltaTemperature * deltaTemperature
            adcSquared += deltaAdc * deltaAdc
        Next
        ' If either series is constant, the correlation is undefined, so 0 is returned instead of
        ' dividing by zero.
        If temperatureSquared <= 0 OrElse adcSquared <= 0 Then Return 0
        ' Clamped to 0..1 so that rounding error cannot report a fit slightly above a perfect one.
        Return Math.Max(0, Math.Min(1, (crossProduct * crossProduct) / (temperatureSquared * adcSquared)))
    End Function

    ''' <summary>
    ''' Can be raised from the serial reader's thread. BeginInvoke re-enters this method on the UI
    ''' thread without blocking the reader, and the IsDisposed check stops calls after the form
    ''' closes.
    ''' </summary>
    Private Sub CalibratorSerialLineReceived(line As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() CalibratorSerialLineReceived(line))
            Return
        End If
        ' Only changes in the line are logged, so a repeated reading does not flood the session
        ' log. Every line, repeated or not, still goes to the calibrator window.
        If Not String.Equals(line, lastLoggedCalibratorLine, StringComparison.Ordinal) Then
            lastLoggedCalibratorLine = line
            Add2Log("Calibrator received: " & line)
        End If
        calibratorWindow?.CalibratorLineReceived(line)
    End Sub

    ''' <summary>
    ''' Marshalled to the UI thread in the same way as the line handler.
    ''' </summary>
    Private Sub CalibratorSerialStatusChanged(message As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() CalibratorSerialStatusChanged(message))
            Return
        End If
        coordinates.Text = message
        ' Every status is shown, but only messages containing "error", "unable" or "connected" are
        ' logged. "disconnected" also matches because it contains "connected".
        If message.IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
        message.IndexOf("unable", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
        message.IndexOf("connected", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Add2Log(message)
        End If
    End Sub
#End Region

#Region "Oscilloscope display"

    ''' <summary>
    ''' Opens or focuses the scope window and optionally queues one sweep for it. A negative
    ''' sweepIndex only opens or focuses the window and loads nothing.
    ''' </summary>
    Private Sub ShowScopeViewAt(sweepIndex As Long)
        If scopeWindow Is Nothing OrElse scopeWindow.IsDisposed Then
            ' Handlers are attached once per window instance. The FormClosed handler nulls the
            ' field so the next call builds a fresh window.
            scopeWindow = New ScopeForm
            AddHandler scopeWindow.PlaybackToggled, AddressOf ScopePlaybackToggled
            AddHandler scopeWindow.PlaybackPeriodChanged, AddressOf ScopePlaybackPeriodChanged
            AddHandler scopeWindow.FormClosed, Sub() scopeWindow = Nothing
            scopeWindow.Show(Me)
        Else
            scopeWindow.BringToFront()
            scopeWindow.Activate()
        End If

        ' File playback needs a loaded file with no live recorder. A live session qualifies only
        ' while its display is paused, and that case still allows a single-sweep view.
        Dim filePlaybackAvailable = currentFile IsNot Nothing AndAlso liveRecorder Is Nothing AndAlso currentFile.SweepCount > 0L
        Dim livePlaybackPaused = currentFile IsNot Nothing AndAlso liveRecorder IsNot Nothing AndAlso LiveDisplayPaused AndAlso currentFile.SweepCount > 0L
        scopeWindow.ConfigureFilePlayback(filePlaybackAvailable, ScopeSamplePeriodMilliseconds())

        If filePlaybackAvailable OrElse livePlaybackPaused Then
            If sweepIndex >= 0 Then
                ' Clamped into the file. For example, with 500 sweeps, a request for 720 shows
                ' sweep 499 and moves the display cursor there.
                scopePlaybackCursorSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1L, sweepIndex))
                display.Invalidate()
                pendingScopeSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1L, sweepIndex))
                ' Restarting the one-shot timer debounces rapid requests. Only the last
                ' pendingScopeSweep is read when the timer finally ticks.
                scopeReadTimer.Stop()
                scopeReadTimer.Start()
            End If
        End If
    End Sub

#End Region

#Region "Annotations"

    ''' <summary>
    ''' Needs currentFile, which exists for an opened file or a paused live display.
    ''' </summary>
    Private Sub ShowAnnotationEditor(sender As Object, e As EventArgs)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Open an SPS file or pause the live display before editing annotations.", "Annotations", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Both the font and the dialog are disposed after the modal dialog returns.
        Using font = CreateAnnotationFont()
            Using form As New AnnotationEditorForm(annotations, annotationFilePath, font, Color.FromArgb(appOptions.AnnotationColorArgb))
                ' Replaces the contents of the existing annotations list, the same object handed
                ' to the editor, and then persists and redraws.
                AddHandler form.AnnotationsSaved, Sub(items)
                                                      annotations.Clear()
                                                      annotations.AddRange(items)
                                                      SaveAnnotations()
                                                      display.Invalidate()
                                                      coordinates.Text = $"Saved {annotations.Count:N0} annotation(s)."
                                                  End Sub
                AddHandler form.AppearanceChanged, AddressOf AnnotationAppearanceChanged
                form.ShowDialog(Me)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Appearance changes are saved to the settings file immediately, not just held for the
    ''' session.
    ''' </summary>
    Private Sub AnnotationAppearanceChanged(annotationFont As Font, annotationColor As Color)
        appOptions.AnnotationFontName = annotationFont.Name
        appOptions.AnnotationFontSize = annotationFont.Size
        appOptions.AnnotationFontStyle = CInt(annotationFont.Style)
        appOptions.AnnotationColorArgb = annotationColor.ToArgb()
        SpectrographSettings.Save(appOptions)
        UpdateSkyPipeServer()
        display.Invalidate()
        coordinates.Text = $"Annotation appearance: {annotationFont.Name} {annotationFont.Size:0.#}, {annotationColor.Name}."
    End Sub

    ''' <summary>
    ''' A bad stored font name or style makes the constructor throw, which falls back to a 9 pt
    ''' regular font. Stored sizes below 6 pt are raised to 6.
    ''' </summary>
    Private Function CreateAnnotationFont() As Font
        Try
            Return New Font(appOptions.AnnotationFontName, Math.Max(6.0F, appOptions.AnnotationFontSize), CType(appOptions.AnnotationFontStyle, FontStyle), GraphicsUnit.Point)
        Catch
            Return New Font("Segoe UI", 9.0F, FontStyle.Regular, GraphicsUnit.Point)
        End Try
    End Function

    ''' <summary>
    ''' One-shot tick: it stops itself and consumes pendingScopeSweep by resetting it to -1. The
    ''' index is clamped again because the file may have changed since the request.
    ''' </summary>
    Private Sub ScopeReadTimerTick(sender As Object, e As EventArgs)
        scopeReadTimer.Stop()
        If scopeWindow Is Nothing OrElse scopeWindow.IsDisposed OrElse currentFile Is Nothing OrElse pendingScopeSweep < 0L Then Exit Sub
        Dim sweepIndex = Math.Max(0L, Math.Min(currentFile.SweepCount - 1L, pendingScopeSweep))
        pendingScopeSweep = -1L
        DisplayScopeSweep(sweepIndex)
    End Sub

    ''' <summary>
    ''' Read errors go to the status bar instead of propagating, so a bad sweep cannot break
    ''' playback or the timer.
    ''' </summary>
    Private Sub DisplayScopeSweep(sweepIndex As Long)
        If scopeWindow Is Nothing OrElse scopeWindow.IsDisposed OrElse currentFile Is Nothing Then Exit Sub
        Try
            Dim sweep = SpsFileReader.ReadSweep(currentFile, sweepIndex)
            ' Clamps the receiver selection to the channels present, so a single-channel sweep
            ' always uses index 0.
            Dim receiverIndex = Math.Max(0, Math.Min(sweep.Length - 1, receiverChoice.SelectedIndex))
            Dim span = currentFile.Header.FinishTime - currentFile.Header.StartTime
            ' Sweep time is interpolated linearly across the header's time span. For example, a
            ' 12:00 to 12:10 file with 600 sweeps puts sweep 300 at 12:05.
            Dim sweepTime = currentFile.Header.StartTime + TimeSpan.FromTicks(CLng(span.Ticks * (CDbl(sweepIndex) / Math.Max(1L, currentFile.SweepCount))))
            scopeWindow.SetSpectrum(sweep(receiverIndex), currentFile.LowFrequencyHz, currentFile.HighFrequencyHz, currentFile.AdcResolution, $"Sweep {sweepIndex + 1:N0}   {FormatDisplayTime(sweepTime)}", ScopeTemperatureLookup())
        Catch exception As Exception
            coordinates.Text = "Unable to read Scope View sweep: " & exception.Message
        End Try
    End Sub

    ''' <summary>
    ''' Average time per sweep, falling back to 100 ms with no file or an unusable span. For
    ''' example, 600000 ms over 1200 sweeps gives 500 ms, and results are clamped to 1..60000 ms.
    ''' </summary>
    Private Function ScopeSamplePeriodMilliseconds() As Integer
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0L Then Return 100
        Dim period = (currentFile.Header.FinishTime - currentFile.Header.StartTime).TotalMilliseconds / CDbl(currentFile.SweepCount)
        If Double.IsNaN(period) OrElse Double.IsInfinity(period) OrElse period <= 0.0 Then Return 100
        Return CInt(Math.Max(1.0, Math.Min(60000.0, Math.Round(period))))
    End Function

    Private Sub ScopePlaybackToggled(start As Boolean)
        ' Stopping clears the cursor marker (-1) and redraws so the marker disappears.
        If Not start Then
            scopePlaybackTimer.Stop()
            scopePlaybackCursorSweep = -1L
            display.Invalidate()
            Exit Sub
        End If
        ' Playback is refused while recording live or for an empty file, and the scope's toggle is
        ' reset to match.
        If currentFile Is Nothing OrElse liveRecorder IsNot Nothing OrElse currentFile.SweepCount <= 0L Then
            scopeWindow?.SetPlaybackState(False)
            Exit Sub
        End If
        Dim logicalView = display.CurrentLogicalView()
        ' Min and Max allow for a reversed logical view. For example, a view from 100.4 to 250.0
        ' gives a first sweep of 100 and a last of 249, because the right edge is exclusive.
        Dim firstVisibleSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1L, CLng(Math.Floor(Math.Min(logicalView.Left, logicalView.Right)))))
        Dim lastVisibleSweep = Math.Min(currentFile.SweepCount - 1L, CLng(Math.Ceiling(Math.Max(logicalView.Left, logicalView.Right))) - 1L)
        ' Max keeps the range at least one sweep long when the view is narrower than one sweep.
        scopePlaybackLastSweep = Math.Max(firstVisibleSweep, lastVisibleSweep)
        ' Starts at the sweep last chosen on the chart if it lies inside the visible range,
        ' otherwise at the first visible sweep.
        scopePlaybackSweep = If(chartContextSweep >= firstVisibleSweep AndAlso chartContextSweep <= scopePlaybackLastSweep, chartContextSweep, firstVisibleSweep)
        scopePlaybackTimer.Interval = ScopeSamplePeriodMilliseconds()
        scopePlaybackCursorSweep = scopePlaybackSweep
        ' The first frame is shown at once. The index then moves ahead so the first timer tick
        ' shows the next sweep.
        DisplayScopeSweep(scopePlaybackSweep)
        display.Invalidate()
        scopePlaybackSweep += 1L
        scopePlaybackTimer.Start()
    End Sub

    Private Sub ScopePlaybackPeriodChanged(periodMilliseconds As Integer)
        ' Same 1..60000 ms limits as ScopeSamplePeriodMilliseconds.
        scopePlaybackTimer.Interval = Math.Max(1, Math.Min(60000, periodMilliseconds))
    End Sub

    Private Sub ScopePlaybackTimerTick(sender As Object, e As EventArgs)
        ' Playback ends after the last visible sweep, or when the file, the window or the non-live
        ' state goes away. The scope toggle and cursor are reset in every one of these cases.
        If currentFile Is Nothing OrElse liveRecorder IsNot Nothing OrElse scopePlaybackSweep > scopePlaybackLastSweep OrElse scopeWindow Is Nothing OrElse scopeWindow.IsDisposed Then
            scopePlaybackTimer.Stop()
            scopeWindow?.SetPlaybackState(False)
            scopePlaybackCursorSweep = -1L
            display.Invalidate()
            Exit Sub
        End If
        scopePlaybackCursorSweep = scopePlaybackSweep
        DisplayScopeSweep(scopePlaybackSweep)
        display.Invalidate()
        scopePlaybackSweep += 1L
    End Sub
#End Region

    ''' <summary>
    ''' Every log line goes through SessionLog with the current options, so the log location follows
    ''' the settings.
    ''' </summary>
    Public Sub Add2Log(message As String)
        SessionLog.Write(appOptions, message)
    End Sub

    Private Sub ApplyOptions(options As SpectrographOptions)
        ' Old values are captured before appOptions is replaced, because the later steps react
        ' only to changes.
        Dim previousRebuildFullViewOnResize = appOptions.RebuildFullViewOnResize
        Dim previousReceiver = appOptions.ReceiverName
        Dim previousPort = appOptions.ServerPort
        Dim previousPublic = appOptions.MakeServerPublic
        Dim previousSkyPipeEnabled = appOptions.SkyPipeEnabled
        Dim previousSkyPipeHost = appOptions.SkyPipeHost
        Dim previousSkyPipePort = appOptions.SkyPipePort
        ' Copy() decouples the form's settings from the caller's object.
        appOptions = options.Copy()
        timeAxis.DisplayMilliseconds = appOptions.DisplayMilliseconds
        Try
            ColorPalette.Load(appOptions.ColorFilePath)
        Catch exception As Exception
            MessageBox.Show(Me, exception.Message, "Load Color File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On a palette error, appOptions has already been replaced but nothing is saved or
            ' propagated.
            Exit Sub
        End Try
        SpectrographSettings.Save(appOptions)
        calibratorSerial.Configure(appOptions.CalibrationComPort)
        calibratorWindow?.ApplySettings(appOptions)
        UpdateNormalizeControlsVisibility()
        configuredReceiverMenu.Text = "Receiver: " & appOptions.ReceiverName
        UpdateConfiguredReceiverMenu()
        Add2Log("Options applied. Data root: " & RssDataLayout.RootDirectory(appOptions))
        ' Enabling and disabling are logged separately from an endpoint change. The host is
        ' compared ignoring case and the port by value.
        If previousSkyPipeEnabled <> appOptions.SkyPipeEnabled Then
            If appOptions.SkyPipeEnabled Then
                Add2Log($"CaldaTraPipe UDS enabled; starting listener on {appOptions.SkyPipeHost}:{appOptions.SkyPipePort}.")
            Else
                Add2Log("CaldaTraPipe UDS disabled; listener stopped.")
                coordinates.Text = "CaldaTraPipe UDS disabled."
            End If
        ElseIf appOptions.SkyPipeEnabled AndAlso
               ((Not previousSkyPipeHost.Equals(appOptions.SkyPipeHost, StringComparison.OrdinalIgnoreCase)) OrElse previousSkyPipePort <> appOptions.SkyPipePort) Then
            Add2Log($"CaldaTraPipe UDS endpoint changed to {appOptions.SkyPipeHost}:{appOptions.SkyPipePort}; listener restarting.")
        End If

        ' The display layout is switched only when no file or live session is on screen.
        If Not appOptions.ReceiverName.Equals(previousReceiver, StringComparison.Ordinal) Then
            Add2Log("Receiver changed from " & previousReceiver & " to " & appOptions.ReceiverName & ".")
            coordinates.Text = $"{appOptions.ReceiverName} selected. Press Start to initialize the receiver."
            If currentFile Is Nothing AndAlso livePreamble Is Nothing Then
                SetDisplayReceiverVisibility(ReceiverSupportsTwoDisplays(appOptions.ReceiverName))
            End If
        End If

        ' A correction file is reloaded only when its path differs, ignoring case, from the loaded
        ' one. Otherwise a redraw is enough to apply the other options.
        If appOptions.UseCorrection AndAlso Not String.IsNullOrWhiteSpace(appOptions.CorrectionFilePath) AndAlso
           Not appOptions.CorrectionFilePath.Equals(correctionFilePath, StringComparison.OrdinalIgnoreCase) Then
            LoadCorrectionFile(appOptions.CorrectionFilePath)
        Else
            ScheduleRedraw()
        End If

        ' Reacts only when the option is switched on, not when it was already on.
        If appOptions.RebuildFullViewOnResize AndAlso Not previousRebuildFullViewOnResize Then
            ScheduleResizeRebuild()
        End If

        ' Banners take the open file's header values when a file is loaded, and the current UTC
        ' time and configured location otherwise.
        If Not currentLiveIsRemote Then
            Dim bannerStart = If(currentFile Is Nothing, DateTime.UtcNow, currentFile.Header.StartTime)
            Dim notes = If(currentFile Is Nothing, "", currentFile.Notes)
            Dim location = If(currentFile Is Nothing, appOptions.Location, currentFile.Header.Location)
            UpdateBannerTemplates(bannerStart, notes, location, appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
        End If
        ' Disabling a schedule cancels it if armed, or just hides the status. Enabling only shows
        ' a hint until Start arms it.
        If Not appOptions.ScheduleEnabled Then
            If scheduleArmed Then CancelSchedule() Else scheduleStatus.Visible = False
        ElseIf Not scheduleArmed Then
            ShowScheduleStatus($"Schedule enabled ({ScheduleClockLabel()}) — press Start to arm", Color.SteelBlue)
        End If

        ' In server mode, the listener restarts only on a port change, and publishing follows the
        ' transitions of MakeServerPublic.
        If currentModeName = "Server" Then
            If previousPort <> appOptions.ServerPort Then StartServerListener()
            If livePreamble IsNot Nothing AndAlso Not currentLiveIsRemote Then legacyServer.SetObservation(livePreamble, appOptions, bannerLine1.Text, bannerLine2.Text)
            If previousPublic AndAlso Not appOptions.MakeServerPublic Then
                UnpublishServer()
            ElseIf Not previousPublic AndAlso appOptions.MakeServerPublic AndAlso liveConnectionActive Then
                PublishServer(False)
            End If
        End If

        coordinates.Text = "Options applied for this session."
    End Sub

#Region "Connection and SDRPlay service startup"

    ''' <summary>Starts the local external RTL Wide Spectrum engine and writes its required sibling SolarSweeper.ini file.</summary>
    Private Sub PrepareAndStartRtlWideSpectrum()
        ' With no configured path, the default location under the program folder is used.
        ' Environment variables are expanded before the existence check.
        Dim configuredPath = appOptions.RtlWideSpectrumPath
        If String.IsNullOrWhiteSpace(configuredPath) Then configuredPath = Path.Combine(AppContext.BaseDirectory, "RTLW", "SolarSweeper.exe")
        configuredPath = Path.GetFullPath(Environment.ExpandEnvironmentVariables(configuredPath))
        Dim executableDirectory = Path.GetDirectoryName(configuredPath)
        If Not File.Exists(configuredPath) Then
            Throw New FileNotFoundException("SolarSweeper.exe was not found in the program RTLW folder.", configuredPath)
        End If
        Directory.CreateDirectory(executableDirectory)

        ' Ini codes: bandwidth is clamped to 0..2. The output mode is 0 only for "Power", ignoring
        ' case, and 1 for anything else. A channel count of 480 or more maps to 1, so 512 gives 1
        ' and 300 gives 0.
        Dim bandwidthMode = Math.Max(0, Math.Min(2, appOptions.RtlWideBandwidthMode))
        Dim outputMode = If(appOptions.RtlWideOutputMode.Equals("Power", StringComparison.OrdinalIgnoreCase), 0, 1)
        Dim channelMode = If(appOptions.RtlWideChannelCount >= 480, 1, 0)
        ' The ini alternates a fixed comment line and a value line. Values use invariant culture,
        ' so a gain of 28 is written as "28.0".
        Dim iniLines = {
            "#RTL Solar Sweeper RSS Server Config File.",
            "#DON'T MODIFY LAYOUT!!! Change only values.",
            "#Gain of RTL Dongle (eg: 28.0)",
            appOptions.RtlWideGainDb.ToString("0.0", CultureInfo.InvariantCulture),
            "#Scan Lower Frequency in MHz (eg: 20.5)",
            appOptions.RtlWideLowerFrequencyMHz.ToString("0.###", CultureInfo.InvariantCulture),
            "#Scan Bandwidth Mode (0 is Narrow, 1 is Medium and 2 for Wide)",
            bandwidthMode.ToString(CultureInfo.InvariantCulture),
            "#Rudimentary Spike Filter (0 is OFF, 1 is ON)",
            If(appOptions.RtlWideSpikeRemoval, "1", "0"),
            "#Output Mode (0 is Power, 1 is Voltage)",
            outputMode.ToString(CultureInfo.InvariantCulture),
            "#Channels Number (0 for 240; 1 for 480)",
            channelMode.ToString(CultureInfo.InvariantCulture),
            "#Post FFT applied gain (eg: 500)",
            appOptions.RtlWidePostFftGain.ToString("0.##", CultureInfo.InvariantCulture)
            }
        ' Rewritten in ASCII on every start, so the current options always overwrite earlier
        ' values.
        File.WriteAllLines(Path.Combine(executableDirectory, "SolarSweeper.ini"), iniLines, System.Text.Encoding.ASCII)
        ' No startup arguments are needed; the ini is the complete configuration.
        EnsureExternalReceiverRunning(configuredPath, "RTLW", True)
    End Sub

    ''' <summary>Determines whether the configured host is this workstation and external receiver may be launched automatically.</summary>
    Private Shared Function IsLocalReceiverHost(host As String) As Boolean
        ' Only these literal loopback forms count as local. A machine name or another 127.x
        ' address returns false.
        Return host = "127.0.0.1" OrElse host.Equals("localhost", StringComparison.OrdinalIgnoreCase) OrElse host = "::1"
    End Function

    ''' <summary>Starts a user-configured receiver executable unless it is already running.</summary>
    Private Sub EnsureExternalReceiverRunning(configuredPath As String, displayName As String, Optional hidden As Boolean = False,
                                              Optional arguments As IEnumerable(Of String) = Nothing,
                                              Optional workingDirectory As String = Nothing)
        ' An empty path is not an error; the caller goes on to connect to a service assumed to be
        ' running.
        If String.IsNullOrWhiteSpace(configuredPath) Then
            Add2Log($"{displayName} program path is not configured; attempting to connect to an already-running service.")
            Return
        End If
        Dim executable = Path.GetFullPath(Environment.ExpandEnvironmentVariables(configuredPath.Trim()))
        If Not File.Exists(executable) Then
            Throw New FileNotFoundException($"The configured {displayName} program was not found.", executable)
        End If
        ' Avoids launching a second copy of a receiver that already owns the device or port.
        If IsExecutableRunning(executable) Then
            Add2Log($"{displayName} is already running; existing process will be used.")
            Return
        End If
        ' Shell execution with the working directory defaulting to the executable's own folder, so
        ' relative config files resolve there.
        Dim startInfo As New ProcessStartInfo With {
            .FileName = executable,
            .WorkingDirectory = If(String.IsNullOrWhiteSpace(workingDirectory), Path.GetDirectoryName(executable), workingDirectory),
            .UseShellExecute = True,
            .WindowStyle = If(hidden, ProcessWindowStyle.Hidden, ProcessWindowStyle.Normal)
        }
        If arguments IsNot Nothing Then
            ' Blank arguments are skipped; arguments containing spaces are quoted.
            startInfo.Arguments = String.Join(" ", arguments.Where(Function(item) Not String.IsNullOrWhiteSpace(item)).Select(Function(item) If(item.Contains(" "c), """" & item & """", item)))
        End If
        Process.Start(startInfo)
        Add2Log($"{displayName} receiver process started: {executable}{If(String.IsNullOrEmpty(startInfo.Arguments), "", " " & startInfo.Arguments)}")
    End Sub

    ''' <summary>Ensures the SDRPlay service maintenance folder exists and populates it from the installed service folder.</summary>
    Private Function PrepareSdrPlayWorkingDirectory() As String
        ' A per-user folder under Documents holds editable copies of the service's config files.
        Dim workingDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CaldaTra", "Spectrograph", "SDRPlay")
        Directory.CreateDirectory(workingDirectory)

        ' Files are copied from the configured service's folder when that executable exists, and
        ' from the program's own folder otherwise.
        Dim sourceDirectory = Path.Combine(AppContext.BaseDirectory, "SDRPlay")
        If Not String.IsNullOrWhiteSpace(appOptions.SdrPlayServicePath) Then
            Dim configuredExecutable = Path.GetFullPath(Environment.ExpandEnvironmentVariables(appOptions.SdrPlayServicePath.Trim()))
            If File.Exists(configuredExecutable) Then sourceDirectory = Path.GetDirectoryName(configuredExecutable)
        End If

        If Directory.Exists(sourceDirectory) Then
            For Each pattern In {"*.config", "*.obs"}
                For Each sourceFile In Directory.GetFiles(sourceDirectory, pattern)
                    Dim destinationFile = Path.Combine(workingDirectory, Path.GetFileName(sourceFile))
                    ' Only missing files are copied, so edits made in the working folder survive
                    ' later starts.
                    If Not File.Exists(destinationFile) Then File.Copy(sourceFile, destinationFile)
                Next
            Next

            Dim sourceFilterTaps = Path.Combine(sourceDirectory, "FilterTaps")
            Dim destinationFilterTaps = Path.Combine(workingDirectory, "FilterTaps")
            ' FilterTaps is copied one level deep; subfolders are not copied.
            If Directory.Exists(sourceFilterTaps) Then
                Directory.CreateDirectory(destinationFilterTaps)
                For Each sourceFile In Directory.GetFiles(sourceFilterTaps)
                    Dim destinationFile = Path.Combine(destinationFilterTaps, Path.GetFileName(sourceFile))
                    If Not File.Exists(destinationFile) Then File.Copy(sourceFile, destinationFile)
                Next
            End If
        End If

        Return workingDirectory
    End Function

    ''' <summary>
    ''' Picks which file to treat as the service configuration. A path already inside the working
    ''' folder is used as is.
    ''' </summary>
    Private Shared Function ResolveSdrPlayConfigurationPath(configuredPath As String, workingDirectory As String) As String
        Dim executable = Path.GetFullPath(Environment.ExpandEnvironmentVariables(configuredPath.Trim()))
        Dim maintainedConfig = Path.Combine(workingDirectory, Path.GetFileName(executable))
        If Path.GetDirectoryName(executable).Equals(workingDirectory, StringComparison.OrdinalIgnoreCase) Then Return executable

        Dim programFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
        Dim programFilesX86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
        ' The separator is appended before the prefix test so "C:\Program Files" does not also
        ' match "C:\Program Files (x86)". The Length checks skip folders the system reports as
        ' empty.
        Dim installedExecutable = executable.StartsWith(AppContext.BaseDirectory, StringComparison.OrdinalIgnoreCase) OrElse
            (programFiles.Length > 0 AndAlso executable.StartsWith(programFiles & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)) OrElse
            (programFilesX86.Length > 0 AndAlso executable.StartsWith(programFilesX86 & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase))
        ' The maintained copy wins for installed locations or a missing configured file. Otherwise
        ' the user's own path is kept.
        If File.Exists(maintainedConfig) AndAlso (installedExecutable OrElse Not File.Exists(executable)) Then Return maintainedConfig
        Return executable
    End Function

    ''' <summary>Checks process names and executable paths, handling common Win32 access and process-exit exceptions.</summary>
    Private Shared Function IsExecutableRunning(executable As String) As Boolean
        ' Name lookup narrows the candidates, and the full path comparison confirms the same
        ' executable.
        Dim expectedPath = Path.GetFullPath(executable)
        For Each runningProcess In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(expectedPath))
            Try
                ' An access-denied Win32Exception counts as running. A process that exits
                ' mid-check is skipped, and each Process object is disposed.
                Dim processPath = runningProcess.MainModule?.FileName
                If Not String.IsNullOrWhiteSpace(processPath) AndAlso Path.GetFullPath(processPath).Equals(expectedPath, StringComparison.OrdinalIgnoreCase) Then Return True
            Catch accessError As Win32Exception
                ' An elevated or already-running instance exists. Avoid starting a duplicate.
                Return True
            Catch exited As InvalidOperationException
                ' The process exited while being inspected.
            Finally
                runningProcess.Dispose()
            End Try
        Next
        Return False
    End Function

    ''' <summary>Returns true when either the SDRPlay or FSX transport is connected.</summary>
    Private Function LocalReceiverConnected() As Boolean
        ' Either transport counts as connected.
        Return rssClient.IsConnected OrElse fsxReceiver.IsConnected
    End Function

    ''' <summary>Reports whether the application-visible receiver name identifies the serial FSX transport.</summary>
    ''' <remarks>The configured name may start with FSX or be the
    ''' compatibility alias DPS receiver.</remarks>
    Private Shared Function IsFsxReceiver(receiverName As String) As Boolean
        ' For example, "FSX-2" and "dps receiver" both return true, and null or blank returns
        ' false.
        Return Not String.IsNullOrWhiteSpace(receiverName) AndAlso
            (receiverName.StartsWith("FSX", StringComparison.OrdinalIgnoreCase) OrElse
             receiverName.Equals("DPS receiver", StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

End Class
