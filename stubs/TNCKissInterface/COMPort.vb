' Replacement for the TNCKissInterface library: a small working stand-in, not the real library.
' COMPort is the KISS link to the TNC (TCP or serial), read on a thread of its own; TNCChannel is
' one KISS port number on it.

Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Threading

<Assembly: InternalsVisibleTo("RadioStandIn")>

Namespace TNCKissInterface

    ''' <summary>
    ''' Opens a TCP or serial stream to a KISS TNC and starts a background reader thread. That
    ''' thread decodes the stream into KISS frames, skips any frame whose command nibble is nonzero,
    ''' and passes data frames to the TNCChannel registered for the port in the high nibble.
    ''' Outgoing frames from channels are encoded in SendFrame under the write lock, which the
    ''' escape-list update also takes. A write failure or the end of reading clears Enabled, after
    ''' which sends are skipped. TNCChannel parses each received frame. If the next relay is a
    ''' digipeating provider, the first such provider repeats it; otherwise it goes to the first
    ''' enabled provider whose callsign is the destination.
    ''' </summary>
    Public Class COMPort
        Private objTcpClient As TcpClient
        Private objSerial As IO.Ports.SerialPort
        Private objStream As Stream
        Private thrReader As Thread
        Private objWriteLock As New Object
        Private objCodec As New KissCodec()
        Private objChannels(15) As TNCChannel
        Private strEscapedChars As String = ""
        Private lstEscapedBytes As New List(Of Byte)
        Private blnEnabled As Boolean = False

        ' KISS over TCP: strPort is "TCP".
        Public Sub New(strPort As String, strHost As String, intPort As Integer)
            objTcpClient = New TcpClient(strHost, intPort)
            objTcpClient.NoDelay = True
            objStream = objTcpClient.GetStream()
            StartReader()
        End Sub

        ' KISS over a serial port.
        Public Sub New(strPort As String, intBaud As Integer)
            objSerial = New IO.Ports.SerialPort(strPort, intBaud, IO.Ports.Parity.None, 8, IO.Ports.StopBits.One)
            objSerial.Handshake = IO.Ports.Handshake.None
            objSerial.RtsEnable = True
            objSerial.DtrEnable = True
            objSerial.Open()
            objStream = objSerial.BaseStream
            StartReader()
        End Sub

        Private Sub StartReader()
            blnEnabled = True
            thrReader = New Thread(AddressOf ReadLoop)
            thrReader.IsBackground = True
            thrReader.Name = "KISS reader"
            thrReader.Start()
        End Sub

        Public ReadOnly Property Enabled As Boolean
            Get
                Return blnEnabled
            End Get
        End Property

        ' Characters escaped on the way out, besides FEND and FESC.
        Public Property escapedCharList As String
            Get
                Return strEscapedChars
            End Get
            Set(value As String)
                strEscapedChars = If(value, "")
                UpdateEscapes()
            End Set
        End Property

        ' Bytes escaped on the way out, as hex values separated by commas or spaces ("11,13").
        Public Sub SetEscapedCharsList(strBytes As String)
            lstEscapedBytes.Clear()
            For Each strHex As String In If(strBytes, "").Split({","c, " "c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                lstEscapedBytes.Add(Convert.ToByte(strHex.Trim.Replace("0x", "").Replace("0X", ""), 16))
            Next
            UpdateEscapes()
        End Sub

        Private Sub UpdateEscapes()
            SyncLock objWriteLock
                objCodec.lstExtraEscapes = strEscapedChars.Select(Function(c) CByte(AscW(c) And &HFF)).Concat(lstEscapedBytes).Distinct().ToList()
            End SyncLock
        End Sub

        Public Function CreateChannel(intPort As Integer) As TNCChannel
            objChannels(intPort) = New TNCChannel(Me, intPort)
            Return objChannels(intPort)
        End Function

        Friend Sub SendFrame(intPort As Integer, intCommand As Integer, bytData() As Byte)
            SyncLock objWriteLock
                If Not blnEnabled Then Exit Sub
                Dim bytFrame() As Byte = objCodec.Encode(intPort, intCommand, bytData)
                Try
                    objStream.Write(bytFrame, 0, bytFrame.Length)
                    objStream.Flush()
                Catch
                    blnEnabled = False
                End Try
            End SyncLock
        End Sub

        Private Sub ReadLoop()
            Dim objDecoder As New KissCodec()
            Dim bytBuffer(4095) As Byte
            Try
                Do While blnEnabled
                    Dim intRead As Integer = objStream.Read(bytBuffer, 0, bytBuffer.Length)
                    If intRead <= 0 Then Exit Do
                    For intIndex As Integer = 0 To intRead - 1
                        Dim bytFrame() As Byte = objDecoder.Decode(bytBuffer(intIndex))
                        ' Only data frames (command 0) come from a TNC; the port is the high nibble.
                        If bytFrame Is Nothing OrElse (bytFrame(0) And &HF) <> 0 Then Continue For
                        Dim objChannel As TNCChannel = objChannels(bytFrame(0) >> 4)
                        If objChannel IsNot Nothing AndAlso objChannel.Enabled Then objChannel.Receive(bytFrame.Skip(1).ToArray())
                    Next
                Loop
            Catch
            End Try
            blnEnabled = False
        End Sub

        Public Sub Close()
            blnEnabled = False
            Try
                If objTcpClient IsNot Nothing Then objTcpClient.Close()
                If objSerial IsNot Nothing Then objSerial.Close()
            Catch
            End Try
            If thrReader IsNot Nothing AndAlso thrReader IsNot Thread.CurrentThread Then thrReader.Join(1000)
        End Sub
    End Class

    Public Class TNCChannel
        Private objPort As COMPort
        Private intPort As Integer
        Private lstProviders As New List(Of DataLinkProvider)
        Public Enabled As Boolean = True
        Public packetMonitorEnable As Integer = 0

        Friend Sub New(objComPort As COMPort, intKissPort As Integer)
            objPort = objComPort
            intPort = intKissPort
        End Sub

        ' The KISS parameter frames.
        Public Sub SetTXDelay(intValue As Integer)
            objPort.SendFrame(intPort, 1, {CByte(intValue And &HFF)})
        End Sub

        Public Sub SetPersistence(intValue As Integer)
            objPort.SendFrame(intPort, 2, {CByte(intValue And &HFF)})
        End Sub

        Public Sub SetSlotTime(intValue As Integer)
            objPort.SendFrame(intPort, 3, {CByte(intValue And &HFF)})
        End Sub

        Public Sub SetTXFullDuplex(blnValue As Boolean)
            objPort.SendFrame(intPort, 5, {CByte(If(blnValue, 1, 0))})
        End Sub

        Public Function CreateProvider(strCallsign As String) As DataLinkProvider
            If Not Ax25Frame.IsValidCallsign(strCallsign) Then Throw New Exception("Bad callsign supplied: " & strCallsign)
            Dim objProvider As New DataLinkProvider(Me, strCallsign.Trim.ToUpper)
            SyncLock lstProviders
                lstProviders.Add(objProvider)
            End SyncLock
            Return objProvider
        End Function

        Friend Sub SendFrame(objFrame As Ax25Frame)
            If Enabled Then
                If packetMonitorEnable <> 0 Then Monitor("Sent", objFrame)
                objPort.SendFrame(intPort, 0, objFrame.ToBytes())
            End If
        End Sub

        Private Sub Monitor(strDirection As String, objFrame As Ax25Frame)
            Diagnostics.Trace.WriteLine("KISS " & intPort.ToString() & " " & strDirection & ": " & objFrame.strSource & ">" & objFrame.strDestination &
                                        If(objFrame.lstRelays.Count > 0, "," & String.Join(",", objFrame.lstRelays), "") & " ctl " & Hex(objFrame.bytControl))
        End Sub

        ' A frame off the air: delivered to the provider it is for, or repeated by a provider that
        ' digipeats and is the next relay on its path.
        Friend Sub Receive(bytData() As Byte)
            Dim objFrame As Ax25Frame = Ax25Frame.Parse(bytData)
            If objFrame Is Nothing Then Exit Sub
            If packetMonitorEnable <> 0 Then Monitor("Received", objFrame)
            Dim intRelay As Integer = objFrame.NextRelay()
            Dim arrProviders() As DataLinkProvider
            SyncLock lstProviders
                arrProviders = lstProviders.ToArray()
            End SyncLock
            For Each objProvider As DataLinkProvider In arrProviders
                If Not objProvider.Enabled Then Continue For
                If intRelay >= 0 Then
                    If objProvider.digipeatEnable AndAlso Ax25Frame.SameCall(objFrame.lstRelays(intRelay), objProvider.Callsign) Then
                        objFrame.lstRepeated(intRelay) = True
                        SendFrame(objFrame)
                        Exit Sub
                    End If
                ElseIf Ax25Frame.SameCall(objFrame.strDestination, objProvider.Callsign) Then
                    objProvider.Receive(objFrame)
                    Exit Sub
                End If
            Next
        End Sub

        Public Sub Close()
            Enabled = False
        End Sub
    End Class

End Namespace
