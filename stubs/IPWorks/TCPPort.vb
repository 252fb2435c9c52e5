' Replacement for two IP*Works TCPPort event argument types that 001's Port.vb names in
' delegates nothing uses: a stand-in holding the types only, not the real library.
Namespace nsoftware.IPWorks.TCPPort

    Public Class AcceptedEventArgs
        Inherits EventArgs
    End Class

    Public Class DisconnectedEventArgs
        Inherits EventArgs
    End Class

End Namespace
