' Tests of the AGWPE, VARA FM and Kantronics channels: each server started the way PrimaryThread
' starts it from the settings, against the radio stand-ins (stubs/Radio) and the CMS stand-in
' (stubs/CMS), and the AGWPE dialog's port query against the AGWPE stand-in.
Imports System.Net
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Windows.Forms
Imports SOLRITRA_Packet
Imports SOLRITRA_Packet.Globals

Public Class ChannelTests
    Implements IDisposable

    Friend strDirectory As String = Path.Combine(Path.GetTempPath(), "ChannelTests" & Guid.NewGuid.ToString("N"))
    Private strOldDataFile As String = Environment.GetEnvironmentVariable("WINLINK_STANDIN_DATA")
    Friend objCMS As New CMSStandIn
    Private objStation As RadioStation
    Friend intRadioPort As Integer = FreePort()

    ' A CMS stand-in on a free port that knows the gateway N0GW, found through the interop's data
    ' file, and a fresh settings file with the site's callsign and password.
    Public Sub New()
        Directory.CreateDirectory(strDirectory)
        strLogDirectory = strDirectory & Path.DirectorySeparatorChar
        Dim intCMSPort As Integer = FreePort()
        Dim strDataFile As String = Path.Combine(strDirectory, "WinlinkStandIn.xml")
        File.WriteAllText(strDataFile, "<WinlinkStandIn><Settings CMSName=""CMS stand-in"" CMSHost=""127.0.0.1"" CMSPort=""" & intCMSPort &
                          """ TestCMSHost=""127.0.0.1"" TestCMSPort=""" & intCMSPort & """ />" &
                          "<Account Callsign=""N0GW"" Password=""secret"" GatewayAccess=""true"" /></WinlinkStandIn>")
        Environment.SetEnvironmentVariable("WINLINK_STANDIN_DATA", strDataFile)
        objCMS.Start(0, intCMSPort)
        If objWL2KInterop Is Nothing Then objWL2KInterop = New WinlinkInterop.WinlinkInterop("SOLRITRA Packet")
        queTNCEvents.Clear()
        queTCPEvents.Clear()
        queMainDisplay.Clear()
        objINIFile = New INIFile(Path.Combine(strDirectory, "SOLRITRA Packet.ini"))
        objINIFile.WriteString("Site Properties", "Base Callsign", "N0GW")
        objINIFile.WriteString("Site Properties", "Password", "secret")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If objStation IsNot Nothing Then objStation.Stop()
        objCMS.Stop()
        Environment.SetEnvironmentVariable("WINLINK_STANDIN_DATA", strOldDataFile)
        blnEnableVaraFM = False
        Try : Directory.Delete(strDirectory, True) : Catch : End Try
    End Sub

    ' A free port in 2000-32000 (the VARA FM setting's range) whose next port is free too.
    Friend Shared Function FreePort() As Integer
        Dim objRandom As New Random
        Do
            Dim intPort As Integer = objRandom.Next(20000, 31000)
            Try
                Dim objFirst As New TcpListener(IPAddress.Loopback, intPort)
                Dim objSecond As New TcpListener(IPAddress.Loopback, intPort + 1)
                objFirst.Start()
                objSecond.Start()
                objFirst.Stop()
                objSecond.Stop()
                Return intPort
            Catch
            End Try
        Loop
    End Function

    Friend Shared Function WaitUntil(objTest As Func(Of Boolean), intTimeoutMs As Integer) As Boolean
        Dim dttEnd As Date = Now.AddMilliseconds(intTimeoutMs)
        Do Until objTest()
            If Now > dttEnd Then Return False
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    ' The connections grid's feed: a row for the call, or the removal (negative id) of a row.
    Private Shared Function DisplayHas(objTest As Func(Of DisplayData, Boolean)) As Boolean
        Return queMainDisplay.ToArray().OfType(Of DisplayData).Any(objTest)
    End Function

    ' The settings loaded the way Main loads them at start.
    Friend Sub LoadSettings()
        objSOLRITRAPacketProperties.GetSiteProperties(stcSiteProperties)
        blnEnableVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Enable Vara FM", False)
        strVaraProgramFile = objINIFile.GetString("Vara FM TNC", "Vara Program File", "C:\Vara FM\VARAFM.exe")
        blnLaunchVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Launch Vara FM", True)
        strVaraSignOn = objINIFile.GetString("Vara FM TNC", "Vara Sign On", "")
        intVaraCommandPort = GetBoundedINIInteger("Vara FM TNC", "TCP Port", 8300, 2000, 32000)
        intVaraDataPort = intVaraCommandPort + 1
        strVaraTNCAddress = objINIFile.GetString("Vara FM TNC", "TNC Address", "127.0.0.1")
        objSOLRITRAPacketProperties.GetTNCProperties(stcTNCProperties)
        ReDim stcPortProperties(stcTNCProperties.NumberOfPorts - 1)
        For intPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
            objSOLRITRAPacketProperties.GetPortProperties(stcPortProperties(intPort), 1 + intPort)
        Next
        objSOLRITRAPacketProperties.GetPortProperties(stcVaraPortProperties, -1)
        blnSomePortsEnabled = True
    End Sub

    Friend Sub WriteAgwpeSettings()
        objINIFile.WriteString("TNC Properties", "TNC Type", "AGWPE")
        objINIFile.WriteString("TNC Properties", "AGW IP Address", "127.0.0.1")
        objINIFile.WriteInteger("TNC Properties", "AGW IP Port", intRadioPort)
        objINIFile.WriteBoolean("TNC Properties", "AGW Remote", True)
        objINIFile.WriteString("TNC Properties", "AGW Call sign", "N0GW-10")
        objINIFile.WriteString("Port 1 Properties", "Callsign", "N0GW-10")
        objINIFile.WriteString("Port 1 Properties", "Sign On", "Welcome to the N0GW gateway")
    End Sub

    ' A station connects, is signed in to the CMS, exchanges text both ways and disconnects, and
    ' the connections grid gets the row and its removal.
    Private Sub RunSession(intConnectionId As Integer, strSignOn As String)
        objStation.ConnectStation("W1ABC")
        Assert.True(objStation.WaitFor(strSignOn, 10000), objStation.Output)
        Assert.True(objStation.WaitFor("*** W1ABC connected to the CMS stand-in through N0GW", 20000), objStation.Output)
        Assert.True(DisplayHas(Function(d) d.ConnectionID = intConnectionId And d.Callsign = "W1ABC"))

        objStation.SendText("Hello CMS")
        Assert.True(objStation.WaitFor("*** Received 9 characters: Hello CMS", 15000), objStation.Output)

        objStation.Disconnect()
        Assert.True(WaitUntil(Function() DisplayHas(Function(d) d.ConnectionID = -intConnectionId), 10000))
    End Sub

    <Fact>
    Public Sub AgwpeStationIsBridgedToTheCMS()
        objStation = New AgwpeStation
        objStation.Start(intRadioPort)
        WriteAgwpeSettings()
        LoadSettings()
        Dim objPrimaryThread As New PrimaryThread
        Try
            Assert.True(objStation.WaitFor("*** N0GW-10 registered", 20000), objStation.Output)
            RunSession(10, "Welcome to the N0GW gateway")
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

    <Fact>
    Public Sub AgwpeStationIsToldAndDroppedWhenNoCMSAnswers()
        objStation = New AgwpeStation
        objStation.Start(intRadioPort)
        WriteAgwpeSettings()
        LoadSettings()
        objCMS.Stop()
        Dim objPrimaryThread As New PrimaryThread
        Try
            Assert.True(objStation.WaitFor("*** N0GW-10 registered", 20000), objStation.Output)
            objStation.ConnectStation("W1ABC")
            Assert.True(objStation.WaitFor("No CMS site is available - disconnecting.", 20000), objStation.Output)
            Assert.True(objStation.WaitFor("*** gateway disconnects W1ABC", 10000), objStation.Output)
            Assert.False(DisplayHas(Function(d) d.Callsign = "W1ABC"))
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

    ' With the relay down the station is told so and then dropped: the disconnect goes out after
    ' the message, once the engine has nothing outstanding.
    <Fact>
    Public Sub AgwpeStationIsToldAndDroppedWhenTheRelayIsDown()
        objStation = New AgwpeStation
        objStation.Start(intRadioPort)
        WriteAgwpeSettings()
        objINIFile.WriteBoolean("Site Properties", "Use SOLRITRA Relay", True)
        objINIFile.WriteString("Site Properties", "SOLRITRA Relay", "127.0.0.1")
        LoadSettings()
        Dim objPrimaryThread As New PrimaryThread
        Try
            Assert.True(objStation.WaitFor("*** N0GW-10 registered", 20000), objStation.Output)
            objStation.ConnectStation("W1ABC")
            Assert.True(objStation.WaitFor("*** Unable to connect to SOLRITRA Relay at 127.0.0.1", 20000), objStation.Output)
            Assert.True(objStation.WaitFor("*** gateway disconnects W1ABC", 10000), objStation.Output)
        Finally
            objPrimaryThread.Close()
            stcSiteProperties.UseSOLRITRARelay = False
        End Try
    End Sub

    <Fact>
    Public Sub VaraFMStationIsBridgedToTheCMS()
        objStation = New VaraFMStation
        objStation.Start(intRadioPort)
        objINIFile.WriteBoolean("Vara FM TNC", "Enable Vara FM", True)
        objINIFile.WriteBoolean("Vara FM TNC", "Launch Vara FM", False)
        ' The modem program is not launched, but its file must exist: the stand-in's own.
        objINIFile.WriteString("Vara FM TNC", "Vara Program File", GetType(VaraFMStation).Assembly.Location)
        objINIFile.WriteInteger("Vara FM TNC", "TCP Port", intRadioPort)
        objINIFile.WriteString("Vara FM TNC", "TNC Address", "127.0.0.1")
        objINIFile.WriteString("Vara FM TNC", "Callsign", "N0GW-10")
        objINIFile.WriteString("Vara FM TNC", "Vara Sign On", "Welcome to N0GW on VARA FM")
        LoadSettings()
        Dim objPrimaryThread As New PrimaryThread
        Try
            Assert.True(objStation.WaitFor("*** LISTEN ON", 20000), objStation.Output)
            ' The VARA FM channel is added after the one packet port: id 10 x 1 + 9.
            RunSession(19, "Welcome to N0GW on VARA FM")
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

    <Fact>
    Public Sub VaraFMDoesNotStartWithoutTheModemFile()
        objINIFile.WriteBoolean("Vara FM TNC", "Enable Vara FM", True)
        objINIFile.WriteString("Vara FM TNC", "Vara Program File", Path.Combine(strDirectory, "VARAFM.exe"))
        LoadSettings()
        Dim objServer As ITNCDriver = New ServerVaraFM
        Assert.False(objServer.Initialize())
        Assert.Contains(queTNCEvents.ToArray(), Function(o) CStr(o).Contains("Unable to find Vara FM TNC"))
        objServer.Release()
    End Sub

    <Fact>
    Public Sub KantronicsStationIsBridgedToTheCMS()
        objStation = New KantronicsStation
        objStation.Start(intRadioPort)
        Dim strAps As String = Path.Combine(strDirectory, "KPC3Plus.aps")
        File.WriteAllLines(strAps, {"; stand-in TNC settings", "MAXFRAME 4", "INTFACE TERMINAL", "CONOK ON"})
        objINIFile.WriteString("TNC Properties", "TNC Type", "KPC3+")
        objINIFile.WriteString("TNC Properties", "Serial Port", "127.0.0.1:" & intRadioPort.ToString)
        objINIFile.WriteString("TNC Properties", "Serial Baud Rate", "9600")
        objINIFile.WriteString("TNC Properties", "TNC Config File", strAps)
        objINIFile.WriteString("Port 1 Properties", "Callsign", "N0GW-10")
        objINIFile.WriteString("Port 1 Properties", "Sign On", "Welcome to the N0GW gateway")
        LoadSettings()
        Dim objPrimaryThread As New PrimaryThread
        Try
            Assert.True(WaitUntil(Function() queTNCEvents.ToArray().Any(Function(o) CStr(o).Contains("KPC3+ initialization successful")), 30000))
            ' The .aps lines were replayed, except those the code skips (INT..., CONOK).
            Assert.Contains("*** MAXFRAME 4", objStation.Output)
            Assert.DoesNotContain("INTFACE TERMINAL", objStation.Output)
            Assert.Contains("*** MYCALL N0GW-10", objStation.Output)
            RunSession(10, "Welcome to the N0GW gateway")
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

    ' The Packet Channels dialog asks a remote engine for its ports and shows their count. The
    ' count may already stand in the label from the settings, so the test waits for the end of
    ' the dialog's own query: the refresh button turns lime on success.
    <Fact>
    Public Sub AgwpeDialogPortQueryListsTheEnginePorts()
        objStation = New AgwpeStation
        objStation.Start(intRadioPort)
        WriteAgwpeSettings()
        LoadSettings()
        Dim strCount As String = ""
        Dim objColor As Color
        ' On its own thread so a message box on failure cannot hold the test.
        Dim thrDialog As New Thread(
            Sub()
                Using objDialog As New DialogAGWPEPacket
                    objDialog.Show()
                    Dim objLabel As Control = objDialog.Controls.Find("lblPortCount", True)(0)
                    Dim objButton As Control = objDialog.Controls.Find("btnPortRefresh", True)(0)
                    ' Past the dialog's own 10 second watchdog, which paints a failure tomato.
                    Dim dttEnd As Date = Now.AddSeconds(15)
                    Do While objButton.BackColor <> Color.Lime And Now < dttEnd
                        Application.DoEvents()
                        Thread.Sleep(20)
                    Loop
                    objColor = objButton.BackColor
                    strCount = objLabel.Text
                    objDialog.Close()
                End Using
            End Sub)
        thrDialog.IsBackground = True
        thrDialog.SetApartmentState(ApartmentState.STA)
        thrDialog.Start()
        Assert.True(thrDialog.Join(25000))
        Assert.Equal(Color.Lime, objColor)
        Assert.Equal("2", strCount)
        Assert.Equal(2, stcTNCProperties.NumberOfPorts)
    End Sub
End Class
