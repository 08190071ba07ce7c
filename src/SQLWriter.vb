Imports System.Data.OleDb
Public Class SQLWriter
    ' RunSQL executes the SQL and retrieves its reader; an UP statement runs in a transaction.
    Public Shared Function Execute_Retrieve(ByVal SQL As String) As OleDbDataReader
        Return RunSQL(SQL)
    End Function
End Class
