''' <summary>
''' Bridges packet-radio sessions arriving through the LANRAVIO32 stream interface to per-caller
''' TelnetConnection objects. Driver events come in as Windows messages through
''' ProcessWindowsMessage, which sends connect, disconnect and incoming-data events, keyed by stream
''' number, to the LANRAVIO32 handlers; incoming data is passed straight to that caller's telnet
''' connection. Data coming back from the telnet side is collected by a self-rearming 500 ms poll
''' timer, cut into port-sized frames on each call's OutboundQueue, and handed to the driver by
''' ProcessOutboundQueue while that stream's transmit count stays below 8. The same poll refreshes
''' each stream's application mask, sends due port beacons about once a minute and calls KeepAlive
''' on quiet links. cllConnectedCalls, keyed by connection ID, is the shared state guarded by
''' objConnectedCallsLock; Initialize must run before driver events arrive, and Release stops the
''' poll.
''' </summary>
Public Class ServerLANRAVIOPacket
    Implements ITNCDriver

    Private objASCIIEncoding As System.Text.ASCIIEncoding
    ''' <summary>
    ''' Guards cllConnectedCalls and also the pairing of blnReleased with tmrPoll.Enabled, so a poll
    ''' tick finishing at the same moment cannot re-enable the timer after Release.
    ''' </summary>
    Public objConnectedCallsLock As New Object

    Private blnPingReply As Boolean
    Private blnLoggedIn As Boolean
    Private blnBeaconsOK As Boolean
    Private intConnectScriptPtr As Integer = -1 ' -1 = Not in a connect script
    Private bytDataBuffer(-1) As Byte
    Private intTicks As Integer
    ''' <summary>
    ''' Set by Release and cleared by Initialize; TimerPollTick checks it under the lock before
    ''' re-arming itself.
    ''' </summary>
    Private blnReleased As Boolean
    ''' <summary>
    ''' Time of the last beacon sent on each port, indexed by port number minus one; entries start
    ''' at Date.MinValue, so each enabled port's first beacon is due on the first beacon check.
    ''' </summary>
    Private LANRAVIOLastBeacon(Globals.stcTNCProperties.NumberOfPorts - 1) As Date
    Private strVersion As String = ""


    ''' <summary>
    ''' Replaced in Initialize with a one-shot timer; each tick disables it and re-enables it at the
    ''' end, so ticks never overlap.
    ''' </summary>
    Private tmrPoll As New System.Timers.Timer

    ''' <summary>
    ''' Holds Globals.ConnectedCall entries keyed by the decimal text of ConnectionId (for example
    ''' "32"), which is how every lookup in this class finds a call.
    ''' </summary>
    Private cllConnectedCalls As New Collection

    Public Sub Release() Implements ITNCDriver.Release
        Dim intLoop As Integer

        'stop the poll timer
        SyncLock objConnectedCallsLock
            ' Setting the flag and disabling the timer under the same lock stops an in-flight
            ' TimerPollTick from re-arming the timer at its end.
            blnReleased = True
            tmrPoll.Enabled = False
        End SyncLock

        Try

            ' Frees every driver stream taken in Initialize; slots holding 0 were never allocated
            ' and are skipped.
            For intLoop = 1 To Globals.stcTNCProperties.LANRAVIOSessions

                Dim intStream As Integer
                intStream = LANRAVIOGlobals.LANRAVIOStream(intLoop)

                If intStream > 0 Then
                    ' The stream is disconnected, its application mask cleared, the stream freed
                    ' and its window handle cleared, in that order; any driver exception abandons
                    ' the remaining slots silently.
                    LANRAVIOGlobals.Disconnect(intStream)
                    LANRAVIOGlobals.SetAppl(intStream, 0, 0)
                    LANRAVIOGlobals.DeallocateStream(intStream)
                    LANRAVIOGlobals.LANRAVIOSetHandle(intStream, 0)
                End If
            Next

        Catch

        End Try

        Globals.queTNCEvents.Enqueue("G*** LANRAVIO32 released")

    End Sub

    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String) Implements ITNCDriver.SysopDisconnect

        ' Produces -1 for a stream letter outside A to J, which never matches a key, so the call
        ' then does nothing.
        Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)

        SyncLock objConnectedCallsLock

            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Dim objConnectedCall As Globals.ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If

        End SyncLock

    End Sub

    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize

        Try
            ' Set before anything else, so the later success check reports the stream list and the
            ' function returns True unless an exception occurs.
            blnLoggedIn = True

            tmrPoll.Enabled = False

            ' Starts from an empty collection, so calls from an earlier session are dropped rather
            ' than carried over.
            cllConnectedCalls = Nothing
            cllConnectedCalls = New Collection

            objASCIIEncoding = New System.Text.ASCIIEncoding

            ' A fresh timer receives the single Elapsed handler; AutoReset False makes it fire
            ' once per enable, and TimerPollTick re-enables it itself.
            tmrPoll = Nothing
            tmrPoll = New System.Timers.Timer
            AddHandler tmrPoll.Elapsed, AddressOf TimerPollTick
            tmrPoll.Interval = 500
            tmrPoll.AutoReset = False
            blnReleased = False
            tmrPoll.Enabled = True

            Globals.queTNCEvents.Enqueue("CLEAR")

            Dim intLoop As Integer
            Dim strStreams As String = ""

            ' Claims one driver stream per configured session and records it in LANRAVIOStream by
            ' session number.
            For intLoop = 1 To Globals.stcTNCProperties.LANRAVIOSessions

                LANRAVIOGlobals.LANRAVIOStream(intLoop) = 0

                Dim intStream As Integer = LANRAVIOGlobals.FindFreeStream()

                ' The code treats 255 from FindFreeStream as "no stream free". Example: with 4
                ' sessions configured and the third request returning 255, the message says
                ' connections are limited to 2 and that slot stays 0.
                If intStream = 255 Then
                    Globals.queTNCEvents.Enqueue("G*** LANRAVIO32 Insufficient Streams - connections will be limited to " & (intLoop - 1).ToString)
                    Exit For
                Else
                    LANRAVIOGlobals.LANRAVIOStream(intLoop) = intStream
                End If

                ' When no CMS is reported and no relay is used, the stream is registered with mask
                ' 0; TimerPollTick re-evaluates the mask every tick anyway.
                If Globals.objWL2KInterop.CMSAvailable(False, 6, "") Is Nothing AndAlso Not Globals.stcSiteProperties.UseSOLRITRARelay Then
                    LANRAVIOGlobals.SetAppl(intStream, 2, 0)
                Else
                    ' Only the bit for LANRAVIOApplMask is set. Example: LANRAVIOApplMask 3 gives mask 4.
                    LANRAVIOGlobals.SetAppl(intStream, 2, 1 << (Globals.stcTNCProperties.LANRAVIOApplMask - 1))
                End If

                ' Ties the stream to the window handle the driver posts its messages to; those
                ' messages arrive through ProcessWindowsMessage.
                LANRAVIOGlobals.LANRAVIOSetHandle(intStream, LANRAVIOGlobals.LANRAVIOWindowHandle)
                strStreams = strStreams & " " & LANRAVIOGlobals.LANRAVIOStream(intLoop).ToString

            Next intLoop

            If blnLoggedIn Then
                Globals.queTNCEvents.Enqueue("G*** LANRAVIO32 interface using streams" & strStreams)
            Else
                Globals.queTNCEvents.Enqueue("G*** LANRAVIO login of " & Globals.stcTNCProperties.AGWCallsign & " failed")
            End If

            'Check if there are any remote ports defined, and if so read them in

            LANRAVIOGlobals.intNumberofRemoteports = 0

            ' Reads consecutive INI sections "Remote Port n Properties" until one lacks a nonzero
            ' Defined value. The array is grown after each read so the next index always exists;
            ' with ports 1 and 2 defined, the count ends at 2 and the array has indices 0 to 2.
            While IsRemotePortDefined(LANRAVIOGlobals.intNumberofRemoteports + 1)

                LANRAVIOGlobals.GetRemotePortProperties(LANRAVIOGlobals.stcRemotePortProperties(LANRAVIOGlobals.intNumberofRemoteports), LANRAVIOGlobals.intNumberofRemoteports + 1)

                LANRAVIOGlobals.intNumberofRemoteports += 1

                ReDim Preserve LANRAVIOGlobals.stcRemotePortProperties(LANRAVIOGlobals.intNumberofRemoteports)

            End While

            Return blnLoggedIn
        Catch
            ' Any failure is logged with the VB error number and description, and the caller sees
            ' False.
            Logs.WriteException("[ServerLANRAVIOPacket.Initialize]: " & Err.Number.ToString & "/" & Err.Description, False)
            Return False
        End Try

    End Function

    Private Function GetConnectionId(ByVal intPort As Integer, ByVal strStream As String) As Integer

        ' The stream letter's position in A to J becomes the last digit of the connection ID.
        ' Example: port 2, stream "C" gives index 2 and ID 22, the same value LANRAVIO32Connected
        ' builds.
        Dim intStreamSuffix As Integer = "ABCDEFGHIJ".IndexOf(strStream)

        If intStreamSuffix = -1 Then
            Return -1
        Else
            Return (10 * intPort) + intStreamSuffix
        End If

    End Function

    Private Sub PacketDataToSend(ByVal strData As String, ByVal intConnectionId As Integer)

        ' Nothing is queued before login or for empty data; an empty string on the outbound queue
        ' is reserved as the disconnect marker.
        If blnLoggedIn AndAlso strData.Length <> 0 Then

            Try

                If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then
                    Logs.WriteException("[ServerLANRAVIOPacket.PacketDataToSend] Packet link lost.", False)
                    Exit Sub
                End If

                Dim objConnectedCall As Globals.ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                ' The frame size comes from the configuration of the call's own port (ports are
                ' numbered from 1).
                Dim intPacketLength As Integer = Globals.stcPortProperties(objConnectedCall.Port - 1).PacketLength

                ' Cuts the data into frames of at most PacketLength characters. Example: 300
                ' characters with PacketLength 128 queue frames of 128, 128 and 44.
                While strData.Length > 0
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

        End If

    End Sub

    ''' <summary>
    ''' Does not disconnect at once: it queues a zero-length frame behind any pending data, and
    ''' ProcessOutboundQueue disconnects the stream only when it reaches that frame.
    ''' </summary>
    Private Sub DisconnectPacketLink(ByVal intConnectionId As Integer)

        If blnLoggedIn = True Then

            If cllConnectedCalls.Contains(intConnectionId.ToString) Then

                Dim objConnectedCall As Globals.ConnectedCall

                Try
                    ' The collection lookup is wrapped so a call removed between the Contains
                    ' check and the fetch ends the method quietly.
                    objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                Catch
                    Exit Sub
                End Try

                objConnectedCall.OutboundQueue.Enqueue("")

                SyncLock objConnectedCallsLock

                    Try
                        ReorderConnectedCalls(objConnectedCall, intConnectionId)
                    Catch

                    End Try

                End SyncLock

            End If
        End If

    End Sub

    ''' <summary>
    ''' Scans all calls for the one bound to this driver stream and returns its ID and stream letter
    ''' through the ByRef arguments. Those arguments are left unchanged when there is no match or
    ''' the scan fails.
    ''' </summary>
    Private Function IsValidConnection(ByVal intStream As Integer, ByRef intConnectionId As Integer, ByRef strStream As String) As Boolean

        Dim objThisConnection As Globals.ConnectedCall

        Try

            For Each objThisConnection In cllConnectedCalls

                If objThisConnection.LANRAVIOStream = intStream Then
                    intConnectionId = objThisConnection.ConnectionId
                    strStream = objThisConnection.Stream
                    Return True
                End If

            Next objThisConnection

        Catch ex As Exception
            Logs.WriteException("[ServerLANRAVIOPacket.IsValidConnection]  " & Err.Description, True)
            Return False
        End Try
        Return False

    End Function

    Private Sub TimerPollTick(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim intLoop As Integer

        Dim intStream As Integer

        Dim objCurrentConnectedCall As Globals.ConnectedCall
        Dim objThisConnectedCall As Globals.ConnectedCall

        ' Disabled first so that a long tick cannot overlap the next one; it is re-enabled only at
        ' the end.
        tmrPoll.Enabled = False

        intTicks += 1

        'check timer stuff - runs once a minute

        Static intInt As Integer = Now.Minute
        If intInt <> Now.Minute Then
            intInt = Now.Minute
            Try
                LANRAVIOGlobals.CheckTimer()
                Globals.dttTNCTimestamp = Now
            Catch

            End Try
        End If

        Try
            For intLoop = 1 To Globals.stcTNCProperties.LANRAVIOSessions
                intStream = LANRAVIOGlobals.LANRAVIOStream(intLoop)
                If intStream > 0 Then
                    ' Every tick, each allocated stream's application mask is set to the
                    ' configured bit while a relay is used or the Internet test passes, and to 0
                    ' otherwise.
                    If Globals.stcSiteProperties.UseSOLRITRARelay OrElse Globals.objWL2KInterop.TestInternet("TimerPollTick", False) Then
                        LANRAVIOGlobals.SetAppl(intStream, 2, 1 << (Globals.stcTNCProperties.LANRAVIOApplMask - 1))
                    Else
                        LANRAVIOGlobals.SetAppl(intStream, 0, 0)
                    End If
                End If
            Next

        Catch

        End Try


        ' Drains each call's queServer of items produced by its TelnetConnection. Items with data
        ' become outbound frames, while empty items carry only a state change.
        SyncLock objConnectedCallsLock
            Try
                For Each objCurrentConnectedCall In cllConnectedCalls

                    While objCurrentConnectedCall.TelnetConnection.queServer.Count > 0

                        Dim objTelnetQueueItem As Globals.TelnetData

                        objTelnetQueueItem = objCurrentConnectedCall.TelnetConnection.queServer.Dequeue

                        If objTelnetQueueItem.Data.Length > 0 Then

                            SyncLock objConnectedCallsLock
                                ' A Disconnect state that arrives with data first queues that
                                ' data, then queues the disconnect marker behind it, so the final
                                ' text is transmitted before the link drops.
                                PacketDataToSend(GetStringTransparent(objTelnetQueueItem.Data), objTelnetQueueItem.ConnectionID)
                            End SyncLock

                            If objTelnetQueueItem.State = Globals.ELinkStates.Disconnect Then
                                DisconnectPacketLink(objTelnetQueueItem.ConnectionID)
                            End If

                        Else
                            Dim objDisplayData As Globals.DisplayData

                            With objDisplayData
                                .ConnectionID = objTelnetQueueItem.ConnectionID
                            End With

                            Select Case objTelnetQueueItem.State
                                ' A connected event adds a main-display entry with the callsign,
                                ' the telnet server and a UTC start time.
                                Case Globals.ELinkStates.Connected

                                    Dim objConnectedCall As Globals.ConnectedCall = Nothing
                                    Try
                                        objConnectedCall = cllConnectedCalls(objTelnetQueueItem.ConnectionID.ToString)

                                        objDisplayData.Callsign = objConnectedCall.Callsign
                                        objDisplayData.TelnetServer = objTelnetQueueItem.TelnetServer

                                        objDisplayData.StartTime = DateTime.UtcNow
                                        Globals.queMainDisplay.Enqueue(objDisplayData)

                                        Logs.IoTrace("", "New LANRAVIO connection From " & objConnectedCall.Callsign)
                                    Catch
                                        'Ignore - connection probably already removed
                                    End Try

                                Case Globals.ELinkStates.Disconnect
                                    DisconnectPacketLink(objTelnetQueueItem.ConnectionID)
                            End Select

                        End If

                    End While

                Next objCurrentConnectedCall
            Catch
                Logs.WriteException("[ServerLANRAVIOPacket.TimerPollTick]  " & Err.Description, True)
            End Try
        End SyncLock

        ' Runs after the queues are filled on this tick, so new frames can leave within the same
        ' 500 ms cycle.
        ProcessOutboundQueue()

        ' At 500 ms per tick, 120 ticks is about a minute plus processing time. SendLANRAVIOBeacon
        ' still checks each port's own BeaconInterval.
        If intTicks = 120 Then
            intTicks = 0
            SendLANRAVIOBeacon()
        End If

        Try
            For Each objThisConnectedCall In cllConnectedCalls
                ' KeepAlive is called only for calls with no channel event for more than 3 minutes
                ' that still have frames waiting to be sent.
                If objThisConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < System.DateTime.Now Then
                    If objThisConnectedCall.OutboundQueue.Count > 0 Then
                        objThisConnectedCall.TelnetConnection.KeepAlive()
                    End If
                End If

            Next

        Catch

        End Try

        SyncLock objConnectedCallsLock
            ' Re-arms the one-shot timer unless Release has run; checked under the lock that
            ' Release uses.
            If Not blnReleased Then tmrPoll.Enabled = True
        End SyncLock

    End Sub

    Private Sub ProcessOutboundQueue()

        SyncLock objConnectedCallsLock

            Try
                For Each objThisConnectedCall As Globals.ConnectedCall In cllConnectedCalls

                    ' Per-stream limit on frames held by the driver; once TXCount reaches 8, the
                    ' rest of that call's queue waits for a later tick.
                    Dim intValue As Integer = 8

                    While objThisConnectedCall.OutboundQueue.Count > 0

                        Dim intTxCount As Integer = LANRAVIOGlobals.TXCount(objThisConnectedCall.LANRAVIOStream)

                        If intTxCount >= intValue Then
                            Exit While
                        End If

                        Dim strFrame As String = objThisConnectedCall.OutboundQueue.Dequeue

                        objThisConnectedCall.TelnetConnection.SendData(Nothing)

                        ' On the disconnect marker, any frames after it are discarded. If the
                        ' driver has nothing left to send, the stream is disconnected now;
                        ' otherwise the marker is queued again and retried on later ticks until
                        ' TXCount reaches 0.
                        If IsDisconnectFrame(strFrame) Then
                            objThisConnectedCall.OutboundQueue.Clear()
                            If intTxCount = 0 Then
                                LANRAVIOGlobals.Disconnect(objThisConnectedCall.LANRAVIOStream)
                            Else
                                objThisConnectedCall.OutboundQueue.Enqueue("")
                                Exit While
                            End If
                        Else
                            ' The frame is shown on the TNC monitor only when ShowOutboundToTNC
                            ' accepts it, and is then passed to the driver with its character
                            ' count.
                            ShowOutboundToTNC(strFrame, objThisConnectedCall.ConnectionId)
                            LANRAVIOGlobals.SendMsg(objThisConnectedCall.LANRAVIOStream, strFrame, strFrame.Length)
                        End If
                    End While

                Next objThisConnectedCall

            Catch
                Logs.WriteException("ServerLANRAVIOPacket.ProcessOutboundQueue: " & Err.Description, True)

            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Builds a raw frame for each enabled beacon port whose interval has passed and sends it
    ''' through SendRaw with the port number.
    ''' </summary>
    Private Sub SendLANRAVIOBeacon()

        'Sends the LANRAVIO Beacon

        If blnLoggedIn Then

            Dim intLoop As Integer
            Dim intStartOfPath As Integer
            Dim bytBeaconBuffer() As Byte
            Dim bytFinalBuffer() As Byte
            Dim bytTemp(6) As Byte

            ' The last port is left out. LANRAVIO32Connected maps external connections (port 0) to that
            ' port.
            For intLoop = 0 To Globals.stcTNCProperties.NumberOfPorts - 2

                Try    'Port the LANRAVIO Beacon is set on

                    If Globals.stcPortProperties(intLoop).PortEnabled = True And Globals.stcPortProperties(intLoop).EnableBeacon = True Then
                        ' The interval is in minutes and is measured from the last successful
                        ' send; a failed send leaves the time unchanged, so the beacon is retried
                        ' on the next check.
                        If Now.Subtract(LANRAVIOLastBeacon(intLoop)).TotalMinutes >= Globals.stcPortProperties(intLoop).BeaconInterval Then
                            ' 14 bytes: the destination address in bytes 0 to 6, then the port
                            ' callsign in bytes 7 to 13, each converted by ConvToAX25 into a
                            ' 7-byte field.
                            ReDim bytFinalBuffer(13)

                            LANRAVIOGlobals.ConvToAX25(Globals.stcPortProperties(intLoop).BeaconDestination, bytTemp)
                            Array.Copy(bytTemp, 0, bytFinalBuffer, 0, 7)

                            LANRAVIOGlobals.ConvToAX25(Globals.stcPortProperties(intLoop).Callsign, bytTemp)
                            Array.Copy(bytTemp, 0, bytFinalBuffer, 7, 7)

                            If Not Globals.stcPortProperties(intLoop).BeaconPath = "" Then
                                ' Each comma-separated path call is converted to another 7-byte
                                ' address field and added after the source address.
                                Dim astrBeaconPath() As String = Globals.stcPortProperties(intLoop).BeaconPath.Split(","c)

                                ReDim bytBeaconBuffer(0) 'Path is up to 8 calls

                                For Each strCall As String In astrBeaconPath
                                    ReDim Preserve bytBeaconBuffer(bytBeaconBuffer.Length + 6)
                                    LANRAVIOGlobals.ConvToAX25(strCall, bytTemp)
                                    Globals.AppendBuffer(bytFinalBuffer, bytTemp)
                                Next

                            End If

                            intStartOfPath = bytFinalBuffer.Length
                            ' Adds 1 to the last address byte, which in AX.25 marks the end of the
                            ' address field, then makes room for the control and protocol ID
                            ' bytes.
                            bytFinalBuffer(intStartOfPath - 1) += 1
                            ReDim Preserve bytFinalBuffer(intStartOfPath + 1)

                            bytFinalBuffer(intStartOfPath) = 3  'Control Field
                            bytFinalBuffer(intStartOfPath + 1) = &HF0 'Protocol ID

                            bytBeaconBuffer = Globals.GetBytes(Globals.stcPortProperties(intLoop).BeaconText)

                            Globals.AppendBuffer(bytFinalBuffer, bytBeaconBuffer)

                            ' Final frame length = address bytes + 2 + beacon text length.
                            ' Example: no path and a 20-byte text give 14 + 2 + 20 = 36 bytes, and
                            ' the ReDim trims the buffer to exactly that.
                            intStartOfPath = intStartOfPath + bytBeaconBuffer.Length + 2

                            ReDim Preserve bytFinalBuffer(intStartOfPath - 1)
                            Try
                                LANRAVIOGlobals.SendRaw(intLoop + 1, Globals.GetString(bytFinalBuffer, 0, -1), intStartOfPath)
                                LANRAVIOLastBeacon(intLoop) = Now
                                ' Only a successful send updates the port's last beacon time and
                                ' logs the beacon with its UTC time.
                                Globals.queTNCEvents.Enqueue("G*** LANRAVIO32 Beacon port " & (1 + intLoop).ToString & " @ " & Format(DateTime.UtcNow, "HH:mm"))
                            Catch

                                Logs.WriteException("[SendLANRAVIOBeacon] :" & Err.Number.ToString & "/" & Err.Description, True)

                            End Try
                        End If
                    End If
                Catch ex As Exception

                    Logs.WriteException("[LANRAVIO SendLANRAVIOBeacon] Error with Port " & (intLoop + 1).ToString & vbCr & ex.ToString, True)
                End Try
            Next intLoop
        End If

    End Sub

    Private Sub ShowInboundFromTNC(ByVal bytData() As Byte, ByVal intConnectionId As Integer)

        ' Carriage returns are removed before the checks, so a line ending alone does not block
        ' the display.
        Dim strData As String = Globals.GetString(bytData, 0, -1).Replace(Chr(13), "")

        ' Only 1 to 59 characters, all printable ASCII from space to tilde, go to the monitor; any
        ' other character hides the whole chunk.
        If Not strData.Length = 0 And strData.Length < 60 Then

            For Each intCharacter As Char In strData
                If (intCharacter > "~"c Or intCharacter < " "c) And Not intCharacter = ControlChars.Cr Then Exit Sub
            Next

            Globals.queTNCEvents.Enqueue("X[" & intConnectionId & "] " & strData)
        End If

    End Sub

    Private Sub ShowOutboundToTNC(ByVal strFrame As String, ByVal intConnectionId As Integer)

        Dim strData As String = strFrame.Replace(Chr(13), "")

        ' Same printable-only filter as the inbound path, but up to 60 characters are allowed;
        ' accepted text is also passed to ProcessLoginErrors.
        If strData.Length <> 0 And strData.Length <= 60 Then

            For Each intCharacter As Char In strData
                If (intCharacter > "~"c Or intCharacter < " "c) And Not intCharacter = ControlChars.Cr Then Exit Sub
            Next

            Globals.queTNCEvents.Enqueue("B[" & intConnectionId & "] " & strData)
            Globals.ProcessLoginErrors(strData, intConnectionId)
        End If

    End Sub

    Private Sub RejectConnection(ByVal intStream As Integer)

        If blnLoggedIn Then
            Try

                LANRAVIOGlobals.Disconnect(intStream)

            Catch ex As Exception

                Logs.WriteException("LANRAVIO RejectConnection]  " & ex.ToString, True)

            End Try
        End If

    End Sub

    Private Sub ReorderConnectedCalls(ByVal objConnectedCall As Globals.ConnectedCall, ByVal intConnectionId As Integer)

    End Sub

    ''' <summary>
    ''' A zero-length string is the disconnect marker queued by DisconnectPacketLink.
    ''' </summary>
    Private Function IsDisconnectFrame(ByVal strFrame As String) As Boolean
        Try
            If strFrame.Length = 0 Then
                Return True
            End If

        Catch

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Writes directly to the driver with SendMsg, bypassing OutboundQueue and the TXCount limit;
    ''' empty messages are skipped.
    ''' </summary>
    Private Sub SendImmediateMessage(ByVal intPort As Integer, ByVal strMessage As String)

        'This is used to send a straight message immediately, bypassing the normal queues
        'This should only be used when we are reasonably sure that the TNC can accept it

        Try

            If strMessage = "" Then Exit Sub

            LANRAVIOGlobals.SendMsg(intPort, strMessage, strMessage.Length)

        Catch
            Logs.WriteException("ServerLANRAVIOPacket.SendImmediateMessage: " & Err.Description, True)

        End Try

    End Sub

    Public Sub LANRAVIO32Connected(ByVal intStream As Integer)

        ' Twelve-space buffer that GetConnectionInfo fills with the caller's callsign; trailing
        ' padding is trimmed below.
        Dim strCall As String = New String(" "c, 12)
        Dim intPort As Integer, intInfo As Integer

        Dim objNewConnectedCall As Globals.ConnectedCall
        Dim objTimeout As Globals.DisplayData


        LANRAVIOGlobals.GetConnectionInfo(intStream, strCall, intPort, intInfo, intInfo, intInfo, intInfo)

        ' Port 0 is mapped to the last configured port, which is why SendLANRAVIOBeacon stops one
        ' port short.
        If intPort = 0 Then  'external LANRAVIO
            intPort = Globals.stcTNCProperties.NumberOfPorts
        End If

        strCall = strCall.TrimEnd

        ' The port's sign-on text goes out before any acceptance check, so a rejected caller also
        ' receives it.
        If Globals.stcPortProperties(intPort - 1).SignOn.Length > 0 Then
            SendImmediateMessage(intStream, Globals.stcPortProperties(intPort - 1).SignOn & vbCr)
        End If

        Dim eCMSAvailable As WinlinkInterop.Enumerations.CMSInfo


        'Need to allocate a unique stream
        Dim intStreamSuffix As Integer
        ' Slot n holds the ID of the call on this port whose connection ID ends in digit n, or 0
        ' if that digit is free.
        Dim astrStreamsInUse(9) As Integer

        Dim intConnectionID As Integer
        Dim intStreams As Integer = 0

        'Get a list of the stream IDs in use on this port
        SyncLock objConnectedCallsLock

            For Each objNewConnectedCall In cllConnectedCalls
                If objNewConnectedCall.Port = intPort Then
                    astrStreamsInUse(objNewConnectedCall.ConnectionId Mod 10) = objNewConnectedCall.ConnectionId
                    intStreams += 1
                End If
            Next

        End SyncLock

        'Find the first free stream number

        For intStreamSuffix = 1 To Globals.stcPortProperties(intPort - 1).MaxStreams 'Starting with number 1, then 2 to 9 or 0
            If astrStreamsInUse(intStreamSuffix - 1) = 0 Then
                intConnectionID = 10 * intPort + (intStreamSuffix - 1)
                Exit For
            End If
        Next

        eCMSAvailable = Globals.objWL2KInterop.CMSAvailable(True, 6, "")

        If eCMSAvailable Is Nothing AndAlso
            Not Globals.stcSiteProperties.UseSOLRITRARelay Then
            Dim strMsg As String = "No CMS site is available - disconnecting." & vbCr
            Globals.queTCPEvents.Enqueue("CLEAR")
            Globals.queTCPEvents.Enqueue("R*** No CMS site found")
            Globals.queTCPEvents.Enqueue("R*** Restested every 2 minutes")
            SendImmediateMessage(intStream, strMsg)
            ' Each rejection sends its notice, pauses this thread 3 seconds, then disconnects the
            ' stream through RejectConnection.
            System.Threading.Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        'Check if the server is setting a maximum streams and if so, enforce
        If intStreams >= Globals.stcPortProperties(intPort - 1).MaxStreams Then
            Dim strMsg As String = Globals.stcTNCProperties.AGWCallsign & " cannot accept connections at this time" + vbCr
            SendImmediateMessage(intStream, strMsg)
            System.Threading.Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        If Not Globals.stcPortProperties(intPort - 1).PortEnabled Then
            Dim strMsg As String = Globals.stcTNCProperties.AGWCallsign & " Connections to SOLRITRA are not allowed on this port" + vbCr
            SendImmediateMessage(intStream, strMsg)
            System.Threading.Thread.Sleep(3000)
            RejectConnection(intStream)
            Exit Sub
        End If

        If eCMSAvailable Is Nothing AndAlso Not Globals.stcSiteProperties.UseSOLRITRARelay Then
            SendImmediateMessage(intStream, "No CMS site is available - disconnecting." & vbCr)
            Globals.queTCPEvents.Enqueue("CLEAR")
            Globals.queTCPEvents.Enqueue("R*** No CMS site found")
            Globals.queTCPEvents.Enqueue("R*** Restested every 2 minutes")
            System.Threading.Thread.Sleep(3000)
            RejectConnection(intStream)
        End If

        'If not running a local SOLRITRA Relay gateway then check if we have an Internet
        If Not Globals.stcSiteProperties.UseSOLRITRARelay AndAlso cllConnectedCalls.Count = 0 AndAlso
            TelnetConnection.Connections = 0 AndAlso eCMSAvailable Is Nothing Then
            Globals.queTCPEvents.Enqueue("CLEAR")
            Globals.queTCPEvents.Enqueue("R*** No CMS site found")
            Globals.queTCPEvents.Enqueue("R*** Restested every 2 minutes")
            SendImmediateMessage(intPort, "No CMS connection available - disconnecting." & vbCr)
            System.Threading.Thread.Sleep(3000)
            'If No Internet Need to tell our User
            RejectConnection(intStream)
            Exit Sub
        End If

        ' Counts only connections that pass every check above.
        Globals.stcPortProperties(intPort - 1).ConnectsDay += 1

        SyncLock objConnectedCallsLock

            'create a new telnet connection
            objNewConnectedCall.Callsign = strCall
            objNewConnectedCall.Port = intPort
            ' The stream letter is taken from the last digit of the ID, matching GetConnectionId.
            objNewConnectedCall.Stream = "ABCDEFGHIJ".Substring(intConnectionID Mod 10, 1)
            objNewConnectedCall.ConnectionId = intConnectionID
            objNewConnectedCall.LANRAVIOStream = intStream

            If cllConnectedCalls.Count = 0 Then
                Globals.objWL2KInterop.CMSAvailable(True, 6, "")
            End If

            objNewConnectedCall.TelnetConnection = New TelnetConnection(objNewConnectedCall.Callsign, objNewConnectedCall.ConnectionId, False)

            'Add the new telnet connection to the cllConnectedCalls
            objNewConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)
            ' The key is the ID as text, as used by every other lookup; a duplicate key would make
            ' Add throw.
            cllConnectedCalls.Add(objNewConnectedCall, objNewConnectedCall.ConnectionId.ToString)

        End SyncLock

        Dim strMsg2 As String = "P[" & intConnectionID & "] Connect " & "Stream " & intStream.ToString & " Call " & strCall & ""
        Globals.queTNCEvents.Enqueue("P[" & intConnectionID & "] " & strMsg2 & " " & Globals.TimestampEx)

        objTimeout.ConnectionID = objNewConnectedCall.ConnectionId
        objTimeout.Callsign = objNewConnectedCall.Callsign
        objTimeout.TelnetServer = "connecting..."

        ' Creates a main-display entry showing "connecting..." until the telnet side reports
        ' Connected in TimerPollTick.
        objTimeout.StartTime = DateTime.UtcNow
        Globals.queMainDisplay.Enqueue(objTimeout)

        objNewConnectedCall.TelnetConnection.Logon("Packet:BPQlogon")

        ' This is set last. LANRAVIO32Disconnected and LANRAVIO32DataAvailable ignore a stream whose entry
        ' is still 0.
        LANRAVIOGlobals.LANRAVIOConnectionID(intStream) = intConnectionID

    End Sub

    Public Sub LANRAVIO32Disconnected(ByVal intStream As Integer)

        Dim intConnectionId As Integer
        Dim strStreamSuffix As String = ""
        Dim objConnectedCall As Globals.ConnectedCall
        Dim objTimeout As Globals.DisplayData
        Dim objWaiting As Globals.DisplayData

        ' Acts only if LANRAVIO32Connected finished and stored a nonzero ID for this stream.
        If LANRAVIOGlobals.LANRAVIOConnectionID(intStream) Then

            SyncLock objConnectedCallsLock
                If IsValidConnection(intStream, intConnectionId, strStreamSuffix) Then
                    Dim strMsg As String = "P[" & intConnectionId & "] Disconnect " & "Stream " & intStream.ToString
                    Globals.queTNCEvents.Enqueue("P[" & intConnectionId & "] " & strMsg & " " & Globals.TimestampEx)
                    objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                    objConnectedCall.OutboundQueue.Clear()

                    ' A negated connection ID tells the main display to drop this entry; the entry
                    ' is queued again below to reset that display line to waiting.
                    objTimeout.ConnectionID = -objConnectedCall.ConnectionId
                    Globals.queMainDisplay.Enqueue(objTimeout)
                    ' The call is removed before its telnet connection is closed, so later polls
                    ' and lookups no longer see it.
                    cllConnectedCalls.Remove(intConnectionId.ToString)

                    Try
                        objConnectedCall.TelnetConnection.Close()
                    Catch

                    End Try

                    Try
                        objConnectedCall.TelnetConnection = Nothing
                    Catch

                    End Try
                    objWaiting.ConnectionID = -objConnectedCall.ConnectionId
                    Globals.queMainDisplay.Enqueue(objWaiting)
                    Globals.queMainDisplay.Enqueue(objWaiting) 'This one will reset to Waiting
                End If
            End SyncLock

            ' Clearing the mapping makes later data or disconnect events for this stream return
            ' without acting.
            LANRAVIOGlobals.LANRAVIOConnectionID(intStream) = 0

        End If

    End Sub

    Public Sub LANRAVIO32DataAvailable(ByVal intStream As Integer)

        Dim strBuffer As String
        Dim intLength As Integer
        Dim objThisConnectedCall As Globals.ConnectedCall = Nothing
        Dim intNoMore As Integer

        Dim intConnectionId As Integer, intTelnetLoop1 As Integer, strConnectionText As String

Flag:

        ' A 350-character buffer is passed to GetMsg, which reports the length received in
        ' intLength and whether more data is waiting in intNoMore.
        strBuffer = Space(350)

        LANRAVIOGlobals.GetMsg(intStream, strBuffer, intLength, intNoMore)

        If LANRAVIOGlobals.LANRAVIOConnectionID(intStream) = 0 Then
            Exit Sub
        End If

        If intLength = 0 Then Exit Sub  'No data

        strBuffer = strBuffer.Substring(0, intLength)

        strConnectionText = ""

        intTelnetLoop1 = strBuffer.Length

        SyncLock objConnectedCallsLock

            If IsValidConnection(intStream, intConnectionId, strConnectionText) Then

                Dim bytData(intTelnetLoop1 - 1) As Byte

                objThisConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                ' Converts the received text to bytes for the monitor filter and for
                ' TelnetConnection.SendData.
                Array.Copy(Globals.GetBytes(strBuffer), 0, bytData, 0, intTelnetLoop1)
                ShowInboundFromTNC(bytData, intConnectionId)

                ' A call without a telnet connection gets a disconnect queued instead of
                ' delivering the data.
                If Not IsNothing(objThisConnectedCall.TelnetConnection) Then
                    Try

                        objThisConnectedCall.TelnetConnection.SendData(Globals.GetBytes(strBuffer))
                    Catch
                        'Catch Errors where Connection is lost-so no will not be connected

                    End Try
                    ReorderConnectedCalls(objThisConnectedCall, intConnectionId)
                Else
                    Logs.WriteException("ServerLANRAVIOPacket, Data Received on stream" & intStream.ToString & " but objConnectedCalls.TelnetConnection is Nothing", True)
                    DisconnectPacketLink(intConnectionId)
                End If

            End If

        End SyncLock

        ' Loops back to read again while the driver reports more data waiting, so one message can
        ' drain several buffers.
        If intNoMore > 0 Then
            GoTo Flag
        End If

    End Sub

    ''' <summary>
    ''' Maps each byte to a single character with Chr, so the string length always equals the byte
    ''' count; an empty array gives an empty string.
    ''' </summary>
    Public Function GetStringTransparent(ByVal bytBuffer() As Byte) As String
        Dim sb As New System.Text.StringBuilder

        For intLoop = 0 To bytBuffer.GetUpperBound(0)
            sb.Append(Chr(bytBuffer(intLoop)))
        Next

        Return sb.ToString
    End Function

    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage

        Dim intStream As Integer
        Dim intEvent As Integer

        ' The driver message carries the stream number in WParam and an event code in LParam.
        intStream = CInt(m.WParam)
        intEvent = CInt(m.LParam)

        Select Case intEvent

            ' Event code 2 reads waiting data for the stream.
            Case 2

                LANRAVIO32DataAvailable(intStream)

            Case 4


                Dim intCONStatus As Integer
                Dim intSESStatus As Integer

                ' Event code 4 queries the stream state; nothing happens unless the session status
                ' is 1, and then connection status 1 means a new connection and any other value a
                ' disconnection.
                LANRAVIOGlobals.SessionState(intStream, intCONStatus, intSESStatus)

                If intSESStatus = 1 Then

                    If intCONStatus = 1 Then
                        LANRAVIO32Connected(intStream)
                    Else
                        LANRAVIO32Disconnected(intStream)
                    End If

                End If

        End Select

    End Sub

    Private Function IsRemotePortDefined(ByVal intPort As Integer) As Boolean

        ' A remote port counts as defined when its INI section has a nonzero Defined value; a
        ' missing key reads as 0.
        IsRemotePortDefined = (Globals.objINIFile.GetInteger("Remote Port " & intPort.ToString & " Properties", "Defined", 0) <> 0)

    End Function

End Class
