' Replacement for the interop library's CMS connection: a small working stand-in, not the real
' library. Holds one open connection to a CMS (or relay) as TelnetConnection reads it.
Imports System.Net.Security
Imports System.Net.Sockets
Imports nsoftware.IPWorks

Namespace WinlinkInterop

    Public Class CMSconnection
        Public blnSSL As Boolean
        Public objIPPort As Ipport               ' Plain TCP: the open socket, incoming data held until AcceptData
        Public objTcpClient As TcpClient         ' TLS: the socket under objSSL
        Public objSSL As SslStream               ' TLS: the authenticated stream
        Public strCMSName As String = ""
        Public strCMSCity As String = ""

        Public Sub Close()
            If objSSL IsNot Nothing Then
                Try
                    objSSL.Close()
                Catch
                End Try
            End If
            If objTcpClient IsNot Nothing Then objTcpClient.Close()
            If objIPPort IsNot Nothing Then
                Try
                    objIPPort.Disconnect()
                Catch
                End Try
                objIPPort.Dispose()
            End If
        End Sub
    End Class

End Namespace
