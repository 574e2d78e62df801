Imports System.Numerics

''' <summary>
''' Interleaved uint8 I/Q -> 16-bit unsigned FFT bins.
''' Processing flow: DC blocker + Hann window + FFT magnitude,
''' optional spike removal, averaging.
''' Each completed line is returned by <see cref="AddSamples"/> as a
''' <c>UShort()</c> spectrum, one element per FFT bin.
''' </summary>
Friend Class SpectrumProcessor

    ''' <summary>
    ''' Buffer accumulating the incoming bytes until a whole FFT chunk is available.
    ''' </summary>
    Private ReadOnly pending As New List(Of Byte)
    Private ReadOnly accumulation As Double()
    Private sweepCount As Integer
    ''' <summary>
    ''' Spike reference for the first line, before any line mean exists. FinishSpectrum keeps it
    ''' at least 1.
    ''' </summary>
    Private previousMean As Double = 1
    Private ReadOnly bridgeSettings As BridgeSettings

    ''' <summary>Cached processing parameters (changed from UI thread).</summary>
    Private averages As Integer
    Private removeSpikes As Boolean
    Private dcBlocker As Boolean
    Private spikeMultiple As Double
    Private dataScale As Double

    Public Sub New(settings As BridgeSettings, Optional replaced As SpectrumProcessor = Nothing)
        bridgeSettings = settings
        ' Starts on the bytes the replaced processor held back, so each I byte keeps its Q byte.
        If replaced IsNot Nothing Then pending.AddRange(replaced.pending)
        ReDim accumulation(0 To bridgeSettings.FftSize - 1)
        averages = settings.Averages
        removeSpikes = settings.RemoveSpikes
        dcBlocker = settings.DcBlocker
        spikeMultiple = settings.SpikeMultiple
        dataScale = settings.DataScale
    End Sub

    ''' <summary>Cache processing parameters; safe from any thread.</summary>
    Public Sub UpdateProcessing(settings As BridgeSettings)
        SyncLock pending
            ' Compared before assigning. A changed count drops the partial sum, so the next
            ' line uses only sweeps taken under the new count.
            Dim reset As Boolean = averages <> Math.Max(1, settings.Averages)
            averages = Math.Max(1, settings.Averages)
            removeSpikes = settings.RemoveSpikes
            ' Toggling drops the filter history, so the blocker re-seeds from the next sample
            ' instead of reusing old output.
            If dcBlocker <> settings.DcBlocker Then
                dcBlocker = settings.DcBlocker
                dcInitialized = False   ' filter state is stale
                previousFilteredI = 0.0
                previousFilteredQ = 0.0
            End If
            spikeMultiple = Math.Max(1.0, settings.SpikeMultiple)
            dataScale = Math.Max(0.001, settings.DataScale)
            If reset Then
                Array.Clear(accumulation, 0, accumulation.Length)
                sweepCount = 0
            End If
        End SyncLock
    End Sub

    Public ReadOnly Property LowFrequencyHz As Double
        Get
            Return bridgeSettings.CenterFrequencyHz - bridgeSettings.SampleRate / 2.0
        End Get
    End Property

    Public ReadOnly Property HighFrequencyHz As Double
        Get
            Return bridgeSettings.CenterFrequencyHz + bridgeSettings.SampleRate / 2.0
        End Get
    End Property

    ''' <summary>
    ''' Feed interleaved <c>uint8</c> I/Q samples. Returns the FFT lines
    ''' of every sweep that completed. Thread-safe; contention happens
    ''' only if Add method is called by a different thread than the one
    ''' consuming it.
    ''' </summary>
    Public Function AddSamples(bytes As Byte(), Optional count As Integer = -1) As List(Of UShort())
        ' Shares the lock with UpdateProcessing, so parameters never change partway through a
        ' chunk.
        SyncLock pending

            ' Accumulate the incoming bytes; a chunk is processed once a
            ' whole FFT worth of I/Q pairs is available.

            If count < 0 Then count = bytes.Length
            For i = 0 To count - 1
                pending.Add(bytes(i))
            Next

            Dim spectra As New List(Of UShort())
            Dim chunkBytes As Integer = bridgeSettings.FftSize * 2  ' I/Q pairs

            While pending.Count >= chunkBytes
                ' Note: the following instructions are reproducing the
                ' DSP operation (DC blocker, Hann windowing) for each
                ' chunk
                Dim raw(0 To bridgeSettings.FftSize - 1) As Complex
                Dim filteredI(0 To bridgeSettings.FftSize - 1) As Double
                Dim filteredQ(0 To bridgeSettings.FftSize - 1) As Double
                ' One-pole high-pass with its corner near 100 Hz. With SampleRate 2,048,000,
                ' alpha is about 0.99969.
                Dim alpha As Double = Math.Exp(-2.0 * Math.PI * 100.0 / bridgeSettings.SampleRate)  ' DC blocker coefficient
                Dim meanI As Double = 0.0
                Dim meanQ As Double = 0.0
                Dim meanWeight As Double = 0.0
                For n = 0 To bridgeSettings.FftSize - 1
                    ' Centres unsigned bytes on zero: 0 becomes -127.5 and 255 becomes +127.5.
                    Dim i As Double = pending(n * 2) - 127.5
                    Dim q As Double = pending(n * 2 + 1) - 127.5
                    Dim outputI As Double = i
                    Dim outputQ As Double = q
                    If dcBlocker Then
                        ' Seeding with the first sample makes the first output 0, not a step
                        ' from 0.
                        If Not dcInitialized Then
                            previousI = i
                            previousQ = q
                            dcInitialized = True
                        End If
                        ' y[n] = x[n] - x[n-1] + alpha*y[n-1]. The state persists across
                        ' chunks, so filtering stays continuous at chunk boundaries.
                        outputI = i - previousI + alpha * previousFilteredI
                        outputQ = q - previousQ + alpha * previousFilteredQ
                        previousI = i
                        previousQ = q
                        previousFilteredI = outputI
                        previousFilteredQ = outputQ
                    End If
                    filteredI(n) = outputI
                    filteredQ(n) = outputQ
                    ' Symmetric Hann window, zero at both ends of the chunk.
                    Dim window As Double = 0.5 - 0.5 * Math.Cos(2.0 * Math.PI * n / (bridgeSettings.FftSize - 1))
                    meanI += outputI * window
                    meanQ += outputQ * window
                    meanWeight += window
                Next
                ' Subtracting the window-weighted mean makes the windowed sum zero, so FFT bin
                ' 0 comes out zero.
                meanI /= meanWeight
                meanQ /= meanWeight
                For n = 0 To bridgeSettings.FftSize - 1
                    Dim window As Double = 0.5 - 0.5 * Math.Cos(2.0 * Math.PI * n / (bridgeSettings.FftSize - 1))
                    raw(n) = New Complex((filteredI(n) - meanI) * window, (filteredQ(n) - meanQ) * window)
                Next

                ' Remove samples associated to the complete chunk
                pending.RemoveRange(0, chunkBytes)

                ' In-place FFT
                ManagedFft.Transform(raw)

                ' DC-centre the spectrum
                For n = 0 To bridgeSettings.FftSize - 1
                    ' Swaps halves so DC sits at FftSize \ 2. With 1024 bins, bin 0 goes to
                    ' 512, bin 512 to 0 and bin 1023 to 511.
                    accumulation((n + bridgeSettings.FftSize \ 2) Mod bridgeSettings.FftSize) += raw(n).Magnitude
                Next

                ' Lines are emitted inside the loop, so one call may return several lines or
                ' none.
                sweepCount += 1
                ' Emit a line once the configured number of sweeps is averaged
                If sweepCount >= averages Then spectra.Add(FinishSpectrum())
            End While

            ' Empty when less than a whole chunk is pending. The leftover bytes wait for the
            ' next call.
            Return spectra
        End SyncLock
    End Function

    ' ---- DC blocker state ----------
    Private dcInitialized As Boolean
    Private previousI As Double
    Private previousQ As Double
    Private previousFilteredI As Double
    Private previousFilteredQ As Double

    Private Function FinishSpectrum() As UShort()
        Dim line As UShort() = New UShort(0 To bridgeSettings.FftSize - 1) {}
        Dim mean As Double = accumulation.Average / sweepCount * dataScale
        Dim center As Integer = bridgeSettings.FftSize \ 2
        ' Half-width is the larger of 4 bins or 1% of FftSize, rounded up. With 1024 bins,
        ' ceil(10.24) = 11, so bins 501..523 are replaced.
        Dim halfWidth As Integer = Math.Max(4, CInt(Math.Ceiling(bridgeSettings.FftSize * 0.01)))
        ' Clamped so the neighbours edge-1 and edge+1 stay inside the array.
        Dim leftEdge As Integer = Math.Max(1, center - halfWidth)
        Dim rightEdge As Integer = Math.Min(bridgeSettings.FftSize - 2, center + halfWidth)
        ' Read before the loop, which zeroes accumulation as it goes.
        Dim leftValue As Double = accumulation(leftEdge - 1) / sweepCount * dataScale
        Dim rightValue As Double = accumulation(rightEdge + 1) / sweepCount * dataScale
        For n = 0 To line.Length - 1
            Dim value As Double = accumulation(n) / sweepCount * dataScale
            If removeSpikes AndAlso n >= leftEdge AndAlso n <= rightEdge Then
                ' Ratio stays strictly between 0 and 1, so the span is a straight line between
                ' the neighbours.
                Dim ratio As Double = (n - leftEdge + 1.0) / (rightEdge - leftEdge + 2.0)
                value = leftValue + (rightValue - leftValue) * ratio
            End If
            ' Tested against the previous line's mean, not this line's.
            If removeSpikes AndAlso value > previousMean * spikeMultiple Then value = previousMean
            ' Capped at 32767, not the UShort maximum of 65535.
            line(n) = CUShort(Math.Max(0.0, Math.Min(32767.0, Math.Round(value))))
            accumulation(n) = 0.0
        Next
        previousMean = Math.Max(1.0, mean)
        sweepCount = 0
        Return line
    End Function

End Class

''' <summary>
''' Very small in-place radix-2 FFT, avoiding dependency on other libraries.
''' </summary>
Friend NotInheritable Class ManagedFft
    Public Shared Sub Transform(data As Complex())
        Dim n As Integer = data.Length
        Dim j As Integer = 0
        ' Bit-reversal reordering. It holds only when n is a power of two.
        For i = 1 To n - 1
            Dim bit As Integer = n \ 2
            While (j And bit) <> 0
                j = j Xor bit
                bit \= 2
            End While
            j = j Xor bit
            If i < j Then
                Dim tmp = data(i)
                data(i) = data(j)
                data(j) = tmp
            End If
        Next

        Dim length As Integer = 2
        While length <= n
            ' Forward twiddle e^(-2πi/length). The output is not scaled by 1/n.
            Dim wLen As Complex = Complex.FromPolarCoordinates(1.0, -2.0 * Math.PI / length)
            For start = 0 To n - 1 Step length
                Dim w As Complex = 1.0
                For k = 0 To length \ 2 - 1
                    Dim u As Complex = data(start + k)
                    Dim v As Complex = data(start + k + length \ 2) * w
                    data(start + k) = u + v
                    data(start + k + length \ 2) = u - v
                    w *= wLen
                Next
            Next
            length *= 2
        End While
    End Sub
End Class
