Imports Sydadex.DB.SqlServer

Namespace Contabilita

    ''' <summary>Schemi di pagamento dei clienti fatturati (tabella ClienteFattSchemaPag, vista con la descrizione del tipo).</summary>
    Public Class ClienteFattSchemiPag
        Inherits Doc.DocBase

        Public Structure ClienteFattSchemaPag
            Dim CodTipoPagamento As Base.Enumerati.PagamentiBase_Tipo
            Dim DescrTipoPagamento As String
            Dim DescrBanca As String
            Dim BancaABI As String
            Dim BancaCAB As String
            Dim BancaConto As String

            Public Sub SetDefault()
                DescrTipoPagamento = ""
                DescrBanca = ""
                BancaABI = ""
                BancaCAB = ""
                BancaConto = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFattSchemaPag", "viewClienteFattSchemaPag", "IDSchemaPagClienteFatt", {"IDSchemaPagClienteFatt"})
        End Sub

        ''' <summary>Lo schema con questo ID; quello di SetDefault se non c'è.</summary>
        Public Function GetItem(ID As Integer) As ClienteFattSchemaPag
            Return ReadItem(Of ClienteFattSchemaPag)(ID)
        End Function

        ''' <summary>ID dello schema con questo codice; se non c'è e AddIfNotExists lo crea (descrizione = codice), altrimenti -1.</summary>
        Public Function GetItemID(Codice As String, Optional AddIfNotExists As Boolean = False) As Integer
            Dim ID = FindID("Codice = @p0", Codice.Trim)
            If ID = -1 AndAlso AddIfNotExists Then
                ID = CLng(Scalar("INSERT INTO ClienteFattSchemaPag (Codice, Descrizione) OUTPUT INSERTED.IDSchemaPagClienteFatt VALUES (@p0, @p0)", Codice.Trim))
            End If
            Return CInt(ID)
        End Function

    End Class

End Namespace
