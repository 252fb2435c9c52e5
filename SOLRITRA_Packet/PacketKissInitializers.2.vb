Option Compare Text
Option Explicit On
Option Strict On
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading

Public Class PacketKissInitializers

    Public strErrorDescription As String = ""

    'The INI settings from the ARDOP Modem Setup Script (.aps) 
    Public objInitParameter As InitParameters

    'Execute the device specific initialization script and configure paramaters
    Public Function Initialize() As Boolean

        'Error if invalid number check baud rate number
        If Not IsNumeric(stcTNCProperties.SerialBaudRate) Then Logs.WriteException("[PacketInitializers] Bad baud rate value: " & stcTNCProperties.SerialBaudRate, False)

        ' Send control commands
        Dim strDebugText As String = "*** Initializing the " & stcTNCProperties.TNCType & " TNC" & Chr(CByte(13))

        ' Starts True, so a TNCType that matches none of the prefixes returns True without
        ' opening any port.
        Dim blnInitOK As Boolean = True

        'Initialize specific TNC
        'user .aps file settings instead of program defaults
        objInitParameter = LoadAPSParameters()
        ' Missing, unreadable or unparsable .aps stops here; LoadAPSParameters has already
        ' logged and queued the reason. Every initializer below therefore gets a non-Nothing
        ' objInitParameter.
        If objInitParameter Is Nothing Then Return False

        ' StartsWith is case-sensitive even under Option Compare Text, so TNCType must match
        ' these prefixes in their exact case.
        If stcTNCProperties.TNCType.StartsWith("SCS Tracker") Then
            '
            ' Initialize SCS Tracker in Host Mode
            '
            Dim objSCSTrackerHostInitializer As New SCSTrackerHostInitializer

            ' Send control text that initializes the TNC into host mode.
            blnInitOK = objSCSTrackerHostInitializer.InitializeTNC(objInitParameter)
            ' Close copies the same text into the initializer's own field, so reading it
            ' before or after Close gives the same result.
            strErrorDescription = objSCSTrackerHostInitializer.ErrorDescription
            objSCSTrackerHostInitializer.Close()

        ElseIf stcTNCProperties.TNCType.StartsWith("PTC-II") Then
            '
            ' Initialize PTC-II in Host Mode
            '
            Dim objSCSPTCIIInitializer As New SCSPTCIIInitializer

            ' Send control text that initializes the TNC into host mode.
            blnInitOK = objSCSPTCIIInitializer.InitializeTNC(objInitParameter)
            strErrorDescription = objSCSPTCIIInitializer.ErrorDescription
            objSCSPTCIIInitializer.Close()

        ElseIf stcTNCProperties.TNCType.StartsWith("PTC-7") Then
            '
            ' Initialize PTC-7 in Host Mode
            '
            Dim objSCSPTCIIInitializer As New SCSPTCIIInitializer

            ' Send control text that initializes the TNC into host mode.
            blnInitOK = objSCSPTCIIInitializer.InitializeTNC(objInitParameter)
            strErrorDescription = objSCSPTCIIInitializer.ErrorDescription
            objSCSPTCIIInitializer.Close()

        ElseIf stcTNCProperties.TNCType.StartsWith("Kenwood") Then
            '
            ' Initialize Kenwood HF TNC Mode
            '
            Dim objKenwoodInitializer As New KenwoodInitializer

            ' Send control text that initializes the TNC into host mode.
            blnInitOK = objKenwoodInitializer.InitializeTNC(objInitParameter)
            strErrorDescription = objKenwoodInitializer.ErrorDescription
            objKenwoodInitializer.Close()

        ElseIf stcTNCProperties.TNCType.StartsWith("TAPR") Then
            '
            ' Initialize TAPR 2 (TNC2,TNC2 Clone, DR-7400, DR-7800)
            '
            Dim objTAPRTNC2 As New TAPRTNC2Initializer

            ' Send control text that initializes the TNC into host mode.
            blnInitOK = objTAPRTNC2.InitializeTNC(objInitParameter)
            strErrorDescription = objTAPRTNC2.ErrorDescription
            objTAPRTNC2.Close()

        ElseIf stcTNCProperties.TNCType.StartsWith("KISS") Or stcTNCProperties.TNCType.StartsWith("TNC-X") Or stcTNCProperties.TNCType.StartsWith("TinyTracker") Then
            '
            ' Initialize the Generic KISS TNC
            '
            Dim objGenericInitializer As New GenericInitializer

            ' Send control text that initializes the TNC into host mode.
            blnInitOK = objGenericInitializer.InitializeTNC(objInitParameter)
            strErrorDescription = objGenericInitializer.ErrorDescription
            objGenericInitializer.Close()

        End If
        Return blnInitOK

    End Function

    'The INI settings of the ARDOP Modem Setup Script(.aps) are loaded.
    Public Function LoadAPSParameters() As InitParameters

        ' A new object on every call, so settings never carry over from an earlier load.
        Dim obj As InitParameters = New InitParameters
        Dim blnKissStart As Boolean = False
        Dim blnLog As Boolean = stcTNCProperties.LogInitialization

        ' A missing file is both logged and queued as an "R***" event, and Nothing is
        ' returned.
        If Not File.Exists(stcTNCProperties.TNCConfigFile) Then
            Logs.WriteException("[PacketInitializer] No TNC .aps file found.", True)
            queTNCEvents.Enqueue("R*** No TNC .aps file found.")
            If blnLog Then Logs.WriteTNCEvents("/// No TNC .aps file")
            Return Nothing
        End If

        Dim lines As String()
        Try
            lines = File.ReadAllLines(stcTNCProperties.TNCConfigFile)
        Catch ex As Exception
            Logs.WriteException("[PacketInitializer] Cannot open TNC .aps file.", True)
            queTNCEvents.Enqueue("R*** Cannot open TNC .aps file.")
            If blnLog Then Logs.WriteTNCEvents("/// Cannot open TNC .aps file")
            Return Nothing
        End Try

        For Each strLine In lines
            Try
                '' ..'; a semicolon precedes the comments within the script'"
                Dim astrLine As String() = strLine.Split(CChar(";"))
                astrLine(0) = astrLine(0).Trim

                '' Strip leading and trailing spaces, if the line is blank move to the next line
                If astrLine(0).Length = 0 Then Continue For

                ' Parse INIT file based on blank space between the *command* and its *value*
                Dim astrParams As String() = (astrLine(0).Trim).Split(CChar(" "))

                ' Only upper case!
                Select Case astrParams(0).Trim.ToUpper

                    ' KISSSTART and KISSEND only mark a block. Lines inside it that match a
                    ' keyword below are stored as settings and are not sent to the TNC; only
                    ' unrecognised lines go to lstKissStart.
                    Case "KISSSTART"
                        blnKissStart = True
                        Continue For

                    Case "KISSEND"
                        blnKissStart = False
                        Continue For

                    Case "TXDELAY"
                        ' Keyword and value must be separated by exactly one space. Two spaces
                        ' leave an empty second element and CInt("") throws; a keyword with no
                        ' value throws on the index. Either way the whole script is rejected.
                        obj.intTXDelay = CInt(astrParams(1))

                    Case "PERSISTANCE"
                        obj.intPersistance = CInt(astrParams(1))

                    Case "SLOTTIME"
                        obj.intSlottime = CInt(astrParams(1))

                    Case "FULLDUPLEX"
                        ' CBool accepts True/False or a number (0 is False, any other number
                        ' True); other text throws and rejects the script.
                        obj.blnFullDuplex = CBool(astrParams(1))

                    Case "MAXFRAMESIZE"
                        obj.intMaxFrameSize = CInt(astrParams(1))

                    Case "MAXFRAMES"
                        obj.intMaxFrames = CInt(astrParams(1))

                    Case "ACKTIMER"
                        obj.intACKTimer = CInt(astrParams(1))

                    Case "MAXRETRY"
                        obj.intMaxRetry = CInt(astrParams(1))

                    Case "MAXUSERS"
                        obj.intMaxUsers = CInt(astrParams(1))
                        ' Out-of-range values are reset to 10, not clamped: 0 becomes 10 and
                        ' 15 becomes 10.
                        If obj.intMaxUsers > 10 Or obj.intMaxUsers < 1 Then obj.intMaxUsers = 10  '' Code restriction

                    Case "POLLTHRESH"
                        obj.intPollThresh = CInt(astrParams(1))

                    Case "KISSEXIT"
                        obj.blnExitKiss = CBool(astrParams(1))

                    Case "ESCAPE"
                        ' one or more printable characters that trigger entry to host mode
                        obj.strEscapeChars = astrParams(1).Trim

                    Case "ESCAPEBYTES"
                        ' comma delimited list of decimal byte values each of which trigger host mode entry
                        obj.strEscapeBytes = astrParams(1).Trim

                    Case "IPOLL"
                        obj.blnPacketIPoll = CBool(astrParams(1))

                    Case "ACKMODE"
                        obj.blnPacketACKMODE = CBool(astrParams(1))

                    Case Else
                        ' The whole stripped line is kept and uppercased, values included,
                        ' e.g. "beacon every 0" is stored as "BEACON EVERY 0", so an argument
                        ' that needs lower case cannot be sent this way.
                        If blnKissStart Then obj.lstKissStart.Add(astrLine(0).Trim.ToUpper)

                End Select

            Catch ex As Exception
                ' A thread abort is not reported as a parse error; the runtime rethrows
                ' ThreadAbortException at the end of the Catch.
                If Not ex.ToString.Contains("ThreadAbortException") Then
                    queTNCEvents.Enqueue("R*** Error parsing .aps line: " & strLine)
                    Logs.WriteException("[PacketInitializer] Error parsing .aps line: " & strLine, True)
                    ' One bad line rejects the whole script, and Initialize then stops before
                    ' any port is opened.
                    Return Nothing
                End If
            End Try
        Next

        Return obj
    End Function

    ''' <summary>
    ''' Opens its own port with the same 8N1, no-handshake settings as SerialPortInitializer.
    ''' Open throws if another object still holds the port, and the Catch handles that.
    ''' </summary>
    Public Shared Sub ExitKiss()

        Dim objSerialPort As New SerialPort
        Dim bytKissExit() As Byte = {&HC0, &HFF, &HC0}       ''KissOff

        ' Open the serial port.
        Try

            objSerialPort.PortName = stcTNCProperties.SerialPort
            ' A non-numeric baud rate throws here and is handled by the Catch; Initialize only
            ' logs a bad value and does not stop.
            objSerialPort.BaudRate = CInt(stcTNCProperties.SerialBaudRate)
            objSerialPort.DataBits = 8
            objSerialPort.StopBits = StopBits.One
            objSerialPort.Parity = Parity.None
            objSerialPort.Handshake = Handshake.None
            objSerialPort.RtsEnable = True
            objSerialPort.DtrEnable = True

            Dim intTryCount As Integer
            For intTryCount = 1 To 5
                objSerialPort.Open()

                If objSerialPort.IsOpen Then
                    Exit For
                End If

                Thread.Sleep(90)
            Next

            If Not objSerialPort.IsOpen Then
                Logs.WriteException("[PacketExitKiss] Failed to open serial port on " & stcTNCProperties.SerialPort, False)
                objSerialPort.Dispose()
                objSerialPort = Nothing
                Exit Sub
            End If

        Catch ex As Exception
            ' Messages containing "The port" are not logged, but the port is still disposed
            ' and the sub exits.
            If Not ex.Message.Contains("The port") Then
                Logs.WriteException("[PacketExitKiss] " & ex.Message, False)
            End If
            objSerialPort.Dispose()
            objSerialPort = Nothing
            Exit Sub
        End Try

        'Send the Exit KissOff to the TNC in Host Mode Control
        objSerialPort.Write(bytKissExit, 0, bytKissExit.Length)
        ' WriteLine sends the port's NewLine, a line feed by default, after the KissOff frame.
        objSerialPort.WriteLine("")
        objSerialPort.Close()
        ' The same pause after Close and before Dispose as in SerialPortInitializer.Close.
        Thread.Sleep(intComCloseTime)
        objSerialPort.Dispose()

    End Sub

    ' The structures below store the INI settings
    Public Class InitParameters
        ''' <summary>
        ''' Defaults apply to any keyword absent from the .aps file.
        ''' </summary>
        Public intTXDelay As Integer = 0
        Public intPersistance As Integer = 0
        Public intSlottime As Integer = 0
        Public blnFullDuplex As Boolean = False
        Public intMaxFrameSize As Integer = 0
        Public intMaxFrames As Integer = 0
        Public intACKTimer As Integer = 0
        Public intMaxRetry As Integer = 0
        Public intMaxUsers As Integer = 0
        ''' <summary>
        ''' The only non-zero default.
        ''' </summary>
        Public intPollThresh As Integer = 30
        Public blnExitKiss As Boolean = False
        Public strEscapeChars As String = ""
        Public strEscapeBytes As String = ""
        ''' <summary>
        ''' Lines between KISSSTART and KISSEND, uppercased, in file order; each initializer
        ''' sends them in this order.
        ''' </summary>
        Public lstKissStart As List(Of String) = New List(Of String)
        Public blnPacketIPoll As Boolean
        Public blnPacketACKMODE As Boolean

    End Class

    Public Class SerialPortInitializer
        ' Members used to open the com port, and determine if common commonds succeeded.
        '
        Public strErrorDescription As String = ""
        ''' <summary>
        ''' Appended by DataReceivedEvent on the SerialPort event thread and cleared on the
        ''' caller's thread before each command; callers rely on fixed sleeps, not locks, so
        ''' text that arrives after the sleep is wiped by the next command's clear.
        ''' </summary>
        Public strCommandResponse As String = ""

        Public WithEvents objSerial As SerialPort

        Public blnInitOK As Boolean = False

        Public Sub New()

            ' Option Compare Text makes this test case-insensitive, so "tcp" also selects TCP
            ' mode.
            If stcTNCProperties.SerialPort = "TCP" Then

                'If no TCP parameters are saved, set values to defaults.
                If stcTNCProperties.TCPHost = Nothing Then
                    stcTNCProperties.TCPHost = "127.0.0.1"
                End If
                If stcTNCProperties.TCPPort = Nothing Then
                    stcTNCProperties.TCPPort = 8100
                End If

                Try
                    ' Connect and close at once: blnInitOK True only means something accepted
                    ' a connection at this moment. In TCP mode objSerial stays Nothing.
                    Dim TCPclient As Net.Sockets.TcpClient = New Net.Sockets.TcpClient(stcTNCProperties.TCPHost, stcTNCProperties.TCPPort)
                    TCPclient.Close()
                    blnInitOK = True

                Catch ex As Exception
                    strErrorDescription = "Failed to open TCP Connection. Modem may not be running."
                    Logs.WriteException("[PacketInitializer.PortOpen] " & ex.Message, False)
                    blnInitOK = False
                    Exit Sub
                End Try

                Exit Sub

            End If

            blnInitOK = False
            Try
                objSerial = New SerialPort
                ' The handler is attached before Open so that the first bytes after opening
                ' are captured.
                AddHandler objSerial.DataReceived, New SerialDataReceivedEventHandler(AddressOf DataReceivedEvent)

                objSerial.PortName = stcTNCProperties.SerialPort
                ' A threshold of 1 raises DataReceived as soon as any byte arrives, so replies
                ' are collected in pieces.
                objSerial.ReceivedBytesThreshold = 1
                objSerial.BaudRate = CInt(stcTNCProperties.SerialBaudRate)
                objSerial.DataBits = 8
                objSerial.StopBits = StopBits.One
                objSerial.Parity = Parity.None
                objSerial.Handshake = Handshake.None
                objSerial.RtsEnable = True
                objSerial.DtrEnable = True

                Dim intTryCount As Integer
                ' An Open that throws goes straight to the Catch; the loop only repeats when
                ' Open returns without the port being open.
                For intTryCount = 1 To 5
                    objSerial.Open()
                    If objSerial.IsOpen Then
                        Exit For
                    End If
                    Thread.Sleep(90)
                Next

                If Not objSerial.IsOpen Then
                    strErrorDescription = "Failed to open serial port on " & stcTNCProperties.SerialPort & ". Port may be in use by another application."
                    Logs.WriteException("[PacketInitializer.PortOpen] Failed to open serial port on " & stcTNCProperties.SerialPort, False)
                    objSerial.Dispose()
                    objSerial = Nothing
                    Exit Sub
                End If

            Catch ex As Exception

                strErrorDescription = "Failed to open serial port on " & stcTNCProperties.SerialPort & ". Port may be in use by another application."
                Logs.WriteException("[PacketInitializer.PortOpen] " & ex.Message, False)
                objSerial.Dispose()
                objSerial = Nothing
                Exit Sub
            End Try

            ' The only place blnInitOK becomes True for a serial port; every failure path
            ' exits with it False and objSerial Nothing.
            If objSerial IsNot Nothing Then blnInitOK = True

        End Sub

        ''' <summary>
        ''' Can be called more than once; after the first call only blnInitOK is reset.
        ''' </summary>
        Public Sub Close()

            If objSerial IsNot Nothing Then
                objSerial.Close()
                Thread.Sleep(intComCloseTime)
                objSerial.Dispose()
                objSerial = Nothing
            End If
            blnInitOK = False
        End Sub

        Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As SerialDataReceivedEventArgs)

            If objSerial IsNot Nothing AndAlso objSerial.IsOpen Then
                Dim intBuffCount As Integer = objSerial.BytesToRead
                Dim bytData(intBuffCount - 1) As Byte

                If objSerial.Read(bytData, 0, intBuffCount) <> intBuffCount Then
                    Logs.WriteException("[PacketInitializer.DataReceivedEvent] Byte count received does not match byte count expected", False)
                End If
                strCommandResponse &= GetString(bytData, 0, -1).Trim
            End If

        End Sub

    End Class

    Private Class SCSTrackerHostInitializer

        ' Local class used to bring the SCS Tracker from an unknown state into Host Mode
        ' ready for KISS entry or user control.
        '
        ' The legacy design used a timer to time event response from the TNC.
        ' That practice has been moved accross this .Net version (January 2014)
        ' in place via thread sleep "pauses" for processing.

        Private Const ESC As Char = ChrW(27)

        Private bytExitHostMode() As Byte = {0, 1, 5, 74, 72, 79, 83, 84, 48} ' <HOST>HOST0 
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}          ''KissOff

        Public strErrorDescription As String = ""

        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' After Close this returns the copy that Close saved.
        ''' </summary>
        Public Function ErrorDescription() As String
            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function
        ''' <summary>
        ''' Opens the port, recovers the Tracker, checks that S1 is answered, sends fixed
        ''' settings and then the script lines. Returns True even if some writes failed inside
        ''' the Try.
        ''' </summary>
        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean

            objSerialInitializer = New SerialPortInitializer

            ' Returns without Close so ErrorDescription can still read the port's error text;
            ' the caller's Close releases it.
            If objSerialInitializer.blnInitOK = False OrElse objSerialInitializer.objSerial Is Nothing Then Return False

            ' Return the SCS Tracker to a known state
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC returned False", False)
                Close()
                Return False
            End If

            ' Send control text that initializes the TNC into host mode.
            objSerialInitializer.strCommandResponse = ""

            UserCommand("S1")
            Thread.Sleep(300)
            ' The fixed 300 ms wait is all the time the Tracker gets; a "CHANNEL" reply
            ' arriving later counts as failure.
            If objSerialInitializer.strCommandResponse.Contains("CHANNEL") = False Then
                Close()
                Return False
            End If

            ' Send control text that initializes the TNC into host mode.
            Dim intBaudRate As Integer = 9600

            Try

                ' Commands go out 20 ms apart with no reply check, so rejected parameters go
                ' unnoticed; the Catch only covers exceptions from writing to the port.
                UserCommand("A0")
                UserCommand("E0")
                UserCommand("F500")
                UserCommand("MN")

                If intBaudRate <> 9600 Then

                    ' Set new Tracker's baud rate
                    'This command can generate an 'INVALID PARAMETER' error for TNCs with Firmware of 6.60 or older.
                    UserCommand("O4")
                    UserCommand("P160")
                    UserCommand("T30")
                    UserCommand("%XF2000")
                    UserCommand("W23")
                    UserCommand("%B1200")

                Else

                    'This command can generate an 'INVALID PARAMETER' error for TNCs with Firmware of 6.60 or older.
                    UserCommand("O4")
                    UserCommand("P160")
                    UserCommand("T30")
                    UserCommand("%XF500")
                    UserCommand("W20")
                    UserCommand("%B9600")

                End If

                UserCommand("R1")
                UserCommand("Y1")
                UserCommand("Z0")
                UserCommand("@D0")      'diddle
                UserCommand("@F0")      'formfeed
                UserCommand("@I60")     'persist timer in ms
                UserCommand("@T2150")    'rx to tx delay in hundreths of a second
                UserCommand("@T318000") 'listen timer
                UserCommand("@U0")          ''auto connect digi used for initialization.
                UserCommand("@V0")          ''auto connect digi used for initialization.
                UserCommand("%A0")
                UserCommand("%F1700")

            Catch
                ' The error is only logged; initialization still goes on to the script lines.
                Logs.WriteException("SCSTracketHostInitializer.InitializeTNC A] " & Err.Description, True)
            End Try

            If objIni Is Nothing Then
                Close()
                Return False
            Else

                ' Send any block of custom kisstart initialization lines, issues by the start command file
                For Each strLine In objIni.lstKissStart
                    ' Script lines get the same ESC prefix and CR suffix as the fixed
                    ' commands.
                    UserCommand(strLine)
                Next
            End If

            Close()
            Return True
        End Function
        ''' <summary>
        ''' Clears the reply buffer, writes ESC, the command and CR, then waits 20 ms. The reply
        ''' is not awaited or checked.
        ''' </summary>
        Private Sub UserCommand(ByVal strCommand As String)
            ' Clear the response buffer so it contains only the response to this command
            objSerialInitializer.strCommandResponse = ""

            'Write the Parameter as a Command to the Port
            objSerialInitializer.objSerial.Write(ESC & strCommand & vbCr)

            Thread.Sleep(20)
        End Sub

        Private Function RecoverTNC() As Boolean

            UserCommand("S1")
            UserCommand("D")
            UserCommand("D")

            'Send ExitKiss
            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)

            'ESC sequence can not be in E1 alone.
            'Set a board to respond to ESC with "***
            Thread.Sleep(100)
            ' KissOff is sent first and given 100 ms, so a Tracker that was in KISS mode can
            ' take this as a command.
            objSerialInitializer.objSerial.Write(ESC & "E1" & vbCr)
            Thread.Sleep(50)

            ' Cleared just before "***" so that only the echo of it can satisfy the check
            ' below.
            objSerialInitializer.strCommandResponse = ""

            'Write to the Port
            objSerialInitializer.objSerial.Write("***" & vbCr)
            Thread.Sleep(50)

            'Come in a one second cycle
            Dim d As DateTime = Now
            ' Polls for one second. Finding "***" means the Tracker is already in a command
            ' state, and the byte probe is skipped.
            Do Until d.AddSeconds(1) <= Now
                'if the buffer has something in it and it contains "***"
                'Exit False
                If objSerialInitializer.strCommandResponse <> "" AndAlso objSerialInitializer.strCommandResponse.IndexOf("***") <> -1 Then
                    Return True
                Else
                    Thread.Sleep(50)
                End If
            Loop

            ' When the *** Fail to return, try every ASCII command to the TNC until it responds.
            ' This determines the Current Character set of the board.
            Dim strText As Byte() = New Byte() {1}
            ' Sends the single byte held in strText up to 256 times, 20 ms apart (about 5 s in
            ' all), stopping at the first byte of any reply.
            For strCount = 1 To 256
                objSerialInitializer.strCommandResponse = ""
                ' Write the Parameter as a Command to the Port
                objSerialInitializer.objSerial.Write(strText, 0, 1)
                Thread.Sleep(20)
                'Check Buffer
                If objSerialInitializer.strCommandResponse <> "" Then
                    Exit For
                Else
                    ' No reply after the 256th byte: recovery fails and InitializeTNC closes
                    ' the port.
                    If strCount = 256 Then
                        'TNC Did not respond, There is no recover strategie
                        Return False
                    End If
                End If
            Next

            'We have a response from the TNC, return it to ***-HOST mode.
            objSerialInitializer.strCommandResponse = ""
            ' Returns True without checking a reply; the S1 "CHANNEL" test in InitializeTNC is
            ' what confirms the Tracker.
            objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)                 '<HOST>HOST0
            Thread.Sleep(50)

            Return True 'Pass to Init Routine

        End Function
    End Class
    ''' <summary>
    ''' Also used for PTC-7 types. Brings the TNC to its command prompt and checks for a packet
    ''' modem before sending the script lines.
    ''' </summary>
    Private Class SCSPTCIIInitializer
        ' Local class used to bring the SCS PTC-II TNC from an unknown state into CMD-Host Mode
        ' ready for KISS entry or user control.

        Private bytExitHostMode() As Byte = {0, 1, 5, 74, 72, 79, 83, 84, 48} ' <HOST>HOST0 
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}          ''KissOff
        Public strErrorDescription As String = ""

        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean

            objSerialInitializer = New SerialPortInitializer

            If objSerialInitializer.blnInitOK = False OrElse objSerialInitializer.objSerial Is Nothing Then Return False

            ' Return the SCS TNC to a known state
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If

            ' Only text arriving within 200 ms counts; the ToUpper makes the "PAC" test
            ' case-insensitive.
            Command("PAC", 200)
            If Not objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                Logs.WriteException("{[PacketHostInitializer] '" & stcTNCProperties.TNCType & "' No packet modem detected", False)
                objSerialInitializer.strErrorDescription = "No packet modem detected"
                Close()
                Return False
            End If
            ' Only the "NO MODEM DETECTED" text fails this check; an empty or other reply
            ' passes.
            Command("BAUD", 500)
            If objSerialInitializer.strCommandResponse.ToUpper.Contains("NO MODEM DETECTED") Then
                Logs.WriteException("{[PacketHostInitializer] '" & stcTNCProperties.TNCType & "' No packet modem detected", False)
                objSerialInitializer.strErrorDescription = "No packet modem detected"
                Close()
                Return False
            End If

            If objIni Is Nothing Then
                Close()
                Return False
            Else

                ' Sent with CR and the default 50 ms wait, without the ESC prefix used for the
                ' Tracker.
                For Each strLine In objIni.lstKissStart
                    Command(strLine)
                Next
            End If

            Close()
            Return True
        End Function
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)

            objSerialInitializer.strCommandResponse = ""

            'Write the Parameter as a Command to the Port, append a CR to the Command
            objSerialInitializer.objSerial.Write(strCommand & vbCr)

            Thread.Sleep(intTimeout)

            Return
        End Sub

        Private Function RecoverTNC() As Boolean

            'Send a CR to see if there is a CMD Prompt
            Command("", 100)
            ' Command clears the buffer first, so only the reply to the second CR is tested
            ' below.
            Command("", 100)

            'Send ExitKiss, if currently in KISS Mode
            'Send ExitHost, if currently in Host/CMD Mode
            If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") = False And objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") = False Then
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                Thread.Sleep(100)
                Command("", 100)
            End If

            'At this point we may or may not have the TNC in CMD (Host) Prompt Mode
            Command("Quit", 50)
            ' Reset's own clear means the loop below sees only output produced after Reset was
            ' sent.
            Command("Reset", 50)

            'Come in a ten second cycle to allow for tunred off boards to warm up
            Dim d As DateTime = Now
            ' Ten seconds allow a board that was just switched on to come up.
            Do Until d.AddSeconds(10) <= Now
                'if the buffer has something in it and it contains CMD
                'Exit False
                If objSerialInitializer.strCommandResponse <> "" Then
                    If (objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") = True Or objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") = True) Then
                        'If we see "Packet Assembly Controller" we are in cmd mode
                        If (objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") = True) Then
                            ' On "PAC" a Quit is sent and True is returned at once, without
                            ' waiting for its reply.
                            Command("Quit", 50)
                        End If
                        Return True
                    Else
                        Thread.Sleep(50)
                    End If
                Else
                    Thread.Sleep(50)
                End If
            Loop

            'Recovery Failed
            objSerialInitializer.strErrorDescription = "Unable to recover TNC or TNC not found"
            Return False

        End Function

    End Class
    Private Class KenwoodInitializer
        ' Local class used to bring a KENWOOD transiever/TNC from an unknown state i Host Mode
        ' ready for KISS entry or user control.

        Private bytKenwoodExitConv() As Byte = {3, 3, 3}
        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}          ''KissOff
        Public strErrorDescription As String = ""

        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function


        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean

            objSerialInitializer = New SerialPortInitializer

            If objSerialInitializer.blnInitOK = False OrElse objSerialInitializer.objSerial Is Nothing Then Return False

            ' Return the KENWOOD TNC to VT-Conversation Mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If

            ' Replaces any ESCAPE value read from the .aps file for all Kenwood types. The
            ' change is made on the shared InitParameters object, so the caller sees it.
            objIni.strEscapeChars = "C"

            If objIni Is Nothing Then
                Close()
                Return False
            Else

                For Each strLine In objIni.lstKissStart
                    Command(strLine, 100)
                Next
            End If

            Close()
            Return True
        End Function
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)

            objSerialInitializer.strCommandResponse = ""

            'Write the Parameter as a Command to the Port, append a CR to the Command
            objSerialInitializer.objSerial.Write(strCommand & vbCr)

            Thread.Sleep(intTimeout)

            Return
        End Sub

        ''' <summary>
        ''' The exit bytes and KissOff go first so that a radio in either conversation or KISS
        ''' mode reaches a command state before the model commands.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            'send KenwoodExitconverse
            objSerialInitializer.objSerial.Write(bytKenwoodExitConv, 0, bytKenwoodExitConv.Length)

            'Send ExitKiss, if currently in KISS Mode
            Thread.Sleep(100)
            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Thread.Sleep(100)

            Command("", 50)

            'After the TM-D7 exits the high power allowed by Kenwood.
            ' This code is a work around to get the TNC to enter Kiss 
            ' Conversionmode and bring the radio back to 5W
            If stcTNCProperties.TNCType.Contains("TH-D7") Then
                Command("TC 1", 50)     'Turn transmit control on
                Command("TNC 2", 50)    'Put radio in TNC mode
                If stcTNCProperties.TNCType.Contains("A-Band") Then
                    Command("BC 0", 50)     'Set band to A-Band
                    Command("DTB 0", 50)    'Set data band to A-band
                Else
                    Command("BC 1", 50)     'Set band to B-Band
                    Command("DTB 1", 50)    'Set data band to B-band
                End If
                ' The longer 1500 ms wait gives the radio time to switch before the next
                ' command.
                Command("TC 0", 1500)    'Place into Packer mode
            End If

            ' This code applies to the TM-D7
            If stcTNCProperties.TNCType.Contains("TM-D700") Then
                Command("TC 1", 50)     'Turn transmit control on
                Command("TNC 2", 50)    'Put radio in TNC mode
                If stcTNCProperties.TNCType.Contains("A-Band") Then
                    Command("BC 0,0", 50)     'Set band to A-Band
                    Command("DTB 0", 50)    'Set data band to A-band
                Else
                    Command("BC 1,1", 50)     'Set band to B-Band
                    Command("DTB 1", 50)    'Set data band to B-band
                End If
                Command("TC 0", 1500)    'Place into Packer mode
            End If

            ' This code applies to the Kenwood TM-D710
            If stcTNCProperties.TNCType.Contains("TM-D710") Then
                Command("TC 1", 50)     'Turn transmit control on               
                ' Each TN command gets a 1000 ms wait before the next command is sent.
                Command("TN 1,0", 1000)  ' Data operations on Main band 1=main
                Command("TC 1", 50)     'Turn transmit control on
                If stcTNCProperties.TNCType.Contains("A-Band") Then
                    Command("TN 2,0", 1000)  ' turn on TNC A side
                Else
                    Command("TN 2,1", 1000)  ' turn on TNC B side
                End If
            End If

            ' This code applies to the Kenwood TS-2000
            If stcTNCProperties.TNCType.Contains("TS-2000") Then
                Command("TC 1", 50)     'Enable remote control (menu 540)
                Command("TC 0", 1000)   'Set TNC mode
            End If

            ' This last CR clears the buffer, so the five-second poll watches only for a
            ' prompt produced after it.
            Command("", 50)


            'Come in a five second cycle
            Dim d As DateTime = Now
            Do Until d.AddSeconds(5) <= Now
                'if the buffer has something in it and it contains CMD
                If objSerialInitializer.strCommandResponse <> "" AndAlso objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") = True Then
                    Return True 'Proceed to Init Routine
                Else
                    Thread.Sleep(50)
                End If
            Loop

            'Recovery Failed
            objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
            Return False

        End Function
    End Class
    Private Class TAPRTNC2Initializer
        ' Local class used to bring a TNC-2 comptible TNC from an unknown state i Host Mode
        ' ready for KISS entry or user control.

        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}          ''KissOff
        Public strErrorDescription As String = ""

        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub

        Public Function ErrorDescription() As String
            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean

            objSerialInitializer = New SerialPortInitializer

            If objSerialInitializer.blnInitOK = False OrElse objSerialInitializer.objSerial Is Nothing Then Return False

            ' Return the TAPR TNC to VT-Conversation Mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If


            If objIni Is Nothing Then
                Close()
                Return False
            Else

                For Each strLine In objIni.lstKissStart
                    ' Each script line gets 100 ms, and its reply is not checked.
                    Command(strLine, 100)
                Next

            End If

            Close()
            Return True
        End Function
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)

            objSerialInitializer.strCommandResponse = ""

            'Write the Parameter as a Command to the Port, append a CR to the Command
            objSerialInitializer.objSerial.Write(strCommand & vbCr)

            Thread.Sleep(intTimeout)

            Return
        End Sub

        ''' <summary>
        ''' Recovery is only KissOff, a CR and a two-second wait for "CMD"; any other reply
        ''' fails.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            'Send ExitKiss, if currently in KISS Mode
            objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Thread.Sleep(100)

            Command("", 50)

            'Come in a two second cycle
            Dim d As DateTime = Now
            Do Until d.AddSeconds(2) <= Now
                'if the buffer has something in it and it contains CMD
                If objSerialInitializer.strCommandResponse <> "" AndAlso objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") = True Then
                    Return True 'Proceed to Init Routine
                Else
                    Thread.Sleep(50)
                End If
            Loop

            'Recovery Failed
            objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
            Return False

        End Function

    End Class
    Private Class GenericInitializer
        ' 'Generic' Local class used to bring a TNC-2 comptible TNC from an unknown state i Host Mode
        ' ready for KISS entry or user control.

        Private bytExitKissMode() As Byte = {&HC0, &HFF, &HC0, 13}          ''KissOff
        Public strErrorDescription As String = ""

        Private objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If objSerialInitializer IsNot Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String
            If objSerialInitializer IsNot Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean

            objSerialInitializer = New SerialPortInitializer

            If objSerialInitializer.blnInitOK = False OrElse objSerialInitializer.objSerial Is Nothing Then Return False

            ' Return the TNC to a known state
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If

            ' Send any block of custom kisstart initialization lines, issues by the start command file
            For Each strLine In objIni.lstKissStart
                Command(strLine, 50)
            Next

            Close()
            Return True
        End Function
        Private Sub Command(ByVal strCommand As String, Optional ByVal intTimeout As Integer = 50)

            objSerialInitializer.strCommandResponse = ""

            'Write the Parameter as a Command to the Port, append a CR to the Command
            objSerialInitializer.objSerial.Write(strCommand & vbCr)

            Thread.Sleep(intTimeout)

            Return
        End Sub

        ''' <summary>
        ''' Always True; nothing is sent or read here.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            'Assume no recovery is necessary.
            Return True

        End Function

    End Class
End Class
