Public Class DialogRestoreIniFile
    Private strRestoreDates As List(Of String)
    ''' <summary>
    ''' Keys are fixed-width "yyyy-MM-dd HH:mm:ss" strings, so sorted key order is time order.
    ''' </summary>
    Private dicIniFiles As New SortedDictionary(Of String, String)     'Date, file name

    Private Sub DialogRestoreIniFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetupRestoreIniList()

    End Sub

    Private Sub btnRestore_Click(sender As Object, e As EventArgs) Handles btnRestore.Click
        Dim strDate As String = cmbRestoreIni.Text.Trim

        If dicIniFiles.ContainsKey(strDate) Then
            If MessageBox.Show("Restore .ini file to " & strDate & "?", "Confirm .ini restore", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                MessageBox.Show("Winlink Express will now restart with the old .ini file in effect after the restart.", "Winlink Express Restart")
                ' Only the chosen backup's full path is recorded; this dialog does not copy the
                ' file.
                strOldIniFile = dicIniFiles.Item(strDate)
                DialogResult = DialogResult.OK
                Me.Close()
            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    Private Sub SetupRestoreIniList()
        Dim strDates As New List(Of String)

        dicIniFiles = SetupIniRestoreDates()
        cmbRestoreIni.Items.Clear()

        For Each kvp As KeyValuePair(Of String, String) In dicIniFiles
            strDates.Add(kvp.Key)
        Next
        ' Newest first, so it becomes the default choice.
        strDates.Reverse()      'List with newest date first
        For Each strDate As String In strDates
            cmbRestoreIni.Items.Add(strDate)
        Next
        ' With no backups nothing is selected, and Restore then does nothing because the empty key
        ' is not found.
        If cmbRestoreIni.Items.Count > 0 Then cmbRestoreIni.Text = cmbRestoreIni.Items(0).ToString

    End Sub

    Private Function SetupIniRestoreDates() As SortedDictionary(Of String, String)
        'Setup the directory with all of the saved .ini files.  These should all have a file name of "SOLRITRA Packet_yyyyMMddHHmmss.ini"  
        'Returns a dictionary with the date followed as a key, and the name of the .ini file as the item.

        Dim dicDates As New SortedDictionary(Of String, String)    'Date format, file name
        Dim strDates As String()
        Dim intIndex As Integer
        Dim strTemp As String

        Try
            strTemp = strExecutionDirectory & "iniBackup\"
            If IO.Directory.Exists(strTemp) Then
                strDates = IO.Directory.GetFiles(strTemp)

                For Each strFile As String In strDates
                    intIndex = strFile.IndexOf("SOLRITRA Packet_")
                    ' Index 0 cannot match because GetFiles returns full paths with the folder in
                    ' front.
                    If intIndex > 0 And strFile.EndsWith(".ini") Then
                        ' 16 is the length of "SOLRITRA Packet_". A shorter name makes Substring throw,
                        ' and the empty Catch ends the scan with the dates found so far.
                        strTemp = strFile.Substring(intIndex + 16, 14)  'Get the strTemp date string "SOLRITRA Packet_yyyyMMddHHmmss.ini"
                        ' The backslashes make "-" and ":" literal rather than culture separators.
                        strTemp = Format(ParseNetworkDate(strTemp, #1/1/1990#, ""), "yyyy\-MM\-dd HH\:mm\:ss")
                        If Not dicDates.ContainsKey(strTemp) Then dicDates.Add(strTemp, strFile)
                    End If
                Next
            End If

        Catch ex As Exception

        End Try

        Return dicDates
    End Function


End Class
