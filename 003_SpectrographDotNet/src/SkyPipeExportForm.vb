' Modal dialog that gathers the arguments SkyPipeFileExporter.Export takes: average all channels,
' or else pick one channel by frequency in MHz or by 1-based channel number, plus the receiver to
' read. The controls sit in a two-column table built in code. SetSelectionEnabled runs once at the
' end of construction and on every checkbox change, and greys out the selection controls while
' averaging is on. OK and Cancel carry DialogResult values, and the caller reads the four
' read-only properties after the dialog closes.
Partial Public Class SkyPipeExportForm

    Public Sub New(info As SpsFile)
        Text = "Export to Radio-SkyPipe"
        Font = New Font("Segoe UI", 9.5F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(480, 260)

        Dim table As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(18),
            .ColumnCount = 2,
            .RowCount = 5
        }
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 175))
        table.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        averageCheck.Text = "Average across entire spectrum"
        averageCheck.AutoSize = True
        averageCheck.Checked = True
        table.Controls.Add(averageCheck, 0, 0)
        table.SetColumnSpan(averageCheck, 2)

        selectionType.DropDownStyle = ComboBoxStyle.DropDownList
        selectionType.Items.AddRange(New Object() {"Channel number", "Frequency (MHz)"})
        ' Index 1 is Frequency; UseFrequency and the unit label both test for index 1, so the item
        ' order must stay as listed.
        selectionType.SelectedIndex = 1

        selectedValueControl.Minimum = 0D
        selectedValueControl.Maximum = 1000000D
        selectedValueControl.DecimalPlaces = 6
        selectedValueControl.Increment = 0.001D
        ' Six decimal places of MHz resolve 1 Hz; the start value is the file's low edge, so
        ' 10000000 Hz shows as 10.000000.
        selectedValueControl.Value = CDec(info.LowFrequencyHz / 1000000.0)

        receiverChoice.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are numbered from 1, but ReceiverIndex returns the 0-based SelectedIndex, which
        ' the exporter uses directly.
        For receiver As Integer = 1 To info.ReceiverCount
            receiverChoice.Items.Add($"Receiver {receiver}")
        Next
        receiverChoice.SelectedIndex = 0

        AddRow(table, 1, "Otherwise select by", selectionType)

        Dim valuePanel As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False, .Margin = Padding.Empty}
        valuePanel.Controls.Add(selectedValueControl)
        Dim unitLabel As New Label() With {.Text = "MHz", .AutoSize = True, .Margin = New Padding(7, 8, 0, 0)}
        valuePanel.Controls.Add(unitLabel)
        AddRow(table, 2, "Channel or frequency", valuePanel)
        AddRow(table, 3, "Source receiver", receiverChoice)

        ' Right-to-left flow puts OK at the right with Cancel to its left.
        Dim buttons As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill, .AutoSize = True}
        Dim okButton As New Button() With {.Text = "Export…", .AutoSize = True, .DialogResult = DialogResult.OK}
        Dim cancelButton As New Button() With {.Text = "Cancel", .AutoSize = True, .DialogResult = DialogResult.Cancel}
        buttons.Controls.Add(okButton)
        buttons.Controls.Add(cancelButton)
        table.Controls.Add(buttons, 0, 4)
        table.SetColumnSpan(buttons, 2)

        Controls.Add(table)
        AcceptButton = okButton
        CancelButton = cancelButton

        AddHandler averageCheck.CheckedChanged, Sub()
                                                    SetSelectionEnabled()
                                                End Sub
        AddHandler selectionType.SelectedIndexChanged, Sub()
                                                           ' The value is shown in MHz when Frequency is selected,
                                                           ' or as the 1-based channel number when Channel is selected.
                                                           unitLabel.Visible = selectionType.SelectedIndex = 1
                                                       End Sub
        ' The unit handler was attached after SelectedIndex was set to 1, so it has not run yet;
        ' the label starts visible, matching the Frequency default.
        SetSelectionEnabled()
    End Sub

    Public ReadOnly Property UseAverage As Boolean
        Get
            Return averageCheck.Checked
        End Get
    End Property

    Public ReadOnly Property UseFrequency As Boolean
        Get
            Return selectionType.SelectedIndex = 1
        End Get
    End Property

    ''' <summary>
    ''' Its meaning depends on UseFrequency: MHz, or a 1-based channel number that the exporter
    ''' turns into an index by subtracting one.
    ''' </summary>
    Public ReadOnly Property SelectedValue As Decimal
        Get
            Return selectedValueControl.Value
        End Get
    End Property

    Public ReadOnly Property ReceiverIndex As Integer
        Get
            Return receiverChoice.SelectedIndex
        End Get
    End Property

    Private Sub SetSelectionEnabled()
        ' The receiver choice stays enabled because averaging still reads only one receiver.
        selectionType.Enabled = Not averageCheck.Checked
        selectedValueControl.Enabled = Not averageCheck.Checked
    End Sub

    Private Shared Sub AddRow(table As TableLayoutPanel, row As Integer, labelText As String, control As Control)
        table.Controls.Add(New Label() With {.Text = labelText, .AutoSize = True, .Margin = New Padding(0, 8, 8, 10)}, 0, row)
        control.Width = 230
        control.Margin = New Padding(0, 4, 0, 10)
        table.Controls.Add(control, 1, row)
    End Sub
End Class
