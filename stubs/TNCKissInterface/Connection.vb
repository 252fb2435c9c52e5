' Replacement for the TNCKissInterface library: a small working stand-in, not the real library.
' Connection is one AX.25 link (modulo 8) with a station, answered by a DataLinkProvider. It
' reports state changes and received data through events, as ServerTNCKiss expects.

Imports System.Threading

Namespace TNCKissInterface

    Public Class Connection
        Public Class ConnectionParameterBuf
            Public ackTimer As Integer = 3000       ' ms
            Public maxRetry As Integer = 10         ' kept; a TCP link to the TNC loses nothing
            Public maxIFrame As Integer = 128       ' bytes per I frame (paclen)
            Public maxWindowSize As Integer = 4     ' I frames outstanding
            Public pollThresh As Integer = 30000    ' ms
            Public useIPoll As Boolean = False
            Public useAckMode As Boolean = False
        End Class

        Public Enum ConnectionState
            CS_DISCONNECTED
            CS_CONNECTED
        End Enum

        Public Enum IndicationTypes
            I_RECVEDNEW
        End Enum

        Public connectionID As Integer
        Public bytesSent As Integer = 0
        Public registerStateHandlers As New StateHandlers()
        Public registerIndicationHandlers As New IndicationHandlers()

        Private objProvider As DataLinkProvider
        Private objParameters As ConnectionParameterBuf
        Private objLock As New Object
        Private strRemote As String = ""
        Private lstPath As New List(Of String)
        Private blnConnected As Boolean = False
        Private blnDisconnecting As Boolean = False
        Private blnDisconnectPending As Boolean = False
        Private intVS, intVR, intVA As Integer
        Private queSend As New Queue(Of Byte())
        Private lstOutstanding As New List(Of Byte())
        Private lstReceived As New List(Of Byte)
        Private tmrDisconnect As Timer

        Friend Sub New(objDataLinkProvider As DataLinkProvider, objParameterBuf As ConnectionParameterBuf)
            objProvider = objDataLinkProvider
            objParameters = If(objParameterBuf, New ConnectionParameterBuf())
        End Sub

        Public ReadOnly Property isConnected As Boolean
            Get
                Return blnConnected
            End Get
        End Property

        Friend Function IsLinkedTo(strCall As String) As Boolean
            Return (blnConnected OrElse blnDisconnecting) AndAlso Ax25Frame.SameCall(strRemote, strCall)
        End Function

        ' Takes a station's connect request when this connection is free.
        Friend Function Accept(objFrame As Ax25Frame) As Boolean
            SyncLock objLock
                If blnConnected OrElse blnDisconnecting Then Return False
                strRemote = objFrame.strSource
                lstPath = objFrame.ReturnPath()
                lstReceived.Clear()
                Reset()
                blnConnected = True
                SendControl(Ax25Frame.UA Or (objFrame.bytControl And Ax25Frame.PF), False)
            End SyncLock
            ReportState(ConnectionState.CS_CONNECTED)
            Return True
        End Function

        Private Sub Reset()
            intVS = 0 : intVR = 0 : intVA = 0
            queSend.Clear()
            lstOutstanding.Clear()
            blnDisconnectPending = False
        End Sub

        Private Sub SendControl(bytControl As Byte, blnCommand As Boolean, Optional bytInfo() As Byte = Nothing)
            objProvider.SendFrame(New Ax25Frame(objProvider.Callsign, strRemote, lstPath, bytControl, blnCommand, bytInfo))
        End Sub

        Friend Sub Receive(objFrame As Ax25Frame)
            Dim blnNewData As Boolean = False
            Dim blnDropped As Boolean = False
            SyncLock objLock
                Dim bytFinal As Byte = objFrame.bytControl And Ax25Frame.PF
                Select Case objFrame.FrameType
                    Case Ax25Frame.SABM
                        ' The station connects again: start the link over.
                        Reset()
                        SendControl(Ax25Frame.UA Or bytFinal, False)
                    Case Ax25Frame.DISC
                        SendControl(Ax25Frame.UA Or bytFinal, False)
                        blnDropped = Drop()
                    Case Ax25Frame.DM
                        blnDropped = Drop()
                    Case Ax25Frame.UA
                        If blnDisconnecting Then blnDropped = Drop()
                    Case 0  ' I frame
                        If Not blnConnected Then Exit Select
                        Acknowledged(objFrame.NR)
                        If objFrame.NS = intVR Then
                            lstReceived.AddRange(objFrame.bytInfo)
                            intVR = (intVR + 1) Mod 8
                            blnNewData = True
                        End If
                        SendControl(CByte(Ax25Frame.RR Or (intVR << 5) Or bytFinal), False)
                        SendWaiting()
                    Case Ax25Frame.RR, Ax25Frame.RNR, Ax25Frame.REJ
                        If Not blnConnected Then Exit Select
                        Acknowledged(objFrame.NR)
                        If objFrame.FrameType = Ax25Frame.REJ Then
                            ' Send again from N(R): the unacknowledged frames go back to the queue.
                            Dim queAgain As New Queue(Of Byte())(lstOutstanding.Concat(queSend))
                            queSend = queAgain
                            lstOutstanding.Clear()
                            intVS = intVA
                        End If
                        If objFrame.blnCommand AndAlso bytFinal <> 0 Then SendControl(CByte(Ax25Frame.RR Or (intVR << 5) Or bytFinal), False)
                        SendWaiting()
                End Select
            End SyncLock
            If blnNewData Then registerIndicationHandlers.Raise(Me, New IndicationEvents(IndicationTypes.I_RECVEDNEW, connectionID))
            If blnDropped Then ReportState(ConnectionState.CS_DISCONNECTED)
        End Sub

        ' N(R) acknowledges every I frame before it.
        Private Sub Acknowledged(intNR As Integer)
            While intVA <> intNR AndAlso lstOutstanding.Count > 0
                lstOutstanding.RemoveAt(0)
                intVA = (intVA + 1) Mod 8
            End While
        End Sub

        ' Sends queued I frames while the window has room; a pending disconnect goes once all
        ' is acknowledged.
        Private Sub SendWaiting()
            Dim intWindow As Integer = Math.Max(1, Math.Min(7, objParameters.maxWindowSize))
            While blnConnected AndAlso queSend.Count > 0 AndAlso lstOutstanding.Count < intWindow
                Dim bytData() As Byte = queSend.Dequeue()
                SendControl(CByte((intVR << 5) Or (intVS << 1)), True, bytData)
                lstOutstanding.Add(bytData)
                intVS = (intVS + 1) Mod 8
            End While
            If blnDisconnectPending AndAlso queSend.Count = 0 AndAlso lstOutstanding.Count = 0 Then SendDisconnect()
        End Sub

        Public Sub Send(bytData() As Byte)
            SyncLock objLock
                If Not blnConnected OrElse bytData Is Nothing Then Exit Sub
                Dim intMax As Integer = If(objParameters.maxIFrame > 0, Math.Min(objParameters.maxIFrame, 256), 128)
                For intStart As Integer = 0 To bytData.Length - 1 Step intMax
                    queSend.Enqueue(bytData.Skip(intStart).Take(intMax).ToArray())
                Next
                bytesSent += bytData.Length
                SendWaiting()
            End SyncLock
        End Sub

        ' Returns all data received and not yet read (an empty array when there is none).
        Public Function RecvAsBuf(blnWait As Boolean) As Byte()
            SyncLock objLock
                Dim bytData() As Byte = lstReceived.ToArray()
                lstReceived.Clear()
                Return bytData
            End SyncLock
        End Function

        ' Disconnects once what was sent is acknowledged; returns at once.
        Public Sub DisconnectNoWait()
            SyncLock objLock
                If Not blnConnected Then Exit Sub
                blnDisconnectPending = True
                SendWaiting()
            End SyncLock
        End Sub

        ' Disconnects at once, dropping anything not yet sent.
        Friend Sub Abort()
            SyncLock objLock
                If Not blnConnected Then Exit Sub
                Reset()
                SendDisconnect()
            End SyncLock
        End Sub

        ' DISC, then CS_DISCONNECTED on the UA or DM, or after ackTimer when neither comes.
        Private Sub SendDisconnect()
            blnDisconnectPending = False
            blnConnected = False
            blnDisconnecting = True
            SendControl(Ax25Frame.DISC Or Ax25Frame.PF, True)
            tmrDisconnect = New Timer(AddressOf DisconnectTimeout, Nothing, Math.Max(1000, objParameters.ackTimer), Timeout.Infinite)
        End Sub

        Private Sub DisconnectTimeout(objState As Object)
            Dim blnDropped As Boolean
            SyncLock objLock
                blnDropped = blnDisconnecting AndAlso Drop()
            End SyncLock
            If blnDropped Then ReportState(ConnectionState.CS_DISCONNECTED)
        End Sub

        ' Ends the link; True when it was up (so CS_DISCONNECTED is to be reported).
        Private Function Drop() As Boolean
            Dim blnWasUp As Boolean = blnConnected OrElse blnDisconnecting
            blnConnected = False
            blnDisconnecting = False
            Reset()
            If tmrDisconnect IsNot Nothing Then tmrDisconnect.Dispose() : tmrDisconnect = Nothing
            Return blnWasUp
        End Function

        Private Sub ReportState(intState As ConnectionState)
            registerStateHandlers.Raise(Me, New ConnectionEvents(intState, connectionID, objProvider.Callsign, strRemote))
        End Sub

        Public Class StateHandlers
            Public Event ReportConnectionEvents(ByVal src As Object, ByVal cev As ConnectionEvents)

            Friend Sub Raise(objSource As Object, objEvent As ConnectionEvents)
                RaiseEvent ReportConnectionEvents(objSource, objEvent)
            End Sub
        End Class

        Public Class IndicationHandlers
            Public Event ReportIndicationEvents(ByVal src As Object, ByVal iev As IndicationEvents)

            Friend Sub Raise(objSource As Object, objEvent As IndicationEvents)
                RaiseEvent ReportIndicationEvents(objSource, objEvent)
            End Sub
        End Class
    End Class

    ' A state change of a Connection: source is the provider's callsign, destination the station.
    Public Class ConnectionEvents
        Private intState As Connection.ConnectionState
        Private intConnectionID As Integer
        Private strSource As String
        Private strDestination As String

        Friend Sub New(intNewState As Connection.ConnectionState, intID As Integer, strSrc As String, strDst As String)
            intState = intNewState : intConnectionID = intID : strSource = strSrc : strDestination = strDst
        End Sub

        Public Function GetState() As Connection.ConnectionState
            Return intState
        End Function

        Public Function GetConnectionID() As Integer
            Return intConnectionID
        End Function

        Public Function GetSource() As String
            Return strSource
        End Function

        Public Function GetDestination() As String
            Return strDestination
        End Function
    End Class

    Public Class IndicationEvents
        Private intIndication As Connection.IndicationTypes
        Private intConnectionID As Integer

        Friend Sub New(intType As Connection.IndicationTypes, intID As Integer)
            intIndication = intType : intConnectionID = intID
        End Sub

        Public Function GetIndication() As Connection.IndicationTypes
            Return intIndication
        End Function

        Public Function GetConnectionID() As Integer
            Return intConnectionID
        End Function
    End Class

End Namespace
