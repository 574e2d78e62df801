#Disable Warning BC42025 ' Access of shared member, constant member, enum member or nested type through an instance. Qualify it with the name of the containing type (or namespace) instead.

Imports System.Buffers.Binary
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Client for one RSS spectrum connection at a time. It reads an ASCII preamble, then a stream of
''' fixed-size binary sweeps that can be interleaved with length-prefixed RSSCTL control replies.
''' Events are raised from the background receive task, not from the caller's thread.
''' </summary>
Public NotInheritable Class RssTcpClient
    Implements IDisposable

    ''' <summary>
    ''' Carries the two bytes read ahead after the preamble, so the main loop can use them as the
    ''' start of the first frame.
    ''' </summary>
    Private NotInheritable Class PreambleReadResult
        Public Property Preamble As RssPreamble
        Public Property FirstSweepBytes As Byte() = Array.Empty(Of Byte)()
    End Class

    Private client As TcpClient
    Private cancellation As CancellationTokenSource
    Private receiveTask As Task
    Private activeStream As NetworkStream
    Private ReadOnly controlSendGate As New SemaphoreSlim(1, 1)
    Private ReadOnly pendingControl As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of String))()
    Private controlRequestId As Integer
    Private controlNegotiated As Boolean

    ' A control reply starts with this magic instead of sweep data.  It
    ' starts with 254 254 (the data sweep terminator), so all eight bytes
    ' are read ahead and compared before the bytes are treated as a sweep.
    ' This keeps a control reply out of the sweep data.
    Private Shared ReadOnly ControlMagic As Byte() = {254, 254, 250, 250, 82, 83, 83, 49}

    ''' <summary>
    ''' Raised with the parsed ASCII preamble.
    ''' </summary>
    Public Event PreambleReceived(preamble As RssPreamble)

    ''' <summary>
    ''' Raised once per received and decoded binary sweep.
    ''' </summary>
    Public Event SweepReceived(sender As Object, e As RssSweepEventArgs)

    ''' <summary>
    ''' Raised for connection progress and other short status messages.
    ''' </summary>
    Public Event StatusChanged(message As String)

    ''' <summary>
    ''' Raised after the server closes the connection or the socket fails.
    ''' </summary>
    Public Event ConnectionClosed()

    ''' <summary>
    ''' Raised when SDRPlay2RSS sends an out-of-band control reply.
    ''' RSSCTL replies do not change the preamble or binary sweep framing.
    ''' </summary>
    Public Event ControlResponseReceived(response As String)

    ''' <summary>
    ''' True only after a successful HELLO. It is reset whenever the connection ends.
    ''' </summary>
    Public ReadOnly Property SupportsControl As Boolean
        Get
            Return controlNegotiated
        End Get
    End Property

    Private Sub CancelPendingControlRequests()
        For Each pair In pendingControl
            Dim pendingRequest As TaskCompletionSource(Of String) = Nothing
            ' TryRemove decides whether this path or the reply path completes each request, so no
            ' request is completed twice.
            If pendingControl.TryRemove(pair.Key, pendingRequest) Then
                pendingRequest.TrySetCanceled()
            End If
        Next
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return client IsNot Nothing AndAlso client.Connected
        End Get
    End Property

    ''' <summary>
    ''' Connects to SDRPlay2RSS and starts a background receiver task that
    ''' parses the preamble. Events are raised asynchronously from that task.
    ''' </summary>
    Public Async Function ConnectAsync(host As String,
                                       port As Integer,
                                       Optional preambleFieldCount As Integer = 6) As Task
        If IsConnected Then
            Throw New InvalidOperationException("The RSS client is already connected.")
        End If

        ' The receive loop's Finally never disposes the token source, so one left from a
        ' connection the server closed is disposed here.
        cancellation?.Dispose()
        cancellation = New CancellationTokenSource()

        client = New TcpClient() With {
            .NoDelay = True
        }

        RaiseEvent StatusChanged($"Connecting to {host}:{port}…")

        Try
            Await client.ConnectAsync(host, port)
            RaiseEvent StatusChanged($"Connected to {host}:{port}; waiting for preamble…")
            ' The receive loop is not awaited. It handles its own errors and reports them through
            ' StatusChanged and ConnectionClosed.
            receiveTask = ReceiveLoopAsync(client, cancellation.Token, preambleFieldCount)
        Catch
            ' Resetting the fields lets IsConnected report False, so another ConnectAsync can be
            ' tried.
            client.Dispose()
            client = Nothing
            cancellation.Dispose()
            cancellation = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Cancels the receiver and closes the TCP connection.
    ''' </summary>
    Public Async Function DisconnectAsync() As Task
        If cancellation Is Nothing Then
            Return
        End If

        cancellation.Cancel()
        ' Closing the socket as well as cancelling ends any read in progress. The exceptions this
        ' causes in the loop are swallowed below.
        client?.Close()

        If receiveTask IsNot Nothing Then
            Try
                Await receiveTask
            Catch ex As OperationCanceledException
            Catch ex As System.IO.IOException
            Catch ex As SocketException
            End Try
        End If

        client?.Dispose()
        client = Nothing
        cancellation.Dispose()
        cancellation = Nothing
        receiveTask = Nothing
        activeStream = Nothing
        controlNegotiated = False
        CancelPendingControlRequests()
        RaiseEvent StatusChanged("RSS client disconnected.")
    End Function

    ''' <summary>
    ''' Sends the RSSCTL HELLO command and reports whether control is enabled.
    ''' </summary>
    Public Async Function NegotiateControlAsync(Optional timeoutMilliseconds As Integer = 1500) As Task(Of Boolean)
        Try
            Dim response As String = Await SendControlCommandAsync("HELLO", timeoutMilliseconds)
            ' Both markers are required. A timeout counts as "no control", but other exceptions
            ' reach the caller.
            controlNegotiated = response.Contains("|OK|") AndAlso response.Contains("CONTROL=1")
        Catch ex As TimeoutException
            controlNegotiated = False
        End Try
        Return controlNegotiated
    End Function

    ''' <summary>
    ''' Sends a complete out-of-band command and waits for the correlated reply.
    ''' The command is sent on the same socket but does not become part of sweeps.
    ''' </summary>
    Public Async Function SendControlCommandAsync(command As String,
                                                  Optional timeoutMilliseconds As Integer = 3000) As Task(Of String)
        Dim stream As NetworkStream = activeStream
        If stream Is Nothing OrElse Not IsConnected Then
            Throw New InvalidOperationException("The RSS receiver is not connected.")
        End If

        Dim requestId As Integer = Interlocked.Increment(controlRequestId)
        ' Runs the caller's continuation elsewhere, so completing the request from the receive
        ' loop does not stall sweep reading.
        Dim pendingRequest As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
        If Not pendingControl.TryAdd(requestId, pendingRequest) Then
            Throw New InvalidOperationException("Could not reserve a control request number.")
        End If

        ' Frame sent is "RSSCTL/1|<id>|<command>" plus LF. The reply is matched on the leading id.
        Dim payload As Byte() = Encoding.ASCII.GetBytes($"RSSCTL/1|{requestId}|{command}" & vbLf)

        Try
            ' Multiple callers may share one socket.  Serialize only the
            ' frame write/flush, not the time spent waiting for the server's
            ' control reply.
            Await controlSendGate.WaitAsync()
            Try
                Await stream.WriteAsync(payload, 0, payload.Length)
                Await stream.FlushAsync()
            Finally
                controlSendGate.Release()
            End Try

            ' After a timeout, the Finally removes the entry. A late reply then still raises
            ' ControlResponseReceived but completes nothing.
            Dim timeoutTask As Task = Task.Delay(timeoutMilliseconds)
            Dim completed As Task = Await Task.WhenAny(pendingRequest.Task, timeoutTask)
            If completed IsNot pendingRequest.Task Then
                Throw New TimeoutException("SDRPlay2RSS did not answer the control command.")
            End If

            ' If the connection ended meanwhile, the request was cancelled and this throws an
            ' OperationCanceledException.
            Return Await pendingRequest.Task
        Finally
            Dim ignored As TaskCompletionSource(Of String) = Nothing
            ' Runs on every path, including a failed write, so pendingControl never keeps stale
            ' ids.
            pendingControl.TryRemove(requestId, ignored)
        End Try
    End Function

    ''' <summary>
    ''' Main socket loop.  Reads the preamble, then reads sweeps and
    ''' out-of-band control replies until the connection ends or the
    ''' receiver is cancelled.
    ''' </summary>
    Private Async Function ReceiveLoopAsync(connectedClient As TcpClient,
                                            token As CancellationToken,
                                            preambleFieldCount As Integer) As Task
        Try
            Using stream As NetworkStream = connectedClient.GetStream()
                Dim preambleResult As PreambleReadResult =
                    Await ReadPreambleAsync(stream, token)
                Dim preamble As RssPreamble = preambleResult.Preamble
                ' Set only after the preamble is parsed. Until then SendControlCommandAsync
                ' refuses to send.
                activeStream = stream
                RaiseEvent PreambleReceived(preamble)
                RaiseEvent StatusChanged(
                    $"RSS stream: {preamble.ChannelCount:N0} channels, {preamble.ReceiverCount} receiver(s), " &
                    $"{preamble.LowFrequencyHz / 1000000:F3}–{preamble.HighFrequencyHz / 1000000:F3} MHz.")

                ' One sweep is 2 bytes per channel per receiver plus the FE FE marker. For
                ' example, 1000 channels and 2 receivers give 1000*2*2+2 = 4002 bytes. Long
                ' arithmetic keeps the product from overflowing before the compare.
                Dim packetBytes As Long = CLng(preamble.ChannelCount) * CLng(preamble.ReceiverCount) * 2L + 2L
                If packetBytes > Integer.MaxValue Then
                    Throw New InvalidDataException("The RSS sweep is too large.")
                End If
                Dim dataPacketLength As Integer = CInt(packetBytes)
                Dim carried As Byte() = preambleResult.FirstSweepBytes
                Dim sweepNumber As Long

                While Not token.IsCancellationRequested
                    Dim possibleMagic(ControlMagic.Length - 1) As Byte
                    ' Bytes already read ahead fill the start of the 8-byte magic window: on the
                    ' first pass the preamble's two, so only 6 more are read; later those a sweep
                    ' shorter than the window left over.
                    Dim magicAlreadyBuffered As Integer = carried.Length
                    Buffer.BlockCopy(carried, 0, possibleMagic, 0, magicAlreadyBuffered)
                    carried = Array.Empty(Of Byte)()
                    Await ReadExactlyAsync(stream, possibleMagic, magicAlreadyBuffered, token)

                    If possibleMagic.SequenceEqual(ControlMagic) Then
                        Await ReadControlFrameAsync(stream, token)
                        Continue While
                    End If

                    Dim possibleDataPacket(dataPacketLength - 1) As Byte
                    ' The 8 bytes already read are the start of the sweep, so only the rest of the
                    ' packet is read. Of a sweep shorter than that, they also start the next window.
                    Dim windowBytes As Integer = Math.Min(possibleMagic.Length, dataPacketLength)
                    Buffer.BlockCopy(possibleMagic, 0, possibleDataPacket, 0, windowBytes)
                    carried = possibleMagic.Skip(windowBytes).ToArray()
                    Await ReadExactlyAsync(stream, possibleDataPacket, windowBytes, token)
                    ' Every sweep must end with 254 254. Otherwise framing is lost and the
                    ' connection is dropped.
                    If possibleDataPacket(possibleDataPacket.Length - 2) <> 254 OrElse
                       possibleDataPacket(possibleDataPacket.Length - 1) <> 254 Then
                        Throw New InvalidDataException("RSS sweep end marker FE FE was not found at the expected position.")
                    End If

                    sweepNumber += 1
                    RaiseEvent SweepReceived(Me, New RssSweepEventArgs(sweepNumber,
                            DecodeSweep(possibleDataPacket, preamble)))

                    If sweepNumber Mod 100 = 0 Then
                        RaiseEvent StatusChanged($"RSS sweeps received: {sweepNumber:N0}")
                    End If
                End While
            End Using
        Catch ex As OperationCanceledException When token.IsCancellationRequested
        Catch ex As System.IO.IOException When token.IsCancellationRequested
        Catch ex As SocketException When token.IsCancellationRequested
        Catch ex As Exception
            RaiseEvent StatusChanged("RSS receive error: " & ex.Message)
        Finally
            activeStream = Nothing
            controlNegotiated = False
            ' Waiting callers end at once with cancellation instead of running into their
            ' timeouts.
            CancelPendingControlRequests()

            ' Only dispose and clear the client when it is still this connection.
            If ReferenceEquals(client, connectedClient) Then
                connectedClient.Dispose()
                client = Nothing
            End If

            RaiseEvent ConnectionClosed()
        End Try
    End Function

    ''' <summary>
    ''' Reads one two-byte length-prefixed control reply after RSSCTL has
    ''' been recognized.
    ''' </summary>
    Private Async Function ReadControlFrameAsync(stream As NetworkStream,
                                                 token As CancellationToken) As Task
        Dim lengthBytes(1) As Byte
        Await ReadExactlyAsync(stream, lengthBytes, token)
        ' Big-endian 16-bit length. For example, bytes 01 2C give 300. Only 1 to 8192 bytes are
        ' accepted.
        Dim responseLength As Integer = (CInt(lengthBytes(0)) << 8) Or lengthBytes(1)
        If responseLength < 1 OrElse responseLength > 8192 Then
            Throw New InvalidDataException("The RSS control reply length is invalid.")
        End If

        Dim responseBytes(responseLength - 1) As Byte
        Await ReadExactlyAsync(stream, responseBytes, token)

        Dim footer(1) As Byte
        Await ReadExactlyAsync(stream, footer, token)
        ' Every control reply must end with FF FF.
        If footer(0) <> &HFF OrElse footer(1) <> &HFF Then
            Throw New InvalidDataException("The RSS control reply footer is invalid.")
        End If

        Dim response As String = Encoding.UTF8.GetString(responseBytes)
        Dim separator As Integer = response.IndexOf("|"c)
        Dim requestId As Integer
        ' The reply must start with a non-empty numeric id before the first "|". Replies with no
        ' matching pending request still raise the event.
        If separator > 0 AndAlso Integer.TryParse(response.Substring(0, separator), requestId) Then
            Dim pendingRequest As TaskCompletionSource(Of String) = Nothing
            If pendingControl.TryRemove(requestId, pendingRequest) Then
                pendingRequest.TrySetResult(response)
            End If
        End If
        RaiseEvent ControlResponseReceived(response)
    End Function


    ''' <summary>
    ''' Reads the required preamble fields and any optional R and A fields.
    ''' The two bytes read ahead after them are returned with the parsed
    ''' preamble.
    ''' </summary>
    Private Shared Async Function ReadPreambleAsync(stream As NetworkStream,
                                                   token As CancellationToken) As Task(Of PreambleReadResult)
        Dim rawPreamble As New StringBuilder()
        Dim seenFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' Reads fields until F, S, O and C have all been seen. Names are case-insensitive, and a
        ' field without a space does not count.
        While Not {"F", "S", "O", "C"}.All(Function(name) seenFields.Contains(name))
            Dim field As String = Await ReadAsciiFieldAsync(stream, token)
            rawPreamble.Append(field).Append("|"c)

            Dim separator As Integer = field.IndexOf(" "c)
            If separator > 0 Then
                seenFields.Add(field.Substring(0, separator).Trim())
            End If

            ' Caps the whole preamble at about 4096 characters, so a stream with no terminator
            ' cannot grow it forever.
            If rawPreamble.Length > 4096 Then
                Throw New InvalidDataException("The RSS preamble is too long.")
            End If
        End While

        ' Optional R and A fields may follow.  Two bytes are read ahead;
        ' when they do not start such a field, they are the first bytes of
        ' the data and are handed to the main loop.
        Do
            Dim lookahead(1) As Byte
            ' Reads two bytes to test for an uppercase "R " or "A " field start.
            Await ReadExactlyAsync(stream, lookahead, 0, token)
            Dim fieldName As Char = ChrW(lookahead(0))
            ' A second R or A, or any other byte pair, ends the preamble. The two bytes then
            ' belong to the data.
            If lookahead(1) <> 32 OrElse (fieldName <> "R"c AndAlso fieldName <> "A"c) OrElse seenFields.Contains(fieldName.ToString()) Then
                Return New PreambleReadResult() With {
                    .Preamble = ParsePreamble(rawPreamble.ToString()),
                    .FirstSweepBytes = lookahead
                }
            End If
            ' Restores the name and space that the two-byte read ahead consumed.
            rawPreamble.Append(fieldName).Append(" "c)
            Dim field As String = Await ReadAsciiFieldAsync(stream, token)
            rawPreamble.Append(field).Append("|"c)
            seenFields.Add(fieldName.ToString())
        Loop
    End Function

    Private Shared Async Function ReadAsciiFieldAsync(stream As NetworkStream,
                                                      token As CancellationToken) As Task(Of String)
        Dim field As New StringBuilder()
        Dim singleByte(0) As Byte

        Do
            Await ReadExactlyAsync(stream, singleByte, 0, token)

            ' A field ends at "|". Only printable ASCII 32 to 126 is allowed, so binary data here
            ' aborts the read.
            If singleByte(0) = Asc("|"c) Then
                Return field.ToString()
            ElseIf 32 <= singleByte(0) AndAlso singleByte(0) <= 126 Then
                field.Append(ChrW(singleByte(0)))
            Else
                Throw New InvalidDataException("The RSS preamble ended before all required fields were received.")
            End If

            If field.Length > 1024 Then
                Throw New InvalidDataException("An RSS preamble field is too long.")
            End If
        Loop
    End Function

#Enable Warning BC42025 ' Access of shared member, constant member, enum member or nested type through an instance. Qualify it with the name of the containing type (or namespace) instead.
    Private Shared Async Function ReadExactlyAsync(stream As NetworkStream,
                                                   buffer As Byte(),
                                                   token As CancellationToken) As Task
        Await ReadExactlyAsync(stream, buffer, 0, token)
    End Function

    Private Shared Async Function ReadExactlyAsync(stream As NetworkStream,
                                                   buffer As Byte(),
                                                   offset As Integer,
                                                   token As CancellationToken) As Task
        ' ReadAsync may return fewer bytes than requested, so reading repeats until the buffer is
        ' full. A return of 0 means the server closed.
        While offset < buffer.Length
            Dim bytesRead As Integer =
                Await stream.ReadAsync(buffer, offset, buffer.Length - offset, token)
            If bytesRead = 0 Then
                Throw New EndOfStreamException("The RSS server closed the connection.")
            End If
            offset += bytesRead
        End While
    End Function

    ''' <summary>
    ''' Parses the RSS ASCII preamble.  Fields are separated by "|"; each
    ''' holds a name and a value separated by a space.
    ''' </summary>
    Public Shared Function ParsePreamble(rawText As String) As RssPreamble
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each field As String In rawText.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim pieces() As String =
                field.Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            If pieces.Length = 2 Then
                fields(pieces(0)) = pieces(1)
            End If
        Next

        For Each requiredName As String In {"F", "S", "O", "C"}
            If Not fields.ContainsKey(requiredName) Then
                Throw New InvalidDataException($"RSS preamble field {requiredName} is missing.")
            End If
        Next

        ' These defaults apply when the R or A field is absent.
        Dim preamble As New RssPreamble() With {
            .RawText = rawText,
            .ReceiverCount = 1,
            .MaximumValue = 4095
        }

        ' Invariant culture makes "." the decimal point whatever the machine's locale.
        If Not Double.TryParse(fields("F"),
                NumberStyles.Float,
                CultureInfo.InvariantCulture,
                preamble.CenterFrequencyHz) OrElse
           Not Double.TryParse(fields("S"),
                NumberStyles.Float,
                CultureInfo.InvariantCulture,
                preamble.SpanHz) OrElse
           Not Double.TryParse(fields("O"),
                NumberStyles.Float,
                CultureInfo.InvariantCulture,
                preamble.OffsetHz) OrElse
           Not Integer.TryParse(fields("C"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                preamble.ChannelCount) Then
            Throw New InvalidDataException("The RSS preamble contains an invalid numeric value.")
        End If

        If fields.ContainsKey("R") AndAlso
           Not Integer.TryParse(fields("R"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                preamble.ReceiverCount) Then
            Throw New InvalidDataException("The RSS preamble receiver count is invalid.")
        End If

        If fields.ContainsKey("A") AndAlso
           Not Integer.TryParse(fields("A"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                preamble.MaximumValue) Then
            Throw New InvalidDataException("The RSS preamble ADC maximum is invalid.")
        End If

        ' These ranges bound the sweep buffer size computed in the receive loop.
        If preamble.ChannelCount < 1 OrElse preamble.ChannelCount > 1000000 Then
            Throw New InvalidDataException(
                "The RSS channel count is outside the supported range.")
        End If

        If preamble.ReceiverCount < 1 OrElse preamble.ReceiverCount > 2 Then
            Throw New InvalidDataException(
                "The RSS receiver count is outside the supported range of one or two.")
        End If

        Return preamble
    End Function

#Enable Warning BC42025 ' Access of shared member, constant member, enum member or nested type through an instance. Qualify it with the name of the containing type (or namespace) instead.
    ''' <summary>
    ''' Splits a sweep into big-endian 16-bit values per receiver and
    ''' reverses the channel order.
    ''' </summary>
    Private Shared Function DecodeSweep(packet As Byte(),
                                        preamble As RssPreamble) As UInt16()()
        Dim rssData(preamble.ReceiverCount - 1)() As UInt16
        For receiver As Integer = 0 To preamble.ReceiverCount - 1
            rssData(receiver) = New UInt16(preamble.ChannelCount - 1) {}
        Next

        ' Sweeps arrive highest channel first, with receivers interleaved per channel. For
        ' example, with 3 channels and 2 receivers, offset (1*2+1)*2 = 6 holds receiver 1, channel
        ' 1. The two marker bytes are never read.
        For reversedIndex As Integer = 0 To preamble.ChannelCount - 1
            Dim channel As Integer = preamble.ChannelCount - 1 - reversedIndex
            For receiver As Integer = 0 To preamble.ReceiverCount - 1
                Dim offset As Integer =
                    (reversedIndex * preamble.ReceiverCount + receiver) * 2
                rssData(receiver)(channel) = BinaryPrimitives.ReadUInt16BigEndian(packet.AsSpan(offset, 2))
            Next
        Next

        Return rssData
    End Function

    ''' <summary>
    ''' Unlike DisconnectAsync, this does not wait for the receive loop to finish.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        cancellation?.Cancel()
        client?.Dispose()
        cancellation?.Dispose()
        controlSendGate.Dispose()
    End Sub
End Class
