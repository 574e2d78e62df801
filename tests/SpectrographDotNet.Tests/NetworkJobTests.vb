Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports SpectrographDotNet

''' <summary>
''' One test per job of Server mode, Client mode, New Client Window and the server directory, run as
''' their user would: the window's menus and buttons, the server-list dialog, a receiver on loopback
''' and the directory stand-in (stubs/ServerDirectory).
''' </summary>
Public Class NetworkJobTests

    ''' <summary>
    ''' Server mode is started on a receiver fed by RssSource, with a limit of one client. The test
    ''' then checks three things: a client that resets is dropped, the first real client gets the
    ''' commands and a sweep, and a second client is refused while the first is connected.
    ''' </summary>
    <Fact>
    Public Sub ServerModeServesTheObservationUpToTheClientLimitAndStopsWhenLeft()
        ' The ReportingContext is created last, after the window exists, and becomes the thread's
        ' context. Its Thrown list shows whether any work posted to the window failed.
        Using source As New RssSource(29711), form = Ui.Open(New SpectrographOptions With {
                .ReceiverName = "Network Stream", .NetworkStreamPort = 29711, .ServerPort = 29712, .MaximumServerClients = 1, .ObservatoryName = "Test Hill"}),
              posted As New ReportingContext()
            Ui.Menu(form, "Mode", "Server")
            ' Pressing the start button in Server mode connects to the receiver on 29711 and opens
            ' the server on 29712. liveConnectionActive turns true once the receiver link is up.
            Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
            Ui.WaitFor(Function() Ui.Field(Of Boolean)(form, "liveConnectionActive"))
            ' A client that resets at once is dropped, and the next one is served.
            Using reset As New TcpClient("127.0.0.1", 29712) With {.LingerState = New LingerOption(True, 0)}
            End Using
            ' The read stops once the sweep marker has arrived plus 408 more characters. That is
            ' the 4 marker characters plus 404 sweep characters: 200 channels times 2 bytes, then
            ' 4 FF.
            Using first As New TcpClient("127.0.0.1", 29712)
                Dim text = Net.Receive(first, Function(sofar) sofar.IndexOf(Net.SweepStart, StringComparison.Ordinal) >= 0 AndAlso sofar.Length >= sofar.IndexOf(Net.SweepStart, StringComparison.Ordinal) + 408)
                ' Each command is framed by Net.Command and must appear somewhere in what the
                ' server sent before or around the first sweep. The pieces are split in two only
                ' so the number and its value read apart.
                For Each command As String In {"2005" & "20", "2006" & "30", "2007" & "200", "1011" & "Test Hill", "2031", "2010"}
                    Assert.Contains(Net.Command(command), text, StringComparison.Ordinal)
                Next
                ' Highest channel first (1199 = 04 AF), the lowest (4095 = 0F FF) last, then four FF.
                Dim sweep = text.Substring(text.IndexOf(Net.SweepStart, StringComparison.Ordinal) + 4, 404)
                Assert.Equal(ChrW(&H4) & ChrW(&HAF), sweep.Substring(0, 2))
                ' Channel 0 carries 4095, which is 0F FF, at positions 398 and 399. The four FF at
                ' 400 to 403 follow it, so the six characters are 0F and then five FF.
                Assert.Equal(ChrW(&HF) & New String(ChrW(&HFF), 5), sweep.Substring(398, 6))
                Using second As New TcpClient("127.0.0.1", 29712)
                    ' The done callback never says stop, so this returns only when the server
                    ' closes the socket. An empty result means the second client got nothing
                    ' before being closed. If it were left open, the 10 s read timeout would throw
                    ' instead.
                    Assert.Equal("", Net.Receive(second, Function(sofar) False))
                End Using
            End Using
            ' Leaving Server mode must stop the listener. After that, a new connection to 29712 is
            ' refused with a SocketException.
            Ui.Menu(form, "Mode", "Stand Alone")
            Ui.WaitFor(Function() Not Ui.Field(Of RssLegacyServer)(form, "legacyServer").IsListening)
            Assert.Throws(Of SocketException)(Sub()
                                                     Dim refused As New TcpClient("127.0.0.1", 29712)
                                                 End Sub)
            ' Stops the live receiver connection before the window is disposed, so RssSource's
            ' connection ends with it.
            Net.StopLive(form)
            Assert.Empty(posted.Thrown)
        End Using
    End Sub

    ''' <summary>
    ''' A loopback RssLegacyServer plays the remote station. The window joins it through the Client
    ''' dialog, and the test checks three results: the recording, the banner, and the private server
    ''' list entry.
    ''' </summary>
    <Fact>
    Public Sub ClientModeRecordsTheRemoteObservationKeepsItAndAddsTheTypedServer()
        Using server As New RssLegacyServer(), form = Ui.Open(New SpectrographOptions With {.SaveClientSessions = True})
            server.StartAsync(29713).Wait()
            ' The metadata sent with the preamble carries the observatory name and two banner
            ' lines. The assertions below expect these to show up in the recording header and the
            ' window's banner.
            server.SetObservation(New RssPreamble With {.CenterFrequencyHz = 25000000.0, .SpanHz = 10000000.0, .ChannelCount = 200, .ReceiverCount = 1, .MaximumValue = 4095},
                                  New SpectrographOptions With {.ObservatoryName = "Remote Hill", .ReceiverName = "Network Stream"}, "Remote banner one", "Remote banner two")
            ' A Forms timer ticks on the window's thread, so sweeps keep arriving every 50 ms
            ' while Ui.WaitFor runs. Broadcasts made before the client connects go to no one.
            Using sweeps As New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
                AddHandler sweeps.Tick, Sub() server.BroadcastSweep(New RssSweepEventArgs(0, {Net.Sweep()}))
                ' Ui.Answering opens the Client dialog from the menu and fills it from inside the
                ' callback. The typed address is what gets added to the private list.
                Ui.Answering(Sub() Ui.Menu(form, "Mode", "Client"), Sub(dialog)
                                                                       Ui.Field(Of ComboBox)(dialog, "privateAddress").Text = "127.0.0.1:29713"
                                                                       Ui.Field(Of Button)(dialog, "connectButton").PerformClick()
                                                                   End Sub)
                Ui.WaitFor(Function() If(Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder")?.SweepCount, 0) >= 5)
            End Using
            Dim recording = Ui.Field(Of LiveSpsRecorder)(form, "liveRecorder").FilePath
            Assert.Equal("Remote banner one", Ui.Field(Of Label)(form, "bannerLine1").Text)
            ' Two windows follow Disconnect here: the FITS question and the server list opened
            ' within it. Disconnecting also closes the recording, so its header can be read
            ' afterwards.
            Net.Disconnect(form, windows:=2)
            Assert.Equal("Remote Hill", SpsFileReader.Inspect(recording).Header.LocalName.Trim())
            ' A typed server is stored as name|address, and with no name given the host is used as
            ' the name.
            Assert.Contains("127.0.0.1|127.0.0.1:29713", File.ReadAllLines(Path.Combine(Ui.Scratch, "SpecData", "private_server_list.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub PublishedServerIsListedPickedInANewClientWindowAndLoggedOut()
        Using directory As New DirectoryStandIn(29714), source As New RssSource(29715), form = Ui.Open(New SpectrographOptions With {
                .ReceiverName = "Network Stream", .NetworkStreamPort = 29715, .ServerPort = 29716, .ObservatoryName = "Test Hill", .Location = "Loopback",
                .MakeServerPublic = True, .ServerPublicAddress = "127.0.0.1", .ServerDirectoryUrl = directory.Url, .SaveClientSessions = False})
            Ui.Menu(form, "Mode", "Server")
            Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
            Ui.WaitFor(Function() directory.Output.Contains("action=login&port=29716&calling_ip=127.0.0.1&name=Test%20Hill"))
            ' The publish timer is shortened so a refresh happens within the wait that follows.
            Ui.Field(Of Windows.Forms.Timer)(form, "serverPublishTimer").Interval = 200
            Ui.WaitFor(Function() directory.Output.Contains("refreshed successfully"))
            ' windows:=2 because the menu opens a second Form1 as well as the server dialog. The
            ' callback returns early for the Form1 and handles only the dialog.
            Ui.Answering(Sub() Ui.Menu(form, "File", "New Client Window"), Sub(window)
                                                                               If TypeOf window IsNot RemoteServerDialog Then Return
                                                                               Dim list = Ui.Field(Of ListView)(window, "publishedList")
                                                                               Try
                                                                                   Ui.WaitFor(Function() list.Items.Count > 0, 10)
                                                                                   list.Items(0).Selected = True
                                                                                   Ui.Field(Of Button)(window, "connectButton").PerformClick()
                                                                               Finally
                                                                                   If window.Visible Then window.Close()
                                                                               End Try
                                                                           End Sub, windows:=2)
            ' The new client window is whichever Form1 is not the server window. Single fails if
            ' there is not exactly one.
            Using client = Application.OpenForms.OfType(Of Form1)().Single(Function(window) window IsNot form)
                Ui.WaitFor(Function() If(Ui.Field(Of LiveSpsRecorder)(client, "liveRecorder")?.SweepCount, 0) >= 3)
                Dim recording = Ui.Field(Of LiveSpsRecorder)(client, "liveRecorder").FilePath
                ' Only the server list follows Disconnect here, with no FITS question. With
                ' SaveClientSessions off, the recording file no longer exists after Disconnect.
                Net.Disconnect(client, windows:=1)
                Assert.False(File.Exists(recording))
                client.Close()
            End Using
            Ui.Menu(form, "Mode", "Stand Alone")
            Ui.WaitFor(Function() directory.Output.Contains("Test Hill at 127.0.0.1:29716 logged out"))
            ' Once the server has logged out, the directory's list holds no entries: just the
            ' prefix and one line break.
            Assert.Equal("iGETSERVERLIST =<br>", New WebClient().DownloadString(directory.Url))
            Net.StopLive(form)
        End Using
    End Sub

    ''' <summary>
    ''' A pre-written private list and a directory URL on a port with no listener. The Client dialog
    ''' must report the failure and still offer the private entry.
    ''' </summary>
    <Fact>
    Public Sub DirectoryThatDoesNotAnswerLeavesThePrivateListUsable()
        Dim listPath = Path.Combine(Ui.Scratch, "SpecData", "private_server_list.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(listPath))
        File.WriteAllLines(listPath, {"My Observatory|127.0.0.1:29717"})
        Using form = Ui.Open(New SpectrographOptions With {.ServerDirectoryUrl = "http://127.0.0.1:29718/cgi-bin/specpipe.cgi"})
            ' Both values are copied out before the dialog closes, so the assertions run after
            ' Answering has returned.
            Dim status = "", offered = ""
            Ui.Answering(Sub() Ui.Menu(form, "Mode", "Client"), Sub(dialog)
                                                                   Dim label = Ui.Field(Of Label)(dialog, "statusLabel")
                                                                   Try
                                                                       Ui.WaitFor(Function() label.Text.StartsWith("Unable"), 10)
                                                                   Finally
                                                                       ' Taken in Finally so the values are read even when
                                                                       ' the status never changes within 10 s. Closing the
                                                                       ' dialog also unblocks Answering.
                                                                       status = label.Text : offered = Ui.Field(Of ComboBox)(dialog, "privateAddress").Text
                                                                       dialog.Close()
                                                                   End Try
                                                               End Sub)
            Assert.StartsWith("Unable to retrieve published servers. Private servers remain available.", status)
            ' The dialog offers the first private entry's address, not its name.
            Assert.Equal("127.0.0.1:29717", offered)
        End Using
    End Sub

End Class

''' <summary>Rules the network jobs rest on.</summary>
Public Class NetworkRuleTests

    <Fact>
    Public Sub TwoReceiverSweepsReachTheClientAsSent()
        ' The server sends receiver code 5 for two receivers and interleaves them per channel,
        ' highest channel first; the client must read both back in ascending order.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Using server As New RssLegacyServer(), client As New RssRemoteClient()
            server.StartAsync(29721).Wait()
            server.SetObservation(New RssPreamble With {.CenterFrequencyHz = 25000000.0, .SpanHz = 10000000.0, .ChannelCount = 3, .ReceiverCount = 2, .MaximumValue = 4095},
                                  New SpectrographOptions(), "", "")
            Dim preamble As RssPreamble = Nothing, received As RssSweepEventArgs = Nothing
            AddHandler client.PreambleReceived, Sub(value, metadata) preamble = value
            AddHandler client.SweepReceived, Sub(sender, e) received = e
            Dim connecting = client.ConnectAsync("127.0.0.1", 29721, "")
            Ui.WaitFor(Function() connecting.IsCompleted AndAlso preamble IsNot Nothing)
            ' 255 is 00 FF, 65279 is FE FF and 4095 is 0F FF. These values put FE and FF bytes
            ' inside the sweep data, and they must still come back unchanged.
            Dim sent = {New UShort() {1, 2, 4095}, New UShort() {255, 65279, 6}}
            server.BroadcastSweep(New RssSweepEventArgs(1, sent))
            Ui.WaitFor(Function() received IsNot Nothing)
            Assert.Equal(2, preamble.ReceiverCount)
            ' The low frequency is derived as center minus half the span: 25 000 000 − 10 000 000
            ' / 2 = 20 000 000.
            Assert.Equal(20000000.0, preamble.LowFrequencyHz)
            Assert.Equal(sent, received.ReceiverValues)
        End Using
    End Sub

    ''' <summary>
    ''' The directory expires entries after 1 s, but the server refreshes only every 1.5 s. So a
    ''' refresh finds the server gone, and it must register again instead of failing.
    ''' </summary>
    <Fact>
    Public Sub ServerTheDirectoryDroppedLogsInAgainOnItsNextRefresh()
        Using directory As New DirectoryStandIn(29724, expirySeconds:=1), source As New RssSource(29725), form = Ui.Open(New SpectrographOptions With {
                .ReceiverName = "Network Stream", .NetworkStreamPort = 29725, .ServerPort = 29726, .ObservatoryName = "Test Hill",
                .MakeServerPublic = True, .ServerPublicAddress = "127.0.0.1", .ServerDirectoryUrl = directory.Url})
            Ui.Menu(form, "Mode", "Server")
            Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick()
            Ui.WaitFor(Function() directory.Output.Contains("registered successfully"))
            Ui.Field(Of Windows.Forms.Timer)(form, "serverPublishTimer").Interval = 1500
            Ui.WaitFor(Function() directory.Output.Contains("is not registered"))
            ' Splitting on the phrase gives 3 parts when it appears twice: the first login plus
            ' the login again after being dropped.
            Ui.WaitFor(Function() directory.Output.Split({"registered successfully"}, StringSplitOptions.None).Length = 3)
            Assert.Contains("Test Hill", New WebClient().DownloadString(directory.Url))
            ' Being dropped and logging back in must not be logged as a publication failure.
            Assert.DoesNotContain("Server publication failed", Ui.LogText())
            Ui.Menu(form, "Mode", "Stand Alone")
            Net.StopLive(form)
        End Using
    End Sub

    <Fact>
    Public Sub ServerListsKeepOneEntryPerAddressAndSkipWhatIsNotAServer()
        ' The response mixes the forms <br>, <br/> and <br /> and a CRLF between entries. Each
        ' entry is time|ip|port|name|text, with optional latitude and longitude after.
        Dim published = RemoteServerDirectory.ParsePublishedResponse(
            "iGETSERVERLIST =1700000000|10.0.0.1|3627|One|First<br/>1700000001|10.0.0.1|3627|Again|Repeat<br />" & vbCrLf &
            "1700000002|10.0.0.2|0|Bad|Port<br>x|10.0.0.3|3628|Three|No time|51.5|-0.1<br>")
        Assert.Equal({"One 10.0.0.1:3627", "Three 10.0.0.3:3628"}, published.Select(Function(server) server.Name & " " & server.Address))
        Assert.Null(published(1).PublishedAtUtc)
        Assert.Equal(51.5, published(1).Latitude)

        ' A fresh directory for each run, so the list starts empty and Load returns only what is
        ' added here.
        Dim options As New SpectrographOptions With {.DataDirectory = Path.Combine(Ui.Scratch, "lists-" & Guid.NewGuid().ToString("N"))}
        Dim typed As RemoteServerInfo = Nothing
        ' An address needs a host and a port, and the port must be a whole number in range, so
        ' 65536 fails.
        For Each wrong In {"host", ":8888", "host:", "host:65536", "host:x"}
            Assert.False(PrivateServerList.TryParseAddress(wrong, typed))
        Next
        Assert.True(PrivateServerList.TryParseAddress(" tcp://Rss.Example:8888 ", typed))
        PrivateServerList.Add(options, typed)
        PrivateServerList.Add(options, New RemoteServerInfo With {.Host = "rss.example", .Port = 8888})
        ' Adding the same host and port again with the host in other case leaves the single first
        ' entry. That entry's name is the host as first typed.
        Assert.Equal({"Rss.Example|Rss.Example:8888"}, PrivateServerList.Load(options).Select(Function(server) server.Name & "|" & server.Address))
    End Sub

End Class

''' <summary>Drives the window's network jobs.</summary>
Friend NotInheritable Class Net

    ''' <summary>
    ''' The four characters that begin each sweep on the server's wire, as decoded by Receive.
    ''' </summary>
    Friend Shared ReadOnly SweepStart As String = New String(ChrW(&HFE), 2) & New String(ChrW(&HFD), 2)

    ''' <summary>200 channels, channel c at 1000 + c, the lowest at 4095 (0F FF on the wire, next to the FF terminator).</summary>
    Friend Shared Function Sweep() As UShort()
        ' Channel 0 is set to 4095 so that the last pair on the wire, 0F FF, sits next to the FF
        ' terminator. The assertion in the server test checks that boundary.
        Return Enumerable.Range(0, 200).Select(Function(channel) CUShort(If(channel = 0, 4095, 1000 + channel))).ToArray()
    End Function

    Friend Shared Function Command(text As String) As String
        ' Wraps a command's text in the same framing the server uses: two FE and two FC before it,
        ' two FF after.
        Return New String(ChrW(&HFE), 2) & New String(ChrW(&HFC), 2) & text & New String(ChrW(&HFF), 2)
    End Function

    ''' <summary>Reads (off the window's thread, which keeps running) until done says so or the server closes; bytes as Latin-1 text.</summary>
    Friend Shared Function Receive(client As TcpClient, done As Func(Of String, Boolean)) As String
        Dim received As New StringBuilder()
        ' A stalled server makes Read throw after 10 s. That ends the task with a fault, which
        ' reading.Wait then rethrows into the test.
        client.ReceiveTimeout = 10000
        Dim reading = Task.Run(Sub()
                                   Dim buffer(65535) As Byte
                                   Do
                                       Dim count = client.GetStream().Read(buffer, 0, buffer.Length)
                                       If count = 0 Then Exit Do
                                       ' Code page 28591 maps each byte to the character of the
                                       ' same value, so ChrW comparisons in the tests match the
                                       ' raw bytes.
                                       received.Append(Encoding.GetEncoding(28591).GetString(buffer, 0, count))
                                   Loop Until done(received.ToString())
                               End Sub)
        ' Waiting through Ui.WaitFor keeps the window's thread working while the task reads. Wait
        ' afterwards passes on any exception from the read.
        Ui.WaitFor(Function() reading.IsCompleted, 20)
        reading.Wait()
        Return received.ToString()
    End Function

    ''' <summary>
    ''' Presses Disconnect and answers what follows, newest first since the server list opens inside
    ''' the FITS question: the question with No, the list by closing it.
    ''' </summary>
    Friend Shared Sub Disconnect(form As Form1, windows As Integer)
        Dim answered As New HashSet(Of Form)
        ' OpenForms lists windows in opening order, so LastOrDefault picks the newest visible FITS
        ' question or server dialog. That is the one that must be answered first.
        Dim pending = Function() Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(window) window.Visible AndAlso (TypeOf window Is RemoteServerDialog OrElse window.Text = "FITS Export"))
        Using poll As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
            ' The poll timer runs on the window's thread, so it still answers dialogs that are
            ' shown modally after the click.
            AddHandler poll.Tick, Sub()
                                      Dim newest = pending()
                                      If newest Is Nothing Then Return
                                      answered.Add(newest) : Decline(newest)
                                  End Sub
            Ui.Field(Of Button)(form, "clientDisconnectButton").PerformClick()
            ' The HashSet counts each window once even if several ticks see it. The wait ends once
            ' the expected number has been answered and nothing is left open.
            Ui.WaitFor(Function() answered.Count >= windows AndAlso pending() Is Nothing)
        End Using
    End Sub

    Friend Shared Sub StopLive(form As Form1)
        ' Pressing the start button again ends the live connection. Any window this opens goes to
        ' Decline.
        Ui.Answering(Sub() Ui.Field(Of Button)(form, "localRadioStartButton").PerformClick(), AddressOf Decline)
    End Sub

    Private Shared Sub Decline(window As Form)
        ' The FITS question is answered No by its button. Any other window is simply closed.
        If window.Text = "FITS Export" Then Ui.Control(Of Button)(window, "No").PerformClick() Else window.Close()
    End Sub

End Class

''' <summary>
''' The window thread's context while it lives, keeping what the work posted to it throws: Windows
''' reports that as an unhandled exception, Mono's WindowsFormsSynchronizationContext drops it.
''' </summary>
Friend NotInheritable Class ReportingContext
    Inherits SynchronizationContext
    Implements IDisposable

    ''' <summary>
    ''' Created before AutoInstall is turned off. It is the real context that posted work runs on,
    ''' and it is put back on Dispose.
    ''' </summary>
    Private ReadOnly window As New WindowsFormsSynchronizationContext()
    Friend ReadOnly Thrown As New List(Of Exception)

    Friend Sub New()
        ' Else each new control puts Windows Forms' own context back.
        WindowsFormsSynchronizationContext.AutoInstall = False
        SetSynchronizationContext(Me)
    End Sub

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        ' Every posted callback still runs on the window's thread. An exception from it is kept in
        ' Thrown instead of being thrown from the message loop.
        window.Post(Sub()
                        Try
                            d(state)
                        Catch ex As Exception
                            Thrown.Add(ex)
                        End Try
                    End Sub, Nothing)
    End Sub

    ''' <summary>
    ''' Undoes the constructor, so later tests get Windows Forms' usual behavior and the real
    ''' context back.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        WindowsFormsSynchronizationContext.AutoInstall = True
        SetSynchronizationContext(window)
    End Sub

End Class

''' <summary>A receiver on loopback serving the plain RSS stream of Net.Sweep every 50 ms to one connection.</summary>
Friend NotInheritable Class RssSource
    Implements IDisposable

    Private ReadOnly listener As TcpListener
    Private running As Boolean = True

    Public Sub New(port As Integer)
        listener = New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' A background thread, so a test that never disposes the source does not keep the process
        ' alive.
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        Try
            ' Only one connection is ever accepted. A second client can connect to the listener
            ' but is never served.
            Using client = listener.AcceptTcpClient()
                Dim stream = client.GetStream()
                Dim preamble = Encoding.ASCII.GetBytes("F 25000000|S 10000000|O 0|C 200|")
                stream.Write(preamble, 0, preamble.Length)
                Dim values = Net.Sweep()
                ' Each value is written high byte first, starting from the highest channel (index
                ' 199). Two FE end the packet, making 402 bytes per sweep.
                Dim packet = Enumerable.Range(0, 200).SelectMany(Function(k) {CByte(values(199 - k) >> 8), CByte(values(199 - k) And &HFF)}).Concat({CByte(&HFE), CByte(&HFE)}).ToArray()
                While running
                    stream.Write(packet, 0, packet.Length)
                    Thread.Sleep(50)
                End While
            End Using
        Catch ex As Exception
            ' The listener was stopped or the window went away.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener also makes a pending AcceptTcpClient throw, which Serve catches. A
        ' connected client sees the loop end after at most one more write.
        running = False
        listener.Stop()
    End Sub

End Class

''' <summary>stubs/ServerDirectory run as its own program on a loopback port; its console lines are collected.</summary>
Friend NotInheritable Class DirectoryStandIn
    Implements IDisposable

    Private ReadOnly running As Process
    Private ReadOnly lines As New StringBuilder()
    Public ReadOnly Url As String

    Public Sub New(port As Integer, Optional expirySeconds As Integer = 600)
        Url = $"http://127.0.0.1:{port}/cgi-bin/specpipe.cgi"
        Dim exe = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "ServerDirectory", "bin", "Debug", "net48", "ServerDirectory.exe"))
        running = New Process With {.StartInfo = New ProcessStartInfo("mono", $"""{exe}"" {port} {expirySeconds}") With {.UseShellExecute = False, .RedirectStandardOutput = True}}
        ' Output lines arrive on another thread, so the builder is locked both here and in Output.
        AddHandler running.OutputDataReceived, Sub(sender, e)
                                                   SyncLock lines
                                                       lines.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        running.Start()
        running.BeginOutputReadLine()
        Ui.WaitFor(Function() Output.Contains("Server directory stand-in at"), 20)
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock lines
                Return lines.ToString()
            End SyncLock
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        running.Kill()
        running.WaitForExit()
        running.Dispose()
    End Sub

End Class
