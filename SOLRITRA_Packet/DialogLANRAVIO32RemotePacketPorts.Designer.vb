<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogLANRAVIO32RemotePacketPorts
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogLANRAVIO32RemotePacketPorts))
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.txtGridSquare = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnAddPort = New System.Windows.Forms.Button()
        Me.btnDeletePort = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtCallsign = New System.Windows.Forms.TextBox()
        Me.txtOnAirBaud = New System.Windows.Forms.TextBox()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.lblPorts = New System.Windows.Forms.Label()
        Me.nudTNCPort = New System.Windows.Forms.NumericUpDown()
        Me.lblPower = New System.Windows.Forms.Label()
        Me.txtPwr = New System.Windows.Forms.TextBox()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.txtFreq = New System.Windows.Forms.TextBox()
        Me.lblFreq = New System.Windows.Forms.Label()
        Me.nudAntGain = New System.Windows.Forms.NumericUpDown()
        Me.Label29 = New System.Windows.Forms.Label()
        Me.cmbDirection = New System.Windows.Forms.ComboBox()
        Me.txtAntHgt = New System.Windows.Forms.TextBox()
        Me.lblAntHt = New System.Windows.Forms.Label()
        Me.lblAntDir = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox2.SuspendLayout()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(413, 358)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(148, 30)
        Me.btnHelp.TabIndex = 14
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(259, 358)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(148, 30)
        Me.btnClose.TabIndex = 13
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(97, 358)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(156, 30)
        Me.btnUpdate.TabIndex = 12
        Me.btnUpdate.Text = "Update This Channel"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'txtGridSquare
        '
        Me.txtGridSquare.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtGridSquare.Location = New System.Drawing.Point(339, 103)
        Me.txtGridSquare.Name = "txtGridSquare"
        Me.txtGridSquare.Size = New System.Drawing.Size(78, 20)
        Me.txtGridSquare.TabIndex = 4
        Me.txtGridSquare.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(323, 87)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(116, 13)
        Me.Label2.TabIndex = 210
        Me.Label2.Text = "Location (Grid Square):"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnAddPort)
        Me.GroupBox2.Controls.Add(Me.btnDeletePort)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.Label11)
        Me.GroupBox2.Controls.Add(Me.txtCallsign)
        Me.GroupBox2.Controls.Add(Me.txtOnAirBaud)
        Me.GroupBox2.Controls.Add(Me.txtDescription)
        Me.GroupBox2.Controls.Add(Me.lblPorts)
        Me.GroupBox2.Controls.Add(Me.nudTNCPort)
        Me.GroupBox2.Controls.Add(Me.txtGridSquare)
        Me.GroupBox2.Controls.Add(Me.lblPower)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.txtPwr)
        Me.GroupBox2.Controls.Add(Me.Label23)
        Me.GroupBox2.Controls.Add(Me.txtFreq)
        Me.GroupBox2.Controls.Add(Me.lblFreq)
        Me.GroupBox2.Controls.Add(Me.nudAntGain)
        Me.GroupBox2.Controls.Add(Me.Label29)
        Me.GroupBox2.Controls.Add(Me.cmbDirection)
        Me.GroupBox2.Controls.Add(Me.txtAntHgt)
        Me.GroupBox2.Controls.Add(Me.lblAntHt)
        Me.GroupBox2.Controls.Add(Me.lblAntDir)
        Me.GroupBox2.Location = New System.Drawing.Point(14, 97)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(617, 239)
        Me.GroupBox2.TabIndex = 211
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Configure a Remote Port "
        '
        'btnAddPort
        '
        Me.btnAddPort.Location = New System.Drawing.Point(215, 25)
        Me.btnAddPort.Name = "btnAddPort"
        Me.btnAddPort.Size = New System.Drawing.Size(82, 21)
        Me.btnAddPort.TabIndex = 1
        Me.btnAddPort.Text = "Add Port"
        Me.btnAddPort.UseVisualStyleBackColor = True
        '
        'btnDeletePort
        '
        Me.btnDeletePort.Location = New System.Drawing.Point(311, 25)
        Me.btnDeletePort.Name = "btnDeletePort"
        Me.btnDeletePort.Size = New System.Drawing.Size(82, 21)
        Me.btnDeletePort.TabIndex = 2
        Me.btnDeletePort.Text = "Delete Port"
        Me.btnDeletePort.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(31, 87)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 258
        Me.Label3.Text = "Description"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(495, 87)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(46, 13)
        Me.Label11.TabIndex = 257
        Me.Label11.Text = "Callsign:"
        '
        'txtCallsign
        '
        Me.txtCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCallsign.Location = New System.Drawing.Point(483, 103)
        Me.txtCallsign.Name = "txtCallsign"
        Me.txtCallsign.Size = New System.Drawing.Size(74, 20)
        Me.txtCallsign.TabIndex = 5
        Me.txtCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtOnAirBaud
        '
        Me.txtOnAirBaud.Location = New System.Drawing.Point(154, 169)
        Me.txtOnAirBaud.Name = "txtOnAirBaud"
        Me.txtOnAirBaud.Size = New System.Drawing.Size(95, 20)
        Me.txtOnAirBaud.TabIndex = 7
        Me.txtOnAirBaud.Text = "1200"
        Me.txtOnAirBaud.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.Color.White
        Me.txtDescription.Location = New System.Drawing.Point(34, 103)
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(263, 20)
        Me.txtDescription.TabIndex = 3
        Me.txtDescription.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblPorts
        '
        Me.lblPorts.AutoSize = True
        Me.lblPorts.Location = New System.Drawing.Point(26, 27)
        Me.lblPorts.Name = "lblPorts"
        Me.lblPorts.Size = New System.Drawing.Size(123, 13)
        Me.lblPorts.TabIndex = 204
        Me.lblPorts.Text = " Select port to configure:"
        '
        'nudTNCPort
        '
        Me.nudTNCPort.Location = New System.Drawing.Point(153, 25)
        Me.nudTNCPort.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudTNCPort.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudTNCPort.Name = "nudTNCPort"
        Me.nudTNCPort.Size = New System.Drawing.Size(41, 20)
        Me.nudTNCPort.TabIndex = 0
        Me.nudTNCPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudTNCPort.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lblPower
        '
        Me.lblPower.AutoSize = True
        Me.lblPower.Location = New System.Drawing.Point(70, 197)
        Me.lblPower.Name = "lblPower"
        Me.lblPower.Size = New System.Drawing.Size(77, 13)
        Me.lblPower.TabIndex = 219
        Me.lblPower.Text = "Power (Watts):"
        '
        'txtPwr
        '
        Me.txtPwr.Location = New System.Drawing.Point(153, 195)
        Me.txtPwr.Name = "txtPwr"
        Me.txtPwr.Size = New System.Drawing.Size(95, 20)
        Me.txtPwr.TabIndex = 8
        Me.txtPwr.Text = "12"
        Me.txtPwr.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label23
        '
        Me.Label23.AutoSize = True
        Me.Label23.Location = New System.Drawing.Point(53, 173)
        Me.Label23.Name = "Label23"
        Me.Label23.Size = New System.Drawing.Size(93, 13)
        Me.Label23.TabIndex = 234
        Me.Label23.Text = "On-Air Baud Rate:"
        '
        'txtFreq
        '
        Me.txtFreq.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtFreq.Location = New System.Drawing.Point(153, 143)
        Me.txtFreq.Name = "txtFreq"
        Me.txtFreq.Size = New System.Drawing.Size(95, 20)
        Me.txtFreq.TabIndex = 6
        Me.txtFreq.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblFreq
        '
        Me.lblFreq.AutoSize = True
        Me.lblFreq.Location = New System.Drawing.Point(34, 147)
        Me.lblFreq.Name = "lblFreq"
        Me.lblFreq.Size = New System.Drawing.Size(113, 13)
        Me.lblFreq.TabIndex = 216
        Me.lblFreq.Text = "Port Frequency (MHz):"
        '
        'nudAntGain
        '
        Me.nudAntGain.Location = New System.Drawing.Point(398, 143)
        Me.nudAntGain.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.nudAntGain.Name = "nudAntGain"
        Me.nudAntGain.Size = New System.Drawing.Size(59, 20)
        Me.nudAntGain.TabIndex = 9
        Me.nudAntGain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudAntGain.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'Label29
        '
        Me.Label29.AutoSize = True
        Me.Label29.Location = New System.Drawing.Point(297, 147)
        Me.Label29.Name = "Label29"
        Me.Label29.Size = New System.Drawing.Size(96, 13)
        Me.Label29.TabIndex = 233
        Me.Label29.Text = "Antenna Gain (db):"
        '
        'cmbDirection
        '
        Me.cmbDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDirection.FormattingEnabled = True
        Me.cmbDirection.Items.AddRange(New Object() {"OMNI", "045", "090", "135", "180", "225", "270", "315", "360"})
        Me.cmbDirection.Location = New System.Drawing.Point(398, 195)
        Me.cmbDirection.MaxDropDownItems = 24
        Me.cmbDirection.Name = "cmbDirection"
        Me.cmbDirection.Size = New System.Drawing.Size(95, 21)
        Me.cmbDirection.TabIndex = 11
        '
        'txtAntHgt
        '
        Me.txtAntHgt.Location = New System.Drawing.Point(398, 169)
        Me.txtAntHgt.Name = "txtAntHgt"
        Me.txtAntHgt.Size = New System.Drawing.Size(95, 20)
        Me.txtAntHgt.TabIndex = 10
        Me.txtAntHgt.Text = "30"
        Me.txtAntHgt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lblAntHt
        '
        Me.lblAntHt.AutoSize = True
        Me.lblAntHt.Location = New System.Drawing.Point(261, 173)
        Me.lblAntHt.Name = "lblAntHt"
        Me.lblAntHt.Size = New System.Drawing.Size(132, 13)
        Me.lblAntHt.TabIndex = 220
        Me.lblAntHt.Text = "Antenna Height AGL Feet:"
        '
        'lblAntDir
        '
        Me.lblAntDir.AutoSize = True
        Me.lblAntDir.Location = New System.Drawing.Point(298, 197)
        Me.lblAntDir.Name = "lblAntDir"
        Me.lblAntDir.Size = New System.Drawing.Size(95, 13)
        Me.lblAntDir.TabIndex = 222
        Me.lblAntDir.Text = "Antenna Direction:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(26, 26)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(557, 13)
        Me.Label4.TabIndex = 215
        Me.Label4.Text = "You may have ports on remote nodes that you would like to appear on the Packet Por" & _
    "ts Map. If so, define them here." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'DialogLANRAVIO32RemotePacketPorts
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(646, 432)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogLANRAVIO32RemotePacketPorts"
        Me.Text = "LANRAVIO32 Remote Port Configuration"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.nudTNCPort, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudAntGain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents txtGridSquare As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents txtOnAirBaud As System.Windows.Forms.TextBox
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents lblPorts As System.Windows.Forms.Label
    Friend WithEvents nudTNCPort As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblPower As System.Windows.Forms.Label
    Friend WithEvents txtPwr As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents txtFreq As System.Windows.Forms.TextBox
    Friend WithEvents lblFreq As System.Windows.Forms.Label
    Friend WithEvents nudAntGain As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents cmbDirection As System.Windows.Forms.ComboBox
    Friend WithEvents txtAntHgt As System.Windows.Forms.TextBox
    Friend WithEvents lblAntHt As System.Windows.Forms.Label
    Friend WithEvents lblAntDir As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtCallsign As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnDeletePort As System.Windows.Forms.Button
    Friend WithEvents btnAddPort As System.Windows.Forms.Button
End Class
