' Replacement for a KISS TNC and the station on the air behind it: a small working stand-in over
' TCP (default 127.0.0.1:8100), not a real TNC. It takes the gateway's KISS frames, plays one
' station that connects to the channel callsign with AX.25, and prints the gateway's text, its
' KISS parameter frames and its beacons. Console: "connect W1ABC [N0GW-10]" (the channel callsign
' defaults to the one last heard beaconing), text lines, "disconnect".
Imports System.Net.Sockets
Imports TNCKissInterface

''' <summary>
''' Plays one AX.25 station behind a KISS TNC. Each client's ServeClient thread decodes KISS bytes
''' with its own KissCodec and passes whole frames to TakeFrame. TakeFrame prints parameter frames
''' and beacons, and it keeps the last beacon source as the default channel callsign. Connected-mode
''' frames to the station change blnConnected and the mod-8 counters under objLock, and SendAx25
''' writes to the newest open client.
''' </summary>
Public Class KissStation
    Inherits RadioStation

    Private lstGateways As New List(Of TcpClient)  ' open KISS clients; the newest is the gateway's link
    Private objLock As New Object
    Private objCodec As New KissCodec()
    Private strChannelCall As String = ""
    Private strHeardCall As String = ""
    Private blnConnected As Boolean = False
    Private intVS, intVR As Integer
    Private strPartLine As String = ""  ' the gateway's text after its last CR

    Public Shared Sub Run(ByVal intPort As Integer)
        Dim objStation As New KissStation
        objStation.Start(intPort)
        Console.WriteLine("*** kiss stand-in listening on 127.0.0.1:" & intPort.ToString)
        Do
            Dim strLine As String = Console.ReadLine()
            If strLine Is Nothing Then Exit Do
            If strLine.ToLower.StartsWith("connect ") Then
                objStation.ConnectStation(strLine.Substring(8).Trim.ToUpper)
            ElseIf strLine.Trim.ToLower = "disconnect" Then
                objStation.Disconnect()
            Else
                objStation.SendText(strLine)
            End If
        Loop
        objStation.Stop()
    End Sub

    Public Overrides Sub Start(ByVal intPort As Integer)
        Listen(intPort, AddressOf ServeClient)
    End Sub

    ' strCall: the station's callsign, optionally followed by the channel callsign.
    Public Overrides Sub ConnectStation(ByVal strCall As String)
        Dim strParts() As String = strCall.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        strChannelCall = If(strParts.Length > 1, strParts(1), strHeardCall)
        If strChannelCall = "" Then
            Print("*** no channel callsign heard yet: connect <station> <channel>")
            Exit Sub
        End If
        SyncLock objLock
            strStationCall = strParts(0)
            blnConnected = False
            intVS = 0 : intVR = 0
            SendAx25(Ax25Frame.SABM Or Ax25Frame.PF, True)
        End SyncLock
    End Sub

    ' The line goes out with a CR, in I frames of at most 128 bytes.
    Public Overrides Sub SendText(ByVal strText As String)
        SyncLock objLock
            If Not blnConnected Then
                Print("*** not connected")
                Exit Sub
            End If
            Dim bytText() As Byte = ToBytes(strText & vbCr)
            For intStart As Integer = 0 To bytText.Length - 1 Step 128
                SendAx25(CByte((intVR << 5) Or (intVS << 1)), True, bytText.Skip(intStart).Take(128).ToArray())
                intVS = (intVS + 1) Mod 8
            Next
        End SyncLock
    End Sub

    Public Overrides Sub Disconnect()
        SyncLock objLock
            If strStationCall <> "" Then SendAx25(Ax25Frame.DISC Or Ax25Frame.PF, True)
        End SyncLock
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return blnConnected
        End Get
    End Property

    Private Sub SendAx25(ByVal bytControl As Byte, ByVal blnCommand As Boolean, Optional ByVal bytInfo() As Byte = Nothing)
        Dim objFrame As New Ax25Frame(strStationCall, strChannelCall, New String() {}, bytControl, blnCommand, bytInfo)
        Dim objGateway As TcpClient
        SyncLock lstGateways
            objGateway = lstGateways.LastOrDefault()
        End SyncLock
        Send(objGateway, objCodec.Encode(0, 0, objFrame.ToBytes()))
    End Sub

    Private Sub ServeClient(ByVal objClient As TcpClient)
        SyncLock lstGateways
            lstGateways.Add(objClient)
        End SyncLock
        Dim objDecoder As New KissCodec()
        Do
            Dim bytChunk() As Byte = ReadChunk(objClient)
            If bytChunk Is Nothing Then Exit Do
            For Each bytValue As Byte In bytChunk
                Dim bytFrame() As Byte = objDecoder.Decode(bytValue)
                If bytFrame IsNot Nothing Then TakeFrame(bytFrame)
            Next
        Loop
        SyncLock lstGateways
            lstGateways.Remove(objClient)
        End SyncLock
    End Sub

    Private Sub TakeFrame(ByVal bytKiss() As Byte)
        Dim intCommand As Integer = bytKiss(0) And &HF
        If intCommand <> 0 Then
            Dim strName() As String = {"", "TXDELAY", "PERSISTENCE", "SLOTTIME", "TXTAIL", "FULLDUPLEX", "SETHARDWARE"}
            Print("*** KISS port " & (bytKiss(0) >> 4).ToString & " " & If(intCommand < strName.Length, strName(intCommand), "command " & intCommand.ToString) &
                  " " & If(bytKiss.Length > 1, bytKiss(1).ToString, ""))
            Exit Sub
        End If
        Dim objFrame As Ax25Frame = Ax25Frame.Parse(bytKiss.Skip(1).ToArray())
        If objFrame Is Nothing Then Exit Sub
        If objFrame.FrameType = Ax25Frame.UI Then
            strHeardCall = objFrame.strSource
            Print("*** BEACON " & objFrame.strSource & ">" & objFrame.strDestination & If(objFrame.lstRelays.Count > 0, "," & String.Join(",", objFrame.lstRelays), "") &
                  ": " & ToText(objFrame.bytInfo, 0, objFrame.bytInfo.Length))
            Exit Sub
        End If
        SyncLock objLock
            If Not Ax25Frame.SameCall(objFrame.strDestination, strStationCall) Then Exit Sub
            Select Case objFrame.FrameType
                Case Ax25Frame.UA
                    If Not blnConnected Then
                        blnConnected = True
                        Print("*** CONNECTED to " & objFrame.strSource)
                    Else
                        blnConnected = False
                        Print("*** DISCONNECTED")
                    End If
                Case Ax25Frame.DM
                    blnConnected = False
                    Print("*** DISCONNECTED (DM)")
                Case Ax25Frame.DISC
                    SendAx25(Ax25Frame.UA Or (objFrame.bytControl And Ax25Frame.PF), False)
                    blnConnected = False
                    Print("*** DISCONNECTED by " & objFrame.strSource)
                Case 0  ' I frame: take it in order and acknowledge it
                    If objFrame.NS = intVR Then
                        intVR = (intVR + 1) Mod 8
                        strPartLine &= ToText(objFrame.bytInfo, 0, objFrame.bytInfo.Length)
                        Dim intEnd As Integer = strPartLine.LastIndexOfAny({ControlChars.Cr, ControlChars.Lf})
                        If intEnd >= 0 Then
                            Print(strPartLine.Substring(0, intEnd + 1))
                            strPartLine = strPartLine.Substring(intEnd + 1)
                        End If
                    End If
                    SendAx25(CByte(Ax25Frame.RR Or (intVR << 5) Or (objFrame.bytControl And Ax25Frame.PF)), False)
            End Select
        End SyncLock
    End Sub
End Class
