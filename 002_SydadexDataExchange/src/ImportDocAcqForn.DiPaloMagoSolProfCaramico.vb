' Three readers turn supplier purchase-document files into header rows in DocAcqTestata and line
' rows in DocAcqRighe of the shared dataset _dsDocAcq, one reader per file layout: fixed-width
' columns, pipe-separated records tagged 93 and 94, and pipe-separated lines that each carry one
' article. Each reader walks the file line by line, skips empty lines, and opens or reuses a
' header before adding line rows that point to it through IDDocAcqTestata. Header defaults come
' from the class members _IDPV, _IDFornitore and _FornitorePV, and temporary header IDs come from
' GetTemporaryID. The fixed-width and single-line readers resolve articles with InitAnagArt,
' create missing ones with CreaArticoloNonCensito, and then read the class members _Articolo and
' _ArticoloFornitore. The 93/94 reader looks articles up directly through _Articoli and keeps its
' own local article variable.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.FornPuntiVendita.FornPuntoVendita
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Shared.Extensions

Partial Public Class ImportDocAcqForn
    Implements IDisposable

#Region "Const and Var"
#End Region

    ''' <summary>
    ''' Reads a fixed-width file in which every line is one article line that also carries its
    ''' document number and date. Columns are read with zero-based Substring offsets, so each line
    ''' must be at least 169 characters long, because the EAN column ends there.
    ''' </summary>
    Private Sub ReadDocDiPalo(FullFileName As String)
        Dim DocAcqTestata As DataRow = Nothing
        Dim DocAcqRiga As DataRow
        ' Both unit objects live for the whole file. oDUM resolves the purchase unit of each line,
        ' and oDUMMappings resolves the package unit for articles that have to be created.
        Using oDUM As New Anag.UnitaMisura(_DBParams)
            Using oDUMMappings As New Anag.UnitaMisura(_DBParams)
                Using sr As New StreamReader(FullFileName)
                    While True
                        Dim currentLineText As String = sr.ReadLine()
                        If currentLineText Is Nothing Then
                            Exit While
                        End If
                        ' Empty lines are skipped, but a line of spaces is not and fails on the
                        ' first Substring or parse.
                        If Not String.IsNullOrEmpty(currentLineText) Then
                            ' The document number sits at positions 1 to 7, with leading zeros
                            ' removed, so "0004521" becomes "4521". Position 0 is never read.
                            Dim _Magazz As String = currentLineText.Substring(1, 7).Trim.TrimStart("0"c)
                            ' The date at positions 8 to 15 must be exactly yyyyMMdd, otherwise
                            ' ParseExact throws and the import stops.
                            Dim _Data As Date = DateTime.ParseExact(currentLineText.Substring(8, 8).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
                            Dim _TipoDoc As DocAcqTestata_Tipo = Nothing
                            ' The type letter at position 16 is upper-cased first, so "f" and "F"
                            ' both give Fattura.
                            Select Case currentLineText.Substring(16, 1).ToUpper().Trim()
                                Case "F"
                                    _TipoDoc = DocAcqTestata_Tipo.Fattura
                                Case "B"
                                    _TipoDoc = DocAcqTestata_Tipo.BollaAcquisto
                                Case Else
                                    _TipoDoc = DocAcqTestata_Tipo.unknown
                            End Select
                            ' Only lines whose type is not the enum's zero value go on. A skipped
                            ' line leaves the current header untouched.
                            If _TipoDoc <> 0 Then
                                ' A new header is opened when there is none yet, or when the
                                ' number or date differs from the current one. Grouping therefore
                                ' works only on consecutive lines: numbers A, A, B, A with the
                                ' same date give three headers.
                                If DocAcqTestata Is Nothing OrElse DocAcqTestata("Numero").ToString <> _Magazz OrElse CDate(DocAcqTestata("Data")) <> _Data Then
                                    DocAcqTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                                    ' The temporary ID is the link each line row copies into its
                                    ' IDDocAcqTestata.
                                    DocAcqTestata("IDDocAcqTestata") = GetTemporaryID()
                                    DocAcqTestata("IDPV") = _IDPV
                                    DocAcqTestata("IDFornitore") = _IDFornitore
                                    DocAcqTestata("CodIDMercato") = String.Empty
                                    ' The state is stored as its numeric text through the "D"
                                    ' format.
                                    DocAcqTestata("CodStato") = DocAcqTestata_Stato.unknown.ToString("D")
                                    DocAcqTestata("CodTipo") = _TipoDoc
                                    DocAcqTestata("Numero") = _Magazz
                                    DocAcqTestata("Data") = _Data
                                    DocAcqTestata("DataMov") = _Data
                                    ' Cost, discount and transport defaults for the header come
                                    ' from the supplier and store settings in _FornitorePV, not
                                    ' from the file.
                                    DocAcqTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                    DocAcqTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                    DocAcqTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                    DocAcqTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                    DocAcqTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                    DocAcqTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                                    DocAcqTestata("SpeseTrasportoIVA") = 0D
                                    DocAcqTestata("FLMultiForn") = False
                                    DocAcqTestata("DataTrasmissione") = #1/1/1900#
                                    DocAcqTestata("Nota") = String.Empty
                                    DocAcqTestata("TimeStampCol") = Nothing
                                    _dsDocAcq.Tables("DocAcqTestata").Rows.Add(DocAcqTestata)
                                End If

                                ' Supplier article code at 48 to 54, description at 55 to 76.
                                Dim _CodArtForn As String = currentLineText.Substring(48, 7).Trim 'Codice Prodotto Fornitore
                                Dim _DescArt As String = currentLineText.Substring(55, 22).Trim 'Descrizione Prodotto
                                ' The VAT rate is two digits at positions 93 and 94 and is read as
                                ' a whole percentage, so "22" gives 22.
                                Dim _PercIva As Decimal = Decimal.Parse(currentLineText.Substring(93, 2), NumberStyles.Any, CultureInfo.InvariantCulture) 'Percentuale iva
                                Dim _Qta As Decimal = Decimal.Parse(currentLineText.Substring(95, 8), NumberStyles.Any) / 1000D
                                ' The cost at 103 to 111 is in thousandths, so "000003500" gives
                                ' 3.5.
                                Dim _Costo As Decimal = Decimal.Parse(currentLineText.Substring(103, 9).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 1000D
                                ' The department at 88 to 91 must be an integer, and it is also
                                ' passed to InitAnagArt.
                                Dim _IDReparto As Integer = Integer.Parse(currentLineText.Substring(88, 4).Trim)

                                'Codice vendita EAN
                                Dim _CodEAN As String = currentLineText.Substring(156, 13).Trim.TrimStart(New Char() {"0"c})
                                ' After the zeros are stripped, a 10- or 11-digit code gets one
                                ' leading zero back. "0012345678905" becomes "12345678905", then
                                ' "012345678905". Codes of any other length are left as they are.
                                Select Case _CodEAN.Length
                                    Case 11, 10
                                        _CodEAN = "0" & _CodEAN
                                End Select
                                ' A code that fails the check becomes Nothing. In that state it
                                ' goes to InitAnagArt and CreaArticoloNonCensito and is stored in
                                ' CodVendita.
                                If Not eBarCode.IsUpcEanOK(_CodEAN) Then
                                    _CodEAN = Nothing
                                End If

                                ' The code below reads _Articolo and _ArticoloFornitore after this
                                ' call and treats an ID of -1 as an article that was not found.
                                InitAnagArt(_CodArtForn, {_CodEAN}, _IDReparto)
                                'Articolo non presente in anagrafica (o non acquistabile)
                                Dim TipoVendFormato As String
                                ' For a missing article, the package unit code at 79 and 80 and
                                ' the package quantity at 81 to 84 are read only here.
                                If _Articolo.ID = -1 Then
                                    TipoVendFormato = currentLineText.Substring(79, 2)
                                    Dim IDUMConf As Integer
                                    ' Each recognised code is looked up under the same sigla. Any
                                    ' other value, blanks included, falls back to PZ.
                                    Select Case TipoVendFormato
                                        Case "ML"
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("ML")
                                        Case "CL"
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("CL")
                                        Case "LT"
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("LT")
                                        Case "MG"
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("MG")
                                        Case "GR"
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("GR")
                                        Case "KG"
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("KG")
                                        Case Else
                                            IDUMConf = oDUMMappings.GetItemIDBySigla("PZ")
                                    End Select
                                    Dim _QtaConf As Decimal = Decimal.Parse(currentLineText.Substring(81, 4).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                                    ' New articles are always created with the Pezzo sale type.
                                    ' The line row below then reads _Articolo again, after this
                                    ' call.
                                    CreaArticoloNonCensito(_CodArtForn, {_CodEAN}, _DescArt, _PercIva, _Costo, _IDReparto, IDUMConf, _QtaConf, Articolo_TipoVend.Pezzo, -1)
                                End If

                                ' Position 92 selects the purchase unit: "1" gives PZ and "2"
                                ' gives KG. Any other value leaves IDUMAcq1 at 0.
                                Dim _TipoVend As String = currentLineText.Substring(92, 1).Trim()
                                Dim IDUMAcq1 As Integer
                                Select Case _TipoVend
                                    Case "1"
                                        IDUMAcq1 = oDUM.GetItemIDBySigla("PZ")
                                    Case "2"
                                        IDUMAcq1 = oDUM.GetItemIDBySigla("KG")
                                End Select
                                DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                                DocAcqRiga("IDDocAcqTestata") = DocAcqTestata("IDDocAcqTestata")
                                DocAcqRiga("NumRiga") = GetNumRiga()
                                DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Normale.ToString("D")
                                DocAcqRiga("IDArt") = _Articolo.ID
                                DocAcqRiga("IDFornitore") = _IDFornitore
                                DocAcqRiga("IDDeposito") = -1
                                DocAcqRiga("CodArtForn") = _CodArtForn
                                DocAcqRiga("CodVendita") = _CodEAN
                                DocAcqRiga("CodLetturaTerm") = String.Empty
                                ' Package quantity and package unit come from the article master,
                                ' not from the file.
                                DocAcqRiga("QtaConf") = _Articolo.QtaConf
                                DocAcqRiga("Descrizione") = _DescArt
                                DocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                DocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                                DocAcqRiga("AliquotaIVA") = _PercIva
                                DocAcqRiga("FLOrdinabile") = True
                                DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.CostoScontoUnico.ToString("D")
                                DocAcqRiga("CostoAggVal") = 0D
                                DocAcqRiga("CostoAggPerc") = 0D
                                DocAcqRiga("ScontoVal") = 0D
                                DocAcqRiga("ScontoPerc") = String.Empty
                                ' Line discounts and surcharges are all zero here, so the net cost
                                ' equals the cost.
                                DocAcqRiga("CostoNettoSconti") = _Costo
                                DocAcqRiga("Costo") = _Costo
                                DocAcqRiga("IDUnitaMisuraAcq") = IDUMAcq1
                                ' Quantity keeps its three decimals. A field of 00012750 gives
                                ' 12.75 and is stored as 12.75.
                                DocAcqRiga("Quantita") = _Qta
                                DocAcqRiga("QtaMisura") = 0D
                                ' Only "N" at position 127, in either case, gives 0. A blank or
                                ' any other character gives 1.
                                If currentLineText.Substring(127, 1).ToUpper.Trim.Equals("N") Then
                                    DocAcqRiga("CodOmaggio") = 0
                                Else
                                    DocAcqRiga("CodOmaggio") = 1
                                End If
                                DocAcqRiga("FLEsportato") = False
                                DocAcqRiga("Nota") = String.Empty
                                DocAcqRiga("InfoExport") = String.Empty
                                DocAcqRiga("TimeStampCol") = Nothing
                                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)
                            End If
                        End If
                    End While
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads a pipe-separated file of tagged records: a 93 record opens a document header, and each
    ''' following 94 record adds or overwrites one line of that header. Field index 0 holds the tag,
    ''' and amounts are scaled integers.
    ''' </summary>
    Private Sub ReadDocMagoSolProf(FullFileName As String)
        Dim DocAcqTestata As DataRow = Nothing
        Dim DocAcqRiga As DataRow
        ' This local variable hides the class member _Articolo, so this reader neither reads nor
        ' changes the member set by InitAnagArt.
        Dim _Articolo As Anag.Articoli.Articoli.Articolo
        Using oDUM As New Anag.UnitaMisura(_DBParams)
            Using sr As New StreamReader(FullFileName)
                While True
                    Dim currentLineText As String = sr.ReadLine()
                    If currentLineText Is Nothing Then
                        Exit While
                    End If
                    ' Every line is logged at verbose level, empty ones included, before any
                    ' check.
                    Log.WriteLog(Log.LevelType.Verbose, Log.LoggerType.Folder, currentLineText, Nothing, Nothing)
                    If Not String.IsNullOrEmpty(currentLineText) Then
                        Dim Righe() As String = currentLineText.Split("|"c)
                        ' The record type is the first two characters read as a number. Only 93
                        ' and 94 are handled, and every other tag is ignored without error.
                        Select Case Short.Parse(currentLineText.Substring(0, 2))
                            Case 93
                                Dim _Numero As String
                                Dim _Data As Date
                                _Numero = Righe(5)
                                _Data = DateTime.ParseExact(Righe(6), "yyyyMMdd", CultureInfo.InvariantCulture)
                                ' A header already in the table with the same number and date is
                                ' removed, and a new one is always created. A re-sent 93 record
                                ' therefore replaces the earlier header and gets a new temporary
                                ' ID.
                                If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                    DocAcqTestata = Nothing
                                    For i As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                        With _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                            If .Item("Numero").ToString = _Numero AndAlso CDate(.Item("Data")) = _Data Then
                                                DocAcqTestata = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                                Exit For
                                            End If
                                        End With
                                    Next
                                    If Not DocAcqTestata Is Nothing Then
                                        _dsDocAcq.Tables("DocAcqTestata").Rows.Remove(DocAcqTestata)
                                        ' AcceptChanges commits every pending change in both
                                        ' tables, so rows added earlier in the import also lose
                                        ' their Added state.
                                        _dsDocAcq.Tables("DocAcqTestata").AcceptChanges()
                                        _dsDocAcq.Tables("DocAcqRighe").AcceptChanges()
                                        DocAcqTestata = Nothing
                                    End If
                                End If
                                DocAcqTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                                DocAcqTestata("IDDocAcqTestata") = GetTemporaryID()
                                DocAcqTestata("IDPV") = _IDPV
                                DocAcqTestata("IDFornitore") = _IDFornitore
                                DocAcqTestata("CodIDMercato") = String.Empty
                                DocAcqTestata("CodStato") = DocAcqTestata_Stato.unknown.ToString("D")
                                ' The document type is the numeric code in field 4, cast to the
                                ' enum without checking its range.
                                DocAcqTestata("CodTipo") = CType(Short.Parse(Righe(4)), DocAcqTestata_Tipo)
                                DocAcqTestata("Numero") = _Numero
                                DocAcqTestata("Data") = _Data
                                ' The movement date has its own field 7. The other readers use the
                                ' document date instead.
                                DocAcqTestata("DataMov") = DateTime.ParseExact(Righe(7), "yyyyMMdd", CultureInfo.InvariantCulture)
                                DocAcqTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                DocAcqTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                DocAcqTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                DocAcqTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                DocAcqTestata("SpeseTrasportoPerc") = 0D
                                ' Header amounts are in hundredths and parsed with the current
                                ' culture, so "1250" gives 12.5.
                                DocAcqTestata("SpeseTrasportoVal") = Decimal.Parse(Righe(8)) / 100D
                                DocAcqTestata("SpeseTrasportoIVA") = Decimal.Parse(Righe(9)) / 100D
                                DocAcqTestata("Imponibile") = Decimal.Parse(Righe(10)) / 100D
                                DocAcqTestata("Imposta") = Decimal.Parse(Righe(11)) / 100D

                                DocAcqTestata("FLMultiForn") = False
                                DocAcqTestata("DataTrasmissione") = #1/1/1900#
                                DocAcqTestata("Nota") = String.Empty
                                DocAcqTestata("TimeStampCol") = Nothing
                                _dsDocAcq.Tables("DocAcqTestata").Rows.Add(DocAcqTestata)
                            Case 94
                                'Dati Relativi agli articoli acquistati
                                _Articolo = _Articoli.GetItem(_Articoli.GetItemID(Righe(3).Trim))
                                'Cerco se la riga è di nuovo già presente
                                DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").Rows.Find({CLng(DocAcqTestata("IDDocAcqTestata")), Integer.Parse(Righe(1))})
                                If DocAcqRiga Is Nothing Then DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                                DocAcqRiga("IDDocAcqTestata") = DocAcqTestata("IDDocAcqTestata")
                                DocAcqRiga("NumRiga") = Integer.Parse(Righe(1))
                                DocAcqRiga("CodTipo") = Short.Parse(Righe(2))
                                DocAcqRiga("IDArt") = _Articolo.ID
                                DocAcqRiga("IDFornitore") = _IDFornitore
                                DocAcqRiga("IDDeposito") = -1
                                DocAcqRiga("CodArtForn") = Righe(5).Trim
                                DocAcqRiga("CodVendita") = Righe(7).Trim
                                DocAcqRiga("CodLetturaTerm") = Righe(8).Trim
                                ' Package quantity and all cost fields are in thousandths, so
                                ' "1500" gives 1.5.
                                DocAcqRiga("QtaConf") = Decimal.Parse(Righe(9)) / 1000D
                                DocAcqRiga("Descrizione") = Righe(10).Trim
                                DocAcqRiga("IDUnitaMisura") = oDUM.GetItemIDBySigla(Righe(11))
                                DocAcqRiga("PezziCartone") = Integer.Parse(Righe(12))
                                ' The VAT rate is in hundredths, so "2200" gives 22.
                                DocAcqRiga("AliquotaIVA") = Decimal.Parse(Righe(13)) / 100D
                                DocAcqRiga("FLOrdinabile") = True
                                DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.CostoScontoUnico.ToString("D")
                                DocAcqRiga("Costo") = Decimal.Parse(Righe(14)) / 1000D
                                DocAcqRiga("CostoAggVal") = Decimal.Parse(Righe(15)) / 1000D
                                DocAcqRiga("CostoAggPerc") = Decimal.Parse(Righe(16)) / 1000D
                                DocAcqRiga("ScontoVal") = Decimal.Parse(Righe(17)) / 1000D
                                ' The percentage discount is kept as trimmed text, not parsed.
                                DocAcqRiga("ScontoPerc") = Righe(18).Trim
                                DocAcqRiga("CostoNettoSconti") = Decimal.Parse(Righe(19)) / 1000D
                                DocAcqRiga("IDUnitaMisuraAcq") = oDUM.GetItemIDBySigla(Righe(20))
                                ' Quantity is read the same way in both branches. The measured
                                ' quantity from field 22 is kept only for articles not sold by the
                                ' piece, and is 0 otherwise.
                                If _Articolo.CodTipoVendArt = Articolo_TipoVend.Pezzo Then
                                    DocAcqRiga("Quantita") = Decimal.Parse(Righe(21)) / 1000D
                                    DocAcqRiga("QtaMisura") = 0D
                                Else
                                    DocAcqRiga("Quantita") = Decimal.Parse(Righe(21)) / 1000D
                                    DocAcqRiga("QtaMisura") = Decimal.Parse(Righe(22)) / 1000D
                                End If
                                DocAcqRiga("CodOmaggio") = CType(Short.Parse(Righe(23)), DocAcqRiga_TipoOmaggio)
                                DocAcqRiga("FLEsportato") = False
                                DocAcqRiga("Nota") = String.Empty
                                DocAcqRiga("InfoExport") = String.Empty
                                DocAcqRiga("TimeStampCol") = Nothing
                                ' A row returned by Find is already in the table. Only a newly
                                ' created, detached row is added.
                                If DocAcqRiga.RowState = DataRowState.Detached Then
                                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)
                                End If
                        End Select
                    End If
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads a pipe-separated file in which each line carries one article together with its
    ''' delivery note number and date. Consecutive lines with the same number and date share one
    ''' header, and every header is typed as Fattura.
    ''' </summary>
    Private Sub ReadDocCaramico(FullFileName As String)
        Dim DocAcqTestata As DataRow = Nothing
        Dim DocAcqRiga As DataRow
        Dim dIVA As Decimal
        ' The default VAT rate is read once and used as the transport VAT of every header in this
        ' file.
        Using dIVAM As New Anag.AliquoteIVA(_DBParams)
            dIVA = dIVAM.GetAliquotaDefault
        End Using
        Dim IDUMPezzi As Integer
        ' The PZ unit ID is looked up once. It is used both for created articles and as the
        ' purchase unit of every line.
        Using oUMPezzi As New Anag.UnitaMisura(_DBParams)
            IDUMPezzi = oUMPezzi.GetItemIDBySigla("PZ")
        End Using
        Using sr As New StreamReader(FullFileName)
            While True
                Dim currentLineText As String = sr.ReadLine()
                If currentLineText Is Nothing Then
                    Exit While
                End If
                If Not String.IsNullOrEmpty(currentLineText) Then
                    Dim Righe() As String = currentLineText.Split("|"c)
                    ' Lines with fewer than 18 fields are skipped without notice, since index 17
                    ' is the highest one read.
                    If Righe.Length >= 18 Then
                        Dim _NumDDT As String = Righe(3).Trim
                        ' The date in field 2 must be dd/MM/yyyy, and the number is in field 3.
                        Dim _DataDDT As Date = DateTime.ParseExact(Righe(2).Trim, "dd/MM/yyyy", CultureInfo.InvariantCulture)
                        ' Grouping works as in ReadDocDiPalo: a number that comes back after a
                        ' different one opens a new header.
                        If DocAcqTestata Is Nothing OrElse DocAcqTestata("Numero").ToString <> _NumDDT OrElse CDate(DocAcqTestata("Data")) <> _DataDDT Then
                            DocAcqTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            DocAcqTestata("IDDocAcqTestata") = GetTemporaryID()
                            DocAcqTestata("IDPV") = _IDPV
                            DocAcqTestata("IDFornitore") = _IDFornitore
                            DocAcqTestata("CodIDMercato") = String.Empty
                            DocAcqTestata("CodStato") = DocAcqTestata_Stato.unknown.ToString("D")
                            DocAcqTestata("CodTipo") = DocAcqTestata_Tipo.Fattura.ToString("D")
                            DocAcqTestata("Numero") = _NumDDT
                            DocAcqTestata("Data") = _DataDDT
                            DocAcqTestata("DataMov") = _DataDDT
                            DocAcqTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            DocAcqTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            DocAcqTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            DocAcqTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            DocAcqTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            DocAcqTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            DocAcqTestata("SpeseTrasportoIVA") = dIVA
                            DocAcqTestata("FLMultiForn") = False
                            DocAcqTestata("DataTrasmissione") = #1/1/1900#
                            DocAcqTestata("Nota") = String.Empty
                            DocAcqTestata("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(DocAcqTestata)
                        End If
                        ' Field 5 is the supplier code, field 17 the sale code and field 8 the
                        ' department.
                        InitAnagArt(Righe(5).Trim, {Righe(17).Trim}, Integer.Parse(Righe(8).Trim, NumberStyles.Any, CultureInfo.InvariantCulture))
                        'Articolo non presente in anagrafica (o non acquistabile)
                        If _Articolo.ID = -1 Then
                            ' A missing article is created with the description in field 6, the
                            ' VAT in field 16, the cost in field 11, a package quantity of 0 and
                            ' the PZ unit.
                            CreaArticoloNonCensito(Righe(5).Trim, {Righe(17).Trim}, Righe(6).Trim, Decimal.Parse(Righe(16).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), Decimal.Parse(Righe(11).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), Integer.Parse(Righe(8).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), IDUMPezzi, 0D, Articolo_TipoVend.Pezzo, -1)
                        End If
                        DocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        DocAcqRiga("IDDocAcqTestata") = DocAcqTestata("IDDocAcqTestata")
                        DocAcqRiga("NumRiga") = GetNumRiga()
                        DocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Normale.ToString("D")
                        DocAcqRiga("IDArt") = _Articolo.ID
                        DocAcqRiga("IDFornitore") = _IDFornitore
                        DocAcqRiga("IDDeposito") = -1
                        DocAcqRiga("CodArtForn") = Righe(5).Trim
                        DocAcqRiga("CodVendita") = Righe(17).Trim
                        DocAcqRiga("CodLetturaTerm") = String.Empty
                        DocAcqRiga("QtaConf") = _Articolo.QtaConf
                        DocAcqRiga("Descrizione") = Righe(6).Trim
                        DocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        DocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        ' The VAT rate is taken as written, so "22" gives 22, with none of the
                        ' scaling used by the 93/94 reader.
                        DocAcqRiga("AliquotaIVA") = Decimal.Parse(Righe(16).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                        DocAcqRiga("FLOrdinabile") = True
                        DocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.CostoScontoUnico.ToString("D")
                        DocAcqRiga("CostoAggVal") = 0D
                        DocAcqRiga("CostoAggPerc") = 0D
                        DocAcqRiga("ScontoVal") = 0D
                        DocAcqRiga("ScontoPerc") = String.Empty
                        ' Cost uses invariant culture with any number style, so "1,234.50" gives
                        ' 1234.50. It is stored unscaled in both cost columns.
                        DocAcqRiga("CostoNettoSconti") = Decimal.Parse(Righe(11).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                        DocAcqRiga("Costo") = Decimal.Parse(Righe(11).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                        DocAcqRiga("IDUnitaMisuraAcq") = IDUMPezzi
                        ' Quantity is read as a whole number and is not scaled.
                        DocAcqRiga("Quantita") = Integer.Parse(Righe(10).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                        DocAcqRiga("QtaMisura") = 0D
                        ' Lines from this layout are never marked as free goods.
                        DocAcqRiga("CodOmaggio") = 0
                        DocAcqRiga("FLEsportato") = False
                        DocAcqRiga("Nota") = String.Empty
                        DocAcqRiga("InfoExport") = String.Empty
                        DocAcqRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(DocAcqRiga)
                    End If
                End If
            End While
        End Using
    End Sub

End Class
