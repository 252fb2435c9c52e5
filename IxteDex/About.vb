''' <summary>
''' Shows the program's name and version; OK closes it.
''' </summary>
Public Class About

    Private Sub About_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblProduct.Text = Application.ProductName
        lblVersion.Text = "Version " & Application.ProductVersion
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
