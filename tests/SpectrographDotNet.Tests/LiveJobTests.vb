Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports SpectrographDotNet

''' <summary>
''' One test per live job of the spectrograph: each receiver it starts over TCP (with its real part or
''' stand-in from stubs/), recording, Stop, and the live services; then the rules they rest on.
''' Ports: 27001-27010, and 1234 and 8888 where 002's window and RX888toRSS fix them. Needs xdotool
''' (to press RX888toRSS's Start Live RSS) and an SNTP server on 127.0.0.1 (chronyd).
''' </summary>
Public Class LiveJobTests

    <Fact>
    Public Sub NetworkStreamShowsRecordsStopsAndExportsToFits()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options) options.NetworkStreamPort = 27001)
        Try
            Live.StartRecording(form)
            ' The chart scrolls: its right-hand column holds the newest sweep in the palette's colours.
            Using image = Ui.Field(Of VB6PictureBox)(form, "display").CreateViewImage()
                ' Black is the colour the chart would show with nothing drawn, so the right-hand
                ' column differing from black shows a live sweep was drawn there.
                Assert.NotEqual(Color.Black.ToArgb(), image.GetPixel(image.Width - 1, image.Height \ 2).ToArgb())
            End Using
            Dim spsPath = Live.Recorder(form).FilePath
            ' The pattern fixes the recording folder under SpecData/Hill-NetworkStream, the depth
            ' of its numbered subfolders and a file name ending in _Hill with an optional
            ' capital-letter suffix.
            Assert.Matches("SpecData/Hill-NetworkStream/\d{4}/\d{4}/\d{6}/\d{12}_Hill(_[A-Z]+)?\.sps$", spsPath)
            ' Answering Yes to the export offer writes a FITS file beside the SPS file, under the
            ' same name with a .fits extension.
            Live.StopAnswering(form, "Yes")
            Ui.WaitFor(Function() Ui.LogText().Contains("FITS file saved: " & Path.ChangeExtension(spsPath, ".fits")))
            Assert.Equal("Start", Live.StartButton(form).Text)
            ' The sweep count read back from the saved file equals the count the session log
            ' reports for it.
            Assert.Equal(SpsFileReader.Inspect(spsPath).SweepCount, Live.SavedSweeps(spsPath))
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub RtlWideSpectrumWritesItsIniStartsTheSweeperAndRecords()
        Environment.SetEnvironmentVariable("SOLARSWEEPER_PORT", "27003")
        Dim form = Live.Open(Sub(options)
                                 options.ReceiverName = "RTL Wide Spectrum" : options.RtlWideSpectrumPort = 27003
                                 options.RtlWideSpectrumPath = Live.Stub("SolarSweeper")
                                 options.RtlWideLowerFrequencyMHz = 20 : options.RtlWideBandwidthMode = 1 : options.RtlWideChannelCount = 480
                             End Sub)
        Try
            Live.StartRecording(form)
            ' The medium band is 15.36 MHz wide; 480 channels or more ask for the 480-channel mode.
            Dim preamble = Ui.Field(Of RssPreamble)(form, "livePreamble")
            ' The high frequency is 20 MHz plus the 15.36 MHz band, giving 35.36 MHz, or
            ' 35,360,000 Hz.
            Assert.Equal({480.0, 20000000.0, 35360000.0}, {preamble.ChannelCount, preamble.LowFrequencyHz, preamble.HighFrequencyHz})
            Dim spsPath = Live.Recorder(form).FilePath
            Assert.Contains("/Hill-RTLWideSpectrum/", spsPath)
            Live.StopAnswering(form, "No")
            Assert.True(Live.SavedSweeps(spsPath) > 0)
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub SdrPlayStartsItsServiceAndAnswersReceiverControl()
        Dim config = Live.SdrPlayConfig(27005)
        Dim form = Live.Open(Sub(options)
                                 options.ReceiverName = "SDRPlay" : options.SdrPlayPort = 27005
                                 options.SdrPlayServicePath = Live.Stub("SDRPlay2RSS") : options.SdrPlayConfigFile = config
                             End Sub)
        Try
            Live.StartRecording(form)
            ' The log shows the service path and arguments exactly as they were launched.
            Assert.Contains($"SDRPlay2RSS receiver process started: {Live.Stub("SDRPlay2RSS")} -run {config}", Ui.LogText())
            Ui.Menu(form, "Calibrate", "SDRPlay Receiver Control")
            Dim window = Application.OpenForms.OfType(Of SdrPlayControlForm)().Single()
            Dim status = Ui.Field(Of Label)(window, "statusLabel")
            Dim gain = Ui.Field(Of NumericUpDown)(window, "gainBox")
            ' press clicks a button in the control window and waits up to 10 for the reply text to
            ' appear in the status label.
            Dim press = Sub(caption As String, reply As String)
                            Ui.Control(Of Button)(window, caption).PerformClick()
                            Ui.WaitFor(Function() status.Text.Contains(reply), 10)
                        End Sub
            press("Query", "|OK|ATTEN=0|OFFSET=0|GAIN=1|")
            ' The reply is shown below the buttons and fields, not under them.
            Assert.Same(status, window.GetChildAtPoint(New Point(status.Left + 20, status.Top + 12)))
            ' The level is measured at gain 1, so the effect of halving the gain can be compared
            ' against it.
            Dim level = Live.LatestLevel(form)
            gain.Value = 0.5D
            press("Apply", "|GAIN=0.5|")
            ' The test first waits for sweeps taken after the change, which fall below 0.6 of the
            ' old level. It then checks that halving the gain roughly halves the mean reading.
            Ui.WaitFor(Function() Live.LatestLevel(form) < 0.6 * level)
            Assert.InRange(Live.LatestLevel(form) / level, 0.45, 0.55)
            press("Save in Bridge", "|OK|SAVED")
            Assert.Contains("GAIN=0.5", File.ReadAllText(config))
            press("Restore Original", "|GAIN=1|")
            ' Restoring sets the gain box back to 1 from the reply.
            Assert.Equal(1D, gain.Value)
            window.Close()
            Live.StopAnswering(form, "No")
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub RtlBridgeStartsTheBridgeOnRtlTcpAndRecords()
        ' The bridge's window starts with rtl_tcp at 127.0.0.1:1234 and its RSS output on 8888.
        Live.StartStub("RtlTcp", "1234")
        Dim form = Live.Open(Sub(options)
                                 options.ReceiverName = "RTL Bridge" : options.RadioBridgePort = 8888
                                 options.RadioBridgePath = Path.Combine(Live.Root, "002_RTLBridgeDotNet", "src", "bin", "Debug", "net48", "RTLBridgeDotNet.exe")
                             End Sub)
        Try
            Live.StartRecording(form)
            ' 1024 channels over the 2.048 MHz around 100 MHz.
            Dim preamble = Ui.Field(Of RssPreamble)(form, "livePreamble")
            ' A span of 2.048 MHz centred on 100 MHz runs from 100 − 1.024 = 98.976 MHz to 100 +
            ' 1.024 = 101.024 MHz.
            Assert.Equal({1024.0, 98976000.0, 101024000.0}, {preamble.ChannelCount, preamble.LowFrequencyHz, preamble.HighFrequencyHz})
            Dim spsPath = Live.Recorder(form).FilePath
            Assert.Contains("/Hill-RTLBridge/", spsPath)
            Live.StopAnswering(form, "No")
            Assert.True(Live.SavedSweeps(spsPath) >= 10)
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub Rx888MkIIStartsRX888toRSSAndRecordsItsLiveRss()
        Environment.SetEnvironmentVariable("RX888_STATE", "operational")
        Dim form = Live.Open(Sub(options)
                                 options.ReceiverName = "RX888 MkII"
                                 options.Rx888ServicePath = Path.Combine(Live.Root, "003_SpectrographDotNet", "src", "bin", "Debug", "net48", "RX888", "RX888toRSS.exe")
                             End Sub)
        Try
            Live.StartButton(form).PerformClick()
            ' Its user presses Start Live RSS in the RX888toRSS window (at 466, 199 in it).
            Ui.WaitFor(Function() Live.Xdotool("search --name ^RX888toRSS") = 0)
            ' Pumping for two seconds gives the found window time to finish appearing before it is
            ' clicked.
            Live.Pump(2)
            ' In xdotool, %1 refers to the first window found by the preceding search in the same
            ' command chain.
            Live.Xdotool("search --name ^RX888toRSS mousemove --window %1 466 199 click 1")
            ' Recording here begins only after the click, so this waits up to 40 for a recorder
            ' with at least ten sweeps. StartRecording is not used because it presses Start and
            ' waits at once.
            Ui.WaitFor(Function() Live.Recorder(form) IsNot Nothing AndAlso Live.Recorder(form).SweepCount >= 10, 40)
            Assert.Equal(512, Ui.Field(Of RssPreamble)(form, "livePreamble").ChannelCount)
            Dim spsPath = Live.Recorder(form).FilePath
            Assert.Contains("/Hill-RX888MkII/", spsPath)
            Live.StopAnswering(form, "No")
            Assert.True(Live.SavedSweeps(spsPath) >= 10)
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ReceiverWithNoStartSaysSo()
        Dim form = Live.Open(Sub(options) options.ReceiverName = "SDR-14")
        Try
            Live.StartButton(form).PerformClick()
            ' For a receiver with no start support, the settings are saved and the status line
            ' explains that collection was not started.
            Assert.Equal("Startup support for SDR-14 has not been implemented yet. Its settings were saved, but collection was not started.",
                         Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text)
            Assert.Equal("Start", Live.StartButton(form).Text)
            Assert.Null(Live.Recorder(form))
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub PausePagesBackThroughTheGrowingRecordingAndResumes()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options) options.NetworkStreamPort = 27001)
        Try
            Live.StartRecording(form)
            ' Pausing stops the display but not the recording.
            Ui.Field(Of Button)(form, "livePausePlayButton").PerformClick()
            Dim pausedAt = Live.Recorder(form).SweepCount
            ' The wait requires both a page drawn while paused and more than ten further sweeps
            ' recorded, so the recording has grown past the pause point.
            Ui.WaitFor(Function() Ui.Field(Of Long)(form, "currentRenderSweepCount") > 0 AndAlso Live.Recorder(form).SweepCount > pausedAt + 10)
            Assert.True(Ui.Field(Of Boolean)(form, "_liveDisplayPaused"))
            ' End shows the recording as it has grown since the pause; Home its first page.
            Ui.Invoke(form, "ProcessCmdKey", New Message(), Keys.End)
            Ui.WaitFor(Function() Ui.Field(Of Long)(form, "liveNavigationEndSweep") > pausedAt + 10)
            Ui.Field(Of Button)(form, "liveFirstButton").PerformClick()
            ' currentRenderFirstSweep counts from 0, while the status line below numbers sweeps
            ' from 1.
            Ui.WaitFor(Function() Ui.Field(Of Long)(form, "currentRenderFirstSweep") = 0)
            ' T: Go to Time over the whole recording so far.
            Ui.Field(Of Button)(form, "timeNavigatorButton").PerformClick()
            Ui.WaitFor(Function() Application.OpenForms.OfType(Of TimeNavigatorForm)().Any(Function(window) window.Visible))
            Dim navigator = Application.OpenForms.OfType(Of TimeNavigatorForm)().Single()
            ' Go to Time is pressed with the navigator's values unchanged, which covers the whole
            ' recording so far.
            Ui.Control(Of Button)(navigator, "Go to Time").PerformClick()
            Ui.WaitFor(Function() Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text.StartsWith("Paused display: sweeps 1–"))
            navigator.Close()
            Ui.Field(Of Button)(form, "livePausePlayButton").PerformClick()
            Ui.WaitFor(Function() Not Ui.Field(Of Boolean)(form, "_liveDisplayPaused"))
            ' After resuming, the window shows the live feed with no file held in currentFile.
            Assert.Null(Ui.Field(Of Object)(form, "currentFile"))
            Live.StopAnswering(form, "No")
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub NormalizeWhileLiveSubtractsTheAverageSweep()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options) options.NetworkStreamPort = 27001)
        Try
            Live.StartRecording(form)
            Ui.Field(Of Button)(form, "normalizeButton").PerformClick()
            ' StartRecording has already waited for at least ten sweeps, so the normalization uses
            ' exactly the latest ten.
            Assert.Equal("Normalization established from the latest 10 live sweep(s).", Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text)
            ' Each channel's normal is its average over those sweeps, so it matches a sweep's level.
            Dim normal = Ui.Field(Of Single())(form, "normalization1")
            ' The average of the per-channel normal is compared with the mean of the latest sweep,
            ' with a 5% tolerance.
            Assert.InRange(normal.Average() / Live.LatestLevel(form), 0.95, 1.05)
            Live.StopAnswering(form, "No")
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub ScheduleWaitsStartsTheReceiverAndCompletes()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options)
                                 options.NetworkStreamPort = 27001 : options.ScheduleEnabled = True
                                 ' The schedule starts 4 s from now and ends 3 s later, which
                                 ' keeps the whole wait, run and completion within the test.
                                 options.ScheduleStart = Date.UtcNow.AddSeconds(4) : options.ScheduleEnd = Date.UtcNow.AddSeconds(7)
                             End Sub)
        Try
            Dim status = Ui.Field(Of ToolStripStatusLabel)(form, "scheduleStatus")
            Live.StartButton(form).PerformClick()
            Assert.StartsWith("Waiting for scheduled start (UTC)", status.Text)
            ' While the schedule waits, the Start button turns into Cancel Schedule.
            Assert.Equal("Cancel Schedule", Live.StartButton(form).Text)
            Ui.WaitFor(Function() status.Text.StartsWith("Schedule running (UTC)") AndAlso Live.Recorder(form) IsNot Nothing)
            Ui.WaitFor(Function() status.Text = "Schedule complete")
            Assert.Equal("Start", Live.StartButton(form).Text)
            ' The log has to show the start, the saved sweeps, the end and the completion in that
            ' order.
            Assert.Matches("Scheduled collection started.*(\n.*)*Observation ended; \d+ sweeps saved.*\n.*Scheduled collection ended\.(\n.*)*Schedule completed\.", Ui.LogText())
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub SkyPipeClientGetsRepliesAndAValuePerSweep()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options)
                                 options.NetworkStreamPort = 27001 : options.SkyPipeEnabled = True : options.SkyPipePort = 27010
                             End Sub)
        Try
            Using client As New TcpClient("127.0.0.1", 27010)
                ' Code page 28591 is ISO-8859-1, so ChrW(255) encodes to the single byte 0xFF that
                ' ends each command.
                Dim stream = client.GetStream(), latin1 = Encoding.GetEncoding(28591), received As New StringBuilder()
                Dim commands = latin1.GetBytes("INIT" & ChrW(255) & "GETC" & ChrW(255) & "STAT" & ChrW(255))
                ' The commands are sent before recording starts, so the service must answer them
                ' and then stream values once sweeps arrive.
                stream.Write(commands, 0, commands.Length)
                Live.StartRecording(form)
                Dim spsPath = Live.Recorder(form).FilePath
                Live.StopAnswering(form, "No")
                Dim buffer(65535) As Byte
                Ui.WaitFor(Function()
                               ' The loop reads everything available on each poll, 64 KiB at a
                               ' time.
                               While stream.DataAvailable
                                   received.Append(latin1.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length)))
                               End While
                               ' The wait ends when the stream holds one "#0 " value for each
                               ' sweep the log reports saved.
                               Return Regex.Matches(received.ToString(), "#0 ").Count = Live.SavedSweeps(spsPath)
                           End Function)
                Assert.StartsWith("^^20131" & ChrW(255) & "^^1001" & ChrW(255) & "#0 ", received.ToString())
                ' Substring(15) skips the two opening replies: "^^20131" plus its 0xFF byte is 8
                ' characters, and "^^1001" plus its 0xFF byte is 7. Everything after that must be
                ' repeated pairs of a "#0" value and a "^^3001" reply.
                Assert.Matches("^(#0 \d+(\.\d+)?" & ChrW(255) & "\^\^3001" & ChrW(255) & ")+$", received.ToString().Substring(15))
                Assert.Contains("SkyPipe INIT request received.", Ui.LogText())
            End Using
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub JisTextShowsInTheBannerAnnotatesLiveAndRequestsCharts()
        Dim jisOutput As New StringBuilder()
        Live.StartStub("RadioJupiter", "27004 0 0 1", jisOutput)
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options)
                                 ' The placeholders in BannerText1 are filled with the date and
                                 ' the JIS text, so the first banner line ends with the CML3,
                                 ' IOPHASE and LMST fields.
                                 options.NetworkStreamPort = 27001 : options.BannerText1 = "<DATE> <JIS>"
                                 options.JisEnabled = True : options.JisPort = 27004 : options.JisProgramPath = "" : options.JisAnnotateAutomatically = True
                             End Sub)
        Try
            Ui.WaitFor(Function() Ui.Field(Of Label)(form, "bannerLine1").Text.Contains("CML3 "))
            Assert.Matches("UTC CML3 \d+\.\d +IOPHASE \d+\.\d +LMST \d\d:\d\d:\d\d$", Ui.Field(Of Label)(form, "bannerLine1").Text)
            Live.StartRecording(form)
            Dim annotations = Ui.Field(Of List(Of SpectrogramAnnotation))(form, "annotations")
            ' JisAnnotateAutomatically adds an annotation whose text starts with the CML3 value
            ' once live sweeps arrive.
            Ui.WaitFor(Function() annotations.Count > 0)
            Assert.StartsWith("CML3 ", annotations(0).Text)
            Dim spsPath = Live.Recorder(form).FilePath
            Live.StopAnswering(form, "No")
            Ui.Answering(Sub() Ui.Menu(form, "File", "Open SPS"), Sub(window) Ui.ChooseFile(window, spsPath))
            ' Opening saved the settings, which restarts the JIS client; its old connection ends at
            ' the next pushed block.
            Live.Pump(2.5)
            Dim chartMenu = Ui.Field(Of VB6PictureBox)(form, "display").ContextMenuStrip
            ' The chart's context menu is shown at a point on the chart before its item is checked
            ' and clicked, as a user would do.
            chartMenu.Show(Ui.Field(Of VB6PictureBox)(form, "display"), New Point(100, 100))
            Dim getCharts = Ui.Field(Of ToolStripMenuItem)(form, "getRjpChartsMenuItem")
            Assert.True(getCharts.Available)
            getCharts.PerformClick()
            chartMenu.Close()
            Ui.WaitFor(Function() jisOutput.ToString().Contains("  U: charts from "))
            Assert.Contains("  P: charts at ", jisOutput.ToString())
        Finally
            Live.Finish(form)
        End Try
    End Sub

    ''' <summary>Needs an SNTP server on 127.0.0.1 (chronyd; see the README).</summary>
    <Fact>
    Public Sub SntpClockIsCheckedAtStartAndEnd()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim form = Live.Open(Sub(options)
                                 options.NetworkStreamPort = 27001 : options.UseSntpClock = True : options.SntpTimeServer = "127.0.0.1"
                             End Sub)
        Try
            Live.StartRecording(form)
            Live.StopAnswering(form, "No")
            ' An SNTP check at the start and another at the end each log a signed correction in
            ' milliseconds with one decimal place.
            Assert.Matches("SNTP clock checked against 127.0.0.1; computer clock correction [-+]\d+\.\d ms\.(\n.*)*" &
                           "Ending SNTP clock checked against 127.0.0.1; computer clock correction [-+]\d+\.\d ms\.", Ui.LogText())
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub CorrectionWizardCancelsOrSavesAndSelectsTheAverage()
        Live.StartStub("SDRPlay2RSS", "-run " & Live.SdrPlayConfig(27001))
        Dim csvPath = Path.Combine(Ui.Scratch, "correction.csv")
        Dim form = Live.Open(Sub(options)
                                 ' LastSettingsPage makes the settings window open on its
                                 ' correction page, where the wizard button is.
                                 options.NetworkStreamPort = 27001 : options.LastSettingsPage = "correction"
                             End Sub)
        Try
            Live.StartRecording(form)
            ' The first pass cancels the wizard. The second saves a correction file, with the
            ' receiver left running throughout.
            For Each cancel In {True, False}
                Ui.Answering(Sub() Ui.Menu(form, "Settings"),
                             Sub(window)
                                 If TypeOf window Is OptionsForm Then
                                     ' Its click opens the wizard's prompt, so it runs after this answer.
                                     Dim create = Ui.Control(Of Button)(window, "Create correction file…")
                                     window.BeginInvoke(New Action(AddressOf create.PerformClick))
                                 ElseIf TypeOf window Is CorrectionWizardForm Then
                                     If cancel Then
                                         Ui.Control(Of Button)(window, "Cancel").PerformClick()
                                     Else
                                         ' A minute of sweeps, shortened: the capture began 60 s ago.
                                         GetType(Form1).GetField("correctionCaptureStartedUtc", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(form, Date.UtcNow.AddSeconds(-60))
                                     End If
                                 ElseIf window.Text = "Save Correction File" Then
                                     Ui.ChooseFile(window, csvPath)
                                 Else
                                     Ui.Control(Of Button)(window, "OK").PerformClick()
                                 End If
                             End Sub, windows:=If(cancel, 3, 5))
                Ui.WaitFor(Function() Ui.LogText().Contains(If(cancel, "Correction capture canceled.", $"Correction file saved: {csvPath} (")))
            Next
            Assert.Equal(200, File.ReadAllLines(csvPath).Length)
            Assert.Equal(csvPath, SpectrographSettings.Load().CorrectionFilePath)
            ' The receiver was running before the wizard, so it still is.
            Live.StopAnswering(form, "No")
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub DailyScheduleWindowsWrapPastMidnight()
        Dim form = Live.Open(Sub(options)
                                 options.ScheduleRunDaily = True
                                 ' Only the time of day in ScheduleStart and ScheduleEnd matters:
                                 ' the windows returned below fall on the checked day, not on the
                                 ' date stored here. The window runs from 22:00 to 06:00 the next
                                 ' morning.
                                 options.ScheduleStart = New Date(2000, 1, 1, 22, 0, 0) : options.ScheduleEnd = New Date(2000, 1, 1, 6, 0, 0)
                             End Sub)
        Try
            Dim day = New Date(2024, 3, 10)
            ' At 23:00 and 03:00 inside tonight's or last night's window; at 12:00 waiting for 22:00.
            For Each check In {(23, True, day.AddHours(22), day.AddDays(1).AddHours(6)), (3, True, day.AddDays(-1).AddHours(22), day.AddHours(6)),
                               (12, False, day.AddHours(22), day.AddDays(1).AddHours(6))}
                ' arguments(1) to arguments(3) are placeholders for GetScheduleWindow's ByRef
                ' parameters. Invoking through reflection writes the window's start and end back
                ' into arguments(1) and arguments(2).
                Dim arguments As Object() = {day.AddHours(check.Item1), Nothing, Nothing, Nothing}
                ' At 23:00 the window is today 22:00 to tomorrow 06:00. At 03:00 it is yesterday
                ' 22:00 to today 06:00. At 12:00 the call returns False and gives the next window,
                ' tonight 22:00 to tomorrow 06:00.
                Assert.Equal(check.Item2, Ui.Invoke(form, "GetScheduleWindow", arguments))
                Assert.Equal({check.Item3, check.Item4}, {arguments(1), arguments(2)})
            Next
        Finally
            Live.Finish(form)
        End Try
    End Sub

    <Fact>
    Public Sub JisFilterTakesEachValueUpToFourSpaces()
        Dim block = "DATE = 2024/03/10" & vbCrLf & "JUP ALT = 23.5    JUP AZ = 180.2" & vbCrLf & "SUN ALT = 12.0    SUN AZ = 140.5" & vbCrLf & "CML3 = 117.8    IO PHASE = 69.5" & vbCrLf & "ACTIVEMODE = non-Io A"
        ' Filter names may be separated by commas, spaces or semicolons and are matched in any
        ' case. The output follows the order of the filter and drops the unmatched UNKNOWN. Keys
        ' lose their spaces, so "JUP AZ" becomes JUPAZ, except ActiveMode, which is shown as
        ' ACTIVE MODE. Each value runs up to four spaces, so "non-Io A" keeps its single inner
        ' space.
        Assert.Equal("JUPAZ 180.2    SUNAZ 140.5    IOPHASE 69.5    ACTIVE MODE non-Io A", JisClient.Filter(block, "jupaz, sunaz, IOPHASE;ActiveMode UNKNOWN"))
    End Sub

End Class

''' <summary>Opens the window on a live receiver, starts stand-ins, and ends what a test started.</summary>
Friend Module Live

    ''' <summary>
    ''' Five levels up from the test binaries is the folder that holds stubs, 002_RTLBridgeDotNet
    ''' and 003_SpectrographDotNet.
    ''' </summary>
    Friend ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", ".."))

    Friend Function Stub(name As String) As String
        Return Path.Combine(Root, "stubs", name, "bin", "Debug", "net48", name & ".exe")
    End Function

    ''' <summary>An SDRPlay2RSS stand-in configuration: 200 channels, 20 sweeps a second.</summary>
    Friend Function SdrPlayConfig(port As Integer) As String
        ' A fresh GUID name gives each test its own config file, so tests that rewrite the gain in
        ' it never affect one another.
        Dim config = Path.Combine(Ui.Scratch, Guid.NewGuid().ToString("N") & ".config")
        File.WriteAllLines(config, {"Port=" & port, "Channels=200", "SweepsPerSecond=20", "GAIN=1"})
        Return config
    End Function

    ''' <summary>Starts a stand-in and waits for its first line (it is listening then).</summary>
    Friend Sub StartStub(name As String, arguments As String, Optional output As StringBuilder = Nothing)
        output = If(output, New StringBuilder())
        Dim started = Process.Start(New ProcessStartInfo("mono", $"""{Stub(name)}"" {arguments}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler started.OutputDataReceived, Sub(sender, e)
                                                   ' Output lines arrive on another thread, and callers
                                                   ' such as the JIS test read the same builder, so
                                                   ' appends are locked.
                                                   SyncLock output
                                                       output.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        started.BeginOutputReadLine()
        Ui.WaitFor(Function() output.Length > 0, 10)
    End Sub

    ''' <summary>Opens the window with the Network Stream receiver at observatory "Hill", as configure changes it.</summary>
    Friend Function Open(configure As Action(Of SpectrographOptions)) As Form1
        ' Observatory "Hill" is the reason recordings land in Hill-<receiver> folders. configure
        ' runs after these defaults, so a test can override the receiver.
        Dim options As New SpectrographOptions With {.ObservatoryName = "Hill", .ReceiverName = "Network Stream"}
        configure(options)
        Return Ui.Open(options)
    End Function

    Friend Function StartButton(form As Form1) As Button
        Return Ui.Field(Of Button)(form, "localRadioStartButton")
    End Function

    Friend Function Recorder(form As Form1) As LiveSpsRecorder
        Return Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder")
    End Function

    ''' <summary>Presses Start and waits until 10 sweeps are recorded and drawn.</summary>
    Friend Sub StartRecording(form As Form1)
        StartButton(form).PerformClick()
        ' A recorder alone is not enough: ten sweeps must be recorded and ten times queued in
        ' liveTimes for drawing before a test goes on. The second argument, 40, is the timeout for
        ' this wait.
        Ui.WaitFor(Function() Recorder(form) IsNot Nothing AndAlso Recorder(form).SweepCount >= 10 AndAlso Ui.Field(Of Queue(Of Date))(form, "liveTimes").Count >= 10, 40)
    End Sub

    ''' <summary>Presses Stop and answers the FITS export offer that follows with Yes or No.</summary>
    Friend Sub StopAnswering(form As Form1, answer As String)
        ' The same button stops a running receiver. The export offer that follows is answered by
        ' clicking its button with the given caption.
        Ui.Answering(Sub() StartButton(form).PerformClick(), Sub(window) Ui.Control(Of Button)(window, answer).PerformClick())
    End Sub

    ''' <summary>N of the session log's "Observation ended; N sweeps saved: spsPath".</summary>
    Friend Function SavedSweeps(spsPath As String) As Integer
        ' AllowThousands parses counts written with group separators, such as "1,234". Escaping
        ' the path keeps its dots and slashes literal in the pattern.
        Return Integer.Parse(Regex.Match(Ui.LogText(), "Observation ended; (\S+) sweeps saved: " & Regex.Escape(spsPath)).Groups(1).Value, Globalization.NumberStyles.AllowThousands)
    End Function

    ''' <summary>The mean reading of the newest sweep.</summary>
    Friend Function LatestLevel(form As Form1) As Double
        ' Only the first receiver's readings are averaged.
        Return Ui.Field(Of RssSweepEventArgs)(form, "latestLiveSweep").ReceiverValues(0).Average(Function(reading) CDbl(reading))
    End Function

    Friend Sub Pump(seconds As Double)
        Dim timer = Stopwatch.StartNew()
        ' The condition turns true once the stopwatch passes the given seconds, so the wait lasts
        ' that long.
        Ui.WaitFor(Function() timer.Elapsed.TotalSeconds >= seconds)
    End Sub

    Friend Function Xdotool(arguments As String) As Integer
        Using run = Process.Start("xdotool", arguments)
            run.WaitForExit()
            Return run.ExitCode
        End Using
    End Function

    ''' <summary>Stops a recording left live (answering No), closes the window and ends every process the test started.</summary>
    Friend Sub Finish(form As Form1)
        ' A test that failed mid-recording still gets its recording stopped before the window
        ' closes.
        If Recorder(form) IsNot Nothing Then StopAnswering(form, "No")
        form.Close()
        Application.DoEvents()
        Dim self = Process.GetCurrentProcess().Id.ToString()
        For Each folder In Directory.GetDirectories("/proc")
            Try
                Dim stat = File.ReadAllText(Path.Combine(folder, "stat"))
                ' The process name inside the parentheses may contain spaces, so the text is split
                ' only after the last ")". Skipping ") " leaves the state as field 0 and the
                ' parent id as field 1, which means only direct children of this process match.
                If stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1) <> self Then Continue For
                ' Entries that are not processes, and processes that exit in the meantime, throw
                ' on reading or on the id conversion. The empty Catch skips them.
                Using child = Process.GetProcessById(CInt(Path.GetFileName(folder)))
                    child.Kill()
                    ' Each killed child is given up to 5000 ms to exit before the next one is
                    ' handled.
                    child.WaitForExit(5000)
                End Using
            Catch ex As Exception
            End Try
        Next
    End Sub

End Module
