' Checks, for each TNC type in the rows, that creating a PrimaryThread after filling the shared
' globals leads to a running server of the matching class. The globals are set before the thread
' object exists because its start path reads them, and a fresh INI object in a unique temp folder
' keeps runs apart. The test then waits for the type's initialization message before closing the
' thread in Finally.
Imports SOLRITRA_Packet

Public Class ServerStartTests

    ' Each TNC type of the settings gets its own channel server from PrimaryThread's start path.
    <Theory>
    <InlineData("AGWPE", "ServerAGWPacket")>
    <InlineData("KPC3+", "ServerKantronics")>
    <InlineData("PK-232", "ServerTimewave")>
    <InlineData("KISS Single Port", "ServerTNCKiss")>
    <InlineData("LANRAVIO32", "ServerLANRAVIOPacket")>
    Public Sub StartServerCreatesTheServerOfTheTNCType(strTNCType As String, strServer As String)
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "solritra-start-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        objINIFile = New INIFile(Path.Combine(strFolder, "SOLRITRA Packet.ini"))
        stcSiteProperties.BaseCall = "W1AW"
        stcTNCProperties.TNCType = strTNCType
        stcTNCProperties.NumberOfPorts = 1
        stcTNCProperties.SerialPort = "127.0.0.1:1"
        stcTNCProperties.AGWIPAdd = "127.0.0.1"
        stcTNCProperties.AGWIPPort = 1
        stcTNCProperties.AGWRemote = True
        stcPortProperties(0).PortEnabled = True
        stcPortProperties(0).Callsign = "W1AW-10"
        blnSomePortsEnabled = True
        blnEnableVaraFM = False
        ' Clearing first means the later initialization match can only come from this run.
        queTNCEvents.Clear()

        Dim objPrimaryThread As New PrimaryThread
        Try
            Dim dttEnd As Date = Now.AddSeconds(20)
            Dim strType As String = ""
            Do While Now < dttEnd
                ' The global is copied once per pass, so the Nothing check and GetType see the
                ' same object even if the thread replaces it between them.
                Dim objRunning As ITNCDriver = objServer
                If objRunning IsNot Nothing Then strType = objRunning.GetType.Name
                If strType <> "" Then Exit Do
                Thread.Sleep(50)
            Loop
            Assert.Equal(strServer, strType)
            ' The start ends with the server's Initialize, so no start is left running for later tests.
            Assert.True(ChannelTests.WaitUntil(Function() queTNCEvents.ToArray().Any(Function(o) CStr(o).Contains(strTNCType & " initialization")), 60000))
        Finally
            objPrimaryThread.Close()
        End Try
    End Sub

End Class
