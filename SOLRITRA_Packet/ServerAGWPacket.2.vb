' Bridges AX.25 packet calls arriving through an AGW TCP server to per-call TelnetConnection
' objects. Initialize may launch a local engine, connects objTCPPort and waits up to 10 seconds:
' OnReadyToSend sends the optional 'P' login and the 'X' registration, and the 'X' reply in
' OnDataIn sets blnLoggedIn. OnDataIn gathers socket bytes in bytDataBuffer, cuts them into frames
' of a 36-byte header plus data, and acts on each frame's kind letter: 'C' adds a ConnectedCall
' keyed by port*10+stream, 'D' passes data to that call's TelnetConnection, and 'd' removes the
' call. A one-shot 500 ms timer, re-armed at the end of each TimerPollTick, moves each
' TelnetConnection's queServer items into the per-call OutboundQueue, then ProcessOutboundQueue
' writes them while the call's FramesOutstanding, refreshed by 'Y' replies, stays under the port's
' frame limit. cllConnectedCalls is shared by the timer handler and the socket event handlers, and
' objConnectedCallsLock guards most of its changes.
#Region " Imports statements"

Imports System.IO
Imports System.Math
Imports System.Text
Imports System.Threading
Imports nsoftware.IPWorks
Imports System.Web

#End Region

#Region " ServerAGWPacket"

''' <summary>
''' One instance serves every radio port; each frame carries its port in byte 0, counted from 0,
''' while ConnectedCall.Port and the stcPortProperties lookups count from 1.
''' </summary>
Public Class ServerAGWPacket
    Implements ITNCDriver

    ' Packet interface to an AGW TNC

#Region " Global Declarations"

    ''' <summary>
    ''' The IPWorks socket to the AGW server; its OnReadyToSend, OnDataIn and OnDisconnected events
    ''' drive login, all inbound processing and loss of login.
    ''' </summary>
    Private WithEvents objTCPPort As New Ipport

    ''' <summary>
    ''' Created in Initialize and used by every frame builder to write the ASCII kind letter and
    ''' callsigns into header bytes, so no frame can be built before Initialize has run.
    ''' </summary>
    Private objASCIIEncoding As System.Text.ASCIIEncoding
    ''' <summary>
    ''' Taken around adding, removing and re-storing entries in cllConnectedCalls and around the
    ''' data paths that touch a call's TelnetConnection.
    ''' </summary>
    Private objConnectedCallsLock As New Object

    Private blnPingReply As Boolean
    ''' <summary>
    ''' True only after an 'X' reply whose first data byte is 1; Initialize and OnDisconnected clear
    ''' it, and PacketDataToSend, DisconnectPacketLink, SendAGWBeacon and RejectConnection send
    ''' nothing while it is False.
    ''' </summary>
    Private blnLoggedIn As Boolean
    Private blnBeaconsOK As Boolean

    Private intConnectScriptPtr As Integer = -1
    ''' <summary>
    ''' Holds socket bytes that do not yet form a whole frame; a frame is 36 header bytes plus the
    ''' data length stored little-endian at offsets 28–31.
    ''' </summary>
    Private bytDataBuffer(-1) As Byte

    ''' <summary>
    ''' Counts poll ticks; because the timer is re-armed only after each tick's work, 120 ticks take
    ''' at least a minute, and the count is reset to 0 at 120.
    ''' </summary>
    Private intTicks As Integer

    ''' <summary>
    ''' Last beacon time per port, indexed from 0 and sized when the instance is built; entries
    ''' start at the default DateTime, so the first check on an enabled port finds the interval long
    ''' passed.
    ''' </summary>
    Private AGWLastBeacon(Globals.stcTNCProperties.NumberOfPorts - 1) As DateTime

    ''' <summary>
    ''' Filled from 'R' replies as "major.minor".
    ''' </summary>
    Private strVersion As String = ""

    ''' <summary>
    ''' Initialize replaces this timer; because TimerPollTick disables and re-enables the field
    ''' rather than its sender, it always works on the current instance.
    ''' </summary>
    Private tmrPoll As New Timers.Timer
    ''' <summary>
    ''' Keyed by the connection id as a string, e.g. "12" for port 1 stream C;
    ''' StoreFramesOutstanding depends on that key to replace entries.
    ''' </summary>
    Private cllConnectedCalls As New Collection

#End Region

    ''' <summary>
    ''' Disables the poll timer first so no tick writes frames during teardown, sends the 'x'
    ''' unregister frame, then pumps messages for 2 seconds so the frame can leave and replies be
    ''' handled before the socket is closed; errors in either step are ignored.
    ''' </summary>
    Public Sub Release() Implements ITNCDriver.Release

        tmrPoll.Enabled = False

        Try
            AGWUnRegisterCallsign(Globals.stcTNCProperties.AGWCallsign)
            Dim tmrTimeout As DateTime = Now

            While Now.Subtract(tmrTimeout).TotalMilliseconds < 2000
                Thread.Sleep(100)
                Application.DoEvents()
            End While
        Catch
        End Try

        Try
            objTCPPort.Disconnect()
        Catch

        End Try
        Globals.queTNCEvents.Enqueue("G*** AGWPE released")
    End Sub

    ''' <summary>
    ''' A stream letter outside A–J yields -1, which is never a key, so nothing happens; otherwise
    ''' only the call's TelnetConnection is told to disconnect here.
    ''' </summary>
    Public Sub SysopDisconnect(intPort As Integer, strStream As String) Implements ITNCDriver.SysopDisconnect

        Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)

        SyncLock objConnectedCallsLock

            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Dim objConnectedCall As Globals.ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Resets state, rebuilds the timer, connects and waits for the login reply; the return value
    ''' is blnLoggedIn as it stands when the 10-second wait ends, and any exception returns False
    ''' after logging.
    ''' </summary>
    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize

        Dim tmrTimeout As DateTime

        Try

            blnLoggedIn = False
            tmrPoll.Enabled = False
            ' Starts each session with an empty call table; entries from an earlier session are
            ' dropped.
            cllConnectedCalls = Nothing : cllConnectedCalls = New Collection

            Try
                ' Disconnecting first makes the later Connect start a fresh session; the loop
                ' waits up to 10 seconds for Connected to drop, pumping messages so socket events
                ' still run.
                objTCPPort.Disconnect()
                tmrTimeout = Now
                While Now.Subtract(tmrTimeout).TotalSeconds < 10 And objTCPPort.Connected
                    Thread.Sleep(100)
                    Application.DoEvents()
                End While
            Catch
            End Try

            objASCIIEncoding = New System.Text.ASCIIEncoding

            ' A new timer gets the handler attached; AutoReset False makes each firing single, and
            ' TimerPollTick re-enables it at its end, so ticks never overlap and the 500 ms counts
            ' from the end of the previous tick.
            tmrPoll = Nothing : tmrPoll = New Timers.Timer
            AddHandler tmrPoll.Elapsed, AddressOf TimerPollTick
            tmrPoll.Interval = 500
            tmrPoll.AutoReset = False

            ' When the server is local, the engine is started (or found already running) before
            ' the connection attempt.
            If Not Globals.stcTNCProperties.AGWRemote Then StartAGWPacketEngine()

            ' Drops partial bytes left from the previous session so frame parsing restarts on a
            ' header boundary.
            ReDim bytDataBuffer(-1)

            objTCPPort.KeepAlive = True
            objTCPPort.Timeout = 30
            ' Connection only; the login and 'X' registration are sent from OnReadyToSend, and the
            ' 'X' reply in OnDataIn sets blnLoggedIn.
            objTCPPort.Connect(Globals.stcTNCProperties.AGWIPAdd, Globals.stcTNCProperties.AGWIPPort)

            tmrTimeout = Now
            ' Waits up to 10 seconds for blnLoggedIn, pumping messages so the socket events that
            ' set it can run.
            While Now.Subtract(tmrTimeout).TotalSeconds < 10 And Not blnLoggedIn
                Thread.Sleep(100)
                Application.DoEvents()
            End While

            ' The poll timer runs only when login succeeded, so a failed login leaves no polling
            ' active.
            tmrPoll.Enabled = blnLoggedIn
            Globals.queTNCEvents.Enqueue("CLEAR")
            If blnLoggedIn Then
                Globals.queTNCEvents.Enqueue("G*** " & Globals.stcTNCProperties.AGWCallsign & " logged in to AGW")
            Else
                Globals.queTNCEvents.Enqueue("G*** AGW login of " & Globals.stcTNCProperties.AGWCallsign & " failed")
            End If

            Return blnLoggedIn

        Catch
            Logs.WriteException("[ServerAGWPacket.Initialize]: " & Err.Number.ToString & "/" & Err.Description, False)

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Maps stream letters A–J to 0–9 and combines them with the 1-based port: port 2 with "C"
    ''' gives 2*10+2 = 22, the same scheme used for new ids in the 'C' handler; a letter not in A–J,
    ''' lowercase included, gives -1.
    ''' </summary>
    Private Function GetConnectionId(intPort As Integer, strStream As String) As Integer

        Dim intStream As Integer

        intStream = "ABCDEFGHIJ".IndexOf(strStream)

        If intStream = -1 Then
            Return -1
        Else
            Return intPort * 10 + intStream
        End If

    End Function

    ''' <summary>
    ''' Cuts one block of outbound data into chunks of at most the port's PacketLength, wraps each
    ''' in a 'D' header and queues it on the call's OutboundQueue; nothing is written to the socket
    ''' here, as ProcessOutboundQueue sends later within the frame window. TimerPollTick calls it
    ''' while holding objConnectedCallsLock.
    ''' </summary>
    Private Sub PacketDataToSend(bytData() As Byte, intConnectionId As Integer)

        If blnLoggedIn Then
            If bytData.Length = 0 Then Exit Sub

            Try
                ' The call may already have been removed by a 'd' frame from the far end, in which
                ' case the data is logged as lost and dropped.
                If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then
                    Logs.WriteException("[ServerAGWPacket.PacketDataToSend] Packet link lost.", False)
                    Exit Sub
                End If

                Dim objConnectedCall As Globals.ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                Globals.ProcessLoginErrors(Globals.GetString(bytData, 0), intConnectionId)

                ' Sized to a full chunk; ports in stcPortProperties count from 0,
                ' ConnectedCall.Port from 1, hence Port - 1.
                Dim bytFrame(Globals.stcPortProperties(objConnectedCall.Port - 1).PacketLength - 1) As Byte

                Do While bytData.Length > 0
                    ' Final chunk: the remainder fits, so it becomes the chunk and bytData is
                    ' emptied to end the loop.
                    If bytData.Length <= Globals.stcPortProperties(objConnectedCall.Port - 1).PacketLength Then

                        ReDim bytFrame(bytData.Length - 1)
                        bytFrame = bytData

                        ReDim bytData(-1)
                    Else
                        ' Example with PacketLength 128 and 300 bytes: the first 128 bytes form
                        ' the chunk and the other 172 move into a new array, giving chunks of 128,
                        ' 128 and 44.
                        Array.Copy(bytData, 0, bytFrame, 0, bytFrame.Length)

                        ' UBound(bytData) - chunk length is the new upper bound, so the array
                        ' holds exactly Length - chunk length bytes: 299 - 128 = 171, which is 172
                        ' elements.
                        Dim bytBuffer(UBound(bytData) - bytFrame.Length) As Byte

                        Array.Copy(bytData, bytFrame.Length, bytBuffer, 0, bytData.Length - bytFrame.Length)
                        bytData = bytBuffer : bytBuffer = Nothing
                    End If

                    ' A fresh header array per chunk is needed because the queue keeps the array
                    ' reference; reusing one array would leave every queued entry pointing at the
                    ' last chunk.
                    Dim bytAGWLHeaderFrame(35) As Byte

                    ' Header layout used throughout: byte 0 port from 0, byte 4 kind letter, bytes
                    ' 8.. our callsign, bytes 18.. the remote callsign, bytes 28–31 data length
                    ' with the low byte first, data from byte 36.
                    bytAGWLHeaderFrame(0) = objConnectedCall.Port - 1
                    objASCIIEncoding.GetBytes("D", 0, 1, bytAGWLHeaderFrame, 4)
                    objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytAGWLHeaderFrame, 8)
                    objASCIIEncoding.GetBytes(objConnectedCall.Callsign, 0, objConnectedCall.Callsign.Length, bytAGWLHeaderFrame, 18)
                    Array.Copy(ComputeLengthB(bytFrame.Length), 0, bytAGWLHeaderFrame, 28, 4)

                    ' AppendBuffer grows the header array ByRef, so the variable now holds header
                    ' plus chunk, e.g. 36 + 44 = 80 bytes for the last chunk above.
                    AppendBuffer(bytAGWLHeaderFrame, bytFrame)
                    objConnectedCall.OutboundQueue.Enqueue(bytAGWLHeaderFrame)
                Loop

                ReorderConnectedCalls(objConnectedCall, intConnectionId)
            Catch
                Logs.WriteException("[ServerAGWPacket.PacketDataToSend]  " & Err.Description, True)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Queues a header-only 'd' frame behind any pending data instead of sending it, so
    ''' ProcessOutboundQueue emits it only once everything ahead of it is dequeued and
    ''' FramesOutstanding is 0.
    ''' </summary>
    Private Sub DisconnectPacketLink(intConnectionId As Integer)

        Dim objConnectedCall As Globals.ConnectedCall
        Dim bytFrame(35) As Byte

        If blnLoggedIn Then
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Try
                    ' The Try covers the entry disappearing between the Contains check and the
                    ' lookup.
                    objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                Catch
                    Exit Sub
                End Try

                bytFrame(0) = objConnectedCall.Port - 1
                objASCIIEncoding.GetBytes("d", 0, 1, bytFrame, 4)
                objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytFrame, 8)
                objASCIIEncoding.GetBytes(objConnectedCall.Callsign, 0, objConnectedCall.Callsign.Length, bytFrame, 18)
                objConnectedCall.OutboundQueue.Enqueue(bytFrame)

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
    ''' Splits a length into four bytes with the least significant byte at index 0, matching what
    ''' ComputeLengthL reads back: 300 gives {44, 1, 0, 0}, since 300 \ 256 = 1 lands at index 1 and
    ''' the remaining 44 at index 0.
    ''' </summary>
    Private Function ComputeLengthB(intLength As Integer) As Byte()

        Dim intPtr(3) As Byte
        Dim intCounter As Integer

        ' Compute the Big Endian 4 byte array for the length

        Dim intLeft = intLength

        For intCounter = 1 To 4
            ' 256 ^ n is a Double in VB, so both lines convert back with CInt; the divisor runs
            ' 16777216, 65536, 256, 1.
            Dim intTemp As Integer = intLeft \ CInt(256 ^ (4 - intCounter))
            intLeft = intLeft - CInt(intTemp * 256 ^ (4 - intCounter))
            intPtr(4 - intCounter) = intTemp
        Next

        ComputeLengthB = intPtr

    End Function

    ''' <summary>
    ''' Reads four bytes at intIndex, low byte first, into a Long so a high top byte cannot
    ''' overflow: {44, 1, 0, 0} gives 44 + 1*256 = 300. Values over 1000 are only logged; -1 is
    ''' returned when adding the 36-byte header would pass Integer.MaxValue, and OnDataIn then
    ''' discards its buffer. The 'Y' handler also uses it to read the outstanding-frame count from
    ''' data bytes 36–39.
    ''' </summary>
    Private Function ComputeLengthL(bytBuffer() As Byte, intIndex As Integer) As Integer

        Dim lngLength As Long = 0
        Dim intCounter As Integer = 0

        For intCounter = 0 To 3
            lngLength += CLng(bytBuffer(intCounter + intIndex)) * CLng(256 ^ intCounter)
        Next
        If lngLength > 1000 Then
            Logs.WriteException("AGWPE ComputeLengthL, Length: " & lngLength, True)
        End If
        If lngLength > Integer.MaxValue - 36 Then Return -1

        Return CInt(lngLength)
    End Function

    ''' <summary>
    ''' Requires bytBuffer to start with a complete frame, which OnDataIn checks first. Copies the
    ''' 36 + length bytes of that frame into bytFrame, shifts the rest to the front and shrinks the
    ''' buffer: a 100-byte buffer whose first frame has 20 data bytes leaves a 56-byte frame and 44
    ''' buffered bytes. Returns the data length.
    ''' </summary>
    Private Function ExtractBuffer(ByRef bytBuffer() As Byte, ByRef bytFrame() As Byte) As Integer

        Dim intLength As Integer

        intLength = ComputeLengthL(bytBuffer, 28)

        Dim intResidual = intLength + 36

        ReDim bytFrame(intLength + 35)
        Array.Copy(bytBuffer, 0, bytFrame, 0, intResidual)

        If intResidual < bytBuffer.Length Then
            ' Array.Copy handles an overlapping copy within one array as if through a temporary
            ' buffer, so shifting the tail down in place is sound.
            Array.Copy(bytBuffer, intResidual, bytBuffer, 0, bytBuffer.Length - intResidual)

            ReDim Preserve bytBuffer(bytBuffer.Length - intResidual - 1)
        Else
            ReDim bytBuffer(-1)
        End If

        Return intResidual - 36

    End Function

    ''' <summary>
    ''' Sends 'X' with the callsign upper-cased and trimmed at offset 8; the 'X' reply handled in
    ''' OnDataIn sets blnLoggedIn. Nothing is sent while the socket is down.
    ''' </summary>
    Private Sub AGWRegisterCallsign(strCallsign As String)

        Dim bytFrame(35) As Byte

        If objTCPPort.Connected Then
            objASCIIEncoding.GetBytes("X", 0, 1, bytFrame, 4)
            objASCIIEncoding.GetBytes(strCallsign.ToUpper.Trim, 0, strCallsign.Trim.Length, bytFrame, 8)

            Try
                objTCPPort.DataToSendB = bytFrame
            Catch
                Logs.WriteException("[AGWRegisterCallsign] " & Err.Description, True)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same layout as the 'X' frame but with kind 'x', releasing the callsign; used at Release and
    ''' after a refused registration.
    ''' </summary>
    Private Sub AGWUnRegisterCallsign(strCallsign As String)

        Dim bytFrame(35) As Byte

        If objTCPPort.Connected Then
            objASCIIEncoding.GetBytes("x", 0, 1, bytFrame, 4)
            objASCIIEncoding.GetBytes(strCallsign.ToUpper.Trim, 0, strCallsign.Trim.Length, bytFrame, 8)

            Try
                objTCPPort.DataToSendB = bytFrame
            Catch ex As Exception
                Logs.WriteException("[AGWUnRegisterCallsign] " & ex.ToString, True)
            End Try


        End If

    End Sub

    ''' <summary>
    ''' Decodes intLength bytes from intIndex through Globals.GetString; a length of 0 returns ""
    ''' without copying.
    ''' </summary>
    Private Function ExtractText(bytFrame() As Byte, intIndex As Integer, intLength As Integer) As String

        Dim bytText(intLength - 1) As Byte

        If intLength > 0 Then
            Array.Copy(bytFrame, intIndex, bytText, 0, intLength)
            Return (Globals.GetString(bytText))
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Finds the call by remote callsign and 1-based port, and also requires the local callsign to
    ''' be ours and the port enabled; those two tests do not depend on the entry, so a frame for
    ''' another local call or a disabled port never matches. On False the ByRef outputs keep the
    ''' values passed in.
    ''' </summary>
    Private Function IsValidConnection(strLocalCall As String, strRemoteCall As String, intPort As Integer, ByRef intConnectionId As Integer, ByRef strStream As String) As Boolean

        Dim objConnectedCall As Globals.ConnectedCall

        For Each objConnectedCall In cllConnectedCalls
            If objConnectedCall.Callsign = strRemoteCall And objConnectedCall.Port = intPort And
                strLocalCall = Globals.stcTNCProperties.AGWCallsign And Globals.stcPortProperties(intPort - 1).PortEnabled Then
                intConnectionId = objConnectedCall.ConnectionId
                strStream = objConnectedCall.Stream

                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Each tick, in order: possibly requests an 'R' info frame, drains every call's
    ''' TelnetConnection queue into outbound frames, sends what the frame window allows, checks
    ''' beacons and outstanding counts, nudges idle calls, then re-arms itself.
    ''' </summary>
    Private Sub TimerPollTick(sender As Object, e As Timers.ElapsedEventArgs)

        Dim bytFrame() As Byte
        Dim objConnectedCall As Globals.ConnectedCall
        Dim objTelnetData As Globals.TelnetData
        ' Initialised once at the first tick, so the first 'R' request goes out when the clock
        ' minute next changes, and then about once a minute.
        Static LastMin As Integer = Now.Minute

        tmrPoll.Enabled = False
        intTicks += 1
        ' Request Info frame

        If LastMin = Now.Minute Then
            ' no 'R' request  since last time
        Else
            LastMin = Now.Minute
            ReDim bytFrame(35)

            objASCIIEncoding.GetBytes("R", 0, 1, bytFrame, 4)
            Try
                objTCPPort.DataToSendB = bytFrame
            Catch
            End Try
        End If

        ' Process inbound queue

        For Each objConnectedCall In cllConnectedCalls
            ' Items with data are split into 'D' frames under the lock; when such an item also
            ' carries the Disconnect state, the 'd' frame is queued after its data, so the link
            ' drops only once that data is out.
            Do While objConnectedCall.TelnetConnection.queServer.Count > 0
                objTelnetData = objConnectedCall.TelnetConnection.queServer.Dequeue

                If objTelnetData.Data.Length > 0 Then ' ' data to send to TNC
                    SyncLock objConnectedCallsLock
                        PacketDataToSend(objTelnetData.Data, objTelnetData.ConnectionID)
                    End SyncLock

                    If objTelnetData.State = Globals.ELinkStates.Disconnect Then
                        DisconnectPacketLink(objTelnetData.ConnectionID)
                    End If
                Else  ' State changed
                    ' An item without data is a state change: Connected reports the call's
                    ' callsign and telnet server to the main display, and Disconnect queues a 'd'
                    ' frame.
                    Dim DD As Globals.DisplayData
                    DD.ConnectionID = objTelnetData.ConnectionID
                    Select Case objTelnetData.State
                        Case Globals.ELinkStates.Connected
                            Dim objConnectedCall2 As New Globals.ConnectedCall
                            Try
                                objConnectedCall2 = cllConnectedCalls.Item(objTelnetData.ConnectionID.ToString)
                                DD.Callsign = objConnectedCall2.Callsign
                                DD.TelnetServer = objTelnetData.TelnetServer
                                DD.StartTime = Date.UtcNow
                                Globals.queMainDisplay.Enqueue(DD)
                                Logs.IoTrace("", "New AGW connection From " & objConnectedCall2.Callsign)
                            Catch
                            End Try
                        Case Globals.ELinkStates.Disconnect
                            DisconnectPacketLink(objTelnetData.ConnectionID)
                    End Select
                End If
            Loop

        Next   ' Loop for each connected call

        ' Process outbound queues

        ProcessOutboundQueue()

        ' Time to check Beacons?

        If intTicks = 120 Then
            ' Every 120 ticks SendAGWBeacon checks each port; the per-port BeaconInterval decides
            ' whether a beacon goes out.
            intTicks = 0
            SendAGWBeacon()
        End If

        ' Every fourth tick, about 2 seconds, asks for each call's outstanding-frame count; the
        ' 'Y' replies update FramesOutstanding. The tick that resets intTicks to 0 also matches.
        If intTicks Mod 4 = 0 Then
            AGWRequestFramesOutstanding()
        End If

        Try
            For Each objConnectedCall In cllConnectedCalls
                ' A call whose telnet side has had no channel event for over 3 minutes but still
                ' has frames queued gets KeepAlive on its TelnetConnection.
                If objConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                    ' let telnet connection timeout do its thing, but sent something, just in case
                    If objConnectedCall.OutboundQueue.Count > 0 Then objConnectedCall.TelnetConnection.KeepAlive()
                End If
            Next
        Catch
        End Try

        ' Re-armed last so the next tick starts 500 ms after this one's work is finished.
        tmrPoll.Enabled = True

    End Sub

    ''' <summary>
    ''' Writes queued frames per call while FramesOutstanding is under the port's MaxFrames, raised
    ''' to at least 4: with MaxFrames 2 and 1 frame outstanding, up to 3 frames go out this tick.
    ''' Each data frame sent adds 1, and 'Y' replies lower the count as the TNC clears frames.
    ''' </summary>
    Private Sub ProcessOutboundQueue()

        Dim objConnectedCall As Globals.ConnectedCall
        Dim bytQueueData() As Byte
        Dim intFrameLimit As Integer
        Dim cllUpdated As New Collection

        SyncLock objConnectedCallsLock
            Try

                For Each objConnectedCall In cllConnectedCalls
                    intFrameLimit = Globals.stcPortProperties(objConnectedCall.Port - 1).MaxFrames

                    If intFrameLimit < 4 Then intFrameLimit = 4  ' in case max frmaes was not set to min of 4 on port setup, as it should be

                    Do While objConnectedCall.FramesOutstanding < intFrameLimit And objConnectedCall.OutboundQueue.Count > 0

                        ' All preliminary validations done - write data to TNC
                        bytQueueData = objConnectedCall.OutboundQueue.Peek
                        ' Peek before Dequeue leaves a 'd' frame at the head while data frames are
                        ' outstanding, so it is retried on later ticks after 'Y' replies bring the
                        ' count down.
                        If IsDisconnectFrame(bytQueueData) AndAlso objConnectedCall.FramesOutstanding > 0 Then Exit Do
                        objConnectedCall.OutboundQueue.Dequeue()
                        objConnectedCall.TelnetConnection.SendData(Nothing)   ' trigger lock on the telnet connection

                        If IsDisconnectFrame(bytQueueData) Then  ' disconnecting a AGW call - if still connected
                            ' disconnect frame
                            '  do not send disconnect until all data out - if it never is, hopefully 5 minute timer will clean up.
                            If objConnectedCall.FramesOutstanding = 0 Then
                                ' The earlier check guarantees FramesOutstanding is 0 here; the
                                ' 2-second sleep holds the lock and stalls this tick before
                                ' anything else is written.
                                objTCPPort.DataToSendB = bytQueueData
                                Thread.Sleep(2000)       ' give time for data to be read, as we will now close the TCP link
                            End If

                        Else ' data - not disconect

                            ' Only short printable text is shown on the monitor; every data frame
                            ' is still written below.
                            ShowOutboundToTNC(bytQueueData)
                            ' Send data through
                            objTCPPort.DataToSendB = bytQueueData

                            ' Increment frames outstanding to be acked
                            objConnectedCall.FramesOutstanding += 1
                        End If
                    Loop
                    ' Updated counts are written back after the loop because
                    ' StoreFramesOutstanding removes and re-adds entries, which must not happen
                    ' while cllConnectedCalls is being enumerated.
                    cllUpdated.Add(objConnectedCall)
                Next

                For Each objConnectedCall In cllUpdated
                    StoreFramesOutstanding(objConnectedCall)
                Next

                ' Return inside SyncLock still releases the lock.
                Return
            Catch
                Logs.WriteException("ServerAGWPacket.ProcessOutboundQueue: " & Err.Description, True)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Grows bytBuffer ByRef to its length plus bytIncoming.Length, since UBound(bytIncoming) is
    ''' Length - 1, then copies the new bytes onto the end: 36 + 44 gives 80. An empty bytIncoming
    ''' leaves the size unchanged.
    ''' </summary>
    Private Sub AppendBuffer(ByRef bytBuffer() As Byte, bytIncoming() As Byte)

        Dim intLength As Integer = bytBuffer.Length

        ReDim Preserve bytBuffer(bytBuffer.Length + UBound(bytIncoming))
        Array.Copy(bytIncoming, 0, bytBuffer, intLength, bytIncoming.Length)

    End Sub

    ''' <summary>
    ''' Sends one 'Y' query per call with port, our callsign at 8 and the remote callsign at 18; the
    ''' 'Y' reply with a matching port and remote callsign updates that call.
    ''' </summary>
    Private Sub AGWRequestFramesOutstanding()

        Dim objConnectedCall As Globals.ConnectedCall

        For Each objConnectedCall In cllConnectedCalls
            Dim bytFrame(35) As Byte

            bytFrame(0) = objConnectedCall.Port - 1
            objASCIIEncoding.GetBytes("Y", 0, 1, bytFrame, 4)
            objASCIIEncoding.GetBytes(objConnectedCall.Callsign, 0, objConnectedCall.Callsign.Length, bytFrame, 18)
            objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytFrame, 8)

            Try
                objTCPPort.DataToSendB = bytFrame
            Catch
                Logs.WriteException("[AGW AGWRequestFramesOutstanding] " & Err.Description, False)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Does nothing if either engine process is already running; otherwise starts the first of the
    ''' two executables found in AGWPath, checking the Pro one first, and blocks the caller for
    ''' about 20 seconds while it starts. AGWPath is joined to the file name directly, so it needs
    ''' its trailing separator.
    ''' </summary>
    Private Sub StartAGWPacketEngine()

        If Not Process.GetProcessesByName("Packet Engine Pro").Length = 0 OrElse
            Not Process.GetProcessesByName("AGW Packet Engine").Length = 0 Then Exit Sub

        Dim Filename As String

        Dim PEprocess As String
        If File.Exists(Globals.stcTNCProperties.AGWPath & "Packet Engine Pro.exe") Then
            Filename = Globals.stcTNCProperties.AGWPath & "Packet Engine Pro.exe"
            PEprocess = "Packet Engine Pro"
        ElseIf File.Exists(Globals.stcTNCProperties.AGWPath & "AGW Packet Engine.exe") Then
            Filename = Globals.stcTNCProperties.AGWPath & "AGW Packet Engine.exe"
            PEprocess = "AGW Packet Engine"
        Else
            Exit Sub
        End If

        Dim pi As New Process()
        Dim si As New ProcessStartInfo()

        si.WorkingDirectory = Globals.stcTNCProperties.AGWPath
        si.UseShellExecute = False
        si.WindowStyle = ProcessWindowStyle.Minimized
        si.FileName = Filename

        pi.StartInfo = si
        pi.Start()

        Globals.queTNCEvents.Enqueue("G*** Starting " & PEprocess & " ... begin 20 second startup delay.")
        Dim StartTime As DateTime = Now

        ' need to give Packet Engine Pro a chance to start.

        While Now.Subtract(StartTime).Seconds < 20
            Thread.Sleep(1000)
        End While

        Process.GetProcessesByName(PEprocess)

    End Sub

    ''' <summary>
    ''' For each enabled port with beaconing on and BeaconInterval minutes elapsed, builds a UI
    ''' frame and writes it straight to the socket, bypassing the outbound queues and frame window.
    ''' A failure on one port is logged and the loop moves on, and the timestamp changes only after
    ''' a successful write.
    ''' </summary>
    Private Sub SendAGWBeacon()

        Dim intCounter As Integer, bytPath() As Byte

        If blnLoggedIn Then

            For intCounter = 0 To Globals.stcTNCProperties.NumberOfPorts - 1
                Try
                    If Not Globals.stcPortProperties(intCounter).PortEnabled OrElse Not Globals.stcPortProperties(intCounter).EnableBeacon Then Continue For

                    If Now.Subtract(AGWLastBeacon(intCounter)).TotalMinutes >= Globals.stcPortProperties(intCounter).BeaconInterval Then
                        Dim bytFrame(35) As Byte

                        bytFrame(0) = intCounter

                        ' Without a path the frame is kind 'M' and its data is just the beacon
                        ' text; with a path it is kind 'V' and the data carries the digipeater
                        ' list first.
                        If Globals.stcPortProperties(intCounter).BeaconPath = "" Then
                            bytPath = Globals.GetBytes(Globals.stcPortProperties(intCounter).BeaconText)
                            objASCIIEncoding.GetBytes("M", 0, 1, bytFrame, 4)
                        Else
                            objASCIIEncoding.GetBytes("V", 0, 1, bytFrame, 4)

                            Dim strPath() As String = Globals.stcPortProperties(intCounter).BeaconPath.Split(",")

                            ' Data byte 0 is the digipeater count: "WIDE1-1,WIDE2-1" gives 2, then
                            ' two 10-byte slots, then the text, for 21 bytes plus the text.
                            ReDim bytPath(0)
                            bytPath(0) = strPath.Length

                            For Each strDigi In strPath
                                ' Each digipeater adds a zero-filled 10-byte slot, and its
                                ' callsign is copied to the start of that slot.
                                ReDim Preserve bytPath(bytPath.Length + 9)

                                Dim bytDigi() As Byte = Globals.GetBytes(strDigi.Trim)

                                Array.Copy(bytDigi, 0, bytPath, bytPath.Length - 10, bytDigi.Length)
                            Next

                            AppendBuffer(bytPath, Globals.GetBytes(Globals.stcPortProperties(intCounter).BeaconText))
                        End If
                        objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytFrame, 8)
                        objASCIIEncoding.GetBytes(Globals.stcPortProperties(intCounter).BeaconDestination, 0, Globals.stcPortProperties(intCounter).BeaconDestination.Length, bytFrame, 18)
                        ' The length field covers the whole data part, path and text together.
                        Array.Copy(ComputeLengthB(bytPath.Length), 0, bytFrame, 28, 4)

                        AppendBuffer(bytFrame, bytPath)
                        ' UI Frames are sent immediately
                        Try
                            objTCPPort.DataToSendB = bytFrame
                            AGWLastBeacon(intCounter) = Now
                            Globals.queTNCEvents.Enqueue("G*** AGWPE Beacon port " & (intCounter + 1).ToString & " @ " & Format(Date.UtcNow, "HH:mm"))
                        Catch
                            Logs.WriteException("[SendAGWBeacon] :" & Err.Number.ToString & "/" & Err.Description, True)

                        End Try
                    End If
                Catch ex As Exception
                    Logs.WriteException("[AGW SendAGWBeacon] Error with Port " & intCounter.ToString & vbCr & ex.ToString, True)
                End Try
            Next
        End If

    End Sub

    ''' <summary>
    ''' Shows inbound data on the monitor only when, after removing CRs, it is 1 to 59 characters
    ''' and every character lies between space and '~'; anything else is skipped whole. The event is
    ''' tagged "X[id]".
    ''' </summary>
    Private Sub ShowInboundFromTNC(bytData() As Byte, intConnectionId As Integer)

        Dim strData As String = Globals.GetString(bytData).Replace(vbCr, "")

        If (strData.Length = 0) Or (strData.Length >= 60) Then Exit Sub

        For Each chrData In strData
            If (Not (chrData > "~"c Or chrData < " "c)) Or chrData = ControlChars.Cr Then Continue For

            Exit Sub
        Next

        Globals.queTNCEvents.Enqueue("X[" & intConnectionId & "] " & strData)

    End Sub

    ''' <summary>
    ''' Uses the same printable-text filter on the frame's data from byte 36, allowing up to 60
    ''' characters, and finds the connection id by the remote callsign at byte 18. The first call
    ''' with that callsign wins, and no match means nothing is shown.
    ''' </summary>
    Private Sub ShowOutboundToTNC(bytFrame() As Byte)

        Dim objConnectedCall As Globals.ConnectedCall
        Dim strCallsign As String = Globals.GetString(bytFrame, 18)
        Dim strData As String = Globals.GetString(bytFrame, 36).Replace(vbCr, "")

        If (strData.Length = 0) Or (strData.Length > 60) Then Exit Sub

        For Each chrData In strData
            If (Not (chrData > "~"c Or chrData < " "c)) Or chrData = ControlChars.Cr Then Continue For

            Exit Sub
        Next

        Dim intConnectionId As Integer = -1

        For Each objConnectedCall In cllConnectedCalls
            If strCallsign = objConnectedCall.Callsign Then
                intConnectionId = objConnectedCall.ConnectionId
                Exit For
            End If
        Next

        If intConnectionId <> -1 Then Globals.queTNCEvents.Enqueue("B[" & intConnectionId & "] " & strData)

    End Sub

    ''' <summary>
    ''' Appends each arriving chunk to bytDataBuffer and processes every complete frame in it; a
    ''' partial frame stays buffered for the next event. A length field that ComputeLengthL rejects
    ''' empties the buffer, since no later frame boundary can be found.
    ''' </summary>
    Private Sub objTCPPort_OnDataIn(sender As Object, e As IpportDataInEventArgs) Handles objTCPPort.OnDataIn
        ' Receive data from AGWMON and process it as it comes in

        Dim intLength As Integer
        Dim bytFrame() As Byte = {}

        Try

            If IsNothing(e.TextB) Then Exit Sub

            AppendBuffer(bytDataBuffer, e.TextB)

            ' Fewer than 36 bytes means the length field is not yet available.
            If UBound(bytDataBuffer) < 35 Then Exit Sub

            intLength = ComputeLengthL(bytDataBuffer, 28)
            If intLength < 0 Then
                ReDim bytDataBuffer(-1)
                Exit Sub
            End If

            ' UBound >= 35 + length is the same as Length >= 36 + length, i.e. the whole frame has
            ' arrived.
            While UBound(bytDataBuffer) >= (35 + intLength)

                ' intLength is now the data length of the extracted frame, which the cases below
                ' use to size and read its data.
                intLength = ExtractBuffer(bytDataBuffer, bytFrame)    ' Result length is the number of data bytes in the returned frame

                ' The kind letter at byte 4 selects the handler; unmatched kinds are consumed and
                ' ignored.
                Select Case Chr(bytFrame(4))

                    Case "R" ' Info Frame response to R request
                        ' the board Id is offset by 1 - 0 based instead of 1 based - subtract one when converting to port
                        '   in code here.
                        Globals.dttTNCTimestamp = Now
                        ' Major and minor version come from data bytes 36–37 and 40–41, each read
                        ' low byte first.
                        strVersion = CStr(bytFrame(36) + 256 * bytFrame(37))
                        strVersion &= "." & CStr(bytFrame(40) + 256 * bytFrame(41))
                        blnPingReply = True

                    Case "X"  ' register response to X request
                        Dim strCallsign As String = Globals.GetString(bytFrame, 8)

                        ' Data byte 1 marks an accepted registration; any other value sends 'x'
                        ' for the callsign and leaves login off.
                        If bytFrame(36) = 1 Then
                            blnLoggedIn = True
                        Else
                            AGWUnRegisterCallsign(Globals.stcTNCProperties.AGWCallsign) ' Try twice for I cannot figure out how it is logged in.
                            blnLoggedIn = False
                        End If

                    Case "C"  ' Connect received
                        ' In inbound frames the caller's callsign is at byte 8 and ours at byte
                        ' 18, the reverse of the frames this class sends.
                        Dim intPort As Integer = bytFrame(0) + 1           ' PORT is returned one lower than SOLRITRA Relay 
                        Dim strResponderCallsign As String = Globals.GetString(bytFrame, 8)
                        Dim strInitiatorCallsign As String = Globals.GetString(bytFrame, 18)
                        Dim strText As String = ExtractText(bytFrame, 36, intLength)

                        ' Only 'C' frames whose text contains "*** CONNECTED To" are treated as
                        ' new connections.
                        If strText.IndexOf("*** CONNECTED To") = -1 Then Exit Select

                        If cllConnectedCalls.Count = 0 Then Globals.queTNCEvents.Enqueue("CLEAR")

                        ' The port's SignOn text goes out before any of the checks below, so
                        ' refused callers also receive it.
                        SendImmediateMessage(intPort, strResponderCallsign, Globals.stcPortProperties(intPort - 1).SignOn)

                        Dim objCMSInfo As WinlinkInterop.Enumerations.CMSInfo
                        ' Slot n holds the id of the call using stream n on this port; since ids
                        ' are port*10 + stream with ports from 1, an id is never 0, so a 0 slot is
                        ' free. With streams A and B in use on port 1, the new call gets id 12,
                        ' stream "C".
                        Dim intStreamIds(9) As Integer
                        Dim intStreamsInUse As Integer = 0
                        Dim intNewConnectionId As Integer
                        Dim objConnectedCall As Globals.ConnectedCall

                        ' Find the streams in use on this port
                        For Each objConnectedCall In cllConnectedCalls
                            If objConnectedCall.Port = intPort Then
                                intStreamIds(objConnectedCall.ConnectionId Mod 10) = objConnectedCall.ConnectionId
                                intStreamsInUse += 1
                            End If
                        Next

                        ' Take the first free stream
                        For intStream As Integer = 1 To Globals.stcPortProperties(intPort - 1).MaxStreams
                            If intStreamIds(intStream - 1) = 0 Then
                                intNewConnectionId = intPort * 10 + (intStream - 1)
                                Exit For
                            End If
                        Next

                        ' A CMS result of Nothing with the relay option off makes the handler send
                        ' a notice, wait 3 seconds so it can go out, then send 'd'.
                        objCMSInfo = Globals.objWL2KInterop.CMSAvailable(True, 6, "")

                        If objCMSInfo Is Nothing AndAlso Not Globals.stcSiteProperties.UseSOLRITRARelay Then
                            Dim strMessage As String = "No CMS site is available - disconnecting."
                            Globals.queTCPEvents.Enqueue("CLEAR")
                            Globals.queTCPEvents.Enqueue("R*** No CMS site found")
                            Globals.queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                            SendImmediateMessage(intPort, strResponderCallsign, strMessage)
                            Thread.Sleep(3000)
                            RejectConnection(strResponderCallsign, intPort)
                            Exit Select
                        End If

                        ' And binds before Or, so the call is refused when the port is disabled,
                        ' or when it was addressed to our callsign and all MaxStreams streams are
                        ' busy.
                        If Globals.stcTNCProperties.AGWCallsign = strInitiatorCallsign And intStreamsInUse >= Globals.stcPortProperties(intPort - 1).MaxStreams Or Not Globals.stcPortProperties(intPort - 1).PortEnabled Then
                            Dim strMessage As String = Globals.stcTNCProperties.AGWCallsign & " cannot accept connections at this time"
                            SendImmediateMessage(intPort, strResponderCallsign, strMessage)
                            Thread.Sleep(3000)
                            RejectConnection(strResponderCallsign, intPort)
                            Exit Select
                        End If

                        ' Connects addressed to any other callsign go no further.
                        If Globals.stcTNCProperties.AGWCallsign <> strInitiatorCallsign Then Exit Select

                        If objCMSInfo Is Nothing AndAlso Not Globals.stcSiteProperties.UseSOLRITRARelay Then
                            SendImmediateMessage(intPort, strResponderCallsign, "No CMS site is available - disconnecting.")
                            Globals.queTCPEvents.Enqueue("CLEAR")
                            Globals.queTCPEvents.Enqueue("R*** No CMS site found")
                            Globals.queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                            Thread.Sleep(3000)

                            Try
                                Dim bytDisconnect(35) As Byte

                                bytDisconnect(0) = intPort - 1
                                objASCIIEncoding.GetBytes("d", 0, 1, bytDisconnect, 4)
                                objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytDisconnect, 8)
                                objASCIIEncoding.GetBytes(strResponderCallsign, 0, strResponderCallsign.Length, bytDisconnect, 18)

                                objTCPPort.DataToSendB = bytDisconnect
                            Catch
                                Logs.WriteException("[ServerAGWPacket.objTCPPort.OnDataIn] " & Err.Description, True)
                            End Try
                            Exit Select
                        End If

                        If Not Globals.stcSiteProperties.UseSOLRITRARelay AndAlso cllConnectedCalls.Count = 0 AndAlso TelnetConnection.Connections = 0 AndAlso objCMSInfo Is Nothing Then
                            Globals.queTCPEvents.Enqueue("CLEAR")
                            Globals.queTCPEvents.Enqueue("R*** No CMS site found")
                            Globals.queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                            SendImmediateMessage(intPort, strResponderCallsign, "No CMS connection available - disconnecting.")
                            Thread.Sleep(3000)
                            RejectConnection(strResponderCallsign, intPort)
                            Exit Sub
                        End If

                        ' Counts accepted connections per port.
                        Globals.stcPortProperties(intPort - 1).ConnectsDay += 1
                        strText = strText.Replace(vbCr, "")

                        Dim objNewCall As Globals.ConnectedCall

                        SyncLock objConnectedCallsLock
                            ' The new entry is filled and added under the lock; Stream is the
                            ' letter for id mod 10, and the outbound queue is a synchronized
                            ' wrapper because frames are enqueued on the timer path and cleared
                            ' from the socket events.
                            objNewCall.Callsign = strResponderCallsign
                            objNewCall.FramesOutstanding = 0
                            objNewCall.Port = intPort
                            objNewCall.Stream = "ABCDEFGHIJ".Substring(intNewConnectionId Mod 10, 1)
                            objNewCall.ConnectionId = intNewConnectionId

                            If cllConnectedCalls.Count = 0 Then Globals.objWL2KInterop.CMSAvailable(True, 6, "")

                            objNewCall.TelnetConnection = New TelnetConnection(objNewCall.Callsign, objNewCall.ConnectionId, False)
                            objNewCall.OutboundQueue = Queue.Synchronized(New Queue)
                            cllConnectedCalls.Add(objNewCall, objNewCall.ConnectionId.ToString)
                        End SyncLock

                        ' Reports the connect text with the new connection id as a "P[id]" event.
                        Globals.queTNCEvents.Enqueue("P[" & intNewConnectionId & "] " & strText.Replace(vbCr, "") & " " & Globals.TimestampEx)

                        Dim DD As Globals.DisplayData
                        DD.ConnectionID = objNewCall.ConnectionId
                        DD.Callsign = objNewCall.Callsign
                        DD.TelnetServer = "connecting..."
                        DD.StartTime = Date.UtcNow
                        Globals.queMainDisplay.Enqueue(DD)

                        objNewCall.TelnetConnection.Logon("Packer:AGWlogon")

                    ' Data for a known call is shown on the monitor and handed to its
                    ' TelnetConnection; frames that match no call are dropped.
                    Case "D"  ' Data frame
                        Dim intPort As Integer = bytFrame(0) + 1           ' PORT is returned one lower than SOLRITRA Relay 
                        Dim strResponderCallsign As String = Globals.GetString(bytFrame, 8)
                        Dim strInitiatorCallsign As String = Globals.GetString(bytFrame, 18)
                        Dim intConnectionId As Integer
                        Dim strStream As String = ""

                        If IsValidConnection(strInitiatorCallsign, strResponderCallsign, intPort, intConnectionId, strStream) Then
                            Dim objConnectedCall As Globals.ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                            Dim bytData(intLength - 1) As Byte

                            Array.Copy(bytFrame, 36, bytData, 0, intLength)
                            ShowInboundFromTNC(bytData, intConnectionId)

                            If Not IsNothing(objConnectedCall.TelnetConnection) Then

                                SyncLock objConnectedCallsLock
                                    objConnectedCall.TelnetConnection.SendData(bytData)

                                    ReorderConnectedCalls(objConnectedCall, intConnectionId)
                                End SyncLock

                            Else
                                Logs.WriteException("ServerAGWPacket, Data Received on port " & intPort.ToString & " but objConnectedCalls.TelnetConnection is Nothing", True)
                                ' A call without a TelnetConnection cannot take data, so a 'd'
                                ' frame is queued for it.
                                DisconnectPacketLink(intConnectionId)
                            End If

                        End If

                    ' Removes the call after a disconnect from the far end: queued frames are
                    ' discarded, the display is sent DisplayData with the negated id, and the
                    ' TelnetConnection is closed.
                    Case "d"  ' Disconnect received
                        Dim intPort As Integer = bytFrame(0) + 1           ' PORT is returned one lower than SOLRITRA Relay 
                        Dim strResponderCallsign As String = Globals.GetString(bytFrame, 8)
                        Dim strInitiatorCallsign As String = Globals.GetString(bytFrame, 18)
                        Dim strText As String = ExtractText(bytFrame, 36, intLength)
                        Dim intConnectionId As Integer
                        Dim strStream As String = ""

                        If Not IsValidConnection(strInitiatorCallsign, strResponderCallsign, intPort, intConnectionId, strStream) Then Exit Select

                        Globals.queTNCEvents.Enqueue("P[" & intConnectionId & "] " & strText.Replace(vbCr, "") & " " & Globals.TimestampEx)

                        Dim DD As Globals.DisplayData
                        Dim DDClear As Globals.DisplayData

                        SyncLock objConnectedCallsLock
                            Dim objConnectedCall As Globals.ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                            ' Cleared so no queued frames outlive the removed entry.
                            objConnectedCall.OutboundQueue.Clear()
                            DD.ConnectionID = -objConnectedCall.ConnectionId
                            Globals.queMainDisplay.Enqueue(DD)
                            cllConnectedCalls.Remove(intConnectionId.ToString)

                            Try
                                objConnectedCall.TelnetConnection.Close()
                            Catch
                            End Try

                            Try
                                objConnectedCall.TelnetConnection = Nothing
                            Catch
                            End Try

                            DD.ConnectionID = -objConnectedCall.ConnectionId
                            Globals.queMainDisplay.Enqueue(DDClear)
                            Globals.queMainDisplay.Enqueue(DDClear)
                        End SyncLock

                    ' Sets the call's FramesOutstanding from data bytes 36–39 for the entry
                    ' matching port and remote callsign; Exit For follows immediately because
                    ' StoreFramesOutstanding has just removed and re-added the entry.
                    Case "Y"  ' Frames outstanding response to Y request
                        Dim intPort As Integer = bytFrame(0) + 1           ' PORT is returned one lower than SOLRITRA Relay 
                        Dim strCallsign As String = Globals.GetString(bytFrame, 18)
                        Dim strLocalCallsign As String = Globals.GetString(bytFrame, 8)
                        Dim objConnectedCall As Globals.ConnectedCall

                        SyncLock objConnectedCallsLock
                            For Each objConnectedCall In cllConnectedCalls
                                If objConnectedCall.Port = intPort And objConnectedCall.Callsign = strCallsign Then
                                    objConnectedCall.FramesOutstanding = ComputeLengthL(bytFrame, 36)
                                    ReorderConnectedCalls(objConnectedCall, objConnectedCall.ConnectionId)
                                    StoreFramesOutstanding(objConnectedCall)
                                    Exit For
                                End If
                            Next
                        End SyncLock
                End Select

                ' After each frame the next header must be complete before its length is read;
                ' otherwise the loop waits for more data.
                If UBound(bytDataBuffer) < 35 Then Exit While

                intLength = ComputeLengthL(bytDataBuffer, 28)
                If intLength < 0 Then
                    ReDim bytDataBuffer(-1)
                    Exit While
                End If
            End While

        Catch
            Logs.WriteException("[AGW OnDataIn] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clearing login stops the sending methods that check blnLoggedIn; within this class only
    ''' Initialize connects again.
    ''' </summary>
    Private Sub objTCPPort_OnDisconnected(sender As Object, e As IpportDisconnectedEventArgs) Handles objTCPPort.OnDisconnected

        blnLoggedIn = False

    End Sub

    ''' <summary>
    ''' When AGWID is set, sends a 'P' frame with 510 data bytes: the ID at data offset 0 (frame
    ''' byte 36) and the password at data offset 255 (frame byte 291), 546 bytes in all; then
    ''' registers the callsign.
    ''' </summary>
    Private Sub objTCPPort_OnReadyToSend(sender As Object, e As IpportReadyToSendEventArgs) Handles objTCPPort.OnReadyToSend

        Try
            If Not Globals.stcTNCProperties.AGWID = "" Then  ' Login to AGWPE
                Dim bytFrame(545) As Byte

                objASCIIEncoding.GetBytes("P", 0, 1, bytFrame, 4)
                Array.Copy(ComputeLengthB(510), 0, bytFrame, 28, 4)
                objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWID, 0, Globals.stcTNCProperties.AGWID.Length, bytFrame, 36)
                objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWPassword, 0, Globals.stcTNCProperties.AGWPassword.Length, bytFrame, 291)

                objTCPPort.DataToSendB = bytFrame
            End If

            AGWRegisterCallsign(Globals.stcTNCProperties.AGWCallsign)

        Catch
            Logs.WriteException("[AGW Initialize]1: " & Err.Number.ToString & "/" & Err.Description, False)

        End Try

    End Sub

    ''' <summary>
    ''' Writes a 'd' frame straight to the socket, bypassing the outbound queue, so a refused caller
    ''' is dropped at once; nothing is sent while logged out.
    ''' </summary>
    Private Sub RejectConnection(strCallsign As String, intPort As Integer)

        If blnLoggedIn Then

            Try
                Dim bytFrame(35) As Byte

                bytFrame(0) = intPort - 1
                objASCIIEncoding.GetBytes("d", 0, 1, bytFrame, 4)
                objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytFrame, 8)
                objASCIIEncoding.GetBytes(strCallsign, 0, strCallsign.Length, bytFrame, 18)

                objTCPPort.DataToSendB = bytFrame

            Catch ex As Exception
                Logs.WriteException("[AGW RejectConnection]  " & ex.ToString, True)
            End Try
        End If

    End Sub

    Private Sub ReorderConnectedCalls(objConnectedCall As Globals.ConnectedCall, intConnectionId As Integer)
        ' maybe not needed
    End Sub

    ''' <summary>
    ''' Copies the count onto the stored entry, then removes and re-adds it under the same key so
    ''' the collection holds the new value; lookups by id keep working, though the entry moves to
    ''' the end of the enumeration order.
    ''' </summary>
    Private Sub StoreFramesOutstanding(objConnectedCall As Globals.ConnectedCall)

        Dim strKey As String = objConnectedCall.ConnectionId.ToString

        If cllConnectedCalls.Contains(strKey) Then
            Dim objStored As Globals.ConnectedCall = cllConnectedCalls.Item(strKey)
            objStored.FramesOutstanding = objConnectedCall.FramesOutstanding
            cllConnectedCalls.Remove(strKey)
            cllConnectedCalls.Add(objStored, strKey)
        End If

    End Sub

    ''' <summary>
    ''' Byte 4 holding &amp;H64, the letter 'd', marks a disconnect frame; an array too short or
    ''' Nothing returns False through the Catch.
    ''' </summary>
    Private Function IsDisconnectFrame(bytFrame() As Byte) As Boolean

        Try

            If bytFrame(4) = &H64 Then Return True

        Catch
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds one 'D' frame carrying the message plus CR and writes it straight to the socket,
    ''' outside the outbound queue and the frame window; an empty message sends nothing.
    ''' </summary>
    Private Sub SendImmediateMessage(intPort As Integer, strCallsign As String, strMessage As String)

        Try
            If strMessage = "" Then Exit Sub

            Dim bytFrame(35) As Byte

            bytFrame(0) = intPort - 1
            objASCIIEncoding.GetBytes("D", 0, 1, bytFrame, 4)
            objASCIIEncoding.GetBytes(Globals.stcTNCProperties.AGWCallsign, 0, Globals.stcTNCProperties.AGWCallsign.Length, bytFrame, 8)
            objASCIIEncoding.GetBytes(strCallsign, 0, strCallsign.Length, bytFrame, 18)

            Dim bytData() As Byte = Globals.GetBytes(strMessage & vbCr)

            Array.Copy(ComputeLengthB(bytData.Length), 0, bytFrame, 28, 4)
            ' 32-35 are left at 0
            AppendBuffer(bytFrame, bytData)
            objTCPPort.DataToSendB = bytFrame
        Catch
            Logs.WriteException("ServerAGWPacket.SendImmediateMessage: " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' This driver handles no Windows messages.
    ''' </summary>
    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage

    End Sub

End Class

#End Region
