Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' One test per job of the window, run through its buttons against the stand-in RX888, whose ADC
''' sees a 10 MHz sine at -30 dBFS (3 dB attenuation, VGA 150) over 30 LSB of noise.
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub DetectShowsEachStateWithItsButtons()
        Using form = Ui.Open("absent")
            For Each expected In {("bootloader", "RX888 bootloader detected", True, False),
                                  ("operational", "RX888 operational", False, True),
                                  ("absent", "RX888 not found", False, False)}
                ' The variable changes before each click, so each Detect sees a different device
                ' state: only bootloader enables loading, and only operational enables the sample
                ' and pipeline buttons.
                Environment.SetEnvironmentVariable("RX888_STATE", expected.Item1)
                form.btnDetect.PerformClick()
                Assert.Equal(expected.Item2, form.lblStatus.Text)
                Assert.Equal(expected.Item3, form.btnLoadFirmware.Enabled)
                Assert.Equal(expected.Item4, form.btnReadSamples.Enabled)
                Assert.Equal(expected.Item4, form.btnTestPipeline.Enabled)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LoadFirmwareTakesTheBootloaderToOperational()
        Dim image = Path.Combine(AppContext.BaseDirectory, "Firmware", "SDDC_FX3.img")
        ' Deleting the image first makes the first load fail even when an earlier run left one
        ' behind.
        If File.Exists(image) Then File.Delete(image)
        Using form = Ui.Open("bootloader")
            ' The image is not shipped: without it the load fails and the bootloader stays.
            Ui.Run(form, form.btnLoadFirmware, "Firmware load failed")
            Assert.Equal("RX888 firmware image was not found.", form.txtDetails.Text)
            Directory.CreateDirectory(Path.GetDirectoryName(image))
            File.WriteAllBytes(image, Ui.BootImage())
            Try
                ' Detect runs again before the second load, so the load starts from a freshly
                ' detected bootloader.
                form.btnDetect.PerformClick()
                Ui.Run(form, form.btnLoadFirmware, "RX888 operational")
            Finally
                ' The image is removed even when the load fails, so other tests find none.
                File.Delete(image)
            End Try
            Assert.True(form.btnReadSamples.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OperatingSettingsAreSavedOnCloseAndRestoredAtTheNextStart()
        ' This window is not in a Using block, because closing it is what saves the settings
        ' checked below.
        Dim form = Ui.Open("absent")
        ' Tuner input first: its frequencies lie above the direct input's 32 MHz limit.
        form.cmbInputMode.SelectedIndex = 1
        form.nudStartFrequency.Value = 101.5D
        form.nudVga.Value = 97
        form.nudAttenuation.Value = 7.5D
        form.cmbOutputBits.SelectedIndex = 0
        form.nudOutputOffset.Value = -1200
        form.Close()
        Using restarted = Ui.Open("absent", keepSettings:=True)
            Assert.Equal(1, restarted.cmbInputMode.SelectedIndex)
            Assert.Equal(101.5D, restarted.nudStartFrequency.Value)
            Assert.Equal(97D, restarted.nudVga.Value)
            Assert.Equal(7.5D, restarted.nudAttenuation.Value)
            Assert.Equal(0, restarted.cmbOutputBits.SelectedIndex)
            Assert.Equal(-1200D, restarted.nudOutputOffset.Value)
            ' Back to direct input, the tuner band gives way to the direct input's default band.
            restarted.cmbInputMode.SelectedIndex = 0
            ' The direct default band of 6 to 13.984375 MHz spans 7.984375 MHz, the same span that
            ' the live RSS preamble reports as S 7984375.
            Assert.Equal({6D, 13.984375D}, {restarted.nudStartFrequency.Value, restarted.nudStopFrequency.Value})
        End Using
    End Sub

    <Fact>
    Public Sub ShowTestButtonsShowsThemAndTheSpectrumAndGrowsTheWindow()
        ' The window as designed, before its settings are applied, holds the details box.
        Using designed As New Form1()
            ' On a bare window the details box lies inside the client area.
            Assert.InRange(designed.txtDetails.Bottom, 0, designed.ClientSize.Height)
        End Using
        Using form = Ui.Open("operational")
            Assert.False(form.btnReadSamples.Visible)
            Assert.Equal(370, form.ClientSize.Height)
            form.chkShowTests.Checked = True
            Assert.True({form.btnReadSamples, form.btnSingleFft, form.btnAverageFft, form.btnStartContinuous,
                         form.btnStopContinuous, form.btnTestAsync, form.btnTestPipeline}.All(Function(button) button.Visible))
            Assert.True(form.picSpectrum.Visible)
            ' Showing the test buttons makes the client area 354 pixels taller, from 370 to 724.
            Assert.Equal(724, form.ClientSize.Height)
        End Using
    End Sub

    <Fact>
    Public Sub ReadRawSamplesGivesTheStatisticsOfTheSignal()
        Using form = Ui.Open("operational", showTests:=True)
            Dim details = Ui.Run(form, form.btnReadSamples, "Raw sample capture succeeded")
            ' 524288 is 2^19 samples.
            Assert.Equal(524288, Ui.Number(details, "Samples read:"))
            ' Amplitude 1036: standard deviation 1036 / Sqrt(2) with the noise added in power.
            Assert.InRange(Ui.Number(details, "Standard deviation:"), 726.0, 741.0)
            ' The sine alone reaches ±1036, so only noise carries the extremes past it, and the
            ' bounds allow up to 164 more.
            Assert.InRange(Ui.Number(details, "Maximum:"), 1036.0, 1200.0)
            Assert.InRange(Ui.Number(details, "Minimum:"), -1200.0, -1036.0)
            ' A sine plus zero-mean noise averages to near 0.
            Assert.InRange(Ui.Number(details, "Mean:"), -2.0, 2.0)
        End Using
    End Sub

    <Fact>
    Public Sub SingleAndAverageFftPlotThePeakAtTheSignal()
        Using form = Ui.Open("operational", showTests:=True)
            For Each job In {(form.btnSingleFft, "Single FFT succeeded"), (form.btnAverageFft, "16-frame FFT average succeeded")}
                Dim details = Ui.Run(form, job.Item1, job.Item2)
                ' The strongest peak away from DC must sit at 10 MHz within 100 Hz, and the number
                ' after "MHz at" is its level, -30 within half a decibel.
                Assert.InRange(Ui.Number(details, "Strongest non-DC peak:"), 9.9999, 10.0001)
                Assert.InRange(Ui.Number(details, "MHz at"), -30.5, -29.5)
                Assert.InRange(Ui.PeakX(form), Ui.PlotX(form, 10.0) - 2, Ui.PlotX(form, 10.0) + 2)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousAcquisitionUpdatesUntilStopAndStopsTheReceiver()
        Using form = Ui.Open("operational", showTests:=True)
            form.btnStartContinuous.PerformClick()
            Ui.WaitFor(Function() form.txtDetails.Text.StartsWith("Averaged spectrum updates:") AndAlso
                           Ui.Number(form.txtDetails.Text, "updates:") >= 3)
            Assert.InRange(Ui.Number(form.txtDetails.Text, "Peak:"), 9.9999, 10.0001)
            Assert.True(Ui.DeviceStreams())
            form.btnStopContinuous.PerformClick()
            Ui.WaitFor(Function() form.lblStatus.Text = "Continuous acquisition stopped")
            Assert.False(Ui.DeviceStreams())
            Assert.True(form.btnStartContinuous.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub AsyncUsbAndPipelineTestsReportTransfersFailuresAndRate()
        Using form = Ui.Open("operational", showTests:=True)
            Dim usb = Ui.Run(form, form.btnTestAsync, "Asynchronous USB test complete")
            Assert.Equal(0, Ui.Number(usb, "failures:"))
            Assert.InRange(Ui.Number(usb, "Measured rate:"), 32.0, 66.0)
            ' Each successful transfer carries 131072 bytes, so the byte total is exactly that
            ' many times the number of transfers.
            Assert.Equal(Ui.Number(usb, "Successful transfers:") * 131072, Ui.Number(usb, "Bytes received:"))
            Dim pipeline = Ui.Run(form, form.btnTestPipeline, "FFT pipeline test complete")
            Assert.Equal(0, Ui.Number(pipeline, "failures:"))
            Assert.InRange(Ui.Number(pipeline, "USB buffers received:"), 1000, 5000)
            ' Every received buffer is counted once, either as processed by FFTW or as dropped.
            Assert.Equal(Ui.Number(pipeline, "USB buffers received:"),
                         Ui.Number(pipeline, "FFTW buffers processed:") + Ui.Number(pipeline, "dropped:"))
            Assert.InRange(Ui.PeakX(form), Ui.PlotX(form, 10.0) - 2, Ui.PlotX(form, 10.0) + 2)
        End Using
    End Sub

    <Fact>
    Public Sub LiveRssSendsThePreambleAndSweepsWithTheSignalChannelHighest()
        ' The form is kept outside a Using block so that Finally can close it after any failed
        ' check.
        Dim form = Ui.Open("operational")
        Try
            form.btnTestRss.PerformClick()
            Ui.WaitFor(Function() form.lblStatus.Text.StartsWith("Waiting for RSS"))
            Using client As New TcpClient("127.0.0.1", 8888)
                Dim stream = client.GetStream()
                ' The preamble is 42 bytes: "F 9992188|" and "S 7984375|" of 10 each, "O 0|" and
                ' "R 1|" of 4, "C 512|" of 6 and "A 65535|" of 8; 9992188 is 9992187.5 rounded,
                ' the middle of 6 and 13.984375 MHz.
                Assert.Equal("F 9992188|S 7984375|O 0|C 512|R 1|A 65535|",
                             Text.Encoding.ASCII.GetString(Ui.Receive(stream, 42)))
                ' 512 channels of two bytes each plus the FE FE terminator make 1026 bytes.
                Dim sweep = Ui.Receive(stream, 1026)
                Assert.Equal(New Byte() {&HFE, &HFE}, sweep.Skip(1024).ToArray())
                ' Values are decoded big-endian in wire order with no reversal, so index 0 holds
                ' the highest frequency.
                Dim values = Enumerable.Range(0, 512).Select(Function(channel) sweep(channel * 2) * 256 + sweep(channel * 2 + 1)).ToArray()
                ' The highest frequency comes first: 10 MHz is bin 640, 256 bins above 6 MHz.
                Assert.Equal(values.Max(), values(511 - 256))
                ' The signal channel must stand at least 10000 counts above channel 100, which
                ' lies well away from the signal.
                Assert.True(values(511 - 256) > values(100) + 10000)
                form.btnTestRss.PerformClick()
                Ui.WaitFor(Function() form.lblStatus.Text = "Live RSS server stopped")
            End Using
            ' Once stopped, nothing listens on 8888 and the connection is refused.
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", 8888).Close())
        Finally
            ' Closing the window also stops a server a failed check left running.
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub LiveRssWithoutTheReceiverFailsOnceAClientConnects()
        Dim form = Ui.Open("absent")
        Try
            form.btnTestRss.PerformClick()
            Ui.WaitFor(Function() form.lblStatus.Text.StartsWith("Waiting for RSS"))
            Using client As New TcpClient("127.0.0.1", 8888)
                ' The 42-byte preamble still arrives, so the failure comes only after a client has
                ' connected.
                Ui.Receive(client.GetStream(), 42)
                Ui.WaitFor(Function() form.lblStatus.Text = "Live RSS server failed")
            End Using
            Assert.Equal("The operational RX888 (04B4:00F1) was not found.", form.txtDetails.Text)
            Assert.Equal("Start Live RSS", form.btnTestRss.Text)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RssControlCommandsAreAnsweredOverTheLiveConnection()
        Dim form = Ui.Open("operational")
        Try
            form.btnTestRss.PerformClick()
            Ui.WaitFor(Function() form.lblStatus.Text.StartsWith("Waiting for RSS"))
            Using client As New TcpClient("127.0.0.1", 8888)
                Dim stream = client.GetStream()
                ' The preamble, then one sweep: the live capture runs.
                Ui.Receive(stream, 42 + 1026)
                ' Each command begins with an id, and the answer repeats that id before OK or
                ' ERROR.
                Assert.Equal("1|OK|CONTROL=1|BRIDGE=RX888toRSS|VERSION=1", Ui.Control(stream, "1|HELLO"))
                ' Before any change the values are 3 dB of attenuation, an offset of -15500 and a
                ' gain of 3.2, with attenuation allowed from 0 to 31.5 dB.
                Assert.StartsWith("2|OK|ATTEN=3|OFFSET=-15500|GAIN=3.2|ATTEN_MIN=0|ATTEN_MAX=31.5|", Ui.Control(stream, "2|GET"))
                ' A request for 12.3 dB is answered with 12.5, the value actually set.
                Assert.StartsWith("3|OK|ATTEN=12.5|", Ui.Control(stream, "3|SET|ATTEN|12.3"))
                Assert.StartsWith("4|OK|ATTEN=12.5|OFFSET=-20000|", Ui.Control(stream, "4|SET|OFFSET|-20000"))
                Assert.StartsWith("5|OK|ATTEN=12.5|OFFSET=-20000|GAIN=2.5|", Ui.Control(stream, "5|SET|GAIN|2.5"))
                ' Gain 16.5 is refused with an error code, and the 2.5 set before it is kept, as
                ' the saved values show.
                Assert.Equal("6|ERROR|GAIN_OUT_OF_RANGE", Ui.Control(stream, "6|SET|GAIN|16.5"))
                Assert.Equal("7|OK|SAVED", Ui.Control(stream, "7|SAVE"))
                Dim saved = ApplicationSettings.Load()
                Assert.Equal({12.5D, -20000D, 2.5D}, {saved.AttenuationDb, CDec(saved.OutputOffset), saved.OutputGain})
                ' RESTORE goes back to the starting 3, -15500 and 3.2, not to the 12.5, -20000 and
                ' 2.5 that were just saved.
                Assert.StartsWith("8|OK|ATTEN=3|OFFSET=-15500|GAIN=3.2|", Ui.Control(stream, "8|RESTORE"))
                form.btnTestRss.PerformClick()
                Ui.WaitFor(Function() form.lblStatus.Text = "Live RSS server stopped")
            End Using
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AboutOpensItsDialog()
        Using form = Ui.Open("absent")
            Dim shown As String = Nothing
            ' Every 100 ms the timer looks for an open AboutForm; once it finds one, it stops,
            ' records the text of all its controls and closes it.
            Dim closer As New Timer With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        Dim about = Application.OpenForms.OfType(Of AboutForm)().FirstOrDefault()
                                        If about Is Nothing Then Return
                                        closer.Stop()
                                        shown = String.Join(" ", about.Controls.Cast(Of Control)().Select(Function(control) control.Text))
                                        about.Close()
                                    End Sub
            closer.Start()
            ' What a click on the link raises.
            GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).
                Invoke(form.lnkAbout, {New LinkLabelLinkClickedEventArgs(form.lnkAbout.Links(0))})
            ' The timer is disposed once handling of the click has returned.
            closer.Dispose()
            Assert.Contains("RX888toRSS", shown)
            Assert.Contains("Version 0.1.2", shown)
        End Using
    End Sub

End Class
