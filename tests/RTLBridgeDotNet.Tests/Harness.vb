Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Starts the rtl_tcp stand-in and the bridge window, and talks to the bridge as its clients do.
''' </summary>
Friend Class Harness
    Implements IDisposable

    Friend ReadOnly RtlPort As Integer = FreePort()
    Friend Window As Form1
    Private ReadOnly lines As New List(Of String)
    Private ReadOnly standIn As Process

    Friend Sub New()
        standIn = Process.Start(New ProcessStartInfo("mono", $"RtlTcp.exe {RtlPort} 250000") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        AddHandler standIn.OutputDataReceived, Sub(sender, e)
                                                  SyncLock lines
                                                      If e.Data IsNot Nothing Then lines.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        standIn.BeginOutputReadLine()
        WaitFor(Function() Printed("listening"))
    End Sub

    ''' <summary>Whether the stand-in printed a line holding the text.</summary>
    Friend Function Printed(text As String) As Boolean
        SyncLock lines
            Return lines.Any(Function(line) line.Contains(text))
        End SyncLock
    End Function

    ''' <summary>Opens the window on the stand-in (or another rtl_tcp port) and a free RSS port.</summary>
    Friend Function Open(Optional rtlTcpPort As Integer = 0) As Form1
        ' As Application.Run does, so the window's awaits resume on this thread.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Window = New Form1()
        Window.nudRtlPort.Value = If(rtlTcpPort = 0, RtlPort, rtlTcpPort)
        Window.nudRssPort.Value = FreePort()
        Window.Show()
        WaitFor(Function() Window.lblStatus.Text <> "")
        Return Window
    End Function

    Friend Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim clock = Stopwatch.StartNew()
        While Not condition()
            If clock.Elapsed.TotalSeconds > 10 Then Throw New TimeoutException()
            Pump(0.01)
        End While
    End Sub

    ''' <summary>Lets the window handle its messages for a while.</summary>
    Friend Shared Sub Pump(seconds As Double)
        Dim clock = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            Thread.Sleep(10)
        Loop While clock.Elapsed.TotalSeconds < seconds
    End Sub

    Friend Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Connects to the RSS port and reads the preamble, up to its fourth "|".</summary>
    Friend Function ConnectRss(ByRef preamble As String) As TcpClient
        Return ConnectRss(CInt(Window.nudRssPort.Value), preamble)
    End Function

    Friend Shared Function ConnectRss(port As Integer, ByRef preamble As String) As TcpClient
        Dim client As New TcpClient("127.0.0.1", port) With {.ReceiveTimeout = 10000}
        Dim text As New StringBuilder()
        While text.ToString().Count(Function(c) c = "|"c) < 4
            text.Append(ChrW(client.GetStream().ReadByte()))
        End While
        preamble = text.ToString()
        Return client
    End Function

    ''' <summary>
    ''' Reads one sweep and returns it by channel, as 003 does: the wire runs from the top channel
    ''' down, two big-endian bytes each, then FE FE.
    ''' </summary>
    Friend Shared Function ReadSweep(client As TcpClient, channels As Integer) As Integer()
        Dim bytes(channels * 2 + 1) As Byte, pos As Integer
        While pos < bytes.Length
            Dim count = client.GetStream().Read(bytes, pos, bytes.Length - pos)
            If count = 0 Then Throw New IO.EndOfStreamException()
            pos += count
        End While
        Assert.Equal(New Byte() {&HFE, &HFE}, bytes.Skip(channels * 2).ToArray())
        Return Enumerable.Range(0, channels).Select(Function(ch) bytes((channels - 1 - ch) * 2) * 256 + bytes((channels - 1 - ch) * 2 + 1)).ToArray()
    End Function

    ''' <summary>Reads one SkyPipe message, up to its 0xFF.</summary>
    Friend Shared Function ReadMessage(client As TcpClient) As String
        Dim text As New StringBuilder(), value As Integer = client.GetStream().ReadByte()
        While value <> &HFF
            If value < 0 Then Throw New IO.EndOfStreamException()
            text.Append(ChrW(value))
            value = client.GetStream().ReadByte()
        End While
        Return text.ToString()
    End Function

    Friend Shared Sub Send(client As TcpClient, ParamArray commands As String())
        Dim bytes = commands.SelectMany(Function(c) Encoding.ASCII.GetBytes(c).Concat({CByte(&HFF)})).ToArray()
        client.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing stops the bridge first: a timeout here is a window that does not close.
        Window?.Close()
        If Window IsNot Nothing Then WaitFor(Function() Window.IsDisposed)
        standIn.Kill()
        standIn.WaitForExit()
    End Sub
End Class
