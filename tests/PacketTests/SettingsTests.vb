' Round-trips settings through INIFile and checks the backup listing. A second INIFile on the same
' path reads the values back, so what is checked is the flushed file and not the first object's
' memory. A deleted key falls back to the given default.
Imports SOLRITRA_Packet

Public Class SettingsTests

    <Fact>
    Public Sub SettingsSurviveARestartAndTheHourlyBackupIsListedUnderItsDate()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "solritra-ini-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        Dim strIni As String = Path.Combine(strFolder, "SOLRITRA Packet.ini")
        objINIFile = New INIFile(strIni)
        objINIFile.WriteString("Site Properties", "Base Callsign", "W1AW")
        objINIFile.WriteInteger("Packet TNC", "Number Of Ports", 2)
        objINIFile.WriteBoolean("Main", "Inhibit Autoupdate", True)
        objINIFile.WriteString("Main", "Gone", "x")
        objINIFile.DeleteKey("Main", "Gone")
        objINIFile.Flush()

        Dim objReloaded As New INIFile(strIni)
        Assert.Equal("W1AW", objReloaded.GetString("Site Properties", "Base Callsign", ""))
        Assert.Equal(2, objReloaded.GetInteger("Packet TNC", "Number Of Ports", 0))
        Assert.True(objReloaded.GetBoolean("Main", "Inhibit Autoupdate", False))
        Assert.Equal("default", objReloaded.GetString("Main", "Gone", "default"))

        ' At most one backup an hour, and the restore dialog lists each under the time it was made.
        Directory.CreateDirectory(Path.Combine(strFolder, "iniBackup"))
        File.WriteAllText(Path.Combine(strFolder, "iniBackup", "SOLRITRA Packet_20261201083000.ini"), "")
        ' Two calls in a row leave the seeded file plus one new backup, so the second call within
        ' the hour adds nothing.
        objINIFile.CheckBackupIni()
        objINIFile.CheckBackupIni()
        Dim strBackups() As String = Directory.GetFiles(Path.Combine(strFolder, "iniBackup"))
        Assert.Equal(2, strBackups.Length)
        ' The restore dialog finds the iniBackup folder through this global, so it is pointed at
        ' the temp folder.
        strExecutionDirectory = strFolder & "\"
        Using dlgRestore As New DialogRestoreIniFile
            dlgRestore.Show()
            Assert.Equal(2, dlgRestore.cmbRestoreIni.Items.Count)
            ' Index 1 is the seeded file, listed under the timestamp in its name, formatted.
            Assert.Equal("2026-12-01 08:30:00", dlgRestore.cmbRestoreIni.Items(1))
        End Using
    End Sub

End Class
