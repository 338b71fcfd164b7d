' Imports a central warehouse's master data and offers into the local article, barcode, supplier
' and offer tables, and builds a barcode table from a `!`-separated line file. `OBLEREXCentroSud`
' first stores default IDs in shared fields, which the article import then reads. It then runs the
' XML master-data import (departments, merchandise tree, then articles) and after that the
' fixed-width offer files, so offer lines can find articles created in the same run. Each article
' and each offer line is processed inside its own Try, so one bad record is logged and skipped
' while the rest continue. Each source file is handed to `SevenZipCompress.BackupFile` once it has
' been processed.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Shared
Imports Sydadex.Anag.Articoli.ArtCodiciCassa
Imports Sydadex.Anag.Articoli.ArtFornPrezziListino
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Offerte.OfferteDettaglio
Imports Sydadex.Offerte.OfferteTestata

Partial Public Class ImportFlussiCeDi

#Region " Variabili "

#End Region

#Region " Variabili e Proprieta' Condivise "

#End Region

#Region " Metodi OBLEREXCentroSud "

	''' <summary>
	''' Imports one article. It finds the local article by the warehouse supplier code, or failing
	''' that by its barcodes, and creates or updates it. It then registers its barcodes, creates the
	''' supplier-article link if missing, and stores its price list rows. Any parse exception ends
	''' this article and is caught by `OBLEREXCentroSud_Articoli`.
	''' </summary>
	Private Sub OBLEREXCentroSud_Articolo(Articolo As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATIARTICOLO)

		Dim MyArticolo As Sydadex.Anag.Articoli.Articoli.Articolo = Nothing
		Dim MyArtEANCassa As Sydadex.Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa = Nothing
		Dim MyArtForn As Sydadex.Anag.Articoli.ArticoliForn.ArticoloForn = Nothing
		Dim MyArtFornListino As Sydadex.Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino = Nothing

		Dim MyArticoloOriginal As Sydadex.Anag.Articoli.Articoli.Articolo

		Dim strCodArtForn As String
		Dim strCodBarraEAN As String
		Dim lngIDArtforn As Long
		Dim strUnitaMisuraConf As String

		' Italian culture is used for pack counts, list prices and `dd/MM/yyyy` dates; the VAT
		' rate below uses invariant culture instead.
		Dim MyCultureInfo As New Globalization.CultureInfo("it-IT")

		' Leading zeros are stripped so the feed code matches the stored supplier code, e.g.
		' "000123" becomes "123"; the same stripped value is used for the supplier-article lookup
		' and creation further down.
		strCodArtForn = Articolo.CODICE_INTERNO_CEDI.TrimStart("0"c)

		'*** Identificazione Articolo
		MyArticolo.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, strCodArtForn)

		' Fallback identification: the first barcode in the list that passes the UPC/EAN check and
		' is already linked to an article decides the match. Invalid barcodes are skipped, and an
		' empty list (upper bound -1) runs no iterations.
		If MyArticolo.ID = -1 Then
			'*** Cerco su Codici A Barre
			For I As Integer = 0 To Articolo.DATI_COMMERCIALI.LISTA_EAN.GetUpperBound(0)

				strCodBarraEAN = Articolo.DATI_COMMERCIALI.LISTA_EAN(I).codice_ean

				If Sydadex.Shared.eBarCode.IsUpcEanOK(strCodBarraEAN) Then

					MyArticolo.ID = _ArtCodiciCassa.GetItemIDArt(strCodBarraEAN)

					If MyArticolo.ID <> -1 Then
						Exit For
					End If

				End If
			Next I
		End If

		' Unmatched articles start from defaults, marked as imported, with the standard and offer
		' label layouts cached by `OBLEREXCentroSud` and one label of each kind.
		If MyArticolo.ID = -1 Then
			MyArticolo.SetDefault()

			MyArticolo.CodStato = Sydadex.Base.Enumerati.Articolo_CodStato.Importato_ConImportatoreDatiCEDI
			MyArticolo.IDLayoutEtichettaStandard = _intIDLayoutEtichettaStandard
			MyArticolo.NumEtichetteStandard = 1
			MyArticolo.IDLayoutEtichettaOfferta = _intIDLayoutEtichettaOfferta
			MyArticolo.NumEtichetteOfferta = 1
		Else
			MyArticolo = _Articoli.GetItem(MyArticolo.ID)
		End If

		' Snapshot of the loaded (or defaulted) values; the comparisons after saving use it to
		' decide whether labels must be reprinted.
		MyArticoloOriginal = MyArticolo

		' Descriptions are overwritten only when the warehouse descriptions are enabled or the
		' article is new. The short POS description is cut to 25 characters, e.g. a 30-character
		' text keeps its first 25.
		If _UsaDescrArtCeDi OrElse MyArticolo.ID = -1 Then
			MyArticolo.Descrizione = Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.descrizione.Trim
			MyArticolo.DescrBreve = Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.DESCRIZIONE_RIDOTTA_POS

			If MyArticolo.DescrBreve.Length > 25 Then
				MyArticolo.DescrBreve = MyArticolo.DescrBreve.Substring(0, 25)
			End If
		End If

		'*** Unità di Misura dell'articolo
		Select Case Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.unita_misura.ToUpper
			' Sale type from the unit code, compared in upper case but untrimmed: "KG" gives
			' variable weight, "LT" variable price, and anything else fixed piece.
			Case "KG" : MyArticolo.CodTipoVendArt = Sydadex.Base.Enumerati.Articolo_TipoVend.PesoVariabile
			Case "LT" : MyArticolo.CodTipoVendArt = Sydadex.Base.Enumerati.Articolo_TipoVend.PrezzoVariabile

			Case Else : MyArticolo.CodTipoVendArt = Sydadex.Base.Enumerati.Articolo_TipoVend.PezzoFisso
		End Select

		' The rate text is parsed with invariant culture, so "22.00" gives 22, then looked up
		' among the VAT rates. A not-found result (-1) falls back to the default rate; non-numeric
		' text throws and skips the article.
		MyArticolo.IDAliquotaIVA = _AliquoteIVA.GetItemID(Decimal.Parse(Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.aliquota_iva, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), Nothing, False)
		If MyArticolo.IDAliquotaIVA = -1 Then MyArticolo.IDAliquotaIVA = _intIDAliquotaIVADefault

		' The packaging unit is the trimmed upper-case unit code with aliases mapped: "CT" and
		' "NR" become "PZ", "SP" becomes "KG". Other codes are looked up as they are, and an
		' unknown sigla falls back to "PZ".
		strUnitaMisuraConf = Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.unita_misura.ToUpper.Trim
		Select Case strUnitaMisuraConf
			Case "CT", "NR" : strUnitaMisuraConf = "PZ"
			Case "SP" : strUnitaMisuraConf = "KG"
		End Select
		MyArticolo.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(strUnitaMisuraConf)
		If MyArticolo.IDUnitaMisuraConf = -1 Then MyArticolo.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla("PZ")

		MyArticolo.QtaConf = 1

		' With warehouse departments enabled, the department comes from the feed's cash-department
		' code. Otherwise only new articles get the default department, and existing ones keep
		' theirs.
		If _UsaRepCassaCeDi Then
			MyArticolo.IDRepartoCassa = _RepartiCassa.GetItemID(Articolo.DATI_COMMERCIALI.RIFERIMENTI_STATISTICI.reparto_casse, True)
		Else
			If MyArticolo.ID = -1 Then MyArticolo.IDRepartoCassa = _intIDRepCassaDefault
		End If

		' Each tree level is keyed by the concatenation of the codes above it, looked up under its
		' parent's ID. For level codes "01", "02", "03" the keys are "01", "0102" and "010203".
		If _UsaAlberoMerc Then

			Dim MyRaggruppamento As String

			MyRaggruppamento = Articolo.DATI_COMMERCIALI.RIFERIMENTI_STATISTICI.ECR_LIVELLO_1

			MyArticolo.IDCategoria = _Categorie.GetItemID(MyRaggruppamento, True, Nothing)

			MyRaggruppamento &= Articolo.DATI_COMMERCIALI.RIFERIMENTI_STATISTICI.ECR_LIVELLO_2

			MyArticolo.IDClasse = _Classi.GetItemID(MyArticolo.IDCategoria, MyRaggruppamento, True, Nothing)

			MyRaggruppamento &= Articolo.DATI_COMMERCIALI.RIFERIMENTI_STATISTICI.ECR_LIVELLO_3

			MyArticolo.IDSottoClasse = _SottoClassi.GetItemID(MyArticolo.IDClasse, MyRaggruppamento, True, Nothing)

		End If

		' New articles are added. Existing ones are updated and, unless they are in one of the two
		' import states, compared with the snapshot to flag relabelling.
		If MyArticolo.ID = -1 Then
			_Articoli.AddItem(MyArticolo)
		Else
			_Articoli.UpdItem(MyArticolo)

			If MyArticolo.CodStato <> Sydadex.Base.Enumerati.Articolo_CodStato.Importato_ConImportatoreDatiCEDI AndAlso
			 MyArticolo.CodStato <> Sydadex.Base.Enumerati.Articolo_CodStato.Importato_NoImportatoreDatiCEDI Then

				' A change to the short description, VAT rate or cash department marks the article
				' as to be labelled.
				If MyArticolo.DescrBreve <> MyArticoloOriginal.DescrBreve OrElse
				 MyArticolo.IDAliquotaIVA <> MyArticoloOriginal.IDAliquotaIVA OrElse
				 MyArticolo.IDRepartoCassa <> MyArticoloOriginal.IDRepartoCassa Then

					_Articoli.SetArtStatus(MyArticolo.ID, Sydadex.Base.Enumerati.Articolo_CodStato.DaEtichettare, False)

				End If

				' Shelf-label flags are set only for articles sold at the tills on or after the
				' cutoff date. The two flag arguments say whether the description changed and
				' whether the unit or pack quantity changed.
				If MyArticolo.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then
					If MyArticolo.Descrizione <> MyArticoloOriginal.Descrizione OrElse
					 MyArticolo.IDUnitaMisuraConf <> MyArticoloOriginal.IDUnitaMisuraConf OrElse
					 MyArticolo.QtaConf <> MyArticoloOriginal.QtaConf Then

						_ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(MyArticolo.ID, 0, False, False,
						 (MyArticolo.Descrizione <> MyArticoloOriginal.Descrizione), (MyArticolo.IDUnitaMisuraConf <> MyArticoloOriginal.IDUnitaMisuraConf OrElse
						 MyArticolo.QtaConf <> MyArticoloOriginal.QtaConf),
						 False, False, False, Nothing, False)

					End If
				End If

			End If

		End If

		' Second pass over the barcodes, registering each valid one. An unknown code is added and
		' linked to this article. A code already linked to a different article is moved only when
		' moving is enabled, and it is then set active. Either change marks a non-import-state
		' article for labelling.
		For I As Integer = 0 To Articolo.DATI_COMMERCIALI.LISTA_EAN.GetUpperBound(0)

			strCodBarraEAN = Articolo.DATI_COMMERCIALI.LISTA_EAN(I).codice_ean

			If Sydadex.Shared.eBarCode.IsUpcEanOK(strCodBarraEAN) Then

				MyArtEANCassa.SetDefault()
				MyArtEANCassa.ID = _ArtCodiciCassa.GetItemID(strCodBarraEAN)

				If MyArtEANCassa.ID = -1 Then

					MyArtEANCassa.IDArt = MyArticolo.ID
					MyArtEANCassa.Codice = strCodBarraEAN
					MyArtEANCassa.CodTipo = Sydadex.Base.Enumerati.ArtCodiceCassa_Tipo.Ean8
					MyArtEANCassa.CodStato = Sydadex.Base.Enumerati.ArtCodiceCassa_Stato.Verificato

					_ArtCodiciCassa.AddItem(MyArtEANCassa)

					If MyArticolo.CodStato <> Sydadex.Base.Enumerati.Articolo_CodStato.Importato_ConImportatoreDatiCEDI AndAlso
					 MyArticolo.CodStato <> Sydadex.Base.Enumerati.Articolo_CodStato.Importato_NoImportatoreDatiCEDI Then
						_Articoli.SetArtStatus(MyArticolo.ID, Sydadex.Base.Enumerati.Articolo_CodStato.DaEtichettare, False)
					End If

				Else

					' The existing code record is loaded so its current article can be compared
					' and kept intact on update.
					MyArtEANCassa = _ArtCodiciCassa.GetItem(MyArtEANCassa.ID)

					If MyArtEANCassa.IDArt <> MyArticolo.ID Then

						If _SpostaCodiciCassa Then

							MyArtEANCassa.IDArt = MyArticolo.ID

							MyArtEANCassa.CodStato = Sydadex.Base.Enumerati.ArtCodiceCassa_Stato.Attivo
							_ArtCodiciCassa.UpdItem(MyArtEANCassa)

							If MyArticolo.CodStato <> Sydadex.Base.Enumerati.Articolo_CodStato.Importato_ConImportatoreDatiCEDI AndAlso
							 MyArticolo.CodStato <> Sydadex.Base.Enumerati.Articolo_CodStato.Importato_NoImportatoreDatiCEDI Then
								_Articoli.SetArtStatus(MyArticolo.ID, Sydadex.Base.Enumerati.Articolo_CodStato.DaEtichettare, False)
							End If

						End If

					End If

				End If

			End If

		Next I

		' The supplier-article link is created only when missing; for an existing link, pack and
		' pallet data from the feed are not applied.
		lngIDArtforn = _ArticoliForn.GetItemID(_intIDFornCeDi, strCodArtForn)

		If lngIDArtforn = -1 Then

			MyArtForn.SetDefault()
			MyArtForn.IDFornitore = _intIDFornCeDi
			MyArtForn.CodArtForn = strCodArtForn
			MyArtForn.IDArt = MyArticolo.ID

			' Pack and pallet counts that fail to parse are stored as 0 instead of aborting the
			' article.
			If Integer.TryParse(Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.quantita_per_collo, Globalization.NumberStyles.Any, MyCultureInfo, MyArtForn.PezziCartone) = False Then
				MyArtForn.PezziCartone = 0
			End If

			If Short.TryParse(Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.colli_x_pallet, Globalization.NumberStyles.Any, MyCultureInfo, MyArtForn.PalletNumImballi) = False Then
				MyArtForn.PalletNumImballi = 0
			End If

			If Short.TryParse(Articolo.DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO.colli_x_strato, Globalization.NumberStyles.Any, MyCultureInfo, MyArtForn.PalletNumImballiStrato) = False Then
				MyArtForn.PalletNumImballiStrato = 0
			End If

			' Layers per pallet are boxes per pallet integer-divided by boxes per layer, e.g. 120
			' \ 24 = 5 and 100 \ 30 = 3. A zero boxes-per-layer value gives 0 instead of a
			' division error.
			MyArtForn.PalletNumStrati = If(MyArtForn.PalletNumImballiStrato = 0, 0S, MyArtForn.PalletNumImballi \ MyArtForn.PalletNumImballiStrato)

			_ArticoliForn.AddItem(MyArtForn)

			' The new link's ID is the one the price rows below attach to.
			lngIDArtforn = MyArtForn.ID

		End If

		' One price row per feed list entry, in the default price cluster. The start date must be
		' exactly `dd/MM/yyyy` or the article aborts here. The price is parsed in Italian format,
		' so "1,25" gives 1.25, and unparsable text gives 0.
		For I As Integer = 0 To Articolo.DATI_COMMERCIALI.LISTINI.GetUpperBound(0)

			MyArtFornListino.SetDefault()

			MyArtFornListino.IDArtForn = lngIDArtforn
			MyArtFornListino.IDClusterPrezzi = _intIDClusterPrezziDefault
			MyArtFornListino.DataInizioValidita = DateTime.ParseExact(Articolo.DATI_COMMERCIALI.LISTINI(I).DATA_INIZIO_VALIDITA, "dd/MM/yyyy", MyCultureInfo)
			If Decimal.TryParse(Articolo.DATI_COMMERCIALI.LISTINI(I).VALORE, Globalization.NumberStyles.Any, MyCultureInfo, MyArtFornListino.Prezzo) = False Then MyArtFornListino.Prezzo = 0

			' A trimmed, upper-case flag of "S" makes a promotional row with its own end date and
			' a two-line note of list and promo codes. Any other value makes a base-price row with
			' the fixed 1/1/1900 end date.
			If Articolo.DATI_COMMERCIALI.LISTINI(I).FLAG_PROMO.ToUpper.Trim.Equals("S") Then

				MyArtFornListino.DataFineValidita = DateTime.ParseExact(Articolo.DATI_COMMERCIALI.LISTINI(I).DATA_FINE_VALIDITA, "dd/MM/yyyy", MyCultureInfo)
				MyArtFornListino.Tipo = Sydadex.Base.Enumerati.ArtFornPrezzoListino_Tipo.Promozione
				MyArtFornListino.Nota = String.Format("Codice Listino: {0}{1}Codice Promo: {2}", Articolo.DATI_COMMERCIALI.LISTINI(I).CODICE_LISTINO, vbCrLf, Articolo.DATI_COMMERCIALI.LISTINI(I).CODICE_PROMO)

			Else

				MyArtFornListino.DataFineValidita = #1/1/1900#
				MyArtFornListino.Tipo = Sydadex.Base.Enumerati.ArtFornPrezzoListino_Tipo.Anagrafico

			End If

			' Rows with a zero price are not stored.
			If MyArtFornListino.Prezzo <> 0 AndAlso MyArtFornListino.Tipo <> Sydadex.Base.Enumerati.ArtFornPrezzoListino_Tipo.NonValorizzato Then

				If MyArtFornListino.ID = -1 Then
					' An existing row is matched on supplier-article, cluster, type and both
					' dates. Re-sending the same period updates the row, while a new start date
					' adds another row.
					MyArtFornListino.ID = _ArtFornPrezziListino.GetItemID(
					MyArtFornListino.IDArtForn,
					MyArtFornListino.IDClusterPrezzi,
					MyArtFornListino.Tipo,
					MyArtFornListino.DataInizioValidita,
					MyArtFornListino.DataFineValidita)

					If MyArtFornListino.ID <> -1 Then MyArtFornListino = _ArtFornPrezziListino.GetItem(MyArtFornListino.ID)

				End If

				If MyArtFornListino.ID = -1 Then

					_ArtFornPrezziListino.AddItem(MyArtFornListino)

				Else

					_ArtFornPrezziListino.UpdItem(MyArtFornListino)

				End If

			End If

		Next I

	End Sub

	''' <summary>
	''' Runs each article inside its own Try. A failure writes the message to the text log and the
	''' full exception to the event log, then continues with the next article.
	''' </summary>
	Private Sub OBLEREXCentroSud_Articoli(Articoli() As OBLEREXCentroSudSerializzazioneXML.DATICEDIDATIARTICOLO)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Inizio importazione Articoli.", Nothing, Nothing)

		For I As Integer = 0 To Articoli.GetUpperBound(0)

			Try

				OBLEREXCentroSud_Articolo(Articoli(I))

			Catch ex As Exception

				Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.FileText, ex.Message, Nothing, Nothing)
				Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.EventLog, Nothing, ex, Nothing)

			End Try

		Next I

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Fine importazione Articoli.", Nothing, Nothing)

	End Sub

	''' <summary>Importa Reparti Cassa, Gruppi Merceologici e Articoli da file XML (scenario DISMESSO per OblerexCentroSud) </summary>
	Private Sub OBLEREXCentroSud_Anagrafiche()

		Dim FullFileName As String

		Dim ImportazioneValida As Boolean

		Dim DatiCedi As OBLEREXCentroSudSerializzazioneXML.DATICEDI

		' Fixed file name in the flows folder; when it is absent the method returns without
		' logging anything.
		FullFileName = Path.Combine(_PathFileFlussi, "DATICEDI_LAZIO.xml")

		ImportazioneValida = File.Exists(FullFileName)

		If Not ImportazioneValida Then Exit Sub

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Inizio importazione anagrafiche.", Nothing, Nothing)

		' The whole XML file is deserialized at once; an exception here or in the section imports
		' leaves this method unhandled, so the backup below is skipped.
		DatiCedi = New OBLEREXCentroSudSerializzazioneXML().Execute(FullFileName)

		' Departments and the three tree levels are imported before the articles that reference
		' them.
		OBLEREXCentroSud_RepartiCassa(DatiCedi.DATI.REPARTI_CASSE)
		OBLEREXCentroSud_AlberoECRLivello1(DatiCedi.DATI.ECR_LIVELLO_1)
		OBLEREXCentroSud_AlberoECRLivello2(DatiCedi.DATI.ECR_LIVELLO_2)
		OBLEREXCentroSud_AlberoECRLivello3(DatiCedi.DATI.ECR_LIVELLO_3)

		OBLEREXCentroSud_Articoli(DatiCedi.DATI.ARTICOLO_TAB)

		' The source file is handed to the backup routine only after every section has been
		' imported.
		Dim MyCompress As Sydadex.Shared.SevenZipCompress = New Sydadex.Shared.SevenZipCompress

		MyCompress.BackupFile(FullFileName, True)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Fine importazione anagrafiche.", Nothing, Nothing)

	End Sub

	''' <summary>
	''' Reads one fixed-width offer file line by line. Consecutive lines with the same offer code
	''' share one header, and each line then adds, updates or deletes one article detail under it.
	''' </summary>
	Private Sub OBLEREXCentroSud_Offerte(FullFileName As String)

		' Declared outside the Try so the catch block can log the failing line.
		Dim Riga As String = Nothing

		Dim CreaOffertaDettaglio As Boolean
		Dim DataIniz As Date
		Dim DataFine As Date

		Dim Codice As String

		Dim strFiltro As String

		Dim MyTestata As Sydadex.Offerte.OfferteTestata.OffertaTestata
		Dim MyDettaglio As Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio

		MyTestata = Nothing
		MyDettaglio = Nothing

		' The header starts from defaults before the first line is read.
		MyTestata.SetDefault()

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, $"Inizio importazione file '{FullFileName}'.", Nothing, Nothing)

		Using MyStreamReader As New StreamReader(FullFileName)

			While True

				Try

					Riga = MyStreamReader.ReadLine

					If Riga Is Nothing Then Exit While

					Log.WriteLog(Log.LevelType.DebugInfo, Log.LoggerType.FileText, "Elaborazione Record:" & Riga, Nothing, Nothing)

					' Offer code = chars 90-92, a dash, the trimmed chars 18-21, then chars 44-59.
					' Since chars 44-59 hold both dates, lines with different periods get
					' different headers. A line shorter than 93 characters throws and is logged as
					' a record error.
					Codice = $"{Riga.Substring(90, 3)}-{Riga.Substring(18, 4).Trim}{Riga.Substring(44, 16)}"

					' Start date at chars 44-51 and end date at 52-59, both `yyyyMMdd` in
					' invariant culture.
					DataIniz = Date.ParseExact(Riga.Substring(44, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
					DataFine = Date.ParseExact(Riga.Substring(52, 8), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)

					' The header is looked up only when the code changes from the previous line,
					' so a file grouped by offer needs one lookup per offer. A missing header is
					' created in the default cluster and activated on every point of sale in that
					' cluster. Its description comes from chars 22-41 in upper case.
					If MyTestata.ID = -1 OrElse
					 MyTestata.Codice <> Codice Then

						MyTestata.ID = _OfferteTestata.GetItemID(Codice)

						If MyTestata.ID = -1 Then

							MyTestata.SetDefault()
							MyTestata.Codice = Codice
							MyTestata.DataInizio = DataIniz
							MyTestata.DataFine = DataFine
							MyTestata.IDClusterPrezzi = _intIDClusterPrezziDefault

							strFiltro = $"IDClusterPrezzi = {_intIDClusterPrezziDefault}"
							MyTestata.IDPVAttivazione = _PuntiVendita.GetItemIDs(strFiltro, Nothing, 0)

							MyTestata.Descrizione = Riga.Substring(22, 20).ToUpper.Trim
							MyTestata.Nota = String.Empty

							_OfferteTestata.AddItem(MyTestata)

						Else

							MyTestata = _OfferteTestata.GetItem(MyTestata.ID)

						End If

					End If

					' Details are written only under headers in the active state; lines for any
					' other state are logged as warnings.
					If MyTestata.CodStato = Sydadex.Base.Enumerati.OffertaTestata_Stato.Attiva Then

						MyDettaglio.SetDefault()

						' The article is found through the warehouse supplier code at chars 5-17,
						' with zeros stripped the same way as in the article import so the codes
						' match.
						MyDettaglio.IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, Riga.Substring(5, 13).TrimStart("0"c).Trim)

						If MyDettaglio.IDEntitaAnag = -1 Then

							Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.FileText, $"Articolo non identificato. Record scartato: {Riga}", Nothing, Nothing)

						Else

							MyDettaglio.IDOffertaTestata = MyTestata.ID

							MyDettaglio.CodTipoEntitaAnag = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo

							' An existing detail for the same header and article is loaded, so a
							' re-sent line updates it instead of adding a duplicate.
							MyDettaglio.ID = _OfferteDettaglio.GetItemID(MyDettaglio.IDOffertaTestata, MyDettaglio.CodTipoEntitaAnag, MyDettaglio.IDEntitaAnag)

							If MyDettaglio.ID <> -1 Then
								MyDettaglio = _OfferteDettaglio.GetItem(MyDettaglio.ID)
							End If

							' The first character selects the action: "0" inserts or updates, "1"
							' deletes, and any other value leaves the line unprocessed.
							If Riga.Substring(0, 1).Equals("0") Then

								' Offer type at chars 42-43. Prices are in cents, e.g. chars 60-68
								' "000000199" give 1.99.
								Select Case Riga.Substring(42, 2)

									Case "01" 'OFFERTE ( A LUNGA, A CORTA, EVENTI)

										' Buy X pay Y: X is at chars 83-84 and the reward is X
										' minus chars 85-86. For example, "03" and "02" give an
										' activation of 3 and a reward of 1.
										MyDettaglio.CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Sconto_con_Estensione
										MyDettaglio.CodTipoValAtt = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoValoreAttivazione.Fisso
										MyDettaglio.ValAtt = Decimal.Parse(Riga.Substring(83, 2))
										MyDettaglio.ValAttStep = MyDettaglio.ValAtt
										MyDettaglio.ValRicompensa = MyDettaglio.ValAtt - Decimal.Parse(Riga.Substring(85, 2))
										MyDettaglio.PrezzoVend = Decimal.Parse(Riga.Substring(60, 9)) / 100
										CreaOffertaDettaglio = True

									Case "02" 'BUONO IN OMAGGIO

										MyDettaglio.CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Omaggio
										MyDettaglio.CodTipoValAtt = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoValoreAttivazione.Fisso
										MyDettaglio.ValAtt = 1
										MyDettaglio.ValAttStep = 1
										' Gift voucher: the reward is chars 78-82 in cents, e.g.
										' "00050" gives 0.50.
										MyDettaglio.ValRicompensa = Decimal.Parse(Riga.Substring(78, 5)) / 100
										MyDettaglio.PrezzoVend = Decimal.Parse(Riga.Substring(60, 9)) / 100
										CreaOffertaDettaglio = True

									Case "03" 'SCONTO ASSOLUTO

										MyDettaglio.CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Sconto_Assoluto
										MyDettaglio.CodTipoValAtt = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoValoreAttivazione.Fisso
										MyDettaglio.ValAtt = 1
										MyDettaglio.ValAttStep = 1
										' Absolute discount: the amount at chars 60-68 becomes the
										' reward, and the selling price is 0.
										MyDettaglio.ValRicompensa = Decimal.Parse(Riga.Substring(60, 9)) / 100
										MyDettaglio.PrezzoVend = 0
										CreaOffertaDettaglio = True

									Case "04"  ' SCONTO PERCENTUALE

										MyDettaglio.CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Sconto_Perc
										MyDettaglio.CodTipoValAtt = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoValoreAttivazione.Fisso
										MyDettaglio.ValAtt = 1
										MyDettaglio.ValAttStep = 1
										' Percentage discount: chars 69-77 divided by 100, e.g.
										' "000002000" gives 20.
										MyDettaglio.ValRicompensa = Decimal.Parse(Riga.Substring(69, 9)) / 100
										MyDettaglio.PrezzoVend = Decimal.Parse(Riga.Substring(60, 9)) / 100
										CreaOffertaDettaglio = True

									Case Else

										Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.FileText, $"Tipo offerta NON gestito:{Riga}", Nothing, Nothing)
										' The state fields below are still set on an unhandled
										' type, but this flag keeps the detail from being saved.
										CreaOffertaDettaglio = False

								End Select

								MyDettaglio.CodStato = Sydadex.Base.Enumerati.OffertaDettaglio_CodStato.Attivo
								MyDettaglio.SogliaAtt = 0
								MyDettaglio.SogliaSubtotale = 0

								If CreaOffertaDettaglio Then
									If MyDettaglio.ID = -1 Then
										_OfferteDettaglio.AddItem(MyDettaglio)
									Else
										_OfferteDettaglio.UpdItem(MyDettaglio)
									End If

								End If

							ElseIf Riga.Substring(0, 1).Equals("1") Then

								' Removes the detail found for this header and article.
								_OfferteDettaglio.DelItem(MyDettaglio)

							End If 'If riga.Substring(0,1).Equals("0") 

						End If


					Else
						Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.FileText, $"Stato Offerta NON CORRETTO Record NON elaborato: {Riga}", Nothing, Nothing)

					End If

				Catch exr As Exception
					Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.FileText, $"Errore Elaborazione Record: {Riga}", Nothing, Nothing)
					Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.EventLog, Nothing, exr, Nothing)

				End Try

			End While

		End Using

		' The file is backed up after the whole file is read, including when some lines failed,
		' because those were caught per line.
		Dim MyCompress As Sydadex.Shared.SevenZipCompress = New Sydadex.Shared.SevenZipCompress
		MyCompress.BackupFile(FullFileName, True)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, $"Fine importazione file '{FullFileName}'.", Nothing, Nothing)

	End Sub

	''' <summary>Importa i file offerte dalla cartella dei flussi (scenario DISMESSO per OblerexCentroSud) </summary>
	Private Sub OBLEREXCentroSud_Offerte()

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Inizio importazione Offerte.", Nothing, Nothing)

		Dim OfferteFiles() As String

		'*** Offerte ufficio
		OfferteFiles = Directory.GetFiles(_PathFileFlussi, "OFFCED*.TXT")

		For Each FileName In OfferteFiles
			OBLEREXCentroSud_Offerte(FileName)
		Next FileName

		'*** Gazzetta
		OfferteFiles = Directory.GetFiles(_PathFileFlussi, "GAZZETTA*.TXT")

		For Each FileName In OfferteFiles
			OBLEREXCentroSud_Offerte(FileName)
		Next FileName

		'*** Promo Lunghe
		OfferteFiles = Directory.GetFiles(_PathFileFlussi, "PROMO*.TXT")

		For Each FileName In OfferteFiles
			OBLEREXCentroSud_Offerte(FileName)
		Next FileName

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Fine importazione Offerte.", Nothing, Nothing)

	End Sub

	''' <summary>
	''' Default IDs are cached in shared fields before the imports that read them. Master data runs
	''' before offers so offer lines can resolve articles created in this run.
	''' </summary>
	Private Sub OBLEREXCentroSud()

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Inizio importazione flussi ObleRex Centro SUD (dismesso).", Nothing, Nothing)

		_intIDRepCassaDefault = _RepartiCassa.GetDefaultItemID
		_intIDLayoutEtichettaStandard = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Standard)
		_intIDLayoutEtichettaOfferta = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Offerta)
		_intIDAliquotaIVADefault = _AliquoteIVA.GetDefaultItemID
		_intIDClusterPrezziDefault = _ClusterPrezzi.GetItemID

		OBLEREXCentroSud_Anagrafiche()

		OBLEREXCentroSud_Offerte()

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.FileText, "Fine importazione flussi ObleRex Centro SUD (dismesso).", Nothing, Nothing)

	End Sub

	''' <summary>
	''' Builds a table of barcodes with their supplier code and loyalty data from a line file. Lines
	''' of at least 1331 characters are split: chars 0-432 on "!" for the article part, and chars
	''' 433-1032 for the barcode part. No Try here, so a malformed field aborts the whole read. A
	''' missing file returns an empty table with its columns.
	''' </summary>
	Private Function GALROTEC_GetDataTableCodiciCassa(FileVar As String) As DataTable

		Const CHRSEPARATORE As Char = "!"c

		Dim DtbFlussi As DataTable

		Dim DtrFlussi As DataRow

		Dim Riga As String
		Dim ParteArticolo() As String
		Dim ParteCodiciCassa() As String

		Dim CodArtForn As String
		Dim CodUpcEan As String

		Dim CodRaccoltaFid As String
		Dim NumPuntiFid As Integer
		Dim ContributoFid As Decimal

		DtbFlussi = New DataTable

		With DtbFlussi
			.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
			.Columns.Add(New DataColumn("CodiceCassa", GetType(String)))
			.Columns.Add(New DataColumn("CodRaccoltaFid", GetType(String)))
			.Columns.Add(New DataColumn("NumPuntiFid", GetType(Integer)))
			.Columns.Add(New DataColumn("ContributoFid", GetType(Decimal)))

			' The barcode is the primary key, so `Rows.Find` can look it up and each code appears
			' once; a later line for the same code overwrites the earlier one.
			.PrimaryKey = {.Columns("CodiceCassa")}

		End With

		If File.Exists(FileVar) Then

			Using MyStreamReader As New StreamReader(FileVar)

				While True

					Riga = MyStreamReader.ReadLine
					If Riga Is Nothing Then Exit While

					If Riga.Length >= 1331 Then

						ParteArticolo = Riga.Substring(0, 433).Split(CHRSEPARATORE)
						ParteCodiciCassa = Riga.Substring(433, 600).Split(CHRSEPARATORE)

						' Field 9 of the article part is the supplier code, trimmed and with
						' leading zeros removed.
						CodArtForn = ParteArticolo(9).Trim.TrimStart("0"c)

						' Barcode and loyalty fields are read only when the barcode part has at
						' least 77 fields; otherwise the line yields no barcode and is ignored.
						If ParteCodiciCassa.Length >= 77 Then

							CodUpcEan = ParteCodiciCassa(1).TrimStart("0"c).Trim

							'*** Elaborazione Principale
							If CodUpcEan.Length = 11 OrElse CodUpcEan.Length = 10 Then CodUpcEan = "0" & CodUpcEan
							If eBarCode.IsUpcEanOK(CodUpcEan) = False AndAlso eBarCode.ISBilanciaBarCode(CodUpcEan) = False Then CodUpcEan = String.Empty

							' Loyalty data: collection code from field 48 without leading zeros,
							' points from field 51, and contribution from field 4 in cents, e.g.
							' "150" gives 1.50.
							CodRaccoltaFid = ParteCodiciCassa(48).TrimStart("0"c)
							NumPuntiFid = Integer.Parse(ParteCodiciCassa(51))
							ContributoFid = Decimal.Parse(ParteCodiciCassa(4)) / 100

						Else

							CodUpcEan = String.Empty

							CodRaccoltaFid = String.Empty
							NumPuntiFid = 0
							ContributoFid = 0

						End If

						If Not String.IsNullOrEmpty(CodUpcEan) Then

							' Only all-numeric codes are stored.
							If IsNumeric(CodUpcEan) Then

								DtrFlussi = DtbFlussi.Rows.Find(CodUpcEan)

								If DtrFlussi Is Nothing Then

									DtbFlussi.Rows.Add(CodArtForn, CodUpcEan, CodRaccoltaFid, NumPuntiFid, ContributoFid)

								Else

									DtrFlussi("CodArtForn") = CodArtForn
									DtrFlussi("CodRaccoltaFid") = CodRaccoltaFid
									DtrFlussi("NumPuntiFid") = NumPuntiFid
									DtrFlussi("ContributoFid") = ContributoFid

								End If

							End If ' If IsNumeric(CodUpcEan) 

						End If ' If Not String.IsNullOrEmpty(CodUpcEan) 

					End If ' If Riga.Length >= 1331 

				End While

			End Using

		End If

		Return DtbFlussi

	End Function

#End Region

End Class
