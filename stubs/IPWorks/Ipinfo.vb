' Replacement for the IP*Works Ipinfo component: a small working stand-in that reads the
' machine's network interfaces, not the real library. Only the members the programs call.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Namespace nsoftware.IPWorks

    Public Class Ipinfo
        Inherits Component

        Private objAdapters As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

        Public Property AdapterIndex As Integer

        Public ReadOnly Property AdapterCount As Integer
            Get
                Return objAdapters.Length
            End Get
        End Property

        ' The first IPv4 address of the adapter at AdapterIndex, or "" when it has none.
        Public ReadOnly Property AdapterIPAddress As String
            Get
                For Each objAddress In objAdapters(AdapterIndex).GetIPProperties().UnicastAddresses
                    If objAddress.Address.AddressFamily = AddressFamily.InterNetwork Then Return objAddress.Address.ToString()
                Next
                Return ""
            End Get
        End Property
    End Class

End Namespace
