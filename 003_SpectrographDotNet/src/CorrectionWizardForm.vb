''' <summary>Shows a running correction capture and lets the user cancel it.</summary>
Public Class CorrectionWizardForm
    Inherits Form

    Private ReadOnly statusLabel As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    ''' <summary>
    ''' Maximum is 60 to match the 60-second capture, and the timer advances the bar once a second.
    ''' </summary>
    Private ReadOnly captureProgress As New ProgressBar With {.Dock = DockStyle.Bottom, .Maximum = 60}
    Private ReadOnly cancelCaptureButton As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom, .Height = 32}
    Private ReadOnly captureTimer As New Timer With {.Interval = 1000}
    Private captureStartedUtc As Date
    ''' <summary>
    ''' ShowSaving sets this flag, so a close after the capture has ended raises no CaptureCanceled.
    ''' </summary>
    Private captureEnded As Boolean

    ''' <summary>Raised by the Cancel button, or by closing the window before the capture ends.</summary>
    Public Event CaptureCanceled()

    Public Sub New()
        Text = "Create Correction File"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(380, 140)
        Controls.Add(statusLabel)
        Controls.Add(captureProgress)
        Controls.Add(cancelCaptureButton)
        ' Cancel only closes the window, and OnFormClosed turns that into CaptureCanceled.
        AddHandler cancelCaptureButton.Click, Sub() Close()
        AddHandler captureTimer.Tick, Sub()
                                          ' Elapsed time is capped at 60 so Value never exceeds
                                          ' Maximum. CInt rounds, so 12.6 s shows as 13.
                                          Dim seconds = CInt(Math.Min(60, (Date.UtcNow - captureStartedUtc).TotalSeconds))
                                          captureProgress.Value = seconds
                                          statusLabel.Text = $"Averaging every channel: {seconds} of 60 seconds…"
                                      End Sub
    End Sub

    Public Sub BeginCapture()
        captureStartedUtc = Date.UtcNow
        captureProgress.Value = 0
        statusLabel.Text = "Averaging every channel: 0 of 60 seconds…"
        captureTimer.Start()
    End Sub

    Public Sub ShowSaving()
        captureEnded = True
        captureTimer.Stop()
        captureProgress.Value = captureProgress.Maximum
        cancelCaptureButton.Enabled = False
        statusLabel.Text = "Saving the correction file…"
        ' Refresh repaints the label immediately instead of waiting for the next paint message.
        statusLabel.Refresh()
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        captureTimer.Stop()
        ' Any close before ShowSaving counts as a cancellation, and the flag makes sure it is
        ' raised only once.
        If Not captureEnded Then
            captureEnded = True
            RaiseEvent CaptureCanceled()
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The timer is owned by this form and disposed with it.
        If disposing Then captureTimer.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
