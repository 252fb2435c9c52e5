Option Compare Text

Imports TNCKissInterface

Public Class ServerTNCKiss
  Implements ITNCDriver

  ''' <summary>
  ''' Holds the status text for the next RemoveConnectedCall report; it is set in ConnectionCheck
  ''' just before a connect or disconnect is handled.
  ''' </summary>
  Private strStatusReply As String
  ''' <summary>
  ''' Checked by OnPoll under objCOMLock; while True a poll exits at once and does not re-arm the
  ''' timer, so polling stays stopped until Initialize enables tmrPoll again.
  ''' </summary>
  Private blnStopPolling As Boolean = False
  Private blnLogInitialization As Boolean

  Private strTNCKissVersion As String

  Private strKissStart As String()
  Private strEscapeChars As String = ""
  Private strEscapeBytes As String = ""
  Private bytExitKiss As Byte() = {&HC0, &HFF, &HC0}
  Private bytKantronicsExitHost As Byte() = {&HC0, Asc("q"c), &HC0}
  Private bytTimewaveExitHost As Byte() = {&H1, Asc("O"c), Asc("H"c), Asc("O"c), Asc("N"c), &H17}
  Private bytPTCExitHost As Byte() = {&HAA, &HAA, &H1F, &HC1, &H5, Asc("J"c), Asc("H"c), Asc("O"c), Asc("S"c), Asc("T"c), Asc("0"c), Asc("T"c), &HFA}
  Private bytKenwoodExitConv As Byte() = {&H3, &H3, &H3}

  ''' <summary>
  ''' Synchronized wrappers let the library callbacks and the poll timer's thread-pool thread use
  ''' these queues concurrently; tncConQ holds connection state changes and tncDataQ holds data
  ''' indications.
  ''' </summary>
  Private tncConQ As Queue = Queue.Synchronized(New Queue)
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
  ''' Connections per port. Slot and connection IDs are computed as port * intMaxUsers + user, and
  ''' ConnectionCheck divides and takes the remainder by a literal 10, so both must stay equal to
  ''' this value.
  ''' </summary>
  Private intMaxUsers As Integer = 10
  Private intMaxChannels As Integer = 16
  ''' <summary>
  ''' Number of links currently marked connected; every decrement checks for zero first, so it never
  ''' goes negative.
  ''' </summary>
  Private intConnectionCount As Integer = 0
  ''' <summary>
  ''' Counts connection objects created by Initialize, ten for each enabled port.
  ''' </summary>
  Public intMaxConn As Integer = 0

  Private objComPort As COMPort
  Private objSerial As System.IO.Ports.SerialPort
  ''' <summary>
  ''' VB array bounds are inclusive, so this has intMaxChannels + 1 = 17 elements, indexed by
  ''' zero-based port number.
  ''' </summary>
  Private objTNCChannelInfo(intMaxChannels) As ChannelInfo
  ''' <summary>
  ''' Serializes Initialize, Release and each OnPoll pass, so queue draining and connection-table
  ''' changes never overlap with setup or teardown.
  ''' </summary>
  Private ReadOnly objCOMLock As New Object
  ''' <summary>
  ''' Flat connection table of 161 elements; slot = user + port * intMaxUsers, e.g. port 1, user 3
  ''' is slot 13. Slots for disabled ports stay Nothing.
  ''' </summary>
  Private objConnect(intMaxUsers * intMaxChannels) As ConnectionInfo
  ''' <summary>
  ''' Rebuilt once per enabled port; all ten connections created for that port share the same
  ''' buffer.
  ''' </summary>
  Private objConnectionParamBuf As Connection.ConnectionParameterBuf

  ''' <summary>
  ''' Runs every 100 ms with AutoReset off. OnPoll disables it on entry and re-enables it at the
  ''' end, so the next pass starts 100 ms after the previous one finishes and passes never overlap.
  ''' </summary>
  Private tmrPoll As Timers.Timer

  Private objKissInitialize As PacketKissInitializers

  Public Sub New()

    tmrPoll = New Timers.Timer()
    tmrPoll.Interval = 100
    tmrPoll.Enabled = False
    tmrPoll.AutoReset = False
    AddHandler tmrPoll.Elapsed, AddressOf OnPoll

  End Sub

  ''' <summary>
  ''' Returns False if the parameter file fails to load or the link fails to open; the timer is then
  ''' not started. On success every enabled port is fully set up before polling begins.
  ''' </summary>
  Public Function Initialize() As Boolean Implements ITNCDriver.Initialize

    ' Any poll already in flight will see this flag once it gets the lock and exit without
    ' re-arming the timer.
    blnStopPolling = True ' Don't want anything going on while we try to init

    blnClosed = False

    blnLogInitialization = stcTNCProperties.LogInitialization

    objKissInitialize = New PacketKissInitializers

    Call queTNCEvents.Enqueue("G" + "*** Initializing " + stcTNCProperties.TNCType + " - Please standby...")

    ' initialize TNC outside of the general Init routines so we don't get hung up and let ConnectMe time out
    ' also, blow off the other com initial strings, we just want KISS mode

    SyncLock objCOMLock

      ' see if parameter file stuff is OK
      If Not objKissInitialize.Initialize() Then
        Call queTNCEvents.Enqueue("R" + "*** " + objKissInitialize.strErrorDescription)
        Return False
      End If

      ' Using objKissInitialize parameters file start the ax.25 driver
      If Not InitializeKISSDriver() Then
        If blnLogInitialization Then
          Logs.WriteTNCEvents("/// ax.25 driver init failed")
        End If
        Return False
      End If

      ' May want to change this to initialize each channel !
      For cntPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
        ' A ChannelInfo is created for every port, but its channel and provider are filled in only
        ' when the port is enabled, so Release must check each for Nothing.
        objTNCChannelInfo(cntPort) = New ChannelInfo
        If stcPortProperties(cntPort).PortEnabled Then
          objTNCChannelInfo(cntPort).objTNCChannel = objComPort.CreateChannel(cntPort)
          ' can eventually go to objInitParameter for a channel
          objComPort.escapedCharList = objKissInitialize.objInitParameter.strEscapeChars
          objComPort.SetEscapedCharsList(objKissInitialize.objInitParameter.strEscapeBytes)

          ' The provider is tied to this port's callsign; the connections created below come from
          ' it.
          objTNCChannelInfo(cntPort).objDLProvider = objTNCChannelInfo(cntPort).objTNCChannel.CreateProvider(stcPortProperties(cntPort).Callsign)
          objTNCChannelInfo(cntPort).objDLProvider.digipeatEnable = stcPortProperties(cntPort).EnableDigipeat

          ' Each beacon setting is validated separately; a bad value is logged with "(BAD VALUE)"
          ' and not applied to the provider, and any single failure leaves beaconEnable False.
          Dim blnParamIsEnabled As Boolean = stcPortProperties(cntPort).EnableBeacon
          Dim blnBeaconIntervalOK As Boolean = ValidateBeaconInterval(stcPortProperties(cntPort).BeaconInterval)
          Dim blnBeaconTextOK As Boolean = ValidateBeaconMessage(stcPortProperties(cntPort).BeaconText)
          Dim blnBeaconDestinationOK As Boolean = ValidateBeaconDestination(stcPortProperties(cntPort).BeaconDestination)
          Dim blnBeaconPathOK As Boolean = ValidateBeaconPath(stcPortProperties(cntPort).BeaconPath)

          Dim sbBeaconSettings As New Text.StringBuilder("/// Beacon Setup:" + ControlChars.NewLine)
          sbBeaconSettings.Append("    Enable: " + stcPortProperties(cntPort).EnableBeacon.ToString() + ControlChars.NewLine)
          If blnParamIsEnabled Then
            sbBeaconSettings.Append("    Interval: " + stcPortProperties(cntPort).BeaconInterval.ToString())
            If blnBeaconIntervalOK Then
              objTNCChannelInfo(cntPort).objDLProvider.beaconTime = stcPortProperties(cntPort).BeaconInterval
              sbBeaconSettings.Append(ControlChars.NewLine)
            Else
              sbBeaconSettings.Append(" (BAD VALUE)" + ControlChars.NewLine)
            End If

            sbBeaconSettings.Append("    Message: " + stcPortProperties(cntPort).BeaconText)
            If blnBeaconTextOK Then
              objTNCChannelInfo(cntPort).objDLProvider.beaconText = stcPortProperties(cntPort).BeaconText
              sbBeaconSettings.Append(ControlChars.NewLine)
            Else
              sbBeaconSettings.Append(" (BAD VALUE)" + ControlChars.NewLine)
            End If

            sbBeaconSettings.Append("    Dest: " + stcPortProperties(cntPort).BeaconDestination)
            If blnBeaconDestinationOK Then
              objTNCChannelInfo(cntPort).objDLProvider.beaconDestination = stcPortProperties(cntPort).BeaconDestination
              sbBeaconSettings.Append(ControlChars.NewLine)
            Else
              sbBeaconSettings.Append(" (BAD VALUE)" + ControlChars.NewLine)
            End If

            sbBeaconSettings.Append("    Path: " + stcPortProperties(cntPort).BeaconPath)
            If blnBeaconPathOK Then
              ' The configured path is split into up to two relays, index 0 and 1, by
              ' GetBeaconPath.
              objTNCChannelInfo(cntPort).objDLProvider.beaconRelay1 = GetBeaconPath(stcPortProperties(cntPort).BeaconPath, 0)
              objTNCChannelInfo(cntPort).objDLProvider.beaconRelay2 = GetBeaconPath(stcPortProperties(cntPort).BeaconPath, 1)
              sbBeaconSettings.Append(ControlChars.NewLine)
            Else
              sbBeaconSettings.Append(" (BAD VALUE)" + ControlChars.NewLine)
            End If

          End If
          ' And (not AndAlso) evaluates every flag, but all are plain Booleans computed above, so
          ' the result equals requiring all five to be True.
          If blnParamIsEnabled And blnBeaconIntervalOK And blnBeaconTextOK And blnBeaconDestinationOK And blnBeaconPathOK Then
            objTNCChannelInfo(cntPort).objDLProvider.beaconEnable = True
          Else
            objTNCChannelInfo(cntPort).objDLProvider.beaconEnable = False
            sbBeaconSettings.Append("    [Beacon NOT eabled]" + ControlChars.NewLine)
          End If
          Logs.WriteTNCEvents(sbBeaconSettings.ToString())

          ' These things actually belong to the connection not the channel
          objConnectionParamBuf = New Connection.ConnectionParameterBuf
          ' ackTimer is time waiting for ack on each packet frame sent.
          ' these numbers are in ms
          objConnectionParamBuf.ackTimer = 1000 * objKissInitialize.objInitParameter.intACKTimer
          ' The ack timer and poll threshold are given in seconds in the parameter file and scaled
          ' to milliseconds, e.g. intACKTimer 3 becomes 3000 ms; the other values are copied as
          ' they are.
          objConnectionParamBuf.maxRetry = objKissInitialize.objInitParameter.intMaxRetry
          objConnectionParamBuf.maxIFrame = objKissInitialize.objInitParameter.intMaxFrameSize
          objConnectionParamBuf.maxWindowSize = objKissInitialize.objInitParameter.intMaxFrames
          objConnectionParamBuf.pollThresh = 1000 * objKissInitialize.objInitParameter.intPollThresh
          objConnectionParamBuf.useIPoll = objKissInitialize.objInitParameter.blnPacketIPoll
          objConnectionParamBuf.useAckMode = objKissInitialize.objInitParameter.blnPacketACKMODE

          ' The channel has the properties of the protocol stack (you can do AX25-D700 too !)
          ' need to enable this for low power PTC's

          If objKissInitialize.objInitParameter.intPersistance > 0 Then
            ' .0000255 * number = % of persistance.  the higher the number, the higher the change
            ' of data being sent, not great if channel is congested
            objTNCChannelInfo(cntPort).objTNCChannel.SetPersistence(objKissInitialize.objInitParameter.intPersistance)
          End If

          ' These channel settings are sent only when the parameter is positive or set, so a zero
          ' value leaves the channel's own setting unchanged.
          If objKissInitialize.objInitParameter.intSlottime > 0 Then
            objTNCChannelInfo(cntPort).objTNCChannel.SetSlotTime(objKissInitialize.objInitParameter.intSlottime)
          End If
          ' txdelay msut be set or data wll not flow!
          If objKissInitialize.objInitParameter.intTXDelay > 0 Then
            objTNCChannelInfo(cntPort).objTNCChannel.SetTXDelay(objKissInitialize.objInitParameter.intTXDelay)
          End If
          If objKissInitialize.objInitParameter.blnFullDuplex Then
            objTNCChannelInfo(cntPort).objTNCChannel.SetTXFullDuplex(objKissInitialize.objInitParameter.blnFullDuplex)
          End If

          ' do not set to hex_display unless you want each frame decoded !
          objTNCChannelInfo(cntPort).objTNCChannel.packetMonitorEnable = TNCChannel.PacketMonitorType.DECODED_NO_META ' should fix multiple connect reports on a disconnect ?
          ' With initialization logging on, the monitor type set just above is replaced by
          ' enumeration value 1.
          If stcTNCProperties.LogInitialization Then
            objTNCChannelInfo(cntPort).objTNCChannel.packetMonitorEnable = CType(1, TNCChannel.PacketMonitorType)
          End If
          ' Each connection's ID is set to its table slot, so events arriving later carry the slot
          ' index directly and ConnectionCheck and DataCheck use it without a lookup.
          For cntUser As Integer = 0 To intMaxUsers - 1

            objConnect(cntUser + (cntPort * intMaxUsers)) = New ConnectionInfo
            objConnect(cntUser + (cntPort * intMaxUsers)).tncConnection = objTNCChannelInfo(cntPort).objDLProvider.CreateConnection(objConnectionParamBuf)
            objConnect(cntUser + (cntPort * intMaxUsers)).tncConnection.connectionID = cntUser + (cntPort * intMaxUsers)
            intMaxConn += 1
            ' Both handlers only enqueue; all processing happens later in OnPoll under objCOMLock.
            AddHandler objConnect(cntUser + (cntPort * intMaxUsers)).tncConnection.registerStateHandlers.ReportConnectionEvents, AddressOf ConnectionEventHandler
            AddHandler objConnect(cntUser + (cntPort * intMaxUsers)).tncConnection.registerIndicationHandlers.ReportIndicationEvents, AddressOf IndicationEventHandler
          Next
          Call queTNCEvents.Enqueue("G" + "*** Initialized Channel:" + CStr(cntPort + 1) + " [" + stcPortProperties(cntPort).Callsign + "]")
          Logs.WriteTNCEvents("/// Initialized Channel:" + CStr(cntPort + 1) + " [" + stcPortProperties(cntPort).Callsign + "]")
        End If
      Next

    End SyncLock

    If blnLogInitialization = True Then
      Logs.WriteTNCEvents("/// Initialization successful")
    End If

    blnStopPolling = False

    tmrPoll.Enabled = True ' GO!

    Return True

  End Function

  ''' <summary>
  ''' Stops polling first, then under the lock closes every provider, then every channel, then the
  ''' link itself, pausing after each close; exceptions are logged, not rethrown.
  ''' </summary>
  Public Sub Release() Implements ITNCDriver.Release

    blnStopPolling = True
    tmrPoll.Enabled = False

    SyncLock objCOMLock

      Try
        ' first close the channels
        For cntPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
          ' Ports that were never enabled have no provider or channel, so each is tested for
          ' Nothing before use.
          If Not objTNCChannelInfo(cntPort) Is Nothing AndAlso Not objTNCChannelInfo(cntPort).objDLProvider Is Nothing Then
            If objTNCChannelInfo(cntPort).objDLProvider.Enabled Then
              objTNCChannelInfo(cntPort).objDLProvider.Close()
              Threading.Thread.Sleep(200)
            End If
          End If
        Next

        For cntPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
          If Not objTNCChannelInfo(cntPort) Is Nothing AndAlso Not objTNCChannelInfo(cntPort).objTNCChannel Is Nothing Then
            If objTNCChannelInfo(cntPort).objTNCChannel.Enabled Then
              objTNCChannelInfo(cntPort).objTNCChannel.Close()
              Threading.Thread.Sleep(200)
            End If
          End If
        Next

        ' Close the driver
        If Not objComPort Is Nothing Then
          ' Setting objComPort to Nothing after the close wait means a later Release skips this
          ' step.
          objComPort.Close()
          Threading.Thread.Sleep(intComCloseTime)
          objComPort = Nothing
        End If
        ' Modem already sent the exit KISS command so we don't have to do it here.  There is NO knowing
        ' what it will put on the line !!!!
        If Not objKissInitialize Is Nothing AndAlso Not objKissInitialize.objInitParameter Is Nothing AndAlso objKissInitialize.objInitParameter.blnExitKiss Then
          ' don't know if this is needed or not, but what the hell...
          PacketKissInitializers.ExitKiss()
        End If

      Catch ex As Exception
        Logs.WriteException("[ServerTNCKissInterface.Release]: " + ex.ToString, True)
      End Try
      ' OnPoll takes objCOMLock and tests this flag, which was already set before anything was
      ' closed.
      blnStopPolling = True
      blnClosed = True
    End SyncLock

  End Sub

  Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String) Implements ITNCDriver.SysopDisconnect

    ' intPort is one-based here and the stream letter gives the user index, so subtracting
    ' intMaxUsers yields the zero-based slot. Example: port 2, stream "D" gives ID 2*10+3 = 23 and
    ' slot 13, the same slot ConnectionCheck fills for that station; 23 is also its telnet ID.
    Dim intConnectionID As Integer = (intPort) * intMaxUsers + "ABCDEFGHIJKLMNOPQRST".IndexOf(strStream)
    Dim intConnTblPtr = intConnectionID - intMaxUsers
    ' Only the upper bound of the slot is checked here.
    If intConnTblPtr < objConnect.Length Then
      If Not objConnect(intConnTblPtr) Is Nothing Then

        If objConnect(intConnTblPtr).isConnected Then
          Call queTNCEvents.Enqueue("P" + "[" + intConnectionID.ToString() + "] SYSOP DISCONNECT " + TimestampEx())

          If Not objConnect(intConnTblPtr).objConnectedCall.TelnetConnection Is Nothing Then
            objConnect(intConnTblPtr).objConnectedCall.TelnetConnection.Close()
            objConnect(intConnTblPtr).objConnectedCall.TelnetConnection = Nothing
          End If
          Dim disp As New DisplayData
          disp.ConnectionID = -intConnectionID
          queMainDisplay.Enqueue(disp)
        End If

        If Not objConnect(intConnTblPtr).objConnectedCall.TelnetConnection Is Nothing Then
          objConnect(intConnTblPtr).objConnectedCall.TelnetConnection.Close()
          objConnect(intConnTblPtr).objConnectedCall.TelnetConnection = Nothing
        End If

        ' isConnected is cleared here, so when the TNC later reports DISCONNECTED,
        ' RemoveConnectedCall sees the slot as already down and the count is not decremented
        ' twice.
        If objConnect(intConnTblPtr).isConnected AndAlso intConnectionCount > 0 Then intConnectionCount -= 1
        objConnect(intConnTblPtr).isConnected = False

        ' DisconnectNoWait asks the link to drop without waiting for the exchange to finish.
        If Not objConnect(intConnTblPtr).tncConnection Is Nothing Then
          If objConnect(intConnTblPtr).tncConnection.isConnected Then
            objConnect(intConnTblPtr).tncConnection.DisconnectNoWait()
          End If
        End If
      End If
    End If

  End Sub

  Public Sub ProcessWindowsMessage(ByRef m As Message) Implements ITNCDriver.ProcessWindowsMessage
    ' m is not used
  End Sub

  ''' <summary>
  ''' Opens the link and returns False only when it fails to enable or throws; Initialize stops at
  ''' that point.
  ''' </summary>
  Private Function InitializeKISSDriver() As Boolean

    Try
      ' With Option Compare Text this matches "TCP" in any letter case; any other value is taken
      ' as a serial port name opened at the configured baud rate.
      If stcTNCProperties.SerialPort = "TCP" Then
        objComPort = New COMPort("TCP", stcTNCProperties.TCPHost, stcTNCProperties.TCPPort)
      Else
        objComPort = New COMPort(stcTNCProperties.SerialPort, CInt(stcTNCProperties.SerialBaudRate))
      End If

      ' The version reported is the version of the assembly that defines the COMPort type.
      Dim mFileVersion As Reflection.Assembly = Reflection.Assembly.GetAssembly(objComPort.GetType)
      strTNCKissVersion = mFileVersion.GetName.Version.ToString()
      If objComPort.Enabled Then
        Call queTNCEvents.Enqueue("G" + "*** ax.25 driver version " + strTNCKissVersion + " initialized")

      Else
        Call queTNCEvents.Enqueue("R" + "*** ax.25 driver version " + strTNCKissVersion + " init failed: " + stcTNCProperties.SerialPort + " failed to enable")
        Logs.WriteException("[ServerTNCKissInterface.InitializeKISSDriver] " + stcTNCProperties.SerialPort + " failed to enable", False)
        Return False
      End If
    Catch ex As Exception
      ' we are getting a threadabort exception
      If Not ex.ToString.Contains("ThreadAbortException") Then
        ' Only exceptions whose text does not mention ThreadAbortException report failure;
        ' otherwise control falls through to Return True.
        Call queTNCEvents.Enqueue("R" + "*** ax.25 driver init failed: " + stcTNCProperties.SerialPort + " failed to open ")
        Logs.WriteException("[ServerTNCKissInterface.InitializeKISSDriver] " + Err.Description, True)
        Return False
      End If

    End Try

    Return True

  End Function

  ''' <summary>
  ''' Each pass handles connection events, then incoming data, then data waiting from the telnet
  ''' side, then keepalives, all under objCOMLock.
  ''' </summary>
  Private Sub OnPoll(sender As Object, e As Timers.ElapsedEventArgs)

    ' Disarmed first so a slow pass cannot be re-entered; it is re-armed only on the normal path
    ' at the end.
    tmrPoll.Enabled = False

    SyncLock objCOMLock

      If blnStopPolling Then
        Exit Sub

      End If

      Dim dd As DisplayData

      ' Connection events are handled before data, so a link that has just connected is marked
      ' connected before DataCheck checks it.
      ConnectionCheck()

      DataCheck()

      ' Are there any packet connects/data to send
      For tmrPtr = 0 To objConnect.Length - 1
        If objConnect(tmrPtr) IsNot Nothing AndAlso Not objConnect(tmrPtr).objConnectedCall.TelnetConnection Is Nothing Then
          Do While objConnect(tmrPtr).objConnectedCall.TelnetConnection.queServer.Count > 0
            Dim td As TelnetData = CType(objConnect(tmrPtr).objConnectedCall.TelnetConnection.queServer.Dequeue, TelnetData)
            ' Telnet-side IDs are the table slot plus 10, so subtracting 10 recovers the slot,
            ' e.g. 23 gives 13.
            Dim intPollPtr As Integer = CInt(td.ConnectionID - 10)
            If td.Data.Length > 0 Then
              PacketDataToSend(td.Data, intPollPtr)
              ' Each forwarded chunk is followed by a 500 ms pause with objCOMLock held, so a long
              ' backlog delays the rest of this pass.
              Threading.Thread.Sleep(500)
              If td.State = ELinkStates.Disconnect Then
                objConnect(intPollPtr).tncConnection.DisconnectNoWait()
              End If

            Else
              ' An empty chunk carries only a state change: Connected adds a display row with the
              ' callsign and server, and Disconnect drops the radio link.
              dd.ConnectionID = td.ConnectionID
              Select Case td.State
                Case ELinkStates.Connected
                  dd.Callsign = objConnect(intPollPtr).objConnectedCall.Callsign
                  dd.TelnetServer = td.TelnetServer
                  dd.StartTime = Date.UtcNow
                  queMainDisplay.Enqueue(dd)
                Case ELinkStates.Disconnect
                  objConnect(intPollPtr).tncConnection.DisconnectNoWait()
              End Select
            End If
          Loop
        End If

      Next

      ' KA9Q supports a keepalive poll so as to keep the 
      ' STX packets flowing.  You can set a keepalive time in TCP/IP
      ' should probably do this for Packet and sz xSTX packets out
      ' if there is nay activity

      For cntConn As Integer = 0 To objConnect.Length - 1

        ' Empty slots belong to disabled ports and are skipped; later slots are still checked.
        If objConnect(cntConn) Is Nothing Then Continue For

        ' Exceptions in a keepalive check are swallowed, so one bad slot does not stop the loop or
        ' the timer.
        Try
          If objConnect(cntConn).isConnected Then
            If Not objConnect(cntConn).objConnectedCall.TelnetConnection Is Nothing Then
              ' A keepalive is sent only when the telnet side has been idle more than three
              ' minutes and the TNC has sent bytes since the last snapshot. Example: snapshot
              ' 1200, link total 1500, last event four minutes ago; the snapshot becomes 1500 and
              ' one KeepAlive goes out, with no more until the total grows again.
              If (DateTime.Compare(objConnect(cntConn).objConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3), Now) < 0) Then
                If objConnect(cntConn).bytesSent < objConnect(cntConn).tncConnection.bytesSent Then
                  objConnect(cntConn).bytesSent = objConnect(cntConn).tncConnection.bytesSent
                  objConnect(cntConn).objConnectedCall.TelnetConnection.KeepAlive()
                End If
              End If
            End If
          End If
        Catch ex As Exception

        End Try

      Next

      ' Reached only when polling was not stopped; the next pass starts 100 ms from here.
      tmrPoll.Enabled = True

    End SyncLock

  End Sub

  ''' <summary>
  ''' Drains tncConQ and turns each CONNECTED or DISCONNECTED event into changes to the connection
  ''' slot, the display queue and the telnet session.
  ''' </summary>
  Private Sub ConnectionCheck()

    Dim conevent As ConnectionEvents
    Dim intConnectionID As Integer
    Dim intPort As Integer
    Dim intConnIndex As Integer
    Dim intTelnetPort As Integer
    Dim cSSID As String
    Dim cmsInfo As WinlinkInterop.Enumerations.CMSInfo

    While tncConQ.Count > 0

      conevent = CType(tncConQ.Dequeue, ConnectionEvents)
      intConnectionID = conevent.GetConnectionID
      ' The ID is the table slot, so dividing by 10 gives the zero-based port and the remainder
      ' gives the user. Example: ID 13 gives port 1, stream letter "D" (3 + 65) and telnet ID 23.
      intPort = intConnectionID \ 10
      intConnIndex = intConnectionID
      cmsInfo = Nothing
      intTelnetPort = intConnIndex + 10
      cSSID = Chr((intConnectionID Mod 10) + 65).ToString()

      Select Case conevent.GetState

        Case Connection.ConnectionState.CONNECTED

          ' CMS availability is queried before anything else; a Nothing result later causes the
          ' station to be dropped unless relay is enabled.
          cmsInfo = objWL2KInterop.CMSAvailable(False, 6, "")

          ' Exit Sub ends the whole drain loop, so any events still queued wait for the next poll.
          If objConnect(intConnectionID).isConnected Then
            Logs.WriteException("[ServerTNCKissInterface.Connect] Got a reconnect from TNC on port: " + intConnectionID.ToString, False)
            Exit Sub

          Else

            ' When the connections grid is empty, a CLEAR event is enqueued before the new connect
            ' is reported.
            If Main.grdConnections.Rows.Count = 0 Then
              Call queTNCEvents.Enqueue("CLEAR")
            End If

            ' Removes "-0" from the destination callsign before it is stored and shown.
            Dim strConnectedToCallSign As String = conevent.GetDestination.Replace("-0", "")

            strStatusReply = "CONNECTED TO " + strConnectedToCallSign
            Call queTNCEvents.Enqueue("P" + "[" + (intConnectionID + 10).ToString() + "]  " + TimestampEx())
            ' The sign-on text goes out before the port-enabled check, so a station on a disabled
            ' port also receives it before the refusal.
            SendImmediateMessage(intConnectionID, stcPortProperties(intPort).SignOn) ' acknowledge the connect
            If stcPortProperties(intPort).PortEnabled Then
              ' Using new CMSAvailable in LinkCalls, has fast polling but stays in CMSArray
              ' if has been reported as being available

              If stcSiteProperties.UseSOLRITRARelay Then
                ' at this point, we should probably just connect our SOLRITRA to the other end and let the gateway
                ' decide if telnet is OK.  for now, we will just let telnetOK always be TRUE
              End If
              ' The slot is marked connected and counted before the CMS check, so a station
              ' dropped below stays counted until its DISCONNECTED event reaches
              ' RemoveConnectedCall.
              stcPortProperties(intPort).ConnectsDay += 1 ' keep stats on how many connects were
              intConnectionCount += 1
              objConnect(intConnectionID).isConnected = True
              objConnect(intConnectionID).objConnectedCall.ConnectionId = intTelnetPort
              objConnect(intConnectionID).objConnectedCall.Port = intPort + 1
              objConnect(intConnectionID).objConnectedCall.Stream = cSSID
              objConnect(intConnectionID).objConnectedCall.Callsign = strConnectedToCallSign
              ' The telnet session is keyed by slot + 10, the same ID OnPoll subtracts 10 from
              ' when routing server data back to this slot.
              objConnect(intConnectionID).objConnectedCall.TelnetConnection = New TelnetConnection(strConnectedToCallSign, intTelnetPort, False)
              objConnect(intConnectionID).objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)

              ' Without an available CMS the station is dropped, unless SOLRITRA relay is enabled, in
              ' which case the logon goes ahead anyway.
              If cmsInfo Is Nothing AndAlso Not stcSiteProperties.UseSOLRITRARelay Then
                ' isConnected stays True here; the slot is cleared when the link reports
                ' DISCONNECTED.
                objConnect(intConnectionID).tncConnection.DisconnectNoWait()
              Else
                Dim dd As DisplayData
                dd.ConnectionID = intTelnetPort
                dd.Callsign = objConnect(intConnectionID).objConnectedCall.Callsign
                dd.TelnetServer = "connecting..."
                dd.StartTime = DateTime.UtcNow
                queMainDisplay.Enqueue(dd)
                ' A "connecting..." row is queued for the display first, then the telnet logon
                ' starts.
                objConnect(intConnectionID).objConnectedCall.TelnetConnection.Logon("Packer:KISSlogon")
              End If
            Else

              ' Port is disabled, tell the client and disconnect
              SendImmediateMessage(intConnectionID, conevent.GetSource + " cannot accept connections at this time!")
              ' The three-second wait runs with objCOMLock held, giving the refusal message time
              ' to go out before the link is dropped.
              System.Threading.Thread.Sleep(3000)
              objConnect(intConnectionID).tncConnection.DisconnectNoWait()
            End If

          End If

        ' The status text is set before RemoveConnectedCall, which puts it in the disconnect
        ' report.
        Case Connection.ConnectionState.DISCONNECTED
          strStatusReply = "DISCONNECTED"
          RemoveConnectedCall(intConnectionID)

      End Select

    End While
  End Sub

  ''' <summary>
  ''' Drains tncDataQ; for each DATA_RECEIVED indication on a connected slot it reads every buffered
  ''' chunk from the link and forwards it to the slot's telnet session. Other indication types are
  ''' dequeued and ignored.
  ''' </summary>
  Private Sub DataCheck()

    Dim inEvent As IndicationEvents
    Dim intConnectionIndex As Integer
    Dim bytData As Byte()
    Dim indtype As Connection.IndicationTypes
    Dim strMessage As String
    Dim intTelnetPort As Integer

    ' Process all of the incoming FRAMES in the software (using a QUEUE)
    ' upper level service can read the streams and send RDATA one by one

    While tncDataQ.Count > 0

      inEvent = CType(tncDataQ.Dequeue(), IndicationEvents)
      intConnectionIndex = inEvent.GetConnectionID
      intTelnetPort = intConnectionIndex + 10

      indtype = inEvent.GetIndication
      If indtype = Connection.IndicationTypes.DATA_RECEIVED Then
        ' Data on a slot not marked connected is logged and discarded, without reading the link
        ' buffer.
        If Not objConnect(intConnectionIndex).isConnected Then
          Logs.WriteException("[ServerTNCKissInterface.DataEvent] Incoming data received on an unconnected port: " + intConnectionIndex.ToString(), False)
          Continue While
        End If

        Do
          ' RecvAsBuf is called until it returns an empty array, so one indication empties
          ' everything buffered on that link.
          bytData = objConnect(intConnectionIndex).tncConnection.RecvAsBuf(False)
          If bytData.Length > 0 Then

            Try
              DisplayProtocolEvents(bytData, intTelnetPort, "X")
              ' A failed forward is logged, and that chunk is not passed to the server.
              objConnect(intConnectionIndex).objConnectedCall.TelnetConnection.SendData(bytData)
            Catch ex As Exception
              Logs.WriteException("[ServerTNCKissInterface.DataCheck] " + ex.Message, True)
            End Try

          End If
        Loop While bytData.Length > 0

      End If
    End While
  End Sub

  ''' <summary>
  ''' Sends server data to the radio link for one slot after echoing printable lines to the event
  ''' log; empty input is logged and dropped.
  ''' </summary>
  Private Sub PacketDataToSend(ByVal bytData As Byte(), ByVal intConnIndex As Integer)
    Dim intTelnetPort As Integer

    intTelnetPort = intConnIndex + 10

    ' This check also guarantees DisplayProtocolEvents gets a non-empty array, since it reads the
    ' last byte.
    If bytData.Length = 0 Then
      Logs.WriteException("[ServerTNCKissInterface PacketDataToSend] Data is empty array", False)
      Exit Sub
    End If

    DisplayProtocolEvents(bytData, intTelnetPort, "B")

    Try
      If objConnect(intConnIndex).isConnected Then
        objConnect(intConnIndex).tncConnection.Send(bytData)
      Else
        Logs.WriteException("[ServerTNCKissInterface.PacketDataToSend] Packet link lost on connection: " + intConnIndex.ToString, False)
      End If
    Catch ex As Exception
      Logs.WriteException("[ServerTNCKissInterface.PacketDataToSend]  " + Err.Description, True)
    End Try

  End Sub

  ''' <summary>
  ''' Runs on the library's callback; only enqueues so that ConnectionCheck handles the event later
  ''' under objCOMLock.
  ''' </summary>
  Public Sub ConnectionEventHandler(src As Object, cev As ConnectionEvents)
    tncConQ.Enqueue(cev)
  End Sub

  Private Sub IndicationEventHandler(src As Object, iev As IndicationEvents)
    tncDataQ.Enqueue(iev)

  End Sub

  ''' <summary>
  ''' Shows printable text lines from a chunk and passes each one to ProcessLoginErrors. The caller
  ''' must pass a non-empty array; a chunk not ending in CR is ignored entirely.
  ''' </summary>
  Private Sub DisplayProtocolEvents(ByRef bytData As Byte(), ByVal intConnectionID As Integer, ByVal strTag As String)

    ' to show QSY, etc
    Dim strText As String
    Dim strData As String
    Dim blnSkipThis As Boolean

    ' Only chunks ending in carriage return are treated as complete text. Example: "OK" + CR +
    ' "Bye" + CR splits into "OK" and "Bye", and each is shown if it passes the filter below.
    If bytData(bytData.Length - 1) = 13 Then
      strData = GetString(bytData, 0, -1)
      For Each strText In strData.Split(Chr(13))

        ' Lines that are empty or 100 characters or longer are not shown.
        If strText <> "" And strText.Length < 100 Then
          blnSkipThis = False
          ' One character outside printable ASCII, space through tilde, is enough to drop the
          ' whole line.
          For Each c As Char In strText
            If (c > "~"c Or c < " "c) And c <> Chr(13) Then
              blnSkipThis = True
              Exit For
            End If
          Next

          If blnSkipThis = False Then
            Call queTNCEvents.Enqueue(strTag + "[" + intConnectionID.ToString + "] " + strText)

            ProcessLoginErrors(strText, intConnectionID)

          End If
        End If
      Next
    End If

  End Sub

  ''' <summary>
  ''' Sends a line straight to the link, bypassing PacketDataToSend and its connected check, and
  ''' logs it with tag "B"; an empty message sends nothing.
  ''' </summary>
  Private Sub SendImmediateMessage(ByVal intConnIndex As Integer, ByVal strMessage As String)

    ' don't do the KISS thing with this, just send it.
    If strMessage <> "" Then
      ' CR LF is appended, and the text is encoded as ASCII, so characters outside ASCII do not go
      ' out as typed.
      Dim bytData As Byte() = System.Text.Encoding.ASCII.GetBytes(strMessage + Chr(13) + Chr(10))

      Try
        Call queTNCEvents.Enqueue("B" + "*** " + strMessage)
        objConnect(intConnIndex).tncConnection.Send(bytData)
      Catch
        Logs.WriteException("[ServerTNCKissInterface.SendImmediateMessage] " + Err.Description, True)
      End Try
    End If

  End Sub

  ''' <summary>
  ''' Reports the disconnect, closes the telnet session and queues removal of the display row, but
  ''' only if the slot is still marked connected; otherwise nothing happens.
  ''' </summary>
  Private Sub RemoveConnectedCall(ByVal intConnIndex As Integer)

    Dim intTelnetPort As Integer = intConnIndex + 10
    If objConnect(intConnIndex).isConnected Then
      Call queTNCEvents.Enqueue("P" + "[" + intTelnetPort.ToString() + "] " + strStatusReply + " " + TimestampEx())
      If Not objConnect(intConnIndex).objConnectedCall.TelnetConnection Is Nothing Then
        objConnect(intConnIndex).objConnectedCall.TelnetConnection.Close()
        objConnect(intConnIndex).objConnectedCall.TelnetConnection = Nothing

      End If

      objConnect(intConnIndex).isConnected = False
      ' Guarded so the count cannot go below zero.
      If intConnectionCount > 0 Then intConnectionCount -= 1

      Dim display As DisplayData
      ' The negated telnet ID is what this class enqueues for the display when a connection ends,
      ' as SysopDisconnect also does.
      display.ConnectionID = -intTelnetPort
      queMainDisplay.Enqueue(display)

    End If

  End Sub

  ''' <summary>
  ''' Writes the text with a trailing CR unless blnNoCR is True, then waits intDelay milliseconds
  ''' (300 by default) while pumping the message loop.
  ''' </summary>
  Private Sub SerialPortWriteLine(ByVal strText As String, Optional ByVal intDelay As Integer = 300, Optional ByVal blnNoCR As Boolean = False)

    If blnNoCR = False Then
      objSerial.Write(strText + Chr(13))
    Else
      objSerial.Write(strText)
    End If
    DoDelay(intDelay)

  End Sub

  ''' <summary>
  ''' Busy-waits until the clock passes the deadline, calling DoEvents each time round so the UI
  ''' stays responsive; a zero or negative delay returns almost at once.
  ''' </summary>
  Private Sub DoDelay(ByVal intDelay As Integer)

    Dim tmrTimeOut As Date = Now().AddMilliseconds(intDelay)
    Do While DateTime.Compare(tmrTimeOut, Now()) >= 0
      System.Windows.Forms.Application.DoEvents()
    Loop

  End Sub

  ''' <summary>
  ''' One per port: the KISS channel and the data-link provider created on it, both Nothing until
  ''' the port is enabled in Initialize.
  ''' </summary>
  Public Class ChannelInfo

    Public objTNCChannel As TNCChannel = Nothing
    Public objDLProvider As DataLinkProvider = Nothing

  End Class

  ''' <summary>
  ''' One per table slot: the library connection, the attached station's details and the connected
  ''' flag that ConnectionCheck, DataCheck, SysopDisconnect and RemoveConnectedCall keep up to date.
  ''' </summary>
  Public Class ConnectionInfo

    Public tncConnection As Connection
    Public telnetOK As Boolean = False
    Public objConnectedCall As Globals.ConnectedCall = Nothing
    Public isConnected As Boolean = False
    ''' <summary>
    ''' Snapshot of the link's sent-byte total at the last keepalive; OnPoll compares it with
    ''' tncConnection.bytesSent to decide whether a keepalive is due.
    ''' </summary>
    Public bytesSent As Integer = 0

  End Class

End Class
