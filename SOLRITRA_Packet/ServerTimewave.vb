Option Compare Text
Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports WinlinkInterop.Enumerations

''' <summary>
''' Implements ITNCDriver for this controller. In terminal mode, setup commands are answered by
''' polling bytSerialInData for a cmd: prompt. In host mode, objSerial_DataReceived parses SOH...ETB
''' frames, and OnTmrPoll moves telnet replies into per-call outbound queues and writes one framed
''' packet at a time. Initialize must run before anything else, and Release stops the timer before
''' leaving host mode.
''' </summary>
Public Class ServerTimewave
    Implements ITNCDriver

    ''' <summary>
    ''' Cap of 1 MiB on each receive buffer; TryAppendTNCInput refuses any input that would push a
    ''' buffer past it.
    ''' </summary>
    Private Const intMaxTNCInputBufferLength As Integer = 1024 * 1024
    ''' <summary>
    ''' Host-mode bytes not yet consumed as a complete SOH...ETB frame; the tail after the last ETB
    ''' waits here for the next DataReceived.
    ''' </summary>
    Dim bytPartialFrame() As Byte = {}

    ''' <summary>
    ''' Raw receive buffer. In terminal mode it accumulates until SendCommandTerminal decodes it
    ''' while looking for the cmd: prompt; in host mode each receive moves its contents into
    ''' bytPartialFrame and empties it.
    ''' </summary>
    Dim bytSerialInData() As Byte = {}
    Dim bytExitKiss() As Byte = {&HC0, &HFF, &HC0}
    ''' <summary>
    ''' Written by Release during shutdown.
    ''' </summary>
    Dim bytExitHost() As Byte = {&H1, 79, 72, 79, 78, &H17}  'SOH, O, H, O, N, ETB (exit host)
    ''' <summary>
    ''' Written by OnTmrPoll every 50 ticks, only when the port has nothing left to write.
    ''' </summary>
    Dim bytPacketStatusRequest() As Byte = {&H1, 79, 67, 79, &H17} 'SOH, O, C, O, ETB
    ''' <summary>
    ''' Last terminal reply text, cut to the part before the prompt; Initialize parses PACLEN from
    ''' it after a reply of 1.
    ''' </summary>
    Dim strTerminalCmdReply As String = ""
    Dim strHostStatusReply As String
    Dim strCommandReply As String
    Dim strStatusReply As String
    ''' <summary>
    ''' Text of the last host command reply, filled by the frame parser for header 79 and checked by
    ''' SetHostMode.
    ''' </summary>
    Dim strHostCmdReply As String
    ''' <summary>
    ''' Set just before the host handshake and cleared if it fails or RecoverTNC runs. It gates
    ''' frame parsing in DataReceived and decides which command sender works, since each returns -2
    ''' in the wrong mode.
    ''' </summary>
    Dim blnHostMode As Boolean
    Dim blnTNCAlive As Boolean
    ''' <summary>
    ''' Set by the receive thread when a frame of that kind arrives, and reset at the start of each
    ''' frame; SendCommandHost spins on blnCommandReply.
    ''' </summary>
    Dim blnCommandReply As Boolean
    Dim blnDataReply As Boolean
    Dim blnStatusReply As Boolean
    Dim blnStopPolling As Boolean = False
    ''' <summary>
    ''' Send permit. It is cleared after each packet ProcessOutboundQueue writes and set again by a
    ''' general status reply of XX or a new CONNECTED frame, so at most one queued packet goes out
    ''' per acknowledgement.
    ''' </summary>
    Dim blnOKtoSend As Boolean
    ''' <summary>
    ''' Maximum payload bytes per host data frame, read from the PACLEN reply in Initialize.
    ''' </summary>
    Dim intPaclen As Integer
    ''' <summary>
    ''' Poll pass counter, one per roughly 100 ms pass, used to space status requests.
    ''' </summary>
    Dim intTicks As Integer

    Dim WithEvents objSerial As New Port
    ''' <summary>
    ''' Active calls keyed by the connection id as a string. Initialize replaces it, and most reads
    ''' and changes from the receive and timer threads take objConnectedCallsLock or work on a
    ''' snapshot.
    ''' </summary>
    Dim cllConnectedCalls As New Collection
    Dim objConnectedCallsLock As Object = New Object()
    Dim objPacketToSendLock As Object = New Object()
    Dim objPollTimerLock As Object = New Object()
    ''' <summary>
    ''' Created in New; ClosePollTimer sets it to Nothing, which OnTmrPoll and EnablePollTimer treat
    ''' as closed.
    ''' </summary>
    Dim tmrPoll As Timers.Timer

    ''' <summary>
    ''' Appends only if the result stays within the cap. The check subtracts the current length from
    ''' the cap rather than adding the two lengths, so it cannot overflow. Nothing or empty input
    ''' counts as success, and False leaves the buffer unchanged for the caller to discard.
    ''' </summary>
    Private Function TryAppendTNCInput(ByRef bytBuffer() As Byte, bytIncoming() As Byte) As Boolean
        If bytIncoming Is Nothing OrElse bytIncoming.Length = 0 Then Return True
        If bytIncoming.Length > intMaxTNCInputBufferLength - bytBuffer.Length Then Return False
        AppendBuffer(bytBuffer, bytIncoming)
        Return True
    End Function

    ''' <summary>
    ''' Drops both receive buffers when either one overflows, since bytes after a dropped section
    ''' can no longer be matched to the frame they began, and posts a notice to queTNCEvents.
    ''' </summary>
    Private Sub DiscardOversizedTNCInput(ByVal strBufferName As String)
        bytSerialInData = New Byte() {}
        bytPartialFrame = New Byte() {}
        WriteException("[ServerTimewave.DataReceived] " & strBufferName & " exceeded " & intMaxTNCInputBufferLength.ToString & " bytes; buffers cleared.")
        queTNCEvents.Enqueue("R*** Oversized Timewave input discarded; waiting for a valid frame.")
    End Sub

    ''' <summary>
    ''' Escapes the payload bytes 1, &amp;H10 and &amp;H17 by prefixing each with &amp;H10, so none
    ''' of them can be read as a frame start or end. The output starts at the input length and grows
    ''' by one element per escaped byte, ending exactly full. Example: {&amp;H41, &amp;H01,
    ''' &amp;H42} becomes {&amp;H41, &amp;H10, &amp;H01, &amp;H42}.
    ''' </summary>
    Private Function AddEscapesBin(ByVal bytData() As Byte) As Byte()

        Dim bytOutBytes() As Byte = New Byte(0 To bytData.Length - 1) {}
        Dim intIndex As Integer = 0

        For Each b As Byte In bytData

            If b = 1 Then
                ReDim Preserve bytOutBytes(0 To bytOutBytes.Length)
                bytOutBytes(intIndex) = &H10
                bytOutBytes(intIndex + 1) = 1
                intIndex += 2
            ElseIf b = &H10 Then
                ReDim Preserve bytOutBytes(0 To bytOutBytes.Length)
                bytOutBytes(intIndex) = &H10
                bytOutBytes(intIndex + 1) = &H10
                intIndex += 2
            ElseIf b = &H17 Then
                ReDim Preserve bytOutBytes(0 To bytOutBytes.Length)
                bytOutBytes(intIndex) = &H10
                bytOutBytes(intIndex + 1) = &H17
                intIndex += 2
            Else
                bytOutBytes(intIndex) = b
                intIndex += 1
            End If

        Next
        Return bytOutBytes

    End Function

    ''' <summary>
    ''' Grows Buffer in place and copies Incoming after the old contents. It also works on an empty
    ''' Buffer, because UBound of an empty array is -1.
    ''' </summary>
    Private Sub AppendBuffer(ByRef Buffer() As Byte, ByVal Incoming() As Byte)

        Dim intSaveLength As Integer = UBound(Buffer) + 1

        ReDim Preserve Buffer(0 To UBound(Buffer) + UBound(Incoming) + 1)

        Array.Copy(Incoming, 0, Buffer, intSaveLength, UBound(Incoming) + 1)

    End Sub

    ''' <summary>
    ''' Splits a connection id into a port (the tens) and a stream letter (the units). Example: 13
    ''' gives port 1, stream D.
    ''' </summary>
    Private Sub DecodeConnnectionId(intConnectionId As Integer, ByRef Port As Integer, ByRef Stream As String)
        Port = intConnectionId \ 10
        Stream = "ABCDEFGHIJ".Substring(intConnectionId Mod 10, 1)
    End Sub

    ''' <summary>
    ''' Fixed wait after a terminal command, before SendCommandTerminal looks for the prompt. Only
    ''' the first word counts, so HOST ON matches HOST. The reset family waits 3000 ms, HOST waits
    ''' 1000 ms and anything else waits 100 ms.
    ''' </summary>
    Private Sub DelayForReply(strCommand As String)
        'Gotta delay to allow time to process command as if command reply isn't seen
        'as pending, the driver will exit as soon as a returned prompt is seen

        strCommand = strCommand.Trim.ToUpper.Trim
        If strCommand.IndexOf(" ") <> -1 Then strCommand = strCommand.Substring(0, strCommand.IndexOf(" "))

        Dim dttStart As Date = Now

        'RESTART and RESETTING reinitialize the com port.  We need a longer delay if doing this outside the .net driver so we wind up with serial port contention issues
        Select Case strCommand
            Case "RESET", "RESTART", "REINIT"
                Do Until Now.Subtract(dttStart).TotalMilliseconds >= 3000
                    Thread.Sleep(100)
                Loop
                Exit Sub

            Case "HOST"
                Do Until Now.Subtract(dttStart).TotalMilliseconds >= 1000
                    Thread.Sleep(100)
                Loop
                Exit Sub

        End Select

        'Otherwise we can wait for a prompt from the TNC
        Thread.Sleep(100)

    End Sub

    ''' <summary>
    ''' Queues a host-mode disconnect frame behind the call's pending data instead of writing it
    ''' directly, so ProcessOutboundQueue sends it only after earlier packets. An id that is not
    ''' registered is only logged.
    ''' </summary>
    Public Sub DisconnectPacketLink(ByVal intConnectionId As Integer) Implements ITNCDriver.DisconnectPacketLink
        Dim strStream As String = ""
        Dim intPort As Integer
        DecodeConnnectionId(intConnectionId, intPort, strStream)
        ' The second byte is &H40 plus the stream index. Ids on this path are 10 to 19 (port 1),
        ' so id 12 gives &H42. Bytes 2 and 3 are the ones IsDisconnectFrame checks.
        Dim bytDisconnect() As Byte = {&H1, &H40 + (intConnectionId - 10), &H44, &H49, &H17}
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                objConnectedCall.OutboundQueue.Enqueue(bytDisconnect)
            Else
                WriteException("[ServerTimewave.NormalDisconnect] Packet link lost.")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the index of the first &amp;H17 at or after Offset that is not preceded by &amp;H10,
    ''' or -1. Position 0 is accepted only when the search starts there, which keeps Array(i - 1)
    ''' inside the array; an Offset past the end returns -1.
    ''' </summary>
    Public Function FirstIndexOfETB(ByVal Array() As Byte, Optional Offset As Integer = 0) As Integer

        If Offset >= Array.Length Then Return -1

        'Find the first ETB that isn't the escaped character...if the first character is an SOH we are looking for the 2nd character
        For i As Integer = Offset To Array.Length - 1
            If Array(i) = &H17 Then

                If i = 0 And Offset = 0 Then
                    Return i
                ElseIf Array(i - 1) <> &H10 Then
                    Return i
                End If
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Same search as FirstIndexOfETB, but for SOH (1); the receive loop uses it to find where a
    ''' frame begins.
    ''' </summary>
    Public Function FirstIndexOfSOH(ByVal Array() As Byte, Optional Offset As Integer = 0) As Integer

        If Offset >= Array.Length Then Return -1

        'Find the first SOH that isn't the escaped character..if the first character is an SOH we don't have to worry about the escaped version.
        For i As Integer = Offset To Array.Length - 1
            If Array(i) = 1 Then
                If i = 0 And Offset = 0 Then
                    Return i
                ElseIf Array(i - 1) <> &H10 Then
                    Return i
                End If
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Inverse of DecodeConnnectionId: 10 times the port plus the stream letter's position. Port 1,
    ''' stream C gives 12; a stream outside A to J gives -1.
    ''' </summary>
    Private Function GetConnectionId(ByVal intPort As Integer, ByVal strStream As String) As Integer

        Dim intIndex As Integer = "ABCDEFGHIJ".IndexOf(strStream)
        If intIndex = -1 Then
            Return -1
        Else
            Return (10 * intPort) + intIndex

        End If

    End Function

    ''' <summary>
    ''' Brings the TNC from any mode into host mode in a fixed order. It opens the port, recovers
    ''' terminal mode and reads the .aps file. It then resets and blocks connects and transmits,
    ''' sends the file's settings, reads PACLEN, sets MYCALL and baud, re-enables connects, enters
    ''' host mode and starts polling. Any failure stops the poll timer and returns False.
    ''' </summary>
    Public Function Initialize() As Boolean Implements ITNCDriver.Initialize

        'First, make sure the serial port is free
        Dim strStatus As String = ""
        Dim intIndex As Integer
        Dim intPacketTNCType As Integer
        Dim strCommand As String
        Dim strSuffix As String

        Try

            'Open the serial port
            If Not OpenTheSerialPort() Then
                WriteException("[ServerTimewave.Initialize] Failed to initialize and open serial port on " & stcTNCProperties.SerialPort & " Port may be in use.")
                WriteTNCEvents("/// Serial port failed to open")
                DisablePollTimer()
                Return False
            End If

            queTNCEvents.Enqueue("G*** Initializing " & stcTNCProperties.TNCType & " - Please standby...")

            WriteTNCEvents("/// Recovering TNC")
            'Try to recover the TNC to terminal mode
            If Not RecoverTNC() Then
                WriteException("[ServerTimewave.Initialize]: Failed to set TNC to Terminal mode.")
                queTNCEvents.Enqueue("R*** Failed to set TNC to terminal mode.")
                WriteTNCEvents("/// TNC recovery failed")
                DisablePollTimer()
                Return False
            End If

            WriteTNCEvents("/// TNC recovery successful")

            'Load the .aps file
            If Not System.IO.File.Exists(stcTNCProperties.TNCConfigFile) Then
                WriteException("[ServerTimewave.Initialize] No TNC .aps file found")
                queTNCEvents.Enqueue("R*** No TNC .aps file found")
                WriteTNCEvents("/// No TNC .aps file found")
                DisablePollTimer()
                Return False

            End If
            Dim bytConfigArray() As String
            Dim intCmdReplyStart As Integer
            'Try to open the .aps file
            Try
                bytConfigArray = System.IO.File.ReadAllLines(stcTNCProperties.TNCConfigFile)
            Catch ex As Exception
                WriteException("[ServerTimewave.Initialize] Cannot open TNC .aps file.")
                queTNCEvents.Enqueue("R*** Cannot open TNC .aps file.")
                WriteTNCEvents("/// Cannot open TNC .aps file")
                DisablePollTimer()
                Return False
            End Try

            ' Calls from any earlier session are dropped before the TNC is reset.
            cllConnectedCalls = Nothing
            cllConnectedCalls = New Collection

            ' CONOK and XMITOK stay OFF while the configuration loads, and file lines for them are
            ' skipped below, so no station can connect before host mode is up; both are turned on
            ' just before SetHostMode.
            SendCommandTerminal("RESTART")
            SendCommandTerminal("EXPERT ON")
            SendCommandTerminal("CONOK OFF")
            SendCommandTerminal("XMITOK OFF")

            'Set TNC parameters
            For Each ConfigLine As String In bytConfigArray

                'Remove excess spaces
                ConfigLine = ConfigLine.Trim

                'Ignore comments
                If Not ConfigLine.StartsWith(";") Then

                    'Remove any inline comments
                    If ConfigLine.IndexOf(";") <> -1 Then
                        ' Example: MAXFRAME 4 ; note becomes MAXFRAME 4. Whole-line comments were
                        ' skipped above, and blank results are skipped below.
                        ConfigLine = ConfigLine.Substring(0, ConfigLine.IndexOf(";")).Trim

                    End If

                    'Send the command
                    If ConfigLine.Length > 0 AndAlso
                        (Not ConfigLine.StartsWith("CONOK") And
                        Not ConfigLine.StartsWith("XMITOK")) Then

                        ' A return of 0 means the TNC answered with ?; the line is logged and
                        ' setup continues. Timeouts (-1) are not logged here.
                        If SendCommandTerminal(ConfigLine) = 0 Then
                            WriteException("[ServerTimewave.Initialize] Unrecognized TNC command: " & ConfigLine)

                        End If
                    End If
                End If
            Next

            'Check the PACLEN settings
            Dim intReply As Integer = SendCommandTerminal("PACLEN")
            ' Only 1 (reply text seen) continues, because intPaclen is parsed from
            ' strTerminalCmdReply.
            If intReply <> 1 Then
                DisablePollTimer()
                Return False
            Else
                intCmdReplyStart = strTerminalCmdReply.ToUpper.IndexOf("PACLEN ")
                If intCmdReplyStart <> -1 Then
                    ' Takes the text after PACLEN, removes CRs and splits it on the slash. The +6
                    ' keeps the leading space, which Trim removes. Example: PACLEN 128/... gives
                    ' 128 as the first part.
                    Dim strCmdReplyContent As String() = strTerminalCmdReply.Substring(intCmdReplyStart + 6).Replace(vbCr, "").Trim.Split("/")
                    Select Case stcTNCProperties.TNCType
                        Case "PK-88", "PK-96", "PK-232", "PK-900"
                            Try
                                ' Implicit string-to-integer conversion; non-numeric text throws
                                ' into the Catch. A value of 0 is taken as 256. Other TNC types
                                ' leave intPaclen unchanged.
                                intPaclen = strCmdReplyContent(0)
                                If intPaclen = 0 Then intPaclen = 256
                            Catch
                                WriteException("[ServerTimewave.Initialize] Paclen error - command reply: " & strTerminalCmdReply)
                                DisablePollTimer()
                                Return False
                            End Try

                        Case Else

                    End Select
                End If
            End If

            'Set MYCALL
            If SendCommandTerminal("MYCALL " & stcPortProperties(0).Callsign) <> 1 Then

                WriteTNCEvents("/// Failure to set callsign")
                DisablePollTimer()
                Return False
            End If

            SendCommandTerminal("HB " & stcPortProperties(0).OnAirBaud)
            SendCommandTerminal("XMITOK ON")
            SendCommandTerminal("CONOK ON")

            'Set host mode
            If SetHostMode() Then
                ' The poll timer starts only after host mode is confirmed, because OnTmrPoll
                ' writes host frames. A False from EnablePollTimer means ClosePollTimer has
                ' already run.
                If Not EnablePollTimer() Then Return False
                Return True
            Else
                DisablePollTimer()
                WriteTNCEvents("/// Unable to set host mode")
                Return False

            End If
        Catch
            WriteTNCEvents("/// " & Err.Description)
            ' Errors whose description contains abort are shown as events but are not written to
            ' the exception log.
            If Not Err.Description.IndexOf("abort") <> -1 Then WriteException("[Initialize] " & Err.Description)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Recognises frames built by DisconnectPacketLink: five bytes, with the two command bytes at
    ''' positions 2 and 3. And evaluates every operand, so a shorter frame throws on the index and
    ''' the Catch returns False.
    ''' </summary>
    Private Function IsDisconnectFrame(ByVal Frame() As Byte) As Boolean

        Try
            If Frame.Length = 5 And Frame(2) = &H44 And Frame(3) = &H49 Then Return True
        Catch
            ' Ignore
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Escapes a payload, wraps it as SOH, header, payload, ETB, and queues it on the call's
    ''' OutboundQueue for the poll timer to write. The header is &amp;H20 plus the stream index, so
    ''' id 10 gives &amp;H20. bytData holds the escaped length plus 3 bytes, and the caller's
    ''' bytPacket is replaced by the escaped copy through ByRef.
    ''' </summary>
    Private Sub MakeHostPacket(ByRef bytPacket() As Byte, ByRef objConnectedCall As ConnectedCall, ByVal intConnectionId As Integer)

        Try

            bytPacket = AddEscapesBin(bytPacket)

            Dim bytData(0 To bytPacket.Length + 2) As Byte
            Array.Copy(bytPacket, 0, bytData, 2, bytPacket.Length)
            bytData(0) = &H1
            bytData(1) = &H20 + (intConnectionId - 10)
            bytData(bytData.Length - 1) = &H17

            objConnectedCall.OutboundQueue.Enqueue(bytData)
        Catch ex As Exception

            WriteException("[ServerTimewave.MakeHostPacket]  " & Err.ToString, True)

        End Try

    End Sub

#Region " Polling "
    ''' <summary>
    ''' The timer fires once, 100 ms after being enabled, because AutoReset is off. OnTmrPoll
    ''' re-enables it at the end of each pass, so passes never overlap. It stays disabled until
    ''' Initialize reaches host mode.
    ''' </summary>
    Public Sub New()
        'Init Polling
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.Enabled = False
        tmrPoll.AutoReset = False

        AddHandler tmrPoll.Elapsed, AddressOf OnTmrPoll
    End Sub

    ''' <summary>
    ''' Sets the stop flag before taking the lock, so a pass already running will not re-enable the
    ''' timer. It then clears tmrPoll, so late Elapsed callbacks fail the ReferenceEquals check.
    ''' Each teardown step has its own Try, so one failure does not skip the rest.
    ''' </summary>
    Private Sub ClosePollTimer()

        blnStopPolling = True

        SyncLock objPollTimerLock
            If tmrPoll IsNot Nothing Then
                Dim tmp As System.Timers.Timer = tmrPoll
                tmrPoll = Nothing

                Try
                    RemoveHandler tmp.Elapsed, AddressOf OnTmrPoll
                Catch
                End Try
                Try
                    tmp.Stop()
                Catch
                End Try
                Try
                    tmp.Dispose()
                Catch
                End Try
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns False once ClosePollTimer has run, which makes Initialize fail instead of running
    ''' without polling.
    ''' </summary>
    Private Function EnablePollTimer() As Boolean

        SyncLock objPollTimerLock
            Dim timer As System.Timers.Timer = tmrPoll
            If timer Is Nothing Then Return False
            timer.Enabled = True
            Return True
        End SyncLock

    End Function

    Private Sub DisablePollTimer()

        SyncLock objPollTimerLock
            Dim timer As System.Timers.Timer = tmrPoll
            If timer IsNot Nothing Then timer.Enabled = False
        End SyncLock

    End Sub

#End Region

#Region " Serial Input"
    ''' <summary>
    ''' Runs for each serial receive. In terminal mode it only accumulates bytes for
    ''' SendCommandTerminal. In host mode it moves them into bytPartialFrame, consumes every
    ''' complete SOH...ETB frame and dispatches on the header byte; an incomplete tail stays
    ''' buffered for the next call.
    ''' </summary>
    Private Sub objSerial_DataReceived() Handles objSerial.DataReceived

        Dim intIndex As Integer
        Dim bytData() As Byte
        Dim intConnectionId As Integer
        Dim intLineStart As Integer
        Dim intLineEnd As Integer

        If Not objSerial.TryDequeueReceivedData(bytData) Then Exit Sub
        If Not TryAppendTNCInput(bytSerialInData, bytData) Then
            DiscardOversizedTNCInput("serial input buffer")
            Exit Sub
        End If

        'Grab all of the incoming data
        If blnHostMode Then

            If Not TryAppendTNCInput(bytPartialFrame, bytSerialInData) Then
                DiscardOversizedTNCInput("partial frame buffer")
                Exit Sub
            End If
            ' Emptied so that bytSerialInData holds only bytes not yet moved into the frame
            ' buffer.
            ReDim bytSerialInData(-1)

            'Look for the start and end of the frame...do we have the whole frame?

            Try
                intLineStart = FirstIndexOfSOH(bytPartialFrame, 0)
                If intLineStart = -1 Then Exit Sub
                intLineEnd = FirstIndexOfETB(bytPartialFrame, intLineStart)

                ' Loops while both a start and a matching end are present; any bytes before the
                ' SOH are dropped together with the frame.
                Do Until intLineStart = -1 Or intLineEnd = -1

                    'Reset the flags
                    blnDataReply = False
                    blnCommandReply = False
                    blnStatusReply = False

                    'Capture the next complete frame
                    Dim bytFrame(0 To intLineEnd - intLineStart) As Byte
                    Array.Copy(bytPartialFrame, intLineStart, bytFrame, 0, bytFrame.Length)

                    '...then trim it off the buffer
                    ReDim bytData(0 To UBound(bytPartialFrame) - intLineEnd - 1)
                    ' Keeps only the bytes after the ETB. Example: 10 buffered bytes with the ETB
                    ' at index 6 leave 3 bytes (indexes 7 to 9); an ETB at the last index leaves
                    ' an empty array.
                    If bytData.Length > 0 Then Array.Copy(bytPartialFrame, intLineEnd + 1, bytData, 0, bytData.Length)
                    bytPartialFrame = bytData

                    'Decode the connection ID before the data frames
                    ' Its a subset of stream ids 0 to 9 and port 1 to 10
                    ' combined connectionid = 10 * port + index of stream in istream list
                    intIndex = bytFrame(1)
                    ' Header byte ranges: 48 to 57 are data per stream, 64 to 73 are per-stream
                    ' status, 79 is a host command reply, 80 to 89 are link messages and 95 is
                    ' general status; anything else is ignored.
                    Select Case intIndex
                        Case 47 ' Yep I suppose this could be returned as a data frame but its not so just ignore it

                        Case 48 To 57 'data frame streams 0-9
                            ProcessDataFrame(bytFrame)
                            blnDataReply = True

                        Case 63
                            ' <? is an exit kiss cammand but if we get it just ignore it

                        Case 64 To 73   'Status reply for stream 0-9
                            'Packet status request
                            ' @ABCDEFGHIJ () Sending a poll without actually sending anything will poll the channel
                            dttTNCTimestamp = Now
                            blnStatusReply = True
                            Dim intPort As Integer = 1
                            Dim strStream As String = "ABCDEFGHIJ".Substring(intIndex - 64, 1)
                            intConnectionId = GetConnectionId(intPort, strStream)

                        ' The reply keeps the characters between the header and the ETB: for a
                        ' frame of L bytes, L - 3 characters starting at index 2.
                        Case 79 'Host mode command reply 
                            '[SOH]OC[any bytes for command reply][CR][ETB]
                            strHostCmdReply = GetString(bytFrame, 0).Substring(2, bytFrame.Length - 3)
                            blnCommandReply = True

                        Case 80 To 89
                            '[SOH]PA[CR]** CONNECTED to <callsign><CR><ETB>
                            Dim intPort As Integer = 1
                            Dim strStream As String = "ABCDEFGHIJ".Substring(intIndex - 80, 1)
                            intConnectionId = GetConnectionId(intPort, strStream)
                            ' Text between the header and the ETB, uppercased and with CRLF pairs
                            ' removed, so the CONNECTED TO and DISCONNECTED: searches match.
                            Dim strData As String = GetString(bytFrame, 0).Substring(2, bytFrame.Length - 3).ToUpper.Replace(vbCrLf, "")

                            'Check CMS status
                            Dim CmsStatus As CMSInfo = objWL2KInterop.CMSAvailable(True, 6, "")

                            'CONNECTED
                            If strData.IndexOf("CONNECTED TO ") <> -1 Then
                                ' A new connection re-opens the send permit.
                                blnOKtoSend = True

                                If Not objMain Is Nothing AndAlso objMain.ConnectionDisplayIsEmpty() Then queTNCEvents.Enqueue("CLEAR")
                                queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strData.Replace(vbCr, "") & " " & TimestampEx())

                                'Our channel signon message
                                SendImmediateMessage(intConnectionId, stcPortProperties(intPort - 1).SignOn)

                                'Ignore other messages is the port has not enabled connections
                                If stcPortProperties(intPort - 1).PortEnabled Then

                                    'Disconnect if we can't reach a CMS
                                    If Not stcSiteProperties.UseSOLRITRARelay _
                                        AndAlso CmsStatus Is Nothing Then

                                        ' Written straight to the port, ahead of anything already
                                        ' queued.
                                        SendImmediateMessage(intConnectionId, "No CMS connection available - disconnecting.")
                                        queTCPEvents.Enqueue("CLEAR")
                                        queTCPEvents.Enqueue("R*** No CMS site found")
                                        queTCPEvents.Enqueue("R*** Restested every 2 minutes")
                                        ' Pauses 3 s after the notice; the call is still
                                        ' registered below, and only then is the disconnect
                                        ' queued.
                                        Thread.Sleep(3000)
                                    End If

                                    'Increment the callers for today
                                    Dim objConnectedCall As New ConnectedCall

                                    ' Counts every connect on an enabled port, including ones
                                    ' about to be dropped because no CMS is reachable.
                                    stcPortProperties(intPort - 1).ConnectsDay += 1

                                    SyncLock objConnectedCallsLock

                                        objConnectedCall.ConnectionId = intConnectionId
                                        objConnectedCall.Port = intPort
                                        objConnectedCall.Stream = strStream
                                        ' Takes the text after CONNECTED TO and cuts it at the
                                        ' first space. Example: *** CONNECTED TO ABC VIA DEF gives
                                        ' ABC.
                                        Dim strCallsign As String = strData.Substring(strData.IndexOf("CONNECTED TO ") + 12).Trim
                                        '"**CONNECTED TO <callsign>"
                                        strCallsign.Replace(vbCr, "")
                                        If strCallsign.IndexOf(" ") <> -1 Then strCallsign = strCallsign.Substring(0, strCallsign.IndexOf(" ")).Trim
                                        objConnectedCall.Callsign = strCallsign

                                        IoTrace("", "New Timewave connection From " & objConnectedCall.Callsign)

                                        'Set up the Telnet session
                                        objConnectedCall.TelnetConnection = New TelnetConnection(objConnectedCall.Callsign, objConnectedCall.ConnectionId, False)
                                        ' A synchronized queue, because MakeHostPacket and
                                        ' DisconnectPacketLink fill it while ProcessOutboundQueue
                                        ' drains it on the timer thread.
                                        objConnectedCall.OutboundQueue = Queue.Synchronized(New Queue)

                                        ' Registered even when it is about to be disconnected,
                                        ' because DisconnectPacketLink queues only for ids in the
                                        ' collection. A second CONNECTED for an id still present
                                        ' makes Add throw, and the outer Catch logs it.
                                        cllConnectedCalls.Add(objConnectedCall, intConnectionId.ToString)
                                    End SyncLock

                                    'If we can't reach CMS then disconnect the Packet link
                                    If CmsStatus Is Nothing _
                                        AndAlso Not stcSiteProperties.UseSOLRITRARelay Then

                                        ' The disconnect is queued behind the notice. Exit Sub
                                        ' leaves any later frames in bytPartialFrame for the next
                                        ' receive.
                                        DisconnectPacketLink(intConnectionId)
                                        Exit Sub
                                    Else
                                        'Make an entry on the display
                                        Dim DisplayData As DisplayData
                                        DisplayData.ConnectionID = objConnectedCall.ConnectionId
                                        DisplayData.Callsign = objConnectedCall.Callsign
                                        DisplayData.TelnetServer = "connecting..."
                                        DisplayData.StartTime = Date.UtcNow
                                        queMainDisplay.Enqueue(DisplayData)

                                        'We do "logon" processing here and when a telnet client connects to the server
                                        objConnectedCall.TelnetConnection.Logon("Packet:TelnetLogon")

                                    End If
                                Else

                                    Dim strMsg As String = stcPortProperties(intPort - 1).Callsign & " cannot accept connections at this time"
                                    SendImmediateMessage(intConnectionId, strMsg)
                                    Thread.Sleep(1000)

                                    DisconnectPacketLink(intConnectionId)
                                End If

                                'DISCONNECTED
                            Else

                                ' Connect-request notices are ignored; only DISCONNECTED: tears
                                ' down the call and posts a negated id to the display queue.
                                If Not strData.IndexOf("CONNECT REQUEST:") <> -1 Then
                                    If strData.IndexOf("DISCONNECTED:") <> -1 Then
                                        queTNCEvents.Enqueue("P[" & intConnectionId.ToString & "] " & strData.Replace(vbCr, "") & " " & TimestampEx())
                                        RemoveConnectedCall(intConnectionId)
                                        Dim DisplayData As New DisplayData
                                        DisplayData.ConnectionID = -intConnectionId
                                        queMainDisplay.Enqueue(DisplayData)

                                    End If
                                End If
                            End If

                        Case 95 'General status reply
                            '[SOH]_XX[CR]?[ETB]

                            blnStatusReply = True
                            ' Drops the SOH, the header byte and the ETB: L - 3 bytes copied from
                            ' index 2.
                            Dim bytTemp(0 To bytFrame.Length - 4) As Byte
                            Array.Copy(bytFrame, 2, bytTemp, 0, bytTemp.Length)
                            strHostStatusReply = GetString(bytTemp, 0).Replace(vbCrLf, "")
                            ' Under Option Compare Text this comparison ignores case. A reply of
                            ' XX re-opens the send permit after a status poll.
                            If strHostStatusReply = "XX" Then blnOKtoSend = True
                    End Select

                    intLineStart = FirstIndexOfSOH(bytPartialFrame, 0)
                    If intLineStart = -1 Then Exit Sub
                    intLineEnd = FirstIndexOfETB(bytPartialFrame, intLineStart)

                Loop

            Catch
                WriteException("[ServerTimewave.objSerial_DataReceived] " & Err.Description)
            End Try

        End If

    End Sub
#End Region

#Region " Polling Event"

    ''' <summary>
    ''' One poll pass on a thread-pool thread. It ignores callbacks from any timer other than the
    ''' current tmrPoll and disables the timer while working. It moves telnet output into outbound
    ''' queues, writes at most one packet and sends a status request every 50th tick. It then nudges
    ''' idle telnet sessions and re-arms unless stopping.
    ''' </summary>
    Private Sub OnTmrPoll(sender As Object, e As Timers.ElapsedEventArgs)

        Dim local_timer = TryCast(sender, Timers.Timer)
        If local_timer Is Nothing Then Exit Sub
        If Not ReferenceEquals(local_timer, tmrPoll) Then Exit Sub

        local_timer.Enabled = False

        If blnStopPolling Then Exit Sub

        intTicks += 1

        For Each objConnectedCall As ConnectedCall In GetConnectedCallsSnapshot()

            Do While objConnectedCall.TelnetConnection.queServer.Count > 0
                Dim TelnetData As TelnetData = objConnectedCall.TelnetConnection.queServer.Dequeue()

                If TelnetData.Data.Length > 0 Then
                    SyncLock objConnectedCallsLock
                        ' PacketDataToSend looks calls up without taking a lock itself, so it is
                        ' called under objConnectedCallsLock here. A disconnect that arrives with
                        ' data is queued after that data on the same FIFO.
                        PacketDataToSend(TelnetData.Data, TelnetData.ConnectionID)
                    End SyncLock
                    If TelnetData.State = ELinkStates.Disconnect Then DisconnectPacketLink(TelnetData.ConnectionID)
                Else
                    'Update displays with connection status
                    Dim DisplayData As DisplayData
                    DisplayData.ConnectionID = TelnetData.ConnectionID

                    Select Case TelnetData.State
                        Case ELinkStates.Connected
                            Try
                                ' The call may have been removed since the snapshot was taken; the
                                ' lookup then throws and the display update is skipped.
                                Dim objDisplayCall As ConnectedCall = cllConnectedCalls(TelnetData.ConnectionID.ToString)
                                DisplayData.Callsign = objDisplayCall.Callsign
                                DisplayData.TelnetServer = TelnetData.TelnetServer
                                DisplayData.StartTime = Date.UtcNow
                                queMainDisplay.Enqueue(DisplayData)
                            Catch
                            End Try

                        Case ELinkStates.Disconnect
                            DisconnectPacketLink(TelnetData.ConnectionID)
                    End Select
                End If

            Loop

        Next

        ProcessOutboundQueue()

        'Send a status request around every 5 seconds
        Try
            ' At 100 ms per tick, every 50 ticks is about 5 s. The request is skipped while
            ' earlier bytes are still pending on the port.
            If intTicks Mod 50 = 0 Then
                If objSerial.BytesToWrite = 0 Then objSerial.Write(bytPacketStatusRequest)
            End If
        Catch
            WriteException("[ServerTimewave.OnPoll] Error writing status request: " & Err.Description)
        End Try

        Try

            For Each objConnectedCall As ConnectedCall In GetConnectedCallsSnapshot()
                ' Calls KeepAlive when the last channel event is more than 3 minutes old and
                ' packets are still waiting in the outbound queue.
                If objConnectedCall.TelnetConnection.objLastChannelEventTime.AddMinutes(3) < Now AndAlso objConnectedCall.OutboundQueue.Count > 0 Then objConnectedCall.TelnetConnection.KeepAlive()
            Next

        Catch

        End Try

        'This way we don't try to restart the timer on an object that has been disposed
        If Not blnStopPolling AndAlso ReferenceEquals(local_timer, tmrPoll) Then local_timer.Enabled = True

    End Sub

#End Region

    ''' <summary>
    ''' Closes and reopens the port with the configured name and baud. It returns False for an
    ''' invalid name, after five failed attempts 90 ms apart, or on an exception.
    ''' </summary>
    Private Function OpenTheSerialPort() As Boolean
        'Now begin
        If Not objMain Is Nothing AndAlso objMain.ConnectionDisplayIsEmpty() Then queTNCEvents.Enqueue("CLEAR")

        Try
            If objSerial.IsOpen Then
                objSerial.Close()
                ' Waits intComCloseTime after closing before the reopen below.
                Threading.Thread.Sleep(intComCloseTime)
            End If
        Catch
            ' Ignore
        End Try

        If Not IsValidPortName(stcTNCProperties.SerialPort) Then
            queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " is not a valid port name.")
            WriteException("ServerTimewave.OpenTheSerialPort: Serial port failed IsValidPortName check...port may have been removed.")
            Return False
        End If

        Try
            objSerial.BaudRate = CInt(stcTNCProperties.SerialBaudRate)
            objSerial.PortName = stcTNCProperties.SerialPort

            For intNumTries As Integer = 1 To 5
                objSerial.Open()
                If objSerial.IsOpen Then Exit For
                System.Threading.Thread.Sleep(90)
            Next

            If objSerial.IsOpen Then
                queTNCEvents.Enqueue("G*** Serial port " & stcTNCProperties.SerialPort & " opened")
                Return True
            Else
                queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
                WriteException("ServerTimewave.InitSerialPort: Failure to Initialize serial port...port may be in use by another application.")
                Return False
            End If

        Catch
            queTNCEvents.Enqueue("R*** Serial port " & stcTNCProperties.SerialPort & " failed to open")
            WriteException("ServerTimewave.InitSerialPort: " & Err.Description)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Splits one telnet payload into intPaclen-sized host frames on the call's OutboundQueue. A
    ''' payload ending in CR is first echoed to the monitor line by line and passed to
    ''' ProcessLoginErrors. It is called under objConnectedCallsLock. Example: PACLEN 128 and 300
    ''' bytes give frames of 128, 128 and 44 bytes before escaping.
    ''' </summary>
    Private Sub PacketDataToSend(ByVal bytData() As Byte, ByVal intConnectionId As Integer)

        'Timewave does acknowledge the reception of KISS packets by returning SOH p C0 so we need to stuff them to keep from being confused
        'when looking for exit KISS replies.

        If bytData.Length = 0 Then
            WriteException("[ServerTimewave PacketDataToSend] Data is empty array", True)
            Exit Sub
        End If

        Try
            Dim bytPacket() As Byte
            Dim intPacketPtr As Integer = 0
            Dim intDataIndex As Integer
            Dim objConnectedCall As ConnectedCall

            If Not cllConnectedCalls.Contains(intConnectionId.ToString) Then
                WriteException("[ServerTimewave.PacketDataToSend] Packet link lost.")
                Exit Sub
            End If

            'First massage the data into Timewave host mode type packets

            'Get the buffer to save packetized data
            objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

            'Guard Clause - did they send a <CR x>
            If bytData(bytData.Length - 1) = &HD Then
                Dim strParts As String() = GetString(bytData, 0).Split(vbCr)
                For Each strPart In strParts
                    ' Only non-empty parts shorter than 80 characters whose characters all lie
                    ' from space to tilde are shown; other parts are skipped, which keeps binary
                    ' data off the monitor.
                    If Not strPart = "" And strPart.Length < 80 Then
                        Dim blnUnprintable As Boolean = False
                        For Each c As Char In strPart
                            If (c > "~"c Or c < " "c) And Not c = ControlChars.Cr Then
                                blnUnprintable = True
                                Exit For
                            End If
                        Next
                        If Not blnUnprintable Then
                            queTNCEvents.Enqueue("B[" & intConnectionId.ToString & "] " & strPart)
                            ProcessLoginErrors(strPart, intConnectionId)
                        End If
                    End If
                Next
            End If

            'Next, break the bytData into host mode type packets

            'Make the host frames with no escapes added
            ReDim bytPacket(0 To intPaclen - 1)

            For intDataIndex = 0 To bytData.GetUpperBound(0)

                'Save the byte
                bytPacket(intPacketPtr) = bytData(intDataIndex)
                intPacketPtr = intPacketPtr + 1

                'Did we fill the buffer to the PACLEN? If so, send the buffer to the consumer
                If intPacketPtr >= intPaclen Then
                    'Packet for tmrpoll to send
                    MakeHostPacket(bytPacket, objConnectedCall, intConnectionId)

                    'reset the buffer pointer
                    intPacketPtr = 0

                    'Reset the packet buffer
                    ReDim bytPacket(0 To intPaclen - 1)

                End If

            Next

            'Save the final partial packet
            If intPacketPtr > 0 Then
                ReDim Preserve bytPacket(0 To intPacketPtr - 1)

                'Packet for tmrPoll to send
                MakeHostPacket(bytPacket, objConnectedCall, intConnectionId)
            End If

        Catch ex As Exception
            WriteException("[ServerTimewave.PacketDataToSend]  " & Err.ToString, True)
        End Try

    End Sub

    ''' <summary>
    ''' Unescapes a data frame and hands the payload to the call's telnet connection. The copy runs
    ''' from index 2 to length - 2, skipping the SOH, header and ETB; an &amp;H10 copies the next
    ''' byte and skips past it. Example: {1, 48, &amp;H41, &amp;H10, &amp;H01, &amp;H17} yields
    ''' {&amp;H41, &amp;H01}.
    ''' </summary>
    Private Sub ProcessDataFrame(ByVal bytData() As Byte)

        'Remove the framing bytes and escape characters
        Dim bytTemp(0 To bytData.Length - 4) As Byte
        Dim intTarget As Integer = 0
        Dim intEscapes As Integer = 0
        Dim intConnectionId As Integer
        Dim intSource As Integer

        Try
            For intSource = 2 To bytData.Length - 2
                If bytData(intSource) = &H10 Then
                    bytTemp(intTarget) = bytData(intSource + 1)
                    intSource = intSource + 1
                    intEscapes = intEscapes + 1
                Else
                    bytTemp(intTarget) = bytData(intSource)
                End If
                intTarget = intTarget + 1
            Next

            'The buffer is ready to go
            ReDim Preserve bytTemp(0 To intTarget - 1)

            'First, decode the Timewave stream number and extract the stream number and port
            ' The end result is a unique id for the connection
            intConnectionId = 10 + (bytData(1) - 48)

            Try

                ' The id is 10 plus the header minus 48, so header 50 gives 12. An unknown id
                ' throws here; the inner Catch logs it and the payload is dropped.
                Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                'Monitor IO window
                If bytTemp(bytTemp.Length - 1) = &HD Then
                    Dim strParts As String() = GetString(bytTemp, 0).Split(vbCr)
                    For Each strPart In strParts
                        If Not strPart = "" And strPart.Length < 80 Then

                            Dim blnUnprintable As Boolean = False
                            For Each c As Char In strPart
                                If (c > "~"c Or c < " "c) And Not c = ControlChars.Cr Then
                                    blnUnprintable = True
                                    Exit For
                                End If
                            Next
                            If Not blnUnprintable Then queTNCEvents.Enqueue("X[" & intConnectionId.ToString & "] " & strPart)

                        End If
                    Next

                End If

                objConnectedCall.TelnetConnection.SendData(bytTemp)

            Catch
                WriteException("[ServerTimewave.ProcessDataFrame1] " & Err.Description, True)
            End Try


        Catch
            WriteException("[ServerTimewave.ProcessDataFrame2] " & Err.Description, True)
        End Try


    End Sub

    ''' <summary>
    ''' Writes at most one framed packet per poll pass, only when the port has nothing pending, a
    ''' call exists and the send permit is set. When the staging queue mq is empty, it takes one
    ''' packet from each call, so calls take turns. mq is Static, so staged packets persist between
    ''' passes. Disconnect frames also post a negated id to the display queue.
    ''' </summary>
    Private Sub ProcessOutboundQueue()

        'Every couple times through, the packet to sent property is empty...see if there is something
        'waiting to be sent.
        Static mq As Queue = Queue.Synchronized(New Queue)

        Dim DisplayData As DisplayData
        Try
            If objSerial.BytesToWrite > 0 Then Exit Sub
        Catch
        End Try

        If cllConnectedCalls.Count = 0 Then Exit Sub
        If Not blnOKtoSend Then Exit Sub

        Dim bytPacket() As Byte

        'Check the .net queue first
        If mq.Count = 0 Then
            ' If no packets are waiting on a channel already, pull them from the OutboundQueues

            For Each objConnectedCall As ConnectedCall In GetConnectedCallsSnapshot()
                If objConnectedCall.OutboundQueue.Count > 0 Then

                    bytPacket = objConnectedCall.OutboundQueue.Dequeue
                    objConnectedCall.TelnetConnection.SendData(Nothing)
                    mq.Enqueue(bytPacket)

                    If IsDisconnectFrame(bytPacket) Then
                        DisplayData.ConnectionID = -objConnectedCall.ConnectionId
                        queMainDisplay.Enqueue(DisplayData)
                    End If
                End If
            Next

        End If

        ' Exit if no packets in outboundqueue
        If mq.Count = 0 Then Exit Sub

        ' Pick a channel and fire off the first in the list
        bytPacket = mq.Dequeue
        Try
            objSerial.Write(bytPacket)
        Catch
            WriteException("[ServerTimewave.ProcessOutboundQueue] Error writing outbound packet: " & Err.Description)
        End Try

        ' Cleared after each write attempt; a status reply of XX or a new connection sets it
        ' again.
        blnOKtoSend = False

    End Sub

    Public Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message) Implements ITNCDriver.ProcessWindowsMessage

    End Sub

    ''' <summary>
    ''' Escalates until a terminal command is answered: autobaud character and CR, then exit host,
    ''' then exit KISS, then up to 8 more autobaud rounds. It returns False at once if the port is
    ''' closed.
    ''' </summary>
    Private Function RecoverTNC() As Boolean
        blnHostMode = False

        If Not objSerial.IsOpen Then Return False

        ReDim bytSerialInData(-1)

        'Send an autobaud character twice

        Try
            objSerial.Write("*")
        Catch
            WriteException("[ServerTimewave.RecoverTNC] Error writing autobaud character: " & Err.Description)
        End Try

        Thread.Sleep(200)

        Try
            objSerial.Write(vbCr)
        Catch
            WriteException("[ServerTimewave.RecoverTNC] Error writing CR: " & Err.Description)
        End Try

        Thread.Sleep(200)

        ' This first check accepts any result except a timeout, because an unrecognized reply
        ' still shows the terminal prompt; the later checks require a reply of 1.
        If SendCommandTerminal("MYCALL") <> -1 Then Return True

        'Now try sending an Exit Host Command and a CR

        Dim dttStart As Date = Now
        Dim bytExitHst() As Byte = {&H1, 79, 72, 79, 78, &H17}  'SOH, O, H, O, N ETB (exit host)

        Dim intNumTries As Integer

        Try
            objSerial.Write(bytExitHst)
        Catch
            WriteException("[ServerTimewave.RecoverTNC] Error writing exit host command: " & Err.Description)
        End Try

        Do Until Now.Subtract(dttStart).TotalMilliseconds >= 2000
            Thread.Sleep(100)
        Loop

        If SendCommandTerminal("MYCALL") = 1 Then Return True

        'Next, send an exit KISS just in case by chance the TNC is stuck in KISS mode...do we really want to try this since it will hang the PK88 for about ten seconds?
        Dim bytExitKiss() As Byte = {&HC0, &HFF, &HC0}
        Try
            objSerial.Write(bytExitKiss)
        Catch
            WriteException("[ServerTimewave.RecoverTNC] Error writing exit KISS command: " & Err.Description)
        End Try

        dttStart = Now

        Do Until Now.Subtract(dttStart).TotalMilliseconds >= 2000
            Thread.Sleep(100)
        Loop

        If SendCommandTerminal("MYCALL") = 1 Then Return True

        queTNCEvents.Enqueue("G*** Checking " & stcTNCProperties.TNCType & " autobaud")

        For intNumTries = 1 To 8

            Try
                objSerial.Write("*")
            Catch
                WriteException("[ServerTimewave.RecoverTNC] Error writing autobaud character: " & Err.Description)
            End Try
            Thread.Sleep(200)

            Try
                objSerial.Write(vbCr)
            Catch
                WriteException("[ServerTimewave.RecoverTNC] Error writing CR: " & Err.Description)
            End Try

            ' This last round sends MYCALL with BaseCall, so a success here also sets the call.
            If SendCommandTerminal("MYCALL " & stcSiteProperties.BaseCall) = 1 Then Return True

        Next

        Return False

    End Function

    ''' <summary>
    ''' Stops polling before leaving host mode, so no poll pass writes to the port during shutdown.
    ''' It waits 2 s after the exit command, then closes the port and drops it; after this the
    ''' instance has no port.
    ''' </summary>
    Public Sub Release() Implements ITNCDriver.Release

        'First, Make sure polling is turned off
        blnStopPolling = True
        ClosePollTimer()

        If Not objSerial Is Nothing Then

            If objSerial.IsOpen Then

                Try
                    objSerial.Write(bytExitHost)

                    Dim dttStart As Date = Now
                    Do Until Now.Subtract(dttStart).TotalMilliseconds >= 2000
                        Threading.Thread.Sleep(100)
                    Loop

                Catch
                    WriteException("[ServerTimewave.Release] Error writing exit host command: " & Err.Description)
                End Try

            End If

            If objSerial.IsOpen Then
                objSerial.Close()
                System.Threading.Thread.Sleep(intComCloseTime)
            End If

            objSerial = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Closes the call's telnet session, ignoring errors, and removes the entry while holding the
    ''' lock.
    ''' </summary>
    Private Sub RemoveConnectedCall(ByVal intConnectionId As Integer)

        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then

                Dim objConnectedCall As ConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)

                Try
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

    ''' <summary>
    ''' Replaces the pair 219,220 with 192 first, then the pair 219,221 with 219.
    ''' </summary>
    Private Function RemoveEscapes(ByVal strData As String) As String

        RemoveEscapes = Replace(strData, Chr(219) & Chr(220), Chr(192))
        RemoveEscapes = Replace(RemoveEscapes, Chr(219) & Chr(221), Chr(219))

    End Function


    ''' <summary>
    ''' Sends SOH, O, command, ETB, then waits up to 1000 ms for the receive thread to set
    ''' blnCommandReply, pumping window messages between 100 ms sleeps. It returns 1 with the text
    ''' in strHostCmdReply, -1 on timeout and -2 when not in host mode.
    ''' </summary>
    Private Function SendCommandHost(ByVal strCommand As String) As Integer
        'This command sends a command to the TNC's host mode while TNC is in host mode.

        If Not blnHostMode Then Return -2

        ' Cleared before writing, so a reply left over from an earlier command is not taken as
        ' this one's.
        blnCommandReply = False
        strHostCmdReply = ""

        Dim bytTemp() As Byte = GetBytes(strCommand)
        Dim bytCommand() As Byte = New Byte(0 To bytTemp.Length + 2) {}
        Array.Copy(bytTemp, 0, bytCommand, 2, bytTemp.Length)

        bytCommand(0) = &H1                 'SOH
        bytCommand(1) = &H4F                'O
        bytCommand(bytCommand.Length - 1) = &H17    'ETB

        Try
            objSerial.Write(bytCommand)
        Catch ex As Exception
            WriteException("[ServerTimewave.SendCommandHost] Error writing host command: " & ex.Message)
        End Try

        'Wait for a reply
        Dim dttStart As Date = Now
        Do Until blnCommandReply Or Now.Subtract(dttStart).TotalMilliseconds >= 1000
            Application.DoEvents()
            Thread.Sleep(100)
        Loop

        If blnCommandReply Then Return 1
        Return -1   'Command not found because timed out

    End Function

    Private Function SendCommandTerminal(ByVal strCommand As String) As Integer
        'This function sends the passed command to the TNC while in terminal mode (non-host)

        'Return Values
        '0 - Command not recognized (invalid command)
        '1 - Command acknowledged
        '-1 - Command timeout
        '-2 - TNC in Host mode

        If blnHostMode Then Return -2

        strCommand.Replace(vbCr, "")

        Dim strReply As String

        'First, clear the serial input stream
        ReDim bytSerialInData(-1)

        Dim bytData() As Byte = GetBytes(strCommand & vbCr)
        Dim dttStart As Date

        Try
            objSerial.Write(bytData)
            Thread.Sleep(100)
            While objSerial.BytesToWrite > 0
                Thread.Sleep(100)
            End While

        Catch
            WriteException("[ServerTimewave.SendCommandTerminal] Error writing terminal command: " & Err.Description)
        End Try

        DelayForReply(strCommand)

        'Wait for the CMD: prompt
        dttStart = Now
        ' After the fixed delay, decodes bytSerialInData, which DataReceived fills on another
        ' thread, every 50 ms for up to 2000 ms.
        Do Until strTerminalCmdReply.IndexOf("cmd:") <> -1 Or Now.Subtract(dttStart).TotalMilliseconds >= 2000
            Thread.Sleep(50)
            strTerminalCmdReply = Encoding.ASCII.GetString(bytSerialInData)
        Loop

        If strTerminalCmdReply.IndexOf("cmd:") <> -1 Then

            Dim intPtr As Integer = strTerminalCmdReply.IndexOf("cmd:")

            'See if there is a response
            If intPtr > 1 Then
                ' Keeps the text before the prompt, minus the character just before it. A reply
                ' containing ? counts as unrecognized. A prompt at index 0 or 1 means there is no
                ' reply text, which also returns 0.
                strTerminalCmdReply = strTerminalCmdReply.Substring(0, intPtr - 1)
                If strTerminalCmdReply.IndexOf("?") <> -1 Then
                    'NAK reply
                    WriteTNCEvents("/// " & strCommand & " not recognized")                    'AFAIK there is only the pactor terminal when the ? are returned...the others return only the cmd:.
                    Return 0
                Else
                    'Other data must the command reply.
                    Return 1

                End If
            Else
                strTerminalCmdReply = ""
                WriteTNCEvents("/// " & strCommand & " not recognized")
                Return 0
            End If
        Else
            WriteTNCEvents("/// " & strCommand & " timeout")
            Return -1

        End If

    End Function

    ''' <summary>
    ''' Frames the message plus a CR for the stream and writes it to the port at once, bypassing
    ''' OutboundQueue and the send permit. The header uses id - 10, as in MakeHostPacket. An empty
    ''' message sends nothing.
    ''' </summary>
    Private Sub SendImmediateMessage(ByVal intConnectionId As Integer, ByVal strMessage As String)

        If strMessage <> "" Then

            Try

                Dim bytTemp() As Byte = GetBytes(strMessage & vbCr)

                bytTemp = AddEscapesBin(bytTemp)

                'Must add host frame frames
                Dim bytData(0 To bytTemp.Length + 2) As Byte
                Array.Copy(bytTemp, 0, bytData, 2, bytTemp.Length)
                bytData(0) = &H1
                bytData(1) = &H20 + (intConnectionId - 10)
                bytData(bytData.Length - 1) = &H17

                objSerial.Write(bytData)
            Catch
                WriteException("ServerTimewave.SendSIgnOnMessage: " & Err.Description, True)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' The four serial-format commands must each return 1, so 0 or -1 fails; RESTART and HOST ON
    ''' are sent without checking. Both buffers are cleared before blnHostMode is set, so the parser
    ''' starts on fresh input. An HO host command must then come back with HO in its reply, and any
    ''' failure leaves blnHostMode False.
    ''' </summary>
    Private Function SetHostMode() As Boolean

        blnHostMode = False

        If SendCommandTerminal("AWLEN 8") < 1 Then Return False
        If SendCommandTerminal("PARITY 0") < 1 Then Return False
        If SendCommandTerminal("8BITCONV ON") < 1 Then Return False
        If SendCommandTerminal("HPOLL OFF") < 1 Then Return False

        SendCommandTerminal("RESTART")
        SendCommandTerminal("HOST ON")

        ReDim bytPartialFrame(-1)
        ReDim bytSerialInData(-1)

        blnHostMode = True

        'Once we have set the drsi to host mode it will return a reply
        If SendCommandHost("HO") = 1 Then
            If strHostCmdReply.IndexOf("HO") <> -1 Then
                Return True
            Else
                blnHostMode = False
                Return False

            End If
        Else
            blnHostMode = False
            Return False
        End If

    End Function

    ''' <summary>
    ''' Resolves the id from the port and stream and asks that call's telnet connection to
    ''' disconnect; an unknown id does nothing.
    ''' </summary>
    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String) Implements ITNCDriver.SysopDisconnect
        Dim intConnectionId As Integer = GetConnectionId(intPort, strStream)
        SyncLock objConnectedCallsLock
            If cllConnectedCalls.Contains(intConnectionId.ToString) Then
                Dim objConnectedCall As ConnectedCall
                objConnectedCall = cllConnectedCalls.Item(intConnectionId.ToString)
                objConnectedCall.TelnetConnection.SysopDisconnect()
            End If
        End SyncLock
    End Sub

#Region " Connected Call Snapshot"

    ''' <summary>
    ''' Copies the calls under the lock, so callers can loop without holding it while the receive
    ''' thread adds or removes entries.
    ''' </summary>
    Private Function GetConnectedCallsSnapshot() As List(Of ConnectedCall)

        Dim cllConnectedCallsSnapshot As New List(Of ConnectedCall)

        SyncLock objConnectedCallsLock
            For Each objConnectedCall As ConnectedCall In cllConnectedCalls
                cllConnectedCallsSnapshot.Add(objConnectedCall)
            Next
        End SyncLock

        Return cllConnectedCallsSnapshot

    End Function

#End Region

End Class
