Imports System.Data.OleDb

Namespace DB.OleDB

    ''' <summary>Accesso a database Access e file Excel tramite un provider OLE DB (ACE, solo Windows).</summary>
    Public Class OleDBArc

        ''' <summary>Apre una connessione dalla stringa di connessione completa.</summary>
        Public Shared Function OpenDBConn(ByVal ConnectionString As String) As OleDbConnection
            Return SqlServer.MSSqlServer.Opened(New OleDbConnection(ConnectionString))
        End Function

        ''' <summary>Apre il file con il provider dato; Extra sono altre proprietà "Nome=Valore;" (es. la password).</summary>
        Public Shared Function OpenDBConn(ByVal DBFullFileName As String, ByVal Provider As String, ByVal Extra As String) As OleDbConnection
            Return OpenDBConn(New OleDbConnectionStringBuilder With {.Provider = Provider, .DataSource = DBFullFileName}.ToString() & ";" & Extra)
        End Function

        ''' <summary>Tabella dei risultati della query; i campi chiave (uno o un elenco) ne diventano la chiave primaria.</summary>
        Public Shared Function GetDataTable(ByVal SQL As String, ByVal Conn As OleDbConnection, Optional ByVal KeyFields As Object = Nothing, Optional ByVal Timeout As Integer = 30) As DataTable
            Dim Table As New DataTable
            Using Da As New OleDbDataAdapter(New OleDbCommand(SQL, Conn) With {.CommandTimeout = Timeout})
                Da.Fill(Table)
            End Using
            If KeyFields IsNot Nothing Then
                Dim Names As String() = If(TypeOf KeyFields Is String, {CStr(KeyFields)}, CType(KeyFields, String()))
                Table.PrimaryKey = Array.ConvertAll(Names, Function(n) Table.Columns(n))
            End If
            Return Table
        End Function

    End Class

End Namespace
