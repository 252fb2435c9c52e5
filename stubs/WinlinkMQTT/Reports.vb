' Replacement for the WinlinkMQTT reporting library: a small working stand-in, not the real library.
' The report records that the program serializes to JSON and publishes.

Namespace WinlinkMQTT

    Public Class VersionReport
        Public Property Timestamp As String
        Public Property Callsign As String
        Public Property Gridsquare As String
        Public Property Latitude As Double
        Public Property Longitude As Double
        Public Property Program As String
        Public Property Version As String
        Public Property OtherInformation As String
    End Class

    Public Class EventReport
        Public Property Timestamp As String
        Public Property [Event] As String
        Public Property Callsign As String
        Public Property Gridsquare As String
        Public Property Program As String
        Public Property Version As String
        Public Property OtherInformation As String
    End Class

    Public Class ExceptionReport
        Public Property Timestamp As String
        Public Property Callsign As String
        Public Property Gridsquare As String
        Public Property Program As String
        Public Property Version As String
        Public Property ExceptionType As String
        Public Property Message As String
        Public Property Stack As String
        Public Property OtherInformation As String
    End Class

End Namespace
