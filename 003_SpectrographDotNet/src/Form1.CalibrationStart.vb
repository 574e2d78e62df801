' Starts three calibration workflows from the form. The first averages every channel of a local
' receiver for 60 seconds and saves the result as a correction file. The second sends setup
' commands to a serial calibrator and cancels it. The third begins automatic attenuation, offset
' and gain tuning of an SDRPlay2RSS or RX888toRSS bridge. Correction capture shares its sums,
' sweep count and completion source with sweep handling under correctionCaptureGate. Automatic
' tuning stores the original receiver settings so that a cancel can restore them.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Partial Public Class Form1
    Inherits Form

    Private Async Sub RunCorrectionWizard()
        ' Capture needs sweeps from a local receiver, so Client mode and remote live sources are
        ' refused before any prompt appears.
        If currentModeName = "Client" OrElse currentLiveIsRemote Then
            MessageBox.Show(Me, "Correction capture is available for a local receiver in Stand Alone or Server mode.", "Create Correction File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim prompt = "This will average every channel for 60 seconds using the VB6 correction-capture method." &
                     Environment.NewLine & Environment.NewLine &
                     "Keep the receiver and antenna configuration unchanged. Start now?"
        If MessageBox.Show(Me, prompt, "Create Correction File", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) <> DialogResult.OK Then Return

        ' Records whether the capture started the receiver, so it is stopped afterwards only in
        ' that case and a receiver the user was already running keeps running.
        Dim localStartedByCapture = Not LocalReceiverConnected()
        If localStartedByCapture Then
            If Not Await StartLocalReceiverNowAsync() Then Return
        End If

        ' Polls every 100 ms for up to 10 seconds, because the preamble supplies the receiver and
        ' channel counts that size the sum arrays.
        Dim startWait = DateTime.UtcNow.AddSeconds(10)
        While livePreamble Is Nothing AndAlso DateTime.UtcNow < startWait
            Await Task.Delay(100)
        End While
        If livePreamble Is Nothing Then
            If localStartedByCapture Then Await StopLocalReceiverAsync()
            MessageBox.Show(Me, "No receiver preamble or sweeps arrived.", "Create Correction File", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' RunContinuationsAsynchronously keeps whatever completes this task from running the rest
        ' of this method inline on its own thread.
        Dim completion As New TaskCompletionSource(Of CorrectionCaptureResult)(TaskCreationOptions.RunContinuationsAsynchronously)
        SyncLock correctionCaptureGate
            ' Each receiver gets a sum array with one element per channel of the preamble.
            ' The sums, count, start time and completion are set together under the lock.
            correctionCaptureSums = Enumerable.Range(0, livePreamble.ReceiverCount).Select(Function(unused) New Double(livePreamble.ChannelCount - 1) {}).ToArray()
            ' For a preamble with 2 receivers and 1024 channels, the line above creates two zeroed
            ' 1024-element arrays, and the count restarts so it covers only this capture.
            correctionCaptureSweeps = 0
            correctionCaptureStartedUtc = DateTime.UtcNow
            correctionCaptureCompletion = completion
        End SyncLock

        Dim wizard As New CorrectionWizardForm()
        Dim canceled = False
        Dim captureResult As CorrectionCaptureResult = Nothing
        Try
            ' The cancel handler is attached before Show and BeginCapture, so a cancel made at any
            ' point during the capture is handled.
            AddHandler wizard.CaptureCanceled, AddressOf OnCorrectionWizardCanceled
            wizard.Show(Me)
            wizard.BeginCapture()
            Try
                captureResult = Await completion.Task
                wizard.ShowSaving()
            Catch ex As TaskCanceledException
                canceled = True
            Finally
                ' The wizard closes on success, on cancel and on any other exception; an
                ' unexpected exception still reaches the outer Finally, which disposes the wizard.
                wizard.Close()
            End Try

            ' Stopping happens after the wizard closes and whether or not the capture was
            ' canceled.
            If localStartedByCapture Then Await StopLocalReceiverAsync()

            If canceled Then
                Add2Log("Correction capture canceled.")
            ElseIf captureResult IsNot Nothing Then
                SaveCapturedCorrection(captureResult)
            End If
        Finally
            wizard.Dispose()
        End Try
    End Sub

    Private Async Sub CalibratorStartRequested(stepDurationSeconds As Integer)
        Try
            Dim minimumAttenuationText = appOptions.CalibrationMinimumAttenuationDb.ToString("0.0", CultureInfo.InvariantCulture)
            ' The value is formatted with the invariant culture and one decimal, so a minimum of
            ' 10 dB is sent as "M10.0" whatever the system locale.
            calibratorSerial.Send("M" & minimumAttenuationText)
            Await Task.Delay(300)
            calibratorWindow?.IgnoreRelayModeResponse()
            ' Each command is followed by a 300 ms pause before the next one, giving the
            ' calibrator time to handle the M and L commands before calibration starts.
            calibratorSerial.Send(If(appOptions.CalibrationRelayIsLatching, "L1", "L0"))
            Await Task.Delay(300)
            Await calibratorSerial.StartCalibrationAsync(stepDurationSeconds)
            Add2Log($"Calibrator started with {stepDurationSeconds:N0}-second steps; minimum attenuation {minimumAttenuationText} dB; relay mode " &
                 If(appOptions.CalibrationRelayIsLatching, "latching (L1).", "non-latching (L0)."))
        Catch ex As Exception
            ' Any failure in the sequence is shown as calibrator status, and the remaining
            ' commands are not sent.
            CalibratorSerialStatusChanged("Unable to start calibrator: " & ex.Message)
        End Try
    End Sub

    Private Async Sub CalibratorCancelRequested()
        Try
            ' C is sent on every cancel; receiver settings are restored only when automatic tuning
            ' is running.
            calibratorSerial.Send("C")
            Add2Log("Calibration canceled; C command sent to calibrator.")
            If autoCalibrationActive Then
                ' The flag is cleared before the await, so a second cancel that arrives during the
                ' restore does not restore again.
                autoCalibrationActive = False
                Await ApplySdrPlayControlSettingsAsync(autoOriginalAttenuation, autoOriginalOffset, autoOriginalGain)
                calibratorWindow?.SetAutomaticCalibrationState(False, $"Automatic calibration canceled; original {autoBridgeName} settings restored.")
                Add2Log($"Automatic {autoBridgeName} calibration canceled; original receiver settings restored.")
            End If
        Catch ex As Exception
            CalibratorSerialStatusChanged("Unable to cancel calibrator: " & ex.Message)
        End Try
    End Sub

    Private Async Sub StartAutomaticSdrPlayCalibration()
        If autoCalibrationActive Then Return
        ' Matching is a case-insensitive substring search; if both names match, the RX888 defaults
        ' and bridge name are used.
        Dim sdrPlay = appOptions.ReceiverName.IndexOf("SDRPlay", StringComparison.OrdinalIgnoreCase) >= 0
        Dim rx888 = appOptions.ReceiverName.IndexOf("RX888", StringComparison.OrdinalIgnoreCase) >= 0
        If Not sdrPlay AndAlso Not rx888 Then
            MessageBox.Show(Me, "Automatic receiver tuning currently supports SDRPlay2RSS and RX888toRSS.", "Automatic Calibration", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' OrElse skips negotiation when no connection exists; negotiation gets 1500 ms and the
            ' GET reply gets 3000 ms.
            If Not rssClient.IsConnected OrElse Not Await rssClient.NegotiateControlAsync(1500) Then
                Throw New InvalidOperationException("The receiver bridge control channel is not available.")
            End If
            Dim settings = ParseSdrPlayControlResponse(Await rssClient.SendControlCommandAsync("GET", 3000))
            autoBridgeName = If(rx888, "RX888toRSS", "SDRPlay2RSS")
            autoAttenuationMinimum = ControlSetting(settings, "ATTEN_MIN", 0.0)
            autoAttenuationMaximum = ControlSetting(settings, "ATTEN_MAX", If(rx888, 31.5, 59.0))
            ' Limits missing from the GET reply take the bridge-specific defaults; steps and gain
            ' bounds are floored so they stay positive, and the gain maximum never falls below the
            ' gain minimum.
            autoAttenuationStep = Math.Max(0.001, ControlSetting(settings, "ATTEN_STEP", If(rx888, 0.5, 1.0)))
            autoOffsetMinimum = ControlSetting(settings, "OFFSET_MIN", -100000.0)
            autoOffsetMaximum = ControlSetting(settings, "OFFSET_MAX", 100000.0)
            autoOffsetStep = Math.Max(0.00000001, ControlSetting(settings, "OFFSET_STEP", If(rx888, 1.0, 0.00000001)))
            autoOffsetAdcScale = Math.Max(0.0, ControlSetting(settings, "OFFSET_ADC_SCALE", If(rx888, 1, 0)))
            autoGainMinimum = Math.Max(0.00000001, ControlSetting(settings, "GAIN_MIN", 0.000001))
            autoGainMaximum = Math.Max(autoGainMinimum, ControlSetting(settings, "GAIN_MAX", If(rx888, 16, 1000)))
            ' The current values are read without fallbacks, unlike the limits above.
            autoAttenuation = settings("ATTEN")
            autoOffset = settings("OFFSET")
            autoGain = settings("GAIN")
            ' The originals are kept for restoring on cancel. The best values start at the current
            ' settings with an infinite score, so the first scored trial replaces them.
            autoOriginalAttenuation = autoAttenuation
            autoOriginalOffset = autoOffset
            autoOriginalGain = autoGain
            autoBestAttenuation = autoAttenuation
            autoBestOffset = autoOffset
            autoBestGain = autoGain
            autoBestScore = Double.PositiveInfinity
            ' NaN marks that no earlier gain or slope measurement exists yet.
            autoPreviousGain = Double.NaN
            autoPreviousLowerSlope = Double.NaN
            autoOffsetCorrections = 0
            autoGainCorrections = 0
            autoCompressionRestarts = 0
            autoAttenuationTrialActive = False
            BeginAutomaticCalibrationTrace()
            autoCalibrationIteration = 1
            ' The active flag is set only after all tuning state is initialized, and tuning begins
            ' with the gain-baseline offset check.
            autoCalibrationActive = True
            autoCalibrationStartedUtc = DateTime.UtcNow
            autoFinalCalibrationConclusion = ""
            Add2Log($"Automatic {autoBridgeName} calibration started: attenuation {autoAttenuation:0.###} dB, offset {autoOffset:0.######}, gain {autoGain:0.######}.")
            calibratorWindow?.SetAutomaticCalibrationState(True, "Automatic calibration started. Cancel remains available at all times.")
            BeginAutomaticOffsetCheck(AutomaticTuneStage.GainBaseline)
        Catch ex As Exception
            ' Any failure during setup leaves tuning inactive and reports the error in the window
            ' and the log.
            autoCalibrationActive = False
            calibratorWindow?.SetAutomaticCalibrationState(False, "Unable to start automatic calibration: " & ex.Message)
            Add2Log("Unable to start automatic SDRPlay calibration: " & ex.Message)
        End Try
    End Sub

End Class
