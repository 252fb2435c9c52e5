' Edits the settings for a packet TNC reached through AGWPE, and the settings for each of its
' ports. On open, the stored TNC structure is loaded into the controls; on Update, both the TNC
' structure and the current port's structure are written back. The list of ports comes from one of
' two places: for a local engine, the AGWPE.INI and PORTn.ini files under the chosen path; for a
' remote engine, a TCP exchange that connects, optionally logs in, sends a 'G' request and parses
' the reply gathered in OnDataIn, with a timer ending the attempt if nothing arrives. The port
' count found sets the spinner's maximum and the length of the shared port array, and the
' spinner's value picks which element the port controls show and save. Option Compare Text makes
' the =, <> and Select Case string tests here ignore case.
Option Compare Text
Imports System.IO
Imports nsoftware.IPWorks
Imports System.Text

Public Class DialogAGWPEPacket

    Private blnTNCTypeChange As Boolean
    ''' <summary>
    ''' One description line per AGWPE port, with index 0 for port 1. It is filled from the local
    ''' ini files or from a remote 'G' reply, and read when the port spinner changes.
    ''' </summary>
    Private strAGWPortProperties() As String
    ''' <summary>
    ''' Collects the bytes of a remote reply across OnDataIn events until a whole header plus
    ''' payload is present. It is emptied before each request and after a frame of another kind.
    ''' </summary>
    Private bytTCPData() As Byte
    ''' <summary>
    ''' Zero-based index of the port being shown, kept equal to nudTNCPort.Value - 1.
    ''' UpdatePortParameters saves into this element.
    ''' </summary>
    Private intPortIndex As Integer

    ''' <summary>
    ''' The remote-login controls stay usable only while the address is blank or LOCALHOST in any
    ''' case.
    ''' </summary>
    Private Sub Special()
        If txtAGWIPAdd.Text.ToUpper <> "LOCALHOST" And txtAGWIPAdd.Text.ToUpper <> "" Then
            Me.chkAGWPERemote.Enabled = False
            Me.txtAGWID.Enabled = False
            Me.txtAGWPassword.Enabled = False
        Else
            Me.chkAGWPERemote.Enabled = True
            Me.txtAGWID.Enabled = True
            Me.txtAGWPassword.Enabled = True
        End If
    End Sub

    Private Sub PacketChannels_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitializeControls()
    End Sub
    ''' <summary>
    ''' The order matters: the saved TNC values set the spinner maximum before port 1 is shown, and
    ''' then the port list is rebuilt from AGWPE.
    ''' </summary>
    Private Sub InitializeControls()
        Me.Focus()
        ' Turns off the WinForms check that throws when a control is touched from a non-UI thread,
        ' so the TCP event handlers that set controls directly do not raise.
        CheckForIllegalCrossThreadCalls = False
        lblAGWID.Enabled = False
        txtAGWID.Enabled = False
        lblAGWPassword.Enabled = False
        txtAGWPassword.Enabled = False
        btnPortRefresh.Enabled = False

        UpdateTNCControls()
        UpdatePortControls(0)
        nudTNCPort.Minimum = 1
        nudTNCPort.Value = 1

        GetAGWPortProperties()
    End Sub
    ''' <summary>
    ''' Each check stops at the first failure, focusing the offending field. The port-specific
    ''' checks run only when the port is enabled, because an unused port may hold empty or zero
    ''' values.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Validate data and save
        If Not IsValidCallsign(txtAGWCallsign.Text) Then
            MsgBox("A valid radio callsign is required.")
            txtAGWCallsign.Focus()
            Exit Sub
        End If
        If Not WithinLimits(txtAGWIPport.Text, 65535, 1) Then
            MsgBox("An integer port number between 1 and 65535 is required for AGWPE IP Port.")
            txtAGWIPport.Focus()
            Exit Sub
        End If
        If txtAGWIPAdd.Text.Trim = "" Then
            MsgBox("A dotted IP or friendly domain name is required for AGWPE IP Add.")
            txtAGWIPAdd.Focus()
            Exit Sub
        End If
        If Me.chkAGWPERemote.Checked = False Then
            ' The path is joined directly to the file name, so it must end in a backslash, as the
            ' Browse button leaves it.
            If File.Exists(txtAGWPath.Text & "AGWPE.INI") = False Then
                MsgBox("The Path to the Packet Engine is missing or not correct.")
                txtAGWPath.Focus()
                Exit Sub
            End If
        End If
        If chkBeacon.Checked = True Then
            If txtBeaconTxt.Text.Trim = "" Then
                MsgBox("Beacon text is required when beacon is enabled.")
                txtBeaconTxt.Focus()
                Exit Sub
            End If
            If txtBeaconDestination.Text.Trim = "" Then
                MsgBox("Beacon Destination is required when beacon is enabled (default: WL2KUsers).")
                txtBeaconDestination.Focus()
                Exit Sub
            End If
        End If
        If Me.chkEnablePort.Checked = True Then
            If Not WithinLimits(txtFreq.Text, intMaxFrequencyMHz, 29) Then
                MsgBox("Frequency must be numeric, from 29 to " & intMaxFrequencyMHz & " MHz.")
                txtFreq.Focus()
                Exit Sub
            End If
            ' WithinLimits bounds are inclusive, so 0.1 W and 1000 W both pass.
            If Not WithinLimits(txtPwr.Text, 1000, 0.1) Then
                MsgBox("Power must must be numeric in Watts.")
                txtPwr.Focus()
                Exit Sub
            End If
            If Not WithinLimits(txtAntHgt.Text, 20000, 0) Then
                MsgBox("Antenna Height must be numeric in Feet AGL 0 to 20000.")
                txtAntHgt.Focus()
                Exit Sub
            End If
            If Not WithinLimits(txtOnAirBaud.Text, 128000, 1200) Then
                MsgBox("On-air baud rate must be an integer between 1200 and 128000")
                txtOnAirBaud.Focus()
                Exit Sub
            End If
            If cmbDirection.Text = "" Then
                MsgBox("Antenna direction or OMNI must be selected.")
                cmbDirection.Focus()
                Exit Sub
            End If
            If txtSignOn.Text.Length > 80 Then
                MsgBox("Sign on message must be 80 characters or less..")
                txtSignOn.Focus()
                Exit Sub
            End If
            If txtSignOn.Text.IndexOf("[") <> -1 Or txtSignOn.Text.IndexOf("]") <> -1 Then
                MsgBox("Sign on message cannot contain the characters ""["" or ""]""")
                txtSignOn.Focus()
                Exit Sub
            End If
            If txtSignOn.Text.Trim.EndsWith(">") Then
                MsgBox("Sign on message cannot end with the character "">""")
                txtSignOn.Focus()
                Exit Sub
            End If
        End If
        ' Sizes the port array to the spinner's port count, so every index the spinner can select
        ' has an element to save into.
        ReDim Preserve stcPortProperties(nudTNCPort.Maximum - 1)

        ' Both buttons stay disabled through the save and the database round trip, so the form
        ' cannot be closed or saved again midway.
        btnUpdate.Enabled = False
        btnClose.Enabled = False

        ' The web database entry for this channel is removed before local settings are saved and
        ' added again afterwards. A failed add only warns, because the local changes are already
        ' stored.
        RemoveSOLRITRAChannelOnWLWMaster(nudTNCPort.Maximum - 1)
        ' Get TNC settings from form, trim, and save
        UpdateTNCParameters()
        ' Get Port settings from form, trim, and save
        UpdatePortParameters()

        If AddSOLRITRAChannelOnWLWMaster(nudTNCPort.Maximum - 1) = False Then
            MsgBox("Unable to update channel data on the Winlink Web database." + vbCr + vbCr +
                   "Any changes will take effect locally but you should update this channel again" + vbCr +
                    "when Internet and the Winlink Web server are available.",
                   vbOKOnly + vbInformation, "Database Update Failed")
        End If
        blnChannelReportNeeded = True

        ' Reloads the controls from the saved structures, so the form shows the trimmed and
        ' normalized values actually stored.
        UpdateTNCControls()
        UpdatePortControls(intPortIndex)

        btnUpdate.Enabled = True
        btnClose.Enabled = True
        btnClose.Focus()
    End Sub
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Empties the main window's TCP event log before the dialog closes.
        My.Forms.Main.rtfTCPEvents.Clear()
        Me.Close()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Try
            ' Opens a topic inside the help file in the program's directory; any failure is shown
            ' and also logged.
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Topic, "html\hs80.htm")
        Catch
            MsgBox(Err.Description)
            WriteException("[PacketChannels.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub
    Private Sub nudTNCPort_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudTNCPort.ValueChanged
        Try
            ' Static keeps this flag for the life of the form instance. The first ValueChanged
            ' raised only arms it, and each later change loads the selected port's description and
            ' stored properties.
            Static blnChangeIndex As Boolean = False
            If blnChangeIndex Then
                intPortIndex = nudTNCPort.Value - 1
                If strAGWPortProperties IsNot Nothing AndAlso strAGWPortProperties.Length > intPortIndex Then
                    txtPortName.Text = strAGWPortProperties(intPortIndex)
                End If
                ' The stored properties use one-based port numbers while the array is zero-based,
                ' hence intPortIndex + 1.
                objSOLRITRAPacketProperties.GetPortProperties(stcPortProperties(intPortIndex), intPortIndex + 1)
                UpdatePortControls(intPortIndex)
            Else
                blnChangeIndex = True
            End If
        Catch
            WriteException("[DialogAGWPacket.nudTNCPort_ValueChanged] " & Err.Description, True)
        End Try
    End Sub

    Private Sub chkAGWPERemote_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAGWPERemote.CheckedChanged
        ' Switching to local control re-reads the ini files at once. Switching to remote waits for
        ' the Refresh button, because it needs the address, ID and password first.
        If chkAGWPERemote.Checked = False Then ' Control AGWPE on local host.
            lblAGWID.Enabled = False
            txtAGWID.Enabled = False
            lblAGWPassword.Enabled = False
            txtAGWPassword.Enabled = False
            btnPortRefresh.Enabled = False
            txtAGWPath.Enabled = True
            btnAGWBrowse.Enabled = True

            GetAGWPortProperties()

        Else ' Control AGWPE on a remote host by IP.
            lblAGWID.Enabled = True
            txtAGWID.Enabled = True
            lblAGWPassword.Enabled = True
            txtAGWPassword.Enabled = True
            btnPortRefresh.Enabled = True
            txtAGWPath.Enabled = False
            btnAGWBrowse.Enabled = False
        End If
    End Sub
    Private Sub chkBeacon_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkBeacon.CheckedChanged
        txtBeaconDestination.Enabled = chkBeacon.Checked
        txtBeaconPath.Enabled = chkBeacon.Checked
        nudBeaconInterval.Enabled = chkBeacon.Checked
        txtBeaconTxt.Enabled = chkBeacon.Checked
    End Sub
    ''' <summary>
    ''' Copies the port controls into the selected array element and stores it. The callsign
    ''' registration check comes last, so an unregistered callsign leaves this port unsaved,
    ''' although the TNC values were already saved by the caller.
    ''' </summary>
    Private Sub UpdatePortParameters()
        With stcPortProperties(intPortIndex)
            .AntennaDirection = cmbDirection.Text
            ' "OMNI" is stored as "000", and UpdatePortControls turns "000" back into "OMNI".
            If .AntennaDirection = "OMNI" Then .AntennaDirection = "000"
            .AntennaGain = nudAntGain.Value
            ' The leading "0" lets empty text parse as zero, and it does not change a number:
            ' "12.5" becomes "012.5", which is 12.5.
            .AntHgt = Double.Parse("0" & txtAntHgt.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint)
            .BeaconDestination = txtBeaconDestination.Text.Trim
            .BeaconInterval = nudBeaconInterval.Value
            .BeaconPath = txtBeaconPath.Text.Trim
            .BeaconText = txtBeaconTxt.Text.Trim
            .Callsign = txtAGWCallsign.Text.Trim.ToUpper
            .EnableBeacon = chkBeacon.Checked
            ' The text is in MHz and the stored value is in Hz: "145.05" becomes 145050000.
            .Frequency = 1000000 * Double.Parse("0" & txtFreq.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint)
            .MaxFrames = nudMaxFrames.Value
            .OnAirBaud = "0" & txtOnAirBaud.Text.Trim
            .Vara = False
            .PacketLength = nudPacLen.Value
            .PortEnabled = chkEnablePort.Checked
            .Power = Double.Parse("0" & txtPwr.Text.Trim, Globalization.NumberStyles.AllowDecimalPoint)
            .SignOn = txtSignOn.Text.Trim
            .MaxStreams = nudMaxStreams.Value
            If CheckCallsignExists(.Callsign) = False Then
                MsgBox("Error: The callsign " & .Callsign & " is not registered with the Winlink system.")
                Exit Sub
            End If
            objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intPortIndex), intPortIndex + 1)
        End With
    End Sub
    ''' <summary>
    ''' Stores the TNC-level values; the port count is taken from the label, which holds the last
    ''' count found by GetAGWPortProperties or by the remote reply.
    ''' </summary>
    Private Sub UpdateTNCParameters()
        With stcTNCProperties
            .TNCType = "AGWPE"
            .AGWID = txtAGWID.Text.Trim
            .AGWIPAdd = txtAGWIPAdd.Text.Trim
            .AGWIPPort = "0" & txtAGWIPport.Text.Trim
            .AGWPassword = txtAGWPassword.Text.Trim
            .AGWPath = txtAGWPath.Text.Trim
            .AGWCallsign = txtAGWCallsign.Text.ToUpper.Trim
            .AGWRemote = chkAGWPERemote.Checked
            .NumberOfPorts = lblPortCount.Text
            objSOLRITRAPacketProperties.UpdateTNCproperties(stcTNCProperties)
        End With
    End Sub
    Private Sub UpdateTNCControls()
        With stcTNCProperties
            txtAGWID.Text = .AGWID
            txtAGWIPAdd.Text = .AGWIPAdd
            txtAGWIPport.Text = .AGWIPPort.ToString
            txtAGWPassword.Text = .AGWPassword
            txtAGWPath.Text = .AGWPath
            txtAGWCallsign.Text = .AGWCallsign
            chkAGWPERemote.Checked = .AGWRemote
            txtAGWPath.Enabled = Not .AGWRemote
            btnAGWBrowse.Enabled = Not .AGWRemote

            ' The spinner maximum is set from the saved count before any port is shown, so the
            ' user can only pick ports that were known at the last save.
            nudTNCPort.Maximum = .NumberOfPorts
            UpdateLabel(.NumberOfPorts.ToString)
        End With
    End Sub
    ''' <summary>
    ''' Fills the port controls from one element, clamping each value to the minimum its control
    ''' accepts so that a zero in a never-saved port does not throw. The parameter hides the field
    ''' of the same name.
    ''' </summary>
    Private Sub UpdatePortControls(ByVal intPortIndex As Integer)
        If stcPortProperties.Length = 0 Then Exit Sub
        Try
            With stcPortProperties(intPortIndex)

                If .AntennaDirection = "000" Then
                    cmbDirection.Text = "OMNI"
                Else
                    cmbDirection.Text = .AntennaDirection
                End If

                nudAntGain.Value = Math.Max(0, .AntennaGain)

                txtAntHgt.Text = .AntHgt.ToString
                txtBeaconDestination.Text = .BeaconDestination

                ' An interval under 10 is replaced by 20 before display, so 5 shows as 20; Max
                ' then keeps the control at 10 or more.
                If .BeaconInterval < 10 Then .BeaconInterval = 20
                nudBeaconInterval.Value = Math.Max(10, .BeaconInterval)

                txtBeaconPath.Text = .BeaconPath
                txtBeaconTxt.Text = .BeaconText
                chkBeacon.Checked = .EnableBeacon

                ' Converts Hz back to MHz with at least three decimals: 145050000 shows as
                ' "145.050".
                txtFreq.Text = Format(.Frequency / 1000000, "###0.000###")
                nudMaxFrames.Value = Math.Max(1, .MaxFrames)
                txtOnAirBaud.Text = .OnAirBaud.ToString

                nudPacLen.Value = Math.Max(32, .PacketLength)
                chkEnablePort.Checked = .PortEnabled
                txtPwr.Text = .Power.ToString

                txtSignOn.Text = .SignOn
            End With
        Catch
            MsgBox("[UpdatePortControls] " & Err.Description)
        End Try
    End Sub

    Private Sub btnPortRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPortRefresh.Click
        ' Turns the button yellow and disables it while a remote request is pending; the timer,
        ' the reply or an error later sets its final state.
        UpdateBtnPortRefresh(False, Color.Yellow)
        GetAGWPortProperties()
    End Sub

    ''' <summary>
    ''' For a local engine, reads the port count from the PORTS line after [MAIN] in AGWPE.INI, then
    ''' builds one description per PORTn.ini file, with n counting from 0. If no PORTS line follows
    ''' [MAIN], ReadLine returns Nothing, the string call throws, and the outer Catch logs it.
    ''' </summary>
    Private Sub GetAGWPortProperties()
        Try
            Dim strFilePath = txtAGWPath.Text & "AGWPE.INI"
            If chkAGWPERemote.Checked = False Then
                If File.Exists(strFilePath) = False Then
                    MsgBox("No AGWPE.INI file was found. Make sure the path to AGWPE or PE pro is correct and AGWPE has been setup.",
                           vbInformation + vbOKOnly, "No AGWPE.INI file")
                    UpdateLabel("0")
                    ' Without an ini file no port count is known, so Update is blocked until the
                    ' path is corrected.
                    btnUpdate.Enabled = False
                    Exit Sub
                End If

                Dim strFileContents As String = My.Computer.FileSystem.ReadAllText(strFilePath)
                Dim strReader As New StringReader(strFileContents)
                Dim strNextLine As String
                Dim intPorts As Integer

                Dim blnReadToMain As Boolean ' Positions to the line containing "[Main]".
                Do ' Read to Main:
                    strNextLine = strReader.ReadLine()
                    If blnReadToMain Then
                        Dim s As String() = strNextLine.Split("=")
                        If s(0).IndexOf("PORTS") <> -1 Then
                            intPorts = CInt(s(1))
                            Exit Do
                        End If
                    End If
                    If strNextLine.IndexOf("[MAIN]") <> -1 Then
                        blnReadToMain = True
                    End If
                Loop
                ReDim strAGWPortProperties(0 To intPorts - 1)
                For intPort = 0 To intPorts - 1
                    Dim strPortFileName = txtAGWPath.Text & "PORT" & intPort & ".ini"
                    If File.Exists(strPortFileName) Then
                        Dim strPortFileContents As String = My.Computer.FileSystem.ReadAllText(strPortFileName)
                        Dim strPortFileReader As New StringReader(strPortFileContents)
                        Dim strPortType As String
                        Dim strFrequency As String
                        Dim strComPort As String
                        Do
                            Dim strLine = strPortFileReader.ReadLine
                            ' Under Option Compare Text, Nothing equals "", so both the end of the
                            ' file and the first blank line end the scan.
                            If strLine = "" Then
                                Exit Do
                            End If
                            Dim s As String() = strLine.Split("=")
                            Select Case s(0)
                                Case "FREQUENCY"
                                    strFrequency = s(1)
                                Case "PORT"
                                    strComPort = s(1).Replace(":", "")
                                Case "TYPE"
                                    strPortType = s(1)
                            End Select
                        Loop
                        ' Ports whose ini file is missing keep a Nothing description. Every
                        ' readable port rewrites the text box with port 1's description.
                        strAGWPortProperties(intPort) = "AGWPE Port/Channel " & CStr(intPort + 1) & ": " & strPortType & " Frequency:" & strFrequency & "  on Com Port:" & strComPort
                        txtPortName.Text = strAGWPortProperties(0)
                    End If
                Next intPort

                ' The value is reset to 1 before the maximum changes, so selection restarts at the
                ' first port for the new count.
                nudTNCPort.Value = 1
                nudTNCPort.Maximum = intPorts
                stcTNCProperties.NumberOfPorts = intPorts

                ' Preserve keeps the stored settings of ports that still exist while resizing to
                ' the new count.
                ReDim Preserve stcPortProperties(0 To intPorts - 1)
                If intPorts = 0 Then
                    MsgBox("No AGWPE or PEpro ports are configured. Install TNCs and configure ports prior to running SOLRITRA Packet.",
                             vbOKOnly + vbInformation, "No AGWPE/PEpro Ports Configued")
                End If

                btnUpdate.Enabled = intPorts > 0
                UpdateLabel(intPorts.ToString)

            Else ' Remote AGWPE.

                Try

                    ' Clears the old descriptions and any old connection, then arms the timer as a
                    ' deadline for the reply. The rest of the exchange happens in OnReadyToSend
                    ' and OnDataIn.
                    ReDim strAGWPortProperties(-1)
                    objTCPPort.Connected = False
                    tmr10Sec.Enabled = True
                    objTCPPort.Connect(txtAGWIPAdd.Text, txtAGWIPport.Text)

                Catch
                    UpdateLabel("0")
                    tmr10Sec.Enabled = False
                    btnPortRefresh.Enabled = chkAGWPERemote.Checked
                End Try

            End If
        Catch
            WriteException("[DialogAGWPEPacket.GetAGWPortProperties] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fires only if no complete 'G' reply stopped the timer first. The attempt is then dropped:
    ''' the port count becomes 0 and the refresh button turns red.
    ''' </summary>
    Private Sub tmr10Sec_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr10Sec.Tick
        tmr10Sec.Enabled = False

        UpdateLabel("0")
        Try
            objTCPPort.Disconnect()
        Catch
        End Try
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
    End Sub
    ''' <summary>
    ''' The request is a bare 36-byte header, all zero except the letter 'G' at byte 4; the length
    ''' field at offset 28 stays zero because there is no payload.
    ''' </summary>
    Private Sub RequestRemoteAGWPortProperties()
        Dim bytHeader(35) As Byte
        Try
            If objTCPPort.Connected Then
                bytHeader(4) = Asc("G")
                objTCPPort.DataToSendB = bytHeader
            End If
        Catch
            WriteException("[AGWEngine, RequestAGWPortInfo] " & Err.Number.ToString & "/" & Err.Description, True)
            tmr10Sec.Enabled = False
            UpdateLabel("0")
            UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a 'P' frame: a 36-byte header whose length field at offset 28 holds 510, followed by
    ''' 510 payload bytes. The ID starts at byte 36 and the password at byte 291 (36 + 255), each in
    ''' a zero-padded 255-byte field.
    ''' </summary>
    Private Sub LoginAGWRemote()
        Try
            Dim bytAGWData(545) As Byte
            Dim objASCIIEncoder As New System.Text.ASCIIEncoding()
            objASCIIEncoder.GetBytes("P", 0, 1, bytAGWData, 4)
            System.Array.Copy(ComputeLengthB(510), 0, bytAGWData, 28, 4)
            objASCIIEncoder.GetBytes(txtAGWID.Text.Trim, 0, txtAGWID.Text.Trim.Length, bytAGWData, 36)
            objASCIIEncoder.GetBytes(txtAGWPassword.Text.Trim, 0, txtAGWPassword.Text.Trim.Length, bytAGWData, 291)
            objTCPPort.DataToSendB = bytAGWData

        Catch
            UpdateLabel("0")
            UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
            WriteException("[PacketAGWChannels, LoginAGWRemote] " & Err.Number.ToString & "/" & Err.Description, True)
            tmr10Sec.Enabled = False
        End Try
    End Sub

    Private Sub btnAGWBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAGWBrowse.Click
        Dim fdlgAGWDialog As New OpenFileDialog
        fdlgAGWDialog.InitialDirectory = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "AGWsoft\Packet Engine")
        fdlgAGWDialog.Filter = "exe files |*.exe"
        fdlgAGWDialog.RestoreDirectory = True
        If fdlgAGWDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            If fdlgAGWDialog.FileName <> "" Then
                ' Keeps the folder including its final backslash: "C:\AGW\AGWPE.exe" gives
                ' "C:\AGW\", which is the form GetAGWPortProperties needs.
                txtAGWPath.Text = fdlgAGWDialog.FileName.Substring(0, 1 + fdlgAGWDialog.FileName.LastIndexOf("\"))
                GetAGWPortProperties()
            End If
        End If
    End Sub

    Delegate Sub SetLabelStatusCallback(ByVal txtLabelText As String)
    ''' <summary>
    ''' Marshals the call onto the UI thread when needed, and swallows any Invoke failure. Empty
    ''' text leaves the label unchanged.
    ''' </summary>
    Public Sub UpdateLabel(ByVal txtLabelText As String)
        If lblPortCount.InvokeRequired Then
            Dim d As New SetLabelStatusCallback(AddressOf UpdateLabel)
            Try : Me.Invoke(d, New Object() {txtLabelText}) : Catch : End Try
        Else
            If txtLabelText <> "" Then lblPortCount.Text = txtLabelText
        End If
    End Sub
    Delegate Sub SetBtnPortRefreshStatusCallback(ByVal blnEnableStatus As Boolean, ByVal BackColor As System.Drawing.Color)
    ''' <summary>
    ''' Marshals the call onto the UI thread when needed, then sets the refresh button's enabled
    ''' state and colour in one step.
    ''' </summary>
    Public Sub UpdateBtnPortRefresh(ByVal blnEnableStatus As Boolean, ByVal BackColor As System.Drawing.Color)
        If btnPortRefresh.InvokeRequired Then ' In reference to the Form
            Dim d As New SetBtnPortRefreshStatusCallback(AddressOf UpdateBtnPortRefresh)
            Try : Me.Invoke(d, New Object() {blnEnableStatus, BackColor}) : Catch ex As Exception : End Try
        Else
            btnPortRefresh.Enabled = blnEnableStatus
            btnPortRefresh.BackColor = BackColor
        End If
    End Sub

    ''' <summary>
    ''' Both bounds are inclusive. IsNumeric accepts text that Double.Parse with only
    ''' AllowDecimalPoint rejects, such as "-5" or "1,000"; the parse then throws and the Catch
    ''' returns False.
    ''' </summary>
    Private Function WithinLimits(ByVal TestValue As String, ByVal HighLimit As Double, ByVal LowLimit As Double) As Boolean
        Try
            If Not IsNumeric(TestValue) Then Return False
            Dim x As Double = Double.Parse(TestValue, Globalization.NumberStyles.AllowDecimalPoint)
            If x > HighLimit Then Return False
            If x < LowLimit Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds each chunk to the buffer and waits until the 36-byte header and the payload length it
    ''' declares at offset 28 are both present; with a 40-byte payload, that is 76 bytes.
    ''' </summary>
    Private Sub objTCPPort_OnDataIn(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objTCPPort.OnDataIn

        Try
            If IsNothing(e.TextB) Then
                Exit Sub
            End If

            ConcatanateByteArrays(bytTCPData, e.TextB)

            If bytTCPData.Length < 36 Then Exit Sub

            Dim intDataLen As Integer = ComputeLengthL(bytTCPData, 28)

            If bytTCPData.Length < 36 + intDataLen Then Exit Sub

            ' A frame of any kind other than 'G' is discarded, and the timer keeps running while
            ' the handler waits for the real reply.
            If Chr(bytTCPData(4)) <> "G" Then
                ReDim bytTCPData(-1)
                Exit Sub
            End If
            tmr10Sec.Enabled = False
            objTCPPort.Disconnect()

            Dim bytData(intDataLen - 1) As Byte
            System.Array.Copy(bytTCPData, 36, bytData, 0, bytData.Length)
            ' The payload text is the port count, a ";", then one entry per port whose description
            ' follows "with " and runs to the next ";". For example, "2;Port1 with AGW A;Port2
            ' with Sound;" yields two entries: "1: AGW A" and "2: Sound".
            Dim strTmp As String = GetString(bytData, 0, -1)

            Dim intPos As Integer = strTmp.IndexOf(";")
            Dim intMaxPorts As Integer = strTmp.Substring(0, intPos)

            ReDim strAGWPortProperties(intMaxPorts - 1)
            ' A missing "with " or ";" ends parsing early, and the remaining entries stay Nothing.
            For intIndex As Integer = 1 To intMaxPorts
                Dim intPos1 As Integer = strTmp.IndexOf("with ", intPos)
                If intPos1 = -1 Then
                    Exit For
                Else
                    intPos = strTmp.IndexOf(";", intPos1 + 5)
                    If intPos = -1 Then
                        Exit For
                    Else
                        Dim strPort As String = intIndex.ToString & ": "
                        strPort += strTmp.Substring(intPos1 + 5, intPos - (intPos1 + 5)).Trim
                        strAGWPortProperties(intIndex - 1) = "Remote AGWPE Port/Channel " & strPort
                    End If
                End If
            Next

            ' Applies the remote count in the same way as the local branch: the selection is
            ' reset, the maximum and stored count are updated, Update is allowed only for a
            ' nonzero count, and the refresh button turns green.
            nudTNCPort.Value = 1
            nudTNCPort.Maximum = intMaxPorts
            stcTNCProperties.NumberOfPorts = intMaxPorts
            btnUpdate.Enabled = intMaxPorts > 0
            UpdateLabel(intMaxPorts.ToString)
            UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Lime)
        Catch
            MsgBox("Port Info request failure with host " & txtAGWIPAdd.Text,
                    MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            WriteException("[AGWEngine, tcpOnDataIn] " & Err.Description, True)

            UpdateLabel("0")
            btnUpdate.Enabled = False
            UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
        End Try
    End Sub

    Private Sub objTCPPort_OnDisconnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objTCPPort.OnDisconnected
        ' Keeps the button's current colour, so a green, red or yellow result survives the
        ' disconnect; only the enabled state is reapplied.
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, btnPortRefresh.BackColor)
    End Sub

    Private Sub objTCPPort_OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs) Handles objTCPPort.OnError
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
    End Sub

    ''' <summary>
    ''' Once the socket can send, the login frame goes first if an ID is entered. The buffer is then
    ''' emptied, so the reply is read from a clean start, and the 'G' request is sent.
    ''' </summary>
    Private Sub objTCPPort_OnReadyToSend(sender As Object, e As IpportReadyToSendEventArgs) Handles objTCPPort.OnReadyToSend
        If txtAGWID.Text <> "" Then LoginAGWRemote()
        ReDim bytTCPData(-1)
        RequestRemoteAGWPortProperties()
    End Sub

    Private Sub nudTimeout_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub txtAGWCallsign_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtAGWCallsign.TextChanged
    End Sub
End Class
