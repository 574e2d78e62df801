''' <summary>
''' Shows the metadata text stored in a saved image in a read-only, monospaced box, with the file
''' name and the recorded time span above it. Everything is built once in the constructor from the
''' passed metadata. After the dialog closes, the caller reads SuppressFutureWindows to learn
''' whether the opt-out box was ticked.
''' </summary>
Public Class ImageMetadataForm

  Public Sub New(fileName As String, metadata As ImageObservationMetadata)
    Text = "CaldaTra Image Metadata"
    Font = New Font("Segoe UI", 9.5F)
    StartPosition = FormStartPosition.CenterParent
    MinimumSize = New Size(560, 430)
    Size = New Size(720, 580)
    BackColor = Color.White

    Dim header As New Label() With {
      .Text = "Metadata from " & fileName,
      .Dock = DockStyle.Top,
      .Height = 48,
      .Padding = New Padding(16, 14, 16, 4),
      .Font = New Font(Font.FontFamily, 12, FontStyle.Bold),
      .AutoEllipsis = True
    }

    Dim timeSpan As New Label() With {
      .Text = $"Image time span: {metadata.StartTime:yyyy-MM-dd HH:mm:ss.fff}  —  {metadata.EndTime:yyyy-MM-dd HH:mm:ss.fff}",
      .Dock = DockStyle.Top,
      .Height = 35,
      .Padding = New Padding(16, 3, 16, 8),
      .ForeColor = Color.DimGray
    }

    ' No word wrap and a fixed-pitch font keep each one-field-per-line entry on a single aligned
    ' row, and horizontal scrolling covers long NOTES lines.
    Dim commentBox As New TextBox() With {
      .Text = metadata.Comment,
      .Dock = DockStyle.Fill,
      .Multiline = True,
      .ReadOnly = True,
      .ScrollBars = ScrollBars.Both,
      .WordWrap = False,
      .Font = New Font("Consolas", 9.5F),
      .BackColor = Color.White,
      .Margin = New Padding(16)
    }

    Dim textPanel As New Panel() With {
      .Dock = DockStyle.Fill,
      .Padding = New Padding(16, 0, 16, 8)
    }
    textPanel.Controls.Add(commentBox)

    suppressCheck.Text = "Don't show this window again"
    suppressCheck.AutoSize = True
    suppressCheck.Margin = New Padding(6, 8, 18, 0)

    Dim closeButton As New Button() With {
      .Text = "Close",
      .Width = 90,
      .Height = 32,
      .DialogResult = DialogResult.OK
    }

    Dim copyButton As New Button() With {
      .Text = "Copy to Clipboard",
      .Width = 140,
      .Height = 32
    }
    ' Clipboard failures are reported in a message box, so they never escape the click handler.
    AddHandler copyButton.Click, Sub()
                                   Try
                                     Clipboard.SetText(metadata.Comment)
                                     copyButton.Text = "Copied"
                                   Catch ex As Exception
                                     MessageBox.Show(Me, ex.Message, "Clipboard Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                   End Try
                                 End Sub

    ' RightToLeft flow puts the first-added control at the right edge, so Close sits rightmost
    ' with Copy and the checkbox to its left.
    Dim buttonPanel As New FlowLayoutPanel() With {
      .Dock = DockStyle.Bottom,
      .Height = 58,
      .FlowDirection = FlowDirection.RightToLeft,
      .Padding = New Padding(10),
      .BackColor = Color.FromArgb(248, 248, 248)
    }
    buttonPanel.Controls.Add(closeButton)
    buttonPanel.Controls.Add(copyButton)
    buttonPanel.Controls.Add(suppressCheck)

    ' Docking lays out the last-added control first, so the bottom bar and the header take their
    ' edges, the time label stacks under the header, and the fill panel gets what remains.
    Controls.Add(textPanel)
    Controls.Add(timeSpan)
    Controls.Add(header)
    Controls.Add(buttonPanel)
    ' Enter and Esc both trigger Close, which returns DialogResult.OK either way.
    AcceptButton = closeButton
    CancelButton = closeButton
  End Sub

  Public ReadOnly Property SuppressFutureWindows As Boolean
    Get
      Return suppressCheck.Checked
    End Get
  End Property
End Class
