' Displays one spectrum plot beneath a toolbar holding a source description, a vertical-range
' slider and optional file-playback controls. An owner pushes data in through SetSpectrum, while
' the slider sets the plot's VerticalPercent and the "Y max" label. ConfigureFilePlayback reveals
' the playback button and rate label; the button flips its text between "Scope Window" and "Stop"
' and raises PlaybackToggled, and with playback visible the Up and Down keys scale the frame
' period by 1.25 and raise PlaybackPeriodChanged. The form runs no timer itself: the playing state
' lives only in the button text, and SetPlaybackState lets the owner keep that in step.
Partial Public Class ScopeForm

    ''' <summary>
    ''' Frame period in milliseconds, kept between 1 and 60000; the default of 100 equals 10 frames
    ''' per second.
    ''' </summary>
    Private playbackPeriodMilliseconds As Integer = 100

    Public Delegate Sub PlaybackToggledEventHandler(start As Boolean)
    Public Delegate Sub PlaybackPeriodChangedEventHandler(periodMilliseconds As Integer)
    Public Event PlaybackToggled As PlaybackToggledEventHandler
    Public Event PlaybackPeriodChanged As PlaybackPeriodChangedEventHandler

    Public Sub New()
        Text = "Scope View"
        Font = New Font("Segoe UI", 9.5F)
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(650, 420)
        Size = New Size(950, 600)
        BackColor = Color.FromArgb(22, 25, 29)
        ' KeyPreview sends Up and Down to OnKeyDown before the focused child, such as the slider,
        ' which would otherwise move its own value.
        KeyPreview = True

        sourceLabel.Dock = DockStyle.Fill
        sourceLabel.ForeColor = Color.FromArgb(205, 215, 220)
        sourceLabel.TextAlign = ContentAlignment.MiddleLeft
        sourceLabel.Text = "Move over a loaded spectrogram or start live acquisition."

        rangeLabel.AutoSize = True
        rangeLabel.ForeColor = sourceLabel.ForeColor
        rangeLabel.TextAlign = ContentAlignment.MiddleRight

        rangeSlider.Minimum = 1
        rangeSlider.Maximum = 100
        rangeSlider.Value = 100
        rangeSlider.TickFrequency = 10
        rangeSlider.Width = 220
        rangeSlider.AutoSize = False
        rangeSlider.Height = 34

        playbackButton.Text = "Scope Window"
        playbackButton.AutoSize = False
        playbackButton.Size = New Size(122, 30)
        playbackButton.ForeColor = SystemColors.ControlText
        playbackButton.BackColor = SystemColors.Control
        playbackButton.UseVisualStyleBackColor = True
        playbackButton.Visible = False

        playbackRateLabel.AutoSize = True
        playbackRateLabel.ForeColor = sourceLabel.ForeColor
        playbackRateLabel.TextAlign = ContentAlignment.MiddleCenter
        playbackRateLabel.Visible = False

        Dim toolbar As New TableLayoutPanel() With {.Dock = DockStyle.Top, .Height = 48, .ColumnCount = 5,
            .Padding = New Padding(12, 7, 12, 3)}
        ' Column 0 takes all leftover width; the other four shrink to their content.
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        toolbar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        toolbar.Controls.Add(sourceLabel, 0, 0)
        toolbar.Controls.Add(rangeLabel, 1, 0)
        toolbar.Controls.Add(rangeSlider, 2, 0)
        toolbar.Controls.Add(playbackRateLabel, 3, 0)
        toolbar.Controls.Add(playbackButton, 4, 0)

        plot.Dock = DockStyle.Fill
        ' Adding the plot before the toolbar lets the Top-docked toolbar claim its strip first, so
        ' the Fill-docked plot gets only the remaining area.
        Controls.Add(plot)
        Controls.Add(toolbar)

        AddHandler rangeSlider.ValueChanged, AddressOf RangeChanged
        AddHandler playbackButton.Click, AddressOf PlaybackClicked
        ' Syncs the plot's VerticalPercent and the range label with the slider's starting value of
        ' 100.
        RangeChanged(Nothing, EventArgs.Empty)
    End Sub

    Public Sub ConfigureFilePlayback(available As Boolean, samplePeriodMilliseconds As Integer)
        playbackButton.Visible = available
        playbackRateLabel.Visible = available
        ' The incoming period is clamped, e.g. 0 becomes 1 and 120000 becomes 60000.
        playbackPeriodMilliseconds = Math.Max(1, Math.Min(60000, samplePeriodMilliseconds))
        UpdatePlaybackRateLabel()
        ' Hiding playback resets the button text so a stale "Stop" is not shown later; no
        ' PlaybackToggled event is raised here.
        If Not available Then SetPlaybackState(False)
    End Sub
    Public Sub SetPlaybackState(playing As Boolean)
        playbackButton.Text = If(playing, "Stop", "Scope Window")
    End Sub

    Private Sub PlaybackClicked(sender As Object, e As EventArgs)
        ' The new state is the opposite of the one shown: any text other than "Stop" means start.
        Dim start = playbackButton.Text <> "Stop"
        SetPlaybackState(start)
        RaiseEvent PlaybackToggled(start)
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        If playbackButton.Visible AndAlso (e.KeyCode = Keys.Up OrElse e.KeyCode = Keys.Down) Then
            If e.KeyCode = Keys.Up Then
                ' Up grows the period by 25% rounded up, and by at least 1 ms so small values
                ' still move: 100 gives 125, 3 gives 4, 1 gives 2.
                playbackPeriodMilliseconds = Math.Min(60000, Math.Max(playbackPeriodMilliseconds + 1, CInt(Math.Ceiling(playbackPeriodMilliseconds * 1.25))))
            Else
                ' Down divides by 1.25 rounded down: 125 gives 100, 100 gives 80, and 1 stays 1
                ' through the floor of 1.
                playbackPeriodMilliseconds = Math.Max(1, CInt(Math.Floor(playbackPeriodMilliseconds / 1.25)))
            End If
            RaiseEvent PlaybackPeriodChanged(playbackPeriodMilliseconds)
            UpdatePlaybackRateLabel()
            ' Marking the key handled and suppressed stops the focused control from also acting on
            ' the arrow.
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Private Sub UpdatePlaybackRateLabel()
        ' For example, 125 ms gives "125 ms  (8/s)" and 3 ms gives a rate of 333.333/s.
        Dim framesPerSecond As Double = 1000.0 / Math.Max(1, playbackPeriodMilliseconds)
        playbackRateLabel.Text = $"{playbackPeriodMilliseconds:N0} ms  ({framesPerSecond:0.###}/s)  "
    End Sub

    Public Sub SetSpectrum(values As UInt16(), lowFrequencyHz As Double, highFrequencyHz As Double,
                           adcMaximum As Integer, description As String,
                           Optional temperatureLookup As Func(Of Integer, Double, Double?) = Nothing)
        plot.SetSpectrum(values, lowFrequencyHz, highFrequencyHz, adcMaximum, temperatureLookup)
        sourceLabel.Text = description
        UpdateRangeLabel(adcMaximum)
    End Sub

    Private Sub RangeChanged(sender As Object, e As EventArgs)
        plot.VerticalPercent = rangeSlider.Value
        UpdateRangeLabel(plot.AdcMaximum)
    End Sub
    Private Sub UpdateRangeLabel(adcMaximum As Integer)
        ' The plot's full ADC range is scaled by the slider percent and rounded up, e.g. 4095 at
        ' 50% gives 2048, never below 1.
        Dim displayedMaximum = Math.Max(1, CInt(Math.Ceiling(adcMaximum * rangeSlider.Value / 100.0)))
        rangeLabel.Text = $"Y max {displayedMaximum:N0}  "
    End Sub

End Class
