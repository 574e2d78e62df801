' Asks a time server for network time over UDP and can set the Windows clock from the answer.
' QueryAsync sends a single request and waits for the reply with a timeout. It then reads the
' transmit timestamp from the reply and records the local send and receive times in an SntpResult.
' SetWindowsClock takes that result later and brings the network time forward by the time elapsed
' since the reply arrived.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

Public NotInheritable Class SntpClock
	''' <summary>
	''' Sequential layout keeps the field order intact for marshalling into the native call.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Private Structure SystemTime
		Public Year As UShort
		Public Month As UShort
		Public DayOfWeek As UShort
		Public Day As UShort
		Public Hour As UShort
		Public Minute As UShort
		Public Second As UShort
		Public Milliseconds As UShort
	End Structure

	<DllImport("kernel32.dll", SetLastError:=True)>
	Private Shared Function SetSystemTime(ByRef value As SystemTime) As Boolean
	End Function

	Public Shared Sub SetWindowsClock(ByVal result As SntpResult)
		' Adds the local time elapsed since the reply arrived. For example, if network time was
		' 10:00:00.5 and the reply came 5 s ago, the clock is set to 10:00:05.5 UTC.
		Dim now As Date = result.NetworkUtc.Add(Date.UtcNow - result.ReceivedUtc)
		Dim value As New SystemTime With {
			.Year = CUShort(now.Year),
			.Month = CUShort(now.Month),
			.Day = CUShort(now.Day),
			.DayOfWeek = CUShort(now.DayOfWeek),
			.Hour = CUShort(now.Hour),
			.Minute = CUShort(now.Minute),
			.Second = CUShort(now.Second),
			.Milliseconds = CUShort(now.Millisecond)
		}

		' SetLastError:=True on the import lets the failure carry the real Win32 error code.
		If Not SetSystemTime(value) Then
			Throw New Win32Exception(Marshal.GetLastWin32Error(), "Windows did not permit RSS to set the system clock.")
		End If
	End Sub

	''' <summary>
	''' Builds the value most significant byte first, so bytes 01 02 03 04 give &amp;H01020304.
	''' </summary>
	Private Shared Function ReadUInt32BigEndian(ByVal buffer As Byte(), ByVal offset As Integer) As UInt32
		Return (CUInt(buffer(offset)) << 24) Or (CUInt(buffer(offset + 1)) << 16) Or (CUInt(buffer(offset + 2)) << 8) Or buffer(offset + 3)
	End Function

	Public Shared Async Function QueryAsync(ByVal server As String, Optional ByVal timeoutMilliseconds As Integer = 4000) As Task(Of SntpResult)
		Dim addresses As IPAddress() = Await Dns.GetHostAddressesAsync(server).ConfigureAwait(False)
		' Only IPv4 addresses are used, to match the client socket; a name with no IPv4 address
		' throws.
		Dim address As IPAddress = addresses.FirstOrDefault(Function(item) item.AddressFamily = AddressFamily.InterNetwork)
		If address Is Nothing Then Throw New SocketException(11001)

		Using client As New UdpClient(AddressFamily.InterNetwork)
			Dim request(47) As Byte
			request(0) = &H1B
			Dim requestUtc As Date = Date.UtcNow
			Await client.SendAsync(request, request.Length, New IPEndPoint(address, 123)).ConfigureAwait(False)

			Dim reply As Task(Of UdpReceiveResult) = client.ReceiveAsync()
			' If the delay finishes first, a timeout is thrown, and the Using block disposes the
			' client on that path too.
			If (Await Task.WhenAny(CType(reply, Task), Task.Delay(timeoutMilliseconds)).ConfigureAwait(False)) IsNot reply Then
				Throw New TimeoutException("The SNTP server did not answer within the timeout period.")
			End If

			Dim buffer() As Byte = (Await reply.ConfigureAwait(False)).Buffer
			If buffer.Length < 48 Then Throw New InvalidDataException("The SNTP reply was shorter than 48 bytes.")

			Dim receivedUtc As Date = Date.UtcNow
			Dim secondsSince1900 As UInt32 = ReadUInt32BigEndian(buffer, 40)
			Dim fraction As UInt32 = ReadUInt32BigEndian(buffer, 44)
			Dim networkUtc As Date = New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).
				AddSeconds(CDbl(secondsSince1900)).
				AddSeconds(fraction / 4294967296.0)
			' The midpoint of the round trip stands in for the moment the server stamped the
			' reply. A request sent at 12:00:00.000 with a reply at 12:00:00.080 gives
			' 12:00:00.040.
			Dim localMidpoint As Date = requestUtc.AddTicks((receivedUtc - requestUtc).Ticks \ 2L)

			Return New SntpResult With {
				.Server = server,
				.NetworkUtc = networkUtc,
				.LocalUtc = localMidpoint,
				.ReceivedUtc = receivedUtc
			}
		End Using
	End Function
End Class
