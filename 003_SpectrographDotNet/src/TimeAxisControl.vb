' Draws a horizontal time axis with evenly spaced ticks between the start and finish times, and
' labels them in UT. The number of ticks comes from the measured width of a sample label. A label
' is skipped when it would crowd the one before it. When the range crosses a date boundary, every
' label gets a month-day prefix, and the bold title sits at the bottom.
Imports System.ComponentModel

Public NotInheritable Class TimeAxisControl
	Inherits Control

	Private _startTime As Date
	Private _finishTime As Date
	Private _displayMilliseconds As Boolean

	''' <summary>
	''' Hidden from the designer and not serialised; changing the value repaints the control.
	''' </summary>
	<Browsable(False)>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
	Public Property DisplayMilliseconds As Boolean
		Get
			Return _displayMilliseconds
		End Get
		Set(ByVal value As Boolean)
			_displayMilliseconds = value
			Invalidate()
		End Set
	End Property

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

	Public Sub SetRange(ByVal startTime As Date, ByVal finishTime As Date)
		_startTime = startTime
		_finishTime = finishTime
		Invalidate()
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		MyBase.OnPaint(e)
		e.Graphics.Clear(BackColor)
		e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

		' A narrow control or an empty or reversed range leaves only the background.
		If ClientSize.Width < 20 OrElse _finishTime <= _startTime Then Return

		Using axisPen As New Pen(Color.Gray), tickPen As New Pen(Color.DimGray)
			e.Graphics.DrawLine(axisPen, 0, 0, ClientSize.Width, 0)

			Dim totalSpan As TimeSpan = _finishTime - _startTime
			Dim dateChange As Boolean = _startTime.Date <> _finishTime.Date
			Dim format As String = If(DisplayMilliseconds, "HH:mm:ss.fff", "HH:mm:ss")
			' The finish time's label stands in for the width of every label.
			Dim sampleText As String = If(dateChange, _finishTime.ToString("MM-dd " & format), _finishTime.ToString(format))
			Dim sampleWidth As Single = e.Graphics.MeasureString(sampleText, Font).Width
			' For example, a 60-pixel sample label in an 800-pixel control gives 800/78 = 10.25,
			' so the axis gets 10 intervals.
			Dim tickCount As Integer = Math.Max(1, Math.Min(10, CInt(Math.Floor(ClientSize.Width / Math.Max(1.0F, sampleWidth + 18)))))
			Dim previousRight As Single = Single.NegativeInfinity

			' Running to tickCount gives tickCount + 1 ticks, which include both ends of the
			' range.
			For index As Integer = 0 To tickCount
				Dim position As Double = index / tickCount
				Dim x As Single = CSng(position * Math.Max(1, ClientSize.Width - 1))
				Dim time As Date = _startTime + TimeSpan.FromTicks(CLng((totalSpan.Ticks * position)))
				e.Graphics.DrawLine(tickPen, x, 0, x, 6)

				Dim label As String = If(dateChange, time.ToString("MM-dd " & format), time.ToString(format))
				Dim labelSize As SizeF = e.Graphics.MeasureString(label, Font)
				Dim labelX As Single = Math.Max(0, Math.Min(ClientSize.Width - labelSize.Width, x - labelSize.Width / 2))
				' Each drawn label needs 8 pixels of gap from the last one. Otherwise only the
				' tick mark is drawn, and previousRight keeps the older label's edge.
				If labelX >= previousRight + 8 Then
					e.Graphics.DrawString(label, Font, Brushes.Black, labelX, 8)
					previousRight = labelX + labelSize.Width
				End If
			Next
		End Using

		Using axisFont As New Font(Font, FontStyle.Bold)
			Dim text As String = "Observation Time (UT)"
			Dim textSize As SizeF = e.Graphics.MeasureString(text, axisFont)
			e.Graphics.DrawString(text, axisFont, Brushes.Black, (ClientSize.Width - textSize.Width) / 2, ClientSize.Height - textSize.Height - 2)
		End Using
	End Sub
End Class
