' Reads and writes spectrogram annotations as a nine-column CSV file in which every field is
' quoted. The file sits beside its .sps file. Save writes a header row, then one row per
' annotation with times as OLE Automation date numbers and doubles in round-trip form, all in
' invariant culture. Load reads the same column order and skips the header. It drops rows it
' cannot anchor, and any other numeric field that fails to parse falls back to a default.
Imports System.IO
Imports System.Globalization
Imports Microsoft.VisualBasic.FileIO

Public NotInheritable Class AnnotationCsv
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Keeps the folder and base name and swaps the extension for a suffix, so "C:\data\obs.sps"
    ''' becomes "C:\data\obs-Annotations.csv".
    ''' </summary>
    Public Shared Function CompanionPath(spsPath As String) As String
        Return Path.Combine(Path.GetDirectoryName(spsPath), Path.GetFileNameWithoutExtension(spsPath) & "-Annotations.csv")
    End Function

    Public Shared Function Load(filePath As String) As List(Of SpectrogramAnnotation)
        Dim loaded As New List(Of SpectrogramAnnotation)()
        ' A missing file is not an error; it yields an empty list.
        If Not File.Exists(filePath) Then Return loaded

        Using parser = New TextFieldParser(filePath)
            parser.TextFieldType = FieldType.Delimited
            parser.SetDelimiters(",")
            parser.HasFieldsEnclosedInQuotes = True
            ' The first row is always discarded as the header, even if it holds data.
            If Not parser.EndOfData Then parser.ReadFields()

            While Not parser.EndOfData
                Dim fields = parser.ReadFields()
                Dim startTime As Double
                Dim startFrequency As Double
                ' A row is kept only if it has at least nine fields and its start time and start
                ' frequency both parse. Failures in the later numeric fields are ignored, and
                ' those fields stay 0 because TryParse sets its result to 0 on failure.
                If fields IsNot Nothing AndAlso fields.Length >= 9 AndAlso ParseNumber(fields(1), startTime) AndAlso ParseNumber(fields(2), startFrequency) Then
                    Dim stopTime As Double
                    ParseNumber(fields(3), stopTime)
                    Dim stopFrequency As Double
                    ParseNumber(fields(4), stopFrequency)
                    Dim slope As Double
                    ' Unlike the other optional fields, an unparsable slope is stored as -99999
                    ' rather than 0.
                    If Not ParseNumber(fields(5), slope) Then slope = -99999.0R
                    Dim chartNumber As Integer
                    Integer.TryParse(fields(6).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, chartNumber)
                    Dim cml As Double
                    ParseNumber(fields(7), cml)
                    Dim ioPhase As Double
                    ParseNumber(fields(8), ioPhase)

                    ' Date.FromOADate throws for values outside the OLE Automation range, which
                    ' would abort the whole Load. A stop time of 0 or less, including the "0" that
                    ' Save writes for an absent stop time, becomes Nothing.
                    loaded.Add(New SpectrogramAnnotation() With {
                        .Text = fields(0),
                        .StartTime = Date.FromOADate(startTime),
                        .StartFrequencyHz = startFrequency,
                        .StopTime = If(stopTime > 0, New Date?(Date.FromOADate(stopTime)), Nothing),
                        .StopFrequencyHz = stopFrequency,
                        .Slope = slope,
                        .ChartNumber = chartNumber,
                        .Cml = cml,
                        .IoPhase = ioPhase})
                End If
            End While
        End Using
        Return loaded
    End Function

    Public Shared Sub Save(filePath As String, annotations As IEnumerable(Of SpectrogramAnnotation))
        ' The UTF-8 encoding is created without a byte order mark, and any existing file is
        ' overwritten.
        Using writer = New StreamWriter(filePath, False, New Text.UTF8Encoding(False))
            ' The header must keep nine columns in the order Load indexes them.
            writer.WriteLine("""Annotation"",""Start Time"",""Freq 1"",""Stop Time"",""Freq 2"",""Slope"",""Chart #"",""CML"",""Io Phase""")
            For Each annotation In annotations
                ' The "R" format with invariant culture lets Load's invariant parse recover the
                ' same double values.
                writer.WriteLine(String.Join(",",
                                             Quote(annotation.Text),
                                             Quote(annotation.StartTime.ToOADate().ToString("R", CultureInfo.InvariantCulture)),
                                             Quote(annotation.StartFrequencyHz.ToString("R", CultureInfo.InvariantCulture)),
                                             Quote(If(annotation.StopTime.HasValue, annotation.StopTime.Value.ToOADate().ToString("R", CultureInfo.InvariantCulture), "0")),
                                             Quote(annotation.StopFrequencyHz.ToString("R", CultureInfo.InvariantCulture)),
                                             Quote(annotation.Slope.ToString("R", CultureInfo.InvariantCulture)),
                                             Quote(annotation.ChartNumber.ToString(CultureInfo.InvariantCulture)),
                                             Quote(annotation.Cml.ToString("R", CultureInfo.InvariantCulture)),
                                             Quote(annotation.IoPhase.ToString("R", CultureInfo.InvariantCulture))))
            Next
        End Using
    End Sub

    Private Shared Function ParseNumber(value As String, ByRef result As Double) As Boolean
        Return Double.TryParse(value.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, result)
    End Function

    ''' <summary>
    ''' Wraps the value in quotes and doubles any embedded quote, so He said "hi" becomes "He said
    ''' ""hi""". Nothing is written as an empty quoted field.
    ''' </summary>
    Private Shared Function Quote(value As String) As String
        Dim quoteCharacter = """"c
        Return quoteCharacter & (If(value, "")).Replace(CStr(quoteCharacter), quoteCharacter & quoteCharacter) & quoteCharacter
    End Function
End Class
