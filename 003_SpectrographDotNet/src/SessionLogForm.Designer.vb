Partial Public Class SessionLogForm
    Inherits Form

    Private ReadOnly logText As New RichTextBox()
End Class
