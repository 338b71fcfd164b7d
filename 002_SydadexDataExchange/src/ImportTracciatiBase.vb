' Loads pipe-delimited trace records into article master data, offers, coupons, HoReCa settings
' and store documents, using collection objects for each entity. Each Import method splits one
' record on '|' and reads fields from index 1. It turns codes into IDs through the collections,
' then either loads and updates the item found by its natural key or adds a new one, with -1
' meaning not found. InitCollections must run before any import. Header imports keep the current
' header in a field, so the row records that follow attach to it; re-importing a header clears its
' rows so they are rebuilt.
Imports Sydadex.DataExchange.OperazioniCentralizzazione
Imports Sydadex.Shared
Imports System.Globalization
Imports System.IO

''' <summary>
''' Abstract base that holds the collections and the per-run header state shared by the record
''' imports. Its import members are Friend, so only code in the same assembly calls them. The
''' collections it creates in InitCollections are released through the Dispose pattern at the end of
''' the class.
''' </summary>
Public MustInherit Class ImportTracciatiBase
    Implements IDisposable

    ''' <summary>
    ''' Short codes for the kinds of record a trace can carry. The values are not declared in
    ''' numeric order (81–84 sit among the higher codes) and some numbers are unused, so compare by
    ''' value, not by position in the declaration.
    ''' </summary>
    Public Enum TipoRecord As Short
        Articolo = 0
        CodiceCassa = 1
        CodiceBilancia = 2
        InfoECommerce = 3
        DiBaVend = 4
        ArtHoReCa = 5
        ArtHoReCaArtComposto = 6
        ImgECommerce = 7
        ArtPrezziVendCluster = 8
        ArtPrezziVendClusterDett = 9 ' 9, 21, 33, 42-45, 86, 87: recognised, no handler (ignored)
        OffertaTestata = 10
        OffertaDettaglio = 11
        ClusterPrezzi = 12
        Provenienza = 13
        Composizione = 14
        GruppoArticoli = 15
        RepartoCassa = 16
        Categoria = 17
        Classe = 18
        SottoClasse = 19
        Fornitore = 20
        ArtCaratt = 21
        ArticoloFornitore = 22
        Produttore = 23
        LayoutEtichette = 24
        ArtFornPrzListino = 25
        Coupon = 26
        CouponMsgScontrino = 27
        CouponSogliaSpesa = 28
        CouponValBenegicio = 29
        CouponArt = 30
        CouponRepCassa = 31
        CouponCatTessFid = 32
        LayoutMappaCoupon = 33
        HoReCaCentroPreparazione = 40
        HoReCaReparto = 41
        ArtHoReCaProd_Materiale = 42
        ArtHoReCaStatus = 43
        ArtHoReCaArtComposto_Bozze = 44
        Ricettario = 45
        RaccoltaFidelity = 50
        AccumulatoreFidelity = 51
        CircuitoTessereFidelity = 52
        CategoriaTessereFidelity = 53
        ClienteFidelity = 59
        TesseraFidelity = 60
        MovTessFid = 61
        OperazioneCentralizzazione = 70
        LottoArticolo = 80
        ArtDateScadenza = 85
        DCF = 86
        ListinoQPE = 87
        Inventario = 88
        ListaInventario = 89
        ArtListaInventario = 90
        ChiusuraSerale = 83
        RiepilogoIVACasse = 84
        TestataScontrino = 91
        DettaglioScontrino = 92
        DocAcqTestata = 93
        DocAcqRiga = 94
        DocVendRiepilogoIVA = 81
        DocVendInfoFatturaPA = 82
        DocVendTestata = 95
        DocVendRiga = 96
        ClienteFatt = 97
        DocTrasfMerciTestata = 98
        DocTrasfMerciRiga = 99
    End Enum

    ' INFO SEDE
    Private _intIDAliquotaIVADefault As Integer
    ''' <summary>
    ''' Default VAT rate, read in InitCollections. ImportArt uses it when a record leaves the VAT
    ''' code in field 8 empty, and the net sale prices are then derived from it. The default VAT ID
    ''' above it is used by ImportHoReCaRep when a rate field is empty.
    ''' </summary>
    Private _decAliquotaIVADefault As Decimal
    ''' <summary>
    ''' Default cash-department ID from RepartiCassa.GetDefaultItemID. ImportArt uses it when field
    ''' 14 is empty, and articles created automatically for HoReCa components or purchase rows get
    ''' it too.
    ''' </summary>
    Private _intIDRepartoCassaDefault As Integer
    ''' <summary>
    ''' Read once in InitCollections from the enabled managements. When True, each receipt row is
    ''' also linked to a statistical department of the receipt's store.
    ''' </summary>
    Private _blnUsaRepartiStat As Boolean = False
    ''' <summary>
    ''' Default label layout IDs, -1 until InitCollections reads them. They are applied only to
    ''' articles that ImportDocAcqRiga creates automatically, each with one label; ImportArt takes
    ''' layouts from the record instead.
    ''' </summary>
    Private _intIDLayoutEtichettaStandardDefault As Integer = -1
    Private _intIDLayoutEtichettaOffertaDefault As Integer = -1

    ' COLLECTIONS ANAGRAFICHE PER IL SUPPORTO DELL'IMPORT
    Friend _PuntiVendita As Sydadex.Anag.PuntiVendita
    ''' <summary>
    ''' The collection objects below are created together in InitCollections from one set of DB
    ''' parameters. The Import methods call GetItemID, GetItem, AddItem and UpdItem on them, so they
    ''' must be set before any import runs.
    ''' </summary>
    Private _Nazioni As Sydadex.Anag.Nazioni
    Private _Configurazioni As Sydadex.Settings.Configurazioni
    Private _GruppiArticoli As Sydadex.Anag.GruppiArticoli
    Private _Provenienze As Sydadex.Anag.Provenienze
    Private _Composizioni As Sydadex.Anag.Composizioni
    Private _RepartiCassa As Sydadex.Anag.RepartiCassa
    Private _RepartiStatPV As Sydadex.Anag.RepartiStatPV
    Private _Categorie As Sydadex.Anag.Categorie
    Private _Classi As Sydadex.Anag.Classi
    Private _SottoClassi As Sydadex.Anag.SottoClassi
    Private _AliquoteIVA As Sydadex.Anag.AliquoteIVA
    Private _UnitaMisura As Sydadex.Anag.UnitaMisura
    ''' <summary>
    ''' Despite the field name it holds price clusters. ImportArtFornPrzListino resolves the cluster
    ''' code in field 3 through it.
    ''' </summary>
    Private _ClustersPuntiVendita As Sydadex.Anag.ClusterPrezzi
    Private _BanchiBilancia As Sydadex.Anag.BanchiBilancia
    Private _Produttori As Sydadex.Anag.Produttori
    Private _Fornitori As Sydadex.Anag.Fornitori
    ''' <summary>
    ''' Friend rather than Private, like _PuntiVendita, _ArticoliFornitore and _ArticoloCodiciCassa,
    ''' so other types in the assembly can reach them. Besides ImportArt, the article collection is
    ''' used to create placeholder articles during HoReCa component and purchase-row imports.
    ''' </summary>
    Friend _Articoli As Sydadex.Anag.Articoli.Articoli
    Private _ArtDateScadenza As Sydadex.Anag.Articoli.ArtDateScadenza
    Private _ArticoloStoricoLotti As Sydadex.Anag.Articoli.ArtStoricoLotti
    Friend _ArticoliFornitore As Sydadex.Anag.Articoli.ArticoliForn
    Private _ArticoliFornitorePuntoVendita As Sydadex.Anag.Articoli.ArticoliFornPV
    Private _ArticoliFornitorePrezziListino As Sydadex.Anag.Articoli.ArtFornPrezziListino
    Friend _ArticoloCodiciCassa As Sydadex.Anag.Articoli.ArtCodiciCassa
    Private _ArticoloCodiciBilancia As Sydadex.Anag.Articoli.ArtCodiciBilancia
    ''' <summary>
    ''' Shelf-label print queue. ImportArt queues a label for a new article, and raises change flags
    ''' for an existing one when description, unit, price or assortment state differ.
    ''' </summary>
    Private _ArticoloEtichetteCodaStampa As Sydadex.Anag.Articoli.ArtEtichetteCodaStampa
    ''' <summary>
    ''' Sales prices per article and price cluster. ImportArt reads the row for the cluster passed
    ''' in, fills it from fields 15–21 and writes it back with AddItem.
    ''' </summary>
    Private _ArtPrezziVendCluster As Sydadex.Anag.Articoli.ArtPrezziVendCluster
    Private _ArticoloDistinaBaseVendita As Sydadex.Anag.Articoli.ArtDiBaVend
    Private _OfferteTestata As Sydadex.Offerte.OfferteTestata
    Private _OfferteDettaglio As Sydadex.Offerte.OfferteDettaglio
    Private _TipiOfferta As Sydadex.Offerte.TipiOfferta
    Private _Promozioni As Sydadex.Offerte.Promozioni
    Private _LayoutEtichette As Sydadex.Anag.LayoutEtichette
    Private _Coupons As Sydadex.Offerte.Coupons
    Private _CouponMsgScontrino As Sydadex.Offerte.CouponMsgScontrino
    Private _CouponSoglieSpesa As Sydadex.Offerte.CouponSoglieSpesa
    Private _CouponValoriBeneficio As Sydadex.Offerte.CouponValoriBeneficio
    Private _CouponArts As Sydadex.Offerte.CouponArts
    Private _CouponRepsCassa As Sydadex.Offerte.CouponRepsCassa
    Private _CouponCatTessFid As Sydadex.Offerte.CouponCatTessFid
    Private _RaccolteFidelity As Sydadex.Fidelity.RaccolteFid
    Private _AccumulatoriFidelity As Sydadex.Fidelity.AccumulatoriFid
    Private _CategorieTessFid As Sydadex.Fidelity.CategorieTessFid
    Private _CircuitiTessFid As Sydadex.Fidelity.CircuitiTessFid
    Private _ClientiFid As Sydadex.Fidelity.ClientiFid
    Private _TessereFid As Sydadex.Fidelity.TessereFid
    Private _TessFidMovimenti As Sydadex.Fidelity.TessFidMovs
    Private _HoReCaCentriPreparazione As Sydadex.Anag.HoReCaCentriPrep
    Private _HoReCaReparti As Sydadex.Anag.HoReCaReparti
    Private _ArtPVHoReCa As Sydadex.Anag.Articoli.ArtPVHoReCa
    Private _ArtPVHoReCaArtComposto As Sydadex.Anag.Articoli.ArtPVHoReCaArtComposto
    Private _Inventari As Sydadex.Doc.Inventari
    Private _ListeInventario As Sydadex.Doc.InventarioListe
    Private _ArticoliListaInventario As Sydadex.Doc.InventarioListaArticoli
    Private _DocAcqTestate As Sydadex.Doc.DocAcqTestate
    Private _DocAcqRighe As Sydadex.Doc.DocAcqRighe
    Private _RegistratoriCassa As Sydadex.Anag.RegsCassa
    Private _OperatoriRegistratoreCassa As Sydadex.Anag.OperatoriRegCassa
    Private _TendersRegistratoreCassa As Sydadex.Anag.TendersRegCassa
    Private _Scontrini As Sydadex.Doc.Scontrini
    Private _ScontriniDettaglio As Sydadex.Doc.ScontriniDettaglio
    Private _RegistratoriCassaEOD As Sydadex.Anag.RegsCassaEOD
    Private _RegCassaRiepiloghiIVA As Sydadex.Anag.RegCassaRiepiloghiIVA
    Private _ClientiFatt As Sydadex.Anag.ClientiFatt
    Private _DocVendTestate As Sydadex.Doc.DocVendTestate
    Private _DocVendRighe As Sydadex.Doc.DocVendRighe
    Private _DocVendRiepiloghiIVA As Sydadex.Doc.DocVendRiepiloghiIVA
    Private _ClienteFattSchemiPag As Sydadex.Contabilita.ClienteFattSchemiPag
    Private _DocTrasfMerciTestate As Sydadex.Doc.DocTrasfMerciTestate
    Private _DocTrasfMerciRighe As Sydadex.Doc.DocTrasfMerciRighe

    ' ELENCO PATH MINIMALI RICHIESTI DAL PROCESSO DI IMPORT DA TRACCIATO
    Private _strTPPosPath As String = Nothing

    ' ELENCO CAMPI SUPPORTO PER IL PROCESSO DI IMPORT INVENTARI
    Private _Inventario As Sydadex.Doc.Inventari.Inventario
    ''' <summary>
    ''' Current inventory list. ImportListaInventario fills and adds it, and
    ''' ImportArticoloListaInventario links every article row to its ID. List records must therefore
    ''' follow their inventory record (_Inventario above), and article rows must follow their list
    ''' record.
    ''' </summary>
    Private _ListaInventario As Sydadex.Doc.InventarioListe.InventarioLista
    ''' <summary>
    ''' Current purchase-document header, set by ImportDocAcqTestata and read by ImportDocAcqRiga
    ''' for the header ID of each row.
    ''' </summary>
    Private _DocAcqTestata As Sydadex.Doc.DocAcqTestate.DocAcqTestata

    ' ELENCO CAMPI SUPPORTO PER IL PROCESSO DI IMPORT PUNTI CASSA
    Private _Scontrino As Sydadex.Doc.Scontrini.Scontrino

    ' ELENCO CAMPI SUPPORTO PER IL PROCESSO DI IMPORT DOCUMENTI DI VENDITA
    Private _DocVendTestata As Sydadex.Doc.DocVendTestate.DocVendTestata

    ' ELENCO CAMPI SUPPORTO PER IL PROCESSO DI IMPORT DOCUMENTI DI TRASFERIMENTO MERCI
    Private _DocTrasfMerciTestata As Sydadex.Doc.DocTrasfMerciTestate.DocTrasfMerciTestata

    '-------------------------------------------------------------------------------
    Friend Sub ImportProvenienza(ByVal Record As String)

        ' Upserts an origin: field 1 is the code (trimmed) and field 2 the description, stored in
        ' upper case. A known code loads the stored origin and overwrites only the description, so
        ' its other stored fields survive; an unknown code adds a new item. The record needs at
        ' least three fields, or the indexing throws.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Provenienza: '{0}'", Record))

        ' Split keeps empty entries, so 'P|A||' gives four fields, the last two empty. Index 0 is
        ' not read, and each data field is addressed by its position.
        Dim arrFields() As String = Record.Split("|")

        Dim objProvenienza As Sydadex.Anag.Provenienze.Provenienza
        objProvenienza = New Sydadex.Anag.Provenienze.Provenienza
        objProvenienza.SetDefault()
        objProvenienza.Codice = arrFields(1).Trim
        ' A -1 from GetItemID marks an unknown code: the SetDefault object is kept and added
        ' below. Otherwise it is replaced by the stored item, so fields the record does not carry
        ' keep their stored values.
        objProvenienza.ID = _Provenienze.GetItemID(objProvenienza.Codice, False)
        If objProvenienza.ID <> -1 Then objProvenienza = _Provenienze.GetItem(objProvenienza.ID)
        objProvenienza.Descrizione = arrFields(2).ToUpper.Trim

        If objProvenienza.ID = -1 Then
            _Provenienze.AddItem(objProvenienza)
        Else
            _Provenienze.UpdItem(objProvenienza)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a composition keyed by the trimmed code in field 1, with the description from field
    ''' 2 in upper case, following the same load-or-add pattern as origins.
    ''' </summary>
    Friend Sub ImportComposizione(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Composizione: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objComposizione As Sydadex.Anag.Composizioni.Composizione
        objComposizione = New Sydadex.Anag.Composizioni.Composizione
        objComposizione.SetDefault()
        objComposizione.Codice = arrFields(1).Trim
        objComposizione.ID = _Composizioni.GetItemID(objComposizione.Codice)
        If objComposizione.ID <> -1 Then objComposizione = _Composizioni.GetItem(objComposizione.ID)
        objComposizione.Descrizione = arrFields(2).ToUpper.Trim

        If objComposizione.ID = -1 Then
            _Composizioni.AddItem(objComposizione)
        Else
            _Composizioni.UpdItem(objComposizione)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportGrpArt(ByVal Record As String)

        ' Upserts an article group keyed by code, with the description in upper case. Article
        ' groups are also what ImportOffDettaglio resolves for offer details of type Categoria.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Gruppo Articoli: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objGruppoArticoli As Sydadex.Anag.GruppiArticoli.GruppoArticoli
        objGruppoArticoli = New Sydadex.Anag.GruppiArticoli.GruppoArticoli
        objGruppoArticoli.SetDefault()
        objGruppoArticoli.Codice = arrFields(1).Trim
        objGruppoArticoli.ID = _GruppiArticoli.GetItemID(objGruppoArticoli.Codice)
        If objGruppoArticoli.ID <> -1 Then objGruppoArticoli = _GruppiArticoli.GetItem(objGruppoArticoli.ID)
        objGruppoArticoli.Descrizione = arrFields(2).ToUpper.Trim

        If objGruppoArticoli.ID = -1 Then
            _GruppiArticoli.AddItem(objGruppoArticoli)
        Else
            _GruppiArticoli.UpdItem(objGruppoArticoli)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportRepCassa(ByVal Record As String)

        ' Upserts a cash department keyed by its numeric code. Fields 1–2 are required, and the
        ' VAT rate in field 3 is optional.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Reparto Cassa: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        'Questo controllo è semplicemente una pezza, per evitare import di reparti cassa non validi
        If String.IsNullOrEmpty(arrFields(1).Trim) Then Exit Sub

        Dim objRepartoCassa As Sydadex.Anag.RepartiCassa.RepartoCassa
        objRepartoCassa = New Sydadex.Anag.RepartiCassa.RepartoCassa
        objRepartoCassa.SetDefault()
        ' The code is parsed as Integer, so '05' and '5' find the same department and non-numeric
        ' text throws.
        objRepartoCassa.Codice = Integer.Parse(arrFields(1).Trim)
        objRepartoCassa.ID = _RepartiCassa.GetItemID(objRepartoCassa.Codice)
        If objRepartoCassa.ID <> -1 Then objRepartoCassa = _RepartiCassa.GetItem(objRepartoCassa.ID)
        objRepartoCassa.Descrizione = arrFields(2).ToUpper.Trim
        ' A record with at least four fields sets the VAT rate with two implied decimals, so '22'
        ' becomes 0.22. A three-field record keeps the rate already on the object, from SetDefault
        ' or from the stored department. Decimal.Parse here uses the current culture.
        If arrFields.Length >= 4 Then objRepartoCassa.AliquotaIVA = Decimal.Parse(arrFields(3)) / Decimal.Parse("100")

        If objRepartoCassa.ID = -1 Then
            _RepartiCassa.AddItem(objRepartoCassa)
        Else
            _RepartiCassa.UpdItem(objRepartoCassa)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a category keyed by the trimmed code in field 1. Categories must be imported before
    ''' the classes, subclasses and articles that refer to them, because those records look the
    ''' category up by code.
    ''' </summary>
    Friend Sub ImportCategoria(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Categoria: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCategoria As Sydadex.Anag.Categorie.Categoria
        objCategoria = New Sydadex.Anag.Categorie.Categoria
        objCategoria.SetDefault()
        objCategoria.Codice = arrFields(1).Trim
        objCategoria.ID = _Categorie.GetItemID(objCategoria.Codice)
        If objCategoria.ID <> -1 Then objCategoria = _Categorie.GetItem(objCategoria.ID)
        objCategoria.Descrizione = arrFields(2).ToUpper.Trim

        If objCategoria.ID = -1 Then
            _Categorie.AddItem(objCategoria)
        Else
            _Categorie.UpdItem(objCategoria)
        End If

    End Sub

    ''' <summary>
    ''' Classes belong to a category: field 1 is the category code, field 2 the class code and field
    ''' 3 the description. The key is the pair (category ID, class code), so the same class code
    ''' under two categories gives two classes. An unknown category yields -1, and the class is
    ''' looked up and saved under that ID.
    ''' </summary>
    Friend Sub ImportClasse(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Classe: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objClasse As Sydadex.Anag.Classi.Classe
        objClasse = New Sydadex.Anag.Classi.Classe
        objClasse.SetDefault()
        objClasse.IDCategoria = _Categorie.GetItemID(arrFields(1).Trim)
        objClasse.Codice = arrFields(2).Trim
        objClasse.ID = _Classi.GetItemID(objClasse.IDCategoria, objClasse.Codice)
        If objClasse.ID <> -1 Then objClasse = _Classi.GetItem(objClasse.ID)
        objClasse.Descrizione = arrFields(3).ToUpper.Trim

        If objClasse.ID = -1 Then
            _Classi.AddItem(objClasse)
        Else
            _Classi.UpdItem(objClasse)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a subclass: field 1 is the category code, field 2 the class code, field 3 the
    ''' subclass code and field 4 the description.
    ''' </summary>
    Friend Sub ImportSottoClasse(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Sotto Classe: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objSottoClasse As Sydadex.Anag.SottoClassi.SottoClasse
        objSottoClasse = New Sydadex.Anag.SottoClassi.SottoClasse
        objSottoClasse.SetDefault()
        ' Category and class are resolved first, so a subclass key is (class ID, subclass code)
        ' and a class code only has meaning inside its category. These two lookups pass True,
        ' while ImportClasse uses the one-argument category lookup.
        Dim intIDCategoria As Integer = _Categorie.GetItemID(arrFields(1).Trim, True)
        objSottoClasse.IDClasse = _Classi.GetItemID(intIDCategoria, arrFields(2).Trim, True)
        objSottoClasse.Codice = arrFields(3).Trim
        objSottoClasse.ID = _SottoClassi.GetItemID(objSottoClasse.IDClasse, objSottoClasse.Codice)
        If objSottoClasse.ID <> -1 Then objSottoClasse = _SottoClassi.GetItem(objSottoClasse.ID)
        objSottoClasse.Descrizione = arrFields(4).ToUpper.Trim

        If objSottoClasse.ID = -1 Then
            _SottoClassi.AddItem(objSottoClasse)
        Else
            _SottoClassi.UpdItem(objSottoClasse)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportProduttore(ByVal Record As String)

        ' Upserts a producer keyed by the code in field 1. Fields 2–35 carry description, address
        ' and five contacts of six fields each: name, title, office phone, mobile, fax and e-mail.
        ' Every text field, e-mail included, is trimmed and stored in upper case. The record must
        ' have 36 fields; fewer make the indexing throw.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Produttore: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objProduttore As Sydadex.Anag.Produttori.Produttore
        objProduttore = New Sydadex.Anag.Produttori.Produttore
        objProduttore.SetDefault()
        objProduttore.Codice = arrFields(1).Trim
        objProduttore.ID = _Produttori.GetItemID(objProduttore.Codice)
        If objProduttore.ID <> -1 Then objProduttore = _Produttori.GetItem(objProduttore.ID)

        objProduttore.Descrizione = arrFields(2).ToUpper.Trim
        objProduttore.Indirizzo = arrFields(3).ToUpper.Trim
        objProduttore.Citta = arrFields(4).ToUpper.Trim
        objProduttore.CAP = arrFields(5).ToUpper.Trim
        objProduttore.Referente1_Nominativo = arrFields(6).ToUpper.Trim
        objProduttore.Referente1_Titolo = arrFields(7).ToUpper.Trim
        objProduttore.Referente1_NumTelUff = arrFields(8).ToUpper.Trim
        objProduttore.Referente1_NumTelCell = arrFields(9).ToUpper.Trim
        objProduttore.Referente1_NumTelFax = arrFields(10).ToUpper.Trim
        objProduttore.Referente1_IndEMail = arrFields(11).ToUpper.Trim
        objProduttore.Referente2_Nominativo = arrFields(12).ToUpper.Trim
        objProduttore.Referente2_Titolo = arrFields(13).ToUpper.Trim
        objProduttore.Referente2_NumTelUff = arrFields(14).ToUpper.Trim
        objProduttore.Referente2_NumTelCell = arrFields(15).ToUpper.Trim
        objProduttore.Referente2_NumTelFax = arrFields(16).ToUpper.Trim
        objProduttore.Referente2_IndEMail = arrFields(17).ToUpper.Trim
        objProduttore.Referente3_Nominativo = arrFields(18).ToUpper.Trim
        objProduttore.Referente3_Titolo = arrFields(19).ToUpper.Trim
        objProduttore.Referente3_NumTelUff = arrFields(20).ToUpper.Trim
        objProduttore.Referente3_NumTelCell = arrFields(21).ToUpper.Trim
        objProduttore.Referente3_NumTelFax = arrFields(22).ToUpper.Trim
        objProduttore.Referente3_IndEMail = arrFields(23).ToUpper.Trim
        objProduttore.Referente4_Nominativo = arrFields(24).ToUpper.Trim
        objProduttore.Referente4_Titolo = arrFields(25).ToUpper.Trim
        objProduttore.Referente4_NumTelUff = arrFields(26).ToUpper.Trim
        objProduttore.Referente4_NumTelCell = arrFields(27).ToUpper.Trim
        objProduttore.Referente4_NumTelFax = arrFields(28).ToUpper.Trim
        objProduttore.Referente4_IndEMail = arrFields(29).ToUpper.Trim
        objProduttore.Referente5_Nominativo = arrFields(30).ToUpper.Trim
        objProduttore.Referente5_Titolo = arrFields(31).ToUpper.Trim
        objProduttore.Referente5_NumTelUff = arrFields(32).ToUpper.Trim
        objProduttore.Referente5_NumTelCell = arrFields(33).ToUpper.Trim
        objProduttore.Referente5_NumTelFax = arrFields(34).ToUpper.Trim
        objProduttore.Referente5_IndEMail = arrFields(35).ToUpper.Trim

        If objProduttore.ID = -1 Then
            _Produttori.AddItem(objProduttore)
        Else
            _Produttori.UpdItem(objProduttore)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Function ImportArt(ByVal Record As String, ByVal IDClusterPrezzi As Integer,
                              Optional ByVal SkipIfPresent As Boolean = False) As Integer

        ' Upserts an article plus its sales prices for cluster IDClusterPrezzi, and returns the
        ' article ID. Fields 1–21 are always read, so the record needs at least 22. Label layouts
        ' (22–24) and producer, origin, composition and HoReCa data (29–38) are read only when the
        ' record is long enough. After the save, shelf-label flags are queued for new or changed
        ' articles.
        Dim arrFields() As String = Record.Split("|")

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record articolo: '{0}'", Record))

        Dim objArticolo As Sydadex.Anag.Articoli.Articoli.Articolo
        objArticolo = New Sydadex.Anag.Articoli.Articoli.Articolo
        Dim objArticoloPrevio As Sydadex.Anag.Articoli.Articoli.Articolo
        ' For an existing article objArticoloPrevio is pointed at the loaded item below; otherwise
        ' it stays the SetDefault object. The label logic at the end branches on its ID.
        objArticoloPrevio = New Sydadex.Anag.Articoli.Articoli.Articolo
        objArticolo.SetDefault()
        objArticoloPrevio.SetDefault()

        Dim objArtPrezziVendCluster As Sydadex.Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
        Dim objArtPrezziVendClusterPrev As Sydadex.Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster

        ' -------------------------------------------------
        ' GESTIONE INFO ARTICOLI
        ' -------------------------------------------------

        objArticolo.Codice = arrFields(1).Trim
        ' The natural key is the trimmed article code in field 1.
        objArticolo.ID = _Articoli.GetItemID(objArticolo.Codice)
        If objArticolo.ID <> -1 Then
            ' SkipIfPresent makes the import insert-only: for a known code, nothing is touched,
            ' neither the article, the prices nor the label flags.
            If SkipIfPresent Then
                Return objArticolo.ID
            End If
            objArticolo = _Articoli.GetItem(objArticolo.ID)
            objArticoloPrevio = objArticolo
        End If

        ' The state in field 2 is optional. Empty keeps the stored or default state; otherwise the
        ' field is parsed as a Short enum code, and non-numeric text throws.
        If Not String.IsNullOrEmpty(arrFields(2)) Then objArticolo.CodStato = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.Articolo_CodStato)
        objArticolo.Descrizione = arrFields(3).Trim
        objArticolo.DescrBreve = arrFields(4).Trim
        ' The short description is cut to 25 characters, so a 30-character field 4 keeps its first
        ' 25.
        If objArticolo.DescrBreve.Length > 25 Then objArticolo.DescrBreve = objArticolo.DescrBreve.Substring(0, 25)
        ' The sale type in field 5 is required, because an empty field makes Short.Parse throw.
        objArticolo.CodTipoVendArt = CType(Short.Parse(arrFields(5)), Sydadex.Base.Enumerati.Articolo_TipoVend)
        objArticolo.IDUnitaMisuraConf = _UnitaMisura.GetItemID(arrFields(6).Trim)
        ' The pack quantity has three implied decimals: '1500' becomes 1.5, and an empty field
        ' gives 1.
        If String.IsNullOrEmpty(arrFields(7)) Then
            objArticolo.QtaConf = Decimal.One
        Else
            objArticolo.QtaConf = Decimal.Parse(arrFields(7).Trim) / Decimal.Parse("1000")
        End If
        ' A zero quantity, such as '0' or '000', is raised to 1, so QtaConf is not zero past this
        ' point.
        If objArticolo.QtaConf = Decimal.Zero Then objArticolo.QtaConf = Decimal.One

        Dim decPVAliquotaIVA As Decimal
        ' When the VAT code in field 8 is present, the rate comes from field 9 with two implied
        ' decimals ('22' gives 0.22), and code and rate together identify the VAT ID. Otherwise
        ' the default rate is used with no code. The chosen rate is kept in decPVAliquotaIVA
        ' because the net prices below are derived from it.
        If Not String.IsNullOrEmpty(arrFields(8)) Then
            decPVAliquotaIVA = Decimal.Parse(arrFields(9)) / Decimal.Parse("100")
            objArticolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(decPVAliquotaIVA, arrFields(8).Trim, True)
        Else
            decPVAliquotaIVA = _decAliquotaIVADefault
            objArticolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(decPVAliquotaIVA, Nothing, True)
        End If

        ' An empty group code stores -1, which clears the link even on an existing article.
        If String.IsNullOrEmpty(arrFields(10)) Then
            objArticolo.IDGruppoArt = -1
        Else
            objArticolo.IDGruppoArt = _GruppiArticoli.GetItemID(arrFields(10).Trim, True)
        End If

        If String.IsNullOrEmpty(arrFields(11)) Then
            objArticolo.IDCategoria = -1
        Else
            objArticolo.IDCategoria = _Categorie.GetItemID(arrFields(11).Trim, True)
        End If

        ' Classification cascades. A class is looked up only under a resolved category, and a
        ' subclass only under a resolved class, so when IDCategoria ends up -1, class and subclass
        ' become -1 too.
        If String.IsNullOrEmpty(arrFields(12)) OrElse objArticolo.IDCategoria = -1 Then
            objArticolo.IDClasse = -1
        Else
            objArticolo.IDClasse = _Classi.GetItemID(objArticolo.IDCategoria, arrFields(12).Trim, True)
        End If

        If String.IsNullOrEmpty(arrFields(13)) OrElse objArticolo.IDClasse = -1 Then
            objArticolo.IDSottoClasse = -1
        Else
            objArticolo.IDSottoClasse = _SottoClassi.GetItemID(objArticolo.IDClasse, arrFields(13).Trim, True)
        End If

        ' An empty cash department uses the default. Otherwise field 14 is parsed as Integer, so
        ' it must be numeric.
        If String.IsNullOrEmpty(arrFields(14)) Then
            objArticolo.IDRepartoCassa = _intIDRepartoCassaDefault
        Else
            objArticolo.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(arrFields(14)), True)
        End If

        ' Label layouts are read only when the record extends to index 24. A label count
        ' is raised to 1 only when it is 0, so a count already stored on the article is kept.
        If arrFields.GetUpperBound(0) > 23 Then

            If Not String.IsNullOrEmpty(arrFields(22).Trim) Then
                objArticolo.IDLayoutEtichettaStandard = _LayoutEtichette.GetItemID(arrFields(22).Trim)
                If objArticolo.NumEtichetteStandard = 0 Then objArticolo.NumEtichetteStandard = 1
            End If

            If Not String.IsNullOrEmpty(arrFields(23).Trim) Then
                objArticolo.IDLayoutEtichettaOfferta = _LayoutEtichette.GetItemID(arrFields(23).Trim)
                If objArticolo.NumEtichetteOfferta = 0 Then objArticolo.NumEtichetteOfferta = 1
            End If

            If Not String.IsNullOrEmpty(arrFields(24).Trim) Then
                ' The product layout has no label count to raise, unlike the standard and offer
                ' layouts above it.
                objArticolo.IDLayoutEtichettaProdotto = _LayoutEtichette.GetItemID(arrFields(24).Trim)
            End If

        End If

        ' Producer, origin and composition are read only when the record extends to index
        ' 31. In that block an empty code stores -1 and clears an existing link. Fields 32–38
        ' are each optional on their own and keep the stored value when missing or empty.
        If arrFields.GetUpperBound(0) > 30 Then

            If String.IsNullOrEmpty(arrFields(29).Trim) Then
                objArticolo.IDProduttore = -1
            Else
                objArticolo.IDProduttore = _Produttori.GetItemID(arrFields(29).Trim, True)
            End If

            If String.IsNullOrEmpty(arrFields(30).Trim) Then
                objArticolo.IDProvenienza = -1
            Else
                objArticolo.IDProvenienza = _Provenienze.GetItemID(arrFields(30).Trim, True)
            End If

            If String.IsNullOrEmpty(arrFields(31).Trim) Then
                objArticolo.IDComposizione = -1
            Else
                objArticolo.IDComposizione = _Composizioni.GetItemID(arrFields(31).Trim, True)
            End If

            If arrFields.GetUpperBound(0) >= 32 AndAlso Not String.IsNullOrEmpty(arrFields(32)) Then objArticolo.HoReCaCodTipoArt = CType(Short.Parse(arrFields(32)), Sydadex.Base.Enumerati.Articolo_HoReCaTipoArt)
            If arrFields.GetUpperBound(0) >= 33 AndAlso Not String.IsNullOrEmpty(arrFields(33)) Then objArticolo.HoReCaCodiceVariante = Short.Parse(arrFields(33))
            If arrFields.GetUpperBound(0) >= 34 AndAlso Not String.IsNullOrEmpty(arrFields(34)) Then objArticolo.HoReCaCodTipoVariante = CType(Short.Parse(arrFields(34)), Sydadex.Anag.Articoli.Articoli.HoReCaTipoVar)
            ' Increment and decrement use two implied decimals, so '150' becomes 1.50.
            If arrFields.GetUpperBound(0) >= 35 AndAlso Not String.IsNullOrEmpty(arrFields(35)) Then objArticolo.HoReCaVarianteIncremento = Decimal.Parse(arrFields(35)) / Decimal.Parse("100")
            If arrFields.GetUpperBound(0) >= 36 AndAlso Not String.IsNullOrEmpty(arrFields(36)) Then objArticolo.HoReCaVarianteDecremento = Decimal.Parse(arrFields(36)) / Decimal.Parse("100")
            ' The favourites flag is True only for exactly '1'; '0', 'Y' or ' 1' all give False.
            If arrFields.GetUpperBound(0) >= 37 AndAlso Not String.IsNullOrEmpty(arrFields(37)) Then objArticolo.HoReCaHoReCaPreferiti = arrFields(37).Equals("1")
            ' The image path is the configured TP path, then Images, then Articles, then the file
            ' name. For example, base X and file 'a.jpg' give X\Images\Articles\a.jpg.
            ' Path.Combine returns the file part alone when it is a rooted path.
            If arrFields.GetUpperBound(0) >= 38 AndAlso Not String.IsNullOrEmpty(arrFields(38).Trim) Then objArticolo.PathImmagine = IO.Path.Combine(IO.Path.Combine(IO.Path.Combine(_strTPPosPath, "Images"), "Articles"), arrFields(38).Trim)

        End If

        ' The article is saved before the prices, so the price row and the label flags below use
        ' objArticolo.ID.
        If objArticolo.ID = -1 Then
            _Articoli.AddItem(objArticolo)
        Else
            _Articoli.UpdItem(objArticolo)
        End If

        'Gestione del prezzo di vendita dell'articolo agganciato al cluster prezzi in base al punto vendita
        objArtPrezziVendCluster = _ArtPrezziVendCluster.GetItem(objArticolo.ID, IDClusterPrezzi)
        objArtPrezziVendClusterPrev = objArtPrezziVendCluster

        ' Separators are stripped before scaling, so a purchase price of '1.250' or '1,250'
        ' becomes 1250 and then 1.25 (three implied decimals). An empty field keeps the stored
        ' value.
        If Not String.IsNullOrEmpty(arrFields(15)) Then objArtPrezziVendCluster.PrezzoAcq = CDec(arrFields(15).Replace(",", String.Empty).Replace(".", String.Empty)) / Decimal.Parse("1000")
        If Not String.IsNullOrEmpty(arrFields(16)) Then
            ' Sale prices use two implied decimals: '12,50' becomes 1250, then 12.50 VAT included.
            ' The net price is then derived from it with MenoIVA, using the rate chosen above and
            ' passing 2 as the last argument.
            objArtPrezziVendCluster.PrezzoVendIvato = CDec(arrFields(16).Replace(",", String.Empty).Replace(".", String.Empty)) / Decimal.Parse("100")
            objArtPrezziVendCluster.PrezzoVend = Sydadex.Shared.MathFunctions.MenoIVA(objArtPrezziVendCluster.PrezzoVendIvato, decPVAliquotaIVA, 2)
        End If
        ' Price levels 2 to 5 follow the same rule; an empty field leaves that level unchanged.
        If Not String.IsNullOrEmpty(arrFields(17)) Then
            objArtPrezziVendCluster.PrezzoVendIvato2 = CDec(arrFields(17).Replace(",", String.Empty).Replace(".", String.Empty)) / Decimal.Parse("100")
            objArtPrezziVendCluster.PrezzoVend2 = Sydadex.Shared.MathFunctions.MenoIVA(objArtPrezziVendCluster.PrezzoVendIvato2, decPVAliquotaIVA, 2)
        End If
        If Not String.IsNullOrEmpty(arrFields(18)) Then
            objArtPrezziVendCluster.PrezzoVendIvato3 = CDec(arrFields(18).Replace(",", String.Empty).Replace(".", String.Empty)) / Decimal.Parse("100")
            objArtPrezziVendCluster.PrezzoVend3 = Sydadex.Shared.MathFunctions.MenoIVA(objArtPrezziVendCluster.PrezzoVendIvato3, decPVAliquotaIVA, 2)
        End If
        If Not String.IsNullOrEmpty(arrFields(19)) Then
            objArtPrezziVendCluster.PrezzoVendIvato4 = CDec(arrFields(19).Replace(",", String.Empty).Replace(".", String.Empty)) / Decimal.Parse("100")
            objArtPrezziVendCluster.PrezzoVend4 = Sydadex.Shared.MathFunctions.MenoIVA(objArtPrezziVendCluster.PrezzoVendIvato4, decPVAliquotaIVA, 2)
        End If
        If Not String.IsNullOrEmpty(arrFields(20)) Then
            objArtPrezziVendCluster.PrezzoVendIvato5 = CDec(arrFields(20).Replace(",", String.Empty).Replace(".", String.Empty)) / Decimal.Parse("100")
            objArtPrezziVendCluster.PrezzoVend5 = Sydadex.Shared.MathFunctions.MenoIVA(objArtPrezziVendCluster.PrezzoVendIvato5, decPVAliquotaIVA, 2)
        End If
        ' The assortment state in field 21 is required and parsed as Short.
        objArtPrezziVendCluster.StatoAssortimento = Short.Parse(arrFields(21))

        'Modifica del 2018-09-18 per evitare errori di valori prezzi negativi nel cluster to PV
        If objArtPrezziVendCluster.PrezzoAcq < 0 OrElse
           objArtPrezziVendCluster.PrezzoVendIvato < 0 OrElse
           objArtPrezziVendCluster.PrezzoVendIvato2 < 0 OrElse
           objArtPrezziVendCluster.PrezzoVendIvato3 < 0 OrElse
           objArtPrezziVendCluster.PrezzoVendIvato4 < 0 OrElse
           objArtPrezziVendCluster.PrezzoVendIvato5 < 0 Then

            ' If any price is negative, the record's prices are rejected. The record is logged,
            ' StatoAssortimento 0 is set through objArtPrezziVendClusterPrev, and that object is
            ' written instead of objArtPrezziVendCluster.
            Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                      String.Format("Info prezzi record '{0}' SCARTATE. Articolo segnato PRECAUZIONALMENTE come NON vendibile.", Record))

            objArtPrezziVendClusterPrev.StatoAssortimento = 0
            ' AddItem is used for both new and existing price rows. Unlike the other imports,
            ' there is no UpdItem branch here.
            _ArtPrezziVendCluster.AddItem(objArtPrezziVendClusterPrev)
        Else
            _ArtPrezziVendCluster.AddItem(objArtPrezziVendCluster)
        End If

        ' When objArticoloPrevio.ID is -1, a shelf label is queued with the new-article argument
        ' set to True. Otherwise flags are sent only when at least one comparison below is True,
        ' each in its own argument position of SetFlagEtichettaScaffale.
        If objArticoloPrevio.ID = -1 Then
            _ArticoloEtichetteCodaStampa.SetFlagEtichettaScaffale(objArticolo.ID, 0, True, False, False, False, False, False, False, Nothing, False)
        Else
            Dim blnDescrizioneModif As Boolean = (objArticolo.Descrizione <> objArticoloPrevio.Descrizione)
            Dim blnUMModif As Boolean = (objArticolo.IDUnitaMisuraConf <> objArticoloPrevio.IDUnitaMisuraConf OrElse objArticolo.QtaConf <> objArticoloPrevio.QtaConf)
            ' These compare objArtPrezziVendClusterPrev with objArtPrezziVendCluster. The two
            ' price tests are mutually exclusive, so at most one of them is True.
            Dim blnPrezzoSalito As Boolean = objArtPrezziVendClusterPrev.PrezzoVendIvato > objArtPrezziVendCluster.PrezzoVendIvato
            Dim blnPrezzoScalato As Boolean = objArtPrezziVendClusterPrev.PrezzoVendIvato < objArtPrezziVendCluster.PrezzoVendIvato
            Dim blnStatoAssortimModif As Boolean = Not (objArtPrezziVendClusterPrev.StatoAssortimento = objArtPrezziVendCluster.StatoAssortimento)

            If blnDescrizioneModif OrElse blnUMModif OrElse blnPrezzoSalito OrElse blnPrezzoScalato OrElse blnStatoAssortimModif Then _
                _ArticoloEtichetteCodaStampa.SetFlagEtichettaScaffale(objArticolo.ID, 0, False, False, blnDescrizioneModif, blnUMModif, blnPrezzoSalito, blnPrezzoScalato, False, Nothing, blnStatoAssortimModif)
        End If

        ' The article ID is returned even when the prices were rejected above.
        Return objArticolo.ID

    End Function

    ''' <summary>
    ''' Upserts a till code, keyed by the code in field 2 and linked to the article in field 1. It
    ''' returns the existing ID only when SkipIfPresent stops the import early. In every other path
    ''' it returns -1, whether the code was added or updated.
    ''' </summary>
    Friend Function ImportCodArtCassa(ByVal Record As String, Optional ByVal SkipIfPresent As Boolean = False) As Integer

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record codice cassa: '{0}'", Record))

        Dim arrFields() As String
        arrFields = Record.Split("|")

        Dim objArtCodiceCassa As Sydadex.Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
        objArtCodiceCassa = New Sydadex.Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
        objArtCodiceCassa.SetDefault()
        ' The till code itself is the key, so it is unique across articles. Re-sending it with
        ' another article code in field 1 moves it to that article.
        objArtCodiceCassa.Codice = arrFields(2).Trim
        objArtCodiceCassa.ID = _ArticoloCodiciCassa.GetItemID(objArtCodiceCassa.Codice)
        If objArtCodiceCassa.ID <> -1 Then
            If SkipIfPresent Then Return objArtCodiceCassa.ID
            objArtCodiceCassa = _ArticoloCodiciCassa.GetItem(objArtCodiceCassa.ID)
        End If
        objArtCodiceCassa.CodTipo = CType(Short.Parse(arrFields(3).Trim), Sydadex.Base.Enumerati.ArtCodiceCassa_Tipo)
        ' An unknown article code gives -1, and the till code is saved with that value.
        objArtCodiceCassa.IDArt = _Articoli.GetItemID(arrFields(1).Trim)
        objArtCodiceCassa.CodStato = CType(Short.Parse(arrFields(4).Trim), Sydadex.Base.Enumerati.ArtCodiceCassa_Stato)
        objArtCodiceCassa.Descrizione = arrFields(5).Trim
        If Not String.IsNullOrEmpty(arrFields(6).Trim) Then objArtCodiceCassa.NumPezzi = Short.Parse(arrFields(6).Trim)
        ' Price, value discount and percent discount use two implied decimals: '199' becomes 1.99
        ' and '1000' becomes 10.00. Each keeps its stored value when the field is empty.
        If Not String.IsNullOrEmpty(arrFields(7).Trim) Then objArtCodiceCassa.Prezzo = CDec(arrFields(7)) / Decimal.Parse("100")
        If Not String.IsNullOrEmpty(arrFields(8).Trim) Then objArtCodiceCassa.ScontoVal = CDec(arrFields(8)) / Decimal.Parse("100")
        If Not String.IsNullOrEmpty(arrFields(9).Trim) Then objArtCodiceCassa.ScontoPerc = CDec(arrFields(9)) / Decimal.Parse("100")
        ' Fields 10–14 are optional by length. A missing or empty field resets the value (-1 for
        ' the IDs, 0 for points) even on an existing code. Fields 6–9 behave differently: they
        ' keep the stored value when empty.
        If arrFields.GetUpperBound(0) < 10 OrElse String.IsNullOrEmpty(arrFields(10).Trim) Then
            objArtCodiceCassa.IDLayoutEtichettaStandard = -1
        Else
            objArtCodiceCassa.IDLayoutEtichettaStandard = _LayoutEtichette.GetItemID(arrFields(10).Trim)
        End If
        If arrFields.GetUpperBound(0) < 11 OrElse String.IsNullOrEmpty(arrFields(11).Trim) Then
            objArtCodiceCassa.IDLayoutEtichettaOfferta = -1
        Else
            objArtCodiceCassa.IDLayoutEtichettaOfferta = _LayoutEtichette.GetItemID(arrFields(11).Trim)
        End If
        If arrFields.GetUpperBound(0) < 12 OrElse String.IsNullOrEmpty(arrFields(12).Trim) Then
            objArtCodiceCassa.CostoPunti = 0
        Else
            ' Points cost is parsed as Integer, so it must be a whole number without separators.
            objArtCodiceCassa.CostoPunti = Integer.Parse(arrFields(12).Trim)
        End If
        If arrFields.GetUpperBound(0) < 13 OrElse String.IsNullOrEmpty(arrFields(13).Trim) Then
            objArtCodiceCassa.IDRaccoltaFid = -1
        Else
            objArtCodiceCassa.IDRaccoltaFid = _RaccolteFidelity.GetItemID(arrFields(13).Trim)
        End If
        If arrFields.GetUpperBound(0) < 14 OrElse String.IsNullOrEmpty(arrFields(14).Trim) Then
            objArtCodiceCassa.IDCategoriaTessFid = -1
        Else
            objArtCodiceCassa.IDCategoriaTessFid = _CategorieTessFid.GetItemID(arrFields(14).Trim)
        End If

        If objArtCodiceCassa.ID = -1 Then
            _ArticoloCodiciCassa.AddItem(objArtCodiceCassa)
        Else
            _ArticoloCodiciCassa.UpdItem(objArtCodiceCassa)
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Upserts a scale code for a scale bank. The key is the code in field 6 together with the bank
    ''' resolved from field 4, which must parse as a Byte (0–255). The record must reach index 28,
    ''' and the article and till-code links are re-resolved on every import.
    ''' </summary>
    Friend Sub ImportCodArtBilancia(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record codice bilancia: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objArtCodiceBilancia As Sydadex.Anag.Articoli.ArtCodiciBilancia.ArtCodiceBilancia
        objArtCodiceBilancia = New Sydadex.Anag.Articoli.ArtCodiciBilancia.ArtCodiceBilancia
        objArtCodiceBilancia.SetDefault()
        objArtCodiceBilancia.Codice = arrFields(6).Trim
        objArtCodiceBilancia.IDBancoBilancia = _BanchiBilancia.GetItemID(Byte.Parse(arrFields(4).Trim), False)
        objArtCodiceBilancia.ID = _ArticoloCodiciBilancia.GetItemID(objArtCodiceBilancia.Codice,
                                                                    objArtCodiceBilancia.IDBancoBilancia)
        If objArtCodiceBilancia.ID <> -1 Then objArtCodiceBilancia = _ArticoloCodiciBilancia.GetItem(objArtCodiceBilancia.ID)
        objArtCodiceBilancia.IDArt = _Articoli.GetItemID(arrFields(1).Trim)
        objArtCodiceBilancia.IDArtCodCassa = _ArticoloCodiciCassa.GetItemID(arrFields(2).Trim)
        objArtCodiceBilancia.Stato = CType(Short.Parse(arrFields(3).Trim), Sydadex.Base.Enumerati.ArtCodiceBilancia_Stato)
        objArtCodiceBilancia.Tipo = CType(Short.Parse(arrFields(5).Trim), Sydadex.Base.Enumerati.ArtCodiceBilancia_Tipo)
        ' Key code, price, discount, shelf-life days, layout and tare are each optional: an empty
        ' field keeps the stored or default value.
        If Not String.IsNullOrEmpty(arrFields(7).Trim) Then objArtCodiceBilancia.CodTasto = Short.Parse(arrFields(7).Trim)
        objArtCodiceBilancia.Descrizione = arrFields(8).Trim
        If Not String.IsNullOrEmpty(arrFields(9)) Then objArtCodiceBilancia.Prezzo = CDec(arrFields(9)) / Decimal.Parse("100")
        If Not String.IsNullOrEmpty(arrFields(10)) Then objArtCodiceBilancia.ScontoVal = CDec(arrFields(10)) / Decimal.Parse("100")
        If Not String.IsNullOrEmpty(arrFields(11)) Then objArtCodiceBilancia.GGConservazione = Short.Parse(arrFields(11).Trim)
        If Not String.IsNullOrEmpty(arrFields(12)) Then objArtCodiceBilancia.CodLayout = Short.Parse(arrFields(12).Trim)
        ' Tare has four implied decimals, so '1500' becomes 0.15.
        If Not String.IsNullOrEmpty(arrFields(13)) Then objArtCodiceBilancia.Tara = Decimal.Parse(arrFields(13).Trim) / Decimal.Parse("10000")

        objArtCodiceBilancia.Etichetta1 = arrFields(14).Trim
        objArtCodiceBilancia.Etichetta2 = arrFields(15).Trim
        objArtCodiceBilancia.Etichetta3 = arrFields(16).Trim
        objArtCodiceBilancia.Etichetta4 = arrFields(17).Trim
        objArtCodiceBilancia.Etichetta5 = arrFields(18).Trim
        objArtCodiceBilancia.Etichetta6 = arrFields(19).Trim
        objArtCodiceBilancia.Etichetta7 = arrFields(20).Trim
        objArtCodiceBilancia.Etichetta8 = arrFields(21).Trim
        objArtCodiceBilancia.Etichetta9 = arrFields(22).Trim
        objArtCodiceBilancia.Etichetta10 = arrFields(23).Trim

        ' Traceability is True only for exactly '1'. The label lines and the variety, origin,
        ' category and size texts are stored trimmed, as sent.
        objArtCodiceBilancia.FLTracciabilita = (arrFields(24).Trim.Equals("1"))
        objArtCodiceBilancia.Varieta = arrFields(25).Trim
        objArtCodiceBilancia.Origine = arrFields(26).Trim
        objArtCodiceBilancia.Categoria = arrFields(27).Trim
        objArtCodiceBilancia.Calibro = arrFields(28).Trim

        If objArtCodiceBilancia.ID = -1 Then
            _ArticoloCodiciBilancia.AddItem(objArtCodiceBilancia)
        Else
            _ArticoloCodiciBilancia.UpdItem(objArtCodiceBilancia)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportDiBaVend(ByVal Record As String)

        ' Upserts one component row of an article's sales bill of materials. Field 1 is the parent
        ' article, field 2 the component article, field 3 the row number, field 4 the unit symbol
        ' and field 5 the quantity.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Di.Ba.Vendita: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objDiBaVenditaComp As Sydadex.Anag.Articoli.ArtDiBaVend.Componente
        objDiBaVenditaComp = New Sydadex.Anag.Articoli.ArtDiBaVend.Componente
        objDiBaVenditaComp.SetDefault()
        objDiBaVenditaComp.NumRiga = Integer.Parse(arrFields(3).Trim)
        ' The stored row is found by row number alone. Parent and component codes are then
        ' reassigned from the record, whichever article the row held before.
        objDiBaVenditaComp.ID = _ArticoloDistinaBaseVendita.GetItemID(objDiBaVenditaComp.NumRiga)
        If objDiBaVenditaComp.ID <> -1 Then objDiBaVenditaComp = _ArticoloDistinaBaseVendita.GetItem(objDiBaVenditaComp.ID)
        objDiBaVenditaComp.IDArt = _Articoli.GetItemID(arrFields(1).Trim)
        objDiBaVenditaComp.IDArtComponente = _Articoli.GetItemID(arrFields(2).Trim)
        objDiBaVenditaComp.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla(arrFields(4).Trim)
        ' Quantity has four implied decimals, so '25000' becomes 2.5.
        objDiBaVenditaComp.Quantita = Decimal.Parse(arrFields(5).Trim) / Decimal.Parse("10000")

        If objDiBaVenditaComp.ID = -1 Then
            _ArticoloDistinaBaseVendita.AddItem(objDiBaVenditaComp)
        Else
            _ArticoloDistinaBaseVendita.UpdItem(objDiBaVenditaComp)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportLayoutEtichetta(ByVal Record As String)

        ' Upserts a label layout keyed by its code in field 2. Field 1 is converted to the layout
        ' type through CType, so it must be numeric text. Description and file name are stored in
        ' upper case, and the default flag is True only for '1'.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Layout Etichetta: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objLayoutEtichetta As Sydadex.Anag.LayoutEtichette.LayoutEtichetta
        objLayoutEtichetta = New Sydadex.Anag.LayoutEtichette.LayoutEtichetta
        objLayoutEtichetta.SetDefault()
        objLayoutEtichetta.Tipo = CType(arrFields(1).Trim, Sydadex.Anag.LayoutEtichette.TipoLayout)
        objLayoutEtichetta.Codice = arrFields(2).Trim
        objLayoutEtichetta.ID = _LayoutEtichette.GetItemID(objLayoutEtichetta.Codice)
        If objLayoutEtichetta.ID <> -1 Then objLayoutEtichetta = _LayoutEtichette.GetItem(objLayoutEtichetta.ID)
        objLayoutEtichetta.Descrizione = arrFields(3).ToUpper.Trim
        objLayoutEtichetta.FileLayout = arrFields(4).ToUpper.Trim
        objLayoutEtichetta.Default = arrFields(5).Equals("1")

        If objLayoutEtichetta.ID = -1 Then
            _LayoutEtichette.AddItem(objLayoutEtichetta)
        Else
            _LayoutEtichette.UpdItem(objLayoutEtichetta)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportArtHoReCa(ByVal Record As String)

        ' Writes the HoReCa settings of an article at a store (field 2), then clears its
        ' composed-article components.
        Dim arrFields() As String = Record.Split("|")

        ' The key is (store, article): the article code comes from field 1 and the store code from
        ' field 2, and either may resolve to -1.
        Dim objArtPVHoReCa As Sydadex.Anag.Articoli.ArtPVHoReCa.ArtHoReCa
        objArtPVHoReCa = New Sydadex.Anag.Articoli.ArtPVHoReCa.ArtHoReCa
        objArtPVHoReCa.SetDefault()
        objArtPVHoReCa.IDArt = _Articoli.GetItemID(arrFields(1).Trim)
        objArtPVHoReCa.IDPV = _PuntiVendita.GetItemID(arrFields(2).Trim)
        objArtPVHoReCa.ID = _ArtPVHoReCa.GetItemID(objArtPVHoReCa.IDPV, objArtPVHoReCa.IDArt)
        If objArtPVHoReCa.ID <> -1 Then objArtPVHoReCa = _ArtPVHoReCa.GetItem(objArtPVHoReCa.ID)
        objArtPVHoReCa.Attivo = arrFields(3).Equals("1")
        objArtPVHoReCa.AbilitaGestGiacenze = arrFields(4).Equals("1")
        objArtPVHoReCa.TastoColoriPersonalizzati = arrFields(5).Equals("1")
        ' Colours are parsed as Integer, and the three favourites flags are True only for '1'.
        objArtPVHoReCa.TastoColoreSfondo = Integer.Parse(arrFields(6))
        objArtPVHoReCa.TastoColoreCarattere = Integer.Parse(arrFields(7))
        objArtPVHoReCa.PreferitiBAR = arrFields(8).Equals("1")
        objArtPVHoReCa.PreferitiTavoli = arrFields(9).Equals("1")
        objArtPVHoReCa.PreferitiPalmari = arrFields(10).Equals("1")
        ' Two preparation centres are resolved for the same store, from fields 11 and 12.
        objArtPVHoReCa.IDHoReCaCentroPrep = _HoReCaCentriPreparazione.GetItemID(objArtPVHoReCa.IDPV, arrFields(11), Nothing, True)
        objArtPVHoReCa.IDHoReCaCentroPrep2 = _HoReCaCentriPreparazione.GetItemID(objArtPVHoReCa.IDPV, arrFields(12), Nothing, True)
        Dim intIDRepartoCassa As Integer
        ' The HoReCa department needs a numeric cash-department code in field 13 other than -1.
        ' With '7', the department is looked up from the store, the code in field 14 and cash
        ' department 7. With '', 'x' or '-1', -1 is stored.
        If Integer.TryParse(arrFields(13), intIDRepartoCassa) AndAlso intIDRepartoCassa <> -1 Then
            objArtPVHoReCa.IDHoReCaReparto = _HoReCaReparti.GetItemID(objArtPVHoReCa.IDPV, arrFields(14), _RepartiCassa.GetItemID(intIDRepartoCassa, True), True)
        Else
            objArtPVHoReCa.IDHoReCaReparto = -1
        End If
        ' The price-calculation type and the maximum number of flavours are required; field 16
        ' must fit a Byte (0–255).
        objArtPVHoReCa.CodTipoCalcoloPrezzoArtCombinazione = CType(Short.Parse(arrFields(15)), Sydadex.Anag.Articoli.ArtPVHoReCa.TipoCalcoloPrzArtCombinazione)
        objArtPVHoReCa.MaxGustiArtCombinazione = Byte.Parse(arrFields(16))

        If objArtPVHoReCa.ID = -1 Then _ArtPVHoReCa.AddItem(objArtPVHoReCa) Else _ArtPVHoReCa.UpdItem(objArtPVHoReCa)
        ' Clearing runs on every import, after the save. Components must therefore come after
        ' their article's HoReCa record, and an article re-sent without component records ends up
        ' with none.
        _ArtPVHoReCaArtComposto.ClearAllRows(objArtPVHoReCa.IDPV, objArtPVHoReCa.IDArt)

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportArtHoReCaArtComposto(ByVal Record As String)

        ' Adds one component of a composed HoReCa article. Rows are only added here, so re-sending
        ' them depends on ImportArtHoReCa having cleared the article's rows first.
        Dim arrFields() As String = Record.Split("|")

        Dim objArtPVHoReCaArtComposto As Sydadex.Anag.Articoli.ArtPVHoReCaArtComposto.ArtHoReCaArtComposto
        objArtPVHoReCaArtComposto = New Sydadex.Anag.Articoli.ArtPVHoReCaArtComposto.ArtHoReCaArtComposto
        objArtPVHoReCaArtComposto.SetDefault()
        objArtPVHoReCaArtComposto.IDArt = _Articoli.GetItemID(arrFields(1).Trim)
        objArtPVHoReCaArtComposto.IDPV = _PuntiVendita.GetItemID(arrFields(2).Trim)
        objArtPVHoReCaArtComposto.CodSottoMenu = Byte.Parse(arrFields(3))
        objArtPVHoReCaArtComposto.NumRiga = Integer.Parse(arrFields(4))
        objArtPVHoReCaArtComposto.CodTipoEntitaAnag = CType(Short.Parse(arrFields(5)), Sydadex.Anag.Articoli.ArtPVHoReCaArtComposto.TipoEntitaAnag)
        ' Field 6 is always resolved as an article code, whatever entity type field 5 carries, and
        ' it is not trimmed.
        objArtPVHoReCaArtComposto.IDEntitaAnag = _Articoli.GetItemID(arrFields(6))
        ' An unknown component code creates a placeholder article with the default VAT, unit and
        ' cash department and a pack quantity of 1. The untrimmed field 6 becomes its code.
        If objArtPVHoReCaArtComposto.IDEntitaAnag = -1 Then
            Dim objArt As Sydadex.Anag.Articoli.Articoli.Articolo
            objArt = New Sydadex.Anag.Articoli.Articoli.Articolo
            objArt.SetDefault()
            objArt.Codice = arrFields(6)
            objArt.Descrizione = $"Componente Art. Ho.Re.Ca. Composto {arrFields(1).Trim}"
            ' The description prefix alone is 35 characters, so this branch is always taken and
            ' the short description is always 'Componente Art. Ho.Re.Ca.' (the first 25).
            If objArt.Descrizione.Length > 25 Then
                objArt.DescrBreve = objArt.Descrizione.Substring(0, 25)
            Else
                objArt.DescrBreve = objArt.Descrizione
            End If
            objArt.IDAliquotaIVA = _AliquoteIVA.GetDefaultItemID()
            objArt.IDUnitaMisuraConf = _UnitaMisura.GetDefaultItemID
            objArt.QtaConf = 1
            objArt.IDRepartoCassa = _intIDRepartoCassaDefault
            _Articoli.AddItem(objArt)
            ' The component then points at the ID left on the new article by AddItem.
            objArtPVHoReCaArtComposto.IDEntitaAnag = objArt.ID
        End If

        ' For a component row the sub-menu code in field 3 must fit a Byte, and the row number in
        ' field 4 must be an Integer.
        _ArtPVHoReCaArtComposto.AddItem(objArtPVHoReCaArtComposto)

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportHoReCaCentroPrep(ByVal Record As String)

        ' Upserts a preparation centre keyed by (store, code). Field 1 is the code, field 2 the
        ' store code (not trimmed) and field 3 the description, stored in upper case.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Ho.Re.Ca. Centro Preparazione: '{0}'", Record))

        Dim arrFields() As String
        Dim objHoReCaCentroPreparazione As Sydadex.Anag.HoReCaCentriPrep.HoReCaCentroPrep

        arrFields = Record.Split("|")

        objHoReCaCentroPreparazione = New Sydadex.Anag.HoReCaCentriPrep.HoReCaCentroPrep
        objHoReCaCentroPreparazione.SetDefault()

        objHoReCaCentroPreparazione.Codice = arrFields(1).Trim
        objHoReCaCentroPreparazione.IDPV = _PuntiVendita.GetItemID(arrFields(2))
        objHoReCaCentroPreparazione.ID = _HoReCaCentriPreparazione.GetItemID(objHoReCaCentroPreparazione.IDPV,
                                                                             objHoReCaCentroPreparazione.Codice,
                                                                             Nothing,
                                                                             False)
        If objHoReCaCentroPreparazione.ID <> -1 Then objHoReCaCentroPreparazione = _HoReCaCentriPreparazione.GetItem(objHoReCaCentroPreparazione.ID)
        objHoReCaCentroPreparazione.Descrizione = arrFields(3).ToUpper.Trim

        If objHoReCaCentroPreparazione.ID = -1 Then
            _HoReCaCentriPreparazione.AddItem(objHoReCaCentroPreparazione)
        Else
            _HoReCaCentriPreparazione.UpdItem(objHoReCaCentroPreparazione)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a HoReCa department keyed by (store, code), linked to the cash department whose
    ''' numeric code is in field 3. The flags are True only for '1', the button size is an enum
    ''' code, and the font size must fit a Byte.
    ''' </summary>
    Friend Sub ImportHoReCaRep(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Ho.Re.Ca. Reparto: '{0}'", Record))

        Dim arrFields() As String
        Dim objHoReCaReparto As Sydadex.Anag.HoReCaReparti.HoReCaReparto

        arrFields = Record.Split("|")

        objHoReCaReparto = New Sydadex.Anag.HoReCaReparti.HoReCaReparto
        objHoReCaReparto.SetDefault()

        objHoReCaReparto.Codice = arrFields(1).Trim
        objHoReCaReparto.IDPV = _PuntiVendita.GetItemID(arrFields(2))
        objHoReCaReparto.ID = _HoReCaReparti.GetItemID(objHoReCaReparto.IDPV, objHoReCaReparto.Codice)
        If objHoReCaReparto.ID <> -1 Then objHoReCaReparto = _HoReCaReparti.GetItem(objHoReCaReparto.ID)
        objHoReCaReparto.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(arrFields(3)), True)
        objHoReCaReparto.Descrizione = arrFields(4).ToUpper.Trim
        objHoReCaReparto.Lotterie = arrFields(5).Equals("1")
        objHoReCaReparto.Banco = arrFields(6).Equals("1")
        objHoReCaReparto.Tavoli = arrFields(7).Equals("1")
        objHoReCaReparto.ProfiloTerm1 = arrFields(8).Equals("1")
        objHoReCaReparto.ProfiloTerm2 = arrFields(9).Equals("1")
        objHoReCaReparto.ProfiloTerm3 = arrFields(10).Equals("1")
        objHoReCaReparto.TastoCodDimensione = CType(Short.Parse(arrFields(11)), Sydadex.Anag.HoReCaReparti.DimensioneTasto)
        objHoReCaReparto.TastoColoreSfondo = Integer.Parse(arrFields(12))
        objHoReCaReparto.TastoColoreCarattere = Integer.Parse(arrFields(13))
        objHoReCaReparto.TastoFontFLPredefinito = arrFields(14).Equals("1")
        objHoReCaReparto.TastoFontSize = Byte.Parse(arrFields(15))
        objHoReCaReparto.TastoFontName = arrFields(16).Trim
        objHoReCaReparto.TastoFontFLGrassetto = arrFields(17).Equals("1")
        ' Sales and pouring VAT: an empty rate field (19 or 21) uses the default VAT ID. Otherwise
        ' the rate with two implied decimals and the code in field 18 or 20 identify the VAT ID,
        ' so '10' gives 0.10.
        objHoReCaReparto.IDAliquotaIVAVendita = If(String.IsNullOrEmpty(arrFields(19)), _intIDAliquotaIVADefault, _AliquoteIVA.GetItemID(Decimal.Parse(arrFields(19)) / Decimal.Parse("100"), arrFields(18).Trim, True))
        objHoReCaReparto.IDAliquotaIVAMescita = If(String.IsNullOrEmpty(arrFields(21)), _intIDAliquotaIVADefault, _AliquoteIVA.GetItemID(Decimal.Parse(arrFields(21)) / Decimal.Parse("100"), arrFields(20).Trim, True))

        If objHoReCaReparto.ID = -1 Then
            _HoReCaReparti.AddItem(objHoReCaReparto)
        Else
            _HoReCaReparti.UpdItem(objHoReCaReparto)
        End If

    End Sub

    ''' <summary>
    ''' Upserts an offer header keyed by the code in field 1 and ties it to the price cluster and
    ''' store passed in. Dates in fields 6–7 must be yyyyMMdd. On update the details are set to
    ''' Sospesa after the save, and the OffertaDettaglio records that follow restore the state of
    ''' the details they re-send.
    ''' </summary>
    Friend Sub ImportOffTestata(ByVal Record As String, ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Offerta Testata: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objOffTestata As Sydadex.Offerte.OfferteTestata.OffertaTestata
        objOffTestata = New Sydadex.Offerte.OfferteTestata.OffertaTestata
        objOffTestata.SetDefault()

        'Decodifica chiave di riconoscimento e info base
        objOffTestata.Codice = arrFields(1).ToString.Trim
        objOffTestata.ID = _OfferteTestata.GetItemID(objOffTestata.Codice)
        If objOffTestata.ID <> -1 Then objOffTestata = _OfferteTestata.GetItem(objOffTestata.ID)
        objOffTestata.IDClusterPrezzi = IDClusterPrezzi
        ' The store is added to the activation list. For an existing offer it is added to the list
        ' loaded with the offer, not to a fresh one.
        objOffTestata.IDPVAttivazione.Add(IDPV)
        objOffTestata.CodStato = CType(Short.Parse(arrFields(2).Trim), Sydadex.Base.Enumerati.OffertaTestata_Stato)
        objOffTestata.Descrizione = arrFields(3).Trim
        ' An empty description becomes 'Offerta' followed by the code, such as 'Offerta 123'.
        If String.IsNullOrEmpty(objOffTestata.Descrizione) Then objOffTestata.Descrizione = $"Offerta {objOffTestata.Codice}"
        objOffTestata.IDCategoriaTessFid = _CategorieTessFid.GetItemID(arrFields(4).Trim)
        objOffTestata.IDRaccoltaFid = _RaccolteFidelity.GetItemID(arrFields(5).Trim, True)
        ' ParseExact with InvariantCulture accepts only eight digits, such as '20240131'; empty
        ' text throws.
        objOffTestata.DataInizio = Date.ParseExact(arrFields(6), "yyyyMMdd", CultureInfo.InvariantCulture)
        objOffTestata.DataFine = Date.ParseExact(arrFields(7), "yyyyMMdd", CultureInfo.InvariantCulture)
        objOffTestata.CodGGAttivazione = CType(CType(Short.Parse(arrFields(8).Trim), Short), Sydadex.Base.Enumerati.GiorniSettimana)
        objOffTestata.IDTipoOfferta = _TipiOfferta.GetItemID(arrFields(9).Trim)
        objOffTestata.IDPromo = _Promozioni.GetItemID(arrFields(10).Trim)

        If objOffTestata.ID = -1 Then
            _OfferteTestata.AddItem(objOffTestata)
        Else
            _OfferteTestata.UpdItem(objOffTestata)
            'Tutti i record figli in stato non Eliminato, 
            'ma non riproposti dal flusso in import, vengono forzati a Sospeso
            _OfferteDettaglio.SetStato(objOffTestata.ID, Base.Enumerati.OffertaDettaglio_CodStato.Sospesa)
        End If

    End Sub

    ''' <summary>
    ''' Upserts an offer detail. Its header must already exist, because the header is looked up by
    ''' the code in field 1 and the detail is keyed by (header ID, entity type, entity ID).
    ''' </summary>
    Friend Sub ImportOffDettaglio(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Offerta Dettaglio: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objOffDettaglio As Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio
        objOffDettaglio = New Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio
        objOffDettaglio.SetDefault()
        objOffDettaglio.IDOffertaTestata = _OfferteTestata.GetItemID(arrFields(1).ToString.Trim)

        objOffDettaglio.CodTipoEntitaAnag = CType(Short.Parse(arrFields(4).ToString.Trim), Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag)
        ' The entity type decides which collection resolves field 5: articles; article groups for
        ' type Categoria; or numeric cash-department codes. Any other type leaves IDEntitaAnag at
        ' its SetDefault value.
        Select Case objOffDettaglio.CodTipoEntitaAnag
            Case Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo
                objOffDettaglio.IDEntitaAnag = _Articoli.GetItemID(arrFields(5).ToString.Trim)
            Case Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Categoria
                objOffDettaglio.IDEntitaAnag = _GruppiArticoli.GetItemID(arrFields(5).ToString.Trim)
            Case Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.RepartoCassa
                objOffDettaglio.IDEntitaAnag = _RepartiCassa.GetItemID(Integer.Parse(arrFields(5).ToString.Trim), True)
        End Select

        objOffDettaglio.ID = _OfferteDettaglio.GetItemID(objOffDettaglio.IDOffertaTestata,
                                                         objOffDettaglio.CodTipoEntitaAnag,
                                                         objOffDettaglio.IDEntitaAnag)
        If objOffDettaglio.ID <> -1 Then objOffDettaglio = _OfferteDettaglio.GetItem(objOffDettaglio.ID)

        objOffDettaglio.CodTipo = CType(Short.Parse(arrFields(2).Trim), Sydadex.Base.Enumerati.OffertaDettaglio_Tipo)
        ' The state from the record overrides the Sospesa that ImportOffTestata sets on update.
        objOffDettaglio.CodStato = CType(Short.Parse(arrFields(3).Trim), Sydadex.Base.Enumerati.OffertaDettaglio_CodStato)
        objOffDettaglio.DataInizio = Date.ParseExact(arrFields(6).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
        objOffDettaglio.DataFine = Date.ParseExact(arrFields(7).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
        ' The offer price uses InvariantCulture with NumberStyles.Any, so '1250' and '1,250' both
        ' become 12.50. The amounts that follow use Decimal.Parse in the current culture, all with
        ' two implied decimals.
        objOffDettaglio.PrezzoVend = Decimal.Parse(arrFields(8).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objOffDettaglio.CodTipoValAtt = CType(Short.Parse(arrFields(9).Trim), Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoValoreAttivazione)
        objOffDettaglio.ValAtt = Decimal.Parse(arrFields(10).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValAttStep = Decimal.Parse(arrFields(11).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValRicompensa = Decimal.Parse(arrFields(12).Trim) / Decimal.Parse("100")
        objOffDettaglio.SogliaAtt = Decimal.Parse(arrFields(13).Trim) / Decimal.Parse("100")
        objOffDettaglio.SogliaSubtotale = Decimal.Parse(arrFields(14).Trim) / Decimal.Parse("100")
        If Not String.IsNullOrEmpty(arrFields(15).Trim) Then objOffDettaglio.Descrizione = arrFields(15).Trim
        ' An empty MIX code becomes 0; otherwise it is parsed as Short.
        If String.IsNullOrEmpty(arrFields(16).Trim) Then objOffDettaglio.CodiceMIX = 0 Else objOffDettaglio.CodiceMIX = Short.Parse(arrFields(16).Trim)

        ' Tiers 2 to 4 (activation value and reward) are required; an empty field makes
        ' Decimal.Parse throw.
        objOffDettaglio.ValAtt2 = Decimal.Parse(arrFields(17).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValRicompensa2 = Decimal.Parse(arrFields(18).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValAtt3 = Decimal.Parse(arrFields(19).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValRicompensa3 = Decimal.Parse(arrFields(20).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValAtt4 = Decimal.Parse(arrFields(21).Trim) / Decimal.Parse("100")
        objOffDettaglio.ValRicompensa4 = Decimal.Parse(arrFields(22).Trim) / Decimal.Parse("100")

        ' The four trailing flags are optional by length. When missing, they keep the stored or
        ' default value; when present, only '1' gives True.
        If arrFields.GetUpperBound(0) >= 23 Then objOffDettaglio.CalcolaValOffSuNetto = arrFields(23).Equals("1")
        If arrFields.GetUpperBound(0) >= 24 Then objOffDettaglio.EscludiArtConSconto = arrFields(24).Equals("1")
        If arrFields.GetUpperBound(0) >= 25 Then objOffDettaglio.EscludiRepCassaConSconto = arrFields(25).Equals("1")
        If arrFields.GetUpperBound(0) >= 26 Then objOffDettaglio.EscludiArtNonScontabili = arrFields(26).Equals("1")

        If objOffDettaglio.ID = -1 Then
            _OfferteDettaglio.AddItem(objOffDettaglio)
        Else
            _OfferteDettaglio.UpdItem(objOffDettaglio)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a coupon keyed by the code in field 1 and sets its activation stores to the single
    ''' store passed in. The record must reach index 38. Times in fields 17–18 and 30–31 are HHmm,
    ''' and dates are yyyyMMdd.
    ''' </summary>
    Friend Sub ImportCoupon(ByVal Record As String, ByVal IDPV As Integer)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Coupon: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCoupon As Sydadex.Offerte.Coupons.Coupon
        objCoupon = New Sydadex.Offerte.Coupons.Coupon
        objCoupon.SetDefault()

        'Decodifica chiave di riconoscimento e info base
        objCoupon.Codice = arrFields(1).ToString.Trim
        objCoupon.ID = _Coupons.GetItemID(objCoupon.Codice)
        If objCoupon.ID <> -1 Then objCoupon = _Coupons.GetItem(objCoupon.ID)
        objCoupon.CodTipo = CType(Short.Parse(arrFields(2).Trim), Sydadex.Base.Enumerati.Coupon_Tipo)
        objCoupon.CodStato = CType(Short.Parse(arrFields(3).Trim), Sydadex.Base.Enumerati.OffertaTestata_Stato)
        objCoupon.Descrizione = arrFields(4).Trim
        objCoupon.DescrBreve = arrFields(5).Trim
        ' Unlike offers, the activation list is replaced, not appended: it becomes a one-element
        ' array holding the store ID as text.
        objCoupon.IDPVAttivazione = New String() {IDPV.ToString}
        objCoupon.Emissione_PrioritaCasse = Short.Parse(arrFields(6).Trim)
        objCoupon.Emissione_GGValidita = Short.Parse(arrFields(7).Trim)
        objCoupon.Emissione_MaxScatti = Short.Parse(arrFields(8).Trim)
        ' Amounts use InvariantCulture with NumberStyles.Any and two implied decimals, so '5000'
        ' becomes 50.00.
        objCoupon.Emissione_MaxVal = Decimal.Parse(arrFields(9).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objCoupon.Emissione_NumStampare = Short.Parse(arrFields(10).Trim)
        objCoupon.Emissione_FLAccorpaScatti = arrFields(11).Equals("1")
        objCoupon.Emissione_FLSoloPLUScontSubTot = arrFields(12).Equals("1")
        objCoupon.Emissione_FLAbilita = arrFields(13).Equals("1")
        objCoupon.Emissione_GGSettimana = CType(CType(Short.Parse(arrFields(14).Trim), Short), Sydadex.Base.Enumerati.GiorniSettimana)
        objCoupon.Emissione_DataInizio = Date.ParseExact(arrFields(15), "yyyyMMdd", CultureInfo.InvariantCulture)
        objCoupon.Emissione_DataFine = Date.ParseExact(arrFields(16), "yyyyMMdd", CultureInfo.InvariantCulture)
        ' Only the time part is kept, so '0830' becomes 08:30:00.
        objCoupon.Emissione_OraInizio = Date.ParseExact(arrFields(17), "HHmm", CultureInfo.InvariantCulture).TimeOfDay
        objCoupon.Emissione_OraFine = Date.ParseExact(arrFields(18), "HHmm", CultureInfo.InvariantCulture).TimeOfDay
        objCoupon.Emissione_NumArtScontrino = Short.Parse(arrFields(19).Trim)
        objCoupon.Emissione_FLEscludiArtConSconto = arrFields(20).Equals("1")
        objCoupon.Emissione_FLEscludiRepCassaConSconto = arrFields(21).Equals("1")
        objCoupon.Redenzione_MaxScatti = Short.Parse(arrFields(22).Trim)
        objCoupon.Redenzione_MaxVal = Decimal.Parse(arrFields(23).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objCoupon.Redenzione_MinVal = Decimal.Parse(arrFields(24).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objCoupon.Redenzione_FLSoloPLUScontSubTot = arrFields(25).Equals("1")
        objCoupon.Redenzione_FLAbilita = arrFields(26).Equals("1")
        objCoupon.Redenzione_GGSettimana = CType(Short.Parse(arrFields(27).Trim), Sydadex.Base.Enumerati.GiorniSettimana)
        objCoupon.Redenzione_DataInizio = Date.ParseExact(arrFields(28), "yyyyMMdd", CultureInfo.InvariantCulture)
        objCoupon.Redenzione_DataFine = Date.ParseExact(arrFields(29), "yyyyMMdd", CultureInfo.InvariantCulture)
        objCoupon.Redenzione_OraInizio = Date.ParseExact(arrFields(30), "HHmm", CultureInfo.InvariantCulture).TimeOfDay
        objCoupon.Redenzione_OraFine = Date.ParseExact(arrFields(31), "HHmm", CultureInfo.InvariantCulture).TimeOfDay
        objCoupon.Redenzione_CodTipo = CType(Short.Parse(arrFields(32).Trim), Sydadex.Base.Enumerati.Coupon_RedenzioneTipo)
        objCoupon.Redenzione_CodRifContabCassa = Short.Parse(arrFields(33).Trim)
        objCoupon.Redenzione_FLEscludiArtConSconto = arrFields(34).Equals("1")
        objCoupon.Redenzione_FLEscludiRepCassaConSconto = arrFields(35).Equals("1")
        objCoupon.Beneficio_CodTipoImportoCalcolo = CType(Short.Parse(arrFields(36).Trim), Sydadex.Base.Enumerati.Coupon_Beneficio_CodTipoImportoCalcolo)
        objCoupon.Beneficio_CodTipoCalcolo = CType(Short.Parse(arrFields(37).Trim), Sydadex.Base.Enumerati.Coupon_Beneficio_CodTipoCalcolo)
        objCoupon.Nota = arrFields(38).Trim

        If objCoupon.ID = -1 Then
            _Coupons.AddItem(objCoupon)
        Else
            _Coupons.UpdItem(objCoupon)
            ' On update, each child list (thresholds, messages, benefit values, articles,
            ' departments, card categories) is cleared, and the child records that follow rebuild
            ' it with AddItem. A new coupon has nothing to clear.
            _CouponSoglieSpesa.ClearAll(objCoupon.ID)
            _CouponMsgScontrino.ClearAll(objCoupon.ID)
            _CouponValoriBeneficio.ClearAll(objCoupon.ID)
            _CouponArts.ClearAll(objCoupon.ID)
            _CouponRepsCassa.ClearAll(objCoupon.ID)
            _CouponCatTessFid.ClearAll(objCoupon.ID)
        End If

    End Sub

    ''' <summary>
    ''' Adds one receipt-message line to the coupon found by code. Lines are only added, so
    ''' re-sending depends on ImportCoupon having cleared them.
    ''' </summary>
    Friend Sub ImportCouponMsgScontrino(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record CouponMsgScontrino: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCouponMsgScontrino As Sydadex.Offerte.CouponMsgScontrino.CouponMsgScontrinoItem
        objCouponMsgScontrino = New Sydadex.Offerte.CouponMsgScontrino.CouponMsgScontrinoItem
        objCouponMsgScontrino.SetDefault()
        objCouponMsgScontrino.IDCoupon = _Coupons.GetItemID(arrFields(1).Trim)
        objCouponMsgScontrino.NumRiga = Short.Parse(arrFields(2).Trim)
        objCouponMsgScontrino.Testo = arrFields(3).Trim
        objCouponMsgScontrino.CodStile = CType(Short.Parse(arrFields(4).Trim), Sydadex.Base.Enumerati.CouponMsgScontrino_Stile)
        objCouponMsgScontrino.CodAllinea = CType(Short.Parse(arrFields(5).Trim), Sydadex.Base.Enumerati.CouponMsgScontrino_Allinea)

        _CouponMsgScontrino.AddItem(objCouponMsgScontrino)

    End Sub

    ''' <summary>
    ''' Adds one spending threshold to the coupon found by code. The value has two implied decimals
    ''' ('5000' gives 50.00), and 'mandatory' is True only for '1'.
    ''' </summary>
    Friend Sub ImportCouponSogliaSpesa(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record CouponSogliaSpesa: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCouponSogliaSpesa As Sydadex.Offerte.CouponSoglieSpesa.CouponSogliaSpesa
        objCouponSogliaSpesa = New Sydadex.Offerte.CouponSoglieSpesa.CouponSogliaSpesa
        objCouponSogliaSpesa.SetDefault()
        objCouponSogliaSpesa.IDCoupon = _Coupons.GetItemID(arrFields(1).Trim)
        objCouponSogliaSpesa.CodTipo = CType(Short.Parse(arrFields(2).Trim), Sydadex.Base.Enumerati.CouponSogliaSpesa_Tipo)
        objCouponSogliaSpesa.NumRiga = Short.Parse(arrFields(3).Trim)
        objCouponSogliaSpesa.Valore = Decimal.Parse(arrFields(4).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objCouponSogliaSpesa.Obbligatorio = arrFields(5).Equals("1")

        _CouponSoglieSpesa.AddItem(objCouponSogliaSpesa)

    End Sub

    ''' <summary>
    ''' Adds one benefit value, with two implied decimals, to the coupon found by code, numbered by
    ''' the row in field 2.
    ''' </summary>
    Friend Sub ImportCouponValBeneficio(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record CouponValBeneficio: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCouponValBeneficio As Sydadex.Offerte.CouponValoriBeneficio.CouponValoreBeneficio
        objCouponValBeneficio = New Sydadex.Offerte.CouponValoriBeneficio.CouponValoreBeneficio
        objCouponValBeneficio.SetDefault()
        objCouponValBeneficio.IDCoupon = _Coupons.GetItemID(arrFields(1).Trim)
        objCouponValBeneficio.NumRiga = Short.Parse(arrFields(2).Trim)
        objCouponValBeneficio.Valore = Decimal.Parse(arrFields(3).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")

        _CouponValoriBeneficio.AddItem(objCouponValBeneficio)

    End Sub

    ''' <summary>
    ''' Adds one article condition to the coupon. The article is resolved from field 3, and an
    ''' unknown code gives -1.
    ''' </summary>
    Friend Sub ImportCouponArt(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record CouponArt: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCouponArt As Sydadex.Offerte.CouponArts.CouponArt
        objCouponArt = New Sydadex.Offerte.CouponArts.CouponArt
        objCouponArt.SetDefault()
        objCouponArt.IDCoupon = _Coupons.GetItemID(arrFields(1).Trim)
        objCouponArt.CodTipo = CType(Short.Parse(arrFields(2).Trim), Sydadex.Base.Enumerati.CouponArt_Tipo)
        objCouponArt.IDArt = _Articoli.GetItemID(arrFields(3).Trim)
        objCouponArt.NumRiga = Short.Parse(arrFields(4).Trim)
        ' Integer.Parse with NumberStyles.Any and InvariantCulture accepts a thousands separator,
        ' so '1,000' gives 1000. The value threshold that follows has two implied decimals.
        objCouponArt.SogliaQta = Integer.Parse(arrFields(5).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
        objCouponArt.SogliaVal = Decimal.Parse(arrFields(6).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objCouponArt.Obbligatorio = arrFields(7).Equals("1")

        _CouponArts.AddItem(objCouponArt)

    End Sub

    ''' <summary>
    ''' Adds one cash-department condition to the coupon, with the same threshold rules as article
    ''' conditions.
    ''' </summary>
    Friend Sub ImportCouponRepCassa(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record CouponRepCassa: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCouponRepCassa As Sydadex.Offerte.CouponRepsCassa.CouponRepCassa
        objCouponRepCassa = New Sydadex.Offerte.CouponRepsCassa.CouponRepCassa
        objCouponRepCassa.SetDefault()
        objCouponRepCassa.IDCoupon = _Coupons.GetItemID(arrFields(1).Trim)
        objCouponRepCassa.CodTipo = CType(Short.Parse(arrFields(2).Trim), Sydadex.Base.Enumerati.CouponRepCassa_Tipo)
        ' The department code in field 3 must be numeric. This lookup uses the one-argument
        ' GetItemID.
        objCouponRepCassa.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(arrFields(3).Trim))
        objCouponRepCassa.NumRiga = Short.Parse(arrFields(4).Trim)
        objCouponRepCassa.SogliaQta = Integer.Parse(arrFields(5).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
        objCouponRepCassa.SogliaVal = Decimal.Parse(arrFields(6).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / Decimal.Parse("100")
        objCouponRepCassa.Obbligatorio = arrFields(7).Equals("1")

        _CouponRepsCassa.AddItem(objCouponRepCassa)

    End Sub

    ''' <summary>
    ''' Adds one loyalty-card category condition to the coupon; 'mandatory' is True only for '1'.
    ''' </summary>
    Friend Sub ImportCouponCatTessFid(ByVal Record As String)

        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record CouponCatTessFid: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objCouponCatTessFid As Sydadex.Offerte.CouponCatTessFid.CouponCatTessFidItem
        objCouponCatTessFid = New Sydadex.Offerte.CouponCatTessFid.CouponCatTessFidItem
        objCouponCatTessFid.SetDefault()
        objCouponCatTessFid.IDCoupon = _Coupons.GetItemID(arrFields(1).Trim)
        objCouponCatTessFid.IDCategoriaTessFid = _CategorieTessFid.GetItemID(arrFields(2).Trim)
        objCouponCatTessFid.Obbligatorio = arrFields(3).Equals("1")

        _CouponCatTessFid.AddItem(objCouponCatTessFid)

    End Sub

    '-------------------------------------------------------------------------------
    Friend Sub ImportForn(ByVal Record As String)

        ' Upserts a supplier keyed by the code in field 1. Fields 1–9 are required. Fields 10 to
        ' 41 are read only when the record reaches them, so a short record leaves the stored
        ' second phone, e-mail and contacts unchanged. Description, company name, address and city
        ' are stored in upper case; the other fields are stored as sent, trimmed.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Fornitore: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objFornitore As Sydadex.Anag.Fornitori.Fornitore
        objFornitore = New Sydadex.Anag.Fornitori.Fornitore
        objFornitore.SetDefault()
        objFornitore.Codice = arrFields(1).ToString.Trim
        objFornitore.ID = _Fornitori.GetItemID(objFornitore.Codice, False)
        If objFornitore.ID <> -1 Then objFornitore = _Fornitori.GetItem(objFornitore.ID)
        objFornitore.Descrizione = arrFields(2).ToString.ToUpper.Trim
        objFornitore.RagioneSociale = arrFields(3).ToString.ToUpper.Trim
        objFornitore.Indirizzo = arrFields(4).ToString.ToUpper.Trim
        objFornitore.CAP = arrFields(5).ToString.Trim
        objFornitore.Citta = arrFields(6).ToString.ToUpper.Trim
        objFornitore.CodiceFiscale = arrFields(7).ToString.Trim
        objFornitore.PartitaIVA = arrFields(8).ToString.Trim
        objFornitore.Telefono1 = arrFields(9).ToString.Trim
        If arrFields.GetUpperBound(0) >= 10 Then objFornitore.Telefono2 = arrFields(10).ToString.Trim
        If arrFields.GetUpperBound(0) >= 11 Then objFornitore.IndirizzoMail = arrFields(11).ToString.Trim
        If arrFields.GetUpperBound(0) >= 12 Then objFornitore.Referente1_Nominativo = arrFields(12).ToString.Trim
        If arrFields.GetUpperBound(0) >= 13 Then objFornitore.Referente1_Titolo = arrFields(13).ToString.Trim
        If arrFields.GetUpperBound(0) >= 14 Then objFornitore.Referente1_NumTelUff = arrFields(14).ToString.Trim
        If arrFields.GetUpperBound(0) >= 15 Then objFornitore.Referente1_NumTelCell = arrFields(15).ToString.Trim
        If arrFields.GetUpperBound(0) >= 16 Then objFornitore.Referente1_NumTelFax = arrFields(16).ToString.Trim
        If arrFields.GetUpperBound(0) >= 17 Then objFornitore.Referente1_IndEMail = arrFields(17).ToString.Trim
        If arrFields.GetUpperBound(0) >= 18 Then objFornitore.Referente2_Nominativo = arrFields(18).ToString.Trim
        If arrFields.GetUpperBound(0) >= 19 Then objFornitore.Referente2_Titolo = arrFields(19).ToString.Trim
        If arrFields.GetUpperBound(0) >= 20 Then objFornitore.Referente2_NumTelUff = arrFields(20).ToString.Trim
        If arrFields.GetUpperBound(0) >= 21 Then objFornitore.Referente2_NumTelCell = arrFields(21).ToString.Trim
        If arrFields.GetUpperBound(0) >= 22 Then objFornitore.Referente2_NumTelFax = arrFields(22).ToString.Trim
        If arrFields.GetUpperBound(0) >= 23 Then objFornitore.Referente2_IndEMail = arrFields(23).ToString.Trim
        If arrFields.GetUpperBound(0) >= 24 Then objFornitore.Referente3_Nominativo = arrFields(24).ToString.Trim
        If arrFields.GetUpperBound(0) >= 25 Then objFornitore.Referente3_Titolo = arrFields(25).ToString.Trim
        If arrFields.GetUpperBound(0) >= 26 Then objFornitore.Referente3_NumTelUff = arrFields(26).ToString.Trim
        If arrFields.GetUpperBound(0) >= 27 Then objFornitore.Referente3_NumTelCell = arrFields(27).ToString.Trim
        If arrFields.GetUpperBound(0) >= 28 Then objFornitore.Referente3_NumTelFax = arrFields(28).ToString.Trim
        If arrFields.GetUpperBound(0) >= 29 Then objFornitore.Referente3_IndEMail = arrFields(29).ToString.Trim
        If arrFields.GetUpperBound(0) >= 30 Then objFornitore.Referente4_Nominativo = arrFields(30).ToString.Trim
        If arrFields.GetUpperBound(0) >= 31 Then objFornitore.Referente4_Titolo = arrFields(31).ToString.Trim
        If arrFields.GetUpperBound(0) >= 32 Then objFornitore.Referente4_NumTelUff = arrFields(32).ToString.Trim
        If arrFields.GetUpperBound(0) >= 33 Then objFornitore.Referente4_NumTelCell = arrFields(33).ToString.Trim
        If arrFields.GetUpperBound(0) >= 34 Then objFornitore.Referente4_NumTelFax = arrFields(34).ToString.Trim
        If arrFields.GetUpperBound(0) >= 35 Then objFornitore.Referente4_IndEMail = arrFields(35).ToString.Trim
        If arrFields.GetUpperBound(0) >= 36 Then objFornitore.Referente5_Nominativo = arrFields(36).ToString.Trim
        If arrFields.GetUpperBound(0) >= 37 Then objFornitore.Referente5_Titolo = arrFields(37).ToString.Trim
        If arrFields.GetUpperBound(0) >= 38 Then objFornitore.Referente5_NumTelUff = arrFields(38).ToString.Trim
        If arrFields.GetUpperBound(0) >= 39 Then objFornitore.Referente5_NumTelCell = arrFields(39).ToString.Trim
        If arrFields.GetUpperBound(0) >= 40 Then objFornitore.Referente5_NumTelFax = arrFields(40).ToString.Trim
        If arrFields.GetUpperBound(0) >= 41 Then objFornitore.Referente5_IndEMail = arrFields(41).ToString.Trim

        If objFornitore.ID = -1 Then
            _Fornitori.AddItem(objFornitore)
        Else
            _Fornitori.UpdItem(objFornitore)
        End If

    End Sub

    '-------------------------------------------------------------------------------
    Friend Function ImportArtForn(ByVal IDPV As Integer, ByVal Record As String, Optional ByVal SkipIfPresent As Boolean = False) As Long

        ' Upserts a supplier article keyed by (supplier, supplier's article code in field 3). When
        ' the record reaches index 8, it also upserts the per-store settings for IDPV. The
        ' existing ID is returned only when SkipIfPresent stops the import early; otherwise the
        ' result is -1.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Articolo Fornitore: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objArticoloFornitore As Sydadex.Anag.Articoli.ArticoliForn.ArticoloForn
        Dim objArticoloFornitorePuntoVendita As Sydadex.Anag.Articoli.ArticoliFornPV.ArticoloFornPV

        objArticoloFornitore = New Sydadex.Anag.Articoli.ArticoliForn.ArticoloForn
        objArticoloFornitore.SetDefault()
        objArticoloFornitore.IDFornitore = _Fornitori.GetItemID(arrFields(1).Trim, False)
        objArticoloFornitore.CodArtForn = arrFields(3).Trim
        objArticoloFornitore.ID = _ArticoliFornitore.GetItemID(objArticoloFornitore.IDFornitore, objArticoloFornitore.CodArtForn)
        If objArticoloFornitore.ID <> -1 Then
            If SkipIfPresent Then
                Return objArticoloFornitore.ID
            End If
            objArticoloFornitore = _ArticoliFornitore.GetItem(objArticoloFornitore.ID)
        End If
        ' The article link (field 2) is re-resolved on every update. Pieces per carton must be an
        ' integer, and 'active' is True only for '1'.
        objArticoloFornitore.IDArt = _Articoli.GetItemID(arrFields(2).Trim)
        objArticoloFornitore.PezziCartone = Integer.Parse(arrFields(4).Trim)
        objArticoloFornitore.Attivo = arrFields(5).Equals("1")
        objArticoloFornitore.Descrizione = arrFields(6).Trim

        If objArticoloFornitore.ID = -1 Then
            _ArticoliFornitore.AddItem(objArticoloFornitore)
        Else
            _ArticoliFornitore.UpdItem(objArticoloFornitore)
        End If
        ' Without the store block (f7-f9) only the supplier article is written.
        If arrFields.GetUpperBound(0) < 8 Then Return -1

        objArticoloFornitorePuntoVendita = New Sydadex.Anag.Articoli.ArticoliFornPV.ArticoloFornPV
        objArticoloFornitorePuntoVendita.SetDefault()
        ' The store row uses the supplier-article ID loaded earlier or left on the object by
        ' AddItem.
        objArticoloFornitorePuntoVendita.IDArtForn = objArticoloFornitore.ID
        objArticoloFornitorePuntoVendita.IDPV = IDPV
        objArticoloFornitorePuntoVendita.ID = _ArticoliFornitorePuntoVendita.GetItemID(objArticoloFornitorePuntoVendita.IDArtForn,
                                                                                       objArticoloFornitorePuntoVendita.IDPV)
        If objArticoloFornitorePuntoVendita.ID <> -1 Then objArticoloFornitorePuntoVendita = _ArticoliFornitorePuntoVendita.GetItem(objArticoloFornitorePuntoVendita.ID)
        objArticoloFornitorePuntoVendita.Ordinabile = arrFields(7).Equals("1")
        ' An empty date in field 8 keeps the stored or default date; otherwise it must be
        ' yyyyMMdd.
        If Not String.IsNullOrEmpty(arrFields(8)) Then _
            objArticoloFornitorePuntoVendita.DataNPO = Date.ParseExact(arrFields(8), "yyyyMMdd", CultureInfo.InvariantCulture)

        If objArticoloFornitorePuntoVendita.ID = -1 Then
            _ArticoliFornitorePuntoVendita.AddItem(objArticoloFornitorePuntoVendita)
        Else
            _ArticoliFornitorePuntoVendita.UpdItem(objArticoloFornitorePuntoVendita)
        End If

        Return -1

    End Function

    '------------------------------------------------------------------------------
    Friend Sub ImportArtFornPrzListino(ByVal Record As String)

        ' Upserts a supplier price-list row. Field 1 is the supplier, field 2 the supplier's
        ' article code, field 3 the price cluster, field 4 the type and fields 6–7 the validity
        ' period.
        Sydadex.Shared.Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File,
                                  String.Format("Import record Articolo Fornitore Prezzo Listino: '{0}'", Record))

        Dim arrFields() As String = Record.Split("|")

        Dim objArticoloFornitorePrezzoListino As Sydadex.Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
        objArticoloFornitorePrezzoListino = New Sydadex.Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
        objArticoloFornitorePrezzoListino.SetDefault()
        objArticoloFornitorePrezzoListino.IDFornitore = _Fornitori.GetItemID(arrFields(1).Trim, True)
        objArticoloFornitorePrezzoListino.IDArtForn =
            _ArticoliFornitore.GetItemID(objArticoloFornitorePrezzoListino.IDFornitore, arrFields(2).Trim)
        objArticoloFornitorePrezzoListino.IDClusterPrezzi = _ClustersPuntiVendita.GetItemID(arrFields(3).Trim)
        ' All three links must resolve; otherwise the record is dropped without writing a log
        ' line.
        If objArticoloFornitorePrezzoListino.IDFornitore <> -1 AndAlso
            objArticoloFornitorePrezzoListino.IDArtForn <> -1 AndAlso
            objArticoloFornitorePrezzoListino.IDClusterPrezzi <> -1 Then
            objArticoloFornitorePrezzoListino.Tipo = CType(Short.Parse(arrFields(4).Trim), Sydadex.Base.Enumerati.ArtFornPrezzoListino_Tipo)
            objArticoloFornitorePrezzoListino.DataInizioValidita = Date.ParseExact(arrFields(6).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
            objArticoloFornitorePrezzoListino.DataFineValidita = Date.ParseExact(arrFields(7).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
            ' A row is identified by supplier article, cluster, type and validity period. A
            ' changed start or end date therefore finds no row and adds a new one instead of
            ' updating the old one.
            objArticoloFornitorePrezzoListino.ID = _ArticoliFornitorePrezziListino.GetItemID(objArticoloFornitorePrezzoListino.IDArtForn,
                                                                                             objArticoloFornitorePrezzoListino.IDClusterPrezzi,
                                                                                             objArticoloFornitorePrezzoListino.Tipo,
                                                                                             objArticoloFornitorePrezzoListino.DataInizioValidita,
                                                                                             objArticoloFornitorePrezzoListino.DataFineValidita)

            If objArticoloFornitorePrezzoListino.ID <> -1 Then objArticoloFornitorePrezzoListino = _ArticoliFornitorePrezziListino.GetItem(objArticoloFornitorePrezzoListino.ID)
            ' Amounts have three implied decimals, so '1250' becomes 1.25. The percent discount in
            ' field 11 is stored as text, only trimmed.
            objArticoloFornitorePrezzoListino.Prezzo = Decimal.Parse(arrFields(5).Trim) / Decimal.Parse("1000")
            objArticoloFornitorePrezzoListino.CostoAggVal = Decimal.Parse(arrFields(8).Trim) / Decimal.Parse("1000")
            objArticoloFornitorePrezzoListino.CostoAggPerc = Decimal.Parse(arrFields(9).Trim) / Decimal.Parse("1000")
            objArticoloFornitorePrezzoListino.ScontoVal = Decimal.Parse(arrFields(10).Trim) / Decimal.Parse("1000")
            objArticoloFornitorePrezzoListino.ScontoPerc = arrFields(11).Trim

            If objArticoloFornitorePrezzoListino.ID = -1 Then
                _ArticoliFornitorePrezziListino.AddItem(objArticoloFornitorePrezzoListino)
            Else
                _ArticoliFornitorePrezziListino.UpdItem(objArticoloFornitorePrezzoListino)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs a central operation. Only UnisciArticolo is acted on, and only when both the source
    ''' article (field 2) and the destination article (field 3) resolve; the codes are used
    ''' untrimmed. Other operation codes are parsed and then ignored.
    ''' </summary>
    Friend Sub EseguiOperazioneCentralizzazione(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim tipoOperazione As OperazioniCentralizzazione.TipoOperazione = CType(Short.Parse(arrFields(1)), OperazioniCentralizzazione.TipoOperazione)

        If tipoOperazione = OperazioniCentralizzazione.TipoOperazione.UnisciArticolo Then
            Dim artSorgID As Integer = _Articoli.GetItemID(arrFields(2))
            Dim artDestID As Integer = _Articoli.GetItemID(arrFields(3))

            If artSorgID <> -1 AndAlso artDestID <> -1 Then
                _Articoli.UnisciArticolo(artSorgID, artDestID, False, False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Replaces an inventory header. An inventory with the same store, number and date is loaded
    ''' and deleted, then the record is added again as a draft (Bozza). The result stays in
    ''' _Inventario for the lists that follow.
    ''' </summary>
    Friend Sub ImportInventario(ByVal Record As String)

        'Decodifica dati tracciato
        Dim arrFields() As String = Record.Split("|")

        'Inserimento testata
        _Inventario.SetDefault()
        ' The store code in field 1 is used untrimmed, the number must be an Integer, and the
        ' dates are yyyyMMdd.
        _Inventario.IDPV = _PuntiVendita.GetItemID(arrFields(1))
        _Inventario.Numero = Integer.Parse(arrFields(4))
        _Inventario.Data = Date.ParseExact(arrFields(5), "yyyyMMdd", CultureInfo.InvariantCulture)

        _Inventario.ID = _Inventari.GetItemID(_Inventario.IDPV, _Inventario.Numero, _Inventario.Data)
        If _Inventario.ID <> -1 Then
            _Inventario = _Inventari.GetItem(_Inventario.ID)
            ' The loaded object keeps its stored fields, and those the record carries are
            ' overwritten below before AddItem. The stored row itself is removed first.
            _Inventari.DelItem(_Inventario)
        End If

        _Inventario.CodTipo = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.Inventario_Tipo)
        _Inventario.CodStato = Sydadex.Base.Enumerati.Inventario_Stato.Bozza
        _Inventario.DataAtt = Date.ParseExact(arrFields(6), "yyyyMMdd", CultureInfo.InvariantCulture)
        _Inventario.Nota = arrFields(7).Trim

        _Inventari.AddItem(_Inventario)

    End Sub

    ''' <summary>
    ''' Adds a list under the inventory imported last (_Inventario.ID). There is no lookup here;
    ''' code, description and note are stored trimmed.
    ''' </summary>
    Friend Sub ImportListaInventario(ByVal Record As String)
        Dim arrFields() As String = Record.Split("|")

        'Inserimento testata
        _ListaInventario.SetDefault()
        _ListaInventario.IDInventario = _Inventario.ID
        _ListaInventario.Codice = arrFields(1).Trim
        _ListaInventario.Descrizione = arrFields(2).Trim
        _ListaInventario.Nota = arrFields(3).Trim

        _ListeInventario.AddItem(_ListaInventario)
    End Sub

    ''' <summary>
    ''' Adds one article row to the list imported last. Pack quantity and quantity have three
    ''' implied decimals ('2500' gives 2.5), and the VAT rate has one ('220' gives 22).
    ''' </summary>
    Friend Sub ImportArticoloListaInventario(ByVal Record As String)
        'Decodifica dati tracciato
        Dim allFields() As String = Record.Split("|")

        Dim objArtListaInv As Sydadex.Doc.InventarioListaArticoli.InventarioListaArticolo
        objArtListaInv = New Sydadex.Doc.InventarioListaArticoli.InventarioListaArticolo
        objArtListaInv.SetDefault()

        objArtListaInv.IDListaInv = _ListaInventario.ID
        objArtListaInv.IDArt = _Articoli.GetItemID(allFields(1).Trim)
        objArtListaInv.CodCassa = allFields(3).Trim
        objArtListaInv.CodLetturaTerm = allFields(4).Trim
        objArtListaInv.QtaConf = Decimal.Parse(allFields(6).Trim) / Decimal.Parse("1000")
        objArtListaInv.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(allFields(5).Trim)
        objArtListaInv.Descrizione = allFields(2).Trim

        objArtListaInv.AliquotaIVA = Decimal.Parse(allFields(7).Trim) / Decimal.Parse("10")
        objArtListaInv.Quantita = Decimal.Parse(allFields(8).Trim) / Decimal.Parse("1000")

        objArtListaInv.Nota = allFields(9).Trim

        _ArticoliListaInventario.AddItem(objArtListaInv)
    End Sub


    ''' <summary>
    ''' Upserts a purchase-document header keyed by (supplier, type, number, date) and keeps it in
    ''' _DocAcqTestata for the rows that follow. An empty supplier code in field 2 gives -1 without
    ''' a lookup. The number is kept as text.
    ''' </summary>
    Friend Sub ImportDocAcqTestata(ByVal Record As String, ByVal SedePV As Boolean)

        Dim arrFields() As String = Record.Split("|")

        _DocAcqTestata.SetDefault()
        _DocAcqTestata.IDFornitore = If(String.IsNullOrEmpty(arrFields(2)), -1, _Fornitori.GetItemID(arrFields(2), True))
        _DocAcqTestata.CodTipo = CType(Short.Parse(arrFields(4)), Sydadex.Base.Enumerati.DocAcqTestata_Tipo)
        _DocAcqTestata.Numero = arrFields(5)
        _DocAcqTestata.Data = Date.ParseExact(arrFields(6), "yyyyMMdd", CultureInfo.InvariantCulture)
        _DocAcqTestata.ID = _DocAcqTestate.GetItemID(_DocAcqTestata.IDFornitore, _DocAcqTestata.CodTipo, _DocAcqTestata.Numero, _DocAcqTestata.Data)
        If _DocAcqTestata.ID <> -1 Then _DocAcqTestata = _DocAcqTestate.GetItem(_DocAcqTestata.ID)
        _DocAcqTestata.IDFornitoreCeDi = _Fornitori.GetItemID(arrFields(3), False)
        _DocAcqTestata.DataMov = Date.ParseExact(arrFields(7), "yyyyMMdd", CultureInfo.InvariantCulture)
        _DocAcqTestata.IDPV = _PuntiVendita.GetItemID(arrFields(1))

        ' The initial state depends on a general setting, read for each header: when it is True
        ' the header is NonSet, otherwise Confermato.
        _DocAcqTestata.CodStato = If(_Configurazioni.GetValBoolean(Sydadex.Settings.Configurazioni.TipoConf.gen_generali, Sydadex.Settings.Configurazioni.Generale.GEN_cntbl_DocFinanziario_Gestione, False), Sydadex.Base.Enumerati.DocAcqTestata_Stato.NonSet, Sydadex.Base.Enumerati.DocAcqTestata_Stato.Confermato)

        ' Taxable amount and tax have two implied decimals, so '12500' becomes 125.00.
        _DocAcqTestata.Imponibile = Decimal.Parse(arrFields(10)) / Decimal.Parse("100")
        _DocAcqTestata.Imposta = Decimal.Parse(arrFields(11)) / Decimal.Parse("100")
        _DocAcqTestata.IsDocRif = arrFields(12).Equals("1")
        ' Fields 13 to 20 are optional by length. The percentages and values use two implied
        ' decimals, and the rounding digits must fit a Byte.
        If arrFields.GetUpperBound(0) >= 13 Then _DocAcqTestata.SubTotCostoAggPerc = Decimal.Parse(arrFields(13)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 14 Then _DocAcqTestata.SubTotCostoAggVal = Decimal.Parse(arrFields(14)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 15 Then _DocAcqTestata.SubTotScontoPerc = Decimal.Parse(arrFields(15)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 16 Then _DocAcqTestata.SubTotScontoVal = Decimal.Parse(arrFields(16)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 17 Then _DocAcqTestata.SpeseTrasportoPerc = Decimal.Parse(arrFields(17)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 18 Then _DocAcqTestata.SpeseTrasportoVal = Decimal.Parse(arrFields(18)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 19 Then _DocAcqTestata.SpeseTrasportoIVA = Decimal.Parse(arrFields(19)) / Decimal.Parse("100")
        If arrFields.GetUpperBound(0) >= 20 Then _DocAcqTestata.DecArrotondamento = Byte.Parse(arrFields(20))

        If _DocAcqTestata.ID = -1 Then
            _DocAcqTestate.AddItem(_DocAcqTestata)
        Else
            ' Existing rows are cleared before the update, so the DocAcqRiga records that follow
            ' rebuild the document.
            _DocAcqRighe.ClearAllRows(_DocAcqTestata.ID)
            _DocAcqTestate.UpdItem(_DocAcqTestata)
        End If

    End Sub

    ''' <summary>
    ''' Adds one row to the purchase header imported last. Rows are only added, because the header
    ''' import clears existing ones.
    ''' </summary>
    Friend Sub ImportDocAcqRiga(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objDocAcqRiga As Sydadex.Doc.DocAcqRighe.DocAcqRiga
        objDocAcqRiga = New Sydadex.Doc.DocAcqRighe.DocAcqRiga
        objDocAcqRiga.SetDefault()

        objDocAcqRiga.IDDocAcqTestata = _DocAcqTestata.ID
        objDocAcqRiga.NumRiga = Integer.Parse(arrFields(1))
        objDocAcqRiga.CodTipo = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.DocAcqRiga_Tipo)
        ' Pack quantity has three implied decimals ('1500' gives 1.5), and the VAT rate has two
        ' ('22' gives 0.22).
        objDocAcqRiga.QtaConf = Decimal.Parse(arrFields(9)) / Decimal.Parse("1000")
        objDocAcqRiga.Descrizione = arrFields(10).Trim
        objDocAcqRiga.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla(arrFields(11))
        objDocAcqRiga.AliquotaIVA = Decimal.Parse(arrFields(13)) / Decimal.Parse("100")
        objDocAcqRiga.CodArt = arrFields(3).Trim
        objDocAcqRiga.IDArt = _Articoli.GetItemID(objDocAcqRiga.CodArt)

        If objDocAcqRiga.CodTipo = Sydadex.Base.Enumerati.DocAcqRiga_Tipo.OnyAciclico AndAlso objDocAcqRiga.IDArt = -1 Then 'inserimento automatico di un articolo non presente nell'anagrafica articoli, perchè inserito in un DDT CC riguardante i fornitori di servizio
            Dim objArticolo As Sydadex.Anag.Articoli.Articoli.Articolo
            objArticolo = New Sydadex.Anag.Articoli.Articoli.Articolo
            objArticolo.SetDefault()
            objArticolo.Codice = objDocAcqRiga.CodArt
            objArticolo.Descrizione = objDocAcqRiga.Descrizione

            If objArticolo.Descrizione.Length > 25 Then
                objArticolo.DescrBreve = objArticolo.Descrizione.Substring(0, 25)
            Else
                objArticolo.DescrBreve = objArticolo.Descrizione
            End If

            ' The article created automatically takes its rate, unit and pack size from the row,
            ' plus the default cash department and the default standard and offer layouts with one
            ' label each.
            objArticolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(objDocAcqRiga.AliquotaIVA, Nothing, False)
            objArticolo.IDUnitaMisuraConf = objDocAcqRiga.IDUnitaMisura
            objArticolo.QtaConf = objDocAcqRiga.QtaConf
            objArticolo.IDRepartoCassa = _intIDRepartoCassaDefault
            objArticolo.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandardDefault
            objArticolo.NumEtichetteStandard = 1
            objArticolo.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOffertaDefault
            objArticolo.NumEtichetteOfferta = 1

            _Articoli.AddItem(objArticolo)

            objDocAcqRiga.IDArt = objArticolo.ID
        End If

        objDocAcqRiga.IDFornitore = -1
        objDocAcqRiga.IDDeposito = -1
        ' Supplier and depot are always -1 on imported rows. The supplier, depot, sale and
        ' terminal codes are stored as text.
        objDocAcqRiga.CodArtForn = arrFields(5).Trim
        objDocAcqRiga.CodArtFornCeDi = arrFields(6).Trim
        objDocAcqRiga.CodVendita = arrFields(7).Trim
        objDocAcqRiga.CodLetturaTerm = arrFields(8).Trim
        objDocAcqRiga.PezziCartone = Integer.Parse(arrFields(12))
        ' Costs have three implied decimals, so '1250' becomes 1.25. The percent discount and
        ' goods discount are stored as text.
        objDocAcqRiga.CostoNettoSconti = Decimal.Parse(arrFields(20)) / Decimal.Parse("1000")

        objDocAcqRiga.CostoAggVal = Decimal.Parse(arrFields(15)) / Decimal.Parse("1000")
        objDocAcqRiga.CostoAggPerc = Decimal.Parse(arrFields(16)) / Decimal.Parse("1000")
        objDocAcqRiga.ScontoVal = Decimal.Parse(arrFields(17)) / Decimal.Parse("1000")
        objDocAcqRiga.ScontoPerc = arrFields(18).Trim
        objDocAcqRiga.ScontoMerce = arrFields(19).Trim
        objDocAcqRiga.Costo = Decimal.Parse(arrFields(14)) / Decimal.Parse("1000")

        objDocAcqRiga.IDUnitaMisuraAcq = _UnitaMisura.GetItemIDBySigla(arrFields(21))
        ' Quantity is parsed as Integer, while the measured quantity has three implied decimals.
        objDocAcqRiga.Quantita = Integer.Parse(arrFields(22))
        objDocAcqRiga.QtaMisura = Decimal.Parse(arrFields(23)) / Decimal.Parse("1000")
        objDocAcqRiga.TipoOmaggio = CType(Short.Parse(arrFields(24)), Sydadex.Base.Enumerati.DocAcqRiga_TipoOmaggio)

        ' An empty field 25 means no reference. Otherwise fields 25–29 identify the referenced
        ' purchase row by supplier, type, number, date and row number; an unknown header gives -1.
        If String.IsNullOrEmpty(arrFields(25)) Then
            objDocAcqRiga.IDDocAcqTestataRif = -1
            objDocAcqRiga.NumRigaRif = -1
        Else
            Dim intIDFornitoreRif As Integer = _Fornitori.GetItemID(arrFields(25), False)
            Dim objCodTipoDocRif As Sydadex.Base.Enumerati.DocAcqTestata_Tipo = CType(Short.Parse(arrFields(26)), Sydadex.Base.Enumerati.DocAcqTestata_Tipo)
            Dim strNumDocRif As String = arrFields(27).Trim
            Dim datDataDocRif As Date = Date.ParseExact(arrFields(28).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
            objDocAcqRiga.IDDocAcqTestataRif = _DocAcqTestate.GetItemID(intIDFornitoreRif,
                                                                        objCodTipoDocRif,
                                                                        strNumDocRif,
                                                                        datDataDocRif)
            objDocAcqRiga.NumRigaRif = Integer.Parse(arrFields(29))
        End If

        _DocAcqRighe.AddItem(objDocAcqRiga)

    End Sub

    ''' <summary>
    ''' Upserts a receipt header keyed by (store, register, transaction number, start time) and
    ''' keeps it in _Scontrino for its rows. Timestamps are yyyyMMddHHmmss, and totals have two
    ''' implied decimals ('1250' gives 12.50). Elaborato is set to False on every import, existing
    ''' receipts included.
    ''' </summary>
    Friend Sub ImportTestataScontrino(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        _Scontrino.SetDefault()
        _Scontrino.IDPV = _PuntiVendita.GetItemID(arrFields(3))
        ' Register and operator are resolved within the receipt's store, from fields 4 and 5.
        _Scontrino.IDRegCassa = _RegistratoriCassa.GetItemID(arrFields(4), _Scontrino.IDPV, True)
        _Scontrino.IDOperatoreRegCassa = _OperatoriRegistratoreCassa.GetItemID(arrFields(5), _Scontrino.IDPV, True)
        _Scontrino.Inizio = Date.ParseExact(arrFields(8).Trim, "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        _Scontrino.Fine = Date.ParseExact(arrFields(9).Trim, "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        _Scontrino.NumTransazione = Integer.Parse(arrFields(10).Trim)
        _Scontrino.NumFiscale = Integer.Parse(arrFields(11).Trim)

        _Scontrino.ID = _Scontrini.GetItemID(_Scontrino.IDPV,
                                             _Scontrino.IDRegCassa,
                                             _Scontrino.NumTransazione,
                                             _Scontrino.Inizio)
        If _Scontrino.ID <> -1 Then _Scontrino = _Scontrini.GetItem(_Scontrino.ID)
        _Scontrino.CodTipo = CType(Short.Parse(arrFields(1)), Sydadex.Base.Enumerati.Scontrini_Tipo)
        _Scontrino.CodStato = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.Scontrini_Stato)
        _Scontrino.CodTessera = arrFields(6).Trim
        _Scontrino.CodClienteFatt = arrFields(7).Trim
        _Scontrino.Totale = Decimal.Parse(arrFields(12).Trim) / Decimal.Parse("100")
        _Scontrino.Resto = Decimal.Parse(arrFields(13).Trim) / Decimal.Parse("100")
        _Scontrino.NumPezzi = Integer.Parse(arrFields(14).Trim)
        _Scontrino.Elaborato = False

        If _Scontrino.ID = -1 Then
            _Scontrini.AddItem(_Scontrino)
        Else
            ' As for documents, the rows of an existing receipt are cleared and the
            ' DettaglioScontrino records that follow rebuild them.
            _ScontriniDettaglio.ClearAllRows(_Scontrino.ID)
            _Scontrini.UpdItem(_Scontrino)
        End If

    End Sub

    ''' <summary>
    ''' Adds one row to the receipt imported last. Rows are only added, because the header import
    ''' clears existing ones.
    ''' </summary>
    Friend Sub ImportDettaglioScontrino(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")
        Dim intIDRepartoCassa As Integer

        Dim objScontrinoRiga As Sydadex.Doc.ScontriniDettaglio.ScontrinoDettaglio
        objScontrinoRiga = New Sydadex.Doc.ScontriniDettaglio.ScontrinoDettaglio
        objScontrinoRiga.SetDefault()
        objScontrinoRiga.IDScontrino = _Scontrino.ID
        objScontrinoRiga.NumRiga = Integer.Parse(arrFields(1))
        objScontrinoRiga.CodTipo = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.ScontrinoDettaglio_Tipo)
        objScontrinoRiga.CodStato = CType(Short.Parse(arrFields(3)), Sydadex.Base.Enumerati.ScontrinoDettaglio_Stato)
        objScontrinoRiga.Descrizione = arrFields(5).Trim
        objScontrinoRiga.Codice = arrFields(4).Trim
        If objScontrinoRiga.CodTipo = Sydadex.Base.Enumerati.ScontrinoDettaglio_Tipo.TenderED Then 'sono in presenza di tender extradealer
            ' For extra-dealer tenders, the code is replaced by the tender's ID as text, resolved
            ' within the receipt's store together with the row description.
            objScontrinoRiga.Codice = _TendersRegistratoreCassa.GetItemID(objScontrinoRiga.Codice, _Scontrino.IDPV, objScontrinoRiga.Descrizione, True).ToString
        End If
        ' The amount has four implied decimals ('12500' gives 1.25). The VAT rate has two ('22'
        ' gives 0.22), and the weight three ('750' gives 0.75).
        objScontrinoRiga.Importo = Decimal.Parse(arrFields(6).Trim) / Decimal.Parse("10000")
        objScontrinoRiga.AliquotaIVA = Decimal.Parse(arrFields(7).Trim) / Decimal.Parse("100")
        objScontrinoRiga.Quantita = Integer.Parse(arrFields(8))
        objScontrinoRiga.Peso = Decimal.Parse(arrFields(9).Trim) / Decimal.Parse("1000")
        ' Tender rows have no cash department (-1), so field 10 is parsed as Integer only for the
        ' other row types.
        If objScontrinoRiga.CodTipo = Sydadex.Base.Enumerati.ScontrinoDettaglio_Tipo.TenderED Then
            objScontrinoRiga.IDRepartoCassa = -1
        Else
            intIDRepartoCassa = Integer.Parse(arrFields(10).Trim)
            objScontrinoRiga.IDRepartoCassa = _RepartiCassa.GetItemID(intIDRepartoCassa, True)
        End If
        ' When the management is enabled, the statistical department is resolved from field 10 as
        ' text, for tender rows too.
        If _blnUsaRepartiStat Then objScontrinoRiga.IDRepStatPV = _RepartiStatPV.GetItemID(_Scontrino.IDPV,
                                                                                           arrFields(10).Trim,
                                                                                           True)
        objScontrinoRiga.CodTipoInput = CType(Short.Parse(arrFields(11)), Sydadex.Base.Enumerati.ScontrinoDettaglio_TipoInput)
        objScontrinoRiga.CodTipoPrezzo = CType(Short.Parse(arrFields(12)), Sydadex.Base.Enumerati.ScontrinoDettaglio_TipoPrezzo)
        objScontrinoRiga.CodTipoOfferta = CType(Short.Parse(arrFields(13)), Sydadex.Base.Enumerati.OffertaDettaglio_Tipo)
        ' Loyalty fields are reset: the row is not marked as a loyalty offer or as imported into
        ' loyalty.
        objScontrinoRiga.IsOffertaFid = False
        objScontrinoRiga.Punti = Integer.Parse(arrFields(15))
        objScontrinoRiga.IDRaccoltaFid = _RaccolteFidelity.GetItemID(arrFields(16).Trim, True)
        objScontrinoRiga.FLFidelityImported = False

        _ScontriniDettaglio.AddItem(objScontrinoRiga)

    End Sub

    ''' <summary>
    ''' Upserts a register end-of-day close keyed by (register, close number, timestamp). The
    ''' register is found from its serial in field 2 within the store in field 1.
    ''' </summary>
    Friend Sub ImportChiusuraSerale(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objRegCassaEOD As Sydadex.Anag.RegsCassaEOD.RegCassaEOD
        objRegCassaEOD = New Sydadex.Anag.RegsCassaEOD.RegCassaEOD
        objRegCassaEOD.SetDefault()
        objRegCassaEOD.IDRegCassa = _RegistratoriCassa.GetItemID(arrFields(2), _PuntiVendita.GetItemID(arrFields(1)), True)
        objRegCassaEOD.NumChiusura = Integer.Parse(arrFields(3))
        objRegCassaEOD.Data = Date.ParseExact(arrFields(4), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        objRegCassaEOD.ID = _RegistratoriCassaEOD.GetItemID(objRegCassaEOD.IDRegCassa, objRegCassaEOD.NumChiusura, objRegCassaEOD.Data)
        If objRegCassaEOD.ID <> -1 Then objRegCassaEOD = _RegistratoriCassaEOD.GetItem(objRegCassaEOD.ID)
        ' Amounts have two implied decimals. The count of aborted transactions must fit a Short,
        ' and the transmission ID a Long.
        objRegCassaEOD.Corrispettivo = Decimal.Parse(arrFields(5)) / Decimal.Parse("100")
        objRegCassaEOD.Progressivo = Decimal.Parse(arrFields(6)) / Decimal.Parse("100")
        objRegCassaEOD.ValAnnulli = Decimal.Parse(arrFields(7)) / Decimal.Parse("100")
        objRegCassaEOD.ValResi = Decimal.Parse(arrFields(8)) / Decimal.Parse("100")
        objRegCassaEOD.ValSconti = Decimal.Parse(arrFields(9)) / Decimal.Parse("100")
        objRegCassaEOD.NumTransAbortite = Short.Parse(arrFields(10))
        objRegCassaEOD.ValTransAbortite = Decimal.Parse(arrFields(11)) / Decimal.Parse("100")
        objRegCassaEOD.CodStatoTrasm = CType(Short.Parse(arrFields(12)), Sydadex.Anag.RegsCassaEOD.StatoTrasm)
        objRegCassaEOD.IDTrasm = Long.Parse(arrFields(13))

        If objRegCassaEOD.ID = -1 Then
            _RegistratoriCassaEOD.AddItem(objRegCassaEOD)
        Else
            _RegistratoriCassaEOD.UpdItem(objRegCassaEOD)
        End If

    End Sub

    ''' <summary>
    ''' Upserts one VAT line of a close, keyed by (close, rate). The close is found from store,
    ''' register serial, close number and timestamp, so its ChiusuraSerale record must be imported
    ''' first; otherwise the close ID is -1.
    ''' </summary>
    Friend Sub ImportRiepilogoIVACasse(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objRegCassaRiepiloghiIVA As Sydadex.Anag.RegCassaRiepiloghiIVA.RegCassaRiepilogoIVA
        objRegCassaRiepiloghiIVA = New Sydadex.Anag.RegCassaRiepiloghiIVA.RegCassaRiepilogoIVA
        objRegCassaRiepiloghiIVA.SetDefault()
        Dim intIDPVEOD As Integer = _PuntiVendita.GetItemID(arrFields(1))
        Dim strNumSerieEOD As String = arrFields(2)
        Dim intNumEOD As Integer = Integer.Parse(arrFields(3))
        Dim datDataEOD As Date = Date.ParseExact(arrFields(4), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
        objRegCassaRiepiloghiIVA.IDRegCassaEOD = _RegistratoriCassaEOD.GetItemID(_RegistratoriCassa.GetItemID(strNumSerieEOD, intIDPVEOD, True), intNumEOD, datDataEOD)
        ' The rate has two implied decimals ('22' gives 0.22) and is part of the key.
        objRegCassaRiepiloghiIVA.Aliquota = Decimal.Parse(arrFields(5)) / Decimal.Parse("100")
        objRegCassaRiepiloghiIVA.ID = _RegCassaRiepiloghiIVA.GetItemID(objRegCassaRiepiloghiIVA.IDRegCassaEOD, objRegCassaRiepiloghiIVA.Aliquota)
        If objRegCassaRiepiloghiIVA.ID <> -1 Then objRegCassaRiepiloghiIVA = _RegCassaRiepiloghiIVA.GetItem(objRegCassaRiepiloghiIVA.ID)
        objRegCassaRiepiloghiIVA.Imponibile = Decimal.Parse(arrFields(6)) / Decimal.Parse("100")
        objRegCassaRiepiloghiIVA.Imposta = Decimal.Parse(arrFields(7)) / Decimal.Parse("100")
        objRegCassaRiepiloghiIVA.Totale = Decimal.Parse(arrFields(8)) / Decimal.Parse("100")

        If objRegCassaRiepiloghiIVA.ID = -1 Then
            _RegCassaRiepiloghiIVA.AddItem(objRegCassaRiepiloghiIVA)
        Else
            _RegCassaRiepiloghiIVA.UpdItem(objRegCassaRiepiloghiIVA)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a billing customer. With VAT number (field 9) and tax code (field 10) both empty, it
    ''' is keyed by its code in field 1. Otherwise it is keyed by the VAT number and tax code pair,
    ''' so the same company sent under a new code still matches.
    ''' </summary>
    Friend Sub ImportClienteFatt(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objClienteFatt As Sydadex.Anag.ClientiFatt.ClienteFatt
        objClienteFatt = New Sydadex.Anag.ClientiFatt.ClienteFatt
        objClienteFatt.SetDefault()
        objClienteFatt.PartitaIVA = arrFields(9).Trim
        objClienteFatt.CodiceFiscale = arrFields(10).Trim
        If String.IsNullOrEmpty(objClienteFatt.PartitaIVA) AndAlso String.IsNullOrEmpty(objClienteFatt.CodiceFiscale) Then
            objClienteFatt.Codice = arrFields(1).Trim
            objClienteFatt.ID = _ClientiFatt.GetItemID(objClienteFatt.Codice)
        Else
            objClienteFatt.ID = _ClientiFatt.GetItemID(objClienteFatt.PartitaIVA, objClienteFatt.CodiceFiscale)
        End If

        If objClienteFatt.ID <> -1 Then objClienteFatt = _ClientiFatt.GetItem(objClienteFatt.ID)
        objClienteFatt.RagioneSociale = arrFields(2).Trim
        objClienteFatt.Cognome = arrFields(3).Trim
        objClienteFatt.Indirizzo = arrFields(4).Trim
        objClienteFatt.Citta = arrFields(5).Trim
        objClienteFatt.Provincia = arrFields(6).Trim
        objClienteFatt.CAP = arrFields(7).Trim
        objClienteFatt.IDNazione = _Nazioni.GetItemID(arrFields(8))
        objClienteFatt.Telefono = arrFields(11).Trim
        objClienteFatt.IndirizzoEMail = arrFields(12).Trim
        ' The price code and both e-invoice enums are parsed as Short, so these fields are
        ' required.
        objClienteFatt.CodPrezzo = Short.Parse(arrFields(13))
        objClienteFatt.FatturaPA_CodTipo = CType(Short.Parse(arrFields(14)), Sydadex.Base.Enumerati.ClienteFatt_FatturaPA_Tipo)
        objClienteFatt.FatturaPA_IDNazione = _Nazioni.GetItemID(arrFields(15))
        objClienteFatt.FatturaPA_Codice = arrFields(16)
        objClienteFatt.FatturaPA_IndirizzoPEC = arrFields(17)
        objClienteFatt.FatturaPA_EsigibilitaIVA = CType(Short.Parse(arrFields(18)), Sydadex.Base.Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA)
        objClienteFatt.Nota = arrFields(19).Trim

        If objClienteFatt.ID = -1 Then
            _ClientiFatt.AddItem(objClienteFatt)
        Else
            _ClientiFatt.UpdItem(objClienteFatt)
        End If

    End Sub

    ''' <summary>
    ''' Upserts a sales-document header keyed by (store, type, number, suffix, date) and keeps it in
    ''' _DocVendTestata for rows and VAT summaries. The other fields are written only when a billing
    ''' customer resolves. Otherwise nothing is saved or cleared, and the header keeps the ID
    ''' returned by the lookup.
    ''' </summary>
    Friend Sub ImportDocVendTestata(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")
        Dim blnCFCF As Boolean

        _DocVendTestata.SetDefault()
        _DocVendTestata.IDPV = _PuntiVendita.GetItemID(arrFields(1))
        _DocVendTestata.CodTipo = CType(Short.Parse(arrFields(14)), Sydadex.Base.Enumerati.DocVendTestata_Tipo)
        _DocVendTestata.Numero = Long.Parse(arrFields(20))
        _DocVendTestata.Suffisso = arrFields(21).Trim
        _DocVendTestata.Data = Date.ParseExact(arrFields(22), "yyyyMMdd", CultureInfo.InvariantCulture)
        _DocVendTestata.ID = _DocVendTestate.GetItemID(_DocVendTestata.IDPV,
                                                       _DocVendTestata.CodTipo,
                                                       _DocVendTestata.Numero,
                                                       _DocVendTestata.Suffisso,
                                                       _DocVendTestata.Data)
        If _DocVendTestata.ID <> -1 Then _DocVendTestata = _DocVendTestate.GetItem(_DocVendTestata.ID)
        _DocVendTestata.Cliente_PartitaIVA = arrFields(2).Trim
        _DocVendTestata.Cliente_CodiceFiscale = arrFields(3).Trim

        blnCFCF = False
        ' Field 57 is optional; only '1' selects the customer configured in the general settings.
        If arrFields.GetUpperBound(0) >= 57 Then blnCFCF = arrFields(57).Equals("1")

        If blnCFCF Then
            _DocVendTestata.IDClienteFatt = _Configurazioni.GetValInt32(Sydadex.Settings.Configurazioni.TipoConf.gen_generali,
                                                                        Sydadex.Settings.Configurazioni.Generale.GEN_PuntiVend_IDClienteFatt)
        Else
            ' Resolution order: with no VAT number and no tax code, the customer code in field 12
            ' is used. Otherwise the pair is tried first, then field 12 as a fallback.
            If String.IsNullOrEmpty(_DocVendTestata.Cliente_PartitaIVA) AndAlso String.IsNullOrEmpty(_DocVendTestata.Cliente_CodiceFiscale) Then
                _DocVendTestata.IDClienteFatt = _ClientiFatt.GetItemID(arrFields(12).Trim)
            Else
                _DocVendTestata.IDClienteFatt = _ClientiFatt.GetItemID(_DocVendTestata.Cliente_PartitaIVA,
                                                                       _DocVendTestata.Cliente_CodiceFiscale)
                If _DocVendTestata.IDClienteFatt = -1 Then _DocVendTestata.IDClienteFatt = _ClientiFatt.GetItemID(arrFields(12).Trim)
            End If
        End If

        If _DocVendTestata.IDClienteFatt <> -1 Then
            _DocVendTestata.FatturaPA_CodStatoTrasm = CType(Short.Parse(arrFields(4)), Sydadex.Base.Enumerati.FatturaPA_StatoTrasm)
            ' Line breaks travel as the text "&#13&#10" and are restored here.
            _DocVendTestata.FatturaPA_NoteTrasm = arrFields(5).Replace("&#13&#10", vbNewLine)
            _DocVendTestata.FatturaPA_ProgressivoInvio = arrFields(6)
            _DocVendTestata.FatturaPA_ProgressivoPortale = arrFields(7)
            _DocVendTestata.FatturaPA_IdentificativoSDI = arrFields(8)
            _DocVendTestata.Cliente_Nominativo = arrFields(9).ToUpper.Trim
            _DocVendTestata.Cliente_Cognome = arrFields(10).ToUpper.Trim
            _DocVendTestata.CodStato = CType(Short.Parse(arrFields(15)), Sydadex.Base.Enumerati.DocVendTestata_Stato)
            _DocVendTestata.IDVettore = -1
            _DocVendTestata.IDClienteFattDest = -1
            _DocVendTestata.IDSchemaPagClienteFatt = _ClienteFattSchemiPag.GetItemID(arrFields(13))
            _DocVendTestata.CodAspettoBeni = CType(Short.Parse(arrFields(16)), Sydadex.Base.Enumerati.DocVendTestata_AspettoBeni)
            _DocVendTestata.CodTipoPorto = CType(Short.Parse(arrFields(17)), Sydadex.Base.Enumerati.DocVendTestata_Porto)
            _DocVendTestata.CodTipoTrasporto = CType(Short.Parse(arrFields(18)), Sydadex.Base.Enumerati.DocVendTestata_TipoTrasporto)
            ' Transport and delivery dates are yyyyMMddHHmm, unlike the yyyyMMdd document date.
            _DocVendTestata.DataTrasporto = Date.ParseExact(arrFields(19), "yyyyMMddHHmm", CultureInfo.InvariantCulture)
            _DocVendTestata.DataCons = Date.ParseExact(arrFields(23), "yyyyMMddHHmm", CultureInfo.InvariantCulture)
            _DocVendTestata.SubTotCostoAggPerc = Decimal.Parse(arrFields(24)) / Decimal.Parse("100")
            _DocVendTestata.SubTotCostoAggVal = Decimal.Parse(arrFields(25)) / Decimal.Parse("100")
            _DocVendTestata.SubTotScontoPerc = Decimal.Parse(arrFields(26)) / Decimal.Parse("100")
            _DocVendTestata.SubTotScontoVal = Decimal.Parse(arrFields(27)) / Decimal.Parse("100")
            _DocVendTestata.SpeseTrasportoPerc = Decimal.Parse(arrFields(28)) / Decimal.Parse("100")
            _DocVendTestata.SpeseTrasportoVal = Decimal.Parse(arrFields(29)) / Decimal.Parse("100")
            _DocVendTestata.SpeseTrasportoIVA = Decimal.Parse(arrFields(30)) / Decimal.Parse("100")
            _DocVendTestata.Imponibile = Decimal.Parse(arrFields(31)) / Decimal.Parse("100")
            _DocVendTestata.Imposta = Decimal.Parse(arrFields(32)) / Decimal.Parse("100")
            _DocVendTestata.Acconto = Decimal.Parse(arrFields(33)) / Decimal.Parse("100")
            ' Weight has three implied decimals, so '1500' becomes 1.5; the number of parcels is
            ' an Integer.
            _DocVendTestata.Peso = Decimal.Parse(arrFields(34)) / Decimal.Parse("1000")
            _DocVendTestata.NumColli = Integer.Parse(arrFields(35))
            _DocVendTestata.IsDocRif = arrFields(36).Equals("1")
            _DocVendTestata.Cliente_Indirizzo = arrFields(37).Trim
            _DocVendTestata.Cliente_Citta = arrFields(38).Trim
            _DocVendTestata.Cliente_Provincia = arrFields(39).Trim
            _DocVendTestata.Cliente_CAP = arrFields(40).Trim
            _DocVendTestata.Cliente_IDNazione = _Nazioni.GetItemID(arrFields(41))
            _DocVendTestata.Cliente_IndirizzoEMail = arrFields(42).Trim
            _DocVendTestata.Cliente_Telefono = arrFields(43).Trim
            _DocVendTestata.Cliente_FatturaPA_CodTipo = CType(Short.Parse(arrFields(44)), Sydadex.Base.Enumerati.ClienteFatt_FatturaPA_Tipo)
            _DocVendTestata.Cliente_FatturaPA_IDNazione = _Nazioni.GetItemID(arrFields(45))
            _DocVendTestata.Cliente_FatturaPA_Codice = arrFields(46)
            _DocVendTestata.Cliente_FatturaPA_CodEsigibilitaIVA = CType(Short.Parse(arrFields(47)), Sydadex.Base.Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA)
            _DocVendTestata.Cliente_FatturaPA_IndirizzoPEC = arrFields(48).ToUpper.Trim
            _DocVendTestata.ClienteDest_Nominativo = arrFields(49).Trim
            _DocVendTestata.ClienteDest_Indirizzo = arrFields(50).Trim
            _DocVendTestata.ClienteDest_Citta = arrFields(51).Trim
            _DocVendTestata.ClienteDest_Provincia = arrFields(52).Trim
            _DocVendTestata.ClienteDest_CAP = arrFields(53).Trim
            _DocVendTestata.ClienteDest_IndirizzoEMail = arrFields(54).Trim
            _DocVendTestata.ClienteDest_Telefono = arrFields(55).Trim
            _DocVendTestata.Nota = arrFields(56).Trim
            ' The pickup store in field 58 is optional by length.
            If arrFields.GetUpperBound(0) >= 58 Then
                _DocVendTestata.IDPVRitiro = _PuntiVendita.GetItemID(arrFields(58))
            End If

            If _DocVendTestata.ID = -1 Then
                _DocVendTestate.AddItem(_DocVendTestata)
            Else
                _DocVendTestate.UpdItem(_DocVendTestata)
            End If
            ' Rows and VAT summaries are cleared after every save, new or existing, so the
            ' DocVendRiga and DocVendRiepilogoIVA records that follow rebuild them.
            _DocVendRighe.ClearAllRows(_DocVendTestata.ID)
            _DocVendRiepiloghiIVA.ClearAllRows(_DocVendTestata.ID)
        End If

    End Sub

    ''' <summary>
    ''' Adds one row to the sales header imported last, using its ID and store for the receipt and
    ''' document references.
    ''' </summary>
    Friend Sub ImportDocVendRiga(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")
        Dim intIDScontrinoPV As Integer
        Dim strNumSerieRegCassa As String
        Dim longNumScontrino As Integer
        Dim intNumRigaScontrino As Integer
        Dim datDataInizioScontrino As Date
        Dim shtCodTipoDocRef As Short
        Dim intNumDocRef As Integer
        Dim longNumDocRef As Long
        Dim datDataDocRef As Date
        Dim objDocVendRiga As Sydadex.Doc.DocVendRighe.DocVendRiga
        objDocVendRiga = New Sydadex.Doc.DocVendRighe.DocVendRiga
        objDocVendRiga.SetDefault()
        objDocVendRiga.IDDocVendTestata = _DocVendTestata.ID
        objDocVendRiga.NumRiga = Integer.Parse(arrFields(1))
        objDocVendRiga.CodTipo = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.DocVendRiga_Tipo)
        objDocVendRiga.IDArt = _Articoli.GetItemID(arrFields(3).Trim)
        objDocVendRiga.Descrizione = arrFields(4).Trim
        objDocVendRiga.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla(arrFields(5).Trim)
        objDocVendRiga.CodAliquotaIVA = arrFields(6)
        objDocVendRiga.AliquotaIVA = Decimal.Parse(arrFields(7)) / Decimal.Parse("100")
        objDocVendRiga.Prezzo = Decimal.Parse(arrFields(8)) / Decimal.Parse("100")
        objDocVendRiga.ScontoVal = Decimal.Parse(arrFields(9)) / Decimal.Parse("100")
        objDocVendRiga.ScontoPerc = arrFields(10).Trim
        objDocVendRiga.CostoAggVal = Decimal.Parse(arrFields(11)) / Decimal.Parse("100")
        objDocVendRiga.CostoAggPerc = Decimal.Parse(arrFields(12)) / Decimal.Parse("100")
        objDocVendRiga.PrezzoNetto = Decimal.Parse(arrFields(13)) / Decimal.Parse("100")
        ' Quantity is an Integer, and integer division drops its three implied decimals: '2500'
        ' gives 2 and '999' gives 0.
        objDocVendRiga.Quantita = Integer.Parse(arrFields(14)) \ 1000
        objDocVendRiga.QtaMisura = Decimal.Parse(arrFields(15)) / Decimal.Parse("1000")
        ' Taxable amount and tax carry eight implied decimals, so '1250000000' becomes 12.5.
        objDocVendRiga.Imponibile = Decimal.Parse(arrFields(16)) / Decimal.Parse("100000000")
        objDocVendRiga.Imposta = Decimal.Parse(arrFields(17)) / Decimal.Parse("100000000")
        objDocVendRiga.Nota = arrFields(22).Trim
        ' Receipt link: when both the receipt row (field 19) and the receipt number (field 20) are
        ' '0', there is none. Otherwise the receipt is found within the header's store by register
        ' serial, number, row and start time.
        If arrFields(19).Trim.Equals("0") AndAlso arrFields(20).Trim.Equals("0") Then
            objDocVendRiga.IDScontrino = -1
        Else
            intIDScontrinoPV = _DocVendTestata.IDPV
            strNumSerieRegCassa = arrFields(18).Trim
            longNumScontrino = Integer.Parse(arrFields(20).Trim)
            intNumRigaScontrino = Integer.Parse(arrFields(19).Trim)
            datDataInizioScontrino = Date.ParseExact(arrFields(21).Trim, "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            objDocVendRiga.IDScontrino = _Scontrini.GetItemID(intIDScontrinoPV,
                                                              _RegistratoriCassa.GetItemID(strNumSerieRegCassa, _DocVendTestata.IDPV, True),
                                                              longNumScontrino,
                                                              intNumRigaScontrino,
                                                              datDataInizioScontrino)
        End If
        If String.IsNullOrEmpty(arrFields(23)) Then
            objDocVendRiga.IDDocVendTestataRif = -1
            objDocVendRiga.NumRigaRif = -1
        Else
            shtCodTipoDocRef = Short.Parse(arrFields(23))
            datDataDocRef = Date.ParseExact(arrFields(25).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
            ' Type 999 refers to a goods transfer. The transfer header is looked up, and when it
            ' is found its ID is stored with 999000000000000000 added, so ID 42 becomes
            ' 999000000000000042. A -1 is left as it is.
            If shtCodTipoDocRef = 999 Then 'Resi da trasferimento
                intNumDocRef = Integer.Parse(arrFields(24).Trim)
                objDocVendRiga.IDDocVendTestataRif = _DocTrasfMerciTestate.GetItemID(_DocVendTestata.IDPV,
                                                                                     intNumDocRef,
                                                                                     datDataDocRef)
                If Not objDocVendRiga.IDDocVendTestataRif = -1 Then objDocVendRiga.IDDocVendTestataRif += 999000000000000000
            Else
                longNumDocRef = Long.Parse(arrFields(24).Trim)
                objDocVendRiga.IDDocVendTestataRif = _DocVendTestate.GetItemID(_DocVendTestata.IDPV,
                                                                               CType(shtCodTipoDocRef, Sydadex.Base.Enumerati.DocVendTestata_Tipo),
                                                                               longNumDocRef,
                                                                               datDataDocRef)
            End If
            ' The referenced row number is optional; when it is empty, NumRigaRif keeps its
            ' SetDefault value.
            If Not String.IsNullOrEmpty(arrFields(26).Trim) Then objDocVendRiga.NumRigaRif = Integer.Parse(arrFields(26).Trim)
        End If
        ' Gift type and ventilation value are optional by length. Ventilation has eight implied
        ' decimals, like the row amounts.
        If arrFields.GetUpperBound(0) >= 27 Then objDocVendRiga.TipoOmaggio = CType(Short.Parse(arrFields(27)), Sydadex.Base.Enumerati.DocVendRiga_TipoOmaggio)
        If arrFields.GetUpperBound(0) >= 28 Then objDocVendRiga.ValVentilazione = Decimal.Parse(arrFields(28)) / Decimal.Parse("100000000")

        _DocVendRighe.AddItem(objDocVendRiga)

    End Sub

    ''' <summary>
    ''' Adds one VAT summary line to the sales header imported last. The rate has two implied
    ''' decimals and, with the code in field 1, identifies the VAT ID.
    ''' </summary>
    Friend Sub ImportDocVendRiepilogoIVA(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objDocVendRiepilogoIVA As Sydadex.Doc.DocVendRiepiloghiIVA.DocVendRiepilogoIVA
        objDocVendRiepilogoIVA = New Sydadex.Doc.DocVendRiepiloghiIVA.DocVendRiepilogoIVA
        objDocVendRiepilogoIVA.SetDefault()
        objDocVendRiepilogoIVA.IDDocVendTestata = _DocVendTestata.ID
        objDocVendRiepilogoIVA.IDAliquotaIVA = _AliquoteIVA.GetItemID(Decimal.Parse(arrFields(2)) / Decimal.Parse("100"),
                                                                      arrFields(1),
                                                                      True)
        objDocVendRiepilogoIVA.Imponibile = Decimal.Parse(arrFields(3)) / Decimal.Parse("100")
        objDocVendRiepilogoIVA.Imposta = Decimal.Parse(arrFields(4)) / Decimal.Parse("100")

        _DocVendRiepiloghiIVA.AddItem(objDocVendRiepilogoIVA)

    End Sub

    ''' <summary>
    ''' Updates only the e-invoice data of an existing sales document, found by store, type, number,
    ''' suffix and date. An unknown document is skipped without error, and fields 6–23 are passed to
    ''' FatturaPA_UpdateInfo in order.
    ''' </summary>
    Friend Sub ImportDocVendInfoFatturaPA(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")
        Dim intIDPV As Integer
        Dim longIDDocVendTestata As Long

        intIDPV = _PuntiVendita.GetItemID(arrFields(1))
        longIDDocVendTestata = _DocVendTestate.GetItemID(intIDPV,
                                                         CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.DocVendTestata_Tipo),
                                                         Long.Parse(arrFields(3)),
                                                         arrFields(4).Trim,
                                                         Date.ParseExact(arrFields(5), "yyyyMMdd", CultureInfo.InvariantCulture))

        If Not longIDDocVendTestata = -1 Then _
            _DocVendTestate.FatturaPA_UpdateInfo(longIDDocVendTestata,
                                                 CType(Short.Parse(arrFields(6)), Sydadex.Base.Enumerati.FatturaPA_StatoTrasm),
                                                 arrFields(7),
                                                 arrFields(8),
                                                 arrFields(9),
                                                 arrFields(10),
                                                 arrFields(11),
                                                 arrFields(12),
                                                 arrFields(13),
                                                 arrFields(14),
                                                 arrFields(15),
                                                 _Nazioni.GetItemID(arrFields(16)),
                                                 arrFields(17),
                                                 arrFields(18),
                                                 CType(Short.Parse(arrFields(19)), Sydadex.Base.Enumerati.ClienteFatt_FatturaPA_Tipo),
                                                 _Nazioni.GetItemID(arrFields(20)),
                                                 arrFields(21),
                                                 CType(Short.Parse(arrFields(22)), Sydadex.Base.Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA),
                                                 arrFields(23))

    End Sub

    ''' <summary>
    ''' Upserts a goods-transfer header keyed by (source store, number, suffix, date), forces its
    ''' state to Confermato and keeps it in _DocTrasfMerciTestata for its rows.
    ''' </summary>
    Friend Sub ImportDocTrasfMerciTestata(ByVal Record As String, ByVal SedePV As Boolean)

        Dim arrFields() As String = Record.Split("|")

        _DocTrasfMerciTestata.SetDefault()
        _DocTrasfMerciTestata.IDPVSorg = _PuntiVendita.GetItemID(arrFields(1))
        _DocTrasfMerciTestata.IDPVDest = _PuntiVendita.GetItemID(arrFields(2))
        _DocTrasfMerciTestata.Numero = Integer.Parse(arrFields(4).ToString.Trim)
        _DocTrasfMerciTestata.Suffisso = arrFields(5).Trim
        _DocTrasfMerciTestata.Data = Date.ParseExact(arrFields(6), "yyyyMMdd", CultureInfo.InvariantCulture)
        _DocTrasfMerciTestata.ID = _DocTrasfMerciTestate.GetItemID(_DocTrasfMerciTestata.IDPVSorg, _DocTrasfMerciTestata.Numero, _DocTrasfMerciTestata.Suffisso, _DocTrasfMerciTestata.Data)
        If _DocTrasfMerciTestata.ID <> -1 Then _DocTrasfMerciTestata = _DocTrasfMerciTestate.GetItem(_DocTrasfMerciTestata.ID)

        _DocTrasfMerciTestata.CodStato = Sydadex.Base.Enumerati.DocTrasfMerciTestate_Stato.Confermato
        _DocTrasfMerciTestata.Imponibile = Decimal.Parse(arrFields(7)) / Decimal.Parse("100")
        _DocTrasfMerciTestata.Imposta = Decimal.Parse(arrFields(8)) / Decimal.Parse("100")
        _DocTrasfMerciTestata.IsDocRif = arrFields(9).Equals("1")
        _DocTrasfMerciTestata.NumColli = Integer.Parse(arrFields(10).Trim)
        _DocTrasfMerciTestata.Nota = arrFields(11).Trim

        If _DocTrasfMerciTestata.ID = -1 Then
            _DocTrasfMerciTestate.AddItem(_DocTrasfMerciTestata)
        Else
            ' Existing rows are cleared before the update, so the row records that follow rebuild
            ' the document.
            _DocTrasfMerciRighe.ClearAllRows(_DocTrasfMerciTestata.ID)
            _DocTrasfMerciTestate.UpdItem(_DocTrasfMerciTestata)
        End If

        ' When SedePV is True, the export flag is set after the save, using the header's ID.
        If SedePV Then _DocTrasfMerciTestate.SetExportFlag(_DocTrasfMerciTestata.ID)

    End Sub

    ''' <summary>
    ''' Adds one row to the transfer header imported last. The row keeps the article code as text
    ''' along with the resolved ID.
    ''' </summary>
    Friend Sub ImportDocTrasfMerciRiga(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objDocTrasfMerciRiga As Sydadex.Doc.DocTrasfMerciRighe.DocTrasfMerciRiga
        objDocTrasfMerciRiga = New Sydadex.Doc.DocTrasfMerciRighe.DocTrasfMerciRiga
        objDocTrasfMerciRiga.SetDefault()

        objDocTrasfMerciRiga.IDDocTrasfMerciTestata = _DocTrasfMerciTestata.ID
        objDocTrasfMerciRiga.NumRiga = Integer.Parse(arrFields(1))
        objDocTrasfMerciRiga.CodTipo = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.DocTrasfMerciRighe_Tipo)
        objDocTrasfMerciRiga.IDArt = _Articoli.GetItemID(arrFields(3).Trim)
        objDocTrasfMerciRiga.CodArt = arrFields(3).Trim
        objDocTrasfMerciRiga.Descrizione = arrFields(4).Trim
        ' The VAT rate has two implied decimals and the cost three ('1250' gives 1.25). Quantity
        ' is an Integer, and the measured quantity has three implied decimals.
        objDocTrasfMerciRiga.AliquotaIVA = Decimal.Parse(arrFields(5)) / Decimal.Parse("100")
        objDocTrasfMerciRiga.Costo = Decimal.Parse(arrFields(6)) / Decimal.Parse("1000")
        objDocTrasfMerciRiga.IDUnitaMisura = _UnitaMisura.GetItemIDBySigla(arrFields(7).Trim)
        objDocTrasfMerciRiga.Quantita = Integer.Parse(arrFields(8))
        objDocTrasfMerciRiga.QtaMisura = Decimal.Parse(arrFields(9)) / Decimal.Parse("1000")
        objDocTrasfMerciRiga.Nota = arrFields(10).Trim

        _DocTrasfMerciRighe.AddItem(objDocTrasfMerciRiga)

    End Sub

    ''' <summary>
    ''' Upserts a lot-history entry for an article and links it to a document row. Fields 16–27
    ''' describe this movement's document, with the type in field 16 and the row number in field 27.
    ''' Fields 6–15 describe a document that is used first to find an existing entry. If no entry
    ''' matches, the lookup is retried with this movement's document, and the entry is then attached
    ''' to row 27 of that document.
    ''' </summary>
    Friend Sub ImportLottoArticolo(ByVal Record As String, ByVal SedePV As Boolean)

        Dim arrFields() As String = Record.Split("|")
        Dim CodTipoDoc As Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc
        Dim IDArt As Integer
        Dim objArtStoricoLotto As Sydadex.Anag.Articoli.ArtStoricoLotti.Lotto
        Dim IDDoc As Long

        ' Each document type is resolved from its own set of fields. For LottoAzioneCommPV, IDDoc
        ' stays 0, the Long default.
        CodTipoDoc = CType(Short.Parse(arrFields(16)), Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc)
        IDArt = _Articoli.GetItemID(arrFields(1))

        Select Case CodTipoDoc
            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocAcq
                ' A purchase document is found by supplier (field 20), type (21), number (26) and
                ' date (25); transfers and sales use the store in field 17.
                IDDoc = _DocAcqTestate.GetItemID(_Fornitori.GetItemID(arrFields(20), True), CType(Short.Parse(arrFields(21)), Sydadex.Base.Enumerati.DocAcqTestata_Tipo), arrFields(26), Date.ParseExact(arrFields(25), "yyyyMMdd", CultureInfo.InvariantCulture))
            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocTrasfMerci
                IDDoc = _DocTrasfMerciTestate.GetItemID(_PuntiVendita.GetItemID(arrFields(17)), Integer.Parse(arrFields(26)), Date.ParseExact(arrFields(25), "yyyyMMdd", CultureInfo.InvariantCulture))
            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocVend
                IDDoc = _DocVendTestate.GetItemID(_PuntiVendita.GetItemID(arrFields(17)), CType(Short.Parse(arrFields(21)), Sydadex.Base.Enumerati.DocVendTestata_Tipo), Integer.Parse(arrFields(26)), Date.ParseExact(arrFields(25), "yyyyMMdd", CultureInfo.InvariantCulture))
            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.LottoAzioneCommPV

        End Select

        objArtStoricoLotto = New Sydadex.Anag.Articoli.ArtStoricoLotti.Lotto
        objArtStoricoLotto.SetDefault()
        objArtStoricoLotto.Codice = arrFields(3).Trim
        ' The first lookup sets the document only for purchase and transfer documents. For DocVend
        ' and LottoAzioneCommPV, CodTipoDoc and IDDoc keep their SetDefault values.
        Select Case CType(Short.Parse(arrFields(6)), Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc)

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocAcq
                objArtStoricoLotto.CodTipoDoc = Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocAcq
                objArtStoricoLotto.IDDoc = _DocAcqTestate.GetItemID(_Fornitori.GetItemID(arrFields(9), True), CType(Short.Parse(arrFields(10)), Sydadex.Base.Enumerati.DocAcqTestata_Tipo), arrFields(15), Date.ParseExact(arrFields(14), "yyyyMMdd", CultureInfo.InvariantCulture))

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocTrasfMerci
                objArtStoricoLotto.CodTipoDoc = Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocTrasfMerci
                objArtStoricoLotto.IDDoc = _DocTrasfMerciTestate.GetItemID(_PuntiVendita.GetItemID(arrFields(7)), Integer.Parse(arrFields(15)), Date.ParseExact(arrFields(14), "yyyyMMdd", CultureInfo.InvariantCulture))

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocVend

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.LottoAzioneCommPV

        End Select
        objArtStoricoLotto.ID = _ArticoloStoricoLotti.GetItemID(objArtStoricoLotto.Codice, IDArt, objArtStoricoLotto.CodTipoDoc, objArtStoricoLotto.IDDoc)

        ' Fallback: when no entry matches the first document, it takes this movement's document
        ' type and ID, and those are what a new entry is saved with.
        If objArtStoricoLotto.ID = -1 Then
            objArtStoricoLotto.CodTipoDoc = CodTipoDoc
            objArtStoricoLotto.IDDoc = IDDoc
            objArtStoricoLotto.ID = _ArticoloStoricoLotti.GetItemID(objArtStoricoLotto.Codice, IDArt, objArtStoricoLotto.CodTipoDoc, objArtStoricoLotto.IDDoc)
        End If

        If objArtStoricoLotto.ID <> -1 Then objArtStoricoLotto = _ArticoloStoricoLotti.GetItem(objArtStoricoLotto.ID)

        ' The article, type and both yyyyMMdd dates are overwritten on every import, new entry or
        ' existing.
        objArtStoricoLotto.IDArt = _Articoli.GetItemID(arrFields(1))
        objArtStoricoLotto.CodTipo = CType(Short.Parse(arrFields(2)), Sydadex.Base.Enumerati.ArtStoricoLotti_Tipo)
        objArtStoricoLotto.Data = Date.ParseExact(arrFields(4), "yyyyMMdd", CultureInfo.InvariantCulture)
        objArtStoricoLotto.DataScadenza = Date.ParseExact(arrFields(5), "yyyyMMdd", CultureInfo.InvariantCulture)

        If objArtStoricoLotto.ID = -1 Then
            _ArticoloStoricoLotti.AddItem(objArtStoricoLotto)
        Else
            _ArticoloStoricoLotti.UpdItem(objArtStoricoLotto)
        End If

        ' The document row is fetched by document ID and row number (field 27) and updated to
        ' point at the lot. This runs on each import, for both the purchase, transfer and sales
        ' cases.
        Select Case CType(Short.Parse(arrFields(16)), Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc)
            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocAcq
                Dim objDocAcqRiga As Sydadex.Doc.DocAcqRighe.DocAcqRiga
                objDocAcqRiga = _DocAcqRighe.GetItem(IDDoc, Integer.Parse(arrFields(27)))
                objDocAcqRiga.IDLotto = objArtStoricoLotto.ID
                _DocAcqRighe.UpdItem(objDocAcqRiga)

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocTrasfMerci
                Dim objDocTrasfMerciRiga As Sydadex.Doc.DocTrasfMerciRighe.DocTrasfMerciRiga
                objDocTrasfMerciRiga = _DocTrasfMerciRighe.GetItem(IDDoc, Integer.Parse(arrFields(27)))
                objDocTrasfMerciRiga.IDLotto = objArtStoricoLotto.ID
                _DocTrasfMerciRighe.UpdItem(objDocTrasfMerciRiga)

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.DocVend
                Dim objDocVendRiga As Sydadex.Doc.DocVendRighe.DocVendRiga
                objDocVendRiga = _DocVendRighe.GetItem(IDDoc, Integer.Parse(arrFields(27)))
                objDocVendRiga.IDLotto = objArtStoricoLotto.ID
                _DocVendRighe.UpdItem(objDocVendRiga)

            Case Sydadex.Base.Enumerati.ArtStoricoLotti_TipoDoc.LottoAzioneCommPV

        End Select

    End Sub

    ''' <summary>
    ''' Maintains an article's expiry dates per store, keyed by (store, article, date). Field 7
    ''' equal to '1' deletes the matching date and does nothing when none exists. Any other value
    ''' upserts it with the sold-out flag.
    ''' </summary>
    Friend Sub ImportArtDataScadenza(ByVal Record As String)

        Dim arrFields() As String = Record.Split("|")

        Dim objArtDataScadenza As Sydadex.Anag.Articoli.ArtDateScadenza.ArtDataScadenza
        objArtDataScadenza = New Sydadex.Anag.Articoli.ArtDateScadenza.ArtDataScadenza
        objArtDataScadenza.SetDefault()

        objArtDataScadenza.IDPV = _PuntiVendita.GetItemID(arrFields(1))
        objArtDataScadenza.IDArt = _Articoli.GetItemID(arrFields(2))
        objArtDataScadenza.Data = Date.ParseExact(arrFields(3), "yyyyMMdd", CultureInfo.InvariantCulture)
        objArtDataScadenza.ID = _ArtDateScadenza.GetItemID(objArtDataScadenza.IDPV, objArtDataScadenza.IDArt, objArtDataScadenza.Data)

        If arrFields(7) = "1" Then  'cancellazione data di scadenza
            If objArtDataScadenza.ID <> -1 Then
                objArtDataScadenza = _ArtDateScadenza.GetItem(objArtDataScadenza.ID)
                _ArtDateScadenza.DelItem(objArtDataScadenza)
            End If
        Else
            If objArtDataScadenza.ID <> -1 Then _
                objArtDataScadenza = _ArtDateScadenza.GetItem(objArtDataScadenza.ID)
            objArtDataScadenza.Esaurito = (arrFields(4) = "1")
            ' Both timestamps are yyyyMMddHHmmss and required even when the article is not sold
            ' out, because ParseExact throws on empty text.
            objArtDataScadenza.DataEsaurito = Date.ParseExact(arrFields(5), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            objArtDataScadenza.DataIns = Date.ParseExact(arrFields(6), "yyyyMMddHHmmss", CultureInfo.InvariantCulture)
            If objArtDataScadenza.ID = -1 Then
                _ArtDateScadenza.AddItem(objArtDataScadenza)
            Else
                _ArtDateScadenza.UpdItem(objArtDataScadenza)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Creates every collection from one DBParams and caches the defaults; it must run before any
    ''' Import method. The configuration collection is created first because the TP path and the
    ''' fidelity-card setting are read from it.
    ''' </summary>
    Friend Sub InitCollections(ByVal DBParams As Sydadex.DB.SqlServer.MSSqlServer.DBParams)

        '*****
        _Configurazioni = New Settings.Configurazioni(DBParams)
        _Nazioni = New Anag.Nazioni(DBParams, Sydadex.Base.Enumerati.Lingua.Italiano, True)
        ' The TP path is read once here. ImportArt combines it with Images and Articles to build
        ' article image paths.
        _strTPPosPath = _Configurazioni.GetValString(Settings.Configurazioni.TipoConf.gen_generali, Settings.Configurazioni.Generale.GEN_TPV_Path)
        '*****
        _blnUsaRepartiStat = New Settings.Gestioni(DBParams).GetCodAbilitazione(Base.Enumerati.Gestioni.Area_AnagraficheArt_RepartiStat)
        '*****
        'ANAGRAFICHE
        _PuntiVendita = New Anag.PuntiVendita(DBParams)
        _GruppiArticoli = New Anag.GruppiArticoli(DBParams)
        _Provenienze = New Anag.Provenienze(DBParams)
        _Composizioni = New Anag.Composizioni(DBParams)
        _RepartiCassa = New Anag.RepartiCassa(DBParams)
        ' Each default is read right after its collection is created, because the value comes from
        ' that collection.
        _intIDRepartoCassaDefault = _RepartiCassa.GetDefaultItemID
        _RepartiStatPV = New Anag.RepartiStatPV(DBParams)
        _Categorie = New Anag.Categorie(DBParams)
        _Classi = New Anag.Classi(DBParams)
        _SottoClassi = New Anag.SottoClassi(DBParams)
        _AliquoteIVA = New Anag.AliquoteIVA(DBParams)
        _intIDAliquotaIVADefault = _AliquoteIVA.GetDefaultItemID
        _decAliquotaIVADefault = _AliquoteIVA.GetAliquotaDefault
        _UnitaMisura = New Anag.UnitaMisura(DBParams)
        _ClustersPuntiVendita = New Anag.ClusterPrezzi(DBParams)
        _BanchiBilancia = New Anag.BanchiBilancia(DBParams)
        _Produttori = New Anag.Produttori(DBParams)
        _Fornitori = New Anag.Fornitori(DBParams)
        _LayoutEtichette = New Anag.LayoutEtichette(DBParams)
        ' Default standard and offer layouts, used only for articles created automatically from
        ' purchase rows.
        _intIDLayoutEtichettaStandardDefault = _LayoutEtichette.GetDefaultItemID(Sydadex.Anag.LayoutEtichette.TipoLayout.Standard)
        _intIDLayoutEtichettaOffertaDefault = _LayoutEtichette.GetDefaultItemID(Sydadex.Anag.LayoutEtichette.TipoLayout.Offerta)

        '*****
        'ARTICOLI
        _Articoli = New Anag.Articoli.Articoli(DBParams)
        _ArtDateScadenza = New Sydadex.Anag.Articoli.ArtDateScadenza(DBParams)
        _ArticoloStoricoLotti = New Anag.Articoli.ArtStoricoLotti(DBParams)
        _ArticoliFornitore = New Anag.Articoli.ArticoliForn(DBParams)
        _ArticoliFornitorePuntoVendita = New Anag.Articoli.ArticoliFornPV(DBParams)
        _ArticoliFornitorePrezziListino = New Anag.Articoli.ArtFornPrezziListino(DBParams)
        _ArticoloCodiciCassa = New Anag.Articoli.ArtCodiciCassa(DBParams)
        _ArticoloCodiciBilancia = New Anag.Articoli.ArtCodiciBilancia(DBParams)
        _ArticoloEtichetteCodaStampa = New Anag.Articoli.ArtEtichetteCodaStampa(DBParams)
        _ArtPrezziVendCluster = New Anag.Articoli.ArtPrezziVendCluster(DBParams)
        _ArticoloDistinaBaseVendita = New Anag.Articoli.ArtDiBaVend(DBParams)

        '*****
        'OFFERTE, PROMOZIONI, COUPONS
        _TipiOfferta = New Offerte.TipiOfferta(DBParams)
        _Promozioni = New Offerte.Promozioni(DBParams)
        _OfferteTestata = New Offerte.OfferteTestata(DBParams)
        _OfferteDettaglio = New Offerte.OfferteDettaglio(DBParams)
        _Coupons = New Offerte.Coupons(DBParams)
        _CouponMsgScontrino = New Offerte.CouponMsgScontrino(DBParams)
        _CouponSoglieSpesa = New Offerte.CouponSoglieSpesa(DBParams)
        _CouponValoriBeneficio = New Offerte.CouponValoriBeneficio(DBParams)
        _CouponArts = New Offerte.CouponArts(DBParams)
        _CouponRepsCassa = New Offerte.CouponRepsCassa(DBParams)
        _CouponCatTessFid = New Offerte.CouponCatTessFid(DBParams)

        '*****
        'FIDELITY
        _RaccolteFidelity = New Fidelity.RaccolteFid(DBParams)
        _AccumulatoriFidelity = New Fidelity.AccumulatoriFid(DBParams)
        _CategorieTessFid = New Fidelity.CategorieTessFid(DBParams)
        _CircuitiTessFid = New Fidelity.CircuitiTessFid(DBParams)
        _ClientiFid = New Fidelity.ClientiFid(DBParams)
        ' The card collection also receives a binary value from the configuration, so
        ' _Configurazioni must already exist here.
        _TessereFid = New Fidelity.TessereFid(DBParams,
                                              _Configurazioni.GetValBinary(Sydadex.Settings.Configurazioni.TipoConf.generale_apriVenditaSottoScontrino,
                                                                           Sydadex.Settings.Configurazioni.GeneraleAB.apri_vend_sotto_scon_IVA_pers_elem))
        _TessFidMovimenti = New Fidelity.TessFidMovs(DBParams)

        '*****
        'PUNTI CASSA
        _RegistratoriCassa = New Anag.RegsCassa(DBParams)
        _OperatoriRegistratoreCassa = New Anag.OperatoriRegCassa(DBParams)
        _TendersRegistratoreCassa = New Anag.TendersRegCassa(DBParams)
        _Scontrini = New Doc.Scontrini(DBParams)
        _ScontriniDettaglio = New Doc.ScontriniDettaglio(DBParams)
        _RegistratoriCassaEOD = New Anag.RegsCassaEOD(DBParams)
        _RegCassaRiepiloghiIVA = New Anag.RegCassaRiepiloghiIVA(DBParams)

        '*****
        'CONFIGURAZIONI HO.RE.CA.
        _HoReCaCentriPreparazione = New Anag.HoReCaCentriPrep(DBParams)
        _HoReCaReparti = New Anag.HoReCaReparti(DBParams)
        _ArtPVHoReCa = New Anag.Articoli.ArtPVHoReCa(DBParams)
        _ArtPVHoReCaArtComposto = New Anag.Articoli.ArtPVHoReCaArtComposto(DBParams)

        '*****
        'INVENTARI
        _Inventari = New Sydadex.Doc.Inventari(DBParams)
        _ListeInventario = New Sydadex.Doc.InventarioListe(DBParams)
        _ArticoliListaInventario = New Sydadex.Doc.InventarioListaArticoli(DBParams)

        '*****
        'DOCUMENTI D'ACQUISTO
        _DocAcqTestate = New Doc.DocAcqTestate(DBParams)
        _DocAcqRighe = New Doc.DocAcqRighe(DBParams)

        '*****
        'DOCUMENTI DI VENDITA
        _ClientiFatt = New Anag.ClientiFatt(DBParams)
        _DocVendTestate = New Doc.DocVendTestate(DBParams)
        _DocVendRighe = New Doc.DocVendRighe(DBParams)
        _DocVendRiepiloghiIVA = New Doc.DocVendRiepiloghiIVA(DBParams)
        _ClienteFattSchemiPag = New Contabilita.ClienteFattSchemiPag(DBParams)
        '*****
        'DOCUMENTI TRASFERIMENTO MERCI
        _DocTrasfMerciTestate = New Doc.DocTrasfMerciTestate(DBParams)
        _DocTrasfMerciRighe = New Doc.DocTrasfMerciRighe(DBParams)

    End Sub

    '-------------------------------------------------------------------------------

#Region " Dispose "

    Private disposedValue As Boolean

    ''' <summary>
    ''' Standard dispose pattern. When disposing is True, each collection that is not Nothing is
    ''' disposed and cleared. disposedValue then makes later calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)

        If Not disposedValue Then
            If disposing Then
                If _Configurazioni IsNot Nothing Then
                    _Configurazioni.Dispose()
                    _Configurazioni = Nothing
                End If
                If _Nazioni IsNot Nothing Then
                    _Nazioni.Dispose()
                    _Nazioni = Nothing
                End If
                If _PuntiVendita IsNot Nothing Then
                    _PuntiVendita.Dispose()
                    _PuntiVendita = Nothing
                End If
                If _GruppiArticoli IsNot Nothing Then
                    _GruppiArticoli.Dispose()
                    _GruppiArticoli = Nothing
                End If
                If _Provenienze IsNot Nothing Then
                    _Provenienze.Dispose()
                    _Provenienze = Nothing
                End If
                If _Composizioni IsNot Nothing Then
                    _Composizioni.Dispose()
                    _Composizioni = Nothing
                End If
                If _RepartiCassa IsNot Nothing Then
                    _RepartiCassa.Dispose()
                    _RepartiCassa = Nothing
                End If
                If _RepartiStatPV IsNot Nothing Then
                    _RepartiStatPV.Dispose()
                    _RepartiStatPV = Nothing
                End If
                If _Categorie IsNot Nothing Then
                    _Categorie.Dispose()
                    _Categorie = Nothing
                End If
                If _Classi IsNot Nothing Then
                    _Classi.Dispose()
                    _Classi = Nothing
                End If
                If _SottoClassi IsNot Nothing Then
                    _SottoClassi.Dispose()
                    _SottoClassi = Nothing
                End If
                If _AliquoteIVA IsNot Nothing Then
                    _AliquoteIVA.Dispose()
                    _AliquoteIVA = Nothing
                End If
                If _UnitaMisura IsNot Nothing Then
                    _UnitaMisura.Dispose()
                    _UnitaMisura = Nothing
                End If
                If _ClustersPuntiVendita IsNot Nothing Then
                    _ClustersPuntiVendita.Dispose()
                    _ClustersPuntiVendita = Nothing
                End If
                If _BanchiBilancia IsNot Nothing Then
                    _BanchiBilancia.Dispose()
                    _BanchiBilancia = Nothing
                End If
                If _Produttori IsNot Nothing Then
                    _Produttori.Dispose()
                    _Produttori = Nothing
                End If
                If _Fornitori IsNot Nothing Then
                    _Fornitori.Dispose()
                    _Fornitori = Nothing
                End If
                If _LayoutEtichette IsNot Nothing Then
                    _LayoutEtichette.Dispose()
                    _LayoutEtichette = Nothing
                End If
                If _Articoli IsNot Nothing Then
                    _Articoli.Dispose()
                    _Articoli = Nothing
                End If
                If _ArtDateScadenza IsNot Nothing Then
                    _ArtDateScadenza.Dispose()
                    _ArtDateScadenza = Nothing
                End If
                If _ArticoloStoricoLotti IsNot Nothing Then
                    _ArticoloStoricoLotti.Dispose()
                    _ArticoloStoricoLotti = Nothing
                End If
                If _ArticoliFornitore IsNot Nothing Then
                    _ArticoliFornitore.Dispose()
                    _ArticoliFornitore = Nothing
                End If
                If _ArticoliFornitorePuntoVendita IsNot Nothing Then
                    _ArticoliFornitorePuntoVendita.Dispose()
                    _ArticoliFornitorePuntoVendita = Nothing
                End If
                If _ArticoliFornitorePrezziListino IsNot Nothing Then
                    _ArticoliFornitorePrezziListino.Dispose()
                    _ArticoliFornitorePrezziListino = Nothing
                End If
                If _ArticoloCodiciCassa IsNot Nothing Then
                    _ArticoloCodiciCassa.Dispose()
                    _ArticoloCodiciCassa = Nothing
                End If
                If _ArticoloCodiciBilancia IsNot Nothing Then
                    _ArticoloCodiciBilancia.Dispose()
                    _ArticoloCodiciBilancia = Nothing
                End If
                If _ArticoloEtichetteCodaStampa IsNot Nothing Then
                    _ArticoloEtichetteCodaStampa.Dispose()
                    _ArticoloEtichetteCodaStampa = Nothing
                End If
                If _ArtPrezziVendCluster IsNot Nothing Then
                    _ArtPrezziVendCluster.Dispose()
                    _ArtPrezziVendCluster = Nothing
                End If
                If _ArticoloDistinaBaseVendita IsNot Nothing Then
                    _ArticoloDistinaBaseVendita.Dispose()
                    _ArticoloDistinaBaseVendita = Nothing
                End If
                If _TipiOfferta IsNot Nothing Then
                    _TipiOfferta.Dispose()
                    _TipiOfferta = Nothing
                End If
                If _Promozioni IsNot Nothing Then
                    _Promozioni.Dispose()
                    _Promozioni = Nothing
                End If
                If _OfferteTestata IsNot Nothing Then
                    _OfferteTestata.Dispose()
                    _OfferteTestata = Nothing
                End If
                If _OfferteDettaglio IsNot Nothing Then
                    _OfferteDettaglio.Dispose()
                    _OfferteDettaglio = Nothing
                End If
                If _Coupons IsNot Nothing Then
                    _Coupons.Dispose()
                    _Coupons = Nothing
                End If
                If _CouponMsgScontrino IsNot Nothing Then
                    _CouponMsgScontrino.Dispose()
                    _CouponMsgScontrino = Nothing
                End If
                If _CouponSoglieSpesa IsNot Nothing Then
                    _CouponSoglieSpesa.Dispose()
                    _CouponSoglieSpesa = Nothing
                End If
                If _CouponValoriBeneficio IsNot Nothing Then
                    _CouponValoriBeneficio.Dispose()
                    _CouponValoriBeneficio = Nothing
                End If
                If _CouponArts IsNot Nothing Then
                    _CouponArts.Dispose()
                    _CouponArts = Nothing
                End If
                If _CouponRepsCassa IsNot Nothing Then
                    _CouponRepsCassa.Dispose()
                    _CouponRepsCassa = Nothing
                End If
                If _CouponCatTessFid IsNot Nothing Then
                    _CouponCatTessFid.Dispose()
                    _CouponCatTessFid = Nothing
                End If
                If _RaccolteFidelity IsNot Nothing Then
                    _RaccolteFidelity.Dispose()
                    _RaccolteFidelity = Nothing
                End If
                If _AccumulatoriFidelity IsNot Nothing Then
                    _AccumulatoriFidelity.Dispose()
                    _AccumulatoriFidelity = Nothing
                End If
                If _CircuitiTessFid IsNot Nothing Then
                    _CircuitiTessFid.Dispose()
                    _CircuitiTessFid = Nothing
                End If
                If _CategorieTessFid IsNot Nothing Then
                    _CategorieTessFid.Dispose()
                    _CategorieTessFid = Nothing
                End If
                If _ClientiFid IsNot Nothing Then
                    _ClientiFid.Dispose()
                    _ClientiFid = Nothing
                End If
                If _TessereFid IsNot Nothing Then
                    _TessereFid.Dispose()
                    _TessereFid = Nothing
                End If
                If _TessFidMovimenti IsNot Nothing Then
                    _TessFidMovimenti.Dispose()
                    _TessFidMovimenti = Nothing
                End If
                If _RegistratoriCassa IsNot Nothing Then
                    _RegistratoriCassa.Dispose()
                    _RegistratoriCassa = Nothing
                End If
                If _OperatoriRegistratoreCassa IsNot Nothing Then
                    _OperatoriRegistratoreCassa.Dispose()
                    _OperatoriRegistratoreCassa = Nothing
                End If
                If _TendersRegistratoreCassa IsNot Nothing Then
                    _TendersRegistratoreCassa.Dispose()
                    _TendersRegistratoreCassa = Nothing
                End If
                If _Scontrini IsNot Nothing Then
                    _Scontrini.Dispose()
                    _Scontrini = Nothing
                End If
                If _ScontriniDettaglio IsNot Nothing Then
                    _ScontriniDettaglio.Dispose()
                    _ScontriniDettaglio = Nothing
                End If
                If _RegistratoriCassaEOD IsNot Nothing Then
                    _RegistratoriCassaEOD.Dispose()
                    _RegistratoriCassaEOD = Nothing
                End If
                If _HoReCaCentriPreparazione IsNot Nothing Then
                    _HoReCaCentriPreparazione.Dispose()
                    _HoReCaCentriPreparazione = Nothing
                End If
                If _HoReCaReparti IsNot Nothing Then
                    _HoReCaReparti.Dispose()
                    _HoReCaReparti = Nothing
                End If
                If _ArtPVHoReCa IsNot Nothing Then
                    _ArtPVHoReCa.Dispose()
                    _ArtPVHoReCa = Nothing
                End If
                If _ArtPVHoReCaArtComposto IsNot Nothing Then
                    _ArtPVHoReCaArtComposto.Dispose()
                    _ArtPVHoReCaArtComposto = Nothing
                End If
                If _Inventari IsNot Nothing Then
                    _Inventari.Dispose()
                    _Inventari = Nothing
                End If
                If _ListeInventario IsNot Nothing Then
                    _ListeInventario.Dispose()
                    _ListeInventario = Nothing
                End If
                If _ArticoliListaInventario IsNot Nothing Then
                    _ArticoliListaInventario.Dispose()
                    _ArticoliListaInventario = Nothing
                End If
                If _DocAcqTestate IsNot Nothing Then
                    _DocAcqTestate.Dispose()
                    _DocAcqTestate = Nothing
                End If
                If _DocAcqRighe IsNot Nothing Then
                    _DocAcqRighe.Dispose()
                    _DocAcqRighe = Nothing
                End If
                If _ClientiFatt IsNot Nothing Then
                    _ClientiFatt.Dispose()
                    _ClientiFatt = Nothing
                End If
                If _DocVendTestate IsNot Nothing Then
                    _DocVendTestate.Dispose()
                    _DocVendTestate = Nothing
                End If
                If _DocVendRighe IsNot Nothing Then
                    _DocVendRighe.Dispose()
                    _DocVendRighe = Nothing
                End If
                If _DocVendRiepiloghiIVA IsNot Nothing Then
                    _DocVendRiepiloghiIVA.Dispose()
                    _DocVendRiepiloghiIVA = Nothing
                End If
                If _ClienteFattSchemiPag IsNot Nothing Then
                    _ClienteFattSchemiPag.Dispose()
                    _ClienteFattSchemiPag = Nothing
                End If
                If _DocTrasfMerciTestate IsNot Nothing Then
                    _DocTrasfMerciTestate.Dispose()
                    _DocTrasfMerciTestate = Nothing
                End If
                If _DocTrasfMerciRighe IsNot Nothing Then
                    _DocTrasfMerciRighe.Dispose()
                    _DocTrasfMerciRighe = Nothing
                End If
            End If

        End If
        ' Set outside the disposing branch, so a call with False also marks the object as
        ' disposed.
        disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this object; none is declared in this
        ' class.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
