' Shows the session log in a read-only monospaced box, loaded once through SessionLog.ReadAll and
' then kept current by appending each line raised by the shared SessionLog.EntryAdded event. Lines
' may arrive from any thread, so AppendEntry moves onto the UI thread first. The subscription ends
' when the form closes.
Partial Public Class SessionLogForm

    Private ReadOnly options As SpectrographOptions

    Public Sub New(currentOptions As SpectrographOptions)
        ' The form keeps its own copy, so later changes to the caller's options do not change
        ' which log it reads or which path it shows.
        options = currentOptions.Copy()

        Text = "Session Log"
        Font = New Font("Segoe UI", 9.5F)
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(600, 400)
        Size = New Size(850, 600)

        logText.Dock = DockStyle.Fill
        logText.ReadOnly = True
        logText.WordWrap = False
        logText.BackColor = Color.White
        logText.Font = New Font("Consolas", 9.5F)
        logText.Text = SessionLog.ReadAll(options)

        ' Bottom button bar: copy, close, and file path label.
        Dim copyButton As New Button() With {.Text = "Copy to Clipboard", .Width = 140, .Height = 32}
        Dim closeButton As New Button() With {.Text = "Close", .Width = 90, .Height = 32}
        Dim pathLabel As New Label() With {
            .Text = SessionLog.LogPath(options),
            .AutoSize = False,
            .AutoEllipsis = True,
            .Width = 500,
            .Height = 28,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.DimGray,
            .Margin = New Padding(8, 4, 8, 0)
        }
        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 58, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(10), .BackColor = Color.FromArgb(248, 248, 248)}
        ' With right-to-left flow the first control added sits at the right edge, giving Close,
        ' then Copy, then the path label.
        buttons.Controls.Add(closeButton)
        buttons.Controls.Add(copyButton)
        buttons.Controls.Add(pathLabel)

        ' logText is added before the bar, so the bar docks first and the Fill control takes only
        ' the space left above it.
        Controls.Add(logText)
        Controls.Add(buttons)

        AddHandler copyButton.Click, AddressOf CopyLog
        AddHandler closeButton.Click, Sub() Close()
        AddHandler SessionLog.EntryAdded, AddressOf AppendEntry
        ' EntryAdded is shared, so without this removal a closed form would stay referenced and
        ' keep receiving entries.
        AddHandler FormClosed, Sub() RemoveHandler SessionLog.EntryAdded, AddressOf AppendEntry
        AddHandler Shown, Sub() ScrollToEnd()
    End Sub

    ' Marshals to the UI thread if needed.
    Private Sub AppendEntry(line As String)
        ' A BeginInvoke queued before closing can still run after the form is disposed.
        If IsDisposed Then Return
        If InvokeRequired Then
            BeginInvoke(Sub() AppendEntry(line))
            Return
        End If
        logText.AppendText(line)
        ScrollToEnd()
    End Sub

    Private Sub ScrollToEnd()
        logText.SelectionStart = logText.TextLength
        logText.SelectionLength = 0
        logText.ScrollToCaret()
    End Sub

    Private Sub CopyLog(sender As Object, e As EventArgs)
        Try
            If logText.TextLength > 0 Then Clipboard.SetText(logText.Text)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Clipboard Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
