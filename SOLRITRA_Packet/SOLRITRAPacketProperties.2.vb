' Copies site, TNC and per-port settings between the shared INI file object objINIFile and the
' property objects the program uses. Each group has a Get method, which fills its argument from
' INI keys or their defaults, and an Update method, which writes the same keys back.
' GetSiteProperties records the callsign and password it loaded. UpdateSiteProperties compares
' against that record and, when the callsign has changed and an internet connection exists, moves
' the offline-watch registration. Every public method here catches any exception and returns False
' instead of raising it. Option Compare Text makes the = and <> string tests here
' case-insensitive, while String methods such as Contains and Replace stay case-sensitive.
Option Compare Text

Public Class SOLRITRAPacketProperties
    ''' <summary>
    ''' Callsign as last loaded by GetSiteProperties or last moved by UpdateSiteProperties; it is
    ''' the old side of the change test. Until GetSiteProperties runs it is empty, so a save
    ''' compares the callsign against an empty string.
    ''' </summary>
    Private strOldCallsign As String = ""
    ''' <summary>
    ''' Password paired with strOldCallsign; ChangedCallsign uses the two together to delete the
    ''' watch registered under the old callsign.
    ''' </summary>
    Private strOldPassword As String = ""

    ' Read site properties from the INI file
    Public Function GetSiteProperties(ByRef objSiteProperties As SiteProperties) As Boolean

        ' Results go into the caller's argument, passed ByRef, and are read in order. If an
        ' exception stops the reads partway, fields already set keep their new values and later
        ' ones keep what they held. The old-callsign snapshot is then not taken, and False is
        ' returned.
        Try
            ' The running program's version is stored on every load, so the INI file records the
            ' version that last read it; this write is not flushed here.
            objINIFile.WriteString("Main", "Program Version", Application.ProductVersion)

            objSiteProperties.BaseCall = objINIFile.GetString("Site Properties", "Base Callsign", "")
            objSiteProperties.GridSquare = objINIFile.GetString("Site Properties", "Default Grid Square", "")
            ' The password comes from GetPassword keyed by the callsign rather than from a Site
            ' Properties key, which is why BaseCall must be read first.
            objSiteProperties.Password = GetPassword(objSiteProperties.BaseCall)
            objSiteProperties.blnSecureServerLogin = objINIFile.GetBoolean("Site Properties", "Secure Server Login", False)
            objSiteProperties.SysopName = objINIFile.GetString("Site Properties", "Sysop Name", "")
            objSiteProperties.SysopEmail = objINIFile.GetString("Site Properties", "Sysop Email", "")
            objSiteProperties.SysopWebsite = objINIFile.GetString("Site Properties", "Sysop Web Site", "")
            objSiteProperties.PhoneNo = objINIFile.GetString("Site Properties", "Phone Number", "")
            objSiteProperties.StreetAdd1 = objINIFile.GetString("Site Properties", "Street Address 1", "")
            objSiteProperties.StreetAdd2 = objINIFile.GetString("Site Properties", "Street Address 2", "")
            objSiteProperties.City = objINIFile.GetString("Site Properties", "City", "")
            objSiteProperties.State_Province = objINIFile.GetString("Site Properties", "State_Province", "")
            objSiteProperties.Country = objINIFile.GetString("Site Properties", "Country", "")
            objSiteProperties.PostalCode = objINIFile.GetString("Site Properties", "Postal Code", "")
            objSiteProperties.AddlInfo = objINIFile.GetString("Site Properties", "Additional Info", "")
            objSiteProperties.OperatingHours = objINIFile.GetString("Site Properties", "Operating Hours", "24/7")
            objSiteProperties.SOLRITRARelayAddress = objINIFile.GetString("Site Properties", "SOLRITRA Relay", "localhost")
            ' TrimText runs on the raw designator, and then anything past 16 characters is cut: a
            ' 20-character value keeps its first 16.
            objSiteProperties.ServiceCode = TrimText(objINIFile.GetString("Site Properties", "Service Designator", ""))
            If objSiteProperties.ServiceCode.Length > 16 Then objSiteProperties.ServiceCode = objSiteProperties.ServiceCode.Substring(0, 16)

            ' The enumeration default is read as its integer value, and UpdateSiteProperties
            ' writes the same integer back.
            objSiteProperties.ServiceCodeType = objINIFile.GetInteger("Site Properties", "Service Code Type", enmServiceCodeType.VHF)
            objSiteProperties.TCPTimeout = objINIFile.GetInteger("Site Properties", "TCP Timeout", 8)
            objSiteProperties.LogFilesExpireDays = objINIFile.GetInteger("Site Properties", "Log files expire days", 14)
            ' UpdateSiteProperties writes no Disconnect Delay, DNS, Registered, Got sysop info or
            ' Force Autoupdate key, so a save leaves those INI values as they were.
            objSiteProperties.intDisconnectDelay = objINIFile.GetInteger("Site Properties", "Disconnect Delay", 3500)
            objSiteProperties.UseVaraFM = objINIFile.GetBoolean("Site Properties", "Use Vara FM", False)
            objSiteProperties.UseAGWPE = objINIFile.GetBoolean("Site Properties", "Use AGWPE", False)
            objSiteProperties.UseLANRAVIO32 = objINIFile.GetBoolean("Site Properties", "Use LANRAVIO32", False)
            objSiteProperties.ArchiveLogs = objINIFile.GetBoolean("Site Properties", "Archive Logs", False)
            objSiteProperties.UseSOLRITRARelay = objINIFile.GetBoolean("Site Properties", "Use SOLRITRA Relay", False)
            objSiteProperties.blnDoIoTrace = objINIFile.GetBoolean("Site Properties", "IoTrace", False)
            objSiteProperties.BypassDNS = objINIFile.GetBoolean("Site Properties", "Bypass DNS", False)
            objSiteProperties.PrivateStation = objINIFile.GetBoolean("Site Properties", "Private Station", False)
            ' Window position, size and splitters come from the separate Main Window section; with
            ' no keys present the window is 660 by 420 at 40,40.
            objSiteProperties.Top = objINIFile.GetInteger("Main Window", "Top", 40)
            objSiteProperties.Left = objINIFile.GetInteger("Main Window", "Left", 40)
            objSiteProperties.Height = objINIFile.GetInteger("Main Window", "Height", 420)
            objSiteProperties.Width = objINIFile.GetInteger("Main Window", "Width", 660)
            objSiteProperties.PrimarySplitter = objINIFile.GetInteger("Main Window", "Primary Splitter", 110)
            objSiteProperties.SecondarySplitter = objINIFile.GetInteger("Main Window", "Secondary Splitter", 330)
            objSiteProperties.StartMinimized = objINIFile.GetBoolean("Main Window", "Start Minimized", False)
            objSiteProperties.blnReportDisabledChannels = objINIFile.GetBoolean("Site Properties", "Report Disabled Channels", True)
            objSiteProperties.blnUpdateNotify = objINIFile.GetBoolean("Site Properties", "Update Notify", False)
            objSiteProperties.blnSendDiagnosticInfo = objINIFile.GetBoolean("Site Properties", "Allow diagnostic sends", True)
            objSiteProperties.strDNSServer = objINIFile.GetString("Site Properties", "DNS", "")

            objSiteProperties.blnRegistered = objINIFile.GetBoolean("Site Properties", "Registered", False)
            objSiteProperties.blnGotSysopInfo = objINIFile.GetBoolean("Site Properties", "Got sysop info", False)

            ' Uppercasing comes after the 16-character cut; the capitalised designator reaches the
            ' file only on the next UpdateSiteProperties.
            objSiteProperties.ServiceCode = objSiteProperties.ServiceCode.ToUpper
            ' Snapshot for the callsign-change test in UpdateSiteProperties, taken only after all
            ' reads above have succeeded.
            strOldCallsign = objSiteProperties.BaseCall
            strOldPassword = objSiteProperties.Password

            ' These autoupdate flags are shared globals, not members of the argument, so loading
            ' site properties also sets them.
            blnAutoupdateTest = objINIFile.GetBoolean("Main", "Test Autoupdate", False)
            blnAutoupdateForce = objINIFile.GetBoolean("Main", "Force Autoupdate", False)
            blnInhibitAutoupdate = objINIFile.GetBoolean("Main", "Inhibit Autoupdate", False)

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ' Write site properties to the ini file
    Public Function UpdateSiteProperties(objSiteProperties As SiteProperties) As Boolean

        ' Fields are written under the sections and keys GetSiteProperties reads them from, and
        ' the password is handed to StorePassword keyed by the callsign now in the argument.
        Try
            objINIFile.WriteString("Site Properties", "Base Callsign", objSiteProperties.BaseCall)
            objINIFile.WriteString("Site Properties", "Default Grid Square", objSiteProperties.GridSquare)

            StorePassword(objSiteProperties.BaseCall, objSiteProperties.Password)
            objINIFile.WriteBoolean("Site Properties", "Secure Server Login", objSiteProperties.blnSecureServerLogin)
            objINIFile.WriteString("Site Properties", "Sysop Name", objSiteProperties.SysopName)
            objINIFile.WriteString("Site Properties", "Sysop Email", objSiteProperties.SysopEmail)
            objINIFile.WriteString("Site Properties", "Sysop Web Site", objSiteProperties.SysopWebsite)
            objINIFile.WriteString("Site Properties", "Phone Number", objSiteProperties.PhoneNo)
            objINIFile.WriteString("Site Properties", "Street Address 1", objSiteProperties.StreetAdd1)
            objINIFile.WriteString("Site Properties", "Street Address 2", objSiteProperties.StreetAdd2)
            objINIFile.WriteString("Site Properties", "City", objSiteProperties.City)
            objINIFile.WriteString("Site Properties", "State_Province", objSiteProperties.State_Province)
            objINIFile.WriteString("Site Properties", "Country", objSiteProperties.Country)
            objINIFile.WriteString("Site Properties", "Postal Code", objSiteProperties.PostalCode)
            objINIFile.WriteString("Site Properties", "Additional Info", objSiteProperties.AddlInfo)
            objINIFile.WriteString("Site Properties", "Operating Hours", objSiteProperties.OperatingHours)
            objINIFile.WriteString("Site Properties", "SOLRITRA Relay", objSiteProperties.SOLRITRARelayAddress)
            objINIFile.WriteString("Site Properties", "Service Designator", objSiteProperties.ServiceCode)
            objINIFile.WriteInteger("Site Properties", "Service Code Type", objSiteProperties.ServiceCodeType)
            objINIFile.WriteInteger("Site Properties", "TCP Timeout", objSiteProperties.TCPTimeout)
            objINIFile.WriteInteger("Site Properties", "Log Files Expire Days", objSiteProperties.LogFilesExpireDays)
            objINIFile.WriteBoolean("Site Properties", "IoTrace", objSiteProperties.blnDoIoTrace)
            objINIFile.WriteBoolean("Site Properties", "Use AGWPE", objSiteProperties.UseAGWPE)
            objINIFile.WriteBoolean("Site Properties", "Use LANRAVIO32", objSiteProperties.UseLANRAVIO32)
            ' Writes the global blnEnableVaraFM, not a member of the argument, into the Vara FM
            ' TNC section, which is the section the port methods use for a negative port index.
            objINIFile.WriteBoolean("Vara FM TNC", "Enable Vara FM", blnEnableVaraFM)
            objINIFile.WriteBoolean("Site Properties", "Use Vara FM", objSiteProperties.UseVaraFM)
            objINIFile.WriteBoolean("Site Properties", "Archive Logs", objSiteProperties.ArchiveLogs)
            objINIFile.WriteBoolean("Site Properties", "Use SOLRITRA Relay", objSiteProperties.UseSOLRITRARelay)
            objINIFile.WriteBoolean("Site Properties", "Bypass DNS", objSiteProperties.BypassDNS)
            objINIFile.WriteBoolean("Site Properties", "Private Station", objSiteProperties.PrivateStation)
            objINIFile.WriteInteger("Main Window", "Top", objSiteProperties.Top)
            objINIFile.WriteInteger("Main Window", "Left", objSiteProperties.Left)
            objINIFile.WriteInteger("Main Window", "Width", objSiteProperties.Width)
            objINIFile.WriteInteger("Main Window", "Height", objSiteProperties.Height)
            objINIFile.WriteInteger("Main Window", "Primary Splitter", objSiteProperties.PrimarySplitter)
            objINIFile.WriteInteger("Main Window", "Secondary Splitter", objSiteProperties.SecondarySplitter)
            objINIFile.WriteBoolean("Main Window", "Start Minimized", objSiteProperties.StartMinimized)
            objINIFile.WriteBoolean("Site Properties", "Report Disabled Channels", objSiteProperties.blnReportDisabledChannels)
            objINIFile.WriteBoolean("Site Properties", "Update Notify", objSiteProperties.blnUpdateNotify)
            objINIFile.WriteBoolean("Site Properties", "Allow diagnostic sends", objSiteProperties.blnSendDiagnosticInfo)
            objINIFile.WriteBoolean("Main", "Test Autoupdate", blnAutoupdateTest)
            objINIFile.WriteBoolean("Main", "Inhibit Autoupdate", blnInhibitAutoupdate)

            ' Flush comes before the callsign-change step, so the settings reach the file even if
            ' that online step throws; in that case the method still returns False.
            objINIFile.Flush()

            ' Under Option Compare Text this test ignores case, so changing the callsign only from
            ' lower to upper case counts as no change and moves nothing.
            If objSiteProperties.BaseCall <> strOldCallsign Then
                ' Without an internet connection the registration stays under the old callsign.
                ' After the move, strOldCallsign and strOldPassword are updated, so a later save in
                ' the same session compares against the callsign now registered.
                If objWL2KInterop.HaveInternetConnection("UpdateSiteProperties", False) Then
                    ' The fields are passed as arguments, and inside ChangedCallsign its
                    ' parameters of the same names shadow them.
                    ChangedCallsign(strOldCallsign, strOldPassword)
                    strOldCallsign = objSiteProperties.BaseCall
                    strOldPassword = objSiteProperties.Password
                End If
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Moves the offline-watch registration from the old callsign to the new one, and does nothing
    ''' unless watch e-mail addresses are set and the watch hours are above zero. The new callsign,
    ''' password and watch settings come from the shared stcSiteProperties, not from the object
    ''' given to UpdateSiteProperties, so it registers whatever that structure holds when called.
    ''' Exceptions are not caught here and reach the handler in UpdateSiteProperties.
    ''' </summary>
    Private Sub ChangedCallsign(strOldCallsign As String, strOldPassword As String)
        Dim strError As String
        Dim Program As String

        'First remove notification for the old callsign
        If stcSiteProperties.strOfflineWatchEmails <> "" And stcSiteProperties.intOfflineWatchHours > 0 Then

            ' Remove the watch for the old callsign
            Program = OfflineWatchProgram()
            ' The result of the delete is not checked, so a failed removal still lets the new
            ' registration go ahead.
            objWL2KInterop.WatchDelete(strOldCallsign, strOldPassword, Program)

            ' store new one
            strError = objWL2KInterop.WatchSet(stcSiteProperties.BaseCall, stcSiteProperties.Password, OfflineWatchProgram(), stcSiteProperties.intOfflineWatchHours, stcSiteProperties.strOfflineWatchEmails)
            ' An empty string from WatchSet means success: the next watch ping is scheduled 20
            ' seconds ahead in UTC and the watch is marked active.
            If strError = "" Then
                dttNextWatchPing = DateTime.UtcNow.AddSeconds(20)
                blnOfflineNotifyActive = True
            Else
                ' On failure the returned text is logged, and blnOfflineNotifyActive is left as it
                ' was.
                WriteException("Error registration offline notification " & strError, True)
            End If
        End If

    End Sub

    ' Read TNC properties from the ini file
    Public Function GetTNCProperties(ByRef objTNCProperties As TNCProperties) As Boolean
        ' Section used for every TNC key here and in UpdateTNCproperties.
        Dim strSec As String = "TNC Properties"
        ' Set when a legacy TNC type name is rewritten, so the corrected values are saved and the
        ' next load finds the new names.
        Dim blnChangedGlobal As Boolean = False

        Try
            ' A stored type of (None), matched without regard to case under Option Compare Text,
            ' is mapped to strNoTNC; this mapping alone does not trigger a write-back.
            objTNCProperties.TNCType = objINIFile.GetString(strSec, "TNC Type", strNoTNC)
            If objTNCProperties.TNCType = "(None)" Then
                objTNCProperties.TNCType = strNoTNC
            End If
            objTNCProperties.SerialPort = objINIFile.GetString(strSec, "Serial Port", "")
            objTNCProperties.SerialBaudRate = objINIFile.GetString(strSec, "Serial Baud Rate", "")
            objTNCProperties.TNCConfigFile = objINIFile.GetString(strSec, "TNC Config File", "")
            objTNCProperties.AGWIPAdd = objINIFile.GetString(strSec, "AGW IP Address", "localhost")
            objTNCProperties.AGWID = objINIFile.GetString(strSec, "AGW ID", "")
            objTNCProperties.AGWPassword = objINIFile.GetString(strSec, "AGW Password", "")
            ' The AGW path defaults to a folder under the system Program Files directory.
            objTNCProperties.AGWPath = objINIFile.GetString(strSec, "AGW Path", IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "AGWsoft\Packet Engine Pro\"))
            ' Defaults to the base callsign in stcSiteProperties, so this default is empty unless
            ' site properties were loaded first.
            objTNCProperties.AGWCallsign = objINIFile.GetString(strSec, "AGW Call sign", stcSiteProperties.BaseCall)
            objTNCProperties.NumberOfPorts = objINIFile.GetInteger(strSec, "Number of Ports", 1)
            objTNCProperties.AGWIPPort = objINIFile.GetInteger(strSec, "AGW IP Port", 8000)
            objTNCProperties.LANRAVIOSessions = objINIFile.GetInteger(strSec, "LANRAVIO Sessions", 0)
            objTNCProperties.LANRAVIOApplMask = objINIFile.GetInteger(strSec, "LANRAVIO ApplMask", 1)
            objTNCProperties.AGWRemote = objINIFile.GetBoolean(strSec, "AGW Remote", False)
            objTNCProperties.LogInitialization = objINIFile.GetBoolean(strSec, "Log Initialization", False)
            objTNCProperties.TCPHost = objINIFile.GetString(strSec, "TCP Host", "127.0.0.1")
            objTNCProperties.TCPPort = objINIFile.GetInteger(strSec, "TCP Port", 8100)

            ' Contains and Replace are case-sensitive String methods, so only this exact spelling
            ' is rewritten. A type of "KISS Kenwood X" becomes "Kenwood X", and the example config
            ' file name in its path is swapped to match.
            If objTNCProperties.TNCType.Contains("KISS Kenwood") Then
                objTNCProperties.TNCType = objTNCProperties.TNCType.Replace("KISS Kenwood", "Kenwood")
                objTNCProperties.TNCConfigFile = objTNCProperties.TNCConfigFile.Replace("ExampleKiss.aps", "ExampleKenwood.aps")
                blnChangedGlobal = True
            End If

            If objTNCProperties.TNCType.Contains("PTC-II Series") Then
                objTNCProperties.TNCType = objTNCProperties.TNCType.Replace("PTC-II Series", "PTC-II/PTC-IIpro")
                blnChangedGlobal = True
            End If

            ' Writes the migrated values back through the shared objSOLRITRAPacketProperties
            ' instance; no Flush follows here.
            If blnChangedGlobal Then objSOLRITRAPacketProperties.UpdateTNCproperties(objTNCProperties)

            Return True

        Catch ex As Exception
            ' False here also covers a failure in the write-back of migrated names, even though
            ' all fields had been read by then.
            Return False

        End Try

    End Function

    ' Write TNC properties to the ini file
    Public Function UpdateTNCproperties(objTNCProperties As TNCProperties) As Boolean
        Dim strSec As String = "TNC Properties"

        ' Writes each TNC field under the keys GetTNCProperties reads; unlike
        ' UpdateSiteProperties, it does not call Flush.
        Try
            objINIFile.WriteString(strSec, "TNC Type", objTNCProperties.TNCType)
            objINIFile.WriteString(strSec, "Serial Port", objTNCProperties.SerialPort)
            objINIFile.WriteString(strSec, "Serial Baud Rate", objTNCProperties.SerialBaudRate)
            objINIFile.WriteString(strSec, "TNC Config File", objTNCProperties.TNCConfigFile)
            objINIFile.WriteString(strSec, "AGW IP Address", objTNCProperties.AGWIPAdd)
            objINIFile.WriteString(strSec, "AGW ID", objTNCProperties.AGWID)
            objINIFile.WriteString(strSec, "AGW Password", objTNCProperties.AGWPassword)
            objINIFile.WriteString(strSec, "AGW Path", objTNCProperties.AGWPath)
            objINIFile.WriteString(strSec, "AGW Call sign", objTNCProperties.AGWCallsign)
            objINIFile.WriteInteger(strSec, "Number of Ports", objTNCProperties.NumberOfPorts)
            objINIFile.WriteInteger(strSec, "AGW IP Port", objTNCProperties.AGWIPPort)
            objINIFile.WriteInteger(strSec, "LANRAVIO Sessions", objTNCProperties.LANRAVIOSessions)
            objINIFile.WriteInteger(strSec, "LANRAVIO ApplMask", objTNCProperties.LANRAVIOApplMask)
            objINIFile.WriteBoolean(strSec, "AGW Remote", objTNCProperties.AGWRemote)
            objINIFile.WriteBoolean(strSec, "Log Initialization", objTNCProperties.LogInitialization)
            objINIFile.WriteString(strSec, "TCP Host", objTNCProperties.TCPHost)
            objINIFile.WriteInteger(strSec, "TCP Port", objTNCProperties.TCPPort)

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ' Read port properties from the ini file
    Public Function GetPortProperties(ByRef objPortProperties As PortProperties, intPortIndex As Integer) As Boolean
        Dim strSec As String

        ' A non-negative index selects a numbered section, so index 2 reads "Port 2 Properties".
        ' Any negative index reads the Vara FM TNC section instead, which UpdateSiteProperties
        ' also writes to.
        If intPortIndex >= 0 Then
            strSec = "Port " & intPortIndex.ToString & " Properties"
        Else
            strSec = "Vara FM TNC"
        End If

        Try
            ' The port callsign defaults to the site base callsign from stcSiteProperties.
            objPortProperties.Callsign = objINIFile.GetString(strSec, "Callsign", stcSiteProperties.BaseCall)
            objPortProperties.SignOn = objINIFile.GetString(strSec, "Sign On", "")
            ' A missing save date defaults to the current UTC date as eight digits, year then
            ' month then day.
            objPortProperties.StatSaveDate = objINIFile.GetString(strSec, "Stat Save Date", Format(DateTime.UtcNow, "yyyyMMdd"))
            objPortProperties.AntennaDirection = objINIFile.GetString(strSec, "Antenna Direction", "OMNI")
            objPortProperties.BeaconText = objINIFile.GetString(strSec, "Beacon Text", "")
            objPortProperties.BeaconDestination = objINIFile.GetString(strSec, "Beacon Destination", "WL2KUsers")
            objPortProperties.BeaconPath = objINIFile.GetString(strSec, "Beacon Path", "")
            objPortProperties.Frequency = objINIFile.GetInteger(strSec, "Frequency", 0)
            objPortProperties.Power = objINIFile.GetInteger(strSec, "Power", 25)
            objPortProperties.AntHgt = objINIFile.GetInteger(strSec, "Antenna Height", 25)
            objPortProperties.AntennaGain = objINIFile.GetInteger(strSec, "Antenna Gain", 4)
            objPortProperties.OnAirBaud = objINIFile.GetInteger(strSec, "On-Air Baud Rate", 1200)
            objPortProperties.MaxStreams = objINIFile.GetInteger(strSec, "Max Streams", 5)
            objPortProperties.PacketLength = objINIFile.GetInteger(strSec, "Packet Length", 128)
            objPortProperties.MaxFrames = objINIFile.GetInteger(strSec, "Max Outstanding Frames", 2)
            objPortProperties.BeaconInterval = objINIFile.GetInteger(strSec, "Beacon Interval", 20)
            objPortProperties.ConnectsDay = objINIFile.GetInteger(strSec, "Connects Day", 0)
            objPortProperties.ConnectsMonth = objINIFile.GetInteger(strSec, "Connects Month", 0)
            objPortProperties.EnableBeacon = objINIFile.GetBoolean(strSec, "Enable Beacon", False)
            objPortProperties.PortEnabled = objINIFile.GetBoolean(strSec, "Port Enabled", True)
            objPortProperties.EnableDigipeat = objINIFile.GetBoolean(strSec, "Enable Digipeat", False)
            objPortProperties.AutoOnly = objINIFile.GetBoolean(strSec, "Auto Only", False)
            ' Any ">" in the sign-on text becomes ".", so "Hello>" becomes "Hello.". This happens
            ' on read here and again before writing, so neither the text returned nor the text
            ' stored by these methods holds that character.
            objPortProperties.SignOn = objPortProperties.SignOn.Replace(">", ".")

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ' Write port properties to the ini file
    Public Function UpdatePortProperties(objPortProperties As PortProperties, intPortIndex As Integer) As Boolean
        Dim strSec As String

        ' Same section choice as GetPortProperties, so a port saves to the section it was loaded
        ' from.
        If intPortIndex >= 0 Then
            strSec = "Port " & intPortIndex.ToString & " Properties"
        Else
            strSec = "Vara FM TNC"
        End If

        Try
            objPortProperties.SignOn = objPortProperties.SignOn.Replace(">", ".")
            objINIFile.WriteString(strSec, "Sign On", objPortProperties.SignOn)
            objINIFile.WriteString(strSec, "Stat Save Date", objPortProperties.StatSaveDate)
            objINIFile.WriteString(strSec, "Callsign", objPortProperties.Callsign)
            objINIFile.WriteString(strSec, "Beacon Text", objPortProperties.BeaconText)
            objINIFile.WriteString(strSec, "Beacon Destination", objPortProperties.BeaconDestination)
            objINIFile.WriteString(strSec, "Beacon Path", objPortProperties.BeaconPath)
            objINIFile.WriteString(strSec, "Antenna Direction", objPortProperties.AntennaDirection)
            objINIFile.WriteInteger(strSec, "Frequency", objPortProperties.Frequency)
            objINIFile.WriteInteger(strSec, "Power", objPortProperties.Power)
            objINIFile.WriteInteger(strSec, "Antenna Height", objPortProperties.AntHgt)
            objINIFile.WriteInteger(strSec, "Antenna Gain", objPortProperties.AntennaGain)
            objINIFile.WriteInteger(strSec, "On-Air Baud Rate", objPortProperties.OnAirBaud)
            objINIFile.WriteInteger(strSec, "Max Streams", objPortProperties.MaxStreams)
            ' A packet length below 32 is replaced by 128 before writing, so 0 or 16 becomes 128
            ' while 32 is kept; reading applies no such check.
            If objPortProperties.PacketLength < 32 Then objPortProperties.PacketLength = 128
            objINIFile.WriteInteger(strSec, "Packet Length", objPortProperties.PacketLength)
            objINIFile.WriteInteger(strSec, "Max Outstanding Frames", objPortProperties.MaxFrames)
            objINIFile.WriteInteger(strSec, "Beacon Interval", objPortProperties.BeaconInterval)
            objINIFile.WriteInteger(strSec, "Connects Day", objPortProperties.ConnectsDay)
            objINIFile.WriteInteger(strSec, "Connects Month", objPortProperties.ConnectsMonth)
            objINIFile.WriteBoolean(strSec, "Port Enabled", objPortProperties.PortEnabled)
            objINIFile.WriteBoolean(strSec, "Enable Beacon", objPortProperties.EnableBeacon)
            objINIFile.WriteBoolean(strSec, "Auto Only", objPortProperties.AutoOnly)
            objINIFile.WriteBoolean(strSec, "Enable Digipeat", objPortProperties.EnableDigipeat)

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

End Class
