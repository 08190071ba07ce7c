' Keeps the data layer for an Access (Jet) database named terminal.mdb in the current directory,
' along with module-wide settings. SetConnStr builds the shared connection string, and when the
' file is missing it first creates the file through ADOX and seeds its tables. RunSQL, ExecSQL and
' ExecSQLCategory each call SetConnStr on first use, guarded by the Connected flag, and then open
' a new OleDbConnection for every call. Errors in those methods are not thrown; WriteDebug appends
' them to errors.txt. Session holds one Servers row in memory.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Public Module AddIns
    Public rgbm As Color
    Public rgbs As Color
    ''' <summary>
    ''' Filled by SetConnStr; every query method reads it only after checking Connected.
    ''' </summary>
    Public ConnString As String
    Public MyRow As Integer
    Public objconn As SqlConnection
    Public TimeSet As Integer
    Public RDPFileLocation As String
    ''' <summary>
    ''' Stays False until SetConnStr has run once, so the database check and the string build happen
    ''' only on the first query.
    ''' </summary>
    Public Connected As Boolean = False
    'Checks db existence 
    ' Add a reference to ADOX in Project/References/COM
    ' tab; The reference is "Microsoft ADO Ext. 2.x for
    ' DDL and Security".
    Public Function CreateAccessDatabase( _
        ByVal DatabaseFullPath As String) As Boolean
        Dim cat As New ADOX.Catalog
        Try
            Dim connstr As String = "Provider=Microsoft.Jet.OLEDB.4.0;" _
                & "Data Source=" & DatabaseFullPath
            ' Writes a new empty .mdb file at the path; a COMException, for example when the file
            ' cannot be created there, becomes a False return instead of propagating.
            cat.Create(connstr)

            Return True
        Catch excp As System.Runtime.InteropServices.COMException

            Return False
        Finally
            ' Drops the reference to the COM catalog whether creation succeeded or not.
            cat = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs four statements in order: the two tables, then a 'Root' category and a 'Server-1'
    ''' server whose SessCategory 1 matches the first AUTOINCREMENT ID in a fresh file. Each
    ''' returned reader is closed at once, which also closes its connection; a failed statement
    ''' returns Nothing and is skipped.
    ''' </summary>
    Public Function CreateDBTables() As Boolean
        'Sub to create the DB tables on launch in case deleted
        Dim drTest As OleDbDataReader
        Dim SQL As String
        SQL = "CREATE TABLE Category (ID AUTOINCREMENT, Category Text);"
        ' This first call happens while Connected is still False, so RunSQL calls SetConnStr
        ' again; the file now exists, so that inner call only builds ConnString and sets Connected
        ' before the CREATE runs.
        drTest = RunSQL(SQL)
        If drTest IsNot Nothing Then drTest.Close()
        SQL = "CREATE TABLE Servers (ID AUTOINCREMENT, SessName Text, ServerName Text, SessUserName text, SessPassword Text, SessConsole YESNO, SessWidth Integer, SessHeight Integer, SessPublic YESNO, SessSpan YESNO, SessPort Integer, SessFullscreen YESNO, SessConnFile Text, SessCategory Long, UpDown YESNO);"
        drTest = RunSQL(SQL)
        If drTest IsNot Nothing Then drTest.Close()
        SQL = "INSERT INTO Category (Category) VALUES ('Root');"
        drTest = RunSQL(SQL)
        If drTest IsNot Nothing Then drTest.Close()
        SQL = "INSERT INTO Servers (SessName, ServerName, SessCategory) Values ('Server-1','Server-1', 1);"
        drTest = RunSQL(SQL)
        If drTest IsNot Nothing Then drTest.Close()
    End Function

    Public Function SetConnStr() As Boolean
        Dim boolTest As Boolean
        ' CurDir is the process working directory, which can differ from the startup folder that
        ' WriteDebug writes to.
        If Not File.Exists(CurDir() + "\terminal.mdb") Then 'Search for database
            boolTest = CreateAccessDatabase(CurDir() + "\terminal.mdb")
            If boolTest Then
                CreateDBTables()
                MsgBox("Default database does not exist yet, or was removed, so a new one was created.", MsgBoxStyle.OkOnly, "Database Creation")
            End If

        End If
        ' Points Jet 4.0 at the same file; Share Deny None lets the separate per-call connections
        ' open it concurrently.
        Dim sbConnString As StringBuilder = New StringBuilder
        sbConnString.Append("PROVIDER=Microsoft.Jet.OleDB.4.0;")
        sbConnString.Append("Data Source=")
        sbConnString.Append(CurDir())
        sbConnString.Append("\terminal.mdb")
        sbConnString.Append(";Mode=Share Deny None;")
        sbConnString.Append("Extended Properties=;")
        sbConnString.Append("Jet OLEDB:System database=;")
        sbConnString.Append("Jet OLEDB:Registry Path=;")
        sbConnString.Append("Jet OLEDB:Engine Type=5;")
        sbConnString.Append("Jet OLEDB:Database Locking Mode=0;")
        sbConnString.Append("Jet OLEDB:Global Partial Bulk Ops=2;")
        sbConnString.Append("Jet OLEDB:Global Bulk Transactions=15;")
        sbConnString.Append("Jet OLEDB:Create System Database=False;")
        sbConnString.Append("Jet OLEDB:Encrypt Database=False;")
        sbConnString.Append("Jet OLEDB:Don't Copy Locale on Compact=False;")
        sbConnString.Append("Jet OLEDB:Compact Without Replica Repair=False;")
        sbConnString.Append("Jet OLEDB:SFP=False")
        ConnString = sbConnString.ToString()
        ' Set even when creation above returned False; the later Open then fails, and the query
        ' methods log that failure.
        Connected = True
    End Function
    ''' <summary>
    ''' Text beginning with "UP" (case-sensitive, so UPDATE but not update) runs in a ReadCommitted
    ''' transaction and returns Nothing. Anything else, including CREATE and INSERT, goes through
    ''' ExecuteReader, and the open reader is returned. The caller must close it, which closes the
    ''' connection as well because of CommandBehavior.CloseConnection.
    ''' </summary>
    Public Function RunSQL(ByVal SQL As String) As OleDbDataReader
        If Not Connected Then
            SetConnStr()
        End If
        Dim cmdCommand As New OleDbCommand
        Dim localTrans As OleDbTransaction = Nothing
        Dim connExec As OleDbConnection
        connExec = New OleDbConnection(ConnString)
        Dim drRunSQL As OleDbDataReader
        Try
            connExec.Open()
            If SQL.StartsWith("UP") Then
                localTrans = connExec.BeginTransaction(IsolationLevel.ReadCommitted)
                cmdCommand.Connection = connExec
                cmdCommand.Transaction = localTrans
                cmdCommand.CommandText = SQL
                cmdCommand.ExecuteNonQuery()
                localTrans.Commit()
                connExec.Close()
                Return Nothing
            Else
                cmdCommand = New OleDbCommand(SQL, connExec)
                drRunSQL = cmdCommand.ExecuteReader(CommandBehavior.CloseConnection)
            End If
        Catch excp As Exception
            ' Rolls back only when a transaction was actually started, then logs the failure and
            ' returns Nothing, so callers must test the result.
            If SQL.StartsWith("UP") AndAlso localTrans IsNot Nothing Then
                localTrans.Rollback()
            End If
            WriteDebug(SQL + vbCrLf + excp.Message + vbCrLf + excp.StackTrace + vbCrLf + connExec.State.ToString())
            connExec.Close()
            Return Nothing
        End Try


        Return drRunSQL
    End Function
    Public Function WriteDebug(ByVal msg As String) As Boolean
        ' Appends to errors.txt in the startup folder and creates the file when absent; the
        ' Integer 0 returned converts to False.
        Dim log As StreamWriter = New StreamWriter(Application.StartupPath + "\errors.txt", True)
        log.WriteLine(msg)
        log.Close()
        Return 0
    End Function
    ''' <summary>
    ''' Mirrors a Servers row, except that width and height are held as strings.
    ''' </summary>
    Public Structure Session
        Public ID As Long
        Public Name As String
        Public UserName As String
        Public Server As String
        Public Password As String
        Public Console As Boolean
        Public port As Integer
        Public fullscreen As Boolean
        Public width As String
        Public height As String
        Public pub As Boolean
        Public span As Boolean
        Public file As String
        Public UpDown As Boolean
        ''' <summary>
        ''' Sets every field to a default, with port 3389 as the standard RDP port; width and height
        ''' become the string "0", and the ID field ends up 0 whatever argument is passed.
        ''' </summary>
        Public Sub New(ByVal ID As Integer)
            ID = 0
            Name = ""
            UserName = ""
            Server = ""
            Password = ""
            Console = False
            port = 3389
            fullscreen = False
            width = 0
            height = 0
            pub = False
            span = False
            file = ""
            UpDown = False
        End Sub
    End Structure
    ''' <summary>
    ''' Runs the statement, then reads MAX(ID) from Servers on the same open connection. For
    ''' example, with IDs 1 and 2 present, an INSERT into Servers returns 3. Any error, including a
    ''' null MAX on an empty table failing to convert to Long, is logged and gives 0. Finally closes
    ''' the connection on both paths.
    ''' </summary>
    Public Function ExecSQL(ByVal SQL As String) As Long
        Dim lngID As Long
        If Not Connected Then
            SetConnStr()
        End If
        Dim cmdCommand As New OleDbCommand
        Dim connExec As OleDbConnection
        connExec = New OleDbConnection(ConnString)
        Try
            connExec.Open()
            With cmdCommand
                .Connection = connExec
                .CommandText = SQL
                .ExecuteNonQuery()
                .CommandText = "SELECT MAX(ID) as NewID from Servers;"
                .CommandType = CommandType.Text
                lngID = .ExecuteScalar
            End With
            Return lngID
        Catch excp As Exception
            WriteDebug(SQL + vbCrLf + excp.Message + vbCrLf + excp.StackTrace + vbCrLf + connExec.State.ToString())
            Return 0
        Finally
            connExec.Close()
        End Try
    End Function
    ''' <summary>
    ''' Works like ExecSQL but reads MAX(ID) from Category, so it returns the ID of a newly inserted
    ''' category.
    ''' </summary>
    Public Function ExecSQLCategory(ByVal SQL As String) As Long
        Dim lngID As Long
        If Not Connected Then
            SetConnStr()
        End If
        Dim cmdCommand As New OleDbCommand
        Dim connExec As OleDbConnection
        connExec = New OleDbConnection(ConnString)
        Try
            connExec.Open()
            With cmdCommand
                .Connection = connExec
                .CommandText = SQL
                .ExecuteNonQuery()
                .CommandText = "SELECT MAX(ID) as NewID from Category;"
                .CommandType = CommandType.Text
                lngID = .ExecuteScalar
            End With
            Return lngID
        Catch excp As Exception
            WriteDebug(SQL + vbCrLf + excp.Message + vbCrLf + excp.StackTrace + vbCrLf + connExec.State.ToString())
            Return 0
        Finally
            connExec.Close()
        End Try
    End Function

End Module
