' Writes a spectrograph recording file while sweeps arrive. The constructor writes a fixed binary
' header and a notes block of padded key/value metadata, then each Append adds one sweep record at
' the end of the file. The finish time, the sweep count and two clock message slots cannot be
' known up front. They are rewritten in place by seeking to byte offsets computed once in the
' constructor, then seeking back to the end. One lock object serialises every write, so sweeps,
' clock messages, snapshots and disposal may come from different threads, and Dispose writes the
' final finish time and sweep count before closing.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public NotInheritable Class LiveSpsRecorder
    Implements IDisposable
    ''' <summary>
    ''' Byte offset of the second date in the header: 10 bytes of version string plus the 8-byte
    ''' start time give 18, and that date is rewritten with the latest sweep time.
    ''' </summary>
    Private Const FinishTimeOffset As Long = 18

    ''' <summary>
    ''' Position and fixed byte width of a value slot that can be overwritten after the header is
    ''' written. Inside a NotesLayout the offset is a character index into the notes text, while in
    ''' mutableMetadata it is an absolute file position.
    ''' </summary>
    Private NotInheritable Class MetadataField
        Public Property FileOffset As Long
        Public Property Width As Integer
    End Class

    ''' <summary>
    ''' Result of BuildNotes: the full notes text plus the slots of the fields marked mutable, keyed
    ''' case-insensitively.
    ''' </summary>
    Private NotInheritable Class NotesLayout
        Public Property Text As String = ""
        Public ReadOnly Fields As New Dictionary(Of String, MetadataField)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private ReadOnly stream As FileStream
    Private ReadOnly writer As BinaryWriter
    Private ReadOnly channelCount As Integer
    Private ReadOnly receiverCount As Integer
    ''' <summary>
    ''' Written as the finish time; it starts at startTime and then follows the ReceivedUtc of the
    ''' latest appended sweep.
    ''' </summary>
    Private lastFinishTime As Date
    Private disposed As Boolean
    Private sweepTotal As Long
    Private ReadOnly gate As New Object
    ''' <summary>
    ''' Absolute file positions of the SWEEPS, CLOCKMSG1 and CLOCKMSG2 value slots, filled in the
    ''' constructor from the notes layout.
    ''' </summary>
    Private ReadOnly mutableMetadata As New Dictionary(Of String, MetadataField)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(filePath As String, preamble As RssPreamble, options As SpectrographOptions, startTime As Date, Optional observationNotes As String = "",
                   Optional colorGain1 As Double = 1.0, Optional colorOffset1 As Double = 0.0, Optional colorGain2 As Double = 1.0, Optional colorOffset2 As Double = 0.0)
        Me.FilePath = filePath
        Me.channelCount = preamble.ChannelCount
        Me.receiverCount = preamble.ReceiverCount
        Me.lastFinishTime = startTime

        ' The notes layout and its offsets are computed before the file is opened, so a failure
        ' here leaves no file behind.
        Dim layout As NotesLayout = BuildNotes(preamble, options, observationNotes, colorGain1, colorOffset1, colorGain2, colorOffset2)
        Dim encodedNotes = Text.Encoding.GetEncoding(28591).GetBytes(layout.Text)
        For Each pair In layout.Fields
            ' Layout offsets count characters from the start of the notes text, so the Latin-1
            ' bytes before each one give its place (a surrogate pair may become one byte), and
            ' 156 is the header size before it (10+8+8+8+8+8+8+2+10+20+20+40+2+4).
            Me.mutableMetadata(pair.Key) = New MetadataField With {.FileOffset = 156 + Text.Encoding.GetEncoding(28591).GetByteCount(layout.Text.Substring(0, CInt(pair.Value.FileOffset))), .Width = pair.Value.Width}
        Next
        ' FileMode.CreateNew makes the constructor throw if the path already exists instead of
        ' overwriting a recording; FileShare.Read lets other processes read the file while it
        ' grows.
        Me.stream = New FileStream(filePath, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read, 1024 * 1024, FileOptions.SequentialScan)
        ' leaveOpen keeps the stream alive when the writer is disposed; Dispose closes both
        ' explicitly.
        Me.writer = New BinaryWriter(Me.stream, Text.Encoding.GetEncoding(28591), leaveOpen:=True)

        WriteFixedString(Me.writer, "2.9", 10)
        ' The start time is written twice: the second copy, at FinishTimeOffset, serves as the
        ' finish time and is overwritten by UpdateFinishTime.
        Me.writer.Write(startTime.ToOADate())
        Me.writer.Write(startTime.ToOADate())
        ' Latitude or longitude text that does not parse is stored as 0 by ParseNumber.
        Me.writer.Write(ParseNumber(options.Latitude))
        Me.writer.Write(ParseNumber(options.Longitude))
        Me.writer.Write(CDbl(preamble.MaximumValue))
        Me.writer.Write(0.0)
        Me.writer.Write(ParseTimeZoneMinutes(options.TimeZone))
        WriteFixedString(Me.writer, options.ReceiverName, 10)
        WriteFixedString(Me.writer, options.Observer, 20)
        WriteFixedString(Me.writer, options.ObservatoryName, 20)
        WriteFixedString(Me.writer, options.Location, 40)
        ' The channel count is stored as 16 bits, then the notes byte length as a 32-bit integer,
        ' then the notes bytes; sweep records begin right after.
        Me.writer.Write(CShort(Me.channelCount))
        Me.writer.Write(encodedNotes.Length)
        Me.writer.Write(encodedNotes)
        Me.writer.Flush()
    End Sub

    Public ReadOnly Property FilePath As String

    Public ReadOnly Property SweepCount As Long
        Get
            Return sweepTotal
        End Get
    End Property

    ''' <summary>
    ''' Overwrites one of the two 512-byte clock message slots, padded with spaces or cut to 512
    ''' bytes. The index is checked before taking the lock, and after disposal the call is silently
    ''' ignored. Both writer and stream are flushed so readers of the shared file see the message at
    ''' once.
    ''' </summary>
    Public Sub SetClockMessage(index As Integer, message As String)
        If index < 1 OrElse index > 2 Then Throw New ArgumentOutOfRangeException(NameOf(index))
        SyncLock Me.gate
            If Me.disposed Then Return
            Me.WriteMutableMetadata("CLOCKMSG" & index.ToString(CultureInfo.InvariantCulture), message)
            Me.writer.Flush()
            Me.stream.Flush()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rewrites finish time and sweep count and passes buffered data to the operating system
    ''' without forcing it to the physical disk, unlike the every-100-sweeps update in Append.
    ''' </summary>
    Public Sub FlushSnapshot()
        SyncLock Me.gate
            If Me.disposed Then Return
            Me.UpdateFinishTime(flushToDisk:=False)
            Me.stream.Flush()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends one sweep record at the current end of the file. Unlike the other public methods it
    ''' throws once disposed, and it rejects sweeps whose receiver or channel counts differ from the
    ''' preamble given to the constructor.
    ''' </summary>
    Public Sub Append(sweep As RssSweepEventArgs)
        SyncLock Me.gate
            If Me.disposed Then Throw New ObjectDisposedException(NameOf(LiveSpsRecorder))
            If sweep.ReceiverValues.Length <> Me.receiverCount Then Throw New InvalidDataException("The live receiver count changed during recording.")
            ' Channels run from the highest index down. Within each channel there is one 16-bit
            ' big-endian value per receiver, e.g. 0x1234 becomes 0x12, 0x34. Two receivers and 400
            ' channels give 1600 bytes plus the 0xFE 0xFE terminator. Every receiver's length is
            ' checked before the first byte is written, so a rejected sweep leaves no part record.
            For receiver = 0 To Me.receiverCount - 1
                If sweep.ReceiverValues(receiver).Length <> Me.channelCount Then
                    Throw New InvalidDataException("The live channel count changed during recording.")
                End If
            Next
            For channel = Me.channelCount - 1 To 0 Step -1
                For receiver = 0 To Me.receiverCount - 1
                    Dim rawValue = sweep.ReceiverValues(receiver)(channel)
                    Me.writer.Write(CByte(rawValue >> 8))
                    Me.writer.Write(CByte(rawValue And &HFF))
                Next
            Next
            Me.writer.Write(CByte(&HFE))
            Me.writer.Write(CByte(&HFE))
            Me.sweepTotal += 1
            Me.lastFinishTime = sweep.ReceivedUtc
            ' At sweep totals 100, 200, 300 and so on the header is refreshed and forced to disk,
            ' so between these updates the header on disk can lag the written sweeps by up to 99.
            If Me.sweepTotal Mod 100 = 0 Then Me.UpdateFinishTime(flushToDisk:=True)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Flushing first makes the stream position include every byte already written, so the saved
    ''' position is the true end of data. After patching the header slots it seeks back there, so
    ''' the next sweep is appended rather than written over the header. Callers hold the lock.
    ''' </summary>
    Private Sub UpdateFinishTime(flushToDisk As Boolean)
        Me.writer.Flush()
        Dim position = Me.stream.Position
        Me.stream.Position = FinishTimeOffset
        Me.writer.Write(Me.lastFinishTime.ToOADate())
        ' Written as invariant text into its 24-byte slot, e.g. 1234 becomes "1234" followed by 20
        ' spaces.
        Me.WriteMutableMetadata("SWEEPS", Me.sweepTotal)
        Me.writer.Flush()
        Me.stream.Position = position
        If flushToDisk Then Me.stream.Flush(flushToDisk:=True)
    End Sub

    ''' <summary>
    ''' Keys without a slot are ignored. The value is converted with the invariant culture and
    ''' written through WriteFixedString, so it never spills past its slot width, and the stream
    ''' position is restored afterwards; the caller flushes.
    ''' </summary>
    Private Sub WriteMutableMetadata(key As String, value As Object)
        Dim field As MetadataField = Nothing
        If Me.mutableMetadata.TryGetValue(key, field) Then
            Dim position = Me.stream.Position
            Me.stream.Position = field.FileOffset
            WriteFixedString(Me.writer, Convert.ToString(value, CultureInfo.InvariantCulture), field.Width)
            Me.stream.Position = position
        End If
    End Sub

    ''' <summary>
    ''' Builds the observation notes (or a default line), a CRLF, then a block opened by "*[[*" and
    ''' closed by "*]]*" in which every entry ends with the character ÿ. Each entry is a key
    ''' followed directly by its value padded to a fixed width. That way the later in-place rewrites
    ''' of SWEEPS and the clock messages never change the text length.
    ''' </summary>
    Private Shared Function BuildNotes(preamble As RssPreamble, options As SpectrographOptions, observationNotes As String,
                                       colorGain1 As Double, colorOffset1 As Double,
                                       colorGain2 As Double, colorOffset2 As Double) As NotesLayout
        Dim notes = If(String.IsNullOrWhiteSpace(observationNotes), "Live data collected by CaldaTra Spectrograph .NET", observationNotes.Trim() & vbCrLf & "Received and recorded by CaldaTra Spectrograph .NET")
        Dim layout As New NotesLayout
        Dim text As New StringBuilder(notes & vbCrLf & "*[[*")
        Dim addField As Action(Of String, String, Integer, Boolean) = Sub(key, value, width, mutable)
                                                                          text.Append(key)
                                                                          Dim valueStart = text.Length
                                                                          text.Append(FitField(value, width)).Append("ÿ"c)
                                                                          ' valueStart is the character index just after the
                                                                          ' key; the constructor turns it into a file
                                                                          ' position.
                                                                          If mutable Then layout.Fields(key) = New MetadataField With {.FileOffset = valueStart, .Width = width}
                                                                      End Sub
        text.Append("Logged Using UT").Append("ÿ"c)
        addField("METADATAVERSION", "RSS-FIXED-1", 16, False)
        addField("LOWF", Math.Round(preamble.LowFrequencyHz).ToString(CultureInfo.InvariantCulture), 24, False)
        addField("HIF", Math.Round(preamble.HighFrequencyHz).ToString(CultureInfo.InvariantCulture), 24, False)
        addField("ADCRES", preamble.MaximumValue.ToString(CultureInfo.InvariantCulture), 10, False)
        addField("STEPS", preamble.ChannelCount.ToString(CultureInfo.InvariantCulture), 10, False)
        ' Starts as "0" and is rewritten by UpdateFinishTime as sweeps accumulate.
        addField("SWEEPS", "0", 24, True)
        addField("DUALSPECFILE", If(preamble.ReceiverCount = 2, "TRUE", "FALSE"), 8, False)
        addField("RCVR", ReceiverCode(options.ReceiverName).ToString(CultureInfo.InvariantCulture), 8, False)
        addField("RECEIVERNAME", options.ReceiverName, 64, False)
        addField("BANNER0", options.BannerText1, 1024, False)
        addField("BANNER1", options.BannerText2, 1024, False)
        addField("ANTENNATYPE", options.Antenna, 128, False)
        addField("ANTENNAAZIMUTH", options.AntennaAzimuth.ToString(CultureInfo.InvariantCulture), 24, False)
        addField("ANTENNAELEVATION", options.AntennaElevation.ToString(CultureInfo.InvariantCulture), 24, False)
        addField("ANTENNAPOLARIZATION0", options.Polarization1, 32, False)
        ' Second-receiver fields hold only spaces for single-receiver recordings.
        addField("ANTENNAPOLARIZATION1", If(preamble.ReceiverCount = 2, options.Polarization2, ""), 32, False)
        addField("COLORFILE", IO.Path.GetFileName(options.ColorFilePath), 260, False)
        addField("COLOROFFSET0", colorOffset1.ToString(CultureInfo.InvariantCulture), 32, False)
        addField("COLOROFFSET1", If(preamble.ReceiverCount = 2, colorOffset2.ToString(CultureInfo.InvariantCulture), ""), 32, False)
        addField("COLORGAIN0", colorGain1.ToString(CultureInfo.InvariantCulture), 32, False)
        addField("COLORGAIN1", If(preamble.ReceiverCount = 2, colorGain2.ToString(CultureInfo.InvariantCulture), ""), 32, False)
        addField("CORRECTIONFILENAME", If(options.UseCorrection, IO.Path.GetFileName(options.CorrectionFilePath), ""), 260, False)
        addField("EMAIL", options.EmailAddress, 256, False)
        For clockIndex = 1 To 2
            addField("CLOCKMSG" & clockIndex.ToString(CultureInfo.InvariantCulture), "", 512, True)
        Next
        text.Append("*]]*")
        layout.Text = text.ToString()
        Return layout
    End Function

    ''' <summary>
    ''' Turns any value into exactly width characters. ÿ, CR and LF become spaces so a value cannot
    ''' end its entry or break a line, then the text is cut or right-padded; e.g. ("abc", 5) gives
    ''' "abc  " and Nothing gives five spaces.
    ''' </summary>
    Private Shared Function FitField(value As String, width As Integer) As String
        Dim text = If(value, "").Replace("ÿ", " ").Replace(vbCr, " ").Replace(vbLf, " ")
        If text.Length > width Then text = text.Substring(0, width)
        Return text.PadRight(width)
    End Function

    ''' <summary>
    ''' The first matching substring wins, so order matters: a name containing both "12" and
    ''' "Network" gets 6, not 7. Names matching nothing get 1.
    ''' </summary>
    Private Shared Function ReceiverCode(name As String) As Integer
        If name.IndexOf("RX888", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 11
        If name.IndexOf("SDR-14", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 2
        If name.IndexOf("12", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 6
        If name.IndexOf("Network", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 7
        If name.IndexOf("RTL Wide", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 9
        If name.IndexOf("SDRPlay", StringComparison.OrdinalIgnoreCase) >= 0 Then Return 10
        Return 1
    End Function

    ''' <summary>
    ''' A failed parse leaves result at 0, so missing or malformed text gives 0.
    ''' </summary>
    Private Shared Function ParseNumber(text As String) As Double
        Dim result As Double
        Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, result)
        Return result
    End Function

    ''' <summary>
    ''' Converts an offset in hours to whole minutes, e.g. "-5.5" gives -330. Text that does not
    ''' parse gives 0, and the result is clamped to the Int16 range before conversion.
    ''' </summary>
    Private Shared Function ParseTimeZoneMinutes(text As String) As Short
        Dim offsetHours As Double
        If Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, offsetHours) Then Return 0
        Return CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(offsetHours * 60.0))))
    End Function

    ''' <summary>
    ''' Writes exactly length bytes: the Latin-1 encoding of value cut at length, or padded with
    ''' spaces (byte 32); Nothing becomes all spaces.
    ''' </summary>
    Private Shared Sub WriteFixedString(output As BinaryWriter, value As String, length As Integer)
        Dim encoded = Text.Encoding.GetEncoding(28591).GetBytes(If(value, ""))
        Dim buffer(length - 1) As Byte
        For index = 0 To length - 1
            buffer(index) = If(index < encoded.Length, encoded(index), CByte(32))
        Next
        output.Write(buffer)
    End Sub

    ''' <summary>
    ''' disposed is set before the final header update, so a repeated call returns at once. The
    ''' Finally closes writer and stream even if that update throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Me.gate
            If Me.disposed Then Return
            Me.disposed = True
            Try
                Me.UpdateFinishTime(flushToDisk:=True)
            Finally
                Me.writer.Dispose()
                Me.stream.Dispose()
            End Try
        End SyncLock
    End Sub
End Class
