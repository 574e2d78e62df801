' Shows a dialog that collects CSV export settings for an SPS file and keeps a running size
' estimate. The constructor fills the drop-down lists and sets the numeric limits. It lays out a
' two-column table of headings and rows through AddHeading and AddRow, and wires every option
' control's change event to UpdateEstimate, which rebuilds the estimate label from the current
' choices, the source file and the visible crop. Pressing Export sets DialogResult to OK and
' closes the form. The caller then reads Options, which turns the current control state, including
' the display texts of the selected list items, into a CsvExportOptions.
Partial Public NotInheritable Class CsvExportForm

    Private ReadOnly sourceFile As SpsFile
    ''' <summary>
    ''' Holds the crop currently on screen. It may be Nothing, and then UpdateEstimate uses
    ''' whole-file counts even when the visible-portion option is chosen.
    ''' </summary>
    Private ReadOnly displayedCrop As SpsCropRegion

    Public Sub New(info As SpsFile, visibleRegion As SpsCropRegion)
        sourceFile = info
        displayedCrop = visibleRegion
        Text = "Export SPS to CSV"
        Font = New Font("Segoe UI", 9.5F)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(650, 540)

        timestampChoice.DropDownStyle = ComboBoxStyle.DropDownList
        ' These texts are matched literally by EstimatedTimestampLength and by the exporter's
        ' FormatTimestamp, so renaming one changes behaviour. Any text that matches neither falls
        ' through to the ISO format.
        timestampChoice.Items.AddRange(New Object() {"ISO 8601 UTC (milliseconds)", "UTC date and time", "VB/OLE date number", "Unix seconds"})
        timestampChoice.SelectedIndex = 0

        delimiterChoice.DropDownStyle = ComboBoxStyle.DropDownList
        ' The exporter's DelimiterCharacter maps these texts by exact match, and any other text
        ' becomes a comma.
        delimiterChoice.Items.AddRange(New Object() {"Comma", "Tab", "Semicolon", "Space"})
        delimiterChoice.SelectedIndex = 0

        receiverChoice.DropDownStyle = ComboBoxStyle.DropDownList
        receiverChoice.Items.Add("Receiver 1")
        ' With two or more receivers, "All receivers" is inserted at index 0, so it becomes the
        ' default selection. With one receiver the only choice is "Receiver 1".
        If info.ReceiverCount > 1 Then
            receiverChoice.Items.Insert(0, "All receivers")
            receiverChoice.Items.Add("Receiver 2")
        End If
        receiverChoice.SelectedIndex = 0

        ' Both UpdateEstimate and Options convert this value with Decimal.ToInt64, and this
        ' maximum lies well inside the Long range.
        sweepLimit.Maximum = 1000000000000D
        sweepLimit.Minimum = 1
        sweepLimit.Value = 1000000
        sweepLimit.ThousandsSeparator = True
        sweepLimit.Width = 170
        ' The size limit is in megabytes with one decimal place, and it is multiplied by 1024 ×
        ' 1024 to get the byte cap.
        sizeLimit.Maximum = 1000000
        sizeLimit.Minimum = 1
        sizeLimit.Value = 100
        sizeLimit.DecimalPlaces = 1
        sizeLimit.Width = 130

        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(18)}
        layout.AutoScroll = True
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 260.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))

        AddHeading(layout, "Data range")
        AddRow(layout, wholeFileChoice, New Label())
        AddRow(layout, visibleChoice, New Label())
        AddHeading(layout, "Time and columns")
        AddRow(layout, timestampCheck, timestampChoice)
        AddRow(layout, New Label() With {.Text = "Receiver data", .AutoSize = True}, receiverChoice)
        AddRow(layout, New Label() With {.Text = "Delimiter", .AutoSize = True}, delimiterChoice)
        AddRow(layout, headingsCheck, New Label())
        AddRow(layout, metadataCheck, New Label())
        AddHeading(layout, "Optional limits")
        AddRow(layout, sweepLimitCheck, sweepLimit)
        Dim fileLimitPanel As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}
        fileLimitPanel.Controls.Add(sizeLimit)
        fileLimitPanel.Controls.Add(New Label() With {.Text = "MB", .AutoSize = True, .Margin = New Padding(5, 7, 0, 0)})
        AddRow(layout, sizeLimitCheck, fileLimitPanel)
        AddRow(layout, New Label() With {.Text = "Estimated output", .AutoSize = True}, estimateLabel)
        Dim warning As New Label() With {.Text = "CSV can be much larger than the SPS source because every ADC value is written as text. Limits stop cleanly after the last complete sweep.", .AutoSize = True, .MaximumSize = New Size(560, 0), .ForeColor = Color.DimGray, .Margin = New Padding(0, 14, 0, 6)}
        ' The warning goes at the next free row index, after every row added so far, and spans
        ' both columns.
        layout.Controls.Add(warning, 0, layout.RowCount)
        layout.SetColumnSpan(warning, 2)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 55, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(9)}
        Dim exportButton As New Button() With {.Text = "Export…", .Width = 95, .Height = 32}
        Dim cancelChoiceButton As New Button() With {.Text = "Cancel", .Width = 95, .Height = 32, .DialogResult = DialogResult.Cancel}
        buttons.Controls.Add(exportButton)
        buttons.Controls.Add(cancelChoiceButton)
        Controls.Add(layout)
        Controls.Add(buttons)
        AcceptButton = exportButton
        CancelButton = cancelChoiceButton
        ' Export reaches AcceptChoices, which returns OK. Cancel closes through its own
        ' DialogResult, so the caller can tell the two apart.
        AddHandler exportButton.Click, AddressOf AcceptChoices
        AddHandler timestampCheck.CheckedChanged, Sub()
                                                      timestampChoice.Enabled = timestampCheck.Checked
                                                      UpdateEstimate()
                                                  End Sub
        AddHandler sweepLimitCheck.CheckedChanged, Sub()
                                                       sweepLimit.Enabled = sweepLimitCheck.Checked
                                                       UpdateEstimate()
                                                   End Sub
        AddHandler sizeLimitCheck.CheckedChanged, Sub()
                                                      sizeLimit.Enabled = sizeLimitCheck.Checked
                                                      UpdateEstimate()
                                                  End Sub
        AddHandler wholeFileChoice.CheckedChanged, Sub() UpdateEstimate()
        AddHandler visibleChoice.CheckedChanged, Sub() UpdateEstimate()
        AddHandler timestampChoice.SelectedIndexChanged, Sub() UpdateEstimate()
        AddHandler receiverChoice.SelectedIndexChanged, Sub() UpdateEstimate()
        AddHandler delimiterChoice.SelectedIndexChanged, Sub() UpdateEstimate()
        AddHandler headingsCheck.CheckedChanged, Sub() UpdateEstimate()
        AddHandler metadataCheck.CheckedChanged, Sub() UpdateEstimate()
        AddHandler sweepLimit.ValueChanged, Sub() UpdateEstimate()
        AddHandler sizeLimit.ValueChanged, Sub() UpdateEstimate()
        ' The limit boxes start disabled and are enabled only by the check box handlers above. The
        ' closing UpdateEstimate fills the label before any change event has fired.
        sweepLimit.Enabled = False
        sizeLimit.Enabled = False
        UpdateEstimate()
    End Sub

    ''' <summary>
    ''' Estimates the output as sweeps × bytes per line, plus optional heading and metadata
    ''' allowances, then applies the size cap. It returns early without a source file, which leaves
    ''' the label unchanged.
    ''' </summary>
    Private Sub UpdateEstimate()
        If sourceFile Is Nothing Then Exit Sub
        ' Cropped counts are used only when a crop exists and the visible option is selected.
        Dim exportsVisible = visibleChoice.Checked AndAlso displayedCrop IsNot Nothing
        Dim sweepCount = If(exportsVisible, displayedCrop.SweepCount, sourceFile.SweepCount)
        Dim channelCount = If(exportsVisible, displayedCrop.ChannelCount, sourceFile.Header.Channels)
        If sweepLimitCheck.Checked Then sweepCount = Math.Min(sweepCount, Decimal.ToInt64(sweepLimit.Value))
        ' Receivers are multiplied in only for the exact text "All receivers". Any single-receiver
        ' choice counts as one.
        Dim receiverCount = If(receiverChoice.SelectedItem IsNot Nothing AndAlso CStr(receiverChoice.SelectedItem).Equals("All receivers", StringComparison.Ordinal), sourceFile.ReceiverCount, 1)
        Dim values = CLng(Math.Max(0, channelCount)) * CLng(receiverCount)
        ' Each ADC value is given the number of decimal digits in AdcResolution. For example, 1024
        ' gives Log10(1025) ≈ 3.01, rounded up to 4 characters.
        Dim fieldWidth = Math.Max(1.0, Math.Ceiling(Math.Log10(Math.Max(1.0, CDbl(sourceFile.AdcResolution)) + 1.0)))
        Dim timestampLength = If(timestampCheck.Checked, EstimatedTimestampLength(), 0)
        Dim fieldsPerLine = values + If(timestampCheck.Checked, 1, 0)
        ' A line holds the values, the timestamp, one delimiter between fields and 2 bytes of line
        ' break. For example, 200 channels × 2 receivers = 400 values with an ISO timestamp gives
        ' 401 fields, and 400 × 4 + 24 + 400 + 2 = 2026 bytes per sweep.
        Dim bytesPerSweep = values * CLng(fieldWidth) + timestampLength + Math.Max(0L, fieldsPerLine - 1) + 2
        Dim estimated = Math.Max(0L, sweepCount) * bytesPerSweep
        ' The heading line assumes about 20 characters per column name, and the metadata block is
        ' a flat 350-byte allowance.
        If headingsCheck.Checked Then estimated += values * 20 + timestampLength + Math.Max(0L, fieldsPerLine - 1) + 2
        If metadataCheck.Checked Then estimated += 350
        Dim unlimited = estimated
        ' The MB cap becomes bytes and is applied as a minimum. The label notes the uncapped
        ' figure only when the cap actually lowers the estimate.
        If sizeLimitCheck.Checked Then estimated = Math.Min(estimated, Convert.ToInt64(sizeLimit.Value * 1024D * 1024D))
        estimateLabel.Text = $"About {FormatByteCount(estimated)} ({sweepCount:N0} sweeps, {channelCount:N0} channels)"
        If estimated < unlimited Then estimateLabel.Text &= $"; capped from {FormatByteCount(unlimited)}"
    End Sub

    ''' <summary>
    ''' Returns the character count of each timestamp format. The default of 24 matches the ISO text
    ''' yyyy-MM-ddTHH:mm:ss.fffZ, and 23 matches the slash form with a space.
    ''' </summary>
    Private Function EstimatedTimestampLength() As Integer
        Select Case CStr(timestampChoice.SelectedItem)
            Case "UTC date and time" : Return 23
            Case "VB/OLE date number" : Return 18
            Case "Unix seconds" : Return 14
            Case Else : Return 24
        End Select
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is under 1024 or the unit reaches TB. Plain bytes print as a
    ''' whole number with separators, and larger units print with up to two decimals, so 1,572,864
    ''' shows as 1.5 MB.
    ''' </summary>
    Private Shared Function FormatByteCount(value As Long) As String
        Dim size = CDbl(value)
        Dim units = {"bytes", "KB", "MB", "GB", "TB"}
        Dim unitIndex = 0
        Do While size >= 1024.0 AndAlso unitIndex < units.Length - 1
            size /= 1024.0
            unitIndex += 1
        Loop
        If unitIndex = 0 Then Return $"{value:N0} {units(unitIndex)}"
        Return $"{size:0.##} {units(unitIndex)}"
    End Function

    ''' <summary>Gets the user's completed export choices.</summary>
    Public ReadOnly Property Options As CsvExportOptions
        Get
            ' Reads the controls at call time, so it must be read before the form is disposed.
            ' Limit values are copied even when their check boxes are off, and the list selections
            ' go out as display texts for the exporter to match.
            Return New CsvExportOptions() With {
                .IncludeTimestamp = timestampCheck.Checked,
                .TimestampFormat = CStr(timestampChoice.SelectedItem),
                .ExportVisiblePortion = visibleChoice.Checked,
                .LimitSweeps = sweepLimitCheck.Checked,
                .MaximumSweeps = Decimal.ToInt64(sweepLimit.Value),
                .LimitFileSize = sizeLimitCheck.Checked,
                .MaximumMegabytes = sizeLimit.Value,
                .DelimiterName = CStr(delimiterChoice.SelectedItem),
                .IncludeColumnHeadings = headingsCheck.Checked,
                .IncludeMetadata = metadataCheck.Checked,
                .ReceiverSelection = CStr(receiverChoice.SelectedItem)
            }
        End Get
    End Property

    Private Sub AcceptChoices(sender As Object, e As EventArgs)
        DialogResult = DialogResult.OK
        Close()
    End Sub

    ''' <summary>
    ''' Appends a bold label spanning both columns in a new row. It raises RowCount first so the
    ''' next AddRow lands below it.
    ''' </summary>
    Private Shared Sub AddHeading(layout As TableLayoutPanel, text As String)
        Dim heading As New Label() With {
            .Text = text, .AutoSize = True, .Font = New Font(layout.Font, FontStyle.Bold),
            .Margin = New Padding(0, 13, 0, 7)
        }
        Dim row = layout.RowCount
        layout.RowCount += 1
        layout.Controls.Add(heading, 0, row)
        layout.SetColumnSpan(heading, 2)
    End Sub

    ''' <summary>
    ''' Places the caption in column 0 and the control in column 1 of a new row. The control is
    ''' widened to at least 245 pixels so short controls line up.
    ''' </summary>
    Private Shared Sub AddRow(layout As TableLayoutPanel, left As Control, right As Control)
        Dim row = layout.RowCount
        layout.RowCount += 1
        left.Margin = New Padding(0, 5, 8, 7)
        right.Margin = New Padding(0, 2, 0, 7)
        right.Width = Math.Max(right.Width, 245)
        layout.Controls.Add(left, 0, row) : layout.Controls.Add(right, 1, row)
    End Sub

End Class
