' Starts live recordings from receiver preambles and handles history navigation over live
' snapshots or loaded files. A preamble starts a local recording and, for SDRPlay receivers, tries
' to negotiate control. Opening the time navigator while live pauses the display and flushes and
' reads a snapshot. A chosen time range is mapped to sweep indices and drawn by
' RenderLiveNavigationPageAsync, which reads data on a worker thread and then sets the canvas,
' scale and axes. ResumeLiveDisplay draws the newest page and clears the paused state, and the
' liveNavigationRendering flag keeps renders from overlapping.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.IO.Ports
Imports System.Net.NetworkInformation


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears any remote metadata before starting the local recording. Control negotiation is tried
    ''' only when the receiver name contains "SDRPlay", ignoring case.
    ''' </summary>
    Private Async Sub RssPreambleReceived(preamble As RssPreamble)
        currentRemoteMetadata = Nothing
        skyPipeServer.SetPreamble(preamble)
        StartLiveRecording(preamble, appOptions.Copy(), "Local receiver", "", False)
        If appOptions.ReceiverName.IndexOf("SDRPlay", StringComparison.OrdinalIgnoreCase) >= 0 Then
            ' A False result is only logged as stream-without-control; the recording started above
            ' keeps running either way.
            Dim controlAvailable As Boolean = Await rssClient.NegotiateControlAsync(1500)
            If controlAvailable Then
                Add2Log("SDRPlay2RSS receiver-control channel is available.")
            Else
                Add2Log("SDRPlay2RSS is streaming normally but does not support receiver-control commands.")
            End If
        End If
    End Sub

    Private Async Sub ResumeLiveDisplay()
        If liveRecorder Is Nothing Then Return
        ' A scope window that was showing a paused sweep is closed when live display resumes.
        If scopeWindowShowsPausedLiveSweep AndAlso scopeWindow IsNot Nothing AndAlso Not scopeWindow.IsDisposed Then
            scopeWindow.Close()
            scopeWindow = Nothing
            scopeWindowShowsPausedLiveSweep = False
        End If
        ' Kept disabled across the await so a second click cannot start another resume while the
        ' page is drawn.
        livePausePlayButton.Enabled = False
        Dim endSweep As Long = liveRecorder.SweepCount
        ' A first sweep of -1 lets the renderer pick the newest page: width times scale factor
        ' sweeps ending at the current sweep count.
        Await RenderLiveNavigationPageAsync(endSweep, -1L)
        liveNavigationEndSweep = endSweep
        currentFile = Nothing
        currentRenderData = Nothing
        ' Restarts the queue of live timestamps from the current moment.
        liveTimes.Clear()
        liveTimes.Enqueue(DateTime.UtcNow)
        LiveDisplayPaused = False
        ShowPauseSymbol()
        livePausePlayButton.Enabled = True
        coordinates.Text = "Live display resumed; collection continued while paused."
    End Sub

    Private Async Sub ShowTimeNavigator(sender As Object, e As EventArgs)
        Dim file As SpsFile = currentFile
        If liveRecorder IsNot Nothing Then
            LiveDisplayPaused = True
            ShowPlaySymbol()
            ' Flushing first makes the snapshot include sweeps still held by the recorder; the
            ' read then runs off the UI thread.
            liveRecorder.FlushSnapshot()
            Try
                file = Await Task.Run(Function() ReadLiveSnapshot())
                SetPausedLiveAnnotationContext(file)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Go to Time", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try
        End If
        ' The navigator maps times onto this span, so at least one sweep and a finish time after
        ' the start time are required.
        If file Is Nothing OrElse file.SweepCount <= 0L OrElse file.Header.FinishTime <= file.Header.StartTime Then
            MessageBox.Show(Me, "Load an observation or collect some data before selecting a time range.", "Go to Time", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' One window is reused; the handler is attached only when a window is created, so it
            ' is never added twice.
            If timeNavigatorWindow Is Nothing OrElse timeNavigatorWindow.IsDisposed Then
                timeNavigatorWindow = New TimeNavigatorForm()
                AddHandler timeNavigatorWindow.RangeRequested, AddressOf TimeRangeRequested
            End If
            timeNavigatorWindow.SetObservation(DisplaySourcePath(file), file.Header.StartTime, file.Header.FinishTime)
            If Not timeNavigatorWindow.Visible Then
                timeNavigatorWindow.StartPosition = FormStartPosition.Manual
                ' Centres the navigator over this form, clamped so it never starts left of or
                ' above the form.
                timeNavigatorWindow.Location = New Point(Left + Math.Max(0, (Width - timeNavigatorWindow.Width) \ 2), Top + Math.Max(0, (Height - timeNavigatorWindow.Height) \ 2))
                timeNavigatorWindow.Show()
            End If
            timeNavigatorWindow.BringToFront()
        End If
    End Sub

    Private Async Sub TimeRangeRequested(beginTime As DateTime, endTime As DateTime)
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0L Then Return
        Dim span As TimeSpan = currentFile.Header.FinishTime - currentFile.Header.StartTime
        If span.Ticks <= 0L Then Return
        ' Example: a one-hour file with 1200 sweeps and a begin time 15 minutes in gives 0.25, so
        ' firstSweep is 300; an end at 30 minutes gives 0.5, so lastSweep is 600.
        Dim beginFraction As Double = Math.Max(0.0, Math.Min(1.0, (beginTime - currentFile.Header.StartTime).Ticks / span.Ticks))
        Dim endFraction As Double = Math.Max(0.0, Math.Min(1.0, (endTime - currentFile.Header.StartTime).Ticks / span.Ticks))
        Dim firstSweep As Long = Math.Max(0L, Math.Min(currentFile.SweepCount - 1L, CLng(Math.Floor(beginFraction * currentFile.SweepCount))))
        ' lastSweep is exclusive and at least one past firstSweep, so the range always holds a
        ' sweep.
        Dim lastSweep As Long = Math.Max(firstSweep + 1L, Math.Min(currentFile.SweepCount, CLng(Math.Ceiling(endFraction * currentFile.SweepCount))))
        Dim sweepCount As Long = lastSweep - firstSweep
        ' Sweeps per pixel, rounded up: 300 sweeps on a 200-pixel display gives a scale factor of
        ' 2.
        liveScaleFactor = Math.Max(1, CInt(Math.Ceiling(sweepCount / Math.Max(1, display.ClientSize.Width))))
        liveScaleText.Text = liveScaleFactor.ToString(CultureInfo.InvariantCulture)
        liveNavigationEndSweep = lastSweep
        Await RenderLiveNavigationPageAsync(lastSweep, firstSweep)
    End Sub

    ''' <summary>
    ''' Wrapper for callers that cannot await the Task-returning version.
    ''' </summary>
    Private Async Sub RenderLiveNavigationPage(endSweep As Long, Optional requestedFirstSweep As Long = -1L)
        Await RenderLiveNavigationPageAsync(endSweep, requestedFirstSweep)
    End Sub

    Private Async Function RenderLiveNavigationPageAsync(endSweep As Long, Optional requestedFirstSweep As Long = -1L) As Task
        ' AndAlso binds tighter than OrElse, so this returns when there is neither a recorder nor
        ' a file, or when a render is already in progress.
        If liveRecorder Is Nothing AndAlso currentFile Is Nothing OrElse liveNavigationRendering Then Return
        liveNavigationRendering = True
        Try
            Dim file As SpsFile
            Dim isLive As Boolean = liveRecorder IsNot Nothing
            If isLive Then
                liveRecorder.FlushSnapshot()
                file = Await Task.Run(Function() ReadLiveNavigationSnapshot())
            Else
                file = currentFile
            End If
            ' Returning here still runs the Finally block, which clears the rendering flag.
            If file.SweepCount <= 0L Then Return
            Dim lastSweep As Long = Math.Max(1L, Math.Min(endSweep, file.SweepCount))
            Dim pageSweeps As Long = Math.Max(1L, CLng(Math.Max(1, display.ClientSize.Width)) * CLng(liveScaleFactor))
            ' Example: with no requested start, lastSweep 1000 and a 400-sweep page, firstSweep is
            ' 600; a requested start is clamped to 0 through lastSweep-1.
            Dim firstSweep As Long = If(requestedFirstSweep >= 0L, Math.Max(0L, Math.Min(lastSweep - 1L, requestedFirstSweep)), Math.Max(0L, lastSweep - pageSweeps))
            Dim sweepCount As Long = lastSweep - firstSweep
            Dim renderData As SpsRenderData = Await Task.Run(Function() ReadNavigationRange(file, firstSweep, sweepCount))
            currentRenderData = renderData
            currentRenderFirstSweep = firstSweep
            currentRenderSweepCount = sweepCount
            renderDataFirstSweep = firstSweep : renderDataSweepCount = sweepCount
            ' Receivers are 1-based. A SelectedIndex of -1 falls back to receiver 1.
            Dim receiver As Integer = Math.Max(1, receiverChoice.SelectedIndex + 1)
            Using canvas As Bitmap = SpsFileReader.Render(renderData, receiver, Convert.ToDouble(gains(receiver - 1)), Convert.ToDouble(offsets(receiver - 1)), file.AdcResolution, ActiveCorrection(), ActiveNormalization())
                SetPausedLiveAnnotationContext(file)
                display.SetCanvas(canvas, False)
            End Using
            ' The x axis is in sweeps and the y axis in MHz, with the high frequency at the top.
            display.Scale(CSng(firstSweep), CSng(file.HighFrequencyHz / 1000000.0), CSng(firstSweep + sweepCount), CSng(file.LowFrequencyHz / 1000000.0))
            frequencyAxis.SetRange(file.LowFrequencyHz / 1000000.0, file.HighFrequencyHz / 1000000.0)
            Dim span As TimeSpan = file.Header.FinishTime - file.Header.StartTime
            Dim totalSweeps As Long = Math.Max(1L, file.SweepCount)
            ' Page times come from sweep position as a share of the whole span: in a one-hour file
            ' of 1200 sweeps, sweep 600 falls 30 minutes after the start.
            Dim pageStart As DateTime = file.Header.StartTime + TimeSpan.FromTicks(CLng(span.Ticks * (firstSweep / totalSweeps)))
            Dim pageEnd As DateTime = file.Header.StartTime + TimeSpan.FromTicks(CLng(span.Ticks * ((firstSweep + sweepCount) / totalSweeps)))
            timeAxis.SetRange(pageStart, pageEnd)
            ' Banner templates are left unchanged for a remote live stream.
            If Not isLive OrElse Not currentLiveIsRemote Then
                UpdateBannerTemplates(pageStart, file.Notes, file.Header.Location, appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
            End If
            liveNavigationEndSweep = lastSweep
            coordinates.Text = If(isLive, String.Format("Paused display: sweeps {0:N0}–{1:N0}; Scale Factor {2:N0}. Collection continues.", firstSweep + 1L, lastSweep, liveScaleFactor), String.Format("File display: sweeps {0:N0}–{1:N0}; Scale Factor {2:N0}.", firstSweep + 1L, lastSweep, liveScaleFactor))
        Catch ex As Exception
            ' Errors go to the status text instead of propagating out of the Async Sub callers.
            coordinates.Text = "Unable to draw the history page: " & ex.Message
        Finally
            liveNavigationRendering = False
        End Try
    End Function

End Class
