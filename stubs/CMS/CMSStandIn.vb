' Stand-in for the central message server (CMS): a plain program, not the real server, no message
' store. Listens on 127.0.0.1 at the relay port (plain TCP, 8772) and the CMS port (TLS, 8773,
' with a certificate made on this machine by openssl at first start), runs the sign-in that
' TelnetConnection expects ("Callsign :", "<user call> <gateway call>", ";SQ: n", ";SR: answer"
' checked against the gateway account's password in the WinlinkInterop data file), then shows what
' arrives and answers each line; "bye" on a line of its own ends the session.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports WinlinkInterop

Public Class CMSStandIn
    Private lstListeners As New List(Of TcpListener)
    Private lstClients As New List(Of TcpClient)
    Private objCertificate As X509Certificate2
    Private objRandom As New Random()
    Private Shared objEncoding As Encoding = Encoding.GetEncoding(28591)

    ' Starts both listeners on 127.0.0.1; a port of 0 is left out.
    Public Sub Start(ByVal intRelayPort As Integer, ByVal intTlsPort As Integer)
        If intTlsPort > 0 Then objCertificate = GetCertificate()
        If intRelayPort > 0 Then Listen(intRelayPort, False)
        If intTlsPort > 0 Then Listen(intTlsPort, True)
    End Sub

    Public Sub [Stop]()
        SyncLock lstListeners
            For Each objListener As TcpListener In lstListeners
                objListener.Stop()
            Next
            lstListeners.Clear()
            For Each objClient As TcpClient In lstClients
                objClient.Close()
            Next
            lstClients.Clear()
        End SyncLock
    End Sub

    Private Sub Listen(ByVal intPort As Integer, ByVal blnTls As Boolean)
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        SyncLock lstListeners
            lstListeners.Add(objListener)
        End SyncLock
        Console.WriteLine("Listening on 127.0.0.1:" & intPort.ToString() & If(blnTls, " (TLS)", " (plain, relay)"))
        Dim thrAccept As New Thread(
            Sub()
                Try
                    Do
                        Dim objClient As TcpClient = objListener.AcceptTcpClient()
                        SyncLock lstListeners
                            lstClients.Add(objClient)
                        End SyncLock
                        Dim thrSession As New Thread(Sub() Session(objClient, blnTls, intPort))
                        thrSession.IsBackground = True
                        thrSession.Start()
                    Loop
                Catch
                End Try
            End Sub)
        thrAccept.IsBackground = True
        thrAccept.Start()
    End Sub

    ' One session: sign-in, then every line is shown and answered until "bye" or the far end closes.
    Private Sub Session(ByVal objClient As TcpClient, ByVal blnTls As Boolean, ByVal intPort As Integer)
        Dim strWho As String = "[" & intPort.ToString() & "] "
        Try
            Dim objStream As Stream = objClient.GetStream()
            If blnTls Then
                Dim objSsl As New SslStream(objStream, False)
                objSsl.AuthenticateAsServer(objCertificate)
                objStream = objSsl
            End If
            Send(objStream, "CMS stand-in on 127.0.0.1:" & intPort.ToString() & vbCr & "Callsign :" & vbCr)
            Dim strLogin As String = ReadLine(objStream)
            If strLogin Is Nothing Then Exit Sub
            Console.WriteLine(strWho & "login: " & strLogin)
            Dim strFields() As String = strLogin.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If strFields.Length < 2 Then
                Send(objStream, "*** Expected <user call> <gateway call>. Disconnecting" & vbCr)
                Exit Sub
            End If
            Dim strUser As String = strFields(0), strGateway As String = strFields(1)
            Dim intChallenge As Integer
            SyncLock objRandom
                intChallenge = objRandom.Next(0, 100000000)
            End SyncLock
            Send(objStream, ";SQ: " & intChallenge.ToString() & vbCr)
            Dim strAnswer As String = ReadLine(objStream)
            If strAnswer Is Nothing Then Exit Sub
            Console.WriteLine(strWho & "answer: " & strAnswer)
            Dim objAccount = ServiceData.Account(ServiceData.Load(), strGateway)
            Dim strPassword As String = If(objAccount Is Nothing, Nothing, CStr(objAccount.Attribute("Password")))
            Dim strAnswerFields() As String = strAnswer.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If String.IsNullOrEmpty(strPassword) OrElse strAnswerFields.Length < 2 OrElse strAnswerFields(0).ToUpperInvariant() <> ";SR:" OrElse
                    strAnswerFields(1) <> Format(WinlinkAuth.ChallengedPassword(intChallenge.ToString(), strPassword), "0000000000").Substring(2, 8) Then
                Console.WriteLine(strWho & "sign-in refused for gateway " & strGateway)
                Send(objStream, "*** Secure login failed: no account or wrong password for gateway " & strGateway & ". Disconnecting" & vbCr)
                Exit Sub
            End If
            Console.WriteLine(strWho & strUser & " signed in through " & strGateway)
            Send(objStream, "*** " & strUser & " connected to the CMS stand-in through " & strGateway & ". Each line is answered; bye ends the session." & vbCr)
            ' Where the real CMS would now run the B2 forwarding exchange (SID lines and message
            ' proposals), this loop only echoes each line back with its length, so no message is
            ' ever sent or received through it.
            Do
                Dim strLine As String = ReadLine(objStream)
                If strLine Is Nothing Then Exit Do
                Console.WriteLine(strWho & strUser & ": " & strLine)
                If strLine.Trim().ToLowerInvariant() = "bye" Then
                    Send(objStream, "*** Bye " & strUser & vbCr)
                    Exit Do
                End If
                Send(objStream, "*** Received " & strLine.Length.ToString() & " characters: " & strLine & vbCr)
            Loop
        Catch ex As Exception
            Console.WriteLine(strWho & "session ended: " & ex.Message)
        Finally
            Console.WriteLine(strWho & "closed")
            SyncLock lstListeners
                lstClients.Remove(objClient)
            End SyncLock
            objClient.Close()
        End Try
    End Sub

    Private Shared Sub Send(ByVal objStream As Stream, ByVal strText As String)
        Dim bytData() As Byte = objEncoding.GetBytes(strText)
        objStream.Write(bytData, 0, bytData.Length)
        objStream.Flush()
    End Sub

    ' The text up to the next CR (LF dropped), or Nothing when the far end has closed.
    Private Shared Function ReadLine(ByVal objStream As Stream) As String
        Dim sbLine As New StringBuilder
        Do
            Dim intByte As Integer = objStream.ReadByte()
            If intByte < 0 Then Return If(sbLine.Length > 0, sbLine.ToString(), Nothing)
            If intByte = 13 Then Return sbLine.ToString()
            If intByte <> 10 Then sbLine.Append(ChrW(intByte))
        Loop
    End Function

    ' The certificate beside the data file, made with openssl when it does not exist yet.
    Private Shared Function GetCertificate() As X509Certificate2
        Dim strFolder As String = Path.GetDirectoryName(Path.GetFullPath(ServiceData.DataFile))
        Dim strPfx As String = Path.Combine(strFolder, "CMSStandIn.pfx")
        If Not File.Exists(strPfx) Then
            Directory.CreateDirectory(strFolder)
            Dim strKey As String = Path.Combine(strFolder, "CMSStandIn.key.pem")
            Dim strCert As String = Path.Combine(strFolder, "CMSStandIn.cert.pem")
            RunOpenSsl("req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=127.0.0.1 -keyout """ & strKey & """ -out """ & strCert & """")
            RunOpenSsl("pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass:standin -inkey """ &
                       strKey & """ -in """ & strCert & """ -out """ & strPfx & """")
            File.Delete(strKey)
            Console.WriteLine("Made certificate " & strPfx)
        End If
        Return New X509Certificate2(strPfx, "standin", X509KeyStorageFlags.Exportable)
    End Function

    Private Shared Sub RunOpenSsl(ByVal strArguments As String)
        Dim objInfo As New ProcessStartInfo("openssl", strArguments) With {.UseShellExecute = False, .RedirectStandardError = True}
        Using objProcess As Process = Process.Start(objInfo)
            Dim strErrors As String = objProcess.StandardError.ReadToEnd()
            objProcess.WaitForExit()
            If objProcess.ExitCode <> 0 Then Throw New IOException("openssl " & strArguments & " failed: " & strErrors)
        End Using
    End Sub
End Class

' Starts the stand-in: CMSStandIn.exe [--relay-port 8772] [--tls-port 8773]
Public Module Program
    Public Sub Main(ByVal strArgs() As String)
        Dim intRelayPort As Integer = 8772, intTlsPort As Integer = 8773
        For intArg As Integer = 0 To strArgs.Length - 2
            If strArgs(intArg) = "--relay-port" Then intRelayPort = CInt(strArgs(intArg + 1))
            If strArgs(intArg) = "--tls-port" Then intTlsPort = CInt(strArgs(intArg + 1))
        Next
        Console.WriteLine("CMS stand-in. Data file: " & ServiceData.DataFile)
        ServiceData.Load()
        Dim objStandIn As New CMSStandIn()
        objStandIn.Start(intRelayPort, intTlsPort)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
