' Imports supplier purchase documents from text files in three layouts into the in-memory dataset
' _dsDocAcq, adding header rows to DocAcqTestata and line rows to DocAcqRighe that point back to
' their header through IDDocAcqTestata. Two readers split pipe-delimited lines and one reads
' fixed-width records; each groups consecutive lines into documents by number and date. For every
' line each reader calls InitAnagArt, then CreaArticoloNonCensito when _Articolo.ID is still -1,
' and right after that it reads _Articolo and _ArticoloFornitore. Each reader also relies on
' _IDPV, _IDFornitore, _FornitorePV and _DBParams being set before it runs. Malformed numbers,
' dates or short fixed-width lines throw and stop the read partway, and rows added up to that
' point stay in the dataset.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.FornPuntiVendita.FornPuntoVendita
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared.eBarCode

Partial Public Class ImportDocAcqForn
    Implements IDisposable

    ''' <summary>
    ''' Reads a pipe-delimited file one line at a time, and each line becomes one document line.
    ''' Consecutive lines with the same number, date and type share one header. A supplier code of
    ''' all nines produces a non-catalogued line with no article lookup.
    ''' </summary>
    Private Sub ReadDocSidisWinCosmos(ByVal FullFileName As String)
        Dim TipoDocumento As DocAcqTestata_Tipo
        Dim sRow As String
        Dim RowArray As String()
        Dim Numero As String
        Dim Data As Date
        Dim tmpArray() As String
        Dim CodArt As String
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        Dim IVA As Decimal

        ' Aliquota IVA Standard
        Using objAliquoteIVA As New Sydadex.Anag.AliquoteIVA(_DBParams)
            ' The default VAT rate is read once and used only as the transport VAT on every header
            ' that this reader opens.
            IVA = objAliquoteIVA.GetAliquotaDefault()
        End Using

        Dim UMStandard As Integer
        Using objUMStandard As New Sydadex.Anag.UnitaMisura(_DBParams)
            ' The "PZ" unit ID is looked up once and written as the purchase unit of every line,
            ' whatever unit the file states.
            UMStandard = objUMStandard.GetItemIDBySigla("PZ")
        End Using

        Using sr As New StreamReader(FullFileName)
            Do
                ' Leggo una riga
                sRow = sr.ReadLine
                ' ReadLine returns Nothing only at end of stream, and that ends the loop. Blank
                ' lines are skipped, and lines with fewer than 20 pipe fields are skipped silently
                ' on the next steps.
                If sRow Is Nothing Then Exit Do
                If String.IsNullOrEmpty(sRow) Then Continue Do
                ' Fields are addressed by position, and columns 0 to 16 are all read later. The
                ' 20-field minimum keeps every index below in range.
                RowArray = Regex.Split(sRow, "\|")
                ' Mi aspetto almeno 20 colonne nella riga !!!!
                If RowArray.Length < 20 Then Continue Do
                ' Analizzo la riga
                ' ----------------
                Numero = RowArray(1).Trim
                ' ParseExact accepts only the dd/MM/yyyy form, for example "05/03/2021". Any other
                ' text throws FormatException, and that aborts the whole import.
                Data = Date.ParseExact(RowArray(2).Trim, "dd/MM/yyyy", CultureInfo.InvariantCulture)
                ' A code outside the four cases leaves TipoDocumento unchanged, so the line takes
                ' the previous line's type. On the first line it takes the enumeration's default
                ' value.
                Select Case RowArray(0).Trim.ToUpper
                    Case "DD", "BO"
                        TipoDocumento = Enumerati.DocAcqTestata_Tipo.Ordine
                    Case "FA"
                        TipoDocumento = Enumerati.DocAcqTestata_Tipo.Fattura
                    Case "FD"
                        TipoDocumento = Enumerati.DocAcqTestata_Tipo.DDT
                    Case "NC" ' ==> Se un DDT a NEGATIVO ==> Un Reso !
                        TipoDocumento = Enumerati.DocAcqTestata_Tipo.Reso
                End Select
                ' Controllo se è cambiato il raggruppamento
                If (rowTestata Is Nothing) OrElse (rowTestata("Numero").ToString() <> Numero) OrElse (Date.Compare(rowTestata("Data"), Data) <> 0) OrElse (rowTestata("CodTipo").ToString() <> TipoDocumento.ToString("D")) Then
                    ' This runs only when the number, date or type code differs from the current
                    ' header, so grouping works on consecutive lines alone. An existing row from
                    ' GetTestataDoc is reused; otherwise a new one is created. Either way every
                    ' field is overwritten and the row is added to the table.
                    rowTestata = GetTestataDoc(Numero, Data, TipoDocumento)
                    If rowTestata Is Nothing Then
                        rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow
                    End If
                    rowTestata("IDDocAcqTestata") = GetTemporaryID()
                    rowTestata("IDPV") = _IDPV
                    rowTestata("IDFornitore") = _IDFornitore
                    rowTestata("CodIDMercato") = String.Empty
                    rowTestata("CodStato") = Enumerati.DocAcqTestata_Stato.ToImport.ToString("D")
                    rowTestata("CodTipo") = TipoDocumento.ToString("D")
                    rowTestata("Numero") = Numero
                    rowTestata("Data") = Data
                    rowTestata("DataMov") = Data
                    ' The header's cost surcharges, discounts and transport charges are copied
                    ' from the supplier's point-of-sale settings, not taken from the file.
                    rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                    rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                    rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                    rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                    rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                    rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                    rowTestata("SpeseTrasportoIVA") = IVA
                    rowTestata("FLMultiForn") = False
                    ' The transmission date is set to the fixed value 1900-01-01 rather than left
                    ' empty.
                    rowTestata("DataTrasmissione") = New Date(1900, 1, 1)
                    rowTestata("Nota") = String.Empty
                    rowTestata("TimeStampCol") = Nothing
                    ' ---------------------
                    _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                End If
                ' =================================================================================================
                ' --- RIGA Standard ---
                ' Controllo se EAN o Codice Fornitore
                CodArt = RowArray(5).Trim.TrimStart("0"c) ' codice articolo
                ' Leading zeros are stripped first, so "0009999999999" also matches this marker.
                ' The marker line skips the article lookup and gets an empty code array.
                If CodArt.Equals("9999999999999") Then
                    ' CODICE FITTIZZIO CHE INDICA LA FINE DEL DOCUMENTO
                    tmpArray = {}
                Else
                    ' Codes left with 10 or 11 digits get back a single zero before the barcode
                    ' check. For example, "000123456789012" becomes "123456789012" after
                    ' stripping; it has 12 digits, so no zero is added. "01234567890" strips to
                    ' "1234567890" (10 digits) and becomes "01234567890".
                    If (CodArt.Length.Equals(10) OrElse CodArt.Length.Equals(11)) Then CodArt = "0" & CodArt
                    If IsUpcEanOK(CodArt) Then
                        tmpArray = {CodArt}
                    Else
                        tmpArray = Nothing
                    End If
                    ' No supplier code is passed here, so the lookup has only the barcode array to
                    ' go on.
                    InitAnagArt(Nothing, tmpArray, 1)
                    ' A missing article is created from column 7 (description), column 9 (VAT),
                    ' column 12 divided by 10000 (cost) and column 16 (pieces per pack).
                    If _Articolo.ID = -1 Then CreaArticoloNonCensito(Nothing, tmpArray, RowArray(7).Trim, Decimal.Parse(RowArray(9)), Decimal.Divide(Decimal.Parse(RowArray(12)), 10000), Integer.Parse(RowArray(16)), -1, 0, Enumerati.Articolo_TipoVend.ARTVEND_STD, -1)
                End If
                ' Creo il nuovo DOC
                rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow
                rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                rowRiga("NumRiga") = GetNumRiga()
                ' The end-marker line becomes a non-catalogued line with no article, unit -1 and
                ' quantities of 1. It still takes a line number and the cost and quantity from its
                ' columns.
                If CodArt.Equals("9999999999999") Then
                    ' CODICE FITTIZZIO CHE INDICA LA FINE DEL DOCUMENTO
                    rowRiga("CodTipo") = Enumerati.DocAcqRiga_Tipo.NonCensito.ToString("D")
                    rowRiga("IDArt") = -1
                    rowRiga("QtaConf") = 1
                    rowRiga("IDUnitaMisura") = -1
                    rowRiga("PezziCartone") = 1
                Else
                    rowRiga("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")
                    rowRiga("IDArt") = _Articolo.ID
                    rowRiga("QtaConf") = _Articolo.QtaConf
                    rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                    ' For normal lines, pack data comes from the article state left by InitAnagArt
                    ' or CreaArticoloNonCensito for this line.
                    rowRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                End If
                rowRiga("IDFornitore") = _IDFornitore
                rowRiga("IDDeposito") = -1
                rowRiga("CodArtForn") = String.Empty
                ' The array is empty for the end marker and Nothing for an invalid barcode, and
                ' both cases give an empty sale code.
                If (tmpArray Is Nothing) OrElse (tmpArray.Length = 0) Then
                    rowRiga("CodVendita") = String.Empty
                Else
                    rowRiga("CodVendita") = tmpArray(0)
                End If
                rowRiga("CodLetturaTerm") = String.Empty
                rowRiga("Descrizione") = RowArray(7).Trim
                ' Column 9 is parsed with the current culture, while the quantity below uses the
                ' invariant culture.
                rowRiga("AliquotaIVA") = Decimal.Parse(RowArray(9))
                rowRiga("FLOrdinabile") = True
                rowRiga("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.Listino.ToString("D")
                rowRiga("CostoAggVal") = 0D
                rowRiga("CostoAggPerc") = 0D
                rowRiga("ScontoVal") = 0D
                rowRiga("ScontoPerc") = String.Empty
                ' Mappo i valori che arrivano in Euro/PZ Fattura / 10000
                rowRiga("CostoNettoSconti") = Decimal.Divide(Decimal.Parse(RowArray(12)), 10000)
                ' The cost arrives as an integer scaled by 10000 and is stored both gross and net
                ' of discounts. For example, "12500" becomes 1.25.
                rowRiga("Costo") = Decimal.Divide(Decimal.Parse(RowArray(12)), 10000)
                rowRiga("IDUnitaMisuraAcq") = UMStandard
                ' The quantity is scaled by 100, so "150" becomes 1.5. NumberStyles.Any also
                ' accepts signs and separators in the field.
                rowRiga("Quantita") = Decimal.Divide(Decimal.Parse(RowArray(10).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                rowRiga("QtaMisura") = 0D
                rowRiga("CodOmaggio") = 0
                rowRiga("FLEsportato") = False
                rowRiga("Nota") = String.Empty
                rowRiga("InfoExport") = String.Empty
                rowRiga("TimeStampCol") = Nothing
                ' Vado OK aggiungo al DataSet
                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Reads a fixed-width file in which "01" records open documents and "02" records carry their
    ''' lines. Only "01" records with "F" at position 93 open a header, and every header opened is
    ''' typed as an invoice. A header with the same number and date is found by a search over the
    ''' table.
    ''' </summary>
    Private Sub ReadDocMonge(ByVal FullFileName As String)
        Dim sRow As String
        Dim Numero As String
        Dim Data As Date
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow = Nothing
        Dim CodArtForn, EAN, Descrizione As String
        Dim Costo As Decimal
        Dim UnMis As String
        Dim Imballo As Integer
        Dim UnitaMisura As Sydadex.Anag.UnitaMisura.UnitaMisura
        Dim IVA As Decimal

        ' Aliquota IVA Standard
        Using objAliquoteIVA As New Sydadex.Anag.AliquoteIVA(_DBParams)
            IVA = objAliquoteIVA.GetAliquotaDefault()
        End Using
        ' The unit-of-measure object stays open for the whole read because every "02" record
        ' resolves its unit through it.
        Using objUM As New Sydadex.Anag.UnitaMisura(_DBParams)
            Using sr As New StreamReader(FullFileName)
                Do
                    ' Leggo una riga
                    sRow = sr.ReadLine
                    If sRow Is Nothing Then Exit Do
                    If String.IsNullOrEmpty(sRow) Then Continue Do
                    ' The record type is the first two characters. Any other type is ignored, and
                    ' a one-character line makes Substring throw.
                    Select Case sRow.Substring(0, 2)
                        Case "01"
                            If sRow.Substring(93, 1).ToUpper.Equals("F") Then
                                ' Mappo il campo
                                Numero = sRow.Substring(7, 5)
                                ' The number is the 5 characters at positions 7 to 11, kept
                                ' untrimmed. The date is 6 characters in yyMMdd form, so "210305"
                                ' means 5 March 2021.
                                Data = Date.ParseExact(sRow.Substring(13, 6), "yyMMdd", CultureInfo.InvariantCulture)
                                ' Controllo se è cambiato il raggruppamento
                                If (rowTestata Is Nothing) OrElse (rowTestata("Numero").ToString() <> Numero) OrElse (Date.Compare(rowTestata("Data"), Data) <> 0) Then
                                    ' This scans every header already in the table, including
                                    ' headers added by earlier imports into the same dataset, for
                                    ' a matching number and date. The type is not compared. A
                                    ' match is reused as is, with no fields reset.
                                    If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                        rowTestata = Nothing
                                        For i As Int32 = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                            Dim row As DataRow = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                            If (row("Numero").ToString() = Numero) AndAlso (Date.Compare(row("Data"), Data) = 0) Then
                                                rowTestata = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                                Exit For
                                            End If
                                            row = Nothing
                                        Next
                                    End If
                                    If rowTestata Is Nothing Then
                                        rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow
                                        rowTestata("IDDocAcqTestata") = GetTemporaryID()
                                        rowTestata("IDPV") = _IDPV
                                        rowTestata("IDFornitore") = _IDFornitore
                                        rowTestata("CodIDMercato") = String.Empty
                                        rowTestata("CodStato") = Enumerati.DocAcqTestata_Stato.ToImport.ToString("D")
                                        ' The type is always Fattura here, whatever the file says.
                                        rowTestata("CodTipo") = DocAcqTestata_Tipo.Fattura.ToString("D")
                                        rowTestata("Numero") = Numero
                                        rowTestata("Data") = Data
                                        rowTestata("DataMov") = Data
                                        rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                        rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                        rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                        rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                        rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                        rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                                        ' Transport VAT is 0 in this layout, unlike the other two
                                        ' readers, which use the default rate.
                                        rowTestata("SpeseTrasportoIVA") = 0D
                                        rowTestata("FLMultiForn") = False
                                        rowTestata("DataTrasmissione") = New Date(1900, 1, 1)
                                        rowTestata("Nota") = String.Empty
                                        rowTestata("TimeStampCol") = Nothing
                                        ' ---------------------
                                        _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                                    End If
                                End If
                            Else
                                ' Clearing the header makes the following "02" records skip until
                                ' the next "F" header.
                                rowTestata = Nothing
                                ' Salto alla prossima
                            End If
                        Case "02"
                            If Not (rowTestata Is Nothing) Then
                                ' Mappo i campi che mi interessano
                                CodArtForn = sRow.Substring(7, 15).Trim
                                ' The barcode sits at positions 137 to 149, so any "02" line
                                ' shorter than 150 characters makes Substring throw and ends the
                                ' import.
                                EAN = sRow.Substring(137, 13).Trim
                                Descrizione = sRow.Substring(22, 30).Trim
                                ' The unit cost has nine digits scaled by 1000, so "000012500"
                                ' gives 12.5.
                                Costo = Decimal.Divide(Decimal.Parse(sRow.Substring(61, 9), NumberStyles.Any, CultureInfo.InvariantCulture), 1000)
                                UnMis = sRow.Substring(52, 2).ToUpper().Trim
                                ' The supplier's "NR" unit is treated as the pieces unit "PZ"
                                ' before the lookup.
                                If UnMis.Equals("NR") Then UnMis = "PZ"
                                ' Controllo Imballo
                                UnitaMisura = objUM.GetItem(objUM.GetItemIDBySigla(UnMis))
                                ' The pack size is four digits at position 79. A non-numeric value
                                ' throws.
                                Imballo = Integer.Parse(sRow.Substring(79, 4))
                                ' Compone ENTITA' - Se non la trova crea.
                                If IsUpcEanOK(EAN) Then
                                    ' With a valid EAN, the lookup uses both the supplier code and
                                    ' the barcode. Otherwise it uses an empty array, so only the
                                    ' supplier code counts.
                                    InitAnagArt(CodArtForn, {EAN}, 1)
                                    If _Articolo.ID = -1 Then CreaArticoloNonCensito(CodArtForn, {EAN}, Descrizione, IVA, Costo, Imballo, -1, 0, Enumerati.Articolo_TipoVend.ARTVEND_STD, -1)
                                Else
                                    InitAnagArt(CodArtForn, New String() {}, 1)
                                    ' Missing articles are created with the default VAT rate and
                                    ' the unscaled unit cost from the file.
                                    If _Articolo.ID = -1 Then CreaArticoloNonCensito(CodArtForn, New String() {}, Descrizione, IVA, Costo, Imballo, -1, 0, Enumerati.Articolo_TipoVend.ARTVEND_STD, -1)
                                End If
                                ' Creo il nuovo DOC
                                rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow
                                rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                                rowRiga("NumRiga") = GetNumRiga()
                                ' A "6" at position 87 marks the line as free goods (CodOmaggio
                                ' 1), and any other value gives 0. Both values are stored as
                                ' Short.
                                If sRow.Substring(87, 1).Trim().Equals("6") Then
                                    rowRiga("CodOmaggio") = CShort(1)
                                Else
                                    rowRiga("CodOmaggio") = CShort(0)
                                End If
                                rowRiga("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")
                                rowRiga("IDArt") = _Articolo.ID
                                rowRiga("IDFornitore") = _IDFornitore
                                rowRiga("IDDeposito") = -1
                                rowRiga("CodArtForn") = CodArtForn
                                If IsUpcEanOK(EAN) Then
                                    rowRiga("CodVendita") = EAN
                                Else
                                    rowRiga("CodVendita") = String.Empty
                                End If
                                rowRiga("CodLetturaTerm") = String.Empty
                                rowRiga("QtaConf") = _Articolo.QtaConf
                                rowRiga("Descrizione") = Descrizione
                                rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                rowRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                                ' Every line takes the default VAT rate, since this layout carries
                                ' no rate.
                                rowRiga("AliquotaIVA") = IVA
                                rowRiga("FLOrdinabile") = True
                                rowRiga("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.Listino.ToString("D")
                                rowRiga("CostoAggVal") = 0D
                                rowRiga("CostoAggPerc") = 0D
                                rowRiga("ScontoVal") = 0D
                                rowRiga("ScontoPerc") = String.Empty
                                ' When the purchase unit counts packages, the unit cost is scaled
                                ' to a per-package cost. For example, 12.5 with a pack of 6 gives
                                ' 75.
                                If UnitaMisura.Imballo Then
                                    rowRiga("CostoNettoSconti") = Decimal.Multiply(Costo, Imballo)
                                    rowRiga("Costo") = Decimal.Multiply(Costo, Imballo)
                                Else
                                    rowRiga("CostoNettoSconti") = Costo
                                    rowRiga("Costo") = Costo
                                End If
                                rowRiga("IDUnitaMisuraAcq") = UnitaMisura.ID
                                ' Standard-sale articles store the scaled quantity in Quantita.
                                ' Other sale types store 1 there and put the scaled quantity in
                                ' QtaMisura. The 7-digit field "0000250" gives 2.5.
                                If _Articolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.ARTVEND_STD Then
                                    rowRiga("Quantita") = Decimal.Divide(Decimal.Parse(sRow.Substring(54, 7), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                                    rowRiga("QtaMisura") = 0D
                                Else
                                    rowRiga("Quantita") = 1
                                    rowRiga("QtaMisura") = Decimal.Divide(Decimal.Parse(sRow.Substring(54, 7), NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                                End If
                                rowRiga("FLEsportato") = False
                                rowRiga("Nota") = String.Empty
                                rowRiga("InfoExport") = String.Empty
                                rowRiga("TimeStampCol") = Nothing
                                ' Vado OK aggiungo al DataSet
                                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)
                            End If
                    End Select
                Loop
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the same pipe-delimited layout as the first reader and groups headers the same way,
    ''' but it also passes a supplier code to the lookup. It resolves each line's purchase unit from
    ''' column 8 and scales the cost by 1000. The pack size then multiplies either the cost or the
    ''' quantity, depending on the unit.
    ''' </summary>
    Private Sub ReadDocLeDelizie(ByVal FullFileName As String)
        Dim TipoDocumento As DocAcqTestata_Tipo
        Dim sRow As String
        Dim RowArray As String()
        Dim Numero As String
        Dim Data As Date
        Dim tmpArray() As String
        Dim CodArt, CodForn As String
        Dim UnMis As Sydadex.Anag.UnitaMisura.UnitaMisura = Nothing
        Dim Imballo As Integer
        Dim CostoReale As Decimal
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        Dim IVA As Decimal

        ' Aliquota IVA Standard
        Using objAliquoteIVA As New Sydadex.Anag.AliquoteIVA(_DBParams)
            IVA = objAliquoteIVA.GetAliquotaDefault()
        End Using
        Using objUM As New Sydadex.Anag.UnitaMisura(_DBParams)
            Using sr As New StreamReader(FullFileName)
                Do
                    ' Leggo una riga
                    sRow = sr.ReadLine
                    If sRow Is Nothing Then Exit Do
                    If String.IsNullOrEmpty(sRow) Then Continue Do
                    ' Lines with fewer than 20 pipe fields are skipped silently on the next step,
                    ' as in the first reader. This layout has no end-marker code.
                    RowArray = Regex.Split(sRow, "\|")
                    ' Mi aspetto almeno 20 colonne nella riga !!!!
                    If RowArray.Length < 20 Then Continue Do
                    ' Analizzo la riga
                    ' ----------------
                    Numero = RowArray(1).Trim
                    ' ParseExact throws on any date not written as dd/MM/yyyy, and that aborts the
                    ' import.
                    Data = Date.ParseExact(RowArray(2).Trim, "dd/MM/yyyy", CultureInfo.InvariantCulture)
                    ' An unmatched type code keeps the previous line's type, or the enumeration
                    ' default on the first line.
                    Select Case RowArray(0).Trim.ToUpper
                        Case "DD", "BO"
                            TipoDocumento = Enumerati.DocAcqTestata_Tipo.Ordine
                        Case "FA"
                            TipoDocumento = Enumerati.DocAcqTestata_Tipo.Fattura
                        Case "FD"
                            TipoDocumento = Enumerati.DocAcqTestata_Tipo.DDT
                        Case "NC" ' ==> Se un DDT a NEGATIVO ==> Un Reso !
                            TipoDocumento = Enumerati.DocAcqTestata_Tipo.Reso
                    End Select
                    ' Controllo se è cambiato il raggruppamento
                    If (rowTestata Is Nothing) OrElse (rowTestata("Numero").ToString() <> Numero) OrElse (Date.Compare(rowTestata("Data"), Data) <> 0) OrElse (rowTestata("CodTipo").ToString() <> TipoDocumento.ToString("D")) Then
                        ' A new or reused header is opened only when the number, date or type
                        ' changes between consecutive lines. Its fields and temporary ID are
                        ' always rewritten.
                        rowTestata = GetTestataDoc(Numero, Data, TipoDocumento)
                        If rowTestata Is Nothing Then
                            rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow
                        End If
                        rowTestata("IDDocAcqTestata") = GetTemporaryID()
                        rowTestata("IDPV") = _IDPV
                        rowTestata("IDFornitore") = _IDFornitore
                        rowTestata("CodIDMercato") = String.Empty
                        rowTestata("CodStato") = Enumerati.DocAcqTestata_Stato.ToImport.ToString("D")
                        rowTestata("CodTipo") = TipoDocumento.ToString("D")
                        rowTestata("Numero") = Numero
                        rowTestata("Data") = Data
                        rowTestata("DataMov") = Data
                        rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                        rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                        rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                        rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                        rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                        rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                        rowTestata("SpeseTrasportoIVA") = IVA
                        rowTestata("FLMultiForn") = False
                        rowTestata("DataTrasmissione") = New Date(1900, 1, 1)
                        rowTestata("Nota") = String.Empty
                        rowTestata("TimeStampCol") = Nothing
                        ' ---------------------
                        _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                    End If
                    ' =================================================================================================
                    ' --- RIGA Standard ---
                    ' Controllo se EAN o Codice Fornitore
                    CodForn = RowArray(4).Trim
                    ' Same normalisation as the first reader: leading zeros are stripped, and 10-
                    ' or 11-digit results get one zero back before the barcode check.
                    CodArt = RowArray(5).Trim.TrimStart("0"c)
                    If CodArt.Length.Equals(10) OrElse CodArt.Length.Equals(11) Then CodArt = "0" & CodArt
                    If IsUpcEanOK(CodArt) Then
                        tmpArray = {CodArt}
                    Else
                        tmpArray = Nothing
                    End If
                    ' The pack size from column 16 is parsed before the lookup because both
                    ' article creation and the cost or quantity scaling below use it.
                    Imballo = Integer.Parse((RowArray(16)))
                    InitAnagArt(CodForn, tmpArray, 1)
                    ' The cost passed for a new article is column 12 divided by 1000, not the
                    ' 10000 used by the first reader.
                    If _Articolo.ID = -1 Then CreaArticoloNonCensito(CodForn, tmpArray, RowArray(7).Trim, Decimal.Parse(RowArray(9)), Decimal.Divide(Decimal.Parse(RowArray(12)), 1000), Imballo, -1, 0, Enumerati.Articolo_TipoVend.ARTVEND_STD, -1)
                    ' ##################################################################################################
                    ' Trova Unita' di misura di Acquisto rispetto al valore fornito nel file
                    UnMis.SetDefault()
                    ' An unknown unit in column 8 (ID -1) falls back to "PZ". In both cases the
                    ' full unit record is then loaded, so its Imballo flag is available below.
                    UnMis.ID = objUM.GetItemIDBySigla(RowArray(8).Trim.ToUpper)
                    If UnMis.ID = -1 Then
                        UnMis = objUM.GetItem(objUM.GetItemIDBySigla("PZ"))
                    Else
                        UnMis = objUM.GetItem(UnMis.ID)
                    End If
                    ' ##################################################################################################
                    ' Creo il nuovo DOC
                    rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow
                    rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                    rowRiga("NumRiga") = GetNumRiga()
                    rowRiga("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")
                    ' Setto Dati della Riga
                    rowRiga("IDArt") = _Articolo.ID
                    rowRiga("IDFornitore") = _IDFornitore
                    rowRiga("IDDeposito") = -1
                    rowRiga("CodArtForn") = String.Empty
                    If tmpArray Is Nothing Then
                        rowRiga("CodVendita") = String.Empty
                    Else
                        rowRiga("CodVendita") = tmpArray(0)
                    End If
                    rowRiga("CodLetturaTerm") = String.Empty
                    rowRiga("QtaConf") = _Articolo.QtaConf
                    rowRiga("Descrizione") = RowArray(7).Trim
                    rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                    rowRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                    rowRiga("AliquotaIVA") = Decimal.Parse(RowArray(9))
                    rowRiga("FLOrdinabile") = True
                    rowRiga("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.Listino.ToString("D")
                    rowRiga("CostoAggVal") = 0D
                    rowRiga("CostoAggPerc") = 0D
                    rowRiga("ScontoVal") = 0D
                    rowRiga("ScontoPerc") = String.Empty
                    ' Mappo i valori che arrivano in Euro/PZ Fattura / 1000
                    CostoReale = Decimal.Divide(Decimal.Parse(RowArray(12)), 1000)
                    ' The file's unit cost is multiplied by the pack size when the unit does not
                    ' count packages. For example, "2500" gives 2.5, and with a pack of 6 and a PZ
                    ' unit the cost is 15.
                    If Not (UnMis.Imballo) Then
                        CostoReale = Decimal.Multiply(CostoReale, Imballo)
                    End If
                    rowRiga("CostoNettoSconti") = CostoReale
                    rowRiga("Costo") = CostoReale
                    ' Trova Unita' di misura di Acquisto rispetto al valore fornito nel file
                    rowRiga("IDUnitaMisuraAcq") = UnMis.ID
                    ' For a package unit, the quantity is multiplied by the pack size, so "200"
                    ' with a pack of 6 gives 12. For other units it stays at 2. Between them, this
                    ' and the cost scaling above scale only one of cost or quantity by the pack
                    ' size.
                    If UnMis.Imballo Then
                        rowRiga("Quantita") = Decimal.Multiply(Decimal.Divide(Decimal.Parse(RowArray(10).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), 100), Imballo)
                    Else
                        rowRiga("Quantita") = Decimal.Divide(Decimal.Parse(RowArray(10).Trim, NumberStyles.Any, CultureInfo.InvariantCulture), 100)
                    End If
                    rowRiga("QtaMisura") = 0D
                    rowRiga("CodOmaggio") = 0
                    rowRiga("FLEsportato") = False
                    rowRiga("Nota") = String.Empty
                    rowRiga("InfoExport") = String.Empty
                    rowRiga("TimeStampCol") = Nothing
                    ' Vado OK aggiungo al DataSet
                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)
                Loop
            End Using
        End Using
    End Sub

End Class
