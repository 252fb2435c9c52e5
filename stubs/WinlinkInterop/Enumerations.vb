' Replacement for the interop library's enumerations and small record classes: a small working
' stand-in, not the real library. Only the members the program uses.
Namespace WinlinkInterop.Enumerations

    ' Operating modes; the number is sent in the ";SR:" sign-in line and stored with channel records.
    Public Enum WL2KOperatingMode
        Packet1200 = 0
        Packet2400 = 1
        Packet4800 = 2
        Packet9600 = 3
        Packet19200 = 4
        Packet38400 = 5
        VaraFM = 50
        VaraFM2 = 51
    End Enum

    Public Enum WL2KGroupReference
        [Public] = 1
        Emergency = 2
        Mars = 3
    End Enum

    ' Answer of AccountExists.
    Public Enum AccountValidationCodes
        Valid = 0
        FirstTimeUserCanSelectPassword = 1     ' A well-formed callsign with no account yet
        FirstTimeUserMustSelectPassword = 2    ' An account with no password set
        InvalidCall = 3                        ' Not a callsign
    End Enum

    ' The CMS that CMSAvailable found.
    Public Class CMSInfo
        Public strCMSName As String = ""
        Public strCMSCity As String = ""
    End Class

    ' Sysop details handed to SysopAdd.
    Public Class SysopInfo
        Public Property Callsign As String = ""
        Public Property SysopName As String = ""
        Public Property StreetAddress1 As String = ""
        Public Property StreetAddress2 As String = ""
        Public Property City As String = ""
        Public Property State As String = ""
        Public Property Country As String = ""
        Public Property PostalCode As String = ""
        Public Property GridSquare As String = ""
        Public Property Email As String = ""
        Public Property Phones As String = ""
        Public Property Website As String = ""
        Public Property Comments As String = ""
    End Class

    Public Class LatitudeLongitude
        Public dblLatitude As Double
        Public dblLongitude As Double
    End Class

    ' One program watch of an account (WatchList).
    Public Class WatchRecord
        Public Property Callsign As String = ""
        Public Property Program As String = ""
        Public Property AllowedTardyHours As Integer
        Public Property NotificationEmails As String = ""
        Public Property LastPing As DateTime
    End Class

End Namespace
