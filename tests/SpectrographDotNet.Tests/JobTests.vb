Imports System.IO
Imports SpectrographDotNet

''' <summary>
''' One test per job of the spectrograph's window, run as its user would, on SPS files written by
''' the program's own LiveSpsRecorder (see Ui.WriteSps).
''' </summary>
Public Class JobTests

    <Fact>
    Public Sub StartShowsMenusBannerWithDateAndStatusLine()
        Using form = Ui.Open()
            ' Stripping "&" removes the mnemonic markers from the menu captions, so "&File"
            ' compares equal to "File".
            Dim menus = form.MainMenuStrip.Items.Cast(Of ToolStripItem)().Select(Function(item) item.Text.Replace("&", "")).ToList()
            Assert.Contains("File", menus) : Assert.Contains("Settings", menus) : Assert.Contains("View", menus) : Assert.Contains("Help", menus)
            Dim banner = Ui.Field(Of Label)(form, "bannerLine1").Text
            ' The first banner line holds only the current UTC date and time, and nothing else,
            ' because the pattern is anchored at both ends.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d UTC$", banner)
            Assert.Equal("Open an SPS file to begin.", Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpenSpsDrawsThePaletteWithHighFrequencyOnTop()
        ' WriteSps(2) writes a file with two receivers, so the receiver chooser below has two
        ' entries. The one-receiver file opened at the end of the test hides the chooser.
        Dim spsPath = Ui.WriteSps(2)
        Using form = Ui.OpenOn(spsPath)
            Dim view = Ui.Field(Of VB6PictureBox)(form, "display").CurrentLogicalView()
            ' The logical view spans the 600 sweeps on X and 20 to 30 MHz on Y. These are the same
            ' numbers the frequency axis reports as its low and high ends.
            Assert.Equal(New RectangleF(0, 20, 600, 10), view)
            Dim axis = Ui.Field(Of FrequencyAxisControl)(form, "frequencyAxis")
            Assert.Equal(30.0, Ui.Field(Of Double)(axis, "_highMHz"))
            Assert.Equal(20.0, Ui.Field(Of Double)(axis, "_lowMHz"))
            Using image = Ui.Field(Of VB6PictureBox)(form, "display").CreateViewImage()
                ' Low values at the bottom, higher ones at the top, each in the palette's colour.
                Dim bottom = image.GetPixel(image.Width - 2, image.Height - 2), top = image.GetPixel(image.Width \ 4, 2)
                ' The bottom-right pixel is channel 0 of the last sweep. Its value is 600 + 8 × 0
                ' = 600, drawn through the palette.
                Assert.Equal(ColorPalette.Argb(600, 4095), bottom.ToArgb())
                ' A pixel near the top lies in the highest channel, 199 of 200, whose value is 600
                ' + 199 × 8 = 2192.
                Assert.Equal(ColorPalette.Argb(600 + 199 * 8, 4095), top.ToArgb())
            End Using
            ' The metadata label reports the 600 sweeps counted in the file.
            Assert.Contains("Sweeps: 600", Ui.Field(Of Label)(form, "metadata").Text)
            Dim receivers = Ui.Field(Of ComboBox)(form, "receiverChoice")
            Assert.True(receivers.Visible)
            Assert.Equal(2, receivers.Items.Count)
            Assert.Contains("Loaded SPS file: " & spsPath, Ui.LogText())
        End Using
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Assert.False(Ui.Field(Of ComboBox)(form, "receiverChoice").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub OpenNonSpsFileShowsTheReadersError()
        ' The file has the .sps extension but holds ten lines of plain text, so the open dialog
        ' accepts it and the reader itself has to reject it.
        Dim textPath = Path.Combine(Ui.Scratch, "notes.sps")
        File.WriteAllText(textPath, String.Join(vbCrLf, Enumerable.Repeat("This is a text file, not a spectrogram.", 10)))
        Using form = Ui.Open()
            ' Two windows are answered in order. The first is the file chooser, which is given the
            ' text file. The second is the error box, recognised by its caption and dismissed.
            ' captions(1) is therefore the caption of the error box.
            Dim captions = Ui.Answering(Sub() Ui.Menu(form, "File", "Open SPS"),
                                        Sub(window) If window.Text = "SPS Load Error" Then Ui.Dismiss(window) Else Ui.ChooseFile(window, textPath),
                                        windows:=2)
            Assert.Equal("SPS Load Error", captions(1))
            ' After a failed load, the status line replaces the "Open an SPS file to begin."
            ' prompt with the failure message.
            Assert.Equal("Unable to load file.", Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text)
        End Using
    End Sub

    <Fact>
    Public Sub DragZoomsBothAxesAndEscapeOrDoubleClickGivesFullView()
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Dim chart = Ui.Field(Of VB6PictureBox)(form, "display")
            Dim axis = Ui.Field(Of FrequencyAxisControl)(form, "frequencyAxis")
            Dim timeAxis = Ui.Field(Of TimeAxisControl)(form, "timeAxis")
            ' The time axis start for the full view is kept, so the test can check that each zoom
            ' moves it and each reset restores it.
            Dim fullStart = Ui.Field(Of Date)(timeAxis, "_startTime")
            ' The same drag is repeated for each way out of the zoom, so both Escape and a double
            ' click are shown to return the full view.
            For Each ending In {"Escape", "DoubleClick"}
                ' The drag runs from a quarter to a half of the chart. On X that is 600 / 4 = 150
                ' to 600 / 2 = 300 sweeps. On Y, with 30 MHz at the top, it is 30 − 10 / 4 = 27.5
                ' down to 30 − 10 / 2 = 25 MHz.
                Ui.Mouse(chart, "MouseDown", chart.Width \ 4, chart.Height \ 4)
                Ui.Mouse(chart, "MouseMove", chart.Width \ 2, chart.Height \ 2)
                Ui.Mouse(chart, "MouseUp", chart.Width \ 2, chart.Height \ 2)
                Dim view = chart.CurrentLogicalView()
                ' Pixel rounding leaves a margin of about ten sweeps around 150 and 300.
                Assert.InRange(view.Left, 140, 160) : Assert.InRange(view.Right, 290, 310)
                ' The view's Top is the lower frequency, 25 MHz, and its Bottom is the higher one,
                ' 27.5 MHz, each within a one-megahertz tolerance.
                Assert.InRange(view.Top, 24, 26) : Assert.InRange(view.Bottom, 26.5, 28.5)
                ' The axis's high end follows the zoom to about 27.5 MHz.
                Assert.InRange(Ui.Field(Of Double)(axis, "_highMHz"), 26.5, 28.5)
                Assert.True(Ui.Field(Of Date)(timeAxis, "_startTime") > fullStart)
                If ending = "Escape" Then
                    Ui.Invoke(chart, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                Else
                    Ui.Invoke(chart, "OnDoubleClick", EventArgs.Empty)
                End If
                ' DoEvents lets the window handle any messages queued by the key or double click
                ' before the full view is checked.
                Application.DoEvents()
                Assert.Equal(New RectangleF(0, 20, 600, 10), chart.CurrentLogicalView())
                Assert.Equal(30.0, Ui.Field(Of Double)(axis, "_highMHz"))
                Assert.Equal(fullStart, Ui.Field(Of Date)(timeAxis, "_startTime"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub CursorReadoutShowsTimeFrequencySweepAndRawValue()
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Dim chart = Ui.Field(Of VB6PictureBox)(form, "display")
            ' Logical point (400, 22.5) is converted to client pixels: sweep 400 at 22.5 MHz.
            Dim point = chart.LogicalToClientPoint(400, 22.5)
            ' The X server's own pointer events are handled first, so they can't overwrite the readout.
            Application.DoEvents()
            Ui.Invoke(chart, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(point.X), CInt(point.Y), 0))
            ' 22.5 MHz is channel 50 of 200 over 20 to 30 MHz, whose value is 600 + 8 × 50.
            Assert.Matches("^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d +22\.5\d* MHz +Sweep 40\d +Raw 1000(\.0)?$", Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text)
        End Using
    End Sub

    <Fact>
    Public Sub OffsetAndGainRedrawTheChart()
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Dim chart = Ui.Field(Of VB6PictureBox)(form, "display")
            ' The gain and offset boxes are changed one after the other and never reset. The
            ' second expected status text therefore still reads gain 3.00.
            Dim gain = Ui.Field(Of NumericUpDown)(form, "gainControl"), offset = Ui.Field(Of NumericUpDown)(form, "offsetControl")
            ' Each tuple pairs a change to make with the status text that confirms the redraw
            ' finished. Item1 is the change and Item2 is the tail of the "Redrawn:" message.
            For Each change In {(Sub() gain.Value = 3D, "gain 3.00, offset 0."), (Sub() offset.Value = 300D, "gain 3.00, offset 300.")}
                Dim before As Integer
                Using image = chart.CreateViewImage()
                    ' The colour of a bottom-centre pixel is recorded before the change, so the
                    ' redraw can be shown to alter it.
                    before = image.GetPixel(image.Width \ 2, image.Height - 2).ToArgb()
                End Using
                change.Item1()
                ' Waiting for the "Redrawn:" status makes sure the new image is read only after
                ' redrawing is done.
                Ui.WaitFor(Function() Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text = "Redrawn: receiver 1, " & change.Item2)
                Using image = chart.CreateViewImage()
                    Assert.NotEqual(before, image.GetPixel(image.Width \ 2, image.Height - 2).ToArgb())
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NormalizeSweepCountShowsInThePanelWithItsSwitch()
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Dim count = Ui.Field(Of NumericUpDown)(form, "normalizeSweepCountControl")
            ' FindForm confirms the sweep-count box is hosted in the main window itself.
            Assert.Same(form, count.FindForm())
            Assert.True(count.Visible)
            Dim options = SpectrographSettings.Load()
            options.ShowNormalizeControls = False
            ' Saving settings with ShowNormalizeControls off hides the control in the open window
            ' at once, without reopening it.
            SpectrographSettings.Save(options)
            Assert.False(count.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SnapshotWhoseFolderCannotBeMadeShowsTheError()
        Using form = Ui.Open()
            Dim options = SpectrographSettings.Load()
            ' DataDirectory is pointed at a path that is then created as an ordinary file, so the
            ' snapshot folder cannot be made there.
            options.DataDirectory = Path.Combine(Ui.Scratch, "a file, not a folder")
            File.WriteAllText(options.DataDirectory, "")
            SpectrographSettings.Save(options)
            ' Exactly one window, the error box, is expected and dismissed.
            Dim captions = Ui.Answering(Sub() Ui.Field(Of Button)(form, "cameraButton").PerformClick(), AddressOf Ui.Dismiss)
            Assert.Equal({"Snapshot Error"}, captions)
        End Using
    End Sub

    <Fact>
    Public Sub ViewMetadataRestoreWindowSizeAndAbout()
        Dim spsPath = Ui.WriteSps(1)
        Using form = Ui.OpenOn(spsPath)
            Ui.Menu(form, "View", "Metadata")
            ' Single fails unless exactly one metadata window is open.
            Dim metadataWindow = Application.OpenForms.OfType(Of MetadataForm)().Single()
            Assert.Matches("Sweeps +600\r?\n", Ui.Field(Of TextBox)(metadataWindow, "report").Text)
            metadataWindow.Close()
            Dim original = form.Size
            ' The window is shrunk by 200 × 150 pixels so that the restore command has a change to
            ' undo.
            form.Size = New Size(original.Width - 200, original.Height - 150)
            Ui.Menu(form, "View", "Restore Original Window Size")
            Assert.Equal(original, form.Size)
            ' The About box is the only window answered.
            Dim captions = Ui.Answering(Sub() Ui.Menu(form, "Help", "About"), AddressOf Ui.Dismiss)
            Assert.Equal({"About CaldaTra Spectrograph"}, captions)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsApplySavesSettingsJsonAndAppliesIt()
        ' A culture whose group separator is the period still reads 2.5 MK as two and a half.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture uses the period as its group separator, so a naive parse of "2.5" would
        ' not give two and a half. The culture is restored in Finally so later tests are
        ' unaffected.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Using form = Ui.Open()
                ' The settings window is the only window answered. Apply is pressed and checked
                ' while the window is still open, and Cancel then closes it, which leaves the
                ' applied values in place.
                Dim captions = Ui.Answering(Sub() Ui.Menu(form, "Settings"),
                                            Sub(window)
                                                Ui.Control(Of CheckBox)(window, "Display milliseconds with times").Checked = True
                                                Ui.Field(Of TextBox)(window, "calibrationTemperatureControl").Text = "2.5 MK"
                                                Ui.Control(Of Button)(window, "Apply").PerformClick()
                                                ' Apply has already written the settings file before
                                                ' the window closes.
                                                Assert.Contains("""DisplayMilliseconds"": true", File.ReadAllText(Ui.SettingsFile))
                                                Ui.Control(Of Button)(window, "Cancel").PerformClick()
                                            End Sub)
                Assert.Single(captions)
                Assert.True(Ui.Field(Of TimeAxisControl)(form, "timeAxis").DisplayMilliseconds)
                ' 2.5 MK is stored in kelvin as 2,500,000.
                Assert.Equal(2500000D, SpectrographSettings.Load().CalibrationUnattenuatedTemperatureK)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub SettingsProfileIsSavedAndLoadedBack()
        Dim profile = Path.Combine(Ui.Scratch, "profile.json")
        Using form = Ui.Open()
            Dim options = SpectrographSettings.Load()
            ' The profile is saved while the name is "Profile Hill". The name is then changed to
            ' "Elsewhere", so loading the profile back has to restore "Profile Hill".
            options.ObservatoryName = "Profile Hill"
            SpectrographSettings.Save(options)
            Ui.Answering(Sub() Ui.Menu(form, "File", "Save Settings Profile"), Sub(window) Ui.ChooseFile(window, profile))
            options.ObservatoryName = "Elsewhere"
            SpectrographSettings.Save(options)
            Ui.Answering(Sub() Ui.Menu(form, "File", "Load Settings Profile"), Sub(window) Ui.ChooseFile(window, profile))
            Assert.Equal("Profile Hill", SpectrographSettings.Load().ObservatoryName)
            ' Loading updates both the saved settings and the open window's in-memory options.
            Assert.Equal("Profile Hill", Ui.Field(Of SpectrographOptions)(form, "appOptions").ObservatoryName)
            Assert.Contains("Settings profile loaded for all RSS windows: profile.json", Ui.LogText())
            ' A profile that is not JSON is reported and leaves the settings as they were.
            File.WriteAllText(profile, "{")
            ' The first window is the file chooser and gets the broken profile. The second is the
            ' error box, whose caption is "Load Settings Profile", and it is dismissed.
            Dim captions = Ui.Answering(Sub() Ui.Menu(form, "File", "Load Settings Profile"),
                                        Sub(window) If window.Text = "Load Settings Profile" Then Ui.Dismiss(window) Else Ui.ChooseFile(window, profile),
                                        windows:=2)
            Assert.Equal("Load Settings Profile", captions(1))
            Assert.Equal("Profile Hill", SpectrographSettings.Load().ObservatoryName)
        End Using
    End Sub

    <Fact>
    Public Sub SessionLogShowsTheLog()
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Ui.Menu(form, "File", "Session Log")
            Dim logWindow = Application.OpenForms.OfType(Of SessionLogForm)().Single()
            Assert.Contains("Loaded SPS file", Ui.Field(Of RichTextBox)(logWindow, "logText").Text)
            logWindow.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ExitClosesEveryWindowAndEndsTheProgram()
        ' No Using block is used here, because Exit itself is expected to dispose the window.
        Dim form = Ui.OpenOn(Ui.WriteSps(1))
        ' The session log window is opened first, so that Exit can be shown to close every window
        ' and not only the main one.
        Ui.Menu(form, "File", "Session Log")
        Ui.Menu(form, "File", "Exit")
        ' DoEvents runs the closing work that Exit queues before the checks.
        Application.DoEvents()
        Assert.True(form.IsDisposed)
        Assert.Empty(Application.OpenForms)
        Assert.EndsWith("Program ended." & Environment.NewLine, Ui.LogText())
    End Sub

End Class
