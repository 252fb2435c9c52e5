<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VaraFMSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VaraFMSetup))
        Me.cmbRFBaudRate = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtVaraProgram = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtTNCAddress = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.txtDataPort = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.nudCommandPort = New System.Windows.Forms.NumericUpDown()
        Me.chkEnableVaraFM = New System.Windows.Forms.CheckBox()
        Me.lblPower = New System.Windows.Forms.Label()
        Me.txtPwr = New System.Windows.Forms.TextBox()
        Me.txtFreq = New System.Windows.Forms.TextBox()
        Me.lblFreq = New System.Windows.Forms.Label()
        Me.nudAntGain = New System.Windows.Forms.NumericUpDown()
        Me.txtCallsign = New System.Windows.Forms.TextBox()
        Me.lblAntGain = New System.Windows.Forms.Label()
        Me.lblCallsign = New System.Windows.Forms.Label()
        Me.cmbDirection = New System.Windows.Forms.ComboBox()
        Me.txtAntHgt = New System.Windows.Forms.TextBox()
        Me.lblAntHt = New System.Windows.Forms.Label()
        Me.lblAntDir = New System.Windows.Forms.Label()
        Me.lblOptionalMsg = New System.Windows.Forms.Label()
        Me.txtSignOn = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnFileBrowse = New System.Windows.Forms.Button()
        Me.chkLaunchVaraFM = New System.Windows.Forms.CheckBox()
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbRFBaudRate
        '
        Me.cmbRFBaudRate.FormattingEnabled = True
        Me.cmbRFBaudRate.Items.AddRange(New Object() {"Narrow", "Wide"})
        Me.cmbRFBaudRate.Location = New System.Drawing.Point(176, 112)
        Me.cmbRFBaudRate.Name = "cmbRFBaudRate"
        Me.cmbRFBaudRate.Size = New System.Drawing.Size(73, 21)
        Me.cmbRFBaudRate.TabIndex = 333
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(97, 114)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(77, 13)
        Me.Label3.TabIndex = 332
        Me.Label3.Text = "Channel width:"
        '
        'txtVaraProgram
        '
        Me.txtVaraProgram.Location = New System.Drawing.Point(176, 142)
        Me.txtVaraProgram.Name = "txtVaraProgram"
        Me.txtVaraProgram.Size = New System.Drawing.Size(227, 20)
        Me.txtVaraProgram.TabIndex = 331
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(39, 145)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(135, 13)
        Me.Label2.TabIndex = 330
        Me.Label2.Text = "VARA FM Modem location:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 52)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(158, 13)
        Me.Label1.TabIndex = 329
        Me.Label1.Text = "Virtual TNC host address/name:"
        '
        'txtTNCAddress
        '
        Me.txtTNCAddress.Location = New System.Drawing.Point(176, 49)
        Me.txtTNCAddress.Name = "txtTNCAddress"
        Me.txtTNCAddress.Size = New System.Drawing.Size(227, 20)
        Me.txtTNCAddress.TabIndex = 322
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(293, 385)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(98, 29)
        Me.btnCancel.TabIndex = 328
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(177, 385)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(98, 29)
        Me.btnUpdate.TabIndex = 327
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'txtDataPort
        '
        Me.txtDataPort.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtDataPort.Enabled = False
        Me.txtDataPort.Location = New System.Drawing.Point(330, 78)
        Me.txtDataPort.MaxLength = 2
        Me.txtDataPort.Name = "txtDataPort"
        Me.txtDataPort.ReadOnly = True
        Me.txtDataPort.Size = New System.Drawing.Size(73, 20)
        Me.txtDataPort.TabIndex = 324
        Me.txtDataPort.TabStop = False
        Me.txtDataPort.Text = "8501"
        Me.txtDataPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(272, 81)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(55, 13)
        Me.Label16.TabIndex = 326
        Me.Label16.Text = "Data Port:"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(38, 81)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(136, 13)
        Me.Label15.TabIndex = 325
        Me.Label15.Text = "Virtual TNC Command Port:"
        '
        'nudCommandPort
        '
        Me.nudCommandPort.Location = New System.Drawing.Point(176, 78)
        Me.nudCommandPort.Maximum = New Decimal(New Integer() {32000, 0, 0, 0})
        Me.nudCommandPort.Minimum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudCommandPort.Name = "nudCommandPort"
        Me.nudCommandPort.Size = New System.Drawing.Size(73, 20)
        Me.nudCommandPort.TabIndex = 323
        Me.nudCommandPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudCommandPort.Value = New Decimal(New Integer() {8300, 0, 0, 0})
        '
        'chkEnableVaraFM
        '
        Me.chkEnableVaraFM.AutoSize = True
        Me.chkEnableVaraFM.Location = New System.Drawing.Point(176, 25)
        Me.chkEnableVaraFM.Name = "chkEnableVaraFM"
        Me.chkEnableVaraFM.Size = New System.Drawing.Size(127, 17)
        Me.chkEnableVaraFM.TabIndex = 334
        Me.chkEnableVaraFM.Text = "Enable Vara FM TNC"
        Me.chkEnableVaraFM.UseVisualStyleBackColor = True
        '
        'lblPower
        '
        Me.lblPower.AutoSize = True
        Me.lblPower.Location = New System.Drawing.Point(64, 77)
        Me.lblPower.Name = "lblPower"
        Me.lblPower.Size = New System.Drawing.Size(77, 13)
        Me.lblPower.TabIndex = 345
        Me.lblPower.Text = "Power (Watts):"
        '
        'txtPwr
        '
        Me.txtPwr.Location = New System.Drawing.Point(143, 74)
        Me.txtPwr.Name = "txtPwr"
        Me.txtPwr.Size = New System.Drawing.Size(95, 20)
        Me.txtPwr.TabIndex = 338
        Me.txtPwr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtFreq
        '
        Me.txtFreq.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtFreq.Location = New System.Drawing.Point(143, 47)
        Me.txtFreq.Name = "txtFreq"
        Me.txtFreq.Size = New System.Drawing.Size(95, 20)
        Me.txtFreq.TabIndex = 336
        Me.txtFreq.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblFreq
        '
        Me.lblFreq.AutoSize = True
        Me.lblFreq.Location = New System.Drawing.Point(28, 50)
        Me.lblFreq.Name = "lblFreq"
        Me.lblFreq.Size = New System.Drawing.Size(113, 13)
        Me.lblFreq.TabIndex = 344
        Me.lblFreq.Text = "Port Frequency (MHz):"
        '
        'nudAntGain
        '
        Me.nudAntGain.Location = New System.Drawing.Point(391, 73)
        Me.nudAntGain.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudAntGain.Name = "nudAntGain"
        Me.nudAntGain.Size = New System.Drawing.Size(95, 20)
        Me.nudAntGain.TabIndex = 341
        Me.nudAntGain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudAntGain.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'txtCallsign
        '
        Me.txtCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCallsign.Location = New System.Drawing.Point(143, 20)
        Me.txtCallsign.Name = "txtCallsign"
        Me.txtCallsign.Size = New System.Drawing.Size(95, 20)
        Me.txtCallsign.TabIndex = 335
        Me.txtCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAntGain
        '
        Me.lblAntGain.AutoSize = True
        Me.lblAntGain.Location = New System.Drawing.Point(289, 75)
        Me.lblAntGain.Name = "lblAntGain"
        Me.lblAntGain.Size = New System.Drawing.Size(96, 13)
        Me.lblAntGain.TabIndex = 348
        Me.lblAntGain.Text = "Antenna Gain (db):"
        '
        'lblCallsign
        '
        Me.lblCallsign.AutoSize = True
        Me.lblCallsign.Location = New System.Drawing.Point(71, 23)
        Me.lblCallsign.Name = "lblCallsign"
        Me.lblCallsign.Size = New System.Drawing.Size(70, 13)
        Me.lblCallsign.TabIndex = 343
        Me.lblCallsign.Text = "Port call sign:"
        '
        'cmbDirection
        '
        Me.cmbDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirection.FormattingEnabled = True
        Me.cmbDirection.Items.AddRange(New Object() {"OMNI", "045", "090", "135", "180", "225", "270", "315", "360"})
        Me.cmbDirection.Location = New System.Drawing.Point(391, 20)
        Me.cmbDirection.MaxDropDownItems = 24
        Me.cmbDirection.Name = "cmbDirection"
        Me.cmbDirection.Size = New System.Drawing.Size(95, 21)
        Me.cmbDirection.TabIndex = 339
        '
        'txtAntHgt
        '
        Me.txtAntHgt.Location = New System.Drawing.Point(391, 47)
        Me.txtAntHgt.Name = "txtAntHgt"
        Me.txtAntHgt.Size = New System.Drawing.Size(95, 20)
        Me.txtAntHgt.TabIndex = 340
        Me.txtAntHgt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAntHt
        '
        Me.lblAntHt.AutoSize = True
        Me.lblAntHt.Location = New System.Drawing.Point(256, 50)
        Me.lblAntHt.Name = "lblAntHt"
        Me.lblAntHt.Size = New System.Drawing.Size(132, 13)
        Me.lblAntHt.TabIndex = 346
        Me.lblAntHt.Text = "Antenna Height AGL Feet:"
        '
        'lblAntDir
        '
        Me.lblAntDir.AutoSize = True
        Me.lblAntDir.Location = New System.Drawing.Point(290, 25)
        Me.lblAntDir.Name = "lblAntDir"
        Me.lblAntDir.Size = New System.Drawing.Size(95, 13)
        Me.lblAntDir.TabIndex = 347
        Me.lblAntDir.Text = "Antenna Direction:"
        '
        'lblOptionalMsg
        '
        Me.lblOptionalMsg.Location = New System.Drawing.Point(53, 326)
        Me.lblOptionalMsg.Name = "lblOptionalMsg"
        Me.lblOptionalMsg.Size = New System.Drawing.Size(213, 14)
        Me.lblOptionalMsg.TabIndex = 351
        Me.lblOptionalMsg.Text = "Optional Login Message:"
        '
        'txtSignOn
        '
        Me.txtSignOn.Location = New System.Drawing.Point(53, 343)
        Me.txtSignOn.Name = "txtSignOn"
        Me.txtSignOn.Size = New System.Drawing.Size(494, 20)
        Me.txtSignOn.TabIndex = 350
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblPower)
        Me.GroupBox1.Controls.Add(Me.txtPwr)
        Me.GroupBox1.Controls.Add(Me.txtFreq)
        Me.GroupBox1.Controls.Add(Me.lblFreq)
        Me.GroupBox1.Controls.Add(Me.nudAntGain)
        Me.GroupBox1.Controls.Add(Me.txtCallsign)
        Me.GroupBox1.Controls.Add(Me.lblAntGain)
        Me.GroupBox1.Controls.Add(Me.lblCallsign)
        Me.GroupBox1.Controls.Add(Me.cmbDirection)
        Me.GroupBox1.Controls.Add(Me.txtAntHgt)
        Me.GroupBox1.Controls.Add(Me.lblAntHt)
        Me.GroupBox1.Controls.Add(Me.lblAntDir)
        Me.GroupBox1.Location = New System.Drawing.Point(33, 193)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(514, 118)
        Me.GroupBox1.TabIndex = 352
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Vara FM Port Properties"
        '
        'btnFileBrowse
        '
        Me.btnFileBrowse.Location = New System.Drawing.Point(412, 142)
        Me.btnFileBrowse.Name = "btnFileBrowse"
        Me.btnFileBrowse.Size = New System.Drawing.Size(75, 20)
        Me.btnFileBrowse.TabIndex = 353
        Me.btnFileBrowse.Text = "Browse"
        Me.btnFileBrowse.UseVisualStyleBackColor = True
        '
        'chkLaunchVaraFM
        '
        Me.chkLaunchVaraFM.AutoSize = True
        Me.chkLaunchVaraFM.Location = New System.Drawing.Point(176, 168)
        Me.chkLaunchVaraFM.Name = "chkLaunchVaraFM"
        Me.chkLaunchVaraFM.Size = New System.Drawing.Size(251, 17)
        Me.chkLaunchVaraFM.TabIndex = 354
        Me.chkLaunchVaraFM.Text = "Launch Vara FM TNC when SOLRITRA Packet starts"
        Me.chkLaunchVaraFM.UseVisualStyleBackColor = True
        '
        'VaraFMSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(593, 438)
        Me.Controls.Add(Me.chkLaunchVaraFM)
        Me.Controls.Add(Me.btnFileBrowse)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.lblOptionalMsg)
        Me.Controls.Add(Me.txtSignOn)
        Me.Controls.Add(Me.chkEnableVaraFM)
        Me.Controls.Add(Me.cmbRFBaudRate)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtVaraProgram)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtTNCAddress)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtDataPort)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.nudCommandPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "VaraFMSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Vara FM TNC Settings"
        CType(Me.nudCommandPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmbRFBaudRate As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtVaraProgram As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtTNCAddress As System.Windows.Forms.TextBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents txtDataPort As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nudCommandPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents chkEnableVaraFM As System.Windows.Forms.CheckBox
    Friend WithEvents lblPower As System.Windows.Forms.Label
    Friend WithEvents txtPwr As System.Windows.Forms.TextBox
    Friend WithEvents txtFreq As System.Windows.Forms.TextBox
    Friend WithEvents lblFreq As System.Windows.Forms.Label
    Friend WithEvents nudAntGain As System.Windows.Forms.NumericUpDown
    Friend WithEvents txtCallsign As System.Windows.Forms.TextBox
    Friend WithEvents lblAntGain As System.Windows.Forms.Label
    Friend WithEvents lblCallsign As System.Windows.Forms.Label
    Friend WithEvents cmbDirection As System.Windows.Forms.ComboBox
    Friend WithEvents txtAntHgt As System.Windows.Forms.TextBox
    Friend WithEvents lblAntHt As System.Windows.Forms.Label
    Friend WithEvents lblAntDir As System.Windows.Forms.Label
    Friend WithEvents lblOptionalMsg As System.Windows.Forms.Label
    Friend WithEvents txtSignOn As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnFileBrowse As System.Windows.Forms.Button
    Friend WithEvents chkLaunchVaraFM As System.Windows.Forms.CheckBox
End Class
