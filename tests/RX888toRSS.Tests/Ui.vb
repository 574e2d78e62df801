Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 on the test thread as its user would, with the stand-in RX888 in a chosen state,
''' and reads what the window and the RSS connection show.
''' </summary>
Friend Module Ui

    ''' <summary>
    ''' A scratch settings folder: Mono's LocalApplicationData follows XDG_DATA_HOME.
    ''' </summary>
    Private ReadOnly settingsFile As String = UseScratchSettings()

    Private Function UseScratchSettings() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "rx888toRSS-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
        Return Path.Combine(folder, "RX888toRSS", "settings.json")
    End Function

    ''' <summary>
    ''' Starts the window as the program does, from default settings unless keepSettings is set.
    ''' </summary>
    Friend Function Open(state As String, Optional keepSettings As Boolean = False, Optional showTests As Boolean = False) As Form1
        If Not keepSettings AndAlso File.Exists(settingsFile) Then File.Delete(settingsFile)
        Environment.SetEnvironmentVariable("RX888_STATE", state)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1()
        form.Show()
        WaitFor(Function() form.lblStatus.Text <> "Not tested")
        form.chkShowTests.Checked = showTests
        Return form
    End Function

    Friend Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim timer = Stopwatch.StartNew()
        Do Until condition()
            If timer.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("The window did not get there in time.")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Clicks the button, waits for the job to end and returns the details text.
    ''' </summary>
    Friend Function Run(form As Form1, button As Button, expectedStatus As String) As String
        Dim before = form.lblStatus.Text
        button.PerformClick()
        WaitFor(Function() form.lblStatus.Text = expectedStatus OrElse form.lblStatus.Text.EndsWith("failed"))
        Assert.True(form.lblStatus.Text = expectedStatus, form.lblStatus.Text & ": " & form.txtDetails.Text)
        Return form.txtDetails.Text
    End Function

    ''' <summary>
    ''' The number after a label in a details text, e.g. 524288 from "Samples read: 524,288".
    ''' </summary>
    Friend Function Number(text As String, label As String) As Double
        Dim rest = text.Substring(text.IndexOf(label) + label.Length).TrimStart()
        Return Double.Parse(rest.Split(" "c, ";"c, ChrW(13), ChrW(10))(0), Globalization.NumberStyles.Number)
    End Function

    ''' <summary>
    ''' The x of the highest point of the plotted trace, and where a frequency lies on the plot.
    ''' </summary>
    Friend Function PeakX(form As Form1) As Integer
        Using picture As New Bitmap(form.picSpectrum.Width, form.picSpectrum.Height)
            form.picSpectrum.DrawToBitmap(picture, New Rectangle(Point.Empty, picture.Size))
            For y = 0 To picture.Height - 1
                For x = 0 To picture.Width - 1
                    If picture.GetPixel(x, y).ToArgb() = Color.Lime.ToArgb() Then Return x
                Next
            Next
        End Using
        Return -1
    End Function

    Friend Function PlotX(form As Form1, frequencyMhz As Double) As Integer
        Return CInt(45 + frequencyMhz / 32.0 * (form.picSpectrum.ClientSize.Width - 60))
    End Function

    ''' <summary>
    ''' Whether the receiver streams now: one short bulk read through the USB library.
    ''' </summary>
    Friend Function DeviceStreams() As Boolean
        Using list As New CyUSB.USBDeviceList(CyUSB.CyConst.DEVICES_CYUSB)
            Dim input = CType(CType(list(0), CyUSB.CyUSBDevice).EndPointOf(&H81), CyUSB.CyBulkEndPoint)
            input.TimeOut = 10
            Dim buffer(4095) As Byte
            Return input.XferData(buffer, buffer.Length)
        End Using
    End Function

    ''' <summary>
    ''' A small FX3 boot image: "CY", control byte, type B0, one section, the entry, the checksum.
    ''' </summary>
    Friend Function BootImage() As Byte()
        Dim words = {&H11223344UI, &H55667788UI}
        Dim image As New List(Of Byte) From {AscW("C"c), AscW("Y"c), &H1C, &HB0}
        image.AddRange(BitConverter.GetBytes(CUInt(words.Length)))
        image.AddRange(BitConverter.GetBytes(&H40000000UI))
        For Each word In words
            image.AddRange(BitConverter.GetBytes(word))
        Next
        image.AddRange(BitConverter.GetBytes(0UI))
        image.AddRange(BitConverter.GetBytes(&H40000000UI))
        image.AddRange(BitConverter.GetBytes(CUInt(words.Sum(Function(word) CLng(word)) And &HFFFFFFFFL)))
        Return image.ToArray()
    End Function

    ''' <summary>
    ''' Reads count bytes while the window goes on running.
    ''' </summary>
    Friend Function Receive(stream As NetworkStream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim reading = Task.Run(Sub()
                                   Dim done = 0
                                   While done < count
                                       Dim received = stream.Read(data, done, count - done)
                                       If received = 0 Then Throw New EndOfStreamException()
                                       done += received
                                   End While
                               End Sub)
        WaitFor(Function() reading.IsCompleted)
        reading.Wait()
        Return data
    End Function

    ''' <summary>
    ''' Sends one RSSCTL line and returns the body of its control frame, skipping 512-channel sweeps.
    ''' </summary>
    Friend Function Control(stream As NetworkStream, command As String) As String
        Dim line = Text.Encoding.ASCII.GetBytes("RSSCTL/1|" & command & vbLf)
        stream.Write(line, 0, line.Length)
        Do
            If Not Receive(stream, 8).SequenceEqual(New Byte() {&HFE, &HFE, &HFA, &HFA, &H52, &H53, &H53, &H31}) Then
                Receive(stream, 1026 - 8)
                Continue Do
            End If
            Dim length = Receive(stream, 2)
            Dim body = Receive(stream, length(0) * 256 + length(1) + 2)
            Return Text.Encoding.UTF8.GetString(body, 0, body.Length - 2)
        Loop
    End Function

End Module
