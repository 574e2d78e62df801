' Offers to save a repaired copy of a loaded SPS file, and normalizes the display against a
' reference block of sweeps. PromptToSaveCorrectedSpsAsync writes the whole file through
' SpsFileWriter.SaveCrop on a worker thread and refuses to overwrite the source.
' ToggleNormalization builds reference arrays from the live recording or from the loaded file,
' then sets normalizationEnabled and redraws. NormalizeRebuildTimerTick rebuilds the loaded-file
' references while normalization stays on. RedrawForNormalizationAsync either reruns the
' loaded-file redraw or re-renders the live navigation page.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Threading.Tasks

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Sps File Manipulations"

    Private Async Function PromptToSaveCorrectedSpsAsync(info As SpsFile) As Task
        Dim openedFile As SpsFile = info
        If MessageBox.Show(Me, "RSSDN corrected one or more sweep framing errors while loading this file." & Environment.NewLine &
                            Environment.NewLine &
                            "Would you like to save a corrected SPS copy?",
                            "Save Corrected SPS File",
                            MessageBoxButtons.YesNo,
                            MessageBoxIcon.Information) <> DialogResult.Yes Then

            Return
        End If

        Dim directory = Path.GetDirectoryName(openedFile.FilePath)
        Dim baseName = Path.GetFileNameWithoutExtension(openedFile.FilePath)
        Dim suggestedName = baseName & "_corrected.sps"

        Using saveDialog As New SaveFileDialog With {
        .Title = "Save Corrected SPS As",
        .Filter = "Spectrograph data (*.sps)|*.sps|All files (*.*)|*.*",
        .InitialDirectory = directory,
        .FileName = suggestedName,
        .DefaultExt = "sps",
        .AddExtension = True,
        .OverwritePrompt = True
    }

            If saveDialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            ' Full paths are compared case-insensitively, so "C:\Data\x.sps" and "c:\data\X.SPS"
            ' count as the same file and the save is refused.
            If Path.GetFullPath(saveDialog.FileName).Equals(Path.GetFullPath(openedFile.FilePath), StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show(Me,
                    "Choose a different filename so the damaged original remains available.",
                    "Save Corrected SPS File",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
                Return
            End If

            ' The region covers every sweep and channel and the file's full frequency range, so
            ' SaveCrop writes the whole file as loaded rather than a subset.
            Dim region = New SpsCropRegion With {
            .FirstSweep = 0,
            .SweepCount = openedFile.SweepCount,
            .FirstChannel = 0,
            .ChannelCount = openedFile.Header.Channels,
            .LowFrequencyHz = openedFile.LowFrequencyHz,
            .HighFrequencyHz = openedFile.HighFrequencyHz
        }

            progressBar.Value = 0
            progressBar.Visible = True
            UseWaitCursor = True

            Try
                ' Progress captures the UI context here, so UpdateProgressBar runs on the UI
                ' thread even though SaveCrop runs inside Task.Run.
                Dim progress = New Progress(Of Integer)(AddressOf UpdateProgressBar)
                Await Task.Run(Sub() SpsFileWriter.SaveCrop(openedFile, region, saveDialog.FileName, progress, cancellation.Token))

                Add2Log("Corrected SPS copy saved: " & saveDialog.FileName)
                coordinates.Text = "Corrected SPS copy saved: " & Path.GetFileName(saveDialog.FileName)
            Catch ex As Exception
                Add2Log("Unable to save corrected SPS copy: " & ex.Message)
                MessageBox.Show(Me, ex.Message, "Corrected SPS Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                UseWaitCursor = False
                progressBar.Visible = False
            End Try
        End Using
    End Function

#End Region

#Region "Offline normalization scans"

    Private Async Sub ToggleNormalization(sender As Object, e As EventArgs)
        ' Turning off needs no rebuild. The stored reference arrays are kept, and only the flag
        ' changes before the redraw.
        If normalizationEnabled Then
            normalizationEnabled = False
            normalizeButton.Text = "Normalize: Off"
            coordinates.Text = "Normalization off."
            Await RedrawForNormalizationAsync()
            Return
        End If
        ' Disabling the button stops a second click from starting an overlapping async build.
        ' Finally re-enables it on every path, including the early Return.
        normalizeButton.Enabled = False

        Try
            ' A live recorder with a preamble takes precedence over a loaded file. With neither,
            ' valid is False and the not-enough-sweeps message appears.
            Dim valid = If(liveRecorder IsNot Nothing AndAlso livePreamble IsNot Nothing,
                           BuildLiveNormalization(),
                           If(currentFile IsNot Nothing, Await BuildLoadedNormalizationAsync(), False))
            If Not valid Then
                MessageBox.Show(Me, "There are not yet enough sweeps available to establish normalization.", "Normalize", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            normalizationEnabled = True
            normalizeButton.Text = "Normalize: On"
            Await RedrawForNormalizationAsync()
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Normalization Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            normalizeButton.Enabled = True
        End Try
    End Sub

    Private Async Function BuildLoadedNormalizationAsync() As Task(Of Boolean)
        Dim sourceFile As SpsFile = currentFile
        If sourceFile Is Nothing OrElse sourceFile.SweepCount <= 0 Then Return False
        Dim selectedSweep As Long = SelectedNormalizationSweep(sourceFile)
        ' Capping at SweepCount means a file shorter than the requested count uses all of its
        ' sweeps.
        Dim referenceCount As Long = Math.Min(CLng(normalizeSweepCountControl.Value), sourceFile.SweepCount)
        ' The block is centred on the selected sweep and clamped to the file. With 1000 sweeps,
        ' count 50 and selected 990: first = max(0, min(950, 965)) = 950, giving sweeps 950–999.
        ' With selected 10: min(950, -15) gives -15, which clamps to 0.
        Dim first As Long = Math.Max(0L, Math.Min(sourceFile.SweepCount - referenceCount, selectedSweep - referenceCount \ 2))
        Dim referenceData As SpsRenderData = Await Task.Run(Function() SpsFileReader.ReadRangeData(sourceFile, first, referenceCount, CInt(referenceCount), Nothing))
        ' If another file was opened during the await, this result belongs to the old file and is
        ' discarded.
        If currentFile IsNot sourceFile Then Return False
        normalization1 = CType(referenceData.Receiver1.Clone(), Single())
        ' Without a second receiver, normalization2 stays Nothing.
        normalization2 = If(referenceData.Receiver2 Is Nothing, Nothing, CType(referenceData.Receiver2.Clone(), Single()))
        ' Adding 1 turns the zero-based sweep index into one-based display numbering.
        normalizeSweepLabel.Text = $"Reference sweep {selectedSweep + 1:N0}"
        coordinates.Text = $"Normalization established from sweeps {first + 1:N0}–{first + referenceCount:N0}."
        Return True
    End Function

    Private Async Sub NormalizeRebuildTimerTick(sender As Object, e As EventArgs)
        ' Stopping first means each start of the timer produces at most one rebuild.
        normalizeRebuildTimer.Stop()
        ' The rebuild applies only to a loaded file with normalization on, and is skipped while a
        ' live recorder exists.
        If Not normalizationEnabled OrElse currentFile Is Nothing OrElse liveRecorder IsNot Nothing Then Return
        normalizeButton.Enabled = False
        Try
            ' A False result (file changed or empty) keeps the old references and skips the
            ' redraw.
            If Await BuildLoadedNormalizationAsync() Then Await RedrawForNormalizationAsync()
        Catch ex As Exception
            ' Errors go to the status text, not a dialog.
            coordinates.Text = "Unable to rebuild normalization: " & ex.Message
        Finally
            normalizeButton.Enabled = True
        End Try
    End Sub

    Private Async Function RedrawForNormalizationAsync() As Task
        If currentRenderData IsNot Nothing AndAlso currentFile IsNot Nothing Then
            ' The redraw timer is stopped and its tick handler is run at once, so the new
            ' normalization shows immediately.
            redrawTimer.Stop()
            RedrawTimerTick(Nothing, EventArgs.Empty)
            display.Invalidate()
            Return
        End If
        ' Otherwise the live navigation page is re-rendered, but only if one has been shown.
        If currentFile IsNot Nothing AndAlso liveNavigationEndSweep > 0 Then
            Await RenderLiveNavigationPageAsync(liveNavigationEndSweep, -1L)
            display.Invalidate()
        End If
    End Function

#End Region

End Class
