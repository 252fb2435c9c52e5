' Starts a named background thread when constructed, and that thread registers this site's
' channels through Globals. It makes one call for each TNC port, indexed from 0, then one more for
' VARA FM when that is enabled. Any exception on the thread is logged, not raised. Option Compare
' Text makes the service-code string comparisons case-insensitive.
Option Compare Text

Public Class StatusReport
    Dim thrReport As System.Threading.Thread

    Public Sub New()
        ' New returns as soon as the thread starts, so callers cannot assume the channels are
        ' registered yet.
        thrReport = New System.Threading.Thread(AddressOf UpdateSOLRITRAChannelsThread)
        thrReport.Name = "Update SOLRITRA Channels Thread"
        thrReport.Start()
    End Sub

    Private Sub UpdateSOLRITRAChannelsThread()
        Try
            'Update SOLRITRA channels for this site
            If Globals.stcSiteProperties.BaseCall <> "" Then
                If Globals.stcSiteProperties.ServiceCode <> Globals.strMARSServiceCode Then
                    If Globals.stcSiteProperties.ServiceCode = Globals.strEmCommServiceCode Then
                    End If
                End If
            End If

            Dim c As Globals.ChannelRecord
            c.Gridsquare = Globals.stcSiteProperties.GridSquare
            c.OperatingHours = Globals.stcSiteProperties.OperatingHours

            'Update all ports that are on their own TNC/modem
            c.ServiceDesignator = Globals.stcSiteProperties.ServiceCode
            For n As Integer = 0 To Globals.stcTNCProperties.NumberOfPorts - 1
                Globals.AddSOLRITRAChannelOnWLWMaster(n)
            Next
            If Globals.blnEnableVaraFM Then
                Globals.AddVaraSOLRITRAChannelOnWLWMaster()
            End If
        Catch ex As Exception
            Logs.WriteException("[UpdateSOLRITRAChannelThread] : " & ex.Message, True)
        End Try
    End Sub

End Class
