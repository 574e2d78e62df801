Imports System.IO
Imports System.Threading
Imports SpectrographDotNet

''' <summary>Rules the jobs rest on, where a slip shows as a wrong picture or lost data.</summary>
Public Class RuleTests

    <Fact>
    Public Sub DamagedSpsLoadsUpToItsLastWholeSweep()
        ' Five stray bytes inside sweep 300 shift every later sweep, and the file lost its last
        ' five bytes, so the last sweep runs past the end: the reader repairs the framing and stops
        ' before that short sweep.
        Dim spsPath = Ui.WriteSps(1)
        Dim info = SpsFileReader.Inspect(spsPath)
        Dim bytes = File.ReadAllBytes(spsPath).ToList()
        bytes.InsertRange(CInt(info.DataOffset + 300 * info.SweepSize + 10), {1, 2, 3, 4, 5})
        File.WriteAllBytes(spsPath, bytes.Take(bytes.Count - 5).ToArray())
        info = SpsFileReader.Inspect(spsPath)
        Assert.Equal(600L, info.SweepCount)
        Dim data = SpsFileReader.ReadFullViewData(info, 1000, Nothing, CancellationToken.None)
        Assert.Equal(599L, info.SweepCount)
        Assert.Equal(599, data.Width)
        ' Sweep 598 (after the repair) still holds its own values: row 10 is the eleventh channel
        ' from the top, 600 + 8 × 189.
        Assert.Equal(2112.0F, data.Receiver1(10 * data.Width + 598))
    End Sub

    <Fact>
    Public Sub FullViewRebuiltAfterResizeKeepsHighFrequencyOnTop()
        Using form = Ui.OpenOn(Ui.WriteSps(1))
            Dim options = SpectrographSettings.Load()
            options.RebuildFullViewOnResize = True
            SpectrographSettings.Save(options)
            form.Width -= 200
            Ui.WaitFor(Function() Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text.StartsWith("Full view rebuilt"))
            Dim axis = Ui.Field(Of FrequencyAxisControl)(form, "frequencyAxis")
            Assert.Equal(30.0, Ui.Field(Of Double)(axis, "_highMHz"))
            Assert.Equal(20.0, Ui.Field(Of Double)(axis, "_lowMHz"))
        End Using
    End Sub

    <Fact>
    Public Sub BannerPlaceholdersMatchAnyCaseAndKeepTheirValuesLiteral()
        Using form = Ui.Open()
            Dim banner = Ui.Invoke(form, "ExpandBanner", "<date> | <Notes> | <LOC> | <jis>", New Date(2024, 1, 2, 3, 4, 5),
                                   "costs $1 and $$" & vbCrLf & "more", "Hill", "", "", "")
            Assert.Equal("2024-01-02 03:04:05 UTC | costs $1 and $$  more | Hill |", banner)
        End Using
    End Sub

    <Fact>
    Public Sub ReceiverChoiceDrawsTheSecondReceiver()
        Using form = Ui.OpenOn(Ui.WriteSps(2))
            Ui.Field(Of ComboBox)(form, "receiverChoice").SelectedIndex = 1
            Ui.WaitFor(Function() Ui.Field(Of ToolStripStatusLabel)(form, "coordinates").Text.StartsWith("Redrawn: receiver 2"))
            Using image = Ui.Field(Of VB6PictureBox)(form, "display").CreateViewImage()
                Assert.Equal(ColorPalette.Argb(600 + 1500, 4095), image.GetPixel(image.Width - 2, image.Height - 2).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ScopeDrawsAnEmptySpectrumUnderTheCursor()
        Using scope As New ScopeForm()
            scope.Show()
            scope.SetSpectrum(New UShort() {}, 20000000.0, 30000000.0, 4095, "No channels")
            Dim plot = Ui.Field(Of Control)(scope, "plot")
            Ui.Invoke(plot, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, plot.Width \ 2, plot.Height \ 2, 0))
            Using image As New Bitmap(plot.Width, plot.Height)
                plot.DrawToBitmap(image, New Rectangle(Point.Empty, image.Size))
            End Using
        End Using
    End Sub

End Class
