Option Compare Text
Option Strict On

Imports System.IO
Imports System.Math
Imports Microsoft.Win32
Imports System.Threading
Imports System.Diagnostics
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text
Imports WinlinkInterop


''' <summary>
''' Form that drives the station. Worker code elsewhere pushes records into queTNCEvents,
''' queTCPEvents and queMainDisplay, and this form drains them on the UI thread once per second.
''' Startup runs in tmrStartup_Tick, routine housekeeping runs in tmrOneSecond_Tick, and every
''' restart goes through RestartServer. The settings menus follow one pattern: stop the tick, close
''' objPrimaryThread, show a dialog, then re-arm tmrStartup so the settings are reloaded.
''' </summary>
Public Class Main
    Private objTerminal As Terminal
    ''' <summary>
    ''' Created lazily by tmrOneSecond_Tick whenever it is Nothing. Every menu action that changes
    ''' channel or site settings closes it and sets it to Nothing first, so the next tick builds a
    ''' fresh one from the reloaded properties.
    ''' </summary>
    Private objPrimaryThread As PrimaryThread
    Private dttLastUpdateCheck As Date
    Private dttLastInternetCheck As Date
    ''' <summary>
    ''' -1 means no KISS modem process is known. LoadKISSmodemProgram sets it from the started
    ''' process, and StopKISSmodem puts it back to -1 only after the process has exited.
    ''' </summary>
    Private intTNCProcessId As Integer = -1
    ''' <summary>
    ''' Set only after LoadKISSmodemProgram obtains a positive process id. Main_FormClosing stops
    ''' the modem only when this flag is set and the id is valid, so a modem this run did not start
    ''' is left running.
    ''' </summary>
    Private blnLaunchedKISSTNC As Boolean = False
    ''' <summary>
    ''' Set by OnSessionEnding and read by tmrOneSecond_Tick, which performs the actual close.
    ''' </summary>
    Private blnSessionEnding As Boolean = False
    ''' <summary>
    ''' Set in Main_Shown. CloseMainDuringStartup checks it to decide whether to close now or defer
    ''' the close.
    ''' </summary>
    Private blnMainShown As Boolean = False
    ''' <summary>
    ''' Set by CloseMainDuringStartup when a close is requested before the form has been shown.
    ''' Main_Shown acts on it before doing anything else.
    ''' </summary>
    Private blnCloseAfterShown As Boolean = False

    ''' <summary>
    ''' Fills the shared globals: objMain, the directories, strUniqueID, the interop object, site
    ''' properties and window geometry. It then arms tmrStartup, whose 2000 ms interval lets the
    ''' form appear before the heavier startup work in tmrStartup_Tick runs.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim blnFound As Boolean
        Dim objScreens() As Screen

        Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))

        ' The handler only records the request. The form is closed later from tmrOneSecond_Tick.
        AddHandler SystemEvents.SessionEnding, AddressOf OnSessionEnding

        objScreens = Screen.AllScreens

        blnFound = False
        ' strUniqueID ends up holding the physical address of the last Ethernet interface in
        ' enumeration order. If no Ethernet interface exists, it keeps its previous value.
        Dim allNetworkInterfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()
        If (Not (allNetworkInterfaces Is Nothing) AndAlso allNetworkInterfaces.Length >= 1) Then
            For Each netInterface As NetworkInterface In allNetworkInterfaces
                If netInterface.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then
                    strUniqueID = netInterface.GetPhysicalAddress.ToString
                End If
            Next
        End If

        objMain = Me

        strProductName = Application.ProductName
        strProductVersion = Application.ProductVersion

        Me.Text = " SOLRITRA Packet  " & strProductVersion

        ' A startup path containing "Source" switches to test mode. In test mode the directories
        ' point at a fixed folder under the root of the Program Files drive, for example
        ' "C:\SOLRITRA\SOLRITRA Packet\", so the run uses that folder's data and logs.
        If Application.StartupPath.IndexOf("Source") = -1 Then
            strExecutionDirectory = Application.StartupPath & "\"
        Else
            blnRunningInTestMode = True
            strExecutionDirectory = Path.Combine(Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "SOLRITRA\SOLRITRA Packet\")
        End If

        strLogDirectory = strExecutionDirectory & "Logs\"
        ' Appending the upper-cased execution folder gives two installations on one machine
        ' different IDs. Example: "001122AABBCC" plus "C:\SOLRITRA\SOLRITRA PACKET\".
        strUniqueID = strUniqueID & strExecutionDirectory.ToUpper()

        lblProgramVersion.Text = "Version: " & strProductVersion

        'Create the WinlinkInterop object

        If objWL2KInterop Is Nothing Then
            objWL2KInterop = New WinlinkInterop.WinlinkInterop("WL2K")
            ' The web-service key is decrypted at run time and handed to the interop object before
            ' any service call is made.
            Dim strKey As String = objWL2KInterop.DecryptString("<ENCRYPTED_WEB_SERVICE_KEY>", "<DECRYPTION_PASSWORD>")
            objWL2KInterop.SetWebServiceKey(strKey)
        End If

        ' Everything after this reads the freshly loaded site properties, including the
        ' corrupted-INI check and the callsign given to the interop object.
        objSOLRITRAPacketProperties.GetSiteProperties(stcSiteProperties)

        If stcSiteProperties.strDNSServer <> "" Then
            queTCPEvents.Enqueue("G*** Using DNS server " & stcSiteProperties.strDNSServer)
            objWL2KInterop.SetDNSServer(stcSiteProperties.strDNSServer)
        End If

        ' When the user picks a backup INI, RestartServer closes the form. Main_FormClosed then
        ' sees a non-empty strOldIniFile and calls UseOldIniFile to put that file in place before
        ' the new process starts. Exit Sub skips the rest of the load.
        If CheckCorruptedIniFile() Then
            RestartServer()
            Exit Sub
        End If

        objWL2KInterop.SetCallsign(stcSiteProperties.BaseCall)

        'Determine If form is entirely on screen
        For intLoop As Integer = 0 To objScreens.Length - 1
            ' The saved rectangle is reused only if it lies wholly inside one screen. Example:
            ' Left 1900 and Width 600 on a single 1920-pixel-wide screen gives a right edge of
            ' 2500, so no screen matches.
            If objScreens(intLoop).Bounds.Top <= stcSiteProperties.Top And _
                            objScreens(intLoop).Bounds.Bottom >= (stcSiteProperties.Top + stcSiteProperties.Height) And _
                            objScreens(intLoop).Bounds.Left <= stcSiteProperties.Left And _
                            objScreens(intLoop).Bounds.Right >= (stcSiteProperties.Left + stcSiteProperties.Width) Then

                Me.Top = stcSiteProperties.Top
                Me.Left = stcSiteProperties.Left
                Me.Width = stcSiteProperties.Width
                Me.Height = stcSiteProperties.Height

                blnFound = True
                Exit For

            End If
        Next

        ' When no screen fits, only the saved size is applied and the position stays at the form's
        ' default.
        If Not (blnFound) Then
            Me.Width = stcSiteProperties.Width
            Me.Height = stcSiteProperties.Height
        End If

        strDataDirectory = strExecutionDirectory & "Data\"
        If Directory.Exists(strDataDirectory) = False Then Directory.CreateDirectory(strDataDirectory)

        strLogDirectory = strExecutionDirectory & "Logs\"
        If Directory.Exists(strLogDirectory) = False Then Directory.CreateDirectory(strLogDirectory)

        Try
            ' The support zip is processed on every load while it exists. A failure is logged and
            ' does not stop startup.
            If File.Exists(strExecutionDirectory & "\SOLRITRA Packet Support.zip") Then
                queTCPEvents.Enqueue("G*** Processing support file SOLRITRA Packet Support.zip...")
                Dim objFileSup As New FileSupport
                objFileSup.ProcessSupportFile(strExecutionDirectory & "\SOLRITRA Packet Support.zip")
            End If
        Catch
            WriteException("[Main.Load, Proccess support file] " & Err.Description, True)
        End Try

        If stcSiteProperties.UseLANRAVIO32 Then ConnecttoLANRAVIO32()

        ' tmrStartup_Tick disables itself, so each arming runs the startup sequence exactly once.
        tmrStartup.Enabled = True

    End Sub

    ''' <summary>
    ''' A close requested during startup is carried out here, because the form can only be closed
    ''' once it has been shown. Splitter distances are applied here because the containers have real
    ''' sizes only after the form is shown. Saved values outside the valid range fall back to 110
    ''' and 330 when those fit.
    ''' </summary>
    Private Sub Main_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        blnMainShown = True

        If blnCloseAfterShown Then
            CloseMainDuringStartup()
            Return
        End If

        'Set splitter distance after the form is shown
        ClampSplitterDistance(splPrimary, stcSiteProperties.PrimarySplitter,
                 True, AddressOf SplitterWarningLog, 110)
        ClampSplitterDistance(splSecondary, stcSiteProperties.SecondarySplitter,
                 True, AddressOf SplitterWarningLog, 330)
    End Sub

    ''' <summary>
    ''' Returns True only when all of these hold: BaseCall or GridSquare is blank, the iniBackup
    ''' folder exists and holds at least one file, and the user accepts the dialog with
    ''' strOldIniFile set. Any file-system exception yields False, so startup continues with the
    ''' current settings.
    ''' </summary>
    Function CheckCorruptedIniFile() As Boolean
        Try
            ' Both values present means the settings are treated as intact, and no backup is
            ' offered.
            If stcSiteProperties.BaseCall.Trim <> "" And stcSiteProperties.GridSquare.Trim <> "" Then Return False

            Dim strIniDir As String = strExecutionDirectory & "iniBackup\"

            If Directory.Exists(strIniDir) Then 'Contains something that looks like the .ini file is getting corrupted
                Dim aryFiles() As String = Directory.GetFiles(strIniDir)
                If aryFiles.Length = 0 Then Return False
            Else
                Return False
            End If
        Catch
            Return False
        End Try

        ' The dialog runs outside the Try, so only the folder probing above is protected.
        Dim objDialog As New DialogRestoreIniFile
        If objDialog.ShowDialog = Windows.Forms.DialogResult.OK And strOldIniFile <> "" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs when Windows announces logoff or shutdown. It touches no controls, only queuing a
    ''' message and setting the flag that tmrOneSecond_Tick acts on.
    ''' </summary>
    Public Sub OnSessionEnding(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        queTCPEvents.Enqueue("*** Window shutdown notification received.")
        blnSessionEnding = True
        Exit Sub
    End Sub

    Private Sub Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If Me.Width < 450 Then
            Me.Width = 450
        End If

        If Me.Height < 300 Then
            Me.Height = 300
        End If

        ' Keeps the status label 40 pixels narrower than the form so it fits in the status strip.
        lblStatus.Width = Me.Width - 40

    End Sub
    ''' <summary>
    ''' Cells are filled in the grid's column order: Port, Stream, Callsign, Start Time, Telnet
    ''' Server. UpdateConnectedCalls and mnuDisconnect_Click rely on the port being in cell 0 and
    ''' the stream in cell 1.
    ''' </summary>
    Private Sub AddDataGridRow(ByVal strPort As String, ByVal strStream As String, ByVal strCallsign As String, ByVal dttTime As Date, ByVal strLocation As String)

        Dim objRow As New DataGridViewRow

        objRow.CreateCells(grdConnections)

        With objRow
            .Cells(0).Value = strPort
            .Cells(1).Value = strStream
            .Cells(2).Value = strCallsign
            .Cells(3).Value = FormatDate(dttTime)
            .Cells(4).Value = strLocation
        End With

        grdConnections.Rows.Add(objRow)

        ' The sort compares the text produced by FormatDate, not the Date values.
        grdConnections.Sort(grdConnections.Columns(3), System.ComponentModel.ListSortDirection.Ascending)

    End Sub

    ''' <summary>
    ''' Geometry and splitter positions are saved only in the Normal window state, so minimized or
    ''' maximized bounds are never written to the settings.
    ''' </summary>
    Private Sub Main_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        'Save the form size/location before closing
        If Me.WindowState = FormWindowState.Normal Then
            stcSiteProperties.Top = Me.Top
            stcSiteProperties.Left = Me.Left
            stcSiteProperties.Height = Me.Height
            stcSiteProperties.Width = Me.Width

            stcSiteProperties.PrimarySplitter = splPrimary.SplitterDistance
            stcSiteProperties.SecondarySplitter = splSecondary.SplitterDistance

        End If

        PostVersionRecord(stcSiteProperties.BaseCall, True)

        Try

            objSOLRITRAPacketProperties.UpdateSiteProperties(stcSiteProperties)
            If Not (objPrimaryThread Is Nothing) Then
                objPrimaryThread.Close()
            End If

            If Not (objWL2KInterop Is Nothing) Then objWL2KInterop.Close()
            If objAutoupdate IsNot Nothing Then objAutoupdate.Close()
            If Not IsNothing(objRequestSysopInfo) Then objRequestSysopInfo.Close()

        Catch
            WriteException("[FormClosed] Err closing on exit: " & Err.Description, True)
        End Try

        ' The current settings are flushed to disk before UseOldIniFile runs. If the order were
        ' reversed, the flush would overwrite the restored backup.
        objINIFile.Flush()
        If strOldIniFile <> "" Then UseOldIniFile()

        CloseSysLog(5)

    End Sub

    ''' <summary>
    ''' Steps in order: delete any old .iniOld, rename the live INI to .iniOld, copy the chosen
    ''' backup into place, clear strOldIniFile so the restore is not repeated, and reload
    ''' objINIFile. If the copy fails, the user is told and the .iniOld file is renamed back.
    ''' </summary>
    Private Sub UseOldIniFile()
        Dim strInvalidIniFile As String = strExecutionDirectory & "SOLRITRA Packet.iniOld"
        If File.Exists(strInvalidIniFile) Then
            Try
                File.Delete(strInvalidIniFile)
            Catch
            End Try
        End If

        Try
            Try
                ' A failed rename, for example when there is no live INI, is ignored, and the copy
                ' still runs.
                Rename(strExecutionDirectory & "SOLRITRA Packet.ini", strInvalidIniFile)
            Catch
            End Try
            File.Copy(strOldIniFile, strExecutionDirectory & "SOLRITRA Packet.ini")
            strOldIniFile = ""
            Try
                objINIFile = New INIFile
            Catch
            End Try
        Catch
            MessageBox.Show("Error restoring old .ini file: " & Err.Description, "Error restoring file")
            Rename(strInvalidIniFile, strExecutionDirectory & "SOLRITRA Packet.ini")
        End Try

    End Sub

    ''' <summary>
    ''' The tick is stopped first so housekeeping cannot run during teardown. Setting
    ''' blnShuttingDown also stops tmrOneSecond_Tick from reacting to a session-ending flag.
    ''' </summary>
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        tmrOneSecond.Enabled = False
        blnShuttingDown = True
        objINIFile.Flush()
        If e.CloseReason = CloseReason.WindowsShutDown Then blnShuttingDown = True

        queTNCEvents.Enqueue("CLEAR")
        queTNCEvents.Enqueue("G*** Closing - Please standby...")

        ' Only a modem started by this run, with a valid id, is stopped.
        If blnLaunchedKISSTNC And intTNCProcessId <> -1 Then
            StopKISSmodem()
            intTNCProcessId = -1
        End If


        blnLaunchedKISSTNC = False

        objINIFile.WriteInteger("KISS TNC", "KISS Modem Process Id", -1)

        ' The tick is already off, so the panes are drained directly to show the closing message.
        ShowTNCEvents()

        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Closing - Please standby...")

        ShowTCPEvents()

        If thrMQTT IsNot Nothing Then
            thrMQTT.Abort()
            thrMQTT = Nothing
        End If

        objINIFile.Flush()

        ' Mono's Application.Exit raises FormClosing but not FormClosed, so on a restart the
        ' closing work is done from here.
        If e.CloseReason = CloseReason.ApplicationExitCall AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then Main_FormClosed(sender, New FormClosedEventArgs(e.CloseReason))

    End Sub

    Private Sub mnuDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDisconnect.Click

        Try
            ' The designer sets MultiSelect False and FullRowSelect, so at most one row is
            ' selected. Its port text (cell 0) becomes an Integer, for example "2" becomes 2, and
            ' the stream text (cell 1) is passed as is.
            If grdConnections.RowCount > 0 AndAlso grdConnections.SelectedRows.Count > 0 Then
                If (MsgBox("Confirm disconnection of link with " & CType(grdConnections.SelectedRows(0).Cells(2).Value, String) & "...", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes) Then
                    Dim intPort As Integer = CType(grdConnections.SelectedRows(0).Cells(0).Value, Integer)
                    Dim strStream As String = CType(grdConnections.SelectedRows(0).Cells(1).Value, String)

                    objPrimaryThread.SysopDisconnect(intPort, strStream)

                End If
            Else
                MsgBox("No links in progress or no link selected...", MsgBoxStyle.Information)
            End If

        Catch
            MsgBox("Unable to disconnect the link: " & Err.Description, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub mnuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFileExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Refused while any link row exists. After the mode-specific dialog, the title and port
    ''' summary are rebuilt. The Settings menu is then disabled and tmrStartup re-armed, which
    ''' reloads TNC and port properties and re-enables the menu.
    ''' </summary>
    Private Sub mnuFilePacketChannels_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuFilePacketChannels.Click

        If grdConnections.Rows.Count <> 0 Then
            MsgBox("No changes to Packet Channels permitted while there are active connections", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        tmrOneSecond.Enabled = False
        Try
            ' Clamping NumberOfPorts to the array length keeps later loops inside
            ' stcPortProperties.
            If stcPortProperties.Length < stcTNCProperties.NumberOfPorts Then
                stcTNCProperties.NumberOfPorts = stcPortProperties.Length      'Shouldn't be necessary, but just in case.
            End If

            queTCPEvents.Enqueue("CLEAR")
            ShowTCPEvents()
            rtfTCPEvents.Refresh()

            queTNCEvents.Enqueue("CLEAR")

            If Not (IsNothing(objPrimaryThread)) Then
                queTNCEvents.Enqueue("G*** Closing Server thread - Please standby...")
                ShowTNCEvents()
                rtfTNCEvents.Refresh()
                objPrimaryThread.Close()
                objPrimaryThread = Nothing
            End If

            queTNCEvents.Enqueue("G*** Suspending " & stcTNCProperties.TNCType & " driver ...")
            ShowTNCEvents()
            rtfTNCEvents.Refresh()

            If stcSiteProperties.UseAGWPE Then
                Dim objProperties As New DialogAGWPEPacket
                objProperties.ShowDialog()
            ElseIf stcSiteProperties.UseLANRAVIO32 Then
                Dim objProperties As New DialogLANRAVIO32Packet
                objProperties.ShowDialog()
            Else
                Dim objProperties As New DialogDirectPacket
                objProperties.ShowDialog()
            End If

            mnuFile.Enabled = True
            UpdatePortsEnabled()

            If stcSiteProperties.UseAGWPE Then
                Me.Text = "SOLRITRA Packet  " & strProductVersion & "  AGWPE: " & stcTNCProperties.AGWCallsign
            ElseIf stcSiteProperties.UseLANRAVIO32 Then
                Me.Text = "SOLRITRA Packet  " & strProductVersion & "  LANRAVIO32 Mode"
            Else
                ' Only the first two port callsigns are shown here, for example
                ' "AB1CD-10/AB1CD-11". tmrStartup_Tick later rebuilds the title from every enabled
                ' port.
                If stcTNCProperties.NumberOfPorts = 0 Or stcPortProperties.Length = 0 Then
                    Me.Text = "SOLRITRA Packet Direct: (No Ports Available)"
                Else
                    Dim strCallsigns As String = stcPortProperties(0).Callsign
                    If stcTNCProperties.NumberOfPorts > 1 Then
                        If stcPortProperties(1).Callsign IsNot Nothing Then
                            strCallsigns = strCallsigns & "/" & stcPortProperties(1).Callsign
                        End If
                    End If

                    Me.Text = "SOLRITRA Packet Direct  " & strProductVersion & "  " & strCallsigns

                End If
            End If

        Catch
            WriteException("mnuFilePacketChannels_Click exception: " & Err.Description, True)
        End Try

        mnuFile.Enabled = False
        blnEnableFileMenu = False
        tmrStartup.Enabled = True

    End Sub

    ''' <summary>
    ''' A restart is needed because the chosen file is copied in only during Main_FormClosed,
    ''' through UseOldIniFile.
    ''' </summary>
    Private Sub mnuFileRestoreSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFileRestoreSettings.Click

        Dim objDialog As New DialogRestoreIniFile
        If objDialog.ShowDialog = Windows.Forms.DialogResult.OK And strOldIniFile <> "" Then
            RestartServer()
        End If

    End Sub

    Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpAbout.Click

        Dim AboutDlg As New DialogAbout

        AboutDlg.ShowDialog()

    End Sub

    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click

        Try
            System.Windows.Forms.Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.TableOfContents)
        Catch
            WriteException("[Main.mnuHelpContents_Click] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the chosen file with whatever program Windows associates with its extension. Launch
    ''' errors are shown to the user, and other errors are logged.
    ''' </summary>
    Private Sub mnuHelpDocumentation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpDocumentation.Click

        Try
            Dim objDialog As New OpenFileDialog

            objDialog.Title = "Select a Document to View."
            objDialog.InitialDirectory = strDataDirectory
            objDialog.Filter = "Document Files (*.txt; *.rtf; *.aps; *.doc)|*.txt;*.rtf;*.aps;*.doc"
            objDialog.RestoreDirectory = True

            If objDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try
                    Process.Start(objDialog.FileName)
                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try
            End If
        Catch
            WriteException("[Main.mnuDocumentation_Click] " & Err.Description, True)
        End Try

    End Sub

    Private Sub mnuHelpIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpIndex.Click
        Try
            System.Windows.Forms.Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Index)
        Catch
            WriteException("[Main.mnuHelpContents_Click] " & Err.Description, True)
        End Try
    End Sub

    Private Sub mnuHelpSimpleTerminal_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpSimpleTerminal.Click

        ' Except in AGWPE mode, the tick is stopped and the server thread closed before the
        ' terminal is launched.
        If UCase(stcTNCProperties.TNCType) <> "AGWPE" Then
            tmrOneSecond.Enabled = False
            queTCPEvents.Enqueue("CLEAR")
            ShowTCPEvents()

            queTNCEvents.Enqueue("CLEAR")

            If Not (IsNothing(objPrimaryThread)) Then
                queTNCEvents.Enqueue("G*** Closing server thread - Please standby...")
                ShowTNCEvents()
                objPrimaryThread.Close()
                objPrimaryThread = Nothing
            End If

        End If

        ' If the terminal program is found, it is started and the form closes. If it is missing, a
        ' new PrimaryThread is created unless the AGWPE one still runs, and the tick resumes.
        If My.Computer.FileSystem.FileExists(strExecutionDirectory & "\SOLRITRA Simple Terminal.exe") Then
            Shell(strExecutionDirectory & "\SOLRITRA Simple Terminal.exe", AppWinStyle.NormalFocus)
            Me.Close()
        Else
            MsgBox("SOLRITRA Simple Terminal.exe not found.", MsgBoxStyle.Information)
            queTNCEvents.Enqueue("G*** Restarting TNC on port " & stcTNCProperties.SerialPort & ".")
            If objPrimaryThread Is Nothing Then objPrimaryThread = New PrimaryThread
            tmrOneSecond.Enabled = True
        End If

    End Sub

    Private Sub mnuLogsView_Click(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub

    ''' <summary>
    ''' Refused while links are active. The menu bar turns Tomato during the reset and LightGreen
    ''' once a CMS answers. If none answers, it stays Tomato until the next Internet test recolours
    ''' it.
    ''' </summary>
    Private Sub mnuResetCMSLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResetCMSLink.Click

        If grdConnections.Rows.Count <> 0 Then
            MsgBox("The CMS link cannot be reset while there are active connections.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        mnuMain.BackColor = Color.Tomato

        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Resetting the CMS link...standby")

        objWL2KInterop.TestServers()

        Dim objCMS As WinlinkInterop.Enumerations.CMSInfo = objWL2KInterop.CMSAvailable(True, 6, "") 'Sets up the failover sequence

        If objCMS IsNot Nothing Then
            queTCPEvents.Enqueue("G*** Linked to " & objCMS.strCMSName)
            mnuMain.BackColor = Color.LightGreen
        Else
            queTCPEvents.Enqueue("R*** No CMS site found")
        End If

    End Sub

    ''' <summary>
    ''' Closing the server thread and re-arming tmrStartup repeats the whole startup sequence. That
    ''' includes reloading port settings and relaunching the KISS modem if it is configured.
    ''' </summary>
    Private Sub mnuResetTNC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResetTNC.Click

        If grdConnections.Rows.Count <> 0 Then
            MsgBox("The TNC cannot be reset while there are active connections.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        mnuMain.BackColor = Color.Tomato

        'When restarting a LANRAVIO or Packet modem, don't do anything until the server process is stopped
        tmrOneSecond.Enabled = False
        mnuFile.Enabled = False

        queTNCEvents.Enqueue("CLEAR")

        If Not (IsNothing(objPrimaryThread)) Then
            queTNCEvents.Enqueue("G*** Closing server thread...")
            ShowTNCEvents()
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        ShowTNCEvents()

        tmrStartup.Enabled = True


    End Sub

    ''' <summary>
    ''' Refused while links are active. The server thread is closed before the dialog opens.
    ''' Changing the UseAGWPE or UseLANRAVIO32 flag disables every port. Changing the UseLANRAVIO32 flag also
    ''' rewrites TNCType and forces a process restart.
    ''' </summary>
    Private Sub mnuSiteProperties_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSiteProperties.Click

        If grdConnections.Rows.Count <> 0 Then
            MsgBox("No changes to site properties permitted while there are active connections.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        tmrOneSecond.Enabled = False

        queTNCEvents.Enqueue("CLEAR")

        If Not (IsNothing(objPrimaryThread)) Then
            queTNCEvents.Enqueue("G*** Closing server thread...")
            ShowTNCEvents()
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        ShowTNCEvents()

        Dim blnOldAGWPE As Boolean = stcSiteProperties.UseAGWPE
        Dim blnOldLANRAVIO32 As Boolean = stcSiteProperties.UseLANRAVIO32
        Dim objPopUp As New DialogSiteProperties

        If objPopUp.ShowDialog() = Windows.Forms.DialogResult.Cancel Then

        ElseIf blnOldAGWPE <> stcSiteProperties.UseAGWPE Or blnOldLANRAVIO32 <> stcSiteProperties.UseLANRAVIO32 Then    'Switching between AGWPE and other versions requires all ports be disabled
            ' The array is zero-based, while UpdatePortProperties takes a one-based port number.
            ' Port 1 is stcPortProperties(0).
            For intCount As Integer = 1 To stcTNCProperties.NumberOfPorts
                stcPortProperties(intCount - 1).PortEnabled = False
                objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intCount - 1), intCount)
            Next
        End If

        If blnOldLANRAVIO32 <> stcSiteProperties.UseLANRAVIO32 Then
            If stcSiteProperties.UseLANRAVIO32 Then
                stcTNCProperties.TNCType = "LANRAVIO32"
            ElseIf stcSiteProperties.UseAGWPE Then
                stcTNCProperties.TNCType = "AGWPE"
            End If

            objSOLRITRAPacketProperties.UpdateTNCproperties(stcTNCProperties)
            ' End follows Application.Restart so the process stops even if Restart throws.
            MsgBox("SOLRITRA Packet must restart after switching to or from LANRAVIO32 Mode" & vbCrLf & _
                   "Program will now restart")
            Try
                Application.Restart()
            Catch
            End Try
            End
        End If

        ' tmrStartup_Tick re-enables the Settings menu once the properties have been reloaded.
        mnuFile.Enabled = False
        blnEnableFileMenu = False
        tmrStartup.Enabled = True

    End Sub

    Private Sub mnuWEBHomePage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWEBHomePage.Click

        ' If the browser cannot be launched, the error is shown to the user instead of being
        ' logged.
        Try
            Process.Start("http://www.winlink.org")
        Catch
            MsgBox("Error viewing: " & "http://www.winlink.org" & vbCr & Err.Description, MsgBoxStyle.Exclamation, "Web Browser Error")
        End Try

    End Sub

    Private Sub mnuWEBPacketMap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWEBPacketMap.Click

        Try
            Process.Start("http://www.winlink.org/SOLRITRAPacketPositions")
        Catch
            MsgBox("Error viewing: " & "http://www.winlink.org/SOLRITRAPacketPositions" & vbCr & Err.Description, MsgBoxStyle.Exclamation, "Web Browser Error")
        End Try

    End Sub

    Private Sub mnuWEBPacketStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWEBPacketStatus.Click

        Try
            Process.Start("http://www.winlink.org/RMSpacketStatus")
        Catch
            MsgBox("Error viewing: " & "http://www.winlink.org/RMSpacketStatus" & vbCr & Err.Description, MsgBoxStyle.Exclamation, "Web Browser Error")
        End Try

    End Sub

    ''' <summary>
    ''' Matches a row on both port and stream text. Option Compare Text makes these comparisons
    ''' case-insensitive.
    ''' </summary>
    Private Sub RemoveDataGridRow(ByVal strPort As String, ByVal strStream As String)

        ' A copy of the rows is walked: Mono's row enumerator fails once a row is removed.
        For Each objRow As DataGridViewRow In grdConnections.Rows.Cast(Of DataGridViewRow).ToList
            If CType(objRow.Cells(0).Value, String) = strPort And CType(objRow.Cells(1).Value, String) = strStream Then
                grdConnections.Rows.Remove(objRow)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Drains the whole queue. The first character of each record picks the colour (R red, B blue,
    ''' G green, P purple, anything else black) and is then dropped. Example: "R*** No CMS site
    ''' found" appears in red as "*** No CMS site found". "CLEAR" empties the pane and writes a
    ''' blank line to the log.
    ''' </summary>
    Public Sub ShowTCPEvents()

        Dim strEventRecord As String, objEventColor As Color
        Dim strEvent As String

        While queTCPEvents.Count > 0

            strEventRecord = CStr(queTCPEvents.Dequeue)
            Select Case strEventRecord.Chars(0)
                Case "R"c
                    objEventColor = Color.Red
                Case "B"c
                    objEventColor = Color.Blue
                Case "G"c
                    objEventColor = Color.Green
                Case "P"c
                    objEventColor = Color.Purple
                Case Else
                    objEventColor = Color.Black
            End Select

            ' Each record has its own Try, so one failing record does not stop the rest of the
            ' queue from draining.
            Try
                If strEventRecord = "CLEAR" Then
                    rtfTCPEvents.Clear()
                    WriteTCPEvents("")
                ElseIf strEventRecord <> "" Then

                    strEvent = strEventRecord.Substring(1)
                    rtfTCPEvents.SelectionColor = objEventColor 'set the color
                    ' With the caret at the end, the text added next takes the selected colour.
                    ' Selecting the new text plus its two-character line break and calling Select
                    ' scrolls it into view, and the zero-length selection then removes the
                    ' highlight.
                    rtfTCPEvents.SelectionStart = rtfTCPEvents.Text.Length
                    rtfTCPEvents.AppendText(strEvent & vbCrLf)
                    rtfTCPEvents.SelectionLength = strEvent.Length + 2
                    rtfTCPEvents.Select() ' scroll
                    rtfTCPEvents.SelectionLength = 0 ' deselect


                    WriteTCPEvents(strEvent)

                End If
            Catch
            End Try


        End While

    End Sub

    ''' <summary>
    ''' Works the same way as ShowTCPEvents for the packet pane. The Static strLastEvent keeps its
    ''' value between calls, so a record identical to the previous one is suppressed even if it
    ''' arrives on a later tick.
    ''' </summary>
    Private Sub ShowTNCEvents()

        Dim strEventRecord As String, objEventColor As Color
        Dim strEvent As String
        Static strLastEvent As String

        While queTNCEvents.Count > 0

            strEventRecord = CStr(queTNCEvents.Dequeue)
            If strEventRecord = strLastEvent Then Continue While 'Suppress duplicate displays
            strLastEvent = strEventRecord

            Select Case strEventRecord.Chars(0)
                Case "R"c
                    objEventColor = Color.Red
                Case "B"c
                    objEventColor = Color.Blue
                Case "G"c
                    objEventColor = Color.Green
                Case "P"c
                    objEventColor = Color.Purple
                Case Else
                    objEventColor = Color.Black
            End Select

            Try
                If strEventRecord = "CLEAR" Then
                    rtfTNCEvents.Clear()
                    WriteTNCEvents("")
                ElseIf strEventRecord <> "" Then

                    strEvent = strEventRecord.Substring(1)
                    rtfTNCEvents.SelectionColor = objEventColor 'set the color
                    rtfTNCEvents.SelectionStart = rtfTNCEvents.Text.Length
                    rtfTNCEvents.AppendText(strEvent & vbCrLf)
                    rtfTNCEvents.SelectionLength = strEvent.Length + 2
                    rtfTNCEvents.Select() ' scroll
                    rtfTNCEvents.SelectionLength = 0 ' deselect


                    WriteTNCEvents(strEvent)

                End If
            Catch
            End Try


        End While


    End Sub

    ''' <summary>
    ''' Disabled on entry and re-enabled on exit, so slow work such as the Internet test or the
    ''' watch ping never overlaps the next tick. The early exits for session end and restart leave
    ''' it off. Order of work: close check, hourly log maintenance, screen updates, restart checks,
    ''' server thread, connection colour, watch ping.
    ''' </summary>
    Private Sub tmrOneSecond_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrOneSecond.Tick

        Static intLastHour As Integer

        tmrOneSecond.Enabled = False
        ' Starting at 9999 means the first eligible tick is already past 120, so the Internet is
        ' tested at once.
        Static intSecondsSinceInternetTest As Integer = 9999
        ' BeginInvoke runs the close after this tick returns. Once Main_FormClosing sets
        ' blnShuttingDown, this branch stays off.
        If blnSessionEnding And Not blnShuttingDown Then ' Received WM_QUERYSESSIONEND

            ' Make sure the form is loaded and this isn't a secondary thread.
            BeginInvoke(DirectCast(
                Sub()
                    Me.Close()
                End Sub, MethodInvoker))
            Exit Sub
        End If


        'Once per hour (at the top of the hour) compress and archive older log files (if selected) or purge older log files (if selected)
        If intLastHour <> Now.Hour Then
            intLastHour = Now.Hour
            If stcSiteProperties.ArchiveLogs Then
                ArchiveOldLogFiles()
            Else
                PurgeOldLogFiles()
            End If

            objINIFile.CheckBackupIni()

        End If

        lblUptime.Text = GetUptime()

        UpdateConnectedCalls()

        UpdateStatus()

        ShowTNCEvents()
        ShowTCPEvents()

        Me.Refresh()

        If blnRestartServer Then
            RestartServer()
            Exit Sub

        End If

        ' An autoupdate restart waits until the grid shows no active links.
        If grdConnections.RowCount = 0 AndAlso blnAutoupdateRestart Then
            queTCPEvents.Enqueue("G*** Restarting SOLRITRA Packet due to autoupdate")
            queTNCEvents.Enqueue("G*** Restarting SOLRITRA Packet due to autoupdate")
            RestartServer()
            Exit Sub
        End If

        ' This is where a thread closed by a menu action is recreated with the current settings.
        If objPrimaryThread Is Nothing Then objPrimaryThread = New PrimaryThread

        ' Menu bar colours: LightGreen means working, Salmon means no Internet or no enabled
        ' ports. In relay mode no Internet test is run and the bar is always green.
        If blnSomePortsEnabled Then
            If stcSiteProperties.UseSOLRITRARelay Then
                mnuMain.BackColor = Color.LightGreen
            Else

                intSecondsSinceInternetTest = intSecondsSinceInternetTest + 1

                ' The counter advances once per tick, so at 1000 ms per tick the Internet is
                ' tested about every two minutes. blnForceInternetTest triggers an immediate test.
                If intSecondsSinceInternetTest >= 120 Or blnForceInternetTest Then

                    intSecondsSinceInternetTest = 0
                    blnForceInternetTest = False

                    If objWL2KInterop.TestInternet("tmrOneSecond", False) = False Then
                        ' The library's last error is logged only when interop debugging is on.
                        If blnDebugWinlinkInterop Then
                            Dim strError As String = objWL2KInterop.LastError()
                            If strError <> "" Then
                                WriteException("[tmrOneSecond_Tick] No Internet: " & strError, True)
                            End If
                        End If
                        mnuMain.BackColor = Color.Salmon
                    Else
                        mnuMain.BackColor = Color.LightGreen
                    End If

                End If
            End If
        Else
            mnuMain.BackColor = Color.Salmon
        End If

        DoWatchPing()

        tmrOneSecond.Enabled = True

    End Sub

    ''' <summary>
    ''' Runs only when offline notification is active, the watch hours are positive, watch e-mails
    ''' are set, and dttNextWatchPing has been reached. Rescheduling: success adds 65 minutes; a
    ''' ping error adds 30; a re-registration after that error brings the next ping to 10 minutes on
    ''' success or 65 on failure; no Internet adds 30.
    ''' </summary>
    Private Sub DoWatchPing()

        Static intReregisterFailures As Integer = 0
        Static intWatchPingErrors As Integer = 0

        'Check if it's time to do WatchPing
        If blnOfflineNotifyActive AndAlso
                    stcSiteProperties.intOfflineWatchHours > 0 And
                    stcSiteProperties.strOfflineWatchEmails <> "" Then
            If UtcNow >= dttNextWatchPing Then
                'Do a watch ping
                Dim blnRequireInternet As Boolean = False
                ' The first check after a success passes False. Any earlier failure switches it to
                ' True until a successful ping resets the counter.
                If intWatchPingErrors > 0 Then blnRequireInternet = True

                If objWL2KInterop.HaveInternetConnection("Do watch ping", blnRequireInternet) Then

                    Try
                        Dim strResult As String = objWL2KInterop.WatchPing(stcSiteProperties.BaseCall, OfflineWatchProgram())
                        If strResult = "" Then
                            WriteTCPEvents("*** Successful WatchPing to tell system we're alive")
                            dttNextWatchPing = UtcNow.AddMinutes(65)
                            intWatchPingErrors = 0
                            intReregisterFailures = 0
                        Else

                            'Log the error
                            intWatchPingErrors = intWatchPingErrors + 1
                            WriteException("*** Error # " & intWatchPingErrors.ToString & " on WatchPing reporting program is alive: " & strResult, True)

                            ' Example: a ping fails at time T, so the next ping is set to T+30. If
                            ' the re-registration below succeeds, it becomes T+10.
                            dttNextWatchPing = UtcNow.AddMinutes(30)
                            If objWL2KInterop.HaveInternetConnection("Do watch ping reregister", True) Then

                                strResult = SetOfflineWatchInformation("")
                                If strResult = "" Then
                                    dttNextWatchPing = UtcNow.AddMinutes(10) 'Watch registration should last for 8 hours so after a reregister if all is working do the next watch ping early
                                    intReregisterFailures = 0
                                Else
                                    intReregisterFailures = intReregisterFailures + 1
                                    ' Errors that mention Internet are counted but not written to
                                    ' the exception log.
                                    If Not strResult.Contains("Internet") Then
                                        WriteException("*** Error registering program watch: " & strResult, True)

                                    End If
                                    dttNextWatchPing = UtcNow.AddMinutes(65)
                                End If
                            End If
                        End If

                    Catch
                        WriteException("Exception on WatchPing: " & Err.Description, True)
                    End Try

                Else
                    intWatchPingErrors = intWatchPingErrors + 1
                    WriteException("*** Cannot do WatchPing due to no Internet connection. Error # " & intWatchPingErrors.ToString, True)

                    dttNextWatchPing = UtcNow.AddMinutes(30)

                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' Both timers stop first so no tick re-enters. Next the server thread, autoupdater and MQTT
    ''' thread are closed and the closing message is shown. After a five-second wait the settings
    ''' are flushed, and Application.Restart closes the form through Main_FormClosing and
    ''' Main_FormClosed. Callers exit immediately after calling it.
    ''' </summary>
    Public Sub RestartServer()

        tmrOneSecond.Enabled = False
        tmrStartup.Enabled = False

        If Not (objPrimaryThread Is Nothing) Then
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        If Not objAutoupdate Is Nothing Then
            objAutoupdate.Close()
            objAutoupdate = Nothing
        End If

        If thrMQTT IsNot Nothing Then
            thrMQTT.Abort()
            thrMQTT = Nothing
        End If

        queTNCEvents.Enqueue("CLEAR")
        queTNCEvents.Enqueue("G*** Closing - Please standby...")

        ShowTNCEvents()

        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Closing - Please standby...")

        ShowTCPEvents()

        Dim dttFuture As Date = Now.AddMilliseconds(5000)

        ' Pumps messages roughly every 100 ms for five seconds, about 50 passes, so the closing
        ' message stays visible and the window stays responsive.
        Do While Date.Compare(dttFuture, Now) >= 0
            Application.DoEvents()
            Thread.Sleep(100)
        Loop

        objINIFile.Flush()

        Try
            Application.Restart()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Runs once per arming because it disables both timers. The setup order is: clear the panes,
    ''' announce the modes, kill leftover processes, check for a restart loop, check credentials,
    ''' load TNC and port settings, build the title, launch the KISS modem, register the watch,
    ''' start the autoupdater, and finally enable the one-second tick.
    ''' </summary>
    Private Sub tmrStartup_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick

        Dim intCount As Integer

        tmrStartup.Enabled = False
        tmrOneSecond.Enabled = False

        dttTNCTimestamp = Now

        InitializeLocalIPAddresses()

        queTNCEvents.Enqueue("CLEAR")
        ShowTNCEvents()

        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Initializing SOLRITRA Packet version " & Application.ProductVersion & " - Please standby.")

        WriteTNCEvents("")
        WriteTNCEvents("----  Starting SOLRITRA Packet version " & Application.ProductVersion & "  ----")

        If stcSiteProperties.UseSOLRITRARelay Then
            queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to connect to SOLRITRA Relay at " & stcSiteProperties.SOLRITRARelayAddress)
        End If
        If stcSiteProperties.UseLANRAVIO32 Then
            queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to use LANRAVIO.")
        End If
        If stcSiteProperties.UseAGWPE Then
            queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to use AGWPE.")
        End If
        If Not stcSiteProperties.UseSOLRITRARelay AndAlso stcSiteProperties.UseTestCMS Then
            objWL2KInterop.UseTestCMS(stcSiteProperties.UseTestCMS)
            queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to use the test CMS")
        End If

        ShowTCPEvents()
        Me.Refresh()


        'Check for an old copy of the program running and terminate it.
        Dim intProcessId As Integer = Process.GetCurrentProcess().Id
        Dim intOldProcessId As Integer = objINIFile.GetInteger("Main", "Process ID", 0)
        Dim objProcess As Process
        ' A stored id belongs to an earlier run. The process is killed only if it is named "SOLRITRA
        ' Packet", matched case-insensitively under Option Compare Text, so an unrelated process
        ' that reused the id is left alone.
        If intOldProcessId <> 0 And intOldProcessId <> intProcessId Then
            Try
                objProcess = Nothing
                Try
                    objProcess = Process.GetProcessById(intOldProcessId)
                Catch
                    objProcess = Nothing
                End Try
                If objProcess IsNot Nothing Then
                    If objProcess.ProcessName = "SOLRITRA Packet" Then
                        queTCPEvents.Enqueue("B*** Killing old copy Of SOLRITRA Packet.  Process ID = " & objProcess.Id.ToString)
                        objProcess.Kill()
                        Thread.Sleep(1000)
                    End If
                End If
            Catch
                WriteException("Exception trying to kill old copy of SOLRITRA Packet " & Err.Description, True)
            End Try
        End If
        ' This run's id is recorded so the next start can find it.
        objINIFile.WriteInteger("Main", "Process ID", intProcessId)

        'Check for old copy of VARA FM TNC 
        intOldProcessId = objINIFile.GetInteger("Vara FM TNC", "Process ID", 0)
        ' The second TNC's stored id is cleared after the check, whether or not a process was
        ' killed.
        If intOldProcessId <> 0 Then
            Try
                objProcess = Nothing
                Try
                    objProcess = Process.GetProcessById(intOldProcessId)
                Catch
                    objProcess = Nothing
                End Try
                If objProcess IsNot Nothing Then
                    If objProcess.ProcessName = "VARAFM" Then
                        queTCPEvents.Enqueue("B*** Killing old copy Of VARA FM TNC.  Process ID = " & objProcess.Id.ToString)
                        objProcess.Kill()
                        Thread.Sleep(1000)
                    End If
                End If
            Catch
                WriteException("Exception trying to kill old copy of VARA FM TNC " & Err.Description, True)
            End Try
            objINIFile.WriteInteger("Vara FM TNC", "Process Id", 0)
        End If

        objINIFile.Flush()

        ' When a restart loop halts a non-interactive start, everything below is skipped and both
        ' timers stay off, leaving the form idle.
        If Not CheckRestartLoop() Then
            objWL2KInterop.SetCallsign(stcSiteProperties.BaseCall)

            If stcSiteProperties.StartMinimized Then
                Me.WindowState = FormWindowState.Minimized
            Else
                Me.WindowState = FormWindowState.Normal
            End If

            'Start a thread for the MQTT communications
            If thrMQTT Is Nothing OrElse Not thrMQTT.IsAlive Then
                thrMQTT = New Thread(AddressOf MQTTwork)
                ' A background thread does not keep the process alive after the form closes.
                thrMQTT.IsBackground = True
                thrMQTT.Start()
            End If

            ' With no base callsign the site dialog opens. If the callsign is still blank
            ' afterwards, the form closes. A non-interactive session is halted instead, because no
            ' dialog can be answered.
            If stcSiteProperties.BaseCall = "" Then
                If HaltNonInteractiveStartup("SOLRITRA Packet startup requires site properties, but the application is not running in an interactive user session.") Then Return


                Dim blnOldAGWPE As Boolean = stcSiteProperties.UseAGWPE
                Dim objProp As New DialogSiteProperties
                objProp.ShowDialog()

                If stcSiteProperties.BaseCall = "" Then
                    Try
                        tmrStartup.Stop()
                    Catch
                    End Try
                    CloseMainDuringStartup()

                    Exit Sub
                ElseIf blnOldAGWPE <> stcSiteProperties.UseAGWPE Then 'Switching between AGWPE and other versions requires all ports be disabled
                    For intCount = 1 To stcTNCProperties.NumberOfPorts
                        stcPortProperties(intCount - 1).PortEnabled = False
                        objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intCount - 1), intCount)
                    Next
                End If
            End If

            If stcSiteProperties.BaseCall <> "" Then
                Dim strResult As String = objWL2KInterop.CheckAccountStatus(stcSiteProperties.BaseCall)
                ' A non-empty result describes an account problem. In an interactive session
                ' startup continues after the message box.
                If strResult <> "" Then
                    If HaltNonInteractiveStartup("SOLRITRA Packet startup account problem: " & strResult) Then Return
                    MessageBox.Show(strResult, "Account problem", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

            ' Or evaluates both checks every time. The user gets one chance to correct the
            ' credentials in the dialog, and a second failure closes the form.
            If Not CheckCallsignPassword(stcSiteProperties.BaseCall, stcSiteProperties.Password) Or Not CheckGatewayAccess(stcSiteProperties.BaseCall) Then
                Try
                    tmrStartup.Stop()
                Catch
                End Try
                If HaltNonInteractiveStartup("SOLRITRA Packet startup requires valid callsign, password, and gateway access, but the application is not running in an interactive user session.") Then Return
                MsgBox("The callsign (" & stcSiteProperties.BaseCall & ") and/or password you entered are not correct or not registered in the Winlink system.", MsgBoxStyle.Information)

                Dim objProp As New DialogSiteProperties
                objProp.ShowDialog()

                If stcSiteProperties.BaseCall = "" Then
                    CloseMainDuringStartup()
                    Exit Sub
                End If

                If Not CheckCallsignPassword(stcSiteProperties.BaseCall, stcSiteProperties.Password) Or Not CheckGatewayAccess(stcSiteProperties.BaseCall) Then
                    CloseMainDuringStartup()
                    Exit Sub
                End If
            End If

            CheckNeedSysopInfo()

            blnEnableVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Enable Vara FM", False)
            strVaraProgramFile = objINIFile.GetString("Vara FM TNC", "Vara Program File", "C:\Vara FM\VARAFM.exe")
            blnLaunchVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Launch Vara FM", True)
            strVaraSignOn = objINIFile.GetString("Vara FM TNC", "Vara Sign On", "")
            strKISSmodem = objINIFile.GetString("KISS TNC", "KISS Program File", "")
            blnKISSmodemEnable = objINIFile.GetBoolean("KISS TNC", "KISS Program Enable", False)
            ' The data port is always the command port plus one. With the default 8300, the data
            ' port is 8301.
            intVaraCommandPort = GetBoundedINIInteger("Vara FM TNC", "TCP Port", 8300, 2000, 32000)
            intVaraDataPort = intVaraCommandPort + 1
            strVaraTNCAddress = objINIFile.GetString("Vara FM TNC", "TNC Address", "127.0.0.1")
            strVaraFMBaudRate = objINIFile.GetString("Vara FM TNC", "RF Baud Rate", "1200")

            objSOLRITRAPacketProperties.GetTNCProperties(stcTNCProperties)
            With stcTNCProperties
            End With

            ' Sizes the array to NumberOfPorts, giving an empty array when there are zero ports.
            ' Port records are read by one-based number, and index -1 fills stcVaraPortProperties.
            ReDim stcPortProperties(stcTNCProperties.NumberOfPorts - 1)
            For intCount = 0 To stcTNCProperties.NumberOfPorts - 1 Step 1
                objSOLRITRAPacketProperties.GetPortProperties(stcPortProperties(intCount), 1 + intCount)
            Next

            objSOLRITRAPacketProperties.GetPortProperties(stcVaraPortProperties, -1)

            ' A blank TNCType becomes strNoTNC, so the comparisons in UpdatePortsEnabled see a
            ' defined value.
            If stcTNCProperties.TNCType = "" Then stcTNCProperties.TNCType = strNoTNC

            If stcSiteProperties.UseAGWPE Then
                Me.Text = "SOLRITRA Packet: " & stcTNCProperties.AGWCallsign
            ElseIf stcSiteProperties.UseLANRAVIO32 Then
                Me.Text = "SOLRITRA Packet: LANRAVIO32 Mode"
            Else
                Dim strCallsigns As String = ""
                For intCount2 As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                    If stcPortProperties(intCount2).PortEnabled Then
                        strCallsigns = strCallsigns & stcPortProperties(intCount2).Callsign & "/"
                    End If
                Next

                ' The trailing separator is removed, so "AB1CD-10/AB1CD-11/" becomes
                ' "AB1CD-10/AB1CD-11".
                If strCallsigns.EndsWith("/") Then strCallsigns = strCallsigns.Substring(0, strCallsigns.Length - 1)

                Me.Text = "SOLRITRA Packet  " & strProductVersion & "  " & strCallsigns
            End If

            mnuFile.Enabled = True
            Me.Refresh()
            UpdatePortsEnabled()

            ' The old thread is closed so the next tick builds one from the settings loaded above.
            If Not (IsNothing(objPrimaryThread)) Then
                objPrimaryThread.Close()
                objPrimaryThread = Nothing
            End If

            mnuHelp.Enabled = True
            mnuLogs.Enabled = True

            'Determine if we should launch the KISS virtual TNC 
            If blnKISSmodemEnable = True And
                               strKISSmodem <> "" And stcTNCProperties.TNCType.StartsWith("KISS") Then
                ' The modem is launched only when it is enabled, its path is set, and TNCType
                ' starts with "KISS".
                LoadKISSmodemProgram()
            End If

            SetOfflineWatchInformation("")

            objAutoupdate = New Autoupdate

            ' The tick is enabled last, so its first run sees fully loaded settings.
            tmrOneSecond.Enabled = True
            queTCPEvents.Enqueue("G*** Ready.")
            mnuMain.BackColor = Color.LightGreen
        End If
    End Sub

    ''' <summary>
    ''' Does nothing on a disposed form. Before Main_Shown has run, it only sets blnCloseAfterShown,
    ''' and Main_Shown then closes the form.
    ''' </summary>
    Private Sub CloseMainDuringStartup()
        If Me.IsDisposed OrElse Me.Disposing Then
            Return
        End If

        If Not blnMainShown Then
            blnCloseAfterShown = True
            Return
        End If

        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns False in an interactive session, so the caller goes on to its dialogs. Otherwise it
    ''' logs the reason to both panes and the exception log, stops both timers, closes the form, and
    ''' returns True so the caller can return at once.
    ''' </summary>
    Private Function HaltNonInteractiveStartup(strReason As String) As Boolean
        If blnUserInteractive Then
            Return False
        End If

        queTCPEvents.Enqueue("R*** " & strReason)
        queTNCEvents.Enqueue("R*** " & strReason)
        WriteException(strReason, True)

        Try
            tmrStartup.Stop()
        Catch
        End Try

        Try
            tmrOneSecond.Stop()
        Catch
        End Try

        CloseMainDuringStartup()

        Return True
    End Function

    Public Sub LoadKISSmodemProgram()

        ' A stored id left by an earlier run is killed and cleared before a new copy is launched.
        intTNCProcessId = objINIFile.GetInteger("KISS TNC", "KISS Modem Process Id", -1)
        If intTNCProcessId <> -1 Then
            Try
                ' The name is compared first, so an unrelated process that reused the id is left
                ' alone.
                Dim objProcess As Process = Process.GetProcessById(intTNCProcessId)
                If objProcess.ProcessName = Path.GetFileNameWithoutExtension(strKISSmodem) Then
                    objProcess.Kill()
                    Thread.Sleep(500)
                End If
            Catch
                WriteException("/// Exception killing KISS TNC: " & Err.Description, True)
            End Try
            intTNCProcessId = -1
            objINIFile.WriteInteger("KISS TNC", "KISS Modem Process Id", intTNCProcessId)
            objINIFile.Flush()
        End If

        queTNCEvents.Enqueue("G*** Launching " & strKISSmodem)

        Try
            intTNCProcessId = -1
            Dim strProgramDir As String = Path.GetDirectoryName(strKISSmodem)
            Dim objStartInfo As New ProcessStartInfo(strKISSmodem)
            ' Using the program's own folder as the working directory makes its relative file
            ' paths resolve there.
            If strProgramDir <> "" Then objStartInfo.WorkingDirectory = strProgramDir
            objStartInfo.WindowStyle = ProcessWindowStyle.Minimized
            Dim objProcess As Process = Process.Start(objStartInfo)
            ' Process.Start can return Nothing. In that case the id stays -1 and the failure
            ' branch below runs.
            If objProcess IsNot Nothing Then
                intTNCProcessId = objProcess.Id
            End If

        Catch ex As Exception
            queTNCEvents.Enqueue("R*** Unable to launch " & strKISSmodem & "  " & Err.Description)
            WriteException("Unable to launch " & strKISSmodem & "  " & Err.Description, True)
        End Try

        ' A message box is shown only in an interactive session. Otherwise the failure is written
        ' to the log.
        If intTNCProcessId <= 0 Then
            queTNCEvents.Enqueue("R*** Failure to start " & strKISSmodem)
            If blnUserInteractive Then
                MsgBox("Failure to start " & strKISSmodem, MsgBoxStyle.Critical, "Virtual TNC Failure")
            Else
                WriteException("Failure to start " & strKISSmodem & " while SOLRITRA Packet is running in a non-interactive user session.", True)
            End If

            'Error message on failure to start sound modem
            Exit Sub
        End If

        ' The id is persisted so the next start can kill this process if it is still running.
        blnLaunchedKISSTNC = True
        objINIFile.WriteInteger("KISS TNC", "KISS Modem Process Id", intTNCProcessId)

        objINIFile.Flush()

        queTNCEvents.Enqueue("G*** Successfully launched soundcard modem")

        Thread.Sleep(1000) 'leave time for Rigcontrol to display error message if problem

    End Sub
    ''' <summary>
    ''' First checks that the id appears in the running-process list, then kills the process and
    ''' polls HasExited every 100 ms. The loop ends after intCount passes 150, about 15 seconds. The
    ''' id is reset to -1 only when exit is confirmed.
    ''' </summary>
    Private Sub StopKISSmodem()

        Try
            Dim blnFoundIt As Boolean
            Dim allProcesses() As Process = System.Diagnostics.Process.GetProcesses()
            For intCount As Integer = 0 To allProcesses.Length - 1
                If allProcesses(intCount).Id = intTNCProcessId Then
                    blnFoundIt = True
                    Exit For
                End If
            Next

            If blnFoundIt Then
                queTNCEvents.Enqueue("G*** Stopping " & strKISSmodem)

                Try
                    Dim objProcess As Process = Process.GetProcessById(intTNCProcessId)
                    If objProcess IsNot Nothing Then
                        objProcess.Kill()
                        Dim intCount As Integer
                        Do
                            Thread.Sleep(100)
                            If objProcess.HasExited Then
                                intTNCProcessId = -1
                                Exit Do
                            End If

                            intCount = intCount + 1
                        Loop Until intCount > 150

                    End If
                Catch
                    WriteException("[Stop KISS modem] " & Err.Description, True)
                End Try
            End If
        Catch
            WriteException("[Stop KISS modem 2] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' The INI value has the form "start time|count". The 12-hour window is measured from the time
    ''' recorded at its first start, and the count restarts when the window expires. A value that
    ''' does not split into exactly two parts returns False and is left unchanged. In an interactive
    ''' session the message is shown, but startup continues.
    ''' </summary>
    Private Function CheckRestartLoop() As Boolean
        'Checks if we are in a restart loop
        'Check if the Program has been started 50 or more times in the last 12 hours.  If so could be a restart loop
        'Return True if we are in a restart loop and we should abort the startup

        Dim blnRestartLoop As Boolean = False
        Dim strStartupInfo As String = objINIFile.GetString("Main", "Daily starts", "")

        If strStartupInfo = "" Then
            objINIFile.WriteString("Main", "Daily starts", FormatNetTime() & "|" & "1")
            Return False
        End If

        Dim strItems() As String = strStartupInfo.Split(CChar("|"))
        If strItems.Length <> 2 Then
            Return False
        End If

        Dim dttStartupTime As Date = ParseNetworkDate(strItems(0), #1/1/1990#, "")
        Dim strStartupCount As Integer

        If (UtcNow - dttStartupTime).TotalHours < 12 Then
            strStartupCount = Convert.ToInt32(strItems(1))
            ' Example: a stored count of 49 inside the window passes and is rewritten as 50. The
            ' next start reads 50 and halts if the session is not interactive.
            If strStartupCount >= 50 Then
                Dim strError As String = "SOLRITRA Packet has been started " & strStartupCount.ToString & " times.  It appears to be in a restart loop.  Startup is halted."
                WriteException(strError, True)
                WriteTNCEvents("*** " & strError)
                If Not blnUserInteractive Then
                    blnRestartLoop = True
                ElseIf InvokeRequired Then
                    ' ShowLoopingMessage is marshalled onto the UI thread when this is called from
                    ' another thread.
                    Invoke(DirectCast(Sub() ShowLoopingMessage(strStartupCount), MethodInvoker))
                Else
                    ShowLoopingMessage(strStartupCount)
                End If
            End If
            ' The original start time is kept and only the count goes up, so the window does not
            ' slide forward.
            objINIFile.WriteString("Main", "Daily starts", strItems(0) & "|" & (strStartupCount + 1).ToString)
        Else
            objINIFile.WriteString("Main", "Daily starts", FormatNetTime() & "|" & "1")
        End If


        Return blnRestartLoop

    End Function

    Private Sub ShowLoopingMessage(intStartupCount As Integer)
        MessageBox.Show("SOLRITRA Packet has been started " & intStartupCount.ToString & " times today." _
                        & vbCrLf & vbCrLf & "Confirm that you want to restart it again.")
    End Sub

    ''' <summary>
    ''' Handles one queued record per call, so one per tick. ConnectionID encodes the port as the
    ''' tens and the stream letter as the units. For example, 23 gives port "2" and stream "D". A
    ''' negative ID means disconnected: -23 removes that row. A matching positive record replaces
    ''' its row so the callsign and start time refresh.
    ''' </summary>
    Private Sub UpdateConnectedCalls()

        Dim objData As DisplayData
        Dim strEntry1 As String
        Dim strEntry2 As String
        Dim intIndex As Integer

        If queMainDisplay.Count = 0 Then Exit Sub

        objData = CType(queMainDisplay.Dequeue, DisplayData)
        strEntry1 = (CInt(Math.Floor(Math.Abs(objData.ConnectionID) / 10))).ToString
        strEntry2 = "ABCDEFGHIJ".Substring(Math.Abs(objData.ConnectionID) Mod 10, 1)

        For intIndex = 0 To grdConnections.Rows.Count - 1 Step 1
            If CType(grdConnections.Rows(intIndex).Cells(0).Value, String) = strEntry1 And
                            CType(grdConnections.Rows(intIndex).Cells(1).Value, String) = strEntry2 Then

                'It's in the table, so update it
                If objData.ConnectionID < 0 Then
                    'Not connected...remove from table
                    RemoveDataGridRow(strEntry1, strEntry2)
                Else
                    RemoveDataGridRow(strEntry1, strEntry2)
                    AddDataGridRow(strEntry1, strEntry2, objData.Callsign, objData.StartTime, objData.TelnetServer)
                End If

                Exit Sub
            End If
        Next

        ' A disconnect for a row that is not in the grid is ignored.
        If objData.ConnectionID > 0 Then
            'It was not in the list before...must add it
            AddDataGridRow(strEntry1, strEntry2, objData.Callsign, objData.StartTime, objData.TelnetServer)
        End If

    End Sub

    ''' <summary>
    ''' Counts enabled ports per mode and queues one line per enabled port plus a summary. It sets
    ''' blnSomePortsEnabled, which tmrOneSecond_Tick uses to choose the menu colour. intErrors
    ''' counts enabled ports plus the FM modem, and zero produces the red warning. An enabled FM
    ''' modem alone is enough to count as enabled.
    ''' </summary>
    Private Sub UpdatePortsEnabled()

        Dim intCount2 As Integer
        Dim intPortsAGWPE As Integer = 0
        Dim intPortsLANRAVIO As Integer = 0
        Dim intPortsPacket As Integer = 0
        Dim intErrors As Integer

        'Loop to display ports that are enabled and count whether some ports enabled
        blnSomePortsEnabled = False
        For intCount2 = 0 To stcTNCProperties.NumberOfPorts - 1
            ' The port is skipped unless the array is long enough for NumberOfPorts, so indexing
            ' stays in range.
            If stcPortProperties.Length > stcTNCProperties.NumberOfPorts - 1 Then
                If stcPortProperties(intCount2).PortEnabled Then
                    If UCase(stcTNCProperties.TNCType) = "AGWPE" Then
                        queTNCEvents.Enqueue("G*** TNC port " & (intCount2 + 1).ToString & " enabled for AGPWE.")
                        intPortsAGWPE = intPortsAGWPE + 1
                    ElseIf UCase(stcTNCProperties.TNCType) = "LANRAVIO32" Then
                        queTNCEvents.Enqueue("G*** TNC port " & (intCount2 + 1).ToString & " enabled for LANRAVIO.")
                        intPortsLANRAVIO = intPortsLANRAVIO + 1
                    Else
                        If UCase(stcTNCProperties.TNCType) <> strNoTNC Then
                            queTNCEvents.Enqueue("G*** TNC port " & (intCount2 + 1).ToString & " enabled.")
                            intPortsPacket = intPortsPacket + 1
                        End If
                    End If
                    If blnEnableVaraFM Then
                        queTNCEvents.Enqueue("G*** Vara FM is enabled.")
                    End If

                    blnSomePortsEnabled = True
                    intErrors = intErrors + 1
                End If
            End If
        Next
        If blnEnableVaraFM Then
            blnSomePortsEnabled = True
            intErrors = intErrors + 1
        End If
        If UCase(stcTNCProperties.TNCType) <> strNoTNC And intErrors = 0 Then
            queTNCEvents.Enqueue("R*** No TNC, AGWPE or LANRAVIO32 ports enabled.")
        Else
            If intPortsAGWPE > 0 Then
                queTNCEvents.Enqueue("G*** " & intPortsAGWPE.ToString & " AGWPE port(s) enabled.")
            End If
            If intPortsLANRAVIO > 0 Then
                queTNCEvents.Enqueue("G*** " & intPortsLANRAVIO.ToString & " LANRAVIO32 port(s) enabled.")
            End If
            If UCase(stcTNCProperties.TNCType) <> strNoTNC And intPortsPacket > 0 Then
                queTNCEvents.Enqueue("G*** " & intPortsPacket.ToString & " Direct TNC port(s) enabled.")
            End If
        End If

        ' The pane is drained here so the summary appears without waiting for the tick.
        ShowTNCEvents()
    End Sub

    Private Sub UpdateStatus()

        Dim intCount As Integer
        ' Example result: "Time: ... UTC -- Connections since 0000 UTC:  Port 1 - 3  Port 2 - 0",
        ' with one entry per configured port.
        Dim strStatus As String = "Time: " & Timestamp() & " UTC -- Connections since 0000 UTC:"


        For intCount = 1 To stcTNCProperties.NumberOfPorts
            strStatus = strStatus & "  Port " & intCount.ToString & " - " & stcPortProperties(intCount - 1).ConnectsDay.ToString
        Next

        lblStatus.Text = strStatus

    End Sub

    ''' <summary>
    ''' Can be called from any thread. Off the UI thread, the call is re-posted with BeginInvoke,
    ''' which does not wait. It is dropped when the handle does not exist yet or the form is being
    ''' disposed.
    ''' </summary>
    Public Sub SetMainMenuBackColor(objColor As Color)
        If Me.IsDisposed OrElse Me.Disposing Then Return
        If Me.InvokeRequired Then
            If Me.IsHandleCreated Then Me.BeginInvoke(DirectCast(
                Sub() SetMainMenuBackColor(objColor), MethodInvoker))
            Return
        End If

        mnuMain.BackColor = objColor
    End Sub

    ''' <summary>
    ''' Uses the same marshalling rules as SetMainMenuBackColor.
    ''' </summary>
    Public Sub SetFileMenuEnabled(blnEnabled As Boolean)
        If Me.IsDisposed OrElse Me.Disposing Then Return
        If Me.InvokeRequired Then
            If Me.IsHandleCreated Then Me.BeginInvoke(DirectCast(
                Sub() SetFileMenuEnabled(blnEnabled), MethodInvoker))
            Return
        End If

        Try
            mnuFile.Enabled = blnEnabled
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Uses a blocking Invoke because the caller needs the answer. Every failure path returns
    ''' False, so a disposed form or a missing handle never reports an empty grid.
    ''' </summary>
    Public Function ConnectionDisplayIsEmpty() As Boolean
        If Me.IsDisposed OrElse Me.Disposing Then Return False
        If Me.InvokeRequired Then
            If Not Me.IsHandleCreated() Then Return False
            Try
                Return CBool(Me.Invoke(New Func(Of Boolean)(Function() As Boolean
                                                                Return ConnectionDisplayIsEmpty()
                                                            End Function)))
            Catch ex As ObjectDisposedException
                Return False
            Catch ex As InvalidOperationException
                Return False
            End Try
        End If

        Try
            Return grdConnections.Rows.Count = 0
        Catch
            Return False
        End Try
    End Function

    Private Sub mnuLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLogs.Click

        Try
            Dim objDialog As New OpenFileDialog

            objDialog.Title = "Select a Log File to View."
            objDialog.InitialDirectory = strLogDirectory
            objDialog.Filter = "Log File(*.log; *.zip)|*.log;*.zip"
            objDialog.RestoreDirectory = True
            objDialog.Multiselect = True

            ' Each chosen log file or zip opens with whatever program Windows associates with it.
            If objDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                For Each strFileName As String In objDialog.FileNames
                    Try
                        Process.Start(strFileName)
                    Catch
                        MsgBox(Err.Description, MsgBoxStyle.Information)
                    End Try
                Next
            End If
        Catch
            WriteException("[Main.mnuView_Click] " & Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' TryLinkToCMS returns the connect time in seconds, and a negative value means failure. A
    ''' result of 1.234 is shown as "1.23". In relay mode the Internet is not tested first.
    ''' </summary>
    Private Sub mnuTestCMSConnection_Click(sender As Object, e As EventArgs) Handles mnuTestCMSConnection.Click

        If IsSOLRITRARelayUsed() Then
            queTCPEvents.Enqueue("G*** Testing connection to SOLRITRA Relay " & stcSiteProperties.SOLRITRARelayAddress & ":8772")
            Dim dblResult As Double = TryLinkToCMS("TryLinkToCMS")
            If dblResult >= 0 Then
                queTCPEvents.Enqueue("G*** SOLRITRA Relay connection was successful.  Connected in " & dblResult.ToString("0.00") & " seconds.")
            Else
                queTCPEvents.Enqueue("R*** Unable to connect to SOLRITRA Relay.")
            End If
        Else
            queTCPEvents.Enqueue("G*** Testing connection to a CMS...")
            If Not objWL2KInterop.TestInternet("TestCMSConnection", True) Then
                queTCPEvents.Enqueue("R*** You do not currently have a connection to the Internet.")
            Else
                Dim dblResult As Double = TryLinkToCMS("TryLinkToCMS")
                If dblResult >= 0 Then
                    If stcSiteProperties.UseTestCMS Then
                        queTCPEvents.Enqueue("G*** Connection to test CMS was successful.  Connected in " & dblResult.ToString("0.00") & " seconds.")
                    Else
                        queTCPEvents.Enqueue("G*** CMS connection was successful.  Connected in " & dblResult.ToString("0.00") & " seconds.")
                    End If
                Else
                    queTCPEvents.Enqueue("R*** Unable to connect to a CMS.")
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Does nothing once blnGotSysopInfo is set, or when there is no Internet. A complete server
    ''' record, with callsign, name, e-mail and grid square all non-empty, sets both flags in memory
    ''' and in the INI. Otherwise it tries the locally saved details, and if those fail it opens the
    ''' RequestSysopInfo window without waiting. That window is kept in objRequestSysopInfo so
    ''' Main_FormClosed can close it.
    ''' </summary>
    Private Sub CheckNeedSysopInfo()
        'Checks if there is sysop info for the program.  Displays a dialog if needed to prompt for it
        If stcSiteProperties.blnGotSysopInfo Then Exit Sub 'We already got it

        If objWL2KInterop.TestInternet("CheckNeedSysopInfo", False) Then 'Can't do anything without Internet
            'Check if we already have it
            Try
                Dim objSysopInfo As WinlinkServiceClasses.SysopRecord = objWL2KInterop.GetSysopInfo(stcSiteProperties.BaseCall, stcSiteProperties.Password)
                If objSysopInfo IsNot Nothing AndAlso (objSysopInfo.Callsign <> "" And objSysopInfo.SysopName <> "" And objSysopInfo.Email <> "" And objSysopInfo.GridSquare <> "") Then
                    stcSiteProperties.blnRegistered = True
                    stcSiteProperties.blnGotSysopInfo = True
                    objINIFile.WriteBoolean("Site Properties", "Registered", True)
                    objINIFile.WriteBoolean("Site Properties", "Got sysop info", True)
                    Exit Sub
                End If
            Catch
            End Try

            If CheckLocalSysopInfo() Then Exit Sub 'Got it from the local settings so seeing as we're connected to the Internet send it 

            objRequestSysopInfo = New RequestSysopInfo
            objRequestSysopInfo.Show()
            objRequestSysopInfo.Refresh()
            objRequestSysopInfo.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the locally saved sysop details are incomplete, leaving the caller to
    ''' prompt the user. Otherwise the fields are passed through CleanArg, uploaded with SysopAdd,
    ''' and both flags are recorded on success.
    ''' </summary>
    Private Function CheckLocalSysopInfo() As Boolean

        Dim strEmail As String = objINIFile.GetString("Site Properties", "Sysop Email", "")
        Dim strSysopURL As String = objINIFile.GetString("Site Properties", "Sysop Web Site", "")
        Dim strSysopName As String = objINIFile.GetString("Site Properties", "Sysop Name", "")
        Dim strAddress1 As String = objINIFile.GetString("Site Properties", "Street Address 1", "")
        Dim strAddress2 As String = objINIFile.GetString("Site Properties", "Street Address 2", "")
        Dim strCity As String = objINIFile.GetString("Site Properties", "City", "")
        Dim strState As String = objINIFile.GetString("Site Properties", "State_Province", "")
        Dim strCountry As String = objINIFile.GetString("Site Properties", "Country", "")
        Dim strPostalCode As String = objINIFile.GetString("Site Properties", "Postal Code", "")
        Dim strPhone As String = objINIFile.GetString("Site Properties", "Phone Number", "")
        Dim strNotes As String = objINIFile.GetString("Site Properties", "Additional Info", "")

        If strSysopName = "" Or strEmail = "" Or strAddress1 = "" And strAddress2 = "" Or strCity = "" Or strState = "" Or strCountry = "" Or strPostalCode = "" Then
            Return False
        End If

        ' Try to upload the sysop info to the CMS
        With stcSiteProperties
            Try
                Dim objSysopInfo As New WinlinkInterop.Enumerations.SysopInfo
                objSysopInfo.Callsign = .BaseCall
                objSysopInfo.City = CleanArg(strCity, False)
                objSysopInfo.Comments = CleanArg(strNotes, False)
                objSysopInfo.Country = CleanArg(strCountry, False)
                objSysopInfo.Email = CleanArg(strEmail, False)
                objSysopInfo.GridSquare = .GridSquare
                objSysopInfo.Phones = CleanArg(.PhoneNo, False)
                objSysopInfo.PostalCode = CleanArg(strPostalCode, False)
                objSysopInfo.State = CleanArg(strState, False)
                objSysopInfo.StreetAddress1 = CleanArg(strAddress1, False)
                objSysopInfo.StreetAddress2 = CleanArg(strAddress2, False)
                objSysopInfo.SysopName = CleanArg(strSysopName, False)
                objSysopInfo.Website = CleanArg(strSysopURL, False)

                Dim strResponse As String = objWL2KInterop.SysopAdd(.BaseCall, .Password, objSysopInfo)
                If strResponse <> "" Then
                    WriteException("[CheckLocalSysopInfo]: " & strResponse, True)
                    Return True
                End If

                .blnRegistered = True
                .blnGotSysopInfo = True
                objINIFile.WriteBoolean("Site Properties", "Registered", True)
                objINIFile.WriteBoolean("Site Properties", "Got sysop info", True)

            Catch
                WriteException("[CheckLocalSysopInfo] Registration exception: " & Err.Description, True)
            End Try

        End With

        Return True

    End Function

    Private Sub mnuOfflineNotification_Click(sender As Object, e As EventArgs) Handles mnuOfflineNotification.Click
        Dim objPopUp As New DialogOfflineNotification
        objPopUp.ShowDialog()
    End Sub

    ''' <summary>
    ''' Follows the same pattern as the other settings menus: refused with active links, the server
    ''' thread is closed, and tmrStartup is re-armed after the dialog so the FM settings are
    ''' reloaded.
    ''' </summary>
    Private Sub mnuVaraFMSettings_Click(sender As Object, e As EventArgs) Handles mnuVaraFMSettings.Click
        If grdConnections.Rows.Count <> 0 Then
            MsgBox("No changes permitted while there are active connections", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        tmrOneSecond.Enabled = False

        queTNCEvents.Enqueue("CLEAR")

        If Not (IsNothing(objPrimaryThread)) Then
            queTNCEvents.Enqueue("G*** Closing Server thread - Please standby...")
            ShowTNCEvents()
            rtfTNCEvents.Refresh()
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        Dim objProp As New VaraFMSetup
        objProp.ShowDialog()
        tmrStartup.Enabled = True
    End Sub

    Private Sub mnuResetAllChannels_Click(sender As Object, e As EventArgs) Handles mnuResetAllChannels.Click
        If stcSiteProperties.BaseCall Is Nothing OrElse stcSiteProperties.BaseCall.Trim() = "" Then
            MessageBox.Show("SOLRITRA Packet cannot reset channel registrations until Site Properties contains a base callsign.",
                        "Channel reset unavailable", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If objWL2KInterop Is Nothing Then
            MessageBox.Show("SOLRITRA Packet cannot reset channel registrations until Winlink services have been initialized.",
                        "Channel reset unavailable", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The purge also removes registrations made by other programs for the same callsign, which
        ' is why the user must confirm.
        If MessageBox.Show("Delete ALL channels registered with Winlink for " & stcSiteProperties.BaseCall &
                       ", and then re-register channels defined in SOLRITRA Packet?" & vbCrLf & vbCrLf &
                       "Note: This removes both HF and packet channels.  If you are running SOLRITRA Trimode, you must restart it to re-register your HF channels.",
                       "Confirm channel reset", MessageBoxButtons.OKCancel, MessageBoxIcon.Question) <> DialogResult.OK Then
            Return
        End If

        Me.Cursor = Cursors.WaitCursor
        queTNCEvents.Enqueue("G*** Deleting all channel registrations for " & stcSiteProperties.BaseCall)
        Application.DoEvents()
        Thread.Sleep(10)

        ' Only a failure to purge the base callsign stops the reset. Results for the SSID and port
        ' callsigns below are not checked.
        Dim strError As String = objWL2KInterop.PurgeAllChannels(stcSiteProperties.BaseCall)
        If strError <> "" Then
            Me.Cursor = Cursors.Default
            MessageBox.Show("Error purging all channels for " & stcSiteProperties.BaseCall & ": " & strError)

            Return
        End If

        ' Clears every SSID form of the base callsign. For "AB1CD" that is "AB1CD-1" through
        ' "AB1CD-15".
        For intSSID As Integer = 1 To 15
            objWL2KInterop.PurgeAllChannels(stcSiteProperties.BaseCall & "-" & intSSID.ToString())
            Thread.Sleep(10)
        Next

        ' Min keeps the index inside the array even when NumberOfPorts is larger than
        ' stcPortProperties.
        For intPort As Integer = 0 To Min(stcTNCProperties.NumberOfPorts, stcPortProperties.Length) - 1
            Try
                If stcPortProperties(intPort).Callsign IsNot Nothing AndAlso stcPortProperties(intPort).Callsign <> "" Then
                    strError = objWL2KInterop.PurgeAllChannels(stcPortProperties(intPort).Callsign)
                End If

            Catch

            End Try
        Next


        Application.DoEvents()
        Thread.Sleep(2000)
        queTNCEvents.Enqueue("G*** Re-registering SOLRITRA Packet channels")
        Application.DoEvents()

        ' Constructing the StatusReport is the only step between the two progress messages. The
        ' object itself is not kept.
        Dim objStatus = New StatusReport
        Application.DoEvents()
        Thread.Sleep(2000)
        Me.Cursor = Cursors.Default
        queTNCEvents.Enqueue("G*** Packet channels have been re-registered")

    End Sub

    ''' <summary>
    ''' Returns the distance actually used. An in-range value is kept. An out-of-range value is
    ''' replaced by defaultDistance if that fits, otherwise by the midpoint. Example: height 273,
    ''' splitter width 4, both panel minimums 25 gives a valid range of 25 to 244, so a saved 300
    ''' becomes 110 when that is the default.
    ''' </summary>
    Public Function ClampSplitterDistance(
    sc As SplitContainer,
    desiredDistance As Integer,
    Optional applyToControl As Boolean = True,
    Optional warningLog As Action(Of String) = Nothing,
    Optional defaultDistance As Integer = -1) As Integer

        If sc Is Nothing Then Throw New ArgumentNullException(NameOf(sc))

        ' A Vertical splitter divides left from right, so the width is the axis it moves along; a
        ' Horizontal one moves along the height.
        Dim containerSizeAlongSplit As Integer =
        If(sc.Orientation = Orientation.Vertical, sc.Width, sc.Height)

        ' Before layout the container can have no size. The value is then returned unchanged and
        ' not applied.
        If containerSizeAlongSplit <= 0 OrElse sc.SplitterWidth <= 0 Then
            If warningLog IsNot Nothing Then
                warningLog(String.Format("[SplitterClamp] '{0}' has no usable size ", sc.Name) +
                           String.Format("(containerSize={0}, splitterWidth={1}). ",
                                         containerSizeAlongSplit, sc.SplitterWidth) +
                           "Clamp skipped.")
            End If
            Return desiredDistance
        End If

        Dim minDist As Integer = sc.Panel1MinSize
        Dim maxDist As Integer = containerSizeAlongSplit - sc.SplitterWidth - sc.Panel2MinSize

        ' A container too small for both panel minimums has no valid distance, so nothing is
        ' applied.
        If maxDist < minDist Then
            If warningLog IsNot Nothing Then
                warningLog(String.Format("[SplitterClamp] '{0}' container too small to satisfy both ", sc.Name) +
                           String.Format("panel minimums (min={0}, max={1}). ", minDist, maxDist) +
                           "Clamp skipped.")
            End If
            Return desiredDistance
        End If

        Dim actualDist As Integer = desiredDistance

        If desiredDistance < minDist OrElse desiredDistance > maxDist Then
            If defaultDistance >= minDist AndAlso defaultDistance <= maxDist Then
                actualDist = defaultDistance
            Else
                ' Midpoint example: range 25 to 244 gives 25 + 219 \ 2 = 134.
                actualDist = minDist + (maxDist - minDist) \ 2
            End If

            If warningLog IsNot Nothing Then
                warningLog.Invoke(String.Format("[SplitterClamp] '{0}' saved distance {1} invalid; ",
                                                sc.Name, desiredDistance) +
                                  String.Format("using {0} ", actualDist) +
                                  String.Format("(valid range {0}–{1})", minDist, maxDist))
            End If
        End If

        If applyToControl Then
            Try
                ' Assigning the distance can still throw InvalidOperationException. The error is
                ' logged and the computed value is returned anyway.
                sc.SplitterDistance = actualDist
            Catch ex As InvalidOperationException
                If warningLog IsNot Nothing Then
                    warningLog.Invoke(String.Format("[SplitterClamp] '{0}' apply failed: {1}", sc.Name, ex.Message))
                End If
            End Try
        End If

        Return actualDist
    End Function

    ''' <summary>
    ''' Recurses through all child controls and re-clamps each SplitContainer's current distance. No
    ''' default is given here, so an out-of-range splitter moves to the midpoint.
    ''' </summary>
    Public Sub ClampAllSplitters(parent As Control, Optional ByVal warningLog As Action(Of String) = Nothing)
        For Each ctrl As Control In parent.Controls
            If TypeOf ctrl Is SplitContainer Then
                Dim sc As SplitContainer = CType(ctrl, SplitContainer)
                ClampSplitterDistance(sc, sc.SplitterDistance, True, warningLog)
            End If
            If ctrl.Controls.Count > 0 Then
                ClampAllSplitters(ctrl, warningLog)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the distance as a fraction of the travel, which is the size along the split minus
    ''' the splitter width. Example: 249 / (531 − 4) ≈ 0.4725. Zero travel gives 0.5.
    ''' </summary>
    Public Function GetSplitterFraction(sc As SplitContainer) As Double
        If sc Is Nothing Then Throw New ArgumentNullException(NameOf(sc))
        Dim travel As Integer = If(sc.Orientation = Orientation.Vertical, sc.Width, sc.Height) _
                                - sc.SplitterWidth
        If travel <= 0 Then Return 0.5 'default half split if not visible yet
        Return sc.SplitterDistance / CDbl(travel)
    End Function

    Public Sub SetSplitterFraction(sc As SplitContainer,
                                   fraction As Double,
                                   Optional warningLog As Action(Of String) = Nothing)
        If sc Is Nothing Then Throw New ArgumentNullException(NameOf(sc))
        fraction = Math.Max(0.0, Math.Min(1.0, fraction))
        Dim travel As Integer = If(sc.Orientation = Orientation.Vertical, sc.Width, sc.Height) _
                                 - sc.SplitterWidth
        ' CInt rounds half to even. Example: 0.5 × 527 = 263.5 becomes 264, which is then clamped
        ' to the valid range.
        Dim desiredPx As Integer = CInt(fraction * travel)

        ClampSplitterDistance(sc, desiredPx, True, warningLog)
    End Sub

    ''' <summary>
    ''' Adapts the exception log to the Action(Of String) that the splitter helpers accept.
    ''' </summary>
    Public Sub SplitterWarningLog(strError As String)
        WriteException(strError, True)
    End Sub


End Class
