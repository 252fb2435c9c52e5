' Collects the station operator's contact details, prefilling them from the INI "Site Properties"
' section, saving them back locally and submitting them through objWL2KInterop.SysopAdd. On load
' it reads the stored request date, or stores the current time if the date is absent, and counts
' the days since; Cancel is refused once that count reaches 30. Two timers start on load: one
' repeats a system beep and the other blinks the bell checkbox text. Checking the box silences
' both. Closing the form clears the shared objRequestSysopInfo reference.
Option Compare Text
Imports System.Media
Imports WinlinkInterop


Public Class RequestSysopInfo

    ''' <summary>
    ''' Mirrors chkTurnOffBell; when True, tmrBell stops beeping and tmrPoll holds the checkbox text
    ''' black.
    ''' </summary>
    Dim blnTurnOffBell As Boolean = False
    ''' <summary>
    ''' Blink phase for tmrPoll: True means the text is currently red.
    ''' </summary>
    Dim blnTurnOffBellRed As Boolean = False
    ''' <summary>
    ''' Whole days since the stored request date, set once on load and read only by btnCancel_Click.
    ''' </summary>
    Dim intDaysRequested As Integer
   
    Private Sub RequestSysopInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim dtmStartDate As DateTime

        dtmStartDate = DateTime.UtcNow
        Dim strDateRequested As Date

        ' A missing key defaults to the current time, so on a first run the parsed date lies
        ' within seconds of now.
        strDateRequested = CDate(objINIFile.GetString("Site Properties", "Sysop info request date", FormatDate(dtmStartDate)))

        ' A stored date within 70 seconds of now is treated as a fresh request and written back.
        ' An older date is kept, so the day count keeps growing across runs.
        If Math.Abs(strDateRequested.Subtract(dtmStartDate).TotalSeconds) < 70 Then
            objINIFile.WriteString("Site Properties", "Sysop info request date", FormatDate(dtmStartDate))
        End If


        ' CInt rounds to the nearest whole number, so 29.6 elapsed days gives 30, which already
        ' blocks Cancel.
        intDaysRequested = CInt(dtmStartDate.Subtract(strDateRequested).TotalDays)

        GetSysopDataLocal()


        txtSysopName.Focus()

        ' Beeps once immediately; tmrBell then repeats the beep on each tick.
        MakeSound()
        tmrBell.Enabled = True
        tmrPoll.Enabled = True

    End Sub
    ''' <summary>
    ''' Fills every text box from the INI file, using empty defaults for missing keys. The key names
    ''' must match the ones StoreSysopDataLocal writes.
    ''' </summary>
    Private Sub GetSysopDataLocal()

        txtEmail.Text = objINIFile.GetString("Site Properties", "Sysop Email", "")
        txtWEBSiteUrl.Text = objINIFile.GetString("Site Properties", "Sysop Web Site", "")
        txtSysopName.Text = objINIFile.GetString("Site Properties", "Sysop Name", "")
        txtStreetAddress1.Text = objINIFile.GetString("Site Properties", "Street Address 1", "")
        txtStreetAddress2.Text = objINIFile.GetString("Site Properties", "Street Address 2", "")
        txtCity.Text = objINIFile.GetString("Site Properties", "City", "")
        txtState.Text = objINIFile.GetString("Site Properties", "State_Province", "")
        txtCountry.Text = objINIFile.GetString("Site Properties", "Country", "")
        txtPostalCode.Text = objINIFile.GetString("Site Properties", "Postal Code", "")
        txtPhoneNumbers.Text = objINIFile.GetString("Site Properties", "Phone Number", "")
        txtAdditionalData.Text = objINIFile.GetString("Site Properties", "Additional Info", "")

    End Sub


    ''' <summary>
    ''' Copies the trimmed fields into stcSiteProperties before calling SavePropertiesToSystem, then
    ''' writes the same values to the INI file. If the save fails, the user only sees a message and
    ''' the INI values are written anyway.
    ''' </summary>
    Private Sub StoreSysopDataLocal()
        With stcSiteProperties
            .AddlInfo = txtAdditionalData.Text.Trim
            .City = txtCity.Text.Trim
            .Country = txtCountry.Text.Trim.Trim
            .PhoneNo = txtPhoneNumbers.Text.Trim
            .PostalCode = txtPostalCode.Text.Trim
            .State_Province = txtState.Text.Trim
            .StreetAdd1 = txtStreetAddress1.Text.Trim
            .StreetAdd2 = txtStreetAddress2.Text.Trim
            .SysopEmail = txtEmail.Text.Trim
            .SysopName = txtSysopName.Text.Trim
            .SysopWebsite = txtWEBSiteUrl.Text.Trim
        End With

        If objINIFile.SavePropertiesToSystem = False Then
            MsgBox("Unable to update Sysop Records on Winlink Web database.", MsgBoxStyle.Information)
        End If

        objINIFile.WriteString("Site Properties", "Sysop Email", txtEmail.Text.Trim)
        objINIFile.WriteString("Site Properties", "Sysop Web Site", txtWEBSiteUrl.Text.Trim)
        objINIFile.WriteString("Site Properties", "Sysop Name", txtSysopName.Text.Trim)
        objINIFile.WriteString("Site Properties", "Street Address 1", txtStreetAddress1.Text.Trim)
        objINIFile.WriteString("Site Properties", "Street Address 2", txtStreetAddress2.Text.Trim)
        objINIFile.WriteString("Site Properties", "City", txtCity.Text.Trim)
        objINIFile.WriteString("Site Properties", "State_Province", txtState.Text.Trim)
        objINIFile.WriteString("Site Properties", "Country", txtCountry.Text.Trim)
        objINIFile.WriteString("Site Properties", "Postal Code", txtPostalCode.Text.Trim)
        objINIFile.WriteString("Site Properties", "Phone Number", txtPhoneNumbers.Text.Trim)
        objINIFile.WriteString("Site Properties", "Additional Info", txtAdditionalData.Text.Trim)
        ' Flushes so the INI values persist even if the remote submission that follows fails.
        objINIFile.Flush()
    End Sub


    ''' <summary>
    ''' Validates the fields in form order. The first empty or rejected field shows a message, takes
    ''' focus and ends the handler before anything is stored or sent.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click


        If txtSysopName.Text = "" Then
            MsgBox("A sysop name is required...")
            txtSysopName.Focus()
            Exit Sub
        End If
        If txtEmail.Text = "" Then
            MsgBox("An email address is required...")
            txtEmail.Focus()
            Exit Sub
        End If

        ' Lower-cases the address and matches a substring, so any address containing winlink.org
        ' is rejected, whatever its case.
        If txtEmail.Text.ToLower.IndexOf("winlink.org") <> -1 Then
            MsgBox("Please enter a non-Winlink email address...")
            txtEmail.Focus()
            Exit Sub
        End If
        ' Either street line alone is enough.
        If txtStreetAddress1.Text = "" And txtStreetAddress2.Text = "" Then
            MsgBox("A street address is required...")
            txtStreetAddress1.Focus()
            Exit Sub
        End If
        If txtCity.Text = "" Then
            MsgBox("A city is required...")

            txtCity.Focus()
            Exit Sub
        End If

        If txtState.Text = "" Then
            MsgBox("A state/province is required. Enter 'NA' if not applicable...")


            txtState.Focus()
            Exit Sub
        End If

        If txtCountry.Text = "" Then
            MsgBox("A country is required...")

            txtCountry.Focus()
            Exit Sub
        End If


        If txtPostalCode.Text = "" Then
            MsgBox("A postal code is required. Enter 'NA' if not applicable...")


            txtPostalCode.Focus()
            Exit Sub
        End If

        ' Saves locally before the remote call, so the entered data is kept even when SysopAdd
        ' fails.
        StoreSysopDataLocal()

        ' Both buttons are disabled while the blocking SysopAdd call runs and re-enabled
        ' afterwards, whether it succeeds or fails.
        btnUpdate.Enabled = False
        btnCancel.Enabled = False

        With stcSiteProperties

            Try

                Dim objRegInfo As New WinlinkInterop.Enumerations.SysopInfo

                ' Callsign and grid square come from the site properties, not from this form.
                objRegInfo.Callsign = .BaseCall
                objRegInfo.City = CleanArg(txtCity.Text.Trim, False)
                objRegInfo.Comments = CleanArg(txtAdditionalData.Text.Trim, False)
                objRegInfo.Country = CleanArg(txtCountry.Text.Trim, False)
                objRegInfo.Email = CleanArg(txtEmail.Text.Trim, False)
                objRegInfo.GridSquare = .GridSquare
                objRegInfo.Phones = CleanArg(txtPhoneNumbers.Text.Trim, False)
                ' The postal code is also upper-cased before it is sent.
                objRegInfo.PostalCode = CleanArg(txtPostalCode.Text.Trim.ToUpper, False)
                objRegInfo.State = CleanArg(txtState.Text.Trim, False)
                objRegInfo.StreetAddress1 = CleanArg(txtStreetAddress1.Text.Trim, False)
                objRegInfo.StreetAddress2 = CleanArg(txtStreetAddress2.Text.Trim, False)
                objRegInfo.SysopName = CleanArg(txtSysopName.Text.Trim, False)
                objRegInfo.Website = CleanArg(txtWEBSiteUrl.Text.Trim, False)

                ' An empty return string means success; any other text is the error reported to
                ' the user and the log.
                Dim strValue As String = objWL2KInterop.SysopAdd(.BaseCall, .Password, objRegInfo)

                If strValue <> "" Then
                    WriteException("[RequestSysopInfo.Update] error: " & strValue, True)
                    Me.Cursor = Cursors.Default
                    MsgBox("Error updating registration information: " & strValue, MsgBoxStyle.Exclamation)
                Else
                    ' The Registered and Got sysop info flags are set and persisted only on
                    ' success.
                    .blnRegistered = True
                    .blnGotSysopInfo = True
                    objINIFile.WriteBoolean("Site Properties", "Registered", .blnRegistered)
                    objINIFile.WriteBoolean("Site Properties", "Got sysop info", .blnGotSysopInfo)
                End If

            Catch
                ' The unstructured Err object supplies the description of the caught exception.
                WriteException("[RequestSysopInfo.Update] exception: " & Err.Description, True)
                Me.Cursor = Cursors.Default
                MsgBox("Exception while updating registration: " & Err.Description)

            End Try

        End With

        btnUpdate.Enabled = True
        btnCancel.Enabled = True

        btnCancel.Focus()

        objINIFile.Flush()
        Me.Cursor = Cursors.Default

        ' OK is returned after any submission attempt, failed or not, so the caller cannot tell
        ' success from this result.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' From 30 days on, Cancel only shows the message and leaves the form open, so the only way
        ' out through the buttons is a completed Update.
        If intDaysRequested >= 30 Then

            MsgBox("It has been " & intDaysRequested.ToString & " days without receiving your sysop info.  You can no longer run SOLRITRA Packet without entering it.", MsgBoxStyle.Critical)
            Exit Sub
        End If


        Me.DialogResult = DialogResult.Cancel
        Me.Close()


    End Sub

    Private Sub RequestSysopInfo_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Clears the shared reference to this form.
        objRequestSysopInfo = Nothing
    End Sub


    ''' <summary>
    ''' While the bell is off, each tick holds the text black; otherwise each tick switches between
    ''' red and black.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick


        If blnTurnOffBell Then
            chkTurnOffBell.ForeColor = Color.Black
            Exit Sub
        End If


        If blnTurnOffBellRed Then
            chkTurnOffBell.ForeColor = Color.Black
            blnTurnOffBellRed = False
            Exit Sub
        Else
            chkTurnOffBell.ForeColor = Color.Red
            blnTurnOffBellRed = True
            Exit Sub

        End If


    End Sub

    ''' <summary>
    ''' tmrBell keeps running after the bell is turned off; each tick just skips the sound.
    ''' </summary>
    Private Sub tmrBell_Tick(sender As Object, e As EventArgs) Handles tmrBell.Tick

        If Not blnTurnOffBell Then
            MakeSound()
        End If

    End Sub

    Private Sub MakeSound()
        My.Computer.Audio.PlaySystemSound(SystemSounds.Beep)
    End Sub

    ''' <summary>
    ''' Unchecking the box resumes both the beeping and the blinking.
    ''' </summary>
    Private Sub chkTurnOffBell_CheckStateChanged(sender As Object, e As EventArgs) Handles chkTurnOffBell.CheckStateChanged
        Me.blnTurnOffBell = chkTurnOffBell.Checked
    End Sub
End Class
