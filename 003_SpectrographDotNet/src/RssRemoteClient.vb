' Connects to a remote RSS server over TCP, reads its byte stream through a LegacyRssFrameDecoder
' and turns each decoded frame into events. Command frames carry a four-digit code and a text
' value that update one shared RemoteObservationMetadata. Data frames become per-receiver spectra
' once a preamble has been raised. ConnectAsync starts a background receive loop that runs until
' cancellation, a read error or a server close. DisconnectAsync cancels that loop, waits for it
' and clears the connection fields, so a later ConnectAsync starts from a fresh socket, token,
' sequence counter and preamble flag.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public NotInheritable Class RssRemoteClient : Implements IDisposable
    Private tcpClient As TcpClient
    Private cancellation As CancellationTokenSource
    Private receiveTask As Task
    ''' <summary>
    ''' One instance lives for the client's whole life and is updated in place; every event hands
    ''' listeners this same live object, not a snapshot.
    ''' </summary>
    Private ReadOnly metadata As New RemoteObservationMetadata
    ''' <summary>
    ''' Counts accepted sweeps since the last ConnectAsync; it starts at 1 for the first sweep and
    ''' gives each sweep its number.
    ''' </summary>
    Private sequence As Long
    ''' <summary>
    ''' Set once per connection so PreambleReceived fires at most once; sweeps that arrive before it
    ''' is set are discarded.
    ''' </summary>
    Private preambleSent As Boolean

    Public Event MetadataChanged(code As Integer, value As String, metadata As RemoteObservationMetadata)
    Public Event PreambleReceived(preamble As RssPreamble, metadata As RemoteObservationMetadata)
    Public Event SweepReceived(sender As Object, e As RssSweepEventArgs)
    Public Event StatusChanged(message As String)
    Public Event ConnectionClosed()

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return tcpClient IsNot Nothing AndAlso tcpClient.Connected
        End Get
    End Property

    Public Async Function ConnectAsync(host As String, port As Integer, observerName As String) As Task
        ' Reconnecting tears down the previous loop first, so two loops never read at the same
        ' time.
        If IsConnected Then Await DisconnectAsync()

        cancellation = New CancellationTokenSource
        tcpClient = New TcpClient With {.NoDelay = True}
        sequence = 0
        preambleSent = False
        RaiseEvent StatusChanged($"Connecting to remote RSS server {host}:{port}…")
        Try
            Await tcpClient.ConnectAsync(host, port)
            RaiseEvent StatusChanged($"Connected to {host}:{port}; receiving server metadata…")
            ' Not awaited: the loop runs in the background and the task is kept only so
            ' DisconnectAsync can wait for it; errors inside the loop are reported through
            ' StatusChanged rather than thrown here.
            receiveTask = ReceiveLoopAsync(tcpClient, If(observerName, ""), cancellation.Token)
        Catch
            tcpClient.Dispose()
            tcpClient = Nothing
            cancellation.Dispose()
            cancellation = Nothing
            Throw
        End Try
    End Function

    Public Async Function DisconnectAsync() As Task
        ' A call when never connected, or already disconnected, does nothing.
        If cancellation Is Nothing Then Return
        cancellation.Cancel()
        ' Closing the socket as well as cancelling makes a pending ReadAsync end promptly.
        tcpClient?.Close()
        If receiveTask IsNot Nothing Then
            Try
                Await receiveTask
            Catch ex As OperationCanceledException
            Catch ex As IO.IOException
            Catch ex As SocketException
            End Try
        End If
        tcpClient?.Dispose()
        tcpClient = Nothing
        cancellation.Dispose()
        cancellation = Nothing
        receiveTask = Nothing
    End Function

    ''' <summary>
    ''' Blocks in ReadAsync, feeds each chunk to the decoder, and handles every complete frame the
    ''' decoder returns in order before reading again.
    ''' </summary>
    Private Async Function ReceiveLoopAsync(connection As TcpClient, observerName As String, token As CancellationToken) As Task
        Dim decoder As New LegacyRssFrameDecoder
        Dim buffer() As Byte = New Byte(65535) {}
        Try
            Using stream As NetworkStream = connection.GetStream
                Do While Not token.IsCancellationRequested
                    Dim received As Integer = Await stream.ReadAsync(buffer, 0, buffer.Length, token)
                    ' A zero-byte read means the peer closed the stream; the resulting exception
                    ' reaches the general catch and is reported as a receive error.
                    If received = 0 Then Throw New IO.EndOfStreamException("The remote RSS server closed the connection.")
                    For Each frame In decoder.Append(buffer, received)
                        If frame.Kind = LegacyRssFrameKind.Command Then
                            ' Code page 28591 (ISO-8859-1) maps each byte to exactly one
                            ' character. "1018512" therefore parses as code 1018 with value "512";
                            ' text shorter than four characters, or without a numeric prefix, is
                            ' ignored.
                            Dim text As String = Encoding.GetEncoding(28591).GetString(frame.Payload)
                            Dim code As Integer
                            If text.Length >= 4 AndAlso Integer.TryParse(text.Substring(0, 4), code) Then
                                Dim value As String = text.Substring(4)
                                ProcessMetadata(code, value)
                                RaiseEvent MetadataChanged(code, value, metadata)
                                ' The observer name goes back on the same stream as a "5030"
                                ' command each time one of these three codes arrives, and only
                                ' when it is non-blank.
                                If (code = 2010 OrElse code = 2021 OrElse code = 2024) AndAlso observerName.Trim.Length > 0 Then
                                    Await SendCommandAsync(stream, "5030" & observerName.Trim, token)
                                End If
                            End If
                        Else
                            ' A data frame can also trigger the preamble, for metadata that became
                            ' ready without a scan-start code.
                            EnsurePreamble()
                            If preambleSent Then
                                ' Each sample is two bytes per channel per receiver. For example,
                                ' 512 channels and 2 receivers expect 2,048 bytes.
                                Dim dataBytes As Integer = metadata.ChannelCount * metadata.ReceiverCount * 2
                                If frame.Payload.Length <> dataBytes Then
                                    RaiseEvent StatusChanged($"Dropped malformed remote sweep: {frame.Payload.Length:N0} data bytes; expected {dataBytes:N0}.")
                                    Continue For
                                End If
                                Dim spectra As UShort()() = DecodeSweep(frame.Payload, metadata.ChannelCount, metadata.ReceiverCount)
                                sequence += 1
                                RaiseEvent SweepReceived(Me, New RssSweepEventArgs(sequence, spectra))
                                If sequence Mod 100 = 0 Then RaiseEvent StatusChanged($"Remote RSS sweeps received: {sequence:N0}")
                            End If
                        End If
                    Next
                Loop
            End Using
        Catch ex As OperationCanceledException When token.IsCancellationRequested
        Catch ex As IO.IOException When token.IsCancellationRequested
        Catch ex As SocketException When token.IsCancellationRequested
        Catch ex As Exception
            RaiseEvent StatusChanged($"Remote RSS receive error: {ex.Message}")
        Finally
            ' A newer ConnectAsync may already have replaced tcpClient; only the connection this
            ' loop owns is disposed and cleared.
            If ReferenceEquals(tcpClient, connection) Then
                connection.Dispose()
                tcpClient = Nothing
            End If
            RaiseEvent ConnectionClosed()
        End Try
    End Function

    Private Sub ProcessMetadata(code As Integer, value As String)
        Select Case code
            Case 1010 : metadata.Author = value.Trim
            Case 1011 : metadata.Observatory = value.Trim
            Case 1012 : metadata.Location = value.Trim
            ' Double.TryParse leaves 0 in the target when the text does not parse, so an
            ' unreadable latitude or longitude becomes 0.
            Case 1013 : ParseDouble(value, metadata.Latitude)
            Case 1014 : ParseDouble(value, metadata.Longitude)
            Case 1015 : metadata.Notes = value
            Case 1016, 1019
                Integer.TryParse(value.Trim, metadata.ReceiverCode)
                metadata.ReceiverName = ReceiverName(metadata.ReceiverCode)
            Case 1017 : metadata.ServerVersion = value.Trim
            ' An unparsable count likewise sets ChannelCount to 0, which makes the expected sweep
            ' size 0.
            Case 1018 : Integer.TryParse(value.Trim, metadata.ChannelCount)
            Case 1022 : metadata.AntennaType = value.Trim
            Case 1026 : metadata.AntennaPolarization1 = value.Trim
            Case 1027 : metadata.AntennaPolarization2 = value.Trim
            Case 2005 : metadata.LowFrequencyHz = ParseFrequency(value)
            Case 2006 : metadata.HighFrequencyHz = ParseFrequency(value)
            Case 2001 : metadata.Banner1 = value
            Case 2002 : metadata.Banner2 = value
            Case 2026
                Dim maximum As Integer
                ' Parsed into a local, so a bad or non-positive maximum keeps the previous value.
                If Integer.TryParse(value.Trim, maximum) AndAlso maximum > 0 Then
                    metadata.MaximumValue = maximum
                End If
            Case 1001, 2010, 2031 : metadata.IsScanning = True
            Case 1002, 2032 : metadata.IsScanning = False
        End Select
        ' Runs after IsScanning is updated, so the preamble reflects the scanning state.
        If code = 1001 OrElse code = 2010 OrElse code = 2031 Then EnsurePreamble()
    End Sub

    Private Sub EnsurePreamble()
        If Not preambleSent AndAlso metadata.IsReady Then
            preambleSent = True
            RaiseEvent PreambleReceived(metadata.ToPreamble, metadata)
        End If
    End Sub

    Private Shared Function DecodeSweep(payload() As Byte, channels As Integer, receivers As Integer) As UShort()()
        Dim expected As Integer = channels * receivers * 2
        If payload.Length <> expected Then Return Nothing
        ' Result is indexed [receiver][channel], with channels ascending.
        Dim result(receivers - 1)() As UShort
        For receiver = 0 To receivers - 1
            result(receiver) = New UShort(channels - 1) {}
        Next
        ' Protocol order begins at the high-frequency channel and walks downward.
        Dim offset As Integer
        ' Channel-major with receivers interleaved, big-endian 16-bit. With 3 channels and 2
        ' receivers, bytes 0–1 are receiver 0 channel 2 and bytes 2–3 are receiver 1 channel 2;
        ' bytes 0x01 0x02 give 258.
        For source = 0 To channels - 1
            Dim ascendingChannel = channels - 1 - source
            For receiver = 0 To receivers - 1
                result(receiver)(ascendingChannel) = CUShort((CUShort(payload(offset)) << 8) Or payload(offset + 1))
                offset += 2
            Next
        Next
        Return result
    End Function

    Private Shared Sub ParseDouble(text As String, ByRef value As Double)
        Double.TryParse(text.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, value)
    End Sub

    Private Shared Function ParseFrequency(text As String) As Double
        Dim value As Double
        ParseDouble(text, value)
        ' Values between 0 and 100,000 are taken as MHz. 20.5 becomes 20,500,000 Hz, while
        ' 20500000 is kept as is; failed parses return 0.
        If value > 0 AndAlso value < 100000 Then value *= 1000000
        Return value
    End Function

    Private Shared Function ReceiverName(code As Integer) As String
        Select Case code
            Case 0 : Return "FS-200"
            Case 1 : Return "FSX"
            Case 2 : Return "SDR-14"
            Case 5 : Return "FSX Dual"
            Case 6 : Return "FSX 12-bit"
            Case 7 : Return "Network Stream"
            Case 8 : Return "Dual Emulator"
            Case 9 : Return "RTL Wide Spectrum"
            Case 10 : Return "SDRPlay"
            ' Codes without a name get a generic label that still carries the number.
            Case Else : Return $"Remote RSS receiver {code}"
        End Select
    End Function

    Private Shared Async Function SendCommandAsync(stream As NetworkStream, command As String, token As CancellationToken) As Task
        Dim payload() As Byte = Encoding.GetEncoding(28591).GetBytes(command)
        ' The array is four bytes of header, the payload and two bytes of trailer; VB's upper
        ' bound of Length+5 yields Length+6 elements.
        Dim packet(payload.Length + 5) As Byte
        packet(0) = &HFE
        packet(1) = &HFE
        packet(2) = &HFC
        packet(3) = &HFC
        Buffer.BlockCopy(payload, 0, packet, 4, payload.Length)
        packet(packet.Length - 2) = &HFF
        packet(packet.Length - 1) = &HFF
        Await stream.WriteAsync(packet, 0, packet.Length, token)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Unlike DisconnectAsync, this cancels without waiting for the receive loop, which then
        ' ends on its own and raises ConnectionClosed.
        cancellation?.Cancel()
        tcpClient?.Dispose()
        cancellation?.Dispose()
    End Sub
End Class
