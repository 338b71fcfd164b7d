Imports System.IO
Imports Sydadex.DataExchange
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Xunit

Public Class CeDiFlowsTests

    ''' <summary>Tabella con tutte le colonne date (valore di default "0") e una riga per ciascun valore.</summary>
    Private Shared Function Tabella(Nome As String, Colonne As String, ParamArray Righe As Object()()) As DataTable
        Dim T As New DataTable(Nome)
        For Each C In Colonne.Split(","c)
            ' Columns are untyped strings that default to "0". A field a row omits reads as "0"
            ' rather than DBNull, and numbers are stored as their text.
            T.Columns.Add(C.Trim).DefaultValue = "0"
        Next
        For Each R In Righe
            Dim Riga = T.NewRow
            For i = 0 To R.Length - 1 Step 2
                ' Each row is given as name/value pairs, so it may set any subset of columns in
                ' any order.
                Riga(CStr(R(i))) = R(i + 1)
            Next
            T.Rows.Add(Riga)
        Next
        Return T
    End Function

    <Fact>
    Public Sub Renvivo_CodiciCassa_TieneSoloEanValidiDiRigheLunghe()
        Dim F = Path.GetTempFileName()
        ' Of the two 000012345 lines, only 8001234567897 passes the EAN-13 check: the weighted sum
        ' 103 needs check digit 7, not 0. The one-space line is still read, while "corta" and the
        ' empty line are dropped.
        File.WriteAllLines(F, {"000012345  8001234567897", "000012345  8001234567890", "000067890  8001234567903", "000054321 8001234567927", "corta", ""})
        Dim T = New ImportFlussiCeDi(Nothing).Renvivo_GetDataTableCodiciCassa(F)
        File.Delete(F)
        ' Kept rows come out in file order, each with its supplier code and till code.
        Assert.Equal({"000012345|8001234567897", "000067890|8001234567903", "000054321|8001234567927"},
                     T.Rows.Cast(Of DataRow).Select(Function(r) $"{r("CodArtForn")}|{r("CodiceCassa")}"))
    End Sub

    <Fact>
    Public Sub Record00_PrezziDelClusterOCampiVuoti_StessePosizioni()
        ' The description "Pane|nero" contains the field separator. The record must replace it
        ' with a space so that the field positions stay fixed.
        Dim Art = Tabella("Articolo", "Codice,CodStato,Descrizione,DescrBreve,CodTipoVendArt,CodUnitaMisuraConf,QtaConf,CodAliquotaIVA,AliquotaIVA,CodGruppoArticoli,CodCategoria,CodClasse,CodSottoClasse,CodRepartoCassa,CodiceLayoutEtichettaStandard,CodiceLayoutEtichettaOfferta,CodiceLayoutEtichettaProdotto,CodUnitaMisuraAcq,CodProduttore,CodProvenienza,CodComposizione,HoReCaCodTipoArt,HoReCaCodiceVariante,HoReCaCodTipoVariante,HoReCaVarianteIncremento,HoReCaVarianteDecremento,HoReCaHoReCaPreferiti,PathImmagine,QtaGiacenza,QtaMisuraGiacenza,UltimoCodiceCassa,IDArt",
            {"IDArt", 1, "Codice", "A1", "Descrizione", "Pane|nero", "QtaConf", 1.5, "AliquotaIVA", 4, "CodiceLayoutEtichettaStandard", "ST"},
            {"IDArt", 2, "Codice", "A2", "CodiceLayoutEtichettaStandard", "ST"})
        Dim Prz = Tabella("Prezzi", "IDArt,IDClusterPrezzi,PrezzoAcq,PrezzoVend2,PrezzoVendIvato,PrezzoVendIvato2,PrezzoVendIvato3,PrezzoVendIvato4,PrezzoVendIvato5,CodStatoAssortimento",
            {"IDArt", 1, "IDClusterPrezzi", 7, "PrezzoAcq", 1.2345, "PrezzoVendIvato", 2.99, "CodStatoAssortimento", 1},
            {"IDArt", 2, "IDClusterPrezzi", 8, "PrezzoVendIvato", 5})
        Dim DS As New DataSet
        DS.Tables.Add(Art) : DS.Tables.Add(Prz)
        ' The relation gives the exporter each article's price rows. The store's cluster 7 matches
        ' only article 1's row.
        DS.Relations.Add("Articoli_PrezziVendita", Art.Columns("IDArt"), Prz.Columns("IDArt"), False)
        Dim PV As New PuntiVendita.PuntoVendita
        PV.SetDefault() : PV.IDClusterPrezzi = 7
        Dim Exp As New ExportTPVariazioni(Nothing) With {.PuntoVendita = PV}

        Dim ConPrezzo = Exp.GetRecordArticolo(Art.Rows(0)).Split("|"c)
        Dim SenzaPrezzo = Exp.GetRecordArticolo(Art.Rows(1)).Split("|"c)
        ' Campi letti da ImportTracciatiBase.ImportArt: 3 descrizione, 7 ‰, 9 ¢, 15 ‰, 16 ¢, 21 assortimento, 22 layout
        Assert.Equal({"00", "A1", "Pane nero", "1500", "400"}, {ConPrezzo(0), ConPrezzo(1), ConPrezzo(3), ConPrezzo(7), ConPrezzo(9)})
        ' PrezzoAcq 1.2345 in thousandths is 1234.5 and comes out as 1234, so it is truncated.
        ' PrezzoVendIvato 2.99 in cents is 299.
        Assert.Equal({"1234", "299", "1", "ST"}, {ConPrezzo(15), ConPrezzo(16), ConPrezzo(21), ConPrezzo(22)})
        ' Article 2 has only a cluster 8 price, so its price and assortment fields are empty. Its
        ' field count is unchanged, and layout ST is still written.
        Assert.Equal(ConPrezzo.Length, SenzaPrezzo.Length)
        Assert.Equal({"", "", "ST"}, {SenzaPrezzo(15), SenzaPrezzo(21), SenzaPrezzo(22)})
    End Sub

    ' Magento: il prezzo è quello della riga del cluster del negozio (l'articolo di viewArticolo non ha PrezzoVendIvato).
    <Fact>
    Public Sub ECommMagento_PrezzoDallaRigaDelCluster()
        Dim Art = Tabella("Articolo", "IDArt,Codice,EComm_DataUltimoUpdMov,EComm_FLAttivo,QtaGiacenza,QtaImpegnata,EComm_QtaSaleRemove",
            {"IDArt", 1, "Codice", "A1", "EComm_DataUltimoUpdMov", "2026-12-01"})
        ' The cluster 8 row comes first, so taking the first row would give 5. The expected 2.99
        ' shows that the cluster 7 row is chosen.
        Dim Prz = Tabella("Prezzi", "IDArt,IDClusterPrezzi,PrezzoVendIvato", {"IDArt", 1, "IDClusterPrezzi", 8, "PrezzoVendIvato", 5}, {"IDArt", 1, "IDClusterPrezzi", 7, "PrezzoVendIvato", 2.99})
        Dim DS As New DataSet
        DS.Tables.Add(Art) : DS.Tables.Add(Prz)
        DS.Relations.Add("Articoli_PrezziVendita", Art.Columns("IDArt"), Prz.Columns("IDArt"), False)
        Dim PV As New PuntiVendita.PuntoVendita
        PV.SetDefault() : PV.IDClusterPrezzi = 7
        Dim Dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim Exp As New ExportTPVariazioni(Nothing) With {.PuntoVendita = PV, .PathExport = Dir}
        Exp.ExportInfoECommerce("7", "S1", DS, Nothing, ExportTPVariazioni.TipoECommerce.MagentoCMD, #12/1/2026#)
        ' Output goes to a folder named by store code "7" padded to eight digits, and exactly one
        ' XML file must be there.
        Dim Xml = XDocument.Load(Directory.GetFiles(Path.Combine(Dir, "00000007"), "*.XML").Single())
        ' The folder is deleted before the price assertion, so a failed check leaves nothing
        ' behind.
        Directory.Delete(Dir, True)
        Assert.Equal("2.99", Xml.Descendants("price").Single().Value)
    End Sub

    <Fact>
    Public Sub TPListini_TracciatiAeC_ComeLiLeggeIlFlussoCeDi()
        Dim TPL As New TPListini(Nothing)
        Dim Art = Tabella("A", "Codice,Descrizione,DescrBreve,CodTipoVendArt,UnitaMisuraConf,QtaConf,AliquotaIVA,CodCategoria,CodClasse,CodSottoClasse,CodRepartoCassa",
            {"Codice", "12", "Descrizione", "Latte|intero", "UnitaMisuraConf", "LT", "QtaConf", 1.2345, "AliquotaIVA", 22, "CodCategoria", "01", "CodRepartoCassa", "5"})
        ' Purchase 1.2345 and sale 2.499 are passed as arguments. QtaConf 1.2345 gives 1234, VAT
        ' 22 gives 2200, and 2.499 gives 249, truncated. Fields 11 and 14 stay empty.
        Dim RecA = CStr(GetType(TPListini).GetMethod("GetRecordArticolo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(TPL, {Art.Rows(0), 1.2345D, 2.499D})).Split("|"c)
        ' IFC TPListini: f0 codice, f1 descrizione, f4 UM, f5 ‰, f6 IVA ¢, f7 categoria, f10 reparto, f12 acquisto ‰, f13 vendita ¢
        Assert.Equal({"12", "Latte intero", "LT", "1234", "2200", "01", "5", "", "1234", "249", ""},
                     {RecA(0), RecA(1), RecA(4), RecA(5), RecA(6), RecA(7), RecA(10), RecA(11), RecA(12), RecA(13), RecA(14)})

        ' Only the row whose CodTipo is Codice_Cassa gives a record. The row with the next type
        ' value is skipped.
        Dim Cod = Tabella("C", "CodArt,Codice,NumPezzi,CodTipo,CodStato",
            {"CodArt", "12", "Codice", "8001234567895", "NumPezzi", 6, "CodTipo", CShort(ArtCodiceCassa_Tipo.Codice_Cassa)},
            {"CodArt", "12", "Codice", "2100001", "CodTipo", CShort(ArtCodiceCassa_Tipo.Codice_Cassa) + 1})
        ' The record holds the article code, the till code and NumPezzi 6, followed by a trailing
        ' separator.
        Assert.Equal({"12|8001234567895|6|"}, TPL.GetRecordCodiciCassa(Cod.Select()))
        ' The exported row gets the exported state's number as text, because the columns are
        ' strings. The skipped row keeps its default "0".
        Assert.Equal(CInt(ArtCodiceCassa_Stato.CodiceCassaEsportato).ToString, Cod.Rows(0)("CodStato"))
        Assert.Equal("0", Cod.Rows(1)("CodStato"))
    End Sub

End Class
