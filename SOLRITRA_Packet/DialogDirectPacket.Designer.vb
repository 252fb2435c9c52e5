<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogDirectPacket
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogDirectPacket))
        Me.lblPortSelection = New System.Windows.Forms.Label()
        Me.nudTNCPort = New System.Windows.Forms.NumericUpDown()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.lblOptionalMsg = New System.Windows.Forms.Label()
        Me.txtSignOn = New System.Windows.Forms.TextBox()
        Me.nudAntGain = New System.Windows.Forms.NumericUpDown()
        Me.lblOABaud = New System.Windows.Forms.Label()
        Me.lblAntGain = New System.Windows.Forms.Label()
        Me.chkEnablePort = New System.Windows.Forms.CheckBox()
        Me.cmbDirection = New System.Windows.Forms.ComboBox()
        Me.lblAntDir = New System.Windows.Forms.Label()
        Me.txtAntHgt = New System.Windows.Forms.TextBox()
        Me.lblAntHt = New System.Windows.Forms.Label()
        Me.lblPower = New System.Windows.Forms.Label()
        Me.txtPwr = New System.Windows.Forms.TextBox()
        Me.txtFreq = New System.Windows.Forms.TextBox()
        Me.lblFreq = New System.Windows.Forms.Label()
        Me.lblCallsign = New System.Windows.Forms.Label()
        Me.txtCallsign = New System.Windows.Forms.TextBox()
        Me.gbTNCConfig = New System.Windows.Forms.GroupBox()
        Me.btnBrowseConfiguration = New System.Windows.Forms.Button()
        Me.txtTNCConfigurationFile = New System.Windows.Forms.TextBox()
        Me.lblConfigFile = New System.Windows.Forms.Label()
        Me.cmbTNCBaudRate = New System.Windows.Forms.ComboBox()
        Me.lblBaudRate = New System.Windows.Forms.Label()
        Me.lblSerialPort = New System.Windows.Forms.Label()
        Me.cmbTNCSerialPort = New System.Windows.Forms.ComboBox()
        Me.lblTNCType = New System.Windows.Forms.Label()
        Me.cmbTNCtype = New System.Windows.Forms.ComboBox()
        Me.gbConfigPort = New System.Windows.Forms.GroupBox()
        Me.gbBeacon = New System.Windows.Forms.GroupBox()
        Me.chkEnablePktLog = New System.Windows.Forms.CheckBox()
        Me.chkEnableDigipeat = New System.Windows.Forms.CheckBox()
        Me.btnConfigBeacon = New System.Windows.Forms.Button()
        Me.chkEnableBeacon = New System.Windows.Forms.CheckBox()
        Me.chkAutoOnly = New System.Windows.Forms.CheckBox()
        Me.txtOnAirBaud = New System.Windows.Forms.TextBox()
        Me.objToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkKISSmodemEnable = New System.Windows.Forms.CheckBox()
        Me.lblKISSmodemLabel = New System.Windows.Forms.Label()
        Me.btnKISSmodemBrowse = New System.Windows.Forms.Button()
        Me.txtKISSmodem = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbTNCConfig.SuspendLayout()
        Me.gbConfigPort.SuspendLayout()
        Me.gbBeacon.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblPortSelection
        '
        Me.lblPortSelection.AutoSize = True
        Me.lblPortSelection.Location = New System.Drawing.Point(38, 25)
        Me.lblPortSelection.Name = "lblPortSelection"
        Me.lblPortSelection.Size = New System.Drawing.Size(372, 13)
        Me.lblPortSelection.TabIndex = 204
        Me.lblPortSelection.Text = "There are 2 ports available with the selected TNC - Select a port to configure:"
        '
        'nudTNCPort
        '
        Me.nudTNCPort.Location = New System.Drawing.Point(416, 23)
        Me.nudTNCPort.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudTNCPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTNCPort.Name = "nudTNCPort"
        Me.nudTNCPort.Size = New System.Drawing.Size(41, 20)
        Me.nudTNCPort.TabIndex = 7
        Me.nudTNCPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudTNCPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(421, 531)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(148, 30)
        Me.btnHelp.TabIndex = 24
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(267, 531)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(148, 30)
        Me.btnClose.TabIndex = 23
        Me.btnClose.Text = "Close and Restart"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(105, 531)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(156, 30)
        Me.btnUpdate.TabIndex = 22
        Me.btnUpdate.Text = "Update This Channel"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'lblOptionalMsg
        '
        Me.lblOptionalMsg.Location = New System.Drawing.Point(23, 204)
        Me.lblOptionalMsg.Name = "lblOptionalMsg"
        Me.lblOptionalMsg.Size = New System.Drawing.Size(213, 14)
        Me.lblOptionalMsg.TabIndex = 240
        Me.lblOptionalMsg.Text = "Optional Login Message:"
        '
        'txtSignOn
        '
        Me.txtSignOn.Location = New System.Drawing.Point(26, 221)
        Me.txtSignOn.Name = "txtSignOn"
        Me.txtSignOn.Size = New System.Drawing.Size(563, 20)
        Me.txtSignOn.TabIndex = 21
        '
        'nudAntGain
        '
        Me.nudAntGain.Location = New System.Drawing.Point(387, 125)
        Me.nudAntGain.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudAntGain.Name = "nudAntGain"
        Me.nudAntGain.Size = New System.Drawing.Size(95, 20)
        Me.nudAntGain.TabIndex = 15
        Me.nudAntGain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudAntGain.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'lblOABaud
        '
        Me.lblOABaud.AutoSize = True
        Me.lblOABaud.Location = New System.Drawing.Point(14, 127)
        Me.lblOABaud.Name = "lblOABaud"
        Me.lblOABaud.Size = New System.Drawing.Size(115, 13)
        Me.lblOABaud.TabIndex = 234
        Me.lblOABaud.Text = "On The Air Baud Rate:"
        '
        'lblAntGain
        '
        Me.lblAntGain.AutoSize = True
        Me.lblAntGain.Location = New System.Drawing.Point(285, 127)
        Me.lblAntGain.Name = "lblAntGain"
        Me.lblAntGain.Size = New System.Drawing.Size(96, 13)
        Me.lblAntGain.TabIndex = 233
        Me.lblAntGain.Text = "Antenna Gain (db):"
        '
        'chkEnablePort
        '
        Me.chkEnablePort.AutoSize = True
        Me.chkEnablePort.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEnablePort.Checked = True
        Me.chkEnablePort.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEnablePort.Location = New System.Drawing.Point(482, 25)
        Me.chkEnablePort.Name = "chkEnablePort"
        Me.chkEnablePort.Size = New System.Drawing.Size(107, 18)
        Me.chkEnablePort.TabIndex = 8
        Me.chkEnablePort.Text = "Enable This Port"
        Me.chkEnablePort.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkEnablePort.UseCompatibleTextRendering = True
        Me.chkEnablePort.UseVisualStyleBackColor = True
        '
        'cmbDirection
        '
        Me.cmbDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirection.FormattingEnabled = True
        Me.cmbDirection.Items.AddRange(New Object() {"OMNI", "045", "090", "135", "180", "225", "270", "315", "360"})
        Me.cmbDirection.Location = New System.Drawing.Point(387, 72)
        Me.cmbDirection.MaxDropDownItems = 24
        Me.cmbDirection.Name = "cmbDirection"
        Me.cmbDirection.Size = New System.Drawing.Size(95, 21)
        Me.cmbDirection.TabIndex = 13
        '
        'lblAntDir
        '
        Me.lblAntDir.AutoSize = True
        Me.lblAntDir.Location = New System.Drawing.Point(286, 77)
        Me.lblAntDir.Name = "lblAntDir"
        Me.lblAntDir.Size = New System.Drawing.Size(95, 13)
        Me.lblAntDir.TabIndex = 222
        Me.lblAntDir.Text = "Antenna Direction:"
        '
        'txtAntHgt
        '
        Me.txtAntHgt.Location = New System.Drawing.Point(387, 99)
        Me.txtAntHgt.Name = "txtAntHgt"
        Me.txtAntHgt.Size = New System.Drawing.Size(95, 20)
        Me.txtAntHgt.TabIndex = 14
        Me.txtAntHgt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAntHt
        '
        Me.lblAntHt.AutoSize = True
        Me.lblAntHt.Location = New System.Drawing.Point(252, 102)
        Me.lblAntHt.Name = "lblAntHt"
        Me.lblAntHt.Size = New System.Drawing.Size(132, 13)
        Me.lblAntHt.TabIndex = 220
        Me.lblAntHt.Text = "Antenna Height AGL Feet:"
        '
        'lblPower
        '
        Me.lblPower.AutoSize = True
        Me.lblPower.Location = New System.Drawing.Point(53, 153)
        Me.lblPower.Name = "lblPower"
        Me.lblPower.Size = New System.Drawing.Size(77, 13)
        Me.lblPower.TabIndex = 219
        Me.lblPower.Text = "Power (Watts):"
        '
        'txtPwr
        '
        Me.txtPwr.Location = New System.Drawing.Point(137, 150)
        Me.txtPwr.Name = "txtPwr"
        Me.txtPwr.Size = New System.Drawing.Size(95, 20)
        Me.txtPwr.TabIndex = 12
        Me.txtPwr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFreq
        '
        Me.txtFreq.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtFreq.Location = New System.Drawing.Point(137, 98)
        Me.txtFreq.Name = "txtFreq"
        Me.txtFreq.Size = New System.Drawing.Size(95, 20)
        Me.txtFreq.TabIndex = 10
        Me.txtFreq.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblFreq
        '
        Me.lblFreq.AutoSize = True
        Me.lblFreq.Location = New System.Drawing.Point(17, 101)
        Me.lblFreq.Name = "lblFreq"
        Me.lblFreq.Size = New System.Drawing.Size(113, 13)
        Me.lblFreq.TabIndex = 216
        Me.lblFreq.Text = "Port Frequency (MHz):"
        '
        'lblCallsign
        '
        Me.lblCallsign.AutoSize = True
        Me.lblCallsign.Location = New System.Drawing.Point(59, 75)
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(70, 13)
        Me.lblCallsign.TabIndex = 215
        Me.lblCallsign.Text = "Port call sign:"
        '
        'txtCallsign
        '
        Me.txtCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCallsign.Location = New System.Drawing.Point(137, 72)
        Me.txtCallsign.Name = "txtCallsign"
        Me.txtCallsign.Size = New System.Drawing.Size(95, 20)
        Me.txtCallsign.TabIndex = 9
        Me.txtCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'gbTNCConfig
        '
        Me.gbTNCConfig.Controls.Add(Me.btnBrowseConfiguration)
        Me.gbTNCConfig.Controls.Add(Me.txtTNCConfigurationFile)
        Me.gbTNCConfig.Controls.Add(Me.lblConfigFile)
        Me.gbTNCConfig.Controls.Add(Me.cmbTNCBaudRate)
        Me.gbTNCConfig.Controls.Add(Me.lblBaudRate)
        Me.gbTNCConfig.Controls.Add(Me.lblSerialPort)
        Me.gbTNCConfig.Controls.Add(Me.cmbTNCSerialPort)
        Me.gbTNCConfig.Controls.Add(Me.lblTNCType)
        Me.gbTNCConfig.Controls.Add(Me.cmbTNCtype)
        Me.gbTNCConfig.Location = New System.Drawing.Point(12, 12)
        Me.gbTNCConfig.Name = "gbTNCConfig"
        Me.gbTNCConfig.Size = New System.Drawing.Size(669, 118)
        Me.gbTNCConfig.TabIndex = 0
        Me.gbTNCConfig.TabStop = False
        Me.gbTNCConfig.Text = "Configure the TNC"
        '
        'btnBrowseConfiguration
        '
        Me.btnBrowseConfiguration.Location = New System.Drawing.Point(558, 81)
        Me.btnBrowseConfiguration.Name = "btnBrowseConfiguration"
        Me.btnBrowseConfiguration.Size = New System.Drawing.Size(60, 23)
        Me.btnBrowseConfiguration.TabIndex = 6
        Me.btnBrowseConfiguration.Text = "Browse"
        Me.btnBrowseConfiguration.UseVisualStyleBackColor = True
        '
        'txtTNCConfigurationFile
        '
        Me.txtTNCConfigurationFile.Location = New System.Drawing.Point(16, 83)
        Me.txtTNCConfigurationFile.Name = "txtTNCConfigurationFile"
        Me.txtTNCConfigurationFile.Size = New System.Drawing.Size(528, 20)
        Me.txtTNCConfigurationFile.TabIndex = 5
        Me.txtTNCConfigurationFile.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblConfigFile
        '
        Me.lblConfigFile.AutoSize = True
        Me.lblConfigFile.Location = New System.Drawing.Point(13, 67)
        Me.lblConfigFile.Name = "lblConfigFile"
        Me.lblConfigFile.Size = New System.Drawing.Size(116, 13)
        Me.lblConfigFile.TabIndex = 216
        Me.lblConfigFile.Text = "TNC Configuration File:"
        '
        'cmbTNCBaudRate
        '
        Me.cmbTNCBaudRate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTNCBaudRate.FormattingEnabled = True
        Me.cmbTNCBaudRate.Items.AddRange(New Object() {"9600", "19200", "38400", "57600"})
        Me.cmbTNCBaudRate.Location = New System.Drawing.Point(403, 40)
        Me.cmbTNCBaudRate.Name = "cmbTNCBaudRate"
        Me.cmbTNCBaudRate.Size = New System.Drawing.Size(96, 21)
        Me.cmbTNCBaudRate.TabIndex = 3
        '
        'lblBaudRate
        '
        Me.lblBaudRate.AutoSize = True
        Me.lblBaudRate.Location = New System.Drawing.Point(400, 24)
        Me.lblBaudRate.Name = "lblBaudRate"
        Me.lblBaudRate.Size = New System.Drawing.Size(61, 13)
        Me.lblBaudRate.TabIndex = 207
        Me.lblBaudRate.Text = "Baud Rate:"
        '
        'lblSerialPort
        '
        Me.lblSerialPort.AutoSize = True
        Me.lblSerialPort.Location = New System.Drawing.Point(298, 24)
        Me.lblSerialPort.Name = "lblSerialPort"
        Me.lblSerialPort.Size = New System.Drawing.Size(58, 13)
        Me.lblSerialPort.TabIndex = 206
        Me.lblSerialPort.Text = "Serial Port:"
        '
        'cmbTNCSerialPort
        '
        Me.cmbTNCSerialPort.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTNCSerialPort.FormattingEnabled = True
        Me.cmbTNCSerialPort.Location = New System.Drawing.Point(301, 40)
        Me.cmbTNCSerialPort.Name = "cmbTNCSerialPort"
        Me.cmbTNCSerialPort.Size = New System.Drawing.Size(96, 21)
        Me.cmbTNCSerialPort.Sorted = True
        Me.cmbTNCSerialPort.TabIndex = 2
        '
        'lblTNCType
        '
        Me.lblTNCType.AutoSize = True
        Me.lblTNCType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTNCType.Location = New System.Drawing.Point(13, 24)
        Me.lblTNCType.Name = "lblTNCType"
        Me.lblTNCType.Size = New System.Drawing.Size(59, 13)
        Me.lblTNCType.TabIndex = 203
        Me.lblTNCType.Text = "TNC Type:"
        '
        'cmbTNCtype
        '
        Me.cmbTNCtype.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTNCtype.FormattingEnabled = True
        Me.cmbTNCtype.Location = New System.Drawing.Point(16, 40)
        Me.cmbTNCtype.MaxDropDownItems = 24
        Me.cmbTNCtype.Name = "cmbTNCtype"
        Me.cmbTNCtype.Size = New System.Drawing.Size(279, 21)
        Me.cmbTNCtype.TabIndex = 0
        '
        'gbConfigPort
        '
        Me.gbConfigPort.Controls.Add(Me.gbBeacon)
        Me.gbConfigPort.Controls.Add(Me.chkAutoOnly)
        Me.gbConfigPort.Controls.Add(Me.txtOnAirBaud)
        Me.gbConfigPort.Controls.Add(Me.lblPortSelection)
        Me.gbConfigPort.Controls.Add(Me.nudTNCPort)
        Me.gbConfigPort.Controls.Add(Me.lblPower)
        Me.gbConfigPort.Controls.Add(Me.txtPwr)
        Me.gbConfigPort.Controls.Add(Me.lblOABaud)
        Me.gbConfigPort.Controls.Add(Me.lblOptionalMsg)
        Me.gbConfigPort.Controls.Add(Me.txtFreq)
        Me.gbConfigPort.Controls.Add(Me.txtSignOn)
        Me.gbConfigPort.Controls.Add(Me.lblFreq)
        Me.gbConfigPort.Controls.Add(Me.nudAntGain)
        Me.gbConfigPort.Controls.Add(Me.txtCallsign)
        Me.gbConfigPort.Controls.Add(Me.lblAntGain)
        Me.gbConfigPort.Controls.Add(Me.lblCallsign)
        Me.gbConfigPort.Controls.Add(Me.chkEnablePort)
        Me.gbConfigPort.Controls.Add(Me.cmbDirection)
        Me.gbConfigPort.Controls.Add(Me.txtAntHgt)
        Me.gbConfigPort.Controls.Add(Me.lblAntHt)
        Me.gbConfigPort.Controls.Add(Me.lblAntDir)
        Me.gbConfigPort.Location = New System.Drawing.Point(12, 249)
        Me.gbConfigPort.Name = "gbConfigPort"
        Me.gbConfigPort.Size = New System.Drawing.Size(669, 263)
        Me.gbConfigPort.TabIndex = 1
        Me.gbConfigPort.TabStop = False
        Me.gbConfigPort.Text = "Configure a Port on the Selected TNC"
        '
        'gbBeacon
        '
        Me.gbBeacon.Controls.Add(Me.chkEnablePktLog)
        Me.gbBeacon.Controls.Add(Me.chkEnableDigipeat)
        Me.gbBeacon.Controls.Add(Me.btnConfigBeacon)
        Me.gbBeacon.Controls.Add(Me.chkEnableBeacon)
        Me.gbBeacon.Location = New System.Drawing.Point(511, 61)
        Me.gbBeacon.Name = "gbBeacon"
        Me.gbBeacon.Size = New System.Drawing.Size(141, 136)
        Me.gbBeacon.TabIndex = 242
        Me.gbBeacon.TabStop = False
        Me.gbBeacon.Text = "TNC Beacon/Digipeat"
        '
        'chkEnablePktLog
        '
        Me.chkEnablePktLog.AutoSize = True
        Me.chkEnablePktLog.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEnablePktLog.Location = New System.Drawing.Point(8, 111)
        Me.chkEnablePktLog.Name = "chkEnablePktLog"
        Me.chkEnablePktLog.Size = New System.Drawing.Size(99, 17)
        Me.chkEnablePktLog.TabIndex = 20
        Me.chkEnablePktLog.Text = "Enable Pkt Log"
        Me.chkEnablePktLog.UseVisualStyleBackColor = True
        '
        'chkEnableDigipeat
        '
        Me.chkEnableDigipeat.AutoSize = True
        Me.chkEnableDigipeat.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEnableDigipeat.Location = New System.Drawing.Point(6, 88)
        Me.chkEnableDigipeat.Name = "chkEnableDigipeat"
        Me.chkEnableDigipeat.Size = New System.Drawing.Size(101, 17)
        Me.chkEnableDigipeat.TabIndex = 19
        Me.chkEnableDigipeat.Text = "Enable Digipeat"
        Me.chkEnableDigipeat.UseVisualStyleBackColor = True
        '
        'btnConfigBeacon
        '
        Me.btnConfigBeacon.Location = New System.Drawing.Point(32, 41)
        Me.btnConfigBeacon.Name = "btnConfigBeacon"
        Me.btnConfigBeacon.Size = New System.Drawing.Size(75, 23)
        Me.btnConfigBeacon.TabIndex = 18
        Me.btnConfigBeacon.Text = "Configure..."
        Me.btnConfigBeacon.UseVisualStyleBackColor = True
        '
        'chkEnableBeacon
        '
        Me.chkEnableBeacon.AutoSize = True
        Me.chkEnableBeacon.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkEnableBeacon.Location = New System.Drawing.Point(8, 18)
        Me.chkEnableBeacon.Name = "chkEnableBeacon"
        Me.chkEnableBeacon.Size = New System.Drawing.Size(99, 17)
        Me.chkEnableBeacon.TabIndex = 17
        Me.chkEnableBeacon.Text = "Enable Beacon"
        Me.chkEnableBeacon.UseVisualStyleBackColor = True
        '
        'chkAutoOnly
        '
        Me.chkAutoOnly.AutoSize = True
        Me.chkAutoOnly.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkAutoOnly.Location = New System.Drawing.Point(285, 151)
        Me.chkAutoOnly.Name = "chkAutoOnly"
        Me.chkAutoOnly.Size = New System.Drawing.Size(197, 18)
        Me.chkAutoOnly.TabIndex = 16
        Me.chkAutoOnly.Text = "Disable ASCII (Keyboard) Protocol"
        Me.chkAutoOnly.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkAutoOnly.UseCompatibleTextRendering = True
        Me.chkAutoOnly.UseVisualStyleBackColor = True
        '
        'txtOnAirBaud
        '
        Me.txtOnAirBaud.Location = New System.Drawing.Point(137, 123)
        Me.txtOnAirBaud.Name = "txtOnAirBaud"
        Me.txtOnAirBaud.Size = New System.Drawing.Size(95, 20)
        Me.txtOnAirBaud.TabIndex = 11
        Me.txtOnAirBaud.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'chkKISSmodemEnable
        '
        Me.chkKISSmodemEnable.AutoSize = True
        Me.chkKISSmodemEnable.Location = New System.Drawing.Point(160, 48)
        Me.chkKISSmodemEnable.Name = "chkKISSmodemEnable"
        Me.chkKISSmodemEnable.Size = New System.Drawing.Size(228, 17)
        Me.chkKISSmodemEnable.TabIndex = 29
        Me.chkKISSmodemEnable.Text = "Automatically launch packet sound modem"
        Me.chkKISSmodemEnable.UseVisualStyleBackColor = True
        '
        'lblKISSmodemLabel
        '
        Me.lblKISSmodemLabel.AutoSize = True
        Me.lblKISSmodemLabel.Location = New System.Drawing.Point(17, 22)
        Me.lblKISSmodemLabel.Name = "lblKISSmodemLabel"
        Me.lblKISSmodemLabel.Size = New System.Drawing.Size(138, 13)
        Me.lblKISSmodemLabel.TabIndex = 28
        Me.lblKISSmodemLabel.Text = "Packet modem program file:"
        '
        'btnKISSmodemBrowse
        '
        Me.btnKISSmodemBrowse.Location = New System.Drawing.Point(558, 21)
        Me.btnKISSmodemBrowse.Name = "btnKISSmodemBrowse"
        Me.btnKISSmodemBrowse.Size = New System.Drawing.Size(60, 23)
        Me.btnKISSmodemBrowse.TabIndex = 27
        Me.btnKISSmodemBrowse.Text = "Browse"
        Me.btnKISSmodemBrowse.UseVisualStyleBackColor = True
        '
        'txtKISSmodem
        '
        Me.txtKISSmodem.Location = New System.Drawing.Point(158, 21)
        Me.txtKISSmodem.Name = "txtKISSmodem"
        Me.txtKISSmodem.Size = New System.Drawing.Size(386, 20)
        Me.txtKISSmodem.TabIndex = 26
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkKISSmodemEnable)
        Me.GroupBox1.Controls.Add(Me.lblKISSmodemLabel)
        Me.GroupBox1.Controls.Add(Me.btnKISSmodemBrowse)
        Me.GroupBox1.Controls.Add(Me.txtKISSmodem)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 151)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(669, 75)
        Me.GroupBox1.TabIndex = 30
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Software Packet Modem for KISS Mode"
        '
        'DialogDirectPacket
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(697, 577)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.gbConfigPort)
        Me.Controls.Add(Me.gbTNCConfig)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogDirectPacket"
        Me.Text = "Packet TNC Configuration"
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbTNCConfig.ResumeLayout(False)
        Me.gbTNCConfig.PerformLayout()
        Me.gbConfigPort.ResumeLayout(False)
        Me.gbConfigPort.PerformLayout()
        Me.gbBeacon.ResumeLayout(False)
        Me.gbBeacon.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblPortSelection As System.Windows.Forms.Label
    Friend WithEvents nudTNCPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents lblOptionalMsg As System.Windows.Forms.Label
    Friend WithEvents txtSignOn As System.Windows.Forms.TextBox
    Friend WithEvents nudAntGain As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblOABaud As System.Windows.Forms.Label
    Friend WithEvents lblAntGain As System.Windows.Forms.Label
    Friend WithEvents chkEnablePort As System.Windows.Forms.CheckBox
    Friend WithEvents cmbDirection As System.Windows.Forms.ComboBox
    Friend WithEvents lblAntDir As System.Windows.Forms.Label
    Friend WithEvents txtAntHgt As System.Windows.Forms.TextBox
    Friend WithEvents lblAntHt As System.Windows.Forms.Label
    Friend WithEvents lblPower As System.Windows.Forms.Label
    Friend WithEvents txtPwr As System.Windows.Forms.TextBox
    Friend WithEvents txtFreq As System.Windows.Forms.TextBox
    Friend WithEvents lblFreq As System.Windows.Forms.Label
    Friend WithEvents lblCallsign As System.Windows.Forms.Label
    Friend WithEvents txtCallsign As System.Windows.Forms.TextBox
    Friend WithEvents gbTNCConfig As System.Windows.Forms.GroupBox
    Friend WithEvents cmbTNCBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents lblBaudRate As System.Windows.Forms.Label
    Friend WithEvents lblSerialPort As System.Windows.Forms.Label
    Friend WithEvents cmbTNCSerialPort As System.Windows.Forms.ComboBox
    Friend WithEvents lblTNCType As System.Windows.Forms.Label
    Friend WithEvents cmbTNCtype As System.Windows.Forms.ComboBox
    Friend WithEvents btnBrowseConfiguration As System.Windows.Forms.Button
    Friend WithEvents txtTNCConfigurationFile As System.Windows.Forms.TextBox
    Friend WithEvents lblConfigFile As System.Windows.Forms.Label
    Friend WithEvents gbConfigPort As System.Windows.Forms.GroupBox
    Friend WithEvents txtOnAirBaud As System.Windows.Forms.TextBox
    Friend WithEvents objToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents chkAutoOnly As System.Windows.Forms.CheckBox
    Friend WithEvents gbBeacon As System.Windows.Forms.GroupBox
    Friend WithEvents btnConfigBeacon As System.Windows.Forms.Button
    Friend WithEvents chkEnableBeacon As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnableDigipeat As System.Windows.Forms.CheckBox
    Friend WithEvents chkEnablePktLog As System.Windows.Forms.CheckBox
    Friend WithEvents chkKISSmodemEnable As System.Windows.Forms.CheckBox
    Friend WithEvents lblKISSmodemLabel As System.Windows.Forms.Label
    Friend WithEvents btnKISSmodemBrowse As System.Windows.Forms.Button
    Friend WithEvents txtKISSmodem As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As GroupBox
End Class
