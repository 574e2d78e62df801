Partial Public NotInheritable Class RtlWideConfigurationForm
    Inherits Form

    Private ReadOnly tuner As New ComboBox()
    Private ReadOnly gain As New ComboBox()
    Private ReadOnly lowerFrequency As New NumericUpDown()
    Private ReadOnly bandwidth As New ComboBox()
    Private ReadOnly spikeRemoval As New CheckBox()
    Private ReadOnly outputMode As New ComboBox()
    Private ReadOnly channels As New ComboBox()
    Private ReadOnly postFftGain As New NumericUpDown()

End Class
