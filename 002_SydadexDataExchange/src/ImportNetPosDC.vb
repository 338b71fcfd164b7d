' Reads NetPOS data-collect text files line by line and turns them into receipt header and detail
' rows in a fresh dsScontrini dataset. Normalizza picks the files to read, optionally extracting
' an archive into a Temp folder first. It passes each trimmed line to GetInfoFromRecord, which
' uses the three-digit code after the first character to choose one parser per record type. A
' start-of-transaction record creates the header in _drTestata and resets the row counter. Sale,
' return, offer, modifier, payment and card records attach to that open header, and the end record
' fills the totals, runs the discount computations and closes the header. Detail records read
' while no header is open are ignored, so record order in the file matters, and any exception is
' logged and stops the whole import.
Imports System.Globalization
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared

''' <summary>
''' Classe che implementa le funzionalità di normalizzazione di un file di DC per NetPOS.
''' </summary>
Partial Friend Class ImportNetPosDC
    Inherits DataExchange.ImportDC

    ''' <summary>
    ''' Values match the numeric code found at positions 1 to 3 of each record, for example "100"
    ''' for a transaction start. ConsuntivoIVA has no Case in GetInfoFromRecord, so records with
    ''' code 24, or with any other unlisted code, are read but produce no rows.
    ''' </summary>
    Private Enum RecordType As Byte
        Vendita = 0
        Pagamento = 1
        Modificatore = 2
        Reso = 4
        Offerta = 5
        Tessera = 14
        ConsuntivoIVA = 24
        InizioTransazione = 100
        FineTransazione = 200
    End Enum

#Region "Private Methods"

    ''' <summary>
    ''' Opens a new transaction. On success it leaves _drTestata pointing at a header already added
    ''' to the table, which every detail parser needs. On any early exit it leaves _drTestata as
    ''' Nothing, so all detail records up to the next start record are dropped.
    ''' </summary>
    Private Sub GetInfoFromRecord_InizioTrans(ByVal strRecord As String)
        ' Both references are cleared before any check, so a rejected start record cannot leave
        ' details attached to the previous transaction.
        _drTestata = Nothing
        _drLastVend = Nothing

        'Contatore righe dettaglio
        _intNumRiga = 0

        ' Records shorter than 132 characters are logged as errors and skipped without raising an
        ' exception.
        If strRecord.Length < 132 Then
            Sydadex.Shared.Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Events, "Lenght record errato: " & strRecord, Nothing, Nothing)

            Exit Sub
        End If

        Dim fields As String()
        Dim Pos As String
        Dim dtInizio As DateTime
        Dim intNumTrans As Integer

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)
        ' The register code comes from field 5. The start time is the concatenation of six
        ' two-digit fields 7 to 12, read in the order day, month, two-digit year, hour, minute and
        ' second.
        Pos = fields(5).Trim
        'La data ha il formato GGMMAAhhmmss
        If Not Date.TryParseExact(fields(7) & fields(8) & fields(9) & fields(10) & fields(11) & fields(12), "ddMMyyHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, dtInizio) Then
            Sydadex.Shared.Log.WriteLog(Log.LevelType.Warnings, Log.LoggerType.Events, "Formato data errato: " & strRecord, Nothing, Nothing)

            Exit Sub
        End If

        ' A non-numeric transaction number in field 19 silently skips the transaction, with no log
        ' entry.
        If Not Integer.TryParse(fields(19), intNumTrans) Then
            Exit Sub
        End If

        'Cerco il documento da eliminare
        _drTestata = _dsScontrini.Scontrino.FindByCodRegCassaInizioNumTransazione(Pos, dtInizio, intNumTrans)
        ' Looks up an existing receipt by register, start time and transaction number and removes
        ' it, so a transaction that appears twice keeps only its last copy.
        If Not _drTestata Is Nothing Then
            _dsScontrini.Scontrino.RemoveScontrinoRow(_drTestata)
        End If

        'Creazione della testata del documento
        _drTestata = _dsScontrini.Scontrino.NewScontrinoRow
        _drTestata.CodRegCassa = Pos
        _drTestata.Inizio = dtInizio
        _drTestata.Fine = _drTestata.Inizio

        _drTestata.NumTransazione = intNumTrans
        ' Integer.Parse throws on a non-numeric field 18, and the exception reaches Normalizza,
        ' which logs it and ends the import.
        _drTestata.NumFiscale = Integer.Parse(fields(18))

        ' Field 2 selects the receipt type. Each enum member is turned into its numeric value
        ' through ToString("D") and Short.Parse, a pattern used for every coded column in this
        ' class.
        Select Case Short.Parse(fields(2))
            Case 1 'Fisso scontrino fiscale
                _drTestata.CodTipo = Short.Parse(Scontrini_Tipo.Fiscale.ToString("D"))
            Case 5 'Fisso scontrino fiscale con tessera
                _drTestata.CodTipo = Short.Parse(Scontrini_Tipo.FiscaleTessera.ToString("D"))
            Case 6 'Fisso scontrino non fiscale (es. rateizzazioni)
                _drTestata.CodTipo = Short.Parse(Scontrini_Tipo.NoFiscale.ToString("D"))
            Case Else
                ' Any other receipt type discards the header before it is added, so the whole
                ' transaction is skipped.
                _drTestata = Nothing

                Exit Sub
        End Select

        _drTestata.CodOperatoreRegCassa = fields(3).Trim
        ' If field 3 is not numeric, field 4 is used as the operator code instead.
        If Not IsNumeric(_drTestata.CodOperatoreRegCassa) Then
            _drTestata.CodOperatoreRegCassa = fields(4)
        End If

        ' Only an exact "V" in field 1 marks the receipt valid; any other value marks it annulled.
        If fields(1).Equals("V") Then
            _drTestata.CodStato = Short.Parse(Scontrini_Stato.Valido.ToString("D"))
        Else
            _drTestata.CodStato = Short.Parse(Scontrini_Stato.Annullato.ToString("D"))
        End If

        ' The piece count, total, change and tax start at zero; the end record later fills the
        ' total, change and piece count.
        _drTestata.CodTessera = String.Empty
        _drTestata.IDScontrinoRef = -1
        _drTestata.NumPezzi = 0
        _drTestata.Totale = 0
        _drTestata.Resto = 0
        _drTestata.Imposta = 0

        ' The header joins the table only after all its columns are set. Detail parsers then read
        ' IDScontrino from this added row.
        _dsScontrini.Scontrino.AddScontrinoRow(_drTestata)
    End Sub

    ''' <summary>
    ''' Turns a sale record into a detail row. It stores the row in _drLastVend so that a following
    ''' weight or calculated-discount modifier can copy its code and department.
    ''' </summary>
    Private Sub GetInfoFromRecord_Vendita(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        'Buffer temporaneo per dettaglio del documento
        Dim ds As dsScontrini.ScontrinoDettaglioRow
        'Prezzo unitario dell'articolo, moltiplicato per la quantità per ottenere l'importo
        Dim decImporto As Decimal
        Dim fields As String()

        'Correzione per fix caso con mal funzionamento correttore errore del datacollect
        'se viene sostituito con caratteri nulli, e modifica del record
        If strRecord.Length.Equals(251) Then
            ' IndexOf with start 24 and count 20 scans only positions 24 to 43. Each pipe found
            ' there becomes a space, so that text stays in one field and the field positions after
            ' it do not shift.
            Dim intPos As Integer = strRecord.IndexOf("|", 24, 20)
            While intPos <> -1
                strRecord = strRecord.Remove(intPos, 1).Insert(intPos, Space(1))

                intPos = strRecord.IndexOf("|", 24, 20)
            End While
        End If

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)
        ' A record with fewer than 38 fields adds no row and does not advance the row counter.
        If fields.Length < 38 Then
            Exit Sub
        End If

        ' Field 4 is the unit price. It is parsed with the invariant culture, so "." is the
        ' decimal separator, and NumberStyles.Any also accepts a sign or surrounding spaces.
        decImporto = Decimal.Parse(fields(4).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)

        ds = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow

        ds.IDScontrino = _drTestata.IDScontrino
        ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Vendita.ToString("D"))

        If fields(1).Trim.Equals("V") Then
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Valido.ToString("D"))
        Else
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Annullato.ToString("D"))
        End If

        ds.Codice = fields(2).Trim
        ds.Descrizione = fields(3).Trim
        ' Field 6 holds the VAT rate, field 7 the weight, field 5 the quantity and field 9 the
        ' department.
        ds.AliquotaIVA = Decimal.Parse(fields(6), CultureInfo.InvariantCulture)
        ds.Peso = Decimal.Parse(fields(7), CultureInfo.InvariantCulture)
        ds.Quantita = Integer.Parse(fields(5).Trim)
        ds.CodRepartoCassa = fields(9).Trim
        ' "T" in field 12, in any case, marks keyboard input, and anything else counts as code
        ' input. "S" in field 13 marks a manual price, and anything else a price from the master
        ' data.
        If fields(12).ToUpper.Trim.Equals("T") Then
            ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Tastiera.ToString("D"))
        Else
            ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Codice.ToString("D"))
        End If
        If fields(13).ToUpper.Trim.Equals("S") Then
            ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Manuale.ToString("D"))
        Else
            ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Anagrafica.ToString("D"))
        End If

        ' For example, a unit price of "1.25" with quantity 3 stores 3.75.
        ds.Importo = decImporto * ds.Quantita

        ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.NA.ToString("D"))
        ds.Punti = 0
        ds.CodRaccoltaFid = String.Empty

        ' The MIX code falls back from field 10 to field 11 when it is "0". If both are "0" it is
        ' stored empty; otherwise between pipes, as ComputeMixArtDiscount looks for it.
        ds.CodiceMIX = fields(10).Trim()
        If ds.CodiceMIX.Equals("0") Then
            ds.CodiceMIX = fields(11).Trim()
        End If

        If ds.CodiceMIX.Equals("0") Then
            ds.CodiceMIX = String.Empty
        End If
        ' For example, "0" in field 10 and "123" in field 11 gives "|123|", while "0" in both
        ' gives an empty string.
        If ds.CodiceMIX <> String.Empty Then ds.CodiceMIX = $"|{ds.CodiceMIX}|"

        ' "C" in field 14 overrides the sale type set above with Fidelity and reads the points
        ' from field 15.
        If fields(14).Trim.Equals("C") Then
            ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Fidelity.ToString("D"))
            ds.Punti = Integer.Parse(fields(15).Trim)
        End If

        ' One counter numbers every detail row of the open header across all parsers; the start
        ' record resets it to zero.
        _intNumRiga += 1
        ds.NumRiga = _intNumRiga

        'Salvataggio della riga di dettaglio del documento
        _drLastVend = ds

        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(ds)
    End Sub

    ''' <summary>
    ''' Turns a return record into a detail row with negated quantity, weight and amount. Unlike the
    ''' sale parser, it does not check the field count.
    ''' </summary>
    Private Sub GetInfoFromRecord_Reso(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        'Buffer temporaneo per dettaglio del documento
        Dim ds As dsScontrini.ScontrinoDettaglioRow
        Dim fields As String()

        ds = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
        ds.IDScontrino = _drTestata.IDScontrino
        ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Reso.ToString("D"))

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)

        If fields(1).Trim.Equals("V") Then
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Valido.ToString("D"))
        Else
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Annullato.ToString("D"))
        End If

        ds.Codice = fields(2).Trim
        ds.Descrizione = fields(3).Trim
        ds.AliquotaIVA = Decimal.Parse(fields(6), CultureInfo.InvariantCulture)
        ' The weight and quantity are negated, so returns reduce totals computed by summing rows.
        ds.Peso = -1 * Decimal.Parse(fields(7), CultureInfo.InvariantCulture)
        ds.Quantita = -1 * Integer.Parse(fields(5).Trim)

        ' Records longer than 87 characters carry the department in field 9 and the input and
        ' price types in fields 10 and 11. These sit at different positions from those in the sale
        ' record.
        If strRecord.Length > 87 Then
            ds.CodRepartoCassa = fields(9).Trim
            If fields(10).ToUpper.Trim.Equals("T") Then
                ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Tastiera.ToString("D"))
            Else
                ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Codice.ToString("D"))
            End If

            If fields(11).ToUpper.Trim.Equals("S") Then
                ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Manuale.ToString("D"))
            Else
                ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Anagrafica.ToString("D"))
            End If
        Else
            'Caso particolare in cui il record è relativo ad un caso particolare esempio: Importa PagoBancomat dove il
            'incasso viene contabilizzato tramite vendita negativa di un articolo generico
            If _shtCodRepCassaDefault.Equals(CShort(-1)) Then
                ' With no default department (-1), a short return adds no row and leaves the
                ' counter and _drLastVend unchanged.
                Exit Sub
            End If

            ' The department passed to Normalizza is stored as text for short returns.
            ds.CodRepartoCassa = _shtCodRepCassaDefault.ToString
            ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Codice.ToString("D"))
            ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Anagrafica.ToString("D"))
        End If
        ' The unit price times the already-negated quantity makes the amount negative; for
        ' example, "2.50" with quantity 2 gives -5.00.
        ds.Importo = Decimal.Parse(fields(4), CultureInfo.InvariantCulture) * ds.Quantita
        ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.NA.ToString("D"))
        ds.Punti = 0
        ds.CodRaccoltaFid = String.Empty

        _intNumRiga += 1
        ds.NumRiga = _intNumRiga

        ' A return also becomes _drLastVend, so a weight or calculated modifier that follows it
        ' copies the return's code and department.
        _drLastVend = ds

        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(ds)
    End Sub

    ''' <summary>
    ''' Turns an offer record into a detail row whose class comes from the offer type in field 6.
    ''' Every offer row has quantity 1, weight 0 and default input and price types.
    ''' </summary>
    Private Sub GetInfoFromRecord_Offerta(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        'Buffer per dettaglio del documento
        Dim ds As dsScontrini.ScontrinoDettaglioRow
        Dim fields As String()

        'Creazione della riga di dettaglio del documento
        ds = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
        ds.IDScontrino = _drTestata.IDScontrino

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)
        ds.Descrizione = fields(3).Trim
        ds.AliquotaIVA = Decimal.Parse(fields(5), CultureInfo.InvariantCulture)
        If fields(1).Trim.Equals("V") Then
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Valido.ToString("D"))
        Else
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Annullato.ToString("D"))
        End If

        Dim intTipoOfferta As Short = Short.Parse(fields(6).Trim())

        Select Case intTipoOfferta
            ' Type 1 is receipt-level: it has no article code, department "-1" and the PromoC
            ' class.
            Case 1 'Sconto a livello di scontrino
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_f.ToString("D"))
                ds.Codice = String.Empty
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.PromoC.ToString("D"))
                ds.CodiceMIX = String.Empty

                ds.Importo = Decimal.Parse(fields(4).Trim, CultureInfo.InvariantCulture)
            Case 2 'Sconto Articolo o Sconto Reparto a seconda del fatto che si sia inserito una divisione o un articolo
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_t.ToString("D"))
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.PromoTotale.ToString("D"))
                ' For type 2, the article or division code is taken from field 12.
                ds.Codice = fields(12).Trim()
                ds.CodiceMIX = String.Empty
                ds.Importo = Decimal.Parse(fields(4).Trim, CultureInfo.InvariantCulture)
            Case 5 'sconto a peso
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_t.ToString("D"))
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.SCPeso.ToString("D"))
                ' Types 5, 10 and 11 put field 2 into CodiceMIX without the surrounding pipes that
                ' sale rows use, and leave Codice empty.
                ds.CodiceMIX = fields(2).Trim
                ds.Codice = String.Empty
                ds.Importo = Decimal.Parse(fields(4).Trim, CultureInfo.InvariantCulture)
            Case 10 'Sconto incipiente
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_t.ToString("D"))
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.SDMIncipiente.ToString("D"))
                ds.CodiceMIX = fields(2).Trim
                ds.Codice = String.Empty
                ds.Importo = Decimal.Parse(fields(4).Trim, CultureInfo.InvariantCulture)
            Case 11 'Sconto incipiente su offerta
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_t.ToString("D"))
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.SConOffIncipiente.ToString("D"))
                ds.CodiceMIX = fields(2).Trim
                ds.Codice = String.Empty
                ds.Importo = Decimal.Parse(fields(4).Trim, CultureInfo.InvariantCulture)
            Case 7, 1000
                'Offerta fidelity
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_t.ToString("D"))
                ds.CodRepartoCassa = "-1"
                ' Fidelity offers carry points, not money. The value in field 4 is negated, so
                ' "150" gives -150 points, the amount is 0, and the collection code comes from
                ' field 12.
                ds.Punti = -1 * Integer.Parse(fields(4).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                ds.CodRaccoltaFid = fields(12).Trim
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.OffertaFid.ToString("D"))
                ds.CodiceMIX = String.Empty
                ds.Codice = String.Empty
                ds.Importo = 0
            Case Else
                ' Any other offer type throws. Normalizza logs the line and rethrows, so no later
                ' line or file is processed.
                Throw New Exception("Condizione datacollect non implementata.")
        End Select

        ' These values are shared by all offer cases and set after the Select.
        ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Default.ToString("D"))
        ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Default.ToString("D"))
        ds.Quantita = 1
        ds.Peso = 0

        _intNumRiga += 1
        ds.NumRiga = _intNumRiga

        'Salvataggio della riga di dettaglio del documento
        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(ds)
    End Sub

    ''' <summary>
    ''' Turns a modifier record into a detail row. The modifier type is in field 4, the VAT rate in
    ''' field 6 and the amount in field 7.
    ''' </summary>
    Private Sub GetInfoFromRecord_Modificatore(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        'Buffer per dettaglio del documento
        Dim ds As dsScontrini.ScontrinoDettaglioRow
        Dim fields As String()

        ds = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
        ds.IDScontrino = _drTestata.IDScontrino
        fields = strRecord.Remove(0, 1).Trim.Split("|"c)
        ds.Descrizione = fields(3).Trim
        ds.AliquotaIVA = Decimal.Parse(fields(6).Trim, CultureInfo.InvariantCulture)
        If fields(1).Trim.Equals("V") Then
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Valido.ToString("D"))
        Else
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Annullato.ToString("D"))
        End If
        Dim intTipoOfferta As Short = Short.Parse(fields(4).Trim())

        Select Case intTipoOfferta
            ' Value discounts and discount vouchers are always stored as SD, receipt-level rows.
            Case 2, 4 '2 = sconto a valore, 4 = buono sconto
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_f.ToString("D"))
                ds.CodiceMIX = String.Empty
                ds.Codice = String.Empty
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.SD.ToString("D"))
                ds.Importo = Decimal.Parse(fields(7).Trim, CultureInfo.InvariantCulture)
            Case 3, 11, 13  'recupero evasione = 3,  maggiorazione prezzo = 11,  sconto a percentuale = 13
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_f.ToString("D"))
                ds.CodiceMIX = String.Empty
                ds.Codice = String.Empty
                ds.CodRepartoCassa = "-1"
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ' For example, "0.30" is stored as MagPrezzo, while "-0.30" or "0" is stored as
                ' SD.
                ds.Importo = Decimal.Parse(fields(7).Trim, CultureInfo.InvariantCulture)
                ' For these modifiers the sign decides the class: a positive amount is recorded as
                ' MagPrezzo and zero or negative (a discount) as SD.
                If ds.Importo > 0 Then
                    ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.MagPrezzo.ToString("D"))
                Else
                    ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.SD.ToString("D"))
                End If
            ' These rows depend on _drLastVend, the last sale or return of the same transaction,
            ' because it is reset to Nothing by each start record.
            Case 12, 14 'sconto a peso = 12, sconto calcolato = 14
                'righe parametrizzate da NetPOS e che vanno trattate come le offerte di reparto, con il valore presente però
                'nella riga della vendita, quindi vengono contabilizzate e trattate come offerte
                ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Offerta_t.ToString("D"))
                ds.CodiceMIX = String.Empty
                ds.Codice = _drLastVend.Codice
                ds.CodRepartoCassa = _drLastVend.CodRepartoCassa
                ds.Punti = 0
                ds.CodRaccoltaFid = String.Empty
                ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.SRep.ToString("D"))
                ds.Importo = Decimal.Parse(fields(7).Trim, CultureInfo.InvariantCulture)
            Case Else
                '20080904 - Modifica gestione errori, le tipobuffet non vengono gestite correttamente dalla netpos come sconto a valore,
                'ma vengono contabilizzate sconto a percentuale combinate.
                If ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Annullato.ToString("D")) Then
                    ' An annulled modifier of an unhandled type is dropped silently; a valid one
                    ' throws and stops the import.
                    Exit Sub
                End If
                Throw New Exception("Condizione datacollect non implementata.")
        End Select

        ' Modifiers record keyboard input, while offers and payments use the default input type.
        ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Tastiera.ToString("D"))
        ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Default.ToString("D"))
        ds.Quantita = 1
        ds.Peso = 0

        _intNumRiga += 1
        ds.NumRiga = _intNumRiga

        'Salvataggio della riga di dettaglio del documento
        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(ds)
    End Sub

    ''' <summary>
    ''' Turns a payment record into a detail row. The payment code comes from field 2 and the amount
    ''' from field 4; it has no description, VAT, weight or department.
    ''' </summary>
    Private Sub GetInfoFromRecord_Pagamento(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        'Buffer per dettaglio del documento
        Dim ds As dsScontrini.ScontrinoDettaglioRow
        Dim fields As String()

        'Creazione della riga di dettaglio del documento
        ds = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
        ds.IDScontrino = _drTestata.IDScontrino
        ds.CodTipo = Short.Parse(ScontrinoDettaglio_Tipo.Pagamento.ToString("D"))

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)

        If fields(1).Trim.Equals("V") Then
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Valido.ToString("D"))
        Else
            ds.CodStato = Short.Parse(ScontrinoDettaglio_Stato.Annullato.ToString("D"))
        End If

        ds.Codice = fields(2).Trim
        ds.Descrizione = String.Empty
        ds.Quantita = 1
        ' The quantity is fixed at 1, so the amount equals the parsed value, for example "20.00"
        ' gives 20.00.
        ds.Importo = Decimal.Parse(fields(4).Trim, CultureInfo.InvariantCulture) * ds.Quantita
        ds.AliquotaIVA = 0
        ds.Peso = 0
        ds.CodRepartoCassa = "-1"
        ds.CodTipoInput = Short.Parse(ScontrinoDettaglio_TipoInput.Default.ToString("D"))
        ds.CodTipoPrezzo = Short.Parse(ScontrinoDettaglio_TipoPrezzo.Default.ToString("D"))
        ds.Punti = 0
        ds.CodRaccoltaFid = String.Empty
        ds.CodTipoOfferta = Short.Parse(OffertaDettaglio_Tipo.NA.ToString("D"))

        _intNumRiga += 1
        ds.NumRiga = _intNumRiga

        'Salvataggio della riga di dettaglio del documento
        _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(ds)
    End Sub

    ''' <summary>
    ''' Only copies the card code from field 2 onto the open header; it adds no detail row and
    ''' leaves the counter unchanged.
    ''' </summary>
    Private Sub GetInfoFromRecord_Tessera(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        Dim fields As String()

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)
        _drTestata.CodTessera = fields(2).Trim
    End Sub

    ''' <summary>
    ''' Closes the open transaction by filling the end time and totals on the header, then runs both
    ''' discount computations while _drTestata still refers to it.
    ''' </summary>
    Private Sub GetInfoFromRecord_FineTrans(ByVal strRecord As String)
        If _drTestata Is Nothing Then
            Exit Sub
        End If

        Dim fields As String()
        Dim strDataOra As String

        fields = strRecord.Remove(0, 1).Trim.Split("|"c)

        ' Fields 2 to 7 give the end time in the same six-part layout as the start. ParseExact
        ' throws on a malformed value, whereas the start record skips a malformed one.
        strDataOra = fields(2) + fields(3) + fields(4) + fields(5) + fields(6) + fields(7)
        _drTestata.Fine = Date.ParseExact(strDataOra, "ddMMyyHHmmss", CultureInfo.InvariantCulture)
        ' The total comes from field 8, the change from field 10 and the piece count from field
        ' 11; field 9 is not read.
        _drTestata.Totale = Decimal.Parse(fields(8).Trim, CultureInfo.InvariantCulture)
        _drTestata.Resto = Decimal.Parse(fields(10).Trim, CultureInfo.InvariantCulture)
        _drTestata.NumPezzi = Short.Parse(fields(11).Trim)

        'Chiamta del metodo che gestisce le promozioni sugli articoli che hanno tastti flag di codmix attivati
        'Gestione backward compatibility
        Me.ComputeMixArtDiscount()

        'Esecuzione della gestione delle promozioni per reso delle note di credito emesse in reso
        Me.ComputeReceiptDiscount()

        ' Clearing the header makes any detail record before the next start record be ignored.
        _drTestata = Nothing
    End Sub

    ''' <summary>
    ''' Dispatches one record to its parser by the three-digit type code at positions 1 to 3.
    ''' </summary>
    Private Sub GetInfoFromRecord(ByVal strRecord As String)
        'Comtrollo che stripping del skip char è andato a buon fine
        strRecord = strRecord.Replace(vbNullChar, String.Empty)

        '20080129 - TestCase 4304: dopo applicazione patch 103, riconfigurazione sistema di parametrizzazione pos 
        '               e applicazione patch 104 integrazione lettore codici a barre, dal punto 61/01 compare in fondo al file 
        '               prima della traccia del record di FT una LF, che crea problemi in normalizzazione della DC
        If Not String.IsNullOrEmpty(strRecord) Then
            ' A single-character line, or a code containing "0T", comes from a partial file
            ' without a valid start record and is skipped.
            If strRecord.Length.Equals(1) OrElse strRecord.Substring(1, 3).IndexOf("0T") <> -1 Then
                'Caso in cui il file di dc è un file parziale, quindi l'header del record non è un record corretto
                'perchè manca la parte iniziale del record di inizio transazione
                Exit Sub
            End If

            ' Each dispatched record is logged at Notes level before parsing.
            Sydadex.Shared.Log.WriteLog(Log.LevelType.Notes, Log.LoggerType.Events, String.Format("Letto record: '{0}'", strRecord), Nothing, Nothing)

            ' The code text is converted to the enum through its numeric value, so a non-numeric
            ' code throws. Codes with no matching Case are ignored.
            Select Case CType(strRecord.Substring(1, 3), RecordType)
                Case RecordType.FineTransazione
                    GetInfoFromRecord_FineTrans(strRecord)
                Case RecordType.Modificatore
                    GetInfoFromRecord_Modificatore(strRecord)
                Case RecordType.Offerta
                    GetInfoFromRecord_Offerta(strRecord)
                Case RecordType.InizioTransazione
                    GetInfoFromRecord_InizioTrans(strRecord)
                Case RecordType.Pagamento
                    GetInfoFromRecord_Pagamento(strRecord)
                Case RecordType.Reso
                    GetInfoFromRecord_Reso(strRecord)
                Case RecordType.Tessera
                    GetInfoFromRecord_Tessera(strRecord)
                Case RecordType.Vendita
                    GetInfoFromRecord_Vendita(strRecord)
            End Select
        End If
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Rebuilds _dsScontrini from scratch on each call, so results from a previous call are
    ''' discarded. It then feeds every line of the selected files to GetInfoFromRecord.
    ''' </summary>
    Public Overrides Sub Normalizza(ByVal FileDC As String, ByVal CodRepCassaDefault As Short, ByVal DecomprimiFile As Boolean)
        Dim strFiles As String()
        Dim strCurPath As String
        Dim strRecord As String

        'Pulizia dataset
        _dsScontrini = New dsScontrini

        ' Kept for short return records that carry no department.
        _shtCodRepCassaDefault = CodRepCassaDefault

        If DecomprimiFile Then
            ' The Temp folder sits beside the input file and is emptied before extraction, so
            ' files from an earlier run are not imported again.
            strCurPath = IO.Path.Combine(IO.Path.GetDirectoryName(FileDC), "Temp")
            If Not IO.Directory.Exists(strCurPath) Then
                IO.Directory.CreateDirectory(strCurPath)
            End If
            'Pulizia directory temporanea
            For Each strFile As String In Microsoft.VisualBasic.FileIO.FileSystem.GetFiles(strCurPath)
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(strFile)
            Next
            Call New SevenZipCompress().Uncompress(FileDC, strCurPath)

            ' Only extracted files named dcascii with a three-character extension, in the top
            ' folder, are read.
            strFiles = IO.Directory.GetFiles(strCurPath, "dcascii.???", IO.SearchOption.TopDirectoryOnly)
        Else
            'I file con estensione .000 vengono esclusi dall'importazione
            If IO.Path.GetExtension(FileDC).Equals(".000") Then
                ' ReDim to -1 gives an empty array, so a .000 file makes the loop below read
                ' nothing.
                ReDim strFiles(-1)
            Else
                strFiles = New String() {FileDC}
            End If
        End If

        'Effettuo lo scorrimento dei file della directory
        For Each strFile As String In strFiles
            Using srReader As New IO.StreamReader(strFile)

                'Lettura dei file riga per riga
                While True
                    strRecord = srReader.ReadLine
                    If strRecord Is Nothing Then
                        Exit While
                    End If
                    Try
                        ' Trimming removes surrounding whitespace, so a blank line becomes empty
                        ' and GetInfoFromRecord skips it.
                        Me.GetInfoFromRecord(strRecord.Trim)
                    Catch ex As Exception
                        ' The failing line and its length are logged before the exception is
                        ' rethrown. Rows added before the failure stay in _dsScontrini.
                        Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Events, String.Format("Errore durante l'elaborazione della riga: '{0}' lenght '{1}'", strRecord, strRecord.Length), Nothing, Nothing)

                        Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Events, "Elaborazione del file terminata.", Nothing, Nothing)
                        Log.WriteLog(Log.LevelType.Errors, Log.LoggerType.Exception, Nothing, ex, Nothing)
                        'Rilancio l'eccezione catturata
                        Throw ex
                    End Try
                End While
            End Using
        Next
    End Sub

    Public Overrides Function NormalizzaScontrino(ByVal FileDC As String, NumTransazione As Integer) As dsScontrini
        Return Nothing
    End Function

    Public Overrides Function NormalizzaScontrino(ReceiptContent As String) As dsScontrini
        Return Nothing
    End Function

#End Region

End Class
