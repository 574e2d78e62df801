' Lets the user annotate a spectrogram and drag two vertical cursors over it: one for the
' normalization reference sweep and one for the scope playback position. An annotation starts from
' a menu action that sets annotationMode. The display's mouse handlers then step through that
' mode, and AddPointAnnotation or AddRangeAnnotation appends the result to annotations and
' rewrites the whole list to the companion CSV. Positions are stored as times and Hz and converted
' back to sweeps and MHz on every paint. Both cursors share one drag pattern: claim mouse capture,
' turn off zoom selection, clamp to the sweep range, and restart a Stop/Start debounce timer so
' expensive work runs once after the changes stop.
Imports System.IO.Ports

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Does nothing without a file or during live recording. The label is 1-based while the sweep
    ''' index is 0-based. Invalidate moves the painted cursor at once, and restarting
    ''' normalizeRebuildTimer folds a burst of changes into one rebuild.
    ''' </summary>
    Private Sub NormalizationReferenceChanged(sender As Object, e As EventArgs)
        If currentFile Is Nothing OrElse liveRecorder IsNot Nothing Then Return
        normalizeSweepLabel.Text = $"Reference sweep {SelectedNormalizationSweep(currentFile) + 1:N0}"
        display.Invalidate()
        If normalizationEnabled Then
            normalizeRebuildTimer.Stop()
            normalizeRebuildTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Receiver index 1 picks normalization2; any other index, including -1 for no selection, falls
    ''' back to normalization1. Nothing is returned when normalization is off.
    ''' </summary>
    Private Function ActiveNormalization() As Single()
        If Not normalizationEnabled Then Return Nothing
        Return If(receiverChoice.SelectedIndex = 1, normalization2, normalization1)
    End Function

    ''' <summary>
    ''' Uses the cached render data through the debounced redraw when there is any. Otherwise it
    ''' re-renders the live navigation page, but only when a file is open and an end sweep has been
    ''' set.
    ''' </summary>
    Private Sub RedrawForNormalization()
        If currentRenderData IsNot Nothing Then
            ScheduleRedraw()
        ElseIf currentFile IsNot Nothing AndAlso liveNavigationEndSweep > 0 Then
            RenderLiveNavigationPage(liveNavigationEndSweep, -1L)
        End If
    End Sub

    ''' <summary>
    ''' The updatingControls flag brackets only the two writes that copy this receiver's stored gain
    ''' and offset into the controls, so it is cleared before the banner update and the redraw.
    ''' </summary>
    Private Sub ReceiverChanged(sender As Object, e As EventArgs)
        If receiverChoice.SelectedIndex < 0 Then Return
        updatingControls = True
        gainControl.Value = gains(receiverChoice.SelectedIndex)
        offsetControl.Value = offsets(receiverChoice.SelectedIndex)
        updatingControls = False
        UpdateDisplayedBanner()
        ScheduleRedraw()
    End Sub

    ''' <summary>
    ''' Stop followed by Start restarts the interval, so rapid calls collapse into a single
    ''' RedrawTimerTick.
    ''' </summary>
    Private Sub ScheduleRedraw()
        If currentRenderData Is Nothing Then Return
        redrawTimer.Stop()
        redrawTimer.Start()
    End Sub

    ''' <summary>
    ''' Stopping first makes the timer one-shot.
    ''' </summary>
    Private Sub RedrawTimerTick(sender As Object, e As EventArgs)
        redrawTimer.Stop()
        If currentRenderData Is Nothing OrElse currentFile Is Nothing Then Return
        ' Receiver numbers are 1-based, so an index of -1 (no selection) maps to receiver 1 and
        ' index 1 to receiver 2. The gains and offsets arrays are read at receiver - 1.
        Dim receiver = Math.Max(1, receiverChoice.SelectedIndex + 1)
        Dim canvas = SpsFileReader.Render(currentRenderData, receiver, CDbl(gains(receiver - 1)), CDbl(offsets(receiver - 1)), currentFile.AdcResolution, ActiveCorrection(), ActiveNormalization())
        display.SetCanvas(canvas, True)
        canvas.Dispose()
        coordinates.Text = $"Redrawn: receiver {receiver}, gain {gains(receiver - 1):0.00}, offset {offsets(receiver - 1):0}."
    End Sub

    ''' <summary>
    ''' Follows appOptions.UseCorrection rather than the normalization flag; it picks receivers the
    ''' same way ActiveNormalization does.
    ''' </summary>
    Private Function ActiveCorrection() As Single()
        If Not appOptions.UseCorrection Then Return Nothing
        Return If(receiverChoice.SelectedIndex = 1, correction2, correction1)
    End Function

    ''' <summary>
    ''' The list is cleared and the path set before loading. If the load fails, the list stays empty
    ''' but later saves still go to the companion path.
    ''' </summary>
    Private Sub LoadCompanionAnnotations(spsPath As String)
        annotations.Clear()
        annotationFilePath = AnnotationCsv.CompanionPath(spsPath)
        Try
            annotations.AddRange(AnnotationCsv.Load(annotationFilePath))
            display.Invalidate()
            If annotations.Count > 0 Then Add2Log($"Loaded {annotations.Count:N0} annotation(s): {annotationFilePath}")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Annotation Load Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the full list on every change, so the file always mirrors annotations. It returns
    ''' silently when no path has been set.
    ''' </summary>
    Private Sub SaveAnnotations()
        If String.IsNullOrWhiteSpace(annotationFilePath) Then Return
        Try
            AnnotationCsv.Save(annotationFilePath, annotations)
            Add2Log($"Saved {annotations.Count:N0} annotation(s): {annotationFilePath}")
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, "Annotation Save Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the picker leaves annotationMode unchanged. For a region, the first click plants
    ''' the text and a second drag draws the rectangle. Zoom selection is turned off so left-drags
    ''' reach the annotation handlers and not the zoom box.
    ''' </summary>
    Private Sub BeginAnnotation(region As Boolean)
        If Not EnsureAnnotationFile() Then Return
        Using picker As New AnnotationPickerForm()
            If picker.ShowDialog(Me) <> DialogResult.OK Then Return
            pendingAnnotationText = picker.SelectedAnnotation
        End Using
        annotationMode = If(region, AnnotationInteraction.PlaceRegionText, AnnotationInteraction.PlaceText)
        display.ZoomSelectionEnabled = False
        display.Cursor = Cursors.Cross
        coordinates.Text = "Move the annotation to its position and left-click to plant it. Escape cancels."
        display.Focus()
    End Sub

    ''' <summary>
    ''' Adds the annotation at once without entering a mode. It needs an applied calibration, a
    ''' valid context sweep, a value returned by TryGetSavedCursorValue, and a temperature above
    ''' zero.
    ''' </summary>
    Private Sub BeginTemperatureAnnotation(sender As Object, e As EventArgs)
        If Not EnsureAnnotationFile() Then Return
        If activeCalibration Is Nothing Then
            MessageBox.Show(Me, "No calibration file is applied to this observation.", "Annotate Temperature", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim channel As Integer
        Dim rawValue, temperature As Double
        If chartContextSweep < 0 OrElse Not TryGetSavedCursorValue(currentFile, currentRenderData, chartContextPoint.X, chartContextPoint.Y, channel, rawValue, temperature) OrElse temperature <= 0.0# Then
            MessageBox.Show(Me, "The selected pixel does not have an available calibrated value.", "Annotate Temperature", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The "T = " prefix is what IsTemperatureAnnotation matches later to paint this annotation
        ' with a crosshair.
        Dim value = "T = " & FormatTemperatureValue(temperature)
        AddPointAnnotation(chartContextPoint, value)
        coordinates.Text = $"Temperature annotation saved: {value}; raw {rawValue:0.0}."
    End Sub

    ''' <summary>
    ''' No text is picked for a slope. Resetting annotationDragStart to an empty point makes
    ''' mouse-up ignore input until a mouse-down sets a start.
    ''' </summary>
    Private Sub BeginSlope(sender As Object, e As EventArgs)
        If Not EnsureAnnotationFile() Then Return
        annotationMode = AnnotationInteraction.DrawSlope
        display.ZoomSelectionEnabled = False
        display.Cursor = Cursors.Cross
        annotationDragStart = Nothing
        coordinates.Text = "Drag a line between two points to measure and annotate its slope."
    End Sub

    ''' <summary>
    ''' Every annotation path converts sweeps to times through currentFile's header, so a file must
    ''' be present first.
    ''' </summary>
    Private Function EnsureAnnotationFile() As Boolean
        If currentFile IsNot Nothing Then Return True
        MessageBox.Show(Me, "Open an SPS file or pause the live display before adding annotations.", "Annotations", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    Private Sub DisplayAnnotationMouseMove(sender As Object, e As MouseEventArgs)
        If annotationMode = AnnotationInteraction.None Then Return
        ' Logical X is a sweep position and logical Y is a frequency in MHz; the code scales Y by
        ' 1,000,000 to store Hz.
        annotationDragCurrent = display.PointToLogical(e.Location)
        If annotationMode = AnnotationInteraction.PlaceText OrElse annotationMode = AnnotationInteraction.PlaceRegionText Then annotationTextPoint = annotationDragCurrent
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' Acts as the annotation state machine. PlaceText finishes on one click, PlaceRegionText
    ''' advances to DrawRegion, and the two drawing modes record the drag start.
    ''' </summary>
    Private Sub DisplayAnnotationMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse annotationMode = AnnotationInteraction.None Then Return
        Dim location = display.PointToLogical(e.Location)
        If annotationMode = AnnotationInteraction.PlaceText Then
            AddPointAnnotation(location, pendingAnnotationText)
            FinishAnnotationInteraction()
        ElseIf annotationMode = AnnotationInteraction.PlaceRegionText Then
            annotationTextPoint = location
            annotationMode = AnnotationInteraction.DrawRegion
            annotationDragStart = Nothing
            coordinates.Text = "Now drag a rectangle around the region to highlight."
        ElseIf annotationMode = AnnotationInteraction.DrawRegion OrElse annotationMode = AnnotationInteraction.DrawSlope Then
            annotationDragStart = location
            annotationDragCurrent = location
        End If
    End Sub

    Private Sub DisplayAnnotationMouseUp(sender As Object, e As MouseEventArgs)
        ' An empty annotationDragStart means no mouse-down has happened in the current drawing
        ' mode, so releasing the button is ignored.
        If e.Button <> MouseButtons.Left OrElse Not (annotationMode = AnnotationInteraction.DrawRegion OrElse annotationMode = AnnotationInteraction.DrawSlope) OrElse annotationDragStart.IsEmpty Then Return
        annotationDragCurrent = display.PointToLogical(e.Location)
        ' A drag must span at least one sweep and a nonzero frequency change. If it doesn't, the
        ' method returns without finishing, the mode stays active, and the user can drag again. A
        ' perfectly horizontal slope line is rejected by the same test.
        If Math.Abs(annotationDragCurrent.X - annotationDragStart.X) < 1.0F OrElse Math.Abs(annotationDragCurrent.Y - annotationDragStart.Y) < 0.000001F Then Return

        If annotationMode = AnnotationInteraction.DrawRegion Then
            ' Regions store the same -99999 slope value that point annotations use.
            AddRangeAnnotation(pendingAnnotationText, annotationDragStart, annotationDragCurrent, -99999.0)
        Else
            Dim firstTime = TimeFromSweep(annotationDragStart.X)
            Dim seconds = (TimeFromSweep(annotationDragCurrent.X) - firstTime).TotalSeconds
            If Math.Abs(seconds) > 0.000001 Then
                ' Y is in MHz, so multiplying by 1000 gives kHz. Example: a drag from 10.0 to 10.5
                ' MHz spanning 50 s gives 0.5 * 1000 / 50 = 10.0 kHz/sec. If the header's duration
                ' is zero, the time difference is zero, no slope is added, and the interaction
                ' still ends.
                Dim slope = (annotationDragCurrent.Y - annotationDragStart.Y) * 1000.0 / seconds
                AddRangeAnnotation("Slope", annotationDragStart, annotationDragCurrent, slope)
                coordinates.Text = $"Slope: {slope:0.0} kHz/sec"
            End If
        End If
        FinishAnnotationInteraction()
    End Sub

    ''' <summary>
    ''' With no StopTime set, the paint handler draws this annotation as a point label at its start.
    ''' ChartNumber is always 0 here.
    ''' </summary>
    Private Sub AddPointAnnotation(point As PointF, text As String)
        annotations.Add(New SpectrogramAnnotation With {
            .Text = text,
            .StartTime = TimeFromSweep(point.X),
            .StartFrequencyHz = point.Y * 1000000.0,
            .Slope = -99999.0,
            .ChartNumber = 0
        })
        SaveAnnotations()
        display.Invalidate()
    End Sub

    Private Sub AddRangeAnnotation(text As String, first As PointF, second As PointF, slope As Double)
        annotations.Add(New SpectrogramAnnotation With {
            .Text = text,
            .StartTime = TimeFromSweep(first.X),
            .StartFrequencyHz = first.Y * 1000000.0,
            .StopTime = TimeFromSweep(second.X),
            .StopFrequencyHz = second.Y * 1000000.0,
            .Slope = slope,
            .ChartNumber = 0
        })
        SaveAnnotations()
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' Interpolates linearly between the header's start and finish times, clamping the fraction to
    ''' 0–1. Dividing by at least 1 avoids division by zero when there are no sweeps. Example: with
    ''' 1000 sweeps over one hour, sweep 250 gives 0.25, which is 15 minutes after the start. A
    ''' sweep of 1200 clamps to the finish time.
    ''' </summary>
    Private Function TimeFromSweep(sweep As Single) As Date
        Dim fraction = Math.Max(0.0, Math.Min(1.0, sweep / Math.Max(1.0, CDbl(currentFile.SweepCount))))
        Dim duration = currentFile.Header.FinishTime - currentFile.Header.StartTime
        Return currentFile.Header.StartTime + TimeSpan.FromTicks(CLng(duration.Ticks * fraction))
    End Function

    ''' <summary>
    ''' Inverse of TimeFromSweep but unclamped, so a time outside the file maps outside
    ''' 0..SweepCount. Example: 15 minutes into a one-hour, 1000-sweep file gives sweep 250. A zero
    ''' or negative duration returns 0.
    ''' </summary>
    Private Function SweepFromTime(value As Date) As Single
        Dim duration = currentFile.Header.FinishTime - currentFile.Header.StartTime
        If duration.Ticks <= 0 Then Return 0.0F
        Return CSng((value - currentFile.Header.StartTime).Ticks / duration.Ticks * currentFile.SweepCount)
    End Function

    ''' <summary>
    ''' Clears the pending text and drag start so no stale preview is painted, and hands left-drags
    ''' back to zoom selection.
    ''' </summary>
    Private Sub FinishAnnotationInteraction()
        annotationMode = AnnotationInteraction.None
        pendingAnnotationText = ""
        annotationDragStart = Nothing
        display.ZoomSelectionEnabled = True
        display.Cursor = Cursors.Default
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' Only reports a cancellation when an annotation was actually in progress.
    ''' </summary>
    Private Sub CancelAnnotationInteraction()
        If annotationMode = AnnotationInteraction.None Then Return
        FinishAnnotationInteraction()
        coordinates.Text = "Annotation canceled."
    End Sub

    ''' <summary>
    ''' Pens, brushes and the font are created and disposed on each paint. The dashed pen is shared
    ''' by lines, rectangles and crosshairs. Saved annotations are drawn only when ShowAnnotations
    ''' is on, but the in-progress preview below is drawn either way.
    ''' </summary>
    Private Sub DisplayAnnotationPaint(sender As Object, e As PaintEventArgs)
        If currentFile Is Nothing Then Return
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Dim annotationColor = Color.FromArgb(appOptions.AnnotationColorArgb)
        Using annotationFont = CreateAnnotationFont()
            Using pen As New Pen(annotationColor, 1.5F)
                Using brush As New SolidBrush(annotationColor)
                    Using shadow As New SolidBrush(Color.FromArgb(190, Color.Black))
                        pen.DashStyle = Drawing2D.DashStyle.Dash
                        If appOptions.ShowAnnotations Then
                            For Each annotation In annotations
                                Dim start = display.LogicalToClientPoint(SweepFromTime(annotation.StartTime), CSng(annotation.StartFrequencyHz / 1000000.0))
                                ' A stop time means a range: a slope line if IsSlope is set,
                                ' otherwise a rectangle. Without a stop time it is a point label.
                                If annotation.StopTime.HasValue Then
                                    Dim end_ = display.LogicalToClientPoint(SweepFromTime(annotation.StopTime.Value), CSng(annotation.StopFrequencyHz / 1000000.0))
                                    If annotation.IsSlope Then
                                        e.Graphics.DrawLine(pen, start, end_)
                                        ' The label comes from the stored Slope number, not from
                                        ' the annotation's Text.
                                        DrawAnnotationText(e.Graphics, $"{annotation.Slope:0.0} kHz/sec", start, annotationFont, brush, shadow)
                                    Else
                                        ' Taking the minimum and absolute difference builds a
                                        ' valid rectangle whatever direction the drag went.
                                        e.Graphics.DrawRectangle(pen, Math.Min(start.X, end_.X), Math.Min(start.Y, end_.Y), Math.Abs(end_.X - start.X), Math.Abs(end_.Y - start.Y))
                                        DrawAnnotationText(e.Graphics, annotation.Text, start, annotationFont, brush, shadow)
                                    End If
                                Else
                                    If IsTemperatureAnnotation(annotation.Text) Then
                                        DrawTemperatureAnnotation(e.Graphics, annotation.Text, start, annotationFont, brush, shadow, pen)
                                    Else
                                        DrawAnnotationText(e.Graphics, annotation.Text, start, annotationFont, brush, shadow)
                                    End If
                                End If
                            Next
                        End If
                        If annotationMode = AnnotationInteraction.PlaceText OrElse annotationMode = AnnotationInteraction.PlaceRegionText Then
                            DrawAnnotationText(e.Graphics, pendingAnnotationText, display.LogicalToClientPoint(annotationTextPoint.X, annotationTextPoint.Y), annotationFont, brush, shadow)
                        ElseIf (annotationMode = AnnotationInteraction.DrawRegion OrElse annotationMode = AnnotationInteraction.DrawSlope) AndAlso Not annotationDragStart.IsEmpty Then
                            Dim start = display.LogicalToClientPoint(annotationDragStart.X, annotationDragStart.Y)
                            Dim end_ = display.LogicalToClientPoint(annotationDragCurrent.X, annotationDragCurrent.Y)
                            If annotationMode = AnnotationInteraction.DrawSlope Then
                                e.Graphics.DrawLine(pen, start, end_)
                            Else
                                e.Graphics.DrawRectangle(pen, Math.Min(start.X, end_.X), Math.Min(start.Y, end_.Y), Math.Abs(end_.X - start.X), Math.Abs(end_.Y - start.Y))
                            End If
                        End If
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Ignores leading whitespace and case, and only needs "T =" at the start, with or without a
    ''' following space.
    ''' </summary>
    Private Shared Function IsTemperatureAnnotation(text As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(text) AndAlso text.TrimStart.StartsWith("T =", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Draws a 12-pixel crosshair and centres the text horizontally under it, clamped to the client
    ''' width. Example: with a client height of 400, a centre y of 390 and text 14 high, y = 398
    ''' would overflow, so the text moves above to 390 - 6 - 14 - 2 = 368.
    ''' </summary>
    Private Sub DrawTemperatureAnnotation(graphics As Drawing.Graphics, text As String, center As PointF, font As Font, brush As Brush, shadow As Brush, pen As Pen)
        graphics.DrawLine(pen, center.X - 6.0F, center.Y, center.X + 6.0F, center.Y)
        graphics.DrawLine(pen, center.X, center.Y - 6.0F, center.X, center.Y + 6.0F)
        Dim size = graphics.MeasureString(text, font)
        ' When the text is wider than the client, the inner Min goes negative and the outer Max
        ' pins the text to x = 0.
        Dim x = Math.Max(0.0F, Math.Min(display.ClientSize.Width - size.Width, center.X - size.Width / 2.0F))
        Dim y = center.Y + 6.0F + 2.0F
        If y + size.Height > display.ClientSize.Height Then y = center.Y - 6.0F - size.Height - 2.0F
        graphics.DrawString(text, font, shadow, x + 1.0F, y + 1.0F)
        graphics.DrawString(text, font, brush, x, y)
    End Sub

    ''' <summary>
    ''' A negative scopePlaybackCursorSweep means no playback position is set. Only X matters, so
    ''' the visible top frequency is used for Y, and a cursor scrolled off screen is skipped.
    ''' </summary>
    Private Sub DisplayScopePlaybackCursorPaint(sender As Object, e As PaintEventArgs)
        If scopePlaybackCursorSweep < 0 OrElse currentFile Is Nothing OrElse liveRecorder IsNot Nothing Then Return
        Dim logicalView = display.CurrentLogicalView()
        Dim top = Math.Min(logicalView.Top, logicalView.Bottom)
        Dim clientPoint = display.LogicalToClientPoint(scopePlaybackCursorSweep, top)
        Dim clientX = CInt(clientPoint.X)
        If clientX < 0 OrElse clientX >= display.ClientSize.Width Then Return

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        Using glowBrush As New SolidBrush(Color.FromArgb(42, 255, 238, 70))
            Using glowPen As New Pen(Color.FromArgb(105, 255, 245, 105), 5.0F)
                Using linePen As New Pen(Color.FromArgb(245, 255, 245, 120), 1.5F)
                    Using pointerBrush As New SolidBrush(Color.FromArgb(245, 255, 235, 70))
                        ' Layers a translucent 7-pixel band, a wide glow line and a thin core
                        ' line, then triangles at the top and bottom edges.
                        e.Graphics.FillRectangle(glowBrush, clientX - 3, 0, 7, display.ClientSize.Height)
                        e.Graphics.DrawLine(glowPen, clientX, 0, clientX, display.ClientSize.Height)
                        e.Graphics.DrawLine(linePen, clientX, 0, clientX, display.ClientSize.Height)
                        Dim topPointer As Point() = {New Point(clientX - 8, 0), New Point(clientX + 8, 0), New Point(clientX, 11)}
                        Dim bottom = Math.Max(0, display.ClientSize.Height - 1)
                        Dim bottomPointer As Point() = {New Point(clientX - 8, bottom), New Point(clientX + 8, bottom), New Point(clientX, bottom - 11)}
                        e.Graphics.FillPolygon(pointerBrush, topPointer)
                        e.Graphics.FillPolygon(pointerBrush, bottomPointer)
                    End Using
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Drawn only while the normalize controls are shown, normalization is on, and a non-live file
    ''' with sweeps is open.
    ''' </summary>
    Private Sub DisplayNormalizationCursorPaint(sender As Object, e As PaintEventArgs)
        If Not appOptions.ShowNormalizeControls OrElse Not normalizationEnabled OrElse currentFile Is Nothing OrElse liveRecorder IsNot Nothing OrElse currentFile.SweepCount <= 0 Then Return
        Dim rectangle = NormalizationCursorClientRectangle()
        If rectangle.Width <= 0 Then Return
        display.DrawInvertedClientRectangle(e.Graphics, rectangle)
        Using linePen As New Pen(Color.FromArgb(225, Color.White), 1.0F)
            Using shadowPen As New Pen(Color.FromArgb(190, Color.Black), 1.0F)
                Using pointerBrush As New SolidBrush(Color.FromArgb(230, Color.White))
                    linePen.DashStyle = Drawing2D.DashStyle.Dash
                    e.Graphics.DrawLine(shadowPen, rectangle.Left + 1, 0, rectangle.Left + 1, display.ClientSize.Height)
                    e.Graphics.DrawLine(shadowPen, rectangle.Right + 1, 0, rectangle.Right + 1, display.ClientSize.Height)
                    e.Graphics.DrawLine(linePen, rectangle.Left, 0, rectangle.Left, display.ClientSize.Height)
                    e.Graphics.DrawLine(linePen, rectangle.Right, 0, rectangle.Right, display.ClientSize.Height)
                    ' The pointer triangles mark the middle of the window, which is where the
                    ' reference sweep sits unless the window is clamped at an edge.
                    Dim x = rectangle.Left + rectangle.Width \ 2
                    Dim topPointer As Point() = {New Point(x - 8, 0), New Point(x + 8, 0), New Point(x, 10)}
                    Dim bottom = Math.Max(0, display.ClientSize.Height - 1)
                    Dim bottomPointer As Point() = {New Point(x - 8, bottom), New Point(x + 8, bottom), New Point(x, bottom - 10)}
                    e.Graphics.FillPolygon(pointerBrush, topPointer)
                    e.Graphics.FillPolygon(pointerBrush, bottomPointer)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The window is the normalize sweep count, capped at SweepCount, centred on the reference and
    ''' clamped to [0, SweepCount - width]. Example: with 1000 sweeps and a width of 50, reference
    ''' 10 gives start 0 and end 50, and reference 990 gives start 950 and end 1000.
    ''' </summary>
    Private Function NormalizationCursorClientRectangle() As Rectangle
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0 Then Return Rectangle.Empty
        Dim width = Math.Min(CLng(normalizeSweepCountControl.Value), currentFile.SweepCount)
        Dim reference = SelectedNormalizationSweep(currentFile)
        Dim start = Math.Max(0L, Math.Min(currentFile.SweepCount - width, reference - width \ 2))
        Dim [end] = start + width
        Dim logicalView = display.CurrentLogicalView()
        Dim top = Math.Min(logicalView.Top, logicalView.Bottom)
        Dim startPoint = display.LogicalToClientPoint(start, top)
        Dim endPoint = display.LogicalToClientPoint([end], top)
        Dim left = CInt(Math.Floor(Math.Min(startPoint.X, endPoint.X)))
        Dim right = CInt(Math.Ceiling(Math.Max(startPoint.X, endPoint.X)))
        ' Widens a very narrow window to 5 pixels around its centre so it stays visible and can be
        ' grabbed.
        If right - left < 5 Then
            Dim center = (left + right) \ 2
            left = center - 2
            right = center + 3
        End If
        Return Rectangle.FromLTRB(left, 0, right, display.ClientSize.Height)
    End Function

    ''' <summary>
    ''' Starts a drag only on a left press inside the cursor rectangle and only while no annotation
    ''' is in progress. Capturing the mouse keeps move and up events coming even outside the
    ''' display.
    ''' </summary>
    Private Sub DisplayNormalizationCursorMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse annotationMode <> AnnotationInteraction.None OrElse Not appOptions.ShowNormalizeControls OrElse Not normalizationEnabled OrElse currentFile Is Nothing OrElse liveRecorder IsNot Nothing OrElse Not NormalizationCursorClientRectangle().Contains(e.Location) Then Return
        normalizationCursorDragging = True
        display.ZoomSelectionEnabled = False
        display.Capture = True
        display.Cursor = Cursors.SizeWE
        UpdateNormalizationCursorFromClient(e.Location)
    End Sub

    Private Sub DisplayNormalizationCursorMouseMove(sender As Object, e As MouseEventArgs)
        If Not normalizationCursorDragging Then Return
        UpdateNormalizationCursorFromClient(e.Location)
    End Sub

    ''' <summary>
    ''' Moves only relabel and repaint the cursor; the normalization rebuild is scheduled once, on
    ''' release. The dragging flag is cleared before capture is released, so the CaptureChanged
    ''' handler that fires next returns early.
    ''' </summary>
    Private Sub DisplayNormalizationCursorMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse Not normalizationCursorDragging Then Return
        UpdateNormalizationCursorFromClient(e.Location)
        normalizationCursorDragging = False
        display.Capture = False
        display.ZoomSelectionEnabled = True
        display.Cursor = Cursors.Default
        If normalizationEnabled Then
            normalizeRebuildTimer.Stop()
            normalizeRebuildTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Covers losing capture without a left-button release. The drag state is reset but no rebuild
    ''' is scheduled.
    ''' </summary>
    Private Sub DisplayNormalizationCursorCaptureChanged(sender As Object, e As EventArgs)
        If Not normalizationCursorDragging OrElse display.Capture Then Return
        normalizationCursorDragging = False
        display.ZoomSelectionEnabled = True
        display.Cursor = Cursors.Default
    End Sub

    Private Sub UpdateNormalizationCursorFromClient(location As Point)
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0 Then Return
        Dim logicalPoint = display.PointToLogical(location)
        ' Floors the logical X to a whole sweep and clamps it to 0..SweepCount-1.
        normalizationReferenceSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1, CLng(Math.Floor(logicalPoint.X))))
        normalizeSweepLabel.Text = $"Reference sweep {normalizationReferenceSweep + 1:N0}"
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' Skipped while an annotation is in progress, a normalization drag is active, or no playback
    ''' position is set. The press counts as a grab only within 9 pixels horizontally of the cursor.
    ''' </summary>
    Private Sub DisplayScopeCursorMouseDown(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse annotationMode <> AnnotationInteraction.None OrElse normalizationCursorDragging OrElse scopePlaybackCursorSweep < 0 OrElse currentFile Is Nothing OrElse liveRecorder IsNot Nothing Then Return
        Dim logicalView = display.CurrentLogicalView()
        Dim cursorPoint = display.LogicalToClientPoint(scopePlaybackCursorSweep, Math.Min(logicalView.Top, logicalView.Bottom))
        If Math.Abs(e.X - cursorPoint.X) > 9.0F Then Return

        ' Playback is paused before dragging so the timer cannot move the cursor away from the
        ' mouse.
        scopePlaybackTimer.Stop()
        scopeWindow?.SetPlaybackState(False)
        scopeCursorDragging = True
        display.ZoomSelectionEnabled = False
        display.Capture = True
        display.Cursor = Cursors.SizeWE
        UpdateScopeCursorFromClient(e.Location)
    End Sub

    Private Sub DisplayScopeCursorMouseMove(sender As Object, e As MouseEventArgs)
        If Not scopeCursorDragging Then Return
        UpdateScopeCursorFromClient(e.Location)
    End Sub

    ''' <summary>
    ''' As with the normalization cursor, the dragging flag is cleared before capture is released so
    ''' DisplayScopeCursorCaptureChanged returns early.
    ''' </summary>
    Private Sub DisplayScopeCursorMouseUp(sender As Object, e As MouseEventArgs)
        If e.Button <> MouseButtons.Left OrElse Not scopeCursorDragging Then Return
        UpdateScopeCursorFromClient(e.Location)
        scopeCursorDragging = False
        display.Capture = False
        display.ZoomSelectionEnabled = True
        display.Cursor = Cursors.Default
    End Sub

    Private Sub DisplayScopeCursorCaptureChanged(sender As Object, e As EventArgs)
        If Not scopeCursorDragging OrElse display.Capture Then Return
        scopeCursorDragging = False
        display.ZoomSelectionEnabled = True
        display.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Clamps the sweep the same way as the normalization cursor and records it in
    ''' pendingScopeSweep. Restarting scopeReadTimer means the scope data is read once the drag
    ''' pauses, not on every mouse move.
    ''' </summary>
    Private Sub UpdateScopeCursorFromClient(location As Point)
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0 Then Return
        Dim logicalPoint = display.PointToLogical(location)
        scopePlaybackCursorSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1, CLng(Math.Floor(logicalPoint.X))))
        pendingScopeSweep = scopePlaybackCursorSweep
        scopeReadTimer.Stop()
        scopeReadTimer.Start()
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' The black copy offset by one pixel is drawn first so the coloured text sits on top of its
    ''' shadow.
    ''' </summary>
    Private Sub DrawAnnotationText(graphics As Drawing.Graphics, value As String, point As PointF, annotationFont As Font, brush As Brush, shadow As Brush)
        graphics.DrawString(value, annotationFont, shadow, point.X + 1.0F, point.Y + 1.0F)
        graphics.DrawString(value, annotationFont, brush, point)
    End Sub

End Class
