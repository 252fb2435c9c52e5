' Runs the packet server on a background thread: the constructor saves stats and starts
' ServerThread, and Close sets the end flag and releases the servers. ServerThread loops about
' once a second, calling StartServer while initialization is pending, posting version records,
' refreshing the channel report and saving stats hourly. StartServer picks the server class from
' the TNC type, checks callsigns and initializes the TNC and Vara FM servers. Option Compare Text
' makes every string comparison here, including the TNC type Select Case and callsign checks,
' case-insensitive.
Option Compare Text

Public Class PrimaryThread
    Dim blnNeedsInitialization As Boolean = True

    Dim blnEndThread As Boolean
    Dim thrServer As System.Threading.Thread

    ''' <summary>
    ''' The first channel report is due 10 seconds after construction; each report then moves it two
    ''' hours ahead.
    ''' </summary>
    Dim dttNextWL2KReport As Date = Now.AddSeconds(10)

    Dim dttLastTNCPing As Date = Now
    Dim dttLastStatSave As Date
    Dim dttLastServerStart As Date = Now
    Dim objStatsLock As New Object
    Dim ctlMainMenu As Control

    Public Sub New()
        dttTNCTimestamp = Now
        Main.mnuFile.Enabled = True
        ctlMainMenu = Main.mnuMain

        ' With a TNC configured but no port enabled, neither stats nor the thread are started.
        If stcTNCProperties.TNCType <> strNoTNC And blnSomePortsEnabled = False Then
            queTNCEvents.Enqueue("R*** No ports are enabled - server thread not started")
            Exit Sub
        End If

        ProcessStats()

        blnNeedsInitialization = True
        ' Backdating the last start by 100 seconds lets the first loop pass the 60-second gate at
        ' once.
        dttLastServerStart = Now.AddSeconds(-100)

        blnEndThread = False
        thrServer = New System.Threading.Thread(AddressOf ServerThread)
        thrServer.Name = "Server Thread"
        thrServer.Start()
    End Sub

    Public Sub Close()
        Dim dttNow As Date = Now

        ' Only sets the flag, which the server thread sees at its next check; the server objects
        ' are released here on the calling thread.
        blnEndThread = True

        ProcessStats()

        If objServer IsNot Nothing Then
            objServer.Release()
            objServer = Nothing
        End If

        If objVaraFMServer IsNot Nothing Then
            objVaraFMServer.Release()
            objVaraFMServer = Nothing
        End If
    End Sub

    Public ReadOnly Property NeedsInitialization() As Boolean
        Get
            Return blnNeedsInitialization
        End Get
    End Property

    Public Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String)
        If objServer IsNot Nothing Then objServer.SysopDisconnect(intPort, strStream)
        If objVaraFMServer IsNot Nothing Then objVaraFMServer.SysopDisconnect(intPort, strStream)
    End Sub

    Private Sub ServerThread()
        ' Static and one day back, so the first four-hour check passes once initialization
        ' succeeds; a post follows only if dttLastVersionPost is at least 12 hours old.
        Static dttLastVersionDate As Date = Now.AddDays(-1)

        While blnEndThread = False
            '*** Start the server, wait up to a minute in between starts
            If blnNeedsInitialization And Now.Subtract(dttLastServerStart).TotalSeconds > 60 Then
                blnEnableFileMenu = False
                StartServer()
                blnEnableFileMenu = True
            End If

            '*** Check for post version request every four hours
            If blnNeedsInitialization = False Then
                If Now.Subtract(dttLastVersionDate).TotalMinutes >= 240 Then
                    dttLastVersionDate = Now
                    If Now.Subtract(dttLastVersionPost).TotalHours >= 12 Then PostVersionRecord(stcSiteProperties.BaseCall, False)
                End If
            End If

            If blnEndThread Then Exit While

            If blnChannelReportNeeded Or (Now > dttNextWL2KReport) Then
                dttNextWL2KReport = Now.AddHours(2)
                blnChannelReportNeeded = False

                UpdateSOLRITRAChannelsTable()
            End If

            If blnEndThread Then Exit While
            If Now.Subtract(dttLastStatSave).TotalMinutes > 60 Then ProcessStats()

            ' Ten 100 ms sleeps make a loop of about one second while checking the end flag every
            ' 100 ms.
            For cnt As Integer = 1 To 10
                If blnEndThread Then Exit While
                System.Threading.Thread.Sleep(100)
            Next
        End While

        blnEnableFileMenu = True
    End Sub

    ''' <summary>
    ''' Runs on the server thread; its whole effect is constructing a StatusReport.
    ''' </summary>
    Private Sub UpdateSOLRITRAChannelsTable()
        Dim objStatusReport As New StatusReport()
    End Sub

    Private Sub ProcessStats()
        ' Serializes calls from the constructor, Close and the server thread, which can overlap.
        SyncLock objStatsLock
            Try
                If stcPortProperties.Length < 1 Then Exit Sub

                '*** Write stats at midnight UTC
                If stcPortProperties(0).StatSaveDate <> Format(Date.UtcNow, "yyyyMMdd") Then
                    If IO.File.Exists(strLogDirectory + Application.ProductName + " " + stcPortProperties(0).StatSaveDate + ".log") Then
                        Using srOutputFile As New IO.StreamWriter(strLogDirectory + Application.ProductName + " " + stcPortProperties(0).StatSaveDate + ".log", True)

                            For intCnt As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                                srOutputFile.Write(TimestampEx() + " Daily connects for port " + (intCnt + 1).ToString + " = " + stcPortProperties(intCnt).ConnectsDay.ToString + vbCrLf)
                            Next
                        End Using
                    End If

                    For intCnt As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                        stcPortProperties(intCnt).ConnectsDay = 0
                    Next
                End If

                ' Restamping each port with a callsign and persisting it under its 1-based number
                ' makes the rollover above fire once per UTC day.
                For cnt As Integer = 0 To stcPortProperties.Length - 1
                    If stcPortProperties(cnt).Callsign IsNot Nothing Then
                        If stcPortProperties(cnt).Callsign <> "" Then
                            stcPortProperties(cnt).StatSaveDate = Format(Date.UtcNow, "yyyyMMdd")
                            objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(cnt), 1 + cnt)
                        End If
                    End If
                Next
            Catch
                WriteException("[PrimaryThread.ProcessStats] " + Err.Description, True)
            End Try

            dttLastStatSave = Now
        End SyncLock
    End Sub

    Private Function StartServer() As Boolean
        If Not IsNothing(objServer) Then
            objServer.Release()
            objServer = Nothing
        End If
        If Not IsNothing(objVaraFMServer) Then
            objVaraFMServer.Release()
            objVaraFMServer = Nothing
        End If

        Select Case stcTNCProperties.TNCType
            Case strNoTNC, "(None)"
                objServer = Nothing
            Case "AGWPE"
                objServer = New ServerAGWPacket
            Case "LANRAVIO32"
                objServer = New ServerLANRAVIOPacket
            Case "KPC3", "KPC3+", "KPC4", "KPC9612", "KPC9612+", "KAM/+", "KAMXL", "KAM98"
                objServer = New ServerKantronics
            Case "PK-88", "PK-96", "PK-232", "PK-900"
                objServer = New ServerTimewave
            Case Else
                ' Unlisted types fall to the KISS check; an unknown type returns before
                ' dttLastServerStart is updated, so the start is tried again on the next loop
                ' pass.
                If IsKissTNC(stcTNCProperties.TNCType) Then
                    objServer = New ServerTNCKiss
                Else
                    queTNCEvents.Enqueue("R*** TNC type " + stcTNCProperties.TNCType + " not recognized")
                    WriteException("PrimaryThread.StartServer : TNC type not recognized", True)
                    Return False
                End If
        End Select

        If blnEnableVaraFM Then objVaraFMServer = New ServerVaraFM

        ' intNumber counts enabled ports plus one for Vara FM; lstCallSign holds only enabled
        ' ports' callsigns.
        Dim intNumber As Integer
        lstCallSign.Clear()
        For intCnt As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
            If stcPortProperties(intCnt).PortEnabled = True Then
                intNumber += 1
                lstCallSign.Add(stcPortProperties(intCnt).Callsign)
            End If
        Next
        If blnEnableVaraFM = True Then
            intNumber += 1
            blnSomePortsEnabled = True
        End If

        '*** Check every callsign for base call portion validity
        For Each strCall As String In lstCallSign
            ' Only the base call is compared; one differing from the site's must pass
            ' CheckCallsignExists, otherwise a message box blocks this thread and Close ends the
            ' loop.
            strCall = GetBaseCallsign(strCall)
            If strCall <> stcSiteProperties.BaseCall Then
                If CheckCallsignExists(strCall) = False Then
                    MsgBox("The channel callsign (" + strCall + ") is not registgered with the winlink system.", MsgBoxStyle.Information)
                    Close()
                    Return False
                End If
            End If
        Next

        ' A TNC with no enabled port clears the retry flag, but objServer is still built, so the
        ' initialization below runs and can set it again.
        If stcTNCProperties.TNCType <> strNoTNC And intNumber = 0 Then
            blnSomePortsEnabled = False
            blnNeedsInitialization = False

            queTNCEvents.Enqueue("R*** No enabled ports available.")
        Else
            blnSomePortsEnabled = True
        End If

        If objServer IsNot Nothing Then
            ' BeginInvoke runs the menu recolor on the control's UI thread.
            If objServer.Initialize Then
                blnNeedsInitialization = False
                queTNCEvents.Enqueue("G*** " + stcTNCProperties.TNCType + " initialization successful @ " + TimestampEx())
                ctlMainMenu.BeginInvoke(Sub() ctlMainMenu.BackColor = Color.LightGreen)

                dttLastServerStart = Now
            Else
                ' Failure leaves the flag set, so ServerThread retries after 60 seconds, and Vara
                ' FM is not initialized this time.
                blnNeedsInitialization = True
                queTNCEvents.Enqueue("R*** " + stcTNCProperties.TNCType + " initialization failed @ " + TimestampEx())

                dttLastServerStart = Now
                Return False
            End If
        End If

        If objVaraFMServer IsNot Nothing Then
            If objVaraFMServer.Initialize Then
                blnNeedsInitialization = False
                queTNCEvents.Enqueue("G*** Vara FM initialization successful @ " + TimestampEx())
                ctlMainMenu.BeginInvoke(Sub() ctlMainMenu.BackColor = Color.LightGreen)

                dttLastServerStart = Now
            Else
                ' A Vara FM failure sets the flag even after the TNC server succeeded, so both are
                ' rebuilt on the next attempt.
                blnNeedsInitialization = True
                queTNCEvents.Enqueue("R*** Vara FM initialization failed @ " + TimestampEx())

                dttLastServerStart = Now
                Return False
            End If
        End If

        queTNCEvents.Enqueue("G*** Ready.")
        Return True
    End Function
End Class
