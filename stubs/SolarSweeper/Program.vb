' Stand-in for SolarSweeper.exe, the RTL-dongle wide-spectrum sweeper that SpectrographDotNet's
' "RTL Wide Spectrum" receiver starts (Form1.ScopeAndExternalReceivers.vb PrepareAndStartRtlWideSpectrum, from <its folder>/RTLW/
' or RtlWideSpectrumPath). There is no dongle here: it reads the SolarSweeper.ini written beside it,
' makes the band's 8-bit I/Q samples (receiver noise, a steady carrier and a downward drifting burst
' every 30 s), turns them into a spectrum of the configured channel count and serves it as the
' 4-field RSS stream that RssTcpClient reads. TCP port: first argument, else SOLARSWEEPER_PORT,
' else 8888 (the RtlWideSpectrumPort default; the ini carries no port).
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Private ReadOnly BandwidthsHz As Double() = {7680000.0, 15360000.0, 30720000.0}
    Private Const SweepIntervalMs As Integer = 250
    Private Const BlocksPerSweep As Integer = 4

    Private Class SweepSettings
        Public GainDb As Double
        Public LowerHz As Double
        Public SpanHz As Double
        Public SpikeFilter As Boolean
        Public PowerOutput As Boolean
        Public Channels As Integer
        Public PostFftGain As Double
    End Class

    Function Main(args As String()) As Integer
        Dim portText = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("SOLARSWEEPER_PORT"))
        Dim port = If(String.IsNullOrEmpty(portText), 8888, Integer.Parse(portText, CultureInfo.InvariantCulture))
        ' 003 writes the ini beside the exe and starts it with that folder as working folder.
        Dim iniPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SolarSweeper.ini")
        Try
            Dim s = ReadIni(iniPath)
            Console.WriteLine(String.Format(CultureInfo.InvariantCulture,
                "SolarSweeper stand-in: {0:0.###}-{1:0.###} MHz, {2} channels, gain {3} dB, {4}, spike filter {5}, post-FFT gain {6}",
                s.LowerHz / 1000000.0, (s.LowerHz + s.SpanHz) / 1000000.0, s.Channels, s.GainDb,
                If(s.PowerOutput, "power", "voltage"), If(s.SpikeFilter, "on", "off"), s.PostFftGain))
            Dim listener As New TcpListener(IPAddress.Any, port)
            listener.Start()
            Console.WriteLine($"Listening on TCP port {port}.")
            Do
                Dim client = listener.AcceptTcpClient()
                Dim worker As New Thread(Sub() Serve(client, iniPath)) With {.IsBackground = True}
                worker.Start()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("SolarSweeper stand-in: " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>Reads the seven value lines (each after its comment line) in the order 003 writes them.</summary>
    Private Function ReadIni(iniPath As String) As SweepSettings
        Dim values = File.ReadAllLines(iniPath).Select(Function(text) text.Trim()).
            Where(Function(text) text.Length > 0 AndAlso Not text.StartsWith("#")).ToArray()
        If values.Length < 7 Then Throw New InvalidDataException($"{iniPath} holds {values.Length} values; 7 are needed.")
        Dim inv = CultureInfo.InvariantCulture
        Return New SweepSettings With {
            .GainDb = Double.Parse(values(0), inv),
            .LowerHz = Double.Parse(values(1), inv) * 1000000.0,
            .SpanHz = BandwidthsHz(Integer.Parse(values(2), inv)),
            .SpikeFilter = values(3) = "1",
            .PowerOutput = values(4) = "0",
            .Channels = If(values(5) = "1", 480, 240),
            .PostFftGain = Double.Parse(values(6), inv)}
    End Function

    Private Sub Serve(client As TcpClient, iniPath As String)
        Dim remote = client.Client.RemoteEndPoint
        Try
            Using client
                ' Read again per connection: 003 rewrites the ini before each start.
                Dim s = ReadIni(iniPath)
                Dim stream = client.GetStream()
                Dim preamble = String.Format(CultureInfo.InvariantCulture, "F {0}|S {1}|O 0|C {2}|",
                                             s.LowerHz + s.SpanHz / 2, s.SpanHz, s.Channels)
                Dim preambleBytes = Text.Encoding.ASCII.GetBytes(preamble)
                stream.Write(preambleBytes, 0, preambleBytes.Length)
                Console.WriteLine($"{remote} connected: {preamble}")
                Dim random As New Random()
                Dim packet(s.Channels * 2 + 1) As Byte
                Dim due = DateTime.UtcNow
                Do
                    Dim values = Sweep(s, random, DateTime.UtcNow)
                    ' Highest channel first, each a big-endian UInt16, then FE FE.
                    For k = 0 To s.Channels - 1
                        Dim v = values(s.Channels - 1 - k)
                        packet(2 * k) = CByte(v >> 8)
                        packet(2 * k + 1) = CByte(v And &HFF)
                    Next
                    packet(packet.Length - 2) = &HFE
                    packet(packet.Length - 1) = &HFE
                    stream.Write(packet, 0, packet.Length)
                    due = due.AddMilliseconds(SweepIntervalMs)
                    Dim wait = due - DateTime.UtcNow
                    If wait > TimeSpan.Zero Then Thread.Sleep(wait)
                Loop
            End Using
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine($"{remote}: {ex.Message}")
        End Try
        Console.WriteLine($"{remote} disconnected.")
    End Sub

    ''' <summary>One sweep: averaged Hann-windowed spectra of the synthesised band, scaled to 0..4095.</summary>
    Private Function Sweep(s As SweepSettings, random As Random, now As DateTime) As Integer()
        Dim n = s.Channels
        Dim sampleRate = s.SpanHz
        Dim noiseSigma = 0.7 * Math.Pow(10.0, s.GainDb / 20.0)
        ' Baseband offsets from the band centre: a carrier at 30 % of the band, and a burst that
        ' sweeps from the top of the band to the bottom during the first 8 s of every 30 s.
        Dim carrierHz = -0.2 * s.SpanHz
        Dim cycle = now.TimeOfDay.TotalSeconds Mod 30.0
        Dim burstOn = cycle < 8.0
        Dim burstHz = s.SpanHz * (0.45 - 0.9 * cycle / 8.0)
        Dim burstAmplitude = If(burstOn, 0.4 * noiseSigma * Math.Sin(Math.PI * cycle / 8.0), 0.0)
        Dim cosTable(n - 1) As Double, sinTable(n - 1) As Double, window(n - 1) As Double
        For i = 0 To n - 1
            cosTable(i) = Math.Cos(2 * Math.PI * i / n)
            sinTable(i) = Math.Sin(2 * Math.PI * i / n)
            window(i) = 0.5 - 0.5 * Math.Cos(2 * Math.PI * i / n)
        Next
        Dim power(n - 1) As Double
        Dim re(n - 1) As Double, im(n - 1) As Double
        For block = 0 To BlocksPerSweep - 1
            For i = 0 To n - 1
                Dim t = (block * n + i) / sampleRate
                Dim iq = Gaussian(random, noiseSigma)
                Dim sampleRe = iq.Item1 + 0.32 * noiseSigma * Math.Cos(2 * Math.PI * carrierHz * t) + burstAmplitude * Math.Cos(2 * Math.PI * burstHz * t)
                Dim sampleIm = iq.Item2 + 0.32 * noiseSigma * Math.Sin(2 * Math.PI * carrierHz * t) + burstAmplitude * Math.Sin(2 * Math.PI * burstHz * t)
                ' The dongle's 8-bit converter clips; (-1)^i shifts channel 0 to the band's lower edge.
                Dim sign = If(i Mod 2 = 0, 1.0, -1.0)
                re(i) = Math.Max(-127.5, Math.Min(127.5, sampleRe)) * window(i) * sign
                im(i) = Math.Max(-127.5, Math.Min(127.5, sampleIm)) * window(i) * sign
            Next
            For k = 0 To n - 1
                Dim sumRe = 0.0, sumIm = 0.0
                For i = 0 To n - 1
                    Dim index = (k * i) Mod n
                    sumRe += re(i) * cosTable(index) + im(i) * sinTable(index)
                    sumIm += im(i) * cosTable(index) - re(i) * sinTable(index)
                Next
                ' The Hann window's sum is n/2, so a carrier of amplitude A reads A.
                power(k) += (sumRe * sumRe + sumIm * sumIm) / (n / 2.0) ^ 2 / BlocksPerSweep
            Next
        Next
        If s.SpikeFilter Then
            Dim source = CType(power.Clone(), Double())
            For k = 1 To n - 2
                Dim neighbours = (source(k - 1) + source(k + 1)) / 2
                If source(k) > 2 * neighbours Then power(k) = neighbours
            Next
        End If
        Dim output(n - 1) As Integer
        For k = 0 To n - 1
            Dim level = If(s.PowerOutput, power(k), Math.Sqrt(power(k))) * s.PostFftGain
            output(k) = CInt(Math.Max(0, Math.Min(4095, level)))
        Next
        Return output
    End Function

    Private Function Gaussian(random As Random, sigma As Double) As Tuple(Of Double, Double)
        Dim radius = sigma * Math.Sqrt(-2 * Math.Log(1.0 - random.NextDouble()))
        Dim angle = 2 * Math.PI * random.NextDouble()
        Return Tuple.Create(radius * Math.Cos(angle), radius * Math.Sin(angle))
    End Function
End Module
