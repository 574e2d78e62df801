' Edits a list of spectrogram annotations in a grid and hands the edited list back through events.
' The constructor turns each SpectrogramAnnotation into an AnnotationRow, which shows frequencies
' in MHz, and binds the rows to the grid through a BindingList so that adding and deleting change
' that list directly. Save commits the pending edit, converts the rows back to annotations in
' hertz, drops rows with blank text and raises AnnotationsSaved. Font and color picks are kept in
' private fields and announced through AppearanceChanged each time a dialog is accepted.
Option Strict On
Option Explicit On

Imports System.ComponentModel

''' <summary>
''' Holds one annotation with frequencies in hertz; a Slope of -99999.0 marks that no slope is set,
''' and StopTime is Nothing when there is no stop point.
''' </summary>
Public Class SpectrogramAnnotation
    Public Property Text As String = ""
    Public Property StartTime As Date
    Public Property StartFrequencyHz As Double
    Public Property StopTime As Date?
    Public Property StopFrequencyHz As Double
    Public Property Slope As Double = -99999.0
    Public Property ChartNumber As Integer
    Public Property Cml As Double
    Public Property IoPhase As Double

    Public ReadOnly Property IsSlope As Boolean
        Get
            ' Any value other than the marker counts as a slope, so a Slope of 0.0 still makes
            ' IsSlope true.
            Return Slope <> -99999.0
        End Get
    End Property

    Public ReadOnly Property IsRegion As Boolean
        Get
            ' An item with both a stop time and a slope is classed as a slope, not a region,
            ' because the slope test wins.
            Return StopTime.HasValue AndAlso Not IsSlope
        End Get
    End Property
End Class

Public Class AnnotationEditorForm

    ''' <summary>
    ''' Grid-facing copy of an annotation; its property names are the DataPropertyName values the
    ''' columns bind to, so renaming one breaks that column's binding.
    ''' </summary>
    Private Class AnnotationRow
        Public Property Annotation As String = ""
        Public Property StartTime As Date
        Public Property Frequency1MHz As Double
        Public Property StopTime As Date?
        Public Property Frequency2MHz As Double
        Public Property Slope As Double = -99999.0
        Public Property ChartNumber As Integer
        Public Property Cml As Double
        Public Property IoPhase As Double

        ''' <summary>
        ''' Divides hertz by 1e6 for display, e.g. 20100000 Hz shows as 20.100000 under the
        ''' "0.000000" format.
        ''' </summary>
        Public Shared Function FromAnnotation(ByVal item As SpectrogramAnnotation) As AnnotationRow
            Return New AnnotationRow With {
                .Annotation = item.Text,
                .StartTime = item.StartTime,
                .Frequency1MHz = item.StartFrequencyHz / 1000000.0,
                .StopTime = item.StopTime,
                .Frequency2MHz = item.StopFrequencyHz / 1000000.0,
                .Slope = item.Slope,
                .ChartNumber = item.ChartNumber,
                .Cml = item.Cml,
                .IoPhase = item.IoPhase
            }
        End Function

        ''' <summary>
        ''' Multiplies MHz back by 1e6 and trims the text, so the saved annotation carries no
        ''' leading or trailing spaces.
        ''' </summary>
        Public Function ToAnnotation() As SpectrogramAnnotation
            Return New SpectrogramAnnotation With {
                .Text = Annotation.Trim(),
                .StartTime = StartTime,
                .StartFrequencyHz = Frequency1MHz * 1000000.0,
                .StopTime = StopTime,
                .StopFrequencyHz = Frequency2MHz * 1000000.0,
                .Slope = Slope,
                .ChartNumber = ChartNumber,
                .Cml = Cml,
                .IoPhase = IoPhase
            }
        End Function
    End Class

    ''' <summary>
    ''' BindingList raises list-change notifications, so rows added or removed here appear in or
    ''' vanish from the grid without rebinding.
    ''' </summary>
    Private ReadOnly rows As New BindingList(Of AnnotationRow)()
    Public Event AnnotationsSaved(ByVal items As List(Of SpectrogramAnnotation))
    Public Event AppearanceChanged(ByVal annotationFont As Font, ByVal annotationColor As Color)
    Private selectedFont As Font
    Private selectedColor As Color

    Public Sub New(ByVal items As IEnumerable(Of SpectrogramAnnotation), ByVal filePath As String,
                   ByVal annotationFont As Font, ByVal annotationColor As Color)
        ' The font is cloned so that the Dispose in SelectFont only ever touches this form's own
        ' copy, not the font passed in.
        selectedFont = CType(annotationFont.Clone(), Font)
        selectedColor = annotationColor
        Text = "Spectrogram Annotations"
        Font = New Font("Segoe UI", 9.0F)
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(850, 380)
        Size = New Size(1180, 560)

        Dim fileLabel As New Label With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .Padding = New Padding(10, 11, 10, 0),
            .AutoEllipsis = True,
            .Text = If(String.IsNullOrWhiteSpace(filePath), "No annotation file", filePath)
        }

        grid.Dock = DockStyle.Fill
        ' Columns are added by hand to set headers, widths and formats; with auto-generation off,
        ' binding does not add a second set of columns.
        grid.AutoGenerateColumns = False
        grid.AllowUserToAddRows = True
        grid.AllowUserToDeleteRows = True
        grid.RowHeadersWidth = 42
        grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grid.MultiSelect = True
        grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
        AddTextColumn("Annotation", "Annotation", 170)
        ' The format string governs only how the date is displayed; text the user types is parsed
        ' back into the bound Date property by the grid.
        AddTextColumn("Start Time", "StartTime", 155, "yyyy-MM-dd HH:mm:ss.fff")
        AddTextColumn("Freq 1 (MHz)", "Frequency1MHz", 105, "0.000000")
        AddTextColumn("Stop Time", "StopTime", 155, "yyyy-MM-dd HH:mm:ss.fff")
        AddTextColumn("Freq 2 (MHz)", "Frequency2MHz", 105, "0.000000")
        AddTextColumn("Slope (kHz/s)", "Slope", 105, "0.0")
        AddTextColumn("Chart", "ChartNumber", 58)
        AddTextColumn("CML", "Cml", 70, "0.0")
        AddTextColumn("Io Phase", "IoPhase", 70, "0.0")

        ' Rows are loaded before the DataSource is set, so the grid binds once to a full list.
        For Each item In items
            rows.Add(AnnotationRow.FromAnnotation(item))
        Next
        grid.DataSource = rows

        Dim addButton As New Button With {
            .Text = "Add",
            .Width = 85,
            .Height = 32
        }
        Dim deleteButton As New Button With {
            .Text = "Delete Selected",
            .Width = 125,
            .Height = 32
        }
        Dim saveButton As New Button With {
            .Text = "Save",
            .Width = 90,
            .Height = 32
        }
        Dim closeButton As New Button With {
            .Text = "Close",
            .Width = 90,
            .Height = 32
        }
        ' With right-to-left flow the first control added sits at the right edge, so Close ends up
        ' rightmost and the font button leftmost.
        Dim buttonPanel As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 58,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(10),
            .BackColor = Color.FromArgb(248, 248, 248)
        }
        buttonPanel.Controls.Add(closeButton)
        buttonPanel.Controls.Add(saveButton)
        buttonPanel.Controls.Add(deleteButton)
        buttonPanel.Controls.Add(addButton)
        buttonPanel.Controls.Add(colorButton)
        buttonPanel.Controls.Add(fontButton)

        ' Docked controls are laid out from the last added backwards, so the Fill grid, added
        ' first, takes only the space left after the label and button panel.
        Controls.Add(grid)
        Controls.Add(fileLabel)
        Controls.Add(buttonPanel)

        AddHandler addButton.Click, AddressOf AddRow
        AddHandler deleteButton.Click, AddressOf DeleteRows
        AddHandler saveButton.Click, AddressOf SaveRows
        AddHandler closeButton.Click, Sub() Me.Close()
        AddHandler fontButton.Click, AddressOf SelectFont
        AddHandler colorButton.Click, AddressOf SelectColor
        AddHandler grid.DataError, AddressOf GridDataError
        ' Sets the initial font button text and color button colors from the appearance passed to
        ' the constructor.
        UpdateAppearanceButtons()
    End Sub

    Private Sub SelectFont(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New FontDialog()
            dialog.Font = selectedFont
            dialog.ShowColor = False
            dialog.FontMustExist = True
            ' Cancelling leaves the font unchanged and raises no event.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The previous clone is disposed only after the new clone is stored in selectedFont.
            Dim old = selectedFont
            selectedFont = CType(dialog.Font.Clone(), Font)
            old.Dispose()
        End Using
        UpdateAppearanceButtons()
        RaiseEvent AppearanceChanged(selectedFont, selectedColor)
    End Sub

    Private Sub SelectColor(ByVal sender As Object, ByVal e As EventArgs)
        Using dialog As New ColorDialog()
            dialog.Color = selectedColor
            dialog.FullOpen = True
            ' As with the font, cancelling keeps the old color and skips the event.
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            selectedColor = dialog.Color
        End Using
        UpdateAppearanceButtons()
        RaiseEvent AppearanceChanged(selectedFont, selectedColor)
    End Sub

    Private Sub UpdateAppearanceButtons()
        ' The size uses one optional decimal, e.g. a 9.75 pt font shows as 9.8.
        fontButton.Text = $"Font… ({selectedFont.Name}, {selectedFont.Size:0.#})"
        fontButton.Width = 175
        colorButton.BackColor = selectedColor
        ' GetBrightness gives HSL lightness from 0 to 1; navy (0, 0, 128) scores 0.25 and gets
        ' white text, while light colors at 0.5 or above get black.
        colorButton.ForeColor = If(selectedColor.GetBrightness() < 0.5F, Color.White, Color.Black)
    End Sub

    Private Sub AddTextColumn(ByVal header As String, ByVal propertyName As String, ByVal width As Integer, Optional ByVal format As String = Nothing)
        Dim column As New DataGridViewTextBoxColumn With {
            .HeaderText = header,
            .DataPropertyName = propertyName,
            .Width = width,
            .SortMode = DataGridViewColumnSortMode.Automatic
        }
        ' Columns without a format show the bound value's default string.
        If format IsNot Nothing Then column.DefaultCellStyle.Format = format
        grid.Columns.Add(column)
    End Sub

    Private Sub AddRow(ByVal sender As Object, ByVal e As EventArgs)
        ' New rows start at the current time with the no-slope marker and no stop time, so they
        ' are neither slope nor region until edited; both frequencies start at zero.
        rows.Add(New AnnotationRow With {
            .Annotation = "Annotation",
            .StartTime = Date.Now,
            .Slope = -99999.0
        })
        ' Count - 2 because, with AllowUserToAddRows on, the last grid row is the empty new-row
        ' placeholder and the row just added sits directly above it.
        grid.CurrentCell = grid.Rows(grid.Rows.Count - 2).Cells(0)
        ' Passing True selects the cell's whole text, so typing replaces the placeholder
        ' "Annotation".
        grid.BeginEdit(True)
    End Sub

    Private Sub DeleteRows(ByVal sender As Object, ByVal e As EventArgs)
        ' The new-row placeholder cannot be removed, so it is filtered out. Removing rows from the
        ' highest index down keeps the indices of the rows still waiting from shifting. Each item
        ' is removed from the bound rows list, which drops its grid row; Mono's Rows.RemoveAt would
        ' drop the grid row only, and Save would bring the item back.
        Dim selectedRows = grid.SelectedRows.Cast(Of DataGridViewRow)().
            Where(Function(item) Not item.IsNewRow).OrderByDescending(Function(item) item.Index)
        For Each row In selectedRows
            rows.Remove(CType(row.DataBoundItem, AnnotationRow))
        Next
    End Sub

    Private Sub SaveRows(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Validating and ending the edit push a value still being typed into its bound row
            ' before the rows are converted.
            ValidateChildren()
            grid.EndEdit()
            ' Rows with empty or whitespace-only text are left out of the saved list but remain in
            ' the grid.
            Dim items = rows.Where(Function(row) Not String.IsNullOrWhiteSpace(row.Annotation)).Select(Function(row) row.ToAnnotation()).ToList()
            RaiseEvent AnnotationsSaved(items)
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Invalid Annotation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub GridDataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
        ' Stops the grid from throwing for a value it cannot convert to the column's type and
        ' shows a message in its place.
        e.ThrowException = False
        MessageBox.Show(Me, "That value is not valid for this column.", "Invalid Annotation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

End Class
