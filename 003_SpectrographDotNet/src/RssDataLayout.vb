Imports System.Globalization

'''<summary>
'''Lays out how the spectrograph organises data in the file system. Captures
'''are stored in an observation directory under the data root, and the
'''status/history files kept for each piece of equipment are in the
'''equipment directory that contains that observation directory.
'''</summary>
Public NotInheritable Class RssDataLayout

    ''' <summary>
    ''' The root directory under which all files are stored.
    ''' </summary>
    Public Shared Function RootDirectory(options As SpectrographOptions) As String

        ' A relative DataDirectory is resolved against the current working directory.
        If options IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(options.DataDirectory) Then Return IO.Path.GetFullPath(options.DataDirectory)

        Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "SpecData")
    End Function

    ''' <summary>
    ''' Returns the observation directory for a run beginning at the given
    ''' time for the given observatory and equipment, laid out as
    ''' root/observatory-equipment/year/yyMM/yyMMdd. The directory is created.
    ''' </summary>
    Public Shared Function ObservationDirectory(options As SpectrographOptions,
                                                observationTime As Date,
                                                observatory As String,
                                                equipment As String) As String
        ' For example, " Mt Obs " with no equipment gives "MtObs-receiver".
        Dim equipmentName As String = $"{CleanSegment(observatory, "unknown")}-{CleanSegment(equipment, "receiver")}"
        ' Invariant culture keeps the folder names as Gregorian year and month numbers,
        ' whatever the user's culture. The time is used as given, with no UTC conversion.
        Dim fullName As String = IO.Path.Combine(RootDirectory(options),
                                               equipmentName,
                                               observationTime.ToString("yyyy", CultureInfo.InvariantCulture),
                                               observationTime.ToString("yyMM", CultureInfo.InvariantCulture),
                                               observationTime.ToString("yyMMdd", CultureInfo.InvariantCulture))

        IO.Directory.CreateDirectory(fullName)

        Return fullName
    End Function

    ''' <summary>
    ''' Returns the equipment directory (which holds status and history files)
    ''' for the given observatory and equipment. The directory is created.
    ''' </summary>
    Public Shared Function EquipmentDirectory(options As SpectrographOptions,
                                              observatory As String,
                                              equipment As String) As String
        ' This name must match the one built in ObservationDirectory, or observation folders
        ' no longer sit under their equipment folder.
        Dim equipmentName As String = $"{CleanSegment(observatory, "unknown")}-{CleanSegment(equipment, "receiver")}"
        Dim fullName As String = IO.Path.Combine(RootDirectory(options), equipmentName)

        IO.Directory.CreateDirectory(fullName)

        Return fullName
    End Function

    ''' <summary>
    ''' The fallback applies only to blank input. A value made only of invalid characters or
    ''' dots, such as "&lt;&gt;", still cleans to an empty segment.
    ''' </summary>
    Private Shared Function CleanSegment(value As String, fallback As String) As String
        Dim segment As String = If(value, "").Trim

        If segment.Length = 0 Then segment = fallback

        For Each invalidCharacter As Char In IO.Path.GetInvalidFileNameChars
            segment = segment.Replace(invalidCharacter, "_"c)
        Next

        segment = String.Concat(segment.Where(Function(character) Not Char.IsWhiteSpace(character)))

        ' Trimming dots keeps a segment from becoming "." or "..", which would name the
        ' current or parent folder.
        Return segment.Trim("_"c, "."c, " "c)
    End Function

End Class
