<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSetup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClear = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearDisplay = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearHost = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearHostSCS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearHostKantronics = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearHostTimewave = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearKISS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPortName = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtKeyboard = New System.Windows.Forms.TextBox()
        Me.txtDisplay = New System.Windows.Forms.TextBox()
        Me.tmrMain = New System.Windows.Forms.Timer(Me.components)
        Me.btnSend = New System.Windows.Forms.Button()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuSetup, Me.mnuClear, Me.mnuPortName, Me.mnuConnect, Me.mnuViewLog})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(616, 24)
        Me.mnuMain.TabIndex = 2
        Me.mnuMain.Text = "mnuMain"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuAbout, Me.ToolStripMenuItem1, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "File"
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(116, 22)
        Me.mnuAbout.Text = "&About..."
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(113, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(116, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuSetup
        '
        Me.mnuSetup.Name = "mnuSetup"
        Me.mnuSetup.Size = New System.Drawing.Size(49, 20)
        Me.mnuSetup.Text = "Setup"
        '
        'mnuClear
        '
        Me.mnuClear.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClearDisplay, Me.mnuClearHost, Me.mnuClearKISS, Me.mnuClearLog})
        Me.mnuClear.Name = "mnuClear"
        Me.mnuClear.Size = New System.Drawing.Size(55, 20)
        Me.mnuClear.Text = "Clear..."
        '
        'mnuClearDisplay
        '
        Me.mnuClearDisplay.Name = "mnuClearDisplay"
        Me.mnuClearDisplay.Size = New System.Drawing.Size(163, 22)
        Me.mnuClearDisplay.Text = "Clear Display"
        '
        'mnuClearHost
        '
        Me.mnuClearHost.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClearHostSCS, Me.mnuClearHostKantronics, Me.mnuClearHostTimewave})
        Me.mnuClearHost.Name = "mnuClearHost"
        Me.mnuClearHost.Size = New System.Drawing.Size(163, 22)
        Me.mnuClearHost.Text = "Clear Host Mode"
        '
        'mnuClearHostSCS
        '
        Me.mnuClearHostSCS.Name = "mnuClearHostSCS"
        Me.mnuClearHostSCS.Size = New System.Drawing.Size(155, 22)
        Me.mnuClearHostSCS.Text = "SCS"
        '
        'mnuClearHostKantronics
        '
        Me.mnuClearHostKantronics.Name = "mnuClearHostKantronics"
        Me.mnuClearHostKantronics.Size = New System.Drawing.Size(155, 22)
        Me.mnuClearHostKantronics.Text = "Kantronics"
        '
        'mnuClearHostTimewave
        '
        Me.mnuClearHostTimewave.Name = "mnuClearHostTimewave"
        Me.mnuClearHostTimewave.Size = New System.Drawing.Size(155, 22)
        Me.mnuClearHostTimewave.Text = "AEA/Timewave"
        '
        'mnuClearKISS
        '
        Me.mnuClearKISS.Name = "mnuClearKISS"
        Me.mnuClearKISS.Size = New System.Drawing.Size(163, 22)
        Me.mnuClearKISS.Text = "Clear KISS Mode"
        '
        'mnuClearLog
        '
        Me.mnuClearLog.Name = "mnuClearLog"
        Me.mnuClearLog.Size = New System.Drawing.Size(163, 22)
        Me.mnuClearLog.Text = "Clear Log"
        '
        'mnuPortName
        '
        Me.mnuPortName.Name = "mnuPortName"
        Me.mnuPortName.Size = New System.Drawing.Size(107, 20)
        Me.mnuPortName.Text = "No Port Selected"
        '
        'mnuConnect
        '
        Me.mnuConnect.Name = "mnuConnect"
        Me.mnuConnect.Size = New System.Drawing.Size(78, 20)
        Me.mnuConnect.Text = "Disconnect"
        '
        'mnuViewLog
        '
        Me.mnuViewLog.Name = "mnuViewLog"
        Me.mnuViewLog.Size = New System.Drawing.Size(67, 20)
        Me.mnuViewLog.Text = "View Log"
        '
        'txtKeyboard
        '
        Me.txtKeyboard.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtKeyboard.Location = New System.Drawing.Point(0, 330)
        Me.txtKeyboard.Name = "txtKeyboard"
        Me.txtKeyboard.Size = New System.Drawing.Size(549, 26)
        Me.txtKeyboard.TabIndex = 3
        '
        'txtDisplay
        '
        Me.txtDisplay.BackColor = System.Drawing.SystemColors.Window
        Me.txtDisplay.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDisplay.Location = New System.Drawing.Point(0, 24)
        Me.txtDisplay.MaxLength = 0
        Me.txtDisplay.Multiline = True
        Me.txtDisplay.Name = "txtDisplay"
        Me.txtDisplay.ReadOnly = True
        Me.txtDisplay.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtDisplay.Size = New System.Drawing.Size(616, 306)
        Me.txtDisplay.TabIndex = 4
        Me.txtDisplay.WordWrap = False
        '
        'btnSend
        '
        Me.btnSend.Location = New System.Drawing.Point(552, 330)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(63, 26)
        Me.btnSend.TabIndex = 5
        Me.btnSend.Text = "&Send"
        Me.btnSend.UseVisualStyleBackColor = True
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(616, 356)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.txtDisplay)
        Me.Controls.Add(Me.txtKeyboard)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SOLRITRA Simple Terminal"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSetup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClear As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPortName As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuViewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtKeyboard As System.Windows.Forms.TextBox
    Friend WithEvents txtDisplay As System.Windows.Forms.TextBox
    Friend WithEvents tmrMain As System.Windows.Forms.Timer
    Friend WithEvents mnuConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearDisplay As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearHost As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearKISS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearHostSCS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearHostKantronics As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearHostTimewave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuClearLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator

End Class
