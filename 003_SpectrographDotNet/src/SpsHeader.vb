''' <summary>
''' Represents the fixed binary header stored inside a .sps file.
''' </summary>
Public NotInheritable Class SpsHeader
    ''' <summary>Firmware/protocol version written into the header.</summary>
    Public Property Version As String = ""
    ''' <summary>Local start time of the sweep set (DateTime.Kind ignored).</summary>
    Public Property StartTime As Date
    ''' <summary>Local finish time of the sweep set (DateTime.Kind ignored).</summary>
    Public Property FinishTime As Date
    ''' <summary>Latitude in decimal degrees (positive = North).</summary>
    Public Property Latitude As Double
    ''' <summary>Longitude in decimal degrees (positive = East).</summary>
    Public Property Longitude As Double
    ''' <summary>Maximum level expected in receiver data.</summary>
    Public Property MaximumValue As Double
    ''' <summary>Minimum level expected in receiver data.</summary>
    Public Property MinimumValue As Double
    ''' <summary>Time zone offset in minutes from UTC.</summary>
    Public Property TimeZoneMinutes As Short
    ''' <summary>Short description of hardware/software source.</summary>
    Public Property Source As String = ""
    ''' <summary>Operator or maintainer name.</summary>
    Public Property Author As String = ""
    ''' <summary>Observer's name or initials.</summary>
    Public Property LocalName As String = ""
    ''' <summary>Location string or identifier.</summary>
    Public Property Location As String = ""
    ''' <summary>Number of receiver channels (ADC channel set - 1 or 2).</summary>
    Public Property Channels As Integer
    ''' <summary>Compression length (1, 2...power of 2, etc.)</summary>
    Public Property NoteLength As Integer
End Class
