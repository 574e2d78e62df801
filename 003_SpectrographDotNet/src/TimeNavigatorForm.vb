' Lets the user type a begin and end time or pick an earlier visited range, and raises
' RangeRequested for the host to act on. SetObservation must be called first to set the bounds,
' and it clears the history only when the observation key changes, ignoring case. Typed ranges are
' clamped to the observation and recorded in the history. Picking a history entry raises its range
' again without recording it twice. A user close only hides the form, so the same instance and its
' history are reused.
Option Strict On
Option Explicit On
''' <summary>
''' Allows the user to go back to any time range that has been visited in the
''' current observation of an SPC Spectrum Processing System (.sps) file.
''' </summary>
Partial Public NotInheritable Class TimeNavigatorForm
  Inherits Form
  ''' <summary>
  ''' Items of the history list, displayed through ToString.
  ''' </summary>
  Private NotInheritable Class VisitedRange

    Public Sub New(beginTime As Date, endTime As Date)
      Me.BeginTime = beginTime
      Me.EndTime = endTime
    End Sub

    Public ReadOnly Property BeginTime As Date
    Public ReadOnly Property EndTime As Date

    Public Overrides Function ToString() As String
      Return BeginTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) &
        "  →  " & EndTime.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function
  End Class

  Private observationKey As String = ""
  Private observationStart As Date
  Private observationEnd As Date
  ''' <summary>
  ''' Set while RequestRange selects a new entry from code, so HistorySelected does not raise the
  ''' same range a second time.
  ''' </summary>
  Private updatingHistory As Boolean
  Public Event RangeRequested(beginTime As Date, endTime As Date)

  Public Sub New()
    InitializeComponent()
  End Sub

  ''' <summary>
  ''' Resets the view history for a new observation and loads its time bounds.
  ''' </summary>
  Public Sub SetObservation(key As String, startTime As Date, finishTime As Date)
    ' A zero or negative span is widened to one second so clamping leaves a non-empty range.
    If finishTime <= startTime Then finishTime = startTime.AddSeconds(1)
    If Not String.Equals(observationKey, key, StringComparison.OrdinalIgnoreCase) Then
      observationKey = key
      historyList.Items.Clear()
    End If
    observationStart = startTime
    observationEnd = finishTime
    For Each picker As DateTimePicker In {beginDatePicker, endDatePicker}
      ' Limits are widened first because setting MinDate above the current MaxDate, or MaxDate
      ' below MinDate, throws.
      picker.MinDate = DateTimePicker.MinimumDateTime
      picker.MaxDate = DateTimePicker.MaximumDateTime
      picker.MinDate = observationStart.Date
      picker.MaxDate = observationEnd.Date
    Next
    SetBeginValue(observationStart)
    SetEndValue(observationEnd)
  End Sub

  Private Sub ApplyTypedRange(sender As Object, e As EventArgs)
    ' Joins the date from one picker with the time of day from the other.
    RequestRange(CombinedValue(beginDatePicker, beginTimePicker), CombinedValue(endDatePicker, endTimePicker), True)
  End Sub

  Private Sub HistorySelected(sender As Object, e As EventArgs)
    If updatingHistory Then Return
    Dim selectedRange As VisitedRange = TryCast(historyList.SelectedItem, VisitedRange)
    If selectedRange Is Nothing Then Return
    SetBeginValue(selectedRange.BeginTime)
    SetEndValue(selectedRange.EndTime)
    RaiseEvent RangeRequested(selectedRange.BeginTime, selectedRange.EndTime)
  End Sub

  Private Sub RequestRange(beginTime As Date, endTime As Date, addToHistory As Boolean)
    ' Clamps to the observation. For example, an observation of 10:00–12:00 with 09:00–11:00 typed
    ' gives 10:00–11:00.
    beginTime = If(beginTime < observationStart, observationStart, beginTime)
    endTime = If(endTime > observationEnd, observationEnd, endTime)
    ' A range that is empty or inverted after clamping is reported to the user and neither
    ' recorded nor raised.
    If endTime <= beginTime Then
      MessageBox.Show(Me, "End time must be later than begin time.", "Go to Time",
                      MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return
    End If
    If addToHistory Then
      Dim range As New VisitedRange(beginTime, endTime)
      updatingHistory = True
      historyList.Items.Add(range)
      historyList.SelectedIndex = historyList.Items.Count - 1
      updatingHistory = False
    End If
    RaiseEvent RangeRequested(beginTime, endTime)
  End Sub

  Private Shared Function CombinedValue(datePicker As DateTimePicker, timePicker As DateTimePicker) As Date
    Return datePicker.Value.Date.Add(timePicker.Value.TimeOfDay)
  End Function

  Private Sub SetBeginValue(value As Date)
    beginDatePicker.Value = value.Date
    beginTimePicker.Value = value
  End Sub

  Private Sub SetEndValue(value As Date)
    endDatePicker.Value = value.Date
    endTimePicker.Value = value
  End Sub

  ''' <summary>
  ''' A user close only hides the form; other close reasons, such as the application exiting, close
  ''' it normally.
  ''' </summary>
  Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
    If e.CloseReason = CloseReason.UserClosing Then
      e.Cancel = True
      Hide()
    Else
      MyBase.OnFormClosing(e)
    End If
  End Sub

End Class
