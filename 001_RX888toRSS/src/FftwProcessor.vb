Imports System.Runtime.InteropServices

''' <summary>
''' The spectrum SingleFft.ComputeAverage gives for every whole 4,096-sample frame of a buffer, with
''' each transform done by the FFTW library (libfftw3-3.dll; on Mono the App.config dllmap points it
''' at libfftw3.so.3). Each instance owns its plan and buffers, so it serves one thread at a time.
''' </summary>
Friend NotInheritable Class FftwProcessor
    Implements IDisposable

    Private Const FftwEstimate As UInteger = 1UI << 6
    ''' <summary>
    ''' FFTW's planner is not thread-safe, so plans are made and destroyed under one lock.
    ''' </summary>
    Private Shared ReadOnly plannerGate As New Object()

    <DllImport("libfftw3-3.dll")>
    Private Shared Function fftw_malloc(size As UIntPtr) As IntPtr
    End Function

    <DllImport("libfftw3-3.dll")>
    Private Shared Sub fftw_free(pointer As IntPtr)
    End Sub

    <DllImport("libfftw3-3.dll")>
    Private Shared Function fftw_plan_dft_r2c_1d(size As Integer, input As IntPtr, output As IntPtr, flags As UInteger) As IntPtr
    End Function

    <DllImport("libfftw3-3.dll")>
    Private Shared Sub fftw_execute(plan As IntPtr)
    End Sub

    <DllImport("libfftw3-3.dll")>
    Private Shared Sub fftw_destroy_plan(plan As IntPtr)
    End Sub

    Private ReadOnly window(SingleFft.FftSize - 1) As Double
    Private ReadOnly frame(SingleFft.FftSize - 1) As Double
    ''' <summary>
    ''' Interleaved real and imaginary parts of bins 0 to 2,048.
    ''' </summary>
    Private ReadOnly bins((SingleFft.FftSize \ 2 + 1) * 2 - 1) As Double
    Private input, output, plan As IntPtr

    Friend Sub New()
        ' The same symmetric Hann window as SingleFft.Compute.
        For i = 0 To window.Length - 1
            window(i) = 0.5R - 0.5R * Math.Cos(2R * Math.PI * i / (SingleFft.FftSize - 1))
        Next
        SyncLock plannerGate
            input = fftw_malloc(New UIntPtr(CULng(frame.Length * 8)))
            output = fftw_malloc(New UIntPtr(CULng(bins.Length * 8)))
            plan = fftw_plan_dft_r2c_1d(SingleFft.FftSize, input, output, FftwEstimate)
        End SyncLock
    End Sub

    Friend Function ProcessBuffer(samples As Short()) As SingleFft.SpectrumResult
        Dim frameCount = samples.Length \ SingleFft.FftSize
        If frameCount < 1 Then Throw New ArgumentException("Not enough samples for the FFT.")
        Dim averagePower(SingleFft.FftSize \ 2) As Double
        For index = 0 To frameCount - 1
            Dim first = index * SingleFft.FftSize
            Dim mean As Double = 0
            For i = 0 To SingleFft.FftSize - 1
                mean += samples(first + i)
            Next
            mean /= SingleFft.FftSize
            For i = 0 To SingleFft.FftSize - 1
                frame(i) = (samples(first + i) - mean) * window(i)
            Next
            Marshal.Copy(frame, 0, input, frame.Length)
            fftw_execute(plan)
            Marshal.Copy(output, bins, 0, bins.Length)
            For bin = 0 To averagePower.Length - 1
                ' As in SingleFft: the magnitude against full scale, floored at 1e-12, as power.
                Dim magnitude = Math.Max(Math.Sqrt(bins(bin * 2) * bins(bin * 2) +
                    bins(bin * 2 + 1) * bins(bin * 2 + 1)) / 33554432.0R, 1.0E-12R)
                averagePower(bin) += magnitude * magnitude
            Next
        Next

        Dim power(averagePower.Length - 1) As Double
        For i = 0 To power.Length - 1
            power(i) = 10.0R * Math.Log10(Math.Max(averagePower(i) / frameCount, 1.0E-24R))
        Next
        Dim peak = 2
        For i = 3 To power.Length - 2
            If power(i) > power(peak) Then peak = i
        Next
        Return New SingleFft.SpectrumResult With {.PowerDb = power, .PeakBin = peak}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock plannerGate
            If plan = IntPtr.Zero Then Return
            fftw_destroy_plan(plan)
            fftw_free(input)
            fftw_free(output)
            plan = IntPtr.Zero
        End SyncLock
    End Sub

End Class
