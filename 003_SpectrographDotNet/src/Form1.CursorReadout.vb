' Turns mouse positions over the spectrograph display into time, frequency, sweep and sample
' readouts. It works for a loaded SPS file or, when no file is loaded, for the latest live sweep.
' Raw values are formatted with optional calibration temperatures, and cursor and zoom overlays
' are painted. Per-channel correction files are loaded, and chart requests go out through the JIS
' client. DisplayViewChanged records the visible sweep range in currentRenderFirstSweep and
' currentRenderSweepCount, and GetRjpCharts later reads them back. ChartContextMenuOpening sets
' chartContextSweep, which GetRjpCharts requires to be non-negative.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Cancels and disposes the shared cancellation source before disposing the server and
    ''' unhooking the settings and instance registrations, and calls the base method last.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        cancellation?.Cancel()
        cancellation?.Dispose()
        skyPipeServer.Dispose()
        RemoveHandler SpectrographSettings.SettingsChanged, AddressOf SharedSettingsChanged
        RssInstanceManager.Unregister(Me)
        MyBase.OnFormClosed(e)
    End Sub
    ''' <summary>
    ''' Each line is read as comma-separated "channel, ignored, value1[, value2]" with a 1-based
    ''' channel from 1 to Channels. Lines that fail to parse are skipped, and channels that never
    ''' appear stay 0. For example, "5, x, 1.25, 0.8" sets first(4)=1.25 and second(4)=0.8.
    ''' </summary>
    Private Sub LoadCorrectionFile(filePath As String)
        If currentFile Is Nothing Then
            MessageBox.Show(Me, "Open an SPS file before loading its correction file.", "Correction File", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' VB array bounds are inclusive, so Channels - 1 gives exactly Channels elements.
            Dim first = New Single(currentFile.Header.Channels - 1) {}
            Dim second = New Single(currentFile.Header.Channels - 1) {}
            For Each valueLine In File.ReadLines(filePath)
                Dim tokens = valueLine.Split(","c)
                Dim channel As Integer
                If tokens.Length >= 3 AndAlso Integer.TryParse(tokens(0).Trim(), channel) AndAlso channel >= 1 AndAlso channel <= first.Length Then
                    Dim value As Single
                    If Single.TryParse(tokens(2).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then first(channel - 1) = value
                    Dim secondValue As Single
                    If tokens.Length >= 4 AndAlso Single.TryParse(tokens(3).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, secondValue) Then second(channel - 1) = secondValue
                End If
            Next
            ' The new arrays replace the old ones only after the whole file has been read, so a
            ' read error keeps the previous correction and just switches UseCorrection off.
            correction1 = first
            correction2 = second
            correctionFilePath = filePath
            ScheduleRedraw()
        Catch ex As Exception
            appOptions.UseCorrection = False
            MessageBox.Show(Me, ex.Message, "Correction File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Without a file that has sweeps, only the frequency (y) matters and the live readout is used.
    ''' Otherwise x is a logical sweep position mapped linearly onto the header's start-to-finish
    ''' span: SweepCount 1000 and x 250 give fraction 0.25, a quarter of the way into the recording.
    ''' </summary>
    Private Sub DisplayMouseMove(button As Integer, shift As Integer, x As Single, y As Single)
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0 Then
            DisplayLiveCursorValue(y)
            Return
        End If
        Dim fraction = Math.Max(0.0F, Math.Min(1.0F, x / currentFile.SweepCount))
        Dim span = currentFile.Header.FinishTime - currentFile.Header.StartTime
        Dim displayTime = currentFile.Header.StartTime + TimeSpan.FromTicks(CLng(span.Ticks * fraction))
        Dim valueText = CursorValueText(currentFile, currentRenderData, x, y)
        coordinates.Text = $"{FormatDisplayTime(displayTime)}    {y:F4} MHz    Sweep {Math.Max(0, CInt(x)):N0}{valueText}"
        ' The scope window is fed only when it is open and no playback cursor is set. Restarting
        ' the timer on every move delays the scope read until the mouse has rested for one timer
        ' interval, with the sweep clamped to 0..SweepCount-1.
        If scopePlaybackCursorSweep < 0 AndAlso scopeWindow IsNot Nothing AndAlso Not scopeWindow.IsDisposed Then
            pendingScopeSweep = Math.Max(0, Math.Min(currentFile.SweepCount - 1, CLng(Math.Floor(x))))
            scopeReadTimer.Stop()
            scopeReadTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when no saved sample lies under the cursor. The temperature output
    ''' is ignored because FormatCalibratedValue computes it again.
    ''' </summary>
    Private Function CursorValueText(info As SpsFile, renderData As SpsRenderData,
    logicalX As Single, frequencyMhz As Single) As String
        Dim channel As Integer, raw As Double, temperature As Double
        If Not TryGetSavedCursorValue(info, renderData, logicalX, frequencyMhz, channel, raw, temperature) Then Return ""
        Return FormatCalibratedValue(channel, raw)
    End Function


    ''' <summary>
    ''' Frequency maps linearly onto channel rows 0..Height-1, with Math.Max guarding a zero-width
    ''' band. For example, 10–30 MHz with Height 201 puts 20 MHz on row 0.5*200=100. Columns scale
    ''' the sweep offset within the rendered range: first sweep 1000, count 500, Width 250 and x
    ''' 1100 give column floor(100/500*250)=50. Temperature is written only when calibration yields
    ''' a value and otherwise keeps the caller's value.
    ''' </summary>
    Private Function TryGetSavedCursorValue(info As SpsFile, renderData As SpsRenderData,
    logicalX As Single, frequencyMhz As Single, ByRef channel As Integer,
    ByRef raw As Double, ByRef temperature As Double) As Boolean
        If info Is Nothing OrElse renderData Is Nothing OrElse renderData.Width <= 0 OrElse renderData.Height <= 0 Then Return False
        Dim lowMhz = info.LowFrequencyHz / 1000000.0R, highMhz = info.HighFrequencyHz / 1000000.0R
        channel = CInt((frequencyMhz - lowMhz) / Math.Max(0.0000001R, highMhz - lowMhz) * (renderData.Height - 1))
        channel = Math.Max(0, Math.Min(renderData.Height - 1, channel))
        Dim sweepCount = Math.Max(1L, renderDataSweepCount)
        Dim column = CInt(Math.Floor((logicalX - renderDataFirstSweep) / sweepCount * renderData.Width))
        column = Math.Max(0, Math.Min(renderData.Width - 1, column))
        Dim source = If(receiverChoice.SelectedIndex = 1 AndAlso renderData.Receiver2 IsNot Nothing,
                               renderData.Receiver2, renderData.Receiver1)
        ' Rows are flipped, so the highest channel sits in the first row of the buffer.
        Dim offset = (renderData.Height - 1 - channel) * renderData.Width + column
        raw = source(offset)
        If activeCalibration IsNot Nothing Then
            Dim computed = activeCalibration.Temperature(channel, raw)
            If computed.HasValue Then temperature = computed.Value
        End If
        Return True
    End Function

    ''' <summary>
    ''' The latest sweep and preamble are each read once into locals, so the whole calculation uses
    ''' one consistent pair. The channel is then snapped back to its own frequency. For example,
    ''' 10–30 MHz with 401 values and a cursor at 20.03 MHz gives channel CInt(200.6)=201, displayed
    ''' as 20.05 MHz, and Invalidate moves the pointer arrow there.
    ''' </summary>
    Private Sub DisplayLiveCursorValue(frequencyMhz As Single)
        Dim sweep = latestLiveSweep, preamble = livePreamble
        If sweep Is Nothing OrElse preamble Is Nothing OrElse sweep.ReceiverValues.Length = 0 Then Return
        Dim receiver = Math.Max(0, Math.Min(sweep.ReceiverValues.Length - 1, receiverChoice.SelectedIndex))
        Dim values = sweep.ReceiverValues(receiver)
        Dim lowMhz = preamble.LowFrequencyHz / 1000000.0R, highMhz = preamble.HighFrequencyHz / 1000000.0R
        Dim channel = CInt((frequencyMhz - lowMhz) / Math.Max(0.0000001R, highMhz - lowMhz) * (values.Length - 1))
        channel = Math.Max(0, Math.Min(values.Length - 1, channel))
        liveCursorFrequencyMhz = CSng(lowMhz + CDbl(channel) / CDbl(Math.Max(1, values.Length - 1)) * (highMhz - lowMhz))
        display.Invalidate()
        coordinates.Text = $"{FormatDisplayTime(sweep.ReceivedUtc)} UTC    {liveCursorFrequencyMhz:F4} MHz{FormatCalibratedValue(channel, values(channel))}"
    End Sub
    ''' <summary>
    ''' NaN in liveCursorFrequencyMhz means no live channel is selected. The arrow is 16 px tall and
    ''' 15 px wide, its tip on the right client edge, and it is skipped when its y falls outside the
    ''' client area.
    ''' </summary>
    Private Sub DisplayLiveFrequencyPointerPaint(sender As Object, e As PaintEventArgs)
        If Not liveConnectionActive OrElse Not displayMouseInside OrElse Single.IsNaN(liveCursorFrequencyMhz) Then Return
        Dim clientPoint = display.LogicalToClientPoint(display.CurrentLogicalView().Right, liveCursorFrequencyMhz)
        Dim y = CInt(clientPoint.Y)
        If y < 0 OrElse y >= display.ClientSize.Height Then Return
        Dim x = Math.Max(0, display.ClientSize.Width - 1)
        Dim arrow() As Point = {New Point(Math.Max(0, x - 15), y - 8),
                                New Point(Math.Max(0, x - 15), y + 8),
                                New Point(x, y)}
        Using brush As New SolidBrush(Color.FromArgb(245, 255, 235, 70)),
              pen As New Pen(Color.Black, 1.0F)
            e.Graphics.FillPolygon(brush, arrow)
            e.Graphics.DrawPolygon(pen, arrow)
        End Using
    End Sub

    ''' <summary>
    ''' The reminder box is anchored near the top-right, its left edge clamped to at least 4 px, and
    ''' it is never shown during a live connection.
    ''' </summary>
    Private Sub DisplayReviewZoomReminderPaint(sender As Object, e As PaintEventArgs)
        If Not reviewZoomReminderVisible OrElse liveConnectionActive Then Return
        Dim reminderText = "Double-click to return to full view"
        Dim textSize = e.Graphics.MeasureString(reminderText, Font)
        Dim reminderBounds = New RectangleF(Math.Max(4.0F, display.ClientSize.Width - textSize.Width - 20.0F),
                                    8.0F, textSize.Width + 12.0F, textSize.Height + 6.0F)
        Using background As New SolidBrush(Color.FromArgb(185, 0, 0, 0)),
              foreground As New SolidBrush(Color.White)
            e.Graphics.FillRectangle(background, reminderBounds)
            e.Graphics.DrawString(reminderText, Font, foreground, reminderBounds.Left + 6.0F, reminderBounds.Top + 3.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Invariant culture keeps the separators fixed whatever the user's locale.
    ''' </summary>
    Private Function FormatDisplayTime(value As DateTime) As String
        Dim timeFormat = If(appOptions.DisplayMilliseconds, "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss")
        Return value.ToString(timeFormat, CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' The raw value, with one decimal, is always present; the temperature is appended only when a
    ''' calibration is active and returns a value for that channel.
    ''' </summary>
    Private Function FormatCalibratedValue(channel As Integer, raw As Double) As String
        Dim calibratedText = $"    Raw {raw:0.0}"
        If activeCalibration Is Nothing Then Return calibratedText
        Dim temperature = activeCalibration.Temperature(channel, raw)
        If temperature.HasValue Then calibratedText &= "    " & FormatTemperatureValue(temperature.Value)
        Return calibratedText
    End Function

    ''' <summary>
    ''' For example, 2,500,000 formats as "2.5 MK", 1500 as "1.5 KK" and 273.4 as "273 K".
    ''' </summary>
    Private Shared Function FormatTemperatureValue(value As Double) As String
        If value >= 1000000.0R Then Return (value / 1000000.0R).ToString("0.#", CultureInfo.InvariantCulture) & " MK"
        If value >= 1000.0R Then Return (value / 1000.0R).ToString("0.#", CultureInfo.InvariantCulture) & " KK"
        Return value.ToString("0", CultureInfo.InvariantCulture) & " K"
    End Function
    ''' <summary>
    ''' The view is in logical units, x in sweeps and y in MHz, and top and bottom may come in
    ''' either order. The view counts as zoomed when the sweep fractions leave 0..1 by more than
    ''' 1e-6 or either frequency edge differs from the file's by more than 1e-6 MHz.
    ''' </summary>
    Private Sub DisplayViewChanged(viewLeft As Single, viewTop As Single, viewRight As Single, viewBottom As Single)
        If currentFile Is Nothing OrElse currentFile.SweepCount <= 0 Then Return
        Dim startFraction = Math.Max(0.0F, Math.Min(1.0F, viewLeft / currentFile.SweepCount))
        Dim endFraction = Math.Max(0.0F, Math.Min(1.0F, viewRight / currentFile.SweepCount))
        Dim rangeChanged = startFraction > 0.000001 OrElse
                          endFraction < 0.999999 OrElse
                          Math.Abs(Math.Min(viewTop, viewBottom) - currentFile.LowFrequencyHz / 1000000.0R) > 0.000001 OrElse
                          Math.Abs(Math.Max(viewTop, viewBottom) - currentFile.HighFrequencyHz / 1000000.0R) > 0.000001
        reviewZoomReminderVisible = rangeChanged
        Dim span = currentFile.Header.FinishTime - currentFile.Header.StartTime
        Dim firstTime = currentFile.Header.StartTime + TimeSpan.FromTicks(CLng(span.Ticks * startFraction))
        Dim lastTime = currentFile.Header.StartTime + TimeSpan.FromTicks(CLng(span.Ticks * endFraction))
        timeAxis.SetRange(firstTime, lastTime)
        frequencyAxis.SetRange(Math.Min(viewTop, viewBottom), Math.Max(viewTop, viewBottom))
        ' Sweeps per pixel, rounded up and at least 1: 3000 sweeps across 1000 px gives 3.
        liveScaleFactor = Math.Max(1, CInt(Math.Ceiling(Math.Abs(viewRight - viewLeft) / Math.Max(1.0R, display.ClientSize.Width))))
        liveScaleText.Text = liveScaleFactor.ToString(CultureInfo.InvariantCulture)
        ' For example, left 100.4 and right 350.2 give first sweep 100 and end 351, so 251 sweeps.
        ' The end is kept at least first+1, so the count is never zero.
        currentRenderFirstSweep = Math.Max(0, Math.Min(currentFile.SweepCount - 1, CLng(Math.Floor(Math.Min(viewLeft, viewRight)))))
        liveNavigationEndSweep = Math.Max(currentRenderFirstSweep + 1, Math.Min(currentFile.SweepCount, CLng(Math.Ceiling(Math.Max(viewLeft, viewRight)))))
        currentRenderSweepCount = liveNavigationEndSweep - currentRenderFirstSweep
        UpdateBannerTemplates(firstTime, currentFile.Notes, currentFile.Header.Location,
                              appOptions.Antenna, appOptions.Polarization1, appOptions.Polarization2)
        coordinates.Text = If(reviewZoomReminderVisible,
            "Zoomed view. Drag again to zoom further; double-click or press Escape for Full View.",
            "Full View restored.")
        display.Invalidate()
    End Sub

    ''' <summary>
    ''' Groups a preamble, a jagged array of averages and a sweep count so they can be passed as one
    ''' result.
    ''' </summary>
    Private NotInheritable Class CorrectionCaptureResult
        Public Property Preamble As RssPreamble
        Public Property Averages As Double()()
        Public Property SweepCount As Long
    End Class

    ''' <summary>
    ''' Context fields are reset first so a stale sweep never reaches GetRjpCharts. During unpaused
    ''' live recording, this opening is cancelled, the display is paused and rendered up to the
    ''' recorder's current sweep, and the menu is shown again at the pointer position captured
    ''' before the await. That second opening finds LiveDisplayPaused set and takes the review path.
    ''' </summary>
    Private Async Sub ChartContextMenuOpening(sender As Object, e As CancelEventArgs)
        chartContextSweep = -1
        chartContextPoint = PointF.Empty
        getRjpChartsMenuItem.Visible = False
        If liveRecorder IsNot Nothing AndAlso Not LiveDisplayPaused Then
            e.Cancel = True
            Dim chartMenu = TryCast(sender, ContextMenuStrip)
            Dim menuPoint = display.PointToClient(Cursor.Position)
            LiveDisplayPaused = True
            ShowPlaySymbol()
            liveNavigationEndSweep = liveRecorder.SweepCount
            Await RenderLiveNavigationPageAsync(liveNavigationEndSweep, -1L)
            If chartMenu IsNot Nothing AndAlso Not IsDisposed Then chartMenu.Show(display, menuPoint)
            Return
        End If
        ' Records the sweep under the pointer, clamped to the file. The chart item is offered only
        ' in review mode with the JIS client connected.
        If currentFile IsNot Nothing AndAlso currentFile.SweepCount > 0 Then
            Dim clientPoint = display.PointToClient(Cursor.Position)
            Dim logicalPoint = display.PointToLogical(clientPoint)
            chartContextPoint = logicalPoint
            chartContextSweep = Math.Max(0L, Math.Min(currentFile.SweepCount - 1, CLng(Math.Floor(logicalPoint.X))))
            getRjpChartsMenuItem.Visible = liveRecorder Is Nothing AndAlso jisClient.IsConnected
        End If
    End Sub

    ''' <summary>
    ''' Sends "P" with the cursor time as an OLE Automation date, then, 50 ms later, "U" with the
    ''' first and last times of the displayed span. The "R" format round-trips the doubles exactly.
    ''' </summary>
    Private Async Sub GetRjpCharts(sender As Object, e As EventArgs)
        If currentFile Is Nothing OrElse liveRecorder IsNot Nothing OrElse chartContextSweep < 0 Then Return
        If Not jisClient.IsConnected Then
            MessageBox.Show(Me, "Radio Jupiter Pro JIS is not connected.", "Get RJP charts", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim cursorTime = TimeFromSweep(chartContextSweep)
        Dim firstSweep = Math.Max(0L, currentRenderFirstSweep)
        ' Exclusive end of the displayed range, clamped to SweepCount, so lastTime is the time at
        ' the end of the last shown sweep.
        Dim lastSweep = Math.Min(currentFile.SweepCount, firstSweep + Math.Max(1L, currentRenderSweepCount))
        Dim firstTime = TimeFromSweep(firstSweep)
        Dim lastTime = TimeFromSweep(lastSweep)
        Try
            Dim culture = CultureInfo.InvariantCulture
            Await jisClient.SendCommandAsync("P" & cursorTime.ToOADate().ToString("R", culture))
            Await Task.Delay(50)
            Await jisClient.SendCommandAsync("U " & firstTime.ToOADate().ToString("R", culture) & " " & lastTime.ToOADate().ToString("R", culture))
            coordinates.Text = "Requested Radio Jupiter Pro charts for the displayed time span."
            Add2Log("Requested Radio Jupiter Pro charts for the displayed time span.")
        Catch ex As Exception
            coordinates.Text = "Unable to request RJP charts: " & ex.Message
            Add2Log(coordinates.Text)
        End Try
    End Sub

End Class
