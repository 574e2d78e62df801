' Runs a TCP server that accepts one client at a time, reads 0xFF-terminated ASCII commands from
' it and pushes averaged readings back in the same framing. Start resolves the address, starts the
' listener and launches an accept loop. Each new connection replaces and disposes the previous
' client and gets its own read loop that answers commands. Readings and command replies share one
' semaphore, so frames written from different tasks do not interleave. Stop cancels the shared
' token, stops the listener and disposes the current client; Start calls it first, so restarting
' is allowed.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Friend NotInheritable Class SkyPipeServer
	Implements IDisposable

	Private listener As TcpListener
	Private cancellation As CancellationTokenSource
	Private client As TcpClient
	Private ReadOnly clientLock As New Object()
	Private ReadOnly writeLock As New SemaphoreSlim(1, 1)

	Public Event StatusChanged(message As String)

	Public ReadOnly Property IsListening As Boolean
		Get
			Return listener IsNot Nothing
		End Get
	End Property

	Public Sub Start(addressText As String, port As Integer)
		[Stop]()

		Dim address As IPAddress = Nothing
		If Not IPAddress.TryParse(addressText, address) Then
			' A host name resolves to its first IPv4 address; a host with no IPv4 address leaves
			' this Nothing and reaches the exception below.
			address = Dns.GetHostAddresses(addressText).FirstOrDefault(Function(candidate) candidate.AddressFamily = AddressFamily.InterNetwork)
		End If

		If address Is Nothing Then
			Throw New ArgumentException("SkyPipe connection IP is not a valid IPv4 address or host name.")
		End If

		cancellation = New CancellationTokenSource()
		listener = New TcpListener(address, port)
		Try
			listener.Start()
		Catch ex As SocketException When ex.SocketErrorCode = SocketError.AddressAlreadyInUse
			' Clearing the fields keeps IsListening false after a failed start.
			listener = Nothing
			cancellation.Dispose()
			cancellation = Nothing
			Throw New InvalidOperationException($"SkyPipe port {port} is already in use on {address}. Choose another Connection Port or close the program using it.", ex)
		End Try

		' The token is taken now: a Stop or Start before the task runs replaces the field.
		Dim token = cancellation.Token
		Task.Run(Function() AcceptLoopAsync(token))
		RaiseEvent StatusChanged($"SkyPipe listening on {address}:{port}.")
	End Sub

	Public Sub SendAveragedValue(value As Double)
		Dim currentClient As TcpClient
		SyncLock clientLock
			currentClient = client
		End SyncLock

		' With no connected client the value is dropped, not queued.
		If currentClient Is Nothing OrElse currentClient.Connected = False Then
			Return
		End If

		Task.Run(
			Async Function()
				Try
					' The field is read when the task runs, so after Stop the write proceeds
					' without a cancellable token.
					Dim token As CancellationToken = If(cancellation Is Nothing, CancellationToken.None, cancellation.Token)
					Await writeLock.WaitAsync(token)
					Try
						' For example, 12.5 is sent as "#012.5" and 0.1 as "#00.1": up to twelve
						' decimals, no trailing zeros and an invariant dot. Both frames are
						' written under one lock hold, so they stay adjacent on the stream.
						Await WriteMessageUnlockedAsync(currentClient, "#0" & value.ToString("0.############", CultureInfo.InvariantCulture), token)
						Await WriteMessageUnlockedAsync(currentClient, "^^3001", token)
					Finally
						writeLock.Release()
					End Try
				Catch ex As OperationCanceledException
				Catch ex As Exception
					RaiseEvent StatusChanged("SkyPipe send error: " & ex.Message)
				End Try
			End Function)
	End Sub

	Public Sub [Stop]()
		Dim source = cancellation
		cancellation = Nothing
		' Cancelling first lets the accept loop's catch see the token set and stay silent when the
		' stopped listener faults the pending accept.
		source?.Cancel()
		listener?.Stop()
		listener = Nothing

		SyncLock clientLock
			client?.Dispose()
			client = Nothing
		End SyncLock

		source?.Dispose()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		[Stop]()
		writeLock.Dispose()
	End Sub

	Private Async Function AcceptLoopAsync(token As CancellationToken) As Task
		Try
			While token.IsCancellationRequested = False
				' No token is passed here, so stopping the listener is what ends this await.
				Dim connectedClient = Await listener.AcceptTcpClientAsync()
				Dim previousClient As TcpClient
				SyncLock clientLock
					previousClient = client
					client = connectedClient
				End SyncLock

				' Disposing the old client ends its read loop. That loop's Finally then finds the
				' field already pointing at the new client and leaves it alone.
				previousClient?.Dispose()
				RaiseEvent StatusChanged($"SkyPipe connected from {connectedClient.Client.RemoteEndPoint.ToString()}.")
				' Not awaited, so the accept loop goes straight back to waiting for the next
				' connection.
				Dim commandTask = Task.Run(Function() ReadCommandsAsync(connectedClient, token))
			End While
		Catch ex As OperationCanceledException
		Catch ex As ObjectDisposedException
		Catch ex As Exception
			If token.IsCancellationRequested = False Then
				RaiseEvent StatusChanged("SkyPipe listener error: " & ex.Message)
			End If
		End Try
	End Function

	Private Async Function ReadCommandsAsync(connectedClient As TcpClient, token As CancellationToken) As Task
		Dim commandBytes As New List(Of Byte)()
		Dim buffer(1023) As Byte
		Try
			Dim stream = connectedClient.GetStream()

			While token.IsCancellationRequested = False
				Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length, token)
				' A zero-byte read means the peer closed the connection.
				If count = 0 Then Exit While

				For i = 0 To count - 1
					' Commands may span several reads because bytes accumulate until a 0xFF. For
					' example, "GETC" followed by 0xFF yields "GETC". Bytes left without a
					' terminator are discarded when the loop ends.
					If buffer(i) = &HFF Then
						Dim command = Encoding.ASCII.GetString(commandBytes.ToArray()).Trim()
						commandBytes.Clear()
						Await ProcessCommandAsync(command, connectedClient, token)
					Else
						commandBytes.Add(buffer(i))
					End If
				Next
			End While
		Catch ex As OperationCanceledException
		Catch ex As IO.IOException
		Catch ex As ObjectDisposedException
		Finally
			SyncLock clientLock
				If ReferenceEquals(client, connectedClient) Then
					client = Nothing
				End If
			End SyncLock

			connectedClient.Dispose()
			RaiseEvent StatusChanged("SkyPipe disconnected; listener remains ready.")
		End Try
	End Function

	Private Async Function ProcessCommandAsync(command As String, connectedClient As TcpClient, token As CancellationToken) As Task
		' Only the first four characters are compared, case-insensitively, so "getc1" matches
		' GETC.
		If command.Length < 4 Then
			Return
		End If
		Select Case command.Substring(0, 4).ToUpperInvariant()
			Case "INIT"
				RaiseEvent StatusChanged("SkyPipe INIT received.")
			Case "POLL"
				RaiseEvent StatusChanged("SkyPipe POLL mode requested.")
			Case "PUSH"
				RaiseEvent StatusChanged("SkyPipe PUSH mode requested.")
			Case "GETC"
				Await WriteMessageAsync(connectedClient, "^^20131", token)
				RaiseEvent StatusChanged("SkyPipe channel count sent: 1.")
			' GETD is recognised but sends no reply.
			Case "GETD"
			Case "STAT"
				Await WriteMessageAsync(connectedClient, "^^1001", token)
				RaiseEvent StatusChanged("SkyPipe ready status sent.")
		End Select
	End Function

	Private Async Function WriteMessageAsync(target As TcpClient, text As String, token As CancellationToken) As Task
		Await writeLock.WaitAsync(token)
		Try
			Await WriteMessageUnlockedAsync(target, text, token)
		Finally
			writeLock.Release()
		End Try
	End Function

	Private Shared Async Function WriteMessageUnlockedAsync(target As TcpClient, text As String, token As CancellationToken) As Task
		Dim payload = Encoding.ASCII.GetBytes(text)
		' VB array bounds give payload.Length + 1 bytes, leaving the last slot for the 0xFF
		' terminator.
		Dim data(payload.Length) As Byte
		Buffer.BlockCopy(payload, 0, data, 0, payload.Length)
		data(data.Length - 1) = &HFF
		Await target.GetStream().WriteAsync(data, 0, data.Length, token)
	End Function
End Class
