Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports SpectrographDotNet

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the spectrograph's Form1 on the test thread as its user would: menus, the chart's mouse and
''' keys, the dialogs it opens; and writes SPS files with the program's own LiveSpsRecorder.
''' </summary>
Friend Module Ui

    ''' <summary>A scratch folder for settings (Mono's LocalApplicationData follows XDG_DATA_HOME) and data.</summary>
    Friend ReadOnly Scratch As String = UseScratchFolder()

    Private Function UseScratchFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "spectrograph-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", folder)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend ReadOnly Property SettingsFile As String
        Get
            Return Path.Combine(Environment.GetEnvironmentVariable("XDG_DATA_HOME"), "CaldaTra Spectrograph", "settings.json")
        End Get
    End Property

    ''' <summary>Opens the window on the given settings, or default ones, keeping data in the scratch folder.</summary>
    Friend Function Open(Optional options As SpectrographOptions = Nothing) As Form1
        options = If(options, New SpectrographOptions())
        options.DataDirectory = Path.Combine(Scratch, "SpecData")
        SpectrographSettings.Save(options)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Opens the window on an SPS file through File > Open SPS.</summary>
    Friend Function OpenOn(spsPath As String) As Form1
        Dim form = Open()
        Answering(Sub() Menu(form, "File", "Open SPS"), Sub(window) ChooseFile(window, spsPath))
        WaitFor(Function() Field(Of Object)(form, "currentFile") IsNot Nothing)
        Return form
    End Function

    ''' <summary>
    ''' Writes an SPS file of 600 sweeps, 200 channels from 20 to 30 MHz, through LiveSpsRecorder. Values
    ''' rise with the channel (600 + 8 per channel, + 1500 on receiver 2) and a 4000 line climbs one
    ''' channel every 3 sweeps.
    ''' </summary>
    Friend Function WriteSps(receivers As Integer) As String
        Dim filePath = Path.Combine(Scratch, Guid.NewGuid().ToString("N") & ".sps")
        Dim preamble As New RssPreamble With {.CenterFrequencyHz = 25000000.0, .SpanHz = 10000000.0, .ChannelCount = 200, .ReceiverCount = receivers, .MaximumValue = 4095}
        Using recorder As New LiveSpsRecorder(filePath, preamble, New SpectrographOptions(), Date.UtcNow.AddMinutes(-10))
            For sweep = 0 To 599
                Dim values(receivers - 1)() As UShort
                For receiver = 0 To receivers - 1
                    values(receiver) = Enumerable.Range(0, 200).Select(Function(channel) CUShort(If(Math.Abs(channel - sweep \ 3) < 3, 4000, 600 + channel * 8 + receiver * 1500))).ToArray()
                Next
                recorder.Append(New RssSweepEventArgs(sweep, values))
            Next
        End Using
        Return filePath
    End Function

    Friend Function Field(Of T)(target As Object, name As String) As T
        Dim type = target.GetType()
        Do
            Dim found = type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If found IsNot Nothing Then Return DirectCast(found.GetValue(target), T)
            type = type.BaseType
        Loop
    End Function

    Friend Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Dim type = target.GetType()
        Do
            Dim found = type.GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            If found IsNot Nothing Then Return found.Invoke(target, args)
            type = type.BaseType
        Loop
    End Function

    ''' <summary>Clicks a menu item, e.g. Menu(form, "File", "Session Log…").</summary>
    Friend Sub Menu(form As Form, ParamArray path() As String)
        Dim items = form.MainMenuStrip.Items
        Dim item As ToolStripMenuItem = Nothing
        For Each name In path
            item = items.OfType(Of ToolStripMenuItem)().First(Function(candidate) candidate.Text.Replace("&", "").StartsWith(name))
            items = item.DropDownItems
        Next
        item.PerformClick()
    End Sub

    ''' <summary>
    ''' Runs the action; each window it opens is handed to answer (which closes it) as soon as it
    ''' shows, until the given number of windows came. Returns their captions. A window still open
    ''' two seconds after its answer is answered again (Mono's file dialogs now and then miss the first).
    ''' </summary>
    Friend Function Answering(action As Action, answer As Action(Of Form), Optional windows As Integer = 1) As List(Of String)
        Dim before = Application.OpenForms.Cast(Of Form)().ToList()
        Dim answered As New Dictionary(Of Form, Date)
        Dim captions As New List(Of String)
        Dim busy = False
        Using poll As New Windows.Forms.Timer With {.Interval = 100}
            AddHandler poll.Tick, Sub()
                                      If busy Then Return
                                      busy = True
                                      For Each window In Application.OpenForms.Cast(Of Form)().Except(before).Where(Function(candidate) candidate.Visible).ToList()
                                          If Not answered.ContainsKey(window) Then
                                              captions.Add(window.Text)
                                          ElseIf (Date.UtcNow - answered(window)).TotalSeconds < 2 Then
                                              Continue For
                                          End If
                                          answered(window) = Date.UtcNow
                                          answer(window)
                                      Next
                                      busy = False
                                  End Sub
            poll.Start()
            action()
            WaitFor(Function() captions.Count >= windows, 10)
        End Using
        Return captions
    End Function

    ''' <summary>Types a path into a file dialog's name box and presses its Save or Open button.</summary>
    Friend Sub ChooseFile(dialog As Form, filePath As String)
        Descendants(dialog).OfType(Of ComboBox)().First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text = filePath
        Descendants(dialog).OfType(Of Button)().First(Function(button) button.Text = "Save" OrElse button.Text = "Open").PerformClick()
    End Sub

    Private Function Descendants(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(Descendants(child)))
    End Function

    ''' <summary>Presses a message box's button.</summary>
    Friend Sub Dismiss(window As Form)
        Descendants(window).OfType(Of Button)().First().PerformClick()
    End Sub

    Friend Function Control(Of T As Control)(parent As Control, text As String) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso child.Text.Replace("&", "") = text Then Return DirectCast(child, T)
            Dim found = Control(Of T)(child, text)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Friend Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim timer = Stopwatch.StartNew()
        Do Until condition()
            If timer.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("The window did not get there in time.")
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Mouse and keys on the chart, as Windows Forms hands them to the control.</summary>
    Friend Sub Mouse(chart As Control, kind As String, x As Integer, y As Integer, Optional button As MouseButtons = MouseButtons.Left)
        Invoke(chart, "On" & kind, New MouseEventArgs(button, 1, x, y, 0))
        Application.DoEvents()
    End Sub

    Friend Function LogText() As String
        Return File.ReadAllText(Path.Combine(Scratch, "SpecData", "Session.log"))
    End Function

End Module
