''' <summary>
''' Holds shared program state: the buffer-mode enum, the settings fields that Main fills from the
''' INI file, and a logging helper.
''' </summary>
Module Globals

#Region "Communication"
    ' _______________________________________________________________________________________

    Public Enum BufferType
		Line			' 0
		Word			' 1
		Character		' 2
	End Enum

#End Region

#Region "Configuration"

    ''' <summary>
    ''' Config.ini sits beside the executable; Main reads its settings on load and writes window
    ''' geometry back on close.
    ''' </summary>
    Public objINIFile As New INIFile(Application.StartupPath + "\Config.ini")

	'Properties
	Public intBaudRate As Integer
	Public intDataBits As Integer
	Public strLog As String
	Public intWriteTimeout As Integer
	Public intParity As Integer
	Public intStopBits As Integer
	Public intHandshake As Integer
	Public enmBufferType As BufferType
	Public blnRTSEnabled As Boolean
	Public blnDTREnabled As Boolean
	Public blnLocalEcho As Boolean
	Public blnWordWrap As Boolean
	Public intIPPort As Integer
	Public strIPAddress As String
	Public strSerialPort As String
	Public blnTCPServerActive As Boolean
	Public blnUseTCP As Boolean

#End Region

#Region "Logging"

	''' <summary>
	''' Needs strLog to be set first, which Main_Load does; Time is passed straight through to
	''' LogFile.WriteString.
	''' </summary>
	Public Sub WriteLogLine(ByVal strLine As String, Optional ByVal Time As Boolean = True)
		LogFile.WriteString(strLog, strLine, Time)
    End Sub

#End Region

End Module
