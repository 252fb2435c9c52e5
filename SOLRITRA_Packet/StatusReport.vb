Option Compare Text

''' <summary>
''' Constructing the class starts a background thread that registers one channel per configured TNC
''' port, then a VARA FM channel if enabled, with the network master. Any exception stops the
''' remaining registrations and is logged.
''' </summary>
Public Class StatusReport

    Private thrReport As Threading.Thread
    Public Sub New()

        ' Start thread for responding to status report
        thrReport = New Threading.Thread(AddressOf UpdateSOLRITRAChannelsThread)
        thrReport.Name = "Update SOLRITRA Channels Thread"
        ' Marked as a background thread so an unfinished registration never keeps the application
        ' running after its forms close.
        thrReport.IsBackground = True
        thrReport.Start()

    End Sub

    Private Sub UpdateSOLRITRAChannelsThread()

        Try
            If stcSiteProperties.BaseCall <> "" And stcSiteProperties.ServiceCode <> strMARSServiceCode And stcSiteProperties.ServiceCode <> strEmCommServiceCode Then
            End If

            Dim c As Globals.ChannelRecord

            c.Gridsquare = stcSiteProperties.GridSquare
            c.OperatingHours = stcSiteProperties.OperatingHours
            c.ServiceDesignator = stcSiteProperties.ServiceCode

            ' Add SOLRITRA Channels for each port
            For i As Integer = 0 To stcTNCProperties.NumberOfPorts - 1
                ' Ports are indexed from zero, so three configured ports register indices 0, 1 and
                ' 2, and zero ports register none.
                AddSOLRITRAChannelOnWLWMaster(i)
            Next
            If blnEnableVaraFM Then AddVaraSOLRITRAChannelOnWLWMaster()

        Catch ex As Exception
            WriteException("[UpdateSOLRITRAChannelThread] : " & ex.Message, True)

        End Try

    End Sub
End Class
