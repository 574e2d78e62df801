Imports System.IO
Imports System.Text
Imports System.Threading
Imports SpectrographDotNet

''' <summary>
''' One test per file job of the spectrograph's window (export, import, crop, images, annotations,
''' scope, navigation, normalization, calibration), run as its user would on SPS files written by
''' the program's own LiveSpsRecorder, with the written files checked themselves.
''' </summary>
Public Class FileJobTests

    <Fact>
    Public Sub ExportFitsWritesAFileThatFitsverifyPasses()
        ' The FITS file is written beside the SPS file under the same name.
        Dim spsPath = Ui.WriteSps(2), fitsPath = Path.ChangeExtension(spsPath, ".fits")
        Using form = Chart.Open(spsPath)
            ' Answering runs the menu item and answers the file dialog it opens with the chosen
            ' path.
            Ui.Answering(Sub() Ui.Menu(form, "File", "Export SPS to FITS"), Sub(window) Ui.ChooseFile(window, fitsPath))
            ' The export ends asynchronously, so the status line is polled until the completion
            ' message names the file.
            Ui.WaitFor(Function() Chart.Status(form) = "FITS export complete: " & Path.GetFileName(fitsPath))
        End Using
        ' fitsverify checks the blank-filled header blocks and the 8-character XTENSION value.
        Dim verify = Process.Start(New ProcessStartInfo("fitsverify", "-q " & fitsPath) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' All output is read before WaitForExit so that a full pipe cannot block the child
        ' process.
        Dim report = verify.StandardOutput.ReadToEnd()
        verify.WaitForExit()
        Assert.StartsWith("verification OK", report)
        Dim text = Encoding.ASCII.GetString(File.ReadAllBytes(fitsPath))
        ' The INSTRUME card carries the receiver name of default options, as the test writes its
        ' SPS files with defaults.
        Assert.Contains("INSTRUME= '" & New SpectrographOptions().ReceiverName & "'", text)
        ' With two receivers, the second spectrum goes into its own extension.
        Assert.Contains("EXTNAME = 'SPECTRUM2'", text)
    End Sub

    <Fact>
    Public Sub OpenFitsShowsTheSameSweepsAndUtcTimesInAnyTimeZone()
        ' WriteSps(2) gives a two-receiver file with 600 sweeps of 200 channels.
        Dim info = SpsFileReader.Inspect(Ui.WriteSps(2))
        Dim fitsPath = Path.ChangeExtension(info.FilePath, ".fits")
        FitsFileExporter.Export(info, fitsPath, Nothing, CancellationToken.None)
        ' An input that is no FITS file leaves a file already at the output path alone.
        Assert.ThrowsAny(Of Exception)(Sub() FitsFileImporter.ConvertToSps(info.FilePath, fitsPath, Nothing, CancellationToken.None))
        ' The failed conversion must have left that existing file in place.
        Assert.True(File.Exists(fitsPath))
        ' A machine west of Greenwich must not shift the UTC times of the FITS header.
        Dim zone = Environment.GetEnvironmentVariable("TZ")
        ' ClearCachedData makes TimeZoneInfo.Local read the new TZ value.
        Environment.SetEnvironmentVariable("TZ", "America/New_York") : TimeZoneInfo.ClearCachedData()
        Try
            Using form = Ui.Open()
                Ui.Answering(Sub() Ui.Menu(form, "File", "Open FITS"), Sub(window) Ui.ChooseFile(window, fitsPath))
                ' The load runs in the background, so the private currentFile field is polled
                ' until it is set.
                Ui.WaitFor(Function() Ui.Field(Of SpsFile)(form, "currentFile") IsNot Nothing)
                Dim loaded = Ui.Field(Of SpsFile)(form, "currentFile")
                ' The loaded file remembers the FITS path it came from, not a converted SPS path.
                Assert.Equal(fitsPath, loaded.OriginalFilePath)
                Assert.Equal((600L, 200, 2), (loaded.SweepCount, loaded.Header.Channels, loaded.ReceiverCount))
                ' Start and finish times must match the SPS header to within 1 ms despite the time
                ' zone.
                Assert.InRange((loaded.Header.StartTime - info.Header.StartTime).TotalMilliseconds, -1, 1)
                Assert.InRange((loaded.Header.FinishTime - info.Header.FinishTime).TotalMilliseconds, -1, 1)
                ' The first, middle and last sweeps are compared whole with the source file.
                For Each sweep In {0, 300, 599}
                    Assert.Equal(SpsFileReader.ReadSweep(info, sweep), SpsFileReader.ReadSweep(loaded, sweep))
                Next
                Assert.Contains("Loaded FITS file: " & fitsPath, Ui.LogText())
            End Using
        Finally
            ' TZ is restored even after a failed assertion; the cache is cleared again so later
            ' tests see the machine's own zone.
            Environment.SetEnvironmentVariable("TZ", zone) : TimeZoneInfo.ClearCachedData()
        End Try
    End Sub

    <Fact>
    Public Sub ExportCsvWritesEachChosenOption()
        Dim spsPath = Ui.WriteSps(2)
        Dim info = SpsFileReader.Inspect(spsPath)
        Using form = Chart.Open(spsPath)
            Dim lines = Chart.ExportCsv(form, Sub(dialog)
                                                  ' The dialog's controls are reached by their private
                                                  ' field names, so renaming a field breaks these
                                                  ' tests.
                                                  Ui.Field(Of ComboBox)(dialog, "delimiterChoice").SelectedItem = "Semicolon"
                                                  Ui.Field(Of ComboBox)(dialog, "timestampChoice").SelectedItem = "Unix seconds"
                                                  Ui.Field(Of ComboBox)(dialog, "receiverChoice").SelectedItem = "Receiver 2"
                                                  Ui.Field(Of CheckBox)(dialog, "metadataCheck").Checked = False
                                                  Ui.Field(Of CheckBox)(dialog, "sweepLimitCheck").Checked = True
                                                  Ui.Field(Of NumericUpDown)(dialog, "sweepLimit").Value = 10
                                              End Sub)
            ' The sweep limit of 10 stops the export after ten sweeps.
            Assert.Equal("CSV export complete: 10 sweeps.", Chart.Status(form))
            ' With metadata off, the file holds one heading line and ten data lines.
            Assert.Equal(11, lines.Length)
            ' Channel frequencies step by 10 MHz over 199 gaps, so the second channel is at 20 +
            ' 10/199 ≈ 20.050251 MHz.
            Assert.StartsWith("Timestamp;R2_20MHz;R2_20.050251MHz;", lines(0))
            Dim fields = lines(1).Split(";"c)
            ' One timestamp field plus the 200 channels of the single chosen receiver.
            Assert.Equal(201, fields.Length)
            ' The header start time is taken as UTC and written as Unix seconds with three
            ' decimals in the invariant culture.
            Assert.Equal((New DateTimeOffset(Date.SpecifyKind(info.Header.StartTime, DateTimeKind.Utc)).ToUnixTimeMilliseconds() / 1000.0).ToString("0.000", Globalization.CultureInfo.InvariantCulture), fields(0))
            ' Sweep 0 of receiver 2: the line over channels 0 to 2, then 600 + 8 × 3 + 1500.
            Assert.Equal({"4000", "2124"}, {fields(3), fields(4)})

            ' Both receivers, tabs, ISO times and the # lines, stopped by the 1 MB limit.
            lines = Chart.ExportCsv(form, Sub(dialog)
                                              ' Only the delimiter and size limit change here, so
                                              ' the export covers both receivers and keeps the #
                                              ' metadata lines.
                                              Ui.Field(Of ComboBox)(dialog, "delimiterChoice").SelectedItem = "Tab"
                                              Ui.Field(Of CheckBox)(dialog, "sizeLimitCheck").Checked = True
                                              Ui.Field(Of NumericUpDown)(dialog, "sizeLimit").Value = 1
                                          End Sub)
            ' The 1 MB limit cuts the export to a three-digit number of sweeps.
            Assert.Matches("^CSV export complete: \d{3} sweeps\.$", Chart.Status(form))
            ' 1 MB is taken as 1,048,576 bytes, and the file must not exceed it.
            Assert.True(File.ReadAllBytes(Chart.LastCsv).Length <= 1048576)
            Assert.Equal({"# Source=" & Path.GetFileName(spsPath), $"# Observatory={info.Header.LocalName}; Location={info.Header.Location}; Channels=200; Receivers=2", "# FrequencyHz=20000000 to 30000000"}, lines.Take(3))
            ' A timestamp plus 200 channels for each of two receivers gives 1 + 2 × 200 = 401
            ' fields.
            Assert.Equal(401, lines(3).Split(ControlChars.Tab).Length)
            ' The ISO time ends in Z, and the first channel of sweep 0 holds the line's value of
            ' 4000.
            Assert.Matches("^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d\.\d{3}Z\t4000\t", lines(4))

            ' The zoomed region alone, without headings, spaced, its date-and-time stamp quoted as one field.
            Chart.Drag(Chart.Of(form), 100, 28, 150, 26)
            ' CalculateCrop gives the expected sweeps and channels of the zoomed view.
            Dim crop = SpsFileWriter.CalculateCrop(info, Chart.Of(form).CurrentLogicalView())
            lines = Chart.ExportCsv(form, Sub(dialog)
                                              Ui.Field(Of RadioButton)(dialog, "visibleChoice").Checked = True
                                              Ui.Field(Of CheckBox)(dialog, "headingsCheck").Checked = False
                                              Ui.Field(Of CheckBox)(dialog, "metadataCheck").Checked = False
                                              Ui.Field(Of ComboBox)(dialog, "delimiterChoice").SelectedItem = "Space"
                                              Ui.Field(Of ComboBox)(dialog, "timestampChoice").SelectedItem = "UTC date and time"
                                          End Sub)
            ' Without headings or metadata, every line is a sweep of the crop.
            Assert.Equal(crop.SweepCount, lines.Length)
            ' The doubled braces are literal regex braces; the pattern wants a quoted stamp, then
            ' 2 × ChannelCount space-separated values for the two receivers.
            Assert.Matches($"^""\d{{4}}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{{3}}""( \d+){{{2 * crop.ChannelCount}}}$", lines(0))
        End Using
    End Sub

    <Fact>
    Public Sub ExportCaldaTraPipeFileWritesTheChosenChannel()
        Dim spsPath = Ui.WriteSps(2), spdPath = Path.ChangeExtension(spsPath, ".spd")
        Using form = Chart.Open(spsPath)
            Ui.Answering(Sub() Ui.Menu(form, "File", "Export to CaldaTraPipe"),
                         Sub(window)
                             ' The first window answered is the export options form; the second is
                             ' the save dialog it opens.
                             If TypeOf window Is SkyPipeExportForm Then
                                 Ui.Field(Of CheckBox)(window, "averageCheck").Checked = False
                                 Ui.Field(Of ComboBox)(window, "selectionType").SelectedIndex = 0
                                 Ui.Field(Of NumericUpDown)(window, "selectedValueControl").Value = 101
                                 ' Index 1 selects receiver 2, whose values are checked at the
                                 ' end.
                                 Ui.Field(Of ComboBox)(window, "receiverChoice").SelectedIndex = 1
                                 Ui.Control(Of Button)(window, "Export…").PerformClick()
                             Else
                                 Ui.ChooseFile(window, spdPath)
                             End If
                         End Sub, windows:=2)
            Assert.Equal("SkyPipe export complete: " & Path.GetFileName(spdPath), Chart.Status(form))
        End Using
        Dim bytes = File.ReadAllBytes(spdPath)
        ' The notes text starts at byte 156, right after this 32-bit length at byte 152.
        Dim notesLength = BitConverter.ToInt32(bytes, 152)
        ' The 16-bit field at byte 150 must read 1.
        Assert.Equal(1S, BitConverter.ToInt16(bytes, 150))
        ' Channel 101 (1-based) lies at 20 + 100 × 10 / 199 MHz.
        Assert.Contains("CHL0 25.025MHz", Encoding.GetEncoding(28591).GetString(bytes, 156, notesLength))
        ' After the notes come 600 samples of 2 bytes each, one for each sweep, and nothing more.
        Assert.Equal(156 + notesLength + 600 * 2, bytes.Length)
        ' Receiver 2's channel 100 is 600 + 800 + 1500, and the line crosses it at sweep 300.
        Assert.Equal({2900US, 4000US}, {BitConverter.ToUInt16(bytes, 156 + notesLength), BitConverter.ToUInt16(bytes, 156 + notesLength + 600)})
    End Sub

    <Fact>
    Public Sub SaveSelectedRegionWritesTheZoomedSweepsAndChannels()
        ' A fresh name in the scratch folder keeps each run's crop apart from earlier ones.
        Dim spsPath = Ui.WriteSps(2), cropPath = Path.Combine(Ui.Scratch, Guid.NewGuid().ToString("N") & ".sps")
        Dim info = SpsFileReader.Inspect(spsPath)
        Using form = Chart.Open(spsPath)
            ' The drag zooms to sweeps 150 to 300 between 27 and 25 MHz.
            Chart.Drag(Chart.Of(form), 150, 27, 300, 25)
            Dim crop = SpsFileWriter.CalculateCrop(info, Chart.Of(form).CurrentLogicalView())
            Ui.Answering(Sub() Ui.Menu(form, "File", "Save Selected Region"), Sub(window) Ui.ChooseFile(window, cropPath))
            ' The window reads the new file back and shows this only when it agrees with the crop.
            Ui.WaitFor(Function() Chart.Status(form) = $"Saved {crop.SweepCount:N0} sweeps × {crop.ChannelCount:N0} channels: {Path.GetFileName(cropPath)}")
            Dim saved = SpsFileReader.Inspect(cropPath)
            ' The saved band edges must match the crop to within 1 Hz.
            Assert.InRange(saved.LowFrequencyHz, crop.LowFrequencyHz - 1, crop.LowFrequencyHz + 1)
            Assert.InRange(saved.HighFrequencyHz, crop.HighFrequencyHz - 1, crop.HighFrequencyHz + 1)
            ' Only the first and last sweeps of the crop are compared.
            For Each sweep In {0L, crop.SweepCount - 1}
                Dim source = SpsFileReader.ReadSweep(info, crop.FirstSweep + sweep), copy = SpsFileReader.ReadSweep(saved, sweep)
                For receiver = 0 To 1
                    ' In a full sweep the crop's channels start at index 200 − FirstChannel −
                    ' ChannelCount; for example, FirstChannel 10 and ChannelCount 50 skip 140
                    ' values and take 50.
                    Assert.Equal(source(receiver).Skip(200 - crop.FirstChannel - crop.ChannelCount).Take(crop.ChannelCount), copy(receiver))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DamagedSpsLoadsAndItsCorrectedCopyIsWrittenWhole()
        Dim spsPath = Ui.WriteSps(1)
        Dim info = SpsFileReader.Inspect(spsPath)
        Dim original = File.ReadAllBytes(spsPath), damaged = CType(original.Clone(), Byte())
        ' These are the last two bytes of the 301st sweep, which the repair must find and mend.
        damaged(CInt(info.DataOffset + 301 * info.SweepSize - 2)) = &H12
        damaged(CInt(info.DataOffset + 301 * info.SweepSize - 1)) = &H34
        File.WriteAllBytes(spsPath, damaged)
        Dim correctedPath = Path.ChangeExtension(spsPath, Nothing) & "_corrected.sps"
        Using form = Ui.Open()
            Ui.Answering(Sub() Ui.Menu(form, "File", "Open SPS"),
                         Sub(window)
                             ' Three windows come in turn: the open dialog, the question about
                             ' saving a corrected copy, and its save dialog.
                             If window.Text = "Save Corrected SPS File" Then
                                 Ui.Control(Of Button)(window, "Yes").PerformClick()
                             ElseIf window.Text = "Save Corrected SPS As" Then
                                 Ui.Control(Of Button)(window, "Save").PerformClick()
                             Else
                                 Ui.ChooseFile(window, spsPath)
                             End If
                         End Sub, windows:=3)
            ' The corrected copy takes the file's name with "_corrected" before the extension.
            Ui.WaitFor(Function() Chart.Status(form) = "Corrected SPS copy saved: " & Path.GetFileName(correctedPath))
            Assert.Contains("SPS framing repaired in " & Path.GetFileName(spsPath) & ", sweep 301", Ui.LogText())
        End Using
        Dim corrected = SpsFileReader.Inspect(correctedPath)
        Assert.Equal(600L, corrected.SweepCount)
        ' Everything after the header must equal the undamaged file, so the repair restored the
        ' two overwritten bytes.
        Assert.Equal(original.Skip(CInt(info.DataOffset)), File.ReadAllBytes(correctedPath).Skip(CInt(corrected.DataOffset)))
    End Sub

    <Fact>
    Public Sub ChartImagesCarryTheirSpanAndOpenImageMetadataShowsIt()
        Dim spsPath = Ui.WriteSps(1)
        Using form = Chart.Open(spsPath)
            Dim display = Chart.Of(form)
            ' The chart is zoomed first so the saved images carry a span narrower than the whole
            ' file.
            Chart.Drag(display, 150, 27, 300, 25)
            Dim zoomed = display.CurrentLogicalView()
            Dim imagePath = ""
            ' Both formats are saved; imagePath keeps the PNG, the last one written, for the
            ' checks below.
            For Each extension In {".jpg", ".png"}
                imagePath = Path.Combine(Ui.Scratch, Guid.NewGuid().ToString("N") & extension)
                Ui.Answering(Sub() Ui.Menu(form, "File", "Save Visible Chart Image"), Sub(window) Ui.ChooseFile(window, imagePath))
                Assert.Equal("Saved visible chart image: " & Path.GetFileName(imagePath), Chart.Status(form))
                Dim bytes = File.ReadAllBytes(imagePath)
                ' The first two bytes are the JPEG (FF D8) and PNG (89 50) signatures.
                Assert.Equal(If(extension = ".jpg", {&HFFS, &HD8S}, {&H89S, &H50S}), {CShort(bytes(0)), CShort(bytes(1))})
                ' Decoding as ISO-8859-1 lets the embedded metadata text be found among the binary
                ' image bytes.
                Assert.Contains("CALDATRA PUBLISHING", Encoding.GetEncoding(28591).GetString(bytes))
            Next
            Using image As New Bitmap(imagePath), shown = display.CreateViewImage()
                ' The PNG is lossless, so its pixel must equal the view image exactly.
                Assert.Equal(shown.GetPixel(10, 10), image.GetPixel(10, 10))
            End Using
            ' After the double-click, a view matching the zoom again can only come from the
            ' image's metadata.
            Ui.Invoke(display, "OnDoubleClick", EventArgs.Empty)
            ' Answering returns the captions of the windows it answered: the file dialog, then the
            ' metadata form, which is closed.
            Dim captions = Ui.Answering(Sub() Ui.Menu(form, "File", "Open Image Metadata"),
                                        Sub(window) If TypeOf window Is ImageMetadataForm Then window.Close() Else Ui.ChooseFile(window, imagePath),
                                        windows:=2)
            Assert.Equal("CaldaTra Image Metadata", captions(1))
            Assert.StartsWith("Matched image time span: ", Chart.Status(form))
            ' The restored view edges must match the zoom to within one sweep.
            Assert.InRange(display.CurrentLogicalView().Left, zoomed.Left - 1, zoomed.Left + 1)
            Assert.InRange(display.CurrentLogicalView().Right, zoomed.Right - 1, zoomed.Right + 1)
        End Using
    End Sub

    <Fact>
    Public Sub CameraSnapshotHoldsTheChartBesideTheFile()
        Using form = Chart.Open(Ui.WriteSps(1))
            Ui.Field(Of Button)(form, "cameraButton").PerformClick()
            ' The file name is read from the status after its fixed prefix; the file is looked for
            ' in the scratch folder.
            Dim name = Chart.Status(form).Substring("Saved chart snapshot: ".Length)
            Dim display = Chart.Of(form), axis = Ui.Field(Of FrequencyAxisControl)(form, "frequencyAxis")
            Using image As New Bitmap(Path.Combine(Ui.Scratch, name))
                ' Mono's DrawToBitmap on the layout alone leaves these transparent.
                Assert.Equal(ColorPalette.Argb(600, 4095), image.GetPixel(display.Right - 2, display.Bottom - 2).ToArgb())
                ' The frequency axis must appear in the snapshot with its own background colour.
                Assert.Equal(axis.BackColor.ToArgb(), image.GetPixel(axis.Left + 2, axis.Top + 2).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AnnotateRegionAndSlopeAreSavedAndEscapeCancels()
        Dim spsPath = Ui.WriteSps(1)
        Using form = Chart.Open(spsPath)
            Dim display = Chart.Of(form)
            ' Annotate asks for a label; the click that follows places it at sweep 150, 27 MHz.
            Ui.Answering(Sub() Chart.Menu(display, 100, 26, "Annotate"), Sub(window) Ui.Control(Of Button)(window, "L-burst").PerformClick())
            Chart.Click(display, 150, 27)
            ' A region annotation is started by a click and given its extent by the drag after it.
            Ui.Answering(Sub() Chart.Menu(display, 300, 22, "Annotate Region"), Sub(window) Ui.Control(Of Button)(window, "S-burst").PerformClick())
            Chart.Click(display, 300, 22)
            Chart.Drag(display, 300, 22, 400, 21)
            ' The line climbs 1 MHz every 60 sweeps, each about a second long.
            Chart.Menu(display, 100, 21, "Find Slope")
            ' The drag covers 5 MHz over 300 sweeps, so at about a second a sweep the slope comes
            ' to about 16.7 kHz/s.
            Chart.Drag(display, 60, 21, 360, 26)
            Assert.Matches("^Slope: 1[67]\.\d kHz/sec$", Chart.Status(form))
            ' The N-Event label is chosen, then Escape cancels before the click, so that click
            ' adds nothing.
            Ui.Answering(Sub() Chart.Menu(display, 500, 28, "Annotate"), Sub(window) Ui.Control(Of Button)(window, "N-Event").PerformClick())
            Ui.Invoke(display, "OnKeyDown", New KeyEventArgs(Keys.Escape))
            Assert.Equal("Annotation canceled.", Chart.Status(form))
            Chart.Click(display, 500, 28)
        End Using
        ' Annotations are saved beside the SPS file as its name plus "-Annotations.csv".
        Dim saved = AnnotationCsv.Load(Path.ChangeExtension(spsPath, Nothing) & "-Annotations.csv")
        Assert.Equal({"L-burst", "S-burst", "Slope"}, saved.Select(Function(item) item.Text))
        ' The L-burst must lie at 27 MHz within 100 kHz.
        Assert.InRange(saved(0).StartFrequencyHz, 26900000.0, 27100000.0)
        Assert.True(saved(1).IsRegion)
        Assert.InRange(saved(2).Slope, 16.0, 17.5)
    End Sub

    <Fact>
    Public Sub AnnotationsReloadWithTheFileAreEditedAndCanBeHidden()
        Dim spsPath = Ui.WriteSps(1), csvPath = AnnotationCsv.CompanionPath(spsPath)
        Dim info = SpsFileReader.Inspect(spsPath)
        ' Two annotations at 25 MHz, 100 s and 300 s after the start, are written into the
        ' companion file before the window opens.
        AnnotationCsv.Save(csvPath, {"First", "Second"}.Select(Function(text, index) New SpectrogramAnnotation With {.Text = text, .StartTime = info.Header.StartTime.AddSeconds(100 + 200 * index), .StartFrequencyHz = 25000000.0}))
        Using form = Chart.Open(spsPath)
            Assert.Contains($"Loaded 2 annotation(s): {csvPath}", Ui.LogText())
            Ui.Answering(Sub() Ui.Menu(form, "View", "Annotations"),
                         Sub(window)
                             ' The first row is deleted and the list saved, so only "Second"
                             ' should remain on disk.
                             Ui.Field(Of DataGridView)(window, "grid").Rows(0).Selected = True
                             Ui.Control(Of Button)(window, "Delete Selected").PerformClick()
                             Ui.Control(Of Button)(window, "Save").PerformClick()
                             Ui.Control(Of Button)(window, "Close").PerformClick()
                         End Sub)
            Assert.Equal("Saved 1 annotation(s).", Chart.Status(form))
            Assert.Equal({"Second"}, AnnotationCsv.Load(csvPath).Select(Function(item) item.Text))
            Dim display = Chart.Of(form)
            ' Drawn returns PNG bytes, so equal arrays mean identical painted charts.
            Dim shown = Chart.Drawn(display)
            Ui.Menu(form, "View", "Show Annotations")
            ' Turning annotations off is written to the saved settings.
            Assert.False(SpectrographSettings.Load().ShowAnnotations)
            Assert.NotEqual(shown, Chart.Drawn(display))
            Ui.Menu(form, "View", "Show Annotations")
            ' Turning them back on must restore exactly the earlier picture.
            Assert.Equal(shown, Chart.Drawn(display))
        End Using
    End Sub

    <Fact>
    Public Sub CalibrationFileGivesTemperaturesInReadoutAnnotationAndScope()
        Dim spsPath = Ui.WriteSps(1), calibrationPath = Path.ChangeExtension(spsPath, Nothing) & "-Cal.csv"
        ' Temperature = 10 × raw on every channel.
        File.WriteAllLines(calibrationPath, Enumerable.Range(0, 200).SelectMany(Function(channel) {$"{channel},{20000000 + channel * 10000000L \ 199},0,0", $"{channel},{20000000 + channel * 10000000L \ 199},50000,5000"}))
        ' The file is removed afterwards, as every SPS file of the tests shares its folder.
        Try
            Using form = Chart.Open(spsPath)
                ' The calibration file is picked up by its name beside the SPS file when that file
                ' opens.
                Assert.Contains("Calibration file accepted and applied: " & calibrationPath, Ui.LogText())
                Dim display = Chart.Of(form)
                ' 22.5126 MHz is channel 50, whose value is 600 + 8 × 50.
                Assert.EndsWith("Raw 1000.0    10 KK", Chart.Readout(form, 400, 22.5126))
                Chart.Menu(display, 400, 22.5126, "Annotate Temperature")
                ' Annotate Temperature writes the reading as the single annotation of the
                ' companion file.
                Assert.Equal("T = 10 KK", AnnotationCsv.Load(AnnotationCsv.CompanionPath(spsPath)).Single().Text)
                ' Sweep position 400.5 lies inside the 401st sweep, which the scope shows as
                ' "Sweep 401".
                Chart.Menu(display, 400.5, 22.5126, "Scope this sweep")
                Using scope = Application.OpenForms.OfType(Of ScopeForm)().Single()
                    Ui.WaitFor(Function() Ui.Field(Of Label)(scope, "sourceLabel").Text.StartsWith("Sweep 401 "))
                    ' The scope plot's private temperatureLookup takes a channel and a raw value.
                    Dim lookup = Ui.Field(Of Func(Of Integer, Double, Double?))(Ui.Field(Of Control)(scope, "plot"), "temperatureLookup")
                    Assert.Equal(10000.0, lookup(50, 1000.0).Value)
                End Using
            End Using
        Finally
            ' The calibration file is removed even after a failure.
            File.Delete(calibrationPath)
        End Try
    End Sub

    <Fact>
    Public Sub ScopeViewPlaysSweepsAndItsCursorCanBeDragged()
        Using form = Chart.Open(Ui.WriteSps(1))
            Dim display = Chart.Of(form)
            Ui.Menu(form, "View", "Scope View")
            Using scope = Application.OpenForms.OfType(Of ScopeForm)().Single()
                Dim source = Ui.Field(Of Label)(scope, "sourceLabel")
                ' The scope opens on sweep 301 before any sweep has been chosen.
                Ui.WaitFor(Function() source.Text.StartsWith("Sweep 301 "))
                Chart.Menu(display, 100.5, 25, "Scope this sweep")
                Ui.WaitFor(Function() source.Text.StartsWith("Sweep 101 "))
                ' Playback from the chosen sweep, 1 s a sweep made about 10 ms by the Down key.
                Ui.Field(Of Button)(scope, "playbackButton").PerformClick()
                ' Twenty Down presses shorten the playback step so the sweeps advance within the
                ' wait below.
                For press = 1 To 20
                    Ui.Invoke(scope, "OnKeyDown", New KeyEventArgs(Keys.Down))
                Next
                ' Playback must reach a sweep starting with 12 within 10 s.
                Ui.WaitFor(Function() source.Text.StartsWith("Sweep 12"), 10)
                ' Grabbing the cursor stops playback; it is dropped at sweep 450.
                Dim cursor = display.LogicalToClientPoint(Ui.Field(Of Long)(form, "scopePlaybackCursorSweep"), 25)
                Ui.Mouse(display, "MouseDown", CInt(cursor.X), CInt(cursor.Y))
                Dim target = display.LogicalToClientPoint(450.5, 25)
                Ui.Mouse(display, "MouseMove", CInt(target.X), CInt(target.Y))
                Ui.Mouse(display, "MouseUp", CInt(target.X), CInt(target.Y))
                ' The button showing "Scope Window" again means that grabbing the cursor stopped
                ' playback.
                Assert.Equal("Scope Window", Ui.Field(Of Button)(scope, "playbackButton").Text)
                Ui.WaitFor(Function() source.Text.StartsWith("Sweep 451 "))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PagingKeysScaleFactorAndTimeNavigatorShowTheirSweeps()
        Using form = Chart.Open(Ui.WriteSps(1))
            ' Narrowing the window makes the chart 100 to 299 pixels wide, fewer than the 600
            ' sweeps, so there are pages to step through.
            form.Width -= 600
            Application.DoEvents()
            Dim width = Chart.Of(form).ClientSize.Width
            Assert.InRange(width, 100, 299)
            Dim scaleBox = Ui.Field(Of TextBox)(form, "liveScaleText")
            scaleBox.Text = "1"
            ' The private key handler applies the scale as if Enter had been pressed in the box.
            Ui.Invoke(form, "LiveScaleKeyDown", scaleBox, New KeyEventArgs(Keys.Enter))
            ' At scale factor 1 each pixel column is one sweep, so the first page is sweeps 1 to
            ' width.
            Ui.WaitFor(Function() Chart.Status(form) = $"File display: sweeps 1–{width:N0}; Scale Factor 1.")
            Ui.Field(Of Button)(form, "liveNextButton").PerformClick()
            Ui.WaitFor(Function() Chart.Status(form) = $"File display: sweeps {width + 1:N0}–{2 * width:N0}; Scale Factor 1.")
            ' End is passed straight to ProcessCmdKey with an empty message and jumps to the last
            ' page.
            Ui.Invoke(form, "ProcessCmdKey", New Message(), Keys.End)
            ' The last page ends at sweep 600, so it starts at 601 − width.
            Ui.WaitFor(Function() Chart.Status(form) = $"File display: sweeps {601 - width:N0}–600; Scale Factor 1.")
            Ui.Field(Of Button)(form, "timeNavigatorButton").PerformClick()
            Using navigator = Application.OpenForms.OfType(Of TimeNavigatorForm)().Single()
                Dim start = Ui.Field(Of SpsFile)(form, "currentFile").Header.StartTime
                ' The begin and end times are 200 s and 400 s after the start; the date and time
                ' pickers are set separately.
                For Each picker In {("begin", 200), ("end", 400)}
                    Ui.Field(Of DateTimePicker)(navigator, picker.Item1 & "DatePicker").Value = start.AddSeconds(picker.Item2).Date
                    Ui.Field(Of DateTimePicker)(navigator, picker.Item1 & "TimePicker").Value = start.AddSeconds(picker.Item2)
                Next
                Ui.Control(Of Button)(navigator, "Go to Time").PerformClick()
                ' The chosen seconds may land on either side of a sweep boundary, so both 200 and
                ' 201, and 400 and 401, are accepted.
                Ui.WaitFor(Function() Text.RegularExpressions.Regex.IsMatch(Chart.Status(form), "^File display: sweeps 20[01]–40[01]; Scale Factor 1\.$"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub NormalizeDrawsTheReferenceBandInvertedAndFollowsItsDrag()
        Using form = Chart.Open(Ui.WriteSps(1))
            Dim display = Chart.Of(form), button = Ui.Field(Of Button)(form, "normalizeButton")
            ' The line crosses channel 100 at sweep 300, inside the reference band around sweep 301.
            Dim line = Drawing.Point.Round(display.LogicalToClientPoint(300.5, 25.025))
            Dim before = Chart.Pixel(display, line)
            button.PerformClick()
            ' The button is disabled while normalization is applied, so both its text and Enabled
            ' are awaited.
            Ui.WaitFor(Function() button.Text = "Normalize: On" AndAlso button.Enabled)
            ' The form's private method gives the reference band's rectangle in client pixels.
            Dim band = CType(Ui.Invoke(form, "NormalizationCursorClientRectangle"), Rectangle)
            Dim inside As New Point(band.Left + band.Width \ 2, display.ClientSize.Height \ 4)
            Using drawn As New Bitmap(display.Width, display.Height), shown = display.CreateViewImage()
                display.DrawToBitmap(drawn, New Rectangle(Point.Empty, display.Size))
                ' CreateViewImage has no overlay, while DrawToBitmap paints the band; XOR with
                ' &HFFFFFF flips the RGB bits and keeps alpha.
                Assert.Equal(shown.GetPixel(inside.X, inside.Y).ToArgb() Xor &HFFFFFF, drawn.GetPixel(inside.X, inside.Y).ToArgb())
            End Using
            Dim against300 = Chart.Pixel(display, line)
            Assert.NotEqual(before, against300)
            ' Dragging the band to sweep 100.5 moves the reference to sweep 101.
            Ui.Mouse(display, "MouseDown", inside.X, inside.Y)
            Dim target = display.LogicalToClientPoint(100.5, 25)
            Ui.Mouse(display, "MouseMove", CInt(target.X), inside.Y)
            Ui.Mouse(display, "MouseUp", CInt(target.X), inside.Y)
            Assert.Equal("Reference sweep 101", Ui.Field(Of Label)(form, "normalizeSweepLabel").Text)
            ' A new reference sweep must repaint the line's pixel again.
            Ui.WaitFor(Function() Chart.Pixel(display, line) <> against300)
        End Using
    End Sub

    <Fact>
    Public Sub CursorReadoutAfterZoomReadsThePointedSweep()
        Using form = Chart.Open(Ui.WriteSps(1))
            Dim display = Chart.Of(form)
            ' Zooming to sweeps 100 to 200 makes the view's columns differ from the file's sweeps.
            Chart.Drag(display, 100, 24, 200, 21)
            ' Sweep 150 has the line on channel 50; the view's column 50 of 100 would be sweep 300.
            Assert.Matches("Sweep 15[01] +Raw 4000\.0", Chart.Readout(form, 150.5, 22.5126))
        End Using
    End Sub

End Class

''' <summary>The chart of the window, driven in its logical units (sweeps, MHz).</summary>
Friend Module Chart

    ''' <summary>
    ''' Path of the CSV written by the latest ExportCsv call, which later checks read back.
    ''' </summary>
    Friend LastCsv As String

    ''' <summary>Opens the window on the file and waits for the first redraw, which would overwrite a later status.</summary>
    Friend Function Open(spsPath As String) As Form1
        Dim form = Ui.OpenOn(spsPath)
        Ui.WaitFor(Function() Status(form).StartsWith("Redrawn"))
        Return form
    End Function

    ''' <summary>
    ''' The chart is the form's private "display" field.
    ''' </summary>
    Friend Function [Of](form As Form1) As VB6PictureBox
        Return Ui.Field(Of VB6PictureBox)(form, "display")
    End Function

    Friend Function Status(form As Form1) As String
        ' The status text is the form's private "coordinates" label.
        Return Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text
    End Function

    Private Function ClientPoint(display As VB6PictureBox, sweep As Single, megahertz As Single) As Point
        ' Logical sweeps and MHz are turned into whole client pixels by rounding.
        Return Drawing.Point.Round(display.LogicalToClientPoint(sweep, megahertz))
    End Function

    ''' <summary>The status line for the pointer there, read before a real pointer event can replace it.</summary>
    Friend Function Readout(form As Form1, sweep As Single, megahertz As Single) As String
        Dim point = ClientPoint([Of](form), sweep, megahertz)
        ' OnMouseMove is called directly with no button held, so no real pointer event is needed.
        Ui.Invoke([Of](form), "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, point.X, point.Y, 0))
        Return Status(form)
    End Function

    Friend Sub Click(display As VB6PictureBox, sweep As Single, megahertz As Single)
        Dim point = ClientPoint(display, sweep, megahertz)
        Ui.Mouse(display, "MouseDown", point.X, point.Y)
        Ui.Mouse(display, "MouseUp", point.X, point.Y)
    End Sub

    Friend Sub Drag(display As VB6PictureBox, sweep1 As Single, megahertz1 As Single, sweep2 As Single, megahertz2 As Single)
        Dim first = ClientPoint(display, sweep1, megahertz1), second = ClientPoint(display, sweep2, megahertz2)
        Ui.Mouse(display, "MouseDown", first.X, first.Y)
        ' A single move between press and release is all a drag needs here.
        Ui.Mouse(display, "MouseMove", second.X, second.Y)
        Ui.Mouse(display, "MouseUp", second.X, second.Y)
    End Sub

    ''' <summary>Right-clicks the chart there and picks the context menu's item.</summary>
    Friend Sub Menu(display As VB6PictureBox, sweep As Single, megahertz As Single, item As String)
        Dim point = ClientPoint(display, sweep, megahertz)
        ' The real pointer is placed on the point so the menu opens at the spot being acted on.
        Cursor.Position = display.PointToScreen(point)
        display.ContextMenuStrip.Show(display, point)
        Application.DoEvents()
        ' The menu is closed before its item is clicked, so the item's handler runs with no menu
        ' open.
        display.ContextMenuStrip.Close()
        ' The pointer goes back to a corner so that no later window gets real moves from it.
        Cursor.Position = New Point(Screen.PrimaryScreen.Bounds.Right - 1, Screen.PrimaryScreen.Bounds.Bottom - 1)
        ' First throws when no item has this text, which fails the test at once.
        display.ContextMenuStrip.Items.Cast(Of ToolStripItem)().First(Function(candidate) candidate.Text = item).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>The chart as painted, with the owner's overlays.</summary>
    Friend Function Drawn(display As VB6PictureBox) As Byte()
        Using image As New Bitmap(display.Width, display.Height), bytes As New MemoryStream()
            display.DrawToBitmap(image, New Rectangle(Point.Empty, display.Size))
            ' PNG is lossless, so the byte arrays of two identical pictures are equal.
            image.Save(bytes, Imaging.ImageFormat.Png)
            Return bytes.ToArray()
        End Using
    End Function

    Friend Function Pixel(display As VB6PictureBox, point As Point) As Integer
        ' Pending paints are handled first so the pixel reflects the latest state.
        Application.DoEvents()
        ' Unlike Drawn, this reads CreateViewImage, which the normalization test shows lacks the
        ' band overlay.
        Using image = display.CreateViewImage()
            Return image.GetPixel(point.X, point.Y).ToArgb()
        End Using
    End Function

    ''' <summary>Exports through File > Export to CSV with the options set by choose; returns the lines.</summary>
    Friend Function ExportCsv(form As Form1, choose As Action(Of Form)) As String()
        ' A new file name for each call keeps one export from reading another's lines.
        LastCsv = Path.Combine(Ui.Scratch, Guid.NewGuid().ToString("N") & ".csv")
        ' The status is cleared so the wait below cannot match the completion message of an
        ' earlier export.
        Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text = ""
        Ui.Answering(Sub() Ui.Menu(form, "File", "Export to CSV"),
                     Sub(window)
                         If TypeOf window Is CsvExportForm Then
                             choose(window)
                             Ui.Control(Of Button)(window, "Export…").PerformClick()
                         Else
                             Ui.ChooseFile(window, LastCsv)
                         End If
                     End Sub, windows:=2)
        ' The export runs in the background, so its lines are read only after the status reports
        ' completion.
        Ui.WaitFor(Function() Status(form).StartsWith("CSV export complete"))
        Return File.ReadAllLines(LastCsv)
    End Function

End Module
