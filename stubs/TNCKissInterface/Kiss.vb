' Replacement for the TNCKissInterface library: a small working stand-in, not the real library.
' KISS framing (FEND/FESC escapes) and AX.25 frames with callsigns, SSIDs and relays.

Namespace TNCKissInterface

    ''' <summary>
    ''' KISS frame coding. A frame is FEND, a command byte (port in the high nibble), the escaped
    ''' data, FEND. Extra bytes a TNC wants escaped go out as FESC followed by the byte itself.
    ''' </summary>
    Friend Class KissCodec
        Public Const FEND As Byte = &HC0
        Public Const FESC As Byte = &HDB
        Public Const TFEND As Byte = &HDC
        Public Const TFESC As Byte = &HDD

        Public lstExtraEscapes As New List(Of Byte)
        Private lstFrame As New List(Of Byte)
        Private blnEscape As Boolean = False

        Public Function Encode(intPort As Integer, intCommand As Integer, bytData() As Byte) As Byte()
            Dim lstOut As New List(Of Byte) From {FEND}
            For Each bytValue As Byte In New Byte() {CByte(((intPort And &HF) << 4) Or (intCommand And &HF))}.Concat(bytData)
                If bytValue = FEND Then
                    lstOut.Add(FESC) : lstOut.Add(TFEND)
                ElseIf bytValue = FESC Then
                    lstOut.Add(FESC) : lstOut.Add(TFESC)
                ElseIf lstExtraEscapes.Contains(bytValue) Then
                    lstOut.Add(FESC) : lstOut.Add(bytValue)
                Else
                    lstOut.Add(bytValue)
                End If
            Next
            lstOut.Add(FEND)
            Return lstOut.ToArray()
        End Function

        ' Takes one received byte; returns a whole frame (command byte first) when a FEND ends one.
        Public Function Decode(bytValue As Byte) As Byte()
            If bytValue = FEND Then
                blnEscape = False
                If lstFrame.Count = 0 Then Return Nothing
                Dim bytFrame() As Byte = lstFrame.ToArray()
                lstFrame.Clear()
                Return bytFrame
            End If
            If blnEscape Then
                blnEscape = False
                If bytValue = TFEND Then
                    bytValue = FEND
                ElseIf bytValue = TFESC Then
                    bytValue = FESC
                End If
            ElseIf bytValue = FESC Then
                blnEscape = True
                Return Nothing
            End If
            lstFrame.Add(bytValue)
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' One AX.25 frame (modulo 8): addresses, control, PID and information.
    ''' </summary>
    Friend Class Ax25Frame
        Public Const SABM As Byte = &H2F
        Public Const DISC As Byte = &H43
        Public Const DM As Byte = &HF
        Public Const UA As Byte = &H63
        Public Const UI As Byte = &H3
        Public Const RR As Byte = &H1
        Public Const RNR As Byte = &H5
        Public Const REJ As Byte = &H9
        Public Const PF As Byte = &H10

        Public strDestination As String
        Public strSource As String
        Public lstRelays As New List(Of String)
        Public lstRepeated As New List(Of Boolean)
        Public blnCommand As Boolean = True
        Public bytControl As Byte
        Public bytInfo() As Byte = {}

        Public Sub New()
        End Sub

        Public Sub New(strSrc As String, strDst As String, lstPath As IEnumerable(Of String), bytCtl As Byte, blnCmd As Boolean, Optional bytData() As Byte = Nothing)
            strSource = strSrc.ToUpper : strDestination = strDst.ToUpper : bytControl = bytCtl : blnCommand = blnCmd
            For Each strRelay As String In lstPath
                If strRelay <> "" Then lstRelays.Add(strRelay.ToUpper) : lstRepeated.Add(False)
            Next
            If bytData IsNot Nothing Then bytInfo = bytData
        End Sub

        Public ReadOnly Property IsIFrame As Boolean
            Get
                Return (bytControl And 1) = 0
            End Get
        End Property

        Public ReadOnly Property IsSFrame As Boolean
            Get
                Return (bytControl And 3) = 1
            End Get
        End Property

        ' The frame type without the P/F bit (and without the counters for I and S frames).
        Public ReadOnly Property FrameType As Byte
            Get
                If IsIFrame Then Return 0
                If IsSFrame Then Return CByte(bytControl And &HF)
                Return CByte(bytControl And Not PF)
            End Get
        End Property

        Public ReadOnly Property NS As Integer
            Get
                Return (bytControl >> 1) And 7
            End Get
        End Property

        Public ReadOnly Property NR As Integer
            Get
                Return (bytControl >> 5) And 7
            End Get
        End Property

        Public ReadOnly Property PollFinal As Boolean
            Get
                Return (bytControl And PF) <> 0
            End Get
        End Property

        ' The next relay that has not yet repeated the frame, or -1 when the path is done.
        Public Function NextRelay() As Integer
            Return lstRepeated.IndexOf(False)
        End Function

        ' The path back to the sender: the relays in reverse order.
        Public Function ReturnPath() As List(Of String)
            Dim lstPath As New List(Of String)(lstRelays)
            lstPath.Reverse()
            Return lstPath
        End Function

        Public Shared Function IsValidCallsign(strCall As String) As Boolean
            If strCall Is Nothing Then Return False
            Dim strParts() As String = strCall.Trim.ToUpper.Split("-"c)
            If strParts.Length > 2 OrElse strParts(0).Length < 1 OrElse strParts(0).Length > 6 Then Return False
            If Not strParts(0).All(Function(c) Char.IsLetterOrDigit(c) AndAlso AscW(c) < 128) Then Return False
            If strParts.Length = 1 Then Return True
            Dim intSSID As Integer
            Return Integer.TryParse(strParts(1), intSSID) AndAlso intSSID >= 0 AndAlso intSSID <= 15
        End Function

        ' Same station? "W1ABC" and "W1ABC-0" are the same.
        Public Shared Function SameCall(strA As String, strB As String) As Boolean
            Return NormalCall(strA) = NormalCall(strB)
        End Function

        Private Shared Function NormalCall(strCall As String) As String
            strCall = If(strCall, "").Trim.ToUpper
            If strCall.EndsWith("-0") Then strCall = strCall.Substring(0, strCall.Length - 2)
            Return strCall
        End Function

        Private Shared Sub EncodeAddress(lstOut As List(Of Byte), strCall As String, blnHighBit As Boolean, blnLast As Boolean)
            Dim strParts() As String = strCall.ToUpper.Split("-"c)
            Dim strBase As String = strParts(0).PadRight(6).Substring(0, 6)
            For Each c As Char In strBase
                lstOut.Add(CByte((AscW(c) << 1) And &HFF))
            Next
            Dim intSSID As Integer = If(strParts.Length > 1, CInt(Val(strParts(1))), 0)
            lstOut.Add(CByte(If(blnHighBit, &H80, 0) Or &H60 Or ((intSSID And &HF) << 1) Or If(blnLast, 1, 0)))
        End Sub

        Private Shared Function DecodeAddress(bytData() As Byte, intOffset As Integer) As String
            Dim strBase As String = ""
            For intIndex As Integer = 0 To 5
                strBase &= ChrW(bytData(intOffset + intIndex) >> 1)
            Next
            Dim intSSID As Integer = (bytData(intOffset + 6) >> 1) And &HF
            strBase = strBase.Trim
            If intSSID > 0 Then strBase &= "-" & intSSID.ToString()
            Return strBase
        End Function

        Public Function ToBytes() As Byte()
            Dim lstOut As New List(Of Byte)
            ' AX.25 v2: a command has the C bit set in the destination, a response in the source.
            EncodeAddress(lstOut, strDestination, blnCommand, False)
            EncodeAddress(lstOut, strSource, Not blnCommand, lstRelays.Count = 0)
            For intIndex As Integer = 0 To lstRelays.Count - 1
                EncodeAddress(lstOut, lstRelays(intIndex), lstRepeated(intIndex), intIndex = lstRelays.Count - 1)
            Next
            lstOut.Add(bytControl)
            If IsIFrame OrElse FrameType = UI Then
                lstOut.Add(&HF0)  ' PID: no layer 3
                lstOut.AddRange(bytInfo)
            End If
            Return lstOut.ToArray()
        End Function

        ' Returns Nothing for anything too short or malformed to be an AX.25 frame.
        Public Shared Function Parse(bytData() As Byte) As Ax25Frame
            If bytData Is Nothing OrElse bytData.Length < 15 Then Return Nothing
            Dim objFrame As New Ax25Frame()
            objFrame.strDestination = DecodeAddress(bytData, 0)
            objFrame.strSource = DecodeAddress(bytData, 7)
            objFrame.blnCommand = (bytData(6) And &H80) <> 0
            Dim intOffset As Integer = 14
            Dim blnLast As Boolean = (bytData(13) And 1) <> 0
            While Not blnLast
                If intOffset + 7 >= bytData.Length OrElse objFrame.lstRelays.Count = 8 Then Return Nothing
                objFrame.lstRelays.Add(DecodeAddress(bytData, intOffset))
                objFrame.lstRepeated.Add((bytData(intOffset + 6) And &H80) <> 0)
                blnLast = (bytData(intOffset + 6) And 1) <> 0
                intOffset += 7
            End While
            objFrame.bytControl = bytData(intOffset)
            intOffset += 1
            If objFrame.IsIFrame OrElse objFrame.FrameType = UI Then
                intOffset += 1  ' PID
                If intOffset > bytData.Length Then Return Nothing
                objFrame.bytInfo = bytData.Skip(intOffset).ToArray()
            End If
            Return objFrame
        End Function
    End Class

End Namespace
