' Stand-in for the server directory web service at SpectrographDotNet's ServerDirectoryUrl. An
' HttpListener on 127.0.0.1 answers any path. With ?action=login|refresh|logout&port=&calling_ip=
' (login also &name=&desc=) it keeps the list of servers that logged in, as Form1.ServerPublication.vb
' PublishServerAsync and UnpublishServer send them: replies hold "registered successfully",
' "refreshed successfully" or "not registered", the words that code looks for. Without an action it
' returns that list as RemoteServerDirectory.ParsePublishedResponse reads it: "iGETSERVERLIST ="
' then records "unix|host|port|name|description" parted by <br>, newest first. A server not
' refreshed within the expiry time is dropped. Arguments: [port [expiry seconds]], defaults 8080, 600.
Imports System.Globalization
Imports System.Net
Imports System.Text

Module Program
    Private Class Entry
        Public Host As String
        Public Port As Integer
        Public Name As String
        Public Description As String
        Public LastSeenUtc As DateTime
    End Class

    Private ReadOnly servers As New Dictionary(Of String, Entry)(StringComparer.OrdinalIgnoreCase)

    Function Main(args As String()) As Integer
        Try
            Dim port = If(args.Length > 0, Integer.Parse(args(0), CultureInfo.InvariantCulture), 8080)
            Dim expiry = TimeSpan.FromSeconds(If(args.Length > 1, Double.Parse(args(1), CultureInfo.InvariantCulture), 600))
            Dim listener As New HttpListener()
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Console.WriteLine($"Server directory stand-in at http://127.0.0.1:{port}/ (entries expire after {expiry.TotalSeconds} s).")
            Do
                Dim context = listener.GetContext()
                Dim status = 200
                Dim reply As String
                Try
                    reply = Answer(context.Request, expiry, status)
                Catch ex As Exception
                    status = 400
                    reply = ex.Message
                End Try
                Console.WriteLine($"{context.Request.RemoteEndPoint} {context.Request.Url.PathAndQuery} -> {status} {reply}")
                Dim body = Encoding.UTF8.GetBytes(reply)
                context.Response.StatusCode = status
                context.Response.ContentType = "text/html; charset=utf-8"
                context.Response.ContentLength64 = body.Length
                context.Response.OutputStream.Write(body, 0, body.Length)
                context.Response.Close()
            Loop
        Catch ex As Exception
            Console.Error.WriteLine("Server directory stand-in: " & ex.Message)
            Return 1
        End Try
    End Function

    Private Function Answer(request As HttpListenerRequest, expiry As TimeSpan, ByRef status As Integer) As String
        Dim query = ParseQuery(request.Url.Query)
        Dim now = DateTime.UtcNow
        For Each stale In servers.Where(Function(pair) now - pair.Value.LastSeenUtc > expiry).Select(Function(pair) pair.Key).ToList()
            servers.Remove(stale)
        Next
        Dim action = If(query.ContainsKey("action"), query("action").ToLowerInvariant(), "")
        If action.Length = 0 Then
            Dim records = servers.Values.OrderByDescending(Function(item) item.LastSeenUtc).Select(
                Function(item) String.Join("|", CLng((item.LastSeenUtc - New DateTime(1970, 1, 1)).TotalSeconds).ToString(CultureInfo.InvariantCulture),
                                           item.Host, item.Port.ToString(CultureInfo.InvariantCulture), item.Name, item.Description))
            Return "iGETSERVERLIST =" & String.Join("<br>", records) & "<br>"
        End If

        Dim port As Integer
        If Not query.ContainsKey("port") OrElse Not Integer.TryParse(query("port"), port) OrElse port < 1 OrElse port > 65535 Then
            Throw New ArgumentException("A port from 1 to 65535 is required.")
        End If
        Dim host = If(query.ContainsKey("calling_ip") AndAlso query("calling_ip").Trim().Length > 0, query("calling_ip").Trim(), request.RemoteEndPoint.Address.ToString())
        Dim key = $"{host}:{port}"
        Dim known As Entry = Nothing
        servers.TryGetValue(key, known)
        Select Case action
            Case "login"
                ' A bar would split the record in the list, so it becomes a space.
                servers(key) = New Entry With {.Host = host, .Port = port, .LastSeenUtc = now,
                    .Name = If(query.ContainsKey("name"), query("name"), host).Replace("|", " "),
                    .Description = If(query.ContainsKey("desc"), query("desc"), "").Replace("|", " ")}
                Return $"Server {servers(key).Name} at {key} registered successfully."
            Case "refresh"
                If known Is Nothing Then Return $"Server {key} is not registered."
                known.LastSeenUtc = now
                Return $"Server {known.Name} at {key} refreshed successfully."
            Case "logout"
                If known Is Nothing Then Return $"Server {key} is not registered."
                servers.Remove(key)
                Return $"Server {known.Name} at {key} logged out."
        End Select
        status = 400
        Return $"Unknown action {action}."
    End Function

    Private Function ParseQuery(query As String) As Dictionary(Of String, String)
        Dim values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each part In query.TrimStart("?"c).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim pieces = part.Split({"="c}, 2)
            values(Uri.UnescapeDataString(pieces(0).Replace("+", " "))) = If(pieces.Length = 2, Uri.UnescapeDataString(pieces(1).Replace("+", " ")), "")
        Next
        Return values
    End Function
End Module
