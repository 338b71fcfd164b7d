' Reads supplier document files in three layouts into the shared _dsDocAcq dataset, adding header
' rows to DocAcqTestata and detail rows to DocAcqRighe that point back to their header through
' IDDocAcqTestata. ReadDocBava and ReadDocOveralGDO parse fixed-width records keyed by a leading
' record type, while ReadDocSigmaCampania splits pipe-delimited lines in which every line carries
' both header and detail fields. For each article detail, InitAnagArt is called first and
' CreaArticoloNonCensito follows when _Articolo.ID is -1; the row is then filled from _Articolo
' and _ArticoloFornitore, so these calls must keep that order. New headers take their IDs from
' GetTemporaryID and their defaults from _FornitorePV, _IDPV and _IDFornitore, and each detail row
' takes its NumRiga from GetNumRiga.
Imports System
Imports System.IO
Imports System.Data
Imports Sydadex.DB.SQLite.SQLite
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared.eBarCode
Imports Sydadex.Anag
Imports Sydadex.Anag.FornPuntiVendita
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Shared.MathFunctions
Imports Sydadex.Base.Enumerati
Imports System.Globalization

Partial Public Class ImportDocAcqForn

#Region "Members"

#End Region

#Region "Dataset binding"
    ''' <summary>
    ''' Reads a fixed-width file where a T record opens a header and the D records after it add rows
    ''' to that header. A T record must come before the first D record, because every D row reads
    ''' drTestata("IDDocAcqTestata"). Records with any other first letter are skipped, and the
    ''' letter is upper-cased before the test, so t and d also match.
    ''' </summary>
    Private Sub ReadDocBava(ByVal FullFileName As String)

        Dim NumDoc As String
        Dim DataDoc As Date
        Dim TipoDoc As DocAcqTestata_Tipo

        Dim drTestata As DataRow = Nothing
        Dim drRiga As DataRow
        Dim str As String
        Dim CodArtForn As String
        Dim CodVend As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim CostoListino As Decimal
        Dim Qta As Decimal
        Dim Fields() As String
        Dim ScontoVal As Decimal
        Dim PzCar As Integer
        Dim IDUnitaMisuraAcq As Integer

        ' Resolved once before reading, so every article row of the file gets the unit of measure
        ' whose sigla is PZ as its purchase unit.
        Using UnitaMisuraAcq As New UnitaMisura(_DBParams)
            IDUnitaMisuraAcq = UnitaMisuraAcq.GetItemIDBySigla("PZ")
        End Using

        Using UM As New UnitaMisura(_DBParams)

            Using swrStream As New StreamReader(FullFileName)

                While True

                    ' ReadLine returns Nothing only at the end of the stream, which is the loop's
                    ' only exit; blank lines are skipped by the next test.
                    str = swrStream.ReadLine

                    If str Is Nothing Then Exit While

                    If Not String.IsNullOrEmpty(str) Then

                        Select Case str.Substring(0, 1).ToUpper.Trim

                            Case "T"

                                ' The six characters from offset 56 lose their padding and leading
                                ' zeros, so 000123 becomes 123, and an all-zero number becomes an
                                ' empty string.
                                NumDoc = str.Substring(56, 6).Trim.TrimStart("0"c)
                                ' Eight characters from offset 48 in yyyyMMdd form; ParseExact
                                ' throws on anything else, and that exception ends the import.
                                DataDoc = Date.ParseExact(str.Substring(48, 8).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
                                TipoDoc = DocAcqTestata_Tipo.DDT

                                ' Only the most recently created header is compared, so
                                ' consecutive T records with the same number and date share one
                                ' header, while a repeat that follows a different document creates
                                ' a second header.
                                If Not drTestata Is Nothing AndAlso
                                    drTestata("Numero").ToString = NumDoc AndAlso
                                    CDate(drTestata("Data")) = DataDoc Then
                                Else
                                    drTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow

                                    ' The ID from GetTemporaryID is copied into each detail row's
                                    ' IDDocAcqTestata, and that copy is the only link between rows
                                    ' and this header.
                                    drTestata("IDDocAcqTestata") = GetTemporaryID()

                                    drTestata("IDPV") = _IDPV
                                    drTestata("IDFornitore") = _IDFornitore

                                    drTestata("CodIDMercato") = String.Empty
                                    drTestata("CodStato") = DocAcqTestata_Stato.Archiviato.ToString("D")
                                    drTestata("CodTipo") = TipoDoc

                                    drTestata("Numero") = NumDoc
                                    drTestata("Data") = DataDoc
                                    drTestata("DataMov") = DataDoc

                                    ' Discount, surcharge and transport values come from
                                    ' _FornitorePV, not from the file.
                                    drTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                    drTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                    drTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                    drTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                    drTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                    drTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                                    drTestata("SpeseTrasportoIVA") = Decimal.Zero

                                    drTestata("FLMultiForn") = False

                                    drTestata("DataTrasmissione") = #1/1/1900#
                                    drTestata("Nota") = String.Empty
                                    drTestata("TimeStampCol") = Nothing

                                    _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drTestata)

                                End If

                            Case "D"

                                ' The character at offset 18 picks the kind of D record: C builds
                                ' an article row, a blank builds a comment row, and any other
                                ' character adds nothing.
                                If str.Substring(18, 1).ToUpper.Equals("C") Then

                                    CodArtForn = str.Substring(19, 8).Trim
                                    Descrizione = str.Substring(162, 40).Trim
                                    ' Four characters from offset 203 carry two implied decimals,
                                    ' so 2200 gives a rate of 22.
                                    AliquotaIVA = Decimal.Divide(Decimal.Parse(str.Substring(203, 4), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                                    ' Eleven characters carry three implied decimals, so
                                    ' 00000012500 gives 12.5.
                                    Qta = Decimal.Divide(Decimal.Parse(str.Substring(97, 11), NumberStyles.Any), 1000)
                                    ' Thirteen characters carry four implied decimals, so
                                    ' 0000000015000 gives 1.5.
                                    CostoListino = Decimal.Divide(Decimal.Parse(str.Substring(47, 13).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), 10000)
                                    ' Seven characters carry two implied decimals, so 0000150
                                    ' gives a value discount of 1.50.
                                    ScontoVal = Decimal.Divide(Decimal.Parse(str.Substring(60, 7)), 100)

                                    ' Starts as an empty array, so a line with no percentage
                                    ' discounts joins to an empty string below.
                                    ReDim Fields(-1)

                                    ' Five six-character discount slots start at offset 67. A slot
                                    ' is kept only when something remains after its zeros are
                                    ' stripped, and each kept slot has three implied decimals and
                                    ' is formatted with the invariant culture. So 010000 and
                                    ' 005500 give 10.000 and 5.500, later joined as 10.000+5.500,
                                    ' while an all-zero slot such as 000000 is dropped.
                                    If Not String.IsNullOrEmpty(str.Substring(67, 6).TrimStart("0"c)) Then
                                        ReDim Preserve Fields(Fields.GetUpperBound(0) + 1)
                                        Fields(Fields.GetUpperBound(0)) = Decimal.Divide(Decimal.Parse(str.Substring(67, 6)), 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                    End If
                                    If Not String.IsNullOrEmpty(str.Substring(73, 6).TrimStart("0"c)) Then
                                        ReDim Preserve Fields(Fields.GetUpperBound(0) + 1)
                                        Fields(Fields.GetUpperBound(0)) = Decimal.Divide(Decimal.Parse(str.Substring(73, 6)), 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                    End If
                                    If Not String.IsNullOrEmpty(str.Substring(79, 6).TrimStart("0"c)) Then
                                        ReDim Preserve Fields(Fields.GetUpperBound(0) + 1)
                                        Fields(Fields.GetUpperBound(0)) = Decimal.Divide(Decimal.Parse(str.Substring(79, 6)), 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                    End If
                                    If Not String.IsNullOrEmpty(str.Substring(85, 6).TrimStart("0"c)) Then
                                        ReDim Preserve Fields(Fields.GetUpperBound(0) + 1)
                                        Fields(Fields.GetUpperBound(0)) = Decimal.Divide(Decimal.Parse(str.Substring(85, 6)), 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                    End If
                                    If Not String.IsNullOrEmpty(str.Substring(91, 6).TrimStart("0"c)) Then
                                        ReDim Preserve Fields(Fields.GetUpperBound(0) + 1)
                                        Fields(Fields.GetUpperBound(0)) = Decimal.Divide(Decimal.Parse(str.Substring(91, 6)), 1000).ToString("##0.000", CultureInfo.InvariantCulture)
                                    End If

                                    ' Pieces per carton, five characters from offset 227; the
                                    ' record must be at least 232 characters long or Substring
                                    ' throws.
                                    PzCar = Integer.Parse(str.Substring(227, 5).Trim)

                                    ' Twenty characters from offset 27 lose their leading zeros,
                                    ' and a result of 10 or 11 characters gets one zero back. So
                                    ' 012345678905 first becomes 12345678905 and then 012345678905
                                    ' again.
                                    CodVend = str.Substring(27, 20).Trim.TrimStart("0"c)

                                    If CodVend.Length.Equals(11) OrElse
                                        CodVend.Length.Equals(10) Then
                                        CodVend = "0" & CodVend
                                    End If

                                    ' A code that IsUpcEanOK rejects becomes Nothing, and that
                                    ' Nothing is still passed inside the one-element array to
                                    ' InitAnagArt and CreaArticoloNonCensito and written to
                                    ' CodVendita.
                                    If Not IsUpcEanOK(CodVend) Then
                                        CodVend = Nothing
                                    End If

                                    ' PzCar from the record is passed as the third argument; the
                                    ' ID test below reads _Articolo as this call leaves it.
                                    InitAnagArt(CodArtForn, {CodVend}, PzCar)

                                    If _Articolo.ID = -1 Then
                                        ' Runs only when _Articolo.ID is -1, passing the parsed
                                        ' description, VAT rate, list cost and carton pieces.
                                        CreaArticoloNonCensito(CodArtForn, {CodVend}, Descrizione, AliquotaIVA, CostoListino, PzCar, -1, Decimal.Zero, Articolo_TipoVend.AConfezione, -1)
                                    End If

                                    drRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                                    drRiga("IDDocAcqTestata") = drTestata("IDDocAcqTestata")
                                    drRiga("NumRiga") = GetNumRiga()
                                    drRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                                    drRiga("IDArt") = _Articolo.ID
                                    drRiga("IDFornitore") = _IDFornitore
                                    drRiga("IDDeposito") = -1
                                    drRiga("CodArtForn") = CodArtForn
                                    drRiga("CodVendita") = CodVend
                                    drRiga("CodLetturaTerm") = String.Empty
                                    ' QtaConf, IDUnitaMisura and PezziCartone come from _Articolo
                                    ' and _ArticoloFornitore, not from the record.
                                    drRiga("QtaConf") = _Articolo.QtaConf
                                    drRiga("Descrizione") = Descrizione
                                    drRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                    drRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                                    drRiga("AliquotaIVA") = AliquotaIVA
                                    drRiga("FLOrdinabile") = True
                                    drRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.BASE.ToString("D")

                                    drRiga("CostoAggVal") = Decimal.Zero
                                    drRiga("CostoAggPerc") = Decimal.Zero
                                    drRiga("ScontoVal") = ScontoVal
                                    ' The kept slots joined with plus signs, for example
                                    ' 10.000+5.500, or empty when no slot was kept. The same
                                    ' string goes to ImportoNetto, so the stored percentages match
                                    ' the net cost.
                                    drRiga("ScontoPerc") = String.Join("+", Fields)

                                    ' Net cost from ImportoNetto, using the list cost, the value
                                    ' discount from offset 60 and the percentage chain; the last
                                    ' argument is 3.
                                    drRiga("CostoNettoSconti") = ImportoNetto(CostoListino, 0, 0, ScontoVal, String.Join("+", Fields), String.Empty, 3)

                                    drRiga("Costo") = CostoListino

                                    drRiga("IDUnitaMisuraAcq") = IDUnitaMisuraAcq
                                    ' The fraction is kept: 12.500 stays 12.500.
                                    drRiga("Quantita") = Qta
                                    drRiga("QtaMisura") = Decimal.Zero

                                    ' An S at offset 202 gives CodOmaggio 1; any other character
                                    ' gives 0.
                                    If str.Substring(202, 1).ToUpper.Equals("S") Then
                                        drRiga("CodOmaggio") = 1
                                    Else
                                        drRiga("CodOmaggio") = 0
                                    End If

                                    drRiga("FLEsportato") = False

                                    drRiga("Nota") = String.Empty
                                    drRiga("InfoExport") = String.Empty
                                    drRiga("TimeStampCol") = Nothing

                                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRiga)

                                ElseIf str.Substring(18, 1).ToUpper.Equals(" ") Then

                                    ' Comment row: only Descrizione, forty characters from offset
                                    ' 122, comes from the record, and article, supplier, unit and
                                    ' amounts are set to -1, zero or empty.
                                    drRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                                    drRiga("IDDocAcqTestata") = drTestata("IDDocAcqTestata")
                                    drRiga("NumRiga") = GetNumRiga()
                                    drRiga("CodTipo") = DocAcqRiga_Tipo.Commento.ToString("D")
                                    drRiga("IDArt") = -1
                                    drRiga("IDFornitore") = -1
                                    drRiga("IDDeposito") = -1
                                    drRiga("CodArtForn") = String.Empty
                                    drRiga("CodVendita") = String.Empty
                                    drRiga("CodLetturaTerm") = String.Empty
                                    drRiga("QtaConf") = 0
                                    drRiga("Descrizione") = str.Substring(122, 40).Trim
                                    drRiga("IDUnitaMisura") = -1
                                    drRiga("PezziCartone") = 0
                                    drRiga("AliquotaIVA") = 0
                                    drRiga("FLOrdinabile") = True
                                    drRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.BASE.ToString("D")

                                    drRiga("CostoAggVal") = Decimal.Zero
                                    drRiga("CostoAggPerc") = Decimal.Zero
                                    drRiga("ScontoVal") = Decimal.Zero
                                    drRiga("ScontoPerc") = String.Empty
                                    drRiga("CostoNettoSconti") = Decimal.Zero
                                    drRiga("Costo") = Decimal.Zero

                                    drRiga("IDUnitaMisuraAcq") = -1
                                    drRiga("Quantita") = 0
                                    drRiga("QtaMisura") = Decimal.Zero
                                    drRiga("CodOmaggio") = 0
                                    drRiga("FLEsportato") = False
                                    drRiga("Nota") = String.Empty
                                    drRiga("InfoExport") = String.Empty
                                    drRiga("TimeStampCol") = Nothing

                                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRiga)

                                End If

                        End Select

                    End If

                End While

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Reads a pipe-delimited file where each line describes one detail and repeats its document
    ''' number and date, so a header is found or created per line and no record-type field exists.
    ''' Every line, blank ones included, is split and indexed up to field 17, so each line needs at
    ''' least 18 fields.
    ''' </summary>
    Private Sub ReadDocSigmaCampania(ByVal FullFileName As String)

        Dim drDocAcqTestata As DataRow = Nothing
        Dim drDocAcqRiga As DataRow

        Dim NumDoc As String
        Dim DataDoc As Date

        Dim CodArtForn As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim CostoListino As Decimal
        Dim Sc1 As String
        Dim CostoNetto As Decimal

        ' Kept open for the whole read so each line's VAT rate can be checked with GetItemID.
        Using AliquoteIVA As New AliquoteIVA(_DBParams)


            Using swrStream As New StreamReader(FullFileName)

                Dim str As String

                While True

                    str = swrStream.ReadLine

                    If str Is Nothing Then
                        Exit While
                    End If

                    Dim Campi As String() = str.Split("|"c)

                    ' Field 3 loses its leading zeros, so 000045 becomes 45; field 2 must be in
                    ' dd/MM/yyyy form.
                    NumDoc = Campi(3).TrimStart("0"c)
                    DataDoc = Date.ParseExact(Campi(2), "dd/MM/yyyy", CultureInfo.InvariantCulture)

                    ' A new lookup happens only when the number or the date differs from the
                    ' current header, so consecutive lines of the same document reuse it without
                    ' calling GetTestataDoc again.
                    If drDocAcqTestata Is Nothing OrElse
                        drDocAcqTestata("Numero").ToString <> NumDoc OrElse
                        CDate(drDocAcqTestata("Data")) <> DataDoc Then

                        ' GetTestataDoc is asked first for a header with this number, date and the
                        ' DDT type; only when it returns Nothing is a new header row built and
                        ' added.
                        drDocAcqTestata = GetTestataDoc(NumDoc, DataDoc, DocAcqTestata_Tipo.DDT)

                        If drDocAcqTestata Is Nothing Then

                            drDocAcqTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow

                            drDocAcqTestata("IDDocAcqTestata") = GetTemporaryID()

                            drDocAcqTestata("IDPV") = _IDPV
                            drDocAcqTestata("IDFornitore") = _IDFornitore

                            drDocAcqTestata("CodIDMercato") = String.Empty
                            drDocAcqTestata("CodStato") = DocAcqTestata_Stato.Archiviato.ToString("D")
                            drDocAcqTestata("CodTipo") = DocAcqTestata_Tipo.DDT

                            drDocAcqTestata("Numero") = NumDoc
                            drDocAcqTestata("Data") = DataDoc
                            drDocAcqTestata("DataMov") = DataDoc

                            drDocAcqTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            drDocAcqTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            drDocAcqTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            drDocAcqTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            drDocAcqTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            drDocAcqTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                            drDocAcqTestata("SpeseTrasportoIVA") = Decimal.Zero

                            drDocAcqTestata("FLMultiForn") = False

                            drDocAcqTestata("DataTrasmissione") = #1/1/1900#
                            drDocAcqTestata("Nota") = String.Empty
                            drDocAcqTestata("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drDocAcqTestata)

                        End If

                    End If

                    CodArtForn = Campi(5).TrimStart("0"c).Trim

                    Dim aCodVend As String()

                    ' Field 17 becomes the only barcode when IsUpcEanOK accepts it; otherwise an
                    ' empty array goes to InitAnagArt and CreaArticoloNonCensito.
                    If IsUpcEanOK(Campi(17).Trim) Then
                        aCodVend = {Campi(17).Trim}
                    Else
                        aCodVend = {}
                    End If

                    ' Called with 1 as the third argument, where ReadDocBava passes the carton
                    ' pieces from its record.
                    InitAnagArt(CodArtForn, aCodVend, 1)

                    Descrizione = Campi(6).Trim
                    ' Field 16 holds the rate as written, with no implied decimals; a rate for
                    ' which GetItemID returns -1 is replaced by _decAliquotaDefault.
                    AliquotaIVA = Decimal.Parse(Campi(16).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                    If AliquoteIVA.GetItemID(AliquotaIVA) = -1 Then AliquotaIVA = _decAliquotaDefault
                    ' Field 11 is rounded to three decimals with midpoints away from zero, so
                    ' 1.2345 becomes 1.235.
                    CostoListino = Math.Round(Decimal.Parse(Campi(11).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), 3, MidpointRounding.AwayFromZero)

                    ' Fields 12 to 14 are appended only when they are non-blank and non-zero, each
                    ' preceded by a plus. So 10, 0 and 5 give +10+5, with a leading plus, and all
                    ' blank or zero leaves the string empty.
                    Sc1 = String.Empty

                    If Not String.IsNullOrEmpty(Campi(12).Trim) Then
                        If Decimal.Parse(Campi(12).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) <> 0 Then
                            Sc1 &= "+" & Campi(12).Trim
                        End If
                    End If

                    If Not String.IsNullOrEmpty(Campi(13).Trim) Then
                        If Decimal.Parse(Campi(13).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) <> 0 Then
                            Sc1 &= "+" & Campi(13).Trim
                        End If
                    End If

                    If Not String.IsNullOrEmpty(Campi(14).Trim) Then
                        If Decimal.Parse(Campi(14).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) <> 0 Then
                            Sc1 &= "+" & Campi(14).Trim
                        End If
                    End If

                    ' Applies the discount chain with no value discount and 3 as the last
                    ' argument; it runs before CreaArticoloNonCensito, so it uses only values
                    ' parsed from the line.
                    CostoNetto = ImportoNetto(CostoListino, 0, 0, Decimal.Zero,
                                              Sc1, String.Empty, 3)

                    If _Articolo.ID = -1 Then
                        CreaArticoloNonCensito(CodArtForn, aCodVend, Descrizione, AliquotaIVA, CostoListino, 1, -1, Decimal.Zero, Articolo_TipoVend.AConfezione, -1)
                    End If

                    drDocAcqRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()

                    drDocAcqRiga("IDDocAcqTestata") = drDocAcqTestata("IDDocAcqTestata")

                    drDocAcqRiga("NumRiga") = GetNumRiga()

                    drDocAcqRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                    drDocAcqRiga("IDArt") = _Articolo.ID
                    drDocAcqRiga("IDFornitore") = _IDFornitore
                    drDocAcqRiga("IDDeposito") = -1
                    drDocAcqRiga("CodOmaggio") = DocAcqRiga_Omaggio.Normale
                    drDocAcqRiga("CodArtForn") = CodArtForn
                    ' CodVendita stays empty here even when field 17 passed the barcode check.
                    drDocAcqRiga("CodVendita") = String.Empty
                    drDocAcqRiga("CodLetturaTerm") = String.Empty
                    drDocAcqRiga("QtaConf") = _Articolo.QtaConf
                    drDocAcqRiga("Descrizione") = Descrizione
                    drDocAcqRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                    drDocAcqRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                    drDocAcqRiga("AliquotaIVA") = AliquotaIVA
                    drDocAcqRiga("FLOrdinabile") = True
                    drDocAcqRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.BASE.ToString("D")
                    drDocAcqRiga("CostoNettoSconti") = CostoNetto
                    drDocAcqRiga("CostoAggVal") = Decimal.Zero
                    drDocAcqRiga("CostoAggPerc") = Decimal.Zero
                    drDocAcqRiga("ScontoVal") = Decimal.Zero
                    drDocAcqRiga("ScontoPerc") = Sc1
                    drDocAcqRiga("Costo") = CostoListino
                    ' The purchase unit is the fixed ID 1, not a unit looked up by sigla.
                    drDocAcqRiga("IDUnitaMisuraAcq") = 1
                    ' Field 10 has two implied decimals, so 1250 gives 12.5.
                    drDocAcqRiga("Quantita") = Decimal.Divide(Decimal.Parse(Campi(10)), 100)
                    drDocAcqRiga("QtaMisura") = Decimal.Zero
                    drDocAcqRiga("FLEsportato") = False
                    drDocAcqRiga("Nota") = String.Empty
                    drDocAcqRiga("InfoExport") = String.Empty
                    drDocAcqRiga("TimeStampCol") = Nothing

                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drDocAcqRiga)

                End While

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Reads a fixed-width file where 01 records open headers and 02 records add article rows. A 01
    ''' record whose character at offset 93 is not F clears the current header, so the 02 records
    ''' after it are skipped until an accepted 01 record arrives.
    ''' </summary>
    Private Sub ReadDocOveralGDO(ByVal FullFileName As String)

        Dim NumDoc As String
        Dim DataDoc As Date
        Dim drTestata As DataRow = Nothing
        Dim drRiga As DataRow = Nothing
        Dim CodArtForn As String
        Dim Descrizione As String
        Dim CostoListino As Decimal
        Dim CodSiglaUMAcq As String
        Dim PzCar As Integer
        Dim UnitaMisuraAcq As UnitaMisura.UnitaMisura
        Dim AliquotaIVA_Default As Decimal

        ' The default VAT rate is read once and used for every row and every article created,
        ' since this layout carries no rate.
        Using AliquoteIVA As New AliquoteIVA(_DBParams)

            AliquotaIVA_Default = AliquoteIVA.GetAliquotaDefault

        End Using

        Using UM As New UnitaMisura(_DBParams)

            Using swrStream As New StreamReader(FullFileName)

                Dim str As String

                While True

                    str = swrStream.ReadLine

                    If str Is Nothing Then
                        Exit While
                    End If

                    If Not String.IsNullOrEmpty(str) Then

                        ' The record type is the first two characters, compared exactly; any other
                        ' type is ignored.
                        Select Case str.Substring(0, 2)

                            Case "01"

                                If str.Substring(93, 1).ToUpper.Equals("F") Then

                                    ' The six characters from offset 7 keep their leading zeros
                                    ' here, while the other two readers strip them; the date is
                                    ' six characters from offset 13 in yyMMdd form.
                                    NumDoc = str.Substring(7, 6)

                                    DataDoc = Date.ParseExact(str.Substring(13, 6), "yyMMdd", CultureInfo.InvariantCulture)


                                    If Not drTestata Is Nothing AndAlso
                                        drTestata("Numero").ToString = NumDoc AndAlso
                                        CDate(drTestata("Data")) = DataDoc Then
                                    Else

                                        ' When the last header does not match, every existing
                                        ' header is scanned for the same number and date, so a
                                        ' document whose 01 records are not adjacent still ends up
                                        ' under one header. drTestata is reset first, so a scan
                                        ' with no match leads to a new header.
                                        If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                            drTestata = Nothing
                                            For iIndex As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                                With _dsDocAcq.Tables("DocAcqTestata").Rows(iIndex)
                                                    If .Item("Numero").ToString = NumDoc AndAlso
                                                        CDate(.Item("Data")) = DataDoc Then
                                                        drTestata = _dsDocAcq.Tables("DocAcqTestata").Rows(iIndex)
                                                        Exit For
                                                    End If
                                                End With
                                            Next
                                        End If

                                        If drTestata Is Nothing Then

                                            drTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow

                                            drTestata("IDDocAcqTestata") = GetTemporaryID()

                                            drTestata("IDPV") = _IDPV
                                            drTestata("IDFornitore") = _IDFornitore

                                            drTestata("CodIDMercato") = String.Empty
                                            drTestata("CodStato") = DocAcqTestata_Stato.Archiviato.ToString("D")
                                            drTestata("CodTipo") = DocAcqTestata_Tipo.DDT.ToString("D")

                                            drTestata("Numero") = NumDoc
                                            drTestata("Data") = DataDoc
                                            drTestata("DataMov") = DataDoc

                                            drTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                            drTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                            drTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                            drTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                            drTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                            drTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                                            drTestata("SpeseTrasportoIVA") = Decimal.Zero

                                            drTestata("FLMultiForn") = False

                                            drTestata("DataTrasmissione") = #1/1/1900#
                                            drTestata("Nota") = String.Empty
                                            drTestata("TimeStampCol") = Nothing

                                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drTestata)

                                        End If

                                    End If

                                Else
                                    drTestata = Nothing
                                End If

                            Case "02"

                                If Not drTestata Is Nothing Then

                                    CodArtForn = str.Substring(7, 15).Trim
                                    Descrizione = str.Substring(22, 30).Trim
                                    ' Nine characters from offset 61 carry three implied decimals,
                                    ' so 000001500 gives 1.5.
                                    CostoListino = Decimal.Divide(Decimal.Parse(str.Substring(61, 9), NumberStyles.Any, CultureInfo.InvariantCulture), 1000)
                                    CodSiglaUMAcq = str.Substring(52, 2).ToUpper.Trim

                                    ' NR is treated as PZ before the sigla is turned into a unit
                                    ' through UM.
                                    If CodSiglaUMAcq.Equals("NR") Then
                                        CodSiglaUMAcq = "PZ"
                                    End If

                                    UnitaMisuraAcq = UM.GetItem(UM.GetItemIDBySigla(CodSiglaUMAcq))

                                    ' Pieces per carton, four characters from offset 79, used both
                                    ' for new articles and to scale the cost when the purchase
                                    ' unit has Imballo set.
                                    PzCar = Int32.Parse(str.Substring(79, 4))

                                    ' This layout has no barcode field, so an empty array is
                                    ' passed.
                                    InitAnagArt(CodArtForn, {}, 1)

                                    If _Articolo.ID = -1 Then
                                        CreaArticoloNonCensito(CodArtForn, {}, Descrizione, AliquotaIVA_Default, CostoListino, PzCar, -1, Decimal.Zero, Articolo_TipoVend.AConfezione, -1)
                                    End If

                                    drRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                                    drRiga("IDDocAcqTestata") = drTestata("IDDocAcqTestata")
                                    drRiga("NumRiga") = GetNumRiga()

                                    ' A 6 at offset 87 marks the row as Omaggio; any other
                                    ' character gives Normale.
                                    If str.Substring(87, 1).Trim.Equals("6") Then
                                        drRiga("CodOmaggio") = DocAcqRiga_Omaggio.Omaggio
                                    Else
                                        drRiga("CodOmaggio") = DocAcqRiga_Omaggio.Normale
                                    End If


                                    drRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                                    drRiga("IDArt") = _Articolo.ID
                                    drRiga("IDFornitore") = _IDFornitore
                                    drRiga("IDDeposito") = -1
                                    drRiga("CodArtForn") = CodArtForn
                                    drRiga("CodVendita") = String.Empty
                                    drRiga("CodLetturaTerm") = String.Empty
                                    drRiga("QtaConf") = _Articolo.QtaConf
                                    drRiga("Descrizione") = Descrizione
                                    drRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                    drRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                                    drRiga("AliquotaIVA") = AliquotaIVA_Default
                                    drRiga("FLOrdinabile") = True
                                    drRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.BASE.ToString("D")
                                    drRiga("CostoAggVal") = Decimal.Zero
                                    drRiga("CostoAggPerc") = Decimal.Zero
                                    drRiga("ScontoVal") = Decimal.Zero
                                    drRiga("ScontoPerc") = String.Empty


                                    ' When UnitaMisuraAcq.Imballo is true, the record's cost is
                                    ' multiplied by PzCar, so 1.5 with 12 pieces stores 18 in both
                                    ' Costo and CostoNettoSconti. No discounts are applied, so net
                                    ' cost and list cost are always equal here.
                                    If UnitaMisuraAcq.Imballo Then
                                        drRiga("CostoNettoSconti") = Decimal.Multiply(CostoListino, PzCar)
                                        drRiga("Costo") = Decimal.Multiply(CostoListino, PzCar)
                                    Else
                                        drRiga("CostoNettoSconti") = CostoListino
                                        drRiga("Costo") = CostoListino
                                    End If


                                    drRiga("IDUnitaMisuraAcq") = UnitaMisuraAcq.ID

                                    ' Seven characters from offset 54 carry two implied decimals,
                                    ' so 0001200 gives 12. For AConfezione articles that amount
                                    ' goes to Quantita; for other sale types it goes to QtaMisura
                                    ' and Quantita is fixed at 1. The test reads _Articolo after
                                    ' any CreaArticoloNonCensito call.
                                    If _Articolo.CodTipoVendArt = Articolo_TipoVend.AConfezione Then
                                        drRiga("Quantita") = Decimal.Divide(Decimal.Parse(str.Substring(54, 7), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                                        drRiga("QtaMisura") = Decimal.Zero
                                    Else
                                        drRiga("Quantita") = 1
                                        drRiga("QtaMisura") = Decimal.Divide(Decimal.Parse(str.Substring(54, 7), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                                    End If

                                    drRiga("FLEsportato") = False

                                    drRiga("Nota") = String.Empty
                                    drRiga("InfoExport") = String.Empty
                                    drRiga("TimeStampCol") = Nothing

                                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRiga)

                                End If

                        End Select

                    End If

                End While

            End Using

        End Using

    End Sub

#End Region

End Class
