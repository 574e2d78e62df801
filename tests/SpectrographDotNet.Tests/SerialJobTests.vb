Imports System.IO
Imports System.Threading
Imports SpectrographDotNet

''' <summary>
''' The serial jobs: FSX/DPS receivers, the noise-source calibrator and Auto Tune, run through
''' the stand-ins in stubs/ over socat pty pairs. The runner's Mono must have stubs/ptyshim/libptyshim.so
''' preloaded (LD_PRELOAD), since Mono's SerialPort.Open fails on a pty without it.
''' </summary>
Public Class SerialJobTests

    ''' <summary>
    ''' Runs a switching FSX receiver on COM7 until three sweeps are recorded, switches the chart to
    ''' receiver 2, stops, then checks the newest chart column against the last live sweep and the
    ''' recording against both receivers.
    ''' </summary>
    <Fact>
    Public Sub FsxSwitchingReceiverShowsAndRecordsBothReceiversUntilStop()
        ' The calibrator is set to COM8, apart from the receiver's COM7. A multi-resource Using
        ' disposes in reverse order, so the form closes before the Rig kills socat and the
        ' receiver process.
        Using rig As New Rig(), form = Ui.Open(New SpectrographOptions With {.ReceiverName = "FSX-12 Bit (switching)", .SerialComPort = 7, .CalibrationComPort = 8})
            ' Pair(7) must exist before the process starts, because the process is handed the
            ' device end's path; "--switching" is passed through unchanged.
            Dim device = rig.StandIn("FsxReceiver", rig.Pair(7) & " --switching")
            Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
            ' If(…?.SweepCount, 0) counts a recorder that is still Nothing as zero sweeps, so the
            ' wait keeps polling instead of throwing.
            Ui.WaitFor(Function() If(Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder")?.SweepCount, 0) >= 3)
            Dim choice = Ui.Field(Of ComboBox)(form, "receiverChoice")
            Assert.True(choice.Visible)
            ' Index 1 selects the second receiver, which the column check below reads through
            ' last(1).
            choice.SelectedIndex = 1
            ' The path is read before Stop, and the file is inspected at that path after the
            ' receiver has stopped.
            Dim spsPath = Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder").FilePath
            Rig.StopReceiver(form)
            ' An empty live queue means every received sweep has been handed to the chart, so the
            ' pixel check sees the final sweep.
            Ui.WaitFor(Function() Ui.Field(Of Concurrent.ConcurrentQueue(Of RssSweepEventArgs))(form, "liveDisplayQueue").IsEmpty)
            ' The newest column on the chart is the last sweep's second receiver, channels highest first.
            Dim last = Ui.Field(Of RssSweepEventArgs)(form, "latestLiveSweep").ReceiverValues
            Using image = Ui.Field(Of VB6PictureBox)(form, "display").CreateViewImage()
                Dim row = image.Height \ 2
                ' With the row in the middle and channels drawn highest first, the channel is 199
                ' − row·200\height; for a 400-pixel image, row 200 gives 200·200\400 = 100, so
                ' channel 99. VB's * binds tighter than \, so the division comes last.
                Assert.Equal(ColorPalette.Argb(last(1)(199 - row * 200 \ image.Height), 4095), image.GetPixel(image.Width - 1, row).ToArgb())
            End Using
            ' The process prints its sweep settings once they have been sent, so this line is
            ' present by the time three sweeps were recorded.
            Assert.Contains("Sweeping 18-28 MHz, 200 channels, 2 receiver(s)", rig.Output(device))
            ' Stop has to travel through the pty to the device, so this waits for the device to
            ' report it.
            Ui.WaitFor(Function() rig.Output(device).Contains("Sweeping stopped."))
            ' The recording holds both receivers; each shows the stand-in's carriers at the same channels.
            Dim info = SpsFileReader.Inspect(spsPath)
            Assert.Equal(2, info.ReceiverCount)
            Dim sweep = SpsFileReader.ReadSweep(info, info.SweepCount - 1)
            ' Per receiver, the three strongest channel slots are sorted by slot number, so the
            ' two arrays are compared as sets rather than by strength order.
            Dim peaks = sweep.Select(Function(values) Enumerable.Range(0, 200).OrderByDescending(Function(slot) values(slot)).Take(3).OrderBy(Function(slot) slot).ToArray()).ToArray()
            Assert.Equal(peaks(0), peaks(1))
            ' Receiver 2's strongest reading must stay below receiver 1's.
            Assert.True(sweep(1).Max() < sweep(0).Max())
        End Using
    End Sub

    ''' <summary>
    ''' Drives the manual calibration sequence through Settings, Start, the saved CSV, Make Default,
    ''' Load File and typed commands, checking what the calibrator received.
    ''' </summary>
    <Fact>
    Public Sub CalibratorRunsTheManualSequenceSavesCalFileAndTakesCommands()
        Using rig As New Rig()
            Dim calibrator = rig.StandIn("Calibrator", rig.Pair(8))
            ' Rig.SdrPlay starts the SDRPlay2RSS process and writes its configuration before the
            ' form opens, so Start has a server to connect to.
            Using form = Ui.Open(New SpectrographOptions With {.ReceiverName = "SDRPlay", .SdrPlayPort = 28808, .SdrPlayConfigFile = rig.SdrPlay()})
                ' The calibrator's port is chosen on Settings > Calibration, where COM8 is listed.
                Ui.Answering(Sub() Ui.Menu(form, "Settings"), Sub(settings)
                                                                   Ui.Field(Of ComboBox)(settings, "calibrationComPortControl").SelectedItem = "COM8"
                                                                   Ui.Control(Of Button)(settings, "OK").PerformClick()
                                                               End Sub)
                Dim options = Ui.Field(Of SpectrographOptions)(form, "appOptions")
                Assert.Equal(8, options.CalibrationComPort)
                ' The form's live options object is changed directly; one-second steps keep the
                ' whole sequence within the 60-second wait below.
                options.CalibrationStepDurationSeconds = 1
                Dim window = Rig.StartAndOpenCalibrator(form)
                Dim spsPath = Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder").FilePath
                ' ChangeExtension with Nothing removes the extension, so "…/abc.sps" becomes
                ' "…/abc-Cal.csv".
                Dim calPath = Path.ChangeExtension(spsPath, Nothing) & "-Cal.csv"
                Ui.Field(Of Button)(window, "_startButton").PerformClick()
                Ui.WaitFor(Function() Ui.Field(Of Label)(window, "_statusLabel").Text.EndsWith("Saved " & Path.GetFileName(calPath) & "."), 60)
                ' The ADC value rises with the noise temperature of each step, 6.1 KK to 100 MK.
                Dim levels = File.ReadLines(calPath).Skip(2).Select(Function(line) line.Split(","c)).GroupBy(Function(fields) Val(fields(2))).
                    OrderBy(Function(group) group.Key).Select(Function(group) group.Average(Function(fields) Val(fields(3)))).ToArray()
                ' Fifteen groups match the "Loaded 15 calibration points" status below.
                Assert.Equal(15, levels.Length)
                ' Zip pairs each level with the next one, so every neighbouring pair must rise.
                Assert.True(levels.Zip(levels.Skip(1), Function(colder, hotter) hotter > colder).All(Function(rises) rises))
                Ui.Field(Of Button)(window, "_makeDefaultButton").PerformClick()
                Dim defaultFile = SpectrographSettings.Load().DefaultCalibrationFile
                ' Make Default has to write a file ending in Default-Cal.csv and record it in the
                ' saved settings.
                Assert.True(File.Exists(defaultFile) AndAlso defaultFile.EndsWith("Default-Cal.csv"))
                Ui.Answering(Sub() Ui.Field(Of ToolStripMenuItem)(window, "_loadFileMenuItem").PerformClick(), Sub(dialog) Ui.ChooseFile(dialog, calPath))
                Assert.Equal("Loaded 15 calibration points from " & Path.GetFileName(calPath) & ".", Ui.Field(Of Label)(window, "_statusLabel").Text)
                ' A double-clicked step, a typed command and Cancel reach the calibrator.
                Ui.Invoke(Ui.Field(Of Label)(window, "_stepLed10"), "OnDoubleClick", EventArgs.Empty)
                Ui.Field(Of TextBox)(window, "_commandText").Text = "M3"
                Ui.Field(Of Button)(window, "_sendCommandButton").PerformClick()
                Ui.Field(Of Button)(window, "_cancelCalibrationButton").PerformClick()
                Ui.WaitFor(Function() rig.Output(calibrator).Contains("Received: C"))
                ' Lines are split on LF, and the 10-character "Received: " prefix is cut off; the
                ' six commands must arrive in exactly this order, with the typed M3 before
                ' Cancel's C.
                Assert.Equal({"M0.0", "L0", "S1", "N15", "M3", "C"}, rig.Output(calibrator).Split({vbLf}, StringSplitOptions.None).Where(Function(line) line.StartsWith("Received: ")).Select(Function(line) line.Substring(10).Trim()))
                ' The calibrator window is closed before the receiver is stopped.
                window.Close()
                Rig.StopReceiver(form)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs Auto Tune to its report, saves the SDRPlay2RSS configuration from the report window,
    ''' and checks the tuned GAIN written to the config file.
    ''' </summary>
    <Fact>
    Public Sub AutoTuneConvergesAndSavesTheSdrPlay2RssConfiguration()
        Using rig As New Rig()
            ' Its process is needed only for its noise output, which reaches SDRPlay2RSS through
            ' the shared state file that Launch sets.
            rig.StandIn("Calibrator", rig.Pair(8))
            Dim config = rig.SdrPlay()
            Using form = Ui.Open(New SpectrographOptions With {.ReceiverName = "SDRPlay", .SdrPlayPort = 28808, .SdrPlayConfigFile = config, .CalibrationComPort = 8, .CalibrationStepDurationSeconds = 1})
                Dim window = Rig.StartAndOpenCalibrator(form)
                ' report is filled by the answer callback, and the action waits on it, so the
                ' action only ends once the report window has been answered.
                Dim report = ""
                Ui.Answering(Sub()
                                 Ui.Field(Of Button)(window, "_autoCalibrationButton").PerformClick()
                                 ' Answering's timer ticks during WaitFor's DoEvents, which is how
                                 ' the report window gets answered while the action is still
                                 ' waiting; Auto Tune is given 180 seconds.
                                 Ui.WaitFor(Function() report.Length > 0, 180)
                             End Sub,
                             Sub(dialog)
                                 report = Ui.Field(Of TextBox)(dialog, "reportText").Text
                                 Ui.Control(Of Button)(dialog, "Save SDRPlay2RSS Configuration").PerformClick()
                             End Sub)
                Assert.Contains("Offset, lower slope, and compression checks passed.", report)
                ' The stand-in's level is maximum × GAIN × (L + OFFSET); the tuned gain spreads 6.1 KK to 100 MK over the ADC range.
                Ui.WaitFor(Function() Ui.LogText().Contains("SDRPlay2RSS configuration saved after automatic calibration."))
                ' If GAIN= is missing, the group value is "" and Val returns 0, which fails the
                ' range check.
                Dim gain = Val(Text.RegularExpressions.Regex.Match(File.ReadAllText(config), "GAIN=(\S+)").Groups(1).Value)
                Assert.InRange(gain, 2.2, 2.5)
                window.Close()
                Rig.StopReceiver(form)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Checks the startup error for a port clash and for a silent port, then checks that the
    ''' calibrator window still works with no port behind it.
    ''' </summary>
    <Fact>
    Public Sub MistakenPortsAreReportedAndTheWindowsStayUsable()
        Using rig As New Rig(), form = Ui.Open(New SpectrographOptions With {.ReceiverName = "FSX-12 bit", .SerialComPort = 8, .CalibrationComPort = 8})
            ' The receiver on the calibrator's port, then on a port with no receiver behind it.
            Dim pty = rig.Pair(7)
            For Each expected In {"COM8 is assigned to both the FSX receiver and calibrator. Select different ports.", "No FSX detection response was received from COM7."}
                Dim message = ""
                Dim captions = Ui.Answering(Sub()
                                                Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
                                                Ui.WaitFor(Function() message.Length > 0)
                                            End Sub,
                                            Sub(box)
                                                ' The message box's text is read from its
                                                ' msgbox_text field before the box is dismissed,
                                                ' which ends the action's wait.
                                                message = Ui.Field(Of String)(box, "msgbox_text")
                                                Ui.Dismiss(box)
                                            End Sub)
                ' Exactly one window with this caption may appear for each attempt.
                Assert.Equal({"Receiver Startup Error"}, captions)
                Assert.Equal(expected, message)
                ' After a failed start, the button has to read Start again.
                Assert.Equal("Start", Ui.Field(Of Button)(form, "localRadioStartButton").Text)
                Ui.Field(Of SpectrographOptions)(form, "appOptions").SerialComPort = 7
            Next
            ' No COM8 here: the calibrator window opens all the same and reports what cannot be sent.
            Ui.Menu(form, "Calibrate", "Open Calibrator")
            ' Single throws if no calibrator window opened, or if more than one did.
            Dim window = Application.OpenForms.OfType(Of FormCalibrator)().Single()
            Dim status = Ui.Field(Of ToolStripStatusLabel)(form, "coordinates")
            ' This rig never pairs COM8, so opening the calibrator's port fails.
            Assert.StartsWith("Unable to open calibrator serial port: ", status.Text)
            Ui.Field(Of Button)(window, "_startButton").PerformClick()
            Ui.WaitFor(Function() status.Text = "Unable to start calibrator: The calibrator serial port is not open.")
            Ui.Field(Of Button)(window, "_cancelCalibrationButton").PerformClick()
            ' Cancel must leave the window open with Start enabled.
            Assert.True(window.Visible AndAlso Ui.Field(Of Button)(window, "_startButton").Enabled)
            window.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The test itself plays the FSX device on the pty, recording the bytes sent and answering with
    ''' hand-made frames: one whole, one without its closing FE FE, then one whole again.
    ''' </summary>
    <Fact>
    Public Sub FsxSendsItsSettingsLowByteFirstAndGoesOnAfterLostFraming()
        Using rig As New Rig(), form = Ui.Open(New SpectrographOptions With {.ReceiverName = "FSX-12 bit", .SerialComPort = 7, .CalibrationComPort = 8,
                                                     .FsxLowerFrequencyMHz = 10, .FsxUpperFrequencyMHz = 30, .FsxChannelCount = 400, .FsxSweepDelay = 256})
            Dim devicePath = rig.Pair(7)
            Dim messages As New List(Of String)
            ' Every status message is collected, so the resynchronization notice can be checked
            ' after the run.
            AddHandler Ui.Field(Of FsxSerialReceiver)(form, "fsxReceiver").StatusChanged, Sub(message) messages.Add(message)
            Dim received As New List(Of Byte)
            Dim device = Task.Run(Sub()
                                      ' A buffer size of 1 passes each byte straight through, so
                                      ' echoes and frames are not held back.
                                      Using input As New FileStream(devicePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1),
                                            output As New FileStream(devicePath, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
                                          Do
                                              received.Add(CByte(input.ReadByte()))
                                              ' Each &H22 received is echoed back at once; the
                                              ' loop reads until &H8A arrives.
                                              If received.Last() = &H22 Then output.WriteByte(&H22) : output.Flush()
                                          Loop Until received.Last() = &H8A
                                          ' One whole sweep of 400 readings, one whose closing FE FE is missing, then a whole one again.
                                          Dim frame(801) As Byte
                                          ' 400 readings take 800 bytes, indices 0–799, so the FE
                                          ' FE marker sits at 800 and 801.
                                          frame(800) = &HFE : frame(801) = &HFE
                                          output.Write(frame, 0, 802)
                                          ' The second frame ends FE 00, and a separate FE FE
                                          ' follows it, so the receiver has to find the marker
                                          ' again.
                                          frame(801) = 0
                                          output.Write(frame, 0, 802)
                                          output.Write({&HFE, &HFE}, 0, 2)
                                          frame(801) = &HFE
                                          output.Write(frame, 0, 802)
                                          output.Flush()
                                          ' The device keeps reading until &H88 or the end of the
                                          ' stream (−1).
                                          Do While Not {&H88, -1}.Contains(input.ReadByte())
                                          Loop
                                      End Using
                                  End Sub)
            Dim button = Ui.Field(Of Button)(form, "localRadioStartButton")
            Ui.Answering(Sub()
                             button.PerformClick()
                             Ui.WaitFor(Function() If(Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder")?.SweepCount, 0) >= 2)
                             ' The second click stops the receiver; "No" answers the prompt that
                             ' Stop shows.
                             button.PerformClick()
                         End Sub, Sub(window) Ui.Control(Of Button)(window, "No").PerformClick())
            ' The session log has to report exactly two saved sweeps.
            Ui.WaitFor(Function() Ui.LogText().Contains("Observation ended; 2 sweeps saved"))
            Assert.Contains("An FSX sweep lost framing; resynchronized at FE FE.", messages)
            ' 400 channels go out as 90 01, the negated 0.05 MHz step word as AA CB ED FF, a delay of 256 as 01 01 (a zero byte is sent as 1), then one receiver.
            Dim sent = String.Join(" ", received.Select(Function(value) value.ToString("X2")))
            Assert.Contains("83 90 01 84 AA CB ED FF", sent)
            Assert.Contains("8E 01 01 1D 45", sent)
            ' Wait rethrows any exception from the device task and makes sure its streams are
            ' closed before the rig kills socat.
            device.Wait()
        End Using
    End Sub

    ''' <summary>
    ''' Feeds calibrator lines straight to a window with no port, checking which lines advance
    ''' activeStep (−1 means no step).
    ''' </summary>
    <Fact>
    Public Sub CalibratorLinesStepTheManualSequenceOnlyOnTheirMarkers()
        Using window As New FormCalibrator()
            window.Show()
            ' This is called before Start, so the first reply is swallowed rather than taken as a
            ' step.
            window.IgnoreRelayModeResponse()
            Ui.Field(Of Button)(window, "_startButton").PerformClick()
            ' The relay-mode reply is swallowed, MinAttn and 163 dB are no start marker, a repeated line is no new step.
            For Each line In {("Relay OFF, latching", -1), ("MinAttn = 63.0 dB", -1), ("Attn 163 dB", -1), ("Attn 63.0 dB", 0), ("Attn 63.0 dB", 0), ("Attn 42 dB", 1), ("Calibration complete", -1)}
                window.CalibratorLineReceived(line.Item1)
                ' After each line, activeStep must equal the value paired with it, e.g. the
                ' repeated "Attn 63.0 dB" stays at 0.
                Assert.Equal(line.Item2, Ui.Field(Of Integer)(window, "activeStep"))
            Next
            ' "Calibration complete" has to leave no sequence waiting.
            Assert.False(Ui.Field(Of Boolean)(window, "calibrationSequenceWaiting"))
        End Using
    End Sub

End Class

''' <summary>
''' Pseudo-terminal pairs (socat) and stand-ins from stubs/ for one test. Its scratch folder is the
''' working folder while the test runs, since Mono opens "COM&lt;n&gt;" there.
''' </summary>
Friend NotInheritable Class Rig
    Implements IDisposable

    ''' <summary>
    ''' Processes are kept in start order, so Dispose can stop them in reverse.
    ''' </summary>
    Private ReadOnly children As New List(Of Process)
    ''' <summary>
    ''' Each process's output builder doubles as the lock shared by its reader thread and Output.
    ''' </summary>
    Private ReadOnly outputs As New Dictionary(Of Process, Text.StringBuilder)
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    ''' <summary>
    ''' A new GUID folder under the shared scratch folder keeps each test's COM links and state file
    ''' apart.
    ''' </summary>
    Friend ReadOnly Folder As String = Path.Combine(Ui.Scratch, Guid.NewGuid().ToString("N"))

    Friend Sub New()
        Directory.CreateDirectory(Folder)
        ' The working folder is process-wide; the assembly's DisableTestParallelization keeps
        ' other tests from seeing it.
        Environment.CurrentDirectory = Folder
    End Sub

    ''' <summary>Links COM&lt;n&gt; here to a new pty pair and returns the path of the device end.</summary>
    Friend Function Pair(comNumber As Integer) As String
        ' The process's own memory map shows whether the preloaded shim is present, and the test
        ' fails early with instructions if it is not.
        Assert.True(File.ReadAllText("/proc/self/maps").Contains("libptyshim"), "Run the tests with LD_PRELOAD=stubs/ptyshim/libptyshim.so.")
        Dim port = Path.Combine(Folder, "COM" & comNumber), device = Path.Combine(Folder, "device" & comNumber)
        ' socat creates two linked ptys; the COMn link lands in Folder, the working folder, where
        ' the serial port name is resolved.
        Launch("socat", $"pty,raw,echo=0,link={port} pty,raw,echo=0,link={device}")
        ' socat makes its links after it starts, so the test waits up to 10 seconds for both.
        Ui.WaitFor(Function() File.Exists(port) AndAlso File.Exists(device), 10)
        Return device
    End Function

    ''' <summary>Runs the stand-in built from stubs/&lt;name&gt; with Mono.</summary>
    Friend Function StandIn(name As String, arguments As String) As Process
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries' folder until it reaches the one that holds stubs.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' The path is quoted so that spaces in it survive argument parsing.
        Return Launch("mono", $"""{Path.Combine(root, "stubs", name, "bin", "Debug", "net48", name & ".exe")}"" {arguments}")
    End Function

    ''' <summary>Starts the SDRPlay2RSS stand-in on 127.0.0.1:28808 and returns its configuration file.</summary>
    Friend Function SdrPlay() As String
        Dim config = Path.Combine(Folder, "sdrplay.config")
        File.WriteAllText(config, "Port=28808" & vbLf)
        ' The returned process is not needed here; Launch has already registered it for Dispose.
        StandIn("SDRPlay2RSS", $"-run ""{config}""")
        Return config
    End Function

    Private Function Launch(program As String, arguments As String) As Process
        ' Redirecting output requires UseShellExecute to be False.
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' The calibrator stand-in keeps its noise output there and the SDRPlay2RSS stand-in reads it.
        info.EnvironmentVariables("CALIBRATOR_STATE_FILE") = Path.Combine(Folder, "calibrator.state")
        Dim child As New Process With {.StartInfo = info}
        Dim text As New Text.StringBuilder()
        ' Output lines arrive on another thread; at the end of the stream, e.Data is Nothing,
        ' which appends an empty line.
        AddHandler child.OutputDataReceived, Sub(sender, e)
                                                 SyncLock text
                                                     text.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
        child.Start()
        ' Asynchronous reading can only begin after Start.
        child.BeginOutputReadLine()
        children.Add(child)
        outputs(child) = text
        Return child
    End Function

    ''' <summary>What the process printed so far.</summary>
    Friend Function Output(child As Process) As String
        ' Takes the same lock as the output handler, so a line is never read half-appended.
        SyncLock outputs(child)
            Return outputs(child).ToString()
        End SyncLock
    End Function

    ''' <summary>Presses Start, waits for the live recording and opens Calibrate > Open Calibrator.</summary>
    Friend Shared Function StartAndOpenCalibrator(form As Form1) As FormCalibrator
        Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
        Ui.WaitFor(Function() Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder") IsNot Nothing)
        Ui.Menu(form, "Calibrate", "Open Calibrator")
        Dim window = Application.OpenForms.OfType(Of FormCalibrator)().Single()
        ' The firmware label reading "v 1.0" shows the calibrator has answered over its port.
        Ui.WaitFor(Function() Ui.Field(Of Label)(window, "_firmwareValue").Text = "v 1.0")
        Return window
    End Function

    ''' <summary>Presses Stop and declines the FITS export it offers.</summary>
    Friend Shared Sub StopReceiver(form As Form1)
        Dim button = Ui.Field(Of Button)(form, "localRadioStartButton")
        Ui.Answering(Sub() button.PerformClick(), Sub(window) Ui.Control(Of Button)(window, "No").PerformClick())
        ' Stop has finished once the button reads Start again.
        Ui.WaitFor(Function() button.Text = "Start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Processes are stopped newest first; each one gets up to five seconds to exit after Kill.
        For Each child In Enumerable.Reverse(children)
            If Not child.HasExited Then child.Kill()
            child.WaitForExit(5000)
        Next
        ' The working folder is restored, but the rig's folder is not deleted.
        Environment.CurrentDirectory = previousFolder
    End Sub

End Class
