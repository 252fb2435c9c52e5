' Edits the off-line watch notification settings: the site ID, e-mail list and hours are loaded
' from stcSiteProperties into text boxes, and on update they are validated, written back to
' stcSiteProperties and the INI file, and passed on through SetOfflineWatchInformation. The watch
' program name is captured once at load so the update step can hand over the name that was in
' effect before editing.
Option Compare Text

Public Class DialogOfflineNotification
    Private strOldProgramName As String

    Private Sub DialogOfflineNotification_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        strOldProgramName = OfflineWatchProgram()
        txtNotifySiteID.Text = stcSiteProperties.strOfflineWatchSiteID
        txtNotifyEmail.Text = stcSiteProperties.strOfflineWatchEmails
        txtNotifyHours.Text = stcSiteProperties.intOfflineWatchHours.ToString
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim strProgramName As String = OfflineWatchProgram()
        Dim strEmails As String = CleanEmailList(txtNotifyEmail.Text.Trim)
        Dim intHours As Integer
        Dim strError As String

        Try
            ' Convert.ToInt32 throws on blank or non-numeric text, so an empty hours box is
            ' rejected here rather than treated as zero.
            intHours = Convert.ToInt32(txtNotifyHours.Text.Trim)
        Catch ex As Exception
            MsgBox("Invalid value for Notification Hours")
            txtNotifyHours.Focus()
            Exit Sub
        End Try
        ' One hour is raised to two; zero or negative hours pass through unchanged and skip the
        ' e-mail check.
        If intHours > 0 And intHours < 2 Then intHours = 2
        If intHours > 0 And strEmails = "" Then
            MsgBox("You must specify one or more e-mail addresses for off-line notification messages.")
            txtNotifyEmail.Focus()
            Exit Sub
        End If

        stcSiteProperties.strOfflineWatchSiteID = txtNotifySiteID.Text.Trim
        stcSiteProperties.intOfflineWatchHours = intHours
        stcSiteProperties.strOfflineWatchEmails = strEmails
        objINIFile.WriteString("Site Properties", "Notify SiteID", stcSiteProperties.strOfflineWatchSiteID)
        objINIFile.WriteString("Site Properties", "Notify Email", strEmails)
        objINIFile.WriteInteger("Site Properties", "Notify Hours", intHours)

        ' Settings are already saved before this call, so a reported error does not undo them, and
        ' the dialog still closes.
        strError = SetOfflineWatchInformation(strOldProgramName)
        If strError = "" Then
            If stcSiteProperties.intOfflineWatchHours > 0 And stcSiteProperties.strOfflineWatchEmails <> "" Then
                WriteTCPEvents("*** Enable off-line watch notifications with time of " & stcSiteProperties.intOfflineWatchHours.ToString & " hours.")
            Else
                WriteTCPEvents("*** Disable off-line watch notifications")
            End If
        Else
            MsgBox("Error setting program watch parameters: " & strError)
        End If
        Me.Close()

    End Sub

    Private Function CleanEmailList(strEmails As String) As String
        strEmails = strEmails.Trim.Replace(" ", ",").Replace(";", ",")
        Do While strEmails.Contains(",,")
            strEmails = strEmails.Replace(",,", ",")
        Loop
        Return strEmails
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
