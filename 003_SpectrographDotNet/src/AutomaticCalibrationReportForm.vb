' Shows a calibration report as read-only monospaced text with a copy-to-clipboard button. It can
' also ask whether to save a bridge configuration. The caller reads the dialog result: Yes means
' save, No means don't save, and OK is returned when saving was not offered. Escape triggers the
' close button, so it gives the same No or OK.
Imports System.Drawing

Public NotInheritable Class AutomaticCalibrationReportForm
    Inherits Form

    Private ReadOnly reportText As New TextBox()

    Public Sub New(report As String, offerBridgeSave As Boolean, bridgeName As String)
        Text = "Automatic Calibration Report"
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(620, 430)
        Size = New Size(760, 560)
        ShowIcon = False
        ShowInTaskbar = False

        reportText.Multiline = True
        reportText.ReadOnly = True
        reportText.ScrollBars = ScrollBars.Both
        reportText.WordWrap = False
        reportText.Dock = DockStyle.Fill
        reportText.Font = New Font("Consolas", 9.0F)
        ' A null report is shown as empty text.
        reportText.Text = If(report, "")
        ' Moves the caret to the start so the text is not shown fully selected.
        reportText.Select(0, 0)

        ' With right-to-left flow the first button added appears rightmost, so close sits at the
        ' right, then save, then copy.
        Dim buttons As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .FlowDirection = FlowDirection.RightToLeft,
            .WrapContents = False,
            .Padding = New Padding(6)}

        ' When saving is offered, this button becomes "Don't Save" and returns No rather than OK.
        Dim close As New Button With {.AutoSize = True, .Text = If(offerBridgeSave, "Don't Save", "Close"), .DialogResult = If(offerBridgeSave, DialogResult.No, DialogResult.OK)}
        Dim copy As New Button With {.AutoSize = True, .Text = "Copy to Clipboard"}
        ' Clipboard errors, such as the clipboard being held by another process, show a warning
        ' instead of escaping the handler. SetText also rejects empty text, so an empty report
        ' ends up here too.
        AddHandler copy.Click, Sub()
                                   Try
                                       Clipboard.SetText(reportText.Text)
                                       copy.Text = "Copied"
                                   Catch ex As Exception
                                       MessageBox.Show(Me, "The report could not be copied:" & Environment.NewLine & ex.Message, "Copy Report", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                   End Try
                               End Sub
        buttons.Controls.Add(close)
        If offerBridgeSave Then
            Dim save As New Button With {
                .AutoSize = True,
                .Text = $"Save {bridgeName} Configuration",
                .DialogResult = DialogResult.Yes}
            buttons.Controls.Add(save)
            ' Enter chooses saving when it is offered, and plain closing otherwise.
            AcceptButton = save
        Else
            AcceptButton = close
        End If
        buttons.Controls.Add(copy)
        CancelButton = close

        ' Row 0 takes all remaining height and row 1 sizes itself to the buttons.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        layout.Controls.Add(reportText, 0, 0)
        layout.Controls.Add(buttons, 0, 1)
        Controls.Add(layout)
    End Sub
End Class
