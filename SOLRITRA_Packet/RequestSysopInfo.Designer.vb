<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RequestSysopInfo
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
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RequestSysopInfo))
		Me.chkTurnOffBell = New System.Windows.Forms.CheckBox()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.btnUpdate = New System.Windows.Forms.Button()
		Me.btnCancel = New System.Windows.Forms.Button()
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
		Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
		Me.tmrBell = New System.Windows.Forms.Timer(Me.components)
		Me.SuspendLayout()
		'
		'chkTurnOffBell
		'
		Me.chkTurnOffBell.AutoSize = True
		Me.chkTurnOffBell.Location = New System.Drawing.Point(388, 281)
		Me.chkTurnOffBell.Name = "chkTurnOffBell"
		Me.chkTurnOffBell.Size = New System.Drawing.Size(114, 17)
		Me.chkTurnOffBell.TabIndex = 220
		Me.chkTurnOffBell.Text = "Turn off bell sound"
		Me.chkTurnOffBell.UseVisualStyleBackColor = True
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(28, 25)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(575, 16)
		Me.Label1.TabIndex = 219
		Me.Label1.Text = "Due to a change in Winlink databases, you need to reenter your sysop information" & _
	"."
		'
		'btnUpdate
		'
		Me.btnUpdate.Location = New System.Drawing.Point(85, 278)
		Me.btnUpdate.Name = "btnUpdate"
		Me.btnUpdate.Size = New System.Drawing.Size(107, 27)
		Me.btnUpdate.TabIndex = 218
		Me.btnUpdate.Text = "Update"
		Me.btnUpdate.UseVisualStyleBackColor = True
		'
		'btnCancel
		'
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Location = New System.Drawing.Point(207, 277)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.Size = New System.Drawing.Size(107, 27)
		Me.btnCancel.TabIndex = 217
		Me.btnCancel.Text = "Cancel"
		Me.btnCancel.UseVisualStyleBackColor = True
		'
		'txtAdditionalData
		'
		Me.txtAdditionalData.Location = New System.Drawing.Point(325, 174)
		Me.txtAdditionalData.Multiline = True
		Me.txtAdditionalData.Name = "txtAdditionalData"
		Me.txtAdditionalData.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.txtAdditionalData.Size = New System.Drawing.Size(335, 72)
		Me.txtAdditionalData.TabIndex = 205
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(322, 158)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(156, 13)
		Me.Label7.TabIndex = 216
		Me.Label7.Text = "Additional information (optional):"
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.Location = New System.Drawing.Point(331, 129)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(131, 13)
		Me.Label9.TabIndex = 213
		Me.Label9.Text = "Sysop email (non-Winlink):"
		'
		'txtEmail
		'
		Me.txtEmail.Location = New System.Drawing.Point(469, 126)
		Me.txtEmail.Name = "txtEmail"
		Me.txtEmail.Size = New System.Drawing.Size(192, 20)
		Me.txtEmail.TabIndex = 202
		Me.txtEmail.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label16
		'
		Me.Label16.AutoSize = True
		Me.Label16.Location = New System.Drawing.Point(305, 79)
		Me.Label16.Name = "Label16"
		Me.Label16.Size = New System.Drawing.Size(157, 13)
		Me.Label16.TabIndex = 215
		Me.Label16.Text = "Sysop Web Site URL (optional):"
		'
		'txtWEBSiteUrl
		'
		Me.txtWEBSiteUrl.Location = New System.Drawing.Point(468, 76)
		Me.txtWEBSiteUrl.Name = "txtWEBSiteUrl"
		Me.txtWEBSiteUrl.Size = New System.Drawing.Size(192, 20)
		Me.txtWEBSiteUrl.TabIndex = 203
		Me.txtWEBSiteUrl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label15
		'
		Me.Label15.AutoSize = True
		Me.Label15.Location = New System.Drawing.Point(383, 104)
		Me.Label15.Name = "Label15"
		Me.Label15.Size = New System.Drawing.Size(79, 13)
		Me.Label15.TabIndex = 214
		Me.Label15.Text = "Phone number:"
		'
		'txtPhoneNumbers
		'
		Me.txtPhoneNumbers.Location = New System.Drawing.Point(468, 101)
		Me.txtPhoneNumbers.Name = "txtPhoneNumbers"
		Me.txtPhoneNumbers.Size = New System.Drawing.Size(192, 20)
		Me.txtPhoneNumbers.TabIndex = 204
		Me.txtPhoneNumbers.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label10
		'
		Me.Label10.AutoSize = True
		Me.Label10.Location = New System.Drawing.Point(22, 104)
		Me.Label10.Name = "Label10"
		Me.Label10.Size = New System.Drawing.Size(87, 13)
		Me.Label10.TabIndex = 207
		Me.Label10.Text = "Street address 1:"
		'
		'Label11
		'
		Me.Label11.AutoSize = True
		Me.Label11.Location = New System.Drawing.Point(22, 129)
		Me.Label11.Name = "Label11"
		Me.Label11.Size = New System.Drawing.Size(87, 13)
		Me.Label11.TabIndex = 208
		Me.Label11.Text = "Street address 2:"
		'
		'txtStreetAddress1
		'
		Me.txtStreetAddress1.Location = New System.Drawing.Point(115, 101)
		Me.txtStreetAddress1.Name = "txtStreetAddress1"
		Me.txtStreetAddress1.Size = New System.Drawing.Size(176, 20)
		Me.txtStreetAddress1.TabIndex = 196
		Me.txtStreetAddress1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'txtStreetAddress2
		'
		Me.txtStreetAddress2.Location = New System.Drawing.Point(115, 126)
		Me.txtStreetAddress2.Name = "txtStreetAddress2"
		Me.txtStreetAddress2.Size = New System.Drawing.Size(176, 20)
		Me.txtStreetAddress2.TabIndex = 197
		Me.txtStreetAddress2.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label12
		'
		Me.Label12.AutoSize = True
		Me.Label12.Location = New System.Drawing.Point(82, 154)
		Me.Label12.Name = "Label12"
		Me.Label12.Size = New System.Drawing.Size(27, 13)
		Me.Label12.TabIndex = 209
		Me.Label12.Text = "City:"
		'
		'txtCity
		'
		Me.txtCity.Location = New System.Drawing.Point(115, 151)
		Me.txtCity.Name = "txtCity"
		Me.txtCity.Size = New System.Drawing.Size(176, 20)
		Me.txtCity.TabIndex = 198
		Me.txtCity.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label13
		'
		Me.Label13.AutoSize = True
		Me.Label13.Location = New System.Drawing.Point(27, 179)
		Me.Label13.Name = "Label13"
		Me.Label13.Size = New System.Drawing.Size(82, 13)
		Me.Label13.TabIndex = 210
		Me.Label13.Text = "State/Province:"
		'
		'txtState
		'
		Me.txtState.Location = New System.Drawing.Point(115, 176)
		Me.txtState.Name = "txtState"
		Me.txtState.Size = New System.Drawing.Size(176, 20)
		Me.txtState.TabIndex = 199
		Me.txtState.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label14
		'
		Me.Label14.AutoSize = True
		Me.Label14.Location = New System.Drawing.Point(63, 204)
		Me.Label14.Name = "Label14"
		Me.Label14.Size = New System.Drawing.Size(46, 13)
		Me.Label14.TabIndex = 211
		Me.Label14.Text = "Country:"
		'
		'txtCountry
		'
		Me.txtCountry.Location = New System.Drawing.Point(115, 201)
		Me.txtCountry.Name = "txtCountry"
		Me.txtCountry.Size = New System.Drawing.Size(176, 20)
		Me.txtCountry.TabIndex = 200
		Me.txtCountry.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label17
		'
		Me.Label17.AutoSize = True
		Me.Label17.Location = New System.Drawing.Point(43, 229)
		Me.Label17.Name = "Label17"
		Me.Label17.Size = New System.Drawing.Size(66, 13)
		Me.Label17.TabIndex = 212
		Me.Label17.Text = "Postal code:"
		'
		'txtPostalCode
		'
		Me.txtPostalCode.Location = New System.Drawing.Point(115, 226)
		Me.txtPostalCode.Name = "txtPostalCode"
		Me.txtPostalCode.Size = New System.Drawing.Size(176, 20)
		Me.txtPostalCode.TabIndex = 201
		Me.txtPostalCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'txtSysopName
		'
		Me.txtSysopName.Location = New System.Drawing.Point(115, 75)
		Me.txtSysopName.Name = "txtSysopName"
		Me.txtSysopName.Size = New System.Drawing.Size(176, 20)
		Me.txtSysopName.TabIndex = 195
		Me.txtSysopName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.Location = New System.Drawing.Point(39, 78)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(70, 13)
		Me.Label8.TabIndex = 206
		Me.Label8.Text = "Sysop Name:"
		'
		'tmrPoll
		'
		Me.tmrPoll.Interval = 1000
		'
		'tmrBell
		'
		Me.tmrBell.Interval = 15000
		'
		'RequestSysopInfo
		'
		Me.AcceptButton = Me.btnUpdate
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(684, 329)
		Me.Controls.Add(Me.chkTurnOffBell)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.btnUpdate)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.txtAdditionalData)
		Me.Controls.Add(Me.Label7)
		Me.Controls.Add(Me.Label9)
		Me.Controls.Add(Me.txtEmail)
		Me.Controls.Add(Me.Label16)
		Me.Controls.Add(Me.txtWEBSiteUrl)
		Me.Controls.Add(Me.Label15)
		Me.Controls.Add(Me.txtPhoneNumbers)
		Me.Controls.Add(Me.Label10)
		Me.Controls.Add(Me.Label11)
		Me.Controls.Add(Me.txtStreetAddress1)
		Me.Controls.Add(Me.txtStreetAddress2)
		Me.Controls.Add(Me.Label12)
		Me.Controls.Add(Me.txtCity)
		Me.Controls.Add(Me.Label13)
		Me.Controls.Add(Me.txtState)
		Me.Controls.Add(Me.Label14)
		Me.Controls.Add(Me.txtCountry)
		Me.Controls.Add(Me.Label17)
		Me.Controls.Add(Me.txtPostalCode)
		Me.Controls.Add(Me.txtSysopName)
		Me.Controls.Add(Me.Label8)
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.MaximizeBox = False
		Me.Name = "RequestSysopInfo"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Enter Sysop Information"
		Me.TopMost = True
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

    Friend WithEvents chkTurnOffBell As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtAdditionalData As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtEmail As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtWEBSiteUrl As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents txtPhoneNumbers As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtStreetAddress1 As System.Windows.Forms.TextBox
    Friend WithEvents txtStreetAddress2 As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtCity As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtState As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents txtCountry As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtPostalCode As System.Windows.Forms.TextBox
    Friend WithEvents txtSysopName As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
    Friend WithEvents tmrBell As System.Windows.Forms.Timer
End Class
