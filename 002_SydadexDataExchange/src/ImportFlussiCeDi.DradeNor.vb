' Imports the central supplier's item list and promotions from Excel sheets for each non-depot
' store, and reads a pipe-separated item file into a table of supplier codes and barcodes.
' DradeNor loads each store into the shared _PuntoVendita field and then calls DradeNor_Articoli
' before DradeNor_Promo. Both subs read that field along with _PathFileFlussi and _intIDFornCeDi.
' The order matters because the promo import only keeps rows whose supplier code already has a
' supplier article, and the item import is what creates those. Each sub hands its file to
' SevenZipCompress.BackupFile once every row has been processed.
Imports Sydadex.Shared

Partial Public Class ImportFlussiCeDi

#Region "-=[ STRUCTS ]=-----------------------------------------------------------------------------------------------------------------------------------------------------------------------"

#End Region

#Region "-=[ DRADENOR ]=-------------------------------------------------------------------------------------------------------------------------------------------------------------"

   ''' <summary>
   ''' Processes LISTINO.XLS one row at a time. Each row finds or creates the article, its barcode,
   ''' the supplier article and its store orderability, today's list price, and the cluster sales
   ''' price. Nothing is caught here, so a value that fails to parse stops the import partway
   ''' through.
   ''' </summary>
   Private Sub DradeNor_Articoli()

      Dim Record As DataRow
      Dim strCodArtForn As String
      Dim strCodiceCassa As String
      Dim structArticoloPrec As Anag.Articoli.Articoli.Articolo
      Dim structArticoloAct As Anag.Articoli.Articoli.Articolo
      Dim structArtCodiceCassa As Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
      Dim structArticoloForn As Anag.Articoli.ArticoliForn.ArticoloForn
      Dim idArticoloForn As Long
      Dim structArtFornPrezziListino As Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
      Dim structPrezziVendCluster As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
      Dim decPrzVendConsigliato As Decimal
      Dim intIDRepartoCassa As Integer
      Dim intIDLayoutEtichettaStandard As Integer
      Dim intIDLayoutEtichettaOfferta As Integer
      Dim intIDAliquotaIVA As Integer
      Dim dtListino As DataTable

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, "Inizio importazione listino articoli.", Nothing, Nothing)
      Dim strFileName As String = IO.Path.Combine(_PathFileFlussi, "LISTINO.XLS")
      If IO.File.Exists(strFileName) = True Then

         Dim objExcelFile As New ExcelFiles(strFileName, False)
         ' Only the first sheet listed by LoadExcelFileInfo is read; the sheet name is taken from
         ' the TABLE_NAME of row 0.
         dtListino = objExcelFile.LoadExcelFileContent(objExcelFile.LoadExcelFileInfo().Rows(0).Item("TABLE_NAME").ToString().Trim())

         structArticoloAct = New Anag.Articoli.Articoli.Articolo
         structArticoloPrec = New Anag.Articoli.Articoli.Articolo
         structArtCodiceCassa = New Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa
         structArticoloForn = New Anag.Articoli.ArticoliForn.ArticoloForn
         structArtFornPrezziListino = New Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
         structPrezziVendCluster = New Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
         ' The store defaults are looked up once per file and reused for every row. They are used
         ' for new articles and whenever the VAT lookup finds nothing.
         intIDRepartoCassa = _RepartiCassa.GetDefaultItemID
         intIDLayoutEtichettaStandard = _LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.EtichettaStandard)
         intIDLayoutEtichettaOfferta = _LayoutEtichette.GetDefaultItemID(Anag.LayoutEtichette.TipoLayout.EtichettaOfferta)
         intIDAliquotaIVA = _AliquoteIVA.GetDefaultItemID

         ' Starts at index 1, so the first row of the sheet is never imported.
         For i As Integer = 1 To dtListino.Rows.Count - 1

            Record = dtListino.Rows(i)

            ' Columns used: F3 supplier code, F4 barcode, F5 description, F7 unit, F8 pieces per
            ' carton, F9 VAT rate, F10 list price, F12 suggested price.
            strCodArtForn = Record("F3").ToString().Trim()
            strCodiceCassa = Record("F4").ToString().Trim()

            'Analizzo se l'articolo esiste: prima controllo col forncodice, se non lo trovo col barcode. Se non trovo nessuno dei due vuol dire che è un nuovo articolo.
            structArticoloAct.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, strCodArtForn)
            ' A barcode that fails the UPC/EAN check is never used to match an article, and it
            ' also skips the barcode block further down.
            If structArticoloAct.ID = -1 AndAlso eBarCode.IsUpcEanOK(strCodiceCassa) = True Then
               structArticoloAct.ID = _ArtCodiciCassa.GetItemIDArt(strCodiceCassa)
            End If
            If structArticoloAct.ID = -1 Then

               ' From here on, ID = -1 is what marks the row as a new article. New articles start
               ' awaiting verification, with one standard label and one offer label.
               structArticoloAct.SetDefault()
               structArticoloAct.CodStato = Base.Enumerati.Articolo_CodStato.AttesaDiVerifica_AppenaCaricata
               structArticoloAct.IDLayoutEtichettaStandard = intIDLayoutEtichettaStandard
               structArticoloAct.NumEtichetteStandard = 1
               structArticoloAct.IDLayoutEtichettaOfferta = intIDLayoutEtichettaOfferta
               structArticoloAct.NumEtichetteOfferta = 1

            Else

               structArticoloAct = _Articoli.GetItem(structArticoloAct.ID)

            End If
            ' Kept so the comparisons below can decide whether the status changes and which
            ' shelf-label flags are raised.
            structArticoloPrec = structArticoloAct

            ' Existing articles keep their own description unless _UsaDescrArtCeDi is set. The
            ' short description is cut to 25 characters, so a 30-character F5 keeps only its first
            ' 25.
            If _UsaDescrArtCeDi = True OrElse structArticoloAct.ID = -1 Then
               structArticoloAct.Descrizione = Record("F5").ToString().Trim()
               structArticoloAct.DescrBreve = structArticoloAct.Descrizione
               If structArticoloAct.DescrBreve.Length > 25 Then
                  structArticoloAct.DescrBreve = structArticoloAct.DescrBreve.Substring(0, 25)
               End If
            End If

            ' Matching ignores case and surrounding spaces, so " kg" means sold by weight. Any
            ' other text, including an empty cell, falls back to per-piece with unit PZ.
            Select Case Record("F7").ToString().ToUpper().Trim()
               Case "KG"
                  structArticoloAct.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.APeso
                  structArticoloAct.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("KG")
               Case "LT"
                  structArticoloAct.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.ALitro
                  structArticoloAct.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("LT")
               Case Else
                  structArticoloAct.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.APezzo
                  structArticoloAct.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("PZ")
            End Select
            structArticoloAct.QtaConf = 1

            ' F9 is parsed with the invariant culture, so "22" becomes 22 and is matched against
            ' the VAT rates. If no rate matches, the store default set above is used.
            structArticoloAct.IDAliquotaIVA = _AliquoteIVA.GetItemID(Decimal.Parse(Record("F9").ToString(), Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture), Nothing, False)
            If structArticoloAct.IDAliquotaIVA = -1 Then
               structArticoloAct.IDAliquotaIVA = intIDAliquotaIVA
            End If

            ' Only new articles receive the default till department; existing ones keep theirs.
            If structArticoloAct.ID = -1 Then structArticoloAct.IDRepartoCassa = intIDRepartoCassa

            If structArticoloAct.ID = -1 Then
               ' NUOVO ARTICOLO
               _Articoli.AddItem(structArticoloAct)
            Else
               ' ARTICOLO ESISTENTE
               _Articoli.UpdItem(structArticoloAct)

               ' Status and label changes are skipped for articles still awaiting first
               ' verification or that are definitively obsolete.
               If CInt(structArticoloAct.CodStato) <> Base.Enumerati.Articolo_CodStato.AttesaDiVerifica_AppenaCaricata AndAlso CInt(structArticoloAct.CodStato) <> Base.Enumerati.Articolo_CodStato.ObsoletoDefinitivo Then

                  ' A change to the short description, VAT rate or till department puts the
                  ' article back into the active-updating status.
                  If Not structArticoloAct.DescrBreve = structArticoloPrec.DescrBreve OrElse structArticoloAct.IDAliquotaIVA <> structArticoloPrec.IDAliquotaIVA OrElse structArticoloAct.IDRepartoCassa <> structArticoloPrec.IDRepartoCassa Then
                     _Articoli.SetArtStatus(structArticoloAct.ID, Base.Enumerati.Articolo_CodStato.Attivo_InAggiornamento, False)
                  End If

                  ' Shelf labels are flagged only for articles sold at the tills on or after
                  ' _dtaSbarramentoEtichette. The fifth argument marks a description change and
                  ' the sixth marks a change of unit or pack quantity.
                  If structArticoloAct.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then

                     If structArticoloAct.Descrizione <> structArticoloPrec.Descrizione OrElse structArticoloAct.IDUnitaMisuraConf <> structArticoloPrec.IDUnitaMisuraConf OrElse structArticoloAct.QtaConf <> structArticoloPrec.QtaConf Then
                        _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(structArticoloAct.ID, 0, False, False, structArticoloAct.Descrizione <> structArticoloPrec.Descrizione, structArticoloAct.IDUnitaMisuraConf <> structArticoloPrec.IDUnitaMisuraConf OrElse structArticoloAct.QtaConf <> structArticoloPrec.QtaConf, False, False, False, Nothing, False)
                     End If

                  End If

               End If

            End If

            ' An unknown valid barcode is added as a traditional, definitively active code on the
            ' current article.
            If eBarCode.IsUpcEanOK(strCodiceCassa) = True Then
               structArtCodiceCassa.SetDefault()
               structArtCodiceCassa.ID = _ArtCodiciCassa.GetItemID(strCodiceCassa)
               If structArtCodiceCassa.ID = -1 Then
                  structArtCodiceCassa.IDArt = structArticoloAct.ID
                  structArtCodiceCassa.Codice = strCodiceCassa
                  structArtCodiceCassa.CodTipo = Base.Enumerati.ArtCodiceCassa_Tipo.Tradizionale
                  structArtCodiceCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.CodiceAttivoDefinitivo
                  _ArtCodiciCassa.AddItem(structArtCodiceCassa)
               Else

                  structArtCodiceCassa = _ArtCodiciCassa.GetItem(structArtCodiceCassa.ID)

                  ' A barcode already attached to another article moves only when
                  ' _SpostaCodiciCassa is set. It then returns to the in-coding status; otherwise
                  ' it stays where it is.
                  If structArtCodiceCassa.IDArt <> structArticoloAct.ID Then

                     If _SpostaCodiciCassa = True Then
                        structArtCodiceCassa.IDArt = structArticoloAct.ID
                        structArtCodiceCassa.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Attivo_InCodifica
                        _ArtCodiciCassa.UpdItem(structArtCodiceCassa)
                     End If

                  End If

               End If
            End If

            'Articoli fornitore
            idArticoloForn = _ArticoliForn.GetItemID(_intIDFornCeDi, strCodArtForn)
            ' Supplier articles are created but never updated here, so F8 is read only the first
            ' time a supplier code is seen. Int32.Parse uses the current culture and throws on
            ' text or decimals.
            If idArticoloForn = -1 Then
               structArticoloForn.SetDefault()
               structArticoloForn.IDFornitore = _intIDFornCeDi
               structArticoloForn.CodArtForn = strCodArtForn
               structArticoloForn.IDArt = structArticoloAct.ID
               structArticoloForn.PezziCartone = Int32.Parse(Record("F8").ToString())
               _ArticoliForn.AddItem(structArticoloForn)
               idArticoloForn = structArticoloForn.ID
            End If

            'Articoli fornitore - PV
            _ArticoliFornPV.SetInfoOrdinabilità(idArticoloForn, _PuntoVendita.ID, True, #1/1/1900#)

            'Prezzi listino
            structArtFornPrezziListino.SetDefault()
            structArtFornPrezziListino.IDArtForn = _ArticoliForn.GetItemID(_intIDFornCeDi, strCodArtForn)
            structArtFornPrezziListino.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
            structArtFornPrezziListino.DataInizioValidita = Now.Date
            ' The list price is keyed on supplier article, cluster, list type and today's date. A
            ' second import on the same day updates that record instead of adding another one.
            structArtFornPrezziListino.ID = _ArtFornPrezziListino.GetItemID(structArtFornPrezziListino.IDArtForn, structArtFornPrezziListino.IDClusterPrezzi, Base.Enumerati.ArtFornPrezzoListino_Tipo.Listino, structArtFornPrezziListino.DataInizioValidita, #1/1/1900#)
            If structArtFornPrezziListino.ID <> -1 Then structArtFornPrezziListino = _ArtFornPrezziListino.GetItem(structArtFornPrezziListino.ID)
            ' F10 and F12 are parsed as Italian numbers, so "1,50" reads as 1.50.
            structArtFornPrezziListino.Prezzo = Decimal.Parse(Record("F10").ToString(), Globalization.NumberStyles.Any, New Globalization.CultureInfo("it-IT"))
            If structArtFornPrezziListino.ID = -1 Then
               _ArtFornPrezziListino.AddItem(structArtFornPrezziListino)
            Else
               _ArtFornPrezziListino.UpdItem(structArtFornPrezziListino)
            End If
            ' An empty or unreadable F12 becomes 0.
            If Decimal.TryParse(Record("F12").ToString(), Globalization.NumberStyles.Any, New Globalization.CultureInfo("it-IT"), decPrzVendConsigliato) = False Then decPrzVendConsigliato = 0

            ' ArtPrezziVendCluster
            structPrezziVendCluster.IDArt = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, strCodArtForn)
            structPrezziVendCluster.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
            ' The record is read by article and price cluster. The article ID comes from the
            ' supplier article, so it also covers articles created earlier in this row.
            structPrezziVendCluster = _ArtPrezziVendCluster.GetItem(structPrezziVendCluster.IDArt, structPrezziVendCluster.IDClusterPrezzi)
            ' A zero VAT-inclusive price is treated as having no price yet. It takes the suggested
            ' price, with the net price worked out from the record's VAT rate to 2 decimals, and
            ' the label is flagged.
            If structPrezziVendCluster.PrezzoVendIvato = 0 Then
               structPrezziVendCluster.PrezzoVendIvato = decPrzVendConsigliato
               structPrezziVendCluster.PrezzoVend = MathFunctions.MenoIVA(decPrzVendConsigliato, structPrezziVendCluster.AliquotaIVA, 2)
               structPrezziVendCluster.PrezzoVendConsigliato = decPrzVendConsigliato
               structPrezziVendCluster.PrezzoVendConsigliatoData = Now.Date
               structPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.ImportaFlussi
               Call _ArtPrezziVendCluster.AddItem(structPrezziVendCluster)
               _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(structPrezziVendCluster.IDArt, 0, False, False, False, False, False, True, False, Nothing, False)
            Else
               ' With _UsaPrzVendCons set, any difference makes the suggested price the new
               ' selling price. AddItem is called even though a record already exists.
               If _UsaPrzVendCons = True AndAlso structPrezziVendCluster.PrezzoVendIvato <> decPrzVendConsigliato Then

                  ' Because the prices differ here, exactly one of these two flags is true:
                  ' blnRid when the stored price is above the suggested one, blnAum when below.
                  Dim blnRid As Boolean = structPrezziVendCluster.PrezzoVendIvato > decPrzVendConsigliato
                  Dim blnAum As Boolean = structPrezziVendCluster.PrezzoVendIvato < decPrzVendConsigliato

                  structPrezziVendCluster.PrezzoVendIvato = decPrzVendConsigliato
                  structPrezziVendCluster.PrezzoVend = MathFunctions.MenoIVA(decPrzVendConsigliato, structPrezziVendCluster.AliquotaIVA, 2)
                  structPrezziVendCluster.PrezzoVendConsigliato = decPrzVendConsigliato
                  structPrezziVendCluster.PrezzoVendConsigliatoData = Now.Date
                  structPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.ImportaFlussi
                  _ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(structPrezziVendCluster.IDArt, 0, False, False, False, False, blnRid, blnAum, False, Nothing, False)

                  Call _ArtPrezziVendCluster.AddItem(structPrezziVendCluster)
               Else
                  ' Otherwise only the stored suggested price is refreshed, at most once a day.
                  ' The selling price is left unchanged and the applied code is recorded as
                  ' PrezzoVend.
                  If structPrezziVendCluster.PrezzoVendConsigliatoData < Now.Date AndAlso structPrezziVendCluster.PrezzoVendConsigliato <> decPrzVendConsigliato Then
                     structPrezziVendCluster.PrezzoVendConsigliato = decPrzVendConsigliato
                     structPrezziVendCluster.PrezzoVendConsigliatoData = Now.Date
                     structPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione = Anag.Articoli.ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.PrezzoVend
                     Call _ArtPrezziVendCluster.AddItem(structPrezziVendCluster)
                  End If
               End If
            End If

         Next

         Dim objSevenZipCompress As New SevenZipCompress
         objSevenZipCompress.BackupFile(strFileName, True)

         Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, "Fine importazione listino articoli.", Nothing, Nothing)

      End If

   End Sub

   ''' <summary>
   ''' Processes PROMO.XLS, turning each row into an offer header, a points detail for the article,
   ''' and a supplier promo price. Offers are matched by the code in F1, and rows that share a code
   ''' all update the same header.
   ''' </summary>
   Private Sub DradeNor_Promo()

      Dim objExcelFile As ExcelFiles
      Dim dtListino As DataTable
      Dim Record As DataRow
      Dim ci As Globalization.CultureInfo
      Dim structOffertaTestata As Sydadex.Offerte.OfferteTestata.OffertaTestata
      Dim structOffertaDettaglio As Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio
      Dim structArtFornPrezziListino As Sydadex.Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
      Dim idArtForn As Long
      Dim dtaInizio As Date
      Dim dtaFine As Date

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, "Inizio importazione promozioni.", Nothing, Nothing)
      Dim strFileName As String = IO.Path.Combine(_PathFileFlussi, "PROMO.XLS")
      If IO.File.Exists(strFileName) = True Then

         objExcelFile = New ExcelFiles(strFileName, False)
         dtListino = objExcelFile.LoadExcelFileContent(objExcelFile.LoadExcelFileInfo().Rows(0).Item("TABLE_NAME").ToString().Trim())
         ci = New Globalization.CultureInfo("it-IT")
         structOffertaTestata = New Sydadex.Offerte.OfferteTestata.OffertaTestata
         structOffertaDettaglio = New Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio
         structArtFornPrezziListino = New Sydadex.Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino

         ' Rows 0 to 6 of the sheet are skipped and never imported.
         For i As Integer = 7 To dtListino.Rows.Count - 1

            Record = dtListino.Rows(i)

            'OFFERTA TESTATA
            structOffertaTestata.SetDefault()
            structOffertaTestata.Codice = Record("F1").ToString().Trim()
            ' Rows with an empty F1 code are skipped.
            If String.IsNullOrEmpty(structOffertaTestata.Codice) = False Then
               structOffertaTestata.ID = _OfferteTestata.GetItemID(structOffertaTestata.Codice)
               If structOffertaTestata.ID <> -1 Then structOffertaTestata = _OfferteTestata.GetItem(structOffertaTestata.ID)
               ' Existing offers that are no longer provisional are left as they are, together
               ' with their details and promo prices.
               If structOffertaTestata.ID = -1 OrElse structOffertaTestata.CodStato = Base.Enumerati.OffertaTestata_Stato.EmessoProvvisorio Then

                  ' F2 and F3 must match dd/MM/yyyy exactly; any other layout throws.
                  dtaInizio = Date.ParseExact(Record("F2").ToString(), "dd/MM/yyyy", ci)
                  dtaFine = Date.ParseExact(Record("F3").ToString(), "dd/MM/yyyy", ci)

                  'Descrizione
                  structOffertaTestata.Descrizione = "Offerta Ce.Di."


                  ' A new offer takes the row's dates, the current store and its price cluster.
                  ' Its category, type and promo links are set to -1.
                  If structOffertaTestata.ID = -1 Then
                     'Date validità
                     structOffertaTestata.DataInizio = dtaInizio
                     structOffertaTestata.DataFine = dtaFine

                     'PV attivazione
                     structOffertaTestata.IDPVAttivazione.Add(_PuntoVendita.ID)
                     'Cluster prezzi
                     structOffertaTestata.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi

                     structOffertaTestata.CodStato = Base.Enumerati.OffertaTestata_Stato.EmessoProvvisorio
                     structOffertaTestata.IDCategoriaTessFid = -1
                     structOffertaTestata.IDTipoOfferta = -1
                     structOffertaTestata.IDPromo = -1
                  Else
                     'Date validità
                     If dtaInizio < structOffertaTestata.DataInizio Then structOffertaTestata.DataInizio = dtaInizio
                     If dtaFine > structOffertaTestata.DataFine Then structOffertaTestata.DataFine = dtaFine

                     'PV attivazione
                     If structOffertaTestata.IDPVAttivazione Is Nothing OrElse structOffertaTestata.IDPVAttivazione.Count = 0 OrElse structOffertaTestata.IDPVAttivazione.IndexOf(_PuntoVendita.ID) = -1 Then
                        structOffertaTestata.IDPVAttivazione.Add(_PuntoVendita.ID)
                     End If
                  End If


                  If structOffertaTestata.ID = -1 Then
                     _OfferteTestata.AddItem(structOffertaTestata)
                  Else
                     _OfferteTestata.UpdItem(structOffertaTestata)
                  End If

                  ' Only rows whose F5 supplier code already has a supplier article get a detail
                  ' and a promo price.
                  idArtForn = _ArticoliForn.GetItemID(_intIDFornCeDi, Record("F5").ToString().Trim())

                  'OFFERTA DETTAGLIO
                  If idArtForn <> -1 Then

                     structOffertaDettaglio.SetDefault()
                     ' The detail is keyed by header, entity type and the article ID found through
                     ' the supplier code. It uses the row's own dates, not the widened header
                     ' period.
                     structOffertaDettaglio.IDOffertaTestata = structOffertaTestata.ID
                     structOffertaDettaglio.CodTipoEntitaAnag = Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArticoliFornitori
                     structOffertaDettaglio.IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, Record("F5").ToString().Trim())
                     structOffertaDettaglio.ID = _OfferteDettaglio.GetItemID(structOffertaDettaglio.IDOffertaTestata,
                                                                             structOffertaDettaglio.CodTipoEntitaAnag,
                                                                             structOffertaDettaglio.IDEntitaAnag)
                     If structOffertaDettaglio.ID <> -1 Then structOffertaDettaglio = _OfferteDettaglio.GetItem(structOffertaDettaglio.ID)
                     structOffertaDettaglio.CodStato = Base.Enumerati.OffertaDettaglio_CodStato.EmessoProvvisorio
                     structOffertaDettaglio.DataInizio = dtaInizio
                     structOffertaDettaglio.DataFine = dtaFine
                     ' A points-type detail with activation value and step both set to 1. The
                     ' reward comes from F13, read as an Italian number.
                     structOffertaDettaglio.CodTipo = Base.Enumerati.OffertaDettaglio_Tipo.Punti
                     structOffertaDettaglio.ValAtt = 1
                     structOffertaDettaglio.ValAttStep = 1
                     structOffertaDettaglio.ValRicompensa = Decimal.Parse(Record("F13").ToString().Trim(), Globalization.NumberStyles.Any, ci)
                     If structOffertaDettaglio.ID = -1 Then
                        _OfferteDettaglio.AddItem(structOffertaDettaglio)
                     Else
                        _OfferteDettaglio.UpdItem(structOffertaDettaglio)
                     End If

                     'PREZZI PROMO
                     structArtFornPrezziListino.SetDefault()
                     structArtFornPrezziListino.IDArtForn = idArtForn
                     structArtFornPrezziListino.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi
                     ' The promo price runs from 8 days before the promo start to 7 days after it.
                     ' For a start on day D that is D-8 to D+7, sixteen days in all. Records are
                     ' matched on this exact window.
                     structArtFornPrezziListino.DataInizioValidita = dtaInizio.AddDays(-8)
                     structArtFornPrezziListino.DataFineValidita = dtaInizio.AddDays(7)
                     structArtFornPrezziListino.ID = _ArtFornPrezziListino.GetItemID(structArtFornPrezziListino.IDArtForn,
                                                                        structArtFornPrezziListino.IDClusterPrezzi,
                                                                        Base.Enumerati.ArtFornPrezzoListino_Tipo.Promo,
                                                                        structArtFornPrezziListino.DataInizioValidita,
                                                                        structArtFornPrezziListino.DataFineValidita)
                     If structArtFornPrezziListino.ID <> -1 Then structArtFornPrezziListino = _ArtFornPrezziListino.GetItem(structArtFornPrezziListino.ID)
                     structArtFornPrezziListino.Prezzo = Decimal.Parse(Record("F11").ToString(), Globalization.NumberStyles.Any, ci)
                     If structArtFornPrezziListino.ID = -1 Then
                        _ArtFornPrezziListino.AddItem(structArtFornPrezziListino)
                     Else
                        _ArtFornPrezziListino.UpdItem(structArtFornPrezziListino)
                     End If
                  End If

               End If
            End If

         Next

         Dim objSevenZipCompress As New SevenZipCompress
         objSevenZipCompress.BackupFile(strFileName, True)

         Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, "Fine importazione promozioni.", Nothing, Nothing)

      End If

   End Sub

   ''' <summary>
   ''' Runs both imports for each store whose FLDeposito is 0, in order of store code. Each store is
   ''' set as _PuntoVendita before its two imports run.
   ''' </summary>
   Private Sub DradeNor()

      Dim Filtro As String
      Dim idsPV As System.Collections.ObjectModel.Collection(Of Integer)


      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, "Inizio importazione flussi DradeNor", Nothing, Nothing)

      ' Both halves of the filter test the same condition, so the result is simply FLDeposito = 0.
      Filtro = String.Concat("FLDeposito", " = 0 AND ",
                             "FLDeposito", " = 0")
      idsPV = _PuntiVendita.GetItemIDs(Filtro, "Codice", 0)

      For Each PVid As Integer In idsPV
         _PuntoVendita = _PuntiVendita.GetItem(PVid)
         DradeNor_Articoli()
         DradeNor_Promo()
      Next

      Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Application, "Fine importazione flussi DradeNor", Nothing, Nothing)

   End Sub

   ''' <summary>
   ''' Reads Articoli.dat as pipe-separated lines and keeps the first two fields as supplier code
   ''' and barcode. A missing file returns the empty two-column table.
   ''' </summary>
   Private Function EvbeRex_GetDataTableCodiciCassaFull() As DataTable

      Dim dtOutput As DataTable
      Dim Record As DataRow
      Dim strRecord As String
      Dim arrRecord As String()
      Dim strCodArtForn As String
      Dim strCodiceCassa As String

      dtOutput = New DataTable
      dtOutput.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
      dtOutput.Columns.Add(New DataColumn("CodiceCassa", GetType(String)))

      Dim strFileName As String = IO.Path.Combine(_PathFileFlussi, "Articoli.dat")

      If IO.File.Exists(strFileName) = True Then
         Using objStreamReader As New IO.StreamReader(strFileName)
            Do
               strRecord = objStreamReader.ReadLine()
               ' ReadLine returns Nothing at end of file, which ends the loop. Empty lines are
               ' skipped.
               If strRecord Is Nothing Then Exit Do
               If String.IsNullOrEmpty(strRecord) = False Then
                  ' A line with no pipe has no second field, so arrRecord(1) throws.
                  arrRecord = strRecord.Split({"|"c}, StringSplitOptions.None)
                  ' Leading zeros are removed before spaces are trimmed, so "000123" becomes "123"
                  ' while " 00123" becomes "00123".
                  strCodArtForn = arrRecord(0).TrimStart("0"c) _
                                              .Trim()
                  strCodiceCassa = arrRecord(1).Trim()
                  ' A line is kept only if its barcode passes the UPC/EAN check and is numeric;
                  ' otherwise it is silently dropped.
                  If eBarCode.IsUpcEanOK(strCodiceCassa) = False Then strCodiceCassa = String.Empty
                  If String.IsNullOrEmpty(strCodiceCassa) = False Then
                     If IsNumeric(strCodiceCassa) = True Then
                        Record = dtOutput.NewRow()
                        Record("CodArtForn") = strCodArtForn
                        Record("CodiceCassa") = strCodiceCassa
                        dtOutput.Rows.Add(Record)
                     End If
                  End If
               End If
            Loop
         End Using
      End If

      Return dtOutput

   End Function

#End Region

End Class
