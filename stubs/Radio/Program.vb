' Radio stand-in: a small console program that plays the radio station at the far end of a packet
' channel (AGWPE engine, VARA FM modem, Kantronics TNC in host mode, KISS TNC), not the real
' engine, modem or TNC. Usage: RadioStandIn <agwpe|vara|kantronics|kiss> [port]. Console lines:
' "connect W1ABC" connects that station to the channel, "disconnect" ends it, any other line is
' the station's text; what the gateway sends to the station is printed.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module RadioProgram
    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.WriteLine("Usage: RadioStandIn <agwpe|vara|kantronics|kiss> [port]")
            Return 1
        End If
        Dim strMode As String = args(0).ToLower
        Dim intPort As Integer
        Dim objStation As RadioStation
        Select Case strMode
            Case "agwpe"
                intPort = 8000
                objStation = New AgwpeStation
            Case "vara"
                intPort = 8300
                objStation = New VaraFMStation
            Case "kantronics"
                intPort = 8200
                objStation = New KantronicsStation
            Case "kiss"
                intPort = 8100
                objStation = Nothing
            Case Else
                Console.WriteLine("Unknown mode " & strMode)
                Return 1
        End Select
        If args.Length > 1 Then intPort = CInt(args(1))

        If objStation Is Nothing Then
            KissStation.Run(intPort)
            Return 0
        End If

        objStation.Start(intPort)
        Console.WriteLine("*** " & strMode & " stand-in listening on 127.0.0.1:" & intPort.ToString)
        Do
            Dim strLine As String = Console.ReadLine()
            ' Without a console (input at its end) the stand-in keeps serving until killed.
            If strLine Is Nothing Then Thread.Sleep(Timeout.Infinite)
            If strLine.ToLower.StartsWith("connect ") Then
                objStation.ConnectStation(strLine.Substring(8).Trim.ToUpper)
            ElseIf strLine.Trim.ToLower = "disconnect" Then
                objStation.Disconnect()
            Else
                objStation.SendText(strLine)
            End If
        Loop
    End Function
End Module

''' <summary>
''' What the three stand-ins share: listeners on 127.0.0.1 with one thread per accepted client,
''' sending under a lock, and the printed output (also kept for tests to read).
''' </summary>
Public MustInherit Class RadioStation
    Protected strStationCall As String = "" ' the station now connected, "" when none
    Private lstListeners As New List(Of TcpListener)
    Private lstClients As New List(Of TcpClient)
    Private objSendLock As New Object
    Private sbOutput As New StringBuilder

    Public MustOverride Sub Start(ByVal intPort As Integer)
    Public MustOverride Sub ConnectStation(ByVal strCall As String)
    Public MustOverride Sub SendText(ByVal strText As String)
    Public MustOverride Sub Disconnect()

    ''' <summary>
    ''' Everything printed so far: the gateway's text to the station and the stand-in's *** notes.
    ''' </summary>
    Public ReadOnly Property Output As String
        Get
            SyncLock sbOutput
                Return sbOutput.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Waits until the output holds strText; False after intTimeoutMs.
    ''' </summary>
    Public Function WaitFor(ByVal strText As String, ByVal intTimeoutMs As Integer) As Boolean
        Dim dttEnd As Date = Now.AddMilliseconds(intTimeoutMs)
        Do Until Output.Contains(strText)
            If Now > dttEnd Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Sub [Stop]()
        SyncLock lstListeners
            For Each objListener As TcpListener In lstListeners
                Try : objListener.Stop() : Catch : End Try
            Next
            For Each objClient As TcpClient In lstClients
                Try : objClient.Close() : Catch : End Try
            Next
            lstListeners.Clear()
            lstClients.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Listens on 127.0.0.1:intPort and runs objServe on its own thread for each client.
    ''' </summary>
    Protected Sub Listen(ByVal intPort As Integer, ByVal objServe As Action(Of TcpClient))
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        SyncLock lstListeners
            lstListeners.Add(objListener)
        End SyncLock
        Dim thrAccept As New Thread(
            Sub()
                Do
                    Dim objClient As TcpClient
                    Try
                        objClient = objListener.AcceptTcpClient()
                    Catch
                        Exit Do
                    End Try
                    SyncLock lstListeners
                        lstClients.Add(objClient)
                    End SyncLock
                    Dim thrClient As New Thread(Sub() Serve(objClient, objServe))
                    thrClient.IsBackground = True
                    thrClient.Start()
                Loop
            End Sub)
        thrAccept.IsBackground = True
        thrAccept.Start()
    End Sub

    Private Sub Serve(ByVal objClient As TcpClient, ByVal objServe As Action(Of TcpClient))
        Try
            objServe(objClient)
        Catch ex As Exception
            Print("*** client error: " & ex.Message)
        End Try
        Try : objClient.Close() : Catch : End Try
    End Sub

    ''' <summary>
    ''' The next bytes from the client, or Nothing once it has closed.
    ''' </summary>
    Protected Function ReadChunk(ByVal objClient As TcpClient) As Byte()
        Dim bytBuffer(4095) As Byte
        Dim intCount As Integer
        Try
            intCount = objClient.GetStream.Read(bytBuffer, 0, bytBuffer.Length)
        Catch
            Return Nothing
        End Try
        If intCount <= 0 Then Return Nothing
        ReDim Preserve bytBuffer(intCount - 1)
        Return bytBuffer
    End Function

    Protected Sub Send(ByVal objClient As TcpClient, ByVal bytData() As Byte)
        If objClient Is Nothing Then
            Print("*** no gateway connected")
            Exit Sub
        End If
        SyncLock objSendLock
            Try
                objClient.GetStream.Write(bytData, 0, bytData.Length)
            Catch ex As Exception
                Print("*** send failed: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Prints a line (CRs become line ends) and keeps it in Output.
    ''' </summary>
    Protected Sub Print(ByVal strText As String)
        Dim strLine As String = strText.Replace(vbCrLf, vbCr).Replace(vbLf, vbCr).TrimEnd(ControlChars.Cr).Replace(vbCr, vbCrLf)
        SyncLock sbOutput
            sbOutput.Append(strLine & vbCrLf)
            Console.WriteLine(strLine)
        End SyncLock
    End Sub

    ' One character per byte, both ways.
    Protected Shared Function ToBytes(ByVal strText As String) As Byte()
        Return Encoding.GetEncoding(28591).GetBytes(strText)
    End Function

    Protected Shared Function ToText(ByVal bytData() As Byte, ByVal intIndex As Integer, ByVal intCount As Integer) As String
        Return Encoding.GetEncoding(28591).GetString(bytData, intIndex, intCount)
    End Function
End Class
