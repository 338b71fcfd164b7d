' Imports Ce.Di. supplier flows into the article, price and offer registries, one point of sale at
' a time. EvbeRex and TPListini each loop over the points of sale whose FLDeposito is 0. For each
' one they set the shared fields _PuntoVendita and _dtCodiciCassa, then run the per-store import
' methods, which read those fields, so the fields must be set first. EvbeRex_Promo turns
' pipe-separated promo lines into offer headers and details. TPListini_Articoli matches each
' price-list line to an article, either by supplier code or through the barcode table built by
' TPListini_GetDataTableCodiciCassa, and then updates the article, its barcodes, its cluster
' selling price and its supplier list price. Once every store has been processed, the source files
' are archived with SevenZipCompress.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.Offerte
Imports Sydadex.Shared

Partial Public Class ImportFlussiCeDi

#Region " Private "

    ''' <summary>
    ''' Reads every E_*_PROMORIG.txt in _PathFileFlussi one line at a time and splits each line on
    ''' '|'. Each line yields at most one offer detail for one article, tied to the current
    ''' _PuntoVendita. Any exception on a line is caught and logged, so only that line is lost and
    ''' the rest of the file still runs. EvbeRex calls this once per point of sale, so the same
    ''' files are read again for every store.
    ''' </summary>
    Private Sub EvbeRex_Promo()

        Dim strRecord As String
        Dim arrRecord() As String
        Dim strCodArtForn As String

        ' The header and detail records are reused across lines, and SetDefault at the start of
        ' each line clears them. When a stored item is found, GetItem replaces the record, so
        ' saved values are the starting point for the merge.
        Dim OffertaTestata_Rec As New OfferteTestata.OffertaTestata
        Dim OffertaDettaglio_Rec As New OfferteDettaglio.OffertaDettaglio
        Dim dtaDtIni As Date
        Dim dtaDtFin As Date

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Inizio importazione promo.")

        ' The files are processed in the order Directory.GetFiles returns them. When two files
        ' touch the same offer, their date ranges merge, but detail fields end up with the values
        ' from whichever line is read last.
        For Each strFileName As String In Directory.GetFiles(_PathFileFlussi, "E_*_PROMORIG.txt")

            Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, $"Inizio importazione file: {strFileName}")

            ' Read with Encoding.Default, whereas TPListinoC.txt is read with a UTF-8 reader.
            Using srFile As New IO.StreamReader(strFileName, Encoding.Default)

                Do
                    strRecord = srFile.ReadLine()
                    If strRecord Is Nothing Then Exit Do

                    Try

                        'Colonna       N°    Lunghezza	Descrizione
                        'PuntoVendita	1	    3	        Codice Negozio
                        'CodiceOfferta	2	    13	        Codice Offerta*
                        'BariloteOfferta 3      13          Codice Cassa
                        'CodiceArticolo	4	    13	        Codice Articolo.
                        'ProgrOfferta	5	    6	        Progr offerta(Numero che individua variazioni della offerta)
                        'CodSpecie	    6	    13	        Codice Specie
                        'DescSpecie	    7	    13	        Descrizione Specie
                        'Negozio	    8	    13	        Descrizione Negozio (del pv o del riparto pv)
                        'CodPersona	    9	    13	        Codice Persona
                        'PrezzoProv	    10	    15	        Prezzo prevalente (camp 6_17)
                        '?prc_si-No2	    44	    1	        ?e 1 prezzo SI ?2 prz NO     
                        '                                   Attiva vign, No(se NO perciò 3/2 Bollino)
                        'DescTipBoll	46	    3	        Tipo Bollino
                        'TipoOfferta	51	    2	        1=promo 1 (porta via con tutto il prz bollino),
                        '                                   2=promo 2(selez. Scont. Attiva e p.t.o inカa)
                        'DurataOffeDal	28	    8	        Data pubblicazione dal (numerica)
                        'DurataOffeAl	29	    8	        Data pubblicazione al

                        arrRecord = strRecord.Split("|"c)

                        strCodArtForn = arrRecord.ElementAtOrNull(3).TrimStart("0").Trim()

                        OffertaTestata_Rec.SetDefault()

                        ' The offer code in column 1 identifies the header, so every line with the
                        ' same code adds to one offer.
                        OffertaTestata_Rec.Codice = arrRecord.ElementAtOrNull(1).Trim()
                        OffertaTestata_Rec.ID = _OfferteTestata.GetItemID(OffertaTestata_Rec.Codice)
                        If OffertaTestata_Rec.ID <> -1 Then OffertaTestata_Rec = _OfferteTestata.GetItem(OffertaTestata_Rec.ID)

                        ' Only offers still in state Definita are written. An offer that has moved
                        ' to another state keeps its header, and no detail rows are added to it. A
                        ' new header always gets past this check.
                        If OffertaTestata_Rec.ID = -1 OrElse OffertaTestata_Rec.CodStato = OffertaTestata_Stato.Definita Then

                            ' The publication dates are in columns 27 and 28 (0-based) and must be
                            ' in exact dd/MM/yyyy form. Any other text throws, and that line is
                            ' logged and skipped.
                            dtaDtIni = Date.ParseExact(arrRecord.ElementAtOrNull(27).Trim(), "dd/MM/yyyy", CultureInfo.InvariantCulture)
                            dtaDtFin = Date.ParseExact(arrRecord.ElementAtOrNull(28).Trim(), "dd/MM/yyyy", CultureInfo.InvariantCulture)

                            ' The description is overwritten on existing headers as well, not only
                            ' on new ones.
                            OffertaTestata_Rec.Descrizione = "Offerta Ce.Di."

                            ' A new header takes its dates from the first line that names it, is
                            ' activated for the current store only, takes that store's price
                            ' cluster, and gets -1 for its category, offer type and promo IDs.
                            If OffertaTestata_Rec.ID = -1 Then

                                OffertaTestata_Rec.DataInizio = dtaDtIni
                                OffertaTestata_Rec.DataFine = dtaDtFin
                                OffertaTestata_Rec.IDPVAttivazione.Add(_PuntoVendita.ID)
                                OffertaTestata_Rec.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
                                OffertaTestata_Rec.CodStato = OffertaTestata_Stato.Definita
                                OffertaTestata_Rec.IDCategoriaTessFid = -1
                                OffertaTestata_Rec.IDTipoOfferta = -1
                                OffertaTestata_Rec.IDPromo = -1

                            Else

                                ' An existing header's range only ever widens. For example, a
                                ' header running from day 10 to day 20 and a line from day 5 to
                                ' day 15 give a range from day 5 to day 20.
                                If Date.Compare(dtaDtIni, OffertaTestata_Rec.DataInizio) < 0 Then
                                    OffertaTestata_Rec.DataInizio = dtaDtIni
                                End If

                                If Date.Compare(dtaDtFin, OffertaTestata_Rec.DataFine) > 0 Then
                                    OffertaTestata_Rec.DataFine = dtaDtFin
                                End If

                                ' The current store is added only when it is not already listed,
                                ' so the same file read for another store extends the activation
                                ' list without duplicates.
                                If OffertaTestata_Rec.IDPVAttivazione Is Nothing _
                                    OrElse OffertaTestata_Rec.IDPVAttivazione.Count = 0 _
                                    OrElse OffertaTestata_Rec.IDPVAttivazione.IndexOf(_PuntoVendita.ID) = -1 Then
                                    OffertaTestata_Rec.IDPVAttivazione.Add(_PuntoVendita.ID)
                                End If

                            End If

                            ' The detail below takes OffertaTestata_Rec.ID right after this call,
                            ' so for a new header it uses whatever ID the record holds once
                            ' AddItem returns.
                            If OffertaTestata_Rec.ID = -1 Then
                                _OfferteTestata.AddItem(OffertaTestata_Rec)
                            Else
                                _OfferteTestata.UpdItem(OffertaTestata_Rec)
                            End If

                            OffertaDettaglio_Rec.SetDefault()

                            OffertaDettaglio_Rec.IDOffertaTestata = OffertaTestata_Rec.ID
                            OffertaDettaglio_Rec.CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo
                            ' The article is resolved through the Ce.Di. supplier mapping. When no
                            ' mapping exists (-1), no detail is written, but the header saved
                            ' above is kept.
                            OffertaDettaglio_Rec.IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, strCodArtForn)
                            If OffertaDettaglio_Rec.IDEntitaAnag <> -1 Then

                                ' A detail is keyed by header, entity type and article. When an
                                ' article appears twice in one offer, the second line updates the
                                ' same row rather than adding a new one.
                                OffertaDettaglio_Rec.ID = _OfferteDettaglio.GetItemID(OffertaDettaglio_Rec.IDOffertaTestata, OffertaDettaglio_Rec.CodTipoEntitaAnag, OffertaDettaglio_Rec.IDEntitaAnag)
                                If OffertaDettaglio_Rec.ID <> -1 Then OffertaDettaglio_Rec = _OfferteDettaglio.GetItem(OffertaDettaglio_Rec.ID)

                                ' Each detail gets the dates from its own line, not the merged
                                ' header range, so a detail can be narrower than its header.
                                OffertaDettaglio_Rec.CodStato = OffertaDettaglio_CodStato.Pubblicato
                                OffertaDettaglio_Rec.DataInizio = dtaDtIni
                                OffertaDettaglio_Rec.DataFine = dtaDtFin

                                'Una promo è di base una Vantaggio fisso?
                                Select Case arrRecord.ElementAtOrNull(50).Trim()
                                    ' Type "0": activation is one unit with a step of one, and the
                                    ' reward is column 9 parsed with the invariant culture, so "."
                                    ' is the decimal separator. A value other than "0", "1" or "2"
                                    ' in column 50 leaves CodTipo and the amounts as SetDefault or
                                    ' the stored row had them, and the row is still saved.
                                    Case "0"
                                        OffertaDettaglio_Rec.CodTipo = OffertaDettaglio_Tipo.Vantaggio_Fisso
                                        OffertaDettaglio_Rec.ValAtt = 1
                                        OffertaDettaglio_Rec.ValAttStep = 1
                                        OffertaDettaglio_Rec.ValRicompensa = Decimal.Parse(arrRecord.ElementAtOrNull(9), NumberStyles.Any, CultureInfo.InvariantCulture)
                                    Case "1"
                                        'Sconto
                                        OffertaDettaglio_Rec.CodTipo = OffertaDettaglio_Tipo.Prodotto_A_Prezzo_Fisso
                                        ' Columns 51 and 52 are parsed with the current culture,
                                        ' unlike column 9. For example, "3" and "2" give ValAtt 3,
                                        ' a step of 3 and a reward of 3 - 2 = 1.
                                        OffertaDettaglio_Rec.ValAtt = Decimal.Parse(arrRecord.ElementAtOrNull(51).Trim())
                                        OffertaDettaglio_Rec.ValAttStep = OffertaDettaglio_Rec.ValAtt
                                        OffertaDettaglio_Rec.ValRicompensa = OffertaDettaglio_Rec.ValAtt - Decimal.Parse(arrRecord.ElementAtOrNull(52).Trim())
                                        OffertaDettaglio_Rec.PrezzoVend = Decimal.Parse(arrRecord.ElementAtOrNull(9), NumberStyles.Any, CultureInfo.InvariantCulture)
                                    Case "2"
                                        'Quando Vale "2" vuol dire che c'è un Bollino "opzionale" associato
                                        'Prendiamo la Diff Prezzo promo/originale come valore ricompensa
                                        OffertaDettaglio_Rec.ValAtt = Decimal.Parse(arrRecord.ElementAtOrNull(46), NumberStyles.Any, CultureInfo.InvariantCulture)
                                        ' The activation quantity comes from column 46 and also
                                        ' serves as the step.
                                        OffertaDettaglio_Rec.ValAttStep = OffertaDettaglio_Rec.ValAtt

                                        OffertaDettaglio_Rec.ValRicompensa = Decimal.Parse(arrRecord.ElementAtOrNull(47), NumberStyles.Any, CultureInfo.InvariantCulture)
                                        ' A non-zero column 47 makes the row A_N_Paga_M with that
                                        ' reward: for example, "3" and "1" give ValAtt 3 and
                                        ' reward 1. A zero in column 47 falls back to column 48,
                                        ' for example "0.50" gives a reward of 0.50, and makes the
                                        ' row Prodotto_AQ_Prezzo_Prom.
                                        If OffertaDettaglio_Rec.ValRicompensa = 0D Then

                                            If String.IsNullOrEmpty(arrRecord.ElementAtOrNull(48)) Then
                                                OffertaDettaglio_Rec.ValRicompensa = Nothing
                                            Else
                                                OffertaDettaglio_Rec.ValRicompensa = Decimal.Parse(arrRecord.ElementAtOrNull(48), NumberStyles.Any, CultureInfo.InvariantCulture)
                                            End If
                                            OffertaDettaglio_Rec.CodTipo = OffertaDettaglio_Tipo.Prodotto_AQ_Prezzo_Prom
                                        Else
                                            OffertaDettaglio_Rec.CodTipo = OffertaDettaglio_Tipo.A_N_Paga_M
                                        End If
                                        ' For types "1" and "2", column 9 is stored as the selling
                                        ' price, whereas type "0" stores it as the reward.
                                        OffertaDettaglio_Rec.PrezzoVend = Decimal.Parse(arrRecord.ElementAtOrNull(9), NumberStyles.Any, CultureInfo.InvariantCulture)
                                End Select

                                ' A new detail is added and an existing one is updated in place.
                                If OffertaDettaglio_Rec.ID = -1 Then
                                    _OfferteDettaglio.AddItem(OffertaDettaglio_Rec)
                                Else
                                    _OfferteDettaglio.UpdItem(OffertaDettaglio_Rec)
                                End If

                            End If


                        End If

                    Catch ex As Exception

                        ' The message and the raw record go to the default logger so the failing
                        ' line can be found. The stack trace is written only to the file logger.
                        Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Default, ex.Message)
                        Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Default, $"Record: {strRecord}")

                        'Aggiungo lo Stack nella seconda riga
                        Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, String.Empty, ex)

                    End Try

                Loop

            End Using

        Next

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Fine importazione promo.")

    End Sub

    ''' <summary>
    ''' Runs the Distributore Sud import for each point of sale with FLDeposito = 0. For each store
    ''' it rebuilds the barcode table and then runs the article, Rifa article and promo imports in
    ''' that order, because those methods read _PuntoVendita and _dtCodiciCassa.
    ''' </summary>
    Private Sub EvbeRex()

        Dim l_ParamFilter As String
        Dim l_ColIDPV As Collection(Of Integer)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Inizio importazione flussi Distributore Sud")

        ' Both halves of the filter test the same field, so the selection is the points of sale
        ' whose FLDeposito is 0.
        l_ParamFilter = "FLDeposito = 0 AND FLDeposito = 0"

        l_ColIDPV = _PuntiVendita.GetItemIDs(l_ParamFilter, "Codice", 0)
        For Each l_IDPV As Integer In l_ColIDPV

            ' The shared current store is set before anything else in the loop body. The methods
            ' called below read its ID and price cluster.
            _PuntoVendita = _PuntiVendita.GetItem(l_IDPV)

            ' The barcode table is rebuilt for each store, so a store never sees a table left over
            ' from the previous iteration.
            _dtCodiciCassa = EvbeRex_GetDataTableCodiciCassaFull()

            EvbeRex_ArticoliFull()

            EvbeRex_ArticoliFullRifa()

            EvbeRex_Promo()

        Next

        Dim SevenZipCompress_Rec As New SevenZipCompress

        ' These files are archived once, after every point of sale has been processed, even if
        ' some records failed and were only logged.
        SevenZipCompress_Rec.BackupFile(Path.Combine(_PathFileFlussi, "Articoli.dat"), True)
        ' The promo files are listed again here, and Cedi.TXT and Rifa.TXT are appended by fixed
        ' name. File.Exists skips any of those names that is not present, so a missing flow file
        ' does not stop the archiving.
        For Each strFileName As String In Directory.GetFiles(_PathFileFlussi, "E_*_PROMORIG.txt").Concat({Path.Combine(_PathFileFlussi, "Cedi.TXT"), Path.Combine(_PathFileFlussi, "Rifa.TXT")})
            If File.Exists(strFileName) Then SevenZipCompress_Rec.BackupFile(strFileName, True)
        Next

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Fine importazione flussi Distributore Sud")

    End Sub

    ''' <summary>
    ''' Builds an in-memory table of barcodes from TPListinoC.txt with the columns CodArtForn,
    ''' CodiceCassa and NumPezzi. When the file is absent, the empty table with those three columns
    ''' is returned, so callers' Select calls simply find no rows. There is no per-line catch here:
    ''' a non-integer count in column 2 throws out of the method.
    ''' </summary>
    Private Function TPListini_GetDataTableCodiciCassa() As DataTable

        Dim dtCodiciCassa As New DataTable
        Dim drRow As DataRow

        dtCodiciCassa.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        dtCodiciCassa.Columns.Add(New DataColumn("CodiceCassa", GetType(String)))
        dtCodiciCassa.Columns.Add(New DataColumn("NumPezzi", GetType(Integer)))

        Dim strFileName As String = Path.Combine(_PathFileFlussi, "TPListinoC.txt")

        If IO.File.Exists(strFileName) Then

            Dim strRecord As String
            Dim arrRecord() As String
            Dim strCodiceCassa As String

            ' The file is read as UTF-8, unlike the other flow files, which use Encoding.Default.
            Using srFile As New IO.StreamReader(strFileName, New UTF8Encoding(False))

                Do
                    strRecord = srFile.ReadLine()
                    If strRecord Is Nothing Then Exit Do

                    If Not String.IsNullOrEmpty(strRecord) Then

                        arrRecord = strRecord.Split("|"c)

                        'Leggo codice cassa
                        strCodiceCassa = arrRecord(1).Trim()

                        'Validazione codice a barre
                        If Not eBarCode.IsUpcEanOK(strCodiceCassa) Then strCodiceCassa = String.Empty

                        ' A barcode that fails IsUpcEanOK has already been blanked and is dropped
                        ' here, as is any code that is not numeric.
                        If Not String.IsNullOrEmpty(strCodiceCassa) Then
                            If IsNumeric(strCodiceCassa) Then

                                drRow = dtCodiciCassa.NewRow

                                drRow("CodArtForn") = arrRecord(0).TrimStart("0"c).Trim()
                                drRow("CodiceCassa") = strCodiceCassa
                                drRow("NumPezzi") = Integer.Parse(arrRecord(2))

                                dtCodiciCassa.Rows.Add(drRow)

                            End If
                        End If

                    End If

                Loop

            End Using
        End If

        Return dtCodiciCassa

    End Function

    ''' <summary>
    ''' Imports TPListinoA.txt for the current store, if the file exists. For each line it finds or
    ''' creates the article, updates its registry fields and barcodes, sets the cluster selling
    ''' price, ensures the supplier-article link and inserts today's negotiated list price. Nothing
    ''' catches exceptions here, so one bad line stops the rest of the file and propagates to
    ''' TPListini.
    ''' </summary>
    Private Sub TPListini_Articoli()

        Dim strFileName As String
        Dim intIDRepartoCassaDef As Integer
        Dim intIDLayoutEtichettaStandardDef As Integer
        Dim intIDLayoutEtichettaOfferteDef As Integer
        Dim intIDAliquotaIVADef As Integer
        Dim decAliquotaIVADef As Decimal

        strFileName = Path.Combine(_PathFileFlussi, "TPListinoA.txt")

        If IO.File.Exists(strFileName) Then

            Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Inizio importazione listino articoli.")

            ' The registry defaults are read once per call and reused for every line.
            intIDRepartoCassaDef = _RepartiCassa.GetDefaultItemID()
            intIDLayoutEtichettaStandardDef = _LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.ArticoliStandard)
            intIDLayoutEtichettaOfferteDef = _LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.ArticoliOfferte)
            intIDAliquotaIVADef = _AliquoteIVA.GetDefaultItemID()
            decAliquotaIVADef = _AliquoteIVA.GetAliquotaDefault()

            Dim strCodArtForn As String
            Dim strCodiceCassa As String
            Dim decPrezzoVend As Decimal
            Dim arrRecord() As String
            Dim lngIDArtForn As Long

            Dim ArticoloForn_Rec_Old As New Articoli.Articolo
            Dim ArticoloForn_Rec As New Articoli.Articolo
            Dim ArtCodiceCassa_Rec As New ArtCodiciCassa.ArtCodiceCassa
            Dim ArtPrezzoVendCl_Rec As New ArtPrezziVendCluster.ArtPrezzoVendCluster
            Dim ArtFornPrezzoListino_Rec As New ArtFornPrezziListino.ArtFornPrezzoListino
            Dim ArticoloForn_Rec2 As New ArticoliForn.ArticoloForn

            Using srFile As New IO.StreamReader(strFileName, Encoding.Default)

                Dim strRecord As String

                Do
                    strRecord = srFile.ReadLine()
                    If strRecord Is Nothing Then Exit Do

                    Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Default, $"Record: {strRecord}")

                    arrRecord = strRecord.Split("|"c)

                    ' Column 0 holds the supplier code. Stripping leading zeros matches how codes
                    ' are stored in _dtCodiciCassa and in the supplier mapping.
                    strCodArtForn = arrRecord(0).TrimStart("0").Trim()

                    'Carichiamo l'articolo del fornitore
                    ArticoloForn_Rec.SetDefault()

                    'Provo a vedere se esiste il codice articolo per il forn
                    'Se no cerco per codice cassa
                    ArticoloForn_Rec.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, strCodArtForn)

                    'Cerco per codice cassa
                    If ArticoloForn_Rec.ID = -1 Then
                        ' Fallback lookup: the code's barcodes from TPListinoC.txt are tried in
                        ' table order, and the first one already linked to an article decides the
                        ' match.
                        For Each drCodCassa As DataRow In _dtCodiciCassa.Select($"CodArtForn = '{strCodArtForn}'")
                            strCodiceCassa = drCodCassa("CodiceCassa").ToString.Trim()
                            If eBarCode.IsUpcEanOK(strCodiceCassa) Then
                                'Carico il codice a barre
                                ArticoloForn_Rec.ID = _ArtCodiciCassa.GetItemIDArt(strCodiceCassa)
                                If ArticoloForn_Rec.ID <> -1 Then
                                    Exit For
                                End If
                            End If
                        Next
                    End If

                    ' An unmatched line creates a new article in state 998, with the default
                    ' standard and offer label layouts and one label each. A matched article is
                    ' loaded whole, so fields the file does not carry keep their stored values.
                    If ArticoloForn_Rec.ID = -1 Then
                        ArticoloForn_Rec.SetDefault()
                        ArticoloForn_Rec.CodStato = 998 'codice per identificare nuovo articolo da importare ma non pronto a vendere
                        ArticoloForn_Rec.IDLayoutEtichettaStandard = intIDLayoutEtichettaStandardDef
                        ArticoloForn_Rec.NumEtichetteStandard = 1
                        ArticoloForn_Rec.IDLayoutEtichettaOfferta = intIDLayoutEtichettaOfferteDef
                        ArticoloForn_Rec.NumEtichetteOfferta = 1
                    Else
                        ArticoloForn_Rec = _Articoli.GetItem(ArticoloForn_Rec.ID)
                    End If

                    ArticoloForn_Rec_Old = ArticoloForn_Rec

                    ' Descriptions from the file replace stored ones only when _UsaDescrArtCeDi is
                    ' set. New articles always take them.
                    If _UsaDescrArtCeDi OrElse ArticoloForn_Rec.ID = -1 Then
                        ArticoloForn_Rec.Descrizione = arrRecord(1).Trim()
                        ArticoloForn_Rec.DescrBreve = arrRecord(2).Trim()
                    End If

                    ' Column 3 is cast directly to the sale type. A non-numeric value throws.
                    ArticoloForn_Rec.CodTipoVendArt = CType(Short.Parse(arrRecord(3)), Articolo_TipoVend)

                    'Per il vsto che le Aliquote ce le dobbiamo inventare, mettiamo l'aliquota di default quando non è possibile leggere i valori
                    'Dalle righe dei listini, visto che questi dati ci servono solo a fini di stampa e visualizzazione OK
                    'Approssimata. Tanto non è fatturazione....
                    If Decimal.TryParse(arrRecord(6), NumberStyles.Any, CultureInfo.InvariantCulture, ArticoloForn_Rec.AliquotaIVA) Then
                        ' Column 6 is a percentage, so "22" becomes 0.22. The default rate used in
                        ' the Else branch is assigned as is, without dividing.
                        ArticoloForn_Rec.AliquotaIVA /= 100D
                    Else
                        ArticoloForn_Rec.AliquotaIVA = decAliquotaIVADef
                    End If

                    ' The VAT ID is looked up from the rate. A rate with no match falls back to
                    ' the default ID.
                    ArticoloForn_Rec.IDAliquotaIVA = _AliquoteIVA.GetItemID(ArticoloForn_Rec.AliquotaIVA, Nothing, False)
                    If ArticoloForn_Rec.IDAliquotaIVA = -1 Then ArticoloForn_Rec.IDAliquotaIVA = intIDAliquotaIVADef

                    ' The unit of measure comes from the symbol in column 4, with "PZ" as the
                    ' fallback when the symbol is unknown.
                    ArticoloForn_Rec.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(arrRecord(4).Trim)

                    If ArticoloForn_Rec.IDUnitaMisuraConf = -1 Then
                        ArticoloForn_Rec.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("PZ")
                    End If

                    ' Column 5 is in thousandths: "1500" gives a pack quantity of 1.5.
                    ArticoloForn_Rec.QtaConf = Decimal.Parse(arrRecord(5).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 1000D

                    'Se gestito il reparto cassa sulla riga, lo prendiamo altrimenti se nuovo, il def.
                    If _UsaRepCassaCeDi Then
                        ' With _UsaRepCassaCeDi, column 10 is always applied. Without it, only new
                        ' articles get the default department, and existing ones keep theirs.
                        ArticoloForn_Rec.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(arrRecord(10).Trim), True)
                    Else
                        If ArticoloForn_Rec.ID = -1 Then
                            ArticoloForn_Rec.IDRepartoCassa = intIDRepartoCassaDef
                        End If
                    End If

                    ' The product tree is resolved level by level from columns 7, 8 and 9, and
                    ' each level's lookup is scoped by the parent ID found just before it.
                    If _UsaAlberoMerc Then

                        ArticoloForn_Rec.IDCategoria = _Categorie.GetItemID(arrRecord(7).Trim(), True)
                        ArticoloForn_Rec.IDClasse = _Classi.GetItemID(ArticoloForn_Rec.IDCategoria, arrRecord(8).Trim(), True)
                        ArticoloForn_Rec.IDSottoClasse = _SottoClassi.GetItemID(ArticoloForn_Rec.IDClasse, arrRecord(9).Trim(), False)

                    End If

                    If ArticoloForn_Rec.ID = -1 Then

                        ' The barcode, price and supplier-link steps below use
                        ' ArticoloForn_Rec.ID, so for a new article they rely on the ID the record
                        ' holds after AddItem.
                        _Articoli.AddItem(ArticoloForn_Rec)

                    Else

                        _Articoli.UpdItem(ArticoloForn_Rec)

                        ' Only existing articles outside states 998 and 999 are checked. A change
                        ' to the short description, VAT or till department, compared with
                        ' ArticoloForn_Rec_Old, marks the article VariazioneStruttura.
                        If Not ArticoloForn_Rec.CodStato = 998 AndAlso
                           Not ArticoloForn_Rec.CodStato = 999 Then

                            If Not ArticoloForn_Rec.DescrBreve = ArticoloForn_Rec_Old.DescrBreve OrElse
                               Not ArticoloForn_Rec.IDAliquotaIVA = ArticoloForn_Rec_Old.IDAliquotaIVA OrElse
                               Not ArticoloForn_Rec.IDRepartoCassa = ArticoloForn_Rec_Old.IDRepartoCassa Then
                                _Articoli.SetArtStatus(ArticoloForn_Rec.ID, Articolo_CodStato.VariazioneStruttura, False)
                            End If

                            ' Shelf labels are queued only for articles sold at the tills on or
                            ' after _dtaSbarramentoEtichette. The two flags say whether the
                            ' description changed or whether the unit or pack quantity changed.
                            If ArticoloForn_Rec.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then
                                If Not ArticoloForn_Rec.Descrizione = ArticoloForn_Rec_Old.Descrizione OrElse
                                   Not ArticoloForn_Rec.IDUnitaMisuraConf = ArticoloForn_Rec_Old.IDUnitaMisuraConf OrElse
                                   Not ArticoloForn_Rec.QtaConf = ArticoloForn_Rec_Old.QtaConf Then
                                    _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(ArticoloForn_Rec.ID, 0, False, False, Not ArticoloForn_Rec.Descrizione = ArticoloForn_Rec_Old.Descrizione, Not ArticoloForn_Rec.IDUnitaMisuraConf = ArticoloForn_Rec_Old.IDUnitaMisuraConf OrElse Not ArticoloForn_Rec.QtaConf = ArticoloForn_Rec_Old.QtaConf, False)
                                End If
                            End If

                        End If

                    End If

                    'Carico i codici cassa
                    For Each drCodCassa As DataRow In _dtCodiciCassa.Select($"CodArtForn = '{strCodArtForn}'")

                        ' Every valid barcode listed for this supplier code is processed, not only
                        ' the one used for matching.
                        strCodiceCassa = drCodCassa("CodiceCassa").ToString.Trim()

                        If eBarCode.IsUpcEanOK(strCodiceCassa) Then

                            'carico l'anagrafica del Codice a barre
                            ArtCodiceCassa_Rec.SetDefault()
                            ArtCodiceCassa_Rec.ID = _ArtCodiciCassa.GetItemID(strCodiceCassa)

                            ' An unknown barcode is created for this article as
                            ' PrincipaleAggiuntivo in state Nuovo.
                            If ArtCodiceCassa_Rec.ID = -1 Then

                                ArtCodiceCassa_Rec.IDArt = ArticoloForn_Rec.ID
                                ArtCodiceCassa_Rec.Codice = strCodiceCassa
                                ArtCodiceCassa_Rec.CodTipo = ArtCodiceCassa_Tipo.PrincipaleAggiuntivo
                                ArtCodiceCassa_Rec.CodStato = ArtCodiceCassa_Stato.Nuovo
                                _ArtCodiciCassa.AddItem(ArtCodiceCassa_Rec)

                            Else

                                ArtCodiceCassa_Rec = _ArtCodiciCassa.GetItem(ArtCodiceCassa_Rec.ID)

                                'Se non associato all'articolo giusto, lo sposto se abilitato
                                If Not ArtCodiceCassa_Rec.IDArt = ArticoloForn_Rec.ID AndAlso _SpostaCodiciCassa Then
                                    ArtCodiceCassa_Rec.IDArt = ArticoloForn_Rec.ID
                                    ArtCodiceCassa_Rec.CodStato = ArtCodiceCassa_Stato.Attivo
                                    _ArtCodiciCassa.UpdItem(ArtCodiceCassa_Rec)
                                End If

                            End If
                        End If

                    Next

                    'Iniziamo a vedere il Prezzo di vend
                    decPrezzoVend = Decimal.Parse(arrRecord(13).Trim(), NumberStyles.Any, CultureInfo.InvariantCulture) / 100D

                    ' Column 13 is in cents, so "199" gives 1.99. A zero price skips all
                    ' selling-price handling for the line.
                    If decPrezzoVend <> 0D Then

                        ArtPrezzoVendCl_Rec.IDArt = ArticoloForn_Rec.ID
                        ArtPrezzoVendCl_Rec.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
                        ' GetItem replaces the record, so the two assignments above serve only as
                        ' lookup arguments.
                        ArtPrezzoVendCl_Rec = _ArtPrezziVendCluster.GetItem(ArtPrezzoVendCl_Rec.IDArt, ArtPrezzoVendCl_Rec.IDClusterPrezzi)

                        ' A zero stored taxed price means no price has been set yet. The file
                        ' price becomes the taxed price, the net price (via MenoIVA to 2 decimals)
                        ' and the suggested price, dated today and marked Forzato, and a label is
                        ' queued.
                        If ArtPrezzoVendCl_Rec.PrezzoVendIvato = 0D Then

                            ArtPrezzoVendCl_Rec.PrezzoVendIvato = decPrezzoVend
                            ArtPrezzoVendCl_Rec.PrezzoVend = MathFunctions.MenoIVA(decPrezzoVend, ArtPrezzoVendCl_Rec.AliquotaIVA, 2)
                            ArtPrezzoVendCl_Rec.PrezzoVendConsigliato = decPrezzoVend
                            ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoData = Now.Date
                            ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Forzato

                            _ArtPrezziVendCluster.AddItem(ArtPrezzoVendCl_Rec)

                            _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(ArtPrezzoVendCl_Rec.IDArt, 0, False, False, False, False, False, True)

                        ElseIf _UsaPrzVendCons AndAlso Not ArtPrezzoVendCl_Rec.PrezzoVendIvato = decPrezzoVend Then

                            ' The flags compare the old price with the new one. For example, an
                            ' old price of 2.50 and a file price of 1.99 set blnPrezzoSuperiore
                            ' and send it to the label queue.
                            Dim blnPrezzoSuperiore As Boolean = ArtPrezzoVendCl_Rec.PrezzoVendIvato > decPrezzoVend
                            Dim blnPrezzoInferiore As Boolean = ArtPrezzoVendCl_Rec.PrezzoVendIvato < decPrezzoVend

                            ArtPrezzoVendCl_Rec.PrezzoVendIvato = decPrezzoVend
                            ArtPrezzoVendCl_Rec.PrezzoVend = MathFunctions.MenoIVA(decPrezzoVend, ArtPrezzoVendCl_Rec.AliquotaIVA, 2)
                            ArtPrezzoVendCl_Rec.PrezzoVendConsigliato = decPrezzoVend
                            ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoData = Now.Date
                            ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Forzato

                            _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(ArtPrezzoVendCl_Rec.IDArt, 0, False, False, False, False, blnPrezzoSuperiore, blnPrezzoInferiore)
                            _ArtPrezziVendCluster.AddItem(ArtPrezzoVendCl_Rec)

                        ElseIf ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoData < Now.Date Then

                            If Not ArtPrezzoVendCl_Rec.PrezzoVendConsigliato = decPrezzoVend Then

                                ArtPrezzoVendCl_Rec.PrezzoVendConsigliato = decPrezzoVend
                                ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoData = Now.Date
                                ArtPrezzoVendCl_Rec.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.AutoImportCevi

                                _ArtPrezziVendCluster.AddItem(ArtPrezzoVendCl_Rec)

                            End If

                        End If

                    End If

                    'Leggo idArtFornit
                    lngIDArtForn = _ArticoliForn.GetItemID(_intIDFornCeDi, strCodArtForn)

                    ' When the supplier-article link does not exist, it is created for the article
                    ' resolved above, and the ID it holds after AddItem is used for the list
                    ' price.
                    If lngIDArtForn = -1 Then
                        ArticoloForn_Rec2.SetDefault()
                        ArticoloForn_Rec2.IDFornitore = _intIDFornCeDi
                        ArticoloForn_Rec2.CodArtForn = strCodArtForn
                        ArticoloForn_Rec2.IDArt = ArticoloForn_Rec.ID
                        _ArticoliForn.AddItem(ArticoloForn_Rec2)
                        lngIDArtForn = ArticoloForn_Rec2.ID
                    End If

                    ' The list price key is made of the link, the store's cluster,
                    ' Prezzo_Negoziato, today's date and the fixed end value #1/1/1900#.
                    ArtFornPrezzoListino_Rec.SetDefault()
                    ArtFornPrezzoListino_Rec.IDArtForn = lngIDArtForn
                    ArtFornPrezzoListino_Rec.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
                    ArtFornPrezzoListino_Rec.Tipo = ArtFornPrezzoListino_Tipo.Prezzo_Negoziato
                    ArtFornPrezzoListino_Rec.DataInizioValidita = Now.Date
                    ArtFornPrezzoListino_Rec.DataFineValidita = #1/1/1900#

                    ArtFornPrezzoListino_Rec.ID = _ArtFornPrezziListino.GetItemID(ArtFornPrezzoListino_Rec.IDArtForn, ArtFornPrezzoListino_Rec.IDClusterPrezzi, ArtFornPrezzoListino_Rec.Tipo, ArtFornPrezzoListino_Rec.DataInizioValidita, ArtFornPrezzoListino_Rec.DataFineValidita)

                    ' A price is inserted only when no row for that key exists. Later lines or
                    ' stores in the same cluster on the same day leave the first price unchanged.
                    If ArtFornPrezzoListino_Rec.ID = -1 Then

                        ' Column 12 is in thousandths: "1250" gives 1.25.
                        ArtFornPrezzoListino_Rec.Prezzo = Decimal.Parse(arrRecord(12).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 1000D

                        _ArtFornPrezziListino.AddItem(ArtFornPrezzoListino_Rec)

                    End If

                Loop

            End Using

            Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Fine importazione listino articoli.")

        End If

    End Sub

    ''' <summary>
    ''' Runs the TPListini import for each point of sale with FLDeposito = 0. It rebuilds the
    ''' barcode table from TPListinoC.txt before each store's article import, because
    ''' TPListini_Articoli reads _dtCodiciCassa and _PuntoVendita.
    ''' </summary>
    Private Sub TPListini()

        Dim l_ParamFilter As String

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Inizio importazione flussi Ce.Di. TPListiniFranchising")

        l_ParamFilter = "FLDeposito = 0 AND FLDeposito = 0"

        For Each l_IDPV As Integer In _PuntiVendita.GetItemIDs(l_ParamFilter, "Codice", 0)

            _PuntoVendita = _PuntiVendita.GetItem(l_IDPV)

            _dtCodiciCassa = TPListini_GetDataTableCodiciCassa()

            TPListini_Articoli()

        Next

        Dim SevenZipCompress_Rec As New SevenZipCompress
        ' Only TPListinoA.txt is archived here. TPListinoC.txt is left in place.
        Dim strFileName As String = Path.Combine(_PathFileFlussi, "TPListinoA.txt")

        ' The price list is archived once, after every point of sale has read it.
        If File.Exists(strFileName) Then SevenZipCompress_Rec.BackupFile(strFileName, True)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Default, "Fine importazione flussi Ce.Di. TPListiniFranchising")

    End Sub


#End Region

End Class
