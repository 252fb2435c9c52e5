' Tests of the KISS channel: ServerTNCKiss over the TNCKissInterface replacement, started the way
' PrimaryThread starts it, against the KISS TNC + station stand-in (stubs/Radio/KissStation.vb)
' and the CMS stand-in (stubs/CMS).
Imports SOLRITRA_Packet
Imports SOLRITRA_Packet.Globals

Public Class KissTests
    Implements IDisposable

    ' ChannelTests' set-up serves as the fixture, as in JobTests: a CMS stand-in that knows the
    ' gateway N0GW, and a fresh settings file.
    Private objSetup As New ChannelTests
    Private objStation As New KissStation
    ''' <summary>
    ''' Field initializers run in declaration order, so objSetup already exists when its radio port
    ''' is read here.
    ''' </summary>
    Private intKissPort As Integer = objSetup.intRadioPort

    ' The settings for a KISS TNC over TCP with one channel, N0GW-10, that beacons.
    Public Sub New()
        Dim strAps As String = Path.Combine(objSetup.strDirectory, "ExampleKiss.aps")
        ' MAXFRAMESIZE 32 is what forces the long line of the first test into several frames. The
        ' TXDELAY 30 value is looked for in the station's output.
        File.WriteAllLines(strAps, {"TXDELAY 30", "MAXFRAMESIZE 32", "MAXFRAMES 2", "ACKTIMER 3", "MAXRETRY 5"})
        objINIFile.WriteString("TNC Properties", "TNC Type", "KISS TNC")
        objINIFile.WriteString("TNC Properties", "Serial Port", "TCP")
        objINIFile.WriteString("TNC Properties", "TCP Host", "127.0.0.1")
        objINIFile.WriteInteger("TNC Properties", "TCP Port", intKissPort)
        objINIFile.WriteString("TNC Properties", "TNC Config File", strAps)
        objINIFile.WriteString("Port 1 Properties", "Callsign", "N0GW-10")
        objINIFile.WriteString("Port 1 Properties", "Sign On", "Welcome to the N0GW gateway")
        objINIFile.WriteBoolean("Port 1 Properties", "Enable Beacon", True)
        objINIFile.WriteString("Port 1 Properties", "Beacon Text", "N0GW gateway")
        ' Destination and path show up in the awaited beacon line as N0GW-10>ID,WIDE1-1.
        objINIFile.WriteString("Port 1 Properties", "Beacon Destination", "ID")
        objINIFile.WriteString("Port 1 Properties", "Beacon Path", "WIDE1-1")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The station is stopped before the fixture is disposed.
        objStation.Stop()
        objSetup.Dispose()
    End Sub

    Private Shared Function TNCEventsHave(strText As String) As Boolean
        ' Searches a snapshot of the queue without dequeuing, so the events stay in place for
        ' later checks.
        Return queTNCEvents.ToArray().Any(Function(o) CStr(o).Contains(strText))
    End Function

    <Fact>
    Public Sub KissStationIsBridgedToTheCMS()
        ' The station listens before the settings load and PrimaryThread starts, because starting
        ' connects to it.
        objStation.Start(intKissPort)
        objSetup.LoadSettings()
        Dim objPrimaryThread As New PrimaryThread
        Try
            ' The channel's KISS parameters and its beacon, through the relay, reach the TNC.
            Assert.True(objStation.WaitFor("*** BEACON N0GW-10>ID,WIDE1-1: N0GW gateway", 20000), objStation.Output)
            ' Read from output already gathered once the beacon has been seen, without a further
            ' wait.
            Assert.Contains("*** KISS port 0 TXDELAY 30", objStation.Output)

            objStation.ConnectStation("W1ABC N0GW-10")
            Assert.True(objStation.WaitFor("*** CONNECTED to N0GW-10", 5000), objStation.Output)
            Assert.True(objStation.WaitFor("Welcome to the N0GW gateway", 5000), objStation.Output)
            Assert.True(objStation.WaitFor("*** W1ABC connected to the CMS stand-in through N0GW", 20000), objStation.Output)
            ' A display entry with the positive connection id 10 and the caller's callsign marks
            ' the link as open.
            Assert.True(ChannelTests.WaitUntil(Function() queMainDisplay.ToArray().OfType(Of DisplayData).Any(Function(d) d.ConnectionID = 10 And d.Callsign = "W1ABC"), 5000))

            ' Longer than MAXFRAMESIZE both ways, so it goes in several I frames.
            Dim strText As String = "Hello CMS, this line is longer than one KISS frame of 32 bytes"
            objStation.SendText(strText)
            ' The expected line is built from the length, here "*** Received 62 characters: "
            ' followed by the text.
            Assert.True(objStation.WaitFor("*** Received " & strText.Length & " characters: " & strText, 15000), objStation.Output)

            objStation.Disconnect()
            Assert.True(objStation.WaitFor("*** DISCONNECTED", 5000), objStation.Output)
            ' The gateway's own event queue must also record the disconnect for id 10.
            Assert.True(ChannelTests.WaitUntil(Function() TNCEventsHave("P[10] DISCONNECTED"), 5000))
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

    <Fact>
    Public Sub KissStationIsDroppedWhenNoCMSAnswers()
        objStation.Start(intKissPort)
        objSetup.LoadSettings()
        ' The CMS is stopped after the settings load but before PrimaryThread starts. The gateway
        ' still accepts the station and sends its sign-on, then finds no CMS and drops the link.
        objSetup.objCMS.Stop()
        Dim objPrimaryThread As New PrimaryThread
        Try
            Assert.True(objStation.WaitFor("*** BEACON N0GW-10", 20000), objStation.Output)
            objStation.ConnectStation("W1ABC")
            Assert.True(objStation.WaitFor("Welcome to the N0GW gateway", 10000), objStation.Output)
            ' "by N0GW-10" shows that the gateway, not the station, ended the link.
            Assert.True(objStation.WaitFor("*** DISCONNECTED by N0GW-10", 10000), objStation.Output)
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

    <Fact>
    Public Sub InitializeFailsWhenNoKissTncListens()
        ' No station is started, so nothing listens on the KISS port.
        objSetup.LoadSettings()
        Dim objServer As New ServerTNCKiss
        Assert.False(objServer.Initialize())
        ' Matched with its leading marker, exactly as the event text is queued.
        Assert.True(TNCEventsHave("R*** KISS initialization failed: Failed to open TCP Connection"))
        ' Release is still called after the failed Initialize.
        objServer.Release()
    End Sub

    <Fact>
    Public Sub InitializeRejectsABadChannelCallsign()
        objStation.Start(intKissPort)
        ' AX.25 SSIDs run from 0 to 15, so -99 is out of range. This overwrites the constructor's
        ' value before the load.
        objINIFile.WriteString("Port 1 Properties", "Callsign", "N0GW-99")
        objSetup.LoadSettings()
        Dim objServer As New ServerTNCKiss
        ' The station is running, so the failure comes from the callsign and not from the
        ' connection.
        Assert.False(objServer.Initialize())
        Assert.True(TNCEventsHave("KISS channel 1 has an invalid callsign: N0GW-99"))
        objServer.Release()
    End Sub
End Class
