' Imports supplier article catalogues, list prices and promotional offers from many file layouts
' into the article master data, and also applies rows confirmed in a spreadsheet review. The
' public Execute walks every supplier whose file type is not NONDEFINITO. For each folder it sets
' the current supplier, price cluster and store list in shared fields, then hands each matching
' file to the reader chosen by the supplier's file type. Catalogue records mostly follow one
' order: SearchArt resolves the article, CreateNotRegisteredArt creates it when none is found,
' CreateSupplierArt links it to the supplier code, and SavePrzListino stores the price. The
' working records _Articolo and _ArticoloForn are shared by these helpers, so each step relies on
' the one before it. Execute backs up or renames every processed file afterwards.
#Region " Imports "

Imports System.IO
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Settings
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Microsoft.VisualBasic.FileIO
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared.MathFunctions
Imports FatturaElettronica
Imports System.Xml.Serialization
#End Region

''' <summary>
''' Holds open data-access objects for the whole import. An instance is built with the connection
''' parameters, used through Execute or SaveInfoExcel, and then disposed. The private readers rely
''' on the shared supplier, cluster and store fields being set before they run.
''' </summary>
Public Class ImportArtForn
    Implements IDisposable

#Region " Properties "

    ''' <summary>
    ''' Connection parameters kept for the short-lived data-access objects that the offer and store
    ''' blocks open inside Using statements, besides the long-lived ones built in the constructor.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams

    ''' <summary>
    ''' Supplier being imported. Execute sets it per supplier and SaveInfoExcel per row. SearchArt,
    ''' CreateSupplierArt and the ordinability resets read it to key every supplier article.
    ''' </summary>
    Private _Fornitore As Fornitori.Fornitore
    ''' <summary>
    ''' Price cluster the current files belong to. Its ID is part of the list-price key and of every
    ''' sale-price and offer header written by the file readers.
    ''' </summary>
    Private _ClusterPrezzi As ClusterPrezzi.ClusterPrezzi
    ''' <summary>
    ''' IDs of the stores whose IDClusterPrezzi matches the current cluster. It is filled before any
    ''' reader runs and is used to reset or set ordinability per store and, in one reader, as the
    ''' stores that activate a new offer.
    ''' </summary>
    Private _IDsPV As ObjectModel.Collection(Of Integer) = Nothing
    ''' <summary>
    ''' Default VAT rate read once in the constructor. It is used when a spreadsheet rate cannot be
    ''' parsed.
    ''' </summary>
    Private ReadOnly _decAliquotaDefault As Decimal

    ''' <summary>
    ''' When either flag is True, SavePrzListino also passes the saved list price to
    ''' UpdPrzVendCluster. The first flag lets the net purchase price be written; the second lets
    ''' the VAT-inclusive sale price be replaced.
    ''' </summary>
    Public Property ValorizzaPrzAcqPrezziVendCluster As Boolean = False
    Public Property ValorizzaPrzVendPrezziVendCluster As Boolean = False

    ''' <summary>
    ''' Default unit-of-measure and till-department IDs, read once in the constructor.
    ''' CreateNotRegisteredArt falls back to them when the file gives no value or an unknown one.
    ''' </summary>
    Private ReadOnly _intIDUnitaMisuraDefault As Integer
    Private ReadOnly _intIDRepartoCassaDefault As Integer

    ''' <summary>
    ''' Working article and supplier-article records shared by all helpers. SearchArt fills them,
    ''' CreateNotRegisteredArt and CreateSupplierArt register them, and SavePrzListino,
    ''' UpdPrzVendCluster and the offer blocks read their IDs. For this reason every reader calls
    ''' SearchArt before the others for each record.
    ''' </summary>
    Private _Articolo As Anag.Articoli.Articoli.Articolo = New Anag.Articoli.Articoli.Articolo
    Private _ArticoloForn As Anag.Articoli.ArticoliForn.ArticoloForn = New Anag.Articoli.ArticoliForn.ArticoloForn

    ''' <summary>
    ''' Data-access objects opened once in the constructor and released in Dispose. The readers use
    ''' them repeatedly without reopening them.
    ''' </summary>
    Private _RepartiCassa As Anag.RepartiCassa
    Private _Categorie As Anag.Categorie
    Private _Classi As Anag.Classi
    Private _SottoClassi As Anag.SottoClassi
    Private _AliquoteIVA As Anag.AliquoteIVA
    Private _UnitaMisura As Anag.UnitaMisura
    Private _Articoli As Anag.Articoli.Articoli
    Private _ArtCodiciCassa As Anag.Articoli.ArtCodiciCassa
    Private _ArtPrezziVendCluster As Anag.Articoli.ArtPrezziVendCluster
    Private _ArtFornPrezziListino As Anag.Articoli.ArtFornPrezziListino
    Private _ArticoliFornPV As Anag.Articoli.ArticoliFornPV
    Private _ArticoliForn As Anag.Articoli.ArticoliForn
    Private _ArtEtichetteCodaStampa As Anag.Articoli.ArtEtichetteCodaStampa

#End Region

#Region " Methods "

    ''' <summary>
    ''' Resolves the article for one record and leaves it in _Articolo. The supplier code is tried
    ''' first; when it is known, the linked supplier article and its article are loaded, and any new
    ''' pay-desk codes are attached. Otherwise both working records are reset and the pay-desk codes
    ''' are tried in order until one belongs to an article. In that case _ArticoloForn stays reset,
    ''' which is why callers follow with CreateSupplierArt. Callers then read _Articolo.ID and treat
    ''' -1 as not found.
    ''' </summary>
    Private Sub SearchArt(ByVal CodArtForn As String, ByVal CodiciCassa() As String)

        Dim lngIDArticoloForn As Long

        ' GetItemID returns -1 when this supplier has no article with that code, which selects the
        ' search by pay-desk codes.
        lngIDArticoloForn = _ArticoliForn.GetItemID(_Fornitore.ID, CodArtForn)

        If lngIDArticoloForn = -1 Then

            ' Articolo non trovato Per ArtForn

            ' Setto tutti i Dati della struttura Articolo
            _Articolo.SetDefault()
            ' Setto tutti i Dati della struttura ArticoloForn
            _ArticoloForn.SetDefault()

            ' A Nothing or empty list skips the loop; the Else branch resets _Articolo again, so
            ' it stays unresolved.
            If CodiciCassa IsNot Nothing AndAlso CodiciCassa.Length > 0 Then

                For Each CodiceCassa As String In CodiciCassa

                    Dim CodArtCassa As Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
                    CodArtCassa = _ArtCodiciCassa.GetItem(CodiceCassa)

                    ' Only a registered code has an article behind it; for an unknown code
                    ' _Articolo stays as reset and the next code is tried.
                    If CodArtCassa.ID <> -1 Then

                        _Articolo = _Articoli.GetItem(CodArtCassa.IDArt)

                    End If

                    ' Azzero la struttura CodArtCassa
                    CodArtCassa = Nothing

                    ' The first code that leads to an article ends the search, and the remaining
                    ' codes of the same record are registered against that article. For codes {A,
                    ' B} where only B is known, A is added to B's article.
                    If _Articolo.ID <> -1 Then

                        ' Cerco i CodiciCassa Non Registrati (Case Normale)
                        CreateNotRegisteredPayDeskCodes(CodiciCassa)

                        'Una volta Trovato il CodArtCassa, Esco
                        Exit For

                    End If

                Next

            Else

                ' Setto tutti i Dati della struttura Articolo
                _Articolo.SetDefault()

            End If

        Else

            ' articolo trovato
            _ArticoloForn = _ArticoliForn.GetItem(lngIDArticoloForn)

            ' Recupero l'articolo
            _Articolo = _Articoli.GetItem(_ArticoloForn.IDArt)

            ' Cerco i CodiciCassa Non Registrati (Case Criptati Bilance)
            CreateNotRegisteredPayDeskCodes(CodiciCassa)

        End If

    End Sub

    ''' <summary>
    ''' Registers every non-empty code in the list that is not yet known and links it to the current
    ''' _Articolo. Codes already registered are left where they are, even if they belong to another
    ''' article. One record is reused for all inserts and reset before each, so no field carries
    ''' over from the previous code. This must run after _Articolo has its final ID.
    ''' </summary>
    Private Sub CreateNotRegisteredPayDeskCodes(ByVal CodiciCassa() As String)

        If CodiciCassa IsNot Nothing AndAlso CodiciCassa.Length <> 0 Then
            Dim _ArtCodiceCassa As Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
            _ArtCodiceCassa = New Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa

            For Each CodiceCassa As String In CodiciCassa
                If Not String.IsNullOrEmpty(CodiceCassa) Then
                    If _ArtCodiciCassa.GetItemID(CodiceCassa) = -1 Then

                        ' Setto tutti i Dati della struttura ArtCodCassa
                        _ArtCodiceCassa.SetDefault()

                        _ArtCodiceCassa.IDArt = _Articolo.ID
                        _ArtCodiceCassa.Codice = CodiceCassa
                        ' The code type is derived from the code text by the pay-desk code store.
                        _ArtCodiceCassa.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(CodiceCassa)
                        _ArtCodiceCassa.CodStato = ArtCodiceCassa_Stato.ATTIVO
                        _ArtCodiceCassa.Descrizione = String.Empty
                        _ArtCodiceCassa.NumPezzi = 1
                        _ArtCodiceCassa.Prezzo = 0D
                        _ArtCodiceCassa.ScontoVal = 0D
                        ' New codes start active, for one piece, with no price or discount. Their
                        ' last-sale date is the fixed date constant that the readers also use as
                        ' the end date of base prices.
                        _ArtCodiceCassa.DataUltimaVendita = New Date(599266080000000000L)

                        _ArtCodiciCassa.AddItem(_ArtCodiceCassa)

                    End If
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Creates and stores a new article from the file values when SearchArt found none, then
    ''' attaches the record's pay-desk codes to it. Category, class and subclass are resolved in
    ''' that order, each under its parent, and unit and department fall back to the constructor
    ''' defaults. With an empty CodiceArt the store assigns the code, which is read back after
    ''' insertion. Afterwards _Articolo holds the new article, so CreateSupplierArt and
    ''' SavePrzListino act on it.
    ''' </summary>
    Private Sub CreateNotRegisteredArt(ByVal CodiceArt As String, CodiciCassa() As String, ByVal Descrizione As String, ByVal AliquotaIVA As Decimal,
                                       Optional ByVal CodCategoria As String = Nothing, Optional ByVal CodClasse As String = Nothing, Optional ByVal CodSottoClasse As String = Nothing,
                                       Optional ByVal UnitaMisuraConf As String = Nothing, Optional ByVal QtaConf As Decimal = 1D,
                                       Optional ByVal UnitaMisuraAcq As String = Nothing, Optional ByVal CodRepartoCassa As Integer = -1,
                                       Optional ByVal CodTipoVendArt As Articolo_TipoVend = Articolo_TipoVend.PEZZO)

        'Setto valori di default
        _Articolo.SetDefault()

        ' Stato
        _Articolo.CodStato = 998

        ' Codice
        _Articolo.Codice = CodiceArt

        ' Descrizione
        _Articolo.Descrizione = Descrizione

        ' DescrBreve
        _Articolo.DescrBreve = If(_Articolo.Descrizione.Length > 25, _Articolo.Descrizione.Substring(0, 25).Trim(), _Articolo.Descrizione)

        ' Tipo Vendita
        _Articolo.CodTipoVendArt = CodTipoVendArt

        ' IDGruppoArt non assegnato
        _Articolo.IDGruppoArt = -1

        ' IDCategoria
        _Articolo.IDCategoria = _Categorie.GetItemID(CodCategoria, True, Nothing)
        ' IDClasse
        _Articolo.IDClasse = _Classi.GetItemID(_Articolo.IDCategoria, CodClasse, True, Nothing)
        ' IDSottoClasse
        _Articolo.IDSottoClasse = _SottoClassi.GetItemID(_Articolo.IDClasse, CodSottoClasse, True, Nothing)

        ' IDAliquotaIVA
        _Articolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(AliquotaIVA, Nothing, False)

        ' Unità di Vendita
        If String.IsNullOrEmpty(UnitaMisuraConf) Then
            ' No sale unit in the file, so the default unit from the constructor is used.
            _Articolo.IDUnitaMisuraConf = _intIDUnitaMisuraDefault
        Else
            ' An unknown abbreviation yields -1 and is replaced by the default unit just below, so
            ' the sale unit is not stored as -1.
            _Articolo.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(UnitaMisuraConf)
            If _Articolo.IDUnitaMisuraConf = -1 Then
                _Articolo.IDUnitaMisuraConf = _intIDUnitaMisuraDefault
            End If
        End If

        ' Unità di acquisto
        If Not String.IsNullOrEmpty(UnitaMisuraAcq) Then
            ' The purchase unit has no fallback, unlike the sale unit. An unknown abbreviation is
            ' stored as returned, and an empty one leaves the value set by SetDefault.
            _Articolo.IDUnitaMisuraAcq = _UnitaMisura.GetItemIDBySigla(UnitaMisuraAcq)
        End If

        ' IDRepartoCassa
        _Articolo.IDRepartoCassa = If(CodRepartoCassa = -1, _intIDRepartoCassaDefault, _RepartiCassa.GetItemID(CodRepartoCassa, True))

        ' IDProduttore = ID Produttore non in elenco 
        _Articolo.IDProduttore = -1

        ' CodPosizionamento = Nessuno
        _Articolo.CodPosizionamento = Anag.Articoli.Articoli.Posizionamento.NESSUNO
        ' CodStagionalita = Nessuna
        _Articolo.CodStagionalita = Anag.Articoli.Articoli.Stagionalita.NESSUNO

        ' Note = Vuoto
        _Articolo.Nota = String.Empty
        ' Quantità di confezionamento
        _Articolo.QtaConf = QtaConf
        ' PathImageName = immagine non inserita
        _Articolo.PathImmagine = String.Empty

        ' Registro l'articolo
        _Articoli.AddItem(_Articolo)

        ' AddItem has given _Articolo its ID. When no code was supplied, the code generated by the
        ' store is read back so the working record matches the stored one.
        If String.IsNullOrEmpty(CodiceArt) Then
            _Articolo.Codice = _Articoli.GetItemCode(_Articolo.ID)
        End If

        ' This runs after AddItem because the pay-desk codes need the new article's ID.
        CreateNotRegisteredPayDeskCodes(CodiciCassa)

    End Sub

    ' Crea ArtFornitore e NON Previsto
    Private Sub CreateSupplierArt(ByVal CodArtForn As String, ByVal PezziCartone As Integer)

        ' Links the current article to this supplier code only when the link does not exist yet.
        ' An existing link, already loaded by SearchArt, keeps its stored pack count. An empty
        ' supplier code creates nothing and leaves _ArticoloForn as SearchArt left it.
        If Not String.IsNullOrEmpty(CodArtForn) Then
            If _ArticoliForn.GetItemID(_Fornitore.ID, CodArtForn) = -1 Then

                ' Setto tutti i Dati della struttura ArticoloForn
                _ArticoloForn.SetDefault()

                _ArticoloForn.IDFornitore = _Fornitore.ID
                ' Uses _Articolo.ID, so the article must already exist, either found by SearchArt
                ' or created by CreateNotRegisteredArt.
                _ArticoloForn.IDArt = _Articolo.ID
                _ArticoloForn.CodArtForn = CodArtForn
                _ArticoloForn.PezziCartone = PezziCartone
                _ArticoloForn.Attivo = True
                _ArticoloForn.Nota = String.Empty

                ' Registro l'articolo del fornitore
                _ArticoliForn.AddItem(_ArticoloForn)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Upserts one list price for the current supplier article and cluster, keyed by type and
    ''' validity start and end. Re-importing the same line therefore updates the row rather than
    ''' adding another. A zero price or a supplier article with ID -1 writes nothing. Added cost and
    ''' value discount are reset to zero on every save, and the percentage discount is replaced by
    ''' the given text, which is empty when none is passed.
    ''' </summary>
    Private Sub SavePrzListino(ByVal DataInizioValidita As Date, ByVal DataFineValidita As Date,
                               ByVal CodTipo As ArtFornPrezzoListino_Tipo, ByVal Prezzo As Decimal,
                               Optional ByVal PercSconto As String = Nothing, Optional ByVal PrezzoVendIvato As Decimal = 0D)

        If _ArticoloForn.ID <> -1 AndAlso Prezzo <> 0 Then

            ' Registro i dati del prezzo sul cluster, Principale per impostare la percentuale di sconto
            Dim ArtFornPrezzoListino As Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino

            ArtFornPrezzoListino = New Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino

            ' Setto tutti i Dati della struttura localeArtForPrez
            ArtFornPrezzoListino.SetDefault()

            ArtFornPrezzoListino.IDArtForn = _ArticoloForn.ID
            ArtFornPrezzoListino.IDClusterPrezzi = _ClusterPrezzi.ID
            ArtFornPrezzoListino.Tipo = CodTipo
            ArtFornPrezzoListino.DataInizioValidita = DataInizioValidita
            ArtFornPrezzoListino.DataFineValidita = DataFineValidita

            ' The five fields set above form the lookup key. A row with the same dates but a
            ' different type or cluster counts as a separate price.
            ArtFornPrezzoListino.ID = _ArtFornPrezziListino.GetItemID(ArtFornPrezzoListino.IDArtForn, ArtFornPrezzoListino.IDClusterPrezzi, ArtFornPrezzoListino.Tipo, ArtFornPrezzoListino.DataInizioValidita, ArtFornPrezzoListino.DataFineValidita)

            If ArtFornPrezzoListino.ID <> -1 Then
                ' The stored row replaces the new one so the save below updates its existing ID;
                ' its key fields equal those just set.
                ArtFornPrezzoListino = _ArtFornPrezziListino.GetItem(ArtFornPrezzoListino.ID)
            End If

            ArtFornPrezzoListino.Prezzo = Prezzo
            ArtFornPrezzoListino.CostoAggVal = 0D
            ArtFornPrezzoListino.CostoAggPerc = 0D
            ArtFornPrezzoListino.ScontoVal = 0
            ' Normalises Nothing to an empty string so the stored discount text is never Nothing.
            If String.IsNullOrEmpty(PercSconto) Then PercSconto = String.Empty
            ArtFornPrezzoListino.ScontoPerc = PercSconto
            ArtFornPrezzoListino.Nota = String.Empty

            If ArtFornPrezzoListino.ID = -1 Then
                _ArtFornPrezziListino.AddItem(ArtFornPrezzoListino)
            Else
                _ArtFornPrezziListino.UpdItem(ArtFornPrezzoListino)
            End If

            ' The sale-price record is touched only when at least one of the two public flags asks
            ' for it.
            If ValorizzaPrzAcqPrezziVendCluster OrElse ValorizzaPrzVendPrezziVendCluster Then
                ' Registro i dati del cluster
                UpdPrzVendCluster(ArtFornPrezzoListino, PrezzoVendIvato)
            End If

        End If

    End Sub
    ''' <summary>
    ''' Copies a saved list price into the article's cluster sale-price record. Promotional prices,
    ''' and calls without a positive VAT-inclusive price, are ignored. Either update happens only
    ''' when no list price is valid today or when the valid one is the row just saved, so a
    ''' future-dated price does not overwrite the price in force. A changed sale price also queues a
    ''' shelf-label correction.
    ''' </summary>
    Private Sub UpdPrzVendCluster(ByVal ArtFornPrezzoListino As Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino, ByVal PrzVendIvato As Decimal)
        If PrzVendIvato > 0 AndAlso ArtFornPrezzoListino.Tipo <> ArtFornPrezzoListino_Tipo.PROMOZIONALE Then
            ' Registro i dati del cluster

            Dim PrezzoVend As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
            'Cerco di recuperarlo
            PrezzoVend = _ArtPrezziVendCluster.GetItem(_ArticoloForn.IDArt, _ClusterPrezzi.ID)
            ' verifico se ci sono Prezzi NON Validi che debbono essere Sostituiti
            Dim _IDArtFornPrezzoDaAttivare = _ArtFornPrezziListino.GetValidItemID(_ArticoloForn.ID, _ClusterPrezzi.ID, Now.Date)
            ' Sostituisco solo se Riscontro prezzo "InValido"
            If ValorizzaPrzAcqPrezziVendCluster Then
                If _IDArtFornPrezzoDaAttivare = -1 OrElse _IDArtFornPrezzoDaAttivare = ArtFornPrezzoListino.ID Then
                    ' ImportoNetto combines list price, added costs and discounts into the net
                    ' purchase price. SavePrzListino has just zeroed the added costs and the value
                    ' discount, so only the percentage discount text can lower the result.
                    PrezzoVend.PrezzoAcq = ImportoNetto(ArtFornPrezzoListino.Prezzo, ArtFornPrezzoListino.CostoAggVal, ArtFornPrezzoListino.CostoAggPerc, ArtFornPrezzoListino.ScontoVal, ArtFornPrezzoListino.ScontoPerc)
                End If
            End If

            If ValorizzaPrzVendPrezziVendCluster Then
                If _IDArtFornPrezzoDaAttivare = -1 OrElse _IDArtFornPrezzoDaAttivare = ArtFornPrezzoListino.ID Then
                    ' An unchanged sale price queues no label and keeps the stored values.
                    If PrezzoVend.PrezzoVendIvato <> PrzVendIvato Then
                        ' The two comparison arguments tell the label queue the direction of the
                        ' change. A stored 2.50 against a new 2.20 passes True, then False.
                        With _ArtEtichetteCodaStampa
                            ' ----- Segnalo la necessità di corregere l'etichetta sullo scaffale. ----- *
                            ' ----- come Modificato il Prezzo (Automatico Su Importazione) ----- *
                            .SetFlagEtichettaScaffale(_Articolo.ID, 0, False, False, False, False, (PrezzoVend.PrezzoVendIvato > PrzVendIvato), (PrezzoVend.PrezzoVendIvato < PrzVendIvato), False, Nothing, False)
                        End With
                        ' The net price is derived with the VAT rate held on the current article,
                        ' not a rate read from the file.
                        PrezzoVend.PrezzoVend = MenoIVA(PrzVendIvato, _Articolo.AliquotaIVA)
                        PrezzoVend.PrezzoVendIvato = PrzVendIvato
                    End If
                End If
            End If

            ' Once the two guards at the top are met, the record is saved through AddItem whether
            ' or not any field changed.
            _ArtPrezziVendCluster.AddItem(PrezzoVend)

        End If
    End Sub

    ''' <summary>
    ''' Records a recommended VAT-inclusive sale price and its date for the current article and
    ''' cluster. A value replaces the stored one only when its date is later, so an older file
    ''' cannot overwrite a newer recommendation. If the article has no sale price yet, the
    ''' recommendation also becomes its sale price, net of VAT at the given rate. Nothing is saved
    ''' when neither change applies or when the price is not positive.
    ''' </summary>
    Private Sub UpdPrzVendConsigliato(ByVal PrzVendIvato As Decimal, ByVal Data As Date, ByVal AliquotaIVA As Decimal)

        If PrzVendIvato > 0 Then

            Dim Update As Boolean = False
            Dim PrezzoVend As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster

            PrezzoVend = _ArtPrezziVendCluster.GetItem(_Articolo.ID, _ClusterPrezzi.ID)

            ' The comparison is strictly later, so a price dated the same day as the stored one is
            ' ignored.
            If PrezzoVend.PrezzoVendConsigliatoData < Data Then
                PrezzoVend.PrezzoVendConsigliato = PrzVendIvato
                PrezzoVend.PrezzoVendConsigliatoData = Data
                Update = True
            End If

            If PrezzoVend.PrezzoVendIvato = 0 Then
                ' Registro i dati del prezzo sul cluster
                PrezzoVend.PrezzoVendIvato = PrzVendIvato
                PrezzoVend.PrezzoVend = MenoIVA(PrzVendIvato, AliquotaIVA)

                Update = True
            End If

            If Update Then
                _ArtPrezziVendCluster.AddItem(PrezzoVend)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the lookup table for the two-pass layout, with one row per pay-desk code and the
    ''' supplier code it belongs to. The primary key on the pay-desk code lets Rows.Find locate an
    ''' existing code and keeps each code on a single row.
    ''' </summary>
    Private Function InitDatatableCodiciArtCassa() As DataTable

        InitDatatableCodiciArtCassa = New DataTable

        InitDatatableCodiciArtCassa.Columns.Add("CodArtForn", GetType(String))
        InitDatatableCodiciArtCassa.Columns.Add("CodArtCassa", GetType(String))

        InitDatatableCodiciArtCassa.PrimaryKey = New DataColumn() {InitDatatableCodiciArtCassa.Columns("CodArtCassa")}

    End Function

    ''' <summary>
    ''' Reads the first sheet of a spreadsheet catalogue. A row whose F5 cell says DECORRENZA
    ''' supplies the validity start date in F6. Other rows carry the supplier code, description,
    ''' barcode, VAT, price and pack type. With Rifatturazione the supplier code comes from F5
    ''' instead of F1. Every accepted row becomes a base list price with the fixed open end date.
    ''' </summary>
    Private Sub Moderna(ByVal FullFileName As String, Optional ByVal Rifatturazione As Boolean = False)

        If File.Exists(FullFileName) Then

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")

            Dim wExcelFiles As ExcelFiles = New ExcelFiles(FullFileName, False)

            ' Without the expected sheet the method returns early. Execute still backs up or
            ' renames the file afterwards.
            If Not wExcelFiles.SheetExist("Foglio1$") Then
                Log.WriteLog(Log.LevelType.ERRORE, Log.LoggerType.DESK, "File non correttamente formattato.")
                Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, "Importazione annullata.")
                Exit Sub
            End If

            Dim ExcelTable As DataTable
            ExcelTable = wExcelFiles.LoadExcelFileContent("Foglio1$")
            ' An empty or unreadable sheet skips the loop but still logs the end of the import.
            If ExcelTable IsNot Nothing AndAlso ExcelTable.Rows.Count > 0 Then
                For Each Row As DataRow In ExcelTable.Rows

                    ' These Dim statements have no initialiser, so Visual Basic keeps their values
                    ' from the previous row. That is how a date read from a DECORRENZA row stays
                    ' in force for the rows after it.
                    Dim dtDataInizioValidita As Date
                    Dim CodArtForn As String
                    Dim Descrizione As String
                    Dim PzConf As Integer
                    Dim CodiceEAN As String
                    Dim CodiciCassa() As String
                    Dim AliquotaIVA As Decimal
                    Dim Prezzo As Decimal
                    Dim Value As String

                    If Row("F5").ToString.ToUpper.Trim.Equals("DECORRENZA") Then
                        ' The date must match dd/MM/yyyy exactly; any other text falls back to
                        ' today.
                        If Not Date.TryParseExact(Row("F6").ToString.Trim, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dtDataInizioValidita) Then
                            dtDataInizioValidita = Now.Date
                        End If
                    End If

                    If Rifatturazione Then
                        CodArtForn = Row("F5").ToString.Trim
                    Else
                        CodArtForn = Row("F1").ToString.Trim
                    End If

                    Descrizione = Row("F2").ToString.Trim

                    CodiceEAN = Row("F6").ToString.Trim
                    ' A code starting with P is cut to the seven characters after the prefix, so
                    ' P1234567890 becomes 1234567.
                    If CodiceEAN.StartsWith("P") Then
                        CodiceEAN = CodiceEAN.Remove(0, 1)
                        CodiceEAN = CodiceEAN.Substring(0, 7)
                    End If

                    ' A non-numeric code becomes empty. The empty code is still passed on, but
                    ' CreateNotRegisteredPayDeskCodes skips empty codes, so no pay-desk code is
                    ' stored.
                    If Not IsNumeric(CodiceEAN) Then
                        CodiceEAN = String.Empty
                    End If

                    CodiciCassa = {CodiceEAN}

                    ' Estrazione Aliquota
                    Value = Row("F7").ToString.ToUpper.Replace("IVA", String.Empty).Replace("%", String.Empty).Replace(",", ".").Trim
                    ' F7 text such as IVA 22% is reduced to 22 before parsing. Text that still
                    ' fails to parse falls back to the default VAT rate.
                    If Not Decimal.TryParse(Value, AliquotaIVA) Then
                        AliquotaIVA = _decAliquotaDefault
                    End If

                    ' Estrazione Prezzo di Listino
                    If Decimal.TryParse(Row("F8").ToString.Replace(",", String.Empty).Trim, Prezzo) Then
                        ' Formatto prezzo
                        Prezzo /= 1000
                    Else
                        ' The price in F8 has its commas removed and is divided by 1000, so 12,500
                        ' becomes 12500 and then 12.5. An unparsable price is marked -1, and the
                        ' validity check below skips that row.
                        Prezzo = -1D
                    End If

                    ' Verifica Validità Dati
                    If Not String.IsNullOrEmpty(CodArtForn) AndAlso
                                Not String.IsNullOrEmpty(Descrizione) AndAlso
                                Prezzo <> -1D Then

                        ' Creo Struttura Articolo
                        SearchArt(CodArtForn, CodiciCassa)

                        ' creo articolo Non registrato
                        If _Articolo.ID = -1 Then
                            ' The empty code lets the store generate the article code, and
                            ' CodiciCassa is attached to the new article inside this call.
                            CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA)
                        End If

                        ' The pack count comes from F4 only when F3 is PZ, keeping the integer
                        ' part before any comma, so 12,00 gives 12. Other units count as one
                        ' piece.
                        If Row("F3").ToString.ToUpper.Equals("PZ") Then
                            Dim StrPzConf As String
                            StrPzConf = Row("F4").ToString
                            If StrPzConf.IndexOf(",") <> -1 Then
                                StrPzConf = StrPzConf.Substring(0, StrPzConf.IndexOf(","))
                            End If
                            PzConf = Integer.Parse(StrPzConf)
                        Else
                            PzConf = 1
                        End If

                        CreateSupplierArt(CodArtForn, PzConf)

                        ' The fixed date constant as the end date makes this a base price. The
                        ' start date may come from an earlier DECORRENZA row.
                        SavePrzListino(dtDataInizioValidita, New Date(599266080000000000L), ArtFornPrezzoListino_Tipo.BASE, Prezzo, Nothing, 0)

                    End If

                Next
            End If

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

        End If

    End Sub

    ''' <summary>
    ''' Reads a fixed-width text catalogue, one article per line, and then an optional
    ''' semicolon-separated promotion file with a fixed name in the same folder. Execute passes
    ''' ResetInfoOrdinabilita as True only for the folder's first file; it clears this supplier's
    ''' ordinability in every store of the cluster before any line is read. Pay-desk codes on a line
    ''' are moved to that line's article when they are linked elsewhere. Promotion lines become
    ''' offer lines plus promotional list prices.
    ''' </summary>
    Private Sub Gambardella(ByVal FullFileName As String, ByVal ResetInfoOrdinabilita As Boolean)

        If File.Exists(FullFileName) Then

            If ResetInfoOrdinabilita Then
                For i As Integer = 0 To _IDsPV.Count - 1
                    _ArticoliFornPV.ResetOrdinabilita(_Fornitore.ID, _IDsPV(i))
                Next
            End If

            Dim CodArtForn As String = Nothing
            Dim CodiceEan As String = Nothing
            Dim Descrizione As String = Nothing
            Dim AliquotaIVA As Decimal
            Dim PzConf As Integer
            Dim PrezzoListino As Decimal
            Dim PrezzoListinoDataInizio As Date
            Dim PrezzoListinoDataFine As Date

            Dim CodiciCassa() As String

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")

            Using _FileStream As StreamReader = New StreamReader(FullFileName)

                Dim Record As String

                Do

                    Record = _FileStream.ReadLine
                    If Record Is Nothing Then Exit Do

                    Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.DESK, $"Elaborazione Record: {Record}")

                    ' Lettura Informazione Record

                    ' Codice Fornitore
                    CodArtForn = Record.Substring(0, 9).Trim

                    ' Codice EAN
                    CodiceEan = Record.Substring(53, 13).Trim.TrimStart("0"c)
                    ' Leading zeros are removed, and a 10- or 11-digit result gets one zero back.
                    ' A field of 0080012345678 becomes 80012345678 and then 080012345678 before
                    ' the barcode check.
                    If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                        CodiceEan = "0" & CodiceEan
                    End If

                    ' A code that fails the check leaves CodiciCassa as Nothing, so SearchArt uses
                    ' the supplier code alone and no pay-desk code is created.
                    If eBarCode.IsUpcEanOK(CodiceEan) Then
                        CodiciCassa = {CodiceEan}
                    Else
                        CodiciCassa = Nothing
                    End If

                    SearchArt(CodArtForn, CodiciCassa)

                    ' The description (50 characters at 193) and the VAT (two digits at 44) are
                    ' read only when a new article must be created.
                    If _Articolo.ID = -1 Then

                        Descrizione = Record.Substring(193, 50).Trim
                        AliquotaIVA = Decimal.Parse(Record.Substring(44, 2))

                        ' Creo Non Previsto di base
                        CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA)

                    End If

                    ' Each code of the line is relinked to the article resolved for this line when
                    ' it currently points to another one. The previous steps registered any
                    ' unknown code, so GetItemID finds it here.
                    If Not CodiciCassa Is Nothing Then
                        For i As Integer = 0 To CodiciCassa.GetUpperBound(0)
                            Dim _IDArt As Integer = _ArtCodiciCassa.GetItemIDArt(CodiciCassa(i))
                            If _Articolo.ID <> _IDArt Then
                                Dim _ID As Integer = _ArtCodiciCassa.GetItemID(CodiciCassa(i))
                                _ArtCodiciCassa.UpdItemIDArt(_ID, _Articolo.ID)
                            End If
                        Next
                    End If

                    ' The pack count is three digits at 41, read with Integer.Parse, so non-digit
                    ' text raises an exception.
                    PzConf = Integer.Parse(Record.Substring(41, 3))

                    CreateSupplierArt(CodArtForn, PzConf)

                    ' Seven digits at 46 are divided by 10000, so 0125000 gives 12.5.
                    PrezzoListino = Decimal.Parse(Record.Substring(46, 7), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 10000

                    ' The validity start is dd/MM/yyyy text at 153, and the end is the fixed open
                    ' date, so every catalogue line is a base price.
                    PrezzoListinoDataInizio = Date.ParseExact(Record.Substring(153, 10), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

                    SavePrzListino(PrezzoListinoDataInizio, New Date(599266080000000000L), ArtFornPrezzoListino_Tipo.BASE, PrezzoListino, Nothing, 0)

                Loop

            End Using

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

            ' Leggo eventuali Promozioni
#Disable Warning BC42016 ' Conversione implicita da 'String' a 'Char'.
            ' The promotion file is looked up beside the catalogue after the catalogue has been
            ' read.
            Dim _CheckPromoFile As String = Path.Combine(Path.GetDirectoryName(FullFileName), "promogamba.txt")
#Enable Warning BC42016 ' Conversione implicita da 'String' a 'Char'.
            If File.Exists(_CheckPromoFile) Then
                Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file promo '{FullFileName}'.")

                ' One offer header and one offer-line record are reused across all lines. The
                ' header is fetched or created only when the offer code changes, so consecutive
                ' lines of the same offer share it.
                Dim _OffertaTestata As Offerte.OfferteTestata.OffertaTestata = New Offerte.OfferteTestata.OffertaTestata
                Dim _OffertaDettaglio As Offerte.OfferteDettaglio.OffertaDettaglio = New Offerte.OfferteDettaglio.OffertaDettaglio

                'Setto valori di default
                _OffertaTestata.SetDefault()

                Using _OffertaTestata_DB As New Offerte.OfferteTestata(_DBParams)

                    Using _OffertaDettaglio_DB As New Offerte.OfferteDettaglio(_DBParams)

                        Using _FileStream As StreamReader = New StreamReader(_CheckPromoFile)

                            Dim Record As String

                            Do

                                Record = _FileStream.ReadLine
                                If Record Is Nothing Then Exit Do

                                Dim LineaRecord() As String = CType(Record.Split(";"c), String())
                                ' Lines with fewer than 27 fields are ignored.
                                If LineaRecord.Length >= 27 Then
                                    Dim _CodiceOfferta As String

                                    Dim _DataInizioOfferta As Date
                                    Dim _DataFineOfferta As Date
                                    _DataInizioOfferta = Date.ParseExact(LineaRecord(12).Trim, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture)
                                    _DataFineOfferta = Date.ParseExact(LineaRecord(13).Trim, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture)
                                    ' The offer code joins field 1, both dates as yyyyMMdd, and
                                    ' field 14, for example A12-yyyyMMddyyyyMMdd-3. The same offer
                                    ' re-imported therefore maps to the same header.
                                    _CodiceOfferta = $"{LineaRecord(1)}-{_DataInizioOfferta:yyyyMMdd}{_DataFineOfferta:yyyyMMdd}-{LineaRecord(14)}"
                                    ' The first line finds the header still reset, with ID -1.
                                    ' After that, a new lookup happens only when the code differs
                                    ' from the header in hand.
                                    If _OffertaTestata.ID = -1 OrElse _OffertaTestata.Codice <> _CodiceOfferta Then
                                        _OffertaTestata.ID = _OffertaTestata_DB.GetItemID(_CodiceOfferta)
                                        If _OffertaTestata.ID = -1 Then
                                            _OffertaTestata.Codice = _CodiceOfferta
                                            _OffertaTestata.DataInizio = _DataInizioOfferta
                                            _OffertaTestata.DataFine = _DataFineOfferta
                                            _OffertaTestata.IDClusterPrezzi = _ClusterPrezzi.ID
                                            _OffertaTestata.IDPVAttivazione = _IDsPV
                                            ' Rettifico il valore del nome dell'offerta, esempio di nome reale (previsto "LISTINO OFFERTE VE01")
                                            _OffertaTestata.Descrizione = LineaRecord(17).Trim
                                            ' The last four characters of field 17 are removed
                                            ' from the description.
                                            _OffertaTestata.Descrizione = _OffertaTestata.Descrizione.Remove(_OffertaTestata.Descrizione.Length - 4, 4)
                                            _OffertaTestata_DB.AddItem(_OffertaTestata)
                                        Else
                                            _OffertaTestata = _OffertaTestata_DB.GetItem(_OffertaTestata.ID)
                                        End If
                                    End If

                                    ' Accetto solo offerte Aperte
                                    If _OffertaTestata.CodStato = OffertaTestata_Stato.OFFERTA_DINAMICA Then

                                        ' Reset per accepted line so values from the previous
                                        ' offer line do not carry over into a new one. Lines are
                                        ' taken only while the header is in the OFFERTA_DINAMICA
                                        ' state.
                                        _OffertaDettaglio.SetDefault()

                                        ' Carico articolo
                                        ' Codice Fornitore
                                        CodArtForn = LineaRecord(3).Trim

                                        ' Codice EAN
                                        CodiceEan = LineaRecord(4).Trim.TrimStart("0"c)
                                        If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                                            CodiceEan = "0" & CodiceEan
                                        End If

                                        If eBarCode.IsUpcEanOK(CodiceEan) Then
                                            CodiciCassa = {CodiceEan}
                                        Else
                                            CodiciCassa = Nothing
                                        End If

                                        SearchArt(CodArtForn, CodiciCassa)

                                        If _Articolo.ID = -1 Then
                                            ' Promotion lines do not create articles; an unknown
                                            ' article is logged and the line is dropped.
                                            Log.WriteLog(Log.LevelType.ERRORE, Log.LoggerType.DESK, $"Articolo non identificato. Record scartato: {Record}")
                                        Else
                                            _OffertaDettaglio.IDOffertaTestata = _OffertaTestata.ID
                                            _OffertaDettaglio.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.ITEM_ARTICOLO
                                            _OffertaDettaglio.IDEntitaAnag = _Articolo.ID
                                            ' Offer lines are keyed by header, entity type and
                                            ' article, so an article appears once per offer and a
                                            ' repeated line updates it.
                                            _OffertaDettaglio.ID = _OffertaDettaglio_DB.GetItemID(_OffertaDettaglio.IDOffertaTestata, _OffertaDettaglio.CodTipoEntitaAnag, _OffertaDettaglio.IDEntitaAnag)
                                            If _OffertaDettaglio.ID <> -1 Then
                                                _OffertaDettaglio = _OffertaDettaglio_DB.GetItem(_OffertaDettaglio.ID)
                                            End If

                                            _OffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.SCONTO_ARTICOLO
                                            _OffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.ITEM
                                            _OffertaDettaglio.ValAtt = 1D
                                            _OffertaDettaglio.ValAttStep = 1D
                                            ' Field 15 is in thousandths: 1255 becomes 1.255,
                                            ' which is rounded half away from zero to 1.26.
                                            _OffertaDettaglio.ValRicompensa = Math.Round(Decimal.Parse(LineaRecord(15)) / 1000, 2, MidpointRounding.AwayFromZero)
                                            _OffertaDettaglio.PrezzoVend = 0D
                                            _OffertaDettaglio.CodStato = OffertaDettaglio_CodStato.PREVISTO
                                            _OffertaDettaglio.SogliaAtt = 0D
                                            _OffertaDettaglio.SogliaSubtotale = 0D

                                            If _OffertaDettaglio.ID = -1 Then
                                                _OffertaDettaglio_DB.AddItem(_OffertaDettaglio)
                                            Else
                                                _OffertaDettaglio_DB.UpdItem(_OffertaDettaglio)
                                            End If

                                            ' Estrazione Prezzo di Listino
                                            PrezzoListino = Decimal.Parse(LineaRecord(11), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                                            ' The promotional price (field 11, thousandths) is
                                            ' saved as a PROMOZIONALE list row between the dates
                                            ' in fields 20 and 21. It is stored separately from
                                            ' the offer line itself.
                                            PrezzoListinoDataInizio = DateTime.ParseExact(LineaRecord(20).Trim, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture)
                                            PrezzoListinoDataFine = DateTime.ParseExact(LineaRecord(21).Trim, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture)

                                            SavePrzListino(PrezzoListinoDataInizio, PrezzoListinoDataFine, ArtFornPrezzoListino_Tipo.PROMOZIONALE, PrezzoListino, Nothing, 0)

                                        End If

                                    End If

                                End If

                            Loop

                        End Using
                    End Using
                End Using

                ' After all lines are read and the readers are closed, the promotion file is
                ' passed to the backup helper.
                Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
                _SevenZipCompress.BackupFile(_CheckPromoFile, True)

                Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file promo '{FullFileName}'.")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads the Prodotti sheet of a spreadsheet catalogue, taking the validity start from the file
    ''' name. It then imports every PROMO*.XLS workbook in the same folder as monthly offers. The
    ''' offer part sits outside the file-existence check, so it runs on every call that gets past
    ''' the sheet check. Each promotion workbook is backed up after its rows are processed.
    ''' </summary>
    Private Sub ECOR(ByVal FullFileName As String)

        Dim ExcelInfo As DataTable

        If File.Exists(FullFileName) Then

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")

            Dim _ExcelFiles As ExcelFiles = New ExcelFiles(FullFileName, False)

            ' A missing sheet ends the method before the promotion workbooks are read.
            If Not _ExcelFiles.SheetExist("Prodotti$") Then
                Log.WriteLog(Log.LevelType.ERRORE, Log.LoggerType.DESK, "File non correttamente formattato.")
                Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, "Importazione annullata.")
                Exit Sub
            End If

            ExcelInfo = _ExcelFiles.LoadExcelFileContent("Prodotti$")

            Dim _CodArtForn, _Descrizione, _CodiceEan As String
            Dim _Iva As Decimal
            Dim _SiglaUnitaMisura As String
            Dim _QtaUndMisura As String
            Dim _SpaceIndex As Integer
            Dim _Prezzo As Decimal
            Dim _DateInizioValidita As Date
            Dim _PezzCartone As Int32
            Dim _PrezzoVendIvato As Decimal
            Dim CodiciCassa() As String

            ' Lettura Informazione Record
            Try
                ' The start date is the first day of the month named in the file. The last ten
                ' characters must begin with a yyyy_MM block, which loses its underscore and gains
                ' 01 to form yyyyMMdd. A name shorter than ten characters throws inside this Try,
                ' and that case falls back to today, as does an unparsable block.
                Dim FileInfo As String
                FileInfo = Path.GetFileNameWithoutExtension(FullFileName)
                ' Specificare La cultura fa si che il campo Date possa essere Nothing, altrimenti va in eccezione
                If Not Date.TryParseExact(String.Concat(FileInfo.Substring(FileInfo.Length - 10, 7).Replace("_", String.Empty), "01"), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, _DateInizioValidita) Then
                    _DateInizioValidita = Now.Date
                End If
            Catch ex As Exception
                Log.WriteLog(Log.LevelType.ERRORE, Log.LoggerType.DESK, $"Impossibile indetificare la data di decorrenza dal nome IO.File.")
                _DateInizioValidita = Now.Date
            End Try

            If ExcelInfo IsNot Nothing AndAlso ExcelInfo.Rows.Count > 0 Then

                ' The loop starts at 1, so the first row of the sheet data is treated as a header
                ' and skipped.
                For i As Integer = 1 To ExcelInfo.Rows.Count - 1

                    Dim R As DataRow

                    R = ExcelInfo.Rows(i)

                    ' Codice Articolo
                    _CodArtForn = R.Item("F1").ToString.Trim
                    ' Se codice Fornitore NON è valorizzato salto la riga
                    If Not String.IsNullOrEmpty(_CodArtForn) Then

                        _Descrizione = R.Item("F2").ToString.Trim

                        ' Codice EAN
                        _CodiceEan = R.Item("F20").ToString.Trim
                        ' The VAT in F16 is parsed invariantly after commas become dots, so 10,5
                        ' gives 10.5.
                        _Iva = Decimal.Parse(R.Item("F16").ToString.Replace(",", ".").Trim, Globalization.CultureInfo.InvariantCulture)

                        If Not eBarCode.IsUpcEanOK(_CodiceEan) Then
                            ' Cerco in tutti i casi di segnalare barcode ERRATO, le mancate verifiche dei composizionali ANAGRAFICHE CODCASSA
                            _CodiceEan = String.Empty
                        End If

                        ' An empty array, not Nothing, is passed to SearchArt; both leave the
                        ' pay-desk lookup out.
                        If String.IsNullOrEmpty(_CodiceEan) Then
                            CodiciCassa = {}
                        Else
                            CodiciCassa = {_CodiceEan}
                        End If

                        SearchArt(_CodArtForn, CodiciCassa)

                        If _Articolo.ID = -1 Then

                            ' Unità di Acquisto
                            'Es: "BASE 1X6UN PANINI WURSTEL CIR KG0,360´" = US = "GR".
                            _QtaUndMisura = R.Item("F6").ToString.Trim
                            ' Unit and quantity come from F6, split at the first space. The part
                            ' before it, upper-cased, is the unit abbreviation and the rest is the
                            ' quantity. Without a space IndexOf gives -1, so the unit becomes
                            ' empty (the default unit is then used) and the whole text is the
                            ' quantity.
                            _SpaceIndex = _QtaUndMisura.IndexOf(Space(1))
                            _SiglaUnitaMisura = _QtaUndMisura.Substring(0, _SpaceIndex + 1).Trim.ToUpper
                            If _SiglaUnitaMisura.Equals("G") Then
                                ' Mi ritrovo "G" convertilo GR
                                _SiglaUnitaMisura = "GR"
                            End If

                            ' Quantità di Confezionamento
                            ' QtaConfezionamento = Quantità indicata nella Unità di Acquisto. 
                            ' Es: "Base 1X6UN Panini Wurstel Cir Kg0, 360" = 360.
                            _QtaUndMisura = _QtaUndMisura.Remove(0, _SpaceIndex + 1).Trim
                            ' Esempio "Base  1x4x1Kg."
                            ' Esempio 6X75cl
                            _QtaUndMisura = _QtaUndMisura.Replace("ca.", String.Empty).Trim
                            ' A non-numeric quantity such as 6X75 is split at the first X and the
                            ' two sides are multiplied, giving 450. With no X, or with either side
                            ' non-numeric, the quantity becomes 1.
                            If Not IsNumeric(_QtaUndMisura) Then
                                ' tolgo eventuale "6X75CL" in nceCC la quantità "75" 
                                _SpaceIndex = _QtaUndMisura.IndexOf("X", StringComparison.InvariantCultureIgnoreCase)
                                If _SpaceIndex <> -1 Then
                                    Dim _QtaUndMisuraStr As String = _QtaUndMisura.Substring(0, _SpaceIndex).Replace(",", ".").Trim
                                    Dim _QtaConfezStr As String = _QtaUndMisura.Substring(_SpaceIndex + 1, _QtaUndMisura.Length - (_SpaceIndex + 1)).Replace(",", ".").Trim
                                    If IsNumeric(_QtaUndMisuraStr) AndAlso IsNumeric(_QtaConfezStr) Then
                                        _QtaUndMisura = (Decimal.Parse(_QtaUndMisuraStr, Globalization.CultureInfo.InvariantCulture) * Decimal.Parse(_QtaConfezStr, Globalization.CultureInfo.InvariantCulture)).ToString
                                    Else
                                        _QtaUndMisura = "1"
                                    End If
                                Else
                                    _QtaUndMisura = "1"
                                End If
                            End If

                            ' The quantity text, produced by ToString in the current culture, is
                            ' parsed back with the current culture as the pack quantity.
                            CreateNotRegisteredArt(String.Empty, CodiciCassa, _Descrizione, _Iva, Nothing, Nothing, Nothing, _SiglaUnitaMisura, Decimal.Parse(_QtaUndMisura))
                        End If

                        ' Prezzo
                        _Prezzo = Decimal.Parse(R.Item("F12").ToString.Replace(".", String.Empty).Replace(",", ".").Trim, Globalization.CultureInfo.InvariantCulture)

                        ' Pezzi cartone
                        _PezzCartone = Integer.Parse(R.Item("F5").ToString.Trim)

                        ' The price in F12 just above drops dots and turns the comma into a
                        ' decimal point, so 1.234,56 gives 1234.56. F14 is the VAT-inclusive sale
                        ' price; when it does not parse it is 0, and UpdPrzVendCluster then
                        ' ignores it.
                        If Not Decimal.TryParse(R.Item("F14").ToString.Replace(",", ".").Trim, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, _PrezzoVendIvato) Then
                            _PrezzoVendIvato = 0D
                        End If

                        ' The pack count from F5 is used only when the supplier link is created.
                        CreateSupplierArt(_CodArtForn, _PezzCartone)

                        ' The sale price reaches UpdPrzVendCluster through SavePrzListino, and
                        ' only if one of the two public flags is set.
                        SavePrzListino(_DateInizioValidita, New Date(599266080000000000L), ArtFornPrezzoListino_Tipo.BASE, _Prezzo, Nothing, _PrezzoVendIvato)

                    End If

                Next

            End If

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

        End If

        ' Verifica presenza di offerte Promozionali Da Rientro Ufficio Acquisti, File PROMO*.XLS nella stessa cartella
        ' L'offerta Contiene tutte le promozioni valide su tutti i PV del Cluster
        Dim _CultureIT As Globalization.CultureInfo = New Globalization.CultureInfo("it-IT")
        ' These three data-access objects live for the whole promotion pass. The store list
        ' activates new offers in every store of the current cluster.
        Using _PuntoVendita As New Anag.PuntiVendita(_DBParams)
            Using _OffertaTestata_DB As New Offerte.OfferteTestata(_DBParams)
                Using _OffertaDettaglio_DB As New Offerte.OfferteDettaglio(_DBParams)
                    Dim _DateInizioOfferta As Date
                    Dim _DateFineOfferta As Date
                    Dim _CodiceOfferta As String
                    Dim _OffertaTestata As Offerte.OfferteTestata.OffertaTestata = New Offerte.OfferteTestata.OffertaTestata
                    Dim _OffertaDettaglio As Offerte.OfferteDettaglio.OffertaDettaglio = New Offerte.OfferteDettaglio.OffertaDettaglio
                    'Setto valori di default
                    _OffertaTestata.SetDefault()
                    ' Only the top folder of the catalogue file is searched.
                    Dim listOfFiles() As String = Directory.GetFiles(Path.GetDirectoryName(FullFileName), "PROMO*.XLS", System.IO.SearchOption.TopDirectoryOnly)
                    For Each _filename As String In listOfFiles
                        Dim _ExcelFiles As ExcelFiles = New ExcelFiles(_filename, False)
                        ' Each workbook is read from its Promo sheet, and its rows also start at
                        ' index 1.
                        Dim _ExcelInfo = _ExcelFiles.LoadExcelFileContent("Promo$")
                        For i As Integer = 1 To _ExcelInfo.Rows.Count - 1
                            Dim R As DataRow
                            R = _ExcelInfo.Rows(i)
                            ' Rows without a date in F17 are skipped.
                            If Not String.IsNullOrEmpty(R.Item("F17").ToString.Trim) Then
                                'Prelevo il Mese a cui Deve Essere Attribuita la promozione
                                _DateInizioOfferta = DateTime.ParseExact(R.Item("F17").ToString.Trim, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture).AddMonths(1)
                                ' The offer belongs to the month after the F17 date. The date is
                                ' moved one month forward and rebuilt as the first of that month,
                                ' and the end is one day before the following month. A date in
                                ' month M therefore yields an offer covering the whole of month
                                ' M+1.
                                _DateInizioOfferta = DateTime.ParseExact("01" & _DateInizioOfferta.Month.ToString.PadLeft(2, "0"c) & _DateInizioOfferta.Year, "ddMMyyyy", Globalization.CultureInfo.InvariantCulture)
                                _DateFineOfferta = _DateInizioOfferta.AddMonths(1).AddDays(-1)
                                ' F1 picks a one-digit prefix, followed by MMyyyy of the offer
                                ' month. Rows of the same category and month share one code and
                                ' therefore one header.
                                Select Case R.Item("F1").ToString.ToUpper.Trim
                                    Case "CUORE BIO"
                                        _CodiceOfferta = "1" & _DateInizioOfferta.ToString("MMyyyy")
                                    Case "EXTRA VOLANTINO"
                                        _CodiceOfferta = "2" & _DateInizioOfferta.ToString("MMyyyy")
                                    Case "PROMOZIONI PER TUTTI"
                                        _CodiceOfferta = "3" & _DateInizioOfferta.ToString("MMyyyy")
                                    Case Else
                                        _CodiceOfferta = "4" & _DateInizioOfferta.ToString("MMyyyy")
                                End Select
                                ' The header is looked up or created only when this row's code
                                ' differs from the header in hand.
                                If _OffertaTestata.Codice <> _CodiceOfferta Then
                                    _OffertaTestata.ID = _OffertaTestata_DB.GetItemID(_CodiceOfferta)
                                    If _OffertaTestata.ID <> -1 Then
                                        _OffertaTestata = _OffertaTestata_DB.GetItem(_OffertaTestata.ID)
                                    End If
                                    If _OffertaTestata.ID = -1 Then
                                        _OffertaTestata.Codice = _CodiceOfferta
                                        _OffertaTestata.DataInizio = _DateInizioOfferta
                                        _OffertaTestata.DataFine = _DateFineOfferta
                                        _OffertaTestata.IDClusterPrezzi = _ClusterPrezzi.ID
                                        ' New offers are activated for every store whose
                                        ' IDClusterPrezzi is the current cluster.
                                        _OffertaTestata.IDPVAttivazione = _PuntoVendita.GetItemIDs($"{NameOf(Anag.PuntiVendita.PuntoVendita.IDClusterPrezzi)} = {_ClusterPrezzi.ID}")
                                        ' Rettifico il valore del nome dell'offerta, esempio di nome reale (previsto "CUORE BIO LUGLIO 2023") / Promozioni per tutti Luglio 2023
                                        _OffertaTestata.Descrizione = $"{R.Item("F1").ToString.ToUpper.Trim}{_OffertaTestata.DataInizio.ToString(" MMMM yyyy").ToUpper}"
                                        _OffertaTestata_DB.AddItem(_OffertaTestata)
                                    End If
                                End If
                                ' The lookup uses the supplier code in F6 alone, with an empty
                                ' code list, so no pay-desk code is touched. Rows with unknown
                                ' articles are skipped.
                                SearchArt(R.Item("F6").ToString.Trim, {})
                                If _Articolo.ID <> -1 Then
                                    _OffertaDettaglio.SetDefault()
                                    _OffertaDettaglio.IDOffertaTestata = _OffertaTestata.ID
                                    _OffertaDettaglio.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.ITEM_ARTICOLO
                                    _OffertaDettaglio.IDEntitaAnag = _Articolo.ID
                                    _OffertaDettaglio.ID = _OffertaDettaglio_DB.GetItemID(_OffertaDettaglio.IDOffertaTestata, _OffertaDettaglio.CodTipoEntitaAnag, _OffertaDettaglio.IDEntitaAnag)
                                    If _OffertaDettaglio.ID <> -1 Then
                                        _OffertaDettaglio = _OffertaDettaglio_DB.GetItem(_OffertaDettaglio.ID)
                                    End If
                                    'Se uv=Pezzo:
                                    If _Articolo.CodTipoVendArt = Articolo_TipoVend.PEZZO Then
                                        ' Articles sold by the piece get an OFFERTASPECIALE line
                                        ' with the sale price from F14 and the reward from F16.
                                        ' Other sale types get a SCONTO_ARTICOLO line with the
                                        ' reward from F15. Amounts are parsed with it-IT culture,
                                        ' so 1,99 gives 1.99.
                                        _OffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.OFFERTASPECIALE
                                        _OffertaDettaglio.PrezzoVend = Decimal.Parse(R.Item("F14").ToString.Trim, Globalization.NumberStyles.Any, _CultureIT)
                                        _OffertaDettaglio.ValRicompensa = Decimal.Parse(R.Item("F16").ToString.Trim, Globalization.NumberStyles.Any, _CultureIT)
                                    Else
                                        _OffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.SCONTO_ARTICOLO
                                        _OffertaDettaglio.PrezzoVend = 0D
                                        _OffertaDettaglio.ValRicompensa = Decimal.Parse(R.Item("F15").ToString.Trim, Globalization.NumberStyles.Any, _CultureIT)
                                    End If
                                    _OffertaDettaglio.CodStato = OffertaDettaglio_CodStato.PREVISTO
                                    _OffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.ITEM
                                    _OffertaDettaglio.ValAtt = 1D
                                    _OffertaDettaglio.ValAttStep = 1D
                                    _OffertaDettaglio.SogliaAtt = 0D
                                    _OffertaDettaglio.SogliaSubtotale = 0D
                                    If _OffertaDettaglio.ID = -1 Then
                                        _OffertaDettaglio_DB.AddItem(_OffertaDettaglio)
                                    Else
                                        _OffertaDettaglio_DB.UpdItem(_OffertaDettaglio)
                                    End If
                                End If
                            End If
                        Next
                        ' Each workbook is backed up right after its rows, inside the loop.
                        Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
                        _SevenZipCompress.BackupFile(_filename, True)
                    Next
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Reads a fixed-width catalogue in which only lines of exactly 190 characters count, then an
    ''' optional semicolon-separated promotion file with a fixed name in the same folder. Catalogue
    ''' lines follow the usual order of article, supplier link and base price. Promotion lines
    ''' marked V in field 14 become article-discount offer lines under headers coded from fields 0
    ''' and 1.
    ''' </summary>
    Private Sub SidisTelisoftRoma(ByVal FullFileName As String)

        If File.Exists(FullFileName) Then
            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")
            Dim _CheckMasterFile As String
            ' Leggo file di listino
            Using _FileStream As StreamReader = New StreamReader(FullFileName)
                Do
                    _CheckMasterFile = _FileStream.ReadLine
                    If _CheckMasterFile Is Nothing Then Exit Do
                    Dim CodArtForn As String
                    Dim CodiceEan As String
                    Dim CodiciCassa() As String
                    Dim Descrizione As String
                    Dim AliquotaIVA As Decimal
                    Dim PzConf As Integer
                    Dim PrezzoListinoDataInizio As Date
                    Dim PrezzoListino As Decimal
                    ' Lines of any other length are skipped without logging.
                    If _CheckMasterFile.Length.Equals(190) Then
                        ' The supplier code is the raw first nine characters without trimming, so
                        ' any padding is part of the stored code.
                        CodArtForn = _CheckMasterFile.Substring(0, 9)
                        CodiceEan = _CheckMasterFile.Substring(53, 13).TrimStart("0"c)
                        ' As in the other readers, zeros are stripped from the barcode and one
                        ' zero is restored for 10 or 11 digits.
                        If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                            CodiceEan = "0" & CodiceEan
                        End If
                        If eBarCode.IsUpcEanOK(CodiceEan) Then
                            CodiciCassa = {CodiceEan}
                        Else
                            CodiciCassa = Nothing
                        End If
                        SearchArt(CodArtForn, CodiciCassa)

                        If _Articolo.ID = -1 Then
                            ' Creo Non Previsto di base
                            Descrizione = _CheckMasterFile.Substring(9, 30).Trim
                            ' The description (30 characters at 9) and the VAT (two digits at 44)
                            ' are needed only for a new article.
                            AliquotaIVA = Decimal.Parse(_CheckMasterFile.Substring(44, 2))
                            CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA)
                        End If
                        PzConf = Integer.Parse(_CheckMasterFile.Substring(41, 3))
                        CreateSupplierArt(CodArtForn, PzConf)
                        PrezzoListinoDataInizio = Date.ParseExact(_CheckMasterFile.Substring(153, 10), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                        ' The price is seven digits at 46, divided by 10000 and parsed with the
                        ' current culture.
                        PrezzoListino = Decimal.Parse(_CheckMasterFile.Substring(46, 7)) / 10000
                        SavePrzListino(PrezzoListinoDataInizio, New Date(599266080000000000L), ArtFornPrezzoListino_Tipo.BASE, PrezzoListino, Nothing, 0)
                    End If
                Loop
            End Using

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

            ' Leggo eventuali Promozioni Presenti
            Dim _CheckPromoFile As String = Path.Combine(Path.GetDirectoryName(FullFileName), "PROMOSIDIS.TXT")

            If File.Exists(_CheckPromoFile) Then

                Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{_CheckPromoFile}'.")

                Dim _DateInizioOfferta As Date
                Dim _DateFineOfferta As Date
                Dim _CodiceOfferta As String
                Dim _OffertaTestata As Offerte.OfferteTestata.OffertaTestata = New Offerte.OfferteTestata.OffertaTestata
                Dim _OffertaDettaglio As Offerte.OfferteDettaglio.OffertaDettaglio = New Offerte.OfferteDettaglio.OffertaDettaglio

                'Setto valori di default
                _OffertaTestata.SetDefault()

                Using _PuntoVendita As New Anag.PuntiVendita(_DBParams)
                    Using _OffertaTestata_DB As New Offerte.OfferteTestata(_DBParams)
                        Using _OffertaDettaglio_DB As New Offerte.OfferteDettaglio(_DBParams)
                            Using _FileStream As StreamReader = New StreamReader(_CheckPromoFile)

                                Do
                                    _CheckMasterFile = _FileStream.ReadLine
                                    If _CheckMasterFile Is Nothing Then Exit Do
                                    Dim Values() As String = CType(_CheckMasterFile.Split(";"c), String())
                                    ' Only lines flagged V in field 14 are imported.
                                    If Values(14).Trim.ToUpper.Equals("V") Then
                                        _DateInizioOfferta = DateTime.ParseExact(Values(12).Trim, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture)
                                        _DateFineOfferta = DateTime.ParseExact(Values(13).Trim, "dd/MM/yy", Globalization.CultureInfo.InvariantCulture)
                                        ' The header code joins field 0 and field 1 with a hyphen,
                                        ' so 12 and 7 give 12-7.
                                        _CodiceOfferta = String.Concat(Values(0).Trim, "-", Values(1).Trim)
                                        ' The header is reloaded only when the code changes. An
                                        ' existing header keeps its stored dates and description.
                                        If _OffertaTestata.Codice <> _CodiceOfferta Then
                                            _OffertaTestata.ID = _OffertaTestata_DB.GetItemID(_CodiceOfferta)
                                            If _OffertaTestata.ID <> -1 Then
                                                _OffertaTestata = _OffertaTestata_DB.GetItem(_OffertaTestata.ID)
                                            End If
                                            If _OffertaTestata.ID = -1 Then
                                                _OffertaTestata.Codice = _CodiceOfferta
                                                _OffertaTestata.DataInizio = _DateInizioOfferta
                                                _OffertaTestata.DataFine = _DateFineOfferta
                                                _OffertaTestata.IDClusterPrezzi = _ClusterPrezzi.ID
                                                _OffertaTestata.IDPVAttivazione = _PuntoVendita.GetItemIDs($"{NameOf(Anag.PuntiVendita.PuntoVendita.IDClusterPrezzi)} = {_ClusterPrezzi.ID}")
                                                _OffertaTestata.Descrizione = Values(17).Trim
                                                _OffertaTestata_DB.AddItem(_OffertaTestata)
                                            End If
                                        End If
                                        ' Field 3 is the supplier code, with an empty code list;
                                        ' unknown articles are skipped.
                                        SearchArt(Values(3).Trim, {})
                                        If _Articolo.ID <> -1 Then
                                            _OffertaDettaglio.SetDefault()
                                            _OffertaDettaglio.IDOffertaTestata = _OffertaTestata.ID
                                            _OffertaDettaglio.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.ITEM_ARTICOLO
                                            _OffertaDettaglio.IDEntitaAnag = _Articolo.ID
                                            _OffertaDettaglio.ID = _OffertaDettaglio_DB.GetItemID(_OffertaDettaglio.IDOffertaTestata, _OffertaDettaglio.CodTipoEntitaAnag, _OffertaDettaglio.IDEntitaAnag)
                                            If _OffertaDettaglio.ID <> -1 Then
                                                _OffertaDettaglio = _OffertaDettaglio_DB.GetItem(_OffertaDettaglio.ID)
                                            End If
                                            _OffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.SCONTO_ARTICOLO
                                            _OffertaDettaglio.PrezzoVend = 0D
                                            ' Field 15 is in thousandths, without rounding, so
                                            ' 1250 gives 1.25.
                                            _OffertaDettaglio.ValRicompensa = Decimal.Parse(Values(15).ToString.Trim, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                                            _OffertaDettaglio.CodStato = OffertaDettaglio_CodStato.PREVISTO
                                            _OffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.ITEM
                                            _OffertaDettaglio.ValAtt = 1D
                                            _OffertaDettaglio.ValAttStep = 1D
                                            _OffertaDettaglio.SogliaAtt = 0D
                                            _OffertaDettaglio.SogliaSubtotale = 0D
                                            If _OffertaDettaglio.ID = -1 Then
                                                _OffertaDettaglio_DB.AddItem(_OffertaDettaglio)
                                            Else
                                                _OffertaDettaglio_DB.UpdItem(_OffertaDettaglio)
                                            End If
                                        End If
                                    End If
                                Loop

                            End Using

                            ' The backup runs after the promotion file's reader has been closed,
                            ' while the data-access objects are still open.
                            Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
                            _SevenZipCompress.BackupFile(_CheckPromoFile, True)

                        End Using
                    End Using
                End Using

                Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{_CheckPromoFile}'.")

            End If

        End If

    End Sub

    ''' <summary>
    ''' Reads a fixed-width catalogue whose first character gives the record type, then every
    ''' PR*.EXP promotion file in the same folder. Type 1 records carry a full article. Type 8
    ''' records add an extra pay-desk code to the article of the last type 1 record, so they must
    ''' follow it. Promotion files are pipe-separated, with T lines opening an offer header and A
    ''' lines adding articles to it.
    ''' </summary>
    Private Sub SidisWinCosmos(ByVal FullFileName As String)

        If File.Exists(FullFileName) Then

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")

            Dim _CheckMasterFile As String

            ' Leggo file di listino
            Using _FileStream As StreamReader = New StreamReader(FullFileName)

                Do

                    _CheckMasterFile = _FileStream.ReadLine
                    If _CheckMasterFile Is Nothing Then Exit Do

                    Dim CodArtForn As String
                    Dim CodiceEan As String
                    Dim CodiciCassa() As String
                    Dim Descrizione As String
                    Dim AliquotaIVA As Decimal
                    Dim PzConf As Integer
                    Dim PrezzoListinoDataInizio As Date
                    Dim PrezzoListino As Decimal

                    ' Record types other than 1 and 8 are ignored.
                    Select Case _CheckMasterFile.Substring(0, 1)
                        Case "1"
                            ' Leggo codice fornitore "From 148 to 161" e barcode di cassa (7, (13))
                            CodArtForn = _CheckMasterFile.Substring(147, 14)
                            ' The supplier code is 14 untrimmed characters at 147, and the barcode
                            ' is 13 characters at 7.
                            CodiceEan = _CheckMasterFile.Substring(7, 13).Trim.TrimStart("0"c)

                            If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                                CodiceEan = "0" & CodiceEan
                            End If

                            ' A 13-digit code starting with 2 and ending in six zeros is cut to
                            ' its first seven digits, so 2123456000000 becomes 2123456. The check
                            ' below accepts codes that pass either IsUpcEanOK or
                            ' ISBilanciaBarCode.
                            If CodiceEan.Length.Equals(13) AndAlso CodiceEan.StartsWith("2") AndAlso CodiceEan.EndsWith("000000") Then
                                CodiceEan = CodiceEan.Substring(0, 7)
                            End If

                            If eBarCode.IsUpcEanOK(CodiceEan) OrElse eBarCode.ISBilanciaBarCode(CodiceEan) Then
                                CodiciCassa = {CodiceEan}
                            Else
                                CodiciCassa = Nothing
                            End If

                            SearchArt(CodArtForn, CodiciCassa)

                            If _Articolo.ID = -1 Then
                                ' Creo Non Previsto di base
                                Descrizione = _CheckMasterFile.Substring(36, 40).Trim
                                ' The description is 40 characters at 36, and the VAT is two
                                ' digits at 134.
                                AliquotaIVA = Decimal.Parse(_CheckMasterFile.Substring(134, 2))
                                CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA)
                            End If

                            ' The pack count is five digits at 136.
                            PzConf = Integer.Parse(_CheckMasterFile.Substring(136, 5))

                            CreateSupplierArt(CodArtForn, PzConf)

                            ' A T at 179 marks the supplier article as not orderable in every
                            ' store of the cluster, using the fixed date constant.
                            If _CheckMasterFile.Substring(179, 1).Trim.ToUpper.Equals("T") Then
                                For Each _IDPV As Integer In _IDsPV
                                    _ArticoliFornPV.SetInfoOrdinabilità(_ArticoloForn.ID, _IDPV, False, New Date(599266080000000000L))
                                Next
                            End If

                            ' The validity start is yyMMdd right after the type character, and the
                            ' price is eight digits at 106 divided by 10000.
                            PrezzoListinoDataInizio = DateTime.ParseExact(_CheckMasterFile.Substring(1, 6), "yyMMdd", Globalization.CultureInfo.InvariantCulture)

                            PrezzoListino = Decimal.Parse(_CheckMasterFile.Substring(106, 8)) / 10000
                            SavePrzListino(PrezzoListinoDataInizio, New Date(599266080000000000L), ArtFornPrezzoListino_Tipo.BASE, PrezzoListino, Nothing, 0)

                        Case "8"

                            ' Leggo barcode di cassa (7, (13))

                            CodiceEan = _CheckMasterFile.Substring(7, 13).Trim.TrimStart("0"c)

                            If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                                CodiceEan = "0" & CodiceEan
                            End If

                            If CodiceEan.Length.Equals(13) AndAlso CodiceEan.StartsWith("2") AndAlso CodiceEan.EndsWith("000000") Then
                                CodiceEan = CodiceEan.Substring(0, 7)
                            End If

                            ' A type 8 code is registered only if it is unknown. It goes to
                            ' _Articolo, which still holds the article resolved for the preceding
                            ' type 1 record.
                            If eBarCode.IsUpcEanOK(CodiceEan) OrElse eBarCode.ISBilanciaBarCode(CodiceEan) Then
                                If _ArtCodiciCassa.GetItemID(CodiceEan) = -1 Then
                                    CreateNotRegisteredPayDeskCodes({CodiceEan})
                                End If
                            End If

                    End Select

                Loop

            End Using

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

            Dim _OffertaTestata As Offerte.OfferteTestata.OffertaTestata = New Offerte.OfferteTestata.OffertaTestata
            Dim _OffertaDettaglio As Offerte.OfferteDettaglio.OffertaDettaglio = New Offerte.OfferteDettaglio.OffertaDettaglio

            Using _PuntoVendita As New Anag.PuntiVendita(_DBParams)
                Using _OffertaTestata_DB As New Offerte.OfferteTestata(_DBParams)
                    Using _OffertaDettaglio_DB As New Offerte.OfferteDettaglio(_DBParams)
                        ' Every file matching PR*.EXP in the catalogue's folder is read and then
                        ' backed up. Headers and lines are upserted by their codes and keys.
                        Dim ListOfFiles() As String = Directory.GetFiles(Path.GetDirectoryName(FullFileName), "PR*.EXP")
                        For i As Integer = 0 To ListOfFiles.Length - 1
                            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{ListOfFiles(i)}'.")
                            Using _FileStream As StreamReader = New StreamReader(ListOfFiles(i))
                                Do
                                    _CheckMasterFile = _FileStream.ReadLine
                                    If _CheckMasterFile Is Nothing Then Exit Do
                                    ' Blank lines are skipped before splitting.
                                    If Not String.IsNullOrEmpty(_CheckMasterFile) Then
                                        Dim Values() As String = CType(_CheckMasterFile.Split("|"c), String())
                                        Select Case Values(0).Trim.ToUpper
                                            ' A T line resets the header and keys it by the last
                                            ' two digits of its start year, a hyphen, and field 1
                                            ' without leading zeros. Field 1 of 00042 gives yy-42.
                                            Case "T"
                                                _OffertaTestata.SetDefault()
                                                _OffertaTestata.DataInizio = DateTime.ParseExact(Values(3), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                                                _OffertaTestata.DataFine = DateTime.ParseExact(Values(4), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
#Disable Warning BC42016 ' Conversione implicita da 'String' a 'Char'.
                                                _OffertaTestata.Codice = String.Concat(_OffertaTestata.DataInizio.ToString("yy"), "-", Values(1).TrimStart("0"c))
#Enable Warning BC42016 ' Conversione implicita da 'String' a 'Char'.
                                                _OffertaTestata.ID = _OffertaTestata_DB.GetItemID(_OffertaTestata.Codice)
                                                If _OffertaTestata.ID <> -1 Then
                                                    _OffertaTestata = _OffertaTestata_DB.GetItem(_OffertaTestata.ID)
                                                End If
                                                ' New headers get the current cluster, its stores
                                                ' and field 2 as description. An existing header
                                                ' keeps its stored values, including its dates.
                                                If _OffertaTestata.ID = -1 Then
                                                    _OffertaTestata.IDClusterPrezzi = _ClusterPrezzi.ID
                                                    _OffertaTestata.IDPVAttivazione = _PuntoVendita.GetItemIDs($"{NameOf(Anag.PuntiVendita.PuntoVendita.IDClusterPrezzi)} = {_ClusterPrezzi.ID}")
                                                    _OffertaTestata.Descrizione = Values(2).Trim
                                                    _OffertaTestata_DB.AddItem(_OffertaTestata)
                                                End If
                                            ' An A line belongs to the latest T line above it
                                            ' through the shared header record.
                                            Case "A"
                                                _OffertaDettaglio.SetDefault()
                                                Dim CodiceEan As String = Values(3).Trim.TrimStart("0"c)
                                                If CodiceEan.Length.Equals(11) OrElse
                                                   CodiceEan.Length.Equals(10) Then
                                                    CodiceEan = "0" & CodiceEan
                                                End If
                                                ' An invalid barcode is dropped, and the lookup then
                                                ' relies on the supplier code in field 2.
                                                If Not eBarCode.IsUpcEanOK(CodiceEan) Then
                                                    ' Cerco in tutti i casi di segnalare barcode ERRATO, le mancate verifiche dei composizionali ANAGRAFICHE CODCASSA
                                                    CodiceEan = String.Empty
                                                End If
                                                If String.IsNullOrEmpty(CodiceEan) Then
                                                    SearchArt(Values(2).Trim, {})
                                                Else
                                                    SearchArt(Values(2).Trim, {CodiceEan})
                                                End If
                                                If _Articolo.ID <> -1 Then
                                                    _OffertaDettaglio.IDEntitaAnag = _Articolo.ID
                                                    _OffertaDettaglio.IDOffertaTestata = _OffertaTestata.ID
                                                    _OffertaDettaglio.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.ITEM_ARTICOLO
                                                    _OffertaDettaglio.ID = _OffertaDettaglio_DB.GetItemID(_OffertaDettaglio.IDOffertaTestata, _OffertaDettaglio.CodTipoEntitaAnag, _OffertaDettaglio.IDEntitaAnag)
                                                    If _OffertaDettaglio.ID <> -1 Then
                                                        _OffertaDettaglio = _OffertaDettaglio_DB.GetItem(_OffertaDettaglio.ID)
                                                    End If
                                                    _OffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.SCONTO_ARTICOLO
                                                    _OffertaDettaglio.PrezzoVend = 0D
                                                    ' Field 8 is in hundredths, so 150 gives 1.50.
                                                    _OffertaDettaglio.ValRicompensa = Decimal.Parse(Values(8).ToString.Trim, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 100
                                                    _OffertaDettaglio.CodStato = OffertaDettaglio_CodStato.PREVISTO
                                                    _OffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.ITEM
                                                    _OffertaDettaglio.ValAtt = 1D
                                                    _OffertaDettaglio.ValAttStep = 1D
                                                    _OffertaDettaglio.SogliaAtt = 0D
                                                    _OffertaDettaglio.SogliaSubtotale = 0D
                                                    If _OffertaDettaglio.ID = -1 Then
                                                        _OffertaDettaglio_DB.AddItem(_OffertaDettaglio)
                                                    Else
                                                        _OffertaDettaglio_DB.UpdItem(_OffertaDettaglio)
                                                    End If
                                                End If
                                        End Select

                                    End If

                                Loop
                            End Using

                            Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
                            _SevenZipCompress.BackupFile(ListOfFiles(i), True)

                            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{ListOfFiles(i)}'.")

                        Next
                    End Using
                End Using
            End Using

        End If

    End Sub

    ''' <summary>
    ''' Reads a fixed-width catalogue in which each line carries an article, its supplier link and
    ''' one price. The price's validity depends on the price-type character at 153. Prices ending on
    ''' the fixed open date are saved as base prices, and all others as promotional ones. The file
    ''' is backed up here after reading.
    ''' </summary>
    Private Sub CraiTirreno(ByVal FullFileName As String)

        If File.Exists(FullFileName) Then

            Dim EnUsCulturterestInfo As New Globalization.CultureInfo("it-IT")

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")

            Dim Record As String

            Dim CodArtForn As String
            Dim CodiceEan As String
            Dim CodiciCassa() As String
            Dim Descrizione As String
            Dim UnitaMisuraConf As String
            Dim PzConf As Integer
            Dim AliquotaIVA As Decimal
            Dim PrezzoListino As Decimal
            Dim dtDtInizioValidita As Date
            Dim dtDtFineValidita As Date
            Dim CostoAgg As Decimal

            Using _FileStream As StreamReader = New StreamReader(FullFileName)

                Do

                    Record = _FileStream.ReadLine
                    If Record Is Nothing Then
                        Exit Do
                    Else
                        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.DESK, $"Elaborazione Record: {Record}")
                    End If

                    ' The supplier code is 13 characters at 26 with leading zeros removed, and the
                    ' barcode is 13 characters at 13.
                    CodArtForn = Record.Substring(26, 13).TrimStart("0"c)
                    CodiceEan = Record.Substring(13, 13).Trim.TrimStart("0"c)

                    If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                        CodiceEan = "0" & CodiceEan
                    End If

                    If eBarCode.IsUpcEanOK(CodiceEan) Then
                        CodiciCassa = {CodiceEan}
                    Else
                        CodiciCassa = Nothing
                    End If

                    SearchArt(CodArtForn, CodiciCassa)

                    ' New articles take the description (30 at 39), the VAT (2 at 111) and the
                    ' unit (2 at 100) from the line.
                    If _Articolo.ID = -1 Then

                        Descrizione = Record.Substring(39, 30).Trim
                        AliquotaIVA = Decimal.Parse(Record.Substring(111, 2))
                        UnitaMisuraConf = Record.Substring(100, 2).ToUpper.Trim
                        ' The eight characters at 102 are parsed invariantly into CostoAgg and
                        ' passed to CreateNotRegisteredArt in the QtaConf position.
                        CostoAgg = Decimal.Parse(Record.Substring(102, 8), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                        CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA, Nothing, Nothing, Nothing, UnitaMisuraConf, CostoAgg)

                    End If

                    PzConf = Integer.Parse(Record.Substring(140, 3))
                    CreateSupplierArt(CodArtForn, PzConf)

                    ' Type L gives a bounded price. The start comes from 163 (yyMMdd) unless it is
                    ' zero or invalid, in which case the yyyyMMdd date at 3 is used. The end comes
                    ' from 169; when zero or invalid it becomes the fixed open date, which makes
                    ' the row a base price.
                    Select Case Record.Substring(153, 1).ToUpper.Trim
                        Case "L"
                            ' 05	163	      6	 Data inizio valid promo (è data inzio validità del prezzo base)
                            If Record.Substring(163, 6).Equals("000000") OrElse
                                Not Date.TryParseExact(Record.Substring(163, 6), "yyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtDtInizioValidita) Then
                                dtDtInizioValidita = Date.ParseExact(Record.Substring(3, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                            End If
                            ' 06	169	      6	 Data fine val promo (è data fine validità del prezzo base)
                            If Not Record.Substring(169, 6).Equals("000000") AndAlso
                                    Date.TryParseExact(Record.Substring(169, 6), "yyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dtDtFineValidita) Then
                            Else
                                dtDtFineValidita = New Date(599266080000000000L)
                            End If
                        ' Continue Do comes after SearchArt, article creation and
                        ' CreateSupplierArt, so an H line still registers the article and its
                        ' supplier link; only its price is dropped.
                        Case "H"
                            ' IN caso di valore pari a H, per indicare la Fascia Promozionale dal valore a scalare NON vuole rilevare i Prezzi Validi Potenzialmente Prossimi
                            ' The price of an H record is therefore not saved.
                            Continue Do
                        ' Any other type is a base price starting at the yyyyMMdd date at 3, with
                        ' the open end date.
                        Case Else
                            dtDtInizioValidita = Date.ParseExact(Record.Substring(3, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                            dtDtFineValidita = New Date(599266080000000000L)
                    End Select

                    ' Seven characters at 75 are parsed with it-IT culture, where the comma is the
                    ' decimal separator, so 0012,50 gives 12.50.
                    PrezzoListino = Decimal.Parse(Record.Substring(75, 7), Globalization.NumberStyles.Any, EnUsCulturterestInfo)

                    ' Comparing the end with the fixed constant decides the type, so an L line
                    ' without a usable end date becomes a base price.
                    SavePrzListino(dtDtInizioValidita, dtDtFineValidita, If(Date.Compare(dtDtFineValidita, New Date(599266080000000000L)) = 0, ArtFornPrezzoListino_Tipo.BASE, ArtFornPrezzoListino_Tipo.PROMOZIONALE), PrezzoListino, Nothing, 0)

                Loop

            End Using

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

            ' The catalogue is handed to the backup helper here, before Execute applies its own
            ' backup or rename step to the same path.
            Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
            _SevenZipCompress.BackupFile(FullFileName, True)

        End If

    End Sub


#Disable Warning BC30652 ' Il namespace o il tipo 'Xmlns' definito nel modulo '__Microsoft.VisualBasic.Loader.TypeAvailability__' è in conflitto con quello delle librerie importate da '__Microsoft.VisualBasic.Loader.TypeAvailability__'. Il namespace o il tipo in conflitto verranno ignorati.
    ' File Standard in formato XML
    Private Sub OBLEREXCentroSudDismesso(ByVal FullFileName As String)

        ' Deserialises an XML catalogue through OBLEREXCentroSudSerializzazioneXML.Execute and
        ' walks every article in it. Each article can carry several barcodes and several price
        ' lists. Every listed price goes through SavePrzListino and is promotional when FLAG_PROMO
        ' is S.
        Dim FileXml As New OBLEREXCentroSudSerializzazioneXML()
        Dim DatiCedi As OBLEREXCentroSudSerializzazioneXML.DATICEDI = FileXml.Execute(FullFileName)

        Dim EnITculterestInfo As New Globalization.CultureInfo("it-IT")

        For i As Integer = 0 To DatiCedi.DATI.ARTICOLO_TAB.GetUpperBound(0)

            Dim ArticoloCedi As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATIARTICOLO = DatiCedi.DATI.ARTICOLO_TAB(i)

            Dim CodArtForn As String = ArticoloCedi.CODICE_INTERNO_CEDI
            Dim CodiceEan As String

            ' The array starts empty, so GetUpperBound is -1. Each valid barcode grows it by one
            ' with ReDim Preserve; the first gives upper bound 0 and length 1.
            Dim CodiciCassa() As String = {}

            For ii As Integer = 0 To ArticoloCedi.DATI_COMMERCIALI.LISTA_EAN.GetUpperBound(0)
                CodiceEan = ArticoloCedi.DATI_COMMERCIALI.LISTA_EAN(ii).codice_ean
                ' Unlike the fixed-width readers, this one does not strip leading zeros before the
                ' length check.
                If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                    CodiceEan = "0" & CodiceEan
                End If
                If eBarCode.IsUpcEanOK(CodiceEan) Then
                    ReDim Preserve CodiciCassa(CodiciCassa.GetUpperBound(0) + 1)
                    CodiciCassa(CodiciCassa.GetUpperBound(0)) = CodiceEan
                End If
            Next

            SearchArt(CodArtForn, CodiciCassa)

            If _Articolo.ID = -1 Then

                Dim Descrizione As String = ArticoloCedi.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.descrizione.Trim
                Dim AliquotaIVA As Decimal = Decimal.Parse(ArticoloCedi.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.aliquota_iva, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)

                Dim CodTipoVendArt As Articolo_TipoVend
                ' KG selects PESO, LT selects VOLUME, and anything else PEZZO. The unit
                ' abbreviation passed on is always PZ, with quantity one.
                Select Case ArticoloCedi.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.unita_misura.ToUpper
                    Case "KG"
                        CodTipoVendArt = Articolo_TipoVend.PESO
                    Case "LT"
                        CodTipoVendArt = Articolo_TipoVend.VOLUME
                    Case Else
                        CodTipoVendArt = Articolo_TipoVend.PEZZO
                End Select

                CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA, Nothing, Nothing, Nothing, "PZ", Decimal.One, Nothing, -1, CodTipoVendArt)

            End If

            Dim PzConf As Integer
            ' The carton quantity is parsed with it-IT culture. An unparsable value gives 0, which
            ' CreateSupplierArt stores as the pack count of a new link.
            If Not Integer.TryParse(ArticoloCedi.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.quantita_per_collo, Globalization.NumberStyles.Any, EnITculterestInfo, PzConf) Then
                PzConf = 0
            End If
            CreateSupplierArt(CodArtForn, PzConf)

            Dim dtDataInizioValidita As Date
            Dim dtDataFineValidita As Date
            Dim PrezzoBase As Decimal
            For ii As Integer = 0 To ArticoloCedi.DATI_COMMERCIALI.LISTINI.GetUpperBound(0)

                With ArticoloCedi.DATI_COMMERCIALI.LISTINI(ii)

                    dtDataInizioValidita = Date.ParseExact(.DATA_INIZIO_VALIDITA, "dd/MM/yyyy", EnITculterestInfo)
                    ' The end date is parsed only for promotional lists; otherwise the fixed open
                    ' date makes the row a base price.
                    dtDataFineValidita = If(.FLAG_PROMO.ToUpper.Trim.Equals("S"), (Date.ParseExact(.DATA_FINE_VALIDITA, "dd/MM/yyyy", EnITculterestInfo)), New Date(599266080000000000L))
                    ' An unparsable price becomes 0, and SavePrzListino writes nothing for a zero
                    ' price.
                    If Not Decimal.TryParse(.VALORE, Globalization.NumberStyles.Any, EnITculterestInfo, PrezzoBase) Then
                        PrezzoBase = 0D
                    End If

                End With

                SavePrzListino(dtDataInizioValidita, dtDataFineValidita, If(Date.Compare(dtDataFineValidita, New Date(599266080000000000L)) = 0, ArtFornPrezzoListino_Tipo.BASE, ArtFornPrezzoListino_Tipo.PROMOZIONALE), PrezzoBase, Nothing, 0)

            Next

        Next


    End Sub
#Enable Warning BC30652 ' Il namespace o il tipo 'Xmlns' definito nel modulo '__Microsoft.VisualBasic.Loader.TypeAvailability__' è in conflitto con quello delle librerie importate da '__Microsoft.VisualBasic.Loader.TypeAvailability__'. Il namespace o il tipo in conflitto verranno ignorati.

    ''' <summary>
    ''' Reads two sources. Every LISTINI*.CSV in the folder updates recommended sale prices, and the
    ''' named file supplies offer lines in records starting with 73. The CSV lines create missing
    ''' articles and supplier links but save no list price. Offer lines are grouped under headers
    ''' keyed by a 24-character code and are accepted only while the header is in the
    ''' OFFERTA_DINAMICA state.
    ''' </summary>
    Private Sub GruppoDiPalo(ByVal FullFileName As String)

        If File.Exists(FullFileName) Then

            Dim EnITculterestInfo As New Globalization.CultureInfo("it-IT")

            Dim Record As String

            Dim CodArtForn As String
            Dim CodiceEan As String
            Dim CodiciCassa() As String
            Dim Descrizione As String
            Dim UnitaMisuraConf As String
            Dim QtaConf As Decimal
            Dim PzConf As Integer
            Dim AliquotaIVA As Decimal
            Dim dtDtInizioValidita As Date

            ' Only the top folder is searched, and each CSV is backed up after it is read.
            Dim AdditionalFiles() As String = Directory.GetFiles(Path.GetDirectoryName(FullFileName), "LISTINI*.CSV")

            If AdditionalFiles.Length > 0 Then
                Dim _endHeader As Boolean
                Dim _CostoAgg As Decimal
                For Each _fileName As String In AdditionalFiles
                    ' The flag is reset per file, so the first line of each CSV is skipped as a
                    ' header.
                    _endHeader = False
                    Using _FileStream As StreamReader = New StreamReader(_fileName)
                        Do
                            Record = _FileStream.ReadLine
                            If Record Is Nothing Then
                                Exit Do
                            Else
                                If _endHeader Then
                                    Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.DESK, $"Elaborazione Record: {Record}")
                                    ' Fixed positions: the supplier code is 7 characters at 16,
                                    ' the barcode 13 at 0, the VAT 2 at 136, and the pack count 4
                                    ' at 125.
                                    CodArtForn = Record.Substring(16, 7)
                                    CodiceEan = Record.Substring(0, 13).Trim.TrimStart("0"c)
                                    If CodiceEan.Length.Equals(10) OrElse CodiceEan.Length.Equals(11) Then
                                        CodiceEan = "0" & CodiceEan
                                    End If
                                    If eBarCode.IsUpcEanOK(CodiceEan) Then
                                        CodiciCassa = {CodiceEan}
                                    Else
                                        CodiciCassa = Nothing
                                    End If
                                    SearchArt(CodArtForn, CodiciCassa)
                                    ' The VAT is read for every line because UpdPrzVendConsigliato
                                    ' needs it, not only when an article is created.
                                    AliquotaIVA = Decimal.Parse(Record.Substring(136, 2))
                                    If _Articolo.ID = -1 Then
                                        ' A barcode starting with 2 and ending in six zeros makes
                                        ' the new article PESO, with unit KG and quantity one.
                                        ' Otherwise it is PEZZO, with the unit at 65 and the
                                        ' quantity (4 characters at 68) from the line.
                                        Dim CodTipoVendArt As Articolo_TipoVend = If(CodiceEan.StartsWith("2") AndAlso CodiceEan.EndsWith("000000"), Articolo_TipoVend.PESO, Articolo_TipoVend.PEZZO)
                                        Descrizione = Record.Substring(24, 37).Trim
                                        If CodTipoVendArt = Articolo_TipoVend.PEZZO Then
                                            UnitaMisuraConf = Record.Substring(65, 2).ToUpper().Trim
                                            QtaConf = Decimal.Parse(Record.Substring(68, 4), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                                        Else
                                            UnitaMisuraConf = "KG"
                                            QtaConf = Decimal.One
                                        End If
                                        CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA, Nothing, Nothing, Nothing, UnitaMisuraConf, QtaConf, Nothing, -1, CodTipoVendArt)
                                    End If
                                    PzConf = Integer.Parse(Record.Substring(125, 4))
                                    CreateSupplierArt(CodArtForn, PzConf)
                                    ' The recommended price (7 characters at 233, it-IT culture)
                                    ' and its date (dd/MM/yyyy at 211) go to
                                    ' UpdPrzVendConsigliato, which keeps only a newer date.
                                    _CostoAgg = Decimal.Parse(Record.Substring(233, 7), Globalization.NumberStyles.Any, EnITculterestInfo)
                                    dtDtInizioValidita = Date.ParseExact(Record.Substring(211, 10), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                                    UpdPrzVendConsigliato(_CostoAgg, dtDtInizioValidita, AliquotaIVA)
                                Else
                                    _endHeader = True
                                End If
                            End If
                        Loop
                    End Using
                    Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
                    _SevenZipCompress.BackupFile(_fileName, True)
                Next
            End If

            ' The offer part runs whether or not any CSV was found.
            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file OFFERTE '{FullFileName}'.")

            Dim _OffertaTestata As Offerte.OfferteTestata.OffertaTestata = New Offerte.OfferteTestata.OffertaTestata
            Dim _OffertaDettaglio As Offerte.OfferteDettaglio.OffertaDettaglio = New Offerte.OfferteDettaglio.OffertaDettaglio

            'Setto valori di default
            _OffertaTestata.SetDefault()

            ' The store IDs of the current cluster are read once and given to every header created
            ' below.
            Dim _Idspv As ObjectModel.Collection(Of Integer)

            Using _PuntoVendita As New Anag.PuntiVendita(_DBParams)
                _Idspv = _PuntoVendita.GetItemIDs($"{NameOf(Anag.PuntiVendita.PuntoVendita.IDClusterPrezzi)} = {_ClusterPrezzi.ID}")
            End Using

            Using _OffertaTestata_DB As New Offerte.OfferteTestata(_DBParams)

                Using _OffertaDettaglio_DB As New Offerte.OfferteDettaglio(_DBParams)

                    Dim Promo As String
                    Dim ESD As String

                    Using _FileStream As StreamReader = New StreamReader(FullFileName)

                        Do

                            Record = _FileStream.ReadLine

                            If Record Is Nothing Then
                                Exit Do
                            Else
                                Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.DESK, $"Elaborazione Record: {Record}")
                            End If

                            ' Only records starting with 73 are offer lines; other records are
                            ' logged and ignored.
                            If Record.StartsWith("73") Then

                                ' The 24-character code at 184 contains the yyyyMMdd start and end
                                ' dates at 192 and 200. The same promotion with different dates is
                                ' therefore a different header.
                                Promo = Record.Substring(184, 24)
                                If _OffertaTestata.Codice <> Promo Then

                                    _OffertaTestata.ID = _OffertaTestata_DB.GetItemID(Promo)

                                    If _OffertaTestata.ID <> -1 Then
                                        _OffertaTestata = _OffertaTestata_DB.GetItem(_OffertaTestata.ID)
                                    End If

                                    If _OffertaTestata.ID = -1 Then

                                        _OffertaTestata.Codice = Promo
                                        _OffertaTestata.DataInizio = DateTime.ParseExact(Record.Substring(192, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                                        _OffertaTestata.DataFine = DateTime.ParseExact(Record.Substring(200, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                                        _OffertaTestata.IDClusterPrezzi = _ClusterPrezzi.ID
                                        _OffertaTestata.IDPVAttivazione = _Idspv
                                        _OffertaTestata.Descrizione = Record.Substring(35, 22).Trim
                                        _OffertaTestata_DB.AddItem(_OffertaTestata)

                                    End If

                                End If

                                ' Accetto solo offerte Aperte
                                If _OffertaTestata.CodStato = OffertaTestata_Stato.OFFERTA_DINAMICA Then

                                    ' Carico articolo
                                    CodArtForn = Record.Substring(6, 7).Trim
                                    ' The barcode is 13 characters at 231. Codes starting with 2
                                    ' and ending in six zeros are dropped, so only the supplier
                                    ' code is used for them.
                                    CodiceEan = Record.Substring(231, 13).Trim

                                    If CodiceEan.StartsWith("2") AndAlso CodiceEan.EndsWith("000000") Then
                                        CodiceEan = String.Empty
                                    End If

                                    CodiciCassa = If(String.IsNullOrEmpty(CodiceEan), New String() {}, {CodiceEan})

                                    SearchArt(CodArtForn, CodiciCassa)

                                    If _Articolo.ID = -1 Then
                                        ' Unknown articles are created from the offer line itself:
                                        ' description 22 at 13, the VAT value written in the call,
                                        ' unit 2 at 59, and quantity 4 at 61 parsed with the
                                        ' current culture.
                                        CreateNotRegisteredArt(String.Empty, CodiciCassa, Record.Substring(13, 22).Trim, 22, Nothing, Nothing, Nothing, Record.Substring(59, 2).Trim, Decimal.Parse(Record.Substring(61, 4).Trim))
                                    End If

                                    ' A supplier link created from an offer line always gets a
                                    ' pack count of one.
                                    CreateSupplierArt(CodArtForn, 1)

                                    _OffertaDettaglio.SetDefault()

                                    _OffertaDettaglio.IDOffertaTestata = _OffertaTestata.ID
                                    _OffertaDettaglio.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.ITEM_ARTICOLO
                                    _OffertaDettaglio.IDEntitaAnag = _Articolo.ID
                                    _OffertaDettaglio.ID = _OffertaDettaglio_DB.GetItemID(_OffertaDettaglio.IDOffertaTestata, _OffertaDettaglio.CodTipoEntitaAnag, _OffertaDettaglio.IDEntitaAnag)
                                    If _OffertaDettaglio.ID <> -1 Then
                                        _OffertaDettaglio = _OffertaDettaglio_DB.GetItem(_OffertaDettaglio.ID)
                                    End If

                                    ' The character at 244 selects the offer kind. Value 1 is an
                                    ' article discount whose reward is 10 characters at 96 in
                                    ' thousandths, so 1250 gives 1.25. Values 2 and 3 set
                                    ' IDOffertaTestata to -1, so a warning is logged and the save
                                    ' below is skipped. Any other value keeps the type and reward
                                    ' as loaded or reset, and the line is still saved.
                                    ESD = Record.Substring(244, 1)
                                    Select Case ESD
                                        Case "1"
                                            _OffertaDettaglio.CodTipo = OffertaDettaglio_Tipo.SCONTO_ARTICOLO
                                            _OffertaDettaglio.PrezzoVend = 0D
                                            _OffertaDettaglio.ValRicompensa = Decimal.Parse(Record.Substring(96, 10).Trim, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                                        Case "2"
                                            ' NON IMPLEMENTATO
                                            _OffertaDettaglio.IDOffertaTestata = -1
                                            Log.WriteLog(Log.LevelType.WARNING, Log.LoggerType.DESK, $"Importazione Offerte Gruppo Di Palo, Tipo Offerta 2 NON implementato.")
                                        Case "3"
                                            ' NON IMPLEMENTATO
                                            _OffertaDettaglio.IDOffertaTestata = -1
                                            Log.WriteLog(Log.LevelType.WARNING, Log.LoggerType.DESK, $"Importazione Offerte Gruppo Di Palo, Tipo Offerta 3 NON implementato.")
                                    End Select

                                    _OffertaDettaglio.CodStato = OffertaDettaglio_CodStato.PREVISTO
                                    _OffertaDettaglio.CodTipoValAtt = OffertaDettaglio_CodTipoValoreAttivazione.ITEM
                                    _OffertaDettaglio.ValAtt = 1D
                                    _OffertaDettaglio.ValAttStep = 1D
                                    _OffertaDettaglio.SogliaAtt = 0D
                                    _OffertaDettaglio.SogliaSubtotale = 0D

                                    ' se offerta non importata scarto il dettaglio
                                    If Not _OffertaDettaglio.IDOffertaTestata = -1 Then

                                        If _OffertaDettaglio.ID = -1 Then
                                            _OffertaDettaglio_DB.AddItem(_OffertaDettaglio)
                                        Else
                                            _OffertaDettaglio_DB.UpdItem(_OffertaDettaglio)
                                        End If
                                    End If

                                End If

                            End If

                        Loop

                    End Using

                End Using

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Reads one fixed-width file in two passes. The first pass collects E records, which list
    ''' pay-desk codes for a supplier code, into a table keyed by pay-desk code. The second pass
    ''' reads A records and gives each article all codes collected for its supplier code. A code
    ''' listed under several supplier codes ends up with the one read last.
    ''' </summary>
    Private Sub OBLEREXCentroSud(ByVal FullFileName As String)

        If File.Exists(FullFileName) Then

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Inizio importazione file '{FullFileName}'.")

            Dim MyDatatable As DataTable

            Dim Record As String

            ' Instanzio il Datatable
            MyDatatable = InitDatatableCodiciArtCassa()

            Dim CodArtForn As String
            Dim CodiceEan As String

            Using _FileStream As StreamReader = New StreamReader(FullFileName)

                Do
                    Record = _FileStream.ReadLine
                    If Record Is Nothing Then
                        Exit Do
                    Else
                        If Record.StartsWith("E") Then

                            ' Codice Fornitore
                            CodArtForn = Record.Substring(1, 13)

                            ' After the supplier code (13 characters at 1), the rest of the line
                            ' is read in 14-character slots starting at 14.
                            For i As Integer = 14 To Record.Length - 1 Step 14

                                CodiceEan = Record.Substring(i, 14).Trim.TrimStart("0"c)

                                If CodiceEan.Length = 10 OrElse CodiceEan.Length = 11 Then
                                    CodiceEan = "0" & CodiceEan
                                End If

                                ' Codes not starting with 2 must pass the barcode check. A
                                ' 13-digit code starting with 2 keeps its first seven digits when
                                ' it ends in six zeros (2123456000000 gives 2123456) and is
                                ' dropped otherwise. Other codes starting with 2 must pass the
                                ' check.
                                If Not CodiceEan.StartsWith("2") AndAlso Not eBarCode.IsUpcEanOK(CodiceEan) Then
                                    CodiceEan = String.Empty
                                End If

                                If CodiceEan.StartsWith("2") AndAlso CodiceEan.Length = 13 Then
                                    CodiceEan = If(CodiceEan.EndsWith("000000"), CodiceEan.Substring(0, 7), String.Empty)
                                Else
                                    If CodiceEan.StartsWith("2") AndAlso CodiceEan.Length <> 13 AndAlso Not eBarCode.IsUpcEanOK(CodiceEan) Then
                                        CodiceEan = String.Empty
                                    End If
                                End If

                                If Not String.IsNullOrWhiteSpace(CodiceEan) Then
                                    ' Cerco il codice cassa già letto
                                    Dim _TmpDataRow As DataRow = MyDatatable.Rows.Find(CodiceEan)
                                    ' A code seen again is reassigned to the latest supplier code
                                    ' instead of being added twice, which the primary key would
                                    ' refuse.
                                    If _TmpDataRow Is Nothing Then
                                        ' Importo Valore
                                        MyDatatable.Rows.Add(CodArtForn, CodiceEan)
                                    Else
                                        ' Importo valore
                                        _TmpDataRow.Item("CodArtForn") = CodArtForn
                                    End If
                                End If

                            Next


                        End If
                    End If
                Loop
            End Using

            Dim CodiciCassa() As String
            Dim Descrizione As String
            Dim AliquotaIVA As Decimal
            Dim PzConf As Integer
            Dim PrezzoBase As Decimal
            Dim dtDataInizioValidita As Date
            Dim dtDataFineValidita As Date
            Dim PrezzoOfferta As String

            Using _FileStream As StreamReader = New StreamReader(FullFileName)

                Do
                    Record = _FileStream.ReadLine
                    If Record Is Nothing Then
                        Exit Do
                    Else
                        Log.WriteLog(Log.LevelType.DEBUG, Log.LoggerType.DESK, $"Elaborazione Record: {Record}")
                    End If

                    ' In the second pass only A records are articles; E records were handled by
                    ' the first pass.
                    If Record.Substring(0, 1) = "A" Then

                        'Leggo il CodArt
                        CodArtForn = Record.Substring(1, 13).Trim

                        ' Effettuo ricerca su TabCompositoArticolo
                        Dim RowCodCassa As DataRow()
                        ' Single quotes in the supplier code are doubled so the filter expression
                        ' stays valid, for example AB'C becomes AB''C. The code is trimmed here
                        ' but was stored untrimmed in the first pass, so the two match when the 13
                        ' characters carry no padding.
                        RowCodCassa = MyDatatable.Select($"CodArtForn = '{CodArtForn.Replace("'", "''")}'")

                        ' No collected codes gives Nothing; otherwise the array is sized to the
                        ' match count and filled.
                        If RowCodCassa.Count = 0 Then
                            CodiciCassa = Nothing
                        Else
                            ReDim CodiciCassa(RowCodCassa.Count - 1)
                        End If

                        For i As Integer = 0 To RowCodCassa.Count - 1
                            CodiciCassa(i) = RowCodCassa(i).Item("CodArtCassa").ToString
                        Next

                        SearchArt(CodArtForn, CodiciCassa)

                        ' verifico se devo creare o meno l'articolo Non registrato
                        If _Articolo.ID = -1 Then
                            ' creo articolo Non registrato
                            Descrizione = Record.Substring(14, 30).Trim
                            ' New articles take the description (30 characters at 14) and the VAT
                            ' (2 at 318), and are PESO when the two characters at 158 are KG.
                            AliquotaIVA = Decimal.Parse(Record.Substring(318, 2))
                            CreateNotRegisteredArt(String.Empty, CodiciCassa, Descrizione, AliquotaIVA,
                                                            Nothing, Nothing, Nothing, Nothing, Decimal.One, Nothing, -1,
                                                            If(Record.Substring(158, 2) = "KG", Articolo_TipoVend.PESO, Articolo_TipoVend.PEZZO))
                        End If

                        ' The pack count is 3 characters at 194. The base price is 10 characters
                        ' at 184 in thousandths, so 0000012500 gives 12.5.
                        PzConf = Integer.Parse(Record.Substring(194, 3))

                        'Leggo il PzConf e il Fornitore
                        CreateSupplierArt(CodArtForn, PzConf)

                        ' Leggo prezzo base
                        PrezzoBase = Decimal.Divide(Decimal.Parse(Record.Substring(184, 10), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 1000)

                        ' Leggo inizio validità
                        dtDataInizioValidita = Date.ParseExact(Record.Substring(206, 6), "yyMMdd", Globalization.CultureInfo.InvariantCulture)

                        ' Leggo data fine validita
                        PrezzoOfferta = Record.Substring(112, 6)
                        ' The six characters at 112 hold the end date. 000000 means no end and
                        ' gives the fixed open date, hence a base price; a yyMMdd date makes the
                        ' price promotional.
                        If PrezzoOfferta = "000000" Then
                            dtDataFineValidita = New Date(599266080000000000L)
                        Else
                            dtDataFineValidita = Date.ParseExact(PrezzoOfferta, "yyMMdd", Globalization.CultureInfo.InvariantCulture)
                        End If

                        SavePrzListino(dtDataInizioValidita, dtDataFineValidita, If(Date.Compare(dtDataFineValidita, New Date(599266080000000000L)) = 0, ArtFornPrezzoListino_Tipo.BASE, ArtFornPrezzoListino_Tipo.PROMOZIONALE), PrezzoBase, Nothing, 0)

                    End If

                Loop

            End Using

            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Fine importazione file '{FullFileName}'.")

        End If

    End Sub

    ''' <summary>
    ''' Processes every top-level file in one folder that matches the supplier's FileAnag pattern,
    ''' passing each to the reader chosen by the supplier's CodTipoFileAnag. Afterwards each file is
    ''' moved aside. Extensions equal to .ZIP, compared exactly including case, are renamed with an
    ''' E and timestamp prefix; all other files go to the backup helper.
    ''' </summary>
    Private Sub Execute(ByVal PathFileAnagArtForn As String)

        Dim ColFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)

        ColFiles = FileSystem.GetFiles(PathFileAnagArtForn, FileIO.SearchOption.SearchTopLevelOnly, _Fornitore.FileAnag)

        If ColFiles.Count = 0 Then Exit Sub

        For i As Integer = 0 To ColFiles.Count - 1

            Dim FullFileName As String = ColFiles.Item(i)

            Select Case _Fornitore.CodTipoFileAnag

                Case Fornitore_TipoFileAnagArt.MODERNA
                    Moderna(FullFileName)

                Case Fornitore_TipoFileAnagArt.MODERNARI
                    Moderna(FullFileName, True)

                Case Fornitore_TipoFileAnagArt.SIDISTELISOFTROMA
                    SidisTelisoftRoma(FullFileName)

                Case Fornitore_TipoFileAnagArt.ECOR
                    ECOR(FullFileName)

                Case Fornitore_TipoFileAnagArt.GAMBARDELLA
                    ' The reset flag is True only for the first file of the folder, so
                    ' ordinability is cleared once per folder, not once per file.
                    Gambardella(FullFileName, i = 0)

                Case Fornitore_TipoFileAnagArt.SIDISWINCOSMOS
                    SidisWinCosmos(FullFileName)

                Case Fornitore_TipoFileAnagArt.CRAITIRRENO
                    CraiTirreno(FullFileName)

                Case Fornitore_TipoFileAnagArt.SISACENTROSUD_DISMESSO
#Disable Warning BC30652 ' Il namespace o il tipo 'Xmlns' definito nel modulo '__Microsoft.VisualBasic.Loader.TypeAvailability__' è in conflitto con quello delle librerie importate da '__Microsoft.VisualBasic.Loader.TypeAvailability__'. Il namespace o il tipo in conflitto verranno ignorati.
                    OBLEREXCentroSudDismesso(FullFileName)
#Enable Warning BC30652 ' Il namespace o il tipo 'Xmlns' definito nel modulo '__Microsoft.VisualBasic.Loader.TypeAvailability__' è in conflitto con quello delle librerie importate da '__Microsoft.VisualBasic.Loader.TypeAvailability__'. Il namespace o il tipo in conflitto verranno ignorati.

                Case Fornitore_TipoFileAnagArt.GRUPPODIPALO
                    GruppoDiPalo(FullFileName)

                Case Fornitore_TipoFileAnagArt.SISACENTROSUD
                    OBLEREXCentroSud(FullFileName)

            End Select

            ' se zip rinomino il file prefissando una "E" (Evaso) e la data attuale "yyyyMMddHHmmssffff", altrimenti effettuo il backup
            If Path.GetExtension(FullFileName).Equals(".ZIP") Then
                ' The new name is E, the current time as yyyyMMddHHmmssffff, an underscore and the
                ' original name. RenameFile takes only the name, so the file stays in its folder.
                Dim NewFullFileName As String = $"E{Now:yyyyMMddHHmmssffff}_{Path.GetFileName(FullFileName)}"
                FileSystem.RenameFile(FullFileName, NewFullFileName)
            Else

                ' Effettuo backup
                Dim _SevenZipCompress As SevenZipCompress = New SevenZipCompress()
                _SevenZipCompress.BackupFile(FullFileName, True)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Entry point of the batch import. It reads all price clusters once, then every supplier whose
    ''' CodTipoFileAnag is not NONDEFINITO. With a single cluster the supplier folder itself is
    ''' processed; with several, each cluster has its own subfolder named by its code. _Fornitore,
    ''' _ClusterPrezzi and _IDsPV are set before each folder so the readers use them. One Try wraps
    ''' everything, so an exception is logged and stops all remaining suppliers and clusters.
    ''' </summary>
    Public Sub Execute()

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, "Inizio importazione anagrafica articoli fornitori.")

        Try

            Using _PuntoVendita As New Anag.PuntiVendita(_DBParams)

                Using _ClusterPrezziDB As New Anag.ClusterPrezzi(_DBParams)

                    Using _Fornitori As New Anag.Fornitori(_DBParams)

                        Dim ColClusterPrezzi As ObjectModel.Collection(Of Integer)
                        ColClusterPrezzi = _ClusterPrezziDB.GetItemIDs()

                        ' {1:D} writes the enum as its integer value, which gives a filter of the
                        ' form CodTipoFileAnag <> n.
                        Dim whereclause As String = String.Format("{0} <> {1:D}", NameOf(Anag.Fornitori.Fornitore.CodTipoFileAnag), Fornitore_TipoFileAnagArt.NONDEFINITO)

                        Dim IDsFornitori As ObjectModel.Collection(Of Integer) = _Fornitori.GetItemIDs(whereclause)
                        For Each IDFornitore As Integer In IDsFornitori
                            _Fornitore = _Fornitori.GetItem(IDFornitore)
                            Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Elaborazione Fornitore '{_Fornitore.Codice}'.")
                            ' Exactly one cluster selects the single-folder layout. With zero
                            ' clusters the Else loop has nothing to iterate.
                            If ColClusterPrezzi.Count.Equals(1) Then
                                ' A missing folder is created; an empty folder yields no files,
                                ' and Execute returns at once.
                                If Not Directory.Exists(_Fornitore.PathFileAnag) Then Directory.CreateDirectory(_Fornitore.PathFileAnag)
                                _ClusterPrezzi = _ClusterPrezziDB.GetItem(ColClusterPrezzi.Item(0))
                                _IDsPV = _PuntoVendita.GetItemIDs(String.Format("{0} = {1}", NameOf(PuntiVendita.PuntoVendita.IDClusterPrezzi), _ClusterPrezzi.ID))
                                Execute(_Fornitore.PathFileAnag)
                            Else
                                For Each IDClusterPrezzi As Integer In ColClusterPrezzi
                                    _ClusterPrezzi = _ClusterPrezziDB.GetItem(IDClusterPrezzi)
                                    _IDsPV = _PuntoVendita.GetItemIDs($"{NameOf(PuntiVendita.PuntoVendita.IDClusterPrezzi)} = {_ClusterPrezzi.ID}")
                                    Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, $"Elaborazione ClusterPV '{_ClusterPrezzi.Codice}'.")
                                    ' The cluster code is padded to four characters, so code 7
                                    ' gives subfolder 0007, and a longer code is used unchanged.
                                    Dim pathFileAnagForClusterPV As String = Path.Combine(_Fornitore.PathFileAnag, _ClusterPrezzi.Codice.PadLeft(4, "0"c))
                                    If Not Directory.Exists(pathFileAnagForClusterPV) Then Directory.CreateDirectory(pathFileAnagForClusterPV)
                                    Execute(pathFileAnagForClusterPV)
                                Next
                            End If

                        Next

                    End Using

                End Using

            End Using

        Catch ex As Exception
            ' The message goes to the desk log, and the full exception goes to the debug log.
            Log.WriteLog(Log.LevelType.ERRORE, Log.LoggerType.DESK, ex.Message)
            Log.WriteLog(Log.LevelType.ERRORE, Log.LoggerType.DEBUG, Nothing, ex)
        End Try

        Log.WriteLog(Log.LevelType.INFO, Log.LoggerType.DESK, "Fine importazione anagrafica articoli fornitori.")

    End Sub

    ''' <summary>
    ''' Applies reviewed spreadsheet rows, those with ChkResponse True, to articles, supplier links,
    ''' list prices and cluster sale prices, using the columns named 001 to 033. Unlike the file
    ''' readers, it can update existing records according to the flags in ImpExcelTestata. The
    ''' cluster comes from the header rather than from _ClusterPrezzi. Each row ends by making the
    ''' supplier article orderable in every store of that cluster and setting the article status to
    ''' PREVISTO.
    ''' </summary>
    Public Sub SaveInfoExcel(ByVal ImpExcelTestata As Anag.ImpExcelTestate.ImpExcelTestata, ByVal ExcelInfo As DataTable)

        Dim _AliquotaIVA As Anag.AliquoteIVA.AliquotaIVA
        _AliquotaIVA = New Anag.AliquoteIVA.AliquotaIVA

        Dim _ArtFornPrezzoListino As Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
        _ArtFornPrezzoListino = New Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino

        Dim _ArtPrezzoVendCluster As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
        _ArtPrezzoVendCluster = New Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster

        Dim EscludiPromo As Boolean
        Dim Descrizione, CodiceEan As String
        Dim IDRepartoCassa As Integer
        Dim UnitaMisuraConf As String
        Dim AliquotaIVA As Decimal
        Dim Value As String

        Using _PuntoVendita As New Anag.PuntiVendita(_DBParams)
            ' Stores of the header's cluster, used below for the ordinability reset and settings.
            _IDsPV = _PuntoVendita.GetItemIDs($"{NameOf(PuntiVendita.PuntoVendita.IDClusterPrezzi)} = {ImpExcelTestata.IDClusterPrezzi}")
        End Using


        Using _Fornitori As New Anag.Fornitori(_DBParams)

            Using _RepartoCassa As New Anag.RepartiCassa(_DBParams)

                Dim DataRowForn() As DataRow

                ' Leggo solo le respons
                DataRowForn = ExcelInfo.Select($"{"ChkResponse"} = True")

                ' Ciclo le Righe
                For i As Integer = 0 To DataRowForn.GetUpperBound(0)

                    Dim Row As DataRow
                    Row = DataRowForn(i)

                    ' Le informazioni salvate sono PER OGNI RIGA quindi bisogna settare i dati del fornitore prima di analizzare la riga proposta
                    Dim CodFornitore As String
                    CodFornitore = Row("001").ToString
                    ' The supplier is reloaded only when the row's code in 001 differs from the
                    ' one in hand, so rows grouped by supplier cause one lookup and one reset per
                    ' supplier. On each change the list-row numbers are reset and, if
                    ' AzzeraOrdinabilita is set, ordinability is cleared in every store.
                    If _Fornitore.ID = -1 OrElse Not _Fornitore.Codice.Equals(CodFornitore) Then
                        _Fornitore = _Fornitori.GetItem(_Fornitori.GetItemID(CodFornitore, True))
                        ' Resetto le Prorieta numero comunque, a prescindere dalla gestione ordinabilita
                        _ArticoliForn.ResetNumeroRigaListino(_Fornitore.ID)
                        ' azzeramento e previsto
                        If ImpExcelTestata.AzzeraOrdinabilita Then
                            Dim _IDOrdinabilita As Integer
                            For Each _IDOrdinabilita In _IDsPV
                                _ArticoliFornPV.ResetOrdinabilita(_Fornitore.ID, _IDOrdinabilita)
                            Next
                        End If
                    End If


                    ' Gestione Aliquota Iva
                    '==============================================================
                    ' Carico l'aliquota
                    AliquotaIVA = CDec(Row("008"))

                    ' The VAT record is reloaded only when the rate in 008 differs from the one in
                    ' hand.
                    If _AliquotaIVA.ID = -1 OrElse _AliquotaIVA.Aliquota <> AliquotaIVA Then
                        ' Ricarico l'aliquota
                        _AliquotaIVA = _AliquoteIVA.GetItem(_AliquoteIVA.GetItemID(AliquotaIVA, Nothing, True))
                    End If

                    ' Gestisco artForn 002, ArtCodCassa 006
                    '=================================================================
                    ' Analizzo per ogni riga codice fornitore e Codice Cassa
                    Dim CodArtForn As String = Row("002").ToString.Trim
                    Dim CodArtCassa As String = Row("006").ToString.Trim

                    ' Reparto cassa 011
                    Value = Row("011").ToString.Trim
                    ' An empty department in 011 gives -1, which CreateNotRegisteredArt maps to
                    ' the default department.
                    IDRepartoCassa = If(String.IsNullOrEmpty(Value), -1, Integer.Parse(Value))

                    ' Verifico presenza ArtForn e ArtCodCassa
                    SearchArt(CodArtForn, If(String.IsNullOrEmpty(CodArtCassa), New String() {}, {CodArtCassa}))

                    Descrizione = Row("003").ToString.Trim
                    UnitaMisuraConf = Row("004").ToString.Trim
                    ' The unit in 004 is appended to the description, so PASTA and 500G give PASTA
                    ' 500G. This text is used for new articles and, when flagged, for existing
                    ' ones and the supplier link.
                    If Not String.IsNullOrEmpty(UnitaMisuraConf) Then
                        Descrizione &= Space(1) & UnitaMisuraConf
                    End If

                    ' Gestione Campi Articolo
                    If _Articolo.ID = -1 Then

                        ' Cerco di risalire al Tipo di vendita
                        Dim TipoVend As Articolo_TipoVend

                        ' LUNGHEZZA maps to SUPERFICIE, and unknown or empty values mean PEZZO.
                        Select Case Row("007").ToString.Trim
                            Case "PESO"
                                TipoVend = Articolo_TipoVend.PESO
                            Case "VOLUME"
                                TipoVend = Articolo_TipoVend.VOLUME
                            Case "LUNGHEZZA"
                                TipoVend = Articolo_TipoVend.SUPERFICIE
                            Case Else
                                TipoVend = Articolo_TipoVend.PEZZO
                        End Select

                        ' creazione articolo
                        CreateNotRegisteredArt(
                            String.Empty,
                            If(String.IsNullOrEmpty(CodArtCassa), New String() {}, {CodArtCassa}),
                            Descrizione,
                            _AliquotaIVA.Aliquota,
                            Row("012").ToString.Trim,
                            Row("013").ToString.Trim,
                            Nothing,
                            Row("009").ToString.Trim,
                            CDec(Row("028")),
                            Row("026").ToString.Trim,
                            IDRepartoCassa,
                            TipoVend)

                    Else

                        ' Articolo Registrato
                        ' Check Descrizione
                        EscludiPromo = False
                        ' Each flag overwrites one part of the existing article. EscludiPromo
                        ' records only that something changed, so UpdItem runs only in that case.
                        If ImpExcelTestata.UsaDescrArtForn Then
                            _Articolo.Descrizione = Descrizione
                            EscludiPromo = True
                        End If
                        If ImpExcelTestata.UsaUnitaMisuraConf Then
                            ' An unknown sale unit falls back to the default unit, and so does an
                            ' unknown purchase unit below.
                            _Articolo.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(Row("009").ToString.Trim)
                            If _Articolo.IDUnitaMisuraConf = -1 Then
                                _Articolo.IDUnitaMisuraConf = _intIDUnitaMisuraDefault
                            End If
                            EscludiPromo = True
                        End If
                        If ImpExcelTestata.UsaUnitaMisuraAcq Then
                            _Articolo.IDUnitaMisuraAcq = _UnitaMisura.GetItemIDBySigla(Row("026").ToString.Trim)
                            If _Articolo.IDUnitaMisuraAcq = -1 Then
                                _Articolo.IDUnitaMisuraAcq = _intIDUnitaMisuraDefault
                            End If
                            EscludiPromo = True
                        End If
                        If ImpExcelTestata.UsaAlberoMerceologico Then
                            ' CodiceEan is reused here to hold the category code (012) and the
                            ' class code (013). An empty category clears both category and class
                            ' to -1, and an empty class clears only the class.
                            CodiceEan = Row("012").ToString.Trim
                            _Articolo.IDCategoria = If(String.IsNullOrEmpty(CodiceEan), -1, _Categorie.GetItemID(CodiceEan))
                            CodiceEan = Row("013").ToString.Trim
                            _Articolo.IDClasse = If(_Articolo.IDCategoria = -1 OrElse String.IsNullOrEmpty(CodiceEan), -1, _Classi.GetItemID(_Articolo.IDCategoria, CodiceEan))
                            EscludiPromo = True
                        End If
                        If EscludiPromo Then
                            _Articoli.UpdItem(_Articolo)
                        End If

                    End If

                    ' Gestione Articolo ArtForn, riga nuova o aggiornamento
                    '=================================================================
                    CreateSupplierArt(CodArtForn, If(String.IsNullOrEmpty(Row("010").ToString), 1, CInt(Row("010"))))

                    ' With SpostaCodiciCassa, the pay-desk code in 006 is moved to this row's
                    ' article when it currently points elsewhere.
                    If ImpExcelTestata.SpostaCodiciCassa Then
                        If _ArtCodiciCassa.GetItemIDArt(CodArtCassa) <> _Articolo.ID Then
                            _ArtCodiciCassa.UpdItemIDArt(_ArtCodiciCassa.GetItemID(CodArtCassa), _Articolo.ID)
                        End If
                    End If

                    ' Preso l'articolo verifico se recuperare il record altrimenti la riga è da creare e importare
                    _ArticoloForn.IDFornitore = _Fornitore.ID
                    _ArticoloForn.CodArtForn = CodArtForn
                    ' After CreateSupplierArt the link exists, so this reload gets the stored
                    ' record, which is then overwritten with the row's values and updated. The two
                    ' assignments above only feed the lookup key.
                    _ArticoloForn = _ArticoliForn.GetItem(_ArticoliForn.GetItemID(_ArticoloForn.IDFornitore, _ArticoloForn.CodArtForn))
                    ' SpostaCodiciArtForn moves the supplier link to this row's article.
                    If ImpExcelTestata.SpostaCodiciArtForn Then
                        _ArticoloForn.IDArt = _Articolo.ID
                    End If

                    If ImpExcelTestata.ImportaDescArtForn Then
                        _ArticoloForn.Descrizione = Descrizione
                    End If

                    Value = Row("025").ToString
                    ' The list-row number comes from 025, and empty means 0.
                    _ArticoloForn.NumRigaListino = If(String.IsNullOrEmpty(Value), 0, Integer.Parse(Value))

                    ' Pezzi cartone
                    Value = Row("010").ToString
                    _ArticoloForn.PezziCartone = If(String.IsNullOrEmpty(Value), 1, Integer.Parse(Value))
                    ' The pack count comes from 010; empty, zero or negative values become 1.
                    If _ArticoloForn.PezziCartone <= 0 Then _ArticoloForn.PezziCartone = 1

                    _ArticoloForn.Attivo = True
                    _ArticoloForn.Nota = String.Empty

                    If _ArticoloForn.ID = -1 Then
                        ' Registro l'articolo del fornitore
                        _ArticoliForn.AddItem(_ArticoloForn)
                    Else
                        _ArticoliForn.UpdItem(_ArticoloForn)
                    End If

                    ' Gestione ArtForn Prezzi Listino
                    '==================================================================
                    ' Registro i dati del prezzo sul cluster, Principale per impostare la percentuale di sconto
                    _ArtFornPrezzoListino.SetDefault()

                    ' Reimposto DataInizio e datafine
                    '=====================================================
                    Dim _PrezziVenditaValidi As String() = Row("005").ToString.Split("-"c)
                    Dim _DateInizioValidita As Date
                    Dim _DateFineValidita As Date
                    ' Column 005 holds either one dd/MM/yyyy date or two dates joined by a hyphen.
                    ' A single date sets start and end to the same day.
                    Select Case _PrezziVenditaValidi.Length
                        Case 2
                            _DateInizioValidita = Date.ParseExact(_PrezziVenditaValidi(0).Trim, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
                            _DateFineValidita = Date.ParseExact(_PrezziVenditaValidi(1).Trim, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
                        Case 1
                            _DateInizioValidita = Date.ParseExact(_PrezziVenditaValidi(0).Trim, "dd/MM/yyyy", Globalization.CultureInfo.CurrentCulture)
                            _DateFineValidita = _DateInizioValidita
                    End Select
                    ' There are four cases. Both dates equal to the fixed constant give a base
                    ' price from today. Equal real dates give a base price from that day with an
                    ' open end. A real start before its end gives a promotion, and reversed real
                    ' dates give a promotion with the dates swapped.
                    If _DateInizioValidita = New Date(599266080000000000L) AndAlso _DateFineValidita = New Date(599266080000000000L) Then
                        _ArtFornPrezzoListino.Tipo = ArtFornPrezzoListino_Tipo.BASE
                        _ArtFornPrezzoListino.DataInizioValidita = Now.Date
                        _ArtFornPrezzoListino.DataFineValidita = New Date(599266080000000000L)

                        ' Prezzo base con data decorrenza
                    ElseIf _DateInizioValidita <> New Date(599266080000000000L) AndAlso _DateFineValidita <> New Date(599266080000000000L) AndAlso _DateInizioValidita = _DateFineValidita Then
                        _ArtFornPrezzoListino.Tipo = ArtFornPrezzoListino_Tipo.BASE
                        _ArtFornPrezzoListino.DataInizioValidita = _DateInizioValidita
                        _ArtFornPrezzoListino.DataFineValidita = New Date(599266080000000000L)

                        ' prezzo promo con data certa fine
                    ElseIf _DateInizioValidita <> New Date(599266080000000000L) AndAlso _DateFineValidita <> New Date(599266080000000000L) AndAlso _
                            _DateInizioValidita < _DateFineValidita Then
                        _ArtFornPrezzoListino.Tipo = ArtFornPrezzoListino_Tipo.PROMOZIONALE
                        _ArtFornPrezzoListino.DataInizioValidita = _DateInizioValidita
                        _ArtFornPrezzoListino.DataFineValidita = _DateFineValidita

                        ' Prezzo promo con date invertite
                    ElseIf _DateInizioValidita <> New Date(599266080000000000L) AndAlso _DateFineValidita <> New Date(599266080000000000L) AndAlso _
                            _DateInizioValidita > _DateFineValidita Then
                        _ArtFornPrezzoListino.Tipo = ArtFornPrezzoListino_Tipo.PROMOZIONALE
                        _ArtFornPrezzoListino.DataInizioValidita = _DateFineValidita
                        _ArtFornPrezzoListino.DataFineValidita = _DateInizioValidita
                    End If

                    _ArtFornPrezzoListino.IDArtForn = _ArticoloForn.ID
                    _ArtFornPrezzoListino.IDClusterPrezzi = ImpExcelTestata.IDClusterPrezzi
                    ' The list price is keyed with the header's cluster, not with _ClusterPrezzi.
                    _ArtFornPrezzoListino.ID = _ArtFornPrezziListino.GetItemID(_ArtFornPrezzoListino.IDArtForn, _ArtFornPrezzoListino.IDClusterPrezzi, _
                                                                                _ArtFornPrezzoListino.Tipo, _ArtFornPrezzoListino.DataInizioValidita, _ArtFornPrezzoListino.DataFineValidita)

                    If _ArtFornPrezzoListino.ID <> -1 Then
                        _ArtFornPrezzoListino = _ArtFornPrezziListino.GetItem(_ArtFornPrezzoListino.ID)
                    End If

                    ' The price comes from 014. The added cost value and percentage come from 023
                    ' and 024 and the value discount from 021, each zero when empty.
                    _ArtFornPrezzoListino.Prezzo = CDec(Row("014"))
                    _ArtFornPrezzoListino.CostoAggVal = If(String.IsNullOrEmpty(Row("023").ToString), Decimal.Zero, CDec(Row("023")))
                    _ArtFornPrezzoListino.CostoAggPerc = If(String.IsNullOrEmpty(Row("024").ToString), Decimal.Zero, CDec(Row("024")))
                    _ArtFornPrezzoListino.ScontoVal = If(String.IsNullOrEmpty(Row("021").ToString), Decimal.Zero, CDec(Row("021")))
                    ' Percentage discounts 015 to 020 are joined with + after commas become dots,
                    ' and a leading + is trimmed. So 015 empty and 016 of 3,5 give 3.5, while 10
                    ' and 5 give 10+5.
                    _ArtFornPrezzoListino.ScontoPerc = Row("015").ToString.Replace(",", ".")
                    If Not String.IsNullOrEmpty(Row("016").ToString) Then _ArtFornPrezzoListino.ScontoPerc &= "+" & Row("016").ToString.Replace(",", ".")
                    If Not String.IsNullOrEmpty(Row("017").ToString) Then _ArtFornPrezzoListino.ScontoPerc &= "+" & Row("017").ToString.Replace(",", ".")
                    If Not String.IsNullOrEmpty(Row("018").ToString) Then _ArtFornPrezzoListino.ScontoPerc &= "+" & Row("018").ToString.Replace(",", ".")
                    If Not String.IsNullOrEmpty(Row("019").ToString) Then _ArtFornPrezzoListino.ScontoPerc &= "+" & Row("019").ToString.Replace(",", ".")
                    If Not String.IsNullOrEmpty(Row("020").ToString) Then _ArtFornPrezzoListino.ScontoPerc &= "+" & Row("020").ToString.Replace(",", ".")
                    _ArtFornPrezzoListino.ScontoPerc = _ArtFornPrezzoListino.ScontoPerc.TrimStart("+"c)

                    _ArtFornPrezzoListino.Nota = String.Empty

                    If _ArtFornPrezzoListino.ID = -1 Then
                        ' Registro i dati del prezzo sul cluster, Principale per impostare la percentuale di sconto
                        _ArtFornPrezziListino.AddItem(_ArtFornPrezzoListino)
                    Else
                        ' Registro i dati del prezzo sul cluster, Principale per impostare la percentuale di sconto
                        _ArtFornPrezziListino.UpdItem(_ArtFornPrezzoListino)
                    End If

                    ' Impostazione PrezzoVend
                    '========================================================================
                    _ArtPrezzoVendCluster.SetDefault()
                    ' carico prezzo consigliato
                    Dim Prezzo As Decimal

                    ' The recommended price comes from 027 and is dated today. With
                    ' UsaPrezzoVendConsigliato it also becomes the sale price, net of VAT at the
                    ' row's rate.
                    Prezzo = If(String.IsNullOrEmpty(Row("027").ToString.Trim), Decimal.Zero, CDec(Row("027")))
                    If Prezzo > Decimal.Zero Then
                        ' Carica Prezzi Vendita e registra
                        _ArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, ImpExcelTestata.IDClusterPrezzi)
                        _ArtPrezzoVendCluster.PrezzoVendConsigliato = Prezzo
                        _ArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                        If ImpExcelTestata.UsaPrezzoVendConsigliato Then
                            _ArtPrezzoVendCluster.PrezzoVendIvato = Prezzo
                            _ArtPrezzoVendCluster.PrezzoVend = MenoIVA(Prezzo, _AliquotaIVA.Aliquota)
                        End If
                    End If

                    ' carico prezzo
                    Prezzo = If(String.IsNullOrEmpty(Row("029").ToString.Trim), Decimal.Zero, CDec(Row("029")))
                    ' Columns 029 to 033 fill sale-price levels one to five, each with its net
                    ' value. The cluster record is loaded by the first level that needs it, unless
                    ' 027 already loaded it.
                    If Prezzo > Decimal.Zero Then
                        If _ArtPrezzoVendCluster.ID = -1 Then
                            _ArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, ImpExcelTestata.IDClusterPrezzi)
                        End If
                        _ArtPrezzoVendCluster.PrezzoVendIvato = Prezzo
                        _ArtPrezzoVendCluster.PrezzoVend = MenoIVA(Prezzo, _AliquotaIVA.Aliquota)
                    End If

                    ' carico prezzo 2
                    Prezzo = If(String.IsNullOrEmpty(Row("030").ToString.Trim), Decimal.Zero, CDec(Row("030")))
                    If Prezzo > Decimal.Zero Then
                        If _ArtPrezzoVendCluster.ID = -1 Then
                            _ArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, ImpExcelTestata.IDClusterPrezzi)
                        End If
                        _ArtPrezzoVendCluster.PrezzoVendIvato2 = Prezzo
                        _ArtPrezzoVendCluster.PrezzoVend2 = MenoIVA(Prezzo, _AliquotaIVA.Aliquota)
                    End If

                    ' carico prezzo 3
                    Prezzo = If(String.IsNullOrEmpty(Row("031").ToString.Trim), Decimal.Zero, CDec(Row("031")))
                    If Prezzo > Decimal.Zero Then
                        If _ArtPrezzoVendCluster.ID = -1 Then
                            _ArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, ImpExcelTestata.IDClusterPrezzi)
                        End If
                        _ArtPrezzoVendCluster.PrezzoVendIvato3 = Prezzo
                        _ArtPrezzoVendCluster.PrezzoVend3 = MenoIVA(Prezzo, _AliquotaIVA.Aliquota)
                    End If

                    ' carico prezzo 4
                    Prezzo = If(String.IsNullOrEmpty(Row("032").ToString.Trim), Decimal.Zero, CDec(Row("032")))
                    If Prezzo > Decimal.Zero Then
                        If _ArtPrezzoVendCluster.ID = -1 Then
                            _ArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, ImpExcelTestata.IDClusterPrezzi)
                        End If
                        _ArtPrezzoVendCluster.PrezzoVendIvato4 = Prezzo
                        _ArtPrezzoVendCluster.PrezzoVend4 = MenoIVA(Prezzo, _AliquotaIVA.Aliquota)
                    End If

                    ' carico prezzo 5
                    Prezzo = If(String.IsNullOrEmpty(Row("033").ToString.Trim), Decimal.Zero, CDec(Row("033")))
                    If Prezzo > Decimal.Zero Then
                        If _ArtPrezzoVendCluster.ID = -1 Then
                            _ArtPrezzoVendCluster = _ArtPrezziVendCluster.GetItem(_Articolo.ID, ImpExcelTestata.IDClusterPrezzi)
                        End If
                        _ArtPrezzoVendCluster.PrezzoVendIvato5 = Prezzo
                        _ArtPrezzoVendCluster.PrezzoVend5 = MenoIVA(Prezzo, _AliquotaIVA.Aliquota)
                    End If

                    ' The record is saved only when its ID is not -1, so a record left at its
                    ' reset state is not written.
                    If _ArtPrezzoVendCluster.ID <> -1 Then
                        _ArtPrezziVendCluster.AddItem(_ArtPrezzoVendCluster)
                    End If

                    ' Settaggio Dati Ordinabilità per ogni PV del cluster
                    For Each _IDPV As Integer In _IDsPV
                        ' Every row makes its supplier article orderable in each store of the
                        ' header's cluster.
                        _ArticoliFornPV.SetInfoOrdinabilità(_ArticoloForn.ID, _IDPV, True, New Date(599266080000000000L))
                    Next

                    ' Every processed row, new or existing, gets the PREVISTO status.
                    _Articoli.SetArtStatus(_Articolo.ID, Articolo_CodStato.PREVISTO, True)

                Next

            End Using

        End Using

    End Sub

#Region " IDisposable Support "

    ''' <summary>
    ''' Set once Dispose(Boolean) has run, so a second call does not release the objects again.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' Opens every long-lived data-access object with the given parameters and reads the default
    ''' VAT rate, unit and department once. The supplier and cluster records are reset here before
    ''' Execute or SaveInfoExcel assigns them.
    ''' </summary>
    Sub New(ByVal DBParams As MSSqlServer.DBParams)

        ' Set properties
        _DBParams = DBParams
        _Fornitore.SetDefault()
        _ClusterPrezzi.SetDefault()

        _Categorie = New Anag.Categorie(_DBParams)
        _Classi = New Anag.Classi(_DBParams)
        _SottoClassi = New Anag.SottoClassi(_DBParams)

        ' Inizializzo l'Aliquota Iva di Default
        _AliquoteIVA = New Anag.AliquoteIVA(_DBParams)
        _decAliquotaDefault = _AliquoteIVA.GetAliquotaDefault()

        ' Inizializzo i Codici Cassa e gli Articoli
        _Articoli = New Anag.Articoli.Articoli(_DBParams)
        _ArtCodiciCassa = New Anag.Articoli.ArtCodiciCassa(_DBParams)
        _ArtPrezziVendCluster = New Anag.Articoli.ArtPrezziVendCluster(_DBParams)

        ' inizializzo gli Articoli del fornitore
        _ArticoliForn = New Anag.Articoli.ArticoliForn(_DBParams)
        _ArticoliFornPV = New Anag.Articoli.ArticoliFornPV(_DBParams)
        _ArtFornPrezziListino = New Anag.Articoli.ArtFornPrezziListino(_DBParams)

        ' inizializzo gli Articoli Etichette da stampare
        _ArtEtichetteCodaStampa = New Anag.Articoli.ArtEtichetteCodaStampa(_DBParams)

        _UnitaMisura = New Anag.UnitaMisura(_DBParams)
        _intIDUnitaMisuraDefault = _UnitaMisura.GetDefaultItemID()
        _RepartiCassa = New Anag.RepartiCassa(_DBParams)
        _intIDRepartoCassaDefault = _RepartiCassa.GetDefaultItemID()
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The release runs once, and each object is disposed and cleared only if it is present.
        If Not Me.disposedValue Then
            If disposing Then
                If _RepartiCassa IsNot Nothing Then
                    _RepartiCassa.Dispose()
                    _RepartiCassa = Nothing
                End If

                ' Dispose classes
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

                If _Articoli IsNot Nothing Then
                    _Articoli.Dispose()
                    _Articoli = Nothing
                End If
                If _ArtCodiciCassa IsNot Nothing Then
                    _ArtCodiciCassa.Dispose()
                    _ArtCodiciCassa = Nothing
                End If
                If _ArtPrezziVendCluster IsNot Nothing Then
                    _ArtPrezziVendCluster.Dispose()
                    _ArtPrezziVendCluster = Nothing
                End If

                If _ArticoliForn IsNot Nothing Then
                    _ArticoliForn.Dispose()
                    _ArticoliForn = Nothing
                End If

                If _ArticoliFornPV IsNot Nothing Then
                    _ArticoliFornPV.Dispose()
                    _ArticoliFornPV = Nothing
                End If

                If _ArtFornPrezziListino IsNot Nothing Then
                    _ArtFornPrezziListino.Dispose()
                    _ArtFornPrezziListino = Nothing
                End If

                If _ArtEtichetteCodaStampa IsNot Nothing Then
                    _ArtEtichetteCodaStampa.Dispose()
                    _ArtEtichetteCodaStampa = Nothing
                End If

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' Dispose(True) has already released the data-access objects, so finalization is
        ' suppressed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#End Region

End Class
