' Drives a VARA FM modem program over two TCP links: a command socket carrying CR-terminated text
' lines and a data socket carrying raw bytes. If configured, it launches the modem process first.
' Initialize opens both sockets, appends a port entry to the shared port table, sends MYCALL and
' LISTEN ON, and starts a one-shot poll timer. The socket event handlers only enqueue: command
' replies become one-letter status codes in queTNCStatus, and received bytes go to queTNCData.
' OnPoll, which rearms itself at its end, drains those queues, relays a single call's traffic
' between the radio link and its TelnetConnection, and schedules disconnects. Socket drops, socket
' errors or a silent IAMALIVE watchdog set blnRestartServer, while Release stops polling, closes
' the sockets and kills a modem this instance launched.
Option Compare Text

Imports System.Threading
Imports System.ComponentModel
Imports System.IO
Imports nsoftware.IPWorks

''' <summary>
''' Holds at most one call at a time in objConnectedCall; a new connection that is not a callback
''' replaces it.
''' </summary>
Public Class ServerVaraFM
    Implements ITNCDriver

    ''' <summary>
    ''' Process id returned by Shell in LaunchVaraFM; Release uses it to find and kill the modem and
    ''' sets it to -1 once the process has exited.
    ''' </summary>
    Private intTNCProcessId As Integer
    ''' <summary>
    ''' True only when this instance started the modem itself, which is the only case in which
    ''' Release kills the process.
    ''' </summary>
    Private blnLaunchedVaraTNC As Boolean = False

    Private blnIsOpen As Boolean = False
    ''' <summary>
    ''' Cleared by TNCCommandToSend before each send and set by OnTNCCommandResponse when an OK or
    ''' WRONG line arrives; blnCmdOK records which of the two it was.
    ''' </summary>
    Private blnCmd As Boolean = False
    Private blnCmdOK As Boolean = True
    ''' <summary>
    ''' Checked at the top of OnPoll; Release sets it so that a tick already in flight exits without
    ''' re-enabling the timer.
    ''' </summary>
    Private blnStopPolling As Boolean = False
    Private blnBusy As Boolean = False
    Private blnConnected As Boolean = False
    Private blnPauseTNCPolling As Boolean = False
    ''' <summary>
    ''' Running total of bytes handed to the data socket by PacketTextToSend and PacketDataToSend.
    ''' </summary>
    Private intBytesQueued As Integer = 0
    Private intOffset As Integer = 0
    ''' <summary>
    ''' Index of this driver's entry in stcPortProperties; stays -1 until Initialize appends the
    ''' entry.
    ''' </summary>
    Private intPort As Integer = -1
    ''' <summary>
    ''' Deadline for a follow-up DISCONNECT; Date.MaxValue means none is pending.
    ''' DisconnectPacketLink sets it 5 s ahead, OnPoll fires it once, and a DISCONNECTED reply
    ''' clears it.
    ''' </summary>
    Private dttDisconnect As Date = Date.MaxValue
    Private WithEvents objIPPortData As Ipport
    Private WithEvents objIPPortCommands As Ipport
    Private strRemoteCallsign As String = ""
    ''' <summary>
    ''' Derived by GetConnectionId from intPort and the stream letter; it keeps its last value after
    ''' a disconnect so that the log line and display entry can use it.
    ''' </summary>
    Private intConnectionId As Integer = -1
    Private blnSuppressEcho As Boolean = False
    Private blnRequestDisconnect As Boolean = False
    Private dttStartSession As Date
    Private dttEndSession As Date
    Private blnStoppingVaraTNC As Boolean = False

    ''' <summary>
    ''' The watchdog in OnPoll is armed only after the first IAMALIVE, so a modem that never sends
    ''' one is not restarted; the allowed silence is intVaraWatchdogTime seconds.
    ''' </summary>
    Private blnGotIAmAlive As Boolean = False
    Private dttLastAliveTime As Date = Date.MinValue
    Private intVaraWatchdogTime As Integer = 180

    ''' <summary>
    ''' Taken around each data-socket send of outbound telnet data in OnPoll.
    ''' </summary>
    Private objConnectedCallsLock As Object = New Object
    Private tmrPoll As New System.Timers.Timer
    Private objConnectedCall As ConnectedCall

    ''' <summary>
    ''' Synchronized because the socket event handlers write these queues while OnPoll, raised by a
    ''' System.Timers.Timer on a thread-pool thread, reads them.
    ''' </summary>
    Private queTNCData As Queue = Queue.Synchronized(New Queue)
    Private queTNCStatus As Queue = Queue.Synchronized(New Queue)
    Private queBufferStatus As Queue = Queue.Synchronized(New Queue)

    ' Initialize VARA FM session
    Public Sub New()

        ' AutoReset is False so each Elapsed runs once; OnPoll disables the timer on entry and
        ' re-enables it on exit, so ticks never overlap. The timer stays off until Initialize
        ' starts it.
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = False
        AddHandler tmrPoll.Elapsed, AddressOf OnPoll

    End Sub


    ' Initialize VARA
    Private Function Initialize() As Boolean Implements ITNCDriver.Initialize

        '*** Launch VARA and connect to it.
        blnGotIAmAlive = False

        ' Read from the INI file with a default path; a missing file fails Initialize before any
        ' socket is opened.
        Dim strVaraProgramFile As String = objINIFile.GetString("Vara FM TNC", "Vara Program File", "C:\VARA FM\VaraFM.exe")

        If File.Exists(strVaraProgramFile) = False Then
            queTNCEvents.Enqueue("R*** Unable to find Vara FM TNC -- " & strVaraProgramFile)
            WriteTNCEvents("/// Unable to set host mode")
            Return False
        End If

        ' Without blnLaunchVaraFM, the modem is assumed to be already running at
        ' strVaraTNCAddress.
        If blnLaunchVaraFM Then
            intTNCProcessId = LaunchVaraFM()
            If intTNCProcessId <= 0 Then
                queTNCEvents.Enqueue("R*** Failure to start Vara FM TNC")
                WriteTNCEvents("/// Failure to start Vara FM TNC")
                Return False
            End If
            queTNCEvents.Enqueue("G*** Launched Vara FM TNC for channel " & stcVaraPortProperties.Callsign)
            WriteTNCEvents("GLaunched Vara FM TNC for channel " & stcVaraPortProperties.Callsign)
            blnLaunchedVaraTNC = True
            ' The process id is kept in the INI file while the modem runs; Release writes -1 back.
            objINIFile.WriteInteger("Vara FM TNC", "Process Id", intTNCProcessId)
            objINIFile.Flush()

            ' Gives the freshly started process a second before the command-socket connect.
            Thread.Sleep(1000)
        End If
        blnFirstStartOfVaraFM = False
        ' The command port is opened before the data port; a failure at either step makes
        ' Initialize return False.
        If OpenCommandPort() Then
            queTNCEvents.Enqueue("G*** Successfully opened VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
            WriteTNCEvents("/// Successfully opened VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)

        Else
            queTNCEvents.Enqueue("R*** Cannot open VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
            WriteTNCEvents("/// Cannot open VARA FM TNC command port " & strVaraTNCAddress & ":" & intVaraCommandPort.ToString)
            Return False
        End If

        If OpenDataPort() Then
        Else
            queTNCEvents.Enqueue("R*** Cannot open VARA FM TNC data port " & strVaraTNCAddress & ":" & intVaraDataPort.ToString)
            WriteTNCEvents("/// Cannot open VARA FM TNC data port " & strVaraTNCAddress & ":" & intVaraDataPort.ToString)
            Return False
        End If

        ' Pauses again after both sockets connect, before the port table entry is added and the
        ' first commands are sent.
        Thread.Sleep(1000)

        '*** Make a hole in the port sharing array

        intPort = stcPortProperties.Length
        ' For example, with two existing entries intPort becomes 2, ReDim Preserve grows the array
        ' to indices 0..2, NumberOfPorts becomes 3, and entry 2 receives the VARA settings.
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

        ' Polling runs at 200 ms from here on, in place of the 100 ms set in the constructor.
        tmrPoll.Interval = 200
        tmrPoll.AutoReset = False

        ' Cleared before the timer starts, since an earlier Release leaves it set.
        blnStopPolling = False
        tmrPoll.Enabled = True

        ' MYCALL blocks for up to 10 s waiting for OK or WRONG; LISTEN ON returns right after
        ' sending, because TNCCommandToSend does not wait on LISTEN commands.
        TNCCommandToSend("MYCALL " & stcVaraPortProperties.Callsign)
        TNCCommandToSend("LISTEN ON")
        blnIsOpen = True

        Return True

    End Function

    ''' <summary>
    ''' Starts the modem with the arguments TCPIP, host and command port. Shell returns the new
    ''' process id, and any exception maps to -1, which Initialize treats as failure (&lt;= 0).
    ''' </summary>
    Private Function LaunchVaraFM() As Integer

        queTNCEvents.Enqueue("G*** Launching Vara FM TNC -- " & strVaraProgramFile)

        Dim intTNCProcessId As Integer = -1
        Try
            intTNCProcessId = Shell("""" & strVaraProgramFile & """ TCPIP " & strVaraTNCAddress & " " & intVaraCommandPort.ToString, AppWinStyle.MinimizedFocus)
        Catch ex As Exception
            intTNCProcessId = -1
        End Try

        Return intTNCProcessId

    End Function


    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage

    End Sub


    ' Shut down Vara
    Public Sub Release() Implements ITNCDriver.Release

        ' Both flags are set before the sockets close, so the disconnect and error handlers raised
        ' during shutdown see blnStoppingVaraTNC and do not request a restart, and OnPoll stops
        ' rearming.
        blnStoppingVaraTNC = True
        blnStopPolling = True
        tmrPoll.Enabled = False

        queTNCEvents.Enqueue("GClosing connection to Vara FM TNC.")
        queTCPEvents.Enqueue("GClosing connection to Vara FM TNC.")

        If objIPPortData IsNot Nothing Then
            objIPPortData.Disconnect()
            ' Pumps the Windows message queue between Disconnect and Dispose.
            System.Windows.Forms.Application.DoEvents()
            objIPPortData.Dispose()
            objIPPortData = Nothing
        End If

        If objIPPortCommands IsNot Nothing Then
            objIPPortCommands.Disconnect()
            System.Windows.Forms.Application.DoEvents()
            objIPPortCommands.Dispose()
            objIPPortCommands = Nothing
        End If

        If blnLaunchedVaraTNC Then
            Dim blnVaraIsOpen As Boolean
            Try
                ' The process list is scanned first because Process.GetProcessById throws when no
                ' process has that id.
                Dim colProcesses() As Process = System.Diagnostics.Process.GetProcesses()

                For i As Integer = 0 To colProcesses.Length - 1
                    If colProcesses(i).Id = intTNCProcessId Then
                        blnVaraIsOpen = True
                        Exit For
                    End If
                Next

                If blnVaraIsOpen Then
                    Try
                        Dim objProcesses As Process = System.Diagnostics.Process.GetProcessById(intTNCProcessId)
                        If Not objProcesses Is Nothing Then
                            Try
                                objProcesses.Kill()
                            Catch
                                WriteTNCEvents("/// Error 0 shutting down Vara TNC " & Err.Description)
                                WriteException("/// Error 0 shutting down Vara TNC " & Err.Description, True)
                            End Try
                            ' Waits up to 151 steps of 100 ms (about 15 s) for the killed process
                            ' to exit, then resets the stored id.
                            For i As Integer = 0 To 150
                                Thread.Sleep(100)
                                If objProcesses.HasExited Then
                                    intTNCProcessId = -1
                                    Exit For
                                End If
                            Next
                        End If
                    Catch
                        WriteTNCEvents("/// Error 1 shutting down Vara TNC " & Err.Description)
                        WriteException("/// Error 1 shutting down Vara TNC " & Err.Description, True)
                    End Try
                End If

            Catch
                WriteTNCEvents("/// Error 2 shutting down Vara TNC " & Err.Description)
                WriteException("/// Error 2 shutting down Vara TNC " & Err.Description, True)
            End Try
        End If

        ' Written whether or not this instance launched the modem.
        objINIFile.WriteInteger("Vara FM TNC", "Process Id", -1)

    End Sub


    ''' <summary>
    ''' Delegates to the TelnetConnection of the current call; it does nothing when no call or
    ''' telnet session exists.
    ''' </summary>
    Public Sub SysopDisconnect(intPort As Integer, strStream As String)

        ' ============ Force disconnection of active connection ========

        If Not IsNothing(objConnectedCall) AndAlso objConnectedCall.TelnetConnection IsNot Nothing Then
            objConnectedCall.TelnetConnection.SysopDisconnect()
        End If

    End Sub


    ' =========== Open client connection to VARA ==================

    ' 1. Command port
    Private Function OpenCommandPort() As Boolean

        Dim dttTimeout As Date = Now

        objIPPortCommands = New Ipport
        Try
            With objIPPortCommands
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                ' With EOL set to CR, the component delivers each CR-terminated reply as its own
                ' OnDataIn event, so OnTNCCommandResponse sees one reply per call.
                .EOL = vbCr
                .RemoteHost = strVaraTNCAddress
                .RemotePort = intVaraCommandPort
                ' Toggling Connected from False to True opens the connection; success is judged
                ' afterwards from the Connected property, and any exception returns False.
                .Connected = False
                Thread.Sleep(10)
                blnCmd = False
                .Connected = True
                Thread.Sleep(100)
            End With
        Catch
            Return False
        End Try

        If objIPPortCommands.Connected Then
            Return True
        Else
            Return False
        End If

    End Function


    ' 2. Data port
    Private Function OpenDataPort() As Boolean

        objIPPortData = New Ipport
        Try
            With objIPPortData
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(strVaraTNCAddress, intVaraDataPort)
            End With
        Catch
            Return False
        End Try

        ' Connect may complete asynchronously, so Connected is polled every 100 ms for up to 10 s
        ' before the result is returned.
        Dim dttTimeout As Date = Now.AddSeconds(10)
        While dttTimeout >= Now
            If objIPPortData.Connected Then Exit While
            Thread.Sleep(100)
        End While

        Return objIPPortData.Connected

    End Function


    ' ============= Send command to VARA TNC =============

    Public Function TNCCommandToSend(strCommand As String) As Boolean

        ' With no command socket, or one that is not connected, the command is dropped and True is
        ' returned, which callers read as success.
        If objIPPortCommands Is Nothing Then Return True

        ' Cleared before sending so that a reply to an earlier command cannot end this wait.
        blnCmd = False

        If objIPPortCommands.Connected = False Then Return True

        Try
            objIPPortCommands.Send(GetBytes(strCommand & vbCr))
        Catch
            Return False
        End Try
        Thread.Sleep(10)
        VaraTrace("Out: " & strCommand)

        ' These commands get no wait, and blnCmd is set locally. Under Option Compare Text the =
        ' tests are case-insensitive, while StartsWith is a String method and is not affected by
        ' that option.
        If strCommand = "DISCONNECT" Or strCommand = "ABORT" Or strCommand.StartsWith("LISTEN") Then
            blnCmdOK = True
            blnCmd = True
            Return True
        End If

        ' Polls every 10 ms for up to 10 s. True is returned for both OK and WRONG, and False only
        ' on timeout. Because OnPoll calls this, a slow reply can stall a poll pass for up to 10
        ' s.
        Dim dttTimeout As Date = Now.AddSeconds(10)
        Do
            Thread.Sleep(10)
            If blnCmd Then Return True
        Loop Until dttTimeout < Now

        WriteTNCEvents("/// Timeout while waiting for reply from VARA TNC to command.")

        Return False

    End Function


    ' ================== Polling loop to process commands from user ====================
    Private Sub OnPoll(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        ' Disabled first; the early exit below leaves the timer off, which is how Release stops
        ' polling for good.
        tmrPoll.Enabled = False


        If blnStopPolling Then Exit Sub

        ' == Check if time to disconnect

        If Now > dttDisconnect Then
            ' Reset before sending, so the scheduled DISCONNECT is sent exactly once.
            dttDisconnect = Date.MaxValue
            TNCCommandToSend("DISCONNECT")
        End If

        ' == Report any status changes

        While queTNCStatus.Count > 0
            Dim strStatus As String = queTNCStatus.Dequeue.ToString()
            VaraTrace("Status change: " & strStatus)

            ' The first letter selects the kind of status: A for busy/free, C for disconnected, D
            ' for connected, F for link fault. For example, "BUSY ON" from the modem arrives here
            ' as "AChannel Busy" and sets blnBusy.
            Select Case strStatus.Chars(0)
                Case "A" ' ARQ change
                    If strStatus = "AChannel Busy" Then
                        blnBusy = True
                    Else
                        blnBusy = False
                    End If

                Case "B" ' Buffer use was updated.
                    Dim strText As String = strStatus.Substring(1)

                Case "C" ' Disconnected
                    OnDisconnected()

                Case "D" ' Connected
                    OnNewConnection()

                Case "F" ' Link fault
                    OnLinkFault(strStatus.Substring(1))
            End Select

        End While

        ' == Send any outbound data

        If IsNothing(objConnectedCall) = False AndAlso objConnectedCall.TelnetConnection IsNot Nothing Then
            While objConnectedCall.TelnetConnection.queServer.Count > 0
                Dim objTelnetData As TelnetData = objConnectedCall.TelnetConnection.queServer.Dequeue
                If objTelnetData.Data.Length > 0 Then

                    ' Dispatch any data to the user
                    SyncLock objConnectedCallsLock
                        PacketDataToSend(objTelnetData.Data, objTelnetData.ConnectionID)
                    End SyncLock
                    Thread.Sleep(100)

                    If objTelnetData.State = ELinkStates.Disconnect Then
                        DisconnectPacketLink(objTelnetData.ConnectionID)
                        Exit While
                    End If
                Else

                    ' Display the current state
                    Dim objDisplayData As DisplayData
                    objDisplayData.ConnectionID = objTelnetData.ConnectionID
                    Select Case objTelnetData.State
                        Case ELinkStates.Connected
                            Try
                                objDisplayData.Callsign = objConnectedCall.Callsign
                                objDisplayData.TelnetServer = objTelnetData.TelnetServer
                                objDisplayData.StartTime = Date.UtcNow
                                queMainDisplay.Enqueue(objDisplayData)
                            Catch
                            End Try
                        Case ELinkStates.Disconnect
                            DisconnectPacketLink(objTelnetData.ConnectionID)
                    End Select
                End If
            End While
        End If

        ' == Process any data received from the TNC

        While queTNCData.Count > 0
            Dim bytData() As Byte = queTNCData.Dequeue
            ProcessReceivedData(bytData)
        End While

        ' Restart VARA if it has not checked in within the watchdog period.  Restarting the server will restart VARA FM
        If blnStoppingVaraTNC = False And blnRestartServer = False And blnGotIAmAlive = True And (Date.UtcNow - dttLastAliveTime).TotalSeconds > intVaraWatchdogTime Then
            queTNCEvents.Enqueue("RVara TNC has stopped reporting it's alive.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RVara TNC has stopped reporting it's alive.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnPoll] Vara TNC has stopped reporting it's alive.", True)
            Thread.Sleep(2000)
            blnGotIAmAlive = False
            blnRestartServer = True
        End If

        ' Send a NOOP to check if the user's WL2K session is still active.
        Try
            If Not (objConnectedCall.TelnetConnection Is Nothing) AndAlso
                (objConnectedCall.TelnetConnection.objLastChannelEventTime.AddSeconds(60) < Now) AndAlso
                (objConnectedCall.OutboundQueue.Count > 0) Then
                objConnectedCall.TelnetConnection.KeepAlive()
            End If
        Catch
        End Try

        ' Rearms the one-shot timer for the next pass.
        tmrPoll.Enabled = True

    End Sub

    ' ==================== Events to analyze link state changes ==============

    Private Sub OnNewConnection()
        ' Runs on the poll thread after a "D" status; strRemoteCallsign was stored by the
        ' CONNECTED reply before "D" was queued.
        blnConnected = True
        blnSuppressEcho = False
        blnRequestDisconnect = False
        dttStartSession = Now
        dttEndSession = dttStartSession

        ' An invalid callsign gets a DISCONNECT, and no ConnectedCall is created.
        If Not IsValidCallsign(strRemoteCallsign) Then
            Log("Invalid callsign, " & strRemoteCallsign & ", Disconnecting.")
            TNCCommandToSend("DISCONNECT")
            Exit Sub
        End If

        ' The stream letter is fixed at "J", so the id is 10 * intPort + 9; for port 2 that gives
        ' 29.
        Dim strStream As String = "J"
        intConnectionId = GetConnectionId(intPort, strStream)

        ' A matching id and callsign keep the existing session. OnDisconnected resets ConnectionId
        ' to -1 and Callsign to "", so after a normal disconnect this branch is not taken.
        If (Not IsNothing(objConnectedCall) AndAlso (objConnectedCall.ConnectionId = intConnectionId And objConnectedCall.Callsign = strRemoteCallsign)) Then
            ' We are being called back.
        Else
            IoTrace("", "New Vara FM connection From " & strRemoteCallsign)
            ' "CLEAR" is queued only when the connections grid is empty.
            If Main.grdConnections.Rows.Count = 0 Then queTNCEvents.Enqueue("CLEAR")
            queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] Connection from " & strRemoteCallsign & " " & TimestampEx())

            ' The sign-on text goes out over the data socket before the telnet session is created.
            If strVaraSignOn <> "" Then PacketTextToSend(strVaraSignOn & vbCrLf)

            stcPortProperties(intPort).ConnectsDay += 1

            ' Save information on this connectiom to array.
            objConnectedCall = New ConnectedCall
            objConnectedCall.ConnectionId = intConnectionId
            objConnectedCall.Port = intPort
            objConnectedCall.Stream = strStream
            objConnectedCall.Callsign = strRemoteCallsign
            objConnectedCall.TelnetConnection = New TelnetConnection(objConnectedCall.Callsign, objConnectedCall.ConnectionId, True)
            objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)  ' Stores data until it can be sent to user

            ' Abort if no CMS is available
            If objWL2KInterop.CMSAvailable(False, 6, "") Is Nothing And stcSiteProperties.UseSOLRITRARelay = False Then
                DisconnectPacketLink(intConnectionId)
                Exit Sub
            End If

            Dim objDisplayData As DisplayData
            objDisplayData.ConnectionID = objConnectedCall.ConnectionId
            objDisplayData.Callsign = objConnectedCall.Callsign
            objDisplayData.TelnetServer = "connecting..."
            objDisplayData.StartTime = Date.UtcNow
            queMainDisplay.Enqueue(objDisplayData)

            ' Starts the server-side session; its replies come back through queServer, which
            ' OnPoll drains.
            objConnectedCall.TelnetConnection.Logon("Packet:VaraFMLogon")

            blnPauseTNCPolling = False
        End If

    End Sub

    Private Sub OnDisconnected()

        ' "C" is queued whenever the modem reports DISCONNECTED, which may come with no open
        ' session.
        If objConnectedCall Is Nothing OrElse objConnectedCall.TelnetConnection Is Nothing Then Exit Sub
        ' Closing and clearing the TelnetConnection makes ProcessReceivedData and the OnPoll
        ' sender skip later traffic until the next connection.
        objConnectedCall.TelnetConnection.Close()
        objConnectedCall.TelnetConnection = Nothing
        objConnectedCall.ConnectionId = -1
        objConnectedCall.Callsign = ""

        queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] Disconnection " & strRemoteCallsign & " " & TimestampEx())

        Dim objDisplayData As DisplayData
        ' Only the id is set, and it is negated, so for example connection 29 is posted as -29.
        objDisplayData.ConnectionID = -intConnectionId
        queMainDisplay.Enqueue(objDisplayData)

    End Sub

    Private Sub OnLinkFault(strFault As String)
        WriteException("[VaraFMSession.OnLinkFault] LINK FAULT REPORT: " & strFault, True)
    End Sub

    Private Sub Log(strText As String)
        queTNCEvents.Enqueue(strText & " " & TimestampEx())
    End Sub

    ''' <summary>
    ''' Both send helpers add the length to intBytesQueued before assigning the outgoing data to the
    ''' data socket.
    ''' </summary>
    Private Sub PacketTextToSend(strText As String)
        intBytesQueued += strText.Length
        objIPPortData.DataToSend = strText
    End Sub

    Private Sub PacketDataToSend(bytData() As Byte, intConnectionId As Integer)
        intBytesQueued += bytData.Length
        objIPPortData.DataToSendB = bytData
    End Sub

    Private Sub ProcessReceivedData(bytData() As Byte)

        VaraTrace("Process input: " & ByteArrayToString(bytData))

        ' Radio data that arrives with no active telnet session is discarded after tracing.
        If objConnectedCall Is Nothing OrElse objConnectedCall.TelnetConnection Is Nothing Then Exit Sub
        objConnectedCall.TelnetConnection.SendData(bytData)

    End Sub

    Private Sub DisconnectPacketLink(intConnectionId As Integer)
        ' Sends DISCONNECT now and schedules a second one 5 s later in OnPoll; a DISCONNECTED
        ' reply from the modem clears that schedule first.
        TNCCommandToSend("DISCONNECT")
        dttDisconnect = Now.AddSeconds(5)
    End Sub

    ' Get data from TNC
    Private Sub OnDataIn(sender As Object, e As IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        VaraTrace("In data: " & e.Text)
        ' Only the raw bytes (TextB) are queued; OnPoll processes them.
        queTNCData.Enqueue(e.TextB)
    End Sub


    ' ==================== Get unique ID for each data link ==============

    Private Function GetConnectionId(Port As Integer, Optional Stream As String = "A") As Integer

        ' The stream letter's position in "ABCDEFGHIJ" is the last digit: port 3 with stream "J"
        ' gives 10 * 3 + 9 = 39, and a letter outside that list gives -1.
        Dim intPos As Integer = "ABCDEFGHIJ".IndexOf(Stream)
        If intPos = -1 Then Return -1
        Return 10 * Port + intPos

    End Function


    ' ============ Get state changes from Varahf.exe ==========

    Private Sub OnNewLinkStatus(strStatus As String)
        VaraTrace("New link status: " & strStatus)

        Select Case strStatus
            Case "CONNECTPENDING", "OFFLINE"
            Case "DISCONNECTED"
                ' Session length in minutes from start to DISCONNECTING; when no end was recorded
                ' (end equals start), it is measured up to now instead.
                Dim intDuration As Double = dttEndSession.Subtract(dttStartSession).TotalMinutes
                If intDuration = 0 Then intDuration = Now.Subtract(dttStartSession).TotalMinutes

                Dim blnNewConnection As Boolean = blnConnected
                blnConnected = False
            Case "CONNECTING", "ISS", "ISSModeShift", "IRS", "IRSModeShift", "IRStoISS"
            Case "DISCONNECTING"
                dttEndSession = Now
        End Select

    End Sub


    ' ========= Process any responses to TNC commands ===========
    Private Sub OnTNCCommandResponse(sender As Object, e As IpportDataInEventArgs) Handles objIPPortCommands.OnDataIn
        ' Replies are trimmed and upper-cased; blank lines are ignored. Routine BUSY, BUFFER, PTT
        ' and IAMALIVE lines are left out of the trace.
        Dim strResponse As String = e.Text.Trim().ToUpper
        If strResponse = "" Then Exit Sub
        If strResponse.StartsWith("BUSY") = False And strResponse.StartsWith("BUFFER") = False And strResponse.StartsWith("PTT") = False And strResponse.StartsWith("IAMALIVE") = False Then VaraTrace(" In: " & strResponse)

        ' Split on spaces: replies with two or more words go to the first Select, single-word
        ' replies to the second.
        Dim strFields() As String = strResponse.ToUpper.Split(" ")
        If strFields.Length > 1 Then
            Select Case strFields(0).Trim
                Case "BUSY"
                    ' Any value other than ON counts as channel free.
                    If strFields(1).Trim = "ON" Then
                        blnBusy = True
                        QueueStatus("AChannel Busy")
                    Else
                        blnBusy = False
                        QueueStatus("AChannel Free")
                    End If

                Case "PTT"

                Case "CONNECTED"
                    ' The rate starts from the configured baud and becomes "9600" when the last
                    ' word is WIDE. The length check ensures there is a word after the callsign,
                    ' and every "-0" is removed from the callsign.
                    strVaraFMConnectionRate = strVaraFMBaudRate
                    strRemoteCallsign = strFields(1).Replace("-0", "")
                    If strFields.Length >= 3 Then
                        ' If the last word in the connected string is "WIDE" we are connected in 
                        ' VARA FM WIDE (9600 baud) mode
                        If strFields(strFields.Length - 1) = "WIDE" Then
                            strVaraFMConnectionRate = "9600"
                        End If
                    End If
                    ' Queued only after the callsign is stored, because OnNewConnection reads
                    ' strRemoteCallsign.
                    QueueStatus("D")


                Case "BUFFER"
                    Try
                        ' A non-numeric count makes CInt throw, and the Catch logs the whole
                        ' reply.
                        Dim intQueue As Integer = Math.Max(0, CInt(strFields(1)))
                        Dim intBytesSent As Integer = Math.Max(0, intBytesQueued - intQueue)

                    Catch
                        WriteException("[ArdopSession.OnWmCommandResponse] BUFFERS response: " & strResponse, True)
                    End Try

                Case Else
            End Select

        Else
            Select Case strFields(0)
                ' Either reply sets blnCmd to release the waiting TNCCommandToSend; blnCmdOK tells
                ' the two apart.
                Case "OK"
                    blnCmdOK = True
                    blnCmd = True

                Case "WRONG"
                    blnCmdOK = False
                    blnCmd = True

                ' Clears any pending follow-up DISCONNECT and queues "channel free" before "C", so
                ' both are handled in order in the same poll pass.
                Case "DISCONNECTED"
                    intOffset = 0
                    blnSuppressEcho = False
                    dttDisconnect = Date.MaxValue
                    QueueStatus("AChannel Free")
                    QueueStatus("CDISCONNECTED")

                Case "IAMALIVE"
                    ' Each IAMALIVE refreshes the watchdog time in UTC and arms the watchdog.
                    dttLastAliveTime = Date.UtcNow
                    blnGotIAmAlive = True
            End Select
        End If

    End Sub

    Private Sub OnTNCCommandDisconnected(sender As Object, e As IpportDisconnectedEventArgs) Handles objIPPortCommands.OnDisconnected
        ' The guard lets only the first failure outside a shutdown request a restart. The same
        ' pattern is used in the command-error and both data-socket handlers below.
        If blnStoppingVaraTNC = False And blnRestartServer = False Then
            queTNCEvents.Enqueue("RConnection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RConnection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCCommandDisconnected] Connection to Vara FM TNC disconnected", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub
    Private Sub OnCommandPortError(sender As Object, e As IpportErrorEventArgs) Handles objIPPortCommands.OnError
        If blnStoppingVaraTNC = False And blnRestartServer = False Then
            queTNCEvents.Enqueue("RError on command connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RError on command connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCCommandDisconnected] Error on command connection to Vara FM TNC", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub


    Private Sub OnTNCDataDisconnected(sender As Object, e As IpportDisconnectedEventArgs) Handles objIPPortData.OnDisconnected
        If blnStoppingVaraTNC = False And blnRestartServer = False Then
            queTNCEvents.Enqueue("RData connection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RData connection to Vara FM TNC disconnected.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCDataDisconnected] Data connection to Vara FM TNC disconnected", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub

    Private Sub OnDataError(sender As Object, e As IpportErrorEventArgs) Handles objIPPortData.OnError
        If blnStoppingVaraTNC = False And blnRestartServer = False Then
            queTNCEvents.Enqueue("RError on data connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            queTCPEvents.Enqueue("RError on data connection to Vara FM TNC.  Restarting application. " & TimestampEx())
            WriteException("[VaraSession.OnTNCDataDisconnected] Error on data connection to Vara FM TNC", True)
            Thread.Sleep(2000)
            blnRestartServer = True
        End If
    End Sub


    Private Sub QueueStatus(strStatus As String)
        ' Statuses are queued here from the command-socket event and consumed by OnPoll on the
        ' timer thread.
        queTNCStatus.Enqueue(strStatus)
    End Sub


    ' ======== Log all activity with VARA FM TNC ========

    Private Sub VaraTrace(strText As String)
    End Sub

End Class
