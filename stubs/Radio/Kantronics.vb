' Replacement for a Kantronics TNC (KPC-3+ style) reached over TCP at the far end of a Kantronics
' channel: a small working stand-in with the terminal-mode cmd: prompt and the host-mode frames
' the gateway's code uses, playing one radio station on port 1 stream A, not the real TNC.
Imports System.Net.Sockets
Imports System.Text

Public Class KantronicsStation
    Inherits RadioStation

    Private Const FEND As Byte = 192
    Private Const FESC As Byte = 219
    Private Const TFEND As Byte = 220
    Private Const TFESC As Byte = 221
    Private objGateway As TcpClient ' the client now in host mode

    Public Overrides Sub Start(ByVal intPort As Integer)
        Listen(intPort, AddressOf ServeClient)
    End Sub

    Public Overrides Sub ConnectStation(ByVal strCall As String)
        strStationCall = strCall
        Send(objGateway, MakeFrame("S1A", "*** CONNECTED to " & strCall & vbCr))
    End Sub

    Public Overrides Sub SendText(ByVal strText As String)
        Send(objGateway, MakeFrame("D1A", strText & vbCr))
    End Sub

    Public Overrides Sub Disconnect()
        If strStationCall = "" Then Exit Sub
        strStationCall = ""
        Send(objGateway, MakeFrame("S1A", "*** DISCONNECTED" & vbCr))
    End Sub

    ''' <summary>
    ''' Terminal mode answers each CR-ended line with the cmd: prompt until INT HOST; host mode
    ''' takes FEND-delimited frames and ignores bytes between them; a 'q' frame leaves host mode.
    ''' </summary>
    Private Sub ServeClient(ByVal objClient As TcpClient)
        Dim blnHostMode As Boolean = False
        Dim strLine As String = ""
        Dim lstFrame As List(Of Byte) = Nothing ' Nothing while outside a frame
        Do
            Dim bytChunk() As Byte = ReadChunk(objClient)
            If bytChunk Is Nothing Then Exit Do
            For Each bytB As Byte In bytChunk
                If Not blnHostMode Then
                    If bytB = 13 Then
                        If strLine.Trim.ToUpper = "INT HOST" Then
                            blnHostMode = True
                            objGateway = objClient
                            Print("*** host mode")
                        Else
                            Send(objClient, ToBytes(vbCrLf & "cmd:"))
                        End If
                        strLine = ""
                    ElseIf bytB >= 32 And bytB < 127 Then
                        strLine &= Chr(bytB)
                    End If
                ElseIf bytB = FEND Then
                    If lstFrame IsNot Nothing AndAlso lstFrame.Count > 0 Then
                        If Not HandleFrame(objClient, Unescape(lstFrame)) Then
                            blnHostMode = False
                            lstFrame = Nothing
                            Continue For
                        End If
                    End If
                    lstFrame = New List(Of Byte)
                ElseIf lstFrame IsNot Nothing Then
                    lstFrame.Add(bytB)
                End If
            Next
        Loop
        If objClient Is objGateway Then objGateway = Nothing
    End Sub

    ''' <summary>
    ''' Frame bytes are kind, port digit, stream character, then text. Returns False for the
    ''' exit-host frame.
    ''' </summary>
    Private Function HandleFrame(ByVal objClient As TcpClient, ByVal bytFrame() As Byte) As Boolean
        Dim strFrame As String = ToText(bytFrame, 0, bytFrame.Length)
        If strFrame = "q" Then
            Print("*** host mode ended")
            Return False
        End If
        If strFrame.Length < 3 Then Return True
        Dim strPort As String = strFrame.Substring(1, 1)
        Dim strText As String = strFrame.Substring(3)
        Select Case strFrame.Substring(0, 1)
            Case "C"
                If strFrame.Substring(2, 1) <> "0" Then
                    ' A command on a stream: D disconnects that stream's station.
                    If strText.ToUpper = "D" Then
                        Print("*** gateway disconnects " & strStationCall)
                        Disconnect()
                    End If
                    Return True
                End If
                Dim strReply As String = ""
                Select Case strText.Split(" "c)(0).ToUpper
                    Case "INT"
                        strReply = "INTFACE HOST"
                    Case "S"
                        strReply = "FREE BYTES 8000" & vbCr
                    Case "PACLEN"
                        strReply = "PACLEN 128"
                    Case "HBAUD"
                        strReply = "HBAUD 9600"
                    Case Else
                        Print("*** " & strText)
                End Select
                Send(objClient, MakeFrame("C" & strPort & "0", strReply))
            Case "D"
                Print(strText)
        End Select
        Return True
    End Function

    Private Function MakeFrame(ByVal strHeader As String, ByVal strText As String) As Byte()
        Dim lstFrame As New List(Of Byte) From {FEND}
        lstFrame.AddRange(ToBytes(strHeader))
        For Each bytB As Byte In ToBytes(strText)
            If bytB = FEND Then
                lstFrame.AddRange({FESC, TFEND})
            ElseIf bytB = FESC Then
                lstFrame.AddRange({FESC, TFESC})
            Else
                lstFrame.Add(bytB)
            End If
        Next
        lstFrame.Add(FEND)
        Return lstFrame.ToArray
    End Function

    Private Function Unescape(ByVal lstFrame As List(Of Byte)) As Byte()
        Dim lstOut As New List(Of Byte)
        For intI As Integer = 0 To lstFrame.Count - 1
            If lstFrame(intI) = FESC And intI < lstFrame.Count - 1 Then
                intI += 1
                lstOut.Add(If(lstFrame(intI) = TFEND, FEND, FESC))
            Else
                lstOut.Add(lstFrame(intI))
            End If
        Next
        Return lstOut.ToArray
    End Function
End Class
