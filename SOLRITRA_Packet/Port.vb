Option Compare Text

Imports System.IO.Ports

Public Class Port
    ''' <summary>
    ''' Cap on the total bytes held in queReceivedData: 1024 * 1024 = 1,048,576. A chunk that would
    ''' push the total past this clears the whole backlog instead of being added.
    ''' </summary>
    Private Const intMaxReceivedDataQueueBytes As Integer = 1024 * 1024

    ''' <summary>
    ''' Set only by the PortName setter. True when the name contains a colon, and it picks which of
    ''' objSerial or objIPPort every other member uses.
    ''' </summary>
    Private blnUseTCP As Boolean
    Private intBaudRate As Integer = 9600
    Private intIPPort As Integer
    Private strIPAddress As String = ""
    Private strPortName As String = ""
    Private WithEvents objSerial As IO.Ports.SerialPort
    Private WithEvents objIPPort As nsoftware.IPWorks.Ipport
    ''' <summary>
    ''' Holds one Byte() per received chunk. Every read and change of the queue and of
    ''' intReceivedDataQueueBytes happens inside SyncLock on its SyncRoot, so the two stay
    ''' consistent between the receive handlers and the consumer.
    ''' </summary>
    Private queReceivedData As Queue = Queue.Synchronized(New Queue)
    Private intReceivedDataQueueBytes As Integer = 0
    ''' <summary>
    ''' Never reset once set, so each Port instance reports an overflow at most once, even if later
    ''' chunks also overflow.
    ''' </summary>
    Private blnReceivedDataOverflowReported As Boolean = False
    ''' <summary>
    ''' Carries no data. Handlers should call TryDequeueReceivedData until it returns False.
    ''' </summary>
    Public Event DataReceived()

    ''' <summary>
    ''' Returns True when the chunk was queued or was Nothing or empty, and False when it
    ''' overflowed. blnReportOverflow is True only on the first overflow. Example: with 1,048,000
    ''' bytes queued, a 1,000-byte chunk exceeds the remaining 576, so the queue is cleared to 0 and
    ''' the chunk is dropped.
    ''' </summary>
    Private Function TryQueueReceivedData(ByVal bytReceived() As Byte, ByRef blnReportOverflow As Boolean) As Boolean
        Dim blnQueued As Boolean

        blnReportOverflow = False

        If bytReceived Is Nothing OrElse bytReceived.Length = 0 Then Return True

        SyncLock queReceivedData.SyncRoot
            ' Comparing against the remaining room rather than the sum keeps the arithmetic within
            ' Integer range.
            If bytReceived.Length > (intMaxReceivedDataQueueBytes - intReceivedDataQueueBytes) Then
                queReceivedData.Clear()
                intReceivedDataQueueBytes = 0

                If Not blnReceivedDataOverflowReported Then
                    blnReceivedDataOverflowReported = True
                    blnReportOverflow = True
                End If

                Return False
            End If

            queReceivedData.Enqueue(bytReceived)
            intReceivedDataQueueBytes += bytReceived.Length
            blnQueued = True
        End SyncLock

        Return blnQueued
    End Function

    ''' <summary>
    ''' Removes the oldest chunk in arrival order. It returns False with bytReceived left as Nothing
    ''' when the queue is empty.
    ''' </summary>
    Public Function TryDequeueReceivedData(ByRef bytReceived() As Byte) As Boolean
        bytReceived = Nothing

        SyncLock queReceivedData.SyncRoot
            If queReceivedData.Count = 0 Then Return False

            bytReceived = CType(queReceivedData.Dequeue, Byte())
            ' The clamp keeps the byte counter from going negative.
            intReceivedDataQueueBytes = Math.Max(0, intReceivedDataQueueBytes - bytReceived.Length)
            Return True
        End SyncLock
    End Function

    ''' <summary>
    ''' Setting blnRestartServer also makes both receive handlers ignore further input until the
    ''' flag is cleared elsewhere.
    ''' </summary>
    Private Sub ReportReceivedDataOverflow()
        WriteException("[Port] TNC input queue exceeded " & intMaxReceivedDataQueueBytes.ToString & " bytes; pending input cleared.", False)
        queTNCEvents.Enqueue("R*** TNC input queue exceeded 1 MB. Restarting packet server.")
        blnRestartServer = True
    End Sub

    ''' <summary>
    ''' Disconnect and Dispose are each wrapped separately, so a failure in one still lets the other
    ''' run. The field is always cleared afterwards.
    ''' </summary>
    Private Sub CloseIPPort()
        If objIPPort Is Nothing Then Return

        Try
            objIPPort.Disconnect()
        Catch
        End Try

        Try
            objIPPort.Dispose()
        Catch
        End Try

        objIPPort = Nothing
    End Sub

    ''' <summary>
    ''' Read only by InitializePort, so a change takes effect on the next Open.
    ''' </summary>
    Public Property BaudRate() As Integer
        Get
            Return intBaudRate
        End Get
        Set(ByVal value As Integer)
            intBaudRate = value
        End Set
    End Property
    ''' <summary>
    ''' Over TCP this always reports 0.
    ''' </summary>
    Public ReadOnly Property BytesToWrite() As Integer
        Get
            If Not blnUseTCP Then
                Try
                    Return objSerial.BytesToWrite
                Catch
                    WriteException("[Port.BytesToWrite] " & Err.Description, False)
                    Return 0
                End Try
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' A value with a colon selects TCP. For example, "tnchost:8001" gives host "tnchost" and port
    ''' 8001, and only the first two colon-separated parts are used. Anything else, such as "COM3",
    ''' is taken as a serial port name. Like BaudRate, it applies at the next Open.
    ''' </summary>
    Public Property PortName() As String
        Get
            Return strPortName
        End Get
        Set(ByVal value As String)
            strPortName = value.Trim

            If strPortName.IndexOf(":") <> -1 Then
                blnUseTCP = True
                Dim strParts() As String = strPortName.Split(New Char() {CChar(":")})
                strIPAddress = strParts(0)
                intIPPort = CInt(strParts(1))
            Else
                blnUseTCP = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Releases both transports whatever the current mode. Serial buffers are discarded before
    ''' closing, and the wait of intComCloseTime comes before Dispose.
    ''' </summary>
    Public Sub Close()
        If Not objSerial Is Nothing Then
            Try
                objSerial.DiscardOutBuffer()
                objSerial.DiscardInBuffer()
            Catch
            End Try
            Try
                objSerial.Close()
            Catch
            End Try
            Try
                Threading.Thread.Sleep(intComCloseTime)
                Try
                    objSerial.Dispose()
                Catch
                End Try
            Catch
            End Try
            objSerial = Nothing
        End If

        CloseIPPort()
    End Sub
    ''' <summary>
    ''' InitializePort rebuilds the transport object on every call, so Open may be called again
    ''' after Close or Disconnect.
    ''' </summary>
    Public Sub Open()
        Dim strError As String = ""
        InitializePort()

        If Not blnUseTCP Then
            ' Up to five attempts. An exception records its message and retries at once. The 90 ms
            ' pause happens only when Open returned but the port still reports closed.
            For i = 1 To 5
                strError = ""

                Try
                    objSerial.Open()
                    If objSerial.IsOpen Then Exit For
                    Threading.Thread.Sleep(90)
                Catch
                    strError = Err.Description
                End Try
            Next

            ' A failure is only logged. Callers must check IsOpen to learn the outcome.
            If Not objSerial.IsOpen Then
                If strError <> "" Then
                    WriteException("[Port.Open] Failed to open serial port " + strPortName + ": " + strError, False)
                Else
                    WriteException("[Port.Open] Failed to open serial port " + strPortName, False)
                End If
            End If

            Try
                objSerial.DiscardInBuffer()
                objSerial.DiscardOutBuffer()
            Catch
            End Try
        Else
            ' Setting Connected requests the connection. The loop then polls once a second for up
            ' to 11 seconds and returns whether or not it connected.
            objIPPort.Connected = True

            For i = 0 To 10
                Threading.Thread.Sleep(1000)
                If objIPPort.Connected Then Exit For
            Next
        End If
    End Sub
    ''' <summary>
    ''' Unlike Close, this only tears down the transport for the current mode.
    ''' </summary>
    Public Sub Disconnect()
        If Not blnUseTCP Then
            If Not objSerial Is Nothing Then
                Try
                    objSerial.Close()
                Catch
                End Try
                Try
                    Threading.Thread.Sleep(intComCloseTime)
                    objSerial.DiscardInBuffer()
                    objSerial.DiscardOutBuffer()
                Catch
                End Try
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
            End If
        Else
            CloseIPPort()
        End If
    End Sub
    ''' <summary>
    ''' Always drops any TCP object first, even in serial mode. An open serial port is closed and
    ''' given intComCloseTime before it is disposed and replaced.
    ''' </summary>
    Private Sub InitializePort()
        CloseIPPort()

        If Not blnUseTCP Then
            If Not objSerial Is Nothing Then
                If objSerial.IsOpen Then
                    Try
                        objSerial.Close()
                    Catch
                    End Try

                    Threading.Thread.Sleep(intComCloseTime)
                End If
            End If
            If Not objSerial Is Nothing Then
                Try
                    objSerial.Dispose()
                Catch
                End Try
                objSerial = Nothing
            End If
            objSerial = New IO.Ports.SerialPort
            With objSerial
                ' 8 data bits, no parity, one stop bit, RTS/CTS handshaking, and a 1000 ms write
                ' timeout.
                .WriteTimeout = 1000
                .BaudRate = intBaudRate
                .DataBits = 8
                .StopBits = StopBits.One
                .PortName = strPortName
                .Parity = Parity.None
                .Handshake = Handshake.RequestToSend
                .RtsEnable = True
                .DtrEnable = True
            End With
        Else
            objIPPort = New nsoftware.IPWorks.Ipport

            With objIPPort
                .RemoteHost = strIPAddress
                .RemotePort = intIPPort
                .KeepAlive = True
                ' AcceptData must be True for OnDataIn to deliver incoming bytes.
                .AcceptData = True
            End With
        End If
    End Sub
    ''' <summary>
    ''' Returns False when no transport object exists, as before the first Open or after Close.
    ''' </summary>
    Public Function IsOpen() As Boolean
        If Not blnUseTCP Then
            If objSerial Is Nothing Then
                Return False
            Else
                Return objSerial.IsOpen
            End If
        Else
            If objIPPort Is Nothing Then
                Return False
            Else
                Return objIPPort.Connected
            End If
        End If
    End Function
    ''' <summary>
    ''' SerialPort raises this on a worker thread, which is why the queue is locked.
    ''' </summary>
    Private Sub OnSerialDataReceived(ByVal s As Object, ByVal e As IO.Ports.SerialDataReceivedEventArgs) Handles objSerial.DataReceived
        Dim intNumBytes As Integer
        Dim bytInput() As Byte
        Dim blnReportOverflow As Boolean

        Try
            If blnRestartServer Then Exit Sub

            Try
                intNumBytes = objSerial.BytesToRead
            Catch
                WriteException("[Port.OnSerialDataReceived] Error getting bytes to read: " & Err.Description, False)
                Exit Sub
            End Try

            ' When BytesToRead is 0, this gives an empty array. It is accepted by
            ' TryQueueReceivedData, but no event is raised for it.
            ReDim bytInput(intNumBytes - 1)

            Try
                intNumBytes = objSerial.Read(bytInput, 0, intNumBytes)
                If intNumBytes < bytInput.Length Then ReDim Preserve bytInput(intNumBytes - 1)
            Catch
                WriteException("[Port.OnSerialDataReceived] Error reading serial data: " & Err.Description, False)
                Exit Sub
            End Try

            ' DataReceived fires only after the chunk is actually in the queue.
            If TryQueueReceivedData(bytInput, blnReportOverflow) Then
                If bytInput.Length > 0 Then
                    RaiseEvent DataReceived()
                End If
            ElseIf blnReportOverflow Then
                ReportReceivedDataOverflow()
            End If
        Catch
            WriteException("[Port.OnSerialDataReceived] " & Err.Description, False)
        End Try
    End Sub
    Private Sub OnTCPDataReceived(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPort.OnDataIn
        Dim blnReportOverflow As Boolean

        If blnRestartServer Then Return

        ' e.TextB carries the raw bytes of this TCP delivery and goes through the same cap as
        ' serial input.
        If TryQueueReceivedData(e.TextB, blnReportOverflow) Then
            If e.TextB IsNot Nothing AndAlso e.TextB.Length > 0 Then
                RaiseEvent DataReceived()
            End If
        ElseIf blnReportOverflow Then
            ReportReceivedDataOverflow()
        End If
    End Sub
    ''' <summary>
    ''' Serial writes block for up to the 1000 ms write timeout, and their failures are logged. The
    ''' TCP branch sends by assigning DataToSendB and has no exception handling here.
    ''' </summary>
    Public Sub Write(ByVal bytData() As Byte)
        If Not blnUseTCP Then
            Try
                objSerial.Write(bytData, 0, bytData.Length)
            Catch
                WriteException("[Port.Write(Byte)] " & Err.Description, False)
            End Try
        Else
            objIPPort.DataToSendB = bytData
        End If
    End Sub
    ''' <summary>
    ''' Same split as the byte overload, using the text members of each transport.
    ''' </summary>
    Public Sub Write(ByVal strData As String)
        If Not blnUseTCP Then
            Try
                objSerial.Write(strData)
            Catch
                WriteException("[Port.Write(String)] " & Err.Description, False)
            End Try
        Else
            objIPPort.DataToSend = strData
        End If
    End Sub
End Class
