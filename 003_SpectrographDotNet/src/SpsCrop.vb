' Distinguishes command frames (0) from sweep frames (1).
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Text

''' <summary>
''' Region of an SPC Spectrum Processing System (.sps) file to be cropped.
''' </summary>
Public NotInheritable Class SpsCropRegion
  Public Property FirstSweep As Long
  Public Property SweepCount As Long
  Public Property FirstChannel As Integer
  Public Property ChannelCount As Integer
  Public Property HighFrequencyHz As Double
  Public Property LowFrequencyHz As Double
End Class

''' <summary>
''' Utilities for cropping and saving SPC Spectrum Processing System (.sps) files.
''' </summary>
Public NotInheritable Class SpsFileWriter
  ''' <summary>
  ''' Calculates the sweeps and channels of an SPC file that lie within the
  ''' visible region of the spectrogram.
  ''' </summary>
  ''' <param name="info">SPC file to be cropped</param>
  ''' <param name="view">Visible region, in sweeps and MHz</param>
  Public Shared Function CalculateCrop(info As SpsFile, view As RectangleF) As SpsCropRegion
    ' Floors the view's left edge and clamps it into 0..SweepCount-1, so a left edge of 10.4
    ' starts at sweep 10.
    Dim firstSweep As Long = Math.Max(0L, Math.Min(info.SweepCount - 1L, CLng(Math.Floor(view.Left))))
    ' The last kept sweep is ceiling(Right)-1, so a view ending at 20.0 keeps sweep 19 and one
    ' ending at 20.2 keeps sweep 20. It never falls below firstSweep, so at least one sweep is
    ' kept.
    Dim lastSweep As Long = Math.Max(firstSweep, Math.Min(info.SweepCount - 1L, CLng(Math.Ceiling(view.Right)) - 1L))
    Dim firstChannel As Integer = 0
    Dim lastChannel As Integer = info.Header.Channels - 1
    Dim highHz As Double = info.HighFrequencyHz
    Dim lowHz As Double = info.LowFrequencyHz
    ' Frequencies are cropped only when the file spans a positive range with two or more channels.
    ' Otherwise all channels and the original frequencies are kept, which also avoids a zero
    ' channel step.
    If highHz > lowHz AndAlso info.Header.Channels > 1 Then
      ' The view's vertical edges are in MHz, and Bottom is taken as the high-frequency edge.
      Dim viewHighHz As Double = Math.Min(highHz, view.Bottom * 1000000.0)
      Dim viewLowHz As Double = Math.Max(lowHz, view.Top * 1000000.0)
      ' Channel i lies at highHz - i * step, so channel 0 is the highest frequency.
      Dim channelStepHz As Double = (highHz - lowHz) / (info.Header.Channels - 1)
      ' Ceiling keeps the first channel at or below the view's high edge. For example, 100 to 10
      ' MHz over 91 channels gives a 1 MHz step, and a view top of 50.5 MHz gives 49.5, rounded up
      ' to channel 50.
      firstChannel = Math.Max(0, Math.Min(info.Header.Channels - 1, CInt(Math.Ceiling((highHz - viewHighHz) / channelStepHz))))
      ' Floor keeps the last channel at or above the low edge. With the same example, a view low
      ' of 20.5 MHz gives 79.5, rounded down to channel 79.
      lastChannel = Math.Max(firstChannel, Math.Min(info.Header.Channels - 1, CInt(Math.Floor((highHz - viewLowHz) / channelStepHz))))
      ' Recomputes the kept edge frequencies from the channel indices, giving 50 MHz and 21 MHz in
      ' the example above.
      highHz = info.HighFrequencyHz - firstChannel * channelStepHz
      lowHz = info.HighFrequencyHz - lastChannel * channelStepHz
    End If
    Return New SpsCropRegion() With {
      .FirstSweep = firstSweep,
      .SweepCount = lastSweep - firstSweep + 1L,
      .FirstChannel = firstChannel,
      .ChannelCount = lastChannel - firstChannel + 1,
      .HighFrequencyHz = highHz,
      .LowFrequencyHz = lowHz
    }
  End Function

  ''' <summary>
  ''' Saves the requested crop of an SPC Spectrum Processing System file to a
  ''' new .sps file. The voltage at each spectrogram pixel is identical to that
  ''' in the original file, but the requested time and frequency ranges may be
  ''' smaller.
  ''' </summary>
  ''' <param name="info">SPC file to be cropped</param>
  ''' <param name="crop">Crop region to be saved</param>
  ''' <param name="outputPath">Path to the file to be written</param>
  ''' <param name="progress">Progress reporting interface</param>
  ''' <param name="cancellationToken">Cancellation token used to enable terminating the write process early</param>
  Public Shared Sub SaveCrop(info As SpsFile, crop As SpsCropRegion,
                             outputPath As String, progress As IProgress(Of Integer),
                             cancellationToken As System.Threading.CancellationToken)
    ' Times are interpolated linearly by sweep index. For example, 1000 sweeps over 1000 s with
    ' FirstSweep 100 and SweepCount 200 give start +100 s and finish +300 s.
    Dim duration As TimeSpan = info.Header.FinishTime - info.Header.StartTime
    Dim startTime As Date = info.Header.StartTime +
      TimeSpan.FromTicks(CLng(duration.Ticks * (crop.FirstSweep / info.SweepCount)))
    Dim finishTime As Date = info.Header.StartTime +
      TimeSpan.FromTicks(CLng(duration.Ticks *
                        ((crop.FirstSweep + crop.SweepCount) / info.SweepCount)))

    ' The clauses embedded in the notes are rewritten to match the cropped size; CInt rounds the
    ' frequencies to whole Hz.
    Dim newMetadata As String = info.Notes
    newMetadata = UpdateMetadata(newMetadata, "SWEEPS", crop.SweepCount.ToString(Globalization.CultureInfo.InvariantCulture))
    newMetadata = UpdateMetadata(newMetadata, "STEPS", crop.ChannelCount.ToString(Globalization.CultureInfo.InvariantCulture))
    newMetadata = UpdateMetadata(newMetadata, "HIF", CInt(crop.HighFrequencyHz).ToString(Globalization.CultureInfo.InvariantCulture))
    newMetadata = UpdateMetadata(newMetadata, "LOWF", CInt(crop.LowFrequencyHz).ToString(Globalization.CultureInfo.InvariantCulture))
    ' The header records the encoded byte count, which equals the character count in this
    ' single-byte encoding.
    Dim noteBytes() As Byte = Encoding.GetEncoding(28591).GetBytes(newMetadata)

    ' One full sweep record is read into this buffer, which is reused for every sweep.
    Dim sweepBytes(0 To info.SweepSize - 1) As Byte
    ' Each channel holds two bytes per receiver. With 2 receivers and FirstChannel 50, the slice
    ' starts at byte 200.
    Dim bytesPerChannel As Integer = info.ReceiverCount * 2

    Using inputStream As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read,
                                        FileShare.Read, 1024 * 1024, FileOptions.SequentialScan)
      Using outputStream As New FileStream(outputPath, FileMode.Create, FileAccess.Write,
                                           FileShare.None, 1024 * 1024, FileOptions.SequentialScan)
        ' leaveOpen is True so disposing the writer flushes it without closing outputStream, which
        ' the enclosing Using closes.
        Using writer As New BinaryWriter(outputStream, Encoding.GetEncoding(28591), True)
          ' The header carries the cropped channel count and the note length, and the notes must
          ' follow it before any sweep data.
          WriteHeader(writer, info.Header, startTime, finishTime, crop.ChannelCount, noteBytes.Length)
          writer.Write(noteBytes)

          ' Positions the input at the first cropped sweep before records are read in order.
          SpsFileReader.SeekToSweep(inputStream, info, crop.FirstSweep)
          For sweep As Long = 0 To crop.SweepCount - 1
            ' Cancellation is checked once per sweep. It throws out of the loop, leaving whatever
            ' was already written in the output file, which FileMode.Create truncated when it was
            ' opened.
            cancellationToken.ThrowIfCancellationRequested()
            SpsFileReader.ReadSweepRecord(inputStream, info, crop.FirstSweep + sweep, sweepBytes)
            ' Writes only the cropped channel slice of this sweep.
            writer.Write(sweepBytes, crop.FirstChannel * bytesPerChannel, crop.ChannelCount * bytesPerChannel)
            ' Two bytes of value 254 follow every written sweep slice.
            writer.Write(CByte(254))
            writer.Write(CByte(254))
            ' Reports progress every 500 sweeps as an integer percentage. For example, sweep 500
            ' of 2000 reports 501 * 100 \ 2000 = 25.
            If sweep Mod 500 = 0 AndAlso progress IsNot Nothing Then progress.Report(CInt((sweep + 1) * 100 \ crop.SweepCount))
          Next
        End Using
      End Using
    End Using
    ' A final 100 is reported after the streams are closed.
    If progress IsNot Nothing Then progress.Report(100)
  End Sub

  ''' <summary>
  ''' Field order and widths define the header layout: dates are written as OLE Automation doubles,
  ''' the channel count as Int16 and the note length as Int32.
  ''' </summary>
  Private Shared Sub WriteHeader(writer As BinaryWriter, header As SpsHeader,
                                 startTime As Date, finishTime As Date,
                                 channels As Integer, noteLength As Integer)
    WriteFixedString(writer, header.Version, 10)
    writer.Write(startTime.ToOADate())
    writer.Write(finishTime.ToOADate())
    writer.Write(header.Latitude)
    writer.Write(header.Longitude)
    writer.Write(header.MaximumValue)
    writer.Write(header.MinimumValue)
    writer.Write(header.TimeZoneMinutes)
    WriteFixedString(writer, header.Source, 10)
    WriteFixedString(writer, header.Author, 20)
    WriteFixedString(writer, header.LocalName, 20)
    WriteFixedString(writer, header.Location, 40)
    writer.Write(CShort(channels))
    writer.Write(noteLength)
  End Sub

  ''' <summary>
  ''' Truncates or space-pads the text to exactly length bytes; Nothing becomes all spaces.
  ''' </summary>
  Private Shared Sub WriteFixedString(writer As BinaryWriter, value As String, length As Integer)
    Dim bytes() As Byte = Encoding.GetEncoding(28591).GetBytes(If(value, ""))
    Dim fixedBytes(0 To length - 1) As Byte
    For i As Integer = 0 To Math.Min(length, bytes.Length) - 1
      fixedBytes(i) = bytes(i)
    Next
    For i As Integer = Math.Min(length, bytes.Length) To length - 1
      fixedBytes(i) = CByte(AscW(" "c))
    Next
    writer.Write(fixedBytes)
  End Sub

  ''' <summary>
  ''' Edits the clause block between "*[[*" (or "*[[") and "*]]*" (or "]]*"), whose clauses are
  ''' separated by ChrW(255). The first clause that starts with key, ignoring case and leading
  ''' spaces, is replaced; otherwise the clause is appended. For example,
  ''' "*[[*SWEEPS100ÿSTEPS50*]]*" with STEPS=20 becomes "*[[*SWEEPS100ÿSTEPS20*]]*". Notes without
  ''' both markers are returned unchanged.
  ''' </summary>
  Private Shared Function UpdateMetadata(notes As String, key As String, value As String) As String
    Dim markerIndex As Integer = notes.IndexOf("*[[*", StringComparison.Ordinal)
    Dim markerLength As Integer = 4
    If markerIndex < 0 Then
      markerIndex = notes.IndexOf("*[[", StringComparison.Ordinal)
      markerLength = 3
    End If
    If markerIndex < 0 Then Return notes

    ' The closing marker is searched for only after the opening one.
    Dim clauseEnd As Integer = notes.IndexOf("*]]*", markerIndex + markerLength, StringComparison.Ordinal)
    If clauseEnd < 0 Then clauseEnd = notes.IndexOf("]]*", markerIndex + markerLength, StringComparison.Ordinal)
    If clauseEnd < 0 Then Return notes

    Dim clauses As List(Of String) =
      notes.Substring(markerIndex + markerLength, clauseEnd - markerIndex - markerLength).Split(ChrW(255)).ToList()
    Dim replaced As Boolean = False
    For index As Integer = 0 To clauses.Count - 1
      If clauses(index).TrimStart().StartsWith(key, StringComparison.OrdinalIgnoreCase) Then
        clauses(index) = key & value
        replaced = True
        Exit For
      End If
    Next
    If Not replaced Then clauses.Add(key & value)
    ' Keeps the opening marker, the closing marker and all text outside the block unchanged.
    Return notes.Substring(0, markerIndex + markerLength) & String.Join(ChrW(255), clauses) & notes.Substring(clauseEnd)
  End Function
End Class
