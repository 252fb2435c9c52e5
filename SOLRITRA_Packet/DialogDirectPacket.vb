' Configures a directly attached packet TNC and its radio ports from a dialog. On load it builds a
' fixed table of TNC models, each with a port range and a sample configuration file, fills the
' type, serial port and baud lists, and copies the stored TNC and port settings from the shared
' structures into the controls. Picking a type resets the port range, baud choices, KISS-only
' controls and default configuration path. Moving the port spinner loads that port's stored
' properties. Update checks the fields, saves the TNC and the current port through the shared
' properties object, re-registers the channel remotely and writes the KISS modem settings to the
' INI file. Because of Option Compare Text, every = and <> string test here ignores case,
' including the TNC name lookups.
Option Compare Text
Imports System.IO
Imports system.IO.Ports

Public Class DialogDirectPacket
    ''' <summary>
    ''' True when the selected type counts as KISS by Globals.IsKissTNC; it decides whether the
    ''' beacon group is shown and, in UpdatePortControls, whether the beacon and digipeat boxes are
    ''' loaded.
    ''' </summary>
    Private blnIsKISSTNC As Boolean = False

#Region "Variables"

    Dim blnTNCTypeChange As Boolean
    Private strAGWPortInfo() As String
    Private bytTCPData() As Byte

    ''' <summary>
    ''' Filled once in InitializeControls; its order is the order of the type combo items.
    ''' </summary>
    Private tncList As New List(Of TNCInfo)() ' List of all TNCs and their attributes

#End Region

#Region "Constructors"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

#End Region

#Region "Form Events"
    ''' <summary>
    ''' Runs after the constructor has created the designer controls, so InitializeControls can fill
    ''' them.
    ''' </summary>
    Private Sub PacketChannels_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        InitializeControls()

    End Sub

#End Region

#Region "Routines/Methods"

    ''' <summary>
    ''' One row of the TNC table: intMin and intMax are the first and last usable port numbers, and
    ''' strAPSFile is a file name that is appended to strDataDirectory when the type is chosen.
    ''' </summary>
    Public Class TNCInfo
        Public strType As String
        Public intMin As Integer
        Public intMax As Integer
        Public strAPSFile As String

        Public Sub New(typ As String, min As Integer, max As Integer, apsFile As String)
            strType = typ
            intMin = min
            intMax = max
            strAPSFile = apsFile
        End Sub
    End Class
    ''' <summary>
    ''' Linear search by display name; the match ignores case under Option Compare Text, and an
    ''' unknown name returns Nothing, which every caller checks.
    ''' </summary>
    Private Function GetTncInfo(typ As String) As TNCInfo
        For I = 0 To tncList.Count - 1
            If typ = tncList(I).strType Then
                Return tncList(I)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The type list must be filled before UpdateTNCControls sets cmbTNCtype.Text, so that the
    ''' stored type text can match an item.
    ''' </summary>
    Private Sub InitializeControls()
        ' Initialize combo boxes
        tncList.Add(New TNCInfo(Globals.strNoTNC, 0, 0, ""))
        tncList.Add(New TNCInfo("KPC3", 1, 1, "ExampleKPC3.aps"))
        tncList.Add(New TNCInfo("KPC3+", 1, 1, "ExampleKPC3+.aps"))
        tncList.Add(New TNCInfo("KPC4", 1, 2, "ExampleKPC4.aps"))
        tncList.Add(New TNCInfo("KPC9612", 1, 2, "ExampleKPC9612.aps"))
        tncList.Add(New TNCInfo("KPC9612+", 1, 2, "ExampleKPC9612+.aps"))
        tncList.Add(New TNCInfo("KAM/+", 2, 2, "ExampleKAM+.aps"))
        tncList.Add(New TNCInfo("KAMXL", 2, 2, "ExampleKAMXL.aps"))
        tncList.Add(New TNCInfo("KAM98", 1, 1, "ExampleKAM98.aps"))
        tncList.Add(New TNCInfo("PK-88", 1, 1, "ExamplePK88.aps"))
        tncList.Add(New TNCInfo("PK-96", 1, 1, "ExamplePK96.aps"))
        tncList.Add(New TNCInfo("PK-232", 1, 1, "ExamplePK232.aps"))
        tncList.Add(New TNCInfo("PK-900", 1, 2, "ExamplePK900.aps"))
        tncList.Add(New TNCInfo("PTC-II/PTC-IIpro", 1, 2, "ExamplePTCII.aps"))
        tncList.Add(New TNCInfo("PTC-IIe/PTC-IIex/PTC-IIusb", 1, 1, "ExamplePTCII.aps"))
        tncList.Add(New TNCInfo("SCS Tracker", 1, 1, "ExampleSCSTracker.aps"))
        tncList.Add(New TNCInfo("Kenwood TH-D7 A-Band", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("Kenwood TH-D7 B-Band", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("Kenwood TM-D700 A-Band", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("Kenwood TM-D700 B-Band", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("Kenwood TM-D710 A-Band", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("Kenwood TM-D710 B-Band", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("Kenwood TS-2000", 1, 1, "ExampleKenwood.aps"))
        tncList.Add(New TNCInfo("TAPR2 Compatible", 1, 1, "ExampleTAPR2.aps"))
        tncList.Add(New TNCInfo("TNC-X", 1, 1, "ExampleKiss.aps"))
        tncList.Add(New TNCInfo("TinyTracker 4", 1, 1, "ExampleKiss.aps"))
        tncList.Add(New TNCInfo("KISS TNC", 1, 1, "ExampleKiss.aps"))
        tncList.Add(New TNCInfo("KISS TNC (Dual Port)", 1, 2, "ExampleKiss.aps"))
        tncList.Add(New TNCInfo("KISS ACKMODE", 1, 1, "ExampleKissAckmode.aps"))

        Dim CommPortNames() As String = System.IO.Ports.SerialPort.GetPortNames()
        ' The first detected serial port is preselected only when one exists; the stored port set
        ' later by UpdateTNCControls replaces it.
        If CommPortNames.Length > 0 Then
            For Each S As String In CommPortNames
                cmbTNCSerialPort.Items.Add(Globals.CleanSerialPort(S))
            Next
            cmbTNCSerialPort.Text = cmbTNCSerialPort.Items(0).ToString
        End If
        For J = 0 To tncList.Count - 1
            cmbTNCtype.Items.Add(tncList(J).strType)
        Next

        ' TCP is added after the detected ports, so the list always offers it even on a machine
        ' with no serial ports.
        cmbTNCSerialPort.Items.Add("TCP")

        cmbTNCBaudRate.Items.Clear()
        cmbTNCBaudRate.Items.Add("4800")
        cmbTNCBaudRate.Items.Add("9600")
        cmbTNCBaudRate.Items.Add("19200")
        cmbTNCBaudRate.Items.Add("38400")
        cmbTNCBaudRate.Items.Add("57600")
        cmbTNCBaudRate.Items.Add("115200")
        ' This default stands only until UpdateTNCControls writes the saved baud rate into the
        ' same combo.
        cmbTNCBaudRate.Text = "9600"


        ' Get values from configuration file
        UpdateTNCControls()

        ' Update controls for port 1
        UpdatePortControls(1)

        ' Load the KISS settings stuff
        txtKISSmodem.Text = strKISSmodem
        chkKISSmodemEnable.Checked = blnKISSmodemEnable
        EnableKISSmodem()

        ' Done last so that a stored "no TNC" setting overrides the enabled state just loaded for
        ' port 1.
        If cmbTNCtype.Text = strNoTNC Then
            chkEnablePort.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Only type names beginning with "KISS" qualify, and StartsWith is case-sensitive and separate
    ''' from the IsKissTNC test. The checkbox handler also calls this, but the result depends only
    ''' on the type text.
    ''' </summary>
    Private Sub EnableKISSmodem()
        If cmbTNCtype.Text.StartsWith("KISS") Then
            chkKISSmodemEnable.Enabled = True
            lblKISSmodemLabel.Enabled = True
            txtKISSmodem.Enabled = True
            btnKISSmodemBrowse.Enabled = True
        Else
            lblKISSmodemLabel.Enabled = False
            txtKISSmodem.Enabled = False
            btnKISSmodemBrowse.Enabled = False
            chkKISSmodemEnable.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Setting cmbTNCtype.Text in code, as UpdateTNCControls does, can also select an item and run
    ''' this handler, which resets the port range from the table.
    ''' </summary>
    Private Sub cmbTNCtype_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTNCtype.SelectedIndexChanged
        ' Enable/disable controls based on whether a TNC is selected
        blnIsKISSTNC = False

        Dim info As TNCInfo = GetTncInfo(cmbTNCtype.Text)
        If info IsNot Nothing Then
            Dim blnTNC As Boolean
            If cmbTNCtype.Text = strNoTNC Then
                blnTNC = False
                chkEnablePort.Checked = False
            Else
                blnTNC = True
            End If
            lblCallsign.Enabled = blnTNC
            txtCallsign.Enabled = blnTNC
            chkEnablePort.Enabled = blnTNC
            chkEnableDigipeat.Enabled = blnTNC
            txtTNCConfigurationFile.Enabled = blnTNC
            cmbTNCSerialPort.Enabled = blnTNC
            cmbTNCBaudRate.Enabled = blnTNC

            'Redim Port Properties array
            ReDim Preserve stcPortProperties(info.intMax)


            ' Set min/max for nudTNCPort, change name of controls
            nudTNCPort.Minimum = info.intMin
            ' Changing Value can raise nudTNCPort_ValueChanged, which reloads the controls for the
            ' new port.
            nudTNCPort.Maximum = info.intMax
            nudTNCPort.Value = info.intMin
            ' Example: KPC4 (1 to 2) gives "There are 2 ports", and KAM/+ (2 to 2) gives "There is
            ' 1 port".
            If (info.intMax - info.intMin) > 0 Then
                lblPortSelection.Text = "There are " & (info.intMax - info.intMin + 1).ToString & " ports available with the selected TNC - Select a port to configure:"
            Else
                lblPortSelection.Text = "There is " & (info.intMax - info.intMin + 1).ToString & " port available with the selected TNC - Select a port to configure:"
            End If
            ' Only KAM/+ and KAMXL start at port 2, so their unused port 1 is stored as disabled.
            If info.intMin = 2 Then
                stcPortProperties(0).PortEnabled = False
                objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(0), 1)
            End If
            blnIsKISSTNC = Globals.IsKissTNC(info.strType)
        End If

        ' SCS Tracker defaults to 38400 baud, which overrides whatever baud value was shown
        ' before.
        If info IsNot Nothing AndAlso info.strType = "SCS Tracker" Then
            cmbTNCBaudRate.Text = "38400"
        End If
        gbBeacon.Visible = blnIsKISSTNC
    End Sub

    ''' <summary>
    ''' Opens in the Data folder under the execution directory and lists only .aps files. The chosen
    ''' path is saved only when Update is pressed.
    ''' </summary>
    Private Sub btnBrowseConfiguration_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseConfiguration.Click
        Dim objOFD As New OpenFileDialog

        objOFD.InitialDirectory = strExecutionDirectory & "\Data"
        objOFD.Filter = "aps files |*.aps"
        If objOFD.ShowDialog = Windows.Forms.DialogResult.OK Then
            If objOFD.FileName = "" Then Exit Sub
            txtTNCConfigurationFile.Text = objOFD.FileName
        End If
    End Sub

    ''' <summary>
    ''' Every check below returns before anything is saved and puts focus on the field at fault.
    ''' With no TNC selected, all checks are skipped.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Validate import fields, then call UpdateTNCParameters and UpdatePortParameters to update the .ini values

        Dim strSelectedTNC As String = cmbTNCtype.Text.Trim

        If strSelectedTNC <> strNoTNC Then

            'Validate call sign

            If Not IsValidCallsign(txtCallsign.Text) Then
                MsgBox("A valid radio callsign is required.")
                txtCallsign.Focus()
                Exit Sub
            End If
            ' A callsign with no "-" has no SSID, so the user must confirm before the save
            ' continues.
            If txtCallsign.Text.IndexOf("-") = -1 Then
                If MsgBox("Use of a base callsign is not recommended. An SSID of -10 is recommended" & vbCrLf &
                          "Do you wish to continue using the callsign " & txtCallsign.Text & "?", MsgBoxStyle.Information + MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                    txtCallsign.Focus()
                    Exit Sub
                End If
            End If

            'Check for existence of configuration file
            If File.Exists(txtTNCConfigurationFile.Text) = False Then
                MsgBox("The Path to the TNC Configuration file is missing incorrect.")
                txtTNCConfigurationFile.Focus()
                Exit Sub
            End If

            'Check for serial port entry
            If cmbTNCSerialPort.Text = "" Then
                MsgBox("The TNC Serial port is not valid.")
                cmbTNCSerialPort.Focus()
                Exit Sub
            End If

            'Check for baud rate entry
            If cmbTNCBaudRate.Text = "" Then
                MsgBox("The TNC Serial baud rate is not valid.")
                cmbTNCBaudRate.Focus()
                Exit Sub
            End If

            ' The radio details are checked only for an enabled port; a disabled port is saved
            ' with whatever the fields hold.
            If chkEnablePort.Checked Then

                'Check for frequency entry
                If Not WithinLimits(txtFreq.Text, intMaxFrequencyMHz, 29) Then 'In MHz
                    MsgBox("Frequency must be numeric, from 29 to " & intMaxFrequencyMHz & " MHz.")
                    txtFreq.Focus()
                    Exit Sub
                End If

                'Check for power entry
                If Not WithinLimits(txtPwr.Text, 1000, 0.1) Then
                    MsgBox("Power must must be numeric in Watts.")
                    txtPwr.Focus()
                    Exit Sub
                End If

                'Check for antenna height entry
                If Not WithinLimits(txtAntHgt.Text, 20000, 0) Then
                    MsgBox("Antenna Height must be numeric in Feet AGL 0 to 20000.")
                    txtAntHgt.Focus()
                    Exit Sub
                End If

                'Check for on air baud rate entry
                If Not WithinLimits(txtOnAirBaud.Text, 128000, 1200) Then
                    MsgBox("On-air baud rate must be an integer between 1200 and 128000")
                    txtOnAirBaud.Focus()
                    Exit Sub
                End If

                'Check for antenna direction entry
                If cmbDirection.Text = "" Then
                    MsgBox("Antenna direction or OMNI must be selected.")
                    cmbDirection.Focus()
                    Exit Sub
                End If

                'Check for sign on message entry
                If txtSignOn.Text.Length > 80 Then
                    MsgBox("Sign on message must be 80 characters or less..")
                    txtSignOn.Focus()
                    Exit Sub
                End If

                ' Rejects the brackets and ">" anywhere in the sign-on text, in addition to the
                ' 80-character limit checked above.
                If (txtSignOn.Text.IndexOf("[") <> -1) Or (txtSignOn.Text.IndexOf("]") <> -1) Or (txtSignOn.Text.IndexOf(">") <> -1) Then
                    MsgBox("The sign on message cannot contain the characters ""["" or ""]"" or "">""")
                    txtSignOn.Focus()
                    Exit Sub
                End If

            End If

        End If

        ' Sizes the shared array to one slot per port: for a Maximum of 2 the upper bound is 1, so
        ' slots 0 and 1. The 1S is a Short literal.
        ReDim Preserve stcPortProperties(nudTNCPort.Maximum - 1S)

        ' Both buttons stay disabled while the remote calls and saves run, so the dialog cannot be
        ' closed or resubmitted part way through.
        btnUpdate.Enabled = False
        btnClose.Enabled = False

        'Remove current channel from WLW master (if it's there and returns okay.)
        RemoveSOLRITRAChannelOnWLWMaster(nudTNCPort.Value - 1S)

        ' The TNC settings are saved even when "no TNC" is selected, and the remove call above
        ' also runs in that case. Port data is saved and re-registered only for a real TNC.
        UpdateTNCParameters()
        If strSelectedTNC <> strNoTNC Then
            UpdatePortParameters()

            If chkEnablePort.Checked Then
                ' A failed registration only warns the user; the local save already made still
                ' stands.
                If Not AddSOLRITRAChannelOnWLWMaster(nudTNCPort.Value - 1S) Then
                    MsgBox("Unable to update channel data on the Winlink Web database." & vbCr &
                           vbCr & "Any changes will take effect locally but you should update this channel again" & vbCr &
                            "when Internet and the Winlink Web server are available.",
                            vbOKOnly + vbInformation, "Database Update Failed")
                End If
            Else
                MsgBox("Channel is not enabled, so it was not registered with a CMS.", vbOKOnly + vbInformation, "No Database Update")
            End If

            ' Reloads the controls from the stored port so the user sees the values as saved.
            UpdatePortControls(nudTNCPort.Value) 'Verify change, default values
        End If
        blnChannelReportNeeded = True 'Causes the channel status to be reported to the next protocol state machine.
        ' Reloads the TNC controls from stcTNCProperties after the save.
        UpdateTNCControls()

        ' write KISS modem parameters from form
        strKISSmodem = txtKISSmodem.Text.Trim
        blnKISSmodemEnable = chkKISSmodemEnable.Checked
        objINIFile.WriteString("KISS TNC", "KISS Program File", strKISSmodem)
        objINIFile.WriteBoolean("KISS TNC", "KISS Program Enable", blnKISSmodemEnable)
        objINIFile.Flush()


        btnUpdate.Enabled = True
        btnClose.Enabled = True
        btnClose.Focus()
    End Sub

    ''' <summary>
    ''' Clears the main form's TCP event view before this dialog closes.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Main.rtfTCPEvents.Clear()
        Me.Close()
    End Sub

    ''' <summary>
    ''' If the help file or topic cannot be shown, the exception is logged instead of reaching the
    ''' user.
    ''' </summary>
    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Topic, "html\hs70.htm")
        Catch
            Logs.WriteException("[PacketChannels.btnHelp_Click] " & Err.Description, True)
        End Try

    End Sub

    Private Sub nudTNCPort_ValueChanged(sender As Object, e As EventArgs) Handles nudTNCPort.ValueChanged
        UpdateLabel("", "Channel/Port " & nudTNCPort.Value.ToString & " on " & cmbTNCtype.Text)

        ' Port 0 is skipped because the "no TNC" entry sets the spinner range to 0 to 0.
        If Convert.ToInt32(nudTNCPort.Value) <> 0 Then
            ' Grows the array when the port number exceeds its length. Example: Value 2 with
            ' length 1 sets upper bound 1, so slot 1 exists before it is read.
            If stcPortProperties.Length < nudTNCPort.Value Then
                ReDim Preserve stcPortProperties(nudTNCPort.Value - 1S)
            End If
            objSOLRITRAPacketProperties.GetPortProperties(stcPortProperties(nudTNCPort.Value - 1S), Convert.ToInt32(nudTNCPort.Value))
            UpdatePortControls(Convert.ToInt32(nudTNCPort.Value))
        End If
    End Sub

    ''' <summary>
    ''' Converts the current control values into the slot for the selected port, index Value minus
    ''' 1, and saves that slot only if the callsign check passes.
    ''' </summary>
    Private Sub UpdatePortParameters()
        Dim intPort As Integer = nudTNCPort.Value - 1S
        With stcPortProperties(intPort)
            ' Assign control values to corresponding property values
            .AntennaDirection = cmbDirection.Text
            ' "OMNI" is stored as "000"; UpdatePortControls maps "000" back to "OMNI".
            If .AntennaDirection = "OMNI" Then .AntennaDirection = "000"
            .AntennaGain = nudAntGain.Value
            ' The "0" prefix lets an empty box parse as 0. AllowDecimalPoint rejects signs and
            ' thousands separators. CInt rounds half to even, so 12.5 feet is stored as 12.
            .AntHgt = CInt(Double.Parse("0" & txtAntHgt.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint))
            .Callsign = txtCallsign.Text.Trim.ToUpper
            ' The text is in MHz and the stored value in Hz: "146.52" becomes 146520000.
            .Frequency = 1000000 * Double.Parse("0" & txtFreq.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint)
            .OnAirBaud = CInt("0" & txtOnAirBaud.Text.Trim)
            .Vara = False
            .PortEnabled = chkEnablePort.Checked
            .Power = CInt(Double.Parse("0" & txtPwr.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint))
            .SignOn = txtSignOn.Text.Trim
            .AutoOnly = chkAutoOnly.Checked
            .EnableDigipeat = chkEnableDigipeat.Checked
            .EnableBeacon = chkEnableBeacon.Checked
            'Call UpdatePortProperties following the code that validates the callsign)

            If CheckCallsignExists(.Callsign) = False Then
                MsgBox("Error: The callsign " & .Callsign & " is not registered with the Winlink system.")
                ' The stored port is read back, so the channel registered below is the saved one.
                objSOLRITRAPacketProperties.GetPortProperties(stcPortProperties(intPort), intPort + 1)
                Exit Sub
            End If
            objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intPort), intPort + 1)
        End With

    End Sub



    ''' <summary>
    ''' NumberOfPorts is taken from the spinner's Maximum, which the type handlers set from the
    ''' table's intMax.
    ''' </summary>
    Private Sub UpdateTNCParameters()
        ' Assign control values to corresponding property values
        With stcTNCProperties
            .NumberOfPorts = nudTNCPort.Maximum
            .SerialBaudRate = cmbTNCBaudRate.Text
            .SerialPort = cmbTNCSerialPort.Text
            .TNCConfigFile = txtTNCConfigurationFile.Text.Trim
            .TNCType = cmbTNCtype.Text
            .LogInitialization = chkEnablePktLog.Checked
        End With
        ' Hands the filled structure to the shared properties object, which is the only place the
        ' TNC settings are saved.
        objSOLRITRAPacketProperties.UpdateTNCproperties(stcTNCProperties)
    End Sub

    ''' <summary>
    ''' Copies the stored TNC settings into the controls. Maximum is set first so a later port value
    ''' fits the range.
    ''' </summary>
    Private Sub UpdateTNCControls()
        With stcTNCProperties
            nudTNCPort.Maximum = .NumberOfPorts
            UpdateLabel("Number of TNC ports: " & .NumberOfPorts.ToString, "")

            cmbTNCSerialPort.Text = .SerialPort
            txtTNCConfigurationFile.Text = .TNCConfigFile
            ' Worked out before the type text is set, because setting that text can run the
            ' type-change handler, which resets this flag itself.
            blnIsKISSTNC = Globals.IsKissTNC(.TNCType)
            cmbTNCtype.Text = .TNCType
            cmbTNCBaudRate.Text = .SerialBaudRate
            chkEnablePktLog.Checked = .LogInitialization
        End With
        gbBeacon.Visible = blnIsKISSTNC
    End Sub

    ''' <summary>
    ''' Copies one stored port into the controls; intPortNo is the 1-based port number.
    ''' </summary>
    Private Sub UpdatePortControls(ByVal intPortNo As Integer)

        If cmbTNCtype.Text = strNoTNC Then
            chkEnablePort.Checked = False
        End If

        ' The KAM/+ and KAMXL have only port 2, so any other request is redirected to index 1.
        If cmbTNCtype.Text = "KAM/+" Or cmbTNCtype.Text = "KAMXL" Then
            intPortNo = 2
        End If

        Try
            ' An index past the array end, or a stored value outside a control's range, raises an
            ' exception; the Catch shows the message and leaves the rest of the controls
            ' unchanged.
            With stcPortProperties(intPortNo - 1)
                ' Assign property values to corresponding control values
                If .AntennaDirection = "000" Then
                    cmbDirection.Text = "OMNI"
                Else
                    cmbDirection.Text = .AntennaDirection
                End If
                nudAntGain.Value = .AntennaGain
                txtAntHgt.Text = .AntHgt.ToString
                txtCallsign.Text = .Callsign
                ' Converts Hz to MHz with 3 to 7 decimals: 146520000 is shown as "146.520".
                txtFreq.Text = Format(.Frequency / 1000000, "###0.000###")
                txtOnAirBaud.Text = .OnAirBaud.ToString
                chkEnablePort.Checked = .PortEnabled
                txtPwr.Text = .Power.ToString
                txtSignOn.Text = .SignOn
                chkAutoOnly.Checked = .AutoOnly
                ' The beacon and digipeat boxes are loaded only when the cached KISS flag matches
                ' the current type; otherwise they keep their current state.
                If blnIsKISSTNC = Globals.IsKissTNC(cmbTNCtype.Text) Then
                    chkEnableBeacon.Checked = .EnableBeacon
                    chkEnableDigipeat.Checked = .EnableDigipeat
                End If
            End With
            gbBeacon.Visible = blnIsKISSTNC
        Catch
            MsgBox("[UpdatePortControls] " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when the user commits a pick, not when the text is set in code. It rebuilds the
    ''' baud list for the model family and points the configuration file at the model's sample file.
    ''' </summary>
    Private Sub cmbTNCtype_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbTNCtype.SelectionChangeCommitted
        Dim strAPS As String

        blnIsKISSTNC = False
        cmbTNCBaudRate.Items.Clear()
        ' PTC-II models get only the fast rates, 38400 to 115200, and default to 38400.
        If cmbTNCtype.Text.StartsWith("PTC-II") Then
            cmbTNCBaudRate.Items.Add("38400")
            cmbTNCBaudRate.Items.Add("57600")
            cmbTNCBaudRate.Items.Add("115200")
            cmbTNCBaudRate.Text = "38400"
        ElseIf cmbTNCtype.Text.StartsWith("SCS Tracker") Then
            cmbTNCBaudRate.Items.Add("38400")
            cmbTNCBaudRate.Items.Add("115200")
            cmbTNCBaudRate.Text = "38400"
        Else
            cmbTNCBaudRate.Items.Add("4800")
            cmbTNCBaudRate.Items.Add("9600")
            cmbTNCBaudRate.Items.Add("19200")
            cmbTNCBaudRate.Items.Add("38400")
            cmbTNCBaudRate.Items.Add("57600")
            cmbTNCBaudRate.Items.Add("115200")
            cmbTNCBaudRate.Text = "9600"
        End If


        Dim info As TNCInfo = GetTncInfo(cmbTNCtype.Text)
        If info IsNot Nothing Then
            strAPS = strDataDirectory & info.strAPSFile
            ' Here the array gets intMax slots (upper bound intMax minus 1), matching the sizing
            ' in btnUpdate_Click.
            ReDim Preserve stcPortProperties(info.intMax - 1)
        Else
            ' An unknown type stops here, after the baud list has already been rebuilt, and leaves
            ' the configuration path unchanged.
            MsgBox("[UpdatePortControls] Unexpected TNC Type: " & cmbTNCtype.Text)
            Exit Sub
        End If

        blnIsKISSTNC = Globals.IsKissTNC(cmbTNCtype.Text)
        EnableKISSmodem()

        gbBeacon.Visible = blnIsKISSTNC
        txtTNCConfigurationFile.Text = strAPS
        ' The new sample path goes straight into the stored structure as well as the text box, but
        ' it is saved to disk only by UpdateTNCParameters.
        stcTNCProperties.TNCConfigFile = strAPS
        blnTNCTypeChange = True
    End Sub

    Public Delegate Sub SetLabelStatusCallback(ByVal txtLabelText As String, ByVal txtGroupText As String)

    Public Sub UpdateLabel(ByVal txtLabelText As String, ByVal txtGroupText As String)
    End Sub

    ''' <summary>
    ''' Returns True only for a plain decimal number within LowLimit and HighLimit, both ends
    ''' included.
    ''' </summary>
    Private Function WithinLimits(ByVal TestValue As String,
                                  ByVal HighLimit As Double,
                                  ByVal LowLimit As Double) _
                             As Boolean
        Dim NewNumber As Double

        ' An empty or Nothing string fails before any parsing is tried.
        If TestValue = Nothing Then Return False
        If Not IsNumeric(TestValue) Then Return False
        Try
            ' IsNumeric accepts forms such as "-5" or "1,200", but parsing with AllowDecimalPoint
            ' alone throws on them, so the Catch returns False.
            NewNumber = Double.Parse(TestValue, System.Globalization.NumberStyles.AllowDecimalPoint)
            If NewNumber > HighLimit Then Return False
            If NewNumber < LowLimit Then Return False
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The beacon dialog gets a reference back to this form through dlgDirect, is shown modally and
    ''' is disposed once it closes.
    ''' </summary>
    Private Sub btnConfigBeacon_Click(sender As Object, e As EventArgs) Handles btnConfigBeacon.Click
        Dim objDlg As New DialogBeaconSetup
        objDlg.dlgDirect = Me
        objDlg.ShowDialog()
        objDlg.Dispose()
    End Sub

#End Region

    Private Sub chkKISSmodemEnable_CheckedChanged(sender As Object, e As EventArgs) Handles chkKISSmodemEnable.CheckedChanged
        EnableKISSmodem()
    End Sub

    ''' <summary>
    ''' Only fills the text box; the chosen program path is written to the INI file when Update is
    ''' pressed.
    ''' </summary>
    Private Sub btnKISSmodemBrowse_Click(sender As Object, e As EventArgs) Handles btnKISSmodemBrowse.Click
        Dim objFD = New OpenFileDialog()
        objFD.Title = "Please select the KISS interface program"
        objFD.DefaultExt = ".exe"
        objFD.Filter = "exe files (*.exe)|*.exe|All files (*.*)|*.*"
        objFD.FilterIndex = 1
        If objFD.ShowDialog() = DialogResult.OK Then
            txtKISSmodem.Text = objFD.FileName
        End If
    End Sub

End Class
