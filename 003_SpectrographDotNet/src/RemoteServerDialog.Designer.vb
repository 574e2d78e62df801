Partial Public Class RemoteServerDialog
    Inherits System.Windows.Forms.Form

    Private ReadOnly publishedList As New ListView
    Private ReadOnly privateAddress As New ComboBox
    Private ReadOnly statusLabel As New Label
    Private ReadOnly connectButton As New Button
    Private ReadOnly refreshButton As New Button
    Private ReadOnly editPrivateButton As New Button
End Class
