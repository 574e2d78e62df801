' Builds and runs a settings dialog that edits a private copy of a SpectrographOptions object. The
' constructor copies the caller's options and builds every page once into a dictionary keyed by
' the tree node tags. It then loads the copy into the controls and shows whichever page the tree
' selects. ApplyChanges is the single way back: it checks the calibration temperature and the fsx
' frequency range, copies every control into the working copy, and raises OptionsApplied with a
' further copy. Receiver-specific controls are long-lived fields that ReceiverSelectionChanged
' moves into a host panel each time the receiver choice changes.
Imports System.Globalization
Imports System.IO.Ports
Imports System.Net.Http
Imports System.Net
Imports System.IO

Public Class OptionsForm
    Inherits Form

    ''' <summary>
    ''' The copy that every control is loaded from and saved into. The reference never changes, but
    ''' its properties change on each successful ApplyChanges and when the rtlWide configuration
    ''' form is accepted.
    ''' </summary>
    Private ReadOnly working As SpectrographOptions
    ''' <summary>
    ''' Tag of the page currently shown. It starts as the general page, follows the tree selection,
    ''' and is also copied into working.LastSettingsPage.
    ''' </summary>
    Private selectedPage As String = "general"
    ''' <summary>
    ''' Maps each tree node tag to the scrolling panel that holds that page's table; lookups ignore
    ''' case.
    ''' </summary>
    Private ReadOnly pages As New Dictionary(Of String, Control)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' The single fill-docked container that ShowPage empties and refills with the chosen page.
    ''' </summary>
    Private ReadOnly pageHost As New Panel()
    Private ReadOnly pageTitle As New Label()
    Private ReadOnly pageDescription As New Label()

    ' Observatory
    Private ReadOnly observatoryText As New TextBox()
    Private ReadOnly observerText As New TextBox()
    Private ReadOnly emailAddressText As New TextBox()
    Private ReadOnly locationText As New TextBox()
    Private ReadOnly latitudeText As New TextBox()
    Private ReadOnly longitudeText As New TextBox()
    Private ReadOnly timeZoneText As New TextBox()
    Private ReadOnly antennaText As New TextBox()
    Private ReadOnly antennaElevationControl As New NumericUpDown()
    Private ReadOnly antennaAzimuthControl As New NumericUpDown()
    Private ReadOnly polarization1Choice As New ComboBox()
    Private ReadOnly polarization2Choice As New ComboBox()
    Private ReadOnly dataDirectoryText As New TextBox()
    Private ReadOnly imageFormatChoice As New ComboBox()
    Private ReadOnly appendObservatoryCheck As New CheckBox()
    Private ReadOnly saveClientSessionsCheck As New CheckBox()
    Private ReadOnly useCorrectionCheck As New CheckBox()
    Private ReadOnly correctionFileText As New TextBox()
    Private ReadOnly updateIntervalChoice As New ComboBox()
    Private ReadOnly priorityChoice As New ComboBox()

    ' Display
    Private ReadOnly rebuildOnResizeCheck As New CheckBox()
    Private ReadOnly showNormalizeControlsCheck As New CheckBox()
    Private ReadOnly normalizeSweepCountControl As New NumericUpDown()
    Private ReadOnly bannerText1 As New TextBox()
    Private ReadOnly bannerText2 As New TextBox()
    Private ReadOnly colorFileText As New TextBox()
    ''' <summary>
    ''' Strip that PaintColorPreview redraws from the chosen color file; it spans both columns of
    ''' the display page.
    ''' </summary>
    Private ReadOnly colorPreview As New Panel() With {.Height = 34, .Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle}

    ' Server
    Private ReadOnly clientHostText As New TextBox()
    Private ReadOnly clientPortControl As New NumericUpDown()
    Private ReadOnly serverPublicAddressText As New TextBox()
    Private ReadOnly serverPortControl As New NumericUpDown()
    Private ReadOnly maximumServerClientsControl As New NumericUpDown()
    Private ReadOnly findPublicIpButton As New Button()
    Private ReadOnly makeServerPublicCheck As New CheckBox()

    ' SkyPipe and Radio-Jupiter Pro
    Private ReadOnly skyPipeEnabledCheck As New CheckBox(), skyPipeHostText As New TextBox(), skyPipePortControl As New NumericUpDown(), skyPipeAverageCheck As New CheckBox(), skyPipeSelectionType As New ComboBox(), skyPipeSelectedValueControl As New NumericUpDown()
    Private ReadOnly jisEnabledCheck As New CheckBox(), jisHostText As New TextBox(), jisPortControl As New NumericUpDown(), jisProgramPathText As New TextBox(), jisShowBannerCheck As New CheckBox(), jisAnnotateCheck As New CheckBox()
    ''' <summary>
    ''' One check box per information field name, keyed by that name without regard to case. The
    ''' stored field list can therefore be matched in any case and rebuilt from the checked keys.
    ''' </summary>
    Private ReadOnly jisFieldChecks As New Dictionary(Of String, CheckBox)(StringComparer.OrdinalIgnoreCase)

    ' Receiver
    Private ReadOnly hardwareReceiverChoice As New ComboBox()
    ''' <summary>
    ''' Top-down panel on the receiver page whose contents are cleared and rebuilt for each receiver
    ''' selection.
    ''' </summary>
    Private ReadOnly receiverSettingsHost As New FlowLayoutPanel()
    ''' <summary>
    ''' Shared by all four serial receiver layouts, so a COM port entered for one is kept when
    ''' another is chosen.
    ''' </summary>
    Private ReadOnly serialComPortControl As New NumericUpDown()
    ''' <summary>
    ''' These fsx controls are reused by every serial receiver layout and checked by ApplyChanges
    ''' for any fsx or DPS selection.
    ''' </summary>
    Private ReadOnly fsxLowerFrequencyControl As New NumericUpDown()
    Private ReadOnly fsxUpperFrequencyControl As New NumericUpDown()
    Private ReadOnly fsxChannelCountControl As New NumericUpDown()
    Private ReadOnly fsxSweepDelayControl As New NumericUpDown()
    Private ReadOnly icomComPortControl As New NumericUpDown()
    Private ReadOnly rx888IpText As New TextBox()
    Private ReadOnly rx888PortControl As New NumericUpDown()
    Private ReadOnly rx888PathText As New TextBox()
    Private ReadOnly radioBridgeIpText As New TextBox()
    Private ReadOnly radioBridgePortControl As New NumericUpDown()
    Private ReadOnly radioBridgePathText As New TextBox()
    Private ReadOnly networkStreamIpText As New TextBox()
    Private ReadOnly networkStreamPortControl As New NumericUpDown()
    Private ReadOnly networkStreamPathText As New TextBox()
    Private ReadOnly rtlWideIpText As New TextBox()
    Private ReadOnly rtlWidePortControl As New NumericUpDown()
    Private ReadOnly rtlWidePathText As New TextBox()
    Private ReadOnly rtlWideTunerChoice As New ComboBox()
    Private ReadOnly rtlWideGainChoice As New ComboBox()
    Private ReadOnly rtlWideLowerFrequencyControl As New NumericUpDown()
    Private ReadOnly rtlWideBandwidthChoice As New ComboBox()
    Private ReadOnly rtlWideSpikeRemovalCheck As New CheckBox()
    Private ReadOnly rtlWideOutputChoice As New ComboBox()
    Private ReadOnly rtlWideChannelsChoice As New ComboBox()
    Private ReadOnly rtlWidePostFftGainControl As New NumericUpDown()
    Private ReadOnly sdrPlayIpText As New TextBox()
    Private ReadOnly sdrPlayPortControl As New NumericUpDown()
    Private ReadOnly sdrPlayPathText As New TextBox()
    Private ReadOnly sdrPlayConfigText As New TextBox()

    ' Files, schedule, calibration, timing
    Private ReadOnly scheduleEnabledCheck As New CheckBox(), scheduleDailyCheck As New CheckBox(), scheduleUseLocalTimeCheck As New CheckBox()
    Private ReadOnly scheduleStartDate As New DateTimePicker(), scheduleStartTime As New DateTimePicker(), scheduleEndDate As New DateTimePicker(), scheduleEndTime As New DateTimePicker()
    ''' <summary>
    ''' Kept so that ScheduleDailyChanged can hide the date labels together with their pickers.
    ''' </summary>
    Private scheduleStartDateLabel As Label
    Private scheduleEndDateLabel As Label
    ''' <summary>
    ''' The banner box that last received focus; token links insert into it, and bannerText1 is used
    ''' while it is still Nothing.
    ''' </summary>
    Private activeBannerTextBox As TextBox
    Private ReadOnly sessionLogUtcCheck As New CheckBox()
    Private ReadOnly displayMillisecondsCheck As New CheckBox()
    Private ReadOnly useSntpClockCheck As New CheckBox()
    Private ReadOnly sntpTimeServerChoice As New ComboBox()
    Private ReadOnly resetSystemClockCheck As New CheckBox()
    ''' <summary>
    ''' Despite its name, this holds port names rather than numbers. SelectCalibrationPort and
    ''' SelectedCalibrationPortNumber convert between the name and the stored integer.
    ''' </summary>
    Private ReadOnly calibrationComPortControl As New ComboBox()
    Private ReadOnly calibrationRunDelayedCheck As New CheckBox()
    Private ReadOnly calibrationRelayLatchingCheck As New CheckBox()
    Private ReadOnly calibrationDelayMinutesControl As New NumericUpDown()
    ''' <summary>
    ''' Free text, so that unit suffixes can be typed; only CommitCalibrationTemperatureText turns
    ''' it into a number.
    ''' </summary>
    Private ReadOnly calibrationTemperatureControl As New TextBox()
    ''' <summary>
    ''' The last temperature in kelvin that passed validation. ApplyChanges stores this value, not
    ''' the raw text, so a blank entry keeps the previous value.
    ''' </summary>
    Private parsedCalibrationTemperatureK As Decimal
    Private ReadOnly calibrationStepDurationControl As New NumericUpDown()
    Private ReadOnly calibrationLossControl As New NumericUpDown()
    Private ReadOnly calibrationMinimumAttenuationControl As New NumericUpDown()
    Private ReadOnly defaultCalibrationFileText As New TextBox()
    ''' <summary>
    ''' Accepted range for the unattenuated calibration temperature, in kelvin. It is applied both
    ''' when a saved value is loaded and when typed text is committed.
    ''' </summary>
    Private Const MinimumCalibrationTemperatureK As Decimal = 1000000D
    Private Const MaximumCalibrationTemperatureK As Decimal = 1000000000D

    ''' <summary>
    ''' Raised by ApplyChanges with a fresh copy of the working options after every successful OK,
    ''' Apply or correction-wizard request.
    ''' </summary>
    Public Event OptionsApplied(options As SpectrographOptions)
    ''' <summary>
    ''' Raised only after the options were applied and the dialog closed with an OK result.
    ''' </summary>
    Public Event CorrectionWizardRequested()

    ''' <summary>
    ''' Builds the whole dialog in one pass: tree, pages and their values, layout, buttons and
    ''' handlers. It then selects the initial node, which raises AfterSelect and shows that page.
    ''' initialPage is matched against node tags ignoring case; an empty, Nothing or unknown key
    ''' falls back to the first node.
    ''' </summary>
    Public Sub New(options As SpectrographOptions, correctionLoaded As Boolean, Optional initialPage As String = Nothing)
        ' Work with a copy so Cancel leaves the caller's settings untouched.
        working = options.Copy()

        Text = "Spectrograph Options" : Font = New Font("Segoe UI", 9.5F) : StartPosition = FormStartPosition.CenterParent : MinimumSize = New Size(820, 570) : Size = New Size(940, 650) : BackColor = Color.White
        Dim tree = New TreeView With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.None, .HideSelection = False,
                .FullRowSelect = True, .ShowLines = False, .ShowPlusMinus = True, .BackColor = Color.FromArgb(245, 247, 250), .ItemHeight = 29}

        ' Each node's Tag is the key of the page built for it in BuildPages. The network node has
        ' no page of its own and only groups the three nodes below it.
        AddNode(tree.Nodes, "General", "general")
        AddNode(tree.Nodes, "Observatory", "observatory")
        AddNode(tree.Nodes, "Display", "display")
        AddNode(tree.Nodes, "Receiver", "receiver")
        AddNode(tree.Nodes, "File Saving", "files")
        AddNode(tree.Nodes, "Correction Files", "correction")
        AddNode(tree.Nodes, "Calibration", "calibration")
        AddNode(tree.Nodes, "Schedule", "schedule")
        Dim networkNode = AddNode(tree.Nodes, "Network", "network")
        AddNode(networkNode.Nodes, "Server", "server")
        AddNode(networkNode.Nodes, "SkyPipe", "skypipe")
        AddNode(networkNode.Nodes, "Radio-Jupiter Pro", "rjp")
        AddNode(tree.Nodes, "Timing", "timing")
        AddNode(tree.Nodes, "Performance", "performance")
        networkNode.Expand()
        pageTitle.Dock = DockStyle.Top : pageTitle.Height = 42 : pageTitle.Font = New Font(Font.FontFamily, 17, FontStyle.Bold) : pageTitle.Padding = New Padding(24, 10, 12, 0)
        pageDescription.Dock = DockStyle.Top : pageDescription.Height = 48 : pageDescription.ForeColor = Color.DimGray : pageDescription.Padding = New Padding(25, 2, 20, 8)
        pageHost.Dock = DockStyle.Fill : pageHost.Padding = New Padding(24, 8, 24, 12)
        ' Pages must exist before the tree selection below, because selecting a node calls
        ' ShowPage, which looks them up.
        BuildPages(correctionLoaded)

        ' Add order matters for docking. The fill panel goes in first so it takes only the space
        ' left by the two top-docked labels, and the title, added last, sits above the
        ' description.
        Dim contentArea = New Panel With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        contentArea.Controls.Add(pageHost)
        contentArea.Controls.Add(pageDescription)
        contentArea.Controls.Add(pageTitle)

        ' Fixes the tree column at 220 pixels, so resizing the form only widens the page area.
        Dim splitter = New SplitContainer With {.Dock = DockStyle.Fill, .FixedPanel = FixedPanel.Panel1, .SplitterDistance = 220, .IsSplitterFixed = True}
        splitter.Panel1.BackColor = tree.BackColor : splitter.Panel1.Padding = New Padding(10, 14, 6, 8) : splitter.Panel1.Controls.Add(tree)
        splitter.Panel2.Controls.Add(contentArea)

        Dim buttonPanel = New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 58, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(10), .BackColor = Color.FromArgb(248, 248, 248)}
        Dim okButton = New Button With {.Text = "OK", .Width = 92, .Height = 32}
        ' Cancel closes through its DialogResult without running ApplyChanges, so nothing entered
        ' since the last Apply is sent out.
        Dim cancelDialogButton = New Button With {.Text = "Cancel", .Width = 92, .Height = 32, .DialogResult = DialogResult.Cancel}
        ' Apply has no DialogResult, so the dialog stays open. It also skips validation events, so
        ' the focused control's validation does not run when it is clicked.
        Dim applyButton = New Button With {.Text = "Apply", .Width = 92, .Height = 32, .DialogResult = DialogResult.None, .CausesValidation = False}
        buttonPanel.Controls.Add(okButton) : buttonPanel.Controls.Add(cancelDialogButton) : buttonPanel.Controls.Add(applyButton)

        ' The splitter is added before the bottom-docked button bar for the same docking reason:
        ' the fill control goes first so the bar keeps its 58 pixels.
        Controls.Add(splitter)
        Controls.Add(buttonPanel)
        AcceptButton = okButton
        CancelButton = cancelDialogButton
        AddHandler tree.AfterSelect,
            Sub(sender, e)
                ' Picking the group node forwards the selection to its first child. That raises
                ' AfterSelect again and shows the child's page instead of an empty one.
                If CStr(e.Node.Tag).Equals("network", StringComparison.OrdinalIgnoreCase) AndAlso e.Node.Nodes.Count > 0 Then
                    tree.SelectedNode = e.Node.Nodes(0)
                Else
                    ' Storing the page in working means the next ApplyChanges passes it on inside
                    ' OptionsApplied.
                    selectedPage = CStr(e.Node.Tag) : working.LastSettingsPage = selectedPage : ShowPage(selectedPage)
                End If
            End Sub
        AddHandler applyButton.Click,
            Sub()
                ' After the OptionsApplied listeners have run, the dialog is brought to the front
                ' and activated so editing can continue.
                If ApplyChanges() Then
                    BringToFront()
                    Activate()
                End If
            End Sub
        ' OK closes only when ApplyChanges succeeds; a validation failure leaves the dialog open
        ' with the warning shown.
        AddHandler okButton.Click, Sub() If ApplyChanges() Then DialogResult = DialogResult.OK : Close()
        If String.IsNullOrWhiteSpace(initialPage) Then
            tree.SelectedNode = tree.Nodes(0)
        Else
            tree.SelectedNode = FindNode(tree.Nodes, initialPage)
        End If
        ' FindNode returns Nothing for an unknown key, which leaves no node selected; this line
        ' handles that case.
        If tree.SelectedNode Is Nothing Then tree.SelectedNode = tree.Nodes(0)
    End Sub

    ''' <summary>
    ''' Each read returns a new copy, so a caller can keep or change it without affecting the
    ''' dialog's working state.
    ''' </summary>
    Public ReadOnly Property Options As SpectrographOptions
        Get
            Return working.Copy()
        End Get
    End Property

    ''' <summary>
    ''' Key of the page last shown; passing it back as initialPage reopens the dialog on that page.
    ''' </summary>
    Public ReadOnly Property SelectedPageKey As String
        Get
            Return selectedPage
        End Get
    End Property

    ''' <summary>
    ''' Creates a node whose Tag carries the page key, adds it to the given collection and returns
    ''' it so that child nodes can be attached.
    ''' </summary>
    Private Shared Function AddNode(nodes As TreeNodeCollection, text As String, key As String) As TreeNode
        Dim node = New TreeNode(text) With {.Tag = key} : nodes.Add(node) : Return node
    End Function

    ''' <summary>
    ''' Depth-first search by tag, ignoring case. Each node is checked before its children, so the
    ''' first match in tree order wins. Returns Nothing when no tag matches.
    ''' </summary>
    Private Shared Function FindNode(nodes As TreeNodeCollection, key As String) As TreeNode
        For Each node As TreeNode In nodes
            If String.Equals(CStr(node.Tag), key, StringComparison.OrdinalIgnoreCase) Then Return node
            Dim child = FindNode(node.Nodes, key)
            If child IsNot Nothing Then Return child
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates every page and registers each under its tree tag, and only then loads the working
    ''' values into the controls. Several handlers are attached during building: receiver selection,
    ''' tuner change, skyPipe averaging and schedule daily. The assignments at the end therefore
    ''' fire them, and the dependent controls match the loaded values.
    ''' </summary>
    Private Sub BuildPages(correctionLoaded As Boolean)
        ' General
        Dim general = SettingsPage("General", "Program startup and shared application behavior.")
        sessionLogUtcCheck.Text = "Use UTC timestamps in the Session Log" : sessionLogUtcCheck.AutoSize = True : AddWideControl(general, sessionLogUtcCheck)
        displayMillisecondsCheck.Text = "Display milliseconds with times" : displayMillisecondsCheck.AutoSize = True : AddWideControl(general, displayMillisecondsCheck)
        AddPlannedNotice(general, "UTC is recommended because it remains unambiguous across daylight-saving and time-zone changes.")
        ' The registered control is the scrolling panel that SettingsPage put around the table,
        ' not the table itself; ShowPage relies on that shape.
        pages("general") = general.Parent

        ' Observatory
        Dim observatory = SettingsPage("Observatory", "Identification and location stored with observations.")
        AddField(observatory, "Observatory name", observatoryText) : AddField(observatory, "Observer", observerText) : AddField(observatory, "Email address (optional)", emailAddressText)
        AddField(observatory, "Location", locationText) : AddField(observatory, "Latitude", latitudeText) : AddField(observatory, "Longitude", longitudeText)
        AddField(observatory, "Time zone", timeZoneText) : AddField(observatory, "Antenna", antennaText)
        ' Elevation runs from 0 to 90 degrees and azimuth from 0 to 359.9 degrees, both with one
        ' decimal place and a 0.1 step.
        ConfigureDecimalControl(antennaElevationControl, 0D, 90D, 1)
        ConfigureDecimalControl(antennaAzimuthControl, 0D, 359.9D, 1)
        AddField(observatory, "Elevation (degrees)", antennaElevationControl)
        AddField(observatory, "Azimuth (degrees)", antennaAzimuthControl)
        ConfigurePolarizationChoice(polarization1Choice)
        ConfigurePolarizationChoice(polarization2Choice)
        AddField(observatory, "Polarization 1", polarization1Choice)
        AddField(observatory, "Polarization 2", polarization2Choice)
        pages("observatory") = observatory.Parent

        ' Display
        Dim display = SettingsPage("Display", "Spectrogram appearance and processing defaults.")
        rebuildOnResizeCheck.Text = "Rebuild full view after window resizing" : rebuildOnResizeCheck.AutoSize = True : AddWideControl(display, rebuildOnResizeCheck)
        showNormalizeControlsCheck.Text = "Show normalize button" : showNormalizeControlsCheck.AutoSize = True
        normalizeSweepCountControl.Minimum = 1D : normalizeSweepCountControl.Maximum = 1000D : normalizeSweepCountControl.Width = 72
        Dim normalizePanel = New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False}
        showNormalizeControlsCheck.Margin = New Padding(0, 5, 22, 3)
        normalizePanel.Controls.Add(showNormalizeControlsCheck)
        normalizePanel.Controls.Add(New Label With {.Text = "Sweeps to average", .AutoSize = True, .Margin = New Padding(0, 8, 7, 3)})
        normalizePanel.Controls.Add(normalizeSweepCountControl)
        AddWideControl(display, normalizePanel)
        AddField(display, "Receiver 1 banner", bannerText1) : AddField(display, "Receiver 2 banner", bannerText2)
        Dim tokenPanel = New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Fill, .WrapContents = True}
        ' Each link keeps its token in Tag, and BannerTokenClicked reads it from there rather than
        ' from the visible text.
        For Each token In New String() {"<DATE>", "<ANT>", "<POL1>", "<POL2>", "<LOC>", "<NOTES>", "<JIS>"}
            Dim tokenLink = New LinkLabel With {.Text = token, .AutoSize = True, .Margin = New Padding(3, 4, 10, 4), .Tag = token}
            AddHandler tokenLink.LinkClicked, AddressOf BannerTokenClicked
            tokenPanel.Controls.Add(tokenLink)
        Next
        AddField(display, "Insert variable", tokenPanel)
        ' The banner box is recorded on Enter, so a later token click still knows which box to
        ' insert into.
        AddHandler bannerText1.Enter, Sub() activeBannerTextBox = bannerText1
        AddHandler bannerText2.Enter, Sub() activeBannerTextBox = bannerText2
        AddField(display, "Color file", BuildFilePicker(colorFileText, "RSS color files (*.txt)|*.txt|All files (*.*)|*.*", 545))
        AddWideControl(display, colorPreview) : AddHandler colorPreview.Paint, AddressOf PaintColorPreview
        ' Every edit of the path repaints the preview, and PaintColorPreview reloads the file each
        ' time.
        AddHandler colorFileText.TextChanged, Sub() colorPreview.Invalidate()
        pages("display") = display.Parent

        ' Receiver. The page-specific controls are created in the settings host
        ' so that the available detail matches the instrument selected here.
        Dim receiver = SettingsPage("Receiver", "Select the receiver hardware and configure its connection.")
        ' DropDownList limits the receiver to the listed names, which ReceiverSelectionChanged and
        ' ApplyChanges compare as exact strings.
        hardwareReceiverChoice.DropDownStyle = ComboBoxStyle.DropDownList
        hardwareReceiverChoice.Items.AddRange(New Object() {"FSX - 10 bit", "FSX-12 bit", "FSX-12 Bit (switching)", "SDR-14", "Network Stream", "RTL Bridge", "RTL Wide Spectrum", "SDRPlay", "DPS receiver", "RX888 MkII"})
        AddField(receiver, "Receiver", hardwareReceiverChoice)
        clientPortControl.Minimum = 1D : clientPortControl.Maximum = 65535D : clientPortControl.Width = 130
        ' COM port numbers run from 1 to 256 on both serial controls.
        ConfigurePortControl(serialComPortControl, 1, 256) : ConfigurePortControl(icomComPortControl, 1, 256)
        ConfigureDecimalControl(fsxLowerFrequencyControl, 0.001D, 3000D, 3) : ConfigureDecimalControl(fsxUpperFrequencyControl, 0.001D, 3000D, 3)
        ' Channel count runs from 2 to 65535 and sweep delay from 1 to 32767, both in whole
        ' numbers.
        ConfigurePortControl(fsxChannelCountControl, 2, 65535) : ConfigurePortControl(fsxSweepDelayControl, 1, 32767)
        For Each networkPort In New NumericUpDown() {rx888PortControl, radioBridgePortControl, networkStreamPortControl, rtlWidePortControl, sdrPlayPortControl}
            ConfigurePortControl(networkPort, 1, 65535)
        Next
        ' The rtlWide controls are set up here but never placed on a page. They carry the values
        ' passed between working and the floating configuration form.
        ConfigureRtlWideControls()
        receiverSettingsHost.AutoSize = True : receiverSettingsHost.Dock = DockStyle.Fill : receiverSettingsHost.FlowDirection = FlowDirection.TopDown : receiverSettingsHost.WrapContents = False
        AddWideControl(receiver, receiverSettingsHost)
        ' Attached before the saved receiver is selected near the end of this method, so that
        ' selection fills the settings host the first time.
        AddHandler hardwareReceiverChoice.SelectedIndexChanged, AddressOf ReceiverSelectionChanged
        pages("receiver") = receiver.Parent

        ' Files
        Dim files = SettingsPage("File Saving", "Naming, image format, and destination for saved files.")
        Dim directoryRow = New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Dock = DockStyle.Fill}
        directoryRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        directoryRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        dataDirectoryText.Dock = DockStyle.Fill
        Dim directoryBrowse = New Button With {.Text = "Browse…", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
        directoryRow.Controls.Add(dataDirectoryText, 0, 0) : directoryRow.Controls.Add(directoryBrowse, 1, 0)
        AddField(files, "Data directory", directoryRow)
        imageFormatChoice.DropDownStyle = ComboBoxStyle.DropDownList : imageFormatChoice.Items.AddRange(New Object() {"PNG", "JPEG", "Bitmap"})
        AddField(files, "Default image format", imageFormatChoice)
        appendObservatoryCheck.Text = "Append observatory name to file names" : appendObservatoryCheck.AutoSize = True : AddWideControl(files, appendObservatoryCheck)
        saveClientSessionsCheck.Text = "Save Client Sessions" : saveClientSessionsCheck.AutoSize = True : AddWideControl(files, saveClientSessionsCheck)
        AddHandler directoryBrowse.Click, AddressOf BrowseDataDirectory
        pages("files") = files.Parent

        ' Correction
        Dim correction = SettingsPage("Correction Files", "Channel-by-channel receiver correction.")
        Dim correctionRow = New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Dock = DockStyle.Fill}
        correctionRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        correctionRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        correctionFileText.Dock = DockStyle.Fill
        Dim correctionBrowse = New Button With {.Text = "Browse…", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
        correctionRow.Controls.Add(correctionFileText, 0, 0) : correctionRow.Controls.Add(correctionBrowse, 1, 0)
        AddField(correction, "Correction file", correctionRow)
        useCorrectionCheck.Text = "Use the loaded correction file" : useCorrectionCheck.AutoSize = True : AddWideControl(correction, useCorrectionCheck)
        Dim correctionWizardButton = New Button With {.Text = "Create correction file…", .AutoSize = True}
        AddWideControl(correction, correctionWizardButton)
        AddPlannedNotice(correction, "The wizard collects and averages one minute of live sweeps using the VB6 correction-capture method.")
        AddHandler correctionBrowse.Click, AddressOf BrowseCorrectionFile
        ' Applies first and goes on only if validation passes. The dialog closes with OK before
        ' CorrectionWizardRequested is raised, so listeners have already received the options
        ' through OptionsApplied.
        AddHandler correctionWizardButton.Click,
            Sub()
                If ApplyChanges() Then
                    DialogResult = DialogResult.OK
                    Close()
                    RaiseEvent CorrectionWizardRequested()
                End If
            End Sub
        pages("correction") = correction.Parent

        ' Calibration
        Dim calibration = SettingsPage("Calibration", "Calibrator connection, timing, temperature, and antenna-path loss.")
        ' Fills the port list now, so SelectCalibrationPort, called while values are loaded below,
        ' has items to match.
        PopulateCalibrationPorts()
        calibrationRunDelayedCheck.Text = "Run calibration after an observation starts" : calibrationRunDelayedCheck.AutoSize = True
        calibrationRelayLatchingCheck.Text = "Relay is Latching Type" : calibrationRelayLatchingCheck.AutoSize = True
        ConfigureDecimalControl(calibrationDelayMinutesControl, 0, 1440, 1)
        ' Step duration is whole seconds from 4 to 3600; loss allows -100 to 100 dB with two
        ' decimals.
        ConfigureDecimalControl(calibrationStepDurationControl, 4, 3600, 0)
        ConfigureDecimalControl(calibrationLossControl, -100, 100, 2)
        ' The half-decibel step replaces the 0.1 increment that ConfigureDecimalControl set.
        ConfigureDecimalControl(calibrationMinimumAttenuationControl, 0, 21, 1) : calibrationMinimumAttenuationControl.Increment = 0.5D
        AddField(calibration, "Calibrator COM port", calibrationComPortControl)
        AddWideControl(calibration, calibrationRunDelayedCheck)
        AddWideControl(calibration, calibrationRelayLatchingCheck)
        AddField(calibration, "Delay after start (minutes)", calibrationDelayMinutesControl)
        AddField(calibration, "Maximum unattenuated temperature (K)", calibrationTemperatureControl)
        AddField(calibration, "Step duration (seconds)", calibrationStepDurationControl)
        AddField(calibration, "Losses to antenna (dB)", calibrationLossControl)
        AddField(calibration, "Minimum attenuation (dB)", calibrationMinimumAttenuationControl)
        AddField(calibration, "Default calibration file", BuildFilePicker(defaultCalibrationFileText, "Calibration CSV files (*.csv)|*.csv|All files (*.*)|*.*", 545))
        pages("calibration") = calibration.Parent

        ' Schedule
        Dim schedule = SettingsPage("Schedule", "Automatically start and stop receiver collection at specified times.")
        scheduleEnabledCheck.Text = "Enable Schedule" : scheduleEnabledCheck.AutoSize = True
        scheduleDailyCheck.Text = "Run Daily" : scheduleDailyCheck.AutoSize = True
        scheduleUseLocalTimeCheck.Text = "Use local time instead of UTC" : scheduleUseLocalTimeCheck.AutoSize = True
        AddWideControl(schedule, scheduleEnabledCheck)
        AddWideControl(schedule, scheduleDailyCheck)
        AddWideControl(schedule, scheduleUseLocalTimeCheck)
        ConfigureDatePicker(scheduleStartDate, DateTimePickerFormat.Short)
        ConfigureDatePicker(scheduleEndDate, DateTimePickerFormat.Short)
        ConfigureTimePicker(scheduleStartTime)
        ConfigureTimePicker(scheduleEndTime)
        ' The returned labels are kept so that daily mode can hide them along with the date
        ' pickers.
        scheduleStartDateLabel = AddField(schedule, "Start date", scheduleStartDate)
        AddField(schedule, "Start time", scheduleStartTime)
        scheduleEndDateLabel = AddField(schedule, "End date", scheduleEndDate)
        AddField(schedule, "End time", scheduleEndTime)
        AddPlannedNotice(schedule, "Schedule times are UTC by default. Press Start on the main window to arm an enabled schedule.")
        AddHandler scheduleDailyCheck.CheckedChanged, AddressOf ScheduleDailyChanged
        pages("schedule") = schedule.Parent

        ' Server
        Dim server = SettingsPage("Server", "Public address and TCP port advertised to CaldaTra Spectrograph clients.")
        Dim serverAddressRow = New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 2, .Dock = DockStyle.Fill}
        serverAddressRow.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        serverAddressRow.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        serverPublicAddressText.Dock = DockStyle.Fill
        findPublicIpButton.Text = "Find current address" : findPublicIpButton.AutoSize = True : findPublicIpButton.Margin = New Padding(8, 0, 0, 0)
        serverAddressRow.Controls.Add(serverPublicAddressText, 0, 0)
        serverAddressRow.Controls.Add(findPublicIpButton, 1, 0)
        AddField(server, "Published IP or URL", serverAddressRow)
        ConfigurePortControl(serverPortControl, 1, 65535)
        AddField(server, "TCP port", serverPortControl)
        maximumServerClientsControl.Minimum = 1D : maximumServerClientsControl.Maximum = 100D : maximumServerClientsControl.Width = 130
        AddField(server, "Maximum number of clients", maximumServerClientsControl)
        makeServerPublicCheck.Text = "Make Server Public (publish in the online directory)" : makeServerPublicCheck.AutoSize = True
        AddWideControl(server, makeServerPublicCheck)
        AddPlannedNotice(server, "The default RSS server port is 3627. Configure router port forwarding when accepting Internet clients.")
        AddHandler findPublicIpButton.Click, AddressOf FindCurrentInternetAddress
        pages("server") = server.Parent

        ' SkyPipe
        Dim skyPipe = SettingsPage("SkyPipe", "Connection used when this program acts as a CaldaTraPipe User Data Source.")
        skyPipeEnabledCheck.Text = "Enable CaldaTraPipe connection" : skyPipeEnabledCheck.AutoSize = True : AddWideControl(skyPipe, skyPipeEnabledCheck)
        AddField(skyPipe, "IP address or host", skyPipeHostText)
        ConfigurePortControl(skyPipePortControl, 1, 65535) : AddField(skyPipe, "TCP port", skyPipePortControl)
        skyPipeAverageCheck.Text = "Average across entire spectrum" : skyPipeAverageCheck.AutoSize = True : AddWideControl(skyPipe, skyPipeAverageCheck)
        skyPipeSelectionType.DropDownStyle = ComboBoxStyle.DropDownList : skyPipeSelectionType.Items.AddRange(New Object() {"Channel number", "Frequency (MHz)"})
        AddField(skyPipe, "Otherwise select by", skyPipeSelectionType)
        ' One control serves for both a channel number and a frequency, so its range and six
        ' decimals cover both; skyPipeSelectionType decides which one it means.
        skyPipeSelectedValueControl.Minimum = 0D : skyPipeSelectedValueControl.Maximum = 1000000D : skyPipeSelectedValueControl.DecimalPlaces = 6
        skyPipeSelectedValueControl.Increment = 0.001D : skyPipeSelectedValueControl.Width = 180
        AddField(skyPipe, "Channel or frequency", skyPipeSelectedValueControl)
        AddPlannedNotice(skyPipe, "CaldaTraPipe connects to this UDS listener. Default: 127.0.0.1:1377.")
        AddHandler skyPipeAverageCheck.CheckedChanged, AddressOf SkyPipeAverageChanged
        pages("skypipe") = skyPipe.Parent

        ' Radio-Jupiter Pro
        Dim jis = SettingsPage("Radio-Jupiter Pro", "Radio-Jupiter Pro Jupiter Information Server (JIS) connection and requested fields.")
        jisEnabledCheck.Text = "Enable Radio-Jupiter Pro JIS connection" : jisEnabledCheck.AutoSize = True : AddWideControl(jis, jisEnabledCheck)
        AddField(jis, "IP address or host", jisHostText) : ConfigurePortControl(jisPortControl, 1, 65535) : AddField(jis, "TCP port", jisPortControl)
        AddField(jis, "Program path", BuildFilePicker(jisProgramPathText, "Applications (*.exe)|*.exe|All files (*.*)|*.*", 545))
        jisShowBannerCheck.Text = "Add to Banner" : jisShowBannerCheck.AutoSize = True : AddWideControl(jis, jisShowBannerCheck)
        jisAnnotateCheck.Text = "Add to Annotations" : jisAnnotateCheck.AutoSize = True : AddWideControl(jis, jisAnnotateCheck)
        ' Capping the width at 450 pixels with wrapping lays the field check boxes out in several
        ' rows.
        Dim jisFields = New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Fill, .WrapContents = True, .MaximumSize = New Size(450, 0)}
        For Each fieldName In New String() {"DATE", "TIME", "LMST", "JUPALT", "JUPAZ", "SUNALT", "SUNAZ", "JHA", "SHA", "CML3", "IOPHASE", "ACTIVEMODE"}
            Dim checkBox As New CheckBox With {.Text = fieldName, .AutoSize = True, .Margin = New Padding(3, 3, 14, 6)}
            jisFieldChecks(fieldName) = checkBox : jisFields.Controls.Add(checkBox)
        Next
        AddField(jis, "Information fields", jisFields)
        AddPlannedNotice(jis, "JIS normally listens on 127.0.0.1:4711. Banner and automatic-annotation processing will use the selected fields when the JIS data client is connected.")
        pages("rjp") = jis.Parent

        ' Timing
        Dim timing = SettingsPage("Timing", "SNTP clock verification and observation timestamp handling.")
        useSntpClockCheck.Text = "Use SNTP clock" : useSntpClockCheck.AutoSize = True : AddWideControl(timing, useSntpClockCheck)
        sntpTimeServerChoice.DropDownStyle = ComboBoxStyle.DropDown
        sntpTimeServerChoice.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        sntpTimeServerChoice.AutoCompleteSource = AutoCompleteSource.ListItems
        ' DropDown rather than DropDownList lets a server that is not in the loaded list be typed;
        ' auto-complete suggests the listed names.
        sntpTimeServerChoice.Items.AddRange(SntpTimeServerList.Load().Cast(Of Object)().ToArray())
        AddField(timing, "Select time server", sntpTimeServerChoice)
        resetSystemClockCheck.Text = "Reset system clock before observation" : resetSystemClockCheck.AutoSize = True : AddWideControl(timing, resetSystemClockCheck)
        AddPlannedNotice(timing, "A locally hosted GPS-conditioned NTP server may be entered directly. Custom entries are saved at the top of the list. Windows may require administrator permission to set its clock.")
        pages("timing") = timing.Parent

        ' Performance
        Dim performance = SettingsPage("Performance", "Update rate and process priority. These choices are retained for future implementation.")
        updateIntervalChoice.DropDownStyle = ComboBoxStyle.DropDownList : updateIntervalChoice.Items.AddRange(New Object() {"100 ms", "200 ms", "500 ms", "1000 ms"})
        priorityChoice.DropDownStyle = ComboBoxStyle.DropDownList : priorityChoice.Items.AddRange(New Object() {"Normal", "Above Normal", "High", "Real Time"})
        AddField(performance, "Update interval", updateIntervalChoice) : AddField(performance, "Program priority", priorityChoice)
        AddPlannedNotice(performance, "Shown for compatibility with the VB6 Options menu; not active yet.")
        pages("performance") = performance.Parent

        ' From here on, values move from working into the controls; the handlers attached above
        ' fire wherever a value changes.
        observatoryText.Text = working.ObservatoryName : observerText.Text = working.Observer : emailAddressText.Text = working.EmailAddress : locationText.Text = working.Location : latitudeText.Text = working.Latitude
        longitudeText.Text = working.Longitude : timeZoneText.Text = working.TimeZone : antennaText.Text = working.Antenna
        sessionLogUtcCheck.Checked = working.SessionLogUseUtc : displayMillisecondsCheck.Checked = working.DisplayMilliseconds : useSntpClockCheck.Checked = working.UseSntpClock : sntpTimeServerChoice.Text = working.SntpTimeServer : resetSystemClockCheck.Checked = working.ResetSystemClockBeforeObservation
        ' NumericUpDown throws when Value is set outside Minimum to Maximum, so saved numbers are
        ' clamped first; a saved elevation of 95 loads as 90.
        antennaElevationControl.Value = Math.Max(antennaElevationControl.Minimum, Math.Min(antennaElevationControl.Maximum, working.AntennaElevation))
        antennaAzimuthControl.Value = Math.Max(antennaAzimuthControl.Minimum, Math.Min(antennaAzimuthControl.Maximum, working.AntennaAzimuth))
        ' Assigning a SelectedItem that is not in the list leaves SelectedIndex at -1. That is the
        ' signal for the fallback here and in the lines below.
        polarization1Choice.SelectedItem = working.Polarization1 : If polarization1Choice.SelectedIndex < 0 Then polarization1Choice.SelectedItem = "Mixed"
        polarization2Choice.SelectedItem = working.Polarization2 : If polarization2Choice.SelectedIndex < 0 Then polarization2Choice.SelectedItem = "Mixed"
        dataDirectoryText.Text = RssDataLayout.RootDirectory(working) : imageFormatChoice.SelectedItem = working.ImageFormat : If imageFormatChoice.SelectedIndex < 0 Then imageFormatChoice.SelectedIndex = 0
        appendObservatoryCheck.Checked = working.AppendObservatoryName : saveClientSessionsCheck.Checked = working.SaveClientSessions : correctionFileText.Text = working.CorrectionFilePath : useCorrectionCheck.Checked = working.UseCorrection
        ' The interval is matched as text. A saved 200 becomes "200 ms" and is found; 300 matches
        ' nothing and falls back to index 1, the 200 ms entry.
        updateIntervalChoice.SelectedItem = CStr(working.UpdateInterval) & " ms" : If updateIntervalChoice.SelectedIndex < 0 Then updateIntervalChoice.SelectedIndex = 1
        priorityChoice.SelectedItem = working.ProgramPriority : If priorityChoice.SelectedIndex < 0 Then priorityChoice.SelectedIndex = 0
        rebuildOnResizeCheck.Checked = working.RebuildFullViewOnResize
        showNormalizeControlsCheck.Checked = working.ShowNormalizeControls
        normalizeSweepCountControl.Value = Math.Max(normalizeSweepCountControl.Minimum, Math.Min(normalizeSweepCountControl.Maximum, CDec(working.NormalizeSweepCount)))
        ' A blank saved path shows ColorPalette.DefaultFilePath, so the preview has a file to
        ' draw.
        colorFileText.Text = If(String.IsNullOrWhiteSpace(working.ColorFilePath), ColorPalette.DefaultFilePath, working.ColorFilePath)
        bannerText1.Text = working.BannerText1 : bannerText2.Text = working.BannerText2
        clientHostText.Text = working.ClientHost : clientPortControl.Value = Math.Max(clientPortControl.Minimum, Math.Min(clientPortControl.Maximum, CDec(working.ClientPort)))
        serverPublicAddressText.Text = working.ServerPublicAddress : serverPortControl.Value = ValidPort(working.ServerPort)
        maximumServerClientsControl.Value = Math.Max(maximumServerClientsControl.Minimum, Math.Min(maximumServerClientsControl.Maximum, CDec(working.MaximumServerClients)))
        makeServerPublicCheck.Checked = working.MakeServerPublic
        ' Host fields go through DefaultIp on load as well as on save, so a blank saved host shows
        ' as 127.0.0.1.
        skyPipeEnabledCheck.Checked = working.SkyPipeEnabled : skyPipeHostText.Text = DefaultIp(working.SkyPipeHost) : skyPipePortControl.Value = ValidPort(working.SkyPipePort)
        skyPipeAverageCheck.Checked = working.SkyPipeAverageSpectrum : skyPipeSelectionType.SelectedIndex = If(working.SkyPipeSelectionIsFrequency, 1, 0)
        ' Calling the handler directly sets the enabled state even when assigning Checked left the
        ' value unchanged and so raised no event.
        skyPipeSelectedValueControl.Value = Math.Max(skyPipeSelectedValueControl.Minimum, Math.Min(skyPipeSelectedValueControl.Maximum, working.SkyPipeSelectedValue)) : SkyPipeAverageChanged(Nothing, EventArgs.Empty)
        jisEnabledCheck.Checked = working.JisEnabled : jisHostText.Text = DefaultIp(working.JisHost) : jisPortControl.Value = ValidPort(working.JisPort)
        ' A blank saved program path is replaced by a fixed default path.
        jisProgramPathText.Text = If(String.IsNullOrWhiteSpace(working.JisProgramPath), "C:\Program Files (x86)\Radio Jupiter Pro 3\RJPro.exe", working.JisProgramPath)
        jisShowBannerCheck.Checked = working.JisShowInBanner : jisAnnotateCheck.Checked = working.JisAnnotateAutomatically
        ' The stored field list may be separated by spaces, commas or semicolons. "date;TIME"
        ' checks DATE and TIME, a Nothing list checks none, and unknown names are ignored.
        Dim jisFieldSet = New HashSet(Of String)((If(working.JisFields, "").Split({" "c, ","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)), StringComparer.OrdinalIgnoreCase)
        For Each fieldCheck In jisFieldChecks : fieldCheck.Value.Checked = jisFieldSet.Contains(fieldCheck.Key) : Next
        ' Clamped to the same 1 to 256 range set on both controls.
        serialComPortControl.Value = Math.Max(1, Math.Min(256, working.SerialComPort)) : icomComPortControl.Value = Math.Max(1, Math.Min(256, working.IcomComPort))
        fsxLowerFrequencyControl.Value = Math.Max(fsxLowerFrequencyControl.Minimum, Math.Min(fsxLowerFrequencyControl.Maximum, working.FsxLowerFrequencyMHz))
        fsxUpperFrequencyControl.Value = Math.Max(fsxUpperFrequencyControl.Minimum, Math.Min(fsxUpperFrequencyControl.Maximum, working.FsxUpperFrequencyMHz))
        fsxChannelCountControl.Value = Math.Max(fsxChannelCountControl.Minimum, Math.Min(fsxChannelCountControl.Maximum, CDec(working.FsxChannelCount)))
        fsxSweepDelayControl.Value = Math.Max(fsxSweepDelayControl.Minimum, Math.Min(fsxSweepDelayControl.Maximum, CDec(working.FsxSweepDelay)))
        rx888IpText.Text = DefaultIp(working.Rx888ServiceIp) : rx888PortControl.Value = ValidPort(working.Rx888ServicePort) : rx888PathText.Text = working.Rx888ServicePath
        radioBridgeIpText.Text = DefaultIp(working.RadioBridgeIp) : radioBridgePortControl.Value = ValidPort(working.RadioBridgePort) : radioBridgePathText.Text = working.RadioBridgePath
        networkStreamIpText.Text = DefaultIp(working.NetworkStreamIp) : networkStreamPortControl.Value = ValidPort(working.NetworkStreamPort) : networkStreamPathText.Text = working.NetworkStreamPath
        rtlWideIpText.Text = DefaultIp(working.RtlWideSpectrumIp) : rtlWidePortControl.Value = ValidPort(working.RtlWideSpectrumPort) : rtlWidePathText.Text = working.RtlWideSpectrumPath
        ' Runs after ConfigureRtlWideControls has filled the tuner list, because the gain list
        ' depends on the selected tuner.
        LoadRtlWideControlsFromOptions(working)
        sdrPlayIpText.Text = DefaultIp(working.SdrPlayIp) : sdrPlayPortControl.Value = ValidPort(working.SdrPlayPort) : sdrPlayPathText.Text = working.SdrPlayServicePath : sdrPlayConfigText.Text = working.SdrPlayConfigFile
        ' Assigning the receiver raises ReceiverSelectionChanged, which fills the settings host. A
        ' name not in the list falls back to "FSX - 10 bit".
        hardwareReceiverChoice.SelectedItem = working.ReceiverName : If hardwareReceiverChoice.SelectedIndex < 0 Then hardwareReceiverChoice.SelectedItem = "FSX - 10 bit"
        scheduleEnabledCheck.Checked = working.ScheduleEnabled : scheduleDailyCheck.Checked = working.ScheduleRunDaily : scheduleUseLocalTimeCheck.Checked = working.ScheduleUseLocalTime
        ' The start and end values each feed both a date picker and a time picker. ApplyChanges
        ' joins the date part of one with the time of day of the other.
        scheduleStartDate.Value = SafePickerDate(working.ScheduleStart) : scheduleStartTime.Value = SafePickerDate(working.ScheduleStart)
        scheduleEndDate.Value = SafePickerDate(working.ScheduleEnd) : scheduleEndTime.Value = SafePickerDate(working.ScheduleEnd)
        ' Runs after PopulateCalibrationPorts has filled the list. A saved port that is no longer
        ' listed selects the first listed port.
        SelectCalibrationPort(working.CalibrationComPort)
        calibrationRunDelayedCheck.Checked = working.CalibrationRunAfterObservationStart : calibrationRelayLatchingCheck.Checked = working.CalibrationRelayIsLatching : calibrationDelayMinutesControl.Value = Math.Max(calibrationDelayMinutesControl.Minimum, Math.Min(calibrationDelayMinutesControl.Maximum, working.CalibrationDelayMinutes))
        ' The saved temperature is clamped into range before formatting, so the text never starts
        ' outside what CommitCalibrationTemperatureText accepts.
        parsedCalibrationTemperatureK = Math.Max(MinimumCalibrationTemperatureK, Math.Min(MaximumCalibrationTemperatureK, working.CalibrationUnattenuatedTemperatureK))
        calibrationTemperatureControl.Text = FormatTemperatureEntry(parsedCalibrationTemperatureK)
        calibrationStepDurationControl.Value = Math.Max(calibrationStepDurationControl.Minimum, Math.Min(calibrationStepDurationControl.Maximum, CDec(working.CalibrationStepDurationSeconds)))
        calibrationLossControl.Value = Math.Max(calibrationLossControl.Minimum, Math.Min(calibrationLossControl.Maximum, working.CalibrationLossDb)) : calibrationMinimumAttenuationControl.Value = Math.Max(calibrationMinimumAttenuationControl.Minimum, Math.Min(calibrationMinimumAttenuationControl.Maximum, working.CalibrationMinimumAttenuationDb)) : defaultCalibrationFileText.Text = working.DefaultCalibrationFile
        ' Called directly so the date rows are hidden for a daily schedule even when loading did
        ' not change the check box.
        ScheduleDailyChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Creates a two-column table inside an auto-scrolling panel: a 185-pixel label column, and the
    ''' remaining width for controls. The title goes in the table's Tag and the description in the
    ''' panel's Tag, where ShowPage reads them. Callers register the table's Parent, the panel, as
    ''' the page.
    ''' </summary>
    Private Function SettingsPage(title As String, description As String) As TableLayoutPanel
        Dim table = New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 2, .Padding = New Padding(0, 4, 0, 0)}
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 185.0F))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        Dim scroller = New Panel With {.Dock = DockStyle.Fill}
        scroller.AutoScroll = True : scroller.Tag = description : scroller.Controls.Add(table) : table.Tag = title : Return table
    End Function

    ''' <summary>
    ''' Builds a page in the same shape as SettingsPage, adds a notice and one disabled check box
    ''' per option text, and returns the scrolling panel to register.
    ''' </summary>
    Private Function PlannedPage(title As String, description As String, ParamArray options As String()) As Control
        Dim page = SettingsPage(title, description) : AddPlannedNotice(page, "Planned — these settings are included to establish the new layout.")
        For Each optionText In options
            Dim checkBox = New CheckBox With {.Text = optionText, .AutoSize = True, .Enabled = False}
            AddWideControl(page, checkBox)
        Next
        Return page.Parent
    End Function

    ''' <summary>
    ''' Appends one auto-sized row with the label in column 0 and the control in column 1. It
    ''' returns the label so that callers can hide it later. Text boxes and combo boxes get a fixed
    ''' width of 330 pixels; other controls keep their own.
    ''' </summary>
    Private Shared Function AddField(table As TableLayoutPanel, labelText As String, control As Control) As Label
        ' RowCount grows by one on each call, so each field lands in a new, empty row.
        Dim row = table.RowCount : table.RowCount += 1 : table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        Dim label = New Label With {.Text = labelText, .AutoSize = True, .Margin = New Padding(0, 8, 12, 15)}
        control.Margin = New Padding(0, 3, 0, 12)
        If TypeOf control Is TextBox OrElse TypeOf control Is ComboBox Then control.Width = 330
        table.Controls.Add(label, 0, row) : table.Controls.Add(control, 1, row) : Return label
    End Function

    ''' <summary>
    ''' Uses the same row bookkeeping as AddField, but the control spans both columns.
    ''' </summary>
    Private Shared Sub AddWideControl(table As TableLayoutPanel, control As Control)
        Dim row = table.RowCount : table.RowCount += 1 : table.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        control.Margin = New Padding(0, 6, 0, 12) : table.Controls.Add(control, 0, row) : table.SetColumnSpan(control, 2)
    End Sub

    ''' <summary>
    ''' Adds a wide, tinted label whose 560-pixel maximum width makes long text wrap.
    ''' </summary>
    Private Shared Sub AddPlannedNotice(table As TableLayoutPanel, text As String)
        AddWideControl(table, New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(560, 0), .ForeColor = Color.FromArgb(120, 80, 15),
            .BackColor = Color.FromArgb(255, 247, 225), .Padding = New Padding(10), .Margin = New Padding(0, 4, 0, 16)})
    End Sub

    ''' <summary>
    ''' Swaps the chosen page into pageHost and sets the title and description from the Tags that
    ''' SettingsPage stored. Keys with no page, such as the network group, change nothing.
    ''' Controls.Clear detaches the previous page without disposing it, so it can be shown again
    ''' later with its values intact.
    ''' </summary>
    Private Sub ShowPage(key As String)
        If Not pages.ContainsKey(key) Then Return
        pageHost.Controls.Clear()
        Dim page = pages(key) : page.Dock = DockStyle.Fill : pageHost.Controls.Add(page)
        ' The page is the scrolling panel, so its first TableLayoutPanel child carries the title;
        ' if there is none, the key itself is shown.
        Dim table = TryCast(page.Controls.Cast(Of Control)().FirstOrDefault(Function(c) TypeOf c Is TableLayoutPanel), TableLayoutPanel)
        pageTitle.Text = If(table Is Nothing, key, CStr(table.Tag)) : pageDescription.Text = CStr(page.Tag)
    End Sub

    ''' <summary>
    ''' Paints a black background, then one vertical line per pixel column, each colored from the
    ''' palette loaded from the file named in colorFileText. Any failure to read or use the file is
    ''' caught, and a message is drawn on the black background instead.
    ''' </summary>
    Private Sub PaintColorPreview(sender As Object, e As PaintEventArgs)
        e.Graphics.Clear(Color.Black)
        Try
            Dim colors = ColorPalette.ColorsFromFile(colorFileText.Text)
            ' An empty palette or a zero-width strip leaves only the black fill.
            If colors.Length = 0 OrElse colorPreview.ClientSize.Width <= 0 Then Return
            For x = 0 To colorPreview.ClientSize.Width - 1
                ' Spreads the palette across the whole width. With a 101-pixel strip and 256
                ' colors, x = 50 gives 50 / 100 × 255 = 127.5, which CInt rounds to 128, and x =
                ' 100 gives index 255. Math.Max keeps a one-pixel strip from dividing by zero.
                Dim index = CInt(x / Math.Max(1, colorPreview.ClientSize.Width - 1) * (colors.Length - 1))
                Using pen = New Pen(colors(index))
                    e.Graphics.DrawLine(pen, x, 0, x, colorPreview.ClientSize.Height)
                End Using
            Next
        Catch ex As Exception
            TextRenderer.DrawText(e.Graphics, "Unable to preview color file", Font, colorPreview.ClientRectangle, Color.White, TextFormatFlags.Left Or TextFormatFlags.VerticalCenter)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the folder dialog at the current text and writes back only when the user confirms.
    ''' </summary>
    Private Sub BrowseDataDirectory(sender As Object, e As EventArgs)
        Using dialog = New FolderBrowserDialog With {.Description = "Choose the default folder for saved spectrograph files", .SelectedPath = dataDirectoryText.Text, .ShowNewFolderButton = True}
            If dialog.ShowDialog(Me) = DialogResult.OK Then dataDirectoryText.Text = dialog.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds receiverSettingsHost for the selected receiver: a bold heading, then that
    ''' receiver's editable fields and read-only fact rows. The editable fields are the same
    ''' long-lived controls each time, so values typed for one receiver survive switching away and
    ''' back. Only the surrounding rows and file-picker panels are created anew. A name with no Case
    ''' branch gets the heading alone.
    ''' </summary>
    Private Sub ReceiverSelectionChanged(sender As Object, e As EventArgs)
        ' Clear detaches the old rows, and adding a field control to a new row moves it out of its
        ' previous parent.
        receiverSettingsHost.Controls.Clear()
        Dim receiverName = CStr(hardwareReceiverChoice.SelectedItem)
        Dim heading = New Label With {.Text = receiverName & " settings", .AutoSize = True, .Font = New Font(Font, FontStyle.Bold), .Margin = New Padding(0, 4, 0, 12)}
        receiverSettingsHost.Controls.Add(heading)

        Select Case receiverName
            Case "RX888 MkII"
                AddReceiverSetting("Service IP", rx888IpText)
                AddReceiverSetting("Service port", rx888PortControl)
                AddReceiverSetting("Program path", BuildFilePicker(rx888PathText, "Applications (*.exe)|*.exe|All files (*.*)|*.*"))
                AddReceiverFacts("TCP spectrum service", "4,095 (12 bit)", "From preamble", "From preamble", "64 MS/s source")
            ' The four serial receiver types share one layout and differ only in the baud rate,
            ' ADC and channel-count facts shown.
            Case "FSX - 10 bit" : AddSerialReceiverSettings("57,600", "1,024 (10 bit)", "1", "Configurable")
            Case "FSX-12 bit" : AddSerialReceiverSettings("57,600", "4,095 (12 bit)", "1", "Configurable")
            Case "FSX-12 Bit (switching)" : AddSerialReceiverSettings("57,600", "4,095 (12 bit)", "2 (switching)", "Configurable")
            Case "DPS receiver" : AddSerialReceiverSettings("115,200", "4,095 (12 bit)", "2", "Configurable")
            Case "SDR-14" : AddReceiverFacts("USB", "16,383 (14 bit)", "1", "Configurable", "Legacy SDR-14 controls")
            Case "Network Stream"
                AddNetworkReceiverSettings(networkStreamIpText, networkStreamPortControl, "TCP stream", "From preamble", "From stream",
                    BuildFilePicker(networkStreamPathText, "Applications (*.exe)|*.exe|All files (*.*)|*.*"))
            Case "RTL Bridge"
                AddNetworkReceiverSettings(radioBridgeIpText, radioBridgePortControl, "TCP radio bridge", "4,095 (12 bit)", "From bridge",
                    BuildFilePicker(radioBridgePathText, "Applications (*.exe)|*.exe|All files (*.*)|*.*"))
            Case "RTL Wide Spectrum"
                AddNetworkReceiverSettings(rtlWideIpText, rtlWidePortControl, "TCP wide-spectrum service", "4,095 (12 bit)", "From service",
                    BuildFilePicker(rtlWidePathText, "Applications (*.exe)|*.exe|All files (*.*)|*.*"))
                ' Opens the form that edits the hidden rtlWide values through working.
                Dim configureButton = New Button With {.Text = "Configure RTLW…", .AutoSize = True, .Margin = New Padding(0, 4, 0, 10)}
                AddHandler configureButton.Click, AddressOf ShowRtlWideConfiguration
                receiverSettingsHost.Controls.Add(configureButton)
                receiverSettingsHost.Controls.Add(ReceiverNotice("RTLW opens the dongle directly through librtlsdr. Its frequency, bandwidth, gain, channel, and processing controls are kept in the floating configuration window."))
            Case "SDRPlay"
                AddNetworkReceiverSettings(sdrPlayIpText, sdrPlayPortControl, "SDRPlay2RSS TCP service", "4,095 (12 bit)", "From service",
                    BuildFilePicker(sdrPlayPathText, "Applications (*.exe)|*.exe|All files (*.*)|*.*"))
                ' A wider picker than the default, placed in an 800-pixel row, so that the longer
                ' configuration path fits.
                Dim configPicker = BuildFilePicker(sdrPlayConfigText, "SDRPlay configuration files (*.config)|*.config|All files (*.*)|*.*", 650)
                AddReceiverSetting("Configuration file", configPicker, 800)
        End Select
    End Sub

    ''' <summary>
    ''' Pushes the current rtlWide control values into working first, so the form opens with them.
    ''' On OK, the form writes back into working and the hidden controls are reloaded, so the next
    ''' ApplyChanges saves the accepted values rather than older control state. Any other result
    ''' leaves working and the controls as they were after the push.
    ''' </summary>
    Private Sub ShowRtlWideConfiguration(sender As Object, e As EventArgs)
        ' The structured wide-spectrum settings remain owned by the options
        ' dialog until OK, Apply, or Cancel is selected.
        SaveRtlWideControlsToOptions(working)

        Using rtlWideForm As New RtlWideConfigurationForm(working)
            If rtlWideForm.ShowDialog(Me) <> DialogResult.OK Then Return
            rtlWideForm.ApplyTo(working)
            LoadRtlWideControlsFromOptions(working)
        End Using
    End Sub

    ''' <summary>
    ''' Loads the hidden rtlWide controls from an options object. When a saved value is not in a
    ''' list, it picks a default: tuner index 1, the last gain, output index 1, and the first
    ''' channel count.
    ''' </summary>
    Private Sub LoadRtlWideControlsFromOptions(options As SpectrographOptions)
        rtlWideTunerChoice.SelectedItem = options.RtlWideTuner
        If rtlWideTunerChoice.SelectedIndex < 0 Then rtlWideTunerChoice.SelectedIndex = 1
        ' Refills the gain list for the tuner just chosen before the saved gain is matched against
        ' it.
        PopulateRtlWideGains()
        ' The gain is formatted the way the list items are written, so 29 becomes "29.0" and
        ' matches that item.
        rtlWideGainChoice.SelectedItem = options.RtlWideGainDb.ToString("0.0", CultureInfo.InvariantCulture)
        If rtlWideGainChoice.SelectedIndex < 0 Then rtlWideGainChoice.SelectedIndex = rtlWideGainChoice.Items.Count - 1

        rtlWideLowerFrequencyControl.Value = Math.Max(rtlWideLowerFrequencyControl.Minimum, Math.Min(rtlWideLowerFrequencyControl.Maximum, options.RtlWideLowerFrequencyMHz))
        ' The bandwidth mode is an index into the three bandwidth items, clamped to 0 to 2.
        rtlWideBandwidthChoice.SelectedIndex = Math.Max(0, Math.Min(2, options.RtlWideBandwidthMode))
        rtlWideSpikeRemovalCheck.Checked = options.RtlWideSpikeRemoval
        rtlWideOutputChoice.SelectedItem = options.RtlWideOutputMode
        If rtlWideOutputChoice.SelectedIndex < 0 Then rtlWideOutputChoice.SelectedIndex = 1
        rtlWideChannelsChoice.SelectedItem = options.RtlWideChannelCount.ToString(CultureInfo.InvariantCulture)
        If rtlWideChannelsChoice.SelectedIndex < 0 Then rtlWideChannelsChoice.SelectedIndex = 0
        rtlWidePostFftGainControl.Value = Math.Max(rtlWidePostFftGainControl.Minimum, Math.Min(rtlWidePostFftGainControl.Maximum, options.RtlWidePostFftGain))
    End Sub

    ''' <summary>
    ''' Reverses LoadRtlWideControlsFromOptions. The gain item's text is parsed with the invariant
    ''' culture, so "29.0" gives 29. The channel item "480" gives 480, and the bandwidth is stored
    ''' as its item index.
    ''' </summary>
    Private Sub SaveRtlWideControlsToOptions(options As SpectrographOptions)
        options.RtlWideTuner = CStr(rtlWideTunerChoice.SelectedItem)
        Dim gainText = CStr(rtlWideGainChoice.SelectedItem)
        Decimal.TryParse(gainText, NumberStyles.Float, CultureInfo.InvariantCulture, options.RtlWideGainDb)
        options.RtlWideLowerFrequencyMHz = rtlWideLowerFrequencyControl.Value
        options.RtlWideBandwidthMode = rtlWideBandwidthChoice.SelectedIndex
        options.RtlWideSpikeRemoval = rtlWideSpikeRemovalCheck.Checked
        options.RtlWideOutputMode = CStr(rtlWideOutputChoice.SelectedItem)
        Dim channelText = CStr(rtlWideChannelsChoice.SelectedItem)
        Integer.TryParse(channelText, options.RtlWideChannelCount)
        options.RtlWidePostFftGain = rtlWidePostFftGainControl.Value
    End Sub

    ''' <summary>
    ''' Adds the COM port row, the fixed serial facts, and the icomComPortControl rows. When
    ''' frequency is "Configurable", the four fsx frequency, channel and sweep-delay controls are
    ''' shown; any other text is shown read-only as the range.
    ''' </summary>
    Private Sub AddSerialReceiverSettings(baud As String, adc As String, receivers As String, frequency As String)
        AddReceiverSetting("Spectrograph COM port", serialComPortControl)
        AddReceiverSetting("Baud rate", ReadOnlyValue(baud)) : AddReceiverSetting("Serial framing", ReadOnlyValue("N, 8 data bits, 1 stop bit"))
        AddReceiverSetting("ADC maximum", ReadOnlyValue(adc)) : AddReceiverSetting("Receiver channels", ReadOnlyValue(receivers))
        If frequency.Equals("Configurable", StringComparison.OrdinalIgnoreCase) Then
            AddReceiverSetting("Lower frequency (MHz)", fsxLowerFrequencyControl)
            AddReceiverSetting("Upper frequency (MHz)", fsxUpperFrequencyControl)
            AddReceiverSetting("Number of channels", fsxChannelCountControl)
            AddReceiverSetting("Sweep delay (device units)", fsxSweepDelayControl)
        Else
            AddReceiverSetting("Frequency range", ReadOnlyValue(frequency))
        End If
        AddReceiverSetting("ICOM tuning COM port", icomComPortControl)
        AddReceiverSetting("ICOM tuning baud", ReadOnlyValue("9,600 (N,8,1)"))
    End Sub

    ''' <summary>
    ''' Adds the address and port fields, an optional program picker, and then the fact rows. The
    ''' receiver-channel fact is always "From preamble" and the protocol detail is fixed.
    ''' </summary>
    Private Sub AddNetworkReceiverSettings(ipControl As TextBox, portControl As NumericUpDown, transport As String, adc As String,
                                           frequency As String, Optional programPicker As Control = Nothing)
        AddReceiverSetting("IP address", ipControl) : AddReceiverSetting("TCP port", portControl)
        If programPicker IsNot Nothing Then AddReceiverSetting("Program path (optional)", programPicker)
        AddReceiverFacts(transport, adc, "From preamble", frequency, "FE FE sweep marker")
    End Sub

    ''' <summary>
    ''' Shows five fixed facts as read-only text boxes in the settings host.
    ''' </summary>
    Private Sub AddReceiverFacts(transport As String, adc As String, receivers As String, frequency As String, detail As String)
        AddReceiverSetting("Transport", ReadOnlyValue(transport)) : AddReceiverSetting("ADC maximum", ReadOnlyValue(adc))
        AddReceiverSetting("Receiver channels", ReadOnlyValue(receivers)) : AddReceiverSetting("Frequency range", ReadOnlyValue(frequency))
        AddReceiverSetting("Protocol/detail", ReadOnlyValue(detail))
    End Sub

    ''' <summary>
    ''' Grey, read-only and skipped by Tab, so a fact can be selected and copied but not edited or
    ''' tabbed into.
    ''' </summary>
    Private Function ReadOnlyValue(text As String) As TextBox
        Dim box = New TextBox With {.Text = text} : box.ReadOnly = True : box.BackColor = Color.FromArgb(245, 245, 245) : box.TabStop = False : Return box
    End Function

    ''' <summary>
    ''' Wraps a text box and a Browse button in a two-column row at least preferredWidth pixels
    ''' wide; the text box fills the rest. The button's handler captures this text box and filter,
    ''' opens the file dialog at the current path, and writes back only on OK. The returned
    ''' TableLayoutPanel is also how AddReceiverSetting recognises a file picker.
    ''' </summary>
    Private Function BuildFilePicker(textBox As TextBox, filter As String, Optional preferredWidth As Integer = 545) As Control
        Dim row = New TableLayoutPanel With {.AutoSize = False, .ColumnCount = 2, .Width = preferredWidth, .Height = 30, .MinimumSize = New Size(preferredWidth, 30), .Dock = DockStyle.Fill}
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F)) : row.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        textBox.Dock = DockStyle.Fill
        ' The text box is at least 100 pixels narrower than the row but never under 300: the
        ' default 545 gives 445, and 650 gives 550.
        textBox.MinimumSize = New Size(Math.Max(300, preferredWidth - 100), 0)
        Dim browse = New Button With {.Text = "Browse…", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
        row.Controls.Add(textBox, 0, 0) : row.Controls.Add(browse, 1, 0)
        AddHandler browse.Click,
            Sub()
                Using dialog = New OpenFileDialog With {.Title = "Select receiver configuration file", .Filter = filter, .FileName = textBox.Text}
                    If dialog.ShowDialog(Me) = DialogResult.OK Then textBox.Text = dialog.FileName
                End Using
            End Sub
        Return row
    End Function

    ''' <summary>
    ''' Wraps a labelled control in its own two-column row in the settings host. File pickers get a
    ''' 680-pixel row with a 150-pixel label column; other controls get a 520-pixel row, a 170-pixel
    ''' label column and a 300-pixel control. A preferredRowWidth above zero overrides the row
    ''' width.
    ''' </summary>
    Private Sub AddReceiverSetting(labelText As String, control As Control, Optional preferredRowWidth As Integer = 0)
        Dim fileChooser = TypeOf control Is TableLayoutPanel
        Dim rowWidth = If(preferredRowWidth > 0, preferredRowWidth, If(fileChooser, 680, 520))
        Dim row = New TableLayoutPanel With {.AutoSize = True, .Width = rowWidth, .ColumnCount = 2, .Margin = New Padding(0, 0, 0, 10)}
        row.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, If(fileChooser, 150, 170))) : row.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        row.Controls.Add(New Label With {.Text = labelText, .AutoSize = True, .Margin = New Padding(0, 7, 10, 0)}, 0, 0)
        ' For a file picker in an 800-pixel row this gives 800 − 150 = 650 pixels; in the default
        ' 680-pixel row, 530.
        control.Width = If(fileChooser, Math.Max(530, row.Width - 150), 300)
        row.Controls.Add(control, 1, 0) : receiverSettingsHost.Controls.Add(row)
    End Sub

    Private Function ReceiverNotice(text As String) As Label
        Return New Label With {.Text = text, .AutoSize = True, .MaximumSize = New Size(520, 0), .ForeColor = Color.DimGray, .Margin = New Padding(0, 4, 0, 10)}
    End Function

    ''' <summary>
    ''' Sets a whole-number range and a common 130-pixel width; DecimalPlaces stays at its default
    ''' of zero.
    ''' </summary>
    Private Shared Sub ConfigurePortControl(control As NumericUpDown, minimum As Integer, maximum As Integer)
        control.Minimum = minimum : control.Maximum = maximum : control.Width = 130
    End Sub

    ''' <summary>
    ''' Lists the serial ports the system reports together with files named COM* in the current
    ''' directory. They are sorted by port number and then by name. Any exception while listing
    ''' gives an empty list. An empty list puts a single placeholder item in a disabled box, which
    ''' SelectCalibrationPort and SelectedCalibrationPortNumber both check for.
    ''' </summary>
    Private Sub PopulateCalibrationPorts()
        calibrationComPortControl.DropDownStyle = ComboBoxStyle.DropDownList
        calibrationComPortControl.Width = 180
        calibrationComPortControl.Items.Clear()

        Dim portNames As String()
        ' Mono opens "COM<n>" in the working folder, so links named so there are listed too.
        Try
            ' Sorting by number gives COM1, COM2, COM10 instead of the text order COM1, COM10,
            ' COM2; names without a number sort last, by name.
            portNames = SerialPort.GetPortNames().Concat(Directory.GetFiles(Environment.CurrentDirectory, "COM*").Select(AddressOf Path.GetFileName)).OrderBy(Function(name) PortSortNumber(name)).ThenBy(Function(name) name, StringComparer.OrdinalIgnoreCase).ToArray()
        Catch
            portNames = Array.Empty(Of String)()
        End Try

        If portNames.Length = 0 Then
            calibrationComPortControl.Items.Add("(No COM ports available)")
            calibrationComPortControl.SelectedIndex = 0
            calibrationComPortControl.Enabled = False
            Return
        End If

        calibrationComPortControl.Enabled = True
        calibrationComPortControl.Items.AddRange(portNames)
    End Sub

    ''' <summary>
    ''' Matches the saved number as "COM&lt;n&gt;" exactly; a saved 0 or a port no longer listed
    ''' selects the first item. It does nothing when the box is disabled, leaving the placeholder
    ''' selected.
    ''' </summary>
    Private Sub SelectCalibrationPort(savedPortNumber As Integer)
        If Not calibrationComPortControl.Enabled OrElse calibrationComPortControl.Items.Count = 0 Then Return

        Dim targetPort = "COM" & savedPortNumber.ToString(CultureInfo.InvariantCulture)
        Dim existingIndex = calibrationComPortControl.FindStringExact(targetPort)
        calibrationComPortControl.SelectedIndex = If(existingIndex >= 0, existingIndex, 0)
    End Sub

    ''' <summary>
    ''' Converts the selected name back to its number; returns 0 when the box is disabled or nothing
    ''' is selected.
    ''' </summary>
    Private Function SelectedCalibrationPortNumber() As Integer
        If Not calibrationComPortControl.Enabled OrElse calibrationComPortControl.SelectedItem Is Nothing Then Return 0
        Return PortSortNumber(CStr(calibrationComPortControl.SelectedItem))
    End Function

    ''' <summary>
    ''' Reads the digits after a case-insensitive COM prefix, so "COM12" and "com12" both give 12.
    ''' Nothing, another prefix, or a non-numeric rest such as "COMx" gives Integer.MaxValue, which
    ''' sorts after every numbered port.
    ''' </summary>
    Private Shared Function PortSortNumber(portName As String) As Integer
        If portName Is Nothing OrElse Not portName.StartsWith("COM", StringComparison.OrdinalIgnoreCase) Then Return Integer.MaxValue
        Dim number As Integer = 0
        Return If(Integer.TryParse(portName.Substring(3), number), number, Integer.MaxValue)
    End Function

    ''' <summary>
    ''' Sets range and precision; any decimal places give a 0.1 step, and none give a step of 1.
    ''' </summary>
    Private Shared Sub ConfigureDecimalControl(control As NumericUpDown, minimum As Decimal, maximum As Decimal, decimalPlaces As Integer)
        control.Minimum = minimum : control.Maximum = maximum : control.DecimalPlaces = decimalPlaces
        control.Increment = If(decimalPlaces > 0, 0.1D, 1D) : control.Width = 130
    End Sub

    ''' <summary>
    ''' Loading falls back to "Mixed" when a saved polarization is not one of these four.
    ''' </summary>
    Private Shared Sub ConfigurePolarizationChoice(choice As ComboBox)
        choice.DropDownStyle = ComboBoxStyle.DropDownList
        choice.Items.AddRange(New Object() {"Right Circular", "Left Circular", "Linear", "Mixed"})
        choice.Width = 180
    End Sub

    ''' <summary>
    ''' Inserts the token stored in the link's Tag into the last banner box entered, replacing any
    ''' selection or inserting at the caret. It then returns focus to that box so typing can
    ''' continue.
    ''' </summary>
    Private Sub BannerTokenClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Dim token = TryCast(sender, LinkLabel)
        If token Is Nothing Then Return
        Dim target = If(activeBannerTextBox, bannerText1)
        Dim text = Convert.ToString(token.Tag, CultureInfo.InvariantCulture)
        target.SelectedText = text
        target.Focus()
    End Sub

    Private Shared Function DefaultIp(value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), "127.0.0.1", value.Trim())
    End Function

    ''' <summary>
    ''' The channel or frequency selector matters only when averaging is off, so both its controls
    ''' are disabled while the average box is checked.
    ''' </summary>
    Private Sub SkyPipeAverageChanged(sender As Object, e As EventArgs)
        Dim specificChannelEnabled = Not skyPipeAverageCheck.Checked
        skyPipeSelectionType.Enabled = specificChannelEnabled
        skyPipeSelectedValueControl.Enabled = specificChannelEnabled
    End Sub

    ''' <summary>
    ''' Sets up the hidden rtlWide controls: fixed lists, a 0 to 2000 MHz lower frequency in 0.1
    ''' steps, and a post-FFT gain up to 1,000,000 with two decimals. It also attaches a handler so
    ''' each tuner change reloads the gain list.
    ''' </summary>
    Private Sub ConfigureRtlWideControls()
        For Each choice In New ComboBox() {rtlWideTunerChoice, rtlWideGainChoice, rtlWideBandwidthChoice, rtlWideOutputChoice, rtlWideChannelsChoice}
            choice.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        rtlWideTunerChoice.Items.AddRange(New Object() {"E4000", "R820T"})
        rtlWideBandwidthChoice.Items.AddRange(New Object() {"Narrow — 7.68 MHz", "Medium — 15.36 MHz", "Wide — 30.72 MHz"})
        rtlWideOutputChoice.Items.AddRange(New Object() {"Power", "Voltage"})
        rtlWideChannelsChoice.Items.AddRange(New Object() {"240", "480"})
        rtlWideLowerFrequencyControl.Minimum = 0D : rtlWideLowerFrequencyControl.Maximum = 2000D
        rtlWideLowerFrequencyControl.DecimalPlaces = 3 : rtlWideLowerFrequencyControl.Increment = 0.1D
        rtlWidePostFftGainControl.Minimum = 0D : rtlWidePostFftGainControl.Maximum = 1000000D
        rtlWidePostFftGainControl.DecimalPlaces = 2
        AddHandler rtlWideTunerChoice.SelectedIndexChanged, Sub() PopulateRtlWideGains()
    End Sub

    ''' <summary>
    ''' Replaces the gain list with the one for the selected tuner: index 0 gets the first list, any
    ''' other index the second. The previous gain is kept if the new list has the same text;
    ''' otherwise the last entry is chosen. With "29.0" selected, switching to the second list finds
    ''' no "29.0" and selects "49.6".
    ''' </summary>
    Private Sub PopulateRtlWideGains()
        ' Read before Clear, which would drop the selection.
        Dim previous = If(rtlWideGainChoice.SelectedItem, "")?.ToString()
        rtlWideGainChoice.Items.Clear()
        Dim items = If(rtlWideTunerChoice.SelectedIndex = 0,
            New String() {"-1.0", "1.5", "4.0", "6.5", "9.0", "11.5", "14.0", "16.5", "19.0", "21.5", "24.0", "29.0", "34.0", "42.0"},
            New String() {"0.0", "0.9", "1.4", "2.7", "3.7", "7.7", "8.7", "12.5", "14.4", "15.7", "16.6", "19.7", "20.7", "22.9", "25.4", "28.0", "29.7", "32.8", "33.8", "36.4", "37.2", "38.6", "40.2", "42.1", "43.4", "43.9", "44.5", "48.0", "49.6"})
        rtlWideGainChoice.Items.AddRange(items)
        rtlWideGainChoice.SelectedItem = previous
        If rtlWideGainChoice.SelectedIndex < 0 AndAlso rtlWideGainChoice.Items.Count > 0 Then rtlWideGainChoice.SelectedIndex = rtlWideGainChoice.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Clamps to the TCP port range, so 0 becomes 1 and 70000 becomes 65535. Returns Decimal so the
    ''' result can be assigned straight to NumericUpDown.Value.
    ''' </summary>
    Private Shared Function ValidPort(value As Integer) As Decimal
        Return Math.Max(1, Math.Min(65535, value))
    End Function

    Private Shared Sub ConfigureDatePicker(picker As DateTimePicker, format As DateTimePickerFormat)
        picker.Format = format
        picker.Width = 180
    End Sub

    ''' <summary>
    ''' Shows only a 24-hour time with an up-down spinner; ApplyChanges takes only the time of day
    ''' from this picker.
    ''' </summary>
    Private Shared Sub ConfigureTimePicker(picker As DateTimePicker)
        picker.Format = DateTimePickerFormat.Custom
        picker.CustomFormat = "HH:mm:ss"
        picker.ShowUpDown = True
        picker.Width = 180
    End Sub

    ''' <summary>
    ''' DateTimePicker rejects values outside its supported range, so such a value, including
    ''' Date.MinValue, shows today instead.
    ''' </summary>
    Private Shared Function SafePickerDate(value As Date) As Date
        If value < DateTimePicker.MinimumDateTime OrElse value > DateTimePicker.MaximumDateTime Then Return Date.Today
        Return value
    End Function

    ''' <summary>
    ''' In daily mode only the times apply, so the start and end date pickers and their labels are
    ''' hidden; unticking shows them again.
    ''' </summary>
    Private Sub ScheduleDailyChanged(sender As Object, e As EventArgs)
        Dim runsOnce = Not scheduleDailyCheck.Checked
        scheduleStartDate.Visible = runsOnce
        scheduleEndDate.Visible = runsOnce
        If scheduleStartDateLabel IsNot Nothing Then scheduleStartDateLabel.Visible = runsOnce
        If scheduleEndDateLabel IsNot Nothing Then scheduleEndDateLabel.Visible = runsOnce
    End Sub

    ''' <summary>
    ''' Choosing a file also ticks useCorrectionCheck, so the new file is used without a second
    ''' step.
    ''' </summary>
    Private Sub BrowseCorrectionFile(sender As Object, e As EventArgs)
        Using dialog = New OpenFileDialog With {.Title = "Load Spectrograph Correction File", .Filter = "Correction files (*.csv)|*.csv|All files (*.*)|*.*", .FileName = correctionFileText.Text}
            If dialog.ShowDialog(Me) = DialogResult.OK Then correctionFileText.Text = dialog.FileName : useCorrectionCheck.Checked = True
        End Using
    End Sub

    ''' <summary>
    ''' Validates first and copies nothing if validation fails, so a rejected entry never leaves
    ''' working half-updated. Then every control is written into working, text trimmed where noted,
    ''' and OptionsApplied receives a copy. Returns False only for the temperature and fsx range
    ''' checks.
    ''' </summary>
    Private Function ApplyChanges() As Boolean
        If Not CommitCalibrationTemperatureText() Then Return False
        Dim receiverSelection = Convert.ToString(hardwareReceiverChoice.SelectedItem, CultureInfo.InvariantCulture)
        ' The range check applies only when the selected receiver's name starts with FSX or is
        ' "DPS receiver", which are the layouts that show the fsx frequency controls.
        If receiverSelection.StartsWith("FSX", StringComparison.OrdinalIgnoreCase) OrElse receiverSelection = "DPS receiver" Then
            If fsxUpperFrequencyControl.Value <= fsxLowerFrequencyControl.Value Then
                MessageBox.Show(Me, "The FSX upper frequency must be greater than its lower frequency.", "FSX Frequency Range", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return False
            End If
        End If

        working.ObservatoryName = observatoryText.Text.Trim() : working.Observer = observerText.Text.Trim() : working.EmailAddress = emailAddressText.Text.Trim() : working.Location = locationText.Text.Trim()
        working.Latitude = latitudeText.Text.Trim() : working.Longitude = longitudeText.Text.Trim() : working.TimeZone = timeZoneText.Text.Trim() : working.Antenna = antennaText.Text.Trim()
        working.SessionLogUseUtc = sessionLogUtcCheck.Checked : working.DisplayMilliseconds = displayMillisecondsCheck.Checked : working.UseSntpClock = useSntpClockCheck.Checked : working.SntpTimeServer = sntpTimeServerChoice.Text.Trim() : working.ResetSystemClockBeforeObservation = resetSystemClockCheck.Checked
        ' Non-empty server entries are passed to SntpTimeServerList.Remember, including ones typed
        ' rather than picked.
        If working.SntpTimeServer.Length > 0 Then SntpTimeServerList.Remember(working.SntpTimeServer)
        working.AntennaElevation = antennaElevationControl.Value : working.AntennaAzimuth = antennaAzimuthControl.Value : working.Polarization1 = CStr(polarization1Choice.SelectedItem) : working.Polarization2 = CStr(polarization2Choice.SelectedItem)
        working.DataDirectory = dataDirectoryText.Text.Trim() : working.ImageFormat = CStr(imageFormatChoice.SelectedItem) : working.AppendObservatoryName = appendObservatoryCheck.Checked : working.SaveClientSessions = saveClientSessionsCheck.Checked
        working.UseCorrection = useCorrectionCheck.Checked : working.CorrectionFilePath = correctionFileText.Text.Trim()
        ' Takes the number before the space, so "500 ms" gives 500.
        Dim intervalText = CStr(updateIntervalChoice.SelectedItem).Split(" "c)(0) : Integer.TryParse(intervalText, working.UpdateInterval) : working.ProgramPriority = CStr(priorityChoice.SelectedItem)
        working.RebuildFullViewOnResize = rebuildOnResizeCheck.Checked
        working.ShowNormalizeControls = showNormalizeControlsCheck.Checked
        working.NormalizeSweepCount = Convert.ToInt32(normalizeSweepCountControl.Value)
        working.ColorFilePath = colorFileText.Text.Trim() : working.BannerText1 = bannerText1.Text : working.BannerText2 = bannerText2.Text
        working.ClientHost = clientHostText.Text.Trim() : working.ClientPort = Convert.ToInt32(clientPortControl.Value) : working.ServerPublicAddress = serverPublicAddressText.Text.Trim() : working.ServerPort = Convert.ToInt32(serverPortControl.Value) : working.MaximumServerClients = Convert.ToInt32(maximumServerClientsControl.Value) : working.MakeServerPublic = makeServerPublicCheck.Checked
        working.SkyPipeEnabled = skyPipeEnabledCheck.Checked : working.SkyPipeHost = DefaultIp(skyPipeHostText.Text) : working.SkyPipePort = Convert.ToInt32(skyPipePortControl.Value) : working.SkyPipeAverageSpectrum = skyPipeAverageCheck.Checked : working.SkyPipeSelectionIsFrequency = (skyPipeSelectionType.SelectedIndex = 1) : working.SkyPipeSelectedValue = skyPipeSelectedValueControl.Value
        working.JisEnabled = jisEnabledCheck.Checked : working.JisHost = DefaultIp(jisHostText.Text) : working.JisPort = Convert.ToInt32(jisPortControl.Value) : working.JisProgramPath = jisProgramPathText.Text.Trim() : working.JisShowInBanner = jisShowBannerCheck.Checked : working.JisAnnotateAutomatically = jisAnnotateCheck.Checked : working.JisFields = String.Join(" ", jisFieldChecks.Where(Function(pair) pair.Value.Checked).Select(Function(pair) pair.Key))
        working.ReceiverName = CStr(hardwareReceiverChoice.SelectedItem) : working.SerialComPort = Convert.ToInt32(serialComPortControl.Value) : working.FsxLowerFrequencyMHz = fsxLowerFrequencyControl.Value : working.FsxUpperFrequencyMHz = fsxUpperFrequencyControl.Value : working.FsxChannelCount = Convert.ToInt32(fsxChannelCountControl.Value) : working.FsxSweepDelay = Convert.ToInt32(fsxSweepDelayControl.Value) : working.IcomComPort = Convert.ToInt32(icomComPortControl.Value)
        working.Rx888ServiceIp = DefaultIp(rx888IpText.Text) : working.Rx888ServicePort = Convert.ToInt32(rx888PortControl.Value) : working.Rx888ServicePath = rx888PathText.Text.Trim()
        working.RadioBridgeIp = DefaultIp(radioBridgeIpText.Text) : working.RadioBridgePort = Convert.ToInt32(radioBridgePortControl.Value) : working.RadioBridgePath = radioBridgePathText.Text.Trim()
        working.NetworkStreamIp = DefaultIp(networkStreamIpText.Text) : working.NetworkStreamPort = Convert.ToInt32(networkStreamPortControl.Value) : working.NetworkStreamPath = networkStreamPathText.Text.Trim()
        working.RtlWideSpectrumIp = DefaultIp(rtlWideIpText.Text) : working.RtlWideSpectrumPort = Convert.ToInt32(rtlWidePortControl.Value) : working.RtlWideSpectrumPath = rtlWidePathText.Text.Trim()
        SaveRtlWideControlsToOptions(working)
        working.SdrPlayIp = DefaultIp(sdrPlayIpText.Text) : working.SdrPlayPort = Convert.ToInt32(sdrPlayPortControl.Value) : working.SdrPlayServicePath = sdrPlayPathText.Text.Trim() : working.SdrPlayConfigFile = sdrPlayConfigText.Text.Trim()
        ' A start date picker showing some day and a time picker showing 06:30:00 give that day at
        ' 06:30. In daily mode the hidden date pickers still contribute their dates.
        working.ScheduleEnabled = scheduleEnabledCheck.Checked : working.ScheduleRunDaily = scheduleDailyCheck.Checked : working.ScheduleUseLocalTime = scheduleUseLocalTimeCheck.Checked : working.ScheduleStart = scheduleStartDate.Value.Date.Add(scheduleStartTime.Value.TimeOfDay) : working.ScheduleEnd = scheduleEndDate.Value.Date.Add(scheduleEndTime.Value.TimeOfDay)
        ' The temperature comes from parsedCalibrationTemperatureK, which
        ' CommitCalibrationTemperatureText updated at the start of this method.
        working.CalibrationComPort = SelectedCalibrationPortNumber() : working.CalibrationRunAfterObservationStart = calibrationRunDelayedCheck.Checked : working.CalibrationRelayIsLatching = calibrationRelayLatchingCheck.Checked : working.CalibrationDelayMinutes = calibrationDelayMinutesControl.Value : working.CalibrationUnattenuatedTemperatureK = parsedCalibrationTemperatureK : working.CalibrationStepDurationSeconds = Convert.ToInt32(calibrationStepDurationControl.Value) : working.CalibrationLossDb = calibrationLossControl.Value : working.CalibrationMinimumAttenuationDb = calibrationMinimumAttenuationControl.Value : working.DefaultCalibrationFile = defaultCalibrationFileText.Text.Trim()
        ' A copy is raised, so listeners cannot alter the working options the dialog keeps
        ' editing.
        RaiseEvent OptionsApplied(working.Copy())
        Return True
    End Function

    ''' <summary>
    ''' Parses the temperature entry with an optional K, KK or MK suffix in any case, which
    ''' multiplies by 1, 1,000 or 1,000,000. On success it stores the kelvin value and rewrites the
    ''' text in the form FormatTemperatureEntry gives. On a parse or range failure it warns, focuses
    ''' the box and returns False.
    ''' </summary>
    Private Function CommitCalibrationTemperatureText() As Boolean
        Dim text = calibrationTemperatureControl.Text.Trim()
        ' An empty entry is accepted and keeps the last valid value.
        If text.Length = 0 Then Return True

        Dim unitMultiplier As Decimal = 1D
        Dim normalized = text.ToUpperInvariant()
        ' MK and KK are tested before the bare K, because both also end in K.
        If normalized.EndsWith("MK", StringComparison.Ordinal) Then
            unitMultiplier = 1000000D : text = text.Substring(0, text.Length - 2).Trim()
        ElseIf normalized.EndsWith("KK", StringComparison.Ordinal) Then
            unitMultiplier = 1000D : text = text.Substring(0, text.Length - 2).Trim()
        ElseIf normalized.EndsWith("K", StringComparison.Ordinal) Then
            text = text.Substring(0, text.Length - 1).Trim()
        End If

        Dim enteredValue As Decimal
        ' The current culture is tried before the invariant culture, so local decimal separators
        ' work and the invariant form is the fallback. The first try takes no group separators,
        ' so a period is read as a decimal point before it can be a local group separator;
        ' NumberStyles.Number accepts them, so "1,000,000" is one million where the comma is the
        ' invariant group separator, and "1.000.000" where the period is the local one.
        If Not Decimal.TryParse(text, NumberStyles.Number And Not NumberStyles.AllowThousands, CultureInfo.CurrentCulture, enteredValue) AndAlso
           Not Decimal.TryParse(text, NumberStyles.Number, CultureInfo.InvariantCulture, enteredValue) AndAlso
           Not Decimal.TryParse(text, NumberStyles.Number, CultureInfo.CurrentCulture, enteredValue) Then
            MessageBox.Show(Me, "Enter the maximum temperature as kelvin, or use a suffix such as 250 MK.", "Calibration Temperature", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            calibrationTemperatureControl.Focus()
            Return False
        End If

        ' "250 MK" gives 250 × 1,000,000 = 250,000,000 K, which is within range. "500 KK" gives
        ' 500,000 K, below the 1,000,000 K minimum, so it is rejected.
        enteredValue *= unitMultiplier
        If enteredValue < MinimumCalibrationTemperatureK OrElse enteredValue > MaximumCalibrationTemperatureK Then
            MessageBox.Show(Me, String.Format("Maximum temperature must be between {0:N0} K and {1:N0} K.", MinimumCalibrationTemperatureK, MaximumCalibrationTemperatureK),
                            "Calibration Temperature", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            calibrationTemperatureControl.Focus()
            Return False
        End If

        parsedCalibrationTemperatureK = enteredValue
        ' Rewriting the text means the next commit reads the formatted form; for example,
        ' "2500000" is shown as "2500 KK".
        calibrationTemperatureControl.Text = FormatTemperatureEntry(enteredValue)
        Return True
    End Function

    ''' <summary>
    ''' Picks the largest suffix that divides the value exactly: 250,000,000 gives "250 MK",
    ''' 1,500,000 gives "1500 KK", and 1,234,567 gives "1234567 K". Output uses the invariant
    ''' culture, which the parser also tries.
    ''' </summary>
    Private Shared Function FormatTemperatureEntry(value As Decimal) As String
        If value Mod 1000000D = 0D Then Return (value / 1000000D).ToString("0.###", CultureInfo.InvariantCulture) & " MK"
        If value Mod 1000D = 0D Then Return (value / 1000D).ToString("0.###", CultureInfo.InvariantCulture) & " KK"
        Return value.ToString("0", CultureInfo.InvariantCulture) & " K"
    End Function

    ''' <summary>
    ''' Asks a web service for this machine's public address and puts it in the published address
    ''' field. The button is disabled while the request runs so it cannot be started twice, and
    ''' Finally restores it on success or failure. A 15-second timeout, a network error and a reply
    ''' that is not an IP address are all reported in the same warning.
    ''' </summary>
    Private Async Sub FindCurrentInternetAddress(sender As Object, e As EventArgs)
        findPublicIpButton.Enabled = False
        findPublicIpButton.Text = "Checking…"
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(15)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("CaldaTra-Spectrograph-DotNET/1.0")
                Dim response = (Await client.GetStringAsync("http://address-check.example/cgi-bin/ipcheck.cgi?")).Trim()
                Dim address As IPAddress = Nothing
                ' Only a reply that parses as an IP address is accepted; anything else becomes an
                ' exception so it reaches the shared Catch.
                If Not IPAddress.TryParse(response, address) Then
                    Throw New InvalidDataException("The CaldaTra IP service returned an unexpected response: " & response)
                End If
                ' Execution resumes on the form's thread after Await, so the text box can be set
                ' here; the address is written in the form IPAddress gives it, not as the raw
                ' reply.
                serverPublicAddressText.Text = address.ToString()
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, "Unable to determine the current Internet address." & vbCrLf & vbCrLf & ex.Message, "Internet Address", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            findPublicIpButton.Text = "Find current address"
            findPublicIpButton.Enabled = True
        End Try
    End Sub
End Class
