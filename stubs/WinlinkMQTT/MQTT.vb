' Replacement for the WinlinkMQTT reporting library: a small working stand-in, not the real library.
' Publishes one message at QoS 0 over MQTT 3.1.1 (CONNECT, CONNACK, PUBLISH, DISCONNECT).
' The broker the program names can't be reached here: SOLRITRA_MQTT_HOST (127.0.0.1 when unset)
' replaces the host, and SOLRITRA_MQTT_PORT, when set, replaces the port.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace WinlinkMQTT

    Public Class MQTT
        Private strHost As String
        Private intPort As Integer
        Private strUser As String
        Private strPassword As String

        Public Sub New(strBrokerHost As String, intBrokerPort As Integer, strUserName As String, strUserPassword As String)
            strHost = Environment.GetEnvironmentVariable("SOLRITRA_MQTT_HOST")
            If String.IsNullOrEmpty(strHost) Then strHost = "127.0.0.1"
            Dim strSetting As String = Environment.GetEnvironmentVariable("SOLRITRA_MQTT_PORT")
            intPort = If(String.IsNullOrEmpty(strSetting), intBrokerPort, CInt(strSetting))
            strUser = strUserName
            strPassword = strUserPassword
        End Sub

        ' Returns "" when the message was published, else the error text
        Public Function Publish(strTopic As String, strJson As String) As String
            Try
                Using objClient As New TcpClient()
                    Dim objConnect = objClient.BeginConnect(strHost, intPort, Nothing, Nothing)
                    If Not objConnect.AsyncWaitHandle.WaitOne(5000) Then Return "Timeout connecting to " & strHost & ":" & intPort
                    objClient.EndConnect(objConnect)
                    objClient.ReceiveTimeout = 5000
                    Dim objStream As NetworkStream = objClient.GetStream()

                    ' CONNECT: protocol "MQTT" level 4, flags user name + password + clean session, keep alive 60 s
                    Dim objBody As New MemoryStream
                    WriteString(objBody, "MQTT")
                    objBody.Write({4, &HC2, 0, 60}, 0, 4)
                    WriteString(objBody, "SOLRITRA-" & Guid.NewGuid().ToString("N").Substring(0, 12))
                    WriteString(objBody, strUser)
                    WriteString(objBody, strPassword)
                    WritePacket(objStream, &H10, objBody)

                    ' CONNACK: 0x20 0x02 flags return-code
                    Dim bytAck(3) As Byte
                    Dim intRead As Integer = 0
                    While intRead < 4
                        Dim intCount As Integer = objStream.Read(bytAck, intRead, 4 - intRead)
                        If intCount = 0 Then Return "Broker closed the connection"
                        intRead += intCount
                    End While
                    If bytAck(0) <> &H20 Then Return "No CONNACK from broker"
                    If bytAck(3) <> 0 Then Return "Broker refused the connection (code " & bytAck(3) & ")"

                    ' PUBLISH at QoS 0: topic, then the payload
                    objBody = New MemoryStream
                    WriteString(objBody, strTopic)
                    Dim bytPayload() As Byte = Encoding.UTF8.GetBytes(strJson)
                    objBody.Write(bytPayload, 0, bytPayload.Length)
                    WritePacket(objStream, &H30, objBody)

                    ' DISCONNECT
                    objStream.Write({&HE0, 0}, 0, 2)
                End Using
                Return ""
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        ' A UTF-8 string with its two-byte length
        Private Sub WriteString(objBody As MemoryStream, strText As String)
            Dim bytText() As Byte = Encoding.UTF8.GetBytes(If(strText, ""))
            objBody.WriteByte(CByte(bytText.Length >> 8))
            objBody.WriteByte(CByte(bytText.Length And &HFF))
            objBody.Write(bytText, 0, bytText.Length)
        End Sub

        ' Fixed header (type and the variable-length remaining length), then the body
        Private Sub WritePacket(objStream As Stream, bytType As Byte, objBody As MemoryStream)
            Dim objPacket As New MemoryStream
            objPacket.WriteByte(bytType)
            Dim intLength As Integer = CInt(objBody.Length)
            Do
                Dim bytDigit As Byte = CByte(intLength Mod 128)
                intLength \= 128
                If intLength > 0 Then bytDigit = bytDigit Or CByte(&H80)
                objPacket.WriteByte(bytDigit)
            Loop While intLength > 0
            objBody.WriteTo(objPacket)
            objPacket.WriteTo(objStream)
        End Sub
    End Class

End Namespace
