Partial Public NotInheritable Class SkyPipeExportForm
    Inherits Form

    Private ReadOnly averageCheck As New CheckBox()
    Private ReadOnly selectionType As New ComboBox()
    Private ReadOnly selectedValueControl As New NumericUpDown()
    Private ReadOnly receiverChoice As New ComboBox()
End Class
