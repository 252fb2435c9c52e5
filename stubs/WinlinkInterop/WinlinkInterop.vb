' Replacement for the interop library's main class: a small working stand-in, not the real
' library. Computes callsign, grid-square and cipher answers itself, connects for real to the
' CMS host and port in its settings (127.0.0.1 by default) and keeps the web-service records in
' the data file of ServiceData.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports nsoftware.IPWorks
Imports WinlinkInterop.Enumerations
Imports WinlinkServiceClasses

Namespace WinlinkInterop

    Public Class WinlinkInterop
        Private strSystem As String
        Private strCallsign As String = ""
        Private strDNSServer As String = ""
        Private strWebServiceKey As String = ""
        Private blnTestCMS As Boolean
        Private strLastError As String = ""

        Public Sub New(ByVal strSystemName As String)
            strSystem = strSystemName
        End Sub

#Region "Computed here"

        ' An amateur-style callsign with an optional SSID 0-15, e.g. W1AW, VE3ABC-10, 2E0XYZ.
        Public Function IsValidCallsign(ByVal strCall As String) As Boolean
            Return Regex.IsMatch(If(strCall, "").Trim().ToUpperInvariant(),
                                 "^([A-Z]{1,2}|[A-Z][0-9]|[0-9][A-Z])[0-9][A-Z]{1,4}(-([0-9]|1[0-5]))?$")
        End Function

        ' Centre of a 4- or 6-character Maidenhead locator, or Nothing when it is not one.
        Public Function GridSquareToLatitudeLongitude(ByVal strGrid As String) As LatitudeLongitude
            Dim strG As String = If(strGrid, "").Trim().ToUpperInvariant()
            If Not Regex.IsMatch(strG, "^[A-R]{2}[0-9]{2}([A-X]{2})?$") Then Return Nothing
            Dim objLatLon As New LatitudeLongitude
            objLatLon.dblLongitude = (AscW(strG(0)) - 65) * 20 - 180 + (AscW(strG(2)) - 48) * 2
            objLatLon.dblLatitude = (AscW(strG(1)) - 65) * 10 - 90 + (AscW(strG(3)) - 48)
            If strG.Length = 6 Then
                objLatLon.dblLongitude += (AscW(strG(4)) - 65) * 5 / 60 + 2.5 / 60
                objLatLon.dblLatitude += (AscW(strG(5)) - 65) * 2.5 / 60 + 1.25 / 60
            Else
                objLatLon.dblLongitude += 1
                objLatLon.dblLatitude += 0.5
            End If
            Return objLatLon
        End Function

        ' Callsign prefixes and the hemispheres (N/S, E/W; "" = either) their stations lie in.
        Private Shared ReadOnly strPrefixHemispheres(,) As String = {
            {"^(A[A-L]|[KNW]|V[AEOY]|C[F-K]|C[YZ]|X[E-I])", "N", "W"},
            {"^(VK|ZL|ZS|ZR|ZU)", "S", "E"},
            {"^(P[P-Y]|L[O-W]|CE|CX|ZP)", "S", "W"},
            {"^(J[A-S]|HL|B[A-Z])", "N", "E"},
            {"^(G|M|F|D[A-R]|I|E[A-H]|P[A-I]|O[H-JN-T]|S[A-M]|L[A-N])", "N", ""}}

        ' "" when the grid square lies in the hemispheres of the callsign's prefix, else a question for the user.
        Public Function CheckGridSquareHemisphere(ByVal strBaseCall As String, ByVal strGrid As String) As String
            Dim objLatLon As LatitudeLongitude = GridSquareToLatitudeLongitude(strGrid)
            If objLatLon Is Nothing Then Return "The grid square " & strGrid & " is not a valid Maidenhead locator. Keep it anyway?"
            Dim strNS As String = If(objLatLon.dblLatitude >= 0, "N", "S")
            Dim strEW As String = If(objLatLon.dblLongitude >= 0, "E", "W")
            Dim strCall As String = If(strBaseCall, "").Trim().ToUpperInvariant()
            For intRow As Integer = 0 To strPrefixHemispheres.GetLength(0) - 1
                If Regex.IsMatch(strCall, strPrefixHemispheres(intRow, 0)) Then
                    Dim strExpected As String = strPrefixHemispheres(intRow, 1) & strPrefixHemispheres(intRow, 2)
                    If strExpected.Contains(If(strNS = "N", "S", "N")) OrElse strExpected.Contains(If(strEW = "E", "W", "E")) Then
                        Return "The grid square " & strGrid & " lies at latitude " & objLatLon.dblLatitude.ToString("0.0") &
                               ", longitude " & objLatLon.dblLongitude.ToString("0.0") & ", which is not where stations with the prefix of " &
                               strCall & " usually are (" & HemisphereNames(strExpected) & "). Keep this grid square?"
                    End If
                    Exit For
                End If
            Next
            Return ""
        End Function

        Private Shared Function HemisphereNames(ByVal strCodes As String) As String
            Dim lstNames As New List(Of String)
            For Each chrCode As Char In strCodes
                lstNames.Add(Choose(InStr("NSEW", chrCode), "northern", "southern", "eastern", "western").ToString())
            Next
            Return String.Join(" and ", lstNames) & " hemisphere"
        End Function

        ' AES-256-CBC with key and MAC key derived from the password (PBKDF2, random salt);
        ' Base64 of salt, IV, cipher text and HMAC-SHA256.
        Public Function EncryptString(ByVal strPlain As String, ByVal strPassword As String) As String
            Try
                Dim bytSalt(15) As Byte
                Using objRng As RandomNumberGenerator = RandomNumberGenerator.Create()
                    objRng.GetBytes(bytSalt)
                End Using
                Dim bytKey() As Byte = Nothing, bytMacKey() As Byte = Nothing
                DeriveKeys(strPassword, bytSalt, bytKey, bytMacKey)
                Dim bytPlain() As Byte = Encoding.UTF8.GetBytes(If(strPlain, ""))
                Using objAes As Aes = Aes.Create()
                    objAes.Key = bytKey
                    objAes.GenerateIV()
                    Dim bytCipher() As Byte = objAes.CreateEncryptor().TransformFinalBlock(bytPlain, 0, bytPlain.Length)
                    Dim bytBody() As Byte = bytSalt.Concat(objAes.IV).Concat(bytCipher).ToArray()
                    Using objMac As New HMACSHA256(bytMacKey)
                        Return Convert.ToBase64String(bytBody.Concat(objMac.ComputeHash(bytBody)).ToArray())
                    End Using
                End Using
            Catch ex As Exception
                strLastError = "EncryptString: " & ex.Message
                Return ""
            End Try
        End Function

        ' The plain text, or "" when the input was not made by EncryptString with this password.
        Public Function DecryptString(ByVal strEncrypted As String, ByVal strPassword As String) As String
            Try
                Dim bytAll() As Byte = Convert.FromBase64String(strEncrypted)
                If bytAll.Length < 16 + 16 + 16 + 32 Then Return ""
                Dim bytBody() As Byte = bytAll.Take(bytAll.Length - 32).ToArray()
                Dim bytKey() As Byte = Nothing, bytMacKey() As Byte = Nothing
                DeriveKeys(strPassword, bytBody.Take(16).ToArray(), bytKey, bytMacKey)
                Using objMac As New HMACSHA256(bytMacKey)
                    If Not objMac.ComputeHash(bytBody).SequenceEqual(bytAll.Skip(bytBody.Length)) Then Return ""
                End Using
                Using objAes As Aes = Aes.Create()
                    objAes.Key = bytKey
                    objAes.IV = bytBody.Skip(16).Take(16).ToArray()
                    Dim bytCipher() As Byte = bytBody.Skip(32).ToArray()
                    Return Encoding.UTF8.GetString(objAes.CreateDecryptor().TransformFinalBlock(bytCipher, 0, bytCipher.Length))
                End Using
            Catch
                Return ""
            End Try
        End Function

        Private Shared Sub DeriveKeys(ByVal strPassword As String, ByVal bytSalt() As Byte, ByRef bytKey() As Byte, ByRef bytMacKey() As Byte)
            Using objDerive As New Rfc2898DeriveBytes(If(strPassword, ""), bytSalt, 2000)
                bytKey = objDerive.GetBytes(32)
                bytMacKey = objDerive.GetBytes(32)
            End Using
        End Sub

#End Region

#Region "CMS connections"

        ' Opens a connection: TLS (objTcpClient/objSSL) or plain through Ipport (incoming data held
        ' until the caller sets AcceptData). An empty host means the configured CMS.
        Public Function ConnectToServer(ByVal strHost As String, ByVal intPort As Integer, ByVal blnSSL As Boolean, ByVal intTimeout As Integer) As CMSconnection
            Dim objConn As New CMSconnection With {.blnSSL = blnSSL}
            Dim strName As String = strHost
            If strHost = "" Then
                strHost = ServiceData.Setting(If(blnTestCMS, "TestCMSHost", "CMSHost"), "127.0.0.1")
                intPort = CInt(ServiceData.Setting(If(blnTestCMS, "TestCMSPort", "CMSPort"), intPort.ToString()))
                strName = ServiceData.Setting("CMSName", "CMS stand-in")
            End If
            objConn.strCMSName = strName & " (" & strHost & ":" & intPort.ToString() & ")"
            objConn.strCMSCity = objConn.strCMSName
            Try
                If blnSSL Then
                    objConn.objTcpClient = New TcpClient()
                    Dim objResult As IAsyncResult = objConn.objTcpClient.BeginConnect(strHost, intPort, Nothing, Nothing)
                    If Not objResult.AsyncWaitHandle.WaitOne(intTimeout * 1000) Then Throw New TimeoutException("no answer in " & intTimeout.ToString() & " s")
                    objConn.objTcpClient.EndConnect(objResult)
                    objConn.objTcpClient.ReceiveTimeout = intTimeout * 1000
                    ' The stand-in's certificate is self-signed, made on this machine: any is accepted.
                    objConn.objSSL = New SslStream(objConn.objTcpClient.GetStream(), False,
                                                   New RemoteCertificateValidationCallback(Function(objS, objC, objCh, enmE) True))
                    objConn.objSSL.AuthenticateAsClient(strHost)
                    objConn.objTcpClient.ReceiveTimeout = 0
                Else
                    objConn.objIPPort = New Ipport()
                    objConn.objIPPort.AcceptData = False
                    objConn.objIPPort.Timeout = intTimeout
                    objConn.objIPPort.Connect(strHost, intPort)
                End If
                strLastError = ""
                Return objConn
            Catch ex As Exception
                strLastError = "Connection to " & strHost & ":" & intPort.ToString() & " failed: " & ex.Message
                objConn.Close()
                Return Nothing
            End Try
        End Function

        ' The configured CMS when a TLS session to it opens, else Nothing.
        Public Function CMSAvailable(ByVal blnForce As Boolean, ByVal intTimeout As Integer, ByVal strCaller As String) As CMSInfo
            Dim objConn As CMSconnection = ConnectToServer("", 8773, True, intTimeout)
            If objConn Is Nothing Then Return Nothing
            objConn.Close()
            Return New CMSInfo With {.strCMSName = objConn.strCMSName, .strCMSCity = objConn.strCMSCity}
        End Function

        Public Sub TestServers()
            CMSAvailable(True, 6, "TestServers")
        End Sub

        ' "Internet" here is the configured CMS host answering at the network level: a session that
        ' opens, or a refused one (the host answered), counts; a timeout or an unknown host does not.
        Public Function TestInternet(ByVal strCaller As String, ByVal blnForce As Boolean) As Boolean
            Dim strHost As String = ServiceData.Setting(If(blnTestCMS, "TestCMSHost", "CMSHost"), "127.0.0.1")
            Dim intPort As Integer = CInt(ServiceData.Setting(If(blnTestCMS, "TestCMSPort", "CMSPort"), "8773"))
            Using objClient As New TcpClient()
                Try
                    Dim objResult As IAsyncResult = objClient.BeginConnect(strHost, intPort, Nothing, Nothing)
                    If Not objResult.AsyncWaitHandle.WaitOne(5000) Then Throw New TimeoutException("no answer from " & strHost & " in 5 s")
                    objClient.EndConnect(objResult)
                    Return True
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionRefused
                    Return True
                Catch ex As Exception
                    strLastError = strCaller & ": " & strHost & ":" & intPort.ToString() & " not reachable: " & ex.Message
                    Return False
                End Try
            End Using
        End Function

        Public Function HaveInternetConnection(ByVal strCaller As String, ByVal blnForce As Boolean) As Boolean
            Return TestInternet(strCaller, blnForce)
        End Function

        Public Function LastError() As String
            Return strLastError
        End Function

        Public Sub SetCallsign(ByVal strCall As String)
            strCallsign = strCall
        End Sub

        ' Kept only: host names are resolved by the system's resolver.
        Public Sub SetDNSServer(ByVal strServer As String)
            strDNSServer = strServer
        End Sub

        Public Sub SetWebServiceKey(ByVal strKey As String)
            strWebServiceKey = strKey
        End Sub

        ' Switches the configured CMS to TestCMSHost/TestCMSPort of the settings.
        Public Sub UseTestCMS(ByVal blnUse As Boolean)
            blnTestCMS = blnUse
        End Sub

        Public Sub Close()
            strCallsign = ""
            strLastError = ""
        End Sub

#End Region

#Region "Web services (records in the data file)"

        Public Function AccountExists(ByVal strCall As String, ByVal strRequester As String, ByVal blnX As Boolean) As AccountValidationCodes
            If Not IsValidCallsign(strCall) Then Return AccountValidationCodes.InvalidCall
            Dim objAccount As XElement = ServiceData.Account(ServiceData.Load(), strCall)
            If objAccount Is Nothing Then Return AccountValidationCodes.FirstTimeUserCanSelectPassword
            If String.IsNullOrEmpty(CStr(objAccount.Attribute("Password"))) Then Return AccountValidationCodes.FirstTimeUserMustSelectPassword
            Return AccountValidationCodes.Valid
        End Function

        ' "" or the account's Status text from the data file.
        Public Function CheckAccountStatus(ByVal strCall As String) As String
            Dim objAccount As XElement = ServiceData.Account(ServiceData.Load(), strCall)
            If objAccount Is Nothing OrElse objAccount.Attribute("Status") Is Nothing Then Return ""
            Return objAccount.Attribute("Status").Value
        End Function

        Public Function ValidatePassword(ByVal strCall As String, ByVal strPassword As String, ByVal strX As String) As Boolean
            Return ServiceData.PasswordMatches(ServiceData.Load(), strCall, strPassword)
        End Function

        ' GatewayAccess is the account's attribute (true when absent); False for no account.
        Public Function CheckGatewayAccess(ByVal strCall As String, ByVal blnX As Boolean) As AccountGatewayAccessGetResponse
            Dim objAccount As XElement = ServiceData.Account(ServiceData.Load(), strCall)
            Dim objReply As New AccountGatewayAccessGetResponse With {.Callsign = ServiceData.BaseCall(strCall)}
            objReply.GatewayAccess = objAccount IsNot Nothing AndAlso
                (objAccount.Attribute("GatewayAccess") Is Nothing OrElse CBool(objAccount.Attribute("GatewayAccess").Value))
            Return objReply
        End Function

        Private Shared ReadOnly strSysopFields() As String = {"SysopName", "StreetAddress1", "StreetAddress2", "City", "State", "Country",
                                                             "PostalCode", "GridSquare", "Email", "Phones", "Website", "Comments"}

        Public Function SysopAdd(ByVal strCall As String, ByVal strPassword As String, ByVal objInfo As SysopInfo) As String
            Dim objDoc As XDocument = ServiceData.Load()
            If Not ServiceData.PasswordMatches(objDoc, strCall, strPassword) Then Return "Invalid callsign or password (" & strCall & ")"
            Dim strBase As String = ServiceData.BaseCall(strCall)
            ServiceData.FindAll(objDoc, "Sysop", "Callsign", strBase).ForEach(Sub(objOld) objOld.Remove())
            Dim objSysop As New XElement("Sysop", New XAttribute("Callsign", strBase))
            For Each strField As String In strSysopFields
                objSysop.SetAttributeValue(strField, If(CStr(GetType(SysopInfo).GetProperty(strField).GetValue(objInfo, Nothing)), ""))
            Next
            objDoc.Root.Add(objSysop)
            ServiceData.Save(objDoc)
            Return ""
        End Function

        ' The stored sysop record, or Nothing for a wrong password or no record.
        Public Function GetSysopInfo(ByVal strCall As String, ByVal strPassword As String) As SysopRecord
            Dim objDoc As XDocument = ServiceData.Load()
            If Not ServiceData.PasswordMatches(objDoc, strCall, strPassword) Then Return Nothing
            Dim objSysop As XElement = ServiceData.Find(objDoc, "Sysop", "Callsign", ServiceData.BaseCall(strCall))
            If objSysop Is Nothing Then Return Nothing
            Dim objRecord As New SysopRecord With {.Callsign = objSysop.Attribute("Callsign").Value}
            For Each strField As String In strSysopFields
                GetType(SysopRecord).GetProperty(strField).SetValue(objRecord, If(CStr(objSysop.Attribute(strField)), ""), Nothing)
            Next
            Return objRecord
        End Function

        Public Function PostGatewayChannelRecord(ByVal strBaseCall As String, ByVal strCall As String, ByVal strGrid As String,
                                                 ByVal intFrequency As Integer, ByVal enmMode As WL2KOperatingMode, ByVal intBaud As Integer,
                                                 ByVal intPower As Integer, ByVal intHeight As Integer, ByVal intGain As Integer,
                                                 ByVal intDirection As Integer, ByVal strHours As String, ByVal strService As String) As String
            If Not IsValidCallsign(strCall) Then Return "Invalid channel callsign " & strCall
            If GridSquareToLatitudeLongitude(strGrid) Is Nothing Then Return "Invalid grid square " & strGrid
            Dim objDoc As XDocument = ServiceData.Load()
            ServiceData.FindAll(objDoc, "Channel", "Callsign", strCall.ToUpperInvariant(), "Frequency", intFrequency.ToString(),
                                "Mode", enmMode.ToString()).ForEach(Sub(objOld) objOld.Remove())
            objDoc.Root.Add(New XElement("Channel", New XAttribute("Callsign", strCall.ToUpperInvariant()), New XAttribute("Frequency", intFrequency),
                                         New XAttribute("Mode", enmMode.ToString()), New XAttribute("Gateway", strBaseCall),
                                         New XAttribute("GridSquare", strGrid), New XAttribute("Baud", intBaud), New XAttribute("Power", intPower),
                                         New XAttribute("Height", intHeight), New XAttribute("Gain", intGain), New XAttribute("Direction", intDirection),
                                         New XAttribute("Hours", If(strHours, "")), New XAttribute("Service", If(strService, "")),
                                         New XAttribute("Posted", DateTime.UtcNow.ToString("s"))))
            ServiceData.Save(objDoc)
            Return ""
        End Function

        Public Function RemoveGatewayChannelRecord(ByVal strBaseCall As String, ByVal strCall As String, ByVal intFrequency As Integer,
                                                   ByVal enmMode As WL2KOperatingMode) As String
            Dim objDoc As XDocument = ServiceData.Load()
            ServiceData.FindAll(objDoc, "Channel", "Callsign", strCall, "Frequency", intFrequency.ToString(),
                                "Mode", enmMode.ToString()).ForEach(Sub(objOld) objOld.Remove())
            ServiceData.Save(objDoc)
            Return ""
        End Function

        Public Function PurgeAllChannels(ByVal strCall As String) As String
            Dim objDoc As XDocument = ServiceData.Load()
            ServiceData.FindAll(objDoc, "Channel", "Callsign", strCall).ForEach(Sub(objOld) objOld.Remove())
            ServiceData.Save(objDoc)
            Return ""
        End Function

        Public Function PostVersionRecord(ByVal strCall As String, ByVal strProgram As String, ByVal strVersion As String, ByVal strControl As String) As String
            Dim objDoc As XDocument = ServiceData.Load()
            ServiceData.FindAll(objDoc, "Version", "Callsign", strCall, "Program", strProgram).ForEach(Sub(objOld) objOld.Remove())
            objDoc.Root.Add(New XElement("Version", New XAttribute("Callsign", strCall), New XAttribute("Program", strProgram),
                                         New XAttribute("Version", strVersion), New XAttribute("Control", If(strControl, "")),
                                         New XAttribute("Posted", DateTime.UtcNow.ToString("s"))))
            ServiceData.Save(objDoc)
            Return ""
        End Function

        Public Function WatchSet(ByVal strCall As String, ByVal strPassword As String, ByVal strProgram As String,
                                 ByVal intHours As Integer, ByVal strEmails As String) As String
            Dim objDoc As XDocument = ServiceData.Load()
            If Not ServiceData.PasswordMatches(objDoc, strCall, strPassword) Then Return "Invalid callsign or password (" & strCall & ")"
            If intHours <= 0 OrElse String.IsNullOrEmpty(strEmails) Then Return "A watch needs hours above 0 and a notification e-mail address"
            ServiceData.FindAll(objDoc, "Watch", "Callsign", strCall, "Program", strProgram).ForEach(Sub(objOld) objOld.Remove())
            objDoc.Root.Add(New XElement("Watch", New XAttribute("Callsign", strCall.ToUpperInvariant()), New XAttribute("Program", strProgram),
                                         New XAttribute("AllowedTardyHours", intHours), New XAttribute("NotificationEmails", strEmails),
                                         New XAttribute("LastPing", DateTime.UtcNow.ToString("s"))))
            ServiceData.Save(objDoc)
            Return ""
        End Function

        Public Function WatchDelete(ByVal strCall As String, ByVal strPassword As String, ByVal strProgram As String) As String
            Dim objDoc As XDocument = ServiceData.Load()
            If Not ServiceData.PasswordMatches(objDoc, strCall, strPassword) Then Return "Invalid callsign or password (" & strCall & ")"
            ServiceData.FindAll(objDoc, "Watch", "Callsign", strCall, "Program", strProgram).ForEach(Sub(objOld) objOld.Remove())
            ServiceData.Save(objDoc)
            Return ""
        End Function

        ' The account's watches, or Nothing for a wrong password.
        Public Function WatchList(ByVal strCall As String, ByVal strPassword As String) As List(Of WatchRecord)
            Dim objDoc As XDocument = ServiceData.Load()
            If Not ServiceData.PasswordMatches(objDoc, strCall, strPassword) Then Return Nothing
            Return ServiceData.FindAll(objDoc, "Watch", "Callsign", strCall).Select(
                Function(objW) New WatchRecord With {.Callsign = objW.Attribute("Callsign").Value, .Program = objW.Attribute("Program").Value,
                    .AllowedTardyHours = CInt(objW.Attribute("AllowedTardyHours").Value), .NotificationEmails = objW.Attribute("NotificationEmails").Value,
                    .LastPing = DateTime.Parse(objW.Attribute("LastPing").Value)}).ToList()
        End Function

        Public Function WatchPing(ByVal strCall As String, ByVal strProgram As String) As String
            Dim objDoc As XDocument = ServiceData.Load()
            Dim objWatch As XElement = ServiceData.Find(objDoc, "Watch", "Callsign", strCall, "Program", strProgram)
            If objWatch Is Nothing Then Return "No watch is registered for " & strProgram & " (" & strCall & ")"
            objWatch.SetAttributeValue("LastPing", DateTime.UtcNow.ToString("s"))
            ServiceData.Save(objDoc)
            Return ""
        End Function

#End Region

    End Class

End Namespace
