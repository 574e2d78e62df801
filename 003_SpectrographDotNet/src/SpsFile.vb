''' <summary>
''' Represents a standalone .sps spectrograph file as a whole.
''' Composed of a <see cref="SpsHeader"/> plus user-editable fields
''' and the file position of the binary data payload.
''' </summary>
Public NotInheritable Class SpsFile

    ''' <summary>Full path to the loaded .sps file.</summary>
    Public Property FilePath As String = ""
    ''' <summary>Full path to original spe file upon creation in .sps.</summary>
    Public Property OriginalFilePath As String = ""

    ''' <summary>Binary header structure mirroring the file layout.</summary>
    Public Property Header As New SpsHeader
    ''' <summary>Free-form user notes associated with the file.</summary>
    Public Property Notes As String = ""
    ''' <summary>Additional metadata or comments.</summary>
    Public Property Metadata As String = ""

    ''' <summary>File offset where the binary sweep data begins.</summary>
    Public Property DataOffset As Long
    ''' <summary>Number of samples per sweep buffer.</summary>
    Public Property SweepSize As Integer
    ''' <summary>Total number of sweeps stored in the file.</summary>
    Public Property SweepCount As Long
    ''' <summary>Number of receiver channels (1 or 2).</summary>
    Public Property ReceiverCount As Integer = 1
    ''' <summary>Low frequency end of the sweep band (Hz).</summary>
    Public Property LowFrequencyHz As Double
    ''' <summary>High frequency end of the sweep band (Hz).</summary>
    Public Property HighFrequencyHz As Double
    ''' <summary>ADC resolution value stored per sample.</summary>
    Public Property AdcResolution As Integer = 4095

End Class

''' <summary>
''' Stores the pixel data for a spectrogram to power a graphics contatiner.
''' </summary>
Public NotInheritable Class SpsRenderData

    ''' <summary>Width of the image in pixels.</summary>
    Public Property Width As Integer

    ''' <summary>Height of the image in pixels.</summary>
    Public Property Height As Integer

    ''' <summary>Number of sweeps that each column in the image represents.</summary>
    Public Property SweepsPerColumn As Integer

    ''' <summary>Array of values for Receiver 1.</summary>
    Public Property Receiver1 As Single()

    ''' <summary>Array of values for Receiver 2.</summary>
    Public Property Receiver2 As Single()

End Class
