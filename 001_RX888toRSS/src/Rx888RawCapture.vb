' Drives the RX888 through the CyUSB driver and reads raw 16-bit ADC samples from bulk endpoint
' 0x81. Each entry point finds the first device matching the vendor and product IDs, stops the FX3
' streamer and programs the sample clock over I2C. It then configures either the tuner path or the
' direct input path from Rx888OperatingSettings and starts streaming. CaptureStatistics and
' CaptureSamples each do one read and then attempt to stop the device, while StreamSession keeps
' it streaming for repeated reads until it is disposed. The module-level liveSession, guarded by
' liveSessionGate, lets ApplyLiveAttenuation reach the currently open session.
Imports CyUSB
Friend Module Rx888RawCapture

    Friend Sub ApplyLiveAttenuation()
        Dim session As StreamSession
        ' Only the reference is read under the gate. A session disposed after that is caught by
        ' ApplyAttenuation, which checks and writes under the same device lock as Dispose.
        SyncLock liveSessionGate : session = liveSession : End SyncLock
        ' liveSession is empty before any StreamSession has finished starting, and again after the
        ' registered session is disposed.
        If session Is Nothing Then
            Throw New InvalidOperationException("The RX888 live capture is not running.")
        End If
        session.ApplyAttenuation()
    End Sub

    ''' <summary>
    ''' Does one 1 MiB bulk read and summarizes it. The Finally sends a stop whether the read
    ''' succeeds or throws, and any error from that stop is swallowed so it cannot replace the
    ''' original exception.
    ''' </summary>
    Friend Function CaptureStatistics() As CaptureResult
        Using list As New USBDeviceList(CyConst.DEVICES_CYUSB)
            For i As Integer = 0 To list.Count - 1
                Dim device As CyUSBDevice = TryCast(list.Item(i), CyUSBDevice)
                ' The first matching device ends the search, because every path inside this block
                ' either returns or throws.
                If device IsNot Nothing AndAlso device.VendorID = Rx888VendorId AndAlso device.ProductID = Rx888ProductId Then
                    Dim input As CyBulkEndPoint = TryCast(device.EndPointOf(&H81), CyBulkEndPoint)
                    If input Is Nothing Then Throw New InvalidOperationException("RX888 bulk input endpoint 0x81 was not found.")
                    Try
                        ' Configuration is sent only while streaming is stopped, using the same
                        ' stop, configure, start order as the StreamSession constructor.
                        SendCommand(device, StopFx3, 0)
                        Configure64MhzSampleClock(device)
                        ConfigureInput(device)
                        SendCommand(device, StartFx3, 0)
                        Dim buffer(1048575) As Byte, length As Integer = buffer.Length
                        input.TimeOut = 4000
                        ' On success, length holds the number of bytes actually received, which
                        ' can be less than the 1,048,576-byte buffer.
                        If Not input.XferData(buffer, length) Then Throw New InvalidOperationException(String.Format("RX888 USB read failed (driver error {0}, status 0x{1:X8}).", input.LastError, input.NtStatus))
                        ' At least one full 16-bit sample is required, because CalculateStatistics
                        ' divides by the sample count.
                        If length < 2 Then Throw New InvalidOperationException("RX888 returned no ADC samples.")
                        Return CalculateStatistics(buffer, length)
                    Finally
                        Try : SendCommand(device, StopFx3, 0) : Catch : End Try
                    End Try
                End If
            Next
        End Using
        Throw New InvalidOperationException("The operational RX888 (04B4:00F1) was not found.")
    End Function

    ''' <summary>
    ''' Follows the same sequence as CaptureStatistics but does a single 128 KiB read for the FFT
    ''' and returns the raw samples, at most 65,536 of them.
    ''' </summary>
    Friend Function CaptureSamples() As Short()
        Using list As New USBDeviceList(CyConst.DEVICES_CYUSB)
            For i As Integer = 0 To list.Count - 1
                Dim device As CyUSBDevice = TryCast(list.Item(i), CyUSBDevice)
                If device IsNot Nothing AndAlso device.VendorID = Rx888VendorId AndAlso device.ProductID = Rx888ProductId Then
                    Dim input As CyBulkEndPoint = TryCast(device.EndPointOf(&H81), CyBulkEndPoint)
                    If input Is Nothing Then Throw New InvalidOperationException("RX888 bulk input endpoint 0x81 was not found.")
                    Try
                        SendCommand(device, StopFx3, 0)
                        Configure64MhzSampleClock(device)
                        ConfigureInput(device)
                        SendCommand(device, StartFx3, 0)
                        Dim bytes(131071) As Byte, length As Integer = bytes.Length
                        input.TimeOut = 4000
                        If Not input.XferData(bytes, length) Then Throw New InvalidOperationException("RX888 USB read failed while acquiring FFT data.")
                        ' An odd received length drops the final byte. For example, 131,071 bytes
                        ' give 65,535 samples.
                        Dim samples(length \ 2 - 1) As Short
                        Buffer.BlockCopy(bytes, 0, samples, 0, samples.Length * 2)
                        Return samples
                    Finally
                        Try : SendCommand(device, StopFx3, 0) : Catch : End Try
                    End Try
                End If
            Next
        End Using
        Throw New InvalidOperationException("The operational RX888 (04B4:00F1) was not found.")
    End Function

    ''' <summary>
    ''' Writes four register blocks to the clock generator at Si5351Address, with the values sent
    ''' exactly as listed, then pauses 10 ms before the caller's next command.
    ''' </summary>
    Private Sub Configure64MhzSampleClock(device As CyUSBDevice)
        SendI2c(device, &H1AUS, {0, &H1B, 0, &HE, &H97, 0, 0, &H13})
        SendI2c(device, &H2AUS, {0, 1, 0, 5, 0, 0, 0, 0})
        SendI2c(device, &HB1US, {&H20})
        SendI2c(device, &H10US, {&H4F})
        System.Threading.Thread.Sleep(10)
    End Sub

    ''' <summary>
    ''' The value travels as the data stage: 4 bytes here and 8 in SendCommand64, in BitConverter's
    ''' platform byte order.
    ''' </summary>
    Private Sub SendCommand(device As CyUSBDevice, request As Byte, value As UInt32)
        ControlWrite(device, request, 0, 0, BitConverter.GetBytes(value))
    End Sub

    Private Sub SendCommand64(device As CyUSBDevice, request As Byte, value As ULong)
        ControlWrite(device, request, 0, 0, BitConverter.GetBytes(value))
    End Sub

    ''' <summary>
    ''' InputMode selects between two paths. The tuner path sets the first attenuator to 0x3F,
    ''' enables the VHF GPIO and fixes the second VGA at 0x83. It then initializes the tuner,
    ''' applies the tuner attenuation and VGA from the settings, and tunes to the band centre. The
    ''' other path puts the tuner in standby, clears the GPIO and sends the settings' attenuation
    ''' and VGA to the front end unchanged.
    ''' </summary>
    Private Sub ConfigureInput(device As CyUSBDevice)
        If Rx888OperatingSettings.InputMode = Rx888OperatingSettings.ReceiverInputMode.Tuner Then
            SendArgument(device, Dat31Attenuation, &H3F)
            SendCommand(device, GpioFx3, VhfEnable)
            SendArgument(device, Ad8340Vga, &H83US)
            SendCommand(device, TunerInitialize, R828ReferenceFrequency)
            ' AttenuationSteps is halved with integer division and capped at 28. For example, 41
            ' steps send 20, and 60 steps send 28.
            SendArgument(device, R82xxAttenuation, CType(Math.Min(28, Rx888OperatingSettings.AttenuationSteps \ 2), UInt16))
            ' The VGA setting is capped at 15, so a setting of 20 is sent as 15.
            SendArgument(device, R82xxVga, CType(Math.Min(15, CInt(Rx888OperatingSettings.VgaSetting)), UInt16))
            ' Gives the midpoint of the start and stop frequencies in Hz, since (a+b)*500,000
            ' equals (a+b)/2 MHz. For example, 88 and 108 MHz give 98,000,000.
            Dim averageFrequency As ULong = CULng((Rx888OperatingSettings.StartFrequencyMhz + Rx888OperatingSettings.StopFrequencyMhz) * 500000.0R)
            SendCommand64(device, TunerTune, averageFrequency)
            Return
        End If
        SendCommand(device, TunerStandby, 0)
        SendCommand(device, GpioFx3, 0)
        ' The direct path sends the settings without the halving and capping that the tuner path
        ' applies.
        SendArgument(device, Dat31Attenuation, Rx888OperatingSettings.AttenuationSteps)
        SendArgument(device, Ad8340Vga, Rx888OperatingSettings.VgaSetting)
    End Sub

    ''' <summary>
    ''' The argument id goes in the Index field and its value in the Value field, followed by a
    ''' one-byte zero data stage.
    ''' </summary>
    Private Sub SendArgument(device As CyUSBDevice, argument As UInt16, value As UInt16)
        ControlWrite(device, SetArgumentFx3, value, argument, New Byte(0) {})
    End Sub

    Private Sub SendI2c(device As CyUSBDevice, register As UInt16, data As Byte())
        ControlWrite(device, I2cWriteFx3, Si5351Address, register, data)
    End Sub

    ''' <summary>
    ''' Every command in this module passes through here as a host-to-device vendor request on the
    ''' control endpoint, with a 2-second timeout. All request fields are set on each call, so no
    ''' request inherits settings from an earlier one. A failure throws with the request code and
    ''' the driver error.
    ''' </summary>
    Private Sub ControlWrite(device As CyUSBDevice, request As Byte, value As UInt16, index As UInt16, data As Byte())
        Dim endpoint As CyControlEndPoint = device.ControlEndPt
        endpoint.Target = CyConst.TGT_DEVICE
        endpoint.ReqType = CyConst.REQ_VENDOR
        endpoint.Direction = CyConst.DIR_TO_DEVICE
        endpoint.ReqCode = request
        endpoint.Value = value
        endpoint.Index = index
        endpoint.TimeOut = 2000
        Dim length As Integer = data.Length
        If Not endpoint.XferData(data, length) Then Throw New InvalidOperationException(String.Format("RX888 control request 0x{0:X2} failed (driver error {1}).", request, endpoint.LastError))
    End Sub

    ''' <summary>
    ''' Makes a single pass over the 16-bit samples, accumulating the sum and the sum of squares in
    ''' Double. Variance is the mean of squares minus the squared mean. For example, samples 1 and 3
    ''' give mean 2 and mean square 5, so variance is 1 and deviation is 1. A trailing odd byte is
    ''' ignored.
    ''' </summary>
    Private Function CalculateStatistics(bytes As Byte(), byteCount As Integer) As CaptureResult
        Dim sampleCount As Integer = byteCount \ 2
        Dim minimum As Short = Short.MaxValue
        Dim maximum As Short = Short.MinValue
        Dim sum As Double
        Dim sumSquares As Double
        For i As Integer = 0 To sampleCount - 1
            Dim value As Short = BitConverter.ToInt16(bytes, i * 2)
            If value < minimum Then minimum = value
            If value > maximum Then maximum = value
            sum += value
            sumSquares += CDbl(value) * value
        Next
        Dim mean As Double = sum / sampleCount
        ' Math.Max clamps the slightly negative values that rounding can produce when all samples
        ' are nearly equal.
        Dim variance As Double = Math.Max(0R, sumSquares / sampleCount - mean * mean)
        Return New CaptureResult With {.SampleCount = sampleCount, .Minimum = minimum, .Maximum = maximum, .Mean = mean, .StandardDeviation = Math.Sqrt(variance)}
    End Function

    ''' <summary>
    ''' ToString reports a fixed 64 MHz rate, matching the clock set by Configure64MhzSampleClock.
    ''' </summary>
    Friend Class CaptureResult
        Friend Property SampleCount As Integer
        Friend Property Minimum As Short
        Friend Property Maximum As Short
        Friend Property Mean As Double
        Friend Property StandardDeviation As Double

        Public Overrides Function ToString() As String
            Return String.Format("Sample rate: 64,000,000 samples/second{0}", Environment.NewLine) & String.Format("Samples read: {0:N0}{1}", SampleCount, Environment.NewLine) & String.Format("Minimum: {0:N0}{1}", Minimum, Environment.NewLine) & String.Format("Maximum: {0:N0}{1}", Maximum, Environment.NewLine) & String.Format("Mean: {0:F3}{1}", Mean, Environment.NewLine) & String.Format("Standard deviation: {0:F3}", StandardDeviation)
        End Function
    End Class

    ''' <summary>
    ''' Set at the end of each successful StreamSession construction. Dispose clears it only if it
    ''' still refers to that same session, so disposing an older session leaves a newer one
    ''' registered.
    ''' </summary>
    Private liveSession As StreamSession
    Private ReadOnly liveSessionGate As New Object()

    ''' <summary>
    ''' Keeps the device list open for its whole lifetime so device and inputEndpoint stay usable. A
    ''' completed constructor leaves the device streaming and registers the session as live.
    ''' </summary>
    Friend NotInheritable Class StreamSession
        Implements IDisposable

        Private ReadOnly devices As USBDeviceList
        Private ReadOnly device As CyUSBDevice
        Private ReadOnly inputEndpoint As CyBulkEndPoint
        Private disposed As Boolean

        Friend ReadOnly Property Endpoint As CyBulkEndPoint
            Get
                Return Me.inputEndpoint
            End Get
        End Property

        Friend Sub New()
            devices = New USBDeviceList(CyConst.DEVICES_CYUSB)
            ' Only the first matching device is used.
            For i As Integer = 0 To devices.Count - 1
                Dim candidate As CyUSBDevice = TryCast(devices.Item(i), CyUSBDevice)
                If candidate IsNot Nothing AndAlso candidate.VendorID = Rx888VendorId AndAlso candidate.ProductID = Rx888ProductId Then
                    device = candidate
                    Exit For
                End If
            Next
            ' Failures at this stage come before any command is sent, so releasing the list is the
            ' only cleanup needed.
            If device Is Nothing Then
                devices.Dispose()
                Throw New InvalidOperationException("The operational RX888 (04B4:00F1) was not found.")
            End If
            inputEndpoint = TryCast(device.EndPointOf(&H81), CyBulkEndPoint)
            If inputEndpoint Is Nothing Then
                devices.Dispose()
                Throw New InvalidOperationException("RX888 bulk input endpoint 0x81 was not found.")
            End If
            Try
                SendCommand(device, StopFx3, 0)
                Configure64MhzSampleClock(device)
                ConfigureInput(device)
                SendCommand(device, StartFx3, 0)
            Catch
                ' No session is handed out, so the FX3 is stopped and the list released here.
                Try : SendCommand(device, StopFx3, 0) : Catch : End Try
                devices.Dispose()
                Throw
            End Try
            ' Registration happens only after start-up succeeds, so ApplyLiveAttenuation never
            ' receives a session whose constructor threw.
            SyncLock liveSessionGate : liveSession = Me : End SyncLock
        End Sub

        ''' <summary>
        ''' Only attenuation is re-sent. VGA and tuning keep their start-up values. Locking the
        ''' device serialises concurrent calls to this method and orders them with Dispose.
        ''' </summary>
        Friend Sub ApplyAttenuation()
            SyncLock device
                If disposed Then Throw New ObjectDisposedException("StreamSession")
                If Rx888OperatingSettings.InputMode = Rx888OperatingSettings.ReceiverInputMode.Tuner Then
                    ' Uses the same halving and cap of 28 as ConfigureInput, so a live change
                    ' matches what start-up would have sent.
                    SendArgument(device, R82xxAttenuation, CType(Math.Min(28, Rx888OperatingSettings.AttenuationSteps \ 2), UInt16))
                Else
                    SendArgument(device, Dat31Attenuation, Rx888OperatingSettings.AttenuationSteps)
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Each call does one blocking 1 MiB read with a 1-second timeout and checks the disposed
        ''' flag only on entry.
        ''' </summary>
        Friend Function ReadSamples() As Short()
            If disposed Then Throw New ObjectDisposedException("StreamSession")
            Dim bytes(1048575) As Byte, length As Integer = bytes.Length
            inputEndpoint.TimeOut = 1000
            If Not inputEndpoint.XferData(bytes, length) Then Throw New InvalidOperationException(String.Format("Continuous RX888 USB read failed (driver error {0}).", inputEndpoint.LastError))
            ' As in CaptureSamples, an odd byte count drops the final byte.
            Dim samples(length \ 2 - 1) As Short
            Buffer.BlockCopy(bytes, 0, samples, 0, samples.Length * 2)
            Return samples
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' A second call to Dispose returns immediately.
            If disposed Then Return
            ' The flag is set before the stop command, so a failed stop still leaves the session
            ' disposed. Setting it under the device lock lets an attenuation write in progress end
            ' first, and any later one sees the flag.
            SyncLock device : disposed = True : End SyncLock
            SyncLock liveSessionGate
                If Object.ReferenceEquals(liveSession, Me) Then liveSession = Nothing
            End SyncLock
            Try
                SendCommand(device, StopFx3, 0)
            Finally
                ' The list is released even if the stop command throws, and that exception still
                ' propagates.
                devices.Dispose()
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Request codes are sent in ReqCode through SendCommand. The argument ids are sent in Index
    ''' through SendArgument.
    ''' </summary>
    Private Const Rx888VendorId As UInt16 = &H4B4US
    Private Const Rx888ProductId As UInt16 = &HF1US
    Private Const StartFx3 As Byte = &HAA
    Private Const StopFx3 As Byte = &HAB
    Private Const I2cWriteFx3 As Byte = &HAE
    Private Const TunerStandby As Byte = &HB8
    Private Const TunerInitialize As Byte = &HB4
    Private Const TunerTune As Byte = &HB5
    Private Const GpioFx3 As Byte = &HAD
    Private Const SetArgumentFx3 As Byte = &HB6
    Private Const Dat31Attenuation As UInt16 = 10
    Private Const Ad8340Vga As UInt16 = 11
    Private Const R82xxAttenuation As UInt16 = 1
    Private Const R82xxVga As UInt16 = 2
    Private Const VhfEnable As UInt32 = &H8000UI
    Private Const R828ReferenceFrequency As UInt32 = 16000000UI
    Private Const Si5351Address As UInt16 = &HC0US

End Module
