Imports System.Windows.Forms

Partial Public Class ScopeForm
    Inherits Form

    Private ReadOnly plot As SpectrumScopeControl = New SpectrumScopeControl()
    Private ReadOnly rangeSlider As TrackBar = New TrackBar()
    Private ReadOnly rangeLabel As Label = New Label()
    Private ReadOnly sourceLabel As Label = New Label()
    Private ReadOnly playbackButton As Button = New Button()
    Private ReadOnly playbackRateLabel As Label = New Label()

End Class
