' Stand-in for an FSX / DPS swept receiver on a serial line, written from SpectrographDotNet's
' FsxSerialReceiver. It opens the device end of a serial line (one end of a socat pty pair, whose
' other end the spectrograph opens as COM<n>), answers the 0x22 detect byte, takes the
' configuration bytes (DDS frequency words, 0x83 channel count, 0x84 sweep step, 0x8E delay,
' 0x44 two receivers / 0x45 one), and from 0x8A until 0x88 sweeps the band: each sweep is
' channels x receivers big-endian readings followed by FE FE, interleaved per channel, or one
' block per receiver with --switching. The readings are a simulated band: a noise floor with a
' few carriers, scaled to 12 bits (or 10 with --bits 10).
' Usage: mono FsxReceiver.exe <device path> [--switching] [--bits 10]
Imports System.IO
Imports System.Threading

Module Program
    Private Const DdsClockMHz As Double = 180.0
    Private Const IfOffsetMHz As Double = 10.7
    Private ReadOnly CarrierMHz As Double() = {19.55, 21.7, 25.9}
    Private ReadOnly writeGate As New Object
    Private output As FileStream
    Private streaming As Boolean
    Private channels As Integer = 200
    Private receivers As Integer = 1
    Private upperMHz As Double = 28.0
    Private stepMHz As Double = 0.05
    Private delayUnits As Integer = 35
    Private switching As Boolean
    Private maximum As Integer = 4095

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: FsxReceiver.exe <device path> [--switching] [--bits 10]")
            Return 2
        End If
        switching = args.Contains("--switching")
        Dim bitsIndex = Array.IndexOf(args, "--bits")
        If bitsIndex >= 0 AndAlso bitsIndex + 1 < args.Length AndAlso args(bitsIndex + 1) = "10" Then maximum = 1023
        Using input As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            output = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            Dim sweeper As New Thread(AddressOf SweepLoop) With {.IsBackground = True}
            sweeper.Start()
            Console.WriteLine($"FSX receiver stand-in on {args(0)} ({If(maximum = 1023, 10, 12)} bit{If(switching, ", switching", "")}).")
            Try
                Do
                    Dim command As Integer = input.ReadByte()
                    If command < 0 Then Exit Do
                    Select Case command
                        Case &H22
                            ' A detect starts a new session, so any running sweep stops first.
                            streaming = False
                            WriteBytes({&H22})
                            Console.WriteLine("Detect answered.")
                        Case &H82
                            ' DDS words come low byte first, as BitConverter reads them here. This one is the
                            ' local oscillator, 10.7 MHz above the upper band edge.
                            upperMHz = BitConverter.ToUInt32(ReadBytes(input, 4), 0) * DdsClockMHz / 4294967296.0 - IfOffsetMHz
                        Case &H83
                            Dim count = ReadBytes(input, 2)
                            channels = Math.Max(1, count(0) Or (CInt(count(1)) << 8))
                        Case &H84
                            ' The step word is negative: the oscillator sweeps downward.
                            stepMHz = -BitConverter.ToInt32(ReadBytes(input, 4), 0) * DdsClockMHz / 4294967296.0
                        Case &H8E
                            Dim delay = ReadBytes(input, 3)
                            delayUnits = delay(0) + delay(1) * 256
                        Case &H44
                            receivers = 2
                        Case &H45
                            receivers = 1
                        Case &H8A
                            Console.WriteLine($"Sweeping {upperMHz - channels * stepMHz:0.###}-{upperMHz:0.###} MHz, {channels} channels, {receivers} receiver(s), delay {delayUnits}.")
                            streaming = True
                        Case &H88
                            streaming = False
                            Console.WriteLine("Sweeping stopped.")
                    End Select
                    ' Other bytes (00, 78, 81, 85, 87) are DDS reset and load strobes that carry no data.
                Loop
            Catch ex As IOException
                Console.WriteLine("Serial line closed: " & ex.Message)
            End Try
        End Using
        Return 0
    End Function

    Private Function ReadBytes(input As Stream, count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        For index = 0 To count - 1
            Dim value = input.ReadByte()
            If value < 0 Then Throw New EndOfStreamException("The serial line closed inside a command.")
            bytes(index) = CByte(value)
        Next
        Return bytes
    End Function

    Private Sub WriteBytes(bytes As Byte())
        SyncLock writeGate
            output.Write(bytes, 0, bytes.Length)
            output.Flush()
        End SyncLock
    End Sub

    Private Sub SweepLoop()
        Dim random As New Random()
        Dim started = DateTime.UtcNow
        Do
            If Not streaming Then
                Thread.Sleep(20)
                Continue Do
            End If
            Dim count = channels, receiverCount = receivers
            Dim frame(count * receiverCount * 2 + 1) As Byte
            Dim seconds = (DateTime.UtcNow - started).TotalSeconds
            For index = 0 To count - 1
                ' The first reading of a sweep is the upper band edge.
                Dim frequency = upperMHz - index * stepMHz
                For receiver = 0 To receiverCount - 1
                    Dim level = 0.22 + 0.04 * Math.Sin(seconds / 30.0 + receiver) + 0.01 * random.NextDouble()
                    For Each carrier In CarrierMHz
                        level += 0.5 * Math.Exp(-((frequency - carrier) / Math.Max(Math.Abs(stepMHz), 0.01)) ^ 2) * (1.0 - 0.3 * receiver)
                    Next
                    Dim reading = CInt(Math.Max(0, Math.Min(maximum, level * maximum)))
                    Dim offset = If(switching, receiver * count + index, index * receiverCount + receiver) * 2
                    frame(offset) = CByte(reading >> 8)
                    frame(offset + 1) = CByte(reading And &HFF)
                Next
            Next
            frame(frame.Length - 2) = &HFE
            frame(frame.Length - 1) = &HFE
            If streaming Then WriteBytes(frame)
            ' The dwell is 5 us per delay unit per channel, at most one second a sweep.
            Thread.Sleep(CInt(Math.Max(20, Math.Min(1000, count * delayUnits * 0.005))))
        Loop
    End Sub
End Module
