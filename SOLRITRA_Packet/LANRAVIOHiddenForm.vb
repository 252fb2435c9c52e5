Public Class LANRAVIOHiddenForm
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Try

            ' Only the node's registered message is consumed here and never reaches the base
            ' procedure. With no server it is dropped.
            If m.Msg = CInt(LANRAVIOGlobals.LANRAVIOMsg) Then
                'process all windows messages in one location in the server
                If objServer IsNot Nothing Then
                    objServer.ProcessWindowsMessage(m)
                End If
            Else
                MyBase.WndProc(m)
            End If
        Catch
        End Try
    End Sub

    Private Sub LANRAVIOHiddenForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        '------------------------------------------------------------------------
        '   Load the main form handle information into global variables.        
        '------------------------------------------------------------------------
        LANRAVIOGlobals.LANRAVIOWindowHandle = Me.Handle
    End Sub
End Class
