' Modal dialog that returns one annotation label, taken either from a preset button or from the
' custom text box. Only Accept sets SelectedAnnotation and the OK result. Cancel leaves the
' property Nothing and the result Cancel, so callers should check DialogResult before reading the
' label.
Imports System.Drawing

Public Class AnnotationPickerForm
    Inherits Form

    Private ReadOnly customText As New TextBox()

    Private _selectedAnnotation As String

    ''' <summary>
    ''' The private setter means only Accept can assign the label.
    ''' </summary>
    Public Property SelectedAnnotation As String
        Get
            Return _selectedAnnotation
        End Get
        Private Set(value As String)
            _selectedAnnotation = value
        End Set
    End Property

    Public Sub New()
        Text = "Add Annotation"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = False
        ClientSize = New Size(420, 310)

        Dim prompt As New Label With {.Text = "Choose a label or enter a custom annotation", .AutoSize = True, .Location = New Point(16, 15)}
        Dim labels = New String() {"L-burst", "S-burst", "N-Event", "Solar Type III", "Solar Type II"}
        Dim buttons As New FlowLayoutPanel With {.Location = New Point(16, 45), .Size = New Size(388, 155)}
        buttons.AutoScroll = True
        For Each label In labels
            Dim button As New Button()
            button.Text = label
            button.Width = 178
            button.Height = 36
            button.Tag = label
            ' The Tag carries the label text, so the shared handler reads it back from the sender
            ' instead of capturing the loop variable.
            AddHandler button.Click, Sub(sender, e) Accept(CStr(CType(sender, Button).Tag))
            buttons.Controls.Add(button)
        Next

        customText.Location = New Point(16, 220)
        customText.Width = 286

        Dim useCustom As New Button With {.Text = "Use Custom", .Location = New Point(310, 218), .Size = New Size(94, 30)}
        AddHandler useCustom.Click, Sub() Accept(customText.Text.Trim())

        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(310, 263), .Size = New Size(94, 30)}

        Controls.AddRange(New Control() {prompt, buttons, customText, useCustom, cancel})
        ' Pressing Enter anywhere in the dialog submits the custom text.
        AcceptButton = useCustom
    End Sub

    Private Sub Accept(value As String)
        ' Blank or whitespace-only input is ignored and the dialog stays open, so an empty custom
        ' box does nothing.
        If String.IsNullOrWhiteSpace(value) Then Return
        SelectedAnnotation = value
        ' Setting DialogResult already ends a modal ShowDialog; Close also ends the form when it
        ' is shown modelessly.
        DialogResult = DialogResult.OK
        Close()
    End Sub
End Class
