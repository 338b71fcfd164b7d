' Reads two pipe-delimited article files from the flow folder and merges each row into the article
' master data. For each row it finds or creates the article, then sets its description, sale type,
' VAT, packaging unit, till department and merchandise tree. It then links till barcodes, keeps
' the selling price for the store's price cluster, queues shelf labels on changes, and records the
' supplier article with a daily baseline list price. EvbeRex_ArticoliFull reads Cedi.TXT, and
' EvbeRex_ArticoliFullRifa reads Rifa.TXT with the same steps plus a second supplier taken from
' the row. Both share class state: the lookup collections, the _dtCodiciCassa table (which must
' already hold CodArtForn and CodiceCassa columns), the store's price cluster and the option
' flags.
Imports Sydadex.Shared
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.Articoli.ArtCodiciCassa
Imports Sydadex.Anag.Articoli.ArtPrezziVendCluster
Imports Sydadex.Anag.Articoli.ArtFornPrezziListino
Imports Sydadex.Anag.Articoli.ArtEtichetteCodaStampa
Imports Sydadex.Anag.PuntiVendita.PuntoVendita

Partial Public Class ImportFlussiCeDi


    ''' <summary>
    ''' Imports Cedi.TXT line by line. Each row is processed inside its own Try, so a failing row is
    ''' logged and skipped. Anything that row already wrote (article, till codes, prices) stays in
    ''' place, and the next row is still read.
    ''' </summary>
    Private Sub EvbeRex_ArticoliFull()

        ' If the file is absent the method returns at once, without logging anything.
        Dim strPathFileFlussoArticoli As String = System.IO.Path.Combine(Me._PathFileFlussi, "Cedi.TXT")
        If System.IO.File.Exists(strPathFileFlussoArticoli) Then
            ' The Italian culture makes every culture-aware parse below read a comma as the
            ' decimal separator and a period as a thousands separator. With NumberStyles.Any,
            ' "1,50" parses to 1.50 and "1.500" parses to 1500.
            Dim ciUS As New Globalization.CultureInfo("it-IT")

            Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Log, "Inizio importazione listino articoli completo.", Nothing, Nothing)

            ' The default department, label layouts, VAT ID and VAT rate are fetched once per run
            ' and reused as fallbacks for every row.
            Dim intIDReparto_Default As Integer = Me._RepartiCassa.GetDefaultItemID
            Dim intIDLayoutEtichettaStd_Art_Default As Integer = Me._LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.Standard)
            Dim intIDLayoutEtichettaOff_Art_Default As Integer = Me._LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.Offerta)
            Dim intIDAliquota_Default As Integer = Me._AliquoteIVA.GetDefaultItemID
            Dim dblAliquota_Default As Decimal = Me._AliquoteIVA.GetAliquotaDefault

            Dim strRowData As String
            Dim strRowColumnValues() As String
            Dim strCodiceArtForn As String
            Dim strCodiceCassa As String
            Dim lngIDArtForn As Long
            Dim decPrezzo As Decimal
            Dim objArticolo As Articolo = Nothing
            Dim objArticoloPrec As Articolo = New Articolo

            Dim objArtCodCassa As ArtCodiceCassa = Nothing

            Dim objArtPrezzoVendCluster As ArtPrezzoVendCluster = Nothing

            Dim objArtFornPrezzoListino As ArtFornPrezzoListino = Nothing

            Dim objArticoloForn As ArticoloForn = Nothing

            ' The Using block closes the reader even when an exception escapes the loop. Per-row
            ' exceptions never escape, because each row catches its own.
            Using sr As New IO.StreamReader(strPathFileFlussoArticoli, System.Text.Encoding.Default)

                While True
                    strRowData = sr.ReadLine
                    ' ReadLine returns Nothing only at end of file, which is the sole way out of
                    ' the loop.
                    If strRowData Is Nothing Then
                        Exit While
                    End If

                    Try
                        ' Columns are addressed by zero-based index up to 29. A row with too few
                        ' fields throws IndexOutOfRange when it reaches the first missing column.
                        ' Column 28 is read before any write, so a row with fewer than 29 fields
                        ' fails with nothing saved.
                        strRowColumnValues = strRowData.Split("|"c)

                        ' Leading zeros are removed before whitespace is trimmed, so "000123"
                        ' becomes "123" while " 0123" keeps its zero. An all-zero code becomes an
                        ' empty string. This normalised code is the key for every supplier-article
                        ' and till-code lookup below.
                        strCodiceArtForn = strRowColumnValues(2).TrimStart("0"c).Trim

                        'articolo
                        'l'ID articolo viene implicitamente valorizzato qua sotto dalle sub di controllo dei codici cassa
                        'e dalla sub di controllo del codice articolo del fornitore CEDI
                        objArticolo.SetDefault()

                        'if grasso e repetita...
                        objArticolo.ID = Me._ArticoliForn.GetItemIDArt(Me._intIDFornCeDi, strCodiceArtForn)
                        'se non trova niente in ArtForn....
                        If objArticolo.ID = -1 Then
                            'cerco sui CodiciCassa (ricevuti dal flusso CodiciCassa)            
                            'se dovessero trovare in ArtForn un articolo associato al codice non lo va a prendere mai !!!
                            For Each dRowArtCodCassa As DataRow In Me._dtCodiciCassa.Select("CodArtForn = '" & strCodiceArtForn.Replace("'", "''") & "'")
                                ' This path runs only when no supplier link exists. The till codes
                                ' listed for this supplier code in _dtCodiciCassa are tried in
                                ' order, and the first code that passes IsUpcEanOK and is already
                                ' mapped to an article gives the article ID. The quote doubling in
                                ' the Select filter keeps a code such as D'A valid in the filter
                                ' expression.
                                strCodiceCassa = dRowArtCodCassa("CodiceCassa").ToString.Trim
                                If eBarCode.IsUpcEanOK(strCodiceCassa) Then
                                    objArticolo.ID = Me._ArtCodiciCassa.GetItemIDArt(strCodiceCassa)
                                    If objArticolo.ID <> -1 Then
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' An ID of -1 means neither lookup matched, so a new article is prepared
                        ' with status Nuovo and one standard and one offer label on the default
                        ' layouts. Otherwise the stored article is loaded, replacing the bare ID.
                        If objArticolo.ID = -1 Then
                            objArticolo.SetDefault()
                            objArticolo.CodStato = Base.Enumerati.Articolo_CodStato.Nuovo
                            objArticolo.IDLayoutEtichettaStandard = intIDLayoutEtichettaStd_Art_Default
                            objArticolo.NumEtichetteStandard = 1
                            objArticolo.IDLayoutEtichettaOfferta = intIDLayoutEtichettaOff_Art_Default
                            objArticolo.NumEtichetteOfferta = 1
                        Else
                            objArticolo = Me._Articoli.GetItem(objArticolo.ID)
                        End If
                        ' This assignment happens before the row's fields are written, and the
                        ' change checks after UpdItem compare against objArticoloPrec.
                        objArticoloPrec = objArticolo

                        ' An existing article keeps its stored description unless _UsaDescrArtCeDi
                        ' is set. A new article always takes column 3. The short description is
                        ' cut to 25 characters, so a 30-character text keeps its first 25.
                        If Me._UsaDescrArtCeDi OrElse objArticolo.ID = -1 Then
                            objArticolo.Descrizione = strRowColumnValues(3).Trim
                            If objArticolo.Descrizione.Length > 25 Then
                                objArticolo.DescrBreve = objArticolo.Descrizione.Substring(0, 25)
                            Else
                                objArticolo.DescrBreve = objArticolo.Descrizione
                            End If
                        End If

                        ' The match is exact and case-sensitive. Only "KG" gives sale by weight,
                        ' and any other value, including "kg" or blank, gives sale by quantity.
                        Select Case strRowColumnValues(5).Trim
                            Case "KG"
                                objArticolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.Peso
                            Case Else
                                objArticolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.Qta
                        End Select

                        '20200612: aliquota iva centralizzata !!!
                        'aliquota iva
                        If Decimal.TryParse(strRowColumnValues(7), Globalization.NumberStyles.Any, ciUS, objArticolo.AliquotaIVA) = False Then
                            ' If column 7 does not parse, the default rate is used. A rate that
                            ' parses but has no matching VAT record falls back to the default VAT
                            ' ID at the next check.
                            objArticolo.AliquotaIVA = dblAliquota_Default
                        End If
                        objArticolo.IDAliquotaIVA = Me._AliquoteIVA.GetItemID(objArticolo.AliquotaIVA, Nothing, False)
                        If objArticolo.IDAliquotaIVA = -1 Then
                            objArticolo.IDAliquotaIVA = intIDAliquota_Default
                        End If

                        '20240206
                        Dim strUM000 As String = strRowColumnValues(28).Replace(".", String.Empty).Trim
                        'se blank va ad assumere PZ
                        objArticolo.IDUnitaMisuraConf = Me._UnitaMisura.GetItemIDBySigla(strUM000)
                        ' Column 28 has its dots removed before lookup, so "P.Z." is looked up as
                        ' "PZ". An unknown or blank unit falls back to the PZ unit.
                        If objArticolo.IDUnitaMisuraConf = -1 Then
                            objArticolo.IDUnitaMisuraConf = Me._UnitaMisura.GetItemIDBySigla("PZ")
                        End If
                        ' Unlike the VAT rate, the package quantity is parsed strictly. A
                        ' non-numeric column 29 throws, and the row is abandoned before the
                        ' article is saved.
                        objArticolo.QtaConf = Decimal.Parse(strRowColumnValues(29).Trim, Globalization.NumberStyles.Any, ciUS)

                        If Me._UsaRepCassaCeDi Then
                            ' With _UsaRepCassaCeDi set, the department always comes from column
                            ' 10, and a non-integer value throws for the row. Without the flag,
                            ' only new articles get the default department, and existing ones keep
                            ' theirs.
                            objArticolo.IDRepartoCassa = Me._RepartiCassa.GetItemID(Integer.Parse(strRowColumnValues(10).Trim), True) 'reparto del fornitore CEDI
                        Else
                            If objArticolo.ID = -1 Then 'se l'articolo non esisteva faccio inserimento con default
                                objArticolo.IDRepartoCassa = intIDReparto_Default 'uso rep.cassa standard
                            End If
                        End If

                        ' The three levels are resolved in order because each lookup takes the
                        ' parent ID just obtained. Category uses columns 26/27, class uses 12/13,
                        ' and subclass uses 14/15.
                        If Me._UsaAlberoMerc Then
                            objArticolo.IDCategoria = Me._Categorie.GetItemID(strRowColumnValues(26).Trim, True, strRowColumnValues(27).Trim)
                            objArticolo.IDClasse = Me._Classi.GetItemID(objArticolo.IDCategoria, strRowColumnValues(12).Trim, True, strRowColumnValues(13).Trim)
                            objArticolo.IDSottoClasse = Me._SottoClassi.GetItemID(objArticolo.IDClasse, strRowColumnValues(14).Trim, True, strRowColumnValues(15).Trim)
                        End If

                        ' The insert-or-update choice uses the ID found by the lookups, which is
                        ' -1 only for articles not found.
                        If objArticolo.ID = -1 Then
                            Me._Articoli.AddItem(objArticolo)
                        Else
                            Me._Articoli.UpdItem(objArticolo)
                            'DESCRIZIONI/REPARTI
                            If Not objArticolo.CodStato = Base.Enumerati.Articolo_CodStato.Nuovo AndAlso _
                                    Not objArticolo.CodStato = Base.Enumerati.Articolo_CodStato.DaEliminare Then
                                ' A change in short description, VAT ID or till department marks
                                ' the article Modificato.
                                If objArticolo.DescrBreve <> objArticoloPrec.DescrBreve OrElse _
                                        objArticolo.IDAliquotaIVA <> objArticoloPrec.IDAliquotaIVA OrElse _
                                        objArticolo.IDRepartoCassa <> objArticoloPrec.IDRepartoCassa Then
                                    Me._Articoli.SetArtStatus(objArticolo.ID, Base.Enumerati.Articolo_CodStato.Modificato, False)
                                End If
                                ' Shelf labels are queued only for articles whose last till sale
                                ' is on or after _dtaSbarramentoEtichette. The two booleans passed
                                ' tell the queue whether the description changed and whether the
                                ' unit or package quantity changed.
                                If objArticolo.DataUltimaVenditaCasse >= Me._dtaSbarramentoEtichette Then
                                    If objArticolo.Descrizione <> objArticoloPrec.Descrizione OrElse _
                                            objArticolo.IDUnitaMisuraConf <> objArticoloPrec.IDUnitaMisuraConf OrElse _
                                            objArticolo.QtaConf <> objArticoloPrec.QtaConf Then
                                        Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArticolo.ID, 0, False, False, _
                                            (objArticolo.Descrizione <> objArticoloPrec.Descrizione), _
                                            (objArticolo.IDUnitaMisuraConf <> objArticoloPrec.IDUnitaMisuraConf OrElse objArticolo.QtaConf <> objArticoloPrec.QtaConf), _
                                            False, False, False, Nothing, False)
                                    End If
                                End If
                            End If
                        End If

                        'aggiorno l'anagrafica codici cassa
                        For Each dRowArtCodCassa As DataRow In Me._dtCodiciCassa.Select("CodArtForn = '" & strCodiceArtForn.Replace("'", "''") & "'")
                            ' This pass handles every valid till code for the supplier code, not
                            ' just the first. Unknown codes are inserted as Interno/Nuovo for this
                            ' article. A code already owned by another article is moved here and
                            ' marked Modificato only when _SpostaCodiciCassa is set.
                            strCodiceCassa = dRowArtCodCassa("CodiceCassa").ToString.Trim
                            If eBarCode.IsUpcEanOK(strCodiceCassa) Then

                                ' The variable is reset before each lookup because it may still
                                ' hold the record loaded by GetItem in the previous iteration.
                                objArtCodCassa.SetDefault()
                                objArtCodCassa.ID = Me._ArtCodiciCassa.GetItemID(strCodiceCassa)
                                If objArtCodCassa.ID = -1 Then 'se non lo trova lo inserisce
                                    objArtCodCassa.IDArt = objArticolo.ID
                                    objArtCodCassa.Codice = strCodiceCassa
                                    objArtCodCassa.CodTipo = Base.Enumerati.ArtCodiceCassa_Tipo.Interno
                                    objArtCodCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Nuovo
                                    Me._ArtCodiciCassa.AddItem(objArtCodCassa)
                                Else
                                    objArtCodCassa = Me._ArtCodiciCassa.GetItem(objArtCodCassa.ID)
                                    If objArtCodCassa.IDArt <> objArticolo.ID AndAlso Me._SpostaCodiciCassa Then 'se trova e il codice cassa è associato ad un altro articolo: non fa nulla o lo sposta a seconda del flag 
                                        objArtCodCassa.IDArt = objArticolo.ID
                                        objArtCodCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Modificato
                                        Me._ArtCodiciCassa.UpdItem(objArtCodCassa)
                                    End If
                                End If
                            End If
                        Next

                        'prezzo listino centrale/cedi - prezzo vend.cons.
                        decPrezzo = Decimal.Parse(strRowColumnValues(18).Trim, Globalization.NumberStyles.Any, ciUS)

                        ' A zero price in column 18 skips the whole selling-price step and leaves
                        ' the cluster price untouched.
                        If decPrezzo <> 0 Then 'ci sono situazioni in cui sul file ilprezzo è forzato a zero
                            objArtPrezzoVendCluster.IDArt = objArticolo.ID
                            objArtPrezzoVendCluster.IDClusterPrezzi = Me._PuntoVendita.IDClusterPrezzi
                            ' The two fields set just above serve only as lookup keys. The object
                            ' is then replaced by whatever GetItem returns for this article and
                            ' the store's cluster.
                            objArtPrezzoVendCluster = Me._ArtPrezziVendCluster.GetItem( _
                                objArtPrezzoVendCluster.IDArt, objArtPrezzoVendCluster.IDClusterPrezzi)

                            ' A stored VAT-inclusive price of 0 is treated as having no cluster
                            ' price. All price fields are filled from the file, the net price is
                            ' derived with MenoIVA from the cluster row's AliquotaIVA, and a
                            ' price-increase label is queued.
                            If objArtPrezzoVendCluster.PrezzoVendIvato = 0 Then 'se non esiste il prezzo al cluster
                                objArtPrezzoVendCluster.PrezzoVendIvato = decPrezzo
                                objArtPrezzoVendCluster.PrezzoVend = [Shared].MathFunctions.MenoIVA(decPrezzo, objArtPrezzoVendCluster.AliquotaIVA, 2)
                                objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzo
                                objArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                                objArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.DefinizioneArticolo
                                Me._ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)

                                'setto il flag in coda per la stampa
                                Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArtPrezzoVendCluster.IDArt, 0, False, False, False, False, False, True, False, Nothing, False)
                            Else
                                ' When a cluster price exists, _UsaPrzVendCons lets the file price
                                ' overwrite it whenever the two differ. The label queue is told
                                ' the direction. For example, stored 2,00 against file 1,80 sets
                                ' Diminuito True and Aumentato False.
                                If Me._UsaPrzVendCons AndAlso objArtPrezzoVendCluster.PrezzoVendIvato <> decPrezzo Then

                                    Dim blnPrezzoVendDiminuito As Boolean = (objArtPrezzoVendCluster.PrezzoVendIvato > decPrezzo)
                                    Dim blnPrezzoVendAumentato As Boolean = (objArtPrezzoVendCluster.PrezzoVendIvato < decPrezzo)

                                    objArtPrezzoVendCluster.PrezzoVendIvato = decPrezzo
                                    objArtPrezzoVendCluster.PrezzoVend = [Shared].MathFunctions.MenoIVA(decPrezzo, objArtPrezzoVendCluster.AliquotaIVA, 2)
                                    objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzo
                                    objArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                                    objArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.DefinizioneArticolo

                                    'setto il flag in coda per la stampa
                                    Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArtPrezzoVendCluster.IDArt, 0, False, False, False, False, blnPrezzoVendDiminuito, blnPrezzoVendAumentato, False, Nothing, False)

                                    ' This save happens after the label flag, so a failing save
                                    ' still leaves the label queued.
                                    Me._ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)

                                Else
                                    ' Without overwriting the selling price, only the suggested
                                    ' price is refreshed. This happens when it differs from the
                                    ' file and was last set before today, so the suggested price
                                    ' changes at most once per day. It is tagged Standard rather
                                    ' than DefinizioneArticolo.
                                    If objArtPrezzoVendCluster.PrezzoVendConsigliatoData < Now.Date AndAlso objArtPrezzoVendCluster.PrezzoVendConsigliato <> decPrezzo Then
                                        objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzo
                                        objArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                                        objArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Standard
                                        Me._ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)
                                    End If
                                End If
                            End If
                        End If

                        'articolo/fornitore
                        'Codice
                        lngIDArtForn = Me._ArticoliForn.GetItemID(Me._intIDFornCeDi, strCodiceArtForn)
                        ' The supplier-article link is created only when missing, and an existing
                        ' link is never updated. Cartons default to 1 when column 6 is not an
                        ' integer, and pallet packs default to 0 when column 8 does not parse.
                        If lngIDArtForn = -1 Then
                            objArticoloForn.SetDefault()
                            objArticoloForn.IDFornitore = Me._intIDFornCeDi
                            objArticoloForn.CodArtForn = strCodiceArtForn
                            objArticoloForn.IDArt = objArticolo.ID
                            If Integer.TryParse(strRowColumnValues(6), objArticoloForn.PezziCartone) = False Then
                                objArticoloForn.PezziCartone = 1
                            End If
                            If Short.TryParse(strRowColumnValues(8), Globalization.NumberStyles.Any, ciUS, objArticoloForn.PalletNumImballi) = False Then
                                objArticoloForn.PalletNumImballi = 0
                            End If
                            Me._ArticoliForn.AddItem(objArticoloForn)
                            ' The ID read back from objArticoloForn after AddItem becomes the key
                            ' for the list price row.
                            lngIDArtForn = objArticoloForn.ID
                        End If

                        'listino attuale se prezzo diverso riga più recente
                        objArtFornPrezzoListino.SetDefault()
                        ' The list price key is the supplier article, the cluster, type Baseline,
                        ' today as start, and the fixed end-of-validity literal.
                        objArtFornPrezzoListino.IDArtForn = lngIDArtForn
                        objArtFornPrezzoListino.IDClusterPrezzi = Me._PuntoVendita.IDClusterPrezzi
                        objArtFornPrezzoListino.Tipo = Base.Enumerati.ArtFornPrezzoListino_Tipo.Baseline
                        objArtFornPrezzoListino.DataInizioValidita = Now.Date
                        objArtFornPrezzoListino.DataFineValidita = #1/1/1900#
                        objArtFornPrezzoListino.ID = Me._ArtFornPrezziListino.GetItemID(objArtFornPrezzoListino.IDArtForn, _
                            objArtFornPrezzoListino.IDClusterPrezzi, objArtFornPrezzoListino.Tipo, objArtFornPrezzoListino.DataInizioValidita, _
                            objArtFornPrezzoListino.DataFineValidita)
                        ' A row is added only when none exists for that key today. A second import
                        ' on the same day therefore keeps the first price, and column 9 is parsed
                        ' only when a row is inserted.
                        If objArtFornPrezzoListino.ID = -1 Then
                            objArtFornPrezzoListino.Prezzo = Decimal.Parse(strRowColumnValues(9), Globalization.NumberStyles.Any, ciUS)
                            Me._ArtFornPrezziListino.AddItem(objArtFornPrezzoListino)
                        End If

                    Catch ex As Exception
                        ' Three entries are written for a failed row: the message, the raw row
                        ' text for tracing, and the exception to the Db logger.
                        Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Log, ex.Message, Nothing, Nothing)
                        Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Log, "Record: " & strRowData, Nothing, Nothing)
                        Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Db, Nothing, ex, Nothing)
                    End Try

                End While

            End Using

            ' The closing log line is written only when the file existed.
            Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Log, "Fine importazione listino articoli completo.", Nothing, Nothing)

        End If

    End Sub

    ''' <summary>
    ''' Imports Rifa.TXT through the same per-row steps as EvbeRex_ArticoliFull. After the list
    ''' price, it also finds or creates the supplier named in columns 0 and 1. It then links the
    ''' article to that supplier through the code in column 22.
    ''' </summary>
    Private Sub EvbeRex_ArticoliFullRifa()

        ' As with Cedi.TXT, a missing file makes the method do nothing.
        Dim strPathFileFlussoArticoli As String = System.IO.Path.Combine(Me._PathFileFlussi, "Rifa.TXT")
        If System.IO.File.Exists(strPathFileFlussoArticoli) Then
            ' Italian number format applies here too: "1,50" parses as 1.50 under
            ' NumberStyles.Any.
            Dim ciUS As New Globalization.CultureInfo("it-IT")

            Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Log, "Inizio importazione listino articoli rifatturazione completo.", Nothing, Nothing)

            ' The defaults are read once and shared by all rows of this file.
            Dim intIDReparto_Default As Integer = Me._RepartiCassa.GetDefaultItemID
            Dim intIDLayoutEtichettaStd_Art_Default As Integer = Me._LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.Standard)
            Dim intIDLayoutEtichettaOff_Art_Default As Integer = Me._LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.Offerta)
            Dim intIDAliquota_Default As Integer = Me._AliquoteIVA.GetDefaultItemID
            Dim dblAliquota_Default As Decimal = Me._AliquoteIVA.GetAliquotaDefault

            Dim strRowData As String
            Dim strRowColumnValues() As String
            Dim strCodiceArtForn As String
            Dim strCodiceCassa As String
            Dim lngIDArtForn As Long
            Dim decPrezzo As Decimal
            Dim objArticolo As Articolo = Nothing
            Dim objArticoloPrec As Articolo

            Dim objArtCodCassa As ArtCodiceCassa = Nothing

            Dim objArtPrezzoVendCluster As ArtPrezzoVendCluster = Nothing

            Dim objArtFornPrezzoListino As ArtFornPrezzoListino = Nothing

            Dim objFornitore As Anag.Fornitori.Fornitore = Nothing

            Dim objArticoloForn As ArticoloForn = Nothing

            ' Each row sits in its own Try, so one bad line does not stop the rest of the file.
            Using sr As New IO.StreamReader(strPathFileFlussoArticoli, System.Text.Encoding.Default)

                While True
                    strRowData = sr.ReadLine
                    If strRowData Is Nothing Then
                        Exit While
                    End If

                    Try
                        ' The highest column index read here is 29, the same as in the Cedi file.
                        ' Columns 0, 1 and 22 are additionally used for the second supplier.
                        strRowColumnValues = strRowData.Split("|"c)

                        ' As in the other file, "000123" becomes "123". This code identifies the
                        ' article among the CeDi supplier's articles, not the supplier in column
                        ' 0.
                        strCodiceArtForn = strRowColumnValues(2).TrimStart("0"c).Trim

                        'articolo
                        'l'ID articolo viene implicitamente valorizzato qua sotto dalle sub di controllo dei codici cassa
                        'e dalla sub di controllo del codice articolo del fornitore CEDI
                        objArticolo.SetDefault()

                        'if grasso e repetita...
                        objArticolo.ID = Me._ArticoliForn.GetItemIDArt(Me._intIDFornCeDi, strCodiceArtForn)
                        'se non trova niente in ArtForn....
                        If objArticolo.ID = -1 Then
                            'cerco sui CodiciCassa (ricevuti dal flusso CodiciCassa)            
                            'se dovessero trovare in ArtForn un articolo associato al codice non lo va a prendere mai !!!
                            For Each dRowArtCodCassa As DataRow In Me._dtCodiciCassa.Select("CodArtForn = '" & strCodiceArtForn.Replace("'", "''") & "'")
                                ' The first till code that passes IsUpcEanOK and maps to an
                                ' article supplies the ID, and the loop stops there.
                                strCodiceCassa = dRowArtCodCassa("CodiceCassa").ToString.Trim
                                If eBarCode.IsUpcEanOK(strCodiceCassa) Then
                                    objArticolo.ID = Me._ArtCodiciCassa.GetItemIDArt(strCodiceCassa)
                                    If objArticolo.ID <> -1 Then
                                        Exit For
                                    End If
                                End If
                            Next
                        End If

                        ' A new article starts as Nuovo with one label of each kind on the default
                        ' layouts, while an existing one is loaded in full.
                        If objArticolo.ID = -1 Then
                            objArticolo.SetDefault()
                            objArticolo.CodStato = Base.Enumerati.Articolo_CodStato.Nuovo
                            objArticolo.IDLayoutEtichettaStandard = intIDLayoutEtichettaStd_Art_Default
                            objArticolo.NumEtichetteStandard = 1
                            objArticolo.IDLayoutEtichettaOfferta = intIDLayoutEtichettaOff_Art_Default
                            objArticolo.NumEtichetteOfferta = 1
                        Else
                            objArticolo = Me._Articoli.GetItem(objArticolo.ID)
                        End If
                        ' The change checks after UpdItem compare against this variable.
                        objArticoloPrec = objArticolo

                        ' Column 3 replaces the description only for new articles or when
                        ' _UsaDescrArtCeDi is on. The short form is limited to 25 characters.
                        If Me._UsaDescrArtCeDi OrElse objArticolo.ID = -1 Then
                            objArticolo.Descrizione = strRowColumnValues(3).Trim
                            If objArticolo.Descrizione.Length > 25 Then
                                objArticolo.DescrBreve = objArticolo.Descrizione.Substring(0, 25)
                            Else
                                objArticolo.DescrBreve = objArticolo.Descrizione
                            End If
                        End If

                        ' Only an exact "KG" gives sale by weight.
                        Select Case strRowColumnValues(5).Trim
                            Case "KG"
                                objArticolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.Peso
                            Case Else
                                objArticolo.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.Qta
                        End Select

                        '20200612: aliquota iva centralizzata !!!
                        'aliquota iva
                        If Decimal.TryParse(strRowColumnValues(7), Globalization.NumberStyles.Any, ciUS, objArticolo.AliquotaIVA) = False Then
                            ' An unparsable VAT rate falls back to the default rate, and an
                            ' unmatched rate falls back to the default VAT ID.
                            objArticolo.AliquotaIVA = dblAliquota_Default
                        End If
                        objArticolo.IDAliquotaIVA = Me._AliquoteIVA.GetItemID(objArticolo.AliquotaIVA, Nothing, False)
                        If objArticolo.IDAliquotaIVA = -1 Then
                            objArticolo.IDAliquotaIVA = intIDAliquota_Default
                        End If

                        '20240206
                        Dim strUM000 As String = strRowColumnValues(28).Replace(".", String.Empty).Trim
                        'se blank va ad assumere PZ
                        objArticolo.IDUnitaMisuraConf = Me._UnitaMisura.GetItemIDBySigla(strUM000)
                        ' Dots are removed from column 28, so "K.G." is looked up as "KG", and an
                        ' unknown unit falls back to PZ.
                        If objArticolo.IDUnitaMisuraConf = -1 Then
                            objArticolo.IDUnitaMisuraConf = Me._UnitaMisura.GetItemIDBySigla("PZ")
                        End If
                        ' A non-numeric column 29 throws here, before the article is saved.
                        objArticolo.QtaConf = Decimal.Parse(strRowColumnValues(29).Trim, Globalization.NumberStyles.Any, ciUS)

                        If Me._UsaRepCassaCeDi Then
                            ' Column 10 must parse as an integer when _UsaRepCassaCeDi is set, or
                            ' the row fails.
                            objArticolo.IDRepartoCassa = Me._RepartiCassa.GetItemID(Integer.Parse(strRowColumnValues(10).Trim), True) 'reparto del fornitore CEDI
                        Else
                            If objArticolo.ID = -1 Then 'se l'articolo non esisteva faccio inserimento con default
                                objArticolo.IDRepartoCassa = intIDReparto_Default 'uso rep.cassa standard
                            End If
                        End If

                        ' Category, class and subclass are chained through their parent IDs.
                        If Me._UsaAlberoMerc Then
                            objArticolo.IDCategoria = Me._Categorie.GetItemID(strRowColumnValues(26).Trim, True, strRowColumnValues(27).Trim)
                            objArticolo.IDClasse = Me._Classi.GetItemID(objArticolo.IDCategoria, strRowColumnValues(12).Trim, True, strRowColumnValues(13).Trim)
                            objArticolo.IDSottoClasse = Me._SottoClassi.GetItemID(objArticolo.IDClasse, strRowColumnValues(14).Trim, True, strRowColumnValues(15).Trim)
                        End If

                        ' New articles are inserted. Existing ones are updated and then checked
                        ' for status and label changes.
                        If objArticolo.ID = -1 Then
                            Me._Articoli.AddItem(objArticolo)
                        Else
                            Me._Articoli.UpdItem(objArticolo)
                            'DESCRIZIONI/REPARTI
                            If Not objArticolo.CodStato = Base.Enumerati.Articolo_CodStato.Nuovo AndAlso _
                                    Not objArticolo.CodStato = Base.Enumerati.Articolo_CodStato.DaEliminare Then
                                ' The article becomes Modificato when its short description, VAT
                                ' ID or department differs from objArticoloPrec.
                                If objArticolo.DescrBreve <> objArticoloPrec.DescrBreve OrElse _
                                        objArticolo.IDAliquotaIVA <> objArticoloPrec.IDAliquotaIVA OrElse _
                                        objArticolo.IDRepartoCassa <> objArticoloPrec.IDRepartoCassa Then
                                    Me._Articoli.SetArtStatus(objArticolo.ID, Base.Enumerati.Articolo_CodStato.Modificato, False)
                                End If
                                ' Description or packaging changes queue a shelf label only for
                                ' articles sold at the tills on or after _dtaSbarramentoEtichette.
                                If objArticolo.DataUltimaVenditaCasse >= Me._dtaSbarramentoEtichette Then
                                    If objArticolo.Descrizione <> objArticoloPrec.Descrizione OrElse _
                                            objArticolo.IDUnitaMisuraConf <> objArticoloPrec.IDUnitaMisuraConf OrElse _
                                            objArticolo.QtaConf <> objArticoloPrec.QtaConf Then
                                        Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArticolo.ID, 0, False, False, _
                                            (objArticolo.Descrizione <> objArticoloPrec.Descrizione), _
                                            (objArticolo.IDUnitaMisuraConf <> objArticoloPrec.IDUnitaMisuraConf OrElse objArticolo.QtaConf <> objArticoloPrec.QtaConf), _
                                            False, False, False, Nothing, False)
                                    End If
                                End If
                            End If
                        End If

                        'aggiorno l'anagrafica codici cassa
                        For Each dRowArtCodCassa As DataRow In Me._dtCodiciCassa.Select("CodArtForn = '" & strCodiceArtForn.Replace("'", "''") & "'")
                            ' Each valid till code is added for this article, or moved to it when
                            ' _SpostaCodiciCassa allows.
                            strCodiceCassa = dRowArtCodCassa("CodiceCassa").ToString.Trim
                            If eBarCode.IsUpcEanOK(strCodiceCassa) Then

                                ' The reset is needed because the variable may still hold the
                                ' record GetItem loaded on the previous pass.
                                objArtCodCassa.SetDefault()
                                objArtCodCassa.ID = Me._ArtCodiciCassa.GetItemID(strCodiceCassa)
                                If objArtCodCassa.ID = -1 Then 'se non lo trova lo inserisce
                                    objArtCodCassa.IDArt = objArticolo.ID
                                    objArtCodCassa.Codice = strCodiceCassa
                                    objArtCodCassa.CodTipo = Base.Enumerati.ArtCodiceCassa_Tipo.Interno
                                    objArtCodCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Nuovo
                                    Me._ArtCodiciCassa.AddItem(objArtCodCassa)
                                Else
                                    objArtCodCassa = Me._ArtCodiciCassa.GetItem(objArtCodCassa.ID)
                                    If objArtCodCassa.IDArt <> objArticolo.ID AndAlso Me._SpostaCodiciCassa Then 'se trova e il codice cassa è associato ad un altro articolo: non fa nulla o lo sposta a seconda del flag 
                                        objArtCodCassa.IDArt = objArticolo.ID
                                        objArtCodCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Modificato
                                        Me._ArtCodiciCassa.UpdItem(objArtCodCassa)
                                    End If
                                End If
                            End If
                        Next

                        'prezzo listino centrale/cedi - prezzo vend.cons.
                        decPrezzo = Decimal.Parse(strRowColumnValues(18).Trim, Globalization.NumberStyles.Any, ciUS)

                        ' A zero in column 18 leaves the cluster price alone.
                        If decPrezzo <> 0 Then 'ci sono situazioni in cui sul file ilprezzo è forzato a zero
                            objArtPrezzoVendCluster.IDArt = objArticolo.ID
                            objArtPrezzoVendCluster.IDClusterPrezzi = Me._PuntoVendita.IDClusterPrezzi
                            ' The article and cluster IDs are set only to act as keys for this
                            ' GetItem.
                            objArtPrezzoVendCluster = Me._ArtPrezziVendCluster.GetItem( _
                                objArtPrezzoVendCluster.IDArt, objArtPrezzoVendCluster.IDClusterPrezzi)

                            ' A zero stored price counts as missing, so the file price is written
                            ' and an increase label is queued.
                            If objArtPrezzoVendCluster.PrezzoVendIvato = 0 Then 'se non esiste il prezzo al cluster
                                objArtPrezzoVendCluster.PrezzoVendIvato = decPrezzo
                                objArtPrezzoVendCluster.PrezzoVend = [Shared].MathFunctions.MenoIVA(decPrezzo, objArtPrezzoVendCluster.AliquotaIVA, 2)
                                objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzo
                                objArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                                objArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.DefinizioneArticolo
                                Me._ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)

                                'setto il flag in coda per la stampa
                                Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArtPrezzoVendCluster.IDArt, 0, False, False, False, False, False, True, False, Nothing, False)
                            Else
                                ' When the file price differs from the stored one, the stored
                                ' price is overwritten only if _UsaPrzVendCons is set. A file
                                ' price of 2,20 against a stored 2,00 sets Aumentato.
                                If Me._UsaPrzVendCons AndAlso objArtPrezzoVendCluster.PrezzoVendIvato <> decPrezzo Then

                                    Dim blnPrezzoVendDiminuito As Boolean = (objArtPrezzoVendCluster.PrezzoVendIvato > decPrezzo)
                                    Dim blnPrezzoVendAumentato As Boolean = (objArtPrezzoVendCluster.PrezzoVendIvato < decPrezzo)

                                    objArtPrezzoVendCluster.PrezzoVendIvato = decPrezzo
                                    objArtPrezzoVendCluster.PrezzoVend = [Shared].MathFunctions.MenoIVA(decPrezzo, objArtPrezzoVendCluster.AliquotaIVA, 2)
                                    objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzo
                                    objArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                                    objArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.DefinizioneArticolo

                                    'setto il flag in coda per la stampa
                                    Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(objArtPrezzoVendCluster.IDArt, 0, False, False, False, False, blnPrezzoVendDiminuito, blnPrezzoVendAumentato, False, Nothing, False)

                                    ' The save comes after the label flag for the price change.
                                    Me._ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)

                                Else
                                    ' Otherwise only a suggested price older than today and
                                    ' different from the file is refreshed, with code Standard.
                                    If objArtPrezzoVendCluster.PrezzoVendConsigliatoData < Now.Date AndAlso objArtPrezzoVendCluster.PrezzoVendConsigliato <> decPrezzo Then
                                        objArtPrezzoVendCluster.PrezzoVendConsigliato = decPrezzo
                                        objArtPrezzoVendCluster.PrezzoVendConsigliatoData = Now.Date
                                        objArtPrezzoVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.Standard
                                        Me._ArtPrezziVendCluster.AddItem(objArtPrezzoVendCluster)
                                    End If
                                End If
                            End If
                        End If

                        'articolo/fornitore
                        'Codice
                        lngIDArtForn = Me._ArticoliForn.GetItemID(Me._intIDFornCeDi, strCodiceArtForn)
                        ' The CeDi supplier link is added only when missing, with defaults of 1
                        ' carton piece and 0 pallet packs when columns 6 and 8 do not parse.
                        If lngIDArtForn = -1 Then
                            objArticoloForn.SetDefault()
                            objArticoloForn.IDFornitore = Me._intIDFornCeDi
                            objArticoloForn.CodArtForn = strCodiceArtForn
                            objArticoloForn.IDArt = objArticolo.ID
                            If Integer.TryParse(strRowColumnValues(6), objArticoloForn.PezziCartone) = False Then
                                objArticoloForn.PezziCartone = 1
                            End If
                            If Short.TryParse(strRowColumnValues(8), Globalization.NumberStyles.Any, ciUS, objArticoloForn.PalletNumImballi) = False Then
                                objArticoloForn.PalletNumImballi = 0
                            End If
                            Me._ArticoliForn.AddItem(objArticoloForn)
                            ' The ID read from objArticoloForn after AddItem keys the list price
                            ' below.
                            lngIDArtForn = objArticoloForn.ID
                        End If

                        'listino attuale se prezzo diverso riga più recente
                        objArtFornPrezzoListino.SetDefault()
                        ' The baseline row is keyed on supplier article, cluster, type, today's
                        ' start date and the fixed end date.
                        objArtFornPrezzoListino.IDArtForn = lngIDArtForn
                        objArtFornPrezzoListino.IDClusterPrezzi = Me._PuntoVendita.IDClusterPrezzi
                        objArtFornPrezzoListino.Tipo = Base.Enumerati.ArtFornPrezzoListino_Tipo.Baseline
                        objArtFornPrezzoListino.DataInizioValidita = Now.Date
                        objArtFornPrezzoListino.DataFineValidita = #1/1/1900#
                        objArtFornPrezzoListino.ID = Me._ArtFornPrezziListino.GetItemID(objArtFornPrezzoListino.IDArtForn, _
                            objArtFornPrezzoListino.IDClusterPrezzi, objArtFornPrezzoListino.Tipo, objArtFornPrezzoListino.DataInizioValidita, _
                            objArtFornPrezzoListino.DataFineValidita)
                        ' At most one baseline row is inserted per key per day, and column 9 is
                        ' read only then.
                        If objArtFornPrezzoListino.ID = -1 Then
                            objArtFornPrezzoListino.Prezzo = Decimal.Parse(strRowColumnValues(9), Globalization.NumberStyles.Any, ciUS)
                            Me._ArtFornPrezziListino.AddItem(objArtFornPrezzoListino)
                        End If

                        'fornitore
                        objFornitore.ID = Me._Fornitori.GetItemID(strRowColumnValues(0).Trim, False)
                        ' The supplier is looked up by the code in column 0. When not found, it is
                        ' created with column 1 as its description. Otherwise it is loaded, and in
                        ' both cases its ID keys the link below.
                        If objFornitore.ID = -1 Then
                            objFornitore.SetDefault()
                            objFornitore.Codice = strRowColumnValues(0).Trim
                            objFornitore.Descrizione = strRowColumnValues(1).Trim
                            Me._Fornitori.AddItem(objFornitore)
                        Else
                            objFornitore = Me._Fornitori.GetItem(objFornitore.ID)
                        End If

                        'articolo/fornitore
                        'Codice
                        If Me._ArticoliForn.GetItemID(objFornitore.ID, strRowColumnValues(22).Trim) = -1 Then
                            ' The link uses column 22 as the supplier's article code and is
                            ' inserted only when missing. objArticoloForn is reset first because
                            ' it may still hold the CeDi link built above. The carton and pallet
                            ' values reuse columns 6 and 8 with the same defaults.
                            objArticoloForn.SetDefault()
                            objArticoloForn.IDFornitore = objFornitore.ID
                            objArticoloForn.CodArtForn = strRowColumnValues(22).Trim
                            objArticoloForn.IDArt = objArticolo.ID
                            If Integer.TryParse(strRowColumnValues(6), objArticoloForn.PezziCartone) = False Then
                                objArticoloForn.PezziCartone = 1
                            End If
                            If Short.TryParse(strRowColumnValues(8), Globalization.NumberStyles.Any, ciUS, objArticoloForn.PalletNumImballi) = False Then
                                objArticoloForn.PalletNumImballi = 0
                            End If
                            Me._ArticoliForn.AddItem(objArticoloForn)
                        End If

                    Catch ex As Exception
                        ' The error message, the raw row and the exception are logged, and the
                        ' loop continues with the next line.
                        Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Log, ex.Message, Nothing, Nothing)
                        Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Log, "Record: " & strRowData, Nothing, Nothing)
                        Log.WriteLog([Shared].Log.LevelType.Error, [Shared].Log.LoggerType.Db, Nothing, ex, Nothing)
                    End Try

                End While

            End Using

            ' The end marker is logged after the reader is closed, and only when the file was
            ' present.
            Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Log, "Fine importazione listino articoli rifatturazione completo.", Nothing, Nothing)

        End If

    End Sub

End Class
