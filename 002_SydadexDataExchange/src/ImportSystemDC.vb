' Turns the receipts read from point-of-sale data-collect files, or one receipt given as JSON,
' into rows of a fresh dsScontrini dataset: a header per receipt, detail rows for sales, returns,
' offers, modifiers, payments and cash movements, and end-of-day rows with VAT summaries. For each
' receipt GetInfoFromRecord_InizioTrans builds the header in _drTestata, then GetInfoScontrino
' hands each record list to its handler in a fixed order. The handlers share _drTestata,
' _drLastVend, _drEOD and _dtBufferDati. Because of that, sales and returns must be added before
' the records that refer to them, and a fiscal closure before its VAT summaries.
Imports System.IO
Imports Sydadex.Base
Imports Sydadex.Shared
Partial Friend Class ImportSystemDC
    Inherits ImportDC

    ''' <summary>
    ''' Scratch table of Tipo/Valore pairs parsed from an EvoPromo buffer; created on first use and
    ''' cleared on each later call, so it only ever holds the current promotion's sections.
    ''' </summary>
    Private _dtBufferDati As DataTable = Nothing

#Region "Private Metodi"

    ''' <summary>
    ''' End-of-day row of the latest fiscal closure handled; GetInfoFromRecord_ChiusuraFiscale sets
    ''' it, or clears it for an invalid closure, and GetInfoFromRecord_RiepilogoIVA attaches VAT
    ''' summaries only while it is set.
    ''' </summary>
    Private _drEOD As dsScontrini.EODRow
    ''' <summary>
    ''' Reads a fixed-size, NUL-padded char field up to the first NUL, e.g. {'A','B',NUL,'C'} gives
    ''' "AB"; a field with no NUL is taken whole. A Nothing array makes Length throw, and the catch
    ''' turns that into an empty string.
    ''' </summary>
    Private Function DaCharAString(VarDaConvertire() As Char) As String
        Dim strRitorno As String = String.Empty

        Try

            'scansiono la variabile
            For idx As Integer = 0 To VarDaConvertire.Length - 1

                'Se incontro il carattere di fine stringa interrompo il for
                If VarDaConvertire(idx) = ChrW(0) Then
                    ' Everything after the first NUL is dropped, printable characters included.
                    Exit For
                End If

                'Concateno 
                strRitorno += VarDaConvertire(idx)

            Next

            'Restituisco il valore coerto
            Return strRitorno

        Catch ex As Exception
            'Restituico stringa vuota in caso di errore
            Return String.Empty

        End Try

    End Function

    ''' <summary>
    ''' Bits of an offer's vcFlagCause; one value can carry several, e.g. 5 is Cliente plus
    ''' SubtotaleTransazione, and GetInfoFromRecord_Offerta tests them with HasFlag.
    ''' </summary>
    <Flags>
    Private Enum vcFlagCauseValues
        Cliente = 1
        Caso = 2
        SubtotaleTransazione = 4
        NumeroPLU = 8
        AmmontarePLU = 16
        OffertaContingentata = 32
    End Enum

    ''' <summary>
    ''' Dispatches every record list of a receipt whose header row exists. The order matters: sales
    ''' and returns come before prize withdrawals, EvoPromo records and modifiers, which read or
    ''' change those rows, and each closure is handled before the file status and VAT summaries that
    ''' look up its end-of-day row.
    ''' </summary>
    Private Sub GetInfoScontrino(ByRef Scontrino As ConsolidatoreLightFMW2.ScontrinoWithFRW2)
        ' Every card record is passed, but only one with rectag 14 overwrites the header's card
        ' code; with several such records the last one wins.
        For Each Tessera As ConsolidatoreLightFMW2.InfoTesseraCliente In Scontrino.ElencoTessere
            GetInfoFromRecord_Tessera(Tessera)
        Next

        For Each Articolo As ConsolidatoreLightFMW2.Articolo In Scontrino.ElencoArticoli
            GetInfoFromRecord_Vendita(Articolo)
        Next

        For Each Reso As ConsolidatoreLightFMW2.Reso In Scontrino.ElencoResi
            GetInfoFromRecord_Reso(Reso)
        Next

        For Each Offerta As ConsolidatoreLightFMW2.InfoOffertaTradizionale In Scontrino.ElencoOfferte
            GetInfoFromRecord_Offerta(Offerta)
        Next

        For Each EvoPromo As ConsolidatoreLightFMW2.InfoEvoPromo In Scontrino.ElencoEvoPromo
            GetInfoFromRecord_EvoPromo(EvoPromo)
        Next

        For Each Modificatore As ConsolidatoreLightFMW2.InfoModificatoreManuale In Scontrino.ElencoModificatori
            GetInfoFromRecord_Modificatore(Modificatore)
        Next

        For Each Pagamento As ConsolidatoreLightFMW2.InfoPagamento In Scontrino.ElencoPagamenti
            GetInfoFromRecord_Pagamento(Pagamento)
        Next

        ' Runs after sales and returns so each withdrawal retypes the row left in _drLastVend: the
        ' last return if there was any, otherwise the last sale.
        For Each PremioRitirato As ConsolidatoreLightFMW2.InfoRitiro In Scontrino.ElencoPremiRitirati
            GetInfoFromRecord_RitiroPremio(PremioRitirato)
        Next

        For Each PrenotazionePremio As ConsolidatoreLightFMW2.InfoPrenotazione In Scontrino.ElencoPrenotazioniPremi
            GetInfoFromRecord_PrenotazionePremio(PrenotazionePremio)
        Next

        For Each Prelievo As ConsolidatoreLightFMW2.InfoPrelievoVersamento In Scontrino.ElencoPrelievi
            GetInfoFromRecord_Prelievo(Prelievo)
        Next

        For Each Versamento As ConsolidatoreLightFMW2.InfoPrelievoVersamento In Scontrino.ElencoVersamenti
            GetInfoFromRecord_Versamento(Versamento)
        Next

        ' Closure, file-status and VAT-summary records are read only when the receipt carries at
        ' least one closure; with several, _drEOD ends on the last one, so every VAT summary below
        ' attaches to it.
        If Scontrino.ElencoChiusure.Count > 0 Then
            For Each Chiusura As ConsolidatoreLightFMW2.InfoChiusuraFiscale In Scontrino.ElencoChiusure
                GetInfoFromRecord_ChiusuraFiscale(Chiusura)
            Next

            ' Runs after the closures so the end-of-day row it looks up, by register, closure
            ' number and receipt start, can already be in the dataset.
            GetInfoFromRecord_InfoRTFileStatus(Scontrino.RTDatiFileStatus)

            For Each RiepilogoIVA As ConsolidatoreLightFMW2.InfoRTVatStatus In Scontrino.ElencoRTVatStatus
                GetInfoFromRecord_RiepilogoIVA(RiepilogoIVA)
            Next

        End If

        ' Both discount passes run last, once every detail row of the receipt, offers and their
        ' CodiceMIX included, is in the dataset.
        ComputeMixArtDiscount()

        ComputeReceiptDiscount()

    End Sub

    ''' <summary>
    ''' Builds the header row for one receipt, or leaves _drTestata as Nothing so every record
    ''' handler skips the receipt. With the default -1, ImportaScontrino decides by register and
    ''' start time; otherwise only the receipt whose progressive equals NumTransazione is taken.
    ''' </summary>
    Private Sub GetInfoFromRecord_InizioTrans(ByVal Scontrino As ConsolidatoreLightFMW2.ScontrinoWithFRW2, Optional ByVal NumTransazione As Integer = -1)

        ' Cleared first so a skipped receipt can never reuse the previous receipt's header or last
        ' sale row.
        _drTestata = Nothing
        _drLastVend = Nothing

        If NumTransazione = -1 Then
            If Not ImportaScontrino(Scontrino.Cassa.ToString(), Scontrino.DataOraInizioScontrino) Then
                Exit Sub
            End If
        Else
            If Scontrino.HeaderScontrino.vulProgScontrino <> NumTransazione Then
                Exit Sub
            End If
        End If

        ' A receipt already in the dataset with the same register, start and progressive is
        ' removed and rebuilt, so reading the same receipt twice, e.g. from two files in
        ' Normalizza, leaves one header.
        _drTestata = _dsScontrini.Scontrino.FindByCodRegCassaInizioNumTransazione(Scontrino.Cassa.ToString(), Scontrino.DataOraInizioScontrino, Scontrino.HeaderScontrino.vulProgScontrino)
        If _drTestata IsNot Nothing Then
            _dsScontrini.Scontrino.RemoveScontrinoRow(_drTestata)
        End If
        '****** GESTISCO SOLO gli obiettivi INSERIMENTO O AGGIORNAMENTO
        _drTestata = _dsScontrini.Scontrino.NewScontrinoRow
        ' fcValid holds the character code of the validity flag: "V" gives Valido, anything else
        ' Annullato. The enum is formatted with "D" to its number and parsed back into the Int16
        ' column.
        _drTestata.CodStato = Int16.Parse(If(Scontrino.HeaderScontrino.fcValid = AscW("V"), Enumerati.Scontrini_Stato.Valido.ToString("D"), Enumerati.Scontrini_Stato.Annullato.ToString("D")))
        ' Maps the transaction tag to a header type, e.g. tag 7 becomes Reso. An unlisted tag
        ' leaves no header, so the whole receipt is skipped.
        Select Case Scontrino.HeaderScontrino.vcTranstag
            Case 1
                _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Vendita
            Case 3
                _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Pagamento
            Case 4
                _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Prelievo
            Case 5
                _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Apertura
            Case 6
                _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Chiusura
            Case 7
                _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Reso
            Case 16
                _drTestata.CodTipo = 9998  'PER GLI SCONTRINI NO SALE OCCORRE STABILIRE UN CODTIPO SENZA VALORE PRECISO, UN NUMERO FUORI RANGE
            Case Else
                _drTestata = Nothing
                Exit Sub
        End Select
        ' Serial number and operator code come from NUL-padded char fields, cut at the first NUL
        ' by DaCharAString.
        _drTestata.Matricola = DaCharAString(Scontrino.HeaderScontrino.acSerialNumber)
        _drTestata.CodRegCassa = Scontrino.Cassa.ToString
        _drTestata.NumTransazione = Scontrino.HeaderScontrino.vulProgScontrino
        ' Only sale and return receipts carry a fiscal number; every other type stores 0.
        If _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Vendita _
           OrElse _drTestata.CodTipo = Enumerati.Scontrini_Tipo.Reso Then
            _drTestata.NumFiscale = Scontrino.HeaderScontrino.vulScontrino
        Else
            _drTestata.NumFiscale = 0
        End If
        _drTestata.CodOperatoreRegCassa = DaCharAString(Scontrino.HeaderScontrino.acCodOp)
        _drTestata.Inizio = Scontrino.DataOraInizioScontrino
        _drTestata.Fine = Scontrino.DataOraFineScontrino
        ' Default card code from the first card record, empty when there is none;
        ' GetInfoFromRecord_Tessera may replace it later.
        _drTestata.CodTessera = If(Scontrino.ElencoTessere.Count = 0, String.Empty, DaCharAString(Scontrino.ElencoTessere(0).acCode))
        _drTestata.NumPezzi = Scontrino.ContatorePezzi
        _drTestata.Totale = CDec(Scontrino.TotaleScontrino)
        _drTestata.Resto = CDec(Scontrino.TrailerScontrino.vdChange)
        ' Always starts at -1; no method of this file changes it.
        _drTestata.IDScontrinoRef = -1
        _drTestata.Imposta = Decimal.Zero
        If _drTestata IsNot Nothing Then
            _dsScontrini.Scontrino.AddScontrinoRow(_drTestata)
        End If
    End Sub

    Private Sub GetInfoFromRecord_Tessera(ByVal Tessera As ConsolidatoreLightFMW2.InfoTesseraCliente)
        If _drTestata IsNot Nothing Then
            If Tessera.vcRectag = 14 Then
                _drTestata.CodTessera = DaCharAString(Tessera.acCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one sale detail row per article and remembers it in _drLastVend for a following prize
    ''' withdrawal.
    ''' </summary>
    Private Sub GetInfoFromRecord_Vendita(ByVal Articolo As ConsolidatoreLightFMW2.Articolo)
        If _drTestata IsNot Nothing Then

            ' An article whose validity is NUL writes no row and leaves _drLastVend unchanged.
            If Articolo.Validita <> vbNullChar Then
                Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

                ' IDScontrino is read from the header after it has been added to the dataset, so
                ' the detail row joins that receipt.
                drDettaglio.IDScontrino = _drTestata.IDScontrino

                'Dati di Apertura
                drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Vendita.ToString("D"))
                ' Here validity is a Char compared with "V"c, not the numeric fcValid the header
                ' uses.
                drDettaglio.CodStato = Int16.Parse(If(Articolo.Validita.Equals("V"c), _
                                                      Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"), _
                                                      Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D")))

                'Stabilisce il codice articolo
                drDettaglio.Codice = Articolo.CodicePlu

                drDettaglio.Descrizione = Articolo.Descrizione

                ' Calcolo importi
                drDettaglio.AliquotaIVA = CDec(Articolo.Iva)
                ' Unit amount times quantity, rounded to cents with halves away from zero; e.g.
                ' 2.49 × 0.355 = 0.88395 gives 0.88, and 0.125 would give 0.13.
                drDettaglio.Importo = Math.Round(CDec(Articolo.VdAmount * Articolo.Quantita), 2, MidpointRounding.AwayFromZero)

                'Stabilisco la quantita e il peso
                If Articolo.Quantita - Math.Truncate(Articolo.Quantita) = 0 Then
                    drDettaglio.Quantita = CInt(Articolo.Quantita)
                    drDettaglio.Peso = Articolo.PesoPlu
                Else
                    drDettaglio.Quantita = 1
                    drDettaglio.Peso = Articolo.Quantita
                End If

                drDettaglio.CodRepartoCassa = Articolo.Reparto

                'Stabilisce Input
                drDettaglio.CodTipoInput = Int16.Parse(If(Articolo.InputSourceBCR() = 1, _
                                                          Enumerati.ScontrinoDettaglio_TipoInput.Bar_Code_Scanning.ToString("D"), _
                                                          Enumerati.ScontrinoDettaglio_TipoInput.Manuale.ToString("D")))

                'Tipo prezzo 
                drDettaglio.CodTipoPrezzo = Int16.Parse(If(Articolo.PrezzoManuale = 1, _
                                                           Enumerati.ScontrinoDettaglio_TipoPrezzo.Digitato.ToString("D"), _
                                                           Enumerati.ScontrinoDettaglio_TipoPrezzo.Listino.ToString("D")))

                'Tipo offerta
                drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Valore_nullo.ToString("D"))

                'Stabilisce i bollini riferiti al plu
                If Articolo.BolliniRegalati <> 0 Then
                    'Gestione punti a riga
                    drDettaglio.Punti = Articolo.BolliniRegalati
                    drDettaglio.CodRaccoltaFid = Articolo.CodicePromozioneFidelity.ToString

                ElseIf Articolo.BolliniSpesi <> 0 Then
                    'Gestione punti spesi a riga
                    drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.PuntiFidelity.ToString("D"))
                    ' Spent points turn the row into a PuntiFidelity row and are stored negative,
                    ' e.g. 50 spent gives -50; points given win when both are set, since they are
                    ' tested first.
                    drDettaglio.Punti = -1 * Articolo.BolliniSpesi
                    drDettaglio.CodRaccoltaFid = Articolo.CodicePromozioneFidelity.ToString

                Else
                    drDettaglio.Punti = 0
                    drDettaglio.CodRaccoltaFid = String.Empty

                End If

                'Calcola se ci sono legami a Offerte
                Dim arrCodiciMIX() As String = {}
                ' Collects the non-zero offer codes, quantity links first and amount links second,
                ' growing the array by one slot for each.
                For Each iI As Integer In Articolo.LegameOfferteInQuantita
                    If iI <> 0 Then
                        ReDim Preserve arrCodiciMIX(arrCodiciMIX.GetUpperBound(0) + 1)
                        arrCodiciMIX(arrCodiciMIX.GetUpperBound(0)) = iI.ToString
                    End If
                Next

                For Each iI As Integer In Articolo.LegameOfferteInAmmontare
                    If iI <> 0 Then
                        ReDim Preserve arrCodiciMIX(arrCodiciMIX.GetUpperBound(0) + 1)
                        arrCodiciMIX(arrCodiciMIX.GetUpperBound(0)) = iI.ToString
                    End If
                Next

                ' Codes are wrapped and separated by pipes, e.g. quantity links {12, 0} and amount
                ' link {7} give "|12|7|", so a code can be searched as "|12|" without matching
                ' "|112|"; with no codes the field is empty.
                drDettaglio.CodiceMIX = If(arrCodiciMIX.Length = 0, String.Empty, String.Format("|{0}|", String.Join("|", arrCodiciMIX)))


                'Stabilisce gli elementi legati all'offerta in quantità e spesa fissa
                Dim arrInfoDC() As String = {String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, _
                                             String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty,
                                             String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty}


                'Inserisco gli elementi legati all'offerta in quantità
                If Articolo.LegameOfferteInQuantita.Count > 0 Then
                    ' Quantity links fill slots 0 to 9 and amount links slots 10 to 29 of the
                    ' 30-slot array, zeros included, so the layout holds up to ten and twenty
                    ' codes.
                    For idx As Integer = 0 To Articolo.LegameOfferteInQuantita.Count - 1
                        arrInfoDC(idx) = Articolo.LegameOfferteInQuantita(idx).ToString
                    Next
                End If

                'Stabilisce gli elementi legati all'offerta in spesa fissa
                If Articolo.LegameOfferteInAmmontare.Count > 0 Then
                    For idx As Integer = 0 To Articolo.LegameOfferteInAmmontare.Count - 1
                        arrInfoDC(idx + 10) = Articolo.LegameOfferteInAmmontare(idx).ToString
                    Next
                End If

                ' Always 30 fields joined by pipes; with {12, 0} and {7} the text starts "12|0|"
                ' and has "7" as the eleventh field.
                drDettaglio.InfoDC = String.Join("|", arrInfoDC)
                ' NumRiga is the record's position in the receipt; modifiers of type 12 and 14
                ' find their target row by it.
                drDettaglio.NumRiga = Articolo.ProgressivoNelloScontrino
                _drLastVend = drDettaglio
                _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)

            End If
        End If
    End Sub

    ''' <summary>
    ''' A withdrawn prize adds no row of its own: it retypes the last sale or return row as
    ''' RitiroPremio, and does nothing when there is none. Several withdrawals retype that same row.
    ''' </summary>
    Private Sub GetInfoFromRecord_RitiroPremio(ByVal InfoPremioRitirato As ConsolidatoreLightFMW2.InfoRitiro)
        If _drLastVend IsNot Nothing Then
            _drLastVend.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.RitiroPremio.ToString("D"))
        End If
    End Sub

    ''' <summary>
    ''' Adds a prize reservation as a row worth no money whose points are the negative prize cost,
    ''' e.g. a cost of 200 gives -200; VAT, register department and collection code come from
    ''' ArtCodiciCassa by prize code.
    ''' </summary>
    Private Sub GetInfoFromRecord_PrenotazionePremio(ByVal InfoPrenotazione As ConsolidatoreLightFMW2.InfoPrenotazione)
        If _drTestata IsNot Nothing Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

            drDettaglio.IDScontrino = _drTestata.IDScontrino
            drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.PrenotazionePremio.ToString("D"))
            drDettaglio.CodStato = Int16.Parse(If(InfoPrenotazione.fcValid = AscW("V"), _
                                                  Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"), _
                                                  Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D")))

            ' Codice (Codice premio)
            drDettaglio.Codice = DaCharAString(InfoPrenotazione.acCode)

            ' Descrizione 
            drDettaglio.Descrizione = DaCharAString(InfoPrenotazione.acDesc)

            ' Quantita
            drDettaglio.Quantita = CInt(InfoPrenotazione.vlQty)

            ' Peso
            drDettaglio.Peso = 0

            ' CodTipoInput
            drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Bar_Code_Scanning.ToString("D"))

            ' Tipo prezzo
            drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Listino.ToString("D"))

            drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Valore_nullo.ToString("D"))
            'punti
            drDettaglio.Punti = -1 * CInt(InfoPrenotazione.vlCosto)
            'importo
            drDettaglio.Importo = 0

            drDettaglio.NumRiga = InfoPrenotazione.ProgressivoNelloScontrino


            ' Recupera le info aggiuntive dai banconi
            Dim dr As DataRow = ArtCodiciCassa.Rows.Find(drDettaglio.Codice)
            If dr Is Nothing Then
                Throw New Exception("Codice Cassa Articolo Premio Fidelity non presente in archivio")
            End If
            drDettaglio.AliquotaIVA = CDec(dr("AliquotaIVA"))
            drDettaglio.CodRepartoCassa = dr("CodRepCassa").ToString()
            ' The collection code is trimmed; department and VAT are copied as they are.
            drDettaglio.CodRaccoltaFid = dr("CodRaccoltaFid").ToString().Trim()

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)

        End If
    End Sub

    ''' <summary>
    ''' Adds one row per EvoPromo record with the promotion title and a negative amount; for cascade
    ''' discounts it also stamps the promotion code onto the valid sale rows the buffer lists.
    ''' </summary>
    Private Sub GetInfoFromRecord_EvoPromo(ByVal EvoPromo As ConsolidatoreLightFMW2.InfoEvoPromo)

        If _drTestata IsNot Nothing Then

            ' The scratch table is built once and reused; Clear drops the previous promotion's
            ' pairs.
            If _dtBufferDati Is Nothing Then
                _dtBufferDati = New DataTable
                _dtBufferDati.BeginInit()
                _dtBufferDati.Columns.Add("Tipo", GetType(String))
                _dtBufferDati.Columns.Add("Valore", GetType(String))
                _dtBufferDati.EndInit()
            Else
                _dtBufferDati.Clear()
            End If

            ' The buffer is a list of sections separated by "!", each "Tipo_Valore"; e.g.
            ' "T_Title!a_123!a_456" yields (T, Title), (a, 123) and (a, 456). A section without
            ' exactly one underscore, such as "a_1_2", is skipped.
            Dim arrSectionData() As String = Split(DaCharAString(EvoPromo.BufferDati), "!")
            Dim SectionValues() As String
            _dtBufferDati.BeginLoadData()
            For x As Integer = 0 To arrSectionData.GetUpperBound(0)
                SectionValues = arrSectionData(x).Split("_"c)
                If SectionValues.Length = 2 Then
                    _dtBufferDati.Rows.Add(SectionValues(0), SectionValues(1))
                End If
            Next x
            _dtBufferDati.EndLoadData()

            'Carico i dati del record
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
            drDettaglio.IDScontrino = _drTestata.IDScontrino

            ' Descrizione Offerta (Titolo promozione)
            drDettaglio.Descrizione = _dtBufferDati.Select("Tipo = 'T'")(0)("Valore").ToString()
            ' Promotion rows carry no VAT; the title line just above needs a T section in the
            ' buffer, since an empty Select result cannot be indexed.
            drDettaglio.AliquotaIVA = 0

            ' Stato Offerta
            drDettaglio.CodStato = Int16.Parse(If(EvoPromo.fcValid = AscW("V"), _
                                                  Enumerati.ScontrinoDettaglio_Stato.Valido, _
                                                  Enumerati.ScontrinoDettaglio_Stato.Annullato).ToString("D"))

            ' Tipo offerta
            Select Case EvoPromo.Tipo
                ' Cascade discount: no code, department -1, and the promotion value with its sign
                ' flipped, e.g. Valore 1.20 gives -1.20.
                Case 4 'Sconto a cascata
                    drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Sconto_a_cascata.ToString("D"))
                    drDettaglio.Codice = String.Empty
                    drDettaglio.CodRepartoCassa = "-1"

                    'Tipo prezzo Offerta valore nullo
                    drDettaglio.Punti = 0
                    drDettaglio.CodRaccoltaFid = String.Empty
                    drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Descrizione_Promozionale.ToString("D"))

                    drDettaglio.CodiceMIX = DaCharAString(EvoPromo.acCodice)
                    drDettaglio.Importo = -1 * CDec(EvoPromo.Valore)

                    ' Recupera gli items selezionati da inserire i legame al MIX
                    Dim sFilterArticoliConLegameMIX As String = String.Empty
                    ' Builds a quoted list of the article codes in the a sections for an IN
                    ' clause; quotes inside a code are doubled, as DataTable expressions require,
                    ' e.g. 123 and O'K give '123','O''K'.
                    For Each drArt In _dtBufferDati.Select("Tipo = 'a'")
                        If Not String.IsNullOrEmpty(sFilterArticoliConLegameMIX) Then
                            sFilterArticoliConLegameMIX &= ","
                        End If
                        sFilterArticoliConLegameMIX &= String.Format("'{0}'", drArt("Valore").ToString().Replace("'", "''"))
                    Next

                    If Not String.IsNullOrEmpty(sFilterArticoliConLegameMIX) Then
                    ' Limits the match to valid sale rows of this receipt whose code is in the
                    ' list, e.g. [IDScontrino] = 5 AND [CodTipo] = … AND [Codice] IN ('123'). With
                    ' no a sections no row is touched.
                    sFilterArticoliConLegameMIX = String.Format("[{0}] = {1} AND ", _
                                                               NameOf(dsScontrini.ScontrinoDettaglioRow.IDScontrino), _
                                                               _drTestata.IDScontrino) & _
                                                  String.Format("[{0}] = {1:D} AND ", _
                                                                NameOf(dsScontrini.ScontrinoDettaglioRow.CodTipo), _
                                                                Enumerati.ScontrinoDettaglio_Tipo.Vendita) & _
                                                  String.Format("[{0}] = {1:D} AND ", _
                                                                NameOf(dsScontrini.ScontrinoDettaglioRow.CodStato), _
                                                                Enumerati.ScontrinoDettaglio_Stato.Valido) & _
                                                  String.Format("[{0}] IN ({1})", _
                                                                NameOf(dsScontrini.ScontrinoDettaglioRow.Codice), _
                                                                sFilterArticoliConLegameMIX)

                    ' Each matching row's CodiceMix is replaced by the promotion code between
                    ' pipes, dropping the codes the sale handler put there; only sale rows already
                    ' added can match, which the call order in GetInfoScontrino ensures.
                    For Each drArt As DataRow In _dsScontrini.ScontrinoDettaglio.Select(sFilterArticoliConLegameMIX, NameOf(dsScontrini.ScontrinoDettaglioRow.NumRiga))
                        drArt("CodiceMix") = String.Format("|{0}|", drDettaglio.CodiceMIX)
                    Next
                    End If
                ' Types 13 and 15 and types 14 and 16 build the same row apart from
                ' CodTipoOfferta: fixed-spend discount versus prize article.
                Case 13, 15
                    drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Senza.ToString("D"))
                    drDettaglio.Codice = String.Empty
                    drDettaglio.CodRepartoCassa = "-1"

                    'Tipo prezzo Offerta valore nullo
                    drDettaglio.Punti = 0
                    drDettaglio.CodRaccoltaFid = String.Empty
                    drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Sconto_Spesa_Fissa.ToString("D"))
                    drDettaglio.CodiceMIX = DaCharAString(EvoPromo.acCodice)
                    drDettaglio.Importo = -1 * CDec(EvoPromo.Valore)
                Case 14, 16
                    drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Senza.ToString("D"))
                    drDettaglio.Codice = String.Empty
                    drDettaglio.CodRepartoCassa = "-1"

                    'Tipo prezzo Offerta valore nullo
                    drDettaglio.Punti = 0
                    drDettaglio.CodRaccoltaFid = String.Empty
                    drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Articolo_Premio.ToString("D"))

                    drDettaglio.CodiceMIX = DaCharAString(EvoPromo.acCodice)
                    drDettaglio.Importo = -1 * CDec(EvoPromo.Valore)
                ' Any other promotion type throws, and no row is added for it.
                Case Else
                    Throw New Exception("Tipologia offerta EvoPromo non gestita.")
            End Select

            ' CodTipoInput
            drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Non_Noto.ToString("D"))

            ' Tipo prezzo
            drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Non_Noto.ToString("D"))

            ' Promotion rows always count one piece with no weight.
            drDettaglio.Quantita = 1
            drDettaglio.Peso = Decimal.Zero

            drDettaglio.NumRiga = EvoPromo.ProgressivoNelloScontrino

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
        End If

    End Sub

    ''' <summary>
    ''' Adds a row for each manual modifier flagged V; any other modifier writes nothing, whereas
    ''' sales, returns and payments keep cancelled rows as Annullato. The type picks the row kind,
    ''' and the amount is copied with its sign.
    ''' </summary>
    Private Sub GetInfoFromRecord_Modificatore(ByVal Modificatore As ConsolidatoreLightFMW2.InfoModificatoreManuale)
        If _drTestata IsNot Nothing Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

            drDettaglio.IDScontrino = _drTestata.IDScontrino
            drDettaglio.Descrizione = DaCharAString(Modificatore.acDesc)
            drDettaglio.AliquotaIVA = Decimal.Zero

            ' Gestione Validita a riga
            If Modificatore.fcValid = AscW("V") Then

                drDettaglio.CodStato = Int16.Parse(Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))

                Select Case Modificatore.vsType
                    ' Types 2 and 4 are always Modificatore_Manuale, whatever the sign of the
                    ' result.
                    Case 2, 4

                        'Dati Senza
                        drDettaglio.CodTipo = 998
                        drDettaglio.CodiceMIX = String.Empty
                        drDettaglio.Codice = String.Empty
                        drDettaglio.CodRepartoCassa = "-1"
                        drDettaglio.Punti = 0
                        drDettaglio.CodRaccoltaFid = String.Empty

                        'Dati importo
                        drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Modificatore_Manuale.ToString("D"))
                        drDettaglio.Importo = CDec(Modificatore.vdResult)

                    ' Here the sign decides the offer type: vdResult -1.50 gives
                    ' Sconto_Spesa_Fissa, +1.50 gives Modificatore_Manuale.
                    Case 1, 3, 11, 13

                        'Dati Senza
                        drDettaglio.CodTipo = 998
                        drDettaglio.CodiceMIX = String.Empty
                        drDettaglio.Codice = String.Empty
                        drDettaglio.CodRepartoCassa = "-1"
                        drDettaglio.Punti = 0
                        drDettaglio.CodRaccoltaFid = String.Empty

                        'Dati importo
                        drDettaglio.Importo = CDec(Modificatore.vdResult)
                        drDettaglio.CodTipoOfferta = Int16.Parse(If(drDettaglio.Importo < 0, _
                                                                    Enumerati.OffertaDettaglio_Tipo.Sconto_Spesa_Fissa.ToString("D"), _
                                                                    Enumerati.OffertaDettaglio_Tipo.Modificatore_Manuale.ToString("D")))

                    ' Types 12 and 14 point at an earlier row of the receipt by NumRiga. When it
                    ' is found, the discount copies its code, department and VAT and becomes a
                    ' cascade discount; otherwise it falls back to the same 998 row as the other
                    ' types.
                    Case 12, 14

                        ' INFORMAZIONI SUL DETTAGLIO PRECEDENTE (A CUI RIFERISCE IL MODIFICATORE) 
                        Dim RecPrevItem As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.FindByIDScontrinoNumRiga(_drTestata.IDScontrino, CInt(Modificatore.vulPrevItemPointer))

                        'Determino il tipo messo a riferimento.
                        If RecPrevItem IsNot Nothing Then
                            'Riprendo il codice del Riferimento
                            drDettaglio.Codice = RecPrevItem.Codice
                            drDettaglio.CodRepartoCassa = RecPrevItem.CodRepartoCassa

                            'Assegno codice al Riferimento
                            drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Sconto_a_cascata.ToString("D"))
                            drDettaglio.AliquotaIVA = RecPrevItem.AliquotaIVA
                        Else
                            'Dati Senza
                            drDettaglio.Codice = String.Empty
                            drDettaglio.CodRepartoCassa = "-1"
                            drDettaglio.CodTipo = 998
                        End If

                        'Dati Senza
                        drDettaglio.CodiceMIX = String.Empty
                        drDettaglio.Punti = 0
                        drDettaglio.CodRaccoltaFid = String.Empty
                        'Dati importo
                        drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Sconto_di_riga.ToString("D"))
                        drDettaglio.Importo = CDec(Modificatore.vdResult)


                    Case Else  'Coupon (5, 6) non gestiti
                        Throw New Exception("Condizione datacollect non implementata.")

                End Select

                ' Every modifier row is marked as manual input and typed price, one piece, no
                ' weight.
                drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Manuale.ToString("D"))

                'Tipo prezzo 
                drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Digitato.ToString("D"))

                drDettaglio.Quantita = 1
                drDettaglio.Peso = 0
                drDettaglio.NumRiga = Modificatore.ProgressivoNelloScontrino

                _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Adds a return row with negated quantity and weight, and remembers it in _drLastVend so a
    ''' following prize withdrawal retypes it.
    ''' </summary>
    Private Sub GetInfoFromRecord_Reso(ByVal Reso As ConsolidatoreLightFMW2.Reso)
        If _drTestata IsNot Nothing Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

            drDettaglio.IDScontrino = _drTestata.IDScontrino

            'Dati di Apertura
            drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Reso.ToString("D"))

            If Reso.Validita.Equals("V"c) Then
                drDettaglio.CodStato = Int16.Parse(Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
            Else
                drDettaglio.CodStato = Int16.Parse(Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
            End If

            'isolo CODICE, DESCRIZIONE e IVA
            drDettaglio.Codice = Reso.Codice
            drDettaglio.Descrizione = Reso.Descrizione
            drDettaglio.AliquotaIVA = CDec(Reso.Iva)

            ' Quantity and weight are stored negative, e.g. 2 returned pieces give Quantita -2.
            drDettaglio.Peso = -1 * CDec(Reso.Peso)
            drDettaglio.Quantita = -1 * CInt(Reso.Quantita)
            drDettaglio.CodRepartoCassa = Reso.Reparto

            'Stabilisce Input
            drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Bar_Code_Scanning.ToString("D"))

            'Tipo prezzo 
            drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Listino.ToString("D"))

            ' A weighed return is priced by weight, otherwise by quantity, and the amount is
            ' negated without rounding: price 3.00 with weight 0.5 gives -1.50, with weight 0 and
            ' quantity 2 it gives -6.00.
            If Reso.Peso <> 0 Then
                drDettaglio.Importo = -1 * CDec(Reso.PrezzoEffettivoReso * Reso.Peso)
            Else
                drDettaglio.Importo = -1 * CDec(Reso.PrezzoEffettivoReso * Reso.Quantita)
            End If
            drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Valore_nullo.ToString("D"))

            'Stabilisce i punti riferiti al reso, che non si generano
            drDettaglio.Punti = 0
            drDettaglio.CodRaccoltaFid = String.Empty

            drDettaglio.NumRiga = Reso.ProgressivoNelloScontrino
            _drLastVend = drDettaglio
            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
        End If
    End Sub

    ''' <summary>
    ''' Adds one payment row; the amount is unit amount times quantity, e.g. 10.00 × 2 = 20.00,
    ''' while Quantita is vdQty rounded by CInt to the nearest integer, halves to even.
    ''' </summary>
    Private Sub GetInfoFromRecord_Pagamento(ByVal InfoPagamento As ConsolidatoreLightFMW2.InfoPagamento)
        If _drTestata IsNot Nothing Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

            drDettaglio.IDScontrino = _drTestata.IDScontrino

            'Dati di Apertura
            drDettaglio.CodTipo = Int16.Parse(Enumerati.ScontrinoDettaglio_Tipo.Pagamento.ToString("D"))

            ' Any fcValid other than 86 still keeps the row, marked Annullato.
            If InfoPagamento.fcValid = 86 Then
                drDettaglio.CodStato = Int16.Parse(Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
            Else
                drDettaglio.CodStato = Int16.Parse(Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
            End If

            'isolo CODICE, DESCRIZIONE e IVA
            drDettaglio.Codice = DaCharAString(InfoPagamento.acCode)
            drDettaglio.Descrizione = DaCharAString(InfoPagamento.acDesc)
            drDettaglio.Quantita = CInt(InfoPagamento.vdQty)
            drDettaglio.Importo = CDec(InfoPagamento.vdAmount * InfoPagamento.vdQty)
            drDettaglio.AliquotaIVA = Decimal.Zero
            drDettaglio.Peso = Decimal.Zero
            ' Department -1, zero VAT and zero weight match the withdrawal and deposit rows.
            drDettaglio.CodRepartoCassa = "-1"

            'Tipo Input
            drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Non_Noto.ToString("D"))

            'Tipo prezzo 
            drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Non_Noto.ToString("D"))

            'Tipo offerta
            drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Valore_nullo.ToString("D"))

            'pagamenti non generano punti
            drDettaglio.Punti = 0
            drDettaglio.CodRaccoltaFid = String.Empty

            drDettaglio.NumRiga = InfoPagamento.ProgressivoNelloScontrino

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
        End If
    End Sub

    ''' <summary>
    ''' Withdrawal row built like a payment row: amount times quantity, zero VAT, department -1; the
    ''' enum values are assigned straight to the columns instead of parsed.
    ''' </summary>
    Private Sub GetInfoFromRecord_Prelievo(ByVal InfoPrelievo As ConsolidatoreLightFMW2.InfoPrelievoVersamento)
        If _drTestata IsNot Nothing Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

            drDettaglio.IDScontrino = _drTestata.IDScontrino
            drDettaglio.CodTipo = Enumerati.ScontrinoDettaglio_Tipo.Prelievo
            drDettaglio.CodStato = If(InfoPrelievo.fcValid = AscW("V"), Enumerati.ScontrinoDettaglio_Stato.Valido, Enumerati.ScontrinoDettaglio_Stato.Annullato)
            drDettaglio.Codice = DaCharAString(InfoPrelievo.acCode)
            drDettaglio.Descrizione = DaCharAString(InfoPrelievo.acDesc)
            drDettaglio.Quantita = CInt(InfoPrelievo.vdQty)
            drDettaglio.Importo = CDec(InfoPrelievo.vdAmount * InfoPrelievo.vdQty)
            drDettaglio.AliquotaIVA = Decimal.Zero
            drDettaglio.Peso = Decimal.Zero
            drDettaglio.CodRepartoCassa = "-1"
            drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Non_Noto.ToString("D"))
            drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Non_Noto.ToString("D"))
            drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Valore_nullo.ToString("D"))
            drDettaglio.Punti = 0
            drDettaglio.CodRaccoltaFid = String.Empty
            drDettaglio.NumRiga = InfoPrelievo.ProgressivoNelloScontrino

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
        End If
    End Sub

    ''' <summary>
    ''' Deposit row with the same fields as GetInfoFromRecord_Prelievo except CodTipo Versamento.
    ''' </summary>
    Private Sub GetInfoFromRecord_Versamento(ByVal InfoPrelievo As ConsolidatoreLightFMW2.InfoPrelievoVersamento)
        If _drTestata IsNot Nothing Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()

            drDettaglio.IDScontrino = _drTestata.IDScontrino
            drDettaglio.CodTipo = Enumerati.ScontrinoDettaglio_Tipo.Versamento
            drDettaglio.CodStato = If(InfoPrelievo.fcValid = AscW("V"), Enumerati.ScontrinoDettaglio_Stato.Valido, Enumerati.ScontrinoDettaglio_Stato.Annullato)
            drDettaglio.Codice = DaCharAString(InfoPrelievo.acCode)
            drDettaglio.Descrizione = DaCharAString(InfoPrelievo.acDesc)
            drDettaglio.Quantita = CInt(InfoPrelievo.vdQty)
            drDettaglio.Importo = CDec(InfoPrelievo.vdAmount * InfoPrelievo.vdQty)
            drDettaglio.AliquotaIVA = Decimal.Zero
            drDettaglio.Peso = Decimal.Zero
            drDettaglio.CodRepartoCassa = "-1"
            drDettaglio.CodTipoInput = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoInput.Non_Noto.ToString("D"))
            drDettaglio.CodTipoPrezzo = Int16.Parse(Enumerati.ScontrinoDettaglio_TipoPrezzo.Non_Noto.ToString("D"))
            drDettaglio.CodTipoOfferta = Int16.Parse(Enumerati.OffertaDettaglio_Tipo.Valore_nullo.ToString("D"))
            drDettaglio.Punti = 0
            drDettaglio.CodRaccoltaFid = String.Empty
            drDettaglio.NumRiga = InfoPrelievo.ProgressivoNelloScontrino

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
        End If
    End Sub

    ''' <summary>
    ''' A classic offer (killprice/multiprice) on the receipt: its amount is negative. An offer on the
    ''' subtotal becomes a receipt discount; the others carry their code in CodiceMIX, the code that
    ''' the linked sale rows hold between pipes, so ComputeMixArtDiscount spreads them.
    ''' </summary>
    Private Sub GetInfoFromRecord_Offerta(ByVal Offerta As ConsolidatoreLightFMW2.InfoOffertaTradizionale)
        ' Cancelled offers are dropped entirely; valid ones always get Valido.
        If _drTestata IsNot Nothing AndAlso Offerta.fcValid = AscW("V") Then
            Dim drDettaglio As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow()
            ' vcFlagCause is read as flags, e.g. 5 sets Cliente and SubtotaleTransazione, giving a
            ' receipt-level discount with IsOffertaFid True and no CodiceMIX.
            Dim Cause As vcFlagCauseValues = CType(Offerta.vcFlagCause, vcFlagCauseValues)

            drDettaglio.IDScontrino = _drTestata.IDScontrino
            drDettaglio.CodStato = Enumerati.ScontrinoDettaglio_Stato.Valido
            If Cause.HasFlag(vcFlagCauseValues.SubtotaleTransazione) Then
                drDettaglio.CodTipo = Enumerati.ScontrinoDettaglio_Tipo.eScontoTotale
                drDettaglio.CodiceMIX = String.Empty
            Else
                drDettaglio.CodTipo = Enumerati.ScontrinoDettaglio_Tipo.eSconto
                drDettaglio.CodiceMIX = Offerta.vsCodice.ToString()
            End If
            ' Effect codes as SysEVO writes them to the till.
            Select Case Offerta.vsCodiceEffetto
                ' Effect codes map to offer types, e.g. 10 and 20 both give SconPercArt; any code
                ' not listed gives Valore_nullo.
                Case 31 : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.SconValPostAttrTessFid
                Case 11, 21 : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.SconValArt
                Case 10, 20 : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.SconPercArt
                Case 5 : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.MixMatch
                Case 1 : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.SconValSubtot
                Case 7 : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.PuntiFidelityArt
                Case Else : drDettaglio.CodTipoOfferta = Enumerati.OffertaDettaglio_Tipo.Valore_nullo
            End Select
            drDettaglio.IsOffertaFid = Cause.HasFlag(vcFlagCauseValues.Cliente)
            drDettaglio.Codice = String.Empty
            drDettaglio.Descrizione = DaCharAString(Offerta.acDesc)
            ' Amount rounded to cents with halves away from zero, as for sales: -0.125 gives
            ' -0.13.
            drDettaglio.Importo = Math.Round(CDec(Offerta.vdAmount), 2, MidpointRounding.AwayFromZero)
            drDettaglio.AliquotaIVA = CDec(Offerta.vdIva)
            drDettaglio.CodRepartoCassa = "-1"
            drDettaglio.Punti = 0
            drDettaglio.CodRaccoltaFid = String.Empty
            drDettaglio.CodTipoInput = Enumerati.ScontrinoDettaglio_TipoInput.Non_Noto
            drDettaglio.CodTipoPrezzo = Enumerati.ScontrinoDettaglio_TipoPrezzo.Non_Noto
            drDettaglio.Quantita = 1
            drDettaglio.Peso = Decimal.Zero
            drDettaglio.NumRiga = Offerta.ProgressivoNelloScontrino

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drDettaglio)
        End If
    End Sub

    ''' <summary>
    ''' The end-of-day row of a fiscal closure, keyed by register, closure number and receipt start,
    ''' as GetInfoFromRecord_InfoRTFileStatus finds it; the VAT summary rows that follow hang on it.
    ''' </summary>
    Private Sub GetInfoFromRecord_ChiusuraFiscale(ByVal Chiusura As ConsolidatoreLightFMW2.InfoChiusuraFiscale)
        ' Cleared first so an invalid closure, or one with no header, leaves no end-of-day row for
        ' the VAT summaries that follow.
        _drEOD = Nothing
        If _drTestata IsNot Nothing AndAlso Chiusura.fcValid = AscW("V") Then
            ' An existing row with the same key is updated in place and keeps its transmission
            ' state and ID; only a new one starts as Non_definita with IDTrasm -1.
            _drEOD = _dsScontrini.EOD.FindByCodRegCassaNumChiusuraData(_drTestata.CodRegCassa, CInt(Chiusura.vdNumeroAzzeramento), _drTestata.Inizio)
            If _drEOD Is Nothing Then
                _drEOD = _dsScontrini.EOD.NewEODRow()
                _drEOD.CodRegCassa = _drTestata.CodRegCassa
                _drEOD.NumChiusura = CInt(Chiusura.vdNumeroAzzeramento)
                _drEOD.Data = _drTestata.Inizio
                _drEOD.CodStatoTrasm = Enumerati.EOD_StatoTrasm.Non_definita
                _drEOD.IDTrasm = -1
            End If
            ' Serial number and all amounts are overwritten from the closure, whether the row is
            ' new or found.
            _drEOD.Matricola = _drTestata.Matricola
            _drEOD.Corrispettivo = CDec(Chiusura.vdCorrispettivo)
            _drEOD.Progressivo = CDec(Chiusura.vdProgressivo)
            _drEOD.ValAnnulli = CDec(Chiusura.vdAnnullamenti)
            _drEOD.ValResi = CDec(Chiusura.vdResi)
            _drEOD.ValSconti = CDec(Chiusura.vdSconti)
            _drEOD.NumTransAbortite = CShort(Chiusura.vdNumTransazAbort)
            _drEOD.ValTransAbortite = CDec(Chiusura.vdImpTransazAbort)
            ' Only a new, still detached row is added; a found row already belongs to the table.
            If _drEOD.RowState = DataRowState.Detached Then
                _dsScontrini.EOD.AddEODRow(_drEOD)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Accumulates one VAT summary row per closure and rate on the current _drEOD, looking it up by
    ''' register, closure number, date and rate; records are ignored when no closure row is set or
    ''' the record is not valid.
    ''' </summary>
    Private Sub GetInfoFromRecord_RiepilogoIVA(ByVal RiepilogoIVA As ConsolidatoreLightFMW2.InfoRTVatStatus)

        If _drEOD IsNot Nothing Then
            If RiepilogoIVA.fcValid = AscW("V") Then

                'Cerco se è già trattato il record
                Dim dr As dsScontrini.EODRiepilogoIVARow = _dsScontrini.EODRiepilogoIVA.FindByCodRegCassaNumChiusuraDataAliquota( _
                                                                    _drEOD.CodRegCassa, _
                                                                    _drEOD.NumChiusura, _
                                                                    _drEOD.Data, CDec(RiepilogoIVA.vdAliquotaIvaDaFpu))

                'Caso che per errore non appare
                If dr Is Nothing Then
                    'Occorre creare un nuovo record
                    dr = _dsScontrini.EODRiepilogoIVA.NewEODRiepilogoIVARow
                    ' A new summary starts at zero so the first record's values are simply added
                    ' or subtracted.
                    dr.CodRegCassa = _drEOD.CodRegCassa
                    dr.Matricola = _drEOD.Matricola
                    dr.NumChiusura = _drEOD.NumChiusura
                    dr.Data = _drEOD.Data
                    dr.Aliquota = CDec(RiepilogoIVA.vdAliquotaIvaDaFpu)
                    dr.Imponibile = Decimal.Zero
                    dr.Imposta = Decimal.Zero
                    dr.Totale = Decimal.Zero

                End If

                'Attribuisco i valori per le righe 
                Select Case RiepilogoIVA.vcDocType
                    ' Doc type V adds, any other subtracts: V with 100 / 22 / 122, then another
                    ' type with 10 / 2.2 / 12.2, leaves 90 / 19.8 / 109.8. Values build up across
                    ' every record with the same key in this dataset.
                    Case AscW("V")
                        'GET INFO Dall'Scontrino di apertura
                        dr.Imponibile += CDec(RiepilogoIVA.vdTotaleImponibile)
                        dr.Imposta += CDec(RiepilogoIVA.vdTotaleImposta)
                        dr.Totale += CDec(RiepilogoIVA.vdTotaleLordo)
                    Case Else
                        'GET INFO DALL'Scontrino di reso
                        dr.Imponibile -= CDec(RiepilogoIVA.vdTotaleImponibile)
                        dr.Imposta -= CDec(RiepilogoIVA.vdTotaleImposta)
                        dr.Totale -= CDec(RiepilogoIVA.vdTotaleLordo)
                End Select

                ' Added only when new; a found row is updated in place.
                If dr.RowState = DataRowState.Detached Then
                    _dsScontrini.EODRiepilogoIVA.AddEODRiepilogoIVARow(dr)
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Sets the transmission state and ID of the end-of-day row matching the RT file status. The
    ''' record must be a LibUtilitySct.RT_FILE_STATUS_SCT, or DirectCast throws.
    ''' </summary>
    Private Sub GetInfoFromRecord_InfoRTFileStatus(ByVal InfoRTFileStatus As ConsolidatoreLightFMW2.InfoRTFileStatus)
        If _drTestata IsNot Nothing Then
            Dim _IDTrans As String = String.Empty
            Dim _NumChiusuraFiscale As Integer
            Dim _DailyZeroSetStatus As String  'Char
            Dim drEodCorrente As dsScontrini.EODRow

            ' Builds the transmission ID from the zero-set bytes, skipping every "&" and NUL
            ' wherever they appear, e.g. the bytes of "12&3" plus NUL padding give "123".
            For Each i As Byte In DirectCast(InfoRTFileStatus, LibUtilitySct.RT_FILE_STATUS_SCT).acZerosetId
                If Chr(i) <> "&" AndAlso Chr(i) <> vbNullChar Then
                    _IDTrans += Chr(i)
                End If
            Next
            _NumChiusuraFiscale = DirectCast(InfoRTFileStatus, LibUtilitySct.RT_FILE_STATUS_SCT).vulNumberOfZeroSet
            _DailyZeroSetStatus = Chr(DirectCast(InfoRTFileStatus, LibUtilitySct.RT_FILE_STATUS_SCT).vcDailyZeroSetStatus)
            ' The row is found by the status record's own closure number; if no closure handled
            ' has that number, nothing changes.
            drEodCorrente = _dsScontrini.EOD.FindByCodRegCassaNumChiusuraData(_drTestata.CodRegCassa, _NumChiusuraFiscale, _drTestata.Inizio)
            If drEodCorrente IsNot Nothing Then
                ' Status characters "0", "1" and "2" map to Trasmesso, Non_Trasmesso and
                ' Trasmissione_in_corso; anything else gives Non_definita.
                Select Case _DailyZeroSetStatus
                    Case "0" : drEodCorrente.CodStatoTrasm = Enumerati.EOD_StatoTrasm.Trasmesso
                    Case "1" : drEodCorrente.CodStatoTrasm = Enumerati.EOD_StatoTrasm.Non_Trasmesso
                    Case "2" : drEodCorrente.CodStatoTrasm = Enumerati.EOD_StatoTrasm.Trasmissione_in_corso
                    Case Else : drEodCorrente.CodStatoTrasm = Enumerati.EOD_StatoTrasm.Non_definita
                End Select

                ' The ID is stored only when the text is numeric and not exactly "0"; otherwise
                ' the row keeps its previous IDTrasm.
                If Not String.IsNullOrEmpty(_IDTrans.Trim) AndAlso IsNumeric(_IDTrans.Trim) AndAlso _IDTrans <> "0" Then
                    drEodCorrente.IDTrasm = Long.Parse(_IDTrans.Trim)
                End If
                ' A negative ID, such as the -1 a new row starts with, resets the state to
                ' Non_definita and overrides the status just set: a row with no ID in the file
                ' stays undefined even with status "0".
                If drEodCorrente.IDTrasm < 0 Then
                    ' Rimuovo IDTrasm foglio stato fiscale corrente
                    drEodCorrente.IDTrasm = -1
                    drEodCorrente.CodStatoTrasm = Enumerati.EOD_StatoTrasm.Non_definita
                End If
            End If
        End If
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Imports a single receipt by progressive number from a data-collect file into a fresh
    ''' dataset. A missing file returns Nothing; a read failure is logged and returns the empty
    ''' dataset.
    ''' </summary>
    Public Overrides Function NormalizzaScontrino(ByVal FileDC As String, ByVal NumTransazione As Integer) As dsScontrini

        If Not File.Exists(FileDC) Then
            Return Nothing
        End If

        _dsScontrini = New dsScontrini

        Dim oLetturaDC As New ConsolidatoreLightFMW2.ElaboratoreDataDC
        oLetturaDC.ElencoScontrini.Clear()

        ' Only a ConsDC result of 10 lets the receipts be read; any other result is logged with
        ' the reader's messages.
        If oLetturaDC.ConsDC(FileDC) = 10 Then

            For Each ScontrinoMT As ConsolidatoreLightFMW2.ScontrinoWithFRW2 In oLetturaDC.ElencoScontrini
                GetInfoFromRecord_InizioTrans(ScontrinoMT, NumTransazione)
                If _drTestata IsNot Nothing Then
                    GetInfoScontrino(ScontrinoMT)
                    ' Stops at the first receipt whose header was built, i.e. whose progressive
                    ' matches and whose type is mapped.
                    Exit For
                End If
            Next
        Else
            Log.WriteLog(Log.LevelType.ERROR, Log.LoggerType.DATABASE, String.Format("Errore elaborazione file DC '{0}' errore '{1}'", FileDC, oLetturaDC.LogMessages), Nothing, Nothing)
        End If
        Return _dsScontrini

    End Function

    ''' <summary>
    ''' Imports every receipt of a data-collect file, or of every DCPOS file unpacked from an
    ''' archive, into one fresh dataset left in _dsScontrini. Files share the dataset, so a receipt
    ''' met twice is rebuilt by GetInfoFromRecord_InizioTrans rather than doubled.
    ''' </summary>
    Public Overrides Sub Normalizza(ByVal FileDC As String, ByVal CodRepCassaDefault As Short, ByVal DecomprimiFile As Boolean)
        Dim filesToConsolidate() As String

        _dsScontrini = New dsScontrini

        If DecomprimiFile Then
            ' Crea Cartella TEMP
            Dim tempDcPath As String = Path.Combine(Path.GetDirectoryName(FileDC), "Temp")

            ' The Temp folder beside the archive is emptied, or created, so only this archive's
            ' files are consolidated.
            If Directory.Exists(tempDcPath) Then
                For Each fileTemp As String In FileIO.FileSystem.GetFiles(tempDcPath)
                    FileIO.FileSystem.DeleteFile(fileTemp)
                Next
            Else
                Directory.CreateDirectory(tempDcPath)
            End If

            Dim Compressor As New Sydadex.Shared.SevenZipCompress
            ' If unpacking fails the method returns with the dataset still empty, and nothing is
            ' logged here.
            If Not Compressor.Uncompress(FileDC, tempDcPath) Then
                Exit Sub
            End If
            ' Takes the top-level files named "DCPOS." followed by up to three characters.
            filesToConsolidate = Directory.GetFiles(tempDcPath, "DCPOS.???", SearchOption.TopDirectoryOnly)
        Else
            filesToConsolidate = {FileDC}
        End If

        Dim oLetturaDC As ConsolidatoreLightFMW2.ElaboratoreDataDC
        For Each FileToConsolidate As String In filesToConsolidate
            ' A new reader per file keeps one file's receipts and messages apart from the next; a
            ' failing file is logged and the loop goes on.
            oLetturaDC = New ConsolidatoreLightFMW2.ElaboratoreDataDC
            oLetturaDC.ElencoScontrini.Clear()

            If oLetturaDC.ConsDC(FileToConsolidate) = 10 Then
                For Each ScontrinoMT As ConsolidatoreLightFMW2.ScontrinoWithFRW2 In oLetturaDC.ElencoScontrini
                    ' No transaction number is passed, so ImportaScontrino picks which receipts to
                    ' import.
                    GetInfoFromRecord_InizioTrans(ScontrinoMT)
                    If _drTestata IsNot Nothing Then
                        GetInfoScontrino(ScontrinoMT)
                    End If
                Next
            Else
                Log.WriteLog(Log.LevelType.ERROR, Log.LoggerType.DATABASE, String.Format("Errore elaborazione file DC '{0}' errore '{1}'", FileToConsolidate, oLetturaDC.LogMessages), Nothing, Nothing)
            End If
        Next
    End Sub

#End Region

#Region "Methods Custom"

    ''' <summary>
    ''' Imports one receipt given as JSON into a fresh dataset. Any exception, the ones the record
    ''' handlers throw included, is logged twice, the content to file and the exception to database,
    ''' and Nothing is returned.
    ''' </summary>
    Public Overrides Function NormalizzaScontrino(ByVal ReceiptContent As String) As dsScontrini

        _dsScontrini = New dsScontrini

        Try
            Dim oLetturaDC As ConsolidatoreLightFMW2.ScontrinoWithFRW2
            oLetturaDC = Sydadex.Shared.Stringhe.JSonDeserisalize(Of ConsolidatoreLightFMW2.ScontrinoWithFRW2)(ReceiptContent)
            ' If no header is built, the GetInfoFromRecord handlers add no rows and an empty
            ' dataset comes back.
            GetInfoFromRecord_InizioTrans(oLetturaDC)
            GetInfoScontrino(oLetturaDC)
        Catch ex As Exception
            Log.WriteLog(Log.LevelType.ERROR, Log.LoggerType.FILE, String.Format("ImportSystemDC Errore Normalizzazione Scontrino JSon: {0}", ReceiptContent), Nothing, Nothing)
            Log.WriteLog(Log.LevelType.ERROR, Log.LoggerType.DATABASE, Nothing, ex, Nothing)
            _dsScontrini = Nothing
        End Try
        Return _dsScontrini

    End Function

#End Region

End Class
