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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.barStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblWEBUpdate = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblProgramVersion = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblUptime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.objToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.tmrOneSecond = New System.Windows.Forms.Timer(Me.components)
        Me.splPrimary = New System.Windows.Forms.SplitContainer()
        Me.grdConnections = New System.Windows.Forms.DataGridView()
        Me.colPort = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSession = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStartTime = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTelnetServer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.splSecondary = New System.Windows.Forms.SplitContainer()
        Me.rtfTNCEvents = New System.Windows.Forms.RichTextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rtfTCPEvents = New System.Windows.Forms.RichTextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSiteProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOfflineNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFilePacketChannels = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuVaraFMSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuResetTNC = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetCMSLink = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileRestoreSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuTestCMSConnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisconnect = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpDocumentation = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelpSimpleTerminal = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuWEBPacketStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWEBPacketMap = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWEBHomePage = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHelpAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.Ipport1 = New nsoftware.IPWorks.Ipport(Me.components)
        Me.mnuResetAllChannels = New System.Windows.Forms.ToolStripMenuItem()
        Me.barStatus.SuspendLayout()
        CType(Me.splPrimary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splPrimary.Panel1.SuspendLayout()
        Me.splPrimary.Panel2.SuspendLayout()
        Me.splPrimary.SuspendLayout()
        CType(Me.grdConnections, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.splSecondary, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splSecondary.Panel1.SuspendLayout()
        Me.splSecondary.Panel2.SuspendLayout()
        Me.splSecondary.SuspendLayout()
        Me.mnuMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'barStatus
        '
        Me.barStatus.BackColor = System.Drawing.SystemColors.Control
        Me.barStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.lblWEBUpdate, Me.lblProgramVersion, Me.lblUptime})
        Me.barStatus.Location = New System.Drawing.Point(0, 297)
        Me.barStatus.Name = "barStatus"
        Me.barStatus.ShowItemToolTips = True
        Me.barStatus.Size = New System.Drawing.Size(533, 24)
        Me.barStatus.TabIndex = 1
        '
        'lblStatus
        '
        Me.lblStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblStatus.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(145, 19)
        Me.lblStatus.Text = "Connections since 0000Z:"
        '
        'lblWEBUpdate
        '
        Me.lblWEBUpdate.Name = "lblWEBUpdate"
        Me.lblWEBUpdate.Size = New System.Drawing.Size(0, 19)
        '
        'lblProgramVersion
        '
        Me.lblProgramVersion.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblProgramVersion.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblProgramVersion.Name = "lblProgramVersion"
        Me.lblProgramVersion.Size = New System.Drawing.Size(26, 19)
        Me.lblProgramVersion.Text = "---"
        '
        'lblUptime
        '
        Me.lblUptime.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblUptime.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblUptime.Name = "lblUptime"
        Me.lblUptime.Size = New System.Drawing.Size(26, 19)
        Me.lblUptime.Text = "---"
        '
        'objToolTip
        '
        '
        'tmrStartup
        '
        Me.tmrStartup.Interval = 2000
        '
        'tmrOneSecond
        '
        Me.tmrOneSecond.Interval = 1000
        '
        'splPrimary
        '
        Me.splPrimary.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.splPrimary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splPrimary.Location = New System.Drawing.Point(0, 24)
        Me.splPrimary.Name = "splPrimary"
        Me.splPrimary.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splPrimary.Panel1
        '
        Me.splPrimary.Panel1.Controls.Add(Me.grdConnections)
        '
        'splPrimary.Panel2
        '
        Me.splPrimary.Panel2.Controls.Add(Me.splSecondary)
        Me.splPrimary.Size = New System.Drawing.Size(533, 273)
        Me.splPrimary.SplitterDistance = 95
        Me.splPrimary.TabIndex = 8
        '
        'grdConnections
        '
        Me.grdConnections.AllowUserToAddRows = False
        Me.grdConnections.AllowUserToDeleteRows = False
        Me.grdConnections.BackgroundColor = System.Drawing.SystemColors.Control
        Me.grdConnections.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.grdConnections.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdConnections.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colPort, Me.colSession, Me.colCallsign, Me.colStartTime, Me.colTelnetServer})
        Me.grdConnections.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdConnections.GridColor = System.Drawing.SystemColors.ButtonFace
        Me.grdConnections.Location = New System.Drawing.Point(0, 0)
        Me.grdConnections.MultiSelect = False
        Me.grdConnections.Name = "grdConnections"
        Me.grdConnections.ReadOnly = True
        Me.grdConnections.RowHeadersVisible = False
        Me.grdConnections.RowTemplate.ReadOnly = True
        Me.grdConnections.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdConnections.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdConnections.Size = New System.Drawing.Size(531, 93)
        Me.grdConnections.TabIndex = 0
        '
        'colPort
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colPort.DefaultCellStyle = DataGridViewCellStyle2
        Me.colPort.HeaderText = "Port"
        Me.colPort.Name = "colPort"
        Me.colPort.ReadOnly = True
        Me.colPort.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colPort.Width = 33
        '
        'colSession
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colSession.DefaultCellStyle = DataGridViewCellStyle3
        Me.colSession.HeaderText = "Stream"
        Me.colSession.Name = "colSession"
        Me.colSession.ReadOnly = True
        Me.colSession.Width = 46
        '
        'colCallsign
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colCallsign.DefaultCellStyle = DataGridViewCellStyle4
        Me.colCallsign.HeaderText = "Callsign"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 80
        '
        'colStartTime
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colStartTime.DefaultCellStyle = DataGridViewCellStyle5
        Me.colStartTime.HeaderText = "Start Time"
        Me.colStartTime.Name = "colStartTime"
        Me.colStartTime.ReadOnly = True
        Me.colStartTime.Width = 120
        '
        'colTelnetServer
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colTelnetServer.DefaultCellStyle = DataGridViewCellStyle1
        Me.colTelnetServer.HeaderText = "Telnet Server"
        Me.colTelnetServer.Name = "colTelnetServer"
        Me.colTelnetServer.ReadOnly = True
        Me.colTelnetServer.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colTelnetServer.Width = 1000
        '
        'splSecondary
        '
        Me.splSecondary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splSecondary.Location = New System.Drawing.Point(0, 0)
        Me.splSecondary.Name = "splSecondary"
        '
        'splSecondary.Panel1
        '
        Me.splSecondary.Panel1.Controls.Add(Me.rtfTNCEvents)
        Me.splSecondary.Panel1.Controls.Add(Me.Label1)
        '
        'splSecondary.Panel2
        '
        Me.splSecondary.Panel2.Controls.Add(Me.rtfTCPEvents)
        Me.splSecondary.Panel2.Controls.Add(Me.Label2)
        Me.splSecondary.Size = New System.Drawing.Size(531, 172)
        Me.splSecondary.SplitterDistance = 249
        Me.splSecondary.TabIndex = 0
        '
        'rtfTNCEvents
        '
        Me.rtfTNCEvents.BackColor = System.Drawing.Color.White
        Me.rtfTNCEvents.DetectUrls = False
        Me.rtfTNCEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtfTNCEvents.Location = New System.Drawing.Point(0, 13)
        Me.rtfTNCEvents.Name = "rtfTNCEvents"
        Me.rtfTNCEvents.ReadOnly = True
        Me.rtfTNCEvents.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.rtfTNCEvents.Size = New System.Drawing.Size(249, 159)
        Me.rtfTNCEvents.TabIndex = 1
        Me.rtfTNCEvents.Text = ""
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(249, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Packet Channel Events"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'rtfTCPEvents
        '
        Me.rtfTCPEvents.BackColor = System.Drawing.Color.White
        Me.rtfTCPEvents.DetectUrls = False
        Me.rtfTCPEvents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtfTCPEvents.Location = New System.Drawing.Point(0, 13)
        Me.rtfTCPEvents.Name = "rtfTCPEvents"
        Me.rtfTCPEvents.ReadOnly = True
        Me.rtfTCPEvents.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical
        Me.rtfTCPEvents.Size = New System.Drawing.Size(278, 159)
        Me.rtfTCPEvents.TabIndex = 2
        Me.rtfTCPEvents.Text = ""
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Top
        Me.Label2.Location = New System.Drawing.Point(0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(278, 13)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Telnet Channel Events"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'mnuMain
        '
        Me.mnuMain.BackColor = System.Drawing.SystemColors.Control
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuDisconnect, Me.mnuLogs, Me.mnuHelp})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(533, 24)
        Me.mnuMain.TabIndex = 9
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSiteProperties, Me.mnuOfflineNotification, Me.mnuFilePacketChannels, Me.mnuVaraFMSettings, Me.ToolStripSeparator5, Me.mnuResetTNC, Me.mnuResetCMSLink, Me.mnuFileRestoreSettings, Me.ToolStripSeparator1, Me.mnuResetAllChannels, Me.mnuTestCMSConnection, Me.ToolStripSeparator6, Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(61, 20)
        Me.mnuFile.Text = "Settings"
        '
        'mnuSiteProperties
        '
        Me.mnuSiteProperties.Name = "mnuSiteProperties"
        Me.mnuSiteProperties.Size = New System.Drawing.Size(262, 22)
        Me.mnuSiteProperties.Text = "Site Properties"
        '
        'mnuOfflineNotification
        '
        Me.mnuOfflineNotification.Name = "mnuOfflineNotification"
        Me.mnuOfflineNotification.Size = New System.Drawing.Size(262, 22)
        Me.mnuOfflineNotification.Text = "Off-line Notification"
        '
        'mnuFilePacketChannels
        '
        Me.mnuFilePacketChannels.Name = "mnuFilePacketChannels"
        Me.mnuFilePacketChannels.Size = New System.Drawing.Size(262, 22)
        Me.mnuFilePacketChannels.Text = "Packet Channels"
        '
        'mnuVaraFMSettings
        '
        Me.mnuVaraFMSettings.Name = "mnuVaraFMSettings"
        Me.mnuVaraFMSettings.Size = New System.Drawing.Size(262, 22)
        Me.mnuVaraFMSettings.Text = "Vara FM settings"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(259, 6)
        '
        'mnuResetTNC
        '
        Me.mnuResetTNC.Name = "mnuResetTNC"
        Me.mnuResetTNC.Size = New System.Drawing.Size(262, 22)
        Me.mnuResetTNC.Text = "Reset TNC"
        '
        'mnuResetCMSLink
        '
        Me.mnuResetCMSLink.Name = "mnuResetCMSLink"
        Me.mnuResetCMSLink.Size = New System.Drawing.Size(262, 22)
        Me.mnuResetCMSLink.Text = "Reset CMS Link"
        '
        'mnuFileRestoreSettings
        '
        Me.mnuFileRestoreSettings.Name = "mnuFileRestoreSettings"
        Me.mnuFileRestoreSettings.Size = New System.Drawing.Size(262, 22)
        Me.mnuFileRestoreSettings.Text = "Restore Settings from ini File"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(259, 6)
        '
        'mnuTestCMSConnection
        '
        Me.mnuTestCMSConnection.Name = "mnuTestCMSConnection"
        Me.mnuTestCMSConnection.Size = New System.Drawing.Size(262, 22)
        Me.mnuTestCMSConnection.Text = "Test connection to CMS"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(259, 6)
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Size = New System.Drawing.Size(262, 22)
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuDisconnect
        '
        Me.mnuDisconnect.Name = "mnuDisconnect"
        Me.mnuDisconnect.Size = New System.Drawing.Size(103, 20)
        Me.mnuDisconnect.Text = "Disconnect Link"
        '
        'mnuLogs
        '
        Me.mnuLogs.Name = "mnuLogs"
        Me.mnuLogs.Size = New System.Drawing.Size(44, 20)
        Me.mnuLogs.Text = "Logs"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.mnuHelpDocumentation, Me.ToolStripSeparator4, Me.mnuHelpSimpleTerminal, Me.ToolStripSeparator2, Me.mnuWEBPacketStatus, Me.mnuWEBPacketMap, Me.mnuWEBHomePage, Me.ToolStripSeparator3, Me.mnuHelpAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 20)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(244, 22)
        Me.mnuHelpContents.Text = "&Contents..."
        '
        'mnuHelpIndex
        '
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Size = New System.Drawing.Size(244, 22)
        Me.mnuHelpIndex.Text = "Help Index"
        '
        'mnuHelpDocumentation
        '
        Me.mnuHelpDocumentation.Name = "mnuHelpDocumentation"
        Me.mnuHelpDocumentation.Size = New System.Drawing.Size(244, 22)
        Me.mnuHelpDocumentation.Text = "Documentation..."
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(241, 6)
        '
        'mnuHelpSimpleTerminal
        '
        Me.mnuHelpSimpleTerminal.Name = "mnuHelpSimpleTerminal"
        Me.mnuHelpSimpleTerminal.Size = New System.Drawing.Size(244, 22)
        Me.mnuHelpSimpleTerminal.Text = "Simple Terminal..."
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(241, 6)
        '
        'mnuWEBPacketStatus
        '
        Me.mnuWEBPacketStatus.Name = "mnuWEBPacketStatus"
        Me.mnuWEBPacketStatus.Size = New System.Drawing.Size(244, 22)
        Me.mnuWEBPacketStatus.Text = "SOLRITRA Packet Status on the Web..."
        '
        'mnuWEBPacketMap
        '
        Me.mnuWEBPacketMap.Name = "mnuWEBPacketMap"
        Me.mnuWEBPacketMap.Size = New System.Drawing.Size(244, 22)
        Me.mnuWEBPacketMap.Text = "SOLRITRA Packet Map on the Web..."
        '
        'mnuWEBHomePage
        '
        Me.mnuWEBHomePage.Name = "mnuWEBHomePage"
        Me.mnuWEBHomePage.Size = New System.Drawing.Size(244, 22)
        Me.mnuWEBHomePage.Text = "WL2K Home Page on the Web..."
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(241, 6)
        '
        'mnuHelpAbout
        '
        Me.mnuHelpAbout.Name = "mnuHelpAbout"
        Me.mnuHelpAbout.Size = New System.Drawing.Size(244, 22)
        Me.mnuHelpAbout.Text = "&About SOLRITRA Packet..."
        '
        'Ipport1
        '
        Me.Ipport1.About = "IP*Works! V9 [Build 5050]"
        '
        'mnuResetAllChannels
        '
        Me.mnuResetAllChannels.Name = "mnuResetAllChannels"
        Me.mnuResetAllChannels.Size = New System.Drawing.Size(262, 22)
        Me.mnuResetAllChannels.Text = "Remove and re-register all channels"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(533, 321)
        Me.Controls.Add(Me.splPrimary)
        Me.Controls.Add(Me.barStatus)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Main"
        Me.Text = "SOLRITRA Packet (initializing...please wait)"
        Me.barStatus.ResumeLayout(False)
        Me.barStatus.PerformLayout()
        Me.splPrimary.Panel1.ResumeLayout(False)
        Me.splPrimary.Panel2.ResumeLayout(False)
        CType(Me.splPrimary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splPrimary.ResumeLayout(False)
        CType(Me.grdConnections, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splSecondary.Panel1.ResumeLayout(False)
        Me.splSecondary.Panel2.ResumeLayout(False)
        CType(Me.splSecondary, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splSecondary.ResumeLayout(False)
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
