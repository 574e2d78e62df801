' Runs a timed collection schedule. A timer tick passes the current schedule time to
' EvaluateScheduleAsync. Inside the window that GetScheduleWindow reports, it starts the receiver;
' outside that window, it stops the receiver, and it disarms a one-off schedule once that
' schedule's end has passed. The scheduleArmed and scheduleTickBusy flags are state shared by
' these methods and decide whether a tick does anything. All stopping goes through
' StopLocalReceiverAsync, which relabels the button from scheduleArmed. The form also starts and
' stops the server listener, and a second timer republishes to the server.
Partial Public Class Form1
    Inherits Form

    ' Stops the local receiver, or disconnects from the remote server, and updates the UI.
    Private Async Function StopLocalReceiverAsync() As Task

        localRadioStartButton.Enabled = False
        localRadioStartButton.Text = "Stopping…"

        ' When fsxReceiver is not connected, the remote client is disconnected instead, without
        ' its state being checked first.
        If fsxReceiver.IsConnected Then
            Await fsxReceiver.StopAsync()
        Else
            Await rssClient.DisconnectAsync()
        End If

        ' A stop while a schedule is still armed leaves the button reading "Cancel Schedule", so
        ' the user can still cancel.
        localRadioStartButton.Text = If(scheduleArmed, "Cancel Schedule", "Start")
        localRadioStartButton.Enabled = True

    End Function

    ''' <summary>
    ''' The caller cannot await this Async Sub wrapper; it serves event-style callers.
    ''' </summary>
    Private Async Sub StopLocalReceiver()
        Await StopLocalReceiverAsync()
    End Sub

    Private Async Sub CancelSchedule()
        Await CancelScheduleAsync()
    End Sub

    Private Async Function CancelScheduleAsync() As Task
        ' The flag is cleared before the awaited stop, so any tick arriving during that await
        ' returns at once.
        scheduleArmed = False
        scheduleTimer.Stop()

        If LocalReceiverConnected() Then
            Await StopLocalReceiverAsync()
        End If

        localRadioStartButton.Text = "Start"
        ShowScheduleStatus("Schedule canceled", Color.DimGray)
        Add2Log("Schedule canceled.")
    End Function

    Private Async Sub ScheduleTimerTick(sender As Object, e As EventArgs)
        Await EvaluateScheduleAsync(ScheduleNow())
    End Sub

    ' Evaluates schedule state transitions and updates control status messages.
    Private Async Function EvaluateScheduleAsync(now As Date) As Task
        ' scheduleTickBusy keeps a new tick from overlapping one still awaiting a start or stop.
        If Not scheduleArmed OrElse scheduleTickBusy Then Return

        scheduleTickBusy = True
        Try
            Dim runStart As Date
            Dim runEnd As Date
            Dim waitStart As Date

            ' GetScheduleWindow fills runStart, runEnd and waitStart by reference and returns True
            ' when now falls inside a run window.
            If GetScheduleWindow(now, runStart, runEnd, waitStart) Then
                If Not LocalReceiverConnected() Then
                    Dim started = Await StartLocalReceiverNowAsync()
                    ' A failed start leaves the schedule armed, so the next tick tries again.
                    If Not started Then Return

                    Add2Log($"Scheduled collection started; scheduled end {runEnd:yyyy-MM-dd HH:mm:ss}.")
                End If

                ShowScheduleStatus($"Schedule running ({ScheduleClockLabel()}) — ends {runEnd:MMM d HH:mm:ss}", Color.DarkGreen)
            Else
                If LocalReceiverConnected() Then
                    Await StopLocalReceiverAsync()
                    Add2Log("Scheduled collection ended.")
                End If

                ' A one-off schedule whose end has passed is disarmed here, while a daily schedule
                ' keeps waiting for waitStart.
                If Not appOptions.ScheduleRunDaily AndAlso now >= appOptions.ScheduleEnd Then
                    scheduleArmed = False
                    scheduleTimer.Stop()
                    localRadioStartButton.Text = "Start"
                    ShowScheduleStatus("Schedule complete", Color.DimGray)
                    Add2Log("Schedule completed.")
                Else
                    ShowScheduleStatus($"Waiting for scheduled start ({ScheduleClockLabel()}) — {waitStart:MMM d HH:mm:ss}", Color.DarkOrange)
                End If
            End If
        Finally
            ' The busy flag is released even after the early Return or an exception.
            scheduleTickBusy = False
        End Try
    End Function

    Private Async Sub ServerPublishTimerTick(sender As Object, e As EventArgs)
        Await PublishServerAsync(True)
    End Sub

    Private Async Sub StartServerListener()
        Try
            ' A listener failure is reported in the coordinates label, the log and a dialog rather
            ' than thrown to the caller.
            Await legacyServer.StartAsync(appOptions.ServerPort, appOptions.MaximumServerClients)
        Catch ex As Exception
            coordinates.Text = "Unable to start RSS server listener: " & ex.Message
            Add2Log("RSS server listener failed: " & ex.Message)
            MessageBox.Show(Me,
                            "The RSS server could not listen on TCP port " & appOptions.ServerPort & "." & vbCrLf & vbCrLf & ex.Message,
                            "RSS Server",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Sub StopServerListener()
        Await legacyServer.StopAsync()
    End Sub

End Class
