' Dialog for picking an RSS server from the published directory or from a typed private host:port,
' returning the pick in SelectedServer with DialogResult OK. On load and on each Refresh it
' reloads the private list into the combo box, then fetches the published list asynchronously and
' replaces the rows once the fetch completes. Selecting a published row copies its address into
' the combo box. Select returns that published record only if the box still holds its address;
' otherwise it parses the typed text and records it in the private list.
Imports System.ComponentModel
Imports System.Threading

Partial Public Class RemoteServerDialog
    Private ReadOnly options As SpectrographOptions
    Private ReadOnly directory As New RemoteServerDirectory
    ''' <summary>
    ''' Token source of the fetch in flight; each refresh replaces it and closing the form cancels
    ''' it.
    ''' </summary>
    Private refreshCancellation As CancellationTokenSource

    ''' <summary>
    ''' Hidden from the designer and its serialization because ChooseServer sets it at run time.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property SelectedServer As RemoteServerInfo

    Public Sub New(ByVal currentOptions As SpectrographOptions)
        options = currentOptions
        Text = "Connect to an RSS Server"
        Font = New Drawing.Font("Segoe UI", 9.5!)
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Drawing.Size(720, 480)
        Size = New Drawing.Size(900, 610)

        Dim publishedHeader As New Label With {
            .Text = "Available published servers",
            .Dock = DockStyle.Top,
            .Height = 38,
            .Padding = New Padding(10, 12, 0, 0),
            .Font = New Drawing.Font(Font, FontStyle.Bold)}

        ' Let the server list fill all available space above the private-server
        ' controls.
        publishedList.Dock = DockStyle.Fill
        publishedList.View = View.Details
        publishedList.FullRowSelect = True
        publishedList.HideSelection = False
        publishedList.MultiSelect = False
        publishedList.Columns.Add("Observatory", 210)
        publishedList.Columns.Add("Description", 275)
        publishedList.Columns.Add("Address", 180)
        publishedList.Columns.Add("Last advertised (UTC)", 165)

        ' Column 0 takes all remaining width and the three button columns are fixed. Row 0 holds
        ' the caption, row 1 the combo box and buttons.
        Dim lower As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 108, .ColumnCount = 4, .Padding = New Padding(10)}
        lower.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        lower.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 115))
        lower.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105))
        lower.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 105))
        lower.Controls.Add(New Label With {.Text = "Private or unpublished server (host:port)", .AutoSize = True}, 0, 0)

        privateAddress.Dock = DockStyle.Fill
        privateAddress.DropDownStyle = ComboBoxStyle.DropDown
        privateAddress.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        privateAddress.AutoCompleteSource = AutoCompleteSource.ListItems
        lower.Controls.Add(privateAddress, 0, 1)

        refreshButton.Text = "Refresh"
        refreshButton.Dock = DockStyle.Fill
        editPrivateButton.Text = "Edit List…"
        editPrivateButton.Dock = DockStyle.Fill
        editPrivateButton.Tag = PrivateServerList.FilePath(options)
        connectButton.Text = "Select"
        connectButton.Dock = DockStyle.Fill
        lower.Controls.Add(editPrivateButton, 1, 1)
        lower.Controls.Add(refreshButton, 2, 1)
        lower.Controls.Add(connectButton, 3, 1)

        statusLabel.Dock = DockStyle.Bottom
        statusLabel.Height = 34
        statusLabel.Padding = New Padding(10, 8, 0, 0)
        statusLabel.ForeColor = Drawing.Color.DimGray
        ' Docking is laid out from the last added control backwards. The bottom panel and status
        ' label take their edges first, then the header takes the top, and the Fill list gets what
        ' remains.
        Controls.Add(publishedList)
        Controls.Add(publishedHeader)
        Controls.Add(statusLabel)
        Controls.Add(lower)
        ' Pressing Enter runs ChooseServer through the Select button.
        AcceptButton = connectButton

        AddHandler Load, AddressOf DialogLoaded
        AddHandler refreshButton.Click, Async Sub() Await RefreshPublishedAsync()
        AddHandler editPrivateButton.Click, AddressOf EditPrivateList
        AddHandler connectButton.Click, AddressOf ChooseServer
        AddHandler publishedList.DoubleClick, AddressOf ChooseServer
        AddHandler publishedList.SelectedIndexChanged, AddressOf PublishedSelectionChanged
        ' Cancelling on close makes a pending fetch end in OperationCanceledException, which
        ' RefreshPublishedAsync swallows without touching the controls' text.
        AddHandler FormClosed, Sub() refreshCancellation?.Cancel()
    End Sub

    Private Sub EditPrivateList(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Load is called for its side effect of creating the file and template, so the shell
            ' has a file to open.
            PrivateServerList.Load(options)
            ' Shell execution opens the text file in whatever application the system associates
            ' with it.
            Process.Start(New ProcessStartInfo With {
                .FileName = PrivateServerList.FilePath(options),
                .UseShellExecute = True})
            statusLabel.Text = "Private list opened in the default text editor. Click Refresh after saving it."
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Private Server List",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub LoadPrivateServers()
        ' The address already in the box stays; an empty box is given the first private entry.
        Dim typed As String = privateAddress.Text
        privateAddress.Items.Clear()
        For Each server As RemoteServerInfo In PrivateServerList.Load(options)
            privateAddress.Items.Add(server.Address)
        Next
        ' Items.Clear can disturb the box's text, so the captured text is put back; only an empty
        ' box gets the first private address.
        If typed.Trim().Length > 0 Then
            privateAddress.Text = typed
        ElseIf privateAddress.Items.Count > 0 Then
            privateAddress.SelectedIndex = 0
        End If
    End Sub

    Private Sub PublishedSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        If publishedList.SelectedItems.Count = 0 Then Return
        ' Copying the address lets ChooseServer tell later whether the user kept this row or typed
        ' something else.
        privateAddress.Text = CType(publishedList.SelectedItems(0).Tag, RemoteServerInfo).Address
    End Sub

    Private Sub ChooseServer(ByVal sender As Object, ByVal e As EventArgs)
        Dim selectedPublished As RemoteServerInfo =
            If(publishedList.SelectedItems.Count > 0,
               CType(publishedList.SelectedItems(0).Tag, RemoteServerInfo),
               Nothing)
        ' If the box was edited after a row was selected, the typed text wins and is treated as a
        ' private server.
        If selectedPublished IsNot Nothing AndAlso
           privateAddress.Text.Trim.Equals(selectedPublished.Address, StringComparison.OrdinalIgnoreCase) Then
            SelectedServer = selectedPublished
        Else
            Dim custom As RemoteServerInfo = Nothing
            ' An unparseable address leaves the dialog open and SelectedServer unchanged.
            If Not PrivateServerList.TryParseAddress(privateAddress.Text, custom) Then
                MessageBox.Show(Me, "Enter a server as host:port, for example rss-server.example:8888.",
                                "Invalid Server Address", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            SelectedServer = custom
            ' Add ignores addresses already in the file, so choosing the same private server again
            ' does not grow the list.
            PrivateServerList.Add(options, custom)
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Async Sub DialogLoaded(ByVal sender As Object, ByVal e As EventArgs)
        LoadPrivateServers()
        Await RefreshPublishedAsync()
    End Sub

    Private Async Function RefreshPublishedAsync() As Task
        LoadPrivateServers()
        ' Cancelling the previous fetch first stops an older, slower response from overwriting the
        ' rows of a newer one.
        refreshCancellation?.Cancel()
        refreshCancellation?.Dispose()
        refreshCancellation = New CancellationTokenSource()
        ' Disabled for the duration of the fetch; the Finally block re-enables it on success,
        ' error or cancellation.
        refreshButton.Enabled = False
        statusLabel.Text = "Retrieving the CaldaTra server directory…"
        Try
            Dim servers As List(Of RemoteServerInfo) =
                Await directory.GetPublishedServersAsync(options.ServerDirectoryUrl, refreshCancellation.Token)
            publishedList.Items.Clear()
            For Each server As RemoteServerInfo In servers.OrderBy(Function(item) item.Name)
                ' The Tag keeps the full record so selection and Select can recover host, port and
                ' name from the row.
                Dim row As New ListViewItem(If(server.Name, "")) With {.Tag = server}
                row.SubItems.Add(server.Description)
                row.SubItems.Add(server.Address)
                ' A missing timestamp shows as an empty cell; known ones use a sortable 24-hour
                ' form such as 2020-01-01 13:05:00.
                row.SubItems.Add(If(server.PublishedAtUtc.HasValue, server.PublishedAtUtc.Value.ToString("yyyy-MM-dd HH:mm:ss"), ""))
                publishedList.Items.Add(row)
            Next
            statusLabel.Text = If(servers.Count = 0,
                                  "No published servers are currently listed.",
                                  $"{servers.Count} published server(s) available.")
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Failure only updates the status text, so the combo box of private servers still
            ' works and Select can proceed.
            statusLabel.Text = "Unable to retrieve published servers. Private servers remain available. " & ex.Message
        Finally
            refreshButton.Enabled = True
        End Try
    End Function
End Class
