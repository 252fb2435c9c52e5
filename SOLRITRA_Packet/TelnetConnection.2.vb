Option Compare Text

Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports nsoftware.IPWorks
Imports System.Timers
Imports WinlinkInterop
Imports WinlinkInterop.Enumerations
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Linq
Imports System.IO
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Net.Security
Imports System.Security.Authentication

Public Class TelnetConnection
    Private intTelnetPort As Integer = 8772
    Private intPort As Integer
    ''' <summary>
    ''' 5 × 60000 ms = 300000 ms.
    ''' </summary>
    Private intTCPInactivityTimeout As Integer = 5 * 60000 ' Set for 5 minute timeout
    ''' <summary>
    ''' A zero-length array, sent with state changes that carry no payload.
    ''' </summary>
    Private bytNull(-1) As Byte
    Private strConnectionId As String
    Private strConnectedCall As String
    Private strLoginBuffer As String = ""
    Private blnConnectedToTelnetServer As Boolean
    Private blnVaraFM As Boolean = False
    Private objIPPort As Ipport
    Private tmrPoll As System.Timers.Timer = Nothing
    Private tmrDisconnect As System.Timers.Timer
    Private tmrActivity As System.Timers.Timer
    Private stcTelnetData As TelnetData
    Private objCMSconnection As CMSconnection
    Public thrReadTcpClient As Thread = Nothing
    Private Shared objSyncLock As New Object
    ''' <summary>
    ''' This queue is filled from timer, read-thread and IPPort event threads, so it needs the
    ''' synchronized wrapper.
    ''' </summary>
    Public queServer As Queue = Queue.Synchronized(New Queue)
    Public Shared Connections As Integer = 0
    Private enmState As ELinkStates = ELinkStates.Undefined
    Public objLastChannelEventTime As DateTime

    Public Sub New(ByVal strConnectedCallsign As String, ByVal intConnectionId As Integer, Optional ByVal blnVara As Boolean = False)
        strConnectedCall = strConnectedCallsign
        intConnectionId = intConnectionId
        strConnectionId = "[" & intConnectionId & "] "
        ' The port number is the connection id divided by ten, using integer division. For
        ' example, connection 23 gives port 2, which is read from stcPortProperties(1) in the
        ' sign-in code.
        intPort = intConnectionId \ 10
        blnVaraFM = blnVara
        stcTelnetData.ConnectionID = intConnectionId
        stcTelnetData.State = ELinkStates.Undefined
        stcTelnetData.Data = bytNull
        stcTelnetData.TelnetServer = ""
        objLastChannelEventTime = Now
        tmrActivity = New System.Timers.Timer
        tmrActivity.Enabled = False
        ' The timer fires once. OnActivityTimeout does not restart it; only activity does, by
        ' reassigning Interval.
        tmrActivity.AutoReset = False
        tmrActivity.Interval = intTCPInactivityTimeout
        AddHandler tmrActivity.Elapsed, AddressOf OnActivityTimeout
        tmrActivity.Start()
    End Sub

    Public Sub Close()
        ' Shutting down client
        tmrActivity.Stop()
        If objCMSconnection IsNot Nothing Then
            ' Have a connection to a CMS
            StopTcpClientRead()
            objCMSconnection.Close()
            objCMSconnection = Nothing
            If blnConnectedToTelnetServer Then
                ' Currently connected to CMS
                ProcessDisconnect()
            End If
        ElseIf objIPPort IsNot Nothing Then
            ' Have a connection to a SOLRITRA Relay
            objIPPort.Linger = False
            If objIPPort.Connected Then
                objIPPort.Disconnect()
            End If
            objIPPort.Dispose()
            objIPPort = Nothing
        End If

    End Sub

    Public Function Logon(strCaller As String) As Boolean
        ' No rows means this is the first connection attempt, so stale disconnect status is
        ' cleared.
        If Main.grdConnections.Rows.Count = 0 Then
            ' We are the first connection making a connect to CMS attempt
            ' Clear right disconnect status box for stale connects
            queTCPEvents.Enqueue("CLEAR")
        End If
        enmState = ELinkStates.Connecting
        If Not IsSOLRITRARelayUsed() Then
            Logon = LinkToCMS(strCaller)
        Else
            Logon = LinkToSOLRITRARelay()
        End If

    End Function

    Public Sub SysopDisconnect()
        ' A direct disconnect of a connected IPPort raises OnDisconnected. Every other case goes
        ' through the delayed pending disconnect.
        If objIPPort IsNot Nothing AndAlso objIPPort.Connected Then
            objIPPort.Disconnect()
        Else
            TCPDisconnectRequested()
        End If
    End Sub

    Public Sub KeepAlive()
        ' Used for VarAM FM connections
        If enmState <> ELinkStates.Connected Then Exit Sub
        ' Assigning Interval to a running System.Timers.Timer restarts its countdown, so this
        ' resets the full five minute inactivity window.
        tmrActivity.Interval = intTCPInactivityTimeout
        objLastChannelEventTime = Now
    End Sub

    Private Function LinkToCMS(strCaller As String) As Boolean
        ' Start a client link to a CMS.  Returns True if a CMS connection is successful,
        ' False is the connection fails 
        If objIPPort IsNot Nothing Then
            objIPPort.Disconnect()
            objIPPort = Nothing
        End If

        IoTrace("", "Try to connect to a CMS")

        Dim dtmStarted As DateTime = Now
        objCMSconnection = objWL2KInterop.ConnectToServer("", 8773, True, 20)
        If objCMSconnection Is Nothing Then
            IoTrace("", "Unable to connect to a CMS")
            enmState = ELinkStates.Disconnect
            WriteException("No available CMS - disconnecting.", False)
            queTCPEvents.Enqueue("R*** No available connection to CMS")
            stcTelnetData.Data = GetBytes("No available CMS connection - disconnecting" & vbCr)
            stcTelnetData.State = enmState
            queServer.Enqueue(stcTelnetData)
            blnConnectedToTelnetServer = False
            Return False
        End If

        IoTrace("", "Successfully connected to a CMS")
        ' The elapsed time is shown to one decimal place. For example, 2.345 seconds is shown as
        ' "2.3".
        Dim intElaspsed As Double = Now.Subtract(dtmStarted).TotalSeconds
        If strConnectedCall <> "" Then
            IoTrace("", "Successfully connected to a CMS for connecting client " & strConnectedCall)
            queTCPEvents.Enqueue("GConnected " & strConnectedCall & " to " & objCMSconnection.strCMSCity & " in " & intElaspsed.ToString("0.0") & " seconds.")
        Else
            IoTrace("", "Successfully connected to a CMS")
            queTCPEvents.Enqueue("GConnected to " & objCMSconnection.strCMSCity & " in " & intElaspsed.ToString("0.0") & " seconds.")
        End If
        stcTelnetData.TelnetServer = objCMSconnection.strCMSName
        blnConnectedToTelnetServer = True
        StartConnection()
        strLoginBuffer = ""

        ' Encrypted links are read by their own thread, which runs until a zero-length read or an
        ' error, plus a one-second poll for a dropped socket. Plain links use the IPPort events of
        ' the CMS connection.
        If objCMSconnection.blnSSL Then
            If thrReadTcpClient Is Nothing Then
                IoTrace("", "Start TCP thread for client-CMS connection for " & strConnectedCall)
                thrReadTcpClient = New Thread(AddressOf TcpClientRead)
                thrReadTcpClient.Priority = ThreadPriority.Normal
                thrReadTcpClient.Start()
            End If
            ' Disable UI Timeout for this application, we will leave the connection up and forever until
            ' it is disconnected at the other end or some other form of error.

            tmrPoll = New System.Timers.Timer
            tmrPoll.Enabled = False
            ' The poll fires once per start and is restarted only while the socket is still
            ' connected, so two poll handlers never run at the same time.
            tmrPoll.AutoReset = False
            tmrPoll.Interval = 1000

            AddHandler tmrPoll.Elapsed, AddressOf OnPoll
            tmrPoll.Start()
        Else

            objIPPort = objCMSconnection.objIPPort
            objIPPort.KeepAlive = True
            AddHandler objIPPort.OnConnected, AddressOf OnConnected
            AddHandler objIPPort.OnDataIn, AddressOf OnDataIn
            AddHandler objIPPort.OnDisconnected, AddressOf OnDisconnected
            AddHandler objIPPort.OnError, AddressOf OnError

            ' OnDataIn fires only while AcceptData is True.
            objIPPort.AcceptData = True
        End If
        Return True
    End Function

    Private Function LinkToSOLRITRARelay() As Boolean
        ' Start a client link to the SOLRITRA Relay.  This can be either defined on the SOLRITRA Relay
        ' configuration tab by the hostname or the name can use to Winlink Central for a resolved address.

        ' Returns True if the SOLRITRA Relay connection was successful, False if it failed
        Dim strSOLRITRARelay As String = stcSiteProperties.SOLRITRARelayAddress

        If objIPPort IsNot Nothing Then
            objIPPort.Disconnect()
            objIPPort = Nothing
        End If

        objIPPort = New Ipport
        AddHandler objIPPort.OnConnected, AddressOf OnConnected
        AddHandler objIPPort.OnDataIn, AddressOf OnDataIn
        AddHandler objIPPort.OnDisconnected, AddressOf OnDisconnected
        AddHandler objIPPort.OnError, AddressOf OnError

        blnConnectedToTelnetServer = False
        strLoginBuffer = ""

        ' Disable UI Timeout for this application, we will leave the connection up and forever until
        ' it is disconnected at the other end or some other form of error.

        ' Start the connection to the SOLRITRA Relay.
        Dim dtmStarted As DateTime = Now
        stcTelnetData.TelnetServer = strSOLRITRARelay
        queTCPEvents.Enqueue("G" & strConnectionId & "Connecting " & strConnectedCall & " to SOLRITRA Relay (" & strSOLRITRARelay & ")")
        Try
            objIPPort.Connect(strSOLRITRARelay, intTelnetPort)
            ' Connect returning only means the attempt started. Connections is counted and the
            ' state is set in OnConnected through StartConnection.
            blnConnectedToTelnetServer = True
            Return True
        Catch
            WriteException("[TelnetConnection.LinkToCMS] " & strSOLRITRARelay & " " & Err.Description, False)
        End Try
        enmState = ELinkStates.Disconnect
        queTCPEvents.Enqueue("R*** Unable to connect to SOLRITRA Relay at " & strSOLRITRARelay)
        stcTelnetData.Data = GetBytes("*** Unable to connect to SOLRITRA Relay at " & strSOLRITRARelay & vbCr)
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
        blnConnectedToTelnetServer = False
        Return False
    End Function

    Private Sub StopTcpClientRead()
        ' Stops the thread which handles communicating with the CMS that is the looped
        ' call to readas.
        If thrReadTcpClient IsNot Nothing Then
            IoTrace("", "Aborting TCP CMS-client thread")
            thrReadTcpClient.Abort()
            thrReadTcpClient = Nothing
        End If
    End Sub

    Private Sub TcpClientRead()
        ' This thread does the actual to/from communications with the CMS via the SslSteam to send to a client connected
        ' to a telnet connection created by a Tcp Listener acting as a server
        Dim bytBuffer(2047) As Byte
        Dim bytData() As Byte
        Dim intLength As Integer

        Do While thrReadTcpClient IsNot Nothing AndAlso objCMSconnection IsNot Nothing AndAlso objCMSconnection.objTcpClient IsNot Nothing
            Try

                intLength = objCMSconnection.objSSL.Read(bytBuffer, 0, bytBuffer.Length)
                If intLength = 0 Then
                    ' Socket closed
                    Exit Do
                End If
            Catch
                ' An error occured - just go to a disconnection occurred
                Exit Do
            End Try
            ' intLength is at least 1 here because a zero-length read exits the loop. The copy
            ' holds only the bytes actually read, not the whole 2048-byte buffer.
            ReDim bytData(intLength - 1)
            Array.Copy(bytBuffer, bytData, intLength)
            ProcessReceivedData(bytData)
        Loop

        IoTrace("", "CMS-client TCP thread ended")
        ' Cleared before ProcessDisconnect, which calls StopTcpClientRead; otherwise that call
        ' would find this same thread still stored and abort it in the middle of its own cleanup.
        thrReadTcpClient = Nothing
        ProcessDisconnect()
    End Sub

    Public Sub SendData(ByVal bytData() As Byte)
        ' Send the sysop entered command in bytData() to the CMS.
        ' Note that the command received by the sysop, that is sent to the CMS
        ' here - has not as of yet been logged or sent to the IOTrace 
        If bytData Is Nothing OrElse enmState <> ELinkStates.Connected Then Exit Sub

        tmrActivity.Interval = intTCPInactivityTimeout
        objLastChannelEventTime = Now

        Dim strData As String = GetString(bytData, 0, -1)
        Dim intLength As Integer = strData.Length

        ' Log the data seperated into multipe lines if found that way
        ' This portion is for console output only - bytData is what is sent to the CMS
        ' the below is just to make it look nice on the Telnet console display
        If intLength > 0 Then
            Dim intStep As Integer = 0
            Try
                ' verify there is no non-visible characters (except for a carriage return)
                ' that does not get critically logged or sent to the CMS in SendDataDirect()

                Dim blnError As Boolean = False
                For intI As Integer = 0 To intLength - 1
                    ' And binds tighter than OrElse, so a character is rejected if it is above
                    ' 126, or if it is below 32 and is neither CR nor LF. One rejected character
                    ' skips the whole display split below, but bytData is still sent unchanged.
                    If Asc(strData(intI)) > 126 OrElse Asc(strData(intI)) < 32 And strData(intI) <> vbCr And strData(intI) <> vbLf Then
                        blnError = True
                        Exit For
                    End If
                Next
                If Not blnError Then
                    Dim intIndex As Integer
                    Do While strData.Length > 0
                        ' Extract out a single data command until the end of the line
                        intStep = 1
                        intIndex = strData.IndexOf(vbCr)
                        If intIndex < 0 Then intIndex = strData.Length
                        Dim strLine As String = strData.Substring(0, intIndex)
                        ' Enqueue it to the log only queue so it does not get sent to the TCP client-CMS
                        ' until after it returns back.  While many time the processing time to do this on the CMS
                        ' is longer with a slow network, we want a display of what was actually done within the application.
                        queTCPEvents.Enqueue("B" & strConnectionId & strLine)
                        ' Write it to the IOTrace
                        IoTrace("To CMS", strLine)
                        intStep = 2

                        ' A CR followed by LF counts as one line end. For example, "A" CR LF "B"
                        ' logs "A" and then continues with "B".
                        If intIndex < strData.Length - 1 AndAlso strData(intIndex + 1) = vbLf Then
                            intIndex = intIndex + 1
                        End If
                        intStep = 3
                        ' The loop stops when the line end is the last character, or when no CR is
                        ' left (intIndex equals the length).
                        If intIndex >= strData.Length - 1 Then Exit Do

                        ' Remove the line from strData
                        strData = strData.Substring(intIndex + 1)
                    Loop
                End If
            Catch ex As Exception
                WriteException("[SendData logging " & intStep.ToString & "] Exception: " & Err.Description, True)
            End Try
        End If

        ' Now send the command strData to the CMS
        If objCMSconnection IsNot Nothing AndAlso objCMSconnection.blnSSL Then
            ' Is an encrypted data stream - send through through the encrypted layer
            Try
                objCMSconnection.objSSL.Write(bytData)
            Catch
            End Try
        ElseIf objIPPort IsNot Nothing AndAlso objIPPort.Connected Then
            Try
                objIPPort.DataToSendB = bytData
            Catch
            End Try
        End If
    End Sub

    Private Sub SendDataDirect(ByVal bytData() As Byte)
        ' This send routine is only used by the login process and does not get logged
        ' or acknowledged at all.
        If objCMSconnection IsNot Nothing AndAlso objCMSconnection.blnSSL Then
            objCMSconnection.objSSL.Write(bytData)
        ElseIf objIPPort IsNot Nothing Then
            objIPPort.DataToSendB = bytData
        End If
    End Sub

    Private Sub SignInLine(ByVal strData As String)
        ' This routine does the telnet sign-in process between the TelnetClient (being used inside of SOLRITRA_Packet
        ' to connect to the CMS and uses WL2K Bridge to sign-into the CMS
        ' It is very simular in operation to the process in the WL2K Bridge program relay.vb.
        Dim strItem() As String = strData.Split(vbCr)
        Dim strLine As String
        For Each strLine In strItem
            ' Scan through the lines of input data
            If enmState = ELinkStates.GatewayLogin AndAlso InStr(strLine, "Callsign", CompareMethod.Text) <> 0 Then
                ' This may be either a "Callsign :" or "Gateway Callsign :" 
                ' for a client impersonating a gateway.  We want to recognize either
                enmState = ELinkStates.Callsign
            End If

            Select Case enmState

                Case ELinkStates.Callsign

                    ' In secure login, "client gateway" is sent without a leading dot and a ";SQ:"
                    ' challenge is then expected. Otherwise ".client" is sent and a Password
                    ' prompt is expected.
                    If blnEnableSecureServerLogin Then
                        If InStr(strLine, "Callsign", CompareMethod.Text) = 0 Then Continue For

                        Dim objASCIIEncoding As New ASCIIEncoding
                        enmState = ELinkStates.GatewayLogin
                        IoTrace("", "Log into CMS with client callsign " & strConnectedCall & " and gateway callsign " & stcSiteProperties.BaseCall)
                        queTCPEvents.Enqueue("B" & strConnectionId & "." & strConnectedCall & " " & stcSiteProperties.BaseCall)
                        IoTrace("To CMS", strConnectedCall & " " & stcSiteProperties.BaseCall & vbCr)
                        SendDataDirect(GetBytes(strConnectedCall & " " & stcSiteProperties.BaseCall & vbCr))

                    Else
                        If InStr(strLine, "Callsign", CompareMethod.Text) = 0 Then Continue For

                        Dim objASCIIEncoding As New ASCIIEncoding
                        enmState = ELinkStates.Password
                        IoTrace("", "Log into CMS with client callsign " & strConnectedCall & " and gateway callsign " & stcSiteProperties.BaseCall)
                        queTCPEvents.Enqueue("B" & strConnectionId & "." & strConnectedCall)
                        IoTrace("Connected client callsign", strConnectedCall)
                        IoTrace("To CMS", "." & strConnectedCall & vbCr)
                        SendDataDirect(GetBytes("." & strConnectedCall & vbCr))
                    End If

                Case ELinkStates.GatewayLogin
                    ' This will look for the Gateway Callsign in order to respond to the challenge.
                    ' Assume that the password matches that of the gateway
                    If strLine.ToUpper.IndexOf(";SQ:") = -1 Then Continue For

                    Dim objWinlinkAuth As New WinlinkAuth

                    ' The challenge is taken as the second space-separated token of the ";SQ:"
                    ' line.
                    Dim strByteChallenge As String = strLine.Split(" ")(1).Trim
                    ' The result is padded with leading zeros to ten digits, and the response uses
                    ' digits 3 to 10. For example, 1234567 becomes "0001234567", and the response
                    ' is "01234567".
                    Dim strPassword As String = Format(WinlinkAuth.ChallengedPassword(strByteChallenge, stcSiteProperties.Password), "0000000000")

                    Dim strChallenge As String = strPassword.Substring(2, 8)
                    ' Process the Finished Gateway Response
                    If blnVaraFM Then
                        strChallenge = ";SR: " & strChallenge & " " & stcVaraPortProperties.Frequency & " " & GetVaraFMModeEnum(strVaraFMConnectionRate)
                    Else
                        strChallenge = ";SR: " & strChallenge & " " & stcPortProperties(intPort - 1).Frequency & " " & GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)
                    End If

                    queTCPEvents.Enqueue("B" & strConnectionId & strChallenge)
                    IoTrace("To CMS", strChallenge & vbCr)

                    SendDataDirect(GetBytes(strChallenge & vbCr))
                    ' The state becomes Connected as soon as the response is sent, without waiting
                    ' for the server to accept it. From then on, ProcessReceivedData passes data
                    ' to queServer and no longer to SignInLine.
                    enmState = ELinkStates.Connected
                    stcTelnetData.Data = bytNull
                    stcTelnetData.State = enmState
                    queServer.Enqueue(stcTelnetData)

                Case ELinkStates.Password

                    If InStr(strLine, "Password", CompareMethod.Text) = 0 Then Continue For
                    Dim objASCIIEncoding As New ASCIIEncoding
                    Dim strResponse As String
                    If Not blnMars Then
                        If stcTNCProperties.TNCType = "AGWPE" Then
                            strResponse = strHamTelnetPassword & " " & stcTNCProperties.AGWCallsign & " " & stcPortProperties(intPort - 1).Frequency & " " & GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)
                        Else
                            strResponse = strHamTelnetPassword & " " & stcPortProperties(intPort - 1).Callsign & " " & stcPortProperties(intPort - 1).Frequency & " " & GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)
                        End If
                    ElseIf stcTNCProperties.TNCType = "AGWPE" Then
                        strResponse = strMarsTelnetPassword & " " & stcTNCProperties.AGWCallsign & " " & stcPortProperties(intPort - 1).Frequency & " " & GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)
                    Else
                        strResponse = strMarsTelnetPassword & " " & stcPortProperties(intPort - 1).Callsign & " " & stcPortProperties(intPort - 1).Frequency & " " & GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)
                    End If
                    queTCPEvents.Enqueue("B" & strConnectionId & strResponse)
                    ' The password itself is not written to the trace
                    IoTrace("To CMS", "********" & strResponse.Substring(strResponse.IndexOf(" ")) & vbCr)
                    SendDataDirect(GetBytes(strResponse & vbCr))
                    enmState = ELinkStates.Connected
                    stcTelnetData.Data = bytNull
                    stcTelnetData.State = enmState
                    queServer.Enqueue(stcTelnetData)
            End Select
        Next
    End Sub

    Private Sub OnConnected(ByVal s As Object, ByVal e As IpportConnectedEventArgs)
        ' The connect is established, however, we want process the BBS/Telnet logon sequence
        ' within this program.
        If e.StatusCode <> 0 Then
            ' A nonzero status means the connect failed; StartConnection is skipped, so
            ' Connections is not incremented.
            blnConnectedToTelnetServer = False
            Return
        End If
        StartConnection()
    End Sub

    Private Sub StartConnection()
        ' Connection opened.  This will handle if we used either the
        ' TCP connection with the CMS or to the SOLRITRA Relay as well
        SyncLock objSyncLock
            Connections += 1
        End SyncLock
        queTCPEvents.Enqueue("G" & strConnectionId & "Connected " & TimestampEx)
        blnConnectedToTelnetServer = True
        ' After connecting, the handshake waits for the server's Callsign prompt.
        enmState = ELinkStates.Callsign
    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs)
        ProcessReceivedData(e.TextB)
    End Sub

    Private Sub ProcessReceivedData(bytData() As Byte)

        ' Resets the inactivity countdown before the keepalive check below, so even a ";;;;;;"
        ' ping keeps the link from timing out.
        tmrActivity.Interval = intTCPInactivityTimeout
        objLastChannelEventTime = Now

        Dim strData As String = ByteArrayToString(bytData)
        ' Only a read that is exactly the ping line is dropped. A ping that arrives together with
        ' other data is passed on.
        If strData = ";;;;;;" & vbCrLf Then Exit Sub
        ' ";;;;;;" is a null packet that is used by some hardware as a
        ' Telnet "ping" to keep the serial TCP connection alive

        TCPDataInEvents(bytData)

        IoTrace("From CMS", ByteArrayToString(bytData))

        If enmState = ELinkStates.Connected Then
            stcTelnetData.Data = bytData
            stcTelnetData.State = enmState
            queServer.Enqueue(stcTelnetData)
        Else
            ' Process the incoming lines a few at a time.  This is to provide protection 
            ' if you open the Telnet BBS interface up to the internet
            strLoginBuffer = strLoginBuffer & strData
            SignInLine(strLoginBuffer)
            strLoginBuffer = ""
        End If
    End Sub

    Private Sub OnPoll(ByVal s As Object, ByVal e As ElapsedEventArgs)
        tmrPoll.Stop()
        If Not blnConnectedToTelnetServer Then Exit Sub
        If objCMSconnection Is Nothing OrElse objCMSconnection.objTcpClient Is Nothing OrElse Not objCMSconnection.objTcpClient.Connected Then
            ProcessDisconnect()
        Else
            tmrPoll.Start()
        End If
    End Sub

    Private Sub OnActivityTimeout(ByVal s As Object, ByVal e As ElapsedEventArgs)
        tmrActivity.Stop()
        ' The client is told about the timeout only after sign-in. The socket is closed here only
        ' on the IPPort path.
        If enmState = ELinkStates.Connected Then
            stcTelnetData.Data = GetBytes("Activity timeout - disconnecting" & vbCr)
            stcTelnetData.State = enmState
            queServer.Enqueue(stcTelnetData)
            queTCPEvents.Enqueue("R*** Inactivity timeout and connected")
        End If
        If objIPPort IsNot Nothing AndAlso objIPPort.Connected Then
            queTCPEvents.Enqueue("R*** Closing TCP port to CMS due to inactivity")
            Try
                objIPPort.Disconnect()
            Catch
            End Try
        End If
    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As IpportDisconnectedEventArgs)
        ProcessDisconnect()
    End Sub

    Private Sub ProcessDisconnect()
        tmrActivity.Stop()
        queTCPEvents.Enqueue("G*** Telnet link disconnected")
        blnConnectedToTelnetServer = False
        IoTrace("Telnet-CMS ", "Telnet link disconnected " & TimestampEx())
        ' The loop runs intDisconnectDelay \ 50 + 1 times at 50 ms each. For example, a delay of
        ' 1000 gives 21 passes, about 1050 ms. DoEvents keeps message processing going during the
        ' wait.
        For intI As Integer = 0 To stcSiteProperties.intDisconnectDelay \ 50
            Application.DoEvents()
            Thread.Sleep(50)
        Next
        ' Connections is shared by all instances and changed from several threads, so it is only
        ' changed under the shared lock. Each StartConnection increment is matched by this
        ' decrement.
        SyncLock objSyncLock
            Connections -= 1
        End SyncLock

        StopTcpClientRead()
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If

        If strConnectedCall <> "" Then
            queTCPEvents.Enqueue("G" & strConnectionId & "Disconnected " & strConnectedCall & " " & TimestampEx)
        Else
            queTCPEvents.Enqueue("G" & strConnectionId & "Disconnected " & TimestampEx)
        End If
        blnConnectedToTelnetServer = False
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
    End Sub

    Private Sub OnError(ByVal s As Object, ByVal e As IpportErrorEventArgs)
        WriteException("[TelnetConnection.OnError] " & e.Description, False)
        blnConnectedToTelnetServer = False
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
        StopTcpClientRead()
        If objCMSconnection IsNot Nothing Then
            objCMSconnection.Close()
            objCMSconnection = Nothing
        End If
        ' objCMSconnection is already Nothing at this point, so Close takes its IPPort branch.
        Close()
    End Sub

    Private Sub TCPDataInEvents(ByVal bytData() As Byte)
        ' Routine to find and display a complete line of data
        Static sbLine As New System.Text.StringBuilder
        Static intLength As Integer
        Static blnError As Boolean

        For Each b As Byte In bytData

            intLength += 1

            ' Any byte below 32 other than CR, or above 127, marks the current line as not shown.
            ' The flag stays set until the next CR.
            If (b < 32 Or b > 127) And b <> 13 Then
                blnError = True
            ElseIf b = 13 Then
                ' intLength also counts the CR, so a line is shown only if it has at most 78
                ' characters. For example, 78 characters plus CR gives 79 and is shown, but 79
                ' characters is not.
                If intLength < 80 And Not blnError Then
                    If sbLine.Length <> 0 Then queTCPEvents.Enqueue("X" & strConnectionId & sbLine.ToString)
                End If
                sbLine.Length = 0
                intLength = 0
                blnError = False
            ElseIf b >= 32 Then
                sbLine.Append(Chr(b))
            End If

        Next
    End Sub

    ''' <summary>
    ''' The disconnect happens in two steps: DisconnectPending is announced now, and the socket is
    ''' closed 2.5 seconds later in TCPDisconnectInitiated.
    ''' </summary>
    Private Sub TCPDisconnectRequested()
        tmrActivity.Stop()
        enmState = ELinkStates.DisconnectPending
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
        queTCPEvents.Enqueue("G" & strConnectionId & "TCP Disconnect requested")
        tmrDisconnect = New System.Timers.Timer
        tmrDisconnect.Interval = 2500
        AddHandler tmrDisconnect.Elapsed, AddressOf TCPDisconnectInitiated
        tmrDisconnect.Start()
    End Sub

    Private Sub TCPDisconnectInitiated(ByVal s As Object, ByVal e As ElapsedEventArgs)
        ' The timer repeats by default, so it is stopped first to make the disconnect run only
        ' once.
        tmrDisconnect.Stop()
        If objIPPort IsNot Nothing AndAlso objIPPort.Connected Then
            objIPPort.Disconnect()
        End If
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
    End Sub

End Class
