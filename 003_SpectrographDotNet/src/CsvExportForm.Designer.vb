Partial Public NotInheritable Class CsvExportForm
    Inherits Form

    Private ReadOnly timestampCheck As New CheckBox() With {.Text = "Timestamp each sweep", .Checked = True, .AutoSize = True}
    Private ReadOnly timestampChoice As New ComboBox()
    Private ReadOnly wholeFileChoice As New RadioButton() With {.Text = "Entire observation", .Checked = True, .AutoSize = True}
    Private ReadOnly visibleChoice As New RadioButton() With {.Text = "Currently displayed time and frequency region", .AutoSize = True}
    Private ReadOnly sweepLimitCheck As New CheckBox() With {.Text = "Maximum number of sweeps", .AutoSize = True}
    Private ReadOnly sweepLimit As New NumericUpDown()
    Private ReadOnly sizeLimitCheck As New CheckBox() With {.Text = "Maximum file size", .AutoSize = True}
    Private ReadOnly sizeLimit As New NumericUpDown()
    Private ReadOnly delimiterChoice As New ComboBox()
    Private ReadOnly headingsCheck As New CheckBox() With {.Text = "Include column headings", .Checked = True, .AutoSize = True}
    Private ReadOnly metadataCheck As New CheckBox() With {.Text = "Include observation information as # comment lines", .Checked = True, .AutoSize = True}
    Private ReadOnly receiverChoice As New ComboBox()
    Private ReadOnly estimateLabel As New Label() With {.AutoSize = True, .ForeColor = Color.DarkBlue}

End Class
