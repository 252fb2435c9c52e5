Option Compare Text
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports nsoftware.IPWorks
Imports WinlinkInterop
Imports WinlinkInterop.Enumerations

''' <summary>
''' Relays one radio station's session to a central mail server or a relay over TCP, signs the
''' station in, and passes traffic both ways. Logon picks the path. LinkToCMS either starts a reader
''' thread with a one-second poll timer for a secure stream, or borrows a plain socket.
''' LinkToSOLRITRARelay opens its own socket. Incoming bytes go through ProcessReceivedData: before the
''' Connected state they drive the SignInLine state machine, and after it they go to queServer for
''' the radio side. Every state change is also pushed to queServer as stcTelnetData.
''' ProcessDisconnect is the single, run-once teardown path that the reader thread, socket events,
''' the poll timer and Close all reach.
''' </summary>
Public Class TelnetConnection

    ''' <summary>
    ''' Refreshed on every send, receive and KeepAlive call while connected, so it always holds the
    ''' time of the most recent channel activity.
    ''' </summary>
    Public objLastChannelEventTime As DateTime

    Private Const intMaxServerControlLineLength As Integer = 2048 'Caps unauthenticated CMS/relay login lines before Cramer MD5 or authenticated connect.

    ''' <summary>
    ''' Shared across every instance and changed only under objSyncLock: it goes up in
    ''' StartConnection and down once in ProcessDisconnect.
    ''' </summary>
    Public Shared Connections As Integer = 0
    ''' <summary>
    ''' Because it is Shared, one lock serialises connection counting and the disconnect-once check
    ''' across all sessions.
    ''' </summary>
    Private Shared objSyncLock As New Object ' Lock to prevent parallel operation Happens on RECFAIL

    Private intTelnetPort As Integer = 8772 'IPPort of remote CMS
    ''' <summary>
    ''' Physical radio port number, which the sign-in responses use as a 1-based index into
    ''' stcPortProperties.
    ''' </summary>
    Private intPort As Integer
    Private intTCPInactivityTimeout As Integer = 300000 '5 minutes in milliseconds
    ''' <summary>
    ''' Zero-length array sent as Data whenever only a state change, and no text, is reported to
    ''' queServer.
    ''' </summary>
    Private bytNull(-1) As Byte
    ''' <summary>
    ''' Bracketed id, such as "[23] ", placed ahead of display lines so that several sessions can be
    ''' told apart.
    ''' </summary>
    Private strConnectionId As String
    Private strConnectedCall As String ' Callsign of the third party connected to our telnet client port
    ''' <summary>
    ''' Holds received text while signing in; after each SignInLine pass it keeps only an
    ''' unterminated line during GatewayLogin, and it is cleared when a new link starts.
    ''' </summary>
    Private strLoginBuffer As String = ""
    Private blnConnectedToTelnetServer As Boolean
    Private blnVaraFM As Boolean = False ' We are connected to VaraFM
    ''' <summary>
    ''' True only between StartConnection and the first ProcessDisconnect, so that Connections is
    ''' never decremented for a link that was never counted.
    ''' </summary>
    Private blnConnectionCounted As Boolean = False
    ''' <summary>
    ''' Set by the first ProcessDisconnect so that later calls from other threads or events return
    ''' at once; StartConnection clears it again.
    ''' </summary>
    Private blnDisconnectProcessed As Boolean = False
    Private objIPPort As Ipport
    ''' <summary>
    ''' One-shot timer created only for secure connections. OnPoll re-arms it each second while the
    ''' link is up.
    ''' </summary>
    Private tmrPoll As Timers.Timer = Nothing
    ''' <summary>
    ''' One-shot timer that TCPDisconnectRequested arms to close the socket after a delay.
    ''' </summary>
    Private tmrDisconnect As Timers.Timer
    ''' <summary>
    ''' One-shot inactivity timer. Writing its Interval restarts the countdown of a running timer,
    ''' which is how traffic postpones OnActivityTimeout.
    ''' </summary>
    Private tmrActivity As Timers.Timer
    ''' <summary>
    ''' Reused message record: each report sets Data and State and then enqueues it on queServer.
    ''' </summary>
    Private stcTelnetData As TelnetData
    Private objCMSconnection As CMSconnection ' This class is used when connecting to a CMS with SSL
    Public thrReadTcpClient As Thread = Nothing ' Read from TCPlClient supporting secure logins
    ''' <summary>
    ''' Synchronised queue of TelnetData records, the only channel for data and link-state changes
    ''' going back to the radio side.
    ''' </summary>
    Public queServer As Queue = Queue.Synchronized(New Queue) 'Public queue

#Region "Timers"
    ''' <summary>
    ''' Stops a timer but keeps the reference, so that Close can stop every timer before it releases
    ''' any connection and no callback fires midway.
    ''' </summary>
    Private Sub StopTimer(ByVal objTimer As Timers.Timer)
        If objTimer IsNot Nothing Then
            Try
                objTimer.Stop()
            Catch
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Clears the caller's field before stopping and disposing, so an Elapsed handler that is
    ''' already running sees Nothing and leaves early.
    ''' </summary>
    Private Sub CloseTimer(ByRef objTimer As Timers.Timer)
        If objTimer IsNot Nothing Then
            Dim dummy As Timers.Timer = objTimer
            objTimer = Nothing
            Try
                dummy.Stop()
            Catch
            End Try
            Try
                dummy.Dispose()
            Catch
            End Try
        End If
    End Sub
#End Region

#Region "Telnet server connection"

    ''' <summary>
    ''' Sign-in and link state: Connecting, then Callsign, Password or GatewayLogin, then Connected,
    ''' and finally Disconnect or DisconnectPending.
    ''' </summary>
    Private enmState As ELinkStates = ELinkStates.Undefined

    ''' <summary>
    ''' The connection id encodes the port: for example, id 23 gives the label "[23] " and intPort
    ''' 2, which later reads stcPortProperties(1). The inactivity timer starts at once, so a link
    ''' that never signs in is still timed out.
    ''' </summary>
    Public Sub New(ByVal strConnectedCallsign As String, ByVal intConnectionId As Integer, Optional ByVal blnVara As Boolean = False)
        strConnectedCall = strConnectedCallsign
        strConnectionId = "[" & CStr(intConnectionId) & "] "
        intPort = intConnectionId \ 10 ' Get physical port for CMS Relay connections
        blnVaraFM = blnVara
        stcTelnetData.ConnectionID = intConnectionId
        stcTelnetData.State = ELinkStates.Undefined
        stcTelnetData.Data = bytNull
        stcTelnetData.TelnetServer = ""
        objLastChannelEventTime = Now
        tmrActivity = New Timers.Timer()
        tmrActivity.Enabled = False
        tmrActivity.AutoReset = False
        tmrActivity.Interval = intTCPInactivityTimeout
        AddHandler tmrActivity.Elapsed, AddressOf OnActivityTimeout
        tmrActivity.Start()
    End Sub

    ''' <summary>
    ''' In the non-secure path objIPPort is the connection's own socket, so the reference is dropped
    ''' here and not disposed a second time.
    ''' </summary>
    Private Sub CloseCMSConnection()
        If objCMSconnection IsNot Nothing Then
            Try
                objCMSconnection.Close()
            Catch
            End Try
            objCMSconnection = Nothing
            objIPPort = Nothing ' Assume object disposed
        End If
    End Sub

    ''' <summary>
    ''' Takes the socket out of the field before disconnecting, so events raised during Disconnect
    ''' see no port, and any failure is ignored so that disposal still happens.
    ''' </summary>
    Private Sub CloseIPPort()
        If objIPPort IsNot Nothing Then
            Dim objIP As Ipport = objIPPort
            objIPPort = Nothing
            Try
                objIP.Linger = False
                If objIP.Connected Then
                    objIP.Disconnect()
                End If
            Catch
            End Try
            Try
                objIP.Dispose()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' All timers are stopped first, then the connection is released, then the timers are disposed.
    ''' </summary>
    Public Sub Close()
        StopTimer(tmrPoll)
        StopTimer(tmrDisconnect)
        StopTimer(tmrActivity)
        ' Secure path: the reader thread is aborted before its stream is closed, and the
        ' disconnect is reported only if the link was still marked up. The plain socket path
        ' relies on the socket's own disconnect event.
        If objCMSconnection IsNot Nothing Then
            StopTcpClientRead("Closing telnet session")
            CloseCMSConnection()
            If blnConnectedToTelnetServer Then
                ProcessDisconnect()
            End If
        ElseIf objIPPort IsNot Nothing Then
            CloseIPPort()
        End If
        ' Timers are disposed last so that no callback can re-arm them while the connection is
        ' going away.
        CloseTimer(tmrPoll)
        CloseTimer(tmrDisconnect)
        CloseTimer(tmrActivity)
    End Sub

    ''' <summary>
    ''' Returns False when no link could be made; in that case a Disconnect record has already been
    ''' queued for the radio side.
    ''' </summary>
    Public Function Logon(ByVal strCaller As String) As Boolean
        If objMain IsNot Nothing AndAlso objMain.ConnectionDisplayIsEmpty Then queTCPEvents.Enqueue("CLEAR")
        enmState = ELinkStates.Connecting
        If Not IsSOLRITRARelayUsed() Then Return LinkToCMS(strCaller) Else Return LinkToSOLRITRARelay()
    End Function

    ''' <summary>
    ''' A connected socket is closed at once, and its OnDisconnected event runs the teardown.
    ''' Otherwise, for example on a secure stream, the delayed TCPDisconnectRequested sequence is
    ''' used.
    ''' </summary>
    Public Sub SysopDisconnect()
        If objIPPort IsNot Nothing AndAlso objIPPort.Connected Then ' Disconnecting may generate an exception
            objIPPort.Disconnect()
        Else
            TCPDisconnectRequested() 'Request processing of telnet session
        End If
    End Sub

    ''' <summary>
    ''' Extends the inactivity window for activity that does not pass through SendData or
    ''' ProcessReceivedData; it has no effect before sign-in completes.
    ''' </summary>
    Public Sub KeepAlive()
        If enmState = ELinkStates.Connected Then
            If tmrActivity IsNot Nothing Then tmrActivity.Interval = intTCPInactivityTimeout
            objLastChannelEventTime = Now
        End If
    End Sub

#End Region

#Region "Send"

    ''' <summary>
    ''' Opens a session through objWL2KInterop.ConnectToServer and reports the outcome on the
    ''' display queue and on queServer. When it returns True, sign-in continues as the server's
    ''' prompts arrive.
    ''' </summary>
    Private Function LinkToCMS(ByVal strCaller As String) As Boolean

        ' Must not already be connected
        If objIPPort IsNot Nothing Then
            objIPPort.Disconnect()
            objIPPort = Nothing
        End If

        IoTrace("", "Try to connect to a CMS")
        Dim dtStart = Now

        objCMSconnection = objWL2KInterop.ConnectToServer("", 8773, True, 20)

        ' On failure the radio side gets a readable message together with the Disconnect state, so
        ' it can end the channel.
        If objCMSconnection Is Nothing Then
            IoTrace("", "Unable to connect to a CMS")
            enmState = ELinkStates.Disconnect
            WriteException("No available CMS - disconnecting.")
            queTCPEvents.Enqueue("R*** No available connection to CMS")
            stcTelnetData.Data = GetBytes("No available CMS connection - disconnecting" & vbCr)
            stcTelnetData.State = enmState
            queServer.Enqueue(stcTelnetData)
            blnConnectedToTelnetServer = False
            Return False
        End If

        IoTrace("", "Successfully connected to a CMS")
        Dim dblSecs As Double = Now.Subtract(dtStart).TotalSeconds ' Seconds to connect
        If strConnectedCall <> "" Then
            IoTrace("", "Successfully connected to a CMS for connecting client " & strConnectedCall)
            queTCPEvents.Enqueue("GConnected " & strConnectedCall & " to " & objCMSconnection.strCMSCity & " in " & dblSecs.ToString("0.0") & " seconds.")
        Else
            IoTrace("", "Successfully connected to a CMS")
            queTCPEvents.Enqueue("GConnected to " & objCMSconnection.strCMSCity & " in " & dblSecs.ToString("0.0") & " seconds.")
        End If
        stcTelnetData.TelnetServer = objCMSconnection.strCMSName
        blnConnectedToTelnetServer = True
        ' The returned connection is treated as already open, so it is counted and moved to the
        ' Callsign state here rather than in OnConnected.
        StartConnection()
        strLoginBuffer = ""

        ' A secure stream has no data or disconnect events, so a background reader thread delivers
        ' the data and a one-second poll detects a dropped client.
        If objCMSconnection.blnSSL Then
            If thrReadTcpClient Is Nothing Then
                IoTrace("", "Start TCP thread for client-CMS connection for " & strConnectedCall)
                thrReadTcpClient = New Thread(AddressOf TcpClientRead)
                thrReadTcpClient.Priority = ThreadPriority.Normal
                thrReadTcpClient.IsBackground = True
                thrReadTcpClient.Start()
            End If

            ' If using secured logon, must poll for closed socket
            ' There is no primative for broken socket using TCP client / network stream
            CloseTimer(tmrPoll)
            ' One-shot timer re-armed by OnPoll, so polls can never overlap.
            tmrPoll = New Timers.Timer()
            tmrPoll.Enabled = False
            tmrPoll.AutoReset = False
            tmrPoll.Interval = 1000
            AddHandler tmrPoll.Elapsed, AddressOf OnPoll
            tmrPoll.Start()

        Else
            ' Copy new reference - does not create a socket
            objIPPort = objCMSconnection.objIPPort ' Copy reference to inherited socket
            ' Plain path: the connection's socket is borrowed and wired to the same handlers the
            ' relay path uses; AcceptData lets OnDataIn start firing.
            objIPPort.KeepAlive = True
            AddHandler objIPPort.OnConnected, AddressOf OnConnected
            AddHandler objIPPort.OnDataIn, AddressOf OnDataIn
            AddHandler objIPPort.OnDisconnected, AddressOf OnDisconnected
            AddHandler objIPPort.OnError, AddressOf OnError
            objIPPort.AcceptData = True
        End If

        Return True
    End Function
    ''' <summary>
    ''' Opens a new socket to the configured relay host on intTelnetPort. Counting and the Callsign
    ''' state wait for OnConnected with a zero status code.
    ''' </summary>
    Private Function LinkToSOLRITRARelay() As Boolean

        Dim strSOLRITRARelay As String = stcSiteProperties.SOLRITRARelayAddress

        'IPPort must not be already connected
        If objIPPort IsNot Nothing Then
            objIPPort.Disconnect()
            objIPPort = Nothing
        End If

        ' Create and configure ipport object
        objIPPort = New Ipport()
        AddHandler objIPPort.OnConnected, AddressOf OnConnected
        AddHandler objIPPort.OnDataIn, AddressOf OnDataIn
        AddHandler objIPPort.OnDisconnected, AddressOf OnDisconnected
        AddHandler objIPPort.OnError, AddressOf OnError

        blnConnectedToTelnetServer = False
        strLoginBuffer = ""
        stcTelnetData.TelnetServer = strSOLRITRARelay

        queTCPEvents.Enqueue("G" & strConnectionId & "Connecting " & strConnectedCall & " to SOLRITRA Relay (" & strSOLRITRARelay & ")")

        Try
            ' If Connect throws, the code after the Try reports the failure exactly as LinkToCMS
            ' does when no server is available.
            objIPPort.Connect(strSOLRITRARelay, intTelnetPort)
            blnConnectedToTelnetServer = True
            Return True
        Catch
            WriteException("[TelnetConnection.LinkToCMS] " & strSOLRITRARelay & " " & Err.Description)
        End Try

        ' Catch - connection to the SOLRITRA Relay failed
        enmState = ELinkStates.Disconnect

        ' Reached only when Connect threw, because the success path has already returned True.
        queTCPEvents.Enqueue("R*** Unable to connect to SOLRITRA Relay at " & strSOLRITRARelay)
        stcTelnetData.Data = GetBytes("*** Unable to connect to SOLRITRA Relay at " & strSOLRITRARelay & vbCr)
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
        blnConnectedToTelnetServer = False

        Return False
    End Function

    ''' <summary>
    ''' Clearing the field also ends the TcpClientRead loop, whose condition checks the same
    ''' reference.
    ''' </summary>
    Private Sub StopTcpClientRead(ByVal strReason As String)
        If thrReadTcpClient IsNot Nothing Then
            IoTrace("", "Aborting TCP CMS-client thread. " & strReason)
            thrReadTcpClient.Abort()
            thrReadTcpClient = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on a background thread. It reads up to intMaxServerControlLineLength bytes at a time
    ''' and passes an exact-size copy to ProcessReceivedData. The loop ends on a zero-byte read, on
    ''' any read exception, or when the field or the connection is cleared.
    ''' </summary>
    Private Sub TcpClientRead()
        Dim bytBuffer(intMaxServerControlLineLength - 1) As Byte
        Do While thrReadTcpClient IsNot Nothing AndAlso
                objCMSconnection IsNot Nothing AndAlso
                objCMSconnection.objTcpClient IsNot Nothing
            Dim bytData() As Byte
            Dim intCount As Integer
            Try
                intCount = objCMSconnection.objSSL.Read(bytBuffer, 0, bytBuffer.Length)
            Catch ' Exception probably because we closed it on our end, large message server end just dropped it
                Exit Do
            End Try
            ' A zero-byte read means the far end closed the stream.
            If intCount = 0 Then Exit Do
            ReDim bytData(intCount - 1)
            Array.Copy(bytBuffer, bytData, intCount)
            ProcessReceivedData(bytData)
        Loop
        IoTrace("", "CMS-client TCP thread ended")
        ' External disconnect from CMS - do cleanup here 
        thrReadTcpClient = Nothing
        ' thrReadTcpClient was cleared just before this call, so the StopTcpClientRead call inside
        ' ProcessDisconnect does not abort the thread that is running it.
        ProcessDisconnect()
    End Sub

    ''' <summary>
    ''' Sends radio-side data to the server, but only once the link is Connected; earlier calls are
    ''' dropped. Printable text is also shown and traced line by line, and the send itself swallows
    ''' any error so the caller is never interrupted.
    ''' </summary>
    Public Sub SendData(ByVal bytData() As Byte)
        If bytData Is Nothing OrElse enmState <> ELinkStates.Connected Then Exit Sub
        If tmrActivity IsNot Nothing Then tmrActivity.Interval = intTCPInactivityTimeout
        objLastChannelEventTime = Now
        Dim strText As String = GetString(bytData)
        Dim intLen As Integer = strText.Length
        If intLen > 0 Then
            Dim intLineNo As Integer = 0
            Try
                Dim blnWriteRaw As Boolean = False
                For intIndex As Integer = 0 To intLen - 1
                    ' Any character above 126, or a control character other than CR or LF, marks
                    ' the block as binary, so it is sent without being logged.
                    If Asc(strText.Chars(intIndex)) > 126 _
                            OrElse (Asc(strText.Chars(intIndex)) < 32 And
                            strText.Chars(intIndex) <> vbCr And
                            strText.Chars(intIndex) <> vbLf) Then
                        blnWriteRaw = True
                        Exit For
                    End If
                Next
                If Not blnWriteRaw Then
                    ' Splits on CR and skips one LF that follows it. For example, "ABC" CR LF
                    ' "DEF" logs "ABC" and then "DEF"; "ABC" CR ends after a single line.
                    ' intLineNo records the step reached, for the exception message.
                    Do While strText.Length > 0
                        intLineNo = 1
                        Dim intCrLoc As Integer = strText.IndexOf(vbCr)
                        If intCrLoc < 0 Then intCrLoc = strText.Length
                        Dim strLine As String = strText.Substring(0, intCrLoc)
                        queTCPEvents.Enqueue("B" & strConnectionId & strLine)
                        IoTrace("To CMS", strLine)
                        intLineNo = 2
                        ' The bounds check keeps a CR in the last position from indexing past the
                        ' end of the string.
                        If intCrLoc < strText.Length - 1 AndAlso strText.Chars(intCrLoc + 1) = vbLf Then
                            intCrLoc += 1
                        End If
                        intLineNo = 3
                        ' Stops when the CR, or the skipped LF, was the last character, so no
                        ' empty trailing line is logged.
                        If intCrLoc >= strText.Length - 1 Then Exit Do
                        strText = strText.Substring(intCrLoc + 1)
                    Loop
                End If
            Catch
                WriteException("[SendData logging " & intLineNo.ToString & "] Exception: " & Err.Description, True)
            End Try
        End If

        ' Following might raise an exception - do not close the TelnetConnection object in TCPDisconnectEvent
        If objCMSconnection IsNot Nothing AndAlso objCMSconnection.blnSSL Then
            ' Write errors are ignored here; a lost link is detected by the poll, the reader
            ' thread or the socket's events.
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
    ''' <summary>
    ''' Used during sign-in, when enmState is not yet Connected, so it skips SendData's state check.
    ''' Unlike SendData, it lets write exceptions reach the caller.
    ''' </summary>
    Private Sub SendDataDirect(ByVal bytData() As Byte)
        If objCMSconnection IsNot Nothing AndAlso objCMSconnection.blnSSL Then
            objCMSconnection.objSSL.Write(bytData)
        ElseIf objIPPort IsNot Nothing Then
            objIPPort.DataToSendB = bytData
        End If
    End Sub

#End Region

#Region "Sign - In Procedure"

    ''' <summary>
    ''' Accepts a line only when, from ";SQ:" onward, it holds exactly that tag and one unsigned
    ''' decimal number. For example, "Login ;SQ: 12345" yields "12345", while a signed value, extra
    ''' fields or a number too large for Integer return False.
    ''' </summary>
    Private Function TryParseSecureChallenge(ByVal strLine As String,
                                             ByRef strChallengePhrase As String) As Boolean
        strChallengePhrase = ""
        If String.IsNullOrEmpty(strLine) Then Return False

        Dim intChallengeLoc As Integer = strLine.IndexOf(";SQ:", StringComparison.OrdinalIgnoreCase)
        If intChallengeLoc < 0 Then Return False

        Dim strChallenge As String = strLine.Substring(intChallengeLoc).Trim
        ' Splitting on spaces and tabs with empty entries removed lets any amount of whitespace
        ' separate the tag from the number.
        Dim varFields() As String = strChallenge.Split(New Char() {" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
        Dim intChallenge As Integer
        If varFields.Length <> 2 _
                OrElse varFields(0).ToUpperInvariant <> ";SQ:" _
                OrElse Not Integer.TryParse(varFields(1), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, intChallenge) _
                OrElse intChallenge < 0 Then
            Return False
        End If

        strChallengePhrase = varFields(1)
        Return True
    End Function

    ''' <summary>
    ''' Runs the sign-in state machine over each CR-separated line. The secure path sends the
    ''' callsign with the gateway call, then answers the ";SQ:" challenge. The plain path sends "."
    ''' with the callsign, then the password line. Either path ends in Connected with an empty
    ''' record queued.
    ''' </summary>
    Private Sub SignInLine(ByVal strData As String)
        ' Send our response to the login request
        Dim varLines() As String = strData.Split(CChar(vbCr))
        For Each strLine As String In varLines ' May receive more than one line at startup
            ' A new callsign prompt during GatewayLogin restarts the secure exchange from the
            ' Callsign step.
            If enmState = ELinkStates.GatewayLogin AndAlso
                    InStr(strLine, "Callsign", CompareMethod.Text) <> 0 Then
                enmState = ELinkStates.Callsign ' Looking for a generic CMS
            End If
            Select Case enmState
                Case ELinkStates.Callsign
                    Dim strLogCallFull As String = strConnectedCall
                    If stcSiteProperties.UseSOLRITRARelay And Not blnVaraFM Then
                        strLogCallFull = EnhanceCallsign(strConnectedCall)
                    End If
                    ' Lines without a callsign prompt are skipped, and the state stays unchanged
                    ' until one arrives.
                    If blnEnableSecureServerLogin Then
                        If InStr(strLine, "Callsign", CompareMethod.Text) = 0 Then Continue For
                        Dim objASCII As New ASCIIEncoding
                        enmState = ELinkStates.GatewayLogin
                        IoTrace("", "Log into CMS with client callsign " & strConnectedCall & " and gateway callsign " & stcSiteProperties.BaseCall)
                        queTCPEvents.Enqueue("B" & strConnectionId & "." & strConnectedCall & " " & stcSiteProperties.BaseCall)
                        IoTrace("To CMS", strConnectedCall & " " & stcSiteProperties.BaseCall & vbCr)
                        ' The display and trace show the unmodified strConnectedCall, but the wire
                        ' carries strLogCallFull, which for the relay can carry a substituted
                        ' SSID.
                        SendDataDirect(GetBytes(strLogCallFull & " " & stcSiteProperties.BaseCall & vbCr))
                    Else
                        If InStr(strLine, "Callsign", CompareMethod.Text) = 0 Then Continue For
                        Dim objASCII As New ASCIIEncoding
                        enmState = ELinkStates.Password
                        IoTrace("", "Log into CMS with client callsign " & strConnectedCall & " and gateway callsign " & stcSiteProperties.BaseCall)
                        queTCPEvents.Enqueue("B" & strConnectionId & "." & strConnectedCall)
                        IoTrace("Connected client callsign", strConnectedCall)
                        IoTrace("To CMS", "." & strConnectedCall & vbCr)
                        ' Moving to Password here means the next prompt containing "Password" is
                        ' answered.
                        SendDataDirect(GetBytes("." & strLogCallFull & vbCr))
                    End If
                ' A challenge tag that is present but fails to parse disconnects the session
                ' instead of sending a response.
                Case ELinkStates.GatewayLogin
                    If strLine.ToUpper.IndexOf(";SQ:") = -1 Then Continue For
                    Dim objWA As New WinlinkAuth
                    Dim strChallenge As String = ""
                    If Not TryParseSecureChallenge(strLine, strChallenge) Then
                        RejectMalformedServerControlLine("invalid secure-login challenge")
                        Exit Sub
                    End If
                    ' The numeric result is formatted to ten digits and characters 3 to 10 are
                    ' kept; for example, 123 becomes "0000000123" and then "00000123". The
                    ' frequency and a mode number are appended after the ";SR: " prefix.
                    Dim strResponse As String = Format(WinlinkAuth.ChallengedPassword(strChallenge, stcSiteProperties.Password), "0000000000").Substring(2, 8)
                    ' The frequency and mode come from the blnVaraFM port settings or from
                    ' stcPortProperties for intPort, so intPort must be at least 1 on the second
                    ' branch.
                    If blnVaraFM Then
                        strResponse = ";SR: " & strResponse & " " & stcVaraPortProperties.Frequency & " " & CInt(GetVaraFMModeEnum(CInt(strVaraFMConnectionRate))).ToString
                    Else
                        strResponse = ";SR: " & strResponse & " " & stcPortProperties(intPort - 1).Frequency & " " & CInt(GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)).ToString
                    End If
                    queTCPEvents.Enqueue("B" & strConnectionId & strResponse)
                    IoTrace("To CMS", strResponse & vbCr)
                    SendDataDirect(GetBytes(strResponse & vbCr))
                    enmState = ELinkStates.Connected
                    stcTelnetData.Data = bytNull
                    stcTelnetData.State = enmState
                    queServer.Enqueue(stcTelnetData)
                Case ELinkStates.Password
                    If InStr(strLine, "Password", CompareMethod.Text) = 0 Then Continue For
                    Dim objASCII As New ASCIIEncoding
                    Dim strResponse As String
                    ' The password is chosen by blnMars. The callsign is the AGW setting when
                    ' TNCType matches that literal, and otherwise the port's callsign; frequency
                    ' and mode follow as in the secure response.
                    If Not blnMars Then
                        If stcTNCProperties.TNCType = "AGWPE" Then
                            strResponse = strHamTelnetPassword & " " & stcTNCProperties.AGWCallsign & " " & stcPortProperties(intPort - 1).Frequency & " " & CInt(GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)).ToString
                        Else
                            strResponse = strHamTelnetPassword & " " & stcPortProperties(intPort - 1).Callsign & " " & stcPortProperties(intPort - 1).Frequency & " " & CInt(GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)).ToString
                        End If
                    Else
                        If stcTNCProperties.TNCType = "AGWPE" Then
                            strResponse = strMarsTelnetPassword & " " & stcTNCProperties.AGWCallsign & " " & stcPortProperties(intPort - 1).Frequency & " " & CInt(GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)).ToString
                        Else
                            strResponse = strMarsTelnetPassword & " " & stcPortProperties(intPort - 1).Callsign & " " & stcPortProperties(intPort - 1).Frequency & " " & CInt(GetPacketModeEnum(stcPortProperties(intPort - 1).OnAirBaud, stcPortProperties(intPort - 1).Vara)).ToString
                        End If
                    End If
                    ' Do not show or log the password itself
                    Dim intPasswordEnd As Integer = strResponse.IndexOf(" ")
                    ' Only the leading password field is hidden. For example, "pw CALL 145000 3"
                    ' is displayed as "**** CALL 145000 3", while the full line is still sent.
                    Dim strMaskedResponse As String = If(intPasswordEnd < 0, "****", "****" & strResponse.Substring(intPasswordEnd))
                    queTCPEvents.Enqueue("B" & strConnectionId & strMaskedResponse)
                    IoTrace("To CMS", strMaskedResponse & vbCr)
                    SendDataDirect(GetBytes(strResponse & vbCr))
                    ' After this point ProcessReceivedData passes all incoming bytes straight to
                    ' queServer and no longer calls SignInLine.
                    enmState = ELinkStates.Connected
                    stcTelnetData.Data = bytNull
                    stcTelnetData.State = enmState
                    queServer.Enqueue(stcTelnetData)
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Replaces a trailing SSID that matches a site setting with "-L" or "-T" on the base callsign.
    ''' The match includes the hyphen, so for example "CALL-5" becomes "CALL-L" only when
    ''' SsidPostOffice is "-5". A callsign without "-" is returned unchanged.
    ''' </summary>
    Private Function EnhanceCallsign(ByVal strCallsign As String) As String
        Dim intSep As Integer = strCallsign.LastIndexOf("-"c)
        If intSep < 0 Then Return strCallsign ' No SSID on this callsign
        Dim strSsid As String = strCallsign.Substring(intSep)
        If strSsid = stcSiteProperties.SsidPostOffice Then
            strCallsign = GetBaseCallsign(strCallsign) & "-L"
        ElseIf strSsid = stcSiteProperties.SsidRadioOnly Then
            strCallsign = GetBaseCallsign(strCallsign) & "-T"
        End If
        Return strCallsign
    End Function

#End Region

#Region "Receive data"

    ''' <summary>
    ''' A non-zero status means the relay connect failed, so the link is neither counted nor moved
    ''' to Callsign.
    ''' </summary>
    Private Sub OnConnected(ByVal s As Object, ByVal e As IpportConnectedEventArgs)
        If e.StatusCode = 0 Then
            StartConnection()
        Else
            blnConnectedToTelnetServer = False
        End If
    End Sub
    ''' <summary>
    ''' Counting and the reset of the disconnect-once flag happen under the shared lock, so that a
    ''' concurrent ProcessDisconnect on another session cannot corrupt Connections.
    ''' </summary>
    Private Sub StartConnection()
        SyncLock objSyncLock
            blnDisconnectProcessed = False
            blnConnectionCounted = True
            Connections += 1
        End SyncLock
        queTCPEvents.Enqueue("G" & strConnectionId & "Connected " & TimestampEx())
        blnConnectedToTelnetServer = True
        enmState = ELinkStates.Callsign
    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As IpportDataInEventArgs)
        ProcessReceivedData(e.TextB)
    End Sub
    ''' <summary>
    ''' Handles every incoming block from either the socket event or the reader thread. Each block
    ''' restarts the inactivity countdown, drops the heartbeat, and is displayed. Data then goes to
    ''' the radio side once Connected, and into sign-in parsing before that.
    ''' </summary>
    Private Sub ProcessReceivedData(ByVal bytData() As Byte)
        If tmrActivity IsNot Nothing Then tmrActivity.Interval = intTCPInactivityTimeout
        objLastChannelEventTime = Now
        Dim strData As String = ByteArrayToString(bytData)
        If strData = ";;;;;;" & vbCrLf Then Exit Sub ' Ignore heartbeat
        ' Display happens before the state check, so the server's sign-in prompts appear as well
        ' as session traffic.
        TCPDataInEvents(bytData)
        IoTrace("From CMS", ByteArrayToString(bytData))
        If enmState = ELinkStates.Connected Then ' Send to TNC driver since the connection is established
            Dim stcRecord As TelnetData = stcTelnetData
            stcRecord.Data = bytData
            stcRecord.State = ELinkStates.Connected
            queServer.Enqueue(stcRecord)
            Exit Sub
        End If
        ' Written as a subtraction so the limit check never needs the combined length: for
        ' example, 2000 buffered characters leave room for 48 more, and a 100-character block is
        ' rejected.
        If strData.Length > intMaxServerControlLineLength - strLoginBuffer.Length Then
            strLoginBuffer = ""
            RejectMalformedServerControlLine("login/control line exceeded " & CStr(intMaxServerControlLineLength) & " characters")
            Exit Sub
        End If
        strLoginBuffer &= strData ' Handle case when Cramer MD5 response line >1 packet
        ' During GatewayLogin any text after the last CR is kept for the next block, so a
        ' challenge line split across two blocks is joined before it is parsed.
        Dim strPending As String = ""
        If enmState = ELinkStates.GatewayLogin Then
            Dim intLastCr As Integer = strLoginBuffer.LastIndexOf(CChar(vbCr))
            strPending = strLoginBuffer.Substring(intLastCr + 1)
            strLoginBuffer = strLoginBuffer.Substring(0, intLastCr + 1)
        End If
        SignInLine(strLoginBuffer) 'Process login call, password, & secured MD5 strings sent by Telnet server
        strLoginBuffer = strPending 'All other login requests are passed back in a single packet (except MD5 response)

    End Sub

    ''' <summary>
    ''' Sends a readable message with the Disconnect state to the radio side and then closes the
    ''' link. The close may in turn trigger ProcessDisconnect through the reader thread, the poll or
    ''' the socket event.
    ''' </summary>
    Private Sub RejectMalformedServerControlLine(ByVal strReason As String)
        WriteException("[TelnetConnection] Invalid CMS/Relay control input: " & strReason)
        queTCPEvents.Enqueue("R" & strConnectionId & "Invalid CMS/Relay control input. Disconnecting.")
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = GetBytes("Invalid CMS/Relay control input - disconnecting" & vbCr)
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
        ' Failures while closing are only logged, because the session is already marked
        ' Disconnect.
        Try
            If objCMSconnection IsNot Nothing Then
                objCMSconnection.Close()
            ElseIf objIPPort IsNot Nothing AndAlso objIPPort.Connected Then
                objIPPort.Disconnect()
            End If
        Catch ex As Exception
            WriteException("[TelnetConnection] Error closing malformed CMS/Relay input: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs once a second on secure links. It triggers teardown when the client object is gone or
    ''' reports not connected, and re-arms only while the link is still up.
    ''' </summary>
    Private Sub OnPoll(ByVal s As Object, ByVal e As ElapsedEventArgs)
        If tmrPoll Is Nothing Then Exit Sub
        Try
            tmrPoll.Stop()
        Catch
        End Try
        ' Once blnConnectedToTelnetServer is False, the timer is simply left stopped.
        If blnConnectedToTelnetServer Then ' Poll... if still connected have to poll to a non-blocking socket....
            If objCMSconnection Is Nothing OrElse objCMSconnection.objTcpClient Is Nothing OrElse Not objCMSconnection.objTcpClient.Connected Then
                ProcessDisconnect()
            Else
                If tmrPoll IsNot Nothing Then tmrPoll.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fires after intTCPInactivityTimeout milliseconds without traffic. A Connected session gets a
    ''' message for the radio side, and a connected plain socket is closed, which leads into
    ''' ProcessDisconnect through OnDisconnected.
    ''' </summary>
    Private Sub OnActivityTimeout(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' React to inactivity
        If tmrActivity Is Nothing Then Exit Sub
        Try
            tmrActivity.Stop()
        Catch
        End Try
        If enmState = ELinkStates.Connected Then
            stcTelnetData.Data = GetBytes("Activity timeout - disconnecting" & vbCr)
            stcTelnetData.State = enmState
            queServer.Enqueue(stcTelnetData)
            queTCPEvents.Enqueue("R*** Inactivity timeout and connected")
        End If

        ' Only objIPPort is closed here; the secure stream is not touched in this handler.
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
    ''' <summary>
    ''' The shared teardown path, run at most once per link even when the reader thread, poll,
    ''' socket event and Close race. It waits briefly so late data can arrive, stops the reader,
    ''' releases the connection, and finally queues Disconnect.
    ''' </summary>
    Private Sub ProcessDisconnect()
        SyncLock objSyncLock
            If blnDisconnectProcessed Then Exit Sub
            blnDisconnectProcessed = True
            If blnConnectionCounted Then
                Connections -= 1
                blnConnectionCounted = False
            End If
        End SyncLock
        ' Stopping the inactivity timer keeps OnActivityTimeout from acting on a link that is
        ' already down.
        StopTimer(tmrActivity)
        queTCPEvents.Enqueue("G*** Telnet link disconnected")
        blnConnectedToTelnetServer = False
        IoTrace("Telnet-CMS ", "Telnet link disconnected " & TimestampEx())

        ' At least on one occasion with TNOS as the CMS we see, this event does not guarantee that all reception 
        ' has completed. A brief delay improves SOLRITRA Packet's chances of seeing the last of the incoming data.
        ' When using CMS relay, there is about a 120ms delay to get all the data, so use 250.
        Dim intIterations As Integer = stcSiteProperties.intDisconnectDelay \ 50
        For intLoop As Integer = 0 To intIterations
            Application.DoEvents()
            Thread.Sleep(50)
        Next intLoop
        ' The wait comes first so the reader thread can deliver any trailing data before it is
        ' aborted.
        StopTcpClientRead("Disconnected from CMS or SOLRITRA Relay")
        If objCMSconnection IsNot Nothing Then CloseCMSConnection()
        ' Tell the user what happened to the connection
        If strConnectedCall <> "" Then
            queTCPEvents.Enqueue("G" & strConnectionId & "Disconnected " & strConnectedCall & " " & TimestampEx())
        Else
            queTCPEvents.Enqueue("G" & strConnectionId & "Disconnected " & TimestampEx())
        End If
        ' Disconnect is queued last, so the radio side has received all earlier data records
        ' before it learns the link is down.
        blnConnectedToTelnetServer = False ' Indicate that the telnet connection has been removed and the thread should end
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData) ' Tell the server that the connection went down
    End Sub
    ''' <summary>
    ''' Reports Disconnect at once and then runs a full Close. That Close does not call
    ''' ProcessDisconnect, because it finds neither a secure connection nor, in most cases, the flag
    ''' still set.
    ''' </summary>
    Private Sub OnError(ByVal s As Object, ByVal e As IpportErrorEventArgs)
        WriteException("[TelnetConnection.OnError] " & e.Description)
        blnConnectedToTelnetServer = False
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData)
        StopTcpClientRead("Error reported -- " & e.Description)
        If objCMSconnection IsNot Nothing Then CloseCMSConnection()
        Close()
    End Sub
    ''' <summary>
    ''' Builds display lines from raw bytes. The Static locals belong to this instance and persist
    ''' between calls, so a line split across blocks is joined. At each CR the line is reported only
    ''' if it was short, printable and not over length; then everything resets.
    ''' </summary>
    Private Sub TCPDataInEvents(ByVal bytData() As Byte)
        Static sb As New StringBuilder, intCount As Integer, blnBinary As Boolean, blnOverLength As Boolean
        ' Add bytes to line until a <cr> is received
        ' Lines greater than 80 character are not reported
        ' Lines with non-printing characters are not yet reported
        ' <lf> characters are discarded
        For Each bytChar As Byte In bytData
            ' intCount stops at intMaxServerControlLineLength; after that, every further byte
            ' empties sb and flags the line as over length until the next CR.
            If intCount < intMaxServerControlLineLength Then
                intCount += 1
            Else
                blnOverLength = True
                sb.Length = 0
            End If
            ' Any byte below 32 or above 127, other than CR, flags the line as binary for the rest
            ' of that line.
            If ((bytChar < 32) Or (bytChar > 127)) And (bytChar <> 13) Then
                blnBinary = True
            Else
                If bytChar = 13 Then ' Carriage return
                    ' The CR itself is counted, so for example "HELLO" CR reaches the check with
                    ' intCount 6 and is shown as "X[id] HELLO".
                    If intCount < 80 And Not blnBinary And Not blnOverLength Then
                        If sb.Length <> 0 Then queTCPEvents.Enqueue("X" & strConnectionId & sb.ToString)
                    End If
                    sb.Length = 0
                    intCount = 0
                    blnBinary = False
                    blnOverLength = False
                Else
                    If bytChar >= 32 AndAlso Not blnOverLength Then sb.Append(Chr(bytChar))
                End If
            End If
        Next bytChar
    End Sub
#End Region

#Region "Disconnect"

    ''' <summary>
    ''' Sends DisconnectPending to the radio side at once and defers closing the socket by 2.5
    ''' seconds through tmrDisconnect.
    ''' </summary>
    Private Sub TCPDisconnectRequested()
        ' a PACTOR codec initiated the disconnect
        ' Disconnection on the TNC causes session to shutdown, which causes TCP to disconnect
        ' Close the TCP port after a short delay - PACTOR disconnect requires 6.5s to 9s to complete
        ' There is no event to indicate when PACTOR disconnect is complete
        ' Once PACTOR is disconnected, the telnet session will send its own sign-off text (l,q)
        ' The goal is to separate the two events (PACTOR disconnect)+(sign-off) and not overlay them
        ' Since (l.q) is 4 characters on the ARQ channel, and since the length of this is << 9s, we delay 2.5s and disconnect from the Telnet server
        StopTimer(tmrActivity)
        enmState = ELinkStates.DisconnectPending
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData) ' Tell the server to disconnect the user from the channel
        queTCPEvents.Enqueue("G" & strConnectionId & "TCP Disconnect requested")
        ' Any earlier pending delay is discarded, so repeated requests restart the 2.5-second wait
        ' instead of stacking timers.
        CloseTimer(tmrDisconnect)
        tmrDisconnect = New Timers.Timer()
        tmrDisconnect.Interval = 2500
        tmrDisconnect.AutoReset = False
        AddHandler tmrDisconnect.Elapsed, AddressOf TCPDisconnectInitiated
        tmrDisconnect.Start()
    End Sub
    ''' <summary>
    ''' Runs once when the delay ends. It closes a connected plain socket and then sends the final
    ''' Disconnect state; if a socket was closed, OnDisconnected will run ProcessDisconnect as well.
    ''' </summary>
    Private Sub TCPDisconnectInitiated(ByVal s As Object, ByVal e As ElapsedEventArgs)
        If tmrDisconnect Is Nothing Then Exit Sub
        Try
            tmrDisconnect.Stop()
        Catch
        End Try
        If objIPPort IsNot Nothing AndAlso objIPPort.Connected Then objIPPort.Disconnect()
        enmState = ELinkStates.Disconnect
        stcTelnetData.Data = bytNull
        stcTelnetData.State = enmState
        queServer.Enqueue(stcTelnetData) ' Tell the server to disconnect the user from the channel
    End Sub

#End Region

End Class
