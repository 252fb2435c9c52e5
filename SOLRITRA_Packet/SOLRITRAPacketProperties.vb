Option Compare Text
Option Explicit On

Imports System.IO
Imports System.Net.Mail
Imports nsoftware.IPWorks
Imports SOLRITRA_Packet.Ax25
Imports SOLRITRA_Packet.Globals
Imports SOLRITRA_Packet.Utilities

''' <summary>
''' Holds the settings I/O for the station: each Get method fills the ByRef structure passed in from
''' the shared objINIFile, and each Update method writes one back. GetSiteProperties also remembers
''' the callsign and password it loaded, so that a later UpdateSiteProperties can tell when the
''' callsign changed and move the offline-alert registration over.
''' </summary>
Public Class SOLRITRAPacketProperties

    ''' <summary>
    ''' Callsign as last loaded by GetSiteProperties. UpdateSiteProperties compares the saved
    ''' callsign against it. It is set only when loading, never after a save, so a second save
    ''' without a reload still compares against the first loaded value. If nothing was loaded it
    ''' stays empty, and any non-empty callsign then counts as changed.
    ''' </summary>
    Dim strOldCallsign As String = ""
    ''' <summary>
    ''' Password that was paired with strOldCallsign at load time. ChangedCallsign uses it to delete
    ''' the watch registered under the old callsign, which still needs the old credentials after the
    ''' new password is stored.
    ''' </summary>
    Dim strOldPassword As String = ""

    ''' <summary>
    ''' Retrieves the information from the Ini file that is used in the running of this program
    ''' and can be updated by the users through the setup menu.
    ''' </summary>
    ''' <param name="objSiteProperties">Filled with the values from the SOLRITRAPacket.ini file.</param>
    ''' <returns></returns>
    Public Function GetSiteProperties(ByRef objSiteProperties As SiteProperties) As Boolean
        ' Any exception ends the read at that point and returns False without logging. Fields read
        ' before the failure keep their new values and the rest keep whatever the caller passed
        ' in.
        Try
            ' Loading also writes to the INI file. It stamps the running version under Main every
            ' time settings are read.
            objINIFile.WriteString("Main", "Program Version", Application.ProductVersion)

            objSiteProperties.BaseCall = objINIFile.GetString("Site Properties", "Base Callsign", "")
            objSiteProperties.GridSquare = objINIFile.GetString("Site Properties", "Default Grid Square", "")
            ' The password is not read from the INI file here. GetPassword looks it up by the
            ' callsign just read, so BaseCall must be filled first.
            objSiteProperties.Password = GetPassword(objSiteProperties.BaseCall)
            objSiteProperties.blnSecureServerLogin = objINIFile.GetBoolean("Site Properties", "Secure Server Login", False)
            objSiteProperties.SysopName = objINIFile.GetString("Site Properties", "Sysop Name", "")
            objSiteProperties.SysopEmail = _
                objINIFile.GetString("Site Properties", "Sysop Email", "")
            objSiteProperties.SysopWebsite = _
                objINIFile.GetString("Site Properties", "Sysop Web Site", "")
            objSiteProperties.PhoneNo = _
                objINIFile.GetString("Site Properties", "Phone Number", "")
            objSiteProperties.StreetAdd1 = _
                objINIFile.GetString("Site Properties", "Street Address 1", "")
            objSiteProperties.StreetAdd2 = _
                objINIFile.GetString("Site Properties", "Street Address 2", "")
            objSiteProperties.City = _
                objINIFile.GetString("Site Properties", "City", "")
            objSiteProperties.State_Province = _
                objINIFile.GetString("Site Properties", "State_Province", "")
            objSiteProperties.Country = _
                objINIFile.GetString("Site Properties", "Country", "")
            objSiteProperties.PostalCode = _
                objINIFile.GetString("Site Properties", "Postal Code", "")
            objSiteProperties.AddlInfo = _
                objINIFile.GetString("Site Properties", "Additional Info", "")
            objSiteProperties.OperatingHours = _
                objINIFile.GetString("Site Properties", "Operating Hours", "24/7")
            objSiteProperties.SOLRITRARelayAddress = _
                objINIFile.GetString("Site Properties", "SOLRITRA Relay", "localhost")

            ' The designator is trimmed and then capped at 16 characters. For example, a
            ' 20-character stored value keeps only its first 16 characters.
            objSiteProperties.ServiceCode = _
                TrimText(objINIFile.GetString("Site Properties", "Service Designator", ""))
            If objSiteProperties.ServiceCode.Length > 16 Then
                objSiteProperties.ServiceCode = objSiteProperties.ServiceCode.Substring(0, 16)
            End If

            ' The stored integer is cast straight to the enum with no range check. A number that
            ' matches no member passes through unchanged.
            objSiteProperties.ServiceCodeType = CType(objINIFile.GetInteger("Site Properties", "Service Code Type", 1), enmServiceCodeType)
            objSiteProperties.TCPTimeout = _
                objINIFile.GetInteger("Site Properties", "TCP Timeout", 8)
            objSiteProperties.LogFilesExpireDays =
                objINIFile.GetInteger("Site Properties", "Log files expire days", 14)
            objSiteProperties.intDisconnectDelay = _
               objINIFile.GetInteger("Site Properties", "Disconnect Delay", 3500)
            objSiteProperties.UseVaraFM = _
                objINIFile.GetBoolean("Site Properties", "Use Vara FM", False)
            objSiteProperties.UseAGWPE = _
                objINIFile.GetBoolean("Site Properties", "Use AGWPE", False)
            objSiteProperties.UseLANRAVIO32 = _
                objINIFile.GetBoolean("Site Properties", "Use LANRAVIO32", False)
            objSiteProperties.ArchiveLogs = _
                objINIFile.GetBoolean("Site Properties", "Archive Logs", False)
            objSiteProperties.UseSOLRITRARelay = _
                objINIFile.GetBoolean("Site Properties", "Use SOLRITRA Relay", False)
            objSiteProperties.UseTestCMS = _
                objINIFile.GetBoolean("Site Properties", "Test CMS", False)
            objSiteProperties.blnDoIoTrace = objINIFile.GetBoolean("Site Properties", "IoTrace", False)
            objSiteProperties.BypassDNS = _
                objINIFile.GetBoolean("Site Properties", "Bypass DNS", False)
            objSiteProperties.PrivateStation = _
                objINIFile.GetBoolean("Site Properties", "Private Station", False)
            objSiteProperties.SsidPostOffice = _
                objINIFile.GetString("Site Properties", "SSID Post Office", "(none)")
            objSiteProperties.SsidRadioOnly = _
                objINIFile.GetString("Site Properties", "SSID Radio Only", "(none)")
            ' Window geometry defaults to a 660 by 420 window at 40,40 when the Main Window
            ' section is missing.
            objSiteProperties.Top = objINIFile.GetInteger("Main Window", "Top", 40)
            objSiteProperties.Left = objINIFile.GetInteger("Main Window", "Left", 40)
            objSiteProperties.Height = objINIFile.GetInteger("Main Window", "Height", 420)
            objSiteProperties.Width = objINIFile.GetInteger("Main Window", "Width", 660)
            objSiteProperties.PrimarySplitter = objINIFile.GetInteger("Main Window", "Primary Splitter", 110)
            objSiteProperties.SecondarySplitter =
                objINIFile.GetInteger("Main Window", "Secondary Splitter", 330)
            objSiteProperties.StartMinimized =
                objINIFile.GetBoolean("Main Window", "Start Minimized", False)
            objSiteProperties.blnReportDisabledChannels =
                objINIFile.GetBoolean("Site Properties", "Report Disabled Channels", True)
            objSiteProperties.blnUpdateNotify =
                objINIFile.GetBoolean("Site Properties", "Update Notify", False)
            objSiteProperties.strDNSServer = objINIFile.GetString("Site Properties", "DNS", "")
            objSiteProperties.blnRegistered = objINIFile.GetBoolean("Site Properties", "Registered", False)
            objSiteProperties.blnGotSysopInfo =
                objINIFile.GetBoolean("Site Properties", "Got sysop info", False)
            ' Upper-casing happens after the 16-character cap, so the length limit applies to the
            ' text exactly as stored.
            objSiteProperties.ServiceCode = objSiteProperties.ServiceCode.ToUpper()
            ' These two snapshots are what UpdateSiteProperties compares against to detect a
            ' callsign change. They are taken only on a successful read up to this point.
            strOldCallsign = objSiteProperties.BaseCall
            strOldPassword = objSiteProperties.Password
            ' The autoupdate flags go straight into shared globals rather than into
            ' objSiteProperties. Force Autoupdate is read here, but the update method never writes
            ' it back.
            blnAutoupdateTest = objINIFile.GetBoolean("Main", "Test Autoupdate", False)
            blnAutoupdateForce = objINIFile.GetBoolean("Main", "Force Autoupdate", False)
            blnInhibitAutoupdate = objINIFile.GetBoolean("Main", "Inhibit Autoupdate", False)

            Return True

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Stores the values that can be changed by the user via the setup menu into the 
    ''' SOLRITRAPacket.ini file.
    ''' </summary>
    ''' <param name="objSiteProperties">The site information retrieved from the Setup screen</param>
    ''' <returns></returns>
    Public Function UpdateSiteProperties(ByVal objSiteProperties As SiteProperties) As Boolean

        Try
            ' The password is stored first, and a failure there returns False before any INI value
            ' is touched. That way the callsign and its password are never saved half-way.
            If Not StorePassword(objSiteProperties.BaseCall, objSiteProperties.Password) Then
                Return False
            End If

            ' The callsign is written unconditionally. The comparison that decides whether to
            ' re-register the offline alert happens only after every value has been written and
            ' flushed.
            objINIFile.WriteString("Site Properties", "Base Callsign", _
                objSiteProperties.BaseCall)
            objINIFile.WriteString("Site Properties", "Default Grid Square", _
                objSiteProperties.GridSquare)
            objINIFile.WriteBoolean("Site Properties", "Secure Server Login", _
                objSiteProperties.blnSecureServerLogin)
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
            ' The enum is written as its integer value, which is the form GetSiteProperties casts
            ' back.
            objINIFile.WriteInteger("Site Properties", "Service Code Type", CInt(objSiteProperties.ServiceCodeType))
            objINIFile.WriteInteger("Site Properties", "TCP Timeout", objSiteProperties.TCPTimeout)
            objINIFile.WriteInteger("Site Properties", "Log Files Expire Days", objSiteProperties.LogFilesExpireDays)
            objINIFile.WriteBoolean("Site Properties", "IoTrace", objSiteProperties.blnDoIoTrace)
            objINIFile.WriteBoolean("Site Properties", "Use AGWPE", objSiteProperties.UseAGWPE)
            objINIFile.WriteBoolean("Site Properties", "Use LANRAVIO32", objSiteProperties.UseLANRAVIO32)
            ' The Vara FM flag written here comes from a global, not from objSiteProperties. It
            ' goes to the Vara FM TNC section, the same section GetPortProperties uses when called
            ' with a negative port index.
            objINIFile.WriteBoolean("Vara FM TNC", "Enable Vara FM", blnEnableVaraFM)
            objINIFile.WriteBoolean("Site Properties", "Archive Logs", objSiteProperties.ArchiveLogs)
            objINIFile.WriteBoolean("Site Properties", "Use SOLRITRA Relay", objSiteProperties.UseSOLRITRARelay)
            objINIFile.WriteBoolean("Site Properties", "Bypass DNS", objSiteProperties.BypassDNS)
            objINIFile.WriteBoolean("Site Properties", "Private Station", objSiteProperties.PrivateStation)
            ' Both SSID values are taken from the global stcSiteProperties, not from the
            ' objSiteProperties argument.
            objINIFile.WriteString("Site Properties", "SSID Post Office", _
                                    stcSiteProperties.SsidPostOffice)
            objINIFile.WriteString("Site Properties", "SSID Radio Only", _
                                    stcSiteProperties.SsidRadioOnly)
            objINIFile.WriteInteger("Main Window", "Top", objSiteProperties.Top)
            objINIFile.WriteInteger("Main Window", "Left", objSiteProperties.Left)
            objINIFile.WriteInteger("Main Window", "Width", objSiteProperties.Width)
            objINIFile.WriteInteger("Main Window", "Height", objSiteProperties.Height)
            objINIFile.WriteInteger("Main Window", "Primary Splitter", objSiteProperties.PrimarySplitter)
            objINIFile.WriteInteger("Main Window", "Secondary Splitter", objSiteProperties.SecondarySplitter)
            objINIFile.WriteBoolean("Main Window", "Start Minimized", objSiteProperties.StartMinimized)
            objINIFile.WriteBoolean("Site Properties", "Report Disabled Channels", objSiteProperties.blnReportDisabledChannels)
            objINIFile.WriteBoolean("Site Properties", "Update Notify", objSiteProperties.blnUpdateNotify)
            objINIFile.WriteBoolean("Main", "Test Autoupdate", blnAutoupdateTest)
            objINIFile.WriteBoolean("Main", "Inhibit Autoupdate", blnInhibitAutoupdate)
            ' Flush is called here, after the whole batch of writes. Neither UpdateTNCproperties
            ' nor UpdatePortProperties calls it.
            objINIFile.Flush()

            ' handle the callsign/password change
            If objSiteProperties.BaseCall <> strOldCallsign Then
                ' Re-registration runs only when an internet connection is reported. Otherwise it
                ' is skipped, and strOldCallsign stays unchanged, so the next save sees the same
                ' difference and tries again. After a move the new callsign becomes the old one.
                If objWL2KInterop.HaveInternetConnection("UpdateSiteProperties", False) Then
                    ChangedCallsign(strOldCallsign, strOldPassword)
                    strOldCallsign = objSiteProperties.BaseCall
                    strOldPassword = objSiteProperties.Password
                End If
            End If

            Return True

        Catch ex As Exception
            ' The exception is logged with a method tag and the caller gets False. Values already
            ' written before the failure stay in the file.
            WriteException("[SOLRITRAPacketProperties.UpdateSiteProperties] " & ex.Message, False)
            Return False
        End Try

    End Function

    ' the callsign has been changed. Delete any offline notification registered on the old callsign.
    Private Sub ChangedCallsign(ByVal strOldCallsign As String, ByVal strOldPassword As String)
        ' Nothing is moved unless an offline watch is configured, meaning at least one alert email
        ' and a positive hour count. With Option Compare Text in effect, the empty-string test is
        ' a text comparison.
        If stcSiteProperties.strOfflineWatchEmails <> "" And stcSiteProperties.intOfflineWatchHours > 0 Then
            Dim err As String
            Dim strProgram As String = OfflineWatchProgram()
            ' let's not check for success.
            objWL2KInterop.WatchDelete(strOldCallsign, strOldPassword, strProgram)
            ' The new registration takes its callsign, password, hours and emails from the global
            ' stcSiteProperties, not from the values passed to UpdateSiteProperties. So that
            ' global must already hold the new settings.
            err = objWL2KInterop.WatchSet(stcSiteProperties.BaseCall, stcSiteProperties.Password, OfflineWatchProgram,
                                            stcSiteProperties.intOfflineWatchHours, stcSiteProperties.strOfflineWatchEmails)
            ' An empty string from WatchSet counts as success. Success schedules the next watch
            ' ping 20 seconds from now in UTC and marks notification active. Any other text is
            ' logged together with the returned message.
            If err = "" Then
                dttNextWatchPing = DateTime.UtcNow.AddSeconds(20)
                blnOfflineNotifyActive = True
            Else
                WriteException("Error registration offline notification " + err, True)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Retrieves the TNC information from the SOLRITRAPacket.ini file.
    ''' </summary>
    ''' <param name="objTNCProperties">contains the values retrieved.</param>
    ''' <returns></returns>
    Public Function GetTNCProperties(ByRef objTNCProperties As TNCProperties) As Boolean
        ' Set when an outdated TNC name is migrated below, so that the corrected values get
        ' written back once.
        Dim blnDoUpdate As Boolean = False

        Dim strSection As String = "TNC Properties"
        Try
            ' A legacy "(None)" entry is mapped to strNoTNC. Because Option Compare Text is on,
            ' any casing of "(None)" matches.
            objTNCProperties.TNCType = objINIFile.GetString(strSection, "TNC Type", strNoTNC)
            If objTNCProperties.TNCType = "(None)" Then
                objTNCProperties.TNCType = strNoTNC
            End If
            objTNCProperties.SerialPort = objINIFile.GetString(strSection, "Serial Port", "")
            objTNCProperties.SerialBaudRate = objINIFile.GetString(strSection, "Serial Baud Rate", "")
            objTNCProperties.TNCConfigFile = objINIFile.GetString(strSection, "TNC Config File", "")
            objTNCProperties.AGWIPAdd = objINIFile.GetString(strSection, "AGW IP Address", "localhost")
            objTNCProperties.AGWID = objINIFile.GetString(strSection, "AGW ID", "")
            ' The AGW password comes from GetAGWPassword keyed by the AGW ID just read, not from
            ' the INI file. So AGWID must be read first.
            objTNCProperties.AGWPassword = GetAGWPassword(objTNCProperties.AGWID)
            ' When no path is stored, the default is built with Path.Combine under the machine's
            ' Program Files folder.
            objTNCProperties.AGWPath = _
                objINIFile.GetString(strSection, "AGW Path", _
                Path.Combine(My.Computer.FileSystem.SpecialDirectories.ProgramFiles, "AGWsoft\Packet Engine Pro\"))
            ' The AGW callsign defaults to whatever stcSiteProperties.BaseCall holds when this
            ' runs. Site properties therefore need loading into that global before this method, or
            ' the default may be empty.
            objTNCProperties.AGWCallsign = _
                objINIFile.GetString(strSection, "AGW Call sign", stcSiteProperties.BaseCall)
            ' Number of Ports and LANRAVIO ApplMask go through GetBoundedINIInteger with the values 1,
            ' 1, 10 and 1, 1, 8, unlike the plain GetInteger reads around them.
            objTNCProperties.NumberOfPorts = GetBoundedINIInteger(strSection, "Number of Ports", 1, 1, 10)
            objTNCProperties.AGWIPPort = _
                objINIFile.GetInteger(strSection, "AGW IP Port", 8000)
            objTNCProperties.LANRAVIOSessions = _
                objINIFile.GetInteger(strSection, "LANRAVIO Sessions", 0)
            objTNCProperties.LANRAVIOApplMask = GetBoundedINIInteger(strSection, "LANRAVIO ApplMask", 1, 1, 8)
            objTNCProperties.AGWRemote = _
                objINIFile.GetBoolean(strSection, "AGW Remote", False)
            objTNCProperties.LogInitialization = _
                objINIFile.GetBoolean(strSection, "Log Initialization", False)
            objTNCProperties.TCPHost = _
                objINIFile.GetString(strSection, "TCP Host", "127.0.0.1")
            objTNCProperties.TCPPort = _
                objINIFile.GetInteger(strSection, "TCP Port", 8100)

            '  kiss kenwood merged with Kenwood TH-xx to make one driver.
            If objTNCProperties.TNCType.Contains("KISS Kenwood") Then
                objTNCProperties.TNCType = objTNCProperties.TNCType.Replace("KISS Kenwood", "Kenwood")
                objTNCProperties.TNCConfigFile = objTNCProperties.TNCConfigFile.Replace("ExampleKiss.aps", "ExampleKenwood.aps")
                blnDoUpdate = True
            End If

            '  pack changed from "PTC-II Series" to "PTC-II/PTC-IIpro"
            If objTNCProperties.TNCType.Contains("PTC-II Series") Then
                objTNCProperties.TNCType = objTNCProperties.TNCType.Replace("PTC-II Series", "PTC-II/PTC-IIpro")
                blnDoUpdate = True
            End If

            ' Migrated names are saved at once through the shared objSOLRITRAPacketProperties instance,
            ' so the conversion happens only on the first load. The save also re-stores the AGW
            ' password just read. Its return value is ignored, and this method still returns True.
            If blnDoUpdate Then objSOLRITRAPacketProperties.UpdateTNCproperties(objTNCProperties)

            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the TNC properties in the SOLRITRAPacket.ini file.
    ''' </summary>
    ''' <param name="objTNCProperties">contains the current TNC information.</param>
    ''' <returns></returns>
    Public Function UpdateTNCproperties(ByVal objTNCProperties As TNCProperties) As Boolean
        Dim strSection As String = "TNC Properties"
        Try
            ' As with the site password, the AGW password is stored before anything else. If that
            ' fails, the method returns False and no TNC setting is written.
            If Not StoreAGWPassword(objTNCProperties.AGWID, objTNCProperties.AGWPassword) Then
                Return False
            End If

            objINIFile.WriteString(strSection, "TNC Type", objTNCProperties.TNCType)
            objINIFile.WriteString(strSection, "Serial Port", objTNCProperties.SerialPort)
            objINIFile.WriteString(strSection, "Serial Baud Rate", objTNCProperties.SerialBaudRate)
            objINIFile.WriteString(strSection, "TNC Config File", objTNCProperties.TNCConfigFile)
            objINIFile.WriteString(strSection, "AGW IP Address", objTNCProperties.AGWIPAdd)
            objINIFile.WriteString(strSection, "AGW ID", objTNCProperties.AGWID)

            objINIFile.WriteString(strSection, "AGW Path", objTNCProperties.AGWPath)
            objINIFile.WriteString(strSection, "AGW Call sign", objTNCProperties.AGWCallsign)
            ' The port count is written as given, without the 1 to 10 bounding that
            ' GetTNCProperties applies on read.
            objINIFile.WriteInteger(strSection, "Number of Ports", objTNCProperties.NumberOfPorts)
            objINIFile.WriteInteger(strSection, "AGW IP Port", objTNCProperties.AGWIPPort)

            objINIFile.WriteInteger(strSection, "LANRAVIO Sessions", objTNCProperties.LANRAVIOSessions)
            objINIFile.WriteInteger(strSection, "LANRAVIO ApplMask", objTNCProperties.LANRAVIOApplMask)
            objINIFile.WriteBoolean(strSection, "AGW Remote", objTNCProperties.AGWRemote)
            objINIFile.WriteBoolean(strSection, "Log Initialization", objTNCProperties.LogInitialization)
            objINIFile.WriteString(strSection, "TCP Host", objTNCProperties.TCPHost)
            objINIFile.WriteInteger(strSection, "TCP Port", objTNCProperties.TCPPort)

            Return True
        Catch ex As Exception
            WriteException("[SOLRITRAPacketProperties.UpdateTNCproperties] Could not save TNC properties: " & ex.Message, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads one radio port's settings. A non-negative index selects "Port N Properties", for
    ''' example 2 gives "Port 2 Properties". A negative index selects the Vara FM TNC section
    ''' instead. The bounded reads keep values such as Max Outstanding Frames within 1 to 7 and
    ''' Packet Length within 32 to 256.
    ''' </summary>
    Public Function GetPortProperties(ByRef objPortProperties As PortProperties, _
        ByVal intPortIndex As Integer) As Boolean
        Dim strSection As String
        If intPortIndex >= 0 Then strSection = "Port " + intPortIndex.ToString() + " Properties" _
        Else strSection = "Vara FM TNC"

        Try
            ' The port callsign falls back to the global base callsign when the section has no
            ' entry, so ports inherit a callsign change until one is saved per port.
            objPortProperties.Callsign =
                objINIFile.GetString(strSection, "Callsign", stcSiteProperties.BaseCall)
            objPortProperties.SignOn = objINIFile.GetString(strSection, "Sign On", "")
            ' A missing stat save date defaults to the current UTC date as eight digits in year,
            ' month, day order.
            objPortProperties.StatSaveDate = objINIFile.GetString(strSection, "Stat Save Date",
                                                                  Format(DateTime.UtcNow, "yyyyMMdd"))
            objPortProperties.AntennaDirection =
                objINIFile.GetString(strSection, "Antenna Direction", "OMNI")
            objPortProperties.BeaconText = objINIFile.GetString(strSection, "Beacon Text", "")
            objPortProperties.BeaconDestination =
                objINIFile.GetString(strSection, "Beacon Destination", "WL2KUsers")
            objPortProperties.BeaconPath = objINIFile.GetString(strSection, "Beacon Path", "")
            objPortProperties.Frequency = objINIFile.GetInteger(strSection, "Frequency", 0)
            objPortProperties.Power = objINIFile.GetInteger(strSection, "Power", 25)
            objPortProperties.AntHgt = objINIFile.GetInteger(strSection, "Antenna Height", 25)
            objPortProperties.AntennaGain = GetBoundedINIInteger(strSection, "Antenna Gain", 4, 0, 20)
            objPortProperties.OnAirBaud = _
                objINIFile.GetInteger(strSection, "On-Air Baud Rate", 1200)
            objPortProperties.MaxStreams = GetBoundedINIInteger(strSection, "Max Streams", 5, 1, 10)
            objPortProperties.PacketLength = GetBoundedINIInteger(strSection, "Packet Length", 128, 32, 256)
            objPortProperties.MaxFrames = GetBoundedINIInteger(strSection, "Max Outstanding Frames", 2, 1, 7)
            ' The beacon interval is bounded by intMinBeaconTime and intMaxBeaconTime rather than
            ' fixed numbers, and 20 is the default.
            objPortProperties.BeaconInterval =
                GetBoundedINIInteger(strSection, "Beacon Interval", 20, intMinBeaconTime, intMaxBeaconTime)
            objPortProperties.ConnectsDay = objINIFile.GetInteger(strSection, "Connects Day", 0)
            objPortProperties.ConnectsMonth = objINIFile.GetInteger(strSection, "Connects Month", 0)
            objPortProperties.EnableBeacon = objINIFile.GetBoolean(strSection, "Enable Beacon", False)
            ' Ports default to enabled, unlike every other flag in this section, which defaults to
            ' False.
            objPortProperties.PortEnabled = objINIFile.GetBoolean(strSection, "Port Enabled", True)
            objPortProperties.EnableDigipeat = objINIFile.GetBoolean(strSection, "Enable Digipeat", False)
            objPortProperties.AutoOnly = objINIFile.GetBoolean(strSection, "Auto Only", False)
            ' Any ">" in the sign-on text is turned into "." on load. UpdatePortProperties does
            ' the same before saving, so neither path ever hands a ">" on.
            objPortProperties.SignOn = objPortProperties.SignOn.Replace(">", ".")

            Return True

        Catch
            ' As in the other readers, any failure returns False with no log, and the structure is
            ' left partly filled.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one port's settings, choosing the section with the same index rule as
    ''' GetPortProperties. Only the sign-on and the packet length are corrected here. Every other
    ''' value is written as given, and the read-side bounds are not applied.
    ''' </summary>
    Public Function UpdatePortProperties(ByVal objPortProperties As PortProperties, _
        ByVal intPortIndex As Integer) As Boolean
        Dim strSection As String
        If intPortIndex >= 0 Then strSection = "Port " + intPortIndex.ToString() + " Properties" _
        Else strSection = "Vara FM TNC"

        Try
            ' The replacement is made on the parameter itself. Whether the caller sees it depends
            ' on PortProperties being a class or a structure, since it is passed ByVal.
            objPortProperties.SignOn = objPortProperties.SignOn.Replace(">", ".")
            objINIFile.WriteString(strSection, "Sign On", objPortProperties.SignOn)
            objINIFile.WriteString(strSection, "Stat Save Date", objPortProperties.StatSaveDate)
            objINIFile.WriteString(strSection, "Callsign", objPortProperties.Callsign)
            objINIFile.WriteString(strSection, "Beacon Text", objPortProperties.BeaconText)
            objINIFile.WriteString(strSection, "Beacon Destination", objPortProperties.BeaconDestination)
            objINIFile.WriteString(strSection, "Beacon Path", objPortProperties.BeaconPath)
            objINIFile.WriteString(strSection, "Antenna Direction", objPortProperties.AntennaDirection)
            objINIFile.WriteInteger(strSection, "Frequency", objPortProperties.Frequency)
            objINIFile.WriteInteger(strSection, "Power", objPortProperties.Power)
            objINIFile.WriteInteger(strSection, "Antenna Height", objPortProperties.AntHgt)

            objINIFile.WriteInteger(strSection, "Antenna Gain", objPortProperties.AntennaGain)

            objINIFile.WriteInteger(strSection, "On-Air Baud Rate", objPortProperties.OnAirBaud)
            objINIFile.WriteInteger(strSection, "Max Streams", objPortProperties.MaxStreams)
            ' A packet length below 32 is saved as 128, so 0 from an unset field becomes 128.
            ' Values above 256 are written unchanged and are clamped only when read back.
            If objPortProperties.PacketLength < 32 Then objPortProperties.PacketLength = 128

            objINIFile.WriteInteger(strSection, "Packet Length", objPortProperties.PacketLength)

            objINIFile.WriteInteger(strSection, "Max Outstanding Frames", objPortProperties.MaxFrames)
            objINIFile.WriteInteger(strSection, "Beacon Interval", objPortProperties.BeaconInterval)
            objINIFile.WriteInteger(strSection, "Connects Day", objPortProperties.ConnectsDay)
            objINIFile.WriteInteger(strSection, "Connects Month", objPortProperties.ConnectsMonth)
            objINIFile.WriteBoolean(strSection, "Port Enabled", objPortProperties.PortEnabled)
            objINIFile.WriteBoolean(strSection, "Enable Beacon", objPortProperties.EnableBeacon)
            objINIFile.WriteBoolean(strSection, "Auto Only", objPortProperties.AutoOnly)
            objINIFile.WriteBoolean(strSection, "Enable Digipeat", objPortProperties.EnableDigipeat)

            Return True
        Catch
            ' Unlike the TNC and site updates, a failure here is not logged. The caller only gets
            ' False, and values written before the failure remain.
            Return False
        End Try
    End Function

End Class
