Imports System.Text

''' <summary>
''' A plain-text, append-only log of what happens within a run of the
''' spectrograph. It lives in the shared SpecData location, alongside the
''' captured data it describes. Each new entry is also reported through
''' EntryAdded so a window that shows the log keeps in step. Each entry is
''' stamped with either UTC or local time, whichever the option
''' <c>SessionLogUseUtc</c> selects, and a session starts with a line
''' stating the time zone in force.
''' </summary>
Public NotInheritable Class SessionLog

    Public Delegate Sub EntryAddedEventHandler(line As String)

    '''<summary>
    ''' Notified with the new entries whenever the log has been appended to,
    ''' so that a window showing the log stays in step.
    ''' </summary>
    Public Shared Event EntryAdded As EntryAddedEventHandler

    Private Shared ReadOnly gate As New Object()
    ''' <summary>
    ''' The first BeginSession sets this to 1 and nothing resets it, so the heading is written
    ''' once per process.
    ''' </summary>
    Private Shared sessionStarted As Integer

    '''<summary>
    ''' The log file's full path, within the shared SpecData location.
    ''' </summary>
    Public Shared Function LogPath(options As SpectrographOptions) As String
        Return IO.Path.Combine(RssDataLayout.RootDirectory(options), "Session.log")
    End Function

    '''<summary>
    ''' All of the log currently in the file, or an empty string when no log
    ''' is present or it cannot be read.
    ''' </summary>
    Public Shared Function ReadAll(options As SpectrographOptions) As String
        Try
            Dim path As String = LogPath(options)

            ' Any failure while reading yields an empty string.
            Return If(IO.File.Exists(path), IO.File.ReadAllText(path, Encoding.UTF8), "")
        Catch
            Return ""
        End Try
    End Function

    '''<summary>
    ''' Appends one message, timestamped, to the log and reports it through
    ''' EntryAdded. Failures are ignored, as logging must never fail a
    ''' transition.
    ''' </summary>
    Public Shared Sub Write(options As SpectrographOptions, message As String)
        Try
            IO.Directory.CreateDirectory(RssDataLayout.RootDirectory(options))

            ' Without options the stamp is UTC.
            Dim stamp As Date = If(options Is Nothing OrElse options.SessionLogUseUtc, Date.UtcNow, Date.Now)
            ' The stamp carries no zone, which is why BeginSession writes one.
            Dim line As String = $"{stamp:yyyy-MM-dd HH:mm:ss.fff}  {message}{Environment.NewLine}"

            ' The lock keeps appends from threads of this process from interleaving. Other
            ' processes are not covered.
            SyncLock gate
                IO.File.AppendAllText(LogPath(options), line, Encoding.UTF8)
            End SyncLock

            ' This is raised outside the lock, on the writer's thread. An exception from a
            ' handler is swallowed by the Catch.
            RaiseEvent EntryAdded(line)
        Catch
            'a failure to log must never fail what is done
        End Try
    End Sub

    '''<summary>
    ''' Writes a line stating whether the session's times are UTC or local,
    ''' and the local time zone when local time is used, once per run.
    ''' </summary>
    Public Shared Sub BeginSession(options As SpectrographOptions)

        ' Only the first caller gets past, even among concurrent ones. A failure below still
        ' counts, so the heading is not retried.
        If Threading.Interlocked.Exchange(sessionStarted, 1) <> 0 Then Return

        Try
            IO.Directory.CreateDirectory(RssDataLayout.RootDirectory(options))

            Dim zone As String = If(options Is Nothing OrElse options.SessionLogUseUtc,
                                    "This session log's times are UTC.",
                                    $"This session log's times use local time zone: {TimeZoneInfo.Local.DisplayName}.")

            SyncLock gate
                Dim path As String = LogPath(options)
                ' A blank line precedes the heading when the file already has content,
                ' separating sessions.
                Dim line As String = $"{If(IO.File.Exists(path) AndAlso New IO.FileInfo(path).Length > 0, Environment.NewLine, "")}{zone}{Environment.NewLine}"

                IO.File.AppendAllText(path, line, Encoding.UTF8)
                RaiseEvent EntryAdded(line)
            End SyncLock
        Catch
            'a failure to log must never fail what is done
        End Try
    End Sub

End Class
