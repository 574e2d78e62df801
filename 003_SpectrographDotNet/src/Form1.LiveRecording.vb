' Handles the live-recording side of the main form: schedule windows, status and data callbacks
' from background clients, chart snapshots, Radio Jupiter Pro (JIS) readings, SkyPipe export, and
' the start of a local or remote recording session. Callbacks that may arrive off the UI thread
' first check IsDisposed, then re-post themselves with BeginInvoke and do their work on the UI
' thread. A remote preamble becomes a copied options set and goes to StartLiveRecording.
' StartLiveRecording creates the recorder and resets the per-session state, then ShowLivePreamble
' and InitializeLiveDisplay rebuild the display. Banner text comes from UpdateBannerTemplates or
' server metadata, and is expanded by ExpandBanner.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns the clock chosen in the options, so schedule checks and the label from
    ''' ScheduleClockLabel use the same time base.
    ''' </summary>
    Private Function ScheduleNow() As Date
        If appOptions.ScheduleUseLocalTime Then Return Date.Now
        Return Date.UtcNow
    End Function

    Private Function ScheduleClockLabel() As String
        If appOptions.ScheduleUseLocalTime Then Return "Local"
        Return "UTC"
    End Function

    ''' <summary>
    ''' Returns whether now lies in the schedule window and fills its bounds and the next start.
    ''' Without daily repeat the fixed start and end are used as they are. With daily repeat only
    ''' the times of day count, and an end earlier than the start means the window wraps past
    ''' midnight. For example, with 22:00 to 02:00, a now of 01:00 gives yesterday 22:00 to today
    ''' 02:00, next start today 22:00, True; a now of 12:00 gives today 22:00 to tomorrow 02:00,
    ''' False.
    ''' </summary>
    Private Function GetScheduleWindow(now As Date, ByRef windowStart As Date, ByRef windowEnd As Date, ByRef nextStart As Date) As Boolean
        If Not appOptions.ScheduleRunDaily Then
            windowStart = appOptions.ScheduleStart
            windowEnd = appOptions.ScheduleEnd
            nextStart = windowStart
            Return now >= windowStart AndAlso now < windowEnd
        End If
        Dim startTime = appOptions.ScheduleStart.TimeOfDay
        Dim endTime = appOptions.ScheduleEnd.TimeOfDay
        ' Same-day window, e.g. 08:00 to 17:00: at 18:00 the window is already over, so nextStart
        ' moves to tomorrow 08:00 and the result is False.
        If endTime > startTime Then
            windowStart = now.Date.Add(startTime)
            windowEnd = now.Date.Add(endTime)
            nextStart = If(now < windowStart, windowStart, windowStart.AddDays(1))
            Return now >= windowStart AndAlso now < windowEnd
        End If
        ' Equal start and end times mean a full 24-hour window that is always active, anchored at
        ' the most recent occurrence of the start time.
        If endTime = startTime Then
            windowStart = If(now.TimeOfDay >= startTime, now.Date.Add(startTime), now.Date.AddDays(-1).Add(startTime))
            windowEnd = windowStart.AddDays(1)
            nextStart = windowStart.AddDays(1)
            Return True
        End If
        ' Overnight window, evening part: the window began today and ends tomorrow at the end
        ' time.
        If now.TimeOfDay >= startTime Then
            windowStart = now.Date.Add(startTime)
            windowEnd = now.Date.AddDays(1).Add(endTime)
            nextStart = windowStart.AddDays(1)
            Return True
        End If
        ' Overnight window, early-morning part: the window began yesterday, and the next one
        ' starts later today.
        If now.TimeOfDay < endTime Then
            windowStart = now.Date.AddDays(-1).Add(startTime)
            windowEnd = now.Date.Add(endTime)
            nextStart = now.Date.Add(startTime)
            Return True
        End If
        ' Between the end and the start of an overnight window nothing is active, and the coming
        ' window starts today.
        windowStart = now.Date.Add(startTime)
        windowEnd = now.Date.AddDays(1).Add(endTime)
        nextStart = windowStart
        Return False
    End Function

    ''' <summary>
    ''' Only one-off schedules can be invalid; daily schedules accept any pair, because
    ''' GetScheduleWindow handles equal and wrapping times.
    ''' </summary>
    Private Function ValidateSchedule() As Boolean
        If Not appOptions.ScheduleRunDaily AndAlso appOptions.ScheduleEnd <= appOptions.ScheduleStart Then
            MessageBox.Show(Me, "The schedule end must be later than its start.", "Invalid Schedule", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    Private Sub ShowScheduleStatus(text As String, color As Color)
        scheduleStatus.Text = text
        scheduleStatus.ForeColor = color
        scheduleStatus.Visible = True
    End Sub

    Private Sub LegacyServerStatusChanged(message As String)
        If IsDisposed Then Return
        ' The call is re-posted to the UI thread, where InvokeRequired is False, so the second
        ' pass updates the label and log directly.
        If InvokeRequired Then
            BeginInvoke(Sub() LegacyServerStatusChanged(message)) : Return
        End If
        coordinates.Text = message
        Add2Log(message)
    End Sub

    ''' <summary>
    ''' Same marshalling pattern as LegacyServerStatusChanged, for SkyPipe status messages.
    ''' </summary>
    Private Sub SkyPipeStatusChanged(message As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() SkyPipeStatusChanged(message)) : Return
        End If
        coordinates.Text = message
        Add2Log(message)
    End Sub

    ''' <summary>
    ''' Saves the chart area as a PNG. Its folder and metadata time range come from the running
    ''' recorder, else the loaded file, else today's observation folder with no metadata.
    ''' </summary>
    Private Sub SaveChartSnapshot(sender As Object, e As EventArgs)
        ' A bitmap cannot be created with a zero width or height, so a collapsed layout is
        ' skipped.
        If chartLayout.ClientSize.Width < 1 OrElse chartLayout.ClientSize.Height < 1 Then Return
        Dim recordedAtUtc = Date.UtcNow
        Dim targetDirectory As String

        Dim spsForMetadata As SpsFile = Nothing
        Dim metadataStartUtc = recordedAtUtc
        ' The finish is kept 1 ms after the start, so the range is never empty when no source
        ' supplies times.
        Dim metadataFinishUtc = recordedAtUtc.AddMilliseconds(1)

        Try
            If liveRecorder IsNot Nothing Then
                Dim recorder = liveRecorder
                targetDirectory = Path.GetDirectoryName(recorder.FilePath)
                ' Flushed before Inspect reads the recorder's file from disk, so the header read
                ' there comes from a flushed file.
                recorder.FlushSnapshot()
                spsForMetadata = SpsFileReader.Inspect(recorder.FilePath)

                ' A loaded file takes precedence for metadata even while recording; its range is
                ' the crop of the currently visible view.
                If currentFile IsNot Nothing Then
                    Dim crop = SpsFileWriter.CalculateCrop(currentFile, display.CurrentLogicalView())
                    metadataStartUtc = CropStartTime(crop)
                    metadataFinishUtc = CropEndTime(crop)
                    spsForMetadata = currentFile
                ElseIf liveTimes.Count > 0 Then
                    metadataStartUtc = liveTimes.Peek()
                    metadataFinishUtc = liveTimes.Last()
                    If metadataFinishUtc <= metadataStartUtc Then metadataFinishUtc = metadataStartUtc.AddMilliseconds(1)
                Else
                    metadataStartUtc = spsForMetadata.Header.StartTime
                    metadataFinishUtc = spsForMetadata.Header.FinishTime
                End If
            ElseIf currentFile IsNot Nothing Then
                targetDirectory = Path.GetDirectoryName(If(String.IsNullOrWhiteSpace(currentFile.OriginalFilePath), currentFile.FilePath, currentFile.OriginalFilePath))
                Dim crop = SpsFileWriter.CalculateCrop(currentFile, display.CurrentLogicalView())
                metadataStartUtc = CropStartTime(crop)
                metadataFinishUtc = CropEndTime(crop)
                spsForMetadata = currentFile
            Else
                ' With no recorder and no file, spsForMetadata stays Nothing, so the PNG is
                ' written without observation metadata.
                targetDirectory = RssDataLayout.ObservationDirectory(appOptions, recordedAtUtc, appOptions.ObservatoryName, appOptions.ReceiverName)
            End If
            Directory.CreateDirectory(targetDirectory)
            Dim fileName As String
            ' A loaded file without a recording gets an observation-style name from its crop
            ' start. Otherwise the name is the save time as yyMMddHHmmss, optionally followed by
            ' "_" and the cleaned observatory name, e.g. twelve digits then "_MyObs.png".
            If liveRecorder Is Nothing AndAlso currentFile IsNot Nothing Then
                fileName = BuildObservationFileName(metadataStartUtc, ".png")
            Else
                fileName = recordedAtUtc.ToString("yyMMddHHmmss", CultureInfo.InvariantCulture)
                Dim observatory = SanitizeFilePart(appOptions.ObservatoryName)
                ' An empty observatory name, or one equal to "unknown" in any case, is not
                ' appended.
                If appOptions.AppendObservatoryName AndAlso observatory.Length > 0 AndAlso Not observatory.Equals("unknown", StringComparison.OrdinalIgnoreCase) Then
                    fileName += "_" & observatory
                End If
                fileName += ".png"
            End If
            Dim filePath = EnsureUniqueFilePath(Path.Combine(targetDirectory, fileName))

            ' Hidden so the button does not appear in the capture; the Finally block shows it
            ' again even if saving fails.
            cameraButton.Visible = False

            chartLayout.Refresh()   ' synchronous repaint resolves any stale pixel content
            Using image As New Bitmap(chartLayout.ClientSize.Width, chartLayout.ClientSize.Height, Imaging.PixelFormat.Format32bppArgb)
                chartLayout.DrawToBitmap(image, chartLayout.ClientRectangle)
                ' DrawToBitmap on the layout alone may leave its children out, so they are painted
                ' on top explicitly.
                DrawChildControls(chartLayout, image, Point.Empty)
                image.Save(filePath, Imaging.ImageFormat.Png)
            End Using
            ' Metadata is written after the PNG exists, because Write takes the saved file's path.
            If spsForMetadata IsNot Nothing Then
                Dim metadata = ImageObservationMetadata.Create(spsForMetadata, metadataStartUtc, metadataFinishUtc, appOptions.ReceiverName)
                ImageObservationMetadata.Write(filePath, metadata)
            End If
            coordinates.Text = "Saved chart snapshot: " & Path.GetFileName(filePath)
            Add2Log("Saved chart snapshot: " & filePath)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Snapshot Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            cameraButton.Visible = True
        End Try
    End Sub

    ' Mono's DrawToBitmap on a container draws none of its children, so each visible child is
    ' drawn over it at its own place, the back-most first.
    Private Shared Sub DrawChildControls(parent As Control, image As Bitmap, origin As Point)
        ' In Windows Forms, index 0 of Controls is the front of the z-order, so counting down
        ' paints later (front) children over earlier ones.
        For index = parent.Controls.Count - 1 To 0 Step -1
            Dim child = parent.Controls(index)
            If Not child.Visible Then Continue For
            ' The child's location is relative to its parent, so the parent's offset is added; the
            ' recursion passes this absolute position on to grandchildren.
            Dim bounds As New Rectangle(origin + New Size(child.Location), child.Size)
            child.DrawToBitmap(image, bounds)
            DrawChildControls(child, image, bounds.Location)
        Next
    End Sub

    ''' <summary>
    ''' Builds a 38×24 camera glyph on a transparent background; the caller owns the returned bitmap
    ''' and must dispose it.
    ''' </summary>
    Private Shared Function CreateCameraIcon() As Bitmap
        Dim cameraIcon As New Bitmap(38, 24, Imaging.PixelFormat.Format32bppArgb)
        Using iconGraphics = Graphics.FromImage(cameraIcon)
            iconGraphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            iconGraphics.Clear(Color.Transparent)
            Using blue As New SolidBrush(Color.FromArgb(20, 137, 211)),
                  lightBlue As New SolidBrush(Color.FromArgb(177, 219, 245)),
                  white As New SolidBrush(Color.White),
                  outline As New Pen(Color.White, 1.5F)
                iconGraphics.FillRectangle(blue, 2, 5, 34, 18)
                iconGraphics.FillRectangle(lightBlue, 6, 2, 10, 5)
                iconGraphics.FillRectangle(white, 5, 8, 28, 12)
                iconGraphics.FillEllipse(blue, 13, 7, 13, 13)
                iconGraphics.DrawEllipse(outline, 16, 10, 7, 7)
                iconGraphics.FillEllipse(white, 18, 12, 3, 3)
                iconGraphics.FillEllipse(white, 29, 6, 3, 3)
            End Using
        End Using
        Return cameraIcon
    End Function

    ''' <summary>
    ''' Opens the metadata window modeless, owned by this form, for the loaded file.
    ''' </summary>
    Private Sub ShowFileMetadata(sender As Object, e As EventArgs)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Load an SPS file before viewing its metadata.", "Metadata", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim window As New MetadataForm(currentFile)
        window.Show(Me)
    End Sub

    ''' <summary>
    ''' The setting is saved right away, and the display is invalidated so annotations appear or
    ''' vanish on the next paint.
    ''' </summary>
    Private Sub ShowAnnotationsChanged(sender As Object, e As EventArgs)
        appOptions.ShowAnnotations = showAnnotationsMenuItem.Checked
        SpectrographSettings.Save(appOptions)
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' Restarts the JIS client from the current options. The old client is stopped and the last
    ''' reading cleared first, so a disabled or reconfigured client leaves no stale text in the
    ''' banner.
    ''' </summary>
    Private Sub UpdateJisClient()
        jisClient.StopClient()
        latestJisText = ""
        If appOptions.JisEnabled Then
            ' Radio Jupiter Pro is launched only for a local host with a program path set; a
            ' launch failure is logged, and the client is still started.
            If IsLocalReceiverHost(If(appOptions.JisHost, "")) AndAlso
               Not String.IsNullOrWhiteSpace(appOptions.JisProgramPath) Then
                Try
                    EnsureExternalReceiverRunning(appOptions.JisProgramPath, "Radio Jupiter Pro", False, Nothing, Nothing)
                Catch ex As Exception
                    Add2Log("Unable to start Radio Jupiter Pro: " & ex.Message)
                End Try
            End If
            jisClient.Start(appOptions)
        End If
    End Sub

    Private Sub JisStatusChanged(message As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() JisStatusChanged(message)) : Return
        End If
        coordinates.Text = message
        ' The label always shows the latest status, but the log gets an entry only when the text
        ' differs from the previous one, so repeated identical statuses do not flood it.
        If Not String.Equals(lastJisStatus, message, StringComparison.Ordinal) Then
            lastJisStatus = message
            Add2Log(message)
        End If
    End Sub

    Private Sub JisDataReceived(rawText As String)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() JisDataReceived(rawText)) : Return
        End If
        ' Readings that filter to blank are dropped and keep the previous latestJisText.
        Dim filtered = JisClient.Filter(rawText, appOptions.JisFields)
        If String.IsNullOrWhiteSpace(filtered) Then Return
        latestJisText = filtered
        ' During a remote stream the banner comes from server metadata, so local JIS text is not
        ' merged into it. The banner time is the live session start, else the loaded file's start,
        ' else now.
        If appOptions.JisShowInBanner AndAlso Not currentLiveIsRemote Then
            Dim bannerTime = If(liveRecorder IsNot Nothing, liveSessionStart,
                                If(currentFile IsNot Nothing, currentFile.Header.StartTime, Date.UtcNow))
            Dim bannerNotes = If(currentFile Is Nothing, "", currentFile.Notes)
            Dim bannerLocation = If(currentFile Is Nothing, appOptions.Location, currentFile.Header.Location)
            UpdateBannerTemplates(bannerTime,
                                  bannerNotes,
                                  bannerLocation,
                                  appOptions.Antenna,
                                  appOptions.Polarization1,
                                  appOptions.Polarization2)
        End If
        ' Automatic annotations need an active recording with a preamble. The label sits at the
        ' latest sweep's receive time and at 80% of the band. For example, 18 to 28 MHz gives 18 +
        ' 0.8 × 10 = 26 MHz.
        If appOptions.JisAnnotateAutomatically AndAlso liveRecorder IsNot Nothing AndAlso livePreamble IsNot Nothing Then
            Dim eventTime = If(latestLiveSweep Is Nothing, Date.UtcNow, latestLiveSweep.ReceivedUtc)
            Dim readingFrequency = livePreamble.LowFrequencyHz + 0.8 * (livePreamble.HighFrequencyHz - livePreamble.LowFrequencyHz)
            annotations.Add(New SpectrogramAnnotation With {.Text = filtered,
                                                            .StartTime = eventTime,
                                                            .StartFrequencyHz = readingFrequency,
                                                            .ChartNumber = Math.Max(0, receiverChoice.SelectedIndex),
                                                            .Cml = JisClient.NumericValue(rawText, "CML3 ="),
                                                            .IoPhase = JisClient.NumericValue(rawText, "IO PHASE =")})
            SaveAnnotations()
            display.Invalidate()
        End If
    End Sub

    Private Sub ExportToSkyPipeFile(sender As Object, e As EventArgs)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Load an SPS file before exporting to Radio-SkyPipe.", "SkyPipe Export", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Export options are chosen first, then the target file; cancelling either dialog ends
        ' without writing.
        Using options As New SkyPipeExportForm(currentFile)
            If options.ShowDialog(Me) <> DialogResult.OK Then Return
            Using dialog As New SaveFileDialog With {
                .Title = "Export Radio-SkyPipe Data File",
                .Filter = "SkyPipe data (*.spd)|*.spd",
                .DefaultExt = "spd",
                .AddExtension = True,
                .InitialDirectory = Path.GetDirectoryName(DisplaySourcePath(currentFile)),
                .FileName = Path.GetFileNameWithoutExtension(DisplaySourcePath(currentFile)) & ".spd"}
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Try
                    Cursor = Cursors.WaitCursor
                    ' The wait cursor is reset in Finally, so a failed export does not leave it
                    ' showing.
                    SkyPipeFileExporter.Export(currentFile, dialog.FileName, options.UseAverage, options.UseFrequency, options.SelectedValue,
                                               options.ReceiverIndex)
                    Add2Log("SkyPipe file saved: " & dialog.FileName)
                    coordinates.Text = "SkyPipe export complete: " & Path.GetFileName(dialog.FileName)
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, "SkyPipe Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    Cursor = Cursors.Default
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Starts recording a stream from a remote server. A copy of the options takes the remote
    ''' values, so the local settings stay as they were.
    ''' </summary>
    Private Sub RemotePreambleReceived(preamble As RssPreamble, remoteMetadata As RemoteObservationMetadata)
        currentRemoteMetadata = remoteMetadata
        Dim recordingOptions = appOptions.Copy()
        ' Blank remote text fields keep the local values, while latitude, longitude, time zone "0"
        ' and receiver name are always taken from the remote metadata.
        If Not String.IsNullOrWhiteSpace(remoteMetadata.Observatory) Then _
            recordingOptions.ObservatoryName = remoteMetadata.Observatory
        If Not String.IsNullOrWhiteSpace(remoteMetadata.Author) Then _
            recordingOptions.Observer = remoteMetadata.Author
        If Not String.IsNullOrWhiteSpace(remoteMetadata.Location) Then _
            recordingOptions.Location = remoteMetadata.Location
        recordingOptions.Latitude = remoteMetadata.Latitude.ToString(CultureInfo.InvariantCulture)
        recordingOptions.Longitude = remoteMetadata.Longitude.ToString(CultureInfo.InvariantCulture)
        recordingOptions.TimeZone = "0"
        recordingOptions.ReceiverName = remoteMetadata.ReceiverName
        StartLiveRecording(preamble, recordingOptions, "Remote RSS server", remoteMetadata.Notes, True)
    End Sub

    ''' <summary>
    ''' Opens a new live SPS file for a preamble and resets per-session state. Any previous recorder
    ''' is disposed first. The UTC session start names the file and is given to the recorder.
    ''' gains(0)/offsets(0) and gains(1)/offsets(1) are the settings of receivers 1 and 2.
    ''' </summary>
    Private Sub StartLiveRecording(preamble As RssPreamble, recordingOptions As SpectrographOptions,
                                   sourceDescription As String, Optional observationNotes As String = "",
                                   Optional isRemote As Boolean = False)
        Try
            liveRecorder?.Dispose()
            liveRecorder = Nothing
            liveSessionStart = Date.UtcNow
            Dim liveSpsFilePath = BuildLiveSpsPath(liveSessionStart, recordingOptions)
            liveRecorder = New LiveSpsRecorder(liveSpsFilePath, preamble, recordingOptions,
                                               liveSessionStart, observationNotes,
                                               Convert.ToDouble(gains(0)), Convert.ToDouble(offsets(0)),
                                               Convert.ToDouble(gains(1)), Convert.ToDouble(offsets(1)))
            If Not isRemote Then
                ' Local sessions copy at most eight pending clock messages into slots 1 to 8. With
                ' 3 pending the loop runs 0 to 2; with 10 pending it stops at index 7.
                For clockIndex = 0 To Math.Min(7, pendingClockMessages.Count - 1)
                    liveRecorder.SetClockMessage(clockIndex + 1, pendingClockMessages(clockIndex))
                Next
            End If
            LoadCompanionAnnotations(liveSpsFilePath)
            livePreamble = preamble
            liveConnectionActive = True
            currentLiveIsRemote = isRemote
            calibratorWindow?.SetObservationContext(liveRecorder.FilePath, preamble)
            LoadApplicableCalibration(liveRecorder.FilePath, preamble)
            ' Normalization from a previous stream does not apply to the new one; its history is
            ' cleared under the same lock object used as its gate.
            normalizationEnabled = False
            normalization1 = Nothing
            normalization2 = Nothing
            SyncLock liveNormalizationGate
                liveNormalizationHistory.Clear()
            End SyncLock
            ' Sweeps still queued from the previous session are discarded, so they are not drawn
            ' on the new canvas.
            Dim staleSweep As RssSweepEventArgs = Nothing
            While liveDisplayQueue.TryDequeue(staleSweep)
            End While
            Add2Log($"Observation started from {sourceDescription}; live SPS file: {liveSpsFilePath}")
        Catch ex As Exception
            ' On failure the status is reported and the display is not reinitialized; liveRecorder
            ' may then be Nothing.
            RssStatusChanged("Unable to start live SPS recording: " & ex.Message)
            Return
        End Try
        ' This method can run off the UI thread, so the display setup is posted to it when needed.
        If InvokeRequired Then
            BeginInvoke(Sub() ShowLivePreamble(preamble))
        Else
            ShowLivePreamble(preamble)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the display and banners for a new stream. With remote metadata, the local templates
    ''' are first expanded with remote values, then any non-blank server banner lines replace them;
    ''' otherwise local options fill the templates.
    ''' </summary>
    Private Sub ShowLivePreamble(preamble As RssPreamble)
        UpdateConfiguredReceiverMenu()
        InitializeLiveDisplay(preamble)
        calibratorWindow?.SetAdcMaximum(preamble.MaximumValue)
        If currentRemoteMetadata IsNot Nothing Then
            UpdateBannerTemplates(liveSessionStart,
                                  currentRemoteMetadata.Notes,
                                  currentRemoteMetadata.Location,
                                  currentRemoteMetadata.AntennaType,
                                  currentRemoteMetadata.AntennaPolarization1,
                                  currentRemoteMetadata.AntennaPolarization2)
            If Not String.IsNullOrWhiteSpace(currentRemoteMetadata.Banner1) Then
                bannerLine1.Text = ExpandBanner(currentRemoteMetadata.Banner1,
                                                liveSessionStart,
                                                currentRemoteMetadata.Notes,
                                                currentRemoteMetadata.Location,
                                                currentRemoteMetadata.AntennaType,
                                                currentRemoteMetadata.AntennaPolarization1,
                                                currentRemoteMetadata.AntennaPolarization2)
            End If
            If Not String.IsNullOrWhiteSpace(currentRemoteMetadata.Banner2) Then
                bannerLine2.Text = ExpandBanner(currentRemoteMetadata.Banner2,
                                                liveSessionStart,
                                                currentRemoteMetadata.Notes,
                                                currentRemoteMetadata.Location,
                                                currentRemoteMetadata.AntennaType,
                                                currentRemoteMetadata.AntennaPolarization1,
                                                currentRemoteMetadata.AntennaPolarization2)
            End If
            UpdateDisplayedBanner()
        Else
            UpdateBannerTemplates(liveSessionStart, "", appOptions.Location,
                                  appOptions.Antenna, appOptions.Polarization1,
                                  appOptions.Polarization2)
        End If
        metadata.Text = $"Live RSS stream    {preamble.ChannelCount:N0} channels    {preamble.ReceiverCount} receiver(s)    " &
                        $"{preamble.LowFrequencyHz / 1000000:F3} to {preamble.HighFrequencyHz / 1000000:F3} MHz    ADC max: {preamble.MaximumValue:N0}"
        ' In Server mode a local stream is handed to the legacy server and published; remote
        ' streams are never re-served.
        If currentModeName = "Server" AndAlso Not currentLiveIsRemote Then
            legacyServer.SetObservation(preamble, appOptions, bannerLine1.Text, bannerLine2.Text)
            PublishServer(False)
        End If
    End Sub

    Private Sub RemoteMetadataChanged(code As Integer, value As String, remoteMetadata As RemoteObservationMetadata)
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() RemoteMetadataChanged(code, value, remoteMetadata))
            Return
        End If
        currentRemoteMetadata = remoteMetadata
        Select Case code
            Case 2001
                bannerLine1.Text = ExpandBanner(value, liveSessionStart,
                                                remoteMetadata.Notes, remoteMetadata.Location,
                                                remoteMetadata.AntennaType,
                                                remoteMetadata.AntennaPolarization1,
                                                remoteMetadata.AntennaPolarization2)
            Case 2002
                bannerLine2.Text = ExpandBanner(value, liveSessionStart,
                                                remoteMetadata.Notes, remoteMetadata.Location,
                                                remoteMetadata.AntennaType,
                                                remoteMetadata.AntennaPolarization1,
                                                remoteMetadata.AntennaPolarization2)
            Case 2041 To 2044
                ApplyRemoteDisplaySuggestion(code, value)
        End Select
        If code = 2001 OrElse code = 2002 Then UpdateDisplayedBanner()
    End Sub

    Private Sub ApplyRemoteDisplaySuggestion(code As Integer, text As String)
        Dim parsed As Decimal
        If Not Decimal.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, parsed) Then Return
        ' 2041 is receiver 1 offset, 2042 receiver 2 offset, 2043 receiver 1 gain and 2044
        ' receiver 2 gain. For example, 2044 with "1.5" sets gains(1) to 1.5 if it fits the
        ' control's range.
        Dim receiver = If(code = 2042 OrElse code = 2044, 1, 0)
        If code = 2041 OrElse code = 2042 Then
            If parsed < offsetControl.Minimum OrElse parsed > offsetControl.Maximum Then Return
            offsets(receiver) = parsed
        Else
            ' Unparseable or out-of-range values are ignored, and a gain must also be positive
            ' even if the control would allow zero.
            If parsed <= 0D OrElse parsed < gainControl.Minimum OrElse parsed > gainControl.Maximum Then Return
            gains(receiver) = parsed
        End If
        ' The controls are refreshed only when the affected receiver is shown; updatingControls is
        ' True only while they are assigned.
        If receiverChoice.SelectedIndex = receiver Then
            updatingControls = True
            gainControl.Value = gains(receiver)
            offsetControl.Value = offsets(receiver)
            updatingControls = False
        End If
        coordinates.Text = $"Server display settings received: receiver {receiver + 1}, gain {gains(receiver):0.00}, offset {offsets(receiver):0}."
    End Sub

    Private Sub UpdateBannerTemplates(startTime As Date, notes As String, location As String,
                                      antenna As String, polarization1 As String,
                                      polarization2 As String)
        ' Both lines are expanded with the local templates, and UpdateDisplayedBanner then picks
        ' the one for the selected receiver.
        bannerLine1.Text = ExpandBanner(appOptions.BannerText1, startTime, notes, location, antenna, polarization1, polarization2)
        bannerLine2.Text = ExpandBanner(appOptions.BannerText2, startTime, notes, location, antenna, polarization1, polarization2)
        UpdateDisplayedBanner()
    End Sub

    Private Function ExpandBanner(template As String, startTime As Date, notes As String,
                                  location As String, antenna As String,
                                  polarization1 As String, polarization2 As String) As String
        ' Each placeholder is used as a case-insensitive regex pattern, so "<ant>" also matches.
        ' "$" in values is doubled so Regex.Replace inserts it literally, and Nothing becomes an
        ' empty string.
        Dim expand = Function(banner As String, placeholder As String, value As String) System.Text.RegularExpressions.Regex.Replace(banner, placeholder, If(value, "").Replace("$", "$$"),
    System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        ' For example, the template "<ANT> at <LOC>" with antenna "Dipole" and location "Site"
        ' becomes "Dipole at Site".
        Dim expanded = expand(If(template, ""), "<ANT>", antenna)
        expanded = expand(expanded, "<POL1>", polarization1)
        expanded = expand(expanded, "<POL2>", polarization2)
        expanded = expand(expanded, "<LOC>", location)
        ' The date is labelled UTC whatever the Kind of startTime.
        expanded = expand(expanded, "<DATE>", startTime.ToString("yyyy-MM-dd HH:mm:ss 'UTC'"))
        expanded = expand(expanded, "<NOTES>", notes)
        ' With JIS banner display off, <JIS> is removed rather than left in the text.
        expanded = expand(expanded, "<JIS>", If(appOptions.JisShowInBanner, latestJisText, ""))
        ' Line breaks become spaces and the result is trimmed, so each banner stays on one line.
        Return expanded.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
    End Function

    Private Sub UpdateDisplayedBanner()
        ' The second banner shows only when the receiver selector is visible and receiver 2 is
        ' selected.
        Dim showSecondTemplate = receiverChoice.Visible AndAlso receiverChoice.SelectedIndex = 1
        bannerLine1.Visible = Not showSecondTemplate
        bannerLine2.Visible = showSecondTemplate
    End Sub

    ''' <summary>
    ''' Switches the display from file playback to a fresh live canvas. It clears the loaded file
    ''' and stops scope playback. It also rebuilds the receiver list and resets navigation, scaling
    ''' and the time axis to the session start.
    ''' </summary>
    Private Sub InitializeLiveDisplay(preamble As RssPreamble)
        normalizeButton.Text = "Normalize: Off"
        normalizeSweepLabel.Visible = False
        currentFile = Nothing
        currentRenderData = Nothing
        scopePlaybackTimer.Stop()
        scopePlaybackCursorSweep = -1L
        If scopeWindow IsNot Nothing AndAlso Not scopeWindow.IsDisposed Then
            scopeWindow.ConfigureFilePlayback(False, 100)
        End If
        display.ExpandCanvasHorizontally = True
        ' The canvas is at least 2 pixels wide, with one row per channel.
        Dim canvasWidth = Math.Max(2, display.ClientSize.Width)
        Using blackCanvas As New Bitmap(canvasWidth, preamble.ChannelCount,
                                        Imaging.PixelFormat.Format32bppArgb)
            Using canvas = Graphics.FromImage(blackCanvas)
                canvas.Clear(Color.Black)
            End Using
            display.SetCanvas(blackCanvas, False)
        End Using
        Dim highMegahertz = CSng(preamble.HighFrequencyHz / 1_000_000)
        Dim lowMegahertz = CSng(preamble.LowFrequencyHz / 1_000_000)
        ' Maps x 0 to the canvas width, and y from the high frequency at the top to the low one at
        ' the bottom; e.g. 20,000,000 Hz becomes 20.0 MHz.
        display.Scale(0, highMegahertz, canvasWidth, lowMegahertz)
        frequencyAxis.SetRange(lowMegahertz, highMegahertz)
        receiverChoice.Items.Clear()
        For index = 1 To preamble.ReceiverCount
            receiverChoice.Items.Add("Receiver " & index)
        Next
        receiverChoice.SelectedIndex = 0
        SetDisplayReceiverVisibility(preamble.ReceiverCount > 1)
        liveTimes.Clear()
        LiveDisplayPaused = False
        liveNavigationEndSweep = 0L
        liveScaleFactor = 1
        liveScaleText.Text = "1"
        ShowPauseSymbol()
        livePausePlayButton.Visible = True
        liveNavigationPanel.Visible = True
        ' The time axis starts with a one-second span, so its range is not empty before sweeps
        ' arrive.
        timeAxis.SetRange(liveSessionStart, liveSessionStart.AddSeconds(1))
        liveDisplayTimer.Start()
        coordinates.Text = "Live display started; recording " & Path.GetFileName(liveRecorder.FilePath)
    End Sub

End Class
