' Reads three supplier file layouts into the in-memory purchase-document DataSet _dsDocAcq: two
' fixed-width formats where a record-type prefix marks header and detail lines, and one
' pipe-delimited format where every line repeats its document number and date. Each reader walks
' the file line by line and keeps the current header in rowTestata. Every article or message row
' it adds is linked to that header through IDDocAcqTestata. For article lines, InitAnagArt runs
' first, and CreaArticoloNonCensito also runs when _Articolo.ID is -1, before the row copies
' QtaConf, IDUnitaMisuraConf and PezziCartone from _Articolo and _ArticoloFornitore. Header
' defaults for surcharges, discounts and transport come from _FornitorePV, and IDs and row numbers
' come from GetTemporaryID and GetNumRiga.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.FornPuntiVendita
Imports Sydadex.Anag.FornPuntiVendita.FornPuntoVendita
Imports Sydadex.Anag.UnitaMisura
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.FileSystem
Imports Sydadex.Shared.MathFunctions

Partial Public Class ImportDocAcqForn
    Implements IDisposable

    ' dichiarazione variabili locali minimo

#Region " Private "

    ''' <summary>
    ''' Parses a fixed-width file in which column 0 holds the record type ("T" header, "D" detail)
    ''' and every other field sits at a fixed offset. A header line must come before any detail
    ''' line, because detail rows read IDDocAcqTestata from rowTestata.
    ''' </summary>
    Private Sub ReadDocPetrillo(ByVal FullFileName As String)
        Dim strNumeroDoc As String
        Dim datDataDoc As Date
        Dim TipoDoc As DocAcqTestata_Tipo
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        Dim strCodArtForn As String
        Dim strCodVendita As String
        Dim strDescArt As String
        Dim decAliquota As Decimal
        Dim decQta As Decimal
        Dim decCosto As Decimal
        Dim strInfoExport As String
        Dim aScontoPerc As String()
        Dim decScontoVal As Decimal

        ' Used only to turn the two-letter unit code of article lines into an ID; the Finally
        ' block disposes it on both normal and exceptional exit.
        Dim oUnitaMisura As New Anag.UnitaMisura(_DBParams)
        Try

            Using sr As New StreamReader(FullFileName)

                Do
                    Dim strRiga = sr.ReadLine()
                    ' End of stream leaves the method from inside Using and Try, so the reader and
                    ' oUnitaMisura are still disposed.
                    If strRiga Is Nothing Then Exit Sub
                    If String.IsNullOrEmpty(strRiga) Then Continue Do

                    ' The first character is upper-cased, so "t" and "d" match too; a line
                    ' starting with a space trims to "" and, like any other unknown type, is
                    ' ignored.
                    Select Case strRiga.Substring(0, 1).ToUpper.Trim
                        Case "T" ' testata
                            ' Leading zeros are stripped from the six-character number, so
                            ' "000123" becomes "123"; an all-zero number becomes an empty string.
                            strNumeroDoc = strRiga.Substring(56, 6).Trim.TrimStart("0"c)
                            datDataDoc = Date.ParseExact(strRiga.Substring(48, 8).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
                            TipoDoc = DocAcqTestata_Tipo.DocAccPC
                            ' Only the most recent header is compared. Repeated identical header
                            ' lines in a row therefore feed one document, but the same number and
                            ' date after another document's header create a second header row.
                            If Not rowTestata Is Nothing Then
                                If rowTestata.Item("Numero").ToString = strNumeroDoc AndAlso _
                                    CDate(rowTestata.Item("Data")) = datDataDoc Then Continue Do
                            End If

                            rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow

                            ' The temporary ID is what detail rows copy into IDDocAcqTestata, so
                            ' it must be set before any row of this document is added.
                            rowTestata.Item("IDDocAcqTestata") = GetTemporaryID()
                            rowTestata.Item("IDPV") = _IDPV
                            rowTestata.Item("IDFornitore") = _IDFornitore
                            rowTestata.Item("CodIDMercato") = String.Empty
                            ' State and later type codes are stored as the numeric form of the
                            ' enum ("D" format), not its name.
                            rowTestata.Item("CodStato") = DocAcqTestata_Stato.InCorso.ToString("D")
                            rowTestata.Item("CodTipo") = TipoDoc
                            rowTestata.Item("Numero") = strNumeroDoc
                            rowTestata.Item("Data") = datDataDoc
                            rowTestata.Item("DataMov") = datDataDoc
                            rowTestata.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            rowTestata.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            rowTestata.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            rowTestata.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            rowTestata.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            rowTestata.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            rowTestata.Item("SpeseTrasportoIVA") = 0D ' default iva 0
                            rowTestata.Item("FLMultiForn") = False
                            ' A fixed date is stored here instead of leaving the column empty.
                            rowTestata.Item("DataTrasmissione") = New Date(1900, 1, 1)
                            rowTestata.Item("Nota") = String.Empty
                            rowTestata.Item("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)

                        Case "D" ' dettaglio

                            ' Column 18 splits detail lines into article lines ("C") and free-text
                            ' description lines ("D"); detail lines with any other letter add
                            ' nothing.
                            If strRiga.Substring(18, 1).ToUpper.Equals("C") Then ' riga "articolo"

                                strCodArtForn = strRiga.Substring(19, 8).Trim
                                strDescArt = strRiga.Substring(162, 40).Trim
                                ' The two-digit VAT rate is taken as a whole number, so "22" gives
                                ' 22.
                                decAliquota = Decimal.Parse(strRiga.Substring(120, 2), NumberStyles.Any, CultureInfo.InvariantCulture)
                                ' Eleven digits with three implied decimals: "00000012500" is
                                ' 12.5. The row keeps the full value (see Quantita).
                                decQta = Decimal.Parse(strRiga.Substring(97, 11), NumberStyles.Any) / 1000
                                ' Thirteen digits with four implied decimals: "0000000125000" /
                                ' 10000 = 12.5.
                                decCosto = Decimal.Parse(strRiga.Substring(47, 13).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 10000
                                ' Seven digits with two implied decimals: "0000150" / 100 = 1.50
                                ' as a discount amount.
                                decScontoVal = Decimal.Parse(strRiga.Substring(60, 7)) / 100
                                ' Reset for each article line so percentages from the previous
                                ' line do not carry over; the five checks below append one entry
                                ' per filled slot.
                                aScontoPerc = {}
                                ' Each of the five six-character percentage slots (offsets 67, 73,
                                ' 79, 85, 91) is added only if it is not all zeros, with three
                                ' implied decimals: "010000" becomes "10.000".
                                If Not String.IsNullOrEmpty(strRiga.Substring(67, 6).TrimStart("0"c)) Then ReDim Preserve aScontoPerc(aScontoPerc.GetUpperBound(0) + 1) : aScontoPerc(aScontoPerc.GetUpperBound(0)) = (Decimal.Parse(strRiga.Substring(67, 6)) / 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                If Not String.IsNullOrEmpty(strRiga.Substring(73, 6).TrimStart("0"c)) Then ReDim Preserve aScontoPerc(aScontoPerc.GetUpperBound(0) + 1) : aScontoPerc(aScontoPerc.GetUpperBound(0)) = (Decimal.Parse(strRiga.Substring(73, 6)) / 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                If Not String.IsNullOrEmpty(strRiga.Substring(79, 6).TrimStart("0"c)) Then ReDim Preserve aScontoPerc(aScontoPerc.GetUpperBound(0) + 1) : aScontoPerc(aScontoPerc.GetUpperBound(0)) = (Decimal.Parse(strRiga.Substring(79, 6)) / 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                If Not String.IsNullOrEmpty(strRiga.Substring(85, 6).TrimStart("0"c)) Then ReDim Preserve aScontoPerc(aScontoPerc.GetUpperBound(0) + 1) : aScontoPerc(aScontoPerc.GetUpperBound(0)) = (Decimal.Parse(strRiga.Substring(85, 6)) / 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                ' With the first and third slots filled, e.g. "010000" and
                                ' "005000", the array is {"10.000", "5.000"} and is joined below
                                ' as "10.000+5.000".
                                If Not String.IsNullOrEmpty(strRiga.Substring(91, 6).TrimStart("0"c)) Then ReDim Preserve aScontoPerc(aScontoPerc.GetUpperBound(0) + 1) : aScontoPerc(aScontoPerc.GetUpperBound(0)) = (Decimal.Parse(strRiga.Substring(91, 6)) / 1000).ToString("##0.000", CultureInfo.InvariantCulture)

                                strInfoExport = strRiga.Substring(227, 5).Trim

                                ' Pieces per case comes from the five characters at offset 227;
                                ' Integer.Parse throws if this field is blank or not numeric.
                                Dim intPzCollo = Integer.Parse(strInfoExport)

                                ' Leading zeros are removed first, so "0012345678905" becomes
                                ' "12345678905" (11 digits).
                                strCodVendita = strRiga.Substring(27, 13).Trim.TrimStart("0"c)

                                'tolgo eventuale "0" lasciato da alcuni client di GDO a doppio listino
                                If strCodVendita.Length.Equals(11) OrElse strCodVendita.Length.Equals(10) Then
                                    ' A 10- or 11-digit code gets one leading zero back, so the
                                    ' example above becomes "012345678905" (12 digits) before the
                                    ' barcode check.
                                    strCodVendita = "0" & strCodVendita
                                End If
                                ' A code that fails the UPC/EAN check is replaced by Nothing, and
                                ' that Nothing is what is passed to the lookup and stored in
                                ' CodVendita.
                                If Not eBarCode.IsUpcEanOK(strCodVendita) Then strCodVendita = Nothing

                                ' The barcode is wrapped in a one-element array even when it is
                                ' Nothing.
                                InitAnagArt(strCodArtForn, {strCodVendita}, intPzCollo)

                                ' When the lookup leaves _Articolo.ID at -1, the article is
                                ' created from the values on this line before the row reads
                                ' _Articolo.
                                If _Articolo.ID = -1 Then
                                    CreaArticoloNonCensito(strCodArtForn, {strCodVendita}, strDescArt, decAliquota, decCosto, intPzCollo, -1, 0, Articolo_TipoVend.AQuantita, -1)
                                End If

                                rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                                ' rowTestata is the last header seen (or skipped as a repeat), so
                                ' every detail line belongs to the nearest header above it.
                                rowRiga.Item("IDDocAcqTestata") = rowTestata.Item("IDDocAcqTestata")
                                rowRiga.Item("NumRiga") = GetNumRiga()
                                rowRiga.Item("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                                rowRiga.Item("IDArt") = _Articolo.ID
                                rowRiga.Item("IDFornitore") = _IDFornitore
                                rowRiga.Item("IDDeposito") = -1
                                rowRiga.Item("CodArtForn") = strCodArtForn
                                rowRiga.Item("CodVendita") = strCodVendita
                                rowRiga.Item("CodLetturaTerm") = String.Empty
                                rowRiga.Item("QtaConf") = _Articolo.QtaConf
                                rowRiga.Item("Descrizione") = strDescArt
                                rowRiga.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                rowRiga.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                                rowRiga.Item("AliquotaIVA") = decAliquota
                                rowRiga.Item("FLOrdinabile") = True
                                rowRiga.Item("CodTipoListino") = DocAcqRiga_TipoPrezzo.FORN.ToString("D")
                                rowRiga.Item("CostoAggVal") = 0D
                                rowRiga.Item("CostoAggPerc") = 0D
                                rowRiga.Item("ScontoVal") = decScontoVal
                                rowRiga.Item("ScontoPerc") = String.Join("+", aScontoPerc)
                                ' The net cost is computed by ImportoNetto from the same discount
                                ' amount and "+"-joined percentage string stored in ScontoVal and
                                ' ScontoPerc, so the three columns stay consistent.
                                rowRiga.Item("CostoNettoSconti") = ImportoNetto(decCosto, 0, 0, decScontoVal, String.Join("+", aScontoPerc), String.Empty, 3, TipoFormula.CostoScortaPiena)
                                rowRiga.Item("Costo") = decCosto

                                ' The unit code at offset 118 is looked up by its two-letter code;
                                ' a return of -1 means no match.
                                Dim intIDUnitaMisura As Integer = oUnitaMisura.GetItemIDBySigla(strRiga.Substring(118, 2).ToUpper.Trim)
                                If intIDUnitaMisura = -1 Then
                                    'se unitÃ  di misura non identificata mi appoggio a PZ
                                    intIDUnitaMisura = oUnitaMisura.GetItemIDBySigla("PZ")
                                End If
                                rowRiga.Item("IDUnitaMisuraAcq") = intIDUnitaMisura
                                ' The fraction is kept: 12.750 stays 12.750.
                                rowRiga.Item("Quantita") = decQta
                                rowRiga.Item("QtaMisura") = 0D

                                ' An "S" at offset 202 flags the line as a free-goods line
                                ' (CodOmaggio 1); any other character gives 0.
                                If strRiga.Substring(202, 1).ToUpper.Equals("S") Then
                                    rowRiga.Item("CodOmaggio") = 1
                                Else
                                    rowRiga.Item("CodOmaggio") = 0
                                End If
                                rowRiga.Item("FLEsportato") = False
                                rowRiga.Item("Nota") = String.Empty
                                rowRiga.Item("InfoExport") = String.Empty
                                rowRiga.Item("TimeStampCol") = Nothing

                                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

                            ElseIf strRiga.Substring(18, 1).ToUpper.Equals("D") Then  ' riga "descrizione"
                                ' Description lines become message rows that carry only text:
                                ' article, supplier, unit and amounts are all -1, zero or empty.
                                rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                                rowRiga.Item("IDDocAcqTestata") = rowTestata.Item("IDDocAcqTestata")
                                rowRiga.Item("NumRiga") = GetNumRiga()
                                rowRiga.Item("CodTipo") = DocAcqRiga_Tipo.Messaggio.ToString("D")
                                rowRiga.Item("IDArt") = -1
                                rowRiga.Item("IDFornitore") = -1
                                rowRiga.Item("IDDeposito") = -1
                                rowRiga.Item("CodArtForn") = String.Empty
                                rowRiga.Item("CodVendita") = String.Empty
                                rowRiga.Item("CodLetturaTerm") = String.Empty
                                rowRiga.Item("QtaConf") = 0
                                ' The text is taken from offset 122 here, not offset 162 as on
                                ' article lines.
                                rowRiga.Item("Descrizione") = strRiga.Substring(122, 40).Trim
                                rowRiga.Item("IDUnitaMisura") = -1
                                rowRiga.Item("PezziCartone") = 0
                                rowRiga.Item("AliquotaIVA") = 0
                                rowRiga.Item("FLOrdinabile") = True
                                rowRiga.Item("CodTipoListino") = DocAcqRiga_TipoPrezzo.FORN.ToString("D")
                                rowRiga.Item("CostoAggVal") = 0D
                                rowRiga.Item("CostoAggPerc") = 0D
                                rowRiga.Item("ScontoVal") = 0D
                                rowRiga.Item("ScontoPerc") = String.Empty
                                rowRiga.Item("CostoNettoSconti") = 0D
                                rowRiga.Item("Costo") = 0D
                                rowRiga.Item("IDUnitaMisuraAcq") = -1
                                rowRiga.Item("Quantita") = 0
                                rowRiga.Item("QtaMisura") = 0D
                                rowRiga.Item("CodOmaggio") = 0
                                rowRiga.Item("FLEsportato") = False
                                rowRiga.Item("Nota") = String.Empty
                                rowRiga.Item("InfoExport") = String.Empty
                                rowRiga.Item("TimeStampCol") = Nothing

                                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

                            End If

                    End Select

                Loop

            End Using


        Finally
            ' oUnitaMisura is created before Try and never reassigned, so this check always finds
            ' it set.
            If Not oUnitaMisura Is Nothing Then oUnitaMisura.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Parses a pipe-delimited file in which every line is an article line and carries its own
    ''' document number (field 7) and date (field 8). A new header is opened whenever either value
    ''' changes from the previous line.
    ''' </summary>
    Private Sub ReadDocBellu(ByVal FullFileName As String)

        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow

        ' Prices and quantities in this format use the Italian culture, so "12,50" parses as 12.5
        ' and "1.234,50" as 1234.5.
        Dim culture As CultureInfo = New CultureInfo("it-IT")

        Using sr As New StreamReader(FullFileName)

            Dim strRiga As String
            Do

                strRiga = sr.ReadLine()

                If strRiga Is Nothing Then Exit Sub

                ' Lines with fewer than 13 fields are skipped, which also covers empty lines,
                ' since splitting "" gives a single field.
                Dim aCampi As String() = strRiga.Split("|"c)
                If aCampi.Length < 13 Then Continue Do

                Dim strNumeroDoc = aCampi(7).Trim
                ' Only the first eight characters of field 8 are used, so any time part after
                ' "yyyyMMdd" is ignored.
                Dim datDataDoc = Date.ParseExact(aCampi(8).Trim.Substring(0, 8), "yyyyMMdd", CultureInfo.InvariantCulture)

                ' -- start testata

                If rowTestata Is Nothing OrElse _
                    (rowTestata.Item("Numero").ToString <> strNumeroDoc OrElse _
                    CDate(rowTestata.Item("Data")) <> datDataDoc) Then

                    ' Reached on the first valid line and whenever number or date differs from the
                    ' current header. As in the fixed-width reader, a document whose lines are not
                    ' contiguous gets a separate header for each run.
                    rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow

                    rowTestata.Item("IDDocAcqTestata") = GetTemporaryID()
                    rowTestata.Item("IDPV") = _IDPV
                    rowTestata.Item("IDFornitore") = _IDFornitore
                    rowTestata.Item("CodIDMercato") = String.Empty
                    rowTestata.Item("CodStato") = DocAcqTestata_Stato.InCorso.ToString("D")
                    rowTestata.Item("CodTipo") = DocAcqTestata_Tipo.DocAccPC
                    rowTestata.Item("Numero") = strNumeroDoc
                    rowTestata.Item("Data") = datDataDoc
                    rowTestata.Item("DataMov") = datDataDoc
                    rowTestata.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                    rowTestata.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                    rowTestata.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                    rowTestata.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                    rowTestata.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                    rowTestata.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                    rowTestata.Item("SpeseTrasportoIVA") = 0D ' default iva 0
                    rowTestata.Item("FLMultiForn") = False
                    rowTestata.Item("DataTrasmissione") = New Date(1900, 1, 1)
                    rowTestata.Item("Nota") = String.Empty
                    rowTestata.Item("TimeStampCol") = Nothing

                    _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)

                End If

                ' -- end testata

                Dim strCodArtForn As String = aCampi(0).Trim ' codice articolo acquisto
                ' The barcode is passed to InitAnagArt as read, before the UPC/EAN check below
                ' decides what the row stores.
                Dim strCodVendita As String = aCampi(1).Trim
                ' The case size is always passed as 1, here and to CreaArticoloNonCensito.
                InitAnagArt(strCodArtForn, {strCodVendita}, 1) '1 collo unitario

                Dim strDescArt As String = aCampi(2).Trim
                ' Field 5 is used both as the cost and as the net cost, so the row carries no
                ' separate discount.
                Dim decPrezzoSconti As Decimal = Decimal.Parse(aCampi(5).Trim, culture)

                If _Articolo.ID = -1 Then
                    ' This format has no VAT column, so new articles get _decAliquotaDefault, the
                    ' same rate written to the row below.
                    CreaArticoloNonCensito(strCodArtForn, {strCodVendita}, strDescArt, _decAliquotaDefault, decPrezzoSconti, 1, -1, 0, Articolo_TipoVend.AQuantita, -1)
                End If

                rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                rowRiga.Item("IDDocAcqTestata") = rowTestata.Item("IDDocAcqTestata")
                rowRiga.Item("NumRiga") = GetNumRiga()
                rowRiga.Item("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                rowRiga.Item("IDArt") = _Articolo.ID
                rowRiga.Item("IDFornitore") = _IDFornitore
                rowRiga.Item("IDDeposito") = -1
                rowRiga.Item("CodArtForn") = strCodArtForn

                ' Only a valid UPC/EAN barcode is stored on the row; otherwise an empty string is
                ' written.
                If eBarCode.IsUpcEanOK(strCodVendita) Then
                    rowRiga.Item("CodVendita") = strCodVendita
                Else ' se non compilo il barcode verrà utilizzato quello in anagrafica.
                    rowRiga.Item("CodVendita") = String.Empty
                End If


                rowRiga.Item("CodLetturaTerm") = String.Empty
                rowRiga.Item("QtaConf") = _Articolo.QtaConf
                rowRiga.Item("Descrizione") = strDescArt
                rowRiga.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                rowRiga.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                ' The row takes the default VAT rate regardless of the rate recorded on the
                ' existing article.
                rowRiga.Item("AliquotaIVA") = _decAliquotaDefault
                rowRiga.Item("FLOrdinabile") = True
                rowRiga.Item("CodTipoListino") = DocAcqRiga_TipoPrezzo.FORN.ToString("D")
                rowRiga.Item("CostoNettoSconti") = decPrezzoSconti
                rowRiga.Item("CostoAggVal") = 0D
                rowRiga.Item("CostoAggPerc") = 0D
                rowRiga.Item("ScontoVal") = 0D
                rowRiga.Item("ScontoPerc") = String.Empty
                rowRiga.Item("Costo") = decPrezzoSconti
                ' The purchase unit is always ID 1, because the file has no unit field.
                rowRiga.Item("IDUnitaMisuraAcq") = 1
                ' Parsed with the same it-IT culture used for the
                ' price.
                rowRiga.Item("Quantita") = Decimal.Parse(aCampi(3).Trim, culture)
                rowRiga.Item("QtaMisura") = 0D
                rowRiga.Item("FLEsportato") = False
                rowRiga.Item("Nota") = String.Empty
                rowRiga.Item("InfoExport") = String.Empty
                rowRiga.Item("TimeStampCol") = Nothing

                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

            Loop

        End Using

    End Sub

    ''' <summary>
    ''' Parses a fixed-width file where the first two characters give the record type ("01" header,
    ''' "02" detail). Unlike the other readers, a header that repeats an earlier document's number
    ''' and date reuses that document instead of opening a new one.
    ''' </summary>
    Private Sub ReadDocCasaPiu(ByVal FullFileName As String)

        Dim strNumeroDoc As String
        Dim datDataDoc As Date
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow = Nothing
        Dim strCodArtForn As String
        Dim strCodVendita As String
        Dim strDescArt As String
        Dim decAliquota As Decimal
        Dim decCosto As Decimal
        Dim strAcqUnitaMisura As String
        Dim intAcqPezziCollo As Integer
        Dim oUnitaMisura As New Anag.UnitaMisura(_DBParams)
        Try

            Using sr As New StreamReader(FullFileName)

                Dim strRiga As String
                Do

                    strRiga = sr.ReadLine()

                    If strRiga Is Nothing Then Exit Sub

                    If String.IsNullOrEmpty(strRiga) Then Continue Do

                    ' Record types other than "01" and "02" are ignored.
                    Select Case strRiga.Substring(0, 2)
                        Case "01" ' testata

                            ' The six-character number is kept as read, without trimming, so
                            ' leading zeros and spaces stay part of it.
                            strNumeroDoc = strRiga.Substring(7, 6)
                            ' The date has a two-digit year in "yyMMdd" form.
                            datDataDoc = Date.ParseExact(strRiga.Substring(13, 6), "yyMMdd", CultureInfo.InvariantCulture)

                            ' Fast path: a header identical to the current one changes nothing.
                            If Not rowTestata Is Nothing Then
                                If rowTestata.Item("Numero").ToString = strNumeroDoc AndAlso _
                                    CDate(rowTestata.Item("Data")) = datDataDoc Then Continue Do
                            End If

                            ' rowTestata is cleared and all existing headers are searched, so a
                            ' number and date seen earlier in the file reattach later details to
                            ' that earlier document.
                            If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                rowTestata = Nothing
                                For i = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                    Dim rowT = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                    If rowT.Item("Numero").ToString = strNumeroDoc AndAlso
                                        CDate(rowT.Item("Data")) = datDataDoc Then
                                        rowTestata = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                        Exit For
                                    End If
                                    rowT = Nothing
                                Next
                            End If

                            ' A header found by the search becomes the current one, and no new row
                            ' is added.
                            If Not rowTestata Is Nothing Then Continue Do

                            rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow

                            rowTestata.Item("IDDocAcqTestata") = GetTemporaryID()
                            rowTestata.Item("IDPV") = _IDPV
                            rowTestata.Item("IDFornitore") = _IDFornitore
                            rowTestata.Item("CodIDMercato") = String.Empty
                            rowTestata.Item("CodStato") = DocAcqTestata_Stato.InCorso.ToString("D")
                            rowTestata.Item("CodTipo") = DocAcqTestata_Tipo.DocAccPC.ToString("D")
                            rowTestata.Item("Numero") = strNumeroDoc
                            rowTestata.Item("Data") = datDataDoc
                            rowTestata.Item("DataMov") = datDataDoc
                            rowTestata.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            rowTestata.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            rowTestata.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            rowTestata.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            rowTestata.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            rowTestata.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            rowTestata.Item("SpeseTrasportoIVA") = 0D ' default iva 0
                            rowTestata.Item("FLMultiForn") = False
                            rowTestata.Item("DataTrasmissione") = New Date(1900, 1, 1)
                            rowTestata.Item("Nota") = String.Empty
                            rowTestata.Item("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)

                            ' -- end testata

                        Case "02" ' dettaglio

                            ' The supplier article code is the 15 characters at offset 7.
                            strCodArtForn = strRiga.Substring(7, 15).Trim

                            ' Detail lines that appear before any header are skipped rather than
                            ' failing.
                            If rowTestata Is Nothing Then Continue Do

                            ' A code of "." marks a line that produces no row.
                            If strCodArtForn = "." Then Continue Do
                            strCodArtForn = strRiga.Substring(7, 15).Trim

                            strCodVendita = strRiga.Substring(106, 13).Trim
                            strDescArt = strRiga.Substring(22, 30).Trim
                            ' Nine digits with three implied decimals: "000012500" / 1000 = 12.5
                            ' as the unit cost.
                            decCosto = Decimal.Parse(strRiga.Substring(61, 9), NumberStyles.Any, CultureInfo.InvariantCulture) / 1000
                            strAcqUnitaMisura = strRiga.Substring(52, 2).ToUpper.Trim
                            ' The unit code "NR" is treated as pieces ("PZ") before the lookup.
                            If strAcqUnitaMisura.Equals("NR") Then
                                strAcqUnitaMisura = "PZ"
                            End If

                            ' The unit record is read once per line, and its Imballo flag and ID
                            ' are used for the cost and the purchase unit below.
                            Dim oSxUnitaMisura = oUnitaMisura.GetItem(oUnitaMisura.GetItemIDBySigla(strAcqUnitaMisura))
                            decAliquota = Decimal.Parse(strRiga.Substring(84, 2), NumberStyles.Any, CultureInfo.InvariantCulture)
                            intAcqPezziCollo = Integer.Parse(strRiga.Substring(79, 4))
                            ' A case size of 0 becomes 1, so the cost multiplication below never
                            ' turns the cost into zero.
                            If intAcqPezziCollo = 0 Then intAcqPezziCollo = 1 'controllo di sicurezza


                            ' Only a valid UPC/EAN barcode is passed to the lookup and to article
                            ' creation; otherwise an empty array is passed. The row still stores
                            ' the barcode text as read.
                            If eBarCode.IsUpcEanOK(strCodVendita) Then
                                InitAnagArt(strCodArtForn, {strCodVendita}, 1)

                                If _Articolo.ID = -1 Then
                                    'Serve a gestire l'UNIVOCITA. tra un'anagrafica esistente e NON esistente
                                    CreaArticoloNonCensito(strCodArtForn, {strCodVendita}, strDescArt, decAliquota, decCosto, intAcqPezziCollo, -1, 0, Articolo_TipoVend.AQuantita, -1)
                                End If
                            Else
                                ' With no usable barcode, the supplier article code is the only
                                ' key for InitAnagArt.
                                InitAnagArt(strCodArtForn, {}, 1)

                                If _Articolo.ID = -1 Then
                                    'Serve a gestire l'UNIVOCITA. tra un'anagrafica esistente e NON esistente
                                    CreaArticoloNonCensito(strCodArtForn, {}, strDescArt, decAliquota, decCosto, intAcqPezziCollo, -1, 0, Articolo_TipoVend.AQuantita, -1)
                                End If
                            End If


                            rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                            rowRiga.Item("IDDocAcqTestata") = rowTestata.Item("IDDocAcqTestata")
                            rowRiga.Item("NumRiga") = GetNumRiga()

                            ' A "6" at offset 87 flags the line as free goods (CodOmaggio 1); any
                            ' other character gives 0.
                            If strRiga.Substring(87, 1).Trim.Equals("6") Then
                                rowRiga.Item("CodOmaggio") = 1S
                            Else
                                rowRiga.Item("CodOmaggio") = 0S
                            End If

                            rowRiga.Item("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                            rowRiga.Item("IDArt") = _Articolo.ID
                            rowRiga.Item("IDFornitore") = _IDFornitore
                            rowRiga.Item("IDDeposito") = -1
                            rowRiga.Item("CodArtForn") = strCodArtForn
                            rowRiga.Item("CodVendita") = strCodVendita
                            rowRiga.Item("CodLetturaTerm") = String.Empty
                            rowRiga.Item("QtaConf") = _Articolo.QtaConf
                            rowRiga.Item("Descrizione") = strDescArt
                            rowRiga.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                            rowRiga.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                            rowRiga.Item("AliquotaIVA") = decAliquota
                            rowRiga.Item("FLOrdinabile") = True
                            rowRiga.Item("CodTipoListino") = DocAcqRiga_TipoPrezzo.FORN.ToString("D")
                            rowRiga.Item("CostoAggVal") = 0D
                            rowRiga.Item("CostoAggPerc") = 0D
                            rowRiga.Item("ScontoVal") = 0D
                            rowRiga.Item("ScontoPerc") = String.Empty

                            ' When the purchase unit is a package, the unit cost is scaled to the
                            ' whole case: 12.5 with 6 pieces per case gives 75 for both cost
                            ' columns.
                            If oSxUnitaMisura.Imballo Then
                                rowRiga.Item("CostoNettoSconti") = decCosto * intAcqPezziCollo
                                rowRiga.Item("Costo") = decCosto * intAcqPezziCollo
                            Else
                                rowRiga.Item("CostoNettoSconti") = decCosto
                                rowRiga.Item("Costo") = decCosto
                            End If

                            ' The ID stored here is the one returned by the unit lookup above,
                            ' after any "NR" to "PZ" mapping.
                            rowRiga.Item("IDUnitaMisuraAcq") = oSxUnitaMisura.ID

                            ' Seven digits with two implied decimals: "0000350" gives 3.5. For
                            ' articles sold by quantity this goes into Quantita; for other sale
                            ' types Quantita is 1 and the value goes into QtaMisura.
                            If _Articolo.CodTipoVendArt = Articolo_TipoVend.AQuantita Then
                                rowRiga.Item("Quantita") = Decimal.Parse(strRiga.Substring(54, 7), NumberStyles.Any, CultureInfo.InvariantCulture) / 100
                                rowRiga.Item("QtaMisura") = 0D
                            Else
                                rowRiga.Item("Quantita") = 1
                                rowRiga.Item("QtaMisura") = Decimal.Parse(strRiga.Substring(54, 7), NumberStyles.Any, CultureInfo.InvariantCulture) / 100
                            End If

                            rowRiga.Item("FLEsportato") = False
                            rowRiga.Item("Nota") = String.Empty
                            rowRiga.Item("InfoExport") = String.Empty
                            rowRiga.Item("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

                    End Select

                Loop

            End Using

        Finally
            ' oUnitaMisura is disposed here even when the method leaves early through Exit Sub at
            ' end of file.
            If Not oUnitaMisura Is Nothing Then oUnitaMisura.Dispose()
        End Try

    End Sub

#End Region

End Class
