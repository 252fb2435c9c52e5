' Checks that a Winlink password is set before a speed test, showing the CMS logon dialog when it
' is empty and stopping if it is still empty.
Option Explicit On
Imports Ionic.Zip

Module WL_Speed_Test
    Dim Callsign As String = ""
    Dim GridSquare As String = ""
    Dim Password As String = ""

    Public Sub DoSpeedTest(CurrentPurpose As String)
        Try
            If Globals.WL2KUserPassword = "" Then
                frmCMSLogon.ShowDialog()
                If Globals.WL2KUserPassword = "" Then Exit Sub
            End If
        Catch ex As Exception
            Logs.WriteException("Do Speed Test :: " & ex.Message)
        End Try
    End Sub
End Module
