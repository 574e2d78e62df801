''' <summary>
''' Decodes a byte stream into frames and describes a receiver's setup and sweep results.
''' LegacyRssFrameDecoder keeps unparsed bytes between Append calls, so a frame split across reads
''' is completed later. A frame starts with FE FE, then FC FC (command) or FD FD (sweep), and ends
''' with FF FF; the bytes between become the payload. RssPreamble derives the band edges from its
''' settings, and RssSweepEventArgs carries the values for each receiver with a sequence number.
''' </summary>
Public Class LegacyRssFrame
    Public Property Kind As LegacyRssFrameKind
    Public Property Payload As Byte()
End Class

Public Class LegacyRssFrameDecoder

    Private ReadOnly pending As New List(Of Byte)()

    Public Function Append(bytes As Byte(), count As Integer) As List(Of LegacyRssFrame)
        ' Only the first count bytes are taken, so a reused read buffer can be passed whole.
        If count < 0 OrElse count > bytes.Length Then Throw New ArgumentOutOfRangeException(NameOf(count))
        For index As Integer = 0 To count - 1
            pending.Add(bytes(index))
        Next

        Dim results As New List(Of LegacyRssFrame)()
        Do
            Dim headerIndex As Integer = FindPair(254, 254, 0)
            If headerIndex < 0 Then
                ' The last byte is kept because it may be the first FE of a header that finishes
                ' in the next call.
                If pending.Count > 1 Then pending.RemoveRange(0, pending.Count - 1)
                Exit Do
            End If
            If headerIndex > 0 Then pending.RemoveRange(0, headerIndex)
            ' Six bytes is the smallest frame: four header bytes plus the two-byte terminator with
            ' no payload.
            If pending.Count < 6 Then Exit Do

            Dim kind As LegacyRssFrameKind
            If pending(2) = 252 AndAlso pending(3) = 252 Then
                kind = LegacyRssFrameKind.Command
            ElseIf pending(2) = 253 AndAlso pending(3) = 253 Then
                kind = LegacyRssFrameKind.Sweep
            Else
                ' Dropping one byte lets the next pass look for a header that starts one byte
                ' later, so FE FE FE FD FD is still found.
                pending.RemoveAt(0)
                Continue Do
            End If

            ' The search starts after the header, so terminator index 4 gives an empty payload.
            Dim terminator As Integer = FindPair(255, 255, 4)
            If terminator < 0 Then Exit Do
            Dim payloadCount As Integer = terminator - 4
            ' Sweep values are whole 16-bit words, so an odd count means the first FF was the low
            ' byte of the last value (4095 is 0F FF) and the terminator starts one byte later.
            If kind = LegacyRssFrameKind.Sweep AndAlso payloadCount Mod 2 = 1 Then
                terminator += 1 : payloadCount += 1
                ' If the shifted terminator has not fully arrived, the loop waits and the frame is
                ' parsed again from its header on a later call.
                If pending.Count < terminator + 2 Then Exit Do
            End If
            Dim payload(payloadCount - 1) As Byte
            If payloadCount > 0 Then pending.CopyTo(4, payload, 0, payloadCount)
            results.Add(New LegacyRssFrame With {
                .Kind = kind,
                .Payload = payload
            })
            pending.RemoveRange(0, terminator + 2)
        Loop
        Return results
    End Function

    Private Function FindPair(first As Byte, second As Byte, start As Integer) As Integer
        For index As Integer = start To pending.Count - 2
            If pending(index) = first AndAlso pending(index + 1) = second Then Return index
        Next
        Return -1
    End Function

End Class

Public NotInheritable Class RssPreamble

    Public Property CenterFrequencyHz As Double
    Public Property SpanHz As Double
    Public Property OffsetHz As Double
    Public Property ChannelCount As Integer
    Public Property ReceiverCount As Integer
    Public Property MaximumValue As Integer
    Public Property RawText As String = ""

    Public ReadOnly Property LowFrequencyHz As Double
        Get
            ' For example, a 100 MHz centre, a 0 offset and a 2 MHz span give 99 MHz here and 101
            ' MHz below.
            Return CenterFrequencyHz + OffsetHz - SpanHz / 2
        End Get
    End Property

    Public ReadOnly Property HighFrequencyHz As Double
        Get
            Return CenterFrequencyHz + OffsetHz + SpanHz / 2
        End Get
    End Property

End Class

Public NotInheritable Class RssSweepEventArgs
    Inherits EventArgs

    Public Sub New(sequenceNumber As Long, values As UShort()())
        _Sequence = sequenceNumber
        _ReceiverValues = values
        ' The timestamp is taken when the arguments are built, not when the bytes arrived.
        _ReceivedUtc = DateTime.UtcNow
    End Sub

    Public ReadOnly Property Sequence As Long
    Public ReadOnly Property ReceivedUtc As DateTime
    Public ReadOnly Property ReceiverValues As UShort()()

End Class
