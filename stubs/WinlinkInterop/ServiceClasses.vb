' Replacement for the web-service record classes of the interop library: a small working
' stand-in, not the real library. Only the members the program uses.
Namespace WinlinkServiceClasses

    ' A sysop record as GetSysopInfo reads it back from the data file.
    Public Class SysopRecord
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

    ' Answer of CheckGatewayAccess.
    Public Class AccountGatewayAccessGetResponse
        Public Property Callsign As String = ""
        Public Property GatewayAccess As Boolean
    End Class

End Namespace
