' Keeps a background loop that connects over TCP to the configured host and port, reconnects five
' seconds after each failure or disconnect, and groups pushed bytes into text blocks that are
' raised through DataReceived. Start cancels any earlier loop before launching a new one, and
' StopClient cancels it through the shared token. The loop publishes its open stream in
' activeStream under connectionLock so that IsConnected and SendCommandAsync can use it. The
' shared Filter and NumericValue helpers pull labelled values out of such a block without needing
' a connection.
Imports System.Text
Imports System.Net.Sockets

''' <summary>
''' Client for the JIS server of Radio Jupiter Pro. Received text is handed to
''' <see cref="DataReceived"/> block by block.
''' </summary>
Public NotInheritable Class JisClient
    Implements IDisposable

    Private cancellation As Threading.CancellationTokenSource
    Private worker As Task
    ''' <summary>
    ''' Start overwrites these defaults before the loop reads them.
    ''' </summary>
    Private host As String = "127.0.0.1"
    Private port As Integer = 4711

    ''' <summary>Guards <see cref="activeStream"/> against racing with the worker.</summary>
    Private ReadOnly connectionLock As New Object()
    ''' <summary>Non-null while a connection is live; Nothing otherwise.</summary>
    Private activeStream As NetworkStream

    ''' <summary>Fires for every received text block.</summary>
    Public Event DataReceived(rawText As String)
    ''' <summary>Fires on connect/disconnect/error.</summary>
    Public Event StatusChanged(message As String)

    ''' <summary>True while a live connection is open. Thread-safe: reads under
    ''' <see cref="connectionLock"/>.</summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            SyncLock connectionLock
                Return activeStream IsNot Nothing
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Start or stop based on the current options. Safe to call repeatedly.
    ''' </summary>
    Public Sub Start(options As SpectrographOptions)
        ' Cancels any running loop first, so repeated calls replace the connection rather than
        ' adding one.
        StopClient()
        If options Is Nothing OrElse Not options.JisEnabled Then Return

        host = If(String.IsNullOrWhiteSpace(options.JisHost), "127.0.0.1", options.JisHost.Trim())
        ' Clamps the port into 1..65535, so 0 becomes 1 and 70000 becomes 65535.
        port = Math.Max(1, Math.Min(65535, options.JisPort))
        cancellation = New Threading.CancellationTokenSource()
        ' Not awaited; the loop runs synchronously up to its first await, so the first
        ' "Connecting" status fires before Start returns.
        worker = RunAsync(cancellation.Token)
    End Sub

    ''' <summary>
    ''' Extract the values for the given selected field list from one JIS data
    ''' block.
    ''' </summary>
    Public Shared Function Filter(rawText As String, selectedFields As String) As String
        ' Names may be separated by spaces, commas or semicolons. Duplicates collapse
        ' case-insensitively, and a null list yields an empty set and an empty result.
        Dim selected As New HashSet(Of String)(
            (If(selectedFields, "")).Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries),
            StringComparer.OrdinalIgnoreCase)

        ' Marker is the text searched for in the block and Label is the prefix written out, so
        ' "lmst" finds "LMSTTIME =" and emits "LMST <value>".
        Dim knownFields As New Dictionary(Of String, (Marker As String, Label As String))(StringComparer.OrdinalIgnoreCase) From {
            {"DATE", ("DATE =", "DATE")},
            {"TIME", ("TIME =", "TIME")},
            {"LMST", ("LMSTTIME =", "LMST")},
            {"JUPALT", ("JUP ALT =", "JUPALT")},
            {"JUPAZ", ("JUP AZ =", "JUPAZ")},
            {"SUNALT", ("SUN ALT =", "SUNALT")},
            {"SUNAZ", ("SUN AZ =", "SUNAZ")},
            {"JHA", ("JHA =", "JHA")},
            {"SHA", ("SHA =", "SHA")},
            {"CML3", ("CML3 =", "CML3")},
            {"IOPHASE", ("IO PHASE =", "IOPHASE")},
            {"ACTIVEMODE", ("ACTIVEMODE =", "ACTIVE MODE")}
        }

        Dim values As New List(Of String)()
        For Each field In selected
            If Not knownFields.ContainsKey(field) Then Continue For
            Dim spec = knownFields(field)
            Dim value = ExtractValue(rawText, spec.Marker)
            ' A missing marker or empty value adds nothing, so unknown and absent fields both
            ' leave no trace.
            If value.Length > 0 Then values.Add($"{spec.Label} {value}")
        Next

        Return String.Join("    ", values)
    End Function

    ''' <summary>Convenience numeric parse using the same extraction logic; pass
    ''' "LMSTTIME" or "JUP ALT" etc. as <paramref name="marker"/>.</summary>
    Public Shared Function NumericValue(rawText As String, marker As String) As Double
        Dim text = ExtractValue(rawText, marker)
        Dim value As Double
        ' A failed parse leaves value at 0, so a missing marker and a real 0 return the same value.
        Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
        Return value
    End Function

    Private Shared Function ExtractValue(rawText As String, marker As String) As String
        If String.IsNullOrWhiteSpace(rawText) Then Return ""
        ' Only the first case-insensitive occurrence of the marker is used.
        Dim i = rawText.IndexOf(marker, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return ""
        i += marker.Length
        ' Char.IsWhiteSpace includes CR and LF, so a marker with nothing after it on its line
        ' takes its value from the next line.
        While i < rawText.Length AndAlso Char.IsWhiteSpace(rawText(i)) : i += 1
        End While
        Dim j = i
        Dim spaces = 0
        ' The value ends at a line break or at a run of four spaces. Runs of one to three spaces
        ' stay inside the value.
        While j < rawText.Length
            Dim c = rawText(j)
            If c = ControlChars.Cr OrElse c = ControlChars.Lf Then Exit While
            If c = " "c Then
                spaces += 1
                If spaces < 4 Then
                    j += 1
                    Continue While
                End If
                ' Steps back to the first space of the run. For "JHA = 12.5    SHA = 3", j reaches
                ' the fourth space and moves back three, which yields "12.5".
                j -= (spaces - 1)
                Exit While
            End If
            spaces = 0
            j += 1
        End While
        Return rawText.Substring(i, Math.Max(0, j - i)).Trim()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopClient()
    End Sub

    ''' <summary>
    ''' Does not wait for the worker or clear activeStream. IsConnected can stay true until the
    ''' loop's Finally runs.
    ''' </summary>
    Public Sub StopClient()
        cancellation?.Cancel()
        cancellation?.Dispose()
        cancellation = Nothing
        worker = Nothing
    End Sub

    ''' <summary>Sends the given command to the connected JIS server.</summary>
    Public Async Function SendCommandAsync(command As String) As Task
        Dim stream As NetworkStream
        ' Takes a snapshot under the lock and writes outside it, so a concurrent disconnect can
        ' still make the write throw.
        SyncLock connectionLock
            stream = activeStream
        End SyncLock
        If stream Is Nothing Then Throw New InvalidOperationException("JIS is not connected.")
        ' No terminator is appended; the caller supplies any line ending the server needs.
        Dim bytes = Encoding.ASCII.GetBytes(command)
        Await stream.WriteAsync(bytes, 0, bytes.Length)
        Await stream.FlushAsync()
    End Function

    Private Async Function RunAsync(token As Threading.CancellationToken) As Task
        While Not token.IsCancellationRequested
            Dim ownStream As NetworkStream = Nothing
            Try
                ' NoDelay sends short commands immediately instead of batching them.
                Using client As New TcpClient() With {.NoDelay = True}
                    RaiseEvent StatusChanged($"Connecting to Radio Jupiter Pro JIS at {host}:{port}…")
                    ' ConnectAsync takes no token here, so cancellation closes the client to abort
                    ' a pending connect. That surfaces as a socket or disposal error rather than a
                    ' cancellation, and the check after the Try then ends the loop.
                    Using token.Register(Sub() client.Close())
                        Await client.ConnectAsync(host, port)
                    End Using
                    RaiseEvent StatusChanged($"Radio Jupiter Pro JIS connected at {host}:{port}.")
                    Using stream = client.GetStream()
                        SyncLock connectionLock
                            activeStream = stream
                            ownStream = stream
                        End SyncLock
                        Await ListenForPushedDataAsync(stream, token)
                    End Using
                End Using
            Catch ex As OperationCanceledException When token.IsCancellationRequested
                Exit While
            Catch ex As Exception
                RaiseEvent StatusChanged("Radio Jupiter Pro JIS connection: " & ex.Message)
            Finally
                ' Clearing the stream here makes IsConnected false and SendCommandAsync throw
                ' during the reconnect wait; a newer connection's stream is left alone.
                SyncLock connectionLock
                    If activeStream Is ownStream Then activeStream = Nothing
                End SyncLock
            End Try

            ' Stops here when cancellation arrived as a non-cancellation exception.
            If token.IsCancellationRequested Then Exit While
            Try
                Await Task.Delay(TimeSpan.FromSeconds(5), token)
            Catch ex As OperationCanceledException
                Exit While
            End Try
        End While
    End Function

    Private Async Function ListenForPushedDataAsync(stream As NetworkStream, token As Threading.CancellationToken) As Task
        ' A block can exceed this 8 KB buffer because chunks accumulate in the MemoryStream.
        Dim buffer(8191) As Byte
        While Not token.IsCancellationRequested
            Dim block As New IO.MemoryStream()
            Dim count = Await stream.ReadAsync(buffer, 0, buffer.Length, token)
            ' A zero-byte read means the server closed the connection. It is thrown so RunAsync
            ' reports it and reconnects.
            If count = 0 Then Throw New IO.EndOfStreamException("JIS closed the connection.")
            block.Write(buffer, 0, count)
            ' Blocks are framed by silence: reading continues while more bytes arrive within about
            ' 60 ms of the previous chunk.
            Await Task.Delay(60, token)
            While stream.DataAvailable
                count = Await stream.ReadAsync(buffer, 0, buffer.Length, token)
                If count = 0 Then Throw New IO.EndOfStreamException("JIS closed the connection.")
                block.Write(buffer, 0, count)
                Await Task.Delay(60, token)
            End While
            ' Surrounding NULs, spaces and line breaks are removed, and blocks made only of these
            ' are not raised.
            Dim text = Encoding.ASCII.GetString(block.ToArray()).Trim(ControlChars.NullChar, " "c,
                ControlChars.Cr, ControlChars.Lf)
            If text.Length > 0 Then RaiseEvent DataReceived(text)
        End While
    End Function
End Class
