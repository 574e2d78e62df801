' Loads spectrograph data into the form's display in three ways: opening an SPS file directly,
' converting a FITS file to a temporary SPS file and loading that, and rebuilding the full view
' after a resize. Each path reads the file on a background task via Task.Run. Back on the UI
' thread it replaces the shared current-file and render-data fields, renders the selected
' receiver, sets the canvas and axis ranges, and refreshes the metadata summary. The FITS and SPS
' loads share one CancellationTokenSource field, and each new load cancels and disposes the
' previous one before creating its own. The resize rebuild uses two flags so that only one rebuild
' runs at a time, and a request that arrives during a rebuild is replayed after it ends.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Text.Json.Serialization

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Runs as a one-shot timer callback: the timer is stopped first, so each scheduled resize
    ''' produces at most one rebuild pass.
    ''' </summary>
    Private Async Sub ResizeRenderTimerTick(sender As Object, e As EventArgs)
        resizeRenderTimer.Stop()
        If currentFile Is Nothing OrElse Not appOptions.RebuildFullViewOnResize Then Return
        ' A resize during a running rebuild is only recorded here; the running pass's Finally
        ' block schedules it again.
        If resizeRebuildRunning Then
            resizeRebuildRequested = True
            Return
        End If

        resizeRebuildRunning = True
        resizeRebuildRequested = False
        ' The file is captured before the Await, so the check after the background read can tell
        ' whether another file was loaded in the meantime.
        Dim rebuildFile = currentFile
        ' Clamped to at least 1 so a zero-width display still gives the reader a valid column
        ' count.
        Dim displayWidth = Math.Max(1, display.ClientSize.Width)
        coordinates.Text = $"Rebuilding full view for {displayWidth:N0} display pixels…"

        Try
            ' This pass scans every sweep before the view can be rebuilt, so keep
            ' the scan work off the Forms thread while the display controls update
            ' here on the UI thread.
            Dim renderData = Await Task.Run(
                Function() SpsFileReader.ReadFullViewData(rebuildFile, displayWidth, Nothing, Nothing))
            ' The result is discarded if a different file became current during the background
            ' read, so it cannot overwrite the newer view.
            If currentFile IsNot rebuildFile Then Return

            currentRenderData = renderData
            currentRenderFirstSweep = 0
            currentRenderSweepCount = rebuildFile.SweepCount
            renderDataFirstSweep = 0 : renderDataSweepCount = rebuildFile.SweepCount
            ' SelectedIndex is -1 when nothing is selected, which becomes receiver 1. The receiver
            ' number is 1-based, but gains and offsets are indexed from 0.
            Dim receiverNumber = Math.Max(1, receiverChoice.SelectedIndex + 1)
            Dim rebuiltImage = SpsFileReader.Render(
                renderData, receiverNumber, gains(receiverNumber - 1), offsets(receiverNumber - 1), rebuildFile.AdcResolution, ActiveCorrection(), ActiveNormalization())
            display.SetCanvas(rebuiltImage, False)
            rebuiltImage.Dispose()

            ' Hz values are shown in MHz; for example, 30000000 Hz gives 30. When the high
            ' frequency is not positive, the axis falls back to the header's channel count.
            Dim lowFrequency = If(rebuildFile.LowFrequencyHz > 0, rebuildFile.LowFrequencyHz / 1000000, 0)
            Dim highFrequency = If(rebuildFile.HighFrequencyHz > 0, rebuildFile.HighFrequencyHz / 1000000, rebuildFile.Header.Channels)
            display.Scale(0, highFrequency, rebuildFile.SweepCount, lowFrequency)
            frequencyAxis.SetRange(lowFrequency, highFrequency)
            timeAxis.SetRange(rebuildFile.Header.StartTime, rebuildFile.Header.FinishTime)
            UpdateMetadataSummary(rebuildFile, renderData)
            coordinates.Text = $"Full view rebuilt: {renderData.SweepsPerColumn:N0} sweeps/pixel."
        Catch exception As Exception
            coordinates.Text = "Unable to rebuild full view after resizing."
            MessageBox.Show(Me, exception.Message, "Display Rebuild Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Runs after both success and failure, so the running flag always clears. A queued
            ' request is replayed only if the option is still enabled.
            resizeRebuildRunning = False
            If resizeRebuildRequested AndAlso appOptions.RebuildFullViewOnResize Then
                resizeRebuildRequested = False
                ScheduleResizeRebuild()
            End If
        End Try
    End Sub

    ' Handles Menu: File -> Open SPS File.

    Private Async Sub OpenSps(sender As Object, e As EventArgs)
        ' Falls back to the data root directory when no directory was remembered or the remembered
        ' one no longer exists.
        Dim initialDirectory = appOptions.LastSpsDirectory
        If String.IsNullOrWhiteSpace(initialDirectory) OrElse Not IO.Directory.Exists(initialDirectory) Then
            initialDirectory = RssDataLayout.RootDirectory(appOptions)
        End If
        Using openFile As OpenFileDialog = New OpenFileDialog()
            With openFile
                .Title = "Open CaldaTra Spectrograph Data"
                .Filter = "Spectrograph data (*.sps)|*.sps|All files (*.*)|*.*"
                .CheckFileExists = True
                .InitialDirectory = initialDirectory
            End With

            If openFile.ShowDialog(Me) = DialogResult.OK Then
                ' The directory is remembered and saved before loading, so it is kept even if the
                ' load then fails.
                appOptions.LastSpsDirectory = IO.Path.GetDirectoryName(openFile.FileName)
                SpectrographSettings.Save(appOptions)
                Await LoadSpsAsync(openFile.FileName)
            End If
        End Using
    End Sub

    ' Handles Menu: File -> Open FITS File.

    Private Async Sub OpenFits(sender As Object, e As EventArgs)
        Dim initialDirectory = appOptions.LastSpsDirectory
        If String.IsNullOrWhiteSpace(initialDirectory) OrElse Not IO.Directory.Exists(initialDirectory) Then
            initialDirectory = RssDataLayout.RootDirectory(appOptions)
        End If
        Using openFile As OpenFileDialog = New OpenFileDialog()
            With openFile
                .Title = "Open CaldaTra FITS Observation"
                .Filter = "FITS files (*.fits;*.fit)|*.fits;*.fit|All files (*.*)|*.*"
                .CheckFileExists = True
                .InitialDirectory = initialDirectory
            End With

            If openFile.ShowDialog(Me) = DialogResult.OK Then
                appOptions.LastSpsDirectory = IO.Path.GetDirectoryName(openFile.FileName)
                SpectrographSettings.Save(appOptions)
                ' Any load already in progress is cancelled before this import takes over the
                ' shared cancellation source.
                cancellation?.Cancel()
                cancellation?.Dispose()
                cancellation = New Threading.CancellationTokenSource()
                Dim token = cancellation.Token
                progressBar.Value = 0
                progressBar.Visible = True
                UseWaitCursor = True
                coordinates.Text = $"Reading {IO.Path.GetFileName(openFile.FileName)}…"
                Dim spsDirectory = IO.Path.Combine(IO.Path.GetTempPath(), "CaldaTraSpectrograph", "FitsCache")
                IO.Directory.CreateDirectory(spsDirectory)
                ' A GUID file name gives each conversion its own output file in the temporary
                ' cache folder.
                Dim spsPath = IO.Path.Combine(spsDirectory, $"{Guid.NewGuid():N}.sps")
                Try
                    Dim reportProgress = New Progress(Of Integer)(AddressOf UpdateProgressBar)
                    ' The token goes both to Task.Run and to the converter; either way,
                    ' cancellation surfaces as OperationCanceledException and is caught below.
                    Await Task.Run(Sub()
                                       FitsFileImporter.ConvertToSps(openFile.FileName,
                                                                   spsPath,
                                                                   reportProgress,
                                                                   token)
                                   End Sub, token)
                    ' Passing the FITS path as the original path makes the log, annotations and
                    ' calibration refer to the FITS file rather than the temporary SPS file.
                    ' LoadSpsAsync replaces the cancellation source again and reports its own
                    ' errors.
                    Await LoadSpsAsync(spsPath, openFile.FileName)
                Catch canceledException As OperationCanceledException
                    coordinates.Text = "FITS load canceled."
                Catch exception As Exception
                    coordinates.Text = "Unable to load FITS file."
                    MessageBox.Show(Me, exception.Message, "FITS Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    UseWaitCursor = False
                    progressBar.Visible = False
                End Try
            End If
        End Using
    End Sub

    ' Reads an SPS file.

    Private Async Function LoadSpsAsync(filePath As String, Optional originalPath As String = Nothing) As Task
        ' Pending resize work is dropped, so a queued rebuild does not start while the new file
        ' loads.
        resizeRenderTimer.Stop()
        resizeRebuildRequested = False
        cancellation?.Cancel()
        cancellation?.Dispose()
        cancellation = New Threading.CancellationTokenSource()
        Dim token = cancellation.Token
        progressBar.Value = 0
        progressBar.Visible = True
        coordinates.Text = $"Reading {IO.Path.GetFileName(filePath)}…"
        UseWaitCursor = True
        Dim recoveredSourceFile As SpsFile = Nothing
        Try
            ' The token only stops the task from starting; once Inspect is running, it completes
            ' regardless.
            Dim data = Await Task.Run(Function() SpsFileReader.Inspect(filePath), token)
            data.OriginalFilePath = If(originalPath, "")
            ' Preparing renderables and signal data could turn into a long-running
            ' process depending on the file's size.
            ' To capture progress information, a Progress object is needed for the
            ' background Function to place updates. Its ProgressChanged event will
            ' receive progress reports on the UI thread. (See ProgressChanged event.)
            Dim reportProgress = New Progress(Of Integer)(AddressOf UpdateProgressBar)

            Dim renderData = Await Task.Run(Function() SpsFileReader.ReadFullViewData(data,
                                                                                      display.ClientSize.Width,
                                                                                      progress:=reportProgress,
                                                                                      cancellationToken:=token),
                                            token)
            ' ReadFullViewData stops its reports at 90; the read is complete here.
            UpdateProgressBar(100)

            ' The shared fields are set only after both background reads succeed, so a failed or
            ' cancelled load leaves the previous file displayed.
            currentFile = data
            currentRenderData = renderData
            currentRenderFirstSweep = 0
            currentRenderSweepCount = data.SweepCount
            renderDataFirstSweep = 0 : renderDataSweepCount = data.SweepCount
            normalizationEnabled = False
            normalization1 = Nothing
            normalization2 = Nothing
            normalizeButton.Text = "Normalize: Off"
            ' The default normalization reference is the middle sweep. For example, 1000 sweeps
            ' give index 500, which the label shows as sweep 501 because the label is 1-based.
            normalizationReferenceSweep = data.SweepCount \ 2
            normalizeSweepLabel.Visible = appOptions.ShowNormalizeControls
            normalizeSweepLabel.Text = $"Reference sweep {normalizationReferenceSweep + 1:N0}"
            LiveDisplayPaused = False
            liveNavigationEndSweep = data.SweepCount
            ' The live scale starts at the number of sweeps merged per column, and is never below
            ' 1.
            liveScaleFactor = Math.Max(1, renderData.SweepsPerColumn)
            liveScaleText.Text = liveScaleFactor.ToString(CultureInfo.InvariantCulture)
            livePausePlayButton.Visible = False
            liveNavigationPanel.Visible = True
            If appOptions.UseCorrection AndAlso Not String.IsNullOrWhiteSpace(appOptions.CorrectionFilePath) Then
                correctionFilePath = ""
                LoadCorrectionFile(appOptions.CorrectionFilePath)
            End If

            ' The receiver list is rebuilt for each file. A second entry is added only when the
            ' file reports exactly two receivers.
            receiverChoice.Items.Clear()
            receiverChoice.Items.Add("Receiver 1")
            If data.ReceiverCount = 2 Then receiverChoice.Items.Add("Receiver 2")
            receiverChoice.SelectedIndex = 0
            SetDisplayReceiverVisibility(data.ReceiverCount > 1)

            ' Receiver 1 is rendered because the selection was just reset to index 0, and its gain
            ' and offset are at index 0.
            Dim renderedImage = SpsFileReader.Render(renderData, 1, gains(0), offsets(0), data.AdcResolution, ActiveCorrection(), ActiveNormalization())
            ' The render data is already fitted to the pane, so this image is stored
            ' one pixel per stored item and placed with no further scaling.
            ' The caller owns the returned image's lifetime.
            display.ExpandCanvasHorizontally = False
            display.SetCanvas(renderedImage, False)
            renderedImage.Dispose()

            Dim lowFrequency = If(data.LowFrequencyHz > 0, data.LowFrequencyHz / 1000000, 0)
            Dim highFrequency = If(data.HighFrequencyHz > 0, data.HighFrequencyHz / 1000000, data.Header.Channels)
            display.Scale(0, highFrequency, data.SweepCount, lowFrequency)
            frequencyAxis.SetRange(lowFrequency, highFrequency)
            timeAxis.SetRange(data.Header.StartTime, data.Header.FinishTime)
            ' Metadata belongs to its source file, so clear any remote reference
            ' left over from the previously viewed spectrogram.
            currentRemoteMetadata = Nothing
            UpdateBannerTemplates(data.Header.StartTime, data.Notes, data.Header.Location,
                                  appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
            ' Annotations and calibration are looked up against the FITS path when there is one,
            ' and otherwise against the loaded SPS path.
            Dim sourcePath = If(String.IsNullOrWhiteSpace(originalPath), filePath, originalPath)
            LoadCompanionAnnotations(sourcePath)
            LoadApplicableCalibration(sourcePath)
            If scopeWindow IsNot Nothing AndAlso Not scopeWindow.IsDisposed Then
                scopeWindow.ConfigureFilePlayback(liveRecorder Is Nothing, ScopeSamplePeriodMilliseconds())
            End If
            UpdateMetadataSummary(data, renderData)
            coordinates.Text = "Drag to zoom. Right-click for annotations; double-click or press Escape for Full View."
            ' Only direct SPS loads are checked for recovered errors; files converted from FITS go
            ' straight to the FITS log entry.
            If String.IsNullOrWhiteSpace(originalPath) Then
                Add2Log("Loaded SPS file: " & filePath)
                If SpsFileReader.HasRecoveredErrors(data) Then recoveredSourceFile = data
            Else
                Add2Log("Loaded FITS file: " & originalPath)
            End If
        Catch canceled As OperationCanceledException
            coordinates.Text = "Load canceled."
        Catch exception As Exception
            coordinates.Text = "Unable to load file."
            MessageBox.Show(Me, exception.Message, "SPS Load Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            UseWaitCursor = False
            progressBar.Visible = False
        End Try

        ' The save prompt runs after the Finally block, so the wait cursor and progress bar are
        ' already cleared. It is reached only after a successful SPS load with recovered errors.
        If recoveredSourceFile IsNot Nothing Then
            Await PromptToSaveCorrectedSpsAsync(recoveredSourceFile)
        End If
    End Function

End Class
