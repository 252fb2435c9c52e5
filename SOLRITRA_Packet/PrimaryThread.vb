Option Compare Text
Imports System.Threading
''' <summary>
''' Owns the background server thread: it starts the radio server for the configured TNC type,
''' retries a failed start at most once a minute, and runs the periodic version posts, channel
''' reports and statistics saves until Close sets blnEndThread.
''' </summary>
Public Class PrimaryThread
    Private blnNeedsInitialization As Boolean = True
    Private blnEndThread As Boolean
    Private thrServer As Thread
    Private dttNextWL2KReport As Date = Now.AddSeconds(10) 'First report goes a few seconds after startup so status maintains continuity
    Private dttLastTNCPing As Date = Now
    ''' <summary>
    ''' Stays at its default until ProcessStats sets it; the constructor calls ProcessStats before
    ''' starting the thread, so the first hourly check counts from construction.
    ''' </summary>
    Private dttLastStatSave As Date 'Keeps track of the last stat save
    Private dttLastServerStart As Date = Now 'Used to prevent too-frequent attempts to start the server
    Private objStatsLock As New Object

    ''' <summary>
    ''' Returns early, without a server thread, when a TNC type is configured but no port is
    ''' enabled; Close still works afterwards because every step there checks for Nothing.
    ''' </summary>
    Public Sub New()
        'Keep track of when we last got activity from the TNC
        dttTNCTimestamp = Now

        If Not objMain Is Nothing Then
            objMain.SetFileMenuEnabled(True)
        End If

        If stcTNCProperties.TNCType <> strNoTNC And blnSomePortsEnabled = False Then
            queTNCEvents.Enqueue("R*** No ports are enabled - server thread not started")
            Exit Sub
        End If

        'Update otoday/ytoday files
        ProcessStats()

        'Start the server thread
        blnNeedsInitialization = True
        ' Backdating by 100 seconds makes the "more than 60 seconds since last start" test in
        ' ServerThread pass on its first pass (100 > 60), so the server starts at once.
        dttLastServerStart = Now.AddSeconds(-100)
        blnEndThread = False
        thrServer = New Thread(AddressOf ServerThread)
        thrServer.Name = "Server Thread"
        ' As a background thread it cannot keep the process alive if Close is never called.
        thrServer.IsBackground = True
        thrServer.Start()
    End Sub

    ''' <summary>
    ''' The end flag is set first so the loop stops starting new work, then stats are saved and both
    ''' servers released before waiting for the thread.
    ''' </summary>
    Public Sub Close()
        blnEndThread = True
        ProcessStats()

        'Close the servers
        If Not objServer Is Nothing Then
            objServer.Release()
            objServer = Nothing
        End If
        If Not objVaraFMServer Is Nothing Then
            objVaraFMServer.Release()
            objVaraFMServer = Nothing
        End If

        ' StartServer calls Close on the server thread itself, and a thread joining itself would
        ' wait forever, so the join is only done from other threads.
        If Not thrServer Is Nothing AndAlso Not ReferenceEquals(Thread.CurrentThread, thrServer) Then
            ' On a two-second timeout the reference is kept, so thrServer still points at the
            ' running thread.
            If Not thrServer.Join(2000) Then
                WriteException("[PrimaryThread.Close] Server thread did not stop within two seconds.", False)
            Else
                thrServer = Nothing
            End If
        End If
    End Sub

    Public ReadOnly Property NeedsInitialization() As Boolean
        Get
            Return blnNeedsInitialization
        End Get
    End Property

    ''' <summary>
    ''' Forwards the disconnect to whichever of the packet and Vara FM servers currently exist.
    ''' </summary>
    Public Sub SysopDisconnect(intPort As Integer, strStream As String)
        If Not objServer Is Nothing Then
            objServer.SysopDisconnect(intPort, strStream)
        End If
        If Not objVaraFMServer Is Nothing Then
            objVaraFMServer.SysopDisconnect(intPort, strStream)
        End If
    End Sub

    Private Sub ServerThread()
        ' Static, so it is set once per process; starting it a day back makes the first check
        ' after a successful start pass immediately (24 hours >= 4 hours).
        Static dttLastPostCheck As Date = Now.AddDays(-1)
        While Not blnEndThread

            'Start or restart the server if appropriate
            If blnNeedsInitialization And Now.Subtract(dttLastServerStart).TotalSeconds > 60 Then
                blnEnableFileMenu = False
                StartServer()
                blnEnableFileMenu = True
            End If

            'Post the version record every four hours in case we roll over the midnight
            If blnNeedsInitialization = False Then
                ' The 12-hour test runs only on these four-hourly checks, so with a post 11 hours
                ' old the next chance comes four hours later, 15 hours after that post.
                If Now.Subtract(dttLastPostCheck).TotalMinutes >= 4 * 60 Then
                    dttLastPostCheck = Now
                    'Post version info
                    If Now.Subtract(dttLastVersionPost).TotalHours >= 12 Then PostVersionRecord(stcSiteProperties.BaseCall, False)
                End If
            End If

            'End processing leave thread
            If blnEndThread Then Exit While

            'Report the status of the channels to the WL2K server every two hours
            If blnChannelReportNeeded = True Or Now > Me.dttNextWL2KReport Then
                dttNextWL2KReport = Now.AddHours(2)
                'Clear the update flag
                blnChannelReportNeeded = False
                'Check it out
                UpdateSOLRITRAChannelsTable()
            End If

            'End processing leave thread
            If blnEndThread Then Exit While

            'Process stats once an hour (ProcessStats handles a new UTC day).
            If Now.Subtract(dttLastStatSave).TotalMinutes > 60 Then
                ProcessStats()
            End If

            'Sleep for a second, checking every 10th of a second for closing
            For intPtr As Integer = 1 To 10
                If blnEndThread Then Exit While
                Thread.Sleep(100)
            Next
        End While
        ' Reset - we'll shutdown overall in Main
        blnEnableFileMenu = True
    End Sub

    Private Sub UpdateSOLRITRAChannelsTable()
        'Generate a channel status report
        Dim stcStatus As New StatusReport
    End Sub

    ''' <summary>
    ''' The day is tracked only by port 0's StatSaveDate in UTC yyyyMMdd form; when it differs from
    ''' today, the daily connect counts are appended to the log named for that saved date, only if
    ''' that log already exists, and then every counter is zeroed.
    ''' </summary>
    Private Sub ProcessStats()
        ' Close runs this on another thread than the server loop, so the two take turns.
        SyncLock objStatsLock
            'Archive otoday stats file into ytoday
            Try
                ' Exit Sub here skips the dttLastStatSave update below, so with no ports the hourly
                ' test in ServerThread passes again on every pass.
                If stcPortProperties.Length < 1 Then Exit Sub
                If stcPortProperties(0).StatSaveDate <> Format(Date.UtcNow, "yyyyMMdd") Then
                    'Write the stats to the log file 
                    If System.IO.File.Exists(strLogDirectory & Application.ProductName & " " & stcPortProperties(0).StatSaveDate & ".log") = True Then
                        Using objWriter As New IO.StreamWriter(strLogDirectory & Application.ProductName & " " & stcPortProperties(0).StatSaveDate & ".log", True)
                            For intPtr As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                                objWriter.Write(TimestampEx() & " Daily connects for port " & (intPtr + 1).ToString & " = " & stcPortProperties(intPtr).ConnectsDay.ToString & vbCrLf)
                            Next
                        End Using
                    End If
                    'Reset the daily stats
                    For intPtr As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                        stcPortProperties(intPtr).ConnectsDay = 0
                    Next
                End If
                'Write port properties (including stats) to the database.  Since it is a dictionary, 
                'if it is multiple ports just keep overwriting it.
                For intPort As Integer = 0 To stcPortProperties.Length - 1
                    ' Ports with no callsign keep their old StatSaveDate and are not saved.
                    If stcPortProperties(intPort).Callsign Is Nothing Then Continue For
                    If stcPortProperties(intPort).Callsign = "" Then Continue For
                    stcPortProperties(intPort).StatSaveDate = Format(Date.UtcNow, "yyyyMMdd")
                    ' Port numbers passed to the store are 1-based while the array is 0-based.
                    objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intPort), intPort + 1)
                Next
            Catch
                WriteException("[PrimaryThread.ProcessStats] " & Err.Description, True)
            End Try
            dttLastStatSave = Now
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns True once every configured server has initialized; returns False for an unknown TNC
    ''' type, an unregistered channel callsign, or an initialization failure.
    ''' </summary>
    Private Function StartServer() As Boolean
        'Clean up any existing server object and build a new one
        If Not IsNothing(objServer) Then
            objServer.Release()
            objServer = Nothing
        End If
        If Not IsNothing(objVaraFMServer) Then
            objVaraFMServer.Release()
            objVaraFMServer = Nothing
        End If

        'Select the server based on the TNC option
        Select Case stcTNCProperties.TNCType
            ' With no TNC, objServer stays Nothing and only the Vara FM server, if enabled, is
            ' started below.
            Case strNoTNC, "(None)"
                'No server needed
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
                ' Types not listed above are accepted only when IsKissTNC recognises them.
                If IsKissTNC(stcTNCProperties.TNCType) Then
                    objServer = New ServerTNCKiss
                Else
                    queTNCEvents.Enqueue("R*** TNC type " & stcTNCProperties.TNCType & " not recognized")
                    WriteException("PrimaryThread.StartServer : TNC type not recognized", True)
                    Return False
                End If
        End Select

        'Determine if it is possible to enable the Vara FM server
        If blnEnableVaraFM Then
            objVaraFMServer = New ServerVaraFM
        End If

        'Confirm the channel callsign(s)
        Dim intChannelCount As Integer
        ' Rebuilt on every start so it holds only the callsigns of currently enabled ports.
        lstCallSign.Clear()
        For intPtr = 0 To stcTNCProperties.NumberOfPorts - 1
            'Defunct ports should not display the dialog
            If stcPortProperties(intPtr).PortEnabled = True Then
                intChannelCount += 1
                lstCallSign.Add(stcPortProperties(intPtr).Callsign)
            End If
        Next
        'Add a phantom channel if Vara FM is enabled so it will check the callsign
        If blnEnableVaraFM Then
            intChannelCount += 1
            blnSomePortsEnabled = True
        End If

        'Check the registration of all channel callsigns
        For Each strCallSign In lstCallSign
            Dim strChannelCallsign = GetBaseCallsign(strCallSign)
            'Check to see if the channel is registered (case is unimportant)
            If (Not strChannelCallsign = stcSiteProperties.BaseCall) AndAlso Not CheckCallsignExists(strChannelCallsign) Then
                MsgBox("The channel callsign (" & strChannelCallsign & ") is not registered with the Winlink system.", MsgBoxStyle.Information)
                ' Called on the server thread, Close sets blnEndThread so the loop ends, releases
                ' the servers just created and skips the join.
                Close()
                Return False
            End If
        Next
        'No point in trying to start the server if there are no defined ports
        If stcTNCProperties.TNCType <> strNoTNC And intChannelCount = 0 Then
            blnSomePortsEnabled = False
            blnNeedsInitialization = False
            queTNCEvents.Enqueue("R*** No enabled ports available.")
        Else
            blnSomePortsEnabled = True
        End If

        'Start the server 
        If Not objServer Is Nothing Then
            If objServer.Initialize() Then
                blnNeedsInitialization = False
                queTNCEvents.Enqueue("G*** " & stcTNCProperties.TNCType & " initialization successful @ " & TimestampEx())
                If Not objMain Is Nothing Then
                    objMain.SetMainMenuBackColor(Color.LightGreen)
                End If
                dttLastServerStart = Now
            Else
                ' Keeping the flag True makes ServerThread retry after 60 seconds; returning here
                ' also leaves the Vara FM server created but not initialized.
                blnNeedsInitialization = True
                queTNCEvents.Enqueue("R*** " & stcTNCProperties.TNCType & " initialization failed @ " & TimestampEx())
                dttLastServerStart = Now
                Return False
            End If
        End If
        If Not objVaraFMServer Is Nothing Then
            ' A Vara FM result decides blnNeedsInitialization last, so its failure forces a retry
            ' of both servers even when the packet server started.
            If objVaraFMServer.Initialize() Then
                blnNeedsInitialization = False
                queTNCEvents.Enqueue("G*** Vara FM initialization successful @ " & TimestampEx())
                If Not objMain Is Nothing Then
                    objMain.SetMainMenuBackColor(Color.LightGreen)
                End If
                dttLastServerStart = Now
            Else
                blnNeedsInitialization = True
                queTNCEvents.Enqueue("R*** Vara FM initialization failed @ " & TimestampEx())
                dttLastServerStart = Now
                Return False
            End If
        End If
        ' Reached only when every server present initialized, or none was needed.
        queTNCEvents.Enqueue("G*** Ready.")
        Return True
    End Function

End Class
