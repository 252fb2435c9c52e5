' Replacement for the IP*Works TCP client component (Ipport): a small working stand-in over
' System.Net.Sockets, not the real library. Only the members the programs call.
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace nsoftware.IPWorks

    Public Class Ipport
        Inherits Component

        Public Event OnConnected(ByVal sender As Object, ByVal e As IpportConnectedEventArgs)
        Public Event OnReadyToSend(ByVal sender As Object, ByVal e As IpportReadyToSendEventArgs)
        Public Event OnDataIn(ByVal sender As Object, ByVal e As IpportDataInEventArgs)
        Public Event OnDisconnected(ByVal sender As Object, ByVal e As IpportDisconnectedEventArgs)
        Public Event OnError(ByVal sender As Object, ByVal e As IpportErrorEventArgs)

        Public Property About As String = ""
        Public Property RemoteHost As String = ""
        Public Property RemotePort As Integer
        Public Property Timeout As Integer = 60 ' seconds a connect may take
        Public Property KeepAlive As Boolean
        Public Property Linger As Boolean = True
        Public Property AcceptData As Boolean = True ' False holds incoming data in the socket
        Public Property EOL As String = "" ' when set, OnDataIn gets one event per line

        Private objClient As TcpClient ' the current connection, Nothing when closed
        Private objEncoding As Encoding = Encoding.GetEncoding(28591) ' one char per byte

        Public Sub New()
        End Sub

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Connected As Boolean
            Get
                Return objClient IsNot Nothing
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    If Not Connected Then Open()
                Else
                    Disconnect()
                End If
            End Set
        End Property

        Public Sub Connect(ByVal strHost As String, ByVal intPort As Integer)
            RemoteHost = strHost
            RemotePort = intPort
            Connected = True
        End Sub

        ' Opens the connection, waiting at most Timeout seconds, then starts the reader thread.
        Private Sub Open()
            Dim objC As New TcpClient()
            Try
                Dim objResult As IAsyncResult = objC.BeginConnect(RemoteHost, RemotePort, Nothing, Nothing)
                ' A Timeout of 0 waits here without limit, unlike IP*Works, where 0 makes
                ' operations asynchronous and Connect returns at once.
                Dim intWait As Integer = If(Timeout > 0, Timeout * 1000, System.Threading.Timeout.Infinite)
                If Not objResult.AsyncWaitHandle.WaitOne(intWait) Then
                    Throw New TimeoutException("Timeout connecting to " & RemoteHost & ":" & RemotePort)
                End If
                objC.EndConnect(objResult)
            Catch ex As Exception
                objC.Close()
                Dim intCode As Integer = If(TypeOf ex Is SocketException, CType(ex, SocketException).ErrorCode, 1)
                RaiseEvent OnConnected(Me, New IpportConnectedEventArgs(intCode))
                Throw
            End Try
            objC.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, KeepAlive)
            If Linger Then objC.LingerState = New LingerOption(True, 10)
            objClient = objC
            Dim thrReader As New Thread(Sub() ReadLoop(objC))
            thrReader.IsBackground = True
            thrReader.Start()
        End Sub

        Public Sub Disconnect()
            Dim objC As TcpClient = Interlocked.Exchange(objClient, Nothing)
            If objC Is Nothing Then Return
            objC.Close()
            RaiseEvent OnDisconnected(Me, New IpportDisconnectedEventArgs())
        End Sub

        Public WriteOnly Property DataToSendB As Byte()
            Set(ByVal value As Byte())
                Send(value)
            End Set
        End Property

        Public WriteOnly Property DataToSend As String
            Set(ByVal value As String)
                Send(objEncoding.GetBytes(value))
            End Set
        End Property

        Public Sub Send(ByVal bytData As Byte())
            Dim objC As TcpClient = objClient
            If objC Is Nothing Then Throw New InvalidOperationException("Not connected")
            SyncLock objC ' one frame at a time when several threads send
                objC.GetStream().Write(bytData, 0, bytData.Length)
            End SyncLock
        End Sub

        ' The reader thread: raises OnConnected and OnReadyToSend, then OnDataIn for what arrives,
        ' and OnDisconnected when the far side closes (a local Disconnect raises its own).
        Private Sub ReadLoop(ByVal objC As TcpClient)
            Dim bytBuffer(8191) As Byte
            Dim strLine As String = ""
            Dispatch(Sub() RaiseEvent OnConnected(Me, New IpportConnectedEventArgs(0)))
            Dispatch(Sub() RaiseEvent OnReadyToSend(Me, New IpportReadyToSendEventArgs()))
            Try
                Dim objStream As NetworkStream = objC.GetStream()
                Do
                    Do While Not AcceptData And objClient Is objC
                        Thread.Sleep(50)
                    Loop
                    Dim intCount As Integer = objStream.Read(bytBuffer, 0, bytBuffer.Length)
                    If intCount <= 0 Then Exit Do
                    Dim bytData(intCount - 1) As Byte
                    Array.Copy(bytBuffer, bytData, intCount)
                    If EOL = "" Then
                        Dispatch(Sub() RaiseEvent OnDataIn(Me, New IpportDataInEventArgs(bytData, objEncoding)))
                    Else
                        strLine &= objEncoding.GetString(bytData)
                        Dim intEnd As Integer = strLine.IndexOf(EOL)
                        Do While intEnd >= 0
                            Dim bytLine As Byte() = objEncoding.GetBytes(strLine.Substring(0, intEnd))
                            strLine = strLine.Substring(intEnd + EOL.Length)
                            Dispatch(Sub() RaiseEvent OnDataIn(Me, New IpportDataInEventArgs(bytLine, objEncoding)))
                            intEnd = strLine.IndexOf(EOL)
                        Loop
                    End If
                Loop
            Catch
            End Try
            ' Only a connection still current was closed by the far side.
            If Interlocked.CompareExchange(objClient, Nothing, objC) Is objC Then
                objC.Close()
                Dispatch(Sub() RaiseEvent OnDisconnected(Me, New IpportDisconnectedEventArgs()))
            End If
        End Sub

        ' An exception in a handler is reported through OnError instead of ending the thread.
        Private Sub Dispatch(ByVal subEvent As Action)
            Try
                subEvent()
            Catch ex As Exception
                Try
                    RaiseEvent OnError(Me, New IpportErrorEventArgs(ex.Message))
                Catch
                End Try
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Dim objC As TcpClient = Interlocked.Exchange(objClient, Nothing)
            If objC IsNot Nothing Then objC.Close()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Carries only StatusCode; the IP*Works event also has a Description.
    ''' </summary>
    Public Class IpportConnectedEventArgs
        Inherits EventArgs
        Public ReadOnly StatusCode As Integer
        Public Sub New(ByVal intStatusCode As Integer)
            StatusCode = intStatusCode
        End Sub
    End Class

    Public Class IpportReadyToSendEventArgs
        Inherits EventArgs
    End Class

    Public Class IpportDataInEventArgs
        Inherits EventArgs
        Public ReadOnly TextB As Byte()
        Public ReadOnly Text As String
        Public Sub New(ByVal bytData As Byte(), ByVal objEncoding As Encoding)
            TextB = bytData
            Text = objEncoding.GetString(bytData)
        End Sub
    End Class

    Public Class IpportDisconnectedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>
    ''' Carries only Description; the IP*Works event also has an ErrorCode.
    ''' </summary>
    Public Class IpportErrorEventArgs
        Inherits EventArgs
        Public ReadOnly Description As String
        Public Sub New(ByVal strDescription As String)
            Description = strDescription
        End Sub
    End Class

End Namespace
