' Runs a Windows Forms window that finds a USB receiver, loads its firmware, runs capture and FFT
' tests, and hosts a live server (RssTestServer) that streams spectra to a client and accepts
' control commands. ValueChanged handlers copy control values into the shared static
' Rx888OperatingSettings, and ApplicationSettings restores those values when the window is shown
' and saves them when it closes. Each async button handler disables its buttons and runs the
' device work through Task.Run. Afterwards it re-enables buttons from a fresh
' Rx888Detection.Detect call. Two cancellation sources are Nothing while idle and serve as running
' flags for continuous acquisition and the live server. Control commands can arrive off the UI
' thread and are marshalled onto it before any control is touched.
Imports System.IO

Public Class Form1

    ''' <summary>
    ''' The spectrum produced most recently by any FFT path, the pipeline test or the live server;
    ''' picSpectrum_Paint draws it, and while it is Nothing the box is only cleared to black.
    ''' </summary>
    Private currentSpectrum As SingleFft.SpectrumResult
    ''' <summary>
    ''' Non-Nothing only while the continuous acquisition loop runs, so it also acts as that loop's
    ''' running flag; the start handler returns at once when it is set, and the loop's Finally
    ''' disposes it and sets it back to Nothing.
    ''' </summary>
    Private streamCancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Counts averaged spectra shown since the last continuous start; it is reset to zero on each
    ''' start.
    ''' </summary>
    Private continuousUpdateCount As Long
    ''' <summary>
    ''' Running flag for the live server: btnTestRss_Click stops the server when this is set and
    ''' starts it otherwise; the server's Finally disposes it and clears it.
    ''' </summary>
    Private rssTestCancellation As Threading.CancellationTokenSource
    ''' <summary>
    ''' Restore point for the RESTORE command. It is cleared when each live server session starts,
    ''' filled on the session's first HELLO, and left unchanged by later HELLOs, so RESTORE returns
    ''' to the values the session began with.
    ''' </summary>
    Private controlOriginalCaptured As Boolean
    Private controlOriginalAttenuation As Double
    Private controlOriginalOffset As Double
    Private controlOriginalGain As Double

    ' Display the actual application version in the title bar and detect the
    ' RX888 state as soon as the window is visible.
    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Dim assemblyVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Text = $"RX888toRSS - {assemblyVersion.Major}.{assemblyVersion.Minor}.{assemblyVersion.Build}"

        ' Settings are loaded before detection; each value assigned there fires its ValueChanged
        ' handler, which also writes it into Rx888OperatingSettings.
        LoadSavedSettings()
        RunDetection()

    End Sub

    ' Refresh the current RX888 detection result.
    Private Sub btnDetect_Click(sender As Object, e As EventArgs) _
        Handles btnDetect.Click

        RunDetection()

    End Sub

    ''' <summary>
    ''' Disables itself at once so repeated clicks do nothing; the loop then ends either at its
    ''' While check or through the OperationCanceledException raised by its cancellable delay.
    ''' </summary>
    Private Sub btnStopContinuous_Click(sender As Object, e As EventArgs) _
        Handles btnStopContinuous.Click

        btnStopContinuous.Enabled = False
        streamCancellation?.Cancel()

    End Sub

    ''' <summary>
    ''' Answers one pipe-separated command of the form id|ACTION[|PARAMETER|VALUE], and each reply
    ''' begins with the echoed id and then OK or ERROR. For example, "7|SET|ATTEN|10.3" in direct
    ''' mode snaps to 10.5 dB (10.3/0.5 = 20.6, rounded to 21 steps) and returns
    ''' "7|OK|ATTEN=10.5|..." with the full settings.
    ''' </summary>
    Private Function HandleRssControlCommand(command As String) As String

        ' When the server calls from a worker thread, the method re-runs itself on the UI thread
        ' through a synchronous Invoke, because every branch reads or writes controls; the caller
        ' blocks until the reply string comes back.
        If InvokeRequired Then Return CStr(Invoke(
            New Func(Of String, String)(AddressOf HandleRssControlCommand), command))

        ' The first field is the request id and is echoed back without trimming; input with no
        ' pipe, such as "5", gets "5|ERROR|MISSING_COMMAND".
        Dim parts = command.Split("|"c)
        Dim requestId = If(parts.Length > 0, parts(0), "0")
        If parts.Length < 2 Then Return requestId & "|ERROR|MISSING_COMMAND"

        ' Action names are trimmed and compared without regard to case, so " hello" matches HELLO.
        Dim action = parts(1).Trim().ToUpperInvariant()
        If action = "HELLO" Then
            ' HELLO only records the restore point the first time in a session, because
            ' CaptureControlOriginals returns early once the flag is set.
            CaptureControlOriginals()
            Return requestId & "|OK|CONTROL=1|BRIDGE=RX888toRSS|VERSION=1"
        End If
        If action = "GET" Then
            Return ControlSettingsResponse(requestId)
        End If
        If action = "RESTORE" Then
            ' RESTORE needs an earlier HELLO in the current live session, since each session start
            ' clears the flag.
            If Not controlOriginalCaptured Then Return requestId & "|ERROR|NO_RESTORE_POINT"
            ' The restore goes through the same clamping path as other changes, so values that no
            ' longer fit the control ranges are pulled to the nearest limit.
            ApplyControlSettings(controlOriginalAttenuation, controlOriginalOffset, controlOriginalGain)
            Return ControlSettingsResponse(requestId)
        End If
        If action = "SAVE" Then
            ' SAVE writes every form value to storage, not only the three values this protocol can
            ' change.
            SaveCurrentSettings()
            Return requestId & "|OK|SAVED"
        End If
        ' Any action that is not handled above falls through here, so an unknown action such as
        ' "3|FOO" gets EXPECTED_SET_PARAMETER_VALUE, as does a SET without both a parameter and a
        ' value.
        If action <> "SET" OrElse parts.Length < 4 Then Return requestId & "|ERROR|EXPECTED_SET_PARAMETER_VALUE"

        Dim value As Double
        ' Parsing uses the invariant culture so "0.5" reads the same on every system locale;
        ' NumberStyles.Float accepts a sign, a decimal point, an exponent and surrounding spaces,
        ' but no thousands separators.
        If Not Double.TryParse(parts(3), Globalization.NumberStyles.Float,
            Globalization.CultureInfo.InvariantCulture, value) Then
            Return requestId & "|ERROR|INVALID_NUMBER"
        End If

        Select Case parts(2).Trim().ToUpperInvariant()
            Case "ATTEN", "ATTENUATION"
                ' The attenuation limits depend on the input mode: 0 to 28 dB in 1 dB steps for
                ' the tuner, and 0 to 31.5 dB in 0.5 dB steps for direct input;
                ' ControlSettingsResponse reports the same limits.
                Dim tunerMode = Rx888OperatingSettings.InputMode =
                    Rx888OperatingSettings.ReceiverInputMode.Tuner
                Dim maximumAttenuation = If(tunerMode, 28.0, 31.5)
                Dim attenuationStep = If(tunerMode, 1.0, 0.5)
                ' The value is rounded to the nearest step and then clamped. Math.Round rounds
                ' halves to even, so 10.25 in direct mode gives 20.5 steps, which rounds to 20
                ' (10.0 dB); -3 becomes 0 and 40 becomes 31.5.
                Dim attenuation = Math.Max(0.0, Math.Min(maximumAttenuation,
                    Math.Round(value / attenuationStep) * attenuationStep))
                nudAttenuation.Value = CDec(attenuation)
                ' AttenuationSteps counts half-decibels in both modes, so 10.5 dB stores 21 and a
                ' tuner value of 10 dB stores 20.
                Rx888OperatingSettings.AttenuationSteps = CUShort(attenuation * 2)
                ' Sends the new attenuation to the running capture without restarting it.
                Rx888RawCapture.ApplyLiveAttenuation()
            Case "OFFSET"
                Dim maximumOffset = Rx888OperatingSettings.MaximumOutputOffset
                ' The offset is first kept within plus or minus MaximumOutputOffset, then rounded
                ' to a whole number and clamped to the control; nudOutputOffset_ValueChanged then
                ' moves the track bar and updates OutputOffset.
                Dim offset = Math.Max(CDbl(-maximumOffset), Math.Min(CDbl(maximumOffset), value))
                nudOutputOffset.Value = Math.Max(nudOutputOffset.Minimum,
                    Math.Min(nudOutputOffset.Maximum, CDec(Math.Round(offset))))
            Case "GAIN", "SCALE"
                ' Out-of-range gain is rejected rather than clamped, unlike attenuation and
                ' offset, and the reply carries no settings.
                If value < 0.1 OrElse value > 16 Then Return requestId & "|ERROR|GAIN_OUT_OF_RANGE"
                ' Assigning the control fires nudOutputGain_ValueChanged, which writes OutputGain
                ' to the operating settings.
                nudOutputGain.Value = Math.Max(nudOutputGain.Minimum,
                    Math.Min(nudOutputGain.Maximum, CDec(value)))
            Case Else
                Return requestId & "|ERROR|UNKNOWN_PARAMETER"
        End Select
        lblStatus.Text = "Receiver settings adjusted by RSSDN calibration control."
        ' A successful SET replies with the full settings after the change, so the client sees
        ' what was actually applied after rounding and clamping.
        Return ControlSettingsResponse(requestId)

    End Function

    ''' <summary>
    ''' Records the three values the control protocol can change, once per live session.
    ''' </summary>
    Private Sub CaptureControlOriginals()

        If controlOriginalCaptured Then Return
        controlOriginalAttenuation = CDbl(nudAttenuation.Value)
        controlOriginalOffset = CDbl(nudOutputOffset.Value)
        controlOriginalGain = CDbl(nudOutputGain.Value)
        controlOriginalCaptured = True

    End Sub

    ''' <summary>
    ''' Applies restored values through the controls, each clamped to the control's own range;
    ''' attenuation is not snapped to a step here because these values came from the controls.
    ''' </summary>
    Private Sub ApplyControlSettings(attenuation As Double, outputOffset As Double, outputGain As Double)

        nudAttenuation.Value = Math.Max(nudAttenuation.Minimum,
            Math.Min(nudAttenuation.Maximum, CDec(attenuation)))
        ' AttenuationSteps is computed from the clamped control value, not from the argument, so
        ' the device setting matches what the form shows.
        Rx888OperatingSettings.AttenuationSteps = CUShort(CDbl(nudAttenuation.Value) * 2)
        Rx888RawCapture.ApplyLiveAttenuation()
        nudOutputOffset.Value = Math.Max(nudOutputOffset.Minimum,
            Math.Min(nudOutputOffset.Maximum, CDec(Math.Round(outputOffset))))
        nudOutputGain.Value = Math.Max(nudOutputGain.Minimum,
            Math.Min(nudOutputGain.Maximum, CDec(outputGain)))

    End Sub

    ''' <summary>
    ''' Builds the full OK reply of key=value fields. Invariant culture keeps "." as the decimal
    ''' point. The attenuation limits follow the current input mode, and the offset limits come from
    ''' the control, which UpdateOutputOffsetRange keeps at plus or minus MaximumOutputOffset.
    ''' </summary>
    Private Function ControlSettingsResponse(requestId As String) As String

        Dim culture = Globalization.CultureInfo.InvariantCulture
        Dim tunerMode = Rx888OperatingSettings.InputMode =
            Rx888OperatingSettings.ReceiverInputMode.Tuner
        Dim maximumAttenuation = If(tunerMode, 28.0, 31.5)
        Dim attenuationStep = If(tunerMode, 1.0, 0.5)
        Return requestId & "|OK|ATTEN=" & nudAttenuation.Value.ToString(culture) &
            "|OFFSET=" & nudOutputOffset.Value.ToString(culture) &
            "|GAIN=" & nudOutputGain.Value.ToString(culture) &
            "|ATTEN_MIN=0|ATTEN_MAX=" & maximumAttenuation.ToString(culture) &
            "|ATTEN_STEP=" & attenuationStep.ToString(culture) &
            "|OFFSET_MIN=" & nudOutputOffset.Minimum.ToString(culture) &
            "|OFFSET_MAX=" & nudOutputOffset.Maximum.ToString(culture) &
            "|OFFSET_STEP=1|OFFSET_ADC_SCALE=1|GAIN_MIN=0.1|GAIN_MAX=16"

    End Function

    ''' <summary>
    ''' Shows or hides the test buttons and the spectrum box, and moves the status label and details
    ''' box to fixed positions so the window can shrink from 724 to 370 pixels high when the tests
    ''' are hidden.
    ''' </summary>
    Private Sub chkShowTests_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkShowTests.CheckedChanged

        Dim showTests = chkShowTests.Checked
        btnReadSamples.Visible = showTests
        btnSingleFft.Visible = showTests
        btnAverageFft.Visible = showTests
        btnStartContinuous.Visible = showTests
        btnStopContinuous.Visible = showTests
        btnTestAsync.Visible = showTests
        btnTestPipeline.Visible = showTests
        picSpectrum.Visible = showTests
        If showTests Then
            lblStatus.Location = New Point(24, 324)
            txtDetails.Location = New Point(24, 354)
            ClientSize = New Size(784, 724)
        Else
            lblStatus.Location = New Point(24, 230)
            txtDetails.Location = New Point(24, 260)
            ClientSize = New Size(784, 370)
        End If

    End Sub

    ''' <summary>
    ''' The numeric box and the track bar update each other, and the inequality checks stop the two
    ''' handlers from calling each other endlessly; each path also writes the offset into
    ''' Rx888OperatingSettings.
    ''' </summary>
    Private Sub nudOutputOffset_ValueChanged(sender As Object, e As EventArgs) _
        Handles nudOutputOffset.ValueChanged

        ' The box always holds whole numbers, because every assignment elsewhere rounds first, so
        ' CInt loses nothing here.
        Dim offset = CInt(nudOutputOffset.Value)
        If trkOutputOffset.Value <> offset Then trkOutputOffset.Value = offset
        Rx888OperatingSettings.OutputOffset = offset

    End Sub

    Private Sub trkOutputOffset_ValueChanged(sender As Object, e As EventArgs) _
        Handles trkOutputOffset.ValueChanged

        If nudOutputOffset.Value <> CDec(trkOutputOffset.Value) Then
            nudOutputOffset.Value = CDec(trkOutputOffset.Value)
        End If
        Rx888OperatingSettings.OutputOffset = trkOutputOffset.Value

    End Sub

    Private Sub nudOutputGain_ValueChanged(sender As Object, e As EventArgs) _
        Handles nudOutputGain.ValueChanged

        Rx888OperatingSettings.OutputGain = CDbl(nudOutputGain.Value)

    End Sub

    Private Sub nudIntegrationTime_ValueChanged(sender As Object, e As EventArgs) _
        Handles nudIntegrationTime.ValueChanged

        Rx888OperatingSettings.IntegrationTimeMs = CDbl(nudIntegrationTime.Value)

    End Sub

    Private Sub cmbOutputBits_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cmbOutputBits.SelectedIndexChanged

        ' Index 1 means 16-bit output and any other index means 12-bit. OutputBits is set before
        ' the offset range is recomputed from MaximumOutputOffset.
        Rx888OperatingSettings.OutputBits = If(cmbOutputBits.SelectedIndex = 1, 16, 12)
        UpdateOutputOffsetRange()

    End Sub

    Private Sub cmbInputMode_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cmbInputMode.SelectedIndexChanged

        ' Index 1 selects the tuner, whose frequency controls reach 1700 MHz; direct input stops
        ' at 32 MHz.
        Dim tunerMode = cmbInputMode.SelectedIndex = 1
        ' Read before the maxima change: lowering them to 32 clamps both values to 32.
        Dim stopAboveDirect = nudStopFrequency.Value > 32
        nudStartFrequency.Maximum = If(tunerMode, 1700, 32)
        nudStopFrequency.Maximum = If(tunerMode, 1700, 32)
        ' Switching to the tuner with a start below 32 MHz or a stop at or below 32 MHz, for
        ' example from 6 to 13.98, resets the range to 100 to 108 MHz.
        If tunerMode AndAlso (nudStartFrequency.Value < 32 OrElse nudStopFrequency.Value <= 32) Then
            nudStartFrequency.Value = 100
            nudStopFrequency.Value = 108
        ElseIf Not tunerMode AndAlso stopAboveDirect Then
            nudStartFrequency.Value = 6
            nudStopFrequency.Value = 13.984375D
        End If
        ' Each frequency assignment above already pushed values while the old mode was still set,
        ' so the frequencies are pushed once more after InputMode changes.
        Rx888OperatingSettings.InputMode =
            If(tunerMode, Rx888OperatingSettings.ReceiverInputMode.Tuner,
                Rx888OperatingSettings.ReceiverInputMode.Direct)
        UpdateOperatingFrequencyValues()

    End Sub

    Private Sub OperatingFrequency_ValueChanged(sender As Object, e As EventArgs) _
        Handles nudStartFrequency.ValueChanged, nudStopFrequency.ValueChanged

        UpdateOperatingFrequencyValues()

    End Sub

    Private Sub UpdateOperatingFrequencyValues()

        Rx888OperatingSettings.StartFrequencyMhz = CDbl(nudStartFrequency.Value)
        Rx888OperatingSettings.StopFrequencyMhz = CDbl(nudStopFrequency.Value)

    End Sub

    ''' <summary>
    ''' Clamps the offset controls into plus or minus MaximumOutputOffset and then moves their
    ''' limits there. Clamping first means that, when the range shrinks, each new value still lies
    ''' within the old limits. For example, an offset of 500 with a new maximum of 100 becomes 100
    ''' first, which also updates OutputOffset through the ValueChanged handler.
    ''' </summary>
    Private Sub UpdateOutputOffsetRange()

        Dim maximum = Rx888OperatingSettings.MaximumOutputOffset
        If nudOutputOffset.Value > maximum Then nudOutputOffset.Value = maximum
        If nudOutputOffset.Value < -maximum Then nudOutputOffset.Value = -maximum
        If trkOutputOffset.Value > maximum Then trkOutputOffset.Value = maximum
        If trkOutputOffset.Value < -maximum Then trkOutputOffset.Value = -maximum
        nudOutputOffset.Minimum = -maximum
        nudOutputOffset.Maximum = maximum
        trkOutputOffset.Minimum = -maximum
        trkOutputOffset.Maximum = maximum
        ' Places about eight ticks on each side of zero using integer division, with at least one
        ' unit between ticks; a maximum of 4 would otherwise give 0.
        trkOutputOffset.TickFrequency = Math.Max(1, maximum \ 8)

    End Sub

    Private Sub lnkAbout_LinkClicked(sender As Object,
        e As LinkLabelLinkClickedEventArgs) Handles lnkAbout.LinkClicked

        Using about As New AboutForm()
            about.ShowDialog(Me)
        End Using

    End Sub

    ''' <summary>
    ''' The order matters. Input mode is set first because it sets the frequency maxima that the
    ''' saved frequencies are clamped against, and output bits are set before the offset so the
    ''' offset range is correct when the offset is clamped. Attenuation and VGA reach
    ''' Rx888OperatingSettings only when the live server starts or when a control command changes
    ''' them.
    ''' </summary>
    Private Sub LoadSavedSettings()

        Dim settings = ApplicationSettings.Load()
        ' Only "Tuner", in any letter case, selects the tuner; any other stored value selects
        ' direct input.
        cmbInputMode.SelectedIndex =
            If(String.Equals(settings.InputMode, "Tuner", StringComparison.OrdinalIgnoreCase), 1, 0)
        nudStartFrequency.Value = CDec(Math.Max(CDbl(nudStartFrequency.Minimum),
            Math.Min(CDbl(nudStartFrequency.Maximum), settings.StartFrequencyMhz)))
        nudStopFrequency.Value = CDec(Math.Max(CDbl(nudStopFrequency.Minimum),
            Math.Min(CDbl(nudStopFrequency.Maximum), settings.StopFrequencyMhz)))
        nudAttenuation.Value = Math.Max(nudAttenuation.Minimum,
            Math.Min(nudAttenuation.Maximum, settings.AttenuationDb))
        nudVga.Value = Math.Max(nudVga.Minimum, Math.Min(nudVga.Maximum, CDec(settings.VgaSetting)))
        cmbOutputBits.SelectedIndex = If(settings.OutputBits = 16, 1, 0)
        nudOutputOffset.Value = Math.Max(nudOutputOffset.Minimum,
            Math.Min(nudOutputOffset.Maximum, CDec(settings.OutputOffset)))
        nudOutputGain.Value = Math.Max(nudOutputGain.Minimum, Math.Min(nudOutputGain.Maximum, settings.OutputGain))
        nudIntegrationTime.Value = Math.Max(nudIntegrationTime.Minimum,
            Math.Min(nudIntegrationTime.Maximum, settings.IntegrationTimeMs))
        chkShowTests.Checked = settings.ShowTestControls
        ' The handler is called directly because assigning Checked its current value raises no
        ' CheckedChanged, and the layout still has to match the saved choice.
        chkShowTests_CheckedChanged(chkShowTests, EventArgs.Empty)

    End Sub

    ''' <summary>
    ''' Writes one snapshot of the form; the mode is stored as "Tuner" or "Direct" and the bits as
    ''' 16 or 12, which are the forms LoadSavedSettings reads back.
    ''' </summary>
    Private Sub SaveCurrentSettings()

        ApplicationSettings.Save(New ApplicationSettings.Values With {
            .StartFrequencyMhz = CDbl(nudStartFrequency.Value),
            .StopFrequencyMhz = CDbl(nudStopFrequency.Value),
            .InputMode = If(cmbInputMode.SelectedIndex = 1, "Tuner", "Direct"),
            .AttenuationDb = nudAttenuation.Value,
            .VgaSetting = CInt(nudVga.Value),
            .OutputBits = If(cmbOutputBits.SelectedIndex = 1, 16, 12),
            .OutputOffset = CInt(nudOutputOffset.Value),
            .OutputGain = nudOutputGain.Value,
            .IntegrationTimeMs = nudIntegrationTime.Value,
            .ShowTestControls = chkShowTests.Checked
        })

    End Sub

    ''' <summary>
    ''' Locks only the settings that stay fixed during a live session; offset, gain and integration
    ''' time stay editable, and their handlers apply changes while the server runs.
    ''' </summary>
    Private Sub SetOperatingControls(enabled As Boolean)

        nudStartFrequency.Enabled = enabled
        nudStopFrequency.Enabled = enabled
        cmbInputMode.Enabled = enabled
        nudAttenuation.Enabled = enabled
        nudVga.Enabled = enabled
        cmbOutputBits.Enabled = enabled

    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) _
        Handles MyBase.FormClosing

        Try
            SaveCurrentSettings()
        Catch ex As Exception
            ' The application should still close even if settings storage is unavailable.
        End Try
        ' Cancelling both sources lets a running acquisition loop or live server leave through its
        ' cancellation path while the window closes.
        streamCancellation?.Cancel()
        rssTestCancellation?.Cancel()

    End Sub

    ''' <summary>
    ''' The firmware button is disabled whatever the argument is; only RunDetection enables it, when
    ''' it finds the bootloader. The Stop button is handled separately by the continuous loop.
    ''' </summary>
    Private Sub SetAcquisitionButtons(enabled As Boolean)

        btnDetect.Enabled = enabled
        btnReadSamples.Enabled = enabled
        btnSingleFft.Enabled = enabled
        btnAverageFft.Enabled = enabled
        btnStartContinuous.Enabled = enabled
        btnTestAsync.Enabled = enabled
        btnTestPipeline.Enabled = enabled
        btnLoadFirmware.Enabled = False

    End Sub

    ''' <summary>
    ''' Draws a fixed grid of five lines per axis, from -20 to -100 dB down the side (20 dB per
    ''' division) and from 0 to 32 MHz across (8 MHz per division), with margins left for the
    ''' labels.
    ''' </summary>
    Private Sub picSpectrum_Paint(sender As Object, e As PaintEventArgs) _
        Handles picSpectrum.Paint

        e.Graphics.Clear(Color.Black)
        If currentSpectrum Is Nothing Then Return

        Dim plot = New Rectangle(45, 10, picSpectrum.ClientSize.Width - 60,
            picSpectrum.ClientSize.Height - 40)
        Using gridPen As New Pen(Color.FromArgb(55, 255, 255, 255)),
            tracePen As New Pen(Color.Lime, 1),
            labelBrush As New SolidBrush(Color.White)

            For gridStep = 0 To 4
                ' Multiplication binds tighter than integer division, so each grid line falls at
                ' gridStep times the height divided by 4, rounded down to a whole pixel.
                Dim y = plot.Top + gridStep * plot.Height \ 4
                e.Graphics.DrawLine(gridPen, plot.Left, y, plot.Right, y)
                e.Graphics.DrawString($"{-20 - gridStep * 20} dB", Font, labelBrush, 2, y - 7)

                Dim x = plot.Left + gridStep * plot.Width \ 4
                e.Graphics.DrawLine(gridPen, x, plot.Top, x, plot.Bottom)
                e.Graphics.DrawString($"{gridStep * 8} MHz", Font, labelBrush, x - 18, plot.Bottom + 5)
            Next

            ' One point per bin, spread evenly so the first bin sits on the left edge and the last
            ' bin on the right edge.
            Dim points(currentSpectrum.PowerDb.Length - 1) As PointF
            For index = 0 To points.Length - 1
                Dim x = plot.Left + CSng(index) / CSng(points.Length - 1) * plot.Width
                ' Power is clamped to the -20 to -100 dB grid and then scaled so -20 maps to the
                ' top; for example, -60 dB gives (-20 + 60) / 80 = 0.5, which is half-way down.
                Dim db = Math.Max(-100.0, Math.Min(-20.0, currentSpectrum.PowerDb(index)))
                Dim y = plot.Top + CSng((-20 - db) / 80) * plot.Height
                points(index) = New PointF(x, y)
            Next
            e.Graphics.DrawLines(tracePen, points)
        End Using

    End Sub

    ' Check the receiver state and enable only the actions that are meaningful
    ' for the RX888 currently attached to this computer.
    Private Sub RunDetection()

        Try
            ' Any state other than bootloader or operational is handled as "not found", and any
            ' exception from detection is shown in the status area instead.
            Dim result = Rx888Detection.Detect()

            Select Case result.State

                Case Rx888Detection.Rx888State.Bootloader

                ' The bootloader state is the only case in which firmware loading is offered and
                ' all capture buttons are disabled.
                btnLoadFirmware.Enabled = True
                btnReadSamples.Enabled = False
                btnSingleFft.Enabled = False
                btnAverageFft.Enabled = False
                btnStartContinuous.Enabled = False
                btnTestAsync.Enabled = False
                btnTestPipeline.Enabled = False
                lblStatus.Text = "RX888 bootloader detected"
                lblStatus.ForeColor = Color.DarkOrange
                txtDetails.Text =
                    $"Device: {result.Description}{Environment.NewLine}" &
                    $"ID: {result.InstanceId}{Environment.NewLine}{Environment.NewLine}" &
                    "The USB connection is working. The receiver is waiting for firmware."

                Case Rx888Detection.Rx888State.Operational

                btnLoadFirmware.Enabled = False
                btnReadSamples.Enabled = True
                btnSingleFft.Enabled = True
                btnAverageFft.Enabled = True
                btnStartContinuous.Enabled = True
                btnTestAsync.Enabled = True
                btnTestPipeline.Enabled = True
                lblStatus.Text = "RX888 operational"
                lblStatus.ForeColor = Color.DarkGreen
                txtDetails.Text =
                    $"Device: {result.Description}{Environment.NewLine}" &
                    $"ID: {result.InstanceId}{Environment.NewLine}{Environment.NewLine}" &
                    "RX888 firmware is loaded and the receiver is ready to open."

                Case Else

                btnLoadFirmware.Enabled = False
                btnReadSamples.Enabled = False
                btnSingleFft.Enabled = False
                btnAverageFft.Enabled = False
                btnStartContinuous.Enabled = False
                btnTestAsync.Enabled = False
                btnTestPipeline.Enabled = False
                lblStatus.Text = "RX888 not found"
                lblStatus.ForeColor = Color.Firebrick
                txtDetails.Text =
                    "No RX888 bootloader or operational receiver was found." &
                    Environment.NewLine &
                    "Check its power, USB cable, and USB 3 port, then click Detect RX888."

            End Select

        Catch ex As Exception

            lblStatus.Text = "Detection error"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        End Try

    End Sub

    ' Load the firmware image into RAM and re-scan USB, so the same
    ' detection result drives the UI.
    Private Async Sub btnLoadFirmware_Click(sender As Object, e As EventArgs) _
        Handles btnLoadFirmware.Click

        ' Detect stays disabled until the Finally block, so a second detection cannot overlap the
        ' load and the pause that follows it.
        btnDetect.Enabled = False
        btnLoadFirmware.Enabled = False
        lblStatus.Text = "Loading firmware..."
        lblStatus.ForeColor = Color.DarkOrange

        Try

            ' The firmware image is looked up in a Firmware folder next to the executable.
            Dim firmwarePath = Path.Combine(AppContext.BaseDirectory, "Firmware", "SDDC_FX3.img")
            ' Loading runs off the UI thread; the text it returns is shown, and RunDetection then
            ' sets the buttons for whatever state the receiver reports after reconnecting.
            txtDetails.Text = Await Task.Run(Function() Rx888FirmwareLoader.LoadToRam(firmwarePath))

            ' Give the receiver time to reconnect before detecting it again.
            Await Task.Delay(2500)
            RunDetection()

        Catch ex As Exception

            lblStatus.Text = "Firmware load failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        Finally

            btnDetect.Enabled = True

        End Try

    End Sub

    ''' <summary>
    ''' The firmware button stays disabled afterwards; only the Detect button, through RunDetection,
    ''' can turn it back on.
    ''' </summary>
    Private Async Sub btnReadSamples_Click(sender As Object, e As EventArgs) _
        Handles btnReadSamples.Click

        btnDetect.Enabled = False
        btnLoadFirmware.Enabled = False
        btnReadSamples.Enabled = False
        lblStatus.Text = "Reading ADC samples..."
        lblStatus.ForeColor = Color.DarkOrange

        Try

            Dim result = Await Task.Run(Function() Rx888RawCapture.CaptureStatistics())
            lblStatus.Text = "Raw sample capture succeeded"
            lblStatus.ForeColor = Color.DarkGreen
            txtDetails.Text = result.ToString()

        Catch ex As Exception

            lblStatus.Text = "Raw sample capture failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        Finally

            btnDetect.Enabled = True
            ' Detect runs again on the UI thread, so the button returns only if the receiver is
            ' still operational.
            btnReadSamples.Enabled = Rx888Detection.Detect().State = Rx888Detection.Rx888State.Operational

        End Try

    End Sub

    Private Async Sub btnSingleFft_Click(sender As Object, e As EventArgs) _
        Handles btnSingleFft.Click

        btnSingleFft.Enabled = False
        lblStatus.Text = "Computing single FFT..."
        lblStatus.ForeColor = Color.DarkOrange

        Try
            ' Both the capture and the FFT run on a worker thread; the result is stored for
            ' painting and drawn by Invalidate.
            currentSpectrum = Await Task.Run(Function() _
                SingleFft.Compute(Rx888RawCapture.CaptureSamples()))
            lblStatus.Text = "Single FFT succeeded"
            lblStatus.ForeColor = Color.DarkGreen
            ' The bin width is 64000 kHz divided by FftSize; at 4096 points that is 15.625 kHz.
            txtDetails.Text =
                $"FFT: {SingleFft.FftSize:N0} points, Hann window{Environment.NewLine}" &
                $"Frequency span: 0 to 32 MHz; bin width: {64000.0 / SingleFft.FftSize:F3} kHz{Environment.NewLine}" &
                $"Strongest non-DC peak: {currentSpectrum.PeakFrequencyMhz:F6} MHz at {currentSpectrum.PeakDb:F1} dBFS"
            picSpectrum.Invalidate()
        Catch ex As Exception
            lblStatus.Text = "Single FFT failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message
        Finally
            btnSingleFft.Enabled = Rx888Detection.Detect().State = Rx888Detection.Rx888State.Operational
        End Try

    End Sub

    Private Async Sub btnAverageFft_Click(sender As Object, e As EventArgs) _
        Handles btnAverageFft.Click

        btnAverageFft.Enabled = False
        btnSingleFft.Enabled = False
        lblStatus.Text = "Averaging 16 FFT frames..."
        lblStatus.ForeColor = Color.DarkOrange

        Try

            ' The 16 frames come from one capture and are averaged into one spectrum.
            currentSpectrum = Await Task.Run(Function() SingleFft.ComputeAverage(
                Rx888RawCapture.CaptureSamples(), 16))
            lblStatus.Text = "16-frame FFT average succeeded"
            lblStatus.ForeColor = Color.DarkGreen
            txtDetails.Text =
                $"Average: 16 consecutive power spectra; {SingleFft.FftSize:N0}-point Hann FFT{Environment.NewLine}" &
                $"Captured interval: {SingleFft.FftSize * 16 / 64000.0:F3} ms; bin width: {64000.0 / SingleFft.FftSize:F3} kHz{Environment.NewLine}" &
                $"Strongest non-DC peak: {currentSpectrum.PeakFrequencyMhz:F6} MHz at {currentSpectrum.PeakDb:F1} dBFS"
            picSpectrum.Invalidate()

        Catch ex As Exception

            lblStatus.Text = "FFT averaging failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        Finally

            Dim enabled = Rx888Detection.Detect().State = Rx888Detection.Rx888State.Operational
            btnSingleFft.Enabled = enabled
            btnAverageFft.Enabled = enabled

        End Try

    End Sub

    Private Async Sub btnStartContinuous_Click(sender As Object, e As EventArgs) _
        Handles btnStartContinuous.Click

        ' A second click while the loop runs is ignored; the field is set before any await so the
        ' check holds at once.
        If streamCancellation IsNot Nothing Then Return
        streamCancellation = New Threading.CancellationTokenSource()
        Dim cancellation = streamCancellation.Token

        SetAcquisitionButtons(False)
        btnStopContinuous.Enabled = True
        continuousUpdateCount = 0
        lblStatus.Text = "Starting continuous acquisition..."
        lblStatus.ForeColor = Color.DarkOrange

        Try

            ' The session is created off the UI thread, and Using disposes it whichever way the
            ' loop ends: cancellation, error or a normal exit.
            Using stream = Await Task.Run(Function() New Rx888RawCapture.StreamSession())
                While Not cancellation.IsCancellationRequested

                    Dim samples = Await Task.Run(Function() stream.ReadSamples())

                    ' Average whole 4096-point segments only; any remaining
                    ' samples are discarded.
                    Dim segmentCount = samples.Length \ SingleFft.FftSize
                    ' For example, a read of 100000 samples gives 24 segments (98304 samples) and
                    ' drops the last 1696.
                    currentSpectrum = Await Task.Run(Function() _
                        SingleFft.ComputeAverage(samples, segmentCount))
                    continuousUpdateCount += 1
                    lblStatus.Text = "Continuous acquisition running"
                    lblStatus.ForeColor = Color.DarkGreen
                    txtDetails.Text =
                        $"Averaged spectrum updates: {continuousUpdateCount:N0}{Environment.NewLine}" &
                        $"Peak: {currentSpectrum.PeakFrequencyMhz:F6} MHz at {currentSpectrum.PeakDb:F1} dBFS{Environment.NewLine}" &
                        $"64 MHz sampling; {segmentCount} consecutive 4096-point Hann power spectra per update"
                    picSpectrum.Invalidate()

                    ' Keep the UI and the Stop button responsive between updates.
                    Await Task.Delay(50, cancellation)
                End While
            End Using

        Catch ex As OperationCanceledException

            ' Reached when Stop cancels the token during the delay between updates.
            lblStatus.Text = "Continuous acquisition stopped"
            lblStatus.ForeColor = Color.DarkBlue

        Catch ex As Exception

            lblStatus.Text = "Continuous acquisition failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        Finally

            ' Clearing the field allows a new start; the acquisition buttons come back only if a
            ' fresh detection still finds the receiver operational.
            streamCancellation.Dispose()
            streamCancellation = Nothing
            btnStopContinuous.Enabled = False
            SetAcquisitionButtons(Rx888Detection.Detect().State = Rx888Detection.Rx888State.Operational)

        End Try

    End Sub

    Private Async Sub btnTestAsync_Click(sender As Object, e As EventArgs) _
        Handles btnTestAsync.Click

        SetAcquisitionButtons(False)
        lblStatus.Text = "Testing asynchronous USB for five seconds..."
        lblStatus.ForeColor = Color.DarkOrange

        Try

            Dim result = Await Task.Run(Function() _
                Rx888AsyncEngine.RunThroughputTest(TimeSpan.FromSeconds(5)))
            lblStatus.Text = "Asynchronous USB test complete"
            ' The test is reported as complete either way; only the colour shows whether any
            ' transfer failed.
            lblStatus.ForeColor = If(result.FailedTransfers = 0,
                Color.DarkGreen, Color.Firebrick)
            txtDetails.Text = result.ToString()

        Catch ex As Exception

            lblStatus.Text = "Asynchronous USB test failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        Finally

            SetAcquisitionButtons(Rx888Detection.Detect().State = Rx888Detection.Rx888State.Operational)

        End Try

    End Sub

    Private Async Sub btnTestPipeline_Click(sender As Object, e As EventArgs) _
        Handles btnTestPipeline.Click

        SetAcquisitionButtons(False)
        lblStatus.Text = "Testing USB-to-FFT pipeline for five seconds..."
        lblStatus.ForeColor = Color.DarkOrange

        Try

            Dim result = Await Task.Run(Function() _
                Rx888PipelineTest.Run(TimeSpan.FromSeconds(5)))
            ' The latest spectrum from the test replaces the one on screen; any dropped buffers or
            ' USB failures turn the status orange instead of green.
            currentSpectrum = result.LatestSpectrum
            picSpectrum.Invalidate()
            lblStatus.Text = "FFT pipeline test complete"
            lblStatus.ForeColor = If(result.DroppedBuffers = 0 AndAlso result.UsbFailures = 0,
                Color.DarkGreen, Color.DarkOrange)
            txtDetails.Text = result.ToString()

        Catch ex As Exception

            lblStatus.Text = "FFT pipeline test failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message

        Finally

            SetAcquisitionButtons(Rx888Detection.Detect().State = Rx888Detection.Rx888State.Operational)

        End Try

    End Sub

    Private Async Sub btnTestRss_Click(sender As Object, e As EventArgs) _
        Handles btnTestRss.Click

        ' The same button starts and stops the server; while it stops, the button stays disabled
        ' until the server task finishes and the Finally block restores it.
        If rssTestCancellation IsNot Nothing Then
            btnTestRss.Enabled = False
            btnTestRss.Text = "Stopping..."
            lblStatus.Text = "Stopping Live RSS..."
            lblStatus.ForeColor = Color.DarkOrange
            rssTestCancellation.Cancel()
            Return
        End If

        ' Apply the form's settings and validate the export plan before any
        ' control is disabled.
        Rx888OperatingSettings.StartFrequencyMhz = CDbl(nudStartFrequency.Value)
        Rx888OperatingSettings.StopFrequencyMhz = CDbl(nudStopFrequency.Value)
        Rx888OperatingSettings.InputMode =
            If(cmbInputMode.SelectedIndex = 1, Rx888OperatingSettings.ReceiverInputMode.Tuner,
                Rx888OperatingSettings.ReceiverInputMode.Direct)
        ' Attenuation and VGA have no ValueChanged handlers here, so all settings are copied
        ' explicitly to make sure the session starts with what the form shows.
        Rx888OperatingSettings.AttenuationSteps = CUShort(nudAttenuation.Value * 2)
        Rx888OperatingSettings.VgaSetting = CUShort(nudVga.Value)
        Rx888OperatingSettings.OutputBits = If(cmbOutputBits.SelectedIndex = 1, 16, 12)
        Rx888OperatingSettings.OutputOffset = CInt(nudOutputOffset.Value)
        Rx888OperatingSettings.OutputGain = CDbl(nudOutputGain.Value)
        Rx888OperatingSettings.IntegrationTimeMs = CDbl(nudIntegrationTime.Value)

        Try
            ' Called only to check the settings; its result is discarded, and an exception leaves
            ' every control enabled with the message shown.
            Rx888OperatingSettings.CreateExportPlan()
        Catch ex As Exception
            lblStatus.Text = "Invalid operating settings"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message
            Return
        End Try

        rssTestCancellation = New Threading.CancellationTokenSource()
        ' Clearing the flag makes the next HELLO record a new restore point for this session.
        controlOriginalCaptured = False
        btnTestRss.Text = "Stop Live RSS"
        SetOperatingControls(False)
        lblStatus.ForeColor = Color.DarkOrange
        ' Progress objects created on the UI thread post their callbacks back to it, so
        ' LiveRssStatus and LiveRssSpectrumReady can update controls directly.
        Dim onStatus = New Progress(Of String)(AddressOf LiveRssStatus)
        Dim onSpectrum = New Progress(Of SingleFft.SpectrumResult)(AddressOf LiveRssSpectrumReady)
        txtDetails.Text =
            $"Live RSS preamble:{Environment.NewLine}{RssTestServer.Preamble}{Environment.NewLine}" &
            $"Input: {cmbInputMode.Text}; attenuation: {nudAttenuation.Value:F1}; VGA: {nudVga.Value}; {Rx888OperatingSettings.OutputBits}-bit output; offset: {nudOutputOffset.Value}; gain: {nudOutputGain.Value:F2}; integration: {nudIntegrationTime.Value:F1} ms."

        Try
            ' The server gets the command handler as a delegate. It returns when the client
            ' disconnects or the token is cancelled, and the two cases are told apart by
            ' IsCancellationRequested.
            Await RssTestServer.RunAsync(onStatus, onSpectrum,
                AddressOf HandleRssControlCommand, rssTestCancellation.Token)
            lblStatus.Text = If(rssTestCancellation.IsCancellationRequested,
                "Live RSS server stopped", "RSS client disconnected")
            lblStatus.ForeColor = Color.DarkBlue
        Catch ex As OperationCanceledException
            lblStatus.Text = "Live RSS server stopped"
            lblStatus.ForeColor = Color.DarkBlue
        Catch ex As Exception
            lblStatus.Text = "Live RSS server failed"
            lblStatus.ForeColor = Color.Firebrick
            txtDetails.Text = ex.Message
        Finally
            ' Clearing the field here lets the next click start a new session instead of trying to
            ' stop one.
            rssTestCancellation.Dispose()
            rssTestCancellation = Nothing
            btnTestRss.Enabled = True
            btnTestRss.Text = "Start Live RSS"
            SetOperatingControls(True)
        End Try

    End Sub

    Private Sub LiveRssStatus(message As String)

        lblStatus.Text = message
        ' Only connection messages turn the status green; other messages keep the current colour.
        If message.StartsWith("RSS connected") Then lblStatus.ForeColor = Color.DarkGreen

    End Sub

    Private Sub LiveRssSpectrumReady(spectrum As SingleFft.SpectrumResult)

        currentSpectrum = spectrum
        ' The spectrum is always stored but only repainted while the box is visible, so showing
        ' the test controls later draws the latest one.
        If picSpectrum.Visible Then picSpectrum.Invalidate()

    End Sub

End Class
