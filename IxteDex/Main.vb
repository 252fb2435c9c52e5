' Runs a terminal window over the connection wrapped by Port. Main_Load fills the Globals settings
' from the INI file with defaults, creates the Logs folder and starts tmrMain. The first tick
' initializes the port; later ticks drain received bytes into the display and log and refresh the
' Connect and port menu captions. Keystrokes in txtKeyboard are sent as whole lines, words or
' single characters according to enmBufferType. Setup changes take effect through an application
' restart, and window geometry is saved on close. Option Compare Text makes the string comparisons
' here, such as the menu-caption checks, case-insensitive.
Option Compare Text

Imports System.Text
Imports System.IO

Public Class Main

    Private dlgSetup As Setup
    ''' <summary>
    ''' Created with the form, but InitializePort is deferred to the first tmrMain tick.
    ''' </summary>
    Private objPort As New Port()

    Private Sub Main_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        txtKeyboard.Focus()

    End Sub

    Private Sub Main_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed

        objPort.Close()

        ' Geometry is saved only in the Normal state, so minimized or maximized bounds never
        ' become the next start-up size.
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Main", "Top", Me.Top)
            objINIFile.WriteInteger("Main", "Left", Me.Left)
            objINIFile.WriteInteger("Main", "Width", Me.Width)
            objINIFile.WriteInteger("Main", "Height", Me.Height)
            objINIFile.Flush()
        End If

    End Sub

    Private Sub Main_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress

        txtKeyboard.Focus()

    End Sub

	''' <summary>
	''' Each setting falls back to its default when the INI key is absent; for example, a missing
	''' "Baud Rate" gives 9600. Buffer Type is stored as an integer, so 0, 1 and 2 map to Line, Word
	''' and Character, with Word as the default.
	''' </summary>
	Private Sub Main_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

		' Sends Debug output to the console as well.
		Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))

        Me.Top = objINIFile.GetInteger("Main", "Top", 100)
        Me.Left = objINIFile.GetInteger("Main", "Left", 100)
        Me.Width = objINIFile.GetInteger("Main", "Width", 640)
        Me.Height = objINIFile.GetInteger("Main", "Height", 400)
        strIPAddress = objINIFile.GetString("Properties", "IP Address", "")
        intIPPort = objINIFile.GetInteger("Properties", "IP Port", 8000)
        strSerialPort = objINIFile.GetString("Properties", "Serial Port", "COM1")
        intBaudRate = objINIFile.GetInteger("Properties", "Baud Rate", 9600)
        intDataBits = objINIFile.GetInteger("Properties", "Data Bits", 8)
        intStopBits = objINIFile.GetInteger("Properties", "Stop Bits", 1)
        intParity = objINIFile.GetInteger("Properties", "Parity", 0)
        intHandshake = objINIFile.GetInteger("Properties", "Handshake", 2)
        intWriteTimeout = objINIFile.GetInteger("Properties", "Write Timeout", 1000)
        blnRTSEnabled = objINIFile.GetBoolean("Properties", "RTS Enabled", True)
        blnDTREnabled = objINIFile.GetBoolean("Properties", "DTR Enabled", True)
        blnLocalEcho = objINIFile.GetBoolean("Properties", "Local Echo", False)
        blnWordWrap = objINIFile.GetBoolean("Properties", "Word Wrap", True)
        blnUseTCP = objINIFile.GetBoolean("Properties", "Use TCP", False)
        enmBufferType = CType(objINIFile.GetInteger("Properties", "Buffer Type", CInt(BufferType.Word)), BufferType)

        ' The Logs folder must exist before tmrMain_Tick and the keyboard handler append to
        ' strLog.
        If Not My.Computer.FileSystem.DirectoryExists(Application.StartupPath & "\Logs") Then
            My.Computer.FileSystem.CreateDirectory(Application.StartupPath & "\Logs")
        End If
        strLog = Application.StartupPath & "\Logs\Terminal.log"

        ' The clear-host and clear-KISS menus stay disabled until Connect succeeds.
        mnuClearHost.Enabled = False
        mnuClearKISS.Enabled = False

        ' The first tick only initializes the port; polling starts on the ticks after it.
        tmrMain.Start()

	End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click

        Dim dlgAbout As New About
        dlgAbout.ShowDialog()

    End Sub

    Private Sub mnuClearDisplay_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearDisplay.Click

        txtDisplay.Clear()
        txtKeyboard.Clear()
        txtKeyboard.Focus()

    End Sub

    Private Sub mnuClearHostKantronics_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearHostKantronics.Click

        Dim bytMessage() As Byte = {&HC0, &H71, &HC0} ' C0 (to end mailbox message) 71 (break) C0 (start command)
        ' The bytes go out as raw bytes rather than through the string overload of Write.
        objPort.Write(bytMessage)

    End Sub

    Private Sub mnuClearHostSCS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearHostSCS.Click

        Dim bytMessage() As Byte = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30} ' Chr(170) & Chr(170) & Chr(31) & Chr(193) & Chr(5) & "JHOST0"
        objPort.Write(bytMessage)

    End Sub

    Private Sub mnuClearHostTimewave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearHostTimewave.Click

        Dim bytMessage() As Byte = {&H1, &H4F, &H48, &H4F, &H4E, &H17}
        objPort.Write(bytMessage)

    End Sub

    Private Sub mnuClearKISS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuClearKISS.Click

        objPort.Write(New Byte() {&HC0, &HFF, &HC0})

    End Sub

    Private Sub mnuClearLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuClearLog.Click

        ' The next append through WriteAllText recreates the file, so logging carries on after a
        ' clear.
        If My.Computer.FileSystem.FileExists(strLog) Then
            My.Computer.FileSystem.DeleteFile(strLog)
        End If

    End Sub

    ''' <summary>
    ''' Toggles the connection. The clear menus are enabled only when Connect returns True, while
    ''' the Connect and port captions are updated later by tmrMain_Tick.
    ''' </summary>
    Private Sub mnuConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuConnect.Click

        If objPort.IsOpen Then
            objPort.Disconnect()
            mnuClearHost.Enabled = False
            mnuClearKISS.Enabled = False
        Else
            If objPort.Connect() Then
                mnuClearHost.Enabled = True
                mnuClearKISS.Enabled = True
            End If

        End If

    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        Me.Close()

    End Sub

    Private Sub mnuPortName_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPortName.Click

        ' dlgSetup stays non-Nothing while the dialog is open, which makes tmrMain_Tick skip
        ' polling. OK restarts the application so that Main_Load rereads the saved settings.
        dlgSetup = New Setup()
        dlgSetup.StartPosition = FormStartPosition.CenterParent
        If dlgSetup.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Application.Restart()
        End If
        dlgSetup = Nothing

    End Sub

    Private Sub mnuSetup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetup.Click

        ' Same flow as mnuPortName_Click: polling pauses while the dialog is open, and OK restarts
        ' the application.
        dlgSetup = New Setup()

        dlgSetup.StartPosition = FormStartPosition.CenterParent
        If dlgSetup.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Application.Restart()
        End If

        dlgSetup = Nothing

    End Sub

	Private Sub mnuViewLog_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewLog.Click

		' Opens the log with whatever program the system associates with its file type.
		If File.Exists(strLog) Then Process.Start(strLog)

    End Sub

	Private Sub ResetProperties()

        strSerialPort = "COM1"

        intBaudRate = 9600
        intStopBits = 1
        intParity = 0
        intHandshake = 2
        intWriteTimeout = 1000
        blnRTSEnabled = True
        blnDTREnabled = True
        blnLocalEcho = False
        blnWordWrap = True
        enmBufferType = BufferType.Line

    End Sub

    Private Sub tmrMain_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
        ' The Static flag survives across ticks, so only the very first tick runs InitializePort.
        Static blnActive As Boolean

        If Not blnActive Then
            blnActive = True

            objPort.InitializePort()
            Exit Sub
        End If

        ' Timer ticks keep firing while the modal Setup dialog is shown, so this check is what
        ' pauses reading.
        If dlgSetup Is Nothing Then ' Only check display if Setup is not active 

            If objPort.IsOpen Then

                Dim strTemp As New StringBuilder
                Dim strMessage As String

                ' Calls Read repeatedly until it returns Nothing. Zero bytes are dropped and each
                ' other byte has its high bit cleared; for example, &HC1 becomes &H41, "A".
                Do
                    Dim bytTemp() As Byte = objPort.Read
                    If bytTemp Is Nothing Then
                        Exit Do
                    Else
                        For Each bytSource As Byte In bytTemp
                            If bytSource <> 0 Then strTemp.Append(Chr(bytSource And &H7F))
                        Next
                    End If
                Loop

                strMessage = strTemp.ToString()

                ' LF is removed first and CR is then expanded, so "a" CR LF "b" becomes "a" CRLF
                ' "b", and a lone LF, as in "a" LF "b", gives "ab".
                strMessage = strMessage.Replace(vbLf, "")
                strMessage = strMessage.Replace(vbCr, vbCrLf)

                txtDisplay.AppendText(strMessage)

                ' Appends to the log on every tick, even when nothing was received.
                My.Computer.FileSystem.WriteAllText(strLog, strMessage, True)

                ' Captions are rewritten only when they differ, so the menu is not reset on every
                ' tick.
                If objPort.IsOpen = True And mnuConnect.Text <> "Disconnect" Then
                    mnuConnect.Text = "Disconnect"
                    If blnUseTCP = False Then
                        mnuPortName.Text = strSerialPort & " Open"
                    Else
                        mnuPortName.Text = strIPAddress & ":" & intIPPort.ToString & " Open"
                    End If
                End If

            Else

                If objPort.IsOpen = False And mnuConnect.Text <> "Connect" Then
                    mnuConnect.Text = "Connect"

                    If blnUseTCP = False Then
                        mnuPortName.Text = strSerialPort & " Closed"
                    Else
                        mnuPortName.Text = strIPAddress & ":" & intIPPort.ToString & " Closed"
                    End If

                End If
            End If

        End If

    End Sub

    Private Sub txtDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtDisplay.KeyUp

        txtKeyboard.Focus()

    End Sub

    Private Sub txtDisplay_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtDisplay.MouseUp

        txtKeyboard.Focus()

    End Sub

    Private Sub txtKeyboard_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtKeyboard.KeyPress

        ' When the port is closed, typed keys are discarded instead of being sent.
        If objPort.IsOpen Then
            ' Check for Control Characters
            If (Asc(e.KeyChar) < 32 And Asc(e.KeyChar) <> 13 And Asc(e.KeyChar) <> 8) Then

                ' For a control character other than CR or backspace (for example Ctrl+C, code 3),
                ' any pending text is flushed first and the control code is then sent by itself.
                objPort.Write(txtKeyboard.Text)

                If blnLocalEcho Then txtDisplay.AppendText(txtKeyboard.Text)    ' Local Echo

                txtKeyboard.Clear()

                ' Send Control Character immediately
                If blnLocalEcho Then txtDisplay.AppendText("[" & Asc(e.KeyChar).ToString & "]")
                objPort.Write(CStr(e.KeyChar))
                ' The key is replaced with Chr(0) instead of the control character.
                e.KeyChar = Chr(0)

            Else

                Select Case enmBufferType

                    Case BufferType.Line

                        ' In Line mode, other keys just edit the box, and the line is sent with a
                        ' trailing CR only on Enter.
                        If e.KeyChar = vbCr Then
                            If blnLocalEcho Then txtDisplay.AppendText(txtKeyboard.Text & vbCrLf)
                            Try
                                objPort.Write(txtKeyboard.Text & vbCr)
                            Catch
                            End Try
                            txtKeyboard.Clear()
                        End If

                    Case BufferType.Word

                        ' Backspace leaves Word mode early so it edits the pending word normally.
                        If e.KeyChar = Chr(8) Then
                            ' Backspace key
                            Exit Select
                        End If

                        ' A space sends the pending word plus the space and always logs it,
                        ' whether or not echo is on.
                        If e.KeyChar = " " Then ' Send With Space
                            If blnLocalEcho Then txtDisplay.AppendText(txtKeyboard.Text & " ")
                            Try
                                objPort.Write(txtKeyboard.Text & " ")
                                My.Computer.FileSystem.WriteAllText(strLog, txtKeyboard.Text & " ", True)
                            Catch
                            End Try
                            e.KeyChar = Chr(0)
                            txtKeyboard.Clear()
                        End If

                        ' Enter sends the word with CR; it is logged only when local echo is on.
                        If e.KeyChar = vbCr Then
                            If blnLocalEcho Then
                                txtDisplay.AppendText(txtKeyboard.Text & vbCrLf)
                                My.Computer.FileSystem.WriteAllText(strLog, txtKeyboard.Text & vbCrLf, True)
                            End If
                            Try
                                objPort.Write(txtKeyboard.Text & vbCr)
                            Catch
                            End Try
                            e.KeyChar = Chr(0)
                            txtKeyboard.Clear()
                        End If

                    Case BufferType.Character

                        ' Each key is sent at once. The echoed CR gets an LF added so the display
                        ' starts a new line, and the log gets CRLF.
                        If blnLocalEcho Then
                            txtDisplay.AppendText(e.KeyChar)
                            If e.KeyChar = vbCr Then
                                txtDisplay.AppendText(vbLf)
                                My.Computer.FileSystem.WriteAllText(strLog, vbCrLf, True)
                            Else
                                My.Computer.FileSystem.WriteAllText(strLog, CStr(e.KeyChar), True)
                            End If
                        End If
                        Try
                            objPort.Write(CStr(e.KeyChar))
                        Catch
                        End Try
                        e.KeyChar = Chr(0)
                        txtKeyboard.Clear()

                End Select

            End If

        Else
            txtKeyboard.Clear()
            e.KeyChar = Chr(0)
        End If

    End Sub

    Private Sub Main_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged

        ' The display fills the client area above the keyboard strip. For example, a client height
        ' of 400 with a 20-pixel keyboard and a 24-pixel menu leaves 356 for the display; the Send
        ' button sits to the right of the keyboard.
        txtDisplay.Width = Me.ClientRectangle.Width
        txtDisplay.Height = Me.ClientRectangle.Height - txtKeyboard.Height - mnuMain.Height
        txtKeyboard.Top = txtDisplay.Top + txtDisplay.Height
        txtKeyboard.Width = Me.ClientRectangle.Width - btnSend.Width
        btnSend.Top = txtKeyboard.Top
        btnSend.Left = txtKeyboard.Width

    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click

        ' Sends the typed text without appending CR, unlike Enter in Line or Word mode.
        objPort.Write(txtKeyboard.Text)

        If blnLocalEcho Then txtDisplay.AppendText(txtKeyboard.Text)    ' Local Echo

        txtKeyboard.Clear()
        txtKeyboard.Focus()

    End Sub
End Class
