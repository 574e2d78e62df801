<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormCalibrator
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainSplit = New System.Windows.Forms.SplitContainer()
        Me.stepsPanel = New System.Windows.Forms.Panel()
        Me.stepLed0 = New System.Windows.Forms.Label()
        Me.stepText0 = New System.Windows.Forms.Label()
        Me.stepLed1 = New System.Windows.Forms.Label()
        Me.stepText1 = New System.Windows.Forms.Label()
        Me.stepLed2 = New System.Windows.Forms.Label()
        Me.stepText2 = New System.Windows.Forms.Label()
        Me.stepLed3 = New System.Windows.Forms.Label()
        Me.stepText3 = New System.Windows.Forms.Label()
        Me.stepLed4 = New System.Windows.Forms.Label()
        Me.stepText4 = New System.Windows.Forms.Label()
        Me.stepLed5 = New System.Windows.Forms.Label()
        Me.stepText5 = New System.Windows.Forms.Label()
        Me.stepLed6 = New System.Windows.Forms.Label()
        Me.stepText6 = New System.Windows.Forms.Label()
        Me.stepLed7 = New System.Windows.Forms.Label()
        Me.stepText7 = New System.Windows.Forms.Label()
        Me.stepLed8 = New System.Windows.Forms.Label()
        Me.stepText8 = New System.Windows.Forms.Label()
        Me.stepLed9 = New System.Windows.Forms.Label()
        Me.stepText9 = New System.Windows.Forms.Label()
        Me.stepLed10 = New System.Windows.Forms.Label()
        Me.stepText10 = New System.Windows.Forms.Label()
        Me.stepLed11 = New System.Windows.Forms.Label()
        Me.stepText11 = New System.Windows.Forms.Label()
        Me.stepLed12 = New System.Windows.Forms.Label()
        Me.stepText12 = New System.Windows.Forms.Label()
        Me.stepLed13 = New System.Windows.Forms.Label()
        Me.stepText13 = New System.Windows.Forms.Label()
        Me.stepLed14 = New System.Windows.Forms.Label()
        Me.stepText14 = New System.Windows.Forms.Label()
        Me.stepLed15 = New System.Windows.Forms.Label()
        Me.stepText15 = New System.Windows.Forms.Label()
        Me.hardwareStatusPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.firmwareLabel = New System.Windows.Forms.Label()
        Me.firmwareValue = New System.Windows.Forms.Label()
        Me.durationLabel = New System.Windows.Forms.Label()
        Me.stepDurationValue = New System.Windows.Forms.Label()
        Me.portLabel = New System.Windows.Forms.Label()
        Me.comPortValue = New System.Windows.Forms.Label()
        Me.receivedLabel = New System.Windows.Forms.Label()
        Me.lastReceivedValue = New System.Windows.Forms.Label()
        Me.commandPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.commandText = New System.Windows.Forms.TextBox()
        Me.sendCommandButton = New System.Windows.Forms.Button()
        Me.commandLabel = New System.Windows.Forms.Label()
        Me.plotPanel = New System.Windows.Forms.Panel()
        Me.headingLabel = New System.Windows.Forms.Label()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.startButton = New System.Windows.Forms.Button()
        Me.autoCalibrationButton = New System.Windows.Forms.Button()
        Me.completeStepButton = New System.Windows.Forms.Button()
        Me.cancelCalibrationButton = New System.Windows.Forms.Button()
        Me.erasePlotButton = New System.Windows.Forms.Button()
        Me.closeButton = New System.Windows.Forms.Button()
        Me.buttonPanel = New System.Windows.Forms.FlowLayoutPanel()
        Me.makeDefaultButton = New System.Windows.Forms.Button()
        Me.calibrationMenu = New System.Windows.Forms.MenuStrip()
        Me.fileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.loadFileMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.newPlotMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.settingsMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        CType(Me.mainSplit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mainSplit.Panel1.SuspendLayout()
        Me.mainSplit.Panel2.SuspendLayout()
        Me.mainSplit.SuspendLayout()
        Me.stepsPanel.SuspendLayout()
        Me.hardwareStatusPanel.SuspendLayout()
        Me.commandPanel.SuspendLayout()
        Me.buttonPanel.SuspendLayout()
        Me.calibrationMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'mainSplit
        '
        Me.mainSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mainSplit.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.mainSplit.Location = New System.Drawing.Point(12, 76)
        Me.mainSplit.Name = "mainSplit"
        '
        'mainSplit.Panel1
        '
        Me.mainSplit.Panel1.Controls.Add(Me.stepsPanel)
        Me.mainSplit.Panel1.Controls.Add(Me.hardwareStatusPanel)
        '
        'mainSplit.Panel2
        '
        Me.mainSplit.Panel2.Controls.Add(Me.plotPanel)
        Me.mainSplit.Size = New System.Drawing.Size(1000, 546)
        Me.mainSplit.SplitterDistance = 285
        Me.mainSplit.TabIndex = 0
        '
        'stepsPanel
        '
        Me.stepsPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.stepsPanel.Controls.Add(Me.stepLed0)
        Me.stepsPanel.Controls.Add(Me.stepText0)
        Me.stepsPanel.Controls.Add(Me.stepLed1)
        Me.stepsPanel.Controls.Add(Me.stepText1)
        Me.stepsPanel.Controls.Add(Me.stepLed2)
        Me.stepsPanel.Controls.Add(Me.stepText2)
        Me.stepsPanel.Controls.Add(Me.stepLed3)
        Me.stepsPanel.Controls.Add(Me.stepText3)
        Me.stepsPanel.Controls.Add(Me.stepLed4)
        Me.stepsPanel.Controls.Add(Me.stepText4)
        Me.stepsPanel.Controls.Add(Me.stepLed5)
        Me.stepsPanel.Controls.Add(Me.stepText5)
        Me.stepsPanel.Controls.Add(Me.stepLed6)
        Me.stepsPanel.Controls.Add(Me.stepText6)
        Me.stepsPanel.Controls.Add(Me.stepLed7)
        Me.stepsPanel.Controls.Add(Me.stepText7)
        Me.stepsPanel.Controls.Add(Me.stepLed8)
        Me.stepsPanel.Controls.Add(Me.stepText8)
        Me.stepsPanel.Controls.Add(Me.stepLed9)
        Me.stepsPanel.Controls.Add(Me.stepText9)
        Me.stepsPanel.Controls.Add(Me.stepLed10)
        Me.stepsPanel.Controls.Add(Me.stepText10)
        Me.stepsPanel.Controls.Add(Me.stepLed11)
        Me.stepsPanel.Controls.Add(Me.stepText11)
        Me.stepsPanel.Controls.Add(Me.stepLed12)
        Me.stepsPanel.Controls.Add(Me.stepText12)
        Me.stepsPanel.Controls.Add(Me.stepLed13)
        Me.stepsPanel.Controls.Add(Me.stepText13)
        Me.stepsPanel.Controls.Add(Me.stepLed14)
        Me.stepsPanel.Controls.Add(Me.stepText14)
        Me.stepsPanel.Controls.Add(Me.stepLed15)
        Me.stepsPanel.Controls.Add(Me.stepText15)
        Me.stepsPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.stepsPanel.Location = New System.Drawing.Point(0, 0)
        Me.stepsPanel.Name = "stepsPanel"
        Me.stepsPanel.Size = New System.Drawing.Size(285, 391)
        Me.stepsPanel.TabIndex = 0
        '
        'stepLed0
        '
        Me.stepLed0.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed0.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed0.Location = New System.Drawing.Point(12, 356)
        Me.stepLed0.Name = "stepLed0"
        Me.stepLed0.Size = New System.Drawing.Size(16, 16)
        Me.stepLed0.TabIndex = 0
        '
        'stepText0
        '
        Me.stepText0.Location = New System.Drawing.Point(38, 353)
        Me.stepText0.Name = "stepText0"
        Me.stepText0.Size = New System.Drawing.Size(220, 23)
        Me.stepText0.TabIndex = 1
        Me.stepText0.Text = "Step 00"
        Me.stepText0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed1
        '
        Me.stepLed1.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed1.Location = New System.Drawing.Point(12, 333)
        Me.stepLed1.Name = "stepLed1"
        Me.stepLed1.Size = New System.Drawing.Size(16, 16)
        Me.stepLed1.TabIndex = 2
        '
        'stepText1
        '
        Me.stepText1.Location = New System.Drawing.Point(38, 330)
        Me.stepText1.Name = "stepText1"
        Me.stepText1.Size = New System.Drawing.Size(220, 23)
        Me.stepText1.TabIndex = 3
        Me.stepText1.Text = "Step 01"
        Me.stepText1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed2
        '
        Me.stepLed2.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed2.Location = New System.Drawing.Point(12, 310)
        Me.stepLed2.Name = "stepLed2"
        Me.stepLed2.Size = New System.Drawing.Size(16, 16)
        Me.stepLed2.TabIndex = 4
        '
        'stepText2
        '
        Me.stepText2.Location = New System.Drawing.Point(38, 307)
        Me.stepText2.Name = "stepText2"
        Me.stepText2.Size = New System.Drawing.Size(220, 23)
        Me.stepText2.TabIndex = 5
        Me.stepText2.Text = "Step 02"
        Me.stepText2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed3
        '
        Me.stepLed3.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed3.Location = New System.Drawing.Point(12, 287)
        Me.stepLed3.Name = "stepLed3"
        Me.stepLed3.Size = New System.Drawing.Size(16, 16)
        Me.stepLed3.TabIndex = 6
        '
        'stepText3
        '
        Me.stepText3.Location = New System.Drawing.Point(38, 284)
        Me.stepText3.Name = "stepText3"
        Me.stepText3.Size = New System.Drawing.Size(220, 23)
        Me.stepText3.TabIndex = 7
        Me.stepText3.Text = "Step 03"
        Me.stepText3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed4
        '
        Me.stepLed4.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed4.Location = New System.Drawing.Point(12, 264)
        Me.stepLed4.Name = "stepLed4"
        Me.stepLed4.Size = New System.Drawing.Size(16, 16)
        Me.stepLed4.TabIndex = 8
        '
        'stepText4
        '
        Me.stepText4.Location = New System.Drawing.Point(38, 261)
        Me.stepText4.Name = "stepText4"
        Me.stepText4.Size = New System.Drawing.Size(220, 23)
        Me.stepText4.TabIndex = 9
        Me.stepText4.Text = "Step 04"
        Me.stepText4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed5
        '
        Me.stepLed5.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed5.Location = New System.Drawing.Point(12, 241)
        Me.stepLed5.Name = "stepLed5"
        Me.stepLed5.Size = New System.Drawing.Size(16, 16)
        Me.stepLed5.TabIndex = 10
        '
        'stepText5
        '
        Me.stepText5.Location = New System.Drawing.Point(38, 238)
        Me.stepText5.Name = "stepText5"
        Me.stepText5.Size = New System.Drawing.Size(220, 23)
        Me.stepText5.TabIndex = 11
        Me.stepText5.Text = "Step 05"
        Me.stepText5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed6
        '
        Me.stepLed6.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed6.Location = New System.Drawing.Point(12, 218)
        Me.stepLed6.Name = "stepLed6"
        Me.stepLed6.Size = New System.Drawing.Size(16, 16)
        Me.stepLed6.TabIndex = 12
        '
        'stepText6
        '
        Me.stepText6.Location = New System.Drawing.Point(38, 215)
        Me.stepText6.Name = "stepText6"
        Me.stepText6.Size = New System.Drawing.Size(220, 23)
        Me.stepText6.TabIndex = 13
        Me.stepText6.Text = "Step 06"
        Me.stepText6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed7
        '
        Me.stepLed7.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed7.Location = New System.Drawing.Point(12, 195)
        Me.stepLed7.Name = "stepLed7"
        Me.stepLed7.Size = New System.Drawing.Size(16, 16)
        Me.stepLed7.TabIndex = 14
        '
        'stepText7
        '
        Me.stepText7.Location = New System.Drawing.Point(38, 192)
        Me.stepText7.Name = "stepText7"
        Me.stepText7.Size = New System.Drawing.Size(220, 23)
        Me.stepText7.TabIndex = 15
        Me.stepText7.Text = "Step 07"
        Me.stepText7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed8
        '
        Me.stepLed8.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed8.Location = New System.Drawing.Point(12, 172)
        Me.stepLed8.Name = "stepLed8"
        Me.stepLed8.Size = New System.Drawing.Size(16, 16)
        Me.stepLed8.TabIndex = 16
        '
        'stepText8
        '
        Me.stepText8.Location = New System.Drawing.Point(38, 169)
        Me.stepText8.Name = "stepText8"
        Me.stepText8.Size = New System.Drawing.Size(220, 23)
        Me.stepText8.TabIndex = 17
        Me.stepText8.Text = "Step 08"
        Me.stepText8.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed9
        '
        Me.stepLed9.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed9.Location = New System.Drawing.Point(12, 149)
        Me.stepLed9.Name = "stepLed9"
        Me.stepLed9.Size = New System.Drawing.Size(16, 16)
        Me.stepLed9.TabIndex = 18
        '
        'stepText9
        '
        Me.stepText9.Location = New System.Drawing.Point(38, 146)
        Me.stepText9.Name = "stepText9"
        Me.stepText9.Size = New System.Drawing.Size(220, 23)
        Me.stepText9.TabIndex = 19
        Me.stepText9.Text = "Step 09"
        Me.stepText9.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed10
        '
        Me.stepLed10.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed10.Location = New System.Drawing.Point(12, 126)
        Me.stepLed10.Name = "stepLed10"
        Me.stepLed10.Size = New System.Drawing.Size(16, 16)
        Me.stepLed10.TabIndex = 20
        '
        'stepText10
        '
        Me.stepText10.Location = New System.Drawing.Point(38, 123)
        Me.stepText10.Name = "stepText10"
        Me.stepText10.Size = New System.Drawing.Size(220, 23)
        Me.stepText10.TabIndex = 21
        Me.stepText10.Text = "Step 10"
        Me.stepText10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed11
        '
        Me.stepLed11.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed11.Location = New System.Drawing.Point(12, 103)
        Me.stepLed11.Name = "stepLed11"
        Me.stepLed11.Size = New System.Drawing.Size(16, 16)
        Me.stepLed11.TabIndex = 22
        '
        'stepText11
        '
        Me.stepText11.Location = New System.Drawing.Point(38, 100)
        Me.stepText11.Name = "stepText11"
        Me.stepText11.Size = New System.Drawing.Size(220, 23)
        Me.stepText11.TabIndex = 23
        Me.stepText11.Text = "Step 11"
        Me.stepText11.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed12
        '
        Me.stepLed12.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed12.Location = New System.Drawing.Point(12, 80)
        Me.stepLed12.Name = "stepLed12"
        Me.stepLed12.Size = New System.Drawing.Size(16, 16)
        Me.stepLed12.TabIndex = 24
        '
        'stepText12
        '
        Me.stepText12.Location = New System.Drawing.Point(38, 77)
        Me.stepText12.Name = "stepText12"
        Me.stepText12.Size = New System.Drawing.Size(220, 23)
        Me.stepText12.TabIndex = 25
        Me.stepText12.Text = "Step 12"
        Me.stepText12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed13
        '
        Me.stepLed13.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed13.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed13.Location = New System.Drawing.Point(12, 57)
        Me.stepLed13.Name = "stepLed13"
        Me.stepLed13.Size = New System.Drawing.Size(16, 16)
        Me.stepLed13.TabIndex = 26
        '
        'stepText13
        '
        Me.stepText13.Location = New System.Drawing.Point(38, 54)
        Me.stepText13.Name = "stepText13"
        Me.stepText13.Size = New System.Drawing.Size(220, 23)
        Me.stepText13.TabIndex = 27
        Me.stepText13.Text = "Step 13"
        Me.stepText13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed14
        '
        Me.stepLed14.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed14.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed14.Location = New System.Drawing.Point(12, 34)
        Me.stepLed14.Name = "stepLed14"
        Me.stepLed14.Size = New System.Drawing.Size(16, 16)
        Me.stepLed14.TabIndex = 28
        '
        'stepText14
        '
        Me.stepText14.Location = New System.Drawing.Point(38, 31)
        Me.stepText14.Name = "stepText14"
        Me.stepText14.Size = New System.Drawing.Size(220, 23)
        Me.stepText14.TabIndex = 29
        Me.stepText14.Text = "Step 14"
        Me.stepText14.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'stepLed15
        '
        Me.stepLed15.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.stepLed15.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.stepLed15.Location = New System.Drawing.Point(12, 11)
        Me.stepLed15.Name = "stepLed15"
        Me.stepLed15.Size = New System.Drawing.Size(16, 16)
        Me.stepLed15.TabIndex = 30
        '
        'stepText15
        '
        Me.stepText15.Location = New System.Drawing.Point(38, 8)
        Me.stepText15.Name = "stepText15"
        Me.stepText15.Size = New System.Drawing.Size(220, 23)
        Me.stepText15.TabIndex = 31
        Me.stepText15.Text = "Step 15"
        Me.stepText15.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'hardwareStatusPanel
        '
        Me.hardwareStatusPanel.ColumnCount = 2
        Me.hardwareStatusPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 95.0!))
        Me.hardwareStatusPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.hardwareStatusPanel.Controls.Add(Me.firmwareLabel, 0, 0)
        Me.hardwareStatusPanel.Controls.Add(Me.firmwareValue, 1, 0)
        Me.hardwareStatusPanel.Controls.Add(Me.durationLabel, 0, 1)
        Me.hardwareStatusPanel.Controls.Add(Me.stepDurationValue, 1, 1)
        Me.hardwareStatusPanel.Controls.Add(Me.portLabel, 0, 2)
        Me.hardwareStatusPanel.Controls.Add(Me.comPortValue, 1, 2)
        Me.hardwareStatusPanel.Controls.Add(Me.receivedLabel, 0, 3)
        Me.hardwareStatusPanel.Controls.Add(Me.lastReceivedValue, 1, 3)
        Me.hardwareStatusPanel.Controls.Add(Me.commandPanel, 1, 4)
        Me.hardwareStatusPanel.Controls.Add(Me.commandLabel, 0, 4)
        Me.hardwareStatusPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.hardwareStatusPanel.Location = New System.Drawing.Point(0, 391)
        Me.hardwareStatusPanel.Name = "hardwareStatusPanel"
        Me.hardwareStatusPanel.Padding = New System.Windows.Forms.Padding(8, 4, 8, 4)
        Me.hardwareStatusPanel.RowCount = 5
        Me.hardwareStatusPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27.0!))
        Me.hardwareStatusPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27.0!))
        Me.hardwareStatusPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27.0!))
        Me.hardwareStatusPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31.0!))
        Me.hardwareStatusPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.hardwareStatusPanel.Size = New System.Drawing.Size(285, 155)
        Me.hardwareStatusPanel.TabIndex = 1
        '
        'firmwareLabel
        '
        Me.firmwareLabel.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.firmwareLabel.AutoSize = True
        Me.firmwareLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.firmwareLabel.Location = New System.Drawing.Point(11, 4)
        Me.firmwareLabel.Name = "firmwareLabel"
        Me.firmwareLabel.Size = New System.Drawing.Size(63, 27)
        Me.firmwareLabel.TabIndex = 0
        Me.firmwareLabel.Text = "Firmware Version"
        Me.firmwareLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'firmwareValue
        '
        Me.firmwareValue.BackColor = System.Drawing.Color.Transparent
        Me.firmwareValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.firmwareValue.Location = New System.Drawing.Point(106, 4)
        Me.firmwareValue.Name = "firmwareValue"
        Me.firmwareValue.Size = New System.Drawing.Size(168, 27)
        Me.firmwareValue.TabIndex = 1
        Me.firmwareValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'durationLabel
        '
        Me.durationLabel.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.durationLabel.AutoSize = True
        Me.durationLabel.Location = New System.Drawing.Point(11, 37)
        Me.durationLabel.Name = "durationLabel"
        Me.durationLabel.Size = New System.Drawing.Size(78, 15)
        Me.durationLabel.TabIndex = 2
        Me.durationLabel.Text = "Step duration"
        '
        'stepDurationValue
        '
        Me.stepDurationValue.BackColor = System.Drawing.Color.Transparent
        Me.stepDurationValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.stepDurationValue.Location = New System.Drawing.Point(106, 31)
        Me.stepDurationValue.Name = "stepDurationValue"
        Me.stepDurationValue.Size = New System.Drawing.Size(168, 27)
        Me.stepDurationValue.TabIndex = 3
        Me.stepDurationValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'portLabel
        '
        Me.portLabel.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.portLabel.AutoSize = True
        Me.portLabel.Location = New System.Drawing.Point(11, 64)
        Me.portLabel.Name = "portLabel"
        Me.portLabel.Size = New System.Drawing.Size(60, 15)
        Me.portLabel.TabIndex = 4
        Me.portLabel.Text = "COM port"
        '
        'comPortValue
        '
        Me.comPortValue.BackColor = System.Drawing.Color.Transparent
        Me.comPortValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.comPortValue.Location = New System.Drawing.Point(106, 58)
        Me.comPortValue.Name = "comPortValue"
        Me.comPortValue.Size = New System.Drawing.Size(168, 27)
        Me.comPortValue.TabIndex = 5
        Me.comPortValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'receivedLabel
        '
        Me.receivedLabel.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.receivedLabel.AutoSize = True
        Me.receivedLabel.Location = New System.Drawing.Point(11, 93)
        Me.receivedLabel.Name = "receivedLabel"
        Me.receivedLabel.Size = New System.Drawing.Size(75, 15)
        Me.receivedLabel.TabIndex = 6
        Me.receivedLabel.Text = "Last received"
        '
        'lastReceivedValue
        '
        Me.lastReceivedValue.BackColor = System.Drawing.Color.Transparent
        Me.lastReceivedValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lastReceivedValue.Location = New System.Drawing.Point(106, 85)
        Me.lastReceivedValue.Name = "lastReceivedValue"
        Me.lastReceivedValue.Size = New System.Drawing.Size(168, 31)
        Me.lastReceivedValue.TabIndex = 7
        Me.lastReceivedValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'commandPanel
        '
        Me.commandPanel.ColumnCount = 2
        Me.commandPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.commandPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.commandPanel.Controls.Add(Me.commandText, 0, 0)
        Me.commandPanel.Controls.Add(Me.sendCommandButton, 1, 0)
        Me.commandPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.commandPanel.Location = New System.Drawing.Point(106, 119)
        Me.commandPanel.Name = "commandPanel"
        Me.commandPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.commandPanel.Size = New System.Drawing.Size(168, 29)
        Me.commandPanel.TabIndex = 9
        '
        'commandText
        '
        Me.commandText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.commandText.Location = New System.Drawing.Point(3, 3)
        Me.commandText.Name = "commandText"
        Me.commandText.Size = New System.Drawing.Size(81, 23)
        Me.commandText.TabIndex = 0
        '
        'sendCommandButton
        '
        Me.sendCommandButton.AutoSize = True
        Me.sendCommandButton.Location = New System.Drawing.Point(90, 3)
        Me.sendCommandButton.Name = "sendCommandButton"
        Me.sendCommandButton.Size = New System.Drawing.Size(75, 23)
        Me.sendCommandButton.TabIndex = 1
        Me.sendCommandButton.Text = "Send"
        '
        'commandLabel
        '
        Me.commandLabel.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.commandLabel.AutoSize = True
        Me.commandLabel.Location = New System.Drawing.Point(11, 126)
        Me.commandLabel.Name = "commandLabel"
        Me.commandLabel.Size = New System.Drawing.Size(64, 15)
        Me.commandLabel.TabIndex = 8
        Me.commandLabel.Text = "Command"
        '
        'plotPanel
        '
        Me.plotPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(8, Byte), Integer), CType(CType(18, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.plotPanel.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.plotPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.plotPanel.Location = New System.Drawing.Point(0, 0)
        Me.plotPanel.Name = "plotPanel"
        Me.plotPanel.Size = New System.Drawing.Size(711, 546)
        Me.plotPanel.TabIndex = 0
        '
        'headingLabel
        '
        Me.headingLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.headingLabel.Font = New System.Drawing.Font("Segoe UI", 16.0!, System.Drawing.FontStyle.Bold)
        Me.headingLabel.Location = New System.Drawing.Point(12, 34)
        Me.headingLabel.Name = "headingLabel"
        Me.headingLabel.Size = New System.Drawing.Size(1000, 42)
        Me.headingLabel.TabIndex = 1
        Me.headingLabel.Text = "Calibration — ADC Value vs. Antenna Temperature"
        Me.headingLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'statusLabel
        '
        Me.statusLabel.AutoEllipsis = True
        Me.statusLabel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.statusLabel.Location = New System.Drawing.Point(12, 622)
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Padding = New System.Windows.Forms.Padding(2, 7, 2, 0)
        Me.statusLabel.Size = New System.Drawing.Size(1000, 34)
        Me.statusLabel.TabIndex = 2
        Me.statusLabel.Text = "Ready. Live receiver sweeps will be averaged while a step is active."
        Me.statusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'startButton
        '
        Me.startButton.AutoSize = True
        Me.startButton.Location = New System.Drawing.Point(3, 11)
        Me.startButton.Name = "startButton"
        Me.startButton.Size = New System.Drawing.Size(102, 25)
        Me.startButton.TabIndex = 0
        Me.startButton.Text = "Start Calibration"
        '
        'completeStepButton
        '
        Me.completeStepButton.AutoSize = True
        Me.completeStepButton.Enabled = False
        Me.completeStepButton.Location = New System.Drawing.Point(111, 11)
        Me.completeStepButton.Name = "completeStepButton"
        Me.completeStepButton.Size = New System.Drawing.Size(95, 25)
        Me.completeStepButton.TabIndex = 1
        Me.completeStepButton.Text = "Complete Step"
        '
        'autoCalibrationButton
        '
        Me.autoCalibrationButton.AutoSize = True
        Me.autoCalibrationButton.Location = New System.Drawing.Point(111, 11)
        Me.autoCalibrationButton.Name = "autoCalibrationButton"
        Me.autoCalibrationButton.Size = New System.Drawing.Size(75, 25)
        Me.autoCalibrationButton.TabIndex = 1
        Me.autoCalibrationButton.Text = "Auto Tune"
        Me.autoCalibrationButton.UseVisualStyleBackColor = True
        '
        'cancelCalibrationButton
        '
        Me.cancelCalibrationButton.AutoSize = False
        Me.cancelCalibrationButton.BackColor = System.Drawing.Color.Firebrick
        Me.cancelCalibrationButton.Enabled = True
        Me.cancelCalibrationButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cancelCalibrationButton.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.cancelCalibrationButton.ForeColor = System.Drawing.Color.White
        Me.cancelCalibrationButton.Location = New System.Drawing.Point(212, 11)
        Me.cancelCalibrationButton.Name = "cancelCalibrationButton"
        Me.cancelCalibrationButton.Size = New System.Drawing.Size(150, 30)
        Me.cancelCalibrationButton.TabIndex = 2
        Me.cancelCalibrationButton.Text = "Cancel"
        '
        'closeButton
        '
        Me.closeButton.AutoSize = True
        Me.closeButton.Location = New System.Drawing.Point(449, 11)
        Me.closeButton.Name = "closeButton"
        Me.closeButton.Size = New System.Drawing.Size(75, 25)
        Me.closeButton.TabIndex = 4
        Me.closeButton.Text = "Close"
        '
        'buttonPanel
        '
        Me.buttonPanel.Controls.Add(Me.startButton)
        Me.buttonPanel.Controls.Add(Me.autoCalibrationButton)
        Me.buttonPanel.Controls.Add(Me.completeStepButton)
        Me.buttonPanel.Controls.Add(Me.cancelCalibrationButton)
        Me.buttonPanel.Controls.Add(Me.erasePlotButton)
        Me.buttonPanel.Controls.Add(Me.makeDefaultButton)
        Me.buttonPanel.Controls.Add(Me.closeButton)
        Me.buttonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.buttonPanel.Location = New System.Drawing.Point(12, 656)
        Me.buttonPanel.Name = "buttonPanel"
        Me.buttonPanel.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.buttonPanel.Size = New System.Drawing.Size(1000, 48)
        Me.buttonPanel.TabIndex = 3
        '
        'erasePlotButton
        '
        Me.erasePlotButton.AutoSize = True
        Me.erasePlotButton.Location = New System.Drawing.Point(293, 11)
        Me.erasePlotButton.Name = "erasePlotButton"
        Me.erasePlotButton.Size = New System.Drawing.Size(75, 25)
        Me.erasePlotButton.TabIndex = 3
        Me.erasePlotButton.Text = "Erase"
        '
        'makeDefaultButton
        '
        Me.makeDefaultButton.AutoSize = True
        Me.makeDefaultButton.Enabled = False
        Me.makeDefaultButton.Location = New System.Drawing.Point(374, 11)
        Me.makeDefaultButton.Name = "makeDefaultButton"
        Me.makeDefaultButton.Size = New System.Drawing.Size(150, 25)
        Me.makeDefaultButton.TabIndex = 4
        Me.makeDefaultButton.Text = "Make Loaded File Default"
        '
        'calibrationMenu
        '
        Me.calibrationMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.fileMenuItem, Me.settingsMenuItem})
        Me.calibrationMenu.Location = New System.Drawing.Point(12, 10)
        Me.calibrationMenu.Name = "calibrationMenu"
        Me.calibrationMenu.Size = New System.Drawing.Size(1000, 24)
        Me.calibrationMenu.TabIndex = 4
        '
        'fileMenuItem
        '
        Me.fileMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.loadFileMenuItem, Me.newPlotMenuItem})
        Me.fileMenuItem.Name = "fileMenuItem"
        Me.fileMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.fileMenuItem.Text = "&File"
        '
        'loadFileMenuItem
        '
        Me.loadFileMenuItem.Name = "loadFileMenuItem"
        Me.loadFileMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.loadFileMenuItem.Text = "&Load File…"
        '
        'newPlotMenuItem
        '
        Me.newPlotMenuItem.Name = "newPlotMenuItem"
        Me.newPlotMenuItem.Size = New System.Drawing.Size(130, 22)
        Me.newPlotMenuItem.Text = "&New Plot"
        '
        'settingsMenuItem
        '
        Me.settingsMenuItem.Name = "settingsMenuItem"
        Me.settingsMenuItem.Size = New System.Drawing.Size(70, 20)
        Me.settingsMenuItem.Text = "&Settings…"
        '
        'FormCalibrator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1024, 714)
        Me.Controls.Add(Me.mainSplit)
        Me.Controls.Add(Me.headingLabel)
        Me.Controls.Add(Me.statusLabel)
        Me.Controls.Add(Me.buttonPanel)
        Me.Controls.Add(Me.calibrationMenu)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.MainMenuStrip = Me.calibrationMenu
        Me.MinimumSize = New System.Drawing.Size(820, 600)
        Me.Name = "FormCalibrator"
        Me.Padding = New System.Windows.Forms.Padding(12, 10, 12, 10)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Calibrator Control"
        Me.mainSplit.Panel1.ResumeLayout(False)
        Me.mainSplit.Panel2.ResumeLayout(False)
        CType(Me.mainSplit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mainSplit.ResumeLayout(False)
        Me.stepsPanel.ResumeLayout(False)
        Me.hardwareStatusPanel.ResumeLayout(False)
        Me.hardwareStatusPanel.PerformLayout()
        Me.commandPanel.ResumeLayout(False)
        Me.commandPanel.PerformLayout()
        Me.buttonPanel.ResumeLayout(False)
        Me.buttonPanel.PerformLayout()
        Me.calibrationMenu.ResumeLayout(False)
        Me.calibrationMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents mainSplit As System.Windows.Forms.SplitContainer
    Friend WithEvents stepsPanel As System.Windows.Forms.Panel
    Friend WithEvents stepLed0 As System.Windows.Forms.Label
    Friend WithEvents stepText0 As System.Windows.Forms.Label
    Friend WithEvents stepLed1 As System.Windows.Forms.Label
    Friend WithEvents stepText1 As System.Windows.Forms.Label
    Friend WithEvents stepLed2 As System.Windows.Forms.Label
    Friend WithEvents stepText2 As System.Windows.Forms.Label
    Friend WithEvents stepLed3 As System.Windows.Forms.Label
    Friend WithEvents stepText3 As System.Windows.Forms.Label
    Friend WithEvents stepLed4 As System.Windows.Forms.Label
    Friend WithEvents stepText4 As System.Windows.Forms.Label
    Friend WithEvents stepLed5 As System.Windows.Forms.Label
    Friend WithEvents stepText5 As System.Windows.Forms.Label
    Friend WithEvents stepLed6 As System.Windows.Forms.Label
    Friend WithEvents stepText6 As System.Windows.Forms.Label
    Friend WithEvents stepLed7 As System.Windows.Forms.Label
    Friend WithEvents stepText7 As System.Windows.Forms.Label
    Friend WithEvents stepLed8 As System.Windows.Forms.Label
    Friend WithEvents stepText8 As System.Windows.Forms.Label
    Friend WithEvents stepLed9 As System.Windows.Forms.Label
    Friend WithEvents stepText9 As System.Windows.Forms.Label
    Friend WithEvents stepLed10 As System.Windows.Forms.Label
    Friend WithEvents stepText10 As System.Windows.Forms.Label
    Friend WithEvents stepLed11 As System.Windows.Forms.Label
    Friend WithEvents stepText11 As System.Windows.Forms.Label
    Friend WithEvents stepLed12 As System.Windows.Forms.Label
    Friend WithEvents stepText12 As System.Windows.Forms.Label
    Friend WithEvents stepLed13 As System.Windows.Forms.Label
    Friend WithEvents stepText13 As System.Windows.Forms.Label
    Friend WithEvents stepLed14 As System.Windows.Forms.Label
    Friend WithEvents stepText14 As System.Windows.Forms.Label
    Friend WithEvents stepLed15 As System.Windows.Forms.Label
    Friend WithEvents stepText15 As System.Windows.Forms.Label
    Friend WithEvents plotPanel As System.Windows.Forms.Panel
    Friend WithEvents headingLabel As System.Windows.Forms.Label
    Friend WithEvents statusLabel As System.Windows.Forms.Label
    Friend WithEvents startButton As System.Windows.Forms.Button
    Friend WithEvents autoCalibrationButton As System.Windows.Forms.Button
    Friend WithEvents completeStepButton As System.Windows.Forms.Button
    Friend WithEvents cancelCalibrationButton As System.Windows.Forms.Button
    Friend WithEvents erasePlotButton As System.Windows.Forms.Button
    Friend WithEvents closeButton As System.Windows.Forms.Button
    Friend WithEvents buttonPanel As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents calibrationMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents fileMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents loadFileMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents newPlotMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents settingsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents makeDefaultButton As System.Windows.Forms.Button
    Friend WithEvents hardwareStatusPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents firmwareLabel As System.Windows.Forms.Label
    Friend WithEvents durationLabel As System.Windows.Forms.Label
    Friend WithEvents portLabel As System.Windows.Forms.Label
    Friend WithEvents receivedLabel As System.Windows.Forms.Label
    Friend WithEvents commandLabel As System.Windows.Forms.Label
    Friend WithEvents firmwareValue As System.Windows.Forms.Label
    Friend WithEvents stepDurationValue As System.Windows.Forms.Label
    Friend WithEvents comPortValue As System.Windows.Forms.Label
    Friend WithEvents lastReceivedValue As System.Windows.Forms.Label
    Friend WithEvents commandPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents commandText As System.Windows.Forms.TextBox
    Friend WithEvents sendCommandButton As System.Windows.Forms.Button
End Class
