' Imports three semicolon-separated text flows from the central warehouse for the current store:
' the assortment (ASSORT_NEG), the cash barcodes (ART_EAN) and the selling prices (PREZZI_NEG).
' Each routine reads only the first file matching its name pattern for the given flow date,
' processes it line by line, and then backs it up. Records find their article through the
' supplier-article link for the warehouse supplier (_intIDFornCeDi); the assortment import creates
' these links, so running it first lets the barcode and price imports find newly added articles.
' The barcode import calls Elrilin_CreaCodiceBilancia for in-store weighed barcodes, which reads
' label data from _dtInfoBilancia.
Imports Sydadex.Base
Imports Sydadex.Settings
Imports Sydadex.DataExchange.Settings
Imports Sydadex.DB.SQLite
Imports Sydadex.DB.OleDB
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports MiveZaDB
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports Sydadex.Anag.PuntiVendita
Imports Sydadex.Contabilita


Partial Public Class ImportFlussiCeDi

	''' <summary>
	''' Creates or updates articles, scale info, supplier articles and per-store orderability from
	''' the assortment file. The file is read to the end with no per-record error handling, so one
	''' malformed line stops the import before the backup step.
	''' </summary>
	Private Sub Elrilin_Articoli(ByVal DataFlusso As String)

		Dim strFlussi() As String = Nothing

		'File esportazione assortimento
		strFlussi = IO.Directory.GetFiles(_PathFileFlussi, String.Format("ASSORT_NEG_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

		' With no file the routine returns before the orderability reset, so the reset happens
		' only when a file is actually imported.
		If strFlussi Is Nothing OrElse strFlussi.Length = 0 Then Exit Sub

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, "Inizio importazione flusso ASSORT_NEG", Nothing, Nothing)

		Dim strRecord, arrRecord() As String
		Dim NuovoArt, VecchioArt As Anag.Articoli.Articoli.Articolo
		Dim NuovoArtForn As ArticoliForn.ArticoloForn
		Dim intIDArtForn As Long
		Dim strTemp As String
		Dim arrInfoBilancia() As String
		Dim shrGGConserv As Short
		Dim decTara As Decimal

		NuovoArt = Nothing
		VecchioArt = Nothing
		NuovoArtForn = Nothing

		' Looked up once per import and applied only to articles created from this file.
		Dim DefaultIDLayoutEtichettaStandard As Integer = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Standard)
		Dim DefaultIDLayoutEtichettaOfferta As Integer = _LayoutEtichette.GetDefaultItemID(LayoutEtichette.TipoLayout.Offerta)

		'Reset Ordinabilità PV
		_ArticoliFornPV.ResetOrdinabilita(_intIDFornCeDi, _PuntoVendita.ID)

		' Orderability for this supplier and store was reset just above; only records in the file
		' set it again in the loop below.
		Log.WriteLog(Log.LevelType.Detail, Log.LoggerType.Sistema, "Importazione flusso: " & strFlussi(0), Nothing, Nothing)

		' Encoding.Default uses the system ANSI code page, whereas the barcode and price flows
		' detect the encoding from a byte order mark.
		Using SRFlusso As New StreamReader(strFlussi(0), Encoding.Default)

			Do Until SRFlusso.EndOfStream

				strRecord = SRFlusso.ReadLine

				Log.WriteLog(Log.LevelType.Detail, Log.LoggerType.Sistema, "Record: " & strRecord, Nothing, Nothing)

				' Fields are positional and indexed up to 29, so a line with fewer than 30 fields
				' raises an exception that ends the import.
				arrRecord = strRecord.Split(";"c)

				' Clears values left over from the previous record before a new or reloaded
				' article is filled.
				NuovoArt.SetDefault()

				' -1 means no article is linked yet to this supplier code, which selects the
				' new-article branch further down.
				NuovoArt.ID = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, arrRecord(3).Trim)

				If NuovoArt.ID <> -1 Then

					NuovoArt = _Articoli.GetItem(NuovoArt.ID)

				End If

				' Baseline for the change checks below, which compare it against the values
				' assigned from the record.
				VecchioArt = NuovoArt

				NuovoArt.Descrizione = arrRecord(9).Trim
				NuovoArt.DescrBreve = arrRecord(8).Trim
				NuovoArt.DescrEtichettaRiga1 = arrRecord(19).Trim
				NuovoArt.DescrEtichettaRiga2 = arrRecord(20).Trim

				' Only NR and KG are recognised; any other value leaves the sale type unchanged.
				Select Case arrRecord(6).ToUpper.Trim

					Case "NR"

						NuovoArt.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.VenditaPezzo

					Case "KG"

						NuovoArt.CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.VenditaPeso

				End Select

				' Field 28 is a positional hierarchy code: characters 0-3 are the category, 4-6
				' the class and 7-8 the subclass. For example, 123456789 gives 1234, 567 and 89. A
				' field shorter than 9 characters throws.
				NuovoArt.IDCategoria = _Categorie.GetItemID(arrRecord(28).Substring(0, 4), True, Nothing)
				NuovoArt.IDClasse = _Classi.GetItemID(NuovoArt.IDCategoria, arrRecord(28).Substring(4, 3), True, Nothing)
				NuovoArt.IDSottoClasse = _SottoClassi.GetItemID(NuovoArt.IDClasse, arrRecord(28).Substring(7, 2), False, Nothing)
				' The VAT rate is parsed with the current thread culture, unlike QtaConf below,
				' which is parsed with the invariant culture.
				NuovoArt.IDAliquotaIVA = _AliquoteIVA.GetItemID(Decimal.Parse(arrRecord(27).Trim), Nothing, False)

				strTemp = arrRecord(7).ToUpper.Trim

				' Units are looked up by abbreviation, and the flow's NR is stored under the
				' abbreviation PZ.
				If strTemp = "NR" Then

					strTemp = "PZ"

				End If

				NuovoArt.IDUnitaMisuraConf = _UnitaMisura.GetItemIDBySigla(strTemp)

				' The cash department field must be a plain integer, otherwise Integer.Parse
				' throws.
				NuovoArt.IDRepartoCassa = _RepartiCassa.GetItemID(Integer.Parse(arrRecord(2).Trim), True)

				' Only C and D set the positioning; other values leave it unchanged.
				Select Case arrRecord(29).ToUpper.Trim

					Case "C"

						NuovoArt.CodPosizionamento = Anag.Articoli.Articoli.Posizionamento.Congelato

					Case "D"

						NuovoArt.CodPosizionamento = Anag.Articoli.Articoli.Posizionamento.Deperibile

				End Select

				' Normalises the comma decimal for invariant parsing. For example, ",5" becomes
				' "0,5", then "0.5", and parses to 0.5.
				strTemp = arrRecord(4).Trim

				If strTemp.StartsWith(",") Then

					strTemp = "0" & strTemp

				End If

				strTemp = strTemp.Replace(",", ".")

				NuovoArt.QtaConf = Decimal.Parse(strTemp, NumberStyles.Any, CultureInfo.InvariantCulture)

				If NuovoArt.ID = -1 Then

					'Nuovo articolo

					NuovoArt.CodStato = Base.Enumerati.Articolo_CodStato.Nuovo

					' Only new articles receive the default standard and offer label layouts, with
					' one label each.
					NuovoArt.IDLayoutEtichettaStandard = DefaultIDLayoutEtichettaStandard
					NuovoArt.NumEtichetteStandard = 1

					NuovoArt.IDLayoutEtichettaOfferta = DefaultIDLayoutEtichettaOfferta
					NuovoArt.NumEtichetteOfferta = 1

					_Articoli.AddItem(NuovoArt)

				Else

					'Articolo esistente

					_Articoli.UpdItem(NuovoArt)

					'Aggiornamento codici articolo
					If NuovoArt.CodStato <> Base.Enumerati.Articolo_CodStato.Esaurito AndAlso NuovoArt.CodStato <> Base.Enumerati.Articolo_CodStato.FuoriAssortim Then

						'Aggiornamento codice stato Modificato
						If NuovoArt.DescrBreve <> VecchioArt.DescrBreve OrElse NuovoArt.IDAliquotaIVA <> VecchioArt.IDAliquotaIVA OrElse NuovoArt.IDRepartoCassa <> VecchioArt.IDRepartoCassa Then

							' Only changes to fields sent to the tills (short description, VAT,
							' department) mark the article Modificato. Articles that are Esaurito
							' or FuoriAssortim keep their status, and their label flags are not
							' touched.
							_Articoli.SetArtStatus(NuovoArt.ID, Base.Enumerati.Articolo_CodStato.Modificato, False)

						End If

						'Aggiornamento flag stampa etichetta
						If NuovoArt.DataUltimaVenditaCasse >= _dtaSbarramentoEtichette Then

							' Labels are flagged only for articles sold since
							' _dtaSbarramentoEtichette. Text changes and unit or quantity changes
							' are passed as two separate flags.
							If NuovoArt.DescrEtichettaRiga1 <> VecchioArt.DescrEtichettaRiga1 OrElse NuovoArt.DescrEtichettaRiga2 <> VecchioArt.DescrEtichettaRiga2 OrElse NuovoArt.IDUnitaMisuraConf <> VecchioArt.IDUnitaMisuraConf OrElse NuovoArt.QtaConf <> VecchioArt.QtaConf Then

								'Aggiorno il flag StampaEtichetta
								_ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(NuovoArt.ID, 0, _
									False, False, _
									NuovoArt.DescrEtichettaRiga1 <> VecchioArt.DescrEtichettaRiga1 OrElse NuovoArt.DescrEtichettaRiga2 <> VecchioArt.DescrEtichettaRiga2, _
									NuovoArt.IDUnitaMisuraConf <> VecchioArt.IDUnitaMisuraConf OrElse NuovoArt.QtaConf <> VecchioArt.QtaConf, _
									False, False, False, Nothing, False)

							End If

						End If

					End If

				End If


				'Info bilancia
				ReDim arrInfoBilancia(4)

				' Fields 14-18 fill the five scale description lines; ReDim arrInfoBilancia(4)
				' gives indexes 0 to 4.
				arrInfoBilancia(0) = arrRecord(14).Trim
				arrInfoBilancia(1) = arrRecord(15).Trim
				arrInfoBilancia(2) = arrRecord(16).Trim
				arrInfoBilancia(3) = arrRecord(17).Trim
				arrInfoBilancia(4) = arrRecord(18).Trim

				' An empty or non-numeric shelf-life field is stored as 0 days rather than failing
				' the record.
				If Short.TryParse(arrRecord(21).Trim, NumberStyles.Any, CultureInfo.InvariantCulture, shrGGConserv) Then

				Else

					shrGGConserv = 0

				End If

				' Likewise, an unparsable tare falls back to 0.
				If Decimal.TryParse(arrRecord(22).Trim, NumberStyles.Any, CultureInfo.InvariantCulture, decTara) Then

				Else

					decTara = 0

				End If

				'Aggiungo/aggiorno le info di bilancia
				Elrilin_AddInfoBilancia(NuovoArt.ID, arrInfoBilancia, shrGGConserv, decTara)


				'Articolo fornitore

				intIDArtForn = _ArticoliForn.GetItemID(_intIDFornCeDi, arrRecord(3).Trim)

				' A supplier code without a supplier article gets one linked to the article
				' processed above.
				If intIDArtForn = -1 Then

					'Nuovo articolo fornitore

					NuovoArtForn.SetDefault()

					NuovoArtForn.IDFornitore = _intIDFornCeDi
					NuovoArtForn.CodArtForn = arrRecord(3).Trim
					NuovoArtForn.IDArt = NuovoArt.ID

					_ArticoliForn.AddItem(NuovoArtForn)

					' The new supplier article's ID is read back after AddItem so the orderability
					' call below can use it.
					intIDArtForn = NuovoArtForn.ID

				Else

					'Articolo fornitore esistente

				End If

				'Info ordinabilità articolo fornitore

				If _ArticoliFornPV.SetInfoOrdinabilità(intIDArtForn, _PuntoVendita.ID, True, New Date(1900, 1, 1)) Then

				Else

					'Non è stato ancora creato un record dell'articolo per il punto vendita, nel caso di nuovo articolo
					'non dovrebbero esservi record nella tabella ArticoliFornPV, in quanto, dovrebbe essere stato svuotato
					'all'inizio

				End If

			Loop

		End Using

		'Backup file
		Dim SevenZipCompress As New Sydadex.Shared.SevenZipCompress()

		' Runs after the Using block has closed the reader, so the file is no longer held open
		' when it is backed up.
		SevenZipCompress.BackupFile(strFlussi(0), True)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, "Fine importazione flusso ASSORT_NEG", Nothing, Nothing)

	End Sub

	''' <summary>
	''' Creates or updates the scale code for an article and its cash barcode, copying label text,
	''' tare and shelf life from _dtInfoBilancia. It marks the article Modificato when the scale
	''' code is new or relevant data changed.
	''' </summary>
	Private Sub Elrilin_CreaCodiceBilancia(ByVal IDArt As Integer, ByVal IDArtCodCassa As Integer, ByVal Codice As String, ByVal CodTipo As Sydadex.Base.Enumerati.ArtCodiceBilancia_Tipo)

		Dim NewArtCodBil, OldArtCodBil As ArtCodiciBilancia.ArtCodiceBilancia

		NewArtCodBil = Nothing

		NewArtCodBil.SetDefault()

		NewArtCodBil.Codice = Codice
		Dim IDBancoBilancia As Integer

		' The scale counter comes from the cash department of the article.
		IDBancoBilancia = _RepartiCassa.GetItemIDBancoBilancia(_Articoli.GetItemIDRepartoCassa(IDArt))

		' -1 means the department has no counter; the counter looked up with code 0 is used
		' instead.
		If IDBancoBilancia = -1 Then

			NewArtCodBil.IDBancoBilancia = _BanchiBilancia.GetItemID(0, False)

		Else

			NewArtCodBil.IDBancoBilancia = IDBancoBilancia

		End If

		' A scale code is identified by the pair of code and counter, so the same code on another
		' counter is a separate record.
		NewArtCodBil.ID = _ArtCodiciBilancia.GetItemID(NewArtCodBil.Codice, NewArtCodBil.IDBancoBilancia)

		If NewArtCodBil.ID <> -1 Then

			NewArtCodBil = _ArtCodiciBilancia.GetItem(NewArtCodBil.ID)

		End If

		' Baseline for the change check in the existing-code branch.
		OldArtCodBil = NewArtCodBil

		NewArtCodBil.IDArt = IDArt
		NewArtCodBil.IDArtCodCassa = IDArtCodCassa
		NewArtCodBil.Tipo = CodTipo

		Dim dataRow As DataRow

		' Rows.Find needs a primary key on _dtInfoBilancia keyed by article ID. With no row, the
		' label fields keep their default or stored values.
		dataRow = _dtInfoBilancia.Rows.Find(IDArt)

		If dataRow IsNot Nothing Then

			NewArtCodBil.Etichetta1 = dataRow("Descr1").ToString()
			NewArtCodBil.Etichetta2 = dataRow("Descr2").ToString()
			NewArtCodBil.Etichetta3 = dataRow("Descr3").ToString()
			NewArtCodBil.Etichetta4 = dataRow("Descr4").ToString()
			NewArtCodBil.Etichetta5 = dataRow("Descr5").ToString()
			NewArtCodBil.Tara = CDec(dataRow("Tara"))
			NewArtCodBil.GGConservazione = CShort(dataRow("GGConserv"))

		End If

		If NewArtCodBil.ID = -1 Then

			'Nuovo codice bilancia

			NewArtCodBil.Stato = Base.Enumerati.ArtCodiceBilancia_Stato.Nuovo

			_ArtCodiciBilancia.AddItem(NewArtCodBil)

			_Articoli.SetArtStatus(IDArt, Base.Enumerati.Articolo_CodStato.Modificato, True)

		Else

			'Codice bilancia esistente

			If NewArtCodBil.IDArt <> OldArtCodBil.IDArt OrElse NewArtCodBil.Etichetta1 <> OldArtCodBil.Etichetta1 _
			OrElse NewArtCodBil.Etichetta2 <> OldArtCodBil.Etichetta2 OrElse NewArtCodBil.Etichetta3 <> OldArtCodBil.Etichetta3 _
			OrElse NewArtCodBil.Etichetta4 <> OldArtCodBil.Etichetta4 OrElse NewArtCodBil.Etichetta5 <> OldArtCodBil.Etichetta5 _
			OrElse NewArtCodBil.Tara <> OldArtCodBil.Tara OrElse NewArtCodBil.GGConservazione <> OldArtCodBil.GGConservazione Then

				' Only the article, the label lines, tare and shelf life count as changes; a
				' different Tipo or IDArtCodCassa is saved below without setting Modificato.
				NewArtCodBil.Stato = Base.Enumerati.ArtCodiceBilancia_Stato.Modificato

				_Articoli.SetArtStatus(IDArt, Base.Enumerati.Articolo_CodStato.Modificato, True)

			End If

			' Existing codes are always written back, even when nothing relevant changed.
			_ArtCodiciBilancia.UpdItem(NewArtCodBil)

		End If

	End Sub

	''' <summary>
	''' Imports cash barcodes (field 2) and links them to the article of the supplier code in field
	''' 1. Weighed-product barcodes are shortened, and these may also get a scale code.
	''' </summary>
	Private Sub Elrilin_CodiciCassa(ByVal DataFlusso As String)

		Dim strFlussi() As String = Nothing

		'File esportazione assortimento
		strFlussi = IO.Directory.GetFiles(_PathFileFlussi, String.Format("ART_EAN_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

		If strFlussi Is Nothing OrElse strFlussi.Length = 0 Then Exit Sub

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, "Inizio importazione flusso ART_EAN", Nothing, Nothing)

		Dim strRecord, arrRecord() As String
		Dim NuovoArtCodCass, VecchioArtCodCass As Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa

		NuovoArtCodCass = Nothing

		Log.WriteLog(Log.LevelType.Detail, Log.LoggerType.Sistema, "Importazione flusso: " & strFlussi(0), Nothing, Nothing)

		Dim FoundEanConversion As Boolean
		Dim intIDArt As Integer

		' True enables encoding detection from a byte order mark.
		Using SRFlusso As New StreamReader(strFlussi(0), True)

			Do Until SRFlusso.EndOfStream

				strRecord = SRFlusso.ReadLine

				Log.WriteLog(Log.LevelType.Detail, Log.LoggerType.Sistema, "Record: " & strRecord, Nothing, Nothing)

				arrRecord = strRecord.Split(";"c)

				FoundEanConversion = False

				NuovoArtCodCass.SetDefault()

				NuovoArtCodCass.Codice = arrRecord(2).Trim

				'Correzione cod.EAN errati per prodotti a peso provenienti dai flussi
				If NuovoArtCodCass.Codice.StartsWith("2") Then

					' A 13-digit code starting with 2 whose characters 7-11 are all zeros is cut
					' to its first 7 characters. For example, 2001234000007 becomes 2001234.
					If NuovoArtCodCass.Codice.Length.Equals(13) AndAlso NuovoArtCodCass.Codice.Substring(7, 5).Equals("00000") Then

						NuovoArtCodCass.Codice = NuovoArtCodCass.Codice.Substring(0, 7)

						'200 è il corrispettivo cod iniziale per i prodotti da bilancia senza prezzo, 201 è per i prodotti da bilancia con prezzo, 203 = scontrini negativi (es 20300009).
						If NuovoArtCodCass.Codice.StartsWith("20") Then

							' Only shortened codes starting with 20 get a scale code; for example,
							' a shortened 2101234 is stored but gets none.
							FoundEanConversion = True

						End If

					End If

				End If

				NuovoArtCodCass.ID = _ArtCodiciCassa.GetItemID(NuovoArtCodCass.Codice)

				If NuovoArtCodCass.ID <> -1 Then

					NuovoArtCodCass = _ArtCodiciCassa.GetItem(NuovoArtCodCass.ID)

				End If

				VecchioArtCodCass = NuovoArtCodCass

				' Resolved before the checks below, which compare it with the article already
				' owning the barcode.
				intIDArt = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, arrRecord(1).Trim)

				'PER GESTIRE IL DATO SPORCO DEL CODICE
				'E' UN CODICE FORNITORE E NON ANCORA UN CODICE CASSA LO SPOSTO E OVVERO SPOSTO L'INTERO ARTICOLO
				If NuovoArtCodCass.ID <> -1 AndAlso NuovoArtCodCass.CodTipo = Base.Enumerati.ArtCodiceCassa_Tipo.CodiceCassa AndAlso NuovoArtCodCass.IDArt <> intIDArt Then

					' The barcode already belongs, as a cash code, to a different article. That
					' article absorbs the one from the flow, and the rest of the record is
					' skipped. A failed merge is logged and the record is still skipped.
					Try

						_Articoli.UnisciArticolo(intIDArt, NuovoArtCodCass.IDArt, False, False)

					Catch ex As Exception

						Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, String.Format("Errore unione articoli ID Sorg '{0}' ID Dest '{1}'", intIDArt, NuovoArtCodCass.IDArt), Nothing, Nothing)
						Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.Exception, Nothing, ex, Nothing)

					End Try

					Continue Do

				End If

				NuovoArtCodCass.IDArt = intIDArt
				' The barcode type is derived from the code itself, after any shortening.
				NuovoArtCodCass.CodTipo = _ArtCodiciCassa.GetTipoArtCodiceCassa(NuovoArtCodCass.Codice)

				If NuovoArtCodCass.ID = -1 Then

					'Nuovo codice cassa

					NuovoArtCodCass.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Nuovo

					_ArtCodiciCassa.AddItem(NuovoArtCodCass)

					' A new barcode marks its article Modificato.
					_Articoli.SetArtStatus(NuovoArtCodCass.IDArt, Base.Enumerati.Articolo_CodStato.Modificato, True)

				Else

					'Codice cassa esistente

					If NuovoArtCodCass.IDArt <> VecchioArtCodCass.IDArt Then

						' Because of the merge branch above, this reassignment is reached only by
						' existing codes that are not of type CodiceCassa.
						NuovoArtCodCass.CodStato = Base.Enumerati.ArtCodiceCassa_Stato.Modificato

						_Articoli.SetArtStatus(NuovoArtCodCass.IDArt, Base.Enumerati.Articolo_CodStato.Modificato, True)

					End If

					_ArtCodiciCassa.UpdItem(NuovoArtCodCass)

				End If

				If FoundEanConversion Then

					If _Articoli.GetItem(intIDArt).CodTipoVendArt = Base.Enumerati.Articolo_TipoVend.VenditaPezzo Then

						' Characters 2-5 of the shortened code form the scale code; for example,
						' 2001234 gives 0123. Articles sold by piece get type Calcolo, others
						' Fisso.
						Elrilin_CreaCodiceBilancia(NuovoArtCodCass.IDArt, NuovoArtCodCass.ID, NuovoArtCodCass.Codice.Substring(2, 4), Base.Enumerati.ArtCodiceBilancia_Tipo.Calcolo)

					Else

						Elrilin_CreaCodiceBilancia(NuovoArtCodCass.IDArt, NuovoArtCodCass.ID, NuovoArtCodCass.Codice.Substring(2, 4), Base.Enumerati.ArtCodiceBilancia_Tipo.Fisso)

					End If

				End If

			Loop

		End Using

		'Backup file
		Dim SevenZipCompress As New Sydadex.Shared.SevenZipCompress()

		SevenZipCompress.BackupFile(strFlussi(0), True)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, "Fine importazione flusso ART_EAN", Nothing, Nothing)

	End Sub

	''' <summary>
	''' Records selling prices from the price file. Every row goes into the price history, and rows
	''' already in effect also update the current cluster price and the label flags.
	''' </summary>
	Private Sub Elrilin_PrezziVendita(ByVal DataFlusso As String)

		Dim strFlussi() As String = Nothing

		'File esportazione assortimento
		strFlussi = IO.Directory.GetFiles(_PathFileFlussi, String.Format("PREZZI_NEG_{0}_{1}.txt", _PuntoVendita.Codice, DataFlusso), SearchOption.TopDirectoryOnly)

		If strFlussi Is Nothing OrElse strFlussi.Length = 0 Then Exit Sub

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, "Inizio importazione flusso PREZZI_NEG", Nothing, Nothing)

		Dim strRecord, arrRecord() As String
		Dim NuovoStPrezzoVend As Anag.Articoli.ArtStoricoPrezziVend.ArtStoricoPrezzoVend
		Dim NuovoPrezzoVend As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster
		Dim RiduttoPrezzoVend As Boolean
		Dim AumentatoPrezzoVend As Boolean
		' Dates and prices in this flow use Italian conventions, including Italian abbreviated
		' month names and a comma decimal.
		Dim culIT As New CultureInfo("it-IT")

		NuovoStPrezzoVend = Nothing
		NuovoPrezzoVend = Nothing

		Log.WriteLog(Log.LevelType.Detail, Log.LoggerType.Sistema, "Importazione flusso: " & strFlussi(0), Nothing, Nothing)

		Using SRFlusso As New StreamReader(strFlussi(0), True)
			Do Until SRFlusso.EndOfStream
				strRecord = SRFlusso.ReadLine

				Log.WriteLog(Log.LevelType.Detail, Log.LoggerType.Sistema, "Record: " & strRecord, Nothing, Nothing)

				arrRecord = strRecord.Split(";"c)

				' Prices apply to the price cluster of the current store, not to the store itself.
				NuovoStPrezzoVend.IDClusterPrezzi = _PuntoVendita.IDClusterPrezzi

				NuovoStPrezzoVend.IDArt = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, arrRecord(1).Trim)
				' The date field has the form day-month-year, with a two-digit day and year and an
				' Italian month abbreviation, and is parsed exactly.
				NuovoStPrezzoVend.Data = Date.ParseExact(arrRecord(2).Trim, "dd-MMM-yy", culIT)

				NuovoStPrezzoVend.CodCausale = Anag.Articoli.ArtStoricoPrezziVend.Causale.PromoOfferman

				' With the Italian culture, "1,99" parses to 1.99.
				NuovoStPrezzoVend.PrezzoVendIvato = Decimal.Parse(arrRecord(4).Trim, NumberStyles.Any, culIT)

				NuovoStPrezzoVend.PrezzoVendIvato2 = 0
				NuovoStPrezzoVend.PrezzoVendIvato3 = 0
				NuovoStPrezzoVend.PrezzoVendIvato4 = 0
				NuovoStPrezzoVend.PrezzoVendIvato5 = 0

				' History is written for every row, including future-dated rows and rows whose
				' price equals the current one.
				_ArtStoricoPrezziVend.AddItem(NuovoStPrezzoVend)

				'Aggiornamento nomenclatura prezzi promo
				If NuovoStPrezzoVend.Data <= Now.Date Then

					'Aggiorna il prezzo di vendita
					NuovoPrezzoVend.IDArt = NuovoStPrezzoVend.IDArt
					NuovoPrezzoVend.IDClusterPrezzi = NuovoStPrezzoVend.IDClusterPrezzi

					NuovoPrezzoVend = _ArtPrezziVendCluster.GetItem(NuovoPrezzoVend.IDArt, NuovoPrezzoVend.IDClusterPrezzi)

					' Both flags false means the price is unchanged, and the record ends here
					' without touching the article.
					RiduttoPrezzoVend = NuovoPrezzoVend.PrezzoVendIvato > NuovoStPrezzoVend.PrezzoVendIvato
					AumentatoPrezzoVend = NuovoPrezzoVend.PrezzoVendIvato < NuovoStPrezzoVend.PrezzoVendIvato

					If Not RiduttoPrezzoVend AndAlso Not AumentatoPrezzoVend Then

						Continue Do

					End If

					NuovoPrezzoVend.PrezzoVendIvato = NuovoStPrezzoVend.PrezzoVendIvato
					' The net price is derived from the gross price using the VAT rate of the
					' cluster price record, rounded to 2 decimals.
					NuovoPrezzoVend.PrezzoVend = MathFunctions.MenoIVA(NuovoStPrezzoVend.PrezzoVendIvato, NuovoPrezzoVend.AliquotaIVA, 2)

					' The updated current price is saved with AddItem.
					_ArtPrezziVendCluster.AddItem(NuovoPrezzoVend)

					_Articoli.SetArtStatus(NuovoPrezzoVend.IDArt, Base.Enumerati.Articolo_CodStato.Modificato, True)

					' Shelf labels are flagged only for articles sold since
					' _dtaSbarramentoEtichette, with flags telling whether the price went down or
					' up.
					If _Articoli.GetDataUltimaVenditaCasse(NuovoStPrezzoVend.IDArt) >= _dtaSbarramentoEtichette Then

						'Aggiorno il flag StampaEtichetta
						_ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(NuovoPrezzoVend.IDArt, 0, False, False, False, False, RiduttoPrezzoVend, AumentatoPrezzoVend, False, Nothing, False)

					End If

				End If

			Loop
		End Using

		'Backup file
		Dim SevenZipCompress As New Sydadex.Shared.SevenZipCompress()

		' The file is backed up only after every line has been processed without an exception.
		SevenZipCompress.BackupFile(strFlussi(0), True)

		Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Sistema, "Fine importazione flusso PREZZI_NEG", Nothing, Nothing)

	End Sub

End Class
