' Edits a station's site and sysop properties, which are held in the shared stcSiteProperties
' structure. Load disables the input groups and starts tmrOpen. The first tick of tmrOpen fetches
' the sysop record, copies stcSiteProperties into the controls and re-enables the form. The Update
' button trims and checks each field in turn and stops at the first failure. It then writes the
' controls back into stcSiteProperties, saves them, checks the credentials and gateway access, and
' sends the sysop data if the station is already marked registered. Option Compare Text makes the
' = and <> string comparisons in this class ignore case.
Option Compare Text

Public Class DialogSiteProperties

    Dim strTestPassword As String = ""
    Dim blnWEBSiteNotAvailable As Boolean

    ''' <summary>
    ''' The main menu is tinted while the dialog is open, and the Update and Close buttons set it
    ''' back to Khaki. The groups and the Update button stay disabled until FillControlValues has
    ''' run, so nothing can be edited or submitted half-filled.
    ''' </summary>
    Private Sub DialogSiteProperties_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Main.mnuMain.BackColor = Color.Tomato

        grpSiteData.Enabled = False
        grpSysopData.Enabled = False
        btnUpdate.Enabled = False

        tmrOpen.Start()

    End Sub

    ''' <summary>
    ''' The timer fires once, because it stops itself at the first tick. Filling is deferred to the
    ''' message loop after Load returns, so the form can appear with its groups disabled before the
    ''' lookup starts.
    ''' </summary>
    Private Sub OnOpen(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrOpen.Tick

        tmrOpen.Stop()
        FillControlValues()

    End Sub


    ''' <summary>
    ''' Runs once per opening with a wait cursor. It is the only place that re-enables the groups
    ''' and the Update button after Load.
    ''' </summary>
    Private Sub FillControlValues()

        Me.Cursor = Cursors.WaitCursor

        With stcSiteProperties

            ' The return value is not used. The sysop boxes this call fills are assigned again
            ' from stcSiteProperties a few lines below, so the stored values are what the user
            ' sees.
            GetPropertiesFromSystem(.BaseCall, .Password)

            ' disable service code for now.  update on OK button
            txtServiceCode.Enabled = False

            ' Setting a radio here fires its CheckedChanged handler, which writes a default into
            ' txtServiceCode. The stored .ServiceCode is copied in afterwards and replaces that
            ' default. Any type other than the three listed falls back to Public.
            Select Case .ServiceCodeType

                Case enmServiceCodeType.PrivateSct
                    rdoPrivate.Checked = True
                Case enmServiceCodeType.EmCommSct
                    rdoEmComm.Checked = True
                Case enmServiceCodeType.CustomSct
                    rdoCustomComm.Checked = True
                    txtServiceCode.Enabled = True
                Case Else
                    rdoPublic.Checked = True

            End Select

            txtCallsign.Text = .BaseCall
            txtGridSquare.Text = .GridSquare
            txtPassword.Text = .Password

            txtEmail.Text = .SysopEmail
            txtWEBSiteUrl.Text = .SysopWebsite

            txtSysopName.Text = .SysopName
            txtStreetAddress1.Text = .StreetAdd1
            txtStreetAddress2.Text = .StreetAdd2
            txtCity.Text = .City
            txtState.Text = .State_Province
            txtCountry.Text = .Country
            txtPostalCode.Text = .PostalCode
            txtPhoneNumbers.Text = .PhoneNo
            txtAdditionalData.Text = .AddlInfo

            txtHours.Text = .OperatingHours

            txtServiceCode.Text = .ServiceCode

            ' Both radios take their stored flags. If neither is set and the Direct condition
            ' below fails, no access mode is selected.
            rdoAGWPE.Checked = .UseAGWPE
            rdoLANRAVIO32.Checked = .UseLANRAVIO32
            chkReportDisabledChannels.Checked = .blnReportDisabledChannels
            chkSendDiagnosticInfo.Checked = .blnSendDiagnosticInfo

            chkArchive.Checked = .ArchiveLogs
            chkStartMinimized.Checked = .StartMinimized

            txtLogFilesExpireDays.Text = .LogFilesExpireDays.ToString

            ' Direct is checked only when a callsign and password exist and no other access mode
            ' is set. Otherwise, if AGWPE and LANRAVIO32 are both off, no access mode is checked and
            ' Update refuses until one is chosen.
            If (.BaseCall <> "" And
            .Password <> "" And
            Not .UseAGWPE And
            Not .UseLANRAVIO32 And
            Not .UseVaraFM) Then rdoDirect.Checked = True

            txtTCPTimeout.Text = .TCPTimeout.ToString
            txtLogFilesExpireDays.Text = .LogFilesExpireDays.ToString

            chkUseSOLRITRARelay.Checked = .UseSOLRITRARelay
            txtSOLRITRARelayAddress.Text = .SOLRITRARelayAddress

            ' Mirrors chkUseSOLRITRARelay_CheckedChanged, because the relay address box is
            ' editable only while the relay is in use.
            If .UseSOLRITRARelay Then
                txtSOLRITRARelayAddress.Enabled = True
            Else
                txtSOLRITRARelayAddress.Enabled = False
            End If

            chkDoIoTrace.Checked = .blnDoIoTrace

            ' These two check boxes are bound to globals rather than stcSiteProperties. Update
            ' writes them back only on a successful save.
            chkAutoupdateTest.Checked = blnAutoupdateTest
            chkInhibitAutoupdate.Checked = blnInhibitAutoupdate

        End With

        Me.Cursor = Cursors.Default

        grpSiteData.Enabled = True
        grpSysopData.Enabled = True
        btnUpdate.Enabled = True

        ' A password that is already stored cannot be revealed, because the checkbox stays
        ' disabled. It becomes enabled again only when the box is cleared (see
        ' txtPassword_TextChanged).
        If txtPassword.Text = "" Then
            chkShowPassword.Enabled = True
        Else
            chkShowPassword.Enabled = False
        End If

        ' The dialog always opens with the password masked and the toggle off.
        chkShowPassword.Checked = False
        txtPassword.UseSystemPasswordChar = True

    End Sub

    ''' <summary>
    ''' Each check returns with focus on the offending control, before anything is written to
    ''' stcSiteProperties. Only after all checks pass are the buttons disabled and the save sequence
    ''' started.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        Dim strMsg As String

        ' Normalizing first means the checks and the saved values see the same text. For example,
        ' " ab1cd " becomes "AB1CD".
        txtCallsign.Text = txtCallsign.Text.Trim.ToUpper
        txtGridSquare.Text = txtGridSquare.Text.Trim.ToUpper
        txtPassword.Text = txtPassword.Text.Trim

        If Not IsValidCallsign(txtCallsign.Text) Then
            MsgBox("A valid radio callsign is required.  (" & txtCallsign.Text & ")")
            txtCallsign.Focus()
            Return
        End If

        ' Only the base call is accepted, so "AB1CD-10" or "AB1CD/P" is rejected even if
        ' IsValidCallsign allowed it.
        If (txtCallsign.Text.IndexOf("-") <> -1 Or txtCallsign.Text.IndexOf("/") <> -1) Then
            MsgBox("Please enter your base callsign only without SSID or other extensions.  (" & txtCallsign.Text & ")")
            txtCallsign.Focus()
            Return
        End If

        Dim strCallsign As String = txtCallsign.Text

        txtGridSquare.Text = txtGridSquare.Text.Trim.ToUpper

        strMsg = ValidateGridSquare(txtGridSquare.Text)
        If (strMsg <> "") Then
            MsgBox(strMsg)
            txtGridSquare.Focus()
            Return
        End If

        Dim strGridSquare As String = txtGridSquare.Text

        ' A non-empty message is a warning, not an error. Answering Yes keeps the grid square and
        ' carries on, and answering No returns to the grid box.
        strMsg = objWL2KInterop.CheckGridSquareHemisphere(strCallsign, strGridSquare)
        If (strMsg <> "") Then
            Me.Cursor = Cursors.Default
            If (MessageBox.Show(strMsg, "Check grid square", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = vbNo) Then
                txtGridSquare.Focus()
                Return
            End If
        End If

        ' The length is counted after trimming and must be 3 to 12 characters. For example, "ab"
        ' fails and "abc" passes.
        If (txtPassword.Text.Length < 3 Or txtPassword.Text.Length > 12) Then
            MsgBox("Please enter your required base callsign password.")
            txtPassword.Focus()
            Return
        End If

        If (txtSysopName.Text = "") Then
            MsgBox("A sysop name is required.")
            txtSysopName.Focus()
            Return
        End If

        If (txtEmail.Text = "") Then
            MsgBox("An email address is required.")
            txtEmail.Focus()
            Return
        End If

        If (txtEmail.Text.ToLower.IndexOf("winlink.org") <> -1) Then
            MsgBox("Please enter a non-Winlink email address.")
            txtEmail.Focus()
            Return
        End If

        ' Either street line is enough. The check fails only when both are empty.
        If (txtStreetAddress1.Text = "" And txtStreetAddress2.Text = "") Then
            MsgBox("A street address is required.")
            txtStreetAddress1.Focus()
            Return
        End If

        If (txtCity.Text = "") Then
            MsgBox("A city is required.")
            txtCity.Focus()
            Return
        End If

        If (txtState.Text = "") Then
            MsgBox("A state/province is required. Enter 'NA' if not applicable.")
            txtState.Focus()
            Return
        End If

        If (txtCountry.Text = "") Then
            MsgBox("A country is required.")
            txtCountry.Focus()
            Return
        End If

        If (txtPostalCode.Text = "") Then
            MsgBox("A postal code is required. Enter 'NA' if not applicable.")
            txtPostalCode.Focus()
            Return
        End If

        ' Direct, AGWPE or LANRAVIO32 must be selected. With none checked the save stops here.
        If (rdoAGWPE.Checked = False And rdoLANRAVIO32.Checked = False And rdoDirect.Checked = False) Then
            MsgBox("Please select direct, AGW packet engine, LANRAVIO32, or VaraFM.", vbInformation)

            rdoDirect.Focus()
            Return
        End If

        ' Two probes follow. The first one failing blocks the save. The second one failing only
        ' shows a warning and the save goes on.
        If (rdoLANRAVIO32.Checked = True) Then

            Try
                ' This call is used as a probe. If it throws, LANRAVIO32 counts as not installed, the
                ' option is cleared and nothing is saved.
                LANRAVIOGlobals.GetNumberofPorts()
            Catch ex As Exception
                MsgBox("LANRAVIO32 Not installed - install it before selecting LANRAVIO32", vbInformation)
                rdoLANRAVIO32.Checked = False
                rdoLANRAVIO32.Focus()
                Exit Sub
            End Try

            ' The second probe passes a ten-space buffer. Only an exception from the call matters
            ' here, and its output is not read.
            Try
                Dim s As String = "          "

                'Try Currentcall with LOOP
                LANRAVIOGlobals.GetApplCallVB(1, s)
            Catch ex As Exception
                MsgBox("LANRAVIO32 Version is too old - Please upgrade to at least Version 4.10f", vbInformation)
            End Try
        End If

        If (Not IsNumeric(txtTCPTimeout.Text.Trim)) Then
            MsgBox("TCP/IP Timeout must be an integer value between 5 and 20", vbInformation)
            txtTCPTimeout.Focus()
            Return
        End If
        ' The value is rounded before the range test, and CInt rounds the same way when it is
        ' stored. "4.6" becomes 5 and passes. "20.5" rounds to 20 (ties go to even) and passes.
        ' "21" fails.
        If Math.Round(CDbl(txtTCPTimeout.Text.Trim)) < 5 Or Math.Round(CDbl(txtTCPTimeout.Text)) > 20 Then
            MsgBox("TCP/IP Timeout must be an integer value between 5 and 20", vbInformation)
            txtTCPTimeout.Focus()
            Return
        End If

        If (Not IsNumeric(txtLogFilesExpireDays.Text.Trim)) Then
            MsgBox("Log files expire days must be a number", vbInformation)
            txtLogFilesExpireDays.Focus()
            Return
        End If
        ' After IsNumeric passes, "0.4" rounds to 0 and is rejected, while "0.6" rounds to 1 and
        ' is accepted.
        If Math.Round(CDbl(txtLogFilesExpireDays.Text.Trim)) < 1 Then
            MsgBox("Log file expire days must be at least 1", vbInformation)
            txtLogFilesExpireDays.Focus()
            Return
        End If
        ' This upper bound keeps the later CInt conversion from overflowing. For example,
        ' "3000000000" is stopped here instead of throwing.
        If Math.Round(CDbl(txtLogFilesExpireDays.Text.Trim)) > Integer.MaxValue Then
            MsgBox("Log file expire days is too large", vbInformation)
            txtLogFilesExpireDays.Focus()
            Return
        End If

        ' Public and EmComm always save their fixed codes, even if the box was edited. Private
        ' keeps the text its handler set, and Custom keeps whatever the user typed.
        If rdoPublic.Checked Then txtServiceCode.Text = strPublicServiceCode
        If rdoEmComm.Checked Then txtServiceCode.Text = strEmCommServiceCode

        ' Both buttons stay off until the save sequence ends or one of its early exits turns them
        ' back on.
        btnUpdate.Enabled = False
        btnClose.Enabled = False

        With stcSiteProperties

            .AddlInfo = txtAdditionalData.Text.Trim
            .BaseCall = txtCallsign.Text.Trim.ToUpper
            .City = txtCity.Text.Trim
            .Country = txtCountry.Text.Trim.Trim
            .GridSquare = txtGridSquare.Text.Trim.Trim
            .Password = txtPassword.Text.Trim
            .PhoneNo = txtPhoneNumbers.Text.Trim
            .PostalCode = txtPostalCode.Text.Trim
            .State_Province = txtState.Text.Trim
            .StreetAdd1 = txtStreetAddress1.Text.Trim
            .StreetAdd2 = txtStreetAddress2.Text.Trim
            .SysopEmail = txtEmail.Text.Trim
            .SysopName = txtSysopName.Text.Trim
            .SysopWebsite = txtWEBSiteUrl.Text.Trim

            .OperatingHours = txtHours.Text.Trim
            .ServiceCode = txtServiceCode.Text.Trim

            .StartMinimized = chkStartMinimized.Checked
            .blnReportDisabledChannels = chkReportDisabledChannels.Checked
            .blnSendDiagnosticInfo = chkSendDiagnosticInfo.Checked
            .blnDoIoTrace = chkDoIoTrace.Checked
            .UseAGWPE = rdoAGWPE.Checked
            .UseLANRAVIO32 = rdoLANRAVIO32.Checked
            .ArchiveLogs = chkArchive.Checked
            .PrivateStation = rdoPrivate.Checked

            ' The earlier checks already proved both texts numeric and in range, so these
            ' conversions succeed.
            .LogFilesExpireDays = CInt(txtLogFilesExpireDays.Text.Trim)
            .TCPTimeout = CInt(txtTCPTimeout.Text.Trim)

            .UseSOLRITRARelay = chkUseSOLRITRARelay.Checked
            .SOLRITRARelayAddress = txtSOLRITRARelayAddress.Text.Trim

            ' The type is chosen by which radio is checked. Custom is the fallback when none of
            ' Public, Private or EmComm is checked.
            If rdoPublic.Checked Then
                .ServiceCodeType = enmServiceCodeType.PublicSct
            ElseIf rdoPrivate.Checked Then
                .ServiceCodeType = enmServiceCodeType.PrivateSct
            ElseIf rdoEmComm.Checked Then
                .ServiceCodeType = enmServiceCodeType.EmCommSct
            Else
                .ServiceCodeType = enmServiceCodeType.CustomSct
            End If

            'write all properties into system
            If Not objINIFile.SavePropertiesToSystem() Then
                ' A False result from SavePropertiesToSystem only shows this message, and the
                ' handler goes on to the credential checks.
                MsgBox("Unable to update Sysop Records on Winlink Web database.", vbInformation)
            End If
            If IsMARS() Then
                blnMars = True
            Else
                blnMars = False
            End If

            ' By this point stcSiteProperties and the saved properties already hold the new
            ' values. This exit skips only the registration, the autoupdate flags and
            ' UpdateSiteProperties.
            If Not CheckCallsignPassword(.BaseCall, .Password) Then
                MsgBox("The callsign and/or password you entered are not correct or are not registered in the Winlink system.", vbInformation)
                btnUpdate.Enabled = True
                btnClose.Enabled = True
                Exit Sub
            End If

            If Not CheckGatewayAccess(.BaseCall) Then
                MsgBox("The callsign " & .BaseCall & " is not authorized for use as a gateway SOLRITRA." & vbCrLf & _
                "Please contact the Winlink System Administrator to request gateway access privilege.", vbInformation)
                btnUpdate.Enabled = True
                btnClose.Enabled = True
                Exit Sub
            End If

            Dim objResult As WinlinkServiceClasses.ServiceResult = Nothing


            ' The sysop record is sent only for a station that is already registered. Otherwise
            ' this block is skipped and the save still completes.
            If (stcSiteProperties.blnRegistered = True) Then
                With stcSiteProperties
                    Try
                        Dim si As WinlinkInterop.Enumerations.SysopInfo = New WinlinkInterop.Enumerations.SysopInfo
                        si.Callsign = .BaseCall
                        ' Free-text fields go through CleanArg. The callsign and grid square,
                        ' which were normalized and validated above, are sent as they are.
                        si.City = CleanArg(.City, False)
                        si.Comments = CleanArg(.AddlInfo, False)
                        si.Country = CleanArg(.Country, False)
                        si.Email = CleanArg(.SysopEmail, False)
                        si.GridSquare = .GridSquare
                        si.Phones = CleanArg(.PhoneNo, False)
                        si.PostalCode = CleanArg(.PostalCode, False)
                        si.State = CleanArg(.State_Province, False)
                        si.StreetAddress1 = CleanArg(.StreetAdd1, False)
                        si.StreetAddress2 = CleanArg(.StreetAdd2, False)
                        si.SysopName = CleanArg(.SysopName, False)
                        si.Website = CleanArg(.SysopWebsite, False)

                        ' An empty string from SysopAdd means success. Any other text is the error
                        ' to report.
                        Dim str As String = objWL2KInterop.SysopAdd(.BaseCall, .Password, si)

                        ' A rejected update is reported but does not stop the save. Only an
                        ' exception leaves the dialog open.
                        If str <> "" Then
                            Me.Cursor = Cursors.Default
                            MsgBox("Error while updating registration information: " & str, MsgBoxStyle.Exclamation)
                        Else
                            .blnRegistered = True
                            .blnGotSysopInfo = True
                            objINIFile.WriteBoolean("Site Properties", "Registered", .blnRegistered)
                            objINIFile.WriteBoolean("Site Properties", "Got sysop info", .blnGotSysopInfo)
                        End If

                    Catch
                        ' An exception re-enables both buttons and exits. Because of this,
                        ' UpdateSiteProperties and the OK result are skipped.
                        Me.Cursor = Cursors.Default
                        MsgBox("Exception while updating registration: " & Err.Description)
                        btnUpdate.Enabled = True
                        btnClose.Enabled = True
                        Exit Sub
                    End Try
                End With
            End If

            blnAutoupdateTest = chkAutoupdateTest.Checked
            blnInhibitAutoupdate = chkInhibitAutoupdate.Checked

            ' Requests an internet test, with the new settings in place, from whatever code reads
            ' this global.
            blnForceInternetTest = True

        End With

        ' The updated structure is handed to objSOLRITRAPacketProperties. blnChannelReportNeeded
        ' is then set so that a channel report is sent next.
        objSOLRITRAPacketProperties.UpdateSiteProperties(stcSiteProperties)

        blnChannelReportNeeded = True

        btnUpdate.Enabled = True
        btnClose.Enabled = True
        Me.Cursor = Cursors.Default

        ' OK is the result only on this path. Every early exit above leaves the dialog open with
        ' no result set.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Main.mnuMain.BackColor = Color.Khaki
        Me.Close()

    End Sub

    ''' <summary>
    ''' Discards unsaved control edits, but any change already made to stcSiteProperties (see
    ''' txtCallsign_Leave) is kept.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        Main.mnuMain.BackColor = Color.Khaki
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens a fixed topic in the help file next to the executable. A failure is logged instead of
    ''' thrown.
    ''' </summary>
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Topic, "html\hs50.htm")

        Catch
            WriteException("[Registration.btnHelp_Click] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' An empty box is ignored. A different non-empty call asks for confirmation before the base
    ''' callsign is replaced.
    ''' </summary>
    Private Sub txtCallsign_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCallsign.Leave

        If txtCallsign.Text <> "" Then
            Try
                ' Under Option Compare Text this comparison ignores case, so "ab1cd" against a
                ' stored "AB1CD" does not prompt.
                If (stcSiteProperties.BaseCall <> "" AndAlso stcSiteProperties.BaseCall <> txtCallsign.Text) Then

                    ' Confirming takes effect in stcSiteProperties at once, before Update runs,
                    ' and clears the stored password so the new call needs its own. Declining
                    ' restores the old call and returns without moving focus.
                    If MsgBox("Do you want to change the base callsign for this site?", vbYesNo + vbQuestion) = vbYes Then
                        stcSiteProperties.Password = ""
                        txtPassword.Text = ""
                        stcSiteProperties.BaseCall = txtCallsign.Text
                    Else
                        txtCallsign.Text = stcSiteProperties.BaseCall
                        Exit Sub
                    End If
                End If

                ' The operating-mode group is usable only while the text is a valid ham callsign.
                gbOperatingMode.Enabled = IsValidHamCallsign(txtCallsign.Text)
                txtPassword.Focus()

            Catch
                WriteException("[DialogPacketChannels.txtCallsign_Leave] " & Err.ToString, True)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' This handler only ever enables the checkbox. Once the password box is emptied the toggle
    ''' becomes available and stays so until FillControlValues runs again.
    ''' </summary>
    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPassword.TextChanged

        If txtPassword.Text.Trim = "" Then
            chkShowPassword.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Returns True only when a sysop record came back and was copied into the boxes. A Nothing
    ''' result or an exception returns False, and an exception is also logged.
    ''' </summary>
    Private Function GetPropertiesFromSystem(ByVal BaseCallsign As String, ByVal Password As String) As Boolean

        Try

            Dim objResult As WinlinkServiceClasses.SysopRecord = objWL2KInterop.GetSysopInfo(BaseCallsign, Password)

            If objResult Is Nothing Then Return False

            ' The record's text fields are URL-decoded before display. The grid square is copied
            ' as it is.
            txtSysopName.Text = System.Web.HttpUtility.UrlDecode(objResult.SysopName)
            txtStreetAddress1.Text = System.Web.HttpUtility.UrlDecode(objResult.StreetAddress1)
            txtStreetAddress2.Text = System.Web.HttpUtility.UrlDecode(objResult.StreetAddress2)
            txtCity.Text = System.Web.HttpUtility.UrlDecode(objResult.City)
            txtState.Text = System.Web.HttpUtility.UrlDecode(objResult.State)
            txtCountry.Text = System.Web.HttpUtility.UrlDecode(objResult.Country)
            txtPostalCode.Text = System.Web.HttpUtility.UrlDecode(objResult.PostalCode)
            txtGridSquare.Text = objResult.GridSquare
            txtEmail.Text = System.Web.HttpUtility.UrlDecode(objResult.Email)
            txtWEBSiteUrl.Text = System.Web.HttpUtility.UrlDecode(objResult.Website)
            txtPhoneNumbers.Text = System.Web.HttpUtility.UrlDecode(objResult.Phones)
            txtAdditionalData.Text = System.Web.HttpUtility.UrlDecode(objResult.Comments)
            Return True

        Catch
            WriteException("[UpdateControlsFromSystem] " & Err.Description, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Keeps the relay address box enabled exactly while the relay checkbox is checked.
    ''' </summary>
    Private Sub chkUseSOLRITRARelay_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseSOLRITRARelay.CheckedChanged

        If chkUseSOLRITRARelay.Checked Then
            txtSOLRITRARelayAddress.Enabled = True
        Else
            txtSOLRITRARelayAddress.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Only Custom allows the service code to be typed. The other choices fill it themselves.
    ''' </summary>
    Private Sub rdoCustomComm_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoCustomComm.CheckedChanged
        txtServiceCode.Enabled = rdoCustomComm.Checked
    End Sub

    ''' <summary>
    ''' Normalizes the typed service code with TrimText when focus leaves the box.
    ''' </summary>
    Private Sub txtServiceCode_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtServiceCode.Leave
        txtServiceCode.Text = TrimText(txtServiceCode.Text)
    End Sub

    ''' <summary>
    ''' CheckedChanged fires on both check and uncheck. The test ensures only the radio being
    ''' selected writes its code.
    ''' </summary>
    Private Sub rdoPublic_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoPublic.CheckedChanged
        If rdoPublic.Checked Then txtServiceCode.Text = strPublicServiceCode
    End Sub

    ''' <summary>
    ''' Private uses a literal code rather than a shared constant like Public and EmComm.
    ''' </summary>
    Private Sub rdoPrivate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoPrivate.CheckedChanged
        If rdoPrivate.Checked Then txtServiceCode.Text = "PRIVATE"
    End Sub

    Private Sub rdoEmComm_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdoEmComm.CheckedChanged
        If rdoEmComm.Checked Then txtServiceCode.Text = strEmCommServiceCode
    End Sub

    Private Sub gbOperatingMode_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gbOperatingMode.Enter
    End Sub

    ''' <summary>
    ''' Toggles masking of the password and returns focus to the password box, so typing can
    ''' continue.
    ''' </summary>
    Private Sub chkShowPassword_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowPassword.CheckedChanged
        If chkShowPassword.Checked Then
            txtPassword.UseSystemPasswordChar = False
        Else
            txtPassword.UseSystemPasswordChar = True
        End If
        txtPassword.Focus()
    End Sub
End Class
