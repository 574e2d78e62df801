' Drives an FSX/DPS-style serial receiver from detection to continuous sweeps. StartAsync checks
' the options, opens the port, probes it with DetectAsync, programs the sweep with
' ConfigureReceiver, raises a preamble and starts ReceiveLoopAsync on the thread pool. The loop
' reads fixed-size frames through ReadFrameAsync, splits each into per-receiver channel arrays and
' raises SweepReceived with a rising sequence number. The port, cancellation source and receive
' task are shared fields that ClosePort clears together. StopAsync and Dispose cancel before
' closing, so the loop's Finally leaves cleanup and ConnectionClosed to them.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

''' <summary>Receives and parses synthesized FSX/DPS serial sweeps.</summary>
Public NotInheritable Class FsxSerialReceiver
    Implements IDisposable

    ' Fixed 180 MHz DDS clock; the LO is set 10.7 MHz above the receive frequency.
    Private Const DdsClockMHz As Double = 180.0R
    ''' <summary>
    ''' Trailing byte written after every 32-bit frequency word by both SendFrequencyBytes and
    ''' SetFrequency.
    ''' </summary>
    Private Const DdsControlByte As Byte = 129
    Private port As SerialPort
    Private cancellation As CancellationTokenSource
    Private receiveTask As Task
    ''' <summary>
    ''' Set by StartAsync before configuration; channels is clamped to 2..65535, so it fits the
    ''' 16-bit count sent to the receiver.
    ''' </summary>
    Private channels As Integer
    Private receiverCount As Integer
    Private sequentialDualBlocks As Boolean
    ''' <summary>
    ''' Reset to 0 on each start, so the first sweep after a start is numbered 1.
    ''' </summary>
    Private sequence As Long

    Public Event PreambleReceived(preamble As RssPreamble)
    Public Event SweepReceived(sender As Object, e As RssSweepEventArgs)
    Public Event StatusChanged(message As String)
    Public Event ConnectionClosed()

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Reads false as soon as StopAsync or Dispose cancels, even while the port is still
            ' open.
            Return port IsNot Nothing AndAlso port.IsOpen AndAlso cancellation IsNot Nothing AndAlso Not cancellation.IsCancellationRequested
        End Get
    End Property

    ''' <summary>
    ''' Needs an open port and channels and receiverCount already set; the command bytes go out in
    ''' this fixed order.
    ''' </summary>
    Private Sub ConfigureReceiver(options As SpectrographOptions)
        Dim upper As Double = CDbl(options.FsxUpperFrequencyMHz)
        Dim lower As Double = CDbl(options.FsxLowerFrequencyMHz)

        If upper <= lower Then Throw New InvalidOperationException("The FSX upper frequency must exceed its lower frequency.")

        ' LO = 10.7 MHz offset + upper frequency.
        SendFrequencyBytes(10.7R + upper)
        WriteBytes(&H78, &H87)

        ' Channel count as a 16-bit little-endian value, e.g. 300 channels sends 2C 01.
        WriteBytes(&H83, CByte(channels And &HFF), CByte((channels >> 8) And &HFF))

        ' Sweep increment: (F_hi - F_lo) / N
        Dim frequencyStep As Double = (upper - lower) / channels
        ' Example: 88 to 108 MHz over 200 channels gives 0.1 MHz, a word of about 2,386,093, sent
        ' negated as a 32-bit two's-complement value.
        Dim stepControl As Long = -CLng(DdsWord(frequencyStep))
        WriteBytes(&H84)
        WriteLittleEndian32(stepControl)

        ' Example: 300 gives high 1, low 44; 512 gives low 0, which becomes 1, so 513 is sent; 100
        ' gives high 0, which becomes 1, so 356 is sent.
        Dim delayUnits As Integer = Math.Max(1, Math.Min(32767, options.FsxSweepDelay))
        Dim highByte As Integer = delayUnits \ 256
        Dim lowByte As Integer = delayUnits - (highByte * 256)
        ' Zero delay bytes are not sent; 1 is substituted.
        If highByte = 0 Then highByte = 1
        If lowByte = 0 Then lowByte = 1
        WriteBytes(&H8E, CByte(lowByte), CByte(highByte), &H1D)

        ' &H44 is sent for two receivers and &H45 for one.
        WriteBytes(If(receiverCount = 2, CByte(&H44), CByte(&H45)))
        SetFrequency(10.7R + upper)
        ' Drops bytes received during configuration so the first frame read starts on sweep data.
        port.DiscardInBuffer()
    End Sub

    Private Sub SendFrequencyBytes(frequencyMHz As Double)
        WriteBytes(0, &H82)
        WriteLittleEndian32(CLng(DdsWord(frequencyMHz)))
        WriteBytes(DdsControlByte)
    End Sub

    Private Sub SetFrequency(frequencyMHz As Double)
        WriteBytes(0, &H87, &H78, &H78, &H82)
        WriteLittleEndian32(CLng(DdsWord(frequencyMHz)))
        WriteBytes(DdsControlByte, &H85)
    End Sub

    ''' <summary>
    ''' Tuning word is 2^32 times the ratio to the 180 MHz clock; 118.7 MHz gives about
    ''' 2,832,292,322. Callers round it with CLng.
    ''' </summary>
    Private Shared Function DdsWord(frequencyMHz As Double) As Double
        Return 4294967296.0R * frequencyMHz / DdsClockMHz
    End Function

    Private Sub WriteLittleEndian32(value As Long)
        ' Masking keeps the low 32 bits, so a negative value such as -1 goes out as FF FF FF FF.
        Dim unsigned As ULong = CULng(value And 4294967295L)
        WriteBytes(CByte(unsigned And &HFFUL), CByte((unsigned >> 8) And &HFFUL),
                   CByte((unsigned >> 16) And &HFFUL), CByte((unsigned >> 24) And &HFFUL))
    End Sub

    Private Sub WriteBytes(ParamArray values() As Byte)
        ' Blocking write; with WriteTimeout 1500 a stalled port raises TimeoutException to the
        ' caller.
        port.Write(values, 0, values.Length)
    End Sub

    Private Sub ClosePort()
        ' Close errors are swallowed so disposal and field resets still happen; the method can run
        ' more than once.
        Try
            port?.Close()
        Catch
        End Try
        port?.Dispose()
        port = Nothing
        cancellation?.Dispose()
        cancellation = Nothing
        receiveTask = Nothing
    End Sub

    ''' <summary>
    ''' Unlike StopAsync, no &amp;H88 command is sent before the port closes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        cancellation?.Cancel()
        ClosePort()
    End Sub

    Public Async Function StartAsync(options As SpectrographOptions) As Task
        ' A second start while connected does nothing.
        If IsConnected Then Exit Function
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        If options.SerialComPort <= 0 Then Throw New InvalidOperationException("Select an FSX COM port in Settings → Receiver.")
        If options.SerialComPort = options.CalibrationComPort Then _
            Throw New InvalidOperationException($"COM{options.SerialComPort} is assigned to both the FSX receiver and calibrator. Select different ports.")

        channels = Math.Max(2, Math.Min(65535, options.FsxChannelCount))
        ' Two receivers for the exact name "DPS receiver" or any name containing "switching".
        receiverCount = If(options.ReceiverName.Equals("DPS receiver", StringComparison.OrdinalIgnoreCase) OrElse
            options.ReceiverName.IndexOf("switching", StringComparison.OrdinalIgnoreCase) >= 0, 2, 1)
        ' Switching receivers send each receiver's channels as a sequential block.
        sequentialDualBlocks = options.ReceiverName.IndexOf("switching", StringComparison.OrdinalIgnoreCase) >= 0
        ' The DPS receiver runs at 115,200 baud; the others at 57,600.
        Dim baud As Integer = If(options.ReceiverName.Equals("DPS receiver", StringComparison.OrdinalIgnoreCase), 115200, 57600)
        port = New SerialPort("COM" & CStr(options.SerialComPort), baud, Parity.None, 8, StopBits.One) With {
            .Handshake = Handshake.None,
            .ReadTimeout = 1500,
            .WriteTimeout = 1500,
            .DtrEnable = False,
            .RtsEnable = False,
            .ReadBufferSize = Math.Max(4096, channels * receiverCount * 8)
        }

        Try
            port.Open()
            port.DiscardInBuffer()
            port.DiscardOutBuffer()
            RaiseEvent StatusChanged($"Detecting {options.ReceiverName} on {port.PortName} at {baud:N0} baud…")
            If Not Await DetectAsync() Then
                Throw New IOException($"No FSX detection response was received from {port.PortName}.")
            End If
            ConfigureReceiver(options)
            ' Created only after configuration, so IsConnected stays false until scanning is about
            ' to begin.
            cancellation = New CancellationTokenSource()
            sequence = 0
            ' "FSX - 10 bit" reports a 1023 maximum; every other name reports 4095.
            Dim fsxMaximum As Integer = If(options.ReceiverName.Equals("FSX - 10 bit", StringComparison.OrdinalIgnoreCase), 1023, 4095)
            Dim startHz As Double = CDbl(options.FsxLowerFrequencyMHz) * 1000000.0R
            Dim stopHz As Double = CDbl(options.FsxUpperFrequencyMHz) * 1000000.0R
            ' Example: 88 to 108 MHz gives a 98 MHz center and a 20 MHz span.
            RaiseEvent PreambleReceived(New RssPreamble With {
                .CenterFrequencyHz = (startHz + stopHz) / 2.0R,
                .SpanHz = stopHz - startHz,
                .ChannelCount = channels,
                .ReceiverCount = receiverCount,
                .MaximumValue = fsxMaximum,
                .RawText = $"FSX synthesized: {port.PortName}; {channels} channels; {startHz:0}-{stopHz:0} Hz"})

            ' Start continuous scanning.
            WriteBytes(&H8A)
            receiveTask = Task.Run(Function() ReceiveLoopAsync(cancellation.Token))
            RaiseEvent StatusChanged($"{options.ReceiverName} scanning on {port.PortName}.")
        Catch
            ' Any failure during startup closes the port and clears shared state before the
            ' exception is rethrown.
            ClosePort()
            Throw
        End Try
    End Function

    ''' <summary>Sends the detect command until the receiver answers.</summary>
    ''' <remarks>An answer of &amp;H22 or &amp;H2C is accepted. The command is sent
    ''' up to five times before the detection attempt fails.</remarks>
    Private Async Function DetectAsync() As Task(Of Boolean)
        ' Each read waits up to the 1500 ms ReadTimeout, so a silent port fails after about 7.5
        ' seconds; stale bytes are discarded before each try.
        For attempt = 1 To 5
            port.DiscardInBuffer()
            WriteBytes(&H22)
            Try
                Dim response As Integer = Await Task.Run(Function() port.ReadByte())
                If response = &H22 OrElse response = &H2C Then Return True
            Catch ex As TimeoutException
            End Try
        Next
        Return False
    End Function

    Private Async Function ReceiveLoopAsync(token As CancellationToken) As Task
        ' Two bytes per value; 256 channels with two receivers gives 1024 data bytes and a
        ' 1026-byte frame with the FE FE trailer.
        Dim dataBytes As Integer = channels * receiverCount * 2
        Dim frame As Byte() = New Byte(dataBytes + 1) {}
        Try
            While Not token.IsCancellationRequested
                ' A dropped frame raises no sweep and does not advance the sequence.
                If Not Await ReadFrameAsync(frame, dataBytes, token) Then Continue While

                ' Fresh arrays per sweep, so handlers can keep them after the event.
                Dim sweeps = New UShort(receiverCount - 1)() {}
                For receiver = 0 To receiverCount - 1
                    sweeps(receiver) = New UShort(channels - 1) {}
                Next

                For channel = 0 To channels - 1
                    ' Channels are stored in reverse arrival order.
                    Dim slot As Integer = channels - 1 - channel
                    For receiver = 0 To receiverCount - 1
                        ' Example with 4 channels, receiver 1, channel 2: sequential blocks read
                        ' offset 12, interleaved data reads offset 10.
                        Dim offset As Integer = If(sequentialDualBlocks,
                            (receiver * channels + channel) * 2,
                            (channel * receiverCount + receiver) * 2)
                        ' Values are big-endian: high byte first.
                        sweeps(receiver)(slot) = CUShort((CUShort(frame(offset)) << 8) Or frame(offset + 1))
                    Next
                Next

                sequence += 1
                RaiseEvent SweepReceived(Me, New RssSweepEventArgs(sequence, sweeps))
            End While
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Errors after cancellation come from StopAsync or Dispose closing the port and are
            ' not reported.
            If Not token.IsCancellationRequested Then
                RaiseEvent StatusChanged("FSX receive error: " & ex.Message)
            End If
        Finally
            ' Only a loop that ended by itself closes the port and raises ConnectionClosed; a
            ' cancelled one leaves that to its caller.
            If Not token.IsCancellationRequested Then
                ClosePort()
                RaiseEvent ConnectionClosed()
            End If
        End Try
    End Function

    Private Async Function ReadFrameAsync(frame As Byte(), dataBytes As Integer, token As CancellationToken) As Task(Of Boolean)
        ' A frame is the data bytes followed by FE FE. False means the frame lost framing and is dropped.
        Dim filled As Integer = 0

        While filled < frame.Length
            ' ReadAsync may return fewer bytes than asked, so reads repeat until the frame is
            ' full.
            Dim count As Integer = Await port.BaseStream.ReadAsync(frame, filled, frame.Length - filled, token)
            If count = 0 Then Throw New EndOfStreamException("The FSX serial port closed.")
            filled += count
        End While

        If frame(dataBytes) = &HFE AndAlso frame(dataBytes + 1) = &HFE Then Return True

        ' Skip bytes until an FE FE pair, then report the lost frame.
        Dim previous As Byte = frame(frame.Length - 1)
        While True
            Dim closing(0) As Byte
            Await port.BaseStream.ReadExactlyAsync(closing, token)
            ' The receive loop goes on with the sweep that follows the pair.
            If previous = &HFE AndAlso closing(0) = &HFE Then
                RaiseEvent StatusChanged("An FSX sweep lost framing; resynchronized at FE FE.")
                Return False
            End If
            previous = closing(0)
        End While
    End Function

    Public Async Function StopAsync() As Task
        ' Captured first because ClosePort sets receiveTask to Nothing.
        Dim runningTask As Task = receiveTask
        cancellation?.Cancel()

        Try
            ' The &H88 command is best effort; write failures are ignored.
            If port IsNot Nothing AndAlso port.IsOpen Then WriteBytes(&H88)
        Catch
        End Try

        ' Closing the port ends a pending read; the loop catches that itself, so the await below
        ' returns.
        ClosePort()
        If runningTask IsNot Nothing Then
            Try
                Await runningTask
            Catch ex As OperationCanceledException
            End Try
        End If
        ' Raised here because the cancelled loop skips it.
        RaiseEvent ConnectionClosed()
    End Function
End Class
