' Replacement for the VARA FM modem program at the far end of a VARA FM channel: a small working
' stand-in with the CR-ended command port (port) and the data port (port + 1) the gateway's code
' uses, playing one radio station, not the real modem.
Imports System.Net.Sockets
Imports System.Threading

Public Class VaraFMStation
    Inherits RadioStation

    Private objCommands As TcpClient
    Private objData As TcpClient
    Private strMyCall As String = ""

    Public Overrides Sub Start(ByVal intPort As Integer)
        Listen(intPort, AddressOf ServeCommands)
        Listen(intPort + 1, AddressOf ServeData)
    End Sub

    Public Overrides Sub ConnectStation(ByVal strCall As String)
        strStationCall = strCall
        Send(objCommands, ToBytes("CONNECTED " & strCall & " " & strMyCall & vbCr))
    End Sub

    Public Overrides Sub SendText(ByVal strText As String)
        Send(objData, ToBytes(strText & vbCr))
    End Sub

    Public Overrides Sub Disconnect()
        If strStationCall = "" Then Exit Sub
        strStationCall = ""
        Send(objCommands, ToBytes("DISCONNECTED" & vbCr))
    End Sub

    ''' <summary>
    ''' Answers the gateway's commands line by line and says IAMALIVE every minute.
    ''' </summary>
    Private Sub ServeCommands(ByVal objClient As TcpClient)
        objCommands = objClient
        Dim objAlive As New Threading.Timer(Sub() Send(objClient, ToBytes("IAMALIVE" & vbCr)), Nothing, 0, 60000)
        Dim strLine As String = ""
        Do
            Dim bytChunk() As Byte = ReadChunk(objClient)
            If bytChunk Is Nothing Then Exit Do
            For Each chrC As Char In ToText(bytChunk, 0, bytChunk.Length)
                If chrC = vbCr Then
                    HandleCommand(objClient, strLine.Trim)
                    strLine = ""
                Else
                    strLine &= chrC
                End If
            Next
        Loop
        objAlive.Dispose()
        If objClient Is objCommands Then Print("*** gateway closed the command port")
    End Sub

    Private Sub HandleCommand(ByVal objClient As TcpClient, ByVal strCommand As String)
        Dim strWord As String = strCommand.Split(" "c)(0).ToUpper
        Select Case strWord
            Case "LISTEN"
                Print("*** " & strCommand)
            Case "ABORT", "DISCONNECT"
                ' No OK for these; the link ends as the station's would.
                If strStationCall <> "" Then Print("*** gateway disconnects " & strStationCall)
                Disconnect()
            Case Else
                If strWord = "MYCALL" Then strMyCall = strCommand.Substring(6).Trim
                Print("*** " & strCommand)
                Send(objClient, ToBytes("OK" & vbCr))
        End Select
    End Sub

    ''' <summary>
    ''' Prints the gateway's session data; BUFFER reports it queued, then sent.
    ''' </summary>
    Private Sub ServeData(ByVal objClient As TcpClient)
        objData = objClient
        Do
            Dim bytChunk() As Byte = ReadChunk(objClient)
            If bytChunk Is Nothing Then Exit Do
            Send(objCommands, ToBytes("BUFFER " & bytChunk.Length.ToString & vbCr))
            Print(ToText(bytChunk, 0, bytChunk.Length))
            Send(objCommands, ToBytes("BUFFER 0" & vbCr))
        Loop
    End Sub
End Class
