Imports System.Collections.Concurrent
Imports System.Threading

Partial Friend Module Rx888PipelineTest

    ''' <summary>
    ''' Streams from the RX888 while continueAcquisition holds, handing a copy of each buffer to the
    ''' FFT workers. A full queue drops the buffer rather than stalling USB.
    ''' </summary>
    Private Sub RunProducer(continueAcquisition As Func(Of Stopwatch, Boolean),
                            queue As BlockingCollection(Of Byte()), result As PipelineResult)
        ' The session registers itself as the live session, so attenuation changes reach it.
        Using session As New Rx888RawCapture.StreamSession()
            Dim buffer(BufferSize - 1) As Byte
            session.Endpoint.TimeOut = 1000
            Dim timer = Stopwatch.StartNew()
            While continueAcquisition(timer)
                Dim length = buffer.Length
                If Not session.Endpoint.XferData(buffer, length) Then
                    Interlocked.Increment(result.UsbFailures)
                    Continue While
                End If
                Interlocked.Increment(result.ReceivedBuffers)
                Dim copy(length - 1) As Byte
                System.Buffer.BlockCopy(buffer, 0, copy, 0, length)
                If Not queue.TryAdd(copy) Then Interlocked.Increment(result.DroppedBuffers)
            End While
            result.AcquisitionSeconds = timer.Elapsed.TotalSeconds
        End Using
    End Sub

End Module
