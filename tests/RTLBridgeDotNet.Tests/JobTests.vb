Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' The jobs of the bridge window, run against the rtl_tcp stand-in, whose tone is 250 kHz above
''' the centre: 125 channels of 2 kHz above channel 512 at the default 1024 channels.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub Bridge_RssClientGetsThePreambleThenSweepsWithTheToneHighest()
        Using h As New Harness()
            h.Open()
            Dim preamble As String = Nothing
            Using client = h.ConnectRss(preamble)
                ' The preamble gives the centre (F), the sample rate (S) and the channel count
                ' (C); 2048000 Hz over 1024 channels makes each channel 2000 Hz wide.
                Assert.Equal("F 100000000|S 2048000|O 0|C 1024|", preamble)
                ' For 1024 channels a sweep is 2050 bytes, 2048 of values and the FE FE
                ' terminator, which ReadSweep checks before it turns the values into ascending
                ' channel order.
                Dim sweep = Harness.ReadSweep(client, 1024)
                Assert.Equal(512 + 125, Array.IndexOf(sweep, sweep.Max()))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Bridge_GoesOnAfterListenersDropBeforeTheirPreamble_AndSendsEachThePreambleBeforeSweeps()
        Using h As New Harness()
            Dim w = h.Open()
            ' 256 channels give the most sweeps, so listeners connect while sweeps go out.
            w.cmbFftSize.SelectedItem = 256
            ' A linger of zero seconds makes each close send a TCP reset instead of a normal
            ' shutdown, so the bridge's next write to that socket fails.
            Dim port = CInt(w.nudRssPort.Value), reset As New LingerOption(True, 0)
            ' Listeners that reset at once, most before their preamble is written.
            For i = 1 To 30
                ' The empty Using body connects and resets at once.
                Using dropped As New TcpClient("127.0.0.1", port) With {.LingerState = reset}
                End Using
            Next
            ' Each of the 5000 later listeners must still get its preamble, so a bridge that
            ' stopped serving after the resets fails here.
            For i = 1 To 5000
                Using client As New TcpClient("127.0.0.1", port) With {.LingerState = reset}
                    ' Mono keeps no receive timeout here: a preamble that never comes fails the poll.
                    Assert.True(client.Client.Poll(10000000, SelectMode.SelectRead))
                    Assert.Equal(AscW("F"c), client.GetStream().ReadByte())
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Retune_ReachesTheStandIn_AndANewFftSizeDropsClientsWhoReconnectToTheNewCount()
        Using h As New Harness()
            Dim w = h.Open()
            w.nudCenter.Value = 101000000
            Harness.WaitFor(Function() h.Printed("0x01 set frequency 101000000"))
            Dim preamble As String = Nothing
            Using dropped = h.ConnectRss(preamble)
                ' Listed only after its preamble: a change before that would miss it.
                Harness.WaitFor(Function() w.lblOutput.Text.StartsWith("RSS clients: 1"))
                w.cmbFftSize.SelectedItem = 2048
                Dim buffer(65535) As Byte
                ' The loop ends only when the bridge closes the socket and Read returns 0; an open
                ' socket would hit the ten-second receive timeout set in ConnectRss and throw.
                While dropped.GetStream().Read(buffer, 0, buffer.Length) > 0
                End While
            End Using
            Harness.WaitFor(Function() w.lblStatus.Text.StartsWith("FFT changed to 2048 channels"))
            Using again = h.ConnectRss(preamble)
                ' The new preamble has both the retuned centre and the 2048 count, with the sample
                ' rate unchanged, so each channel is now 1000 Hz.
                Assert.Equal("F 101000000|S 2048000|O 0|C 2048|", preamble)
                ' ReadSweep asserts FE FE right after 4096 bytes, which checks that the sweep
                ' length follows the new count.
                Harness.ReadSweep(again, 2048)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Scope_ShowsTheToneAtItsFrequency_AndShadesTheOmittedBandWithSpikeRemoval()
        Using h As New Harness()
            Dim w = h.Open()
            Harness.Pump(0.5)
            Dim shot As Func(Of Bitmap) = Function()
                                              Dim bmp As New Bitmap(w.scope.Width, w.scope.Height)
                                              w.scope.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                                              Return bmp
                                          End Function
            ' The graph runs from x = 72 to Width - 22 and from y = 34 down; the trace's highest
            ' pixel is the tone.
            Dim graphWidth = w.scope.Width - 94, centre = 72 + graphWidth \ 2
            Dim trace = shot()
            ' The outer range runs over rows from the top, so First returns the leftmost bright
            ' green pixel in the highest row the trace reaches.
            Dim peakX = (From y In Enumerable.Range(34, w.scope.Height - 86) From x In Enumerable.Range(72, graphWidth)
                         Let c = trace.GetPixel(x, y) Where c.G > 200 AndAlso c.B < 160 Select x).First()
            ' The left edge is 100 MHz minus half of 2048000 Hz, 98976000 Hz; with graphWidth 1000
            ' and peakX 697 the pixel maps to 98976000 + 2048000 × 625 / 1000 = 100256000 Hz,
            ' inside the window around 100.25 MHz.
            Assert.InRange(98976000 + 2048000.0 * (peakX - 72) / graphWidth, 100240000, 100260000)
            ' Three pixels right of the centre and ten below the graph's top, the scope shows
            ' plain background while no band is omitted.
            Assert.Equal(w.scope.BackColor.ToArgb(), trace.GetPixel(centre + 3, 44).ToArgb())
            w.chkRemoveSpikes.Checked = True
            Harness.Pump(0.5)
            ' Eleven channels each side of the centre and the centre itself, 2 kHz each.
            Assert.Equal(46000.0, w.scope.OmittedCentralBandwidthHz)
            ' With spike removal on, the same pixel takes the shading of the omitted band.
            Assert.NotEqual(w.scope.BackColor.ToArgb(), shot().GetPixel(centre + 3, 44).ToArgb())
            ' An empty line with the mouse over the graph: no readout at the top right.
            w.scope.SetSpectrum(New UShort() {}, 0, 0, 32767)
            ' OnMouseMove is protected, so reflection raises it as if the pointer sat on the
            ' centre column, 100 pixels down.
            GetType(Control).GetMethod("OnMouseMove", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(w.scope, {New MouseEventArgs(MouseButtons.None, 0, centre, 100, 0)})
            Assert.Equal(w.scope.BackColor.ToArgb(), shot().GetPixel(w.scope.Width - 30, 12).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub SkyPipe_AnswersItsCommands_ThenSendsEachLineMean()
        Using h As New Harness()
            Dim w = h.Open()
            w.nudSkyPipePort.Value = Harness.FreePort()
            w.btnSkyPipe.PerformClick()
            Dim messages As New List(Of String)
            Using client As New TcpClient("127.0.0.1", CInt(w.nudSkyPipePort.Value)) With {.ReceiveTimeout = 10000}
                ' Send ends each command with 0xFF, the byte ReadMessage stops at.
                Harness.Send(client, "INIT", "GETC", "STAT")
                ' Messages are read until the GETC answer "^^20131", a "^^1001" and a "#0" value
                ' line have all come, in whatever order.
                While Not (messages.Contains("^^20131") AndAlso messages.Contains("^^1001") AndAlso messages.Any(Function(m) m.StartsWith("#0")))
                    messages.Add(Harness.ReadMessage(client))
                End While
                ' One more read makes sure that a message follows the first "#0" line.
                messages.Add(Harness.ReadMessage(client))
            End Using
            Dim value = messages.FindIndex(Function(m) m.StartsWith("#0"))
            Assert.Equal("^^3001", messages(value + 1))
            Dim preamble As String = Nothing
            Using rss = h.ConnectRss(preamble)
                ' The two bounds each read a separate sweep, so the value after the first two
                ' characters of "#0" must lie within 10% of the channel mean of both.
                Assert.InRange(Double.Parse(messages(value).Substring(2), CultureInfo.InvariantCulture), Harness.ReadSweep(rss, 1024).Average() * 0.9, Harness.ReadSweep(rss, 1024).Average() * 1.1)
            End Using
            w.btnSkyPipe.PerformClick()
            ' After the second click nothing listens on the port, so the connection is refused.
            Assert.Throws(Of SocketException)(Function() New TcpClient("127.0.0.1", CInt(w.nudSkyPipePort.Value)))
        End Using
    End Sub

    <Fact>
    Public Sub Status_ShowsAFailedConnection_ThenTheConnectionClientsAndOutputPeriod()
        Using h As New Harness()
            ' A fresh free port has no listener, so the first connection attempt fails.
            Dim w = h.Open(Harness.FreePort())
            Harness.WaitFor(Function() w.lblStatus.Text.StartsWith("Connection failed: "))
            w.nudRtlPort.Value = h.RtlPort
            w.btnConnect.PerformClick()
            Harness.WaitFor(Function() w.lblStatus.Text.StartsWith($"Connected to RTL-TCP at 127.0.0.1:{h.RtlPort}"))
            Using client = h.ConnectRss(Nothing)
                Harness.WaitFor(Function() w.lblOutput.Text.StartsWith("RSS clients: 1"))
            End Using
            ' A client that left is dropped at the next sweep it cannot take.
            Harness.WaitFor(Function() w.lblOutput.Text.StartsWith("RSS clients: 0"))
            ' The digits and dots after "Output period:" are parsed with the invariant culture, so
            ' "." is read as the decimal point on any machine.
            Dim period = Regex.Match(w.lblOutput.Text, "Output period: ([0-9.]+) ms").Groups(1).Value
            Assert.True(Double.Parse(period, CultureInfo.InvariantCulture) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiverCommands_InvertTheTunerAgcFlagOnTheWire()
        Using h As New Harness()
            Dim w = h.Open()
            Harness.WaitFor(Function() h.Printed("0x03 set gain mode 1"))
            w.chkTunerAgc.Checked = True
            Harness.WaitFor(Function() h.Printed("0x03 set gain mode 0"))
        End Using
    End Sub

End Class
