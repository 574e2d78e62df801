' Bridges an RTL-TCP receiver to RSS spectrum listeners over TCP. StartAsync connects to the
' receiver and sends the tuning commands. It then starts ReceiveLoop, which checks the 12-byte
' header and feeds raw sample chunks to a SpectrumProcessor, and AcceptLoop, which greets each new
' listener with a text preamble before listing it. Each finished spectrum line is timed and raised
' as SpectrumReady, then sent to the listed clients, and clients whose write fails are dropped.
' bridgeSettings is shared with the processor and doubles as the lock that keeps processor swaps
' apart from sample processing; clients has its own lock, and StopAsync cancels, closes sockets
' and awaits the started tasks.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Friend Class RtlBridgeService
    Implements IDisposable

    Public Event SpectrumReady(values As UShort(), lowHz As Double, highHz As Double)
    Public Event StatusChanged(message As String)
    Public Event ClientCountChanged(count As Integer)
    Public Event OutputPeriodChanged(periodSeconds As Double)

    Private bridgeSettings As BridgeSettings
    Private processor As SpectrumProcessor
    Private rtl As TcpClient
    Private listener As TcpListener
    Private cancel As CancellationTokenSource
    Private clients As New List(Of TcpClient)
    ''' <summary>
    ''' Background tasks from StartAsync and from receiver command resends; StopAsync awaits all of
    ''' them.
    ''' </summary>
    Private tasks As New List(Of Task)
    ''' <summary>
    ''' Holds at most the 32 latest gaps between output lines, in seconds, for the rolling average
    ''' in MeasureOutputPeriod.
    ''' </summary>
    Private ReadOnly outputIntervals As New Queue(Of Double)
    ''' <summary>
    ''' Stopwatch ticks of the previous output line; zero means none yet, so the first line only
    ''' records its time.
    ''' </summary>
    Private lastOutputTimestamp As Long
    Public Sub New(settings As BridgeSettings)
        bridgeSettings = settings
        processor = New SpectrumProcessor(bridgeSettings)
    End Sub
    Public Sub ApplyReceiverSettings(settings As BridgeSettings)
        ' Changes are found by comparing against the current settings before any field is
        ' overwritten below.
        Dim fftChanged = bridgeSettings.FftSize <> settings.FftSize
        Dim frequencyReceiverChanged = bridgeSettings.CenterFrequencyHz <> settings.CenterFrequencyHz OrElse bridgeSettings.OffsetHz <> settings.OffsetHz OrElse bridgeSettings.SampleRate <> settings.SampleRate OrElse
                                       bridgeSettings.GainTenthsDb <> settings.GainTenthsDb OrElse bridgeSettings.TunerAgc <> settings.TunerAgc OrElse bridgeSettings.RtlAgc <> settings.RtlAgc
        bridgeSettings.CenterFrequencyHz = settings.CenterFrequencyHz
        bridgeSettings.OffsetHz = settings.OffsetHz
        bridgeSettings.SampleRate = settings.SampleRate
        bridgeSettings.GainTenthsDb = settings.GainTenthsDb
        bridgeSettings.TunerAgc = settings.TunerAgc
        bridgeSettings.RtlAgc = settings.RtlAgc
        ' A new FFT size rebuilds the processor and drops all listeners, because their preamble
        ' announced the old channel count. The processing fields are copied into bridgeSettings only on this
        ' path.
        If fftChanged Then
            ' The running processor reads bridgeSettings.FftSize, so the swap waits for its current chunk.
            SyncLock bridgeSettings
                bridgeSettings.FftSize = settings.FftSize
                bridgeSettings.Averages = settings.Averages
                bridgeSettings.RemoveSpikes = settings.RemoveSpikes
                bridgeSettings.DcBlocker = settings.DcBlocker
                bridgeSettings.SpikeMultiple = settings.SpikeMultiple
                bridgeSettings.DataScale = settings.DataScale
                processor = New SpectrumProcessor(bridgeSettings, processor)
            End SyncLock
            DisconnectRssClients()
            RaiseEvent StatusChanged($"FFT changed to {bridgeSettings.FftSize} channels; RSS clients must reconnect for the new channel count.")
        Else
            processor.UpdateProcessing(settings)
        End If
        ' All six commands are resent only when a tuning or gain value changed and the receiver is
        ' connected; the task is kept so StopAsync awaits it.
        If frequencyReceiverChanged AndAlso rtl IsNot Nothing AndAlso rtl.Connected Then tasks.Add(SendReceiverCommands())
    End Sub

    Public Sub ApplyProcessingSettings(settings As BridgeSettings)
        processor.UpdateProcessing(settings)
    End Sub


    ''' <summary>
    ''' Closes every listener under the clients lock and empties the list, then reports zero
    ''' clients.
    ''' </summary>
    Private Sub DisconnectRssClients()
        SyncLock clients
            For Each client In clients
                client.Dispose()
            Next
            clients.Clear()
        End SyncLock
        RaiseEvent ClientCountChanged(0)
    End Sub

    Private Sub MeasureOutputPeriod()
        Dim timestamp = Stopwatch.GetTimestamp()
        If lastOutputTimestamp <> 0 Then
            ' Example: a gap of Stopwatch.Frequency / 10 ticks gives 0.1 s; with stored gaps 0.1
            ' and 0.2 the event reports 0.15.
            Dim periodSeconds = CDbl(timestamp - lastOutputTimestamp) / Stopwatch.Frequency
            If periodSeconds > 0 Then
                outputIntervals.Enqueue(periodSeconds)
                While outputIntervals.Count > 32
                    outputIntervals.Dequeue()
                End While
                RaiseEvent OutputPeriodChanged(outputIntervals.Average())
            End If
        End If
        lastOutputTimestamp = timestamp
    End Sub

    ''' <summary>
    ''' Cancels the loops and closes sockets without awaiting the tasks, unlike StopAsync.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        cancel?.Cancel()
        listener?.Stop()
        rtl?.Dispose()
        For Each item In clients
            item.Dispose()
        Next
    End Sub

    Public Async Function StartAsync() As Task
        rtl = New TcpClient With {.NoDelay = True}
        cancel = New CancellationTokenSource()
        ' A SocketException during connect is reported and rethrown, and in that case the RSS
        ' listener is never started.
        Try
            Await rtl.ConnectAsync(bridgeSettings.RtlHost, bridgeSettings.RtlPort)
            ' Tuning goes out right after connect, while ReceiveLoop is still waiting for the
            ' header.
            tasks.Add(SendReceiverCommands())
            tasks.Add(ReceiveLoop(cancel.Token))
            listener = New TcpListener(IPAddress.Any, bridgeSettings.RssPort)
            listener.Start()
            tasks.Add(AcceptLoop(cancel.Token))
            RaiseEvent StatusChanged($"Connected to RTL-TCP at {bridgeSettings.RtlHost}:{bridgeSettings.RtlPort}; RSS output is listening on port {bridgeSettings.RssPort}.")
        Catch ex As SocketException
            RaiseEvent StatusChanged("Connection failed: " + ex.Message)
            Throw
        End Try
    End Function

    Private Async Function SendReceiverCommands() As Task
        ' Each command is one id byte followed by the value as a big-endian 32-bit integer.
        Dim receiverStream As NetworkStream = rtl.GetStream()
        Await Command(receiverStream, &H2, bridgeSettings.SampleRate)
        Await Command(receiverStream, &HA, 1)
        Await Command(receiverStream, &H1, bridgeSettings.CenterFrequencyHz)
        Await Command(receiverStream, &H3, If(bridgeSettings.TunerAgc, 0, 1))
        ' Negative gain is clamped to zero because Command takes an unsigned value.
        Await Command(receiverStream, &H4, Math.Max(0, bridgeSettings.GainTenthsDb))
        Await Command(receiverStream, &H8, If(bridgeSettings.RtlAgc, 1, 0))
    End Function


    Private Shared Async Function Command(stream As NetworkStream, id As Byte, value As UInt32) As Task
        ' Example: id 2 with 2048000 (0x001F4000) gives the bytes 02 00 1F 40 00.
        Dim packet As Byte() = {id, CByte((value >> 24) And &HFF), CByte((value >> 16) And &HFF), CByte((value >> 8) And &HFF), CByte(value And &HFF)}
        Await stream.WriteAsync(packet, 0, packet.Length)
    End Function

    Private Async Function ReceiveLoop(token As CancellationToken) As Task
        Try
            Dim stream As NetworkStream = rtl.GetStream()
            Dim header(11) As Byte
            Await ReadExact(stream, header, token)
            ' The first 12 bytes must begin with RTL0, otherwise the loop ends with an error
            ' status.
            If Encoding.ASCII.GetString(header, 0, 4) <> "RTL0" Then Throw New System.IO.InvalidDataException("The RTL-TCP dongle header was not received.")
            Dim buf(65535) As Byte, count As Integer
            While Not token.IsCancellationRequested
                count = Await stream.ReadAsync(buf, 0, buf.Length, token)
                ' Zero bytes read means the receiver closed the stream, which ends the loop
                ' without a status message.
                If count = 0 Then Exit While
                Dim lines As List(Of UShort())
                ' The lock is held only while one chunk is processed, so ApplyReceiverSettings can
                ' swap the processor between chunks but never during one.
                SyncLock bridgeSettings
                    lines = processor.AddSamples(buf, count)
                End SyncLock
                For Each item In lines
                    MeasureOutputPeriod()
                    RaiseEvent SpectrumReady(item, processor.LowFrequencyHz, processor.HighFrequencyHz)
                    ' Awaited for each line, so a slow listener delays the read of the next chunk.
                    Await Broadcast(item, token)
                Next
            End While
        Catch ex As OperationCanceledException
        Catch ex As Exception
            RaiseEvent StatusChanged("RTL receive error: " + ex.Message)
        End Try
    End Function

    Private Async Function AcceptLoop(token As CancellationToken) As Task
        Try
            Dim client As TcpClient
            While Not token.IsCancellationRequested
                ' AcceptTcpClientAsync takes no token; StopAsync ends the wait by stopping the
                ' listener, and the resulting error is not reported once cancellation was
                ' requested.
                client = Await listener.AcceptTcpClientAsync()
                ' Listed only after its preamble, so no sweep can reach it first.
                Try
                    Await SendPreamble(client.GetStream(), token)
                Catch ex As System.IO.IOException
                    ' A listener that dropped before its preamble is let go; the loop serves the next.
                    client.Dispose()
                    Continue While
                End Try
                SyncLock clients
                    clients.Add(client)
                End SyncLock
                RaiseEvent ClientCountChanged(clients.Count)
            End While
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not token.IsCancellationRequested Then RaiseEvent StatusChanged("RSS listener error: " + ex.Message)
        End Try
    End Function

    Private Async Function SendPreamble(stream As NetworkStream, token As CancellationToken) As Task
        ' Example: centre 100000000, rate 2048000, offset 0 and FFT 1024 give F 100000000|S
        ' 2048000|O 0|C 1024|.
        Dim text = $"F {bridgeSettings.CenterFrequencyHz}|S {bridgeSettings.SampleRate}|O {bridgeSettings.OffsetHz}|C {bridgeSettings.FftSize}|"
        Dim bytes = Encoding.ASCII.GetBytes(text)
        Await stream.WriteAsync(bytes, 0, bytes.Length, token)
    End Function

    Private Async Function Broadcast(values As UShort(), token As CancellationToken) As Task
        ' A line finished before an FFT change would reach clients whose preamble announced the
        ' new count.
        If values.Length <> bridgeSettings.FftSize Then Return
        ' Two bytes per channel plus a two-byte FE FE end marker; since VB gives the upper bound,
        ' the array is values.Length * 2 + 2 long.
        Dim payload(values.Length * 2 + 1) As Byte
        For i = 0 To values.Length - 1
            ' Channels go out in reverse order, high byte first; example: values 1, 2, 3, 258
            ' produce 01 02 00 03 00 02 00 01 FE FE.
            Dim value = values(values.Length - 1 - i)
            payload(i * 2) = value >> 8
            payload(i * 2 + 1) = value And &HFF
        Next
        payload(payload.Length - 2) = &HFE
        payload(payload.Length - 1) = &HFE
        Dim failed As New List(Of TcpClient)
        ' Writes use a copy of the list so the lock is not held across awaits; clients that fail a
        ' write are collected and removed after the loop.
        Dim snapshot As TcpClient()
        SyncLock clients
            snapshot = clients.ToArray()
        End SyncLock
        For Each client In snapshot
            Try
                Await client.GetStream().WriteAsync(payload, 0, payload.Length, token)
            Catch
                failed.Add(client)
            End Try
        Next
        If failed.Count > 0 Then
            SyncLock clients
                For Each item In failed
                    clients.Remove(item)
                    item.Dispose()
                Next
            End SyncLock
            RaiseEvent ClientCountChanged(clients.Count)
        End If
    End Function

    ''' <summary>
    ''' Loops until the buffer is full, because one ReadAsync may return fewer bytes; end of stream
    ''' before that throws EndOfStreamException.
    ''' </summary>
    Private Shared Async Function ReadExact(stream As System.IO.Stream, buffer As Byte(), token As CancellationToken) As Task
        Dim pos As Integer, count As Integer
        While pos < buffer.Length
            count = Await stream.ReadAsync(buffer, pos, buffer.Length - pos, token)
            If count = 0 Then Throw New System.IO.EndOfStreamException()
            pos += count
        End While
    End Function

    Public Async Function StopAsync() As Task
        ' Does nothing unless started; setting cancel to Nothing at the end makes a second call do
        ' nothing.
        If cancel IsNot Nothing Then
            cancel.Cancel()
            listener?.Stop()
            rtl?.Dispose()
            SyncLock clients
                For Each item In clients
                    item.Dispose()
                Next
                clients.Clear()
            End SyncLock
            Try
                ' Errors from the awaited tasks are discarded so shutdown always ends with the
                ' Disconnected status.
                Await Task.WhenAll(tasks.ToArray())
            Catch
            End Try
            cancel.Dispose()
            cancel = Nothing
            RaiseEvent StatusChanged("Disconnected.")
        End If
    End Function

End Class
