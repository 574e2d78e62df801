' Writes one time series per SPS file: a fixed-width header copied from the SPS header, a metadata
' block, then one unsigned 16-bit value per sweep. Export settles the channel once, from a
' frequency mapped linearly across the band or from a 1-based channel number. It then streams the
' sweeps through SpsFileReader.ReadSweepRecord and keeps, per sweep, either the mean of all
' channels or the one selected channel for the chosen receiver.
Imports System.Globalization
Imports System.IO
Imports System.Text

Public NotInheritable Class SkyPipeFileExporter

    Private Sub New()
    End Sub

    Public Shared Sub Export(info As SpsFile, outputPath As String, useAverage As Boolean, useFrequency As Boolean, selectedValue As Decimal, receiverIndex As Integer)
        If info Is Nothing OrElse info.SweepCount <= 0 Then
            Throw New InvalidDataException("The SPS file contains no sweeps.")
        End If

        ' Clamps into 0..ReceiverCount-1; a ReceiverCount of 0 still ends at 0.
        receiverIndex = Math.Max(0, Math.Min(info.ReceiverCount - 1, receiverIndex))

        Dim selectedChannel As Integer = 0
        If Not useAverage Then
            If useFrequency Then
                Dim frequencyHz As Double = CDbl(selectedValue) * 1000000.0R
                ' Linear map onto 0..Channels-1 with CInt rounding: for 10 to 30 MHz over 201
                ' channels, 20 MHz gives 0.5*200 = channel 100. A zero-width band maps to channel
                ' 0.
                selectedChannel = CInt(If(info.HighFrequencyHz = info.LowFrequencyHz, 0.0R, (frequencyHz - info.LowFrequencyHz) / (info.HighFrequencyHz - info.LowFrequencyHz)) * (info.Header.Channels - 1))
            Else
                selectedChannel = CInt(selectedValue) - 1
            End If
            ' Out-of-band frequencies or channel numbers fall to the first or last channel instead
            ' of being rejected.
            selectedChannel = Math.Max(0, Math.Min(info.Header.Channels - 1, selectedChannel))
        End If

        ' The label shows the chosen channel's own frequency, not the typed value; Math.Max(1,
        ' ...) stops a one-channel file from dividing by zero. The example above yields 20.000MHz.
        Dim selectedLabel As String = If(
            useAverage,
            "ALL Channels",
            ((info.LowFrequencyHz + selectedChannel * (info.HighFrequencyHz - info.LowFrequencyHz) / Math.Max(1, info.Header.Channels - 1)) / 1000000.0R).ToString("0.000", CultureInfo.InvariantCulture) & "MHz"
        )

        ' Fields are separated by character 255, and the block is written with its byte length in
        ' front.
        Dim metadata As String = "Exported from Spectrograph Data File*[[*Logged Using UT" & ChrW(255) &
                                 "No Time Stamps" & ChrW(255) &
                                 "Integer Save" & ChrW(255) &
                                 "SOURCE SPS FILE " & Path.GetFileName(info.FilePath) & ChrW(255) &
                                 "EXPORTED FREQUENCY " & selectedLabel & ChrW(255) &
                                 "CHL0 " & selectedLabel & ChrW(255) &
                                 "*]]*"
        Dim metadataBytes() As Byte = Encoding.GetEncoding(28591).GetBytes(metadata)

        Using output As New FileStream(outputPath, FileMode.Create, FileAccess.Write, FileShare.None, 1024 * 1024)
            Using writer As New BinaryWriter(output, Encoding.GetEncoding(28591), True)
                WriteFixed(writer, info.Header.Version, 10)
                writer.Write(info.Header.StartTime.ToOADate())
                writer.Write(info.Header.FinishTime.ToOADate())
                writer.Write(info.Header.Latitude)
                writer.Write(info.Header.Longitude)
                writer.Write(info.Header.MaximumValue)
                writer.Write(info.Header.MinimumValue)
                writer.Write(info.Header.TimeZoneMinutes)
                WriteFixed(writer, info.Header.Source, 10)
                WriteFixed(writer, info.Header.Author, 20)
                WriteFixed(writer, info.Header.LocalName, 20)
                WriteFixed(writer, info.Header.Location, 40)
                writer.Write(CShort(1))
                writer.Write(metadataBytes.Length)
                writer.Write(metadataBytes)
                Dim sweep(info.SweepSize - 1) As Byte

                Using input As New FileStream(info.FilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1024 * 1024, FileOptions.SequentialScan)
                    input.Position = info.DataOffset

                    For sweepIndex As Long = 0 To info.SweepCount - 1
                        SpsFileReader.ReadSweepRecord(input, info, sweepIndex, sweep)
                        Dim value As Integer
                        If useAverage Then
                            Dim sum As Long = 0
                            For channel As Integer = 0 To info.Header.Channels - 1
                                ' Samples are big-endian 16-bit values, receivers interleaved
                                ' within each channel, so channel c of receiver r starts at byte
                                ' (c*ReceiverCount + r)*2.
                                Dim offset As Integer = (channel * info.ReceiverCount + receiverIndex) * 2
                                sum += sweep(offset) * 256 + sweep(offset + 1)
                            Next
                            value = CInt(sum \ info.Header.Channels)
                        Else
                            ' The index is mirrored, so channel 0, the low end in selectedLabel,
                            ' comes from the last slot of the record; averaging does not depend on
                            ' order.
                            Dim offset As Integer = ((info.Header.Channels - 1 - selectedChannel) * info.ReceiverCount + receiverIndex) * 2
                            value = sweep(offset) * 256 + sweep(offset + 1)
                        End If
                        ' The clamp keeps CUShort from overflowing; BinaryWriter writes
                        ' little-endian, unlike the source samples.
                        writer.Write(CUShort(Math.Max(0, Math.Min(65535, value))))
                    Next
                End Using
            End Using
        End Using
    End Sub

    Private Shared Sub WriteFixed(writer As BinaryWriter, value As String, length As Integer)
        Dim bytes(length - 1) As Byte
        For index = 0 To bytes.Length - 1
            ' Short strings are padded with spaces rather than zeros, and longer ones are cut to
            ' length bytes.
            bytes(index) = CByte(AscW(" "c))
        Next
        Dim source() As Byte = Encoding.GetEncoding(28591).GetBytes(If(value, ""))
        Array.Copy(source, bytes, Math.Min(source.Length, bytes.Length))
        writer.Write(bytes)
    End Sub

End Class
