' Drives the terminal's menu items through the TerminalUi helpers. Each test opens the window's
' default instance, against a loopback listener or with only the test settings. It clicks an item
' and checks the effect: display and log emptied, the About box's text, or Exit closing the socket
' and saving the window's Left. CloseTerminal in each Finally closes the window, stops the
' listener and removes settings and log, so the next test starts clean.
Imports System.Windows.Forms
Imports IxteDex

Public Class MenuTests

    <Fact>
    Public Sub ClearDisplayAndClearLog()
        Dim objListener = NewListener()
        Try
            Dim frmMain As Main = OpenTerminal(PortOf(objListener), BufferType.Line, False)
            Using objFar = objListener.AcceptTcpClient()
                objFar.GetStream().Write({&H6F, &H6B, &HD}, 0, 3) ' "ok" CR
                ' Waiting for the text first makes sure the received data has been handled before
                ' the clears run.
                Assert.True(WaitFor(Function() frmMain.txtDisplay.Text.Contains("ok")))
                frmMain.mnuClearDisplay.PerformClick()
                frmMain.mnuClearLog.PerformClick()
                Assert.Equal("", frmMain.txtDisplay.Text)
                Assert.False(File.Exists(Globals.strLog))
            End Using
        Finally
            CloseTerminal(objListener)
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsNameAndVersionAndCloses()
        UseTestSettings()
        Dim frmMain As Main = Global.IxteDex.My.MyProject.Forms.Main
        frmMain.Show()
        Try
            Dim strShown As String = ""
            ' PerformClick blocks in the About box's modal loop while WithModal's timer finds the
            ' box. Clicking OK ends that loop, so the call returns.
            WithModal(Sub() frmMain.mnuAbout.PerformClick(),
                      Sub(frmAbout)
                          strShown = String.Join(" ", frmAbout.Controls.Cast(Of Control)().Select(Function(c) c.Text))
                          CType(frmAbout, About).btnOK.PerformClick()
                      End Sub)
            Assert.Contains("SOLRITRA Simple Terminal", strShown)
            Assert.Contains("Version 1.0.0", strShown)
        Finally
            CloseTerminal()
        End Try
    End Sub

    ' Exit closes the window, which closes the port and keeps the window's place.
    <Fact>
    Public Sub ExitClosesPortAndSavesWindowPlace()
        Dim objListener = NewListener()
        Try
            Dim frmMain As Main = OpenTerminal(PortOf(objListener), BufferType.Line, False)
            Using objFar = objListener.AcceptTcpClient()
                frmMain.Left = 123
                frmMain.mnuExit.PerformClick()
                Assert.True(frmMain.IsDisposed)
                objFar.ReceiveTimeout = 2000
                ' A zero-byte read within the two-second timeout means the terminal closed its end
                ' of the connection.
                Assert.Equal(0, objFar.GetStream().Read(New Byte(0) {}, 0, 1))
                ' A new INIFile reads the file itself, so the Left must have been written when the
                ' window closed.
                Assert.Equal(123, New INIFile(strIniPath).GetInteger("Main", "Left", 0))
            End Using
        Finally
            CloseTerminal(objListener)
        End Try
    End Sub

End Class
