' Connects the form to a remote RSS server picked from a directory dialog, and writes the current
' file's visible region either to a new SPS file or to a CSV file on a background task. The save
' and the export share one cancellation source field, so starting either one cancels and disposes
' whatever job is still running before its own begins. Both report progress through
' UpdateProgressBar by way of a Progress(Of Integer). Choosing a server stores its host and port
' in the settings before connecting.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The outer Try reports failures in opening the directory dialog, and the inner Try reports
    ''' failures in connecting. This keeps errors inside this Async Sub, because no caller can
    ''' observe them.
    ''' </summary>
    Private Async Sub ShowRemoteServerDirectory()

        Try

            Using directory As New RemoteServerDialog(appOptions)
                ' Cancelling the dialog and confirming with no server selected take the same path,
                ' and neither changes the stored options.
                If directory.ShowDialog(Me) <> DialogResult.OK OrElse directory.SelectedServer Is Nothing Then
                    coordinates.Text = "Client mode selected; no remote server selected."
                    Return
                End If

                appOptions.ClientHost = directory.SelectedServer.Host
                appOptions.ClientPort = directory.SelectedServer.Port
                ' The choice is saved before connecting, so it stays stored even when ConnectAsync
                ' fails below.
                SpectrographSettings.Save(appOptions)
                coordinates.Text = $"Remote RSS server selected: {directory.SelectedServer.Name} ({directory.SelectedServer.Address})."
                Add2Log($"Remote RSS server selected: {directory.SelectedServer.Name} ({directory.SelectedServer.Address}).")

                Try

                    Await remoteClient.ConnectAsync(directory.SelectedServer.Host, directory.SelectedServer.Port, appOptions.Observer)
                    ' The disconnect button is shown only after ConnectAsync finishes without
                    ' throwing.
                    clientDisconnectButton.Visible = True

                Catch ex As Exception
                    coordinates.Text = "Unable to connect to the selected RSS server."
                    MessageBox.Show(Me, ex.Message, "Remote RSS Connection", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End Using

        Catch ex As Exception
            coordinates.Text = "Unable to open the RSS server directory."
            MessageBox.Show(Me, ex.Message, "RSS Server Directory", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike ClientDisconnectClicked, this leaves the disconnect button's state and text
    ''' untouched.
    ''' </summary>
    Private Async Sub DisconnectRemoteClient()
        Await remoteClient.DisconnectAsync()
    End Sub

    Private Async Sub ClientDisconnectClicked(sender As Object, e As EventArgs)
        ' Disabling the button blocks repeated clicks while the disconnect runs. This method does
        ' not restore the button afterwards.
        clientDisconnectButton.Enabled = False
        clientDisconnectButton.Text = "Disconnecting…"
        Await remoteClient.DisconnectAsync()
    End Sub

    Private Async Sub SaveSelectedSps(ByVal sender As Object, ByVal e As EventArgs)

        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Open an SPS file first.", "Nothing to Save", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The crop is worked out from the displayed view before the dialog opens, so the suggested
        ' folder and file name come from the crop's start time.
        Dim crop = SpsFileWriter.CalculateCrop(currentFile, display.CurrentLogicalView())
        Dim cropStart As DateTime = CropStartTime(crop)
        Using dialog As New SaveFileDialog()
            dialog.Title = "Save Selected Time and Frequency Region"
            dialog.Filter = "Spectrograph data (*.sps)|*.sps"
            dialog.DefaultExt = "sps"
            dialog.AddExtension = True
            ' The overwrite prompt is off because the chosen path is passed through
            ' EnsureUniqueFilePath below.
            dialog.OverwritePrompt = False
            dialog.InitialDirectory = SaveDirectory(cropStart)
            dialog.FileName = BuildObservationFileName(cropStart, ".sps")
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            ' This forces the .sps extension whatever the user typed; for example, "run.txt"
            ' becomes "run.sps".
            Dim outputPath = Path.ChangeExtension(dialog.FileName, ".sps")
            outputPath = EnsureUniqueFilePath(outputPath)
            ' The token is kept in a local, so Finally checks this job's own token even if a newer
            ' job has replaced the field in the meantime.
            cancellation?.Cancel()
            cancellation?.Dispose()
            cancellation = New CancellationTokenSource()
            Dim token = cancellation.Token
            progressBar.Value = 0
            progressBar.Visible = True
            UseWaitCursor = True
            Try
                Dim progress As New Progress(Of Integer)(AddressOf UpdateProgressBar)
                ' The token is also passed to Task.Run, so a cancel that arrives before the task
                ' starts skips the work and ends in the OperationCanceledException catch.
                Await Task.Run(Sub() SpsFileWriter.SaveCrop(currentFile, crop, outputPath, progress, token), token)

                ' The written file is read back. A sweep or channel count that differs from the
                ' crop becomes an error and is shown by the general catch.
                Dim savedFile = SpsFileReader.Inspect(outputPath)
                If savedFile.SweepCount <> crop.SweepCount OrElse savedFile.Header.Channels <> crop.ChannelCount Then
                    Throw New InvalidDataException("The saved SPS file did not pass its verification check.")
                End If

                ' N0 adds group separators in the current culture; for example, 12345 sweeps shows
                ' as "12,345" under en-US.
                coordinates.Text = $"Saved {crop.SweepCount:N0} sweeps × {crop.ChannelCount:N0} channels: {Path.GetFileName(outputPath)}"
                Add2Log("Saved cropped SPS file: " & outputPath)
            Catch ex As OperationCanceledException
                coordinates.Text = "Save canceled."
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "SPS Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Runs after success, cancel or error, so the cursor and progress bar are restored,
                ' except after a cancel by a newer save or export, which now shows them.
                If Not token.IsCancellationRequested Then UseWaitCursor = False : progressBar.Visible = False
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' This follows the same job pattern as SaveSelectedSps. Here the options form comes first, and
    ''' the save dialog itself confirms overwrites.
    ''' </summary>
    Private Async Sub ExportToCsv(ByVal sender As Object, ByVal e As EventArgs)

        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Load an SPS file before exporting CSV data.", "CSV Export", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' This crop feeds CsvExportForm only. The crop used for the export is worked out again
        ' below.
        Dim crop = SpsFileWriter.CalculateCrop(currentFile, display.CurrentLogicalView())
        Using dialog As New CsvExportForm(currentFile, crop)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            Using saveDialog As New SaveFileDialog()
                saveDialog.Title = "Export Spectrograph Data to CSV"
                saveDialog.Filter = "Delimited text (*.csv)|*.csv|All files (*.*)|*.*"
                saveDialog.DefaultExt = "csv"
                saveDialog.AddExtension = True
                saveDialog.OverwritePrompt = True
                ' The default folder and name come from DisplaySourcePath; for example, a source
                ' of "C:\data\obs.sps" suggests "obs.csv" in C:\data.
                saveDialog.InitialDirectory = Path.GetDirectoryName(DisplaySourcePath(currentFile))
                saveDialog.FileName = Path.GetFileNameWithoutExtension(DisplaySourcePath(currentFile)) & ".csv"
                If saveDialog.ShowDialog(Me) <> DialogResult.OK Then Return

                cancellation?.Cancel()
                cancellation?.Dispose()
                cancellation = New CancellationTokenSource()
                Dim token = cancellation.Token
                progressBar.Value = 0
                progressBar.Visible = True
                UseWaitCursor = True
                Try
                    ' Without the visible-portion option, Nothing is passed to CsvExporter.Export
                    ' in place of a crop.
                    Dim selectedCrop = If(dialog.Options.ExportVisiblePortion,
                        SpsFileWriter.CalculateCrop(currentFile, display.CurrentLogicalView()), Nothing)
                    Dim progress As New Progress(Of Integer)(AddressOf UpdateProgressBar)
                    Dim result = Await Task.Run(Function() CsvExporter.Export(currentFile, selectedCrop, saveDialog.FileName, dialog.Options, progress, token), token)
                    coordinates.Text = $"CSV export complete: {result.SweepsWritten:N0} sweeps."
                    Add2Log($"CSV exported: {saveDialog.FileName}; {result.SweepsWritten:N0} sweeps, {result.BytesWritten:N0} bytes.")
                Catch ex As OperationCanceledException
                    coordinates.Text = "CSV export canceled."
                Catch ex As Exception
                    MessageBox.Show(Me, ex.Message, "CSV Export Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    ' The cursor and progress bar are restored under the same rule as in
                    ' SaveSelectedSps.
                    If Not token.IsCancellationRequested Then UseWaitCursor = False : progressBar.Visible = False
                End Try
            End Using
        End Using

    End Sub

End Class
