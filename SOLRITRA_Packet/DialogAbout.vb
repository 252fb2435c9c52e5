''' <summary>
''' About box that titles itself and shows the product name and version from strProductName and
''' strProductVersion; OK returns DialogResult.OK and closes it.
''' </summary>
Public Class DialogAbout

    Private Sub DialogAbout_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text = "About " & strProductName
        lblProductName.Text = strProductName
        lblVersion.Text = "Version: " & strProductVersion
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
