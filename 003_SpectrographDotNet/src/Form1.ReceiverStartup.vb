' Starts data collection from the receiver chosen in the options and reports the outcome on the
' form. StartLocalReceiverNowAsync rejects receivers that have no startup support and then checks
' the observation clock through VerifyObservationClockAsync. After that it either hands off to the
' FSX receiver object or, for TCP receivers, launches the matching helper program when the host is
' local and connects the shared rssClient with retries. Clock outcomes are rebuilt in
' pendingClockMessages on each start. Any startup failure disarms the schedule and resets the
' start button.
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Net.Sockets
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns True when a receiver is already connected or once a connection succeeds. Returns
    ''' False for an unsupported receiver or after any failure, which is shown to the user. The
    ''' start button is disabled for the whole attempt and re-enabled in Finally on every path
    ''' through the Try.
    ''' </summary>
    Private Async Function StartLocalReceiverNowAsync() As Task(Of Boolean)
        If LocalReceiverConnected() Then Return True
        ' Only the FSX receivers and the five names listed here can be started. Any other receiver
        ' keeps its saved settings but collection does not begin.
        If Not IsFsxReceiver(appOptions.ReceiverName) AndAlso appOptions.ReceiverName <> "RX888 MkII" AndAlso
           appOptions.ReceiverName <> "RTL Bridge" AndAlso appOptions.ReceiverName <> "RTL Wide Spectrum" AndAlso
           appOptions.ReceiverName <> "SDRPlay" AndAlso appOptions.ReceiverName <> "Network Stream" Then
            Dim msg = $"Startup support for {appOptions.ReceiverName} has not been implemented yet. Its settings were saved, but collection was not started."
            coordinates.Text = msg
            ' The notice is logged only once while the same unsupported name is requested
            ' repeatedly, so repeated scheduled starts do not flood the log. Clearing it below
            ' lets the notice appear again later.
            If Not String.Equals(lastUnavailableReceiverNotice, appOptions.ReceiverName, StringComparison.Ordinal) Then
                lastUnavailableReceiverNotice = appOptions.ReceiverName
                Add2Log(msg)
            End If
            ' An armed schedule would keep asking for a receiver that cannot start, so the
            ' schedule is canceled here.
            If scheduleArmed Then
                scheduleArmed = False
                scheduleTimer.Stop()
                localRadioStartButton.Text = "Start"
                ShowScheduleStatus("Schedule canceled — selected receiver is not yet available", Color.Firebrick)
            End If
            Return False
        End If

        lastUnavailableReceiverNotice = ""
        localRadioStartButton.Enabled = False
        ' While a schedule is armed, the button keeps its schedule caption instead of showing
        ' progress.
        If Not scheduleArmed Then localRadioStartButton.Text = "Starting…"
        Add2Log($"Starting local receiver {appOptions.ReceiverName}.")
        Try
            ' The clock check runs before any connection is made, and SNTP failures are handled
            ' inside it, so a bad time server does not block startup.
            Await VerifyObservationClockAsync()

            ' FSX receivers return here and skip the TCP connection branches below.
            If IsFsxReceiver(appOptions.ReceiverName) Then
                Await fsxReceiver.StartAsync(appOptions)
                localRadioStartButton.Text = If(scheduleArmed, "Cancel Schedule", "Stop")
                Return True
            End If

            If appOptions.ReceiverName = "Network Stream" Then
                ' A blank address falls back to loopback, meaning the service is expected on this
                ' machine.
                Dim networkHost = If(String.IsNullOrWhiteSpace(appOptions.NetworkStreamIp), "127.0.0.1", appOptions.NetworkStreamIp)
                Dim networkPort = appOptions.NetworkStreamPort
                ' Network Stream launches a program only when a path is configured. Otherwise it
                ' just connects to whatever is already listening.
                If IsLocalReceiverHost(networkHost) AndAlso Not String.IsNullOrWhiteSpace(appOptions.NetworkStreamPath) Then
                    EnsureExternalReceiverRunning(appOptions.NetworkStreamPath, "Network Stream", False, Nothing, Nothing)
                    ' The short pause gives the launched program time to open its port. The retry
                    ' loop covers slower starts.
                    Await Task.Delay(750)
                End If
                Await ConnectToReceiverWithRetryAsync(networkHost, networkPort, "Network Stream")
            ElseIf appOptions.ReceiverName = "RTL Wide Spectrum" Then
                Dim rtlwHost = If(String.IsNullOrWhiteSpace(appOptions.RtlWideSpectrumIp), "127.0.0.1", appOptions.RtlWideSpectrumIp)
                Dim rtlwPort = appOptions.RtlWideSpectrumPort
                If rtlwHost = "127.0.0.1" OrElse rtlwHost.Equals("localhost", StringComparison.OrdinalIgnoreCase) Then
                    PrepareAndStartRtlWideSpectrum()
                    Await Task.Delay(1500)
                End If
                ' This inline retry loop uses the same 30-second deadline and 750 ms pause as
                ' ConnectToReceiverWithRetryAsync, with 4 preamble fields.
                Dim rtlWideDeadline = DateTime.UtcNow.AddSeconds(30)
                Dim rtlWideLastError As Exception = Nothing
                Do
                    Dim rtlWideRetry As Boolean
                    Try
                        Await rssClient.ConnectAsync(rtlwHost, rtlwPort, 4)
                        rtlWideLastError = Nothing
                        Exit Do
                    Catch ex As Exception
                        rtlWideLastError = ex
                        rtlWideRetry = DateTime.UtcNow < rtlWideDeadline
                    End Try
                    If Not rtlWideRetry Then Exit Do
                    Await Task.Delay(750)
                Loop
                ' The loop ends either on success, which clears the error, or at the deadline with
                ' the last connect failure kept.
                If rtlWideLastError IsNot Nothing Then
                    Throw New IOException($"RTLW did not begin listening on {rtlwHost}:{rtlwPort} within 30 seconds.", rtlWideLastError)
                End If
            ElseIf appOptions.ReceiverName = "RTL Bridge" Then
                Dim rtlbHost = If(String.IsNullOrWhiteSpace(appOptions.RadioBridgeIp), "127.0.0.1", appOptions.RadioBridgeIp)
                Dim rtlbPort = appOptions.RadioBridgePort
                If IsLocalReceiverHost(rtlbHost) Then
                    EnsureExternalReceiverRunning(appOptions.RadioBridgePath, "RTL Bridge", False, Nothing, Nothing)
                    Await Task.Delay(750)
                End If
                ' RTL Bridge passes 4 preamble fields, while the other helpers use the default of
                ' 6.
                Await ConnectToReceiverWithRetryAsync(rtlbHost, rtlbPort, "RTL Bridge", 4)
            ElseIf appOptions.ReceiverName = "SDRPlay" Then
                Dim sdrPlayHost = If(String.IsNullOrWhiteSpace(appOptions.SdrPlayIp), "127.0.0.1", appOptions.SdrPlayIp)
                Dim sdrPlayPort = appOptions.SdrPlayPort
                If IsLocalReceiverHost(sdrPlayHost) Then
                    Dim sdrPlayWorkingDirectory = PrepareSdrPlayWorkingDirectory()
                    Dim sdrPlayArguments As New List(Of String)
                    ' Without a configuration file the helper starts with no arguments. With one,
                    ' the path resolved against the working directory must exist and is passed
                    ' after -run.
                    If Not String.IsNullOrWhiteSpace(appOptions.SdrPlayConfigFile) Then
                        Dim sdrPlayConfigPath = ResolveSdrPlayConfigurationPath(appOptions.SdrPlayConfigFile, sdrPlayWorkingDirectory)
                        If Not File.Exists(sdrPlayConfigPath) Then Throw New FileNotFoundException("The configured SDRPlay2RSS configuration file was not found.", sdrPlayConfigPath)
                        sdrPlayArguments.Add("-run")
                        sdrPlayArguments.Add(sdrPlayConfigPath)
                    End If
                    EnsureExternalReceiverRunning(appOptions.SdrPlayServicePath, "SDRPlay2RSS", False, sdrPlayArguments, sdrPlayWorkingDirectory)
                    Await Task.Delay(750)
                End If
                Await ConnectToReceiverWithRetryAsync(sdrPlayHost, sdrPlayPort, "SDRPlay2RSS")
            Else
                Dim rx888Host = If(String.IsNullOrWhiteSpace(appOptions.Rx888ServiceIp), "127.0.0.1", appOptions.Rx888ServiceIp)
                Dim rx888Port = appOptions.Rx888ServicePort
                If IsLocalReceiverHost(rx888Host) Then
                    Dim servicePath = appOptions.Rx888ServicePath
                    ' A blank service path falls back to RX888toRSS.exe in an RX888 folder beside
                    ' the application.
                    If String.IsNullOrWhiteSpace(servicePath) Then servicePath = Path.Combine(AppContext.BaseDirectory, "RX888", "RX888toRSS.exe")
                    EnsureExternalReceiverRunning(servicePath, "RX888toRSS", False, Nothing, Nothing)
                    Await Task.Delay(750)
                End If
                Await ConnectToReceiverWithRetryAsync(rx888Host, rx888Port, "RX888toRSS")
            End If

            localRadioStartButton.Text = If(scheduleArmed, "Cancel Schedule", "Stop")
            Return True
        Catch ex As Exception
            scheduleArmed = False
            scheduleTimer.Stop()
            localRadioStartButton.Text = "Start"
            ShowScheduleStatus("Schedule stopped — receiver startup failed", Color.Firebrick)
            MessageBox.Show(Me, ex.Message, "Receiver Startup Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Finally
            localRadioStartButton.Enabled = True
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds pendingClockMessages with a single line recording where the observation start time
    ''' came from.
    ''' </summary>
    Private Async Function VerifyObservationClockAsync() As Task
        pendingClockMessages.Clear()
        If Not appOptions.UseSntpClock Then
            pendingClockMessages.Add("Observation start used the computer clock; accuracy unknown.")
            Return
        End If

        Dim server = appOptions.SntpTimeServer.Trim()
        ' A blank server setting falls back to the public NTP pool.
        If server.Length = 0 Then server = "pool.ntp.org"
        Try
            Dim result = Await SntpClock.QueryAsync(server, 4000)
            Dim offsetMs = result.Offset.TotalMilliseconds
            ' The format forces a sign, and an offset that rounds to zero uses the third section.
            ' For example, 12.34 becomes +12.3 and -0.04 becomes 0.0.
            Add2Log($"SNTP clock checked against {server}; computer clock correction {offsetMs:+0.0;-0.0;0.0} ms.")
            ' The system clock is changed only when this option is set. The measured correction is
            ' recorded either way.
            If appOptions.ResetSystemClockBeforeObservation Then
                SntpClock.SetWindowsClock(result)
                Add2Log($"System clock reset from SNTP server {server}.")
                pendingClockMessages.Add($"Start time: SNTP server {server}; measured correction {offsetMs:+0.0;-0.0;0.0} ms; system clock reset.")
            Else
                pendingClockMessages.Add($"Start time: SNTP server {server}; measured correction {offsetMs:+0.0;-0.0;0.0} ms; system clock unchanged.")
            End If
        Catch ex As Exception
            Add2Log($"SNTP clock check failed for {server}: {ex.Message}")
            pendingClockMessages.Add($"Start time: computer clock; SNTP server {server} failed; probable accuracy unknown. {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Calls rssClient.ConnectAsync until it succeeds or 30 seconds have passed, pausing 750 ms
    ''' between failed attempts. The deadline is tested only after a failure, so at least one
    ''' attempt is always made. Because the loop can exit only by Return or by reaching the
    ''' deadline, lastError is always set when the IOException is thrown, and it is wrapped as the
    ''' inner exception.
    ''' </summary>
    Private Async Function ConnectToReceiverWithRetryAsync(host As String, port As Integer,
                                                           receiverDescription As String,
                                                           Optional preambleFieldCount As Integer = 6) As Task
        Dim deadline = DateTime.UtcNow.AddSeconds(30)
        Dim lastError As Exception = Nothing
        Do
            Try
                Await rssClient.ConnectAsync(host, port, preambleFieldCount)
                Return
            Catch ex As Exception
                lastError = ex
            End Try
            If DateTime.UtcNow >= deadline Then Exit Do
            Await Task.Delay(750)
        Loop
        Throw New IOException($"{receiverDescription} did not begin listening on {host}:{port} within 30 seconds.", lastError)
    End Function

End Class
