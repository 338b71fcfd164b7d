Namespace Anag

    ''' <summary>Nomi di tabelle e viste usati nei filtri SQL delle variazioni.</summary>
    Public Class ConstTableNames
        ''' <summary>
        ''' Articolo is a table and viewArticolo_PuntoVendita_HoReCa is a view. These strings go
        ''' directly into SQL filters, so each must match the database object's name exactly.
        ''' </summary>
        Public Const Articolo = "Articolo", ViewArticolo_PuntoVendita_HoReCa = "viewArticolo_PuntoVendita_HoReCa"
    End Class

    ''' <summary>Nomi delle colonne usati nei filtri SQL delle variazioni.</summary>
    Public Class ConstTableFields
        ''' <summary>
        ''' Each constant's value is the same as its name. Renaming a column in the database means
        ''' changing only the string here.
        ''' </summary>
        Public Const IDArt = "IDArt", IDArtForn = "IDArtForn", IDArtCodCassa = "IDArtCodCassa", IDArtCodBilancia = "IDArtCodBilancia", Codice = "Codice"
        Public Const CodStato = "CodStato", CodStatoArt = "CodStatoArt", IDCoupon = "IDCoupon", IDOffertaTestata = "IDOffertaTestata", IDOffertaDettaglio = "IDOffertaDettaglio"
        Public Const IDRepartoCassa = "IDRepartoCassa", IDGruppoArt = "IDGruppoArt", IDProvenienza = "IDProvenienza", IDComposizione = "IDComposizione"
        ''' <summary>
        ''' The ID… constants name key columns, while CodCategoria and CodClasse name code columns.
        ''' </summary>
        Public Const IDCategoria = "IDCategoria", IDClasse = "IDClasse", IDSottoClasse = "IDSottoClasse", CodCategoria = "CodCategoria", CodClasse = "CodClasse"
        Public Const IDProduttore = "IDProduttore", IDLayoutEtichetta = "IDLayoutEtichetta", IDFornitore = "IDFornitore"
        ''' <summary>
        ''' There are two separate HoReCa prep-centre columns, IDHoReCaCentroPrep and
        ''' IDHoReCaCentroPrep2. A filter must name the one it means.
        ''' </summary>
        Public Const IDHoReCaCentroPrep = "IDHoReCaCentroPrep", IDHoReCaCentroPrep2 = "IDHoReCaCentroPrep2", IDHoReCaReparto = "IDHoReCaReparto"
    End Class

End Namespace
