Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Tender (forme di pagamento) delle casse per punto vendita (tabella TenderRegCassa).</summary>
    Public Class TendersRegCassa
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "TenderRegCassa", "IDTenderRegCassa")
        End Sub

        ''' <summary>ID del tender (codice e punto vendita); se non c'è e AddIfNotExists è True lo inserisce con la descrizione.</summary>
        Public Overloads Function GetItemID(Codice As String, IDPV As Integer, Descrizione As String, AddIfNotExists As Boolean) As Integer
            Return FindOrAdd(AddIfNotExists, {"IDPV", "Codice"}, {IDPV, Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice).Trim})
        End Function

        Public Overloads Function GetItemID(Codice As String, IDPV As Integer, AddIfNotExists As Boolean) As Integer
            Return GetItemID(Codice, IDPV, Codice, AddIfNotExists)
        End Function

    End Class

End Namespace
