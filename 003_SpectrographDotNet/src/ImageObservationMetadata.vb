' Builds a plain-text block of observation fields for a saved waterfall image, embeds it in the
' image file, and reads it back. Create assembles the text. Write rewrites the whole file, adding
' the text as a JPEG COM segment right after the start marker or as a PNG iTXt chunk just before
' IEND. Read walks the container structure for a comment containing CALDATRA; if that finds
' nothing, it scans the raw bytes, then recovers START and END times from the text. The CALDATRA
' marker and the START/END line layout are the contract between writer and reader.
Imports System.Globalization
Imports System.Text

''' <summary>
''' Observation metadata associated with a saved waterfall image.
''' </summary>
Public NotInheritable Class ImageObservationMetadata
  Public Property StartTime As Date
  Public Property EndTime As Date
  Public Property Comment As String = ""

  ''' <summary>
  ''' Builds the compact image metadata from header and recording information.
  ''' </summary>
  Public Shared Function Create(file As SpsFile, startTime As Date, endTime As Date, receiverName As String) As ImageObservationMetadata
    Dim builder As New StringBuilder()

    ' Both readers and the raw byte scan find the comment by searching for "CALDATRA", so this
    ' line must stay first and keep that word.
    builder.AppendLine("CALDATRA PUBLISHING")
    builder.AppendLine("PROGRAM: CALDATRA SPECTROGRAPH")
    builder.AppendLine("VER: " & file.Header.Version)
    builder.AppendLine("OB: " & file.Header.LocalName)
    ' Invariant culture keeps a dot as the decimal separator whatever the machine's regional
    ' settings.
    builder.AppendLine("LATITUDE: " & file.Header.Latitude.ToString(CultureInfo.InvariantCulture))
    builder.AppendLine("LONGITUDE: " & file.Header.Longitude.ToString(CultureInfo.InvariantCulture))
    ' These two lines are what Read parses back; FormatTimestamp's double-space layout is the
    ' first pattern ParseFieldTime tries.
    builder.AppendLine("START: " & FormatTimestamp(startTime))
    builder.AppendLine("END: " & FormatTimestamp(endTime))
    builder.AppendLine("HIGH FREQ: " & file.HighFrequencyHz.ToString(CultureInfo.InvariantCulture))
    builder.AppendLine("LOW FREQ: " & file.LowFrequencyHz.ToString(CultureInfo.InvariantCulture))
    builder.AppendLine("RECEIVER: " & receiverName)
    builder.AppendLine("NOTES: " & file.Notes)

    Return New ImageObservationMetadata() With {
      .StartTime = startTime,
      .EndTime = endTime,
      .Comment = builder.ToString()
    }
  End Function

  ''' <summary>
  ''' Writes compact metadata into JPEG or PNG files without affecting pixels.
  ''' </summary>
  Public Shared Sub Write(filePath As String, metadata As ImageObservationMetadata)
    Select Case IO.Path.GetExtension(filePath).ToLowerInvariant()
      Case ".jpg", ".jpeg"
        WriteJpegComment(filePath, metadata.Comment)
      Case ".png"
        WritePngComment(filePath, metadata.Comment)
      ' Any other extension leaves the file untouched, with no error, and the metadata is simply
      ' not stored.
      Case Else
        Exit Sub
    End Select
  End Sub

  ''' <summary>
  ''' Reads compact metadata from a saved waterfall image.
  ''' </summary>
  Public Shared Function Read(filePath As String) As ImageObservationMetadata
    Dim bytes As Byte() = IO.File.ReadAllBytes(filePath)
    ' A file not recognised as PNG goes through the JPEG reader, whose marker walk stops early on
    ' foreign data and ends in the raw-byte scan, so other formats still get one search.
    Dim comment As String = If(IsPng(bytes), ReadPngComment(bytes), ReadJpegComment(bytes))
    If String.IsNullOrWhiteSpace(comment) Then
      Throw New IO.InvalidDataException("No CaldaTra metadata was found in this image.")
    End If

    Dim startTime As Date = ParseFieldTime(comment, "START:")
    Dim endTime As Date = ParseFieldTime(comment, "END:")
    ' Equal or reversed times are rejected, so callers can rely on a positive span.
    If endTime <= startTime Then
      Throw New IO.InvalidDataException("The image metadata contains an invalid time span.")
    End If

    Return New ImageObservationMetadata() With {
      .StartTime = startTime,
      .EndTime = endTime,
      .Comment = comment
    }
  End Function

  Private Shared Function FormatTimestamp(value As Date) As String
    Return value.ToString("yyyy/MM/dd  HH:mm:ss.fff", CultureInfo.InvariantCulture)
  End Function

  ''' <summary>
  ''' Finds the value for a metadata line whose name ends with a colon.
  ''' For example: START:, END: etc..
  ''' </summary>
  Private Shared Function ParseFieldTime(comment As String, fieldName As String) As Date
    ' Normalising CRLF to LF lets one split handle either line-ending convention.
    Dim lines As String() = comment.Replace(vbCrLf, vbLf).Split(vbLf)

    For Each line In lines
      ' The first matching line whose value parses wins; a matching line that fails to parse is
      ' skipped and the search goes on.
      If line.TrimStart().StartsWith(fieldName, StringComparison.OrdinalIgnoreCase) Then
        ' Only the first colon is taken as the separator, so the colons inside the time stay in
        ' the value.
        Dim value As String = line.Substring(line.IndexOf(":"c) + 1).Trim()
        Dim parsed As Date
        Dim formats = {
          "yyyy/MM/dd  HH:mm:ss.fff",
          "yyyy/MM/dd HH:mm:ss.fff",
          "yyyy/MM/dd  HH:mm:ss",
          "yyyy/MM/dd HH:mm:ss"
        }

        If Date.TryParseExact(value, formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, parsed) Then
          Return parsed
        End If

        If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, parsed) Then
          Return parsed
        End If
      End If
    Next

    Throw New IO.InvalidDataException($"The image metadata does not contain a valid {fieldName.TrimEnd(":"c)} time.")
  End Function

  Private Shared Function IsPng(bytes As Byte()) As Boolean
    ' Compares the high-bit byte and the letters PNG of the signature, while still requiring all
    ' eight signature bytes to be present.
    Return bytes.Length >= 8 AndAlso bytes(0) = &H89 AndAlso Encoding.ASCII.GetString(bytes, 1, 3) = "PNG"
  End Function

  Private Shared Sub WriteJpegComment(filePath As String, comment As String)
    Dim bytes As Byte() = IO.File.ReadAllBytes(filePath)
    ' FF D8 is the JPEG start-of-image marker; the new segment goes directly after it.
    If bytes.Length < 2 OrElse bytes(0) <> &HFF OrElse bytes(1) <> &HD8 Then
      Throw New IO.InvalidDataException("The saved file is not a valid JPEG image.")
    End If

    Dim commentBytes As Byte() = Encoding.UTF8.GetBytes(comment)
    ' The 16-bit length field counts its own two bytes, so the payload is limited to 65535 - 2
    ' bytes.
    If commentBytes.Length > 65533 Then
      Throw New IO.InvalidDataException("The image comment is too large for a JPEG comment segment.")
    End If

    ' The output is SOI, FF FE, a big-endian length, the comment bytes, then the rest of the
    ' original file; a 100-byte comment gives length 102, written as 0 and 102. Writing again puts
    ' a new segment ahead of older ones.
    Using stream As New IO.MemoryStream(bytes.Length + commentBytes.Length + 4)
      stream.Write(bytes, 0, 2)
      stream.WriteByte(&HFF)
      stream.WriteByte(&HFE)
      stream.WriteByte(CByte((commentBytes.Length + 2) \ 256))
      stream.WriteByte(CByte((commentBytes.Length + 2) Mod 256))
      stream.Write(commentBytes, 0, commentBytes.Length)
      stream.Write(bytes, 2, bytes.Length - 2)
      IO.File.WriteAllBytes(filePath, stream.ToArray())
    End Using
  End Sub

  Private Shared Function ReadJpegComment(bytes As Byte()) As String
    Dim offset As Integer = 2

    While offset + 4 <= bytes.Length
      ' Non-FF bytes are skipped one at a time to find the next marker.
      If bytes(offset) <> &HFF Then
        offset += 1
        Continue While
      End If

      Dim markerType As Byte = bytes(offset + 1)
      ' DA starts compressed scan data and D9 ends the image, so no header segments follow either
      ' one.
      If markerType = &HDA OrElse markerType = &HD9 Then Exit While
      ' Restart markers D0–D7 have no length field, so only their two marker bytes are skipped.
      If markerType >= &HD0 AndAlso markerType <= &HD7 Then
        offset += 2
        Continue While
      End If

      Dim segmentLength As Integer = bytes(offset + 2) * 256 + bytes(offset + 3)
      ' A length below 2, or one running past the buffer, means the structure is malformed, so the
      ' walk stops and the raw scan takes over.
      If segmentLength < 2 OrElse offset + 2 + segmentLength > bytes.Length Then Exit While

      If markerType = &HFE Then
        ' The payload starts after the marker and length bytes and is segmentLength - 2 long;
        ' trailing NULs are dropped.
        Dim comment As String = Encoding.UTF8.GetString(bytes, offset + 4, segmentLength - 2).TrimEnd(ChrW(0))
        If comment.IndexOf("CALDATRA", StringComparison.OrdinalIgnoreCase) >= 0 Then
          Return comment
        End If
      End If

      offset += 2 + segmentLength
    End While

    Return ScanForLegacyComment(bytes)
  End Function

  Private Shared Sub WritePngComment(filePath As String, comment As String)
    Dim bytes As Byte() = IO.File.ReadAllBytes(filePath)
    If Not IsPng(bytes) Then
      Throw New IO.InvalidDataException("The saved file is not a valid PNG image.")
    End If

    ' IEND must stay the last chunk, so the comment chunk is spliced in at its offset.
    Dim insertionPoint As Integer = FindPngChunk(bytes, "IEND")
    If insertionPoint < 0 Then
      Throw New IO.InvalidDataException("The PNG image has no IEND chunk.")
    End If

    ' A standards-compliant uncompressed iTXt chunk for the Comment keyword
    Dim keyword As Byte() = Encoding.UTF8.GetBytes("Comment" & vbNullChar & vbNullChar & vbNullChar & vbNullChar & vbNullChar)
    Dim commentBytes As Byte() = Encoding.UTF8.GetBytes(comment)
    ' The five NULs after Comment are the keyword terminator, compression flag 0, compression
    ' method 0, and the terminators of the empty language tag and translated keyword; the UTF-8
    ' text follows directly.
    Dim chunkData(keyword.Length + commentBytes.Length - 1) As Byte
    Buffer.BlockCopy(keyword, 0, chunkData, 0, keyword.Length)
    Buffer.BlockCopy(commentBytes, 0, chunkData, keyword.Length, commentBytes.Length)

    Dim commentChunk As Byte() = MakePngChunk("iTXt", chunkData)
    Dim updatedBytes(bytes.Length + commentChunk.Length - 1) As Byte
    Buffer.BlockCopy(bytes, 0, updatedBytes, 0, insertionPoint)
    Buffer.BlockCopy(commentChunk, 0, updatedBytes, insertionPoint, commentChunk.Length)
    Buffer.BlockCopy(bytes, insertionPoint, updatedBytes, insertionPoint + commentChunk.Length, bytes.Length - insertionPoint)
    IO.File.WriteAllBytes(filePath, updatedBytes)
  End Sub

  Private Shared Function ReadPngComment(bytes As Byte()) As String
    ' Offset 8 skips the signature; each chunk is 4 length bytes, 4 type bytes, the data and a
    ' 4-byte CRC, hence the 12-byte overhead.
    Dim offset As Integer = 8

    While offset + 12 <= bytes.Length
      Dim chunkLength As Integer = ReadBigEndianInt(bytes, offset)
      ' A negative length (top bit set) or one past the end stops the walk; the Long sum keeps a
      ' huge length from overflowing Integer.
      If chunkLength < 0 OrElse offset + 12L + chunkLength > bytes.Length Then Exit While
      Dim chunkType As String = Encoding.ASCII.GetString(bytes, offset + 4, 4)

      ' tEXt chunks are also searched, though they are decoded as UTF-8 just like iTXt.
      If chunkType = "iTXt" OrElse chunkType = "tEXt" Then
        ' The whole chunk data is decoded, including the keyword and header bytes. Starting the
        ' result at "CALDATRA" drops them.
        Dim text As String = Encoding.UTF8.GetString(bytes, offset + 8, chunkLength)
        Dim start As Integer = text.IndexOf("CALDATRA", StringComparison.OrdinalIgnoreCase)
        If start >= 0 Then Return text.Substring(start).TrimEnd(ChrW(0))
      End If

      offset += 12 + chunkLength
    End While

    Return ScanForLegacyComment(bytes)
  End Function

  Private Shared Function ScanForLegacyComment(bytes As Byte()) As String
    ' Code page 28591 (ISO-8859-1) maps every byte to exactly one character, so string indices
    ' equal byte offsets.
    Dim binaryText As String = Encoding.GetEncoding(28591).GetString(bytes)
    Dim start As Integer = binaryText.IndexOf("CALDATRA", StringComparison.OrdinalIgnoreCase)
    If start < 0 Then Return Nothing
    Dim endMarker As Integer = binaryText.IndexOf("END:", start, StringComparison.OrdinalIgnoreCase)
    If endMarker < 0 Then Return Nothing
    ' The result stops at the end of the END line, so the frequency, receiver and notes lines are
    ' left out; with no newline, at most 80 characters past END: are kept.
    Dim commentEnd As Integer = binaryText.IndexOf(ChrW(10), endMarker)
    If commentEnd < 0 Then
      commentEnd = Math.Min(binaryText.Length, endMarker + 80)
    End If
    Return binaryText.Substring(start, commentEnd - start).Trim(ChrW(0), ChrW(13), ChrW(10))
  End Function

  ''' <summary>
  ''' Returns the offset of the chunk's length field, or -1 when the type is absent or the chunk
  ''' list is malformed.
  ''' </summary>
  Private Shared Function FindPngChunk(bytes As Byte(), wantedType As String) As Integer
    Dim offset As Integer = 8
    While offset + 12 <= bytes.Length
      Dim chunkLength As Integer = ReadBigEndianInt(bytes, offset)
      If chunkLength < 0 OrElse offset + 12L + chunkLength > bytes.Length Then Return -1
      Dim chunkType As String = Encoding.ASCII.GetString(bytes, offset + 4, 4)
      If chunkType = wantedType Then Return offset
      ' For example, a 13-byte IHDR chunk at offset 8 puts the next chunk at 8 + 12 + 13 = 33.
      offset += 12 + chunkLength
    End While
    Return -1
  End Function

  Private Shared Function MakePngChunk(chunkType As String, data As Byte()) As Byte()
    Dim typeBytes As Byte() = Encoding.ASCII.GetBytes(chunkType)
    Dim chunk(data.Length + 11) As Byte
    WriteBigEndianInt(chunk, 0, data.Length)
    Buffer.BlockCopy(typeBytes, 0, chunk, 4, 4)
    Buffer.BlockCopy(data, 0, chunk, 8, data.Length)
    ' PNG's CRC covers the type and the data but not the length field.
    Dim crcBytes(typeBytes.Length + data.Length - 1) As Byte
    Buffer.BlockCopy(typeBytes, 0, crcBytes, 0, typeBytes.Length)
    Buffer.BlockCopy(data, 0, crcBytes, typeBytes.Length, data.Length)
    WriteBigEndianUInt(chunk, 8 + data.Length, Crc32(crcBytes))
    Return chunk
  End Function

  Private Shared Function Crc32(data As Byte()) As UInteger
    ' This is the PNG CRC-32: the register starts at all ones, each byte is processed low bit
    ' first with the reflected polynomial, and the result is inverted.
    Dim crc As UInteger = UInteger.MaxValue
    For Each value In data
      crc = crc Xor value
      For bitIndex As Integer = 0 To 7
        If (crc And 1UI) <> 0 Then
          crc = (crc >> 1) Xor &HEDB88320UI
        Else
          crc >>= 1
        End If
      Next
    Next
    Return Not crc
  End Function

  Private Shared Function ReadBigEndianInt(bytes As Byte(), offset As Integer) As Integer
    ' A first byte with its top bit set gives a negative result, which both chunk walkers treat as
    ' invalid.
    Return (CInt(bytes(offset)) << 24) Or (CInt(bytes(offset + 1)) << 16) Or (CInt(bytes(offset + 2)) << 8) Or bytes(offset + 3)
  End Function

  Private Shared Sub WriteBigEndianInt(bytes As Byte(), offset As Integer, value As Integer)
    bytes(offset) = CByte((value >> 24) And &HFF)
    bytes(offset + 1) = CByte((value >> 16) And &HFF)
    bytes(offset + 2) = CByte((value >> 8) And &HFF)
    bytes(offset + 3) = CByte(value And &HFF)
  End Sub

  Private Shared Sub WriteBigEndianUInt(bytes As Byte(), offset As Integer, value As UInteger)
    ' An unsigned variant, so a CRC with its top bit set converts to bytes without overflow.
    bytes(offset) = CByte((value >> 24) And &HFFUI)
    bytes(offset + 1) = CByte((value >> 16) And &HFFUI)
    bytes(offset + 2) = CByte((value >> 8) And &HFFUI)
    bytes(offset + 3) = CByte(value And &HFFUI)
  End Sub
End Class
