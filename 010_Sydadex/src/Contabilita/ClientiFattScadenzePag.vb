Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Contabilita

    ''' <summary>Scadenze di pagamento dei documenti di vendita (tabella ClienteFattScadenzaPag).</summary>
    Public Class ClientiFattScadenzePag
        Inherits AnagBase

        ''' <summary>
        ''' Column names of the table as constants, so callers can write conditions and field lists
        ''' without literal strings.
        ''' </summary>
        Public NotInheritable Class Columns
            Public Const IDDoc As String = "IDDoc"
            Public Const IDSchemaPagClienteFattRata As String = "IDSchemaPagClienteFattRata"
            Public Const Data As String = "Data"
            Public Const Importo As String = "Importo"
        End Class

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Rows are identified by IDClienteFattScadenzaPag alone, passed as a one-element key
            ' array.
            MyBase.New(DBParams, "ClienteFattScadenzaPag", "ClienteFattScadenzaPag", {"IDClienteFattScadenzaPag"})
        End Sub

    End Class

End Namespace
