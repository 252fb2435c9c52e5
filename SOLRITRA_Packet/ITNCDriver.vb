''' <summary>
''' The channel server that PrimaryThread starts for the TNC type in the settings: one for the
''' packet channels (objServer) and one for VARA FM (objVaraFMServer).
''' </summary>
Public Interface ITNCDriver
    Function Initialize() As Boolean
    Sub Release()
    Sub SysopDisconnect(ByVal intPort As Integer, ByVal strStream As String)
    Sub DisconnectPacketLink(ByVal intConnectionId As Integer)
    Sub ProcessWindowsMessage(ByRef m As System.Windows.Forms.Message)
End Interface
