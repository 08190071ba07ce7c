' Stand-in for the Tcp component of Dart PowerTCP Sockets, a sold library that no registry serves.
' It holds only what Checker calls and connects for real through System.Net.Sockets.
Imports System.Net.Sockets

Namespace Global.Dart.PowerTCP.Sockets
    Public Class Tcp
        Private Client As New TcpClient
        ' Milliseconds a connect may stay pending before it fails with Winsock's time-out.
        Public ConnectTimeout As Integer
        Public DoEvents As Boolean

        Public Sub Connect(ByVal host As String, ByVal port As Integer)
            Dim pending As IAsyncResult = Client.BeginConnect(host, port, Nothing, Nothing)
            If Not pending.AsyncWaitHandle.WaitOne(ConnectTimeout) Then
                Client.Close()
                Throw New SocketException(SocketError.TimedOut)
            End If
            Client.EndConnect(pending)
        End Sub

        Public ReadOnly Property Connected As Boolean
            Get
                Return Client.Connected
            End Get
        End Property

        Public Sub Close()
            Client.Close()
        End Sub

        Public Sub Dispose()
            Client.Dispose()
        End Sub
    End Class
End Namespace
