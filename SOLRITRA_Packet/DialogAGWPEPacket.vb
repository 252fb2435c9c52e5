Option Compare Text
Option Explicit On

#Region " Imports "

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text

#End Region

''' <summary>
''' Edits one shared engine record (Globals.stcTNCProperties) and one record per radio port in
''' Globals.stcPortProperties. Port discovery either reads the local engine's INI files or queries a
''' remote engine over TCP. Both paths end by setting the port count label, the spinner range and
''' whether Update is allowed.
''' </summary>
Public Class DialogAGWPEPacket

#Region " Variable Declarations/Instantiations "

    ''' <summary>
    ''' Every frame exchanged with the packet engine starts with this fixed-size header; byte 4
    ''' holds the frame kind and bytes 28 to 31 the payload length, as both the send and receive
    ''' code below assume.
    ''' </summary>
    Private Const intAGWHeaderLength As Integer = 36
    ''' <summary>
    ''' Upper bound for a whole buffered frame, header included; the receive buffer is never allowed
    ''' to grow past it, so a peer that announces or sends more is disconnected instead of filling
    ''' memory.
    ''' </summary>
    Private Const intMaxRemoteAGWFrameLength As Integer = 1048576
    ''' <summary>
    ''' Largest port count accepted from a remote port report; a higher count is treated as a
    ''' malformed reply.
    ''' </summary>
    Private Const intMaxRemoteAGWPortCount As Integer = 256

    Private blnTNCTypeChange As Boolean
    ''' <summary>
    ''' One display description per discovered port, indexed by port number minus one and shown in
    ''' the read-only port name box.
    ''' </summary>
    Private strAGWPortProperties() As String
    ''' <summary>
    ''' Receive buffer that accumulates TCP chunks across OnDataIn calls until a complete header
    ''' plus payload is present; it is emptied after each processed or rejected frame and before
    ''' each new request.
    ''' </summary>
    Private bytTCPData() As Byte
    ''' <summary>
    ''' Zero-based index of the port being edited, shared by the display and save routines; it must
    ''' be below the length of Globals.stcPortProperties before that array is indexed.
    ''' </summary>
    Private intPortIndex As Integer

    ''' <summary>
    ''' Lets UpdateLabel re-enter itself on the UI thread when it is called from a socket event.
    ''' </summary>
    Public Delegate Sub SetLabelStatusCallback(ByVal txtLabelText As String)
    ''' <summary>
    ''' Same role as the label callback, for the refresh button's state and colour.
    ''' </summary>
    Public Delegate Sub SetBtnPortRefreshStatusCallback(ByVal blnEnableStatus As Boolean, ByVal BackColor As Color)

#End Region

#Region "GUI Sizing and Location Functions"

    Private Sub Special()

        If txtAGWIPAdd.Text.ToUpper <> "LOCALHOST" And txtAGWIPAdd.Text.ToUpper <> "" Then
            chkAGWPERemote.Enabled = False
            txtAGWID.Enabled = False
            txtAGWPassword.Enabled = False
        Else
            chkAGWPERemote.Enabled = True
            txtAGWID.Enabled = True
            txtAGWPassword.Enabled = True
        End If

    End Sub
#End Region

#Region "Form Load"

    Private Sub PacketChannels_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        InitializeControls()

    End Sub
    Private Sub InitializeControls()

        Me.Focus()
        lblAGWID.Enabled = False
        txtAGWID.Enabled = False
        lblAGWPassword.Enabled = False
        txtAGWPassword.Enabled = False
        btnPortRefresh.Enabled = False

        'Allow changes to TNC type from AGW only when AGWpacket engine is offline
        UpdateTNCControls()
        ' Shows port 1 from whatever the global array already holds; it returns at once when the
        ' array is empty.
        UpdatePortControls(0)

        ' Setting Maximum from a zero port count in UpdateTNCControls also pulls Minimum down to
        ' 0, because NumericUpDown lowers Minimum to match a smaller Maximum; restoring Minimum to
        ' 1, which raises Maximum to 1 if needed, keeps port numbers one-based.
        nudTNCPort.Minimum = 1
        nudTNCPort.Value = 1

        ' Discovery runs last, after the stored settings are in the controls, because it reads the
        ' path, address and remote flag from those controls.
        GetAGWPortProperties()

    End Sub

#End Region

#Region "UPDATE Button"

    ''' <summary>
    ''' Validation stops at the first failing field and focuses it. Engine fields are always
    ''' checked, beacon fields only when the beacon is on, and radio fields only when the port is
    ''' enabled, so a disabled port can be saved with a blank frequency or power.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As System.Object, e As System.EventArgs) Handles btnUpdate.Click

        ' Perform validity checking on entries
        If Globals.IsValidCallsign(txtAGWCallsign.Text) = False Then
            MsgBox("A valid radio callsign is required.")
            txtAGWCallsign.Focus()
            Exit Sub
        End If

        ' WithinLimits is inclusive at both ends, so "1" passes and "0" fails.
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

        If chkAGWPERemote.Checked = False Then
            ' The path text is used as a directory prefix and has to end with a separator, as the
            ' Browse button leaves it, for the file name to be appended directly.
            If Not System.IO.File.Exists(txtAGWPath.Text & "AGWPE.INI") Then
                MsgBox("The Path to the Packet Engine is missing or not correct.")
                txtAGWPath.Focus()
                Exit Sub
            End If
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
            ' Limits are in MHz as typed: "145.05" passes, and "28.5" fails the 29 floor.
            If Not WithinLimits(txtFreq.Text, intMaxFrequencyMHz, 29) Then
                MsgBox("Frequency must be numeric, from 29 to " & intMaxFrequencyMHz & " MHz.")
                txtFreq.Focus()
                Exit Sub
            End If

            ' Fractional watts from 0.1 pass here, but the saved value is rounded to a whole
            ' number.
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
                MsgBox("Sign on message must be 80 characters or fewer.")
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

        ' Resizes the per-port array to the spinner's port count while keeping existing entries,
        ' so the selected index stays in range for the save below.
        ReDim Preserve Globals.stcPortProperties(CInt(nudTNCPort.Maximum - 1))

        ' Every exit below this point re-enables both buttons, including the early one when the
        ' engine record cannot be stored.
        btnUpdate.Enabled = False
        btnClose.Enabled = False

        ' Update parameter storage - TNC first
        If Not UpdateTNCParameters() Then
            ' The engine record is saved first; if the store refuses it, nothing further runs, so
            ' the port data and the network registration stay as they were.
            btnUpdate.Enabled = True
            btnClose.Enabled = True
            MsgBox("SOLRITRA Packet could not save the AGWPE settings. No plaintext password was stored, and the channel registration was not changed. See the exception log for details.",
                   vbExclamation, "AGWPE Settings Not Saved")
            Exit Sub
        End If

        ' The channel registration is withdrawn before the port record is rewritten and added
        ' again afterwards, so the network copy carries the new values; a failed re-registration
        ' only warns, and the local save stands.
        Globals.RemoveSOLRITRAChannelOnWLWMaster(CInt(nudTNCPort.Value - 1))

        UpdatePortParameters() ' Port Parameters are stored within arrays tied to a particular port
        If Not Globals.AddSOLRITRAChannelOnWLWMaster(CInt(nudTNCPort.Value - 1)) Then
            MsgBox("Unable to update channel data on the Winlink Web database." & vbCr & vbCr & "Any changes will take effect locally but you should update this channel again" & vbCr & "when Internet and the Winlink Web server are available.", MsgBoxStyle.Information, "Database Update Failed")
        End If

        ' Signals elsewhere in the program that a channel report should be sent.
        Globals.blnChannelReportNeeded = True
        ' Reloads the engine controls from the record just saved, so the dialog shows what was
        ' stored.
        UpdateTNCControls()

        UpdatePortControls(intPortIndex) 'Display recently added port settings
        btnUpdate.Enabled = True
        btnClose.Enabled = True
        btnClose.Focus()

    End Sub
#End Region

#Region "CLOSE button"

    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click

        ' Clear the TCP event log before closing the form
        My.Forms.Main.rtfTCPEvents.Clear()

        'Restart the Packet Router with the new scan list.
        Close()

    End Sub

#End Region

#Region "HELP button"

    Private Sub btnHelp_Click(sender As System.Object, e As System.EventArgs) Handles btnHelp.Click

        Try
            ' The help file is expected in the execution directory; a missing file or topic is
            ' shown and logged instead of escaping the click handler.
            Help.ShowHelp(Me, Globals.strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Topic, "html\hs80.htm")

        Catch
            MsgBox(Err.Description)
            Logs.WriteException("[PacketChannels.btnHelp_Click] " & Err.Description, True)
        End Try

    End Sub

#End Region

#Region "Change Tab per selected TNC port"

    ''' <summary>
    ''' Keeps the display in step with the spinner: it picks the port description, reloads that
    ''' port's stored record into the global array and repaints the port controls.
    ''' </summary>
    Private Sub nudTNCPort_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudTNCPort.ValueChanged
        ' A Static local keeps its value across calls for this form instance, so only the first
        ' ValueChanged raised is ignored, whatever its source.
        Static blnInitializing As Boolean = True

        Try
            If blnInitializing Then
                blnInitializing = False
                Exit Sub
            End If

            ' The spinner shows one-based port numbers and the arrays are zero-based, so port 3
            ' maps to index 2.
            intPortIndex = CInt(nudTNCPort.Value) - 1
            If Not IsSelectedPortIndexValid() Then
                Exit Sub
            End If

            ' The description array can be shorter than the record array, for example after it is
            ' cleared while a remote query is pending, so it is checked separately.
            If Not strAGWPortProperties Is Nothing AndAlso strAGWPortProperties.Length > intPortIndex Then
                txtPortName.Text = strAGWPortProperties(intPortIndex)
            End If

            ' The store addresses ports by one-based number.
            Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)

            'Update checkboxes, etc. for selected port.
            UpdatePortControls(intPortIndex)

        Catch
            Logs.WriteException("[DialogAGWPacket.nudTNCPort_ValueChanged] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' True only when intPortIndex addresses an existing record; with an empty port array, every
    ''' index fails.
    ''' </summary>
    Private Function IsSelectedPortIndexValid() As Boolean

        Return intPortIndex >= 0 AndAlso intPortIndex < Globals.stcPortProperties.Length

    End Function

#End Region

#Region "CheckMark changes"

    Private Sub chkAGWPERemote_CheckedChanged(sender As Object, e As EventArgs) Handles chkAGWPERemote.CheckedChanged

        ' Switching back to local mode reruns local discovery at once. Switching to remote only
        ' enables the login fields and the refresh button, so the query waits for the operator.
        If Not chkAGWPERemote.Checked Then
            lblAGWID.Enabled = False
            txtAGWID.Enabled = False
            lblAGWPassword.Enabled = False
            txtAGWPassword.Enabled = False
            btnPortRefresh.Enabled = False
            txtAGWPath.Enabled = True
            btnAGWBrowse.Enabled = True
            GetAGWPortProperties()
        Else

            'Activate controls for managing local and remote logins
            lblAGWID.Enabled = True
            txtAGWID.Enabled = True
            lblAGWPassword.Enabled = True
            txtAGWPassword.Enabled = True
            btnPortRefresh.Enabled = True
            txtAGWPath.Enabled = False
            btnAGWBrowse.Enabled = False

        End If

    End Sub

    Private Sub chkBeacon_CheckedChanged(sender As Object, e As EventArgs) Handles chkBeacon.CheckedChanged

        ' The beacon detail fields are editable only while the beacon is on; their contents are
        ' kept when it is turned off.
        txtBeaconDestination.Enabled = chkBeacon.Checked
        txtBeaconPath.Enabled = chkBeacon.Checked
        nudBeaconInterval.Enabled = chkBeacon.Checked
        txtBeaconTxt.Enabled = chkBeacon.Checked

    End Sub

#End Region

#Region "Update Parameters for AGWpacket Engine Networking"

    ''' <summary>
    ''' Copies every port control into the selected global record and then persists it. Any exit
    ''' before the final store call leaves the stored settings unchanged.
    ''' </summary>
    Private Sub UpdatePortParameters()

        If Not IsSelectedPortIndexValid() Then
            MsgBox("No valid AGWPE or PEpro port is selected. Refresh port information and select a configured port before updating.",
                   vbInformation, "No AGWPE/PEpro Port Selected")
            Exit Sub
        End If

        'Store the new TNC session parameters to the properties table for the selected port
        Try
            With Globals.stcPortProperties(intPortIndex)
                .AntennaDirection = cmbDirection.Text
                ' "OMNI" is stored as "000" and turned back into OMNI by UpdatePortControls; under
                ' Option Compare Text this test also matches other letter cases.
                If .AntennaDirection = "OMNI" Then .AntennaDirection = "000"
                .AntennaGain = CInt(nudAntGain.Value)
                ' The "0" prefix makes empty text parse as 0 and turns ".5" into "0.5".
                .AntHgt = CInt(Globals.ConvertStringToDouble("0" & txtAntHgt.Text.Trim))
                .BeaconDestination = txtBeaconDestination.Text.Trim
                .BeaconInterval = CInt(nudBeaconInterval.Value)
                .BeaconPath = txtBeaconPath.Text.Trim
                .BeaconText = txtBeaconTxt.Text.Trim
                .Callsign = txtAGWCallsign.Text.Trim.ToUpper
                .EnableBeacon = chkBeacon.Checked
                ' Frequency is kept in whole hertz, so "145.05" becomes 145050000.
                .Frequency = CInt(1000000 * Globals.ConvertStringToDouble("0" & txtFreq.Text.Trim))
                .MaxFrames = CInt(nudMaxFrames.Value)
                ' "1200" becomes "01200", which parses as 1200.
                .OnAirBaud = CInt("0" & txtOnAirBaud.Text.Trim)
                .Vara = False
                .PacketLength = CInt(nudPacLen.Value)
                .PortEnabled = chkEnablePort.Checked
                .Power = CInt(Globals.ConvertStringToDouble("0" & txtPwr.Text.Trim))
                .SignOn = txtSignOn.Text.Trim
                .MaxStreams = CInt(nudMaxStreams.Value)
                ' Check if callsign exists before trying to update the properties table records
                If Globals.CheckCallsignExists(.Callsign) = False Then
                    ' The in-memory record already holds the new values, so the stored port is
                    ' read back before leaving, and the store call below is skipped.
                    Dim strCall As String = "Error: The callsign " & .Callsign & " is not registered with the Winlink system."
                    MsgBox(strCall)
                    Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)
                    Exit Sub
                End If
            End With

        Catch ex As Exception
            ' Conversion failures such as a CInt overflow land here, read the stored port back
            ' and skip the store call.
            MessageBox.Show("Exception parsing parameters: " & ex.Message)
            Globals.objSOLRITRAPacketProperties.GetPortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)
            Exit Sub

        End Try
        Try
            Globals.objSOLRITRAPacketProperties.UpdatePortProperties(Globals.stcPortProperties(intPortIndex), intPortIndex + 1)

        Catch ex As Exception
            MessageBox.Show("Exception -- Check port number " & ex.Message)
            Exit Sub

        End Try

    End Sub

    ''' <summary>
    ''' Returns the store's own success flag; btnUpdate_Click abandons the whole save when it is
    ''' False.
    ''' </summary>
    Private Function UpdateTNCParameters() As Boolean

        ' Assign parameter values to the objProperties table based on settings from the dialog box
        With Globals.stcTNCProperties
            .TNCType = "AGWPE"
            .AGWID = txtAGWID.Text.Trim
            .AGWIPAdd = txtAGWIPAdd.Text.Trim
            .AGWIPPort = CInt("0" & txtAGWIPport.Text.Trim)
            .AGWPassword = txtAGWPassword.Text.Trim
            .AGWPath = txtAGWPath.Text.Trim
            .AGWCallsign = txtAGWCallsign.Text.ToUpper.Trim
            .AGWRemote = chkAGWPERemote.Checked
            ' The count comes from the label, which the last local or remote discovery set; a
            ' failed discovery leaves "0" there.
            .NumberOfPorts = CInt(lblPortCount.Text)
        End With

        Return Globals.objSOLRITRAPacketProperties.UpdateTNCproperties(Globals.stcTNCProperties)

    End Function

#End Region

#Region "Update Parameter Controls"

    ''' <summary>
    ''' Fills the engine controls from the stored engine record.
    ''' </summary>
    Private Sub UpdateTNCControls()

        With Globals.stcTNCProperties
            txtAGWID.Text = .AGWID
            txtAGWIPAdd.Text = .AGWIPAdd
            txtAGWIPport.Text = .AGWIPPort.ToString
            txtAGWPassword.Text = .AGWPassword
            txtAGWPath.Text = .AGWPath
            txtAGWCallsign.Text = .AGWCallsign
            ' A change here raises the checkbox's CheckedChanged handler, which reruns local
            ' discovery when the box becomes unchecked.
            chkAGWPERemote.Checked = .AGWRemote
            txtAGWPath.Enabled = Not .AGWRemote
            btnAGWBrowse.Enabled = Not .AGWRemote
            ' A zero count also pulls the spinner's Minimum down; InitializeControls restores it
            ' afterwards.
            nudTNCPort.Maximum = .NumberOfPorts
            UpdateLabel(.NumberOfPorts.ToString)
        End With

    End Sub

    ''' <summary>
    ''' The parameter shadows the intPortIndex field; callers pass the index to show.
    ''' </summary>
    Private Sub UpdatePortControls(ByVal intPortIndex As Integer)

        If Globals.stcPortProperties.Length = 0 Then Exit Sub
        If intPortIndex < 0 OrElse intPortIndex >= Globals.stcPortProperties.Length Then Exit Sub

        Try
            With Globals.stcPortProperties(intPortIndex)

                ' Maximum is set before Value, so a stored interval up to the configured limit
                ' fits.
                nudBeaconInterval.Maximum = Globals.intMaxBeaconTime

                'Note that .AntennaDirection can be either 000 or OMNI in the properties table.
                If .AntennaDirection = "000" Then
                    cmbDirection.Text = "OMNI"
                Else
                    cmbDirection.Text = .AntennaDirection
                End If
                ' Lower bounds are clamped before assignment to the NumericUpDown controls. A
                ' value above a control's Maximum still raises an exception, which the Catch below
                ' reports, and any controls after it keep their old contents.
                nudAntGain.Value = Math.Max(0, .AntennaGain)
                txtAntHgt.Text = .AntHgt.ToString
                txtBeaconDestination.Text = .BeaconDestination
                ' An interval under 10 minutes is replaced by 20 in the record itself, not only on
                ' screen, so a later save writes 20.
                If .BeaconInterval < 10 Then .BeaconInterval = 20
                nudBeaconInterval.Value = Math.Max(10, .BeaconInterval)
                txtBeaconPath.Text = .BeaconPath
                txtBeaconTxt.Text = .BeaconText
                chkBeacon.Checked = .EnableBeacon
                ' Converts hertz back to MHz with three to six decimals: 144390000 gives
                ' "144.390", and 145012500 gives "145.0125".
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

    ''' <summary>
    ''' The button turns yellow and is disabled while a query is pending; success later paints it
    ''' lime and failure tomato.
    ''' </summary>
    Private Sub btnPortRefresh_Click(sender As Object, e As EventArgs) Handles btnPortRefresh.Click

        UpdateBtnPortRefresh(False, Color.Yellow)
        GetAGWPortProperties()

    End Sub

#End Region

#Region "Populate TNC Port Information"

    ''' <summary>
    ''' Finds the port count and the per-port descriptions. Local mode parses AGWPE.INI and the
    ''' PORTn.ini files synchronously. Remote mode only starts a TCP connection and a 10-second
    ''' watchdog; the result arrives later through objTCPPort_OnDataIn.
    ''' </summary>
    Private Sub GetAGWPortProperties()
        Dim strPortDefFilePath As String
        Dim strLines() As String
        Dim strAGWPEData As String
        Dim intPortCount As Integer
        Dim blnInMain As Boolean
        Dim sr As StringReader
        Dim strReadLine As String
        ' These are the keys looked up in each PORTn.ini file.
        Const portNumber As String = "PORT"
        Const portFreq As String = "FREQUENCY"
        Const portMode As String = "TYPE"
        Dim strX, strY, strZ As String

        Try

            ' Get local AGWPE Port configuration data
            strPortDefFilePath = txtAGWPath.Text & "AGWPE.INI"
            If chkAGWPERemote.Checked = False Then

                ' If AGW Packet Engine is local, then find out the number of ports by reading the AGWPE.INI file.
                If Not System.IO.File.Exists(strPortDefFilePath) Then
                    MsgBox("No AGWPE.INI file was found. Make sure the path to AGWPE or PE pro is correct and AGWPE has been setup.", vbInformation, "No AGWPE.INI file")
                    UpdateLabel("0")
                    btnUpdate.Enabled = False
                    Exit Sub
                End If

                strAGWPEData = My.Computer.FileSystem.ReadAllText(strPortDefFilePath)
                sr = New StringReader(strAGWPEData)
                ' Walks the lines until the [MAIN] header, then until a key containing "PORTS",
                ' and takes the value after "=" as the port count.
                Do
                    'Search for Ports in the Main ini section
                    strReadLine = sr.ReadLine
                    ' This test runs before the header test, so the [MAIN] line itself is never
                    ' split as a key.
                    If blnInMain = True Then
                        strLines = strReadLine.Split(CChar("="))
                        If strLines(0).IndexOf("PORTS") <> -1 Then
                            intPortCount = CInt(strLines(1))
                            Exit Do
                        End If
                    End If

                    If strReadLine.IndexOf("[MAIN]") <> -1 Then blnInMain = True

                Loop

                'Redim the strPortProperties array to reflect the number of ports reported by AGW Packet
                ReDim strAGWPortProperties(intPortCount - 1)

                ' Port files are numbered from zero, so PORT0.ini describes channel 1.
                For N As Integer = 0 To intPortCount - 1
                    ' Get port information for every port in the file.
                    Dim strPortFile As String = txtAGWPath.Text & "PORT" & N & ".ini"
                    ' A missing port file leaves that description slot as Nothing, but the port
                    ' still counts.
                    If File.Exists(strPortFile) Then
                        Dim strPortData As String = My.Computer.FileSystem.ReadAllText(strPortFile)
                        Dim srPort As StringReader = New StringReader(strPortData)
                        Do
                            Dim strPortLine As String = srPort.ReadLine
                            ' In VB, the Nothing an exhausted reader returns also equals "", so
                            ' both a blank line and the end of the file stop the scan.
                            If strPortLine = "" Then Exit Do

                            strLines = strPortLine.Split(CChar("="))
                            ' Option Compare Text makes these Case matches ignore letter case.
                            Select Case strLines(0)
                                Case portFreq
                                    strY = strLines(1)

                                Case portNumber
                                    ' A port value such as "COM1:" is shown as "COM1".
                                    strZ = strLines(1).Replace(":", "")

                                Case portMode
                                    strX = strLines(1)


                            End Select
                        Loop

                        ' Produces, for example, "AGWPE Port/Channel 1: <type> Frequency:<freq>
                        ' on Com Port:COM1".
                        strAGWPortProperties(N) = "AGWPE Port/Channel " & N + 1 & ": " & strX & " Frequency:" & strY & "  on Com Port:" & strZ
                        'Default port name to the text string for port 1.
                        txtPortName.Text = strAGWPortProperties(0)
                    End If

                Next N

                ' Adjust number of TNC ports - the local counter is equal to the # of ports.
                Globals.stcTNCProperties.NumberOfPorts = intPortCount
                ' If at least one port is configured, set up the port-related parameter variables for the parameter display area
                If intPortCount > 0 Then
                    ' Setting Value to 1 raises ValueChanged, which loads port 1 unless it is the
                    ' first event that handler has seen.
                    nudTNCPort.Maximum = intPortCount ' Enable scrolling to the first avialable port
                    nudTNCPort.Value = 1 ' Display data for the first channel
                    intPortIndex = 0 ' Set port array index to the first port
                    ' Keeps the existing records for ports that remain; ports added by a larger
                    ' count get default entries.
                    ReDim Preserve Globals.stcPortProperties(intPortCount - 1)
                Else ' No TNCs are configured - disable channel configuration activities
                    intPortIndex = 0 ' Set port array index to 0 (channel 1)
                    ' Preserve with an upper bound of -1 gives an empty array, so every later
                    ' index check fails and UpdatePortControls does nothing.
                    ReDim Preserve Globals.stcPortProperties(-1) ' Set port properties array to empty
                    txtPortName.Text = ""
                    MsgBox("No AGWPE or PEpro ports are configured. Install TNCs and configure ports prior to running SOLRITRA Packet.", MsgBoxStyle.Information, "No AGWPE/PEpro Ports Configured")
                End If

                btnUpdate.Enabled = intPortCount > 0
                UpdateLabel(intPortCount.ToString)

            Else

                Try
                    ' Clears the old descriptions so that none from a previous engine survive a
                    ' failed query.
                    ReDim strAGWPortProperties(-1)
                    ' Dropping any existing connection first means OnReadyToSend fires for this
                    ' new connection.
                    objTCPPort.Connected = False
                    ' The timer starts before Connect, so a connection or reply that never arrives
                    ' is cut off after 10 seconds by tmr10Sec_Tick.
                    tmr10Sec.Enabled = True
                    objTCPPort.Connect(txtAGWIPAdd.Text, CInt(txtAGWIPport.Text))

                Catch ex As Exception
                    ' Connect errors, such as non-numeric port text or an unreachable host, reset
                    ' the count and leave refresh available in remote mode.
                    UpdateLabel("0")
                    tmr10Sec.Enabled = False
                    btnPortRefresh.Enabled = chkAGWPERemote.Checked
                End Try

            End If

        Catch
            Logs.WriteException("[DialogAGWPEPacket.GetAGWPortProperties] " & Err.Description, True)

        End Try

    End Sub
    ''' <summary>
    ''' One-shot watchdog: it disables itself, reports zero ports and paints the refresh button
    ''' tomato. A reply that completes in time stops the timer first.
    ''' </summary>
    Private Sub tmr10Sec_Tick(sender As Object, e As EventArgs) Handles tmr10Sec.Tick

        tmr10Sec.Enabled = False
        UpdateLabel("0")
        Try
            ' Disconnect errors are ignored because the outcome is already recorded as a failure.
            objTCPPort.Disconnect()
        Catch

        End Try
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)

    End Sub

    ''' <summary>
    ''' Sends the port query as a header that is all zero except byte 4; the zero length field means
    ''' the frame has no payload.
    ''' </summary>
    Private Sub RequestRemoteAGWPortProperties()

        ' Builds a G frame query for the port information of the selected AGW Packet Engine.
        Dim bytRequestAGWData(intAGWHeaderLength - 1) As Byte

        Try

            ' Nothing is sent without a connection; the watchdog then reports the failure.
            If Not objTCPPort.Connected Then Exit Sub

            'Port Status = Hex 47
            bytRequestAGWData(4) = 71            ' 4 = Datatype
            'Send the Port Status Request.
            objTCPPort.DataToSendB = bytRequestAGWData

        Catch
            Logs.WriteException("[AGWEngine, RequestAGWPortInfo] " & Err.Number.ToString & "/" & Err.Description, True)
            tmr10Sec.Enabled = False
            UpdateLabel("0")
            UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the login frame: a header with kind "P" at byte 4, a payload length at bytes 28 to
    ''' 31, the ID from byte 36 and the password from byte 291.
    ''' </summary>
    Private Sub LoginAGWRemote()

        Try
            ' An upper bound of 545 gives 546 bytes, a 36-byte header plus the 510-byte payload
            ' whose length is written below.
            Dim bytData(509 + intAGWHeaderLength) As Byte
            Dim enc As ASCIIEncoding = New ASCIIEncoding

            enc.GetBytes("P", 0, 1, bytData, 4)

            ' This is the same length slot that TryGetRemoteAGWDataLength reads on incoming
            ' frames.
            Array.Copy(Globals.ComputeLengthB(509 + 1), 0, bytData, 28, 4)
            enc.GetBytes(txtAGWID.Text.Trim, 0, txtAGWID.Text.Trim.Length, bytData, intAGWHeaderLength)
            ' 291 is 36 + 255, which gives the ID field 255 bytes before the password field
            ' starts.
            enc.GetBytes(txtAGWPassword.Text.Trim, 0, txtAGWPassword.Text.Trim.Length, bytData, 291)
            objTCPPort.DataToSendB = bytData
        Catch
            UpdateLabel("0")
            UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
            Logs.WriteException("[PacketAGWChannels, LoginAGWRemote] " & Err.Number.ToString & "/" & Err.Description, True)
            tmr10Sec.Enabled = False
        End Try

    End Sub

#End Region

#Region " Button to browse for the AGW Packet Engine Path"

    ''' <summary>
    ''' Lets the operator pick the engine executable and keeps only its folder.
    ''' </summary>
    Private Sub btnAGWBrowse_Click(sender As Object, e As EventArgs) Handles btnAGWBrowse.Click

        Dim RegFile As New OpenFileDialog

        RegFile.InitialDirectory = IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "AGWsoft\Packet Engine")
        RegFile.Filter = "exe files |*.exe"
        RegFile.RestoreDirectory = True

        If RegFile.ShowDialog = System.Windows.Forms.DialogResult.OK AndAlso RegFile.FileName <> "" Then
            ' Keeps the trailing "\", so "...\Packet Engine\AGWPE.exe" becomes "...\Packet
            ' Engine\", to which the code appends file names directly.
            txtAGWPath.Text = RegFile.FileName.Substring(0, 1 + RegFile.FileName.LastIndexOf("\"))
            GetAGWPortProperties() ' Process configuration data -- get the port count
        End If

    End Sub

#End Region

#Region "UI Status Update Methods"
    ''' <summary>
    ''' Can be called from socket events. Off the UI thread it re-invokes itself synchronously and
    ''' swallows failures; once the form is disposed it does nothing. The form, not the label, is
    ''' asked whether to invoke, since the form is what is invoked on. Empty text leaves the label
    ''' unchanged.
    ''' </summary>
    Public Sub UpdateLabel(ByVal txtLabelText As String)

        If IsDisposed OrElse Disposing Then Exit Sub

        If Me.InvokeRequired Then
            Dim d As New SetLabelStatusCallback(AddressOf UpdateLabel)
            Try
                Me.Invoke(d, New Object() {txtLabelText})
            Catch
            End Try

        Else
            If txtLabelText <> "" Then Me.lblPortCount.Text = txtLabelText
        End If

    End Sub
    ''' <summary>
    ''' Uses the same marshalling as UpdateLabel, for the refresh button's enabled state and colour.
    ''' </summary>
    Public Sub UpdateBtnPortRefresh(ByVal blnEnableStatus As Boolean, BackColor As Color)

        If IsDisposed OrElse Disposing Then Exit Sub

        If Me.InvokeRequired Then
            Dim d As New SetBtnPortRefreshStatusCallback(AddressOf UpdateBtnPortRefresh)
            Try
                Me.Invoke(d, New Object() {blnEnableStatus, BackColor})
            Catch ex As Exception
            End Try
        Else
            btnPortRefresh.Enabled = blnEnableStatus
            btnPortRefresh.BackColor = BackColor
        End If

    End Sub

    ''' <summary>
    ''' Applies a finished remote query to the UI. It uses BeginInvoke so the socket thread does not
    ''' wait, and does nothing once the form is disposed or has no handle.
    ''' </summary>
    Private Sub UpdatePortInfoControls(ByVal intPortCount As Integer, ByVal objRefreshColor As Color)

        If IsDisposed OrElse Disposing Then Exit Sub

        If Me.InvokeRequired Then
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub() UpdatePortInfoControls(intPortCount, objRefreshColor)))
            End If
            Exit Sub
        End If

        If intPortCount > 0 Then
            nudTNCPort.Maximum = intPortCount
            nudTNCPort.Value = 1
            intPortIndex = 0
        Else
            intPortIndex = 0
            txtPortName.Text = ""
        End If

        ' Update is possible only when at least one port was found.
        btnUpdate.Enabled = intPortCount > 0
        UpdateLabel(intPortCount.ToString)
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, objRefreshColor)

    End Sub

    ''' <summary>
    ''' Shows the failure against the host in the address box, logs the reason, then resets the UI
    ''' to zero ports with a tomato button.
    ''' </summary>
    Private Sub ReportPortInfoRequestFailure(ByVal strError As String)

        If IsDisposed OrElse Disposing Then Exit Sub

        If Me.InvokeRequired Then
            If Me.IsHandleCreated Then
                Me.BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub() ReportPortInfoRequestFailure(strError)))
            End If
            Exit Sub
        End If

        MsgBox("Port Info request failure with host " & txtAGWIPAdd.Text, MsgBoxStyle.Exclamation)
        Logs.WriteException("[AGWEngine, tcpOnDataIn] " & strError, True)
        UpdatePortInfoControls(0, Color.Tomato)

    End Sub

    ''' <summary>
    ''' Returns True for empty input without touching the buffer. The size test subtracts rather
    ''' than adds, so it cannot overflow: with 1,048,000 bytes buffered, at most 576 more are
    ''' accepted.
    ''' </summary>
    Private Function TryAppendRemoteAGWData(ByVal bytIncoming() As Byte) As Boolean

        If bytIncoming Is Nothing OrElse bytIncoming.Length = 0 Then Return True

        If bytTCPData Is Nothing Then bytTCPData = New Byte() {}
        If bytIncoming.Length > intMaxRemoteAGWFrameLength - bytTCPData.Length Then
            Return False
        End If

        Globals.ConcatanateByteArrays(bytTCPData, bytIncoming)
        Return True

    End Function

    ''' <summary>
    ''' Reads the payload length as a little-endian 32-bit value from bytes 28 to 31, so bytes 10,
    ''' 1, 0, 0 give 10 + 256 = 266. Long arithmetic holds values up to 4,294,967,295, and anything
    ''' above 1,048,540 (the frame cap minus the header) is refused.
    ''' </summary>
    Private Function TryGetRemoteAGWDataLength(ByVal bytBuffer() As Byte, ByRef intDataLength As Integer) As Boolean

        intDataLength = 0
        If bytBuffer Is Nothing OrElse bytBuffer.Length < intAGWHeaderLength Then Return False

        Dim lngDataLen As Long = CLng(bytBuffer(28)) + (CLng(bytBuffer(29)) * 256) +
                                 (CLng(bytBuffer(30)) * 65536) + (CLng(bytBuffer(31)) * 16777216)

        If lngDataLen > intMaxRemoteAGWFrameLength - intAGWHeaderLength Then Return False

        intDataLength = CInt(lngDataLen)
        Return True

    End Function

    ''' <summary>
    ''' Expects the payload to start with the port count and ";", then, for each port, a segment
    ''' whose text after "with " runs to the next ";". For example, "2;Port1 with COM1 radio;Port2
    ''' with COM2 radio;" yields "Remote AGWPE Port/Channel 1: COM1 radio" and "Remote AGWPE
    ''' Port/Channel 2: COM2 radio".
    ''' </summary>
    Private Function TryParseRemoteAGWPortInfo(ByVal strPortInfo As String, ByRef intPortCount As Integer, ByRef aryPortProperties() As String) As Boolean

        intPortCount = 0
        ReDim aryPortProperties(-1)

        If String.IsNullOrEmpty(strPortInfo) Then Return False

        Dim intDelimiter As Integer = strPortInfo.IndexOf(";"c)
        ' A delimiter at position 0 means there are no count digits, and -1 means there is no
        ' delimiter at all.
        If intDelimiter <= 0 Then Return False
        ' NumberStyles.None accepts digits only, so " 2" and "-1" both fail.
        If Not Integer.TryParse(strPortInfo.Substring(0, intDelimiter), NumberStyles.None,
                                CultureInfo.InvariantCulture, intPortCount) Then Return False
        If intPortCount < 0 OrElse intPortCount > intMaxRemoteAGWPortCount Then Return False

        ' A count of 0 gives an empty array and skips the loop, which still counts as a successful
        ' parse.
        ReDim aryPortProperties(intPortCount - 1)

        For pctr As Integer = 1 To intPortCount
            ' Each search starts at the previous ";", so the segments are consumed in order; a
            ' missing "with " or closing ";" for any declared port fails the whole reply.
            Dim intInfoStart As Integer = strPortInfo.IndexOf("with ", intDelimiter, StringComparison.Ordinal)
            If intInfoStart < 0 Then Return False

            intInfoStart += 5
            intDelimiter = strPortInfo.IndexOf(";"c, intInfoStart)
            If intDelimiter < 0 Then Return False

            Dim strPortInfoLine As String = pctr.ToString(CultureInfo.InvariantCulture) & ": "
            strPortInfoLine &= strPortInfo.Substring(intInfoStart, intDelimiter - intInfoStart).Trim
            aryPortProperties(pctr - 1) = "Remote AGWPE Port/Channel " & strPortInfoLine
        Next

        Return True

    End Function

    ''' <summary>
    ''' Common exit for bad or failed replies: it drops the buffered bytes, stops the watchdog,
    ''' closes the socket and reports the failure. Disconnect errors are only logged.
    ''' </summary>
    Private Sub RejectMalformedRemoteAGWInput(ByVal strReason As String)

        bytTCPData = New Byte() {}
        tmr10Sec.Enabled = False

        Try
            If objTCPPort IsNot Nothing AndAlso objTCPPort.Connected Then objTCPPort.Disconnect()
        Catch ex As Exception
            Logs.WriteException("[DialogAGWPEPacket.RejectMalformedRemoteAGWInput] Error disconnecting: " & ex.Message, False)
        End Try

        ReportPortInfoRequestFailure("Invalid remote AGWPE response: " & strReason)

    End Sub
#End Region


    ''' <summary>
    ''' Numeric check with inclusive bounds; text that IsNumeric rejects, or that throws during
    ''' conversion, counts as out of range.
    ''' </summary>
    Private Function WithinLimits(ByVal TestValue As String, ByVal HighLimit As Double, ByVal LowLimit As Double) As Boolean

        Try

            If Not IsNumeric(TestValue) Then Return False

            If Globals.ConvertStringToDouble(TestValue) > HighLimit Then
                Return False
            End If

            If Globals.ConvertStringToDouble(TestValue) < LowLimit Then
                Return False
            End If

            Return True

        Catch
            Return False
        End Try

    End Function

#Region "Remote access Event - TCP Port listener for AGW Packet Engine Remote"

    ''' <summary>
    ''' Buffers incoming bytes until a full frame is present, then handles only "G" (port
    ''' information) frames and discards any other kind. Every failed check tears the connection
    ''' down through RejectMalformedRemoteAGWInput.
    ''' </summary>
    Private Sub objTCPPort_OnDataIn(sender As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objTCPPort.OnDataIn

        Dim lngDataLen As Integer        ' Length of expected input (excluding the standard 36 byte header)
        Dim intPortCount As Integer

        Try

            If IsNothing(e.TextB) OrElse e.TextB.Length = 0 Then
                Exit Sub
            End If

            If Not TryAppendRemoteAGWData(e.TextB) Then
                RejectMalformedRemoteAGWInput("frame exceeded " & intMaxRemoteAGWFrameLength.ToString() & " bytes")
                Exit Sub
            End If

            ' Too few bytes for a header, so it waits for more.
            If bytTCPData.Length < intAGWHeaderLength Then
                Exit Sub
            End If

            If Not TryGetRemoteAGWDataLength(bytTCPData, lngDataLen) Then
                RejectMalformedRemoteAGWInput("invalid or oversized frame length")
                Exit Sub
            End If

            ' Receive all the data in the frame before processing.
            If bytTCPData.Length < intAGWHeaderLength + lngDataLen Then Exit Sub

            ' This version tuned to process port information reports from AGWPE only (for now).
            ' Retrieve port count and Port Information for ports controlled by AGW Packet Engine
            Select Case Chr(CInt(bytTCPData(4)))
                Case "G"
                    ' A payload under two bytes cannot hold a count and its ";".
                    If lngDataLen < 2 Then
                        RejectMalformedRemoteAGWInput("port-information payload was too short")
                        Exit Sub
                    End If

                    ' Copies exactly the announced payload length; any bytes after it are dropped
                    ' when the buffer is cleared below.
                    Dim bytPortInfo() As Byte = New Byte(lngDataLen - 1) {} ' instantiate
                    ' Place the port info embedded in the payload into a new data array
                    Array.Copy(bytTCPData, intAGWHeaderLength, bytPortInfo, 0, bytPortInfo.Length)
                    Dim strPortInfo As String = Globals.GetString(bytPortInfo)
                    Dim aryPortProperties() As String = Nothing
                    If Not TryParseRemoteAGWPortInfo(strPortInfo, intPortCount, aryPortProperties) Then
                        RejectMalformedRemoteAGWInput("invalid port count or description records")
                        Exit Sub
                    End If

                    strAGWPortProperties = aryPortProperties
                    ' The global count is set here, while the label that UpdateTNCParameters reads
                    ' is set by UpdatePortInfoControls.
                    Globals.stcTNCProperties.NumberOfPorts = intPortCount

                    ' The success path stops the watchdog before closing, so a later tick cannot
                    ' report a failure.
                    bytTCPData = New Byte() {}
                    tmr10Sec.Enabled = False
                    objTCPPort.Disconnect()
                    UpdatePortInfoControls(intPortCount, Color.Lime)

                Case Else
                    bytTCPData = New Byte() {}

            End Select

        Catch ex As Exception
            RejectMalformedRemoteAGWInput("parser exception: " & ex.Message)

        End Try

    End Sub

    Private Sub objTCPPort_OnDisconnected(sender As Object, e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objTCPPort.OnDisconnected
        ' Keeps the current colour, so a lime or tomato result from the query stays visible after
        ' the socket closes.
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, btnPortRefresh.BackColor)
    End Sub

    Private Sub objTCPPort_OnError(sender As Object, e As nsoftware.IPWorks.IpportErrorEventArgs) Handles objTCPPort.OnError
        UpdateBtnPortRefresh(chkAGWPERemote.Checked, Color.Tomato)
    End Sub

    ''' <summary>
    ''' Fires once the connection is ready. The login frame goes out first when an ID is set, then
    ''' the buffer is cleared and the port query is sent.
    ''' </summary>
    Private Sub objTCPPort_OnReadyToSend(sender As Object, e As nsoftware.IPWorks.IpportReadyToSendEventArgs) Handles objTCPPort.OnReadyToSend
        If txtAGWID.Text <> "" Then LoginAGWRemote()

        bytTCPData = New Byte() {}
        RequestRemoteAGWPortProperties()

    End Sub

#End Region

    Private Sub nudTimeout_ValueChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub txtAGWCallsign_TextChanged(sender As Object, e As EventArgs) Handles txtAGWCallsign.TextChanged

    End Sub
End Class
