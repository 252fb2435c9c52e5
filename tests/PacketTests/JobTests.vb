' The main window's jobs through the calls its menus and one-second tick make: Disconnect Link,
' the hourly log archive/purge, the off-line watch and its ping, the channel report and channel
' reset, and Test connection to CMS / Reset CMS Link. ChannelTests' set-up serves as the fixture:
' a CMS stand-in, the interop's data file with N0GW's account, and a fresh settings file.
Imports System.Xml.Linq
Imports SOLRITRA_Packet
Imports SOLRITRA_Packet.Globals
Imports WinlinkInterop

Public Class JobTests
    Implements IDisposable

    Private objSetup As New ChannelTests
    Private objStation As New AgwpeStation
    Private objPrimaryThread As PrimaryThread

    Public Sub Dispose() Implements IDisposable.Dispose
        If objPrimaryThread IsNot Nothing Then objPrimaryThread.Close()
        objStation.Stop()
        objSetup.Dispose()
        blnOfflineNotifyActive = False
    End Sub

    ' The AGWPE stand-in with N0GW-10 registered through the server PrimaryThread starts.
    Private Sub StartAgwpeGateway()
        objStation.Start(objSetup.intRadioPort)
        objSetup.WriteAgwpeSettings()
        objSetup.LoadSettings()
        objPrimaryThread = New PrimaryThread
        Assert.True(objStation.WaitFor("*** N0GW-10 registered", 20000), objStation.Output)
    End Sub

    ' Main's Disconnect Link passes the selected grid row's port and stream: "1", "A" for id 10.
    <Fact>
    Public Sub DisconnectLinkEndsTheStationsLink()
        StartAgwpeGateway()
        objStation.ConnectStation("W1ABC")
        Assert.True(objStation.WaitFor("*** W1ABC connected to the CMS stand-in through N0GW", 20000), objStation.Output)
        objPrimaryThread.SysopDisconnect(1, "A")
        Assert.True(objStation.WaitFor("*** gateway disconnects W1ABC", 10000), objStation.Output)
        Assert.True(ChannelTests.WaitUntil(Function() queMainDisplay.ToArray().OfType(Of DisplayData).Any(Function(d) d.ConnectionID = -10), 10000))
    End Sub

    ' Main's hourly tick archives (Archive Logs set) or purges (not set) the old log files.
    <Fact>
    Public Sub HourlyArchiveAndPurgeTakeOnlyOldLogFiles()
        Dim strOld As String = strLogDirectory & "SOLRITRA Packet 20261101.log"
        Dim strOldDebug As String = strLogDirectory & "Old Debug.log"
        Dim strOldText As String = strLogDirectory & "Old notes.txt"
        Dim strRecent As String = strLogDirectory & "Recent.log"
        For Each strFile As String In {strOld, strOldDebug, strOldText, strRecent}
            File.WriteAllText(strFile, strFile)
        Next
        For Each strFile As String In {strOld, strOldDebug, strOldText}
            File.SetLastWriteTime(strFile, Now.AddDays(-10))
        Next

        Logs.ArchiveOldLogFiles()
        Using objZip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(strLogDirectory & "SOLRITRA Packet LogArchive.zip")
            Assert.Equal({Path.GetFileName(strOld)}, objZip.Entries.Select(Function(e) Path.GetFileName(e.FileName)).ToArray())
        End Using
        Assert.False(File.Exists(strOld))
        Assert.True(File.Exists(strOldDebug) And File.Exists(strOldText) And File.Exists(strRecent))
        Assert.Contains(queTNCEvents.ToArray(), Function(o) CStr(o).Contains("LogArchive.zip now archives 1 log files."))

        ' Purge: .log files older than Log Files Expire Days go, Debug logs too.
        stcSiteProperties.LogFilesExpireDays = 5
        Logs.PurgeOldLogFiles()
        Assert.False(File.Exists(strOldDebug))
        Assert.True(File.Exists(strOldText) And File.Exists(strRecent))
    End Sub

    ' The Off-line Notification dialog writes the ini and calls SetOfflineWatchInformation with the
    ' program name it had at load; Main's tick then pings the watch of OfflineWatchProgram. (The
    ' tick's DoWatchPing is private to the form, so the ping is the call it makes.)
    <Fact>
    Public Sub OfflineWatchIsRegisteredRenamedAndPinged()
        objSetup.LoadSettings()
        objINIFile.WriteString("Site Properties", "Notify Email", "ann@example.org")
        objINIFile.WriteInteger("Site Properties", "Notify Hours", 4)
        Assert.Equal("", SetOfflineWatchInformation(""))
        Dim strOldProgram As String = OfflineWatchProgram()
        objINIFile.WriteString("Site Properties", "Notify SiteID", "Hill")
        Assert.Equal("", SetOfflineWatchInformation(strOldProgram))
        Assert.True(blnOfflineNotifyActive)

        Dim objDoc As XDocument = ServiceData.Load()
        Dim lstWatches As List(Of XElement) = ServiceData.FindAll(objDoc, "Watch", "Callsign", "N0GW")
        Assert.Equal({"SOLRITRA Packet - Hill"}, lstWatches.Select(Function(w) w.Attribute("Program").Value).ToArray())
        Assert.Equal("4", lstWatches(0).Attribute("AllowedTardyHours").Value)
        Assert.Equal("ann@example.org", lstWatches(0).Attribute("NotificationEmails").Value)

        lstWatches(0).SetAttributeValue("LastPing", "2026-01-01T00:00:00")
        ServiceData.Save(objDoc)
        Assert.Equal("", objWL2KInterop.WatchPing(stcSiteProperties.BaseCall, OfflineWatchProgram()))
        Dim dttPing As Date = Date.Parse(ServiceData.Find(ServiceData.Load(), "Watch", "Program", "SOLRITRA Packet - Hill").Attribute("LastPing").Value)
        Assert.True(dttPing > Date.UtcNow.AddMinutes(-1), dttPing.ToString)
    End Sub

    ' PrimaryThread's channel report registers the enabled port with its frequency; Main's Remove
    ' and re-register all channels purges the port's callsign and re-registers with a StatusReport.
    <Fact>
    Public Sub ChannelReportRegistersThePortAndResetReRegistersIt()
        objINIFile.WriteInteger("Port 1 Properties", "Frequency", 145050000)
        objINIFile.WriteString("Site Properties", "Default Grid Square", "FN31pr")
        blnChannelReportNeeded = True
        StartAgwpeGateway()
        Dim fncChannels As Func(Of Integer) = Function() ServiceData.FindAll(ServiceData.Load(), "Channel", "Callsign", "N0GW-10", "Frequency", "145050000", "GridSquare", "FN31pr").Count
        Assert.True(ChannelTests.WaitUntil(Function() fncChannels() = 1, 15000))

        Assert.Equal("", objWL2KInterop.PurgeAllChannels(stcPortProperties(0).Callsign))
        Assert.Equal(0, fncChannels())
        Dim objStatus As New StatusReport
        Assert.True(ChannelTests.WaitUntil(Function() fncChannels() = 1, 10000))
    End Sub

    ' Test connection to CMS times TryLinkToCMS; Reset CMS Link asks CMSAvailable. Both find the
    ' CMS stand-in, and neither does once nothing answers at the CMS port.
    <Fact>
    Public Sub TestConnectionAndResetCMSLinkFindTheCMSOnlyWhenItIsUp()
        objSetup.LoadSettings()
        Assert.False(IsSOLRITRARelayUsed())
        Assert.True(objWL2KInterop.TestInternet("TestCMSConnection", True))
        Assert.InRange(TryLinkToCMS("TryLinkToCMS"), 0.0, 20.0)
        objWL2KInterop.TestServers()
        Assert.Contains("CMS stand-in", objWL2KInterop.CMSAvailable(True, 6, "").strCMSName)

        Dim objDoc As XDocument = ServiceData.Load()
        objDoc.Root.Element("Settings").SetAttributeValue("CMSPort", ChannelTests.FreePort())
        ServiceData.Save(objDoc)
        Assert.Equal(-1.0, TryLinkToCMS("TryLinkToCMS"))
        Assert.Null(objWL2KInterop.CMSAvailable(True, 6, ""))
    End Sub
End Class
