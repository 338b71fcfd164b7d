Imports Sydadex.Base.Enumerati

Partial Public Class BelteNix
	Inherits ExportsMFBase

	Public Const VarArtFileName As String = "ARTICOLI.TXT"
	Public Const OfferteFileName As String = "OFFERTE.TXT"

	Public ReadOnly Property VarArtFullFileName() As String
		Get
			Return IO.Path.Combine(PathExport, VarArtFileName)
		End Get
	End Property

	Public ReadOnly Property OfferteFullFileName() As String
		Get
			Return IO.Path.Combine(PathExport, OfferteFileName)
		End Get
	End Property

	''' <summary>
	''' Builds the weekday mask expected in the offer record from fixed weights, Monday 1 up to
	''' Sunday 64, whatever numeric values GiorniSettimana uses. For example, Monday, Wednesday
	''' and Friday give 1 + 4 + 16 = 21, every day gives 127 and no day gives 0.
	''' </summary>
	Private Function ComputeGiorniAttivazioneOfferta(ByVal GiorniAttivazioneOfferta As GiorniSettimana) As Short

		Dim GiorniAttivazioneOffertaChar As Short = 0

		If (GiorniAttivazioneOfferta And GiorniSettimana.Lunedi) <> 0 Then
			GiorniAttivazioneOffertaChar += 1
		End If

		If (GiorniAttivazioneOfferta And GiorniSettimana.Martedi) <> 0 Then
			GiorniAttivazioneOffertaChar += 2
		End If

		If (GiorniAttivazioneOfferta And GiorniSettimana.Mercoledi) <> 0 Then
			GiorniAttivazioneOffertaChar += 4
		End If

		If (GiorniAttivazioneOfferta And GiorniSettimana.Giovedi) <> 0 Then
			GiorniAttivazioneOffertaChar += 8
		End If

		If (GiorniAttivazioneOfferta And GiorniSettimana.Venerdi) <> 0 Then
			GiorniAttivazioneOffertaChar += 16
		End If

		If (GiorniAttivazioneOfferta And GiorniSettimana.Sabato) <> 0 Then
			GiorniAttivazioneOffertaChar += 32
		End If

		If (GiorniAttivazioneOfferta And GiorniSettimana.Domenica) <> 0 Then
			GiorniAttivazioneOffertaChar += 64
		End If

		Return GiorniAttivazioneOffertaChar

	End Function

	Private Function GetRecordVariazioneArticolo(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, Optional ByVal PrezzoVendOff As Decimal = 0) As String

		Dim sb As New Text.StringBuilder

		' The record is a deletion when either the item or this till code is cancelled.
		If CType(drArt.Item("CodStato"), Articolo_CodStato) = Articolo_CodStato.Cancellato _
		  OrElse CType(drArtCodCassa.Item("CodStato"), ArtCodiceCassa_Stato) = ArtCodiceCassa_Stato.Cancellato Then
			sb.Append("D!")
		Else
			sb.Append("I!")
		End If

		Dim CodCassa As String = drArtCodCassa.Item("Codice").ToString.Trim
		sb.Append(CodCassa & "!")

		'Alle offerte il venduto venduto sempre 1 come quantita
		sb.Append("1!")

		' The last argument is true only when an offer price was passed in.
		Dim Descrizione As String = GetDescrArtBreve(drArtCodCassa.Item("Descrizione").ToString.Trim, drArt.Item("Descrizione").ToString.Trim, drArt.Item("DescrBreve").ToString.Trim, 20, Not PrezzoVendOff.Equals(Decimal.Zero))
		sb.Append(Descrizione.PadRight(20) & "!")

		Dim PrzVend As Decimal = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), CDec(drArtCodCassa.Item("Prezzo")), CDec(drArtCodCassa.Item("ScontoVal")), CDec(drArtCodCassa.Item("ScontoPerc")), CInt(drArtCodCassa.Item("NumPezzi")), PrezzoVendOff, 1)
		' The price is written in cents, truncated rather than rounded, and zero-padded to
		' nine digits. For example, 12.349 gives 1234, written as "000001234".
		sb.Append((Math.Truncate(PrzVend * 100)).ToString("000000000") & "!")

		' Invariant culture keeps the decimal separator a dot on any machine. For example, 22
		' is written as "22.00000000".
		sb.Append(CDec(drArt.Item("AliquotaIVA")).ToString("00.00000000", System.Globalization.CultureInfo.InvariantCulture) & "!")

		'Prossima vendita
		sb.Append("999999999!")

		'Data Prossima vendita
		sb.Append("0!")

		' Only the first ten offer codes have slots, and empty slots are written as "0". The
		' count written further down is the full array length, with no cap at ten.
		Dim CodiciOffertaQta As String() = GetCodiciOfferteQta(CInt(drArt.Item("IDArt")))
		If CodiciOffertaQta.Length >= 1 Then
			sb.Append(CodiciOffertaQta(0) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 2 Then
			sb.Append(CodiciOffertaQta(1) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 3 Then
			sb.Append(CodiciOffertaQta(2) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 4 Then
			sb.Append(CodiciOffertaQta(3) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 5 Then
			sb.Append(CodiciOffertaQta(4) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 6 Then
			sb.Append(CodiciOffertaQta(5) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 7 Then
			sb.Append(CodiciOffertaQta(6) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 8 Then
			sb.Append(CodiciOffertaQta(7) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 9 Then
			sb.Append(CodiciOffertaQta(8) & "!")
		Else
			sb.Append("0!")
		End If
		If CodiciOffertaQta.Length >= 10 Then
			sb.Append(CodiciOffertaQta(9) & "!")
		Else
			sb.Append("0!")
		End If

		' Ten more zero fields keep the later fields at their fixed positions.
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")
		sb.Append("0!")

		'Codice Correlato A
		sb.Append(CodiciOffertaQta.Length.ToString & "!")

		'Scorta minima
		sb.Append("0!")

		'Formato
		sb.Append("3!")

		'SottoGruppo
		sb.Append("2!")

		'Gruppo
		sb.Append("3!")

		'Repartocassa
		sb.Append("2!")

		'Reparto merceologico
		sb.Append("1!")

		'Iva
		sb.Append("1!")

		'Importato
		sb.Append("1!")

		' Peso and QtaACollo have their own codes here. Other sale types write 0.
		Dim CodTipoVendArt As Articolo_TipoVend = CType(drArt.Item("CodTipoVendArt"), Articolo_TipoVend)
		Select Case CodTipoVendArt
			Case Articolo_TipoVend.Peso
				sb.Append("3!")
			Case Articolo_TipoVend.QtaACollo
				sb.Append("6!")
			Case Else
				sb.Append("0!")
		End Select

		'Unita misura minima  acquisto qta
		sb.Append("2!")

		'Unita misura minima acquisto qta udm
		sb.Append("2!")

		'CNRPRD
		sb.Append(Space(16) & "!")

		'Rid3d
		sb.Append("0!")

		'Rid3d Sconto
		sb.Append("0!")

		'Sconto automatico
		sb.Append("0!")

		'Metrico
		sb.Append("0!")

		'Coeff
		sb.Append("0!")

		'Coeff imballo
		sb.Append("0!")

		'Prezzo imballo
		sb.Append("0!")

		'Tara
		sb.Append("0!")

		'SCTRDS
		sb.Append("0!")

		'Venduto9999999.99SCTRD1
		sb.Append("0!")

		'Venduto9999999.99SCTRD2
		sb.Append("0!")

		'Valore di vendita venduto RC
		sb.Append("0!")

		'Scaduto
		sb.Append("0!")

		Select Case CType(drArt.Item("CodTipoVendArt"), Articolo_TipoVend)
			Case Articolo_TipoVend.QtaACollo
				sb.Append("3!")
			Case Else
				sb.Append("0!")
		End Select

		' Codes that start with "2" and are exactly seven characters long get 0. All other
		' codes get 1.
		If CodCassa.StartsWith("2") Then
			If CodCassa.Length.Equals(7) Then
				'Codice operativo carattere b
				sb.Append("0!")
			Else
				'Codice standard carattere b
				sb.Append("1!")
			End If
		Else
			'Codice standard carattere b
			sb.Append("1!")
		End If

		'Unita di misura x 4
		sb.Append("PZ!")

		' The till department is left-padded with zeros to four characters. Longer values are
		' not cut.
		sb.Append(drArt.Item("CodRepartoCassa").ToString.PadLeft(4, "0"c) & "!")

		'Inserimento codice note ingrediente
		sb.Append("!")

		' The full description is cut to 40 characters but not padded, unlike the 20-character
		' short description above.
		Dim descrArt As String = drArt.Item("Descrizione").ToString
		If descrArt.Length > 40 Then
			descrArt = descrArt.Substring(0, 40)
		End If
		sb.Append(descrArt & "!")

		'TitIng[1]
		sb.Append("!")
		'TitIng[2]
		sb.Append("!")
		'TitIng[3]
		sb.Append("!")

		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")
		'QtaRil
		sb.Append("0!")

		Return sb.ToString

	End Function

	''' <summary>
	''' Returns an empty string for Documentale details, and the caller writes nothing for them.
	''' A Stampata header produces a deletion record.
	''' </summary>
	Private Function GetRecordVariazioneOfferta(ByVal drTestataOfferta As DataRow, ByVal drDettaglioOfferta As DataRow) As String

		Dim OffertaDettaglio_Tipo As OffertaDettaglio_Tipo = CType(drDettaglioOfferta.Item("CodTipo"), OffertaDettaglio_Tipo)

		'Se il dettaglio e' un tipo di documento non mando nulla.
		If OffertaDettaglio_Tipo = OffertaDettaglio_Tipo.Documentale Then
			Return String.Empty
		Else

			Dim sb As New Text.StringBuilder

			If CType(drTestataOfferta.Item("CodStato"), OffertaTestata_Stato) = OffertaTestata_Stato.Stampata Then
				sb.Append("D!")
			Else
				sb.Append("I!")
			End If

			sb.Append(drDettaglioOfferta.Item("CodOffertaCassa").ToString & "!")

			sb.Append("1!")

			sb.Append(GetDescOffertaDettaglio(OffertaDettaglio_Tipo) & "!")

			' The custom format writes five fields in one step: minutes ("mm"), hour, day,
			' month ("MM") and two-digit year, with the "!" characters copied literally as
			' separators.
			sb.Append(CDate(drTestataOfferta.Item("DataInizio")).ToString("mm!HH!dd!MM!yy") & "!")
			sb.Append(CDate(drTestataOfferta.Item("DataFine")).ToString("mm!HH!dd!MM!yy") & "!")

			'CodGGAttivazione
			Dim GiorniAttivazioneOfferta As GiorniSettimana = CType(drTestataOfferta.Item("CodGGAttivazione"), GiorniSettimana)
			sb.Append(ComputeGiorniAttivazioneOfferta(GiorniAttivazioneOfferta).ToString & "!")

			'Prossima vendita
			sb.Append("999999999!")

			'Data Prossima vendita
			sb.Append("000000000!")

			'Rambo
			sb.Append("0!")

			'Rambo
			sb.Append("0!")

			'Rambo
			sb.Append("0!")

			'Rambo
			sb.Append("0!")

			'Rambo
			sb.Append("0!")

			'Rambo
			sb.Append("0!")

			' Only ValAttStep takes the step from the row. Every other type uses 1.
			Select Case OffertaDettaglio_Tipo
				Case OffertaDettaglio_Tipo.ImportoFisso, OffertaDettaglio_Tipo.Omaggio_Qta_GratisQta
					'Step di vendita
					sb.Append("1!")
				Case OffertaDettaglio_Tipo.ValAttStep
					'Step di vendita
					sb.Append(drDettaglioOfferta.Item("ValAttStep").ToString & "!")
				Case Else
					'Step di vendita
					sb.Append("1!")
			End Select

			sb.Append("0!") '1'A'
			sb.Append("0!") '1'A'
			sb.Append("0!") '0'A'
			sb.Append("0!")

			Select Case OffertaDettaglio_Tipo
				Case OffertaDettaglio_Tipo.ImportoFisso
					'Campo A dell'offerta
					sb.Append("11!")
				Case OffertaDettaglio_Tipo.Omaggio_Qta_GratisQta
					'Campo A dell'offerta
					sb.Append("10!")
				Case OffertaDettaglio_Tipo.ValAttStep
					'Campo A dell'offerta
					sb.Append("5!")
				' Other types leave field A empty.
				Case Else
					'Campo A dell'offerta
					sb.Append("!")
			End Select

			sb.Append("!")

			'Campo B
			sb.Append("1!")

			Select Case OffertaDettaglio_Tipo
				Case OffertaDettaglio_Tipo.Omaggio_Qta_GratisQta
					' Gift and step rewards are written as whole numbers with no scaling. A
					' fixed amount is scaled to cents and truncated, as with the item price.
					sb.Append(CDec(drDettaglioOfferta.Item("ValRicompensa")).ToString("000000000") & "!")
				Case OffertaDettaglio_Tipo.ImportoFisso
					sb.Append((Math.Truncate(CDec(drDettaglioOfferta.Item("ValRicompensa")) * 100)).ToString("000000000") & "!")
				Case OffertaDettaglio_Tipo.ValAttStep
					sb.Append(CDec(drDettaglioOfferta.Item("ValRicompensa")).ToString("000000000") & "!")
				Case Else
					sb.Append("0!")
			End Select

			'Omaggio saldo unita di misura  vendita
			sb.Append("0!")

			'Minima vend.
			sb.Append("0!")

			'Tipo Acquisto
			sb.Append("0!")

			'Desc.colore oro argen bronzo
			sb.Append("2!")

			' An empty category gives "00". Any other value must parse as a Short, otherwise
			' Short.Parse throws partway through the offer file.
			Dim CodCategoria As String = drTestataOfferta.Item("CodCategoriaTessFid").ToString
			If String.IsNullOrEmpty(CodCategoria) Then
				sb.Append("00!") 'tipo quantil
			Else
				sb.Append(Short.Parse(CodCategoria).ToString("00") & "!") 'tipo quantil
			End If

			'Attivazione Web
			sb.Append("0!")

			Return sb.ToString

		End If

	End Function

	Public Overrides Sub ApplicaVarArt()

		'Ricerco le offerte da gestire
		Dim rifWhereOffCorrente As String
		' Only offers in these states feed the item file. ToString("D") gives the numeric
		' value that the filter compares against.
		Dim OnlyBeforeStart As String() = New String() {OffertaTestata_Stato.Inserita.ToString("D"),
														OffertaTestata_Stato.Numerata.ToString("D"),
														OffertaTestata_Stato.Stampata.ToString("D")}
		rifWhereOffCorrente = "CodStato" & " IN " & "(" & String.Join(",", OnlyBeforeStart) & ")"

		' Creating the folder first keeps the StreamWriter from failing on a missing path.
		If Not IO.Directory.Exists(_PathExport) Then IO.Directory.CreateDirectory(_PathExport)

		' Holds the IDs of items already written through an offer, so that the plain item loop
		' does not write them again.
		Dim rigaTotArtOff(-1) As Integer

		'Scrivo offerte e articoli
		Dim FullPathFileName As String = IO.Path.Combine(_PathExport, VarArtFileName)

		' Both files are opened for append, so each run adds records after any that are
		' already there.
		Using wr As New IO.StreamWriter(FullPathFileName, True)

			For Each drOffCorrente As DataRow In _dsOfferte.Tables("OffertaTestata").Select(rifWhereOffCorrente)

				'Stato dell'offerta
				Dim OffertaStatoTestata As OffertaTestata_Stato = CType(drOffCorrente.Item("CodStato"), OffertaTestata_Stato)

				' cerco tutti i dettaglio Article dell'offerta
				For Each drDettOff As DataRow In drOffCorrente.GetChildRows("TestateOff_DettaglioOff")

					'Tipo dettaglio dell'offerta
					Dim TipoDettOff As OffertaDettaglio_Tipo = CType(drDettOff.Item("CodTipo"), OffertaDettaglio_Tipo)

					Dim CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag = CType(drDettOff.Item("CodTipoEntitaAnag"), OffertaDettaglio_CodTipoEntitaAnag)

					'Stato del dettaglio
					Dim offertaDetCodStato As OffertaDettaglio_CodStato = CType(drDettOff.Item("CodStato"), OffertaDettaglio_CodStato)

					Select Case CodTipoEntitaAnag

						Case OffertaDettaglio_CodTipoEntitaAnag.Articolo, OffertaDettaglio_CodTipoEntitaAnag.Hierarchy, OffertaDettaglio_CodTipoEntitaAnag.GruppoMer
							' An item is written once per till code for each offer detail it
							' belongs to, so an item in several offers gets several records.
							For Each drArtOff As DataRow In drDettOff.GetChildRows("TableRelName_DettaglioOff_Articoli")

								'Segno che il prodotto è stato inserito per gestirne la cancellazione
								ReDim Preserve rigaTotArtOff(rigaTotArtOff.GetUpperBound(0) + 1)
								rigaTotArtOff(rigaTotArtOff.GetUpperBound(0)) = CInt(drArtOff.Item("IDArt"))

								For Each drArtCassa As DataRow In drArtOff.GetChildRows("Articoli_CodiciCassa")
									Dim ValRicompensa As Decimal

									' Only Documentale details pass a nonzero offer price to
									' the item record. A Stampata header or a cancelled detail
									' sends 0.
									If TipoDettOff = OffertaDettaglio_Tipo.Documentale Then
										'Lo storno viene gestito con un campo del dettaglio offerta
										If OffertaStatoTestata = OffertaTestata_Stato.Stampata _
											OrElse offertaDetCodStato = OffertaDettaglio_CodStato.Cancellato Then
											'Sull'articolo cancellato non metto sconto a fine giornata
											ValRicompensa = 0
										Else
											ValRicompensa = CDec(drDettOff.Item("ValRicompensa"))
										End If
									Else
										ValRicompensa = 0
									End If

									wr.WriteLine(GetRecordVariazioneArticolo(drArtOff, drArtCassa, ValRicompensa))
								Next

							Next

					End Select

				Next

			Next

			'Aggiungo l'articolo senza offerta
			For Each drArt As DataRow In _dsVarArt.Tables("Articolo").Rows

				'Verifico se l'articolo e' stato gestito in offerta
				Dim ArtInOff As Boolean = Not (Array.IndexOf(rigaTotArtOff, CInt(drArt.Item("IDArt"))) = -1)

				'Segno che il prodotto è stato inserito per gestirne la cancellazione
				ReDim Preserve rigaTotArtOff(rigaTotArtOff.GetUpperBound(0) + 1)
				rigaTotArtOff(rigaTotArtOff.GetUpperBound(0)) = CInt(drArt.Item("IDArt"))

				For Each drArtCodCassa As DataRow In drArt.GetChildRows("Articoli_CodiciCassa")

					'Se l'articolo non è stato gestito in offerta lo segnalo
					If Not ArtInOff Then wr.WriteLine(GetRecordVariazioneArticolo(drArt, drArtCodCassa))

					'Segno che l'articolo è stato gestito
					drArtCodCassa.Item("CodStato") = ArtCodiceCassa_Stato.Elaborato.ToString("D")

				Next

				' The item is marked as handled only after all its till codes have been
				' processed.
				drArt.Item("CodStato") = Articolo_CodStato.Elaborato.ToString("D")

			Next

		End Using

		Dim FullPathFileName2 As String = IO.Path.Combine(_PathExport, OfferteFileName)
		Using wr As New IO.StreamWriter(FullPathFileName2, True)

			'Avviso le offerte che è stata estratta (diventano stampate e passano a stato storno)
			For Each drOffCorrente As DataRow In _dsOfferte.Tables("OffertaTestata").Rows
				' cerco tutti i dettaglio Article dell'offerta
				For Each drDettOff As DataRow In drOffCorrente.GetChildRows("TestateOff_DettaglioOff")

					Dim RecordVariazioneOfferta As String = GetRecordVariazioneOfferta(drOffCorrente, drDettOff)
					If Not String.IsNullOrEmpty(RecordVariazioneOfferta) Then wr.WriteLine(RecordVariazioneOfferta)
					' Every detail is marked Elaborato, including Documentale ones that
					' produced no record.
					drDettOff.Item("CodStato") = OffertaDettaglio_CodStato.Elaborato.ToString("D")

				Next

				' Inserita and Numerata headers move to Storno, Stampata moves to Chiusa, and
				' any other state is left as it is.
				Select Case CType(drOffCorrente.Item("CodStato"), OffertaTestata_Stato)
					Case OffertaTestata_Stato.Inserita, OffertaTestata_Stato.Numerata
						'Lo storno da generare (forse non serve poichè se si è partiti da Inserita e si arriva a Storno non ci saranno variazioni!
						drOffCorrente.Item("CodStato") = OffertaTestata_Stato.Storno.ToString("D")
					Case OffertaTestata_Stato.Stampata
						drOffCorrente.Item("CodStato") = OffertaTestata_Stato.Chiusa.ToString("D")
				End Select

			Next

		End Using

	End Sub

	Public Overrides Sub ApplicaInfoFidelity(ByVal InfoFidelity As DataSet)
	End Sub

	Public Overrides Sub ApplicaAliquoteIVA(ByVal AliquoteIVA As DataTable)
	End Sub

	Public Overrides Sub ApplicaRepartiCassa(ByVal RepartiCassa As DataTable)
	End Sub

	Public Overrides Sub ApplicaClientiFatt(ByVal ClientiFatturazione As DataTable)
	End Sub

	Public Overrides Sub ApplicaHoReCaCentriPreparazione(ByVal HoReCaCentriPreparazione As DataTable)
	End Sub

	Public Overrides Sub ApplicaHoReCaReparti(ByVal HoReCaReparti As DataTable)
	End Sub

	Public Sub New()

	End Sub

End Class
