Imports Microsoft.Data.Sqlite

Namespace DB.SQLite

    ''' <summary>Accesso a un database SQLite (es. evoPosDb.db delle casse) tramite Microsoft.Data.Sqlite.</summary>
    Public Class SQLiteDB

        ''' <summary>Apre il database; il file viene creato se non esiste.</summary>
        Public Function OpenDBConn(ByVal DBFullFileName As String) As SqliteConnection
            Return SqlServer.MSSqlServer.Opened(New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = DBFullFileName}.ToString()))
        End Function

        ''' <summary>Primo valore della prima riga; Nothing se non ci sono righe.</summary>
        Public Function ExecuteScalar(ByVal SQL As String, ByVal Conn As SqliteConnection, Optional ByVal Timeout As Integer = 30) As Object
            Using Cmd = Command(SQL, Conn, Timeout)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery(ByVal SQL As String, ByVal Conn As SqliteConnection, Optional ByVal Timeout As Integer = 30) As Integer
            Using Cmd = Command(SQL, Conn, Timeout)
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader(ByVal SQL As String, ByVal Conn As SqliteConnection, Optional ByVal Behavior As CommandBehavior = CommandBehavior.Default, Optional ByVal Timeout As Integer = 30) As SqliteDataReader
            Return Command(SQL, Conn, Timeout).ExecuteReader(Behavior)
        End Function

        Private Shared Function Command(SQL As String, Conn As SqliteConnection, Timeout As Integer) As SqliteCommand
            Return New SqliteCommand(SQL, Conn) With {.CommandTimeout = Timeout}
        End Function

    End Class

End Namespace
