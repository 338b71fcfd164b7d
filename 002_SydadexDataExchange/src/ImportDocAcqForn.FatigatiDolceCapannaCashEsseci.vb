' Reads supplier purchase documents in three input layouts (two fixed-width text files, an Excel
' sheet, and one fixed-width file with tagged records) into the shared dataset _dsDocAcq. Each
' reader fills the DocAcqTestata header table and the DocAcqRighe line table. A header row is
' found or created for each document number and date, using defaults from _FornitorePV and an ID
' from GetTemporaryID. For each item line, InitAnagArt is called and its results are read from
' _Articolo and _ArticoloFornitore; when _Articolo.ID is -1, CreaArticoloNonCensito is called
' first. Line rows take NumRiga from GetNumRiga and point to their header through IDDocAcqTestata,
' so a header must exist before any of its lines is built.
Imports System.IO
Imports System.Text
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared


Partial Public Class ImportDocAcqForn
    Implements IDisposable

#Region "DocFatigati"

    ''' <summary>
    ''' Works in two passes: the given file supplies only headers, one per distinct number and date,
    ''' and MFat.txt in the same folder supplies the lines. Offsets are zero-based character
    ''' positions. A non-empty line shorter than 236 characters makes Substring throw
    ''' ArgumentOutOfRangeException, which aborts the whole import.
    ''' </summary>
    Private Sub ReadDocFatigati(ByVal FullFileName As String)
        Dim sLine As String = Nothing
        Dim CurrDataRow As DataRow = Nothing

        Using StreamReaderExp As New IO.StreamReader(FullFileName, New UTF8Encoding(False))
            Do
                sLine = StreamReaderExp.ReadLine()
                ' ReadLine returns Nothing only at end of file, and the Loop Until test checks
                ' that same value, so a blank line is skipped without ending the loop.
                If Not Nothing Is sLine Then
                    If Not String.IsNullOrEmpty(sLine) Then
                        'Dati Testata
                        Dim DocNumero As String = sLine.Substring(231, 5)
                        ' The number is 5 characters taken untrimmed, so padding spaces are part
                        ' of the key compared against stored Numero values. ParseExact throws
                        ' FormatException when the six characters are not a valid ddMMyy date.
                        Dim DocData As Date = Date.ParseExact(sLine.Substring(223, 6), "ddMMyy", Globalization.CultureInfo.InvariantCulture)
                        ' Consecutive lines of the same document skip straight to the next line,
                        ' so header fields such as discount and shipping come only from the first
                        ' line of each document.
                        If Not CurrDataRow Is Nothing AndAlso
                            CurrDataRow.Item("Numero").ToString = DocNumero AndAlso
                            CDate(CurrDataRow.Item("Data")) = DocData Then
                            Continue Do
                        End If

                        ' When the document changes, existing headers are searched in order so a
                        ' repeated number and date reuses its row instead of adding a duplicate
                        ' header. When nothing matches, CurrDataRow ends as Nothing and a new row
                        ' is created below.
                        If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                            CurrDataRow = Nothing
                            For i As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                Dim CurrRow As System.Data.DataRow = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                If CurrRow.Item("Numero").ToString = DocNumero AndAlso CDate(CurrRow.Item("Data")) = DocData Then
                                    CurrDataRow = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                    Exit For
                                End If
                                CurrRow = Nothing
                            Next
                        End If

                        If CurrDataRow Is Nothing Then
                            CurrDataRow = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            CurrDataRow.Item("IDDocAcqTestata") = GetTemporaryID() : CurrDataRow.Item("IDPV") = _IDPV : CurrDataRow.Item("IDFornitore") = _IDFornitore
                            CurrDataRow.Item("CodIDMercato") = String.Empty
                            CurrDataRow.Item("CodStato") = CInt(DocAcqTestata_Stato.Inviato_al_Punto_Vendita).ToString("D")
                            CurrDataRow.Item("CodTipo") = CInt(DocAcqTestata_Tipo.DocumentoAcquisto).ToString("D")
                            CurrDataRow.Item("Numero") = DocNumero : CurrDataRow.Item("Data") = DocData : CurrDataRow.Item("DataMov") = DocData

                            CurrDataRow.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            CurrDataRow.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal

                            ' Discount has two implied decimals in a 4-character field: "1500"
                            ' gives 15.00. A blank field falls back to the supplier's default
                            ' percentage.
                            Dim ScontoPerc As String = sLine.Substring(18, 4).Trim
                            If String.IsNullOrEmpty(ScontoPerc) Then
                                CurrDataRow.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            Else
                                CurrDataRow.Item("SubTotScontoPerc") = Decimal.Divide(Decimal.Parse(ScontoPerc, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 100)
                            End If
                            CurrDataRow.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal

                            CurrDataRow.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            ' Leading zeros are stripped before the emptiness test. An all-zero
                            ' field "0000000" therefore falls back to the supplier default rather
                            ' than giving 0, while "0001250" becomes "1250", which gives 12.50.
                            Dim StVal As String = sLine.Substring(30, 7).TrimStart("0"c).Trim
                            If String.IsNullOrEmpty(StVal) Then
                                CurrDataRow.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            Else
                                CurrDataRow.Item("SpeseTrasportoVal") = Decimal.Divide(Decimal.Parse(StVal, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 100)
                            End If
                            ' The other money and flag fields get the same fixed values as in the
                            ' other two readers: zero shipping VAT, no multi-supplier flag, and
                            ' 1/1/1900 as DataTrasmissione.
                            CurrDataRow.Item("SpeseTrasportoIVA") = 0D
                            CurrDataRow.Item("FLMultiForn") = False
                            CurrDataRow.Item("DataTrasmissione") = #1/1/1900#

                            CurrDataRow.Item("Nota") = String.Empty
                            CurrDataRow.Item("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(CurrDataRow)
                        End If
                    End If
                End If
            Loop Until Nothing Is sLine
        End Using

        ' The ID for the "PZ" unit is looked up once and written as IDUnitaMisuraAcq on every line
        ' of this format.
        Dim PZIDUnitaMisuraAcq As Integer
        Using DBUM As New Anag.UnitaMisura(_DBParams)
            PZIDUnitaMisuraAcq = DBUM.GetItemIDBySigla("PZ")
        End Using


        CurrDataRow = Nothing
        ' The line file name is fixed, so the header file and MFat.txt must be in the same folder.
        Dim FullFileNameMFat As String = Path.Combine(IO.Path.GetDirectoryName(FullFileName), "MFat.txt")
        Using DBAliquoteIva As New AliquoteIVA(_DBParams)
            Using StreamReaderExp As New IO.StreamReader(FullFileNameMFat, New UTF8Encoding(False))
                Do
                    sLine = StreamReaderExp.ReadLine()
                    If Not Nothing Is sLine Then
                        If Not String.IsNullOrEmpty(sLine) Then

                            'Dati Testata
                            Dim DocNumero As String = sLine.Substring(142, 5)
                            ' In the line file the number and date sit at different offsets than
                            ' in the header file, at 142 and 136.
                            Dim DocData As Date = Date.ParseExact(sLine.Substring(136, 6), "ddMMyy", Globalization.CultureInfo.InvariantCulture)
                            ' The header is searched for again only when number or date change.
                            ' Each line must match a header read in the first pass; otherwise
                            ' CurrDataRow is Nothing when the line row is linked below.
                            If CurrDataRow Is Nothing OrElse
                               CurrDataRow.Item("Numero").ToString <> DocNumero OrElse
                               CDate(CurrDataRow.Item("Data")) <> DocData Then

                                CurrDataRow = Nothing
                                For i As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                    Dim CurrRow As System.Data.DataRow = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                    If CurrRow.Item("Numero").ToString = DocNumero AndAlso CDate(CurrRow.Item("Data")) = DocData Then
                                        CurrDataRow = _dsDocAcq.Tables("DocAcqTestata").Rows(i) : Exit For
                                    End If
                                    CurrRow = Nothing
                                Next
                            End If

                            'Dati riga
                            Dim AliquotaIVA As Decimal = Decimal.Parse(sLine.Substring(69, 2), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)
                            ' The two-digit rate is kept only if GetItemID finds it; on -1 it is
                            ' replaced by GetAliquotaDefault. The same rate goes into both the new
                            ' article and the line.
                            If DBAliquoteIva.GetItemID(AliquotaIVA, Nothing, False) = -1 Then _
                                AliquotaIVA = DBAliquoteIva.GetAliquotaDefault()

                            Dim CodArt As String = sLine.Substring(12, 7).Trim
                            Dim CodEan As String = sLine.Substring(121, 13).Trim
                            Dim Descrizione As String = sLine.Substring(71, 40).Trim

                            ' Cost has two implied decimals in 13 characters: "0000000001250"
                            ' gives 12.50. Quantity just below has no implied decimals.
                            Dim Costo As Decimal = Decimal.Divide(Decimal.Parse(sLine.Substring(39, 13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 100)
                            Dim Qta As Decimal = Decimal.Parse(sLine.Substring(30, 9), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture)

                            ' Builds the discount text in "0.00+0.00" form with invariant dots.
                            ' The parts are the four-digit fields at 61 and 65 with two implied
                            ' decimals, so "1000" and "0000" give "10.00+0.00".
                            Dim Sconti As String = (Decimal.Divide(Decimal.Parse(sLine.Substring(61, 4)), 100).ToString("##0.00", Globalization.CultureInfo.InvariantCulture) &
                                                    "+" &
                                                    Decimal.Divide(Decimal.Parse(sLine.Substring(65, 4)), 100).ToString("##0.00", Globalization.CultureInfo.InvariantCulture))

                            ' The net cost comes from the gross cost and the Sconti text under the
                            ' Sconto_1_Sconto_2 formula. It is stored as CostoNettoSconti and is
                            ' also the cost given to any newly created article.
                            Dim Costo_NettoSconti As Decimal = MathFunctions.ImportoNetto(Costo, 0D, 0D, 0D, Sconti, String.Empty, 3, MathFunctions.TipoFormula.Sconto_1_Sconto_2)

                            Dim Cartoni As Integer = Integer.Parse(sLine.Substring(25, 5))
                            ' A carton count of 0 is raised to 1 before it is passed to
                            ' CreaArticoloNonCensito.
                            If Cartoni = 0 Then Cartoni = 1

                            ' A valid EAN is passed as an extra code to InitAnagArt and to article
                            ' creation. Otherwise the article is looked up by CodArt alone, and
                            ' CodEan is cleared so the line's CodVendita is empty.
                            If eBarCode.IsUpcEanOK(CodEan) Then
                                InitAnagArt(CodArt, New String() {CodEan}, 1)
                                If _Articolo.ID = -1 Then
                                    CreaArticoloNonCensito(CodArt, New String() {CodEan}, Descrizione, AliquotaIVA, Costo_NettoSconti,
                                                           Cartoni, -1, 0D, Articolo_TipoVend.acquisto, -1)
                                End If
                            Else
                                InitAnagArt(CodArt, New String() {}, 1)
                                CodEan = String.Empty
                                If _Articolo.ID = -1 Then
                                    CreaArticoloNonCensito(CodArt, New String() {}, Descrizione, AliquotaIVA, Costo_NettoSconti,
                                                           Cartoni, -1, 0D, Articolo_TipoVend.acquisto, -1)
                                End If
                            End If

                            Dim CurrDataRowR As System.Data.DataRow = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                            ' The line is linked to the header only through its ID, which may be a
                            ' temporary ID from GetTemporaryID.
                            CurrDataRowR.Item("IDDocAcqTestata") = CurrDataRow.Item("IDDocAcqTestata")

                            CurrDataRowR.Item("NumRiga") = GetNumRiga()
                            CurrDataRowR.Item("CodTipo") = CInt(DocAcqRiga_Tipo.RigaMerce).ToString("D")
                            CurrDataRowR.Item("IDArt") = _Articolo.ID : CurrDataRowR.Item("IDFornitore") = _IDFornitore : CurrDataRowR.Item("IDDeposito") = -1
                            CurrDataRowR.Item("CodArtForn") = CodArt
                            CurrDataRowR.Item("CodVendita") = CodEan
                            CurrDataRowR.Item("CodLetturaTerm") = String.Empty
                            CurrDataRowR.Item("QtaConf") = _Articolo.QtaConf
                            CurrDataRowR.Item("Descrizione") = Descrizione
                            CurrDataRowR.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                            ' PezziCartone comes from the article-supplier data, not from the
                            ' carton field of the file; that field only affects newly created
                            ' articles.
                            CurrDataRowR.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                            CurrDataRowR.Item("AliquotaIVA") = AliquotaIVA
                            CurrDataRowR.Item("FLOrdinabile") = True
                            CurrDataRowR.Item("CodTipoListino") = CInt(DocAcqRiga_TipoPrezzo.Acquisto_PuntoVendita).ToString("D")
                            CurrDataRowR.Item("Costo") = Costo
                            CurrDataRowR.Item("CostoAggVal") = 0D
                            CurrDataRowR.Item("CostoAggPerc") = 0D
                            CurrDataRowR.Item("ScontoVal") = 0D
                            ' The discount is stored as text, for example "10.00+0.00", alongside
                            ' the computed net cost.
                            CurrDataRowR.Item("ScontoPerc") = Sconti
                            CurrDataRowR.Item("CostoNettoSconti") = Costo_NettoSconti
                            CurrDataRowR.Item("IDUnitaMisuraAcq") = PZIDUnitaMisuraAcq

                            CurrDataRowR.Item("Quantita") = Qta
                            CurrDataRowR.Item("QtaMisura") = 0D
                            CurrDataRowR.Item("FLEsportato") = False
                            CurrDataRowR.Item("Nota") = String.Empty : CurrDataRowR.Item("InfoExport") = String.Empty
                            CurrDataRowR.Item("TimeStampCol") = Nothing

                            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(CurrDataRowR)
                        End If
                    End If
                Loop Until Nothing Is sLine
            End Using
        End Using
        'ELIMINARE/SPOSTARE IL FILE IMPORTATO
        Dim MSevenZip As New Sydadex.Shared.SevenZipCompress
        ' MFat.txt is backed up only after both passes finished without an exception. The header
        ' file is not touched here.
        MSevenZip.BackupFile(FullFileNameMFat, True)

    End Sub

#End Region

#Region "DocDolceCapannaCash"

    ''' <summary>
    ''' Reads the first sheet listed by LoadExcelFileInfo. Cells are addressed by fixed row and
    ''' column: row 3 column F4 holds the number, row 4 column F4 holds the dd/MM/yyyy date, and
    ''' every row after 12 is an item line. Rows 0 to 2 and 5 to 12 carry nothing that is read.
    ''' </summary>
    Private Sub ReadDocDolceCapannaCash(ByVal FullFileName As String)
        Dim MyExcelFiles As New Sydadex.Shared.ExcelFiles(FullFileName, False)
        Dim NumeroDoc As String = String.Empty
        Dim DataDoc As Date = #1/1/1900#

        Dim CodArt As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim Costo As Decimal
        Dim Qta As Decimal

        ' Numeric cells use Italian formatting: "22,00" parses as 22.00 and "1.234,50" as 1234.50.
        ' An empty cell throws FormatException.
        Dim ProviderITIT As New System.Globalization.CultureInfo("it-IT")

        Dim CurrDataRow As DataRow = Nothing

        Dim CurrDataRowR As DataRow
        Dim MyDataTable As DataTable = MyExcelFiles.LoadExcelFileContent(MyExcelFiles.LoadExcelFileInfo().Rows(0)("TABLE_NAME").ToString.Trim())

        Dim PZIDUnitaMisuraAcq As Integer
        Using DBUM As New Anag.UnitaMisura(_DBParams)
            PZIDUnitaMisuraAcq = DBUM.GetItemIDBySigla("PZ")
        End Using

        ' The loop starts at 1, so row 0 is never read.
        For i As Integer = 1 To MyDataTable.Rows.Count - 1
            CurrDataRowR = MyDataTable.Rows(i)
            Select Case i
                Case 3  'Numero
                    NumeroDoc = CurrDataRowR("F4").ToString.Trim
                Case 4  'Data
                    DataDoc = Date.ParseExact(CurrDataRowR("F4").ToString.Trim, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                Case Is > 12
                    ' Number and date stop changing after rows 3 and 4, so a single header is
                    ' created at the first item row and reused for every later line. Existing
                    ' headers are not searched here.
                    If CurrDataRow Is Nothing OrElse
                        CurrDataRow.Item("Numero").ToString <> NumeroDoc OrElse
                        CDate(CurrDataRow.Item("Data")) <> DataDoc Then
                        CurrDataRow = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                        CurrDataRow.Item("IDDocAcqTestata") = GetTemporaryID() : CurrDataRow.Item("IDPV") = _IDPV : CurrDataRow.Item("IDFornitore") = _IDFornitore
                        CurrDataRow.Item("CodIDMercato") = String.Empty
                        CurrDataRow.Item("CodStato") = CInt(DocAcqTestata_Stato.Inviato_al_Punto_Vendita).ToString("D")
                        CurrDataRow.Item("CodTipo") = CInt(DocAcqTestata_Tipo.DocumentoAcquisto).ToString("D")
                        CurrDataRow.Item("Numero") = NumeroDoc : CurrDataRow.Item("Data") = DataDoc : CurrDataRow.Item("DataMov") = DataDoc
                        CurrDataRow.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc : CurrDataRow.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                        CurrDataRow.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc : CurrDataRow.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                        CurrDataRow.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc : CurrDataRow.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                        CurrDataRow.Item("SpeseTrasportoIVA") = 0D

                        CurrDataRow.Item("FLMultiForn") = False
                        CurrDataRow.Item("DataTrasmissione") = #1/1/1900#

                        CurrDataRow.Item("Nota") = String.Empty
                        CurrDataRow.Item("TimeStampCol") = Nothing

                        _dsDocAcq.Tables("DocAcqTestata").Rows.Add(CurrDataRow)
                    End If

                    ' CurrDataRowR first holds the sheet row and is later reassigned to the new
                    ' DocAcqRighe row. For that reason, every sheet value is read before that
                    ' reassignment.
                    CodArt = CurrDataRowR("F2").ToString.Trim
                    Dim CodEan As String = CurrDataRowR("F3").ToString.Trim
                    ' A row is skipped when both code cells are empty. A row with either code
                    ' present must have parseable F14, F12 and F11 cells.
                    If Not String.IsNullOrEmpty(CodArt) OrElse Not String.IsNullOrEmpty(CodEan) Then
                        ' Here the F3 value is the lookup key and the F2 value the extra code. The
                        ' same pairing carries into CodArtForn and CodVendita below, the reverse
                        ' of how the two text readers use code and EAN.
                        InitAnagArt(CodEan, New String() {CodArt}, 1)
                        Descrizione = CurrDataRowR("F4").ToString.Trim
                        AliquotaIVA = Decimal.Parse(CurrDataRowR("F14").ToString.Trim, ProviderITIT)
                        Costo = Decimal.Parse(CurrDataRowR("F12").ToString.Trim, ProviderITIT)
                        Qta = Decimal.Parse(CurrDataRowR("F11").ToString.Trim, ProviderITIT)
                        If _Articolo.ID = -1 Then
                            ' New articles get a carton count of 1, because this layout has no
                            ' carton field.
                            CreaArticoloNonCensito(CodEan, New String() {CodArt}, Descrizione, AliquotaIVA, Costo, 1, -1, 0D, Articolo_TipoVend.acquisto, -1)
                        End If

                        CurrDataRowR = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        CurrDataRowR.Item("IDDocAcqTestata") = CurrDataRow.Item("IDDocAcqTestata")
                        CurrDataRowR.Item("NumRiga") = GetNumRiga()
                        CurrDataRowR.Item("CodOmaggio") = 0S
                        CurrDataRowR.Item("CodTipo") = CInt(DocAcqRiga_Tipo.RigaMerce).ToString("D")
                        CurrDataRowR.Item("IDArt") = _Articolo.ID : CurrDataRowR.Item("IDFornitore") = _IDFornitore : CurrDataRowR.Item("IDDeposito") = -1
                        CurrDataRowR.Item("CodArtForn") = CodEan
                        CurrDataRowR.Item("CodVendita") = CodArt
                        CurrDataRowR.Item("CodLetturaTerm") = String.Empty
                        CurrDataRowR.Item("QtaConf") = _Articolo.QtaConf
                        CurrDataRowR.Item("Descrizione") = Descrizione
                        CurrDataRowR.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        CurrDataRowR.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                        CurrDataRowR.Item("AliquotaIVA") = AliquotaIVA
                        CurrDataRowR.Item("FLOrdinabile") = True
                        CurrDataRowR.Item("CodTipoListino") = CInt(DocAcqRiga_TipoPrezzo.Acquisto_PuntoVendita).ToString("D")
                        CurrDataRowR.Item("Costo") = Costo
                        CurrDataRowR.Item("CostoAggVal") = 0D
                        CurrDataRowR.Item("CostoAggPerc") = 0D
                        CurrDataRowR.Item("ScontoVal") = 0D
                        ' No discounts come from this layout, so ScontoPerc is empty and the net
                        ' cost equals the gross cost.
                        CurrDataRowR.Item("ScontoPerc") = String.Empty
                        CurrDataRowR.Item("CostoNettoSconti") = Costo
                        CurrDataRowR.Item("IDUnitaMisuraAcq") = PZIDUnitaMisuraAcq
                        CurrDataRowR.Item("Quantita") = Qta : CurrDataRowR.Item("QtaMisura") = 0D
                        CurrDataRowR.Item("FLEsportato") = False
                        CurrDataRowR.Item("Nota") = String.Empty
                        CurrDataRowR.Item("InfoExport") = String.Empty
                        CurrDataRowR.Item("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(CurrDataRowR)
                    End If
            End Select
        Next
    End Sub

#End Region


#Region "DocEsseci"

    ''' <summary>
    ''' Records in one file are tagged by their first two characters: "01" starts a document header
    ''' and "02" is an item line for the most recent accepted header; other tags are ignored. The
    ''' unit-of-measure reader stays open for the whole file because every line resolves its own
    ''' unit.
    ''' </summary>
    Private Sub ReadDocEsseci(ByVal FullFileName As String)
        Dim sLine As String = Nothing
        Dim CurrDataRowTestata As DataRow = Nothing
        Dim CurrDataRowRiga As DataRow = Nothing

        Using DBUM As New Anag.UnitaMisura(_DBParams)
            Using StreamReaderExp As New IO.StreamReader(FullFileName)
                Do
                    sLine = StreamReaderExp.ReadLine()
                    If Not Nothing Is sLine Then
                        If Not String.IsNullOrEmpty(sLine) Then
                            Select Case sLine.Substring(0, 2)
                                Case "01"   'Dati Testata
                                    ' Only headers with "F" at position 93, in either case, are
                                    ' accepted. Any other 01 record clears the current header, so
                                    ' its 02 lines are dropped by the check on CurrDataRowTestata.
                                    If sLine.Substring(93, 1).ToUpper.Equals("F") Then
                                        Dim DocNumero As String = sLine.Substring(7, 6)
                                        ' The number is 6 characters at 7 and the date is yyMMdd
                                        ' at 13. Repeated headers for the same document continue
                                        ' without a search, and new ones search existing rows just
                                        ' as in the first text reader.
                                        Dim DocData As Date = Date.ParseExact(sLine.Substring(13, 6), "yyMMdd", Globalization.CultureInfo.InvariantCulture)
                                        If Not CurrDataRowTestata Is Nothing AndAlso
                           CurrDataRowTestata.Item("Numero").ToString = DocNumero AndAlso
                           CDate(CurrDataRowTestata.Item("Data")) = DocData Then
                                            Continue Do
                                        End If

                                        If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                            CurrDataRowTestata = Nothing
                                            For i As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                                Dim CurrRow As System.Data.DataRow = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                                If CurrRow.Item("Numero").ToString = DocNumero AndAlso CDate(CurrRow.Item("Data")) = DocData Then
                                                    CurrDataRowTestata = _dsDocAcq.Tables("DocAcqTestata").Rows(i)
                                                    Exit For
                                                End If
                                                CurrRow = Nothing
                                            Next
                                        End If
                                        If CurrDataRowTestata Is Nothing Then

                                            CurrDataRowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                                            CurrDataRowTestata.Item("IDDocAcqTestata") = GetTemporaryID() : CurrDataRowTestata.Item("IDPV") = _IDPV : CurrDataRowTestata.Item("IDFornitore") = _IDFornitore
                                            CurrDataRowTestata.Item("CodIDMercato") = String.Empty
                                            CurrDataRowTestata.Item("CodStato") = CInt(DocAcqTestata_Stato.Inviato_al_Punto_Vendita).ToString("D")
                                            CurrDataRowTestata.Item("CodTipo") = CInt(DocAcqTestata_Tipo.DocumentoAcquisto).ToString("D")
                                            CurrDataRowTestata.Item("Numero") = DocNumero : CurrDataRowTestata.Item("Data") = DocData : CurrDataRowTestata.Item("DataMov") = DocData
                                            CurrDataRowTestata.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                            CurrDataRowTestata.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                            CurrDataRowTestata.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                            CurrDataRowTestata.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                            CurrDataRowTestata.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                            CurrDataRowTestata.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                                            CurrDataRowTestata.Item("SpeseTrasportoIVA") = 0D
                                            CurrDataRowTestata.Item("FLMultiForn") = False
                                            CurrDataRowTestata.Item("DataTrasmissione") = #1/1/1900#
                                            CurrDataRowTestata.Item("Nota") = String.Empty
                                            CurrDataRowTestata.Item("TimeStampCol") = Nothing

                                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(CurrDataRowTestata)
                                        End If
                                    Else
                                        CurrDataRowTestata = Nothing
                                    End If
                                Case "02"
                                    ' A 02 record before any accepted header, or after a rejected
                                    ' one, is ignored.
                                    If CurrDataRowTestata IsNot Nothing Then
                                        'Dati riga
                                        Dim CodArt As String = sLine.Substring(7, 15).Trim
                                        Dim CodEan As String = sLine.Substring(137, 13).Trim
                                        Dim Descrizione As String = sLine.Substring(22, 30).Trim

                                        ' The two-digit VAT rate is used as read, without the
                                        ' AliquoteIVA check used by the first text reader.
                                        Dim Iva As Decimal = Decimal.Parse(sLine.Substring(84, 2).Trim)
                                        ' Cost has three implied decimals in 9 characters:
                                        ' "000012500" gives 12.500.
                                        Dim Costo As Decimal = Decimal.Divide(Decimal.Parse(sLine.Substring(61, 9), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 1000)

                                        ' The 2-character unit code is upper-cased and "NR" is
                                        ' treated as "PZ". The resulting code is turned into a
                                        ' unit object through GetItemIDBySigla and GetItem.
                                        Dim UnMis As String = sLine.Substring(52, 2).ToUpper.Trim
                                        If UnMis.Equals("NR") Then UnMis = "PZ"
                                        Dim MyUnitaMisura As Sydadex.Anag.UnitaMisura.UnitaMisura = DBUM.GetItem(DBUM.GetItemIDBySigla(UnMis))
                                        ' The 4-character packaging count is passed to new
                                        ' articles as their carton count and, for packaging units,
                                        ' multiplies the cost below.
                                        Dim Imballo As Integer = Integer.Parse(sLine.Substring(79, 4))

                                        If eBarCode.IsUpcEanOK(CodEan) Then
                                            InitAnagArt(CodArt, New String() {CodEan}, 1)
                                            If _Articolo.ID = -1 Then CreaArticoloNonCensito(CodArt, New String() {CodEan}, Descrizione, Iva, Costo, Imballo, -1, 0D, Articolo_TipoVend.acquisto, -1)
                                        Else
                                            InitAnagArt(CodArt, New String() {}, 1)
                                            If _Articolo.ID = -1 Then CreaArticoloNonCensito(CodArt, New String() {}, Descrizione, Iva, Costo, Imballo, -1, 0D, Articolo_TipoVend.acquisto, -1)
                                        End If

                                        CurrDataRowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                                        CurrDataRowRiga.Item("IDDocAcqTestata") = CurrDataRowTestata.Item("IDDocAcqTestata")

                                        CurrDataRowRiga.Item("NumRiga") = GetNumRiga()
                                        ' A "6" at position 87 marks the line as free goods, with
                                        ' CodOmaggio 1; anything else gives 0.
                                        If sLine.Substring(87, 1).Trim.Equals("6") Then
                                            CurrDataRowRiga.Item("CodOmaggio") = 1S
                                        Else
                                            CurrDataRowRiga.Item("CodOmaggio") = 0S
                                        End If
                                        CurrDataRowRiga.Item("CodTipo") = CInt(DocAcqRiga_Tipo.RigaMerce).ToString("D")
                                        CurrDataRowRiga.Item("IDArt") = _Articolo.ID : CurrDataRowRiga.Item("IDFornitore") = _IDFornitore : CurrDataRowRiga.Item("IDDeposito") = -1
                                        CurrDataRowRiga.Item("CodArtForn") = CodArt
                                        ' Only a valid EAN becomes CodVendita. An invalid value is
                                        ' still read, but only CodArt is used for the article.
                                        If eBarCode.IsUpcEanOK(CodEan) Then
                                            CurrDataRowRiga.Item("CodVendita") = CodEan
                                        Else
                                            CurrDataRowRiga.Item("CodVendita") = String.Empty
                                        End If
                                        CurrDataRowRiga.Item("CodLetturaTerm") = String.Empty
                                        CurrDataRowRiga.Item("QtaConf") = _Articolo.QtaConf
                                        CurrDataRowRiga.Item("Descrizione") = Descrizione
                                        CurrDataRowRiga.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                        CurrDataRowRiga.Item("PezziCartone") = _ArticoloFornitore.PezziCartone

                                        CurrDataRowRiga.Item("AliquotaIVA") = Iva
                                        CurrDataRowRiga.Item("FLOrdinabile") = True
                                        CurrDataRowRiga.Item("CodTipoListino") = CInt(DocAcqRiga_TipoPrezzo.Acquisto_PuntoVendita).ToString("D")
                                        CurrDataRowRiga.Item("CostoAggVal") = 0D
                                        CurrDataRowRiga.Item("CostoAggPerc") = 0D
                                        CurrDataRowRiga.Item("ScontoVal") = 0D
                                        CurrDataRowRiga.Item("ScontoPerc") = String.Empty
                                        ' For a unit flagged as packaging, the unit cost is scaled
                                        ' to the whole package: 12.500 × 6 gives 75.000 for both
                                        ' Costo and CostoNettoSconti.
                                        If MyUnitaMisura.Imballo Then
                                            CurrDataRowRiga.Item("CostoNettoSconti") = Costo * Imballo
                                            CurrDataRowRiga.Item("Costo") = Costo * Imballo
                                        Else
                                            CurrDataRowRiga.Item("CostoNettoSconti") = Costo
                                            CurrDataRowRiga.Item("Costo") = Costo
                                        End If
                                        CurrDataRowRiga.Item("IDUnitaMisuraAcq") = MyUnitaMisura.ID

                                        ' The quantity field has two implied decimals, so
                                        ' "0000250" gives 2.50. For articles whose sale type is
                                        ' acquisto, that value is the quantity; for any other type
                                        ' the line counts 1 and the value goes to QtaMisura.
                                        If _Articolo.CodTipoVendArt = Articolo_TipoVend.acquisto Then
                                            CurrDataRowRiga.Item("Quantita") = Decimal.Divide(Decimal.Parse(sLine.Substring(54, 7), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 100)
                                            CurrDataRowRiga.Item("QtaMisura") = 0D
                                        Else
                                            CurrDataRowRiga.Item("Quantita") = 1
                                            CurrDataRowRiga.Item("QtaMisura") = Decimal.Divide(Decimal.Parse(sLine.Substring(54, 7), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture), 100)
                                        End If

                                        CurrDataRowRiga.Item("FLEsportato") = False
                                        CurrDataRowRiga.Item("Nota") = String.Empty : CurrDataRowRiga.Item("InfoExport") = String.Empty
                                        CurrDataRowRiga.Item("TimeStampCol") = Nothing

                                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(CurrDataRowRiga)
                                    End If
                            End Select
                        End If
                    End If
                Loop Until Nothing Is sLine
            End Using
        End Using
    End Sub

#End Region


End Class
