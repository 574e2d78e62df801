' Stand-in for the noise-source calibrator on a serial line, written from SpectrographDotNet's
' FormCalibrator, CalibratorSerialService and their Form1 callers. It opens the device end of a
' serial line (one end of a socat pty pair, whose other end the spectrograph opens as COM<n>),
' sends its version line, and answers CRLF command lines:
'   M<dB>  minimum attenuation        L0 / L1  non-latching / latching relay
'   N<dB>  noise source on at <dB>    C        cancel: relay back to the antenna, 63 dB
'   S<s>   stepped sequence: 63 dB, then 42 dB down to 0 dB in 3 dB steps, <s> seconds a step,
'          one line a step, then a completion line with the relay back on the antenna.
' The noise source gives --source-kelvin K (default 1e8) at 0 dB. When the environment variable
' CALIBRATOR_STATE_FILE names a file, the output now reaching the receiver is kept there: the
' noise temperature in kelvin, or "antenna"; the SDRPlay2RSS stand-in reads it.
' Usage: mono Calibrator.exe <device path> [--source-kelvin K]
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading

Module Program
    Private ReadOnly writeGate As New Object
    Private output As FileStream
    Private sourceKelvin As Double = 100000000.0
    Private minimumDb As Double
    Private sequence As CancellationTokenSource

    Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: Calibrator.exe <device path> [--source-kelvin K]")
            Return 2
        End If
        Dim kelvinIndex = Array.IndexOf(args, "--source-kelvin")
        If kelvinIndex >= 0 AndAlso kelvinIndex + 1 < args.Length Then sourceKelvin = Double.Parse(args(kelvinIndex + 1), CultureInfo.InvariantCulture)
        Using input As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            output = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            SetOutput(Nothing)
            Console.WriteLine($"Calibrator stand-in on {args(0)}; noise source {sourceKelvin:G4} K.")
            ' Held in the line until the spectrograph opens its end of the pair.
            Reply("Noise calibrator stand-in v 1.0")
            Dim reader As New StreamReader(input, Encoding.ASCII)
            Try
                Do
                    Dim line = reader.ReadLine()
                    If line Is Nothing Then Exit Do
                    line = line.Trim()
                    If line.Length > 0 Then HandleCommand(line)
                Loop
            Catch ex As IOException
                Console.WriteLine("Serial line closed: " & ex.Message)
            End Try
        End Using
        Return 0
    End Function

    Private Sub HandleCommand(line As String)
        Console.WriteLine("Received: " & line)
        Dim command = Char.ToUpperInvariant(line(0))
        Dim value As Double
        Dim hasValue = Double.TryParse(line.Substring(1), NumberStyles.Float, CultureInfo.InvariantCulture, value)
        Select Case True
            Case command = "M"c AndAlso hasValue
                minimumDb = Math.Max(0, Math.Min(63, value))
                Reply($"MinAttn = {minimumDb.ToString("0.0", CultureInfo.InvariantCulture)} dB")
            Case line.Equals("L0", StringComparison.OrdinalIgnoreCase), line.Equals("L1", StringComparison.OrdinalIgnoreCase)
                Reply(If(line(1) = "1"c, "L1 relay latching", "L0 relay non-latching"))
            Case command = "N"c AndAlso hasValue
                StopSequence()
                Dim attenuation = Math.Max(minimumDb, Math.Min(63, value))
                SetOutput(attenuation)
                Reply($"N = {attenuation.ToString("0.#", CultureInfo.InvariantCulture)} dB, noise source on")
            Case line.Equals("C", StringComparison.OrdinalIgnoreCase)
                StopSequence()
                SetOutput(Nothing)
                Reply("Cancelled; 63 dB, relay off, connected to antenna")
            Case command = "S"c AndAlso hasValue AndAlso value >= 1
                StopSequence()
                sequence = New CancellationTokenSource()
                Dim token = sequence.Token
                Task.Run(Function() RunSequenceAsync(CInt(value), token))
            Case Else
                Reply("Unknown command " & line)
        End Select
    End Sub

    Private Async Function RunSequenceAsync(stepSeconds As Integer, token As CancellationToken) As Task
        Try
            For stepIndex = 0 To 15
                ' Step 0 is the 63 dB sanity check; steps 1 to 15 run from 42 dB down to 0 dB.
                Dim attenuation = If(stepIndex = 0, 63.0, Math.Max(minimumDb, (15 - stepIndex) * 3.0))
                SetOutput(attenuation)
                Reply($"Step {stepIndex}: attn {attenuation.ToString("0.#", CultureInfo.InvariantCulture)} dB")
                Await Task.Delay(stepSeconds * 1000, token)
            Next
            SetOutput(Nothing)
            Reply("Calibration complete; relay off, connected to antenna")
        Catch ex As OperationCanceledException
        End Try
    End Function

    Private Sub StopSequence()
        sequence?.Cancel()
        sequence = Nothing
    End Sub

    Private Sub SetOutput(attenuationDb As Double?)
        Dim stateFile = Environment.GetEnvironmentVariable("CALIBRATOR_STATE_FILE")
        If String.IsNullOrEmpty(stateFile) Then Return
        Dim state = If(attenuationDb.HasValue,
            (sourceKelvin * 10 ^ (-attenuationDb.Value / 10)).ToString("R", CultureInfo.InvariantCulture), "antenna")
        ' Written aside and moved in, so a reader never sees half a value.
        File.WriteAllText(stateFile & ".new", state)
        If File.Exists(stateFile) Then File.Replace(stateFile & ".new", stateFile, Nothing) Else File.Move(stateFile & ".new", stateFile)
    End Sub

    Private Sub Reply(line As String)
        Dim bytes = Encoding.ASCII.GetBytes(line & vbCrLf)
        SyncLock writeGate
            output.Write(bytes, 0, bytes.Length)
            output.Flush()
        End SyncLock
        Console.WriteLine("Sent: " & line)
    End Sub
End Module
