' Draws a spectrum trace of unsigned 16-bit levels across a frequency span, with a grid, axis
' labels, an optional shaded central band and a hover readout. Callers supply data through
' SetSpectrum and tune VerticalPercent and OmittedCentralBandwidthHz. Each change invalidates, and
' OnPaint rebuilds the whole picture from the fields. GraphRectangle fixes the plot area from the
' margin constants. Painting and the tooltip hit test both get the shaded band from OmittedRegion
' on that rectangle, so they agree.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Friend Class SpectrumScopeControl
    Inherits Control

    Private values As UInt16()
    Private lowHz As Double, highHz As Double
    ''' <summary>
    ''' maximum is the full-scale level; vertical is a percent zoom that the property keeps within 1
    ''' to 100.
    ''' </summary>
    Private maximum As Integer = 32767, vertical As Integer = 100
    Private omittedBandwidthHz As Double
    ''' <summary>
    ''' (-1, -1) lies left of the plot area, which starts at x = 72, so DrawCursor draws no readout
    ''' until the mouse enters.
    ''' </summary>
    Private cursorPoint As New Point(-1, -1)
    Private ReadOnly regionToolTip As New ToolTip With {.InitialDelay = 250, .ReshowDelay = 100, .AutoPopDelay = 3000}
    ''' <summary>
    ''' Remembers the current tooltip state so SetToolTip runs only when the pointer crosses the
    ''' band edge.
    ''' </summary>
    Private showingOmittedToolTip As Boolean
    ''' <summary>
    ''' Pixel margins around the plot: the left one holds the level labels, the bottom one holds the
    ''' frequency labels and axis title, and the top one holds the cursor readout box.
    ''' </summary>
    Private Const LM As Integer = 72, RM As Integer = 22, TM As Integer = 34, BM As Integer = 52
    Public Sub New()
        DoubleBuffered = True : ResizeRedraw = True
        BackColor = Color.FromArgb(4, 12, 15) : ForeColor = Color.FromArgb(110, 255, 150) : Cursor = Cursors.Cross
    End Sub
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property VerticalPercent As Integer
        Get
            Return vertical
        End Get
        Set(value As Integer)
            ' Lower values shrink DisplayMax: at 50, a half-scale level reaches the top of the
            ' plot.
            vertical = Math.Max(1, Math.Min(100, value)) : Invalidate()
        End Set
    End Property
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property OmittedCentralBandwidthHz As Double
        Get
            Return omittedBandwidthHz
        End Get
        Set(value As Double)
            omittedBandwidthHz = Math.Max(0.0, value) : Invalidate()
        End Set
    End Property
    Public Sub SetSpectrum(newValues As UInt16(), lowFrequency As Double, highFrequency As Double, adcMaximum As Integer)
        ' The array is cloned, so later writes to the caller's buffer do not change the trace
        ' until the next call.
        values = CType(newValues.Clone(), UInt16()) : lowHz = lowFrequency : highHz = highFrequency
        maximum = Math.Max(1, adcMaximum) : Invalidate()
    End Sub
    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        cursorPoint = e.Location
        Dim overOmitted = OmittedRegion(GraphRectangle()).Contains(e.Location)
        If overOmitted <> showingOmittedToolTip Then
            showingOmittedToolTip = overOmitted
            regionToolTip.SetToolTip(Me, If(overOmitted, "Omitted Region", Nothing))
        End If
        Invalidate() : MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        cursorPoint = New Point(-1, -1) : showingOmittedToolTip = False : regionToolTip.SetToolTip(Me, Nothing) : Invalidate() : MyBase.OnMouseLeave(e)
    End Sub
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias : e.Graphics.Clear(BackColor)
        Dim graph = GraphRectangle(), omitted = OmittedRegion(graph)
        If omitted.Width > 0 Then
            Using b As New SolidBrush(Color.FromArgb(35, 170, 190, 135))
                e.Graphics.FillRectangle(b, omitted)
            End Using
        End If
        ' The unit comes from the larger end of the span: a span reaching 1.2e9 Hz gets GHz
        ' labels, anything below gets MHz.
        Dim giga = Math.Max(Math.Abs(lowHz), Math.Abs(highHz)) >= 1000000000.0, unit As Double = If(giga, 1000000000.0, 1000000.0), unitText = If(giga, "GHz", "MHz")
        Using minor As New Pen(Color.FromArgb(35, 65, 68)), major As New Pen(Color.FromArgb(55, 100, 102)), border As New Pen(Color.FromArgb(125, 175, 175)), textBrush As New SolidBrush(Color.FromArgb(175, 205, 205))
            For i = 0 To 10
                Dim x = graph.Left + CInt(graph.Width * i / 10.0), f = ((lowHz + (highHz - lowHz) * i / 10.0) / unit).ToString("0.###"), sz = e.Graphics.MeasureString(f, Font)
                e.Graphics.DrawLine(If(i Mod 5 = 0, major, minor), x, graph.Top, x, graph.Bottom) : e.Graphics.DrawString(f, Font, textBrush, x - sz.Width / 2.0F, graph.Bottom + 8)
            Next
            For j = 0 To 8
                Dim y = graph.Bottom - CInt(graph.Height * j / 8.0), v = CInt(DisplayMax() * j / 8.0).ToString("N0"), sz = e.Graphics.MeasureString(v, Font)
                e.Graphics.DrawLine(If(j Mod 4 = 0, major, minor), graph.Left, y, graph.Right, y) : e.Graphics.DrawString(v, Font, textBrush, graph.Left - sz.Width - 9.0F, y - sz.Height / 2.0F)
            Next
            e.Graphics.DrawRectangle(border, graph)
            Dim axis = "Frequency (" & unitText & ")", az = e.Graphics.MeasureString(axis, Font) : e.Graphics.DrawString(axis, Font, textBrush, graph.Left + (graph.Width - az.Width) / 2.0F, Height - RM)
        End Using
        If values IsNot Nothing AndAlso values.Length > 1 Then
            ' The point count is capped at twice the plot width: 4096 bins over 500 pixels gives
            ' 1000 points. Each point takes the single bin at its rounded proportional index.
            Dim pts(0 To Math.Min(values.Length, graph.Width * 2) - 1) As PointF
            For i = 0 To pts.Length - 1
                Dim idx = CInt(i * (values.Length - 1) / CDbl(Math.Max(1, pts.Length - 1)))
                ' Levels are scaled by DisplayMax and capped at 1, so zoomed peaks flatten at the
                ' top edge instead of leaving the plot.
                pts(i) = New PointF(graph.Left + CSng(i * graph.Width / CDbl(Math.Max(1, pts.Length - 1))), graph.Bottom - CSng(Math.Min(1.0, values(idx) / DisplayMax()) * graph.Height))
            Next
            ' A wide translucent stroke under a thin opaque one gives the trace a glow.
            Using wide As New Pen(Color.FromArgb(65, 80, 255, 120), 5), core As New Pen(Color.FromArgb(255, 170, 255, 120), 1.6F)
                e.Graphics.DrawLines(wide, pts) : e.Graphics.DrawLines(core, pts)
            End Using
        End If
        DrawCursor(e.Graphics, graph)
    End Sub
    Private Sub DrawCursor(g As Graphics, graph As Rectangle)
        If values Is Nothing OrElse values.Length = 0 OrElse Not graph.Contains(cursorPoint) Then Return
        ' ratio runs from 0 to 1 across the plot. The bin index is rounded and clamped, so the
        ' right edge maps to the last bin.
        Dim ratio = CDbl(cursorPoint.X - graph.Left) / graph.Width, idx = Math.Max(0, Math.Min(values.Length - 1, CInt(ratio * (values.Length - 1))))
        Using p As New Pen(Color.FromArgb(125, 220, 230, 180)) With {.DashStyle = DashStyle.Dot}, b As New SolidBrush(Color.FromArgb(235, 240, 220)), fill As New SolidBrush(Color.FromArgb(205, 8, 18, 20))
            g.DrawLine(p, cursorPoint.X, graph.Top, cursorPoint.X, graph.Bottom)
            ' The readout box is right-aligned above the plot, inside the top margin.
            Dim info = $"{FormatFrequency(lowHz + ratio * (highHz - lowHz))}   Level {values(idx):N0}", sz = g.MeasureString(info, Font), r As New RectangleF(graph.Right - sz.Width - 12, 5, sz.Width + 10, sz.Height + 5)
            g.FillRectangle(fill, r) : g.DrawString(info, Font, b, r.Left + 5, r.Top + 2)
        End Using
    End Sub
    Private Function DisplayMax() As Double
        ' With maximum 32767 and vertical 25, levels scale against 8191.75; the floor of 1
        ' prevents division by zero.
        Return Math.Max(1.0, maximum * vertical / 100.0)
    End Function
    Private Function GraphRectangle() As Rectangle
        Return New Rectangle(LM, TM, Math.Max(1, Width - LM - RM), Math.Max(1, Height - TM - BM))
    End Function
    Private Function OmittedRegion(graph As Rectangle) As Rectangle
        Dim span = highHz - lowHz
        If omittedBandwidthHz <= 0 OrElse span <= 0 Then Return Rectangle.Empty
        ' The band is at least 1 pixel and at most the full width. For a 600-pixel plot, a 2 MHz
        ' span and 200 kHz omitted, it is 60 pixels wide, starting 270 pixels in.
        Dim regionWidth = Math.Min(graph.Width, Math.Max(1, CInt(graph.Width * omittedBandwidthHz / span)))
        Return New Rectangle(graph.Left + (graph.Width - regionWidth) \ 2, graph.Top, regionWidth, graph.Height)
    End Function
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The control owns the tooltip, so it releases it here.
        If disposing Then regionToolTip.Dispose()
        MyBase.Dispose(disposing)
    End Sub
    Private Shared Function FormatFrequency(v As Double) As String
        ' Unlike the axis labels, the readout never switches to GHz: 1.5e9 Hz prints as "1500
        ' MHz".
        If Math.Abs(v) >= 1000000.0 Then
            Return (v / 1000000.0).ToString("0.###") & " MHz"
        ElseIf Math.Abs(v) >= 1000.0 Then
            Return (v / 1000.0).ToString("0.###") & " kHz"
        Else
            Return v.ToString("0") & " Hz"
        End If
    End Function
End Class
