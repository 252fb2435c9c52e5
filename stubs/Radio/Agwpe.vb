' Replacement for the AGW Packet Engine at the far end of an AGWPE channel: a small working
' stand-in over TCP that speaks the 36-byte frames the gateway's code uses and plays one radio
' station on port 1, not the real engine.
Imports System.Net.Sockets

Public Class AgwpeStation
    Inherits RadioStation

    Private Const intHeaderLength As Integer = 36
    Private objGateway As TcpClient ' the client that registered its callsign with 'X'
    Private strGatewayCall As String = ""

    Public Overrides Sub Start(ByVal intPort As Integer)
        Listen(intPort, AddressOf ServeClient)
    End Sub

    Public Overrides Sub ConnectStation(ByVal strCall As String)
        strStationCall = strCall
        Send(objGateway, MakeFrame(0, "C", strCall, strGatewayCall, "*** CONNECTED To Station " & strCall & vbCr))
    End Sub

    Public Overrides Sub SendText(ByVal strText As String)
        Send(objGateway, MakeFrame(0, "D", strStationCall, strGatewayCall, strText & vbCr))
    End Sub

    Public Overrides Sub Disconnect()
        If strStationCall = "" Then Exit Sub
        Send(objGateway, MakeFrame(0, "d", strStationCall, strGatewayCall, "*** DISCONNECTED From Station " & strStationCall & vbCr))
        strStationCall = ""
    End Sub

    ''' <summary>
    ''' Cuts whole frames (header plus the length at offset 28) off the client's byte stream.
    ''' </summary>
    Private Sub ServeClient(ByVal objClient As TcpClient)
        Dim bytBuffer(-1) As Byte
        Do
            Dim bytChunk() As Byte = ReadChunk(objClient)
            If bytChunk Is Nothing Then Exit Do
            bytBuffer = bytBuffer.Concat(bytChunk).ToArray
            Do While bytBuffer.Length >= intHeaderLength
                Dim intLength As Integer = BitConverter.ToInt32(bytBuffer, 28)
                If bytBuffer.Length < intHeaderLength + intLength Then Exit Do
                Dim bytFrame() As Byte = bytBuffer.Take(intHeaderLength + intLength).ToArray
                bytBuffer = bytBuffer.Skip(intHeaderLength + intLength).ToArray
                HandleFrame(objClient, bytFrame)
            Loop
        Loop
        If objClient Is objGateway Then
            objGateway = Nothing
            Print("*** gateway " & strGatewayCall & " closed its link")
        End If
    End Sub

    Private Sub HandleFrame(ByVal objClient As TcpClient, ByVal bytFrame() As Byte)
        Dim intPort As Integer = bytFrame(0)
        Dim strFrom As String = Field(bytFrame, 8, 10)
        Dim strTo As String = Field(bytFrame, 18, 10)
        Dim strData As String = ToText(bytFrame, intHeaderLength, bytFrame.Length - intHeaderLength)
        Select Case Chr(bytFrame(4))
            Case "R"
                ' Version 2000.127: major and minor as little-endian words.
                Send(objClient, MakeFrame(0, "R", "", "", Chr(&HD0) & Chr(7) & Chr(0) & Chr(0) & Chr(127) & Chr(0) & Chr(0) & Chr(0)))
            Case "G"
                Send(objClient, MakeFrame(0, "G", "", "", "2;Port1 with stand-in radio 1 on 145.050;Port2 with stand-in radio 2 on 439.100;"))
            Case "P"
                Print("*** login as " & Field(bytFrame, intHeaderLength, 255))
            Case "X"
                objGateway = objClient
                strGatewayCall = strFrom
                Print("*** " & strFrom & " registered")
                Send(objClient, MakeFrame(0, "X", strFrom, "", Chr(1)))
            Case "x"
                Print("*** " & strFrom & " unregistered")
            Case "D"
                Print(strData)
            Case "d"
                Print("*** gateway disconnects " & strTo)
                If strTo = strStationCall Then Disconnect()
            Case "M"
                Print("*** beacon port " & (intPort + 1).ToString & " to " & strTo & ": " & strData)
            Case "V"
                ' A count byte and ten bytes per path element come before the text.
                Dim intSkip As Integer = 1 + 10 * bytFrame(intHeaderLength)
                Print("*** beacon port " & (intPort + 1).ToString & " to " & strTo & ": " & strData.Substring(intSkip))
            Case "Y"
                ' Every frame is acknowledged at once: nothing outstanding.
                Send(objClient, MakeFrame(intPort, "Y", strFrom, strTo, Chr(0) & Chr(0) & Chr(0) & Chr(0)))
        End Select
    End Sub

    ''' <summary>
    ''' Port at 0, kind at 4, callsigns at 8 and 18, payload length at 28, payload from 36.
    ''' </summary>
    Private Function MakeFrame(ByVal intPort As Integer, ByVal strKind As String, ByVal strFrom As String, ByVal strTo As String, ByVal strData As String) As Byte()
        Dim bytData() As Byte = ToBytes(strData)
        Dim bytFrame(intHeaderLength + bytData.Length - 1) As Byte
        bytFrame(0) = intPort
        bytFrame(4) = Asc(strKind)
        ToBytes(strFrom).CopyTo(bytFrame, 8)
        ToBytes(strTo).CopyTo(bytFrame, 18)
        BitConverter.GetBytes(bytData.Length).CopyTo(bytFrame, 28)
        bytData.CopyTo(bytFrame, intHeaderLength)
        Return bytFrame
    End Function

    ''' <summary>
    ''' A NUL-ended text field of at most intLength bytes.
    ''' </summary>
    Private Function Field(ByVal bytFrame() As Byte, ByVal intIndex As Integer, ByVal intLength As Integer) As String
        Dim strField As String = ToText(bytFrame, intIndex, Math.Max(0, Math.Min(intLength, bytFrame.Length - intIndex)))
        If strField.IndexOf(Chr(0)) <> -1 Then strField = strField.Substring(0, strField.IndexOf(Chr(0)))
        Return strField
    End Function
End Class
