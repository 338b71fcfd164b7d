Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Condizioni dei fornitori per punto vendita (tabella Fornitore_PuntoVendita).</summary>
    Public Class FornPuntiVendita
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Fornitore_PuntoVendita", "IDFornPV")
        End Sub

        Public Structure FornPuntoVendita
            Dim ID, IDFornitore, IDPV As Integer, CodIDMercato As String
            ' Properties: the callers read them also as DocAcqScontoPerc().
            Property DocAcqCostoAggPerc As Decimal
            Property DocAcqCostoAggVal As Decimal
            Property DocAcqScontoPerc As Decimal
            Property DocAcqScontoVal As Decimal
            Property DocAcqSpeseTrasportoPerc As Decimal
            Property DocAcqSpeseTrasportoVal As Decimal

            Public Sub SetDefault()
                ID = -1 : IDFornitore = -1 : IDPV = -1 : CodIDMercato = ""
                DocAcqCostoAggPerc = 0 : DocAcqCostoAggVal = 0 : DocAcqScontoPerc = 0 : DocAcqScontoVal = 0 : DocAcqSpeseTrasportoPerc = 0 : DocAcqSpeseTrasportoVal = 0
            End Sub
        End Structure

        ''' <summary>Condizioni del fornitore per il punto vendita (SetDefault se non ci sono).</summary>
        Public Function GetItem(IDFornitore As Integer, IDPV As Integer) As FornPuntoVendita
            GetItem.SetDefault()
            Return Read(GetItem, FindID({"IDFornitore", "IDPV"}, IDFornitore, IDPV))
        End Function

        ''' <summary>Il codice con cui il fornitore identifica il punto vendita; "" se non c'è.</summary>
        Public Function GetItemCodIDMercato(IDFornitore As Integer, IDPV As Integer) As String
            Return GetItem(IDFornitore, IDPV).CodIDMercato
        End Function

    End Class

End Namespace
