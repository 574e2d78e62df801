' Writes an SPS observation's sweeps to a delimited text file, optionally restricted to a crop
' region, a sweep count and a byte budget. Export opens the source and the output, writes optional
' comment metadata and a heading line, then reads one sweep record at a time through
' SpsFileReader. Each sweep becomes one line with an optional timestamp followed by every selected
' receiver's channel values. All lines go through a local writeLine that counts UTF-8 bytes and
' refuses a line that would exceed the budget, so the file ends at the last complete line. Helpers
' map option texts to delimiters, receivers and timestamp formats, and quote fields.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' <summary>Exports an SPS observation to CSV without touching the GUI.</summary>
Public NotInheritable Class CsvExporter
    Public Shared Function Export(info As SpsFile, crop As SpsCropRegion, outputPath As String,
                                  options As CsvExportOptions,
                                  progress As IProgress(Of Integer), cancellationToken As Threading.CancellationToken) As CsvExportResult
        Dim delimiter = DelimiterCharacter(options.DelimiterName)
        Dim firstSweep = If(crop Is Nothing, 0L, crop.FirstSweep)
        Dim sweepCount = If(crop Is Nothing, info.SweepCount, crop.SweepCount)
        Dim firstChannel = If(crop Is Nothing, 0, crop.FirstChannel)
        Dim channelCount = If(crop Is Nothing, info.Header.Channels, crop.ChannelCount)
        ' A sweep limit below 1 is raised to 1.
        If options.LimitSweeps Then sweepCount = Math.Min(sweepCount, Math.Max(1L, options.MaximumSweeps))
        Dim receivers = SelectedReceivers(info, options.ReceiverSelection)
        ' With no size limit the budget is Long.MaxValue, so writeLine never refuses a line.
        Dim limitBytes = If(options.LimitFileSize, Convert.ToInt64(options.MaximumMegabytes * 1024D * 1024D), Long.MaxValue)
        ' No byte-order mark is written, so the bytes counted per line match the file size.
        Dim encoding As New UTF8Encoding(False)
        Dim sweepsWritten = 0L
        Using input As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1024 * 1024, FileOptions.SequentialScan)
            Using output As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None, 1024 * 1024, FileOptions.SequentialScan)
                Using writer As New StreamWriter(output, encoding, 1024 * 1024)
                    Dim written = 0L
                    ' Counts the line plus its newline in the writer's own encoding before
                    ' writing. For example, with a 1 MB budget of 1,048,576 bytes, a line that
                    ' would take the total past that is dropped and reported as False.
                    Dim writeLine = Function(line As String) As Boolean
                                        Dim bytes = encoding.GetByteCount(line & Environment.NewLine)
                                        If written + bytes > limitBytes Then Return False
                                        writer.WriteLine(line) : written += bytes : Return True
                                    End Function
                    If options.IncludeMetadata Then
                        ' If a metadata or heading line does not fit the budget, a fresh
                        ' CsvExportResult is returned without its counts being set.
                        If Not writeLine("# Source=" & Path.GetFileName(IfEmpty(info.OriginalFilePath, info.FilePath))) Then Return New CsvExportResult()
                        If Not writeLine($"# Observatory={info.Header.LocalName}; Location={info.Header.Location}; Channels={channelCount}; Receivers={receivers.Length}") Then Return New CsvExportResult()
                        If Not writeLine($"# FrequencyHz={If(crop Is Nothing, info.LowFrequencyHz, crop.LowFrequencyHz):0.###} to {If(crop Is Nothing, info.HighFrequencyHz, crop.HighFrequencyHz):0.###}") Then Return New CsvExportResult()
                    End If
                    If options.IncludeColumnHeadings Then
                        Dim columns As New List(Of String)
                        If options.IncludeTimestamp Then columns.Add("Timestamp")
                        For Each receiver In receivers
                            ' Headings use mirrored channel indices so that frequency rises left
                            ' to right. For example, with 100 channels, FirstChannel 10 and
                            ' ChannelCount 20, the headings run over indices 70 to 89 while the
                            ' data loop reads raw channels 29 down to 10, and each pair sums to
                            ' 99.
                            For channel = info.Header.Channels - firstChannel - channelCount To info.Header.Channels - firstChannel - 1
                                ' Frequency is interpolated linearly across all channels. Max(1,
                                ' …) avoids dividing by zero when there is only one channel.
                                Dim frequency = info.LowFrequencyHz + channel * (info.HighFrequencyHz - info.LowFrequencyHz) / Math.Max(1, info.Header.Channels - 1)
                                columns.Add($"R{receiver + 1}_{frequency / 1000000.0:0.######}MHz")
                            Next
                        Next
                        If Not writeLine(String.Join(delimiter, columns.Select(Function(text) Quote(text, delimiter)))) Then Return New CsvExportResult()
                    End If
                    Dim buffer(info.SweepSize - 1) As Byte
                    SpsFileReader.SeekToSweep(input, info, firstSweep)
                    For row = 0L To sweepCount - 1
                        cancellationToken.ThrowIfCancellationRequested()
                        SpsFileReader.ReadSweepRecord(input, info, firstSweep + row, buffer)
                        Dim fields As New List(Of String)
                        If options.IncludeTimestamp Then fields.Add(FormatTimestamp(SweepTime(info, firstSweep + row), options.TimestampFormat))
                        For Each receiver In receivers
                            For channel = firstChannel + channelCount - 1 To firstChannel Step -1
                                ' Values are interleaved by receiver, 2 bytes each, with the high
                                ' byte first. For example, channel 5, receiver 1 of 2 gives offset
                                ' (5 × 2 + 1) × 2 = 22, and the value is byte 22 × 256 + byte 23.
                                Dim offset = (channel * info.ReceiverCount + receiver) * 2
                                fields.Add((buffer(offset) * 256 + buffer(offset + 1)).ToString(CultureInfo.InvariantCulture))
                            Next
                        Next
                        ' A refused line ends the loop, so output stops after the last complete
                        ' sweep, and progress still reports 100.
                        If Not writeLine(String.Join(delimiter, fields.Select(Function(text) Quote(text, delimiter)))) Then Exit For
                        sweepsWritten += 1
                        ' Progress is reported on row 0 and every 500th row after it, as a
                        ' percentage of the planned sweeps.
                        If row Mod 500 = 0 AndAlso progress IsNot Nothing Then progress.Report(CInt((row + 1) * 100 \ Math.Max(1L, sweepCount)))
                    Next
                    If progress IsNot Nothing Then progress.Report(100)
                    Return New CsvExportResult With {.SweepsWritten = sweepsWritten, .BytesWritten = written}
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Spreads sweep times evenly between the header's start and finish. For example, 3 sweeps over
    ''' 10 s put index 1 at 5 s. One or zero sweeps return StartTime.
    ''' </summary>
    Private Shared Function SweepTime(info As SpsFile, index As Long) As Date
        If info.SweepCount <= 1 Then Return info.Header.StartTime
        Return info.Header.StartTime.AddTicks(CLng(((info.Header.FinishTime - info.Header.StartTime).Ticks) * (CDbl(index) / CDbl(info.SweepCount - 1))))
    End Function

    Private Shared Function FormatTimestamp(value As Date, formatName As String) As String
        Select Case formatName
            Case "UTC date and time"
                Return value.ToString("yyyy/MM/dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Case "VB/OLE date number"
                Return value.ToOADate().ToString("0.0000000000", CultureInfo.InvariantCulture)
            Case "Unix seconds"
                ' The value is treated as UTC whatever its Kind, then converted through
                ' milliseconds to seconds with three decimals.
                Return (New DateTimeOffset(DateTime.SpecifyKind(value, DateTimeKind.Utc)).ToUnixTimeMilliseconds() / 1000.0).ToString("0.000", CultureInfo.InvariantCulture)
            Case Else
                Return value.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture)
        End Select
    End Function

    Private Shared Function SelectedReceivers(info As SpsFile, selection As String) As Integer()
        ' A single-receiver file always yields index 0. Any text other than "Receiver 1" or
        ' "Receiver 2" selects every receiver.
        If info.ReceiverCount = 1 OrElse selection = "Receiver 1" Then Return {0}
        If selection = "Receiver 2" Then Return {1}
        Return Enumerable.Range(0, info.ReceiverCount).ToArray()
    End Function

    Private Shared Function DelimiterCharacter(name As String) As Char
        Select Case name
            Case "Tab" : Return ControlChars.Tab
            Case "Semicolon" : Return ";"c
            Case "Space" : Return " "c
            Case Else : Return ","c
        End Select
    End Function

    Private Shared Function Quote(value As String, delimiter As Char) As String
        Dim quoteChar As Char = """"c
        ' A field is quoted only if it contains the delimiter, a double quote, CR or LF. Embedded
        ' quotes are doubled, so a"b becomes "a""b".
        If value.IndexOfAny(New Char() {delimiter, quoteChar, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return value
        Return quoteChar & value.Replace(quoteChar.ToString(), New String(quoteChar, 2)) & quoteChar
    End Function
End Class

Friend Module CsvStringHelpers
    ''' <summary>
    ''' A value that is whitespace-only is treated as empty and replaced by the fallback.
    ''' </summary>
    Public Function IfEmpty(value As String, fallback As String) As String
        If Not String.IsNullOrWhiteSpace(value) Then Return value
        Return fallback
    End Function
End Module
