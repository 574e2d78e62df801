Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading

''' <summary>Stream.ReadExactly and ReadExactlyAsync for net48: fill the whole buffer or throw.</summary>
Public Module StreamReadExactly
    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so this loops until the buffer is full. An
    ''' empty buffer returns at once without reading.
    ''' </summary>
    <Extension>
    Public Sub ReadExactly(stream As Stream, buffer As Byte())
        Dim filled = 0
        While filled < buffer.Length
            Dim count = stream.Read(buffer, filled, buffer.Length - filled)
            ' A zero count means the stream has ended. For example, if 6 of 10 bytes are filled
            ' and the stream then ends, this throws.
            If count = 0 Then Throw New EndOfStreamException()
            filled += count
        End While
    End Sub

    <Extension>
    Public Async Function ReadExactlyAsync(stream As Stream, buffer As Byte(), token As CancellationToken) As Task
        Dim filled = 0
        While filled < buffer.Length
            ' The token is passed to each ReadAsync.
            Dim count = Await stream.ReadAsync(buffer, filled, buffer.Length - filled, token)
            If count = 0 Then Throw New EndOfStreamException()
            filled += count
        End While
    End Function
End Module
