<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogSiteProperties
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogSiteProperties))
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtHours = New System.Windows.Forms.TextBox()
        Me.chkStartMinimized = New System.Windows.Forms.CheckBox()
        Me.chkArchive = New System.Windows.Forms.CheckBox()
        Me.txtTCPTimeout = New System.Windows.Forms.TextBox()
        Me.rdoPrivate = New System.Windows.Forms.RadioButton()
        Me.rdoCustomComm = New System.Windows.Forms.RadioButton()
        Me.rdoPublic = New System.Windows.Forms.RadioButton()
        Me.rdoEmComm = New System.Windows.Forms.RadioButton()
        Me.chkUseSOLRITRARelay = New System.Windows.Forms.CheckBox()
        Me.txtSOLRITRARelayAddress = New System.Windows.Forms.TextBox()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.grpSiteData = New System.Windows.Forms.GroupBox()
        Me.txtLogFilesExpireDays = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkShowPassword = New System.Windows.Forms.CheckBox()
        Me.chkInhibitAutoupdate = New System.Windows.Forms.CheckBox()
        Me.chkAutoupdateTest = New System.Windows.Forms.CheckBox()
        Me.chkSendDiagnosticInfo = New System.Windows.Forms.CheckBox()
        Me.chkReportDisabledChannels = New System.Windows.Forms.CheckBox()
        Me.gbOperatingMode = New System.Windows.Forms.GroupBox()
        Me.txtServiceCode = New System.Windows.Forms.TextBox()
        Me.rdoLANRAVIO32 = New System.Windows.Forms.RadioButton()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.rdoAGWPE = New System.Windows.Forms.RadioButton()
        Me.rdoDirect = New System.Windows.Forms.RadioButton()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.txtGridSquare = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtCallsign = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.grpSysopData = New System.Windows.Forms.GroupBox()
        Me.txtAdditionalData = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtEmail = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtWEBSiteUrl = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.txtPhoneNumbers = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtStreetAddress1 = New System.Windows.Forms.TextBox()
        Me.txtStreetAddress2 = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtCity = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtState = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtCountry = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtPostalCode = New System.Windows.Forms.TextBox()
        Me.txtSysopName = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.tmrOpen = New System.Windows.Forms.Timer(Me.components)
        Me.chkDoIoTrace = New System.Windows.Forms.CheckBox()
        Me.grpSiteData.SuspendLayout()
        Me.gbOperatingMode.SuspendLayout()
        Me.grpSysopData.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(212, 531)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(99, 27)
        Me.btnUpdate.TabIndex = 40
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(317, 531)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(99, 27)
        Me.btnClose.TabIndex = 41
        Me.btnClose.Text = "Cancel"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(179, 44)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(88, 20)
        Me.txtPassword.TabIndex = 2
        Me.txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtPassword, "Base Callsign WL2K Password  (Secure server login will fail if incorrect)")
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtHours
        '
        Me.txtHours.Location = New System.Drawing.Point(501, 24)
        Me.txtHours.Name = "txtHours"
        Me.txtHours.Size = New System.Drawing.Size(132, 20)
        Me.txtHours.TabIndex = 5
        Me.txtHours.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtHours, "Enter free form operating hours e.g. ""24/7""")
        '
        'chkStartMinimized
        '
        Me.chkStartMinimized.AutoSize = True
        Me.chkStartMinimized.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkStartMinimized.Location = New System.Drawing.Point(396, 44)
        Me.chkStartMinimized.Name = "chkStartMinimized"
        Me.chkStartMinimized.Size = New System.Drawing.Size(97, 17)
        Me.chkStartMinimized.TabIndex = 11
        Me.chkStartMinimized.Text = "Start Minimized"
        Me.ToolTip1.SetToolTip(Me.chkStartMinimized, "Check to start with minimized window.")
        Me.chkStartMinimized.UseVisualStyleBackColor = True
        '
        'chkArchive
        '
        Me.chkArchive.AutoSize = True
        Me.chkArchive.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkArchive.Location = New System.Drawing.Point(386, 65)
        Me.chkArchive.Name = "chkArchive"
        Me.chkArchive.Size = New System.Drawing.Size(107, 17)
        Me.chkArchive.TabIndex = 13
        Me.chkArchive.Text = "Archive Old Logs"
        Me.ToolTip1.SetToolTip(Me.chkArchive, "Check to automatically archive logs over 7 days old")
        Me.chkArchive.UseVisualStyleBackColor = True
        '
        'txtTCPTimeout
        '
        Me.txtTCPTimeout.Location = New System.Drawing.Point(640, 53)
        Me.txtTCPTimeout.Name = "txtTCPTimeout"
        Me.txtTCPTimeout.Size = New System.Drawing.Size(34, 20)
        Me.txtTCPTimeout.TabIndex = 6
        Me.txtTCPTimeout.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtTCPTimeout, "Default is 8 - Range is 5 to 20 seconds")
        '
        'rdoPrivate
        '
        Me.rdoPrivate.AutoSize = True
        Me.rdoPrivate.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoPrivate.Location = New System.Drawing.Point(110, 19)
        Me.rdoPrivate.Name = "rdoPrivate"
        Me.rdoPrivate.Size = New System.Drawing.Size(58, 17)
        Me.rdoPrivate.TabIndex = 2
        Me.rdoPrivate.Text = "Private"
        Me.ToolTip1.SetToolTip(Me.rdoPrivate, "Select if running as a temporary test station.")
        Me.rdoPrivate.UseVisualStyleBackColor = True
        '
        'rdoCustomComm
        '
        Me.rdoCustomComm.AutoSize = True
        Me.rdoCustomComm.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoCustomComm.Location = New System.Drawing.Point(10, 42)
        Me.rdoCustomComm.Name = "rdoCustomComm"
        Me.rdoCustomComm.Size = New System.Drawing.Size(127, 17)
        Me.rdoCustomComm.TabIndex = 1
        Me.rdoCustomComm.Text = "Custom Service Code"
        Me.ToolTip1.SetToolTip(Me.rdoCustomComm, "Select if running as an Emergency Communication station.")
        Me.rdoCustomComm.UseVisualStyleBackColor = True
        '
        'rdoPublic
        '
        Me.rdoPublic.AutoSize = True
        Me.rdoPublic.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoPublic.Checked = True
        Me.rdoPublic.Location = New System.Drawing.Point(29, 19)
        Me.rdoPublic.Name = "rdoPublic"
        Me.rdoPublic.Size = New System.Drawing.Size(54, 17)
        Me.rdoPublic.TabIndex = 0
        Me.rdoPublic.TabStop = True
        Me.rdoPublic.Text = "Public"
        Me.ToolTip1.SetToolTip(Me.rdoPublic, "Select if running as a public station.")
        Me.rdoPublic.UseVisualStyleBackColor = True
        '
        'rdoEmComm
        '
        Me.rdoEmComm.AutoSize = True
        Me.rdoEmComm.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoEmComm.Location = New System.Drawing.Point(189, 19)
        Me.rdoEmComm.Name = "rdoEmComm"
        Me.rdoEmComm.Size = New System.Drawing.Size(69, 17)
        Me.rdoEmComm.TabIndex = 4
        Me.rdoEmComm.Text = "EmComm"
        Me.ToolTip1.SetToolTip(Me.rdoEmComm, "Select if running as a temporary test station.")
        Me.rdoEmComm.UseVisualStyleBackColor = True
        '
        'chkUseSOLRITRARelay
        '
        Me.chkUseSOLRITRARelay.AutoSize = True
        Me.chkUseSOLRITRARelay.Location = New System.Drawing.Point(319, 222)
        Me.chkUseSOLRITRARelay.Name = "chkUseSOLRITRARelay"
        Me.chkUseSOLRITRARelay.Size = New System.Drawing.Size(102, 17)
        Me.chkUseSOLRITRARelay.TabIndex = 15
        Me.chkUseSOLRITRARelay.Text = "Use SOLRITRA Relay"
        Me.chkUseSOLRITRARelay.UseVisualStyleBackColor = True
        '
        'txtSOLRITRARelayAddress
        '
        Me.txtSOLRITRARelayAddress.Location = New System.Drawing.Point(435, 244)
        Me.txtSOLRITRARelayAddress.Name = "txtSOLRITRARelayAddress"
        Me.txtSOLRITRARelayAddress.Size = New System.Drawing.Size(196, 20)
        Me.txtSOLRITRARelayAddress.TabIndex = 16
        Me.txtSOLRITRARelayAddress.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(422, 531)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(99, 27)
        Me.btnHelp.TabIndex = 42
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'grpSiteData
        '
        Me.grpSiteData.Controls.Add(Me.chkDoIoTrace)
        Me.grpSiteData.Controls.Add(Me.txtLogFilesExpireDays)
        Me.grpSiteData.Controls.Add(Me.Label6)
        Me.grpSiteData.Controls.Add(Me.chkShowPassword)
        Me.grpSiteData.Controls.Add(Me.chkInhibitAutoupdate)
        Me.grpSiteData.Controls.Add(Me.chkAutoupdateTest)
        Me.grpSiteData.Controls.Add(Me.chkSendDiagnosticInfo)
        Me.grpSiteData.Controls.Add(Me.chkReportDisabledChannels)
        Me.grpSiteData.Controls.Add(Me.gbOperatingMode)
        Me.grpSiteData.Controls.Add(Me.rdoLANRAVIO32)
        Me.grpSiteData.Controls.Add(Me.txtTCPTimeout)
        Me.grpSiteData.Controls.Add(Me.Label5)
        Me.grpSiteData.Controls.Add(Me.txtSOLRITRARelayAddress)
        Me.grpSiteData.Controls.Add(Me.Label4)
        Me.grpSiteData.Controls.Add(Me.chkUseSOLRITRARelay)
        Me.grpSiteData.Controls.Add(Me.chkArchive)
        Me.grpSiteData.Controls.Add(Me.rdoAGWPE)
        Me.grpSiteData.Controls.Add(Me.rdoDirect)
        Me.grpSiteData.Controls.Add(Me.chkStartMinimized)
        Me.grpSiteData.Controls.Add(Me.txtHours)
        Me.grpSiteData.Controls.Add(Me.Label24)
        Me.grpSiteData.Controls.Add(Me.txtGridSquare)
        Me.grpSiteData.Controls.Add(Me.Label3)
        Me.grpSiteData.Controls.Add(Me.txtPassword)
        Me.grpSiteData.Controls.Add(Me.Label2)
        Me.grpSiteData.Controls.Add(Me.txtCallsign)
        Me.grpSiteData.Controls.Add(Me.Label1)
        Me.grpSiteData.Location = New System.Drawing.Point(18, 12)
        Me.grpSiteData.Name = "grpSiteData"
        Me.grpSiteData.Size = New System.Drawing.Size(692, 284)
        Me.grpSiteData.TabIndex = 100
        Me.grpSiteData.TabStop = False
        Me.grpSiteData.Text = "Site Data"
        '
        'txtLogFilesExpireDays
        '
        Me.txtLogFilesExpireDays.Location = New System.Drawing.Point(201, 225)
        Me.txtLogFilesExpireDays.Name = "txtLogFilesExpireDays"
        Me.txtLogFilesExpireDays.Size = New System.Drawing.Size(34, 20)
        Me.txtLogFilesExpireDays.TabIndex = 324
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(23, 227)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(175, 13)
        Me.Label6.TabIndex = 323
        Me.Label6.Text = "Delete log files after this many days:"
        '
        'chkShowPassword
        '
        Me.chkShowPassword.AutoSize = True
        Me.chkShowPassword.Location = New System.Drawing.Point(275, 47)
        Me.chkShowPassword.Name = "chkShowPassword"
        Me.chkShowPassword.Size = New System.Drawing.Size(101, 17)
        Me.chkShowPassword.TabIndex = 322
        Me.chkShowPassword.Text = "Show password"
        Me.chkShowPassword.UseVisualStyleBackColor = True
        '
        'chkInhibitAutoupdate
        '
        Me.chkInhibitAutoupdate.AutoSize = True
        Me.chkInhibitAutoupdate.Location = New System.Drawing.Point(123, 200)
        Me.chkInhibitAutoupdate.Name = "chkInhibitAutoupdate"
        Me.chkInhibitAutoupdate.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.chkInhibitAutoupdate.Size = New System.Drawing.Size(112, 17)
        Me.chkInhibitAutoupdate.TabIndex = 292
        Me.chkInhibitAutoupdate.Text = "Inhibit Autoupdate"
        Me.chkInhibitAutoupdate.UseVisualStyleBackColor = True
        '
        'chkAutoupdateTest
        '
        Me.chkAutoupdateTest.AutoSize = True
        Me.chkAutoupdateTest.Location = New System.Drawing.Point(319, 163)
        Me.chkAutoupdateTest.Name = "chkAutoupdateTest"
        Me.chkAutoupdateTest.Size = New System.Drawing.Size(305, 17)
        Me.chkAutoupdateTest.TabIndex = 291
        Me.chkAutoupdateTest.Text = "Automaticaly install field-test (beta) versions of SOLRITRA Packet"
        Me.chkAutoupdateTest.UseVisualStyleBackColor = True
        '
        'chkSendDiagnosticInfo
        '
        Me.chkSendDiagnosticInfo.AutoSize = True
        Me.chkSendDiagnosticInfo.Location = New System.Drawing.Point(319, 182)
        Me.chkSendDiagnosticInfo.Name = "chkSendDiagnosticInfo"
        Me.chkSendDiagnosticInfo.Size = New System.Drawing.Size(370, 17)
        Me.chkSendDiagnosticInfo.TabIndex = 290
        Me.chkSendDiagnosticInfo.Text = "Allow diagnostic information to be sent to the Winlink Development Team"
        Me.chkSendDiagnosticInfo.UseVisualStyleBackColor = True
        '
        'chkReportDisabledChannels
        '
        Me.chkReportDisabledChannels.AutoSize = True
        Me.chkReportDisabledChannels.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.chkReportDisabledChannels.Location = New System.Drawing.Point(89, 180)
        Me.chkReportDisabledChannels.Name = "chkReportDisabledChannels"
        Me.chkReportDisabledChannels.Size = New System.Drawing.Size(146, 17)
        Me.chkReportDisabledChannels.TabIndex = 137
        Me.chkReportDisabledChannels.Text = "Report disabled channels"
        Me.chkReportDisabledChannels.UseVisualStyleBackColor = True
        '
        'gbOperatingMode
        '
        Me.gbOperatingMode.Controls.Add(Me.rdoEmComm)
        Me.gbOperatingMode.Controls.Add(Me.txtServiceCode)
        Me.gbOperatingMode.Controls.Add(Me.rdoPrivate)
        Me.gbOperatingMode.Controls.Add(Me.rdoCustomComm)
        Me.gbOperatingMode.Controls.Add(Me.rdoPublic)
        Me.gbOperatingMode.Location = New System.Drawing.Point(346, 90)
        Me.gbOperatingMode.Name = "gbOperatingMode"
        Me.gbOperatingMode.Size = New System.Drawing.Size(287, 70)
        Me.gbOperatingMode.TabIndex = 136
        Me.gbOperatingMode.TabStop = False
        Me.gbOperatingMode.Text = "Site Operation / Service Code"
        '
        'txtServiceCode
        '
        Me.txtServiceCode.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtServiceCode.Location = New System.Drawing.Point(143, 42)
        Me.txtServiceCode.MaxLength = 16
        Me.txtServiceCode.Name = "txtServiceCode"
        Me.txtServiceCode.Size = New System.Drawing.Size(133, 20)
        Me.txtServiceCode.TabIndex = 3
        '
        'rdoLANRAVIO32
        '
        Me.rdoLANRAVIO32.AutoSize = True
        Me.rdoLANRAVIO32.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoLANRAVIO32.Location = New System.Drawing.Point(79, 135)
        Me.rdoLANRAVIO32.Name = "rdoLANRAVIO32"
        Me.rdoLANRAVIO32.Size = New System.Drawing.Size(156, 17)
        Me.rdoLANRAVIO32.TabIndex = 9
        Me.rdoLANRAVIO32.Tag = "1"
        Me.rdoLANRAVIO32.Text = "Use LANRAVIO32 to Access TNC"
        Me.rdoLANRAVIO32.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(501, 56)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(136, 13)
        Me.Label5.TabIndex = 134
        Me.Label5.Text = "TCP/IP Timeout (seconds):"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(316, 248)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(118, 13)
        Me.Label4.TabIndex = 132
        Me.Label4.Text = "SOLRITRA Relay IP Address:"
        '
        'rdoAGWPE
        '
        Me.rdoAGWPE.AutoSize = True
        Me.rdoAGWPE.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoAGWPE.Location = New System.Drawing.Point(14, 117)
        Me.rdoAGWPE.Name = "rdoAGWPE"
        Me.rdoAGWPE.Size = New System.Drawing.Size(221, 17)
        Me.rdoAGWPE.TabIndex = 8
        Me.rdoAGWPE.Tag = "1"
        Me.rdoAGWPE.Text = "Use AGW Packet Engine to Access TNC"
        Me.rdoAGWPE.UseVisualStyleBackColor = True
        '
        'rdoDirect
        '
        Me.rdoDirect.AutoSize = True
        Me.rdoDirect.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.rdoDirect.Location = New System.Drawing.Point(33, 99)
        Me.rdoDirect.Name = "rdoDirect"
        Me.rdoDirect.Size = New System.Drawing.Size(202, 17)
        Me.rdoDirect.TabIndex = 7
        Me.rdoDirect.Tag = "1"
        Me.rdoDirect.Text = "Vara FM or Use direct access to TNC"
        Me.rdoDirect.UseVisualStyleBackColor = True
        '
        'Label24
        '
        Me.Label24.AutoSize = True
        Me.Label24.Location = New System.Drawing.Point(412, 25)
        Me.Label24.Name = "Label24"
        Me.Label24.Size = New System.Drawing.Size(87, 13)
        Me.Label24.TabIndex = 118
        Me.Label24.Text = "Operating Hours:"
        '
        'txtGridSquare
        '
        Me.txtGridSquare.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtGridSquare.Location = New System.Drawing.Point(179, 68)
        Me.txtGridSquare.Name = "txtGridSquare"
        Me.txtGridSquare.Size = New System.Drawing.Size(88, 20)
        Me.txtGridSquare.TabIndex = 4
        Me.txtGridSquare.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(51, 71)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(127, 13)
        Me.Label3.TabIndex = 104
        Me.Label3.Text = "Grid square (6 character):"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(46, 46)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(132, 13)
        Me.Label2.TabIndex = 105
        Me.Label2.Text = "Password (case sensitive):"
        '
        'txtCallsign
        '
        Me.txtCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtCallsign.Location = New System.Drawing.Point(179, 21)
        Me.txtCallsign.Name = "txtCallsign"
        Me.txtCallsign.Size = New System.Drawing.Size(88, 20)
        Me.txtCallsign.TabIndex = 1
        Me.txtCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(56, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(122, 13)
        Me.Label1.TabIndex = 101
        Me.Label1.Text = "Base Callsign (no SSID):"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'grpSysopData
        '
        Me.grpSysopData.Controls.Add(Me.txtAdditionalData)
        Me.grpSysopData.Controls.Add(Me.Label7)
        Me.grpSysopData.Controls.Add(Me.Label9)
        Me.grpSysopData.Controls.Add(Me.txtEmail)
        Me.grpSysopData.Controls.Add(Me.Label16)
        Me.grpSysopData.Controls.Add(Me.txtWEBSiteUrl)
        Me.grpSysopData.Controls.Add(Me.Label15)
        Me.grpSysopData.Controls.Add(Me.txtPhoneNumbers)
        Me.grpSysopData.Controls.Add(Me.Label10)
        Me.grpSysopData.Controls.Add(Me.Label11)
        Me.grpSysopData.Controls.Add(Me.txtStreetAddress1)
        Me.grpSysopData.Controls.Add(Me.txtStreetAddress2)
        Me.grpSysopData.Controls.Add(Me.Label12)
        Me.grpSysopData.Controls.Add(Me.txtCity)
        Me.grpSysopData.Controls.Add(Me.Label13)
        Me.grpSysopData.Controls.Add(Me.txtState)
        Me.grpSysopData.Controls.Add(Me.Label14)
        Me.grpSysopData.Controls.Add(Me.txtCountry)
        Me.grpSysopData.Controls.Add(Me.Label17)
        Me.grpSysopData.Controls.Add(Me.txtPostalCode)
        Me.grpSysopData.Controls.Add(Me.txtSysopName)
        Me.grpSysopData.Controls.Add(Me.Label8)
        Me.grpSysopData.Location = New System.Drawing.Point(18, 310)
        Me.grpSysopData.Name = "grpSysopData"
        Me.grpSysopData.Size = New System.Drawing.Size(692, 210)
        Me.grpSysopData.TabIndex = 200
        Me.grpSysopData.TabStop = False
        Me.grpSysopData.Text = "Sysop Data"
        '
        'txtAdditionalData
        '
        Me.txtAdditionalData.Location = New System.Drawing.Point(334, 119)
        Me.txtAdditionalData.Multiline = True
        Me.txtAdditionalData.Name = "txtAdditionalData"
        Me.txtAdditionalData.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtAdditionalData.Size = New System.Drawing.Size(335, 80)
        Me.txtAdditionalData.TabIndex = 30
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(331, 103)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(156, 13)
        Me.Label7.TabIndex = 133
        Me.Label7.Text = "Additional information (optional):"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(340, 30)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(131, 13)
        Me.Label9.TabIndex = 129
        Me.Label9.Text = "Sysop email (non-Winlink):"
        '
        'txtEmail
        '
        Me.txtEmail.Location = New System.Drawing.Point(477, 27)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.Size = New System.Drawing.Size(192, 20)
        Me.txtEmail.TabIndex = 27
        Me.txtEmail.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(314, 55)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(157, 13)
        Me.Label16.TabIndex = 131
        Me.Label16.Text = "Sysop Web Site URL (optional):"
        '
        'txtWEBSiteUrl
        '
        Me.txtWEBSiteUrl.Location = New System.Drawing.Point(477, 52)
        Me.txtWEBSiteUrl.Name = "txtWEBSiteUrl"
        Me.txtWEBSiteUrl.Size = New System.Drawing.Size(192, 20)
        Me.txtWEBSiteUrl.TabIndex = 28
        Me.txtWEBSiteUrl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(341, 80)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(130, 13)
        Me.Label15.TabIndex = 130
        Me.Label15.Text = "Phone numbers (optional):"
        '
        'txtPhoneNumbers
        '
        Me.txtPhoneNumbers.Location = New System.Drawing.Point(477, 78)
        Me.txtPhoneNumbers.Name = "txtPhoneNumbers"
        Me.txtPhoneNumbers.Size = New System.Drawing.Size(192, 20)
        Me.txtPhoneNumbers.TabIndex = 29
        Me.txtPhoneNumbers.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(30, 56)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(87, 13)
        Me.Label10.TabIndex = 120
        Me.Label10.Text = "Street address 1:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(30, 81)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(87, 13)
        Me.Label11.TabIndex = 121
        Me.Label11.Text = "Street address 2:"
        '
        'txtStreetAddress1
        '
        Me.txtStreetAddress1.Location = New System.Drawing.Point(123, 53)
        Me.txtStreetAddress1.Name = "txtStreetAddress1"
        Me.txtStreetAddress1.Size = New System.Drawing.Size(176, 20)
        Me.txtStreetAddress1.TabIndex = 21
        Me.txtStreetAddress1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtStreetAddress2
        '
        Me.txtStreetAddress2.Location = New System.Drawing.Point(123, 78)
        Me.txtStreetAddress2.Name = "txtStreetAddress2"
        Me.txtStreetAddress2.Size = New System.Drawing.Size(176, 20)
        Me.txtStreetAddress2.TabIndex = 22
        Me.txtStreetAddress2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(90, 106)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(27, 13)
        Me.Label12.TabIndex = 122
        Me.Label12.Text = "City:"
        '
        'txtCity
        '
        Me.txtCity.Location = New System.Drawing.Point(123, 103)
        Me.txtCity.Name = "txtCity"
        Me.txtCity.Size = New System.Drawing.Size(176, 20)
        Me.txtCity.TabIndex = 23
        Me.txtCity.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(35, 131)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(82, 13)
        Me.Label13.TabIndex = 123
        Me.Label13.Text = "State/Province:"
        '
        'txtState
        '
        Me.txtState.Location = New System.Drawing.Point(123, 128)
        Me.txtState.Name = "txtState"
        Me.txtState.Size = New System.Drawing.Size(176, 20)
        Me.txtState.TabIndex = 24
        Me.txtState.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(71, 156)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(46, 13)
        Me.Label14.TabIndex = 124
        Me.Label14.Text = "Country:"
        '
        'txtCountry
        '
        Me.txtCountry.Location = New System.Drawing.Point(123, 153)
        Me.txtCountry.Name = "txtCountry"
        Me.txtCountry.Size = New System.Drawing.Size(176, 20)
        Me.txtCountry.TabIndex = 25
        Me.txtCountry.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(51, 181)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(66, 13)
        Me.Label17.TabIndex = 125
        Me.Label17.Text = "Postal code:"
        '
        'txtPostalCode
        '
        Me.txtPostalCode.Location = New System.Drawing.Point(123, 178)
        Me.txtPostalCode.Name = "txtPostalCode"
        Me.txtPostalCode.Size = New System.Drawing.Size(176, 20)
        Me.txtPostalCode.TabIndex = 26
        Me.txtPostalCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtSysopName
        '
        Me.txtSysopName.Location = New System.Drawing.Point(123, 27)
        Me.txtSysopName.Name = "txtSysopName"
        Me.txtSysopName.Size = New System.Drawing.Size(176, 20)
        Me.txtSysopName.TabIndex = 20
        Me.txtSysopName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(47, 30)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(70, 13)
        Me.Label8.TabIndex = 97
        Me.Label8.Text = "Sysop Name:"
        '
        'tmrOpen
        '
        '
        'chkDoIoTrace
        '
        Me.chkDoIoTrace.AutoSize = True
        Me.chkDoIoTrace.Location = New System.Drawing.Point(319, 202)
        Me.chkDoIoTrace.Name = "chkDoIoTrace"
        Me.chkDoIoTrace.Size = New System.Drawing.Size(108, 17)
        Me.chkDoIoTrace.TabIndex = 325
        Me.chkDoIoTrace.Text = "Log details of I/O"
        Me.chkDoIoTrace.UseVisualStyleBackColor = True
        '
        'DialogSiteProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(732, 573)
        Me.Controls.Add(Me.grpSysopData)
        Me.Controls.Add(Me.grpSiteData)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogSiteProperties"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Site Properties"
        Me.grpSiteData.ResumeLayout(False)
        Me.grpSiteData.PerformLayout()
        Me.gbOperatingMode.ResumeLayout(False)
        Me.gbOperatingMode.PerformLayout()
        Me.grpSysopData.ResumeLayout(False)
        Me.grpSysopData.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkSendDiagnosticInfo As System.Windows.Forms.CheckBox

End Class
