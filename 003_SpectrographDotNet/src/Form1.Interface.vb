' Builds the main spectrograph window entirely in code and connects it to the rest of the form's
' logic. Menus, a grey metadata header, a black banner strip with a snapshot button, and the chart
' are assembled first. The chart is a grid holding the display and its frequency and time axes,
' beside a fixed-width side panel, with a status strip below. It then subscribes the form's
' handlers to the display's mouse and paint events, to its timers, and to the three sweep sources
' (rssClient, fsxReceiver, remoteClient), so all incoming data is routed through shared handlers.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates no return value; it configures controls that are form fields and adds them to
    ''' Controls. It should run once, because every AddHandler here would otherwise subscribe again
    ''' and each event would fire its handler twice.
    ''' </summary>
    Private Sub BuildInterface()
        Text = "CaldaTra Spectrograph (.NET) — BETA"
        MinimumSize = New Size(650, 360)
        ' MinimumSize is assigned first, so WinForms clamps this starting size to at least
        ' 650x360.
        Size = originalWindowSize

        Dim mainMenu As New MenuStrip()
        Dim fileMenu As New ToolStripMenuItem("&File")
        ' Held in a local so the Ctrl+O shortcut can be set, even though it is added to the menu
        ' after the client-window item and separator.
        Dim openSpsMenu As New ToolStripMenuItem("&Open SPS…", Nothing, AddressOf OpenSps) With {
            .ShortcutKeys = Keys.Control Or Keys.O
        }
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("New &Client Window", Nothing, AddressOf NewClientWindow))
        fileMenu.DropDownItems.Add(New ToolStripSeparator())
        fileMenu.DropDownItems.Add(openSpsMenu)
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Open &FITS…", Nothing, AddressOf OpenFits))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Open Image &Metadata…", Nothing, AddressOf OpenImageMetadata))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Save Visible Chart &Image…", Nothing, AddressOf SaveVisibleImage))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Save Selected Region as &SPS…", Nothing, AddressOf SaveSelectedSps))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Export SPS to &FITS…", Nothing, AddressOf ExportToFits))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Export to &CSV…", Nothing, AddressOf ExportToCsv))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Export to CaldaTraPipe &File…", Nothing, AddressOf ExportToSkyPipeFile))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Session &Log…", Nothing, AddressOf ShowSessionLog))
        fileMenu.DropDownItems.Add(New ToolStripSeparator())
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("&Load Settings Profile…", Nothing, AddressOf LoadSettingsProfile))
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("Save Settings &Profile…", Nothing, AddressOf SaveSettingsProfile))
        fileMenu.DropDownItems.Add(New ToolStripSeparator())
        fileMenu.DropDownItems.Add(New ToolStripMenuItem("E&xit", Nothing, AddressOf ExitApplication))
        mainMenu.Items.Add(fileMenu)
        mainMenu.Items.Add(New ToolStripMenuItem("&Settings", Nothing, AddressOf ShowOptions))
        ' configuredReceiverMenu is a field rather than a local, so its caption can show the
        ' receiver name; here it is set only from appOptions at build time.
        configuredReceiverMenu.Text = "Receiver: " & appOptions.ReceiverName
        AddHandler configuredReceiverMenu.Click, AddressOf ShowReceiverOptions
        mainMenu.Items.Add(configuredReceiverMenu)
        Dim calibrateMenu As New ToolStripMenuItem("&Calibrate")
        calibrateMenu.DropDownItems.Add(New ToolStripMenuItem("Open &Calibrator…", Nothing, AddressOf ShowCalibrator))
        calibrateMenu.DropDownItems.Add(New ToolStripMenuItem("SDRPlay Receiver &Control…", Nothing, AddressOf ShowSdrPlayControl))
        mainMenu.Items.Add(calibrateMenu)
        Dim viewMenu As New ToolStripMenuItem("&View")
        viewMenu.DropDownItems.Add(New ToolStripMenuItem("&Scope View…", Nothing, AddressOf ShowScopeView))
        viewMenu.DropDownItems.Add(New ToolStripMenuItem("&Annotations…", Nothing, AddressOf ShowAnnotationEditor))
        ' CheckOnClick makes the item toggle its own Checked state on each click.
        showAnnotationsMenuItem.CheckOnClick = True
        ' The initial state is assigned before the handler is attached, so loading the saved
        ' option does not raise ShowAnnotationsChanged.
        showAnnotationsMenuItem.Checked = appOptions.ShowAnnotations
        AddHandler showAnnotationsMenuItem.CheckedChanged, AddressOf ShowAnnotationsChanged
        viewMenu.DropDownItems.Add(showAnnotationsMenuItem)
        viewMenu.DropDownItems.Add(New ToolStripMenuItem("&Metadata…", Nothing, AddressOf ShowFileMetadata))
        viewMenu.DropDownItems.Add(New ToolStripSeparator())
        ' Keys.D0 is the top-row zero key, so the shortcut is Ctrl+0.
        viewMenu.DropDownItems.Add(New ToolStripMenuItem("Restore Original Window Size", Nothing, AddressOf RestoreOriginalWindowSize) With {
            .ShortcutKeys = Keys.Control Or Keys.D0
        })
        mainMenu.Items.Add(viewMenu)
        ' BuildModeMenu must fill the modeMenu field before it is added to the menu bar on the
        ' next line.
        BuildModeMenu()
        mainMenu.Items.Add(modeMenu)

        Dim helpMenu As New ToolStripMenuItem("&Help")
        helpMenu.DropDownItems.Add(New ToolStripMenuItem("&About…", Nothing, AddressOf ShowAboutBox))
        helpMenu.DropDownItems.Add(New ToolStripMenuItem("&Online Support", Nothing, AddressOf OpenOnlineSupport))
        mainMenu.Items.Add(helpMenu)
        ' metadata
        metadata.AutoSize = False
        ' AutoSize was turned off above so that the fixed 58-pixel height is kept regardless of
        ' text length.
        metadata.Dock = DockStyle.Top
        metadata.Height = 58
        metadata.Padding = New Padding(8)
        metadata.Text = "No SPS file loaded"
        metadata.BackColor = Color.FromArgb(242, 242, 242)

        Dim displayTopPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.Black,
            .Margin = Padding.Empty
        }
        ' Both banner lines get identical styling and both fill the panel; only one is visible at
        ' a time, since bannerLine2 is hidden below.
        For Each bannerLine As Label In {bannerLine1, bannerLine2}
            bannerLine.Dock = DockStyle.Fill
            bannerLine.ForeColor = Color.White
            bannerLine.BackColor = Color.Black
            bannerLine.Padding = Padding.Empty
            bannerLine.Font = New Font("Segoe UI", 9.5F, FontStyle.Bold)
            bannerLine.AutoEllipsis = True
            bannerLine.TextAlign = ContentAlignment.MiddleCenter
        Next
        displayTopPanel.Controls.Add(bannerLine2)
        displayTopPanel.Controls.Add(bannerLine1)
        cameraButton.Size = New Size(48, 28)
        cameraButton.Dock = DockStyle.Right
        cameraButton.FlatStyle = FlatStyle.Flat
        cameraButton.FlatAppearance.BorderSize = 0
        cameraButton.BackColor = Color.Black
        cameraButton.Image = CreateCameraIcon()
        cameraButton.AccessibleName = "Save chart snapshot"
        cameraButton.TabStop = False
        AddHandler cameraButton.Click, AddressOf SaveChartSnapshot
        displayTopPanel.Controls.Add(cameraButton)
        ' Moving the button to the front of the z-order draws it over the full-width banner
        ' labels.
        cameraButton.BringToFront()
        bannerLine2.Visible = False
        ' Fills the banner templates from the configured location, antenna and polarizations, with
        ' the current UTC time, before any file is loaded.
        UpdateBannerTemplates(DateTime.UtcNow, "", appOptions.Location, appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
        ' display
        display.Dock = DockStyle.Fill
        AddHandler display.ScaledMouseMove, AddressOf DisplayMouseMove
        AddHandler display.ViewChanged, AddressOf DisplayViewChanged
        AddHandler display.DoubleClick, AddressOf ShowFullObservation
        ' Paint handlers run in the order they are attached, so each later overlay draws over the
        ' earlier ones; the review-zoom reminder is painted last, on top.
        AddHandler display.Paint, AddressOf DisplayNormalizationCursorPaint
        AddHandler display.Paint, AddressOf DisplayAnnotationPaint
        AddHandler display.Paint, AddressOf DisplayScopePlaybackCursorPaint
        AddHandler display.Paint, AddressOf DisplayLiveFrequencyPointerPaint
        AddHandler display.Paint, AddressOf DisplayReviewZoomReminderPaint
        AddHandler display.MouseEnter, AddressOf DisplayMouseEnter
        AddHandler display.MouseLeave, AddressOf DisplayMouseLeave
        ' Every MouseDown, MouseMove and MouseUp is delivered to all three handler groups in this
        ' order: annotation, normalization cursor, scope cursor. Each group sees every event, so
        ' each handler has to decide for itself whether the event concerns it.
        AddHandler display.MouseDown, AddressOf DisplayAnnotationMouseDown
        AddHandler display.MouseMove, AddressOf DisplayAnnotationMouseMove
        AddHandler display.MouseUp, AddressOf DisplayAnnotationMouseUp
        AddHandler display.MouseDown, AddressOf DisplayNormalizationCursorMouseDown
        AddHandler display.MouseMove, AddressOf DisplayNormalizationCursorMouseMove
        AddHandler display.MouseUp, AddressOf DisplayNormalizationCursorMouseUp
        AddHandler display.MouseCaptureChanged, AddressOf DisplayNormalizationCursorCaptureChanged
        AddHandler display.MouseDown, AddressOf DisplayScopeCursorMouseDown
        AddHandler display.MouseMove, AddressOf DisplayScopeCursorMouseMove
        AddHandler display.MouseUp, AddressOf DisplayScopeCursorMouseUp
        AddHandler display.MouseCaptureChanged, AddressOf DisplayScopeCursorCaptureChanged
        ' Lets the display abort an in-progress annotation interaction through its own
        ' InteractionCanceled event.
        AddHandler display.InteractionCanceled, AddressOf CancelAnnotationInteraction
        BuildChartContextMenu()
        frequencyAxis.Dock = DockStyle.Fill
        timeAxis.Dock = DockStyle.Fill
        ' chartLayout
        chartLayout.Dock = DockStyle.Fill
        ' The grid has two columns and three rows. Column 0 is 92 px, for the frequency axis;
        ' column 1 takes the rest. Row 0 is the 28 px banner, row 1 the chart, and row 2 the 58 px
        ' time axis.
        chartLayout.ColumnCount = 2
        chartLayout.RowCount = 3
        chartLayout.Margin = Padding.Empty
        chartLayout.Padding = Padding.Empty
        chartLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 92))
        chartLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        chartLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        chartLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        chartLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 58))
        ' These panels fill the two otherwise empty corner cells (0,0) and (0,2) with the axis
        ' background, so the left column reads as one strip.
        Dim frequencyAxisCorner As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = frequencyAxis.BackColor
        }
        Dim displayTopAxisCorner As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = frequencyAxis.BackColor,
            .Margin = Padding.Empty
        }
        chartLayout.Controls.Add(displayTopAxisCorner, 0, 0)
        chartLayout.Controls.Add(displayTopPanel, 1, 0)
        chartLayout.Controls.Add(frequencyAxis, 0, 1)
        chartLayout.Controls.Add(display, 1, 1)
        chartLayout.Controls.Add(frequencyAxisCorner, 0, 2)
        chartLayout.Controls.Add(timeAxis, 1, 2)

        ' The chart takes all remaining width, and the side panel from BuildDisplayControls keeps
        ' a fixed 210 px on the right.
        Dim contentLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        contentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        contentLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 210))
        contentLayout.Controls.Add(chartLayout, 0, 0)
        contentLayout.Controls.Add(BuildDisplayControls(), 1, 0)

        Dim statusStrip As New StatusStrip()
        ' Spring makes the coordinates label absorb the spare width, which pushes the schedule
        ' label and progress bar to the right edge.
        coordinates.Spring = True
        coordinates.TextAlign = ContentAlignment.MiddleLeft
        progressBar.Visible = False
        progressBar.Width = 180
        statusStrip.Items.Add(coordinates)
        scheduleStatus.BorderSides = ToolStripStatusLabelBorderSides.Left
        scheduleStatus.Padding = New Padding(8, 0, 4, 0)
        scheduleStatus.Visible = False
        statusStrip.Items.Add(scheduleStatus)
        statusStrip.Items.Add(progressBar)
        ' Controls added later are docked first. The menu therefore claims the top edge, the
        ' status strip the bottom, and the metadata header sits under the menu. contentLayout,
        ' added first, fills only what remains, so changing the order of these four Adds changes
        ' the stacking.
        Controls.Add(contentLayout)
        Controls.Add(metadata)
        Controls.Add(statusStrip)
        Controls.Add(mainMenu)
        ' Registers the strip as the form's main menu, so Alt keyboard navigation targets it.
        MainMenuStrip = mainMenu
        ' Only Tick handlers are attached here; none of these timers is started in this method.
        AddHandler redrawTimer.Tick, AddressOf RedrawTimerTick
        AddHandler resizeRenderTimer.Tick, AddressOf ResizeRenderTimerTick
        AddHandler liveDisplayTimer.Tick, AddressOf LiveDisplayTimerTick
        AddHandler scopeReadTimer.Tick, AddressOf ScopeReadTimerTick
        AddHandler scopePlaybackTimer.Tick, AddressOf ScopePlaybackTimerTick
        AddHandler scheduleTimer.Tick, AddressOf ScheduleTimerTick
        AddHandler serverPublishTimer.Tick, AddressOf ServerPublishTimerTick
        AddHandler normalizeRebuildTimer.Tick, AddressOf NormalizeRebuildTimerTick
        AddHandler legacyServer.StatusChanged, AddressOf LegacyServerStatusChanged
        AddHandler display.Resize, AddressOf DisplayResized
        ' rssClient and fsxReceiver share all four handlers, so preambles, sweeps, status and
        ' disconnects from either source take the same path.
        AddHandler rssClient.PreambleReceived, AddressOf RssPreambleReceived
        AddHandler rssClient.SweepReceived, AddressOf RssSweepReceived
        AddHandler rssClient.StatusChanged, AddressOf RssStatusChanged
        AddHandler rssClient.ConnectionClosed, AddressOf RssConnectionClosed
        AddHandler fsxReceiver.PreambleReceived, AddressOf RssPreambleReceived
        AddHandler fsxReceiver.SweepReceived, AddressOf RssSweepReceived
        AddHandler fsxReceiver.StatusChanged, AddressOf RssStatusChanged
        AddHandler fsxReceiver.ConnectionClosed, AddressOf RssConnectionClosed
        ' remoteClient shares the sweep and status handlers. Its preamble and connection-closed
        ' events get dedicated handlers, and it alone raises MetadataChanged.
        AddHandler remoteClient.PreambleReceived, AddressOf RemotePreambleReceived
        AddHandler remoteClient.SweepReceived, AddressOf RssSweepReceived
        AddHandler remoteClient.StatusChanged, AddressOf RssStatusChanged
        AddHandler remoteClient.MetadataChanged, AddressOf RemoteMetadataChanged
        AddHandler remoteClient.ConnectionClosed, AddressOf RemoteConnectionClosed
    End Sub

End Class
