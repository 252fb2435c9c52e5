Imports System.IO
Imports System.Threading

''' <summary>
''' Checks for a newer version of the program at the update source, once at startup and then
''' every hour, and installs it into the program's folder. The source is a folder named by the
''' "Autoupdate Source" key of the [Main] section; with none set nothing is checked. It holds the
''' new program's files and "Autoupdate.txt", whose first line is the version and whose second
''' line, "test", marks a field-test version. Once an update is in place blnAutoupdateRestart is
''' set, and Main restarts the program when no link is up.
''' </summary>
Public Class Autoupdate
    Private objTimer As Timer
    Private objUpdateLock As New Object

    Public Sub New()
        objTimer = New Timer(AddressOf PerformAutoupdate, Nothing, 0, 3600000)
    End Sub

    Public Sub Close()
        objTimer.Dispose()
    End Sub

    Private Sub PerformAutoupdate(ByVal objState As Object)
        If Not Monitor.TryEnter(objUpdateLock) Then Exit Sub
        Try
            Dim strSource As String = objINIFile.GetString("Main", "Autoupdate Source", "")
            If strSource = "" Or blnInhibitAutoupdate Or blnAutoupdateRestart Then Exit Sub
            Dim strVersionFile As String = Path.Combine(strSource, "Autoupdate.txt")
            If Not File.Exists(strVersionFile) Then Exit Sub

            Dim strLines() As String = File.ReadAllLines(strVersionFile)
            strNewAUVersion = strLines(0).Trim
            ' A field-test version is taken only by sites that asked for them.
            If strLines.Length > 1 AndAlso strLines(1).Trim = "test" And Not blnAutoupdateTest Then Exit Sub
            If Not blnAutoupdateForce And New Version(strNewAUVersion) <= New Version(strProductVersion) Then Exit Sub

            strAutoupdateStatus = "Downloading version " & strNewAUVersion
            blnDownloadingUpdates = True
            Dim strStaging As String = strExecutionDirectory & "Autoupdate\"
            If Directory.Exists(strStaging) Then Directory.Delete(strStaging, True)
            Directory.CreateDirectory(strStaging)
            For Each strFile As String In Directory.GetFiles(strSource)
                File.Copy(strFile, strStaging & Path.GetFileName(strFile))
            Next
            blnDownloadingUpdates = False
            blnNewUpdateAvailable = True

            ' A running file can be renamed but not overwritten, so each old file is moved aside.
            strAutoupdateStatus = "Installing version " & strNewAUVersion
            For Each strFile As String In Directory.GetFiles(strStaging)
                Dim strTarget As String = strExecutionDirectory & Path.GetFileName(strFile)
                If File.Exists(strTarget & ".old") Then File.Delete(strTarget & ".old")
                If File.Exists(strTarget) Then File.Move(strTarget, strTarget & ".old")
                File.Copy(strFile, strTarget)
            Next
            blnNewUpdateAvailable = False
            strAutoupdateStatus = "Version " & strNewAUVersion & " installed"
            queTCPEvents.Enqueue("G*** Autoupdate: version " & strNewAUVersion & " installed, restarting when no link is up")
            blnAutoupdateRestart = True
        Catch ex As Exception
            blnDownloadingUpdates = False
            strAutoupdateStatus = "Autoupdate failed: " & ex.Message
            WriteException("[Autoupdate.PerformAutoupdate] " & ex.Message)
        Finally
            Monitor.Exit(objUpdateLock)
        End Try
    End Sub
End Class
