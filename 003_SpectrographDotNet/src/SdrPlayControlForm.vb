''' <summary>
''' A fixed dialog for reading and changing three receiver settings over the shared RssTcpClient:
''' attenuation, output offset and math gain. Every button sends text commands through
''' RunCommandAsync. That method checks the connection and negotiates control support when the
''' client does not report it yet, then shows the reply in the status label. A reply containing
''' "|ERROR|" counts as failure. GET, RESTORE and the final SET parse the reply's KEY=value fields
''' back into the editors. Apply, Restore and Save raise LogMessage after they succeed.
''' </summary>
Public NotInheritable Class SdrPlayControlForm
    Inherits Form

    Private ReadOnly rssClient As RssTcpClient

    Private ReadOnly attenuationBox As New NumericUpDown()
    Private ReadOnly offsetBox As New NumericUpDown()
    Private ReadOnly gainBox As New NumericUpDown()
    Private ReadOnly statusLabel As New Label()

    ''' <summary>
    ''' Raised only after a successful Apply, Restore or Save, never after a Query.
    ''' </summary>
    Public Event LogMessage(message As String)

    Public Sub New(client As RssTcpClient)
        rssClient = client
        Text = "SDRPlay Receiver Control"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(470, 250)

        ' These ranges also bound parsed replies, because ReadSettings clamps each value into its
        ' editor's Minimum and Maximum.
        attenuationBox.Minimum = 0
        attenuationBox.Maximum = 59
        offsetBox.Minimum = -100000
        offsetBox.Maximum = 100000
        offsetBox.DecimalPlaces = 3
        offsetBox.Increment = 0.1D
        ' The minimum is above zero, so a reported gain of 0 or a negative gain shows as 0.000001.
        gainBox.Minimum = 0.000001D
        gainBox.Maximum = 1000
        gainBox.DecimalPlaces = 6
        gainBox.Increment = 0.01D

        Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Top, .Height = 125, .ColumnCount = 2, .RowCount = 3, .Padding = New Padding(12), .AutoSize = False}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48.0F))
        AddField(layout, 0, "Front-end attenuation / gain reduction (dB)", attenuationBox)
        AddField(layout, 1, "Output offset", offsetBox)
        AddField(layout, 2, "Math gain", gainBox)
        Controls.Add(layout)

        Dim buttons As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 42, .Padding = New Padding(9, 4, 0, 0)}
        buttons.Controls.Add(MakeButton("Query", AddressOf QueryClicked))
        buttons.Controls.Add(MakeButton("Apply", AddressOf ApplyClicked))
        buttons.Controls.Add(MakeButton("Restore Original", AddressOf RestoreClicked, 110))
        buttons.Controls.Add(MakeButton("Save in Bridge", AddressOf SaveClicked, 105))
        Controls.Add(buttons)

        statusLabel.Dock = DockStyle.Fill
        statusLabel.Padding = New Padding(12, 8, 12, 0)
        statusLabel.Text = "Connect RSSDN to SDRPlay2RSS, then click Query."
        statusLabel.AutoEllipsis = True
        Controls.Add(statusLabel)
        ' Docking runs from the back of the z-order, so the label must be in front to fill what the panels leave.
        statusLabel.BringToFront()
    End Sub

    ''' <summary>
    ''' The caption goes in column 0, anchored left, and the editor fills column 1 of the same row.
    ''' </summary>
    Private Shared Sub AddField(table As TableLayoutPanel, row As Integer, caption As String, editor As Control)
        table.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, row)
        editor.Dock = DockStyle.Fill
        table.Controls.Add(editor, 1, row)
    End Sub

    ''' <summary>
    ''' The click handler is attached here, so the caller needs no reference to the button.
    ''' </summary>
    Private Shared Function MakeButton(caption As String, handler As EventHandler, Optional width As Integer = 82) As Button
        Dim button As New Button()
        button.Text = caption
        button.Width = width
        button.Height = 28
        AddHandler button.Click, handler
        Return button
    End Function

    ''' <summary>
    ''' A field without "=" or with an unparsable value is skipped, as are unknown keys. Only the
    ''' first "=" splits, so "GAIN=1=2" fails to parse. Keys match case-insensitively, and numbers
    ''' parse in invariant culture, so "1.5e-3" works but "1,5" does not.
    ''' </summary>
    Private Sub ReadSettings(response As String)
        For Each field As String In response.Split({"|"c}, StringSplitOptions.None)
            Dim pair() As String = field.Split({"="c}, 2, StringSplitOptions.None)
            Dim value As Decimal = 0
            If pair.Length <> 2 OrElse Not Decimal.TryParse(pair(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Continue For
            Select Case pair(0).ToUpperInvariant()
                Case "ATTEN"
                    ' NumericUpDown.Value rejects values outside its range, so values are clamped
                    ' first. For example, ATTEN=75 shows as 59.
                    attenuationBox.Value = Math.Max(attenuationBox.Minimum, Math.Min(attenuationBox.Maximum, value))
                Case "OFFSET"
                    offsetBox.Value = Math.Max(offsetBox.Minimum, Math.Min(offsetBox.Maximum, value))
                Case "GAIN"
                    gainBox.Value = Math.Max(gainBox.Minimum, Math.Min(gainBox.Maximum, value))
            End Select
        Next
    End Sub

    Private Async Sub QueryClicked(sender As Object, e As EventArgs)
        Await RunCommandAsync("GET", True)
    End Sub

    Private Async Sub ApplyClicked(sender As Object, e As EventArgs)
        ' This checks once up front, so a missing connection stops before any SET is sent.
        If Not Await EnsureControlAsync() Then Exit Sub
        Dim applied As Boolean = Await RunCommandAsync("SET|ATTEN|" & attenuationBox.Value.ToString(Globalization.CultureInfo.InvariantCulture))
        ' Non-short-circuit And sends all three SETs even if one fails, and applied ends True only
        ' when every one succeeded. Only the GAIN reply is read back into the fields.
        applied = applied And Await RunCommandAsync("SET|OFFSET|" & offsetBox.Value.ToString(Globalization.CultureInfo.InvariantCulture))
        applied = applied And Await RunCommandAsync("SET|GAIN|" & gainBox.Value.ToString(Globalization.CultureInfo.InvariantCulture), True)
        If applied Then RaiseEvent LogMessage("SDRPlay receiver settings changed from the manual calibration control panel.")
    End Sub

    Private Async Sub RestoreClicked(sender As Object, e As EventArgs)
        ' The restored values come back in the reply and are loaded into the editors.
        If Not Await RunCommandAsync("RESTORE", True) Then Exit Sub
        RaiseEvent LogMessage("SDRPlay receiver settings restored to their connection-time values.")
    End Sub

    Private Async Sub SaveClicked(sender As Object, e As EventArgs)
        ' SAVE does not touch the editors, because its reply is not parsed.
        If Not Await RunCommandAsync("SAVE") Then Exit Sub
        RaiseEvent LogMessage("SDRPlay2RSS was asked to save its current configuration.")
    End Sub

    ''' <summary>
    ''' Returns True immediately if control is already supported. Otherwise it negotiates with a
    ''' timeout of 1500 and reports the outcome in the status label.
    ''' </summary>
    Private Async Function EnsureControlAsync() As Task(Of Boolean)
        If Not rssClient.IsConnected Then
            statusLabel.Text = "RSSDN is not connected to SDRPlay2RSS."
            Return False
        End If
        If rssClient.SupportsControl Then Return True
        statusLabel.Text = "Negotiating control support…"
        If Await rssClient.NegotiateControlAsync(1500) Then Return True
        statusLabel.Text = "This SDRPlay2RSS version did not answer the control request."
        Return False
    End Function

    ''' <summary>False when the command was not sent, not answered, or answered with an error.</summary>
    Private Async Function RunCommandAsync(command As String, Optional updateFields As Boolean = False) As Task(Of Boolean)
        Try
            If Not Await EnsureControlAsync() Then Return False
            ' Pipes are shown as spaces, so "SET|GAIN|2" displays as "Sending SET GAIN 2…".
            statusLabel.Text = "Sending " & command.Replace("|", " ") & "…"
            Dim response As String = Await rssClient.SendControlCommandAsync(command, 3000)
            statusLabel.Text = response
            ' The error check comes before parsing, so an error reply is displayed but never
            ' changes the editors.
            If response.Contains("|ERROR|") Then Return False
            If updateFields Then ReadSettings(response)
            Return True
        Catch ex As Exception
            ' Every failure, including one from negotiation, becomes status text and False, so the
            ' Async Sub handlers do not let exceptions escape.
            statusLabel.Text = "Control error: " & ex.Message
            Return False
        End Try
    End Function

End Class
