' Runs a loopback TCP server that streams RX888 spectra to one RSS client at a time and answers
' its control commands. RunAsync accepts a client and awaits ServeClientAsync before accepting
' again, which sends the preamble and then starts two parallel flows on the same stream. In one
' flow, acquisition feeds LiveSpectrumAccumulator, which averages spectra into framed packets on a
' bounded queue that the send loop drains. In the other, ControlReceiveLoopAsync answers
' "RSSCTL/1|" lines. Every write goes through WriteCompleteAsync under one shared semaphore, so
' spectrum packets and control responses never interleave their bytes.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Local TCP server implementing the RX888toRSS protocol so an RSS client can
''' connect to 127.0.0.1:8888.
'''
''' Each connecting client receives the framed preamble, then a stream of packets
''' as the RX888 runs: every configured number of FFT buffers is averaged into
''' one spectrum and framed, giving an averaged (not merely decimated) stream.
''' It serves one RSS at a time.
''' </summary>
Friend NotInheritable Class RssTestServer

    Private Const Port As Integer = 8888
    Private Const ReceiverCount As Integer = 1

    ''' <summary>
    ''' The framed spectral preamble packet for this RX888 configuration — exactly
    ''' the text sent to each RSS as its spectral preamble.
    ''' </summary>
    Friend Shared ReadOnly Property Preamble As String
        Get
            ' The export plan is rebuilt on each read, so the text reflects the settings at the
            ' moment a client connects; the fields are pipe-terminated letter/value pairs.
            Dim plan = Rx888OperatingSettings.CreateExportPlan()
            Return $"F {plan.CenterFrequencyHz}|S {plan.SpanHz}|O 0|" &
                   $"C {plan.OutputChannelCount}|R {ReceiverCount}|A {Rx888OperatingSettings.MaximumOutputValue}|"
        End Get
    End Property

    ''' <summary>
    ''' One test spectral packet at the configured output bin count: power
    ''' descending across the full output range.
    ''' </summary>
    Friend Shared Function CreateRampPacket() As Byte()
        Dim plan = Rx888OperatingSettings.CreateExportPlan()
        Dim maximum As Integer = Rx888OperatingSettings.MaximumOutputValue
        ' The array upper bound is 2n+1, so the length is 2n+2: two big-endian bytes per channel
        ' plus a two-byte 0xFE terminator; for 4 channels that is 10 bytes.
        Dim packet(plan.OutputChannelCount * 2 + 1) As Byte
        For i As Integer = 0 To plan.OutputChannelCount - 1
            ' Linear ramp from maximum at channel 0 down to 0 at the last channel: with 5 channels
            ' and maximum 1000, i=0 gives 4*1000\4 = 1000 and i=4 gives 0. Math.Max keeps a
            ' single-channel plan from dividing by zero, and CLng keeps the product from
            ' overflowing.
            Dim value As UShort = CUShort(CLng(plan.OutputChannelCount - 1 - i) * maximum \ Math.Max(1, plan.OutputChannelCount - 1))
            packet(i * 2) = CByte(value >> 8)
            packet(i * 2 + 1) = CByte(value And &HFF)
        Next
        packet(packet.Length - 2) = &HFE
        packet(packet.Length - 1) = &HFE
        Return packet
    End Function

    ''' <summary>
    ''' Averages the raw RX888 spectra into the connector output range, maps them to
    ''' RSS magnitudes, and frames them.
    ''' </summary>
    Private NotInheritable Class LiveSpectrumAccumulator

        Private ReadOnly output As BlockingCollection(Of Byte())
        Private ReadOnly plan As Rx888OperatingSettings.ExportPlan
        Private ReadOnly preview As IProgress(Of SingleFft.SpectrumResult)
        ''' <summary>
        ''' Per-output-channel totals of linear (not dB) power since the last packet; cleared
        ''' whenever a packet is emitted.
        ''' </summary>
        Private ReadOnly sum As Double()
        ''' <summary>
        ''' Number of spectra added into sum since the last packet; it is also the divisor for the
        ''' average.
        ''' </summary>
        Private spectrumCount As Integer

        Friend Sub New(outputQueue As BlockingCollection(Of Byte()), exportPlan As Rx888OperatingSettings.ExportPlan,
                       spectrumPreview As IProgress(Of SingleFft.SpectrumResult))
            output = outputQueue
            plan = exportPlan
            preview = spectrumPreview
            sum = New Double(plan.OutputChannelCount - 1) {}
        End Sub

        ''' <summary>
        ''' Called from the acquisition task for each spectrum; the lock on sum serializes
        ''' additions, averaging and reset against one another.
        ''' </summary>
        Friend Sub Add(spectrum As SingleFft.SpectrumResult)
            SyncLock sum
                For channel As Integer = 0 To plan.OutputChannelCount - 1
                    ' When InvertInputSpectrum is set, channel k is filled from the input slice
                    ' mirrored from the top, so the band order is reversed before accumulation.
                    Dim outputIndex As Integer = If(plan.InvertInputSpectrum, plan.OutputChannelCount - 1 - channel, channel)
                    ' Each output channel covers a fractional span of
                    ' InputBinCount/OutputChannelCount input bins. With 10 input bins and 4
                    ' channels, index 1 spans 2.5 to 5.0, so source bins 2 to 4 are visited with
                    ' overlaps 0.5, 1 and 1.
                    Dim startBin As Double = outputIndex * CDbl(plan.InputBinCount) / plan.OutputChannelCount
                    Dim endBin As Double = (outputIndex + 1) * CDbl(plan.InputBinCount) / plan.OutputChannelCount
                    Dim firstSourceBin As Integer = CInt(Math.Floor(startBin))
                    Dim lastSourceBin As Integer = CInt(Math.Ceiling(endBin)) - 1
                    Dim weightedPower As Double = 0.0
                    For sourceBin As Integer = firstSourceBin To lastSourceBin
                        Dim overlap As Double = Math.Min(endBin, sourceBin + 1.0) - Math.Max(startBin, sourceBin)
                        ' dB is converted to linear power before weighting, so the average is a
                        ' true power mean; FirstBin offsets into the full FFT result.
                        If overlap > 0.0 Then weightedPower += overlap * 10.0 ^ (spectrum.PowerDb(plan.FirstBin + sourceBin) / 10.0)
                    Next
                    ' Dividing by the span width (2.5 in the example) turns the overlap-weighted
                    ' sum into a mean power per input bin.
                    sum(channel) += weightedPower / (endBin - startBin)
                Next

                spectrumCount += 1
                ' A packet is produced only once BuffersPerRssUpdate spectra have been summed;
                ' until then the call just accumulates.
                If spectrumCount < Rx888OperatingSettings.BuffersPerRssUpdate Then Return

                Dim packet(plan.OutputChannelCount * 2 + 1) As Byte
                Dim maximum As Integer = Rx888OperatingSettings.MaximumOutputValue
                Dim offset As Integer = Rx888OperatingSettings.OutputOffset
                Dim gain As Double = Rx888OperatingSettings.OutputGain
                For channel As Integer = 0 To plan.OutputChannelCount - 1
                    ' The channel order is mirrored again when writing, so packet byte position k
                    ' holds sum entry n-1-k.
                    Dim sourceChannel As Integer = plan.OutputChannelCount - 1 - channel
                    ' Averaging happens in linear power; the 1e-24 floor keeps Log10 finite when a
                    ' channel is empty or all zero, giving -240 dB.
                    Dim rawDecibels As Double = 10.0 * Math.Log10(Math.Max(sum(sourceChannel) / spectrumCount, 1.0E-24))
                    ' Maps -120 dB to 0 and 0 dB to maximum before the offset and gain apply; with
                    ' maximum 1000, offset 0 and gain 1, -60 dB gives 500.
                    Dim value As Integer = CInt(((rawDecibels + 120.0) * maximum / 120.0 + offset) * gain)
                    ' Results below 0 or above maximum are clamped; the floor value of -240 dB
                    ' ends up as 0.
                    Dim clipped As UShort = CUShort(Math.Max(0, Math.Min(maximum, value)))
                    packet(channel * 2) = CByte(clipped >> 8)
                    packet(channel * 2 + 1) = CByte(clipped And &HFF)
                Next
                packet(packet.Length - 2) = &HFE
                packet(packet.Length - 1) = &HFE
                ' Resetting here, inside the lock, starts the next averaging window cleanly.
                Array.Clear(sum, 0, sum.Length)
                spectrumCount = 0
                ' The queue is bounded to 4 packets, and TryAdd without a timeout returns false
                ' when the queue is full, so that packet is dropped rather than stalling
                ' acquisition.
                output.TryAdd(packet)
                ' Only the spectrum that completed the window is previewed, once per packet.
                preview?.Report(spectrum)
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' Listens on 127.0.0.1:8888 and serves a framed live RX888 spectral stream to
    ''' each accepted client until <paramref name="cancellationToken"/> is cancelled.
    ''' </summary>
    Friend Shared Async Function RunAsync(progress As IProgress(Of String),
        preview As IProgress(Of SingleFft.SpectrumResult),
        controlCommandHandler As Func(Of String, String),
        cancellationToken As Threading.CancellationToken) As Task

        Dim listener As New TcpListener(IPAddress.Loopback, Port)
        Dim plan = Rx888OperatingSettings.CreateExportPlan()
        listener.Start()
        ' Stopping the listener is what ends a pending accept when the token is cancelled.
        Dim stopOnCancel = cancellationToken.Register(Sub() listener.Stop())
        Try
            While Not cancellationToken.IsCancellationRequested
                progress?.Report($"Waiting for RSS on 127.0.0.1:{Port}...")
                Dim client As TcpClient
                Try
                    client = Await listener.AcceptTcpClientAsync()
                Catch ex As Exception When cancellationToken.IsCancellationRequested
                    Exit While
                End Try
                Using client
                    ' Awaiting here means a second RSS cannot be accepted until the current one is
                    ' finished.
                    Await ServeClientAsync(client, plan, progress, preview,
                                           controlCommandHandler,
                                           cancellationToken)
                End Using
            End While
        Finally
            stopOnCancel.Dispose()
            listener.Stop()
        End Try
    End Function

    ''' <summary>Sends the preamble, then keeps this RSS connection open for live acquisition and control traffic.</summary>
    Private Shared Async Function ServeClientAsync(client As TcpClient, exportPlan As Rx888OperatingSettings.ExportPlan,
                                                   progress As IProgress(Of String),
                                                   preview As IProgress(Of SingleFft.SpectrumResult),
                                                   controlCommandHandler As Func(Of String, String),
                                                   cancellationToken As Threading.CancellationToken) As Task
        ' Closing the client on cancellation unblocks any pending read or write on its stream.
        Using registration = cancellationToken.Register(Sub() client.Close())
            client.NoDelay = True
            Using stream = client.GetStream()
                ' One gate shared by the preamble, spectrum packets and control responses keeps
                ' their frames from interleaving on the stream.
                Using sendGate As New SemaphoreSlim(1, 1)
                    Await WriteCompleteAsync(stream, Encoding.ASCII.GetBytes(Preamble), sendGate, cancellationToken)
                    progress?.Report("RSS connected; starting live RX888 spectra...")
                    ' The linked source lets this connection stop acquisition and the control loop
                    ' on a disconnect without cancelling the outer server token.
                    Using controlCancellation = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                        Dim controlReceiver = ControlReceiveLoopAsync(stream, sendGate,
                                                                      controlCommandHandler,
                                                                      controlCancellation.Token)
                        Using buffers As New BlockingCollection(Of Byte())(4)
                            Dim accumulator As New LiveSpectrumAccumulator(buffers, exportPlan, preview)
                            Dim acquisition = Task.Run(Function() Rx888PipelineTest.RunLive(controlCancellation.Token,
                                                                                            AddressOf accumulator.Add))
                            Dim fatalError As Exception = Nothing
                            Try
                                Dim sent As Long = 0
                                Do Until controlCancellation.IsCancellationRequested OrElse acquisition.IsCompleted
                                    ' The 100 ms timeout keeps the loop checking for cancellation
                                    ' and for the end of acquisition, whose fault is rethrown when
                                    ' it is awaited below, instead of blocking indefinitely on an
                                    ' empty queue.
                                    Dim packet As Byte() = Await Task.Run(Function()
                                                                              Dim value() As Byte = Nothing
                                                                              If buffers.TryTake(value, 100) Then Return value
                                                                              Return Nothing
                                                                          End Function)
                                    If packet Is Nothing Then Continue Do
                                    Await WriteCompleteAsync(stream, packet, sendGate, controlCancellation.Token)
                                    sent += 1
                                    If sent Mod 10 = 0 Then
                                        progress?.Report($"RSS connected; live spectra sent: {sent:N0}")
                                    End If
                                Loop
                            Catch ex As Exception When cancellationToken.IsCancellationRequested
                            Catch ex As IOException
                                progress?.Report("RSS client disconnected; returning to listening mode...")
                            Catch ex As SocketException
                                progress?.Report("RSS client disconnected; returning to listening mode...")
                            Catch ex As Exception
                                ' Held back until acquisition and the control loop have been
                                ' stopped and awaited, then rethrown below, which ends RunAsync.
                                fatalError = ex
                            Finally
                                ' Cancelling here stops acquisition and the control reader on
                                ' every exit path, so both awaits below can complete.
                                controlCancellation.Cancel()
                            End Try
                            ' Not wrapped in a Try, so a fault from RunLive propagates out of this
                            ' method.
                            Await acquisition
                            Try
                                Await controlReceiver
                            Catch ex As OperationCanceledException
                            Catch ex As IOException
                            Catch ex As SocketException
                            End Try
                            If fatalError IsNot Nothing Then Throw fatalError
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    Private Shared Async Function WriteCompleteAsync(stream As NetworkStream, bytes As Byte(),
                                                     sendGate As SemaphoreSlim,
                                                     cancellationToken As Threading.CancellationToken) As Task
        ' Waiting honours the token, so a cancelled connection does not block on a sender that
        ' holds the gate.
        Await sendGate.WaitAsync(cancellationToken)
        Try
            Await stream.WriteAsync(bytes, 0, bytes.Length, cancellationToken)
            Await stream.FlushAsync(cancellationToken)
        Finally
            ' Released even when the write fails, so the other sender is not locked out.
            sendGate.Release()
        End Try
    End Function

    Private Shared Async Function ControlReceiveLoopAsync(stream As NetworkStream, sendGate As SemaphoreSlim,
                                                          handler As Func(Of String, String),
                                                          cancellationToken As Threading.CancellationToken) As Task
        Dim input As New StringBuilder()
        Dim data(511) As Byte
        Do Until cancellationToken.IsCancellationRequested
            ' A read of zero bytes means the peer closed its side, which ends the loop.
            Dim count As Integer = Await stream.ReadAsync(data, 0, data.Length, cancellationToken)
            If count <= 0 Then Exit Do
            input.Append(Encoding.ASCII.GetString(data, 0, count))
            Do
                Dim text As String = input.ToString()
                ' Lines end at LF; a trailing CR or surrounding spaces are trimmed, and lines
                ' without the prefix are consumed and ignored.
                Dim endOfLine As Integer = text.IndexOf(Chr(10))
                If endOfLine < 0 Then Exit Do
                Dim line As String = text.Substring(0, endOfLine).Trim(ChrW(13), ChrW(10), " "c)
                input.Remove(0, endOfLine + 1)
                If line.StartsWith("RSSCTL/1|", StringComparison.Ordinal) Then
                    ' Skips the 9-character "RSSCTL/1|" prefix; the first pipe-separated field of
                    ' the rest is echoed back as the identifier.
                    Dim command As String = line.Substring(9)
                    Dim response As String
                    Try
                        ' Without a handler, "7|SET|x" yields "7|ERROR|CONTROL_NOT_AVAILABLE".
                        response = If(handler Is Nothing,
                                      command.Split("|"c)(0) & "|ERROR|CONTROL_NOT_AVAILABLE",
                                      handler(command))
                    Catch ex As Exception
                        ' Pipes in the message become "/" and line breaks become spaces, so the
                        ' error text stays one field; a command with no pipe is answered with
                        ' identifier "0".
                        response = $"{If(command.Contains("|"), command.Substring(0, command.IndexOf("|"c)), "0")}|ERROR|{ex.Message.Replace("|", "/").Replace(vbCr, " ").Replace(vbLf, " ")}"
                    End Try
                    Await SendControlResponseAsync(stream, response, sendGate, cancellationToken)
                End If
                ' Checked only after a complete line has been taken out; if more than 8192
                ' characters are still buffered, they are discarded.
                If input.Length > 8192 Then input.Clear()
            Loop
        Loop
    End Function

    Private Shared Async Function SendControlResponseAsync(stream As NetworkStream,
                                                           response As String,
                                                           sendGate As SemaphoreSlim,
                                                           cancellationToken As Threading.CancellationToken) As Task
        Dim body As Byte() = Encoding.UTF8.GetBytes(response)
        ' The length must fit the two-byte field written below.
        If body.Length > UShort.MaxValue Then
            Throw New InvalidDataException("The RX888 control response is too long.")
        End If

        ' The length is body + 12: an 8-byte marker, a 2-byte big-endian body length, the body and
        ' two 0xFF terminator bytes. A 300-byte body gives length bytes 0x01 0x2C and a 312-byte
        ' packet.
        Dim packet(body.Length + 11) As Byte
        Dim marker As Byte() = {&HFE, &HFE, &HFA, &HFA, &H52, &H53, &H53, &H31}
        Array.Copy(marker, packet, marker.Length)
        packet(8) = CByte((body.Length >> 8) And &HFF)
        packet(9) = CByte(body.Length And &HFF)
        Array.Copy(body, 0, packet, 10, body.Length)
        packet(packet.Length - 2) = &HFF
        packet(packet.Length - 1) = &HFF
        Await WriteCompleteAsync(stream, packet, sendGate, cancellationToken)
    End Function

End Class
