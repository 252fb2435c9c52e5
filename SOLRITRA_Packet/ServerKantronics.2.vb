Option Compare Text
Option Explicit On
Imports System.Threading
''' <summary>
''' Driver class for Kantronics TNC
''' </summary>
Public Class ServerKantronics
    Implements ITNCDriver

    ''' <summary>
    ''' Carries the bytes after the last complete frame into the next DataReceived.
    ''' </summary>
    Private bytPartialFrame() As Byte = {}      'Holds a received incomplete frame
    Private bytSerialInData() As Byte = {}      'Bytes received from TNC
    Private bytExitKiss() As Byte = {192, 255, 192}
    Private bytExitHost() As Byte = {192, 113, 192}
    Private strCommandReply As String           'Return value from SendCommand
    Private strStatusReply As String            'Return value of status command
    ''' <summary>
    ''' While False, DataReceived only collects bytes in bytSerialInData, where IsCommandMode and
    ''' IsHostMode look for "cmd:" and "HOST".
    ''' </summary>
    Private blnHostMode As Boolean              'Indicates TNC in host mode
    Private blnTNCAlive As Boolean              'Indicates button response
    Private blnCommandReply As Boolean          'Indicates button response
    Private blnDataReply As Boolean             'Indicates button response
    Private blnStatusReply As Boolean           'Indicates status response
    Private blnStopPolling As Boolean = False   'Ends poll thread on release
    ''' <summary>
    ''' Index 0 is port 1 and index 1 is port 2, both set from the PACLEN reply in Initialize.
    ''' </summary>
    Private intPaclen(1) As Integer             'TNC setting for two ports
    ''' <summary>
    ''' Refreshed from FREE BYTES replies and lowered by each frame written.
    ''' </summary>
    Private intFreeBytes As Integer             'TNC free space
    Private WithEvents objSerial As New Port    'Serial port object

    'Connected calls collection
    Private cllConnectedCalls As New Collection
    ''' <summary>
    ''' Guards adds, removals and lookups in cllConnectedCalls across the poll timer and the serial
    ''' handler.
    ''' </summary>
    Private objConnectedCallsLock As New Object
    Private tmrPoll As New System.Timers.Timer
    Private blnPauseTNCPolling As Boolean = False

    Public Sub New()
        ' AutoReset is off, so each poll fires once and OnPoll re-arms the timer when it finishes.
        ' Polls therefore never overlap.
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = False
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll
    End Sub

    '**************** Property/Method Procedures *******************

    'Insert a DB before every DB or C0 in byte stream
    Private Function AddEscapes(ByVal strData As String) As String
        ' Escape DB before C0. The C0 step inserts DB bytes that must stay single. In the other
        ' order a C0 would end up as DB DD DC instead of DB DC.
        AddEscapes = Replace(strData, Chr(219), Chr(219) & Chr(221), , , vbTextCompare)
        AddEscapes = Replace(AddEscapes, Chr(192), Chr(219) & Chr(220), , , vbTextCompare)
    End Function

    'Insert a DB before every DB or C0 in byte array
    Private Function AddEscapesBin(ByVal bytData() As Byte) As Byte()
        Dim intIndex As Integer
        ' The result starts at the input length and grows one byte for each escaped byte, so 41 C0
        ' 42 becomes 41 DB DC 42. An empty input returns an empty array.
        Dim bytResult(bytData.Length - 1) As Byte
        intIndex = 0
        For Each bytByte As Byte In bytData
            If bytByte = 219 Then
                ReDim Preserve bytResult(bytResult.Length)
                bytResult(intIndex) = 219
                bytResult(intIndex + 1) = 221
                intIndex += 2
            ElseIf bytByte = 192 Then
                ReDim Preserve bytResult(bytResult.Length)
                bytResult(intIndex) = 219
                bytResult(intIndex + 1) = 220
                intIndex += 2
            Else
                bytResult(intIndex) = bytByte
                intIndex += 1
            End If
        Next
        Return bytResult
    End Function

    '---------------New---------EVENT Procedures-----------------------

    'Main Event producer thread
    'To prevent buffer overrun, use a PollingInterval no shorter that 200 ms
    'When baud rate >= 9600, use interval = 200 unless the Tx queue fills up completely
    Private Sub OnPoll(sender As Object, e As System.Timers.ElapsedEventArgs)
        'Exit if previous call still running
        tmrPoll.Enabled = False

        'Loop is exited when blnStopPoll is set to True by Release method
        If blnStopPolling = False Then

            ' Is the telnet server stream full?
            For Each cllConnectedCall As Globals.ConnectedCall In cllConnectedCalls
                ' Zero-length Data marks a link state change rather than outbound data.
                While cllConnectedCall.TelnetConnection.queServer.Count > 0
                    Dim NextDataPacket As Globals.TelnetData = DirectCast(cllConnectedCall.TelnetConnection.queServer.Dequeue(), Globals.TelnetData)

                    If NextDataPacket.Data.Length > 0 Then
                        'Outbound data from the telnet server put into this packet

                        'Translate the data from the telnet server and put on the serial port
                        'Protect from simultaineous enumeration by ProcessOutboundQueue
                        SyncLock objConnectedCallsLock
                            ' Held under the lock because PacketDataToSend reads
                            ' cllConnectedCalls.
                            PacketDataToSend(NextDataPacket.Data, NextDataPacket.ConnectionID)
                        End SyncLock

                        'This may not be an effective way to prevent the 
                        'telnet server thread from picking up the next 
                        'outbound packet in less than one second. Depends on
                        'whether the tnc alerts the PC program when the transmit
                        'buffer is empty
                        Thread.Sleep(1000)

                        'What if the connection closed during the sleep
                        If NextDataPacket.State = Globals.ELinkStates.Disconnect Then DisconnectPacketLink(NextDataPacket.ConnectionID)
                    Else
                        'A state change has occured on the telnet server connection
                        'and must be broadcast to the main display
                        Dim objDisplay As Globals.DisplayData
                        objDisplay.ConnectionID = NextDataPacket.ConnectionID

                        Select Case NextDataPacket.State
                            Case Globals.ELinkStates.Connected
                                'Connected
                                Dim objConnectedCall As Globals.ConnectedCall = Nothing
                                Try
                                    ' The Try drops the display update when the connection ID is
                                    ' no longer in the collection.
                                    objConnectedCall = DirectCast(cllConnectedCalls.Item(NextDataPacket.ConnectionID.ToString), Globals.ConnectedCall)
                                    objDisplay.Callsign = objConnectedCall.Callsign
                                    objDisplay.TelnetServer = NextDataPacket.TelnetServer
                                    objDisplay.StartTime = Date.UtcNow
                                    Globals.queMainDisplay.Enqueue(objDisplay)
                                    Logs.IoTrace("", "New Kantronics connection From " & cllConnectedCall.Callsign)
                                Catch ex As Exception
                                End Try
                            Case Globals.ELinkStates.Disconnect
                                'Disconnect
                                'Sending solritra program will already have sent DM frame
                                'See TelnetServer.objTelnetServer_ClientDisconnected
                                DisconnectPacketLink(NextDataPacket.ConnectionID)
                        End Select
                    End If
                End While
            Next

            'Process outbound queue
            ProcessOutboundQueue()

            'Send link keepalive 3 min after last transmission
            Try
                For Each cllConnectedCall As Globals.ConnectedCall In cllConnectedCalls
                    With cllConnectedCall
                        ' Fires only after 3 minutes with no channel event, and only while frames
                        ' are waiting in OutboundQueue.
                        If .TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                            'Maybe this will keep the connection from failing
                            If .OutboundQueue.Count > 0 Then .TelnetConnection.KeepAlive()
                        End If
                    End With
                Next
            Catch
            End Try

            'Set up next poll
            tmrPoll.Enabled = True
        End If
    End Sub

    '----------------------------------------------------------------
    ' Event Name: DataReceived Event
    ' Description:
    '   This is the event procedure that is called
    '   whenever the serial port receives data.  It
    '   writes the new data into an array.  The
    '   array is binary because utf-8 output will
    '   not break apart arbitrary byte streams
    '----------------------------------------------------------------

    '----------------------------------------------------------------
    ' Parse data received from modem
    '----------------------------------------------------------------
    Private Sub DataReceived() Handles objSerial.DataReceived
        'Loop through modem data stream looking for 0xC0 0xC0 pattern
        'Return if 0xC0 0xC0 is not found
        'Otherwise copy to bytFrame including both 0xC0 start and end
        'On return, set bytData so that it contains partial frame (without 0xC0 end)

        Dim bytFrame() As Byte
        Dim bytData() As Byte
        Dim i As Integer
        Dim j As Integer

        Dim byteAryFromTNC As Byte()

        While objSerial.queReceivedData.Count > 0
            byteAryFromTNC = DirectCast(objSerial.queReceivedData.Dequeue(), Byte())
            'byteAryFromTNC handled one at a time.
            'Appended onto the end of any partial frame that was in the queue
            AppendBuffer(bytSerialInData, byteAryFromTNC)

            'Don't process data when not in host mode
            If blnHostMode = False Then Exit Sub

            'Move data if short connections to take a look at this then re-dimension and start fresh
            AppendBuffer(bytPartialFrame, bytSerialInData)
            ReDim bytSerialInData(-1)
            Try
                'Look for a complete frame
                'Looking for C0 [framedelimiters] C0
                'but not C0 C0 pattern
                i = IndexOf(&HC0, bytPartialFrame, 0)
                ' With no complete frame this leaves the queue loop. The bytes stay in
                ' bytPartialFrame, and any arrays still in queReceivedData stay queued.
                If i = -1 Then Exit While
                j = IndexOf(&HC0, bytPartialFrame, (i + 1))
                ' Adjacent C0 bytes hold no frame. The start moves to the last C0 of the run, so
                ' in C0 C0 43 ... C0 the frame begins at the second C0.
                While j <> -1 And (j - i) = 1
                    i = j
                    j = IndexOf(&HC0, bytPartialFrame, i + 1)
                End While
                While j <> -1
                    ' Reply flags are cleared for every frame and set only by the matching type
                    ' below.
                    blnDataReply = False
                    blnCommandReply = False
                    blnStatusReply = False
                    ' The byte after the opening C0 is the frame type: C for a command reply, D
                    ' for data, S for status. The port digit follows at index 2 and the stream
                    ' letter at index 3.
                    Dim strFrameType As String = Chr(bytPartialFrame(i + 1))

                    ' ReDim(j - i) gives j - i + 1 bytes, so the frame keeps both delimiters: with
                    ' i = 0 and j = 6 it holds 7 bytes.
                    ReDim bytFrame(j - i)
                    Array.Copy(bytPartialFrame, i, bytFrame, 0, bytFrame.Length)
                    ' ReDim gives one more element than its bound, so this holds the Length - j -
                    ' 1 bytes after the closing C0. With 10 bytes and j = 6 that is indices 7 to
                    ' 9. When the frame ends the buffer the bound is -1 and the remainder is
                    ' empty. The closing C0 is dropped with the frame, so the next frame must
                    ' bring its own opening C0.
                    ReDim bytData(bytPartialFrame.Length - j - 2)
                    If bytData.Length > 0 Then
                        Array.Copy(bytPartialFrame, j + 1, bytData, 0, bytData.Length)
                    End If
                    'Processing a frame
                    bytPartialFrame = bytData

                    Select Case strFrameType        'Position could move
                        'Packet traffic should be captured by the Twin Ports which filter the port
                        '  of origin and present the traffic to the application to the PC
                        'Otherwise traffic would have to be captured by the TNC, then individually
                        '  routed to the PC
                        'This routing can occur only if the TNC sends separate CONNECTED and DISCONNECTED
                        '  frames to the PC regardless of origin port and the TNC responds to all reply
                        '  frames for all ports
                        'It is less work to implement Twin Packet ports than to implement the custom
                        '  code in the TNC. In addition, constant overhead of the PC application would
                        '  be present when this custom code is running. This could send TNC databuffers
                        '  to the PC more quickly when DCD condition exists but this needs to be 
                        '  investigated with data from two traffic capture programs.
                        Case "C"        'Command reply
                            dttTNCTimestamp = Now()
                            ' The full frame text is kept for the FREE BYTES test. The Substring
                            ' below then drops the four leading characters and the closing C0:
                            ' "<C0>C10PACLEN 128<C0>" has 15 characters, and Substring(4, 10)
                            ' gives "PACLEN 128".
                            strCommandReply = GetString(bytFrame, 0, -1)
                            ' Any command reply that carries FREE BYTES refreshes intFreeBytes,
                            ' which gates ProcessOutboundQueue.
                            If strCommandReply.IndexOf("FREE BYTES") <> -1 Then
                                HostModeFlowControl(strCommandReply)
                            End If
                            'Strip the DC0 0 from the front of the frame and C from the top of the frame
                            strCommandReply = strCommandReply.Substring(4, strCommandReply.Length - 5)
                            blnCommandReply = True
                        Case "D"        'Packet data frame
                            ProcessDataFrame(bytFrame)
                            blnDataReply = True
                        Case "S"
                            'The strings received in response to the X and F commands, if sent, 
                            '   will cause a problem here. At the very least, the lowercase letter 's'
                            '   will have to be blocked which means that, while this code will interpret
                            '   the S frame, the app will never be able to send one to Kantronics.
                            strStatusReply = (GetString(bytFrame, 0, -1)).ToUpper.Replace(Chr(&HC0), "")
                            blnStatusReply = True
                            'bytFrame(2) contains the Kantronics port. Stream of the affected packet link
                            '   is in this case the last letter in the string "Connected to Stream X"
                            '   or  "DISCONNECTED Stream X".
                            '   NOTE:CONNECTED is on a line separate from the callsign
                            Dim intPort As Integer = bytFrame(2) - 48
                            ' KAM port numbers are swapped to program numbering: 1 becomes 2 and
                            ' any other value becomes 1. The same swap appears in
                            ' DisconnectPacketLink, MakeHostPacket, SendImmediateMessage and
                            ' ProcessDataFrame, and all of them must agree.
                            If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
                                'Switch KAM port numbers to conform to KPC ports
                                If intPort = 1 Then
                                    intPort = 2
                                Else
                                    intPort = 1
                                End If
                            End If
                            Dim strStream As String = Chr(bytFrame(3))
                            'Port is the physical port 1 or 2
                            'Stream is the letter of the connection stream A-J
                            Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)
                            If strStatusReply.IndexOf("CONNECTED TO") <> -1 Then                'Connect
                                '   Connection established. Next would be either S frame with callsign
                                '   or session close
                                If My.Forms.Main.grdConnections.Rows.Count = 0 Then
                                    'Force a list open
                                    queTNCEvents.Enqueue("CLEAR")
                                End If
                                ' Substring(3) skips the type, port and stream characters, leaving
                                ' only the status text.
                                queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strStatusReply.Substring(3) &
                                                    " " & Globals.TimestampEx)
                                'Extract callsign of station initiating connection
                                If stcPortProperties(intPort - 1).PortEnabled Then
                                    ' Set while the 2 s pause and the logon run, so
                                    ' ProcessOutboundQueue sends no C10S poll in the meantime. It
                                    ' is cleared again after Logon.
                                    blnPauseTNCPolling = True                       'Keeps ProcessOuboundQueue from issuing extra C10Ss

                                    ' 12 is the length of "CONNECTED TO". The callsign is the
                                    ' first word after it, so "CONNECTED TO ABC1 VIA XYZ" gives
                                    ' "ABC1".
                                    Dim strOrigin As String = strStatusReply.Substring(12 + strStatusReply.IndexOf("CONNECTED TO")).Trim
                                    strOrigin = strOrigin.Replace(vbCr, " ")
                                    If strOrigin.IndexOf(" ") <> -1 Then
                                        strOrigin = strOrigin.Substring(0, strOrigin.IndexOf(" ")).Trim
                                    End If
                                    'Send signon message
                                    Thread.Sleep(2000)
                                    ' This goes out after a 2 s pause, and this handler parses no
                                    ' further frames until the pause ends.
                                    SendImmediateMessage(intPort, strStream, strOrigin, stcPortProperties(intPort - 1).SignOn)
                                    'Add to connects count for port
                                    stcPortProperties(intPort - 1).ConnectsDay += 1
                                    'Make new ConnectedCall 
                                    Dim objNewConnectedCall As Globals.ConnectedCall = Nothing
                                    With objNewConnectedCall
                                        .ConnectionId = intConnectionId
                                        .Port = intPort
                                        .Stream = strStream
                                        .Callsign = strOrigin
                                        Logs.IoTrace("", "New Kantronics connection From " & .Callsign)
                                        'Create telnet connection
                                        .TelnetConnection = New TelnetConnection(.Callsign, .ConnectionId, False)
                                        ' The synchronized wrapper is needed because frames are
                                        ' enqueued and dequeued from both the poll timer and the
                                        ' serial receive handler.
                                        .OutboundQueue = Queue.Synchronized(New Queue)
                                        'Add to collection
                                        SyncLock objConnectedCallsLock
                                            ' Keyed by the connection ID as text. Collection.Add
                                            ' throws on an existing key, and the outer Catch then
                                            ' logs it and skips the rest of this connect handling.
                                            cllConnectedCalls.Add(objNewConnectedCall, intConnectionId.ToString)
                                        End SyncLock
                                    End With

                                    ' When CMSAvailable returns Nothing and UseSOLRITRARelay is off,
                                    ' the link is dropped before any display entry or logon.
                                    If objWL2KInterop.CMSAvailable(False, 6, "") Is Nothing And Not stcSiteProperties.UseSOLRITRARelay Then
                                        'Don't let offline user connect to the telnet server
                                        DisconnectPacketLink(intConnectionId)
                                        blnPauseTNCPolling = False
                                        Exit Sub
                                    End If

                                    'Send connection data to the display enumerator
                                    Dim objNewConnection As Globals.DisplayData
                                    With objNewConnection
                                        .ConnectionID = objNewConnectedCall.ConnectionId
                                        .Callsign = objNewConnectedCall.Callsign
                                        .TelnetServer = "connecting..."
                                        .StartTime = Date.UtcNow
                                    End With
                                    queMainDisplay.Enqueue(objNewConnection)
                                    'Procedure DisplayAdd eventually fired on thread TelnetConnection.ServerInstance_Event
                                    'Poorly commented code but there seems to be order dependancies and delays
                                    'One thread creates a Queue object and later in the procedure another thread uses
                                    '   a method of the object that doesn't exist until execution falls thru the
                                    '   New procedure and there are, in addition a timed out delay in the New procedure
                                    '   and checking of a variable set by the ServerInstance_Event
                                    'I thought this logon would be done in TelnetConnection.New since this object was just
                                    '   created
                                    objNewConnectedCall.TelnetConnection.Logon("Packet:KantronicsLogon")

                                    'Begin processing user input and telnet stream
                                    blnPauseTNCPolling = False
                                Else
                                    Dim strOrigin As String = strStatusReply.Substring(12 + strStatusReply.IndexOf("CONNECTED TO")).Trim
                                    strOrigin.Replace(vbCr, "")
                                    If strOrigin.IndexOf(" ") <> -1 Then
                                        strOrigin = strOrigin.Substring(0, strOrigin.IndexOf(" ")).Trim
                                    End If

                                    'System Busy or oppposite band disabled
                                    'Send message to origionating station
                                    Dim strMessage As String = (stcPortProperties(intPort - 1).Callsign & " cannot accept connections at this time. Port " & intPort.ToString) &
                                        " is Not enabled"
                                    SendImmediateMessage(intPort, strStream, strOrigin, strMessage)
                                    Thread.Sleep(1000)
                                    DisconnectPacketLink(intConnectionId)
                                End If
                            ElseIf strStatusReply.IndexOf("DISCONNECTED") <> -1 Then       'Disconnect
                                ' The call is removed before the display update. The display then
                                ' receives the negated ID, so 12 is sent as -12.
                                RemoveConnectedCall(intConnectionId)
                                Dim objDisplay As Globals.DisplayData
                                objDisplay.ConnectionID = -intConnectionId
                                queMainDisplay.Enqueue(objDisplay)
                            End If
                    End Select

                    'Look for another frame
                    i = IndexOf(&HC0, bytPartialFrame, 0)
                    If i = -1 Then Exit Sub
                    j = IndexOf(&HC0, bytPartialFrame, (i + 1))
                    While j <> -1 And (j - i) = 1
                        i = j
                        j = IndexOf(&HC0, bytPartialFrame, i + 1)
                    End While
                End While
            Catch ex As Exception
                blnPauseTNCPolling = False
                WriteException("[ServerKantronics.DataReceived] " & Err.Description, False)
            End Try
        End While
    End Sub
    '**************************************************************
    '--------------End EVENT Procedures------------------------

    'Sets the connection ID used by the program to identify a specific
    '   connection. The ID varies with the port and multistream
    '   letter assigned by the TNC
    '   The connection ID value will be in the range 0 to 19.
    '   <port 1 - 2>
    '   <stream A - J>
    Private Sub DecodeConnectionId(ByVal intConnectionId As Integer, ByRef intPort As Integer, ByRef strStream As String)
        ' Inverse of GetConnectionId: 23 gives port 2 and stream "D".
        intPort = intConnectionId \ 10
        strStream = "ABCDEFGHIJ".Substring(intConnectionId Mod 10, 1)
    End Sub

    'Add a short delay after certain host commands so that the reset has
    '   time to complete
    Private Sub DelayForSoftReset(ByVal strCommand As String)
        ' Only the first word counts, upper-cased, so "reset now" and "RESET" both wait.
        strCommand = strCommand.Trim.ToUpper
        If strCommand.IndexOf(" ") <> -1 Then
            strCommand = strCommand.Substring(0, strCommand.IndexOf(" "))
        End If
        Select Case strCommand
            Case "RESET", "MAXUSERS", "PB", "PBB", "PBBS", "RESTORE"
                'Default 2000 Possibly too logn
                Dim dttStart As Date = Now
                ' A fixed 3000 ms wait for the listed commands. Every other command returns at
                ' once.
                While Now.Subtract(dttStart).TotalMilliseconds < 3000
                    Thread.Sleep(100)
                End While
                Exit Sub
        End Select
    End Sub

    'Called when the TNC indicates that the link has been lost
    '   or from the telnet server when it terminates 
    Private Sub DisconnectPacketLink(ByVal intConnectionId As Integer)
        Dim strStream As String = ""
        Dim intPort As Integer
        DecodeConnectionId(intConnectionId, intPort, strStream)
        ' Maps the program port back to KAM numbering before the frame is built.
        If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
            'Switch KAM port numbers to conform to KPC ports
            If intPort = 1 Then
                intPort = 2
            Else
                intPort = 1
            End If
        End If
        ' Host command frame C0, 'C', port digit, stream, 'D', C0, where 67 and 68 are ASCII C and
        ' D. It is queued behind data already waiting for the call rather than written at once.
        ' Nothing is sent when the call is not in the collection.
        Dim bytDisconnect() As Byte = {&HC0, 67, 48 + intPort, Asc(strStream), 68, &HC0}
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                DirectCast(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall).OutboundQueue.Enqueue(bytDisconnect)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Port 1 streams A-J give 10-19 and port 2 gives 20-29. A stream outside A-J, including lower
    ''' case, gives -1.
    ''' </summary>
    Private Function GetConnectionId(ByVal Port As Integer, ByVal Stream As String) As Integer
        'Connection ID varies with the port and multistream
        '   letter assigned by the TNC
        Dim intStream As Integer = "ABCDEFGHIJ".IndexOf(Stream)
        If intStream = -1 Then
            GetConnectionId = -1
        Else
            GetConnectionId = (10 * Port) + intStream
        End If
    End Function

    'Called when a command reply contains the free byte count
    Private Sub HostModeFlowControl(ByVal strResponse As String)
        strResponse = strResponse.Replace(vbCr, " ")
        Dim strAryResponse() As String = strResponse.Split(" "c)
        ' Takes the third space-separated token, with CR counted as a space, and leaves the value
        ' unchanged when it is not numeric. Fewer than three tokens throws, and the Catch in
        ' DataReceived logs it.
        If IsNumeric(strAryResponse(2)) Then
            intFreeBytes = CInt(strAryResponse(2))
        End If
    End Sub

    Public Function IndexOf(ByVal Value As Integer, _
    ByVal Array() As Byte, _
    Optional ByVal Offset As Integer = 0) As Integer

        'Returns the index of the requested Value if it exists in 
        'the supplied Array.  Returns -1 if Value is not in the Array.
        'Offset is used as the fist array element to search in.

        'ERROR CHECKING: Continue even if a bad offset is given.
        If Offset >= Array.Length Then Return -1
        ' A negative Offset is not checked and throws on the first read.
        For i As Integer = Offset To Array.Length - 1
            If Array(i) = Value Then
                Return i
            End If
        Next
        'Searched entire array...element not found.  Return -1
        Return -1
    End Function

    '-------------------Start of ITNCDriver Interface Methods and Variables-------------------


    ''' <summary>
    ''' Sets up startup values for the TNC driver
    ''' </summary>
    ''' <returns>
    ''' True if initialization succeeds
    ''' False if it fails
    ''' </returns>
    Private Function ITNCDriver_Initialize() As Boolean Implements ITNCDriver.Initialize
        'Opens serial port
        'Does not know if TNC is open or in some other mode so set mode back to host, or, if unsuccessful,
        '   cycle back and open command mode
        'Set to conversation mode and set other parameters that need to be known
        blnStopPolling = True
        Try
            Dim blnResult As Boolean

            'Open serial port
            If OpenTheSerialPort() = False Then
                WriteException("[ServerKantronics.Initialze] Failed to open serial port and initialize on " & stcTNCProperties.SerialPort, False)
                WriteTNCEvents("/// Serial port failed to open")
                ITNCDriver_Initialize = False
                Exit Function
            End If

            queTNCEvents.Enqueue("G*** Initializing " & stcTNCProperties.TNCType & " on port " & stcTNCProperties.SerialPort &
                               " - Please standby...")

            'Send a null frame to do better than clearing a line
            objSerial.Write(bytExitKiss)
            Thread.Sleep(330)
            objSerial.Write(vbCr)
            Thread.Sleep(100)

            'Kantronics
            If SetHostMode() = False Then
                WriteException("[ServerKantronics.Initialze] Failed to set TNC to Host mode.", False)
                queTNCEvents.Enqueue("R*** TNC initialization failed. Be sure the TNC is on and set to the correct baud rate.")
                WriteTNCEvents("/// Unable to set host mode")
                ITNCDriver_Initialize = False
                Exit Function
            End If

            'Next, load the contents of the configuration file "Commands.aps"
            'Get the commands from the .aps configuration file
            If Not System.IO.File.Exists(stcTNCProperties.TNCConfigFile) Then
                WriteException("[ServerKantronics.Initialze] No TNC .aps file found", True)
                queTNCEvents.Enqueue("R*** No TNC .aps file found")
                WriteTNCEvents("/// No TNC .aps file found")
                ITNCDriver_Initialize = False
                Exit Function
            End If

            Dim strAPSFile() As String
            Try
                strAPSFile = System.IO.File.ReadAllLines(stcTNCProperties.TNCConfigFile)
            Catch ex As Exception
                WriteException("[ServerKantronics.Initialze] Cannot open TNC .aps file.", True)
                queTNCEvents.Enqueue("R*** Cannot open TNC .aps file.")
                WriteTNCEvents("/// Cannot open TNC .aps file")
                ITNCDriver_Initialize = False
                Exit Function
            End Try

            'Take care of this here so that it is not reported as dangerous
            'setting later
            SendCommand("CONOK OFF", 1)
            ' With CONOK also off, no connection is accepted while the file is applied. Lines for
            ' both are skipped below, and both are turned on at the end.
            SendCommand("XMITOK OFF", 1)

            'Cycle through the .aps file
            For Each strCmd As String In strAPSFile
                ' After trimming, comment lines are skipped. So is any line starting with IN in
                ' any case, not only "IN ", so INT lines like those SetHostMode sends never reach
                ' the TNC.
                strCmd = strCmd.Trim
                'Exclude comments and commands containing "IN "
                If Not (strCmd.StartsWith(";") Or strCmd.ToUpper.StartsWith("IN")) Then
                    'Check to see if there is a command following 
                    '   the first ";"
                    If strCmd.IndexOf(";") <> -1 Then
                        ' Text after the first ";" is dropped, so "MAXUSERS 10 ; users" sends
                        ' "MAXUSERS 10".
                        strCmd = strCmd.Substring(0, strCmd.IndexOf(";")).Trim
                    End If
                    If strCmd.Length > 0 Then
                        If Not strCmd.StartsWith("CONOK") And _
                                    Not strCmd.StartsWith("XMITOK") Then
                            'If user has entered a command, send the first
                            '   word after the ";" to the TNC
                            'Otherwise goto next line
                            SendCommand(strCmd, 1)
                        End If
                    End If
                End If
            Next

            'Many .APS file values are already set in TNC
            'Set KAM
            '********************************************************************************
            blnResult = (SendCommand("PACLEN", 1) > 0)
            ' 6 is the length of "PACLEN". A reply "PACLEN 128/64" gives 128 for port 1 and 64 for
            ' port 2. A value of 0 is stored as 256, and a reply that will not parse sets 128.
            Dim intSlash As Integer = strCommandReply.IndexOf("PACLEN")
            If intSlash <> -1 Then
                Dim strUserPaclen As String = strCommandReply.Substring(intSlash + 6).Trim
                intSlash = strUserPaclen.IndexOf("/")
                Select Case stcTNCProperties.TNCType
                    Case "KPC4", "KPC9612", "KPC9612+"
                        Try
                            intPaclen(0) = CInt(strUserPaclen.Substring(0, intSlash).Trim)
                            If intPaclen(0) = 0 Then
                                intPaclen(0) = 256
                            End If
                            intPaclen(1) = CInt(strUserPaclen.Substring(intSlash + 1).Trim)
                            If intPaclen(1) = 0 Then
                                intPaclen(1) = 256
                            End If
                        Catch ex As Exception
                            WriteException("[blnResult] Paclen error. Command reply: " & strCommandReply, False)
                            intPaclen(0) = 128
                            intPaclen(1) = 128
                        End Try
                    Case "KAM/+", "KAMXL"
                        'Interchange port numbers for KAM/+ and KAMXL
                        Try
                            intPaclen(0) = CInt(strUserPaclen.Substring(0, intSlash).Trim)
                            If intPaclen(0) = 0 Then
                                intPaclen(0) = 256
                            End If
                            intPaclen(1) = CInt(strUserPaclen.Substring(intSlash + 1).Trim)
                            If intPaclen(1) = 0 Then
                                intPaclen(1) = 256
                            End If
                        Catch ex As Exception
                            WriteException("[blnResult] Paclen error. Command reply: " & strCommandReply, False)
                            intPaclen(0) = 128
                            intPaclen(1) = 128
                        End Try
                    Case "KPC3", "KPC3+", "KAM98"
                        'KAM98 is actually a PakRat
                        'Single port vintage TNC
                        Try
                            ' Single-port models store 0 for the second port.
                            intPaclen(1) = 0
                            intPaclen(0) = CInt(strUserPaclen.Trim)
                            If intPaclen(0) = 0 Then
                                intPaclen(0) = 256
                            End If
                        Catch ex As Exception
                            WriteException("[blnResult] Paclen error. Command reply: " & strCommandReply, False)
                            intPaclen(0) = 128
                        End Try
                End Select
            End If
            blnResult = blnResult And (SendCommand("HBAUD", 1) > 0)
            intSlash = strCommandReply.IndexOf("HBAUD")
            If intSlash <> -1 Then
                Dim strUserHBaud As String = strCommandReply.Substring(intSlash + 6).Trim
                intSlash = strUserHBaud.IndexOf("/")
                Select Case stcTNCProperties.TNCType
                    Case "KPC4", "KPC9612", "KPC9612+"
                    Case "KAM/+"
                    Case "KAMXL"
                    Case "KPC3", "KPC3+", "KAM98"
                End Select
            End If

            'Set MYCALL
            '*********************************************************************************
            Select Case stcTNCProperties.TNCType
                Case "KPC4", "KPC9612", "KPC9612+", "KAM/+", "KAMXL"
                    ' Dual-port models set both callsigns as "port1/port2".
                    blnResult = blnResult And (SendCommand("MYCALL " & _
                                    stcPortProperties(0).Callsign & "/" & stcPortProperties(1).Callsign, 1) > 0)
                Case Else
                    blnResult = blnResult And (SendCommand("MYCALL " & _
                                    stcPortProperties(0).Callsign, 1) > 0)
            End Select
            'Set CONOK and XMITOK
            '*********************************************************************************
            'Allow connections and transmissions
            SendCommand("XMITOK ON", 1)
            SendCommand("CONOK ON", 1)

            'Start polling the TNC
            tmrPoll.Interval = 1000
            tmrPoll.AutoReset = False
            blnStopPolling = False
            ' Polling starts only when PACLEN, HBAUD and MYCALL all got a positive reply.
            ' Otherwise Initialize returns False with the timer off.
            tmrPoll.Enabled = blnResult
            Return blnResult
        Catch
            WriteTNCEvents("/// " & Err.Description)
            ' Errors whose text contains "abort" are shown as TNC events but not written to the
            ' exception log.
            If Err.Description.IndexOf("abort") = -1 Then
                WriteException("[ServerKantronics.Initialze] " & Err.Description, False)
            End If
            blnStopPolling = False
            Return False
        End Try
    End Function

    Private Function IsCommandMode() As Boolean
        Dim dttStart As Date
        dttStart = Now
        SerialPortWrite(vbCr)
        ' Waits up to 2 s for the cmd: prompt, which collects in bytSerialInData only while
        ' blnHostMode is False.
        While (GetString(bytSerialInData, 0, -1).IndexOf("cmd:") = -1) And (Now.Subtract(dttStart).TotalSeconds < 2)
            Thread.Sleep(100)
        End While
        If GetString(bytSerialInData, 0, -1).IndexOf("cmd:") = -1 Then
            IsCommandMode = False
            Exit Function
        End If
        ReDim bytSerialInData(-1)
        dttStart = Now
        SerialPortWrite("INT TERMINAL" & vbCr)
        While (GetString(bytSerialInData, 0, -1).IndexOf("cmd:") = -1) _
                                            And (Now.Subtract(dttStart).TotalSeconds < 2)
            Thread.Sleep(100)
        End While
        If GetString(bytSerialInData, 0, -1).IndexOf("cmd:") = -1 Then
            IsCommandMode = False
            Exit Function
        End If
        Return True
    End Function

    Private Function IsDisconnectFrame(ByVal bytFrame() As Byte) As Boolean
        ' Matches by length 6, byte 1 and byte 4, so it must stay in step with the frame built in
        ' DisconnectPacketLink.
        If bytFrame.Length = 6 And bytFrame(1) = 67 And bytFrame(4) = 68 Then
            IsDisconnectFrame = True
            Exit Function
        End If
        Return False
    End Function

    Private Function IsHostMode() As Boolean
        Dim dttStart As Date

        ' Cleared so only the reply to this query is searched.
        ReDim bytSerialInData(-1)
        'Check to see if the Kantronics TNC is in host mode
        Dim bytData() As Byte = GetBytes((Chr(&HC0) & "C10INT" & Chr(&HC0)))
        Try
            SerialPortWrite(bytData)
        Catch
        End Try
        dttStart = Now
        ' The host-mode C10INT query is expected to bring back text containing HOST within 2 s.
        While (GetString(bytSerialInData, 0, -1).IndexOf("HOST") = -1) And (Now.Subtract(dttStart).TotalSeconds < 2)
            Thread.Sleep(100)
        End While
        If GetString(bytSerialInData, 0, -1).IndexOf("HOST") <> -1 Then
            IsHostMode = True
        Else
            IsHostMode = False
        End If
    End Function

    'Filter the data frame from the telnet server outbound queue
    'to get a frame that the TNC can receive then put in TNC outbound packet buffer
    'As TNC XMIT buffer becomes available, move outbound packets to TNC
    Private Sub MakeHostPacket(ByRef bytPacket() As Byte, ByRef objConnectedCall As Globals.ConnectedCall,
            ByVal intConnectionId As Integer)
        'Add escapes for any 0xDB, 0xC0 data
        bytPacket = AddEscapesBin(bytPacket)

        ' The frame is C0, 'D', port digit, stream, payload, C0. ReDim(n + 4) gives n + 5 bytes,
        ' so a 3-byte payload yields 8 bytes with the closing C0 at index 7. Escaping runs first,
        ' so 128 payload bytes that contain two C0 bytes become 130.
        Dim bytER() As Byte
        'Filter extra 0 from front of bytPacket and return new packet without extra 0 at 
        '   front or inserted to prevent C0 C0
        ReDim bytER(bytPacket.Length + 4)
        'Make new array that includes the first frame delimiter
        Array.Copy(bytPacket, 0, bytER, 4, bytPacket.Length)
        bytER(0) = &HC0
        bytER(1) = 68
        If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
            'Switch KAM port numbers to conform to KPC ports
            If objConnectedCall.Port = 1 Then
                ' KAM numbering: program port 1 is sent as "2" (50) and port 2 as "1" (49).
                bytER(2) = 50
            Else
                bytER(2) = 49
            End If
        Else
            bytER(2) = 48 + objConnectedCall.Port
        End If
        bytER(3) = Asc(objConnectedCall.Stream)
        bytER(bytER.Length - 1) = &HC0
        objConnectedCall.OutboundQueue.Enqueue(bytER)
    End Sub

    ''' <summary>
    ''' Opens/Closes serial port, etc
    ''' </summary>
    ''' <remarks>
    ''' Doesn't take any arguments
    ''' </remarks>
    Private Function OpenTheSerialPort() As Boolean
        'Open the serial port
        Try
            ' Any earlier open is closed first, with intComCloseTime allowed for the port to free.
            If Not objSerial Is Nothing Then
                objSerial.Close()
                Thread.Sleep(intComCloseTime)
            End If
        Catch
            WriteException("[ServerKantronics.OpenTheSerialPort A] " & Err.Description, False)
        End Try

        Dim intCount As Integer
        Try
            objSerial.BaudRate = CInt(stcTNCProperties.SerialBaudRate)
            objSerial.PortName = stcTNCProperties.SerialPort
            intCount = 1
            ' Up to five attempts 90 ms apart. An exception from Open ends them through the Catch.
            Do
                objSerial.Open()
                If objSerial.IsOpen Then Exit Do
                Thread.Sleep(90)
                intCount += 1
            Loop Until intCount > 5
            If objSerial.IsOpen Then
                queTNCEvents.Enqueue("G*** Serial port " & stcTNCProperties.SerialPort & " opened.")
                Return True
            Else
                queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
                WriteException("[ServerKantronics.OpenTheSerialPort C] Failure to Initialize serial port...port may be in use by another application.", False)
                Return False
            End If
        Catch
            queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
            WriteException("[ServerKantronics.OpenTheSerialPort D] " & Err.Description, False)
            Return False
        End Try

    End Function

    Private Sub PacketDataToSend(ByVal bytData() As Byte, ByVal intConnectionId As Integer)
        'Invoked when a data segment is received by the solritra thread TelnetConnection.ReceiveData
        'Break the data into segments according to paclen
        'for transfer to the host mode TNC

        If bytData.Length = 0 Then
            WriteException("[ServerKantronics PacketDataToSend] Data is empty array", True)
            Exit Sub
        End If

        'Check outgoing string to see if it is a 2 Letter Winlink 2000 command
        If bytData(bytData.Length - 1) = 13 Then
            ' Only data ending in CR is split into lines for the event display and
            ' ProcessLoginErrors. Lines of 80 or more characters, or with characters outside space
            ' to tilde, are not shown.
            For Each strOutString As String In GetString(bytData, 0, -1).Split(Chr(13))
                If strOutString <> "" And strOutString.Length < 80 Then
                    Dim blnIgnore As Boolean = False                    'Ignore garbage lines from the BBS
                    For Each intAscChar As Char In strOutString
                        If ((intAscChar > "~"c) Or (intAscChar < " "c)) And intAscChar <> ControlChars.Cr Then
                            blnIgnore = True
                            Exit For
                        End If
                    Next
                    If blnIgnore = False Then
                        queTNCEvents.Enqueue("B[" & intConnectionId.ToString & "] " & strOutString)
                        ProcessLoginErrors(strOutString, intConnectionId)
                    End If
                End If
            Next
        End If
        ' strFramePart only records progress for the error log.
        Dim strFramePart As String = "start"
        Try                 'Sometimes there are errors here. Unknown cause
            'Session may already be closed or frame invalid
            If cllConnectedCalls.Contains(intConnectionId.ToString) = False Then
                WriteException("[ServerKantronics.PacketDataToSend] Packet link lost.", False)
                Exit Sub
            End If
            ' OnPoll calls this under objConnectedCallsLock, the same lock that guards every add
            ' and removal, so the entry cannot vanish between Contains and Item.
            Dim objConnectedCall As Globals.ConnectedCall = _
                DirectCast(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)
            Dim intPort As Integer = objConnectedCall.Port - 1
            'Make a buffer-full of characters adding the host header as we go
            '   When end of bytData is reached
            strFramePart = "Framing1"
            Dim intDataIndex As Integer = 0     'Start at first tnc byte and move it up as empty TNC buffers are filled
            ' The segment size is the stored PACLEN for the call's port, at index Port - 1. With
            ' PACLEN 128, 300 bytes go out as frames of 128, 128 and 44 bytes.
            Dim intCount As Integer = intPaclen(intPort)
            ' Below 32, which includes the 0 stored for the second port of a single-port TNC, the
            ' size becomes 64 and is stored back for later calls.
            If intCount < 32 Then
                WriteException("[ServerKantronics.PortOrlen] Port=" & intPort.ToString & " Length=" & intCount.ToString, True)
                intCount = 64
                intPaclen(intPort) = intCount
            End If
            Dim bytPacket(intCount - 1) As Byte        'Instantiate partial frame
            Dim i As Integer
            For i = 0 To bytData.GetUpperBound(0)
                strFramePart = "Framing2"
                If intDataIndex > bytPacket.GetUpperBound(0) Then
                    'Buffer full for this port
                    'Make a Servehost frame from data in the partial byte array
                    'Add a server frame to the outbound buffer of the connected call
                    MakeHostPacket(bytPacket, objConnectedCall, intConnectionId)
                    'Get another host frame
                    strFramePart = "Framing6"
                    intDataIndex = 0
                    ReDim bytPacket(intCount - 1)
                End If
                strFramePart &= " (" & intDataIndex.ToString & "," & i.ToString & ")" & " [" & bytPacket.GetUpperBound(0).ToString &
                    "/" & bytData.GetUpperBound(0).ToString & "]"
                bytPacket(intDataIndex) = bytData(i)
                intDataIndex += 1
            Next
            strFramePart = "Framing5"
            If intDataIndex > 0 Then
                'create a file containing what is in there now and return it to the calling prodcedure
                If intDataIndex <> intCount Then
                    ' The last segment is trimmed to the bytes actually filled.
                    ReDim Preserve bytPacket(intDataIndex - 1)
                End If
                MakeHostPacket(bytPacket, objConnectedCall, intConnectionId)
            End If
        Catch
            WriteException("[ServerKantronics.PacketDataToSend] (" & strFramePart & ") " & Err.Description, True)
        End Try
    End Sub

    'Filter the framing bytes of a host frame
    Private Sub ProcessDataFrame(ByVal bytFrame() As Byte)
        'Filter out beginning and ending frame bytes
        Dim bytData() As Byte
        ' The payload runs from index 4 to the byte before the closing C0. The buffer starts with
        ' Length - 5 slots and shrinks by one per escape pair, so C0 D 1 A 41 DB DC 42 C0 decodes
        ' to 41 C0 42.
        Dim intAdjust As Integer = 0 'Adjust length when escape byte is removed
        Dim intData As Integer 'Length of filtered array
        'Filter out any Dbs
        ReDim bytData(bytFrame.Length - 6)
        Dim i As Integer
        For i = 4 To bytFrame.Length - 2
            If bytFrame(i) = &HDB Then
                If bytFrame(i + 1) = &HDC Then
                    bytData(intData) = &HC0
                    i += 1
                    intAdjust += 1
                ElseIf bytFrame(i + 1) = &HDD Then
                    bytData(intData) = &HDB
                    i += 1
                    intAdjust += 1
                Else
                    ' A DB followed by anything else, including the closing C0, is kept as is and
                    ' logged.
                    bytData(intData) = bytFrame(i)
                    WriteException("[ServerKantronics.ProcessDataFrame A] Illegal escape sequence", True)
                End If
            Else
                bytData(intData) = bytFrame(i)
            End If
            intData += 1
        Next
        'Adjust length to reflect filtering
        If intAdjust > 0 Then
            ReDim Preserve bytData(bytData.GetUpperBound(0) - intAdjust)
        End If

        Dim intConnectionId As Integer
        Dim intPort As Integer
        '   Is KAM  port order same as KPC?
        If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
            'Switch KAM port numbers to conform to KPC ports
            intPort = bytFrame(2) - 48
            If intPort = 1 Then
                intPort = 2
            Else
                intPort = 1
            End If
            ' The swapped port is passed, so IDs match those built from status frames.
            intConnectionId = GetConnectionId(intPort, Chr(bytFrame(3)))
        Else
            intConnectionId = GetConnectionId(bytFrame(2) - 48, Chr(bytFrame(3)))
        End If
        ' A missing connection key makes Item throw, and an empty payload makes the CR test throw.
        ' Either way the frame is logged and not relayed.
        Try
            'Send data to telnet thread
            Dim objConnectedCall As Globals.ConnectedCall = _
                        DirectCast(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)
            If bytData(bytData.Length - 1) = 13 Then
                'Header in KAM frames start with v or w or x - above ascii 119
                'This check does not work on KAM, but should serve its purpose anyway
                '   - More than eight strings of text all with lowercase letter starts and no
                '       carriage returns followed by most recently-logged connects/disconnects
                'gets displayed in the PSK connection logon
                For Each strInString As String In GetString(bytData, 0, -1).Split(Chr(13))
                    If strInString <> "" And strInString.Length < 60 Then
                        Dim blnIgnore As Boolean = False                    'Ignore garbage lines from the BBS
                        For Each intAscChar As Char In strInString
                            If ((intAscChar > "~"c) Or (intAscChar < " "c)) And intAscChar <> ControlChars.Cr Then
                                blnIgnore = True
                                Exit For
                            End If
                        Next
                        If blnIgnore = False Then
                            queTNCEvents.Enqueue("X[" & intConnectionId.ToString & "] " & strInString)

                        End If
                    End If
                Next
            End If
            'Uses thread TelnetServer
            objConnectedCall.TelnetConnection.SendData(bytData)
        Catch
            WriteException("[ServerKantronics.ProcessDataFrame B] " & Err.Description, True)
        End Try
    End Sub

    'Calling in with a timer guarentees at least the polling interval
    '   between each C10S frame 
    'Copy packet data to serial device
    Private Sub ProcessOutboundQueue()
        ' Static locals keep their values across polls for this instance.
        Static intNoTransmitCount As Integer
        Static objOutboundQueueAsynch As Queue = Queue.Synchronized(New Queue)  'To store overflowing packets
        Dim objDisplayData As Globals.DisplayData

        'Get frames from Telnet threads for delivery to links.
        intNoTransmitCount += 1
        ' The C10S status poll goes out on every third call. With the 1000 ms timer that is at
        ' most one poll per three seconds, and none while blnPauseTNCPolling is set.
        If intNoTransmitCount >= 3 And blnPauseTNCPolling = False Then
            intNoTransmitCount = 0
            Dim bytPollTNC() As Byte = GetBytes((Chr(&HC0) & "C10S" & Chr(&HC0)))
            Try
                SerialPortWrite(bytPollTNC)
            Catch
            End Try
        End If

        'If the TNC CTS line is down no output data is
        'being sent to the TNC - check this condition
        '   If down, There can be a long delay before CTS changes to up and previosly written
        '   data is transmitted to the TNC. Serial port driver?
        '   In either event, the previously written data will be in
        '   either the Windows or PC UART buffer and will be treated
        '   as if in the port queue as reported by BytesToWrite
        Try
            ' Nothing new is written while the serial driver still holds unsent bytes.
            If objSerial.BytesToWrite > 0 Then Exit Sub
        Catch
        End Try


        'If void of ConnectedCalls or TNC has no space, clear everything,
        '   disconnect everyone, then exit
        'When running on ditital modes (9600 or higher) there may be
        '   other conditions like no free char on the modem status
        '   lines (never seen by the app) or the TNC cannot get a word
        '   thru the wireless medium and the free count is constantly
        '   low yet the bytes-to-write count is zero
        If cllConnectedCalls.Count = 0 Then
            'Asynch objects and server link buffers are cleared only when connects are aborted
            '   and no other calls are in the call queue
            'This includes when no packet connections have been made
            Exit Sub
        End If
        ' intFreeBytes starts at 0, so nothing is sent until a FREE BYTES reply reports more than
        ' 1000.
        If intFreeBytes <= 1000 Then Exit Sub

        'Check Asynch queue and software queue in the TNC to see if there's a next frame to send
        If objOutboundQueueAsynch.Count = 0 Then
            ' The holding queue is refilled only when empty, taking at most one frame from each
            ' call. Frames then go out one per poll, so three calls with pending data take three
            ' polls.
            For Each cllConnectedCall As Globals.ConnectedCall In cllConnectedCalls
                With cllConnectedCall
                    If .OutboundQueue.Count > 0 Then
                        'Send data if the BBS link outstream buffer is below the level that can
                        '   be sent in one Winlink outbound frame
                        'Must write data to the TNC queue here because only one block or segment
                        '   of data can be written and "wake up" the TNC with the DSR in at  
                        '   a time
                        'When parameters are rejected by the TNC, it could cause the port to reopen
                        '   during the sleep time
                        Dim bytSend() As Byte = DirectCast(.OutboundQueue.Dequeue(), Byte())
                        objOutboundQueueAsynch.Enqueue(bytSend)
                        cllConnectedCall.TelnetConnection.SendData(Nothing)     'Wake up sending thread
                        If IsDisconnectFrame(bytSend) = True Then
                            objDisplayData.ConnectionID = -cllConnectedCall.ConnectionId
                            queMainDisplay.Enqueue(objDisplayData)
                        End If
                    End If
                End With
            Next
        End If

        'If any packets in the Asynch queue, write one to the TNC
        If objOutboundQueueAsynch.Count <> 0 Then
            Dim bytData() As Byte
            'Send one frame only
            bytData = DirectCast(objOutboundQueueAsynch.Dequeue(), Byte())
            SerialPortWrite(bytData)
            ' A local estimate that holds until the next FREE BYTES reply: 1500 free less a
            ' 133-byte frame leaves 1367.
            intFreeBytes -= bytData.Length
        End If

    End Sub

    Public Sub ProcessWindowsMessage(ByRef m As Message) Implements ITNCDriver.ProcessWindowsMessage

    End Sub

    ''' <summary>
    ''' Closes COM port in ITNCDriver
    ''' </summary>
    Public Sub Release() Implements ITNCDriver.Release
        ' The flag is set first so an OnPoll already running does not re-arm the timer.
        blnStopPolling = True
        tmrPoll.Enabled = False
        Try
            'Exit the host mode
            If Not objSerial Is Nothing Then
                If objSerial.IsOpen Then
                    Try
                        SerialPortWrite(bytExitHost)
                        'Give it 2 seconds
                        Dim dttStart As Date = Now
                        While Now.Subtract(dttStart).TotalMilliseconds < 2000
                            Thread.Sleep(100)
                        End While
                    Catch
                    End Try
                End If
                If Not objSerial Is Nothing Then
                    If objSerial.IsOpen Then
                        objSerial.Close()
                        Thread.Sleep(intComCloseTime)
                    End If
                    ' With objSerial set to Nothing, a later Initialize fails in OpenTheSerialPort
                    ' because setting BaudRate throws.
                    objSerial = Nothing
                End If
            End If
        Catch
            WriteException("[ServerKantronics.Release] " & Err.Description, True)
        End Try
    End Sub

    'Called by DataReceived when the TNC reports a disconnect
    '   During this period, the connection may be still
    '   in the List collection but the TelnetConnection set to Nothing
    Private Sub RemoveConnectedCall(ByVal intConnectionId As Integer)
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                ' The event text comes from strStatusReply, the last status frame parsed.
                queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strStatusReply.Substring(3) & " " & TimestampEx())
                Dim objConnectedCall As Globals.ConnectedCall = DirectCast(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)
                'Terminate the TelnetConnection
                With objConnectedCall
                    ' The entry is removed only while it still has a TelnetConnection.
                    If Not .TelnetConnection Is Nothing Then
                        .TelnetConnection.Close()
                        .TelnetConnection = Nothing
                        cllConnectedCalls.Remove(intConnectionId.ToString)
                    End If
                End With
            End If
        End SyncLock
    End Sub

    'Remove the DB escapes from a string
    Private Function RemoveEscapes(ByVal strData As String) As String
        ' Undo DB DC before DB DD. An escaped DB followed by a literal DC arrives as DB DD DC. In
        ' the other order the first pass would yield DB DC and the second would turn that into C0.
        RemoveEscapes = Replace(strData, Chr(219) & Chr(220), Chr(192), , , vbTextCompare)
        RemoveEscapes = Replace(RemoveEscapes, Chr(219) & Chr(221), Chr(219), , , vbTextCompare)
    End Function

    'Issue a command to the TNC for port 1 or 2
    'Call intercepts reply to command and sends it to variable
    'blnCommandReply tells if reply from TNC has come back yet
    'Return valued used by caller
    Private Function SendCommand(ByVal strCommand As String, Optional ByVal intPort As Integer = 1) As Integer
        '-------------------------------------------%-----------------------------------
        blnCommandReply = False
        strCommandReply = ""
        ' Command frame C0, 'C', port digit, '0', command, C0. Port 1 with "PACLEN" gives
        ' "<C0>C10PACLEN<C0>".
        Dim bytData() As Byte = GetBytes((Chr(&HC0) & "C" & intPort.ToString & "0" & strCommand.Trim & Chr(&HC0)))
        Try
            ' Waits for the serial driver to drain so the command does not queue behind pending
            ' data.
            While objSerial.BytesToWrite > 0 And blnShuttingDown = False
                Thread.Sleep(100)
            End While
            SerialPortWrite(bytData)
        Catch
        End Try
        ' Reset-type commands first wait 3 s here, and only then does the reply wait below start.
        DelayForSoftReset(strCommand)
        Dim dttStart As Date = Now
        ' DataReceived sets blnCommandReply when a C frame arrives. The wait gives up after 3000
        ' ms.
        While blnCommandReply = False And Now.Subtract(dttStart).TotalMilliseconds < 3000 And blnShuttingDown = False
            Thread.Sleep(20)
        End While
        'Is the user exiting the program
        If blnShuttingDown = True Then Return -1
        'Process the reply
        If blnCommandReply = True Then
            'Command recognized by TNC
            'Does not control if command is executed
            If strCommandReply.IndexOf("EH?") <> -1 Then
                'Command not recognized by TNC
                WriteTNCEvents("/// " & strCommand & " not recognized")
                ' Returns 1 when accepted, 0 on EH?, and -1 on timeout or shutdown. Callers test
                ' for > 0.
                Return 0
            Else
                'Command carried out by TNC
                Return 1
            End If
        Else
            WriteTNCEvents("/// " & strCommand & " timeout")
            Return -1
        End If
    End Function

    'Sends string without delay and without TNC chnnecting 
    Private Sub SendImmediateMessage(ByVal intPort As Integer, ByVal strStream As String, ByVal strCallsign As String, ByVal strMessage As String)
        'Sends an immediate message
        'Alternative to ProcessServerStream
        If strMessage = "" Then Exit Sub
        Try
            queTNCEvents.Enqueue("B*** " & strMessage)
            ' Written straight to the port, bypassing OutboundQueue and the free-bytes check. It
            ' uses the same framing as MakeHostPacket with a CR appended.
            Dim bytData() As Byte = GetBytes((strMessage & vbCr))

            'Add escapes for any 0xDB, 0xC0 data
            bytData = AddEscapesBin(bytData)

            Dim bytER() As Byte
            'Filter extra 0 from front of bytPacket and return new packet without extra 0 at 
            '   front or inserted to prevent C0 C0
            ReDim bytER(bytData.Length + 4)
            'Make new array that includes the first frame delimiter
            Array.Copy(bytData, 0, bytER, 4, bytData.Length)
            bytER(0) = &HC0
            bytER(1) = 68
            If stcTNCProperties.TNCType = "KAM/+" Or stcTNCProperties.TNCType = "KAMXL" Then
                'Switch KAM port numbers to conform to KPC ports
                If intPort = 1 Then
                    bytER(2) = 50
                Else
                    bytER(2) = 49
                End If
            Else
                bytER(2) = 48 + intPort
            End If
            bytER(3) = Asc(strStream)
            bytER(bytER.Length - 1) = &HC0
            SerialPortWrite(bytER)
        Catch
            WriteException("[ServerKantronics.SendImmediateMessage] " & Err.Description, True)
        End Try
    End Sub
    'Write a string of text to the serial port
    Private Sub SerialPortWrite(ByVal strText As String)
        'Write a string of text to the serial port
        Try
            objSerial.Write(strText)
        Catch
            WriteException("[ServerKantronics.SerialPortWrite(String)] " & Err.Description, False)
        End Try
    End Sub

    'Write a string of bytes to the serial port
    Private Sub SerialPortWrite(ByRef bytData() As Byte)
        'Write a string of bytes to the serial port
        Try
            objSerial.Write(bytData)
        Catch
            WriteException("[ServerKantronics.SerialPortWrite(Byte)] " & Err.Description, False)
        End Try
    End Sub

    'Called after associations have been set this loading
    'Also used when the COM thread detects changes
    Private Function SetHostMode() As Boolean
        ' Cleared first so DataReceived leaves replies in bytSerialInData for the prompt and HOST
        ' checks.
        blnHostMode = False

        ' A TNC at the cmd: prompt is switched with INT HOST and RESET. One already in host mode
        ' fails this test after about 2 s and goes straight to IsHostMode.
        If IsCommandMode() Then
            SerialPortWrite("INT HOST" & vbCr)
            Thread.Sleep(200)
            ReDim bytSerialInData(-1)
            SerialPortWrite("RESET" & vbCr)
            Thread.Sleep(1000)
        End If
        If IsHostMode() Then
            blnHostMode = True
            SetHostMode = True
            Exit Function
        Else
            SetHostMode = False
        End If
    End Function

    ''' <summary>
    ''' Port and stream use program numbering. Nothing happens when no call has that ID.
    ''' </summary>
    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String)
        'Sysop link disconnects forwarded from the client to here
        Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Dim objConnectedCall As Globals.ConnectedCall = DirectCast(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)
                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If
        End SyncLock
    End Sub

End Class
