Imports System.Timers
Imports System.Text
Imports System.Threading

''' <summary>
''' Drives incoming packet sessions. ProcessWindowsMessage passes stream events to LANRAVIO32Connected,
''' LANRAVIO32Disconnected and LANRAVIO32DataAvailable, which create, remove and feed ConnectedCall entries
''' keyed by connection id. A one-shot 500 ms poll timer moves gateway replies into each call's
''' outbound queue, flushes those queues under flow control, refreshes the stream application masks
''' and sends beacons.
''' </summary>
Public Class ServerLANRAVIOPacket
    Implements ITNCDriver

    Private objASCIIEncoding As ASCIIEncoding

    ''' <summary>
    ''' Guards cllConnectedCalls. SyncLock is re-entrant on one thread, so helpers such as
    ''' GetConnectedCallsSnapshot and DisconnectPacketLink can take it again while their caller
    ''' already holds it.
    ''' </summary>
    Public objConnectedCallsLock As New Object
    Private blnPingReply As Boolean
    Private blnLoggedIn As Boolean
    Private blnBeaconsOK As Boolean
    Private intConnectScriptPtr As Integer = -1
    Private bytDataBuffer As Byte() = New Byte() {}
    Private intTicks As Integer
    ''' <summary>
    ''' Entries start at Date.MinValue, so the first beacon check on each enabled port finds its
    ''' interval already elapsed.
    ''' </summary>
    Private LANRAVIOLastBeacon(stcTNCProperties.NumberOfPorts - 1) As Date
    Private strVersion As String = ""
    ''' <summary>
    ''' Serialises replacing, stopping and re-arming tmrPoll, so a tick already running can tell
    ''' whether its timer is still the current one.
    ''' </summary>
    Private ReadOnly objPollTimerLock As New Object

    Private tmrPoll As New System.Timers.Timer

    ' Maintains all the connected calls
    Private cllConnectedCalls As New Collection


    ''' <summary>
    ''' Takes the field ByRef and sets it to Nothing inside the lock before stopping it. A tick
    ''' already in progress then fails its ReferenceEquals check and does not re-arm the old timer.
    ''' </summary>
    Private Sub CloseTimer(ByRef objTimer As Timers.Timer)
        SyncLock objPollTimerLock
            If objTimer IsNot Nothing Then
                Dim t = objTimer
                objTimer = Nothing

                t.Stop()
                ' Exceptions from Dispose are swallowed so shutdown always continues.
                Try
                    t.Dispose()
                Catch
                End Try
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Stops polling first, so no tick re-registers a stream while it is being torn down. Each
    ''' allocated stream is then disconnected, given a zero application mask, deallocated and
    ''' detached from the window handle. One exception ends the loop silently for the remaining
    ''' streams.
    ''' </summary>
    Public Sub Release() Implements ITNCDriver.Release

        CloseTimer(tmrPoll)

        Try
            Dim intStream As Integer
            Dim intPort As Integer
            For intPort = 1 To stcTNCProperties.LANRAVIOSessions
                intStream = LANRAVIOStream(intPort)

                ' A zero entry means Initialize never obtained a stream for that session slot.
                If intStream > 0 Then
                    Disconnect(intStream)
                    SetAppl(intStream, 0, 0)
                    DeallocateStream(intStream)
                    LANRAVIOSetHandle(intStream, 0)
                End If
            Next
        Catch
        End Try
        queTNCEvents.Enqueue("G*** LANRAVIO32 released")

    End Sub
    ''' <summary>
    ''' Port 2 with stream "C" gives id 22. A letter outside A–J gives -1, which matches no key, so
    ''' nothing happens.
    ''' </summary>
    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String) Implements ITNCDriver.SysopDisconnect
        Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)

        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Order matters: any old timer is closed and the call collection replaced before a new timer
    ''' starts, and only then are node streams allocated and registered. The remote port table is
    ''' reloaded from the INI file at the end.
    ''' </summary>
    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize
        Dim strStreams As String
        Dim intStream As Integer
        Dim intIndex As Integer

        Try
            ' Set before anything else. The send, disconnect, reject and beacon paths all return
            ' early while it is False.
            blnLoggedIn = True

            ' Clean up any residual state

            CloseTimer(tmrPoll)

            ' Entries left from an earlier Initialize are discarded along with the old collection.
            cllConnectedCalls = Nothing

            cllConnectedCalls = New Collection

            objASCIIEncoding = New ASCIIEncoding

            SyncLock objPollTimerLock

                tmrPoll = New System.Timers.Timer
                AddHandler tmrPoll.Elapsed, AddressOf TimerPollTick
                tmrPoll.Interval = 500
                ' AutoReset False makes each tick one-shot. TimerPollTick re-enables the timer at
                ' its end, so ticks never overlap however long one takes.
                tmrPoll.AutoReset = False
                tmrPoll.Enabled = True

            End SyncLock

            queTNCEvents.Enqueue("CLEAR")


            strStreams = ""
            For intIndex = 1 To stcTNCProperties.LANRAVIOSessions
                LANRAVIOStream(intIndex) = 0
                ' The code treats 255 as no stream left. Later slots stay 0 and are skipped by
                ' Release and the poll loop. For example, with LANRAVIOSessions 4 and a failure on the
                ' third call, the message says connections are limited to 2.
                intStream = FindFreeStream()
                If intStream = 255 Then
                    queTNCEvents.Enqueue("G*** LANRAVIO32 Insufficient Streams - connections will be limited to " & (intIndex - 1).ToString)
                    Exit For
                Else
                    LANRAVIOStream(intIndex) = intStream
                    ' With no central server and no relay, the stream is registered with an empty
                    ' mask. Otherwise bit LANRAVIOApplMask-1 is set; for example, LANRAVIOApplMask 3 gives 1
                    ' << 2 = 4.
                    If objWL2KInterop.CMSAvailable(False, 6, "") Is Nothing AndAlso
                        Not stcSiteProperties.UseSOLRITRARelay Then
                        SetAppl(intStream, 2, 0)
                    Else
                        SetAppl(intStream, 2, 1 << (stcTNCProperties.LANRAVIOApplMask - 1))
                    End If

                    ' ProcessWindowsMessage expects the stream number in WParam and the event code
                    ' in LParam.
                    LANRAVIOSetHandle(intStream, LANRAVIOWindowHandle)
                    strStreams = strStreams & " " & LANRAVIOStream(intIndex).ToString
                End If

            Next

            If blnLoggedIn Then
                queTNCEvents.Enqueue("G*** LANRAVIO32 interface using streams" & strStreams)
            Else
                queTNCEvents.Enqueue("G*** LANRAVIO login of " & stcTNCProperties.AGWCallsign & " failed")
            End If

            intNumberofRemoteports = 0

            ' Reads consecutive "Remote Port n Properties" sections until one lacks a nonzero
            ' Defined. After each read the array is grown to one beyond the count, so the next
            ' read always has a slot. For example, two defined ports leave a count of 2 and an
            ' upper bound of 2.
            While IsRemotePortDefined(intNumberofRemoteports + 1)
                GetRemotePortProperties(stcRemotePortProperties(intNumberofRemoteports), intNumberofRemoteports + 1)

                intNumberofRemoteports = intNumberofRemoteports + 1

                ReDim Preserve stcRemotePortProperties(intNumberofRemoteports)
            End While


            Return blnLoggedIn
        Catch
            ' Err.Number and Err.Description describe the exception caught here.
            Logs.WriteException("[ServerLANRAVIOPacket.Initialize]: " & Err.Number.ToString & "/" & Err.Description, False)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' The id is 10 times the port plus the letter's position in "ABCDEFGHIJ". Port 3 with stream
    ''' "B" gives 31, so each port has ten slots.
    ''' </summary>
    Private Function GetConnectionId(ByVal intPort As Integer, ByVal strStream As String) As Integer

        ' returns the connection id based on the port number and stream character

        Dim intStream As Integer = "ABCDEFGHIJ".IndexOf(strStream)

        If intStream = -1 Then
            Return -1
        Else
            Return (10 * intPort) + intStream
        End If

    End Function


    ''' <summary>
    ''' Callers hold objConnectedCallsLock. Empty data is refused because an empty string in
    ''' OutboundQueue is the disconnect marker read by IsDisconnectFrame.
    ''' </summary>
    Private Sub PacketDataToSend(ByVal strData As String, ByVal intConnectionId As Integer)

        If blnLoggedIn = False Then Exit Sub

        If strData.Length = 0 Then Exit Sub

        Try
            If cllConnectedCalls.Contains(intConnectionId.ToString) = False Then
                Logs.WriteException("[ServerLANRAVIOPacket.PacketDataToSend] Packet link lost.", False)
                Exit Sub
            End If

            Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
            ' Port is 1-based, so its settings sit at index Port-1.
            Dim intPacketLength As Integer = stcPortProperties(objConnectedCall.Port - 1).PacketLength

            ' Break up into packetlength chunks

            While strData.Length > 0
                ' Mid is 1-based. With 600 characters and PacketLength 256, the chunks queued are
                ' 256, 256 and 88 characters.
                If strData.Length <= intPacketLength Then
                    objConnectedCall.OutboundQueue.Enqueue(strData)
                    strData = ""
                Else
                    objConnectedCall.OutboundQueue.Enqueue(Mid(strData, 1, intPacketLength))
                    strData = Mid(strData, intPacketLength + 1)
                End If
            End While

            ReorderConnectedCalls(objConnectedCall, intConnectionId)
        Catch
            Logs.WriteException("[ServerLANRAVIOPacket.PacketDataToSend]  " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' The empty-string marker goes behind any data already queued, so ProcessOutboundQueue sends
    ''' that data first and disconnects only on reaching the marker.
    ''' </summary>
    Private Sub DisconnectPacketLink(ByVal intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink

        Dim objConnectedCall As ConnectedCall

        If blnLoggedIn Then
            SyncLock objConnectedCallsLock
                If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                    Try
                        objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                    Catch
                        Exit Sub
                    End Try

                    ' Signal LANRAVIO dispatcher to disconnect 

                    objConnectedCall.OutboundQueue.Enqueue("")

                    SyncLock objConnectedCallsLock
                        Try
                            ReorderConnectedCalls(objConnectedCall, intConnectionId)
                        Catch
                        End Try
                    End SyncLock

                End If
            End SyncLock
        End If

    End Sub

    ''' <summary>
    ''' Searches a snapshot linearly for the call using this node stream. On a match it fills both
    ''' ByRef outputs; on no match it leaves them unchanged and returns False.
    ''' </summary>
    Private Function IsValidConnection(ByVal intStream As Integer, ByRef intConnectionId As Integer, ByRef strStream As String) As Boolean

        ' Returns true if the supplied stream matches the stream for connectedcall
        ' belonging to this port

        Try
            For Each objConnectedCall In GetConnectedCallsSnapshot()
                If objConnectedCall.LANRAVIOStream = intStream Then
                    intConnectionId = objConnectedCall.ConnectionId
                    strStream = objConnectedCall.Stream
                    Return True
                End If
            Next
        Catch ex As Exception
            Logs.WriteException("[ServerLANRAVIOPacket.IsValidConnection]  " & Err.Description, True)
            Return False
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Each tick runs in this order: once a minute it runs CheckTimer, then refreshes stream masks,
    ''' drains gateway replies into outbound queues, flushes those queues, sends beacons every 120
    ''' ticks and sends keep-alives. Finally it re-arms the timer if it is still current.
    ''' </summary>
    Private Sub TimerPollTick(sender As Object, e As ElapsedEventArgs)

        Dim clock As System.Timers.Timer = TryCast(sender, System.Timers.Timer)

        SyncLock objPollTimerLock

            ' Ignore events from a stale timer instance after stop/replace
            If clock Is Nothing OrElse Not ReferenceEquals(clock, tmrPoll) Then Exit Sub

            ' Disabled while working; the AutoReset False setting already prevents a second tick.
            clock.Enabled = False

        End SyncLock

        intTicks += 1

        ' The Static is initialised once, with the minute at the first tick. CheckTimer then runs
        ' whenever the clock minute changes, roughly once a minute.
        Static intMinutes As Integer = Now.Minute

        If intMinutes <> Now.Minute Then
            intMinutes = Now.Minute
            Try
                CheckTimer()

                dttTNCTimestamp = Now
            Catch
            End Try
        End If

        Try
            Dim intPort As Integer
            Dim intStream As Integer

            ' In case link state has changed

            For intPort = 1 To stcTNCProperties.LANRAVIOSessions
                intStream = LANRAVIOStream(intPort)

                If intStream > 0 Then
                    ' Every tick re-registers each stream: with the application bit when the relay
                    ' is used or the internet test passes, and with a zero mask otherwise. The
                    ' application offer therefore follows connectivity changes within about half a
                    ' second.
                    If stcSiteProperties.UseSOLRITRARelay OrElse
                        objWL2KInterop.TestInternet("TimerPollTick", False) Then
                        SetAppl(intStream, 2, 1 << (stcTNCProperties.LANRAVIOApplMask - 1))
                    Else
                        SetAppl(intStream, 0, 0)
                    End If
                End If
            Next
        Catch
        End Try

        ' An error here is logged, so the timer is still re-armed at the end of the tick.
        Try
            For Each objConnectedCall In GetConnectedCallsSnapshot()

                ' Items carrying data are chunked into the outbound queue. Empty items are pure state
                ' changes: Connected updates the display and Disconnect queues the marker.
                While objConnectedCall.TelnetConnection.queServer.Count > 0

                    Dim objTelnetData As TelnetData = CType(objConnectedCall.TelnetConnection.queServer.Dequeue, TelnetData)

                    If objTelnetData.Data.Length > 0 Then

                        SyncLock objConnectedCallsLock
                            ' GetStringTransparent yields one character per byte, so
                            ' PacketDataToSend's chunk lengths count bytes.
                            PacketDataToSend(GetStringTransparent(objTelnetData.Data), objTelnetData.ConnectionID)
                        End SyncLock

                        ' Data arriving with a Disconnect state is queued first, so the disconnect
                        ' marker lands behind it.
                        If objTelnetData.State = ELinkStates.Disconnect Then
                            DisconnectPacketLink(objTelnetData.ConnectionID)
                        End If
                    Else
                        Dim objDisplayData As DisplayData

                        objDisplayData.ConnectionID = objTelnetData.ConnectionID

                        Select Case objTelnetData.State

                            Case ELinkStates.Connected

                                Dim objNewCall As New ConnectedCall

                                Try
                                    objNewCall = cllConnectedCalls.Item(objTelnetData.ConnectionID.ToString)
                                    objDisplayData.Callsign = objNewCall.Callsign
                                Catch
                                    ' A call already removed by a disconnect is skipped rather than
                                    ' shown as connected.
                                    Continue While
                                End Try

                                objDisplayData.TelnetServer = objTelnetData.TelnetServer
                                objDisplayData.StartTime = Date.UtcNow
                                queMainDisplay.Enqueue(objDisplayData)
                                Logs.IoTrace("", "New LANRAVIO connection From " & objNewCall.Callsign)
                            Case ELinkStates.Disconnect
                                DisconnectPacketLink(objTelnetData.ConnectionID)
                        End Select
                    End If
                End While

            Next
        Catch
            Logs.WriteException("[ServerLANRAVIOPacket.TimerPollTick] " & Err.Description, True)
        End Try

        ProcessOutboundQueue()

        ' 120 ticks of 500 ms is about 60 seconds plus processing time. SendLANRAVIOBeacon compares
        ' whole-minute intervals, so beacon timing has about one minute of resolution.
        If intTicks = 120 Then      ' Every 60 seconds
            intTicks = 0
            SendLANRAVIOBeacon()
        End If

        Try

            For Each objCall In GetConnectedCallsSnapshot()

                ' The gateway connection's KeepAlive is called when data is still waiting for the
                ' radio link but that connection has had no channel event for over 3 minutes.
                If objCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                    If objCall.OutboundQueue.Count > 0 Then
                        objCall.TelnetConnection.KeepAlive()
                    End If
                End If

            Next

        Catch
        End Try

        SyncLock objPollTimerLock

            ' Re-arm only if the current timer is still the active one
            If Not ReferenceEquals(clock, tmrPoll) Then Exit Sub

            clock.Enabled = True

        End SyncLock

    End Sub
    ''' <summary>
    ''' Flow control: for each call, frames are sent only while TXCount reports fewer than 8
    ''' outstanding frames, rechecked before every frame. With 6 outstanding, at most two frames go
    ''' out per call if the count rises with each send. The rest wait for later ticks.
    ''' </summary>
    Private Sub ProcessOutboundQueue()

        SyncLock objConnectedCallsLock
            Try
                For Each objCall In GetConnectedCallsSnapshot()
                    Dim intMaxOutstandingFrames As Integer = 8

                    While objCall.OutboundQueue.Count > 0

                        Dim intOutstandingFrames As Integer = TXCount(objCall.LANRAVIOStream)

                        If intOutstandingFrames >= intMaxOutstandingFrames Then
                            Exit While
                        End If

                        Dim strFrame As String = CStr(objCall.OutboundQueue.Dequeue)

                        objCall.TelnetConnection.SendData(Nothing)

                        ' An empty frame is the disconnect marker. Anything queued after it is
                        ' dropped. The disconnect happens only once TXCount is 0; otherwise the
                        ' marker is re-queued and retried on a later tick, so frames already
                        ' handed to the node are not cut off.
                        If IsDisconnectFrame(strFrame) Then
                            ' if dislink queued then may as well discard any later data


                            objCall.OutboundQueue.Clear()

                            ' Only send disconnect to TNC if application read all data

                            If intOutstandingFrames = 0 Then
                                Disconnect(objCall.LANRAVIOStream)
                            Else
                                objCall.OutboundQueue.Enqueue("") ' Terminate dispatcher
                                Exit While
                            End If

                        Else
                            ' Still connected

                            ShowOutboundToTNC(strFrame, objCall.ConnectionId)

                            ' Length is the string length, which equals the byte count given the
                            ' one-character-per-byte conversion used when queueing.
                            SendMsg(objCall.LANRAVIOStream, strFrame, strFrame.Length)
                        End If
                    End While
                Next

            Catch ex As Exception
                Logs.WriteException("ServerLANRAVIOPacket.ProcessOutboundQueue: " & Err.Description, True)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds a raw AX.25 UI frame for each enabled beacon port that is due. The frame holds a
    ''' 7-byte destination, a 7-byte source, any digipeaters, then control, PID and the beacon text.
    ''' The loop stops at NumberOfPorts-2, so the last port index is never beaconed.
    ''' </summary>
    Private Sub SendLANRAVIOBeacon()

        Dim bytBeacon() As Byte
        Dim bytTemp(6) As Byte
        Dim intPort As Integer

        If blnLoggedIn = False Then Exit Sub

        For intPort = 0 To stcTNCProperties.NumberOfPorts - 2
            Try
                If stcPortProperties(intPort).PortEnabled = True And
                        stcPortProperties(intPort).EnableBeacon = True Then

                    ' BeaconInterval is in minutes. With an interval of 30 and the last beacon at
                    ' 10:00, the beacon goes out on the first minute check at or after 10:30.
                    If Now.Subtract(LANRAVIOLastBeacon(intPort)).TotalMinutes >= stcPortProperties(intPort).BeaconInterval Then
                        ' Time to send a beacon

                        Dim bytFrame(13) As Byte

                        ConvToAX25(stcPortProperties(intPort).BeaconDestination, bytTemp)

                        Array.Copy(bytTemp, 0, bytFrame, 0, 7)

                        ConvToAX25(stcPortProperties(intPort).Callsign, bytTemp)

                        Array.Copy(bytTemp, 0, bytFrame, 7, 7)

                        If stcPortProperties(intPort).BeaconPath <> "" Then
                            Dim strDigipeaters As String() = stcPortProperties(intPort).BeaconPath.Split(","c)

                            ReDim bytBeacon(0)

                            For Each strDigipeater In strDigipeaters
                                ReDim Preserve bytBeacon(bytBeacon.Length + 6)

                                ConvToAX25(strDigipeater, bytTemp)

                                AppendBuffer(bytFrame, bytTemp)
                            Next
                        End If

                        Dim iOffset As Integer = bytFrame.Length

                        ' Adding 1 sets the AX.25 address-extension bit on the final address byte,
                        ' marking the end of the address field.
                        bytFrame(iOffset - 1) = bytFrame(iOffset - 1) + 1

                        ReDim Preserve bytFrame(iOffset + 1)

                        ' &H3 is the AX.25 UI control byte and &HF0 is the PID for no layer-3
                        ' protocol.
                        bytFrame(iOffset) = &H3
                        bytFrame(iOffset + 1) = &HF0

                        bytBeacon = GetBytes(stcPortProperties(intPort).BeaconText)

                        AppendBuffer(bytFrame, bytBeacon)

                        ' iOffset becomes address length + 2 + text length. For example, 14
                        ' address bytes and 20 text bytes give 36, and the ReDim to upper bound 35
                        ' fixes the frame at 36 bytes.
                        iOffset += bytBeacon.Length + 2

                        ReDim Preserve bytFrame(iOffset - 1)

                        Try
                            ' Ports in the node are 1-based. The last-beacon time is updated only
                            ' after a successful send, so a failed send is retried at the next
                            ' minute check.
                            SendRaw(intPort + 1, GetString(bytFrame, 0, -1), iOffset)

                            LANRAVIOLastBeacon(intPort) = Now

                            queTNCEvents.Enqueue("G*** LANRAVIO32 Beacon port " & (1 + intPort).ToString & " @ " & Format(Date.UtcNow, "HH:mm"))
                        Catch
                            Logs.WriteException("[SendLANRAVIOBeacon] :" & Err.Number.ToString & "/" & Err.Description, True)
                        End Try
                    End If
                End If

            Catch ex As Exception
                Logs.WriteException("[LANRAVIO SendLANRAVIOBeacon] Error with Port " & (1 + intPort).ToString & vbCr & ex.ToString, True)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' After carriage returns are stripped, text is shown only when it is 1 to 59 characters long
    ''' and every character lies between space and "~". Anything else is dropped silently. The "X"
    ''' prefix marks received traffic.
    ''' </summary>
    Private Sub ShowInboundFromTNC(ByVal bytData As Byte(), ByVal intConnectionId As Integer)

        Dim strMsg As String = GetString(bytData, 0, -1).Replace(vbCr, "")

        If strMsg.Length <> 0 And strMsg.Length < 60 Then
            For Each ch As Char In strMsg
                If ((ch > "~"c) Or (ch < " "c)) And Not ch = vbCr Then
                    Exit Sub
                End If
            Next

            queTNCEvents.Enqueue("X[" & intConnectionId & "] " & strMsg)
        End If

    End Sub

    ''' <summary>
    ''' Same printable test as inbound, except that up to 60 characters pass. Only text that passes
    ''' is shown with the "B" prefix and checked by ProcessLoginErrors.
    ''' </summary>
    Private Sub ShowOutboundToTNC(ByVal strFrame As String, ByVal intConnectionId As Integer)
        Dim strMsg As String = strFrame.Replace(vbCr, "")

        If strMsg.Length = 0 Or strMsg.Length > 60 Then
            Exit Sub
        End If

        For Each ch As Char In strMsg
            If ((ch > "~"c) Or (ch < " "c)) And Not ch = vbCr Then
                Exit Sub
            End If
        Next

        queTNCEvents.Enqueue("B[" & intConnectionId & "] " & strMsg)

        ProcessLoginErrors(strMsg, intConnectionId)

    End Sub

    ''' <summary>
    ''' Does nothing when blnLoggedIn is False. Callers sleep before calling it so their refusal
    ''' text can be sent first.
    ''' </summary>
    Private Sub RejectConnection(ByVal intStream As Integer)
        If blnLoggedIn = False Then Exit Sub

        Try
            Disconnect(intStream)
        Catch ex As Exception
            Logs.WriteException("LANRAVIO RejectConnection]  " & ex.ToString, True)
        End Try

    End Sub
    Private Sub ReorderConnectedCalls(ByVal objConnectedCall As ConnectedCall, ByVal intConnectionId As Integer)


    End Sub
    ''' <summary>
    ''' A zero-length string is the disconnect marker. Nothing makes the Length call throw; the
    ''' exception is caught, and the result is False.
    ''' </summary>
    Private Function IsDisconnectFrame(ByVal strFrame As String) As Boolean

        ' Return TRUE if supplied frame is a disconnect frame

        Try
            If strFrame.Length = 0 Then
                Return True
            End If
        Catch
        End Try

        Return False

    End Function
    ''' <summary>
    ''' The first argument goes straight to SendMsg as the stream number. An empty message is not
    ''' sent.
    ''' </summary>
    Private Sub SendImmediateMessage(ByVal intPort As Integer, ByVal strMessage As String)
        Try
            If strMessage = "" Then Exit Sub

            SendMsg(intPort, strMessage, strMessage.Length)

        Catch
            Logs.WriteException("ServerLANRAVIOPacket.SendImmediateMessage: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the caller and port, sends any sign-on text and picks the lowest free slot on that
    ''' port. The call is refused if no server is reachable, the port is full or the port is
    ''' disabled. Otherwise it registers a ConnectedCall, announces it and starts the gateway logon.
    ''' </summary>
    Public Sub LANRAVIO32Connected(ByVal intStream As Integer)

        Dim strCallsign As String
        Dim intPort As Integer, intLen As Integer, objConnectedCall As ConnectedCall
        Dim intStream2 As Integer, strMsg As String, intConnections As Integer, strResponse As String
        Dim intConnectionId As Integer
        Dim intStreams As Integer() = New Integer(9) {}
        Dim intActive As Integer = 0

        ' A 12-character buffer for GetConnectionInfo to fill; TrimEnd removes the unused padding.
        strCallsign = Space(12)

        GetConnectionInfo(intStream, strCallsign, intPort, intLen, intLen, intLen, intLen)

        ' A reported port of 0 is treated as the last configured port.
        If intPort = 0 Then intPort = stcTNCProperties.NumberOfPorts

        strCallsign = strCallsign.TrimEnd

        If stcPortProperties(intPort - 1).SignOn.Length > 0 Then
            SendImmediateMessage(intStream, stcPortProperties(intPort - 1).SignOn & vbCr)
        End If

        SyncLock objConnectedCallsLock
            For Each objConnectedCall In GetConnectedCallsSnapshot()
                If objConnectedCall.Port = intPort Then
                    ' The slot is the id's last digit. With calls 20 and 22 on port 2, slots 0 and
                    ' 2 are taken, so the loop below picks slot 1: id 21, stream "B".
                    intStreams(objConnectedCall.ConnectionId Mod 10) = objConnectedCall.ConnectionId
                    intActive += 1
                End If
            Next
        End SyncLock

        ' When no slot up to MaxStreams is free, the id stays 0. The intActive check below then
        ' refuses the call before the id is used.
        For intStream2 = 1 To stcPortProperties(intPort - 1).MaxStreams
            If intStreams(intStream2 - 1) = 0 Then
                intConnectionId = 10 * intPort + intStream2 - 1
                GoTo MatchFound
            End If
        Next

MatchFound:

        Dim objProvider As WinlinkInterop.Enumerations.CMSInfo

        objProvider = objWL2KInterop.CMSAvailable(True, 6, "")

        If objProvider Is Nothing AndAlso Not stcSiteProperties.UseSOLRITRARelay Then
            strMsg = "No CMS site is available - disconnecting." & vbCr

            queTCPEvents.Enqueue("CLEAR")
            queTCPEvents.Enqueue("R*** No CMS site found")
            queTCPEvents.Enqueue("R*** Restested every 2 minutes")
            SendImmediateMessage(intStream, strMsg)
            ' Gives the refusal text three seconds to go out before the link drops. The calling
            ' thread is blocked meanwhile.
            Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        If intActive >= stcPortProperties(intPort - 1).MaxStreams Then
            strResponse = stcTNCProperties.AGWCallsign & " cannot accept connections at this time" & vbCr

            SendImmediateMessage(intStream, strResponse)
            Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        If stcPortProperties(intPort - 1).PortEnabled = False Then
            strMsg = stcTNCProperties.AGWCallsign & " Connections to SOLRITRA are not allowed on this port" & vbCr

            SendImmediateMessage(intStream, strMsg)
            Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        If objProvider Is Nothing AndAlso Not stcSiteProperties.UseSOLRITRARelay Then
            SendImmediateMessage(intStream, "No CMS site is available - disconnecting." & vbCr)
            queTCPEvents.Enqueue("CLEAR")
            queTCPEvents.Enqueue("R*** No CMS site found")
            queTCPEvents.Enqueue("R*** Restested every 2 minutes")
            Thread.Sleep(3000)
            RejectConnection(intStream)
        End If

        If Not stcSiteProperties.UseSOLRITRARelay AndAlso cllConnectedCalls.Count = 0 AndAlso TelnetConnection.Connections = 0 AndAlso objProvider Is Nothing Then
            queTCPEvents.Enqueue("CLEAR")
            queTCPEvents.Enqueue("R*** No CMS site found")
            queTCPEvents.Enqueue("R*** Restested every 2 minutes")
            SendImmediateMessage(intPort, "No CMS connection available - disconnecting." & vbCr)
            Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        ' Counts only calls that pass the refusal checks.
        stcPortProperties(intPort - 1).ConnectsDay += 1

        SyncLock objConnectedCallsLock
            objConnectedCall.Callsign = strCallsign
            objConnectedCall.Port = intPort
            objConnectedCall.Stream = "ABCDEFGHIJ".Substring(intConnectionId Mod 10, 1)
            objConnectedCall.ConnectionId = intConnectionId
            objConnectedCall.LANRAVIOStream = intStream

            If cllConnectedCalls.Count = 0 Then
                objWL2KInterop.CMSAvailable(True, 6, "")
            End If

            objConnectedCall.TelnetConnection = New TelnetConnection(objConnectedCall.Callsign, objConnectedCall.ConnectionId, False)

            ' Synchronised because the poll-timer thread and the thread handling node events both
            ' enqueue to and dequeue from it.
            objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)

            ' The key is the id as a string, the same form every lookup in this class uses.
            cllConnectedCalls.Add(objConnectedCall, objConnectedCall.ConnectionId.ToString)


        End SyncLock

        strMsg = "P[" & intConnectionId & "] Connect Stream " & intStream.ToString & " Call " & strCallsign

        queTNCEvents.Enqueue("P[" & intConnectionId & "] " & strMsg & " " & TimestampEx())
        Dim objDisplayData As DisplayData
        objDisplayData.ConnectionID = objConnectedCall.ConnectionId
        objDisplayData.Callsign = objConnectedCall.Callsign
        objDisplayData.TelnetServer = "connecting..."
        objDisplayData.StartTime = Date.UtcNow
        queMainDisplay.Enqueue(objDisplayData)

        ' Replies from the gateway arrive in TelnetConnection.queServer and are drained by
        ' TimerPollTick.
        objConnectedCall.TelnetConnection.Logon("Packet:BPQlogon")

        ' Set last, so data events for this stream are ignored until the call is fully registered.
        ' Ids are at least 10 because ports start at 1, which leaves 0 free to mean no call.
        LANRAVIOConnectionID(intStream) = intConnectionId

    End Sub

    ''' <summary>
    ''' Ignored for streams with no registered call. Otherwise it drops pending output, queues a
    ''' display update and removes the entry, then closes the gateway connection with exceptions
    ''' swallowed.
    ''' </summary>
    Public Sub LANRAVIO32Disconnected(ByVal intStream As Integer)

        If LANRAVIOConnectionID(intStream) = 0 Then Exit Sub

        Dim intConnectionId As Integer
        Dim strStream As String = ""
        Dim strMsg As String

        SyncLock objConnectedCallsLock
            If IsValidConnection(intStream, intConnectionId, strStream) Then

                strMsg = "P[" & intConnectionId & "] Disconnect Stream " & intStream.ToString

                queTNCEvents.Enqueue("P[" & intConnectionId & "] " & strMsg & " " & TimestampEx())

                Dim objConnectedCall As ConnectedCall

                objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                objConnectedCall.OutboundQueue.Clear()

                Dim objDisplayData As DisplayData

                ' The negated id sets this display update apart from the positive-id updates
                ' queued on connect.
                objDisplayData.ConnectionID = -objConnectedCall.ConnectionId
                queMainDisplay.Enqueue(objDisplayData)

                cllConnectedCalls.Remove(intConnectionId.ToString)

                Try
                    objConnectedCall.TelnetConnection.Close()
                Catch ex As Exception

                End Try
                Try
                    objConnectedCall.TelnetConnection = Nothing
                Catch ex As Exception

                End Try

                objDisplayData.ConnectionID = -objConnectedCall.ConnectionId
                Dim close_display As New DisplayData
                queMainDisplay.Enqueue(close_display)
                Dim logged_in As New DisplayData
                queMainDisplay.Enqueue(logged_in)

            End If

        End SyncLock

        ' Cleared even when no matching call was found, so later events on this stream are
        ' ignored.
        LANRAVIOConnectionID(intStream) = 0

    End Sub
    ''' <summary>
    ''' Reads messages into a 350-character buffer while GetMsg's fourth argument comes back above
    ''' zero. It stops early when the stream has no registered call or a read returns zero length.
    ''' </summary>
    Public Sub LANRAVIO32DataAvailable(ByVal intStream As Integer)

        Dim strFrame As String
        Dim intLen As Integer, intToken As Integer
        Dim intConnectionId As Integer

        Do
            strFrame = Space(350)

            GetMsg(intStream, strFrame, intLen, intToken)

            If LANRAVIOConnectionID(intStream) = 0 Then
                Exit Do
            End If

            If intLen = 0 Then
                Exit Do
            End If

            ' Trims the buffer to the length GetMsg reported.
            strFrame = strFrame.Substring(0, intLen)
            Dim strStream As String = ""
            Dim sng = intLen - 1
            Dim bytData As Byte()

            bytData = Nothing
            ReDim bytData(sng)

            SyncLock objConnectedCallsLock
                If IsValidConnection(intStream, intConnectionId, strStream) Then
                    Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                    ' The byte copy is used only for the traffic display; the gateway receives the
                    ' bytes from its own GetBytes call.
                    Array.Copy(GetBytes(strFrame), 0, bytData, 0, intLen)

                    ShowInboundFromTNC(bytData, intConnectionId)

                    If Not IsNothing(objConnectedCall.TelnetConnection) Then
                        Try
                            ' Exceptions from the gateway send are swallowed, so the loop keeps
                            ' reading.
                            objConnectedCall.TelnetConnection.SendData(GetBytes(strFrame))
                        Catch
                        End Try

                        ReorderConnectedCalls(objConnectedCall, intConnectionId)

                    Else    ' Shouldn't get here, but just in case
                        Logs.WriteException("ServerLANRAVIOPacket, Data Received on stream" & intStream.ToString _
                            + " but objConnectedCalls.TelnetConnection is Nothing", True)


                        ' Received data with no gateway connection ends the radio link through the
                        ' usual disconnect marker.
                        DisconnectPacketLink(intConnectionId)

                    End If
                End If

            End SyncLock
        Loop While intToken > 0

    End Sub
    ''' <summary>
    ''' Each byte becomes exactly one Char through Chr, so lengths are preserved. An empty array has
    ''' upper bound -1, and an empty string is returned.
    ''' </summary>
    Public Function GetStringTransparent(ByVal bytBuffer() As Byte) As String

        Dim stbBuffer As StringBuilder
        Dim intIndex As Integer

        stbBuffer = New StringBuilder

        For intIndex = 0 To bytBuffer.GetUpperBound(0)
            stbBuffer.Append(Chr(bytBuffer(intIndex)))

        Next

        Return stbBuffer.ToString

    End Function
    Public Sub ProcessWindowsMessage(ByRef m As Message) Implements ITNCDriver.ProcessWindowsMessage

        Dim intStream As Integer
        Dim intEvent As Integer

        intStream = CInt(m.WParam)
        intEvent = CInt(m.LParam)

        ' Event 2 means data is ready. Event 4 is a state change, handled only when SessionState
        ' reports 1 for the session state; link state 1 then means connect and anything else means
        ' disconnect. Other event codes are ignored.
        Select Case intEvent
            Case Is = 2     ' Data Available
                LANRAVIO32DataAvailable(intStream)
            Case Is = 4

                Dim intLinkState As Integer, intSessionState As Integer

                SessionState(intStream, intLinkState, intSessionState)

                If intSessionState = 1 Then
                    If intLinkState = 1 Then
                        LANRAVIO32Connected(intStream)
                    Else
                        LANRAVIO32Disconnected(intStream)
                    End If
                End If
        End Select

    End Sub
    Private Function IsRemotePortDefined(ByVal intPort As Integer) As Boolean
        Dim intReply As Integer

        ' A missing key returns the default 0, so undefined sections read as False.
        intReply = objINIFile.GetInteger("Remote Port " & intPort.ToString & " Properties", "Defined", 0)

        If intReply = 0 Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Copies the entries into a new list under the lock. Callers can then loop without holding it
    ''' while connects and disconnects change the collection.
    ''' </summary>
    Private Function GetConnectedCallsSnapshot() As List(Of ConnectedCall)

        Dim ccList As New List(Of ConnectedCall)

        SyncLock objConnectedCallsLock
            For Each objConnectedCall As ConnectedCall In cllConnectedCalls
                ccList.Add(objConnectedCall)
            Next
        End SyncLock

        Return ccList

    End Function

End Class
