Imports System.Data.OleDb
Public Module Start
    ''' <summary>
    ''' The list position of each Session is the row number handed to its Checker, so ShowServer can
    ''' find the Session again from the gRow that the event carries.
    ''' </summary>
    Private Sessions As New List(Of Session)

    Sub Main()
        Dim drServers As OleDbDataReader = RunSQL("SELECT ID, SessName, ServerName, SessPort FROM Servers;")
        While drServers.Read()
            Dim sess As New Session(drServers("ID"))
            sess.ID = drServers("ID")
            sess.Name = drServers("SessName")
            sess.Server = drServers("ServerName")
            ' When SessPort is NULL, no port is set and the Session keeps its own default port.
            If Not IsDBNull(drServers("SessPort")) Then
                sess.port = drServers("SessPort")
            End If
            Sessions.Add(sess)
        End While
        ' The reader is closed before any check starts, because each check writes its result back
        ' to Servers.
        drServers.Close()
        For i As Integer = 0 To Sessions.Count - 1
            ' i goes in as the row and Sessions(i).ID as the database key, so one Checker both
            ' reports and records the same server.
            Dim chkServer As New Checker(Sessions(i).Server, Sessions(i).port, i, Sessions(i).ID)
            AddHandler chkServer.gValueOut, AddressOf ShowServer
            chkServer.DoWork()
        Next
    End Sub

    Private Sub ShowServer(ByVal gValue As Integer, ByVal gRow As Integer)
        Dim sess As Session = Sessions(gRow)
        Console.WriteLine(sess.Name & " " & sess.Server & ":" & sess.port & " " & If(gValue = 0, "up", "down"))
    End Sub
End Module
