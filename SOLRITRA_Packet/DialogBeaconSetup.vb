Public Class DialogBeaconSetup
    Public dlgDirect As DialogDirectPacket

    Private intPort As Integer ' Represents the selected port to be setup for beaconing.
    Private blnBMOK As Boolean ' OK Flag Beacon Message.
    Private blnBPOK As Boolean ' OK Flag Beacon Path.
    Private blnBIOK As Boolean ' OK Flag Beacon Interval.
    Private blnBDOK As Boolean ' OK Flag Beacon Destination.
    ' Valid Character List for Beacon Path and Beacon Destination.
    Private strValidList As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ-0123456789"
    Private chrList1() As Char ' Used for Beacon Destination.
    Private chrList2() As Char ' Used for Beacon Path.

    Private Sub DialogBeaconSetup_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Ports are numbered from 1, and the configuration arrays from 0. dlgDirect must be
        ' assigned before the form loads.
        intPort = Convert.ToInt32(dlgDirect.nudTNCPort.Value) ' Get the selected port from the DialogDirectPacket object.
        nudInterval.Minimum = intMinBeaconTime ' Establish minimum increment/decrement beacon interval based on TNC speed.
        nudInterval.Maximum = intMaxBeaconTime ' Establish maximum increment/decrement beacon interval based on TNC speed.
        ' Start at the minimum and apply the stored interval only if it validates, because a Value
        ' outside Minimum..Maximum throws.
        nudInterval.Value = intMinBeaconTime ' Beacon interval default to minimum beacon interval based on TNC speed.
        ' Load the textboxes with data from TNCPort configuration Arrays.
        txbBeaconDest.Text = stcPortProperties(intPort - 1).BeaconDestination.ToUpper.Trim
        ' MaxLength limits only typed input, not text set in code, so loaded or default values can
        ' exceed the box limits.
        txbBeaconMessage.Text = stcPortProperties(intPort - 1).BeaconText.Trim
        txbBeaconPath.Text = stcPortProperties(intPort - 1).BeaconPath.Trim
        'Validate the the beacon interval value and adjust Beacon interval accordingly.
        If ValidateBeaconInterval(stcPortProperties(intPort - 1).BeaconInterval) Then
            nudInterval.Value = stcPortProperties(intPort - 1).BeaconInterval
        End If

        chkBeaconEnable.Checked = stcPortProperties(intPort - 1).EnableBeacon ' Load the beacon enable checkbox based on TNCPort configuration Array.
        ' The space appended here is overwritten with Backspace (Chr 8), so spaces are never
        ' accepted. Backspace must stay in both lists or the user cannot delete by typing it.
        chrList1 = (strValidList & " ").ToCharArray ' Make the character array from the string and add Backspace to list for Beacon Destination.
        chrList1(chrList1.Length - 1) = Convert.ToChar(8)
        ' Only the trailing space is replaced here, so the comma stays valid for the path but not
        ' for the destination.
        chrList2 = (strValidList & ", ").ToCharArray ' Make the character array from the string and add Backspace to list for Beacon Path.
        chrList2(chrList2.Length - 1) = Convert.ToChar(8)
        ' Run the validation process before the screen is loaded.
        DoValidation()
        ' DoValidation has just reset the interval box to white, so recolor it here to show that
        ' the stored interval was rejected and the minimum is shown instead.
        If ValidateBeaconInterval(stcPortProperties(intPort - 1).BeaconInterval) = False Then
            nudInterval.BackColor = Color.Salmon
        End If
    End Sub

    ' Recall the validate process when the contents of certain controls change - text, value, etc.
    Private Sub txbBeaconMessage_TextChanged(sender As Object, e As EventArgs) Handles txbBeaconMessage.TextChanged
        DoValidation()
    End Sub

    Private Sub txbBeaconDest_TextChanged(sender As Object, e As EventArgs) Handles txbBeaconDest.TextChanged
        DoValidation()
    End Sub

    Private Sub txbBeaconPath_TextChanged(sender As Object, e As EventArgs) Handles txbBeaconPath.TextChanged
        DoValidation()
    End Sub

    Private Sub nudInterval_ValueChanged(sender As Object, e As EventArgs) Handles nudInterval.ValueChanged
        DoValidation()
    End Sub

    Private Sub btnSetDef_Click(sender As Object, e As EventArgs) Handles btnSetDef.Click
        ' Set Defaults button puts in preset values for the beacon.
        txbBeaconPath.Text = "WIDE2-1"
        txbBeaconDest.Text = "WL2K"
        txbBeaconMessage.Text = "[" + stcSiteProperties.GridSquare + "] " & dlgDirect.txtCallsign.Text & " WinLink SOLRITRA Packet Node"
        ' The checkbox is hidden and has no change handler, so set it before the final
        ' DoValidation, which then counts it.
        chkBeaconEnable.Checked = True
        ' 30 must lie within the range set at load or this assignment throws.
        nudInterval.Value = 30
        DoValidation()
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        ' Update the configuration arrays with the user supplied values before exiting.
        stcPortProperties(intPort - 1).BeaconPath = txbBeaconPath.Text
        stcPortProperties(intPort - 1).BeaconDestination = txbBeaconDest.Text
        stcPortProperties(intPort - 1).BeaconText = txbBeaconMessage.Text.Trim
        stcPortProperties(intPort - 1).BeaconInterval = CInt(nudInterval.Value)
        stcPortProperties(intPort - 1).EnableBeacon = chkBeaconEnable.Checked
        Me.Close()
    End Sub

    ' Cancel button - exit.
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ' Check validity of field contents and change the colors of the labels and fields as required.
    Private Sub DoValidation()
        ' Reset every field to white before validating, so a field that has become valid loses its
        ' old salmon color.
        UpdateControl(lblDest, txbBeaconDest)
        UpdateControl(lblBeaconMsg, txbBeaconMessage)
        UpdateControl(lblInterval, nudInterval)
        UpdateControl(lblPath, txbBeaconPath)

        blnBDOK = ValidateBeaconDestination(txbBeaconDest.Text) ' Validate the beacon destination.
        If Not blnBDOK Then
            txbBeaconDest.BackColor = Color.Salmon
        End If
        blnBMOK = ValidateBeaconMessage(txbBeaconMessage.Text) ' Validate the beacon message.
        If Not blnBMOK Then
            txbBeaconMessage.BackColor = Color.Salmon
        End If
        blnBPOK = ValidateBeaconPath(txbBeaconPath.Text) ' Validate the beacon Path
        If Not blnBPOK Then
            txbBeaconPath.BackColor = Color.Salmon
        End If
        ' Update is enabled when all four checks pass, or whenever the beacon is disabled,
        ' regardless of field validity.
        blnBIOK = ValidateBeaconInterval(CInt(nudInterval.Value)) ' Validate the beacon interval.
        If Not blnBIOK Then
            nudInterval.BackColor = Color.Salmon
        End If
        ' Make the update button status dependent on the validity of the input fields.
        btnUpdate.Enabled = (blnBPOK And blnBDOK And blnBMOK And blnBIOK) Or chkBeaconEnable.Checked = False
    End Sub

    Private Sub UpdateControl(ByRef l As Label, ByRef c As Control) ' Make sure the text for the label and control are proper colors.
        c.BackColor = Color.White
        c.Enabled = True
        l.Enabled = True
    End Sub

    Private Sub txbBeaconMessage_KeyUp(sender As Object, e As KeyEventArgs) Handles txbBeaconMessage.KeyUp
        Common_KeyUp(txbBeaconMessage, e)
    End Sub

    Private Sub txbBeaconDest_KeyUp(sender As Object, e As KeyEventArgs) Handles txbBeaconDest.KeyUp
        Common_KeyUp(txbBeaconDest, e)
    End Sub

    Private Sub txbBeaconPath_KeyUp(sender As Object, e As KeyEventArgs) Handles txbBeaconPath.KeyUp
        Common_KeyUp(txbBeaconPath, e)
    End Sub

    ''' <summary>
    ''' Ctrl-A and Ctrl-X reach KeyPress as control characters, which the destination and path lists
    ''' reject. The shortcut is carried out here on KeyUp instead.
    ''' </summary>
    Private Sub Common_KeyUp(ByRef TB As TextBox, e As KeyEventArgs) ' Establish Ctrl-A and Ctrl-X table functions (shortcuts).
        If e.Control Then
            Select Case e.KeyCode
                Case Keys.A
                    TB.SelectAll() ' Select everything in the text window and return.
                Case Keys.X
                    TB.Cut() ' Cut the selection in the text window to clipboard and return.
            End Select
        End If
    End Sub

    Private Sub txbBeaconDest_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txbBeaconDest.KeyPress
        ' Typed lowercase is compared in uppercase and then shown uppercase by CharacterCasing.
        ' Setting Handled discards the key.
        e.Handled = NotValidChar(chrList1, e.KeyChar.ToString.ToUpper) ' Test for proper character.
    End Sub

    Private Sub txbBeaconPath_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txbBeaconPath.KeyPress
        e.Handled = NotValidChar(chrList2, e.KeyChar.ToString.ToUpper) ' Test for proper character.
    End Sub

    ' Does the heavy work of testing for proper character for valid callsigns for txbBeaconDest and txbBeaconPath.
    Private Function NotValidChar(ByVal c() As Char, ByVal k As Char) As Boolean

        For i As Integer = 0 To c.Length - 1
            If k = c(i) Then ' Match - character is valid.
                Return False
            End If
        Next
        Return True ' Invalid character.
    End Function
End Class
