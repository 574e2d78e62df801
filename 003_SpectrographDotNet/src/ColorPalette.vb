Imports System.Globalization
Imports System.IO

''' <summary>
''' The palette the chart maps raw values onto. A colour file is plain text, one colour a line as
''' "red, green, blue" (0 to 255, commas or spaces between); blank lines are skipped. The first
''' line is the colour of 0 and the last the colour of the declared maximum.
''' </summary>
Public NotInheritable Class ColorPalette

	Private Shared argbTable As Integer()

	''' <summary>The palette shipped beside the program.</summary>
	Public Shared ReadOnly Property DefaultFilePath As String
		Get
			Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DefaultColors.txt")
		End Get
	End Property

	''' <summary>Makes the file's colours the palette; a blank path loads the default file.</summary>
	Public Shared Sub Load(filePath As String)
		argbTable = ColorsFromFile(filePath).Select(Function(entry) entry.ToArgb()).ToArray()
	End Sub

	Public Shared Function ColorsFromFile(filePath As String) As Color()
		If String.IsNullOrWhiteSpace(filePath) Then filePath = DefaultFilePath
		Dim colors As New List(Of Color)
		Dim lineNumber = 0
		For Each colorLine In File.ReadLines(filePath)
			lineNumber += 1
			Dim parts = colorLine.Split({","c, " "c, ";"c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
			If parts.Length = 0 Then Continue For
			Dim red, green, blue As Integer
			If parts.Length <> 3 OrElse Not Integer.TryParse(parts(0), NumberStyles.Integer, CultureInfo.InvariantCulture, red) OrElse
			   Not Integer.TryParse(parts(1), NumberStyles.Integer, CultureInfo.InvariantCulture, green) OrElse
			   Not Integer.TryParse(parts(2), NumberStyles.Integer, CultureInfo.InvariantCulture, blue) OrElse
			   Math.Min(red, Math.Min(green, blue)) < 0 OrElse Math.Max(red, Math.Max(green, blue)) > 255 Then
				Throw New InvalidDataException($"{filePath}, line {lineNumber}: expected red, green, blue from 0 to 255.")
			End If
			colors.Add(Color.FromArgb(red, green, blue))
		Next
		If colors.Count = 0 Then Throw New InvalidDataException($"{filePath} holds no colours.")
		Return colors.ToArray()
	End Function

	''' <summary>
	''' Opaque colour of value on a 0..declaredMaximum scale: the nearest palette entry, the last
	''' one at or above the maximum. Before any Load the default file is loaded.
	''' </summary>
	Public Shared Function Argb(value As UShort, declaredMaximum As Double) As Integer
		Dim table = argbTable
		If table Is Nothing Then Load(DefaultFilePath) : table = argbTable
		Dim last = table.Length - 1
		Dim position = value / declaredMaximum * last
		If position >= last Then Return table(last)
		If position > 0 Then Return table(CInt(position))
		Return table(0)
	End Function
End Class
