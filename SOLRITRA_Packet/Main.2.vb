' Runs the main window of a packet-radio gateway to the Winlink system. Main_Load reads settings,
' places the window and arms tmrStartup. Its tick validates the account, loads TNC and port
' properties, optionally launches a KISS modem program and then arms tmrOneSecond. Each one-second
' tick drains the shared TCP and TNC event queues into the two coloured text boxes, applies queued
' connection changes to the grid, handles hourly log upkeep, tests the Internet, sends watch pings
' and recreates PrimaryThread when it is missing. Configuration menus stop the timer, close
' PrimaryThread, show a dialog and re-arm tmrStartup so startup reruns, and Option Compare Text
' makes every = and <> string comparison here case-insensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.Win32
Imports nsoftware.IPworks
Imports WinlinkInterop.Enumerations
Imports WinlinkServiceClasses
Imports System
Imports System.Diagnostics

Public Class Main

    Private objTerminal As Terminal
    ''' <summary>
    ''' Server worker object. Handlers that close it only set it to Nothing, and tmrOneSecond_Tick
    ''' creates a new one on its next tick when it finds Nothing.
    ''' </summary>
    Private objPrimaryThread As PrimaryThread
    Private dttLastUpdateCheck As Date
    Private dttLastInternetCheck As Date
    ''' <summary>
    ''' Process ID of the KISS modem program this instance started. It is kept in step with the
    ''' "KISS Modem Process Id" ini value so a later start can find and kill a leftover copy.
    ''' </summary>
    Private intTNCProcessId As Integer = -1 'Not launched
    Private blnLaunchedKISSTNC As Boolean = False 'True if we launched it, false if it was already running
    ''' <summary>
    ''' Set by OnSessionEnding and polled by tmrOneSecond_Tick, which then closes the form from the
    ''' timer tick.
    ''' </summary>
    Private blnSessionEnding As Boolean = False 'Window is shutting down

    Private Sub Main_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        ' Debug output also goes to the console, in addition to the existing listeners.
        Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))

        'Detect if user is requesting a shutdown of the computer/log oof of session, save data if needed.
        AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf OnSessionEnding

        ' Captured up front so the saved window rectangle can be checked against every attached
        ' screen below.
        Dim allScreens As Screen() = Screen.AllScreens   ' Screen.AllScreens
        Dim blnFoundWindowLocation As Boolean = False

        'Get network interfaces and use MAC of the last ethernet adapter to be UniqueID
        Dim arrNetworkInterfaces As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

        ' Each Ethernet match overwrites strUniqueID, so the MAC of the last Ethernet adapter
        ' enumerated wins; with no Ethernet adapter, strUniqueID keeps its prior value. The
        ' upper-cased execution directory is appended later, so two installs on one machine get
        ' different IDs.
        If Not arrNetworkInterfaces Is Nothing Then
            If arrNetworkInterfaces.Length >= 1 Then
                For Each objInterface As Net.NetworkInformation.NetworkInterface In arrNetworkInterfaces
                    If objInterface.NetworkInterfaceType = NetworkInterfaceType.Ethernet Then strUniqueID = objInterface.GetPhysicalAddress.ToString
                Next
            End If
        End If

        ' Shared reference to this form for other modules.
        objMain = Me
        strProductName = Application.ProductName
        strProductVersion = Application.ProductVersion
        Text = " SOLRITRA Packet  " & strProductVersion
        ' A startup path containing "Source" is treated as a development run. Test mode is set,
        ' and the execution directory becomes the fixed install folder under the root of the
        ' Program Files drive instead of the build folder.
        If Application.StartupPath.IndexOf("Source") = -1 Then
            strExecutionDirectory = System.Windows.Forms.Application.StartupPath & "\"
        Else
            blnRunningInTestMode = True
            strExecutionDirectory = System.IO.Path.Combine(System.IO.Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "SOLRITRA\SOLRITRA Packet\")
        End If

        strLogDirectory = strExecutionDirectory & "Logs\"
        ' Example: MAC 001122334455 and directory C:\Prog\ give the unique ID
        ' 001122334455C:\PROG\.
        strUniqueID = strUniqueID & strExecutionDirectory.ToUpper
        lblProgramVersion.Text = "Version: " & strProductVersion

        'Make sure we only instance the shared instance
        If objWL2KInterop Is Nothing Then
            ' The Nothing guard keeps a repeated load from creating a second shared interop
            ' instance.
            objWL2KInterop = New WinlinkInterop.WinlinkInterop("WL2K")
            objWL2KInterop.SetWebServiceKey("YOUR_WEB_SERVICE_KEY")
            objWL2KInterop.SetAccountAccessCode("YOUR_ACCOUNT_ACCESS_CODE")
        End If

        ' Fills stcSiteProperties from the ini; every later step that reads site settings depends
        ' on this call coming first.
        objSOLRITRAPacketProperties.GetSiteProperties(stcSiteProperties)

        ' An empty DNS setting leaves the interop object's DNS configuration untouched.
        If stcSiteProperties.strDNSServer <> "" Then
            queTCPEvents.Enqueue("G*** Using DNS server " & stcSiteProperties.strDNSServer)
            objWL2KInterop.SetDNSServer(stcSiteProperties.strDNSServer)
        End If

        ' When a backup ini was chosen, the program restarts at once so the restored settings are
        ' read from the beginning. Exit Sub returns control if the restart does not end the
        ' process.
        If CheckCorruptedIniFile() Then ' something was wrong with the .ini.  We tried to restore an earlier ini file to fix it.  Restart
            RestartServer()
            Exit Sub 'Should never get this far
        End If

        ' The callsign is sent again in tmrStartup_Tick, after the user may have edited it in the
        ' site dialog.
        objWL2KInterop.SetCallsign(stcSiteProperties.BaseCall)

        ' The saved rectangle is restored only when it lies entirely inside one screen's bounds.
        ' Example: a window saved at Left 2000 with Width 800 fails the Right check on a single
        ' 1920-pixel-wide screen, so the loop finds no match.
        For intCounter As Integer = 0 To allScreens.Length - 1
            If allScreens(intCounter).Bounds.Top <= stcSiteProperties.Top And allScreens(intCounter).Bounds.Bottom >= (stcSiteProperties.Top + stcSiteProperties.Height) And
                allScreens(intCounter).Bounds.Left <= stcSiteProperties.Left And allScreens(intCounter).Bounds.Right >= (stcSiteProperties.Left + stcSiteProperties.Width) Then
                Me.Top = stcSiteProperties.Top
                Me.Left = stcSiteProperties.Left
                Me.Width = stcSiteProperties.Width
                Me.Height = stcSiteProperties.Height
                splPrimary.SplitterDistance = stcSiteProperties.PrimarySplitter
                splSecondary.SplitterDistance = stcSiteProperties.SecondarySplitter
                blnFoundWindowLocation = True
                Exit For
            End If
        Next

        ' Fallback when the saved position fits no screen: size and splitter layout are kept, and
        ' the location is left to Windows.
        If blnFoundWindowLocation = False Then
            Me.Width = stcSiteProperties.Width
            Me.Height = stcSiteProperties.Height
            splPrimary.SplitterDistance = stcSiteProperties.PrimarySplitter
            splSecondary.SplitterDistance = stcSiteProperties.SecondarySplitter
        End If

        ' The Data and Logs folders are created when absent, so later file writes do not hit a
        ' missing directory.
        strDataDirectory = strExecutionDirectory & "Data\"
        If Directory.Exists(strDataDirectory) = False Then
            Directory.CreateDirectory(strDataDirectory)
        End If

        strLogDirectory = strExecutionDirectory & "Logs\"
        If Directory.Exists(strLogDirectory) = False Then
            Directory.CreateDirectory(strLogDirectory)
        End If
        '****************************************************************************
        'Process any new support files
        Try
            ' A support archive beside the executable is processed on any start where it is
            ' present. Any error is logged and startup continues.
            If File.Exists(strExecutionDirectory & "\SOLRITRA Packet Support.zip") Then
                queTCPEvents.Enqueue("G*** Processing support file SOLRITRA Packet Support.zip...")

                'Process the file
                Dim objFileSupport As New FileSupport
                objFileSupport.ProcessSupportFile(strExecutionDirectory & "\SOLRITRA Packet Support.zip")
            End If
        Catch
            WriteException("[Main.Load, Proccess support file] " & Err.Description, True)
        End Try


        '******************************************************************************
        'Check if we need to connect to lanravio
        If stcSiteProperties.UseLANRAVIO32 Then ConnecttoLANRAVIO32()

        ' The heavy startup work runs in tmrStartup_Tick from the message loop after Load returns,
        ' so the window can show its status messages.
        tmrStartup.Enabled = True

    End Sub

#Region "Check for corrupted .ini"

    ''' <summary>
    ''' Treats the ini as damaged only when the base callsign or grid square is blank. Returns True
    ''' only when a backup folder holding files exists, the user closes DialogRestoreIniFile with OK
    ''' and strOldIniFile is non-empty. Any error reading the folder counts as no backup. The actual
    ''' file swap happens later in UseOldIniFile during FormClosed.
    ''' </summary>
    Public Function CheckCorruptedIniFile() As Boolean
        ' Check if we have a valid Callsign/grid in the .ini file.  If not, see is there is an old one to restore from
        ' Return True if we have to restart SOLRITRA Packet

        If stcSiteProperties.BaseCall.Trim <> "" And stcSiteProperties.GridSquare.Trim <> "" Then Return False ' .ini is OK

        ' See if there is an old backup directory
        Try
            If IO.Directory.Exists(strExecutionDirectory & "iniBackup\") Then
                If IO.Directory.GetFiles(strExecutionDirectory & "iniBackup\").Length <> 0 Then
                    ' this is OK
                Else
                    Return False ' No backup files
                End If
            Else
                Return False ' No backup directory
            End If
        Catch
            Return False ' no files, no directory
        End Try

        Dim objDialog As New DialogRestoreIniFile
        If objDialog.ShowDialog = Windows.Forms.DialogResult.OK And strOldIniFile <> "" Then Return True '.ini file was rolled back and we need to restart
        Return False ' something went wrong.  We didn't roll back a file

    End Function

#End Region

#Region "System Shutdown"


    ''' <summary>
    ''' Runs when Windows signals logoff or shutdown. It only logs and sets a flag; the form is
    ''' closed by the next tmrOneSecond tick that sees blnSessionEnding while not already shutting
    ''' down.
    ''' </summary>
    Public Sub OnSessionEnding(ByVal sender As Object, ByVal e As SessionEndingEventArgs)
        ' The OS is shutting down.  Over to you...
        queTCPEvents.Enqueue("*** Window shutdown notification received.")
        blnSessionEnding = True

    End Sub

#End Region

    ''' <summary>
    ''' Enforces a minimum window of 450 by 300 and keeps the status label 40 pixels narrower than
    ''' the form.
    ''' </summary>
    Private Sub Main_Resize(sender As System.Object, e As System.EventArgs) Handles MyBase.Resize
        If Me.Width < 450 Then Me.Width = 450
        If Me.Height < 300 Then Me.Height = 300
        lblStatus.Width = Me.Width - 40
    End Sub

    ''' <summary>
    ''' Row layout is port, stream letter, callsign, formatted start time and remote server in
    ''' columns 0 to 4. RemoveDataGridRow, UpdateConnectedCalls and mnuDisconnect_Click all rely on
    ''' port in column 0 and stream in column 1.
    ''' </summary>
    Private Sub AddDataGridRow(ByVal strPort As String, ByVal strStream As String, ByVal strCallsign As String, ByVal dttTime As Date, ByVal strLocation As String)
        Dim objCurrentRow As New DataGridViewRow

        'create cells for current record
        objCurrentRow.CreateCells(grdConnections)
        With objCurrentRow
            .Cells(0).Value = strPort
            .Cells(1).Value = strStream
            .Cells(2).Value = strCallsign
            .Cells(3).Value = FormatDate(dttTime)
            .Cells(4).Value = strLocation
        End With

        'add new row to grid
        grdConnections.Rows.Add(objCurrentRow)

        ' The sort key is the FormatDate text in column 3, so row order follows the string order
        ' of that format.
        grdConnections.Sort(grdConnections.Columns(3), ComponentModel.ListSortDirection.Ascending)

    End Sub

#Region "Shutdown"

    ''' <summary>
    ''' Saves window geometry, posts the version record, saves site properties, closes the worker
    ''' objects and flushes the ini. The ini-backup swap comes after that final save and flush, so
    ''' the settings just written are the ones moved aside.
    ''' </summary>
    Private Sub Main_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Geometry is saved only in the Normal state; minimized or maximized bounds would restore
        ' a wrong size at the next start.
        If WindowState = FormWindowState.Normal Then
            stcSiteProperties.Top = Top
            stcSiteProperties.Left = Left
            stcSiteProperties.Height = Height
            stcSiteProperties.Width = Width
            stcSiteProperties.PrimarySplitter = splPrimary.SplitterDistance
            stcSiteProperties.SecondarySplitter = splSecondary.SplitterDistance
        End If

        'Post .exe version
        PostVersionRecord(stcSiteProperties.BaseCall, True)

        Try
            objSOLRITRAPacketProperties.UpdateSiteProperties(stcSiteProperties)

            If Not objPrimaryThread Is Nothing Then objPrimaryThread.Close()
            If Not objWL2KInterop Is Nothing Then objWL2KInterop.Close()
            If Not objAutoupdate Is Nothing Then objAutoupdate.Close()
            If Not IsNothing(objRequestSysopInfo) Then objRequestSysopInfo.Close()
        Catch
            WriteException("[FormClosed] Err closing on exit: " & Err.Description, True)
        End Try
        ' Flushed even when closing a worker object raised an error.
        objINIFile.Flush()

        If strOldIniFile <> "" Then UseOldIniFile() ' we didn't have a good .ini file but managed to restore one.  Now save this as the failed file, and use the older file.

        CloseSysLog(5)

    End Sub

#Region "Old .ini Check"
    ''' <summary>
    ''' Moves the current ini aside as "SOLRITRA Packet.iniOld" and copies the backup named in
    ''' strOldIniFile into its place.
    ''' </summary>
    Private Sub UseOldIniFile()
        ' Example: with strOldIniFile naming a file in iniBackup, the current "SOLRITRA
        ' Packet.ini" becomes "SOLRITRA Packet.iniOld", and the backup is copied in under the ini
        ' name.
        Dim strBadFile As String = strExecutionDirectory & "SOLRITRA Packet.iniOld"

        ' First, delete the old place holder if it exists
        If File.Exists(strBadFile) Then
            ' A leftover .iniOld from an earlier swap is removed so the rename below has a free
            ' target. A failed delete is ignored.
            Try
                File.Delete(strBadFile)
            Catch
            End Try
        End If

        Try
            Try
                ' Rename is the Visual Basic file rename, and a failure here is ignored. File.Copy
                ' without overwrite then throws if the current ini is still in place, which sends
                ' control to the outer Catch.
                Rename(strExecutionDirectory & "SOLRITRA Packet.ini", strBadFile) ' get the bad one out of the way
            Catch
            End Try
            File.Copy(strOldIniFile, strExecutionDirectory & "SOLRITRA Packet.ini") ' restore good file 
            ' Cleared so the swap is not repeated.
            strOldIniFile = ""
        Catch
            ' After a failed copy, the set-aside file is renamed back so an ini exists under the
            ' normal name.
            MessageBox.Show("Error restoring old .ini file: " & Err.Description, "Error restoring file")
            Rename(strBadFile, strExecutionDirectory & "SOLRITRA Packet.ini")
        End Try


    End Sub

#End Region


    ''' <summary>
    ''' Runs before FormClosed. Stops the one-second timer so no tick runs during shutdown, sets
    ''' blnShuttingDown, stops the KISS modem only if this instance launched it, and shows a closing
    ''' message in both event boxes.
    ''' </summary>
    Private Sub Main_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        tmrOneSecond.Enabled = False

        blnShuttingDown = True
        objINIFile.Flush()
        
        If e.CloseReason = CloseReason.WindowsShutDown Then blnShuttingDown = True

        queTNCEvents.Enqueue("CLEAR")
        queTNCEvents.Enqueue("G*** Closing - Please standby...")

        ' A modem that was already running when this instance started is left running.
        If blnLaunchedKISSTNC = True And intTNCProcessId <> -1 Then
            StopKISSmodem()
            intTNCProcessId = -1
        End If
        blnLaunchedKISSTNC = False
        ' The stored ID is reset even when nothing was stopped, so the next LoadKISSmodemProgram
        ' finds no process to kill.
        objINIFile.WriteInteger("KISS TNC", "KISS Modem Process Id", -1)

        ' The queues are drained directly here because the timer that normally drains them is
        ' already off.
        ShowTNCEvents()

        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Closing - Please standby...")
        ShowTCPEvents()

        objINIFile.Flush()

    End Sub

#End Region

#Region "Button Events"

    ''' <summary>
    ''' After confirmation, disconnects the first selected row. Cell 0 holds the port as text and is
    ''' converted to Integer on assignment; cell 1 is the stream letter.
    ''' </summary>
    Private Sub mnuDisconnect_Click(sender As System.Object, e As System.EventArgs) Handles mnuDisconnect.Click
        Try
            If grdConnections.RowCount > 0 AndAlso grdConnections.SelectedRows.Count > 0 Then
                If MsgBox("Confirm disconnection of link with " & CStr(grdConnections.SelectedRows(0).Cells(2).Value) & "...", _
                          vbQuestion + vbYesNo) = vbYes Then
                    Dim intPort As Integer = grdConnections.SelectedRows(0).Cells(0).Value
                    Dim strStreamId As String = grdConnections.SelectedRows(0).Cells(1).Value
                    objPrimaryThread.SysopDisconnect(intPort, strStreamId)
                End If
            Else
                MsgBox("No links in progress or no link selected...", MsgBoxStyle.Information)
            End If
        Catch
            MsgBox("Unable to disconnect the link: " & Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub

#End Region

#Region "Menu Events"

    Private Sub mnuFileExit_Click(sender As System.Object, e As System.EventArgs) Handles mnuFileExit.Click
        Close()
    End Sub

    ''' <summary>
    ''' Channel setup is allowed only while the connection grid is empty. The server thread is
    ''' closed, the dialog for the active mode is shown, and tmrStartup is re-armed so startup
    ''' reloads the ports and a new server thread follows.
    ''' </summary>
    Private Sub mnuFilePacketChannels_Click(sender As System.Object, e As System.EventArgs) Handles mnuFilePacketChannels.Click
        If grdConnections.Rows.Count <> 0 Then
            MsgBox("No changes to Packet Channels permitted while there are active connections", msgboxstyle.Exclamation)
            Exit Sub
        End If

        tmrOneSecond.Enabled = False

        ' Keeps NumberOfPorts from exceeding the port array. Example: 2 ports configured but a
        ' 1-element array gives NumberOfPorts 1.
        If stcPortProperties.Length < stcTNCProperties.NumberOfPorts Then stcTNCProperties.NumberOfPorts = stcPortProperties.Length

        queTCPEvents.Enqueue("CLEAR")
        ShowTCPEvents()
        ' Refresh paints the cleared box immediately instead of waiting for the message loop.
        rtfTCPEvents.Refresh()
        queTNCEvents.Enqueue("CLEAR")
        If Not IsNothing(objPrimaryThread) Then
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
            Dim objDialog As New DialogAGWPEPacket
            objDialog.ShowDialog()
        ElseIf stcSiteProperties.UseLANRAVIO32 Then
            Dim objDialog As New DialogLANRAVIO32Packet
            objDialog.ShowDialog()
        Else
            Dim objDialog As New DialogDirectPacket
            objDialog.ShowDialog()
        End If

        mnuFile.Enabled = True

        UpdatePortsEnabled()

        If stcSiteProperties.UseAGWPE Then
            Me.Text = "SOLRITRA Packet  " & strProductVersion & "  AGWPE: " & stcTNCProperties.AGWCallsign
        ElseIf stcSiteProperties.UseLANRAVIO32 Then
            Me.Text = "SOLRITRA Packet  " & strProductVersion & "  LANRAVIO32 Mode"
        Else
            ' The Direct title shows port 1's callsign, plus port 2's when more than one port is
            ' configured. Example: two ports with callsigns A and B give "... A/B".
            If stcTNCProperties.NumberOfPorts = 0 Or stcPortProperties.Length = 0 Then
                Me.Text = "SOLRITRA Packet Direct: (No Ports Available)"
            Else
                Dim strTemp As String = stcPortProperties(0).Callsign

                If stcTNCProperties.NumberOfPorts > 1 Then strTemp = strTemp & "/" & stcPortProperties(1).Callsign
                Me.Text = "SOLRITRA Packet Direct  " & strProductVersion & "  " & strTemp
            End If
        End If

        ' The File menu stays disabled until tmrStartup_Tick reaches the point where it enables it
        ' again.
        mnuFile.Enabled = False
        blnEnableFileMenu = False
        tmrStartup.Enabled = True

    End Sub

    ''' <summary>
    ''' Restarts only when a backup was chosen; the file swap itself happens in UseOldIniFile during
    ''' FormClosed.
    ''' </summary>
    Private Sub mnuFileRestoreSettings_Click(sender As Object, e As System.EventArgs) Handles mnuFileRestoreSettings.Click
        Dim objDialog As New DialogRestoreIniFile
        If objDialog.ShowDialog = Windows.Forms.DialogResult.OK And strOldIniFile <> "" Then RestartServer()
        Exit Sub

    End Sub

    Private Sub mnuHelpAbout_Click(sender As System.Object, e As System.EventArgs) Handles mnuHelpAbout.Click
        Dim objDialog As New DialogAbout
        objDialog.ShowDialog()
    End Sub

    Private Sub mnuHelpContents_Click(sender As Object, e As System.EventArgs) Handles mnuHelpContents.Click
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.TableOfContents)
        Catch
            WriteException("[Main.mnuHelpContents_Click] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a document from the Data folder and opens it with the program Windows
    ''' associates with its extension. Open errors are shown; other errors are logged.
    ''' </summary>
    Private Sub mnuHelpDocumentation_Click(sender As Object, e As System.EventArgs) Handles mnuHelpDocumentation.Click
        Try
            'Display a dialog to allow user to choose the document to view

            Dim o As New OpenFileDialog
            o.Title = "Select a Document to View."
            o.InitialDirectory = strDataDirectory
            o.Filter = "Document Files (*.txt; *.rtf; *.aps; *.doc)|*.txt;*.rtf;*.aps;*.doc"
            o.RestoreDirectory = True

            If o.ShowDialog = DialogResult.OK Then
                Try
                    ' Open the chosen file with its associated program.
                    System.Diagnostics.Process.Start(o.FileName)
                Catch
                    ' If Windows cannot find the file an error will be thrown.     
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try

            End If

        Catch
            WriteException("[Main.mnuDocumentation_Click] " & Err.Description, True)
        End Try 
    End Sub

    Private Sub mnuHelpIndex_Click(sender As Object, e As System.EventArgs) Handles mnuHelpIndex.Click
        Try
            Help.ShowHelp(Me, strExecutionDirectory & "\SOLRITRA Packet.chm", HelpNavigator.Index)
        Catch
            WriteException("[Main.mnuHelpContents_Click] " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' For TNC types other than AGWPE, the timer and server thread are stopped before the terminal
    ''' program is launched. If the terminal exists this form closes; otherwise the server thread
    ''' and timer are brought back.
    ''' </summary>
    Private Sub mnuHelpSimpleTerminal_Click(sender As System.Object, e As System.EventArgs) Handles mnuHelpSimpleTerminal.Click
        If stcTNCProperties.TNCType <> "AGWPE" Then
            tmrOneSecond.Enabled = False
            queTCPEvents.Enqueue("CLEAR")
            ShowTCPEvents()
            queTNCEvents.Enqueue("CLEAR")
            If Not IsNothing(objPrimaryThread) Then
                queTNCEvents.Enqueue("G*** Closing server thread - Please standby...")
                ShowTNCEvents()
                objPrimaryThread.Close()
                objPrimaryThread = Nothing
            End If
        End If
        If My.Computer.FileSystem.FileExists(strExecutionDirectory & "\SOLRITRA Simple Terminal.exe") Then
            ' Shell style 1 opens the terminal in a normal window with focus.
            Call Shell(strExecutionDirectory & "\SOLRITRA Simple Terminal.exe", 1)
            Close()
        Else
            MsgBox("SOLRITRA Simple Terminal.exe not found.", msgboxstyle.Information)
            queTNCEvents.Enqueue("G*** Restarting TNC on port " & stcTNCProperties.SerialPort & ".")
            ' The Nothing check matters for AGWPE, where the thread and timer were never stopped
            ' above.
            If objPrimaryThread Is Nothing Then objPrimaryThread = New PrimaryThread
            tmrOneSecond.Enabled = True
        End If
    End Sub

    Private Sub mnuLogsView_Click(sender As System.Object, e As System.EventArgs)
        Return
    End Sub

    ''' <summary>
    ''' Retests the Winlink servers and reports the CMS found. The menu bar colour is the link
    ''' indicator: Tomato while resetting and LightGreen once linked. It stays Tomato when no CMS is
    ''' found.
    ''' </summary>
    Private Sub mnuResetCMSLink_Click(sender As System.Object, e As System.EventArgs) Handles mnuResetCMSLink.Click
        If grdConnections.Rows.Count <> 0 Then
            MsgBox("The CMS link cannot be reset while there are active connections.", msgboxstyle.Exclamation)
            Exit Sub
        End If

        'Reset the CMS link
        mnuMain.BackColor = Color.Tomato

        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Resetting the CMS link...standby")

        objWL2KInterop.TestServers()

        Dim objCMS As CMSInfo = objWL2KInterop.CMSAvailable(True, 6, "")
        If Not objCMS Is Nothing Then
            queTCPEvents.Enqueue("G*** Linked to " & objCMS.strCMSName)
            mnuMain.BackColor = Color.LightGreen
        Else
            queTCPEvents.Enqueue("R*** No CMS site found")
        End If

    End Sub

#Region "Reset TNC"

    ''' <summary>
    ''' Closing the server thread and re-arming tmrStartup reruns startup, and tmrOneSecond_Tick
    ''' then creates a new PrimaryThread. The menu bar is Tomato until startup sets it back to
    ''' LightGreen.
    ''' </summary>
    Private Sub mnuResetTNC_Click(sender As System.Object, e As System.EventArgs) Handles mnuResetTNC.Click
        If grdConnections.Rows.Count <> 0 Then
            MsgBox("The TNC cannot be reset while there are active connections.", msgboxstyle.Exclamation)
            Exit Sub
        End If

        mnuMain.BackColor = Color.Tomato

        tmrOneSecond.Enabled = False
        mnuFile.Enabled = False
        queTNCEvents.Enqueue("CLEAR")
        If Not IsNothing(objPrimaryThread) Then
            queTNCEvents.Enqueue("G*** Closing server thread...")
            ShowTNCEvents()
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If
        ShowTNCEvents()

        tmrStartup.Enabled = True

    End Sub

#End Region

    Private Sub mnuSiteProperties_Click(sender As System.Object, e As System.EventArgs) Handles mnuSiteProperties.Click
        If grdConnections.Rows.Count <> 0 Then
            MsgBox("No changes to site properties permitted while there are active connections.", msgboxstyle.Exclamation)
            Exit Sub
        End If

        tmrOneSecond.Enabled = False
        queTNCEvents.Enqueue("CLEAR")
        If Not IsNothing(objPrimaryThread) Then
            queTNCEvents.Enqueue("G*** Closing server thread...")
            ShowTNCEvents()
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If
        ShowTNCEvents()

        ' Saved so a mode change can be detected after the dialog closes.
        Dim blnOldAGWPE As Boolean = stcSiteProperties.UseAGWPE
        Dim blnOldLANRAVIO32 As Boolean = stcSiteProperties.UseLANRAVIO32

        Dim objDialog As New DialogSiteProperties
        ' Any dialog result other than Cancel counts as an edit. A change of AGWPE or LANRAVIO32
        ' mode disables every port and saves it, so ports must be re-enabled for the new mode.
        If objDialog.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            'Reload
            If (blnOldAGWPE <> stcSiteProperties.UseAGWPE) Or (blnOldLANRAVIO32 <> stcSiteProperties.UseLANRAVIO32) Then
                ' If changed from AGWPE use or Lanravio32,zap various port properties
                For intPortNumber As Integer = 1 To stcTNCProperties.NumberOfPorts
                    stcPortProperties(intPortNumber - 1).PortEnabled = False
                    objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intPortNumber - 1), intPortNumber)
                Next
            End If
        End If
        ' Switching to or from LANRAVIO32 needs a full process restart. End follows Application.Restart
        ' so the current process stops even if Restart throws.
        If blnOldLANRAVIO32 <> stcSiteProperties.UseLANRAVIO32 Then
            ' TNCType follows the new mode. Turning LANRAVIO32 off while AGWPE is also off keeps
            ' the previous TNCType.
            If stcSiteProperties.UseLANRAVIO32 Then
                stcTNCProperties.TNCType = "LANRAVIO32"
            ElseIf stcSiteProperties.UseAGWPE Then
                stcTNCProperties.TNCType = "AGWPE"
            End If

            objSOLRITRAPacketProperties.UpdateTNCproperties(stcTNCProperties)
            MsgBox("SOLRITRA Packet must restart after switching to or from LANRAVIO32 Mode" & vbCrLf & "Program will now restart")
            Try
                Application.Restart()
            Catch
            End Try
            End
        End If

        mnuFile.Enabled = False
        blnEnableFileMenu = False
        tmrStartup.Enabled = True

    End Sub

#End Region

#Region "Web Data"

    ''' <summary>
    ''' Opens the Winlink home page in the default browser; on failure, the error is shown.
    ''' </summary>
    Private Sub mnuWEBHomePage_Click(sender As System.Object, e As System.EventArgs) Handles mnuWEBHomePage.Click
        Try
            System.Diagnostics.Process.Start("http://www.winlink.org")
        Catch
            MsgBox("Error viewing: http://www.winlink.org" & vbCr & Err.Description, msgboxstyle.Exclamation, "Web Browser Error")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the packet positions map page; on failure, the error is shown.
    ''' </summary>
    Private Sub mnuWEBPacketMap_Click(sender As System.Object, e As System.EventArgs) Handles mnuWEBPacketMap.Click
        Try
            System.Diagnostics.Process.Start("http://www.winlink.org/SOLRITRAPacketPositions")
        Catch
            MsgBox("Error viewing: http://www.winlink.org/SOLRITRAPacketPositions" & vbCr & Err.Description, msgboxstyle.Exclamation, "Web Browser Error")
        End Try

    End Sub

    ''' <summary>
    ''' Opens the packet status page; on failure, the error is shown.
    ''' </summary>
    Private Sub mnuWEBPacketStatus_Click(sender As System.Object, e As System.EventArgs) Handles mnuWEBPacketStatus.Click
        Try
            System.Diagnostics.Process.Start("http://www.winlink.org/RMSpacketStatus")
        Catch
            MsgBox("Error viewing: http://www.winlink.org/RMSpacketStatus" & vbCr & Err.Description, msgboxstyle.Exclamation, "Web Browser Error")
        End Try

    End Sub

#End Region

#Region "Connection"

    ''' <summary>
    ''' Removes rows whose port and stream text both match; under Option Compare Text the match
    ''' ignores case.
    ''' </summary>
    Private Sub RemoveDataGridRow(ByVal strPort As String, ByVal strStream As String)
        For Each objRow As DataGridViewRow In grdConnections.Rows
            If CStr(objRow.Cells(0).Value) = strPort And CStr(objRow.Cells(1).Value) = strStream Then
                'remove this record
                grdConnections.Rows.Remove(objRow)
            End If
        Next
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Drains queTCPEvents into rtfTCPEvents and the TCP log. The first character of each entry
    ''' picks the colour (R red, B blue, G green, P purple, anything else black) and is dropped from
    ''' the display. "CLEAR" empties the box. Example: "G*** Ready." shows "*** Ready." in green.
    ''' </summary>
    Public Sub ShowTCPEvents()

        Dim strEvent As String
        Dim clr As Color
        Dim strDisplay As String

        While queTCPEvents.Count > 0
            strEvent = CStr(queTCPEvents.Dequeue())

            Select Case strEvent(0)
                Case "R"c
                    clr = Color.Red
                Case "B"c
                    clr = Color.Blue
                Case "G"c
                    clr = Color.Green
                Case "P"c
                    clr = Color.Purple
                Case Else
                    clr = Color.Black
            End Select

            Try
                ' "CLEAR" is tested after the colour switch, so it is given a colour that goes
                ' unused. The log receives an empty entry while the box is cleared.
                If strEvent = "CLEAR" Then
                    rtfTCPEvents.Clear()
                    Logs.WriteTCPEvents("")
                ElseIf strEvent <> "" Then
                    strDisplay = strEvent.Substring(1)
                    rtfTCPEvents.SelectionColor = clr
                    ' The selection is moved to the end of the text before the append and
                    ' collapsed to zero length after it, so every entry starts from the end of the
                    ' box.
                    rtfTCPEvents.SelectionStart = rtfTCPEvents.Text.Length
                    rtfTCPEvents.AppendText(strDisplay & ControlChars.NewLine)
                    rtfTCPEvents.SelectionLength = strDisplay.Length + 2
                    rtfTCPEvents.Select()
                    rtfTCPEvents.SelectionLength = 0
                    WriteTCPEvents(strDisplay)
                End If
            Catch
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Uses the same entry format as ShowTCPEvents, with one difference. strLastEvent persists
    ''' across calls, and an entry equal to the previous one ends this drain, leaving later entries
    ''' queued for the next call. Example: the queue "GA","GA","GB" shows GA once and leaves GB for
    ''' the next call.
    ''' </summary>
    Private Sub ShowTNCEvents()

        Dim strEvent As String
        Dim clr As Color
        Dim strDisplay As String
        Static strLastEvent As String

        While queTNCEvents.Count > 0
            strEvent = CStr(queTNCEvents.Dequeue())

            If strLastEvent = strEvent Then Exit While

            strLastEvent = strEvent

            Select Case strEvent(0)
                Case "R"c
                    clr = Color.Red
                Case "B"c
                    clr = Color.Blue
                Case "G"c
                    clr = Color.Green
                Case "P"c
                    clr = Color.Purple
                Case Else
                    clr = Color.Black
            End Select

            Try
                If strEvent = "CLEAR" Then
                    rtfTNCEvents.Clear()
                    WriteTNCEvents("")
                ElseIf strEvent <> "" Then
                    strDisplay = strEvent.Substring(1)
                    rtfTNCEvents.SelectionColor = clr
                    rtfTNCEvents.SelectionStart = rtfTNCEvents.Text.Length
                    rtfTNCEvents.AppendText(strDisplay & ControlChars.NewLine)
                    rtfTNCEvents.SelectionLength = strDisplay.Length + 2
                    rtfTNCEvents.Select()
                    rtfTNCEvents.SelectionLength = 0
                    WriteTNCEvents(strDisplay)
                End If
            Catch
            End Try
        End While
    End Sub

#End Region

    ''' <summary>
    ''' The timer is disabled on entry and re-enabled only at the end, so a slow tick (Internet test
    ''' or watch ping) never overlaps the next one. The early exits for close and restart leave it
    ''' off.
    ''' </summary>
    Private Sub tmrOneSecond_Tick(sender As Object, e As System.EventArgs) Handles tmrOneSecond.Tick

        ' intCurrentHour starts at 0, so the first tick in any hour other than midnight runs the
        ' hourly log and ini-backup step at once.
        Static intCurrentHour As Integer
        ' Starts at 9999, so the first counted tick already passes the 120 threshold and tests the
        ' Internet immediately.
        Static intTimeLastInternetCheck As Integer = 9999

        tmrOneSecond.Enabled = False

        'Check if we need to exit
        If blnSessionEnding And blnShuttingDown = False Then
            Close()
            Exit Sub
        End If


        If intCurrentHour <> Now.Hour Then
            intCurrentHour = Now.Hour
            ' Depending on the site setting, old log files are either archived or purged.
            If stcSiteProperties.ArchiveLogs = True Then
                ArchiveOldLogFiles()
            Else
                PurgeOldLogFiles()
            End If

            objINIFile.CheckBackupIni() ' make sure we have .ini backups once an hour

        End If

        lblUptime.Text = GetUptime()
        UpdateConnectedCalls()
        UpdateStatus()

        ShowTNCEvents()
        ShowTCPEvents()

        Me.Refresh()

        ' An explicit restart request takes effect at once; an autoupdate restart waits until the
        ' connection grid is empty.
        If blnRestartServer Then
            RestartServer()
            Exit Sub
        ElseIf grdConnections.RowCount = 0 AndAlso blnAutoupdateRestart Then
            queTCPEvents.Enqueue("G*** Restarting SOLRITRA Packet due to autoupdate")
            queTNCEvents.Enqueue("G*** Restarting SOLRITRA Packet due to autoupdate")
            RestartServer()
            Exit Sub
        End If

        ' Handlers that close the server thread only set it to Nothing, and this is where a new
        ' one is created.
        If objPrimaryThread Is Nothing Then
            objPrimaryThread = New PrimaryThread
        End If

        'Check for an Internet connection. Because this is somewhat time-exensive, try only every 120 seconds.
        If blnSomePortsEnabled = True Then
            ' With no port enabled, the menu bar is Salmon. With the relay option it turns green
            ' without a test. Otherwise the Internet is tested every 120 ticks, or when
            ' blnForceInternetTest is set: green on success, Salmon on failure.
            If stcSiteProperties.UseSOLRITRARelay = True Then
                mnuMain.BackColor = Color.LightGreen
            Else

                intTimeLastInternetCheck += 1

                If intTimeLastInternetCheck >= 120 Or blnForceInternetTest = True Then
                    intTimeLastInternetCheck = 0
                    blnForceInternetTest = False
                    If objWL2KInterop.TestInternet("tmrOneSecond", False) = False Then
                        If blnDebugWinlinkInterop = True Then 'This sometimes gets a false positive and drops us out to a service we don't need. By debug setting, restrict to when debug checking is on.
                            Dim strErr As String = objWL2KInterop.LastError
                            If strErr <> "" Then WriteException("[tmrOneSecond_Tick] No Internet: " & strErr, True)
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

#Region "Watch Ping"

    ''' <summary>
    ''' Sends a keep-alive to Winlink when offline notification is active, watch hours and emails
    ''' are set, and dttNextWatchPing has passed. A success schedules the next ping 65 minutes
    ''' later. A failed ping schedules 30 minutes, then tries to re-register, moving the next ping
    ''' to 10 minutes if that works or 65 if not. No Internet gives 30 minutes.
    ''' </summary>
    Private Sub DoWatchPing()
        '*********************************************************************
        'Send Watch Ping to WL2K to tell it we're still alive
        '*********************************************************************
        Static intFailedYesterday As Integer = 0
        Static intFailedTwoHoursAgo As Integer = 0

        If blnOfflineNotifyActive = True AndAlso stcSiteProperties.intOfflineWatchHours > 0 _
            AndAlso stcSiteProperties.strOfflineWatchEmails <> "" _
            AndAlso (Date.UtcNow >= dttNextWatchPing) Then

            Dim blnYesterday As Boolean = False
            ' After any failure since the last success, True is passed as the second argument to
            ' HaveInternetConnection; otherwise False is passed.
            If intFailedTwoHoursAgo > 0 Then blnYesterday = True ' Check Internet every other time if we're having a problem
            If objWL2KInterop.HaveInternetConnection("Do watch ping", blnYesterday) Then
                Try
                    Dim strResult As String = objWL2KInterop.WatchPing(stcSiteProperties.BaseCall, OfflineWatchProgram)
                    ' An empty result means success, and intFailedTwoHoursAgo is reset. Any text
                    ' is an error message and adds to the count.
                    If strResult = "" Then
                        WriteTCPEvents("*** Successful WatchPing to tell system we're alive")
                        dttNextWatchPing = Date.UtcNow.AddMinutes(65)
                        intFailedTwoHoursAgo = 0
                        intFailedYesterday = 0
                    Else
                        intFailedTwoHoursAgo += 1 ' count failures
                        WriteException("*** Error # " & intFailedTwoHoursAgo.ToString & " on WatchPing reporting program is alive: " & strResult, True)
                        dttNextWatchPing = Date.UtcNow.AddMinutes(30)

                        ' Try to reregister.  If it doesn't work, whatever...
                        If objWL2KInterop.HaveInternetConnection("Do watch ping reregister", True) Then
                            strResult = SetOfflineWatchInformation("")
                            If strResult = "" Then
                                dttNextWatchPing = Date.UtcNow.AddMinutes(10) ' If we reregistered, do another watchping in 10 minutes
                                intFailedYesterday = 0
                            Else
                                intFailedYesterday += 1 ' Keep count of failures
                                ' Re-registration errors whose text mentions Internet are not
                                ' logged.
                                If strResult.Contains("Internet") = False Then WriteException("*** Error registering program watch: " & strResult, True)
                                dttNextWatchPing = Date.UtcNow.AddMinutes(65)
                            End If
                        End If

                    End If
                Catch
                    WriteException("Exception on WatchPing: " & Err.Description, True)
                End Try
            Else
                intFailedTwoHoursAgo += 1
                WriteException("*** Cannot do WatchPing due to no Internet connection. Error # " & intFailedTwoHoursAgo.ToString, True)
                dttNextWatchPing = Date.UtcNow.AddMinutes(30)
            End If
        End If
    End Sub

#End Region

#Region "Starting and Stopping"


    ''' <summary>
    ''' Stops both timers and closes the server and autoupdate objects. Shows a closing message,
    ''' waits about five seconds, flushes the ini and asks the framework to restart the process. Any
    ''' exception from Application.Restart is ignored.
    ''' </summary>
    Public Sub RestartServer()
        tmrOneSecond.Enabled = False
        tmrStartup.Enabled = False

        If Not objPrimaryThread Is Nothing Then
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        If Not objAutoupdate Is Nothing Then
            objAutoupdate.Close()
            objAutoupdate = Nothing
        End If


        queTNCEvents.Enqueue("CLEAR")
        queTNCEvents.Enqueue("G*** Closing - Please standby...")
        ShowTNCEvents()
        queTCPEvents.Enqueue("CLEAR")
        queTCPEvents.Enqueue("G*** Closing - Please standby...")
        ShowTCPEvents()

        ' During the five-second wait, DoEvents keeps the window painting and responsive between
        ' 100 ms sleeps.
        Dim dttStartTime As Date = Now.AddMilliseconds(5000)

        While dttStartTime >= Now
            Application.DoEvents()
            Thread.Sleep(100)
        End While

        objINIFile.Flush()

        Try
            Application.Restart()
        Catch
        End Try

    End Sub

#End Region

#Region "Software Startup"

    ''' <summary>
    ''' Full startup path, run each time Main_Load or a configuration menu arms tmrStartup. In order
    ''' it kills stale copies, records this process ID, checks for a restart loop and validates the
    ''' account. It then loads TNC and port settings, sets the title, drops any old server thread,
    ''' starts the KISS modem if configured, registers watch pings, creates the autoupdater and
    ''' finally arms tmrOneSecond.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As System.EventArgs) Handles tmrStartup.Tick

        ' Disarmed first because a Forms timer keeps firing; tmrOneSecond stays off until
        ' everything below is loaded.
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
        If stcSiteProperties.UseSOLRITRARelay Then queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to connect to SOLRITRA Relay at " & stcSiteProperties.SOLRITRARelayAddress)
        If stcSiteProperties.UseLANRAVIO32 Then queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to use LANRAVIO.")
        If stcSiteProperties.UseAGWPE Then queTCPEvents.Enqueue("G*** SOLRITRA Packet is configured to use AGWPE.")

        ShowTCPEvents()
        Me.Refresh()

        '*******************************************************************************
        'See if there's an existing copy of this application running, and if so, end it
        '*******************************************************************************
        Dim ProcessID As Integer = Process.GetCurrentProcess.Id
        ' Process ID saved by an earlier run, or 0 when none was saved.
        Dim intTemp As Integer = objINIFile.GetInteger("Main", "Process ID", 0)

        ' A stored ID that differs from this process and still belongs to a process named "SOLRITRA
        ' Packet" is taken to be an earlier copy, and it is killed. The name check keeps a reused
        ' process ID from killing an unrelated program.
        If intTemp <> 0 And intTemp <> ProcessID Then ' If ProcessID is ZERO, the last copy of SOLRITRA Packet didn't exist properly
            ' see if this is a lost process
            Try
                Dim P As Process = Nothing
                Try
                    P = Process.GetProcessById(intTemp)
                Catch
                    P = Nothing
                End Try

                If Not P Is Nothing AndAlso P.ProcessName = "SOLRITRA Packet" Then
                    queTCPEvents.Enqueue("B*** Killing old copy Of SOLRITRA Packet.  Process ID = " & P.Id.ToString)
                    P.Kill()
                    ' A one-second pause gives the killed process time to exit before startup
                    ' continues.
                    Thread.Sleep(1000)
                End If
            Catch
                WriteException("Exception trying to kill old copy of SOLRITRA Packet " & Err.Description, True)
            End Try
        End If

        ' Save this process ID in case we get aborted rudely
        objINIFile.WriteInteger("Main", "Process ID", ProcessID)

        ' Same stale-process check for the Vara FM TNC, matched on the process name VARAFM. The
        ' stored ID is then set to zero whether or not a process was found.
        intTemp = objINIFile.GetInteger("Vara FM TNC", "Process ID", 0)

        If intTemp <> 0 Then
            ' we're not running if it is alive.  See if there's an old process running and kill it
            Try
                Dim P As Process = Nothing
                Try
                    P = Process.GetProcessById(intTemp)
                Catch
                    P = Nothing
                End Try

                If Not P Is Nothing AndAlso P.ProcessName = "VARAFM" Then
                    queTCPEvents.Enqueue("B*** Killing old copy Of VARA FM TNC.  Process ID = " & P.Id.ToString)
                    P.Kill()
                    Thread.Sleep(1000)
                End If
            Catch
                WriteException("Exception trying to kill old copy of VARA FM TNC " & Err.Description, True)
            End Try

            objINIFile.WriteInteger("Vara FM TNC", "Process Id", 0) ' we're not running so the process is zero, even if not zero before
        End If

        ' Flushed so the new process ID is on disk even if startup stops early.
        objINIFile.Flush()

        ' Now, see if SOLRITRA Packet is getting started repeatedly.  That calls for a restart that will fix any problems
        CheckRestartLoop()

        ' Sent again because site properties may have changed since Main_Load.
        objWL2KInterop.SetCallsign(stcSiteProperties.BaseCall)

        If stcSiteProperties.StartMinimized Then
            Me.WindowState = FormWindowState.Minimized
        Else
            Me.WindowState = FormWindowState.Normal
        End If
        '*******************************************************************************
        'Check for a Base Callsign and Password.  If none, run Site Parameters
        '*******************************************************************************
        If stcSiteProperties.BaseCall = "" Then
            ' With no base callsign, the site dialog is forced, and closing it still blank closes
            ' the program. If the AGWPE choice changed, every port is disabled and saved, as in
            ' mnuSiteProperties_Click.
            Dim blnOldAGWPE As Boolean = stcSiteProperties.UseAGWPE
            Dim objDialog As New DialogSiteProperties
            objDialog.ShowDialog()
            If stcSiteProperties.BaseCall = "" Then
                tmrStartup.Stop()
                Close()
                Exit Sub
            ElseIf stcSiteProperties.UseAGWPE <> blnOldAGWPE Then
                ' If changed from AGWPE use,zap various port properties
                For intPortNumber As Integer = 1 To stcTNCProperties.NumberOfPorts
                    stcPortProperties(intPortNumber - 1).PortEnabled = False
                    objSOLRITRAPacketProperties.UpdatePortProperties(stcPortProperties(intPortNumber - 1), intPortNumber)
                Next
            End If
        End If

        If stcSiteProperties.BaseCall <> "" Then
            ' A non-empty account message is only shown, and startup continues.
            Dim strMessage As String = objWL2KInterop.CheckAccountStatus(stcSiteProperties.BaseCall)
            If strMessage <> "" Then MessageBox.Show(strMessage, "Account problem", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Both the password check and gateway access must pass. On failure the user gets one more
        ' try in the site dialog; a blank callsign or a second failure closes the form.
        If CheckCallsignPassword(stcSiteProperties.BaseCall, stcSiteProperties.Password) = False Or CheckGatewayAccess(stcSiteProperties.BaseCall) = False Then
            tmrStartup.Stop()
            MsgBox("The callsign (" & stcSiteProperties.BaseCall & ") and/or password you entered are not correct or not registered in the Winlink system.", vbInformation)
            Dim objDialog As New DialogSiteProperties
            objDialog.ShowDialog()
            If stcSiteProperties.BaseCall = "" Then
                Close()
                Exit Sub
            ElseIf CheckCallsignPassword(stcSiteProperties.BaseCall, stcSiteProperties.Password) = False Or CheckGatewayAccess(stcSiteProperties.BaseCall) = False Then
                ' user gave up or not identified.
                Close()
                Exit Sub
            End If
        End If

        '*******************************************************************************
        'Update Sysop Info table if necessary
        '*******************************************************************************
        CheckNeedSysopInfo()

        '*******************************************************************************
        'Get Radio Parameters
        '*******************************************************************************
        blnEnableVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Enable Vara FM", False)                 ' 6/7/2014
        strVaraProgramFile = objINIFile.GetString("Vara FM TNC", "Vara Program File", "C:\Vara FM\VARAFM.exe")
        blnLaunchVaraFM = objINIFile.GetBoolean("Vara FM TNC", "Launch Vara FM", True)                  ' 11/18/2014
        strVaraSignOn = objINIFile.GetString("Vara FM TNC", "Vara Sign On", "")
        strKISSmodem = objINIFile.GetString("KISS TNC", "KISS Program File", "")
        blnKISSmodemEnable = objINIFile.GetBoolean("KISS TNC", "KISS Program Enable", False)
        intVaraCommandPort = objINIFile.GetInteger("Vara FM TNC", "TCP Port", 8300)                     ' 6/17/2014
        ' Example: command port 8300 gives data port 8301.
        intVaraDataPort = intVaraCommandPort + 1  ' Data Port is always 1 higher.
        strVaraTNCAddress = objINIFile.GetString("Vara FM TNC", "TNC Address", "127.0.0.1")
        strVaraFMBaudRate = objINIFile.GetString("Vara FM TNC", "RF Baud Rate", "1200")                 ' 5/28/2016
        objSOLRITRAPacketProperties.GetTNCProperties(stcTNCProperties)

        ' Sized to the configured port count; with 0 ports, ReDim to -1 yields an empty array.
        ' GetPortProperties takes 1-based port numbers while the array is 0-based, and -1 selects
        ' the separate Vara FM entry.
        ReDim stcPortProperties(stcTNCProperties.NumberOfPorts - 1)
        For intCount As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
            objSOLRITRAPacketProperties.GetPortProperties(stcPortProperties(intCount), 1 + intCount)
        Next
        objSOLRITRAPacketProperties.GetPortProperties(stcVaraPortProperties, -1) ' get the special 'port' for VaraFM

        ' An empty TNC type becomes strNoTNC, so later tests against strNoTNC treat it as no TNC.
        If stcTNCProperties.TNCType = "" Then stcTNCProperties.TNCType = strNoTNC
        If stcSiteProperties.UseAGWPE Then
            Me.Text = "SOLRITRA Packet: " & stcTNCProperties.AGWCallsign
        ElseIf stcSiteProperties.UseLANRAVIO32 Then
            Me.Text = "SOLRITRA Packet: LANRAVIO32 Mode"
        Else
            ' Joins enabled port callsigns with "/" and trims the trailing slash. Example: ports 1
            ' and 3 enabled with callsigns A and B give "A/B"; with no enabled port, only the
            ' version follows the name.
            Dim strTemp As String = ""
            For intNumber As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                If stcPortProperties(intNumber).PortEnabled Then
                    strTemp = strTemp & stcPortProperties(intNumber).Callsign & "/"
                End If
            Next

            If strTemp.EndsWith("/") Then strTemp = strTemp.Substring(0, strTemp.Length - 1)
            Me.Text = "SOLRITRA Packet  " & strProductVersion & "  " & strTemp
        End If

        mnuFile.Enabled = True

        Me.Refresh()
        UpdatePortsEnabled()

        ' Any running server thread is closed, so tmrOneSecond_Tick creates a fresh one after the
        ' settings above are loaded.
        If Not IsNothing(objPrimaryThread) Then
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        mnuHelp.Enabled = True
        mnuLogs.Enabled = True

        ' The KISS modem is launched only when it is enabled, a program path is set and the TNC
        ' type starts with KISS.
        If blnKISSmodemEnable = True And strKISSmodem <> "" And stcTNCProperties.TNCType.StartsWith("KISS") Then LoadKISSmodemProgram()

        'Register with WL2k for watch pings.  Force program and computer names even if we're unable to do the registration
        SetOfflineWatchInformation("")
        objAutoupdate = New Autoupdate ' to check for autoupdates once an hour


        ' Armed last, so the first tick runs with every setting above loaded.
        tmrOneSecond.Enabled = True
        queTCPEvents.Enqueue("G*** Ready.")
        mnuMain.BackColor = Color.LightGreen

    End Sub

#End Region

#Region "Disable / Enable / Reset TNC"

    ''' <summary>
    ''' Kills any modem process left from a previous run, matched by the stored ID and by the
    ''' program's file name without extension (for C:\Modems\modem.exe the process must be named
    ''' modem). It then starts the configured program minimized in its own folder. The new ID is
    ''' written to the ini and blnLaunchedKISSTNC is set, so Main_FormClosing stops the modem on
    ''' exit.
    ''' </summary>
    Public Sub LoadKISSmodemProgram()
        ' See if we already have one running.  if so, kill it

        intTNCProcessId = objINIFile.GetInteger("KISS TNC", "KISS Modem Process Id", -1)

        If intTNCProcessId <> -1 Then
            ' See if it is still running
            Try
                Dim P As Process = Process.GetProcessById(intTNCProcessId)
                If P.ProcessName = Path.GetFileNameWithoutExtension(strKISSmodem) Then
                    P.Kill()
                    Thread.Sleep(500)
                End If
            Catch ex As Exception
                WriteException("/// Exception killing KISS TNC: " & Err.Description, True) 'Application no longer running
            End Try
            ' Reset even when the kill failed, so the same stale ID is not tried again.
            intTNCProcessId = -1 ' KISS TNC removed
            objINIFile.WriteInteger("KISS TNC", "KISS Modem Process Id", intTNCProcessId)
            objINIFile.Flush()
        End If

        queTNCEvents.Enqueue("G*** Launching " & strKISSmodem)
        Try
            intTNCProcessId = -1
            Dim strBaseDirectory As String = Path.GetDirectoryName(strKISSmodem)
            Dim P As New ProcessStartInfo(strKISSmodem)
            ' The working directory is set to the program's folder only when the path contains
            ' one.
            If strBaseDirectory <> "" Then
                P.WorkingDirectory = strBaseDirectory
            End If

            P.WindowStyle = ProcessWindowStyle.Minimized

            'Launch the program
            Dim Process As System.Diagnostics.Process = System.Diagnostics.Process.Start(P)
            ' Process.Start can return Nothing when no new process is started. The ID then stays
            ' -1 and the failure branch below runs.
            If Not Process Is Nothing Then
                intTNCProcessId = Process.Id
            End If
        Catch ex As Exception
            queTNCEvents.Enqueue("R*** Unable to launch " & strKISSmodem & "  " & Err.Description)
            WriteException("Unable to launch " & strKISSmodem & "  " & Err.Description, True)
        End Try

        If intTNCProcessId <= 0 Then
            queTNCEvents.Enqueue("R*** Failure to start " & strKISSmodem)
            MsgBox("Failure to start " & strKISSmodem, MsgBoxStyle.Critical, "Virtual TNC Failure")
            Exit Sub
        Else
            blnLaunchedKISSTNC = True
            objINIFile.WriteInteger("KISS TNC", "KISS Modem Process Id", intTNCProcessId)
            objINIFile.Flush()
            queTNCEvents.Enqueue("G*** Successfully launched soundcard modem")
            ' One-second pause after a successful launch before startup continues.
            Thread.Sleep(1000)
        End If

    End Sub

    ''' <summary>
    ''' Stops the modem only if a process with the saved ID appears in the current process list.
    ''' After Kill it polls HasExited every 100 ms, for at most 151 checks (about 15 seconds), and
    ''' sets intTNCProcessId to -1 only once the process has exited.
    ''' </summary>
    Private Sub StopKISSmodem()
        Dim blnFoundProcess As Boolean
        Dim procTNC() As System.Diagnostics.Process
        Dim intLoop As Integer
        Dim P As Process
        Dim intCount As Integer

        'This will stop a running KISS modem program
        Try
            'Get process
            procTNC = System.Diagnostics.Process.GetProcesses
            For intLoop = 0 To procTNC.Length - 1
                If procTNC(intLoop).Id = intTNCProcessId Then
                    blnFoundProcess = True
                    Exit For
                End If
            Next intLoop

            If blnFoundProcess = True Then
                queTNCEvents.Enqueue("G*** Stopping " & strKISSmodem)
                'Try to stop it
                Try
                    'get the process with the saved id
                    P = System.Diagnostics.Process.GetProcessById(intTNCProcessId)

                    'exit if no instance of the program is running  
                    If P IsNot Nothing Then
                        'call kill the process  
                        P.Kill()

                        'wait for the process to exit
                        intCount = 0
                        Do Until intCount > 15 * 10
                            Thread.Sleep(100)
                            If P.HasExited Then
                                intTNCProcessId = -1
                                Exit Do
                            End If
                            intCount += 1
                        Loop
                    End If
                Catch
                    WriteException("[Stop KISS modem] " & Err.Description, True)
                End Try
            End If
        Catch
            WriteException("[Stop KISS modem 2] " & Err.Description, True)
        End Try

    End Sub

#End Region

#Region "Check Restart Loop"

    ''' <summary>
    ''' Counts starts in the ini value "timestamp|count". Within 12 hours of the recorded first
    ''' start, the count is incremented and the timestamp kept; at 50 or more a message is shown and
    ''' True is returned. A missing or older value restarts at now|1, and a value without exactly
    ''' two parts is left as is. Example: "...|49" within the window becomes 50 with no message; the
    ''' next start sees 50, warns and writes 51.
    ''' </summary>
    Private Function CheckRestartLoop() As Boolean
        ' Check if this is a software loop on restarts.
        ' Count how many times we have started SOLRITRA Packet. If we exceed a threshold, create an alert

        Dim blnCatchRestartLoop As Boolean = False

        Dim strTemp As String = objINIFile.GetString("Main", "Daily starts", "") ' something like '2017/03/01 01:35:28|4' 

        If strTemp = "" Then
            objINIFile.WriteString("Main", "Daily starts", FormatNetTime & "|1") ' First start for today
        Else
            Dim strParts() As String = strTemp.Split("|"c)
            If strParts.Length = 2 Then
                Dim dttStart As Date = ParseNetworkDate(strParts(0), #1/1/1990#, "")
                If (DateTime.UtcNow - dttStart).TotalHours < 12 Then
                    Dim intStarts As Integer = Convert.ToInt32(strParts(1))
                    If intStarts >= 50 Then
                        ' 50 or more starts within 12 hours
                        blnCatchRestartLoop = True
                        MessageBox.Show("SOLRITRA Packet has been started " & intStarts.ToString & " times today." & vbCrLf & vbCrLf &
                                        "Confirm that you want to restart it again.")
                    End If
                    objINIFile.WriteString("Main", "Daily starts", strParts(0) & "|" & (intStarts + 1).ToString)
                Else
                    ' more than 12 hours ago, so restart the counter
                    objINIFile.WriteString("Main", "Daily starts", FormatNetTime & "|1") ' First start for today
                End If
            End If
        End If

        Return blnCatchRestartLoop

    End Function
#End Region

#Region "Status"

    ''' <summary>
    ''' Applies at most one queued DisplayData per call. ConnectionID encodes port times 10 plus a
    ''' stream index, shown as a letter A to J, and a negative sign marks a disconnect. Example: 23
    ''' gives port 2, stream D, and adds or replaces that row; -23 removes row 2/D.
    ''' </summary>
    Private Sub UpdateConnectedCalls()
        Dim objDisplay As New DisplayData
        Dim strPort As String
        Dim strStream As String
        If queMainDisplay.Count() <> 0 Then
            objDisplay = queMainDisplay.Dequeue

            'Set Port and Stream values identifier in the preferred display format
            strPort = CInt(Math.Floor(Math.Abs(objDisplay.ConnectionID) / 10)).ToString
            strStream = "ABCDEFGHIJ".Substring(Math.Abs(objDisplay.ConnectionID) Mod 10, 1)

            'See if there's an existing connection to this Port and Stream           
            For intCount As Integer = 0 To grdConnections.Rows.Count - 1
                If CStr(grdConnections.Rows(intCount).Cells(0).Value) = strPort And CStr(grdConnections.Rows(intCount).Cells(1).Value) = strStream Then
                    If objDisplay.ConnectionID < 0 Then
                        'This disconnects a link
                        RemoveDataGridRow(strPort, strStream)
                        Exit Sub
                    Else
                        ' this could be a new server connection (already assigned a callsign and start time) or
                        ' this could be a CMS callsign
                        RemoveDataGridRow(strPort, strStream) ' ditch the old line, server and cms callsign need to be updated
                        AddDataGridRow(strPort, strStream, objDisplay.Callsign, objDisplay.StartTime, objDisplay.TelnetServer)
                        Exit Sub
                    End If
                End If
            Next

            'This only occurs when a new connection is established (or one with the same port/stream)
            If objDisplay.ConnectionID > 0 Then
                ' Reached only when no row matched, so zero or negative IDs without a row are
                ' ignored.
                AddDataGridRow(strPort, strStream, objDisplay.Callsign, objDisplay.StartTime, objDisplay.TelnetServer)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Recounts enabled ports by TNC type, sets the shared blnSomePortsEnabled flag that
    ''' tmrOneSecond_Tick reads before its Internet test, and reports the counts in the TNC box. An
    ''' enabled Vara FM counts as one more enabled port even when no TNC port is enabled.
    ''' </summary>
    Private Sub UpdatePortsEnabled()
        Dim intNumberEnabled As Integer

        'Add any ports enabled for AGWPE
        Dim intPortsEnabledAGWPE As Integer = 0

        'Add any ports enabled for LANRAVIO
        Dim intPortsEnabledLANRAVIO As Integer = 0

        'Add any ports enabled TNC
        Dim intTNCPorts As Integer = 0

        blnSomePortsEnabled = False

        For intCount As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
            ' The port check is skipped when the port array is shorter than NumberOfPorts.
            If stcPortProperties.Length > stcTNCProperties.NumberOfPorts - 1 Then
                If stcPortProperties(intCount).PortEnabled = True Then
                    If stcTNCProperties.TNCType = "AGWPE" Then
                        queTNCEvents.Enqueue("G*** TNC port " & (intCount + 1).ToString & " enabled for AGPWE.")
                        intPortsEnabledAGWPE += 1
                    ElseIf stcTNCProperties.TNCType = "LANRAVIO32" Then
                        queTNCEvents.Enqueue("G*** TNC port " & (intCount + 1).ToString & " enabled for LANRAVIO.")
                        intPortsEnabledLANRAVIO += 1
                    ElseIf stcTNCProperties.TNCType <> strNoTNC Then
                        queTNCEvents.Enqueue("G*** TNC port " & (intCount + 1).ToString & " enabled.")
                        intTNCPorts += 1
                    End If

                    'Force Vara FM to Port 1.  We only have 1 TNC and 1 RF channel.
                    If blnEnableVaraFM = True Then
                        queTNCEvents.Enqueue("G*** Vara FM is enabled.")
                    End If
                    blnSomePortsEnabled = True
                    intNumberEnabled += 1
                End If
            End If
        Next

        If blnEnableVaraFM = True Then
            blnSomePortsEnabled = True
            intNumberEnabled += 1
        End If

        ' The warning appears only when a TNC type is set and nothing, not even Vara FM, is
        ' enabled; otherwise a count per mode follows.
        If stcTNCProperties.TNCType <> strNoTNC And intNumberEnabled = 0 Then
            queTNCEvents.Enqueue("R*** No TNC, AGWPE or LANRAVIO32 ports enabled.")
        Else
            If intPortsEnabledAGWPE > 0 Then queTNCEvents.Enqueue("G*** " & intPortsEnabledAGWPE.ToString & " AGWPE port(s) enabled.")
            If intPortsEnabledLANRAVIO > 0 Then queTNCEvents.Enqueue("G*** " & intPortsEnabledLANRAVIO.ToString & " LANRAVIO32 port(s) enabled.")
            If stcTNCProperties.TNCType <> strNoTNC And intTNCPorts > 0 Then queTNCEvents.Enqueue("G*** " & intTNCPorts.ToString & " Direct TNC port(s) enabled.")
        End If

        ShowTNCEvents()

    End Sub

    ''' <summary>
    ''' Builds a line such as "Time: ... UTC -- Connections since 0000 UTC:  Port 1 - 3  Port 2 - 0"
    ''' from each port's daily connect count.
    ''' </summary>
    Private Sub UpdateStatus()
        Dim strStatus As String = "Time: " & Timestamp() & " UTC -- Connections since 0000 UTC:"
        For intPortNumber As Integer = 1 To stcTNCProperties.NumberOfPorts
            strStatus = strStatus & "  Port " & intPortNumber.ToString & " - " & stcPortProperties(intPortNumber - 1).ConnectsDay.ToString
        Next
        lblStatus.Text = strStatus
    End Sub

#End Region

#Region "Logs"
    ''' <summary>
    ''' Opens one or more chosen .log or .zip files from the Logs folder with their associated
    ''' programs. The open error for each file is shown separately.
    ''' </summary>
    Private Sub mnuLogs_Click(sender As System.Object, e As System.EventArgs) Handles mnuLogs.Click
        Try
            'Display a dialog to allow user to choose the Log file to view

            Dim o As New OpenFileDialog
            o.Title = "Select a Log File to View."
            o.InitialDirectory = strLogDirectory
            o.Filter = "Log File(*.log; *.zip)|*.log;*.zip"
            o.RestoreDirectory = True
            o.Multiselect = True

            If o.ShowDialog = DialogResult.OK Then
                For Each strFile As String In o.FileNames
                    Try
                        ' Open the chosen file with its associated program.
                        System.Diagnostics.Process.Start(strFile)
                    Catch
                        ' If Windows cannot find the file an error will be thrown.     
                        MsgBox(Err.Description, MsgBoxStyle.Information)
                    End Try
                Next

            End If

        Catch
            WriteException("[Main.mnuView_Click] " & Err.Description, True)
        End Try
    End Sub


#End Region

#Region "CMS Connection Test"

    ''' <summary>
    ''' Relay mode tests the link to the relay address on port 8772 without an Internet check;
    ''' otherwise the Internet is tested first. TryLinkToCMS returns the connect time in seconds,
    ''' and a negative value is treated as failure. Example: 1.234 is reported as 1.23 seconds.
    ''' </summary>
    Private Sub mnuTestCMSConnection_Click(sender As System.Object, e As System.EventArgs) Handles mnuTestCMSConnection.Click
        If IsSOLRITRARelayUsed() Then
            queTCPEvents.Enqueue("G*** Testing connection to SOLRITRA Relay " & stcSiteProperties.SOLRITRARelayAddress & ":8772")
            Dim dblTime As Double = TryLinkToCMS("TryLinkToCMS")
            If dblTime >= 0 Then
                queTCPEvents.Enqueue("G*** SOLRITRA Relay connection was successful.  Connected in " & dblTime.ToString("0.00") & " seconds.")

            Else
                queTCPEvents.Enqueue("R*** Unable to connect to SOLRITRA Relay.")

            End If
        Else
            queTCPEvents.Enqueue("G*** Testing connection to a CMS...")
            If objWL2KInterop.TestInternet("TestCMSConnection", True) = False Then
                queTCPEvents.Enqueue("R*** You do not currently have a connection to the Internet.")
            Else
                Dim dblTime As Double = TryLinkToCMS("TryLinkToCMS") ' This directly connects, rather than calling on the program main thread
                If dblTime >= 0 Then
                    queTCPEvents.Enqueue("G*** CMS connection was successful.  Connected in " & dblTime.ToString("0.00") & " seconds.")
                Else
                    queTCPEvents.Enqueue("R*** Unable to connect to a CMS.")
                End If
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Does nothing once sysop info is recorded, or when there is no Internet. A server record with
    ''' callsign, name, email and grid all filled marks the site registered, in memory and in the
    ''' ini. Otherwise CheckLocalSysopInfo uploads the ini's details; only when those are incomplete
    ''' is the RequestSysopInfo window opened, without blocking startup.
    ''' </summary>
    Private Sub CheckNeedSysopInfo()
        ' See if we've already uploaded a full set of sysop info to the Winlink system.  If not, see if we can do so now.
        ' If we can't get to the Internet, pop up the notice to try to get that info at user convenience (see the DIalogCheckForSysopinfo sub)

        If stcSiteProperties.blnGotSysopInfo = False Then
            'see if we can retrieve it from the Winlink server
            If objWL2KInterop.TestInternet("CheckNeedSysopInfo", False) = True Then

                ' Any exception in the server lookup falls through to the local details below.
                Try
                    Dim objSysop As SysopRecord = objWL2KInterop.GetSysopInfo(stcSiteProperties.BaseCall, stcSiteProperties.Password)
                    If Not objSysop Is Nothing Then
                        If objSysop.Callsign <> "" And objSysop.SysopName <> "" And objSysop.Email <> "" And objSysop.GridSquare <> "" Then
                            stcSiteProperties.blnRegistered = True
                            stcSiteProperties.blnGotSysopInfo = True
                            objINIFile.WriteBoolean("Site Properties", "Registered", True)
                            objINIFile.WriteBoolean("Site Properties", "Got sysop info", True)
                            Exit Sub
                        End If
                    End If
                Catch
                End Try


                ' We didn't get it online.  Use local info from our .ini
                If CheckLocalSysopInfo() = False Then

                    objRequestSysopInfo = New RequestSysopInfo
                    objRequestSysopInfo.Show()
                    objRequestSysopInfo.Refresh()
                    objRequestSysopInfo.Focus()

                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns False only when the local details lack a sysop name, an email, both street lines,
    ''' the city, state, country or postal code. With complete details it uploads them through
    ''' SysopAdd and returns True whether or not the upload succeeded; only a success sets the
    ''' registered flags. Phones come from stcSiteProperties.PhoneNo, and each text value passes
    ''' through CleanArg.
    ''' </summary>
    Private Function CheckLocalSysopInfo() As Boolean
        'See if this info is available on the computer, and if so, put it in the WL2K table
        Dim strEmail As String = objINIFile.GetString("Site Properties", "Sysop Email", "")
        Dim strWebSite As String = objINIFile.GetString("Site Properties", "Sysop Web Site", "")
        Dim strSysopName As String = objINIFile.GetString("Site Properties", "Sysop Name", "")
        Dim strStreet1 As String = objINIFile.GetString("Site Properties", "Street Address 1", "")
        Dim strStreet2 As String = objINIFile.GetString("Site Properties", "Street Address 2", "")
        Dim strCity As String = objINIFile.GetString("Site Properties", "City", "")
        Dim strState As String = objINIFile.GetString("Site Properties", "State_Province", "")
        Dim strCountry As String = objINIFile.GetString("Site Properties", "Country", "")
        Dim strPostalCode As String = objINIFile.GetString("Site Properties", "Postal Code", "")
        Dim strPhoneNumber As String = objINIFile.GetString("Site Properties", "Phone Number", "")
        Dim strInfo As String = objINIFile.GetString("Site Properties", "Additional Info", "")

        If strSysopName = "" Or strEmail = "" Or ((strStreet1 = "" And strStreet2 = "") Or strCity = "" Or strState = "" Or strCountry = "" Or strPostalCode = "") Then
            Return False
        End If

        With stcSiteProperties
            Try
                Dim objSysop As New SysopInfo
                objSysop.Callsign = .BaseCall
                objSysop.City = CleanArg(strCity, False)
                objSysop.Comments = CleanArg(strInfo, False)
                objSysop.Country = CleanArg(strCountry, False)
                objSysop.Email = CleanArg(strEmail, False)
                objSysop.GridSquare = .GridSquare
                objSysop.Phones = CleanArg(stcSiteProperties.PhoneNo, False)
                objSysop.PostalCode = CleanArg(strPostalCode, False)
                objSysop.State = CleanArg(strState, False)
                objSysop.StreetAddress1 = CleanArg(strStreet1, False)
                objSysop.StreetAddress2 = CleanArg(strStreet2, False)
                objSysop.SysopName = CleanArg(strSysopName, False)
                objSysop.Website = CleanArg(strWebSite, False)
                Dim strResult As String = objWL2KInterop.SysopAdd(.BaseCall, .Password, objSysop)
                If strResult <> "" Then
                    WriteException("[CheckLocalSysopInfo]: " & strResult, True)
                    Return True 'We had a local copy but couldn't update it.
                Else
                    .blnRegistered = True
                    .blnGotSysopInfo = True
                    objINIFile.WriteBoolean("Site Properties", "Registered", True)
                    objINIFile.WriteBoolean("Site Properties", "Got sysop info", True)
                End If
            Catch
                WriteException("[CheckLocalSysopInfo] Registration exception: " & Err.Description, True)
            End Try

            Return True

        End With

    End Function

    Private Sub mnuOfflineNotification_Click(sender As System.Object, e As System.EventArgs) Handles mnuOfflineNotification.Click
        Dim objDialog As New DialogOfflineNotification
        objDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Follows the pattern of the other configuration menus: it refuses while connections are
    ''' active, stops the timer and server thread, shows VaraFMSetup, then re-arms tmrStartup so the
    ''' settings are reloaded.
    ''' </summary>
    Private Sub mnuVaraFMSettings_Click(sender As System.Object, e As System.EventArgs) Handles mnuVaraFMSettings.Click
        If grdConnections.Rows.Count <> 0 Then
            MsgBox("No changes permitted while there are active connections", msgboxstyle.Exclamation)
            Exit Sub
        End If

        tmrOneSecond.Enabled = False
        queTNCEvents.Enqueue("CLEAR")
        If Not IsNothing(objPrimaryThread) Then
            queTNCEvents.Enqueue("G*** Closing Server thread - Please standby...")
            ShowTNCEvents()
            rtfTNCEvents.Refresh()
            objPrimaryThread.Close()
            objPrimaryThread = Nothing
        End If

        Dim objDialog As New VaraFMSetup
        objDialog.ShowDialog()


        tmrStartup.Enabled = True


    End Sub

#Region "Reset all channels"

    ''' <summary>
    ''' After confirmation, purges the channels for the base call, then for SSIDs -1 to -15 and for
    ''' each port callsign. Only a failure on the base call stops the reset; the other purge results
    ''' are ignored. Example: base call X also purges X-1 through X-15.
    ''' </summary>
    Private Sub mnuResetAllChannels_Click(sender As System.Object, e As System.EventArgs) Handles mnuResetAllChannels.Click
        If MessageBox.Show("Delete ALL channels registered with Winlink for " & stcSiteProperties.BaseCall & ", and then re-register channels defined in SOLRITRA Packet?" &
                vbCrLf & vbCrLf & "Note: This removes both HF and packet channels.  If you are running SOLRITRA Trimode, you must restart it to re-register your HF channels.",
                "Confirm channel reset",
                MessageBoxButtons.OKCancel,
                MessageBoxIcon.Question) = Windows.Forms.DialogResult.OK Then
            Me.Cursor = Cursors.WaitCursor
            queTNCEvents.Enqueue("G*** Deleting all channel registrations for " & stcSiteProperties.BaseCall)
            ' DoEvents lets the wait cursor take effect and pending window messages run before the
            ' blocking purge calls.
            Application.DoEvents()
            System.Threading.Thread.Sleep(10)
            Dim strError As String = objWL2KInterop.PurgeAllChannels(stcSiteProperties.BaseCall)
            If strError <> "" Then
                Me.Cursor = Cursors.Default
                MessageBox.Show("Error purging all channels for " & stcSiteProperties.BaseCall & ": " & strError)
                Exit Sub

            End If

            For intSSID = 1 To 15
                objWL2KInterop.PurgeAllChannels(stcSiteProperties.BaseCall & "-" & intSSID.ToString)
                System.Threading.Thread.Sleep(10)
            Next

            For intPort As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                ' Ports with an empty or missing callsign are skipped.
                If Not (stcPortProperties(intPort).Callsign Is Nothing) AndAlso stcPortProperties(intPort).Callsign <> "" Then
                    strError = objWL2KInterop.PurgeAllChannels(stcPortProperties(intPort).Callsign)
                End If
            Next

            Application.DoEvents()
            System.Threading.Thread.Sleep(2000)

            queTNCEvents.Enqueue("G*** Re-registering SOLRITRA Packet channels")
            Application.DoEvents()
            ' A new StatusReport is constructed and not kept. After a two-second pause, the queue
            ' reports the channels as re-registered.
            Dim objStatusReport As New StatusReport

            Application.DoEvents()
            System.Threading.Thread.Sleep(2000)
            Me.Cursor = Cursors.Default
            queTNCEvents.Enqueue("G*** Packet channels have been re-registered")
        End If


    End Sub

#End Region

End Class
