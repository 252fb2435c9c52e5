<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAGWPEPacket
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAGWPEPacket))
        Me.grpAGWPE = New System.Windows.Forms.GroupBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtAGWCallsign = New System.Windows.Forms.TextBox()
        Me.chkAGWPERemote = New System.Windows.Forms.CheckBox()
        Me.btnAGWBrowse = New System.Windows.Forms.Button()
        Me.txtAGWPath = New System.Windows.Forms.TextBox()
        Me.lblAGWPEPath = New System.Windows.Forms.Label()
        Me.txtAGWIPport = New System.Windows.Forms.TextBox()
        Me.txtAGWIPAdd = New System.Windows.Forms.TextBox()
        Me.txtAGWPassword = New System.Windows.Forms.TextBox()
        Me.lblAGWPassword = New System.Windows.Forms.Label()
        Me.txtAGWID = New System.Windows.Forms.TextBox()
        Me.lblAGWID = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblIPAdd = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblPortCount = New System.Windows.Forms.Label()
        Me.txtOnAirBaud = New System.Windows.Forms.TextBox()
        Me.txtPortName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblBeaconText = New System.Windows.Forms.Label()
        Me.lblDestination = New System.Windows.Forms.Label()
        Me.txtBeaconDestination = New System.Windows.Forms.TextBox()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.nudBeaconInterval = New System.Windows.Forms.NumericUpDown()
        Me.lblInterval = New System.Windows.Forms.Label()
        Me.txtBeaconPath = New System.Windows.Forms.TextBox()
        Me.txtBeaconTxt = New System.Windows.Forms.TextBox()
        Me.chkBeacon = New System.Windows.Forms.CheckBox()
        Me.lblPorts = New System.Windows.Forms.Label()
        Me.nudTNCPort = New System.Windows.Forms.NumericUpDown()
        Me.lblPower = New System.Windows.Forms.Label()
        Me.nudMaxStreams = New System.Windows.Forms.NumericUpDown()
        Me.txtPwr = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtFreq = New System.Windows.Forms.TextBox()
        Me.txtSignOn = New System.Windows.Forms.TextBox()
        Me.lblFreq = New System.Windows.Forms.Label()
        Me.nudAntGain = New System.Windows.Forms.NumericUpDown()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.nudMaxFrames = New System.Windows.Forms.NumericUpDown()
        Me.lblMaxFrames = New System.Windows.Forms.Label()
        Me.chkEnablePort = New System.Windows.Forms.CheckBox()
        Me.nudPacLen = New System.Windows.Forms.NumericUpDown()
        Me.cmbDirection = New System.Windows.Forms.ComboBox()
        Me.txtAntHgt = New System.Windows.Forms.TextBox()
        Me.lblAntHt = New System.Windows.Forms.Label()
        Me.lblPacLen = New System.Windows.Forms.Label()
        Me.lblAntDir = New System.Windows.Forms.Label()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.objToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.objTCPPort = New nsoftware.IPWorks.Ipport(Me.components)
        Me.tmr10Sec = New System.Windows.Forms.Timer(Me.components)
        Me.btnPortRefresh = New System.Windows.Forms.Button()
        Me.grpAGWPE.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.nudBeaconInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxStreams, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudMaxFrames, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudPacLen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpAGWPE
        '
        Me.grpAGWPE.Controls.Add(Me.Label11)
        Me.grpAGWPE.Controls.Add(Me.txtAGWCallsign)
        Me.grpAGWPE.Controls.Add(Me.btnPortRefresh)
        Me.grpAGWPE.Controls.Add(Me.chkAGWPERemote)
        Me.grpAGWPE.Controls.Add(Me.btnAGWBrowse)
        Me.grpAGWPE.Controls.Add(Me.txtAGWPath)
        Me.grpAGWPE.Controls.Add(Me.lblAGWPEPath)
        Me.grpAGWPE.Controls.Add(Me.txtAGWIPport)
        Me.grpAGWPE.Controls.Add(Me.txtAGWIPAdd)
        Me.grpAGWPE.Controls.Add(Me.txtAGWPassword)
        Me.grpAGWPE.Controls.Add(Me.lblAGWPassword)
        Me.grpAGWPE.Controls.Add(Me.txtAGWID)
        Me.grpAGWPE.Controls.Add(Me.lblAGWID)
        Me.grpAGWPE.Controls.Add(Me.Label3)
        Me.grpAGWPE.Controls.Add(Me.lblIPAdd)
        Me.grpAGWPE.Location = New System.Drawing.Point(12, 12)
        Me.grpAGWPE.Name = "grpAGWPE"
        Me.grpAGWPE.Size = New System.Drawing.Size(751, 177)
        Me.grpAGWPE.TabIndex = 0
        Me.grpAGWPE.TabStop = False
        Me.grpAGWPE.Text = "Configure the AGW Packet Engine"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(63, 24)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(148, 13)
        Me.Label11.TabIndex = 150
        Me.Label11.Text = "AGW Packet Engine Callsign:"
        '
        'txtAGWCallsign
        '
        Me.txtAGWCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtAGWCallsign.Location = New System.Drawing.Point(216, 21)
        Me.txtAGWCallsign.Name = "txtAGWCallsign"
        Me.txtAGWCallsign.Size = New System.Drawing.Size(109, 20)
        Me.txtAGWCallsign.TabIndex = 1
        Me.txtAGWCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkAGWPERemote
        '
        Me.chkAGWPERemote.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAGWPERemote.Location = New System.Drawing.Point(418, 23)
        Me.chkAGWPERemote.Name = "chkAGWPERemote"
        Me.chkAGWPERemote.Size = New System.Drawing.Size(270, 16)
        Me.chkAGWPERemote.TabIndex = 5
        Me.chkAGWPERemote.Text = "Use AGW Packet Engine on Remote Computer"
        Me.chkAGWPERemote.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAGWPERemote.UseVisualStyleBackColor = True
        '
        'btnAGWBrowse
        '
        Me.btnAGWBrowse.Location = New System.Drawing.Point(562, 132)
        Me.btnAGWBrowse.Name = "btnAGWBrowse"
        Me.btnAGWBrowse.Size = New System.Drawing.Size(126, 23)
        Me.btnAGWBrowse.TabIndex = 10
        Me.btnAGWBrowse.Text = "Browse"
        Me.btnAGWBrowse.UseVisualStyleBackColor = True
        '
        'txtAGWPath
        '
        Me.txtAGWPath.Location = New System.Drawing.Point(66, 135)
        Me.txtAGWPath.Name = "txtAGWPath"
        Me.txtAGWPath.Size = New System.Drawing.Size(490, 20)
        Me.txtAGWPath.TabIndex = 9
        Me.txtAGWPath.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAGWPEPath
        '
        Me.lblAGWPEPath.AutoSize = True
        Me.lblAGWPEPath.Location = New System.Drawing.Point(63, 119)
        Me.lblAGWPEPath.Name = "lblAGWPEPath"
        Me.lblAGWPEPath.Size = New System.Drawing.Size(164, 13)
        Me.lblAGWPEPath.TabIndex = 16
        Me.lblAGWPEPath.Text = "Path to the AGW Packet Engine:"
        '
        'txtAGWIPport
        '
        Me.txtAGWIPport.Location = New System.Drawing.Point(216, 72)
        Me.txtAGWIPport.Name = "txtAGWIPport"
        Me.txtAGWIPport.Size = New System.Drawing.Size(55, 20)
        Me.txtAGWIPport.TabIndex = 3
        Me.txtAGWIPport.Text = "8000"
        Me.txtAGWIPport.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtAGWIPAdd
        '
        Me.txtAGWIPAdd.Location = New System.Drawing.Point(216, 47)
        Me.txtAGWIPAdd.Name = "txtAGWIPAdd"
        Me.txtAGWIPAdd.Size = New System.Drawing.Size(221, 20)
        Me.txtAGWIPAdd.TabIndex = 2
        Me.txtAGWIPAdd.Text = "localhost"
        Me.txtAGWIPAdd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtAGWPassword
        '
        Me.txtAGWPassword.Enabled = False
        Me.txtAGWPassword.Location = New System.Drawing.Point(562, 73)
        Me.txtAGWPassword.Name = "txtAGWPassword"
        Me.txtAGWPassword.Size = New System.Drawing.Size(126, 20)
        Me.txtAGWPassword.TabIndex = 7
        Me.txtAGWPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAGWPassword
        '
        Me.lblAGWPassword.AutoSize = True
        Me.lblAGWPassword.Enabled = False
        Me.lblAGWPassword.Location = New System.Drawing.Point(471, 76)
        Me.lblAGWPassword.Name = "lblAGWPassword"
        Me.lblAGWPassword.Size = New System.Drawing.Size(85, 13)
        Me.lblAGWPassword.TabIndex = 6
        Me.lblAGWPassword.Text = "AGW Password:"
        '
        'txtAGWID
        '
        Me.txtAGWID.Enabled = False
        Me.txtAGWID.Location = New System.Drawing.Point(562, 47)
        Me.txtAGWID.Name = "txtAGWID"
        Me.txtAGWID.Size = New System.Drawing.Size(126, 20)
        Me.txtAGWID.TabIndex = 6
        Me.txtAGWID.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAGWID
        '
        Me.lblAGWID.AutoSize = True
        Me.lblAGWID.Enabled = False
        Me.lblAGWID.Location = New System.Drawing.Point(506, 50)
        Me.lblAGWID.Name = "lblAGWID"
        Me.lblAGWID.Size = New System.Drawing.Size(50, 13)
        Me.lblAGWID.TabIndex = 4
        Me.lblAGWID.Text = "AGW ID:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(63, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(144, 13)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "AGW Packet Engine IP Port:"
        '
        'lblIPAdd
        '
        Me.lblIPAdd.AutoSize = True
        Me.lblIPAdd.Location = New System.Drawing.Point(63, 50)
        Me.lblIPAdd.Name = "lblIPAdd"
        Me.lblIPAdd.Size = New System.Drawing.Size(146, 13)
        Me.lblIPAdd.TabIndex = 0
        Me.lblIPAdd.Text = "IP Address to Packet Engine:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.lblPortCount)
        Me.GroupBox2.Controls.Add(Me.txtOnAirBaud)
        Me.GroupBox2.Controls.Add(Me.txtPortName)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.lblBeaconText)
        Me.GroupBox2.Controls.Add(Me.lblDestination)
        Me.GroupBox2.Controls.Add(Me.txtBeaconDestination)
        Me.GroupBox2.Controls.Add(Me.lblPath)
        Me.GroupBox2.Controls.Add(Me.nudBeaconInterval)
        Me.GroupBox2.Controls.Add(Me.lblInterval)
        Me.GroupBox2.Controls.Add(Me.txtBeaconPath)
        Me.GroupBox2.Controls.Add(Me.txtBeaconTxt)
        Me.GroupBox2.Controls.Add(Me.chkBeacon)
        Me.GroupBox2.Controls.Add(Me.lblPorts)
        Me.GroupBox2.Controls.Add(Me.nudTNCPort)
        Me.GroupBox2.Controls.Add(Me.lblPower)
        Me.GroupBox2.Controls.Add(Me.nudMaxStreams)
        Me.GroupBox2.Controls.Add(Me.txtPwr)
        Me.GroupBox2.Controls.Add(Me.Label23)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.txtFreq)
        Me.GroupBox2.Controls.Add(Me.txtSignOn)
        Me.GroupBox2.Controls.Add(Me.lblFreq)
        Me.GroupBox2.Controls.Add(Me.nudAntGain)
        Me.GroupBox2.Controls.Add(Me.Label29)
        Me.GroupBox2.Controls.Add(Me.nudMaxFrames)
        Me.GroupBox2.Controls.Add(Me.lblMaxFrames)
        Me.GroupBox2.Controls.Add(Me.chkEnablePort)
        Me.GroupBox2.Controls.Add(Me.nudPacLen)
        Me.GroupBox2.Controls.Add(Me.cmbDirection)
        Me.GroupBox2.Controls.Add(Me.txtAntHgt)
        Me.GroupBox2.Controls.Add(Me.lblAntHt)
        Me.GroupBox2.Controls.Add(Me.lblPacLen)
        Me.GroupBox2.Controls.Add(Me.lblAntDir)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 195)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(751, 341)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Configure a Port on the AGW Packet Engine"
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
        Me.txtOnAirBaud.Location = New System.Drawing.Point(158, 100)
        Me.txtOnAirBaud.Name = "txtOnAirBaud"
        Me.txtOnAirBaud.Size = New System.Drawing.Size(95, 20)
        Me.txtOnAirBaud.TabIndex = 15
        Me.txtOnAirBaud.Text = "1200"
        Me.txtOnAirBaud.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtPortName
        '
        Me.txtPortName.BackColor = System.Drawing.Color.White
        Me.txtPortName.Location = New System.Drawing.Point(99, 48)
        Me.txtPortName.Name = "txtPortName"
        Me.txtPortName.ReadOnly = True
        Me.txtPortName.Size = New System.Drawing.Size(604, 20)
        Me.txtPortName.TabIndex = 13
        Me.txtPortName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(19, 51)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 13)
        Me.Label2.TabIndex = 253
        Me.Label2.Text = "Selected Port:"
        '
        'lblBeaconText
        '
        Me.lblBeaconText.AutoSize = True
        Me.lblBeaconText.Location = New System.Drawing.Point(92, 209)
        Me.lblBeaconText.Name = "lblBeaconText"
        Me.lblBeaconText.Size = New System.Drawing.Size(113, 13)
        Me.lblBeaconText.TabIndex = 252
        Me.lblBeaconText.Text = "Optional Beacon Text:"
        '
        'lblDestination
        '
        Me.lblDestination.AutoSize = True
        Me.lblDestination.Location = New System.Drawing.Point(94, 249)
        Me.lblDestination.Name = "lblDestination"
        Me.lblDestination.Size = New System.Drawing.Size(63, 13)
        Me.lblDestination.TabIndex = 251
        Me.lblDestination.Text = "Destination:"
        '
        'txtBeaconDestination
        '
        Me.txtBeaconDestination.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBeaconDestination.Location = New System.Drawing.Point(95, 265)
        Me.txtBeaconDestination.Name = "txtBeaconDestination"
        Me.txtBeaconDestination.Size = New System.Drawing.Size(83, 20)
        Me.txtBeaconDestination.TabIndex = 226
        Me.txtBeaconDestination.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPath
        '
        Me.lblPath.AutoSize = True
        Me.lblPath.Location = New System.Drawing.Point(188, 249)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(32, 13)
        Me.lblPath.TabIndex = 249
        Me.lblPath.Text = "Path:"
        '
        'nudBeaconInterval
        '
        Me.nudBeaconInterval.Location = New System.Drawing.Point(666, 100)
        Me.nudBeaconInterval.Maximum = New Decimal(New Integer() {60, 0, 0, 0})
        Me.nudBeaconInterval.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudBeaconInterval.Name = "nudBeaconInterval"
        Me.nudBeaconInterval.Size = New System.Drawing.Size(59, 20)
        Me.nudBeaconInterval.TabIndex = 23
        Me.nudBeaconInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudBeaconInterval.Value = New Decimal(New Integer() {20, 0, 0, 0})
        '
        'lblInterval
        '
        Me.lblInterval.AutoSize = True
        Me.lblInterval.Location = New System.Drawing.Point(464, 103)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(195, 13)
        Me.lblInterval.TabIndex = 247
        Me.lblInterval.Text = "Beacon Transmission Interval (Minutes):"
        '
        'txtBeaconPath
        '
        Me.txtBeaconPath.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBeaconPath.Location = New System.Drawing.Point(183, 265)
        Me.txtBeaconPath.Name = "txtBeaconPath"
        Me.txtBeaconPath.Size = New System.Drawing.Size(475, 20)
        Me.txtBeaconPath.TabIndex = 27
        Me.txtBeaconPath.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtBeaconTxt
        '
        Me.txtBeaconTxt.Location = New System.Drawing.Point(95, 225)
        Me.txtBeaconTxt.Name = "txtBeaconTxt"
        Me.txtBeaconTxt.Size = New System.Drawing.Size(563, 20)
        Me.txtBeaconTxt.TabIndex = 25
        Me.txtBeaconTxt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkBeacon
        '
        Me.chkBeacon.AutoSize = True
        Me.chkBeacon.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkBeacon.Location = New System.Drawing.Point(626, 129)
        Me.chkBeacon.Name = "chkBeacon"
        Me.chkBeacon.Size = New System.Drawing.Size(99, 17)
        Me.chkBeacon.TabIndex = 24
        Me.chkBeacon.Text = "Enable Beacon"
        Me.chkBeacon.UseVisualStyleBackColor = True
        '
        'lblPorts
        '
        Me.lblPorts.AutoSize = True
        Me.lblPorts.Location = New System.Drawing.Point(156, 27)
        Me.lblPorts.Name = "lblPorts"
        Me.lblPorts.Size = New System.Drawing.Size(323, 13)
        Me.lblPorts.TabIndex = 204
        Me.lblPorts.Text = " port(s) available with the selected TNC - Select a port to configure:"
        '
        'nudTNCPort
        '
        Me.nudTNCPort.Location = New System.Drawing.Point(485, 23)
        Me.nudTNCPort.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudTNCPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTNCPort.Name = "nudTNCPort"
        Me.nudTNCPort.Size = New System.Drawing.Size(41, 20)
        Me.nudTNCPort.TabIndex = 11
        Me.nudTNCPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudTNCPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblPower
        '
        Me.lblPower.AutoSize = True
        Me.lblPower.Location = New System.Drawing.Point(74, 128)
        Me.lblPower.Name = "lblPower"
        Me.lblPower.Size = New System.Drawing.Size(77, 13)
        Me.lblPower.TabIndex = 219
        Me.lblPower.Text = "Power (Watts):"
        '
        'nudMaxStreams
        '
        Me.nudMaxStreams.Location = New System.Drawing.Point(389, 75)
        Me.nudMaxStreams.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudMaxStreams.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxStreams.Name = "nudMaxStreams"
        Me.nudMaxStreams.Size = New System.Drawing.Size(57, 20)
        Me.nudMaxStreams.TabIndex = 18
        Me.nudMaxStreams.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudMaxStreams.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'txtPwr
        '
        Me.txtPwr.Location = New System.Drawing.Point(157, 126)
        Me.txtPwr.Name = "txtPwr"
        Me.txtPwr.Size = New System.Drawing.Size(95, 20)
        Me.txtPwr.TabIndex = 16
        Me.txtPwr.Text = "12"
        Me.txtPwr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(57, 102)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(93, 13)
        Me.Label23.TabIndex = 234
        Me.Label23.Text = "On-Air Baud Rate:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(287, 77)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(95, 13)
        Me.Label6.TabIndex = 236
        Me.Label6.Text = "Maximum Streams:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(92, 291)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(213, 14)
        Me.Label7.TabIndex = 240
        Me.Label7.Text = "Optional Login Message:"
        '
        'txtFreq
        '
        Me.txtFreq.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtFreq.Location = New System.Drawing.Point(157, 74)
        Me.txtFreq.Name = "txtFreq"
        Me.txtFreq.Size = New System.Drawing.Size(95, 20)
        Me.txtFreq.TabIndex = 14
        Me.txtFreq.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtSignOn
        '
        Me.txtSignOn.Location = New System.Drawing.Point(95, 308)
        Me.txtSignOn.Name = "txtSignOn"
        Me.txtSignOn.Size = New System.Drawing.Size(563, 20)
        Me.txtSignOn.TabIndex = 28
        '
        'lblFreq
        '
        Me.lblFreq.AutoSize = True
        Me.lblFreq.Location = New System.Drawing.Point(38, 77)
        Me.lblFreq.Name = "lblFreq"
        Me.lblFreq.Size = New System.Drawing.Size(113, 13)
        Me.lblFreq.TabIndex = 216
        Me.lblFreq.Text = "Port Frequency (MHz):"
        '
        'nudAntGain
        '
        Me.nudAntGain.Location = New System.Drawing.Point(389, 152)
        Me.nudAntGain.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudAntGain.Name = "nudAntGain"
        Me.nudAntGain.Size = New System.Drawing.Size(59, 20)
        Me.nudAntGain.TabIndex = 21
        Me.nudAntGain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudAntGain.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(287, 154)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(96, 13)
        Me.Label29.TabIndex = 233
        Me.Label29.Text = "Antenna Gain (db):"
        '
        'nudMaxFrames
        '
        Me.nudMaxFrames.Location = New System.Drawing.Point(389, 100)
        Me.nudMaxFrames.Maximum = New Decimal(New Integer() {7, 0, 0, 0})
        Me.nudMaxFrames.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudMaxFrames.Name = "nudMaxFrames"
        Me.nudMaxFrames.Size = New System.Drawing.Size(57, 20)
        Me.nudMaxFrames.TabIndex = 19
        Me.nudMaxFrames.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudMaxFrames.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'lblMaxFrames
        '
        Me.lblMaxFrames.AutoSize = True
        Me.lblMaxFrames.Location = New System.Drawing.Point(315, 103)
        Me.lblMaxFrames.Name = "lblMaxFrames"
        Me.lblMaxFrames.Size = New System.Drawing.Size(67, 13)
        Me.lblMaxFrames.TabIndex = 225
        Me.lblMaxFrames.Text = "Max Frames:"
        '
        'chkEnablePort
        '
        Me.chkEnablePort.AutoSize = True
        Me.chkEnablePort.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEnablePort.Checked = True
        Me.chkEnablePort.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnablePort.Location = New System.Drawing.Point(546, 25)
        Me.chkEnablePort.Name = "chkEnablePort"
        Me.chkEnablePort.Size = New System.Drawing.Size(107, 18)
        Me.chkEnablePort.TabIndex = 12
        Me.chkEnablePort.Text = "Enable This Port"
        Me.chkEnablePort.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkEnablePort.UseCompatibleTextRendering = True
        Me.chkEnablePort.UseVisualStyleBackColor = True
        '
        'nudPacLen
        '
        Me.nudPacLen.Location = New System.Drawing.Point(389, 126)
        Me.nudPacLen.Maximum = New Decimal(New Integer() {256, 0, 0, 0})
        Me.nudPacLen.Minimum = New Decimal(New Integer() {32, 0, 0, 0})
        Me.nudPacLen.Name = "nudPacLen"
        Me.nudPacLen.Size = New System.Drawing.Size(57, 20)
        Me.nudPacLen.TabIndex = 20
        Me.nudPacLen.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudPacLen.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'cmbDirection
        '
        Me.cmbDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirection.FormattingEnabled = True
        Me.cmbDirection.Items.AddRange(New Object() {"OMNI", "045", "090", "135", "180", "225", "270", "315", "360"})
        Me.cmbDirection.Location = New System.Drawing.Point(157, 151)
        Me.cmbDirection.MaxDropDownItems = 24
        Me.cmbDirection.Name = "cmbDirection"
        Me.cmbDirection.Size = New System.Drawing.Size(95, 21)
        Me.cmbDirection.TabIndex = 17
        '
        'txtAntHgt
        '
        Me.txtAntHgt.Location = New System.Drawing.Point(306, 178)
        Me.txtAntHgt.Name = "txtAntHgt"
        Me.txtAntHgt.Size = New System.Drawing.Size(95, 20)
        Me.txtAntHgt.TabIndex = 22
        Me.txtAntHgt.Text = "30"
        Me.txtAntHgt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAntHt
        '
        Me.lblAntHt.AutoSize = True
        Me.lblAntHt.Location = New System.Drawing.Point(168, 181)
        Me.lblAntHt.Name = "lblAntHt"
        Me.lblAntHt.Size = New System.Drawing.Size(132, 13)
        Me.lblAntHt.TabIndex = 220
        Me.lblAntHt.Text = "Antenna Height AGL Feet:"
        '
        'lblPacLen
        '
        Me.lblPacLen.AutoSize = True
        Me.lblPacLen.Location = New System.Drawing.Point(303, 129)
        Me.lblPacLen.Name = "lblPacLen"
        Me.lblPacLen.Size = New System.Drawing.Size(80, 13)
        Me.lblPacLen.TabIndex = 223
        Me.lblPacLen.Text = "Packet Length:"
        '
        'lblAntDir
        '
        Me.lblAntDir.AutoSize = True
        Me.lblAntDir.Location = New System.Drawing.Point(60, 153)
        Me.lblAntDir.Name = "lblAntDir"
        Me.lblAntDir.Size = New System.Drawing.Size(95, 13)
        Me.lblAntDir.TabIndex = 222
        Me.lblAntDir.Text = "Antenna Direction:"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(472, 542)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(148, 30)
        Me.btnHelp.TabIndex = 31
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(318, 542)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(148, 30)
        Me.btnClose.TabIndex = 30
        Me.btnClose.Text = "Close and Restart"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(156, 542)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(156, 30)
        Me.btnUpdate.TabIndex = 29
        Me.btnUpdate.Text = "Update This Channel"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'objTCPPort
        '
        Me.objTCPPort.About = "IP*Works! V9 [Build 5050]"
        '
        'tmr10Sec
        '
        Me.tmr10Sec.Interval = 10000
        '
        'btnPortRefresh
        '
        Me.btnPortRefresh.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.btnPortRefresh.Enabled = False
        Me.btnPortRefresh.Location = New System.Drawing.Point(562, 99)
        Me.btnPortRefresh.Name = "btnPortRefresh"
        Me.btnPortRefresh.Size = New System.Drawing.Size(126, 24)
        Me.btnPortRefresh.TabIndex = 8
        Me.btnPortRefresh.Text = "Login/Refresh AGW"
        Me.btnPortRefresh.UseVisualStyleBackColor = False
        '
        'DialogAGWPEPacket
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(776, 581)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.grpAGWPE)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogAGWPEPacket"
        Me.Text = "AGW Packet Engine Configuration"
        Me.grpAGWPE.ResumeLayout(False)
        Me.grpAGWPE.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.nudBeaconInterval, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxStreams, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudMaxFrames, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudPacLen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
