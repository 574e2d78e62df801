Imports System.Reflection

''' <summary>
''' Rules the jobs rest on, where a slip would go unseen in the window.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Calls the window's private HandleRssControlCommand directly through reflection, so the
    ''' replies are checked without a network connection; each reply begins with the request's first
    ''' field, which acts as its id.
    ''' </summary>
    <Fact>
    Public Sub ControlCommandsOutsideTheProtocolGetTheirErrors()
        Using form = Ui.Open("absent")
            ' The handler is not public, so both NonPublic and Instance flags are needed; if the
            ' method is renamed, handler is Nothing and every Invoke below throws.
            Dim handler = GetType(Form1).GetMethod("HandleRssControlCommand", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim answer = Function(command As String) CStr(handler.Invoke(form, {command}))
            ' A line without any '|' is all id and no command, so the whole line is echoed before
            ' the error.
            Assert.Equal("HELLO|ERROR|MISSING_COMMAND", answer("HELLO"))
            ' RESTORE before any accepted SET has nothing to go back to.
            Assert.Equal("1|ERROR|NO_RESTORE_POINT", answer("1|RESTORE"))
            Assert.Equal("2|ERROR|EXPECTED_SET_PARAMETER_VALUE", answer("2|SET|GAIN"))
            ' The value must parse as a number; "high" fails before the parameter name is judged.
            Assert.Equal("3|ERROR|INVALID_NUMBER", answer("3|SET|GAIN|high"))
            Assert.Equal("4|ERROR|UNKNOWN_PARAMETER", answer("4|SET|VOLUME|1"))
            ' An offset past the 16-bit limit is clamped, not refused.
            Assert.StartsWith("5|OK|ATTEN=3|OFFSET=32768|", answer("5|SET|OFFSET|99999"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportPlanMapsTheRequestedBandToFftBins()
        Try
            ' In tuner mode the requested band is mapped through the IF, so the start and stop are
            ' not used as direct frequencies.
            Rx888OperatingSettings.InputMode = Rx888OperatingSettings.ReceiverInputMode.Tuner
            Rx888OperatingSettings.StartFrequencyMhz = 100.0
            Rx888OperatingSettings.StopFrequencyMhz = 107.0
            ' A 7 MHz span about the 4.57 MHz IF: 1.07 to 8.07 MHz, mirrored.
            Dim plan = Rx888OperatingSettings.CreateExportPlan()
            ' 448 bins over the 7 MHz span is 64 bins per MHz; the input bin count and the output
            ' channel count match here.
            Assert.Equal({69, 448, 448}, {plan.FirstBin, plan.InputBinCount, plan.OutputChannelCount})
            Assert.True(plan.InvertInputSpectrum)
            ' A 10 MHz span no longer fits, so the plan is refused with a range error.
            Rx888OperatingSettings.StopFrequencyMhz = 110.0
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() Rx888OperatingSettings.CreateExportPlan())
            Rx888OperatingSettings.InputMode = Rx888OperatingSettings.ReceiverInputMode.Direct
            Rx888OperatingSettings.StartFrequencyMhz = 6.001
            Rx888OperatingSettings.StopFrequencyMhz = 6.01
            ' In direct mode this 9 kHz band is refused with a plain argument error rather than a
            ' range error.
            Assert.Throws(Of ArgumentException)(Function() Rx888OperatingSettings.CreateExportPlan())
            Rx888OperatingSettings.StopFrequencyMhz = 33.0
            Assert.Throws(Of ArgumentOutOfRangeException)(Function() Rx888OperatingSettings.CreateExportPlan())
        Finally
            ' The settings are shared, so the frequencies are put back for the tests that follow,
            ' even when an assertion fails.
            Rx888OperatingSettings.StartFrequencyMhz = 6.0
            Rx888OperatingSettings.StopFrequencyMhz = 13.984375
        End Try
    End Sub

    <Fact>
    Public Sub FftwGivesTheSpectrumOfSingleFftAverage()
        ' A fixed seed makes the noise, and so the expected spectrum, the same on every run.
        Dim random As New Random(7)
        ' The signal is a sine at 0.1234 cycles per sample with amplitude 3000, an offset of 500
        ' and noise of ±20, rounded into Short samples.
        Dim samples = Enumerable.Range(0, 65536).Select(Function(i) CShort(Math.Round(
            3000 * Math.Sin(2 * Math.PI * 0.1234 * i) + 500 + 40 * (random.NextDouble() - 0.5)))).ToArray()
        Dim expected = SingleFft.ComputeAverage(samples, 16)
        Using processor As New FftwProcessor()
            Dim actual = processor.ProcessBuffer(samples)
            Assert.Equal(expected.PeakBin, actual.PeakBin)
            ' The two spectra must agree bin by bin to within 1e-6 dB, not only at the peak.
            Assert.InRange(expected.PowerDb.Zip(actual.PowerDb, Function(a, b) Math.Abs(a - b)).Max(), 0.0, 0.000001)
        End Using
    End Sub

End Class
