Imports System.Runtime.InteropServices

''' <summary>
''' Chart surface in the manner of a VB6 PictureBox with a user scale. Scale sets the logical
''' area that the whole canvas covers (X in sweeps or live columns, Y in MHz with the high end on
''' top); the view is the part of that area stretched, pixel by pixel, over the client. A left
''' drag zooms to the rubber band; Escape or a double-click returns to the full area. The canvas
''' is drawn first and Paint is raised afterwards, so the owner's Paint handlers draw on top.
''' </summary>
Public Class VB6PictureBox
	Inherits Control

	''' <summary>Mouse move in logical units; button and shift carry VB6's bit masks.</summary>
	Public Event ScaledMouseMove(button As Integer, shift As Integer, x As Single, y As Single)
	''' <summary>Raised on a zoom, the full view and SetHorizontalLogicalView, in VB6's Scale order.</summary>
	Public Event ViewChanged(left As Single, top As Single, right As Single, bottom As Single)
	Public Event InteractionCanceled()

	''' <summary>While True, a left drag draws a rubber band and zooms to it on release.</summary>
	Public Property ZoomSelectionEnabled As Boolean = True
	''' <summary>Live display: the canvas widens with the control, its content kept right-aligned.</summary>
	Public Property ExpandCanvasHorizontally As Boolean

	' The canvas is a plain pixel array, so a live scroll is one array copy.
	Private pixels As Integer() = {}
	Private canvasWidth, canvasHeight As Integer
	' Both rectangles keep VB6's orientation: Y is the top value and Height runs to the bottom one,
	' so Height is negative when the top is the high frequency.
	Private area As New RectangleF(0, 0, 1, 1)
	Private view As New RectangleF(0, 0, 1, 1)
	' The view resampled to the client, rebuilt only after the canvas, view or size changed.
	Private viewImage As Bitmap
	Private viewPixels As Integer()
	Private viewStale As Boolean = True
	Private banding As Boolean
	Private bandStart, bandEnd As Point

	Public Sub New()
		MyBase.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
		BackColor = Color.Black
	End Sub

	''' <summary>Sets the logical area (left, top, right, bottom) and shows all of it.</summary>
	Public Overloads Sub Scale(x1 As Single, y1 As Single, x2 As Single, y2 As Single)
		area = RectangleF.FromLTRB(x1, y1, x2, y2)
		view = area
		Redraw()
	End Sub

	''' <summary>Copies the bitmap (the caller keeps and disposes its own) as the new canvas.</summary>
	Public Sub SetCanvas(bitmap As Bitmap, keepView As Boolean)
		canvasWidth = bitmap.Width
		canvasHeight = bitmap.Height
		pixels = New Integer(canvasWidth * canvasHeight - 1) {}
		Dim bits = bitmap.LockBits(New Rectangle(0, 0, canvasWidth, canvasHeight), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
		For row = 0 To canvasHeight - 1
			Marshal.Copy(IntPtr.Add(bits.Scan0, row * bits.Stride), pixels, row * canvasWidth, canvasWidth)
		Next
		bitmap.UnlockBits(bits)
		If Not keepView Then view = area
		Redraw()
	End Sub

	''' <summary>Shifts the canvas one pixel left and draws the column (1 pixel wide) at the right edge.</summary>
	Public Sub ScrollLeftAndAppendColumn(column As Bitmap)
		If canvasWidth = 0 Then Return
		If ExpandCanvasHorizontally Then WidenCanvas()
		' One copy shifts every row; each row's first pixel lands on the previous row's last pixel,
		' which the new column overwrites.
		Array.Copy(pixels, 1, pixels, 0, pixels.Length - 1)
		Dim bits = column.LockBits(New Rectangle(0, 0, 1, column.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
		For row = 0 To canvasHeight - 1
			pixels(row * canvasWidth + canvasWidth - 1) = Marshal.ReadInt32(bits.Scan0, (row * column.Height \ canvasHeight) * bits.Stride)
		Next
		column.UnlockBits(bits)
		Redraw()
	End Sub

	''' <summary>The visible logical rectangle, normalised: Top is the low end, Bottom the high end.</summary>
	Public Function CurrentLogicalView() As RectangleF
		Return RectangleF.FromLTRB(Math.Min(view.Left, view.Right), Math.Min(view.Top, view.Bottom), Math.Max(view.Left, view.Right), Math.Max(view.Top, view.Bottom))
	End Function

	Public Function LogicalToClientPoint(x As Single, y As Single) As PointF
		Return New PointF((x - view.X) / view.Width * ClientSize.Width, (y - view.Y) / view.Height * ClientSize.Height)
	End Function

	Public Function PointToLogical(point As Point) As PointF
		Return New PointF(view.X + point.X / Math.Max(1, ClientSize.Width) * view.Width, view.Y + point.Y / Math.Max(1, ClientSize.Height) * view.Height)
	End Function

	''' <summary>Shows logical X from first to last, keeping the vertical view.</summary>
	Public Sub SetHorizontalLogicalView(first As Single, last As Single)
		SetView(New RectangleF(first, view.Y, last - first, view.Height))
	End Sub

	''' <summary>A new bitmap, the client's size, of the canvas as shown (without the Paint overlays).</summary>
	Public Function CreateViewImage() As Bitmap
		If canvasWidth = 0 Then Return Nothing
		Dim image As New Bitmap(Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height), Imaging.PixelFormat.Format32bppRgb)
		CopyPixels(CurrentViewPixels(), image)
		Return image
	End Function

	''' <summary>Draws the canvas under the client rectangle with its colours inverted.</summary>
	Public Sub DrawInvertedClientRectangle(graphics As Drawing.Graphics, rectangle As Rectangle)
		rectangle.Intersect(ClientRectangle)
		If rectangle.Width <= 0 OrElse rectangle.Height <= 0 Then Return
		Dim source = CurrentViewPixels(), values(rectangle.Width * rectangle.Height - 1) As Integer
		For y = 0 To rectangle.Height - 1
			For x = 0 To rectangle.Width - 1
				values(y * rectangle.Width + x) = source((rectangle.Y + y) * viewImage.Width + rectangle.X + x) Xor &HFFFFFF
			Next
		Next
		Using part As New Bitmap(rectangle.Width, rectangle.Height, Imaging.PixelFormat.Format32bppRgb)
			CopyPixels(values, part)
			graphics.DrawImageUnscaled(part, rectangle.Location)
		End Using
	End Sub

	Private Sub SetView(value As RectangleF)
		view = value
		Redraw()
		RaiseEvent ViewChanged(view.Left, view.Top, view.Right, view.Bottom)
	End Sub

	Private Sub Redraw()
		viewStale = True
		Invalidate()
	End Sub

	''' <summary>
	''' Widens the canvas to the client, content right-aligned; the logical area grows to the left
	''' at the same units per pixel, so what is drawn keeps its logical place.
	''' </summary>
	Private Sub WidenCanvas()
		If canvasWidth = 0 OrElse ClientSize.Width <= canvasWidth Then Return
		Dim oldPixels = pixels, oldWidth = canvasWidth
		canvasWidth = ClientSize.Width
		pixels = New Integer(canvasWidth * canvasHeight - 1) {}
		For row = 0 To canvasHeight - 1
			Array.Copy(oldPixels, row * oldWidth, pixels, row * canvasWidth + canvasWidth - oldWidth, oldWidth)
		Next
		Dim unitsPerPixel = area.Width / oldWidth
		Dim wasFull = view = area
		area = New RectangleF(area.X - (canvasWidth - oldWidth) * unitsPerPixel, area.Y, canvasWidth * unitsPerPixel, area.Height)
		If wasFull Then view = area
		Redraw()
	End Sub

	''' <summary>
	''' The client's pixels: each takes the canvas pixel under its centre (nearest neighbour, as
	''' StretchBlt did), or the back colour outside the canvas.
	''' </summary>
	Private Function CurrentViewPixels() As Integer()
		Dim width = Math.Max(1, ClientSize.Width), height = Math.Max(1, ClientSize.Height)
		If Not viewStale AndAlso viewImage IsNot Nothing AndAlso viewImage.Size = New Size(width, height) Then Return viewPixels
		If viewImage Is Nothing OrElse viewImage.Size <> New Size(width, height) Then
			viewImage?.Dispose()
			viewImage = New Bitmap(width, height, Imaging.PixelFormat.Format32bppRgb)
			viewPixels = New Integer(width * height - 1) {}
		End If
		Dim columns = SourceIndexes(width, view.X, view.Width, area.X, area.Width, canvasWidth)
		Dim rows = SourceIndexes(height, view.Y, view.Height, area.Y, area.Height, canvasHeight)
		Dim back = BackColor.ToArgb()
		For y = 0 To height - 1
			For x = 0 To width - 1
				viewPixels(y * width + x) = If(rows(y) < 0 OrElse columns(x) < 0, back, pixels(rows(y) * canvasWidth + columns(x)))
			Next
		Next
		CopyPixels(viewPixels, viewImage)
		viewStale = False
		Return viewPixels
	End Function

	Private Shared Function SourceIndexes(count As Integer, viewStart As Single, viewSpan As Single, areaStart As Single, areaSpan As Single, size As Integer) As Integer()
		Dim indexes(count - 1) As Integer
		For index = 0 To count - 1
			Dim source = Math.Floor((viewStart + (index + 0.5) / count * viewSpan - areaStart) / areaSpan * size)
			' An empty area gives NaN, which fails the test and shows the back colour.
			indexes(index) = If(source >= 0 AndAlso source < size, CInt(source), -1)
		Next
		Return indexes
	End Function

	Private Shared Sub CopyPixels(values As Integer(), bitmap As Bitmap)
		Dim bits = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppRgb)
		For row = 0 To bitmap.Height - 1
			Marshal.Copy(values, row * bitmap.Width, IntPtr.Add(bits.Scan0, row * bits.Stride), bitmap.Width)
		Next
		bitmap.UnlockBits(bits)
	End Sub

	Protected Overrides Sub OnPaint(e As PaintEventArgs)
		CurrentViewPixels()
		e.Graphics.DrawImageUnscaled(viewImage, 0, 0)
		MyBase.OnPaint(e)
		If banding Then
			Using pen As New Pen(Color.White) With {.DashStyle = Drawing2D.DashStyle.Dash}
				e.Graphics.DrawRectangle(pen, BandRectangle())
			End Using
		End If
	End Sub

	Protected Overrides Sub OnResize(e As EventArgs)
		MyBase.OnResize(e)
		If ExpandCanvasHorizontally Then WidenCanvas()
		viewStale = True
	End Sub

	Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
		Focus()
		' The owner's MouseDown handlers run first and may switch zoom selection off.
		MyBase.OnMouseDown(e)
		If e.Button <> MouseButtons.Left OrElse Not ZoomSelectionEnabled OrElse canvasWidth = 0 Then Return
		banding = True
		bandStart = e.Location
		bandEnd = e.Location
	End Sub

	Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
		MyBase.OnMouseMove(e)
		Dim logical = PointToLogical(e.Location)
		' MouseButtons and Keys hold VB6's masks 20 and 16 bits up (left 1, right 2, middle 4; shift 1, ctrl 2, alt 4).
		RaiseEvent ScaledMouseMove(CInt(e.Button) >> 20, CInt(ModifierKeys) >> 16, logical.X, logical.Y)
		If Not banding Then Return
		bandEnd = New Point(Math.Max(0, Math.Min(ClientSize.Width - 1, e.X)), Math.Max(0, Math.Min(ClientSize.Height - 1, e.Y)))
		Invalidate()
	End Sub

	Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
		MyBase.OnMouseUp(e)
		If Not banding OrElse e.Button <> MouseButtons.Left Then Return
		banding = False
		Invalidate()
		Dim band = BandRectangle()
		' A click or a sliver is no selection.
		If Not ZoomSelectionEnabled OrElse band.Width < 3 OrElse band.Height < 3 Then Return
		Dim topLeft = PointToLogical(band.Location), bottomRight = PointToLogical(New Point(band.Right, band.Bottom))
		SetView(RectangleF.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y))
	End Sub

	Protected Overrides Sub OnDoubleClick(e As EventArgs)
		MyBase.OnDoubleClick(e)
		SetView(area)
	End Sub

	Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
		Return keyData = Keys.Escape OrElse MyBase.IsInputKey(keyData)
	End Function

	''' <summary>
	''' Escape cancels a running interaction (a rubber band, or the owner's while it has zoom
	''' selection off); otherwise it returns to the full view.
	''' </summary>
	Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
		MyBase.OnKeyDown(e)
		If e.KeyCode <> Keys.Escape Then Return
		Dim interacting = banding OrElse Not ZoomSelectionEnabled
		banding = False
		RaiseEvent InteractionCanceled()
		If interacting Then Invalidate() Else SetView(area)
	End Sub

	Private Function BandRectangle() As Rectangle
		Return Rectangle.FromLTRB(Math.Min(bandStart.X, bandEnd.X), Math.Min(bandStart.Y, bandEnd.Y), Math.Max(bandStart.X, bandEnd.X), Math.Max(bandStart.Y, bandEnd.Y))
	End Function

	Protected Overrides Sub Dispose(disposing As Boolean)
		If disposing Then viewImage?.Dispose()
		MyBase.Dispose(disposing)
	End Sub
End Class
