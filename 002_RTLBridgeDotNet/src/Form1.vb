Imports System.Threading

''' <summary>
''' Main window: edits the bridge settings, runs the bridge and the SkyPipe output, and shows
''' the spectrum and status.
''' </summary>
Friend Class Form1
    Inherits Form

    Friend WithEvents txtRtlHost As New TextBox() With {.Text = "127.0.0.1"}
    ''' <summary>
    ''' Num gives each numeric editor its range and starting value, for example ports limited to
    ''' 1..65535 and starting at 1234.
    ''' </summary>
    Friend WithEvents nudRtlPort As NumericUpDown = Num(1, 65535, 1234)
    Friend WithEvents nudRssPort As NumericUpDown = Num(1, 65535, 8888)
    Friend WithEvents nudCenter As NumericUpDown = Num(0, UInteger.MaxValue, 100000000)
    Friend WithEvents nudOffset As NumericUpDown = Num(-1000000000, 1000000000, 0)
    Friend WithEvents nudSampleRate As NumericUpDown = Num(1, Integer.MaxValue, 2048000)
    ''' <summary>
    ''' The value is in tenths of a dB, so the starting 420 stands for 42.0 dB.
    ''' </summary>
    Friend WithEvents nudGain As NumericUpDown = Num(0, 1000, 420)
    Friend WithEvents chkTunerAgc As New CheckBox() With {.Text = "Tuner AGC", .AutoSize = True}
    Friend WithEvents chkRtlAgc As New CheckBox() With {.Text = "RTL AGC", .AutoSize = True}
    Friend WithEvents cmbFftSize As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
    Friend WithEvents nudAverages As NumericUpDown = Num(1, 100000, 1)
    Friend WithEvents chkDcBlocker As New CheckBox() With {.Text = "DC blocker", .AutoSize = True}
    Friend WithEvents chkRemoveSpikes As New CheckBox() With {.Text = "Remove spikes", .AutoSize = True}
    ''' <summary>
    ''' The last argument sets the decimal places, so the spike multiple takes two decimals and the
    ''' data scale takes three.
    ''' </summary>
    Friend WithEvents nudSpikeMultiple As NumericUpDown = Num(1, 1000, 1, 2)
    Friend WithEvents nudDataScale As NumericUpDown = Num(0.001D, 1000, 1, 3)
    Friend WithEvents btnConnect As New Button() With {.Text = "Connect", .AutoSize = True}
    Friend WithEvents txtSkyPipeIp As New TextBox() With {.Text = "127.0.0.1"}
    Friend WithEvents nudSkyPipePort As NumericUpDown = Num(1, 65535, 1377)
    Friend WithEvents btnSkyPipe As New Button() With {.Text = "Start SkyPipe", .AutoSize = True}
    Friend WithEvents scope As New SpectrumScopeControl() With {.Dock = DockStyle.Fill}
    Friend ReadOnly lblStatus As New Label() With {.Dock = DockStyle.Bottom, .Height = 20}
    Friend ReadOnly lblOutput As New Label() With {.Dock = DockStyle.Bottom, .Height = 20}
    ''' <summary>
    ''' A WithEvents field moves its Handles wiring to whatever object is assigned to it. A new
    ''' bridge gets the handlers, and a field set to Nothing gets none.
    ''' </summary>
    Private WithEvents bridge As RtlBridgeService
    Private WithEvents skyPipe As New SkyPipeServer()
    Private WithEvents scopeTimer As New System.Windows.Forms.Timer() With {.Interval = 100, .Enabled = True}
    ''' <summary>
    ''' bridge_SpectrumReady writes this on pool threads and scopeTimer_Tick swaps it out. Lines
    ''' that arrive between two ticks overwrite each other, and only the newest one is drawn.
    ''' </summary>
    Private latestLine As Tuple(Of UShort(), Double, Double)
    ''' <summary>
    ''' Bridge events write these on other threads, and each timer tick reads them for the status
    ''' text only.
    ''' </summary>
    Private clientCount As Integer, periodSeconds As Double

    Public Sub New()
        Text = "RTL Bridge"
        ClientSize = New Size(1000, 620)
        ' The items are boxed Integers, so assigning SelectedItem = 1024 finds the entry by value,
        ' and CInt(SelectedItem) in ReadSettings reads it back.
        cmbFftSize.Items.AddRange(New Object() {256, 512, 1024, 2048, 4096, 8192, 16384})
        cmbFftSize.SelectedItem = 1024
        Dim fields As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 100, .Padding = New Padding(6)}
        AddField(fields, "RTL-TCP host", txtRtlHost) : AddField(fields, "Port", nudRtlPort) : AddField(fields, "RSS port", nudRssPort)
        AddField(fields, "Centre (Hz)", nudCenter) : AddField(fields, "Offset (Hz)", nudOffset) : AddField(fields, "Sample rate", nudSampleRate)
        AddField(fields, "Gain (0.1 dB)", nudGain) : fields.Controls.AddRange({chkTunerAgc, chkRtlAgc, btnConnect})
        AddField(fields, "FFT size", cmbFftSize) : AddField(fields, "Averages", nudAverages) : fields.Controls.AddRange({chkDcBlocker, chkRemoveSpikes})
        AddField(fields, "Spike multiple", nudSpikeMultiple) : AddField(fields, "Data scale", nudDataScale)
        AddField(fields, "SkyPipe connection IP", txtSkyPipeIp) : AddField(fields, "Connection Port", nudSkyPipePort) : fields.Controls.Add(btnSkyPipe)
        ' Docking follows the reverse of this order. lblStatus takes the very bottom, lblOutput
        ' sits above it, fields takes the top, and scope, listed first, fills what is left.
        Controls.AddRange({scope, fields, lblOutput, lblStatus})
    End Sub

    ''' <summary>
    ''' The initializer sets Minimum and Maximum before Value. Otherwise a start value such as 1234
    ''' would fall outside the default 0..100 range and throw.
    ''' </summary>
    Private Shared Function Num(minimum As Decimal, maximum As Decimal, value As Decimal, Optional decimals As Integer = 0) As NumericUpDown
        Return New NumericUpDown() With {.Minimum = minimum, .Maximum = maximum, .Value = value, .DecimalPlaces = decimals, .Width = 95}
    End Function

    Private Shared Sub AddField(panel As FlowLayoutPanel, caption As String, editor As Control)
        ' The 6-pixel top margin lowers the caption beside its editor in the flow.
        panel.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Margin = New Padding(3, 6, 0, 0)})
        panel.Controls.Add(editor)
    End Sub

    ''' <summary>
    ''' Every editor is copied into a new BridgeSettings each time, so ApplyReceiverSettings and
    ''' ApplyProcessingSettings always receive a full set rather than only the changed value.
    ''' </summary>
    Private Function ReadSettings() As BridgeSettings
        Return New BridgeSettings With {.RtlHost = txtRtlHost.Text.Trim(), .RtlPort = CInt(nudRtlPort.Value), .RssPort = CInt(nudRssPort.Value),
            .CenterFrequencyHz = CLng(nudCenter.Value), .OffsetHz = CLng(nudOffset.Value), .SampleRate = CInt(nudSampleRate.Value),
            .GainTenthsDb = CInt(nudGain.Value), .TunerAgc = chkTunerAgc.Checked, .RtlAgc = chkRtlAgc.Checked,
            .FftSize = CInt(cmbFftSize.SelectedItem), .Averages = CInt(nudAverages.Value), .DcBlocker = chkDcBlocker.Checked,
            .RemoveSpikes = chkRemoveSpikes.Checked, .SpikeMultiple = CDbl(nudSpikeMultiple.Value), .DataScale = CDbl(nudDataScale.Value)}
    End Function

    ' The host and the two ports are read only when the bridge starts: Connect starts a new one.
    Private Async Sub StartBridge() Handles MyBase.Load, btnConnect.Click
        ' Any running bridge is stopped and disposed first, so at most one bridge runs at a time.
        Await StopBridge()
        ' The settings are read here on the UI thread, before the work moves to the pool.
        bridge = New RtlBridgeService(ReadSettings())
        Try
            ' Started from the pool, so the bridge's loops and events stay off the UI thread.
            Await Task.Run(Function() bridge.StartAsync())
        Catch ex As Exception
            ' A socket failure is already shown through StatusChanged.
            If Not TypeOf ex Is Net.Sockets.SocketException Then lblStatus.Text = "Connection failed: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The field is cleared before the await. A second call during the stop then finds Nothing and
    ''' returns, and the stopping bridge's events no longer reach this form.
    ''' </summary>
    Private Async Function StopBridge() As Task
        Dim stopping = bridge
        bridge = Nothing
        If stopping Is Nothing Then Return
        Await stopping.StopAsync()
        ' The bridge is disposed only after StopAsync has completed.
        stopping.Dispose()
    End Function

    ' StopAsync resumes on this thread, so the window waits for it without blocking, then closes.
    Private Async Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The first pass cancels the close and stops the bridge, and then calls Close again. On
        ' that second pass bridge is Nothing, so the timer and SkyPipe are shut down and the
        ' window closes.
        If bridge IsNot Nothing Then
            e.Cancel = True
            Await StopBridge()
            Close()
        Else
            scopeTimer.Stop()
            skyPipe.Dispose()
        End If
    End Sub

    ' A new FFT size goes this way too: only ApplyReceiverSettings rebuilds the processor.
    Private Sub ReceiverChanged(sender As Object, e As EventArgs) Handles nudCenter.ValueChanged, nudOffset.ValueChanged,
            nudSampleRate.ValueChanged, nudGain.ValueChanged, chkTunerAgc.CheckedChanged, chkRtlAgc.CheckedChanged, cmbFftSize.SelectedIndexChanged
        ' Without a bridge, changes are ignored here because the next StartBridge reads every
        ' editor anyway.
        bridge?.ApplyReceiverSettings(ReadSettings())
    End Sub

    Private Sub ProcessingChanged(sender As Object, e As EventArgs) Handles nudAverages.ValueChanged, chkDcBlocker.CheckedChanged,
            chkRemoveSpikes.CheckedChanged, nudSpikeMultiple.ValueChanged, nudDataScale.ValueChanged
        bridge?.ApplyProcessingSettings(ReadSettings())
    End Sub

    Private Sub btnSkyPipe_Click(sender As Object, e As EventArgs) Handles btnSkyPipe.Click
        Try
            ' The button toggles according to the server's actual state, not according to its
            ' caption.
            If skyPipe.IsListening Then
                skyPipe.Stop()
                lblStatus.Text = "SkyPipe stopped."
            Else
                skyPipe.Start(txtSkyPipeIp.Text.Trim(), CInt(nudSkyPipePort.Value))
            End If
        Catch ex As Exception
            lblStatus.Text = ex.Message
        End Try
        ' The caption is set after the attempt, so a Start that throws still leaves "Start
        ' SkyPipe".
        btnSkyPipe.Text = If(skyPipe.IsListening, "Stop SkyPipe", "Start SkyPipe")
    End Sub

    ' The bridge raises these on pool threads; lines and periods come hundreds of times a
    ' second, so the timer shows the latest one.
    Private Sub bridge_SpectrumReady(values As UShort(), lowHz As Double, highHz As Double) Handles bridge.SpectrumReady
        ' The mean of the whole line is computed on the bridge's thread, and each line adds one
        ' value to SkyPipe.
        skyPipe.SendAveragedValue(values.Average(Function(v) CInt(v)))
        latestLine = Tuple.Create(values, lowHz, highHz)
    End Sub

    Private Sub bridge_OutputPeriodChanged(period As Double) Handles bridge.OutputPeriodChanged
        periodSeconds = period
    End Sub

    Private Sub bridge_ClientCountChanged(count As Integer) Handles bridge.ClientCountChanged
        clientCount = count
    End Sub

    Private Sub ShowStatus(message As String) Handles bridge.StatusChanged, skyPipe.StatusChanged
        ' BeginInvoke queues the update to the UI thread without waiting. Messages that arrive
        ' before the window handle exists are dropped.
        If IsHandleCreated Then BeginInvoke(Sub() lblStatus.Text = message)
    End Sub

    Private Sub scopeTimer_Tick(sender As Object, e As EventArgs) Handles scopeTimer.Tick
        ' The counters are refreshed on every 100 ms tick, even when no new line has arrived.
        lblOutput.Text = $"RSS clients: {clientCount}    Output period: {periodSeconds * 1000:0.###} ms"
        ' Exchange takes the line and leaves Nothing behind, so a line is never drawn twice.
        Dim line = Interlocked.Exchange(latestLine, Nothing)
        If line Is Nothing Then Return
        Dim fftSize = line.Item1.Length
        ' SpectrumProcessor replaces the centre bins, Max(4, 1% of the FFT size) each side of DC.
        Dim omittedBins = 2 * Math.Max(4, CInt(Math.Ceiling(fftSize * 0.01))) + 1
        scope.OmittedCentralBandwidthHz = If(chkRemoveSpikes.Checked, omittedBins * (line.Item3 - line.Item2) / fftSize, 0)
        scope.SetSpectrum(line.Item1, line.Item2, line.Item3, 32767)
    End Sub
End Class
