' Links to one serial port or one TCP connection, chosen by the PortName text: a value with a
' colon selects TCP, anything else a serial device. Open rebuilds the SerialPort or Ipport object
' from the stored settings through InitializePort, so PortName and BaudRate must be set first.
' Bytes from either transport are queued as arrays on queReceivedData and DataReceived is raised,
' letting a consumer dequeue on its own thread. Write, Close, Disconnect and IsOpen branch on the
' same mode flag.
Imports System.IO.Ports

Public Class Port
    Dim blnUseTCP As Boolean
    Dim intBaudRate As Integer = 9600
    Dim intIPPort As Integer
    Dim strIPAddress As String = ""
    Dim strPortName As String = ""

    Dim WithEvents objSerial As System.IO.Ports.SerialPort
    Dim WithEvents objIPPort As nsoftware.IPWorks.Ipport

    ''' <summary>
    ''' Queue.Synchronized lets the receive handlers, which run on event threads, enqueue while
    ''' another thread dequeues; every item is a Byte array.
    ''' </summary>
    Public queReceivedData As Queue = Queue.Synchronized(New Queue)

    Public Delegate Sub DataReceivedEventHandler()

    Public Event DataReceived As DataReceivedEventHandler

    Public Property BaudRate() As Integer
        Get
            Return intBaudRate
        End Get
        Set(ValueIn As Integer)
            intBaudRate = ValueIn
        End Set
    End Property

    Public ReadOnly Property BytesToWrite() As Integer
        Get
            ' Serial mode reads objSerial without a null check, so Open must have run first; TCP
            ' mode reports 0.
            If blnUseTCP = False Then
                Return objSerial.BytesToWrite
            Else
                Return 0
            End If
        End Get
    End Property

    Public Property PortName() As String
        Get
            Return strPortName
        End Get
        Set(ValueIn As String)
            Dim tmpPort As String()

            strPortName = ValueIn.Trim

            ' For "host:8000", Split yields the host and "8000", which is converted implicitly to
            ' the integer port; "COM3" has no colon and selects serial.
            If strPortName.IndexOf(":") <> -1 Then
                blnUseTCP = True

                tmpPort = strPortName.Split(":")
                strIPAddress = tmpPort(0)
                intIPPort = tmpPort(1)
            Else
                blnUseTCP = False
            End If
        End Set
    End Property

    Public Sub Close()
        If objSerial IsNot Nothing AndAlso objSerial.IsOpen Then
            objSerial.DiscardOutBuffer()
            objSerial.DiscardInBuffer()
            objSerial.Close()

            System.Threading.Thread.Sleep(intComCloseTime)
        End If

        ' Runs whenever an Ipport object exists, whatever the current mode.
        If objIPPort IsNot Nothing Then objIPPort.Disconnect()
    End Sub

    Public Sub Open()
        InitializePort()

        If blnUseTCP = False Then
            ' Up to five tries, 90 ms apart; the When filter swallows failures on tries 1 to 4, so
            ' an exception on the fifth reaches the caller.
            For cnt As Integer = 1 To 5
                Try
                    objSerial.Open()
                Catch ex As Exception When cnt < 5
                End Try

                If objSerial.IsOpen Then Exit For
                System.Threading.Thread.Sleep(90)
            Next

            '*** Add to test ACK problem
            objSerial.DiscardInBuffer()
            objSerial.DiscardOutBuffer()
        Else
            ' Setting Connected starts the connect; the loop then polls once a second, for up to
            ' 11 seconds, and returns either way, so callers must check IsOpen.
            objIPPort.Connected = True

            For cnt As Integer = 0 To 10
                System.Threading.Thread.Sleep(1000)
                If objIPPort.Connected Then Exit For
            Next
        End If
    End Sub

    Public Sub Disconnect()
        ' Unlike Close, this follows the mode flag and does no null check, so Open must have run.
        If blnUseTCP = False Then
            objSerial.DiscardInBuffer()
            objSerial.DiscardOutBuffer()
            objSerial.Close()
            System.Threading.Thread.Sleep(intComCloseTime)
        Else
            objIPPort.Disconnect()
        End If
    End Sub

    Private Sub InitializePort()
        If blnUseTCP = False Then
            If objSerial IsNot Nothing Then
                If objSerial.IsOpen = True Then
                    objSerial.Close()
                    System.Threading.Thread.Sleep(intComCloseTime)
                End If
            End If

            ' A new SerialPort is built on every Open, so BaudRate or PortName changes apply only
            ' then: 8 data bits, no parity, one stop bit, RTS/CTS handshake with RTS and DTR
            ' raised, one-second write timeout.
            objSerial = New System.IO.Ports.SerialPort

            With objSerial
                .WriteTimeout = 1000
                .BaudRate = intBaudRate
                .DataBits = 8
                .StopBits = System.IO.Ports.StopBits.One
                .PortName = strPortName
                .Parity = System.IO.Ports.Parity.None
                .Handshake = System.IO.Ports.Handshake.RequestToSend
                .RtsEnable = True
                .DtrEnable = True
            End With
        Else
            ' Reassigning the WithEvents field below also unhooks OnDataIn from the old, disposed
            ' object.
            If objIPPort IsNot Nothing Then
                objIPPort.Disconnect()
                objIPPort.Dispose()
            End If

            objIPPort = New nsoftware.IPWorks.Ipport

            With objIPPort
                .RemoteHost = strIPAddress
                .RemotePort = intIPPort
                .KeepAlive = True
                .AcceptData = True
            End With
        End If
    End Sub

    Public Function IsOpen() As Boolean
        If blnUseTCP = False Then
            If objSerial Is Nothing Then
                Return False
            Else
                Return objSerial.IsOpen
            End If
        Else
            Return objIPPort IsNot Nothing AndAlso objIPPort.Connected
        End If
    End Function

    ''' <summary>
    ''' A buffer of the bytes read is queued and DataReceived raised on every call whose read
    ''' succeeds. A zero count queues an empty array.
    ''' </summary>
    Private Sub OnSerialDataReceived(ByVal s As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles objSerial.DataReceived
        Dim bytCount As Integer = objSerial.BytesToRead
        Dim bytBuffer(bytCount - 1) As Byte
        Dim bytRead As Integer

        Try
            bytRead = objSerial.Read(bytBuffer, 0, bytCount)
        Catch
            ' On a failed read nothing is queued and no event is raised.
            WriteException("[Port.OnSerialDataReceived] " + Err.Description, False)
            Exit Sub
        End Try

        ' Trims to the count actually read, e.g. 10 bytes reported and 6 read leaves a 6-byte
        ' array.
        If bytRead < bytCount Then ReDim Preserve bytBuffer(bytRead - 1)

        queReceivedData.Enqueue(bytBuffer)

        RaiseEvent DataReceived()
    End Sub

    Private Sub OnTCPDataReceived(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPort.OnDataIn
        ' Each OnDataIn delivery becomes one queued array, untrimmed.
        queReceivedData.Enqueue(e.TextB)

        RaiseEvent DataReceived()
    End Sub

    Public Sub Write(ByVal bytData() As Byte)
        If blnUseTCP = False Then
            objSerial.Write(bytData, 0, bytData.Length)
        Else
            objIPPort.DataToSendB = bytData
        End If
    End Sub

    ''' <summary>
    ''' Serial sends use SerialPort's own text encoding; TCP assigns the string as text.
    ''' </summary>
    Public Sub Write(ByVal strData As String)
        If blnUseTCP = False Then
            objSerial.Write(strData)
        Else
            objIPPort.DataToSend = strData
        End If

    End Sub

End Class
