' Shows a read-only, monospaced text report for one loaded recording: header fields, derived
' timing figures, the free-form notes and each metadata entry on its own line. The notes are cut
' at the "*[[" marker that opens the metadata block. The metadata string is split on the character
' 255 separator, and each piece becomes "NAME = value" by prefix matching against a list of known
' keys. The report can be copied to the clipboard, and Esc or the Close button closes the form.
Imports System.Globalization
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Scrollable metadata form that lists the currently loaded SPS file's metadata.
''' </summary>
Partial Public NotInheritable Class MetadataForm

    ''' <summary>
    ''' Matched with StartsWith in this order, so the first key that prefixes an entry wins.
    ''' CLOCKMSG has no digit because FormatMetadataEntry reads the number that follows it.
    ''' </summary>
    Private Shared ReadOnly MetadataKeys() As String =
        {"CORRECTIONFILENAME", "ANTENNAPOLARIZATION0", "ANTENNAPOLARIZATION1", "ANTENNAAZIMUTH", "ANTENNAELEVATION",
         "METADATAVERSION", "DUALSPECFILE", "RECEIVERNAME", "ANTENNATYPE", "COLOROFFSET0", "COLOROFFSET1", "COLORGAIN0",
         "COLORGAIN1", "COLORFILE", "CLOCKMSG", "ADCRES", "SWEEPS", "STEPS", "EMAIL", "LOWF", "HIF", "RCVR"}

    Public Sub New(info As SpsFile)
        Text = "SPS Metadata — " & IO.Path.GetFileName(info.FilePath)
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(620, 460)
        Size = New Size(780, 680)
        ShowInTaskbar = False

        report.Multiline = True
        report.ReadOnly = True
        report.ScrollBars = ScrollBars.Both
        report.WordWrap = False
        report.Dock = DockStyle.Fill
        report.Font = New Font("Consolas", 10)
        report.BackColor = SystemColors.Window
        report.Text = BuildReport(info)
        report.Select(0, 0) ' Keep caret at top

        ' Bottom action bar: Copy to Clipboard (left of Close, bottom-right) and Close.
        Dim copyButton As New Button With {.Text = "Copy to Clipboard", .AutoSize = True}
        AddHandler copyButton.Click, Sub() If report.TextLength > 0 Then Clipboard.SetText(report.Text)
        Dim closeButton As New Button With {.Text = "Close", .AutoSize = True}
        AddHandler closeButton.Click, Sub() Close()

        ' Dock the button bar at the bottom; right-to-left flow keeps the buttons at the right.
        Dim buttonBar As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .Height = 46,
            .FlowDirection = FlowDirection.RightToLeft,
            .Padding = New Padding(6),
            .WrapContents = False
        }
        buttonBar.Controls.Add(closeButton)       ' RightToLeft flow places the first-added control at the right edge
        buttonBar.Controls.Add(copyButton)

        Controls.Add(report)
        Controls.Add(buttonBar)
        ' Makes the Esc key close the form through the same button.
        CancelButton = closeButton
    End Sub

    ''' <summary>
    ''' The period divides the duration by SweepCount minus 1, the gaps between sweeps. For example,
    ''' 101 sweeps spanning 50 s give 0.5 s and 2 samples per second. Either figure is 0 when there
    ''' is no gap or no positive duration, which avoids dividing by zero.
    ''' </summary>
    Private Shared Function BuildReport(info As SpsFile) As String
        Dim duration = info.Header.FinishTime - info.Header.StartTime
        Dim durationSeconds = Math.Max(0.0, duration.TotalSeconds)
        Dim samples = Math.Max(0L, info.SweepCount - 1)
        Dim samplePeriod = If(samples > 0 AndAlso durationSeconds > 0, durationSeconds / samples, 0.0)
        Dim samplesPerSecond = If(durationSeconds > 0, samples / durationSeconds, 0.0)

        Dim output As New StringBuilder
        AddLine(output, "File", IO.Path.GetFileName(info.FilePath))
        AddLine(output, "Folder", IO.Path.GetDirectoryName(info.FilePath))
        AddLine(output, "SPS version", info.Header.Version)
        AddLine(output, "Start time (UTC)", FormatTime(info.Header.StartTime))
        AddLine(output, "Stop time (UTC)", FormatTime(info.Header.FinishTime))
        AddLine(output, "Duration", duration.ToString("c", CultureInfo.InvariantCulture))
        AddLine(output, "Sweeps", info.SweepCount.ToString("N0"))
        AddLine(output, "Sample period", samplePeriod.ToString("0.########", CultureInfo.InvariantCulture) & " s")
        AddLine(output, "Samples/second", samplesPerSecond.ToString("0.########", CultureInfo.InvariantCulture))
        AddLine(output, "Channels", info.Header.Channels.ToString(CultureInfo.InvariantCulture))
        AddLine(output, "Receivers", info.ReceiverCount.ToString(CultureInfo.InvariantCulture))
        ' Frequencies are held in Hz and shown in MHz, e.g. 10000000 and 30000000 show as "10 to
        ' 30 MHz".
        AddLine(output, "Frequency range", String.Format("{0:0.######} to {1:0.######} MHz", info.LowFrequencyHz / 1000000.0R, info.HighFrequencyHz / 1000000.0R))
        AddLine(output, "ADC maximum", info.AdcResolution.ToString(CultureInfo.InvariantCulture))
        AddLine(output, "Receiver/source", info.Header.Source)
        AddLine(output, "Observer/identity", info.Header.Author)
        AddLine(output, "Observatory", info.Header.LocalName)
        AddLine(output, "Location", info.Header.Location)
        AddLine(output, "Latitude", info.Header.Latitude.ToString("0.######", CultureInfo.InvariantCulture))
        AddLine(output, "Longitude", info.Header.Longitude.ToString("0.######", CultureInfo.InvariantCulture))
        AddLine(output, "Header time zone", FormatOffset(info.Header.TimeZoneMinutes))
        output.AppendLine().AppendLine("NOTES").AppendLine(New String("-"c, 72))
        ' Everything before "*[[" is the free text; without the marker the whole notes string is
        ' shown.
        Dim metadataStart = info.Notes.IndexOf("*[[", StringComparison.Ordinal)
        output.AppendLine(If(metadataStart >= 0, info.Notes.Substring(0, metadataStart).Trim(), info.Notes.Trim()))
        output.AppendLine().AppendLine("METADATA").AppendLine(New String("-"c, 72))
        ' Entries are separated by ChrW(255); padding spaces are trimmed and empty pieces are
        ' skipped.
        For Each entry In info.Metadata.Split(ChrW(255))
            Dim value = entry.Trim()
            If value.Length > 0 Then output.AppendLine(FormatMetadataEntry(value))
        Next
        Return output.ToString()
    End Function

    ''' <summary>
    ''' For a known key the value is the rest of the entry after the key, with one optional leading
    ''' "=" dropped. For example, "LOWF10000000" gives "LOWF = 10000000" and "RCVR11" gives "RCVR =
    ''' RX888". After CLOCKMSG the digits join the name, so "CLOCKMSG2text" gives "CLOCKMSG2 =
    ''' text". The bare "Logged Using UT" entry becomes "= True", and an entry matching no key, such
    ''' as one starting with BANNER0, is shown whole followed by " = ".
    ''' </summary>
    Private Shared Function FormatMetadataEntry(entry As String) As String
        If entry.Equals("Logged Using UT", StringComparison.OrdinalIgnoreCase) Then Return "Logged Using UT = True"
        For Each key In MetadataKeys
            If entry.StartsWith(key, StringComparison.OrdinalIgnoreCase) Then
                Dim name = key
                If key = "CLOCKMSG" Then
                    Dim suffix = 0
                    While key.Length + suffix < entry.Length AndAlso Char.IsDigit(entry.Chars(key.Length + suffix))
                        suffix += 1
                    End While
                    name = entry.Substring(0, key.Length + suffix)
                End If
                Dim value = entry.Substring(name.Length).Trim()
                If value.StartsWith("=", StringComparison.Ordinal) Then value = value.Substring(1).Trim()
                Dim receiverNumber As Integer
                ' Only a RCVR value that parses as an integer is replaced by a receiver name;
                ' anything else is shown as stored.
                If name.Equals("RCVR", StringComparison.OrdinalIgnoreCase) AndAlso
                   Integer.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, receiverNumber) Then
                    value = ReceiverName(receiverNumber)
                End If
                Return name & " = " & value
            End If
        Next
        Return entry & " = "
    End Function

    ''' <summary>
    ''' Maps receiver codes to display names; -1 and any code outside 0 to 11 give "Undefined".
    ''' </summary>
    Private Shared Function ReceiverName(receiverNumber As Integer) As String
        Select Case receiverNumber
            Case -1 : Return "Undefined"
            Case 0 : Return "FS200"
            Case 1 : Return "FSX 10 bit"
            Case 2 : Return "SDR-14"
            Case 3 : Return "eCallisto"
            Case 4 : Return "Spectra Cyber"
            Case 5 : Return "DPS"
            Case 6 : Return "FSX-12 bit"
            Case 7 : Return "Network Stream or RTL Bridge"
            Case 8 : Return "FSX-12 Bit (switching)"
            Case 9 : Return "RTL Wide Spectrum"
            Case 10 : Return "SDRPlay"
            Case 11 : Return "RX888"
            Case Else : Return "Undefined"
        End Select
    End Function

    ''' <summary>
    ''' Labels are padded to 22 characters so values line up in the monospaced font; a Nothing value
    ''' leaves just the label.
    ''' </summary>
    Private Shared Sub AddLine(output As StringBuilder, label As String, value As String)
        output.Append(label.PadRight(22)).AppendLine(If(value, ""))
    End Sub

    Private Shared Function FormatTime(value As Date) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Formats minutes as UTC±hh:mm, e.g. -330 gives "UTC-05:30" and 0 gives "UTC+00:00". Widening
    ''' to Integer before Math.Abs keeps -32768 from overflowing Int16.
    ''' </summary>
    Private Shared Function FormatOffset(minutes As Short) As String
        Dim sign = If(minutes < 0, "-", "+")
        Dim absolute = Math.Abs(CInt(minutes))
        Return String.Format("UTC{0}{1:00}:{2:00}", sign, absolute \ 60, absolute Mod 60)
    End Function
End Class
