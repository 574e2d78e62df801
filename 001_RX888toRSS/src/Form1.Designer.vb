<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        btnDetect = New Button()
        btnLoadFirmware = New Button()
        btnReadSamples = New Button()
        btnSingleFft = New Button()
        btnAverageFft = New Button()
        btnStartContinuous = New Button()
        btnStopContinuous = New Button()
        btnTestAsync = New Button()
        btnTestPipeline = New Button()
        btnTestRss = New Button()
        lblStartFrequency = New Label()
        nudStartFrequency = New NumericUpDown()
        lblStopFrequency = New Label()
        nudStopFrequency = New NumericUpDown()
        lblAttenuation = New Label()
        nudAttenuation = New NumericUpDown()
        lblVga = New Label()
        nudVga = New NumericUpDown()
        chkShowTests = New CheckBox()
        lblOutputOffset = New Label()
        nudOutputOffset = New NumericUpDown()
        trkOutputOffset = New TrackBar()
        lblOutputGain = New Label()
        nudOutputGain = New NumericUpDown()
        lblIntegrationTime = New Label()
        nudIntegrationTime = New NumericUpDown()
        lblOutputBits = New Label()
        cmbOutputBits = New ComboBox()
        lblInputMode = New Label()
        cmbInputMode = New ComboBox()
        lnkAbout = New LinkLabel()
        picSpectrum = New PictureBox()
        CType(nudStartFrequency, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudStopFrequency, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudAttenuation, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudVga, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudOutputOffset, ComponentModel.ISupportInitialize).BeginInit()
        CType(trkOutputOffset, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudOutputGain, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudIntegrationTime, ComponentModel.ISupportInitialize).BeginInit()
        CType(picSpectrum, ComponentModel.ISupportInitialize).BeginInit()
        lblHeading = New Label()
        lblStatus = New Label()
        txtDetails = New TextBox()
        SuspendLayout()
        ' 
        ' btnDetect
        ' 
        btnDetect.Location = New Point(24, 180)
        btnDetect.Name = "btnDetect"
        btnDetect.Size = New Size(160, 38)
        btnDetect.TabIndex = 0
        btnDetect.Text = "Detect RX888"
        btnDetect.UseVisualStyleBackColor = True
        ' 
        ' btnLoadFirmware
        ' 
        btnLoadFirmware.Enabled = False
        btnLoadFirmware.Location = New Point(205, 180)
        btnLoadFirmware.Name = "btnLoadFirmware"
        btnLoadFirmware.Size = New Size(160, 38)
        btnLoadFirmware.TabIndex = 1
        btnLoadFirmware.Text = "Load Firmware"
        btnLoadFirmware.UseVisualStyleBackColor = True
        ' 
        ' btnReadSamples
        ' 
        btnReadSamples.Enabled = False
        btnReadSamples.Location = New Point(24, 230)
        btnReadSamples.Name = "btnReadSamples"
        btnReadSamples.Size = New Size(160, 38)
        btnReadSamples.TabIndex = 2
        btnReadSamples.Text = "Read Raw Samples"
        btnReadSamples.UseVisualStyleBackColor = True
        btnReadSamples.Visible = False
        ' 
        ' btnSingleFft
        ' 
        btnSingleFft.Enabled = False
        btnSingleFft.Location = New Point(205, 230)
        btnSingleFft.Name = "btnSingleFft"
        btnSingleFft.Size = New Size(160, 38)
        btnSingleFft.TabIndex = 3
        btnSingleFft.Text = "Single FFT"
        btnSingleFft.UseVisualStyleBackColor = True
        btnSingleFft.Visible = False
        ' 
        ' btnAverageFft
        ' 
        btnAverageFft.Enabled = False
        btnAverageFft.Location = New Point(386, 230)
        btnAverageFft.Name = "btnAverageFft"
        btnAverageFft.Size = New Size(160, 38)
        btnAverageFft.TabIndex = 4
        btnAverageFft.Text = "Average 16 FFTs"
        btnAverageFft.UseVisualStyleBackColor = True
        btnAverageFft.Visible = False
        ' 
        ' btnStartContinuous
        ' 
        btnStartContinuous.Enabled = False
        btnStartContinuous.Location = New Point(567, 230)
        btnStartContinuous.Name = "btnStartContinuous"
        btnStartContinuous.Size = New Size(160, 38)
        btnStartContinuous.TabIndex = 5
        btnStartContinuous.Text = "Start Continuous"
        btnStartContinuous.UseVisualStyleBackColor = True
        btnStartContinuous.Visible = False
        ' 
        ' btnStopContinuous
        ' 
        btnStopContinuous.Enabled = False
        btnStopContinuous.Location = New Point(24, 274)
        btnStopContinuous.Name = "btnStopContinuous"
        btnStopContinuous.Size = New Size(160, 38)
        btnStopContinuous.TabIndex = 6
        btnStopContinuous.Text = "Stop"
        btnStopContinuous.UseVisualStyleBackColor = True
        btnStopContinuous.Visible = False
        ' 
        ' btnTestAsync
        ' 
        btnTestAsync.Enabled = False
        btnTestAsync.Location = New Point(205, 274)
        btnTestAsync.Name = "btnTestAsync"
        btnTestAsync.Size = New Size(160, 38)
        btnTestAsync.TabIndex = 7
        btnTestAsync.Text = "Test Async USB"
        btnTestAsync.UseVisualStyleBackColor = True
        btnTestAsync.Visible = False
        ' 
        ' btnTestPipeline
        ' 
        btnTestPipeline.Enabled = False
        btnTestPipeline.Location = New Point(386, 274)
        btnTestPipeline.Name = "btnTestPipeline"
        btnTestPipeline.Size = New Size(160, 38)
        btnTestPipeline.TabIndex = 8
        btnTestPipeline.Text = "Test FFT Pipeline"
        btnTestPipeline.UseVisualStyleBackColor = True
        btnTestPipeline.Visible = False
        ' 
        ' btnTestRss
        ' 
        btnTestRss.Location = New Point(386, 180)
        btnTestRss.Name = "btnTestRss"
        btnTestRss.Size = New Size(160, 38)
        btnTestRss.TabIndex = 9
        btnTestRss.Text = "Start Live RSS"
        btnTestRss.UseVisualStyleBackColor = True
        ' 
        ' lblStartFrequency
        ' 
        lblStartFrequency.AutoSize = True
        lblStartFrequency.Location = New Point(24, 70)
        lblStartFrequency.Text = "Start MHz"
        ' 
        ' nudStartFrequency
        ' 
        nudStartFrequency.DecimalPlaces = 6
        nudStartFrequency.Increment = New Decimal(New Integer() {15625, 0, 0, 393216})
        nudStartFrequency.Location = New Point(24, 92)
        nudStartFrequency.Maximum = New Decimal(New Integer() {32, 0, 0, 0})
        nudStartFrequency.Size = New Size(120, 23)
        nudStartFrequency.Value = New Decimal(New Integer() {6, 0, 0, 0})
        ' 
        ' lblStopFrequency
        ' 
        lblStopFrequency.AutoSize = True
        lblStopFrequency.Location = New Point(164, 70)
        lblStopFrequency.Text = "Stop MHz"
        ' 
        ' nudStopFrequency
        ' 
        nudStopFrequency.DecimalPlaces = 6
        nudStopFrequency.Increment = New Decimal(New Integer() {15625, 0, 0, 393216})
        nudStopFrequency.Location = New Point(164, 92)
        nudStopFrequency.Maximum = New Decimal(New Integer() {32, 0, 0, 0})
        nudStopFrequency.Size = New Size(120, 23)
        nudStopFrequency.Value = New Decimal(New Integer() {13984375, 0, 0, 393216})
        ' 
        ' lblAttenuation
        ' 
        lblAttenuation.AutoSize = True
        lblAttenuation.Location = New Point(304, 70)
        lblAttenuation.Text = "Attenuation dB"
        ' 
        ' nudAttenuation
        ' 
        nudAttenuation.DecimalPlaces = 1
        nudAttenuation.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        nudAttenuation.Location = New Point(304, 92)
        nudAttenuation.Maximum = New Decimal(New Integer() {315, 0, 0, 65536})
        nudAttenuation.Size = New Size(120, 23)
        nudAttenuation.Value = New Decimal(New Integer() {3, 0, 0, 0})
        ' 
        ' lblVga
        ' 
        lblVga.AutoSize = True
        lblVga.Location = New Point(444, 70)
        lblVga.Text = "VGA (0–255)"
        ' 
        ' nudVga
        ' 
        nudVga.Location = New Point(444, 92)
        nudVga.Maximum = New Decimal(New Integer() {255, 0, 0, 0})
        nudVga.Size = New Size(120, 23)
        nudVga.Value = New Decimal(New Integer() {150, 0, 0, 0})
        ' 
        ' chkShowTests
        ' 
        chkShowTests.AutoSize = True
        chkShowTests.Location = New Point(654, 154)
        chkShowTests.Text = "Show Test Buttons"
        ' 
        ' lblOutputOffset
        ' 
        lblOutputOffset.AutoSize = True
        lblOutputOffset.Location = New Point(24, 130)
        lblOutputOffset.Text = "Output offset"
        ' 
        ' nudOutputOffset
        ' 
        nudOutputOffset.Location = New Point(112, 126)
        nudOutputOffset.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        nudOutputOffset.Minimum = New Decimal(New Integer() {2048, 0, 0, -2147483648})
        nudOutputOffset.Size = New Size(92, 23)
        ' 
        ' trkOutputOffset
        ' 
        trkOutputOffset.AutoSize = False
        trkOutputOffset.Location = New Point(24, 151)
        trkOutputOffset.Maximum = 2048
        trkOutputOffset.Minimum = -2048
        trkOutputOffset.Size = New Size(180, 25)
        trkOutputOffset.TickFrequency = 256
        ' 
        ' lblOutputGain
        ' 
        lblOutputGain.AutoSize = True
        lblOutputGain.Location = New Point(480, 130)
        lblOutputGain.Text = "Math gain"
        ' 
        ' nudOutputGain
        ' 
        nudOutputGain.DecimalPlaces = 2
        nudOutputGain.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        nudOutputGain.Location = New Point(550, 126)
        nudOutputGain.Maximum = New Decimal(New Integer() {16, 0, 0, 0})
        nudOutputGain.Minimum = New Decimal(New Integer() {1, 0, 0, 65536})
        nudOutputGain.Size = New Size(90, 23)
        nudOutputGain.Value = New Decimal(New Integer() {1, 0, 0, 0})
        ' 
        ' lblIntegrationTime
        ' 
        lblIntegrationTime.AutoSize = True
        lblIntegrationTime.Location = New Point(214, 130)
        lblIntegrationTime.Text = "Integration ms"
        ' 
        ' nudIntegrationTime
        ' 
        nudIntegrationTime.DecimalPlaces = 1
        nudIntegrationTime.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        nudIntegrationTime.Location = New Point(310, 126)
        nudIntegrationTime.Maximum = New Decimal(New Integer() {60000, 0, 0, 0})
        nudIntegrationTime.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        nudIntegrationTime.Size = New Size(120, 23)
        nudIntegrationTime.Value = New Decimal(New Integer() {1024, 0, 0, 65536})
        ' 
        ' lblOutputBits
        ' 
        lblOutputBits.AutoSize = True
        lblOutputBits.Location = New Point(654, 108)
        lblOutputBits.Text = "RSS output"
        ' 
        ' cmbOutputBits
        ' 
        cmbOutputBits.DropDownStyle = ComboBoxStyle.DropDownList
        cmbOutputBits.FormattingEnabled = True
        cmbOutputBits.Items.AddRange(New Object() {"12-bit", "16-bit"})
        cmbOutputBits.Location = New Point(654, 126)
        cmbOutputBits.Size = New Size(106, 23)
        ' 
        ' lblInputMode
        ' 
        lblInputMode.AutoSize = True
        lblInputMode.Location = New Point(584, 70)
        lblInputMode.Text = "Input"
        ' 
        ' cmbInputMode
        ' 
        cmbInputMode.DropDownStyle = ComboBoxStyle.DropDownList
        cmbInputMode.Items.AddRange(New Object() {"H / Direct", "V / Tuner"})
        cmbInputMode.Location = New Point(584, 92)
        cmbInputMode.Size = New Size(176, 23)
        ' 
        ' lnkAbout
        ' 
        lnkAbout.AutoSize = True
        lnkAbout.Location = New Point(716, 24)
        lnkAbout.Name = "lnkAbout"
        lnkAbout.Text = "About"
        ' 
        ' picSpectrum
        ' 
        picSpectrum.BackColor = Color.Black
        picSpectrum.BorderStyle = BorderStyle.FixedSingle
        picSpectrum.Location = New Point(24, 454)
        picSpectrum.Name = "picSpectrum"
        picSpectrum.Size = New Size(735, 250)
        picSpectrum.TabStop = False
        picSpectrum.Visible = False
        ' 
        ' lblHeading
        ' 
        lblHeading.AutoSize = True
        lblHeading.Font = New Font("Segoe UI", 16F, FontStyle.Bold)
        lblHeading.Location = New Point(20, 18)
        lblHeading.Name = "lblHeading"
        lblHeading.Size = New Size(459, 30)
        lblHeading.TabIndex = 1
        lblHeading.Text = "RX888 MkII to Radio-Sky Spectrograph Bridge"
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = True
        lblStatus.Font = New Font("Segoe UI", 11F, FontStyle.Bold)
        lblStatus.Location = New Point(24, 230)
        lblStatus.Name = "lblStatus"
        lblStatus.Size = New Size(88, 20)
        lblStatus.TabIndex = 2
        lblStatus.Text = "Not tested"
        ' 
        ' txtDetails
        ' 
        txtDetails.Location = New Point(24, 260)
        txtDetails.Multiline = True
        txtDetails.Name = "txtDetails"
        txtDetails.ReadOnly = True
        txtDetails.ScrollBars = ScrollBars.Vertical
        txtDetails.Size = New Size(735, 90)
        txtDetails.TabIndex = 4
        ' 
        ' Form1
        ' 
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(784, 370)
        Controls.Add(txtDetails)
        Controls.Add(lblStatus)
        Controls.Add(lblHeading)
        Controls.Add(btnDetect)
        Controls.Add(btnLoadFirmware)
        Controls.Add(btnReadSamples)
        Controls.Add(btnSingleFft)
        Controls.Add(picSpectrum)
        Controls.Add(btnAverageFft)
        Controls.Add(btnStartContinuous)
        Controls.Add(btnStopContinuous)
        Controls.Add(btnTestAsync)
        Controls.Add(btnTestPipeline)
        Controls.Add(btnTestRss)
        Controls.Add(lblStartFrequency)
        Controls.Add(nudStartFrequency)
        Controls.Add(lblStopFrequency)
        Controls.Add(nudStopFrequency)
        Controls.Add(lblAttenuation)
        Controls.Add(nudAttenuation)
        Controls.Add(lblVga)
        Controls.Add(nudVga)
        Controls.Add(chkShowTests)
        Controls.Add(lblOutputOffset)
        Controls.Add(nudOutputOffset)
        Controls.Add(trkOutputOffset)
        Controls.Add(lblOutputGain)
        Controls.Add(nudOutputGain)
        Controls.Add(lblIntegrationTime)
        Controls.Add(nudIntegrationTime)
        Controls.Add(lblOutputBits)
        Controls.Add(cmbOutputBits)
        Controls.Add(lblInputMode)
        Controls.Add(cmbInputMode)
        Controls.Add(lnkAbout)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        Name = "Form1"
        StartPosition = FormStartPosition.CenterScreen
        Text = "RX888toRSS - 0.1.2"
        ResumeLayout(False)
        PerformLayout()
        CType(picSpectrum, ComponentModel.ISupportInitialize).EndInit()
        CType(nudStartFrequency, ComponentModel.ISupportInitialize).EndInit()
        CType(nudStopFrequency, ComponentModel.ISupportInitialize).EndInit()
        CType(nudAttenuation, ComponentModel.ISupportInitialize).EndInit()
        CType(nudVga, ComponentModel.ISupportInitialize).EndInit()
        CType(nudOutputOffset, ComponentModel.ISupportInitialize).EndInit()
        CType(trkOutputOffset, ComponentModel.ISupportInitialize).EndInit()
        CType(nudOutputGain, ComponentModel.ISupportInitialize).EndInit()
        CType(nudIntegrationTime, ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents btnDetect As Button
    Friend WithEvents btnLoadFirmware As Button
    Friend WithEvents btnReadSamples As Button
    Friend WithEvents btnSingleFft As Button
    Friend WithEvents picSpectrum As PictureBox
    Friend WithEvents btnAverageFft As Button
    Friend WithEvents btnStartContinuous As Button
    Friend WithEvents btnStopContinuous As Button
    Friend WithEvents btnTestAsync As Button
    Friend WithEvents btnTestPipeline As Button
    Friend WithEvents btnTestRss As Button
    Friend WithEvents lblStartFrequency As Label
    Friend WithEvents nudStartFrequency As NumericUpDown
    Friend WithEvents lblStopFrequency As Label
    Friend WithEvents nudStopFrequency As NumericUpDown
    Friend WithEvents lblAttenuation As Label
    Friend WithEvents nudAttenuation As NumericUpDown
    Friend WithEvents lblVga As Label
    Friend WithEvents nudVga As NumericUpDown
    Friend WithEvents chkShowTests As CheckBox
    Friend WithEvents lblOutputOffset As Label
    Friend WithEvents nudOutputOffset As NumericUpDown
    Friend WithEvents trkOutputOffset As TrackBar
    Friend WithEvents lblOutputGain As Label
    Friend WithEvents nudOutputGain As NumericUpDown
    Friend WithEvents lblIntegrationTime As Label
    Friend WithEvents nudIntegrationTime As NumericUpDown
    Friend WithEvents lblOutputBits As Label
    Friend WithEvents cmbOutputBits As ComboBox
    Friend WithEvents lblInputMode As Label
    Friend WithEvents cmbInputMode As ComboBox
    Friend WithEvents lnkAbout As LinkLabel
    Friend WithEvents lblHeading As Label
    Friend WithEvents lblStatus As Label
    Friend WithEvents txtDetails As TextBox

End Class
