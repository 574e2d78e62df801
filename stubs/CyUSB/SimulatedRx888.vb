' Plain software stand-in for an RX888 receiver on USB, used by the CyUSB stand-in. Its state comes
' from the environment variable RX888_STATE: "bootloader" (04B4:00F3), "operational" (04B4:00F1),
' anything else or unset means no receiver. RX888_SIGNAL_MHZ (default 10) sets the frequency of the
' sine the ADC sees. The setupapi stand-in reads the same variable, and a firmware download sets it
' to "operational" for this process.

Friend NotInheritable Class SimulatedRx888

    Friend Const VendorId As UShort = &H4B4US
    Friend Const BootloaderProductId As UShort = &HF3US
    Friend Const OperationalProductId As UShort = &HF1US
    Private Const StateVariable As String = "RX888_STATE"
    Private Const BytesPerSecond As Double = 128000000.0
    Private Const BlockSamples As Integer = 1 << 20
    Private Const NoiseRms As Double = 30.0

    Private Shared ReadOnly gate As New Object()
    Private Shared ReadOnly clock As New Stopwatch()
    Private Shared streaming, clockProgrammed, tunerActive As Boolean
    Private Shared streamedBytes As Long
    Private Shared directAttenuationSteps As Integer, directVga As Integer = 150
    Private Shared tunerAttenuation, tunerVga As Integer
    Private Shared block As Byte()
    Private Shared blockLevelDb As Double = Double.NaN

    Friend Shared ReadOnly Property State As String
        Get
            Return If(Environment.GetEnvironmentVariable(StateVariable), "").Trim().ToLowerInvariant()
        End Get
    End Property

    ''' <summary>Checks an FX3 boot image ("CY", type B0, sections, checksum) and boots it.</summary>
    Friend Shared Function Download(image As Byte()) As FX3_FWDWNLOAD_ERROR_CODE
        If image.Length < 4 OrElse image(0) <> &H43 OrElse image(1) <> &H59 OrElse image(3) <> &HB0 Then
            Return FX3_FWDWNLOAD_ERROR_CODE.INVALID_FILE
        End If
        Dim position = 4, checksum As UInteger = 0
        Do
            If position + 8 > image.Length Then Return FX3_FWDWNLOAD_ERROR_CODE.CORRUPT_FIRMWARE_IMAGE_FILE
            Dim words = BitConverter.ToUInt32(image, position)
            position += 8
            ' A section of length zero carries the entry address and ends the image.
            If words = 0 Then Exit Do
            If words > (image.Length - position) \ 4 Then Return FX3_FWDWNLOAD_ERROR_CODE.CORRUPT_FIRMWARE_IMAGE_FILE
            For i = 1 To CInt(words)
                checksum = CUInt((checksum + CULng(BitConverter.ToUInt32(image, position))) And &HFFFFFFFFUL)
                position += 4
            Next
        Loop
        If position + 4 > image.Length OrElse BitConverter.ToUInt32(image, position) <> checksum Then
            Return FX3_FWDWNLOAD_ERROR_CODE.CORRUPT_FIRMWARE_IMAGE_FILE
        End If
        SyncLock gate
            streaming = False
            clockProgrammed = False
            tunerActive = False
        End SyncLock
        Environment.SetEnvironmentVariable(StateVariable, "operational")
        Console.Error.WriteLine("RX888 stand-in: firmware booted, re-enumerating as 04B4:00F1")
        Return FX3_FWDWNLOAD_ERROR_CODE.SUCCESS
    End Function

    Friend Shared Function VendorRequest(request As Byte, value As UShort, index As UShort, data As Byte(), length As Integer) As Boolean
        SyncLock gate
            Select Case request
                Case &HAA
                    streaming = True
                    streamedBytes = 0
                    clock.Restart()
                    Console.Error.WriteLine("RX888 stand-in: start streaming")
                Case &HAB
                    If streaming Then Console.Error.WriteLine("RX888 stand-in: stop streaming")
                    streaming = False
                Case &HAE
                    ' Register writes to the Si5351 at bus address C0 program the 64 MHz ADC clock.
                    If value = &HC0 AndAlso length > 0 Then clockProgrammed = True
                Case &HAD, &HB5
                    ' GPIO word and tuner frequency: accepted; the simulated signal is direct.
                Case &HB4
                    tunerActive = True
                Case &HB8
                    tunerActive = False
                Case &HB6
                    Select Case index
                        Case 10 : directAttenuationSteps = value
                        Case 11 : directVga = value
                        Case 1 : tunerAttenuation = value
                        Case 2 : tunerVga = value
                        Case Else : Return False
                    End Select
                Case Else
                    Return False
            End Select
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Copies the next length bytes of the sample stream into buffer and returns once the ADC would
    ''' have produced them. False when the device is not streaming.
    ''' </summary>
    Friend Shared Function ReadSamples(buffer As Byte(), length As Integer) As Boolean
        Dim first As Long, source As Byte()
        SyncLock gate
            If State <> "operational" OrElse Not streaming OrElse Not clockProgrammed Then Return False
            source = CurrentBlock()
            first = streamedBytes
            streamedBytes += length
        End SyncLock
        Dim copied = 0
        While copied < length
            Dim offset = CInt((first + copied) Mod source.Length)
            Dim count = Math.Min(length - copied, source.Length - offset)
            System.Buffer.BlockCopy(source, offset, buffer, copied, count)
            copied += count
        End While
        Dim wait = (first + length) / BytesPerSecond * 1000.0 - clock.Elapsed.TotalMilliseconds
        If wait >= 1 Then Threading.Thread.Sleep(CInt(wait))
        Return True
    End Function

    ''' <summary>One period-aligned block of the ADC signal at the present gain, remade when it changes.</summary>
    Private Shared Function CurrentBlock() As Byte()
        ' -27 dBFS at the default 3 dB attenuation and VGA 150; each dB of attenuation lowers it.
        Dim levelDb = If(tunerActive, -27.0 - tunerAttenuation + (tunerVga - 8),
                         -27.0 - directAttenuationSteps / 2.0 + (directVga - 150) / 10.0)
        If levelDb = blockLevelDb Then Return block
        Dim signalMhz As Double
        If Not Double.TryParse(Environment.GetEnvironmentVariable("RX888_SIGNAL_MHZ"), Globalization.NumberStyles.Float,
                               Globalization.CultureInfo.InvariantCulture, signalMhz) Then signalMhz = 10.0
        Dim cycles = Math.Round(signalMhz * 1000000.0 * BlockSamples / (BytesPerSecond / 2))
        Dim amplitude = 32768.0 * 10.0 ^ (levelDb / 20.0)
        Dim random As New Random()
        Dim samples(BlockSamples - 1) As Short
        For i = 0 To BlockSamples - 1
            Dim noise = NoiseRms * Math.Sqrt(-2.0 * Math.Log(1.0 - random.NextDouble())) * Math.Cos(2.0 * Math.PI * random.NextDouble())
            Dim sample = amplitude * Math.Sin(2.0 * Math.PI * cycles * i / BlockSamples) + noise
            samples(i) = CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(sample))))
        Next
        block = New Byte(BlockSamples * 2 - 1) {}
        System.Buffer.BlockCopy(samples, 0, block, 0, block.Length)
        blockLevelDb = levelDb
        Console.Error.WriteLine($"RX888 stand-in: {signalMhz} MHz sine at {levelDb:F1} dBFS")
        Return block
    End Function

End Class
