' Stand-in for UDALib, the outside library that Form1 reaches its Jet (Access .mdb) database through.
' Jet/OleDb does not exist under Mono, so this hands the same SQL on to SQLite (Mono.Data.Sqlite):
' the Data Source of the connection string names the file, and the SQLite file of that name
' (C:\chat\Chat.mdb -> Chat.mdb) is opened in the working folder. Only the members Form1 calls.
Public Class UDataAccess
    Private Class ResultSet
        Public Table As New DataTable
        Public Row As Integer
    End Class

    Private connection As SqliteConnection
    Private ReadOnly results As New Dictionary(Of String, ResultSet)
    Public Property CommandText As String

    Public Sub Open(ByVal connectionString As String)
        Dim builder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
        Dim path As String = Replace(builder("Data Source"), "\", "/")
        connection = New SqliteConnection("Data Source=" & Mid(path, InStrRev(path, "/") + 1))
        connection.Open()
    End Sub

    Public Sub Close()
        connection.Close()
    End Sub

    Public Sub GetResultSet(ByVal name As String, ByVal query As String)
        Dim result As New ResultSet
        Using command As New SqliteCommand(query, connection), reader As DbDataReader = command.ExecuteReader()
            result.Table.Load(reader)
        End Using
        results(name) = result
    End Sub

    Public Function RecordCount(ByVal name As String) As Integer
        Return results(name).Table.Rows.Count
    End Function

    Public Function EOF(ByVal name As String) As Boolean
        Return results(name).Row >= RecordCount(name)
    End Function

    Public Sub MoveNext(ByVal name As String)
        results(name).Row += 1
    End Sub

    Public Sub MoveFirst(ByVal name As String)
        results(name).Row = 0
    End Sub

    Public Sub ReleaseResult(ByVal name As String)
        results.Remove(name)
    End Sub

    Public Function DataResults(ByVal name As String) As DataRow
        Return results(name).Table.Rows(results(name).Row)
    End Function

    Public Function ExecuteNonQuery() As Integer
        Using command As New SqliteCommand(CommandText, connection)
            Return command.ExecuteNonQuery()
        End Using
    End Function
End Class
