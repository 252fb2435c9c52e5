' Declares handler signatures matching the IPWorks TCPPort accept and disconnect events.
Imports System.Text
Imports System.Threading
Imports nsoftware

Delegate Sub NewTCPHandler(ByVal sender As System.Object, ByVal e As IPWorks.TCPPort.AcceptedEventArgs)
Delegate Sub DisconnectedTCPHandler(ByVal sender As System.Object, ByVal e As IPWorks.TCPPort.DisconnectedEventArgs)
