Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

''' <summary>Text-line serial link to the noise calibrator.</summary>
Public NotInheritable Class CalibratorSerialService
    Implements IDisposable

    ' The calibrator's stepped sequence starts with this command followed by the step length in
    ' seconds, e.g. "S10".
    Private Const StartSequenceCommand As String = "S"
    Private Const BaudRate As Integer = 9600
    ''' <summary>
    ''' This stays 0 until Configure is called, and Open refuses any number of 0 or below.
    ''' </summary>
    Private comPort As Integer
    Private port As SerialPort
    ''' <summary>
    ''' Each read loop gets the token of the source that existed when it started, and ClosePort
    ''' cancels that source.
    ''' </summary>
    Private cancellation As CancellationTokenSource

    Public Event StatusChanged(message As String)
    Public Event LineReceived(line As String)

    ''' <summary>Stores the port number; nothing is opened until Open.</summary>
    Public Sub Configure(comPortNumber As Integer)
        comPort = comPortNumber
    End Sub

    ''' <summary>Opens the configured port, or keeps it when it is already open.</summary>
    Public Sub Open()
        ' For example, port number 3 gives "COM3".
        Dim portName = "COM" & CStr(comPort)
        ' A port that is already open under the same name is kept, so repeated Open calls do not
        ' restart the reader. Any other port is closed first.
        If port IsNot Nothing AndAlso port.IsOpen AndAlso port.PortName = portName Then Return
        ' ClosePort runs before comPort is checked, so an invalid number still closes the previous
        ' port.
        ClosePort()
        If comPort <= 0 Then Throw New InvalidOperationException("Select a calibrator COM port in Settings → Calibration.")
        ' Mono enforces ReadTimeout on the stream reads, so the loop wakes to see a close.
        Dim opened As New SerialPort(portName, BaudRate, Parity.None, 8, StopBits.One) With {
            .Handshake = Handshake.None, .ReadTimeout = 500, .WriteTimeout = 1500, .NewLine = vbCrLf}
        opened.Open()
        ' port is assigned only after Open succeeds, so a failed Open leaves port as Nothing.
        port = opened
        cancellation = New CancellationTokenSource()
        Dim token = cancellation.Token
        ' The loop is not awaited. Its failures come back only through StatusChanged.
        Task.Run(Function() ReadLinesAsync(opened, token))
        RaiseEvent StatusChanged($"Calibrator connected on {portName}.")
    End Sub

    ''' <summary>Sends one command line.</summary>
    Public Sub Send(command As String)
        If port Is Nothing OrElse Not port.IsOpen Then Throw New InvalidOperationException("The calibrator serial port is not open.")
        port.WriteLine(command)
    End Sub

    ''' <summary>Starts the calibrator's stepped sequence.</summary>
    Public Async Function StartCalibrationAsync(stepSeconds As Integer) As Task
        If port Is Nothing OrElse Not port.IsOpen Then Throw New InvalidOperationException("The calibrator serial port is not open.")
        ' For example, a step of 10 sends "S10" followed by CR LF. The invariant culture keeps the
        ' digits plain ASCII.
        Dim bytes = Encoding.ASCII.GetBytes(StartSequenceCommand & stepSeconds.ToString(Globalization.CultureInfo.InvariantCulture) & port.NewLine)
        Await port.BaseStream.WriteAsync(bytes, 0, bytes.Length)
    End Function

    Private Async Function ReadLinesAsync(source As SerialPort, token As CancellationToken) As Task
        Dim buffer(255) As Byte
        Dim pending As New StringBuilder()
        Try
            While Not token.IsCancellationRequested
                Dim count As Integer
                Try
                    ' A timeout only brings the loop back to check the token.
                    count = Await source.BaseStream.ReadAsync(buffer, 0, buffer.Length, token)
                Catch ex As TimeoutException
                    Continue While
                End Try
                ' A read that returns no bytes is treated as the port having closed.
                If count = 0 Then Throw New EndOfStreamException("The calibrator serial port closed.")
                pending.Append(Encoding.ASCII.GetString(buffer, 0, count))
                Dim text = pending.ToString()
                ' Lines end at LF, and any CR is trimmed. For example, "OK\r\nT" raises "OK" and
                ' keeps "T" pending for the next read.
                Dim lineEnd = text.IndexOf(vbLf, StringComparison.Ordinal)
                While lineEnd >= 0
                    Dim line = text.Substring(0, lineEnd).TrimEnd(ChrW(13))
                    text = text.Substring(lineEnd + 1)
                    ' LineReceived is raised on the reader's pool thread, and empty lines are
                    ' skipped.
                    If line.Length > 0 Then RaiseEvent LineReceived(line)
                    lineEnd = text.IndexOf(vbLf, StringComparison.Ordinal)
                End While
                pending.Clear().Append(text)
            End While
        Catch ex As Exception
            ' Errors that follow a cancellation come from ClosePort itself and are not reported.
            If Not token.IsCancellationRequested Then RaiseEvent StatusChanged("Calibrator serial error: " & ex.Message)
        End Try
    End Function

    Private Sub ClosePort()
        ' Cancelling first means the loop sees the cancellation when the close interrupts its
        ' read.
        cancellation?.Cancel()
        cancellation?.Dispose()
        cancellation = Nothing
        If port Is Nothing Then Return
        Try
            ' An error from Close is ignored so that Dispose and the reset still run.
            port.Close()
        Catch
        End Try
        port.Dispose()
        port = Nothing
        ' This is raised only when a port existed.
        RaiseEvent StatusChanged("Calibrator disconnected.")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ClosePort()
    End Sub
End Class
