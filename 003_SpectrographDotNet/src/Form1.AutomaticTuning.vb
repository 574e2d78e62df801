' Drives automatic receiver tuning as a state machine that advances one stage each time a
' calibration measurement cycle completes, with ADC readings and noise temperatures indexed by
' calibration step number. Each callback checks the result for the current autoTuneStage. It may
' adjust offset, gain or front-end attenuation, and then either requests another measurement of
' selected steps or asks for a fresh offset check before the next stage. The sequence is offset
' placement of step 1, then fitting the lower slope by gain (a 5% probe followed by secant
' corrections), then a compression check. A failed compression check leads to an attenuation trial
' with a weak-signal check, a range fill with verification, or acceptance. Final calibration ends
' with an offer to save. All progress lives in shared fields: current settings, search brackets,
' correction counters and trial snapshots. Any exception ends the run and leaves the current
' settings applied.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Async Sub, so callers cannot await it; every failure inside is routed to the outer Catch.
    ''' adcReadings and noiseTemperatures are read by step number (indices 1 through 15 here), so
    ''' they must cover at least those indices for the stages that use them.
    ''' </summary>
    Private Async Sub AutomaticCalibrationCycleCompleted(
        adcReadings As Double(),
        noiseTemperatures As Double(),
        maximumAdc As Double)

        ' Results that arrive after the run was stopped or finished are ignored, because every
        ' stopping path clears this flag.
        If Not autoCalibrationActive Then Exit Sub

        Try
            ' Step 1 is aimed at 1% of full scale. For example, with maximumAdc 32767 the target
            ' is about 327.7 counts.
            Dim originTargetAdc = maximumAdc * 0.01R
            ' The hot end is aimed at 98% of full scale, about 32111.7 counts when maximumAdc is
            ' 32767.
            Dim topTargetAdc = maximumAdc * 0.98R
            ' Step 1 is the reference point for every stage: the offset check places it, and the
            ' slope and range spans are measured from it.
            Dim zeroPeakOrigin = adcReadings(1)

            TraceAutomaticCalibrationMeasurement(
                autoTuneStage,
                adcReadings,
                noiseTemperatures)

            ' Each Case either schedules the next measurement and returns, or throws. The next
            ' callback then resumes in whatever stage was requested.
            Select Case autoTuneStage

                Case AutomaticTuneStage.OffsetCheck
                    ' This error is only logged; acceptance uses the 0.5%..2% band below. For
                    ' example, 500 counts at maximumAdc 32767 gives |500 - 327.7| / 32767 ≈ 0.53%.
                    Dim offsetRelativeError =
                        Math.Abs(zeroPeakOrigin - originTargetAdc) / maximumAdc
                    Add2Log(String.Format(
                        "Automatic offset check: point 1 = {0:0.0} ADC; origin error {1:P2}.",
                        zeroPeakOrigin, offsetRelativeError))

                    ' At maximumAdc 32767 the band is about 163.8 to 655.3 counts; a reading
                    ' inside it leaves the offset unchanged.
                    If zeroPeakOrigin >= maximumAdc * 0.005R AndAlso
                       zeroPeakOrigin <= maximumAdc * 0.02R Then
                        ' The first step is in the proper 0.5%..2% landing band.
                    Else

                        ' Every out-of-band reading counts here, whichever search strategy handles
                        ' it, so all strategies share one correction limit.
                        autoOffsetCorrections += 1
                        If autoOffsetCorrections > AutoMaximumOffsetCorrections Then
                            Throw New InvalidOperationException(
                                $"Offset did not converge after {AutoMaximumOffsetCorrections} corrections.")
                        End If

                        ' Bisection runs only when an ADC scale is known. It starts once step 1 is
                        ' pinned at zero (0.5 count or less) or within half a count of full scale,
                        ' and the flag set below keeps later out-of-band readings on bisection
                        ' even when they are measurable.
                        If autoOffsetAdcScale > 0R AndAlso
                           (autoOffsetBinarySearch OrElse
                            zeroPeakOrigin <= 0.5R OrElse
                            zeroPeakOrigin >= maximumAdc - 0.5R) Then

                            ' Bracket the acceptable step-1 band by halving the
                            ' offset interval.
                            autoOffsetBinarySearch = True
                            ' Higher offset raises step 1. A reading below the band therefore
                            ' makes the current offset the low end of the bracket.
                            If zeroPeakOrigin < maximumAdc * 0.005R Then
                                autoOffsetBinaryLow = autoOffset
                                ' With no upper bound yet, the search jumps straight to the
                                ' maximum offset to establish one.
                                If Double.IsNaN(autoOffsetBinaryHigh) Then
                                    ' If the offset is already within half a step of the maximum,
                                    ' nothing higher is available, so the run stops rather than
                                    ' retesting the same setting.
                                    If autoOffset >= autoOffsetMaximum -
                                       autoOffsetStep / 2R Then
                                        Throw New InvalidOperationException(
                                            "Step 1 remained at or below the " &
                                            "origin band even at the maximum " &
                                            "output offset. Check the receiver " &
                                            "signal and configuration.")
                                    End If
                                    ' Testing the extreme first guarantees that the next
                                    ' out-of-band result closes the bracket from the other side.
                                    autoOffset = autoOffsetMaximum
                                    AppendAutomaticTraceAction(String.Format(
                                        "Binary offset search: low ADC at {0:G9}; " &
                                        "testing maximum offset {1:G9}.",
                                        autoOffsetBinaryLow, autoOffset))
                                Else
                                    ' Once both bounds exist, the midpoint is tested. It is
                                    ' quantized so the device receives an offset it can represent.
                                    autoOffset = QuantizeAutomaticOffset(
                                        (autoOffsetBinaryLow +
                                         autoOffsetBinaryHigh) / 2R)
                                    AppendAutomaticTraceAction(String.Format(
                                        "Binary offset search: low {0:G9}, high {1:G9}; " &
                                        "testing midpoint {2:G9}.",
                                        autoOffsetBinaryLow, autoOffsetBinaryHigh,
                                        autoOffset))
                                End If
                            Else
                                ' A reading at or above the band makes the current offset the high
                                ' end of the bracket.
                                autoOffsetBinaryHigh = autoOffset
                                If Double.IsNaN(autoOffsetBinaryLow) Then
                                    ' This mirrors the maximum check: if the offset is already at
                                    ' the minimum, no lower setting can bring step 1 down.
                                    If autoOffset <= autoOffsetMinimum +
                                       autoOffsetStep / 2R Then
                                        Throw New InvalidOperationException(
                                            "Step 1 remained above the origin " &
                                            "band even at the minimum output " &
                                            "offset. Check the receiver signal " &
                                            "and configuration.")
                                    End If
                                    ' The minimum offset is tested to establish the missing low
                                    ' bound.
                                    autoOffset = autoOffsetMinimum
                                    AppendAutomaticTraceAction(String.Format(
                                        "Binary offset search: high ADC at {0:G9}; " &
                                        "testing minimum offset {1:G9}.",
                                        autoOffsetBinaryHigh, autoOffset))
                                Else
                                    ' This midpoint is the same as in the low-reading branch; only
                                    ' the bound that was replaced differs.
                                    autoOffset = QuantizeAutomaticOffset(
                                        (autoOffsetBinaryLow +
                                         autoOffsetBinaryHigh) / 2R)
                                    AppendAutomaticTraceAction(String.Format(
                                        "Binary offset search: low {0:G9}, high {1:G9}; " &
                                        "testing midpoint {2:G9}.",
                                        autoOffsetBinaryLow, autoOffsetBinaryHigh,
                                        autoOffset))
                                End If
                            End If

                            ' When the two bounds are one offset step apart or less, no
                            ' representable offset lies between them. For example, low 100, high
                            ' 101 and step 1 stops the run.
                            If Not Double.IsNaN(autoOffsetBinaryLow) AndAlso
                               Not Double.IsNaN(autoOffsetBinaryHigh) AndAlso
                               autoOffsetBinaryHigh - autoOffsetBinaryLow <=
                               autoOffsetStep Then
                                ' The message text names a particular receiver model; the check
                                ' itself is general.
                                Throw New InvalidOperationException(
                                    "The RX888 offset bracket narrowed to " &
                                    "one offset count without placing step 1 " &
                                    "in the acceptable origin band.")
                            End If

                            ' The clamp keeps a midpoint or extreme inside the adjustable range
                            ' before it is applied.
                            autoOffset = Math.Max(autoOffsetMinimum,
                                        Math.Min(autoOffsetMaximum, autoOffset))

                            ' Only the offset changes, so the gain and the attenuation under test
                            ' stay fixed while the bracket narrows.
                            Await SetAutomaticOffsetOnly(autoOffset)
                            AppendAutomaticTraceAction(String.Format(
                                "Offset correction {0}: set offset to {1:G9}.",
                                autoOffsetCorrections, autoOffset))

                            ' Only step 1 is remeasured, and the stage remains OffsetCheck. A
                            ' False result ends this callback with no further action.
                            If Not Await StartAnotherAutomaticMeasurement(
                                AutomaticTuneStage.OffsetCheck, {1}) Then Exit Sub
                            ' This return skips the shared clamp, apply and remeasure tail below,
                            ' which serves the other two strategies.
                            Exit Sub

                        ElseIf zeroPeakOrigin <= 0.5R Then
                            ' Without bisection, a reading clipped at zero records this offset as
                            ' known too low.
                            autoOffsetLastClipped = autoOffset
                            ' If a saturated offset is known, the answer lies between the two
                            ' failures, so their midpoint is tested.
                            If Not Double.IsNaN(autoOffsetLastSaturated) Then
                                ' The midpoint is not quantized here; the shared clamp below only
                                ' limits its range.
                                autoOffset =
                                    (autoOffsetLastClipped +
                                     autoOffsetLastSaturated) / 2R
                            ElseIf Not Double.IsNaN(autoOffsetFirstMeasurable) Then
                                ' Otherwise the search halves toward the lowest offset that gave a
                                ' measurable reading.
                                autoOffset =
                                    (autoOffsetLastClipped +
                                     autoOffsetFirstMeasurable) / 2R
                            Else

                                ' The step clipped against zero.  Double the
                                ' search distance after each failed test because
                                ' the clipped reading tells little about the mean.
                                autoOffset += autoOffsetSearchStep
                                ' The growing step is capped at the larger of 16 and 16 offset
                                ' steps. For example, with autoOffsetStep 1 the moves are 1, 2, 4,
                                ' 8, 16, 16, and each move uses the step value from before it
                                ' doubles.
                                autoOffsetSearchStep = Math.Min(
                                    Math.Max(16R, autoOffsetStep * 16R),
                                    autoOffsetSearchStep * 2R)
                            End If

                            ' The trace records the step for the next failure, not the distance
                            ' just moved.
                            AppendAutomaticTraceAction(String.Format(
                                "Clipped-zero offset search {0}: next offset {1:G9}; " &
                                "next expanding step {2:G9}.",
                                autoOffsetCorrections, autoOffset,
                                autoOffsetSearchStep))

                        ElseIf zeroPeakOrigin >= maximumAdc - 0.5R Then
                            ' A saturated reading records this offset as known too high.
                            autoOffsetLastSaturated = autoOffset
                            ' With a clipped offset also known, the search bisects between the two
                            ' failures.
                            If Not Double.IsNaN(autoOffsetLastClipped) Then
                                ' This is the same midpoint formula as in the clipped branch, so
                                ' both branches converge on one bracket.
                                autoOffset =
                                    (autoOffsetLastClipped +
                                     autoOffsetLastSaturated) / 2R
                            Else
                                ' The first searching failure occurred on hard
                                ' saturation.  Move far down in ADC counts and then
                                ' double that distance on later failed attempts.
                                autoOffset -= autoOffsetSaturatedSearchStep
                                ' The downward step is capped at the larger of 16384 and 16384
                                ' offset steps, and it doubles after each failure.
                                autoOffsetSaturatedSearchStep = Math.Min(
                                    Math.Max(16384R, autoOffsetStep * 16384R),
                                    autoOffsetSaturatedSearchStep * 2R)
                            End If

                            ' The expanding saturated step is logged separately from the
                            ' clipped-zero step because the two grow independently.
                            AppendAutomaticTraceAction(String.Format(
                                "Saturated offset search {0}: next offset {1:G9}; " &
                                "next expanding step {2:G9}.",
                                autoOffsetCorrections, autoOffset,
                                autoOffsetSaturatedSearchStep))
                        Else

                            ' The lowest offset that produced a readable step 1 is kept. Later
                            ' clipped readings bisect toward it.
                            If Double.IsNaN(autoOffsetFirstMeasurable) OrElse
                               autoOffset < autoOffsetFirstMeasurable Then
                                autoOffsetFirstMeasurable = autoOffset
                            End If

                            ' Using the ADC count difference and gain, obtain the
                            ' offset change to apply.
                            Dim bridgeAdcScale =
                                If(autoOffsetAdcScale > 0R, autoOffsetAdcScale, maximumAdc)
                            ' The ADC error is converted to an offset change by dividing by scale
                            ' times gain. For example, with no scale (so 32767 is used), gain 1
                            ' and a reading of 1000, the step is (327.7 - 1000) / 32767 ≈ -0.0205.
                            Dim calculatedStep =
                                (originTargetAdc - zeroPeakOrigin) /
                                (bridgeAdcScale * autoGain)

                            ' A computed move smaller than one offset step would not change the
                            ' quantized setting, so it is raised to a full step in the same
                            ' direction. The -0.0205 example becomes -1 when autoOffsetStep is 1.
                            If Math.Abs(calculatedStep) < autoOffsetStep Then
                                calculatedStep =
                                    Math.Sign(calculatedStep) * autoOffsetStep
                            End If

                            ' The candidate is checked against known failures before it replaces
                            ' autoOffset.
                            Dim candidateOffset = autoOffset + calculatedStep

                            ' Final guardrails: never move beyond a known failed
                            ' offset even if outlying data suggests a large step.
                            If Not Double.IsNaN(autoOffsetLastClipped) AndAlso
                               candidateOffset <= autoOffsetLastClipped Then
                                ' A jump to or below a known clipped offset is replaced by the
                                ' midpoint between that offset and the current one.
                                candidateOffset =
                                    (autoOffsetLastClipped + autoOffset) / 2R
                            End If
                            ' The same guard applies above: the candidate never reaches a known
                            ' saturated offset.
                            If Not Double.IsNaN(autoOffsetLastSaturated) AndAlso
                               candidateOffset >= autoOffsetLastSaturated Then
                                candidateOffset =
                                    (autoOffsetLastSaturated + autoOffset) / 2R
                            End If
                            ' The guarded candidate is not quantized here; it is only clamped
                            ' below.
                            autoOffset = candidateOffset

                        End If

                        ' The clamp is shared by the clipped, saturated and proportional paths.
                        autoOffset = Math.Max(autoOffsetMinimum,
                                    Math.Min(autoOffsetMaximum, autoOffset))

                        ' The new offset is applied before the remeasurement request, so the next
                        ' reading reflects it.
                        Await SetAutomaticOffsetOnly(autoOffset)
                        AppendAutomaticTraceAction(String.Format(
                            "Offset correction {0}: set offset to {1:G9}.",
                            autoOffsetCorrections, autoOffset))

                        ' Only step 1 is remeasured, and the stage remains OffsetCheck.
                        If Not Await StartAnotherAutomaticMeasurement(
                            AutomaticTuneStage.OffsetCheck, {1}) Then Exit Sub
                        ' Leaves the outer Select, skipping the post-offset dispatch that only
                        ' runs once step 1 is in band.
                        Exit Select
                    End If

                    Select autoStageAfterOffset
                        ' With the offset settled, the stage recorded in autoStageAfterOffset
                        ' resumes with the steps it reads.
                        Case AutomaticTuneStage.GainBaseline,
                             AutomaticTuneStage.GainProbe,
                             AutomaticTuneStage.GainVerify

                            ' The gain stages need step 1 and step 8 readings.
                            If Not Await StartAnotherAutomaticMeasurement(
                                autoStageAfterOffset, {1, 8}) Then Exit Sub
                        ' Range-fill verification reads steps 1–3, 8, 12 and 14, so all of them
                        ' are measured.
                        Case AutomaticTuneStage.RangeFillVerify
                            If Not Await StartAnotherAutomaticMeasurement(
                                autoStageAfterOffset, {1, 2, 3, 8, 12, 14}) Then Exit Sub
                        Case Else
                            ' Any other recorded stage cannot follow an offset check, so the run
                            ' stops.
                            Throw New InvalidOperationException(
                                "The automatic tuner has no stage after " &
                                "offset adjustment.")
                    End Select

                ' All three gain stages share the lower-slope measurement; they differ only in how
                ' a new gain is chosen when it misses.
                Case AutomaticTuneStage.GainBaseline,
                     AutomaticTuneStage.GainProbe,
                     AutomaticTuneStage.GainVerify

                    ' Step 8 lies at five octaves and step 15 at ten octaves.
                    Dim octaveFiveAdc = adcReadings(8)

                    ' Noise temperatures below 1 are floored to 1 so the logarithm stays finite
                    ' and non-negative.
                    Dim logOne = Math.Log10(Math.Max(1R, noiseTemperatures(1)))
                    Dim logFive = Math.Log10(Math.Max(1R, noiseTemperatures(8)))
                    Dim logTen = Math.Log10(Math.Max(1R, noiseTemperatures(15)))
                    ' A tiny floor keeps the slope finite if steps 1 and 8 report the same noise
                    ' temperature.
                    Dim octaveFiveSpan = Math.Max(0.0000001R, logFive - logOne)
                    ' Measured slope is ADC counts gained per decade of noise temperature between
                    ' step 1 and step 8.
                    Dim measuredLowerSlope =
                        (octaveFiveAdc - zeroPeakOrigin) / octaveFiveSpan
                    ' The target puts step 8 on a straight line in log10 noise temperature from 1%
                    ' of full scale at step 1 to 98% at step 15, so the originTargetAdc terms
                    ' cancel. For example, with maximumAdc 32767 and step 8 halfway along the log
                    ' span, step 8 should rise 0.5 × 0.97 × 32767 ≈ 15892 counts above step 1.
                    Dim targetOctaveFiveFraction = (logFive - logOne) /
                                                   Math.Max(0.0000001R, logTen - logOne)
                    Dim targetSlope = (originTargetAdc +
                                       targetOctaveFiveFraction *
                                       (topTargetAdc - originTargetAdc) -
                                       originTargetAdc) /
                                      octaveFiveSpan
                    ' Relative error against the target slope. For example, a measured rise of
                    ' 15000 against the 15892-count target gives about 5.6%, which fails the 2%
                    ' tolerance.
                    Dim slopeRatioError =
                        Math.Abs(measuredLowerSlope - targetSlope) /
                        Math.Max(Double.Epsilon, targetSlope)
                    ' The log shows the gain that produced this slope, before any correction.
                    Add2Log(String.Format(
                        "Automatic lower-slope check: point 1 {0:0.0}, point 2 {1:0.0}, " &
                        "slope error {2:P2}, gain {3:G6}.",
                        zeroPeakOrigin, octaveFiveAdc, slopeRatioError, autoGain))

                    ' A slope within 2% ends the gain search.
                    If slopeRatioError <= 0.02R Then
                        ' The slope is within tolerance; forget the previous
                        ' secant point.
                        autoPreviousGain = Double.NaN
                        ' Clearing both secant values makes any later gain search start from a new
                        ' baseline.
                        autoPreviousLowerSlope = Double.NaN

                        ' During an attenuation trial, low-step sensitivity must be confirmed
                        ' before compression is rechecked.
                        If autoAttenuationTrialActive Then
                            If Not Await StartAnotherAutomaticMeasurement(
                                AutomaticTuneStage.WeakSensitivityCheck,
                                {1, 2, 3}) Then Exit Sub
                        Else
                            ' The compression check reads step 1, step 8 and the upper steps 10,
                            ' 12 and 14.
                            If Not Await StartAnotherAutomaticMeasurement(
                                    AutomaticTuneStage.CompressionCheck,
                                    {1, 8, 10, 12, 14}) Then Exit Sub
                        End If
                        Exit Select
                    End If

                    ' newGain is set by exactly one of the two branches that follow.
                    Dim newGain As Double
                    ' On the first miss there is no earlier point, so a fixed probe is taken.
                    If autoTuneStage = AutomaticTuneStage.GainBaseline Then
                        ' A fixed 5% probe supplies the first finite difference
                        ' for later secant estimates.
                        autoPreviousGain = autoGain
                        ' The baseline gain and slope become the first secant point.
                        autoPreviousLowerSlope = measuredLowerSlope
                        ' Example: gain 2.0 is probed at 2.1.
                        newGain = autoGain * 1.05R

                        ' The probe counts against the same correction limit as the later secant
                        ' steps.
                        autoGainCorrections += 1
                        If autoGainCorrections > AutoMaximumGainCorrections Then
                            Throw New InvalidOperationException(
                                $"Lower slope did not converge after {AutoMaximumGainCorrections} gain corrections.")
                        End If

                        Add2Log(String.Format(
                            "Applying 5% gain probe: {0:G6} to {1:G6}.",
                            autoGain, newGain))
                        AppendAutomaticTraceAction(String.Format(
                            "Gain probe: {0:G9} to {1:G9}.",
                            autoGain, newGain))
                        ' A gain change can move step 1, so the offset is rechecked before the
                        ' slope is measured again in GainProbe.
                        Await SetAutomaticGainOnly(newGain)
                        If Not Await BeginAnotherAutomaticOffsetCheck(
                            AutomaticTuneStage.GainProbe) Then Exit Sub
                    Else

                        ' Two successive readings define the measured gain
                        ' response; without a usable response a proportional
                        ' correction is used.
                        Dim measuredGainResponse =
                            If(Math.Abs(autoGain - autoPreviousGain) > 0.0000001R,
                               (measuredLowerSlope - autoPreviousLowerSlope) /
                               (autoGain - autoPreviousGain),
                               Double.NaN)

                        ' The secant is used only when slope rises with gain. For example, gain
                        ' 1.0 with slope 14000 and gain 1.05 with slope 14700 give a response of
                        ' 14000 per unit. Then 1.05 + (15892 - 14700) / 14000 ≈ 1.135.
                        If Not Double.IsNaN(measuredGainResponse) AndAlso
                           measuredGainResponse > 0R Then
                            ' This is a Newton step on the line through the last two gain and
                            ' slope points.
                            newGain = autoGain +
                                      (targetSlope - measuredLowerSlope) /
                                      measuredGainResponse
                            Add2Log(String.Format(
                                "Measured slope/gain response {0:G6}; " &
                                "predicted required gain {1:G6}.",
                                measuredGainResponse, newGain))
                            AppendAutomaticTraceAction(String.Format(
                                "Measured slope/gain response {0:G9}; predicted gain {1:G9}.",
                                measuredGainResponse, newGain))
                        Else
                            ' This fallback assumes the slope is proportional to gain. A zero or
                            ' negative measured slope is floored to Double.Epsilon, and the
                            ' resulting huge estimate is limited by the five-times clamp.
                            newGain = autoGain * targetSlope /
                                      Math.Max(Double.Epsilon, measuredLowerSlope)
                            Add2Log(String.Format(
                                "Slope response was unusable; proportional gain " &
                                "estimate is {0:G6}.",
                                newGain))
                        End If

                        ' An occasional perturbed point must not jump the search far
                        ' beyond a useful range or out of the adjustable range.
                        newGain = Math.Max(autoGain * 0.2R,
                                  Math.Min(autoGain * 5R, newGain))
                        ' After the 0.2x..5x relative clamp, the gain is held inside the device's
                        ' adjustable limits.
                        newGain = Math.Max(autoGainMinimum,
                                  Math.Min(autoGainMaximum, newGain))

                        ' The count is checked before the gain is applied, so the run stops
                        ' without setting a gain beyond the limit.
                        autoGainCorrections += 1
                        If autoGainCorrections > AutoMaximumGainCorrections Then
                            Throw New InvalidOperationException(
                                $"Lower slope did not converge after {AutoMaximumGainCorrections} gain corrections.")
                        End If

                        ' The gain just measured becomes the previous secant point for the next
                        ' GainVerify result.
                        autoPreviousGain = autoGain
                        autoPreviousLowerSlope = measuredLowerSlope
                        Await SetAutomaticGainOnly(newGain)
                        AppendAutomaticTraceAction(String.Format(
                            "Gain correction {0}: set gain to {1:G9}.",
                            autoGainCorrections, newGain))
                        ' The offset is rechecked after every gain change, then GainVerify
                        ' measures the slope again.
                        If Not Await BeginAnotherAutomaticOffsetCheck(
                            AutomaticTuneStage.GainVerify) Then Exit Sub
                    End If

                ' Reached only from a passing gain stage while an attenuation trial is active.
                Case AutomaticTuneStage.WeakSensitivityCheck
                    ' After an attenuation trial has been retuned, the first three
                    ' steps must still rise by a meaningful share of full scale.
                    ' If they do not, the trial is undone.
                    Dim weakOneAdc = adcReadings(2)
                    ' The thresholds require step 2 to rise at least 0.5% and step 3 at least 1%
                    ' of full scale. At maximumAdc 32767 that is about 163.8 and 327.7 counts.
                    Dim weakTwoAdc = adcReadings(3)
                    Dim weakFirstRise = weakOneAdc - zeroPeakOrigin
                    Dim weakSecondRise = weakTwoAdc - weakOneAdc
                    Dim weakSensitivityVisible =
                        weakFirstRise >= maximumAdc * 0.005R AndAlso
                        weakSecondRise >= maximumAdc * 0.01R

                    Add2Log(String.Format(
                        "Automatic weak-signal check after attenuation: steps 1–3 = " &
                        "{0:0.0}, {1:0.0}, {2:0.0} ADC; rises {3:0.0}, {4:0.0}.",
                        zeroPeakOrigin, weakOneAdc, weakTwoAdc,
                        weakFirstRise, weakSecondRise))

                    ' A failed trial restores the attenuation, offset and gain saved when the
                    ' trial began, then ends the run.
                    If Not weakSensitivityVisible Then
                        autoAttenuation = autoTrialPreviousAttenuation
                        autoOffset = autoTrialPreviousOffset
                        autoGain = autoTrialPreviousGain
                        ' All three settings are written together so the receiver matches the
                        ' restored fields.
                        Await ApplySdrPlayControlSettingsAsync(
                            autoAttenuation, autoOffset, autoGain)
                        autoAttenuationTrialActive = False
                        ' The run ends here; the remaining compression is accepted.
                        autoCalibrationActive = False
                        AppendAutomaticTraceAction(String.Format(
                            "Attenuation trial rejected after retuning: step rises " &
                            "{0:G9}, {1:G9}; restored {2:G9} dB.",
                            weakFirstRise, weakSecondRise, autoAttenuation))
                        Add2Log("Attenuation trial rejected after offset and gain " &
                                "retuning because steps 1–3 did not retain measurable " &
                                "separation. Previous settings restored.")
                        calibratorWindow?.SetAutomaticCalibrationState(
                            False, "Attenuation trial harmed the low calibration " &
                                   "steps. Previous settings restored; remaining " &
                                   "compression accepted.")
                        ' The report uses the values measured before the trial, because the
                        ' current readings belong to the rejected settings.
                        ShowSequentialCalibrationReport(
                            autoTrialPreviousWeakAdc,
                            autoTrialPoint2,
                            autoTrialPoint12,
                            autoTrialSlopeRatio,
                            False,
                            "After complete offset and gain retuning, the " &
                            "attenuation experiment harmed low-level separation. " &
                            "It was undone.",
                            Nothing,
                            False)
                        Exit Sub
                    End If

                    ' The trial is accepted; the increased attenuation and the retuned offset and
                    ' gain remain applied.
                    autoAttenuationTrialActive = False
                    AppendAutomaticTraceAction(String.Format(
                        "Attenuation trial accepted after retuning: step rises " &
                        "{0:G9}, {1:G9}.",
                        weakFirstRise, weakSecondRise))

                    ' The accepted settings are checked for compression again. If it persists,
                    ' another attenuation step or a range fill may follow.
                    If Not Await StartAnotherAutomaticMeasurement(
                        AutomaticTuneStage.CompressionCheck,
                        {1, 8, 10, 12, 14}) Then Exit Sub

                ' Reads only step 1, step 8 and the upper steps; step 1 and the lower slope were
                ' already settled by the earlier stages.
                Case AutomaticTuneStage.CompressionCheck
                    ' A repeating calibrator does not need the entire low band
                    ' re-measured.
                    Dim octaveFiveAdc = adcReadings(8)
                    Dim stepTwelveAdc = adcReadings(12)
                    Dim logOne = Math.Log10(Math.Max(1R, noiseTemperatures(1)))
                    Dim logFive = Math.Log10(Math.Max(1R, noiseTemperatures(8)))
                    ' The reference is the same lower slope as the gain stage uses, in ADC counts
                    ' per decade from step 1 to step 8.
                    Dim lowerOctaves =
                        (octaveFiveAdc - zeroPeakOrigin) /
                        Math.Max(0.0000001R, logFive - logOne)

                    ' A compression knee is measured by successive slope ratios
                    ' across steps 8–10, 10–12, and 12–14.  Each ratio compares
                    ' that interval's slope with the lower slope.
                    Dim minimumSlopeRatio = Double.PositiveInfinity
                    ' Walks three intervals, each starting at the previous interval's end step.
                    Dim previousCompressionStep = 8
                    Dim kneeInterval = ""
                    For Each nextCompressionStep In {10, 12, 14}
                        ' A reading with noise temperature below 1 is floored at 1, as in the
                        ' lower span.
                        Dim spanOctaves =
                            Math.Log10(Math.Max(
                                1R, noiseTemperatures(nextCompressionStep))) -
                            Math.Log10(Math.Max(
                                1R, noiseTemperatures(previousCompressionStep)))
                        Dim intervalSlope =
                            (adcReadings(nextCompressionStep) -
                             adcReadings(previousCompressionStep)) /
                            Math.Max(0.0000001R, spanOctaves)
                        ' A lower slope that is not positive gives ratio 0, which counts as
                        ' maximum compression.
                        Dim slopeRatio =
                            If(lowerOctaves > 0R,
                               intervalSlope / lowerOctaves, 0R)
                        ' Only the flattest interval is kept. For example, ratios 0.98, 0.96 and
                        ' 0.90 select steps 12–14 with ratio 0.90.
                        If slopeRatio < minimumSlopeRatio Then
                            minimumSlopeRatio = slopeRatio
                            kneeInterval =
                                $"steps {previousCompressionStep}–{nextCompressionStep}"
                        End If
                        previousCompressionStep = nextCompressionStep
                    Next

                    ' For the 0.90 example the error is 0.10. Ratios above 1 (expansion) give 0.
                    Dim compressionError =
                        Math.Max(0R, 1R - minimumSlopeRatio)
                    Dim stepFourteenAdc = adcReadings(14)
                    Dim measuredHotSpan = stepFourteenAdc - zeroPeakOrigin
                    Dim desiredHotSpan =
                        topTargetAdc - originTargetAdc
                    ' The factor scales the step 1 to step 14 span to the desired span. For
                    ' example, at maximumAdc 32767 the desired span is about 31784; a measured
                    ' span of 26000 gives about 1.2225. Spans of 5% of full scale or less give
                    ' infinity.
                    Dim rangeFillFactor =
                        If(measuredHotSpan > maximumAdc * 0.05R,
                           desiredHotSpan / measuredHotSpan,
                           Double.PositiveInfinity)
                    Add2Log(String.Format(
                        "Automatic compression check: step 12 {0:0.0}; " &
                        "minimum slope ratio {1:0.000} in {2}.",
                        stepTwelveAdc, minimumSlopeRatio, kneeInterval))
                    ' Up to 5% compression is accepted and final calibration begins.
                    If compressionError <= 0.05R Then
                        BeginFinalAutomaticCalibration(
                            "Offset, lower slope, and compression checks passed.")
                        Exit Select
                    End If

                    ' Each failed compression check counts, whichever remedy follows.
                    autoCompressionRestarts += 1
                    ' Attenuation steps allowed equal the maximum compression dB divided by the
                    ' step, rounded up, with at least one. For example, 12 dB in 3 dB steps allows
                    ' 4.
                    Dim maximumCompressionAttenuationSteps =
                        Math.Max(1, CInt(Math.Ceiling(
                            AutoMaximumCompressionAttenuationDb /
                            autoAttenuationStep)))
                    ' Range fill is chosen when a 1.3x gain increase or less would fill the range,
                    ' or once attenuation restarts are used up.
                    If rangeFillFactor <= 1.3R OrElse
                       autoCompressionRestarts >
                       maximumCompressionAttenuationSteps Then
                        ' An infinite factor means the hot span was too small to measure, so range
                        ' fill cannot be computed.
                        If Double.IsInfinity(rangeFillFactor) OrElse
                           rangeFillFactor <= 0R Then
                            Throw New InvalidOperationException(
                                "The hot calibration point has too little " &
                                "separation for a reliable range-fill correction.")
                        End If

                        ' The first direct fill counts as correction 1, and the refining loop
                        ' stops at 3.
                        autoRangeFillCorrections = 1
                        ' Saved so that a range fill which harms weak-signal spacing can be
                        ' undone.
                        autoRangeFillPreviousGain = autoGain
                        autoRangeFillPreviousOffset = autoOffset
                        ' The whole fill factor is applied in one step, limited to the adjustable
                        ' gain range.
                        Dim directGain = Math.Max(autoGainMinimum,
                                 Math.Min(autoGainMaximum, autoGain * rangeFillFactor))
                        Add2Log(String.Format(
                            "Upper range is ready for direct filling: step 14 " &
                            "{0:0.0} ADC; gain {1:G6} to {2:G6} (factor " &
                            "{3:0.000}).",
                            stepFourteenAdc, autoGain, directGain,
                            rangeFillFactor))
                        AppendAutomaticTraceAction(String.Format(
                            "Range fill 1: step 14 {0:G9}; factor {1:G9}; " &
                            "gain {2:G9} to {3:G9}.",
                            stepFourteenAdc, rangeFillFactor,
                            autoGain, directGain))
                        ' The offset is rechecked after this gain change, then RangeFillVerify
                        ' measures the result.
                        Await SetAutomaticGainOnly(directGain)
                        If Not Await BeginAnotherAutomaticOffsetCheck(
                            AutomaticTuneStage.RangeFillVerify) Then Exit Sub
                        ' This return ends the callback; the next measurement continues the run.
                        Exit Sub

                    ElseIf autoAttenuation >= autoAttenuationMaximum Then
                        ' With no attenuation left to add, the run ends and the current settings
                        ' stay applied.
                        autoCalibrationActive = False
                        calibratorWindow?.SetAutomaticCalibrationState(
                            False,
                            "Maximum front-end attenuation reached; remaining " &
                            "compression accepted.")
                        ShowSequentialCalibrationReport(
                            zeroPeakOrigin,
                            octaveFiveAdc,
                            stepTwelveAdc,
                            minimumSlopeRatio,
                            False,
                            "Maximum front-end attenuation was reached; remaining " &
                            "upper compression was accepted.",
                            Nothing,
                            False)
                        Exit Sub
                    Else
                        ' Remember the last settings that passed the lower cal check.
                        autoTrialPreviousAttenuation = autoAttenuation
                        autoTrialPreviousOffset = autoOffset
                        autoTrialPreviousGain = autoGain
                        autoTrialPreviousWeakAdc = zeroPeakOrigin
                        autoTrialPoint2 = octaveFiveAdc
                        autoTrialPoint12 = stepTwelveAdc
                        autoTrialSlopeRatio = minimumSlopeRatio
                        autoAttenuationTrialActive = True
                        Dim attenuationIncrement = autoAttenuationStep
                        ' Attenuation rises one step, never past the maximum.
                        autoAttenuation =
                            Math.Min(autoAttenuationMaximum,
                                     autoAttenuation + attenuationIncrement)
                        Await SetAutomaticAttenuationOnly(autoAttenuation)
                        ' The slope-fitting state is reset, so the new attenuation is fitted from
                        ' a fresh 5% probe with a full correction budget.
                        autoPreviousGain = Double.NaN
                        autoPreviousLowerSlope = Double.NaN
                        ' Only the gain counter restarts; autoCompressionRestarts keeps its count
                        ' across trials.
                        autoGainCorrections = 0
                        Add2Log(String.Format(
                            "Compression detected; front-end attenuation " &
                            "increased {0} dB to {1:0.###} dB. Restarting at " &
                            "point 1.",
                            attenuationIncrement, autoAttenuation))
                        AppendAutomaticTraceAction(String.Format(
                            "Compression restart {0}: added {1} dB; " &
                            "attenuation is {2:G9} dB.",
                            autoCompressionRestarts, attenuationIncrement,
                            autoAttenuation))
                        ' The restart goes through the offset check and then GainBaseline, because
                        ' the attenuation change moves step 1.
                        If Not Await BeginAnotherAutomaticOffsetCheck(
                            AutomaticTuneStage.GainBaseline) Then Exit Sub
                    End If

                ' Reached after each range-fill gain change and its offset recheck.
                Case AutomaticTuneStage.RangeFillVerify
                    ' Range fill drives step 14 toward the top target.  Accept it
                    ' only when step 14 lands within tolerance of that target and
                    ' the weak-signal spacing has not regressed.
                    Dim weakOneAdc = adcReadings(2)
                    Dim weakTwoAdc = adcReadings(3)
                    Dim hotPointAdc = adcReadings(14)
                    Dim weakFirstRise = weakOneAdc - zeroPeakOrigin
                    Dim weakSecondRise = weakTwoAdc - weakOneAdc
                    Dim weakSignalHeadroomVisible =
                        weakFirstRise >= maximumAdc * 0.005R AndAlso
                        weakSecondRise >= maximumAdc * 0.01R
                    ' The error is signed: positive when step 14 is below its target. For example,
                    ' 31500 against 32111.7 gives about +1.87%.
                    Dim hotHeadroomError =
                        (topTargetAdc - hotPointAdc) / maximumAdc

                    Add2Log(String.Format(
                        "Range-fill verification: steps 1–3 {0:0.0}, {1:0.0}, " &
                        "{2:0.0}; step 14 {3:0.0} ADC; hot-point error {4:P2}.",
                        zeroPeakOrigin, weakOneAdc, weakTwoAdc, hotPointAdc,
                        hotHeadroomError))

                    ' Acceptance needs both weak-signal spacing and step 14 within 2% of full
                    ' scale from its target, on either side.
                    If weakSignalHeadroomVisible AndAlso
                       Math.Abs(hotHeadroomError) <= 0.02R Then
                        ' Cleared in case the range fill followed an accepted attenuation trial.
                        autoAttenuationTrialActive = False
                        AppendAutomaticTraceAction(String.Format(
                            "Range fill accepted: step 14 {0:G9}; gain {1:G9}; " &
                            "weak rises {2:G9}, {3:G9}.",
                            hotPointAdc, autoGain,
                            weakFirstRise, weakSecondRise))
                        BeginFinalAutomaticCalibration(String.Format(
                            "Range fill placed step 14 at {0:0.0} ADC " &
                            "({1:P1} of full scale), and weak-signal separation passed.",
                            hotPointAdc, hotPointAdc / maximumAdc))
                        Exit Select
                    ElseIf Not weakSignalHeadroomVisible Then
                        ' The gain and offset saved when range fill started are restored, and the
                        ' run ends without a report dialog.
                        autoGain = autoRangeFillPreviousGain
                        autoOffset = autoRangeFillPreviousOffset
                        Await ApplySdrPlayControlSettingsAsync(
                            autoAttenuation, autoOffset, autoGain)
                        autoCalibrationActive = False
                        autoAttenuationTrialActive = False
                        AppendAutomaticTraceAction(String.Format(
                            "Range fill rejected: weak rises {0:G9}, {1:G9}; " &
                            "restored offset {2:G9}, gain {3:G9}.",
                            weakFirstRise, weakSecondRise,
                            autoOffset, autoGain))
                        calibratorWindow?.SetAutomaticCalibrationState(
                            False,
                            "Range fill reduced weak-signal separation; the " &
                            "previous safe gain was restored.")
                        Add2Log("Range-fill gain was rejected because " &
                                "weak-signal separation was reduced; previous " &
                                "safe gain restored.")
                        Exit Select
                    ElseIf autoRangeFillCorrections >= 3 Then
                        autoCalibrationActive = False
                        autoAttenuationTrialActive = False
                        AppendAutomaticTraceAction(String.Format(
                            "Range fill stopped after {0} corrections with " &
                            "step 14 {1:G9}.",
                            autoRangeFillCorrections, hotPointAdc))
                        calibratorWindow?.SetAutomaticCalibrationState(
                            False,
                            "Range fill reached its three-correction safety " &
                            "limit; current settings remain active.")
                        ' The slope ratio is passed as 0 because no compression ratio is computed
                        ' in this stage.
                        ShowSequentialCalibrationReport(
                            zeroPeakOrigin,
                            adcReadings(8),
                            adcReadings(12),
                            0R,
                            False,
                            String.Format(
                                "Range fill stopped with step 14 at " &
                                "{0:0.0} ADC ({1:P1} of full scale).",
                                hotPointAdc, hotPointAdc / maximumAdc),
                            Nothing,
                            False)
                        Exit Select
                    End If

                    ' This is only reached when spacing passed but step 14 missed its target by
                    ' more than 2%.
                    Dim hotRise = hotPointAdc - zeroPeakOrigin
                    If hotRise <= maximumAdc * 0.05R Then
                        Throw New InvalidOperationException(
                            "Range-fill verification produced too little " &
                            "usable ADC span.")
                    End If
                    ' The same span ratio as the direct fill. For example, a rise of 30000 gives
                    ' 31784 / 30000 ≈ 1.0595.
                    Dim scaleCorrection =
                        (topTargetAdc - originTargetAdc) / hotRise
                    ' Refinements are limited to between 0.8x and 1.25x per step, so one perturbed
                    ' reading cannot swing the gain far.
                    scaleCorrection = Math.Max(0.8R,
                                      Math.Min(1.25R, scaleCorrection))
                    ' This count is checked at the next verification, allowing at most two
                    ' refinements after the direct fill.
                    autoRangeFillCorrections += 1
                    Dim adjustedGain = Math.Max(autoGainMinimum,
                             Math.Min(autoGainMaximum,
                                      autoGain * scaleCorrection))
                    AppendAutomaticTraceAction(String.Format(
                        "Range fill {0}: step 14 {1:G9}; factor {2:G9}; " &
                        "gain {3:G9} to {4:G9}.",
                        autoRangeFillCorrections, hotPointAdc,
                        scaleCorrection, autoGain, adjustedGain))
                    Add2Log(String.Format(
                        "Refining range fill: step 14 is {0:0.0} ADC; gain " &
                        "{1:G6} to {2:G6}.",
                        hotPointAdc, autoGain, adjustedGain))
                    ' The offset is rechecked after this gain change before the next verification.
                    Await SetAutomaticGainOnly(adjustedGain)
                    If Not Await BeginAnotherAutomaticOffsetCheck(
                           AutomaticTuneStage.RangeFillVerify) Then Exit Sub

                ' Both flags are cleared first, so any late callback is ignored while the report
                ' dialog is open.
                Case AutomaticTuneStage.FinalCalibration
                    autoCalibrationActive = False
                    autoAttenuationTrialActive = False
                    ' The duration runs from the start time recorded elsewhere to the end of the
                    ' final calibration.
                    Dim automaticCalibrationDuration =
                        DateTime.UtcNow - autoCalibrationStartedUtc
                    Dim point8Value = adcReadings(8)
                    Dim point12Value = adcReadings(12)
                    ' Ratio of the step 8 to 12 rise to the step 1 to 8 rise, or 0 when step 8 is
                    ' not above step 1. For example, readings 330, 16200 and 24000 give 7800 /
                    ' 15870 ≈ 0.491.
                    Dim sequentialSlopeRatio =
                        If(point8Value > zeroPeakOrigin,
                           (point12Value - point8Value) /
                           (point8Value - zeroPeakOrigin),
                           0R)
                    AppendAutomaticTraceAction(String.Format(
                        "Final full calibration completed in {0:G9} seconds.",
                        automaticCalibrationDuration.TotalSeconds))
                    Add2Log(String.Format(
                        "Automatic {0} tuning and final full calibration completed in {1}.",
                        autoBridgeName,
                        FormatElapsedTime(automaticCalibrationDuration)))
                    calibratorWindow?.SetAutomaticCalibrationState(
                        False,
                        String.Format(
                            "Automatic tuning and final calibration complete in {0}. " &
                            "Remember to save the {1} configuration.",
                            FormatElapsedTime(automaticCalibrationDuration),
                            autoBridgeName))

                    ' Saving happens only if the user answers Yes in the report.
                    If ShowSequentialCalibrationReport(
                        zeroPeakOrigin,
                        point8Value,
                        point12Value,
                        sequentialSlopeRatio,
                        False,
                        autoFinalCalibrationConclusion,
                        automaticCalibrationDuration,
                        True) = DialogResult.Yes Then
                        Try
                            ' The save is a control command with 3000 as its second argument. It
                            ' is awaited inside its own Try, so a failure here does not reach the
                            ' outer handler.
                            Await rssClient.SendControlCommandAsync("SAVE", 3000)
                            Add2Log(String.Format(
                                "{0} configuration saved after automatic calibration.",
                                autoBridgeName))
                            calibratorWindow?.SetAutomaticCalibrationState(
                                False,
                                String.Format(
                                    "Automatic tuning and final calibration complete in {0}. " &
                                    "{1} configuration saved.",
                                    FormatElapsedTime(automaticCalibrationDuration),
                                    autoBridgeName))
                            AppendAutomaticTraceAction(String.Format(
                                "User accepted the save offer; {0} configuration saved.",
                                autoBridgeName))
                        Catch ex As Exception
                            ' A save failure is logged and shown, but the calibration is still
                            ' treated as complete.
                            Add2Log(String.Format(
                                "Unable to save the {0} configuration: ",
                                autoBridgeName) &
                                ex.Message)
                            MessageBox.Show(Me,
                                String.Format(
                                    "The calibration succeeded, but {0} could not " &
                                    "save its configuration:",
                                    autoBridgeName) &
                                Environment.NewLine & Environment.NewLine & ex.Message,
                                String.Format(
                                    "Save {0} Configuration",
                                    autoBridgeName),
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End Try
                    Else
                        ' Declining only logs the choice; the tuned settings stay applied without
                        ' being saved.
                        Add2Log(String.Format(
                            "{0} configuration was not saved after automatic calibration.",
                            autoBridgeName))
                        AppendAutomaticTraceAction(String.Format(
                            "User declined the offer to save the {0} configuration.",
                            autoBridgeName))
                    End If
            End Select

        Catch ex As Exception
            ' Every throw above and every failed awaited call ends here. No settings are rolled
            ' back, so the receiver keeps whatever was last applied.
            AppendAutomaticTraceAction("Automatic calibration stopped: " & ex.Message)
            ' Clearing the flag makes later measurement callbacks exit at the start of this
            ' method.
            autoCalibrationActive = False
            calibratorWindow?.SetAutomaticCalibrationState(
                False, "Automatic calibration stopped: " & ex.Message)
            Add2Log(String.Format(
                "Automatic {0} calibration stopped: ",
                autoBridgeName) &
                ex.Message)
            ' The dialog is modal to this form and tells the user the current settings are left in
            ' place.
            MessageBox.Show(Me,
                ex.Message & Environment.NewLine & Environment.NewLine &
                "The current receiver settings remain active for inspection.",
                "Automatic Calibration Stopped",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

End Class
