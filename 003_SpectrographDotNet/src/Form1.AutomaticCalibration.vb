' Runs an automatic tuning loop for the receiver front end. Each calibrator pass is scored by how
' its ADC readings at four test levels sit against targets. Gain, offset and attenuation are then
' adjusted until every target error is within 2% or the pass ceiling is reached. Settings go out
' as pipe-separated SET commands, and each reply refreshes the stored values. Form fields hold the
' shared state: the current and best settings, the previous gain and slope, the pass counter and
' the active flag, which is checked before each new cycle starts.
Imports System
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Linq
Imports System.Net.Sockets
Imports System.Text.Json


Imports System.Buffers.Binary


Partial Public Class Form1
    Inherits Form

#Region "Automatic Calibration"

    ''' <summary>
    ''' Sets up an offset check that will continue with nextStage. The correction counter and offset
    ''' search are cleared first so the check starts fresh, and it runs as a one-step measurement.
    ''' </summary>
    Private Async Function BeginAnotherAutomaticOffsetCheck(nextStage As AutomaticTuneStage) As Task(Of Boolean)
        autoStageAfterOffset = nextStage
        autoOffsetCorrections = 0
        ResetAutomaticOffsetSearch()
        Return Await StartAnotherAutomaticMeasurement(AutomaticTuneStage.OffsetCheck, {1})
    End Function

    ''' <summary>
    ''' Returns False when the pass ceiling is already reached; in that case automatic mode is
    ''' switched off and a stop report is shown. Otherwise it counts the pass, records the stage,
    ''' pauses, and starts the calibrator cycle with the given step list.
    ''' </summary>
    Private Async Function StartAnotherAutomaticMeasurement(stage As AutomaticTuneStage, steps() As Integer) As Task(Of Boolean)
        If autoCalibrationIteration >= AutoCalibrationMaximumIterations Then
            autoCalibrationActive = False
            calibratorWindow?.SetAutomaticCalibrationState(
                False,
                "Automatic calibration reached its emergency 120-measurement ceiling; current settings remain active.")
            ShowSequentialCalibrationReport(0, 0, 0, 0, True, "", Nothing, False)
            Add2Log($"Automatic {autoBridgeName} calibration reached its emergency 120-measurement ceiling.")
            Return False
        End If

        autoCalibrationIteration += 1
        autoTuneStage = stage
        Await Task.Delay(350)

        ' The active flag is read again after the delay, so a stop made during the pause keeps the
        ' cycle from starting and makes the method return False.
        If autoCalibrationActive Then calibratorWindow?.StartAutomaticCycle(autoCalibrationIteration, AutoCalibrationMaximumIterations, steps)
        Return autoCalibrationActive
    End Function

    ''' <summary>
    ''' Numbers are formatted with the invariant culture so the decimal separator stays a period
    ''' whatever the user's locale. Gain and offset keep up to eight decimals and attenuation up to
    ''' three. The reply is parsed so the stored settings follow what the radio reports.
    ''' </summary>
    Private Async Function SetAutomaticGainOnly(newGain As Double) As Task
        Dim response As String = Await rssClient.SendControlCommandAsync(
            "SET|GAIN|" & newGain.ToString("0.########", CultureInfo.InvariantCulture), 3000)
        UpdateAutomaticSettingsFromResponse(response)
    End Function

    Private Async Function SetAutomaticOffsetOnly(newOffset As Double) As Task
        Dim response As String = Await rssClient.SendControlCommandAsync(
            "SET|OFFSET|" & newOffset.ToString("0.########", CultureInfo.InvariantCulture), 3000)
        UpdateAutomaticSettingsFromResponse(response)
    End Function

    Private Async Function SetAutomaticAttenuationOnly(newAttenuation As Double) As Task
        Dim response As String = Await rssClient.SendControlCommandAsync(
            "SET|ATTEN|" & newAttenuation.ToString("0.###", CultureInfo.InvariantCulture), 3000)
        UpdateAutomaticSettingsFromResponse(response)
    End Function

    ''' <summary>
    ''' This is an Async Sub, so nothing propagates to the caller. Every failure is caught, ends the
    ''' run and reapplies the original settings.
    ''' </summary>
    Private Async Sub AutomaticCalibrationCycleCompletedLegacy(
        adcReadings() As Double,
        noiseTemperatures() As Double,
        maximumAdc As Double
    )
        If Not autoCalibrationActive Then Return
        Dim operationException As Exception = Nothing
        Try
            ' Uses fixed sweep positions: point 1 is the cold level, point 8 the middle, point 12
            ' the compression check, and the last shared index of both arrays is the hot level.
            ' Fewer than 13 readings, or a non-positive maximumAdc, is rejected.
            Const lowPointIndex = 1
            Const middlePointIndex = 8
            Const compressionCheckPointIndex = 12
            Dim highPointIndex As Integer = Math.Min(adcReadings.Length, noiseTemperatures.Length) - 1

            If highPointIndex < compressionCheckPointIndex OrElse maximumAdc <= 0 Then
                Throw New InvalidDataException("The calibration did not contain the four automatic test levels.")
            End If

            Dim coldAdc = adcReadings(lowPointIndex)
            Dim middleAdc = adcReadings(middlePointIndex)
            Dim compressionCheckAdc = adcReadings(compressionCheckPointIndex)
            Dim hotAdc = adcReadings(highPointIndex)
            Dim lowerSpan = middleAdc - coldAdc
            If lowerSpan <= maximumAdc * 0.0001 Then
                Throw New InvalidDataException("The first two calibration points have no measurable positive slope.")
            End If

            ' Slopes are in ADC counts per unit of noise temperature. Temperature gaps are held to
            ' at least 1, so equal or reversed temperatures cannot divide by zero.
            Dim lowerSlope = lowerSpan / Math.Max(1, noiseTemperatures(middlePointIndex) - noiseTemperatures(lowPointIndex))
            Dim compressionCheckSlope = (compressionCheckAdc - middleAdc) / Math.Max(1, noiseTemperatures(compressionCheckPointIndex) - noiseTemperatures(middlePointIndex))
            Dim upperSlope = (hotAdc - compressionCheckAdc) / Math.Max(1, noiseTemperatures(highPointIndex) - noiseTemperatures(compressionCheckPointIndex))
            ' This is the flatter of the two upper slopes relative to the lower one. A value of 1
            ' means a linear response, and lower values mean the top end is compressing.
            Dim compression = If(lowerSlope > 0, Math.Min(compressionCheckSlope, upperSlope) / lowerSlope, 0)

            ' Cold should sit at 5% and hot at 98% of full scale, with the middle and check points
            ' on the straight line between them by temperature. Example: maximumAdc 1000 and
            ' temperatures 100, 800, 3100 give a cold target of 50 and a fraction of 700/3000. The
            ' predicted middle is then 50 + 0.233 × 930 ≈ 267, and the desired lower slope is
            ' 217/700 ≈ 0.31.
            Dim coldTargetAdc = maximumAdc * 0.05
            Dim hotAnchorAdc = maximumAdc * 0.98
            Dim middleFraction = (noiseTemperatures(middlePointIndex) - noiseTemperatures(lowPointIndex)) / Math.Max(1, noiseTemperatures(highPointIndex) - noiseTemperatures(lowPointIndex))
            Dim predictedMiddleAdc = coldTargetAdc + middleFraction * (hotAnchorAdc - coldTargetAdc)
            Dim desiredLowerSlope = (predictedMiddleAdc - coldTargetAdc) / Math.Max(1, noiseTemperatures(middlePointIndex) - noiseTemperatures(lowPointIndex))
            Dim compressionFractionOfSpan = (noiseTemperatures(compressionCheckPointIndex) - noiseTemperatures(lowPointIndex)) / Math.Max(1, noiseTemperatures(highPointIndex) - noiseTemperatures(lowPointIndex))
            Dim desiredCompressionCheckAdc = coldTargetAdc + compressionFractionOfSpan * (hotAnchorAdc - coldTargetAdc)
            ' The cold error has the heaviest weight. Smaller terms penalise a slope ratio under
            ' 0.75 and a hot reading above 98%. The score only chooses the best settings to fall
            ' back on; it does not decide when the run finishes.
            Dim score =
                4.0 * Math.Abs(coldAdc - coldTargetAdc) / maximumAdc +
                0.5 * Math.Abs(middleAdc - predictedMiddleAdc) / maximumAdc +
                0.75 * Math.Abs(compressionCheckAdc - desiredCompressionCheckAdc) / maximumAdc +
                1.5 * Math.Abs(hotAdc - hotAnchorAdc) / maximumAdc +
                0.25 * Math.Max(0, 0.75 - compression) +
                0.25 * Math.Max(0, hotAdc / maximumAdc - 0.98)
            Dim coldError = Math.Abs(coldAdc - coldTargetAdc) / maximumAdc
            Dim middleError = Math.Abs(middleAdc - predictedMiddleAdc) / maximumAdc
            ' The slope error is relative to the desired slope rather than to full scale. It is
            ' capped at 10 when added to the score, so one wild pass cannot swamp the other terms.
            Dim slopeRatioError = Math.Abs(lowerSlope - desiredLowerSlope) / Math.Max(Double.Epsilon, desiredLowerSlope)
            score += 2.0 * Math.Min(10.0, slopeRatioError)
            Dim compressionCheckError = Math.Abs(compressionCheckAdc - desiredCompressionCheckAdc) / maximumAdc
            Dim hotError = Math.Abs(hotAdc - hotAnchorAdc) / maximumAdc
            ' The middle reading enters the stopping test only through the slope-ratio error.
            Dim worstTargetError = Math.Max(Math.Max(coldError, slopeRatioError), Math.Max(compressionCheckError, hotError))

            If score < autoBestScore Then
                autoBestScore = score
                autoBestAttenuation = autoAttenuation
                autoBestOffset = autoOffset
                autoBestGain = autoGain
                autoBestLow = coldAdc
                autoBestMiddle = middleAdc
                autoBestCompressionPoint = compressionCheckAdc
                autoBestHigh = hotAdc
                autoBestCompression = compression
            End If

            Add2Log($"Automatic calibration pass {autoCalibrationIteration}: cold {coldAdc:0.0}, slope {middleAdc:0.0} ({slopeRatioError:P2} error), compression check {compressionCheckAdc:0.0}, hot {hotAdc:0.0}, slope ratio {compression:0.000}, worst target error {worstTargetError:P2}.")

            ' Success leaves the settings applied but unsaved.
            If worstTargetError <= 0.02 Then
                autoCalibrationActive = False
                calibratorWindow?.SetAutomaticCalibrationState(False, $"Automatic calibration complete after {autoCalibrationIteration} pass(es). Settings remain active; use Save in Bridge to retain them.")
                ShowAutomaticCalibrationReport(autoCalibrationIteration, autoAttenuation, autoOffset, autoGain, coldAdc, middleAdc, compressionCheckAdc, hotAdc, maximumAdc, compression, False)
                Add2Log("Automatic SDRPlay calibration completed with cold-end sensitivity protected; adjusted settings remain active but have not been permanently saved.")
                Return
            End If
            ' At the ceiling, the best-scoring settings are sent back before the report is built
            ' from their stored readings.
            If autoCalibrationIteration >= AutoCalibrationMaximumIterations Then
                Await ApplySdrPlayControlSettingsAsync(autoBestAttenuation, autoBestOffset, autoBestGain)
                autoCalibrationActive = False
                calibratorWindow?.SetAutomaticCalibrationState(False, "Automatic calibration reached its trial limit. The best measured settings were restored and remain active.")
                ShowAutomaticCalibrationReport(autoCalibrationIteration, autoBestAttenuation, autoBestOffset, autoBestGain, autoBestLow, autoBestMiddle, autoBestCompressionPoint, autoBestHigh, maximumAdc, autoBestCompression, True)
                Add2Log("Automatic SDRPlay calibration reached its trial limit; best measured settings restored.")
                Return
            End If

            ' Gain and offset are tuned until the cold point and lower slope both fit. Only then
            ' is attenuation changed.
            If Not (coldError <= 0.02 AndAlso slopeRatioError <= 0.02) Then
                Dim newGain As Double
                Dim measuredSlopeResponse As Double = Double.NaN
                ' A secant estimate of slope change per gain unit needs a previous pass whose gain
                ' differs by more than 0.01% of the current gain (at least 1e-7). Without one, or
                ' if the estimate is not positive, the slope is assumed to scale in proportion to
                ' gain.
                If Not Double.IsNaN(autoPreviousGain) AndAlso
                   Math.Abs(autoGain - autoPreviousGain) > Math.Max(1e-7, autoGain * 0.0001) Then
                    measuredSlopeResponse = (lowerSlope - autoPreviousLowerSlope) /
                                            (autoGain - autoPreviousGain)
                End If
                If Not Double.IsNaN(measuredSlopeResponse) AndAlso measuredSlopeResponse > 0 Then
                    newGain = autoGain + (desiredLowerSlope - lowerSlope) / measuredSlopeResponse
                    Add2Log($"Automatic calibration measured slope response {measuredSlopeResponse:G6} per gain unit; predicted gain {newGain:G6}.")
                Else
                    newGain = autoGain * desiredLowerSlope / lowerSlope
                    Add2Log($"Automatic calibration initial lower-slope estimate predicts gain {newGain:G6}.")
                End If
                ' Each step is limited to between 0.2× and 5× the current gain, and the result to
                ' between 1e-6 and 1000.
                newGain = Math.Max(autoGain * 0.2, Math.Min(autoGain * 5.0, newGain))
                newGain = Math.Max(0.000001, Math.Min(1000.0, newGain))
                autoPreviousGain = autoGain
                autoPreviousLowerSlope = lowerSlope
                ' This follows from treating ADC as maximumAdc × gain × (input + offset). It backs
                ' out the input from the cold reading at the old gain and picks the offset that
                ' lands it on the cold target at the new gain.
                Dim newOffset = autoOffset + coldTargetAdc / (maximumAdc * newGain) - coldAdc / (maximumAdc * autoGain)
                autoGain = newGain
                autoOffset = Math.Max(-100000.0, Math.Min(100000.0, newOffset))
            Else
                ' The history is cleared so the next gain change begins from the proportional
                ' estimate.
                autoPreviousGain = Double.NaN
                autoPreviousLowerSlope = Double.NaN
                If Math.Max(compressionCheckError, hotError) > 0.02 AndAlso autoAttenuation < 59 Then
                    ' Example: compression 0.7 gives ceil(1.55) = 2 dB. At compression 0.5 or
                    ' below, ceil(3.01) = 4 is cut to 3. At compression 1 or above, the zero step
                    ' is raised to 1. Attenuation never goes past 59 dB.
                    Dim attenuationStep = CInt(Math.Ceiling(-10 * Math.Log10(Math.Max(0.5, Math.Min(1, compression)))))
                    attenuationStep = Math.Max(1, Math.Min(3, attenuationStep))
                    autoAttenuation = Math.Min(59, autoAttenuation + attenuationStep)
                    Add2Log($"Lower slope locked; applying {attenuationStep} dB more front-end attenuation to reduce upper compression.")
                End If
            End If

            ' All three settings are sent even when only some changed.
            Await ApplySdrPlayControlSettingsAsync(autoAttenuation, autoOffset, autoGain)

            autoCalibrationIteration += 1
            calibratorWindow?.SetAutomaticCalibrationState(True, $"Applied attenuation {autoAttenuation:0.#} dB, offset {autoOffset:0.######}, gain {autoGain:0.######}; beginning pass {autoCalibrationIteration}.")
            ' The pause lets the new settings take effect. An empty step list is passed for the
            ' next cycle.
            Await Task.Delay(1000)
            If autoCalibrationActive Then
                calibratorWindow?.StartAutomaticCycle(autoCalibrationIteration, AutoCalibrationMaximumIterations, New Integer() {})
            End If
        Catch ex As Exception
            ' Await cannot appear inside a Catch block in Visual Basic, so the exception is kept
            ' and handled after the Try.
            operationException = ex
        End Try
        If operationException IsNot Nothing Then
            autoCalibrationActive = False
            ' A failed restore is caught so the stop message and log entry are still shown, and the
            ' log tells whether the original settings came back.
            Dim restoreResult = "original settings restored."
            Try
                Await ApplySdrPlayControlSettingsAsync(autoOriginalAttenuation, autoOriginalOffset, autoOriginalGain)
            Catch restoreException As Exception
                restoreResult = "original settings could not be restored: " & restoreException.Message
            End Try
            calibratorWindow?.SetAutomaticCalibrationState(False, "Automatic calibration stopped: " & operationException.Message)
            Add2Log("Automatic SDRPlay calibration failed; " & restoreResult & " " & operationException.Message)
        End If
    End Sub

#End Region
End Class
