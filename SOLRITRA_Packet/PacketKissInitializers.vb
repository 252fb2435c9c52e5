Option Compare Text

''' <summary>
''' Loads the settings file into an InitParameters, picks a model-specific initializer from the
''' TNCType prefix, and copies that initializer's error text into strErrorDescription. ExitKiss is
''' Shared and works without an instance.
''' </summary>
Public Class PacketKissInitializers
    ''' <summary>
    ''' Filled only from the chosen initializer after its run. It stays empty when no TNCType prefix
    ''' matches or when the settings file fails to load.
    ''' </summary>
    Public strErrorDescription As String = ""
    ''' <summary>
    ''' Keeps the parsed settings after Initialize so callers can read them later. It is set to
    ''' Nothing when loading fails.
    ''' </summary>
    Public objInitParameter As InitParameters
    Public Function Initialize() As Boolean
        ' A non-numeric baud rate is only logged here; initialization goes on and the value is
        ' used as it is when the port is set up.
        If Not IsNumeric(stcTNCProperties.SerialBaudRate) Then Logs.WriteException("[PacketInitializers] Bad baud rate value: " & stcTNCProperties.SerialBaudRate, False)
        Dim strMessage As String = "*** Initializing the " & stcTNCProperties.TNCType & " TNC" & vbCr
        ' Starts True, so a TNCType that matches none of the prefixes below returns True without
        ' opening any port or sending anything.
        Dim blnSuccess As Boolean = True
        'Now initailize the TNC to pick up its KISS mode parameters
        'First, open the arp file to get KISS parameters
        objInitParameter = LoadAPSParameters()
        ' A missing, unreadable or unparsable settings file stops here, before any port is opened;
        ' LoadAPSParameters has already logged and queued the reason.
        If objInitParameter Is Nothing Then Return False

        ' Prefixes are tested in this order with String.StartsWith, which is case-sensitive and
        ' ignores Option Compare Text, so TNCType must match the casing shown. Each branch runs
        ' InitializeTNC, reads ErrorDescription before Close, then calls Close; InitializeTNC
        ' normally closes its own port, so this Close only does work if it did not.
        If stcTNCProperties.TNCType.StartsWith("SCS Tracker") Then
            Dim obj As New SCSTrackerHostInitializer
            blnSuccess = obj.InitializeTNC(objInitParameter)
            ' Read before Close because ErrorDescription returns the port object's text while that
            ' object exists and the copied field afterwards. Either way the same message comes
            ' back.
            strErrorDescription = obj.ErrorDescription
            obj.Close()
        ElseIf stcTNCProperties.TNCType.StartsWith("PTC-II") Then
            Dim obj As New SCSPTCIIInitializer
            blnSuccess = obj.InitializeTNC(objInitParameter)
            strErrorDescription = obj.ErrorDescription
            obj.Close()
        ElseIf stcTNCProperties.TNCType.StartsWith("PTC-7") Then
            Dim obj As New SCSPTCIIInitializer
            blnSuccess = obj.InitializeTNC(objInitParameter)
            strErrorDescription = obj.ErrorDescription
            obj.Close()
        ElseIf stcTNCProperties.TNCType.StartsWith("Kenwood") Then
            Dim obj As New KenwoodInitializer
            blnSuccess = obj.InitializeTNC(objInitParameter)
            strErrorDescription = obj.ErrorDescription
            obj.Close()
        ElseIf stcTNCProperties.TNCType.StartsWith("TAPR") Then
            Dim obj As New TAPRTNC2Initializer
            blnSuccess = obj.InitializeTNC(objInitParameter)
            strErrorDescription = obj.ErrorDescription
            obj.Close()
        ElseIf stcTNCProperties.TNCType.StartsWith("KISS") Or stcTNCProperties.TNCType.StartsWith("TNC-X") Or stcTNCProperties.TNCType.StartsWith("TinyTracker") Then
            Dim obj As New GenericInitializer
            blnSuccess = obj.InitializeTNC(objInitParameter)
            strErrorDescription = obj.ErrorDescription
            obj.Close()
        End If
        Return blnSuccess

    End Function
    ''' <summary>
    ''' Reads the settings file line by line into a fresh InitParameters. Keyword lines set fields
    ''' wherever they appear; other lines are kept as raw commands only inside a KISSSTART..KISSEND
    ''' block. Returns Nothing, after logging and queuing an "R***" event, if the file is missing,
    ''' unreadable or any line fails to parse.
    ''' </summary>
    Public Function LoadAPSParameters() As InitParameters
        ' Structure of a valid .aps file:
        ' line 2  TXDELAY 40
        ' line 3  PERSISTANCE 63
        ' line 4  SLOTTIME 10
        ' line 5  FULLDUPLEX TRUE
        ' line 6  MAXFRAMESIZE 128
        ' line 7  MAXFRAMES 1
        ' line 8  ACKTIMER 3000
        ' line 9  MAXRETRY 11
        ' line 10 MAXUSERS 1
        ' line 11 POLLTHRESH 60
        ' line 12 KISSEXIT TRUE
        '
        ' these parameters are optional     
        'KISSSTART
        'CHKCMD KissParam=Hostparam:'NO KISS commands for this TNC
        'CHKCMD KissParam=FLOWOFF:0D
        'CHKCMD KissParam=FLOWON:0D

        Dim objReturn As New InitParameters
        ' Tracks whether parsing is inside a KISSSTART..KISSEND block. Non-keyword lines before
        ' KISSSTART or after KISSEND are dropped without notice.
        Dim blnDoLines As Boolean = False
        ' Read once, so the extra event logging below follows the setting that was in force when
        ' loading began.
        Dim blnLogInitialization As Boolean = stcTNCProperties.LogInitialization
        ' only commands between KISSSTART and KISSEND are valid
        If Not IO.File.Exists(stcTNCProperties.TNCConfigFile) Then
            Logs.WriteException("[PacketInitializer] No TNC .aps file found.", True)
            queTNCEvents.Enqueue("R*** No TNC .aps file found.")
            If blnLogInitialization Then Logs.WriteTNCEvents("/// No TNC .aps file")
            Return Nothing
        End If
        Dim strarrLines As String()
        Try
            ' ReadAllLines loads the whole file at once, so the file is not held open while the
            ' lines are parsed.
            strarrLines = IO.File.ReadAllLines(stcTNCProperties.TNCConfigFile)
        Catch ex As Exception
            Logs.WriteException("[PacketInitializer] Cannot open TNC .aps file.", True)
            queTNCEvents.Enqueue("R*** Cannot open TNC .aps file.")
            If blnLogInitialization Then Logs.WriteTNCEvents("/// Cannot open TNC .aps file")
            Return Nothing
        End Try
        For Each strLine In strarrLines
            Try
                ' Everything after the first semicolon is treated as a comment. For example,
                ' "TXDELAY 40 ; key-up" becomes "TXDELAY 40" after the trim.
                Dim strarrLine As String() = strLine.Split(";")
                strarrLine(0) = strarrLine(0).Trim
                ' Blank lines and comment-only lines are skipped before any keyword match.
                If strarrLine(0).Length = 0 Then Continue For
                ' Splits on single spaces, so the value must be the second token: "TXDELAY 40"
                ' gives {"TXDELAY","40"}, while "TXDELAY  40" gives an empty second token. That
                ' empty token fails conversion and rejects the whole file, and a keyword with no
                ' value throws on strarrCmd(1) with the same result.
                Dim strarrCmd As String() = strarrLine(0).Trim.Split(" ")
                ' The keyword is upper-cased before matching, so keywords are case-insensitive.
                Select Case strarrCmd(0).Trim.ToUpper
                    ' A KISSSTART line is only a marker and is never added to lstKissStart. A
                    ' second KISSSTART just keeps collecting.
                    Case "KISSSTART"    ' start kiss parameters
                        blnDoLines = True
                    Case "KISSEND"
                        blnDoLines = False
                    Case "TXDELAY"
                        ' The string token is converted implicitly to the field's type. A
                        ' non-numeric value throws and is handled by the catch below, which
                        ' rejects the file.
                        objReturn.intTXDelay = strarrCmd(1)
                    Case "PERSISTANCE"
                        objReturn.intPersistance = strarrCmd(1)
                    Case "SLOTTIME"
                        objReturn.intSlottime = strarrCmd(1)
                    Case "FULLDUPLEX"
                        ' Boolean fields accept strings such as TRUE or FALSE through the implicit
                        ' conversion. Anything that cannot be converted throws and rejects the
                        ' file.
                        objReturn.blnFullDuplex = strarrCmd(1)
                    Case "MAXFRAMESIZE"
                        objReturn.intMaxFrameSize = strarrCmd(1)
                    Case "MAXFRAMES"
                        objReturn.intMaxFrames = strarrCmd(1)
                    Case "ACKTIMER"
                        objReturn.intACKTimer = strarrCmd(1)
                    Case "MAXRETRY"
                        objReturn.intMaxRetry = strarrCmd(1)
                    Case "MAXUSERS"
                        objReturn.intMaxUsers = strarrCmd(1)
                        ' Out-of-range values are forced to 10 rather than to the nearest bound: 0
                        ' becomes 10, 15 becomes 10, and 5 stays 5.
                        If (objReturn.intMaxUsers > 10) Or (objReturn.intMaxUsers < 1) Then objReturn.intMaxUsers = 10
                    Case "POLLTHRESH"
                        objReturn.intPollThresh = strarrCmd(1)
                    Case "KISSEXIT"
                        objReturn.blnExitKiss = strarrCmd(1)
                    Case "ESCAPE"
                        ' Only the first space-separated token after the keyword is kept, so a
                        ' value containing spaces is cut at the first space.
                        objReturn.strEscapeChars = strarrCmd(1).Trim 'This is likely not used, but keep it for now.
                    Case "ESCAPEBYTES"
                        objReturn.strEscapeBytes = strarrCmd(1).Trim
                    Case "IPOLL"
                        objReturn.blnPacketIPoll = strarrCmd(1)
                    Case "ACKMODE"
                        objReturn.blnPacketACKMODE = strarrCmd(1)
                    Case Else
                        ' Applies only inside a KISSSTART block. The whole line, with its comment
                        ' removed and upper-cased, is kept in file order, and each initializer
                        ' later sends these lines to the modem in that order. Keyword lines inside
                        ' the block still set fields and are not added here.
                        If blnDoLines Then objReturn.lstKissStart.Add(strarrLine(0).Trim.ToUpper)
                End Select
            Catch ex As Exception
                ' A thread abort skips the logging, the queued event and the Return Nothing below,
                ' so it is not reported as a parse error.
                If ex.ToString.Contains("ThreadAbortException") Then Exit Try
                queTNCEvents.Enqueue("R*** Error parsing .aps line: " & strLine)
                Logs.WriteException("[PacketInitializer] Error parsing .aps line: " & strLine, True)
                ' One bad line discards everything parsed so far, so Initialize fails without
                ' touching the port.
                Return Nothing
            End Try
        Next
        ' Keywords absent from the file leave their InitParameters defaults in place.
        Return objReturn
    End Function
    ''' <summary>
    ''' Container for the parsed settings. Fields missing from the file keep the defaults shown, and
    ''' the initializers send lstKissStart to the modem line by line.
    ''' </summary>
    Public Class InitParameters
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
        ''' This is the only non-zero default, and it applies when the file has no POLLTHRESH line.
        ''' </summary>
        Public intPollThresh As Integer = 30
        Public blnExitKiss As Boolean = False
        Public strEscapeChars As String = ""
        Public strEscapeBytes As String = ""
        ''' <summary>
        ''' Ordered list of upper-cased command lines from the KISSSTART block. It is empty when the
        ''' file has no such block.
        ''' </summary>
        Public lstKissStart As New List(Of String)
        Public blnPacketIPoll As Boolean
        Public blnPacketACKMODE As Boolean
    End Class

    ''' <summary>
    ''' Opens the link in its constructor and reports the outcome through blnInitOK and
    ''' strErrorDescription. On serial it also gathers every received byte into strCommandResponse,
    ''' which the initializers clear before each command and then poll.
    ''' </summary>
    Public Class SerialPortInitializer
        Public strErrorDescription As String = ""
        ''' <summary>
        ''' Written on the serial port's event thread and cleared or read on the caller's thread. It
        ''' only grows between clears, so checks look for a substring anywhere in the accumulated
        ''' text.
        ''' </summary>
        Public strCommandResponse As String = ""
        ''' <summary>
        ''' Stays Nothing in TCP mode and after any failed open, so callers must check it before
        ''' writing.
        ''' </summary>
        Public WithEvents objSerial As System.IO.Ports.SerialPort
        Public blnInitOK As Boolean = False
        ''' <summary>
        ''' Opening happens here, not in a separate call. Constructing the object leaves either an
        ''' open port with blnInitOK True or a failure text with blnInitOK False.
        ''' </summary>
        Sub New()
            ' With Option Compare Text this comparison is case-insensitive, so "tcp" also selects
            ' the TCP path.
            If (stcTNCProperties.SerialPort = "TCP") Then
                'TCP TNC used to talk to an external SOLRITRA Relay.

                If stcTNCProperties.TCPHost = vbNullString Then
                    stcTNCProperties.TCPHost = "127.0.0.1"
                End If
                If stcTNCProperties.TCPPort = 0 Then
                    stcTNCProperties.TCPPort = 8100
                End If
                Try
                    ' Only checks that something accepts a connection. The socket is closed at
                    ' once, and this class never sends a command over TCP.
                    Dim tcpSocket As New System.Net.Sockets.TcpClient(stcTNCProperties.TCPHost, stcTNCProperties.TCPPort)
                    tcpSocket.Close()
                    blnInitOK = True
                Catch ex As Exception
                    strErrorDescription = "Failed to open TCP Connection to port " & stcTNCProperties.TCPHost & " port " & stcTNCProperties.TCPPort & " for " & stcTNCProperties.TNCType & ". Modem may not be running."
                    Logs.WriteException("[PacketInitializer.PortOpen] " & ex.Message, False)
                    blnInitOK = False
                End Try
            Else
                'set up the serial port to be fast, to read in groups
                blnInitOK = False
                Try
                    objSerial = New IO.Ports.SerialPort()
                    ' when a serial event happens call DataReceivedEvent 
                    AddHandler objSerial.DataReceived, AddressOf DataReceivedEvent
                    objSerial.PortName = stcTNCProperties.SerialPort
                    ' A threshold of 1 raises DataReceived as soon as any byte arrives, so short
                    ' replies reach strCommandResponse without waiting for a batch.
                    objSerial.ReceivedBytesThreshold = 1
                    objSerial.BaudRate = stcTNCProperties.SerialBaudRate
                    objSerial.DataBits = 8
                    objSerial.StopBits = IO.Ports.StopBits.One
                    objSerial.Parity = IO.Ports.Parity.None
                    objSerial.Handshake = IO.Ports.Handshake.None
                    objSerial.RtsEnable = True
                    objSerial.DtrEnable = True
                    Dim strErr As String = ""
                    ' Each attempt clears strErr, so the logged text comes from the last failed
                    ' attempt only. The 90 ms pause happens only when Open returned without an
                    ' exception but the port is still closed; after an exception the next attempt
                    ' starts at once.
                    For i = 1 To 5 'Try up to 5 times to Open the port.
                        strErr = ""
                        Try
                            objSerial.Open()
                            If objSerial.IsOpen Then Exit For
                            Threading.Thread.Sleep(90)
                        Catch
                            strErr = Err.Description
                        End Try
                    Next i
                    If Not objSerial.IsOpen Then
                        strErrorDescription = "Failed to open serial port on " & stcTNCProperties.SerialPort & ". Port may be in use by another application."
                        If strErr <> "" Then
                            Logs.WriteException("[PacketInitializer.PortOpen] Failed to open serial port on " & stcTNCProperties.SerialPort & ": " & strErr, False)
                        Else
                            Logs.WriteException("[PacketInitializer.PortOpen] Failed to open serial port on " & stcTNCProperties.SerialPort, False)
                        End If
                        Try
                            ' Disposal errors are ignored so that the failure already recorded
                            ' above is the one reported.
                            objSerial.Dispose()
                        Catch
                        End Try
                        objSerial = Nothing
                    End If
                Catch ex As Exception
                    strErrorDescription = "Failed to open serial port on " & stcTNCProperties.SerialPort & ". Port may be in use by another application."
                    Logs.WriteException("[PacketInitializer.PortOpen] " & ex.Message, False)
                    Try
                        objSerial.Dispose()
                    Catch
                    End Try
                    objSerial = Nothing
                End Try
                ' objSerial is Nothing after either failure path, so this is the only place the
                ' serial path reports success.
                If Not objSerial Is Nothing Then blnInitOK = True
            End If

        End Sub
        ''' <summary>
        ''' Closes the port, waits intComCloseTime before disposing it, and clears blnInitOK. A
        ''' second call skips the port work and only resets the flag.
        ''' </summary>
        Public Sub Close()
            If Not objSerial Is Nothing Then
                Try
                    objSerial.Close()
                Catch
                End Try
                ' The wait sits between Close and Dispose, so the device gets time after the port
                ' closes before the resources are released.
                Threading.Thread.Sleep(intComCloseTime)
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
            End If
            blnInitOK = False
        End Sub

        ''' <summary>
        ''' Runs on the serial port's own event thread, not the caller's, each time at least one
        ''' byte is waiting.
        ''' </summary>
        Private Sub DataReceivedEvent(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs)
            ' this subroutine is Called when RS-232 data arrives at the serial port.
            Try
                ' Close sets objSerial to Nothing, so an event that arrives during or after Close
                ' returns here instead of reading a closed port.
                If objSerial Is Nothing Then Exit Sub
                If objSerial.IsOpen = False Then Exit Sub

                '---- Read contents of serial input buffer as byte array
                Dim iToRead As Integer
                Try
                    iToRead = objSerial.BytesToRead
                Catch ex As Exception
                    Logs.WriteException("[PacketInitializer.DataReceivedEvent] error getting bytes to read: " & ex.Message, False)
                    Exit Sub
                End Try
                ' The buffer is sized to the byte count read just before. With zero bytes waiting
                ' it is an empty array and nothing is appended.
                Dim bytBuffer(iToRead - 1) As Byte
                Dim iRead As Integer
                Try
                    iRead = objSerial.Read(bytBuffer, 0, iToRead)
                Catch ex As Exception
                    Logs.WriteException("[PacketInitializer.DataReceivedEvent] error reading data: " & ex.Message, False)
                    Exit Sub
                End Try
                ' A short read is only logged, and processing continues with the buffer as it is.
                If iRead <> iToRead Then Logs.WriteException("[PacketInitializer.DataReceivedEvent] Byte count received does not match byte count expected", False)
                ' Each chunk is trimmed before it is appended, so whitespace and line endings at
                ' chunk edges are dropped and the text of two chunks can run together.
                Dim strChunk As String = GetString(bytBuffer, 0, -1).Trim
                Dim strOld As String
                Do
                    strOld = strCommandResponse
                Loop Until Threading.Interlocked.CompareExchange(strCommandResponse, strOld & strChunk, strOld) Is strOld
            Catch ex As Exception
                Logs.WriteException("[PacketInitializer.DataReceivedEvent] exception: " & ex.Message, False)
            End Try
        End Sub


    End Class
    ''' <summary>
    ''' Drives an SCS Tracker in this order: recover it from host or KISS mode, check that it
    ''' answers, send a fixed set of ESC-prefixed setup commands, then send the file's KISSSTART
    ''' lines and close the port.
    ''' </summary>
    Private Class SCSTrackerHostInitializer
        ''' <summary>
        ''' Every command is prefixed with this character. UserCommand sends it before the command
        ''' text.
        ''' </summary>
        Const ESC As Char = Chr(27)
        ''' <summary>
        ''' Byte sequence sent by RecoverTNC as its last step, used only when the quick "***" check
        ''' fails.
        ''' </summary>
        Dim bytExitHostMode As Byte() = {0, 1, 5, 74, 72, 79, 83, 84, 48}
        Dim bytExitKissMode As Byte() = {192, 255, 192, 13}   '<c0><ff><c0> <cr>
        Public strErrorDescription As String = ""
        Dim objSerialInitializer As SerialPortInitializer

        ''' <summary>
        ''' Copies the port object's error text before releasing the object, so ErrorDescription
        ''' still returns that text afterwards.
        ''' </summary>
        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        ''' <summary>
        ''' objIni is passed ByRef but only read here. Steps run in this order: open the port,
        ''' RecoverTNC, S1 check for "CHANNEL", fixed setup commands, the lstKissStart lines, then
        ''' Close.
        ''' </summary>
        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean
            'exit host mode
            'exit kiss mode
            'configure kiss mode
            'exit converse
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then
                ' Queued with the "R***" prefix used for the other events. The port object's own
                ' failure text is still available through ErrorDescription.
                queTNCEvents.Enqueue("R*** Initialization failed for " & stcTNCProperties.TNCType)
                Return False
            End If
            'Exit host and kiss mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC returned False", False)
                Close()
                Return False
            End If
            '==============================

            objSerialInitializer.strCommandResponse = "" 'send a return to overcome the remember last command thing.
            ' S1 is sent after the response is cleared. Its reply must contain "CHANNEL" within
            ' the 20 ms inside UserCommand plus the 300 ms sleep below, or initialization stops.
            UserCommand("S1")
            System.Threading.Thread.Sleep(300)
            ' Contains is case-sensitive, so only an upper-case "CHANNEL" passes.
            If Not objSerialInitializer.strCommandResponse.Contains("CHANNEL") Then
                Close()
                Return False
            End If
            Dim mCurrentBaudRate As Integer = 9600
            ' Any exception in this block is only logged, and initialization goes on to the
            ' KISSSTART lines. UserCommand catches its own write errors.
            Try
                UserCommand("A0") 'do not answer calls
                UserCommand("E0") 'Echo off, if supported
                UserCommand("F500") 'wait .5 seconds after carrier detect before XMIT (improves responsiveness)
                UserCommand("MN") ' monitor off

                If mCurrentBaudRate <> 9600 Then
                    UserCommand("O4") ' no monitor header line on received packets
                    UserCommand("P160") ' retries 16
                    UserCommand("T30") ' turn on RTS 300 msec before sending data to passthrough, to turn on LED
                    UserCommand("%XF2000") ' xmit 2 flags at start of packet
                    UserCommand("W23") ' window width for reject recovery
                    UserCommand("%B1200") ' 1200 baud
                Else
                    UserCommand("O4") ' no monitor header line on received packets
                    UserCommand("P160") ' retries 16
                    UserCommand("T30") ' turn on RTS 300 msec before sending data to passthrough, to turn on LED
                    UserCommand("%XF500") ' xmit 5 flags at start of packet
                    UserCommand("W20") ' window width for reject recovery
                    UserCommand("%B9600") ' bit rate
                End If


                ' Each UserCommand clears strCommandResponse first, so the replies to these
                ' settings are thrown away; only the S1 reply above is ever checked.
                UserCommand("R1") 'reports current state of TNC
                UserCommand("Y1") 'report channel state change
                UserCommand("Z0") 'don't report new packet arrival
                UserCommand("@D0") 'Display PTC-II Setup parameters
                UserCommand("@F0") 'Display PTC-II Vesrsion Info
                '@F2 is API Part #. On subsequent boots, SOLRITRA Express can read this information
                '   extract the part # and confirm that it is a known valid KISS modem  
                UserCommand("@I60") '@I50 says "Load PTT appropriate for SCS..." Valid for 1200 baud. 30 or 10 might work for 9600. 40 or 20 better. 60 is better yet. See if it works...
                UserCommand("@T2150") ' digipeat delay is 215 msec
                UserCommand("@T318000") 'Time PTC-II spends looking for a free channel
                UserCommand("@U0") 'xmit null addresses
                UserCommand("@V0") 'No alarm
                UserCommand("%A0") ' turn off amateur specific functions
                UserCommand("%F1700") ' set the flag character
            Catch
                Logs.WriteException("SCSTracketHostInitializer.InitializeTNC A] " & Err.Description, True)
            End Try
            '==============================
            If objIni Is Nothing Then
                Close()
                Return False
            End If
            ' Each file line is sent with the ESC prefix and a 20 ms pause, and its reply is not
            ' checked.
            For Each strLine In objIni.lstKissStart
                UserCommand(strLine)
            Next
            ' The method reports True whether or not the modem answered these lines.
            Close() 'Close in order to exit from KISS mode.
            Return True
        End Function

        ''' <summary>
        ''' Clears the shared response before writing, so any later check sees only text that
        ''' arrived after this command. The fixed 20 ms pause is the only pacing, and write errors,
        ''' including a port that is Nothing, are logged and swallowed.
        ''' </summary>
        Private Sub UserCommand(ByVal strCommand As String)
            objSerialInitializer.strCommandResponse = "" 'send a return to overcome the remember last command thing.
            Try
                objSerialInitializer.objSerial.Write(ESC & strCommand & vbCr)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.User command to modem exception: " & ex.Message, True)
            End Try
            Threading.Thread.Sleep(20)
        End Sub

        ''' <summary>
        ''' Returns True if "***" comes back within about one second. Otherwise it tries to wake the
        ''' device one byte at a time and then sends the exit-host sequence. It returns False only
        ''' when the port is missing or 256 wake bytes get no reply at all.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            'goal 1: exit kiss, even if we are in host mode
            '      exit kiss with S1, D, D, <c0><ff><c0><cr>
            '      exit host mode with E1
            '      check to see if we are still live at this point
            '      exit host mode with <00><01><05><j><h><o><s><t><0>  "!  |  JHOST   0"??? 
            'goal 2: prepare TNC for use in Kiss Mode
            '      leave Kiss Mode
            '       D  (command mode)
            '       D  (command mode)
            '       <c0><ff><c0><cr>
            '              
            'goal 2: exit Converse mode ("D"), so that SOLRITRA Trimode can send commands
            'Get the TNC out of host mode
            If objSerialInitializer Is Nothing Then Return False
            If objSerialInitializer.objSerial Is Nothing Then Return False
            ' S1, D, D and the exit-KISS bytes are sent without checking any reply, so the same
            ' sequence runs whatever mode the device is in.
            UserCommand("S1")
            UserCommand("D")
            UserCommand("D")
            Dim tmeStart As DateTime
            Try
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Exit kiss mode exception: " & ex.Message, True)
            End Try
            System.Threading.Thread.Sleep(100)
            'Get the E command parameter set to 1 so that we do not get re-entered into host mode.
            Try
                ' E1 is written directly rather than through UserCommand, so the response is
                ' cleared only afterwards, just before the probe.
                objSerialInitializer.objSerial.Write(ESC & "E1" & vbCr)
                System.Threading.Thread.Sleep(50)
                objSerialInitializer.strCommandResponse = ""
                ' The "***" probe is written without the ESC prefix. The loop below waits for
                ' "***" to appear in the response.
                objSerialInitializer.objSerial.Write("***" & vbCr) 'see if something is alive at this point.
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Test for live connection exception: " & ex.Message, True)
            End Try
            System.Threading.Thread.Sleep(50)
            tmeStart = Now
            ' Polls every 50 ms for up to one second. For example, a reply that arrives 300 ms
            ' after the probe returns True on the next poll and skips the reset below.
            Do While tmeStart.AddSeconds(1) > Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    ' A match anywhere in the accumulated response text counts.
                    If objSerialInitializer.strCommandResponse.IndexOf("***") <> -1 Then
                        Return True
                    End If
                End If
                System.Threading.Thread.Sleep(50)
            Loop
            'OK, we need to reset the TNC.
            Dim bytExtendHostMode As Byte() = {1}
            Try
                Dim intCounter As Integer = 1
                ' Each pass clears the response, writes one byte and waits 20 ms, and any text
                ' counts as a reply. The counter starts at 1 and returns False on the 256th silent
                ' pass, so at most 256 bytes (about 5.1 s) are sent and the Loop Until test never
                ' ends the loop.
                Do
                    objSerialInitializer.strCommandResponse = ""
                    objSerialInitializer.objSerial.Write(bytExtendHostMode, 0, 1)
                    System.Threading.Thread.Sleep(20)
                    If objSerialInitializer.strCommandResponse <> "" Then Exit Do
                    If intCounter = 256 Then
                        Return False
                    End If
                    intCounter = intCounter + 1
                Loop Until intCounter > 256
                '<00><01><05><J><H><O><S><T><0>  Disconnect and re-enter host mode. Works on PTC-II
                objSerialInitializer.strCommandResponse = ""
                ' Sent once after the device has answered. Its reply is not read, and the method
                ' returns True after 50 ms regardless.
                objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
            Catch ex As Exception
                ' An exception in the wake loop or in this write is only logged, and the method
                ' still returns True.
                Logs.WriteException("PacketKissInitializers.Exit host mode exception: " & ex.Message, True)
            End Try
            System.Threading.Thread.Sleep(50) '  Wait a little while to see if we come back into full command mode
            Return True

        End Function

    End Class
    ''' <summary>
    ''' Drives a PTC-II or PTC-7: recovers it to a prompt, confirms a packet modem with PAC and
    ''' BAUD, then sends the KISSSTART lines and closes. Commands go out as plain text plus CR, with
    ''' no escape prefix.
    ''' </summary>
    Private Class SCSPTCIIInitializer
        Dim bytExitHostMode As Byte() = {0, 1, 5, 74, 72, 79, 83, 84, 48}
        Dim bytExitKissMode As Byte() = {192, 255, 192, 13}   '<c0><ff><c0> <cr>
        Public strErrorDescription As String = ""
        Dim objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        ''' <summary>
        ''' Follows the same outline as the Tracker version, but detection relies on the PAC reply
        ''' and the BAUD reply instead of S1 and CHANNEL.
        ''' </summary>
        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean
            'exit host mode
            'exit kiss mode

            'configure kiss mode
            'exit converse
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then
                queTNCEvents.Enqueue("R*** Initialization failed for " & stcTNCProperties.TNCType)
                Return False
            End If
            'Exit host and kiss mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If

            ' The 200 ms wait is the whole window for the reply. The check below looks at whatever
            ' arrived in that time, upper-cased.
            Command("PAC", intTimeout:=200) ' leaves you in converse
            If Not objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                Logs.WriteException("{[PacketHostInitializer] '" & stcTNCProperties.TNCType & "' No packet modem detected", False)
                ' The text is set on the port object before Close, so Close copies it into this
                ' class and ErrorDescription returns it.
                objSerialInitializer.strErrorDescription = "No packet modem detected"
                Close()
                Return False
            End If

            ' Only the exact text "NO MODEM DETECTED" fails here. Silence or any other reply
            ' within 500 ms passes.
            Command("BAUD", intTimeout:=500) ' we are actually banging on the modem. might need longer timeout
            If objSerialInitializer.strCommandResponse.ToUpper.Contains("NO MODEM DETECTED") Then
                Logs.WriteException("{[PacketHostInitializer] '" & stcTNCProperties.TNCType & "' No packet modem detected", False)
                objSerialInitializer.strErrorDescription = "No packet modem detected"
                Close()
                Return False
            End If
            '==============================
            If objIni Is Nothing Then
                Close()
                Return False
            End If
            ' Each line goes out with the default 50 ms pause, and its reply is ignored.
            For Each strLine In objIni.lstKissStart
                Command(strLine)
            Next
            Close() 'Close in order to exit from KISS mode.
            Return True
        End Function
        ''' <summary>
        ''' Clears the response, writes the command with a CR, then sleeps intTimeout ms. Callers
        ''' read strCommandResponse right after, so intTimeout is the reply window. Write errors are
        ''' logged and swallowed.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = "" 'send a return to overcome the remember last command thing.
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Command to modem exception: " & ex.Message, True)
            End Try
            Threading.Thread.Sleep(intTimeout)
        End Sub
        ''' <summary>
        ''' Returns True once CMD or PAC shows up within 10 s after a Reset, sending a further Quit
        ''' when PAC is seen. Otherwise it sets the failure text and returns False.
        ''' </summary>
        Private Function RecoverTNC() As Boolean

            '1) D
            '2)D
            '3)D
            '4)if we see CMD<cr> or PAC<CR> works!!
            '5)Else<C0><ff><c0><cr>
            '      exit host mode with <00><01><05><j><h><o><s><t><0>  "!  |  JHOST   0"??? 
            'goal 2: prepare TNC for use in Kiss Mode
            '      leave Kiss Mode
            '       D  (command mode)
            '       D  (command mode)
            '       <c0><ff><c0><cr>
            '              
            'goal 2: exit Converse mode ("D"), so that SOLRITRA Trimode can send commands

            Command("", intTimeout:=100)
            ' Command clears the response, so the check below sees only the replies to this second
            ' empty line.
            Command("", intTimeout:=100) 'This should wake up the TNC from KissMode and are cheap insurance.

            ' When neither prompt came back, the exit-KISS and exit-host sequences are sent 100 ms
            ' apart, followed by another empty line.
            If Not objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") And
          Not objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then 'We did not get back to a
                Try
                    objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
                    System.Threading.Thread.Sleep(100)
                    objSerialInitializer.objSerial.Write(bytExitHostMode, 0, bytExitHostMode.Length)
                Catch ex As Exception
                    Logs.WriteException("PacketKissInitializers.Exit host mode exception: " & ex.Message, True)
                End Try
                System.Threading.Thread.Sleep(100)
                Command("", intTimeout:=100) 'This should wake up the TNC from host mode and are cheap insurance.

            End If

            ' Quit and Reset are sent on every path. Because Command clears the response, the poll
            ' below sees only what arrived after Reset was sent.
            Command("Quit")
            Command("Reset")

            Dim tmeStart As DateTime = Now
            ' Polls every 50 ms for up to 10 s, and either prompt ends the wait with success.
            Do While tmeStart.AddSeconds(10) > Now
                If objSerialInitializer.strCommandResponse <> "" Then
                    If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Or
                    objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("PAC") Then
                            ' When PAC is present, one more Quit is sent before the method returns
                            ' True.
                            Command("Quit")
                        End If
                        Return True
                    End If
                End If
                System.Threading.Thread.Sleep(50)
            Loop
            ' Set on the port object so that Close copies it and the caller's ErrorDescription
            ' shows it.
            objSerialInitializer.strErrorDescription = "Unable to recover TNC or TNC not found"
            Return False

        End Function
    End Class
    ''' <summary>
    ''' Drives Kenwood radios: sends a fixed byte group and the exit-KISS bytes, runs model-specific
    ''' commands chosen by substrings of TNCType, waits for CMD, then sends the KISSSTART lines with
    ''' 100 ms pauses and closes.
    ''' </summary>
    Private Class KenwoodInitializer
        ''' <summary>
        ''' Three-byte group written first by RecoverTNC, 100 ms before the exit-KISS bytes.
        ''' </summary>
        Dim bytKenwoodExitConv As Byte() = {3, 3, 3}
        Dim bytExitKissMode As Byte() = {192, 255, 192, 13}   '<c0><ff><c0> <cr>
        Public strErrorDescription As String = ""
        Dim objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean
            'exit host mode
            'exit kiss mode

            'configure kiss mode
            'exit converse
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then
                queTNCEvents.Enqueue("R*** Initialization failed for " & stcTNCProperties.TNCType)
                Return False
            End If
            'Exit host and kiss mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If

            ' The escape characters are fixed to "C" for Kenwood, replacing any ESCAPE value read
            ' from the file.
            objIni.strEscapeChars = "C"

            If objIni Is Nothing Then
                Close()
                Return False
            End If
            ' Each line gets a 100 ms pause here, double the default.
            For Each strLine In objIni.lstKissStart
                Command(strLine, intTimeout:=100)
            Next
            Close() 'Close in order to exit from KISS mode.
            Return True
        End Function
        ''' <summary>
        ''' Clears the response, writes the command with a CR, then sleeps intTimeout ms, which is
        ''' the reply window for the caller's next check.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = "" 'send a return to overcome the remember last command thing.
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Command to modem exception: " & ex.Message, True)
            End Try
            Threading.Thread.Sleep(intTimeout)
        End Sub
        ''' <summary>
        ''' Fails at once if the port or TNCType is missing. Otherwise it runs the wake sequence,
        ''' then every model block that matches, then waits up to 5 s for CMD.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            If objSerialInitializer Is Nothing Then Return False
            If objSerialInitializer.objSerial Is Nothing Then Return False
            If stcTNCProperties.TNCType Is Nothing OrElse stcTNCProperties.TNCType = "" Then
                'Something is very wrong, this should not happen. Do a debug break point here.
                Return False
            End If

            Try
                objSerialInitializer.objSerial.Write(bytKenwoodExitConv, 0, bytKenwoodExitConv.Length)
                System.Threading.Thread.Sleep(100)
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Recover TNC exception: " & ex.Message, True)
            End Try
            System.Threading.Thread.Sleep(100)
            ' Empty line after the exit-KISS bytes. Its reply is thrown away when the next Command
            ' clears the response.
            Command("")
            'Now reset the mode to send commands
            If stcTNCProperties.TNCType.Contains("TH-D7") Then
                Command("TC 1")
                Command("TNC 2")
                ' Types containing "A-Band" use the 0 variants of these commands; all other types
                ' use the 1 variants.
                If stcTNCProperties.TNCType.Contains("A-Band") Then
                    Command("BC 0")
                    Command("DTB 0")
                Else
                    Command("BC 1")
                    Command("DTB 1")
                End If
                ' The last command of the block gets a longer 1500 ms wait.
                Command("TC 0", intTimeout:=1500)
            End If
            If stcTNCProperties.TNCType.Contains("TM-D700") Then
                Command("TC 1")
                Command("TNC 2")
                If stcTNCProperties.TNCType.Contains("A-Band") Then
                    Command("BC 0,0")
                    Command("DTB 0")
                Else
                    Command("BC 1,1")
                    Command("DTB 1")
                End If
                Command("TC 0", intTimeout:=1500)
            End If
            If stcTNCProperties.TNCType.Contains("TM-D710") Then
                Command("TC 1")
                ' TM-D710 sets TN in two steps, each preceded by TC 1 and followed by a 1000 ms
                ' wait.
                Command("TN 1,0", intTimeout:=1000)
                Command("TC 1")
                If stcTNCProperties.TNCType.Contains("A-Band") Then
                    Command("TN 2,0", intTimeout:=1000)
                Else
                    Command("TN 2,1", intTimeout:=1000)
                End If
            End If
            If stcTNCProperties.TNCType.Contains("TS-2000") Then
                Command("TC 1")
                Command("TC 0", intTimeout:=1000)
            End If

            ' This final empty line clears the response, so the loop checks only replies that come
            ' after it.
            Command("")
            Dim tmeStart As DateTime = Now
            ' The 5 s limit is tested at the top of each pass. The loop exits with True as soon as
            ' CMD appears, and a response without CMD keeps it waiting until the limit.
            Do
                If tmeStart.AddSeconds(5) > Now Then
                    If Not objSerialInitializer.strCommandResponse = "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                            Exit Do
                        End If
                    End If
                Else
                    ' Stored on the port object so that Close copies it for ErrorDescription.
                    objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
                    Return False
                End If
                System.Threading.Thread.Sleep(50)
            Loop
            Return True

        End Function
    End Class
    ''' <summary>
    ''' Drives a TAPR TNC-2 style device: exit-KISS bytes, an empty line, up to 2 s to see a CMD
    ''' prompt, then the KISSSTART lines at 100 ms each.
    ''' </summary>
    Private Class TAPRTNC2Initializer
        Dim bytExitKissMode As Byte() = {192, 255, 192, 13}   '<c0><ff><c0> <cr>
        Public strErrorDescription As String = ""
        Dim objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean
            'exit host mode
            'exit kiss mode

            'configure kiss mode
            'exit converse
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then
                queTNCEvents.Enqueue("R*** Initialization failed for " & stcTNCProperties.TNCType)
                Return False
            End If
            'Exit host and kiss mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If

            If objIni Is Nothing Then
                Close()
                Return False
            End If
            For Each strLine In objIni.lstKissStart
                Command(strLine, intTimeout:=100)
            Next
            Close() 'Close in order to exit from KISS mode.
            Return True
        End Function
        ''' <summary>
        ''' Clears the response, writes the command with a CR, then sleeps intTimeout ms before the
        ''' caller checks for a reply.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = "" 'send a return to overcome the remember last command thing.
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Command to modem exception: " & ex.Message, True)
            End Try
            Threading.Thread.Sleep(intTimeout)
        End Sub
        ''' <summary>
        ''' Unlike the other recoveries, this one has no Nothing check on the port. A write failure
        ''' is logged, and the CMD wait then decides the result.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            Try
                objSerialInitializer.objSerial.Write(bytExitKissMode, 0, bytExitKissMode.Length)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.RecoverTNC exception: " & ex.Message, True)
            End Try
            System.Threading.Thread.Sleep(100)

            Command("")

            Dim tmeStart As DateTime = Now
            Do
                ' Same shape as the Kenwood wait, but with a 2 s limit.
                If tmeStart.AddSeconds(2) > Now Then
                    If Not objSerialInitializer.strCommandResponse = "" Then
                        If objSerialInitializer.strCommandResponse.ToUpper.Contains("CMD") Then
                            Exit Do
                        End If
                    End If
                Else
                    objSerialInitializer.strErrorDescription = "Unable to Initialize TNC or TNC not found"
                    Return False
                End If
                System.Threading.Thread.Sleep(50)
            Loop
            Return True

        End Function
    End Class
    ''' <summary>
    ''' Used for plain KISS devices, with no recovery and no prompt check. On serial it sends the
    ''' KISSSTART lines with 50 ms pauses; on TCP it stops after the connection probe.
    ''' </summary>
    Private Class GenericInitializer
        Dim bytExitKissMode As Byte() = {192, 255, 192, 13}   '<c0><ff><c0> <cr>
        Public strErrorDescription As String = ""
        Dim objSerialInitializer As SerialPortInitializer

        Public Sub Close()
            If Not objSerialInitializer Is Nothing Then
                strErrorDescription = objSerialInitializer.strErrorDescription
                objSerialInitializer.Close()
                objSerialInitializer = Nothing
            End If
        End Sub
        Public Function ErrorDescription() As String
            If Not objSerialInitializer Is Nothing Then
                Return objSerialInitializer.strErrorDescription
            Else
                Return strErrorDescription
            End If
        End Function

        Public Function InitializeTNC(ByRef objIni As InitParameters) As Boolean
            'exit host mode
            'exit kiss mode

            'configure kiss mode
            'exit converse
            objSerialInitializer = New SerialPortInitializer
            If objSerialInitializer.blnInitOK = False Then
                queTNCEvents.Enqueue("R*** Initialization failed for " & stcTNCProperties.TNCType)
                Return False
            End If
            ' In TCP mode there is no serial port to write to, so success means only that the
            ' probe in the constructor connected.
            If stcTNCProperties.SerialPort = "TCP" Then
                Close()
                Return True
            End If

            'Exit host and kiss mode
            If Not RecoverTNC() Then
                Logs.WriteException("{[PacketInitializer] '" & stcTNCProperties.TNCType & "' RecoverTNC failed", False)
                Close()
                Return False
            End If
            For Each strLine In objIni.lstKissStart
                Command(strLine)
            Next
            Close() 'Close in order to exit from KISS mode.
            Return True
        End Function
        ''' <summary>
        ''' Clears the response, writes the command with a CR, then waits intTimeout ms; nothing
        ''' here reads the reply.
        ''' </summary>
        Private Sub Command(ByVal strCommand As String, Optional intTimeout As Integer = 50)
            objSerialInitializer.strCommandResponse = "" 'send a return to overcome the remember last command thing.
            Try
                objSerialInitializer.objSerial.Write(strCommand & vbCr)
            Catch ex As Exception
                Logs.WriteException("PacketKissInitializers.Command to modem exception: " & ex.Message, True)
            End Try
            Threading.Thread.Sleep(intTimeout)
        End Sub
        ''' <summary>
        ''' Always returns True, so the recovery check in InitializeTNC never fails for this type.
        ''' </summary>
        Private Function RecoverTNC() As Boolean
            Return True
        End Function
    End Class
    ''' <summary>
    ''' Opens its own serial port with the same settings as SerialPortInitializer but no receive
    ''' handler. It sends the exit-KISS bytes and a line ending, then closes, waits intComCloseTime
    ''' and disposes. Every failure is logged and ends the method without an error reaching the
    ''' caller.
    ''' </summary>
    Public Shared Sub ExitKiss()
        Dim objPort As New System.IO.Ports.SerialPort()
        ' Same three bytes as the exit-KISS arrays in the initializers but without their trailing
        ' CR. The line ending is added by WriteLine below.
        Dim bytExitKiss() As Byte = {192, 255, 192}
        Try
            objPort.PortName = stcTNCProperties.SerialPort
            objPort.BaudRate = stcTNCProperties.SerialBaudRate
            objPort.DataBits = 8
            objPort.StopBits = IO.Ports.StopBits.One
            objPort.Parity = IO.Ports.Parity.None
            objPort.Handshake = IO.Ports.Handshake.None
            objPort.RtsEnable = True
            objPort.DtrEnable = True

            Dim strErr As String = ""
            ' Same retry pattern as the constructor: up to five attempts, with the 90 ms pause
            ' only after an Open that raised no exception.
            For i = 1 To 5 'Try up to 5 times to Open the port.
                strErr = ""
                Try
                    objPort.Open()
                    If objPort.IsOpen Then Exit For
                    Threading.Thread.Sleep(90)
                Catch
                    strErr = Err.Description
                End Try
            Next i
            If Not objPort.IsOpen Then
                If strErr <> "" Then
                    Logs.WriteException("[PacketExitKiss] Failed to open serial port on " & stcTNCProperties.SerialPort & ": " & strErr, False)
                Else
                    Logs.WriteException("[PacketExitKiss] Failed to open serial port on " & stcTNCProperties.SerialPort, False)
                End If
                Try
                    objPort.Dispose()
                Catch
                End Try
                objPort = Nothing
                ' Nothing is sent when the port could not be opened.
                Exit Sub
            End If
        Catch ex As Exception
            'This exception message should go away when the SOLRITRA Trimode program
            'is running.
            If Not ex.Message.Contains("The port") Then Logs.WriteException("[PacketExitKiss] " & ex.Message, False)
            ' Messages containing "The port" are not logged. In every case the port is disposed
            ' and nothing is sent.
            Try
                objPort.Dispose()
            Catch
            End Try
            objPort = Nothing
            Exit Sub
        End Try
        Try
            objPort.Write(bytExitKiss, 0, bytExitKiss.Length)
            ' WriteLine("") sends only the port's NewLine, a line feed by default, after the three
            ' bytes.
            objPort.WriteLine("")
        Catch ex As Exception
            Logs.WriteException("[PacketKissExit] error writing exit KISS mode: " & ex.Message, False)
        End Try
        Try
            objPort.Close()
        Catch
        End Try
        ' Same pause as Close in SerialPortInitializer, placed between closing the port and
        ' disposing it.
        Threading.Thread.Sleep(intComCloseTime)
        Try
            objPort.Dispose()
        Catch
        End Try
        objPort = Nothing
    End Sub

End Class
