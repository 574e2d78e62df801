' Handles the live receiver stream and the paused or file-based navigation of the spectrograph
' display. Each incoming sweep is recorded, kept for live normalization, forwarded to connected
' consumers and queued. A timer then drains the queue and draws one column per sweep. Pausing,
' paging, Home/End and scale changes all switch to paged rendering of the recorded sweeps through
' RenderLiveNavigationPage. When a connection closes, FinalizeLiveRecording clears the live state,
' then saves or deletes the recording and may start an export. The rest covers calibration lookup,
' output file naming, status text and the processing controls.
Imports System.Globalization
Imports System.IO

Partial Public Class Form1
    Inherits Form

    Private Sub RssSweepReceived(sender As Object, e As RssSweepEventArgs)
        ' Stored before recording so the latest sweep is available even if the write below fails.
        latestLiveSweep = e
        Try
            ' Recording comes first: if the append throws, the status is reported, all three
            ' stream clients are disposed, and the sweep is neither displayed nor forwarded.
            liveRecorder?.Append(e)
        Catch ex As Exception
            RssStatusChanged("Live SPS write error: " & ex.Message)
            rssClient.Dispose() : fsxReceiver.Dispose() : remoteClient.Dispose()
            Return
        End Try
        CaptureCorrectionSweep(e)
        ' Uses the same lock as BuildLiveNormalization, which copies this queue, and caps the
        ' history at the newest 1000 sweeps.
        SyncLock liveNormalizationGate
            liveNormalizationHistory.Enqueue(e.ReceiverValues)
            While liveNormalizationHistory.Count > 1000 : liveNormalizationHistory.Dequeue() : End While
        End SyncLock
        skyPipeServer.SendSweep(e)
        ' Drawing is deferred to LiveDisplayTimerTick, so this handler does no bitmap work itself.
        liveDisplayQueue.Enqueue(e)
        calibratorWindow?.AcceptSweep(e)
        If currentModeName = "Server" Then legacyServer.BroadcastSweep(e)
    End Sub

    Private Sub LiveDisplayTimerTick(sender As Object, e As EventArgs)
        ' While paused the queue is drained and discarded, so resuming shows new sweeps rather
        ' than a backlog; recording continues in RssSweepReceived.
        If LiveDisplayPaused Then
            Dim skipped As RssSweepEventArgs = Nothing
            While liveDisplayQueue.TryDequeue(skipped) : End While
            Return
        End If
        Dim drawn As Integer
        Dim nextSweep As RssSweepEventArgs = Nothing
        ' Draws at most 100 queued sweeps per tick so a burst cannot block the UI; any remainder
        ' waits for the next tick.
        While drawn < 100 AndAlso liveDisplayQueue.TryDequeue(nextSweep)
            DisplayLiveSweep(nextSweep) : drawn += 1
        End While
        ' The timer stops only once the connection is gone and every queued sweep has been drawn.
        If Not liveConnectionActive AndAlso liveDisplayQueue.IsEmpty Then liveDisplayTimer.Stop()
    End Sub

    Private Sub ToggleLivePause(sender As Object, e As EventArgs)
        ' Pausing only applies while a live recording exists.
        If liveRecorder Is Nothing Then Return
        If LiveDisplayPaused Then ResumeLiveDisplay() : Return
        LiveDisplayPaused = True : ShowPlaySymbol()
        ' Shows the page ending at the last recorded sweep and passes -1 as the start instead of a
        ' computed first sweep.
        liveNavigationEndSweep = liveRecorder.SweepCount
        RenderLiveNavigationPage(liveNavigationEndSweep, -1L)
    End Sub

    Private Sub ShowPauseSymbol()
        livePausePlayButton.Text = ChrW(&H23F8)
        livePausePlayButton.AccessibleName = "Pause live display"
    End Sub

    Private Sub ShowPlaySymbol()
        livePausePlayButton.Text = ChrW(&H25B6)
        livePausePlayButton.AccessibleName = "Resume live display"
    End Sub

    Private Sub NavigateLivePage(direction As Integer, quarterPage As Boolean)
        ' AndAlso binds tighter than OrElse, so this returns when there is neither a recorder nor
        ' a file, or while a page is still rendering.
        If liveRecorder Is Nothing AndAlso currentFile Is Nothing OrElse liveNavigationRendering Then Return
        If liveRecorder IsNot Nothing Then
            LiveDisplayPaused = True
            ShowPlaySymbol()
        End If
        ' The live recorder takes priority over an opened file as the sweep source.
        Dim sweepCount = If(liveRecorder IsNot Nothing, liveRecorder.SweepCount, currentFile.SweepCount)
        ' One page holds pixel width × scale sweeps, e.g. 800 px at scale 5 gives 4000, and a
        ' Shift quarter step gives 1000.
        Dim full = Math.Max(1L, CLng(Math.Max(1, display.ClientSize.Width)) * liveScaleFactor)
        Dim [step] = If(quarterPage, Math.Max(1L, full \ 4L), full)
        Dim currentStart = Math.Max(0L, currentRenderFirstSweep)
        Dim maxStart = Math.Max(0L, sweepCount - full)
        ' The start is clamped to 0..sweepCount−full, e.g. 10000 sweeps, full 4000, start 5000
        ' plus one page gives 9000, clamped to 6000.
        Dim newStart = Math.Max(0L, Math.Min(maxStart, currentStart + direction * [step]))
        liveNavigationEndSweep = Math.Min(sweepCount, newStart + full)
        RenderLiveNavigationPage(liveNavigationEndSweep, newStart)
    End Sub

    Private Sub NavigateLiveHome()
        If liveRecorder Is Nothing AndAlso currentFile Is Nothing Then Return
        If liveRecorder IsNot Nothing Then
            LiveDisplayPaused = True
            ShowPlaySymbol()
        End If
        Dim sweepCount = If(liveRecorder IsNot Nothing, liveRecorder.SweepCount, currentFile.SweepCount)
        ' The first page runs from sweep 0 to one page width, or fewer when the recording is
        ' shorter.
        liveNavigationEndSweep = Math.Min(sweepCount, Math.Max(1L, CLng(Math.Max(1, display.ClientSize.Width)) * liveScaleFactor))
        RenderLiveNavigationPage(liveNavigationEndSweep, 0L)
    End Sub

    Private Sub NavigateLiveEnd()
        If liveRecorder Is Nothing AndAlso currentFile Is Nothing Then Return
        If liveRecorder IsNot Nothing Then
            LiveDisplayPaused = True
            ShowPlaySymbol()
        End If
        Dim sweepCount = If(liveRecorder IsNot Nothing, liveRecorder.SweepCount, currentFile.SweepCount)
        Dim full = Math.Max(1L, CLng(Math.Max(1, display.ClientSize.Width)) * liveScaleFactor)
        liveNavigationEndSweep = sweepCount
        ' The last page ends at the final sweep and starts one page earlier, but never before 0.
        RenderLiveNavigationPage(liveNavigationEndSweep, Math.Max(0L, sweepCount - full))
    End Sub

    Private Sub ShowFullObservation(sender As Object, e As EventArgs)
        If liveRecorder Is Nothing AndAlso currentFile Is Nothing Then Return
        If liveRecorder IsNot Nothing Then
            LiveDisplayPaused = True
            ShowPlaySymbol()
        End If
        Dim sweepCount = If(liveRecorder IsNot Nothing, liveRecorder.SweepCount, currentFile.SweepCount)
        If sweepCount <= 0 Then Return
        ' Picks the smallest whole scale that fits every sweep across the width, e.g. 10000 sweeps
        ' on 800 px gives 12.5, rounded up to 13.
        liveScaleFactor = Math.Max(1, CInt(Math.Ceiling(CDbl(sweepCount) / Math.Max(1, display.ClientSize.Width))))
        liveScaleText.Text = liveScaleFactor.ToString(CultureInfo.InvariantCulture)
        liveNavigationEndSweep = sweepCount
        RenderLiveNavigationPage(sweepCount, 0L)
    End Sub

    Private Sub SetPausedLiveAnnotationContext(info As SpsFile)
        Dim companionPath = AnnotationCsv.CompanionPath(info.FilePath)
        currentFile = info
        ' Annotations are reloaded only when the companion path changes, compared
        ' case-insensitively, so repeated calls for the same file keep the annotations already
        ' loaded.
        If Not String.Equals(annotationFilePath, companionPath, StringComparison.OrdinalIgnoreCase) Then LoadCompanionAnnotations(info.FilePath)
    End Sub

    Private Sub LiveScaleKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        ApplyLiveScaleFactor()
        ' Keeps the Enter key from reaching the text box after the scale has been applied.
        e.SuppressKeyPress = True
    End Sub

    Private Sub ResetLiveScale(sender As Object, e As EventArgs)
        liveScaleText.Text = "1"
        ApplyLiveScaleFactor()
    End Sub

    Private Sub ApplyLiveScaleFactor()
        Dim requested As Integer
        ' Anything that does not parse as an integer from 1 through 100000 restores the current
        ' factor in the box and leaves the display unchanged.
        If Not Integer.TryParse(liveScaleText.Text.Trim(), requested) OrElse requested < 1 OrElse requested > 100000 Then
            liveScaleText.Text = liveScaleFactor.ToString(CultureInfo.InvariantCulture)
            MessageBox.Show(Me, "Scale Factor must be a whole number from 1 through 100,000.", "Scale Factor", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim oldScale = liveScaleFactor
        liveScaleFactor = requested : liveScaleText.Text = requested.ToString(CultureInfo.InvariantCulture)
        ' The new factor is kept even with no source loaded, and it is used by the next render.
        If liveRecorder Is Nothing AndAlso currentFile Is Nothing Then Return
        If liveRecorder IsNot Nothing Then
            LiveDisplayPaused = True
            ShowPlaySymbol()
        End If
        Dim sweepCount = If(liveRecorder IsNot Nothing, liveRecorder.SweepCount, currentFile.SweepCount)
        Dim firstSweep = currentRenderFirstSweep
        ' With no rendered page yet, the start is taken as the page that ended at the latest sweep
        ' under the old scale.
        If currentRenderData Is Nothing Then firstSweep = Math.Max(0L, sweepCount - CLng(Math.Max(1, display.ClientSize.Width)) * oldScale)
        ' The first sweep stays anchored, clamped to 0..sweepCount−1, and the page extends from it
        ' by the new width.
        firstSweep = Math.Max(0L, Math.Min(Math.Max(0L, sweepCount - 1L), firstSweep))
        Dim full = Math.Max(1L, CLng(Math.Max(1, display.ClientSize.Width)) * liveScaleFactor)
        liveNavigationEndSweep = Math.Min(sweepCount, firstSweep + full)
        RenderLiveNavigationPage(liveNavigationEndSweep, firstSweep)
    End Sub

    Private Sub DisplayLiveSweep(sweep As RssSweepEventArgs)
        ' Nothing is drawn until a preamble has arrived, or when the sweep carries no receivers.
        If livePreamble Is Nothing OrElse sweep.ReceiverValues.Length = 0 Then Return
        ' A SelectedIndex of -1, or one past the sweep's receiver count, is clamped to a valid
        ' receiver.
        Dim receiverIndex = Math.Max(0, Math.Min(sweep.ReceiverValues.Length - 1, receiverChoice.SelectedIndex))
        Dim receiverValues = sweep.ReceiverValues(receiverIndex)
        Dim channels = receiverValues.Length
        Dim renderData As New SpsRenderData With {.Width = 1, .Height = channels, .SweepsPerColumn = 1}
        ReDim renderData.Receiver1(channels - 1)
        For channel = 0 To channels - 1
            ' Channel order is reversed so the highest channel lands in row 0 at the top, e.g.
            ' with 4 channels row 0 takes value 3.
            renderData.Receiver1(channel) = receiverValues(channels - 1 - channel)
        Next
        ' The one-pixel-wide bitmap uses the receiver's gain, offset, correction and
        ' normalization, and it is disposed once it has been appended to the display.
        Using bitmap = SpsFileReader.Render(renderData, 1, CDbl(gains(receiverIndex)), CDbl(offsets(receiverIndex)), livePreamble.MaximumValue, ActiveCorrection(), ActiveNormalization())
            display.ScrollLeftAndAppendColumn(bitmap)
        End Using
        If scopeWindow IsNot Nothing AndAlso Not scopeWindow.IsDisposed Then
            scopeWindow.SetSpectrum(receiverValues, livePreamble.LowFrequencyHz, livePreamble.HighFrequencyHz, livePreamble.MaximumValue,
                $"Live sweep {sweep.Sequence:N0}   {FormatDisplayTime(sweep.ReceivedUtc)} UTC", ScopeTemperatureLookup())
        End If
        liveTimes.Enqueue(sweep.ReceivedUtc)
        ' Keeps one timestamp per visible column, and at least two, so the axis spans the columns
        ' currently on screen.
        While liveTimes.Count > Math.Max(2, display.ClientSize.Width)
            liveTimes.Dequeue()
        End While
        Dim oldest = liveTimes.Peek()
        Dim newest = sweep.ReceivedUtc
        ' When there is only one timestamp or the times do not advance, the range is widened by
        ' one second so it is never empty.
        If newest <= oldest Then newest = oldest.AddSeconds(1)
        timeAxis.SetRange(oldest, newest)
        ' The banner and metadata text refresh only on sequence numbers divisible by 10, to limit
        ' UI text updates.
        If sweep.Sequence Mod 10 <> 0 Then Return
        ' Banner templates use the local options only; remote streams skip this.
        If Not currentLiveIsRemote Then UpdateBannerTemplates(oldest, "", appOptions.Location, appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
        Dim recordingName = If(liveRecorder Is Nothing, "closed", Path.GetFileName(liveRecorder.FilePath))
        metadata.Text = $"Live RSS stream    Sweeps: {sweep.Sequence:N0}    Recording: {recordingName}    " &
                        $"{livePreamble.LowFrequencyHz / 1000000.0:F3} to {livePreamble.HighFrequencyHz / 1000000.0:F3} MHz"
    End Sub

    Private Function ScopeTemperatureLookup() As Func(Of Integer, Double, Double?)
        If activeCalibration Is Nothing Then Return Nothing
        ' The lambda reads activeCalibration each time it is called, so it follows later
        ' calibration changes.
        Return Function(channel, rawValue) activeCalibration.Temperature(channel, rawValue)
    End Function

    Private Sub RssConnectionClosed()
        FinalizeLiveRecording(True)
    End Sub

    Private Sub RemoteConnectionClosed()
        ' Remote sessions are saved only when the client-session option allows it, while local RSS
        ' recordings are always kept.
        FinalizeLiveRecording(appOptions.SaveClientSessions)
        If IsDisposed Then Return
        ' The UI changes must run on the form's thread, so calls from other threads are posted
        ' there.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf HandleRemoteDisconnectedUi))
        Else
            HandleRemoteDisconnectedUi()
        End If
    End Sub

    Private Sub HandleRemoteDisconnectedUi()
        clientDisconnectButton.Visible = False
        clientDisconnectButton.Enabled = True
        clientDisconnectButton.Text = "Disconnect"
        ' Returning to the server directory happens only in Client mode, and not while closing or
        ' after a suppressed disconnect.
        Dim shouldReturnToTree = currentModeName = "Client" AndAlso Not suppressRemoteSelectorAfterDisconnect AndAlso Not shuttingDown
        ' The suppression flag is one-shot: it is cleared whatever the outcome.
        suppressRemoteSelectorAfterDisconnect = False
        If shouldReturnToTree Then BeginInvoke(New Action(Sub() ShowRemoteServerDirectory()))
    End Sub

    Private Sub FinalizeLiveRecording(saveFile As Boolean)
        If currentModeName = "Server" Then UnpublishServer()
        legacyServer.ClearObservation()
        liveConnectionActive = False
        UpdateConfiguredReceiverMenu()
        LiveDisplayPaused = False
        liveNavigationPanel.Visible = False
        Dim recorder = liveRecorder
        Dim savedPath As String = Nothing
        ' The fields are cleared before the file is closed, so other handlers see no active
        ' recording from this point on.
        liveRecorder = Nothing : livePreamble = Nothing
        If recorder IsNot Nothing Then
            Try
                ' The end-time clock note is written only for local recordings, and it is written
                ' before Dispose.
                If Not currentLiveIsRemote Then RecordEndingClockMessage(recorder)
                recorder.Dispose()
                If saveFile Then
                    savedPath = recorder.FilePath
                    RssStatusChanged($"Live SPS file closed: {Path.GetFileName(recorder.FilePath)} ({recorder.SweepCount:N0} sweeps).")
                    Add2Log($"Observation ended; {recorder.SweepCount:N0} sweeps saved: {recorder.FilePath}")
                Else
                    ' A discarded session's file is deleted after it has been disposed.
                    File.Delete(recorder.FilePath)
                    RssStatusChanged($"Client session ended; recording discarded ({recorder.SweepCount:N0} sweeps).")
                    Add2Log($"Client session ended; recording discarded: {recorder.FilePath}")
                End If
            Catch ex As Exception
                RssStatusChanged("Error closing live SPS file: " & ex.Message)
            End Try
        End If
        currentLiveIsRemote = False
        ' The export is posted only for a saved file that still exists and only when no schedule
        ' is armed.
        If Not String.IsNullOrWhiteSpace(savedPath) AndAlso Not scheduleArmed AndAlso File.Exists(savedPath) Then
            BeginInvoke(New Action(Sub() HandleCompletedObservationExport(savedPath)))
        End If
    End Sub

    Private Sub RecordEndingClockMessage(recorder As LiveSpsRecorder)
        If Not appOptions.UseSntpClock Then
            ' Clock message slot 2 holds the end-time note; this branch is used when SNTP is
            ' turned off.
            recorder.SetClockMessage(2, "End time: computer clock; probable accuracy unknown.")
            Return
        End If
        Dim server = appOptions.SntpTimeServer.Trim()
        ' A blank server setting falls back to a public NTP pool host.
        If server.Length = 0 Then server = "pool.ntp.org"
        Try
            ' This blocks on the asynchronous query with a limit of 4000, and any failure goes to
            ' the catch below.
            Dim correction = SntpClock.QueryAsync(server, 4000).GetAwaiter().GetResult().Offset.TotalMilliseconds
            ' The format always shows a sign and one decimal, e.g. 12.34 becomes +12.3 and -0.06
            ' becomes -0.1.
            recorder.SetClockMessage(2, $"End time: SNTP server {server}; measured correction {correction:+0.0;-0.0;0.0} ms.")
            Add2Log($"Ending SNTP clock checked against {server}; computer clock correction {correction:+0.0;-0.0;0.0} ms.")
        Catch ex As Exception
            recorder.SetClockMessage(2, $"End time: computer clock; SNTP server {server} failed; probable accuracy unknown. {ex.Message}")
            Add2Log($"Ending SNTP clock check failed for {server}: {ex.Message}")
        End Try
    End Sub

    Private Function BuildLiveSpsPath(startTime As Date, Optional recordingOptions As SpectrographOptions = Nothing) As String
        Dim options = If(recordingOptions, appOptions)
        Dim receiverDirectory = RssDataLayout.ObservationDirectory(options, startTime, options.ObservatoryName, options.ReceiverName)
        ' The stem is the start time as a two-digit year followed by month, day, hour, minute and
        ' second, with no separators.
        Dim stem = startTime.ToString("yyMMddHHmmss", CultureInfo.InvariantCulture)
        Dim observatory = SanitizeFilePart(options.ObservatoryName)
        If options.AppendObservatoryName AndAlso observatory.Length > 0 Then
            stem &= "_" & observatory
        End If
        ' An existing file of the same name is never reused; EnsureUniqueFilePath adds a letter
        ' suffix.
        Return EnsureUniqueFilePath(Path.Combine(receiverDirectory, stem & ".sps"))
    End Function

    Private Sub RssStatusChanged(message As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            ' Calls from other threads are re-posted to the UI thread, and the method runs again
            ' there.
            BeginInvoke(New Action(Sub() RssStatusChanged(message)))
            Return
        End If
        coordinates.Text = message
        ' Any message containing "disconnected" or "error", in any case, re-enables Start, e.g.
        ' the write error reported by RssSweepReceived.
        If message.IndexOf("disconnected", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           message.IndexOf("error", StringComparison.OrdinalIgnoreCase) >= 0 Then
            localRadioStartButton.Text = "Start" : localRadioStartButton.Enabled = True
        End If
    End Sub

    Private Sub RestoreOriginalWindowSize(sender As Object, e As EventArgs)
        ' The window is set to Normal before resizing so that the new size applies to the visible
        ' window.
        WindowState = FormWindowState.Normal
        Size = originalWindowSize
        coordinates.Text = $"Window restored to {originalWindowSize.Width} × {originalWindowSize.Height}."
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        ' Keys are intercepted only while the navigation panel shows and there is something to
        ' page through.
        If liveNavigationPanel.Visible AndAlso (liveRecorder IsNot Nothing OrElse currentFile IsNot Nothing) Then
            Dim key = keyData And Not Keys.Modifiers
            ' Shift turns Left/Right into quarter-page steps; the other modifiers are stripped
            ' before matching.
            Dim quarterPage = (keyData And Keys.Shift) = Keys.Shift
            Select Case key
                Case Keys.Left
                    NavigateLivePage(-1, quarterPage) : Return True
                Case Keys.Right
                    NavigateLivePage(1, quarterPage) : Return True
                Case Keys.Home
                    NavigateLiveHome() : Return True
                Case Keys.End
                    NavigateLiveEnd() : Return True
                Case Keys.Escape
                    ' Escape is consumed only when it resumes a paused display; otherwise it goes
                    ' on to the base handler.
                    If LiveDisplayPaused Then ResumeLiveDisplay() : Return True
            End Select
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Setting these flags first stops HandleRemoteDisconnectedUi from reopening the server
        ' directory during shutdown.
        shuttingDown = True : suppressRemoteSelectorAfterDisconnect = True
        timeNavigatorWindow?.Dispose()
        liveDisplayTimer.Stop() : serverPublishTimer.Stop() : legacyServer.Dispose()
        scheduleTimer.Stop()
        ' The clients are disposed before finalizing, so no further sweeps arrive while the
        ' recording is closed.
        rssClient.Dispose() : fsxReceiver.Dispose() : remoteClient.Dispose() : jisClient.Dispose()
        calibratorSerial.Dispose()
        ' A remote session is kept according to the client-session option, and a local one is
        ' always kept.
        FinalizeLiveRecording(If(currentLiveIsRemote, appOptions.SaveClientSessions, True))
        Add2Log("Program ended.")
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub DisplayResized(sender As Object, e As EventArgs)
        ' A resize never triggers a rebuild during a live connection, or when the option is off.
        If liveConnectionActive OrElse Not appOptions.RebuildFullViewOnResize Then Return
        ScheduleResizeRebuild()
    End Sub

    Private Sub ScheduleResizeRebuild()
        If currentFile Is Nothing OrElse display.ClientSize.Width < 2 Then Return
        ' While a rebuild runs, the request is only noted so that another can follow it.
        If resizeRebuildRunning Then
            resizeRebuildRequested = True
            Return
        End If
        ' Restarting the timer debounces bursts of resize events into one rebuild after the last
        ' event.
        resizeRenderTimer.Stop()
        resizeRenderTimer.Start()
    End Sub

    Private Function SaveDirectory(observationTime As Date) As String
        ' The file header's station name is used when present; otherwise the configured
        ' observatory name is used.
        Dim observatory = If(currentFile Is Nothing OrElse String.IsNullOrWhiteSpace(currentFile.Header.LocalName),
            appOptions.ObservatoryName, currentFile.Header.LocalName)
        Return RssDataLayout.ObservationDirectory(appOptions, observationTime, observatory, appOptions.ReceiverName)
    End Function

    Private Function DefaultImageExtension() As String
        Select Case appOptions.ImageFormat
            Case "JPEG" : Return ".jpg"
            Case "Bitmap" : Return ".bmp"
            ' Any format other than JPEG or Bitmap, including an empty one, gives PNG.
            Case Else : Return ".png"
        End Select
    End Function

    Private Shared Function SanitizeFilePart(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim result = value.Trim()
        For Each invalid In Path.GetInvalidFileNameChars()
            ' Each character not allowed in file names becomes an underscore, e.g. "  My/Obs "
            ' becomes "My_Obs".
            result = result.Replace(invalid, "_"c)
        Next
        ' Leading and trailing underscores and spaces are removed, so a name made only of invalid
        ' characters becomes empty.
        Return result.Trim("_"c, " "c)
    End Function

    Private Shared Function EnsureUniqueFilePath(requestedPath As String) As String
        If Not File.Exists(requestedPath) Then Return requestedPath
        Dim folder = Path.GetDirectoryName(requestedPath)
        Dim stem = Path.GetFileNameWithoutExtension(requestedPath)
        Dim extension = Path.GetExtension(requestedPath)
        Dim index = 1
        ' Tries name_A, name_B, … , name_Z, name_AA and so on until a free path is found.
        Do
            Dim candidate = Path.Combine(folder, stem & "_" & AlphabeticSuffix(index) & extension)
            If Not File.Exists(candidate) Then Return candidate
            index += 1
        Loop
    End Function

    Private Shared Function AlphabeticSuffix(number As Integer) As String
        Dim result = ""
        Do
            ' Bijective base 26: decrementing first maps 1 to A and 26 to Z, and 27 goes 26 → "A",
            ' then 0 → "AA".
            number -= 1
            result = ChrW(AscW("A"c) + number Mod 26) & result
            number \= 26
        Loop While number > 0
        Return result
    End Function


    Private Sub LoadApplicableCalibration(spsPath As String, Optional observationPreamble As RssPreamble = Nothing)
        ' Cleared first, so any rejection or load failure below leaves no calibration active.
        activeCalibration = Nothing
        Dim calibrationDirectory = Path.GetDirectoryName(spsPath)
        Dim exactCalibration = Path.Combine(calibrationDirectory, Path.GetFileNameWithoutExtension(spsPath) & "-Cal.csv")
        ' Search order: "<stem>-Cal.csv" beside the file, then the most recently written
        ' "*-Cal.csv" in that folder, then the configured default.
        Dim candidate = If(File.Exists(exactCalibration),
                           exactCalibration,
                           Directory.EnumerateFiles(calibrationDirectory, "*-Cal.csv") _
            .OrderByDescending(Function(path) File.GetLastWriteTimeUtc(path)) _
            .FirstOrDefault())
        Dim usingDefaultCalibration As Boolean = False
        If String.IsNullOrWhiteSpace(candidate) AndAlso File.Exists(appOptions.DefaultCalibrationFile) Then
            candidate = appOptions.DefaultCalibrationFile
            usingDefaultCalibration = True
        End If
        If String.IsNullOrWhiteSpace(candidate) Then
            Return
        End If
        Try
            Dim calibration = CalibrationData.Load(candidate)
            Dim observationFile = currentFile
            ' A supplied preamble takes precedence over the open file for the channel-count and
            ' frequency-range check; with neither, the calibration is accepted unchecked.
            If observationPreamble IsNot Nothing Then
                Dim receiverProblem = calibration.CompatibilityProblem(
                observationPreamble.ChannelCount,
                observationPreamble.LowFrequencyHz,
                observationPreamble.HighFrequencyHz)
                If receiverProblem.Length > 0 Then
                    Add2Log($"{If(usingDefaultCalibration, "Default calibration", "Calibration")} rejected ({Path.GetFileName(candidate)}): {receiverProblem}.")
                    Return
                End If
            ElseIf observationFile IsNot Nothing Then
                Dim problem = calibration.CompatibilityProblem(
                observationFile.Header.Channels,
                observationFile.LowFrequencyHz,
                observationFile.HighFrequencyHz)
                If problem.Length > 0 Then
                    Add2Log($"{If(usingDefaultCalibration, "Default calibration", "Calibration")} rejected ({Path.GetFileName(candidate)}): {problem}.")
                    Return
                End If
            End If
            activeCalibration = calibration
            ' The calibration file is remembered only after it has been accepted.
            appOptions.LastCalibrationFile = candidate
            If usingDefaultCalibration Then
                Add2Log($"Default calibration accepted and applied: {Path.GetFileName(candidate)}; " &
                        $"{calibration.ChannelCount:N0} channels, {calibration.LowFrequencyHz / 1000000.0:0.######}–{calibration.HighFrequencyHz / 1000000.0:0.######} MHz.")
            Else
                Add2Log("Calibration file accepted and applied: " & candidate)
            End If
        Catch ex As Exception
            Add2Log("Unable to apply calibration file " & candidate & ": " & ex.Message)
        End Try
    End Sub

    Private Sub UpdateMetadataSummary(info As SpsFile, renderData As SpsRenderData)
        ' The finish time shows only the time of day and assumes the same date as the start.
        metadata.Text = $"{Path.GetFileName(DisplaySourcePath(info))}    Station: {info.Header.LocalName}    " &
                        $"{info.Header.StartTime:yyyy-MM-dd HH:mm:ss} to {info.Header.FinishTime:HH:mm:ss}    " &
                        $"Channels: {info.Header.Channels:N0}    Sweeps: {info.SweepCount:N0}    " &
                        $"Receivers: {info.ReceiverCount}    Full View average: {renderData.SweepsPerColumn:N0} sweeps/pixel"
    End Sub

    Private Shared Function DisplaySourcePath(info As SpsFile) As String
        If info Is Nothing Then Return ""
        ' The original path is preferred whenever it is set, and the working path is the fallback.
        Return If(String.IsNullOrWhiteSpace(info.OriginalFilePath), info.FilePath, info.OriginalFilePath)
    End Function

    Private Sub ProcessingValueChanged(sender As Object, e As EventArgs)
        ' Ignores changes raised while the controls are being set in code, so they are not saved
        ' back.
        If updatingControls Then Return
        Dim receiverIndex = Math.Max(0, receiverChoice.SelectedIndex)
        If receiverIndex >= gains.Length Then Return
        gains(receiverIndex) = gainControl.Value
        offsets(receiverIndex) = offsetControl.Value
        ' Only the first two receivers' gains and offsets are persisted, and they are saved on
        ' every change.
        appOptions.ColorGain1 = gains(0) : appOptions.ColorGain2 = gains(1)
        appOptions.ColorOffset1 = offsets(0) : appOptions.ColorOffset2 = offsets(1)
        SpectrographSettings.Save(appOptions)
        If currentRenderData IsNot Nothing Then
            ' A file view is redrawn after a debounce, while a live view applies the new values to
            ' the next drawn columns.
            redrawTimer.Stop() : redrawTimer.Start()
        ElseIf livePreamble IsNot Nothing Then
            coordinates.Text = $"Live display processing: receiver {receiverIndex + 1}, gain {gains(receiverIndex):0.00}, offset {offsets(receiverIndex):0}."
        End If
    End Sub

    Private Sub UpdateNormalizeControlsVisibility()
        Dim visible = appOptions.ShowNormalizeControls
        normalizeButton.Visible = visible
        normalizeSweepCountControl.Visible = visible
        normalizeSweepLabel.Visible = visible AndAlso currentFile IsNot Nothing AndAlso liveRecorder Is Nothing
        ' Hiding the controls also turns normalization off, so a hidden setting cannot stay
        ' active.
        If Not visible AndAlso normalizationEnabled Then
            normalizationEnabled = False
            normalizeButton.Text = "Normalize: Off"
            RedrawForNormalization()
        End If
        display.Invalidate()
    End Sub

    Private Function BuildLiveNormalization() As Boolean
        Dim history As UShort()()()
        Dim historyLength = Convert.ToInt32(normalizeSweepCountControl.Value)
        SyncLock liveNormalizationGate
            If liveNormalizationHistory.Count = 0 Then Return False
            ' The newest historyLength sweeps are copied under the lock, and the averaging runs
            ' outside it.
            history = liveNormalizationHistory.Skip(Math.Max(0, liveNormalizationHistory.Count - historyLength)).ToArray()
        End SyncLock
        ' The receiver and channel counts are taken from the oldest copied sweep and applied to
        ' all of them.
        Dim receivers = history(0).Length
        Dim channels = history(0)(0).Length
        Dim totals(receivers - 1)() As Double
        For receiver = 0 To receivers - 1
            ReDim totals(receiver)(channels - 1)
        Next
        For Each sweep In history
            For receiver = 0 To receivers - 1
                For channel = 0 To channels - 1
                    ' The channel index is reversed to match the row order in DisplayLiveSweep,
                    ' e.g. three sweeps of 10, 20 and 30 at channel 0 average to 20 in the last
                    ' row.
                    totals(receiver)(channels - 1 - channel) += sweep(receiver)(channel)
                Next
            Next
        Next
        ' The values are per-channel averages, as Render subtracts them from each row, and only the
        ' first two receivers are used.
        normalization1 = totals(0).Select(Function(value) CSng(value / history.Length)).ToArray()
        normalization2 = If(receivers > 1, totals(1).Select(Function(value) CSng(value / history.Length)).ToArray(), Nothing)
        coordinates.Text = $"Normalization established from the latest {history.Length:N0} live sweep(s)."
        Return True
    End Function

    Private Function SelectedNormalizationSweep(info As SpsFile) As Long
        ' Files with zero or one sweep always use sweep 0.
        If info.SweepCount <= 1 Then Return 0L
        ' The stored reference sweep is clamped into range, e.g. 800 with 500 sweeps gives 499.
        Return Math.Max(0L, Math.Min(info.SweepCount - 1L, normalizationReferenceSweep))
    End Function
End Class
