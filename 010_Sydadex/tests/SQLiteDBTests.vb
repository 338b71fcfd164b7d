Imports Sydadex.DB.SQLite
Imports Xunit

Public Class SQLiteDBTests

    <Fact>
    Public Sub SQLiteDB_ScritturaELetturaSuFile()
        ' A unique file name in the temp folder keeps repeated or parallel runs from sharing one
        ' database.
        Dim File = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")
        Dim Db As New SQLiteDB()
        Try
            Using Conn = Db.OpenDBConn(File)
                Db.ExecuteNonQuery("CREATE TABLE Reparti (Codice TEXT PRIMARY KEY, Descrizione TEXT);", Conn)
                ' Both inserts and the begin/end transaction are sent as one command text, so
                ' ExecuteNonQuery must run several statements in one call.
                Db.ExecuteNonQuery("begin; INSERT INTO Reparti VALUES ('01', 'Frutta'); INSERT INTO Reparti VALUES ('02', 'Pane'); end;", Conn)
                ' The count is converted to Integer before comparing, so both sides of
                ' Assert.Equal have the same type.
                Assert.Equal(1, CType(Db.ExecuteScalar("SELECT COUNT(*) FROM Reparti WHERE Codice = '02';", Conn), Integer))
                Using Rd = Db.ExecuteReader("SELECT Codice, Descrizione FROM Reparti ORDER BY Codice", Conn, CommandBehavior.SingleResult, 360)
                    Assert.True(Rd.Read())
                    ' The column is read by a lowercase name, so the lookup does not depend on
                    ' letter case.
                    Assert.Equal("Frutta", Rd("descrizione"))
                    Assert.True(Rd.Read())
                    Assert.False(Rd.Read())
                End Using
            End Using
            ' A second connection sees the rows, which shows they were committed to the file.
            Using Conn = Db.OpenDBConn(File) ' i dati restano nel file
                Assert.Equal("Pane", Db.ExecuteScalar("SELECT Descrizione FROM Reparti WHERE Codice = '02'", Conn))
            End Using
        Finally
            ' Pooled connections can keep the file open, so the pools are cleared before the
            ' delete.
            Microsoft.Data.Sqlite.SqliteConnection.ClearAllPools()
            IO.File.Delete(File)
        End Try
    End Sub

End Class
