Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Web
Imports WinlinkServiceClasses

''' <summary>
''' Lets the operator edit the station's site properties, held in the shared stcSiteProperties
''' structure, and confirms them with the central service before saving. Load greys out the form and
''' the menu bar, and starts tmrOpen; its first tick fills the controls from the stored properties
''' and the service's sysop record. btnUpdate_Click checks the entries in a fixed order and copies
''' them into stcSiteProperties. It then confirms the callsign, password and gateway access with the
''' service, and refreshes the registration if one exists. Only after all that does it persist the
''' settings through objSOLRITRAPacketProperties. The menu bar is tinted while the dialog is open and
''' restored by both Update and Cancel.
''' </summary>
Public Class DialogSiteProperties

    Private strTestPassword As String = "" '   Used only to validate call/password against 
    '   database before entering current owner

    Private blnWEBSiteNotAvailable As Boolean
    '   status for messagebox

    Private Sub DialogSiteProperties_Load(sender As Object, e As EventArgs) Handles Me.Load
        '   We don't want the main window to be active
        Main.mnuMain.BackColor = Color.Tomato
        ' The groups and the Update button stay disabled until FillControlValues has loaded every
        ' field, so nothing half-filled can be edited or saved.
        grpSiteData.Enabled = False
        grpSysopData.Enabled = False
        btnUpdate.Enabled = False
        ' The fill runs on the timer's tick rather than here, so Load can return and the form can
        ' appear before the sysop lookup starts.
        tmrOpen.Start()
    End Sub

    Private Sub OnOpen(sender As Object, e As EventArgs) Handles tmrOpen.Tick

        ' Stopping first makes the fill run once; any error from Stop is ignored so the fill still
        ' happens.
        Try : tmrOpen.Stop()
        Catch : End Try

        FillControlValues()
    End Sub

    Private Sub FillControlValues()

        Me.Cursor = Cursors.WaitCursor

        With stcSiteProperties
            ' Asks the service for the sysop record with the stored call and password; the
            ' assignments below write the same boxes from the local values, so those take
            ' precedence.
            GetPropertiesFromSystem(.BaseCall, .Password)

            ' The service code box is editable only for a custom code; Case Else maps Public and
            ' any other stored value to the Public button.
            txtServiceCode.Enabled = False
            Select Case .ServiceCodeType
                Case enmServiceCodeType.PrivateSct : rdoPrivate.Checked = True
                Case enmServiceCodeType.EmCommSct : rdoEmComm.Checked = True
                Case enmServiceCodeType.CustomSct : rdoCustomComm.Checked = True : txtServiceCode.Enabled = True
                Case Else : rdoPublic.Checked = True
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
            rdoAGWPE.Checked = .UseAGWPE
            rdoLANRAVIO32.Checked = .UseLANRAVIO32
            chkReportDisabledChannels.Checked = .blnReportDisabledChannels
            chkArchive.Checked = .ArchiveLogs
            txtLogFilesExpireDays.Text = .LogFilesExpireDays.ToString
            ' Direct is selected only when a callsign and password exist and no other access
            ' method is stored; otherwise none of the three access buttons may be checked, and
            ' Update will then insist on a choice.
            If .BaseCall <> "" And _
                    .Password <> "" And _
                    Not .UseAGWPE And Not .UseLANRAVIO32 And Not .UseVaraFM _
                Then
                rdoDirect.Checked = True
            End If
            txtTCPTimeout.Text = .TCPTimeout.ToString
            txtLogFilesExpireDays.Text = .LogFilesExpireDays.ToString
            chkUseSOLRITRARelay.Checked = .UseSOLRITRARelay
            txtSOLRITRARelayAddress.Text = .SOLRITRARelayAddress
            ' The relay address box is enabled only while the relay checkbox is ticked, matching
            ' chkUseSOLRITRARelay_CheckedChanged.
            If .UseSOLRITRARelay Then
                txtSOLRITRARelayAddress.Enabled = True
            Else
                txtSOLRITRARelayAddress.Enabled = False
            End If
            chkDoIoTrace.Checked = .blnDoIoTrace
            chkStartMinimized.Checked = .StartMinimized

            ' These two autoupdate settings are globals outside stcSiteProperties.
            chkAutoupdateTest.Checked = blnAutoupdateTest
            chkInhibitAutoupdate.Checked = blnInhibitAutoupdate
        End With

        Me.Cursor = Cursors.Default
        grpSiteData.Enabled = True
        grpSysopData.Enabled = True
        btnUpdate.Enabled = True

        ' Show-password can only be used when no password is stored, so a saved password cannot be
        ' revealed; masking is always switched back on below.
        If txtPassword.Text = "" Then
            chkShowPassword.Enabled = True      ' Allow it to be unchecked 
        Else
            chkShowPassword.Enabled = False     ' Otherwise not
        End If

        chkShowPassword.Checked = False
        txtPassword.UseSystemPasswordChar = True

        ' Called directly because CheckedChanged does not fire when the relay checkbox keeps its
        ' value, such as staying unchecked.
        UpdateSSID()

    End Sub

    ''' <summary>
    ''' Each check shows a message, focuses the offending field and exits, so the first failure
    ''' stops the save. Local checks run first; stcSiteProperties is written next; the service
    ''' checks and the registration update follow, and the settings are saved last.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        '   Perform field validations

        '   Make sure Callsign has no SSID suffix
        '       Trim blanks and make upper case before we look
        txtCallsign.Text = txtCallsign.Text.Trim.ToUpper
        txtGridSquare.Text = txtGridSquare.Text.Trim.ToUpper
        txtPassword.Text = txtPassword.Text.Trim

        '   **** Callsign Validation will be handled in the class. More robust to handle numerics etc.

        If Not IsValidCallsign(txtCallsign.Text) Then
            ' The callsign has already been trimmed and upper-cased before this test.
            MsgBox("A valid radio callsign is required.  (" & txtCallsign.Text & ")")
            txtCallsign.Focus()
            Exit Sub
        End If


        '   Check for prohibitive delineator or characters
        If txtCallsign.Text.IndexOf("-") = -1 = False _
                    Or txtCallsign.Text.IndexOf("/") = -1 = False Then

            ' The condition parses as (IndexOf = -1) = False, which is true when the character is
            ' present; for example "W1AW-10" has "-" at index 4 and is rejected here.
            MsgBox("Please enter your base callsign only " &
                                    "without SSID or other extensions.  " &
                                    "(" & txtCallsign.Text & ")")
            txtCallsign.Focus()
            Exit Sub
        End If

        Dim strBaseCall As String = txtCallsign.Text

        '   Ensure grid square is valid (If this fails it returns an error message     
        txtGridSquare.Text = txtGridSquare.Text.Trim.ToUpper()
        ' ValidateGridSquare returns an empty string when the square is acceptable and an error
        ' message otherwise.
        Dim strGridSquare As String = ValidateGridSquare(txtGridSquare.Text)
        If strGridSquare <> "" Then
            MsgBox(strGridSquare)
            txtGridSquare.Focus()
            Exit Sub
        End If

        Dim strClientGridSquare As String = txtGridSquare.Text

        '   Check hemisphere against callsign
        Dim hemCheckResult As String = objWL2KInterop.CheckGridSquareHemisphere(strBaseCall, strClientGridSquare)
        ' A non-empty hemisphere result is a warning rather than a hard error: Yes keeps the
        ' square, No returns to the grid field.
        If hemCheckResult <> "" Then
            Me.Cursor = Cursors.Default
            If MessageBox.Show(hemCheckResult, "Check grid square",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                txtGridSquare.Focus()
                Exit Sub
            End If
        End If

        '   Ensure password is likely to comply w/ required minimum length 
        If txtPassword.Text.Length < 3 _
            Or txtPassword.Text.Length > 12 Then

            ' The trimmed password must be 3 to 12 characters; "ab" (2) or a 13-character entry
            ' both stop here.
            MsgBox("Please enter your required base callsign password.")
            txtPassword.Focus()
            Exit Sub
        End If

        '   If using SOLRITRA Relay, SSIDs for Post Office and Radio Only may not be the same
        If chkUseSOLRITRARelay.Checked AndAlso cmbPostOfficeSSID.Text <> "(none)" AndAlso
            cmbPostOfficeSSID.Text = cmbRadioOnlySSID.Text Then
            ' Two "(none)" choices are allowed, but the same real SSID twice is not, e.g. "-5" for
            ' both; the check applies only while the relay is in use.
            MessageBox.Show("The Post Office SSID may not be the same as the Radio-Only SSID",
                            "Invalid SSIDs", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            cmbPostOfficeSSID.Focus()
            btnUpdate.Enabled = True
            btnClose.Enabled = True
            Exit Sub
        End If

        ' Only the sysop name, email, city, state, country and postal code are required; the
        ' website, phones and additional information are optional.
        If txtSysopName.Text = "" Then
            MsgBox("A sysop name is required.")
            txtSysopName.Focus()
            Exit Sub
        End If

        If txtEmail.Text = "" Then
            MsgBox("An email address is required.")
            txtEmail.Focus()
            Exit Sub
        Else
            ' The match is a case-insensitive substring test, so any address containing that
            ' domain text is refused.
            If txtEmail.Text.ToLower.IndexOf("winlink.org") <> -1 Then
                MsgBox("Please enter a non-Winlink email address.")
                txtEmail.Focus()
                Exit Sub
            End If
        End If

        '   At least one of these address fields must be filled.
        '       i.e. NOT both street address 1 and street address 2 are blank
        If txtStreetAddress1.Text = "" And txtStreetAddress2.Text = "" Then
            ' Either street line satisfies the rule; both blank fails.
            MsgBox("A street address is required.")
            txtStreetAddress1.Focus()
            Exit Sub
        End If

        If txtCity.Text = "" Then
            MsgBox("A city is required.")
            txtCity.Focus()
            Exit Sub
        End If

        If txtState.Text = "" Then
            MsgBox("A state/province is required. " &
                "Enter 'NA' if not applicable.")
            txtState.Focus()
            Exit Sub
        End If

        If txtCountry.Text = "" Then
            MsgBox("A country is required.")
            txtCountry.Focus()
            Exit Sub
        End If

        If txtPostalCode.Text = "" Then
            MsgBox("A postal code is required. " &
                "Enter 'NA' if not applicable.")
            txtPostalCode.Focus()
            Exit Sub
        End If

        '   Operating mode (direct, AGWPE, LANRAVIO32)
        If rdoAGWPE.Checked = False And
                rdoLANRAVIO32.Checked = False And
                rdoDirect.Checked = False Then
            ' VARA FM has no button of its own; the Direct button covers it.
            MsgBox("Please select direct, AGW packet engine, LANRAVIO32, or VaraFM.",
                MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            rdoDirect.Focus()
            Exit Sub
        End If

        '   If user is specifying LANRAVIO32, make sure it is installed and working
        '       We do this by attempting to get the callsign 
        '       attached to the specified port on LANRAVIO32

        If rdoLANRAVIO32.Checked = True Then

            Try
                ' If this call throws, LANRAVIO32 is treated as not installed and its button is
                ' cleared, so the operator must choose again.
                GetNumberofPorts()
            Catch ex As Exception
                MsgBox("LANRAVIO32 Not installed - install it before selecting LANRAVIO32",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
                rdoLANRAVIO32.Checked = False
                rdoLANRAVIO32.Focus()
                Exit Sub
            End Try

            Try
                ' A ten-space buffer is passed for port 1's application callsign; a failure here
                ' only warns and does not stop the save.
                Dim strPortCall As String = "          "
                GetApplCallVB(1, strPortCall)
            Catch ex As Exception
                MsgBox("LANRAVIO32 Version is too old - Please upgrade to at least Version 4.10f",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            End Try
        End If

        ' IsNumeric also accepts decimals such as "7.6", which CInt below and at save time rounds
        ' to 8.
        If Not IsNumeric(txtTCPTimeout.Text.Trim) Then
            MsgBox("TCP/IP Timeout must be an integer value between 5 and 20",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtTCPTimeout.Focus()
            Exit Sub
        End If

        ' Accepts 5 to 20 inclusive: "4" and "21" fail, "5" and "20" pass.
        If Math.Round(CDbl(txtTCPTimeout.Text.Trim)) < 5 Or Math.Round(CDbl(txtTCPTimeout.Text)) > 20 Then
            MsgBox("TCP/IP Timeout must be an integer value between 5 and 20",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtTCPTimeout.Focus()
            Exit Sub
        End If

        If Not IsNumeric(txtLogFilesExpireDays.Text.Trim) Then
            MsgBox("Log files expire days must be a number",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtLogFilesExpireDays.Focus()
            Exit Sub
        End If

        ' Zero or a negative number of days is refused, and so is one past the Integer range.
        If Math.Round(CDbl(txtLogFilesExpireDays.Text.Trim)) < 1 Then
            MsgBox("Log file expire days must be at least 1",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtLogFilesExpireDays.Focus()
            Exit Sub
        End If
        If Math.Round(CDbl(txtLogFilesExpireDays.Text.Trim)) > Integer.MaxValue Then
            MsgBox("Log file expire days is too large",
                    MsgBoxStyle.Information + MsgBoxStyle.OkOnly)
            txtLogFilesExpireDays.Focus()
            Exit Sub
        End If

        '   Verify service code

        If rdoPublic.Checked = True Then
            ' Public and EmComm always replace the box with their global codes; Private keeps the
            ' text set by its own handler and Custom keeps what was typed.
            txtServiceCode.Text = strPublicServiceCode
        End If
        If rdoEmComm.Checked = True Then
            txtServiceCode.Text = strEmCommServiceCode
        End If

        ' Both buttons are disabled while the save runs; every exit below, including success,
        ' enables them again.
        btnUpdate.Enabled = False
        btnClose.Enabled = False

        ' The entries are written into the shared stcSiteProperties before the service checks, so
        ' a rejection further down puts the earlier values back without reaching UpdateSiteProperties.
        Dim stcSavedSiteProperties = stcSiteProperties
        Dim blnSavedMars As Boolean = blnMars
        Dim blnSavedInhibitAutoupdate As Boolean = blnInhibitAutoupdate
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
            .blnDoIoTrace = chkDoIoTrace.Checked

            ' Set here and again just before saving.
            blnInhibitAutoupdate = chkInhibitAutoupdate.Checked

            .UseAGWPE = rdoAGWPE.Checked
            .UseLANRAVIO32 = rdoLANRAVIO32.Checked
            .ArchiveLogs = chkArchive.Checked
            .PrivateStation = rdoPrivate.Checked

            ' When the relay is off, UpdateSSID has put "(none)" in both combos, so that text is
            ' what gets stored.
            .SsidPostOffice = cmbPostOfficeSSID.Text.Trim
            .SsidRadioOnly = cmbRadioOnlySSID.Text.Trim

            '   Update system-level data if available.

            If Not objINIFile.SavePropertiesToSystem Then
                ' A failure here only informs the operator; the save continues.
                MsgBox("Unable to update Sysop Records on Winlink Web database.",
                           MsgBoxStyle.Information)
            End If

            '   Set the MARS station flag

            If IsMARS() Then
                ' The MARS flag is recomputed on every save, after the service code above has been
                ' set.
                blnMars = True
            Else
                blnMars = False
            End If

            ' The CInt conversions cannot fail here because both values passed the checks above.
            .LogFilesExpireDays = CInt(txtLogFilesExpireDays.Text.Trim)
            .TCPTimeout = CInt(txtTCPTimeout.Text.Trim)

            .UseSOLRITRARelay = chkUseSOLRITRARelay.Checked
            .SOLRITRARelayAddress = txtSOLRITRARelayAddress.Text.Trim

            ' Custom is the fallback when none of the other three buttons is checked.
            If rdoPublic.Checked = True Then
                .ServiceCodeType = enmServiceCodeType.PublicSct
            ElseIf rdoPrivate.Checked = True Then
                .ServiceCodeType = enmServiceCodeType.PrivateSct
            ElseIf rdoEmComm.Checked = True Then
                .ServiceCodeType = enmServiceCodeType.EmCommSct
            Else
                .ServiceCodeType = enmServiceCodeType.CustomSct
            End If
            '   Ensure that the callsign/password corresponds to 
            '       that entered on Winlink website

            If Not CheckCallsignPassword(.BaseCall, .Password) Then
                '   Password wasn't accepted
                MsgBox("The callsign and/or password you " &
                        "entered are not correct or are not " &
                        "registered in the Winlink system.",
                        MsgBoxStyle.Information)
                ' On rejection the dialog stays open with its buttons enabled so the operator can
                ' correct the entries.
                stcSiteProperties = stcSavedSiteProperties
                blnMars = blnSavedMars
                blnInhibitAutoupdate = blnSavedInhibitAutoupdate
                btnUpdate.Enabled = True
                btnClose.Enabled = True
                Return
            End If

            '   As of Aug-2012 only certain callsigns may be 
            '       registered a SOLRITRA Gateways

            If Not CheckGatewayAccess(.BaseCall) Then
                ' Same recovery as a rejected password: the message is shown and the dialog stays
                ' open.
                MsgBox("The callsign " & .BaseCall _
                        & " is not authorized for use as a " &
                        "gateway SOLRITRA." & vbCrLf & _
                        "Please contact the Winlink System Administrator " &
                        "to request gateway access privilege.", _
                        MsgBoxStyle.Information)
                stcSiteProperties = stcSavedSiteProperties
                blnMars = blnSavedMars
                blnInhibitAutoupdate = blnSavedInhibitAutoupdate
                btnUpdate.Enabled = True
                btnClose.Enabled = True
                Return
            End If

            ' Update registration information if already registered

            If stcSiteProperties.blnRegistered Then

                ' The registration is refreshed only for a station already marked registered; a
                ' new station skips this block.
                With stcSiteProperties

                    Try

                        Dim objSysopInfo As WinlinkInterop.Enumerations.SysopInfo =
                            New WinlinkInterop.Enumerations.SysopInfo

                        objSysopInfo.Callsign = .BaseCall
                        ' Every free-text field goes through CleanArg; the callsign and grid
                        ' square are sent as entered.
                        objSysopInfo.City = CleanArg(.City, False)
                        objSysopInfo.Comments = CleanArg(.AddlInfo, False)
                        objSysopInfo.Country = CleanArg(.Country, False)
                        objSysopInfo.Email = CleanArg(.SysopEmail, False)
                        objSysopInfo.GridSquare = .GridSquare
                        objSysopInfo.Phones = CleanArg(.PhoneNo, False)
                        objSysopInfo.PostalCode = CleanArg(.PostalCode, False)
                        objSysopInfo.State = CleanArg(.State_Province, False)
                        objSysopInfo.StreetAddress1 = CleanArg(.StreetAdd1, False)
                        objSysopInfo.StreetAddress2 = CleanArg(.StreetAdd2, False)
                        objSysopInfo.SysopName = CleanArg(.SysopName, False)
                        objSysopInfo.Website = CleanArg(.SysopWebsite, False)

                        ' SysopAdd returns an empty string on success, and only then are the
                        ' registration flags set in memory and written to the INI file.
                        Dim strResult As String = objWL2KInterop.SysopAdd(.BaseCall, .Password, objSysopInfo)

                        If strResult <> "" Then
                            Me.Cursor = Cursors.Default
                            MsgBox("Error while updating registration information: " & strResult, MsgBoxStyle.Exclamation)
                        Else
                            .blnRegistered = True
                            .blnGotSysopInfo = True
                            objINIFile.WriteBoolean("Site Properties", "Registered", True)
                            objINIFile.WriteBoolean("Site Properties", "Got sysop info", True)
                        End If
                    Catch
                        Me.Cursor = Cursors.Default
                        MsgBox("Exception while updating registration: " & Err.Description)
                    End Try

                End With

            End If

            '  All validations passed so Update config and exit 

            blnAutoupdateTest = chkAutoupdateTest.Checked
            blnInhibitAutoupdate = chkInhibitAutoupdate.Checked

            blnForceInternetTest = True

            ' If the properties cannot be saved, the buttons are enabled again and the dialog
            ' stays open.
            If Not objSOLRITRAPacketProperties.UpdateSiteProperties(stcSiteProperties) Then

                Me.Cursor = Cursors.Default
                btnUpdate.Enabled = True
                btnClose.Enabled = True

                MsgBox("SOLRITRA Packet could not save the site settings. " &
                       "No plaintext password was stored, and existing encrypted password data was left unchanged. " &
                       "See the exception log for details.", MsgBoxStyle.Exclamation, "Settings Not Saved")
                Exit Sub
            End If

            ' Main reads this flag to report the channel changes.
            blnChannelReportNeeded = True
            '   Tell Main form that we need to report 
            '       changes to channel data

            btnUpdate.Enabled = True
            btnClose.Enabled = True
            Me.Cursor = Cursors.Default
            ' The menu colour set in Load is restored on both the OK and Cancel paths.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Main.mnuMain.BackColor = Color.Khaki
            Me.Close()

            Exit Sub

        End With

    End Sub


    ''' <summary>
    ''' Nothing from the form is copied, but changes already made by txtCallsign_Leave to BaseCall
    ''' and Password in stcSiteProperties remain.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Main.mnuMain.BackColor = Color.Khaki
        Me.Close()
    End Sub


    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        Try

            ' Opens a fixed topic in the help file in the program's directory; a failure is only
            ' logged.
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Topic, "html\hs50.htm")

        Catch

            Logs.WriteException("[Registration.btnHelp_Click] " & Err.Description, True)

        End Try

    End Sub

    ''' <summary>
    ''' Runs on leaving the callsign box. When a stored call exists and the typed one differs (e.g.
    ''' stored "W1AW", typed "K1ABC"), the operator chooses: Yes clears the stored and typed
    ''' password and adopts the new call; No restores the old call.
    ''' </summary>
    Private Sub txtCallsign_Leave(sender As Object, e As EventArgs) Handles txtCallsign.Leave

        '   Validations occur on form update
        '       This is just to take care of odd reversal of 
        '           BaseCall / SysopName fields on form

        If txtCallsign.Text <> "" Then
            Try
                If stcSiteProperties.BaseCall <> "" And
                        stcSiteProperties.BaseCall <> txtCallsign.Text Then
                    '   Callsign has changed - ask user 
                    '       if they want to change owner
                    If MsgBox("Do you want to change the base callsign " &
                            "for this site?",
                            MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        stcSiteProperties.Password = ""
                        txtPassword.Text = ""
                        stcSiteProperties.BaseCall = txtCallsign.Text
                    Else
                        txtCallsign.Text = stcSiteProperties.BaseCall
                        ' Leaving here on No skips the operating-mode update below, so that group
                        ' keeps its previous enabled state.
                        Exit Sub
                    End If
                End If
                ' The service-code group is usable only for a callsign that IsValidHamCallsign
                ' accepts.
                gbOperatingMode.Enabled = IsValidHamCallsign(txtCallsign.Text)
                txtPassword.Focus()

            Catch
                '   Get an exception report just in case 
                '   Continue anyway 

                Logs.WriteException("[DialogPacketChannels.txtCallsign_Leave] " & Err.ToString, True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This only enables the checkbox when the password is blank, never disables it, so clearing
    ''' the box lets the operator reveal a newly typed password.
    ''' </summary>
    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        If txtPassword.Text.Trim = "" Then
            ' We want to allow the show password box to be unchecked in this situation
            chkShowPassword.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the service has no record or an exception occurs, leaving the boxes
    ''' unchanged; on success it decodes the URL-encoded fields into the boxes, with the grid square
    ''' copied as is.
    ''' </summary>
    Private Function GetPropertiesFromSystem(ByVal BaseCallsign As String, ByVal Password As String) As Boolean

        Try
            Dim SysopInfo As SysopRecord = objWL2KInterop.GetSysopInfo(BaseCallsign, Password)

            If SysopInfo Is Nothing Then
                ' Sysop info not available - probably not registered yet.
                Return False
            End If

            txtSysopName.Text = HttpUtility.UrlDecode(SysopInfo.SysopName)
            txtStreetAddress1.Text = HttpUtility.UrlDecode(SysopInfo.StreetAddress1)
            txtStreetAddress2.Text = HttpUtility.UrlDecode(SysopInfo.StreetAddress2)
            txtCity.Text = HttpUtility.UrlDecode(SysopInfo.City)
            txtState.Text = HttpUtility.UrlDecode(SysopInfo.State)
            txtCountry.Text = HttpUtility.UrlDecode(SysopInfo.Country)
            txtPostalCode.Text = HttpUtility.UrlDecode(SysopInfo.PostalCode)
            txtGridSquare.Text = SysopInfo.GridSquare
            txtEmail.Text = HttpUtility.UrlDecode(SysopInfo.Email)
            txtWEBSiteUrl.Text = HttpUtility.UrlDecode(SysopInfo.Website)
            txtPhoneNumbers.Text = HttpUtility.UrlDecode(SysopInfo.Phones)
            txtAdditionalData.Text = HttpUtility.UrlDecode(SysopInfo.Comments)

            Return True

        Catch
            Logs.WriteException("[UpdateControlsFromSystem] " & Err.Description, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Enables the address box to match the checkbox, then refreshes the SSID controls.
    ''' </summary>
    Private Sub chkUseSOLRITRARelay_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseSOLRITRARelay.CheckedChanged
        If chkUseSOLRITRARelay.Checked Then
            txtSOLRITRARelayAddress.Enabled = True
        Else
            txtSOLRITRARelayAddress.Enabled = False
        End If
        UpdateSSID()
    End Sub

    ''' <summary>
    ''' Turning the relay on reloads both combos from the stored SSIDs rather than from any earlier
    ''' choice; turning it off sets both to "(none)" and greys out the whole group.
    ''' </summary>
    Private Sub UpdateSSID()
        If chkUseSOLRITRARelay.Checked Then
            cmbPostOfficeSSID.Text = stcSiteProperties.SsidPostOffice
            cmbRadioOnlySSID.Text = stcSiteProperties.SsidRadioOnly
            cmbPostOfficeSSID.Enabled = True
            cmbRadioOnlySSID.Enabled = True
            lblPostOfficeSSID.Enabled = True
            lblRadioOnlySSID.Enabled = True
            lblSSIDexplanation.Enabled = True
            grpSSID.Enabled = True
        Else
            cmbPostOfficeSSID.Text = "(none)"
            cmbRadioOnlySSID.Text = "(none)"
            cmbPostOfficeSSID.Enabled = False
            cmbRadioOnlySSID.Enabled = False
            lblPostOfficeSSID.Enabled = False
            lblRadioOnlySSID.Enabled = False
            lblSSIDexplanation.Enabled = False
            grpSSID.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Only a custom code may be typed; the other modes fill the box from their own handlers.
    ''' </summary>
    Private Sub rdoCustomComm_CheckedChanged(sender As Object, e As EventArgs) Handles rdoCustomComm.CheckedChanged
        txtServiceCode.Enabled = rdoCustomComm.Checked
    End Sub

    Private Sub txtServiceCode_Leave(sender As Object, e As EventArgs) Handles txtServiceCode.Leave
        txtServiceCode.Text = TrimText(txtServiceCode.Text)
    End Sub

    Private Sub rdoPublic_CheckedChanged(sender As Object, e As EventArgs) Handles rdoPublic.CheckedChanged
        If rdoPublic.Checked = True Then
            txtServiceCode.Text = strPublicServiceCode
        End If
    End Sub

    Private Sub rdoPrivate_CheckedChanged(sender As Object, e As EventArgs) Handles rdoPrivate.CheckedChanged
        If rdoPrivate.Checked = True Then
            ' Private mode writes its own fixed code instead of a global one.
            txtServiceCode.Text = "PRIVATE"
        End If
    End Sub

    Private Sub rdoEmComm_CheckedChanged(sender As Object, e As EventArgs) Handles rdoEmComm.CheckedChanged
        If rdoEmComm.Checked = True Then
            txtServiceCode.Text = strEmCommServiceCode
        End If
    End Sub

    Private Sub gbOperatingMode_Enter(sender As Object, e As EventArgs) Handles gbOperatingMode.Enter
    End Sub

    ''' <summary>
    ''' Unchecking masks the password again; focus returns to the password box either way.
    ''' </summary>
    Private Sub chkShowPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowPassword.CheckedChanged
        If chkShowPassword.Checked Then
            txtPassword.UseSystemPasswordChar = False
        Else
            txtPassword.UseSystemPasswordChar = True
        End If
        txtPassword.Focus()
    End Sub

End Class
