Imports System.IO
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    Private Sub ExitApplication(sender As Object, e As EventArgs)
        ' Closes every open window, each running its own closing cleanup, and ends the program.
        Application.Exit()
    End Sub

    Private Sub DisplayMouseEnter(sender As Object, e As EventArgs)
        ' Records that the pointer is over the chart.
        displayMouseInside = True
    End Sub

    Private Sub DisplayMouseLeave(sender As Object, e As EventArgs)
        displayMouseInside = False
        ' Repaints on leave so anything drawn only while the pointer is inside is cleared.
        display.Invalidate()
    End Sub

    Private Sub BeginAnnotationAtEvent(sender As Object, e As EventArgs)
        ' The label starts at the right-click point and then follows the pointer.
        annotationTextPoint = chartContextPoint
        BeginAnnotation(False)
    End Sub

    Private Sub BeginRegionAnnotationAtEvent(sender As Object, e As EventArgs)
        ' Works like the point annotation above, but passes True to BeginAnnotation.
        annotationTextPoint = chartContextPoint
        BeginAnnotation(True)
    End Sub

    ''' <summary>
    ''' Detaches every handler that was attached to this calibrator window, including this
    ''' FormClosed handler, so the closed window keeps no reference to this form. The field is
    ''' cleared only if it still points at this window, so a newer calibrator opened in the meantime
    ''' stays registered.
    ''' </summary>
    Private Sub DisposeCalibratorWindow(sender As Object, e As FormClosedEventArgs)
        Dim window = DirectCast(sender, FormCalibrator)
        RemoveHandler window.CalibrationFileLoaded, AddressOf CalibrationFileLoaded
        RemoveHandler window.DefaultCalibrationFileRequested, AddressOf DefaultCalibrationFileRequested
        RemoveHandler window.CommandRequested, AddressOf CalibratorCommandRequested
        RemoveHandler window.CalibrationStartRequested, AddressOf CalibratorStartRequested
        RemoveHandler window.CalibrationCancelRequested, AddressOf CalibratorCancelRequested
        RemoveHandler window.ManualAttenuationRequested, AddressOf CalibratorManualAttenuationRequested
        RemoveHandler window.CalibrationFileSaved, AddressOf CalibrationFileSaved
        RemoveHandler window.AutomaticCalibrationRequested, AddressOf StartAutomaticSdrPlayCalibration
        RemoveHandler window.CalibrationCycleCompleted, AddressOf AutomaticCalibrationCycleCompleted
        RemoveHandler window.FormClosed, AddressOf DisposeCalibratorWindow
        If calibratorWindow Is window Then calibratorWindow = Nothing
    End Sub

    ''' <summary>
    ''' Does the same cleanup as the calibrator for the SDRPlay control window: it unhooks the log
    ''' and close handlers and clears the field only when it still refers to this window.
    ''' </summary>
    Private Sub DisposeSdrPlayControlWindow(sender As Object, e As FormClosedEventArgs)
        Dim window = DirectCast(sender, SdrPlayControlForm)
        RemoveHandler window.LogMessage, AddressOf Add2Log
        RemoveHandler window.FormClosed, AddressOf DisposeSdrPlayControlWindow
        If sdrPlayControlWindow Is window Then sdrPlayControlWindow = Nothing
    End Sub

    Private Sub OnCorrectionWizardCanceled()
        Dim completion As TaskCompletionSource(Of CorrectionCaptureResult)
        ' The pending completion is taken and the capture fields are cleared together under the
        ' lock, then the task is canceled outside it. With no capture pending, completion is
        ' Nothing and the call is skipped.
        SyncLock correctionCaptureGate
            completion = correctionCaptureCompletion
            correctionCaptureCompletion = Nothing
            correctionCaptureSums = Nothing
        End SyncLock
        completion?.TrySetCanceled()
    End Sub

    ''' <summary>Shows a 0 to 100 progress value in the status bar.</summary>
    Private Sub UpdateProgressBar(percent As Integer)
        ' Out-of-range values are clamped, not rejected. For example, 150 shows as 100 and -5
        ' shows as 0.
        progressBar.Value = Math.Max(0, Math.Min(100, percent))
    End Sub

    Private Sub ExportCurrentObservationToFits(outputPath As String, progress As IProgress(Of Integer), token As CancellationToken)
        ' Runs synchronously on the caller's thread, passing progress and cancellation straight
        ' through to the exporter.
        FitsFileExporter.Export(currentFile, outputPath, progress, token)
    End Sub

    Private Async Sub HandleCompletedObservationExport(savedPath As String)
        ' The FITS file goes beside the saved file with only the extension changed. For example,
        ' obs.sps becomes obs.fits.
        Dim fitsPath = Path.ChangeExtension(savedPath, ".fits")
        If MessageBox.Show(Me, $"Export the saved observation to FITS as {Path.GetFileName(fitsPath)}?", "FITS Export",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        progressBar.Value = 0
        progressBar.Visible = True
        coordinates.Text = "Exporting " & Path.GetFileName(fitsPath) & "…"
        Try
            ' This Progress is created on the UI thread, so UpdateProgressBar runs there even
            ' though the export reports from a pool thread.
            Dim progress As IProgress(Of Integer) = New Progress(Of Integer)(AddressOf UpdateProgressBar)
            ' The saved file is inspected again from disk rather than taken from currentFile. The
            ' token is None, so this export cannot be canceled.
            Await Task.Run(Sub() FitsFileExporter.Export(SpsFileReader.Inspect(savedPath), fitsPath, progress, CancellationToken.None))
            coordinates.Text = "FITS export complete: " & Path.GetFileName(fitsPath)
            Add2Log("FITS file saved: " & fitsPath)
        Catch ex As Exception
            coordinates.Text = "Unable to export FITS file."
            MessageBox.Show(Me, ex.Message, "FITS Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The bar is hidden whether the export succeeded or failed.
            progressBar.Visible = False
        End Try
    End Sub

    Private Function ReadLiveSnapshot() As SpsFile
        ' Each call reads the recorder's file afresh, so liveRecorder must not be Nothing.
        Return SpsFileReader.Inspect(liveRecorder.FilePath)
    End Function

    Private Function ReadLiveNavigationSnapshot() As SpsFile
        Return SpsFileReader.Inspect(liveRecorder.FilePath)
    End Function

    Private Function ReadNavigationRange(file As SpsFile, firstSweep As Long, sweepCount As Long) As SpsRenderData
        ' Reads at the current liveScaleFactor, with no way to cancel.
        Return SpsFileReader.ReadRangeData(file, firstSweep, sweepCount, liveScaleFactor, CancellationToken.None)
    End Function
End Class
