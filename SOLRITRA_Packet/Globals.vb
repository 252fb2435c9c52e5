Option Compare Text
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports nsoftware.IPWorks
Imports SyslogLib
Imports System.Threading
Imports WinlinkInterop
Imports WinlinkInterop.Enumerations
Imports WinlinkServiceClasses

Public Module Globals
    Public strAlphaNumerics As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ-0123456789"
    Public strHamTelnetPassword As String = "YOUR_HAM_TELNET_PASSWORD"
    Public strMarsTelnetPassword As String = "YOUR_MARS_TELNET_PASSWORD" 'This is a common password for several programs
    Public strMARSServiceCode As String = "YOUR_MARS_SERVICE_CODE"
    Public strEmCommServiceCode As String = "EMCOMM"
    Public strPublicServiceCode As String = "PUBLIC"

    Public strProductName As String 'Our product name in the registry
    Public strProductVersion As String      'The version of our product built from the most recent autoupdate file
    Public strExecutionDirectory As String 'The program's data directory 
    Public strDataDirectory As String 'The application's data directory 
    Public strLogDirectory As String 'The logging directory for AGWPE and HF connections

    Public strUniqueID As String 'machine ID to identify this program on the WL2K server.
    Public strLocalIPAddresses() As String
    Public strLocalIPAddress As String = "Default" 'When Cfg_NumberOfSockets is set to 1, this is the used address.
    Public strAutoupdateStatus As String = ""                       'Derived from PerformAutoupdate This is the controller to determine when we can exit the program.

    Public strNewAUVersion As String 'Version of autoupdate file on server
    Public strVaraTNCAddress As String = "127.0.0.1" 'Default to same machine for all Vara versions
    Public strVaraFMBaudRate As String = "1200"
    Public strVaraFMConnectionRate As String = "1200" 'Desired minimum baud rate when starting a first connection
    Public strVaraProgramFile As String = "C:\Vara FM\VaraFM.exe"
    Public strVaraSignOn As String = ""
    Public strKISSmodem As String = ""
    Private strPasswordKey As String = "YOUR_PASSWORD_KEY" 'String to encrypt/decrypt passwords in secure registry

    Public strNoTNC As String = "(None - No packet channels, Vara FM only)"
    Public strOldIniFile As String = ""

    Public blnMars As Boolean '(MARS callsign is used for login to WL2K server)
    Public blnStartMinimized As Boolean 'Start minimized
    Public blnProgramClosing As Boolean 'A shutdown has been initiated. We can start node closure operations.
    Public blnNewUpdateAvailable As Boolean 'An autoupdate file has been downloaded but was not installed
    Public blnSomePortsEnabled As Boolean
    Public blnEnableFileMenu As Boolean 'Use of File menu is active.
    Public blnManualUpdate As Boolean
    Public blnDownloadingUpdates As Boolean = False 'Set when updates are being downloaded
    Public blnAutoupdateRestart As Boolean = False 'Set when we need to restart to run an updated version
    Public blnInhibitAutoupdate As Boolean = False
    Public blnRunningInTestMode As Boolean = False
    Public blnVersionPostOK As Boolean = False
    Public blnAutoupdateTest As Boolean '/SAUT switch - used in test mode
    Public blnAutoupdateForce As Boolean
    Public blnChannelReportNeeded As Boolean = False
    Public blnEnableSecureServerLogin As Boolean = True
    Public blnEnableLogging As Boolean = True
    Public blnForceInternetTest As Boolean = True
    Public blnShuttingDown As Boolean = False
    Public blnUserInteractive As Boolean = Environment.UserInteractive OrElse Environment.GetEnvironmentVariable("DISPLAY") <> "" 'Mono reports no interactive session, so there a display counts as one
    Public blnDebugWinlinkInterop As Boolean = False
    Public thrUpdate As Thread = Nothing
    Public blnAbortAU As Boolean
    Public blnOfflineNotifyActive As Boolean = False 'Remote server is watching local program for error events

    Public blnEnableVaraFM As Boolean = False
    Public blnLaunchVaraFM As Boolean = True 'Set to false if you want to start Vara FM manually before starting SOLRITRA Packet. You must run SOLRITRA Packet once to change this from True to False
    Public blnFirstStartOfVaraFM As Boolean = True
    Public blnVaraLog As Boolean = True 'Log all data sent to Vara FM program
    Public blnKISSmodemEnable As Boolean = False
    Public blnRestartServer As Boolean = False

    Public intMinBeaconTime As Integer = 10
    Public intMaxBeaconTime As Integer = 1440
    Public intComCloseTime As Integer = 200 ' Com port close and open time in milliseconds. This can vary by several milliseconds
    Public intVaraCommandPort As Integer = 8300
    Public intVaraDataPort As Integer = 8301

    Public lstCallSign As New List(Of String)

    Public dttTNCTimestamp As Date 'The time of the most recently received packet on any conncted port
    Public dttNextWatchPing As Date = Date.MaxValue
    Public dttLastIniBackup As Date = Date.MinValue

    Public cllFastStart As New Collection 'Holds data for immediate start-ups in fast start test mode

    Public queMainDisplay As Queue = Queue.Synchronized(New Queue) 'Use for sending events to the UI from background processes (must be synchronized)

    Public queTNCEvents As Queue = Queue.Synchronized(New Queue) 'Use for sending events to the TNC tab
    Public queTCPEvents As Queue = Queue.Synchronized(New Queue) 'Use for sending events to the TNC tab

    Private queMQTT As New ConcurrentQueue(Of MQTTparams)

    Public objSOLRITRAPacketProperties As New SOLRITRAPacketProperties
    Public objAutoupdate As Autoupdate = Nothing
    Public objReports As StatusReport
    Public objDatabaseLock As New Object 'Used to lock the database to prevent concurrent memory accesses to channel records.
    Public objINIFileLock As New Object 'Used to lock the ini file.
    Public objINIFile As New INIFile 'class to help manage the program's settings file
    Public WithEvents objServer As ITNCDriver
    Public WithEvents objVaraFMServer As ITNCDriver
    Public objUptime As DateTime = DateTime.UtcNow
    Public objWL2KInterop As WinlinkInterop.WinlinkInterop = Nothing
    Public objRequestSysopInfo As RequestSysopInfo = Nothing
    Public thrMQTT As Thread = Nothing 'Separate thread to report to the Winlink global nofitication system via MQTT
    Private objWinlinkSyslog As Syslog = Nothing 'Syslog class for use with Winlink

    Public stcSiteProperties As SiteProperties
    Public stcTNCProperties As TNCProperties
    Public stcPortProperties(1) As PortProperties
    Public stcVaraPortProperties As PortProperties

    Public dttLastVersionPost As Date = Now.AddDays(-2)

    Public Const intMaxFrequencyMHz As Integer = Integer.MaxValue \ 1000000 'Frequencies are kept in Hz in an Integer, so up to 2147 MHz

    Public Structure ChannelRecord
        Public Callsign As String
        Public Gridsquare As String
        Public Frequency As Integer
        Public Mode As WL2KOperatingMode
        Public OnAirBaud As Integer
        Public Power As Integer
        Public AntHeight As Integer
        Public AntGain As Integer
        Public AntDirection As Integer
        Public OperatingHours As String
        Public Group As WL2KGroupReference
        Public ServiceDesignator As String
        Public AutoOnly As Boolean
        Public Vara As Boolean
    End Structure

    Public Enum enmServiceCodeType
        UndefinedSct
        PublicSct
        PrivateSct
        EmCommSct
        CustomSct
    End Enum
    Public Structure SiteProperties
        Public UseAGWPE As Boolean
        Public UseLANRAVIO32 As Boolean
        Public UseVaraFM As Boolean
        Public BaseCall As String
        Public GridSquare As String
        Public Password As String
        Public blnSecureServerLogin As Boolean '                 This is set if Winlink Remote System Administration name and password are used
        Public SysopName As String
        Public SysopEmail As String
        Public SysopWebsite As String
        Public PhoneNo As String
        Public StreetAdd1 As String
        Public StreetAdd2 As String
        Public City As String
        Public State_Province As String
        Public Country As String
        Public PostalCode As String
        Public AddlInfo As String
        Public OperatingHours As String
        Public ServiceCodeType As enmServiceCodeType
        Public ServiceCode As String
        Public Top As Integer
        Public Left As Integer
        Public Width As Integer
        Public Height As Integer
        Public StartMinimized As Boolean
        Public PrimarySplitter As Integer
        Public SecondarySplitter As Integer
        Public AutoOnly As Boolean
        Public ArchiveLogs As Boolean
        Public LogFilesExpireDays As Integer
        Public UseSOLRITRARelay As Boolean
        Public UseTestCMS As Boolean
        Public SOLRITRARelayAddress As String
        Public blnDoIoTrace As Boolean
        Public TCPTimeout As Integer
        Public BypassDNS As Boolean
        Public PrivateStation As Boolean
        Public blnReportDisabledChannels As Boolean
        Public blnUpdateNotify As Boolean
        Public strDNSServer As String
        Public blnRegistered As Boolean
        Public blnGotSysopInfo As Boolean
        Public intOfflineWatchHours As Integer
        Public strOfflineWatchEmails As String
        Public strOfflineWatchSiteID As String
        Public intDisconnectDelay As Integer 'Disconnect delay in seconds. If this is greater than zero, put a remote NOOP between each low level frame command so that the final frame is not acknowledged before the final frame of the new packet.
        Public SsidPostOffice As String 'Per user adjustable SSID.
        Public SsidRadioOnly As String 'Per user adjustable SSID.

    End Structure
    Public Structure TNCProperties
        Public TNCType As String
        Public SerialPort As String  'Serial port to which TNC is attached: COM1, COM2, etc.
        Public SerialBaudRate As String 'Speed of serial port to which TNC is attached: 19200, etc.
        Public TNCConfigFile As String  'Initialization file to which TNC is attached
        Public AGWIPAdd As String     'Other computer's IP address if this computer uses and IP protocol for AGWPE
        Public AGWIPPort As Integer
        Public AGWID As String        'ID to be used when signing on to AGW after connection
        Public AGWPassword As String  'Password to be used when signing on to AGW after connection
        Public AGWRemote As Boolean
        Public AGWPath As String
        Public AGWCallsign As String
        Public NumberOfPorts As Integer
        Public LANRAVIOSessions As Integer 'Number of LANRAVIO sessions that user should provision
        Public LANRAVIOApplMask As Integer 'Bit-mapped word to identify appl mask for program.
        Public LogInitialization As Boolean
        Public TCPPort As Integer 'Data port for telnet session
        Public TCPHost As String 'Host name for telnet session
    End Structure

    Public Structure PortProperties
        'General port parameters
        Public PortEnabled As Boolean
        Public Callsign As String
        Public Frequency As Integer     'Frequency in Hz

        'Modem/radio setup
        Public Power As Integer
        Public AntHgt As Integer
        Public AntennaDirection As String
        Public AntennaGain As Integer
        Public OnAirBaud As Integer

        'TNC setup
        Public MaxStreams As Integer 'Max streams for AGWPE
        Public PacketLength As Integer
        Public MaxFrames As Integer

        'Beacon setup
        Public EnableBeacon As Boolean
        Public EnableDigipeat As Boolean
        Public BeaconText As String
        Public BeaconDestination As String
        Public BeaconPath As String
        Public BeaconInterval As Integer

        'Port statistics
        Public ConnectsDay As Integer
        Public ConnectsMonth As Integer
        Public StatSaveDate As String

        'Rare parameters
        Public SignOn As String 'By default, set to "-***-"
        Public AutoOnly As Boolean
        Public Vara As Boolean 'Not populated in stcPortproperties. Used for channel definition, only.
    End Structure

    Public Structure ConnectedCall
        Dim ConnectionId As Integer
        Dim Callsign As String
        Dim Port As Integer
        Dim Stream As String           'String for communications back to the AGW
        Dim FramesOutstanding As Integer ' Total of all unacknowledged I-frames on this connection
        Dim TelnetConnection As TelnetConnection            'Pointer to telnet stream
        Dim OutboundQueue As Queue     'Holds the packet of telnet data, if any, until I can send it. We can reconstruct the packet as a byte array and accumulate until it's time to send it to the client.
        Dim LANRAVIOStream As Integer       'Holds our 1-byte LANRAVIO32 stream ID
    End Structure

    Public Enum ELinkStates
        Undefined
        Connecting      'Client is connecting
        Callsign        'Client has connected on a socket, we've rx'd a callsign line and sent the prompt for the password
        GatewayLogin    'A gateway account login just finished and i'm waiting for a response 
        Password        'I've rx'd a password response
        Connected       'Actively connected to CMS via another socket
        DisconnectPending
        Disconnect
    End Enum

    ' Structure to manage telnet connections independent of the various TNCs
    ' Each telnet connection from a client has one TelnetData instance
    ' Following connection parameters are exchanged between main program and telnet.
    Public Structure TelnetData
        Dim Data() As Byte              ' data to be sent
        Dim ConnectionID As Integer     ' connection ID of client
        Dim State As ELinkStates               'Current product state.
        Dim TelnetServer As String
    End Structure

    ' Class to hold display data
    Public Structure DisplayData
        Dim Callsign As String
        Dim StartTime As Date
        Dim TelnetServer As String
        Dim ConnectionID As Integer
    End Structure

    ''' <summary>
    ''' Gets the integer value for the INI key, possibly replaces it with the default value.
    ''' </summary>
    ''' <param name="strSection">Name of the section of the INI file</param>
    ''' <param name="strKey">Name of the key in the section of the file.</param>
    ''' <param name="intDefaultValue">Default value</param>
    ''' <param name="intMinimum">Minimum value if nothing has been entered previously.</param>
    ''' <param name="intMaximum">Maximum value if nothing has been entered previously.</param>
    ''' <returns></returns>
    Public Function GetBoundedINIInteger(ByVal strSection As String, ByVal strKey As String, ByVal intDefaultValue As Integer,
                                         ByVal intMinimum As Integer, ByVal intMaximum As Integer) As Integer
        Dim intTestValue As Integer
        intTestValue = objINIFile.GetInteger(strSection, strKey, intDefaultValue)
        If intTestValue >= intMinimum AndAlso intTestValue <= intMaximum Then
            Return intTestValue
        Else
            Logs.WriteTNCEvents("*** Invalid ini value " & "[" & strSection & "] " & strKey & "=" & intTestValue.ToString & ". Restoring default " & intDefaultValue.ToString & ".")
            objINIFile.WriteInteger(strSection, strKey, intDefaultValue)
            objINIFile.Flush()
            Return intDefaultValue
        End If
    End Function

    ''' <summary>
    ''' Returns the UTC time as a string with the format yyyy\/MM\/dd HH:mm
    ''' </summary>
    ''' <returns></returns>
    Public Function Timestamp() As String
        Return Format(DateTime.UtcNow, "yyyy\/MM\/dd HH:mm")
    End Function

    ''' <summary>
    ''' Returns the UTC time as a string with the format yyyy\/MM\/dd HH:mm:ss
    ''' </summary>
    ''' <returns></returns>
    Public Function TimestampEx() As String
        Return Format(DateTime.UtcNow, "yyyy\/MM\/dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Reformats a date in the correct format for a WL2K packet exchange
    ''' </summary>
    ''' <param name="dttDate"></param>
    ''' <returns></returns>
    Public Function FormatDate(ByVal dttDate As DateTime) As String
        Return Format(dttDate, "yyyy/MM/dd HH:mm")
    End Function

    ''' <summary>
    ''' Reformats a date in the correct format for a WL2K packet exchange
    ''' </summary>
    ''' <param name="dttDate"></param>
    ''' <returns></returns>
    Public Function FormatDateEx(ByVal dttDate As DateTime) As String
        Return Format(dttDate, "yyyy/MM/dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Reformats a string date in the correct format for a WL2K packet exchange
    ''' </summary>
    ''' <param name="strDate"></param>
    ''' <returns></returns>
    Public Function FormatDate(ByVal strDate As String) As String
        Return Format(CDate(strDate), "yyyy/MM/dd HH:mm")
    End Function

    ''' <summary>
    ''' Tests formatting for US red-white-blue (m/d/y time) and reorders items if necessary. Leaves others as they are.
    ''' </summary>
    ''' <param name="strSource">Original format date (starting d/m/y time or m/d/y time)</param>
    ''' <returns>Date formatted and in WL2K format</returns>
    ''' <remarks>This will incorrectly format dates in the first 12 days of the month but this is the only work-around available to us.</remarks>
    Public Function ReformatDate(ByVal strSource As String) As String
        Dim strParts() As String
        Dim strDate() As String
        strSource = Trim(strSource)
        If IsDate(strSource) Then
            Try
                strParts = strSource.Split("/"c)             'On entry, parts should be month/day/year time
                If CLng(strParts(0)) <= 12 Then              'One possible ambiguity is that the first two digits are both <= 12. We've solved this by choosing to correct these dates, as we must pick one or the other
                    strDate = strParts(2).Split(" "c)
                    If UBound(strDate) = 0 Then             'If no time, allocate two cells to prevent index from being outside bounds
                        ReDim Preserve strDate(1)
                    End If
                    Return Trim(strDate(0) & "/" & strParts(0) & "/" & strParts(1) & " " & strDate(1))    'After this, it's day/month/year time
                Else
                    Return strSource                    'No change
                End If
            Catch
                WriteException("[3365] " & strSource & " " & Err.Description, True)
                Return strSource               'No change. How could this ever happen?
            End Try
        Else
            Return strSource        'No change
        End If
    End Function

    ''' <summary>
    ''' Returns a string with the current date and time properly formatted for Winlink commands
    ''' </summary>
    Public Function FormatNetTime() As String
        Return Format(DateTime.UtcNow, "yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Parses a WL2K format date/time group and returns a date as a UTC date
    ''' </summary>
    ''' <param name="strDate"></param>
    Public Function ParseNetworkDate(ByVal strDate As String, Optional dttDefaultDate As Date = #1/1/1990#, Optional strComment As String = "") As Date
        Dim dttDate As DateTime
        Dim enUSculture As System.Globalization.CultureInfo
        If strDate Is Nothing Then        'Test for null string
            Return dttDefaultDate
        End If
        If strDate.Length <> 14 Then      'Test for incorrect date format
            Return dttDefaultDate
        End If
        enUSculture = System.Globalization.CultureInfo.InvariantCulture
        Try
            dttDate = DateTime.ParseExact(strDate, "yyyyMMddHHmmss", enUSculture)
        Catch
            If dttDefaultDate = #1/1/1990# Then 'default January 1, 1990 flags this as a required field
                dttDate = DateTime.UtcNow
            Else
                dttDate = dttDefaultDate     'This is not a required field so an incorrect date is simply ignored.
            End If
        End Try
        Return dttDate
    End Function

    Public Function FormatNetworkDate(ByVal dttDate As DateTime) As String
        Return Format(dttDate, "yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Converts a string to a byte array. Supports serial port operations.
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    Public Function GetBytes(ByVal strText As String) As Byte()
        Dim bytText() As Byte
        ReDim bytText(strText.Length - 1)
        For varI As Integer = 0 To bytText.Length - 1
            bytText(varI) = Asc(strText.Substring(varI, 1))
        Next
        Return bytText
    End Function

    ''' <summary>
    ''' Converts a byte array (up to a null byte) to string. Selects only to first null character.
    ''' </summary>
    ''' <param name="bytBuffer">Byte array to be converted to a string</param>
    ''' <param name="intFirst">First element of byte array to be converted</param>
    ''' <param name="intLast">Last array element to be converted. If this is missing, it defaults to end of file.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetString(ByVal bytBuffer() As Byte,
                              Optional ByVal intFirst As Integer = 0,
                              Optional ByVal intLast As Integer = -1) As String
        Dim strIn As New System.Text.StringBuilder
        Dim bytChar As Byte 'Current byte being processed

        If intFirst > bytBuffer.GetUpperBound(0) Then Return ""
        If intLast = -1 Or intLast > bytBuffer.GetUpperBound(0) Then
            intLast = bytBuffer.GetUpperBound(0)
        End If
        For varI As Integer = intFirst To intLast
            bytChar = bytBuffer(varI)
            If bytChar = 0 Then Exit For                'This is an end of line
            strIn.Append(Chr(bytChar))                  'This is a printable character
        Next
        Return strIn.ToString
    End Function

    ''' <summary>
    ''' Converts a byte array (up to a null byte) to string. Selects only to first null character.
    ''' </summary>
    ''' <param name="bytBuffer">Byte array to be converted to a string</param>
    ''' <param name="intFirst">First element of byte array to be converted</param>
    ''' <param name="intLast">Last array element to be converted. If this is missing, it defaults to end of file.</param>
    ''' <returns></returns>
    ''' <remarks>This function replaces zero bytes with strings and CR values with greater-than symbols in order to simplify debugging.</remarks>
    Public Function DebugBuffer(ByVal bytBuffer() As Byte,
                              Optional ByVal intFirst As Integer = 0,
                              Optional ByVal intLast As Integer = -1) As String
        Dim strIn As New System.Text.StringBuilder
        Dim bytChar As Byte 'Current byte being processed

        If intFirst > bytBuffer.GetUpperBound(0) Then Return ""
        If intLast = -1 Or intLast > bytBuffer.GetUpperBound(0) Then
            intLast = bytBuffer.GetUpperBound(0)
        End If
        For varI As Integer = intFirst To intLast
            bytChar = bytBuffer(varI)
            If bytChar <> 0 And bytChar <> 13 Then
                strIn.Append(Chr(bytChar))                  'This is a printable character
            ElseIf bytChar = 0 Then
                strIn.Append("~")                           'NUL character - end of text line
            Else
                strIn.Append("<")                           'CR character - end of frame
            End If
        Next
        Return strIn.ToString
    End Function

    ''' <summary>
    ''' Computes a 32-bit integer from a byte array in LSB first format
    ''' </summary>
    ''' <param name="Buffer"></param>
    ''' <param name="Index"></param>
    ''' <returns></returns>
    Public Function ComputeLengthL(ByVal Buffer() As Byte, ByVal Index As Integer) As Integer
        Dim intLength As Integer = 0
        For i As Integer = 0 To 3
            intLength = intLength + Buffer(i + Index) * 256 ^ i
        Next
        Return intLength
    End Function

    ''' <summary>
    ''' Converts a 32-bit integer to a 4-byte array with LSB first format
    ''' </summary>
    ''' <param name="lLength"></param>
    ''' <returns></returns>
    Public Function ComputeLengthB(ByVal lLength As Long) As Byte()
        Dim l As Long = lLength 'Use a variable to change the value
        Dim r As Long           'Remainder
        Dim bytLength(3) As Byte
        For varI = 1 To 4
            r = l \ CInt(256 ^ (4 - varI))
            l = l - CInt(r * 256 ^ (4 - varI))
            bytLength(4 - varI) = r
        Next
        Return bytLength
    End Function

    ''' <summary>
    ''' Concatenates two byte arrays and returns the concatenated array in the first array.
    ''' </summary>
    ''' <param name="bytOriginal">Byte array to which the second is appended. Returned value is the appended byte array</param>
    ''' <param name="bytToAdd">Byte array to be added to the end of the first array.</param>
    Public Sub ConcatanateByteArrays(ByRef bytOriginal() As Byte, ByVal bytToAdd() As Byte)
        Dim intOldLength As Integer

        intOldLength = bytOriginal.Length
        ReDim Preserve bytOriginal(bytOriginal.Length + bytToAdd.Length - 1)
        Array.Copy(bytToAdd, 0, bytOriginal, intOldLength, bytToAdd.Length)        'Copy source to destination

    End Sub

    ''' <summary>
    ''' Returns a 12-character cryptographically random alphanumeric string.
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetNewRandomMid() As String
        Dim options As String = "1234567890ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim randomGenerator As New System.Security.Cryptography.RNGCryptoServiceProvider
        Dim byt(11) As Byte ' 12 characters, same as SOLRITRA Express
        Dim strBuilder As New System.Text.StringBuilder
        randomGenerator.GetBytes(byt)
        'Function for creating random MID.
        '<http://stackoverflow.com/questions/730268/unique-random-string-generation>
        For Each b In byt
            strBuilder.Append(options.Substring(b Mod 36, 1))
        Next
        Return strBuilder.ToString
    End Function

    ''' <summary>
    ''' Returns a string in which illegal SQL characters have been converted to the proper escape sequences
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    Public Function StringToSQL(ByVal strText As String) As String
        Return Replace(Replace(strText, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Convert a string in RFC822 format to a UTC date/time
    ''' </summary>
    ''' <param name="sDate">Date in correct format</param>
    ''' <returns>Date in UTC format.</returns>
    ''' <remarks>The correct format is Sat, 07 Sep 2002 09:42:31 GMT, hh:mm:ss can vary but must be in 24-hour time. 'GMT' can also be +mmmm or -mmmm.</remarks>
    Public Function RFC822DateToDate(ByVal sDate As String) As DateTime
        Dim dt As DateTime
        Dim varI As Integer
        Dim varS As String
        Dim varA() As String
        Dim varM As Integer
        Dim varT As Integer
        Dim Add As Boolean
        Dim Offset As Integer
        Dim StartAddr As Integer

        If sDate.IndexOf(",") < 0 Then
            sDate = "---, " & sDate
        End If
        varS = "   JANFEBMARAPRMAYJUNJULAUGSEPOCTNOVDEC"
        varA = sDate.Split(" ")                                             'GMT format is Sat, 07 Sep 2002 09:42:31 GMT
        StartAddr = 0
        Offset = 0
        Add = True
        Try
            varI = varS.IndexOf(varA(2).ToUpper) \ 3                        'months
            If varI < 1 Then Return DateTime.UtcNow
            dt = CDate(varA(3) & "/" & CStr(varI) & "/" & varA(1) & " " & varA(4))   'build date in proper format
            Select Case varA(5)                                             'analyze time zone offset and apply it.
                Case "UT", "GMT", "Z"
                    '
                    '   No change
                    '
                Case "A"
                    varM = 1
                Case "M"
                    varM = 12
                Case "N"
                    Add = False
                    varM = 1
                Case "Y"
                    Add = False
                    varM = 12
                Case "EDT"
                    varM = 4
                Case "EST", "CDT"
                    varM = 5
                Case "CST", "MDT"
                    varM = 6
                Case "MST", "PDT"
                    varM = 7
                Case "PST"
                    varM = 8
                Case Else
                    If varA(5).Substring(0, 1) <> "-" Then Add = False
                    varM = CInt(varA(5).Substring(1, 2))
                    varT = CInt(varA(5).Substring(3, 2))
            End Select
            If Add Then                                                     'computed zone offset if any
                dt = dt.AddHours(varM)
                dt = dt.AddMinutes(varT)
            Else
                dt = dt.AddHours(-varM)
                dt = dt.AddMinutes(-varT)
            End If
            Return dt
        Catch
            Return DateTime.UtcNow
        End Try
    End Function

    ''' <summary>
    ''' Convert a UTC date/time to a date in RFC822 format
    ''' </summary>
    ''' <param name="dtUTCDate">Date in UTC format</param>
    ''' <returns>Date in RFC822 format</returns>
    ''' <remarks>The correct format is Sat, 07 Sep 2002 09:42:31 GMT, hh:mm:ss can vary but must be in 24-hour time. 'GMT' can also be +mmmm or -mmmm.</remarks>
    Public Function DateToRFC822Date(ByVal dtUTCDate As DateTime) As String
        Dim strDays As String = "SunMonTueWedThuFriSat"
        Dim strMonths As String = "JanFebMarAprMayJunJulAugSepOctNovDec"

        Return strDays.Substring(3 * dtUTCDate.DayOfWeek, 3) & ", " &
        Format(dtUTCDate, "dd") & " " &
        strMonths.Substring(3 * (dtUTCDate.Month - 1), 3) & " " &
        Format(dtUTCDate, "yyyy") & " " &
        Format(dtUTCDate, "HH:mm:ss") & " " &
        "-0000"

    End Function

    ''' <summary>
    '''  Function removes text between double quotes and stuff in parentheses
    '''  and between < and > from SMTP address and returns the result.
    ''' </summary>
    ''' <param name="strLine">Address to be parsed</param>
    ''' <returns>Callsign converted to uppecase with any surrounding brackets and spaces removed.</returns>
    Public Function ParseAddress(ByVal strLine As String) As String
        Dim varI As Integer    'Position of next bracket
        Dim varJ As Integer    'Position of matching close bracket

        Try
            varI = strLine.IndexOf("""")
            If varI > -1 Then
                varJ = strLine.Substring(varI + 1).IndexOf("""")       'double double quote terminator
                If varJ > -1 Then
                    strLine = strLine.Replace(strLine.Substring(varI, varJ + 2), "").Trim
                ElseIf strLine.IndexOf("<") = -1 Then                      'We aren't using an angle-bracket address scheme
                    '
                    '  This is a test to see if a quote character is used instead of an apostrophe in a quoted string. 
                    '
                    '  Correct use of quotes encloses the display name, with the address in angle brackets.
                    '  An unbalanced quote without angle brackets can't be parsed.
                    '
                    Return ""         'Stuff within quotes wasn't properly quoted and an address wasn't enclosed in brackets either
                End If
            End If
            varI = strLine.IndexOf("(")                                  'Now check for phrase in parentheses
            If varI > -1 Then
                varJ = strLine.Substring(varI + 1).IndexOf(")")     'Find the close paren
                If varJ > -1 Then
                    strLine = strLine.Replace(strLine.Substring(varI, varJ + 2), "").Trim
                ElseIf strLine.IndexOf("<") = -1 Then
                    Return ""     'Stuff within parentheses wasn't properly parenthesised
                End If
            End If
            strLine = strLine.Trim
            varI = strLine.IndexOf("<")
            If varI <> -1 Then                                           'Check for <  > address
                varI = varI + 1                                          'Skip past the <
                varJ = strLine.IndexOf(">")
                If varJ <> -1 Then
                    strLine = strLine.Substring(varI, varJ - varI).Trim
                Else
                    Return ""                                            'Invalid address
                End If
            End If
            If strLine.IndexOf(":") = -1 Then                            'If we are just processing To: or Subject: lines, there won't be a colon
                Return strLine.Trim                                        'All that remains at this point is the callsign.
            Else
                Return strLine.Substring(strLine.IndexOf(":") + 1).Trim
            End If
        Catch
            Return ""                                                     'Invalid address
        End Try
    End Function

    ''' <summary>
    ''' Check for a valid file name, disallowing \ / : * ? " < > or | characters
    ''' </summary>
    ''' <param name="strName">Name to be tested</param>
    ''' <returns>True if legal file name</returns>
    Public Function IsValidFileName(ByVal strName As String) As Boolean
        Dim strIllegalCharacters As String = "\/:*?""<>|"
        For Each c As Char In strName
            If strIllegalCharacters.IndexOf(c) <> -1 Then
                MsgBox("The characters " & strIllegalCharacters & " are not allowed in file, account, or channel names.", MsgBoxStyle.Information)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns our total uptime in formatted text format
    ''' </summary>
    ''' <returns></returns>
    Public Function GetUptime() As String
        Dim span As TimeSpan = (DateTime.UtcNow.Subtract(objUptime))
        Return String.Format("Uptime: {0:d} {1:d2}:{2:d2}:{3:d2}", span.Days, span.Hours, span.Minutes, span.Seconds)
    End Function

    ''' <summary>
    '''  Function tests a callsign for validity
    ''' </summary>
    ''' <param name="strCallsign">Callsign to be tested for validity</param>
    ''' <returns>Boolean as to whether the callsign is valid</returns>
    ''' <remarks>This doesn't check for unallocated calls but does check for WL2K</remarks>
    Public Function IsValidHamCallsign(ByVal strCallsign As String) As Boolean
        Dim blnDigitFound As Boolean
        Dim strParts() As String
        Dim varChar As Char

        strCallsign = strCallsign.ToUpper.Trim
        If strCallsign = "WL2K" Then Return False             'This isn't valid
        For Each varChar In strCallsign                       'Test each character in response
            If strAlphaNumerics.IndexOf(varChar) = -1 Then    'When we find a nonalphanumeric (except for hyphen) return False
                Return False
            End If
        Next varChar
        If strCallsign.Length > 10 Then Return False          'Test for tactical call or overlong string
        strParts = strCallsign.Split("-"c)
        If strParts.Length > 2 Then Return False              'Too many hyphens
        If strParts(0).Length < 3 Or strParts(0).Length > 7 Then Return False     'The base call must be between 3 and 7 characters
        For Each strChar As String In strParts(0).Substring(0, Math.Min(4, strParts(0).Length))       'Only test the first four characters
            If strAlphaNumerics.Substring(27).IndexOf(strChar) <> -1 Then
                blnDigitFound = True
            End If
        Next
        If Not blnDigitFound Then Return False                'One of the first four characters must be a digit
        If strParts.Length = 2 Then                           'If there's an SSID, it must be a digit or two-digit number
            If strParts(1).Length < 1 Or strParts(1).Length > 2 Then
                Return False                                  '1 to 2 characters only allowed
            End If
            If Not IsNumeric(strParts(1)) Then
                Return False                                  '  ... either of them numeric
            End If
            If CInt(strParts(1)) < 0 Or CInt(strParts(1)) > 15 Then
                Return False                                  '   0 to 15 only
            End If
        End If
        Return True                                           'If we make it past all of these obstacles, our base call characters are correct.
    End Function

    ''' <summary>
    ''' Test a call sign for validity as a MARS tactical address
    ''' </summary>
    ''' <param name="strCallsign">Tactical call</param>
    ''' <returns>Boolean indicating MARS callsign</returns>
    Public Function IsMARSCallsign(ByVal strCallsign As String) As Boolean
        Dim varChar() As Char = strCallsign.ToUpper.ToCharArray
        Try
            If varChar(0) = "M"c Then Return False
            If (varChar(0) >= "A"c And varChar(0) <= "Z"c) AndAlso (varChar(1) >= "A"c And varChar(1) <= "Z"c) AndAlso
           (varChar(2) >= "A"c And varChar(2) <= "Z"c) AndAlso (varChar(3) >= "0"c And varChar(3) <= "9"c) Then
                Return True
            End If
        Catch
            'This is a fail-safe scheme. Any error means the call isn't accepted.
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Function tests a call sign to see if it's a Winlink 2000 registered call.
    ''' </summary>
    ''' <param name="strCallsign">Callsign to be tested</param>
    ''' <returns>True if callsign is valid, false otherwise</returns>
    ''' <remarks>This is host to host. No calls to GetInformation are made.</remarks>
    Public Function IsValidCallsign(ByVal strCallsign As String) As Boolean

        If objWL2KInterop Is Nothing Then Return True           'Just for those cases where WL2WK client hasn't been initialized
        Return objWL2KInterop.IsValidCallsign(strCallsign)

    End Function

    ''' <summary>
    ''' Appends bytSource to the end of bytDestination.
    ''' The array is enlarged to accommodate the new bytes.
    ''' </summary>
    ''' <param name="bytDestination"></param>
    ''' <param name="bytSource"></param>
    Public Sub AppendBuffer(ByRef bytDestination() As Byte, ByVal bytSource() As Byte)
        Dim intOldLength As Integer
        Dim intNewLength As Integer

        If bytSource Is Nothing OrElse bytSource.Length = 0 Then Exit Sub

        Try
            If bytDestination Is Nothing OrElse bytDestination.Length = 0 Then
                ReDim bytDestination(bytSource.Length - 1)
                Array.Copy(bytSource, 0, bytDestination, 0, bytSource.Length)        'Copy source to destination
                Exit Sub
            End If
            intOldLength = bytDestination.Length                                      ' Get new block length
            intNewLength = bytSource.Length                                           ' Add length of new block
            ReDim Preserve bytDestination(intNewLength + intOldLength - 1)
            Array.Copy(bytSource, 0, bytDestination, intOldLength, intNewLength)      'Copy source to destination
        Catch ex As Exception
            WriteException("[Globals.AppendBuffer] exception: " & ex.Message, True)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Convert a byte array to a string. We have to do this to hand it off to the CMS.
    ''' </summary>
    ''' <param name="bytEncoded">Encoded buffer</param>
    ''' <returns>String with same encoded values</returns>
    Public Function ByteArrayToString(ByVal bytEncoded() As Byte) As String
        Return System.Text.Encoding.ASCII.GetString(bytEncoded)
    End Function

    ''' <summary>
    ''' Removes extra spaces and converts a text line to uppercase. 
    ''' </summary>
    ''' <param name="strText">Line to be trimmed</param>
    ''' <returns>Original line with extra spaces removed. </returns>
    ''' <remarks>Pass any commands from the Winlink Client through here before you process them.</remarks>
    Public Function TrimText(strText As String) As String
        strText = strText.ToUpper.Trim
        While strText.Contains("  ")
            strText = strText.Replace("  ", " ")
        End While
        Return strText
    End Function

    ''' <summary>
    ''' Given the baud rate this function returns the operating mode in WL2K parlance.
    ''' </summary>
    ''' <param name="intBaud">Nominal modem baud rate</param>
    ''' <returns>Baud rate in WL2K format</returns>
    Public Function GetPacketModeEnum(intBaud As Integer, blnVara As Boolean) As WL2KOperatingMode
        If blnVara Then
            If intBaud <= 1200 Then
                Return WL2KOperatingMode.VaraFM
            Else
                Return WL2KOperatingMode.VaraFM2
            End If
        Else
            If intBaud <= 1200 Then
                Return WL2KOperatingMode.Packet1200
            ElseIf intBaud <= 2400 Then
                Return WL2KOperatingMode.Packet2400
            ElseIf intBaud <= 4800 Then
                Return WL2KOperatingMode.Packet4800
            ElseIf intBaud <= 9600 Then
                Return WL2KOperatingMode.Packet9600
            ElseIf intBaud <= 19200 Then
                Return WL2KOperatingMode.Packet19200
            ElseIf intBaud <= 38400 Then
                Return WL2KOperatingMode.Packet38400
            Else
                Return WL2KOperatingMode.Packet1200             'Default to this mode if an illegal speed is used. This can only happen through retrieval of a corrupted ini file - we don't allow entry of anything else on just about any machine.
            End If
        End If
    End Function

    ''' <summary>
    ''' Given the baud rate this function returns the Vara FM operating mode in WL2K parlance.
    ''' </summary>
    ''' <param name="intBaud">Nominal modem baud rate</param>
    ''' <returns>Baud rate in WL2K format</returns>
    Public Function GetVaraFMModeEnum(intBaud As Integer) As WL2KOperatingMode
        If intBaud <= 1200 Then
            Return WL2KOperatingMode.VaraFM
        Else
            Return WL2KOperatingMode.VaraFM2
        End If
    End Function

    ''' <summary>
    ''' Test a port name for validity
    ''' </summary>
    ''' <param name="strPortToTest">Port name to be tested</param>
    ''' <returns>Boolean indicating either an allocated port name (True) or an unallocated port name (False)</returns>
    Public Function IsValidPortName(ByVal strPortToTest As String) As Boolean
        Dim arrComs() As String

        arrComs = System.IO.Ports.SerialPort.GetPortNames          'Get the array of allocated ports
        If arrComs.Length > 0 Then
            For Each varCom As String In arrComs
                If varCom = strPortToTest Then Return True         'Return True if the port has been allocated
            Next
        End If
        Return False                                               'The port name isn't in the list of allocated port names
    End Function

    ''' <summary>
    ''' This function converts a string to an antenna direction. -1 means omni, 0 to 359 is a specific antenna direction
    ''' </summary>
    ''' <param name="strDirect">String version of antenna direction in degrees (or -1 for omnidirectional antenna</param>
    ''' <returns></returns>
    Public Function GetAntennaDirection(strDirect As String) As Integer
        Dim intDirect As Integer = 0
        Try
            intDirect = Convert.ToInt32(strDirect)
        Catch

        End Try
        Return intDirect
    End Function

    ''' <summary>
    ''' Function to check numeric fields on a form
    ''' </summary>
    ''' <param name="objForm"></param>
    ''' <param name="objTextBox">pointer to name of field to check</param>
    ''' <param name="blnDouble">set to true to test double, false for integer</param>
    ''' <returns>True if everythign ok, else false for both messages.</returns>
    Public Function CheckNumericField(ByVal objForm As Form, ByVal objTextBox As TextBox,
                                      Optional ByVal blnDouble As Boolean = False) As Boolean
        Dim strFieldName As String
        Dim strDecimalSeparator As String

        strFieldName = objTextBox.Name
        If strFieldName.StartsWith("txt") Or strFieldName.StartsWith("nud") Then
            strFieldName = strFieldName.Substring(3)
        End If

        Dim s As New System.Text.StringBuilder
        Dim blnPrior As Boolean = Char.IsUpper(strFieldName(0))           'Retrieve the case of the field name
        s.Append(strFieldName(0))                                             'This will always be upper case
        For varI As Integer = 1 To strFieldName.Length - 1
            If Char.IsUpper(strFieldName(varI)) And blnPrior = False Then              'If this is a new word starting with upper case, insert a space.
                s.Append(" ")
            End If
            blnPrior = Char.IsUpper(strFieldName(varI))
            s.Append(strFieldName(varI))
        Next
        strFieldName = s.ToString

        'Check for numeric field
        If objTextBox.Text.Trim = "" Then                        'This field must not be missing
            objForm.Cursor = Cursors.Default
            MessageBox.Show("Missing numeric value for " & strFieldName, "Missing value",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            objTextBox.Focus()
            Return False
        End If
        Try
            If blnDouble Then                                         'This is a floating point number
                strDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

                Convert.ToDouble(objTextBox.Text.Trim.Replace(".", strDecimalSeparator).Replace(",", strDecimalSeparator))
            Else
                Convert.ToInt32(objTextBox.Text.Trim)                           'Can the object be converted to an integer without error?
            End If
        Catch
            objForm.Cursor = Cursors.Default
            MessageBox.Show("Invalid numeric value for " & strFieldName, "Invalid number",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            objTextBox.Focus()
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Post a version record to the WL2K server
    ''' </summary>
    ''' <param name="strCallsign">Callsign to use for the post</param>
    ''' <remarks>Be sure to start a separate thread for this call to prevent WL2K from using up the startup time. 
    ''' TestMode and AUdir are global configuration parameters.</remarks>
    Public Sub PostVersionRecord(ByVal strCallsign As String, Optional blnClose As Boolean = False)
        Dim strMsg As String
        Dim strControl As String

        If strCallsign Is Nothing OrElse strCallsign = "" Then Exit Sub
        strMsg = "Checking options"
        Try
            strControl = "*"
            If blnClose Then                          'This is the close out of a gateway
                strControl = strControl & "C"
            Else
                If stcSiteProperties.UseSOLRITRARelay Then
                    strControl = strControl & "R"
                Else
                    strControl = strControl & "N"
                End If
                If stcSiteProperties.UseAGWPE Then                'Optional character specifies agwpe is in use.
                    strControl = strControl & "A"
                Else
                    strControl = strControl & "N"
                End If
                If stcSiteProperties.UseLANRAVIO32 Then                'Optional character specifies LANRAVIO32 is in use.
                    strControl = strControl & "B"
                Else
                    strControl = strControl & "N"
                End If
            End If

            strMsg = "Post to Winlink system"
            If objWL2KInterop IsNot Nothing Then
                strMsg = objWL2KInterop.PostVersionRecord(strCallsign, Application.ProductName, Application.ProductVersion, strControl)
                If strMsg = "" Then                       'Success. Post empty string 
                    dttLastVersionPost = Now              'Get the time of the current post
                    blnVersionPostOK = True
                Else
                    WriteException("[PostVersionRecord 2] " & strMsg, True)
                End If
            End If

            strMsg = "Post to MQTT"
            ReportVersionMQTT(Application.ProductName, Application.ProductVersion, strControl)


        Catch
            WriteException("PostVersionRecord (" & strMsg & ") exception: " & Err.Description, True)
        End Try
    End Sub

    Public Sub ReportVersionMQTT(strProgram As String, strVersion As String, Optional strOtherInfo As String = "")
        Try
            Dim objLatLon As WinlinkInterop.Enumerations.LatitudeLongitude = objWL2KInterop.GridSquareToLatitudeLongitude(stcSiteProperties.GridSquare)
            Dim objVersionReport As New WinlinkMQTT.VersionReport With
            {
                .Timestamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssff"),
                .Callsign = stcSiteProperties.BaseCall,
                .Gridsquare = stcSiteProperties.GridSquare,
                .Latitude = objLatLon.dblLatitude,
                .Longitude = objLatLon.dblLongitude,
                .Program = strProgram,
                .Version = strVersion,
                .OtherInformation = strOtherInfo
            }
            Dim strJson = WinlinkInterop.JsonSerializer(Of WinlinkMQTT.VersionReport).Serialize(objVersionReport)
            SendMQTTReport("winlink/programs/version", strJson)
        Catch

        End Try
    End Sub

    Public Sub ReportEvent(strEvent As String, Optional strOtherInfo As String = "")
        Try
            Dim objEventReport As New WinlinkMQTT.EventReport With
            {
                .Timestamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssff"),
                .[Event] = strEvent,
                .Callsign = stcSiteProperties.BaseCall,
                .Gridsquare = stcSiteProperties.GridSquare,
                .Program = Application.ProductName,
                .Version = Application.ProductVersion,
                .OtherInformation = strOtherInfo
            }
            Dim strJson = WinlinkInterop.JsonSerializer(Of WinlinkMQTT.EventReport).Serialize(objEventReport)
            SendMQTTReport("winlink/programs/event", strJson)
        Catch
        End Try
    End Sub

    Public Sub ReportException(blnImmediate As Boolean,
                               strType As String,
                               strExceptionMessage As String,
                               Optional strStack As String = "",
                               Optional strOtherInformation As String = "")
        If IsThreadAbortExceptionText(strExceptionMessage) OrElse IsThreadAbortExceptionText(strStack) Then Exit Sub
        Try
            Dim objExceptionReport As New WinlinkMQTT.ExceptionReport With
            {
                .Timestamp = DateTime.UtcNow.ToString("yyyyMMddHHmmssff"),
                .Callsign = stcSiteProperties.BaseCall,
                .Gridsquare = stcSiteProperties.GridSquare,
                .Program = Application.ProductName,
                .Version = Application.ProductVersion,
                .ExceptionType = strType,
                .Message = strExceptionMessage,
                .Stack = strStack,
                .OtherInformation = strOtherInformation
            }
            Dim strJson = WinlinkInterop.JsonSerializer(Of WinlinkMQTT.ExceptionReport).Serialize(objExceptionReport)
            If blnImmediate Then
                Dim objMQTT As New WinlinkMQTT.MQTT("iot.winlink.org", 1883, "YOUR_MQTT_USER", "YOUR_MQTT_PASSWORD")
                objMQTT.Publish("winlink/programs/exception", strJson)
            Else
                SendMQTTReport("winlink/programs/exception", strJson)
            End If
        Catch
        End Try
    End Sub

    Public Function IsThreadAbortException(ex As Exception) As Boolean
        While ex IsNot Nothing
            If TypeOf ex Is ThreadAbortException Then
                Return True
            End If
            ex = ex.InnerException
        End While
        Return False
    End Function

    Private Function IsThreadAbortExceptionText(strText As String) As Boolean
        If String.IsNullOrWhiteSpace(strText) Then Return False
        If strText.IndexOf("ThreadAbortException", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If strText.IndexOf("Thread was being aborted", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        Return False
    End Function


    Private Sub SendMQTTReport(strTopic As String, strJson As String)
        Dim objQueItem As New MQTTparams With {.strTopic = strTopic, .strJson = strJson}
        queMQTT.Enqueue(objQueItem)
    End Sub

    Public Class MQTTparams
        Public strTopic As String
        Public strJson As String
        Public intRetryCount As Integer = 0
    End Class

    Public Sub MQTTwork()
        Dim objParam As New MQTTparams
        While blnShuttingDown = False
            While queMQTT.Count > 0 AndAlso objWL2KInterop.HaveInternetConnection("MQTTreport", False)
                If queMQTT.TryDequeue(objParam) Then
                    'We have a report to send. On failure, requeue it for a later pass (up to 20 attempts)
                    Dim blnOK As Boolean = False
                    Try
                        blnOK = New WinlinkMQTT.MQTT("iot.winlink.org", 1883, "YOUR_MQTT_USER", "YOUR_MQTT_PASSWORD").Publish(objParam.strTopic, objParam.strJson) = ""
                    Catch

                    End Try
                    If blnOK = False Then
                        objParam.intRetryCount += 1
                        If objParam.intRetryCount < 20 Then
                            queMQTT.Enqueue(objParam)
                        End If
                        Exit While
                    End If
                Else
                    Exit While
                End If
            End While
            Thread.Sleep(2000)
        End While
    End Sub

    ''' <summary>
    ''' Test whether SOLRITRA Relay is used on this machine and set.
    ''' </summary>
    ''' <returns>True if SOLRITRA Relay is set and has an address.</returns>
    Public Function IsSOLRITRARelayUsed() As Boolean
        'Generic function to tell whether SOLRITRA Relay is used on this machine.

        If stcSiteProperties.UseSOLRITRARelay = False Then Return False                     'This should already have been cleared but just in case
        Return stcSiteProperties.SOLRITRARelayAddress <> ""                                 'Returns True if the field is populated.
    End Function

    ''' <summary>
    ''' Test a 1-5 character base callsign by using the WL2K system to test the call sign validity.
    ''' </summary>
    ''' <param name="strCallsign">Base call or call-SSID.</param>
    ''' <returns>True if base call is known to the WL2K system</returns>
    ''' <remarks>Should only be used during login procedures when we need to determine either whether someone's been 
    ''' assigned the call by FCC or whether WL2K remote administration is required.</remarks>
    Public Function CheckCallsignExists(ByVal strCallsign As String) As Boolean
        If objWL2KInterop.HaveInternetConnection("CheckCallsignExists", False) = False Then Return True         'If there's been an error, return True so logon can proceed.
        Dim strBaseCall As String = GetBaseCallsign(strCallsign)
        Dim accountstatus As WinlinkInterop.Enumerations.AccountValidationCodes = objWL2KInterop.AccountExists(strBaseCall, strBaseCall, True)
        If accountstatus = Enumerations.AccountValidationCodes.FirstTimeUserCanSelectPassword Or
            accountstatus = Enumerations.AccountValidationCodes.FirstTimeUserMustSelectPassword Or
            accountstatus = Enumerations.AccountValidationCodes.InvalidCall Then
            Return False                 'This callsign isn't registered. None is a valid password so anyone can register with this account.
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Test a callsign/password combination
    ''' </summary>
    ''' <param name="BaseCallsign">Call sign to test</param>
    ''' <param name="Password">Password to test</param>
    ''' <returns>True if test is successful (password valid or WL2K missing, else false</returns>
    Public Function CheckCallsignPassword(ByVal BaseCallsign As String,
                                          ByVal Password As String) As Boolean
        If objWL2KInterop.HaveInternetConnection("CheckCallsignPassword", False) = False Then Return True         'If there's been an error, return True so logon can proceed.
        Return objWL2KInterop.ValidatePassword(GetBaseCallsign(BaseCallsign), Password, "")            'This will throw an error if we can't connect to WL2K to test the response.
    End Function


    ''' <summary>
    ''' Check whether this account has gateway access.
    ''' </summary>
    ''' <param name="strCallsign">Callsign to use for the post</param>
    ''' <returns>True if callsign has gateway access, false if it does not</returns>
    Public Function CheckGatewayAccess(ByVal strCallsign As String) As Boolean
        If objWL2KInterop.HaveInternetConnection("CheckGatewayAccess", False) = False Then Return True
        Dim objReply As WinlinkServiceClasses.AccountGatewayAccessGetResponse = objWL2KInterop.CheckGatewayAccess(strCallsign, False)          'Queries the gateway access of this callsign on the server
        If objReply Is Nothing Then
            Return True                                           'Error. Return true so we can post the data
        Else
            Return objReply.GatewayAccess                         'This is true if this callsign is enabled as a server
        End If
    End Function

    ''' <summary>
    ''' Set the Winlink system watch-program indicator
    ''' </summary>
    ''' <returns>"" if no error or error message if there's an error or blank if the offline timer was erased</returns>
    ''' <remarks>Sets the watch program to whatever is currently recorded in the 3 variables above.</remarks>
    Public Function SetOfflineWatchInformation(Optional strOldProgramName As String = "") As String
        Dim strMsg As String
        Try
            'Retrieve the preferences 
            stcSiteProperties.strOfflineWatchSiteID = objINIFile.GetString("Site Properties", "Notify SiteID", "")
            stcSiteProperties.intOfflineWatchHours = objINIFile.GetInteger("Site Properties", "Notify Hours", 0)
            stcSiteProperties.strOfflineWatchEmails = objINIFile.GetString("Site Properties", "Notify Email", stcSiteProperties.SysopEmail)
            If objWL2KInterop.HaveInternetConnection("SetOfflineWatchInformation", False) Then
                Dim strReply As String = ""
                If strOldProgramName = "" Then strOldProgramName = OfflineWatchProgram()
                objWL2KInterop.WatchDelete(stcSiteProperties.BaseCall, stcSiteProperties.Password, strOldProgramName)      'Delete the entry for the previous program name
                blnOfflineNotifyActive = False
                If stcSiteProperties.intOfflineWatchHours > 0 And stcSiteProperties.strOfflineWatchEmails <> "" Then
                    Dim strProgramWatchwatch = OfflineWatchProgram()
                    strReply = objWL2KInterop.WatchSet(stcSiteProperties.BaseCall, stcSiteProperties.Password,
                                                       strProgramWatchwatch,
                                                       stcSiteProperties.intOfflineWatchHours,
                                                       stcSiteProperties.strOfflineWatchEmails)                    'Update the WL2K status page
                    If strReply = "" Then
                        dttNextWatchPing = DateTime.UtcNow.AddSeconds(20)
                        blnOfflineNotifyActive = True
                        WriteTCPEvents("*** Successfully registered program watch for " & OfflineWatchProgram() & "; Offline hours=" & stcSiteProperties.intOfflineWatchHours.ToString & "; e-mails=" & stcSiteProperties.strOfflineWatchEmails)
                    Else
                        strMsg = strReply
                        If stcSiteProperties.Password <> "" Then   'Just in case there's an error, don't report password
                            strMsg = strMsg.Replace(stcSiteProperties.Password, "[password removed]")
                        End If
                        Return strMsg & " (" & stcSiteProperties.BaseCall & ")"
                    End If
                End If
                Return ""
            Else
                Return "You aren't currently connected to the Internet, so program offline watch parameters can't be sent to the Winlink system."
            End If
        Catch
            strMsg = Err.Description
            If stcSiteProperties.Password <> "" Then    'Just in case there's an error, don't report password
                strMsg = strMsg.Replace(stcSiteProperties.Password, "[password removed]")
            End If
            WriteException("Exception in SetOfflineWatchInformation " & strMsg, True)
            Return "Exception in SetOfflineWatchInformation " & strMsg
        End Try
    End Function

    ''' <summary>
    ''' Get current watch program parameters and if they exist, set notification data in globals. 
    ''' </summary>
    ''' <returns></returns>
    Public Function UpdateOfflineWatchInformation() As Boolean
        Dim alstWatch As List(Of WatchRecord)                         'List of servers administered by this user
        Dim strProgram As String
        Dim stcUs As WatchRecord = Nothing

        stcSiteProperties.strOfflineWatchSiteID = objINIFile.GetString("Site Properties", "Notify SiteID", "")
        stcSiteProperties.intOfflineWatchHours = objINIFile.GetInteger("Site Properties", "Notify Hours", 0)
        stcSiteProperties.strOfflineWatchEmails = objINIFile.GetString("Site Properties", "Notify Email", stcSiteProperties.SysopEmail)   'Set e-mail addresses

        'Set safe values

        UpdateOfflineWatchInformation = False
        blnOfflineNotifyActive = False

        If objWL2KInterop.HaveInternetConnection("UpdateOfflineWatchInformation", False) = False Then Exit Function          'We aren't on the Internet
        If stcSiteProperties.BaseCall = "" Then Exit Function                    'There's no callsign value
        If stcSiteProperties.Password = "" Then Exit Function                    'There's no password value either
        alstWatch = objWL2KInterop.WatchList(stcSiteProperties.BaseCall, stcSiteProperties.Password)        'Get an array of watch data for this callsign/paswword pair.
        If alstWatch Is Nothing Then Exit Function                               'We were unable to get a list to watch
        UpdateOfflineWatchInformation = True                                     'If we make it here, it means we've successfully retrieved a watch list

        'Retrieve parameters if any
        strProgram = OfflineWatchProgram()
        For Each stcWatch As WatchRecord In alstWatch                            'Find our line
            If stcWatch.Program = strProgram Then
                stcUs = stcWatch
                Exit For
            End If
        Next

        If stcUs IsNot Nothing Then                                              'If we have a watch entry for us, fill in the intervals in the dialog
            stcSiteProperties.intOfflineWatchHours = stcUs.AllowedTardyHours
            stcSiteProperties.strOfflineWatchEmails = stcUs.NotificationEmails
            objINIFile.WriteString("Site Properties", "Notify Email", stcSiteProperties.strOfflineWatchEmails)
            blnOfflineNotifyActive = True
        Else
            stcSiteProperties.intOfflineWatchHours = 0
        End If
        objINIFile.WriteInteger("Site Properties", "Notify Hours", stcSiteProperties.intOfflineWatchHours)
    End Function


    ''' <summary>
    ''' Computes the offline "watch" program name based on Site ID
    ''' </summary>
    ''' <returns>String containing program name</returns>
    Public Function OfflineWatchProgram() As String
        Dim strProgram As String

        strProgram = "SOLRITRA Packet"                         'This is the program name we are using to manage our entry
        If stcSiteProperties.strOfflineWatchSiteID <> "" Then
            strProgram = strProgram & " - " & stcSiteProperties.strOfflineWatchSiteID
        End If
        Return strProgram
    End Function

    ''' <summary>
    ''' Retrieve the base call sign from a call sign which contains either SSID and/or a tactical call sign component
    ''' </summary>
    ''' <param name="strCallsign">String containing a call sign</param>
    ''' <returns>String containing the base call sign component</returns>
    Public Function GetBaseCallsign(ByVal strCallsign As String) As String
        Dim varParts() As String                               'Holding array

        If strCallsign = "" Then Return ""

        If IsValidTacticalAddress(strCallsign) Then                'Make sure this isn't a valid tactical address which we've mistaken for a base call (test cases can do this)
            Return strCallsign
        End If

        varParts = strCallsign.Trim.Split(".")                 'Eliminate any tactical call sign
        If varParts.Length > 1 Then strCallsign = varParts(0)
        varParts = strCallsign.Trim.Split("-")                 'Retrieve first component
        Return varParts(0).Trim                                'Return the base call along with any necessary characters to the right
    End Function

    ''' <summary>
    ''' Tests a string to see if it is a valid tactical address.
    ''' </summary>
    ''' <param name="strCallsign">String to be tested. It must not include an SSID</param>
    ''' <returns>Boolean indicatng whether the string is a valid tactical address inclusive of any SSID</returns>
    Public Function IsValidTacticalAddress(ByVal strCallsign As String) As Boolean
        Dim strParts() As String
        If String.IsNullOrEmpty(strCallsign) Then
            Return False
        End If

        strCallsign = strCallsign.ToUpper()

        strParts = strCallsign.Split("-"c)
        If strParts(0).Length < 3 Or strCallsign.Length > 12 Then  'Tactical address has at least 3 characters and no more than 12 characters
            Return False
        End If
        If Not Regex.IsMatch(strParts(0), "^[A-Z]*$") Then         'The tactical address has only letters
            Return False
        End If
        If strParts.Length = 2 AndAlso                             'If an SSID is provided, it has only letters and digits
            Not Regex.IsMatch(strParts(1), "^[A-Z0-9]*$") Then
            Return False
        End If
        Return True                                                'This is a valid tactical address
    End Function

    ''' <summary>
    ''' Retrieves a status string for the Windows operating system version
    ''' </summary>
    ''' <returns></returns>
    Public Function GetWindowsVersion() As String
        Dim varVersion As Version

        GetWindowsVersion = ""
        Try
            varVersion = System.Environment.OSVersion.Version
            GetWindowsVersion = varVersion.ToString
        Catch ex As Exception
            GetWindowsVersion = "(Error)"                         'Return symbol for error
        End Try
    End Function

    Public Function ValidateBeaconDestination(ByVal strDst As String) As Boolean
        Return IsBeaconCallsign(strDst)
    End Function

    Public Function ValidateBeaconMessage(ByVal strMsg As String) As Boolean
        Return strMsg.Trim.Length > 0
    End Function

    ''' <summary>
    ''' Validate a beacon path
    ''' </summary>
    ''' <param name="strPath">Path to be validated</param>
    ''' <remarks>A path has at most two elements with no numeric ssid larger than 15.</remarks>
    ''' <returns></returns>
    Public Function ValidateBeaconPath(ByVal strPath As String) As Boolean
        Dim varI As Integer
        If strPath.Trim.Length = 0 Then Return True                           ' Length zero is ok

        Dim strParts() As String = strPath.Trim.ToUpper.Split(",")
        ValidateBeaconPath = strParts.Length <= 2                    ' Length has to be less than three

        For varI = 0 To strParts.Length - 1
            ValidateBeaconPath = ValidateBeaconPath And IsBeaconCallsign(strParts(varI).ToUpper.Trim)     ' and all calls must conform to standards
        Next

    End Function

    Public Function GetBeaconPath(ByVal strPath As String, ByVal relayIndex As Integer) As String
        ' Retrieve the call sign of the selected digi.
        Dim strParts() As String = strPath.Trim.ToUpper.Split(",")
        If relayIndex < strParts.Length Then
            Return strParts(relayIndex).ToUpper.Trim
        End If
        Return ""
    End Function

    Public Function ValidateBeaconInterval(ByVal intInv As Integer) As Boolean
        Return intInv >= intMinBeaconTime And intInv <= intMaxBeaconTime
    End Function

    ''' <summary>
    '''   IsBeaconCallsign - determine whether a string is a callsign
    ''' </summary>
    ''' <param name="s"> string containing callsign as base call and ssid</param>
    ''' <returns>  true if string is callsign, else false</returns>
    Public Function IsBeaconCallsign(ByVal s As String) As Boolean
        Dim varL As Integer      ' Length of baseCall
        Dim blnHyphen As Boolean ' Indicates that a hyphen was found in the string

        IsBeaconCallsign = True   ' Assume its a call sign until otherwise determined.
        varL = s.Length
        If s.Contains("-") Then
            blnHyphen = True
            varL = s.IndexOf("-")
            If s.LastIndexOf("-") <> varL Then Return False      ' Should have only one -
        End If
        If varL < 1 Or varL > 6 Then Return False               ' callsign length is failure
        If varL < s.Length Then
            If IsSSID(s.Substring(varL + 1)) = False Then Return False   ' Callsign's SSID portion is incorrect
        End If
    End Function

    ''' <summary>
    ''' Returns a boolean which, if true, indicates this is a KISS TNC.
    ''' </summary>
    ''' <param name="strType">TNC type</param>
    ''' <returns>Boolean specifying KISSness</returns>
    Function IsKissTNC(ByVal strType As String) As Boolean
        If Not (strType.StartsWith("KISS") Or
             strType.StartsWith("PTC-II") Or
             strType.StartsWith("PTC-7") Or
             strType.StartsWith("SCS Tracker") Or
             strType.StartsWith("Kenwood") Or
             strType.StartsWith("TNC-X") Or
             strType.StartsWith("TinyTracker") Or
             strType.StartsWith("TAPR2")) Then
            Return False
        End If
        Return True                     'If we make it through the above section, we have a KISS TNC
    End Function

    ''' <summary>
    ''' Update a post office channel for this gateway. 
    ''' </summary>
    ''' <param name="stcChannel">Channel to be posted on WL2K</param>
    ''' <returns>True if no error</returns>
    Function UpdateChannelOnWLW(stcChannel As ChannelRecord) As Boolean
        If stcChannel.Callsign = "" Or stcChannel.Gridsquare = "" Or stcChannel.Frequency = 0 Then Return False       'Ignore incomplete calls for now
        Dim strResponse As String = objWL2KInterop.PostGatewayChannelRecord(stcSiteProperties.BaseCall,
                                                                            stcChannel.Callsign, stcChannel.Gridsquare, stcChannel.Frequency, stcChannel.Mode,
                                                                            stcChannel.OnAirBaud, stcChannel.Power, stcChannel.AntHeight,
                                                                            stcChannel.AntGain, stcChannel.AntDirection,
                                                                            stcChannel.OperatingHours, stcChannel.ServiceDesignator)
        If strResponse <> "" Then
            WriteException("[UpdateChannelOnWLW] : " & strResponse, True)
            WriteTNCEvents("Error reporting channel: " & strResponse)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Remove an obsolete frequency from a gateway. Igonres any call on which we can't get a response from the server.
    ''' </summary>
    ''' <param name="stcRecord">Channel to be posted on WL2K</param>
    Sub ExpungeFrequencyOnWLW(stcRecord As ChannelRecord)
        Try
            If stcRecord.Callsign <> "" And stcRecord.Frequency > 0 Then    'With no callsign or zero frequency, the entry must not exist
                Dim strResponse As String = objWL2KInterop.RemoveGatewayChannelRecord(stcSiteProperties.BaseCall,
                                                                              stcRecord.Callsign, stcRecord.Frequency, stcRecord.Mode)
                If strResponse <> "" Then
                    WriteException("[ExpungeFrequencyOnWLW] : " & strResponse, True)
                End If
            End If
        Catch
            WriteException("[ExpungeFrequencyOnWLW] exception: " & Err.Description, True)
        End Try
    End Sub

    ''' <summary>
    ''' Create a Winlink channel record for the port and post it to the Winlink system. Also post this record in the database.
    ''' </summary>
    ''' <param name="idx">Port index</param>
    ''' <returns>True if the current port is enabled as a gateway.</returns>
    ''' <remarks>This function replaces postportop and modem connect</remarks>
    Public Function AddSOLRITRAChannelOnWLWMaster(ByVal idx As Integer) As Boolean
        Dim stcRecord As ChannelRecord

        'This function is called when we are loading data into the SOLRITRAChannels table or when one a line is added, changed, or deleted in the setup screen 
        If idx < 0 Or idx >= stcPortProperties.Length Then Return False
        If stcPortProperties(idx).Vara Then Return False                  'Vara ports aren't in the WL2K SOLRITRAChannels table
        Dim varGroup As WL2KGroupReference = WL2KGroupReference.Public 'Parameter to define WL2K group reference number for this channel
        If IsValidHamCallsign(stcSiteProperties.BaseCall) Then
            If IsMARS() Then                                           'This can be a MARS or emergency (EmComm) callsign
                varGroup = WL2KGroupReference.Mars
            ElseIf stcSiteProperties.ServiceCodeType = enmServiceCodeType.EmCommSct Then
                varGroup = WL2KGroupReference.Emergency
            Else
                varGroup = WL2KGroupReference.Public
            End If
        End If
        'Our variables are set. We're ready to focus on AGW
        Dim varMode As WL2KOperatingMode = GetPacketModeEnum(stcPortProperties(idx).OnAirBaud, stcPortProperties(idx).Vara)
        If stcTNCProperties.TNCType = "AGWPE" Then                     'This is an indirect port through the AGW ports
            stcRecord.Callsign = stcTNCProperties.AGWCallsign          'Pick up the AGW callsign used to access the TNC
            If stcPortProperties(idx).PortEnabled Then
                WriteTNCEvents("Adding to RMSchannels AGW call sign " & stcTNCProperties.AGWCallsign & ", Mode=" & varMode.ToString)
                queTNCEvents.Enqueue("G" & "*** Registering AGW call sign " & stcTNCProperties.AGWCallsign & ", Mode=" & varMode.ToString)
            End If
        Else                                                               'This is a direct port
            stcRecord.Callsign = stcPortProperties(idx).Callsign           'We pick up the actual SOLRITRA callsign
            If stcTNCProperties.TNCType <> strNoTNC Then
                If stcPortProperties(idx).PortEnabled And stcPortProperties(idx).Frequency <> 0 Then
                    WriteTNCEvents("Adding port " & idx.ToString & " to RMSchannels call sign " & stcPortProperties(idx).Callsign & ", Mode=" & varMode.ToString & ", Grid square " & stcSiteProperties.GridSquare)
                    queTNCEvents.Enqueue("G" & "*** Registering port " & idx.ToString & " to RMSchannels call sign " & stcPortProperties(idx).Callsign & ", Mode=" & varMode.ToString & ", Freq " & (stcPortProperties(idx).Frequency / 1000000).ToString & ", Grid square " & stcSiteProperties.GridSquare)
                End If
            End If
        End If
        'Now that we have the information for the complete port, set up the port structure and post it
        stcRecord.Gridsquare = stcSiteProperties.GridSquare
        stcRecord.Frequency = stcPortProperties(idx).Frequency
        stcRecord.Mode = varMode
        stcRecord.OnAirBaud = stcPortProperties(idx).OnAirBaud
        stcRecord.Vara = stcPortProperties(idx).Vara
        stcRecord.Power = stcPortProperties(idx).Power
        stcRecord.AntHeight = stcPortProperties(idx).AntHgt
        stcRecord.AntGain = stcPortProperties(idx).AntennaGain
        stcRecord.AntDirection = GetAntennaDirection(stcPortProperties(idx).AntennaDirection)
        stcRecord.OperatingHours = stcSiteProperties.OperatingHours
        stcRecord.Group = varGroup
        stcRecord.ServiceDesignator = stcSiteProperties.ServiceCode
        stcRecord.AutoOnly = stcPortProperties(idx).AutoOnly

        'Finally, update the frequency to the WL2K master database. It's OK for this call to be missing or have a frequency of 0 - we just ignore it.
        If stcPortProperties(idx).Callsign Is Nothing OrElse stcPortProperties(idx).Callsign = "" Or stcPortProperties(idx).Frequency = 0 Then Return False
        If stcPortProperties(idx).PortEnabled Then
            Return UpdateChannelOnWLW(stcRecord)               'We'll post it if the port is enabled
        ElseIf stcPortProperties(idx).Callsign IsNot Nothing AndAlso stcPortProperties(idx).Callsign <> "" AndAlso
            (stcSiteProperties.blnReportDisabledChannels Or stcTNCProperties.TNCType <> "AGWPE") Then
            WriteTNCEvents("Removing disabled port (" & idx.ToString & ") " & stcPortProperties(idx).Callsign & " from RMSchannels " & stcRecord.Callsign & ", Mode=" & varMode.ToString)
            ExpungeFrequencyOnWLW(stcRecord)
            Return True                                        'A disabled port is removed from the list
        End If
        Return False
    End Function

    ''' <summary>
    ''' Before changing a port's frequency, callsign, baud rate, or enabled status from yes to no, remove the obsolete code from  the WL2K SOLRITRAChannels table.
    ''' </summary>
    ''' <param name="idx">Port index</param>
    ''' <remarks>If you change VARA HF from 500, 1600, or 2750 to 1200 or 2400, or FM from VARA FM 1200 to VARA FM 10000, this should never happen. </remarks>
    Public Sub RemoveSOLRITRAChannelOnWLWMaster(ByVal idx As Integer)
        Dim stcRecord As ChannelRecord
        'The complexity introduced to download SOLRITRAChannels for a service code really requires this step whenever a baud rate, callsign, mode or grid square change is made
        If idx < 0 Or idx >= stcPortProperties.Length Then Exit Sub
        If stcTNCProperties.TNCType = "AGWPE" Then         'This is an indirect port through the AGW ports
            stcRecord.Callsign = stcTNCProperties.AGWCallsign          'Pick up the AGW callsign used to access the TNC

            WriteTNCEvents("Removing prior AGW port from RMSchannels " & stcRecord.Callsign)
        Else                                               'This is a direct port
            stcRecord.Callsign = stcPortProperties(idx).Callsign           'We pick up the actual SOLRITRA callsign
            WriteTNCEvents("Removing prior direct port from RMSchannels " & stcRecord.Callsign)
        End If
        stcRecord.Frequency = stcPortProperties(idx).Frequency
        stcRecord.Mode = GetPacketModeEnum(stcPortProperties(idx).OnAirBaud, stcPortProperties(idx).Vara)
        ExpungeFrequencyOnWLW(stcRecord)
    End Sub

    ''' <summary>
    ''' Create a Winlink channel record for the VAA FM port and post it to the Winlink system. Also post this record in the database.
    ''' </summary>
    ''' <returns>True if Vara FM gateway is enabled.</returns>
    ''' <remarks>This sub handles the Vara part of the sub above.</remarks>
    Public Function AddVaraSOLRITRAChannelOnWLWMaster() As Boolean
        Dim stcRecord As ChannelRecord

        Dim varGroup As WL2KGroupReference = WL2KGroupReference.Public 'Parameter to define WL2K group reference number for this channel
        If IsValidHamCallsign(stcSiteProperties.BaseCall) Then
            If IsMARS() Then                                           'This can be a MARS or emergency (EmComm) callsign
                varGroup = WL2KGroupReference.Mars
            ElseIf stcSiteProperties.ServiceCodeType = enmServiceCodeType.EmCommSct Then
                varGroup = WL2KGroupReference.Emergency
            Else
                varGroup = WL2KGroupReference.Public
            End If
        End If

        stcRecord.Callsign = stcVaraPortProperties.Callsign          'Pick up the Vara FM callsign
        stcRecord.Gridsquare = stcSiteProperties.GridSquare
        stcRecord.Frequency = stcVaraPortProperties.Frequency          'Frequency. Modes VaraFM (blnVara=true) and VAraFM10000 have a frequency field
        If strVaraFMBaudRate = "1200" Then
            stcRecord.Mode = WL2KOperatingMode.VaraFM
        Else
            'Skip 2400 because it's not a WL2K mode for VaraFM. Enter 9600 if that's the option, which would only be by selecting the program file accelerator on the Ports page
            stcRecord.Mode = WL2KOperatingMode.VaraFM2
        End If
        stcRecord.OnAirBaud = stcVaraPortProperties.OnAirBaud
        stcRecord.Vara = True
        stcRecord.Power = stcVaraPortProperties.Power
        stcRecord.AntHeight = stcVaraPortProperties.AntHgt
        stcRecord.AntGain = stcVaraPortProperties.AntennaGain
        stcRecord.AntDirection = GetAntennaDirection(stcVaraPortProperties.AntennaDirection)
        stcRecord.OperatingHours = stcSiteProperties.OperatingHours
        stcRecord.Group = varGroup
        stcRecord.ServiceDesignator = stcSiteProperties.ServiceCode
        stcRecord.AutoOnly = stcVaraPortProperties.AutoOnly

        'Finally, update the frequency to the WL2K master database. It's OK for this call to be missing or have a frequency of 0 - we just ignore it.
        If blnEnableVaraFM Then
            WriteTNCEvents("Adding to Vara FM RMSchannels call sign " & stcVaraPortProperties.Callsign & ", Mode=" & stcRecord.Mode.ToString)
            queTNCEvents.Enqueue("G" & "*** Registering Vara FM call sign " & stcVaraPortProperties.Callsign & ", Mode=" & stcRecord.Mode.ToString & ", Freq " & (stcVaraPortProperties.Frequency / 1000000).ToString)
            Return UpdateChannelOnWLW(stcRecord)               'We'll post it if the port is enabled
        Else
            WriteTNCEvents("Removing disabled port from Vara FM RMSchannels " & stcRecord.Callsign & ", Mode=" & stcRecord.Mode.ToString)
            ExpungeFrequencyOnWLW(stcRecord)
            Return True                                           'A disabled port is removed from the list
        End If
    End Function

    ''' <summary>
    ''' Before changing Vara FM from on to off, remove the obsolete code from  the WL2K SOLRITRAChannels table.
    ''' </summary>
    ''' <remarks>If you change VARA HF from 500, 1600, or 2750 to 1200 or 2400, or FM from VARA FM 1200 to VARA FM 10000, this should never happen. </remarks>
    Public Sub RemoveVaraSOLRITRAChannelOnWLWMaster()
        Dim stcRecord As ChannelRecord
        'The complexity introduced to download SOLRITRAChannels for a service code really requires this step whenever a baud rate, callsign, mode or grid square change is made

        stcRecord.Callsign = stcVaraPortProperties.Callsign            'We pick up the actual SOLRITRA callsign
        WriteTNCEvents("Removing prior direct port from RMSchannels " & stcRecord.Callsign)

        stcRecord.Frequency = stcVaraPortProperties.Frequency
        If strVaraFMBaudRate = "1200" Then
            stcRecord.Mode = WL2KOperatingMode.VaraFM
        Else
            'ENTER 9600 if that's the program file accelerator on the Ports page
            stcRecord.Mode = WL2KOperatingMode.VaraFM2
        End If
        ExpungeFrequencyOnWLW(stcRecord)

    End Sub

    Public Sub InitializeLocalIPAddresses()
        Dim varIPInfo As Ipinfo = Nothing

        Try
            varIPInfo = New Ipinfo()

            Dim intValidAdapters As Integer = 0

            For varI = 0 To varIPInfo.AdapterCount - 1
                Try
                    varIPInfo.AdapterIndex = varI
                    If varIPInfo.AdapterIPAddress IsNot Nothing AndAlso
                        varIPInfo.AdapterIPAddress <> "" Then
                        intValidAdapters += 1
                    End If
                Catch ex As Exception
                    WriteException("[InitializeLocalIPAddresses] 1 " & Err.Description, True)
                End Try
            Next varI
            ReDim strLocalIPAddresses(intValidAdapters)
            strLocalIPAddresses(0) = "Default"
            If intValidAdapters > 0 Then
                Dim intIndex As Integer = 1
                For varI = 0 To varIPInfo.AdapterCount - 1
                    Try
                        varIPInfo.AdapterIndex = varI
                        If varIPInfo.AdapterIPAddress IsNot Nothing AndAlso
                            varIPInfo.AdapterIPAddress <> "" Then
                            strLocalIPAddresses(intIndex) = varIPInfo.AdapterIPAddress
                            intIndex += 1
                        End If
                    Catch ex As Exception
                        WriteException("[InitializeLocalIPAddresses] 2 " & Err.Description, True)
                    End Try
                Next varI
            Else
                WriteException("[InitializeLocalIPAddresses] No network or local IP interface found on this computer", True)
            End If
            SetLocalIPAddress()
        Catch
            ReDim strLocalIPAddresses(0)
            strLocalIPAddresses(0) = "Default"
            strLocalIPAddress = "Default"
            WriteException("[InitializeLocalIPAddresses] 3 " & Err.Description, True)
            Exit Sub
        Finally
            If varIPInfo IsNot Nothing Then
                Try
                    varIPInfo.Dispose()
                Catch
                End Try
            End If
        End Try
    End Sub

    Public Function SetLocalIPAddress() As String
        If strLocalIPAddresses Is Nothing OrElse strLocalIPAddresses.Length = 0 Then
            ReDim strLocalIPAddresses(0)
            strLocalIPAddresses(0) = "Default"
        End If
        strLocalIPAddress = objINIFile.GetString("Telnet", "Local IP Address", "Default")
        For Each s In strLocalIPAddresses
            If s = strLocalIPAddress Then                        'If we find a match in the string array, use it
                Return strLocalIPAddress
            End If
        Next
        strLocalIPAddress = "Default"                       'No match, so use the default address
        Return strLocalIPAddress
    End Function

    ''' <summary>
    ''' Function to determine whether a string is a valid SSID
    ''' </summary>
    ''' <param name="s">String to be tested</param>
    ''' <returns>True if s is a valid SSID, else false</returns>
    Private Function IsSSID(ByVal s As String) As Boolean
        Dim SSID As Integer

        If IsNumeric(s) = False Then Return False                ' Not a number
        SSID = Val(s)
        If SSID < 1 Or SSID > 15 Then Return False               '   1 to 15 only
        Return True
    End Function

    ''' <summary>
    ''' Checks to see if the user is registered for a MARS callsign
    ''' </summary>
    ''' <returns>True if registered for MARS, else false</returns>
    ''' <remarks>Preface level call to this function with CheckFunctionKey to verify that MARS functions is paid for</remarks>
    Public Function IsMARS() As Boolean
        Return VerifyServiceCode(strMARSServiceCode)
    End Function

    ''' <summary>
    ''' Retrieve the current user's password. A plaintext password found in the INI file is migrated
    ''' to the encrypted form; otherwise the encrypted password is decrypted with a key based on the
    ''' current callsign.
    ''' </summary>
    ''' <param name="strCallsign">Key for the password base call + SSID.</param>
    ''' <returns>Password</returns>
    ''' <remarks>As part or our 0.89 upgrade, we convert the password to use the MARS 
    ''' password rather than the amateur pasword.
    ''' The same can be done in reverse fashion 
    ''' if a MARS use changes back to amateur mode.</remarks>
    Public Function GetPassword(ByVal strCallsign As String) As String
        Dim strPassword As String

        strPassword = objINIFile.GetString("Site Properties", "Password", "")   'Preferred value
        If strPassword <> "" Then                                    'If there's a password value here, migrate it to secure storage. 
            If StorePassword(strCallsign, strPassword) Then
                objINIFile.DeleteKey("Site Properties", "Password")               'Discard password from .ini file if it was successfully encrypted and moved to secure storage
            End If
        Else
            Dim strEncrypted As String = objINIFile.GetString("Site Properties", "Password2", "")    'Preferred value
            If strEncrypted <> "" Then strPassword = objWL2KInterop.DecryptString(strEncrypted, strPasswordKey & strCallsign)
        End If
        Return strPassword
    End Function

    ''' <summary>
    ''' Encrypts a password and stores it in the INI file. Erases any pre-existing plaintext password
    ''' </summary>
    ''' <param name="strCallsign">Part of the encryption key.</param>
    ''' <param name="strPassword"></param>
    ''' <returns>True if storage is completed</returns>
    Public Function StorePassword(ByVal strCallsign As String,
                                  ByVal strPassword As String) As Boolean
        Dim strEncrypted As String

        strEncrypted = objWL2KInterop.EncryptString(strPassword, strPasswordKey & strCallsign)   'Encrypt the password with a time-stable key 
        If strEncrypted <> "" Then                                    'True if encryption succeeded
            objINIFile.WriteString("Site Properties", "Password2", strEncrypted)
            objINIFile.DeleteKey("Site Properties", "Password")
            Return True                    'Encrypted password successfully stored in the ini file
        Else
            WriteException("[Globals.StorePassword] Password encryption failed for " & strCallsign & ". Plaintext password was not stored.", False)
            Return False                   'Can't store the password
        End If
    End Function

    Private Function GetAGWPasswordEncryptionKey(ByVal strAGWID As String) As String
        Return strPasswordKey & "AGWPE" & strAGWID
    End Function

    Public Function GetAGWPassword(ByVal strAGWID As String) As String
        Dim strPassword = objINIFile.GetString("TNC Properties", "AGW Password", "")   'Preferred value
        If strPassword <> "" Then                                    'If there's a password value here, migrate it to secure storage. 
            StoreAGWPassword(strAGWID, strPassword)
        Else
            Dim strEncrypted = objINIFile.GetString("TNC Properties", "AGW Password2", "")    'Preferred value
            If strEncrypted <> "" Then strPassword = objWL2KInterop.DecryptString(strEncrypted, GetAGWPasswordEncryptionKey(strAGWID))
        End If
        Return strPassword
    End Function

    Public Function StoreAGWPassword(ByVal strAGWID As String, ByVal strPassword As String) As Boolean
        Dim strEncrypted As String

        If strPassword = "" Then               'This is a delete request
            objINIFile.DeleteKey("TNC Properties", "AGW Password2")
            objINIFile.DeleteKey("TNC Properties", "AGW Password")
            Return True
        End If

        Try
            strEncrypted = objWL2KInterop.EncryptString(strPassword, GetAGWPasswordEncryptionKey(strAGWID))          'Encrypt the password with a time-stable key
            If strEncrypted = "" Then
                WriteException("[Globals.StoreAGWPassword] AGWPE password encryption failed for ID " & strAGWID & ". Plaintext password was not stored.", False)
                Return False                     'Encryption can't proceed
            End If
            objINIFile.WriteString("TNC Properties", "AGW Password2", strEncrypted)            'Write the encrypted password to file
            objINIFile.DeleteKey("TNC Properties", "AGW Password")
            Return True                                                                        'Encryption successful so disk is clean
        Catch ex As Exception
            WriteException("[Globals.StoreAGWPassword] Could not encrypt the AGWPE password for ID " & strAGWID & ": " & ex.Message, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Check for the presence of a registration function in the strServiceName string
    ''' </summary>
    ''' <returns>Boolean specifying whether the requested function is present in the string.</returns>
    ''' <remarks></remarks>
    Public Function VerifyServiceCode(ByVal strTestCode As String) As Boolean
        Dim strStrings() As String
        Dim strThisCode As String

        strStrings = stcSiteProperties.ServiceCode.Split(" "c)
        strTestCode = strTestCode.ToUpper
        For Each strThisCode In strStrings
            If strTestCode = strThisCode Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' An Maidenhead grid square parser and validator
    ''' </summary>
    ''' <param name="strGridSquare">Grid square to be validated</param>
    ''' <returns>Empty string if valid, error message otherwise</returns>
    Public Function ValidateGridSquare(ByVal strGridSquare As String) As String
        If strGridSquare.Length <> 6 Then                   'We must have exactly six characters.
            Return "Error: The grid square must be 6 characters long."
        End If
        If Not Char.IsLetter(strGridSquare(0)) Or
            Not Char.IsLetter(strGridSquare(1)) Then
            Return "Error: The first two characters of the grid square must be letters"
        End If
        If strGridSquare(0) > "R" Or strGridSquare(1) > "R" Then
            Return "Error: The first two letters of the grid square must be in the range A to R"
        End If
        If Not Char.IsDigit(strGridSquare(2)) Or
            Not Char.IsDigit(strGridSquare(3)) Then
            Return "Error: The third and fourth characters of a grid square must be digits"
        End If
        If Not Char.IsLetter(strGridSquare(4)) Or
            Not Char.IsLetter(strGridSquare(5)) Then
            Return "Error: The last two characters of the grid square must be letters"
        End If
        If strGridSquare(4) > "X" Or strGridSquare(5) > "X" Then
            Return "Error: The last two letters of the grid square must be in the range A to X"
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Process all of the error messages which would indicate that we are trying to log into this SOLRITRA in a way that is not supported
    ''' by the CMS. Issue WEB error messages to the client.
    ''' </summary>
    ''' <param name="strReply">Reply from the CMS after we issue the password statement</param>
    ''' <returns>True if an error was generated, false if this is a valid login attempt. </returns>
    Public Function ProcessLoginErrors(ByVal strReply As String,
                                       ByVal intConnectionID As Integer) As Boolean
        Dim strError As String
        Dim strErrorLine As String

        If strReply.IndexOf("[01000") <> -1 Then
            strError = strReply.Substring(strReply.IndexOf("[01000"))            'Strip off leading and trailing garbage surrounding error message
            strErrorLine = strError.Substring(0, 1 + strError.IndexOf("]"))
            queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & strError)
            Select Case strErrorLine
                Case "[01000-001]"
                    queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & "Check Password and base call sign in Registration form: Help, Help Contents, Registration")
                    Return True
                Case "[01000-002]"
                    queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & "Create a Password for the base call sign. See Help, Help Index, Password, Setting up Winlink password")
                    Return True
                Case "[01000-003]"
                    queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & "Check with a WL2K system administrator that the password in Registration is correct for the base call sign.")
                    Return True
                Case "[01000-004]"
                    queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & "Missing Frequency. Contact Winlink support or post question on Winlink Programs Group reflector.")
                    Return True
                Case "[01000-005]"
                    queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & "Mode value incorrect. Contact Winlink support or post question on Winlink Programs Group reflector.")
                    Return True
                Case "[01000-006]"
                    queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & "Request a WL2K system administrator to enable the base call sign as a gateway.")
                    Return True
            End Select
        ElseIf strReply.ToLower.IndexOf("invalid gateway login") <> -1 Then
            queTCPEvents.Enqueue("R[" & intConnectionID.ToString & "]*** " & strReply)
            Return True
        End If
        Return False                                                                  'We didn't log any errors.
    End Function

    ''' <summary>
    ''' Returns product version to client
    ''' </summary>
    Public Function GetProductVersion() As String
        Return Application.ProductVersion
    End Function

    ''' <summary>
    ''' Removes embedded illegal HTML characters and control characters from an argument.
    ''' </summary>
    ''' <param name="strInput">Incoming string to be cleaned</param>
    ''' <returns>Cleaned HTML. If strInput is nothing, returns an empty string.</returns>
    Public Function CleanArg(strInput As String, Optional blnRemoveCrLf As Boolean = False) As String
        If strInput Is Nothing Then Return ""

        Dim sb As New System.Text.StringBuilder()
        For Each ch In strInput
            If ch = "&" Then
                sb.Append("&amp;")
            ElseIf ch = "<" Then
                sb.Append("&lt;")
            ElseIf ch = ">" Then
                sb.Append("&gt;")
            ElseIf ch = vbCr Or ch = vbLf Then
                If blnRemoveCrLf = False Then
                    sb.Append(ch)
                End If
            ElseIf Char.IsControl(ch) = False Then
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Function CleanSerialPort(strPortName As String) As String
        'Removes any trailing characters after the last digit of a serial port comm name
        Dim varI As Integer

        varI = strPortName.Length - 1
        Do Until varI <= 0
            If Char.IsDigit(strPortName(varI)) Then
                Exit Do
            End If
            varI -= 1
        Loop
        If varI > 0 And varI + 1 < strPortName.Length Then  'If there are characters after the last digit, remove them
            strPortName = strPortName.Substring(0, varI + 1)
        End If
        Return strPortName
    End Function

    ''' <summary>
    ''' Convert a string to a double, respecting both comman and period as decimal separators
    ''' </summary>
    ''' <param name="s">String to be converted</param>
    ''' <returns>Converted value</returns>
    Public Function ConvertStringToDouble(ByVal s As String) As Double
        If s Is Nothing Then Return 0

        s = s.Trim()
        If s = "" Then Return 0
        Dim v As Double = 0
        Dim cultureDecimalSeparator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

        'Replace both potential separators with the default separator for the current culture before we convert the value
        s = s.Replace(".", cultureDecimalSeparator)
        s = s.Replace(",", cultureDecimalSeparator)

        Try
            v = Convert.ToDouble(s)
        Catch ex As Exception
            Return 0
        End Try
        Return v
    End Function

    Public Sub WriteSysLog(strText As String,
                           Optional enmLogLevel As SyslogSeverity = 4)
        If objWinlinkSyslog Is Nothing Then objWinlinkSyslog = New Syslog
        objWinlinkSyslog.WriteLogEntry(stcSiteProperties.BaseCall, "SOLRITRA_Packet", Application.ProductVersion, strText, enmLogLevel)
    End Sub

    Public Sub QueueSysLog(strText As String,
                           Optional enmLogLevel As SyslogSeverity = 4)
        WriteSysLog(strText, enmLogLevel)
    End Sub

    Public Sub CloseSysLog(Optional dblMaxWaitSeconds As Double = 5)
        If objWinlinkSyslog IsNot Nothing Then
            objWinlinkSyslog = Nothing
        End If
    End Sub

    Public Function TryLinkToCMS(Optional strCaller As String = "TryLinkToCMS") As Double
        'Test link to CMS. Returns the time, in seconds, it took to link or -1 if there was no link.
        Dim varStart As DateTime = DateTime.UtcNow
        Dim objConnection As CMSconnection
        If IsSOLRITRARelayUsed() Then
            objConnection = objWL2KInterop.ConnectToServer(stcSiteProperties.SOLRITRARelayAddress, 8772, False, 20)
        Else
            objConnection = objWL2KInterop.ConnectToServer("", 8773, True, 20)
        End If
        If objConnection IsNot Nothing Then
            Dim dblDelay As Double = (DateTime.UtcNow - varStart).TotalSeconds
            objConnection.Close()
            objConnection = Nothing
            Return dblDelay
        Else
            Return -1
        End If
    End Function

    Public objMain As Main

    End Module
