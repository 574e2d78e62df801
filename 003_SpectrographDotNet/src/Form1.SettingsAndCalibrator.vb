' Provides the form's handlers for settings profiles, for shared settings changes, and for the
' options, session log, scope, calibrator and SDRplay windows, together with the correction
' capture and the automatic calibration trace. Most paths read or update the shared appOptions and
' persist changes through SpectrographSettings.Save. Correction capture adds sweeps into
' correctionCaptureSums under correctionCaptureGate until sixty seconds have passed, then
' completes a waiting task whose result SaveCapturedCorrection can write as CSV. The automatic
' calibration trace is active only while autoCalibrationTracePath is non-blank; each row also
' records the current iteration, stage, attenuation, offset and gain from the auto* fields.
Imports System.Buffers
Imports System.Buffers.Binary
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Prompts for a profile file and saves the current settings to it. Any exception from saving
    ''' is shown in an error box instead of leaving the event handler.
    ''' </summary>
    Private Sub SaveSettingsProfile(sender As Object, e As EventArgs)
        ' Creating the folder first means the dialog's InitialDirectory exists even on first use;
        ' the call does nothing if the folder is already there.
        Directory.CreateDirectory(SpectrographSettings.ProfilesDirectory)
        Using dialog As New SaveFileDialog With {
            .Title = "Save RSS Settings Profile",
            .Filter = "RSS settings profile (*.json)|*.json",
            .DefaultExt = "json",
            .AddExtension = True,
            .InitialDirectory = SpectrographSettings.ProfilesDirectory
        }
            ' Cancelling the dialog leaves everything unchanged.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                SpectrographSettings.SaveProfile(dialog.FileName)
                Add2Log($"Settings profile saved: {Path.GetFileName(dialog.FileName)}")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Save Settings Profile", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Counterpart of SaveSettingsProfile: the folder is created for the dialog, and load errors
    ''' are reported in a message box rather than thrown.
    ''' </summary>
    Private Sub LoadSettingsProfile(sender As Object, e As EventArgs)
        Directory.CreateDirectory(SpectrographSettings.ProfilesDirectory)
        Using dialog As New OpenFileDialog With {
            .Title = "Load RSS Settings Profile",
            .Filter = "RSS settings profile (*.json)|*.json",
            .CheckFileExists = True,
            .InitialDirectory = SpectrographSettings.ProfilesDirectory
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                SpectrographSettings.LoadProfile(dialog.FileName)
                Add2Log($"Settings profile loaded for all RSS windows: {Path.GetFileName(dialog.FileName)}")
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Load Settings Profile", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Applies a new options set to this window, whichever thread raises it. Off the UI thread it
    ''' re-posts itself with BeginInvoke and returns, so the body always runs on the UI thread. The
    ''' IsDisposed check stops the call from posting to a form that is already gone.
    ''' </summary>
    Private Sub SharedSettingsChanged(options As SpectrographOptions)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SharedSettingsChanged(options)))
            Return
        End If
        ' Keeps the result of options.Copy() rather than the passed object itself.
        appOptions = options.Copy()
        timeAxis.DisplayMilliseconds = appOptions.DisplayMilliseconds
        ' Gains are clamped to 0..20 and offsets to 0..65535 before use. For example, ColorGain1 =
        ' 25 is stored as 20, and ColorOffset2 = -5 is stored as 0.
        gains(0) = Math.Max(0D, Math.Min(20D, appOptions.ColorGain1))
        gains(1) = Math.Max(0D, Math.Min(20D, appOptions.ColorGain2))
        offsets(0) = Math.Max(0D, Math.Min(65535D, appOptions.ColorOffset1))
        offsets(1) = Math.Max(0D, Math.Min(65535D, appOptions.ColorOffset2))
        ' SelectedIndex is -1 when nothing is selected; the clamp maps that to receiver 0.
        Dim receiver As Integer = Math.Max(0, Math.Min(gains.Length - 1, receiverChoice.SelectedIndex))
        ' updatingControls stays True only while the two controls receive the clamped values, so
        ' code that checks it can tell these writes apart from user edits.
        updatingControls = True
        gainControl.Value = gains(receiver)
        offsetControl.Value = offsets(receiver)
        updatingControls = False
        ' A palette that fails to load is logged, and the remaining settings are still applied.
        Try
            ColorPalette.Load(appOptions.ColorFilePath)
        Catch ex As Exception
            Add2Log("Unable to load color file: " & ex.Message)
        End Try
        ' Stop followed by Start restarts the redraw interval, so several setting changes in quick
        ' succession lead to a single delayed redraw. This happens only when there is rendered
        ' data.
        If currentRenderData IsNot Nothing Then
            redrawTimer.Stop()
            redrawTimer.Start()
        End If
        ' The configured sweep count is clamped to the control's Minimum..Maximum before
        ' assignment, because a control value outside that range is rejected. The assignment is
        ' skipped when the value already matches.
        Dim referenceSweepCount As Decimal = Math.Max(normalizeSweepCountControl.Minimum, Math.Min(normalizeSweepCountControl.Maximum, CDec(appOptions.NormalizeSweepCount)))
        If normalizeSweepCountControl.Value <> referenceSweepCount Then normalizeSweepCountControl.Value = referenceSweepCount
        configuredReceiverMenu.Text = "Receiver: " & appOptions.ReceiverName
        UpdateConfiguredReceiverMenu()
        UpdateNormalizeControlsVisibility()
        ' Client-only instances do not update the JIS client or the SkyPipe server.
        If Not clientOnlyInstance Then
            UpdateJisClient()
            UpdateSkyPipeServer()
        End If
        ' With no file loaded, the banner uses the current UTC time, empty notes and the
        ' configured location. Otherwise it uses the file header's start time, notes and location.
        ' Antenna and polarizations always come from appOptions.
        If Not currentLiveIsRemote Then
            Dim bannerStartTime As DateTime = If(currentFile Is Nothing, DateTime.UtcNow, currentFile.Header.StartTime)
            Dim bannerNotes As String = If(currentFile Is Nothing, "", currentFile.Notes)
            Dim bannerLocation As String = If(currentFile Is Nothing, appOptions.Location, currentFile.Header.Location)
            UpdateBannerTemplates(bannerStartTime, bannerNotes, bannerLocation, appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
        End If
    End Sub

    ''' <summary>
    ''' Opens the options on the receiver page only while the menu item is enabled.
    ''' </summary>
    Private Sub ShowReceiverOptions(sender As Object, e As EventArgs)
        If configuredReceiverMenu.Enabled Then ShowOptionsPage("receiver")
    End Sub

    ''' <summary>
    ''' Shows the modal options dialog. A blank initialPage falls back to the page remembered in
    ''' LastSettingsPage, and an empty observatory name is filled from the current file header
    ''' first. ApplyOptions and RunCorrectionWizard are attached to this dialog instance only. The
    ''' dialog is owned by dialogOwner when one is given (the calibrator passes itself), otherwise
    ''' by this form.
    ''' </summary>
    Private Sub ShowOptionsPage(initialPage As String, Optional dialogOwner As IWin32Window = Nothing)
        If currentFile IsNot Nothing AndAlso String.IsNullOrWhiteSpace(appOptions.ObservatoryName) Then appOptions.ObservatoryName = currentFile.Header.LocalName
        Dim selectedPage As String = If(String.IsNullOrWhiteSpace(initialPage), appOptions.LastSettingsPage, initialPage)
        Using optionsDialog As New OptionsForm(appOptions, correction1 IsNot Nothing, selectedPage)
            AddHandler optionsDialog.OptionsApplied, AddressOf ApplyOptions
            AddHandler optionsDialog.CorrectionWizardRequested, AddressOf RunCorrectionWizard
            optionsDialog.ShowDialog(If(dialogOwner, Me))
            ' The last page is saved only when it really changed. The comparison ignores case, so
            ' "Receiver" versus "receiver" does not trigger a settings save.
            If Not String.IsNullOrWhiteSpace(optionsDialog.SelectedPageKey) AndAlso Not appOptions.LastSettingsPage.Equals(optionsDialog.SelectedPageKey, StringComparison.OrdinalIgnoreCase) Then
                appOptions.LastSettingsPage = optionsDialog.SelectedPageKey
                SpectrographSettings.Save(appOptions)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Adds one sweep to a pending correction capture. It does nothing unless both the completion
    ''' source and the sums exist. A sweep whose receiver count or any per-receiver bin count
    ''' differs from the sums is dropped completely: it is neither added nor counted.
    ''' </summary>
    Private Sub CaptureCorrectionSweep(sweep As RssSweepEventArgs)
        SyncLock correctionCaptureGate
            If correctionCaptureCompletion Is Nothing OrElse correctionCaptureSums Is Nothing Then Return
            If sweep.ReceiverValues.Length <> correctionCaptureSums.Length Then Return
            For index As Integer = 0 To correctionCaptureSums.Length - 1
                If sweep.ReceiverValues(index).Length <> correctionCaptureSums(index).Length Then Return
            Next
            For receiver As Integer = 0 To correctionCaptureSums.Length - 1
                For bin As Integer = 0 To correctionCaptureSums(receiver).Length - 1
                    correctionCaptureSums(receiver)(bin) += sweep.ReceiverValues(receiver)(bin)
                Next
            Next
            correctionCaptureSweeps += 1
            ' The check runs after the sweep is added, so the sweep that arrives once 60 seconds
            ' have passed is still part of the average.
            If (DateTime.UtcNow - correctionCaptureStartedUtc).TotalSeconds < 60D Then Return

            ' Each bin average is its sum divided by the sweep count, and that count is at least 1
            ' here. For example, three sweeps of 10, 12 and 14 in one bin sum to 36, giving 12.
            Dim averages(correctionCaptureSums.Length - 1)() As Double
            For index As Integer = 0 To correctionCaptureSums.Length - 1
                averages(index) = correctionCaptureSums(index).Select(Function(total) total / correctionCaptureSweeps).ToArray()
            Next
            Dim result As New CorrectionCaptureResult With {
                .Preamble = livePreamble,
                .Averages = averages,
                .SweepCount = correctionCaptureSweeps
            }
            ' The fields are cleared before the result is set, so any later sweep leaves at the
            ' first check and cannot change a finished capture.
            Dim completion As TaskCompletionSource(Of CorrectionCaptureResult) = correctionCaptureCompletion
            correctionCaptureCompletion = Nothing
            correctionCaptureSums = Nothing
            completion.TrySetResult(result)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes a capture as a correction CSV in the observation folder, with a UTC timestamp as the
    ''' suggested name. Each row holds a 1-based channel number, a frequency and the receiver
    ''' averages. Afterwards the file becomes the configured correction file and the settings are
    ''' saved.
    ''' </summary>
    Private Sub SaveCapturedCorrection(result As CorrectionCaptureResult)
        Dim initialDirectory As String = RssDataLayout.ObservationDirectory(appOptions, DateTime.UtcNow, appOptions.ObservatoryName, appOptions.ReceiverName)
        Dim suggestedName As String = $"{DateTime.UtcNow.ToString("yyMMddHHmmss", Globalization.CultureInfo.InvariantCulture)}_Correction.csv"
        Using dialog As New SaveFileDialog With {
            .Title = "Save Correction File",
            .Filter = "Correction files (*.csv)|*.csv",
            .InitialDirectory = initialDirectory,
            .FileName = suggestedName
        }
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Using writer As New StreamWriter(dialog.FileName, False, System.Text.Encoding.UTF8)
                ' Channels run from the high frequency down to the low one, while bins are read in
                ' reverse. For example, with 5 channels from 10 to 50 MHz the denominator is 4:
                ' channel 0 is 50 MHz and uses bin 4, and channel 4 is 10 MHz and uses bin 0.
                ' Math.Max avoids dividing by zero when there is one channel, which then gets the
                ' high frequency.
                Dim denominator As Integer = Math.Max(1, result.Preamble.ChannelCount - 1)
                For channel As Integer = 0 To result.Preamble.ChannelCount - 1
                    Dim bin As Integer = result.Preamble.ChannelCount - 1 - channel
                    Dim frequencyHz As Double = result.Preamble.HighFrequencyHz - (result.Preamble.HighFrequencyHz - result.Preamble.LowFrequencyHz) * channel / denominator
                    Dim fields As New List(Of String) From {
                        (channel + 1).ToString(Globalization.CultureInfo.InvariantCulture),
                        frequencyHz.ToString("0.######", Globalization.CultureInfo.InvariantCulture),
                        result.Averages(0)(bin).ToString("0.######", Globalization.CultureInfo.InvariantCulture)
                    }
                    ' A second receiver column is written only when the capture holds more than
                    ' one receiver.
                    If result.Averages.Length > 1 Then
                        fields.Add(result.Averages(1)(bin).ToString("0.######", Globalization.CultureInfo.InvariantCulture))
                    End If
                    writer.WriteLine(String.Join(",", fields))
                Next
            End Using
            appOptions.CorrectionFilePath = dialog.FileName
            SpectrographSettings.Save(appOptions)
            Add2Log($"Correction file saved: {dialog.FileName} ({result.SweepCount:N0} sweeps averaged).")
            MessageBox.Show(Me, $"Correction file saved.{Environment.NewLine}{result.SweepCount:N0} sweeps were averaged.", "Create Correction File", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Using
    End Sub

    ''' <summary>
    ''' Keeps a single session log window. A new one is created only when there is none or it has
    ''' been disposed; otherwise the existing window is brought forward.
    ''' </summary>
    Private Sub ShowSessionLog(sender As Object, e As EventArgs)
        If sessionLogWindow Is Nothing OrElse sessionLogWindow.IsDisposed Then
            sessionLogWindow = New SessionLogForm(appOptions)
            sessionLogWindow.Show(Me)
        Else
            sessionLogWindow.BringToFront()
            sessionLogWindow.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Opens the scope view at the horizontal midpoint of the displayed region, clamped to
    ''' 0..SweepCount-1. With no file or no sweeps, -1 is passed instead. For example, Left 101 and
    ''' Right 300 give a midpoint of 200.5, which CLng rounds to the even value 200.
    ''' </summary>
    Private Sub ShowScopeView(sender As Object, e As EventArgs)
        Dim startSweep As Long = -1
        If currentFile IsNot Nothing AndAlso currentFile.SweepCount > 0 Then
            Dim view As RectangleF = display.CurrentLogicalView()
            startSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1L, CLng((view.Left + view.Right) / 2.0F)))
        End If
        ShowScopeViewAt(startSweep)
    End Sub

    ''' <summary>
    ''' Creates the calibrator window once, then applies settings and the ADC maximum, wires its
    ''' events and sets the live recording context when one exists. Only after that is the window
    ''' shown and the serial port opened. A port failure goes to CalibratorSerialStatusChanged and
    ''' the window stays open. When the window already exists, it is only reactivated and the port
    ''' is not reopened.
    ''' </summary>
    Private Sub ShowCalibrator(sender As Object, e As EventArgs)
        If calibratorWindow Is Nothing OrElse calibratorWindow.IsDisposed Then
            calibratorWindow = New FormCalibrator()
            calibratorWindow.ApplySettings(appOptions)
            If livePreamble IsNot Nothing Then calibratorWindow.SetAdcMaximum(livePreamble.MaximumValue)
            ' The lambda reads the calibratorWindow field each time it runs, not a copy made when
            ' the handler was attached.
            AddHandler calibratorWindow.SettingsRequested, Sub() ShowOptionsPage("calibration", calibratorWindow)
            AddHandler calibratorWindow.CalibrationFileLoaded, AddressOf CalibrationFileLoaded
            AddHandler calibratorWindow.DefaultCalibrationFileRequested, AddressOf DefaultCalibrationFileRequested
            AddHandler calibratorWindow.CommandRequested, AddressOf CalibratorCommandRequested
            AddHandler calibratorWindow.CalibrationStartRequested, AddressOf CalibratorStartRequested
            AddHandler calibratorWindow.CalibrationCancelRequested, AddressOf CalibratorCancelRequested
            AddHandler calibratorWindow.ManualAttenuationRequested, AddressOf CalibratorManualAttenuationRequested
            AddHandler calibratorWindow.CalibrationFileSaved, AddressOf CalibrationFileSaved
            AddHandler calibratorWindow.AutomaticCalibrationRequested, AddressOf StartAutomaticSdrPlayCalibration
            AddHandler calibratorWindow.CalibrationCycleCompleted, AddressOf AutomaticCalibrationCycleCompleted
            If liveRecorder IsNot Nothing AndAlso livePreamble IsNot Nothing Then calibratorWindow.SetObservationContext(liveRecorder.FilePath, livePreamble)
            AddHandler calibratorWindow.FormClosed, AddressOf DisposeCalibratorWindow
            calibratorWindow.Show(Me)
            Try
                calibratorSerial.Configure(appOptions.CalibrationComPort)
                calibratorSerial.Open()
            Catch openException As Exception
                CalibratorSerialStatusChanged("Unable to open calibrator serial port: " & openException.Message)
            End Try
        Else
            calibratorWindow.BringToFront()
            calibratorWindow.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Creates the SDRplay control window once, bound to rssClient, and forwards its log messages
    ''' to Add2Log.
    ''' </summary>
    Private Sub ShowSdrPlayControl(sender As Object, e As EventArgs)
        If sdrPlayControlWindow Is Nothing OrElse sdrPlayControlWindow.IsDisposed Then
            sdrPlayControlWindow = New SdrPlayControlForm(rssClient)
            AddHandler sdrPlayControlWindow.LogMessage, AddressOf Add2Log
            AddHandler sdrPlayControlWindow.FormClosed, AddressOf DisposeSdrPlayControlWindow
            sdrPlayControlWindow.Show(Me)
        Else
            sdrPlayControlWindow.BringToFront()
            sdrPlayControlWindow.Activate()
        End If
    End Sub

    ''' <summary>
    ''' The path is remembered and saved before the file is parsed. If parsing fails, the error is
    ''' logged and activeCalibration keeps its previous value.
    ''' </summary>
    Private Sub CalibrationFileLoaded(filePath As String)
        appOptions.LastCalibrationFile = filePath
        SpectrographSettings.Save(appOptions)
        Try
            activeCalibration = CalibrationData.Load(filePath)
        Catch ex As Exception
            Add2Log("Unable to use calibration file: " & ex.Message)
        End Try
        Add2Log("Calibration file loaded: " & filePath)
    End Sub

    Private Sub CalibrationFileSaved(filePath As String)
        Add2Log("Saved calibration file: " & filePath)
    End Sub

    ''' <summary>
    ''' Copies the chosen file into the equipment folder as Default-Cal.csv, replacing any existing
    ''' copy. That copy becomes both the last and the default calibration file, the settings are
    ''' saved, and then the copy is loaded as the active calibration.
    ''' </summary>
    Private Sub DefaultCalibrationFileRequested(filePath As String)
        Dim destination As String = Path.Combine(RssDataLayout.EquipmentDirectory(appOptions, appOptions.ObservatoryName, appOptions.ReceiverName), "Default-Cal.csv")
        File.Copy(filePath, destination, True)
        appOptions.LastCalibrationFile = destination
        appOptions.DefaultCalibrationFile = destination
        SpectrographSettings.Save(appOptions)
        activeCalibration = CalibrationData.Load(destination)
        Add2Log("Default calibration file set: " & destination)
    End Sub

    ''' <summary>
    ''' Send failures are passed to the serial status handler rather than thrown back to the
    ''' calibrator window.
    ''' </summary>
    Private Sub CalibratorCommandRequested(command As String)
        Try
            calibratorSerial.Send(command)
            Add2Log("Calibrator command sent: " & command)
        Catch ex As Exception
            CalibratorSerialStatusChanged("Unable to send calibrator command: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The command is "N" followed by the value in invariant culture, so 20 becomes "N20".
    ''' </summary>
    Private Sub CalibratorManualAttenuationRequested(attenuationDb As Integer)
        Try
            calibratorSerial.Send("N" & attenuationDb.ToString(Globalization.CultureInfo.InvariantCulture))
            Add2Log($"Calibrator manual noise output selected: N{attenuationDb}.")
        Catch ex As Exception
            CalibratorSerialStatusChanged("Unable to select calibrator noise output: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Starts a new trace CSV. With a live recording, the trace goes beside it as the recording
    ''' name plus "-AutoCalibrationTrace.csv", for example obs.sps giving
    ''' obs-AutoCalibrationTrace.csv. Otherwise a UTC-timestamped name is used in the data root. The
    ''' 12 header columns match the 12 values written by AppendAutomaticTraceRow. If anything fails,
    ''' the path is cleared, which turns off all later trace writes.
    ''' </summary>
    Private Sub BeginAutomaticCalibrationTrace()
        Try
            Dim traceDirectory As String
            Dim fileName As String
            If liveRecorder IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(liveRecorder.FilePath) Then
                traceDirectory = Path.GetDirectoryName(liveRecorder.FilePath)
                fileName = Path.GetFileNameWithoutExtension(liveRecorder.FilePath) & "-AutoCalibrationTrace.csv"
            Else
                traceDirectory = RssDataLayout.RootDirectory(appOptions)
                fileName = DateTime.UtcNow.ToString("yyMMddHHmmss", Globalization.CultureInfo.InvariantCulture) & "-AutoCalibrationTrace.csv"
            End If
            Directory.CreateDirectory(traceDirectory)
            autoCalibrationTracePath = EnsureUniqueFilePath(Path.Combine(traceDirectory, fileName))
            File.WriteAllText(autoCalibrationTracePath, "RecordType,UTC,Measurement,Stage,AttenuationDb,Offset,Gain,Step,TemperatureK,ADC,SlopeFromPrevious,Note" & Environment.NewLine, System.Text.Encoding.UTF8)
            AppendAutomaticTraceAction("Automatic calibration trace started.")
            Add2Log("Automatic calibration trace: " & autoCalibrationTracePath)
        Catch ex As Exception
            autoCalibrationTracePath = ""
            Add2Log("Unable to create automatic calibration trace: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one POINT row for each calibrator step the stage measures; stages not listed write
    ''' nothing. The arrays are indexed directly by step number, so FinalCalibration needs index 15.
    ''' </summary>
    Private Sub TraceAutomaticCalibrationMeasurement(stage As AutomaticTuneStage, adcReadings As Double(), temperatures As Double())
        If String.IsNullOrWhiteSpace(autoCalibrationTracePath) Then Return
        Dim steps() As Integer
        Select Case stage
            Case AutomaticTuneStage.OffsetCheck
                steps = {1}
            Case AutomaticTuneStage.GainBaseline, AutomaticTuneStage.GainProbe, AutomaticTuneStage.GainVerify
                steps = {1, 8}
            Case AutomaticTuneStage.WeakSensitivityCheck
                steps = {1, 2, 3}
            Case AutomaticTuneStage.CompressionCheck
                steps = {1, 8, 10, 12, 14}
            Case AutomaticTuneStage.RangeFillVerify
                steps = {1, 2, 3, 8, 12, 14}
            Case AutomaticTuneStage.FinalCalibration
                steps = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15}
            Case Else
                Return
        End Select
        Dim previous As Integer = -1
        For Each measuredStep In steps
            Dim slope As String = ""
            If previous >= 0 Then
                ' The slope is the ADC change per decade of temperature, with temperatures floored
                ' at 1 before the log. For example, 300 K to 3000 K gives a denominator of 1, so
                ' ADC 1000 to 1500 gives a slope of 500. The slope stays blank for the first step
                ' or when the temperature does not rise.
                Dim denominator As Double = Math.Log10(Math.Max(1.0R, temperatures(measuredStep))) - Math.Log10(Math.Max(1.0R, temperatures(previous)))
                If denominator > 0 Then slope = ((adcReadings(measuredStep) - adcReadings(previous)) / denominator).ToString("G12", Globalization.CultureInfo.InvariantCulture)
            End If
            AppendAutomaticTraceRow("POINT", measuredStep.ToString(Globalization.CultureInfo.InvariantCulture), temperatures(measuredStep).ToString("G12", Globalization.CultureInfo.InvariantCulture), adcReadings(measuredStep).ToString("G12", Globalization.CultureInfo.InvariantCulture), slope, "")
            previous = measuredStep
        Next
    End Sub

    Private Sub AppendAutomaticTraceAction(note As String)
        AppendAutomaticTraceRow("ACTION", "", "", "", "", note)
    End Sub

    ''' <summary>
    ''' Each append reopens the file, so rows already written remain if the run stops. The UTC time
    ''' uses the round-trip "O" format. If an append fails, the path is cleared, so tracing stops
    ''' for the rest of the run and the failure is logged only once.
    ''' </summary>
    Private Sub AppendAutomaticTraceRow(recordType As String, stepText As String, temperatureText As String, adcText As String, slopeText As String, note As String)
        If String.IsNullOrWhiteSpace(autoCalibrationTracePath) Then Return
        Try
            Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            Dim values As String() = {
                recordType,
                DateTime.UtcNow.ToString("O", culture),
                autoCalibrationIteration.ToString(culture),
                autoTuneStage.ToString(),
                autoAttenuation.ToString("G12", culture),
                autoOffset.ToString("G12", culture),
                autoGain.ToString("G12", culture),
                stepText,
                temperatureText,
                adcText,
                slopeText,
                note
            }
            Dim line As String = String.Join(",", values.Select(Function(value) CsvField(value))) & Environment.NewLine
            File.AppendAllText(autoCalibrationTracePath, line, System.Text.Encoding.UTF8)
        Catch ex As Exception
            Add2Log("Unable to append automatic calibration trace: " & ex.Message)
            autoCalibrationTracePath = ""
        End Try
    End Sub

    ''' <summary>
    ''' Quotes a field only when it contains a comma, a quote, CR or LF, and doubles any inner
    ''' quotes. For example, a,b"c becomes "a,b""c". Nothing (null) becomes an empty field.
    ''' </summary>
    Private Shared Function CsvField(value As String) As String
        Dim text As String = If(value, "")
        If text.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
            Return """" & text.Replace("""", """""") & """"
        End If
        Return text
    End Function

    ''' <summary>
    ''' Remembers which stage to return to after the offset check and resets the correction count
    ''' and search state. It then asks the calibrator for a cycle that measures only step 1. If the
    ''' calibrator window is Nothing, no cycle is started.
    ''' </summary>
    Private Sub BeginAutomaticOffsetCheck(nextStage As AutomaticTuneStage)
        autoStageAfterOffset = nextStage
        autoTuneStage = AutomaticTuneStage.OffsetCheck
        autoOffsetCorrections = 0
        ResetAutomaticOffsetSearch()
        calibratorWindow?.StartAutomaticCycle(autoCalibrationIteration, AutoCalibrationMaximumIterations, {1})
    End Sub

    ''' <summary>
    ''' The fine step is the offset step but never less than 0.25. When the ADC scale is known, the
    ''' saturated step is 1/64 of the offset range and never below the offset step; for example, a
    ''' range of 0..1024 with step 1 gives 16. NaN marks bounds that have not been seen yet, and the
    ''' binary search starts switched off.
    ''' </summary>
    Private Sub ResetAutomaticOffsetSearch()
        autoOffsetSearchStep = Math.Max(0.25R, autoOffsetStep)
        autoOffsetSaturatedSearchStep = If(autoOffsetAdcScale > 0.0R, Math.Max(autoOffsetStep, (autoOffsetMaximum - autoOffsetMinimum) / 64.0R), Math.Max(0.25R, autoOffsetStep))
        autoOffsetLastClipped = Double.NaN
        autoOffsetLastSaturated = Double.NaN
        autoOffsetFirstMeasurable = Double.NaN
        autoOffsetBinarySearch = False
        autoOffsetBinaryLow = Double.NaN
        autoOffsetBinaryHigh = Double.NaN
    End Sub

    ''' <summary>
    ''' Rounds to the nearest multiple of the offset step. Math.Round rounds halves to even, so with
    ''' step 0.5 a value of 1.3 gives 1.5, and 1.25 gives 1.0. A step of zero or less leaves the
    ''' value unchanged.
    ''' </summary>
    Private Function QuantizeAutomaticOffset(value As Double) As Double
        If autoOffsetStep <= 0.0R Then Return value
        Return Math.Round(value / autoOffsetStep) * autoOffsetStep
    End Function

    ''' <summary>
    ''' Moving to the FinalCalibration stage counts as one more measurement and makes tracing record
    ''' all 15 steps. The conclusion is stored in autoFinalCalibrationConclusion.
    ''' </summary>
    Private Sub BeginFinalAutomaticCalibration(conclusion As String)
        autoFinalCalibrationConclusion = conclusion
        autoCalibrationIteration += 1
        autoTuneStage = AutomaticTuneStage.FinalCalibration
        AppendAutomaticTraceAction("Tuning accepted; erased trial plots and started the final full calibration.")
        Add2Log($"Automatic {autoBridgeName} tuning accepted. Trial plots erased; starting final full calibration.")
        calibratorWindow?.SetAutomaticCalibrationState(True, "Tuning accepted. Running the final full calibration…")
        calibratorWindow?.StartAutomaticFinalCalibration(autoCalibrationIteration, AutoCalibrationMaximumIterations)
    End Sub

    ''' <summary>
    ''' Under an hour the format is m:ss, for example 75 s gives "1:15". From an hour up, hours are
    ''' the floored total, for example 26 h 3 min 5 s gives "26:03:05".
    ''' </summary>
    Private Shared Function FormatElapsedTime(elapsed As TimeSpan) As String
        If elapsed.TotalHours >= 1.0R Then
            Return $"{CInt(Math.Floor(elapsed.TotalHours))}:{elapsed.Minutes:00}:{elapsed.Seconds:00}"
        End If
        Return $"{elapsed.Minutes}:{elapsed.Seconds:00}"
    End Function

    ''' <summary>
    ''' Builds the tuning report and returns the report form's dialog result. The point readings and
    ''' slope ratio appear only when the trial limit was not hit; otherwise a limit message is
    ''' shown. The elapsed time, the save question and the trace path are added only when present or
    ''' requested.
    ''' </summary>
    Private Function ShowSequentialCalibrationReport(point1 As Double, point2 As Double, point3 As Double, slopeRatio As Double, trialLimit As Boolean, Optional conclusion As String = "", Optional elapsed As TimeSpan? = Nothing, Optional offerBridgeSave As Boolean = False) As DialogResult
        Dim report As String = $"Measurements used: {autoCalibrationIteration}" & Environment.NewLine &
            $"Front-end attenuation: {autoAttenuation:0.###} dB" & Environment.NewLine &
            $"Offset: {autoOffset:0.######}" & Environment.NewLine &
            $"Gain: {autoGain:0.######}" & Environment.NewLine & Environment.NewLine
        If Not trialLimit Then
            report = report & $"Point 1: {point1:0.0} ADC" & Environment.NewLine &
                $"Point 2: {point2:0.0} ADC" & Environment.NewLine &
                $"Point 3 (step 12): {point3:0.0} ADC" & Environment.NewLine &
                $"Slope 2–3 / slope 1–2: {slopeRatio:0.000}" & Environment.NewLine & Environment.NewLine &
                If(String.IsNullOrWhiteSpace(conclusion), "Offset, lower slope, and compression checks passed.", conclusion)
        Else
            report &= "The measurement limit was reached before all checks passed. Current settings remain active for inspection."
        End If
        If elapsed.HasValue Then
            report = report & Environment.NewLine & Environment.NewLine & "Total tuning and calibration time: " & FormatElapsedTime(elapsed.Value)
        End If
        report = report & Environment.NewLine & Environment.NewLine & $"The {autoBridgeName} settings have not yet been permanently saved."
        If offerBridgeSave Then
            report = report & Environment.NewLine & $"Save the {autoBridgeName} configuration file now?"
        End If
        If Not String.IsNullOrWhiteSpace(autoCalibrationTracePath) Then
            report = report & Environment.NewLine & Environment.NewLine & "Diagnostic trace:" & Environment.NewLine & autoCalibrationTracePath
        End If
        Using reportForm As New AutomaticCalibrationReportForm(report, offerBridgeSave, autoBridgeName)
            Return reportForm.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>
    ''' The parsed response must contain ATTEN, OFFSET and GAIN. A missing key makes the Dictionary
    ''' indexer throw KeyNotFoundException, and any fields set before it keep their new values.
    ''' </summary>
    Private Sub UpdateAutomaticSettingsFromResponse(response As String)
        Dim values As Dictionary(Of String, Double) = ParseSdrPlayControlResponse(response)
        autoAttenuation = values("ATTEN")
        autoOffset = values("OFFSET")
        autoGain = values("GAIN")
    End Sub

End Class
