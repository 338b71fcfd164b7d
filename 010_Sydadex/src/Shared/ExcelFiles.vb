Imports System.Data.OleDb

Namespace [Shared]

    ''' <summary>
    ''' Fogli di un file Excel letti con il provider ACE OLE DB (solo Windows): i fogli sono tabelle
    ''' "Nome$"; senza intestazione (Header False) le colonne si chiamano F1, F2, ...
    ''' </summary>
    Public Class ExcelFiles

        Private ReadOnly _ConnectionString As String

        Public Sub New(ByVal FullFileName As String, ByVal Header As Boolean)
            _ConnectionString = New OleDbConnectionStringBuilder With {.Provider = "Microsoft.ACE.OLEDB.12.0", .DataSource = FullFileName}.ToString() &
                String.Format(";Extended Properties=""Excel 12.0;HDR={0};IMEX=1""", If(Header, "Yes", "No"))
        End Sub

        ''' <summary>Elenco dei fogli (colonna TABLE_NAME, es. "Foglio1$").</summary>
        Public Function LoadExcelFileInfo() As DataTable
            Using Conn = DB.OleDB.OleDBArc.OpenDBConn(_ConnectionString)
                Return Conn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Nothing)
            End Using
        End Function

        Public Function SheetExist(ByVal SheetName As String) As Boolean
            Return LoadExcelFileInfo().Rows.Cast(Of DataRow).Any(Function(r) String.Equals(r("TABLE_NAME").ToString().Trim("'"c), SheetName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Tutte le righe del foglio.</summary>
        Public Function LoadExcelFileContent(ByVal SheetName As String) As DataTable
            Using Conn = DB.OleDB.OleDBArc.OpenDBConn(_ConnectionString)
                Return DB.OleDB.OleDBArc.GetDataTable("SELECT * FROM [" & SheetName & "]", Conn)
            End Using
        End Function

    End Class

End Namespace
