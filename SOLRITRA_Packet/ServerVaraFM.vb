Option Compare Text
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.IO.Ports
Imports System.IO
''' <summary>
''' Bridges one VARA FM modem program to the mail system. Data-port bytes and command-port lines
''' arrive on IP*Works event threads and are only queued there. A single one-shot poll timer
''' (OnPoll) drains those queues, drives connection state, and relays bytes in both directions
''' between the radio and the telnet session. Socket faults, a data-queue overflow or a silent modem
''' set the shared blnRestartServer flag rather than recovering locally. Initialize must run before
''' polling starts, and Release stops the timer before closing the sockets.
''' </summary>
Public Class ServerVaraFM
    Implements ITNCDriver

    ''' <summary>
    ''' Ceiling on the summed length of all chunks waiting in queTNCData. A chunk that would push
    ''' the total past it clears the whole queue; it is never partly accepted.
    ''' </summary>
    Private Const intMaxTNCDataQueueBytes As Integer = 1048576 '1 MiB

    ''' <summary>
    ''' Process id returned by Shell when this class starts the modem program. Release kills this id
    ''' and sets it to -1 once the process is seen to exit.
    ''' </summary>
    Private intTNCProcessId As Integer

    Private blnLaunchedVaraTNC As Boolean = False 'we launched Vara TNC

    Private blnIsOpen As Boolean = False

    ''' <summary>
    ''' Set by the command-port handler when an OK or WRONG reply arrives. TNCCommandToSend clears
    ''' it before sending and spins on it to detect the reply.
    ''' </summary>
    Private blnCmd As Boolean = False

    ''' <summary>
    ''' Result of the last command: True for OK or for commands that get no reply, False for WRONG.
    ''' </summary>
    Private blnCmdOK As Boolean = True

    ''' <summary>
    ''' Once True, Initialize abandons startup at its checkpoints and OnPoll neither runs its body
    ''' nor re-arms the timer. Only ClosePollTimer sets it.
    ''' </summary>
    Private blnStopPolling As Boolean = False

    Private blnBusy As Boolean = False

    Private blnConnected As Boolean = False

    Private blnPauseTNCPolling As Boolean = False

    Private intBytesQueued As Integer = 0

    Private intOffset As Integer = 0

    ''' <summary>
    ''' Index of this modem's entry in the shared stcPortProperties array, appended by Initialize;
    ''' -1 until then. GetConnectionId also uses it.
    ''' </summary>
    Private intPort As Integer = -1

    ''' <summary>
    ''' While this is not MaxValue, OnPoll resends DISCONNECT once the moment passes. A DISCONNECTED
    ''' line resets it to MaxValue.
    ''' </summary>
    Private dttDisconnect As Date = Date.MaxValue 'disconnect time

    Private strRemoteCallsign As String = ""

    ''' <summary>
    ''' Set on each accepted connection to 10 * intPort + 9, since stream "J" is the tenth letter.
    ''' For example, port index 3 gives 39.
    ''' </summary>
    Private intConnectionId As Integer = -1 'current connection id

    Private blnSuppressEcho As Boolean = False

    Private blnRequestDisconnect As Boolean = False

    Private dttStartSession As Date

    Private dttEndSession As Date

    Private blnStoppingVaraTNC As Boolean = False

    ''' <summary>
    ''' Watchdog state. blnGotIAmAlive stays False until the first IAMALIVE line, so the OnPoll
    ''' watchdog cannot fire before the modem has reported once. The limit is in seconds and is
    ''' compared against a UTC timestamp.
    ''' </summary>
    Private blnGotIAmAlive As Boolean = False
    Private dttLastAliveTime As DateTime = Date.MinValue
    Private intVaraWatchdogTime As Integer = 180

    ''' <summary>
    ''' Raw byte stream carrying connected-session payload. No EOL is set, so OnDataIn receives
    ''' arbitrary chunks rather than lines.
    ''' </summary>
    WithEvents objIPPortData As nsoftware.IPWorks.Ipport 'port to connect to data port of TNC

    ''' <summary>
    ''' Text channel for commands and asynchronous status. EOL is set to vbCr when it is opened, so
    ''' replies are delivered one line at a time.
    ''' </summary>
    WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport 'port to connect to control commands of TNC

    ''' <summary>
    ''' objConnectedCallsLock serialises telnet-reply writes to the data port. objPollTimerLock
    ''' guards re-arming or detaching tmrPoll against ClosePollTimer.
    ''' </summary>
    Private objConnectedCallsLock As New Object
    Private objPollTimerLock As New Object

    ''' <summary>
    ''' One-shot timer (AutoReset False). OnPoll re-arms it at the end of each tick, so ticks never
    ''' overlap.
    ''' </summary>
    Private tmrPoll As New System.Timers.Timer

    ''' <summary>
    ''' The single radio session. It is created on the first connection and then reused; this class
    ''' never sets it back to Nothing, but it is Nothing before any call.
    ''' </summary>
    Private objConnectedCall As ConnectedCall

    ''' <summary>
    ''' queTNCData holds raw byte chunks from the data port. queTNCStatus holds letter-prefixed
    ''' status strings from the command port: "A" for channel state, "C" for disconnect, "D" for a
    ''' new connection. Both are filled on socket threads and drained by OnPoll.
    ''' </summary>
    Private queTNCData As Queue = Queue.Synchronized(New Queue())
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue())
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue()) 'queue of buffer level samples
    ''' <summary>
    ''' Running byte total of queTNCData. It changes only under queTNCData.SyncRoot, so it stays
    ''' consistent with the queue contents.
    ''' </summary>
    Private intTNCDataQueueBytes As Integer = 0
    ''' <summary>
    ''' Latch so that only the first overflow is reported. Nothing in this class resets it, so later
    ''' overflows clear the queue silently.
    ''' </summary>
    Private blnTNCDataOverflowReported As Boolean = False

    ''' <summary>
    ''' Only prepares the timer, disabled. Initialize sets the working interval and arms it.
    ''' </summary>
    Public Sub New()
        'Do not start TNC poll timer until after TNC initialization (Ardop_Initialize)
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = False
        AddHandler tmrPoll.Elapsed, AddressOf Me.OnPoll
    End Sub

    ''' <summary>
    ''' Called from OnDataIn. Returns True for accepted or empty input. On overflow, the new chunk
    ''' and every queued chunk are discarded, the total drops to zero and False is returned.
    ''' Example: with 1,048,000 bytes queued, a 1,000-byte chunk exceeds the room of 1,048,576 -
    ''' 1,048,000 = 576, so everything is dropped.
    ''' </summary>
    Private Function TryQueueTNCData(bytData As Byte(), ByRef blnReportOverflow As Boolean) As Boolean
        blnReportOverflow = False

        If bytData Is Nothing OrElse bytData.Length = 0 Then
            Return True
        End If

        SyncLock queTNCData.SyncRoot
            ' Comparing against the remaining room avoids adding the chunk length to the running
            ' total, which keeps the test inside Integer range.
            If bytData.Length > intMaxTNCDataQueueBytes - intTNCDataQueueBytes Then
                queTNCData.Clear()
                intTNCDataQueueBytes = 0

                If Not blnTNCDataOverflowReported Then
                    blnTNCDataOverflowReported = True
                    blnReportOverflow = True
                End If

                Return False
            End If

            queTNCData.Enqueue(bytData)
            intTNCDataQueueBytes += bytData.Length
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes the oldest chunk and lowers the byte total; Math.Max keeps the total from going
    ''' below zero. Returns False and Nothing when the queue is empty.
    ''' </summary>
    Private Function TryDequeueTNCData(ByRef bytData As Byte()) As Boolean
        bytData = Nothing

        SyncLock queTNCData.SyncRoot
            If queTNCData.Count = 0 Then
                Return False
            End If

            bytData = DirectCast(queTNCData.Dequeue(), Byte())
            intTNCDataQueueBytes = Math.Max(0, intTNCDataQueueBytes - bytData.Length)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' The count is taken under the queue lock. OnPoll processes only this many chunks per tick, so
    ''' data arriving mid-tick waits for the next tick and the loop always ends.
    ''' </summary>
    Private Function GetTNCDataQueueSnapshotCount() As Integer
        SyncLock queTNCData.SyncRoot
            Return queTNCData.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' Logs the overflow, posts red notices to both event queues and sets blnRestartServer. That
    ''' flag also makes OnDataIn ignore all further input.
    ''' </summary>
    Private Sub ReportTNCDataQueueOverflow()
        WriteException("[ServerVaraFM.OnDataIn] VARA FM input queue exceeded " & intMaxTNCDataQueueBytes.ToString() & " bytes; pending input cleared.", False)
        queTNCEvents.Enqueue("R*** VARA FM input queue exceeded 1 MB. Restarting packet server.")
        queTCPEvents.Enqueue("R*** VARA FM input queue exceeded 1 MB. Restarting packet server.")
        blnRestartServer = True
    End Sub

    ''' <summary>
    ''' blnStopPolling is set first so a tick already running will not re-arm. Then, under the lock,
    ''' the field is set to Nothing, so any tick still in flight fails the ReferenceEquals check in
    ''' OnPoll. Each teardown step has its own Try, so one failure does not skip the rest.
    ''' </summary>
    Private Sub ClosePollTimer()
        blnStopPolling = True
        SyncLock objPollTimerLock
            If Not tmrPoll Is Nothing Then
                Dim t As System.Timers.Timer = tmrPoll
                tmrPoll = Nothing
                Try
                    RemoveHandler t.Elapsed, AddressOf OnPoll
                Catch
                End Try
                Try
                    t.Stop()
                Catch
                End Try
                Try
                    t.Dispose()
                Catch
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs in this order: verify the program path, optionally launch the modem, open the command
    ''' port then the data port, register a port entry, start polling, then send MYCALL and LISTEN
    ''' ON. Any failure posts a message and returns False. The blnStopPolling checks abandon startup
    ''' if Release has begun meanwhile. blnIsOpen becomes True only after every step succeeds.
    ''' </summary>
    Private Function Initialize() As Boolean Implements ITNCDriver.Initialize

        blnGotIAmAlive = False

        ' The existence test uses the INI path, falling back to the default shown.
        Dim strVaraProgramFile = objINIFile.GetString("Vara FM TNC", "Vara Program File", "C:\VARA FM\VaraFM.exe")

        If Not System.IO.File.Exists(strVaraProgramFile) Then
            queTNCEvents.Enqueue("R*** Unable to find Vara FM TNC -- " & strVaraProgramFile)
            WriteTNCEvents("/// Unable to set host mode")
            Return False
        End If

        If blnLaunchVaraFM Then
            intTNCProcessId = LaunchVaraFM()
            If intTNCProcessId <= 0 Then
                queTNCEvents.Enqueue("R*** Failure to start Vara FM TNC")
                WriteTNCEvents("/// Failure to start Vara FM TNC")
                Return False
            Else
                queTNCEvents.Enqueue("G*** Launched Vara FM TNC for channel " & stcVaraPortProperties.Callsign)
                blnLaunchedVaraTNC = True
                ' The launched process id is written and flushed at once, so the INI file holds it
                ' while the modem runs. Release writes -1 back.
                objINIFile.WriteInteger("Vara FM TNC", "Process Id", intTNCProcessId)
                objINIFile.Flush()
            End If
            ' Gives the new modem process time to open its TCP listeners before the connect
            ' attempts below.
            Thread.Sleep(1000)
        End If

        blnFirstStartOfVaraFM = False

        If blnStopPolling = True Then Return False

        If OpenCommandPort() Then
            queTNCEvents.Enqueue("G*** Successfully opened VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
            WriteTNCEvents("/// Successfully opened VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
        Else
            queTNCEvents.Enqueue("R*** Cannot open VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
            WriteTNCEvents("/// Cannot open VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
            Return False
        End If
        If blnStopPolling = True Then Return False
        If Not OpenDataPort() Then
            queTNCEvents.Enqueue("R*** Cannot open VARA FM TNC data port " & strVaraTNCAddress & ":" & intVaraDataPort.ToString)
            WriteTNCEvents("/// Cannot open VARA FM TNC data port " & strVaraTNCAddress & ":" & intVaraDataPort.ToString)
            Return False
        End If

        Thread.Sleep(1000)

        ' Appends one entry to the shared port table. With 3 existing entries, intPort becomes 3,
        ' the array grows to indices 0..3 and NumberOfPorts becomes 4. The VARA settings are then
        ' copied field by field into the new entry.
        intPort = stcPortProperties.Length
        ReDim Preserve stcPortProperties(intPort)
        stcTNCProperties.NumberOfPorts = intPort + 1
        stcPortProperties(intPort).Callsign = stcVaraPortProperties.Callsign
        stcPortProperties(intPort).Frequency = stcVaraPortProperties.Frequency
        stcPortProperties(intPort).OnAirBaud = stcVaraPortProperties.OnAirBaud
        stcPortProperties(intPort).AntHgt = stcVaraPortProperties.AntHgt
        stcPortProperties(intPort).AntennaGain = stcVaraPortProperties.AntennaGain
        stcPortProperties(intPort).AntennaDirection = stcVaraPortProperties.AntennaDirection
        stcPortProperties(intPort).PortEnabled = stcVaraPortProperties.PortEnabled
        stcPortProperties(intPort).Power = stcVaraPortProperties.Power
        stcPortProperties(intPort).AutoOnly = stcVaraPortProperties.AutoOnly
        stcPortProperties(intPort).Vara = True

        'Start polling VARA
        SyncLock objPollTimerLock
            ' The timer is armed under the lock and only if ClosePollTimer has not run, so a
            ' Release racing with Initialize cannot leave a live timer behind.
            Dim t As System.Timers.Timer = tmrPoll
            If blnStopPolling OrElse t Is Nothing Then Return False
            t.Interval = 200
            t.AutoReset = False
            t.Enabled = True
        End SyncLock

        ' MYCALL blocks up to 10 s for an OK or WRONG reply. LISTEN ON expects no reply, so it
        ' returns at once.
        TNCCommandToSend("MYCALL " & stcVaraPortProperties.Callsign)

        TNCCommandToSend("LISTEN ON")

        blnIsOpen = True

        Return True

    End Function

    ''' <summary>
    ''' Starts the modem with TCPIP, address and command-port arguments through Shell, using window
    ''' style 2 and no wait; Shell then returns the new process id. Any exception yields -1, which
    ''' Initialize treats as failure.
    ''' </summary>
    Private Function LaunchVaraFM() As Integer

        queTNCEvents.Enqueue("G*** Launching Vara FM TNC -- " & strVaraProgramFile)

        Try
            Return Shell("""" & strVaraProgramFile & """ TCPIP " & strVaraTNCAddress & " " & intVaraCommandPort.ToString, 2, False, -1)
        Catch ex As Exception
            LaunchVaraFM = -1
        End Try

    End Function

    Public Sub ProcessWindowsMessage(ByRef m As Message) Implements ITNCDriver.ProcessWindowsMessage
    End Sub
    ''' <summary>
    ''' Steps, in order: stop the timer, and set blnStoppingVaraTNC so the socket disconnect and
    ''' error handlers do not request a restart. Then close and dispose the data socket and the
    ''' command socket, with DoEvents letting pending events run. Next, kill the modem only if this
    ''' class launched it. Finally, store -1 as the process id.
    ''' </summary>
    Public Sub Release() Implements ITNCDriver.Release
        ClosePollTimer()
        blnStoppingVaraTNC = True
        queTNCEvents.Enqueue("GClosing connection to Vara FM TNC.")
        queTCPEvents.Enqueue("GClosing connection to Vara FM TNC.")
        Try
            If Not objIPPortData Is Nothing Then
                objIPPortData.Disconnect()
                Application.DoEvents()
                Try
                    objIPPortData.Dispose()
                Catch

                End Try
                objIPPortData = Nothing
            End If
            If Not objIPPortCommands Is Nothing Then
                objIPPortCommands.Disconnect()
                Application.DoEvents()
                Try
                    objIPPortCommands.Dispose()
                Catch

                End Try
                objIPPortCommands = Nothing
            End If
        Catch ex As Exception
            WriteException("ServerVaraFM.Release exception closing ports to TNC: " & Err.Description, True)
        End Try
        Dim blnIsActive As Boolean
        If blnLaunchedVaraTNC Then
            Try
                ' Scans running processes first, so GetProcessById is only called for an id that
                ' is still present.
                For Each TNC As Process In Process.GetProcesses
                    If TNC.Id = intTNCProcessId Then
                        blnIsActive = True
                        Exit For
                    End If
                Next
                If blnIsActive Then
                    Try
                        Dim TNC As Process = Process.GetProcessById(intTNCProcessId)
                        If Not TNC Is Nothing Then
                            Try
                                TNC.Kill()
                            Catch
                                WriteTNCEvents("/// Error 0 shutting down Vara TNC " & Err.Description)
                                WriteException("/// Error 0 shutting down Vara TNC " & Err.Description, True)
                            End Try
                            Dim k As Integer
                            ' Polls every 100 ms for the killed process to exit. The loop runs at
                            ' most 151 times (k from 0 to 150), about 15 s, and clears
                            ' intTNCProcessId only if the exit is seen.
                            Do
                                Thread.Sleep(100)
                                If TNC.HasExited Then
                                    intTNCProcessId = -1
                                    Exit Do
                                End If
                                k += 1
                            Loop While k <= 150
                        End If
                    Catch
                        WriteTNCEvents("/// Error 1 shutting down Vara TNC " & Err.Description)
                        WriteException("/// Error 1 shutting down Vara TNC " & Err.Description, True)
                    End Try
                End If
            Catch
                WriteTNCEvents("/// Error 2 shutting down Vara TNC " & Err.Description)
                WriteException("/// Error 2 shutting down Vara TNC " & Err.Description, True)
                WriteException("ServerVaraFM.Release exception shuting down TNC: " & Err.Description, True)
            End Try
        End If

        objINIFile.WriteInteger("Vara FM TNC", "Process Id", -1)

    End Sub

    ''' <summary>
    ''' Forwards the disconnect to the telnet session of the single current call.
    ''' </summary>
    Public Sub SysopDisconnect(intPort As Integer, strStream As String) Implements ITNCDriver.SysopDisconnect
        If Not IsNothing(objConnectedCall) AndAlso Not objConnectedCall.TelnetConnection Is Nothing Then objConnectedCall.TelnetConnection.SysopDisconnect()
    End Sub

    Private Function OpenCommandPort() As Boolean
        'open control port
        Dim DateTimeStart As Date = Now
        ' Connects by setting Connected to False and then True. blnCmd is cleared before the
        ' connect so a stale reply flag cannot satisfy the next command. The connection state is
        ' read 100 ms later; an exception returns False.
        objIPPortCommands = New nsoftware.IPWorks.Ipport()

        With objIPPortCommands
            Try
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .EOL = vbCr
                .RemoteHost = strVaraTNCAddress
                .RemotePort = intVaraCommandPort
                .Connected = False
                Thread.Sleep(10)
                blnCmd = False
                .Connected = True
                Thread.Sleep(100)
                Return .Connected
            Catch
                Return False
            End Try
        End With
    End Function

    ''' <summary>
    ''' Starts a Connect and polls Connected every 100 ms for up to 10 s, then returns the final
    ''' state. An exception returns False.
    ''' </summary>
    Private Function OpenDataPort() As Boolean
        objIPPortData = New nsoftware.IPWorks.Ipport()
        With objIPPortData
            Try
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(strVaraTNCAddress, intVaraDataPort)
                Dim DTTimeout As Date
                DTTimeout = Now.AddSeconds(10)
                Do Until Now > DTTimeout
                    If .Connected Then Exit Do
                    Thread.Sleep(100)
                Loop
                Return .Connected
            Catch
                Return False
            End Try
        End With

    End Function

    ''' <summary>
    ''' Sends one CR-terminated command and, for commands that get a reply, blocks the caller up to
    ''' 10 s until OnTNCCommandResponse sets blnCmd. Returns True once any reply arrives, so read
    ''' blnCmdOK to tell OK from WRONG. Also returns True without sending when the command socket is
    ''' missing or not connected. Returns False on a send exception or a timeout. Because it blocks,
    ''' a call from OnPoll stalls that tick.
    ''' </summary>
    Public Function TNCCommandToSend(ByVal strCommand As String) As Boolean

        Dim iph As nsoftware.IPWorks.Ipport = objIPPortCommands
        If iph Is Nothing Then Return True 'discard

        blnCmd = False

        Try
            If Not iph.Connected Then Return True

            iph.Send(GetBytes(strCommand & vbCr))
        Catch
            Return False
        End Try

        Thread.Sleep(10)

        VaraTrace("Out: " & strCommand)

        ' These commands get no OK or WRONG reply, so success is recorded at once instead of
        ' waiting out the 10 s timeout.
        If strCommand = "DISCONNECT" Or strCommand = "ABORT" Or strCommand.StartsWith("LISTEN") Then
            blnCmdOK = True
            blnCmd = True 'no reply
            Return True
        End If

        Dim dttTimeout As Date = Now.AddSeconds(10)

        Do
            Thread.Sleep(10)
            If blnCmd Then
                Return True
            End If
        Loop While dttTimeout >= Now

        WriteTNCEvents("/// Timeout while waiting for reply from VARA TNC to command.")

        Return False

    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, every 200 ms after Initialize. Each tick resends a pending
    ''' DISCONNECT, applies queued status changes, relays telnet replies to the radio and radio
    ''' bytes to telnet, checks the modem watchdog and keeps an idle telnet link alive. It re-arms
    ''' the timer at the end.
    ''' </summary>
    Private Sub OnPoll(sender As Object, e As System.Timers.ElapsedEventArgs)
        Dim t As System.Timers.Timer = TryCast(sender, System.Timers.Timer)
        ' Ticks from a timer that ClosePollTimer has already detached are dropped.
        If t Is Nothing OrElse Not ReferenceEquals(t, tmrPoll) Then Return '(old) timer
        ' Disarmed at once, so the one-shot timer cannot fire again while this tick runs.
        t.Enabled = False
        If blnStopPolling Then Return

        ' Sends a second DISCONNECT five seconds after DisconnectPacketLink if no DISCONNECTED
        ' line has reset the deadline. The deadline is set to MaxValue first, so this fires only
        ' once per deadline.
        If dttDisconnect < Now Then
            dttDisconnect = Date.MaxValue
            TNCCommandToSend("DISCONNECT")
        End If

        While queTNCStatus.Count > 0
            Dim strStatus As String = queTNCStatus.Dequeue.ToString
            VaraTrace("Status change: " & strStatus)
            ' Strings come only from QueueStatus. The first character picks the case; for "F", the
            ' remainder is passed on as the fault text.
            Select Case strStatus.Chars(0)
                Case "A"c
                    If strStatus = "AChannel Busy" Then
                        blnBusy = True
                    Else
                        blnBusy = False
                    End If
                Case "B"c
                    Dim strBuffer As String = strStatus.Substring(1)
                Case "C"c
                    OnDisconnected()
                Case "D"c
                    OnNewConnection()
                Case "F"c
                    OnLinkFault(strStatus.Substring(1))
            End Select
        End While

        'process telnet replies
        If Not IsNothing(objConnectedCall) AndAlso Not objConnectedCall.TelnetConnection Is Nothing Then
            ' Items with data are sent over the radio under the lock, then paced by 100 ms. If
            ' such an item also carries the Disconnect state, the link is closed after its data
            ' and the remaining items wait for a later tick. Empty items only report telnet state:
            ' Connected updates the display with the server name, and Disconnect closes the radio
            ' link.
            While objConnectedCall.TelnetConnection.queServer.Count > 0
                Dim objTelnetData As TelnetData = CType(objConnectedCall.TelnetConnection.queServer.Dequeue, TelnetData)
                If objTelnetData.Data.Length > 0 Then
                    SyncLock objConnectedCallsLock
                        PacketDataToSend(objTelnetData.Data, objTelnetData.ConnectionID)
                    End SyncLock
                    Thread.Sleep(100)
                    If objTelnetData.State = ELinkStates.Disconnect Then
                        DisconnectPacketLink(objTelnetData.ConnectionID)
                        Exit While
                    End If
                Else
                    'setup
                    Dim data As DisplayData
                    data.ConnectionID = objTelnetData.ConnectionID
                    Select Case objTelnetData.State
                        Case ELinkStates.Connected
                            Try
                                data.Callsign = objConnectedCall.Callsign
                                data.TelnetServer = objTelnetData.TelnetServer
                                data.StartTime = DateTime.UtcNow
                                queMainDisplay.Enqueue(data)
                            Catch
                            End Try
                        Case ELinkStates.Disconnect
                            DisconnectPacketLink(objTelnetData.ConnectionID)
                    End Select
                End If
            End While
        End If
        ' Each chunk is handed to the current call's telnet session. Chunks that arrive while
        ' there is no telnet session are dequeued and dropped.
        Dim numData As Integer = GetTNCDataQueueSnapshotCount()
        For i = 1 To numData
            Dim bytData As Byte() = Nothing
            If Not TryDequeueTNCData(bytData) Then
                Exit For
            End If
            ProcessReceivedData(bytData)
        Next

        ' Fires only when at least one IAMALIVE has been seen, the class is not shutting down and
        ' no restart is pending, and the last IAMALIVE is more than intVaraWatchdogTime seconds
        ' old. Clearing blnGotIAmAlive keeps it from firing again.
        If Not blnStoppingVaraTNC And Not blnRestartServer And blnGotIAmAlive And (DateTime.UtcNow - dttLastAliveTime).TotalSeconds > intVaraWatchdogTime Then
            queTNCEvents.Enqueue("RVara TNC has stopped reporting it's alive.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RVara TNC has stopped reporting it's alive.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnPoll] Vara TNC has stopped reporting it's alive.", True)
            Thread.Sleep(2000)
            blnGotIAmAlive = False
            blnRestartServer = True
        End If
        ' Nudges the telnet link when nothing has happened on it for 60 s but outbound data is
        ' pending. The Try also absorbs objConnectedCall being Nothing before the first
        ' connection.
        Try
            If Not objConnectedCall.TelnetConnection Is Nothing Then
                If objConnectedCall.TelnetConnection.objLastChannelEventTime.AddSeconds(60) < Now Then
                    If objConnectedCall.OutboundQueue.Count > 0 Then
                        objConnectedCall.TelnetConnection.KeepAlive()
                    End If
                End If
            End If
        Catch

        End Try

        If blnStopPolling Then Return 'On Release, don't re-enable the timer
        ' Re-arms only if this timer is still the current one, since ClosePollTimer may have
        ' detached it during the tick.
        If ReferenceEquals(t, tmrPoll) Then t.Enabled = True
    End Sub

    ''' <summary>
    ''' Triggered by the "D" status after a CONNECTED line set strRemoteCallsign. Resets session
    ''' flags and timestamps, and answers an invalid callsign with DISCONNECT. A new ConnectedCall
    ''' is built only when the connection id or callsign differs from the current one, so a repeated
    ''' notice for the same call is ignored.
    ''' </summary>
    Private Sub OnNewConnection()
        blnConnected = True
        blnSuppressEcho = False
        blnRequestDisconnect = False
        dttStartSession = Now
        dttEndSession = dttStartSession
        If Not IsValidCallsign(strRemoteCallsign) Then
            Log("RInvalid callsign, " & strRemoteCallsign & ", Disconnecting.")
            TNCCommandToSend("DISCONNECT")
            Exit Sub
        End If
        Dim strStream As String = "J"
        intConnectionId = GetConnectionId(intPort, strStream)
        If IsNothing(objConnectedCall) OrElse Not (objConnectedCall.ConnectionId = intConnectionId And objConnectedCall.Callsign = strRemoteCallsign) Then
            IoTrace("", "New Vara FM connection From " & strRemoteCallsign)
            If Not objMain Is Nothing Then
                ' Posts CLEAR only when the display currently shows no connections.
                If objMain.ConnectionDisplayIsEmpty() Then
                    queTNCEvents.Enqueue("CLEAR")
                End If
            End If

            queTNCEvents.Enqueue("P[" & intConnectionId.ToString() & "] Connection from " & strRemoteCallsign & " " & TimestampEx())

            If strVaraSignOn <> "" Then
                ' The sign-on text goes out over the radio before the telnet session is created.
                PacketTextToSend(strVaraSignOn & vbCrLf)
            End If


            ' The daily connect count rises even if the call is then dropped because CMS is
            ' unreachable.
            stcPortProperties(intPort).ConnectsDay += 1

            objConnectedCall = New ConnectedCall
            objConnectedCall.ConnectionId = intConnectionId
            objConnectedCall.Port = intPort
            objConnectedCall.Stream = strStream
            objConnectedCall.Callsign = strRemoteCallsign
            objConnectedCall.TelnetConnection = New TelnetConnection(objConnectedCall.Callsign, objConnectedCall.ConnectionId, True)
            objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)

            ' When CMS cannot be reached and no relay is configured, the radio link is dropped
            ' before any display entry or logon.
            If objWL2KInterop.CMSAvailable(False, 6, "") Is Nothing And Not stcSiteProperties.UseSOLRITRARelay Then 'CMS Unreachable and not using a Relay
                Me.DisconnectPacketLink(intConnectionId)
                Return
            End If

            Dim data As DisplayData
            data.ConnectionID = objConnectedCall.ConnectionId
            data.Callsign = objConnectedCall.Callsign
            data.TelnetServer = "connecting..."
            data.StartTime = DateTime.UtcNow
            queMainDisplay.Enqueue(data)
            objConnectedCall.TelnetConnection.Logon("Packet:VaraFMLogon")
            blnPauseTNCPolling = False
        End If
    End Sub

    ''' <summary>
    ''' Closes and detaches the telnet session but keeps the ConnectedCall object. Its id and
    ''' callsign are blanked, so the next CONNECTED always builds a new session. The display record
    ''' carries only the negated id, so 39 becomes -39. Assumes objConnectedCall already exists.
    ''' </summary>
    Private Sub OnDisconnected()
        If Not objConnectedCall.TelnetConnection Is Nothing Then
            objConnectedCall.TelnetConnection.Close()
            objConnectedCall.TelnetConnection = Nothing
        End If
        objConnectedCall.ConnectionId = -1
        objConnectedCall.Callsign = ""
        queTNCEvents.Enqueue("P[" & intConnectionId.ToString() & "] Disconnection " & strRemoteCallsign & " " & TimestampEx())
        Dim data As DisplayData
        data.ConnectionID = -intConnectionId
        queMainDisplay.Enqueue(data)
    End Sub

    Private Sub OnLinkFault(strFault As String)
        WriteException("[VaraFMSession.OnLinkFault] LINK FAULT REPORT: " & strFault, True)
    End Sub

    Private Sub Log(ByVal strText As String)
        queTNCEvents.Enqueue(strText & " " & TimestampEx())
    End Sub

    ''' <summary>
    ''' Hands text to the data port and adds its character count to intBytesQueued.
    ''' </summary>
    Private Sub PacketTextToSend(ByVal strText As String)
        intBytesQueued += strText.Length
        objIPPortData.DataToSend = strText
    End Sub

    ''' <summary>
    ''' Hands raw bytes to the data port and adds their length to intBytesQueued.
    ''' </summary>
    Private Sub PacketDataToSend(ByVal bytData As Byte(), intConnectionId As Integer)
        intBytesQueued += bytData.Length
        objIPPortData.DataToSendB = bytData
    End Sub

    Private Sub ProcessReceivedData(bytData As Byte())
        VaraTrace("Process input: " & ByteArrayToString(bytData))
        If Not objConnectedCall.TelnetConnection Is Nothing Then
            objConnectedCall.TelnetConnection.SendData(bytData)
        End If
    End Sub

    ''' <summary>
    ''' Sends DISCONNECT now and sets a 5 s deadline. At that deadline OnPoll repeats the command
    ''' unless the modem has confirmed with DISCONNECTED first.
    ''' </summary>
    Private Sub DisconnectPacketLink(intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink
        TNCCommandToSend("DISCONNECT")
        dttDisconnect = Now.AddSeconds(5)
    End Sub

    ''' <summary>
    ''' Runs on the IP*Works event thread and only enqueues; OnPoll consumes the chunks. Input is
    ''' ignored once a restart has been requested.
    ''' </summary>
    Private Sub OnDataIn(s As Object, e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        If blnRestartServer Then Return
        Dim blnReportOverflow As Boolean

        If Not TryQueueTNCData(e.TextB, blnReportOverflow) Then
            If blnReportOverflow Then
                ReportTNCDataQueueOverflow()
            End If
            Return
        End If

        If Not e.TextB Is Nothing AndAlso e.TextB.Length > 0 Then 'ignore if no data
            VaraTrace("In data: " & e.Text)
        End If
    End Sub

    'Convert a channel and stream to the overall data/telnet port index
    Private Function GetConnectionId(Port As Integer, Optional Stream As String = "A") As Integer
        ' The stream's position in the ten-letter list gives the stream number, so the id is 10 *
        ' Port + index. Port 2 with "J" gives 29; a letter outside the list gives -1.
        Dim chrStream As Integer = "ABCDEFGHIJ".IndexOf(Stream)
        If chrStream = -1 Then
            Return -1
        Else
            Return 10 * Port + chrStream
        End If
    End Function

    ''' <summary>
    ''' Maps modem link-state words. Only DISCONNECTING, which stamps the end time, and
    ''' DISCONNECTED, which clears blnConnected, change state; the other listed words are accepted
    ''' with no action.
    ''' </summary>
    Private Sub OnNewLinkStatus(ByVal strStatus As String)
        VaraTrace("New link status: " + strStatus)
        Select Case strStatus
            Case "CONNECTPENDING", "OFFLINE"
            Case "DISCONNECTED"
                ' Whole minutes between the session stamps. When end equals start, the time since
                ' the start is used instead.
                Dim intTimeConnected As Integer = dttEndSession.Subtract(dttStartSession).TotalMinutes
                If intTimeConnected = 0 Then intTimeConnected = Now.Subtract(dttStartSession).TotalMinutes

                blnConnected = False
            Case "CONNECTING"
            Case "ISS"
            Case "ISSModeShift"
            Case "IRS"
            Case "IRSModeShift"
            Case "IRStoISS"
            Case "DISCONNECTING"
                dttEndSession = DateTime.Now
        End Select
    End Sub

    ''' <summary>
    ''' Runs on the IP*Works thread, once per CR-delimited line. OK and WRONG release a waiting
    ''' TNCCommandToSend, and IAMALIVE updates the watchdog directly. Other lines become QueueStatus
    ''' entries for OnPoll. Frequent lines (BUSY, BUFFER, PTT, IAMALIVE) are kept out of the trace.
    ''' </summary>
    Private Sub OnTNCCommandResponse(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        Dim strResponse As String = e.Text.Trim.ToUpper
        If strResponse = "" Then Return
        If Not strResponse.StartsWith("BUSY") And Not strResponse.StartsWith("BUFFER") And Not strResponse.StartsWith("PTT") And Not strResponse.StartsWith("IAMALIVE") Then VaraTrace(" In: " & strResponse)

        Dim strWords() As String
        ' Split on single spaces. Lines of two or more words go to the first Select, and
        ' single-word lines go to the second.
        strWords = strResponse.ToUpper.Split(" ")
        If strWords.Length > 1 Then
            Select Case strWords(0).Trim
                Case "BUSY"
                    If strWords(1).Trim = "ON" Then
                        blnBusy = True
                        QueueStatus("AChannel Busy")
                    Else
                        blnBusy = False
                        QueueStatus("AChannel Free")
                    End If
                Case "PTT"
                Case "CONNECTED"
                    strVaraFMConnectionRate = strVaraFMBaudRate
                    ' The second word is the remote callsign with every "-0" removed, so "ABC-0"
                    ' becomes "ABC". A last word of WIDE sets the rate to 9600; otherwise it stays
                    ' at the configured baud rate.
                    strRemoteCallsign = strWords(1).Replace("-0", "")
                    If strWords.Length >= 3 Then
                        If strWords(strWords.Length - 1) = "WIDE" Then
                            strVaraFMConnectionRate = "9600"
                        End If
                    End If
                    QueueStatus("D")
                Case "BUFFER"
                    'update latest measured buffer status
                    Dim bytBuffer As Integer
                    Try
                        ' Negative values clamp to 0. A non-numeric value makes CInt throw, and
                        ' the Catch logs the whole line.
                        bytBuffer = Math.Max(0, CInt(strWords(1)))
                        Dim bytDelta As Integer = Math.Max(0, intBytesQueued - bytBuffer)
                    Catch
                        WriteException("[ArdopSession.OnWmCommandResponse] BUFFERS response: " & strResponse, True)
                    End Try
            End Select
        Else
            Select Case strWords(0)
                Case "OK"
                    blnCmdOK = True
                    blnCmd = True
                Case "WRONG"
                    blnCmdOK = False
                    blnCmd = True
                ' Confirms the link is down: cancels the pending DISCONNECT resend, then queues
                ' channel free followed by the disconnect status, in that order.
                Case "DISCONNECTED"
                    intOffset = 0
                    blnSuppressEcho = False
                    dttDisconnect = Date.MaxValue
                    QueueStatus("AChannel Free")
                    QueueStatus("CDISCONNECTED")
                Case "IAMALIVE"
                    ' Stored in UTC, matching the UtcNow comparison in the OnPoll watchdog.
                    dttLastAliveTime = DateTime.UtcNow
                    blnGotIAmAlive = True
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Handles unexpected loss of the command socket: announce, log, wait 2 s, then request a
    ''' restart. Nothing happens while Release is running or a restart is already pending, so only
    ''' one request is made. The next three handlers apply the same rule to command-port errors and
    ''' to data-port disconnects and errors.
    ''' </summary>
    Private Sub OnTNCCommandDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objIPPortCommands.OnDisconnected
        If Not blnStoppingVaraTNC And Not blnRestartServer Then
            queTNCEvents.Enqueue("RConnection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RConnection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCCommandDisconnected] Connection to Vara FM TNC disconnected", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub

    Private Sub OnCommandPortError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs) Handles objIPPortCommands.OnError
        If Not blnStoppingVaraTNC And Not blnRestartServer Then
            queTNCEvents.Enqueue("RError on command connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RError on command connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCCommandDisconnected] Error on command connection to Vara FM TNC", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub

    Private Sub OnTNCDataDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objIPPortData.OnDisconnected
        If Not blnStoppingVaraTNC And Not blnRestartServer Then
            queTNCEvents.Enqueue("RData connection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RData connection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCDataDisconnected] Data connection to Vara FM TNC disconnected", True)
            Thread.Sleep(2000)
            blnRestartServer = True 'block further queuing to application
        End If
    End Sub

    Private Sub OnDataError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportErrorEventArgs) Handles objIPPortData.OnError
        If Not blnStoppingVaraTNC And Not blnRestartServer Then
            queTNCEvents.Enqueue("RError on data connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RError on data connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCDataDisconnected] Error on data connection to Vara FM TNC", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub

    ''' <summary>
    ''' Only producer for queTNCStatus; the first letter of each string selects the case in OnPoll.
    ''' </summary>
    Private Sub QueueStatus(ByVal strStatus As String)
        queTNCStatus.Enqueue(strStatus)
    End Sub

    ''' <summary>
    ''' The body is empty, so trace calls in this class produce no output.
    ''' </summary>
    Private Sub VaraTrace(ByVal strText As String)
    End Sub

End Class
