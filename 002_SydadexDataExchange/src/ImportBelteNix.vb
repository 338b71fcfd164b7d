' Reads a cash-register data-collect text file line by line and builds a dsScontrini dataset from
' it, with one Scontrino header per transaction and numbered ScontrinoDettaglio rows for sales,
' returns, offers, modifiers and payments. Normalizza passes each trimmed line to
' GetInfoFromRecord. That method reads the three characters after the first as a record-type code
' and hands the line to the parser for that type. The parsers share state: _drTestata is the open
' header, set by a start record and cleared by an end record, _intNumRiga numbers the detail rows,
' and _drLastVend holds the last sale or return row. Detail records that arrive while no header is
' open are ignored, and any exception stops the whole file.
Imports Sydadex.DataExchange.ImportDC
Imports System.Globalization
Imports System.IO
Imports Sydadex.Offerte
Imports Sydadex.Settings
Imports Sydadex.[Shared]

''' <summary>
''' Parser for one record layout, plugged in by overriding ImportDC's Normalizza. All record
''' handling stays private and runs through Normalizza.
''' </summary>
Friend Class ImportBelteNix

    Inherits ImportDC

#Region " Enum "

    ''' <summary>
    ''' Values equal the three-digit code held in characters 1 to 3 of a record: for example, "100"
    ''' opens a transaction and "001" is a payment. The Byte base type means a code above 255 fails
    ''' in the CType conversion in GetInfoFromRecord.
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

#End Region

#Region " Methods "

    ''' <summary>
    ''' Opens a receipt header. The three shared fields are reset first, so any early exit below
    ''' leaves no header open, and every following detail record up to the next start record is
    ''' skipped.
    ''' </summary>
    Private Sub GetInfoFromRecord_InizioTrans(ByVal strRecord As String)
        _drTestata = Nothing
        _drLastVend = Nothing
        _intNumRiga = 0

        ' A record shorter than 132 characters is logged and dropped, and _drTestata stays Nothing
        ' from the reset above.
        If strRecord.Length < 132 Then
            Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Standard, "Lenght record errato: " & strRecord, Nothing, Nothing)
            Exit Sub
        End If

        ' The first character is removed before splitting, so FieldInfo(0) begins with the type
        ' code and the data fields start at index 1.
        Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)
        Dim CodRegCassa As String = FieldInfo(5).Trim
        Dim Inizio As Date

        ' The six two-digit fields are joined into one 12-character stamp in ddMMyyHHmmss order.
        ' If the stamp does not match, a warning is logged and no header is created.
        Dim strDateTime As String = FieldInfo(7) & FieldInfo(8) & FieldInfo(9) & FieldInfo(10) & FieldInfo(11) & FieldInfo(12)
        If Not Date.TryParseExact(strDateTime, "ddMMyyHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, Inizio) Then
            Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.Standard, "Formato data errato: " & strRecord, Nothing, Nothing)
            Exit Sub
        End If

        Dim NumTransazione As Integer
        ' If field 19 is not a number, no header is created, and the sub ends silently without a
        ' log entry.
        If Integer.TryParse(FieldInfo(19), NumTransazione) Then
            ' Register code, start time and transaction number identify a receipt. If a row with
            ' that key already exists, it is removed, so reading the same transaction again
            ' replaces the earlier row instead of duplicating it.
            _drTestata = _dsScontrini.Scontrino.FindByCodRegCassaInizioNumTransazione(CodRegCassa, Inizio, NumTransazione)

            If _drTestata IsNot Nothing Then _dsScontrini.Scontrino.RemoveScontrinoRow(_drTestata)

            _drTestata = _dsScontrini.Scontrino.NewScontrinoRow
            _drTestata.CodRegCassa = CodRegCassa
            _drTestata.Inizio = Inizio
            ' Fine is only a placeholder until the end-transaction record overwrites it.
            _drTestata.Fine = _drTestata.Inizio
            _drTestata.NumTransazione = NumTransazione
            _drTestata.NumFiscale = Integer.Parse(FieldInfo(18))

            ' Only codes 1, 5 and 6 in field 2 open a receipt. Any other code leaves no header
            ' open, and a row with the same key was already removed above. Each enum is turned
            ' into its numeric text with "D" and then parsed as Short for the column.
            Select Case Short.Parse(FieldInfo(2))
                Case 1 : _drTestata.CodTipo = Short.Parse(Base.Enumerati.Scontrini_Tipo.Vendita.ToString("D"))
                Case 5 : _drTestata.CodTipo = Short.Parse(Base.Enumerati.Scontrini_Tipo.Reso.ToString("D"))
                Case 6 : _drTestata.CodTipo = Short.Parse(Base.Enumerati.Scontrini_Tipo.Pagamento.ToString("D"))
                Case Else
                    _drTestata = Nothing
                    Exit Sub
            End Select

            _drTestata.CodOperatoreRegCassa = FieldInfo(3).Trim
            ' A non-numeric operator code in field 3 is replaced by field 4, which is used without
            ' trimming.
            If Not IsNumeric(_drTestata.CodOperatoreRegCassa) Then _drTestata.CodOperatoreRegCassa = FieldInfo(4)

            If FieldInfo(1).Equals("V") Then
                _drTestata.CodStato = Short.Parse(Base.Enumerati.Scontrini_Stato.Valido.ToString("D"))
            Else
                _drTestata.CodStato = Short.Parse(Base.Enumerati.Scontrini_Stato.Annullato.ToString("D"))
            End If

            ' Totals start at zero and IDScontrinoRef at -1. The end-transaction record later sets
            ' Totale, Resto and NumPezzi.
            _drTestata.CodTessera = String.Empty
            _drTestata.IDScontrinoRef = -1
            _drTestata.NumPezzi = 0
            _drTestata.Totale = Decimal.Zero
            _drTestata.Resto = Decimal.Zero
            _drTestata.Imposta = Decimal.Zero

            ' The header is added before any detail record arrives, so detail rows read
            ' IDScontrino from a row that is already in the table.
            _dsScontrini.Scontrino.AddScontrinoRow(_drTestata)
        End If
    End Sub

    ''' <summary>
    ''' Adds a sale line under the open header and remembers it in _drLastVend, which modifier types
    ''' 12 and 14 use later.
    ''' </summary>
    Private Sub GetInfoFromRecord_Vendita(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            ' Only for records exactly 251 characters long, every pipe found from index 24 to 43
            ' is turned into a space. One character is swapped for one, so the length never
            ' changes, and stray separators in that window do not shift the later field indexes.
            If strRecord.Length.Equals(251) Then
                Dim indexFind As Integer = strRecord.IndexOf("|", 24, 20)

                While indexFind <> -1
                    strRecord = strRecord.Remove(indexFind, 1).Insert(indexFind, Space(1))
                    indexFind = strRecord.IndexOf("|", 24, 20)
                End While
            End If

            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)

            ' A record that splits into fewer than 38 fields is dropped silently, and the line
            ' counter does not move.
            If FieldInfo.Length >= 38 Then
                ' Field 4 holds the unit price in hundredths: "000250" parses to 250, which
                ' becomes 2.50. NumberStyles.Any also accepts a sign, spaces and separators.
                Dim dblImporto As Decimal = Decimal.Parse(FieldInfo(4).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 100

                Dim drRiga As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
                drRiga.IDScontrino = _drTestata.IDScontrino
                drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Normale.ToString("D"))

                If FieldInfo(1).Trim.Equals("V") Then
                    drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
                Else
                    drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
                End If

                drRiga.Codice = FieldInfo(2).Trim
                drRiga.Descrizione = FieldInfo(3).Trim

                drRiga.AliquotaIVA = Decimal.Parse(FieldInfo(6), CultureInfo.InvariantCulture)

                drRiga.Peso = Decimal.Parse(FieldInfo(7), CultureInfo.InvariantCulture)

                ' Integer.Parse throws on an empty or non-numeric quantity. The exception reaches
                ' Normalizza, which logs it and stops the file.
                drRiga.Quantita = Integer.Parse(FieldInfo(5).Trim)

                drRiga.CodRepartoCassa = FieldInfo(9).Trim

                If FieldInfo(12).ToUpper.Trim.Equals("T") Then
                    drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Tastiera.ToString("D"))
                Else
                    drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Mouse.ToString("D"))
                End If

                If FieldInfo(13).ToUpper.Trim.Equals("S") Then
                    drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Immesso.ToString("D"))
                Else
                    drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Desunto.ToString("D"))
                End If

                ' The line amount is the unit price times the quantity: 2.50 with quantity 3 gives
                ' 7.50.
                drRiga.Importo = dblImporto * drRiga.Quantita

                drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Nullo.ToString("D"))
                drRiga.Punti = 0
                drRiga.CodRaccoltaFid = String.Empty

                drRiga.CodiceMIX = FieldInfo(10).Trim
                ' A mix code of "0" falls back to field 11, and a second "0" leaves it empty;
                ' a code is kept between pipes, as ComputeMixArtDiscount looks for it.
                If drRiga.CodiceMIX.Equals("0") Then drRiga.CodiceMIX = FieldInfo(11).Trim
                If drRiga.CodiceMIX.Equals("0") Then drRiga.CodiceMIX = String.Empty
                If drRiga.CodiceMIX <> String.Empty Then drRiga.CodiceMIX = $"|{drRiga.CodiceMIX}|"

                ' A "C" in field 14 turns the line into a loyalty registration that carries the
                ' points from field 15. The pipe-wrapped mix code set above is kept as it is.
                If FieldInfo(14).Trim.Equals("C") Then
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.InscrizioneFid.ToString("D"))
                    drRiga.Punti = Integer.Parse(FieldInfo(15).Trim)
                End If

                ' _intNumRiga is shared by every detail parser, so lines are numbered 1, 2, 3… in
                ' file order within one receipt.
                _intNumRiga += 1
                drRiga.NumRiga = _intNumRiga

                _drLastVend = drRiga

                _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drRiga)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a return line. Weight and quantity are negated, so the amount also comes out negative.
    ''' </summary>
    Private Sub GetInfoFromRecord_Reso(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            Dim drRiga As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
            drRiga.IDScontrino = _drTestata.IDScontrino
            drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Reso.ToString("D"))

            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)

            If FieldInfo(1).Trim.Equals("V") Then
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
            Else
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
            End If

            drRiga.Codice = FieldInfo(2).Trim
            drRiga.Descrizione = FieldInfo(3).Trim

            drRiga.AliquotaIVA = Decimal.Parse(FieldInfo(6), CultureInfo.InvariantCulture)

            ' A weight of "1.250" in field 7 is stored as -1.250.
            drRiga.Peso = Decimal.MinusOne * Decimal.Parse(FieldInfo(7), CultureInfo.InvariantCulture)

            drRiga.Quantita = -1 * Integer.Parse(FieldInfo(5).Trim)

            ' The department, input and price-type fields are read only when the record is longer
            ' than 87 characters. Here input and price type sit at fields 10 and 11, not at 12 and
            ' 13 as in a sale record.
            If strRecord.Length > 87 Then
                drRiga.CodRepartoCassa = FieldInfo(9).Trim

                If FieldInfo(10).ToUpper.Trim.Equals("T") Then
                    drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Tastiera.ToString("D"))
                Else
                    drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Mouse.ToString("D"))
                End If

                If FieldInfo(11).ToUpper.Trim.Equals("S") Then
                    drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Immesso.ToString("D"))
                Else
                    drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Desunto.ToString("D"))
                End If
            Else

                ' For a short return record with no default department (-1), the row is never
                ' added and the line counter does not move. Otherwise the default department is
                ' used, with Mouse input and a Desunto price.
                If _shtCodRepCassaDefault = -1 Then
                    Exit Sub
                Else
                    drRiga.CodRepartoCassa = _shtCodRepCassaDefault.ToString
                    drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Mouse.ToString("D"))
                    drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Desunto.ToString("D"))
                End If
            End If

            ' Field 4 in hundredths times the negative quantity: "000250" with quantity 2 gives
            ' 2.50 × -2 = -5.00.
            drRiga.Importo = (Decimal.Parse(FieldInfo(4), CultureInfo.InvariantCulture) / 100) * drRiga.Quantita

            drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Nullo.ToString("D"))
            drRiga.Punti = 0
            drRiga.CodRaccoltaFid = String.Empty

            _intNumRiga += 1
            drRiga.NumRiga = _intNumRiga

            ' A return also becomes _drLastVend, so a following type 12 or 14 modifier takes its
            ' code and department.
            _drLastVend = drRiga

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drRiga)
        End If
    End Sub

    ''' <summary>
    ''' Adds an offer line. Field 6 picks the offer kind, and each case sets type, codes and amount.
    ''' Offer lines do not change _drLastVend.
    ''' </summary>
    Private Sub GetInfoFromRecord_Offerta(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            Dim drRiga As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
            drRiga.IDScontrino = _drTestata.IDScontrino

            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)

            drRiga.Descrizione = FieldInfo(3).Trim
            drRiga.AliquotaIVA = Decimal.Parse(FieldInfo(5), CultureInfo.InvariantCulture)

            If FieldInfo(1).Trim.Equals("V") Then
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
            Else
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
            End If

            ' Short.Parse throws on a non-numeric kind, and that stops the file like the unknown
            ' kinds below.
            Dim intTipo As Short = Short.Parse(FieldInfo(6).Trim)

            Select Case intTipo
                Case 1 ' Sconto valore generico
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.FileDC0998.ToString("D"))
                    drRiga.Codice = String.Empty

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Cliente.ToString("D"))
                    drRiga.CodiceMIX = String.Empty

                    drRiga.Importo = Decimal.Parse(FieldInfo(4).Trim, CultureInfo.InvariantCulture) / 100

                Case 2 ' Sconto categoria
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Offerta.ToString("D"))

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Categoria.ToString("D"))
                    drRiga.Codice = FieldInfo(12).Trim
                    drRiga.CodiceMIX = String.Empty

                    drRiga.Importo = Decimal.Parse(FieldInfo(4).Trim, CultureInfo.InvariantCulture) / 100

                Case 5 ' Sconto Prodotto
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Offerta.ToString("D"))

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Articolo.ToString("D"))
                    ' The mix code from field 2 is stored trimmed but without the surrounding
                    ' pipes that sale rows get.
                    drRiga.CodiceMIX = FieldInfo(2).Trim
                    drRiga.Codice = String.Empty

                    drRiga.Importo = Decimal.Parse(FieldInfo(4).Trim, CultureInfo.InvariantCulture) / 100

                Case 10 ' Promo Mix
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Offerta.ToString("D"))

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.PromoMix.ToString("D"))
                    drRiga.CodiceMIX = FieldInfo(2).Trim
                    drRiga.Codice = String.Empty

                    drRiga.Importo = Decimal.Parse(FieldInfo(4).Trim, CultureInfo.InvariantCulture) / 100

                Case 11 ' Promo MIX Rip
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Offerta.ToString("D"))

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.PromoMixRip.ToString("D"))
                    drRiga.CodiceMIX = FieldInfo(2).Trim
                    drRiga.Codice = String.Empty

                    drRiga.Importo = Decimal.Parse(FieldInfo(4).Trim, CultureInfo.InvariantCulture) / 100

                ' Coupon kinds 7 and 1000 carry points, not money. Field 4 is read as a whole
                ' number of points and stored negated: "50" gives -50 points. The collection code
                ' comes from field 12, and the amount is zero.
                Case 7, 1000 ' Cupone
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Offerta.ToString("D"))

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = -1 * Integer.Parse(FieldInfo(4).Trim)
                    drRiga.CodRaccoltaFid = FieldInfo(12).Trim

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Punti.ToString("D"))
                    drRiga.CodiceMIX = String.Empty
                    drRiga.Codice = String.Empty

                    drRiga.Importo = Decimal.Zero

                ' An unlisted offer kind throws, so Normalizza logs the line and stops reading the
                ' file.
                Case Else
                    Throw New Exception("Condizione datacollect non implementata.")
            End Select

            ' These values are shared by all offer kinds: one unit, no weight, and no input or
            ' price type.
            drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Nullo.ToString("D"))
            drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Nullo.ToString("D"))
            drRiga.Quantita = 1
            drRiga.Peso = Decimal.Zero

            _intNumRiga += 1
            drRiga.NumRiga = _intNumRiga

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drRiga)
        End If
    End Sub

    ''' <summary>
    ''' Adds a discount or surcharge line. Field 4 picks the kind and field 7 holds the amount in
    ''' hundredths.
    ''' </summary>
    Private Sub GetInfoFromRecord_Modificatore(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            Dim drRiga As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
            drRiga.IDScontrino = _drTestata.IDScontrino

            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)

            drRiga.Descrizione = FieldInfo(3).Trim

            ' The VAT rate falls back to 22 when field 6 cannot be parsed, so an empty rate does
            ' not stop the file. NumberStyles.Any already includes AllowThousands.
            If Not Decimal.TryParse(FieldInfo(6).Trim, NumberStyles.Any Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, drRiga.AliquotaIVA) Then
                drRiga.AliquotaIVA = 22D
            End If

            If FieldInfo(1).Trim.Equals("V") Then
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
            Else
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
            End If

            ' Short.Parse throws on a non-numeric kind before the annulled check below can skip
            ' the record.
            Dim intTipo As Short = Short.Parse(FieldInfo(4).Trim)

            Select Case intTipo
                Case 2, 4
                    'sconto/magg combo fix/pers
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.FileDC0998.ToString("D"))

                    drRiga.CodiceMIX = String.Empty
                    drRiga.Codice = String.Empty

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Combo.ToString("D"))

                    drRiga.Importo = Decimal.Parse(FieldInfo(7).Trim, CultureInfo.InvariantCulture) / 100

                Case 3, 11, 13
                    'sconto/magg globale/settore/abbonati
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.FileDC0998.ToString("D"))

                    drRiga.CodiceMIX = String.Empty
                    drRiga.Codice = String.Empty

                    drRiga.CodRepartoCassa = "-1"
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.Importo = Decimal.Parse(FieldInfo(7).Trim, CultureInfo.InvariantCulture) / 100

                    ' The sign of the amount decides the offer type: "-150" gives -1.50 and
                    ' Sconto, while zero or a positive value gives Combo.
                    If drRiga.Importo < 0 Then
                        drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Sconto.ToString("D"))
                    Else
                        drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Combo.ToString("D"))
                    End If

                ' A sale or return must come earlier in the same transaction. _drLastVend is reset
                ' to Nothing at each start record, and reading Codice from Nothing throws, which
                ' stops the file.
                Case 12, 14
                    'altro 
                    'reparto/articolo specifico

                    'codice articolo come ultimo articolo scontrinato 
                    drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Offerta.ToString("D"))

                    drRiga.CodiceMIX = String.Empty
                    drRiga.Codice = _drLastVend.Codice
                    drRiga.CodRepartoCassa = _drLastVend.CodRepartoCassa
                    drRiga.Punti = 0
                    drRiga.CodRaccoltaFid = String.Empty

                    drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Reparto.ToString("D"))

                    drRiga.Importo = Decimal.Parse(FieldInfo(7).Trim, CultureInfo.InvariantCulture) / 100

                ' An unknown kind is skipped silently when the record is annulled, with no row
                ' added and no line number used. A valid record of an unknown kind throws and
                ' stops the file.
                Case Else
                    If Not drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D")) Then
                        Throw New Exception("Condizione datacollect non implementata.")
                    Else
                        Exit Sub
                    End If
            End Select

            ' Every modifier line is marked as keyboard input, one unit, no weight.
            drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Tastiera.ToString("D"))
            drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Nullo.ToString("D"))
            drRiga.Quantita = 1
            drRiga.Peso = Decimal.Zero

            _intNumRiga += 1
            drRiga.NumRiga = _intNumRiga

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drRiga)
        End If
    End Sub

    ''' <summary>
    ''' Adds a payment line. Field 2 becomes the code and field 4 the amount. VAT, weight, points
    ''' and offer type are all zero or Nullo.
    ''' </summary>
    Private Sub GetInfoFromRecord_Pagamento(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            Dim drRiga As dsScontrini.ScontrinoDettaglioRow = _dsScontrini.ScontrinoDettaglio.NewScontrinoDettaglioRow
            drRiga.IDScontrino = _drTestata.IDScontrino
            drRiga.CodTipo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Tipo.Pagamento.ToString("D"))

            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)

            If FieldInfo(1).Trim.Equals("V") Then
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Valido.ToString("D"))
            Else
                drRiga.CodStato = Short.Parse(Base.Enumerati.ScontrinoDettaglio_Stato.Annullato.ToString("D"))
            End If

            drRiga.Codice = FieldInfo(2).Trim
            drRiga.Descrizione = String.Empty
            drRiga.Quantita = 1
            ' Quantity is fixed at 1, so the amount is just field 4 in hundredths: "001000" gives
            ' 10.00.
            drRiga.Importo = (Decimal.Parse(FieldInfo(4).Trim, CultureInfo.InvariantCulture) / 100) * drRiga.Quantita
            drRiga.AliquotaIVA = Decimal.Zero
            drRiga.Peso = Decimal.Zero
            drRiga.CodRepartoCassa = "-1"
            drRiga.CodTipoInput = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoInput.Nullo.ToString("D"))
            drRiga.CodTipoPrezzo = Short.Parse(Base.Enumerati.ScontrinoDettaglio_TipoPrezzo.Nullo.ToString("D"))
            drRiga.Punti = 0
            drRiga.CodRaccoltaFid = String.Empty
            drRiga.CodTipoOfferta = Short.Parse(Base.Enumerati.OffertaDettaglio_Tipo.Nullo.ToString("D"))

            _intNumRiga += 1
            drRiga.NumRiga = _intNumRiga

            _dsScontrini.ScontrinoDettaglio.AddScontrinoDettaglioRow(drRiga)
        End If
    End Sub

    ''' <summary>
    ''' Sets the card code on the open header. When several card records appear, the last one wins.
    ''' </summary>
    Private Sub GetInfoFromRecord_Tessera(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)
            _drTestata.CodTessera = FieldInfo(2).Trim
        End If
    End Sub

    ''' <summary>
    ''' Closes the open receipt. It fills in end time, total, change and item count, then runs the
    ''' two discount computations.
    ''' </summary>
    Private Sub GetInfoFromRecord_FineTrans(ByVal strRecord As String)
        If _drTestata IsNot Nothing Then
            Dim FieldInfo As String() = strRecord.Remove(0, 1).Trim.Split("|"c)

            Dim strDateTime As String = FieldInfo(2) & FieldInfo(3) & FieldInfo(4) & FieldInfo(5) & FieldInfo(6) & FieldInfo(7)
            ' Unlike the start record, a bad stamp here throws and stops the file. The start
            ' record logs a warning instead.
            _drTestata.Fine = Date.ParseExact(strDateTime, "ddMMyyHHmmss", CultureInfo.InvariantCulture)

            _drTestata.Totale = Decimal.Parse(FieldInfo(8).Trim, CultureInfo.InvariantCulture) / 100
            _drTestata.Resto = Decimal.Parse(FieldInfo(10).Trim, CultureInfo.InvariantCulture) / 100
            _drTestata.NumPezzi = Short.Parse(FieldInfo(11).Trim)

            ' Both computations run after all lines and totals are in place and while _drTestata
            ' still points at this receipt, because the header is cleared right after.
            ComputeMixArtDiscount()
            ComputeReceiptDiscount()

            ' With the header cleared, any detail record before the next start record is ignored.
            _drTestata = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Dispatches one line by the type code in characters 1 to 3. Codes that are not listed,
    ''' including 3, are ignored.
    ''' </summary>
    Private Sub GetInfoFromRecord(ByVal strRecord As String)
        ' NUL characters are removed before the length and code checks, so padding does not change
        ' the record's length.
        strRecord = strRecord.Replace(Chr(0), String.Empty)

        If Not String.IsNullOrEmpty(strRecord) Then
            ' One-character lines are skipped, as are lines whose code characters contain "0T".
            ' These are dropped without being logged.
            If Not strRecord.Length.Equals(1) AndAlso strRecord.Substring(1, 3).IndexOf("0T") = -1 Then

                Log.WriteLog(Log.LevelType.Notification, Log.LoggerType.Standard, String.Format("Letto record: '{0}'", strRecord), Nothing, Nothing)

                ' CType turns "100" into 100 and "001" into 1. A code above 255, or one that is
                ' not numeric, throws, and the exception reaches Normalizza.
                Select Case CType(strRecord.Substring(1, 3), Byte)
                    Case 3
                    Case RecordType.InizioTransazione : GetInfoFromRecord_InizioTrans(strRecord)
                    Case RecordType.Vendita : GetInfoFromRecord_Vendita(strRecord)
                    Case RecordType.Reso : GetInfoFromRecord_Reso(strRecord)
                    Case RecordType.Offerta : GetInfoFromRecord_Offerta(strRecord)
                    Case RecordType.Modificatore : GetInfoFromRecord_Modificatore(strRecord)
                    Case RecordType.Pagamento : GetInfoFromRecord_Pagamento(strRecord)
                    Case RecordType.Tessera : GetInfoFromRecord_Tessera(strRecord)
                    Case RecordType.FineTransazione : GetInfoFromRecord_FineTrans(strRecord)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a fresh dsScontrini on every call, so rows from an earlier file are not kept. It
    ''' stores the default department for short return records and then parses the file in one pass.
    ''' </summary>
    Public Overrides Sub Normalizza(ByVal FileDC As String, ByVal CodRepCassaDefault As Short, ByVal DecomprimiFile As Boolean)
        _dsScontrini = New dsScontrini
        _shtCodRepCassaDefault = CodRepCassaDefault

        Using srFile As StreamReader = New StreamReader(FileDC)
            Dim RecordLetto As String

            ' __________ Lettura del file
            Do
                RecordLetto = srFile.ReadLine

                If RecordLetto Is Nothing Then Exit Do

                ' Lines are trimmed before dispatch, so leading blanks do not shift the type code
                ' at characters 1 to 3.
                Try
                    GetInfoFromRecord(RecordLetto.Trim)
                Catch exc As Exception
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Standard, String.Format("Errore durante l'elaborazione della riga: '{0}' lenght '{1}'", RecordLetto, RecordLetto.Length), Nothing, Nothing)
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Standard, "Elaborazione del file terminata.", Nothing, Nothing)
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Exception, Nothing, exc, Nothing)
                    ' The first failing line ends the read after three log entries: the line and
                    ' its length, a stop notice, and the exception. The exception is then passed
                    ' to the caller, and rows already added stay in _dsScontrini.
                    Throw exc
                End Try
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Per-transaction reading is not offered for this layout and always throws
    ''' NotSupportedException.
    ''' </summary>
    Public Overrides Function NormalizzaScontrino(ByVal FileDC As String, ByVal NumTransazione As Integer) As dsScontrini
        Throw New NotSupportedException
    End Function

    ''' <summary>
    ''' Reading a receipt from its text content gives no dataset; callers receive Nothing.
    ''' </summary>
    Public Overrides Function NormalizzaScontrino(ReceiptContent As String) As dsScontrini
        Return Nothing
    End Function

#End Region

End Class
