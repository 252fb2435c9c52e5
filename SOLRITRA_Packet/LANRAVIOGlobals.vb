''' <summary>
''' Keeps the shared state for talking to the lanravio32.dll host. ConnecttoLANRAVIO32 registers a
''' named window message and creates a hidden form whose window receives that message. The stream
''' and connection arrays, the remote port count and the remote port property records are kept here
''' for use across the program. ConvToAX25 packs a callsign into a seven-byte address. The two
''' remote port functions read and write one INI section per port with the same keys, so a record
''' written by one is read back by the other.
''' </summary>
Module LANRAVIOGlobals
    Public LANRAVIOMsg As UInt32
    Public LANRAVIOWindowHandle As IntPtr 'External Application Message Windows handle
    Public LANRAVIOForm As LANRAVIOHiddenForm
    ''' <summary>
    ''' Declaring (64) in VB gives indexes 0 through 64, which is 65 elements, so the 1 to 64 range
    ''' in the comment fits with room to spare, and index 0 also exists.
    ''' </summary>
    Public LANRAVIOStream(64) As Integer '1 To 64 (Max Number of Ports is 63)
    Public LANRAVIOConnectionID(64) As Integer '1 To 64 (Max Number of Ports is 63)
    '----------------------------------------------------------------------------
    Public intNumberofRemoteports As Integer
    Public Structure RemotePortProperties '-- Frequency, Antenna and Power Info
        Dim Defined As Integer
        Dim GridSquare As String
        Dim Callsign As String
        Dim Frequency As Integer
        Dim Power As Integer
        Dim AntHgt As Integer
        Dim AntennaDirection As String
        Dim AntennaGain As Integer
        Dim OnAirBaud As Integer
        Dim Description As String
    End Structure
    ''' <summary>
    ''' Declaring (1) gives two records, at indexes 0 and 1. Any larger port index used with this
    ''' array must be handled by resizing it first.
    ''' </summary>
    Public stcRemotePortProperties(1) As RemotePortProperties
    '-----------------------------------Prototypes from Win32 API---------------------------------
    Declare Function GetNumberofPorts Lib "lanravio32.dll" Alias "_GetNumberofPorts@0" () As Integer
    Declare Sub CheckTimer Lib "lanravio32.dll" Alias "_CheckTimer@0" ()
    Declare Function GetPortDescription Lib "lanravio32.dll" Alias "_GetPortDescription@8" (ByVal Port As Integer, ByRef Desc As String) As Integer
    Declare Function SendRaw Lib "lanravio32.dll" Alias "_SendRaw@12" (ByVal Port As Integer, ByRef Msg As String, ByVal Len As Integer) As Integer
    Declare Function GetApplCallVB Lib "lanravio32.dll" Alias "_GetApplCallVB@8" (ByVal Appl As Integer, ByRef ApplCall As String) As Integer
    Declare Function FindFreeStream Lib "lanravio32.dll" Alias "_FindFreeStream@0" () As Integer
    Declare Function DeallocateStream Lib "lanravio32.dll" Alias "_DeallocateStream@4" (ByVal Stream As Integer) As Integer
    Declare Function TXCount Lib "lanravio32.dll" Alias "_TXCount@4" (ByVal Stream As Integer) As Integer
    Declare Function LANRAVIOSetHandle Lib "lanravio32.dll" Alias "_LANRAVIOSetHandle@8" (ByVal Window As Integer, ByVal Handle As UInt32) As Integer
    '--- Added to connect to LANRAVIO
    Declare Function SessionControl Lib "lanravio32.dll" Alias "_SessionControl@12" (ByVal Handle As Integer, ByVal action As Integer, ByVal flag As Integer) As Integer
    Declare Function SessionState Lib "lanravio32.dll" Alias "_SessionState@12" (ByVal Stream As Integer, ByRef State As Integer, ByRef Changed As Integer) As Integer
    Declare Function SessionStateNoAck Lib "lanravio32.dll" Alias "_SessionStateNoAck@8" (ByVal Stream As Integer, ByRef State As Integer) As Integer
    Declare Function SetAppl Lib "lanravio32.dll" Alias "_SetAppl@12" (ByVal Handle As Integer, ByVal Flags As Integer, ByVal Mask As Integer) As Integer
    Declare Function GetMsg Lib "lanravio32.dll" Alias "_GetMsg@16" (ByVal Stream As Integer, ByRef Buffer As String, ByRef Len As Integer, ByRef count As Integer) As Integer
    Declare Function SendMsg Lib "lanravio32.dll" Alias "_SendMsg@12" (ByVal Stream As Integer, ByRef Buffer As String, ByVal Len As Integer) As Integer
    Declare Function GetCallsign Lib "lanravio32.dll" Alias "_GetCallsign@8" (ByVal Stream As Integer, ByRef Buffer As String) As Integer
    Declare Function GetRaw Lib "lanravio32.dll" Alias "_GetRaw@16" (ByVal Stream As Integer, ByRef Buffer As String, ByRef Len As Integer, ByRef count As Integer) As Integer
    Declare Function DecodeFrame Lib "lanravio32.dll" Alias "_DecodeFrame@12" (ByRef Buffer As String, ByRef buffer2 As String, ByVal Stamp As Integer) As Integer
    Declare Function GetConnectionInfo Lib "lanravio32.dll" Alias "_GetConnectionInfo@28" (ByVal stream As Integer, ByRef callsign As String, ByRef port As Integer, ByRef sesstype As Integer, ByRef paclen As Integer, ByRef maxframe As Integer, ByRef l4window As Integer) As Integer
    '--- End of Addition to Connect with LANRAVIO
    Declare Function RegisterWindowMessage Lib "user32.dll" Alias "RegisterWindowMessageA" (ByRef Msg As String) As UShort
    ''' <summary>
    ''' The values 1, 2 and 4 are separate bits, so they can be combined and tested together in one
    ''' flag word.
    ''' </summary>
    Public Const LANRAVIOMonitorAvail = 1
    Public Const LANRAVIODataAvail = 2
    Public Const LANRAVIOStateChange = 4
    Public Sub ConnecttoLANRAVIO32()
        Dim strMsg As String
        strMsg = "LANRAVIOWindowMessage"
        ' The id must be registered before the hidden form exists, because its WndProc compares
        ' every incoming message against LANRAVIOMsg.
        LANRAVIOMsg = RegisterWindowMessage(strMsg)
        'deal with application messages from the LANRAVIO Host      
        Try
            GetNumberofPorts()
            CheckTimer()
            LANRAVIOForm = New LANRAVIOHiddenForm
            LANRAVIOForm.Visible = False
            ' Reading Handle creates the form's window without showing it. The hidden form's Load
            ' event does not fire until the form is shown, so this assignment is what gives the
            ' program a usable handle while the form stays invisible.
            LANRAVIOWindowHandle = LANRAVIOForm.Handle
        Catch ex As Exception
            ' A failure is only reported. LANRAVIOMsg is already set, but LANRAVIOForm and LANRAVIOWindowHandle
            ' may still be unset.
            MsgBox(Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the caller's buffer, which must have at least seven elements, with an AX.25-style
    ''' address. Each callsign character is doubled, which is a one-bit left shift, and unused
    ''' positions keep &amp;H40, which is a doubled space. Byte 6 holds &amp;H60 Or (ssid * 2). For
    ''' example, "AB-3" gives 130, 132, four bytes of &amp;H40, and then &amp;H66. The function
    ''' returns False when the SSID is 16 or more or the callsign is longer than six characters.
    ''' </summary>
    Public Function ConvToAX25(ByVal strCall As String, ByVal ax25call As Byte()) As Boolean
        Dim sign As Byte
        For x = 0 To 5 : ax25call(x) = &H40 : Next
        ax25call(6) = CByte(&H60) And &HFF
        strCall = strCall.Trim()
        For i = 0 To strCall.Length() - 1
            sign = Asc(strCall.Substring(i, 1))
            If sign = 45 Then ' Aha - a minus sign
                ' Everything after the minus sign is taken as the SSID. If that text is empty or
                ' not numeric, CInt throws and the exception leaves this function.
                Dim ssid As Integer = CInt(strCall.Substring(i + 1))
                If ssid < 16 Then
                    ax25call(6) = CByte(&H60 Or (ssid + ssid))
                    Return True
                Else
                    Return False
                End If
            Else
                ' Reaching index 6 means six characters have been read with no minus sign among
                ' them, so the callsign is too long. In that case the buffer is left partly
                ' filled.
                If i = 6 Then Return False
                ax25call(i) = CByte(sign + sign)
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Sends action 2 with flag 0 to the DLL for this stream. The DLL's return value is ignored, so
    ''' the caller gets no sign of failure.
    ''' </summary>
    Public Sub Disconnect(ByVal Stream As Integer)
        '--- Disconnect the client (remote app) specified by the
        '    Stream index in the Static LANRAVIOStream array        
        SessionControl(Stream, 2, 0)
    End Sub
    ''' <summary>
    ''' Fills the passed record from the section "Remote Port N Properties", where N is
    ''' intPortIndex. Missing keys take their defaults: empty strings, zero numbers, "OMNI" for
    ''' direction and 1200 for baud. Defined is not read, so it keeps whatever value the caller
    ''' passed in. If any read throws, the function returns False and the fields set before the
    ''' failure stay changed.
    ''' </summary>
    Public Function GetRemotePortProperties(ByRef objPortProperties As RemotePortProperties, ByVal intPortIndex As Integer) As Boolean
        '-- Purpose: Initialize the Specified Remote Port Properties from INI File
        Try
            With objPortProperties
                .Description = objINIFile.GetString("Remote Port " & intPortIndex.ToString() & " Properties", "Description", "")
                .GridSquare = objINIFile.GetString("Remote Port " & intPortIndex.ToString() & " Properties", "Grid Square", "")
                .Callsign = objINIFile.GetString("Remote Port " & intPortIndex.ToString() & " Properties", "Callsign", "")
                .Frequency = CInt(objINIFile.GetInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Frequency", 0))
                .Power = CInt(objINIFile.GetInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Power", 0))
                .AntHgt = CInt(objINIFile.GetInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Antenna Height", 0))
                .AntennaDirection = objINIFile.GetString("Remote Port " & intPortIndex.ToString() & " Properties", "Antenna Direction", "OMNI")
                .AntennaGain = CInt(objINIFile.GetInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Antenna Gain", 0))
                .OnAirBaud = CInt(objINIFile.GetInteger("Remote Port " & intPortIndex.ToString() & " Properties", "On-Air Baud Rate", 1200))
            End With
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes the record under the same section name and keys that GetRemotePortProperties reads.
    ''' Defined is always written as 1, whatever the record holds. If a write throws, the function
    ''' returns False, but the keys written before it stay in the file.
    ''' </summary>
    Public Function UpdateRemotePortProperties(ByVal objPortProperties As RemotePortProperties, ByVal intPortIndex As Integer) As Boolean
        '-- Purpose: Update the Specified Remote Port Properties into INI File
        Try
            With objPortProperties
                objINIFile.WriteInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Defined", 1)
                objINIFile.WriteString("Remote Port " & intPortIndex.ToString() & " Properties", "Description", .Description)
                objINIFile.WriteString("Remote Port " & intPortIndex.ToString() & " Properties", "Grid Square", .GridSquare)
                objINIFile.WriteString("Remote Port " & intPortIndex.ToString() & " Properties", "Callsign", .Callsign)
                objINIFile.WriteInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Frequency", .Frequency)
                objINIFile.WriteInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Power", .Power)
                objINIFile.WriteInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Antenna Height", .AntHgt)
                objINIFile.WriteString("Remote Port " & intPortIndex.ToString() & " Properties", "Antenna Direction", .AntennaDirection)
                objINIFile.WriteInteger("Remote Port " & intPortIndex.ToString() & " Properties", "Antenna Gain", .AntennaGain)
                objINIFile.WriteInteger("Remote Port " & intPortIndex.ToString() & " Properties", "On-Air Baud Rate", .OnAirBaud)
            End With
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
