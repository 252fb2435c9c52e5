<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogLANRAVIO32Packet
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogLANRAVIO32Packet))
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.BeaconGroupBox = New System.Windows.Forms.GroupBox()
        Me.lblBeaconText = New System.Windows.Forms.Label()
        Me.lblDestination = New System.Windows.Forms.Label()
        Me.txtBeaconDestination = New System.Windows.Forms.TextBox()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.nudBeaconInterval = New System.Windows.Forms.NumericUpDown()
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.txtBeaconPath = New System.Windows.Forms.TextBox()
        Me.txtBeaconTxt = New System.Windows.Forms.TextBox()
        Me.chkBeacon = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblPortCount = New System.Windows.Forms.Label()
        Me.txtOnAirBaud = New System.Windows.Forms.TextBox()
        Me.txtPortName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblPorts = New System.Windows.Forms.Label()
        Me.nudTNCPort = New System.Windows.Forms.NumericUpDown()
        Me.lblPower = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.nudMaxStreams = New System.Windows.Forms.NumericUpDown()
        Me.txtSignOn = New System.Windows.Forms.TextBox()
        Me.txtPwr = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtFreq = New System.Windows.Forms.TextBox()
        Me.lblFreq = New System.Windows.Forms.Label()
        Me.nudAntGain = New System.Windows.Forms.NumericUpDown()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.chkEnablePort = New System.Windows.Forms.CheckBox()
        Me.nudPacLen = New System.Windows.Forms.NumericUpDown()
        Me.cmbDirection = New System.Windows.Forms.ComboBox()
        Me.txtAntHgt = New System.Windows.Forms.TextBox()
        Me.lblAntHt = New System.Windows.Forms.Label()
        Me.lblPacLen = New System.Windows.Forms.Label()
        Me.lblAntDir = New System.Windows.Forms.Label()
        Me.BtnDefineRemotePorts = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtLANRAVIOCallsign = New System.Windows.Forms.TextBox()
        Me.txtSessions = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudApplNum = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox2.SuspendLayout()
        Me.BeaconGroupBox.SuspendLayout()
        CType(Me.nudBeaconInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxStreams, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPacLen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudApplNum, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(435, 499)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(148, 30)
        Me.btnHelp.TabIndex = 24
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(281, 499)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(148, 30)
        Me.btnClose.TabIndex = 23
        Me.btnClose.Text = "Close and Restart"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(119, 499)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(156, 30)
        Me.btnUpdate.TabIndex = 22
        Me.btnUpdate.Text = "Update This Channel"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.BeaconGroupBox)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.lblPortCount)
        Me.GroupBox2.Controls.Add(Me.txtOnAirBaud)
        Me.GroupBox2.Controls.Add(Me.txtPortName)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.lblPorts)
        Me.GroupBox2.Controls.Add(Me.nudTNCPort)
        Me.GroupBox2.Controls.Add(Me.lblPower)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.nudMaxStreams)
        Me.GroupBox2.Controls.Add(Me.txtSignOn)
        Me.GroupBox2.Controls.Add(Me.txtPwr)
        Me.GroupBox2.Controls.Add(Me.Label23)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.txtFreq)
        Me.GroupBox2.Controls.Add(Me.lblFreq)
        Me.GroupBox2.Controls.Add(Me.nudAntGain)
        Me.GroupBox2.Controls.Add(Me.Label29)
        Me.GroupBox2.Controls.Add(Me.chkEnablePort)
        Me.GroupBox2.Controls.Add(Me.nudPacLen)
        Me.GroupBox2.Controls.Add(Me.cmbDirection)
        Me.GroupBox2.Controls.Add(Me.txtAntHgt)
        Me.GroupBox2.Controls.Add(Me.lblAntHt)
        Me.GroupBox2.Controls.Add(Me.lblPacLen)
        Me.GroupBox2.Controls.Add(Me.lblAntDir)
        Me.GroupBox2.Location = New System.Drawing.Point(10, 85)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(659, 397)
        Me.GroupBox2.TabIndex = 211
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Configure a LANRAVIO32 Port "
        '
        'BeaconGroupBox
        '
        Me.BeaconGroupBox.Controls.Add(Me.lblBeaconText)
        Me.BeaconGroupBox.Controls.Add(Me.lblDestination)
        Me.BeaconGroupBox.Controls.Add(Me.txtBeaconDestination)
        Me.BeaconGroupBox.Controls.Add(Me.lblPath)
        Me.BeaconGroupBox.Controls.Add(Me.nudBeaconInterval)
        Me.BeaconGroupBox.Controls.Add(Me.lblInterval)
        Me.BeaconGroupBox.Controls.Add(Me.txtBeaconPath)
        Me.BeaconGroupBox.Controls.Add(Me.txtBeaconTxt)
        Me.BeaconGroupBox.Controls.Add(Me.chkBeacon)
        Me.BeaconGroupBox.Location = New System.Drawing.Point(37, 239)
        Me.BeaconGroupBox.Name = "BeaconGroupBox"
        Me.BeaconGroupBox.Size = New System.Drawing.Size(591, 150)
        Me.BeaconGroupBox.TabIndex = 259
        Me.BeaconGroupBox.TabStop = False
        '
        'lblBeaconText
        '
        Me.lblBeaconText.AutoSize = True
        Me.lblBeaconText.Location = New System.Drawing.Point(6, 55)
        Me.lblBeaconText.Name = "lblBeaconText"
        Me.lblBeaconText.Size = New System.Drawing.Size(113, 13)
        Me.lblBeaconText.TabIndex = 263
        Me.lblBeaconText.Text = "Optional Beacon Text:"
        '
        'lblDestination
        '
        Me.lblDestination.AutoSize = True
        Me.lblDestination.Location = New System.Drawing.Point(8, 95)
        Me.lblDestination.Name = "lblDestination"
        Me.lblDestination.Size = New System.Drawing.Size(63, 13)
        Me.lblDestination.TabIndex = 262
        Me.lblDestination.Text = "Destination:"
        '
        'txtBeaconDestination
        '
        Me.txtBeaconDestination.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBeaconDestination.Location = New System.Drawing.Point(9, 111)
        Me.txtBeaconDestination.Name = "txtBeaconDestination"
        Me.txtBeaconDestination.Size = New System.Drawing.Size(83, 20)
        Me.txtBeaconDestination.TabIndex = 20
        Me.txtBeaconDestination.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPath
        '
        Me.lblPath.AutoSize = True
        Me.lblPath.Location = New System.Drawing.Point(102, 95)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(32, 13)
        Me.lblPath.TabIndex = 260
        Me.lblPath.Text = "Path:"
        '
        'nudBeaconInterval
        '
        Me.nudBeaconInterval.Location = New System.Drawing.Point(378, 23)
        Me.nudBeaconInterval.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudBeaconInterval.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudBeaconInterval.Name = "nudBeaconInterval"
        Me.nudBeaconInterval.Size = New System.Drawing.Size(59, 20)
        Me.nudBeaconInterval.TabIndex = 18
        Me.nudBeaconInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudBeaconInterval.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'lblInterval
        '
        Me.lblInterval.AutoSize = True
        Me.lblInterval.Location = New System.Drawing.Point(158, 26)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(195, 13)
        Me.lblInterval.TabIndex = 259
        Me.lblInterval.Text = "Beacon Transmission Interval (Minutes):"
        '
        'txtBeaconPath
        '
        Me.txtBeaconPath.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBeaconPath.Location = New System.Drawing.Point(97, 111)
        Me.txtBeaconPath.Name = "txtBeaconPath"
        Me.txtBeaconPath.Size = New System.Drawing.Size(475, 20)
        Me.txtBeaconPath.TabIndex = 21
        Me.txtBeaconPath.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtBeaconTxt
        '
        Me.txtBeaconTxt.Location = New System.Drawing.Point(9, 71)
        Me.txtBeaconTxt.Name = "txtBeaconTxt"
        Me.txtBeaconTxt.Size = New System.Drawing.Size(563, 20)
        Me.txtBeaconTxt.TabIndex = 19
        Me.txtBeaconTxt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkBeacon
        '
        Me.chkBeacon.AutoSize = True
        Me.chkBeacon.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkBeacon.Location = New System.Drawing.Point(47, 25)
        Me.chkBeacon.Name = "chkBeacon"
        Me.chkBeacon.Size = New System.Drawing.Size(99, 17)
        Me.chkBeacon.TabIndex = 17
        Me.chkBeacon.Text = "Enable Beacon"
        Me.chkBeacon.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(97, 27)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(53, 13)
        Me.Label5.TabIndex = 255
        Me.Label5.Text = "There are "
        '
        'lblPortCount
        '
        Me.lblPortCount.AutoSize = True
        Me.lblPortCount.Location = New System.Drawing.Point(148, 27)
        Me.lblPortCount.Name = "lblPortCount"
        Me.lblPortCount.Size = New System.Drawing.Size(13, 13)
        Me.lblPortCount.TabIndex = 254
        Me.lblPortCount.Text = "0"
        '
        'txtOnAirBaud
        '
        Me.txtOnAirBaud.Location = New System.Drawing.Point(210, 120)
        Me.txtOnAirBaud.Name = "txtOnAirBaud"
        Me.txtOnAirBaud.Size = New System.Drawing.Size(95, 20)
        Me.txtOnAirBaud.TabIndex = 9
        Me.txtOnAirBaud.Text = "1200"
        Me.txtOnAirBaud.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtPortName
        '
        Me.txtPortName.BackColor = System.Drawing.Color.White
        Me.txtPortName.Location = New System.Drawing.Point(99, 48)
        Me.txtPortName.Name = "txtPortName"
        Me.txtPortName.ReadOnly = True
        Me.txtPortName.Size = New System.Drawing.Size(546, 20)
        Me.txtPortName.TabIndex = 7
        Me.txtPortName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 51)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(74, 13)
        Me.Label1.TabIndex = 253
        Me.Label1.Text = "Selected Port:"
        '
        'lblPorts
        '
        Me.lblPorts.AutoSize = True
        Me.lblPorts.Location = New System.Drawing.Point(156, 27)
        Me.lblPorts.Name = "lblPorts"
        Me.lblPorts.Size = New System.Drawing.Size(215, 13)
        Me.lblPorts.TabIndex = 204
        Me.lblPorts.Text = " port(s) available - Select a port to configure:"
        '
        'nudTNCPort
        '
        Me.nudTNCPort.Location = New System.Drawing.Point(378, 22)
        Me.nudTNCPort.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudTNCPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTNCPort.Name = "nudTNCPort"
        Me.nudTNCPort.Size = New System.Drawing.Size(41, 20)
        Me.nudTNCPort.TabIndex = 6
        Me.nudTNCPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudTNCPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblPower
        '
        Me.lblPower.AutoSize = True
        Me.lblPower.Location = New System.Drawing.Point(126, 148)
        Me.lblPower.Name = "lblPower"
        Me.lblPower.Size = New System.Drawing.Size(77, 13)
        Me.lblPower.TabIndex = 219
        Me.lblPower.Text = "Power (Watts):"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(43, 212)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(142, 14)
        Me.Label7.TabIndex = 258
        Me.Label7.Text = "Optional Login Message:"
        '
        'nudMaxStreams
        '
        Me.nudMaxStreams.Location = New System.Drawing.Point(452, 94)
        Me.nudMaxStreams.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudMaxStreams.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxStreams.Name = "nudMaxStreams"
        Me.nudMaxStreams.Size = New System.Drawing.Size(57, 20)
        Me.nudMaxStreams.TabIndex = 12
        Me.nudMaxStreams.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudMaxStreams.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'txtSignOn
        '
        Me.txtSignOn.Location = New System.Drawing.Point(191, 207)
        Me.txtSignOn.Name = "txtSignOn"
        Me.txtSignOn.Size = New System.Drawing.Size(437, 20)
        Me.txtSignOn.TabIndex = 16
        '
        'txtPwr
        '
        Me.txtPwr.Location = New System.Drawing.Point(209, 146)
        Me.txtPwr.Name = "txtPwr"
        Me.txtPwr.Size = New System.Drawing.Size(95, 20)
        Me.txtPwr.TabIndex = 10
        Me.txtPwr.Text = "12"
        Me.txtPwr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(109, 124)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(93, 13)
        Me.Label23.TabIndex = 234
        Me.Label23.Text = "On-Air Baud Rate:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(351, 98)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(95, 13)
        Me.Label6.TabIndex = 236
        Me.Label6.Text = "Maximum Streams:"
        '
        'txtFreq
        '
        Me.txtFreq.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtFreq.Location = New System.Drawing.Point(209, 94)
        Me.txtFreq.Name = "txtFreq"
        Me.txtFreq.Size = New System.Drawing.Size(95, 20)
        Me.txtFreq.TabIndex = 8
        Me.txtFreq.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblFreq
        '
        Me.lblFreq.AutoSize = True
        Me.lblFreq.Location = New System.Drawing.Point(90, 98)
        Me.lblFreq.Name = "lblFreq"
        Me.lblFreq.Size = New System.Drawing.Size(113, 13)
        Me.lblFreq.TabIndex = 216
        Me.lblFreq.Text = "Port Frequency (MHz):"
        '
        'nudAntGain
        '
        Me.nudAntGain.Location = New System.Drawing.Point(452, 146)
        Me.nudAntGain.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudAntGain.Name = "nudAntGain"
        Me.nudAntGain.Size = New System.Drawing.Size(59, 20)
        Me.nudAntGain.TabIndex = 14
        Me.nudAntGain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudAntGain.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(351, 148)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(96, 13)
        Me.Label29.TabIndex = 233
        Me.Label29.Text = "Antenna Gain (db):"
        '
        'chkEnablePort
        '
        Me.chkEnablePort.AutoSize = True
        Me.chkEnablePort.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEnablePort.Checked = True
        Me.chkEnablePort.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnablePort.Location = New System.Drawing.Point(425, 25)
        Me.chkEnablePort.Name = "chkEnablePort"
        Me.chkEnablePort.Size = New System.Drawing.Size(107, 18)
        Me.chkEnablePort.TabIndex = 1
        Me.chkEnablePort.Text = "Enable This Port"
        Me.chkEnablePort.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkEnablePort.UseCompatibleTextRendering = True
        Me.chkEnablePort.UseVisualStyleBackColor = True
        '
        'nudPacLen
        '
        Me.nudPacLen.Location = New System.Drawing.Point(452, 120)
        Me.nudPacLen.Maximum = New Decimal(New Integer() {256, 0, 0, 0})
        Me.nudPacLen.Minimum = New Decimal(New Integer() {32, 0, 0, 0})
        Me.nudPacLen.Name = "nudPacLen"
        Me.nudPacLen.Size = New System.Drawing.Size(57, 20)
        Me.nudPacLen.TabIndex = 13
        Me.nudPacLen.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudPacLen.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'cmbDirection
        '
        Me.cmbDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirection.FormattingEnabled = True
        Me.cmbDirection.Items.AddRange(New Object() {"OMNI", "045", "090", "135", "180", "225", "270", "315", "360"})
        Me.cmbDirection.Location = New System.Drawing.Point(209, 174)
        Me.cmbDirection.MaxDropDownItems = 24
        Me.cmbDirection.Name = "cmbDirection"
        Me.cmbDirection.Size = New System.Drawing.Size(95, 21)
        Me.cmbDirection.TabIndex = 11
        '
        'txtAntHgt
        '
        Me.txtAntHgt.Location = New System.Drawing.Point(452, 172)
        Me.txtAntHgt.Name = "txtAntHgt"
        Me.txtAntHgt.Size = New System.Drawing.Size(95, 20)
        Me.txtAntHgt.TabIndex = 15
        Me.txtAntHgt.Text = "30"
        Me.txtAntHgt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAntHt
        '
        Me.lblAntHt.AutoSize = True
        Me.lblAntHt.Location = New System.Drawing.Point(315, 175)
        Me.lblAntHt.Name = "lblAntHt"
        Me.lblAntHt.Size = New System.Drawing.Size(132, 13)
        Me.lblAntHt.TabIndex = 220
        Me.lblAntHt.Text = "Antenna Height AGL Feet:"
        '
        'lblPacLen
        '
        Me.lblPacLen.AutoSize = True
        Me.lblPacLen.Location = New System.Drawing.Point(366, 123)
        Me.lblPacLen.Name = "lblPacLen"
        Me.lblPacLen.Size = New System.Drawing.Size(80, 13)
        Me.lblPacLen.TabIndex = 223
        Me.lblPacLen.Text = "Packet Length:"
        '
        'lblAntDir
        '
        Me.lblAntDir.AutoSize = True
        Me.lblAntDir.Location = New System.Drawing.Point(109, 176)
        Me.lblAntDir.Name = "lblAntDir"
        Me.lblAntDir.Size = New System.Drawing.Size(95, 13)
        Me.lblAntDir.TabIndex = 222
        Me.lblAntDir.Text = "Antenna Direction:"
        '
        'BtnDefineRemotePorts
        '
        Me.BtnDefineRemotePorts.Location = New System.Drawing.Point(370, 49)
        Me.BtnDefineRemotePorts.Name = "BtnDefineRemotePorts"
        Me.BtnDefineRemotePorts.Size = New System.Drawing.Size(120, 20)
        Me.BtnDefineRemotePorts.TabIndex = 5
        Me.BtnDefineRemotePorts.Text = "Define Remote Ports"
        Me.BtnDefineRemotePorts.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(284, 30)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(46, 13)
        Me.Label11.TabIndex = 257
        Me.Label11.Text = "Callsign:"
        '
        'txtLANRAVIOCallsign
        '
        Me.txtLANRAVIOCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtLANRAVIOCallsign.Location = New System.Drawing.Point(266, 49)
        Me.txtLANRAVIOCallsign.Name = "txtLANRAVIOCallsign"
        Me.txtLANRAVIOCallsign.ReadOnly = True
        Me.txtLANRAVIOCallsign.Size = New System.Drawing.Size(74, 20)
        Me.txtLANRAVIOCallsign.TabIndex = 4
        Me.txtLANRAVIOCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtSessions
        '
        Me.txtSessions.Location = New System.Drawing.Point(113, 49)
        Me.txtSessions.Name = "txtSessions"
        Me.txtSessions.Size = New System.Drawing.Size(46, 20)
        Me.txtSessions.TabIndex = 2
        Me.txtSessions.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(112, 30)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 214
        Me.Label3.Text = "Sessions"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(188, 30)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(59, 13)
        Me.Label4.TabIndex = 215
        Me.Label4.Text = "Application"
        '
        'nudApplNum
        '
        Me.nudApplNum.Location = New System.Drawing.Point(196, 49)
        Me.nudApplNum.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.nudApplNum.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudApplNum.Name = "nudApplNum"
        Me.nudApplNum.Size = New System.Drawing.Size(41, 20)
        Me.nudApplNum.TabIndex = 3
        Me.nudApplNum.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudApplNum.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'DialogLANRAVIO32Packet
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(683, 544)
        Me.Controls.Add(Me.BtnDefineRemotePorts)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.nudApplNum)
        Me.Controls.Add(Me.txtLANRAVIOCallsign)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtSessions)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogLANRAVIO32Packet"
        Me.Text = "LANRAVIO32 Configuration"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.BeaconGroupBox.ResumeLayout(False)
        Me.BeaconGroupBox.PerformLayout()
        CType(Me.nudBeaconInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxStreams, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPacLen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudApplNum, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btnHelp As Button
    Friend WithEvents btnClose As Button
    Friend WithEvents btnUpdate As Button
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents lblPortCount As Label
    Friend WithEvents txtOnAirBaud As TextBox
    Friend WithEvents txtPortName As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents lblPorts As Label
    Friend WithEvents nudTNCPort As NumericUpDown
    Friend WithEvents lblPower As Label
    Friend WithEvents nudMaxStreams As NumericUpDown
    Friend WithEvents txtPwr As TextBox
    Friend WithEvents Label23 As Label
    Friend WithEvents Label6 As Label
    Friend WithEvents txtFreq As TextBox
    Friend WithEvents lblFreq As Label
    Friend WithEvents nudAntGain As NumericUpDown
    Friend WithEvents Label29 As Label
    Friend WithEvents chkEnablePort As CheckBox
    Friend WithEvents nudPacLen As NumericUpDown
    Friend WithEvents cmbDirection As ComboBox
    Friend WithEvents txtAntHgt As TextBox
    Friend WithEvents lblAntHt As Label
    Friend WithEvents lblPacLen As Label
    Friend WithEvents lblAntDir As Label
    Friend WithEvents txtSessions As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents txtLANRAVIOCallsign As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents nudApplNum As NumericUpDown
    Friend WithEvents BeaconGroupBox As GroupBox
    Friend WithEvents lblBeaconText As Label
    Friend WithEvents lblDestination As Label
    Friend WithEvents txtBeaconDestination As TextBox
    Friend WithEvents lblPath As Label
    Friend WithEvents nudBeaconInterval As NumericUpDown
    Friend WithEvents lblInterval As Label
    Friend WithEvents txtBeaconPath As TextBox
    Friend WithEvents txtBeaconTxt As TextBox
    Friend WithEvents chkBeacon As CheckBox
    Friend WithEvents Label7 As Label
    Friend WithEvents txtSignOn As TextBox
    Friend WithEvents BtnDefineRemotePorts As Button
End Class
