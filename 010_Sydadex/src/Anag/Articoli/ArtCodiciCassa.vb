Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Namespace Anag.Articoli

    ''' <summary>Codici cassa degli articoli: tabella Articolo_CodiciCassa, chiave IDArtCodCassa; ItemList ha chiave Codice (univoco).</summary>
    Public Class ArtCodiciCassa
        Inherits ArtBase(Of ArtCodiceCassa, Integer)

        ''' <summary>Campi della vista (Columns e FieldName sono usati da file diversi).</summary>
        Public Class Columns
            ''' <summary>
            ''' These are constant names of view columns, for callers that read ItemList tables by
            ''' column name.
            ''' </summary>
            Public Const IDArtCodCassa As String = "IDArtCodCassa"
            Public Const IDArt As String = "IDArt"
            Public Const Codice As String = "Codice"
            Public Const CodArt As String = "CodArt"
            Public Const DescrArt As String = "DescrArt"
        End Class

        Public Class FieldName
            Public Const IDArt As String = "IDArt"
            Public Const NumPezzi As String = "NumPezzi"
            Public Const DataUltimaVendita As String = "DataUltimaVendita"
        End Class

        ''' <summary>
        ''' CodTipo and CodStato already carry their column names, so the constructor adds no
        ''' _FieldCols entries beyond the ID mapping.
        ''' </summary>
        Public Structure ArtCodiceCassa
            Dim ID As Integer
            Dim IDArt As Integer
            Dim Codice As String
            Dim CodTipo As Enumerati.ArtCodiceCassa_Tipo
            Dim CodStato As Enumerati.ArtCodiceCassa_Stato
            Dim Descrizione As String
            Dim NumPezzi As Integer
            Dim Prezzo As Decimal
            Dim ScontoVal As Decimal
            Dim ScontoPerc As Decimal
            Dim CostoPunti As Integer
            Dim DataUltimaVendita As Date
            Dim IDCategoriaTessFid As Integer
            Dim IDRaccoltaFid As Integer
            Dim IDLayoutEtichettaStandard As Integer
            Dim IDLayoutEtichettaOfferta As Integer

            Public Sub SetDefault()
                ID = -1 : IDArt = -1 : Codice = String.Empty
                CodTipo = Enumerati.ArtCodiceCassa_Tipo.Non_definito : CodStato = Enumerati.ArtCodiceCassa_Stato.Nuovo
                Descrizione = String.Empty : NumPezzi = 1 : Prezzo = 0 : ScontoVal = 0 : ScontoPerc = 0 : CostoPunti = 0
                ' DBValue writes NULL only for dates before 1753. This default is therefore saved
                ' as 1900-01-01, and NumPezzi starts at 1.
                DataUltimaVendita = #1/1/1900#
                IDCategoriaTessFid = -1 : IDRaccoltaFid = -1 : IDLayoutEtichettaStandard = -1 : IDLayoutEtichettaOfferta = -1
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_CodiciCassa", "IDArtCodCassa", {"Codice"})
        End Sub

        Protected Overrides Function NewItem() As ArtCodiceCassa
            NewItem.SetDefault()
        End Function

        ''' <summary>
        ''' This sits beside the inherited GetItem(ID). An unknown code returns the SetDefault item
        ''' with ID -1.
        ''' </summary>
        Public Overloads Function GetItem(Codice As String) As ArtCodiceCassa
            Return ReadItem("Codice = @P0", Codice.Trim)
        End Function

        ''' <summary>ID del codice cassa; -1 se non c'è.</summary>
        Public Function GetItemID(Codice As String) As Integer
            Return FindID("Codice = @P0", Codice.Trim)
        End Function

        ''' <summary>Articolo del codice cassa; -1 se il codice non c'è.</summary>
        Public Function GetItemIDArt(Codice As String) As Integer
            ' With no matching row Scalar gives Nothing and If turns it into -1. Otherwise CInt
            ' unboxes the IDArt of the first row.
            Return CInt(If(Scalar("SELECT IDArt FROM Articolo_CodiciCassa WHERE Codice = @P0", Codice.Trim), -1))
        End Function

        ''' <summary>Ultimo codice cassa inserito per l'articolo; -1 se non ne ha.</summary>
        Public Function GetLastItemID(IDArt As Integer) As Integer
            ' MAX over an article with no codes is NULL, which ToID turns into -1. With codes 10
            ' and 42 the result is 42, the highest identity.
            Return ToID(Scalar("SELECT MAX(IDArtCodCassa) FROM Articolo_CodiciCassa WHERE IDArt = @P0", IDArt))
        End Function

        Public Sub UpdItemIDArt(ID As Integer, IDArt As Integer)
            Scalar("UPDATE Articolo_CodiciCassa SET IDArt = @P1 WHERE IDArtCodCassa = @P0", ID, IDArt)
        End Sub

        ''' <summary>
        ''' Tipo del codice: EAN/UPC valido, altrimenti PLU se numerico fino a 6 cifre, altrimenti interno
        ''' (come l'inserimento dei codici in ImportDocAcqForn).
        ''' </summary>
        Public Function GetTipoArtCodiceCassa(Codice As String) As Enumerati.ArtCodiceCassa_Tipo
            ' The EAN/UPC check runs first, so a numeric code that passes it is UpcEan even when
            ' it has six characters or fewer.
            If eBarCode.IsUpcEanOK(Codice) Then Return Enumerati.ArtCodiceCassa_Tipo.UpcEan
            ' IsNumeric also accepts forms such as "12.5" or "-3", so these count as Plu too. The
            ' limit is on characters, not digits.
            If IsNumeric(Codice) AndAlso Codice.Length <= 6 Then Return Enumerati.ArtCodiceCassa_Tipo.Plu
            Return Enumerati.ArtCodiceCassa_Tipo.Internal
        End Function

        ''' <summary>Aggiunge all'articolo un PLU breve: il PLU numerico (fino a 6 cifre) più alto + 1, da 1 pezzo.</summary>
        Public Sub AutoGenPLUBreve(IDArt As Integer)
            ' Only codes of 1 to 6 characters with no non-digit (the LIKE '%[^0-9]%' test) become
            ' numbers; the rest give NULL, which MAX ignores. The search spans all articles: codes
            ' "17", "250", "ABC" and "1234567" give 250.
            Dim Max = Scalar("SELECT MAX(CASE WHEN LEN(Codice) BETWEEN 1 AND 6 AND Codice NOT LIKE '%[^0-9]%' THEN CAST(Codice AS int) END) FROM Articolo_CodiciCassa")
            Dim Item = NewItem()
            Item.IDArt = IDArt
            ' With no numeric PLU at all, Max is Nothing and the first code is "1"; after 250 the
            ' next is "251".
            Item.Codice = (CInt(If(Max, 0)) + 1).ToString()
            Item.CodTipo = Enumerati.ArtCodiceCassa_Tipo.Plu
            ' AddItem writes the table-column fields and sets Item.ID from SCOPE_IDENTITY. Item is
            ' local here, so the new ID does not reach the caller.
            AddItem(Item)
        End Sub

        ''' <summary>Dopo l'invio alle casse il codice torna Attivo.</summary>
        Public Sub ResetCodStato(ID As Integer)
            ' The ID is @P0 and the Attivo state is @P1, sent as its underlying integer.
            Scalar("UPDATE Articolo_CodiciCassa SET CodStato = @P1 WHERE IDArtCodCassa = @P0", ID, Enumerati.ArtCodiceCassa_Stato.Attivo)
        End Sub

        Public Function ItemListVarOfferte() As DataTable
            Return ListVarOfferte()
        End Function

        ''' <summary>Codici degli articoli dei coupon negli stati letti da CouponArts.ItemListVar.</summary>
        Public Function ItemListVarCoupons() As DataTable
            ' Coupon states are given as OffertaTestata_Stato values, sent as their underlying
            ' integers. IN subqueries rather than joins keep each code to one row, however many
            ' coupons hold its article.
            Dim Dt = Query("SELECT * FROM viewArticolo_CodiciCassa WHERE IDArt IN (SELECT IDArt FROM Coupon_Articoli WHERE IDCoupon IN " &
                           "(SELECT IDCoupon FROM Coupon WHERE CodStato IN (@P0, @P1, @P2)))", Enumerati.OffertaTestata_Stato.Approvata,
                           Enumerati.OffertaTestata_Stato.Pianificata, Enumerati.OffertaTestata_Stato.InApprovazione)
            ' Each IDArtCodCassa appears once, so the identity column alone can be the key.
            MSSqlServer.SetPrimaryKey(Dt, _IDField)
            Return Dt
        End Function

    End Class

End Namespace
