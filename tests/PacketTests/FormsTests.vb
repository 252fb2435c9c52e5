Imports System.Windows.Forms
Imports SOLRITRA_Packet

Public Class FormsTests

    ' The program's first start, with no callsign in the settings, unpacks a support file found
    ' beside it, asks for Site Properties, and closes when they are cancelled.
    <Fact>
    Public Sub FirstStartWithNoCallsignAsksForSiteProperties()
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "solritra-first-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strFolder)
        objINIFile = New INIFile(Path.Combine(strFolder, "SOLRITRA Packet.ini"))
        Dim blnHadData As Boolean = Directory.Exists(Path.Combine(Application.StartupPath, "Data"))
        Dim strSupport As String = Path.Combine(Application.StartupPath, "SOLRITRA Packet Support.zip")
        Using objZip As New Ionic.Zip.ZipFile
            objZip.AddEntry("Data/SupportTest.aps", "; from the support file")
            objZip.Save(strSupport)
        End Using

        Dim thrUI As New Thread(Sub() Application.Run(New Main))
        thrUI.SetApartmentState(ApartmentState.STA)
        thrUI.IsBackground = True
        thrUI.Start()
        Try
            Dim dlgSite As Form = Nothing
            Dim dttEnd As Date = Now.AddSeconds(30)
            Do While dlgSite Is Nothing And Now < dttEnd
                Thread.Sleep(200)
                dlgSite = Application.OpenForms.OfType(Of DialogSiteProperties).FirstOrDefault
            Loop
            Assert.NotNull(dlgSite)
            Assert.True(File.Exists(Path.Combine(Application.StartupPath, "Data", "SupportTest.aps")))
            dlgSite.Invoke(Sub() dlgSite.Close())
            Assert.True(thrUI.Join(30000))
        Finally
            ' The program's exit leaves these for the next run of the process; later tests start afresh.
            ' Logs stays: the terminal's tests, which may run meanwhile, keep their log there too.
            objMain = Nothing
            blnShuttingDown = False
            File.Delete(strSupport)
            File.Delete(Path.Combine(Application.StartupPath, "Data", "SupportTest.aps"))
            If Not blnHadData Then Directory.Delete(Path.Combine(Application.StartupPath, "Data"), True)
        End Try
    End Sub

    ' Site Properties shows the stored Start Minimized, and a password the CMS refuses is not
    ' kept once the dialog is cancelled.
    <Fact>
    Public Sub SitePropertiesKeepTheStoredSiteWhenThePasswordIsRefused()
        Dim objSetup As New ChannelTests
        Try
            objINIFile.WriteBoolean("Main Window", "Start Minimized", True)
            objSetup.LoadSettings()
            Using dlgSite As New DialogSiteProperties
                dlgSite.Show()
                Assert.True(ChannelTests.WaitUntil(Function()
                                                       Application.DoEvents()
                                                       Return dlgSite.btnUpdate.Enabled
                                                   End Function, 20000))
                Assert.True(dlgSite.chkStartMinimized.Checked)
                dlgSite.txtGridSquare.Text = "FN42ab"
                dlgSite.txtSysopName.Text = "Ann Op"
                dlgSite.txtEmail.Text = "ann@example.com"
                dlgSite.txtStreetAddress1.Text = "1 Main St"
                dlgSite.txtCity.Text = "Town"
                dlgSite.txtState.Text = "NA"
                dlgSite.txtCountry.Text = "USA"
                dlgSite.txtPostalCode.Text = "NA"
                dlgSite.rdoDirect.Checked = True
                dlgSite.txtPassword.Text = "wrong"
                ' Every message box the refusal brings is answered, then the dialog is cancelled.
                Assert.True(ClickAnsweringMessages(dlgSite.btnUpdate) > 0)
                Assert.True(dlgSite.Visible)
                dlgSite.btnClose.PerformClick()
            End Using
            Assert.Equal("secret", stcSiteProperties.Password)
        Finally
            objSetup.Dispose()
        End Try
    End Sub

    ' Clicks the button and answers every message box that the click brings; gives their count.
    Private Shared Function ClickAnsweringMessages(btnClick As Button) As Integer
        Dim lstBefore As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        Dim intMessages As Integer
        Using tmrAnswer As New Timer With {.Interval = 100}
            AddHandler tmrAnswer.Tick, Sub()
                                           For Each frmBox As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso Not lstBefore.Contains(f)).ToList()
                                               intMessages += 1
                                               frmBox.Close()
                                           Next
                                       End Sub
            tmrAnswer.Start()
            btnClick.PerformClick()
        End Using
        Return intMessages
    End Function

    ' The Direct TNC dialog refuses a frequency that the port's Integer of hertz cannot hold, and
    ' the stored port stays as it was.
    <Fact>
    Public Sub DirectTncDialogRefusesAFrequencyPastTheStoredRange()
        Dim objSetup As New ChannelTests
        Try
            Dim strAps As String = Path.Combine(objSetup.strDirectory, "ExampleKiss.aps")
            File.WriteAllText(strAps, "; stand-in TNC settings")
            objINIFile.WriteString("TNC Properties", "TNC Type", "KISS TNC")
            objINIFile.WriteString("TNC Properties", "Serial Port", "TCP")
            objINIFile.WriteString("TNC Properties", "TNC Config File", strAps)
            objINIFile.WriteString("Port 1 Properties", "Callsign", "N0GW-10")
            objINIFile.WriteInteger("Port 1 Properties", "Frequency", 145050000)
            objSetup.LoadSettings()
            Using dlgDirect As New DialogDirectPacket
                dlgDirect.Show()
                dlgDirect.txtFreq.Text = "2200"
                Assert.Equal(1, ClickAnsweringMessages(dlgDirect.btnUpdate))
                Assert.True(dlgDirect.btnUpdate.Enabled)
                dlgDirect.Close()
            End Using
            Assert.Equal(145050000, objINIFile.GetInteger("Port 1 Properties", "Frequency", 0))
        Finally
            objSetup.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsTheProgramAndItsVersionAndCloses()
        strProductName = "SOLRITRA Packet"
        strProductVersion = "1.2.3.4"
        Using dlgAbout As New DialogAbout
            dlgAbout.Show()
            Assert.Contains("1.2.3.4", dlgAbout.lblVersion.Text)
            Assert.Equal("SOLRITRA Packet", dlgAbout.lblProductName.Text)
            dlgAbout.btnOK.PerformClick()
            Assert.False(dlgAbout.Visible)
        End Using
    End Sub

End Class
