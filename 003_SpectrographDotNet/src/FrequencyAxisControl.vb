''' <summary>
''' Draws a vertical frequency scale at the right edge. SetRange stores the bounds and asks for a
''' repaint, and OnPaint draws the ticks and labels and then a rotated title. OnPaint uses
''' FriendlySpacing to pick a rounded tick step. Frequencies map linearly onto the height, with
''' _highMHz on the top row and _lowMHz on the bottom row.
''' </summary>
Public NotInheritable Class FrequencyAxisControl
	Inherits Control

	''' <summary>
	''' These are the bounds as passed to SetRange, and either one may be the larger; OnPaint orders
	''' them only for the tick loop.
	''' </summary>
	Private _lowMHz As Double
	Private _highMHz As Double

	Public Sub New()
		MyBase.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
		BackColor = Color.FromArgb(245, 245, 245)
		ForeColor = Color.FromArgb(35, 35, 35)
	End Sub

	Protected Overrides Sub OnResize(ByVal e As EventArgs)
		MyBase.OnResize(e)
		Invalidate(ClientRectangle)
		Update()
	End Sub

	Public Sub SetRange(ByVal lowMHz As Double, ByVal highMHz As Double)
		_lowMHz = lowMHz
		_highMHz = highMHz
		Invalidate()
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		MyBase.OnPaint(e)
		e.Graphics.Clear(BackColor)
		e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

		If ClientSize.Height < 20 Then Return

		Dim x As Integer = ClientSize.Width - 1
		Using axisPen As New Pen(Color.Gray), tickPen As New Pen(Color.DimGray)
			e.Graphics.DrawLine(axisPen, x, 0, x, ClientSize.Height)

			Dim range As Double = Math.Abs(_highMHz - _lowMHz)
			' A zero range returns here, so the axis line is drawn but the ticks and the rotated
			' title are not.
			If range <= 0 Then Return

			' This gives about one tick per 55 pixels, kept between 2 and 10. For example, a
			' height of 330 gives 6, and a range of 100 to 110 then gives a raw step of 1.667,
			' which rounds up to 2, so the ticks fall at 100, 102, ..., 110.
			Dim tickCount As Integer = Math.Max(2, Math.Min(10, ClientSize.Height \ 55))
			Dim tickSpacing As Double = FriendlySpacing(range / tickCount)
			Dim low As Double = Math.Min(_lowMHz, _highMHz)
			Dim high As Double = Math.Max(_lowMHz, _highMHz)
			' The tiny extra on the upper limit keeps the last tick when floating-point error in
			' the stepping puts it just past the floor value.
			For frequency As Double = Math.Ceiling(low / tickSpacing) * tickSpacing To Math.Floor(high / tickSpacing) * tickSpacing + tickSpacing * 0.000001 Step tickSpacing
				' If _lowMHz is above _highMHz the divisor is negative, so the scale flips instead
				' of failing.
				Dim y As Single = CSng(Math.Round((_highMHz - frequency) / (_highMHz - _lowMHz) * Math.Max(1, ClientSize.Height - 1)))
				e.Graphics.DrawLine(tickPen, x - 6, y, x, y)

				Dim label As String = String.Format("{0:0.###}", frequency)
				Dim labelSize As SizeF = e.Graphics.MeasureString(label, Font)
				Dim labelY As Single = Math.Max(0, Math.Min(ClientSize.Height - labelSize.Height, y - labelSize.Height / 2))
				e.Graphics.DrawString(label, Font, Brushes.Black, x - 9 - labelSize.Width, labelY)
			Next
		End Using

		Using axisFont As New Font(Font, FontStyle.Bold)
			e.Graphics.TranslateTransform(12, ClientSize.Height / 2)
			e.Graphics.RotateTransform(-90)
			Dim text As String = "Frequency (MHz)"
			Dim textSize As SizeF = e.Graphics.MeasureString(text, axisFont)
			e.Graphics.DrawString(text, axisFont, Brushes.Black, -textSize.Width / 2, -textSize.Height / 2)
			e.Graphics.ResetTransform()
		End Using
	End Sub

	''' <summary>
	''' Rounds a step up to 1, 2 or 5 times a power of ten. For example, 0.037 gives power 0.01 and
	''' normalised 3.7, so the result is 0.05; input of zero or less gives 1.
	''' </summary>
	Private Shared Function FriendlySpacing(ByVal rawSpacing As Double) As Double
		If rawSpacing <= 0 Then Return 1

		Dim power As Double = Math.Pow(10, Math.Floor(Math.Log10(rawSpacing)))
		Dim normalised As Double = rawSpacing / power
		If normalised <= 1 Then Return power
		If normalised <= 2 Then Return 2 * power
		If normalised <= 5 Then Return 5 * power
		Return 10 * power
	End Function
End Class
