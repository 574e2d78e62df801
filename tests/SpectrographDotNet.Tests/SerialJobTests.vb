Imports System.IO
Imports System.Threading
Imports SpectrographDotNet

''' <summary>
''' The serial jobs of issue 8: FSX/DPS receivers, the noise-source calibrator and Auto Tune, run through
''' the stand-ins in stubs/ over socat pty pairs. The runner's Mono must have stubs/ptyshim/libptyshim.so
''' preloaded (LD_PRELOAD), since Mono's SerialPort.Open fails on a pty without it.
''' </summary>
Public Class SerialJobTests

    <Fact>
    Public Sub FsxSwitchingReceiverShowsAndRecordsBothReceiversUntilStop()
        Using rig As New Rig(), form = Rig.OpenWith(New SpectrographOptions With {.ReceiverName = "FSX-12 Bit (switching)", .SerialComPort = 7, .CalibrationComPort = 8})
            Dim device = rig.StandIn("FsxReceiver", rig.Pair(7) & " --switching")
            Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
            Ui.WaitFor(Function() If(Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder")?.SweepCount, 0) >= 3)
            Dim choice = Ui.Field(Of ComboBox)(form, "receiverChoice")
            Assert.True(choice.Visible)
            choice.SelectedIndex = 1
            Dim spsPath = Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder").FilePath
            Rig.StopReceiver(form)
            Ui.WaitFor(Function() Ui.Field(Of Concurrent.ConcurrentQueue(Of RssSweepEventArgs))(form, "liveDisplayQueue").IsEmpty)
            ' The newest column on the chart is the last sweep's second receiver, channels highest first.
            Dim last = Ui.Field(Of RssSweepEventArgs)(form, "latestLiveSweep").ReceiverValues
            Using image = Ui.Field(Of VB6PictureBox)(form, "display").CreateViewImage()
                Dim row = image.Height \ 2
                Assert.Equal(ColorPalette.Argb(last(1)(199 - row * 200 \ image.Height), 4095), image.GetPixel(image.Width - 1, row).ToArgb())
            End Using
            Assert.Contains("Sweeping 18-28 MHz, 200 channels, 2 receiver(s)", rig.Output(device))
            Assert.Contains("Sweeping stopped.", rig.Output(device))
            ' The recording holds both receivers; each shows the stand-in's carriers at the same channels.
            Dim info = SpsFileReader.Inspect(spsPath)
            Assert.Equal(2, info.ReceiverCount)
            Dim sweep = SpsFileReader.ReadSweep(info, info.SweepCount - 1)
            Dim peaks = sweep.Select(Function(values) Enumerable.Range(0, 200).OrderByDescending(Function(slot) values(slot)).Take(3).OrderBy(Function(slot) slot).ToArray()).ToArray()
            Assert.Equal(peaks(0), peaks(1))
            Assert.True(sweep(1).Max() < sweep(0).Max())
        End Using
    End Sub

End Class

''' <summary>
''' Pseudo-terminal pairs (socat) and stand-ins from stubs/ for one test. Its scratch folder is the
''' working folder while the test runs, since Mono opens "COM&lt;n&gt;" there.
''' </summary>
Friend NotInheritable Class Rig
    Implements IDisposable

    Private ReadOnly children As New List(Of Process)
    Private ReadOnly outputs As New Dictionary(Of Process, Text.StringBuilder)
    Private ReadOnly previousFolder As String = Environment.CurrentDirectory
    Friend ReadOnly Folder As String = Path.Combine(Ui.Scratch, Guid.NewGuid().ToString("N"))

    Friend Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
    End Sub

    ''' <summary>Links COM&lt;n&gt; here to a new pty pair and returns the path of the device end.</summary>
    Friend Function Pair(comNumber As Integer) As String
        Assert.True(File.ReadAllText("/proc/self/maps").Contains("libptyshim"), "Run the tests with LD_PRELOAD=stubs/ptyshim/libptyshim.so.")
        Dim port = Path.Combine(Folder, "COM" & comNumber), device = Path.Combine(Folder, "device" & comNumber)
        Launch("socat", $"pty,raw,echo=0,link={port} pty,raw,echo=0,link={device}")
        Ui.WaitFor(Function() File.Exists(port) AndAlso File.Exists(device), 10)
        Return device
    End Function

    ''' <summary>Runs the stand-in built from stubs/&lt;name&gt; with Mono.</summary>
    Friend Function StandIn(name As String, arguments As String) As Process
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Launch("mono", $"""{Path.Combine(root, "stubs", name, "bin", "Debug", "net48", name & ".exe")}"" {arguments}")
    End Function

    Private Function Launch(program As String, arguments As String) As Process
        Dim info As New ProcessStartInfo(program, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        ' The calibrator stand-in keeps its noise output there and the SDRPlay2RSS stand-in reads it.
        info.EnvironmentVariables("CALIBRATOR_STATE_FILE") = Path.Combine(Folder, "calibrator.state")
        Dim child As New Process With {.StartInfo = info}
        Dim text As New Text.StringBuilder()
        AddHandler child.OutputDataReceived, Sub(sender, e)
                                                 SyncLock text
                                                     text.AppendLine(e.Data)
                                                 End SyncLock
                                             End Sub
        child.Start()
        child.BeginOutputReadLine()
        children.Add(child)
        outputs(child) = text
        Return child
    End Function

    ''' <summary>What the process printed so far.</summary>
    Friend Function Output(child As Process) As String
        SyncLock outputs(child)
            Return outputs(child).ToString()
        End SyncLock
    End Function

    ''' <summary>Opens the window on the given settings, keeping data in the scratch folder.</summary>
    Friend Shared Function OpenWith(options As SpectrographOptions) As Form1
        options.DataDirectory = Path.Combine(Ui.Scratch, "SpecData")
        SpectrographSettings.Save(options)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Presses Stop and declines the FITS export it offers.</summary>
    Friend Shared Sub StopReceiver(form As Form1)
        Dim button = Ui.Field(Of Button)(form, "localRadioStartButton")
        Ui.Answering(Sub() button.PerformClick(), Sub(window) Ui.Control(Of Button)(window, "No").PerformClick())
        Ui.WaitFor(Function() button.Text = "Start")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each child In Enumerable.Reverse(children)
            If Not child.HasExited Then child.Kill()
            child.WaitForExit(5000)
        Next
        Environment.CurrentDirectory = previousFolder
    End Sub

End Class
