' Converts supplier document files in four layouts into purchase-document headers and lines in the
' shared _dsDocAcq data set, with one reader per layout. Each reader walks the file line by line
' and opens a DocAcqTestata row when the document number or date changes. It then resolves the
' article through InitAnagArt, creates it with CreaArticoloNonCensito when _Articolo.ID is still
' GENERIC_ID_NOT_VALID, and appends a DocAcqRighe row linked by the header's temporary ID. Header
' surcharge, discount and freight defaults come from _FornitorePV, and every row carries _IDPV and
' _IDFornitore, so these fields must be set before a reader runs. Three layouts are fixed-width;
' one is semicolon-separated with Italian number and date formats.
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Settings
Imports Sydadex.Shared

Partial Public Class ImportDocAcqForn
    Implements IDisposable

#Region "Funzioni di lettura e scrittura record DocAcq"

    ''' <summary>
    ''' Reads the fixed-width layout where each nonempty line is one article line carrying its own
    ''' document number and date. Fields are read up to offset 190, so a nonempty line shorter than
    ''' that makes Substring throw and stops the import. Blank lines are skipped.
    ''' </summary>
    Private Sub ReadDocModerna(FullFileName As String)
        Dim Riga As DataRow, DocAcqRiga As DataRow

        Dim airow As String
        Dim vCodFornArt, vNumDoc As String, vDataDoc As Date
        Dim vCodArtForn As String, vPrezzo As Decimal, vPezziCartone As Integer
        ' vIVA holds the three raw discount fields read at offsets 178, 180 and 182, and
        ' vScontoPerc holds their "+"-joined form.
        Dim vIVA(2), vDescrArt, vScontoPerc, CodUM As String
        Dim vAliquotaIVA As Decimal
        Dim vIDUM As Integer

        ' Riga is the header currently being filled; starting at Nothing forces a header to be
        ' created on the first data line.
        Riga = Nothing
        ' One UnitaMisura instance serves every unit lookup for the file and is disposed when
        ' reading ends.
        Using UnitaMisura As New Anag.UnitaMisura(_DBParams)

            Using sr As New IO.StreamReader(FullFileName)
                Do
                    'Legge la prima riga di testo
                    airow = sr.ReadLine()
                    'Esci quando sono alla fine
                    If airow Is Nothing Then Exit Do
                    If String.IsNullOrEmpty(airow) = False Then
                        ' The first six characters are the document number with leading zeros
                        ' removed, so "000123" is stored as "123".
                        vNumDoc = airow.Substring(0, 6).TrimStart("0"c).Trim
                        ' Characters 6-11 are the document date as YYMMDD, read with the invariant
                        ' culture; an unparsable date throws FormatException.
                        vDataDoc = Date.ParseExact(airow.Substring(6, 6), FormatYYMMDD, System.Globalization.CultureInfo.InvariantCulture)
                        ' A new header is opened only when the number or date differs from the
                        ' previous line, so the lines of one document must be consecutive; a
                        ' document that reappears after another one gets a second header.
                        If Riga Is Nothing OrElse Riga("Numero").ToString() <> vNumDoc OrElse CDate(Riga("Data")) <> vDataDoc Then
                            'Creo la testata
                            Riga = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            ' The header key is a temporary ID, which each line copies into its
                            ' IDDocAcqTestata to stay attached to this header.
                            Riga("IDDocAcqTestata") = GetTemporaryID()
                            Riga("IDPV") = _IDPV
                            Riga("IDFornitore") = _IDFornitore
                            Riga("CodIDMercato") = String.Empty
                            Riga("CodStato") = DocAcqTestata_Stato.Modificabile.ToString("D")
                            Riga("CodTipo") = DocAcqTestata_Tipo.Fattura
                            Riga("Numero") = vNumDoc
                            Riga("Data") = vDataDoc
                            Riga("DataMov") = vDataDoc
                            ' Surcharge, discount and freight defaults come from the supplier
                            ' settings in _FornitorePV, not from the file.
                            Riga("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            Riga("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            Riga("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            Riga("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            Riga("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            Riga("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            Riga("SpeseTrasportoIVA") = 0D
                            Riga("FLMultiForn") = False
                            Riga("DataTrasmissione") = #1/1/1900#
                            Riga("Nota") = String.Empty
                            Riga("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(Riga)
                        End If

                        'Leggo il codice articolo e lo inserisco nell'anagrafica articolo/fornitore
                        vCodFornArt = airow.Substring(93, 20).Trim()
                        ' Characters 93-112 hold the code passed to InitAnagArt as its code list
                        ' and later stored as CodVendita; characters 78-92 hold the supplier
                        ' article code, with leading zeros removed.
                        vCodArtForn = airow.Substring(78, 15).Trim().TrimStart("0"c)
                        ' Pieces per carton come from characters 145-155; Integer.Parse accepts
                        ' surrounding spaces, but an empty field throws.
                        vPezziCartone = Integer.Parse(airow.Substring(145, 11).Trim())
                        ' _Articolo is read only after this call for each line, both for the
                        ' not-found check and for every line column taken from it.
                        InitAnagArt(vCodArtForn, {vCodFornArt}, vPezziCartone)

                        vDescrArt = airow.Substring(113, 30).Trim()
                        ' The VAT rate at characters 187-189 is parsed with the current culture.
                        vAliquotaIVA = Decimal.Parse(airow.Substring(187, 3).Trim())
                        ' Characters 167-177 give the unit price in ten-thousandths once any
                        ' commas are removed, rounded to three decimals: "00000123450" becomes
                        ' 123450 / 10000 = 12.345.
                        vPrezzo = Math.Round(Decimal.Parse(airow.Substring(167, 11).Replace(",", String.Empty)) / 10000, 3)

                        CodUM = airow.Substring(143, 2).ToUpper.Trim()
                        ' The file's "ST" unit is looked up as "PZ".
                        If CodUM.Equals("ST") Then
                            CodUM = "PZ"
                        End If
                        vIDUM = UnitaMisura.GetItemIDBySigla(CodUM)
                        ' When the unit code is unknown, GetItemIDBySigla returns -1 and the "CT"
                        ' unit is used instead.
                        If vIDUM = -1 Then vIDUM = UnitaMisura.GetItemIDBySigla("CT")
                        Dim UnMis As Anag.UnitaMisura.UnitaMisura = UnitaMisura.GetItem(vIDUM)

                        ' The three two-character discount fields are joined with "+" into the
                        ' text form that ImportoNetto takes. A field of only zeros trims to
                        ' nothing and is left out, so "10", "05", "00" give "10+5".
                        vScontoPerc = String.Empty
                        vIVA(0) = airow.Substring(178, 2).TrimStart("0"c).Trim()
                        vIVA(1) = airow.Substring(180, 2).TrimStart("0"c).Trim()
                        vIVA(2) = airow.Substring(182, 2).TrimStart("0"c).Trim()
                        For vT As Integer = 0 To 2
                            If String.IsNullOrEmpty(vIVA(vT)) = False Then
                                If String.IsNullOrEmpty(vScontoPerc) = False Then vScontoPerc &= "+"
                                vScontoPerc &= vIVA(vT)
                            End If
                        Next

                        ' An article still at GENERIC_ID_NOT_VALID is created from this line's
                        ' codes, description, VAT, price and pieces per carton, with sale type
                        ' AZeroPerMille.
                        If _Articolo.ID = GENERIC_ID_NOT_VALID Then CreaArticoloNonCensito(vCodArtForn, {vCodFornArt}, vDescrArt, vAliquotaIVA, vPrezzo, vPezziCartone, -1, 0D, Articolo_TipoVend.AZeroPerMille, -1)

                        'Creo la riga
                        DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        ' Links the line to the current header through its temporary ID.
                        DocAcqRiga("IDDocAcqTestata") = Riga("IDDocAcqTestata")
                        DocAcqRiga("NumRiga") = GetNumRiga()
                        DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Normale.ToString("D")
                        DocAcqRiga("IDArt") = _Articolo.ID
                        DocAcqRiga("IDFornitore") = _IDFornitore
                        DocAcqRiga("IDDeposito") = GENERIC_ID_NOT_VALID
                        DocAcqRiga("CodArtForn") = vCodArtForn
                        DocAcqRiga("CodVendita") = vCodFornArt
                        DocAcqRiga("CodLetturaTerm") = String.Empty
                        DocAcqRiga("QtaConf") = _Articolo.QtaConf
                        DocAcqRiga("Descrizione") = vDescrArt
                        DocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        DocAcqRiga("PezziCartone") = vPezziCartone
                        DocAcqRiga("AliquotaIVA") = vAliquotaIVA
                        DocAcqRiga("FLOrdinabile") = True
                        DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.PrezzoNettoFattura.ToString("D")
                        ' CostoNettoSconti is the unit price after ImportoNetto applies the
                        ' discount chain, multiplied by the pieces per carton. Costo below is the
                        ' same product before discounts, so both are per-carton amounts.
                        DocAcqRiga("CostoNettoSconti") = MathFunctions.ImportoNetto(vPrezzo, 0D, 0D, 0D, vScontoPerc, String.Empty, 0, Nothing) * vPezziCartone
                        DocAcqRiga("CostoAggVal") = 0D
                        DocAcqRiga("CostoAggPerc") = 0D
                        DocAcqRiga("ScontoVal") = 0D
                        DocAcqRiga("ScontoPerc") = vScontoPerc
                        DocAcqRiga("Costo") = vPrezzo * vPezziCartone
                        DocAcqRiga("IDUnitaMisuraAcq") = vIDUM
                        ' The quantity at characters 156-166 is in thousandths once commas are
                        ' removed, so "00000012000" is 12. For AZeroPerMille articles it is the
                        ' line quantity; otherwise Quantita is 1 and the amount goes to QtaMisura.
                        If _Articolo.CodTipoVendArt = Articolo_TipoVend.AZeroPerMille Then
                            DocAcqRiga("Quantita") = Decimal.Parse(airow.Substring(156, 11).Replace(",", String.Empty).Trim()) / 1000
                            DocAcqRiga("QtaMisura") = 0D
                        Else
                            DocAcqRiga("Quantita") = 1
                            DocAcqRiga("QtaMisura") = Decimal.Parse(airow.Substring(156, 11).Replace(",", String.Empty).Trim()) / 1000
                        End If
                        DocAcqRiga("FLEsportato") = False
                        DocAcqRiga("Nota") = String.Empty
                        DocAcqRiga("InfoExport") = String.Empty
                        DocAcqRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)
                    End If
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the semicolon-separated layout. After splitting, the fields used are at fixed
    ''' positions: 0 line type, 2 article code, 3 description, 4 unit, 5 quantity, 6 and 7 document
    ''' and movement dates, 8 number, 11 price, 13 VAT. A line with fewer than 14 fields makes the
    ''' indexing throw.
    ''' </summary>
    Private Sub ReadDocUnicoopTirreno(FullFileName As String)
        Dim Riga As DataRow, DocAcqRiga As DataRow

        Dim airow As String
        Dim vSplitted() As String
        Dim vNumDoc As String, vDataDoc As Date
        Dim vCodArtForn, vDescrArt As String, vPrezzo As Decimal
        Dim vAliquotaIVA As Decimal
        Dim vDimUM As String
        Dim UnMis As Anag.UnitaMisura.UnitaMisura

        'Uso l'it-IT per fare il parse delle date e decimali (i decimali in questo file hanno separatore "," e non ".")
        Dim CultureIT As New Globalization.CultureInfo("it-IT")

        ' Riga is the header currently being filled; starting at Nothing forces a header search on
        ' the first data line.
        Riga = Nothing
        vNumDoc = String.Empty
        vDataDoc = #1/1/1900#
        Using UnitaMisura As New Anag.UnitaMisura(_DBParams)

            Using sr As New IO.StreamReader(FullFileName)
                Do
                    'Legge la prima riga di testo
                    airow = sr.ReadLine()
                    'Esci quando sono alla fine
                    If airow Is Nothing Then Exit Do
                    If String.IsNullOrEmpty(airow) = False Then
                        ' Split keeps empty fields, so the positions stay fixed even when a field
                        ' is blank.
                        vSplitted = airow.Split(";"c)

                        vNumDoc = vSplitted(8)
                        ' "dd-MMM-yy" with it-IT expects the abbreviated Italian month names of
                        ' that culture; any other text throws FormatException.
                        vDataDoc = Date.ParseExact(vSplitted(6), "dd-MMM-yy", CultureIT)
                        ' When the number or date changes, every header already in DocAcqTestata
                        ' is searched for the same pair, including headers added before this call.
                        ' Non-consecutive lines of one document therefore end up under one header,
                        ' and a header is created only when none matches.
                        If Riga Is Nothing OrElse Riga("Numero").ToString() <> vNumDoc OrElse CDate(Riga("Data")) <> vDataDoc Then
                            'Verifico che il documento sia già stato inserito

                            If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                ' Riga is cleared so that, when the search finds nothing, the
                                ' check below creates a new header instead of reusing the previous
                                ' one.
                                Riga = Nothing
                                For Ind As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                    Dim testata = _dsDocAcq.Tables("DocAcqTestata").Rows(Ind)
                                    ' Matching compares the number text and the date value, and
                                    ' the first match wins.
                                    If testata("Numero").ToString = vNumDoc AndAlso CDate(testata("Data")) = vDataDoc Then
                                        'Testata già trovata in precedenza
                                        Riga = _dsDocAcq.Tables("DocAcqTestata").Rows(Ind)
                                        Exit For
                                    End If
                                    testata = Nothing
                                Next
                            End If

                            ' Headers from this layout are always DDT, and DataMov comes from the
                            ' separate movement date in field 7.
                            If Riga Is Nothing Then
                                'Creo la testata
                                Riga = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                                Riga("IDDocAcqTestata") = GetTemporaryID()
                                Riga("IDPV") = _IDPV
                                Riga("IDFornitore") = _IDFornitore
                                Riga("CodIDMercato") = String.Empty
                                Riga("CodStato") = DocAcqTestata_Stato.Modificabile.ToString("D")
                                Riga("CodTipo") = DocAcqTestata_Tipo.DDT.ToString("D")
                                Riga("Numero") = vNumDoc
                                Riga("Data") = vDataDoc
                                Riga("DataMov") = Date.ParseExact(vSplitted(7), "dd-MMM-yy", CultureIT)
                                Riga("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                Riga("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                Riga("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                Riga("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                Riga("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                Riga("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                                Riga("SpeseTrasportoIVA") = 0D
                                Riga("FLMultiForn") = False
                                Riga("DataTrasmissione") = #1/1/1900#
                                Riga("Nota") = String.Empty
                                Riga("TimeStampCol") = Nothing
                                _dsDocAcq.Tables("DocAcqTestata").Rows.Add(Riga)
                            End If
                        End If

                        'Leggo il codice articolo e lo inserisco nell'anagrafica articolo/fornitore
                        vCodArtForn = vSplitted(2).Trim
                        vDescrArt = vSplitted(3).Trim
                        ' Field 13 is parsed with it-IT rules, where "," is the decimal separator.
                        vAliquotaIVA = Decimal.Parse(vSplitted(13), Globalization.NumberStyles.Any, CultureIT)
                        ' A price such as ",50" gets a leading zero, giving "0,50", before it is
                        ' parsed as 0.50 with it-IT rules.
                        If vSplitted(11).Trim.StartsWith(","c) Then
                            vSplitted(11) = "0" & vSplitted(11)
                        End If
                        vPrezzo = Decimal.Parse(vSplitted(11), Globalization.NumberStyles.Any, CultureIT)
                        ' "NR" is looked up as "PZ"; this reader has no fallback unit for unknown
                        ' codes, unlike the Moderna and Sidis readers.
                        vDimUM = vSplitted(4).ToUpper().Trim()
                        If vDimUM.Equals("NR") Then
                            vDimUM = "PZ"
                        End If
                        UnMis = UnitaMisura.GetItem(UnitaMisura.GetItemIDBySigla(vDimUM))

                        ' No sale codes are passed and pieces per carton is 1, so the line's
                        ' PezziCartone comes from _ArticoloFornitore after this call, not from the
                        ' file.
                        InitAnagArt(vCodArtForn, {}, 1)

                        If _Articolo.ID = GENERIC_ID_NOT_VALID Then
                            CreaArticoloNonCensito(vCodArtForn, {}, vDescrArt, vAliquotaIVA, vPrezzo, 1, -1, 0D, Articolo_TipoVend.AZeroPerMille, -1)
                        End If

                        'Creo la riga
                        DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        DocAcqRiga("IDDocAcqTestata") = Riga("IDDocAcqTestata")
                        DocAcqRiga("NumRiga") = GetNumRiga()
                        DocAcqRiga("CodOmaggio") = 0S
                        ' Field 0 sets the line type: "77" and "78" map to the two special types,
                        ' and any other value gives a normal line.
                        Select Case vSplitted(0)
                            Case "77"
                                DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.CorrispettivoCessione.ToString("D")
                            Case "78"
                                DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Conto_Lavoro.ToString("D")
                            Case Else
                                DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Normale.ToString("D")
                        End Select

                        DocAcqRiga("IDArt") = _Articolo.ID
                        DocAcqRiga("IDFornitore") = _IDFornitore
                        DocAcqRiga("IDDeposito") = GENERIC_ID_NOT_VALID
                        DocAcqRiga("CodArtForn") = vCodArtForn
                        DocAcqRiga("CodVendita") = String.Empty
                        DocAcqRiga("CodLetturaTerm") = String.Empty
                        DocAcqRiga("QtaConf") = _Articolo.QtaConf
                        DocAcqRiga("Descrizione") = vDescrArt
                        DocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        DocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        DocAcqRiga("AliquotaIVA") = vAliquotaIVA
                        DocAcqRiga("FLOrdinabile") = True
                        DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.PrezzoNettoFattura.ToString("D")
                        DocAcqRiga("CostoAggVal") = 0D
                        DocAcqRiga("CostoAggPerc") = 0D
                        DocAcqRiga("ScontoVal") = 0D
                        DocAcqRiga("ScontoPerc") = String.Empty
                        ' When the purchase unit is a packaging unit, the file price counts per
                        ' piece and is multiplied by the supplier's pieces per carton, so 1.20
                        ' with 12 pieces gives 14.40. Otherwise the price is used as it is. No
                        ' discount applies, so both costs are equal.
                        If UnMis.Imballo Then
                            DocAcqRiga("CostoNettoSconti") = vPrezzo * _ArticoloFornitore.PezziCartone
                            DocAcqRiga("Costo") = vPrezzo * _ArticoloFornitore.PezziCartone
                        Else
                            DocAcqRiga("CostoNettoSconti") = vPrezzo
                            DocAcqRiga("Costo") = vPrezzo
                        End If
                        DocAcqRiga("IDUnitaMisuraAcq") = UnMis.ID
                        If _Articolo.CodTipoVendArt = Articolo_TipoVend.AZeroPerMille Then
                            ' Field 5 is parsed with it-IT rules, so "2,5" becomes 2.5.
                            DocAcqRiga("Quantita") = Decimal.Parse(vSplitted(5), Globalization.NumberStyles.Any, CultureIT)
                            DocAcqRiga("QtaMisura") = 0D
                        Else
                            ' For sale types other than AZeroPerMille, Quantita is 1 and the
                            ' amount goes into QtaMisura.
                            DocAcqRiga("Quantita") = 1D
                            DocAcqRiga("QtaMisura") = Decimal.Parse(vSplitted(5), Globalization.NumberStyles.Any, CultureIT)
                        End If
                        DocAcqRiga("FLEsportato") = False
                        DocAcqRiga("Nota") = String.Empty
                        DocAcqRiga("InfoExport") = String.Empty
                        DocAcqRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)

                    End If
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the fixed-width layout that carries a document-type letter. Nonempty lines shorter
    ''' than 152 characters are skipped without error, and every line uses the "PZ" unit, looked up
    ''' once before reading.
    ''' </summary>
    Private Sub ReadDocSAIS(FullFileName As String)
        Dim airow As String
        Dim vCodFornArt, vNumDoc As String, vDataDoc As Date
        Dim vDescrArt, vCodVend As String, vPrezzo As Decimal, vPezziCartone As Integer
        Dim vAliquotaIVA As Decimal
        Dim Riga As DataRow, DocAcqRiga As DataRow
        Dim vIDUM As Integer

        ' The unit lookup object is disposed right after "PZ" is fetched; only the ID is kept for
        ' the loop.
        Using UnMis As New Anag.UnitaMisura(_DBParams)
            vIDUM = UnMis.GetItemIDBySigla("PZ")
        End Using

        Riga = Nothing
        Using sr As New IO.StreamReader(FullFileName)
            Do
                'Legge la prima riga di testo
                airow = sr.ReadLine()
                'Esci quando sono alla fine
                If airow Is Nothing Then Exit Do
                If String.IsNullOrEmpty(airow) = False Then
                    ' The 152-character guard covers every field read below, the last of which
                    ' ends at offset 149.
                    If airow.Length >= 152 Then
                        ' The document number is characters 7-12, trimmed but with its leading
                        ' zeros kept.
                        vNumDoc = airow.Substring(7, 6).Trim()
                        vDataDoc = Date.ParseExact(airow.Substring(13, 8).Trim(), FormatYYYYMMDD, System.Globalization.CultureInfo.InvariantCulture)
                        ' As in the Moderna reader, only a change from the previous line's number
                        ' or date opens a new header.
                        If Riga Is Nothing OrElse Riga("Numero").ToString() <> vNumDoc OrElse CDate(Riga("Data")) <> vDataDoc Then
                            'Creo la testata
                            Riga = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            Riga("IDDocAcqTestata") = GetTemporaryID()
                            Riga("IDPV") = _IDPV
                            Riga("IDFornitore") = _IDFornitore
                            Riga("CodIDMercato") = String.Empty
                            Riga("CodStato") = DocAcqTestata_Stato.Modificabile.ToString("D")
                            ' Character 6 gives the document type: F invoice, B DDT, N credit
                            ' note. Any other letter leaves CodTipo at the default value of the
                            ' DocAcqTestata column.
                            Dim TipoDoc = airow.Substring(6, 1).Trim()
                            Select Case TipoDoc
                                Case "F"
                                    Riga("CodTipo") = DocAcqTestata_Tipo.Fattura.ToString("D")
                                Case "B"
                                    Riga("CodTipo") = DocAcqTestata_Tipo.DDT.ToString("D")
                                Case "N" 'nota
                                    Riga("CodTipo") = DocAcqTestata_Tipo.NotaDiCredito.ToString("D")
                                Case Else
                                    'Non faccio nulla, lascio il valore di DEFAULT
                            End Select

                            Riga("Numero") = vNumDoc
                            Riga("Data") = vDataDoc
                            Riga("DataMov") = vDataDoc
                            Riga("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            Riga("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            Riga("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            Riga("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            Riga("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            Riga("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            Riga("SpeseTrasportoIVA") = 0D
                            Riga("FLMultiForn") = False
                            Riga("DataTrasmissione") = #1/1/1900#
                            Riga("Nota") = String.Empty
                            Riga("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(Riga)
                        End If

                        'Leggo il codice articolo e lo inserisco nell'anagrafica articolo/fornitore
                        vCodFornArt = airow.Substring(41, 15).Trim()
                        vDescrArt = airow.Substring(56, 50).Trim()
                        ' The VAT rate at characters 134-135 is parsed with the invariant culture.
                        vAliquotaIVA = Decimal.Parse(airow.Substring(134, 2).Trim(), Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture)
                        ' Pieces per carton come from characters 107-113, parsed with
                        ' NumberStyles.Any and the current culture.
                        vPezziCartone = Integer.Parse(airow.Substring(107, 7), Globalization.NumberStyles.Any)
                        ' The amount at characters 124-133 is in thousandths and is divided by the
                        ' piece count that becomes the line quantity, giving a unit price.
                        ' "0000012000" with 6 pieces gives 12 / 6 = 2.000, rounded away from zero
                        ' to three decimals. A zero piece count makes the division throw
                        ' DivideByZeroException.
                        vPrezzo = Decimal.Parse(airow.Substring(124, 10).Trim(), Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture) / 1000 / vPezziCartone
                        vPrezzo = Math.Round(vPrezzo, 3, MidpointRounding.AwayFromZero)

                        ' The sale code at characters 136-148 goes to InitAnagArt and to
                        ' CodVendita; the pieces value passed to InitAnagArt is 1, not the count
                        ' from the file.
                        vCodVend = airow.Substring(136, 13).Trim()
                        InitAnagArt(vCodFornArt, {vCodVend}, 1)

                        If _Articolo.ID = GENERIC_ID_NOT_VALID Then CreaArticoloNonCensito(vCodFornArt, {vCodVend}, vDescrArt, vAliquotaIVA, vPrezzo, 1, -1, 0D, Articolo_TipoVend.AZeroPerMille, -1)

                        'Creo la riga
                        DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        DocAcqRiga("IDDocAcqTestata") = Riga("IDDocAcqTestata")
                        DocAcqRiga("NumRiga") = GetNumRiga()
                        DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Normale.ToString("D")
                        DocAcqRiga("IDArt") = _Articolo.ID
                        DocAcqRiga("IDFornitore") = _IDFornitore
                        DocAcqRiga("IDDeposito") = GENERIC_ID_NOT_VALID
                        DocAcqRiga("CodArtForn") = vCodFornArt
                        DocAcqRiga("CodVendita") = vCodVend
                        DocAcqRiga("CodLetturaTerm") = String.Empty
                        DocAcqRiga("QtaConf") = _Articolo.QtaConf
                        DocAcqRiga("Descrizione") = vDescrArt
                        DocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        ' PezziCartone comes from _ArticoloFornitore, while the file's count
                        ' becomes Quantita below.
                        DocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        DocAcqRiga("AliquotaIVA") = vAliquotaIVA
                        DocAcqRiga("FLOrdinabile") = True
                        DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.PrezzoNettoFattura.ToString("D")
                        DocAcqRiga("CostoAggVal") = 0D
                        DocAcqRiga("CostoAggPerc") = 0D
                        DocAcqRiga("ScontoVal") = 0D
                        DocAcqRiga("ScontoPerc") = String.Empty
                        ' Both costs are the unit price, and Quantita is the file's count whatever
                        ' the article's sale type, with QtaMisura fixed at 0.
                        DocAcqRiga("CostoNettoSconti") = vPrezzo
                        DocAcqRiga("Costo") = vPrezzo
                        DocAcqRiga("IDUnitaMisuraAcq") = vIDUM
                        DocAcqRiga("Quantita") = vPezziCartone
                        DocAcqRiga("QtaMisura") = 0D
                        DocAcqRiga("FLEsportato") = False
                        DocAcqRiga("Nota") = String.Empty
                        DocAcqRiga("InfoExport") = String.Empty
                        DocAcqRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)
                    End If
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Reads a fixed-width layout whose nonempty lines must be at least 161 characters long,
    ''' because the sale code ends there; a shorter line makes Substring throw.
    ''' </summary>
    Private Sub ReadDocSidis(FullFileName As String)
        Dim Riga As DataRow, DocAcqRiga As DataRow

        Dim airow As String
        Dim vNumDoc As String, vDataDoc As Date
        Dim vCodArtForn, vCodVend As String, vImportoNetto As Decimal
        Dim vDescrArt As String
        Dim vAliquotaIVA As Decimal
        Dim vQta As Decimal
        Dim vDimUM As String
        Dim vIDUM As Integer

        Riga = Nothing
        Using UnitaMisura As New Anag.UnitaMisura(_DBParams)

            Using sr As New IO.StreamReader(FullFileName)
                Do
                    'Legge la prima riga di testo
                    airow = sr.ReadLine()
                    'Esci quando sono alla fine
                    If airow Is Nothing Then Exit Do
                    If String.IsNullOrEmpty(airow) = False Then

                        ' The number is characters 1-7 with leading zeros removed; character 0 is
                        ' not read.
                        vNumDoc = airow.Substring(1, 7).TrimStart("0"c).Trim
                        vDataDoc = Date.ParseExact(airow.Substring(8, 8), FormatYYYYMMDD, System.Globalization.CultureInfo.InvariantCulture)
                        ' As in the other fixed-width readers, only a change from the previous
                        ' line's number or date opens a new header.
                        If Riga Is Nothing OrElse Riga("Numero").ToString() <> vNumDoc OrElse CDate(Riga("Data")) <> vDataDoc Then
                            'Creo la testata
                            Riga = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            Riga("IDDocAcqTestata") = GetTemporaryID()
                            Riga("IDPV") = _IDPV
                            Riga("IDFornitore") = _IDFornitore
                            Riga("CodIDMercato") = String.Empty
                            Riga("CodStato") = DocAcqTestata_Stato.Modificabile.ToString("D")
                            Riga("CodTipo") = DocAcqTestata_Tipo.Fattura
                            Riga("Numero") = vNumDoc
                            Riga("Data") = vDataDoc
                            Riga("DataMov") = vDataDoc
                            Riga("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            Riga("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            Riga("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            Riga("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            Riga("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            Riga("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            Riga("SpeseTrasportoIVA") = 0D
                            Riga("FLMultiForn") = False
                            Riga("DataTrasmissione") = #1/1/1900#
                            Riga("Nota") = String.Empty
                            Riga("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(Riga)
                        End If

                        'Leggo il codice articolo e lo inserisco nell'anagrafica articolo/fornitore
                        vCodVend = airow.Substring(148, 13).Trim
                        ' The supplier code is characters 48-54 with leading zeros removed; the
                        ' sale code at 148-160 goes to InitAnagArt and is stored as CodVendita.
                        vCodArtForn = airow.Substring(48, 7).Trim.TrimStart("0"c)
                        InitAnagArt(vCodArtForn, {vCodVend}, 1)

                        vDescrArt = airow.Substring(55, 22).Trim()
                        ' The VAT rate at characters 93-94 is parsed with the current culture.
                        vAliquotaIVA = Decimal.Parse(airow.Substring(93, 2).Trim())

                        ' Characters 103-111 are a net amount in thousandths, so "000012345" gives
                        ' 12.345. It is stored as both CostoNettoSconti and Costo, without scaling
                        ' by quantity or pieces.
                        vImportoNetto = Math.Round(Decimal.Parse(airow.Substring(103, 9)) / 1000, 3)
                        ' The unit code is characters 79-80; an unknown code falls back to "PZ".
                        vDimUM = airow.Substring(79, 2).ToUpper.Trim()
                        vIDUM = UnitaMisura.GetItemIDBySigla(vDimUM)
                        If vIDUM = GENERIC_ID_NOT_VALID Then
                            vIDUM = UnitaMisura.GetItemIDBySigla("PZ")
                        End If
                        Dim UnMis As Anag.UnitaMisura.UnitaMisura = UnitaMisura.GetItem(vIDUM)
                        ' The quantity at characters 95-102 is in thousandths, so "00002500" gives
                        ' 2.5.
                        vQta = Decimal.Parse(airow.Substring(95, 8)) / 1000

                        If _Articolo.ID = GENERIC_ID_NOT_VALID Then
                            CreaArticoloNonCensito(vCodArtForn, {vCodVend}, vDescrArt, vAliquotaIVA, vImportoNetto, 1, -1, 0D, Articolo_TipoVend.AZeroPerMille, -1)
                        End If

                        'Creo la riga
                        DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        DocAcqRiga("IDDocAcqTestata") = Riga("IDDocAcqTestata")
                        DocAcqRiga("NumRiga") = GetNumRiga()
                        DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Normale.ToString("D")
                        DocAcqRiga("IDArt") = _Articolo.ID
                        DocAcqRiga("IDFornitore") = _IDFornitore
                        DocAcqRiga("IDDeposito") = GENERIC_ID_NOT_VALID
                        DocAcqRiga("CodArtForn") = vCodArtForn
                        DocAcqRiga("CodVendita") = vCodVend
                        DocAcqRiga("CodLetturaTerm") = String.Empty
                        DocAcqRiga("QtaConf") = _Articolo.QtaConf
                        DocAcqRiga("Descrizione") = vDescrArt
                        DocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        DocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        DocAcqRiga("AliquotaIVA") = vAliquotaIVA
                        DocAcqRiga("FLOrdinabile") = True
                        DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.PrezzoNettoFattura.ToString("D")
                        DocAcqRiga("CostoNettoSconti") = vImportoNetto
                        DocAcqRiga("CostoAggVal") = 0D
                        DocAcqRiga("CostoAggPerc") = 0D
                        DocAcqRiga("ScontoVal") = 0D
                        DocAcqRiga("ScontoPerc") = String.Empty
                        DocAcqRiga("Costo") = vImportoNetto
                        DocAcqRiga("IDUnitaMisuraAcq") = vIDUM
                        ' AZeroPerMille articles take the quantity as Quantita; other articles
                        ' take Quantita 1 and put the amount in QtaMisura.
                        If _Articolo.CodTipoVendArt = Articolo_TipoVend.AZeroPerMille Then
                            DocAcqRiga("Quantita") = vQta
                            DocAcqRiga("QtaMisura") = 0D
                        Else
                            DocAcqRiga("Quantita") = 1D
                            DocAcqRiga("QtaMisura") = vQta
                        End If
                        DocAcqRiga("FLEsportato") = False
                        DocAcqRiga("Nota") = String.Empty
                        DocAcqRiga("InfoExport") = String.Empty
                        DocAcqRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)
                    End If
                Loop
            End Using
        End Using
    End Sub

#End Region

End Class
