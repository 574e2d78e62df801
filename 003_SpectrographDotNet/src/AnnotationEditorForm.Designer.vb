Option Strict On
Option Explicit On

Partial Class AnnotationEditorForm
    Inherits Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then selectedFont?.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private ReadOnly grid As New DataGridView()
    Private ReadOnly fontButton As New Button With {
        .Text = "Font…",
        .Width = 85,
        .Height = 32
    }
    Private ReadOnly colorButton As New Button With {
        .Text = "Font Color…",
        .Width = 100,
        .Height = 32
    }

End Class
