' Runs a small TCP server that accepts one client at a time, reads commands terminated by byte
' 255, and pushes one numeric reading per spectrum sweep. StartAsync resolves the host, starts the
' listener and launches the accept loop in the background. Each accepted client replaces the
' shared client field and gets its own read loop. Sweep values and command replies all go through
' SendAsync, which sendGate serializes. SendSweep sends nothing until StartAsync has stored
' options and SetPreamble has supplied frequency bounds.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public NotInheritable Class SkyPipeUdsServer
    Implements IDisposable

    Private listener As TcpListener
    Private client As TcpClient
    Private cancellation As CancellationTokenSource
    ''' <summary>
    ''' Lets only one write run at a time, so sweep packets and command replies never interleave on
    ''' the stream.
    ''' </summary>
    Private ReadOnly sendGate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' Set in StartAsync; while it is Nothing, SendSweep returns early.
    ''' </summary>
    Private options As SpectrographOptions
    Private preamble As RssPreamble

    Public Event StatusChanged(ByVal message As String)

    Public Sub SetPreamble(ByVal value As RssPreamble)
        preamble = value
    End Sub

    Public Sub SendSweep(ByVal sweep As RssSweepEventArgs)

        ' Takes snapshots of the fields so that a concurrent StopAsync or reconnection cannot
        ' change them partway through this method.
        Dim activeClient = client
        Dim activePreamble = preamble
        Dim activeOptions = options

        If activeClient Is Nothing OrElse
           activePreamble Is Nothing OrElse
           activeOptions Is Nothing OrElse
           sweep.ReceiverValues.Length = 0 Then

            Exit Sub
        End If

        ' Only the first receiver's values are used.
        Dim values = sweep.ReceiverValues(0)

        If values.Length = 0 Then Exit Sub

        Dim value As Double

        If activeOptions.SkyPipeAverageSpectrum Then
            value = values.Average(Function(n) CDbl(n))
        Else
            Dim index As Integer

            If activeOptions.SkyPipeSelectionIsFrequency Then

                Dim frequencyHz = CDbl(activeOptions.SkyPipeSelectedValue) * 1_000_000.0R
                ' Maps the frequency linearly onto the sweep range, with equal bounds giving 0.
                ' For example, bounds of 100 and 200 MHz and a selection of 150 give 0.5; with
                ' 1024 values, CInt(0.5*1023) rounds 511.5 to even, giving index 512.
                Dim ratio = If(activePreamble.HighFrequencyHz = activePreamble.LowFrequencyHz, 0.0R, (frequencyHz - activePreamble.LowFrequencyHz) / (activePreamble.HighFrequencyHz - activePreamble.LowFrequencyHz))
                index = CInt(ratio * (values.Length - 1))

            Else
                ' A channel selection counts from 1, so 1 becomes index 0.
                index = CInt(activeOptions.SkyPipeSelectedValue) - 1
            End If

            ' Clamps out-of-range frequencies or channels to the first or last value.
            index = Math.Max(0, Math.Min(values.Length - 1, index))
            value = CDbl(values(index))
        End If

        ' Invariant culture keeps '.' as the decimal separator; the value carries at most six
        ' decimals, and ChrW(255) frames each part.
        Dim response = "#0 " & value.ToString("0.######", CultureInfo.InvariantCulture) & ChrW(255) & "^^3001" & ChrW(255)

        ' Code page 28591 (Latin-1) maps each character to one byte, so ChrW(255) becomes the
        ' terminator byte 255. The call is not awaited.
        SendAsync(activeClient, Encoding.GetEncoding(28591).GetBytes(response))
    End Sub

    Private Sub ProcessCommand(ByVal connection As TcpClient, ByVal commandText As String)

        Dim command = commandText.Trim

        ' Only the first four characters matter, compared without regard to case; shorter text is
        ' ignored.
        If command.Length < 4 Then Exit Sub

        Select Case command.Substring(0, 4).ToUpperInvariant
            Case "GETC"
                SendAsync(connection, Encoding.GetEncoding(28591).GetBytes("^^20131" & ChrW(255)))
            Case "STAT"
                SendAsync(connection, Encoding.GetEncoding(28591).GetBytes("^^1001" & ChrW(255)))
            ' These commands only report status and send no reply.
            Case "INIT", "PUSH", "POLL"
                RaiseEvent StatusChanged("SkyPipe " & command.Substring(0, 4).ToUpperInvariant & " request received.")
            Case Else
                Exit Sub
        End Select
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Blocks until StopAsync finishes, which happens at once because StopAsync awaits only a
        ' completed task.
        StopAsync.GetAwaiter.GetResult
        sendGate.Dispose()
    End Sub

    Public Async Function StartAsync(ByVal settings As SpectrographOptions) As Task
        ' Calling StartAsync again first tears down any previous listener and client.
        Await StopAsync()

        options = settings.Copy

        ' When disabled, the options are still stored but nothing listens.
        If Not options.SkyPipeEnabled Then Exit Function


        Dim address As IPAddress = Nothing

        ' A host that is not a literal address is resolved by DNS, and the first IPv4 result is
        ' used.
        If Not IPAddress.TryParse(options.SkyPipeHost, address) Then
            Dim addresses = Await Dns.GetHostAddressesAsync(options.SkyPipeHost)
            address = addresses.FirstOrDefault(Function(item) item.AddressFamily = AddressFamily.InterNetwork)
            If address Is Nothing Then Throw New InvalidOperationException("SkyPipe host did not resolve to an IPv4 address.")
        End If

        cancellation = New CancellationTokenSource
        listener = New TcpListener(address, options.SkyPipePort)
        listener.Start()
        RaiseEvent StatusChanged($"SkyPipe UDS listening on {address}:{options.SkyPipePort}.")
        ' Not awaited, so the loop runs in the background and reports errors through
        ' StatusChanged.
        AcceptLoopAsync(cancellation.Token)
    End Function

    Private Async Sub AcceptLoopAsync(ByVal token As CancellationToken)

        Try
            Do While Not token.IsCancellationRequested

                Dim newClient = Await listener.AcceptTcpClientAsync()
                ' The newest connection becomes current; disposing the old one ends its read loop
                ' through a caught exception.
                Dim oldClient = Interlocked.Exchange(client, newClient)

                oldClient?.Dispose()
                RaiseEvent StatusChanged("SkyPipe connected: " & newClient.Client.RemoteEndPoint.ToString)

                ReadCommandsAsync(newClient, token)
            Loop

        Catch ex As OperationCanceledException When token.IsCancellationRequested

        Catch ex As ObjectDisposedException When token.IsCancellationRequested

        Catch ex As SocketException When token.IsCancellationRequested

        Catch ex As Exception
            ' Any error other than those during cancellation ends accepting until StartAsync runs
            ' again.
            RaiseEvent StatusChanged("SkyPipe UDS listener error: " & ex.Message)
        End Try
    End Sub

    Private Async Sub ReadCommandsAsync(ByVal connection As TcpClient, ByVal token As CancellationToken)

        Dim stream As NetworkStream
        Dim buffer(1023) As Byte
        Dim pending As New List(Of Byte)
        Dim read As Integer

        Try
            stream = connection.GetStream
            Do While Not token.IsCancellationRequested

                read = Await stream.ReadAsync(buffer, 0, buffer.Length, token)

                If read = 0 Then
                    Exit Do
                End If

                For index = 0 To read - 1
                    ' Byte 255 ends a command; the bytes collected so far are decoded and
                    ' dispatched.
                    If buffer(index) = 255 Then
                        ProcessCommand(connection, Encoding.GetEncoding(28591).GetString(pending.ToArray))
                        pending.Clear()
                    ElseIf pending.Count < buffer.Length Then
                        pending.Add(buffer(index))
                    End If
                Next
            Loop

        Catch ex As OperationCanceledException When token.IsCancellationRequested

        Catch ex As IOException

        Catch ex As SocketException

        Catch ex As ObjectDisposedException

        Finally
            ' Clears the shared client only if it is still this connection, so a newer connection
            ' is never unset.
            If ReferenceEquals(client, connection) Then
                Interlocked.CompareExchange(client, Nothing, connection)
            End If
            connection.Dispose()
            RaiseEvent StatusChanged("SkyPipe disconnected.")
        End Try
    End Sub

    Private Async Sub SendAsync(ByVal connection As TcpClient, ByVal packet As Byte())
        Try
            Await sendGate.WaitAsync
            Try
                If Not connection.Connected Then Exit Sub
                Await connection.GetStream.WriteAsync(packet, 0, packet.Length)
            Finally
                ' Released in Finally so that a failed write cannot block every later send.
                sendGate.Release
            End Try
        Catch ex As IOException

        Catch ex As SocketException

        Catch ex As ObjectDisposedException

        End Try
    End Sub

    Public Async Function StopAsync() As Task
        ' Cancels first, so that the exceptions raised by stopping the listener and disposing the
        ' client are treated as cancellation and exit silently.
        cancellation?.Cancel()
        listener?.Stop()
        listener = Nothing

        ' Clearing the field atomically makes SendSweep see Nothing from now on.
        Dim activeClient = Interlocked.Exchange(client, Nothing)

        activeClient?.Dispose()
        cancellation?.Dispose()
        cancellation = Nothing
        Await Task.CompletedTask
    End Function
End Class
