' Builds the form's right-hand control panel, the chart context menu and the mode menu, and
' handles switching between Stand Alone, Server and Client modes. It also saves the visible
' spectrogram with time metadata and maps a saved image's time span back onto the loaded SPS file.
' The controls and their handlers share form state: currentFile, the live-connection flags,
' currentModeName and appOptions. Crop and metadata times come from a linear scale between the
' file header's start and finish times over its sweep count. UI updates that may come from other
' threads are marshalled back to the form's thread before they touch menus.
Imports System.Collections.Concurrent
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text.Json

Partial Public Class Form1
    Inherits Form

    Private Function BuildDisplayControls() As Control
        ' The panel fills top-down in the order of the Controls.Add calls below: Start/Disconnect,
        ' the live navigation row, the heading, receiver choice, offset, gain and the normalize
        ' controls. AutoScroll lets the column scroll when the form is shorter than the stack.
        Dim panel As New FlowLayoutPanel() With {
            .Dock = DockStyle.Right,
            .FlowDirection = FlowDirection.TopDown,
            .WrapContents = False,
            .Padding = New Padding(12),
            .BackColor = Color.FromArgb(238, 238, 238)
        }
        panel.AutoScroll = True
        Dim displayLabel As New Label() With {
            .Text = "Display Processing",
            .AutoSize = True,
            .Font = New Font(Font, FontStyle.Bold)
        }
        localRadioStartButton.Text = "Start"
        localRadioStartButton.Width = 165
        localRadioStartButton.Height = 42
        localRadioStartButton.Font = New Font(Font.FontFamily, 11.0F, FontStyle.Bold)
        localRadioStartButton.Margin = New Padding(3, 4, 3, 18)
        clientDisconnectButton.Text = "Disconnect"
        clientDisconnectButton.Width = 165
        clientDisconnectButton.Height = 42
        clientDisconnectButton.Font = New Font(Font.FontFamily, 11.0F, FontStyle.Bold)
        clientDisconnectButton.Margin = New Padding(3, 4, 3, 18)
        ' The Disconnect button stays hidden until Client mode reports a live connection;
        ' SelectMode and ConfigureClientOnlyInstance toggle it.
        clientDisconnectButton.Visible = False
        receiverChoice.DropDownStyle = ComboBoxStyle.DropDownList
        receiverChoice.Width = 165
        receiverChoice.Items.Add("Receiver 1")
        ' Only one receiver entry is added here, so index 0 is the only valid initial selection.
        receiverChoice.SelectedIndex = 0

        gainControl.DecimalPlaces = 2
        gainControl.Increment = 0.05D
        gainControl.Minimum = 0D
        gainControl.Maximum = 20D
        ' NumericUpDown rejects values outside Minimum..Maximum, so the stored gain is clamped
        ' first; a saved gain of 25 shows as 20 and a negative one as 0.
        gainControl.Value = Math.Max(
            gainControl.Minimum,
            Math.Min(gainControl.Maximum, gains(0))
        )
        gainControl.Width = 165

        offsetControl.DecimalPlaces = 0
        offsetControl.Increment = 10D
        offsetControl.Minimum = 0D
        offsetControl.Maximum = UShort.MaxValue
        ' The stored offset is clamped to 0..65535, the UShort range used as Maximum, so an
        ' out-of-range saved value cannot fail the assignment.
        offsetControl.Value = Math.Max(
            offsetControl.Minimum,
            Math.Min(offsetControl.Maximum, offsets(0))
        )
        offsetControl.Width = 165

        panel.Controls.Add(localRadioStartButton)
        panel.Controls.Add(clientDisconnectButton)
        liveNavigationPanel.AutoSize = True
        liveNavigationPanel.Width = 195
        liveNavigationPanel.FlowDirection = FlowDirection.LeftToRight
        liveNavigationPanel.WrapContents = True
        liveNavigationPanel.Margin = New Padding(0, 0, 0, 14)
        ' The navigation row starts hidden; it holds first/previous/pause/next/last, the time
        ' navigator, the scale field and the full-view button.
        liveNavigationPanel.Visible = False
        liveFirstButton.Text = "|<"
        livePreviousButton.Text = Char.ConvertFromUtf32(&H25C0)
        livePausePlayButton.Text = Char.ConvertFromUtf32(&H23F8)   ' Pause
        livePausePlayButton.AccessibleName = "Pause live display"
        livePausePlayButton.Font = New Font("Segoe UI Symbol", 12.0F, FontStyle.Bold)
        liveNextButton.Text = Char.ConvertFromUtf32(&H25B6)
        liveLastButton.Text = ">|"
        timeNavigatorButton.Text = "T"
        timeNavigatorButton.Font = New Font(Font, FontStyle.Bold)
        timeNavigatorButton.AccessibleName = "Go to observation time"
        Dim scaleLabel As New Label() With {
            .Text = "Scale Factor",
            .AutoSize = True,
            .Margin = New Padding(3, 10, 4, 2)
        }
        liveScaleText.Text = "1"
        liveScaleText.Width = 42
        liveScaleText.TextAlign = HorizontalAlignment.Center
        liveScaleText.Margin = New Padding(3, 6, 3, 2)
        fullViewButton.Text = "|<>|"
        fullViewButton.Size = New Size(46, 28)
        fullViewButton.Margin = New Padding(3, 4, 1, 2)
        fullViewButton.AccessibleName = "Show full observation"
        liveFirstButton.Size = New Size(27, 34)
        livePreviousButton.Size = New Size(31, 34)
        livePausePlayButton.Size = New Size(44, 34)
        liveNextButton.Size = New Size(31, 34)
        liveLastButton.Size = New Size(27, 34)
        timeNavigatorButton.Size = New Size(27, 34)
        For Each liveButton In New Button() {liveFirstButton, livePreviousButton, livePausePlayButton, liveNextButton, liveLastButton, timeNavigatorButton}
            liveButton.Margin = New Padding(1)
        Next
        liveNavigationPanel.Controls.AddRange(New Control() {liveFirstButton, livePreviousButton, livePausePlayButton, liveNextButton, liveLastButton, timeNavigatorButton, scaleLabel, liveScaleText, fullViewButton})
        ' Breaking the flow after the time navigator button puts the scale label, scale text and
        ' full-view button on a second row under the six navigation buttons.
        liveNavigationPanel.SetFlowBreak(timeNavigatorButton, True)
        panel.Controls.Add(liveNavigationPanel)
        panel.Controls.Add(displayLabel)
        displayReceiverLabel.Text = "Display receiver"
        displayReceiverLabel.AutoSize = True
        displayReceiverLabel.Margin = New Padding(3, 14, 3, 2)
        panel.Controls.Add(displayReceiverLabel)
        panel.Controls.Add(receiverChoice)
        panel.Controls.Add(New Label() With {
            .Text = "Background offset",
            .AutoSize = True,
            .Margin = New Padding(3, 14, 3, 2)
        })
        panel.Controls.Add(offsetControl)
        panel.Controls.Add(New Label() With {
            .Text = "Color gain",
            .AutoSize = True,
            .Margin = New Padding(3, 14, 3, 2)
        })
        panel.Controls.Add(gainControl)
        normalizeButton.Text = "Normalize: Off"
        normalizeButton.Width = 165
        normalizeButton.Height = 34
        normalizeButton.Margin = New Padding(3, 18, 3, 4)
        panel.Controls.Add(normalizeButton)
        normalizeSweepCountControl.Minimum = 1D
        normalizeSweepCountControl.Maximum = 1000D
        ' The saved reference sweep count is clamped to 1..1000 for the same reason as gain and
        ' offset; a saved 0 becomes 1.
        normalizeSweepCountControl.Value = Math.Max(
            normalizeSweepCountControl.Minimum,
            Math.Min(normalizeSweepCountControl.Maximum, CDec(appOptions.NormalizeSweepCount))
        )
        normalizeSweepLabel.Text = "Reference sweep"
        normalizeSweepLabel.AutoSize = True
        normalizeSweepLabel.Margin = New Padding(3, 10, 3, 0)
        normalizeSweepLabel.Visible = False
        panel.Controls.Add(normalizeSweepCountControl)
        panel.Controls.Add(normalizeSweepLabel)
        ' Called after the spin box and label are added so their starting visibility matches the
        ' normalize state.
        UpdateNormalizeControlsVisibility()

        ' Handlers are attached only after every initial Value and SelectedIndex has been set, so
        ' the setup above does not fire ReceiverChanged, ProcessingValueChanged or
        ' NormalizationReferenceChanged.
        AddHandler receiverChoice.SelectedIndexChanged, AddressOf ReceiverChanged
        AddHandler gainControl.ValueChanged, AddressOf ProcessingValueChanged
        AddHandler offsetControl.ValueChanged, AddressOf ProcessingValueChanged
        AddHandler normalizeButton.Click, AddressOf ToggleNormalization
        AddHandler normalizeSweepCountControl.ValueChanged, AddressOf NormalizationReferenceChanged
        AddHandler localRadioStartButton.Click, AddressOf LocalRadioStartClicked
        AddHandler clientDisconnectButton.Click, AddressOf ClientDisconnectClicked
        AddHandler liveFirstButton.Click, Sub() NavigateLiveHome()
        ' Holding Shift while clicking passes True as the second argument, so the same button
        ' supports two paging behaviours chosen by the modifier key.
        AddHandler livePreviousButton.Click, Sub() NavigateLivePage(-1, (Control.ModifierKeys And Keys.Shift) <> 0)
        AddHandler liveNextButton.Click, Sub() NavigateLivePage(1, (Control.ModifierKeys And Keys.Shift) <> 0)
        AddHandler liveLastButton.Click, Sub() NavigateLiveEnd()
        AddHandler timeNavigatorButton.Click, AddressOf ShowTimeNavigator
        AddHandler fullViewButton.Click, AddressOf ShowFullObservation
        AddHandler livePausePlayButton.Click, AddressOf ToggleLivePause
        AddHandler liveScaleText.KeyDown, AddressOf LiveScaleKeyDown
        AddHandler liveScaleText.DoubleClick, AddressOf ResetLiveScale
        ' The receiver selector appears only for receivers that ReceiverSupportsTwoDisplays
        ' accepts. SetDisplayReceiverVisibility also refreshes the banner, so the banner matches
        ' the configured receiver from the start.
        SetDisplayReceiverVisibility(ReceiverSupportsTwoDisplays(appOptions.ReceiverName))
        Return panel
    End Function

    ''' <summary>
    ''' Builds the right-click menu for the display. getRjpChartsMenuItem is a form field, unlike
    ''' the other entries, which are created inline. The Opening event is wired before the items are
    ''' added, so ChartContextMenuOpening runs each time the menu is shown.
    ''' </summary>
    Private Sub BuildChartContextMenu()
        Dim menu As New ContextMenuStrip()
        AddHandler menu.Opening, AddressOf ChartContextMenuOpening
        menu.Items.Add("Annotate", Nothing, AddressOf BeginAnnotationAtEvent)
        menu.Items.Add("Annotate Region", Nothing, AddressOf BeginRegionAnnotationAtEvent)
        menu.Items.Add("Find Slope", Nothing, AddressOf BeginSlope)
        menu.Items.Add("Annotate Temperature", Nothing, AddressOf BeginTemperatureAnnotation)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Edit Annotations…", Nothing, AddressOf ShowAnnotationEditor)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Scope this sweep", Nothing, AddressOf ScopeContextSweep)
        AddHandler getRjpChartsMenuItem.Click, AddressOf GetRjpCharts
        menu.Items.Add(getRjpChartsMenuItem)
        display.ContextMenuStrip = menu
    End Sub

    ''' <summary>
    ''' Opens the scope view on the sweep under the context menu. This works on a loaded file with
    ''' no live recorder, or on a live display that is paused. A negative chartContextSweep means no
    ''' sweep is available. currentFile must be set even in the live case.
    ''' </summary>
    Private Sub ScopeContextSweep(sender As Object, e As EventArgs)
        Dim pausedLiveSweep = liveRecorder IsNot Nothing AndAlso LiveDisplayPaused
        If currentFile Is Nothing OrElse (liveRecorder IsNot Nothing AndAlso Not pausedLiveSweep) OrElse chartContextSweep < 0 Then
            MessageBox.Show(Me, "Load an SPS file or pause the live display before selecting a sweep.", "Scope View", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The paused-live flag and cursor sweep are stored before invalidating, so the repaint and
        ' the scope window both see the same selected sweep.
        scopeWindowShowsPausedLiveSweep = pausedLiveSweep
        scopePlaybackCursorSweep = chartContextSweep
        display.Invalidate()
        ShowScopeViewAt(chartContextSweep)
    End Sub

    ''' <summary>
    ''' Matches the exact name "DPS receiver" or any name containing "switching", both
    ''' case-insensitive; for example, "Switching dual" returns True and "Single" returns False.
    ''' receiverName must not be Nothing, since Equals is called on it.
    ''' </summary>
    Private Shared Function ReceiverSupportsTwoDisplays(receiverName As String) As Boolean
        Return receiverName.Equals("DPS receiver", StringComparison.OrdinalIgnoreCase) OrElse
            receiverName.IndexOf("switching", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Sub SetDisplayReceiverVisibility(visible As Boolean)
        displayReceiverLabel.Visible = visible
        receiverChoice.Visible = visible
        UpdateDisplayedBanner()
    End Sub

    Private Sub BuildModeMenu()
        For Each mode In {"Stand Alone", "Server", "Client"}
            Dim item As New ToolStripMenuItem(mode) With {
                .Tag = mode,
                .CheckOnClick = False,
                .Checked = (mode = "Stand Alone")
            }
            AddHandler item.Click, AddressOf SelectMode
            modeMenu.DropDownItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Can be called from any thread: off the UI thread it re-queues itself with BeginInvoke and
    ''' returns at once, so the menu updates later. The IsDisposed check comes first so a closing
    ''' form is never touched or invoked.
    ''' </summary>
    Private Sub UpdateConfiguredReceiverMenu()
        If IsDisposed Then
            Return
        End If
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf UpdateConfiguredReceiverMenu))
            Return
        End If

        configuredReceiverMenu.Text = "Receiver: " & appOptions.ReceiverName
        ' Receiver settings stay editable only in a non-client-only instance, outside Client mode
        ' and with no live connection.
        configuredReceiverMenu.Enabled = Not clientOnlyInstance AndAlso
            currentModeName <> "Client" AndAlso
            Not liveConnectionActive
        configuredReceiverMenu.ToolTipText = If(
            configuredReceiverMenu.Enabled,
            "Open Settings directly on the Receiver page.",
            "Receiver settings cannot be changed while streaming or in Client mode."
        )
    End Sub

    ''' <summary>
    ''' Mode items carry their name in Tag. The leaving flags are computed before currentModeName is
    ''' overwritten, because afterwards the old mode cannot be recovered.
    ''' </summary>
    Private Sub SelectMode(sender As Object, e As EventArgs)
        Dim selected = DirectCast(sender, ToolStripMenuItem)
        Dim newMode = CStr(selected.Tag)
        Dim leavingClientMode = currentModeName = "Client" AndAlso newMode <> "Client"
        Dim leavingServerMode = currentModeName = "Server" AndAlso newMode <> "Server"
        If leavingClientMode Then
            ' This flag is set before any disconnect below, so the disconnect path can see that
            ' the remote selector should not reappear.
            suppressRemoteSelectorAfterDisconnect = True
        End If
        If leavingServerMode Then
            UnpublishServer()
            StopServerListener()
        End If
        ' When switching to Server while a local (not remote) live stream is running, the current
        ' preamble and banner text are handed to the legacy server, so it has an observation to
        ' serve before StartServerListener runs below.
        If newMode = "Server" AndAlso liveConnectionActive AndAlso livePreamble IsNot Nothing AndAlso Not currentLiveIsRemote Then
            legacyServer.SetObservation(livePreamble, appOptions, bannerLine1.Text, bannerLine2.Text)
        End If
        currentModeName = newMode
        ' Menu items without a Tag are skipped, so only the three mode entries have their check
        ' marks changed.
        For Each item In modeMenu.DropDownItems.OfType(Of ToolStripMenuItem)()
            If item.Tag IsNot Nothing Then
                item.Checked = item Is selected
            End If
        Next
        modeMenu.Text = "Mode: " & currentModeName
        UpdateConfiguredReceiverMenu()
        Add2Log("Mode changed to " & currentModeName & ".")
        Dim directReceiverMode = currentModeName <> "Client"
        localRadioStartButton.Visible = directReceiverMode
        If directReceiverMode Then
            clientDisconnectButton.Visible = False
        End If

        ' Only one branch of this chain runs. Leaving for Client with an armed schedule cancels
        ' the schedule; without a schedule it stops a connected local receiver. Returning to a
        ' direct mode from Client drops the remote connection.
        If Not directReceiverMode AndAlso scheduleArmed Then
            CancelSchedule()
        ElseIf Not directReceiverMode AndAlso LocalReceiverConnected() Then
            StopLocalReceiver()
        ElseIf directReceiverMode AndAlso remoteClient.IsConnected Then
            DisconnectRemoteClient()
        End If
        If directReceiverMode Then
            coordinates.Text = $"{currentModeName} mode selected. Press Start to initialize {appOptions.ReceiverName}."
            ' The listener starts each time Server is chosen. The server is published only when a
            ' live connection already exists, with False as the argument.
            If currentModeName = "Server" Then
                StartServerListener()
                If liveConnectionActive Then
                    PublishServer(False)
                End If
            End If
        Else
            If remoteClient.IsConnected Then
                coordinates.Text = $"Client mode connected to {appOptions.ClientHost}:{appOptions.ClientPort}."
                clientDisconnectButton.Visible = True
            Else
                ' With no remote connection, Client mode goes straight to the server directory so
                ' the user can pick a server.
                coordinates.Text = "Client mode selected. Loading the RSS server directory…"
                ShowRemoteServerDirectory()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The crop is taken from the display's current logical view before the dialog opens, so the
    ''' suggested name and folder reflect what is visible now.
    ''' </summary>
    Private Sub SaveVisibleImage(sender As Object, e As EventArgs)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Open an SPS file first.", "Nothing to Save", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim crop = SpsFileWriter.CalculateCrop(currentFile, display.CurrentLogicalView())
        Dim cropStart = CropStartTime(crop)
        Using dialog As New SaveFileDialog()
            dialog.Title = "Save Visible Spectrogram"
            dialog.Filter = "PNG image (*.png)|*.png|JPEG image (*.jpg)|*.jpg|Bitmap image (*.bmp)|*.bmp"
            dialog.DefaultExt = "png"
            dialog.AddExtension = True
            ' The overwrite prompt is off because the chosen name is passed through
            ' EnsureUniqueFilePath before anything is written.
            dialog.OverwritePrompt = False
            dialog.InitialDirectory = SaveDirectory(cropStart)
            dialog.FileName = BuildObservationFileName(cropStart, DefaultImageExtension())

            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Dim path = EnsureUniqueFilePath(dialog.FileName)
            Dim metadata As ImageObservationMetadata
            Using bitmap = display.CreateViewImage()
                ' If the display cannot produce an image, nothing is written and no metadata file
                ' is created.
                If bitmap Is Nothing Then
                    Return
                End If
                Dim extension = IO.Path.GetExtension(path).ToLowerInvariant()
                ' The format follows the final extension: .jpg or .jpeg gives JPEG, .bmp gives
                ' Bitmap, and any other extension, such as .gif, is saved as PNG data.
                Dim format As Drawing.Imaging.ImageFormat =
                    If(extension = ".jpg" OrElse extension = ".jpeg", Imaging.ImageFormat.Jpeg,
                    If(extension = ".bmp", Imaging.ImageFormat.Bmp, Imaging.ImageFormat.Png))
                bitmap.Save(path, format)
            End Using
            ' Metadata is written after the image file has been saved and the bitmap disposed. It
            ' records the crop's start and end times and the receiver name.
            metadata = ImageObservationMetadata.Create(currentFile, CropStartTime(crop), CropEndTime(crop), appOptions.ReceiverName)
            ImageObservationMetadata.Write(path, metadata)
            coordinates.Text = "Saved visible chart image: " & IO.Path.GetFileName(path)
            Add2Log("Saved chart image: " & path)
        End Using
    End Sub

    ''' <summary>
    ''' Maps the first visible sweep linearly onto the header's time span. For example, in a
    ''' one-hour file of 3600 sweeps with FirstSweep 900, the result is start time plus 15 minutes.
    ''' Requires currentFile to be set.
    ''' </summary>
    Private Function CropStartTime(crop As SpsCropRegion) As Date
        Dim observationDuration = currentFile.Header.FinishTime - currentFile.Header.StartTime
        Return currentFile.Header.StartTime +
            TimeSpan.FromTicks(CLng(observationDuration.Ticks * (crop.FirstSweep / CDbl(currentFile.SweepCount))))
    End Function

    Private Function CropEndTime(crop As SpsCropRegion) As Date
        Dim observationDuration = currentFile.Header.FinishTime - currentFile.Header.StartTime
        ' The end sweep is capped at SweepCount. For example, FirstSweep 3000 plus 1000 sweeps in
        ' a 3600-sweep file gives 3600, so the end time equals the header's finish time.
        Dim lastSweep = Math.Min(currentFile.SweepCount, crop.FirstSweep + crop.SweepCount)
        Return currentFile.Header.StartTime +
            TimeSpan.FromTicks(CLng(observationDuration.Ticks * (lastSweep / CDbl(currentFile.SweepCount))))
    End Function

    ''' <summary>
    ''' Reads the time span stored with a saved image and zooms the display to the matching sweeps
    ''' of the loaded file. Errors from reading the metadata or applying the view are shown in a
    ''' message box, not raised.
    ''' </summary>
    Private Sub OpenImageMetadata(sender As Object, e As EventArgs)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Open the corresponding SPS data file first.", "No Data File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Using dialog As New OpenFileDialog()
            dialog.Title = "Open CaldaTra Image Metadata"
            dialog.Filter = "CaldaTra images (*.png;*.jpg;*.jpeg)|*.png;*.jpg;*.jpeg|All files (*.*)|*.*"
            dialog.CheckFileExists = True
            If dialog.ShowDialog(Me) <> DialogResult.OK Then
                Return
            End If

            Try
                Dim metadata = ImageObservationMetadata.Read(dialog.FileName)
                ' The metadata window is skipped once the user opts out; the opt-out is kept in
                ' suppressImageMetadataWindow for the rest of the form's life.
                If Not suppressImageMetadataWindow Then
                    Using metadataForm As New ImageMetadataForm(IO.Path.GetFileName(dialog.FileName), metadata)
                        metadataForm.ShowDialog(Me)
                        suppressImageMetadataWindow = metadataForm.SuppressFutureWindows
                    End Using
                End If

                Dim fileStart = currentFile.Header.StartTime
                Dim fileEnd = currentFile.Header.FinishTime
                ' Spans that only touch the file's edges count as no overlap, because both
                ' comparisons include equality.
                If metadata.EndTime <= fileStart OrElse metadata.StartTime >= fileEnd Then
                    MessageBox.Show(Me, "The image time span does not overlap the loaded SPS file.", "No Matching Data", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If

                ' The image span is clipped to the file and converted to fractional sweeps. For
                ' example, in a file from 10:00 to 11:00 with 3600 sweeps, an image covering
                ' 09:50–10:30 gives sweeps 0 to 1800.
                Dim viewStart = If(metadata.StartTime < fileStart, fileStart, metadata.StartTime)
                Dim viewEnd = If(metadata.EndTime > fileEnd, fileEnd, metadata.EndTime)
                Dim duration = fileEnd - fileStart
                Dim firstSweep = CSng(((viewStart - fileStart).Ticks / duration.Ticks) * currentFile.SweepCount)
                Dim lastSweep = CSng(((viewEnd - fileStart).Ticks / duration.Ticks) * currentFile.SweepCount)
                display.SetHorizontalLogicalView(firstSweep, lastSweep)
                coordinates.Text = $"Matched image time span: {viewStart:yyyy-MM-dd HH:mm:ss.fff} to {viewEnd:HH:mm:ss.fff}."
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, "Image Metadata Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The name starts with a 12-digit stamp (two-digit year, month, day, hour, minute, second) in
    ''' invariant culture. It is then optionally suffixed with "_" and the site name, and ends with
    ''' the given extension, which should include its dot.
    ''' </summary>
    Private Function BuildObservationFileName(startTime As DateTime, extension As String) As String
        Dim baseName = startTime.ToString("yyMMddHHmmss", CultureInfo.InvariantCulture)
        ' The configured observatory name wins. If it is blank, the loaded file's header LocalName
        ' is used, so currentFile must be set when that happens.
        Dim siteName = SanitizeFilePart(If(String.IsNullOrWhiteSpace(appOptions.ObservatoryName),
                                          currentFile.Header.LocalName,
                                          appOptions.ObservatoryName))
        ' The site is appended only when the option is on and the sanitized name is non-empty and
        ' not "unknown" in any letter case.
        If appOptions.AppendObservatoryName AndAlso siteName.Length > 0 AndAlso
           Not siteName.Equals("unknown", StringComparison.OrdinalIgnoreCase) Then
            baseName = baseName & "_" & siteName
        End If
        Return baseName & extension
    End Function

    Private Sub ShowOptions(sender As Object, e As EventArgs)
        ' Passing Nothing for both arguments opens the options dialog without preselecting a page.
        ShowOptionsPage(Nothing, Nothing)
    End Sub

    Private Sub ShowAboutBox(sender As Object, e As EventArgs)
        ' The version comes from the assembly's product version, so the box needs no update when
        ' the version changes.
        Dim version = Application.ProductVersion
        MessageBox.Show(
            Me,
            "CaldaTra Spectrograph (.NET)" & vbCrLf &
            "Version " & version & vbCrLf & vbCrLf &
            "by Alex Morgan and Codex" & vbCrLf & vbCrLf &
            "Copyright 2026 CaldaTra Publishing",
            "About CaldaTra Spectrograph",
            MessageBoxButtons.OK,
            MessageBoxIcon.Information)
    End Sub

    Private Sub OpenOnlineSupport(sender As Object, e As EventArgs)
        Try
            ' UseShellExecute is set so the address is opened by the system's default handler
            ' rather than started as an executable. A failure becomes a warning message instead of
            ' an unhandled exception.
            Process.Start(New ProcessStartInfo() With {
                .FileName = "http://spectrograph.example/spec/RSSdotNetHelp.html",
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show(
                Me,
                "Unable to open the online support page." & vbCrLf & vbCrLf & ex.Message,
                "Online Support",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub NewClientWindow(sender As Object, e As EventArgs)
        RssInstanceManager.SpawnClientWindow()
    End Sub

    ''' <summary>
    ''' Locks a client-only instance into Client mode. The mode and receiver menus are disabled and
    ''' both local Start and Disconnect are hidden, so SelectMode and receiver settings cannot be
    ''' reached from the UI.
    ''' </summary>
    Private Sub ConfigureClientOnlyInstance()
        currentModeName = "Client"
        Text = "CaldaTra Spectrograph (.NET) — BETA — Client Only"
        modeMenu.Text = "Mode: Client Only"
        modeMenu.Enabled = False
        localRadioStartButton.Visible = False
        clientDisconnectButton.Visible = False
        configuredReceiverMenu.Enabled = False
        coordinates.Text = "Client Only instance. Loading the RSS server directory…"
    End Sub
End Class
