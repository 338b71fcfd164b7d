Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.Offerte
Imports Sydadex.Shared
Imports Microsoft.VisualBasic.FileIO

Partial Public Class ImportFlussiCeDi

	'=================================================================
	'
	'RENVIVO
	'
	'=================================================================

	Private Sub Renvivo_PLUBilancia(ByVal DataFlusso As String)

		Dim strFileNamePath As String = Path.Combine(Me._PathFileFlussi, String.Format("P{0}.txt", DataFlusso))

		If File.Exists(strFileNamePath) Then

			'Controllo che l'import sia abilitato, altrimenti elimino il file
			If Not Me._PLUBilImportEnabled Then
				' When the import is disabled, the file is deleted rather than archived, so it is
				' not read again.
				File.Delete(strFileNamePath)
				Exit Sub
			End If

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Inizio importazione flusso 'P'")

			'Setto il codice cassa prefix di default se non impostato
			If String.IsNullOrEmpty(Me._PLUBilCodCassaPrefix) Then Me._PLUBilCodCassaPrefix = "20"

			Dim curLine As String
			Dim intIDArt As Integer
			Dim curCodBilancia As String
			Dim sngCodBanco As Byte
			Dim intIxBanco As Integer
			Dim curArticolo As Anag.Articoli.Articoli.Articolo = New Anag.Articoli.Articoli.Articolo
			Dim curArtCodiciBilancia As Anag.Articoli.ArtCodiciBilancia.ArtCodiceBilancia = New Anag.Articoli.ArtCodiciBilancia.ArtCodiceBilancia
			Dim curArtCodiciCassa As Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa = New Anag.Articoli.ArtCodiciCassa.ArtCodiceCassa

			'Apro il file con StreamReader per poterlo leggere
			Using objSR As StreamReader = New StreamReader(strFileNamePath, System.Text.Encoding.Default)

				Do

					'Leggo la linea corrente
					curLine = objSR.ReadLine()

					'Verifico se EOF
					If curLine Is Nothing Then Exit Do

					' Columns: code 0-8, bank 14-15, PLU 16-18. Lines whose trimmed length is
					' under 19 are skipped.
					If (curLine.Trim().Length >= 19) Then

						Log.WriteLog(Log.LevelType.Verbose, Log.LoggerType.All, String.Concat("Record: ", curLine))

						'Recupero l'articolo
						'---------------------
						curCodBilancia = curLine.Substring(0, 9).TrimStart("0"c).Trim()
						intIDArt = Me._ArticoliForn.GetItemIDArt(Me._intIDFornCeDi, curCodBilancia)
						curArticolo.ID = intIDArt
						curArticolo = Me._Articoli.GetItem(curArticolo.ID)

						'Recupero il banco bilancia
						'--------------------------
						sngCodBanco = Byte.Parse(curLine.Substring(14, 2).Trim())

						' The bank at columns 14-15 was parsed with Byte.Parse. A non-numeric
						' value throws and ends the import before the file is archived.
						If Me._PLUBilBanchi IsNot Nothing AndAlso Me._PLUBilBanchi.Length > 0 Then

							' The match uses the parsed number, so "05" in the file matches a
							' configured "5", not "05".
							intIxBanco = Array.IndexOf(Me._PLUBilBanchi, sngCodBanco.ToString())

						Else

							intIxBanco = -1

						End If

						' With a bank list configured, records of unlisted banks are skipped. With
						' no list, every bank is taken without conversion.
						If Me._PLUBilBanchi IsNot Nothing AndAlso Me._PLUBilBanchi.Length <> 0 Then
							If intIxBanco = -1 Then Continue Do
						End If

						'Setto lo stato di default (OK)
						curArtCodiciBilancia.SetDefault()

						'Eventuale Conversione Banco
						If intIxBanco <> -1 Then

							' _PLUBilBanchiConv is read at the same index as _PLUBilBanchi, so it
							' needs at least as many entries, each parsable as a Byte.
							sngCodBanco = Byte.Parse(Me._PLUBilBanchiConv(intIxBanco)) 'Conversione

						End If

						'Recupero il PLU
						'---------------
						curArtCodiciBilancia.Codice = curLine.Substring(16, 3).Trim().PadLeft(Me._PLUBilLenght, "0"c)

						' Example: PLU "42" with _PLUBilLenght 5 gives "00042". With the bank
						' added and bank 7 it becomes "700042". The bank used is the converted
						' one.
						If Me._PLUBilAddCodBanco Then

							'Aggiungo il cod banco
							curArtCodiciBilancia.Codice = String.Concat(sngCodBanco, curArtCodiciBilancia.Codice)

						End If

						'Recupero il banco bilancia dal codice
						curArtCodiciBilancia.IDBancoBilancia = Me._BanchiBilancia.GetItemID(sngCodBanco, True)

						'Recupero il Codice bilancia presente sul DB come doppione
						curArtCodiciBilancia.ID = Me._ArtCodiciBilancia.GetItemID(curArtCodiciBilancia.Codice, curArtCodiciBilancia.IDBancoBilancia)
						' The lookup is by code and bank, so one PLU on two banks is two records.
						' A found record replaces the working object and brings its stored
						' till-code link with it.
						If curArtCodiciBilancia.ID <> -1 Then curArtCodiciBilancia = Me._ArtCodiciBilancia.GetItem(curArtCodiciBilancia.ID)

						'Verifico se il PLU è nullo
						If (curArtCodiciBilancia.ID = -1) Then

							' A new PLU is DaInserire, and a PLU now pointing to another article
							' is DaModificare. In both cases the article is flagged so it is sent
							' again.
							curArtCodiciBilancia.Stato = Enumerati.ArtCodiceBilancia_Stato.DaInserire

							Me._Articoli.SetArtStatus(curArticolo.ID, Enumerati.Articolo_CodStato.DaInserire, False)

						ElseIf curArtCodiciBilancia.IDArt <> curArticolo.ID Then

							'Verifico se il Prodotto ID è cambiato
							curArtCodiciBilancia.Stato = Enumerati.ArtCodiceBilancia_Stato.DaModificare

							Me._Articoli.SetArtStatus(curArticolo.ID, Enumerati.Articolo_CodStato.DaInserire, False)

						End If

						'Setto l'id del prodotto
						curArtCodiciBilancia.IDArt = curArticolo.ID

						'Setto anche il tipo di codice bilancia in conformità col tipo vendita dell'articolo
						curArtCodiciBilancia.Tipo = If(curArticolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.APesoFisso,
																					 Enumerati.ArtCodiceBilancia_Tipo.Preconfezionato,
																					 Enumerati.ArtCodiceBilancia_Tipo.DaBilancia)

						'Verifico se esiste il codice cassa
						If curArtCodiciBilancia.IDArtCodCassa = -1 Then

							' The till code is the prefix plus bank and PLU, left-padded with
							' zeros to 7 minus the prefix length. Example: prefix "20", bank 7,
							' PLU "042" without the bank gives "7042", padded to "07042", so
							' "2007042". PadLeft never truncates, so a longer bank and PLU gives
							' more than seven digits, and a prefix over seven characters makes
							' PadLeft throw.
							curArtCodiciCassa.SetDefault()

							'Compongo il codcassa 
							curArtCodiciCassa.Codice = String.Concat(Me._PLUBilCodCassaPrefix, If(Me._PLUBilAddCodBanco, curArtCodiciBilancia.Codice, String.Concat(sngCodBanco, curArtCodiciBilancia.Codice)).PadLeft(7 - Me._PLUBilCodCassaPrefix.Length, "0"c))

							' A till code that already exists with this value is neither changed
							' nor linked here. Only a new one is added and linked.
							curArtCodiciCassa.ID = Me._ArtCodiciCassa.GetItemID(curArtCodiciCassa.Codice)

							If curArtCodiciCassa.ID = -1 Then

								curArtCodiciCassa.IDArt = curArtCodiciBilancia.IDArt
								curArtCodiciCassa.CodTipo = Enumerati.ArtCodiceCassa_Tipo.CodiceRidotto
								curArtCodiciCassa.CodStato = Enumerati.ArtCodiceCassa_Stato.DaInserire
								Me._ArtCodiciCassa.AddItem(curArtCodiciCassa)

								curArtCodiciBilancia.IDArtCodCassa = curArtCodiciCassa.ID

								' A PLU otherwise unchanged becomes DaModificare so that the new
								' till link is sent.
								If curArtCodiciBilancia.Stato = Enumerati.ArtCodiceBilancia_Stato.OK Then

									curArtCodiciBilancia.Stato = Enumerati.ArtCodiceBilancia_Stato.DaModificare

									Me._Articoli.SetArtStatus(curArticolo.ID, Enumerati.Articolo_CodStato.DaInserire, False)

								End If 'Setto lo stato a DaModificare in quanto nuovo codice cassa aggiunto

							End If

						Else

							'Se presente recupero il codice cassa esistente e verifico se è cambiato il collegato ArtID (POSSO CORREGGERE E/O ELIMINARE E RICREARE SENZA PROBLEMI EV.DUPLICATI)
							If curArtCodiciBilancia.IDArtCodCassa <> -1 Then

								curArtCodiciCassa = Me._ArtCodiciCassa.GetItem(curArtCodiciBilancia.IDArtCodCassa)

								' The linked till code follows the PLU when the PLU has moved to
								' another article.
								If (curArtCodiciCassa.ID <> -1) AndAlso (curArtCodiciCassa.IDArt <> curArtCodiciBilancia.IDArt) Then

									'Aggiorno ArtID
									curArtCodiciCassa.IDArt = curArtCodiciBilancia.IDArt
									Me._ArtCodiciCassa.UpdItem(curArtCodiciCassa)

								End If 'Aggiorno codice cassa - ArtID in quanto differente dall'ArtID del codice bilancia

							End If

						End If 'Verifico se esiste il codice cassa collegato al P.L.U.

						'Aggiorno o aggiungo il codice bilancia
						If curArtCodiciBilancia.ID = -1 Then
							Me._ArtCodiciBilancia.AddItem(curArtCodiciBilancia)
						Else
							Me._ArtCodiciBilancia.UpdItem(curArtCodiciBilancia)
						End If 'Aggiorno o aggiungo il codice bilancia

					End If '(curLine.Length >= 19)

				Loop

			End Using

			Dim objSevenZipCompress As New SevenZipCompress
			' The file is archived only after it has been read completely.
			objSevenZipCompress.BackupFile(strFileNamePath, True)

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Fine importazione flusso 'P'")

		End If 'File.Exists(strFileNamePath)

	End Sub

	Private Sub Renvivo_IngredientiPLUBilancia(ByVal DataFlusso As String)

		Dim strFileNamePath As String = Path.Combine(Me._PathFileFlussi, String.Format("I{0}.txt", DataFlusso))

		If File.Exists(strFileNamePath) Then

			'Controllo che l'import sia abilitato, altrimenti elimino il file
			If Not Me._PLUBilIngredientiImportEnabled Then
				File.Delete(strFileNamePath)
				Exit Sub
			End If

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Inizio importazione flusso 'I'")

			Dim curLine As String
			Dim stcLastCodBilancia As String = Nothing
			Dim intIDArtFor As Integer
			Dim intIxIngrediente As Integer
			Dim curCodBilancia As String
			Dim arrIngredienti() As String = Nothing
			Dim curArtCodiciBilancia As Anag.Articoli.ArtCodiciBilancia.ArtCodiceBilancia = New Anag.Articoli.ArtCodiciBilancia.ArtCodiceBilancia

			'Apro il file con StreamReader per poterlo leggere
			Using objSR As StreamReader = New StreamReader(strFileNamePath, System.Text.Encoding.Default)

				Do

					'Leggo la linea corrente
					curLine = objSR.ReadLine()

					'Verifico se EOF
					' At the end of the file a line without a code makes the change of code below
					' write the last code's lines; the next read ends the loop.
					If curLine Is Nothing AndAlso String.IsNullOrEmpty(stcLastCodBilancia) Then Exit Do
					If curLine Is Nothing Then curLine = Space(9) & New String("-"c, 15)

					'Verifico se la lunghezza della linea corrente è >= 15 (9 + 1 + 5 min info a seguire)
					If (curLine.Trim().Length > 14) Then

						'Aggiungo spazi per una lughezza linea di 64
						curLine = curLine.PadRight(64)

						'Recupero l'articolo
						'----------------------
						curCodBilancia = curLine.Substring(0, 9).TrimStart("0"c).Trim()

						' The collected lines of the previous code are written when the code
						' changes, and for the last code at the end of the file.
						If String.IsNullOrEmpty(stcLastCodBilancia) Then

							stcLastCodBilancia = curCodBilancia

							intIxIngrediente = 0
							arrIngredienti = {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
																String.Empty, String.Empty, String.Empty, String.Empty}

						ElseIf stcLastCodBilancia <> curCodBilancia Then

							'Recupero l'articolo
							'----------------------------
							intIDArtFor = Me._ArticoliForn.GetItemIDArt(Me._intIDFornCeDi, stcLastCodBilancia)

							'Recupero il codice bilancia dell'articolo
							''------------------------------------------
							For Each intIDArtCodBil As Integer In Me._ArtCodiciBilancia.GetItemIDs(String.Concat("IDart", " = ", intIDArtFor), Nothing, 0)

								' Every scale code of the article gets the same nine texts. Unused
								' slots write empty strings, clearing earlier text.
								curArtCodiciBilancia = Me._ArtCodiciBilancia.GetItem(intIDArtCodBil)

								curArtCodiciBilancia.Etichetta2 = arrIngredienti(0)
								curArtCodiciBilancia.Etichetta3 = arrIngredienti(1)
								curArtCodiciBilancia.Etichetta4 = arrIngredienti(2)
								curArtCodiciBilancia.Etichetta5 = arrIngredienti(3)
								curArtCodiciBilancia.Etichetta6 = arrIngredienti(4)
								curArtCodiciBilancia.Etichetta7 = arrIngredienti(5)
								curArtCodiciBilancia.Etichetta8 = arrIngredienti(6)
								curArtCodiciBilancia.Etichetta9 = arrIngredienti(7)
								curArtCodiciBilancia.Etichetta10 = arrIngredienti(8)

								Me._ArtCodiciBilancia.UpdItem(curArtCodiciBilancia)

							Next

							stcLastCodBilancia = curCodBilancia

							intIxIngrediente = 0
							arrIngredienti = {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
																String.Empty, String.Empty, String.Empty, String.Empty}

						End If 'Verifico se è cambiato il codice bilancia

						' Consecutive lines with the same code fill up to nine slots. A tenth line
						' for one code throws IndexOutOfRangeException. Lines are padded to 64
						' beforehand, so Substring(14, 50) never fails on short lines.
						arrIngredienti(intIxIngrediente) = curLine.Substring(14, 50).Trim()

						intIxIngrediente += 1

					End If '(curLine.Length > 14)

				Loop

			End Using

			Dim objSevenZipCompress As New SevenZipCompress
			objSevenZipCompress.BackupFile(strFileNamePath, True)

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Fine importazione flusso 'I'")

		End If 'File.Exists(strFileNamePath)

	End Sub

	''' <summary>
	''' An existing row is found by article, cluster, type and both validity dates. If found, it is
	''' loaded and only Prezzo changes, so a repeated line updates rather than duplicates.
	''' </summary>
	Private Sub Renvivo_SaveArtFornPrezzoListino(ByVal ArtFornPrzListino As ArtFornPrezziListino.ArtFornPrezzoListino, ByVal PrezzoCessione As Decimal)

		If ArtFornPrzListino.ID = -1 Then

			'Recupero l'ID del prezzo listino
			ArtFornPrzListino.ID = Me._ArtFornPrezziListino.GetItemID(ArtFornPrzListino.IDArtForn,
																															 ArtFornPrzListino.IDClusterPrezzi,
																															 ArtFornPrzListino.Tipo,
																															 ArtFornPrzListino.DataInizioValidita,
																															 ArtFornPrzListino.DataFineValidita)

			'Verifico se il prezzo listino è già presente e lo carico
			If ArtFornPrzListino.ID <> -1 Then ArtFornPrzListino = Me._ArtFornPrezziListino.GetItem(ArtFornPrzListino.ID)

		End If

		'Assegno il prezzo di cessione
		ArtFornPrzListino.Prezzo = PrezzoCessione

		If ArtFornPrzListino.ID = -1 Then

			'Inserisco il nuovo prezzo listino
			Call Me._ArtFornPrezziListino.AddItem(ArtFornPrzListino)

		Else

			'Aggiorno il prezzo listino attuale
			Call Me._ArtFornPrezziListino.UpdItem(ArtFornPrzListino)

		End If

	End Sub

	Private Sub Renvivo_Prezzi(ByVal DataFlusso As String, ByVal IDClusterPrezzi As Integer)

		Dim strFileNamePath As String = Path.Combine(Me._PathFileFlussi, String.Format("X{0}.txt", DataFlusso))

		If File.Exists(strFileNamePath) Then

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Inizio importazione flusso 'X'")

			Dim curLine As String
			Dim curArtFornPrzListino As ArtFornPrezziListino.ArtFornPrezzoListino = New ArtFornPrezziListino.ArtFornPrezzoListino
			Dim curArtPrzVendCluster As ArtPrezziVendCluster.ArtPrezzoVendCluster = New ArtPrezziVendCluster.ArtPrezzoVendCluster
			Dim curOldArtFornPrzListino As ArtFornPrezziListino.ArtFornPrezzoListino = New ArtFornPrezziListino.ArtFornPrezzoListino
			Dim strCodCodBilancia As String
			Dim dtDataPrezzo As Date
			Dim curPrezzoCessione As Decimal
			Dim curPrezzoSRP As Decimal

			'Apro il file con StreamReader per poterlo leggere
			Using objSR As StreamReader = New StreamReader(strFileNamePath, System.Text.Encoding.Default)

				Do

					'Leggo la linea corrente
					curLine = objSR.ReadLine()

					'Verifico se EOF
					If curLine Is Nothing Then Exit Do

					'Verifico se la lunghezza della linea corrente è >= 73
					If (curLine.Trim().Length >= 73) Then

						' Columns: code 0-8, date 9-16, list price 17-29, offer price 30-42, SRP
						' 43-55, type 69-70.
						Log.WriteLog(Log.LevelType.Verbose, Log.LoggerType.All, String.Concat("Record: ", curLine))

						'Recupero il prezzo listino dell'articolo
						'------------------------------------------
						strCodCodBilancia = curLine.Substring(0, 9).TrimStart("0"c).Trim()
						' ParseExact throws on an invalid date, which ends the import before
						' archiving.
						dtDataPrezzo = Date.ParseExact(curLine.Substring(9, 8), "yyyyMMdd", CultureInfo.InvariantCulture)

						curArtFornPrzListino.SetDefault()
						curArtFornPrzListino.IDArtForn = Me._ArticoliForn.GetItemID(Me._intIDFornCeDi, strCodCodBilancia)
						curArtFornPrzListino.IDClusterPrezzi = IDClusterPrezzi
						curArtFornPrzListino.DataInizioValidita = dtDataPrezzo

						Select Case curLine.Substring(69, 2)
							Case "$$"
								' Amounts are 13 digits in cents, so "0000000001250" is 12.50.
								curPrezzoCessione = Decimal.Divide(Decimal.Parse(curLine.Substring(17, 13), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
								curArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Prezzo

							Case "OF"
								curPrezzoCessione = Decimal.Divide(Decimal.Parse(curLine.Substring(30, 13), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
								curArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Offerta

							Case Else
								' Unknown type: no list price is saved, but the SRP below is still
								' processed.
								curPrezzoCessione = 0D
								curArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.NULL
								Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.All, "Tipo Prezzo listino non valido.")

						End Select

						' An offer is valid only on its own day unless a later file extends it.
						If curArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Offerta Then curArtFornPrzListino.DataFineValidita = curArtFornPrzListino.DataInizioValidita

						'Verifico se il prezzo letto non sia un NULL
						If curArtFornPrzListino.Tipo <> Enumerati.ArtFornPrezzoListino_Tipo.NULL Then


							'Recupero quello valido
							curOldArtFornPrzListino.ID = Me._ArtFornPrezziListino.GetValidItemID(curArtFornPrzListino.IDArtForn,
																																							curArtFornPrzListino.IDClusterPrezzi,
																																							dtDataPrezzo.AddDays(-1))

							' The comparison base is the price valid on the day before the file
							' date. When there is none, the new price is saved unconditionally.
							If curOldArtFornPrzListino.ID = -1 Then

								curOldArtFornPrzListino.SetDefault()

							Else

								curOldArtFornPrzListino = Me._ArtFornPrezziListino.GetItem(curOldArtFornPrzListino.ID)

							End If

							If curOldArtFornPrzListino.ID = -1 Then

								Me.Renvivo_SaveArtFornPrezzoListino(curArtFornPrzListino, curPrezzoCessione)

							Else

								'Verifico che non sia già stato inserito un prezzo uguale alla data
								Select Case curArtFornPrzListino.Tipo

									Case Enumerati.ArtFornPrezzoListino_Tipo.Prezzo

										' A list price is saved only if it differs from the
										' previous list price, or if the previous offer ended
										' before this date.
										If curOldArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Prezzo AndAlso curOldArtFornPrzListino.PrezzoNetto <> curPrezzoCessione Then

											Me.Renvivo_SaveArtFornPrezzoListino(curArtFornPrzListino, curPrezzoCessione)

										ElseIf curOldArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Offerta AndAlso curOldArtFornPrzListino.DataFineValidita < dtDataPrezzo Then

											Me.Renvivo_SaveArtFornPrezzoListino(curArtFornPrzListino, curPrezzoCessione)

										End If

									Case Enumerati.ArtFornPrezzoListino_Tipo.Offerta

										'Verifico che la data attuale della Promo sia maggiore
										If curOldArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Prezzo AndAlso curOldArtFornPrzListino.DataInizioValidita < dtDataPrezzo Then

											' An offer replaces a list price that started before
											' this date. A list price starting on the same date is
											' kept.
											Me.Renvivo_SaveArtFornPrezzoListino(curArtFornPrzListino, curPrezzoCessione)

										ElseIf curOldArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Offerta AndAlso curOldArtFornPrzListino.PrezzoNetto <> curPrezzoCessione Then

											Me.Renvivo_SaveArtFornPrezzoListino(curArtFornPrzListino, curPrezzoCessione)

										ElseIf (curOldArtFornPrzListino.Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Offerta) AndAlso (curOldArtFornPrzListino.PrezzoNetto = curPrezzoCessione) Then

											' A same-price offer on a later day stretches the
											' existing offer instead of adding a row. An offer at
											' 1.99 valid one day, followed by 1.99 in the next
											' day's file, gets its end date moved to that next
											' day.
											curOldArtFornPrzListino.DataFineValidita = dtDataPrezzo
											Me.Renvivo_SaveArtFornPrezzoListino(curOldArtFornPrzListino, curPrezzoCessione)

										End If

								End Select

							End If 'Verifico se non esiste il prezzo listino valido

						End If 'Verifico se il tipo prezzo è diverso da NULL

						'Recupero il listino vendita SRP
						'---------------------------------
						curPrezzoSRP = Decimal.Divide(Decimal.Parse(curLine.Substring(43, 13), NumberStyles.Any, CultureInfo.InvariantCulture), 100)

						' A zero SRP changes nothing on the selling side.
						If curPrezzoSRP <> 0D Then

							'Verifico se esiste già uno SRP
							'--------------------------------
							curArtPrzVendCluster.IDArt = Me._ArticoliForn.GetItemIDArt(Me._intIDFornCeDi, strCodCodBilancia)
							curArtPrzVendCluster.IDClusterPrezzi = IDClusterPrezzi
							curArtPrzVendCluster = Me._ArtPrezziVendCluster.GetItem(curArtPrzVendCluster.IDArt, curArtPrzVendCluster.IDClusterPrezzi)

							' A zero PrezzoVendIvato means the cluster has no selling price yet.
							' Both selling and suggested price are set, and a shelf label is
							' queued.
							If curArtPrzVendCluster.PrezzoVendIvato = 0D Then

								curArtPrzVendCluster.PrezzoVendIvato = curPrezzoSRP
								curArtPrzVendCluster.PrezzoVend = MathFunctions.MenoIVA(curPrezzoSRP, curArtPrzVendCluster.AliquotaIVA, 2)
								curArtPrzVendCluster.PrezzoVendConsigliato = curPrezzoSRP
								curArtPrzVendCluster.PrezzoVendConsigliatoData = dtDataPrezzo
								curArtPrzVendCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.ApplicatoAutomaticamenteAiPV
								Me._ArtPrezziVendCluster.AddItem(curArtPrzVendCluster)

								'Aggiorno l'etichetta in coda di stampa
								Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(curArtPrzVendCluster.IDArt, 0, False, False, False, False, False, True, False, Nothing, False)

							ElseIf Me._UsaPrzVendCons AndAlso (curArtPrzVendCluster.PrezzoVendIvato <> curPrezzoSRP) Then

								' Both flags compare against the old price, so they must be
								' computed before it is overwritten. Only with _UsaPrzVendCons
								' does the selling price follow the SRP.
								Dim boolRidotto As Boolean = curArtPrzVendCluster.PrezzoVendIvato > curPrezzoSRP
								Dim boolAumentato As Boolean = curArtPrzVendCluster.PrezzoVendIvato < curPrezzoSRP

								curArtPrzVendCluster.PrezzoVendIvato = curPrezzoSRP
								curArtPrzVendCluster.PrezzoVend = MathFunctions.MenoIVA(curPrezzoSRP, curArtPrzVendCluster.AliquotaIVA, 2)
								curArtPrzVendCluster.PrezzoVendConsigliato = curPrezzoSRP
								curArtPrzVendCluster.PrezzoVendConsigliatoData = dtDataPrezzo
								curArtPrzVendCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.ApplicatoAutomaticamenteAiPV

								'Aggiorno l'etichetta in coda di stampa
								Me._ArtEtichetteCodaStampa.SetFlagEtichettaScaffale(curArtPrzVendCluster.IDArt, 0, False, False, False, False, boolRidotto, boolAumentato, False, Nothing, False)

								'Lo inserisco subito perchè nel metodo UpdPrezziVendRecord c'è LoadItems col filtro di questa tabella
								Me._ArtPrezziVendCluster.AddItem(curArtPrzVendCluster)

							ElseIf curArtPrzVendCluster.PrezzoVendConsigliatoData < dtDataPrezzo AndAlso curArtPrzVendCluster.PrezzoVendConsigliato <> curPrezzoSRP Then


								' Otherwise only the suggested price is recorded, when it is newer
								' and different. The selling price stays unchanged.
								curArtPrzVendCluster.PrezzoVendConsigliato = curPrezzoSRP
								curArtPrzVendCluster.PrezzoVendConsigliatoData = dtDataPrezzo
								curArtPrzVendCluster.PrezzoVendConsigliatoCodApplicazione = ArtPrezziVendCluster.PrezzoVendConsigliatoCodApplicazione.AggiornamentoConsigliatoAutomatico
								Me._ArtPrezziVendCluster.AddItem(curArtPrzVendCluster)

							End If 'Aggiungo il prezzo alla tabella ArtPrzListinoVendCluster

						End If 'Verifico se il prezzo vendita è valorizzato

					End If '(curLine.Length >= 73)

				Loop

			End Using

			Dim objSevenZipCompress As New SevenZipCompress
			objSevenZipCompress.BackupFile(strFileNamePath, True)

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Fine importazione flusso 'X'")

		End If 'File.Exists(strFileNamePath)

	End Sub

	Private Sub Renvivo_Offerte(ByVal IDClusterPrezzi As Integer, Optional ByVal CodClusterPrezzi As String = Nothing, Optional ByVal OnlyOneClusterPrezzi As Boolean = True)

		Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Importazione offerte Renvivo.")

		Dim curLine As String
		Dim curOffertaTestata As OfferteTestata.OffertaTestata = New OfferteTestata.OffertaTestata
		Dim curOffertaDettagli As OfferteDettaglio.OffertaDettaglio = New OfferteDettaglio.OffertaDettaglio
		Dim dtDataInizio As Date
		Dim dtDataFine As Date

		' Every offer file in the folder is read, whatever its date. That is why this runs once
		' per cluster, after all dates.
		Dim files = FileIO.FileSystem.GetFiles(Me._PathFileFlussi, FileIO.SearchOption.SearchTopLevelOnly, "O????????.txt")

		For Each filename As String In files
			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, $"Inizio importazione flusso '{Path.GetFileName(filename)}'")

			'Apro il file con StreamReader per poterlo leggere
			Using objSR As StreamReader = New StreamReader(filename, System.Text.Encoding.Default)

				Do

					'Leggo la linea corrente
					curLine = objSR.ReadLine()

					'Verifico se EOF
					If curLine Is Nothing Then Exit Do

					'Verifico se la lunghezza della linea corrente è >= 80 e che il tipo riga sia V
					If (curLine.Trim().Length >= 80) AndAlso curLine(0).Equals("V"c) Then

						'Verifico se la riga è un record
						Log.WriteLog(Log.LevelType.Verbose, Log.LoggerType.All, String.Concat("Record: ", curLine))

						'Recupero la testata dell'offerta
						'------------------------------------------
						curOffertaTestata.SetDefault()
						' The offer code joins columns 31-36 and 41-44. These fall inside the
						' start date (29-36) and end date (37-44) fields, so they are the last six
						' digits of the start date and the last four of the end date. With more
						' than one cluster, the cluster code padded to three digits goes in front
						' (cluster "7" gives "007"), so the same line in two clusters' files makes
						' two distinct offers. In mono mode CodClusterPrezzi is never read.
						curOffertaTestata.Codice = String.Concat(If(OnlyOneClusterPrezzi, String.Empty, $"{CodClusterPrezzi.PadLeft(3, "0"c)}"),
																						 curLine.Substring(31, 6).Trim(),
																						 curLine.Substring(41, 4).Trim())

						curOffertaTestata.ID = Me._OfferteTestata.GetItemID(curOffertaTestata.Codice)
						If curOffertaTestata.ID <> -1 Then curOffertaTestata = Me._OfferteTestata.GetItem(curOffertaTestata.ID)

						' Only offers still in DaInserire are touched. Once their state changes,
						' later lines for them are ignored. A new offer always reaches this block.
						If curOffertaTestata.ID = -1 OrElse curOffertaTestata.CodStato = Enumerati.OffertaTestata_Stato.DaInserire Then

							dtDataInizio = Date.ParseExact(curLine.Substring(29, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
							dtDataFine = Date.ParseExact(curLine.Substring(37, 8), "yyyyMMdd", CultureInfo.InvariantCulture)

							curOffertaTestata.Descrizione = "Offerta Ce.Di. Renvivo"

							' Dates, points of sale and cluster are set only on creation. A later
							' file with the same code does not move them.
							If curOffertaTestata.ID = -1 Then

								curOffertaTestata.DataInizio = dtDataInizio
								curOffertaTestata.DataFine = dtDataFine
								curOffertaTestata.IDPVAttivazione = Me._IDsPVClusterPrezzi
								curOffertaTestata.IDClusterPrezzi = IDClusterPrezzi
								curOffertaTestata.CodStato = Enumerati.OffertaTestata_Stato.DaInserire
								curOffertaTestata.IDCategoriaTessFid = -1
								curOffertaTestata.IDTipoOfferta = -1
								curOffertaTestata.IDPromo = -1

							End If

							If curOffertaTestata.ID = -1 Then

								Me._OfferteTestata.AddItem(curOffertaTestata)

							Else

								Me._OfferteTestata.UpdItem(curOffertaTestata)

							End If

							curOffertaDettagli.SetDefault()
							curOffertaDettagli.IDOffertaTestata = curOffertaTestata.ID
							curOffertaDettagli.CodTipoEntitaAnag = Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArtForn
							' Zeros and then spaces are stripped from the code at columns 45-53.
							curOffertaDettagli.IDEntitaAnag = Me._ArticoliForn.GetItemIDArt(Me._intIDFornCeDi, curLine.Substring(45, 9).TrimStart("0"c).TrimStart())
							' There is one detail per offer and article, so a repeated line
							' updates the reward.
							curOffertaDettagli.ID = Me._OfferteDettaglio.GetItemID(curOffertaDettagli.IDOffertaTestata, curOffertaDettagli.CodTipoEntitaAnag, curOffertaDettagli.IDEntitaAnag)
							If (curOffertaDettagli.ID <> -1) Then curOffertaDettagli = Me._OfferteDettaglio.GetItem(curOffertaDettagli.ID)

							curOffertaDettagli.CodStato = Enumerati.OffertaDettaglio_CodStato.DaInserire
							curOffertaDettagli.CodTipo = Enumerati.OffertaDettaglio_Tipo.VAL

							curOffertaDettagli.ValAtt = 1
							curOffertaDettagli.ValAttStep = 1
							' The reward is in cents at columns 67-79, with one unit per step.
							curOffertaDettagli.ValRicompensa = Decimal.Divide(Decimal.Parse(curLine.Substring(67, 13), NumberStyles.Any, CultureInfo.InvariantCulture), 100)

							If (curOffertaDettagli.ID = -1) Then

								Me._OfferteDettaglio.AddItem(curOffertaDettagli)

							Else

								Me._OfferteDettaglio.UpdItem(curOffertaDettagli)

							End If

						End If 'Considero solo le offerte da inserire

					End If '(curLine.Length >= 80)

				Loop
			End Using

			Dim objSevenZipCompress As New SevenZipCompress
			objSevenZipCompress.BackupFile(filename, True)

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, $"Fine importazione flusso '{Path.GetFileName(filename)}'")

		Next filename

	End Sub

	Private Sub Renvivo()

		Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Inizio importazione flussi Ce.Di. Renvivo")

		'ELABORAZIONE CLUSTER PREZZI
		'---------------------------
		Dim intIDs As ObjectModel.Collection(Of Integer) = Me._ClusterPrezzi.GetItemIDs(Nothing, Nothing, 0)

		' Exactly one cluster means mono mode: files sit in the root folder and offer codes carry
		' no cluster prefix.
		Dim boolMonoPV As Boolean = (intIDs.Count = 1)

		Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, If(boolMonoPV, "Elaborazione flussi mono Cluster Prezzi", "Elaborazione flussi multi Cluster Prezzi"))

		Dim curClusterPrezzi As ClusterPrezzi.ClusterPrezzi
		Dim PVsFilter As String

		For i As Integer = 0 To intIDs.Count - 1

			curClusterPrezzi = Me._ClusterPrezzi.GetItem(intIDs(i))

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, $"Importazione flussi cluster prezzi ID: {curClusterPrezzi.ID} Codice: {curClusterPrezzi.Codice}")

			PVsFilter = String.Format("{0} = {1} AND {2} = 0 AND {3} = '19000101'", "IDClusterPrezzi", curClusterPrezzi.ID, "FLMagEsterno", "DataDisattivazione")
			' These IDs are kept in a field for Renvivo_Offerte, so they must be set before this
			' cluster's offers run.
			Me._IDsPVClusterPrezzi = Me._PuntiVendita.GetItemIDs(PVsFilter, "Codice", 0)

			'Determino la cartella dei flussi C**(MULTI) in base alla tipologia Cluster/Cedi PV (MONO)
			Me._PathFileFlussi = If(boolMonoPV,
															Me._RootPathFileFlussi,
															Path.Combine(Me._RootPathFileFlussi, $"C{curClusterPrezzi.Codice.PadLeft(3, "0"c)}"))

			' _PathFileFlussi is shared state read by every Renvivo_* method. In multi mode,
			' cluster "7" uses folder "C007".
			If Not Directory.Exists(Me._PathFileFlussi) Then Directory.CreateDirectory(Me._PathFileFlussi)

			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, $"Path flussi {Me._PathFileFlussi}")

			Dim asDateFlusso As String() = Me.Renvivo_GetDateFlusso()

			For Each curDateFlusso As String In asDateFlusso

				Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, $"Inizio importazione data flusso: {curDateFlusso}")

				' PLU runs before ingredients because ingredient texts are written onto the scale
				' codes the PLU step adds.
				Call Me.Renvivo_Reparti(curDateFlusso)

				'ALBERO MERCEOLOGICO
				'-------------------
				Call Me.Renvivo_AlberoMerceologico(curDateFlusso)

				'ARTICOLI
				'--------
				Call Me.Renvivo_Articoli(curDateFlusso)

				'PLU BILANCIA
				'------------
				Call Me.Renvivo_PLUBilancia(curDateFlusso)

				'INGREDIENTI PLU BILANCIA
				'-----------------------------
				Call Me.Renvivo_IngredientiPLUBilancia(curDateFlusso)

				'LISTINO PREZZI
				'--------------
				Call Me.Renvivo_Prezzi(curDateFlusso, curClusterPrezzi.ID)

				Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, $"Fine importazione data flusso: {curDateFlusso}")

			Next

			'OFFERTE
			'-------
			Call Me.Renvivo_Offerte(curClusterPrezzi.ID, curClusterPrezzi.Codice, boolMonoPV)

			'Libero le risorse del cluster prezzi
			curClusterPrezzi = Nothing

		Next

		Log.WriteLog(Log.LevelType.Information, Log.LoggerType.All, "Fine importazione flussi Ce.Di. Renvivo")

	End Sub

End Class
