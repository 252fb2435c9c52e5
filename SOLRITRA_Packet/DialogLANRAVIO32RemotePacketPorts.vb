' Edits the list of remote packet ports held in the shared stcRemotePortProperties array, one port
' at a time, chosen by the nudTNCPort spinner. Choosing a port loads its stored properties into
' the array and then into the controls. Update checks the controls, writes them to the array and
' to storage, and re-registers the channel with the Winlink web database. Add and Delete change
' intNumberofRemoteports and resize the array, and the spinner's range follows that count.
' intPortIndex, the zero-based index of the shown port, is shared by every handler and is set only
' when the spinner value changes.
Option Compare Text

Public Class DialogLANRAVIO32RemotePacketPorts
    Private blnTNCTypeChange As Boolean
    Private strLANRAVIOPortProperties As String()
    Private bytTCPData As Byte()
    Private intPortIndex As Integer
    ''' <summary>
    ''' Used by Delete to overwrite each port's INI section before the ports are renumbered.
    ''' </summary>
    Private Declare Function WritePrivateProfileSection Lib "kernel32" _
       Alias "WritePrivateProfileSectionA" (ByVal lpApplicationName As String, _
       ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Sub PacketChannels_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        InitializeControls()
    End Sub
    Private Sub PacketChannels_UnLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub
    Private Sub InitializeControls()
        Me.Focus()

        ' Fills the controls from the first port before the spinner range is set;
        ' UpdatePortControls returns at once if the array is empty.
        Call UpdatePortControls(0)

        nudTNCPort.Minimum = 1
        nudTNCPort.Value = 1
        ' Spinner values are one-based port numbers, so the maximum equals the port count.
        nudTNCPort.Maximum = intNumberofRemoteports
    End Sub
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        If txtGridSquare.Text.Length <> 6 Then
            MsgBox("A valid six-character grid square entry is required.")
            txtGridSquare.Focus()
            Exit Sub
        End If
        If Not IsValidCallsign(txtCallsign.Text) Then
            MsgBox("A valid radio callsign is required.")
            txtCallsign.Focus()
            Exit Sub
        End If
        If txtGridSquare.Text.Length <> 6 Then
            MsgBox("A valid six-character grid square entry is required.")
            txtGridSquare.Focus()
            Exit Sub
        End If
        ' Both limits are inclusive, and WithinLimits takes the high limit before the low one.
        If Not WithinLimits(txtFreq.Text, intMaxFrequencyMHz, 1) Then
            MsgBox("Frequency must be numeric, from 1 to " & intMaxFrequencyMHz & " MHz.")
            txtFreq.Focus()
            Exit Sub
        End If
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
            MsgBox("On-air baud rate must be an integer between 1200 an 128000")
            txtOnAirBaud.Focus()
            Exit Sub
        End If

        If cmbDirection.Text = "" Then
            MsgBox("Antenna direction or OMNI must be selected.")
            cmbDirection.Focus()
            Exit Sub
        End If
        ' Checked before anything is changed, so a refused callsign leaves memory, storage and
        ' the channel registration as they were.
        If Not CheckCallsignExists(txtCallsign.Text.Trim.ToUpper) Then
            MsgBox("Error: The callsign " & txtCallsign.Text.Trim.ToUpper & " is not registered with the Winlink system.")
            txtCallsign.Focus()
            Exit Sub
        End If

        ' Sizes the array to exactly the spinner's port count, which drops the spare last element
        ' that Add and Delete leave.
        ReDim Preserve stcRemotePortProperties(nudTNCPort.Maximum - 1)

        ' The buttons stay disabled while the web database is contacted. The removal runs while
        ' the array still holds this port's previous values.
        btnUpdate.Enabled = False
        btnClose.Enabled = False

        ' Remove this channel from the Winlink.ORG database
        Call RemoveSOLRITRAChannelOnWLWMaster(intPortIndex)

        ' Update the port parameters
        Call UpdatePortParameters()

        ' Update this channel in the Winlink.ORG database
        If Not AddSOLRITRAChannelOnWLWMaster(intPortIndex) Then
            ' A failed web update does not undo the local save made just above.
            MsgBox("Unable to update channel data on the Winlink Web database." & vbCr & vbCr & _
                   "Any changes will take effect locally but you should update this channel again" & vbCr & _
                   "when Internet and the Winlink Web server are available.", vbOKOnly + vbInformation, _
                     "Database Update Failed")
        End If
        blnChannelReportNeeded = True
        Call UpdatePortControls(intPortIndex)
        btnUpdate.Enabled = True
        btnClose.Enabled = True
        btnClose.Focus()
    End Sub
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        My.Forms.Main.rtfTCPEvents.Clear()
        Me.Close()
    End Sub
    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Topic, "html\hs17.htm")

        Catch
            MsgBox(Err.Description)
            WriteException("[RemoteChannels.btnHelp_Click] " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the controls into the shown port's array entry, converting units on the way, and then
    ''' saves that entry under its one-based port number.
    ''' </summary>
    Private Sub UpdatePortParameters()

        With stcRemotePortProperties(intPortIndex)
            .Description = txtDescription.Text
            .GridSquare = txtGridSquare.Text
            .AntennaDirection = cmbDirection.Text
            ' OMNI is stored as "000", and UpdatePortControls maps it back.
            If .AntennaDirection = "OMNI" Then
                .AntennaDirection = "000"
            End If
            .AntennaGain = nudAntGain.Value
            ' The "0" prefix makes an empty box parse as 0 instead of throwing.
            .AntHgt = Double.Parse("0" & txtAntHgt.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint)
            .Callsign = txtCallsign.Text.Trim.ToUpper
            ' Converts MHz to Hz: "145.05" becomes "0145.05", then 145.05, then 145050000.
            .Frequency = 1000000 * Double.Parse("0" & txtFreq.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint)
            .OnAirBaud = ("0" & txtOnAirBaud.Text.Trim)
            .Power = Double.Parse("0" & txtPwr.Text.Trim, System.Globalization.NumberStyles.AllowDecimalPoint)

            ' Update DB with the values for this port
            Call UpdateRemotePortProperties(stcRemotePortProperties(intPortIndex), intPortIndex + 1)
        End With

    End Sub
    ''' <summary>
    ''' The parameter hides the intPortIndex field, so this shows whichever index is passed,
    ''' including 0 at load.
    ''' </summary>
    Private Sub UpdatePortControls(ByVal intPortIndex As Integer)
        ' Update port parameter controls from the stored parameters
        If stcRemotePortProperties.Length = 0 Then
            Exit Sub
        End If
        Try
            With stcRemotePortProperties(intPortIndex)
                If .AntennaDirection = "000" Then
                    cmbDirection.Text = "OMNI"
                Else
                    cmbDirection.Text = .AntennaDirection
                End If
                ' A negative stored gain shows as 0.
                nudAntGain.Value = Math.Max(0, .AntennaGain)
                txtAntHgt.Text = .AntHgt.ToString
                ' Converts Hz back to MHz with three to seven decimals: 145050000 shows as
                ' "145.050".
                txtFreq.Text = Format(.Frequency / 1000000, "###0.000###")
                txtOnAirBaud.Text = .OnAirBaud.ToString
                txtPwr.Text = .Power.ToString
                txtGridSquare.Text = .GridSquare
                txtDescription.Text = .Description
                txtCallsign.Text = .Callsign

            End With
        Catch
            MsgBox("[UpdatePortControls] " & Err.Description)
        End Try

    End Sub
    ''' <summary>
    ''' Returns True only for text that parses as a plain decimal number within LowLimit..HighLimit,
    ''' limits included.
    ''' </summary>
    Private Function WithinLimits(ByVal TestValue As String, ByVal HighLimit As Double, ByVal LowLimit As Double) As Boolean
        Dim dblTestValue As Double

        Try
            If Not IsNumeric(TestValue) Then
                Return False
            End If
            ' Only a decimal point is allowed, so text that IsNumeric accepts, such as "-5", " 12"
            ' or "1e3", throws here and gives False.
            dblTestValue = CDbl(Double.Parse(TestValue, System.Globalization.NumberStyles.AllowDecimalPoint))
            If dblTestValue > HighLimit Then
                Return False
            End If
            If dblTestValue < LowLimit Then
                Return False
            End If

            Return True

        Catch
            Return False
        End Try
    End Function
    Private Sub nudTNCPort_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudTNCPort.ValueChanged
        Try
            ' Runs when the spinner value changes, including when Add sets it or when a lowered
            ' maximum pulls it down.
            intPortIndex = CInt(nudTNCPort.Value) - 1
            ' Reloads the array entry from storage, so unsaved edits to the previous port are
            ' discarded.
            Call GetRemotePortProperties(stcRemotePortProperties(intPortIndex), intPortIndex + 1)
            Call UpdatePortControls(intPortIndex)
        Catch
            WriteException("[DialogLANRAVIO32RemotePacketPorts.nudTNCPort_ValueChanged] " & Err.Description, True)
        End Try
    End Sub
    Public Delegate Sub SetLabelStatusCallback(ByVal txtLabelText As String)
    Public Sub New()

        ' This call is required by the designer.
        Call InitializeComponent()

    End Sub
    ''' <summary>
    ''' Deletes the shown port. Storage and web entries are keyed by position, so every port is
    ''' unregistered and its section overwritten, then the survivors are saved again under their new
    ''' numbers.
    ''' </summary>
    Private Sub btnDeletePort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeletePort.Click
        Dim intCount As Integer
        ' Remove this channel from the Winlink.ORG database
        For intCount = 0 To intNumberofRemoteports - 1
            Call RemoveSOLRITRAChannelOnWLWMaster(intCount)
            WritePrivateProfileSection("Remote Port " & (intCount + 1).ToString & " Properties", "", strExecutionDirectory & strProductName & ".ini")
        Next
        ' Shifts later ports down one place: with 4 ports and index 1 deleted, entries 2 and 3
        ' move to 1 and 2.
        For intCount = intPortIndex To intNumberofRemoteports - 2
            stcRemotePortProperties(intCount) = stcRemotePortProperties(intCount + 1)
        Next
        intNumberofRemoteports = intNumberofRemoteports - 1
        ' Leaves count + 1 elements, so the old last entry stays as a spare until Update trims it.
        ReDim Preserve stcRemotePortProperties(intNumberofRemoteports)
        For intCount = 0 To intNumberofRemoteports - 1
            Call UpdateRemotePortProperties(stcRemotePortProperties(intCount), intCount + 1)
            Call AddSOLRITRAChannelOnWLWMaster(intCount)
        Next
        ' If the spinner was on the last port, lowering the maximum lowers its value too, and the
        ' handler reloads that port.
        nudTNCPort.Maximum = intNumberofRemoteports
        ' Shows the port that now occupies the deleted position.
        Call UpdatePortControls(intPortIndex)
    End Sub

    ''' <summary>
    ''' Nothing is saved for the new port until Update is pressed on it.
    ''' </summary>
    Private Sub btnAddPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddPort.Click
        intNumberofRemoteports = intNumberofRemoteports + 1
        ReDim Preserve stcRemotePortProperties(intNumberofRemoteports)
        nudTNCPort.Maximum = intNumberofRemoteports
        ' Moving the spinner to the new port makes the handler load whatever storage holds for
        ' that number.
        nudTNCPort.Value = intNumberofRemoteports
    End Sub
End Class
