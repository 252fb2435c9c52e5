' Records any unhandled application exception, then ends the program. A full timestamped report is
' appended to the unhandled-exceptions log and shown to the user. A condensed one-line form goes
' to the system log: parameter lists are stripped, leading frames before the first SOLRITRA_Packet
' frame are dropped, and namespaces are abbreviated to fit 200 characters.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.ApplicationServices

Namespace My
    Partial Friend Class MyApplication

        Private Sub MyUnhandledException(ByVal s As Object, ByVal e As UnhandledExceptionEventArgs) Handles Me.UnhandledException

            Dim strMessage As String = TimestampEx() & "SOLRITRA Packet [" & strProductVersion & "] " & s.ToString & ": " & vbCrLf _
                & e.Exception.Message & vbCrLf _
                & e.Exception.StackTrace & vbCrLf _
                & e.Exception.TargetSite.ToString & vbCrLf & vbCrLf

            My.Computer.FileSystem.WriteAllText((strLogDirectory + "Unhandled Exceptions.log"), strMessage, True)

            ReportUnhandledException(s, e)

            ' The message box blocks until the user dismisses it, and End then stops the process.
            MsgBox(strMessage, MsgBoxStyle.Critical)

            End

        End Sub

        ''' <summary>
        ''' Any failure while condensing or logging is swallowed, so the handler still reaches the
        ''' message box.
        ''' </summary>
        Private Sub ReportUnhandledException(s As Object, e As UnhandledExceptionEventArgs)
            Try
                Dim strStackTrace As String = e.Exception.StackTrace.Replace(vbCrLf, "$").Replace("   at ", " ")

                ' Removes one "(...)" parameter list per pass, at most 100, so "X.Run(Int32
                ' n)$X.Go()" becomes "X.Run$X.Go".
                For i As Integer = 1 To 100
                    Dim p1 As Integer = strStackTrace.IndexOf("("c)
                    If p1 < 0 Then Exit For
                    Dim p2 As Integer = strStackTrace.IndexOf(")"c, p1)
                    If p2 < 0 Then Exit For
                    strStackTrace = strStackTrace.Substring(0, p1) & strStackTrace.Substring(p2 + 1)
                Next
                strStackTrace = strStackTrace.Replace("  ", " ").Trim
                Dim j As Integer = strStackTrace.IndexOf("SOLRITRA_Packet.")
                ' Drops the leading frames before the first SOLRITRA_Packet frame; if none is found,
                ' the whole trace is kept.
                If j > 0 Then strStackTrace = strStackTrace.Substring(j)

                strStackTrace = strStackTrace.Replace("SOLRITRA_Packet.", "RP.").Replace("System.Windows.Forms.", "SWF.")
                If strStackTrace.Length > 200 Then
                    strStackTrace = strStackTrace.Substring(0, 200)
                End If
                WriteSysLog("Unhandled_Exception: " & e.Exception.Message.Trim & "|" & strStackTrace, 4)
                CloseSysLog(5)

            Catch
            End Try
        End Sub

    End Class
End Namespace
