' Shows a fixed-size dialog for editing the RTL wide-spectrum fields of a SpectrographOptions
' object. The constructor lays out a heading, labelled rows and OK/Cancel buttons in a two-column
' table, then loads each control from the options, clamping numbers and falling back to a default
' item when a saved value is not in a list. The tuner choice drives the gain list through
' PopulateGains, so the gain list is rebuilt before the saved gain is looked up. ApplyTo copies
' the control values back into an options object.
Imports System.Globalization

Partial Public NotInheritable Class RtlWideConfigurationForm

    Public Sub New(options As SpectrographOptions)
        Text = "RTLW Configuration"
        Font = New Font("Segoe UI", 9.5F)
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(540, 480)

        ' The first column is a fixed 205 px wide for labels and the second takes the rest;
        ' AutoScroll lets the rows scroll if they outgrow the 480 px client height.
        Dim content As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(20), .ColumnCount = 2}
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 205))
        content.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        Dim heading As New Label() With {.Text = "RTL Wide Spectrum", .Font = New Font(Font.FontFamily, 15, FontStyle.Bold), .AutoSize = True}
        AddWide(content, heading)
        AddWide(content, New Label() With {.Text = "These values are written to the legacy RTLW configuration before its receiver process starts.", .AutoSize = True, .MaximumSize = New Size(480, 0), .ForeColor = Color.DimGray})

        ' DropDownList blocks typed text, so SelectedItem is always one of the listed strings or
        ' Nothing, which the fallback checks further down rely on.
        For Each combo As ComboBox In New ComboBox() {tuner, gain, bandwidth, outputMode, channels}
            combo.DropDownStyle = ComboBoxStyle.DropDownList
        Next
        tuner.Items.AddRange(New Object() {"E4000", "R820T"})
        ' Bandwidth is saved by index (0 to 2), not by text, so this item order is the meaning of
        ' the stored mode.
        bandwidth.Items.AddRange(New Object() {"Narrow — 7.68 MHz", "Medium — 15.36 MHz", "Wide — 30.72 MHz"})
        outputMode.Items.AddRange(New Object() {"Power", "Voltage"})
        channels.Items.AddRange(New Object() {"240", "480"})

        lowerFrequency.Minimum = 0D
        lowerFrequency.Maximum = 2000D
        lowerFrequency.DecimalPlaces = 3
        lowerFrequency.Increment = 0.1D
        postFftGain.Minimum = 0D
        postFftGain.Maximum = 1000000D
        postFftGain.DecimalPlaces = 2
        spikeRemoval.Text = "Enable rudimentary spike removal"
        spikeRemoval.AutoSize = True

        ' AddRow and AddWide each append the next table row, so the order of these calls is the
        ' on-screen order.
        AddRow(content, "RTL-SDR tuner", tuner)
        AddRow(content, "Tuner gain", gain)
        AddRow(content, "Lower frequency", WithSuffix(lowerFrequency, "MHz"))
        AddRow(content, "Scan bandwidth", bandwidth)
        AddRow(content, "Output mode", outputMode)
        AddRow(content, "Spectrum channels", channels)
        AddRow(content, "Post-FFT gain", postFftGain)
        AddWide(content, spikeRemoval)

        ' RightToLeft flow puts OK, added first, at the far right, with Cancel to its left.
        Dim buttons As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill, .AutoSize = True}
        Dim ok As New Button() With {.Text = "OK", .Width = 90, .DialogResult = DialogResult.OK}
        Dim cancel As New Button() With {.Text = "Cancel", .Width = 90, .DialogResult = DialogResult.Cancel}
        buttons.Controls.Add(ok)
        buttons.Controls.Add(cancel)
        AddWide(content, buttons)
        Controls.Add(content)
        AcceptButton = ok
        CancelButton = cancel

        ' The handler is attached before the saved tuner is selected, and PopulateGains is also
        ' called directly, so the gain list always matches the chosen tuner before the saved gain
        ' is matched.
        AddHandler tuner.SelectedIndexChanged, AddressOf PopulateGains
        tuner.SelectedItem = options.RtlWideTuner
        ' An unknown tuner name falls back to index 1, R820T.
        If tuner.SelectedIndex < 0 Then tuner.SelectedIndex = 1
        PopulateGains()
        ' Formatting with "0.0" in the invariant culture makes a saved 29.7 match the list text
        ' "29.7"; a value not in the current tuner's table, such as 30, leaves no selection and
        ' the highest gain is picked.
        gain.SelectedItem = options.RtlWideGainDb.ToString("0.0", CultureInfo.InvariantCulture)
        If gain.SelectedIndex < 0 Then gain.SelectedIndex = gain.Items.Count - 1
        ' NumericUpDown rejects a Value outside Minimum..Maximum, so the saved value is clamped
        ' first, e.g. 2500 becomes 2000.
        lowerFrequency.Value = Math.Max(lowerFrequency.Minimum, Math.Min(lowerFrequency.Maximum, options.RtlWideLowerFrequencyMHz))
        ' Out-of-range modes are clamped, e.g. 5 gives Wide (2) and -1 gives Narrow (0).
        bandwidth.SelectedIndex = Math.Max(0, Math.Min(2, options.RtlWideBandwidthMode))
        outputMode.SelectedItem = options.RtlWideOutputMode
        ' An unknown output mode falls back to "Voltage".
        If outputMode.SelectedIndex < 0 Then outputMode.SelectedIndex = 1
        channels.SelectedItem = options.RtlWideChannelCount.ToString(CultureInfo.InvariantCulture)
        ' A channel count other than 240 or 480 falls back to 240.
        If channels.SelectedIndex < 0 Then channels.SelectedIndex = 0
        postFftGain.Value = Math.Max(postFftGain.Minimum, Math.Min(postFftGain.Maximum, options.RtlWidePostFftGain))
        spikeRemoval.Checked = options.RtlWideSpikeRemoval
    End Sub

    Public Sub ApplyTo(options As SpectrographOptions)
        options.RtlWideTuner = CStr(tuner.SelectedItem)
        Dim decibels As Decimal = options.RtlWideGainDb
        ' Parsed with the invariant culture so the "." in list items such as "16.5" is read as a
        ' decimal point under any user locale.
        Decimal.TryParse(CStr(gain.SelectedItem), NumberStyles.Float, CultureInfo.InvariantCulture, decibels)
        options.RtlWideGainDb = decibels
        options.RtlWideLowerFrequencyMHz = lowerFrequency.Value
        ' Stored as the index 0 to 2, matching how the constructor reads it back.
        options.RtlWideBandwidthMode = bandwidth.SelectedIndex
        options.RtlWideOutputMode = CStr(outputMode.SelectedItem)
        Dim count As Integer = options.RtlWideChannelCount
        Integer.TryParse(CStr(channels.SelectedItem), count)
        options.RtlWideChannelCount = count
        options.RtlWidePostFftGain = postFftGain.Value
        options.RtlWideSpikeRemoval = spikeRemoval.Checked
    End Sub

    Private Sub PopulateGains()
        ' The current gain text is remembered so it can be reselected if the new table holds the
        ' same string; the two tables share no entries, so a tuner switch lands on the new table's
        ' highest gain.
        Dim selected = If(gain.SelectedItem, "").ToString()
        gain.Items.Clear()
        ' Index 0 (E4000) gets the 14-step table; any other index, R820T included, gets the
        ' 29-step table.
        Dim values As String() = If(tuner.SelectedIndex = 0, New String() {"-1.0", "1.5", "4.0", "6.5", "9.0", "11.5", "14.0", "16.5", "19.0", "21.5", "24.0", "29.0", "34.0", "42.0"}, New String() {"0.0", "0.9", "1.4", "2.7", "3.7", "7.7", "8.7", "12.5", "14.4", "15.7", "16.6", "19.7", "20.7", "22.9", "25.4", "28.0", "29.7", "32.8", "33.8", "36.4", "37.2", "38.6", "40.2", "42.1", "43.4", "43.9", "44.5", "48.0", "49.6"})
        gain.Items.AddRange(values)
        gain.SelectedItem = selected
        If gain.SelectedIndex < 0 AndAlso gain.Items.Count > 0 Then gain.SelectedIndex = gain.Items.Count - 1
    End Sub

    Private Shared Function WithSuffix(control As Control, suffix As String) As Control
        Dim panel As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        ' The wrapped control gets a fixed 150 px width so the unit label sits right after it.
        control.Width = 150
        panel.Controls.Add(control)
        panel.Controls.Add(New Label() With {.Text = suffix, .AutoSize = True, .Margin = New Padding(7, 7, 0, 0)})
        Return panel
    End Function
    Private Shared Sub AddRow(table As TableLayoutPanel, labelText As String, control As Control)
        ' The current RowCount is used as the index of the new row, then raised so the next call
        ' appends below it.
        Dim row = table.RowCount
        table.RowCount += 1
        table.Controls.Add(New Label() With {.Text = labelText, .AutoSize = True, .Margin = New Padding(0, 8, 8, 12)}, 0, row)
        control.Width = 270
        control.Margin = New Padding(0, 3, 0, 10)
        table.Controls.Add(control, 1, row)
    End Sub
    Private Shared Sub AddWide(table As TableLayoutPanel, control As Control)
        Dim row = table.RowCount
        table.RowCount += 1
        control.Margin = New Padding(0, 3, 0, 12)
        table.Controls.Add(control, 0, row)
        ' Spanning both columns lets headings, notes, the checkbox and the button bar use the full
        ' width.
        table.SetColumnSpan(control, 2)
    End Sub
End Class
