' Builds a per-channel calibration table from CSV rows of channel, frequency, temperature and raw
' value. Each channel gets a list of raw-to-temperature points sorted by raw value, while the
' channel count and frequency range are tracked. Instances come only from Load. Callers can check
' CompatibilityProblem against an observation before using Temperature, which interpolates
' linearly between neighbouring points and extrapolates beyond the ends.
Imports System.Globalization
Imports System.IO

Public NotInheritable Class CalibrationData
    ''' <summary>
    ''' Key is the raw value and Value the temperature; Load sorts each list by ascending key.
    ''' </summary>
    Private ReadOnly pointsByChannel As New Dictionary(Of Integer, List(Of KeyValuePair(Of Double, Double)))()

    Public ReadOnly Property FilePath As String
    Public Property ChannelCount As Integer
    Public Property LowFrequencyHz As Double
    Public Property HighFrequencyHz As Double

    Private Sub New(path As String)
        FilePath = path
    End Sub

    Public Shared Function Load(path As String) As CalibrationData
        ' FilePath stores the full path, while reading uses the path as given.
        Dim data As New CalibrationData(IO.Path.GetFullPath(path))
        For Each line In File.ReadLines(path)
            Dim fields = line.Split(","c)
            ' Lines with fewer than four fields are skipped, and a header row fails the numeric
            ' parses below.
            If fields.Length < 4 Then Continue For

            Dim channel As Integer
            Dim rawValue As Double
            Dim frequencyHz As Double
            Dim temperature As Double
            ' The field order is channel, frequency, temperature, raw value, which differs from
            ' the declaration order above.
            If Integer.TryParse(fields(0).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, channel) AndAlso
                Double.TryParse(fields(1).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, frequencyHz) AndAlso
                Double.TryParse(fields(2).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, temperature) AndAlso
                Double.TryParse(fields(3).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, rawValue) Then
                Dim channelPoints As List(Of KeyValuePair(Of Double, Double)) = Nothing
                If Not data.pointsByChannel.TryGetValue(channel, channelPoints) Then
                    channelPoints = New List(Of KeyValuePair(Of Double, Double))()
                    data.pointsByChannel(channel) = channelPoints
                End If
                channelPoints.Add(New KeyValuePair(Of Double, Double)(rawValue, temperature))
                ' ChannelCount is the highest channel number plus one, not the number of distinct
                ' channels: channels 0 and 5 give 6.
                data.ChannelCount = Math.Max(data.ChannelCount, channel + 1)
                ' A value of 0 means "not yet set", so the first parsed frequency always
                ' initialises both bounds.
                If data.LowFrequencyHz = 0.0R OrElse frequencyHz < data.LowFrequencyHz Then data.LowFrequencyHz = frequencyHz
                If data.HighFrequencyHz = 0.0R OrElse frequencyHz > data.HighFrequencyHz Then data.HighFrequencyHz = frequencyHz
            End If
        Next

        For Each channelPoints In data.pointsByChannel.Values
            ' Temperature's forward scan depends on this ascending order.
            channelPoints.Sort(Function(left, right) left.Key.CompareTo(right.Key))
        Next

        ' The check runs after parsing, so a file with only unparsable rows throws here.
        If data.pointsByChannel.Count = 0 Then Throw New InvalidDataException("No calibration data rows were found.")
        Return data
    End Function

    ''' <summary>
    ''' Returns an empty string when compatible, otherwise the first mismatch found. Frequencies may
    ''' differ by up to 2 Hz: 1,000,000 against 1,000,003 differs by 3 and is reported.
    ''' </summary>
    Public Function CompatibilityProblem(observationChannels As Integer, observationLowHz As Double, observationHighHz As Double) As String
        If ChannelCount <> observationChannels Then Return $"channel count is {ChannelCount:N0}, but the observation has {observationChannels:N0}"
        If Math.Abs(LowFrequencyHz - observationLowHz) > 2.0R Then Return $"lower frequency is {LowFrequencyHz / 1000000.0R:0.######} MHz, but the observation begins at {observationLowHz / 1000000.0R:0.######} MHz"
        If Math.Abs(HighFrequencyHz - observationHighHz) > 2.0R Then Return $"upper frequency is {HighFrequencyHz / 1000000.0R:0.######} MHz, but the observation ends at {observationHighHz / 1000000.0R:0.######} MHz"
        Return ""
    End Function

    Public Function Temperature(channel As Integer, rawValue As Double) As Double?
        Dim channelPoints As List(Of KeyValuePair(Of Double, Double)) = Nothing
        ' An unknown channel gives Nothing, and a single point gives its temperature for any raw
        ' value.
        If Not pointsByChannel.TryGetValue(channel, channelPoints) OrElse channelPoints.Count = 0 Then Return Nothing

        If channelPoints.Count = 1 Then Return channelPoints(0).Value

        ' Finds the first point from index 1 whose raw value is not below rawValue; its
        ' predecessor becomes the lower point.
        Dim upperIndex = 1
        While upperIndex < channelPoints.Count AndAlso rawValue > channelPoints(upperIndex).Key
            upperIndex += 1
        End While
        ' Past the last point the final segment is reused, so values are extrapolated. With points
        ' (100,20) and (200,30), raw 250 gives fraction 1.5 and 35.
        If upperIndex >= channelPoints.Count Then upperIndex = channelPoints.Count - 1
        Dim lowerIndex = Math.Max(0, upperIndex - 1)
        ' Below the first point the first segment is used, extrapolating downward.
        If rawValue < channelPoints(0).Key Then
            lowerIndex = 0
            upperIndex = 1
        End If

        Dim rawDelta = channelPoints(upperIndex).Key - channelPoints(lowerIndex).Key
        ' Duplicate raw keys would divide by zero, so the lower point's temperature is returned.
        If Math.Abs(rawDelta) < Double.Epsilon Then Return channelPoints(lowerIndex).Value

        ' Raw 150 between (100,20) and (200,30) gives fraction 0.5 and 25.
        Dim fraction = (rawValue - channelPoints(lowerIndex).Key) / rawDelta
        Return channelPoints(lowerIndex).Value + fraction * (channelPoints(upperIndex).Value - channelPoints(lowerIndex).Value)
    End Function
End Class
