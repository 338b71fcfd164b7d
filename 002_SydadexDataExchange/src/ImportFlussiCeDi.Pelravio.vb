' Imports supplier master data from a text file of 256-character records, and in a second region
' it upserts cash departments and a three-level category tree from deserialized XML tables.
' Pelravio first loads the price cluster IDs and store IDs into shared fields. It then calls
' Pelravio_Anagrafiche, which caches default IDs, fills the shared cash-code table from the file
' and reads the file again. On that pass it sends type 71 records to Pelravio_AnagraficaArticolo
' and type 73 records to Pelravio_OffertaDettaglio. A third pass copies type 72 records into one
' output file per store, and then the source file goes to a backup routine. Each record type has
' its own column layout, read with zero-based Substring offsets. The OBLEREXCentroSud methods sit
' outside this flow, and each one is gated by a configuration flag.
Imports System.IO
Imports System.Text

Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArtCodiciCassa
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.Articoli.ArtPrezziVendCluster
Imports Sydadex.Anag.Articoli.ArtFornPrezziListino
Imports Sydadex.Base
Imports Sydadex.Offerte
Imports Sydadex.Offerte.OfferteTestata
Imports Sydadex.Offerte.OfferteDettaglio
Imports Sydadex.Shared

Partial Public Class ImportFlussiCeDi

#Region " Pelravio "

    ''' <summary>
    ''' Turns one type 71 record into an article, its cash codes, a supplier article, per-store
    ''' orderability, per-cluster selling prices and per-cluster purchase prices, in that order.
    ''' Later steps rely on objArt.ID and objArtForn.ID as set by earlier ones. An article is
    ''' matched first by supplier code, then by any cash code that _dtCodiciCassa links to that
    ''' supplier code, and a new one is built only when both fail. Offsets are zero-based, so
    ''' Substring(6, 7) is columns 6 to 12.
    ''' </summary>
    Private Sub Pelravio_AnagraficaArticolo(Record As String)
        Dim CodArt As String
        Dim CodiceCassa As String
        Dim PrezzoListino As Decimal
        Dim DataListino As Date
        Dim OldPrezzoVend As Decimal

        Dim IDMagazz_i As Integer
        Dim IDCluster_i As Integer

        Dim objArt As New Articolo
        Dim objOldArt As Articolo
        Dim objArtCodCassa As New ArtCodiceCassa
        Dim objArtForn As New ArticoloForn
        Dim objArtPV As New ArtPrezzoVendCluster
        Dim objArtFornPrezzoListino As New ArtFornPrezzoListino
        Dim objArtFornPrezzoListinoValid As New ArtFornPrezzoListino

        ' The list date at columns 184-191, in yyyyMMdd form, dates the orderability withdrawal,
        ' the suggested selling price and the purchase price entry. A malformed date throws out of
        ' this method, and Pelravio_Anagrafiche has no handler around the call.
        DataListino = Date.ParseExact(Record.Substring(184, 8),
                                    "yyyyMMdd",
                                    System.Globalization.CultureInfo.InvariantCulture)

        CodArt = Record.Substring(6, 7)

        '*********************************************************************************
        'ARTICOLI
        '*********************************************************************************
        objArt.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, CodArt)
        If objArt.ID = -1 Then
            ' This is the fallback match: each cash code preloaded for this supplier code is tried
            ' in table order, and the first one already linked to an article wins.
            Dim dra() As DataRow = _dtCodiciCassa.Select("CodArtForn = '" & CodArt & "'")
            For Each dr As DataRow In dra
                objArt.ID = _ArtCodiciCassa.GetItemIDArt(dr("CodiceCassa").ToString.Trim)
                If objArt.ID <> -1 Then Exit For
            Next

            ' With no match either way, a new article gets defaults, state Nuovo, and the standard
            ' and offer label layouts cached by Pelravio_Anagrafiche with one label each. The
            ' later checks of objArt.ID = -1 then treat it as new.
            If objArt.ID = -1 Then
                objArt.SetDefault()
                objArt.CodStato = Enumerati.Articolo_CodStato.Nuovo
                objArt.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandard
                objArt.NumEtichetteStandard = 1
                objArt.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOfferta
                objArt.NumEtichetteOfferta = 1
            Else
                objArt = _Articoli.GetItem(objArt.ID)
            End If
        Else
            objArt = _Articoli.GetItem(objArt.ID)
        End If
        objOldArt = objArt

        ' Existing articles get their descriptions overwritten only when _UsaDescrArtCeDi is set,
        ' while new ones always take them. The long description (columns 13-42) is trimmed, but
        ' the 12-character short description (137-148) is stored with its padding.
        If _UsaDescrArtCeDi OrElse objArt.ID = -1 Then
            objArt.Descrizione = Record.Substring(13, 30).Trim
            objArt.DescrBreve = Record.Substring(137, 12)
        End If

        ' Column 136 is the sale type: 2 means sold by weight, and anything else, including blank,
        ' means sold by the piece.
        Select Case Record.Substring(136, 1).ToUpper.Trim
            Case "2"
                objArt.CodTipoVendArt = Enumerati.Articolo_TipoVend.APeso
            Case Else
                objArt.CodTipoVendArt = Enumerati.Articolo_TipoVend.APezzo
        End Select

        ' The VAT rate is a two-character number at columns 194-195, so 22 gives 22. A rate with
        ' no matching VAT code falls back to the default ID cached at the start of the import.
        objArt.AliquotaIVA = Decimal.Parse(Record.Substring(194, 2), 
                                           Globalization.NumberStyles.Any,
                                           Globalization.CultureInfo.InvariantCulture)
        objArt.IDAliquotaIVA = _AliquoteIVA.GetItemID(objArt.AliquotaIVA, Nothing, False)
        If objArt.IDAliquotaIVA = -1 Then objArt.IDAliquotaIVA = _intIDAliquotaIVADefault

        ' The two-character unit symbol sits at columns 55-56, and an unknown symbol falls back to
        ' the PZ unit.
        objArt.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(Record.Substring(55, 2))
        If objArt.IDUnitaMisuraConf = -1 Then objArt.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("PZ")

        ' The pack quantity comes from columns 57-60. NumberStyles.Any accepts surrounding blanks,
        ' a sign or a decimal point, but an all-blank field still throws.
        objArt.QtaConf = Decimal.Parse(Record.Substring(57, 4), 
                                       Globalization.NumberStyles.Any,
                                       Globalization.CultureInfo.InvariantCulture)

        ' When _UsaRepCassaCeDi is set, the department code at columns 84-86 replaces the
        ' article's department. Otherwise only a new article gets the default department, and an
        ' existing one keeps its own.
        If _UsaRepCassaCeDi Then
            objArt.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(Record.Substring(84, 3)), True)
        Else
            If objArt.ID = -1 Then objArt.IDRepartoCassa = _intIDRepCassaDefault
        End If

        ' The three tree levels are resolved in this order because each lookup needs the parent ID
        ' from the one before. The codes come from columns 72-74, 75-77 and 81-83.
        If _UsaAlberoMerc Then
            objArt.IDCategoria = _Categorie.GetItemID(Record.Substring(72, 3), True, Nothing)
            objArt.IDClasse = _Classi.GetItemID(objArt.IDCategoria, Record.Substring(75, 3), True, Nothing)
            objArt.IDSottoClasse = _SottoClassi.GetItemID(objArt.IDClasse, Record.Substring(81, 3), True, Nothing)
        End If

        ' New articles are inserted with no status or label handling; the rest of this block
        ' applies only to existing articles.
        If objArt.ID = -1 Then
            _Articoli.AddItem(objArt)
        Else
            _Articoli.UpdItem(objArt)

            'Imposto lo stato dell'articolo su "DaConfermare" se sono variati i dati importanti
            If Not objArt.CodStato.Equals(Enumerati.Articolo_CodStato.Nuovo) AndAlso
                Not objArt.CodStato.Equals(Enumerati.Articolo_CodStato.Annullato) Then

                ' Only the short description, VAT code and cash department count here. Changes to
                ' the long description, unit or pack quantity go to the label check below instead.
                If (objArt.DescrBreve <> objOldArt.DescrBreve) OrElse
                    (objArt.IDAliquotaIVA <> objOldArt.IDAliquotaIVA) OrElse
                    (objArt.IDRepartoCassa <> objOldArt.IDRepartoCassa) Then

                    _Articoli.SetArtStatus(objArt.ID, Enumerati.Articolo_CodStato.DaConfermare, False)

                End If

                'Imposto la ristampa dell'etichetta se sono variati dei dati nell'anag forn
                If objArt.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then
                    ' Shelf labels are queued only for articles whose last cash sale falls on or
                    ' after _dtaSbarramentoEtichette, so articles not sold since that cutoff get
                    ' no reprint.
                    If (objArt.Descrizione <> objOldArt.Descrizione) OrElse
                        (objArt.IDUnitaMisuraConf <> objOldArt.IDUnitaMisuraConf) OrElse
                        (objArt.QtaConf <> objOldArt.QtaConf) Then

                        ' The fifth flag marks a description change and the sixth marks a unit or
                        ' pack quantity change; the other flags are False and the numeric argument
                        ' is 0.
                        _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArt.ID,
                                                                         0,
                                                                         False,
                                                                         False,
                                                                         objArt.Descrizione <> objOldArt.Descrizione,
                                                                         (objArt.IDUnitaMisuraConf <> objOldArt.IDUnitaMisuraConf) OrElse
                                                                          (objArt.QtaConf <> objOldArt.QtaConf),
                                                                         False,
                                                                         False,
                                                                         False,
                                                                         Nothing,
                                                                         False)

                    End If
                End If
            End If
        End If

        '---------------------------------------------------------------------------------
        'Aggiorno il codice di cassa se non presente
        '---------------------------------------------------------------------------------
        Dim dra2() As DataRow = _dtCodiciCassa.Select("CodArtForn = '" & CodArt & "'")
        ' Every cash code linked to this supplier code is reconciled, not only the one used for
        ' matching. Unknown codes are created for this article. Codes attached to a different
        ' article are moved here only when _SpostaCodiciCassa is set, and otherwise stay where
        ' they are.
        For Each dr As DataRow In dra2
            CodiceCassa = dr("CodiceCassa").ToString.Trim

            ' The same object is reused across iterations, so SetDefault clears whatever the
            ' previous code left in it before the lookup.
            objArtCodCassa.SetDefault()
            objArtCodCassa.ID = _ArtCodiciCassa.GetItemID(CodiceCassa)
            If objArtCodCassa.ID = -1 Then
                objArtCodCassa.IDArt = objArt.ID
                objArtCodCassa.Codice = CodiceCassa
                ' New codes start as ProprioDaCoupons in state PerCassa, whereas a code moved from
                ' another article is set to Attivo.
                objArtCodCassa.CodTipo = Enumerati.ArtCodiceCassa_Tipo.ProprioDaCoupons
                objArtCodCassa.CodStato = Enumerati.ArtCodiceCassa_Stato.PerCassa

                ' The piece count at columns 132-135 is trimmed and left-padded with zeros, so a
                ' blank field becomes 0000 and parses as 0, which the next line raises to 1.
                objArtCodCassa.NumPezzi = Short.Parse(Record.Substring(132, 4).Trim.PadLeft(4, Chr(Asc("0"))))
                If objArtCodCassa.NumPezzi = 0 Then objArtCodCassa.NumPezzi = 1 'numpezzi non può essere 0 per costruzione DB che comporta divisione per numpezzi

                _ArtCodiciCassa.AddItem(objArtCodCassa)
                'L'articolo deve essere messo in stato da confermare altrimenti il sistema non esporta il codice in cassa
                If Not objArt.CodStato.Equals(Enumerati.Articolo_CodStato.Nuovo) AndAlso
                    Not objArt.CodStato.Equals(Enumerati.Articolo_CodStato.Annullato) Then

                    _Articoli.SetArtStatus(objArt.ID, Enumerati.Articolo_CodStato.DaConfermare, False)

                End If
            Else
                ' An existing code is loaded in full before its IDArt is compared; when there is
                ' no move, nothing about it is saved.
                objArtCodCassa = _ArtCodiciCassa.GetItem(objArtCodCassa.ID)

                'Aggiorno l'associazione tra codice cassa-articolo se cambiata
                If objArtCodCassa.IDArt <> objArt.ID AndAlso _SpostaCodiciCassa Then
                    objArtCodCassa.IDArt = objArt.ID
                    objArtCodCassa.CodStato = Enumerati.ArtCodiceCassa_Stato.Attivo
                    _ArtCodiciCassa.UpdItem(objArtCodCassa)

                    'L'articolo deve essere messo in stato da confermare altrimenti il sistema non esporta il codice in cassa
                    If Not objArt.CodStato.Equals(Enumerati.Articolo_CodStato.Nuovo) AndAlso
                        Not objArt.CodStato.Equals(Enumerati.Articolo_CodStato.Annullato) Then

                        _Articoli.SetArtStatus(objArt.ID, Enumerati.Articolo_CodStato.DaConfermare, False)

                    End If
                End If
            End If
        Next
        '*********************************************************************************
        'ARTICOLIFORN
        '*********************************************************************************
        objArtForn.ID = _ArticoliForn.GetItemID(_intIDFornCeDi, CodArt)
        ' A supplier article is created only when missing. For an existing one, pack and pallet
        ' quantities from the record are not applied, and objArtForn holds only its ID.
        If objArtForn.ID = -1 Then
            objArtForn.SetDefault()
            objArtForn.IDFornitore = _intIDFornCeDi
            objArtForn.CodArtForn = CodArt
            objArtForn.IDArt = objArt.ID

            ' Pieces per case sit at 68-71, cases per layer at 111-115 and layers per pallet at
            ' 116-120. These use plain Parse, so a blank field throws.
            objArtForn.PezziCartone = Integer.Parse(Record.Substring(68, 4))

            objArtForn.PalletNumImballiStrato = Short.Parse(Record.Substring(111, 5))
            objArtForn.PalletNumStrati = Short.Parse(Record.Substring(116, 5))
            ' Cases per pallet is the product of the two, so 8 per layer over 5 layers gives 40.
            objArtForn.PalletNumImballi = objArtForn.PalletNumImballiStrato * objArtForn.PalletNumStrati

            _ArticoliForn.AddItem(objArtForn)
        End If

        ' When column 253 is 1, the article becomes orderable in every store from a fixed early
        ' date. Any other value withdraws orderability as of the list date, but only in stores
        ' where it is currently orderable, so later imports leave an earlier withdrawal date
        ' alone.
        For Each IDMagazz_i In _IDsPV
            If Record.Substring(253, 1).ToUpper.Trim.Equals("1") Then 'Magazzino coperto
                _ArticoliFornPV.SetInfoOrdinabilità(objArtForn.ID, IDMagazz_i, True, #1/1/1900#)
            Else
                If _ArticoliFornPV.GetItem(objArtForn.ID, IDMagazz_i).Ordinabile Then
                    _ArticoliFornPV.SetInfoOrdinabilità(objArtForn.ID, IDMagazz_i, False, DataListino)
                End If
            End If
        Next

        ' The retail list price has three implied decimals, so 0000012990 gives 12.99. A zero
        ' price skips the selling-price step for every cluster.
        PrezzoListino = Decimal.Divide(Decimal.Parse(Record.Substring(87, 10)), 1000)
        For Each IDCluster_i In _IDsClusterPrezzi
            '-------------------------------------------------------------------------------------------------------------------------
            'Aggiorno il prezzo di vendita a priori per renderlo disponibile in offerta (il prezzo non viene variato)
            '-------------------------------------------------------------------------------------------------------------------------
            If PrezzoListino <> 0 Then
                objArtPV.IDArt = objArt.ID
                objArtPV.IDClusterPrezzi = IDCluster_i

                ' The lookup result replaces the object, so the two IDs set just above serve only
                ' as lookup arguments.
                objArtPV = _ArtPrezziVendCluster.GetItem(objArtPV.IDArt, objArtPV.IDClusterPrezzi)
                ' There are three cases per cluster. With no stored price yet, the list price
                ' becomes the selling and suggested price and a label is queued. With
                ' _UsaPrzVendCons set, a different stored price is replaced and the label is
                ' flagged as a drop or a rise. Otherwise only a suggested price dated before the
                ' list date is refreshed, and the selling price is left alone.
                If objArtPV.PrezzoVendIvato = 0 Then
                    objArtPV.PrezzoVendIvato = PrezzoListino
                    ' MathFunctions.MenoIVA derives the net price from the list price and the
                    ' AliquotaIVA stored on the cluster price record, not from the rate just read
                    ' into objArt.
                    objArtPV.PrezzoVend = MathFunctions.MenoIVA(PrezzoListino, objArtPV.AliquotaIVA, 2)
                    objArtPV.PrezzoVendConsigliato = PrezzoListino
                    objArtPV.PrezzoVendConsigliatoData = DataListino
                    objArtPV.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.CaricoDocumento
                    _ArtPrezziVendCluster.AddItem(objArtPV)

                    _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArtPV.IDArt,
                                                                     0,
                                                                     False,
                                                                     False,
                                                                     False,
                                                                     False,
                                                                     False,
                                                                     True,
                                                                     False,
                                                                     Nothing,
                                                                     False)
                ElseIf _UsaPrzVendCons AndAlso objArtPV.PrezzoVendIvato <> PrezzoListino Then
                    ' A stored 2.50 against a list price of 2.30 sets Ribasso, and 2.30 against
                    ' 2.50 sets Aumento. These go in as the seventh and eighth label flags.
                    Dim Ribasso As Boolean = objArtPV.PrezzoVendIvato > PrezzoListino
                    Dim Aumento As Boolean = objArtPV.PrezzoVendIvato < PrezzoListino

                    objArtPV.PrezzoVendIvato = PrezzoListino
                    objArtPV.PrezzoVend = MathFunctions.MenoIVA(PrezzoListino, objArtPV.AliquotaIVA, 2)
                    objArtPV.PrezzoVendConsigliato = PrezzoListino
                    objArtPV.PrezzoVendConsigliatoData = DataListino
                    objArtPV.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.CaricoDocumento
                    _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArtPV.IDArt,
                                                                     0,
                                                                     False,
                                                                     False,
                                                                     False,
                                                                     False,
                                                                     Ribasso,
                                                                     Aumento,
                                                                     False,
                                                                     Nothing,
                                                                     False)
                    _ArtPrezziVendCluster.AddItem(objArtPV)
                ElseIf objArtPV.PrezzoVendConsigliatoData < DataListino Then    'Aggiorno il prezzo di vend. cons. solo se succ. a quello sul DB 
                    ' A suggested price equal to the list price is not rewritten even when its
                    ' date is older, so its stored date stays as it was.
                    If objArtPV.PrezzoVendConsigliato <> PrezzoListino Then
                        objArtPV.PrezzoVendConsigliato = PrezzoListino
                        objArtPV.PrezzoVendConsigliatoData = DataListino
                        ' This path is marked Ricezione, while both paths that also change the
                        ' selling price are marked CaricoDocumento.
                        objArtPV.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Ricezione
                        _ArtPrezziVendCluster.AddItem(objArtPV)
                    End If
                End If
            End If
        Next
        '-------------------------------------------------------------------------------------------------------------------------
        'Aggiorno il prezzo d'acquisto
        '-------------------------------------------------------------------------------------------------------------------------
        For Each IDCluster_i In _IDsClusterPrezzi

            '29/08/2011 Mi prendo il prezzo basso e poi divido per 10000, dentro il servizio li deporrebbe come centesimi e invece son decimali
            PrezzoListino = Decimal.Divide(Decimal.Parse(Record.Substring(162, 10), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 10000)

            ' The purchase price read just above has four implied decimals, so 0000012345 gives
            ' 1.2345. It is the same value for every cluster.
            objArtFornPrezzoListino.SetDefault()
            objArtFornPrezzoListino.IDArtForn = objArtForn.ID
            objArtFornPrezzoListino.IDClusterPrezzi = IDCluster_i
            objArtFornPrezzoListino.DataInizioValidita = DataListino
            objArtFornPrezzoListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Normale

            ' The entry is keyed by supplier article, cluster, type Normale, the list date as
            ' start date and the end date left by SetDefault. An existing entry with that key is
            ' loaded, and only its price is replaced.
            objArtFornPrezzoListino.ID = _ArtFornPrezziListino.GetItemID(objArtFornPrezzoListino.IDArtForn,
                                                                         objArtFornPrezzoListino.IDClusterPrezzi,
                                                                         objArtFornPrezzoListino.Tipo,
                                                                         objArtFornPrezzoListino.DataInizioValidita,
                                                                         objArtFornPrezzoListino.DataFineValidita)
            If objArtFornPrezzoListino.ID <> -1 Then
                objArtFornPrezzoListino = _ArtFornPrezziListino.GetItem(objArtFornPrezzoListino.ID)
            End If

            objArtFornPrezzoListino.Prezzo = PrezzoListino

            ' The entry valid on the day before the list date stands for the price in force before
            ' this list takes effect.
            objArtFornPrezzoListinoValid.ID = _ArtFornPrezziListino.GetValidItemID(objArtFornPrezzoListino.IDArtForn,
                                                                                   objArtFornPrezzoListino.IDClusterPrezzi,
                                                                                   DataListino.AddDays(-1))
            If objArtFornPrezzoListinoValid.ID = -1 Then
                objArtFornPrezzoListinoValid.SetDefault()
            Else
                objArtFornPrezzoListinoValid = _ArtFornPrezziListino.GetItem(objArtFornPrezzoListinoValid.ID)
            End If

            ' With no entry in force, the new price is always written. With one in force, it is
            ' written only if that entry is of type Normale and its PrezzoNetto differs from the
            ' new price. An entry of any other type blocks the write, and an equal price writes
            ' nothing.
            If objArtFornPrezzoListinoValid.ID = -1 Then
                If objArtFornPrezzoListino.ID = -1 Then
                    _ArtFornPrezziListino.AddItem(objArtFornPrezzoListino)
                Else
                    _ArtFornPrezziListino.UpdItem(objArtFornPrezzoListino)
                End If
            Else
                'Aggiorno solo se NON varia per errore il prezzo netto per un prezzo "standard" (rif. ChiaveSegnalazPrzzSuperiori)
                If objArtFornPrezzoListinoValid.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Normale AndAlso
                    objArtFornPrezzoListinoValid.PrezzoNetto <> objArtFornPrezzoListino.Prezzo Then
                    If objArtFornPrezzoListino.ID = -1 Then
                        _ArtFornPrezziListino.AddItem(objArtFornPrezzoListino)
                    Else
                        _ArtFornPrezziListino.UpdItem(objArtFornPrezzoListino)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns one type 73 record into an offer line on one header per price cluster. The header code
    ''' is C, then the cluster code left-padded to two digits, then columns 194-199, so cluster 3
    ''' and 123456 give C03123456. Those six columns are the tail of the start date read at 192, so
    ''' records that share a cluster and those characters share a header.
    ''' </summary>
    Private Sub Pelravio_OffertaDettaglio(Record As String)

        Dim ValoreSconto As Decimal

        Dim DtaInizioValidita As Date
        Dim DtaFineValidita As Date

        Dim IDPuntiVendita As String

        Dim objOffTest As New OffertaTestata
        Dim objOffDett As New OffertaDettaglio

        For Each IDCluster_i As Integer In _IDsClusterPrezzi
            objOffTest.SetDefault()
            objOffTest.Codice = "C" & _ClusterPrezzi.GetItemCode(IDCluster_i).PadLeft(2, Chr(Asc("0"))) &
                                Record.Substring(194, 6).Trim
            ' The lookup runs per cluster, so one record can touch one header in each cluster.
            objOffTest.ID = _OfferteTestata.GetItemID(objOffTest.Codice)
            If objOffTest.ID <> -1 Then
                objOffTest = _OfferteTestata.GetItem(objOffTest.ID)
            End If

            ' Only new headers and those in DaConfermare are written; headers in any other state are left as
            ' they are and get no line.
            If objOffTest.ID = -1 OrElse objOffTest.CodStato = Enumerati.OffertaTestata_Stato.DaConfermare Then
                ' Dates are parsed only for headers that will be written, so a malformed date in a
                ' record whose headers are all in other states is never read.
                DtaInizioValidita = Date.ParseExact(Record.Substring(192, 8),
                                                    "yyyyMMdd",
                                                    System.Globalization.CultureInfo.InvariantCulture)

                DtaFineValidita = Date.ParseExact(Record.Substring(200, 8),
                                                  "yyyyMMdd",
                                                  System.Globalization.CultureInfo.InvariantCulture)

                ' A new header spans exactly this record's dates. It is activated in the cluster's
                ' stores that are neither external warehouses nor deposits, with category card,
                ' offer type and promo left at -1.
                If objOffTest.ID = -1 Then
                    objOffTest.Descrizione = "Offerta Ce.Di. Pelravio"
                    objOffTest.DataInizio = DtaInizioValidita
                    objOffTest.DataFine = DtaFineValidita

                    IDPuntiVendita = String.Format("{0} = {1} AND {2} = 0 AND {3} = 0",
                                                   "IDClusterPrezzi", IDCluster_i,
                                                   "FLMagEsterno", "FLDeposito")
                    objOffTest.IDPVAttivazione = _PuntiVendita.GetItemIDs(IDPuntiVendita, Nothing, 0)

                    objOffTest.IDClusterPrezzi = IDCluster_i
                    objOffTest.CodStato = Enumerati.OffertaTestata_Stato.DaConfermare

                    objOffTest.IDCategoriaTessFid = -1
                    objOffTest.IDTipoOfferta = -1
                    objOffTest.IDPromo = -1
                Else
                    ' An existing header only ever widens: a header over days 10 to 20 that
                    ' receives a line for days 5 to 15 becomes days 5 to 20. Its store list is
                    ' recomputed from the cluster each time.
                    If DtaInizioValidita < objOffTest.DataInizio Then objOffTest.DataInizio = DtaInizioValidita
                    If DtaFineValidita > objOffTest.DataFine Then objOffTest.DataFine = DtaFineValidita

                    IDPuntiVendita = String.Format("{0} = {1} AND {2} = 0 AND {3} = 0",
                                                   "IDClusterPrezzi", IDCluster_i,
                                                   "FLMagEsterno", "FLDeposito")
                    objOffTest.IDPVAttivazione = _PuntiVendita.GetItemIDs(IDPuntiVendita, Nothing, 0)
                End If

                If objOffTest.ID = -1 Then
                    _OfferteTestata.AddItem(objOffTest)
                Else
                    _OfferteTestata.UpdItem(objOffTest)
                End If

                '--------------------------------------------------------------------------------------------
                'Salvo il dettaglio
                '--------------------------------------------------------------------------------------------
                objOffDett.SetDefault()
                ' The line is keyed by header, entity type ArtForn and the ID that
                ' _ArticoliForn.GetItemIDArt returns for the supplier code at columns 6-12, so a
                ' repeated record updates the same line rather than adding one.
                objOffDett.IDOffertaTestata = objOffTest.ID
                objOffDett.CodTipoEntitaAnag = Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArtForn
                objOffDett.IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, Record.Substring(6, 7))
                objOffDett.ID = _OfferteDettaglio.GetItemID(objOffDett.IDOffertaTestata,
                                                            objOffDett.CodTipoEntitaAnag,
                                                            objOffDett.IDEntitaAnag)
                ' An existing line is loaded so that fields not set below keep their loaded
                ' values.
                If objOffDett.ID <> -1 Then
                    objOffDett = _OfferteDettaglio.GetItem(objOffDett.ID)
                End If

                ' Whether new or existing, the line is set to Definitivo with this record's own
                ' dates, which may be narrower than the header's.
                objOffDett.CodStato = Enumerati.OffertaDettaglio_CodStato.Definitivo

                objOffDett.DataInizio = DtaInizioValidita
                objOffDett.DataFine = DtaFineValidita

                ' The line is a classic type with activation value and step of 1. The reward is
                ' the discount at columns 96-105 with three implied decimals, so 0000000500 gives
                ' 0.5.
                objOffDett.CodTipo = Enumerati.OffertaDettaglio_Tipo.TipoClassico
                objOffDett.ValAtt = 1
                objOffDett.ValAttStep = 1
                ValoreSconto = Decimal.Divide(Decimal.Parse(Record.Substring(96, 10),
                                                            Globalization.NumberStyles.Any,
                                                            Globalization.CultureInfo.InvariantCulture), 1000)
                objOffDett.ValRicompensa = ValoreSconto

                If objOffDett.ID = -1 Then
                    _OfferteDettaglio.AddItem(objOffDett)
                Else
                    _OfferteDettaglio.UpdItem(objOffDett)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the supplier-code-to-cash-code lookup that Pelravio_AnagraficaArticolo uses, from
    ''' type 71 records only. A row is added only for a code that passes eBarCode.IsUpcEanOK and
    ''' that Rows.Find does not already locate. A code seen again therefore keeps the supplier code
    ''' of its first record.
    ''' </summary>
    Private Sub Pelravio_FillDataTableCodiciCassa(FullFileName As String)

        Dim RecordArt As String
        Dim CodCassa As String

        Dim objRow As DataRow

        Using objStreamReader As StreamReader = New StreamReader(FullFileName, System.Text.Encoding.Default)
            InitDataTableCodiciCassa()

            Do
                RecordArt = objStreamReader.ReadLine()
                If RecordArt Is Nothing Then Exit Do
                ' A leading SUB character (0x1A, the DOS end-of-file mark) is stripped. A line
                ' made only of it becomes empty and then fails the length check.
                RecordArt = RecordArt.TrimStart(Chr(&H1A))

                ' Only lines of exactly 256 characters are treated as records; any other line is
                ' skipped without a log entry.
                If RecordArt.Length.Equals(256) Then
                    If RecordArt.Substring(0, 2).ToUpper.Trim.Equals("71") Then
                        ' The 13-character cash code at columns 149-161 loses its leading zeros,
                        ' and a result of 10 or 11 digits gets one zero back. So 0012345678901
                        ' becomes 12345678901 and then 012345678901, while shorter or longer
                        ' results are checked as they are.
                        CodCassa = RecordArt.Substring(149, 13).TrimStart("0"c)
                        If CodCassa.Length = 10 OrElse CodCassa.Length = 11 Then CodCassa = "0" & CodCassa

                        If eBarCode.IsUpcEanOK(CodCassa) Then
                            If _dtCodiciCassa.Rows.Find(CodCassa) Is Nothing Then
                                objRow = _dtCodiciCassa.NewRow
                                objRow("CodArtForn") = RecordArt.Substring(6, 7)
                                objRow("CodiceCassa") = CodCassa
                                _dtCodiciCassa.Rows.Add(objRow)
                            End If
                        End If
                    End If
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Runs one import of DaSede.TXT from _PathFileFlussi and does nothing when the file is absent.
    ''' The file is read three times: once to build the cash-code table, once to process article and
    ''' offer records, and once per store to split out that store's type 72 records.
    ''' </summary>
    Private Sub Pelravio_Anagrafiche()

        Dim FullFileName As String

        Dim RecordArt As String
        Dim RecordResult As Integer

        Dim PuntoVendita As String
        Dim PathFileFlussoCentro As String

        Dim IDMagazz_i As Integer

        FullFileName = Path.Combine(_PathFileFlussi, "DaSede.TXT")

        If Not File.Exists(FullFileName) Then Exit Sub

        Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione anagrafiche.", Nothing, Nothing)

        ' These defaults are cached in fields before any record is processed because
        ' Pelravio_AnagraficaArticolo falls back on them.
        _intIDRepCassaDefault = _RepartiCassa.GetDefaultItemID
        _intIDLayoutEtichettaStandard = _LayoutEtichette.GetDefaultItemID(Sydadex.Anag.LayoutEtichette.TipoLayout.Standard)
        _intIDLayoutEtichettaOfferta = _LayoutEtichette.GetDefaultItemID(Sydadex.Anag.LayoutEtichette.TipoLayout.Offerta)
        _intIDAliquotaIVADefault = _AliquoteIVA.GetDefaultItemID

        ' This must run before the main pass, because the article step looks up cash codes by
        ' supplier code in the table it fills.
        Pelravio_FillDataTableCodiciCassa(FullFileName)

        'Legge il file dati per punto vendita ed elabora il record anagrafico
        Using StreamReader As StreamReader = New StreamReader(FullFileName, System.Text.Encoding.Default)
            Do
                RecordArt = StreamReader.ReadLine()
                ' ReadLine returns Nothing at end of file, which ends the loop.
                If RecordArt Is Nothing Then Exit Do
                RecordArt = RecordArt.TrimStart(Chr(&H1A))
                RecordResult = RecordArt.Length

                If RecordResult.Equals(256) Then
                    ' Each accepted record is logged at Debug level before dispatch. Record types
                    ' other than 71 and 73 are ignored in this pass.
                    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.File, $"Record: {RecordArt}", Nothing, Nothing)
                    Select Case RecordArt.Substring(0, 2).ToUpper
                        Case "71"
                            Pelravio_AnagraficaArticolo(RecordArt)

                        Case "73"
                            Pelravio_OffertaDettaglio(RecordArt)

                    End Select
                End If
            Loop
        End Using

        ' For each store, the code that _FornitorePuntiVendita gives for this supplier is compared
        ' with columns 2-5 of each type 72 record. Matches are written unchanged to a new file in
        ' a folder named after the store code padded to 8 digits, so store 15 gives 00000015.
        For Each IDMagazz_i In _IDsPV
            PuntoVendita = _FornitorePuntiVendita.GetItemCodIDMercato(_intIDFornCeDi, IDMagazz_i)

            PathFileFlussoCentro = Path.Combine(_PathFileFlussi, _PuntiVendita.GetItemCode(IDMagazz_i).PadLeft(8, Chr(Asc("0"))))
            If Not Directory.Exists(PathFileFlussoCentro) Then
                Directory.CreateDirectory(PathFileFlussoCentro)
            End If
            ' The millisecond timestamp gives each run its own file name. The writer creates the
            ' file for every store even when no record matches.
            PathFileFlussoCentro = Path.Combine(PathFileFlussoCentro, $"DocSede_{Now:yyyyMMddHHmmssfff}.TXT")

            Using StreamWriter As StreamWriter = New StreamWriter(PathFileFlussoCentro, True, System.Text.Encoding.Default)
                Using StreamReader As StreamReader = New StreamReader(FullFileName, System.Text.Encoding.Default)
                    Do
                        RecordArt = StreamReader.ReadLine()
                        If RecordArt Is Nothing Then Exit Do
                        RecordArt = RecordArt.TrimStart(Chr(&H1A))
                        RecordResult = RecordArt.Length

                        If RecordResult.Equals(256) Then
                            ' Type 72 records are never processed as data; they are only copied to
                            ' the store files.
                            If RecordArt.Substring(0, 2).ToUpper.Equals("72") Then
                                If RecordArt.Substring(2, 4).Equals(PuntoVendita) Then
                                    StreamWriter.WriteLine(RecordArt)
                                End If
                            End If
                        End If
                    Loop
                End Using
            End Using
        Next

        ' The source file goes to the backup routine only after all three passes have finished
        ' reading it.
        Call (New SevenZipCompress).BackupFile(FullFileName, True)

        Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione anagrafiche.", Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Entry point for this supplier's import. It loads every price cluster, and every store that
    ''' is neither an external warehouse nor a deposit, into the shared ID lists that the article,
    ''' offer and split steps iterate.
    ''' </summary>
    Private Sub Pelravio()

        Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione flussi Ce.Di. Pelravio", Nothing, Nothing)

        _IDsClusterPrezzi = _ClusterPrezzi.GetItemIDs(Nothing, Nothing, 0)
        _IDsPV = _PuntiVendita.GetItemIDs($"{"FLMagEsterno"} = 0 AND {"FLDeposito"} = 0", Nothing, 0)

        Pelravio_Anagrafiche()

        Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione flussi Ce.Di. Pelravio", Nothing, Nothing)

    End Sub


#End Region

#Region " OBLEREXCentroSud "

    ''' <summary>
    ''' When _UsaRepCassaCeDi is set, upserts cash departments by their integer code and overwrites
    ''' only the description. One object is reused and reset with SetDefault for each record.
    ''' </summary>
    Private Sub OBLEREXCentroSud_RepartiCassa(ByVal Reparti() As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATITABELLA5)

        If _UsaRepCassaCeDi Then

            Dim objRepCassa_i As New Sydadex.Anag.RepartiCassa.RepartoCassa

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione Reparti Cassa", Nothing, Nothing)

            For Each rec As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATITABELLA5 In Reparti

                objRepCassa_i.SetDefault()
                ' CODICE is converted through its string form, so a non-numeric code throws and
                ' stops the remaining records.
                objRepCassa_i.Codice = Integer.Parse(rec.CODICE.ToString)
                objRepCassa_i.ID = _RepartiCassa.GetItemID(objRepCassa_i.Codice)
                If objRepCassa_i.ID <> -1 Then
                    objRepCassa_i = _RepartiCassa.GetItem(objRepCassa_i.ID)
                End If
                objRepCassa_i.Descrizione = rec.DESCRIZIONE

                If objRepCassa_i.ID = -1 Then
                    _RepartiCassa.AddItem(objRepCassa_i)
                Else
                    _RepartiCassa.UpdItem(objRepCassa_i)
                End If
            Next

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione Reparti Cassa", Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' When _UsaAlberoMerc is set, upserts first-level tree nodes as categories matched by code,
    ''' overwriting only the description.
    ''' </summary>
    Private Sub OBLEREXCentroSud_AlberoECRLivello1(ByVal ECRLivello1() As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATITABELLA9)

        If _UsaAlberoMerc Then

            Dim objECRLiv_i As New Sydadex.Anag.Categorie.Categoria

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione albero ECR livello 1", Nothing, Nothing)

            ' GetUpperBound(0) is -1 for an empty array, so the loop then runs no iteration.
            For n As Integer = 0 To ECRLivello1.GetUpperBound(0)
                With ECRLivello1(n)
                    objECRLiv_i.SetDefault()
                    objECRLiv_i.Codice = .CODICE
                    objECRLiv_i.ID = _Categorie.GetItemID(objECRLiv_i.Codice)
                    If objECRLiv_i.ID <> -1 Then
                        objECRLiv_i = _Categorie.GetItem(objECRLiv_i.ID)
                    End If
                    objECRLiv_i.Descrizione = .DESCRIZIONE

                    If objECRLiv_i.ID = -1 Then
                        _Categorie.AddItem(objECRLiv_i)
                    Else
                        _Categorie.UpdItem(objECRLiv_i)
                    End If
                End With
            Next

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione albero ECR livello 1", Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Upserts second-level nodes as classes. The parent category is found from the first two
    ''' characters of the code, and the class is matched by parent and full code.
    ''' </summary>
    Private Sub OBLEREXCentroSud_AlberoECRLivello2(ByVal ECRLivello2() As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATITABELLA10)

        If _UsaAlberoMerc Then

            Dim objECRLiv_i As New Sydadex.Anag.Classi.Classe

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione albero ECR livello 2", Nothing, Nothing)

            For n As Integer = 0 To ECRLivello2.GetUpperBound(0)
                With ECRLivello2(n)
                    objECRLiv_i.SetDefault()
                    objECRLiv_i.Codice = .CODICE
                    ' The parent lookup passes True while the class lookup below passes False, the
                    ' same pattern as the third level.
                    objECRLiv_i.IDCategoria = _Categorie.GetItemID(.CODICE.Substring(0, 2), True, Nothing)
                    objECRLiv_i.ID = _Classi.GetItemID(objECRLiv_i.IDCategoria, objECRLiv_i.Codice, False, Nothing)
                    If objECRLiv_i.ID <> -1 Then
                        objECRLiv_i = _Classi.GetItem(objECRLiv_i.ID)
                    End If
                    objECRLiv_i.Descrizione = .DESCRIZIONE

                    If objECRLiv_i.ID = -1 Then
                        _Classi.AddItem(objECRLiv_i)
                    Else
                        _Classi.UpdItem(objECRLiv_i)
                    End If
                End With
            Next

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione albero ECR livello 2", Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Upserts third-level nodes as subclasses under the class found from the first two characters
    ''' (category) and the first five characters (class) of the code. A code starting 01102 looks up
    ''' category 01, then class 01102 within it.
    ''' </summary>
    Private Sub OBLEREXCentroSud_AlberoECRLivello3(ByVal ECRLivello3() As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATITABELLA11)

        If _UsaAlberoMerc Then

            Dim objECRLiv_i As New Sydadex.Anag.SottoClassi.SottoClasse

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Inizio importazione albero ECR livello 3", Nothing, Nothing)

            For n As Integer = 0 To ECRLivello3.GetUpperBound(0)
                With ECRLivello3(n)
                    objECRLiv_i.SetDefault()
                    objECRLiv_i.Codice = .CODICE
                    objECRLiv_i.IDClasse = _Classi.GetItemID(_Categorie.GetItemID(.CODICE.Substring(0, 2), True, Nothing),
                                                             .CODICE.Substring(0, 5), True, Nothing)
                    objECRLiv_i.ID = _SottoClassi.GetItemID(objECRLiv_i.IDClasse, objECRLiv_i.Codice, False, Nothing)
                    If objECRLiv_i.ID <> -1 Then
                        objECRLiv_i = _SottoClassi.GetItem(objECRLiv_i.ID)
                    End If
                    objECRLiv_i.Descrizione = .DESCRIZIONE

                    If objECRLiv_i.ID = -1 Then
                        _SottoClassi.AddItem(objECRLiv_i)
                    Else
                        _SottoClassi.UpdItem(objECRLiv_i)
                    End If
                End With
            Next

            Log.WriteLog(Log.LevelType.Information, Log.LoggerType.File, "Fine importazione albero ECR livello 3", Nothing, Nothing)
        End If
    End Sub


#End Region

End Class
