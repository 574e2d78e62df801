' Draws a spectrum of unsigned 16-bit ADC samples as a line trace over a labelled frequency/level
' grid, with a live readout under the mouse. Callers push data through SetSpectrum, which copies
' the samples and stores the frequency span, level ceiling and optional calibration callback.
' Every state change calls Invalidate, so OnPaint redraws everything: first the grid and labels,
' then the trace when there are at least two samples, then the cursor readout. DisplayMaximum is
' shared by the grid labels and the trace, so VerticalPercent zooms both together.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Friend Class SpectrumScopeControl
    Inherits Control

    ''' <summary>
    ''' The margins leave room for labels: the left holds level labels and the rotated axis title,
    ''' the right holds temperature labels, and the bottom holds frequency labels and the axis
    ''' title.
    ''' </summary>
    Private Const LeftMargin As Integer = 72
    Private Const RightMargin As Integer = 88
    Private Const TopMargin As Integer = 34
    Private Const BottomMargin As Integer = 52

    Private values() As UShort
    Private lowFrequencyHz As Double
    Private highFrequencyHz As Double
    ''' <summary>
    ''' Stays 4095 until SetSpectrum supplies a ceiling.
    ''' </summary>
    Private _adcMaximum As Integer = 4095
    Private _verticalPercent As Integer = 100
    ''' <summary>
    ''' (-1,-1) means the mouse is off the control; its X is left of the plot, so the bounds checks
    ''' treat it as outside.
    ''' </summary>
    Private cursorLocation As Point = New Point(-1, -1)
    ''' <summary>
    ''' Maps a channel index and an ADC level to a temperature, or to Nothing when no value applies.
    ''' </summary>
    Private temperatureLookup As Func(Of Integer, Double, Double?)

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.FromArgb(4, 12, 15)
        ForeColor = Color.FromArgb(110, 255, 150)
        Cursor = Cursors.Cross
    End Sub

    Public ReadOnly Property AdcMaximum As Integer
        Get
            Return _adcMaximum
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VerticalPercent As Integer
        Get
            Return _verticalPercent
        End Get
        Set(value As Integer)
            ' Clamped to the range 1..100, so 250 becomes 100 and 0 becomes 1.
            _verticalPercent = Math.Max(1, Math.Min(100, value))
            Invalidate()
        End Set
    End Property

    Public Sub SetSpectrum(newValues() As UShort,
                           lowHz As Double,
                           highHz As Double,
                           maximum As Integer,
                           Optional calibration As Func(Of Integer, Double, Double?) = Nothing)
        ' A null array is ignored, and the previous spectrum stays on screen.
        If newValues Is Nothing Then Exit Sub

        ' The array is cloned, so later changes to the caller's array don't alter the plot.
        values = CType(newValues.Clone(), UShort())
        lowFrequencyHz = lowHz
        highFrequencyHz = highHz
        _adcMaximum = Math.Max(1, maximum)
        ' Calling without a calibration clears the old one, which hides every temperature label.
        temperatureLookup = calibration
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        cursorLocation = e.Location
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        MyBase.OnMouseLeave(e)
        cursorLocation = New Point(-1, -1)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(BackColor)

        ' Width and height are kept at least 1, so a tiny control still gives a valid rectangle to
        ' scale against.
        Dim graph As New Rectangle(LeftMargin,
                                   TopMargin,
                                   Math.Max(1, ClientSize.Width - LeftMargin - RightMargin),
                                   Math.Max(1, ClientSize.Height - TopMargin - BottomMargin))
        DrawGrid(e.Graphics, graph)
        ' DrawLines needs at least two points.
        If values IsNot Nothing AndAlso values.Length > 1 Then
            DrawTrace(e.Graphics, graph)
        End If
        DrawCursorReadout(e.Graphics, graph)
    End Sub

    Private Sub DrawGrid(graphics As Graphics, graph As Rectangle)
        Using minorPen As New Pen(Color.FromArgb(35, 65, 68)),
              majorPen As New Pen(Color.FromArgb(55, 100, 102)),
              borderPen As New Pen(Color.FromArgb(125, 175, 175)),
              textBrush As New SolidBrush(Color.FromArgb(175, 205, 205))

            For i As Integer = 0 To 10
                ' Draws 11 vertical lines at tenths of the width, with major pens at 0, 5 and 10.
                ' Each line is labelled with the frequency interpolated linearly across the span.
                Dim x As Integer = graph.Left + CInt(graph.Width * i / 10.0)
                graphics.DrawLine(If(i Mod 5 = 0, majorPen, minorPen), x, graph.Top, x, graph.Bottom)
                Dim frequencyLabel = FormatFrequency(lowFrequencyHz + (highFrequencyHz - lowFrequencyHz) * i / 10.0)
                Dim labelSize = graphics.MeasureString(frequencyLabel, Font)
                graphics.DrawString(frequencyLabel, Font, textBrush, x - labelSize.Width / 2.0F, graph.Bottom + 8)
            Next

            Dim maximumLevel = DisplayMaximum()

            For i As Integer = 0 To 8
                ' Draws 9 horizontal lines at eighths of the height, counted from the bottom. Each
                ' label is that fraction of DisplayMaximum, so zooming rescales the labels.
                Dim y As Integer = graph.Bottom - CInt(graph.Height * i / 8.0)
                graphics.DrawLine(If(i Mod 4 = 0, majorPen, minorPen), graph.Left, y, graph.Right, y)
                Dim adcLabel = CInt(maximumLevel * i / 8.0).ToString("N0")
                Dim labelSize = graphics.MeasureString(adcLabel, Font)
                graphics.DrawString(adcLabel, Font, textBrush, graph.Left - labelSize.Width - 9.0F, y - labelSize.Height / 2.0F)

                ' Each grid level is converted at the channel under the cursor, or at the middle
                ' channel when the cursor is off the plot. This makes the right-hand scale follow
                ' the hover position.
                If temperatureLookup IsNot Nothing AndAlso values IsNot Nothing AndAlso values.Length > 0 Then
                    Dim channel = TemperatureScaleChannel(graph)
                    Dim temperature = temperatureLookup(channel, maximumLevel * i / 8.0)
                    If temperature.HasValue Then
                        Dim temperatureLabel = FormatTemperature(temperature.Value)
                        graphics.DrawString(temperatureLabel, Font, textBrush, graph.Right + 8, y - labelSize.Height / 2.0F)
                    End If
                End If
            Next

            graphics.DrawRectangle(borderPen, graph)
            Dim axisLabel = "Frequency"
            Dim axisSize = graphics.MeasureString(axisLabel, Font)
            graphics.DrawString(axisLabel, Font, textBrush, graph.Left + (graph.Width - axisSize.Width) / 2.0F, ClientSize.Height - 22)

            ' Saving and restoring the graphics state confines the rotation to the vertical axis
            ' title.
            Dim state = graphics.Save()
            ' Moves the origin into the left margin at the plot's vertical centre. After the
            ' rotation the text reads bottom to top, centred by shifting it back half its width.
            graphics.TranslateTransform(15, CSng(graph.Top + graph.Height / 2.0))
            graphics.RotateTransform(-90)
            Dim yAxisLabel = "ADC Level"
            Dim yAxisSize = graphics.MeasureString(yAxisLabel, Font)
            graphics.DrawString(yAxisLabel, Font, textBrush, -yAxisSize.Width / 2.0F, 0)
            graphics.Restore(state)

            If temperatureLookup IsNot Nothing Then
                graphics.DrawString("Temperature", Font, textBrush, graph.Right + 7, 8)
            End If
        End Using
    End Sub

    Private Sub DrawTrace(graphics As Graphics, graph As Rectangle)
        ' At most twice the plot width in points is drawn. For example, 8192 samples in a
        ' 400-pixel plot give 800 points, each taking the nearest channel instead of an average.
        Dim points(Math.Min(values.Length, graph.Width * 2) - 1) As PointF
        Dim maximumLevel = DisplayMaximum()

        For i As Integer = 0 To points.Length - 1
            ' The channel is round(i*(N-1)/(P-1)). With N=8192 and P=800, point 0 takes channel 0
            ' and point 799 takes channel 8191.
            Dim channel As Integer = CInt(i * (values.Length - 1) / Math.Max(1, points.Length - 1))
            ' Samples above the display maximum are pinned to the top edge.
            Dim normalized As Double = Math.Min(1.0, values(channel) / maximumLevel)
            points(i) = New PointF(graph.Left + CSng(i * graph.Width / Math.Max(1, points.Length - 1)),
                                   graph.Bottom - CSng(normalized * graph.Height))
        Next

        ' The wide translucent pen is drawn first, so the thin bright trace sits on top of its
        ' glow.
        Using glowPen As New Pen(Color.FromArgb(65, 80, 255, 120), 5.0F),
              tracePen As New Pen(Color.FromArgb(255, 170, 255, 120), 1.6F)
            graphics.DrawLines(glowPen, points)
            graphics.DrawLines(tracePen, points)
        End Using
    End Sub

    Private Sub DrawCursorReadout(graphics As Graphics, graph As Rectangle)
        ' The readout appears only while the cursor is inside the plot, edges included.
        If values Is Nothing OrElse values.Length = 0 OrElse cursorLocation.X < graph.Left OrElse cursorLocation.X > graph.Right OrElse
           cursorLocation.Y < graph.Top OrElse cursorLocation.Y > graph.Bottom Then
            Return
        End If

        ' Example: in a 400-wide plot, a cursor 100 px in gives 0.25. With 1001 channels that
        ' selects channel 250, at a frequency a quarter of the way through the span.
        Dim normalized As Double = Math.Max(0.0, Math.Min(1.0, (cursorLocation.X - graph.Left) / graph.Width))
        Dim channel As Integer = Math.Max(0, Math.Min(values.Length - 1, CInt(normalized * (values.Length - 1))))
        Dim frequency = lowFrequencyHz + normalized * (highFrequencyHz - lowFrequencyHz)

        Using cursorPen As New Pen(Color.FromArgb(125, 220, 230, 180)) With {.DashStyle = DashStyle.Dot},
              textBrush As New SolidBrush(Color.FromArgb(235, 240, 220)),
              background As New SolidBrush(Color.FromArgb(205, 8, 18, 20))
            graphics.DrawLine(cursorPen, cursorLocation.X, graph.Top, cursorLocation.X, graph.Bottom)

            Dim readout = $"{FormatFrequency(frequency)}   Level {values(channel):N0}"
            If temperatureLookup IsNot Nothing Then
                ' Unlike the grid, this passes the sample's actual level to the calibration.
                Dim temperature = temperatureLookup(channel, values(channel))
                If temperature.HasValue Then
                    readout &= "   " & FormatTemperature(temperature.Value)
                End If
            End If
            Dim size = graphics.MeasureString(readout, Font)
            ' The box is right-aligned with the plot and sits in the top margin.
            Dim box As New RectangleF(graph.Right - size.Width - 12.0F, 5, size.Width + 10.0F, size.Height + 5.0F)
            graphics.FillRectangle(background, box)
            graphics.DrawString(readout, Font, textBrush, box.Left + 5, box.Top + 2)
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same cursor-to-channel mapping as the readout, but checks only X. It falls back to
    ''' the middle channel when the cursor is off the plot horizontally.
    ''' </summary>
    Private Function TemperatureScaleChannel(graph As Rectangle) As Integer
        If values Is Nothing OrElse values.Length = 0 Then Return 0
        If cursorLocation.X < graph.Left OrElse cursorLocation.X > graph.Right Then
            Return values.Length \ 2
        End If

        Dim normalized As Double = Math.Max(0.0, Math.Min(1.0, (cursorLocation.X - graph.Left) / Math.Max(1, graph.Width)))
        Return Math.Max(0, Math.Min(values.Length - 1, CInt(normalized * (values.Length - 1))))
    End Function

    Private Function DisplayMaximum() As Double
        ' Example: 4095 at 50% gives 2047.5. The floor of 1 keeps divisions by this value
        ' positive.
        Return Math.Max(1.0, (_adcMaximum * _verticalPercent) / 100.0)
    End Function

    Private Shared Function FormatFrequency(valueHz As Double) As String
        ' Thresholds use the magnitude, so negative frequencies scale the same way. For example,
        ' 1500000 gives "1.5 MHz", 2500 gives "2.5 kHz" and 999.6 gives "1000 Hz".
        If Math.Abs(valueHz) >= 1000000.0 Then Return (valueHz / 1000000.0).ToString("0.###") & " MHz"
        If Math.Abs(valueHz) >= 1000.0 Then Return (valueHz / 1000.0).ToString("0.###") & " kHz"
        Return valueHz.ToString("0") & " Hz"
    End Function

    Private Shared Function FormatTemperature(value As Double) As String
        ' No magnitude is taken here, so negative values stay in plain K. For example, 1234 gives
        ' "1.2 KK".
        If value >= 1000000.0 Then Return (value / 1000000.0).ToString("0.#") & " MK"
        If value >= 1000.0 Then Return (value / 1000.0).ToString("0.#") & " KK"
        Return value.ToString("0") & " K"
    End Function

End Class
