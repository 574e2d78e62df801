' Runs a TCP server that pushes observation metadata and spectrum sweeps to a limited number of
' connected clients in the framed protocol. StartAsync opens the listener and starts a background
' accept loop. Each accepted client is registered under the shared lock, sent the current metadata
' (or the two clearing commands), and then watched by a read loop that removes it when the
' connection ends. SetObservation stores the preamble, options and banners that SendMetadataAsync
' turns into text commands, and BroadcastSweep needs that preamble before it packs a sweep and
' queues it to a snapshot of the clients. Every write goes through SendPacketAsync, which
' serialises writes per client and drops the client on an I/O failure.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Server side of the legacy remote-spectrograph (RSS) streaming protocol.
''' Metadata commands are framed as 0xFE 0xFE 0xFC 0xFC ... 0xFF 0xFF, and sweeps
''' as 0xFE 0xFE 0xFD 0xFD with a four-byte 0xFF terminator.
''' </summary>
Public NotInheritable Class RssLegacyServer
    Implements IDisposable

    ''' <summary>
    ''' Raised from whichever thread or continuation is running, including the accept loop, monitor
    ''' loops and failed sends, so handlers must marshal to a UI thread themselves.
    ''' </summary>
    Public Event StatusChanged(message As String)

    Private NotInheritable Class ConnectedClient
        Public Property Id As Long
        Public Property Connection As TcpClient
        Public Property Endpoint As String
        ''' <summary>
        ''' Has a single permit, so only one write at a time reaches this client's stream and frames
        ''' from concurrent sends never interleave.
        ''' </summary>
        Public ReadOnly SendGate As New SemaphoreSlim(1, 1)
    End Class

    Private listener As TcpListener
    Private cancellation As CancellationTokenSource
    ''' <summary>
    ''' Keyed by the id from nextClientId. It is guarded by gate, and other code reads it only
    ''' through copies taken under that lock.
    ''' </summary>
    Private ReadOnly clients As New Dictionary(Of Long, ConnectedClient)
    Private ReadOnly gate As New Object
    Private nextClientId As Long
    ''' <summary>
    ''' Counts sweeps framed since the last SetObservation, whether or not any client was connected.
    ''' </summary>
    Private broadcastSweepCount As Long
    Private firstClientSweepLogged As Boolean
    Private missingMetadataReported As Boolean
    Private currentPreamble As RssPreamble
    Private currentOptions As SpectrographOptions
    Private currentBanner1 As String = ""
    Private currentBanner2 As String = ""
    ''' <summary>
    ''' Replaced by StartAsync with its clientLimit, clamped to at least 1.
    ''' </summary>
    Private maximumClients As Integer = 10

    Public ReadOnly Property IsListening As Boolean
        Get
            ' Becomes True in StartAsync and False as soon as StopAsync swaps the field out.
            Return listener IsNot Nothing
        End Get
    End Property

    Public Sub SetObservation(preamble As RssPreamble,
                              options As SpectrographOptions,
                              banner1 As String,
                              banner2 As String)
        currentPreamble = preamble
        currentOptions = options.Copy()
        currentBanner1 = If(banner1, "")
        currentBanner2 = If(banner2, "")
        ' Resetting these makes the first-sweep log and the missing-metadata warning fire once
        ' again for the new observation.
        broadcastSweepCount = 0
        firstClientSweepLogged = False
        missingMetadataReported = False
        For Each client In ClientSnapshot()
            ' Not awaited, so each client's metadata is queued concurrently. Any sweep broadcast
            ' meanwhile still waits on that client's SendGate rather than splicing into the
            ' metadata bytes.
            SendMetadataAsync(client)
        Next
    End Sub

    Public Sub ClearObservation()
        ' Only the preamble is cleared, which is enough for BroadcastSweep to drop later sweeps
        ' with one warning. Connected clients get the same two commands a new connection receives
        ' when no metadata exists.
        currentPreamble = Nothing
        missingMetadataReported = False
        For Each client In ClientSnapshot()
            SendCommandsAsync(client, New String() {"2032", "1002"})
        Next
    End Sub

    Public Sub BroadcastSweep(sweep As RssSweepEventArgs)
        ' Read once into a local so the rest of the method keeps using one preamble even if
        ' SetObservation or ClearObservation replaces the field midway.
        Dim preamble = currentPreamble
        If preamble Is Nothing Then
            If Not missingMetadataReported Then
                missingMetadataReported = True
                RaiseEvent StatusChanged("RSS server received a sweep before its metadata was initialized; sweep not sent.")
            End If
            Return
        End If

        If sweep Is Nothing OrElse sweep.ReceiverValues.Length <> preamble.ReceiverCount Then
            RaiseEvent StatusChanged("RSS server sweep receiver count does not match the published metadata; sweep not sent.")
            Return
        End If

        ' Two bytes per value for every channel of every receiver. For example, 1024 channels and
        ' 2 receivers give 4096 data bytes.
        Dim payload(preamble.ChannelCount * preamble.ReceiverCount * 2 - 1) As Byte
        Dim index = 0
        ' Channels are written from highest to lowest, and the receivers are interleaved within
        ' each channel. With 2 channels and 2 receivers the order is ch1 rx0, ch1 rx1, ch0 rx0,
        ' ch0 rx1.
        For channel = preamble.ChannelCount - 1 To 0 Step -1
            For receiver = 0 To preamble.ReceiverCount - 1
                ' The first pass over the highest channel checks every receiver, so a length
                ' mismatch returns before anything is queued.
                If sweep.ReceiverValues(receiver).Length <> preamble.ChannelCount Then
                    RaiseEvent StatusChanged("RSS server sweep channel count does not match the published metadata; sweep not sent.")
                    Return
                End If

                Dim value = sweep.ReceiverValues(receiver)(channel)
                ' Big-endian: high byte first. A value of 0x1234 becomes 0x12 then 0x34.
                payload(index) = CByte(value >> 8)
                payload(index + 1) = CByte(value And &HFF)
                index += 2
            Next
        Next

        Dim framed = SweepFrame(payload)
        broadcastSweepCount += 1
        ' Taking the snapshot after framing means a client that joins during packing still gets
        ' this sweep if it is registered by now.
        Dim targets = ClientSnapshot()
        For Each client In targets
            SendPacketAsync(client, framed)
        Next

        If targets.Length > 0 AndAlso Not firstClientSweepLogged Then
            firstClientSweepLogged = True
            ' Logs the first and last four bytes of the frame, so the FE FE FD FD header and FF FF
            ' FF FF ending can be checked by eye.
            Dim header = BitConverter.ToString(framed, 0, 4)
            Dim ending = BitConverter.ToString(framed, framed.Length - 4, 4)
            RaiseEvent StatusChanged($"RSS server queued first sweep: {payload.Length:N0} data bytes, header {header}, ending {ending}, {targets.Length:N0} client(s).")
        End If
    End Sub

    Private Function ClientSnapshot() As ConnectedClient()
        SyncLock gate
            ' Copied under the lock so sends can proceed without holding it, and so RemoveClient
            ' can change the dictionary while callers iterate.
            Return clients.Values.ToArray()
        End SyncLock
    End Function

    Private Sub RemoveClient(client As ConnectedClient)
        Dim removed As Boolean
        SyncLock gate
            ' Both a failed send and the monitor loop can call this for the same client. Only the
            ' call that actually removes the entry disposes the connection and reports it.
            removed = clients.Remove(client.Id)
        End SyncLock

        If removed Then
            Try
                client.Connection.Dispose()
            Catch
            End Try
            RaiseEvent StatusChanged($"RSS client disconnected: {client.Endpoint} (client {client.Id}).")
        End If
    End Sub

    Private Shared Function Frame(kindByte As Byte, payload As Byte()) As Byte()
        ' The array length is payload + 6: four header bytes, the payload and two FF bytes. A
        ' 3-byte payload yields 9 bytes.
        Dim output(payload.Length + 5) As Byte
        output(0) = &HFE
        output(1) = &HFE
        output(2) = kindByte
        output(3) = kindByte
        Buffer.BlockCopy(payload, 0, output, 4, payload.Length)
        output(output.Length - 2) = &HFF
        output(output.Length - 1) = &HFF
        Return output
    End Function

    Private Shared Function SweepFrame(payload As Byte()) As Byte()
        ' The array length is payload + 8 because sweeps end with four FF bytes instead of two. A
        ' 4096-byte payload yields 4104 bytes.
        Dim output(payload.Length + 7) As Byte
        output(0) = &HFE
        output(1) = &HFE
        output(2) = &HFD
        output(3) = &HFD
        Buffer.BlockCopy(payload, 0, output, 4, payload.Length)
        output(output.Length - 4) = &HFF
        output(output.Length - 3) = &HFF
        output(output.Length - 2) = &HFF
        output(output.Length - 1) = &HFF
        Return output
    End Function

    ''' <summary>
    ''' The first matching substring wins, case-insensitively, so order matters. A name containing
    ''' both "RX888" and "12" returns 7, and a name matching nothing, including an empty one,
    ''' returns 1.
    ''' </summary>
    Private Shared Function ReceiverCode(name As String) As Integer
        If name.IndexOf("RX888", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 7
        If name.IndexOf("SDR-14", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 2
        If name.IndexOf("12", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 6
        If name.IndexOf("Network", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 7
        If name.IndexOf("RTL Wide", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 9
        If name.IndexOf("SDRPlay", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 10
        Return 1
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        cancellation?.Cancel()
        listener?.Stop()
        For Each client In ClientSnapshot()
            client.Connection.Dispose()
        Next
    End Sub

    Public Async Function StartAsync(port As Integer, Optional clientLimit As Integer = 10) As Task
        ' Stopping first lets StartAsync be called again to change the port or limit without
        ' leaving the old listener running.
        Await StopAsync()
        maximumClients = Math.Max(1, clientLimit)
        cancellation = New CancellationTokenSource()
        listener = New TcpListener(IPAddress.Any, port)
        listener.Start()
        RaiseEvent StatusChanged($"RSS server listening on 0.0.0.0:{port}.")
        ' Not awaited, so StartAsync completes once the socket is listening and accepting
        ' continues in the background.
        AcceptLoopAsync(listener, cancellation.Token)
    End Function

    Public Async Function StopAsync() As Task
        ' The fields are cleared before cancelling so IsListening turns False at once, and a later
        ' StopAsync or Dispose finds nothing to stop twice.
        Dim activeCancellation = cancellation
        Dim activeListener = listener
        cancellation = Nothing
        listener = Nothing

        activeCancellation?.Cancel()
        ' Stopping the listener makes the pending AcceptTcpClientAsync throw. Because the token is
        ' already cancelled, the accept loop treats that throw as a normal shutdown.
        activeListener?.Stop()

        Dim activeClients As ConnectedClient()
        SyncLock gate
            activeClients = clients.Values.ToArray()
            clients.Clear()
        End SyncLock

        For Each client In activeClients
            Try
                client.Connection.Close()
                client.Connection.Dispose()
            Catch
            End Try
        Next

        ' Reports only when a listener was actually running, so the StopAsync call at the start of
        ' StartAsync stays silent the first time.
        If activeListener IsNot Nothing Then
            RaiseEvent StatusChanged("RSS server listener stopped.")
        End If
        activeCancellation?.Dispose()
        ' Nothing here is asynchronous. This only satisfies the Async signature.
        Await Task.CompletedTask
    End Function

    Private Async Sub AcceptLoopAsync(activeListener As TcpListener, token As CancellationToken)
        Try
            While Not token.IsCancellationRequested
                Dim candidate = Await activeListener.AcceptTcpClientAsync()
                candidate.NoDelay = True
                Dim endpointText = "unknown endpoint"
                ' A client that reset before it was accepted has no remote endpoint left to read.
                Try
                    endpointText = If(candidate.Client.RemoteEndPoint?.ToString(), endpointText)
                Catch ex As SocketException
                End Try
                Dim rejectClient As Boolean
                SyncLock gate
                    ' Counted under the lock but inserted in a separate block further down.
                    rejectClient = clients.Count >= maximumClients
                End SyncLock

                If rejectClient Then
                    RaiseEvent StatusChanged($"RSS client connection rejected from {endpointText}; maximum of {maximumClients:N0} clients reached.")
                    candidate.Close()
                    candidate.Dispose()
                    Continue While
                End If

                ' Interlocked.Increment makes ids start at 1 and keeps them unique for the life of
                ' this instance, across restarts.
                Dim client = New ConnectedClient With {
                    .Id = Interlocked.Increment(nextClientId),
                    .Connection = candidate,
                    .Endpoint = endpointText
                }

                SyncLock gate
                    clients(client.Id) = client
                End SyncLock

                RaiseEvent StatusChanged($"RSS client connection accepted from {endpointText} (client {client.Id}).")
                ' Awaited so the client's first bytes are metadata or the clearing commands before
                ' monitoring starts.
                If currentPreamble IsNot Nothing Then
                    Await SendMetadataAsync(client)
                Else
                    Await SendCommandsAsync(client, New String() {"2032", "1002"})
                End If
                ' Not awaited. One monitor loop runs per client, and the accept loop returns at
                ' once to accept the next connection.
                MonitorClientAsync(client, token)
            End While
        Catch ex As OperationCanceledException When token.IsCancellationRequested
        Catch ex As SocketException When token.IsCancellationRequested
        Catch ex As ObjectDisposedException When token.IsCancellationRequested
        Catch ex As Exception
            ' Any other exception ends the loop, so no further connections are accepted until
            ' StartAsync is called again.
            RaiseEvent StatusChanged("RSS server accept error: " & ex.Message)
        End Try
    End Sub

    ' Detects disconnects; any incoming data is read and ignored.
    Private Async Sub MonitorClientAsync(client As ConnectedClient, token As CancellationToken)
        Try
            Dim incoming(1023) As Byte
            Dim stream = client.Connection.GetStream()
            While Not token.IsCancellationRequested
                Dim count = Await stream.ReadAsync(incoming, 0, incoming.Length, token)
                ' A zero-byte read means the peer closed its side. Every way out of the loop
                ' reaches the Finally and removes the client.
                If count = 0 Then Exit While
            End While
        Catch ex As OperationCanceledException When token.IsCancellationRequested
        Catch ex As IOException
        Catch ex As SocketException
        ' A failed send may have disposed the connection before or during monitoring.
        Catch ex As ObjectDisposedException
        Finally
            RemoveClient(client)
        End Try
    End Sub

    Private Async Function SendMetadataAsync(client As ConnectedClient) As Task
        Dim preamble = currentPreamble
        Dim options = currentOptions
        If preamble Is Nothing OrElse options Is Nothing Then Return

        ' A preamble with exactly two receivers always sends code 5, whatever the receiver name.
        ' Otherwise the code comes from ReceiverCode.
        Dim receiverType = If(preamble.ReceiverCount = 2, 5, ReceiverCode(options.ReceiverName))
        Dim commands As String() = {
            "2005" & (preamble.LowFrequencyHz / 1000000.0).ToString("0.######", CultureInfo.InvariantCulture),
            "2006" & (preamble.HighFrequencyHz / 1000000.0).ToString("0.######", CultureInfo.InvariantCulture),
            "2007" & preamble.ChannelCount.ToString(CultureInfo.InvariantCulture),
            "1019" & receiverType.ToString(CultureInfo.InvariantCulture),
            "1010" & options.Observer,
            "1011" & options.ObservatoryName,
            "1012" & options.Location,
            "1013" & options.Latitude,
            "1014" & options.Longitude,
            "1015",
            "1022" & options.Antenna,
            "1024" & options.AntennaAzimuth.ToString("0.0", CultureInfo.InvariantCulture),
            "1025" & options.AntennaElevation.ToString("0.0", CultureInfo.InvariantCulture),
            "1026" & options.Polarization1,
            "1027" & options.Polarization2,
            "1017CaldaTra Spectrograph .NET",
            "1016" & receiverType.ToString(CultureInfo.InvariantCulture),
            "1018" & preamble.ChannelCount.ToString(CultureInfo.InvariantCulture),
            "2001" & currentBanner1,
            "2002" & currentBanner2,
            "2026" & preamble.MaximumValue.ToString(CultureInfo.InvariantCulture),
            "20410",
            "20420",
            "20431",
            "20441",
            "2031",
            "2010"
        }

        ' All commands are framed into one buffer and written in a single packet, so a sweep
        ' cannot land between two of them.
        Using stream As New MemoryStream()
            For Each command As String In commands
                ' Code page 28591 is a single-byte encoding, so each command character becomes
                ' exactly one byte inside the frame.
                Dim framed = Frame(&HFC, Encoding.GetEncoding(28591).GetBytes(command))
                stream.Write(framed, 0, framed.Length)
            Next
            Await SendPacketAsync(client, stream.ToArray())
        End Using
        RaiseEvent StatusChanged($"RSS metadata pushed to {client.Endpoint} (client {client.Id}).")
    End Function

    Private Async Function SendCommandAsync(client As ConnectedClient, command As String) As Task
        ' Frames one command on its own and sends it as a separate packet.
        Await SendPacketAsync(client, Frame(&HFC, Encoding.GetEncoding(28591).GetBytes(command)))
    End Function

    Private Async Function SendCommandsAsync(client As ConnectedClient, commands As IEnumerable(Of String)) As Task
        Using stream As New MemoryStream()
            For Each command As String In commands
                Dim framed = Frame(&HFC, Encoding.GetEncoding(28591).GetBytes(command))
                stream.Write(framed, 0, framed.Length)
            Next
            Await SendPacketAsync(client, stream.ToArray())
        End Using
    End Function

    Private Async Function SendPacketAsync(client As ConnectedClient, packet As Byte()) As Task
        Try
            ' Waiting inside the outer Try means a disposed or broken connection at any point ends
            ' in RemoveClient instead of an unobserved fault.
            Await client.SendGate.WaitAsync()
            Try
                Await client.Connection.GetStream().WriteAsync(packet, 0, packet.Length)
            Finally
                ' Released only after a successful wait, so the permit count never exceeds one.
                client.SendGate.Release()
            End Try
        Catch ex As Exception When TypeOf ex Is IOException OrElse
                                    TypeOf ex Is SocketException OrElse
                                    TypeOf ex Is ObjectDisposedException
            ' Any other exception type is not caught here and propagates to the caller's task.
            RemoveClient(client)
        End Try
    End Function
End Class
