' Edits the Vara FM channel settings held in Globals. On load, the globals and the stored port
' properties are copied into the controls, with "1200" shown as "Narrow" and antenna direction
' "000" shown as "OMNI". On Update, the inputs are validated, the globals and INI entries are
' written, the port properties are rebuilt and saved, and the channel is removed and, if enabled,
' added again on the master. Option Compare Text makes string tests such as "Narrow" and "OMNI"
' ignore case.
Option Compare Text

Public Class VaraFMSetup

    Private Sub VaraFMSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        chkEnableVaraFM.Checked = Globals.blnEnableVaraFM

        nudCommandPort.Value = Globals.intVaraCommandPort

        ' The data port is always the command port plus one, so 8300 shows 8301; it is displayed
        ' read-only and never read back.
        txtDataPort.Text = (Globals.intVaraCommandPort + 1).ToString()

        txtTNCAddress.Text = Globals.strVaraTNCAddress

        ' Any stored rate other than "1200", including an empty one, is shown as "Wide".
        If Globals.strVaraFMBaudRate = "1200" Then
            cmbRFBaudRate.Text = "Narrow"
        Else
            cmbRFBaudRate.Text = "Wide"
        End If

        txtVaraProgram.Text = Globals.strVaraProgramFile

        ' This sign-on is replaced below by the one held in the port properties.
        txtSignOn.Text = Globals.strVaraSignOn

        chkLaunchVaraFM.Checked = Globals.blnLaunchVaraFM

        ' Get the stored port properties
        Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcVaraPortProperties, -1)

        With Globals.stcVaraPortProperties
            ' "000" is the stored form of an omnidirectional antenna; Update turns "OMNI" back
            ' into it.
            If .AntennaDirection = "000" Then
                cmbDirection.Text = "OMNI"
            Else
                cmbDirection.Text = .AntennaDirection
            End If
            nudAntGain.Value = .AntennaGain
            txtAntHgt.Text = .AntHgt.ToString()
            txtCallsign.Text = .Callsign
            ' Frequency is stored in hertz and shown in megahertz with at least three decimals, so
            ' 145050000 shows as "145.050".
            txtFreq.Text = Format(.Frequency / 1000000, "###0.000###")
            txtPwr.Text = .Power.ToString()
            txtSignOn.Text = .SignOn
        End With
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' This check runs even when the channel is disabled, and an empty path fails it. No global
        ' has been changed when this exits.
        If Not System.IO.File.Exists(txtVaraProgram.Text.Trim) Then
            MsgBox("File does not exist: " & txtVaraProgram.Text.Trim)
            txtVaraProgram.Focus()
            Exit Sub
        End If

        ' The length is checked before trimming, although the trimmed text is what gets saved.
        If (txtSignOn.Text.Length > 80) Then
            MsgBox("Sign on message must be 80 characters or less..")
            txtSignOn.Focus()
            Exit Sub
        End If

        ' Sign-ons containing "[", "]" or ">" are refused outright.
        If ((txtSignOn.Text.IndexOf("[") <> -1) Or (txtSignOn.Text.IndexOf("]") <> -1) _
            Or (txtSignOn.Text.IndexOf(">") <> -1)) Then
            MsgBox("The sign on message cannot contain the characters ""["" or ""]"" or "">""")
            txtSignOn.Focus()
            Exit Sub
        End If

        Dim dblCheck As Double
        ' Prefixing "0" lets an empty field parse as 0 and ".5" as 0.5; AllowDecimalPoint permits
        ' no sign or group separator, so "1,000" fails.
        If Not Double.TryParse("0" & txtAntHgt.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint, Globalization.NumberFormatInfo.CurrentInfo, dblCheck) Then
            MsgBox("Invalid value specified for antenna height")
            txtAntHgt.Focus()
            Exit Sub
        End If
        ' The limit is compared in megahertz, before the value is converted to hertz.
        If Not Double.TryParse("0" & txtFreq.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint, Globalization.NumberFormatInfo.CurrentInfo, dblCheck) OrElse dblCheck > intMaxFrequencyMHz Then
            MsgBox("Invalid value specified for frequency")
            txtFreq.Focus()
            Exit Sub
        End If
        If Not Double.TryParse("0" & txtPwr.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint, Globalization.NumberFormatInfo.CurrentInfo, dblCheck) Then
            MsgBox("Invalid value specified for power")
            txtPwr.Focus()
            Exit Sub
        End If

        Globals.strVaraTNCAddress = txtTNCAddress.Text.Trim
        Try
            Globals.intVaraCommandPort = Convert.ToInt32(nudCommandPort.Value)
        Catch
            MessageBox.Show("Invalid value specified for Command Port")
            nudCommandPort.Focus()
            Exit Sub
        End Try

        Globals.blnEnableVaraFM = chkEnableVaraFM.Checked

        Globals.strVaraTNCAddress = txtTNCAddress.Text.Trim
        Globals.intVaraCommandPort = Convert.ToInt32(nudCommandPort.Text.Trim)
        Globals.intVaraDataPort = Globals.intVaraCommandPort + 1
        Globals.strVaraFMBaudRate = cmbRFBaudRate.Text

        If Globals.strVaraFMBaudRate = "Narrow" Then
            Globals.strVaraFMBaudRate = "1200"
        ElseIf Globals.strVaraFMBaudRate = "Wide" Then
            Globals.strVaraFMBaudRate = "9600"
        End If

        Globals.strVaraProgramFile = txtVaraProgram.Text.Trim

        Globals.blnLaunchVaraFM = chkLaunchVaraFM.Checked

        Globals.strVaraSignOn = txtSignOn.Text.Trim

        ' These writes happen before the callsign and frequency checks, so a later exit leaves the
        ' globals changed, and Flush is reached only when every check passes.
        Call objINIFile.WriteBoolean("Vara FM TNC", "Enable Vara FM", Globals.blnEnableVaraFM)
        Call objINIFile.WriteString("Vara FM TNC", "Vara Program File", Globals.strVaraProgramFile)
        Call objINIFile.WriteString("Vara FM TNC", "Vara Sign On", Globals.strVaraSignOn)
        Call objINIFile.WriteInteger("Vara FM TNC", "TCP Port", Globals.intVaraCommandPort)
        Call objINIFile.WriteString("Vara FM TNC", "TNC Address", Globals.strVaraTNCAddress)
        Call objINIFile.WriteString("Vara FM TNC", "RF Baud Rate", Globals.strVaraFMBaudRate)
        Call objINIFile.WriteBoolean("Vara FM TNC", "Launch Vara FM", Globals.blnLaunchVaraFM)

        With Globals.stcVaraPortProperties
            ' "OMNI" is stored as "000" to match what Load expects.
            .AntennaDirection = cmbDirection.Text
            If .AntennaDirection = "OMNI" Then
                .AntennaDirection = "000"
            End If
            .AntennaGain = Convert.ToInt32(nudAntGain.Value)
            ' Double.Parse without a provider uses the current culture, matching the TryParse
            ' checks above, so these parses succeed on already-validated text.
            .AntHgt = Double.Parse("0" & txtAntHgt.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint)
            .Callsign = txtCallsign.Text.Trim.ToUpper
            ' Megahertz are converted back to hertz, so 145.05 becomes 145050000.
            .Frequency = Double.Parse("0" & txtFreq.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint) * 1000000
            .Power = Double.Parse("0" & txtPwr.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint)
            .SignOn = txtSignOn.Text.Trim
            .AutoOnly = False
            ' This relies on the rate having been mapped to "1200" or "9600" above.
            .OnAirBaud = Convert.ToInt32(Globals.strVaraFMBaudRate)
            .Vara = True

            ' Callsign and frequency are required only when the channel is enabled.
            If Globals.blnEnableVaraFM Then
                If .Callsign = "" Then
                    Call MessageBox.Show("A callsign must be specified for this channel", "Missing value", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    txtCallsign.Focus()
                    Exit Sub
                End If

                If Not Globals.CheckCallsignExists(.Callsign) Then
                    MsgBox("Error: The callsign " & .Callsign & " is not registered with the Winlink system.")
                    txtCallsign.Focus()
                    Exit Sub
                End If

                ' An empty frequency field parses as "0" and so lands here.
                If .Frequency = 0 Then
                    Call MessageBox.Show("A frequency must be specified for this channel", "Missing value", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    txtFreq.Focus()
                    Exit Sub
                End If
            End If
        End With

        ' The index -1 matches the one used when loading, so the same record is updated.
        Call objSOLRITRAPacketProperties.UpdatePortProperties(Globals.stcVaraPortProperties, -1)

        Call objINIFile.Flush()

        ' The channel is always removed first, so that a disabled channel is dropped and an
        ' enabled one is registered again with the new settings.
        Call RemoveVaraSOLRITRAChannelOnWLWMaster()

        If Globals.blnEnableVaraFM Then
            Call AddVaraSOLRITRAChannelOnWLWMaster()
        End If


        ' OK is set only on this path; Cancel closes without setting a result.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub nudCommandPort_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudCommandPort.ValueChanged
        ' Keeps the read-only data port display in step with the command port, for example 8300
        ' gives 8301.
        txtDataPort.Text = CDec(nudCommandPort.Value + 1).ToString()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Call System.Windows.Forms.Help.ShowHelp(Me, strExecutionDirectory + "SOLRITRA Express.chm", HelpNavigator.Topic, "html\hs150.htm")
        Catch ex As Exception
            ' Failures in opening the help file are logged with the method name instead of being
            ' shown to the user.
            Call WriteException("[VaraFMSetup.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub

    Private Sub btnFileBrowse_Click(sender As Object, e As EventArgs) Handles btnFileBrowse.Click
        Dim FD As OpenFileDialog

        FD = New OpenFileDialog
        With FD
            .InitialDirectory = "C:\Vara FM\"
            .Title = "Please select the Vara FM TNC file"
            .DefaultExt = ".exe"
            .Filter = "Program files (*.exe)|*.exe|All files (*.*)|*.*"
            .FilterIndex = 1
            ' The path box changes only when a file is chosen; cancelling the dialog leaves it as
            ' it was.
            If .ShowDialog() = DialogResult.OK Then
                txtVaraProgram.Text = .FileName
            End If

        End With

    End Sub
End Class
