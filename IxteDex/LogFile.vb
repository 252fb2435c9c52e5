''' <summary>
''' Appends lines to the terminal's log file.
''' </summary>
Module LogFile

    ' Adds the line to the file, with the time in front when blnTime is set.
    Public Sub WriteString(ByVal strPath As String, ByVal strLine As String, ByVal blnTime As Boolean)
        If blnTime Then strLine = Format(Now, "yyyy/MM/dd HH:mm:ss") & " " & strLine
        My.Computer.FileSystem.WriteAllText(strPath, strLine & vbCrLf, True)
    End Sub

End Module
