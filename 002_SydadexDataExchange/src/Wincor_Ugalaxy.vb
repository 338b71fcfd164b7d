Imports Sydadex.Base
Imports Sydadex.Shared

''' <summary>
''' Writes item updates to MANEXT.SID and offers to FIDOFF.SID. Only ApplicaVarArt produces
''' output; the other overrides do nothing.
''' </summary>
Public Class Wincor_Ugalaxy
	Inherits ExportsMFBase
	Public Const VarArtFileName As String = "MANEXT.SID"
	Public Const OfferteFileName As String = "FIDOFF.SID"

	Private swVarArt As System.IO.StreamWriter = Nothing
	Private swOfferte As System.IO.StreamWriter = Nothing

	'CODICE OPERAZIONE = A
	'Modifica Articolo 
	'PLU
	'Codice PLU v. spec.
	'Reparto = Indicare se il PLU deve essere legato a un reparto o a un prezzo fisso.
	'Prezzo = Se PLU è associato a un Reparto -> prezzo scontrino
	Private Function GetRecUpdArt(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, Optional ByVal PrezzoVendOff As Decimal = Decimal.Zero) As String
		' Builds one MANEXT item update record for a single till code of an article. The
		' layout is positional, so every field must keep its width.
		Dim Record As New System.Text.StringBuilder

		Record.Append(Space(3))
		Record.Append("00")
		Record.Append(Now.ToString("yyyyMMddHH:mm"))
		Record.Append("A")
		Record.Append(Space(1))

		Dim Codice As String = drArtCodCassa("Codice").ToString()

		Select Case CType(drArtCodCassa("CodTipo"), Enumerati.ArtCodiceCassa_Tipo)
			' Codes of type Codice are zero-filled on the right and all others on the left.
			' For example, "123" becomes "12300000000000000000" or "00000000000000000123".
			' Padding never cuts, so a code over 20 characters widens the record.
			Case Enumerati.ArtCodiceCassa_Tipo.Codice : Codice = Codice.Trim().PadRight(20, "0"c)
			Case Else : Codice = Codice.Trim().PadLeft(20, "0"c)
		End Select

		Record.Append(Codice)
		Record.Append(Space(20))

		Record.Append(Codice)
		Record.Append(Space(6))

		' Exactly one character is written here: L for type 3, P for type 6, otherwise a
		' space, so the following fields keep their positions.
		If CType(drArtCodCassa("CodTipo"), Short) = 3 Then Record.Append("L")
		If CType(drArtCodCassa("CodTipo"), Short) = 6 Then Record.Append("P")

		If CType(drArtCodCassa("CodTipo"), Short) <> 3 AndAlso CType(drArtCodCassa("CodTipo"), Short) <> 6 Then
			Record.Append(Space(1))
		End If

		Record.Append(drArt("Descrizione").ToString().PadRight(40).Substring(0, 40))

		' The extended description falls back from the till code description to DescrBreve,
		' then to Descrizione, and is cut or padded to exactly 21 characters.
		Dim DescrizioneEstesa As String = drArtCodCassa("Descrizione").ToString().Trim()
		If DescrizioneEstesa.Equals(String.Empty) Then DescrizioneEstesa = drArt("DescrBreve").ToString.Trim()
		If DescrizioneEstesa.Equals(String.Empty) Then DescrizioneEstesa = drArt("Descrizione").ToString.Trim()
		If DescrizioneEstesa.Length > 21 Then DescrizioneEstesa = DescrizioneEstesa.Substring(0, 21)
		Record.Append(DescrizioneEstesa.PadRight(21))

		' The department is zero-filled to three digits, so "5" becomes "005".
		Record.Append(drArt("CodRepartoCassa").ToString().PadLeft(3, "0"c))

		Record.Append(Space(5))
		Record.Append(Space(4))
		Record.Append(Space(4))
		Record.Append(Space(2))
		Record.Append(drArt("CodAliquotaIVA").ToString().PadLeft(2))
		Record.Append(Space(5))
		Record.Append(Space(8))

		Dim NumPezzi As Integer = CType(drArtCodCassa("NumPezzi"), Integer)
		Dim PrzVend As Decimal = Me.GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), CDec(drArtCodCassa("Prezzo")), CDec(drArtCodCassa("ScontoVal")), CDec(drArtCodCassa("ScontoPerc")), NumPezzi, PrezzoVendOff, 1)
		' The price is written in cents, truncated, in eight digits: 12.345 becomes
		' "00001234".
		Record.Append(Math.Truncate(PrzVend * 100).ToString("00000000"))
		Record.Append(Space(2))

		Record.Append(Space(2))
		Record.Append("000,000")
		Record.Append("00000")

		Record.Append(Space(33))
		Record.Append(Space(5))
		Record.Append(Space(5))
		Record.Append(Space(5))
		Record.Append(Space(6))

		Record.Append("N")
		Record.Append("N")
		Record.Append("N")
		Record.Append("N")
		Record.Append("S")
		Record.Append("N")
		Record.Append("N")
		Record.Append("000,00")
		Record.Append(Space(1))
		Record.Append(Space(3))
		Record.Append("000")
		Record.Append("00")
		Record.Append("00000")
		Record.Append("000,00")
		Record.Append("00000000")
		Record.Append("000000")
		Record.Append("000")
		Record.Append("000000,00")
		Record.Append("000000000")
		Record.Append(Space(1))
		Record.Append("00000")
		Record.Append("000000,00")
		Record.Append("000000000")
		Record.Append(Space(1))
		Record.Append("000")
		Record.Append("00000")
		Record.Append("00,00")
		Record.Append("000")

		Record.Append("00000")
		Record.Append("00000")
		Record.Append("000000000")
		Record.Append("00000")
		Record.Append("000000000")

		Record.Append(Space(1))

		Record.Append("N")
		Record.Append("N")
		Record.Append("N")
		Record.Append("N")
		Record.Append("N")
		Record.Append("S")
		Record.Append("N")
		Record.Append("N")
		Record.Append("  00000000")

		Return Record.ToString()
	End Function

	''' <summary>
	''' Builds the FIDOFF delete record for an offer header. It carries the offer code, the
	''' validity dates and the active days.
	''' </summary>
	Private Function GetRecDelOfferta(ByVal TestataOff As DataRow) As String
		Dim Record As New System.Text.StringBuilder

		Record.Append("INZ")		' Inizio Record
		Record.Append("DI")			' Tipo dati
		Record.Append(Space(10))	' Tipo Dato Specifico: offertaMix,mixSconto
		Record.Append(Space(3))		' Cliente
		Record.Append(Space(20))	' Codice Dato Specifico: promoMix
		Record.Append(TestataOff("Codice").ToString().Trim.PadRight(10))	' Codice Dato Specifico: codice offerta
		Record.Append("0")			' Versione Dato Specifico
		Record.Append(Space(5))		' Versione Dato Specifico
		Record.Append("0000000000")	' Codice Dato Specifico: compleanno, TipoDato Specifico: uploadFCoup
		Record.Append(CType(TestataOff("DataInizio"), Date).ToString("ddMMyyyy"))	' Data inizio
		Record.Append(CType(TestataOff("DataFine"), Date).ToString("ddMMyyyy"))		' Data fine
		Record.Append("0000")		' Ora inizio validità
		Record.Append("2400")		' Ora fine validità

		' Each bit of CodGGAttivazione gives one character, '1' if set and '0' if not, in the
		' order Giorno1 to Giorno7.
		Dim GiorniSettimana As Byte = CType(TestataOff("CodGGAttivazione"), Byte)
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno1) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno2) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno3) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno4) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno5) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno6) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno7) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If

		Record.Append(Space(2))		' Mese limitazione offerta
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append("00000000000000000000000000000000")	'GRUPPI	'Codice 32
		Record.Append(Space(20))		' Punti richiesti per il tagliando
		Record.Append("0")			' Giorni validità
		Record.Append("0")			' Giorni premio validità
		Record.Append(Space(13))	' Cassa promozionale
		Record.Append(Space(5))	' Amì

		Record.Append("0")			' Numero di premi
		Record.Append(Space(34))		' Filler
		Record.Append("N")			' Unico per cliente
		Record.Append("N")			' Itera continua 
		Record.Append("V")			' Operazione V = DELETE. N.B. Deve essere sempre cancellata 

		Return Record.ToString()
	End Function

	''' <summary>
	''' Builds the FIDOFF header record: offer code and a 40-character description.
	''' </summary>
	Private Function GetRecTestataOfferta(ByVal TestataOff As DataRow) As String
		Dim Record As New System.Text.StringBuilder

		Record.Append("TIN")		' Inizio Record
		Record.Append("IN")			' Tipo dati
		Record.Append(TestataOff("Codice").ToString().Trim.PadRight(10))	' Codice Dato Specifico: codice offerta
		Record.Append(Space(1))	' Codice Dato Specifico: compleanno, TipoDato Specifico: uploadFCoup
		Dim DescrTestata As String = TestataOff("Descrizione").ToString().Trim

		' The description is always exactly 40 characters, cut or padded.
		If DescrTestata.Length > 40 Then
			Record.Append(DescrTestata.Substring(0, 40))		' Descrizione del prezzo
		Else
			Record.Append(TestataOff("Descrizione").ToString().Trim.PadRight(40))		' Descrizione del prezzo
		End If
		
		Record.Append(Space(15))		' ??? Aggiunta spazio tra descrizione e data inizio???

		Return Record.ToString()
	End Function

	''' <summary>
	''' Builds one FIDOFF detail record for a single till code. The promotion block depends on
	''' the detail type.
	''' </summary>
	Private Function GetRecOfferta(ByVal TestataOff As DataRow, ByVal DettaglioOff As DataRow, ByVal ArtCodCassa As DataRow) As String
		Dim Record As New System.Text.StringBuilder

		Dim TipoDettaglio As Enumerati.OffertaDettaglio_Tipo = CType(DettaglioOff("CodTipo"), Enumerati.OffertaDettaglio_Tipo)

		Record.Append("INZ")		' Inizio Record
		Record.Append("IN")		' Tipo dati
		Record.Append(Space(10))	' Vuoto
		' Fixed and variable price details are tagged SCO and all other types ART.
		If TipoDettaglio = Enumerati.OffertaDettaglio_Tipo.PrezzoFisso OrElse TipoDettaglio = Enumerati.OffertaDettaglio_Tipo.PrezzoVariab Then
			Record.Append("SCO")		' PLU
		Else
			Record.Append("ART")		' Secondo segnalazione Int. il termin eART faceva riferimento ai PLU non ai noStra article
		End If

		' Unlike GetRecUpdArt, this always left-pads the code with zeros, whatever its
		' CodTipo.
		Record.Append(ArtCodCassa("Codice").ToString.Trim.PadLeft(20, "0"c))	' Codice PLU, oppure codice prezzo o sconto a seconda del TipoDato Specifico
		Record.Append(TestataOff("Codice").ToString().Trim.PadRight(10))		' Ogni cliente ha il sio codice. Nel nostro caso coincide con il codice offerta (max 10cifre)

		Record.Append("0")			' Versione Dato Specifico
		Dim TessCodCategoria As String = TestataOff("CodCategoriaTessFid").ToString()
		' An empty category gives five spaces. Otherwise it is right-aligned in five.
		If (String.IsNullOrEmpty(TessCodCategoria)) Then
			Record.Append(Space(5))		' Codice Dato Specifico: compleanno, TipoDato Specifico: uploadFCoup
		Else
			Record.Append(TessCodCategoria.PadLeft(5))		' Codice Dato Specifico: compleanno, TipoDato Specifico: uploadFCoup
		End If
		Record.Append("0000000000")	' Compleanno
		Record.Append(CType(TestataOff("DataInizio"), Date).ToString("ddMMyyyy"))	' Data inizio
		Record.Append(CType(TestataOff("DataFine"), Date).ToString("ddMMyyyy"))		' Data fine
		Record.Append("0000")		' Ora inizio validità
		Record.Append("2359")		' Ora fine validità

		Dim GiorniSettimana As Byte = CType(TestataOff("CodGGAttivazione"), Byte)
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno1) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno2) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno3) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno4) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno5) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno6) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If
		If (GiorniSettimana And Enumerati.OffertaTestata_CodGGAttivazione.Giorno7) Then
			Record.Append("1")
		Else
			Record.Append("0")
		End If

		' A detail type not listed here appends no promotion block. Its record is then 34
		' characters shorter (2+8+8+8+8).
		Select Case TipoDettaglio
			Case Enumerati.OffertaDettaglio_Tipo.SconPerc					' Percentuale FP 1 La percentuale è in punti

				Record.Append("LQ")		' Promotion Identifier
				Record.Append("00000000")						' QI max value numerico
				Record.Append("99999999")						' QI min value numerico
				Record.Append("00000001")						' QI step value numerico
				' The percentage is in hundredths and truncated: 12.5 becomes 1250,
				' written as "00001250".
				Record.Append((Math.Truncate(CDec(DettaglioOff("ValRicompensa")) * 100)).ToString("00000000"))	' Promotion reduction value É la percentuale di sconto espressa in Centesimi

			Case Enumerati.OffertaDettaglio_Tipo.SconoValore				' Bunddle Fixed price
				Record.Append("BQ")											' Promotion Identifier
				' CInt rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
				Record.Append(CInt(DettaglioOff("ValAtt")).ToString("00000000"))	' QI max value numerico	'16.05.2018 Da decimale a intero
				Record.Append("99999999")									' QI min value numerico
				Record.Append(CInt(DettaglioOff("ValAttStep")).ToString("00000000"))	' QI step value numerico
				' The value is in hundredths and truncated: 1.99 becomes "00000199", and 1.999
				' also gives "00000199".
				Record.Append((Math.Truncate(CDec(DettaglioOff("ValRicompensa")) * 100)).ToString("00000000"))	' Promotion reduction value

			Case Enumerati.OffertaDettaglio_Tipo.SommaValore				' Bunddle Discount off
				Record.Append("SQ")
				Record.Append(CInt(DettaglioOff("ValAtt")).ToString("00000000"))	' QI max value numerico
				Record.Append("99999999")	' QI min value numerico
				Record.Append(CInt(DettaglioOff("ValAttStep")).ToString("00000000"))	' QI step value numerico
				Record.Append((Math.Truncate(CDec(DettaglioOff("ValRicompensa")) * 100)).ToString("00000000"))	' Promotion reduction value

			Case Enumerati.OffertaDettaglio_Tipo.SommaPerc				' Bunddle Percent off
				Record.Append("AQ")		' Promotion Identifier
				Record.Append(CInt(DettaglioOff("ValAtt")).ToString("00000000"))		' QI max value numerico
				Record.Append("99999999")	' QI min value numerico
				Record.Append(CInt(DettaglioOff("ValAttStep")).ToString("00000000"))	' QI step value numerico
				Record.Append(CDec(DettaglioOff("ValRicompensa")).ToString("00000000"))		' Promotion reduction value

			Case Enumerati.OffertaDettaglio_Tipo.PrezzoFisso
				Record.Append("BV")			' Promotion Identifier
				Record.Append("00000000")									' QI max value numerico
				Record.Append("99999999")									' QI min value numerico
				Record.Append("00000000")									' QI step value numerico
				Record.Append("00000000")									' Promotion reduction value

			Case Enumerati.OffertaDettaglio_Tipo.PrezzoVariab
				Record.Append("PV")											' Promotion Identifier
				Record.Append("00000000")									' QI max value numerico
				Record.Append("99999999")									' QI min value numerico
				Record.Append("00000000")										' QI step value numerico
				Record.Append("00000000")									' Promotion reduction value

		End Select

		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append("00000000000000000000000000000000")	':00000000 Quello sopra
		Record.Append(DettaglioOff("CodOffertaCassa").ToString.Trim.PadRight(20))	' Codice Dato Specifico: codice dati FP di sceonto, uploadFCoup
		Record.Append("0")			' Uso multiplo
		Record.Append(Space(1))		' Versione Dato Specifico
		Record.Append(Space(13))	' Cassa promozionale
		Record.Append(Space(5))		' Amì

		Record.Append("0")			' Numero di premi
		Record.Append(Space(34))		' Filler

		'	Integrazione Premi CRM
		Record.Append(Space(1))
		Record.Append(Space(1))

		'	fine premi
		Record.Append("Q")			' Modalità di collegamento agli sconti
		Record.Append("99999999")	' Quantint quando sono previsti più vincoli
		Record.Append(Space(2))		' Mese limitazione offerta
		Record.Append(Space(8))		' Versione dato sconto


		Return Record.ToString()
	End Function

	''' <summary>
	''' Writes an item record and an offer record for each non-ACQ till code of each article in
	''' the detail, and collects the article IDs written.
	''' </summary>
	Private Sub ApplicaOffertaDettaglio(ByRef TestataOff As DataRow, ByRef DettaglioOff As DataRow, ByRef IDArtVariazioni() As Integer)
		Dim ClusterPrezzi As Integer = CType(TestataOff("IDClusterPrezzi"), Integer)
		Dim IDPVAttivazione() As String = TestataOff("IDPVAttivazione").ToString().Split("|"c)

		' The offer applies only when its price cluster equals the store's and the store ID
		' matches one entry of the pipe-separated IDPVAttivazione exactly. For example,
		' "3|7|12" matches store 7. An empty field splits into one empty entry and never
		' matches.
		If (ClusterPrezzi = PuntoVendita.IDClusterPrezzi AndAlso Array.IndexOf(IDPVAttivazione, PuntoVendita.ID.ToString) <> -1) Then
			Dim CodStatoTestata As Enumerati.OffertaTestata_Stato = CType(TestataOff("CodStato"), Enumerati.OffertaTestata_Stato)
			Dim CodTipoDettagio As Enumerati.OffertaDettaglio_Tipo = CType(DettaglioOff("CodTipo"), Enumerati.OffertaDettaglio_Tipo)
			Dim CodTipoEntitaAnag As Enumerati.OffertaDettaglio_CodTipoEntitaAnag = CType(DettaglioOff("CodTipoEntitaAnag"), Enumerati.OffertaDettaglio_CodTipoEntitaAnag)
			Dim CodStatoDettaglio As Enumerati.OffertaDettaglio_CodStato = CType(DettaglioOff("CodStato"), Enumerati.OffertaDettaglio_CodStato)

		
			Select Case CodTipoEntitaAnag
				Case Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArticoliClienti, Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArticoliFornitori, Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articoli

					For Each dtrArticolo As DataRow In DettaglioOff.GetChildRows("TableRelName_DettaglioOff_Articoli")
						For Each dtrArtCodCassa As DataRow In dtrArticolo.GetChildRows("Articoli_CodiciCassa")

							' Codes of type ACQ produce neither an article record nor an offer
							' record.
							If (CType(dtrArtCodCassa("CodTipo"), Short) = Enumerati.ArtCodiceCassa_Tipo.ACQ) Then Continue For

							Dim PrezzoVendOff As Decimal
							' An exhausted header or a blocked detail still produces both
							' records. Only the offer price passed on becomes zero.
							If ((CodStatoTestata = Enumerati.OffertaTestata_Stato.Esaurita) OrElse (CodStatoDettaglio = Enumerati.OffertaDettaglio_CodStato.Bloccata)) Then
								PrezzoVendOff = Decimal.Zero
							Else
								Select Case CodTipoDettagio
									Case Enumerati.OffertaDettaglio_Tipo.SconPerc, Enumerati.OffertaDettaglio_Tipo.SconoValore, Enumerati.OffertaDettaglio_Tipo.SommaValore, Enumerati.OffertaDettaglio_Tipo.SommaPerc : PrezzoVendOff = CDec(DettaglioOff("PrezzoVend"))
									Case Else : PrezzoVendOff = Decimal.Zero
								End Select
							End If

							'Stampo il record di variazione articolo elettronica E invent
							swVarArt.WriteLine(Me.GetRecUpdArt(dtrArticolo, dtrArtCodCassa, PrezzoVendOff))

							swOfferte.WriteLine(GetRecOfferta(TestataOff, DettaglioOff, dtrArtCodCassa))

							' IDArtVariazioni is passed ByRef, so the caller sees it grow.
							' Each article is added once however many till codes or details it
							' has. On the empty starting array GetUpperBound(0) is -1, so the
							' first ReDim gives length 1 and writes index 0.
							If (Array.IndexOf(IDArtVariazioni, CType(dtrArticolo("IDArt"), Integer)) = -1) Then
								ReDim Preserve IDArtVariazioni(IDArtVariazioni.GetUpperBound(0) + 1)
								IDArtVariazioni(IDArtVariazioni.GetUpperBound(0)) = CType(dtrArticolo("IDArt"), Integer)
							End If
						Next
					Next
			End Select
		End If
		' Every detail reaching this point is marked DaEscludereDaVarianti, including details
		' skipped by the store check or by an entity type outside the article cases, so none
		' of them is picked up again.
		DettaglioOff("CodStato") = Enumerati.OffertaDettaglio_CodStato.DaEscludereDaVarianti.ToString("D")
	End Sub

	''' <summary>
	''' Writes the offers first and then the remaining selected articles to the two files,
	''' updating the in-memory states of headers, details, till codes and articles.
	''' </summary>
	Public Overrides Sub ApplicaVarArt()
		' Without an article data set nothing is written, not even the offers, and no
		' directory or file is created.
		If (Me._dsVarArt Is Nothing) Then Exit Sub

		Dim drArt As DataRow

		If (Not IO.Directory.Exists(Me.PathExport)) Then IO.Directory.CreateDirectory(Me.PathExport)
		Dim PathVarArt As String = IO.Path.Combine(Me.PathExport, Wincor_Ugalaxy.VarArtFileName)
		Dim PathOfferte As String = IO.Path.Combine(_PathExport, OfferteFileName)


		' The files are opened in append mode, so records from earlier runs stay in the file
		' ahead of the new ones.
		Me.swVarArt = New System.IO.StreamWriter(PathVarArt, True)
		Try
		Me.swOfferte = New System.IO.StreamWriter(PathOfferte, True)

		Log.WriteLog(Log.LevelType.Information, Log.LoggerType.Label, "Inizio scrittura flusso offerte.")

		'Array in memoria degli articoli che devo aggiornare
		Dim IDArtVariazioni() As Integer = New Integer() {}
		Dim CodStato(2) As String
		CodStato(0) = Enumerati.OffertaTestata_Stato.DaVariare.ToString("D")
		CodStato(1) = Enumerati.OffertaTestata_Stato.Nuova.ToString("D")
		CodStato(2) = Enumerati.OffertaTestata_Stato.Esaurita.ToString("D")
		' This builds "CodStato IN (a,b,c)" from the numeric enum values, so only headers that
		' are DaVariare, Nuova or Esaurita are exported.
		Dim filtro As String = "CodStato" & " IN (" & String.Join(",", CodStato) & ")"
		For Each drTestataOff As DataRow In _dsOfferte.Tables("OffertaTestata").Select(filtro)
			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.Label, "Inizio scrittura Offerte ID " & drTestataOff("IDOffertaTestata").ToString)
			' Every exported offer starts with its own delete record (operation V), followed
			' by its header and then its detail records, in that order.
			Me.swOfferte.WriteLine(GetRecDelOfferta(drTestataOff))
			Me.swOfferte.WriteLine(GetRecTestataOfferta(drTestataOff))

			For Each drDettaglioOff As DataRow In drTestataOff.GetChildRows("TestateOff_DettaglioOff")
				Me.ApplicaOffertaDettaglio(drTestataOff, drDettaglioOff, IDArtVariazioni)
			Next

			' After its records are written, a header leaves the three states selected by the
			' filter. DaVariare and Nuova become Variata, and Esaurita becomes
			' DaEscludereDaVarianti, so the next run does not resend it.
			Select Case CType(drTestataOff("CodStato"), Enumerati.OffertaTestata_Stato)
				Case Enumerati.OffertaTestata_Stato.DaVariare, Enumerati.OffertaTestata_Stato.Nuova : drTestataOff("CodStato") = Enumerati.OffertaTestata_Stato.Variata.ToString("D")
				Case Enumerati.OffertaTestata_Stato.Esaurita : drTestataOff("CodStato") = Enumerati.OffertaTestata_Stato.DaEscludereDaVarianti.ToString("D")
			End Select
			Log.WriteLog(Log.LevelType.Information, Log.LoggerType.Label, "Fine scrittura Offerte ID " & drTestataOff("IDOffertaTestata").ToString)
		Next

		Log.WriteLog(Log.LevelType.Information, Log.LoggerType.Label, "Fine scrittura flusso offerte.")

		For Each drArt In _dsVarArt.Tables("Articolo").Rows
			' An article already written during the offer pass gets no plain update record
			' below. Adding the rest to the array afterwards means a second row with the same
			' IDArt in this table is also treated as already written.
			Dim GiaModificato As Boolean = (Array.IndexOf(IDArtVariazioni, CType(drArt("IDArt"), Integer)) <> -1)
			Dim Selection As Boolean = CType(drArt("Selection"), Boolean)

			If (Not GiaModificato) Then
				ReDim Preserve IDArtVariazioni(IDArtVariazioni.GetUpperBound(0) + 1)
				IDArtVariazioni(IDArtVariazioni.GetUpperBound(0)) = CType(drArt("IDArt"), Integer)
			End If

			For Each drArtCodCassa As DataRow In drArt.GetChildRows("Articoli_CodiciCassa")
				If (Selection) Then
					' Eliminata codes produce no record, but they are still marked as
					' processed on the next line like every other code of a selected article.
					If (Not GiaModificato AndAlso CType(drArtCodCassa("CodStato"), Short) <> Enumerati.ArtCodiceCassa_Stato.Eliminata) Then Me.swVarArt.WriteLine(Me.GetRecUpdArt(drArt, drArtCodCassa))
					drArtCodCassa("CodStato") = Enumerati.ArtCodiceCassa_Stato.DaEscludereDaVarianti.ToString("D")
				End If
			Next
			If (Selection) Then drArt("CodStato") = Enumerati.Articolo_CodStato.DaEscludereDaVarianti.ToString("D")
		Next

		Finally
		Me.swVarArt.Close()
		Me.swVarArt.Dispose()
		Me.swVarArt = Nothing

		If (Me.swOfferte IsNot Nothing) Then
			Me.swOfferte.Close()
			Me.swOfferte.Dispose()
			Me.swOfferte = Nothing
		End If
		End Try

	End Sub

	Public Overrides Sub ApplicaInfoFidelity(ByVal InfoFidelity As System.Data.DataSet)
	End Sub

	Public Overrides Sub ApplicaAliquoteIVA(ByVal AliquoteIVA As System.Data.DataTable)
	End Sub

	Public Overrides Sub ApplicaRepartiCassa(ByVal RepartiCassa As System.Data.DataTable)
	End Sub

	Public Overrides Sub ApplicaClientiFatt(ByVal ClientiFatturazione As System.Data.DataTable)
	End Sub

	Public Overrides Sub ApplicaHoReCaCentriPreparazione(ByVal HoReCaCentriPreparazione As System.Data.DataTable)
	End Sub

	Public Overrides Sub ApplicaHoReCaReparti(ByVal HoReCaReparti As System.Data.DataTable)
	End Sub

End Class
