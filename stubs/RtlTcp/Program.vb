' Stand-in for the rtl_tcp server (the host program of an RTL-SDR dongle), for running and
' testing RTLBridgeDotNet without a dongle. It serves one client at a time: sends the 12-byte
' "RTL0" header, streams unsigned 8-bit I/Q of a tone at a set offset from the tuned frequency
' at the set sample rate, and prints each 5-byte command it reads, following the sample rate.
' Usage: mono RtlTcp.exe [port=1234] [tone offset Hz=250000] [address=127.0.0.1]
Imports System.Net
Imports System.Net.Sockets

Module Program
    Private sampleRate As Integer = 2048000

    Sub Main(args As String())
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 1234)
        Dim toneHz = If(args.Length > 1, Double.Parse(args(1), Globalization.CultureInfo.InvariantCulture), 250000.0)
        Dim listener As New TcpListener(IPAddress.Parse(If(args.Length > 2, args(2), "127.0.0.1")), port)
        listener.Start()
        Console.WriteLine($"rtl_tcp stand-in listening on {listener.LocalEndpoint}, tone at +{toneHz} Hz")
        While True
            Using client = listener.AcceptTcpClient()
                Console.WriteLine($"client {client.Client.RemoteEndPoint} connected")
                Dim stream = client.GetStream()
                ' "RTL0", tuner type 5 (R820T) and 29 gain steps, each a big-endian UInt32.
                stream.Write({&H52, &H54, &H4C, &H30, 0, 0, 0, 5, 0, 0, 0, 29}, 0, 12)
                Dim reader = Task.Run(Sub() ReadCommands(stream))
                Try
                    SendSamples(stream, toneHz, reader)
                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is SocketException
                End Try
                Console.WriteLine("client disconnected")
            End Using
        End While
    End Sub

    Private Sub ReadCommands(stream As NetworkStream)
        Dim packet(4) As Byte
        Try
            While stream.Read(packet, 0, 1) = 1
                For i = 1 To 4
                    If stream.Read(packet, i, 1) = 0 Then Return
                Next
                Dim value = CUInt(packet(1)) << 24 Or CUInt(packet(2)) << 16 Or CUInt(packet(3)) << 8 Or packet(4)
                Dim name As String
                Select Case packet(0)
                    Case &H1 : name = "set frequency"
                    Case &H2 : name = "set sample rate" : sampleRate = CInt(value)
                    Case &H3 : name = "set gain mode"
                    Case &H4 : name = "set gain"
                    Case &H8 : name = "set AGC mode"
                    Case &HA : name = "set offset tuning"
                    Case Else : name = "command"
                End Select
                Console.WriteLine($"0x{packet(0):X2} {name} {value}")
            End While
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    ' Writes the samples due since the client connected, every 10 ms, until the reader ends.
    Private Sub SendSamples(stream As NetworkStream, toneHz As Double, reader As Task)
        Dim clock = Stopwatch.StartNew(), sent As Long, phase As Double, rate = sampleRate, rng As New Random()
        While Not reader.IsCompleted
            If rate <> sampleRate Then rate = sampleRate : sent = 0 : clock.Restart()
            Dim due = CInt(Math.Min(rate \ 10, clock.Elapsed.TotalSeconds * rate - sent))
            If due > 0 Then
                Dim buffer(due * 2 - 1) As Byte
                For n = 0 To due - 1
                    ' Amplitude 60 plus a little noise keeps the tone's bin below the bridge's 32767 cap.
                    buffer(n * 2) = CByte(127.5 + 60 * Math.Cos(phase) + rng.NextDouble() - 0.5)
                    buffer(n * 2 + 1) = CByte(127.5 + 60 * Math.Sin(phase) + rng.NextDouble() - 0.5)
                    phase = (phase + 2 * Math.PI * toneHz / rate) Mod (2 * Math.PI)
                Next
                stream.Write(buffer, 0, buffer.Length)
                sent += due
            End If
            Threading.Thread.Sleep(10)
        End While
    End Sub
End Module
