Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml.Linq
Imports SOLRITRA_Packet

' A radio session relayed through TelnetConnection to the CMS stand-in (TLS, or the relay port
' 8772), and the account checks of Globals against the stand-in's data file.
Public Class InteropTests
    Implements IDisposable

    ''' <summary>
    ''' Captured when the instance is built so that Dispose can put it back; if it was Nothing,
    ''' restoring it clears the variable again.
    ''' </summary>
    Private strOldData As String = Environment.GetEnvironmentVariable("WINLINK_STANDIN_DATA")
    Private objStandIn As New CMSStandIn()
    Private intTlsPort As Integer
    Private strFolder As String

    Public Sub New()
        strFolder = Path.Combine(Path.GetTempPath(), "solritra-cms-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        ' Set ahead of the load, the save and the interop construction below, so that they work on
        ' this folder's data file and not on one shared with other tests.
        Environment.SetEnvironmentVariable("WINLINK_STANDIN_DATA", Path.Combine(strFolder, "WinlinkStandIn.xml"))
        intTlsPort = ChannelTests.FreePort()
        Dim objDoc As XDocument = WinlinkInterop.ServiceData.Load()
        objDoc.Root.Element("Settings").SetAttributeValue("CMSPort", intTlsPort)
        ' K2NO is stored with GatewayAccess false, so its theory row expects the password check to
        ' pass while CheckGatewayAccess returns False.
        objDoc.Root.Add(New XElement("Account", New XAttribute("Callsign", "W1GW"), New XAttribute("Password", "Secret1")),
                        New XElement("Account", New XAttribute("Callsign", "K2NO"), New XAttribute("Password", "pw2"), New XAttribute("GatewayAccess", "false")))
        WinlinkInterop.ServiceData.Save(objDoc)
        objWL2KInterop = New WinlinkInterop.WinlinkInterop("WL2K")
        ' Kept with a trailing separator because other code appends file names straight onto
        ' strLogDirectory.
        strLogDirectory = strFolder & Path.DirectorySeparatorChar
        stcSiteProperties.BaseCall = "W1GW"
        stcSiteProperties.Password = "Secret1"
        stcSiteProperties.UseSOLRITRARelay = False
        stcSiteProperties.SOLRITRARelayAddress = "127.0.0.1"
        stcSiteProperties.intDisconnectDelay = 0
        stcPortProperties(0).Frequency = 145050000
        stcPortProperties(0).OnAirBaud = 1200
        blnEnableSecureServerLogin = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objStandIn.Stop()
        Environment.SetEnvironmentVariable("WINLINK_STANDIN_DATA", strOldData)
        Try
            ' A failed delete is ignored, so a file still held open does not fail a test that has
            ' already passed.
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    ' Signs in with the gateway's password, exchanges a line each way, and "bye" ends the session.
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub RadioSessionSignsInExchangesTextAndEnds(blnRelay As Boolean)
        ' The relay case gives the relay port 8772 and 0 for TLS, and the direct case does the
        ' reverse, so only the listener that this session should reach gets a port.
        objStandIn.Start(If(blnRelay, 8772, 0), If(blnRelay, 0, intTlsPort))
        stcSiteProperties.UseSOLRITRARelay = blnRelay
        Dim objTelnet As New TelnetConnection("K1USR", 10)
        Try
            Assert.True(objTelnet.Logon("test"))
            Dim sbReceived As New StringBuilder
            ' The greeting names both the radio user and W1GW, the base call set in the
            ' constructor, which shows the sign-in used the site's account.
            WaitFor(objTelnet, sbReceived, Function(enmState) sbReceived.ToString.Contains("K1USR connected to the CMS stand-in through W1GW"))
            objTelnet.SendData(Encoding.ASCII.GetBytes("hello cms" & vbCr))
            WaitFor(objTelnet, sbReceived, Function(enmState) sbReceived.ToString.Contains("Received 9 characters: hello cms"))
            objTelnet.SendData(Encoding.ASCII.GetBytes("bye" & vbCr))
            WaitFor(objTelnet, sbReceived, Function(enmState) enmState = ELinkStates.Disconnect)
            Assert.Contains("Bye K1USR", sbReceived.ToString)
        Finally
            ' Closed in Finally so that the connection is released even when WaitFor times out.
            objTelnet.Close()
        End Try
    End Sub

    ' A wrong gateway password gets the challenge answer refused and the session closed.
    <Fact>
    Public Sub WrongPasswordIsRefusedAtSignIn()
        objStandIn.Start(0, intTlsPort)
        ' Differs from Secret1 stored for W1GW in the data file, so the gateway's answer to the
        ' challenge cannot match.
        stcSiteProperties.Password = "Wrong1"
        Dim objTelnet As New TelnetConnection("K1USR", 10)
        Try
            ' Logon still succeeds here; the refusal arrives later in the queued data, and the
            ' session then ends with a Disconnect state.
            Assert.True(objTelnet.Logon("test"))
            Dim sbReceived As New StringBuilder
            WaitFor(objTelnet, sbReceived, Function(enmState) enmState = ELinkStates.Disconnect)
            Assert.Contains("Secure login failed", sbReceived.ToString)
        Finally
            objTelnet.Close()
        End Try
    End Sub

    ' Site Properties' checks: password, gateway access, and the sysop record stored and read back.
    <Theory>
    <InlineData("W1GW", "secret1", True, True)>
    <InlineData("W1GW", "Secret2", False, True)>
    <InlineData("K2NO", "pw2", True, False)>
    <InlineData("N0NE", "pw", False, False)>
    Public Sub AccountChecksAnswerFromTheDataFile(strCall As String, strPassword As String, blnPasswordOK As Boolean, blnGateway As Boolean)
        objStandIn.Start(0, intTlsPort)
        ' Across the rows, "secret1" is accepted for the stored Secret1, so the password check
        ' ignores case. Secret2 fails, and the unknown N0NE fails both checks.
        Assert.Equal(blnPasswordOK, CheckCallsignPassword(strCall, strPassword))
        Assert.Equal(blnGateway, CheckGatewayAccess(strCall))
        stcSiteProperties.BaseCall = strCall
        stcSiteProperties.Password = strPassword
        stcSiteProperties.SysopName = "Ann Op"
        ' Saving succeeds only for the rows whose password passes. When it fails, either no record
        ' or one without the name meets the check below.
        Assert.Equal(blnPasswordOK, SavedToSystem())
        Dim objRecord As WinlinkServiceClasses.SysopRecord = objWL2KInterop.GetSysopInfo(strCall, strPassword)
        Assert.Equal(If(blnPasswordOK, "Ann Op", Nothing), If(objRecord Is Nothing, Nothing, objRecord.SysopName))
    End Sub

    ' The shortest base call, three characters, is judged like a longer one.
    <Fact>
    Public Sub ThreeCharacterBaseCallIsAValidHamCallsign()
        Assert.True(IsValidHamCallsign("K1A"))
    End Sub

    ' The site password is kept encrypted in the ini file and only the same callsign's key opens it.
    <Fact>
    Public Sub StoredPasswordIsEncryptedAndReadBackForTheSameCallsign()
        objINIFile = New INIFile(Path.Combine(strLogDirectory, "SOLRITRA Packet.ini"))
        Assert.True(StorePassword("W1GW", "Secret1"))
        ' The raw Password2 value must not contain the plain text.
        Assert.DoesNotContain("Secret1", objINIFile.GetString("Site Properties", "Password2", ""))
        Assert.Equal("Secret1", GetPassword("W1GW"))
        ' Another callsign gets an empty string rather than an error.
        Assert.Equal("", GetPassword("W9XX"))
    End Sub

    Private Function SavedToSystem() As Boolean
        ' A fresh settings file in the test folder is opened for each save.
        objINIFile = New INIFile(Path.Combine(strLogDirectory, "SOLRITRA Packet.ini"))
        Return objINIFile.SavePropertiesToSystem()
    End Function

    ' Collects the text the session hands to the radio side until fncDone holds for a state seen.
    Private Sub WaitFor(objTelnet As TelnetConnection, sbReceived As StringBuilder, fncDone As Func(Of ELinkStates, Boolean))
        ' A single 15-second deadline covers the whole wait, not each item.
        Dim dttEnd As Date = Now.AddSeconds(15)
        Do While Now < dttEnd
            If objTelnet.queServer.Count > 0 Then
                ' Each item's bytes are appended before fncDone is tested, so text that arrives
                ' together with the final state is still kept.
                Dim stcData As TelnetData = CType(objTelnet.queServer.Dequeue(), TelnetData)
                sbReceived.Append(Encoding.ASCII.GetString(stcData.Data))
                If fncDone(stcData.State) Then Exit Sub
            Else
                Thread.Sleep(20)
            End If
        Loop
        ' The message carries everything gathered so far, which shows where the session stalled.
        Throw New TimeoutException("Not seen in 15 s; received: " & sbReceived.ToString)
    End Sub

End Class
