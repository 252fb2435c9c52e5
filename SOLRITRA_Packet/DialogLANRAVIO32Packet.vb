' Configures a LANRAVIO32 TNC and its ports in a Windows Forms dialog. On load, UpdateTNCControls
' reads the port count from LANRAVIOGlobals, adds one extra entry for network (L4) connections,
' and sizes both the port-name list and Globals.stcPortProperties to match; UpdatePortControls
' then shows one port's entry. Picking a port in nudTNCPort sets intPortIndex, which every later
' read and save uses. Update validates the controls, writes the TNC and port settings to Globals
' and objSOLRITRAPacketProperties, and re-registers the channel remotely. Option Compare Text
' makes = and <> string tests here case-insensitive, so "omni" matches "OMNI".
Option Compare Text
Public Class DialogLANRAVIO32Packet
    Private blnTNCTypeChange As Boolean

    Private strLANRAVIOPortProperties() As String
    Private bytTCPData() As Byte
    Private intPortIndex As Integer ' This is the index of the LANRAVIOPort currently being configured (0 based)
    Private Sub GroupBox2_Enter(sender As Object, e As EventArgs) Handles GroupBox2.Enter

    End Sub

    ''' <summary>
    ''' Load only delegates to InitializeControls, so every control is filled before the dialog is
    ''' first shown.
    ''' </summary>
    Private Sub PacketChannels_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '-- General software related initializations
        InitializeControls()

    End Sub
    Private Sub PacketChannels_UnLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub
#Region "Configure Dialog Methods"

    ''' <summary>
    ''' UpdateTNCControls must run before UpdatePortControls(0), because it sizes stcPortProperties
    ''' to the port count; the port entry can only be shown once that array exists.
    ''' </summary>
    Private Sub InitializeControls()

        Me.Focus()

        UpdateTNCControls()

        UpdatePortControls(0)

        ' Setting Value can raise nudTNCPort_ValueChanged, and that handler ignores its first
        ' call, so this startup change does not reload port 1.
        nudTNCPort.Minimum = 1
        nudTNCPort.Value = 1

        GetLANRAVIOPortProperties()

    End Sub


    ''' <summary>
    ''' Checks run in order. The first failure shows a message, focuses the bad control and leaves
    ''' without saving anything.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpdate.Click

        '-- Check if dialog entries are valid
        If Not WithinLimits(txtSessions.Text, 63, 1) Then
            MsgBox("Sessions must be an integer between 1 and 63")
            txtSessions.Focus()
            Exit Sub
        End If

        If chkBeacon.Checked Then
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

        If chkEnablePort.Checked Then

            ' The last index is the network (L4) entry, which has no radio, so frequency, power,
            ' antenna, baud and direction are checked only for real ports. With 3 ports, index 2
            ' skips these checks.
            If intPortIndex <> Globals.stcTNCProperties.NumberOfPorts - 1 Then
                If Not WithinLimits(txtFreq.Text, intMaxFrequencyMHz, 1) Then
                    MsgBox("Frequency must be numeric, from 1 to " & intMaxFrequencyMHz & " MHz.")
                    txtFreq.Focus()
                    Exit Sub
                End If

                ' Power may be any number from 0.1 to 1000, fractions included.
                If Not WithinLimits(txtPwr.Text, 1000, 0.1) Then
                    MsgBox("Power must must be numeric in Watts.")
                    txtPwr.Focus()
                    Exit Sub
                End If

                If Not WithinLimits(txtAntHgt.Text, 20000, 0) Then
                    MsgBox("Antenna Height must be numeric in Feet AGL 0 to 20000")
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
            End If

            If txtSignOn.Text.Length > 80 Then
                MsgBox("Sign on message must be 80 characters or less.")
                txtSignOn.Focus()
                Exit Sub
            End If

            ' Or evaluates both tests; either bracket anywhere in the text rejects it.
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

        ' Resizes the port array to the selector's port count while keeping existing entries, so
        ' intPortIndex stays a valid index during the save.
        ReDim Preserve Globals.stcPortProperties(nudTNCPort.Maximum - 1)
        ' Both buttons stay disabled while the save and the remote calls run, so the dialog cannot
        ' be closed or saved twice midway.
        btnUpdate.Enabled = False
        btnClose.Enabled = False
        '-- Update to database and registry
        Globals.RemoveSOLRITRAChannelOnWLWMaster(nudTNCPort.Value - 1)
        UpdateTNCParameters()
        UpdatePortParameters()
        ' A failed re-add does not undo anything; the local save has already happened.
        If Not Globals.AddSOLRITRAChannelOnWLWMaster(nudTNCPort.Value - 1) Then
            MsgBox("Unable to update channel data on the Winlink Web database." & vbCr & vbCr _
                & "Any changes will take effect locally but you should update this channel again" & vbCr _
                & "when Internet and the Winlink Web server are available.",
                MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "Database Update Failed")
        End If


        Globals.blnChannelReportNeeded = True
        ' Reloads the controls from the stored state, so the user sees the values as saved,
        ' including any entry that was rolled back.
        UpdateTNCControls()
        UpdatePortControls(intPortIndex)
        btnUpdate.Enabled = True
        btnClose.Enabled = True
        btnClose.Focus()


    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click


        ' Clears the main form's TCP event box before this dialog closes.
        Main.rtfTCPEvents.Clear()
        Me.Close()

    End Sub

    Private Sub btnHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim strHelpFilePath As String

        Try
            ' The help file is expected next to the executable; any failure is shown and logged,
            ' not raised.
            strHelpFilePath = Globals.strExecutionDirectory & "\" & "SOLRITRA Packet.chm"

            Help.ShowHelp(Me, strHelpFilePath, HelpNavigator.Topic, "html\hs15.htm")

        Catch
            MsgBox(Err.Description)
            Logs.WriteException("[PacketChannels.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub

#End Region


#Region "Database Read/Write"

    ''' <summary>
    ''' Copies the controls into stcPortProperties(intPortIndex). A parse failure or an unknown
    ''' callsign reloads that entry from storage, which drops the edits, and exits without saving.
    ''' Only when both checks pass is the entry saved, under the 1-based port number intPortIndex +
    ''' 1.
    ''' </summary>
    Private Sub UpdatePortParameters()
        '-- Updates Port Properties and Beacon from the Channel Controls

        With Globals.stcPortProperties(intPortIndex)
            Try
                .AntennaDirection = cmbDirection.Text
                ' "OMNI" is stored as "000"; UpdatePortControls turns "000" back into "OMNI".
                If .AntennaDirection = "OMNI" Then .AntennaDirection = "000"
                .AntennaGain = CType(nudAntGain.Value, Integer)

                ' The "0" prefix makes an empty box parse as 0, so "12.5" parses as "012.5".
                ' AllowDecimalPoint rejects signs, so "-5" throws and lands in the Catch.
                .AntHgt = Double.Parse("0" & txtAntHgt.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint)
                .BeaconDestination = txtBeaconDestination.Text.Trim
                .BeaconInterval = CType(nudBeaconInterval.Value, Integer)
                .BeaconPath = txtBeaconPath.Text.Trim
                .BeaconText = txtBeaconTxt.Text.Trim
                .Callsign = txtLANRAVIOCallsign.Text.Trim.ToUpper()
                .EnableBeacon = chkBeacon.Checked
                ' Converts MHz to Hz: "145.05" gives 145050000. Anything above about 2147 MHz
                ' overflows Integer and is caught below.
                .Frequency = CType(1000000 * Double.Parse("0" & txtFreq.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint), Integer)
                ' The "0" prefix turns an empty box into "0" instead of an empty value.
                .OnAirBaud = "0" & txtOnAirBaud.Text.Trim
                .Vara = False
                .PacketLength = CType(nudPacLen.Value, Integer)
                .PortEnabled = chkEnablePort.Checked
                .Power = Double.Parse("0" & txtPwr.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint)
                .SignOn = txtSignOn.Text.Trim
                .MaxStreams = CType(nudMaxStreams.Value, Integer)


            Catch
                MsgBox("Some numeric parameter was invalid (" & Err.Description & ")")
                Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)
                Exit Sub
            End Try
            '-- Check if the callsign is registered with Winlink Server
            If Not Globals.CheckCallsignExists(.Callsign) Then
                MsgBox("Error: The callsign " & .Callsign & " is not registered with the Winlink system.")
                Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)
                Exit Sub
            End If

            Globals.objSOLRITRAPacketProperties.UpdatePortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)

        End With
    End Sub

    ''' <summary>
    ''' Fixes the TNC type and copies the session count, application number and callsign before
    ''' saving. NumberOfPorts comes from the label text that UpdateLabel last set.
    ''' </summary>
    Private Sub UpdateTNCParameters()

        With Globals.stcTNCProperties
            .TNCType = "LANRAVIO32"

            .AGWCallsign = txtLANRAVIOCallsign.Text.Trim.ToUpper
            .LANRAVIOSessions = "0" & txtSessions.Text.Trim
            .LANRAVIOApplMask = CType(nudApplNum.Value, Integer)
            .NumberOfPorts = lblPortCount.Text
            Globals.objSOLRITRAPacketProperties.UpdateTNCproperties(Globals.stcTNCProperties)

        End With

    End Sub

    ''' <summary>
    ''' With NumberOfPorts = 3, indexes 0 and 1 are queried as ports 1 and 2, and index 2 gets the
    ''' network name. The selector's maximum and stcPortProperties are then sized to the same count.
    ''' </summary>
    Private Sub GetLANRAVIOPortProperties()
        ' Simply Gets the Device Name for Each LANRAVIO32 Port
        ' So that the right name appears on the configuration dialog

        Dim strDeviceName As String
        Dim intI As Integer

        Try
            intI = Globals.stcTNCProperties.NumberOfPorts

            ' A 20-space buffer is handed to GetPortDescription to fill; RTrim strips the unused
            ' padding.
            strDeviceName = Space(20)

            ReDim strLANRAVIOPortProperties(intI - 1)
            ' Real ports occupy indexes 0 to count-2. If the description call throws, the default
            ' "LANRAVIO32 Port n" name is kept.
            For intC As Integer = 0 To intI - 2
                strLANRAVIOPortProperties(intC) = "LANRAVIO32 Port " & intC + 1
                Try
                    LANRAVIOGlobals.GetPortDescription(intC + 1, strDeviceName)
                    strLANRAVIOPortProperties(intC) = RTrim(strDeviceName)
                Catch ex As Exception

                End Try
            Next

            strLANRAVIOPortProperties(intI - 1) = "Network (L4) Connections "
            txtPortName.Text = strLANRAVIOPortProperties(0)
            nudTNCPort.Value = 1
            nudTNCPort.Maximum = intI
            Globals.stcTNCProperties.NumberOfPorts = intI

            ReDim Preserve Globals.stcPortProperties(intI - 1)

            ' Update is enabled only when at least one port entry exists.
            btnUpdate.Enabled = intI > 0
            UpdateLabel(intI.ToString)
        Catch
            Logs.WriteException("[DialogLANRAVIO32Packet.GetLANRAVIOPortProperties] " & Err.Description, True)

        End Try

    End Sub
#End Region

#Region "User Interface"

    ''' <summary>
    ''' Loads the session count and application number, then sets the port count to the LANRAVIO32
    ''' port count plus one for the network entry. For example, 2 radio ports gives 3. Setting
    ''' nudApplNum also raises its ValueChanged, which fills the callsign box.
    ''' </summary>
    Private Sub UpdateTNCControls()

        With Globals.stcTNCProperties


            txtSessions.Text = .LANRAVIOSessions.ToString

            ' An application number outside the control's range throws; it is ignored and the
            ' control keeps its previous value.
            Try
                nudApplNum.Value = .LANRAVIOApplMask
            Catch ex As Exception
            End Try


            nudTNCPort.Maximum = LANRAVIOGlobals.GetNumberofPorts() + 1
            .NumberOfPorts = LANRAVIOGlobals.GetNumberofPorts() + 1
            UpdateLabel(.NumberOfPorts.ToString)
            GetLANRAVIOPortProperties()

        End With
    End Sub

    ''' <summary>
    ''' The parameter hides the intPortIndex field, so this shows any given index without changing
    ''' the current selection. Nothing happens while stcPortProperties is still empty.
    ''' </summary>
    Private Sub UpdatePortControls(ByVal intPortIndex As Integer)
        If Globals.stcPortProperties.Length <> 0 Then
            Try
                With Globals.stcPortProperties(intPortIndex)
                    If (.AntennaDirection = "000") Then
                        cmbDirection.Text = "OMNI"
                    Else
                        cmbDirection.Text = .AntennaDirection
                    End If
                    ' Math.Max lifts low stored values to each control's minimum. A value above a
                    ' control's maximum still throws and is reported by the Catch.
                    nudAntGain.Value = Math.Max(0, .AntennaGain)

                    txtAntHgt.Text = .AntHgt.ToString
                    txtBeaconDestination.Text = .BeaconDestination
                    ' A beacon interval below 10 is replaced by 20 in the stored entry itself, not
                    ' just on screen.
                    If .BeaconInterval < 10 Then
                        .BeaconInterval = 20
                    End If
                    nudBeaconInterval.Value = Math.Max(10, .BeaconInterval)
                    txtBeaconPath.Text = .BeaconPath
                    txtBeaconTxt.Text = .BeaconText
                    chkBeacon.Checked = .EnableBeacon
                    ' Converts Hz back to MHz with at least three decimals: 145050000 shows as
                    ' "145.050".
                    txtFreq.Text = Format(.Frequency / 1000000, "###0.000###")
                    txtOnAirBaud.Text = .OnAirBaud.ToString
                    nudPacLen.Value = Math.Max(32, .PacketLength)

                    chkEnablePort.Checked = .PortEnabled
                    txtPwr.Text = .Power.ToString
                    txtSignOn.Text = .SignOn

                    nudMaxStreams.Value = .MaxStreams

                    ' Beacon settings are hidden for the network (L4) entry.
                    If intPortIndex = Globals.stcTNCProperties.NumberOfPorts - 1 Then
                        BeaconGroupBox.Visible = False
                    Else
                        BeaconGroupBox.Visible = True
                    End If
                End With

            Catch
                MsgBox("[UpdatePortControls] " & Err.Description)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Both limits are inclusive: "63" passes with limits 63 and 1, and "64" fails. Text that
    ''' IsNumeric accepts but the decimal-only parse rejects, such as "-1", throws and returns
    ''' False. Fractions pass, so "1.5" is accepted.
    ''' </summary>
    Private Function WithinLimits(ByVal TestValue As String, ByVal HighLimit As Double, ByVal LowLimit As Double) As Boolean
        '-- Check if string testvalue is numeric and falls within LowLimit <= TestValue <= HighLimit
        Try
            If Not IsNumeric(TestValue) Then
                WithinLimits = False
                Return WithinLimits
            End If

            Dim dblTestValue As Double = Double.Parse(TestValue, System.Globalization.NumberStyles.AllowDecimalPoint)
            If (dblTestValue > HighLimit) Then
                WithinLimits = False
                Return WithinLimits
            End If

            If (dblTestValue < LowLimit) Then
                WithinLimits = False
                Return WithinLimits
            End If

            WithinLimits = True

        Catch
            WithinLimits = False
        End Try
    End Function

#End Region


    Delegate Sub SetLabelStatusCallback(ByVal txtLabelText As String)

    ''' <summary>
    ''' Called from a non-UI thread, it re-invokes itself on the UI thread and ignores failures
    ''' there. Empty text never overwrites the label.
    ''' </summary>
    Sub UpdateLabel(ByVal txtLabelText As String)
        If lblPortCount.InvokeRequired Then
            Dim d As New SetLabelStatusCallback(AddressOf UpdateLabel)
            Try

                Me.Invoke(d, New Object() {txtLabelText})

            Catch
            End Try
        Else
            If txtLabelText <> "" Then
                lblPortCount.Text = txtLabelText
            End If
        End If
    End Sub

#Region " GUI ControlChange Events"

    ''' <summary>
    ''' The Static flag ignores only the first value change, the one raised during startup. Every
    ''' later change sets intPortIndex, reloads that port from storage and refreshes the controls.
    ''' </summary>
    Private Sub nudTNCPort_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles nudTNCPort.ValueChanged
        Static blnFirstTime As Boolean = False

        Try

            '-- This sub should not be executed on the initial load event
            If Not blnFirstTime Then
                blnFirstTime = True
                Exit Sub
            End If

            intPortIndex = CType(nudTNCPort.Value - 1, Integer)
            '-- If the dialog hasn't finished loading (letting stcPortProperties
            '-- grow to its final length, don't update until it has finished.
            If Globals.stcPortProperties.Length > intPortIndex Then
                txtPortName.Text = strLANRAVIOPortProperties(intPortIndex)
            End If

            Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)
            UpdatePortControls(intPortIndex)
        Catch ex As Exception
            Logs.WriteException("[DialogLANRAVIOPacket.nudTNCPort_ValueChanged] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Fills a 9-space buffer with the callsign for the chosen application number. If that call
    ''' throws, the site's base callsign is used instead; Trim strips the padding.
    ''' </summary>
    Private Sub nudApplNum_ValueChanged(sender As Object, e As EventArgs) Handles nudApplNum.ValueChanged
        Dim Call32 As String = "         "

        Try
            LANRAVIOGlobals.GetApplCallVB(nudApplNum.Value, Call32)
        Catch ex As Exception
            Call32 = Globals.stcSiteProperties.BaseCall
        End Try
        txtLANRAVIOCallsign.Text = Call32.Trim
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            Dim call32 As String = "          "
            ' A probe call whose result is discarded. It only detects a LANRAVIO32 build that lacks
            ' this function.
            LANRAVIOGlobals.GetApplCallVB(1, call32)
        Catch ex As Exception
            ' The dialog still opens after this message.
            MsgBox("LANRAVIO32 Version is too old or unavailable - Please upgrade to at least Version 4.10f", MsgBoxStyle.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the remote ports dialog modally; this dialog waits until it closes.
    ''' </summary>
    Private Sub BtnDefineRemotePorts_Click(sender As Object, e As EventArgs) Handles BtnDefineRemotePorts.Click
        Dim objRemotePorts As DialogLANRAVIO32RemotePacketPorts = New DialogLANRAVIO32RemotePacketPorts
        objRemotePorts.ShowDialog()
    End Sub
#End Region

End Class
