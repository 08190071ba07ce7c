' Stand-in for ADOX (Microsoft ADO Ext. for DDL and Security, a Windows COM library) and for the
' Jet OLE DB provider behind System.Data.OleDb, neither of which runs under Mono. It holds only what
' the program calls and hands every database file and statement on to SQLite (Mono.Data.Sqlite).
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.ADOX
    Public Class Catalog
        ' Makes the empty database file; an empty file is an empty SQLite database. Like ADOX, it
        ' reports every failure as a COM error.
        Public Sub Create(ByVal ConnectString As String)
            Dim path As String = System.Data.OleDb.OleDbConnection.DataSource(ConnectString)
            If File.Exists(path) Then
                Throw New COMException("Database already exists: " & path)
            End If
            Try
                File.Create(path).Close()
            Catch excp As Exception
                Throw New COMException(excp.Message, excp)
            End Try
        End Sub
    End Class
End Namespace

Namespace Global.System.Data.OleDb
    Public Class OleDbConnection
        Friend Connection As SqliteConnection
        ' SQLite holds the file open until the statements of every command run on it are disposed.
        Friend Commands As New List(Of SqliteCommand)

        Public Sub New(ByVal ConnectionString As String)
            Connection = New SqliteConnection("Data Source=" & DataSource(ConnectionString))
        End Sub

        ' The file named by the Data Source part, a backslash read as the directory separator.
        Friend Shared Function DataSource(ByVal ConnectionString As String) As String
            Dim path As String = Regex.Match(ConnectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            Return path.Replace("\"c, Global.System.IO.Path.DirectorySeparatorChar)
        End Function

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            For Each cmd As SqliteCommand In Commands
                cmd.Dispose()
            Next
            Connection.Close()
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Connection.BeginTransaction(isolationLevel))
        End Function
    End Class

    Public Class OleDbTransaction
        Friend Transaction As SqliteTransaction

        Friend Sub New(ByVal Transaction As SqliteTransaction)
            Me.Transaction = Transaction
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

        Public Sub Rollback()
            Transaction.Rollback()
        End Sub
    End Class

    Public Class OleDbCommand
        Private Command As New SqliteCommand
        Public CommandType As CommandType = CommandType.Text

        Public Sub New()
        End Sub

        Public Sub New(ByVal SQL As String, ByVal Connection As OleDbConnection)
            CommandText = SQL
            Me.Connection = Connection
        End Sub

        Public WriteOnly Property Connection As OleDbConnection
            Set(ByVal value As OleDbConnection)
                Command.Connection = value.Connection
                value.Commands.Add(Command)
            End Set
        End Property

        Public WriteOnly Property Transaction As OleDbTransaction
            Set(ByVal value As OleDbTransaction)
                Command.Transaction = value.Transaction
            End Set
        End Property

        ' Jet's AUTOINCREMENT column type becomes SQLite's auto-numbered integer primary key.
        Public WriteOnly Property CommandText As String
            Set(ByVal value As String)
                Command.CommandText = Regex.Replace(value, "\bAUTOINCREMENT\b", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Command.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Command.ExecuteScalar()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Command.ExecuteReader(behavior))
        End Function
    End Class

    Public Class OleDbDataReader
        Private Reader As SqliteDataReader

        Friend Sub New(ByVal Reader As SqliteDataReader)
            Me.Reader = Reader
        End Sub

        Public Function Read() As Boolean
            Return Reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Reader(name)
            End Get
        End Property

        Public Sub Close()
            Reader.Close()
        End Sub
    End Class
End Namespace
