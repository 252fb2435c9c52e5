Imports System.Collections.Concurrent
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports SOLRITRA_Packet

' Version posts and exception reports reach an MQTT broker (mosquitto on 127.0.0.1), and
' logged exceptions reach syslog (a UDP listener on 127.0.0.1). Needs Debian's mosquitto and
' mosquitto-clients.
Public Class ReportingTests
    Implements IDisposable

    Private objBroker As Process
    Private objSubscriber As Process
    ''' <summary>
    ''' Filled by the subscriber's output handler on another thread and drained by WaitForLine,
    ''' hence a concurrent queue.
    ''' </summary>
    Private queLines As New ConcurrentQueue(Of String)
    Private intMQTTPort As Integer
    Private objMQTTThread As Thread
    Private objCMS As CMSStandIn
    ''' <summary>
    ''' Captured before any test changes it and restored in Dispose.
    ''' </summary>
    Private strOldDataFile As String = Environment.GetEnvironmentVariable("WINLINK_STANDIN_DATA")

    Public Sub New()
        intMQTTPort = ChannelTests.FreePort()
        ' Set before anything reports, so the broker started later and the program both use this
        ' port.
        Environment.SetEnvironmentVariable("SOLRITRA_MQTT_PORT", intMQTTPort.ToString)
        stcSiteProperties.BaseCall = "K1RPT"
        stcSiteProperties.GridSquare = "FN31pr"
        stcSiteProperties.UseSOLRITRARelay = False
        stcSiteProperties.UseAGWPE = False
        stcSiteProperties.UseLANRAVIO32 = False
        ' Each instance gets its own log folder, ending in a separator.
        strLogDirectory = Path.Combine(Path.GetTempPath(), "solritra-reports-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strLogDirectory)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If objMQTTThread IsNot Nothing Then objMQTTThread.Abort()
        For Each objProcess In {objSubscriber, objBroker}
            ' The subscriber is stopped before the broker, and each wait for exit is capped at 2
            ' s.
            If objProcess IsNot Nothing AndAlso Not objProcess.HasExited Then objProcess.Kill() : objProcess.WaitForExit(2000)
        Next
        If objCMS IsNot Nothing Then objCMS.Stop()
        Environment.SetEnvironmentVariable("WINLINK_STANDIN_DATA", strOldDataFile)
        ' Setting these to Nothing deletes them, so later tests see the defaults again.
        Environment.SetEnvironmentVariable("SOLRITRA_MQTT_PORT", Nothing)
        Environment.SetEnvironmentVariable("SOLRITRA_SYSLOG_PORT", Nothing)
        ' Closed so that a later test does not reuse a sender aimed at this test's listener port.
        CloseSysLog()
        Try : Directory.Delete(strLogDirectory, True) : Catch : End Try
    End Sub

    <Fact>
    Public Sub VersionPostsAtStartAndExitArriveAtTheBroker()
        StartBroker()
        StartMQTTThread()

        ' The start post carries OtherInformation "*NNN" and the exit post, with True passed,
        ' carries "*C"; that field tells the two apart in the awaited lines.
        PostVersionRecord("K1RPT")
        ' Reports of earlier tests may still be queued, so the one for this callsign is looked for.
        Dim strStart As String = WaitForLine(Function(s) s.StartsWith("winlink/programs/version ") AndAlso s.Contains("""OtherInformation"":""*NNN""") AndAlso s.Contains("""Callsign"":""K1RPT"""))
        Assert.Contains("""Gridsquare"":""FN31pr""", strStart)

        PostVersionRecord("K1RPT", True)
        Assert.NotNull(WaitForLine(Function(s) s.StartsWith("winlink/programs/version ") AndAlso s.Contains("""OtherInformation"":""*C""") AndAlso s.Contains("""Callsign"":""K1RPT""")))
    End Sub

    ' A report queued while the broker is down is kept and published once the broker is up.
    <Fact>
    Public Sub VersionPostQueuedWhileTheBrokerIsDownArrivesLater()
        StartMQTTThread()
        PostVersionRecord("K1RPT")
        ' With a retry every 2 s, 4 s of waiting covers about two failed attempts while nothing
        ' listens.
        Thread.Sleep(4000)                                 'the thread tries every 2 s

        StartBroker()
        ' The longer 15-second wait leaves room for the next retry after the broker comes up.
        Dim strLine As String = WaitForLine(Function(s) s.StartsWith("winlink/programs/version ") AndAlso s.Contains("K1RPT"), 15)
        Assert.Contains("""Gridsquare"":""FN31pr""", strLine)
    End Sub

    ' The unhandled-exception handler reports at once, without the MQTT thread.
    <Fact>
    Public Sub UnhandledExceptionReportArrivesAtTheBroker()
        StartBroker()
        ' The GUID makes this report's line unique among reports left queued by earlier tests.
        Dim strMarker As String = "boom-" & Guid.NewGuid.ToString("N")
        ReportException(True, "UnhandledException", strMarker & " (NullReferenceException)", "RP.Main.Tick", "")

        Dim strLine As String = WaitForLine(Function(s) s.StartsWith("winlink/programs/exception ") AndAlso s.Contains(strMarker))
        Assert.Contains("""ExceptionType"":""UnhandledException""", strLine)
        Assert.Contains("""Stack"":""RP.Main.Tick""", strLine)
        Assert.Contains("""Callsign"":""K1RPT""", strLine)
    End Sub

    <Fact>
    Public Sub LoggedExceptionGoesToSyslogAsWarning()
        ' Binding to port 0 lets the system pick a free port, which is then read back from
        ' LocalEndPoint.
        Using objListener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' Receive throws a SocketException after 5 s instead of hanging the test.
            objListener.Client.ReceiveTimeout = 5000
            Environment.SetEnvironmentVariable("SOLRITRA_SYSLOG_PORT", CType(objListener.Client.LocalEndPoint, IPEndPoint).Port.ToString)
            CloseSysLog()
            Dim strMarker As String = "failure-" & Guid.NewGuid.ToString("N")

            Logs.WriteException(strMarker)

            Dim strMessage As String = Encoding.UTF8.GetString(objListener.Receive(Nothing))
            ' In RFC 5424 the priority is facility times 8 plus severity: 1 × 8 + 4 = 12. The "1"
            ' after it is the format version.
            Assert.StartsWith("<12>1 ", strMessage)          'facility user, severity Warning
            Assert.Contains("SOLRITRA_Packet", strMessage)
            Assert.Contains(" K1RPT ", strMessage)
            Assert.EndsWith(" Exception: " & strMarker, strMessage)
        End Using
    End Sub

    ' Back-to-back repeats are sent once; an exception logged with blnReportToLog False is not sent.
    <Fact>
    Public Sub RepeatedOrUnreportedExceptionIsNotSentToSyslog()
        Using objListener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            objListener.Client.ReceiveTimeout = 5000
            Environment.SetEnvironmentVariable("SOLRITRA_SYSLOG_PORT", CType(objListener.Client.LocalEndPoint, IPEndPoint).Port.ToString)
            CloseSysLog()
            Dim strA As String = "a-" & Guid.NewGuid.ToString("N")

            Logs.WriteException(strA)
            ' The second, back-to-back copy of strA and the "quiet" call must both send nothing.
            Logs.WriteException(strA)
            Logs.WriteException("quiet", False)
            Logs.WriteException("b-last")

            ' Only two datagrams are read. If the repeat or "quiet" had been sent, the second read
            ' would return it instead of b-last.
            Assert.EndsWith(strA, Encoding.UTF8.GetString(objListener.Receive(Nothing)))
            Assert.EndsWith("Exception: b-last", Encoding.UTF8.GetString(objListener.Receive(Nothing)))
        End Using
    End Sub

    ' Starts mosquitto on the free port and a subscriber to winlink/# (line-buffered), once it has its SUBACK.
    Private Sub StartBroker()
        objBroker = Process.Start(New ProcessStartInfo("mosquitto", "-p " & intMQTTPort) With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Standard error is redirected and read asynchronously so that the broker's logging cannot
        ' fill the pipe and stall it.
        objBroker.BeginErrorReadLine()
        Dim dttEnd As Date = Now.AddSeconds(10)
        Do
            Try
                ' A successful connection means the broker is listening. Failures are retried
                ' every 100 ms until the 10-second deadline, then rethrown.
                Using objProbe As New TcpClient("127.0.0.1", intMQTTPort)
                End Using
                Exit Do
            Catch ex As SocketException
                If Now > dttEnd Then Throw
                Thread.Sleep(100)
            End Try
        Loop
        ' stdbuf -oL line-buffers the subscriber's output so each message arrives as a line. -d
        ' prints the SUBACK that is waited for below, and -v puts the topic first, which is why
        ' the matches test the line's start.
        Dim objInfo As New ProcessStartInfo("stdbuf", "-oL mosquitto_sub -d -h 127.0.0.1 -p " & intMQTTPort & " -t winlink/# -v") With
            {.UseShellExecute = False, .RedirectStandardOutput = True}
        objSubscriber = New Process With {.StartInfo = objInfo}
        ' A Nothing Data marks the end of the stream and is skipped.
        AddHandler objSubscriber.OutputDataReceived, Sub(sender, e) If e.Data IsNot Nothing Then queLines.Enqueue(e.Data)
        objSubscriber.Start()
        objSubscriber.BeginOutputReadLine()
        ' Waiting for SUBACK makes sure the subscription is active before anything is published; a
        ' message sent earlier would be missed.
        WaitForLine(Function(s) s.Contains("received SUBACK"))
    End Sub

    ' Starts the reporting thread as the main form does, with the CMS stand-in up: the thread
    ' reports only while the interop finds the CMS ("the Internet") reachable.
    Private Sub StartMQTTThread()
        Dim intCMSPort As Integer = ChannelTests.FreePort()
        Dim strDataFile As String = Path.Combine(strLogDirectory, "WinlinkStandIn.xml")
        File.WriteAllText(strDataFile, "<WinlinkStandIn><Settings CMSName=""CMS stand-in"" CMSHost=""127.0.0.1"" CMSPort=""" & intCMSPort &
                          """ TestCMSHost=""127.0.0.1"" TestCMSPort=""" & intCMSPort & """ /></WinlinkStandIn>")
        ' Set before the interop below is constructed.
        Environment.SetEnvironmentVariable("WINLINK_STANDIN_DATA", strDataFile)
        objCMS = New CMSStandIn
        objCMS.Start(0, intCMSPort)
        objWL2KInterop = New WinlinkInterop.WinlinkInterop("WL2K")
        objMQTTThread = New Thread(AddressOf MQTTwork)
        objMQTTThread.IsBackground = True
        objMQTTThread.Start()
    End Sub

    ''' <summary>
    ''' Lines that do not match are dequeued and dropped, so a later call never sees them.
    ''' </summary>
    Private Function WaitForLine(fncMatch As Func(Of String, Boolean), Optional intSeconds As Integer = 10) As String
        Dim dttEnd As Date = Now.AddSeconds(intSeconds)
        Dim strLine As String = Nothing
        Do While Now < dttEnd
            If queLines.TryDequeue(strLine) Then
                If fncMatch(strLine) Then Return strLine
            Else
                Thread.Sleep(50)
            End If
        Loop
        ' Thrown when the deadline passes, so a missing report fails the test instead of blocking
        ' it.
        Throw New TimeoutException("No matching line within " & intSeconds & " s")
    End Function

End Class
