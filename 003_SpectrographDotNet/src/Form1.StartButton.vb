' Makes the local radio button a toggle: one click cancels an armed schedule, stops a connected
' receiver, arms a schedule or starts the receiver at once. Separately, it sends SDRplay
' attenuation, offset and gain as control commands and feeds each reply into the automatic
' settings.
Imports System.IO.Ports
Imports System.Globalization
Imports System.Net.NetworkInformation

Partial Public Class Form1
    Inherits Form

    Private Async Function ApplySdrPlayControlSettingsAsync(attenuation As Double, offset As Double, gain As Double) As Task
        ' Invariant culture keeps a dot as the decimal separator whatever the machine's locale.
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        UpdateAutomaticSettingsFromResponse(Await rssClient.SendControlCommandAsync("SET|ATTEN|" & attenuation.ToString("0.###", inv), 3000))
        UpdateAutomaticSettingsFromResponse(Await rssClient.SendControlCommandAsync("SET|OFFSET|" & offset.ToString("0.########", inv), 3000))
        UpdateAutomaticSettingsFromResponse(Await rssClient.SendControlCommandAsync("SET|GAIN|" & gain.ToString("0.########", inv), 3000))
    End Function

    Private Async Sub LocalRadioStartClicked(sender As Object, e As EventArgs)
        ' Checking the armed schedule before the connection means a click while armed cancels the
        ' schedule.
        If scheduleArmed Then
            Await CancelScheduleAsync()
            Return
        End If

        If LocalReceiverConnected() Then
            Await StopLocalReceiverAsync()
            Return
        End If

        If appOptions.ScheduleEnabled Then
            If Not ValidateSchedule() Then Return
            scheduleArmed = True
            scheduleTimer.Start()
            localRadioStartButton.Text = "Cancel Schedule"
            Add2Log("Schedule armed.")
            ' The schedule is evaluated at once instead of waiting for the timer's first tick.
            Await EvaluateScheduleAsync(ScheduleNow())
            Return
        End If

        Await StartLocalReceiverNowAsync()
    End Sub
End Class
