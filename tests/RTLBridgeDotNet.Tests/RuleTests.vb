Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class RuleTests

    ''' <summary>Unsigned 8-bit I/Q of a tone the given number of FFT bins above the centre.</summary>
    Private Shared Function Tone(bins As Integer, samples As Integer) As Byte()
        Dim bytes(samples * 2 - 1) As Byte
        For n = 0 To samples - 1
            ' The phase moves on by 2π × bins / 1024 per sample, so every 1024 samples hold
            ' exactly `bins` whole cycles and a 1024-point FFT puts the tone in a single bin; an
            ' amplitude of 60 around 127.5 keeps each byte within about 67 to 188.
            bytes(n * 2) = CByte(127.5 + 60 * Math.Cos(2 * Math.PI * bins * n / 1024))
            bytes(n * 2 + 1) = CByte(127.5 + 60 * Math.Sin(2 * Math.PI * bins * n / 1024))
        Next
        Return bytes
    End Function

    <Fact>
    Public Sub Processor_PutsAToneInItsBin_AndSpikeRemovalFlattensIt()
        Dim processor As New SpectrumProcessor(New BridgeSettings With {.FftSize = 1024, .SampleRate = 2048000, .Averages = 1, .DataScale = 1})
        ' 1024 samples make exactly one FFT at size 1024 with averages 1, so Single finds one
        ' line.
        Dim line = processor.AddSamples(Tone(125, 1024)).Single()
        Assert.Equal(512 + 125, Array.IndexOf(line, line.Max()))
        processor.UpdateProcessing(New BridgeSettings With {.Averages = 1, .RemoveSpikes = True, .SpikeMultiple = 3, .DataScale = 1})
        Dim flat = processor.AddSamples(Tone(125, 1024)).Single()
        ' Bins above three times the previous line's mean take that mean.
        Assert.InRange(flat(637), line.Average(Function(v) v) - 1, line.Average(Function(v) v) + 1)
        Assert.True(flat.Max() <= 3 * line.Average(Function(v) v))
    End Sub

    <Fact>
    Public Sub Processor_AveragesSweeps_DroppingThePartialSumWhenTheCountChanges()
        Dim processor As New SpectrumProcessor(New BridgeSettings With {.FftSize = 1024, .SampleRate = 2048000, .Averages = 3, .DataScale = 1})
        ' With three sweeps to an average, 2048 samples give two sweeps and no line yet.
        Assert.Empty(processor.AddSamples(Tone(125, 2048)))
        processor.UpdateProcessing(New BridgeSettings With {.Averages = 2, .DataScale = 1})
        ' The count change threw away the two held sweeps, so this one sweep alone does not
        ' complete a pair.
        Assert.Empty(processor.AddSamples(Tone(125, 1024)))
        Assert.Single(processor.AddSamples(Tone(125, 1024)))
        ' A count below 1 counts as 1: each sweep is a line.
        processor.UpdateProcessing(New BridgeSettings With {.Averages = 0, .DataScale = 1})
        Assert.Equal(2, processor.AddSamples(Tone(125, 2048)).Count)
    End Sub

    <Fact>
    Public Sub Service_AnFftChangeKeepsTheIQPairingOfAnOddByteHeldBack()
        ' An rtl_tcp server of the test's own, so the test decides where each piece of the stream ends.
        Dim rtlServer As New TcpListener(IPAddress.Loopback, 0)
        rtlServer.Start()
        Dim settings As New BridgeSettings With {.RtlHost = "127.0.0.1", .RtlPort = CType(rtlServer.LocalEndpoint, IPEndPoint).Port, .RssPort = Harness.FreePort(),
            .CenterFrequencyHz = 100000000, .SampleRate = 2048000, .FftSize = 1024, .Averages = 1, .DataScale = 1}
        Dim lines As Integer, clients As Integer, preamble As String = Nothing
        Using service As New RtlBridgeService(settings)
            ' Interlocked is used because the event may be raised on another thread while WaitFor
            ' reads the count on this one.
            AddHandler service.SpectrumReady, Sub(values, lowHz, highHz) Interlocked.Increment(lines)
            AddHandler service.ClientCountChanged, Sub(count) clients = count
            Dim started = service.StartAsync()
            Using rtl = rtlServer.AcceptTcpClient()
                started.Wait()
                ' 4096 samples make 8192 bytes.
                Dim stream = rtl.GetStream(), iq = Tone(125, 4096)
                ' Twelve header bytes go out first, as an rtl_tcp server sends them on connecting,
                ' ahead of any I/Q bytes.
                stream.Write({&H52, &H54, &H4C, &H30, 0, 0, 0, 5, 0, 0, 0, 29}, 0, 12)
                ' One 1024-sample chunk, then the I byte of the next sample, held back by the processor.
                stream.Write(iq, 0, 2049)
                Harness.WaitFor(Function() lines = 1)
                service.ApplyReceiverSettings(New BridgeSettings With {.CenterFrequencyHz = 100000000, .SampleRate = 2048000, .FftSize = 2048, .Averages = 1, .DataScale = 1})
                Using client = Harness.ConnectRss(settings.RssPort, preamble)
                    Harness.WaitFor(Function() clients = 1)
                    stream.Write(iq, 2049, iq.Length - 2049)
                    Dim sweep = Harness.ReadSweep(client, 2048)
                    ' 125 channels of 2 kHz are 250 of 1 kHz; I and Q traded places would put it at 1024 - 250.
                    Assert.Equal(1024 + 250, Array.IndexOf(sweep, sweep.Max()))
                End Using
            End Using
        End Using
        rtlServer.Stop()
    End Sub

    <Fact>
    Public Sub SkyPipe_MatchesFourLettersOfACommandSplitOverReads_AndReportsABusyPort()
        Dim port = Harness.FreePort()
        Using server As New SkyPipeServer(), other As New SkyPipeServer(), client As New TcpClient()
            server.Start("127.0.0.1", port)
            client.Connect("127.0.0.1", port)
            client.ReceiveTimeout = 10000
            ' Only two bytes are written here, and the sleep lets them arrive apart from the rest,
            ' so "getc" has to be matched across two reads.
            client.GetStream().Write(Encoding.ASCII.GetBytes("ge"), 0, 2)
            Thread.Sleep(100)
            ' The lowercase "ge" and "tc" are answered as GETC, and " now" after the four letters
            ' does not stop the match.
            Harness.Send(client, "tc now")
            Assert.Equal("^^20131", Harness.ReadMessage(client))
            ' A second server on the busy port throws and then reports that it is not listening.
            Assert.Throws(Of InvalidOperationException)(Sub() other.Start("127.0.0.1", port))
            Assert.False(other.IsListening)
        End Using
    End Sub

End Class
