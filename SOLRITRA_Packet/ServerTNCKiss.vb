Option Compare Text

Imports System.IO.Ports
Imports TNCKissInterface

''' <summary>
''' Bridges AX.25 connections on a KISS modem to per-connection telnet sessions: the library's event
''' handlers only queue events, and a one-shot poll timer drains those queues, moves traffic in both
''' directions and keeps idle sessions alive. Initialize must succeed before polling starts, and
''' Release stops the timer before it tears down the channels and the port.
''' </summary>
Public Class ServerTNCKiss
    Implements ITNCDriver

    Private strStatusReply As String
    Private blnStopPolling As Boolean = False
    Private blnLogInitialization As Boolean
    Private strTNCKissVersion As String
    Private strKissStart() As String
    Private strEscapeChars As String = ""
    Private strEscapeBytes As String = ""
    Private bytExitKiss() As Byte = {&HC0, &HFF, &HC0}
    Private bytKantronicsExitHost() As Byte = {&HC0, &H71, &HC0}
    Private bytTimewaveExitHost() As Byte = {&H1, &H4F, &H48, &H4F, &H4E, &H17}
    Private bytPTCExitHost() As Byte = {&HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30, &H54, &HFA}
    Private bytKenwoodExitConv() As Byte = {&H3, &H3, &H3}
    ''' <summary>
    ''' Filled by ConnectionEventHandler and drained by ConnectionCheck on each poll, so connection
    ''' state changes are handled on the poll path rather than inside the library's callback.
    ''' </summary>
    Private tncConQ As Queue = Queue.Synchronized(New Queue)
    ''' <summary>
    ''' Filled by IndicationEventHandler and drained by DataCheck on each poll.
    ''' </summary>
    Private tncDataQ As Queue = Queue.Synchronized(New Queue)
    Private blnBeacon As Boolean = False
    Private blnInScript As Boolean
    Private blnClosed As Boolean
    Private blnFullDuplex As Boolean = False
    Private blnExitKiss As Boolean = True
    Private intBeaconTime As Integer = 0
    Private intConnectScriptPtr As Integer = -1
    Private intBytesSentCount As Integer
    ''' <summary>
    ''' Connection slots per KISS channel. ConnectionCheck and DataCheck split a slot index with the
    ''' literal 10 (index \ 10 for the channel, index Mod 10 for the stream), so they rely on this
    ''' value being 10.
    ''' </summary>
    Private intMaxUsers As Integer = 10
    Private intMaxChannels As Integer = 16
    Private intConnectionCount As Integer = 0
    ''' <summary>
    ''' Counts the connection objects that Initialize pre-creates: 10 per enabled channel, so two
    ''' enabled channels give 20.
    ''' </summary>
    Public intMaxConn As Integer = 0
    Private objComPort As COMPort
    Private objSerial As SerialPort
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 17 entries (0..16), indexed by zero-based KISS
    ''' port number.
    ''' </summary>
    Private objTNCChannelInfo(intMaxChannels) As ChannelInfo
    Private objCOMLock As Object = New Object
    Private objPollTimerLock As Object = New Object
    ''' <summary>
    ''' Flat slot table of 161 entries (upper bound 10*16 = 160). Slot index = user + port *
    ''' intMaxUsers, so port 2, user 3 is slot 23. The ConnectionID shown to the user is slot + 10,
    ''' which gives 33 here.
    ''' </summary>
    Private objConnect() As ConnectionInfo = New ConnectionInfo(intMaxUsers * intMaxChannels) {}
    Private objConnectionParamBuf As Connection.ConnectionParameterBuf
    Private tmrPoll As Timers.Timer
    Private objKissInitialize As PacketKissInitializers

    Public Sub New()
        tmrPoll = New Timers.Timer()
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        ' AutoReset is off, so each Elapsed fires once; OnPoll re-enables the timer at its end,
        ' and two polls can never overlap.
        tmrPoll.AutoReset = False
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll
    End Sub

    Private Sub ClosePollTimer()
        ' Setting the stop flag before taking the lock makes an OnPoll that is already running
        ' skip its re-arm at the end.
        blnStopPolling = True
        SyncLock objPollTimerLock
            If tmrPoll IsNot Nothing Then
                Dim tmr As Timers.Timer = tmrPoll
                ' Clearing the field first makes any late Elapsed from this timer fail OnPoll's
                ' ReferenceEquals check. The constructor is the only place a timer is created, so
                ' once this runs, a later Initialize finds no timer and returns False.
                tmrPoll = Nothing

                Try
                    RemoveHandler tmr.Elapsed, AddressOf OnPoll
                Catch
                End Try

                Try
                    tmr.Stop()  ' Make sure the timer stops
                Catch

                End Try
                Try
                    tmr.Dispose()
                Catch

                End Try
            End If
        End SyncLock
    End Sub

    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize

        ' Keeps any poll in progress from re-arming while the channels are rebuilt. Polling
        ' resumes only at the end of a successful initialization.
        blnStopPolling = True
        blnClosed = False
        blnLogInitialization = stcTNCProperties.LogInitialization

        objKissInitialize = New PacketKissInitializers()
        queTNCEvents.Enqueue("G*** Initializing " & stcTNCProperties.TNCType & " - Please standby...")

        ' Everything from driver start-up to connection creation runs under the COM lock, which
        ' Release also takes, so the two cannot interleave.
        SyncLock objCOMLock  'Prevent two threads from accessing the COM port simultaneously

            If objKissInitialize.Initialize() = False Then
                queTNCEvents.Enqueue("R*** KISS initialization failed: " & objKissInitialize.strErrorDescription)
                Return False
            End If

            If Not InitializeKISSDriver() Then
                If blnLogInitialization Then WriteTNCEvents("/// ax.25 driver init failed")
                Return False
            End If

            For intPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1 'Iterate over all KISS channels

                objTNCChannelInfo(intPort) = New ChannelInfo()

                If stcPortProperties(intPort).PortEnabled Then
                    objTNCChannelInfo(intPort).objTNCChannel = objComPort.CreateChannel(intPort)

                    'Set escape chars 
                    objComPort.escapedCharList = objKissInitialize.objInitParameter.strEscapeChars
                    objComPort.SetEscapedCharsList(objKissInitialize.objInitParameter.strEscapeBytes)

                    'Open the DataLinkProvider for this KISS channel.
                    Try
                        objTNCChannelInfo(intPort).objDLProvider = objTNCChannelInfo(intPort).objTNCChannel.CreateProvider(stcPortProperties(intPort).Callsign)
                    Catch ex As Exception
                        Dim strError As String
                        ' The provider's exception text tells an invalid callsign apart from other
                        ' failures. Any failure aborts the whole initialization, and later
                        ' channels are left unbuilt.
                        If ex.Message.StartsWith("Bad callsign supplied:") Then
                            strError = "KISS channel " & (intPort + 1).ToString() & " has an invalid callsign: " & stcPortProperties(intPort).Callsign
                        Else
                            strError = "KISS channel " & (intPort + 1).ToString() & " failed to create the AX.25 provider"
                        End If
                        queTNCEvents.Enqueue("R*** " & strError)
                        WriteException("[ServerTNCKissInterface.Initialize] " & strError & " (" & ex.ToString() & ")", False)
                        Return False
                    End Try

                    'Set some Channel properties

                    'This is used to enable digipeating on this KISS channel.
                    objTNCChannelInfo(intPort).objDLProvider.digipeatEnable = stcPortProperties(intPort).EnableDigipeat

                    ' Each beacon setting is checked on its own. A valid setting is copied to the
                    ' provider even when another one is bad, but beaconing is switched on only
                    ' when all four are valid and the port asks for it.
                    Dim blnEnableBeacon As Boolean = stcPortProperties(intPort).EnableBeacon
                    Dim blnIntervalOK As Boolean = ValidateBeaconInterval(stcPortProperties(intPort).BeaconInterval)
                    Dim blnTextOK As Boolean = ValidateBeaconMessage(stcPortProperties(intPort).BeaconText)
                    Dim blnDestinationOK As Boolean = ValidateBeaconDestination(stcPortProperties(intPort).BeaconDestination)
                    Dim blnPathOK As Boolean = ValidateBeaconPath(stcPortProperties(intPort).BeaconPath)

                    'Write beacon setup info to Log
                    Dim sbBuffer As New Text.StringBuilder("/// Beacon Setup:" & vbCrLf)
                    sbBuffer.Append("    Enable: " & stcPortProperties(intPort).EnableBeacon.ToString & vbCrLf)

                    If blnEnableBeacon Then
                        sbBuffer.Append("    Interval: " & stcPortProperties(intPort).BeaconInterval.ToString)
                        If blnIntervalOK Then
                            objTNCChannelInfo(intPort).objDLProvider.beaconTime = stcPortProperties(intPort).BeaconInterval
                            sbBuffer.Append(vbCrLf)
                        Else
                            sbBuffer.Append(" (BAD VALUE)" & vbCrLf)
                        End If
                        sbBuffer.Append("    Message: " & stcPortProperties(intPort).BeaconText)
                        If blnTextOK Then
                            objTNCChannelInfo(intPort).objDLProvider.beaconText = stcPortProperties(intPort).BeaconText
                            sbBuffer.Append(vbCrLf)
                        Else
                            sbBuffer.Append(" (BAD VALUE)" & vbCrLf)
                        End If
                        sbBuffer.Append("    Dest: " & stcPortProperties(intPort).BeaconDestination)
                        If blnDestinationOK Then
                            objTNCChannelInfo(intPort).objDLProvider.beaconDestination = stcPortProperties(intPort).BeaconDestination
                            sbBuffer.Append(vbCrLf)
                        Else
                            sbBuffer.Append(" (BAD VALUE)" & vbCrLf)
                        End If
                        sbBuffer.Append("    Path: " & stcPortProperties(intPort).BeaconPath)
                        If blnPathOK Then
                            ' GetBeaconPath is called with index 0 and index 1 to fill the two
                            ' relay hops.
                            objTNCChannelInfo(intPort).objDLProvider.beaconRelay1 = GetBeaconPath(stcPortProperties(intPort).BeaconPath, 0)
                            objTNCChannelInfo(intPort).objDLProvider.beaconRelay2 = GetBeaconPath(stcPortProperties(intPort).BeaconPath, 1)
                            sbBuffer.Append(vbCrLf)
                        Else
                            sbBuffer.Append(" (BAD VALUE)" & vbCrLf)
                        End If
                    End If

                    If blnEnableBeacon And blnIntervalOK And blnTextOK And blnDestinationOK And blnPathOK Then
                        objTNCChannelInfo(intPort).objDLProvider.beaconEnable = True
                    Else
                        objTNCChannelInfo(intPort).objDLProvider.beaconEnable = False
                        sbBuffer.Append("    [Beacon NOT eabled]" & vbCrLf)
                    End If

                    WriteTNCEvents(sbBuffer.ToString())

                    'Set the connection parameters to be used when creating a connection on this KISS channel.
                    objConnectionParamBuf = New Connection.ConnectionParameterBuf()
                    ' The configured ACK timer and poll threshold are in seconds and are scaled to
                    ' milliseconds, so 3 becomes 3000.
                    objConnectionParamBuf.ackTimer = 1000 * objKissInitialize.objInitParameter.intACKTimer
                    objConnectionParamBuf.maxRetry = objKissInitialize.objInitParameter.intMaxRetry
                    objConnectionParamBuf.maxIFrame = objKissInitialize.objInitParameter.intMaxFrameSize
                    objConnectionParamBuf.maxWindowSize = objKissInitialize.objInitParameter.intMaxFrames
                    objConnectionParamBuf.pollThresh = 1000 * objKissInitialize.objInitParameter.intPollThresh
                    objConnectionParamBuf.useIPoll = objKissInitialize.objInitParameter.blnPacketIPoll
                    objConnectionParamBuf.useAckMode = objKissInitialize.objInitParameter.blnPacketACKMODE

                    'Set channel TX timing parameters
                    If objKissInitialize.objInitParameter.intPersistance > 0 Then
                        objTNCChannelInfo(intPort).objTNCChannel.SetPersistence(objKissInitialize.objInitParameter.intPersistance)
                    End If
                    If objKissInitialize.objInitParameter.intSlottime > 0 Then
                        objTNCChannelInfo(intPort).objTNCChannel.SetSlotTime(objKissInitialize.objInitParameter.intSlottime)
                    End If
                    If objKissInitialize.objInitParameter.intTXDelay > 0 Then
                        objTNCChannelInfo(intPort).objTNCChannel.SetTXDelay(objKissInitialize.objInitParameter.intTXDelay)
                    End If
                    If objKissInitialize.objInitParameter.blnFullDuplex Then 'Set channel as FullDuplex
                        objTNCChannelInfo(intPort).objTNCChannel.SetTXFullDuplex(objKissInitialize.objInitParameter.blnFullDuplex)
                    End If

                    ' Packet monitoring is on only when initialization logging is enabled.
                    objTNCChannelInfo(intPort).objTNCChannel.packetMonitorEnable = 0
                    If stcTNCProperties.LogInitialization Then
                        objTNCChannelInfo(intPort).objTNCChannel.packetMonitorEnable = 1
                    End If

                    ' All 10 connections per enabled channel are created up front. Their
                    ' connectionID is the flat slot index, which comes back in the events and is
                    ' used to find the slot again. Slots of disabled channels stay Nothing.
                    For intX As Integer = 0 To intMaxUsers - 1
                        'Pre-create maximum users for each channel
                        objConnect(intX + intPort * intMaxUsers) = New ConnectionInfo()
                        objConnect(intX + intPort * intMaxUsers).tncConnection = objTNCChannelInfo(intPort).objDLProvider.CreateConnection(objConnectionParamBuf)
                        objConnect(intX + intPort * intMaxUsers).tncConnection.connectionID = intX + intPort * intMaxUsers
                        intMaxConn += 1

                        ' Both handlers are attached to every pre-created connection, so all state
                        ' and data events reach the two queues.
                        AddHandler objConnect(intX + intPort * intMaxUsers).tncConnection.registerStateHandlers.ReportConnectionEvents, AddressOf ConnectionEventHandler
                        AddHandler objConnect(intX + intPort * intMaxUsers).tncConnection.registerIndicationHandlers.ReportIndicationEvents, AddressOf IndicationEventHandler
                    Next

                    queTNCEvents.Enqueue("G*** Initialized Channel:" & (intPort + 1) & " [" & stcPortProperties(intPort).Callsign & "]")
                    WriteTNCEvents("/// Initialized Channel:" & (intPort + 1) & " [" & stcPortProperties(intPort).Callsign & "]")
                End If
            Next 'Iterate over all KISS channels
        End SyncLock 'objCOMLock

        If blnLogInitialization Then WriteTNCEvents("/// Initialization successful")

        ' Polling is started under the timer lock, so it cannot race ClosePollTimer. If Release
        ' has already disposed the timer, initialization reports failure.
        SyncLock objPollTimerLock
            Dim tmr As Timers.Timer = tmrPoll
            If tmr Is Nothing Then Return False
            blnStopPolling = False
            tmr.Enabled = True
        End SyncLock

        Return True
    End Function

    Public Sub Release() Implements ITNCDriver.Release
        ' The timer is stopped before the COM lock is taken, so no poll touches connections while
        ' they are being closed.
        ClosePollTimer()
        SyncLock objCOMLock
            Try
                ' Shutdown goes from the top down: data-link providers first, then their channels,
                ' then the shared port. Each close is followed by a pause so it can finish before
                ' the next layer goes.
                For intPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                    If objTNCChannelInfo(intPort) IsNot Nothing AndAlso objTNCChannelInfo(intPort).objDLProvider IsNot Nothing Then
                        If objTNCChannelInfo(intPort).objDLProvider.Enabled Then
                            objTNCChannelInfo(intPort).objDLProvider.Close()
                            Threading.Thread.Sleep(200)
                        End If
                    End If
                Next

                For intPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                    If objTNCChannelInfo(intPort) IsNot Nothing AndAlso objTNCChannelInfo(intPort).objTNCChannel IsNot Nothing Then
                        If objTNCChannelInfo(intPort).objTNCChannel.Enabled Then
                            objTNCChannelInfo(intPort).objTNCChannel.Close()
                            Threading.Thread.Sleep(200)
                        End If
                    End If
                Next

                'This should exit the KISS COM port based TNC so that it can connect back to the radio.

                If objComPort IsNot Nothing Then
                    objComPort.Close()  'Close the KISS COM port.  
                    Threading.Thread.Sleep(intComCloseTime) 'wait a bit for the port to actually close...
                    objComPort = Nothing
                End If

                ' The modem's exit-KISS sequence is sent only when the initialization parameters
                ' ask for it, and only after the port object has been closed and released.
                If objKissInitialize IsNot Nothing AndAlso objKissInitialize.objInitParameter IsNot Nothing AndAlso objKissInitialize.objInitParameter.blnExitKiss Then
                    PacketKissInitializers.ExitKiss()
                End If

            Catch ex As Exception
                WriteException("[ServerTNCKissInterface.Release]: " & ex.ToString, True) 'Log it, don't display it.
            End Try
            blnStopPolling = True
            blnClosed = True
        End SyncLock
    End Sub

    Public Sub SysopDisconnect(ByVal intPort As Integer, strStream As String) Implements ITNCDriver.SysopDisconnect
        ' The stream letter maps to an offset ("A" = 0, "C" = 2). Port 1 with stream "C" gives
        ' 1*10 + 2 = 12, and i = 12 - 10 = 2, the zero-based slot. 12 is also that slot's
        ' ConnectionID, so intPort is treated as one-based here.
        Dim intConnectionIndex As Integer = intPort * intMaxUsers + "ABCDEFGHIJKLMNOPQRST".IndexOf(strStream)
        Dim i As Integer = intConnectionIndex - intMaxUsers

        If i >= objConnect.Length Then Exit Sub
        If objConnect(i) Is Nothing Then Exit Sub

        If objConnect(i).isConnected Then
            queTNCEvents.Enqueue("P[" & intConnectionIndex.ToString() & "] SYSOP DISCONNECT " & TimestampEx())
            If objConnect(i).objConnectedCall.TelnetConnection IsNot Nothing Then
                objConnect(i).objConnectedCall.TelnetConnection.Close()
                objConnect(i).objConnectedCall.TelnetConnection = Nothing
            End If

            Dim displayData As DisplayData
            ' A negative ConnectionID tells the sessions display to remove that entry.
            displayData.ConnectionID = -intConnectionIndex
            queMainDisplay.Enqueue(displayData) 'Tell sessions display to delete this call.
        End If
        If objConnect(i).objConnectedCall.TelnetConnection IsNot Nothing Then
            objConnect(i).objConnectedCall.TelnetConnection.Close()
            objConnect(i).objConnectedCall.TelnetConnection = Nothing
        End If
        ' From here on the slot is always reset, and the radio link is dropped without waiting,
        ' even when the slot was not marked connected.
        If objConnect(i).isConnected AndAlso intConnectionCount > 0 Then
            intConnectionCount -= 1
        End If
        objConnect(i).isConnected = False
        If objConnect(i).tncConnection IsNot Nothing Then
            If objConnect(i).tncConnection.isConnected Then
                objConnect(i).tncConnection.DisconnectNoWait()
            End If
        End If
    End Sub

    Private Sub DisconnectPacketLink(ByVal intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink
        objConnect(intConnectionId - intMaxUsers).tncConnection.DisconnectNoWait()
    End Sub

    Private Function InitializeKISSDriver() As Boolean

        Try

            ' Option Compare Text makes this match case-insensitive, so "tcp" also selects the TCP
            ' host and port in place of a serial port and baud rate.
            If stcTNCProperties.SerialPort = "TCP" Then
                objComPort = New COMPort("TCP", stcTNCProperties.TCPHost, stcTNCProperties.TCPPort)
            Else
                objComPort = New COMPort(stcTNCProperties.SerialPort, CInt(stcTNCProperties.SerialBaudRate))
            End If

            ' The driver version is read from the assembly that defines the COM port type, and is
            ' used only in status messages.
            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(objComPort.GetType())
            strTNCKissVersion = asm.GetName().Version.ToString

            If objComPort.Enabled Then
                queTNCEvents.Enqueue("G*** ax.25 driver version " & strTNCKissVersion & " initialized")
            Else
                queTNCEvents.Enqueue("R*** ax.25 driver version " & strTNCKissVersion & " init failed: " & stcTNCProperties.SerialPort & " failed to enable")
                WriteException("[ServerTNCKissInterface.InitializeKISSDriver] " & stcTNCProperties.SerialPort & " failed to enable", False)
                Return False
            End If
        Catch ex As Exception
            ' An exception whose text mentions ThreadAbortException leaves the Try block without
            ' logging and reaches Return True.
            If ex.ToString().Contains("ThreadAbortException") Then Exit Try
            queTNCEvents.Enqueue("R*** ax.25 driver init failed: " & stcTNCProperties.SerialPort & " failed to open ")
            WriteException("[ServerTNCKissInterface.InitializeKISSDriver] " & Err.Description, True)
            Return False
        End Try

        Return True
    End Function

    Private Sub OnPoll(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Dim tmr As Timers.Timer = TryCast(sender, Timers.Timer)
        ' Ignores Elapsed events from a timer that is no longer current, then disarms it. If
        ' stopping was requested in the meantime, the poll ends without re-arming.
        If tmr Is Nothing OrElse Not Object.ReferenceEquals(tmr, tmrPoll) Then Return
        tmr.Enabled = False
        If blnStopPolling Then Return

        ' Release takes the same lock, so it waits for a poll in progress.
        SyncLock objCOMLock
            If blnStopPolling Then Return

            ' Connection events are handled before data events, so a slot is marked connected and has
            ' its telnet session before any data for it is relayed.
            ConnectionCheck()
            DataCheck()

            Dim objTelnetData As TelnetData
            ' Drains what each telnet session has sent back. The item's ConnectionID minus 10 gives
            ' the slot index.
            For intCnt As Integer = 0 To objConnect.Length - 1
                If objConnect(intCnt) Is Nothing Then Continue For
                Dim objTelnet As TelnetConnection = objConnect(intCnt).objConnectedCall.TelnetConnection
                If objTelnet Is Nothing Then Continue For
                While objTelnet.queServer.Count > 0
                    Dim objData As TelnetData = CType(objTelnet.queServer.Dequeue(), TelnetData)
                    objTelnetData = objData
                    Dim intConnIndex As Integer = objTelnetData.ConnectionID - 10
                    If objTelnetData.Data.Length > 0 Then
                        ' Data goes out over the radio first. The 500 ms pause comes before any
                        ' requested disconnect, so the final data is queued before the link is
                        ' dropped.
                        PacketDataToSend(objTelnetData.Data, intConnIndex)
                        Threading.Thread.Sleep(500)
                        If objTelnetData.State = ELinkStates.Disconnect Then
                            objConnect(intConnIndex).tncConnection.DisconnectNoWait()
                        End If
                    Else
                        ' An item with no data is a state change. Connected puts the telnet server
                        ' name on the display, Disconnect drops the radio link, and other states are
                        ' ignored.
                        Dim displayData As DisplayData
                        displayData.ConnectionID = objTelnetData.ConnectionID

                        Select Case objTelnetData.State
                            Case ELinkStates.Connected
                                displayData.Callsign = objConnect(intConnIndex).objConnectedCall.Callsign
                                displayData.TelnetServer = objTelnetData.TelnetServer
                                displayData.StartTime = DateTime.UtcNow
                                queMainDisplay.Enqueue(displayData)
                            Case ELinkStates.Disconnect
                                objConnect(intConnIndex).tncConnection.DisconnectNoWait()
                            Case Else
                                'Do nothing
                        End Select
                    End If
                End While
            Next

            ' Keepalive pass. This loop skips empty slots, and an exception on one slot
            ' moves on to the next.
            For intCnt As Integer = 0 To objConnect.Length - 1
                If objConnect(intCnt) Is Nothing Then Continue For
                Try
                    If objConnect(intCnt).isConnected AndAlso objConnect(intCnt).objConnectedCall.TelnetConnection IsNot Nothing Then
                        ' A keepalive is sent only when the session's last channel event is over 3
                        ' minutes old and the radio link has sent more bytes than last recorded. The
                        ' count is then recorded, so an idle link earns no further keepalives.
                        If objConnect(intCnt).objConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                            If objConnect(intCnt).bytesSent < objConnect(intCnt).tncConnection.bytesSent Then
                                objConnect(intCnt).bytesSent = objConnect(intCnt).tncConnection.bytesSent
                                objConnect(intCnt).objConnectedCall.TelnetConnection.KeepAlive()
                            End If

                        End If
                    End If
                Catch
                    Continue For
                End Try
            Next

        End SyncLock

        ' Re-arms only if no stop was requested and this timer is still current, which keeps the
        ' poll running as a chain of one-shot timers.
        If blnStopPolling OrElse Not Object.ReferenceEquals(tmr, tmrPoll) Then Return
        tmr.Enabled = True
    End Sub

    Private Sub ConnectionCheck()
        While tncConQ.Count > 0
            Dim conev As ConnectionEvents = CType(tncConQ.Dequeue(), ConnectionEvents)
            Dim intConnIndex As Integer = conev.GetConnectionID
            ' The slot index splits into channel and stream: slot 23 gives channel 2, stream "D"
            ' (23 Mod 10 = 3, plus 65), and ConnectionID 33.
            Dim intPort As Integer = intConnIndex \ 10
            Dim CMSInfoCode As WinlinkInterop.Enumerations.CMSInfo = Nothing
            Dim displayData As DisplayData
            Dim intConnectionID As Integer = intConnIndex + 10
            Dim chrStream As String = Chr(intConnIndex Mod 10 + 65).ToString()
            If conev.GetState = TNCKissInterface.Connection.ConnectionState.CS_CONNECTED Then
                ' The server availability check runs on every connect event. Its result decides
                ' below whether the caller is logged on or dropped.
                CMSInfoCode = objWL2KInterop.CMSAvailable(False, 6, "")
                If objConnect(intConnIndex).isConnected Then
                    WriteException("[ServerTNCKissInterface.Connect] Got a reconnect from TNC on port: " & intConnIndex.ToString(), False)
                    ' Exit Sub leaves the whole drain loop, so any events still in the queue wait
                    ' for the next poll.
                    Exit Sub
                End If

                If objMain IsNot Nothing AndAlso objMain.ConnectionDisplayIsEmpty() Then
                    queTNCEvents.Enqueue("CLEAR")
                End If
                ' Replace removes every "-0" in the destination, so a call written with a zero
                ' SSID is shown without it.
                Dim strConnectedTo As String = conev.GetDestination.Replace("-0", "")
                strStatusReply = "CONNECTED TO " & strConnectedTo
                queTNCEvents.Enqueue("P[" & (intConnIndex + 10).ToString() & "]  " & TimestampEx())

                ' The sign-on text goes to the caller before the port-enabled check, so a refused
                ' caller receives it too.
                SendImmediateMessage(intConnIndex, stcPortProperties(intPort).SignOn)

                If stcPortProperties(intPort).PortEnabled Then
                    stcPortProperties(intPort).ConnectsDay += 1
                    intConnectionCount += 1
                    objConnect(intConnIndex).isConnected = True
                    objConnect(intConnIndex).objConnectedCall.ConnectionId = intConnectionID
                    objConnect(intConnIndex).objConnectedCall.Port = intPort + 1
                    objConnect(intConnIndex).objConnectedCall.Stream = chrStream
                    objConnect(intConnIndex).objConnectedCall.Callsign = strConnectedTo
                    ' Each accepted caller gets its own telnet session and a synchronized outbound
                    ' queue, keyed by the same ConnectionID used on the display.
                    objConnect(intConnIndex).objConnectedCall.TelnetConnection =
                        New TelnetConnection(strConnectedTo, intConnectionID, False)
                    objConnect(intConnIndex).objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)

                    ' With no server available and no relay configured, the radio link is dropped
                    ' at once. The slot stays marked connected until its disconnect event reaches
                    ' RemoveConnectedCall.
                    If CMSInfoCode Is Nothing AndAlso stcSiteProperties.UseSOLRITRARelay = False Then
                        objConnect(intConnIndex).tncConnection.DisconnectNoWait()
                    Else
                        displayData.ConnectionID = intConnectionID
                        displayData.Callsign = objConnect(intConnIndex).objConnectedCall.Callsign
                        displayData.TelnetServer = "connecting..."
                        displayData.StartTime = DateTime.UtcNow
                        queMainDisplay.Enqueue(displayData)
                        objConnect(intConnIndex).objConnectedCall.TelnetConnection.Logon("Packer:KISSlogon")
                    End If
                Else
                    SendImmediateMessage(intConnIndex, conev.GetSource & " cannot accept connections at this time!")
                    ' The pause gives the refusal text time to go out before the link is dropped.
                    Threading.Thread.Sleep(3000)
                    objConnect(intConnIndex).tncConnection.DisconnectNoWait()
                End If
            End If

            If conev.GetState = TNCKissInterface.Connection.ConnectionState.CS_DISCONNECTED Then
                ' strStatusReply is shared state: RemoveConnectedCall puts its current text into
                ' the log line.
                strStatusReply = "DISCONNECTED"
                RemoveConnectedCall(intConnIndex)
            End If
        End While
    End Sub

    'Check for and process any data from the KISS connections
    Private Sub DataCheck()
        While tncDataQ.Count > 0
            Dim datev As IndicationEvents = CType(tncDataQ.Dequeue(), IndicationEvents)
            Dim data() As Byte
            Dim intConnIndex As Integer = datev.GetConnectionID
            Dim intConnectionID As Integer = intConnIndex + 10
            If datev.GetIndication = TNCKissInterface.Connection.IndicationTypes.I_RECVEDNEW Then
                If Not objConnect(intConnIndex).isConnected Then
                    WriteException("[ServerTNCKissInterface.DataEvent] Incoming data received on an unconnected port: " & intConnIndex.ToString(), False)
                Else
                    'Loop until there's no data.  This is required since the event will not be 
                    'thrown if more data arrives while reading.
                    Do
                        ' RecvAsBuf is read until it returns an empty buffer. A failure while
                        ' relaying one buffer is logged and skips to the loop test, so reading
                        ' goes on while data keeps arriving.
                        data = objConnect(intConnIndex).tncConnection.RecvAsBuf(False)
                        If data.Length > 0 Then
                            Try
                                ' Tag "X" marks text received from the radio; PacketDataToSend
                                ' uses "B" for text sent to it.
                                DisplayProtocolEvents(data, intConnectionID, "X")
                                objConnect(intConnIndex).objConnectedCall.TelnetConnection.SendData(data)
                            Catch
                                WriteException("[ServerTNCKissInterface.DataCheck] " & Err.Description, True)
                                Continue Do
                            End Try
                        End If
                    Loop While data.Length > 0
                End If
            End If
        End While
    End Sub

    Private Sub PacketDataToSend(ByVal bytData() As Byte, intConnIndex As Integer)
        Dim intConnectionID As Integer = intConnIndex + 10
        If bytData.Length = 0 Then
            WriteException("[ServerTNCKissInterface PacketDataToSend] Data is empty array", False)
            Return
        End If
        ' The data is displayed even when the link turns out to be down, and that case is only
        ' logged.
        DisplayProtocolEvents(bytData, intConnectionID, "B")
        Try
            If objConnect(intConnIndex).isConnected Then
                objConnect(intConnIndex).tncConnection.Send(bytData)
            Else
                WriteException("[ServerTNCKissInterface.PacketDataToSend] Packet link lost on connection: " & intConnIndex.ToString(), False)
            End If
        Catch
            WriteException("[ServerTNCKissInterface.PacketDataToSend]  " & Err.Description, True)
        End Try
    End Sub

    Public Sub ConnectionEventHandler(ByVal src As Object, ByVal cev As ConnectionEvents)
        tncConQ.Enqueue(cev)
    End Sub

    Private Sub IndicationEventHandler(ByVal src As Object, ByVal iev As IndicationEvents)
        tncDataQ.Enqueue(iev)
    End Sub

    ''' <summary>
    ''' bytData must not be empty, because its last byte is read directly. Both callers check this
    ''' first.
    ''' </summary>
    Private Sub DisplayProtocolEvents(ByRef bytData() As Byte, intConnectionID As Integer, strTag As String)
        Dim strLines() As String
        Dim j As Integer
        Dim strItem As String
        'Display data with CR's to the screen
        If bytData(bytData.Length - 1) = 13 Then 'CR at end of data block
            strLines = GetString(bytData, 0, -1).Split(ControlChars.Cr)

            For j = 0 To strLines.Length - 1
                strItem = strLines(j)
                If strItem <> "" And strItem.Length < 100 Then
                    Dim skip As Boolean = False
                    For Each c As Char In strItem
                        If (c > "~"c Or c < " "c) And Not (c = ControlChars.Cr) Then
                            skip = True
                            Exit For
                        End If
                    Next c
                    If skip = False Then
                        queTNCEvents.Enqueue(strTag & "[" & intConnectionID.ToString() & "] " & strItem)
                        ProcessLoginErrors(strItem, intConnectionID)
                    End If
                End If
            Next
        End If
    End Sub

    Private Sub SendImmediateMessage(intConnIndex As Integer, strMessage As String)
        If strMessage = "" Then Exit Sub
        ' CR LF is appended. ASCII encoding turns any non-ASCII character into "?".
        Dim bytData() As Byte = System.Text.Encoding.ASCII.GetBytes(strMessage & ControlChars.CrLf)
        Try
            queTNCEvents.Enqueue("B*** " & strMessage)
            objConnect(intConnIndex).tncConnection.Send(bytData)
        Catch
            WriteException("[ServerTNCKissInterface.SendImmediateMessage] " & Err.Description, True)
        End Try
    End Sub

    Private Sub RemoveConnectedCall(ByVal intConnIndex As Integer)
        Dim intConnectionID As Integer = intConnIndex + 10
        Dim displayData As DisplayData
        ' Acts only on a slot still marked connected, so a second disconnect event for the same
        ' slot changes nothing.
        If objConnect(intConnIndex).isConnected Then
            queTNCEvents.Enqueue("P[" & intConnectionID.ToString() & "] " & strStatusReply & " " & TimestampEx())
            If objConnect(intConnIndex).objConnectedCall.TelnetConnection IsNot Nothing Then
                objConnect(intConnIndex).objConnectedCall.TelnetConnection.Close()
                objConnect(intConnIndex).objConnectedCall.TelnetConnection = Nothing
            End If
            objConnect(intConnIndex).isConnected = False
            If intConnectionCount > 0 Then
                intConnectionCount -= 1
            End If
            displayData.ConnectionID = -intConnectionID
            queMainDisplay.Enqueue(displayData) 'Tell sessions display to delete this call.
        End If
    End Sub

    ''' <summary>
    ''' Writes to objSerial with a trailing CR unless blnNoCR is set, then waits intDelay ms (300 by
    ''' default). A write error is logged and the wait still happens.
    ''' </summary>
    Private Sub SerialPortWriteLine(ByVal strText As String, Optional ByVal intDelay As Integer = 300, Optional ByVal blnNoCR As Boolean = False)
        Try
            If blnNoCR = False Then
                objSerial.Write(strText & ControlChars.Cr)
            Else
                objSerial.Write(strText)
            End If
        Catch
            WriteException("[ServerTNCKiss.SerialPortWriteLine] " & Err.Description, False)
        End Try

        DoDelay(intDelay)
    End Sub

    Private Sub DoDelay(ByVal intDelay As Integer)
        ' Busy-waits until the deadline while pumping UI messages, so a 300 ms delay keeps the
        ' form responsive.
        Dim dtm As DateTime = Now.AddMilliseconds(intDelay)

        Do While dtm >= Now
            Application.DoEvents()
        Loop
    End Sub

    ''' <summary>
    ''' The interface requires this member; this driver takes no action on window messages.
    ''' </summary>
    Public Sub ProcessWindowsMessage(ByRef m As Message) Implements ITNCDriver.ProcessWindowsMessage
    End Sub

    Public Class ChannelInfo
        Public objTNCChannel As TNCChannel = Nothing 'The tncChannel object for this channel
        Public objDLProvider As DataLinkProvider = Nothing 'The DataLinkProvider object for this channel
    End Class

    Public Class ConnectionInfo
        Public tncConnection As Connection  'The KISS interface Connection object for this connection
        Public telnetOK As Boolean = False
        Public objConnectedCall As ConnectedCall = Nothing
        Public isConnected As Boolean = False
        ''' <summary>
        ''' The tncConnection.bytesSent value recorded at the last keepalive, so a new keepalive is
        ''' sent only after more radio traffic.
        ''' </summary>
        Public bytesSent As Integer = 0
    End Class

End Class
