' Runs a sixteen-step noise-source calibration of a receiver and plots ADC value against source
' temperature on a logarithmic axis. Sweeps arrive through AcceptSweep and are summed under a lock
' while a step is active. BeginStep opens a step. FinishCurrentStep (manual or calibrator-driven
' sequence) or RecordAutomaticStep (timed automatic pass) closes it and turns the sums into
' per-step averages. Text lines from the calibrator reach CalibratorLineReceived, whose step
' markers advance the manual sequence. Finished sequences are written as a per-channel CSV beside
' the observation file, earlier runs stay on the plot as coloured traces, and every hardware or
' settings action leaves the form only as a raised event.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class FormCalibrator

    ''' <summary>
    ''' Steps are indexed 0 to 15. Step 0 is the 63 dB sanity check, and step n from 1 to 15 uses
    ''' (15 - n) * 3 dB of attenuation, so step 1 is 42 dB and step 15 is 0 dB.
    ''' </summary>
    Private Const StepCount = 16

    ''' <summary>
    ''' The form drives no hardware itself; requests and results reach the owner only through these
    ''' events.
    ''' </summary>
    Public Event SettingsRequested As SettingsRequestedEventHandler
    Public Event CalibrationFileLoaded As CalibrationFileLoadedEventHandler
    Public Event DefaultCalibrationFileRequested As DefaultCalibrationFileRequestedEventHandler
    Public Event CommandRequested As CommandRequestedEventHandler
    Public Event CalibrationStartRequested As CalibrationStartRequestedEventHandler
    Public Event CalibrationCancelRequested As CalibrationCancelRequestedEventHandler
    Public Event ManualAttenuationRequested As ManualAttenuationRequestedEventHandler
    ''' <summary>
    ''' Occurs only after every dB step in the current calibration sequence has been completed and the X-Y dataset is saved automatically.
    ''' </summary>
    Public Event CalibrationFileSaved As CalibrationFileSavedEventHandler
    Public Event AutomaticCalibrationRequested As AutomaticCalibrationRequestedEventHandler
    ''' <summary>
    ''' Raised at the end of every automatic pass, and at the end of a manual sequence only when
    ''' steps 1 to 15 are all completed.
    ''' </summary>
    Public Event CalibrationCycleCompleted As CalibrationCycleCompletedEventHandler

    ''' <summary>
    ''' Indexed by step number and filled in step order by BuildStepIndicators.
    ''' </summary>
    Private ReadOnly ledIndicators As New List(Of Label)
    Private ReadOnly stepLabels As New List(Of Label)
    ''' <summary>
    ''' Source temperature in kelvin per step, computed by UpdateTemperatures and overwritten by a
    ''' loaded calibration file.
    ''' </summary>
    Private ReadOnly temperatures(0 To StepCount - 1) As Double
    ''' <summary>
    ''' Mean over a step's sweeps of each sweep's middle-band average; steps not measured hold zero.
    ''' </summary>
    Private ReadOnly adcValues(0 To StepCount - 1) As Double
    ''' <summary>
    ''' Marks steps that hold a measured or loaded value; only steps 1 to 15 are plotted or
    ''' retained.
    ''' </summary>
    Private ReadOnly completed(0 To StepCount - 1) As Boolean
    ''' <summary>
    ''' Guards sampleTotal, sampleCount and sampleChannelTotals, which AcceptSweep may update from a
    ''' non-UI thread while UI code resets or reads them.
    ''' </summary>
    Private ReadOnly sampleGate As New Object
    ''' <summary>
    ''' -1 means no step is collecting, and AcceptSweep then discards sweeps.
    ''' </summary>
    Private activeStep As Integer = -1
    Private sampleTotal As Double
    Private sampleCount As Long
    ''' <summary>
    ''' Per-channel sums over the current step's sweeps; Nothing until the first sweep of the step
    ''' arrives.
    ''' </summary>
    Private sampleChannelTotals() As Double
    ''' <summary>
    ''' Per-channel means of each finished step. Only these are written to the calibration file, and
    ''' loading a file does not fill them.
    ''' </summary>
    Private ReadOnly stepChannelValues(0 To StepCount - 1)() As Double
    Private ReadOnly stepSampleCounts(0 To StepCount - 1) As Long
    ''' <summary>
    ''' Set together with observationPreamble by SetObservationContext; saving needs both.
    ''' </summary>
    Private observationFilePath As String = ""
    Private observationPreamble As RssPreamble
    ''' <summary>
    ''' Path of the last saved or loaded calibration file; empty lets ApplySettings load the
    ''' configured default.
    ''' </summary>
    Private loadedCalibrationFile As String = ""
    Private antennaLossDb As Double
    Private unattenuatedTemperatureK As Double = 1000000.0
    Private stepDurationSeconds As Integer = 10
    ''' <summary>
    ''' True from the start of a sequence until it ends; while set, manual noise selection is
    ''' refused and, outside automatic passes, calibrator lines are read as step markers.
    ''' </summary>
    Private calibrationSequenceWaiting As Boolean
    ''' <summary>
    ''' Deadline set by IgnoreRelayModeResponse; Date.MinValue closes the window.
    ''' </summary>
    Private ignoreRelayModeResponseUntilUtc As Date
    ''' <summary>
    ''' Number taken from the previous step marker, so repeated lines for the same step do not
    ''' advance the sequence.
    ''' </summary>
    Private lastHardwareStepSignature As String = ""
    ''' <summary>
    ''' Upper limit of the plot's ADC axis.
    ''' </summary>
    Private adcMaximum As Double = 4095.0
    Private ReadOnly retainedTraces As New List(Of CalibrationTrace)
    ''' <summary>
    ''' Fires once, 900 ms after a manual sequence ends, and blanks the step LEDs.
    ''' </summary>
    Private ReadOnly ledClearTimer As New Timer With {.Interval = 900}
    ''' <summary>
    ''' Run token: each automatic pass keeps the value it started with, and any later increment
    ''' makes that pass exit at its next check.
    ''' </summary>
    Private automaticQuickRunId As Integer
    ''' <summary>
    ''' Set during automatic passes so CalibratorLineReceived skips step-marker handling.
    ''' </summary>
    Private automaticQuickSampling As Boolean
    ''' <summary>
    ''' Tells StartAutomaticCycle to clear retained traces at the start and to save the calibration
    ''' file at the end.
    ''' </summary>
    Private automaticFinalFullRun As Boolean
    ''' <summary>
    ''' Shows the auto-tune banner on the plot while set.
    ''' </summary>
    Private automaticTuningActive As Boolean
    ''' <summary>
    ''' Nine colours are reused in turn, so the tenth trace is cyan again.
    ''' </summary>
    Private ReadOnly traceColors() As Color = {Color.Cyan, Color.Orange, Color.LimeGreen, Color.Magenta,
                                               Color.Gold, Color.DeepSkyBlue, Color.Tomato, Color.Violet, Color.SpringGreen}

    ''' <summary>
    ''' Snapshot of the step arrays for one run; Number is the label drawn in the plot legend.
    ''' </summary>
    Private NotInheritable Class CalibrationTrace
        Public Property Temperatures() As Double()
        Public Property AdcValues() As Double()
        Public Property Completed() As Boolean()
        Public Property Color As Color
        Public Property Number As Integer
    End Class

    Public Sub New()
        InitializeComponent()
        BuildStepIndicators()
        AddHandler plotPanel.Paint, AddressOf PlotPanelPaint
        AddHandler plotPanel.Resize, Sub() plotPanel.Invalidate()
        AddHandler startButton.Click, AddressOf StartCalibration
        AddHandler autoCalibrationButton.Click, Sub() RaiseEvent AutomaticCalibrationRequested()
        AddHandler completeStepButton.Click, AddressOf CompleteStep
        AddHandler cancelCalibrationButton.Click, AddressOf CancelCalibration
        AddHandler closeButton.Click, Sub() Close()
        AddHandler settingsMenuItem.Click, Sub() RaiseEvent SettingsRequested()
        AddHandler loadFileMenuItem.Click, AddressOf LoadCalibrationFile
        AddHandler newPlotMenuItem.Click, AddressOf NewPlot
        AddHandler erasePlotButton.Click, AddressOf NewPlot
        AddHandler makeDefaultButton.Click, AddressOf MakeLoadedFileDefault
        AddHandler sendCommandButton.Click, AddressOf SendCommand
        AddHandler commandText.KeyDown, AddressOf CommandTextKeyDown
        AddHandler ledClearTimer.Tick, AddressOf ClearCompletedLeds
        ' Needs the label list that BuildStepIndicators fills; temperatures use field defaults
        ' until ApplySettings runs.
        UpdateTemperatures()
    End Sub

    Public Sub ApplySettings(options As SpectrographOptions)
        ' A Nothing options object is ignored, and the current settings stay.
        If options Is Nothing Then Return
        Dim receiver As String = If(options.ReceiverName, "")
        ' The automatic calibration button is shown only when the receiver name contains one of
        ' two receiver-family names, compared case-insensitively.
        autoCalibrationButton.Visible = receiver.IndexOf("SDRPlay", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                                        receiver.IndexOf("RX888", StringComparison.OrdinalIgnoreCase) >= 0
        unattenuatedTemperatureK = Convert.ToDouble(options.CalibrationUnattenuatedTemperatureK)
        antennaLossDb = Convert.ToDouble(options.CalibrationLossDb)
        stepDurationSeconds = options.CalibrationStepDurationSeconds
        comPortValue.Text = "COM" & options.CalibrationComPort.ToString(CultureInfo.InvariantCulture)
        stepDurationValue.Text = options.CalibrationStepDurationSeconds.ToString(CultureInfo.InvariantCulture) & " seconds"
        If firmwareValue.Text.Length = 0 Then firmwareValue.Text = "Not queried"
        If lastReceivedValue.Text.Length = 0 Then lastReceivedValue.Text = "No data received"
        ' Recomputes the step temperatures and rewrites the step labels from the new loss and
        ' source temperature.
        UpdateTemperatures()

        ' The default file is loaded only when none is loaded yet; a failure goes to the status
        ' line and does not escape.
        If loadedCalibrationFile.Length = 0 AndAlso File.Exists(options.DefaultCalibrationFile) Then
            Try
                LoadCalibrationFile(options.DefaultCalibrationFile)
            Catch ex As Exception
                statusLabel.Text = "Unable to load the default calibration file: " & ex.Message
            End Try
        End If
    End Sub

    Public Sub SetAdcMaximum(maximumValue As Integer)
        ' Zero or negative values are ignored and the previous axis maximum is kept.
        If maximumValue <= 0 Then Return
        adcMaximum = maximumValue
        plotPanel.Invalidate()
    End Sub

    Public Sub SetObservationContext(spsFilePath As String, preamble As RssPreamble)
        ' A null path is stored as empty, and SaveCompletedCalibration then refuses to save.
        observationFilePath = If(spsFilePath, "")
        observationPreamble = preamble
    End Sub

    Public Sub AcceptSweep(sweep As RssSweepEventArgs)
        ' Only the first receiver's values are used, and sweeps arriving while no step is active
        ' are dropped.
        If activeStep < 0 OrElse sweep Is Nothing OrElse sweep.ReceiverValues.Length = 0 Then Return
        Dim values() As UShort = sweep.ReceiverValues(0)
        If values Is Nothing OrElse values.Length = 0 Then Return
        ' Averages only the middle 60% of channels. With 100 channels, first is 20 and last is
        ' max(20, 80 - 1) = 79, so 60 channels are summed; with 1 channel both bounds are 0.
        Dim first As Integer = CInt(Math.Floor(values.Length * 0.2))
        Dim last As Integer = Math.Max(first, CInt(Math.Ceiling(values.Length * 0.8)) - 1)
        Dim total As Double
        For index As Integer = first To Math.Min(last, values.Length - 1)
            total += values(index)
        Next
        ' The divisor is the number of channels summed in the loop above, so the bounds and the
        ' divisor always agree.
        Dim average As Double = total / (Math.Min(last, values.Length - 1) - first + 1)
        SyncLock sampleGate
            sampleTotal += average
            sampleCount += 1
            ' The per-channel totals, the total and the count restart with this sweep whenever the
            ' sweep width differs from the previous sweep.
            If sampleChannelTotals Is Nothing OrElse sampleChannelTotals.Length <> values.Length Then
                ReDim sampleChannelTotals(0 To values.Length - 1)
                sampleTotal = average : sampleCount = 1
            End If
            For index As Integer = 0 To values.Length - 1
                sampleChannelTotals(index) += values(index)
            Next
        End SyncLock
        ' Refreshes the status line every tenth sweep; UpdateSampleStatus moves itself to the UI
        ' thread.
        If sampleCount Mod 10 = 0 Then UpdateSampleStatus()
    End Sub

    Private Sub BuildStepIndicators()
        ledIndicators.Clear()
        stepLabels.Clear()
        ledIndicators.AddRange({stepLed0, stepLed1, stepLed2, stepLed3, stepLed4, stepLed5, stepLed6, stepLed7,
                               stepLed8, stepLed9, stepLed10, stepLed11, stepLed12, stepLed13, stepLed14, stepLed15})
        stepLabels.AddRange({stepText0, stepText1, stepText2, stepText3, stepText4, stepText5, stepText6, stepText7,
                            stepText8, stepText9, stepText10, stepText11, stepText12, stepText13, stepText14, stepText15})
        stepLed15.Visible = True
        stepText15.Visible = True
        For index As Integer = 0 To 15
            ' Copies the loop index so each double-click handler keeps its own step number.
            Dim capturedStep = index
            ledIndicators(index).Cursor = Cursors.Hand
            stepLabels(index).Cursor = Cursors.Hand
            AddHandler ledIndicators(index).DoubleClick, Sub() SelectManualNoiseStep(capturedStep)
            AddHandler stepLabels(index).DoubleClick, Sub() SelectManualNoiseStep(capturedStep)
        Next
    End Sub

    Private Sub SelectManualNoiseStep(stepIndex As Integer)
        ' Refused while any sequence or step is running, so a manual switch cannot disturb a
        ' measurement.
        If calibrationSequenceWaiting OrElse activeStep >= 0 Then
            statusLabel.Text = "Manual noise selection is unavailable while a calibration is running."
            Return
        End If

        ' Step 0 turns the relay off through the cancel event instead of requesting an
        ' attenuation.
        If stepIndex = 0 Then
            ClearManualSelection()
            statusLabel.Text = "Relay off; attenuation returned to 63 dB."
            RaiseEvent CalibrationCancelRequested()
            Return
        End If

        ClearManualSelection()
        ledIndicators(stepIndex).BackColor = Color.LimeGreen

        ' Same mapping as the step labels: double-clicking step 5 requests (15 - 5) * 3 = 30 dB.
        Dim attenuation As Integer = (15 - stepIndex) * 3
        statusLabel.Text = $"Manual noise output selected: {attenuation} dB attenuation (N{attenuation})."
        RaiseEvent ManualAttenuationRequested(attenuation)
    End Sub

    Private Sub ClearManualSelection()
        For Each indicator In ledIndicators
            ' This dark colour is the idle LED colour used throughout the form.
            indicator.BackColor = Color.FromArgb(45, 52, 57)
        Next
    End Sub

    Private Sub UpdateTemperatures()
        ' Converts the loss in dB to a power ratio: 0 dB gives 1, and 3 dB gives about 2.
        Dim attenuationRatio As Double = 10 ^ (antennaLossDb / 10.0)
        Dim sourceTemperatureK As Double = unattenuatedTemperatureK * attenuationRatio
        temperatures(0) = 0.0
        temperatures(15) = sourceTemperatureK
        ' Each lower step has half the temperature of the step above, matching 3 dB per step. With
        ' the defaults (1,000,000 K, 0 dB loss), step 14 is 500,000 K and step 1 is 1,000,000 /
        ' 2^14, about 61 K.
        For index As Integer = 14 To 1 Step -1
            temperatures(index) = temperatures(index + 1) / 2.0
        Next
        For index As Integer = 0 To 15
            If index = 0 Then
                ' Step 0 is never plotted, so its label shows no temperature.
                stepLabels(index).Text = "Step 00   63 dB      Sanity check"
            Else
                Dim attenuation As String = $"{(15 - index) * 3} dB"
                stepLabels(index).Text = $"Step {index:00}   {attenuation,-8}   {FormatTemperature(temperatures(index))}"
            End If
        Next
        plotPanel.Invalidate()
    End Sub

    Private Sub StartCalibration(sender As Object, e As EventArgs)
        ledClearTimer.Stop()
        ' Keeps the previous run as a retained trace before the arrays below are cleared.
        RetainCurrentTrace()
        UpdateTemperatures()
        Array.Clear(completed, 0, completed.Length)
        Array.Clear(adcValues, 0, adcValues.Length)
        ' Clearing the jagged array sets every step's channel array to Nothing, which
        ' SaveCompletedCalibration treats as incomplete.
        Array.Clear(stepChannelValues, 0, stepChannelValues.Length)
        Array.Clear(stepSampleCounts, 0, stepSampleCounts.Length)
        For Each indicator In ledIndicators
            indicator.BackColor = Color.FromArgb(45, 52, 57)
        Next
        startButton.Enabled = False
        completeStepButton.Enabled = True
        cancelCalibrationButton.Enabled = True
        ' No step is open yet; step 0 begins only when CalibratorLineReceived sees a 63 dB marker.
        activeStep = -1
        calibrationSequenceWaiting = True
        ' Cleared so the first marker of this run is not taken as a repeat of the last run's final
        ' marker.
        lastHardwareStepSignature = ""
        statusLabel.Text = "Waiting for the calibrator's first step marker…"
        plotPanel.Invalidate()
        RaiseEvent CalibrationStartRequested(stepDurationSeconds)
    End Sub

    ''' <summary>
    ''' Runs a final automatic pass over steps 1 to 15 and saves the completed calibration file.
    ''' </summary>
    Public Sub StartAutomaticFinalCalibration(iteration As Integer, maximumIterations As Integer)
        ' Must be set before the cycle starts, because StartAutomaticCycle reads it both at the
        ' start and at the end.
        automaticFinalFullRun = True
        StartAutomaticCycle(iteration, maximumIterations, Enumerable.Range(1, 15).ToArray())
    End Sub

    ''' <summary>
    ''' Performs one automatic measurement pass over the requested steps.
    ''' </summary>
    ''' <remarks>
    ''' For each step the noise output is selected, the receiver is sampled for the configured step duration,
    ''' and the step LED is lit only while the sample is active.
    ''' </remarks>
    Public Async Sub StartAutomaticCycle(iteration As Integer, maximumIterations As Integer, ParamArray requestedSteps() As Integer)
        ' An empty or missing step list measures step 1 only.
        If requestedSteps Is Nothing OrElse requestedSteps.Length = 0 Then requestedSteps = {1}
        ' Incrementing the token stops any earlier pass still awaiting a delay.
        automaticQuickRunId += 1
        Dim runId As Integer = automaticQuickRunId
        automaticQuickSampling = True
        ledClearTimer.Stop()
        ' A final run starts the plot fresh; other passes keep the previous run as a retained
        ' trace.
        If automaticFinalFullRun Then retainedTraces.Clear() Else RetainCurrentTrace()
        UpdateTemperatures()
        Array.Clear(completed, 0, completed.Length)
        Array.Clear(adcValues, 0, adcValues.Length)
        Array.Clear(stepChannelValues, 0, stepChannelValues.Length)
        Array.Clear(stepSampleCounts, 0, stepSampleCounts.Length)
        ClearCompletedLeds(Nothing, EventArgs.Empty)
        startButton.Enabled = False
        completeStepButton.Enabled = False
        cancelCalibrationButton.Enabled = True
        ' With automaticQuickSampling set, this refuses manual selection but skips calibrator step
        ' markers.
        calibrationSequenceWaiting = True

        statusLabel.Text = $"Automatic receiver calibration measurement {iteration} of {maximumIterations}…"

        For Each relayIndex As Integer In requestedSteps
            ' Checked after every await, because a cancel, a failure or a newer pass can change
            ' the token while this pass waits.
            If runId <> automaticQuickRunId Then Exit Sub
            Dim attenuation As Integer = (15 - relayIndex) * 3
            RaiseEvent ManualAttenuationRequested(attenuation)
            statusLabel.Text = $"Pass {iteration}: allowing N{attenuation} to settle…"
            ' Waits for the switched output to settle before BeginStep, so sweeps taken during
            ' switching are not counted.
            Await Task.Delay(750)
            If runId <> automaticQuickRunId Then Exit Sub

            BeginStep(relayIndex)
            statusLabel.Text = $"Pass {iteration}: measuring {FormatTemperature(temperatures(relayIndex))} (N{attenuation})…"
            ' Samples for the configured step duration, but for at least one second.
            Await Task.Delay(Math.Max(1, stepDurationSeconds) * 1000)
            If runId <> automaticQuickRunId Then Exit Sub

            ' With no sweeps, the pass stops, re-enables Start, tells the owner through
            ' SetAutomaticCalibrationState and the cancel event, and saves nothing.
            If Not RecordAutomaticStep(relayIndex) Then
                automaticQuickRunId += 1
                automaticQuickSampling = False
                automaticFinalFullRun = False
                calibrationSequenceWaiting = False
                startButton.Enabled = True
                SetAutomaticCalibrationState(False, "Automatic calibration stopped because no live sweeps were received.")
                RaiseEvent CalibrationCancelRequested()
                Exit Sub
            End If

            Await Task.Delay(150)
            If runId <> automaticQuickRunId Then Exit Sub
            ' Each step's LED shows green for about 150 ms, then returns to idle.
            ledIndicators(relayIndex).BackColor = Color.FromArgb(45, 52, 57)
        Next

        ' Setting -1 stops AcceptSweep from adding further sweeps to the last step.
        activeStep = -1
        automaticQuickSampling = False
        calibrationSequenceWaiting = False
        startButton.Enabled = True
        RaiseEvent CommandRequested("C")
        plotPanel.Invalidate()
        ' The flag is copied and cleared before saving, so a later pass saves only if
        ' StartAutomaticFinalCalibration sets it again.
        Dim shouldSaveCompletedCalibration As Boolean = automaticFinalFullRun
        automaticFinalFullRun = False
        If shouldSaveCompletedCalibration Then SaveCompletedCalibration()
        ' Clones are passed so handlers cannot change the form's arrays; steps not in the
        ' requested list hold zero and are not marked completed.
        RaiseEvent CalibrationCycleCompleted(DirectCast(adcValues.Clone(), Double()), DirectCast(temperatures.Clone(), Double()), adcMaximum)
    End Sub

    Private Function RecordAutomaticStep(stepIndex As Integer) As Boolean
        Dim count As Long
        Dim total As Double
        Dim channelTotals() As Double = Nothing
        ' Takes a consistent snapshot under the lock, so sweeps arriving later cannot change the
        ' values used below.
        SyncLock sampleGate
            total = sampleTotal
            count = sampleCount
            If sampleChannelTotals IsNot Nothing Then channelTotals = DirectCast(sampleChannelTotals.Clone(), Double())
        End SyncLock

        ' Closes the step before the checks, so AcceptSweep stops adding to it whether or not
        ' recording succeeds.
        activeStep = -1
        If count <= 0 OrElse channelTotals Is Nothing Then
            ledIndicators(stepIndex).BackColor = Color.Firebrick
            Return False
        End If

        ' Example: three sweeps whose middle-band averages are 1000, 1010 and 1020 give 1010.
        adcValues(stepIndex) = total / count
        completed(stepIndex) = True
        stepSampleCounts(stepIndex) = count
        ' Divides each channel's sum by the sweep count to give a per-channel mean for the CSV
        ' file.
        stepChannelValues(stepIndex) = channelTotals.Select(Function(value) value / count).ToArray()
        ledIndicators(stepIndex).BackColor = Color.LimeGreen
        plotPanel.Invalidate()
        Return True
    End Function

    Public Sub SetAutomaticCalibrationState(running As Boolean, message As String)
        ' Drives the plot banner and disables the automatic button while tuning runs.
        automaticTuningActive = running
        autoCalibrationButton.Enabled = Not running
        If Not String.IsNullOrWhiteSpace(message) Then statusLabel.Text = message
        plotPanel.Invalidate()
    End Sub
    Private Sub BeginStep(stepIndex As Integer)
        ' activeStep is set before the reset, and the accumulators are cleared under the lock, so
        ' the new step never inherits the previous step's sums.
        activeStep = stepIndex
        SyncLock sampleGate
            sampleTotal = 0.0
            sampleCount = 0
            sampleChannelTotals = Nothing
        End SyncLock
        ledIndicators(stepIndex).BackColor = Color.Gold
        ' Worded for manual runs; automatic passes replace this text straight after the call.
        statusLabel.Text = $"Collecting step {stepIndex}. Allow the reading to settle, then click Complete Step."
    End Sub

    Private Sub CompleteStep(sender As Object, e As EventArgs)
        FinishCurrentStep(True)
    End Sub

    Private Sub FinishCurrentStep(showMissingSampleMessage As Boolean, Optional endSequence As Boolean = False)
        ' Does nothing when no step is open, so repeated clicks or markers after the end are
        ' harmless.
        If activeStep < 0 Then Return
        Dim total As Double
        Dim count As Long
        Dim channelTotals() As Double = Nothing
        SyncLock sampleGate
            total = sampleTotal
            count = sampleCount
            If sampleChannelTotals IsNot Nothing Then channelTotals = DirectCast(sampleChannelTotals.Clone(), Double())
        End SyncLock
        ' The button path (showMissingSampleMessage True) shows a notice and leaves the step open.
        ' The marker path marks the step red and moves on, because the calibrator has already
        ' switched.
        If count = 0 Then
            If showMissingSampleMessage Then
                MessageBox.Show(Me, "No live receiver sweeps have been collected for this step.", "Calibration",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ledIndicators(activeStep).BackColor = Color.Firebrick
        Else
            adcValues(activeStep) = total / count
            completed(activeStep) = True
            stepSampleCounts(activeStep) = count
            stepChannelValues(activeStep) = channelTotals.Select(Function(value) value / count).ToArray()
            ledIndicators(activeStep).BackColor = Color.LimeGreen
        End If

        Dim finishedStep As Integer = activeStep
        plotPanel.Invalidate()
        ' The sequence ends after step 15, or on any step when endSequence is passed because the
        ' relay returned to the antenna.
        If activeStep = 15 OrElse endSequence Then
            activeStep = -1
            calibrationSequenceWaiting = False
            startButton.Enabled = True
            completeStepButton.Enabled = False
            cancelCalibrationButton.Enabled = True
            statusLabel.Text = If(count > 0,
                $"Calibration complete. Step {finishedStep} used {count:N0} sweeps.",
                $"Calibration ended, but step {finishedStep} received no spectral sweeps.")
            ' Saving needs sweeps in the final step, and SaveCompletedCalibration also checks
            ' every step's channel data.
            If count > 0 Then SaveCompletedCalibration()
            If count > 0 AndAlso Enumerable.Range(1, 15).All(Function(index) completed(index)) Then
                RaiseEvent CalibrationCycleCompleted(DirectCast(adcValues.Clone(), Double()), DirectCast(temperatures.Clone(), Double()), adcMaximum)
            End If
            ' The completed LEDs stay lit briefly, until the timer blanks them.
            ledClearTimer.Start()
        Else
            ' Opens the next step at once, so the next marker closes it.
            BeginStep(activeStep + 1)
            statusLabel.Text = If(count > 0,
                $"Step {finishedStep} plotted from {count:N0} sweeps. Now collecting step {activeStep}.",
                $"Step {finishedStep} had no spectral sweeps. Now collecting step {activeStep}.")
        End If
    End Sub

    Private Sub ClearCompletedLeds(sender As Object, e As EventArgs)
        ' Also the timer's Tick handler; stopping the timer first makes it fire only once.
        ledClearTimer.Stop()
        For Each indicator In ledIndicators
            indicator.BackColor = Color.FromArgb(45, 52, 57)
        Next
    End Sub

    Private Sub SaveCompletedCalibration()
        ' A failure is appended to the existing status text instead of replacing it.
        If String.IsNullOrWhiteSpace(observationFilePath) OrElse observationPreamble Is Nothing Then
            statusLabel.Text &= " No active observation file was available for saving."
            Return
        End If

        ' Any step from 1 to 15 without channel data, including steps filled only by loading a
        ' file, blocks the save.
        If Enumerable.Range(1, 15).Any(Function(stepIndex) stepChannelValues(stepIndex) Is Nothing) Then
            statusLabel.Text &= " Calibration file was not saved because one or more steps were incomplete."
            Return
        End If

        ' The file sits beside the observation file: obs\run1.sps becomes obs\run1-Cal.csv.
        Dim calibrationFile As String = Path.Combine(Path.GetDirectoryName(observationFilePath),
                                                     Path.GetFileNameWithoutExtension(observationFilePath) & "-Cal.csv")
        ' Opened without append, so an existing file of the same name is overwritten.
        Using writer As New StreamWriter(calibrationFile, False, Encoding.UTF8)
            writer.WriteLine("Spectrograph Calibration File TYPE: A")
            writer.WriteLine("Channel,Frequency,Noise Temperature,Raw Value, Num Samples")
            For stepIndex As Integer = 1 To 15
                Dim values() As Double = stepChannelValues(stepIndex)
                For channel As Integer = 0 To values.Length - 1
                    ' Spreads the channels evenly from the low frequency to the high one. With 3
                    ' channels from 20 MHz to 30 MHz, channel 1 has ratio 0.5 and is written as
                    ' 25,000,000 Hz.
                    Dim ratio As Double = If(values.Length <= 1, 0, channel / CDbl(values.Length - 1))
                    Dim frequency As Double = observationPreamble.LowFrequencyHz +
                        ratio * (observationPreamble.HighFrequencyHz - observationPreamble.LowFrequencyHz)
                    writer.WriteLine(String.Join(",",
                        channel.ToString(CultureInfo.InvariantCulture),
                        Math.Round(frequency).ToString(CultureInfo.InvariantCulture),
                        Math.Round(temperatures(stepIndex)).ToString(CultureInfo.InvariantCulture),
                        values(channel).ToString("0.0", CultureInfo.InvariantCulture),
                        stepSampleCounts(stepIndex).ToString(CultureInfo.InvariantCulture)))
                Next
            Next
        End Using
        ' The saved file becomes the loaded file, so Make Default can set it.
        loadedCalibrationFile = calibrationFile
        makeDefaultButton.Enabled = True
        statusLabel.Text &= " Saved " & Path.GetFileName(calibrationFile) & "."
        RaiseEvent CalibrationFileSaved(calibrationFile)
        ' Both events follow each save, so listeners for either one see the new file.
        RaiseEvent CalibrationFileLoaded(calibrationFile)
    End Sub

    Private Sub CancelCalibration(sender As Object, e As EventArgs)
        ' Incrementing the token stops a running automatic pass at its next check. The step arrays
        ' are left as they are, so finished points stay plotted.
        automaticQuickRunId += 1
        automaticQuickSampling = False
        automaticFinalFullRun = False
        ledClearTimer.Stop()
        ClearCompletedLeds(Nothing, EventArgs.Empty)
        ClearManualSelection()
        activeStep = -1
        calibrationSequenceWaiting = False
        startButton.Enabled = True
        completeStepButton.Enabled = False
        cancelCalibrationButton.Enabled = True
        statusLabel.Text = "Calibration canceled. Completed points remain on the plot."
        RaiseEvent CalibrationCancelRequested()
    End Sub

    ''' <summary>
    ''' Menu handler for the overload below; any load error is shown in a message box.
    ''' </summary>
    Private Sub LoadCalibrationFile(sender As Object, e As EventArgs)
        Using dialog As New OpenFileDialog With {
            .Title = "Load Calibration File",
            .Filter = "Calibration CSV files (*.csv)|*.csv|All files (*.*)|*.*",
            .FileName = loadedCalibrationFile}
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                LoadCalibrationFile(dialog.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Load Calibration File", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Sub LoadCalibrationFile(filePath As String)
        Dim rows As New List(Of Tuple(Of Integer, Double, Double))
        ' Rows need four fields with an integer channel and numeric temperature and raw value;
        ' header and malformed lines fail to parse and are skipped. The frequency field is not
        ' read.
        For Each rawLine In File.ReadLines(filePath)
            Dim fields() As String = rawLine.Split(","c)
            Dim channel As Integer
            Dim temperature As Double
            Dim rawValue As Double
            If fields.Length >= 4 AndAlso
               Integer.TryParse(fields(0).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, channel) AndAlso
               TryParseNumber(fields(2), temperature) AndAlso TryParseNumber(fields(3), rawValue) Then
                rows.Add(Tuple.Create(channel, temperature, rawValue))
            End If
        Next
        ' Throws before anything changes, so a file with no usable rows leaves the plot as it was.
        If rows.Count = 0 Then Throw New InvalidDataException("No calibration data rows were found in the selected file.")
        Dim maximumChannel As Integer = rows.Max(Function(row) row.Item1)
        ' Uses the same middle band as AcceptSweep: highest channel 99 gives channels 20 to 79.
        Dim firstChannel As Integer = CInt(Math.Floor((maximumChannel + 1) * 0.2))
        Dim lastChannel As Integer = CInt(Math.Ceiling((maximumChannel + 1) * 0.8)) - 1
        ' Each distinct temperature becomes one point whose raw value is averaged over its band
        ' channels. Points are sorted ascending, and at most the 15 lowest are kept.
        Dim averagedRows() As Tuple(Of Double, Double) = rows _
            .Where(Function(row) row.Item1 >= firstChannel AndAlso row.Item1 <= lastChannel) _
            .GroupBy(Function(row) row.Item2) _
            .OrderBy(Function(group) group.Key) _
            .Select(Function(group) Tuple.Create(group.Key, group.Average(Function(row) row.Item3))) _
            .Take(15) _
            .ToArray()

        ' Retains the current run before the loaded points replace it.
        RetainCurrentTrace()
        Array.Clear(completed, 0, completed.Length)
        Array.Clear(adcValues, 0, adcValues.Length)
        For Each indicator In ledIndicators
            indicator.BackColor = Color.FromArgb(45, 52, 57)
        Next

        ' Lowest temperature goes to step 1. Steps beyond the number of points keep their old
        ' temperatures but stay not completed.
        For index As Integer = 0 To averagedRows.Length - 1
            Dim stepIndex As Integer = index + 1
            temperatures(stepIndex) = averagedRows(index).Item1
            adcValues(stepIndex) = averagedRows(index).Item2
            completed(stepIndex) = True
            ' These labels show ADC values instead of attenuation until UpdateTemperatures
            ' rewrites them.
            stepLabels(stepIndex).Text = $"Step {stepIndex:00}   {FormatTemperature(temperatures(stepIndex))}   ADC {adcValues(stepIndex):0.0}"
        Next

        loadedCalibrationFile = Path.GetFullPath(filePath)
        makeDefaultButton.Enabled = True
        statusLabel.Text = $"Loaded {averagedRows.Length} calibration points from {Path.GetFileName(filePath)}."
        plotPanel.Invalidate()
        RaiseEvent CalibrationFileLoaded(loadedCalibrationFile)
    End Sub

    ''' <summary>
    ''' Clears every trace and resets loaded temperatures to computed ones, so the plot starts
    ''' empty.
    ''' </summary>
    Private Sub NewPlot(sender As Object, e As EventArgs)
        activeStep = -1
        retainedTraces.Clear()
        Array.Clear(completed, 0, completed.Length)
        Array.Clear(adcValues, 0, adcValues.Length)
        For Each indicator In ledIndicators
            indicator.BackColor = Color.FromArgb(45, 52, 57)
        Next
        loadedCalibrationFile = ""
        makeDefaultButton.Enabled = False
        startButton.Enabled = True
        completeStepButton.Enabled = False
        cancelCalibrationButton.Enabled = True
        UpdateTemperatures()
        statusLabel.Text = "Calibration plot erased."
        plotPanel.Invalidate()
    End Sub

    Private Sub RetainCurrentTrace()
        ' Runs with no completed step from 1 to 15 are not retained.
        If completed.Skip(1).Any(Function(value) value) Then
            retainedTraces.Add(New CalibrationTrace With {
                .Temperatures = DirectCast(temperatures.Clone(), Double()),
                .AdcValues = DirectCast(adcValues.Clone(), Double()),
                .Completed = DirectCast(completed.Clone(), Boolean()),
                .Color = traceColors(retainedTraces.Count Mod traceColors.Length),
                .Number = retainedTraces.Count + 1})
        End If
    End Sub

    Private Sub MakeLoadedFileDefault(sender As Object, e As EventArgs)
        ' Does nothing when no file is loaded.
        If loadedCalibrationFile.Length = 0 Then Return
        RaiseEvent DefaultCalibrationFileRequested(loadedCalibrationFile)
        statusLabel.Text = $"Default calibration file: {Path.GetFileName(loadedCalibrationFile)}"
    End Sub

    Private Sub SendCommand(sender As Object, e As EventArgs)
        Dim command As String = commandText.Text.Trim()
        ' Surrounding spaces are trimmed, and blank input sends nothing.
        If command.Length = 0 Then Return
        RaiseEvent CommandRequested(command)
        statusLabel.Text = "Calibrator command entered: " & command
        commandText.Clear()
    End Sub

    Private Sub CommandTextKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Stops Enter from also reaching the text box after the command is sent.
            e.SuppressKeyPress = True
            SendCommand(sender, EventArgs.Empty)
        End If
    End Sub

    Public Sub SetCalibratorHardwareStatus(firmware As String, lastReceived As String)
        ' Can be called from any thread; BeginInvoke re-enters on the UI thread and returns
        ' without waiting.
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() SetCalibratorHardwareStatus(firmware, lastReceived)))
            Return
        End If
        firmwareValue.Text = If(firmware, "")
        lastReceivedValue.Text = If(lastReceived, "")
    End Sub

    Public Sub CalibratorLineReceived(line As String)
        ' Lines arriving after the form is disposed are dropped, because BeginInvoke would fail on
        ' a disposed form.
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() CalibratorLineReceived(line)))
            Return
        End If
        lastReceivedValue.Text = line
        ' Within two seconds of IgnoreRelayModeResponse, the first line mentioning relay or latch,
        ' or starting with L0, L1 or OK, is swallowed, and doing so closes the window.
        If Date.UtcNow <= ignoreRelayModeResponseUntilUtc AndAlso
           (line.IndexOf("relay", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            line.IndexOf("latch", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            Regex.IsMatch(line.Trim(), "^(?:L[01]|OK)\b", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)) Then
            ignoreRelayModeResponseUntilUtc = Date.MinValue
            Return
        End If
        ' Takes a firmware version such as "v 2.1" from any line: a v, whitespace, then dotted
        ' digits.
        Dim version As Match = Regex.Match(line, "\bv\s+\d+(?:\.\d+)*", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        If version.Success Then firmwareValue.Text = version.Value
        If calibrationSequenceWaiting AndAlso Not automaticQuickSampling Then
            ' A return-to-antenna line closes any open step as the last one and ends the sequence.
            If IsRelayReturnedToAntenna(line) Then
                If activeStep >= 0 Then FinishCurrentStep(False, True)
                calibrationSequenceWaiting = False
                Return
            End If
            Dim signature As String = Nothing
            ' Only a marker whose number differs from the previous marker counts, so a repeated
            ' line cannot skip a step.
            If TryGetHardwareStepSignature(line, signature) AndAlso
                Not signature.Equals(lastHardwareStepSignature, StringComparison.OrdinalIgnoreCase) Then
                lastHardwareStepSignature = signature
                If activeStep < 0 Then
                    ' Before the first step, markers other than 63 dB only update the signature;
                    ' the sequence waits for the 63 dB marker.
                    If IsFullAttenuationStep(line) Then BeginStep(0)
                Else
                    ' FinishCurrentStep records the open step and opens the next one.
                    FinishCurrentStep(False)
                End If
            End If
        End If
    End Sub

    Public Sub IgnoreRelayModeResponse()
        ' Opens a two-second window in which CalibratorLineReceived swallows one relay-mode reply.
        ignoreRelayModeResponseUntilUtc = Date.UtcNow.AddSeconds(2.0)
    End Sub

    Private Shared Function IsFullAttenuationStep(line As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(line) AndAlso
            Regex.IsMatch(line, "(?<!\d)63(?:\.0+)?\s*dB", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    End Function

    Private Shared Function TryGetHardwareStepSignature(line As String, ByRef signature As String) As Boolean
        ' Lines containing MinAttn are never markers, even when they carry dB or a number.
        If String.IsNullOrWhiteSpace(line) OrElse line.IndexOf("MinAttn", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
        If line.IndexOf("dB", StringComparison.OrdinalIgnoreCase) < 0 AndAlso line.IndexOf("N =", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
           line.IndexOf("attn", StringComparison.OrdinalIgnoreCase) < 0 AndAlso line.IndexOf("atten", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
           line.IndexOf("Temp =", StringComparison.OrdinalIgnoreCase) < 0 AndAlso line.IndexOf("step", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        ' The first number in the line is the signature: "Step 4: 33 dB" gives "4". A keyword line
        ' with no digits uses its trimmed text.
        Dim numberMatch As Match = Regex.Match(line, "[-+]?\d+(?:\.\d+)?", RegexOptions.CultureInvariant)
        signature = If(numberMatch.Success, numberMatch.Value, line.Trim())
        Return signature.Length > 0
    End Function

    Private Shared Function IsRelayReturnedToAntenna(line As String) As Boolean
        ' Any line containing finished or complete ends the sequence, whether or not it mentions a
        ' relay.
        If line.IndexOf("finished", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            line.IndexOf("complete", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If line.IndexOf("Relays", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
            line.IndexOf("relay", StringComparison.OrdinalIgnoreCase) < 0 Then Return False
        ' Otherwise a relay line must also say OFF, R0 or connected to antenna.
        Return line.IndexOf("OFF", StringComparison.OrdinalIgnoreCase) >= 0 OrElse line.IndexOf("R0", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
            line.IndexOf("connected to antenna", StringComparison.OrdinalIgnoreCase) >= 0
    End Function
    Private Shared Function TryParseNumber(text As String, ByRef value As Double) As Boolean
        ' Invariant culture is tried first, so "1.5" reads as 1.5 even where the current culture
        ' uses a decimal comma.
        Return Double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, value) _
            OrElse Double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.CurrentCulture, value)
    End Function

    Private Sub UpdateSampleStatus()
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf UpdateSampleStatus))
            Return
        End If
        Dim count As Long
        SyncLock sampleGate
            count = sampleCount
        End SyncLock
        ' Shown only while a step is open, so a late refresh does not overwrite end-of-run text.
        If activeStep >= 0 Then statusLabel.Text = $"Collecting step {activeStep}: {count:N0} live sweeps received."
    End Sub

    Private Sub PlotPanelPaint(sender As Object, e As PaintEventArgs)
        Dim canvas = e.Graphics
        canvas.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        ' Fixed margins leave room for axis labels, and each side is at least 40 pixels on tiny
        ' panels.
        Dim plot As New Rectangle(70, 28, Math.Max(40, plotPanel.ClientSize.Width - 95), Math.Max(40, plotPanel.ClientSize.Height - 90))
        Using axisPen As New Pen(Color.FromArgb(145, 185, 195)), gridPen As New Pen(Color.FromArgb(35, 75, 82))
            Using labelBrush As New SolidBrush(Color.FromArgb(195, 225, 228))
                canvas.DrawRectangle(axisPen, plot)
                If automaticTuningActive Then
                    Using statusFont As New Font(Me.Font, FontStyle.Bold)
                        Using statusBrush As New SolidBrush(Color.White)
                            Dim statusText = "Auto Tune in Progress - Please Wait"
                            Dim statusSize As SizeF = canvas.MeasureString(statusText, statusFont)
                            Dim statusX As Single = plot.Left + Math.Max(0.0F, (plot.Width - statusSize.Width) / 2.0F)
                            Dim statusY As Single = Math.Max(1.0F, plot.Top - statusSize.Height - 2.0F)
                            canvas.DrawString(statusText, statusFont, statusBrush, statusX, statusY)
                        End Using
                    End Using
                End If

                Dim allTraces As List(Of CalibrationTrace) = retainedTraces.ToList()
                ' The live run is added by reference, not copied, and takes the next colour and
                ' number so it matches its later retained copy.
                If completed.Skip(1).Any(Function(value) value) Then allTraces.Add(New CalibrationTrace With {.Temperatures = temperatures, .AdcValues = adcValues, .Completed = completed, .Color = traceColors(retainedTraces.Count Mod traceColors.Length), .Number = retainedTraces.Count + 1})
                Dim maximumAdc As Double = Math.Max(1.0, adcMaximum)

                ' The vertical ADC axis keeps the bottom of the graph anchored to zero while the upper limit follows the
                ' receiver's maximum ADC value.
                For index As Integer = 0 To 5
                    ' Six grid lines divide 0 to the ADC maximum into fifths; with 4095 the labels
                    ' are 0, 819, 1638, 2457, 3276 and 4095.
                    Dim y As Single = plot.Bottom - CSng(index / 5.0 * plot.Height)
                    canvas.DrawLine(gridPen, plot.Left, y, plot.Right, y)
                    canvas.DrawString((maximumAdc * index / 5.0).ToString("0", CultureInfo.InvariantCulture), Font, labelBrush, 6, y - 8)
                Next

                ' Step 1 holds each trace's lowest temperature, so the axis starts at the smallest
                ' step-1 value, but never below 1 K.
                Dim minimumTemperature As Double = Math.Max(1.0,
                                                            allTraces.Select(Function(trace) trace.Temperatures(1)).DefaultIfEmpty(temperatures(1)).Min())
                ' The upper temperature limit is the configured unattenuated temperature scaled by the configured loss,
                ' as used for the step temperatures.
                Dim maximumTemperature As Double = Math.Max(minimumTemperature * 1.01,
                                                            unattenuatedTemperatureK * (10 ^ (antennaLossDb / 10.0)))
                ' The 1% margin above keeps maximumLog above minimumLog, so the divisions below
                ' never divide by zero.
                Dim minimumLog As Double = Math.Log10(minimumTemperature)
                Dim maximumLog As Double = Math.Log10(maximumTemperature)
                Dim legendY As Integer = plot.Top + 5
                For Each retainedTrace In allTraces
                    Dim points As New List(Of PointF)
                    For index As Integer = 1 To 15
                        If Not retainedTrace.Completed(index) Then Continue For
                        ' Position is linear in log10 of the temperature: with a 61 K to 1,000,000
                        ' K axis, 7,800 K lies about half way. Values outside the axis are clamped
                        ' to its edges.
                        Dim ratio As Double = (Math.Log10(Math.Max(1.0, retainedTrace.Temperatures(index))) - minimumLog) / (maximumLog - minimumLog)
                        Dim x As Single = plot.Left + CSng(Math.Max(0.0, Math.Min(1.0, ratio)) * plot.Width)
                        ' ADC values are clamped between zero and the axis maximum before scaling.
                        Dim y As Single = plot.Bottom - CSng(Math.Min(maximumAdc, Math.Max(0.0, retainedTrace.AdcValues(index))) / maximumAdc * plot.Height)
                        points.Add(New PointF(x, y))
                    Next
                    Using linePen As New Pen(retainedTrace.Color, 2.0F),
                        pointBrush As New SolidBrush(retainedTrace.Color)
                        ' DrawLines needs at least two points; a single completed step draws only
                        ' its dot.
                        If points.Count > 1 Then canvas.DrawLines(linePen, points.ToArray())
                        For Each plotPoint In points
                            canvas.FillEllipse(pointBrush, plotPoint.X - 3, plotPoint.Y - 3, 6, 6)
                        Next
                        ' Trace numbers are stacked down the top right of the plot as a legend in
                        ' each trace's colour.
                        canvas.DrawString(retainedTrace.Number.ToString(CultureInfo.InvariantCulture), Font, pointBrush, plot.Right - 22, legendY)
                    End Using
                    legendY += Font.Height + 2
                Next

                canvas.DrawString("ADC value", Font, labelBrush, 7, 7)
                canvas.DrawString("Antenna temperature (K, logarithmic scale)", Font, labelBrush, plot.Left + plot.Width / 3.0F, plot.Bottom + 35)
                ' Ticks are the minimum, each power of ten strictly between the limits, and the
                ' maximum. From 30.5 K to 1,000,000 K they are 30.5, 100, 1,000, 10,000, 100,000
                ' and 1,000,000.
                Dim temperatureTicks As New List(Of Double) From {minimumTemperature}
                Dim tickTemperature As Double = 10 ^ Math.Ceiling(Math.Log10(minimumTemperature))
                While tickTemperature < maximumTemperature
                    If tickTemperature > minimumTemperature Then temperatureTicks.Add(tickTemperature)
                    tickTemperature *= 10
                End While
                ' The maximum is added only when the last tick differs from it by more than one
                ' part in a million.
                If Math.Abs(temperatureTicks.Last() - maximumTemperature) / maximumTemperature > 0.000001 Then
                    temperatureTicks.Add(maximumTemperature)
                End If
                For Each temperature In temperatureTicks
                    Dim ratio As Double = (Math.Log10(temperature) - minimumLog) / (maximumLog - minimumLog)
                    Dim x As Single = plot.Left + CSng(ratio * plot.Width)
                    canvas.DrawLine(gridPen, x, plot.Top, x, plot.Bottom)
                    canvas.DrawString(FormatTemperature(temperature), Font, labelBrush, x - 18, plot.Bottom + 8)
                Next
            End Using
        End Using
    End Sub

    Private Shared Function FormatTemperature(value As Double) As String
        ' 2,500,000 gives "2.5 MK", 500,000 gives "500 KK", and 61.03 gives "61 K".
        If value >= 1000000 Then Return (value / 1000000.0).ToString("0.#", CultureInfo.InvariantCulture) & " MK"
        If value >= 1000 Then Return (value / 1000.0).ToString("0.#", CultureInfo.InvariantCulture) & " KK"
        Return value.ToString("0", CultureInfo.InvariantCulture) & " K"
    End Function

    Public Delegate Sub SettingsRequestedEventHandler()
    Public Delegate Sub CalibrationFileLoadedEventHandler(filePath As String)
    Public Delegate Sub DefaultCalibrationFileRequestedEventHandler(filePath As String)
    Public Delegate Sub CommandRequestedEventHandler(command As String)
    Public Delegate Sub CalibrationStartRequestedEventHandler(stepDurationSeconds As Integer)
    Public Delegate Sub CalibrationCancelRequestedEventHandler()
    Public Delegate Sub ManualAttenuationRequestedEventHandler(attenuationDb As Integer)
    Public Delegate Sub CalibrationFileSavedEventHandler(filePath As String)
    Public Delegate Sub AutomaticCalibrationRequestedEventHandler()
    ''' <summary>
    ''' Both arrays hold sixteen values indexed by step number, step 0 included.
    ''' </summary>
    Public Delegate Sub CalibrationCycleCompletedEventHandler(adcReadings() As Double, noiseTemperatures() As Double, maximumAdc As Double)
End Class
