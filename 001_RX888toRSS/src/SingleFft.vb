''' <summary>
''' Turns 64 MHz real ADC samples into a one-sided power spectrum in dB. Compute removes the mean of
''' one FftSize block, applies a Hann window, runs an in-place radix-2 FFT and converts bin
''' magnitudes to dB. ComputeAverage runs Compute on consecutive non-overlapping blocks, averages
''' them in linear power and converts back to dB. Both report the strongest bin from 2 through the
''' second-to-last, and SpectrumResult converts that bin to MHz.
''' </summary>
Friend Module SingleFft
    Friend Const FftSize As Integer = 4096
    Friend Const SampleRate As Double = 64000000R

    Friend Function Compute(samples As Short()) As SpectrumResult
        If samples.Length < FftSize Then Throw New ArgumentException("Not enough samples for the FFT.")
        Dim real(FftSize - 1) As Double, imaginary(FftSize - 1) As Double
        ' Only the first FftSize samples are used. Subtracting their mean keeps the ADC's DC
        ' offset out of bin 0 and its window leakage out of the neighbouring bins.
        Dim mean As Double = samples.Take(FftSize).Average(Function(value) CDbl(value))
        For i As Integer = 0 To FftSize - 1
            Dim window As Double = 0.5R - 0.5R * Math.Cos(2R * Math.PI * i / (FftSize - 1))
            real(i) = (samples(i) - mean) * window
        Next
        Transform(real, imaginary)
        ' Holds FftSize\2 + 1 = 2049 bins, from DC up to half the sample rate (32 MHz). For real
        ' input, the upper half of the FFT mirrors these bins.
        Dim power(FftSize \ 2) As Double
        For i As Integer = 0 To power.Length - 1
            Dim magnitude As Double = Math.Sqrt(real(i) * real(i) + imaginary(i) * imaginary(i))
            ' Each magnitude is divided by a fixed scale and floored at 1e-12 before the log, so
            ' an empty bin gives -240 dB rather than negative infinity.
            power(i) = 20.0R * Math.Log10(Math.Max(magnitude / 33554432.0R, 1.0E-12R))
        Next

        ' The search covers bins 2 through 2047, so bins 0 and 1 and the final bin 2048 are never
        ' reported as the peak.
        Dim peak As Integer = 2
        For i As Integer = 3 To power.Length - 2
            If power(i) > power(peak) Then peak = i
        Next
        Return New SpectrumResult With {.PowerDb = power, .PeakBin = peak}
    End Function

    Friend Function ComputeAverage(samples As Short(), frameCount As Integer) As SpectrumResult
        If frameCount < 1 Then Throw New ArgumentOutOfRangeException(NameOf(frameCount))
        If samples.Length < FftSize * frameCount Then Throw New ArgumentException("Not enough samples for the requested FFT average.")
        Dim averagePower(FftSize \ 2) As Double, frame(FftSize - 1) As Short
        For index As Integer = 0 To frameCount - 1
            Array.Copy(samples, index * FftSize, frame, 0, FftSize)
            Dim result As SpectrumResult = Compute(frame)
            For bin As Integer = 0 To averagePower.Length - 1
                ' Converting the 20·log10 amplitude back with 10^(dB/10) yields squared amplitude,
                ' so the frames are averaged in linear power. For example, -20 dB contributes
                ' 0.01.
                averagePower(bin) += Math.Pow(10.0R, result.PowerDb(bin) / 10.0R)
            Next
        Next

        Dim power(averagePower.Length - 1) As Double
        For i As Integer = 0 To power.Length - 1
            ' The 1e-24 floor equals the per-frame floor squared, so both paths bottom out at -240
            ' dB.
            power(i) = 10.0R * Math.Log10(Math.Max(averagePower(i) / frameCount, 1.0E-24R))
        Next
        Dim peak As Integer = 2
        For i As Integer = 3 To power.Length - 2
            If power(i) > power(peak) Then peak = i
        Next
        Return New SpectrumResult With {.PowerDb = power, .PeakBin = peak}
    End Function

    ''' <summary>
    ''' An iterative in-place Cooley-Tukey FFT, which needs a power-of-two size. The reordering loop
    ''' swaps only the real values, which is correct here because Compute passes imaginary as all
    ''' zeros. For size 8, index 1 (binary 001) swaps with index 4 (binary 100).
    ''' </summary>
    Private Sub Transform(real As Double(), imaginary As Double())
        Dim size As Integer = real.Length
        Dim j As Integer = 0
        For i As Integer = 1 To size - 1
            Dim bit As Integer = size \ 2
            ' Advances j as a bit-reversed counter: it clears set bits from the top down, then
            ' sets the first clear bit.
            While (j And bit) <> 0 : j = j Xor bit : bit \= 2 : End While
            j = j Xor bit
            If i < j Then
                Dim r As Double = real(i) : real(i) = real(j) : real(j) = r
            End If
        Next
        Dim length As Integer = 2
        While length <= size
            ' Each stage merges halves of size length. The twiddle starts at 1 and is rotated by
            ' e^(-2πi/length) for each k instead of being recomputed with Cos and Sin.
            Dim angle As Double = -2.0R * Math.PI / length
            Dim stepReal As Double = Math.Cos(angle), stepImaginary As Double = Math.Sin(angle)
            For start As Integer = 0 To size - 1 Step length
                Dim twiddleReal As Double = 1.0R, twiddleImaginary As Double = 0.0R
                For k As Integer = 0 To length \ 2 - 1
                    Dim even As Integer = start + k, odd As Integer = even + length \ 2
                    Dim rr As Double = real(odd) * twiddleReal - imaginary(odd) * twiddleImaginary
                    Dim ii As Double = real(odd) * twiddleImaginary + imaginary(odd) * twiddleReal
                    real(odd) = real(even) - rr : imaginary(odd) = imaginary(even) - ii
                    real(even) += rr : imaginary(even) += ii
                    Dim nextReal As Double = twiddleReal * stepReal - twiddleImaginary * stepImaginary
                    twiddleImaginary = twiddleReal * stepImaginary + twiddleImaginary * stepReal
                    twiddleReal = nextReal
                Next
            Next
            length *= 2
        End While
    End Sub

    Friend Class SpectrumResult
        Friend Property PowerDb As Double()
        Friend Property PeakBin As Integer
        Friend ReadOnly Property PeakFrequencyMhz As Double
            Get
                ' Bin spacing is 64,000,000 / 4096 = 15,625 Hz, so bin 640 corresponds to 10 MHz.
                Return PeakBin * SampleRate / FftSize / 1000000.0R
            End Get
        End Property
        Friend ReadOnly Property PeakDb As Double
            Get
                Return PowerDb(PeakBin)
            End Get
        End Property
    End Class
End Module
