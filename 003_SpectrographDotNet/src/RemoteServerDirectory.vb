Imports System.Globalization
Imports System.Net.Http

''' <summary>
''' Fetches the directory of servers that have registered online. A directory
''' document is a plain-text list of published records, introduced by
''' <c>iGETSERVERLIST =</c>, the records separated by HTML break tags, each
''' record <c>unix|host|port|name|description|latitude|longitude</c>.
''' </summary>
Public Class RemoteServerDirectory

    ''' <summary>
    ''' One client is shared by all calls so that connections are reused.
    ''' </summary>
    Private Shared ReadOnly client As HttpClient = CreateHttpClient()

    Private Shared Function CreateHttpClient() As HttpClient
        Dim newClient As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(15)}

        newClient.DefaultRequestHeaders.UserAgent.ParseAdd("CaldaTra-Spectrograph-DotNet/1.0")
        newClient.DefaultRequestHeaders.Accept.ParseAdd("text/html, text/plain;q=0.9, */*;q=0.8")

        Return newClient
    End Function

    ''' <summary>
    ''' Parses a directory response into the list of distinct servers it
    ''' lists. Servers are reported once each: the same host and port may
    ''' publish from several places or over several runs, but the directory
    ''' offers one entry per server.
    ''' </summary>
    Public Shared Function ParsePublishedResponse(response As String) As List(Of RemoteServerInfo)
        Dim servers As New List(Of RemoteServerInfo)()

        ' Break tags split only in these exact spellings. CRLF is removed first so that a
        ' record wrapped across lines rejoins.
        Dim records As String() = Text.RegularExpressions.Regex.Replace(response, Text.RegularExpressions.Regex.Escape("iGETSERVERLIST ="), "", Text.RegularExpressions.RegexOptions.IgnoreCase).Replace(vbCrLf, "").Split(New String() {"<br>", "<br/>", "<br />"}, StringSplitOptions.RemoveEmptyEntries)

        For Each record As String In records
            Dim parts As String() = record.Trim().Split("|"c)
            Dim port As Integer

            ' A record with fewer than five fields, or with a port that is not a number from 1
            ' to 65535, is dropped whole.
            If parts.Length >= 5 AndAlso Integer.TryParse(parts(2).Trim(), port) AndAlso port >= 1 AndAlso port <= 65535 Then
                Dim server As New RemoteServerInfo() With {
                    .Host = parts(1).Trim(),
                    .Port = port,
                    .Name = parts(3).Trim(),
                    .Description = parts(4).Trim()
                }

                Dim publishedSeconds As Double
                If Double.TryParse(parts(0).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, publishedSeconds) Then
                    Try
                        ' CLng rounds half to even, so 100.5 becomes 100. An out-of-range
                        ' value throws, and the time stays unknown.
                        server.PublishedAtUtc = DateTimeOffset.FromUnixTimeSeconds(CLng(publishedSeconds)).UtcDateTime
                    Catch
                        ' an implausible timestamp is simply left unknown
                    End Try
                End If

                Dim coordinate As Double
                ' Latitude and longitude are optional and stay unset when missing or
                ' unparsable.
                If parts.Length > 5 AndAlso Double.TryParse(parts(5), NumberStyles.Float, CultureInfo.InvariantCulture, coordinate) Then server.Latitude = coordinate
                If parts.Length > 6 AndAlso Double.TryParse(parts(6), NumberStyles.Float, CultureInfo.InvariantCulture, coordinate) Then server.Longitude = coordinate

                If server.Host.Length > 0 Then servers.Add(server)
            End If
        Next

        ' Grouping is by Address, ignoring case. The first record in response order is kept.
        Return servers.GroupBy(Function(item As RemoteServerInfo) item.Address, StringComparer.OrdinalIgnoreCase).Select(Function(group As IGrouping(Of String, RemoteServerInfo)) group.First()).ToList()
    End Function

    ''' <summary>
    ''' Downloads and parses the directory of published servers at the given
    ''' address. Throws an exception on any transport or HTTP error so the
    ''' caller can report the problem.
    ''' </summary>
    Public Async Function GetPublishedServersAsync(directoryUrl As String, cancellationToken As Threading.CancellationToken) As Task(Of List(Of RemoteServerInfo))
        Using response As HttpResponseMessage = Await client.GetAsync(directoryUrl, HttpCompletionOption.ResponseContentRead, cancellationToken)
            Dim text As String = Await response.Content.ReadAsStringAsync()

            ' A non-success status throws before parsing, so an error body is never read as a
            ' server list.
            If Not response.IsSuccessStatusCode Then Throw New HttpRequestException($"Directory request returned HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}).")

            Return ParsePublishedResponse(text)
        End Using
    End Function

End Class
