' Converts a recorded SPS spectrogram into an RSS-FITS file holding one 16-bit image per receiver.
' The primary image has receiver 1, and a SPECTRUM2 image extension follows when the recording has
' two receivers. Export checks its input, then for each receiver writes a header and its image
' into the same output stream. Each header and each data section is padded to the next 2880-byte
' block by PadToFitsBlock. That padding lets the second header start on a block boundary. Any
' failure, including cancellation, deletes the partly written output and rethrows.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public NotInheritable Class FitsFileExporter
    Private Const FitsBlockSize As Integer = 2880

    Private Sub New()
    End Sub

    Public Shared Sub Export(info As SpsFile, outputPath As String, progress As IProgress(Of Integer), cancellationToken As Threading.CancellationToken)
        If info Is Nothing Then Throw New ArgumentNullException(NameOf(info))
        If info.SweepCount <= 0 Then Throw New InvalidDataException("The SPS file contains no complete sweeps.")
        If info.Header.Channels <= 0 Then Throw New InvalidDataException("The SPS channel count is invalid.")

        Try
            ' The input allows other readers and writers. Both streams use 1 MiB sequential
            ' buffers.
            Using input As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1048576, FileOptions.SequentialScan),
                  output As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None, 1048576, FileOptions.SequentialScan)
                WriteImageHeader(output, info, 1, True)
                ' Progress is split so that one receiver covers 0–100 and two receivers cover 0–50
                ' and 50–100.
                WriteReceiverImage(input, output, info, 1, progress,
                                   0, If(info.ReceiverCount = 2, 50, 100), cancellationToken)
                If info.ReceiverCount = 2 Then
                    WriteImageHeader(output, info, 2, False)
                    WriteReceiverImage(input, output, info, 2, progress, 50, 50, cancellationToken)
                End If
            End Using
            progress?.Report(100)
        Catch
            Try
                If File.Exists(outputPath) Then File.Delete(outputPath)
            Catch
            End Try
            Throw
        End Try
    End Sub

    Private Shared Sub WriteImageHeader(output As Stream, info As SpsFile, receiver As Integer, primary As Boolean)
        Dim cards As New List(Of String)

        ' FITS fixes the order of the first cards: SIMPLE or XTENSION, then BITPIX, NAXIS, NAXIS1
        ' and NAXIS2, with PCOUNT and GCOUNT next in an extension. The keyword cards must keep
        ' this sequence.
        If primary Then
            cards.Add(LogicalCard("SIMPLE", True, "conforms to FITS standard"))
        Else
            cards.Add(StringCard("XTENSION", "IMAGE   ", "image extension"))
        End If
        cards.Add(IntegerCard("BITPIX", 16, "signed storage with BZERO for unsigned ADC"))
        cards.Add(IntegerCard("NAXIS", 2))
        cards.Add(IntegerCard("NAXIS1", info.Header.Channels, "frequency channels"))
        cards.Add(IntegerCard("NAXIS2", info.SweepCount, "time sweeps"))
        If primary = False Then
            cards.Add(IntegerCard("PCOUNT", 0))
            cards.Add(IntegerCard("GCOUNT", 1))
            cards.Add(StringCard("EXTNAME", "SPECTRUM2"))
        Else
            ' EXTEND is T only in the primary header of a two-receiver file, telling readers that
            ' the SPECTRUM2 extension follows.
            cards.Add(LogicalCard("EXTEND", info.ReceiverCount > 1, "FITS extensions may be present"))
        End If
        cards.Add(IntegerCard("BZERO", 32768, "physical value = stored value + 32768"))
        cards.Add(IntegerCard("BSCALE", 1))
        cards.Add(StringCard("BUNIT", "adu", "raw ADC units"))
        cards.Add(StringCard("CTYPE1", "FREQ"))
        cards.Add(StringCard("CUNIT1", "Hz"))
        cards.Add(FloatCard("CRPIX1", 1))
        cards.Add(FloatCard("CRVAL1", info.LowFrequencyHz))
        ' Channel spacing is spread evenly between the low and high edges, e.g. 10 MHz to 100 MHz
        ' over 91 channels gives (100e6 − 10e6) / 90 = 1e6 Hz. A single channel gives 0.
        cards.Add(FloatCard("CDELT1", If(info.Header.Channels > 1, (info.HighFrequencyHz - info.LowFrequencyHz) / (info.Header.Channels - 1), 0)))
        cards.Add(StringCard("CTYPE2", "TIME"))
        cards.Add(StringCard("CUNIT2", "s"))
        cards.Add(StringCard("TIMEUNIT", "s"))
        cards.Add(FloatCard("CRPIX2", 1))
        cards.Add(FloatCard("CRVAL2", 0))
        ' Sweep spacing is the recording span divided by the gaps between sweeps, e.g. 999 s over
        ' 1000 sweeps gives 1 s. A single sweep gives 0.
        cards.Add(FloatCard("CDELT2", If(info.SweepCount > 1, (info.Header.FinishTime - info.Header.StartTime).TotalSeconds / (info.SweepCount - 1), 0)))
        cards.Add(StringCard("TIMESYS", "UTC"))
        ' The OLE Automation day count plus 15018 gives the Modified Julian Date. Its whole part
        ' goes to MJDREFI and its fraction to MJDREFF, where 0.5 means midday.
        Dim mjdRef As Double = info.Header.StartTime.ToOADate() + 15018.0R
        Dim mjdRefI As Double = Math.Floor(mjdRef)
        cards.Add(IntegerCard("MJDREFI", CLng(mjdRefI), "UTC reference day"))
        cards.Add(FloatCard("MJDREFF", mjdRef - mjdRefI, "fraction of reference day"))
        cards.Add(StringCard("DATE-OBS", FitsDate(info.Header.StartTime)))
        cards.Add(StringCard("DATE-END", FitsDate(info.Header.FinishTime)))
        cards.Add(StringCard("RSSFMT", "RSS-FITS"))
        cards.Add(StringCard("RSSVER", "1.0"))
        cards.Add(StringCard("SPSVERS", info.Header.Version))
        cards.Add(IntegerCard("RECEIVER", receiver))
        cards.Add(IntegerCard("RCVRCNT", info.ReceiverCount))
        cards.Add(IntegerCard("ADCMAX", info.AdcResolution))
        AddStringIfPresent(cards, "OBSERVER", info.Header.Author)
        AddStringIfPresent(cards, "OBSERVAT", info.Header.LocalName)
        AddStringIfPresent(cards, "OBJECT", info.Header.Source)
        AddStringIfPresent(cards, "LOCATION", info.Header.Location)
        cards.Add(FloatCard("SITELAT", info.Header.Latitude))
        cards.Add(FloatCard("SITELONG", info.Header.Longitude))
        cards.Add(StringCard("INSTRUME", MetadataValue(info.Metadata, "RECEIVERNAME")))
        cards.Add(StringCard("CREATOR", "CaldaTra Spectrograph .NET"))
        ' The name of the recording this data came from is preferred. Blank falls back to the file
        ' actually being read.
        Dim originalFileName As String = If(String.IsNullOrWhiteSpace(info.OriginalFilePath), info.FilePath, info.OriginalFilePath)
        cards.Add(StringCard("SPSFILE", Path.GetFileName(originalFileName)))
        cards.Add(CommentCard("Raw ADC samples; display gain, offset, palette and normalization are not applied."))
        ' The notes are written without their metadata block, in pieces of at most 72 characters,
        ' so "COMMENT " plus the text fits in 80 columns.
        For Each noteText In SplitCommentText(RemoveMetadataBlock(info.Notes))
            cards.Add(CommentCard(noteText))
        Next
        cards.Add("END".PadRight(80))

        WriteHeaderCards(output, cards)
    End Sub

    Private Shared Sub WriteReceiverImage(input As FileStream, output As Stream, info As SpsFile,
                                          receiver As Integer, progress As IProgress(Of Integer),
                                          progressStart As Integer, progressSpan As Integer,
                                          cancellationToken As Threading.CancellationToken)
        ' The whole raw sweep is read, including both receivers and its two trailing marker bytes.
        ' The row holds one big-endian 16-bit word per channel for one receiver.
        Dim sweep(info.SweepSize - 1) As Byte
        Dim row(info.Header.Channels * 2 - 1) As Byte
        ' Each receiver pass rewinds to the first sweep, so a two-receiver file is read twice.
        input.Position = info.DataOffset
        For sweepNumber = 0 To info.SweepCount - 1
            cancellationToken.ThrowIfCancellationRequested()
            input.ReadExactly(sweep)
            If sweep(sweep.Length - 2) <> &HFE OrElse sweep(sweep.Length - 1) <> &HFE Then
                Throw New InvalidDataException($"Sweep {sweepNumber + 1:N0} does not end with FE FE.")
            End If

            For channel = 0 To info.Header.Channels - 1
                ' SPS words are interleaved by receiver, and FITS column 0 takes the last SPS
                ' channel. For example, with 4 channels, 2 receivers, receiver 2 and channel 0:
                ' ((3·2)+1)·2 = byte 14.
                Dim source = ((info.Header.Channels - 1 - channel) * info.ReceiverCount + receiver - 1) * 2
                Dim target = channel * 2
                ' Flipping the top bit of the high byte turns an unsigned word into the signed
                ' value that BZERO 32768 restores. For example, raw 0x0005 is stored as 0x8005 =
                ' −32763, and −32763 + 32768 = 5.
                row(target) = CByte(sweep(source) Xor &H80)
                row(target + 1) = sweep(source + 1)
            Next
            output.Write(row, 0, row.Length)
            ' Progress is reported on sweep 0 and every 512th sweep after it. For example, with
            ' 1000 sweeps, a start of 50 and a span of 50, sweep 512 reports 50 + ⌊513·50/1000⌋ =
            ' 75. The Long product avoids Int32 overflow.
            If sweepNumber Mod 512 = 0 AndAlso progress IsNot Nothing Then
                progress.Report(progressStart + CInt(Math.Floor(CDbl((sweepNumber + 1L) * progressSpan) / info.SweepCount)))
            End If
        Next
        ' Data blocks are padded with zero bytes.
        PadToFitsBlock(output)
    End Sub

    Private Shared Sub WriteHeaderCards(output As Stream, cards As IEnumerable(Of String))
        For Each card In cards
            ' Longer cards are cut to 80 characters and shorter ones are space-filled, so every
            ' card is exactly 80 ASCII bytes.
            Dim bytes = Encoding.ASCII.GetBytes(If(card.Length > 80, card.Substring(0, 80), card.PadRight(80)))
            output.Write(bytes, 0, bytes.Length)
        Next
        ' Header blocks are padded with ASCII spaces (32).
        PadToFitsBlock(output, 32)
    End Sub

    Private Shared Sub PadToFitsBlock(output As Stream, Optional fill As Byte = 0)
        ' Position is the absolute file offset. Because every earlier section ends on a block
        ' boundary, this also pads the current section. For example, 40 cards are 3200 bytes, so
        ' the remainder is 320 and 2560 bytes are added.
        Dim remainder As Integer = CInt(output.Position Mod FitsBlockSize)
        If remainder = 0 Then Return
        Dim padding = Enumerable.Repeat(fill, FitsBlockSize - remainder).ToArray()
        output.Write(padding, 0, padding.Length)
    End Sub

    Private Shared Function ValueCard(keyword As String, value As String, Optional comment As String = "") As String
        ' The keyword fills columns 1–8, "= " fills columns 9–10, and the value is right-aligned
        ' to end at column 30. For example, NAXIS 2 gives "NAXIS   = " followed by 19 spaces and
        ' "2".
        Dim card = keyword.PadRight(8) & "= " & value.PadLeft(20)
        If comment.Length > 0 Then card &= " / " & comment
        Return card.PadRight(80)
    End Function

    Private Shared Function LogicalCard(keyword As String, value As Boolean, Optional comment As String = "") As String
        Return ValueCard(keyword, If(value, "T", "F"), comment)
    End Function

    Private Shared Function IntegerCard(keyword As String, value As Long, Optional comment As String = "") As String
        Return ValueCard(keyword, value.ToString(CultureInfo.InvariantCulture), comment)
    End Function

    Private Shared Function FloatCard(keyword As String, value As Double, Optional comment As String = "") As String
        ' G15 keeps at most 15 significant digits in invariant form. Whole numbers print without a
        ' decimal point, so 1 becomes "1".
        Return ValueCard(keyword, value.ToString("G15", CultureInfo.InvariantCulture), comment)
    End Function

    Private Shared Function StringCard(keyword As String, value As String, Optional comment As String = "") As String
        ' Quotes are doubled as FITS requires. The 66-character limit keeps the quoted value
        ' within 78 columns; a cut through a doubled quote drops its first half.
        Dim escaped = (If(value, "")).Replace("'", "''")
        If escaped.Length > 66 Then escaped = escaped.Substring(0, 66)
        ' The count is of trailing quotes after the cut. An odd count means a lone quote would be
        ' left to close the string early.
        If (escaped.Length - escaped.TrimEnd("'"c).Length) Mod 2 = 1 Then escaped = escaped.Substring(0, escaped.Length - 1)
        Dim quoted = "'" & escaped & "'"
        ' Padding the quoted text to 20 puts its closing quote at column 30 or later.
        Dim element = keyword.PadRight(8) & "= " & quoted.PadRight(20)
        If comment.Length > 0 Then element &= " / " & comment
        Return element.PadRight(80)
    End Function

    Private Shared Function CommentCard(text As String) As String
        Return ("COMMENT " & text).PadRight(80)
    End Function

    Private Shared Sub AddStringIfPresent(cards As List(Of String), keyword As String, value As String)
        If Not String.IsNullOrWhiteSpace(value) Then cards.Add(StringCard(keyword, value.Trim()))
    End Sub

    Private Shared Function FitsDate(value As Date) As String
        Return value.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function MetadataValue(metadata As String, key As String) As String
        If String.IsNullOrEmpty(metadata) Then Return ""
        ' Items are separated by character 255. The first item beginning with the key, in any
        ' case, wins. Whatever follows the key, minus leading "=" and spaces, is the value:
        ' "RECEIVERNAMEabc" and "RECEIVERNAME = abc" both give "abc". No match gives "".
        For Each item In metadata.Split(ChrW(255))
            Dim text = item.Trim()
            If text.StartsWith(key, StringComparison.OrdinalIgnoreCase) Then
                Return text.Substring(key.Length).TrimStart("="c, " "c).Trim()
            End If
        Next
        Return ""
    End Function

    Private Shared Function RemoveMetadataBlock(notes As String) As String
        If String.IsNullOrWhiteSpace(notes) Then Return ""
        ' The block opens with "*[[" and normally closes with the four-character "*]]*". If that
        ' is absent, the three-character "]]*" is tried. If neither is found, everything from the
        ' opening marker on is dropped. For example, "Imported from a.sps*[[*LOWF10*]]*" becomes
        ' "Imported from a.sps".
        Dim start = notes.IndexOf("*[[", StringComparison.Ordinal)
        If start < 0 Then Return notes.Trim()
        Dim finish = notes.IndexOf("*]]*", start, StringComparison.Ordinal)
        Dim length = 4
        If finish < 0 Then
            finish = notes.IndexOf("]] *".Replace(" ", ""), start, StringComparison.Ordinal)
            length = 3
        End If
        If finish < 0 Then Return notes.Substring(0, start).Trim()
        Return (notes.Substring(0, start) & notes.Substring(finish + length)).Trim()
    End Function

    Private Shared Iterator Function SplitCommentText(text As String) As IEnumerable(Of String)
        ' Line breaks of any style become spaces so the text wraps as one paragraph.
        Dim remaining = (If(text, "")).Replace(ControlChars.CrLf, " ").Replace(ControlChars.Cr, " ").Replace(ControlChars.Lf, " ").Trim()
        While remaining.Length > 0
            Dim length = Math.Min(72, remaining.Length)
            If length < remaining.Length Then
                ' The search runs backward from index 71 across the first 72 characters. A space
                ' past index 20 becomes the break; otherwise the text is cut at 72 to avoid very
                ' short pieces. For example, 100 characters with the last early space at 60 yield
                ' 60 characters, then the remaining 39.
                Dim space = remaining.LastIndexOf(" "c, length - 1, length)
                If space > 20 Then length = space
            End If
            Yield remaining.Substring(0, length).Trim()
            remaining = remaining.Substring(length).TrimStart()
        End While
    End Function
End Class
