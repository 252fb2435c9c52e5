' Replacement for the TNCKissInterface library: a small working stand-in, not the real library.
' DataLinkProvider is one callsign on one KISS channel: it answers connect requests to that
' callsign with a free Connection, and sends the beacon.

Imports System.Threading

Namespace TNCKissInterface

    Public Class DataLinkProvider
        Private objChannel As TNCChannel
        Private lstConnections As New List(Of Connection)
        Private tmrBeacon As Timer
        Private blnBeaconEnable As Boolean = False
        Friend Callsign As String

        Public Enabled As Boolean = True
        Public digipeatEnable As Boolean = False
        Public beaconText As String = ""
        Public beaconTime As Integer = 0  ' minutes between beacons
        Public beaconDestination As String = "ID"
        Public beaconRelay1 As String = ""
        Public beaconRelay2 As String = ""

        Friend Sub New(objTNCChannel As TNCChannel, strCallsign As String)
            objChannel = objTNCChannel
            Callsign = strCallsign
        End Sub

        ' On: the first beacon goes out two seconds later, then one every beaconTime minutes.
        Public Property beaconEnable As Boolean
            Get
                Return blnBeaconEnable
            End Get
            Set(value As Boolean)
                blnBeaconEnable = value
                If tmrBeacon IsNot Nothing Then tmrBeacon.Dispose() : tmrBeacon = Nothing
                If value Then
                    tmrBeacon = New Timer(AddressOf SendBeacon, Nothing, 2000, If(beaconTime > 0, beaconTime * 60000, Timeout.Infinite))
                End If
            End Set
        End Property

        Private Sub SendBeacon(objState As Object)
            If Not (Enabled AndAlso blnBeaconEnable) Then Exit Sub
            SendFrame(New Ax25Frame(Callsign, beaconDestination, {beaconRelay1, beaconRelay2}, Ax25Frame.UI, True,
                                    Text.Encoding.ASCII.GetBytes(If(beaconText, ""))))
        End Sub

        Public Function CreateConnection(objParameters As Connection.ConnectionParameterBuf) As Connection
            Dim objConnection As New Connection(Me, objParameters)
            SyncLock lstConnections
                lstConnections.Add(objConnection)
            End SyncLock
            Return objConnection
        End Function

        Friend Sub SendFrame(objFrame As Ax25Frame)
            objChannel.SendFrame(objFrame)
        End Sub

        ' A frame addressed to this callsign: to the connection linked with its sender, a connect
        ' request to a free connection, or else a DM (busy / not connected) for a command.
        Friend Sub Receive(objFrame As Ax25Frame)
            Dim arrConnections() As Connection
            SyncLock lstConnections
                arrConnections = lstConnections.ToArray()
            End SyncLock
            Dim objLinked As Connection = arrConnections.FirstOrDefault(Function(c) c.IsLinkedTo(objFrame.strSource))
            If objLinked IsNot Nothing Then
                objLinked.Receive(objFrame)
                Exit Sub
            End If
            If objFrame.FrameType = Ax25Frame.SABM Then
                For Each objConnection As Connection In arrConnections
                    If objConnection.Accept(objFrame) Then Exit Sub
                Next
            End If
            If objFrame.blnCommand AndAlso objFrame.FrameType <> Ax25Frame.UI Then
                SendFrame(New Ax25Frame(Callsign, objFrame.strSource, objFrame.ReturnPath(), Ax25Frame.DM Or (objFrame.bytControl And Ax25Frame.PF), False))
            End If
        End Sub

        Public Sub Close()
            beaconEnable = False
            Dim arrConnections() As Connection
            SyncLock lstConnections
                arrConnections = lstConnections.ToArray()
            End SyncLock
            For Each objConnection As Connection In arrConnections
                objConnection.Abort()
            Next
            Enabled = False
        End Sub
    End Class

End Namespace
