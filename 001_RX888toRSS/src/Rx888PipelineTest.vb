' Measures an acquisition-and-FFT pipeline by running RunProducer against a bounded queue of raw
' byte buffers, while four worker tasks drain the queue. Each worker owns its own FftwProcessor.
' It converts each buffer to 16-bit samples, processes it, publishes the latest spectrum and
' optionally forwards it to a handler. After the producer returns or throws, the queue is closed
' and all workers are awaited before their processors are disposed. The shared PipelineResult
' collects counts and timings.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Friend Module Rx888PipelineTest

    Private Const QueueSize As Integer = 16
    ''' <summary>
    ''' 131072 bytes hold 65536 16-bit samples, and ToString converts received buffers to a sample
    ''' rate with this size.
    ''' </summary>
    Private Const BufferSize As Integer = 131072
    Private Const ProcessingQueueCapacity As Integer = 32
    Private Const WorkerCount As Integer = 4

    ''' <summary>
    ''' The counters are fields, not properties, so they can be passed by reference to
    ''' Interlocked.Increment.
    ''' </summary>
    Friend NotInheritable Class PipelineResult
        Friend ReceivedBuffers As Long
        Friend Property AcquisitionSeconds As Double
        Friend ProcessedBuffers As Long
        Friend DroppedBuffers As Long
        Friend Property ProcessingSeconds As Double
        Friend UsbFailures As Long
        Friend Property LatestSpectrum As SingleFft.SpectrumResult

        Public Overrides Function ToString() As String
            Dim receivedBytes = ReceivedBuffers * BufferSize
            ' For example, 1000 buffers in 2 s is 131072000 bytes, or 65536000 samples, which
            ' gives 32.768 MS/s. An AcquisitionSeconds of zero yields Infinity or NaN here.
            Dim megasamplesPerSecond = receivedBytes / 2.0 / AcquisitionSeconds / 1000000.0

            Return $"Acquisition: {AcquisitionSeconds:F3} s at {megasamplesPerSecond:F3} MS/s{Environment.NewLine}" &
                   $"USB buffers received: {ReceivedBuffers:N0}; failures: {UsbFailures:N0}{Environment.NewLine}" &
                   $"FFTW buffers processed: {ProcessedBuffers:N0}; dropped: {DroppedBuffers:N0}{Environment.NewLine}" &
                   $"Processing completion time: {ProcessingSeconds:F3} s; workers: {WorkerCount}; queue capacity: {ProcessingQueueCapacity}"
        End Function

    End Class

    Friend Function Run(duration As TimeSpan) As PipelineResult
        ' RunProducer receives this predicate and supplies the Stopwatch it is evaluated with.
        Return RunCore(Function(timer) timer.Elapsed < duration, Nothing)
    End Function

    Friend Function RunLive(cancellationToken As CancellationToken,
                             spectrumHandler As Action(Of SingleFft.SpectrumResult)) As PipelineResult
        ' The handler runs on worker threads, possibly on up to four at once, so it must tolerate
        ' concurrent calls.
        Return RunCore(Function(timer) Not cancellationToken.IsCancellationRequested, spectrumHandler)
    End Function

    Private Function RunCore(continueAcquisition As Func(Of Stopwatch, Boolean),
                              spectrumHandler As Action(Of SingleFft.SpectrumResult)) As PipelineResult
        Dim result As New PipelineResult()

        ' The Finally block below completes before the Using block disposes the queue, so no
        ' worker still reads it at disposal.
        Using processingQueue As New BlockingCollection(Of Byte())(ProcessingQueueCapacity)
            Dim overallTimer = Stopwatch.StartNew()
            ' Each worker has one processor, so no FftwProcessor is shared between threads.
            Dim processors = Enumerable.Range(0, WorkerCount).
                Select(Function(workerNumber) New FftwProcessor()).
                ToArray()
            Dim workers = processors.
                Select(Function(processor, workerNumber) Task.Run(Sub()
                                                                      ' The loop ends only after CompleteAdding is called
                                                                      ' and the queue has drained.
                                                                      For Each rawBuffer In processingQueue.GetConsumingEnumerable()
                                                                          Dim samples(rawBuffer.Length \ 2 - 1) As Short
                                                                          ' A 131072-byte buffer becomes 65536 Shorts, read in
                                                                          ' the platform's byte order.
                                                                          Buffer.BlockCopy(rawBuffer, 0, samples, 0, rawBuffer.Length)
                                                                          Dim spectrum = processor.ProcessBuffer(samples)
                                                                          ' Workers finish out of order, so this holds
                                                                          ' whichever spectrum was written last, not
                                                                          ' necessarily the newest buffer.
                                                                          result.LatestSpectrum = spectrum
                                                                          ' An exception here faults that worker, which stops
                                                                          ' consuming, and Task.WaitAll then throws an
                                                                          ' AggregateException.
                                                                          spectrumHandler?.Invoke(spectrum)
                                                                          Interlocked.Increment(result.ProcessedBuffers)
                                                                      Next
                                                                  End Sub)).
                ToArray()

            Try
                RunProducer(continueAcquisition, processingQueue, result)
            Finally
                ' Closing the queue in Finally lets workers finish even if the producer throws.
                ' Waiting before Dispose ensures no processor is freed while still in use.
                processingQueue.CompleteAdding()
                Task.WaitAll(workers)
                For Each processor In processors
                    processor.Dispose()
                Next
                overallTimer.Stop()
                ' This time runs from before the workers start until every queued buffer is
                ' processed, so it includes draining after acquisition stops.
                result.ProcessingSeconds = overallTimer.Elapsed.TotalSeconds
            End Try
        End Using

        Return result
    End Function

End Module
