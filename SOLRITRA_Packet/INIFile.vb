' The constructor parses the file once into a case-insensitive dictionary of sections, each a
' case-insensitive dictionary of keys, and every later read or write works only on that copy.
' GetInteger and GetBoolean read through GetString, and WriteInteger and WriteBoolean write
' through WriteString, so all access after construction passes the one lock. Each change raises a
' flag that Flush clears after rewriting the whole file. CheckBackupIni in INIFileSystem.vb
' flushes before it copies the file.
Imports System.IO
Imports System.Text

''' <summary>
''' Keeps a program's settings file ("[Section]" headers and "Key=Value" lines) in memory.
''' Reads return the given default for a missing key; writes change the memory copy, and Flush
''' puts it into the file. Both programs use it, so it takes the file's path, and with none it
''' finds "SOLRITRA Packet.ini" beside the executable itself. Calls may come from any thread.
''' </summary>
Public Class INIFile
    Private strFilePath As String
    Private dicSections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private objLock As New Object
    Private blnChanged As Boolean = False

    Public Sub New(Optional ByVal strPath As String = "")
        If strPath = "" Then strPath = Path.Combine(Application.StartupPath, "SOLRITRA Packet.ini")
        ' Backslashes become the platform's separator, so a Windows-style path also opens
        ' elsewhere.
        strFilePath = strPath.Replace("\", Path.DirectorySeparatorChar)
        If Not File.Exists(strFilePath) Then Exit Sub

        Dim dicSection As Dictionary(Of String, String) = Nothing
        For Each strLine As String In File.ReadAllLines(strFilePath)
            strLine = strLine.Trim
            ' Lines ahead of the first header are dropped, and a repeated header adds its keys to
            ' the same section.
            If strLine.StartsWith("[") And strLine.EndsWith("]") Then
                dicSection = Section(strLine.Substring(1, strLine.Length - 2))
            ElseIf dicSection IsNot Nothing And strLine.IndexOf("=") > 0 Then
                Dim intIndex As Integer = strLine.IndexOf("=")
                ' Only the key is trimmed here: "Port = 8772" gives key "Port" and value " 8772",
                ' which GetInteger still parses because Integer.TryParse allows surrounding
                ' spaces. A repeated key keeps its last value.
                dicSection(strLine.Substring(0, intIndex).Trim) = strLine.Substring(intIndex + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates the section when it is missing; it takes no lock, so callers other than the
    ''' constructor must hold objLock.
    ''' </summary>
    Private Function Section(ByVal strSection As String) As Dictionary(Of String, String)
        If Not dicSections.ContainsKey(strSection) Then
            dicSections(strSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        End If
        Return dicSections(strSection)
    End Function

    Public Function GetString(ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        SyncLock objLock
            If dicSections.ContainsKey(strSection) AndAlso dicSections(strSection).ContainsKey(strKey) Then
                Return dicSections(strSection)(strKey)
            End If
            Return strDefault
        End SyncLock
    End Function

    Public Function GetInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefault As Integer) As Integer
        Dim intValue As Integer
        ' A missing key yields "", which fails to parse, so the default is returned; the same
        ' happens for "1.5" or a value beyond Integer range.
        If Integer.TryParse(GetString(strSection, strKey, ""), intValue) Then Return intValue
        Return intDefault
    End Function

    Public Function GetBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnDefault As Boolean) As Boolean
        Dim blnValue As Boolean
        ' Boolean.TryParse takes only True or False, in any case, so "1" or "yes" gives the
        ' default; WriteBoolean writes a form that reads back.
        If Boolean.TryParse(GetString(strSection, strKey, ""), blnValue) Then Return blnValue
        Return blnDefault
    End Function

    Public Sub WriteString(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        SyncLock objLock
            ' Nothing is stored as "", and CR and LF are removed so the value cannot spill onto a
            ' second line when flushed.
            Section(strSection)(strKey) = If(strValue, "").Replace(vbCr, "").Replace(vbLf, "")
            blnChanged = True
        End SyncLock
    End Sub

    Public Sub WriteInteger(ByVal strSection As String, ByVal strKey As String, ByVal intValue As Integer)
        WriteString(strSection, strKey, intValue.ToString)
    End Sub

    Public Sub WriteBoolean(ByVal strSection As String, ByVal strKey As String, ByVal blnValue As Boolean)
        WriteString(strSection, strKey, blnValue.ToString)
    End Sub

    Public Sub DeleteKey(ByVal strSection As String, ByVal strKey As String)
        SyncLock objLock
            ' Removing a key that is not there leaves the flag as it was, so Flush writes nothing
            ' for it.
            If dicSections.ContainsKey(strSection) AndAlso dicSections(strSection).Remove(strKey) Then blnChanged = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the settings to the file when anything has changed since the last write.
    ''' </summary>
    Public Sub Flush()
        SyncLock objLock
            If Not blnChanged Then Exit Sub
            Dim sbdFile As New StringBuilder
            ' The file is rebuilt from memory, so comments and unparsed lines of the original are
            ' not kept, and an empty section is still written as a bare header.
            For Each kvpSection As KeyValuePair(Of String, Dictionary(Of String, String)) In dicSections
                sbdFile.Append("[" & kvpSection.Key & "]" & vbCrLf)
                For Each kvpKey As KeyValuePair(Of String, String) In kvpSection.Value
                    sbdFile.Append(kvpKey.Key & "=" & kvpKey.Value & vbCrLf)
                Next
                sbdFile.Append(vbCrLf)
            Next
            File.WriteAllText(strFilePath, sbdFile.ToString)
            ' Reached only when WriteAllText succeeds, so after a failed write the next Flush
            ' tries again.
            blnChanged = False
        End SyncLock
    End Sub
End Class
