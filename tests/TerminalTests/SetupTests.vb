' Tests the Setup dialog's TCP entry and its saving, plus a cancelled Setup opened from the
' running terminal. Each bad entry in the rows has no port, port 0, a port above 65535 or a
' non-numeric port. Update must then show a modal message box, which WithModal catches and closes.
' It must leave DialogResult at None with the dialog visible, and change neither the INI address
' nor blnUseTCP. A good entry must give DialogResult OK, with every choice read back by a fresh
' INIFile.
Imports System.Windows.Forms
Imports IxteDex

Public Class SetupTests

    ' Update with a bad "address:port" shows the dialog's message, keeps the dialog open, leaves
    ' the serial port in use and saves nothing.
    <Theory>
    <InlineData("127.0.0.1")>
    <InlineData("127.0.0.1:0")>
    <InlineData("127.0.0.1:65536")>
    <InlineData("127.0.0.1:port")>
    Public Sub BadTcpAddressIsRefused(ByVal strEntry As String)
        UseTestSettings()
        ' This marker would be overwritten by any save, so the final check shows whether the
        ' refused entry wrote anything.
        Globals.objINIFile.WriteString("Properties", "IP Address", "unchanged")
        ' Starting from False lets a wrongful switch to TCP show in the assertion after the dialog
        ' is disposed.
        Globals.blnUseTCP = False
        Using dlgSetup As New Setup()
            dlgSetup.Show()
            dlgSetup.rdoUseTCP.Checked = True
            dlgSetup.txtURL.Text = strEntry
            Dim blnMessage As Boolean
            WithModal(Sub() dlgSetup.btnUpdate.PerformClick(),
                      Sub(frmBox)
                          blnMessage = True
                          frmBox.Close()
                      End Sub)
            Assert.True(blnMessage)
            ' None means the click did not end the dialog, unlike the OK a good entry gives.
            Assert.Equal(DialogResult.None, dlgSetup.DialogResult)
            Assert.True(dlgSetup.Visible)
        End Using
        Assert.Equal("unchanged", Globals.objINIFile.GetString("Properties", "IP Address", ""))
        Assert.False(Globals.blnUseTCP)
    End Sub

    ' A good entry and the other choices are saved to the INI file and read back from it as on the
    ' restart.
    <Fact>
    Public Sub GoodSettingsAreKeptAfterRestart()
        UseTestSettings()
        Using dlgSetup As New Setup()
            dlgSetup.Show()
            dlgSetup.rdoUseTCP.Checked = True
            dlgSetup.txtURL.Text = "127.0.0.1:8123"
            dlgSetup.rdoSendCharacter.Checked = True
            dlgSetup.chkLocalEcho.Checked = True
            dlgSetup.txtWriteTimeout.Text = "2500"
            dlgSetup.btnUpdate.PerformClick()
            Assert.Equal(DialogResult.OK, dlgSetup.DialogResult)
        End Using
        ' The checks below run after the file is deleted, so they read what this object loaded
        ' when it was constructed. No settings file is left for other tests.
        Dim objRestarted As New INIFile(strIniPath)
        File.Delete(strIniPath)
        Assert.True(objRestarted.GetBoolean("Properties", "Use TCP", False))
        Assert.Equal("127.0.0.1", objRestarted.GetString("Properties", "IP Address", ""))
        Assert.Equal(8123, objRestarted.GetInteger("Properties", "IP Port", 0))
        ' The buffer choice is stored as the enum's integer value.
        Assert.Equal(CInt(BufferType.Character), objRestarted.GetInteger("Properties", "Buffer Type", 0))
        Assert.True(objRestarted.GetBoolean("Properties", "Local Echo", False))
        Assert.Equal(2500, objRestarted.GetInteger("Properties", "Write Timeout", 0))
    End Sub

    ' Setup cancelled from the port's menu leaves the window showing what arrives.
    <Fact>
    Public Sub CancelledSetupFromPortMenuKeepsReceiving()
        Dim objListener = NewListener()
        Try
            Dim frmMain As Main = OpenTerminal(PortOf(objListener), BufferType.Line, False)
            Using objFar = objListener.AcceptTcpClient()
                ' Cancel must leave the open connection alone. The later "ok" reaching the display
                ' shows the port is still being read.
                WithModal(Sub() frmMain.mnuPortName.PerformClick(), Sub(dlgSetup) CType(dlgSetup, Setup).btnCancel.PerformClick())
                objFar.GetStream().Write({&H6F, &H6B, &HD}, 0, 3) ' "ok" CR
                Assert.True(WaitFor(Function() frmMain.txtDisplay.Text.Contains("ok")))
            End Using
        Finally
            CloseTerminal(objListener)
        End Try
    End Sub

End Class
