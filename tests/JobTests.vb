' The program keeps its connection string for the whole run, so every test works, one at a time,
' on the one terminal.mdb that a first launch makes in a new temporary current folder.
Public Class JobTests
    ''' <summary>
    ''' True only if the first launch in the static constructor actually made the file.
    ''' </summary>
    Private Shared ReadOnly Created As Boolean

    Shared Sub New()
        ' A new random temporary folder becomes the current directory, so no terminal.mdb exists
        ' before the first launch.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
        Created = CreateAccessDatabase(CurDir() + "\terminal.mdb")
        CreateDBTables()
    End Sub

    ''' <summary>
    ''' Reads column V from the first row, so every query passed in names its result AS V.
    ''' </summary>
    Private Shared Function Value(ByVal SQL As String) As Object
        Dim dr = RunSQL(SQL)
        dr.Read()
        Value = dr("V")
        dr.Close()
    End Function

    ''' <summary>
    ''' libc readlink returns the length of the link target, or -1 on failure, and writes no
    ''' terminating zero.
    ''' </summary>
    Private Declare Function readlink Lib "libc" (ByVal path As String, ByVal buf As Byte(), ByVal size As Integer) As Integer

    ' How many times this process holds terminal.mdb open: once for each connection left open.
    Private Shared Function OpenFiles() As Integer
        ' The one buffer is reused for each descriptor, so only its first n bytes are read, with a
        ' failed -1 clamped to 0.
        Dim target(4095) As Byte
        Return Directory.GetFiles("/proc/self/fd").Count(Function(fd) System.Text.Encoding.UTF8.GetString(target, 0, Math.Max(readlink(fd, target, 4096), 0)).EndsWith("terminal.mdb"))
    End Function

    <Fact>
    Public Sub FirstLaunchMakesTheDatabaseOnce()
        Assert.True(Created)
        ' The seed rows made by CreateDBTables take ID 1, and Server-1 sits in the Root category.
        Assert.Equal(1L, CLng(Value("SELECT ID AS V FROM Category WHERE Category='Root';")))
        Assert.Equal(1L, CLng(Value("SELECT SessCategory AS V FROM Servers WHERE SessName='Server-1';")))
        Dim rows = Value("SELECT COUNT(*) AS V FROM Servers;")
        SetConnStr()
        ' Running SetConnStr again on an existing database must leave the row count unchanged.
        Assert.Equal(rows, Value("SELECT COUNT(*) AS V FROM Servers;"))
        ' The file exists now, so Catalog.Create throws and CreateAccessDatabase returns False.
        Assert.False(CreateAccessDatabase(CurDir() + "\terminal.mdb"))
        ' Where terminal.mdb can't be made, as a folder has its name, no box says a new one was made.
        Dim folder As String = CurDir()
        ' A folder named terminal.mdb inside Blocked stops the file from being created there.
        ChDir(Directory.CreateDirectory(Path.Combine(folder, "Blocked", "terminal.mdb")).Parent.FullName)
        SetConnStr()
        ' Returning to the first folder and resetting keeps the later tests on the real database.
        ChDir(folder)
        SetConnStr()
    End Sub

    <Fact>
    Public Sub RunSQLReadsRows()
        Dim dr = RunSQL("SELECT ServerName FROM Servers WHERE ID=1;")
        Assert.True(dr.Read())
        Assert.Equal("Server-1", dr("ServerName"))
        dr.Close()
    End Sub

    <Fact>
    Public Sub UpStatementCommitsOrRollsBack()
        Dim files As Integer = OpenFiles()
        Assert.Null(RunSQL("UPDATE Servers SET SessPort=3390 WHERE ID=1;"))
        Assert.Equal(3390L, CLng(Value("SELECT SessPort AS V FROM Servers WHERE ID=1;")))
        ' The second statement fails, so the whole transaction rolls back and SessPort stays 3390.
        Assert.Null(RunSQL("UPDATE Servers SET SessPort=3391 WHERE ID=1; UPDATE NoTable SET x=1;"))
        Assert.Equal(3390L, CLng(Value("SELECT SessPort AS V FROM Servers WHERE ID=1;")))
        ' An unchanged count of open handles shows that every connection opened by RunSQL was
        ' closed again.
        Assert.Equal(files, OpenFiles())
    End Sub

    <Fact>
    Public Sub InsertsReturnTheNewID()
        Dim files As Integer = OpenFiles()
        Dim serverID As Long = ExecSQL("INSERT INTO Servers (SessName, ServerName) VALUES ('Added', '127.0.0.1');")
        Assert.Equal(serverID, CLng(Value("SELECT ID AS V FROM Servers WHERE SessName='Added';")))
        Dim categoryID As Long = ExecSQLCategory("INSERT INTO Category (Category) VALUES ('Added');")
        Assert.Equal(categoryID, CLng(Value("SELECT ID AS V FROM Category WHERE Category='Added';")))
        ' Both IDs exceed 1 because the seed rows already hold ID 1.
        Assert.True(serverID > 1 And categoryID > 1)
        Assert.Equal(files, OpenFiles())
    End Sub

    <Fact>
    Public Sub FailuresReturnZeroAndAreLogged()
        Dim logPath As String = Application.StartupPath + "\errors.txt"
        ' Only text appended after this offset is checked, so entries left by earlier runs can't
        ' satisfy the asserts.
        Dim logged As Integer = If(File.Exists(logPath), File.ReadAllText(logPath).Length, 0)
        Dim files As Integer = OpenFiles()
        Assert.Equal(0L, ExecSQL("INSERT INTO NoServers (SessName) VALUES ('x');"))
        Assert.Equal(0L, ExecSQLCategory("INSERT INTO NoCategory (Category) VALUES ('x');"))
        Assert.Null(RunSQL("SELECT * FROM NoTable;"))
        Assert.Equal(files, OpenFiles())
        Dim log As String = File.ReadAllText(logPath).Substring(logged)
        Assert.Contains("INSERT INTO NoServers", log)
        Assert.Contains("no such table: NoCategory", log)
        Assert.Contains("SELECT * FROM NoTable;", log)
        Assert.Contains("at TermServ.AddIns.RunSQL", log)
    End Sub

    <Fact>
    Public Sub CheckerRecordsUpAndDown()
        ' Port 0 lets the system choose a free port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim serverID As Long = ExecSQL("INSERT INTO Servers (SessName, ServerName) VALUES ('Checked', '127.0.0.1');")
        Dim heard As New List(Of Integer)
        ' The row 7 has no meaning here; it only has to come back unchanged as gRow.
        Dim check As New Checker("127.0.0.1", port, 7, serverID)
        AddHandler check.gValueOut, Sub(gValue, gRow) heard.AddRange({gValue, gRow})
        check.DoWork()
        Assert.Equal({0, 7}, heard)
        Assert.True(CBool(Value("SELECT UpDown AS V FROM Servers WHERE SessName='Checked';")))
        listener.Stop()
        heard.Clear()
        ' Once the listener stops, the connect fails, so gValue is nonzero and UpDown is false.
        check.DoWork()
        Assert.NotEqual(0, heard(0))
        Assert.False(CBool(Value("SELECT UpDown AS V FROM Servers WHERE SessName='Checked';")))
    End Sub

    <Fact>
    Public Sub StartPrintsEachServer()
        ' A server with no SessPort is checked on the Session's default port, 3389.
        Dim listener As New TcpListener(IPAddress.Loopback, 3389)
        listener.Start()
        ExecSQL("INSERT INTO Servers (SessName, ServerName) VALUES ('Local', '127.0.0.1');")
        Dim out As New StringWriter
        Dim console As TextWriter = System.Console.Out
        ' Console output is captured, and Finally restores it even if Main throws.
        System.Console.SetOut(out)
        Try
            Start.Main()
        Finally
            System.Console.SetOut(console)
            listener.Stop()
        End Try
        ' The seeded Server-1 host can't be reached, and its port may be 3390 or 3389 depending on
        ' test order, hence the pattern.
        Assert.Matches("Server-1 Server-1:\d+ down", out.ToString())
        Assert.Contains("Local 127.0.0.1:3389 up", out.ToString())
    End Sub
End Class
