Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports nsoftware.IPWorks
Imports System.Web.HttpUtility

''' <summary>
''' Implements the TNC driver over one AGW engine socket, with three paths of control. OnDataIn
''' parses every frame the engine sends. TimerPollTick turns server output into queued packet
''' frames, sends them and polls the engine. The ITNCDriver methods start and stop the driver.
''' cllConnectedCalls is the state the paths share.
''' </summary>
Public Class ServerAGWPacket
    Implements ITNCDriver
    ''' <summary>
    ''' Every AGW frame in both directions goes through this socket. Assigning DataToSendB writes
    ''' one whole frame, and the OnReadyToSend, OnDataIn and OnDisconnected events drive login,
    ''' parsing and logout.
    ''' </summary>
    Private WithEvents objTCPPort As New nsoftware.IPWorks.Ipport
    ''' <summary>
    ''' Created in Initialize. All frame kinds and callsigns are encoded through it, so the frame
    ''' builders depend on Initialize having run.
    ''' </summary>
    Private objASCIIEncoding As ASCIIEncoding
    Private objConnectedCallsLock As New Object
    Private blnPingReply As Boolean
    ''' <summary>
    ''' True only between the engine accepting the 'X' registration and a socket drop, a refused
    ''' registration or malformed input. Initialize waits on it, and the send paths return early
    ''' while it is False.
    ''' </summary>
    Private blnLoggedIn As Boolean
    Private blnBeaconsOK As Boolean
    ''' <summary>
    ''' An AGW header is 36 bytes: port at byte 0, frame kind at byte 4, 10-byte callsign fields at
    ''' 8 and 18, and a little-endian payload length at 28. The payload follows at 36.
    ''' </summary>
    Private Const intAGWHeaderLength As Integer = 36
    ''' <summary>
    ''' 1,048,576 bytes caps both the buffered input and one whole frame (header plus payload).
    ''' Going past it makes OnDataIn drop the link to the engine.
    ''' </summary>
    Private Const intMaxAGWFrameLength As Integer = 1024 * 1024
    Private intConnectScriptPtr As Integer = -1
    ''' <summary>
    ''' Receive accumulator. OnDataIn appends raw socket bytes and cuts whole frames off the front,
    ''' so a partial frame waits here for the rest of its bytes.
    ''' </summary>
    Private bytDataBuffer(-1) As Byte
    ''' <summary>
    ''' Counts poll ticks. At 120 it resets and beacons are checked, and every fourth tick the
    ''' frames-outstanding poll is sent.
    ''' </summary>
    Private intTicks As Integer
    ''' <summary>
    ''' Time of each zero-based port's last beacon. Entries start at Date's default value, so an
    ''' enabled port beacons at its first check.
    ''' </summary>
    Private AGWLastBeacon(stcTNCProperties.NumberOfPorts - 1) As Date
    Private strVersion As String = ""
    Private objPollTimerLock As New Object
    ''' <summary>
    ''' Replaced by Initialize and set to Nothing by CloseTimer. TimerPollTick compares its sender
    ''' with this field so ticks from a retired timer do nothing.
    ''' </summary>
    Private tmrPoll As Timers.Timer = New Timers.Timer
    ''' <summary>
    ''' Active packet links keyed by connection id as a string (10 × port + stream index). Changed
    ''' under objConnectedCallsLock and iterated through GetConnectedCallsSnapshot.
    ''' </summary>
    Private cllConnectedCalls As New Collection
    ''' <summary>
    ''' Safely closes and disposes a timer under lock.
    ''' </summary>
    Private Sub CloseTimer(ByRef objTimer As Timers.Timer)
        ' The field is swapped to Nothing inside the same lock TimerPollTick uses. A tick already
        ' running then sees a different reference and will not re-arm the old timer.
        SyncLock objPollTimerLock
            If objTimer Is Nothing Then Exit Sub
            Dim tmrToClose As Timers.Timer = objTimer
            objTimer = Nothing
            tmrToClose.Stop()
            Try
                tmrToClose.Dispose()
            Catch
            End Try
        End SyncLock
    End Sub

    Public Sub Release() Implements ITNCDriver.Release
        ' The timer stops first, so no queued frames or polls are written while the callsign is
        ' being unregistered.
        CloseTimer(tmrPoll)
        Try
            AGWUnRegisterCallsign(stcTNCProperties.AGWCallsign)
            Dim dttShutdown As Date = Now()
            ' Pumps the message loop for two seconds, giving the socket time to send the 'x' frame
            ' before the disconnect below.
            While Now.Subtract(dttShutdown).TotalMilliseconds < 2000
                Thread.Sleep(100)
                Application.DoEvents()
            End While
        Catch ex As Exception
        End Try
        Try
            objTCPPort.Disconnect()
        Catch ex As Exception
        End Try
        queTNCEvents.Enqueue("G*** AGWPE released")
    End Sub

    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String) Implements ITNCDriver.SysopDisconnect
        ' Stream letters A–J map to ids 10 × port + 0..9. An id that is not in the collection
        ' means the link has already gone, and nothing happens.
        Dim intConnectionID As Integer = GetConnectionId(intPort, strStream)
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionID.ToString) Then
                Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionID.ToString)
                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clear down and restart
    ''' </summary>
    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize
        Try
            blnLoggedIn = False
            CloseTimer(tmrPoll)
            ' Dropping the old collection forgets every link at once. Their server sessions are
            ' not closed here.
            cllConnectedCalls = Nothing
            cllConnectedCalls = New Collection

            Try
                ' Any earlier connection is closed, and the loop allows up to ten seconds for it
                ' to drop before reconnecting.
                objTCPPort.Disconnect()
                Dim dttStartTime As Date = Now()
                Do While Now.Subtract(dttStartTime).TotalSeconds < 10 And objTCPPort.Connected
                    Thread.Sleep(100)
                    Application.DoEvents()
                Loop
            Catch
            End Try

            objASCIIEncoding = New ASCIIEncoding

            SyncLock objPollTimerLock
                ' The new timer starts disabled. AutoReset False makes each tick one-shot, and
                ' TimerPollTick re-arms it after finishing, so ticks never overlap.
                tmrPoll = New Timers.Timer
                AddHandler tmrPoll.Elapsed, AddressOf TimerPollTick
                tmrPoll.Interval = 500
                tmrPoll.AutoReset = False
            End SyncLock

            ' When the engine is local it is launched first if it is not already running.
            If Not stcTNCProperties.AGWRemote Then
                StartAGWPacketEngine()
            End If
            ReDim bytDataBuffer(-1)
            objTCPPort.KeepAlive = True
            objTCPPort.Timeout = 30
            ' Connecting raises OnReadyToSend, which sends the optional 'P' login and the 'X'
            ' registration. The engine's 'X' reply, handled in OnDataIn, is what sets blnLoggedIn.
            objTCPPort.Connect(stcTNCProperties.AGWIPAdd, stcTNCProperties.AGWIPPort)
            Dim dttStartDelay As Date = Now()
            ' Waits up to ten seconds for that reply. It pumps messages meanwhile so socket events
            ' can run.
            Do While Now.Subtract(dttStartDelay).TotalSeconds < 10 And blnLoggedIn = False
                Thread.Sleep(100)
                Application.DoEvents()
            Loop

            SyncLock objPollTimerLock
                ' Release may have closed the timer during the wait. Then there is nothing to arm
                ' and the method reports failure.
                If tmrPoll Is Nothing Then Return False
                ' Polling runs only when the login succeeded.
                tmrPoll.Enabled = blnLoggedIn
            End SyncLock

            queTNCEvents.Enqueue("CLEAR")
            If blnLoggedIn Then
                queTNCEvents.Enqueue("G*** " & stcTNCProperties.AGWCallsign & " logged in to AGW")
            Else
                queTNCEvents.Enqueue("G*** AGW login of " & stcTNCProperties.AGWCallsign & " failed")
            End If

            Return blnLoggedIn
        Catch
            WriteException("[ServerAGWPacket.Initialize]: " & Err.Number.ToString & "/" & Err.Description, False)
            Return False
        End Try
    End Function
    Private Function GetConnectionId(ByVal intPort As Integer, ByVal strStream As String) As Integer
        ' Example: port 2 with stream "C" gives 10 × 2 + 2 = 22. A letter outside A–J returns -1,
        ' which matches no stored key.
        Dim intPtr As Integer = "ABCDEFGHIJ".IndexOf(strStream)
        If intPtr = -1 Then Return -1
        Return 10 * intPort + intPtr
    End Function
    ''' <summary>
    ''' Split outbound data into packet-sized AGW data frames and queue them for the connection
    ''' </summary>
    Private Sub PacketDataToSend(ByVal bytData() As Byte, ByVal intConnectionId As Integer)
        If blnLoggedIn = False Then Exit Sub
        If bytData.Length = 0 Then Exit Sub
        Try
            If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then
                WriteException("[ServerAGWPacket.PacketDataToSend] Packet link lost.", False)
                Exit Sub
            End If
            Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
            ' The whole outbound text goes to ProcessLoginErrors before it is split into frames.
            ProcessLoginErrors(GetString(bytData, 0, -1), intConnectionId)
            ' The chunk size is the port's PacketLength. Link ports are 1-based, and
            ' stcPortProperties is indexed from 0.
            Dim bytChunk(stcPortProperties(objConnectedCall.Port - 1).PacketLength - 1) As Byte
            ' Example: 600 bytes on a port with PacketLength 256 become frames of 256, 256 and 88
            ' bytes, each with its own header, queued in order.
            Do While bytData.Length > 0
                If bytData.Length <= stcPortProperties(objConnectedCall.Port - 1).PacketLength Then
                    ReDim bytChunk(bytData.Length - 1)
                    ' The last or only chunk takes the remaining array itself. The ReDim then
                    ' gives bytData a new empty array, which ends the loop.
                    bytChunk = bytData
                    ReDim bytData(-1)
                Else
                    ' A longer input has its first PacketLength bytes copied out, and the rest
                    ' moves into a new shorter array for the next pass.
                    Array.Copy(bytData, 0, bytChunk, 0, bytChunk.Length)
                    Dim bytTemp(UBound(bytData) - bytChunk.Length) As Byte
                    Array.Copy(bytData, bytChunk.Length, bytTemp, 0, bytData.Length - bytChunk.Length)
                    bytData = bytTemp
                    bytTemp = Nothing
                End If

                ' The 'D' data frame carries the port, the station callsign at 8, the client
                ' callsign at 18 and the chunk length at 28.
                Dim bytHdr(intAGWHeaderLength - 1) As Byte
                bytHdr(0) = objConnectedCall.Port - 1
                objASCIIEncoding.GetBytes("D", 0, 1, bytHdr, 4)
                objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytHdr, 8)
                objASCIIEncoding.GetBytes(objConnectedCall.Callsign, 0, objConnectedCall.Callsign.Length, bytHdr, 18)
                Array.Copy(ComputeLengthB(bytChunk.Length), 0, bytHdr, 28, 4)
                AppendBuffer(bytHdr, bytChunk)
                ' Frames are only queued here. ProcessOutboundQueue writes them to the socket
                ' within the per-link frame window.
                objConnectedCall.OutboundQueue.Enqueue(bytHdr)
            Loop
            ReorderConnectedCalls(objConnectedCall, intConnectionId)
        Catch
            WriteException("[ServerAGWPacket.PacketDataToSend]  " & Err.Description, True)
        End Try
    End Sub

    Private Sub DisconnectPacketLink(ByVal intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink
        Dim bytHdr(intAGWHeaderLength - 1) As Byte

        ' The 'd' frame joins the link's queue behind any data frames, so the server's last output
        ' is sent before the disconnect request.
        If blnLoggedIn = False Then Exit Sub
        If cllConnectedCalls.Contains(intConnectionId.ToString) = False Then Exit Sub

        Dim objConnectedCall As ConnectedCall
        Try
            objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
        Catch
            Exit Sub
        End Try
        bytHdr(0) = objConnectedCall.Port - 1
        objASCIIEncoding.GetBytes("d", 0, 1, bytHdr, 4)
        objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytHdr, 8)
        objASCIIEncoding.GetBytes(objConnectedCall.Callsign, 0, objConnectedCall.Callsign.Length, bytHdr, 18)
        objConnectedCall.OutboundQueue.Enqueue(bytHdr)

        SyncLock objConnectedCallsLock
            Try
                ReorderConnectedCalls(objConnectedCall, intConnectionId)
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the 4-byte little-endian length stored at header offset 28, working from the high
    ''' byte down. Example: 300 gives bytes 44, 1, 0, 0 in positions 0 to 3.
    ''' </summary>
    Private Function ComputeLengthB(ByVal intLength As Integer) As Byte()
        Dim intPtr As Integer
        Dim intIndex As Integer
        Dim bytLength(3) As Byte

        intPtr = intLength
        intIndex = 1
        Do Until intIndex > 4
            ' Integer division by 256^3, 256^2, 256 and 1 takes each byte in turn. The remainder
            ' carries on to the next step.
            Dim intB As Integer = intPtr \ CInt(256 ^ (4 - intIndex))
            intPtr -= intB * 256 ^ (4 - intIndex)
            bytLength(4 - intIndex) = intB
            intIndex += 1
        Loop
        Return bytLength
    End Function
    ''' <summary>
    ''' Read a 32-bit little-endian length value
    ''' </summary>
    ''' <param name="bytBuffer">Buffer containing little-endian data</param>
    ''' <param name="intIndex">Zero-based origin of data</param>
    ''' <param name="intLength">Receives the length value</param>
    ''' <returns>True if the value could be read and fits in a signed integer</returns>
    Private Function TryComputeLengthL(ByVal bytBuffer() As Byte,
                                       ByVal intIndex As Integer,
                                       ByRef intLength As Integer) As Boolean
        Dim lngLength As Long
        intLength = 0
        ' Four bytes must exist from intIndex. OnDataIn calls this only with at least 36 bytes
        ' buffered, so the header length at 28 is always readable there.
        If bytBuffer Is Nothing OrElse _
           intIndex < 0 OrElse _
           intIndex > bytBuffer.Length - 4 Then
            Return False
        End If
        lngLength = CLng(bytBuffer(intIndex)) + _
                    (CLng(bytBuffer(intIndex + 1)) * 256&) + _
                    (CLng(bytBuffer(intIndex + 2)) * 65536&) + _
                    (CLng(bytBuffer(intIndex + 3)) * 16777216&)
        ' Example: bytes 00 00 00 80 give 2,147,483,648, which exceeds Integer.MaxValue, so the
        ' method returns False. Callers treat that as malformed input.
        If lngLength > Integer.MaxValue Then Return False
        intLength = CInt(lngLength)
        Return True
    End Function

    Private Sub ExtractBuffer(ByRef bytBuffer() As Byte, ByRef bytFrame() As Byte, ByVal intDataLength As Integer)
        Dim intLength As Integer
        ' The caller must have checked that the buffer holds the header plus intDataLength bytes.
        ' Example: 400 buffered bytes and a 300-byte payload give a 336-byte frame and leave 64
        ' bytes.
        intLength = intDataLength + intAGWHeaderLength
        ReDim bytFrame(intLength - 1)
        Array.Copy(bytBuffer, 0, bytFrame, 0, intLength)

        If intLength < bytBuffer.Length Then
            ' Array.Copy treats an overlapping source and destination in one array as if the
            ' source were copied first, so shifting the remainder to index 0 keeps its bytes
            ' intact.
            Array.Copy(bytBuffer, intLength, bytBuffer, 0, bytBuffer.Length - intLength)
            ReDim Preserve bytBuffer(bytBuffer.Length - intLength - 1)
        Else
            ReDim bytBuffer(-1)
        End If
    End Sub

    Private Sub RejectMalformedAGWInput(ByVal strReason As String)
        ' After a bad length there is no way to find the next frame boundary, so everything
        ' buffered is discarded and the socket is closed.
        ReDim bytDataBuffer(-1)
        blnLoggedIn = False
        WriteException("[ServerAGWPacket.OnDataIn] Invalid AGWPE input: " & strReason, False)
        queTNCEvents.Enqueue("R*** Invalid data received from AGWPE. Disconnecting.")
        Try
            If objTCPPort IsNot Nothing AndAlso objTCPPort.Connected Then
                objTCPPort.Disconnect()
            End If
        Catch ex As Exception
            WriteException("[ServerAGWPacket.OnDataIn] Error disconnecting invalid AGWPE stream: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' An 'X' frame asks the engine to register the callsign, and the reply is handled in OnDataIn.
    ''' Nothing is sent when the socket is not connected.
    ''' </summary>
    Private Sub AGWRegisterCallsign(ByVal strCallsign As String)
        Dim bytFrame(intAGWHeaderLength - 1) As Byte
        If objTCPPort.Connected = False Then Exit Sub
        objASCIIEncoding.GetBytes("X", 0, 1, bytFrame, 4)
        objASCIIEncoding.GetBytes(strCallsign.ToUpper.Trim, 0, strCallsign.Trim.Length, bytFrame, 8)

        Try
            objTCPPort.DataToSendB = bytFrame
        Catch
            WriteException("[AGWRegisterCallsign] " & Err.Description, True)
        End Try
    End Sub
    ''' <summary>
    ''' An 'x' frame asks the engine to drop the registration. Release and a refused 'X' reply both
    ''' use it.
    ''' </summary>
    Private Sub AGWUnRegisterCallsign(ByVal strCallsign As String)
        Dim bytFrame(intAGWHeaderLength - 1) As Byte
        If objTCPPort.Connected = False Then Exit Sub
        objASCIIEncoding.GetBytes("x", 0, 1, bytFrame, 4)
        objASCIIEncoding.GetBytes(strCallsign.ToUpper.Trim, 0, strCallsign.Trim.Length, bytFrame, 8)

        Try
            objTCPPort.DataToSendB = bytFrame
        Catch ex As Exception
            WriteException("[AGWUnRegisterCallsign] " & ex.ToString, True)
        End Try
    End Sub
    ''' <summary>
    ''' Copies intLength bytes from intIndex and decodes them. A zero length returns "" without
    ''' reading the frame.
    ''' </summary>
    Private Function ExtractText(ByVal bytFrame() As Byte, ByVal intIndex As Integer, ByVal intLength As Integer) As String
        Dim bytText(intLength - 1) As Byte
        If intLength > 0 Then
            Array.Copy(bytFrame, intIndex, bytText, 0, intLength)
            Return GetString(bytText, 0, -1)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' A frame belongs to a link only when its remote callsign and port match a stored link, its
    ''' local callsign is the station callsign and the port is still enabled. On a match the id and
    ''' stream letter come back through the ByRef arguments.
    ''' </summary>
    Private Function IsValidConnection(ByVal strLocalCall As String, ByVal strRemoteCall As String, ByVal intPort As Integer,
                                       ByRef intConnectionId As Integer, ByRef strStream As String) As Boolean
        For Each objConnectedCall As ConnectedCall In GetConnectedCallsSnapshot()
            If objConnectedCall.Callsign = strRemoteCall And objConnectedCall.Port = intPort And
                    strLocalCall = stcTNCProperties.AGWCallsign And stcPortProperties(intPort - 1).PortEnabled Then
                intConnectionId = objConnectedCall.ConnectionId
                strStream = objConnectedCall.Stream
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Set up and process any queued outbound AGW/packet data
    ''' </summary>
    Private Sub TimerPollTick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Each tick runs in this order: version ping, draining server output into packet frames,
        ' sending queued frames, beacon check, frame-count poll and keep-alives.
        Dim bytHdr(intAGWHeaderLength - 1) As Byte
        Dim pollTimer As Timers.Timer = TryCast(sender, Timers.Timer)
        SyncLock objPollTimerLock
            If pollTimer Is Nothing Then Exit Sub
            ' Ticks from a timer that CloseTimer or Initialize has replaced return at once.
            If Not Object.ReferenceEquals(pollTimer, tmrPoll) Then Exit Sub
            pollTimer.Enabled = False
        End SyncLock

        intTicks += 1

        ' The Static variable keeps the last minute seen between ticks. An 'R' request goes out
        ' whenever the clock minute changes, and its reply refreshes dttTNCTimestamp in OnDataIn.
        Static intMinimum As Integer = Now.Minute
        If intMinimum <> Now.Minute Then
            intMinimum = Now.Minute
            objASCIIEncoding.GetBytes("R", 0, 1, bytHdr, 4)
            Try
                objTCPPort.DataToSendB = bytHdr
            Catch
            End Try
        End If

        For Each objConnectedCall In GetConnectedCallsSnapshot()
            ' Each tick drains every link's server output completely.
            Do While objConnectedCall.TelnetConnection.queServer.Count > 0
                Dim objTelnetData As TelnetData = objConnectedCall.TelnetConnection.queServer.Dequeue
                'Check for mail data needing to be transmitted
                If objTelnetData.Data.Length > 0 Then
                    SyncLock objConnectedCallsLock
                        ' PacketDataToSend runs under the lock because it looks up the link and
                        ' queues frames for it.
                        PacketDataToSend(objTelnetData.Data, objTelnetData.ConnectionID)
                    End SyncLock
                    ' When a disconnect arrives with data, the 'd' frame is queued after that
                    ' data.
                    If objTelnetData.State = ELinkStates.Disconnect Then
                        DisconnectPacketLink(objTelnetData.ConnectionID)
                    End If
                Else
                    Dim objDisplayData As DisplayData
                    objDisplayData.ConnectionID = objTelnetData.ConnectionID
                    Select Case objTelnetData.State
                        ' An empty Connected item means the server session is up, so the link's
                        ' display row gets the server name. A link that has already gone is
                        ' ignored.
                        Case ELinkStates.Connected
                            Dim objCall As ConnectedCall = Nothing
                            Try
                                objCall = cllConnectedCalls.Item(objTelnetData.ConnectionID.ToString)
                                objDisplayData.Callsign = objCall.Callsign
                                objDisplayData.TelnetServer = objTelnetData.TelnetServer
                                objDisplayData.StartTime = DateTime.UtcNow
                                queMainDisplay.Enqueue(objDisplayData)
                                IoTrace("", "New AGW connection From " & objCall.Callsign)
                            Catch
                            End Try
                        Case ELinkStates.Disconnect
                            DisconnectPacketLink(objTelnetData.ConnectionID)
                    End Select
                End If
            Loop
        Next

        ' Sending runs after the drain, so frames queued above can leave on the same tick.
        ProcessOutboundQueue()

        If intTicks = 120 Then
            intTicks = 0
            SendAGWBeacon()
        End If

        If (intTicks Mod 4) = 0 Then
            ' Polls 'Y' every fourth tick. Each reply in OnDataIn overwrites the link's
            ' FramesOutstanding, which reopens the send window.
            AGWRequestFramesOutstanding()
        End If

        'set up time-outs
        Try
            For Each objConnectedCall In GetConnectedCallsSnapshot()
                ' A link quiet for more than three minutes that still has frames waiting gets a
                ' KeepAlive on its server connection.
                If objConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                    If objConnectedCall.OutboundQueue.Count > 0 Then
                        objConnectedCall.TelnetConnection.KeepAlive()
                    End If
                End If
            Next
        Catch
        End Try

        SyncLock objPollTimerLock
            ' Re-armed only if this is still the current timer, so a timer retired during the tick
            ' stays stopped.
            If Not Object.ReferenceEquals(pollTimer, tmrPoll) Then Exit Sub
            pollTimer.Enabled = True
        End SyncLock

    End Sub
    Private Sub ProcessOutboundQueue()
        SyncLock objConnectedCallsLock
            Try
                For Each objConnectedCall In GetConnectedCallsSnapshot()
                    ' Each link may have at most MaxFrames unacknowledged frames, and never fewer
                    ' than 4. Example: MaxFrames 7 with 5 outstanding lets two more frames go this
                    ' tick.
                    Dim intMaxFrames As Integer = stcPortProperties(objConnectedCall.Port - 1).MaxFrames
                    If intMaxFrames < 4 Then intMaxFrames = 4
                    Do While objConnectedCall.FramesOutstanding < intMaxFrames And objConnectedCall.OutboundQueue.Count > 0
                        ' A 'd' frame stays at the head of the queue until the link has nothing
                        ' outstanding.
                        If IsDisconnectFrame(objConnectedCall.OutboundQueue.Peek) AndAlso objConnectedCall.FramesOutstanding <> 0 Then Exit Do
                        Dim bytFrame() As Byte = objConnectedCall.OutboundQueue.Dequeue
                        objConnectedCall.TelnetConnection.SendData(Nothing)
                        ' A 'd' frame is written only when the link has nothing outstanding, and
                        ' the tick then pauses for two seconds.
                        If IsDisconnectFrame(bytFrame) Then
                            If objConnectedCall.FramesOutstanding = 0 Then
                                objTCPPort.DataToSendB = bytFrame
                                Thread.Sleep(2000)
                            End If
                        Else
                            ShowOutboundToTNC(bytFrame)
                            objTCPPort.DataToSendB = bytFrame
                            ' Counting locally closes the window at once. The next 'Y' reply
                            ' replaces this count with the engine's own figure.
                            objConnectedCall.FramesOutstanding += 1
                        End If
                    Loop
                    ReorderConnectedCalls(objConnectedCall, objConnectedCall.ConnectionId)
                Next
            Catch ex As Exception
                WriteException("ServerAGWPacket.ProcessOutboundQueue: " & Err.Description, True)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Grows the first array in place and copies the second onto its end. An empty start (upper
    ''' bound -1) yields just the incoming bytes.
    ''' </summary>
    Private Sub AppendBuffer(ByRef bytBuffer() As Byte, ByVal bytIncoming() As Byte)
        Dim intOldLength As Integer = bytBuffer.Length
        ReDim Preserve bytBuffer(bytBuffer.Length + bytIncoming.Length - 1)
        Array.Copy(bytIncoming, 0, bytBuffer, intOldLength, bytIncoming.Length)
    End Sub

    ''' <summary>
    ''' Sends one 'Y' query per link with its port and both callsigns and no payload. The replies
    ''' drive the flow control in ProcessOutboundQueue.
    ''' </summary>
    Private Sub AGWRequestFramesOutstanding()
        For Each objConnectedCall As ConnectedCall In GetConnectedCallsSnapshot()
            Dim bytFrame(intAGWHeaderLength - 1) As Byte
            bytFrame(0) = objConnectedCall.Port - 1
            objASCIIEncoding.GetBytes("Y", 0, 1, bytFrame, 4)
            objASCIIEncoding.GetBytes(objConnectedCall.Callsign, 0, objConnectedCall.Callsign.Length, bytFrame, 18)
            objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytFrame, 8)

            Try
                objTCPPort.DataToSendB = bytFrame
            Catch
                WriteException("[AGW AGWRequestFramesOutstanding] " & Err.Description, False)
            End Try
        Next
    End Sub

    Private Sub StartAGWPacketEngine()
        Dim strExe As String
        Dim strFile As String
        Dim objProcess As Process
        Dim objProcessStartInfo As ProcessStartInfo
        Dim dttStartTime As Date

        ' No launch happens if either engine is already running. Otherwise AGWPath is searched for
        ' the Pro executable first, and the path is joined directly to the file name.
        If Process.GetProcessesByName("Packet Engine Pro").Length <> 0 Then Exit Sub
        If Process.GetProcessesByName("AGW Packet Engine").Length <> 0 Then Exit Sub

        If IO.File.Exists(stcTNCProperties.AGWPath & "Packet Engine Pro.exe") Then
            strFile = stcTNCProperties.AGWPath & "Packet Engine Pro.exe"
            strExe = "Packet Engine Pro"
        ElseIf IO.File.Exists(stcTNCProperties.AGWPath & "AGW Packet Engine.exe") Then
            strFile = stcTNCProperties.AGWPath & "AGW Packet Engine.exe"
            strExe = "AGW Packet Engine"
        Else
            Exit Sub
        End If

        objProcess = New Process
        objProcessStartInfo = New ProcessStartInfo
        objProcessStartInfo.WorkingDirectory = stcTNCProperties.AGWPath
        objProcessStartInfo.UseShellExecute = False
        objProcessStartInfo.WindowStyle = ProcessWindowStyle.Minimized
        objProcessStartInfo.FileName = strFile
        objProcess.StartInfo = objProcessStartInfo
        objProcess.Start()
        queTNCEvents.Enqueue("G*** Starting " & strExe & " ... begin 20 second startup delay.")

        dttStartTime = Now()
        ' Blocks for about twenty seconds so the engine can open its TCP port before Initialize
        ' connects.
        Do While (Now.Subtract(dttStartTime).Seconds < 20)
            Thread.Sleep(1000)
        Loop

        Process.GetProcessesByName(strExe)

    End Sub
    Private Sub SendAGWBeacon()
        Dim bytBeaconData() As Byte

        ' A beacon goes out only for an enabled port with beaconing on, and only after that port's
        ' BeaconInterval in minutes has passed since its last beacon.
        If blnLoggedIn = False Then Exit Sub

        Dim intCount As Integer
        For intCount = 0 To stcTNCProperties.NumberOfPorts - 1
            Try
                If stcPortProperties(intCount).PortEnabled = False Then Continue For
                If stcPortProperties(intCount).EnableBeacon = False Then Continue For
                If Now.Subtract(AGWLastBeacon(intCount)).TotalMinutes >= stcPortProperties(intCount).BeaconInterval Then
                    Dim bytHdr(intAGWHeaderLength - 1) As Byte

                    bytHdr(0) = intCount
                    ' With no path, an 'M' unproto frame carries the text alone. With a path, a
                    ' 'V' frame carries a count byte, a 10-byte field per comma-separated element,
                    ' then the text.
                    If stcPortProperties(intCount).BeaconPath = "" Then
                        bytBeaconData = GetBytes(stcPortProperties(intCount).BeaconText)
                        objASCIIEncoding.GetBytes("M", 0, 1, bytHdr, 4)
                    Else
                        objASCIIEncoding.GetBytes("V", 0, 1, bytHdr, 4)
                        Dim astrPath() As String = stcPortProperties(intCount).BeaconPath.Split(New Char() {","c})
                        ReDim bytBeaconData(0)
                        ' Example: a two-element path gives count byte 2, then 20 bytes of
                        ' callsign fields, then the beacon text.
                        bytBeaconData(0) = (astrPath.Length)
                        For Each strElement As String In astrPath
                            ' Each element adds ten zero bytes, and the trimmed callsign is copied
                            ' to the start of that slot.
                            ReDim Preserve bytBeaconData(bytBeaconData.Length + 9)
                            Dim bytTemp() As Byte = GetBytes(strElement.Trim)
                            Array.Copy(bytTemp, 0, bytBeaconData, bytBeaconData.Length - 10, bytTemp.Length)
                        Next
                        AppendBuffer(bytBeaconData, GetBytes(stcPortProperties(intCount).BeaconText))
                    End If

                    objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytHdr, 8)
                    objASCIIEncoding.GetBytes(stcPortProperties(intCount).BeaconDestination, 0, stcPortProperties(intCount).BeaconDestination.Length, bytHdr, 18)

                    Array.Copy(ComputeLengthB(bytBeaconData.Length), 0, bytHdr, 28, 4)
                    AppendBuffer(bytHdr, bytBeaconData)

                    Try
                        objTCPPort.DataToSendB = bytHdr
                        ' The timestamp updates only after the write succeeds, so a failed send is
                        ' tried again at the next check.
                        AGWLastBeacon(intCount) = Now()
                        queTNCEvents.Enqueue("G*** AGWPE Beacon port " & (1 + intCount).ToString & " @ " & Format(DateTime.UtcNow, "HH:mm"))
                    Catch
                        WriteException("[SendAGWBeacon] :" & Err.Number.ToString & "/" & Err.Description, True)
                    End Try
                End If
            Catch ex As Exception
                ' An error on one port is logged, and the remaining ports still get their turn.
                WriteException("[AGW SendAGWBeacon] Error with Port " & (1 + intCount).ToString & vbCr & ex.ToString, True)
            End Try
        Next
    End Sub

    Private Sub ShowInboundFromTNC(ByVal bytData() As Byte, ByVal intConnectionId As Integer)
        ' Received data is echoed to the event display only as short plain text: non-empty after
        ' CRs are removed, fewer than 60 characters, all printable ASCII. Anything else is skipped
        ' silently.
        Dim strText As String = GetString(bytData, 0, -1).Replace(vbCr, "")
        Dim chrC As Char
        If strText.Length = 0 Then Exit Sub
        If strText.Length >= 60 Then Exit Sub
        For Each chrC In strText
            If (chrC > Chr(126) Or chrC < " "c) And chrC <> ControlChars.Cr Then Exit Sub
        Next
        queTNCEvents.Enqueue("X[" & intConnectionId & "] " & strText)
    End Sub
    Private Sub ShowOutboundToTNC(ByVal bytFrame() As Byte)
        Dim intConnectionId As Integer
        Dim chrC As Char
        ' Outbound frames pass the same filter, but with up to 60 characters. The link is found by
        ' the callsign field at offset 18, and nothing is shown if no link matches.
        Dim strCallsign As String = GetString(bytFrame, 18, -1)
        Dim strText As String = GetString(bytFrame, intAGWHeaderLength, -1).Replace(vbCr, "")

        If strText.Length = 0 Then Exit Sub
        If strText.Length > 60 Then Exit Sub
        For Each chrC In strText
            If (chrC > Chr(126) Or chrC < " "c) And chrC <> ControlChars.Cr Then Exit Sub
        Next
        intConnectionId = -1
        For Each objConnectedCall In GetConnectedCallsSnapshot()
            If strCallsign = objConnectedCall.Callsign Then
                intConnectionId = objConnectedCall.ConnectionId
                Exit For
            End If
        Next
        If intConnectionId <> -1 Then
            queTNCEvents.Enqueue("B[" & intConnectionId & "] " & strText)
        End If
    End Sub

    Private Sub objTCPPort_OnDataIn(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objTCPPort.OnDataIn
        Dim bytFrame() As Byte
        Dim strCommand As String
        Dim strPort As Integer

        ReDim bytFrame(-1)
        Try
            'validate input
            If IsNothing(e.TextB) Then Exit Sub
            If e.TextB.Length = 0 Then Exit Sub
            ' Checked before appending, so bytDataBuffer never grows past intMaxAGWFrameLength.
            If e.TextB.Length > intMaxAGWFrameLength - bytDataBuffer.Length Then
                RejectMalformedAGWInput("record exceeded " & intMaxAGWFrameLength.ToString & " bytes")
                Exit Sub
            End If
            AppendBuffer(bytDataBuffer, e.TextB)

            'attempt to make sense of the input
            Do While bytDataBuffer.Length > intAGWHeaderLength - 1
                Dim strRemoteCallsign As String
                Dim strLocalCallsign As String
                Dim strData As String
                Dim intLength As Integer
                If Not TryComputeLengthL(bytDataBuffer, 28, intLength) OrElse intLength > intMaxAGWFrameLength - intAGWHeaderLength Then
                    RejectMalformedAGWInput("invalid or oversized frame length")
                    Exit Sub
                End If

                'Exit the loop until the array contains enough data
                'to satisfy the header information
                If bytDataBuffer.Length < intAGWHeaderLength + intLength Then
                    ' The partial frame stays in bytDataBuffer until later data completes it.
                    Exit Sub
                End If
                ExtractBuffer(bytDataBuffer, bytFrame, intLength)
                ' Byte 4 selects the frame kind.
                strCommand = Chr(bytFrame(4))

                ' The minimum payloads match what each handler reads: 'R' reads bytes 0–1 and 4–5,
                ' 'X' reads byte 0, and 'Y' reads a 4-byte count.
                If (strCommand = "R" AndAlso intLength < 6) OrElse _
                   (strCommand = "X" AndAlso intLength < 1) OrElse _
                   (strCommand = "Y" AndAlso intLength < 4) Then
                    RejectMalformedAGWInput("frame type " & strCommand & " had an invalid payload length")
                    Exit Sub
                End If

                If strCommand = "C" OrElse strCommand = "D" OrElse _
                   strCommand = "d" OrElse strCommand = "Y" Then
                    ' The port byte must index stcPortProperties before any handler uses it.
                    If bytFrame(0) >= stcPortProperties.Length Then
                        RejectMalformedAGWInput("frame type " & strCommand & " specified an invalid port")
                        Exit Sub
                    End If
                End If

                Select Case strCommand
                    Case "R"
                        dttTNCTimestamp = Now
                        ' The major version comes from payload bytes 0–1 and the minor from bytes
                        ' 4–5, both little-endian. Example: 07 00 00 00 0F 00 gives "7.15".
                        strVersion = bytFrame(intAGWHeaderLength) + 256 * bytFrame(intAGWHeaderLength + 1)
                        strVersion &= "." & bytFrame(intAGWHeaderLength + 4) + 256 * bytFrame(intAGWHeaderLength + 5)
                        blnPingReply = True
                    Case "X"
                        strLocalCallsign = GetString(bytFrame, 8, -1)
                        ' A payload byte of 1 means the registration was accepted. Otherwise the
                        ' callsign is unregistered and login stays off.
                        If bytFrame(intAGWHeaderLength) = 1 Then
                            blnLoggedIn = True
                        Else
                            AGWUnRegisterCallsign(stcTNCProperties.AGWCallsign)
                            blnLoggedIn = False
                        End If
                    Case "C"
                        Dim intPort As Integer
                        strPort = 1 + bytFrame(0)
                        strLocalCallsign = GetString(bytFrame, 8, -1)
                        strRemoteCallsign = GetString(bytFrame, 18, -1)
                        strData = ExtractText(bytFrame, intAGWHeaderLength, intLength)

                        ' Only the engine's connect notice is acted on.
                        If strData.IndexOf("*** CONNECTED To") = -1 Then Exit Sub
                        ' The first link after an idle spell clears the event display.
                        If cllConnectedCalls.Count = 0 Then
                            queTNCEvents.Enqueue("CLEAR")
                        End If
                        ' The sign-on text goes out before any acceptance check, so refused
                        ' callers also receive it.
                        SendImmediateMessage(strPort, strLocalCallsign, stcPortProperties(strPort - 1).SignOn)
                        ' Each existing link on this port puts its id in slot id Mod 10. The first
                        ' empty slot within MaxStreams becomes the new id. Example: links 10 and
                        ' 11 on port 1 leave slot 2, giving id 12 and stream "C".
                        Dim intFreeConn(9) As Integer
                        Dim intCount As Integer = 0
                        For Each objConnectedCall In GetConnectedCallsSnapshot()
                            If objConnectedCall.Port = strPort Then
                                intFreeConn(objConnectedCall.ConnectionId Mod 10) = objConnectedCall.ConnectionId
                                intCount += 1
                            End If
                        Next
                        Dim intN As Integer
                        For intN = 1 To stcPortProperties(strPort - 1).MaxStreams
                            If intFreeConn(intN - 1) = 0 Then
                                intPort = 10 * strPort + (intN - 1)
                                Exit For
                            End If
                        Next

                        ' With no CMS reported and relay off, the caller gets a message, then a
                        ' 'd' after a three-second pause that lets the text go out first.
                        Dim objWL2KAvailable As WinlinkInterop.Enumerations.CMSInfo = objWL2KInterop.CMSAvailable(True, 6, "")
                        If objWL2KAvailable Is Nothing AndAlso Not stcSiteProperties.UseSOLRITRARelay Then
                            Dim strMessage As String = "No CMS site is available - disconnecting."
                            queTCPEvents.Enqueue("CLEAR")
                            queTCPEvents.Enqueue("R*** No CMS site found")
                            queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                            SendImmediateMessage(strPort, strLocalCallsign, strMessage)
                            Thread.Sleep(3000)
                            RejectConnection(strLocalCallsign, strPort)
                            Exit Sub
                        End If
                        ' The call is refused when the station already has MaxStreams links on the
                        ' port or the port is disabled.
                        If (stcTNCProperties.AGWCallsign = strRemoteCallsign And intCount >= stcPortProperties(strPort - 1).MaxStreams) _
                                Or Not stcPortProperties(strPort - 1).PortEnabled Then
                            Dim strMessage As String = stcTNCProperties.AGWCallsign & " cannot accept connections at this time"
                            SendImmediateMessage(strPort, strLocalCallsign, strMessage)
                            Thread.Sleep(3000)
                            RejectConnection(strLocalCallsign, strPort)
                            Exit Sub
                        End If

                        ' Only connects whose offset-18 callsign is the station callsign get a
                        ' session. Others receive nothing beyond the sign-on.
                        If stcTNCProperties.AGWCallsign = strRemoteCallsign Then
                            If objWL2KAvailable Is Nothing AndAlso Not stcSiteProperties.UseSOLRITRARelay Then
                                SendImmediateMessage(strPort, strLocalCallsign, "No CMS site is available - disconnecting.")
                                queTCPEvents.Enqueue("CLEAR")
                                queTCPEvents.Enqueue("R*** No CMS site found")
                                queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                                Thread.Sleep(3000)
                                Try
                                    Dim bytFrameOut(intAGWHeaderLength - 1) As Byte
                                    bytFrameOut(0) = strPort - 1
                                    objASCIIEncoding.GetBytes("d", 0, 1, bytFrameOut, 4)
                                    objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytFrameOut, 8)
                                    objASCIIEncoding.GetBytes(strLocalCallsign, 0, strLocalCallsign.Length, bytFrameOut, 18)
                                    objTCPPort.DataToSendB = bytFrameOut
                                Catch ex As Exception
                                    WriteException("[ServerAGWPacket.objTCPPort.OnDataIn] " & Err.Description, True)
                                End Try
                            Else
                                Dim intTelnetConnection As Integer = TelnetConnection.Connections
                                ' A second refusal path applies only when relay is off, no links
                                ' or server sessions exist and no CMS is reported.
                                If Not stcSiteProperties.UseSOLRITRARelay AndAlso cllConnectedCalls.Count = 0 AndAlso intTelnetConnection = 0 AndAlso objWL2KAvailable Is Nothing Then
                                    queTCPEvents.Enqueue("CLEAR")
                                    queTCPEvents.Enqueue("R*** No CMS site found")
                                    queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                                    SendImmediateMessage(strPort, strLocalCallsign, "No CMS connection available - disconnecting.")
                                    Thread.Sleep(3000)
                                    RejectConnection(strLocalCallsign, strPort)
                                    Exit Sub
                                End If

                                ' Daily connect counter for the port.
                                stcPortProperties(strPort - 1).ConnectsDay += 1

                                Dim objNewClient As ConnectedCall
                                strData = strData.Replace(vbCr, "")

                                SyncLock objConnectedCallsLock
                                    objNewClient.Callsign = strLocalCallsign
                                    objNewClient.FramesOutstanding = 0
                                    objNewClient.Port = strPort
                                    ' The stream letter comes from the id. Example: id 12 gives
                                    ' "C".
                                    objNewClient.Stream = "ABCDEFGHIJ".Substring(intPort Mod 10, 1)
                                    objNewClient.ConnectionId = intPort
                                    If cllConnectedCalls.Count = 0 Then objWL2KInterop.CMSAvailable(True, 6, "")
                                    objNewClient.TelnetConnection = New TelnetConnection(objNewClient.Callsign, objNewClient.ConnectionId, False)
                                    ' The queue is synchronized because both the socket event
                                    ' thread and the poll timer thread use it.
                                    objNewClient.OutboundQueue = Queue.Synchronized(New Queue)
                                    ' The key is the id as a string, the same form every other
                                    ' lookup uses.
                                    cllConnectedCalls.Add(objNewClient, objNewClient.ConnectionId.ToString)
                                End SyncLock

                                Dim strPortTrace As String = ""

                                strPortTrace = "P[" & intPort & "] " & strData.Replace(vbCr, "").Replace("***", "")
                                queTNCEvents.Enqueue("P[" & intPort & "] " & strData.Replace(vbCr, "") & " " & TimestampEx())

                                Dim objDisplayData As DisplayData
                                objDisplayData.ConnectionID = objNewClient.ConnectionId
                                objDisplayData.Callsign = objNewClient.Callsign
                                objDisplayData.TelnetServer = "connecting..."
                                objDisplayData.StartTime = DateTime.UtcNow
                                queMainDisplay.Enqueue(objDisplayData)
                                ' Logon starts the server session. Its output returns through
                                ' queServer and is drained in TimerPollTick.
                                objNewClient.TelnetConnection.Logon("Packer:AGWlogon")
                            End If
                        End If
                    Case "D"
                        Dim intConnectionId As Integer
                        Dim strStream As String = ""
                        strPort = 1 + bytFrame(0)
                        strLocalCallsign = GetString(bytFrame, 8, -1)
                        strRemoteCallsign = GetString(bytFrame, 18, -1)
                        ' The arguments are swapped against the frame fields. The offset-18
                        ' callsign is checked against the station callsign, and the offset-8
                        ' callsign against the link's callsign.
                        If Not IsValidConnection(strRemoteCallsign, strLocalCallsign, strPort, intConnectionId, strStream) Then Exit Sub

                        Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                        ' Only the payload bytes are copied out and passed to the server session.
                        Dim bytData(intLength - 1) As Byte
                        Array.Copy(bytFrame, intAGWHeaderLength, bytData, 0, intLength)
                        ShowInboundFromTNC(bytData, intConnectionId)
                        If Not IsNothing(objConnectedCall.TelnetConnection) Then
                            SyncLock objConnectedCallsLock
                                objConnectedCall.TelnetConnection.SendData(bytData)
                                ReorderConnectedCalls(objConnectedCall, intConnectionId)
                            End SyncLock
                        Else
                            WriteException("ServerAGWPacket, Data Received on port " & strPort.ToString & " but objConnectedCalls.TelnetConnection is Nothing", True)
                            ' A link with no server session is torn down.
                            DisconnectPacketLink(intConnectionId)
                            Exit Sub
                        End If
                    Case "d"
                        Dim intConnectionId As Integer
                        Dim strStream As String = ""

                        strPort = 1 + bytFrame(0)
                        strLocalCallsign = GetString(bytFrame, 8, -1)
                        strRemoteCallsign = GetString(bytFrame, 18, -1)
                        strData = ExtractText(bytFrame, intAGWHeaderLength, intLength)

                        If Not IsValidConnection(strRemoteCallsign, strLocalCallsign, strPort, intConnectionId, strStream) Then Exit Sub

                        Dim strPortTrace As String = strPort & "/" & strStream & " " & strData.Replace(vbCr, "").Replace("***", "")
                        queTNCEvents.Enqueue("P[" & intConnectionId & "] " & strData.Replace(vbCr, "") & " " & TimestampEx())

                        SyncLock objConnectedCallsLock
                            Dim objConnectedCall As New ConnectedCall
                            objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                            ' Frames still waiting for the link are discarded because the radio
                            ' link has closed.
                            objConnectedCall.OutboundQueue.Clear()

                            Dim objDisplayData As DisplayData
                            ' A negative id tells the display to remove the link's row.
                            objDisplayData.ConnectionID = -objConnectedCall.ConnectionId
                            queMainDisplay.Enqueue(objDisplayData)
                            ' The link leaves the collection before its server session closes, so
                            ' the next snapshot no longer includes it.
                            cllConnectedCalls.Remove(intConnectionId.ToString)
                            Try : objConnectedCall.TelnetConnection.Close() : Catch : End Try
                            Try : objConnectedCall.TelnetConnection = Nothing : Catch : End Try
                            objDisplayData.ConnectionID = -objConnectedCall.ConnectionId
                            queMainDisplay.Enqueue(objDisplayData) 'Double-sure
                            queMainDisplay.Enqueue(objDisplayData) 'Triple-sure
                        End SyncLock
                    Case "Y"
                        'outstanding frame count
                        Dim intConnectionID As Integer
                        Dim intOutstandingFrames As Integer

                        strPort = 1 + bytFrame(0)
                        strRemoteCallsign = GetString(bytFrame, 18, -1)
                        strLocalCallsign = GetString(bytFrame, 8, -1)
                        SyncLock objConnectedCallsLock
                            For Each objConnectedCall In GetConnectedCallsSnapshot()
                                ' The reply is matched to a link by port and the offset-18
                                ' callsign.
                                If objConnectedCall.Port = strPort And objConnectedCall.Callsign = strRemoteCallsign Then
                                    ' The count is the 4-byte little-endian value at the start of
                                    ' the payload.
                                    If Not TryComputeLengthL(bytFrame, intAGWHeaderLength, intOutstandingFrames) Then
                                        RejectMalformedAGWInput("invalid outstanding-frame count")
                                        Exit Sub
                                    End If
                                    objConnectedCall.FramesOutstanding = intOutstandingFrames
                                    intConnectionID = objConnectedCall.ConnectionId
                                    ReorderConnectedCalls(objConnectedCall, intConnectionID)
                                    Exit For
                                End If
                            Next
                        End SyncLock
                End Select
                ' With fewer than 36 bytes left the pass ends; otherwise the next header's length
                ' is validated before looping.
                If bytDataBuffer.Length < intAGWHeaderLength Then Exit Do
                If Not TryComputeLengthL(bytDataBuffer, 28, intLength) OrElse intLength > intMaxAGWFrameLength - intAGWHeaderLength Then
                    RejectMalformedAGWInput("invalid or oversized frame length")
                    Exit Sub
                End If
            Loop
        Catch
            WriteException("[AGW OnDataIn] " & Err.Description, True)
        End Try
    End Sub

    Private Sub objTCPPort_OnDisconnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objTCPPort.OnDisconnected
        ' Any socket drop ends the login, and every send path that checks blnLoggedIn stops.
        blnLoggedIn = False
    End Sub

    Private Sub objTCPPort_OnReadyToSend(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpportReadyToSendEventArgs) Handles objTCPPort.OnReadyToSend
        Try
            ' Runs when the socket can take data. It sends the 'P' login frame when an AGW ID is
            ' configured, then the 'X' registration.
            If stcTNCProperties.AGWID <> "" Then
                ' 546 bytes is 36 of header plus 510 of payload. The ID starts at 36 and the
                ' password at 291, which is 36 + 255.
                Dim bytFrame(546 - 1) As Byte
                objASCIIEncoding.GetBytes("P", 0, 1, bytFrame, 4)
                Array.Copy(ComputeLengthB(510), 0, bytFrame, 28, 4)
                objASCIIEncoding.GetBytes(stcTNCProperties.AGWID, 0, stcTNCProperties.AGWID.Length, bytFrame, intAGWHeaderLength)
                objASCIIEncoding.GetBytes(stcTNCProperties.AGWPassword, 0, stcTNCProperties.AGWPassword.Length, bytFrame, 291)
                objTCPPort.DataToSendB = bytFrame
            End If
            AGWRegisterCallsign(stcTNCProperties.AGWCallsign)
        Catch
            WriteException("[AGW Initialize]1: " & Err.Number.ToString & "/" & Err.Description, False)
        End Try

    End Sub
    ''' <summary>
    ''' The 'd' goes straight to the socket, bypassing any link queue and the frame window. It is
    ''' used for callers that have no link entry.
    ''' </summary>
    Private Sub RejectConnection(ByVal strCallsign As String, ByVal intPort As Integer)
        Dim bytHdr(intAGWHeaderLength - 1) As Byte
        If blnLoggedIn = False Then Exit Sub
        Try
            bytHdr(0) = intPort - 1
            objASCIIEncoding.GetBytes("d", 0, 1, bytHdr, 4)
            objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytHdr, 8)
            objASCIIEncoding.GetBytes(strCallsign, 0, strCallsign.Length, bytHdr, 18)
            objTCPPort.DataToSendB = bytHdr
        Catch ex As Exception
            WriteException("[AGW RejectConnection]  " & ex.ToString, True)
        End Try
    End Sub

    ''' <summary>
    ''' ConnectedCall is a structure, so a changed copy is put back under its key, where it then
    ''' stands last. A call removed meanwhile is not added again.
    ''' </summary>
    Private Sub ReorderConnectedCalls(ByVal objConnectedCall As ConnectedCall, ByVal intConnectionId As Integer)
        SyncLock objConnectedCallsLock
            If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then Exit Sub
            cllConnectedCalls.Remove(intConnectionId.ToString)
            cllConnectedCalls.Add(objConnectedCall, intConnectionId.ToString)
        End SyncLock
    End Sub

    Private Function IsDisconnectFrame(ByVal bytFrame() As Byte) As Boolean
        Try
            ' The frame kind is read from byte 4. An array too short to have that byte is reported
            ' as not a disconnect.
            If bytFrame(4) = Asc("d") Then Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes a 'D' frame straight to the socket with a CR appended, outside the link queues. An
    ''' empty message sends nothing.
    ''' </summary>
    Private Sub SendImmediateMessage(ByVal intPort As Integer, ByVal strCallsign As String, ByVal strMessage As String)
        Dim bytHdr(intAGWHeaderLength - 1) As Byte
        If strMessage = "" Then Exit Sub
        Try
            bytHdr(0) = intPort - 1
            objASCIIEncoding.GetBytes("D", 0, 1, bytHdr, 4)
            objASCIIEncoding.GetBytes(stcTNCProperties.AGWCallsign, 0, stcTNCProperties.AGWCallsign.Length, bytHdr, 8)
            objASCIIEncoding.GetBytes(strCallsign, 0, strCallsign.Length, bytHdr, 18)

            Dim bytData() As Byte = GetBytes(strMessage & vbCr)
            Array.Copy(ComputeLengthB(bytData.Length), 0, bytHdr, 28, 4)
            AppendBuffer(bytHdr, bytData)
            objTCPPort.DataToSendB = bytHdr
        Catch
            WriteException("ServerAGWPacket.SendImmediateMessage: " & Err.Description, True)
        End Try
    End Sub

    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage
        Select Case m.Msg
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Copies the links under the lock so callers can iterate while other threads add or remove
    ''' entries. SyncLock is reentrant on one thread, so callers already holding
    ''' objConnectedCallsLock can call this.
    ''' </summary>
    Private Function GetConnectedCallsSnapshot() As List(Of ConnectedCall)
        Dim lstSnapshot As New List(Of ConnectedCall)

        SyncLock objConnectedCallsLock
            For Each objConnectedCall As ConnectedCall In cllConnectedCalls
                lstSnapshot.Add(objConnectedCall)
            Next
        End SyncLock

        Return lstSnapshot
    End Function
End Class
