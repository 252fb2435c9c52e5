' Writes timestamped lines to daily log files in the log directory, with one file per category:
' TNC events, TCP events, exceptions, trace, I/O trace and Vara. Each file name carries the UTC
' date, so a new file starts each UTC day. Every file write is made while holding one shared lock,
' and file errors are swallowed so a logging call does not throw to its caller. Exceptions are
' also queued to syslog, except when the text repeats the previous one. Housekeeping either
' deletes expired .log files or moves week-old ones into a zip archive.
Option Compare Text
Option Explicit On

Imports System.IO
Imports Ionic.Zip
Imports SyslogLib

Public Class Logs

    ''' <summary>
    ''' Shared by all writers so threads appending to the same daily file do not collide; it also
    ''' guards the static exception hold in WriteException.
    ''' </summary>
    Private Shared objLogLock As New Object

    Public Shared Sub WriteTNCEvents(ByVal strText As String)
        SyncLock objLogLock
            Dim strTextToLog As String
            ' Append to file
            strTextToLog = TimestampEx() & " " & strText & vbCrLf
            Try
                ' The path is built by plain concatenation, so strLogDirectory must already end
                ' with a separator; the yyyyMMdd UTC stamp rolls the file over each UTC day, and a
                ' failed append silently drops the entry.
                File.AppendAllText(strLogDirectory & Application.ProductName & " TNC Events " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log", strTextToLog)
            Catch

            End Try
        End SyncLock
    End Sub

    Public Shared Sub WriteTCPEvents(ByVal strText As String)
        SyncLock objLogLock
            Dim strTextToLog As String
            ' Append to file
            strTextToLog = TimestampEx() & " " & strText & vbCrLf
            Try
                File.AppendAllText(strLogDirectory & Application.ProductName & " TCP Events " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log", strTextToLog)
            Catch

            End Try
        End SyncLock
    End Sub

    Public Shared Sub WriteException(ByVal strText As String, Optional blnReportToLog As Boolean = True)
        ' Static local, one per process, holding the last exception text sent to syslog;
        ' consecutive texts A, A, B, A give three syslog entries, not four.
        Static strExceptionHold As String = ""
        SyncLock objLogLock
            Dim strTextToLog As String
            ' Append to file
            strTextToLog = TimestampEx() & " " & Application.ProductName & "|" & Application.ProductVersion & " " & strText & vbCrLf
            Try
                File.AppendAllText(strLogDirectory & Application.ProductName & " Exceptions " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log", strTextToLog)
                ' Syslog queuing happens only after the file append succeeds; if the append
                ' throws, the syslog report is skipped as well.
                If blnReportToLog Then
                    ' Option Compare Text makes this comparison case-insensitive, so texts
                    ' differing only in case count as repeats.
                    If strText = strExceptionHold Then

                    Else
                        strExceptionHold = strText
                        QueueSysLog("Exception: " & strText, SyslogSeverity.Warning)
                    End If
                End If

            Catch

            End Try
        End SyncLock
    End Sub

    Public Shared Sub WriteTracex(ByVal strText As String)
        SyncLock objLogLock
            Dim strTextToLog As String
            'Append to file
            strTextToLog = TimestampEx() & " " & Application.ProductVersion & " " & strText & vbCrLf
            Try
                File.AppendAllText(strLogDirectory & Application.ProductName & " Trace " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log", strTextToLog)
            Catch

            End Try
        End SyncLock
    End Sub

    Public Shared Sub IoTrace(ByVal strHeader As String, ByVal strText As String)
        ' When the flag is off the method does nothing at all.
        If stcSiteProperties.blnDoIoTrace Then

            If strHeader = "" Then
            Else
                strText = strHeader & ": " & strText
            End If
            ' Append to file
            If Not strText.EndsWith(vbCr) Then
                ' I/O trace lines end with a bare CR rather than CrLf.
                strText = strText & vbCr
            End If
            strText = TimestampEx() & " " & strText
            ' Only the file write is locked, since the string building above touches only locals.
            SyncLock objLogLock
                Try
                    File.AppendAllText(strLogDirectory & "IoTrace_Packet " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log", strText)
                Catch

                End Try
            End SyncLock
        End If
    End Sub

    Public Shared Sub VaraLog(ByVal strText As String, Optional blnAddCrLf As Boolean = True)
        If blnVaraLog Then
            SyncLock objLogLock
                ' Append to file
                strText = strText.Trim
                ' Trim strips any existing line ending first, so "abc" & vbCrLf becomes "abc" and
                ' gets CrLf re-added; with blnAddCrLf False the entry has no terminator.
                If blnAddCrLf And Not strText.EndsWith(vbCrLf) Then strText &= vbCrLf
                Try
                    My.Computer.FileSystem.WriteAllText(strLogDirectory & "Vara " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log", TimestampEx() & " " & strText, True)
                Catch
                    '*** Most likely the file is locked by a log viewer, don't report.
                End Try
            End SyncLock
        End If
    End Sub

    Public Shared Sub PurgeOldLogFiles()
        Try
            If Directory.Exists(strLogDirectory) Then ' IF Directory Exists.
                Dim strFileNames() As String = Directory.GetFiles(strLogDirectory)
                Dim strFileName As String
                For Each strFileName In strFileNames
                    Dim dateUpdated As DateTime = File.GetLastWriteTime(strFileName)
                    ' Compares local last-write times against local Now; with LogFilesExpireDays
                    ' at 30, a .log last written 31 days ago is deleted.
                    If dateUpdated < (Now.AddDays(-stcSiteProperties.LogFilesExpireDays)) And strFileName.EndsWith(".log") Then
                        File.Delete(strFileName)
                    End If
                Next

            End If
        Catch ex As Exception
            ' Any failure ends the loop, leaving remaining files for the next call.
            WriteException("[Logs.PurgeOldLogFiles] " & Err.Description)
        End Try
    End Sub

    Public Shared Sub ArchiveOldLogFiles()
        Dim colArchiveFiles As New List(Of String)
        Dim zip As ZipFile
        Try
            If File.Exists(strLogDirectory & Application.ProductName & " LogArchive.zip") Then
                ' Open the existing file.
                Try
                    ' An unreadable archive is renamed to _old, replacing any earlier _old after
                    ' clearing its attributes, and a fresh archive is started.
                    zip = ZipFile.Read(strLogDirectory & Application.ProductName & " LogArchive.zip")
                Catch ex As Exception
                    If File.Exists(strLogDirectory & Application.ProductName & " LogArchive_old.zip") Then
                        File.SetAttributes(strLogDirectory & Application.ProductName & " LogArchive_old.zip", FileAttributes.Normal)
                        File.Delete(strLogDirectory & Application.ProductName & " LogArchive_old.zip")
                    End If
                    File.Move(strLogDirectory & Application.ProductName & " LogArchive.zip", strLogDirectory & Application.ProductName & " LogArchive_old.zip")
                    zip = New ZipFile(strLogDirectory & Application.ProductName & " LogArchive.zip")
                End Try
            Else
                ' Open the new file.
                zip = New ZipFile(strLogDirectory & Application.ProductName & " LogArchive.zip")
            End If
        Catch ex As Exception
            WriteException("[Logs.ArchiveOldLogFiles] " & Err.Description, False)
            ' Return is needed because zip was never assigned.
            Return
        End Try

        Dim ArchiveCount As Integer

        ' Starting from existing entries makes the message report the total: 10 archived plus 3
        ' new gives 13.
        ArchiveCount = zip.Count
        Try
            Dim strFileNames() As String = Directory.GetFiles(strLogDirectory)
            For Each strFileName In strFileNames
                Dim dateUpdated As DateTime = File.GetLastWriteTime(strFileName)
                ' Uses a fixed 7-day threshold, independent of LogFilesExpireDays, and keeps
                ' Debug.log files out.
                If dateUpdated < (Now.AddDays(-7)) And strFileName.EndsWith(".log") AndAlso Not strFileName.EndsWith("Debug.log") Then
                    colArchiveFiles.Add(strFileName)
                    ArchiveCount = ArchiveCount + 1
                End If
            Next
            zip.AddFiles(colArchiveFiles)
            zip.Save()
            ' Originals are deleted only after Save succeeds, so a failed save leaves them in
            ' place.
            For Each strFileName In colArchiveFiles
                File.Delete(strFileName)
            Next
            If colArchiveFiles.Count > 0 Then queTNCEvents.Enqueue("G*** Archive Complete!... " & Application.ProductName & " LogArchive.zip now archives " & ArchiveCount.ToString & " log files.")
        Catch
            WriteException("[Logs.ArchiveOldLogFiles] " & Err.Description, False)
        Finally
            ' Disposed whether or not archiving succeeded.
            zip.Dispose()
        End Try
    End Sub

End Class
