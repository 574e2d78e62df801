''' <summary>
''' Measures sustained bulk-read throughput from the RX888. It opens a StreamSession and starts
''' QueueSize worker tasks, each looping blocking XferData reads into its own BufferSize buffer
''' until the shared stopwatch passes the requested duration. The workers share the session's
''' endpoint and three Long counters, which they update only through Interlocked. The totals are
''' copied into a TestResult after every task has finished, and ToString formats them together with
''' the derived sample rate.
''' </summary>
Friend Module Rx888AsyncEngine
    Private Const QueueSize As Integer = 16
    Private Const BufferSize As Integer = 131072

    Friend Class TestResult
        Friend Property BytesTransferred As Long
        Friend Property SuccessfulTransfers As Long
        Friend Property FailedTransfers As Long
        Friend Property ElapsedSeconds As Double
        Friend ReadOnly Property SamplesPerSecond As Double
            Get
                ' Each ADC sample is two bytes, so 128,000,000 bytes received over 1.0 second give
                ' 64,000,000 samples per second.
                Return BytesTransferred / 2 / ElapsedSeconds
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("Asynchronous USB queue: {0} buffers × {1} KB{2}", QueueSize, BufferSize \ 1024, Environment.NewLine) & String.Format("Elapsed: {0:F3} seconds{1}", ElapsedSeconds, Environment.NewLine) & String.Format("Successful transfers: {0:N0}; failures: {1:N0}{2}", SuccessfulTransfers, FailedTransfers, Environment.NewLine) & String.Format("Bytes received: {0:N0}{1}", BytesTransferred, Environment.NewLine) & String.Format("Measured rate: {0:F3} million samples/second", SamplesPerSecond / 1000000.0)
        End Function
    End Class

    ''' <summary>
    ''' Keeps QueueSize transfers of BufferSize bytes in flight on endpoint 0x81 for the given time.
    ''' The StreamSession configures and starts the device, and stops it when disposed.
    ''' </summary>
    Friend Function RunThroughputTest(duration As TimeSpan) As TestResult
        Dim result As New TestResult()
        Using session As New Rx888RawCapture.StreamSession()
            ' Bounds each blocking read so a stalled transfer returns and its worker can re-check
            ' the deadline.
            session.Endpoint.TimeOut = 1000
            Dim bytes, successes, failures As Long
            Dim timer = Stopwatch.StartNew()
            Dim transfers = Enumerable.Range(0, QueueSize).Select(Function(slot) Task.Run(Sub()
                Dim buffer(BufferSize - 1) As Byte
                While timer.Elapsed < duration
                    ' length is reset on each pass because XferData overwrites it with the count
                    ' actually received, and only that count is added to bytes.
                    Dim length = buffer.Length
                    If session.Endpoint.XferData(buffer, length) Then
                        Threading.Interlocked.Add(bytes, length)
                        Threading.Interlocked.Increment(successes)
                    Else
                        Threading.Interlocked.Increment(failures)
                    End If
                End While
            End Sub)).ToArray()
            ' The elapsed time is read only after all workers end, so it includes reads that began
            ' just before the deadline.
            Task.WaitAll(transfers)
            result.ElapsedSeconds = timer.Elapsed.TotalSeconds
            result.BytesTransferred = bytes
            result.SuccessfulTransfers = successes
            result.FailedTransfers = failures
        End Using
        Return result
    End Function

End Module
