<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DialogBeaconSetup
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogBeaconSetup))
        Me.chkBeaconEnable = New System.Windows.Forms.CheckBox()
        Me.txbBeaconMessage = New System.Windows.Forms.TextBox()
        Me.lblBeaconMsg = New System.Windows.Forms.Label()
        Me.txbBeaconDest = New System.Windows.Forms.TextBox()
        Me.lblDest = New System.Windows.Forms.Label()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.txbBeaconPath = New System.Windows.Forms.TextBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnSetDef = New System.Windows.Forms.Button()
        Me.nudInterval = New System.Windows.Forms.NumericUpDown()
        Me.lblInterval = New System.Windows.Forms.Label()
        CType(Me.nudInterval, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkBeaconEnable
        '
        Me.chkBeaconEnable.AutoSize = True
        Me.chkBeaconEnable.Location = New System.Drawing.Point(13, 13)
        Me.chkBeaconEnable.Name = "chkBeaconEnable"
        Me.chkBeaconEnable.Size = New System.Drawing.Size(98, 17)
        Me.chkBeaconEnable.TabIndex = 0
        Me.chkBeaconEnable.TabStop = False
        Me.chkBeaconEnable.Text = "Enable beacon"
        Me.chkBeaconEnable.UseVisualStyleBackColor = True
        Me.chkBeaconEnable.Visible = False
        '
        'txbBeaconMessage
        '
        Me.txbBeaconMessage.Location = New System.Drawing.Point(9, 55)
        Me.txbBeaconMessage.MaxLength = 50
        Me.txbBeaconMessage.Name = "txbBeaconMessage"
        Me.txbBeaconMessage.Size = New System.Drawing.Size(310, 20)
        Me.txbBeaconMessage.TabIndex = 1
        '
        'lblBeaconMsg
        '
        Me.lblBeaconMsg.AutoSize = True
        Me.lblBeaconMsg.Location = New System.Drawing.Point(6, 39)
        Me.lblBeaconMsg.Name = "lblBeaconMsg"
        Me.lblBeaconMsg.Size = New System.Drawing.Size(159, 13)
        Me.lblBeaconMsg.TabIndex = 3
        Me.lblBeaconMsg.Text = "Beacon Text (50 character max)"
        '
        'txbBeaconDest
        '
        Me.txbBeaconDest.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txbBeaconDest.Location = New System.Drawing.Point(9, 94)
        Me.txbBeaconDest.MaxLength = 9
        Me.txbBeaconDest.Name = "txbBeaconDest"
        Me.txbBeaconDest.Size = New System.Drawing.Size(102, 20)
        Me.txbBeaconDest.TabIndex = 2
        '
        'lblDest
        '
        Me.lblDest.AutoSize = True
        Me.lblDest.Location = New System.Drawing.Point(6, 78)
        Me.lblDest.Name = "lblDest"
        Me.lblDest.Size = New System.Drawing.Size(60, 13)
        Me.lblDest.TabIndex = 5
        Me.lblDest.Text = "Destination"
        '
        'lblPath
        '
        Me.lblPath.AutoSize = True
        Me.lblPath.Location = New System.Drawing.Point(114, 78)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(69, 13)
        Me.lblPath.TabIndex = 6
        Me.lblPath.Text = "Beacon Path"
        '
        'txbBeaconPath
        '
        Me.txbBeaconPath.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txbBeaconPath.Location = New System.Drawing.Point(117, 94)
        Me.txbBeaconPath.MaxLength = 19
        Me.txbBeaconPath.Name = "txbBeaconPath"
        Me.txbBeaconPath.Size = New System.Drawing.Size(202, 20)
        Me.txbBeaconPath.TabIndex = 3
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(47, 168)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(109, 23)
        Me.btnUpdate.TabIndex = 6
        Me.btnUpdate.Text = "Update and Close"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(192, 168)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 7
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnSetDef
        '
        Me.btnSetDef.Location = New System.Drawing.Point(242, 12)
        Me.btnSetDef.Name = "btnSetDef"
        Me.btnSetDef.Size = New System.Drawing.Size(75, 23)
        Me.btnSetDef.TabIndex = 5
        Me.btnSetDef.Text = "Set Defaults"
        Me.btnSetDef.UseVisualStyleBackColor = True
        '
        'nudInterval
        '
        Me.nudInterval.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudInterval.Location = New System.Drawing.Point(12, 137)
        Me.nudInterval.Maximum = New Decimal(New Integer() {1440, 0, 0, 0})
        Me.nudInterval.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.nudInterval.Name = "nudInterval"
        Me.nudInterval.Size = New System.Drawing.Size(51, 20)
        Me.nudInterval.TabIndex = 4
        Me.nudInterval.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'lblInterval
        '
        Me.lblInterval.AutoSize = True
        Me.lblInterval.Location = New System.Drawing.Point(9, 121)
        Me.lblInterval.Name = "lblInterval"
        Me.lblInterval.Size = New System.Drawing.Size(127, 13)
        Me.lblInterval.TabIndex = 12
        Me.lblInterval.Text = "Beacon Interval (minutes)"
        '
        'DialogBeaconSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(329, 198)
        Me.Controls.Add(Me.lblInterval)
        Me.Controls.Add(Me.nudInterval)
        Me.Controls.Add(Me.btnSetDef)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txbBeaconPath)
        Me.Controls.Add(Me.lblPath)
        Me.Controls.Add(Me.lblDest)
        Me.Controls.Add(Me.txbBeaconDest)
        Me.Controls.Add(Me.lblBeaconMsg)
        Me.Controls.Add(Me.txbBeaconMessage)
        Me.Controls.Add(Me.chkBeaconEnable)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DialogBeaconSetup"
        Me.Text = "DialogBeaconSetup"
        CType(Me.nudInterval, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chkBeaconEnable As CheckBox
    Friend WithEvents txbBeaconMessage As TextBox
    Friend WithEvents lblBeaconMsg As Label
    Friend WithEvents txbBeaconDest As TextBox
    Friend WithEvents lblDest As Label
    Friend WithEvents lblPath As Label
    Friend WithEvents txbBeaconPath As TextBox
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnSetDef As Button
    Friend WithEvents nudInterval As NumericUpDown
    Friend WithEvents lblInterval As Label
End Class
