''' <summary>
''' Sends and receives data over either a serial port or a TCP/IP connection, chosen by the
''' blnUseTCP setting that most methods check. InitializePort must run before Connect: it applies
''' the configured line settings, and it is the only place the IP component is created. Incoming
''' data arrives on event threads as byte-array chunks that go into a shared queue. Read takes them
''' off one chunk per call. Write sends bytes or text over whichever transport is selected.
''' </summary>
Public Class Port

    Public Sub New()
        Me.objSerial = New System.IO.Ports.SerialPort()
        ' The queue is synchronized because the data-received handlers enqueue on event threads
        ' while Read dequeues on the caller's thread.
        Me.queReceivedData = Queue.Synchronized(New Queue())
    End Sub

    Private WithEvents objSerial As System.IO.Ports.SerialPort
    Private WithEvents objIPPort As nsoftware.IPWorks.Ipport
    Private queReceivedData As Queue

    ''' <summary>
    ''' Backing store for LastCount; nothing in this class reads or changes it.
    ''' </summary>
    Private intLastCount As Integer

    Public Function BytesToRead() As Integer
        Return objSerial.BytesToRead
    End Function

    ''' <summary>
    ''' Closes both transports if they exist, whatever blnUseTCP says, unlike Disconnect, which acts
    ''' on one of them.
    ''' </summary>
    Public Sub Close()
        If Not objSerial Is Nothing Then
            Me.objSerial.Close()
        End If

        If Not objIPPort Is Nothing Then
            objIPPort.Disconnect()
        End If
    End Sub

    Public Function Connect() As Boolean
        'connects to serial port
        If blnUseTCP = False Then
            Try
                ' Opens only when closed, since opening an already open SerialPort throws; bytes
                ' left over from before the open are discarded so reads start clean.
                If objSerial.IsOpen = False Then
                    objSerial.Open()
                    objSerial.DiscardInBuffer()
                    objSerial.DiscardOutBuffer()
                End If
                Return objSerial.IsOpen
            Catch
                MsgBox("Unable to open " & strSerialPort)
                Return False
            End Try
        Else ' connects using tcp/ip

            Try
                ' Setting Connected to True asks the IP component to connect, and reading it back
                ' reports the result; any exception is shown and reported as False.
                Me.objIPPort.Connected = True
                Return Me.objIPPort.Connected

            Catch
                MsgBox(Err.Description, MsgBoxStyle.Information)
                Return False
            End Try
        End If
    End Function

    Public Sub Disconnect()
        ' When blnUseTCP is False but the serial port is closed, control falls through to
        ' disconnect the IP component if one exists.
        If blnUseTCP = False And Me.objSerial.IsOpen = True Then
            Me.objSerial.DiscardInBuffer()
            Me.objSerial.DiscardOutBuffer()
            Me.objSerial.Close()
        ElseIf Not Me.objIPPort Is Nothing Then
            Me.objIPPort.Disconnect()
        End If


    End Sub

    Public Property LastCount() As Integer
        Get
            Return Me.intLastCount
        End Get
        Set(value As Integer)
            Me.intLastCount = value
        End Set
    End Property

    Public Function InitializePort() As Boolean
        If blnUseTCP = False Then
            If Me.objSerial Is Nothing Then
                Me.objSerial = New System.IO.Ports.SerialPort()
            End If

            ' SerialPort throws if PortName is changed while open, so an open port is emptied and
            ' closed before it is reconfigured.
            If Not Me.objSerial Is Nothing AndAlso Me.objSerial.IsOpen = True Then
                Me.objSerial.DiscardInBuffer()
                Me.objSerial.DiscardOutBuffer()
                Me.objSerial.Close()
                System.Threading.Thread.Sleep(200)
            End If
            Dim objPort As System.IO.Ports.SerialPort = Me.objSerial

            Main.txtDisplay.WordWrap = blnWordWrap
            objPort.WriteTimeout = intWriteTimeout

            objPort.BaudRate = intBaudRate
            ' Data bits are fixed at 8; the other line settings come from the global
            ' configuration.
            objPort.DataBits = 8
            objPort.StopBits = intStopBits
            objPort.PortName = strSerialPort
            objPort.Parity = intParity
            objPort.Handshake = intHandshake
            objPort.RtsEnable = blnRTSEnabled
            objPort.DtrEnable = blnDTREnabled

            Main.mnuPortName.Text = strSerialPort

        Else
            ' Any live connection is dropped and a new component is created so the new host and
            ' port take effect; Connect must still be called to open it.
            If Not Me.objIPPort Is Nothing AndAlso Me.objIPPort.Connected Then
                Me.objIPPort.Disconnect()
            End If
            Me.objIPPort = New nsoftware.IPWorks.Ipport()
            Try
                With objIPPort
                    .RemoteHost = strIPAddress
                    .RemotePort = intIPPort
                    .KeepAlive = True
                    .AcceptData = True


                    Main.mnuPortName.Text = strIPAddress + ":" + intIPPort.ToString
                End With
            Catch
                Main.mnuPortName.Text = "Port Error"
                MsgBox("TCP/IP Port intialization error: " & Err.Description)
                Return False
            End Try
        End If
        Return True
    End Function

    Public Function IsOpen() As Boolean
        If blnUseTCP = False Then
            Return Me.objSerial.IsOpen
        Else
            Return Me.objIPPort.Connected
        End If
    End Function

    Private Sub OnSerialDataReceived(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles objSerial.DataReceived
        ' Reads exactly the bytes available when the event fires, so chunk sizes depend on timing;
        ' for example, a 10-byte message may be queued as 4 bytes and then 6.
        Dim intNumberToRead As Integer = objSerial.BytesToRead

        If intNumberToRead > 0 Then
            Dim bytData(intNumberToRead - 1) As Byte
            objSerial.Read(bytData, 0, intNumberToRead)
            Me.queReceivedData.Enqueue(bytData)
        End If
    End Sub
    Private Sub OnTCPDataReceived(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPort.OnDataIn

        ' TextB holds the received data as bytes and is queued like the serial chunks.
        Me.queReceivedData.Enqueue(e.TextB)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the queue is empty, so callers must poll and check for Nothing.
    ''' </summary>
    Public Function Read() As Byte()
        If Me.queReceivedData.Count > 0 Then
            Return Me.queReceivedData.Dequeue()
        Else
            Return Nothing
        End If
    End Function

    Public Sub Write(ByVal bytData() As Byte)
        If blnUseTCP = False Then ' serial port
            Me.objSerial.Write(bytData, 0, bytData.Length)
            Return
        Else
            ' Assigning DataToSendB hands the bytes to the IP component to send.
            Me.objIPPort.DataToSendB = bytData
        End If
    End Sub

    Public Sub Write(ByVal strData As String)

        If blnUseTCP = False Then
            ' The string is encoded with the SerialPort's Encoding property, which this class
            ' never sets.
            Me.objSerial.Write(strData)
        Else
            Me.objIPPort.DataToSend = strData
        End If
    End Sub

End Class
