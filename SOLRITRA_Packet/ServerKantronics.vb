Option Compare Text

Imports nsoftware.IPWorks
Imports System.Threading

Public Class ServerKantronics
    Implements ITNCDriver

    ''' <summary>
    ''' Upper bound in bytes for each of the two receive buffers; DataReceived clears both rather
    ''' than let either grow past it.
    ''' </summary>
    Private Const intMaxTNCInputBufferLength As Integer = 1048576

    ''' <summary>
    ''' Bytes left over after the last complete host-mode frame; they wait here until a later read
    ''' supplies the closing delimiter.
    ''' </summary>
    Private bytPartialFrame() As Byte = {}
    ''' <summary>
    ''' Raw bytes from the port. While blnHostMode is False, DataReceived leaves them here, which is
    ''' how IsCommandMode and IsHostMode see the modem's text replies. In host mode they are moved
    ''' into bytPartialFrame on each read.
    ''' </summary>
    Private bytSerialInData() As Byte = {}
    ''' <summary>
    ''' Written by Initialize before host mode is requested.
    ''' </summary>
    Private bytExitKiss() As Byte = {192, 255, 192}
    ''' <summary>
    ''' Written by Release before the port is closed.
    ''' </summary>
    Private bytExitHost() As Byte = {192, 113, 192}
    ''' <summary>
    ''' Text of the last command frame, set by DataReceived and read by SendCommand and Initialize;
    ''' after parsing it holds only the text between the four header bytes and the closing
    ''' delimiter.
    ''' </summary>
    Private strCommandReply As String
    Private strStatusReply As String
    ''' <summary>
    ''' Selects how DataReceived treats input: False keeps raw text for prompt detection, True
    ''' parses frames.
    ''' </summary>
    Private blnHostMode As Boolean
    ''' <summary>
    ''' Checked by OnPoll at the start and end of each pass; Initialize and Release set it to hold
    ''' polling off.
    ''' </summary>
    Private blnStopPolling As Boolean = False
    Private blnTNCAlive As Boolean
    Private blnCommandReply As Boolean
    Private blnDataReply As Boolean
    Private blnStatusReply As Boolean
    ''' <summary>
    ''' Packet length per radio port, indexed by port number minus one; index 1 stays 0 on
    ''' single-port models.
    ''' </summary>
    Private intPaclen(1) As Integer
    ''' <summary>
    ''' Free space the modem last reported. ProcessOutboundQueue sends only while it is above 1000
    ''' and subtracts each frame it writes. It starts at 0, so no queued frame goes out until a FREE
    ''' BYTES reply arrives.
    ''' </summary>
    Private intFreeBytes As Integer
    Private WithEvents objSerial As New Port
    ''' <summary>
    ''' Active radio sessions keyed by connection id as text; every add, remove and enumeration goes
    ''' through objConnectedCallsLock.
    ''' </summary>
    Private cllConnectedCalls As New Collection
    ''' <summary>
    ''' Guards cllConnectedCalls; DataReceived, the disconnect paths, RemoveConnectedCall and the
    ''' snapshot all lock on it.
    ''' </summary>
    Private objConnectedCallsLock As New Object
    Private objPollTimerLock As New Object
    ''' <summary>
    ''' Shared with ClosePollTimer, which sets it to Nothing; OnPoll compares its sender with this
    ''' field to drop ticks from a released timer.
    ''' </summary>
    Private tmrPoll As New System.Timers.Timer
    ''' <summary>
    ''' Set while DataReceived sets up a new connection, so ProcessOutboundQueue skips its periodic
    ''' status poll meanwhile.
    ''' </summary>
    Private blnPauseTNCPolling As Boolean = False


    ''' <summary>
    ''' Returns False and leaves bytBuffer unchanged when the result would pass the cap; Nothing or
    ''' empty input counts as success.
    ''' </summary>
    Private Function TryAppendTNCInput(ByRef bytBuffer() As Byte, ByVal bytIncoming() As Byte) As Boolean

        If bytIncoming Is Nothing OrElse bytIncoming.Length = 0 Then Return True
        ' Comparing against the remaining room, rather than adding the two lengths, keeps the test
        ' from overflowing. With 1,048,000 bytes buffered, 600 incoming bytes exceed the 576 left
        ' and are refused.
        If bytIncoming.Length > intMaxTNCInputBufferLength - bytBuffer.Length Then Return False

        Call AppendBuffer(bytBuffer, bytIncoming)
        Return True

    End Function

    ''' <summary>
    ''' Drops everything buffered in both stages, so any frame in progress is lost and parsing
    ''' starts again from the next delimiter in new data.
    ''' </summary>
    Private Sub DiscardOversizedTNCInput(ByVal strBufferName As String)

        ReDim bytSerialInData(-1)
        ReDim bytPartialFrame(-1)
        Call WriteException("[ServerKantronics.DataReceived] " & strBufferName & " exceeded " & intMaxTNCInputBufferLength.ToString & " bytes; buffers cleared.")
        queTNCEvents.Enqueue("R*** Oversized Kantronics input discarded; waiting for a valid frame.")

    End Sub

    ''' <summary>
    ''' 219 must be escaped before 192. The 192 step inserts 219 bytes, and escaping those again
    ''' would turn a 192 into 219 221 220 instead of 219 220.
    ''' </summary>
    Private Function AddEscapes(ByVal strData As String) As String

        AddEscapes = Replace(strData, Chr(219), Chr(219) & Chr(221))
        AddEscapes = Replace(AddEscapes, Chr(192), Chr(219) & Chr(220))

    End Function

    ''' <summary>
    ''' Byte version of the same escaping, used for outgoing data frames. The output starts at the
    ''' input length and grows by one element per escaped byte, so {65, 192, 66} becomes {65, 219,
    ''' 220, 66}.
    ''' </summary>
    Private Function AddEscapesBin(ByVal bytData() As Byte) As Byte()

        Dim bytReturn(bytData.Length - 1) As Byte
        Dim intI As Integer

        intI = 0
        For Each bytByte As Byte In bytData
            If bytByte = 219 Then
                ' Growing by exactly one before writing the two-byte pair keeps the array sized to
                ' its content; intI always points at the next free slot.
                ReDim Preserve bytReturn(bytReturn.Length)
                bytReturn(intI) = 219
                bytReturn(intI + 1) = 221
                intI = intI + 2
            ElseIf bytByte = 192 Then
                ReDim Preserve bytReturn(bytReturn.Length)
                bytReturn(intI) = 219
                bytReturn(intI + 1) = 220
                intI = intI + 2
            Else
                bytReturn(intI) = bytByte
                intI = intI + 1
            End If
        Next

        AddEscapesBin = bytReturn

    End Function

    ''' <summary>
    ''' Runs when the port reports received data and drains its receive queue. Each pass moves new
    ''' bytes into bytPartialFrame, cuts out every complete frame delimited by 192 bytes, and
    ''' dispatches on the type byte after the opening delimiter: C for command replies, D for data,
    ''' S for connection status. Bytes before the opening delimiter are discarded along with the
    ''' frame. Bytes after the last complete frame stay in bytPartialFrame for the next read. The
    ''' reply fields set here are polled by SendCommand on another thread.
    ''' </summary>
    Private Sub DataReceived() Handles objSerial.DataReceived

        Dim bytBytes() As Byte = Nothing
        Dim bytPacket() As Byte
        Dim intIndex, intNext As Integer
        Dim strFrameType As String
        Dim intPort, intConnectionId As Integer
        Dim strStream As String
        Dim strCallsign As String
        Dim objConnectedCall As ConnectedCall
        Dim objDisplayData As DisplayData
        Dim objDisconnectData As New DisplayData

        Do While objSerial.TryDequeueReceivedData(bytBytes)
            If Not TryAppendTNCInput(bytSerialInData, bytBytes) Then
                Call DiscardOversizedTNCInput("serial input buffer")
                Exit Sub
            End If

            ' Outside host mode the raw text stays in bytSerialInData for the prompt checks in
            ' IsCommandMode and IsHostMode.
            If Not blnHostMode Then Exit Do

            If Not TryAppendTNCInput(bytPartialFrame, bytSerialInData) Then
                Call DiscardOversizedTNCInput("partial frame buffer")
                Exit Sub
            End If
            ReDim bytSerialInData(-1)

            Try
                ' With no delimiter yet, no frame can start. Exit Do leaves the outer draining
                ' loop as well, and the bytes stay buffered for the next read.
                intIndex = IndexOf(192, bytPartialFrame)
                If intIndex = -1 Then Exit Do

                intNext = IndexOf(192, bytPartialFrame, intIndex + 1)

                ' Adjacent delimiters form an empty frame, so the later one is taken as the
                ' opening delimiter; for 192 192 68 … the frame starts at index 1.
                Do While intNext <> -1 And intNext - intIndex = 1
                    intIndex = intNext
                    intNext = IndexOf(192, bytPartialFrame, intIndex + 1)
                Loop

                Do While intNext <> -1
                    blnDataReply = False
                    blnCommandReply = False
                    blnStatusReply = False

                    ' The type byte follows the opening delimiter. The copy keeps both delimiters,
                    ' so a frame from index 0 to 6 gives a seven-byte packet.
                    strFrameType = Chr(bytPartialFrame(intIndex + 1))
                    ReDim bytPacket(intNext - intIndex)
                    Array.Copy(bytPartialFrame, intIndex, bytPacket, 0, bytPacket.Length)

                    ' The remainder starts after the closing delimiter. With 10 bytes and the
                    ' closing delimiter at 6, ReDim to 2 gives the 3 bytes at indexes 7 to 9; when
                    ' nothing follows, ReDim to -1 gives an empty array.
                    ReDim bytBytes(bytPartialFrame.Length - intNext - 2)
                    If bytBytes.Length > 0 Then Array.Copy(bytPartialFrame, intNext + 1, bytBytes, 0, bytBytes.Length)

                    bytPartialFrame = bytBytes

                    Select Case strFrameType
                        Case "C"
                            'command reply
                            dttTNCTimestamp = Now
                            strCommandReply = GetString(bytPacket)

                            ' A free-space report updates the send allowance before the reply text
                            ' is trimmed, because HostModeFlowControl counts tokens from the
                            ' untrimmed reply.
                            If strCommandReply.IndexOf("FREE BYTES") <> -1 Then
                                Call HostModeFlowControl(strCommandReply)
                            End If

                            ' Drops the opening delimiter, the type, port and stream characters
                            ' and the closing delimiter, so a seven-character frame carrying OK
                            ' becomes "OK".
                            strCommandReply = strCommandReply.Substring(4, strCommandReply.Length - 5)
                            blnCommandReply = True

                        Case "D"
                            'data frame
                            Call ProcessDataFrame(bytPacket)
                            blnDataReply = True

                        Case "S"
                            'status reply
                            strStatusReply = GetString(bytPacket).ToUpper.Replace(Chr(192), "")
                            blnStatusReply = True

                            ' The port arrives as an ASCII digit. On the dual-port KAM models,
                            ' numbers 1 and 2 are swapped relative to the application's port
                            ' numbering, and the same swap appears wherever frames are built.
                            intPort = bytPacket(2) - 48

                            If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
                                If intPort = 1 Then intPort = 2 Else intPort = 1
                            End If

                            strStream = Chr(bytPacket(3))
                            ' Port 1 with stream B gives id 11; a stream letter outside A to J
                            ' gives -1.
                            intConnectionId = GetConnectionId(intPort, strStream)
                            If strStatusReply.IndexOf("CONNECTED TO") <> -1 Then
                                If objMain IsNot Nothing Then
                                    If objMain.ConnectionDisplayIsEmpty() Then
                                        queTNCEvents.Enqueue("CLEAR")
                                    End If
                                End If

                                ' Substring(3) removes the type, port and stream characters from
                                ' the logged status text.
                                queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strStatusReply.Substring(3) & " " & TimestampEx())

                                If stcPortProperties(intPort - 1).PortEnabled Then
                                    blnPauseTNCPolling = True
                                    ' 12 is the length of CONNECTED TO. The remaining text is
                                    ' trimmed and cut at its first space or carriage return to
                                    ' leave the caller's callsign.
                                    strCallsign = strStatusReply.Substring(12 + strStatusReply.IndexOf("CONNECTED TO")).Trim
                                    strCallsign = strCallsign.Replace(vbCr, " ")
                                    If strCallsign.IndexOf(" ") <> -1 Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf(" ")).Trim
                                    ' The receive handler blocks for these two seconds, so no
                                    ' further incoming frames are parsed until the sign-on has
                                    ' been written.
                                    Thread.Sleep(2000)
                                    ' The sign-on goes straight to the port rather than through
                                    ' the call's outbound queue.
                                    Call SendImmediateMessage(intPort, strStream, strCallsign, stcPortProperties(intPort - 1).SignOn)
                                    stcPortProperties(intPort - 1).ConnectsDay += 1

                                    objConnectedCall = Nothing
                                    objConnectedCall.ConnectionId = intConnectionId
                                    objConnectedCall.Port = intPort
                                    objConnectedCall.Stream = strStream
                                    objConnectedCall.Callsign = strCallsign
                                    IoTrace("", "New Kantronics connection From " & objConnectedCall.Callsign)
                                    objConnectedCall.TelnetConnection = New TelnetConnection(objConnectedCall.Callsign, objConnectedCall.ConnectionId, False)
                                    objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)
                                    SyncLock objConnectedCallsLock
                                        ' The key is the id text. Adding an id that is already
                                        ' present raises an error, which the Catch below logs,
                                        ' skipping the rest of this pass.
                                        cllConnectedCalls.Add(objConnectedCall, intConnectionId.ToString)
                                    End SyncLock

                                    ' When no message server is reachable and relay use is off,
                                    ' the link is torn down right after the call was registered.
                                    If objWL2KInterop.CMSAvailable(False, 6, "") Is Nothing And Not stcSiteProperties.UseSOLRITRARelay Then
                                        Call DisconnectPacketLink(intConnectionId)
                                        blnPauseTNCPolling = False
                                        Exit Sub
                                    End If

                                    ' Queued for the display with "connecting..." as the server
                                    ' until OnPoll sees the Connected state and sends the server
                                    ' name.
                                    With objDisplayData
                                        .ConnectionID = objConnectedCall.ConnectionId
                                        .Callsign = objConnectedCall.Callsign
                                        .TelnetServer = "connecting..."
                                        .StartTime = DateTime.UtcNow
                                        queMainDisplay.Enqueue(objDisplayData)
                                    End With

                                    ' Starts the message-server session. Its data and state
                                    ' changes come back through its queServer, which OnPoll
                                    ' drains.
                                    objConnectedCall.TelnetConnection.Logon("Packet:KantronicsLogon")

                                    blnPauseTNCPolling = False

                                Else

                                    'port locked
                                    strCallsign = strStatusReply.Substring(12 + strStatusReply.IndexOf("CONNECTED TO")).Trim
                                    strCallsign = strCallsign.Replace(vbCr, " ")
                                    If strCallsign.IndexOf(" ") <> -1 Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf(" ")).Trim
                                    ' The refusal names the port's own callsign and number. It is
                                    ' written at once, and after one second a disconnect is
                                    ' written.
                                    Dim strMessage As String = stcPortProperties(intPort - 1).Callsign & " cannot accept connections at this time. Port " & intPort.ToString & " is Not enabled"
                                    Call SendImmediateMessage(intPort, strStream, strCallsign, strMessage)
                                    Thread.Sleep(1000)
                                    Call SerialPortWrite(New Byte() {192, 67, bytPacket(2), bytPacket(3), 68, 192})

                                End If

                            ElseIf strStatusReply.IndexOf("DISCONNECTED") <> -1 Then
                                Call RemoveConnectedCall(intConnectionId)
                                With objDisconnectData
                                    ' A negated id tells the display to drop the connection.
                                    .ConnectionID = -intConnectionId
                                    queMainDisplay.Enqueue(objDisconnectData)
                                End With
                            End If
                    End Select

                    intIndex = IndexOf(192, bytPartialFrame)
                    ' With no further delimiter the whole handler returns, without dequeuing any
                    ' more received data in this call.
                    If intIndex = -1 Then Exit Sub
                    intNext = IndexOf(192, bytPartialFrame, intIndex + 1)

                    Do While intNext <> -1 And intNext - intIndex = 1
                        intIndex = intNext
                        intNext = IndexOf(192, bytPartialFrame, intIndex + 1)
                    Loop
                Loop

            Catch
                ' Parsing errors are logged and the outer loop goes on. The failing frame's bytes
                ' were already removed from bytPartialFrame before dispatch.
                Call WriteException("[ServerKantronics.DataReceived] " & Err.Description)
                blnPauseTNCPolling = False
            End Try

        Loop

    End Sub

    ''' <summary>
    ''' Inverse of GetConnectionId: 11 gives port 1 and stream B.
    ''' </summary>
    Private Sub DecodeConnectionId(ByVal intConnectionId As Integer, ByRef intPort As Integer, ByRef strStream As String)

        intPort = intConnectionId \ 10
        strStream = "ABCDEFGHIJ".Substring(intConnectionId Mod 10, 1) '0 = A, 1 = B, etc.

    End Sub

    ''' <summary>
    ''' Only the first word counts, so "RESET" with arguments also matches. These commands get three
    ''' extra seconds before SendCommand starts its own three-second wait for a reply.
    ''' </summary>
    Private Sub DelayForSoftReset(ByVal strCommand As String)

        Dim dttDelayBegin As DateTime

        strCommand = strCommand.Trim.ToUpper
        If strCommand.IndexOf(" ") <> -1 Then strCommand = strCommand.Substring(0, strCommand.IndexOf(" "))
        Select Case strCommand
            Case "RESET", "MAXUSERS", "PB", "PBB", "PBBS", "RESTORE"
                dttDelayBegin = Now
                Do While Now.Subtract(dttDelayBegin).TotalMilliseconds < 3000
                    Thread.Sleep(100)
                Loop
        End Select

    End Sub

    ''' <summary>
    ''' Builds a command frame for the call's port and stream with D as the command. It is queued
    ''' behind any data already waiting for that call, so ProcessOutboundQueue writes it after that
    ''' data. Nothing is sent when the id is not registered.
    ''' </summary>
    Private Sub DisconnectPacketLink(ByVal intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink

        Dim strStream As String = ""
        Dim intPort As Integer
        Dim intKamPort As Integer
        Dim bytToServer() As Byte
        Dim objConnectedCall As ConnectedCall

        DecodeConnectionId(intConnectionId, intPort, strStream)
        intKamPort = intPort
        If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
            If intKamPort = 1 Then intKamPort = 2 Else intKamPort = 1
        End If

        ' 67 and 68 are the characters C and D, and the port goes out as an ASCII digit after the
        ' KAM swap. This six-byte shape is what IsDisconnectFrame recognizes.
        bytToServer = {192,
                       67,
                       48 + intKamPort,
                       Asc(strStream),
                       68,
                       192}

        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                objConnectedCall.OutboundQueue.Enqueue(bytToServer)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Packs port and stream into one number: port times 10 plus the stream's position in A to J,
    ''' so port 2 with stream A is 20. Returns -1 for any other stream text.
    ''' </summary>
    Private Function GetConnectionId(Port As Integer, Stream As String) As Integer

        Dim Connection As Integer

        Connection = "ABCDEFGHIJ".IndexOf(Stream)

        If Connection = -1 Then
            GetConnectionId = -1
        Else
            GetConnectionId = Port * 10 + Connection
        End If

    End Function

    ''' <summary>
    ''' Tokens come from the raw reply, header included. If the text reads FREE BYTES and a number,
    ''' the header clings to FREE as token 0, BYTES is token 1 and the number is token 2. With fewer
    ''' than three tokens an index error is raised and DataReceived's Catch logs it.
    ''' </summary>
    Private Sub HostModeFlowControl(ByVal strResponse As String)

        Dim strSplit() As String

        strResponse = strResponse.Replace(vbCr, " ")

        strSplit = strResponse.Split(" ")

        ' A non-numeric third token leaves intFreeBytes unchanged; the assignment converts the
        ' text implicitly.
        If IsNumeric(strSplit(2)) Then intFreeBytes = strSplit(2)

    End Sub

    ''' <summary>
    ''' Linear search from Offset. An Offset at or past the end returns -1, which covers a delimiter
    ''' in the last position.
    ''' </summary>
    Public Function IndexOf(ByVal Value As Integer, ByVal Array() As Byte, Optional ByVal Offset As Integer = 0) As Integer

        If Offset >= Array.Length Then
            IndexOf = -1
            Exit Function
        End If

        For x As Integer = Offset To Array.Length - 1
            If Array(x) = Value Then
                IndexOf = x
                Exit Function
            End If
        Next

        IndexOf = -1

    End Function

    ''' <summary>
    ''' Sets up the modem and arms polling. In order, it stops polling, opens the port, leaves KISS
    ''' mode and switches to host mode. It then replays the configuration file as host commands,
    ''' reads PACLEN and HBAUD, sets MYCALL, allows connections and starts the timer. Every command
    ''' depends on DataReceived parsing frames, so SetHostMode must succeed first. The timer starts
    ''' only when PACLEN, HBAUD and MYCALL all got accepted replies.
    ''' </summary>
    Private Function Initialize() As Boolean Implements ITNCDriver.Initialize

        Dim blnResult As Boolean
        Dim intIndex As Integer
        Dim strTNCConfigFile() As String
        Dim intI As Integer
        Dim strBuffer As String

        ' Holds OnPoll off so its status polls and outbound frames don't interleave with the setup
        ' commands.
        blnStopPolling = True
        Try

            If Not OpenTheSerialPort() Then
                Call WriteException("[ServerKantronics.Initialze] Failed to open serial port and initialize on " & stcTNCProperties.SerialPort)
                Call WriteTNCEvents("/// Serial port failed to open")
                Return False
            End If

            queTNCEvents.Enqueue("G*** Initializing " & stcTNCProperties.TNCType & " on port " & stcTNCProperties.SerialPort & " - Please standby...")
            ' The KISS exit sequence and a carriage return go out before SetHostMode looks for the
            ' command prompt.
            objSerial.Write(bytExitKiss)
            Thread.Sleep(330)
            objSerial.Write(vbCr)
            Thread.Sleep(100)

            If Not SetHostMode() Then
                Call WriteException("[ServerKantronics.Initialze] Failed to set TNC to Host mode.")
                queTNCEvents.Enqueue("R*** TNC initialization failed. Be sure the TNC is on and set to the correct baud rate.")
                Call WriteTNCEvents("/// Unable to set host mode")
                Return False
            End If

            If Not IO.File.Exists(stcTNCProperties.TNCConfigFile) Then
                Call WriteException("[ServerKantronics.Initialze] No TNC .aps file found", True)
                queTNCEvents.Enqueue("R*** No TNC .aps file found")
                Call WriteTNCEvents("/// No TNC .aps file found")
                Return False
            End If

            Try
                strTNCConfigFile = IO.File.ReadAllLines(stcTNCProperties.TNCConfigFile)
            Catch ex As Exception
                Call WriteException("[ServerKantronics.Initialze] Cannot open TNC .aps file.", True)
                queTNCEvents.Enqueue("R*** Cannot open TNC .aps file.")
                Call WriteTNCEvents("/// Cannot open TNC .aps file")
                Return False
            End Try

            ' Connections and transmissions stay disabled while the configuration is replayed. The
            ' file's own CONOK and XMITOK lines are skipped, and both are switched on at the end.
            Call SendCommand("CONOK OFF")
            Call SendCommand("XMITOK OFF")

            For Each strBuffer In strTNCConfigFile
                strBuffer = strBuffer.Trim
                ' Lines starting with ; are comments. Lines starting with IN are skipped, which
                ' keeps the file from issuing INT commands after host mode is set. Text after a ;
                ' on other lines is dropped.
                If Not (strBuffer.StartsWith(";") Or strBuffer.ToUpper.StartsWith("IN")) Then
                    If strBuffer.IndexOf(";") <> -1 Then strBuffer = strBuffer.Substring(0, strBuffer.IndexOf(";")).Trim
                    If strBuffer.Length > 0 Then
                        If Not strBuffer.StartsWith("CONOK") And Not strBuffer.StartsWith("XMITOK") Then Call SendCommand(strBuffer)
                    End If
                End If
            Next

            'get max paclen
            blnResult = SendCommand("PACLEN") > 0

            ' The text after PACLEN holds one value, or two separated by / on dual-port models.
            ' Implicit conversion parses each part, and a 0 is stored as 256, so "128/0" gives 128
            ' and 256. A missing / or any other parse failure falls back to 128.
            intIndex = strCommandReply.IndexOf("PACLEN")

            If intIndex <> -1 Then
                strBuffer = strCommandReply.Substring(intIndex + 6).Trim
                intI = strBuffer.IndexOf("/") 'for KPC-4 and KPC-9612
                Select Case stcTNCProperties.TNCType
                    Case "KPC4", "KPC9612", "KPC9612+"
                        Try
                            intPaclen(0) = strBuffer.Substring(0, intI).Trim
                            If intPaclen(0) = 0 Then intPaclen(0) = 256

                            intPaclen(1) = strBuffer.Substring(intI + 1).Trim
                            If intPaclen(1) = 0 Then intPaclen(1) = 256

                        Catch
                            Call WriteException("[blnResult] Paclen error. Command reply: " & strCommandReply)
                            intPaclen(0) = 128
                            intPaclen(1) = 128
                        End Try

                    Case "KAM/+", "KAMXL" 'for KAM
                        Try
                            intPaclen(0) = strBuffer.Substring(0, intI).Trim
                            If intPaclen(0) = 0 Then intPaclen(0) = 256

                            intPaclen(1) = strBuffer.Substring(intI + 1).Trim
                            If intPaclen(1) = 0 Then intPaclen(1) = 256

                        Catch
                            Call WriteException("[blnResult] Paclen error. Command reply: " & strCommandReply)
                            intPaclen(0) = 128
                            intPaclen(1) = 128
                        End Try

                    ' Single-port models use only index 0; index 1 is set to 0.
                    Case "KPC3", "KPC3+", "KAM98" 'for KPC-3 and single port KAM
                        Try
                            intPaclen(1) = 0
                            intPaclen(0) = strBuffer.Trim
                            If intPaclen(0) = 0 Then intPaclen(0) = 256
                        Catch
                            Call WriteException("[blnResult] Paclen error. Command reply: " & strCommandReply)
                            intPaclen(0) = 128
                        End Try

                End Select
            End If

            ' Only whether HBAUD was accepted feeds into blnResult.
            blnResult = blnResult And SendCommand("HBAUD") > 0
            intIndex = strCommandReply.IndexOf("HBAUD")

            If intIndex <> -1 Then
                intI = strCommandReply.Substring(intIndex + 6).Trim.IndexOf("/")
                Select Case stcTNCProperties.TNCType
                    Case "KPC4", "KPC9612", "KPC9612+", "KAM/+", "KAMXL"
                    Case Else

                End Select
            End If


            Select Case stcTNCProperties.TNCType
                Case "KPC4", "KPC9612", "KPC9612+", "KAM/+", "KAMXL"
                    ' Dual-port models take both callsigns joined by /, port 1 first.
                    blnResult = blnResult And SendCommand("MYCALL " & stcPortProperties(0).Callsign & "/" & stcPortProperties(1).Callsign) > 0
                Case Else
                    blnResult = blnResult And SendCommand("MYCALL " & stcPortProperties(0).Callsign) > 0
            End Select

            Call SendCommand("XMITOK ON")
            Call SendCommand("CONOK ON")


            ' The timer may already have been released by ClosePollTimer, in which case
            ' initialization reports failure. With AutoReset off each tick fires once, and OnPoll
            ' re-arms it.
            SyncLock objPollTimerLock
                Dim timer As System.Timers.Timer = tmrPoll
                If timer Is Nothing Then Return False
                With timer
                    .Interval = 1000
                    .AutoReset = False
                    blnStopPolling = False
                    .Enabled = blnResult
                End With
            End SyncLock

            Return blnResult

        Catch
            Call WriteTNCEvents("/// " & Err.Description)
            ' Errors whose text contains "abort" go only to the TNC events; others are also
            ' written to the exception log.
            If Err.Description.IndexOf("abort") = -1 Then
                Call WriteException("[ServerKantronics.Initialze] " & Err.Description)
            End If
            blnStopPolling = False
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks that the modem answers a carriage return with its cmd: prompt, then sends INT
    ''' TERMINAL and checks again, each within two seconds. It reads bytSerialInData, which fills
    ''' only while blnHostMode is False.
    ''' </summary>
    Private Function IsCommandMode() As Boolean

        Dim dttCommandTimeout As DateTime

        dttCommandTimeout = Now

        SerialPortWrite(vbCr)
        Do While GetString(bytSerialInData).IndexOf("cmd:") = -1 And Now.Subtract(dttCommandTimeout).TotalSeconds < 2
            Thread.Sleep(100)
        Loop

        If GetString(bytSerialInData).IndexOf("cmd:") = -1 Then
            Return False
        End If

        ' The first prompt is cleared, so only a reply to this command passes the wait below.
        ReDim bytSerialInData(-1)
        dttCommandTimeout = Now
        SerialPortWrite("INT TERMINAL" & vbCr)
        Do While GetString(bytSerialInData).IndexOf("cmd:") = -1 And Now.Subtract(dttCommandTimeout).TotalSeconds < 2
            Thread.Sleep(100)
        Loop

        If GetString(bytSerialInData).IndexOf("cmd:") = -1 Then
            Return False
        End If
        IsCommandMode = True

    End Function

    ''' <summary>
    ''' Matches the six-byte disconnect command frame built by DisconnectPacketLink, whose fifth
    ''' byte is D.
    ''' </summary>
    Private Function IsDisconnectFrame(ByVal bytFrame() As Byte) As Boolean

        If bytFrame.Length = 6 And bytFrame(1) = 67 And bytFrame(4) = 68 Then
            IsDisconnectFrame = True
        Else
            IsDisconnectFrame = False
        End If

    End Function

    ''' <summary>
    ''' Clears the raw buffer, sends an INT query as a host command frame for port 1, and waits up
    ''' to two seconds for HOST in the reply. blnHostMode is still False here, so the reply stays as
    ''' raw text in bytSerialInData.
    ''' </summary>
    Private Function IsHostMode() As Boolean

        Dim dteTimeOut As DateTime

        ReDim bytSerialInData(-1)

        Dim bytToTNC() As Byte = GetBytes(Chr(192) & "C10INT" & Chr(192))
        Try
            SerialPortWrite(bytToTNC) 'set port 1 to host mode
        Catch
        End Try

        dteTimeOut = Now
        Do While GetString(bytSerialInData).IndexOf("HOST") = -1 And Now.Subtract(dteTimeOut).TotalSeconds < 2
            Thread.Sleep(100)
        Loop

        If GetString(bytSerialInData).IndexOf("HOST") <> -1 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Escapes the data, wraps it as delimiter, D, port digit, stream letter, data, delimiter, and
    ''' queues it on the call's outbound queue. Three data bytes without escapes give an eight-byte
    ''' frame. bytPacket is ByRef and ends up replaced by the escaped copy.
    ''' </summary>
    Private Sub MakeHostPacket(ByRef bytPacket() As Byte, ByRef objConnectedCall As ConnectedCall, intConnectionId As Integer)

        Dim bytBuffer() As Byte

        bytPacket = AddEscapesBin(bytPacket)

        ' ReDim to Length + 4 gives Length + 5 elements: four header bytes plus the closing
        ' delimiter.
        ReDim bytBuffer(bytPacket.Length + 4)

        Array.Copy(bytPacket, 0, bytBuffer, 4, bytPacket.Length)

        bytBuffer(0) = 192
        bytBuffer(1) = 68

        ' KAM dual-port models swap ports, so application port 1 goes out as digit 2 and any other
        ' port as digit 1.
        If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
            If objConnectedCall.Port = 1 Then
                bytBuffer(2) = 50
            Else
                bytBuffer(2) = 49
            End If
        Else
            bytBuffer(2) = 48 + objConnectedCall.Port
        End If

        bytBuffer(3) = Asc(objConnectedCall.Stream)

        bytBuffer(bytBuffer.Length - 1) = 192

        objConnectedCall.OutboundQueue.Enqueue(bytBuffer)

    End Sub

    ''' <summary>
    ''' The timer is wired to OnPoll but stays off until Initialize sets its interval and enables
    ''' it.
    ''' </summary>
    Public Sub New()

        With tmrPoll
            .Interval = 100
            .Enabled = False
            .AutoReset = False
            AddHandler .Elapsed, AddressOf OnPoll
        End With

    End Sub

    ''' <summary>
    ''' The field is cleared inside the lock before the timer is stopped. A tick already running
    ''' then fails OnPoll's identity check when it tries to re-arm, and a later Initialize sees
    ''' Nothing and returns False.
    ''' </summary>
    Private Sub ClosePollTimer()

        blnStopPolling = True

        SyncLock objPollTimerLock
            If tmrPoll IsNot Nothing Then
                Dim timer As System.Timers.Timer = tmrPoll
                tmrPoll = Nothing

                Try : RemoveHandler timer.Elapsed, AddressOf OnPoll : Catch : End Try
                Try : timer.Stop() : Catch : End Try
                Try : timer.Dispose() : Catch : End Try
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Runs one polling pass. It forwards server data and state changes from each call's
    ''' message-server connection to the radio side, then moves queued frames to the port through
    ''' ProcessOutboundQueue and nudges idle connections. DataReceived can add or remove calls
    ''' during a pass, so the loops work on snapshots.
    ''' </summary>
    Private Sub OnPoll(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim timer As System.Timers.Timer
        Dim objData As TelnetData
        Dim objDisplayData As DisplayData
        Dim objConnectedCall As ConnectedCall
        Dim objConnectedCall2 As ConnectedCall

        timer = TryCast(sender, System.Timers.Timer)
        ' Ticks from a timer no longer stored in tmrPoll are ignored.
        If timer Is Nothing OrElse Not ReferenceEquals(timer, tmrPoll) Then Exit Sub

        timer.Enabled = False

        If blnStopPolling Then Exit Sub

        'dequeue client connections TCP expedited
        For Each objConnectedCall In GetConnectedCallsSnapshot()
            ' Non-empty data is split into radio frames, with a one-second pause after each block.
            ' A block carrying the Disconnect state queues the disconnect behind its own data.
            Do While objConnectedCall.TelnetConnection.queServer.Count > 0
                objData = objConnectedCall.TelnetConnection.queServer.Dequeue
                If objData.Data.Length > 0 Then
                    SyncLock objConnectedCallsLock
                        Call PacketDataToSend(objData.Data, objData.ConnectionID)
                    End SyncLock
                    Thread.Sleep(1000)
                    If objData.State = ELinkStates.Disconnect Then Call DisconnectPacketLink(objData.ConnectionID)

                Else
                    objDisplayData.ConnectionID = objData.ConnectionID
                    Select Case objData.State
                        Case ELinkStates.Connected
                            Try
                                ' The lookup raises an error when the call is gone, and the empty
                                ' Catch then skips the display update.
                                objConnectedCall2 = cllConnectedCalls.Item(objData.ConnectionID.ToString)
                                objDisplayData.Callsign = objConnectedCall2.Callsign
                                objDisplayData.TelnetServer = objData.TelnetServer
                                objDisplayData.StartTime = DateTime.UtcNow
                                queMainDisplay.Enqueue(objDisplayData)
                                IoTrace("", "New Kantronics connection From " & objConnectedCall.Callsign)
                            Catch
                            End Try

                        Case ELinkStates.Disconnect
                            Call DisconnectPacketLink(objData.ConnectionID)

                    End Select
                End If
            Loop
        Next

        ' Called once per pass, so at most one frame is written to the port per tick.
        ProcessOutboundQueue()

        Try
            For Each objConnectedCall In GetConnectedCallsSnapshot()
                ' A call that has been idle on its server channel for over three minutes and still
                ' has frames waiting gets a keep-alive.
                If objConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                    If objConnectedCall.OutboundQueue.Count > 0 Then objConnectedCall.TelnetConnection.KeepAlive()
                End If
            Next
        Catch
        End Try

        If blnStopPolling Then Exit Sub

        ' Re-armed only if the timer was not released or replaced during the pass.
        If ReferenceEquals(timer, tmrPoll) Then timer.Enabled = True

    End Sub

    ''' <summary>
    ''' Closes any open port and waits intComCloseTime. It then applies the baud rate and port name
    ''' from stcTNCProperties and tries to open up to five times, 90 ms apart.
    ''' </summary>
    Private Function OpenTheSerialPort() As Boolean

        'Note: this routine does not initialize the TNC after opening the port.
        Dim intI As Integer
        Dim blnSuccess As Boolean

        Try
            If objSerial IsNot Nothing Then
                objSerial.Close()
                Thread.Sleep(intComCloseTime)
            End If
        Catch
        End Try

        Try
            objSerial.BaudRate = stcTNCProperties.SerialBaudRate
            objSerial.PortName = stcTNCProperties.SerialPort

            For intI = 1 To 5
                objSerial.Open()
                If objSerial.IsOpen Then Exit For
                Thread.Sleep(90)
            Next

            If objSerial.IsOpen Then
                queTNCEvents.Enqueue("G*** Serial port " & stcTNCProperties.SerialPort & " opened.")
                blnSuccess = True
            Else
                queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
                Call WriteException("[ServerKantronics.OpenTheSerialPort C] Failure to Initialize serial port...port may be in use by another application.")
                blnSuccess = False
            End If

        Catch
            queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
            Call WriteException("[ServerKantronics.OpenTheSerialPort D] " & Err.Description)
            blnSuccess = False

        End Try

        OpenTheSerialPort = blnSuccess

    End Function

    ''' <summary>
    ''' Logs printable text lines from the block, then cuts it into pieces no longer than the port's
    ''' PACLEN. MakeHostPacket frames each piece onto the call's outbound queue. OnPoll holds
    ''' objConnectedCallsLock around each call.
    ''' </summary>
    Private Sub PacketDataToSend(ByVal bytData() As Byte, ByVal intConnectionId As Integer)

        Dim intPort As Integer
        Dim strFramingStep As String
        Dim strLines() As String
        Dim strLine As String
        Dim blnExitWhile As Boolean
        Dim objConnectedCall As ConnectedCall

        If bytData.Length = 0 Then
            Call WriteException("[ServerKantronics PacketDataToSend] Data is empty array", True)
            Exit Sub
        End If

        ' Text is logged only when the block ends in a carriage return, and only lines shorter
        ' than 80 characters. blnExitWhile is not reset between lines, so once a line holds a
        ' character outside space to tilde, no later line of the block is logged.
        If bytData(bytData.Length - 1) = 13 Then
            strLines = GetString(bytData).Split(vbCr)
            For Each strLine In strLines
                If strLine <> "" And strLine.Length < 80 Then
                    For Each chrChar As Char In strLine
                        If (chrChar > "~"c Or chrChar < " "c) And chrChar <> ControlChars.Cr Then
                            blnExitWhile = True
                            Exit For
                        End If
                    Next
                    If Not blnExitWhile Then
                        queTNCEvents.Enqueue("B[" & intConnectionId.ToString & "] " & strLine)
                        Call ProcessLoginErrors(strLine, intConnectionId)
                    End If
                End If
            Next
        End If

        strFramingStep = "start"
        Try

            If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Call WriteException("[ServerKantronics.PacketDataToSend] Packet link lost.")
                Exit Sub
            End If

            objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
            ' Port numbers start at 1, while intPaclen starts at index 0.
            intPort = objConnectedCall.Port - 1
            strFramingStep = "Framing1"

            Dim intI As Integer
            Dim intX As Integer
            Dim intPlen As Integer
            Dim bytThis() As Byte

            intX = 0
            intPlen = intPaclen(intPort)
            ' A PACLEN under 32 is logged and replaced by 64, both for this block and for later
            ' ones.
            If intPlen < 32 Then
                Call WriteException("[ServerKantronics.PortOrlen] Port=" & intPort.ToString & " Length=" & intPlen.ToString, True)
                intPlen = 64
                intPaclen(intPort) = intPlen
            End If

            ' For example, 300 bytes with PACLEN 128 become pieces of 128, 128 and 44 bytes.
            ReDim bytThis(intPlen - 1)

            For intI = 0 To bytData.GetUpperBound(0)
                strFramingStep = "Framing2"
                ' A full piece is framed before the next byte is placed. MakeHostPacket replaced
                ' bytThis with its escaped copy, so a fresh array is allocated.
                If intX > bytThis.GetUpperBound(0) Then
                    Call MakeHostPacket(bytThis, objConnectedCall, intConnectionId)
                    strFramingStep = "Framing6"
                    intX = 0
                    ReDim bytThis(intPlen - 1)
                End If

                ' Diagnostic trail recorded for the exception message below.
                strFramingStep = strFramingStep & " (" & intX.ToString & "," & intI.ToString & ") [" & bytThis.GetUpperBound(0).ToString & "/" & bytData.GetUpperBound(0).ToString & "]"
                bytThis(intX) = bytData(intI)
                intX += 1
            Next

            strFramingStep = "Framing5"
            If intX > 0 Then
                ' The last piece is trimmed to the bytes actually filled.
                If intX <> intPlen Then ReDim Preserve bytThis(intX - 1)
                Call MakeHostPacket(bytThis, objConnectedCall, intConnectionId)
            End If

        Catch
            Call WriteException("[ServerKantronics.PacketDataToSend] (" & strFramingStep & ") " & Err.Description, True)

        End Try

    End Sub

    ''' <summary>
    ''' Takes one complete data frame, delimiters included, and undoes the escapes in its data
    ''' bytes. It finds the call from the frame's port and stream, logs printable lines, and hands
    ''' the data to that call's message-server connection.
    ''' </summary>
    Private Sub ProcessDataFrame(ByVal bytFrame() As Byte)

        Dim intX As Integer
        Dim intY As Integer
        Dim intZ As Integer
        Dim intConnectionId As Integer
        Dim bytHostToClient() As Byte
        Dim strLines() As String
        Dim strLine As String
        Dim blnExitWhile As Boolean
        Dim objConnectedCall As ConnectedCall

        ' Data lies between the four header bytes and the closing delimiter. The output starts at
        ' Length - 5 elements and loses one for each escape pair.
        ReDim bytHostToClient(bytFrame.Length - 6)

        intY = 0
        intZ = 0
        For intX = 4 To bytFrame.Length - 2
            ' The pair 219 220 yields 192, and 219 221 yields 219; the loop counter is advanced
            ' past the second byte. Any other byte after 219 is copied as is and logged.
            If bytFrame(intX) = 219 Then
                If bytFrame(intX + 1) = 220 Then
                    bytHostToClient(intY) = 192
                    intX += 1
                    intZ = intZ + 1
                ElseIf bytFrame(intX + 1) = 221 Then
                    bytHostToClient(intY) = 219
                    intX += 1
                    intZ = intZ + 1
                Else
                    bytHostToClient(intY) = bytFrame(intX)
                    Call WriteException("[ServerKantronics.ProcessDataFrame A] Illegal escape sequence", True)
                End If
            Else
                bytHostToClient(intY) = bytFrame(intX)
            End If

            intY = intY + 1
        Next

        ' For example, delimiter, D, 1, A, x, 219, 220, delimiter is eight bytes. The buffer
        ' starts at three and one pair is found, so the result is the two bytes x and 192.
        If intZ > 0 Then ReDim Preserve bytHostToClient(bytHostToClient.GetUpperBound(0) - intZ)

        ' The same KAM port swap as in DataReceived is applied before the id is built.
        If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
            intY = bytFrame(2) - 48
            If intY = 1 Then intY = 2 Else intY = 1
            intConnectionId = GetConnectionId(intY, Chr(bytFrame(3)))
        Else
            intConnectionId = GetConnectionId(bytFrame(2) - 48, Chr(bytFrame(3)))
        End If

        Try
            ' An id with no registered call raises an error here, so the frame's data is logged as
            ' an error and dropped.
            objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)


            If bytHostToClient(bytHostToClient.Length - 1) = 13 Then
                strLines = GetString(bytHostToClient).Split(vbCr)
                For Each strLine In strLines
                    ' Lines shorter than 60 characters are logged. blnExitWhile again carries over
                    ' between lines.
                    If strLine <> "" And strLine.Length < 60 Then
                        For Each chrChar As Char In strLine
                            If (chrChar > "~"c Or chrChar < " "c) And chrChar <> ControlChars.Cr Then
                                blnExitWhile = True
                                Exit For
                            End If
                        Next
                        If Not blnExitWhile Then
                            queTNCEvents.Enqueue("X[" & intConnectionId.ToString & "] " & strLine)
                        End If
                    End If
                Next
            End If

            objConnectedCall.TelnetConnection.SendData(bytHostToClient)

        Catch
            Call WriteException("[ServerKantronics.ProcessDataFrame B] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Every third call sends a status poll frame unless polling is paused, then writes at most one
    ''' queued frame to the port. Frames move in rounds. When the static staging queue is empty, it
    ''' takes one frame from each call that has one. Later calls write them one at a time, so calls
    ''' take turns.
    ''' </summary>
    Private Sub ProcessOutboundQueue()

        Static queRTSSwitch As Queue = Queue.Synchronized(New Queue)

        Dim bytData() As Byte
        Dim objConnectedCall As ConnectedCall
        Dim objDisplayData As DisplayData

        Static intControlDivisor As Integer

        intControlDivisor = intControlDivisor + 1
        ' The counter keeps rising while polling is paused, so the status query fires on the first
        ' pass after the pause ends.
        If intControlDivisor >= 3 And blnPauseTNCPolling = False Then
            intControlDivisor = 0
            Dim bytPollTNC() As Byte = GetBytes(Chr(192) & "C10S" & Chr(192))
            Try
                SerialPortWrite(bytPollTNC)
            Catch
            End Try
        End If

        Try
            ' Frames wait while the port still has unsent bytes.
            If objSerial.BytesToWrite > 0 Then Exit Sub
        Catch
        End Try

        If cllConnectedCalls.Count = 0 Then Exit Sub

        ' Frames are held while the reported free space is 1000 or less. Each written frame lowers
        ' the figure by its length: 1200 minus a 261-byte frame leaves 939. That blocks further
        ' frames until a FREE BYTES reply resets the figure.
        If intFreeBytes <= 1000 Then Exit Sub

        If queRTSSwitch.Count = 0 Then
            For Each objConnectedCall In GetConnectedCallsSnapshot()
                If objConnectedCall.OutboundQueue.Count > 0 Then
                    bytData = objConnectedCall.OutboundQueue.Dequeue
                    queRTSSwitch.Enqueue(bytData)
                    ' SendData(Nothing) signals the call's server connection that a frame left its
                    ' queue.
                    objConnectedCall.TelnetConnection.SendData(Nothing) 'tell client new data was dequeued
                    ' The call leaves the display, via a negated id, when its disconnect frame is
                    ' dequeued.
                    If IsDisconnectFrame(bytData) Then
                        objDisplayData.ConnectionID = -objConnectedCall.ConnectionId
                        queMainDisplay.Enqueue(objDisplayData)
                    End If
                End If
            Next
        End If

        If queRTSSwitch.Count = 0 Then Exit Sub

        bytData = queRTSSwitch.Dequeue
        Call SerialPortWrite(bytData)
        intFreeBytes -= bytData.Length

    End Sub

    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage

    End Sub

    ''' <summary>
    ''' Stops polling and releases the timer first, so no pass writes frames while the modem leaves
    ''' host mode. It then writes the exit-host frame, waits two seconds, closes the port and drops
    ''' the reference.
    ''' </summary>
    Public Sub Release() Implements ITNCDriver.Release

        'Don't leave port open or modem may not reset and you may not be able
        'to connect to it to run APRSIG. This is NOT a .NET serial port issue.

        blnStopPolling = True
        ClosePollTimer()

        Try
            If objSerial IsNot Nothing Then
                If objSerial.IsOpen Then
                    Try
                        SerialPortWrite(bytExitHost)
                        Dim dttBeginExitHostTime As DateTime = Now
                        Do While Now.Subtract(dttBeginExitHostTime).TotalMilliseconds < 2000
                            Thread.Sleep(100)
                        Loop
                    Catch
                    End Try

                End If
                If objSerial IsNot Nothing Then
                    If objSerial.IsOpen Then
                        objSerial.Close()
                        Thread.Sleep(intComCloseTime)
                    End If
                    objSerial = Nothing
                End If
            End If

        Catch
            Call WriteException("[ServerKantronics.Release] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Logs the text in strStatusReply, so it relies on a status reply having just been parsed. It
    ''' then closes the call's server connection and removes the call from the collection.
    ''' </summary>
    Private Sub RemoveConnectedCall(ByVal intConnectionId As Integer)

        Dim objConnectedCall As ConnectedCall

        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strStatusReply.Substring(3) & " " & TimestampEx())
                objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                If objConnectedCall.TelnetConnection IsNot Nothing Then
                    objConnectedCall.TelnetConnection.Close()
                    objConnectedCall.TelnetConnection = Nothing
                    cllConnectedCalls.Remove(intConnectionId.ToString)
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Inverse of AddEscapes. 219 220 is replaced before 219 221, so the bytes 219 221 220 decode
    ''' to 219 followed by 220.
    ''' </summary>
    Private Function RemoveEscapes(ByVal strData As String) As String

        RemoveEscapes = Replace(strData, Chr(219) & Chr(220), Chr(192))
        RemoveEscapes = Replace(RemoveEscapes, Chr(219) & Chr(221), Chr(219))

    End Function

    Private Function SendCommand(ByVal strCommand As String, Optional ByVal intPort As Integer = 1) As Integer

        'Sends a host mode command to the TNC and waits for its reply.
        'Arguments: strCommand; the TNC command to be sent.
        '           intPort; the TNC port the command is addressed to.

        Dim bytToTNC() As Byte
        Dim dte As DateTime

        blnCommandReply = False
        strCommandReply = ""
        ' Frame layout is delimiter, C, port digit, 0, command text, delimiter; the command text
        ' is not escaped.
        bytToTNC = GetBytes(Chr(192) & "C" & intPort.ToString & "0" & strCommand.Trim & Chr(192))

        Try
            Do While objSerial.BytesToWrite > 0 And Not blnShuttingDown
                Thread.Sleep(100)
            Loop
            SerialPortWrite(bytToTNC)
        Catch
        End Try

        Call DelayForSoftReset(strCommand)
        dte = Now
        ' blnCommandReply is set by DataReceived, so this wait depends on host mode already being
        ' active. Because the reply lives in shared fields, only one command may be outstanding at
        ' a time.
        Do While blnCommandReply = False And Now.Subtract(dte).TotalMilliseconds < 3000 And Not blnShuttingDown
            Thread.Sleep(20)
        Loop

        If blnShuttingDown Then
            Return -1
        ElseIf blnCommandReply = True Then
            ' A reply containing EH? returns 0 and any other reply returns 1; timeout or shutdown
            ' returns -1. Initialize counts only results above 0 as success.
            If strCommandReply.IndexOf("EH?") <> -1 Then
                Call WriteTNCEvents("/// " & strCommand & " not recognized")
                Return 0
            Else
                Return 1
            End If
        Else
            Call WriteTNCEvents("/// " & strCommand & " timeout")
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Frames a single line and writes it straight to the port. It bypasses the outbound queue and
    ''' the free-space check in ProcessOutboundQueue, and it does not split by PACLEN. An empty
    ''' message sends nothing.
    ''' </summary>
    Private Sub SendImmediateMessage(ByVal intPort As Integer, ByVal strStream As String, ByVal strCallsign As String, ByVal strMessage As String)

        Dim bytPacketData() As Byte

        If strMessage <> "" Then
            Try
                queTNCEvents.Enqueue("B*** " & strMessage)
                bytPacketData = GetBytes(strMessage & vbCr)
                bytPacketData = AddEscapesBin(bytPacketData)

                Dim bytBuffer(bytPacketData.Length + 4) As Byte

                Array.Copy(bytPacketData, 0, bytBuffer, 4, bytPacketData.Length)

                bytBuffer(0) = 192
                bytBuffer(1) = 68

                If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
                    If intPort = 1 Then
                        bytBuffer(2) = 50
                    Else
                        bytBuffer(2) = 49
                    End If
                Else
                    bytBuffer(2) = 48 + intPort
                End If

                bytBuffer(3) = Asc(strStream)

                bytBuffer(bytBuffer.Length - 1) = 192

                SerialPortWrite(bytBuffer)
            Catch
                Call WriteException("[ServerKantronics.SendImmediateMessage] " & Err.Description, True)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Write errors are logged and not raised, so callers carry on as though the write succeeded.
    ''' </summary>
    Private Sub SerialPortWrite(ByVal strText As String)

        Try
            objSerial.Write(strText)
        Catch
            Call WriteException("[ServerKantronics.SerialPortWrite(String)] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Same handling as the string overload: errors are logged, never raised.
    ''' </summary>
    Private Sub SerialPortWrite(ByRef bytData() As Byte)

        Try
            objSerial.Write(bytData)
        Catch
            Call WriteException("[ServerKantronics.SerialPortWrite(Byte)] " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Clears blnHostMode first so DataReceived keeps raw replies for the prompt checks. When the
    ''' command prompt appears, it sends INT HOST and then RESET. Either way it then checks for host
    ''' mode, which also covers a modem already in host mode.
    ''' </summary>
    Private Function SetHostMode() As Boolean

        blnHostMode = False
        If IsCommandMode() Then
            SerialPortWrite("INT HOST" & vbCr)
            Thread.Sleep(200)
            ReDim bytSerialInData(-1)
            SerialPortWrite("RESET" & vbCr)
            Thread.Sleep(1000)
        End If

        If IsHostMode() Then
            blnHostMode = True
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Looks up the call by port and stream and asks its server connection to end the session; an
    ''' unknown pair does nothing.
    ''' </summary>
    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String) Implements ITNCDriver.SysopDisconnect

        Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)
        Dim objConnectedCall As ConnectedCall

        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Copies the calls under the lock so callers can loop, sleep and call into connections without
    ''' holding it while DataReceived adds or removes calls.
    ''' </summary>
    Private Function GetConnectedCallsSnapshot() As List(Of ConnectedCall)

        Dim objSnapshot As New List(Of ConnectedCall)
        Dim objDictionaryEntry As Object
        Dim objConnectedCall As ConnectedCall

        SyncLock objConnectedCallsLock
            For Each objDictionaryEntry In cllConnectedCalls
                objConnectedCall = CType(objDictionaryEntry, ConnectedCall)
                objSnapshot.Add(objConnectedCall)
            Next
        End SyncLock

        Return objSnapshot

    End Function

End Class
