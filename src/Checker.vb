' Probes one server's TCP port and reports the result. DoWork attempts a connection with a 500 ms
' timeout. It then passes an UPDATE that sets UpDown for that server's Servers row by ID to
' SQLWriter.Execute_Retrieve. Finally it raises gValueOut with an error level and the row value
' stored by the constructor.
Imports System.Net.Sockets
Imports Dart.PowerTCP.Sockets
Public Class Checker
    Private host As String
    Private port As Integer
    Private row As String
    Private ID As Long

    Public Event gValueOut As gValueOutEventHandler
    Public Event failureOut As failureOutEventHandler


    Public Sub New(ByVal _host As String, ByVal _port As Integer, ByVal _row As String, ByVal _ID As Long)
        host = _host
        port = _port
        row = _row
        ID = _ID
    End Sub

    Public Sub DoWork()


        ' 0 means connected, and 1 means not connected, NoData or TimedOut; any other failure
        ' leaves the level at 2.
        Dim iTCPerrorLevel As Integer = 2
        Dim bolTestDiag As Boolean = False
        Dim tcpTest As Tcp = New Tcp()

        Try
            tcpTest.ConnectTimeout = 500
            tcpTest.Connect(host, port)
            tcpTest.DoEvents = True
            If tcpTest.Connected Then
                iTCPerrorLevel = 0
                bolTestDiag = True
            Else
                iTCPerrorLevel = 1
                bolTestDiag = False
            End If
        Catch excp As SocketException
            If excp.ErrorCode = SocketError.NoData Then
                iTCPerrorLevel = 1
            End If
            If excp.ErrorCode = SocketError.TimedOut Then
                iTCPerrorLevel = 1
            End If
            bolTestDiag = False
        Catch excp As Exception
            bolTestDiag = False
        Finally
            tcpTest.Close()
            tcpTest.Dispose()
        End Try
        SQLWriter.Execute_Retrieve("UPDATE Servers SET UpDown=" & bolTestDiag & " WHERE ID=" & ID & ";")
        RaiseEvent gValueOut(iTCPerrorLevel, row)
    End Sub
    Public Delegate Sub gValueOutEventHandler(ByVal gValue As Integer, ByVal gRow As Integer)
    Public Delegate Sub failureOutEventHandler(ByVal gvalue As Integer, ByVal grow As Integer)

End Class
