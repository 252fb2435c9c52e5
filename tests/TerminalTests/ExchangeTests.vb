Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports IxteDex

''' <summary>
''' Drives the terminal's window as a user would: settings in the program's INI object, the
''' window's default instance shown, Connect clicked, keys pressed in the keyboard box.
''' </summary>
Friend Module TerminalUi

    ' Pumps the window's messages (its timer reads the port) until the condition holds.
    Public Function WaitFor(ByVal fncCondition As Func(Of Boolean), Optional ByVal intMilliseconds As Integer = 5000) As Boolean
        Dim dttEnd As Date = Now.AddMilliseconds(intMilliseconds)
        Do Until fncCondition()
            If Now > dttEnd Then Return False
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        Return True
    End Function

    ' The settings file of the tests, in place of Config.ini beside the test host.
    Public ReadOnly strIniPath As String = Path.Combine(Path.GetTempPath(), "TerminalTests.ini")

    Public Sub UseTestSettings()
        Globals.objINIFile = New INIFile(strIniPath)
    End Sub

    ' Shows the terminal set for TCP to 127.0.0.1 at the port, and presses Connect.
    Public Function OpenTerminal(ByVal intPort As Integer, ByVal enmBuffer As BufferType, ByVal blnEcho As Boolean) As Main
        UseTestSettings()
        With Globals.objINIFile
            .WriteBoolean("Properties", "Use TCP", True)
            .WriteString("Properties", "IP Address", "127.0.0.1")
            .WriteInteger("Properties", "IP Port", intPort)
            .WriteInteger("Properties", "Buffer Type", enmBuffer)
            .WriteBoolean("Properties", "Local Echo", blnEcho)
        End With
        Dim frmMain As Main = Global.IxteDex.My.MyProject.Forms.Main
        frmMain.Show()
        Assert.True(WaitFor(Function() frmMain.mnuPortName.Text.StartsWith("127.0.0.1:")))
        frmMain.mnuConnect.PerformClick()
        Return frmMain
    End Function

    ' Closes the window and removes its settings and log. The Logs folder beside the test host stays:
    ' the gateway's tests, which may run meanwhile, use it too.
    Public Sub CloseTerminal(Optional ByVal objListener As TcpListener = Nothing)
        For Each frmMain As Main In Application.OpenForms.OfType(Of Main)().ToList()
            frmMain.Close()
        Next
        Global.IxteDex.My.MyProject.Forms.Main = Nothing
        If objListener IsNot Nothing Then objListener.Stop()
        File.Delete(strIniPath)
        Dim strLog As String = Globals.strLog.Replace("\"c, Path.DirectorySeparatorChar)
        File.Delete(strLog)
    End Sub

    ' A key pressed in the box, through the window's own KeyPress handler.
    Public Sub PressKey(ByVal txtBox As TextBox, ByVal chrKey As Char)
        GetType(Control).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(txtBox, {New KeyPressEventArgs(chrKey)})
    End Sub

    ' Reads from the far side until intCount bytes came or a second passed.
    Public Function ReadBytes(ByVal objClient As TcpClient, ByVal intCount As Integer) As Byte()
        Dim bytBuffer(intCount - 1) As Byte
        Dim intRead As Integer
        objClient.ReceiveTimeout = 1000
        Try
            Do While intRead < intCount
                Dim intNew As Integer = objClient.GetStream().Read(bytBuffer, intRead, intCount - intRead)
                If intNew = 0 Then Exit Do
                intRead += intNew
            Loop
        Catch ex As IOException
        End Try
        Return bytBuffer.Take(intRead).ToArray()
    End Function

    ' Runs actShow, which opens a modal dialog, and hands that dialog to actOnDialog once it shows.
    Public Sub WithModal(ByVal actShow As Action, ByVal actOnDialog As Action(Of Form))
        Dim lstBefore As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        Dim tmrLook As New Timer With {.Interval = 100}
        AddHandler tmrLook.Tick, Sub()
                                     Dim frmNew As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) Not lstBefore.Contains(f) AndAlso f.Visible)
                                     If frmNew Is Nothing Then Return
                                     tmrLook.Stop()
                                     actOnDialog(frmNew)
                                 End Sub
        tmrLook.Start()
        Try
            actShow()
        Finally
            tmrLook.Dispose()
        End Try
    End Sub

    Public Function NewListener() As TcpListener
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Return objListener
    End Function

    Public Function PortOf(ByVal objListener As TcpListener) As Integer
        Return CType(objListener.LocalEndpoint, IPEndPoint).Port
    End Function

End Module

Public Class ExchangeTests

    ' Buffer modes 0 Line, 1 Word, 2 Character. Line sends the box with CR on Enter, Word sends the word with its space, Character sends
    ' each key at once; local echo shows what was sent.
    <Theory>
    <InlineData(0, "abc", ChrW(13), "abc" & ChrW(13))>
    <InlineData(1, "abc", " ", "abc ")>
    <InlineData(2, "", "x", "x")>
    Public Sub KeystrokeLeavesAsTheBufferModeSays(ByVal intBuffer As Integer, ByVal strBox As String, ByVal strKey As String, ByVal strSent As String)
        Dim objListener As TcpListener = NewListener()
        Try
            Dim frmMain As Main = OpenTerminal(PortOf(objListener), CType(intBuffer, BufferType), True)
            Using objFar As TcpClient = objListener.AcceptTcpClient()
                frmMain.txtKeyboard.Text = strBox
                PressKey(frmMain.txtKeyboard, strKey(0))
                Assert.Equal(strSent, Encoding.ASCII.GetString(ReadBytes(objFar, strSent.Length)))
                Assert.Contains(strSent.Trim(), frmMain.txtDisplay.Text)
            End Using
        Finally
            CloseTerminal(objListener)
        End Try
    End Sub

    ' The Kantronics stand-in in terminal mode answers a line with its prompt.
    <Fact>
    Public Sub ReceivedTextShowsInWindowAndLog()
        Dim objFree As TcpListener = NewListener()
        Dim intPort As Integer = PortOf(objFree)
        objFree.Stop()
        Dim objStation As New KantronicsStation()
        Try
            objStation.Start(intPort)
            Dim frmMain As Main = OpenTerminal(intPort, BufferType.Line, False)
            PressKey(frmMain.txtKeyboard, ChrW(13))
            Assert.True(WaitFor(Function() frmMain.txtDisplay.Text.Contains(vbCrLf & "cmd:")))
            Assert.Contains("cmd:", File.ReadAllText(Globals.strLog))
            ' The far side closing shows in the menu.
            objStation.Stop()
            Assert.True(WaitFor(Function() frmMain.mnuConnect.Text = "Connect"))
        Finally
            objStation.Stop()
            CloseTerminal()
        End Try
    End Sub

    <Fact>
    Public Sub HostModeResetMenusSendTheirBytes()
        Dim objListener As TcpListener = NewListener()
        Try
            Dim frmMain As Main = OpenTerminal(PortOf(objListener), BufferType.Line, False)
            Using objFar As TcpClient = objListener.AcceptTcpClient()
                frmMain.mnuClearHostKantronics.PerformClick()
                frmMain.mnuClearHostSCS.PerformClick()
                frmMain.mnuClearHostTimewave.PerformClick()
                frmMain.mnuClearKISS.PerformClick()
                Dim bytExpected As Byte() = {&HC0, &H71, &HC0,
                    &HAA, &HAA, &H1F, &HC1, &H5, &H4A, &H48, &H4F, &H53, &H54, &H30,
                    &H1, &H4F, &H48, &H4F, &H4E, &H17,
                    &HC0, &HFF, &HC0}
                Assert.Equal(bytExpected, ReadBytes(objFar, bytExpected.Length))
            End Using
        Finally
            CloseTerminal(objListener)
        End Try
    End Sub

End Class
