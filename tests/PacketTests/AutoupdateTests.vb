' Tests the automatic updater end to end against a throwaway folder tree. MakeUpdate writes a
' source folder with a version file and a new program, a program folder with the old one, and a
' settings file pointing at the source. It also sets the shared globals the updater reads, so it
' must run before RunAutoupdate. RunAutoupdate starts the updater and watches the global restart
' flag.
Imports SOLRITRA_Packet

Public Class AutoupdateTests

    Private Function MakeUpdate(strVersion As String) As String
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "solritra-update-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(strRoot, "source"))
        Directory.CreateDirectory(Path.Combine(strRoot, "program"))
        File.WriteAllText(Path.Combine(strRoot, "source", "Autoupdate.txt"), strVersion)
        File.WriteAllText(Path.Combine(strRoot, "source", "SOLRITRA Packet.exe"), "new program")
        File.WriteAllText(Path.Combine(strRoot, "program", "SOLRITRA Packet.exe"), "old program")
        objINIFile = New INIFile(Path.Combine(strRoot, "program", "SOLRITRA Packet.ini"))
        objINIFile.WriteString("Main", "Autoupdate Source", Path.Combine(strRoot, "source"))
        strExecutionDirectory = Path.Combine(strRoot, "program") & "\"
        strProductVersion = "1.0.0.0"
        blnAutoupdateRestart = False
        Return Path.Combine(strRoot, "program", "SOLRITRA Packet.exe")
    End Function

    ''' <summary>
    ''' Polls every 50 ms until the restart flag is set or the time is up, so 1500 ms gives about 30
    ''' checks. The updater is closed and cleared before the flag is returned.
    ''' </summary>
    Private Function RunAutoupdate(intMilliseconds As Integer) As Boolean
        objAutoupdate = New Autoupdate
        Dim dttEnd As Date = Now.AddMilliseconds(intMilliseconds)
        Do Until blnAutoupdateRestart Or Now > dttEnd
            Thread.Sleep(50)
        Loop
        objAutoupdate.Close()
        objAutoupdate = Nothing
        Return blnAutoupdateRestart
    End Function

    <Fact>
    Public Sub ANewerVersionAtTheSourceIsInstalledAndAsksForARestart()
        blnInhibitAutoupdate = False
        Dim strProgram As String = MakeUpdate("1.0.1.0")
        Try
            Assert.True(RunAutoupdate(10000))
            Assert.Equal("new program", File.ReadAllText(strProgram))
            Assert.Equal("1.0.1.0", strNewAUVersion)
        Finally
            ' The restart flag is shared, so it is cleared here so that later tests do not start
            ' with it already set.
            blnAutoupdateRestart = False
        End Try
    End Sub

    <Fact>
    Public Sub NothingIsInstalledWhenInhibitedOrForAFieldTestVersionNotAskedFor()
        Dim strProgram As String = MakeUpdate("1.0.1.0")
        blnInhibitAutoupdate = True
        Assert.False(RunAutoupdate(1500))
        blnInhibitAutoupdate = False
        blnAutoupdateTest = False
        ' The second line "test" marks a field-test version, which is refused while
        ' blnAutoupdateTest is False. strProgram is reassigned so that the check below reads this
        ' second tree's program.
        strProgram = MakeUpdate("1.0.1.0" & vbCrLf & "test")
        Assert.False(RunAutoupdate(1500))
        Assert.Equal("old program", File.ReadAllText(strProgram))
    End Sub

End Class
