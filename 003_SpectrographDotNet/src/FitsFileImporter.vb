' Converts an RSS-FITS file written by the exporter back into an SPS recording. ReadHeader parses
' each header into a FitsImage holding its card values, data offset, data length and the offset of
' the next header. ConvertToSps checks that the primary image is this program's 2-D 16-bit layout.
' For two receivers it also locates the SPECTRUM2 extension at the primary's next-header offset.
' It then writes an SPS header, notes carrying a metadata block, and one sweep per image row:
' channels in reverse order, receivers interleaved, each word unsigned big-endian, and each sweep
' ending in FE FE. Text is encoded as code page 28591 (ISO-8859-1), so each character is one byte.
Imports System.Globalization
Imports System.IO
Imports System.Text

''' ---------------------------------------------------------------------------------------
''' <summary>
''' Reads an RSS-FITS file exported by CaldaTra Spectrograph .NET and converts it to SPS.
''' The initial importer supports the raw primary images and optional SPECTRUM2 extension.
''' </summary>
''' ---------------------------------------------------------------------------------------
Public NotInheritable Class FitsFileImporter
    Private Const FitsBlockSize As Integer = 2880

    Private Sub New()
    End Sub

    Public Shared Sub ConvertToSps(fitsPath As String, spsPath As String,
                                   progress As IProgress(Of Integer), cancellationToken As Threading.CancellationToken)
        ' This is set only once the SPS stream exists, so cleanup never deletes a file this call
        ' did not open.
        Dim outputCreated As Boolean
        Try
            ' Random access suits the per-sweep seeks between the two images.
            Using stream As New FileStream(fitsPath, FileMode.Open, FileAccess.Read, FileShare.Read, 1048576, FileOptions.RandomAccess)
                Dim primary = ReadHeader(stream, 0L)
                If Not HeaderValue(primary, "RSSFMT").Equals("RSS-FITS", StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("This initial FITS reader supports RSS-FITS files exported by CaldaTra Spectrograph.")
                End If
                If HeaderInteger(primary, "BITPIX") <> 16 OrElse HeaderInteger(primary, "NAXIS") <> 2 Then
                    Throw New InvalidDataException("The RSS-FITS primary image is not a two-dimensional 16-bit observation.")
                End If

                ' The channel count must fit 1 to Int32.MaxValue for the row buffers. Sweeps stays
                ' Long.
                Dim channels = CheckedInteger(HeaderInteger(primary, "NAXIS1"), "frequency channel count")
                Dim sweeps = HeaderInteger(primary, "NAXIS2")
                If channels <= 0 OrElse sweeps <= 0 Then Throw New InvalidDataException("The FITS image dimensions are invalid.")

                ' RCVRCNT is clamped to 1 or 2, and a missing value means 1. For example, 3 is
                ' treated as 2.
                Dim receiverCount = CInt(Math.Max(1L, Math.Min(2L, HeaderInteger(primary, "RCVRCNT", 1L))))
                Dim secondary As FitsImage = Nothing
                If receiverCount = 2 Then
                    secondary = ReadHeader(stream, primary.NextHduOffset)
                    If Not HeaderValue(secondary, "EXTNAME").Equals("SPECTRUM2", StringComparison.OrdinalIgnoreCase) OrElse
                       HeaderInteger(secondary, "NAXIS1") <> channels OrElse HeaderInteger(secondary, "NAXIS2") <> sweeps Then
                        Throw New InvalidDataException("The RSS-FITS Receiver 2 image is missing or has different dimensions.")
                    End If
                End If

                Dim startTime = HeaderDate(primary, "DATE-OBS")
                Dim finishTime = HeaderDate(primary, "DATE-END")
                ' The frequency at pixel 1 is taken from the reference pixel. For example, with
                ' CRVAL1 = 20e6, CRPIX1 = 11 and CDELT1 = 1e6, this gives 20e6 − 10e6 = 10e6 Hz.
                Dim lowFrequency = HeaderDouble(primary, "CRVAL1") + (1.0R - HeaderDouble(primary, "CRPIX1", 1)) * HeaderDouble(primary, "CDELT1")
                Dim highFrequency = lowFrequency + (channels - 1) * HeaderDouble(primary, "CDELT1")
                Dim adcMax = CInt(HeaderInteger(primary, "ADCMAX", 65535L))
                Dim notes = BuildSpsNotes(primary, channels, sweeps, lowFrequency, highFrequency, adcMax, receiverCount)
                ' In ISO-8859-1 the byte count equals the character count, and WriteSpsHeader
                ' stores it ahead of the notes.
                Dim notesBytes = Encoding.GetEncoding(28591).GetBytes(notes)

                Using output As New FileStream(spsPath, FileMode.Create, FileAccess.Write, FileShare.None, 1048576, FileOptions.SequentialScan),
                      writer As New BinaryWriter(output, Encoding.GetEncoding(28591), True)
                    outputCreated = True
                    WriteSpsHeader(writer, primary, startTime, finishTime, channels, notesBytes.Length, adcMax)
                    writer.Write(notesBytes)

                    Dim primaryRow(channels * 2 - 1) As Byte
                    Dim secondaryRow As Byte() = If(receiverCount = 2, New Byte(channels * 2 - 1) {}, Nothing)
                    For sweep = 0 To sweeps - 1
                        cancellationToken.ThrowIfCancellationRequested()
                        ' Both images are read row by row, so each sweep seeks to its row in each
                        ' image. Sweep is Long here, so the offset product cannot overflow Int32.
                        stream.Position = primary.DataOffset + sweep * primaryRow.Length
                        stream.ReadExactly(primaryRow)
                        If receiverCount = 2 Then
                            stream.Position = secondary.DataOffset + sweep * secondaryRow.Length
                            stream.ReadExactly(secondaryRow)
                        End If

                        For channel = 0 To channels - 1
                            ' The column order is reversed back, undoing the exporter's mapping.
                            ' Receiver 1 and receiver 2 words alternate per channel.
                            Dim fitsChannel = (channels - 1) - channel
                            WriteUnsignedFitsWord(writer, primaryRow, fitsChannel * 2, primary)
                            If receiverCount = 2 Then WriteUnsignedFitsWord(writer, secondaryRow, fitsChannel * 2, secondary)
                        Next
                        ' Every sweep ends with FE FE, the marker the exporter checks for.
                        writer.Write(CByte(&HFE))
                        writer.Write(CByte(&HFE))

                        If sweep Mod 512 = 0 AndAlso progress IsNot Nothing Then
                            ' This is the percentage rounded by CInt. For example, sweep 512 of
                            ' 1000 gives 51.3, which becomes 51.
                            progress.Report(CInt(CDbl((sweep + 1L) * 100L) / sweeps))
                        End If
                    Next
                End Using
            End Using

            progress?.Report(100)
        Catch
            Try
                If outputCreated AndAlso File.Exists(spsPath) Then File.Delete(spsPath)
            Catch
            End Try
            Throw
        End Try
    End Sub

    Private Shared Function ReadHeader(stream As Stream, offset As Long) As FitsImage
        ' The offset must fall inside the file, so a two-receiver primary with no following
        ' extension fails here.
        If offset < 0 OrElse offset >= stream.Length Then Throw New InvalidDataException("A required FITS header is missing.")
        stream.Position = offset
        Dim result As New FitsImage
        Dim card(79) As Byte
        Dim endFound As Boolean
        Do
            ' ReadExactly throws at end of file, so a header without an END card ends in an
            ' exception.
            stream.ReadExactly(card)
            Dim text = Encoding.ASCII.GetString(card)
            Dim keyword = text.Substring(0, 8).Trim()
            If keyword.Equals("END", StringComparison.Ordinal) Then
                endFound = True
                Exit Do
            End If
            ' "RCVRCOUNT" is nine characters, so its "=" sits in column 10 rather than column 9.
            ' It is accepted separately and stored under RCVRCNT.
            If text.StartsWith("RCVRCOUNT=", StringComparison.Ordinal) Then
                result.Values("RCVRCNT") = ParseCardValue(text.Substring(10))
            ElseIf text.Length >= 10 AndAlso text(8) = "="c Then
                result.Values(keyword) = ParseCardValue(text.Substring(10))
            End If
        Loop
        If Not endFound Then Throw New InvalidDataException("The FITS header has no END card.")

        ' Data starts at the first block boundary after the END card. For example, 40 cards end at
        ' 3200, so data starts at 5760.
        result.DataOffset = RoundUp(stream.Position, FitsBlockSize)
        Dim bits = Math.Abs(HeaderInteger(result, "BITPIX"))
        Dim elements As Long = 1
        ' The data size is the product of all NAXISn times |BITPIX| bits, with each step checked
        ' against Long overflow. For example, 91 × 1000 × 16 / 8 = 182000 bytes.
        For axis = 1 To CInt(HeaderInteger(result, "NAXIS"))
            Dim dimension = HeaderInteger(result, "NAXIS" & axis.ToString(CultureInfo.InvariantCulture))
            If dimension < 0 OrElse (dimension > 0 AndAlso elements > Long.MaxValue \ dimension) Then Throw New InvalidDataException("The FITS image dimensions are too large.")
            elements *= dimension
        Next
        ' A missing or zero BITPIX fails here.
        If bits <= 0 OrElse elements > Long.MaxValue \ bits Then Throw New InvalidDataException("The FITS image size is invalid.")
        result.DataLength = (elements * bits) \ 8L
        ' For example, 5760 + 182000 = 187760 rounds up to 190080.
        result.NextHduOffset = RoundUp(result.DataOffset + result.DataLength, FitsBlockSize)
        Return result
    End Function

    Private Shared Function ParseCardValue(field As String) As String
        Dim value = field.TrimStart()
        ' For a quoted string, doubled quotes collapse and the first single quote ends the value.
        ' For example, "'it''s'  / x" gives "it's". Trailing spaces are dropped. An unclosed
        ' string runs to the end of the card.
        If value.StartsWith("'", StringComparison.Ordinal) Then
            Dim text As New System.Text.StringBuilder
            Dim index = 1
            While index < value.Length
                If value(index) = "'"c Then
                    If index + 1 >= value.Length OrElse value(index + 1) <> "'"c Then
                        Exit While
                    End If
                    text.Append("'"c)
                    index += 2
                Else
                    text.Append(value(index))
                    index += 1
                End If
            End While
            Return text.ToString().TrimEnd()
        End If
        ' For an unquoted value, anything after "/" is the card comment.
        Dim comment = value.IndexOf("/"c)
        Return (If(comment >= 0, value.Substring(0, comment), value)).Trim()
    End Function

    Private Shared Sub WriteUnsignedFitsWord(writer As BinaryWriter, row As Byte(), offset As Integer, header As FitsImage)
        ' The bytes are read big-endian, reinterpreted as signed 16-bit, and then scaled. For
        ' example, bytes 80 05 give 32773, which is −32763 as a signed value, and adding BZERO
        ' 32768 gives 5. Results outside 0–65535 are rejected.
        Dim word = CInt(row(offset)) << 8 Or row(offset + 1)
        Dim stored = If(word >= 32768, word - 65536, word)
        Dim physical = CInt(stored * HeaderDouble(header, "BSCALE", 1) + HeaderDouble(header, "BZERO"))
        If physical < 0 OrElse physical > 65535 Then
            Throw New InvalidDataException("A FITS ADC value is outside the unsigned 16-bit range.")
        End If
        writer.Write(CByte((physical >> 8) And &HFF))
        writer.Write(CByte(physical And &HFF))
    End Sub

    Private Shared Function BuildSpsNotes(header As FitsImage, channels As Integer, sweeps As Long,
                                          lowFrequency As Double, highFrequency As Double, adcMax As Integer,
                                          receiverCount As Integer) As String
        ' A missing SPSFILE leaves just "Imported from".
        Dim prefix = $"Imported from {HeaderValue(header, "SPSFILE")}".Trim()
        ' Min and Max keep LOWF at or below HIF even when CDELT1 is negative. Each key is followed
        ' directly by its value, matching how the exporter's MetadataValue reads RECEIVERNAME.
        Dim items As New List(Of String) From {
            "LOWF" & CInt(Math.Min(lowFrequency, highFrequency)).ToString(CultureInfo.InvariantCulture),
            "HIF" & CInt(Math.Max(lowFrequency, highFrequency)).ToString(CultureInfo.InvariantCulture),
            "STEPS" & channels.ToString(CultureInfo.InvariantCulture),
            "SWEEPS" & sweeps.ToString(CultureInfo.InvariantCulture),
            "ADCRES" & adcMax.ToString(CultureInfo.InvariantCulture),
            "DUALSPECFILE" & If(receiverCount = 2, "TRUE", "FALSE")}
        Dim receiver = HeaderValue(header, "INSTRUME")
        If receiver.Length > 0 Then items.Add("RECEIVERNAME" & receiver)
        ' The items are wrapped in the "*[[*" and "*]]*" markers and separated by character 255.
        ' These are the same markers and separator the exporter strips and splits on.
        Return prefix & "*[[*" & String.Join(ChrW(255), items) & "*]]*"
    End Function

    Private Shared Sub WriteSpsHeader(writer As BinaryWriter, header As FitsImage, startTime As Date,
                                      finishTime As Date, channels As Integer, noteLength As Integer, adcMax As Integer)
        ' The header is written little-endian in fixed order: a 10-byte version, two OLE
        ' Automation dates, latitude, longitude, ADC maximum, a zero Double, a zero Int16, text
        ' fields of 10, 20, 20 and 40 bytes, the channel count as Int16 and the notes length as
        ' Int32. That totals 156 bytes.
        WriteFixed(writer, If(HeaderValue(header, "SPSVERS").Length > 0, HeaderValue(header, "SPSVERS"), "RSS-FITS"), 10)
        writer.Write(startTime.ToOADate())
        writer.Write(finishTime.ToOADate())
        writer.Write(HeaderDouble(header, "SITELAT"))
        writer.Write(HeaderDouble(header, "SITELONG"))
        writer.Write(CDbl(adcMax))
        writer.Write(0.0R)
        writer.Write(CShort(0))
        WriteFixed(writer, HeaderValue(header, "OBJECT"), 10)
        WriteFixed(writer, HeaderValue(header, "OBSERVER"), 20)
        WriteFixed(writer, HeaderValue(header, "OBSERVAT"), 20)
        WriteFixed(writer, HeaderValue(header, "LOCATION"), 40)
        ' More than 32767 channels makes CShort throw, and the caller's Catch then deletes the
        ' partial output.
        writer.Write(CShort(channels))
        writer.Write(noteLength)
    End Sub

    Private Shared Sub WriteFixed(writer As BinaryWriter, value As String, length As Integer)
        ' The field is space-filled and the text is cut to fit. For example, "ABC" in a 10-byte
        ' field becomes "ABC" plus 7 spaces.
        Dim fixedValue(length - 1) As Byte
        For index = 0 To fixedValue.Length - 1
            fixedValue(index) = CByte(32)
        Next
        Dim bytes = Encoding.GetEncoding(28591).GetBytes(If(value, ""))
        Array.Copy(bytes, fixedValue, Math.Min(bytes.Length, fixedValue.Length))
        writer.Write(fixedValue)
    End Sub

    Private Shared Function HeaderValue(header As FitsImage, keyword As String) As String
        Dim value As String = Nothing
        ' A missing keyword gives "". Lookups ignore case.
        If header.Values.TryGetValue(keyword, value) Then Return value
        Return ""
    End Function

    Private Shared Function HeaderInteger(header As FitsImage, keyword As String, Optional defaultValue As Long = 0) As Long
        Dim value As Long
        ' The value must be a plain integer. "1.0" or a missing value returns the default.
        Return If(Long.TryParse(HeaderValue(header, keyword), NumberStyles.Integer, CultureInfo.InvariantCulture, value), value, defaultValue)
    End Function

    Private Shared Function HeaderDouble(header As FitsImage, keyword As String, Optional defaultValue As Double = 0) As Double
        Dim value As Double
        ' Fortran-style exponents are accepted by turning D into E. For example, "1.5D6" becomes
        ' 1.5E6.
        Return If(Double.TryParse(Text.RegularExpressions.Regex.Replace(HeaderValue(header, keyword), "D", "E", Text.RegularExpressions.RegexOptions.IgnoreCase),
                                  NumberStyles.Float, CultureInfo.InvariantCulture, value), value, defaultValue)
    End Function

    Private Shared Function HeaderDate(header As FitsImage, keyword As String) As Date
        Dim value As Date
        ' With no zone in the text, it is taken as UTC and kept unshifted. The exporter's
        ' "yyyy-MM-ddTHH:mm:ss.fff" form parses here.
        If Date.TryParse(HeaderValue(header, keyword), CultureInfo.InvariantCulture,
                         DateTimeStyles.AllowLeadingWhite Or DateTimeStyles.AllowTrailingWhite Or
                         DateTimeStyles.AllowInnerWhite Or DateTimeStyles.AssumeUniversal Or DateTimeStyles.AdjustToUniversal, value) Then Return value
        Throw New InvalidDataException("The FITS " & keyword & " value is missing or invalid.")
    End Function

    Private Shared Function CheckedInteger(value As Long, description As String) As Integer
        If value < 1 OrElse value > Integer.MaxValue Then Throw New InvalidDataException("The FITS " & description & " is invalid.")
        Return CInt(value)
    End Function

    Private Shared Function RoundUp(value As Long, blockSize As Integer) As Long
        If value < 0 OrElse value > Long.MaxValue - blockSize + 1 Then Throw New InvalidDataException("The FITS file offset is invalid.")
        ' For example, 3200 rounds to 5760, and 5760 stays 5760. The guard keeps value + blockSize
        ' − 1 from overflowing.
        Return ((value + blockSize - 1) \ blockSize) * blockSize
    End Function

    ''' <summary>
    ''' Holds one header's card values plus the byte layout derived from them.
    ''' </summary>
    Private NotInheritable Class FitsImage
        Public Property Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Property DataOffset As Long
        Public Property DataLength As Long
        Public Property NextHduOffset As Long
    End Class
End Class
