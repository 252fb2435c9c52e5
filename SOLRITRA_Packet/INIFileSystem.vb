Imports System.IO

''' <summary>
''' The main program's own uses of its settings file: sending the sysop record to the web
''' database, and the hourly backups that Restore Settings from ini File lists.
''' </summary>
Partial Public Class INIFile

    ''' <summary>
    ''' Sends the sysop data of stcSiteProperties to the web database, as Main's
    ''' CheckLocalSysopInfo does. False when it could not be sent.
    ''' </summary>
    Public Function SavePropertiesToSystem() As Boolean
        If objWL2KInterop Is Nothing Then Return False
        With stcSiteProperties
            Try
                Dim objSysopInfo As New WinlinkInterop.Enumerations.SysopInfo
                objSysopInfo.Callsign = .BaseCall
                objSysopInfo.City = CleanArg(.City, False)
                objSysopInfo.Comments = CleanArg(.AddlInfo, False)
                objSysopInfo.Country = CleanArg(.Country, False)
                objSysopInfo.Email = CleanArg(.SysopEmail, False)
                objSysopInfo.GridSquare = .GridSquare
                objSysopInfo.Phones = CleanArg(.PhoneNo, False)
                objSysopInfo.PostalCode = CleanArg(.PostalCode, False)
                objSysopInfo.State = CleanArg(.State_Province, False)
                objSysopInfo.StreetAddress1 = CleanArg(.StreetAdd1, False)
                objSysopInfo.StreetAddress2 = CleanArg(.StreetAdd2, False)
                objSysopInfo.SysopName = CleanArg(.SysopName, False)
                objSysopInfo.Website = CleanArg(.SysopWebsite, False)

                Dim strResponse As String = objWL2KInterop.SysopAdd(.BaseCall, .Password, objSysopInfo)
                If strResponse <> "" Then
                    WriteException("[SavePropertiesToSystem]: " & strResponse, True)
                    Return False
                End If
                Return True
            Catch
                WriteException("[SavePropertiesToSystem] exception: " & Err.Description, True)
                Return False
            End Try
        End With
    End Function

    ''' <summary>
    ''' Copies the live file to "iniBackup\SOLRITRA Packet_yyyyMMddHHmmss.ini" beside it, unless
    ''' the newest backup there is less than an hour old.
    ''' </summary>
    Public Sub CheckBackupIni()
        Flush()
        If Not File.Exists(strFilePath) Then Exit Sub
        Dim strBackupDirectory As String = Path.Combine(Path.GetDirectoryName(strFilePath), "iniBackup")
        Dim strName As String = Path.GetFileNameWithoutExtension(strFilePath) & "_"
        Directory.CreateDirectory(strBackupDirectory)
        For Each strFile As String In Directory.GetFiles(strBackupDirectory, strName & "*.ini")
            Dim dttBackup As Date = ParseNetworkDate(Path.GetFileNameWithoutExtension(strFile).Substring(strName.Length), Date.MinValue)
            If dttBackup > DateTime.UtcNow.AddHours(-1) Then Exit Sub
        Next
        File.Copy(strFilePath, Path.Combine(strBackupDirectory, strName & FormatNetworkDate(DateTime.UtcNow) & ".ini"))
    End Sub
End Class
