Partial Public NotInheritable Class TimeNavigatorForm
    Inherits Form

  Private ReadOnly beginDatePicker As New DateTimePicker()
  Private ReadOnly beginTimePicker As New DateTimePicker()
  Private ReadOnly endDatePicker As New DateTimePicker()
  Private ReadOnly endTimePicker As New DateTimePicker()
  Private ReadOnly historyList As New ListBox()

  Private Sub InitializeComponent()
    Text = "Go to Observation Time"
    StartPosition = FormStartPosition.CenterParent
    MinimumSize = New Size(370, 265)
    Size = New Size(405, 300)
    ShowInTaskbar = False

    For Each picker As DateTimePicker In {beginDatePicker, endDatePicker}
      picker.Format = DateTimePickerFormat.Custom
      picker.CustomFormat = "yyyy-MM-dd"
      picker.Width = 110
    Next
    For Each picker As DateTimePicker In {beginTimePicker, endTimePicker}
      picker.Format = DateTimePickerFormat.Custom
      picker.CustomFormat = "HH:mm:ss"
      picker.ShowUpDown = True
      picker.Width = 85
    Next

    Dim entryLayout As New TableLayoutPanel() With {
      .Dock = DockStyle.Top,
      .AutoSize = True,
      .ColumnCount = 3,
      .Padding = New Padding(8)
    }
    entryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    entryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    entryLayout.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
    entryLayout.Controls.Add(New Label() With {.Text = "Begin", .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(3, 7, 8, 7)}, 0, 0)
    entryLayout.Controls.Add(beginDatePicker, 1, 0)
    entryLayout.Controls.Add(beginTimePicker, 2, 0)
    entryLayout.Controls.Add(New Label() With {.Text = "End", .AutoSize = True, .Anchor = AnchorStyles.Left, .Margin = New Padding(3, 7, 8, 7)}, 0, 1)
    entryLayout.Controls.Add(endDatePicker, 1, 1)
    entryLayout.Controls.Add(endTimePicker, 2, 1)

    historyList.Dock = DockStyle.Fill
    historyList.IntegralHeight = False
    Dim historyPanel As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(8, 0, 8, 5)}
    historyPanel.Controls.Add(historyList)
    historyPanel.Controls.Add(New Label() With {.Text = "Previously visited ranges — click one to revisit it", .Dock = DockStyle.Top, .Height = 25})

    Dim buttons As New FlowLayoutPanel() With {
      .Dock = DockStyle.Bottom,
      .Height = 42,
      .FlowDirection = FlowDirection.RightToLeft,
      .Padding = New Padding(5)
    }
    Dim closeButton As New Button With {
      .Text = "Close",
      .AutoSize = True
    }
    Dim gotoButton As New Button With {
      .Text = "Go to Time",
      .AutoSize = True
    }
    buttons.Controls.Add(closeButton)
    buttons.Controls.Add(gotoButton)

    Controls.Add(historyPanel)
    Controls.Add(entryLayout)
    Controls.Add(buttons)
    CancelButton = closeButton

    AddHandler gotoButton.Click, AddressOf ApplyTypedRange
    AddHandler closeButton.Click, Sub()
                                    Hide()
                                  End Sub
    AddHandler historyList.SelectedIndexChanged, AddressOf HistorySelected
  End Sub

End Class
