' Parses spectrograph SPS recordings: a fixed 156-byte header, a notes block that holds a
' delimited metadata section, then fixed-size sweep records that each end in an FE FE terminator.
' Inspect builds the SpsFile layout that every other reader here depends on. ReadFullViewData,
' ReadRangeData, ReadSweep and ReadPreview stream sweeps through ReadSweepRecord, and Render or
' PaletteArgb turn averaged or raw values into bitmaps. ReadSweepRecord resynchronizes damaged
' framing and records per-file byte shifts in shared dictionaries, which SeekToSweep applies on
' later seeks. These dictionaries are static and keyed by path without regard to case, so a repair
' found during one load affects every later read of that file in the process.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Reads Spectrograph SPS data: the file header, the metadata notes and the sweep layout.
''' </summary>
Public NotInheritable Class SpsFileReader
    ''' <summary>
    ''' Sum of the header fields read in Inspect: 10 (version) + 8 + 8 (two dates) + 4×8 (doubles) +
    ''' 2 (time zone) + 10 + 20 + 20 + 40 (strings) + 2 (channels) + 4 (note length) = 156.
    ''' </summary>
    Private Const HeaderSize As Integer = 156
    ''' <summary>
    ''' Log signatures that have already been written, so each repair or truncation is logged only
    ''' once per process.
    ''' </summary>
    Private Shared ReadOnly reportedRepairs As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Per file path, maps a sweep index to its byte shift from the nominal layout, measured at the
    ''' first sweep read after a repair; SeekToSweep consumes these shifts.
    ''' </summary>
    Private Shared ReadOnly repairedOffsets As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of Long, Long))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Paths for which a framing repair or truncated load occurred; HasRecoveredErrors queries this
    ''' set.
    ''' </summary>
    Private Shared ReadOnly filesWithRecoveredErrors As New ConcurrentDictionary(Of String, Byte)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Reads the SPS header, metadata notes, and sweep layout required by the viewer.
    ''' </summary>
    Public Shared Function Inspect(filePath As String) As SpsFile
        ' FileShare.ReadWrite lets the file be opened while another process is still writing it.
        Using stream As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 65536, FileOptions.SequentialScan)
            Using reader As New BinaryReader(stream, Encoding.GetEncoding(28591), leaveOpen:=True)
                Dim result As New SpsFile With {.FilePath = filePath}
                Dim header As New SpsHeader With {
                    .Version = ReadFixedString(reader, 10),
                    .StartTime = ReadVbDate(reader),
                    .FinishTime = ReadVbDate(reader),
                    .Latitude = reader.ReadDouble(),
                    .Longitude = reader.ReadDouble(),
                    .MaximumValue = reader.ReadDouble(),
                    .MinimumValue = reader.ReadDouble(),
                    .TimeZoneMinutes = reader.ReadInt16(),
                    .Source = ReadFixedString(reader, 10),
                    .Author = ReadFixedString(reader, 20),
                    .LocalName = ReadFixedString(reader, 20),
                    .Location = ReadFixedString(reader, 40),
                    .Channels = reader.ReadInt16(),
                    .NoteLength = reader.ReadInt32()
                }
                ' An Int16 can never exceed Short.MaxValue, so in practice only zero or negative
                ' counts are rejected.
                If header.Channels <= 0 OrElse header.Channels > Short.MaxValue Then
                    Throw New InvalidDataException("The SPS channel count is invalid.")
                End If
                ' The notes block must fit inside the file after the header. CLng prevents
                ' overflow when the note length is added.
                If header.NoteLength < 0 OrElse HeaderSize + CLng(header.NoteLength) > stream.Length Then
                    Throw New InvalidDataException("The SPS notes length is invalid.")
                End If
                result.Header = header
                ' Trailing NUL padding is removed before the metadata is searched.
                result.Notes = Encoding.GetEncoding(28591).GetString(reader.ReadBytes(header.NoteLength)).TrimEnd(ChrW(0))
                result.Metadata = ExtractMetadata(result.Notes)
                Dim dualReceiverValue As String = ReadMetadataValue(result.Metadata, "DUALSPECFILE")
                ' Any value other than TRUE or T, including an empty string when the key is
                ' absent, yields a single receiver.
                result.ReceiverCount = If(
                    dualReceiverValue.Equals("TRUE", StringComparison.OrdinalIgnoreCase) OrElse
                    dualReceiverValue.Equals("T", StringComparison.OrdinalIgnoreCase),
                    2,
                    1)
                ' Each channel stores one big-endian 16-bit value per receiver, and the 2-byte
                ' terminator follows. For example, 400 channels with two receivers give 400×2×2+2
                ' = 1602 bytes.
                result.SweepSize = header.Channels * result.ReceiverCount * 2 + 2
                result.DataOffset = HeaderSize + CLng(header.NoteLength)
                ' Integer division drops a trailing partial record, for example one still being
                ' written.
                result.SweepCount = Math.Max(0L, (stream.Length - result.DataOffset) \ result.SweepSize)
                result.LowFrequencyHz = ReadMetadataNumber(result.Metadata, "LOWF")
                result.HighFrequencyHz = ReadMetadataNumber(result.Metadata, "HIF")
                Dim adcResolution As Integer = CInt(ReadMetadataNumber(result.Metadata, "ADCRES"))
                ' A missing or unparsable ADCRES reads as 0, which leaves the SpsFile default
                ' unchanged.
                If adcResolution > 0 Then result.AdcResolution = adcResolution
                Return result
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Reads every sweep in one pass and averages the sweeps that fall into each displayed column.
    ''' </summary>
    Public Shared Function ReadFullViewData(info As SpsFile, maximumColumns As Integer, progress As IProgress(Of Integer), cancellationToken As Threading.CancellationToken) As SpsRenderData
        ' Columns are widened until the sweeps fit. For example, 10000 sweeps and 3000 columns
        ' give Ceiling(3.33) = 4 sweeps per column, and Ceiling(10000/4) = 2500 columns.
        Dim sweepsPerColumn As Integer = CInt(Math.Max(1.0R, Math.Ceiling(info.SweepCount / CDbl(maximumColumns))))
        Dim renderedWidth As Integer = CInt(Math.Ceiling(info.SweepCount / CDbl(sweepsPerColumn)))
        Dim channels As Integer = info.Header.Channels
        ' Receiver arrays are row-major, one row per channel, and each row is renderedWidth
        ' columns long.
        Dim result As New SpsRenderData With {
            .Width = renderedWidth,
            .Height = channels,
            .SweepsPerColumn = sweepsPerColumn,
            .Receiver1 = New Single(renderedWidth * channels - 1) {}
        }
        If info.ReceiverCount = 2 Then result.Receiver2 = New Single(renderedWidth * channels - 1) {}
        Dim receiverSums As Double() = New Double(channels - 1) {}
        Dim secondReceiverSums As Double() = New Double(channels - 1) {}
        Dim sweepBuffer As Byte() = New Byte(info.SweepSize - 1) {}
        Dim renderedColumns As Integer = 0
        Dim truncatedLoad As Boolean = False
        Using stream As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1048576, FileOptions.SequentialScan)
            ' No SeekToSweep call is needed here. Sweeps are read strictly in order, and after a
            ' repair ReadSweepRecord leaves the stream at the next record's start.
            stream.Position = info.DataOffset
            Dim globalSweep As Long = 0L
            For column As Integer = 0 To renderedWidth - 1
                Array.Clear(receiverSums, 0, receiverSums.Length)
                If info.ReceiverCount = 2 Then Array.Clear(secondReceiverSums, 0, secondReceiverSums.Length)
                ' The last column may hold fewer sweeps than sweepsPerColumn.
                Dim sweepsInColumn As Integer = CInt(Math.Min(CLng(sweepsPerColumn), info.SweepCount - globalSweep))
                Dim sampleCount As Integer = 0
                For sample As Integer = 1 To sweepsInColumn
                    cancellationToken.ThrowIfCancellationRequested()
                    Try
                        ' Records are interleaved per channel as receiver 1 then receiver 2, which
                        ' is why bufferIndex advances by two for each receiver.
                        ReadSweepRecord(stream, info, globalSweep, sweepBuffer)
                    Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is EndOfStreamException
                        ReportTruncatedLoad(info, globalSweep, ex.Message)
                        ' Shrinks the shared SpsFile sweep count to the verified prefix, so later
                        ' range, sweep and preview reads reject indexes beyond it.
                        info.SweepCount = globalSweep
                        truncatedLoad = True
                        Exit For
                    End Try
                    Dim bufferIndex As Integer = 0
                    For channel As Integer = 0 To channels - 1
                        ' Combines the big-endian pair, high byte first.
                        receiverSums(channel) += sweepBuffer(bufferIndex) * 256 + sweepBuffer(bufferIndex + 1)
                        bufferIndex += 2
                        If info.ReceiverCount = 2 Then
                            secondReceiverSums(channel) += sweepBuffer(bufferIndex) * 256 + sweepBuffer(bufferIndex + 1)
                            bufferIndex += 2
                        End If
                    Next
                    globalSweep += 1
                    sampleCount += 1
                Next
                ' This column is reached only after a failure on its first sweep, so it gets no
                ' value. Columns after it were never read.
                If sampleCount = 0 Then Exit For
                For row As Integer = 0 To channels - 1
                    ' A partly filled column is averaged over the sweeps that were actually read,
                    ' so a truncated column still holds a true mean.
                    result.Receiver1(row * renderedWidth + column) = CSng(receiverSums(row) / sampleCount)
                    If info.ReceiverCount = 2 Then
                        result.Receiver2(row * renderedWidth + column) = CSng(secondReceiverSums(row) / sampleCount)
                    End If
                Next
                renderedColumns = column + 1
                ' Progress is reported every 20 columns, scaled to 0–90 rather than 0–100.
                If column Mod 20 = 0 AndAlso progress IsNot Nothing Then progress.Report(CInt((column + 1L) * 90 \ renderedWidth))
                If truncatedLoad Then Exit For
            Next
        End Using
        ' A failure on the very first sweep leaves nothing to show, so the error is raised instead
        ' of returning empty data.
        If renderedColumns = 0 Then Throw New InvalidDataException("No complete SPS sweeps could be read before the framing error.")
        ' After truncation the unread right-hand columns are cut away by copying each row into a
        ' narrower array.
        If renderedColumns < renderedWidth Then result = TrimRenderWidth(result, renderedColumns)
        progress?.Report(90)
        Return result
    End Function

    ''' <summary>
    ''' Reads a requested range of zero-based sweeps, averaging <paramref name="sweepsPerColumn"/> sweeps into each column.
    ''' </summary>
    Public Shared Function ReadRangeData(info As SpsFile, firstSweep As Long, sweepCount As Long, sweepsPerColumn As Integer, cancellationToken As Threading.CancellationToken) As SpsRenderData
        ' Checks against the SweepCount recorded by Inspect (or lowered by a truncated load). The
        ' file length is checked again below.
        If firstSweep < 0L OrElse firstSweep >= info.SweepCount Then Throw New ArgumentOutOfRangeException(NameOf(firstSweep))
        Dim sampleCount As Integer = Math.Max(1, sweepsPerColumn)
        Dim channelCount As Integer = info.Header.Channels
        If channelCount <= 0 OrElse (info.ReceiverCount <> 1 AndAlso info.ReceiverCount <> 2) Then
            Throw New InvalidDataException("The SPS channel or receiver count is invalid.")
        End If
        Dim expectedSweepSize As Long = CLng(channelCount) * CLng(info.ReceiverCount) * 2L + 2L
        If expectedSweepSize > Integer.MaxValue Then Throw New InvalidDataException("The SPS sweep is too large.")
        ' Rejects an SpsFile whose cached SweepSize no longer matches its channel and receiver
        ' counts, because the buffer offsets below depend on that layout.
        If info.SweepSize <> CInt(expectedSweepSize) Then Throw New InvalidDataException("The SPS sweep layout is inconsistent.")
        Using stream As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1048576, FileOptions.SequentialScan)
            ' Recomputed from the current file length, so a file that has grown since Inspect can
            ' serve newer sweeps.
            Dim available As Long = Math.Max(0L, (stream.Length - info.DataOffset) \ info.SweepSize)
            If firstSweep >= available Then Throw New InvalidDataException("That live history page is not yet available.")
            ' The request is clamped to what exists. For example, firstSweep 100, sweepCount 500
            ' and 450 available give readCount 350. With 4 sweeps per column that is Ceiling(87.5)
            ' = 88 columns, and the last column averages 2 sweeps.
            Dim readCount As Long = Math.Min(Math.Max(1L, sweepCount), available - firstSweep)
            Dim renderedWidth As Integer = CInt(Math.Ceiling(readCount / CDbl(sampleCount)))
            Dim sampleCapacity As Long = CLng(renderedWidth) * CLng(channelCount)
            ' The per-receiver array length must fit in an Integer.
            If sampleCapacity <= 0L OrElse sampleCapacity > Integer.MaxValue Then Throw New InvalidDataException("The requested SPS page is too large.")
            Dim result As New SpsRenderData With {
                .Width = renderedWidth,
                .Height = channelCount,
                .SweepsPerColumn = sampleCount,
                .Receiver1 = New Single(CInt(sampleCapacity) - 1) {}
            }
            If info.ReceiverCount = 2 Then result.Receiver2 = New Single(CInt(sampleCapacity) - 1) {}
            Dim receiverSums(channelCount - 1) As Double
            Dim secondSums(channelCount - 1) As Double
            Dim buffer(info.SweepSize - 1) As Byte
            ' A single seek applies any recorded repair shift; after that, reading continues
            ' sequentially.
            SeekToSweep(stream, info, firstSweep)
            Dim relativeSweep As Long = 0
            For column As Integer = 0 To renderedWidth - 1
                Array.Clear(receiverSums, 0, receiverSums.Length)
                If info.ReceiverCount = 2 Then Array.Clear(secondSums, 0, secondSums.Length)
                Dim columnSampleCount As Integer = CInt(Math.Min(CLng(sampleCount), readCount - relativeSweep))
                For sample As Integer = 1 To columnSampleCount
                    cancellationToken.ThrowIfCancellationRequested()
                    ReadSweepRecord(stream, info, firstSweep + relativeSweep, buffer)
                    For channel As Integer = 0 To channelCount - 1
                        ' Locates the channel in the interleaved record. With two receivers,
                        ' channel 3 starts at byte 12, and receiver 2 is at bytes 14–15.
                        Dim offset As Integer = channel * info.ReceiverCount * 2
                        receiverSums(channel) += buffer(offset) * 256 + buffer(offset + 1)
                        If info.ReceiverCount = 2 Then secondSums(channel) += buffer(offset + 2) * 256 + buffer(offset + 3)
                    Next
                    relativeSweep += 1
                Next
                For channel As Integer = 0 To channelCount - 1
                    result.Receiver1(channel * renderedWidth + column) = CSng(receiverSums(channel) / columnSampleCount)
                    If info.ReceiverCount = 2 Then result.Receiver2(channel * renderedWidth + column) = CSng(secondSums(channel) / columnSampleCount)
                Next
            Next
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Reads one original sweep and returns its values per receiver, with the channel order reversed.
    ''' </summary>
    Public Shared Function ReadSweep(info As SpsFile, sweepIndex As Long) As UInt16()()
        If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
        If sweepIndex < 0L OrElse sweepIndex >= info.SweepCount Then Throw New ArgumentOutOfRangeException(NameOf(sweepIndex))
        ' A jagged array with one channel array per receiver.
        Dim result(info.ReceiverCount - 1)() As UInt16
        For receiver As Integer = 0 To info.ReceiverCount - 1
            result(receiver) = New UInt16(info.Header.Channels - 1) {}
        Next
        Dim buffer(info.SweepSize - 1) As Byte
        Using stream As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 65536, FileOptions.RandomAccess)
            ' The seek includes any known repair shift, so the requested sweep is read even after
            ' earlier framing faults.
            SeekToSweep(stream, info, sweepIndex)
            ReadSweepRecord(stream, info, sweepIndex, buffer)
        End Using
        Dim offset As Integer = 0
        For channel As Integer = 0 To info.Header.Channels - 1
            ' Stored channel 0 goes to the last index. With 3 channels, stored channels 0, 1 and 2
            ' land at indexes 2, 1 and 0.
            Dim orderedChannel As Integer = info.Header.Channels - 1 - channel
            For receiver As Integer = 0 To info.ReceiverCount - 1
                ' Builds the value high byte first. The inner loop walks the interleaved receivers
                ' before moving on to the next channel.
                result(receiver)(orderedChannel) = CUShort((CUInt(buffer(offset)) << 8) Or buffer(offset + 1))
                offset += 2
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Palette-maps the original sample values with the corrections and visual adjustments applied by the viewer.
    ''' </summary>
    Public Shared Function Render(data As SpsRenderData, receiver As Integer, gain As Double, offset As Double,
                                  adcResolution As Integer, correction As Single(), Optional normalization As Single() = Nothing) As Bitmap
        ' Falls back to receiver 1 when receiver 2 is requested but the data has only one
        ' receiver.
        Dim source As Single() = If(receiver = 2 AndAlso data.Receiver2 IsNot Nothing, data.Receiver2, data.Receiver1)
        Dim paletteSource(source.Length - 1) As Integer
        ' Guards the clamp and the palette against a zero or negative resolution.
        Dim resolution As Integer = Math.Max(1, adcResolution)
        For index As Integer = 0 To source.Length - 1
            ' Each row of the row-major array is one channel, so per-channel correction and
            ' normalization are looked up by row.
            Dim row As Integer = index \ data.Width
            Dim value As Double = source(index)
            If correction IsNot Nothing AndAlso row < correction.Length Then value += correction(row)
            If normalization IsNot Nothing AndAlso row < normalization.Length Then value -= normalization(row)
            ' Order matters: correction and normalization come first, then offset with a floor of
            ' 0, then gain with a ceiling of resolution. For example, with value 500, correction
            ' 20, offset 100 and gain 2, the result is (520−100)×2 = 840, clamped to resolution.
            value = Math.Max(0.0R, value - offset)
            value = Math.Min(resolution, value * gain)
            paletteSource(index) = PaletteArgb(CUShort(value), resolution)
        Next
        Dim bitmap As New Bitmap(data.Width, data.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim rectangle As New Rectangle(0, 0, data.Width, data.Height)
        Dim bits As Imaging.BitmapData = bitmap.LockBits(rectangle, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
        Try
            For row As Integer = 0 To data.Height - 1
                ' Copied row by row at Stride, so the result is correct even if a bitmap row is
                ' longer than width×4 bytes.
                Marshal.Copy(paletteSource, row * data.Width, IntPtr.Add(bits.Scan0, row * bits.Stride), data.Width)
            Next
        Finally
            bitmap.UnlockBits(bits)
        End Try
        Return bitmap
    End Function

    ''' <summary>
    ''' Samples the SPS file into a palette-mapped preview bitmap at most <paramref name="maximumColumns"/> wide.
    ''' </summary>
    Public Shared Function ReadPreview(info As SpsFile, maximumColumns As Integer, progress As IProgress(Of Integer), cancellationToken As Threading.CancellationToken) As Bitmap
        ' Never wider than the sweep count, and at least 1 column even for an empty file.
        Dim width As Integer = CInt(Math.Min(Math.Max(1L, info.SweepCount), maximumColumns))
        Dim height As Integer = info.Header.Channels
        Dim bitmap As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
        Dim pixels(width * height - 1) As Integer
        ' Each column shows one sampled sweep, not an average. For example, 10000 sweeps over 3000
        ' columns gives step 3, so columns show sweeps 0, 3, 6 and so on, clamped to the last
        ' sweep.
        Dim skip As Long = Math.Max(1L, info.SweepCount \ width)
        Try
            Using stream As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 65536, FileOptions.RandomAccess)
                Using reader As New BinaryReader(stream)
                    For x As Integer = 0 To width - 1
                        cancellationToken.ThrowIfCancellationRequested()
                        Dim sweepIndex As Long = Math.Min(info.SweepCount - 1L, x * skip)
                        SeekToSweep(stream, info, sweepIndex)
                        Dim sweep(info.SweepSize - 1) As Byte
                        ReadSweepRecord(stream, info, sweepIndex, sweep)
                        Dim offset As Integer = 0
                        For y As Integer = 0 To height - 1
                            ' Only receiver 1 is shown; the extra 2 bytes skip receiver 2 in dual
                            ' files.
                            Dim value As UInt16 = CUShort(sweep(offset) * 256 + sweep(offset + 1))
                            offset += 2
                            If info.ReceiverCount = 2 Then offset += 2
                            ' Colours are scaled against the header's declared MaximumValue, not
                            ' the ADC resolution that Render uses.
                            pixels(y * width + x) = PaletteArgb(value, info.Header.MaximumValue)
                        Next
                        If x Mod 50 = 0 AndAlso progress IsNot Nothing Then progress.Report(CInt((x + 1L) * 95 \ width))
                    Next
                End Using
            End Using
            Dim rectangle As New Rectangle(0, 0, width, height)
            Dim bits As Imaging.BitmapData = bitmap.LockBits(rectangle, Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
            Try
                For row As Integer = 0 To height - 1
                    Marshal.Copy(pixels, row * width, IntPtr.Add(bits.Scan0, row * bits.Stride), width)
                Next
            Finally
                bitmap.UnlockBits(bits)
            End Try
            progress?.Report(100)
            Return bitmap
        Catch
            ' The bitmap is disposed on cancellation or read failure so it does not leak, and the
            ' exception is then rethrown.
            bitmap.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Reads a complete sweep record and repairs a single missing SPS terminator when a later sweep proves it was omitted.
    ''' </summary>
    Public Shared Sub ReadSweepRecord(stream As Stream, info As SpsFile, zeroBasedSweep As Long, buffer As Byte())
        ' The buffer must be exactly one record. Callers reuse a single buffer across sweeps.
        If buffer Is Nothing OrElse buffer.Length <> info.SweepSize Then Throw New ArgumentException("The SPS sweep buffer has the wrong size.", NameOf(buffer))
        Dim recordStart As Long = stream.Position
        ' ReadExactly throws EndOfStreamException when the file ends mid-record. ReadFullViewData
        ' treats that as a truncated load.
        stream.ReadExactly(buffer)

        Dim terminatorOffset As Integer = buffer.Length - 2
        If buffer(terminatorOffset) = &HFE AndAlso buffer(terminatorOffset + 1) = &HFE Then
            Return
        End If

        ' Absolute file position where this record's terminator should be. For example, a record
        ' starting at 10000 with SweepSize 1602 expects FE FE at 11600.
        Dim expectedTerminator As Long = recordStart + terminatorOffset
        Dim observed As String = $"{buffer(terminatorOffset):X2} {buffer(terminatorOffset + 1):X2}"
        Dim searchRadius As Integer = Math.Min(4096, info.SweepSize)
        ' The window runs from up to one radius before the expected terminator to past the next
        ' sweep's expected terminator, within the data region and file length.
        Dim searchStart As Long = Math.Max(info.DataOffset, expectedTerminator - searchRadius)
        Dim searchEnd As Long = Math.Min(stream.Length, expectedTerminator + (2L * info.SweepSize) + searchRadius + 2L)
        If searchEnd - searchStart < 2 Then
            Throw New InvalidDataException($"Sweep {zeroBasedSweep + 1:N0} is truncated and cannot be resynchronized.")
        End If

        Dim window(CInt(searchEnd - searchStart - 1)) As Byte
        ' The position after the record, restored if resynchronization fails.
        Dim readerPosition As Long = stream.Position
        stream.Position = searchStart
        stream.ReadExactly(window)

        Dim terminatorCandidates As New List(Of Long)
        ' Every FE FE pair in the window is a candidate. Overlapping runs such as FE FE FE give
        ' two adjacent candidates.
        For index As Integer = 0 To window.Length - 2
            If window(index) = &HFE AndAlso window(index + 1) = &HFE Then
                terminatorCandidates.Add(searchStart + index)
            End If
        Next
        Dim nearestMissingEndMarker As Long = -1L
        Dim missingEndTolerance As Integer = Math.Min(256, searchRadius)
        ' First case: this record's own terminator is displaced. The nearest candidate within 256
        ' bytes of the expected position is accepted only if another candidate lies one SweepSize
        ' later (within 8 bytes), which confirms the next record's framing.
        For Each candidate As Long In terminatorCandidates.OrderBy(Function(value As Long) Math.Abs(value - expectedTerminator))
            If Math.Abs(candidate - expectedTerminator) <= missingEndTolerance AndAlso HasFollowingMarker(terminatorCandidates, candidate, info.SweepSize) Then
                nearestMissingEndMarker = candidate
                Exit For
            End If
        Next

        If nearestMissingEndMarker >= 0L Then
            Dim markerShift As Integer = CInt(nearestMissingEndMarker - expectedTerminator)
            ' A shifted terminator means the data bytes are misaligned, so the payload is zeroed.
            ' An exact match (shift 0) is impossible here, because the buffer's own pair would
            ' then have been FE FE.
            If markerShift <> 0 Then Array.Clear(buffer, 0, terminatorOffset)
            Dim repair As String = If(markerShift < 0,
                $"marker occurred {-markerShift} byte(s) early (missing bytes); the unverifiable sweep was blanked and later sweeps were preserved",
                $"marker occurred {markerShift} byte(s) late (extra bytes); the unverifiable sweep was blanked and extra byte(s) skipped")
            ' Reading resumes right after the accepted marker. For example, FE FE at 11597 instead
            ' of 11600 is a shift of −3, and the next record begins at 11599.
            Dim nextRecord As Long = nearestMissingEndMarker + 2
            buffer(terminatorOffset) = &HFE
            buffer(terminatorOffset + 1) = &HFE
            stream.Position = nextRecord
            ReportRepair(info, zeroBasedSweep, observed, repair, recordStart, nextRecord)
            Return
        End If

        ' Second case: look for the next record's terminator near expected + SweepSize, within the
        ' search radius.
        Dim nextMarker As Long = terminatorCandidates.OrderBy(Function(value As Long) Math.Abs(value - (expectedTerminator + info.SweepSize))).
            FirstOrDefault(Function(value As Long) Math.Abs(value - (expectedTerminator + info.SweepSize)) <= searchRadius)
        ' FirstOrDefault yields 0 when no candidate is in range, so 0 means that no boundary was
        ' found.
        If nextMarker = 0 Then
            stream.Position = readerPosition
            Throw New InvalidDataException($"Sweep {zeroBasedSweep + 1:N0} expected FE FE but found {observed}; no reliable later FE FE boundary was found.")
        End If

        Dim marker As Integer = CInt(nextMarker - (expectedTerminator + info.SweepSize))
        ' The start of the record that the found marker ends.
        Dim nextSweep As Long = nextMarker - info.SweepSize + 2
        ' Shifts of up to 2 bytes keep the payload. Anything larger is blanked, because its
        ' alignment cannot be trusted.
        If Math.Abs(marker) > 2 Then Array.Clear(buffer, 0, terminatorOffset)
        Dim repairDescription As String
        If marker = -1 Then
            repairDescription = "one FE marker byte was missing; the absent FE was synthesized"
        ElseIf marker > 0 Then
            repairDescription = $"the record contained {marker} extra byte(s); the unverifiable sweep was blanked and later framing restored"
        ElseIf marker < 0 Then
            repairDescription = $"the record was {-marker} byte(s) short; the unverifiable sweep was blanked and later framing restored"
        Else
            repairDescription = "FE FE bytes were miswritten; the marker was synthesized and later framing was intact"
        End If
        ' The buffer always returns with a valid terminator, so callers see a well-formed record.
        buffer(terminatorOffset) = &HFE
        buffer(terminatorOffset + 1) = &HFE

        stream.Position = nextSweep
        ReportRepair(info, zeroBasedSweep, observed, repairDescription, recordStart, nextSweep)
    End Sub

    ''' <summary>
    ''' Moves to a sweep and compensates for earlier in-memory framing repairs.
    ''' </summary>
    Public Shared Sub SeekToSweep(stream As Stream, info As SpsFile, zeroBasedSweep As Long)
        ' Nominal position, assuming every earlier record had exactly SweepSize bytes.
        Dim offset As Long = info.DataOffset + zeroBasedSweep * info.SweepSize
        Dim fileRepairs As ConcurrentDictionary(Of Long, Long) = Nothing
        If repairedOffsets.TryGetValue(info.FilePath, fileRepairs) Then
            ' Picks the most recent repair at or before the target sweep. Each stored shift is
            ' measured against the nominal layout, so it already includes earlier shifts and only
            ' one needs to be added.
            Dim latest As KeyValuePair(Of Long, Long) = fileRepairs.Where(Function(pair As KeyValuePair(Of Long, Long)) pair.Key <= zeroBasedSweep).
                OrderByDescending(Function(pair As KeyValuePair(Of Long, Long)) pair.Key).
                FirstOrDefault()
            ' An empty query returns a default pair with key 0 and value 0. The ContainsKey check
            ' separates a real entry for sweep 0 from that default.
            If latest.Key > 0 OrElse fileRepairs.ContainsKey(0L) Then
                offset += latest.Value
            End If
        End If
        ' Clamped to the data region and the file end.
        stream.Position = Math.Max(info.DataOffset, Math.Min(stream.Length, offset))
    End Sub

    ''' <summary>
    ''' Tells whether framing errors were repaired or a load was truncated for this file.
    ''' </summary>
    Public Shared Function HasRecoveredErrors(info As SpsFile) As Boolean
        Return info IsNot Nothing AndAlso filesWithRecoveredErrors.ContainsKey(info.FilePath)
    End Function

    Private Shared Function HasFollowingMarker(candidates As IEnumerable(Of Long), marker As Long, sweepSize As Integer) As Boolean
        ' True when some candidate lies after the marker and within 8 bytes of one record further
        ' on.
        Return candidates.Any(Function(value As Long) value > marker AndAlso Math.Abs(value - (marker + sweepSize)) <= 8L)
    End Function

    ''' <summary>
    ''' Records a repaired sweep once and supplies the exact event to the application log.
    ''' </summary>
    Private Shared Sub ReportRepair(info As SpsFile, sweep As Long, observed As String, repair As String, recordStart As Long, nextPosition As Long)
        filesWithRecoveredErrors.TryAdd(info.FilePath, 0)
        ' Where the next record would start with no damage. Its difference from nextPosition is
        ' the shift SeekToSweep will apply. For example, 11599 − 11602 = −3.
        Dim nextRecord As Long = info.DataOffset + (sweep + 1L) * info.SweepSize
        ' Keyed by sweep + 1, the first sweep read from the shifted position. A later repair of
        ' the same sweep overwrites the value.
        repairedOffsets.GetOrAdd(info.FilePath, Function(unused As String) New ConcurrentDictionary(Of Long, Long)())(sweep + 1L) = nextPosition - nextRecord
        ' Includes both positions, so the same repair found again on re-reading is not logged
        ' twice, while a different outcome for that sweep is logged.
        Dim signature As String = $"{info.FilePath}|{sweep}|{recordStart}|{nextPosition}"
        If reportedRepairs.TryAdd(signature, 0) Then
            SessionLog.Write(SpectrographSettings.Load(),
                $"SPS framing repaired in {IO.Path.GetFileName(info.FilePath)}, sweep {sweep + 1:N0}: " &
                $"expected FE FE, found {observed}; {repair}. " &
                $"Record began at byte {recordStart:N0}; reading resumed at byte {nextPosition:N0}.")
        End If
    End Sub

    ''' <summary>
    ''' Records that an interrupted or damaged SPS load stopped at a verified prefix.
    ''' </summary>
    Private Shared Sub ReportTruncatedLoad(info As SpsFile, sweep As Long, reason As String)
        filesWithRecoveredErrors.TryAdd(info.FilePath, 0)
        ' One truncation message per file and sweep number.
        Dim signature As String = $"{info.FilePath}|truncate|{sweep}"
        If reportedRepairs.TryAdd(signature, 0) Then
            SessionLog.Write(SpectrographSettings.Load(),
                $"SPS load stopped at damaged sweep {sweep + 1:N0} in {IO.Path.GetFileName(info.FilePath)}; " &
                $"the preceding {sweep:N0} verified sweeps were loaded. {reason}")
        End If
    End Sub

    Private Shared Function TrimRenderWidth(source As SpsRenderData, newWidth As Integer) As SpsRenderData
        Dim result As New SpsRenderData With {
            .Width = newWidth,
            .Height = source.Height,
            .SweepsPerColumn = source.SweepsPerColumn,
            .Receiver1 = New Single(newWidth * source.Height - 1) {}
        }
        If source.Receiver2 IsNot Nothing Then result.Receiver2 = New Single(newWidth * source.Height - 1) {}
        For row As Integer = 0 To source.Height - 1
            ' The first newWidth columns of each source row are copied. Row starts differ because
            ' source.Width and newWidth differ.
            Array.Copy(source.Receiver1, row * source.Width, result.Receiver1, row * newWidth, newWidth)
            If source.Receiver2 IsNot Nothing Then Array.Copy(source.Receiver2, row * source.Width, result.Receiver2, row * newWidth, newWidth)
        Next
        Return result
    End Function
    Private Shared Function ReadFixedString(reader As BinaryReader, length As Integer) As String
        ' Fixed-width fields may be padded with NULs or spaces on either side, and both are
        ' trimmed.
        Return Encoding.GetEncoding(28591).GetString(reader.ReadBytes(length)).Trim(ChrW(0), " "c)
    End Function

    Private Shared Function ReadVbDate(reader As BinaryReader) As Date
        Try
            ' The header stores dates as OLE Automation doubles. FromOADate throws
            ' ArgumentException for values out of range, and that is rewrapped as a data error.
            Return Date.FromOADate(reader.ReadDouble())
        Catch ex As ArgumentException
            Throw New InvalidDataException("The SPS file contains an invalid date.", ex)
        End Try
    End Function

    Private Shared Function ExtractMetadata(notes As String) As String
        ' The four-character start marker is preferred. The three-character form is tried only
        ' when the first is absent, and markerLength follows whichever was found.
        Dim startIndex As Integer = notes.IndexOf("*[[*", StringComparison.Ordinal)
        Dim markerLength As Integer = 4
        If startIndex < 0 Then
            startIndex = notes.IndexOf("*[[", StringComparison.Ordinal)
            markerLength = 3
        End If
        If startIndex < 0 Then Return ""
        ' The end marker is searched only after the start marker. For example,
        ' "x*[[*LOWF=10ÿHIF=20*]]*" yields "LOWF=10ÿHIF=20".
        Dim endIndex As Integer = notes.IndexOf("*]]*", startIndex + markerLength, StringComparison.Ordinal)
        If endIndex < 0 Then
            endIndex = notes.IndexOf("]]*", startIndex + markerLength, StringComparison.Ordinal)
        End If
        If endIndex < 0 Then Return ""
        Return notes.Substring(startIndex + markerLength, endIndex - startIndex - markerLength)
    End Function

    Private Shared Function ReadMetadataValue(metadata As String, key As String) As String
        ' Entries are separated by ÿ. The first entry whose trimmed text starts with the key,
        ' ignoring case, wins.
        For Each entry As String In metadata.Split("ÿ"c)
            Dim value As String = entry.Trim()
            If value.StartsWith(key, StringComparison.OrdinalIgnoreCase) Then
                value = value.Substring(key.Length).Trim()
                ' Accepts both "KEY=value" and "KEY value". Returns the empty string when no entry
                ' matches.
                Return If(value.StartsWith("=", StringComparison.Ordinal), value.Substring(1).Trim(), value)
            End If
        Next
        Return ""
    End Function

    Private Shared Function ReadMetadataNumber(metadata As String, key As String) As Double
        Dim result As Double
        ' The result is ignored. A failed parse leaves 0, so a missing or malformed key reads as
        ' 0. The invariant culture fixes "." as the decimal separator.
        Double.TryParse(ReadMetadataValue(metadata, key), NumberStyles.Float, CultureInfo.InvariantCulture, result)
        Return result
    End Function

    ''' <summary>
    ''' Maps a raw detector value to a palette colour for the declared maximum.
    ''' </summary>
    Public Shared Function PaletteArgb(value As UInt16, declaredMaximum As Double) As Integer
        ' Shared by ReadPreview and Render, so both map colours through the same ColorPalette
        ' function.
        Return ColorPalette.Argb(value, declaredMaximum)
    End Function

End Class
