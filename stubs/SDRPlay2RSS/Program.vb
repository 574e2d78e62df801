' Stand-in for the SDRPlay2RSS host program (an SDRplay receiver serving an RSS stream), written
' from SpectrographDotNet's callers: Form1.ReceiverStartup.vb starts it as "SDRPlay2RSS.exe -run <config>",
' RssTcpClient reads its stream and SdrPlayControlForm and the automatic tuning send it RSSCTL
' commands. It serves one client at a time on 127.0.0.1:<Port>: the 6-field preamble
' "F <center>|S <span>|O 0|C <channels>|R 1|A <maximum>|", then sweeps of big-endian readings,
' highest channel first, each ending FE FE. Control lines "RSSCTL/1|<id>|<command>" are answered
' with FE FE FA FA 'RSS1', a big-endian length, the reply text and FF FF, for HELLO, GET,
' SET|ATTEN|dB, SET|OFFSET|x, SET|GAIN|x, RESTORE (the values at the connection's first HELLO)
' and SAVE (writes them into the config file).
' The readings are a simulated receiver: input noise temperature T (a galactic background with
' two carriers, or the calibrator stand-in's noise output when it is on the antenna input), less
' ATTEN dB, plus 600 K of receiver noise, gives L = 10 log10(T) / 100, and the reading is
' maximum x GAIN x (L + OFFSET). When CALIBRATOR_STATE_FILE names a file, the noise temperature
' the calibrator stand-in keeps there (or "antenna") is read for each sweep.
' The config file holds Key=Value lines: Port, CenterFrequencyHz, SpanHz, Channels,
' MaximumValue, SweepsPerSecond, ATTEN, OFFSET, GAIN.
' Usage: mono SDRPlay2RSS.exe -run <config file>
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Program
    Private ReadOnly Invariant As CultureInfo = CultureInfo.InvariantCulture
    Private ReadOnly ControlMagic As Byte() = {&HFE, &HFE, &HFA, &HFA, &H52, &H53, &H53, &H31}
    Private ReadOnly settingsGate As New Object
    Private ReadOnly config As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Port", "8888"}, {"CenterFrequencyHz", "21000000"}, {"SpanHz", "2000000"}, {"Channels", "1000"},
        {"MaximumValue", "32767"}, {"SweepsPerSecond", "10"}, {"ATTEN", "0"}, {"OFFSET", "0"}, {"GAIN", "1"}}
    Private configPath As String
    Private attenuation, offset, gain As Double

    Function Main(args As String()) As Integer
        Dim runIndex = Array.FindIndex(args, Function(item) item.Equals("-run", StringComparison.OrdinalIgnoreCase))
        If runIndex >= 0 AndAlso runIndex + 1 < args.Length Then
            configPath = Path.GetFullPath(args(runIndex + 1))
            For Each line In File.ReadAllLines(configPath)
                Dim pair = line.Split({"="c}, 2)
                If pair.Length = 2 AndAlso Not line.TrimStart().StartsWith("#") Then config(pair(0).Trim()) = pair(1).Trim()
            Next
        End If
        attenuation = Setting("ATTEN") : offset = Setting("OFFSET") : gain = Setting("GAIN")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(Setting("Port")))
        Try
            listener.Start()
        Catch ex As SocketException
            Console.Error.WriteLine($"SDRPlay2RSS stand-in: port {config("Port")} is in use ({ex.Message}).")
            Return 1
        End Try
        Console.WriteLine($"SDRPlay2RSS stand-in listening on 127.0.0.1:{config("Port")}{If(configPath Is Nothing, "", " with " & configPath)}.")
        Do
            Using client = listener.AcceptTcpClient()
                Console.WriteLine("RSS client connected.")
                Try
                    Serve(client)
                Catch ex As IOException
                Catch ex As SocketException
                End Try
                Console.WriteLine("RSS client disconnected.")
            End Using
        Loop
    End Function

    Private Function Setting(name As String) As Double
        Return Double.Parse(config(name), NumberStyles.Float, Invariant)
    End Function

    Private Sub Serve(client As TcpClient)
        client.NoDelay = True
        Dim stream = client.GetStream()
        Dim writeGate As New Object
        Dim channels = CInt(Setting("Channels")), maximum = CInt(Setting("MaximumValue"))
        Dim center = Setting("CenterFrequencyHz"), span = Setting("SpanHz")
        Dim preamble = Encoding.ASCII.GetBytes($"F {config("CenterFrequencyHz")}|S {config("SpanHz")}|O 0|C {channels}|R 1|A {maximum}|")
        stream.Write(preamble, 0, preamble.Length)
        Dim connected = True
        Dim reader As New Thread(Sub()
                                     Try
                                         ControlLoop(stream, writeGate)
                                     Catch ex As Exception
                                     End Try
                                     connected = False
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        Dim random As New Random()
        Dim interval = TimeSpan.FromSeconds(1.0 / Math.Max(0.1, Setting("SweepsPerSecond")))
        Dim started = DateTime.UtcNow, nextSweep = started
        Try
            While connected
                Dim calibratorKelvin = CalibratorOutputKelvin()
                Dim atten, outputOffset, outputGain As Double
                SyncLock settingsGate
                    atten = attenuation : outputOffset = offset : outputGain = gain
                End SyncLock
                Dim seconds = (DateTime.UtcNow - started).TotalSeconds
                Dim packet(channels * 2 + 1) As Byte
                For index = 0 To channels - 1
                    Dim channel = channels - 1 - index
                    Dim frequencyMHz = (center - span / 2 + (channel + 0.5) * span / channels) / 1000000.0
                    Dim kelvin = If(calibratorKelvin, SkyKelvin(frequencyMHz, seconds))
                    ' Radiometer noise of about 2 % on each reading.
                    Dim noise = 1 + 0.02 * Math.Sqrt(-2 * Math.Log(1 - random.NextDouble())) * Math.Cos(2 * Math.PI * random.NextDouble())
                    Dim level = 10 * Math.Log10(Math.Max(1, (kelvin * 10 ^ (-atten / 10) + 600) * noise)) / 100
                    Dim reading = CInt(Math.Max(0, Math.Min(maximum, maximum * outputGain * (level + outputOffset))))
                    packet(index * 2) = CByte(reading >> 8)
                    packet(index * 2 + 1) = CByte(reading And &HFF)
                Next
                packet(packet.Length - 2) = &HFE
                packet(packet.Length - 1) = &HFE
                SyncLock writeGate
                    stream.Write(packet, 0, packet.Length)
                End SyncLock
                nextSweep += interval
                Dim wait = nextSweep - DateTime.UtcNow
                If wait > TimeSpan.Zero Then Thread.Sleep(wait) Else nextSweep = DateTime.UtcNow
            End While
        Finally
            client.Close()
        End Try
    End Sub

    Private Function SkyKelvin(frequencyMHz As Double, seconds As Double) As Double
        ' Galactic background falling with frequency, slow scintillation, and two narrow carriers.
        Dim kelvin = 30000 * (frequencyMHz / 20.0) ^ -2.5 * (1 + 0.1 * Math.Sin(seconds / 20.0))
        For Each carrier In {20.35, 21.62}
            kelvin += 3000000.0 * Math.Exp(-((frequencyMHz - carrier) / 0.004) ^ 2)
        Next
        Return kelvin
    End Function

    Private Function CalibratorOutputKelvin() As Double?
        Dim stateFile = Environment.GetEnvironmentVariable("CALIBRATOR_STATE_FILE")
        If String.IsNullOrEmpty(stateFile) Then Return Nothing
        Dim kelvin As Double
        Try
            If Double.TryParse(File.ReadAllText(stateFile).Trim(), NumberStyles.Float, Invariant, kelvin) Then Return kelvin
        Catch ex As IOException
        End Try
        Return Nothing
    End Function

    Private Sub ControlLoop(stream As NetworkStream, writeGate As Object)
        Dim restorePoint As Double() = Nothing
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Do
            Dim line = reader.ReadLine()
            If line Is Nothing Then Exit Do
            line = line.Trim()
            If Not line.StartsWith("RSSCTL/1|", StringComparison.Ordinal) Then Continue Do
            Dim response = HandleControlCommand(line.Substring(9), restorePoint)
            Console.WriteLine($"{line} -> {response}")
            Dim body = Encoding.UTF8.GetBytes(response)
            Dim frame(body.Length + 11) As Byte
            ControlMagic.CopyTo(frame, 0)
            frame(8) = CByte(body.Length >> 8)
            frame(9) = CByte(body.Length And &HFF)
            body.CopyTo(frame, 10)
            frame(frame.Length - 2) = &HFF
            frame(frame.Length - 1) = &HFF
            SyncLock writeGate
                stream.Write(frame, 0, frame.Length)
            End SyncLock
        Loop
    End Sub

    Private Function HandleControlCommand(command As String, ByRef restorePoint As Double()) As String
        Dim parts = command.Split("|"c)
        Dim requestId = parts(0)
        If parts.Length < 2 Then Return requestId & "|ERROR|MISSING_COMMAND"
        SyncLock settingsGate
            Select Case parts(1).Trim().ToUpperInvariant()
                Case "HELLO"
                    ' The first HELLO on a connection sets the point RESTORE returns to.
                    If restorePoint Is Nothing Then restorePoint = {attenuation, offset, gain}
                    Return requestId & "|OK|CONTROL=1|BRIDGE=SDRPlay2RSS|VERSION=1"
                Case "GET"
                    Return SettingsResponse(requestId)
                Case "RESTORE"
                    If restorePoint Is Nothing Then Return requestId & "|ERROR|NO_RESTORE_POINT"
                    attenuation = restorePoint(0) : offset = restorePoint(1) : gain = restorePoint(2)
                    Return SettingsResponse(requestId)
                Case "SAVE"
                    If configPath Is Nothing Then Return requestId & "|ERROR|NO_CONFIGURATION_FILE"
                    SaveConfiguration()
                    Return requestId & "|OK|SAVED"
                Case "SET"
                    If parts.Length < 4 Then Exit Select
                    Dim value As Double
                    If Not Double.TryParse(parts(3), NumberStyles.Float, Invariant, value) Then Return requestId & "|ERROR|INVALID_NUMBER"
                    Select Case parts(2).Trim().ToUpperInvariant()
                        Case "ATTEN", "ATTENUATION"
                            ' Gain reduction in whole dB, 0 to 59.
                            attenuation = Math.Max(0, Math.Min(59, Math.Round(value)))
                        Case "OFFSET"
                            offset = Math.Max(-100000, Math.Min(100000, value))
                        Case "GAIN", "SCALE"
                            If value < 0.000001 OrElse value > 1000 Then Return requestId & "|ERROR|GAIN_OUT_OF_RANGE"
                            gain = value
                        Case Else
                            Return requestId & "|ERROR|UNKNOWN_PARAMETER"
                    End Select
                    Return SettingsResponse(requestId)
            End Select
        End SyncLock
        Return requestId & "|ERROR|EXPECTED_SET_PARAMETER_VALUE"
    End Function

    Private Function SettingsResponse(requestId As String) As String
        Return $"{requestId}|OK|ATTEN={attenuation.ToString("R", Invariant)}|OFFSET={offset.ToString("R", Invariant)}|GAIN={gain.ToString("R", Invariant)}" &
            "|ATTEN_MIN=0|ATTEN_MAX=59|ATTEN_STEP=1|OFFSET_MIN=-100000|OFFSET_MAX=100000|OFFSET_STEP=0.00000001|OFFSET_ADC_SCALE=0|GAIN_MIN=0.000001|GAIN_MAX=1000"
    End Function

    Private Sub SaveConfiguration()
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"ATTEN", attenuation.ToString("R", Invariant)}, {"OFFSET", offset.ToString("R", Invariant)}, {"GAIN", gain.ToString("R", Invariant)}}
        Dim lines As New List(Of String)
        For Each line In File.ReadAllLines(configPath)
            Dim key = line.Split("="c)(0).Trim()
            If values.ContainsKey(key) AndAlso line.Contains("=") Then
                lines.Add(key & "=" & values(key))
                values.Remove(key)
            Else
                lines.Add(line)
            End If
        Next
        lines.AddRange(values.Select(Function(pair) pair.Key & "=" & pair.Value))
        File.WriteAllLines(configPath, lines)
        Console.WriteLine("Configuration saved to " & configPath)
    End Sub
End Module
