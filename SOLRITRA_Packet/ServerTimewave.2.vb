Option Compare Text

Imports System.Text
Imports System.Threading

Public Class ServerTimewave
    Implements ITNCDriver

    Private bytPartialFrame() As Byte = {}
    Private bytSerialInData() As Byte = {}
    Private bytExitKiss As Byte() = {&HC0, &HFF, &HC0}
    Private bytExitHost() As Byte = {&H1, &H4F, &H48, &H4F, &H4E, &H17}
    Private bytPacketStatusRequest() As Byte = {&H1, &H4F, &H43, &H4F, &H17}

    Private strTerminalCmdReply As String = ""
    Private strHostStatusReply As String
    Private strCommandReply As String
    Private strStatusReply As String
    Private strHostCmdReply As String
    Private blnHostMode As Boolean
    Private blnTNCAlive As Boolean
    Private blnCommandReply As Boolean
    Private blnDataReply As Boolean
    Private blnStatusReply As Boolean
    Private blnStopPolling As Boolean = False
    Private blnOKtoSend As Boolean
    Private intPaclen As Integer
    Private intTicks As Integer

    Private WithEvents objSerial As New Port
    Private cllConnectedCalls As New Collection
    Private objConnectedCallsLock As New Object
    Private objPacketToSendLock As New Object
    Private tmrPoll As New System.Timers.Timer

    Public Sub New()
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = False
        AddHandler tmrPoll.Elapsed, AddressOf OnTmrPoll
    End Sub

    Private Function AddEscapesBin(ByVal bytData() As Byte) As Byte()

        ' Add a preceding DLE to the SOH, DLE and ETB characters:

        Dim intIndex As Integer
        ' The output starts at the input length and grows by one per escaped byte. For example, 41
        ' 01 42 becomes 41 10 01 42. Empty input gives an empty array.
        Dim bytEscaped(bytData.Length - 1) As Byte

        intIndex = 0
        For Each bytX As Byte In bytData
            Select Case bytX
                Case &H1
                    ' This is an SOH character - Add DLE to the front and hope for the best
                    ReDim Preserve bytEscaped(bytEscaped.Length)
                    bytEscaped(intIndex) = &H10
                    bytEscaped(intIndex + 1) = &H1
                    intIndex = intIndex + 2
                Case &H10
                    ' This is a DLE character - Add DLE to the front and hope for the best
                    ReDim Preserve bytEscaped(bytEscaped.Length)
                    bytEscaped(intIndex) = &H10
                    bytEscaped(intIndex + 1) = &H10
                    intIndex = intIndex + 2
                Case &H17
                    ' This is an ETB character - Add DLE to the front and hope for the best
                    ReDim Preserve bytEscaped(bytEscaped.Length)
                    bytEscaped(intIndex) = &H10
                    bytEscaped(intIndex + 1) = &H17
                    intIndex = intIndex + 2
                Case Else
                    bytEscaped(intIndex) = bytX
                    intIndex = intIndex + 1
            End Select
        Next
        Return bytEscaped
    End Function

    Private Sub AppendBuffer(ByRef Buffer() As Byte, ByVal Incoming() As Byte)
        Dim intIndex As Integer
        ' Buffer must not be Nothing. An empty array has UBound -1, so copying starts at index 0.
        ' For example, 3 bytes plus 2 bytes give 5.
        intIndex = UBound(Buffer) + 1
        ReDim Preserve Buffer(UBound(Buffer) + 1 + UBound(Incoming) + 1)
        Array.Copy(Incoming, 0, Buffer, intIndex, UBound(Incoming) + 1)
    End Sub

    Private Sub DecodeConnnectionId(intConnectionId As Integer, ByRef Port As Integer, ByRef Stream As String)


        ' The inverse of GetConnectionId. For example, 12 gives port 1 and stream "C".
        Port = intConnectionId \ 10
        Stream = "ABCDEFGHIJ".Substring(intConnectionId Mod 10, 1)

    End Sub

    Private Sub DelayForReply(ByVal strCommand As String)
        ' Normally a command executes immediately and sets the TNC into command mode. But in this case
        ' a few additional seconds of delay may be needed:


        ' Trim out any trailing (verbosity parameter)...
        strCommand = strCommand.Trim.ToUpper.Trim
        ' Only the first word decides the delay. For example, "RESTART 1" is treated as "RESTART".
        If strCommand.IndexOf(" ") <> -1 Then strCommand = strCommand.Substring(0, strCommand.IndexOf(" "))

        Dim dttStartTime As DateTime = Now
        Select Case strCommand
            Case "RESET", "RESTART", "REINIT"
                ' Takes a good few seconds to execute this:
                Do Until Now.Subtract(dttStartTime).TotalMilliseconds >= 3000
                    Thread.Sleep(100)
                Loop
            Case "HOST"
                ' Takes a second but it returns data immediately:
                Do Until Now.Subtract(dttStartTime).TotalMilliseconds >= 1000
                    Thread.Sleep(100)
                Loop
            Case Else
                ' Bare minimum so we can keep an eye on the cts line:
                Thread.Sleep(100)
        End Select

    End Sub

    Public Sub DisconnectPacketLink(ByVal intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink


        Dim bytHostData(4) As Byte
        Dim strStream As String = ""
        Dim intPort As Integer

        DecodeConnnectionId(intConnectionId, intPort, strStream)

        bytHostData(0) = &H1
        ' Ids run 10 to 19, so the link byte is 64 plus the stream index. For example, id 12 gives
        ' &H42.
        bytHostData(1) = 64 + (intConnectionId - 10)
        bytHostData(2) = &H44
        bytHostData(3) = &H49
        bytHostData(4) = &H17

        ' The frame is queued rather than written, so it leaves after data already queued for the
        ' call. Without the call present, nothing is sent.
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                CType(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall).OutboundQueue.Enqueue((bytHostData))
            Else
                Logs.WriteException("[ServerTimewave.NormalDisconnect] Packet link lost.", False)
            End If



        End SyncLock


    End Sub

    Public Function FirstIndexOfETB(ByVal Array() As Byte, Optional ByVal Offset As Integer = 0) As Integer


        '
        ' Returns the first Index of an ETB
        ' character not preceded by DLE in a
        ' specified array at a given offset.
        '

        If Offset >= Array.Length Then Return -1
        For intIndex As Integer = Offset To Array.Length - 1
            If Array(intIndex) = &H17 Then
                ' An ETB at index 0 counts only when the search starts at 0. Otherwise the byte
                ' before the match decides whether it is escaped.
                If intIndex = 0 And Offset = 0 Then Return intIndex
                If Array(intIndex - 1) <> &H10 Then Return intIndex
            End If
        Next
        Return -1
    End Function

    Public Function FirstIndexOfSOH(ByVal Array() As Byte, Optional ByVal Offset As Integer = 0) As Integer


        '
        ' Returns the first Index of an SOH
        ' character not preceded by DLE in a
        ' specified array at a given offset.
        '

        If Offset >= Array.Length Then Return -1
        For intIndex As Integer = Offset To Array.Length - 1
            If Array(intIndex) = &H1 Then
                If intIndex = 0 And Offset = 0 Then Return intIndex
                If Array(intIndex - 1) <> &H10 Then Return intIndex
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Only the letters A to J map to a stream. Anything else gives -1.
    ''' </summary>
    Private Function GetConnectionId(ByVal intPort As Integer, ByVal strStream As String) As Integer

        Dim intX As Integer

        intX = "ABCDEFGHIJ".IndexOf(strStream)
        If intX = -1 Then
            Return -1
        Else
            Return 10 * intPort + intX
        End If

    End Function

    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize

        Try

            ' Open the serial port to the TNC:

            If Not OpenTheSerialPort() Then
                Logs.WriteException("[ServerTimewave.Initialize] Failed to initialize and open serial port on " & stcTNCProperties.SerialPort & " Port may be in use.", False)
                Logs.WriteTNCEvents("/// Serial port failed to open")
                tmrPoll.Enabled = False
                Return False
            End If


            queTNCEvents.Enqueue("G*** Initializing " & stcTNCProperties.TNCType & " - Please standby...")

            Logs.WriteTNCEvents("/// Recovering TNC")

            If Not RecoverTNC() Then
                ' We cannot go any further...
                Logs.WriteException("[ServerTimewave.Initialize]: Failed to set TNC to Terminal mode.", False)
                queTNCEvents.Enqueue("R*** Failed to set TNC to terminal mode.")
                Logs.WriteTNCEvents("/// TNC recovery failed")
                tmrPoll.Enabled = False
                Return False
            Else
                Logs.WriteTNCEvents("/// TNC recovery successful")
            End If

            ' Check that we can read the .aps file:

            If Not IO.File.Exists(stcTNCProperties.TNCConfigFile) Then
                Logs.WriteException("[ServerTimewave.Initialize] No TNC .aps file found", False)
                queTNCEvents.Enqueue("R*** No TNC .aps file found")
                Logs.WriteTNCEvents("/// No TNC .aps file found")
                tmrPoll.Enabled = False
                Return False
            End If

            Dim strFile() As String
            Dim intV As Integer

            Try
                strFile = IO.File.ReadAllLines(stcTNCProperties.TNCConfigFile)
            Catch ex As Exception
                Logs.WriteException("[ServerTimewave.Initialize] Cannot open TNC .aps file.", False)
                queTNCEvents.Enqueue("R*** Cannot open TNC .aps file.")
                Logs.WriteTNCEvents("/// Cannot open TNC .aps file")
                tmrPoll.Enabled = False
                Return False
            End Try

            ' Calls from an earlier initialisation are discarded, not disconnected.
            cllConnectedCalls = Nothing
            cllConnectedCalls = New Collection

            ' Start off with a restart:

            SendCommandTerminal("RESTART")

            ' Setup the TNC config:

            SendCommandTerminal("EXPERT ON")
            ' Connects and transmission stay off while the configuration file is applied. They are
            ' only switched on after MYCALL has been set successfully.
            SendCommandTerminal("CONOK OFF")
            SendCommandTerminal("XMITOK OFF")

            For Each strCommand In strFile

                strCommand = strCommand.Trim

                ' Skip comments and blank lines:

                If Not strCommand.StartsWith(";") Then

                    ' Right trim any comment inside the string:

                    If strCommand.IndexOf(";") <> -1 Then strCommand = strCommand.Substring(0, strCommand.IndexOf(";")).Trim

                    ' Configure the TNC:

                    If strCommand.Length > 0 Then
                        ' Lines starting with CONOK or XMITOK are skipped, so the file cannot turn
                        ' these on before MYCALL is set.
                        If Not strCommand.StartsWith("CONOK") And Not strCommand.StartsWith("XMITOK") Then
                            intV = SendCommandTerminal(strCommand)
                            If intV = 0 Then
                                ' Unrecognized command...
                                Logs.WriteException("[ServerTimewave.Initialize] Unrecognized TNC command: " & strCommand, False)
                            End If
                        End If
                    End If

                End If
            Next


            ' Now detect the paclen. Timewave always returns PACLEN in the command list
            ' so we can parse this to find the paclen. This sidesteps bugs in HPUP and AWLEN commands.

            intV = SendCommandTerminal("PACLEN")
            If intV <> 1 Then
                ' Cannot set packet length so we will stop...
                tmrPoll.Enabled = False
                Return False

            Else
                Dim intIndex As Integer
                intIndex = strTerminalCmdReply.ToUpper.IndexOf("PACLEN ")


                If intIndex <> -1 Then

                    ' Offset 6 keeps the space that follows "PACLEN", and Trim removes it. For
                    ' example, "PACLEN 128/128/128" splits into three parts, and the first gives
                    ' 128.
                    Dim strPaclen() As String = strTerminalCmdReply.Substring(intIndex + 6).Replace(vbCr, "").Trim.Split("/"c)
                    ' Only these model names set intPaclen. For any other TNCType it keeps its
                    ' previous value, which is 0 on a new instance.
                    Select Case stcTNCProperties.TNCType
                        Case "PK-88", "PK-96", "PK-232", "PK-900"
                            ' Valid entries are xx/yy/zz where xx is for 300 bps, yy is for 1200 bps, & zz is for 2400 bps, but assume that we always
                            ' use the first one.

                            Try
                                intPaclen = CInt(strPaclen(0))
                                ' A reported paclen of 0 is taken as 256 bytes per frame.
                                If intPaclen = 0 Then intPaclen = 256
                            Catch ex As Exception
                                Logs.WriteException("[ServerTimewave.Initialize] Paclen error - command reply: " & strTerminalCmdReply, False)
                                tmrPoll.Enabled = False
                                Return False
                            End Try

                    End Select

                End If

            End If

            ' Set our callsign:

            intV = SendCommandTerminal("MYCALL " & stcPortProperties(0).Callsign)
            If intV <> 1 Then
                Logs.WriteTNCEvents("/// Failure to set callsign")
                tmrPoll.Enabled = False
                Return False
            End If
            SendCommandTerminal("HB " & stcPortProperties(0).OnAirBaud)

            SendCommandTerminal("XMITOK ON")
            SendCommandTerminal("CONOK ON")

            ' Finally set the host mode:

            If SetHostMode() Then
                tmrPoll.Enabled = True
                Return True
            Else
                tmrPoll.Enabled = False
                Logs.WriteTNCEvents("/// Unable to set host mode")
                Return False
            End If

        Catch ex As Exception
            Logs.WriteTNCEvents("/// " & Err.Description)
            ' Errors whose text contains "abort" go only to the TNC event log.
            If Err.Description.IndexOf("abort") = -1 Then Logs.WriteException("[Initialize] " & Err.Description, False)
            Return False
        End Try

    End Function

    Private Function IsDisconnectFrame(Frame() As Byte) As Boolean


        ' Returns true if this is the frame that disconnects us from the TNC.

        ' <SOH> x DI <ETB> - x is the link byte.

        Try

            ' And evaluates every operand, so a frame shorter than four bytes throws, and the
            ' empty Catch returns False.
            If Frame.Length = 5 And Frame(2) = &H44 And Frame(3) = &H49 Then

                Return True
            End If

        Catch
        End Try

        Return False


    End Function

    Private Sub MakeHostPacket(ByRef bytPacket() As Byte, ByRef objConnectedCall As Globals.ConnectedCall, intConnectionId As Integer)

        ' Adds the command prefix.


        Try

            ' Add the basic command prefix:

            bytPacket = AddEscapesBin(bytPacket)

            ' The frame is the escaped payload plus SOH, link byte and ETB. For example, 3 payload
            ' bytes containing one DLE give 7 bytes.
            Dim bytHostData(bytPacket.Length + 2) As Byte

            Array.Copy(bytPacket, 0, bytHostData, 2, bytPacket.Length)
            bytHostData(0) = &H1
            ' Data frames use link byte &H20 plus the stream index. For example, id 12 gives &H22.
            bytHostData(1) = &H20 + (intConnectionId - 10)
            bytHostData(bytHostData.Length - 1) = &H17
            objConnectedCall.OutboundQueue.Enqueue((bytHostData))

        Catch
            Logs.WriteException("[ServerTimewave.MakeHostPacket]  " & Err.ToString, True)
        End Try

    End Sub

    Private Sub objSerial_DataReceived() Handles objSerial.DataReceived

        Dim intSOPIndex As Integer
        Dim intEOPIndex As Integer
        Dim intConnectionId As Integer

        ' The TNC does not return data ASAP so we must continually check its serial port for
        ' incoming data.

        ' Dumps whatever is in the serial port buffer into a byte buffer...

        Dim bytBuffer() As Byte

        ' Get the bytes that have arrived from the TNC:

        bytBuffer = objSerial.queReceivedData.Dequeue
        AppendBuffer(bytSerialInData, bytBuffer)

        ' Look for and process host readable frames first:

        If blnHostMode Then

            ' Find a frame in the incoming array, if any:

            AppendBuffer(bytPartialFrame, bytSerialInData)
            bytSerialInData = {}

            Try

                ' When no SOH is present, bytPartialFrame is kept whole for the next event.
                intSOPIndex = FirstIndexOfSOH(bytPartialFrame, 0)
                If intSOPIndex = -1 Then Exit Sub
                intEOPIndex = FirstIndexOfETB(bytPartialFrame, intSOPIndex)

                Do Until intSOPIndex = -1 Or intEOPIndex = -1

                    ' The flags are cleared per frame, so they describe only the most recent
                    ' complete frame.
                    blnDataReply = False
                    blnCommandReply = False
                    blnStatusReply = False

                    Dim bytData() As Byte
                    ' The frame is copied from SOH through ETB inclusive. For example, SOH at 3
                    ' and ETB at 9 give a 7-byte frame, in which bytData(1) is the link byte.
                    ReDim bytData(intEOPIndex - intSOPIndex)
                    Array.Copy(bytPartialFrame, intSOPIndex, bytData, 0, bytData.Length)
                    ' The remainder keeps only the bytes after the ETB. Bytes in front of the SOH
                    ' are dropped, and an unfinished frame stays in bytPartialFrame until later
                    ' data completes it.
                    Dim bytTemp(UBound(bytPartialFrame) - intEOPIndex - 1) As Byte
                    If bytTemp.Length > 0 Then Array.Copy(bytPartialFrame, intEOPIndex + 1, bytTemp, 0, bytTemp.Length)
                    bytPartialFrame = bytTemp

                    ' Process the contents of the host readable frame and strip out its content:

                    Select Case bytData(1)
                        Case &H2F
                            ' "/" status response
                        Case &H30 To &H39
                            ' Digits
                            ProcessDataFrame(bytData)
                            blnDataReply = True
                        Case &H3F
                            ' ? Connection failure - "Connection Attemp Failed"
                        Case &H40 To &H49
                            ' The connection id is 10 × port + stream index. The port is always 1
                            ' here, so link bytes &H40 to &H49 map to ids 10 to 19.
                            Globals.dttTNCTimestamp = Now    ' @-I link status response - 10 byte response field 
                            blnStatusReply = True

                            Dim prt As Integer = 1
                            Dim sty As String = "ABCDEFGHIJ".Substring(bytData(1) - &H40, 1)

                            ' Return the connection ID from this:
                            intConnectionId = GetConnectionId(prt, sty)

                        Case &H4F
                            ' O - command response O
                            strHostCmdReply = Globals.GetString(bytData, 0, -1).Substring(2, bytData.Length - 3)
                            ' SendCommandHost polls this flag for up to one second. The reply text
                            ' is the frame minus SOH, link byte and ETB.
                            blnCommandReply = True
                        Case &H50 To &H59
                            Dim objConnectedCall As Globals.ConnectedCall
                            Dim intCallPort As Integer = 1
                            Dim strCallStream As String = "ABCDEFGHIJ".Substring(bytData(1) - &H50, 1)
                            ' Return the connection ID from this:
                            intConnectionId = GetConnectionId(intCallPort, strCallStream)
                            Dim strMsg As String = Globals.GetString(bytData, 0, -1).Substring(2, bytData.Length - 3).ToUpper.Replace(vbCrLf, "")

                            Dim findData As WinlinkInterop.Enumerations.CMSInfo
                            findData = objWL2KInterop.CMSAvailable(True, ReportingLinkType.ax25, "")

                            ' strMsg was uppercased with CRLF removed, so these marker tests match
                            ' however the TNC capitalises its messages.
                            If strMsg.IndexOf("CONNECTED TO ") <> -1 Then
                                blnOKtoSend = True
                                If Main.grdConnections.Rows.Count = 0 Then queTNCEvents.Enqueue("CLEAR")
                                queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strMsg.Replace(vbCr, "") & " " & TimestampEx())

                                ' Send the sign-on string if defined.

                                ' Contains "CONNECTED TO"

                                SendImmediateMessage(intConnectionId, stcPortProperties(intCallPort - 1).SignOn)

                                ' Server-side BBS:

                                If stcPortProperties(intCallPort - 1).PortEnabled Then
                                    ' Are we sure this site is there?
                                    If stcSiteProperties.UseSOLRITRARelay = False Then
                                        If findData Is Nothing Then
                                            SendImmediateMessage(intConnectionId, "No CMS connection available - disconnecting.")
                                            queTCPEvents.Enqueue("CLEAR")
                                            queTCPEvents.Enqueue("R*** No CMS site found")
                                            queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                                            Thread.Sleep(3000)
                                        End If
                                    End If

                                    objConnectedCall = New Globals.ConnectedCall
                                    ' The count is incremented before the CMS check, so links that
                                    ' are then dropped for lack of a CMS still count.
                                    stcPortProperties(intCallPort - 1).ConnectsDay += 1
                                    SyncLock objConnectedCallsLock

                                        objConnectedCall.ConnectionId = intConnectionId
                                        objConnectedCall.Port = intCallPort
                                        objConnectedCall.Stream = strCallStream

                                        ' "CONNECTED TO " is 13 characters, so +12 keeps a leading
                                        ' space that Trim removes. Only the first word after the
                                        ' marker becomes the callsign.
                                        Dim strCallsign = strMsg.Substring(strMsg.IndexOf("CONNECTED TO ") + 12).Trim
                                        strCallsign.Replace(vbCr, "")
                                        If strCallsign.IndexOf(" ") <> -1 Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf(" ")).Trim
                                        objConnectedCall.Callsign = strCallsign

                                        Logs.IoTrace("", "New Timewave connection From " & objConnectedCall.Callsign)
                                        objConnectedCall.TelnetConnection = New TelnetConnection(objConnectedCall.Callsign, objConnectedCall.ConnectionId, False)

                                        objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)

                                        cllConnectedCalls.Add(objConnectedCall, intConnectionId.ToString)
                                    End SyncLock

                                    ' The call was added to cllConnectedCalls first because
                                    ' DisconnectPacketLink only queues the disconnect frame for a
                                    ' call it can find there.
                                    If findData Is Nothing Then
                                        If stcSiteProperties.UseSOLRITRARelay = False Then
                                            DisconnectPacketLink(intConnectionId)
                                            Exit Sub
                                        End If
                                    End If

                                    Dim rowItem As Globals.DisplayData

                                    rowItem.ConnectionID = objConnectedCall.ConnectionId
                                    rowItem.Callsign = objConnectedCall.Callsign
                                    rowItem.TelnetServer = "connecting..."
                                    rowItem.StartTime = DateTime.UtcNow

                                    queMainDisplay.Enqueue(rowItem)

                                    objConnectedCall.TelnetConnection.Logon("Packet:TelnetLogon")
                                Else
                                    Dim strReply As String = stcPortProperties(intCallPort - 1).Callsign & " cannot accept connections at this time"
                                    SendImmediateMessage(intConnectionId, strReply)
                                    Thread.Sleep(1000)
                                    DisconnectPacketLink(intConnectionId)
                                End If

                            ElseIf strMsg.IndexOf("CONNECT REQUEST:") = -1 Then

                                ' To distinguish "CONNECT REQUEST:" from "DISCONNECTED:"

                                If strMsg.IndexOf("DISCONNECTED:") <> -1 Then  ' Forces only messages with "DISCONNECTED:" to come through.

                                    queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strMsg.Replace(vbCr, "") & " " & TimestampEx())

                                    RemoveConnectedCall(intConnectionId)

                                    Dim DNothing As New Globals.DisplayData
                                    DNothing.ConnectionID = -intConnectionId
                                    queMainDisplay.Enqueue(DNothing)

                                End If
                            End If

                        ' A status reply of "XX" is the only place besides a new connection where
                        ' blnOKtoSend is set again. ProcessOutboundQueue clears it after each
                        ' frame it writes.
                        Case &H5F
                            ' _ - command response _
                            blnStatusReply = True

                            ' Trim off the first two and hope that nothing else gets zapped in the process...
                            Dim bytStatus(bytData.Length - 4) As Byte
                            Array.Copy(bytData, 2, bytStatus, 0, bytStatus.Length)
                            ' bytStatus is the frame minus SOH, link byte and ETB. A 6-byte frame
                            ' gives 3 bytes.
                            strHostStatusReply = Globals.GetString(bytStatus, 0, -1).Replace(vbCrLf, "")

                            If strHostStatusReply = "XX" Then
                                ' Allow data output again:
                                blnOKtoSend = True
                            End If
                    End Select

                    intSOPIndex = FirstIndexOfSOH(bytPartialFrame)
                    If intSOPIndex = -1 Then Exit Sub
                    intEOPIndex = FirstIndexOfETB(bytPartialFrame, intSOPIndex)

                Loop

            Catch
                Logs.WriteException("[ServerTimewave.objSerial_DataReceived] " & Err.Description, True)
            End Try

        End If

    End Sub

    Private Sub OnTmrPoll(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Handle data IO with the TNC.
        ' Send only one frame per key-up per ACK.

        tmrPoll.Enabled = False
        ' With AutoReset off, ticks never overlap. The timer is re-enabled only at the end, so
        ' once blnStopPolling is set, polling stays stopped.
        If Not blnStopPolling Then

            intTicks += 1

            ' Send connected data back to the end user:

            Dim tcData As Globals.DisplayData
            Dim colData As Globals.TelnetData
            Dim objConnectedCall As Globals.ConnectedCall

            SyncLock objConnectedCallsLock
                For Each objConnectedCall In cllConnectedCalls

                    While objConnectedCall.TelnetConnection.queServer.Count > 0

                        colData = objConnectedCall.TelnetConnection.queServer.Dequeue

                        If colData.Data.Length > 0 Then
                            ' PacketDataToSend looks up and enqueues into the call under the same lock
                            ' as RemoveConnectedCall, so a call cannot be removed halfway through.
                            SyncLock objConnectedCallsLock
                                PacketDataToSend(colData.Data, colData.ConnectionID)
                            End SyncLock
                            ' The disconnect frame goes on the same OutboundQueue after the data
                            ' frames, so the data is sent first.
                            If colData.State = Globals.ELinkStates.Disconnect Then
                                DisconnectPacketLink(colData.ConnectionID)
                            End If
                        Else
                            With tcData
                                .ConnectionID = colData.ConnectionID

                                Select Case colData.State
                                    Case Globals.ELinkStates.Connected
                                        Try

                                            Dim objT As Globals.ConnectedCall = CType(cllConnectedCalls.Item(colData.ConnectionID.ToString), Globals.ConnectedCall)
                                            .Callsign = objT.Callsign
                                            .TelnetServer = colData.TelnetServer
                                            .StartTime = DateTime.UtcNow
                                            queMainDisplay.Enqueue(tcData)

                                        Catch

                                        End Try
                                    Case Globals.ELinkStates.Disconnect
                                        DisconnectPacketLink(colData.ConnectionID)
                                End Select
                            End With
                        End If
                    End While
                Next objConnectedCall
            End SyncLock

            ' Process each connected link's outbound data:

            ProcessOutboundQueue()

            ' This requests that the TNC return channel status. We just ignore the replies:

            Try
                ' With a 100 ms interval, this asks for channel status about every 5 seconds (50
                ' ticks plus handler time). It is skipped while a write is still draining.
                If intTicks Mod 50 = 0 AndAlso objSerial.BytesToWrite = 0 Then objSerial.Write(bytPacketStatusRequest)
            Catch

            End Try

            ' All of these timeout within 5 minutes.

            Try
                For Each objConnectedCall In cllConnectedCalls
                    With objConnectedCall
                        ' The keep-alive is sent only when frames are still waiting for this call.
                        If .TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now Then
                            ' These time out after 5 minutes. at 3 minutes give them a keep alive if there's anything in the buff

                            If .OutboundQueue.Count > 0 Then .TelnetConnection.KeepAlive()

                        End If
                    End With
                Next objConnectedCall
            Catch

            End Try

            tmrPoll.Enabled = True
        End If

    End Sub

    Private Function OpenTheSerialPort() As Boolean


        ' Opens the serial port used to talk with the TNC.

        If Main.grdConnections.Rows.Count = 0 Then queTNCEvents.Enqueue("CLEAR")

        Try

            ' Close an already opened port. Although this appears to be a bad thing, it isn't.

            If objSerial.IsOpen Then
                ' After closing, the port waits intComCloseTime before it is reopened.
                objSerial.Close()
                System.Threading.Thread.Sleep(intComCloseTime)
            End If

        Catch

        End Try

        ' First check that the configured serial port is valid:

        If Not IsValidPortName(stcTNCProperties.SerialPort) Then
            queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " is not a valid port name.")
            Logs.WriteException("ServerTimewave.OpenTheSerialPort: Serial port failed IsValidPortName check...port may have been removed.", False)
            Return False
        End If

        Try

            objSerial.BaudRate = CInt(stcTNCProperties.SerialBaudRate)
            objSerial.PortName = stcTNCProperties.SerialPort


            ' This retries up to 5 times, 90 ms apart, only when Open returns without the port
            ' open. An exception from Open goes straight to the Catch.
            For I As Integer = 1 To 5
                objSerial.Open()
                If objSerial.IsOpen Then Exit For
                Thread.Sleep(90)
            Next

            If objSerial.IsOpen Then
                queTNCEvents.Enqueue("G*** Serial port " & stcTNCProperties.SerialPort & " opened")
                Return True
            Else
                queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
                Logs.WriteException("ServerTimewave.InitSerialPort: Failure to Initialize serial port...port may be in use by another application.", False)
                Return False
            End If

        Catch
            queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
            Logs.WriteException("ServerTimewave.InitSerialPort: " & Err.Description, False)
            Return False
        End Try

    End Function

    Private Sub PacketDataToSend(bytData() As Byte, ByVal intConnectionId As Integer)

        ' An empty array is logged and nothing is queued.
        If bytData.Length = 0 Then
            Logs.WriteException("[ServerTimewave PacketDataToSend] Data is empty array", True)
            Exit Sub
        End If


        ' Break the data into smaller frames that the TNC can handle:

        Dim intX As Integer
        Dim intInternalIndex As Integer
        ' This local shadows the field of the same name. The receive reassembly buffer is not
        ' touched here.
        Dim bytPartialFrame() As Byte
        Dim objConnectedCall As Globals.ConnectedCall


        Try

            ' First make sure that we are still connected. If not then just eat the data.

            If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Logs.WriteException("[ServerTimewave.PacketDataToSend] Packet link lost.", False)
                Exit Sub
            End If


            objConnectedCall = CType(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)

            ' We have enough memory and time to log entire lines here...


            If bytData(bytData.Length - 1) = 13 Then

                Dim strArray() As String = Globals.GetString(bytData, 0, -1).Split(vbCr)
                For Each strStr As String In strArray

                    If strStr <> "" And strStr.Length < 80 Then

                        Dim blnPrintable As Boolean = False

                        For Each c2 As Char In strStr
                            If (c2 > "~" Or c2 < " ") And c2 <> vbCr Then
                                blnPrintable = True
                                Exit For
                            End If
                        Next
                        If Not blnPrintable Then
                            queTNCEvents.Enqueue("B[" & intConnectionId.ToString & "] " & strStr)
                            Globals.ProcessLoginErrors(strStr, intConnectionId)
                        End If
                    End If
                Next
            End If

            ' Break the data up into frames and queue the frames to be sent to the TNC:

            ReDim bytPartialFrame(intPaclen - 1)

            ' The payload is split into intPaclen-byte frames before escaping. With intPaclen 128,
            ' 300 bytes become frames of 128, 128 and 44 bytes.
            For intX = 0 To bytData.GetUpperBound(0)

                ' Fill the frame with data:

                bytPartialFrame(intInternalIndex) = bytData(intX)
                intInternalIndex += 1

                ' If the fame is ready to send then queue it and reinitialize the internal index:

                If intInternalIndex >= intPaclen Then
                    MakeHostPacket(bytPartialFrame, objConnectedCall, intConnectionId)
                    intInternalIndex = 0
                    ' MakeHostPacket replaced bytPartialFrame with its escaped copy, which can be
                    ' longer than intPaclen, so a fresh intPaclen buffer is needed before filling
                    ' resumes at index 0.
                    ReDim bytPartialFrame(intPaclen - 1)
                End If

            Next

            ' There may be a partial frame left over so possibly encode and send this out:

            ReDim Preserve bytPartialFrame(intInternalIndex - 1)

            ' When the length is an exact multiple of intPaclen, intInternalIndex is 0 here. The
            ' ReDim then leaves an empty array, and a frame with only the link byte is still
            ' queued.
            MakeHostPacket(bytPartialFrame, objConnectedCall, intConnectionId)

        Catch
            Logs.WriteException("[ServerTimewave.PacketDataToSend]  " & Err.ToString, True)
        End Try

    End Sub

    Private Sub ProcessDataFrame(ByVal bytData() As Byte)

        ' Add data to existing connectedcall for inbound connections:

        Dim bytX(bytData.Length - 4) As Byte
        Dim intY As Integer
        Dim intZ As Integer


        Try

            ' Format of the data received from the TNC:
            ' <SOH>Lxxx ... ^<ETB>
            ' where:
            ' L is the link byte
            ' xxx is the data as per AX.25 2.2 spec
            ' ^ is DLE used to escape out SOH or ETB 
            ' <ETB> is the terminator of the message.

            ' Extract just the data:


            For intZ = 2 To bytData.Length - 2
                ' We could make this loop run faster by inlining the code here but that would take away from simplicty. The
                ' execution time for 128 bytes takes less than 5 ms on a Pentium III so don't bother with improving it...

                If bytData(intZ) = &H10 Then
                    ' A DLE is dropped and the next byte is taken literally. Advancing intZ skips
                    ' that byte on the next pass.
                    bytX(intY) = bytData(intZ + 1)
                    intZ = intZ + 1
                Else
                    bytX(intY) = bytData(intZ)
                End If
                intY = intY + 1

            Next

            ReDim Preserve bytX(intY - 1)


            ' Get the right connectedcall object. We write data to the object...


            Dim intConnectionId As Integer = &HA + (bytData(1) - &H30)
            Dim objConnectedCall As Globals.ConnectedCall

            Try
                objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                ' Log complete lines to the packet queue:

                If bytX(bytX.Length - 1) = 13 Then

                    Dim strArray() As String = Globals.GetString(bytX, 0, -1).Split(vbCr)
                    For Each strStr As String In strArray
                        If strStr <> "" And strStr.Length < 80 Then

                            Dim blnPrintable As Boolean = False

                            For Each c2 As Char In strStr
                                If (c2 > "~" Or c2 < " ") And c2 <> vbCr Then
                                    blnPrintable = True
                                    Exit For
                                End If
                            Next
                            If Not blnPrintable Then
                                queTNCEvents.Enqueue("X[" & intConnectionId.ToString & "] " & strStr)
                            End If
                        End If
                    Next
                End If

                objConnectedCall.TelnetConnection.SendData(bytX)

            Catch

                Logs.WriteException("[ServerTimewave.ProcessDataFrame1] " & Err.Description, True)

            End Try

        Catch
            Logs.WriteException("[ServerTimewave.ProcessDataFrame2] " & Err.Description, True)
        End Try

    End Sub


    Private Sub ProcessOutboundQueue()

        ' Sends one frame at a time - not nagle compliant.
        '
        ' Takes one frame from each connected link's outbound queue when the local
        ' queue is empty, then writes one frame to the TNC.


        ' Only send data if the protocol stack and other service can keep up:


        Static ad As Queue = Queue.Synchronized(New Queue)


        Try

            ' No new frame is started while the previous write is still draining.
            If objSerial.BytesToWrite > 0 Then Exit Sub

        Catch
            ' Don't do anything.

        End Try


        If cllConnectedCalls.Count = 0 Then Exit Sub

        If Not blnOKtoSend Then
            ' TNC says to never mind...
            Exit Sub

        End If

        ' The staging queue is refilled only when empty, taking at most one frame from each call
        ' in turn, and exactly one frame is written per tick. No single link can fill the channel.
        If ad.Count = 0 Then
            Dim TNCData As New Globals.DisplayData
            Dim objConnectedCall As Globals.ConnectedCall
            ' Empty deck. Check for new data to send:
            For Each objConnectedCall In cllConnectedCalls
                ' Remove data from the client's queue (if any) and play it
                With objConnectedCall
                    If .OutboundQueue.Count > 0 Then
                        ' Data is in the queue. Send it.

                        Dim bytOutbound As Byte() = CType(.OutboundQueue.Dequeue, Byte())

                        ' bytOutbound has the data to send.
                        .TelnetConnection.SendData(Nothing)
                        ad.Enqueue(bytOutbound)

                        ' A negative ConnectionID tells the main display to remove that
                        ' connection's row.
                        If IsDisconnectFrame(bytOutbound) Then
                            ' Nullify the corresponding row in the main window
                            TNCData.ConnectionID = -objConnectedCall.ConnectionId
                            queMainDisplay.Enqueue(TNCData)
                        End If
                    End If
                End With
            Next objConnectedCall
        End If

        If ad.Count = 0 Then Exit Sub

        ' New data available. Send it:

        Dim bytData As Byte() = CType(ad.Dequeue, Byte())

        ' blnOKtoSend is cleared even if Write throws, so nothing more goes out until a status
        ' "XX" or a new connection sets it again.
        Try
            objSerial.Write(bytData)
        Catch

        End Try

        ' Again don't let KISS read the data until the next keyup occurs:

        blnOKtoSend = False

    End Sub

    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage

    End Sub


    Private Function RecoverTNC() As Boolean

        ' Combines all of the recovery procedures in one place:

        blnHostMode = False

        ' blnHostMode was cleared above because SendCommandTerminal refuses to run while it is
        ' True.
        If Not objSerial.IsOpen Then Return False

        ' Try to recover the old way first:

        bytSerialInData = {}

        Try
            objSerial.Write("*")
        Catch
        End Try
        Thread.Sleep(200)
        Try
            objSerial.Write(vbCr)
        Catch
        End Try
        Thread.Sleep(200)

        ' Any reply, including "not recognized" (0), counts as the TNC being alive in terminal
        ' mode. The later checks require 1.
        If SendCommandTerminal("MYCALL") <> -1 Then Return True

        ' Send the exit host command then terminal commands below...

        Dim dttStartTime As DateTime
        Dim bytCommand() As Byte

        ' Take a chance that we are in host mode already. Send the host mode exit frame,
        ' then a command we know is present. If the TNC does not respond correctly, then
        ' again we know we have issues.

        dttStartTime = Now
        ' These are the same bytes as bytExitHost.
        bytCommand = {&H1, &H4F, &H48, &H4F, &H4E, &H17}

        Try
            objSerial.Write(bytCommand)
        Catch
        End Try

        Do Until Now.Subtract(dttStartTime).TotalMilliseconds >= 2000
            Thread.Sleep(100)
        Loop

        ' The steps go from least to most intrusive: plain prompt, host-mode exit, KISS exit, then
        ' repeated autobaud tries.
        If SendCommandTerminal("MYCALL") = 1 Then Return True

        ' Exit Kiss mode:

        bytCommand = {&HC0, &HFF, &HC0}
        Try
            objSerial.Write(bytCommand)
        Catch
        End Try

        dttStartTime = Now
        Do Until Now.Subtract(dttStartTime).TotalMilliseconds >= 2000
            Thread.Sleep(100)
        Loop

        If SendCommandTerminal("MYCALL") = 1 Then Return True

        ' Oh well, keep trying for a few seconds here:
        queTNCEvents.Enqueue("G*** Checking " & stcTNCProperties.TNCType & " autobaud")
        For I As Integer = 1 To 8
            Try
                objSerial.Write("*")
            Catch
            End Try
            Thread.Sleep(200)
            Try
                objSerial.Write(vbCr)
            Catch
            End Try
            ' This last stage sets MYCALL to BaseCall. Initialize later overwrites it with the
            ' port callsign.
            If SendCommandTerminal("MYCALL " & stcSiteProperties.BaseCall) = 1 Then Return True
        Next I

        Return False
    End Function

    Public Sub Release() Implements ITNCDriver.Release

        ' Set first so that a tick already running does not re-enable the timer.
        blnStopPolling = True

        tmrPoll.Enabled = False  ' this will stop further outbound data calls

        ' turn everything off:

        If objSerial IsNot Nothing Then
            If objSerial.IsOpen Then

                Try

                    ' Manually tell the TNC to shutoff and offload Host mode:

                    objSerial.Write(bytExitHost)

                    ' No reply, but we need to wait here for a few seconds to make sure that the command is properly exectued:
                    Dim dttStartTime As Date = Now
                    Do Until Now.Subtract(dttStartTime).TotalMilliseconds >= 2000
                        Thread.Sleep(100)
                    Loop


                Catch
                    ' Don't really care. Should just exit...
                End Try



            End If

            ' Finally close the serial port:

            If objSerial.IsOpen Then
                objSerial.Close()
                Thread.Sleep(intComCloseTime)
            End If

            objSerial = Nothing

        End If

    End Sub

    Private Sub RemoveConnectedCall(ByVal intConnectionId As Integer)

        Dim objConnectedCall As Globals.ConnectedCall


        SyncLock objConnectedCallsLock

            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                objConnectedCall = CType(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)

                Try
                    ' Has disconnected, protocol state is now zero...
                    objConnectedCall.TelnetConnection.Close()
                Catch

                End Try

                Try
                    objConnectedCall.TelnetConnection = Nothing
                Catch

                End Try

                cllConnectedCalls.Remove(intConnectionId.ToString)
            End If

        End SyncLock

    End Sub

    Private Function RemoveEscapes(ByVal strData As String) As String

        ' Remove the KISS escape sequences:

        Dim strAns As String
        ' DB DC is replaced before DB DD. In the other order, DB DD DC would become DB DC and then
        ' wrongly C0.
        strAns = Replace(strData, Chr(&HDB) & Chr(&HDC), Chr(&HC0), 1, -1, CompareMethod.Text)
        strAns = Replace(strAns, Chr(&HDB) & Chr(&HDD), Chr(&HDB), 1, -1, CompareMethod.Text)
        Return strAns
    End Function

    Private Function SendCommandHost(ByVal strCommand As String) As Integer

        ' Returns the condition of the TNC:
        ' 1 if the command was executed properly
        ' -1 = TNC command timed out
        ' -2 = Host mode off


        ' Timewave and the KAM return <SOH>Ox reply<ETB> frames to the host, so we
        ' need to handle this differently than we do with the standard code.

        If Not blnHostMode Then Return -2     ' Fail if host mode is off.

        Dim dttStartTime As DateTime
        Dim bytData() As Byte

        blnCommandReply = False
        strHostCmdReply = ""

        ' Since command parms lengths can vary, we explicitly have to calculate the length of a command:

        bytData = Globals.GetBytes(strCommand)

        ' The command is wrapped as SOH, link byte, text, ETB without DLE escaping. "HO" gives 5
        ' bytes.
        Dim bytHostCommand(bytData.Length + 2) As Byte
        Array.Copy(bytData, 0, bytHostCommand, 2, bytData.Length)
        bytHostCommand(0) = &H1
        bytHostCommand(1) = &H4F
        bytHostCommand(bytHostCommand.Length - 1) = &H17

        Try
            objSerial.Write(bytHostCommand)
        Catch ex As Exception
        End Try

        dttStartTime = Now
        ' DoEvents lets the UI run while the receive handler sets blnCommandReply. A return of 1
        ' means only that a reply frame arrived.
        Do Until blnCommandReply Or Now.Subtract(dttStartTime).TotalMilliseconds >= 1000

            Application.DoEvents()
            Thread.Sleep(100)

        Loop

        ' Returns true if the command succeeded...
        If blnCommandReply Then Return 1

        ' Otherwise, it timed out...

        Return -1

    End Function

    Private Function SendCommandTerminal(ByVal strCommand As String) As Integer

        ' Returns the condition of the TNC:
        ' - 2 if host mode is off
        ' - -1 if the command times out
        ' + 1 if executed successfully (returns the result of the command in strTerminalCmdReply)
        ' - 0 if the command is not recognized


        Dim dttStartTime As DateTime
        Dim bytData() As Byte

        If blnHostMode Then Return -2

        ' Trim off <CR> if it exists:
        Call strCommand.Replace(vbCr, "")

        ' The buffer is cleared so the "cmd:" search sees only this command's output.
        bytSerialInData = {}
        bytData = Globals.GetBytes(strCommand & vbCr)

        Try
            objSerial.Write(bytData)

            ' Wait for port to clear

            Thread.Sleep(100)


            ' The wait continues until the port's output buffer has drained, before the reply
            ' timing starts.
            Do Until objSerial.BytesToWrite <= 0
                Thread.Sleep(100)
            Loop
        Catch
        End Try

        ' Arguments are removed inside DelayForReply, so "HOST ON" waits like "HOST". The timeout
        ' wait below adds up to 2 more seconds.
        DelayForReply(strCommand)

        ' Wait for a while for the TNC to respond.

        dttStartTime = Now
        ' strTerminalCmdReply never holds "cmd:" when this method returns, so this test cannot end
        ' the wait on an earlier command's reply. Each pass decodes everything in bytSerialInData
        ' received since the buffer was cleared above.
        Do Until strTerminalCmdReply.IndexOf("cmd:") <> -1 Or Now.Subtract(dttStartTime).TotalMilliseconds >= 2000
            Thread.Sleep(50)
            strTerminalCmdReply = Encoding.ASCII.GetString(bytSerialInData)
        Loop

        ' Returns true if the command succeeded...

        If strTerminalCmdReply.IndexOf("cmd:") <> -1 Then

            ' strReply now contains the sequence <message> cmd: 

            Dim intC As Integer = strTerminalCmdReply.IndexOf("cmd:")

            ' If "cmd:" sits at position 0 or 1, there is no reply text before the prompt, and the
            ' result is 0. Otherwise the text is cut one character before the prompt, which drops
            ' the separator ahead of it.
            If intC > 1 Then

                ' Trim the cmd: out...:

                strTerminalCmdReply = strTerminalCmdReply.Substring(0, intC - 1)

                ' If the command is unknown then it returns "?" and we need to know this:

                If strTerminalCmdReply.IndexOf("?") <> -1 Then
                    ' Command not recognized.
                    Logs.WriteTNCEvents("/// " & strCommand & " not recognized")
                    Return 0
                Else
                    ' Command OK
                    Return 1
                End If

            Else

                ' cmd with no verbose output...


                strTerminalCmdReply = ""

                Logs.WriteTNCEvents("/// " & strCommand & " not recognized")

                Return 0
            End If

        End If

        ' Otherwise, it timed out...
        Logs.WriteTNCEvents("/// " & strCommand & " timeout")

        Return -1

    End Function

    Private Sub SendImmediateMessage(ByVal intConnectionId As Integer, ByVal strMessage As String)
        ' Sends a welcome message to the connected link...

        If strMessage <> "" Then


            Try

                Dim bytHostData() As Byte

                ' The message is written straight to the port. It does not go through
                ' OutboundQueue and does not wait for blnOKtoSend. An empty message sends nothing.
                bytHostData = Globals.GetBytes(strMessage & vbCr)

                bytHostData = AddEscapesBin(bytHostData)

                Dim bytHostMessage(bytHostData.Length + 2) As Byte
                Array.Copy(bytHostData, 0, bytHostMessage, 2, bytHostData.Length)
                bytHostMessage(0) = &H1
                bytHostMessage(1) = &H20 + (intConnectionId - 10)              ' Need to have the right command here...
                bytHostMessage(bytHostMessage.Length - 1) = &H17
                objSerial.Write(bytHostMessage)

            Catch
                Logs.WriteException("ServerTimewave.SendSIgnOnMessage: " & Err.Description, True)
            End Try

        End If
    End Sub

    Private Function SetHostMode() As Boolean

        ' Initialize the TNC to communicate in host mode. It's assumed that we are already
        ' in terminal mode.

        blnHostMode = False

        ' Any of these four failing (0 or -1) aborts before HOST ON, so the TNC stays in terminal
        ' mode.
        If SendCommandTerminal("AWLEN 8") < 1 Then Return False
        If SendCommandTerminal("PARITY 0") < 1 Then Return False
        If SendCommandTerminal("8BITCONV ON") < 1 Then Return False
        If SendCommandTerminal("HPOLL OFF") < 1 Then Return False

        SendCommandTerminal("RESTART")


        ' Place TNC into host mode:

        SendCommandTerminal("HOST ON")

        ' Terminal-mode output still sitting in the buffers must not be parsed as host frames once
        ' blnHostMode turns on.
        bytPartialFrame = {}
        bytSerialInData = {}

        ' From this point on, the TNC interacts differently using different codes so that
        ' host side "cmd:" responses can be distinguished from connected socket data.

        blnHostMode = True

        ' blnHostMode must already be True: SendCommandHost returns -2 otherwise, and the receive
        ' handler only parses frames in host mode. Success needs both a reply frame and the text
        ' "HO" inside it.
        If SendCommandHost("HO") = 1 AndAlso strHostCmdReply.IndexOf("HO") <> -1 Then
            Return True
        Else
            blnHostMode = False
            Return False
        End If

    End Function

    ''' <summary>
    ''' Attempts to disconnect a connected call that matches the given port/stream.
    ''' </summary>

    Public Sub SysopDisconnect(intPort As Integer, strStream As String) Implements ITNCDriver.SysopDisconnect
        Dim intConnectionId = GetConnectionId(intPort, strStream)

        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                With CType(cllConnectedCalls.Item(intConnectionId.ToString), Globals.ConnectedCall)
                    .TelnetConnection.SysopDisconnect()
                End With

            End If

        End SyncLock

    End Sub


End Class
