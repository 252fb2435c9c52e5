' Replacement for SyslogLib: a small working stand-in, not the real library.
' Each entry goes out as one RFC 5424 syslog message over UDP to the host and port named by the
' environment variables SOLRITRA_SYSLOG_HOST and SOLRITRA_SYSLOG_PORT (127.0.0.1 and 514 when unset).
Imports System.Net.Sockets
Imports System.Text

Namespace SyslogLib

    ' The RFC 5424 severities
    Public Enum SyslogSeverity
        Emergency = 0
        Alert = 1
        Critical = 2
        [Error] = 3
        Warning = 4
        Notice = 5
        Informational = 6
        Debug = 7
    End Enum

    Public Class Syslog
        Private strHost As String = "127.0.0.1"
        Private intPort As Integer = 514

        Public Sub New()
            Dim strSetting As String = Environment.GetEnvironmentVariable("SOLRITRA_SYSLOG_HOST")
            If Not String.IsNullOrEmpty(strSetting) Then strHost = strSetting
            strSetting = Environment.GetEnvironmentVariable("SOLRITRA_SYSLOG_PORT")
            If Not String.IsNullOrEmpty(strSetting) Then intPort = CInt(strSetting)
        End Sub

        Public Sub WriteLogEntry(strCall As String, strProgram As String, strVersion As String, strText As String, enmLevel As SyslogSeverity)
            ' Facility 1 (user-level messages); PRI = facility * 8 + severity
            Dim intPri As Integer = 8 + CInt(enmLevel)
            Dim strMessage As String = "<" & intPri & ">1 " & DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ") & " " &
                Environment.MachineName & " " & NilIfEmpty(strProgram) & " - - - " & strCall & " " & strVersion & " " & strText
            Dim bytMessage() As Byte = Encoding.UTF8.GetBytes(strMessage)
            Try
                Using objUdp As New UdpClient()
                    objUdp.Send(bytMessage, bytMessage.Length, strHost, intPort)
                End Using
            Catch
                ' A log entry that can't be sent is dropped
            End Try
        End Sub

        Private Function NilIfEmpty(strText As String) As String
            If String.IsNullOrEmpty(strText) Then Return "-"
            Return strText.Replace(" ", "_")
        End Function
    End Class

End Namespace
