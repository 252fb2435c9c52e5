' A settings dialog for choosing between a TCP/IP link and a serial port, and for setting the port
' parameters and terminal options kept in Globals. On Load, the Globals values are copied into the
' controls. Update validates the TCP host:port entry, copies every control back into Globals,
' writes them to the INI file and closes with OK. Cancel closes without touching Globals. Option
' Compare Text makes the string Select Case matches below case-insensitive, so "none" still
' matches "None".
Option Compare Text

Public Class Setup
  Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
    ' Globals has not been changed at this point, so the caller can discard the dialog without any
    ' side effects.
    Me.DialogResult = Windows.Forms.DialogResult.Cancel
    Me.Close()
  End Sub

  Private Sub btnUpdate_Click(sender As System.Object, e As System.EventArgs) Handles btnUpdate.Click
    Dim strTemp() As String
    Dim blnTemp As Boolean, intTemp As Integer

    ' Do validation, starting with TCP/IP...
    blnTemp = True
    If Me.rdoUseTCP.Checked Then
      ' We want to use the Internet and the user must enter an IP address and port
      ' number in the format 123.123.123.123:1234 or abc.ggg.com:1234.
      ' So look for the colon separator...
      blnTemp = False
      ' The Globals address and port are assigned only once every check passes, so a rejected
      ' entry leaves the previous address and port in place. For example, "abc.ggg.com:1234" is
      ' accepted, while "abc:0" fails the range check and "a:b:80" fails because the split gives
      ' three items.
      If Me.txtURL.Text.IndexOf(":") <> -1 Then
        ' Now split at the separator...
        strTemp = Me.txtURL.Text.Trim().Split(":"c)
        ' Look for exactly 2 items..
        If strTemp.Length() = 2 Then
          ' Convert the right side into an integer...
          If IsNumeric(strTemp(1)) Then
            ' IsNumeric also accepts text such as "80.6", which CInt then rounds to a whole number
            ' before the range check.
            intTemp = CInt(strTemp(1))
            ' This limits valid ports to 1 through 65535.
            If intTemp > 0 And intTemp < 65536.0 Then
              ' Good port number - what's the IP address?
              Globals.strIPAddress = strTemp(0)
              Globals.intIPPort = intTemp
              blnTemp = True
            End If
          End If
        End If
      End If
    End If
    ' Choosing the serial port skips this check. On failure the dialog stays open and nothing is
    ' saved, and blnUseTCP keeps its previous value.
    If Not blnTemp Then
      MsgBox("Not a valid TCP/IP address/port entry...", vbInformation)
      Me.txtURL.Focus()
      Exit Sub
    End If

    ' Are we using TCP/IP?
    Globals.blnUseTCP = Me.rdoUseTCP.Checked

    ' The serial settings are saved even when TCP is chosen, so switching back later restores
    ' them.
    Globals.strSerialPort = Me.cmbPort.Text
    Globals.intBaudRate = CInt(Me.cmbBaudRate.Text)
    Globals.intDataBits = CInt(Me.cmbDataBits.Text)
    Globals.intWriteTimeout = CInt(Me.txtWriteTimeout.Text)
    ' If the text matches no case, the previous Globals value is kept. The numbers match the
    ' System.IO.Ports StopBits values, which is why "1.5" maps to 3 and not to a literal value.
    Select Case Me.cmbStopBits.Text
      Case "0" : Globals.intStopBits = 0
      Case "1" : Globals.intStopBits = 1
      Case "2" : Globals.intStopBits = 2
      Case "1.5" : Globals.intStopBits = 3
    End Select
    ' These numbers match the System.IO.Ports Parity values, from None = 0 to Space = 4.
    Select Case Me.cmbParity.Text
      Case "None" : Globals.intParity = 0
      Case "Odd" : Globals.intParity = 1
      Case "Even" : Globals.intParity = 2
      Case "Mark" : Globals.intParity = 3
      Case "Space" : Globals.intParity = 4
    End Select
    ' These numbers match the System.IO.Ports Handshake values. The combo lists RTS/CTS before
    ' XOn/XOff, but the mapping here is by text, not by list position.
    Select Case Me.cmbHandshake.Text
      Case "None" : Globals.intHandshake = 0
      Case "XOn/XOff" : Globals.intHandshake = 1
      Case "RTS/CTS" : Globals.intHandshake = 2
      Case "Both" : Globals.intHandshake = 3
    End Select
    Globals.blnRTSEnabled = Me.chkRTSEnable.Checked()
    Globals.blnDTREnabled = Me.chkDTREnable.Checked()

    ' Now we have to tweak the terminal window and thread operation...
    Globals.blnLocalEcho = Me.chkLocalEcho.Checked()
    Globals.blnWordWrap = Me.chkWordWrap.Checked()
    ' The three radio buttons are mutually exclusive, so exactly one of these assignments normally
    ' takes effect.
    If Me.rdoSendLine.Checked = True Then Globals.enmBufferType = Globals.BufferType.Line
    If Me.rdoSendWord.Checked = True Then Globals.enmBufferType = Globals.BufferType.Word
    If Me.rdoSendCharacter.Checked = True Then Globals.enmBufferType = Globals.BufferType.Character

    ' All the data is stored in the various variables defined in the 'public' module...
    ' Save to the .INI file...
    Properties_Save()
    Me.DialogResult = Windows.Forms.DialogResult.OK
    Me.Close()
  End Sub
  Private Sub InitializeComboBoxes()
    ' GetPortNames reads the ports present on the machine, so the list can be empty. Sorted keeps
    ' Items(0) as the first port alphabetically.
    Dim astrPortNames() As String = System.IO.Ports.SerialPort.GetPortNames(), strPortName As String
    Me.cmbPort.Sorted = True
    For Each strPortName In astrPortNames
      Me.cmbPort.Items.Add(strPortName)
    Next
    With Me.cmbBaudRate.Items
      .Add(110)
      .Add(300)
      .Add(1200)
      .Add(2400)
      .Add(4800)
      .Add(9600)
      .Add(19200)
      .Add(38400)
      .Add(57600)
      .Add(115200)
    End With
    With Me.cmbDataBits.Items
      .Add(5)
      .Add(6)
      .Add(7)
      .Add(8)
    End With
    With Me.cmbStopBits.Items
      .Add(0)
      .Add(1)
      .Add(1.5)
      .Add(2)
    End With
    With Me.cmbParity.Items
      .Add("None")
      .Add("Odd")
      .Add("Even")
      .Add("Mark")
      .Add("Space")
    End With
    With Me.cmbHandshake.Items
      .Add("None")
      .Add("RTS/CTS")
      .Add("XOn/XOff")
      .Add("Both")
    End With
  End Sub
  ''' <summary>
  ''' InitializeComboBoxes has to run before the port text is chosen, because the fallback reads
  ''' Items(0). Setting the radio buttons fires their CheckedChanged handlers, which enable the
  ''' matching group box.
  ''' </summary>
  Private Sub Properties_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
    Me.rdoUseTCP.Checked = Globals.blnUseTCP
    Me.rdoUseSerialPort.Checked = Not (Globals.blnUseTCP)
    ' With the default values this gives text such as "name:1234", which is the same format that
    ' btnUpdate_Click splits again.
    Me.txtURL.Text = Globals.strIPAddress & ":" & Globals.intIPPort.ToString()
    Me.InitializeComboBoxes()
    ' A saved port name is shown even if that port is no longer listed. Otherwise the first
    ' detected port is used, and the text is left empty when no ports exist.
    If Globals.strSerialPort <> "" Then
      Me.cmbPort.Text = Globals.strSerialPort
    ElseIf Me.cmbPort.Items.Count > 0 Then
      Me.cmbPort.Text = Me.cmbPort.Items(0)
    End If
    Me.cmbBaudRate.Text = Globals.intBaudRate.ToString()
    Me.cmbDataBits.Text = Globals.intDataBits.ToString()
    ' This reverses the mapping in btnUpdate_Click, so 3 is shown again as "1.5".
    Select Case Globals.intStopBits
      Case 0 : Me.cmbStopBits.Text = "0"
      Case 1 : Me.cmbStopBits.Text = "1"
      Case 2 : Me.cmbStopBits.Text = "2"
      Case 3 : Me.cmbStopBits.Text = "1.5"
    End Select
    Select Case Globals.intParity
      Case 0 : Me.cmbParity.Text = "None"
      Case 1 : Me.cmbParity.Text = "Odd"
      Case 2 : Me.cmbParity.Text = "Even"
      Case 3 : Me.cmbParity.Text = "Mark"
      Case 4 : Me.cmbParity.Text = "Space"
    End Select
    Select Case Globals.intHandshake
      Case 0 : Me.cmbHandshake.Text = "None"
      Case 1 : Me.cmbHandshake.Text = "XOn/XOff"
      Case 2 : Me.cmbHandshake.Text = "RTS/CTS"
      Case 3 : Me.cmbHandshake.Text = "Both"
    End Select
    Me.txtWriteTimeout.Text = Globals.intWriteTimeout.ToString()
    Me.chkRTSEnable.Checked = Globals.blnRTSEnabled
    Me.chkDTREnable.Checked = Globals.blnDTREnabled

    Me.chkLocalEcho.Checked = Globals.blnLocalEcho
    Me.chkWordWrap.Checked = Globals.blnWordWrap
    Select Case Globals.enmBufferType
      Case Globals.BufferType.Line : Me.rdoSendLine.Checked = True
      Case Globals.BufferType.Word : Me.rdoSendWord.Checked = True
      Case Globals.BufferType.Character : Me.rdoSendCharacter.Checked = True
    End Select
  End Sub
  ''' <summary>
  ''' This is called only after validation and after all Globals have been assigned. It writes every
  ''' setting under the "Properties" section, not just the ones that changed.
  ''' </summary>
  Private Sub Properties_Save()
    ' Save properties to the disk...
    ' Write the changed items, in the correct format...
    Globals.objINIFile.WriteBoolean("Properties", "DTR Enabled", Globals.blnDTREnabled)
    Globals.objINIFile.WriteBoolean("Properties", "Local Echo", Globals.blnLocalEcho)
    Globals.objINIFile.WriteBoolean("Properties", "RTS Enabled", Globals.blnRTSEnabled)
    Globals.objINIFile.WriteBoolean("Properties", "Use TCP", Globals.blnUseTCP)
    Globals.objINIFile.WriteBoolean("Properties", "Word Wrap", Globals.blnWordWrap)
    Globals.objINIFile.WriteInteger("Properties", "Baud Rate", Globals.intBaudRate)
    ' The BufferType enum is stored as its integer value.
    Globals.objINIFile.WriteInteger("Properties", "Buffer Type", Globals.enmBufferType)
    Globals.objINIFile.WriteInteger("Properties", "Data Bits", Globals.intDataBits)
    Globals.objINIFile.WriteInteger("Properties", "Handshake", Globals.intHandshake)
    Globals.objINIFile.WriteInteger("Properties", "IP Port", Globals.intIPPort)
    Globals.objINIFile.WriteInteger("Properties", "Parity", Globals.intParity)
    Globals.objINIFile.WriteInteger("Properties", "Stop Bits", Globals.intStopBits)
    Globals.objINIFile.WriteInteger("Properties", "Write Timeout", Globals.intWriteTimeout)
    Globals.objINIFile.WriteString("Properties", "IP Address", Globals.strIPAddress)
    Globals.objINIFile.WriteString("Properties", "Serial Port", Globals.strSerialPort)
    ' Flush is called once, after all the keys have been written.
    Globals.objINIFile.Flush()
  End Sub

  Private Sub rdoUseSerialPort_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rdoUseSerialPort.CheckedChanged
    ' Only the button that becomes checked acts. The handler for the button being unchecked does
    ' nothing, so each switch toggles the two groups exactly once.
    If Me.rdoUseSerialPort.Checked = True Then
      Me.grpSerialPort.Enabled = True
      Me.grpTCP.Enabled = False
    End If
  End Sub

  Private Sub rdoUseTCP_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rdoUseTCP.CheckedChanged
    If Me.rdoUseTCP.Checked = True Then
      Me.grpTCP.Enabled = True
      Me.grpSerialPort.Enabled = False
    End If
  End Sub

End Class
