' Turns a supplier's purchase document file into rows of the shared _dsDocAcq data set. There is
' one reader per supplier layout: two fixed-width text layouts and one Excel sheet. Each reader
' walks its input in order and opens a new DocAcqTestata header row whenever the document number
' or date differs from the previous header, so a document's lines must be consecutive to fall
' under one header. Each detail line calls InitAnagArt, creates the article through
' CreaArticoloNonCensito when _Articolo.ID is -1, and then adds a DocAcqRighe row linked by the
' header's temporary ID and numbered by GetNumRiga. Header discounts, added costs and transport
' charges start from the _FornitorePV settings, and every new header starts in the daValidare
' state.
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.FornPuntiVendita
Imports Sydadex.Anag.Fornitori
Imports Sydadex.Base
Imports Sydadex.Anag
Imports Sydadex.Contabilita
Imports Sydadex.Doc
Imports Sydadex.DB.SqlServer
Imports Sydadex.Offerte
Imports Sydadex.Shared
Imports FatturaElettronica.FatturaElettronica11
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class ImportDocAcqForn : Implements IDisposable

    ''' <summary>
    ''' Reads the SDA fixed-width layout, where every non-empty line is a detail line that also
    ''' carries its document number and date, so there is no separate header record. Each line must
    ''' reach column 174, because the date is read at offset 168 and Substring throws
    ''' ArgumentOutOfRangeException on a shorter line, which stops the whole import.
    ''' </summary>
    Private Sub ReadDocSDA(ByVal FullFileName As String)

        ' Header row of the document being filled. It stays Nothing until the first line, then
        ' each line is compared against it to decide whether a new header is needed.
        Dim rogheIVA As DataRow = Nothing
        Dim rigaDoc As DataRow

        Dim pluFornitore As String
        Dim codArt As String
        Dim descrArt As String
        Dim IVA As Decimal
        Dim qta As Decimal
        Dim Costo As Decimal
        Dim numDoc As String
        Dim dataDoc As Date
        Dim siglaUMAcq As String
        Dim idUMAcq As Integer

        ' Unit-of-measure lookup shared by every line. It is disposed in the Finally block even
        ' when a parse error stops the import partway.
        Dim tUM As New UnitaMisura(_DBParams)

        Try
            Using sr As StreamReader = New StreamReader(FullFileName)
                Dim line As String = sr.ReadLine() ' prima riga
                While line IsNot Nothing
                    If Not String.IsNullOrEmpty(line) Then

                        ' Leading zeros are stripped, so "000123" becomes "123" and can match the
                        ' Numero stored on the header. An all-zero field becomes an empty string.
                        numDoc = line.Substring(162, 6).TrimStart("0"c).Trim
                        ' Six digits in year, month, day order parsed with the invariant culture.
                        ' A malformed or impossible date throws FormatException.
                        dataDoc = Date.ParseExact(line.Substring(168, 6), "yyMMdd", CultureInfo.InvariantCulture)

                        ' Only consecutive lines with the same number and date share a header. If
                        ' one document's lines are interleaved with another's, a second header
                        ' with the same number is created.
                        If rogheIVA Is Nothing OrElse
                        rogheIVA.Item("Numero").ToString <> numDoc OrElse
                        CDate(rogheIVA.Item("Data")) <> dataDoc Then
                            rogheIVA = _dsDocAcq.Tables("DocAcqTestata").NewRow
                            ' Detail rows copy this temporary ID into IDDocAcqTestata, which is
                            ' how they are linked to this header inside the data set.
                            rogheIVA.Item("IDDocAcqTestata") = GetTemporaryID()
                            rogheIVA.Item("IDPV") = _IDPV
                            rogheIVA.Item("IDFornitore") = _IDFornitore
                            rogheIVA.Item("CodIDMercato") = String.Empty
                            rogheIVA.Item("CodStato") = Enumerati.DocAcqTestata_Stato.daValidare.ToString("D")
                            rogheIVA.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Acquisto.ToString("D")
                            rogheIVA.Item("Numero") = numDoc
                            rogheIVA.Item("Data") = dataDoc
                            rogheIVA.Item("DataMov") = dataDoc
                            ' Header-level added cost, discount and transport values come from the
                            ' supplier and point-of-sale settings, not from the file.
                            rogheIVA.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            rogheIVA.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            rogheIVA.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            rogheIVA.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            rogheIVA.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            rogheIVA.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            rogheIVA.Item("SpeseTrasportoIVA") = 0D
                            rogheIVA.Item("FLMultiForn") = False
                            ' The layout has no transmission date, so a fixed default is stored.
                            rogheIVA.Item("DataTrasmissione") = New Date(1900, 1, 1)
                            rogheIVA.Item("Nota") = String.Empty
                            rogheIVA.Item("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rogheIVA)
                        End If

                        ' The supplier PLU is passed to InitAnagArt as the only alternative code,
                        ' with a pack quantity of 1. It is also stored as CodVendita on the row.
                        pluFornitore = line.Substring(1, 13).Trim
                        codArt = line.Substring(14, 6).Trim.TrimStart("0"c)
                        InitAnagArt(codArt, New String() {pluFornitore}, 1)
                        descrArt = line.Substring(20, 40).Trim

                        ' The VAT rate is a two-character integer percentage parsed with the
                        ' current culture, so "22" gives 22.
                        IVA = Decimal.Parse(line.Substring(154, 2).Trim)

                        ' For example, "00001250" gives 12.50. The same value fills both Costo and
                        ' CostoNettoSconti because this layout supplies no discount.
                        Costo = Math.Round(Decimal.Parse(line.Substring(118, 8)) / 100, 2) 'prezzo c/IVA diviso 100, arrotondato alla seconda cifra

                        siglaUMAcq = line.Substring(60, 2).ToUpper.Trim

                        ' An unknown unit abbreviation returns -1 and falls back to PZ. The row
                        ' gets -1 only if PZ is also not found.
                        idUMAcq = tUM.GetItemIDBySigla(siglaUMAcq)
                        If idUMAcq = -1 Then idUMAcq = tUM.GetItemIDBySigla("PZ")

                        tUM.GetItem(idUMAcq)

                        ' Quantity has two implied decimals, so "00000150" gives 1.5.
                        qta = Decimal.Parse(line.Substring(95, 8)) / 100
                        ' _Articolo is read after InitAnagArt, and an ID of -1 means no article
                        ' matched. In that case a new article is created from the file's
                        ' description, VAT and cost, with pack quantity 1 and atvKG as the sale
                        ' type.
                        If _Articolo.ID = -1 Then CreaArticoloNonCensito(codArt, New String() {pluFornitore}, descrArt, IVA, Costo, 1, -1, 0D, Enumerati.Articolo_TipoVend.atvKG, -1)
                        rigaDoc = _dsDocAcq.Tables("DocAcqRighe").NewRow
                        rigaDoc.Item("IDDocAcqTestata") = rogheIVA.Item("IDDocAcqTestata")
                        rigaDoc.Item("NumRiga") = GetNumRiga()
                        rigaDoc.Item("CodOmaggio") = 0S 'Not Omaggio
                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")
                        rigaDoc.Item("IDArt") = _Articolo.ID
                        rigaDoc.Item("IDFornitore") = _IDFornitore
                        rigaDoc.Item("IDDeposito") = -1 'TRUCCO PER FAR VEDERE TUTTE LE ROGHE PDV CON  SERVER = -1 (UNO IPOTETICO DEPOSITO)
                        rigaDoc.Item("CodArtForn") = codArt
                        rigaDoc.Item("CodVendita") = pluFornitore
                        rigaDoc.Item("CodLetturaTerm") = String.Empty
                        rigaDoc.Item("QtaConf") = _Articolo.QtaConf
                        rigaDoc.Item("Descrizione") = descrArt
                        rigaDoc.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        ' The carton count comes from _ArticoloFornitore, because the code reads
                        ' no carton field from the SDA line.
                        rigaDoc.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                        rigaDoc.Item("AliquotaIVA") = IVA
                        rigaDoc.Item("FLOrdinabile") = True
                        rigaDoc.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.Acquisto.ToString("D")
                        rigaDoc.Item("CostoNettoSconti") = Costo  'prezzo c/IVA diviso100
                        rigaDoc.Item("CostoAggVal") = 0D
                        rigaDoc.Item("CostoAggPerc") = 0D
                        rigaDoc.Item("ScontoVal") = 0D
                        rigaDoc.Item("ScontoPerc") = String.Empty
                        rigaDoc.Item("Costo") = Costo
                        rigaDoc.Item("IDUnitaMisuraAcq") = idUMAcq
                        ' Articles sold by weight take the quantity directly. For other articles
                        ' the row counts one unit and the measured quantity goes to QtaMisura. For
                        ' example, qta 2.35 gives Quantita 2.35 and QtaMisura 0 on a KG article,
                        ' and Quantita 1 and QtaMisura 2.35 on any other article.
                        If _Articolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.atvKG Then
                            rigaDoc.Item("Quantita") = qta
                            rigaDoc.Item("QtaMisura") = 0D
                        Else
                            rigaDoc.Item("Quantita") = 1D
                            rigaDoc.Item("QtaMisura") = qta
                        End If
                        rigaDoc.Item("FLEsportato") = False
                        rigaDoc.Item("Nota") = String.Empty
                        rigaDoc.Item("InfoExport") = String.Empty
                        rigaDoc.Item("TimeStampCol") = Nothing

                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rigaDoc)
                    End If

                    line = sr.ReadLine() 'Leggi la riga successiva
                End While
            End Using
        Finally
            tUM?.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reads the Oblerex fixed-width layout. Header (A), line (B) and transport (Y) records are
    ''' kept in file order, and records of other types are skipped.
    ''' </summary>
    Private Sub ReadDocOblerex(ByVal FullFileName As String)

        Dim codFornitore As String
        Dim bollaNum As String
        Dim bollaData As DateTime
        ' Current header. B and Y records attach to it, so any that appear before the first A
        ' record are dropped.
        Dim rigaHead As DataRow = Nothing
        Dim rigaDoc As DataRow
        Dim iva As Decimal
        Dim codOblerex As String
        Dim descrOblerex As String
        Dim qta As Decimal
        Dim przUnitSenzaIva As Decimal
        Dim qtaConf As Integer
        Dim idUMAcq As Integer

        Using tUM As New UnitaMisura(_DBParams)
            ' Every Oblerex line gets the PZ unit, resolved once before reading. The file's unit
            ' is not used.
            idUMAcq = tUM.GetItemIDBySigla("PZ")
        End Using

        Using sr As StreamReader = New StreamReader(FullFileName)

            Dim line As String = sr.ReadLine() ' prima riga
            While line IsNot Nothing
                If Not String.IsNullOrEmpty(line) Then

                    ' The record type is the first character. A blank first character trims to an
                    ' empty string and, like any unknown letter, matches no case and is skipped.
                    Select Case line.Substring(0, 1).ToUpper.Trim
                        Case "A"
                            ' The delivery-note number is seven digits at offset 1. Leading zeros
                            ' are stripped so it compares equal to the stored Numero.
                            bollaNum = line.Substring(1, 7).TrimStart("0"c).Trim
                            bollaData = Date.ParseExact(line.Substring(8, 6), "yyMMdd", CultureInfo.InvariantCulture) 'converte una data nel formato "AAMMGG"

                            'scorrere necessariamente!!! la riga A deve arrivare prima della riga B del oblerex
                            If rigaHead Is Nothing OrElse
                                rigaHead.Item("Numero").ToString <> bollaNum OrElse
                                CDate(rigaHead.Item("Data")) <> bollaData Then
                                rigaHead = _dsDocAcq.Tables("DocAcqTestata").NewRow
                                rigaHead.Item("IDDocAcqTestata") = GetTemporaryID()
                                rigaHead.Item("IDPV") = _IDPV
                                rigaHead.Item("IDFornitore") = _IDFornitore
                                rigaHead.Item("CodIDMercato") = String.Empty
                                rigaHead.Item("CodStato") = Enumerati.DocAcqTestata_Stato.daValidare.ToString("D")

                                ' The document type at offset 22 is checked only when a new header
                                ' is created. Any value other than B or F throws and ends the
                                ' import, and rows already added to the data set remain there.
                                Select Case line.Substring(22, 1).ToUpper.Trim()
                                    Case "B"
                                        rigaHead.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Bonifica.ToString("D")
                                    Case "F"
                                        rigaHead.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Acquisto.ToString("D")
                                    Case Else
                                        Throw New Exception("Import DOC Oblerex. Tipo Doc non gestito.")
                                End Select


                                rigaHead.Item("Numero") = bollaNum
                                rigaHead.Item("Data") = bollaData
                                rigaHead.Item("DataMov") = bollaData
                                rigaHead.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                rigaHead.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                rigaHead.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                rigaHead.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                rigaHead.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                rigaHead.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                                rigaHead.Item("SpeseTrasportoIVA") = 0D
                                rigaHead.Item("FLMultiForn") = False
                                rigaHead.Item("DataTrasmissione") = New Date(1900, 1, 1)  'data conv di Default per ora
                                rigaHead.Item("Nota") = String.Empty
                                rigaHead.Item("TimeStampCol") = Nothing
                                _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rigaHead)
                            End If

                        Case "B"
                            If rigaHead IsNot Nothing Then

                                ' The supplier code (13 characters at offset 23) becomes the
                                ' alternative code and CodVendita. The Oblerex code (15 characters
                                ' at offset 8, leading zeros stripped) becomes CodArtForn.
                                codFornitore = line.Substring(23, 13).Trim
                                codOblerex = line.Substring(8, 15).Trim.TrimStart("0"c)
                                ' Pack quantity is a five-digit integer, so "00012" gives 12. It
                                ' feeds InitAnagArt, a newly created article and PezziCartone.
                                qtaConf = Integer.Parse(line.Substring(47, 5))

                                InitAnagArt(codOblerex, New String() {codFornitore}, qtaConf)
                                descrOblerex = line.Substring(92, 25).Trim
                                ' VAT is four digits with two implied decimals, so "2200" gives
                                ' 22.
                                iva = Decimal.Parse(line.Substring(76, 4).Trim) / 100

                                ' Unit price without VAT is eleven digits with two implied
                                ' decimals, so "00000001999" gives 19.99. It fills both Costo and
                                ' CostoNettoSconti.
                                przUnitSenzaIva = Math.Round(Decimal.Parse(line.Substring(65, 11)) / 100, 2)
                                ' Quantity is eleven digits with two implied decimals. Here it
                                ' always goes to Quantita, whatever the article's sale type,
                                ' unlike the SDA and Excel readers.
                                qta = Decimal.Parse(line.Substring(54, 11)) / 100
                                If _Articolo.ID = -1 Then CreaArticoloNonCensito(codOblerex, New String() {codFornitore}, descrOblerex, iva, przUnitSenzaIva, qtaConf, -1, 0D, Enumerati.Articolo_TipoVend.atvKG, -1)

                                rigaDoc = _dsDocAcq.Tables("DocAcqRighe").NewRow
                                rigaDoc.Item("IDDocAcqTestata") = rigaHead.Item("IDDocAcqTestata")
                                rigaDoc.Item("NumRiga") = GetNumRiga()

                                ' The line type at offset 91 sets the free-goods flag and the base
                                ' row type: 1 is normal, 2 is free of charge, and 4 is variable.
                                ' Any other value throws and ends the import.
                                Select Case line.Substring(91, 1).ToUpper.Trim()
                                    Case "1"
                                        rigaDoc.Item("CodOmaggio") = 0S 'Not Omaggio
                                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")
                                    Case "2"
                                        rigaDoc.Item("CodOmaggio") = 1S 'Omaggio
                                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")
                                    Case "4"
                                        rigaDoc.Item("CodOmaggio") = 0S 'Not Omaggio
                                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Variabile.ToString("D")
                                    Case Else
                                        Throw New Exception("Import DOC Oblerex. Tipo Riga Doc non gestito.")
                                End Select
                                Select Case line.Substring(117, 1).ToUpper.Trim()
                                    Case String.Empty
                                    Case "S"
                                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.SpeseAggiuntive.ToString("D")
                                    Case "C"
                                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.CauzioneNoSconto.ToString("D")
                                    Case "I"
                                        iva = 22
                                        rigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.SpeseAggiuntive.ToString("D")
                                    Case Else
                                        Throw New Exception("Import DOC Oblerex. Tipo Distinta Base Doc non gestito.")
                                End Select
                                rigaDoc.Item("IDArt") = _Articolo.ID
                                rigaDoc.Item("IDFornitore") = _IDFornitore
                                rigaDoc.Item("IDDeposito") = -1 'TRUCCO PER FAR VEDERE TUTTE LE ROGHE PDV CON  SERVER = -1 (UNO IPOTETICO DEPOSITO)
                                rigaDoc.Item("CodArtForn") = codOblerex
                                rigaDoc.Item("CodVendita") = codFornitore
                                rigaDoc.Item("CodLetturaTerm") = String.Empty
                                rigaDoc.Item("QtaConf") = _Articolo.QtaConf
                                rigaDoc.Item("Descrizione") = descrOblerex
                                rigaDoc.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                                ' The carton count comes from the file's pack quantity, not from
                                ' _ArticoloFornitore as in the other readers.
                                rigaDoc.Item("PezziCartone") = qtaConf
                                rigaDoc.Item("AliquotaIVA") = iva
                                rigaDoc.Item("FLOrdinabile") = True

                                rigaDoc.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.Acquisto.ToString("D")
                                rigaDoc.Item("CostoNettoSconti") = przUnitSenzaIva
                                rigaDoc.Item("CostoAggVal") = 0D
                                rigaDoc.Item("CostoAggPerc") = 0D
                                rigaDoc.Item("ScontoVal") = 0D
                                rigaDoc.Item("ScontoPerc") = String.Empty
                                rigaDoc.Item("Costo") = przUnitSenzaIva
                                ' This is the PZ unit ID resolved once before the loop, the same
                                ' for every line.
                                rigaDoc.Item("IDUnitaMisuraAcq") = idUMAcq
                                rigaDoc.Item("Quantita") = qta
                                rigaDoc.Item("QtaMisura") = 0D
                                rigaDoc.Item("FLEsportato") = False
                                rigaDoc.Item("Nota") = String.Empty
                                rigaDoc.Item("InfoExport") = String.Empty
                                rigaDoc.Item("TimeStampCol") = Nothing

                                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rigaDoc)
                            End If
                        Case "Y"
                            'spese di trasporto
                            If rigaHead IsNot Nothing Then
                                ' The transport charge replaces the supplier default set on the
                                ' header. It has twelve digits with two implied decimals, so
                                ' "000000001500" gives 15. If a header has several Y records, the
                                ' last one read wins.
                                rigaHead.Item("SpeseTrasportoVal") = Decimal.Parse(line.Substring(8, 12)) / 100
                            End If

                    End Select
                End If


                line = sr.ReadLine() 'Leggi la riga successiva del file
            End While
        End Using


    End Sub

    ''' <summary>
    ''' Reads an Excel sheet where each data row is a document line carrying its document number in
    ''' F2 and date in F3. Only the first table listed by LoadExcelFileInfo is read. Unlike the text
    ''' readers, this one also adds the supplier-article link when none exists and takes discounts
    ''' from the sheet.
    ''' </summary>
    Private Sub ReadDocDolceCapanna(ByVal FullFileName As String)

        Dim myExcel As New ExcelFiles(FullFileName, False)
        Dim dtExcel As DataTable
        Dim rowDtExcel As DataRow
        Dim xmlFile As DataTable

        Dim myRowDscDoc As DataRow = Nothing
        Dim myRowDscDoctor As DataRow

        Dim NumDoc As String
        Dim DataDoc As Date
        Dim newData As Date

        Dim TCod As String
        Dim TDsc As String
        Dim Iva As Decimal
        Dim RetCost As Decimal
        Dim CostoNetto As Decimal
        Dim ScontoPerc As Decimal
        Dim Qta As Decimal
        Dim Um As String

        ' Numeric cells are parsed with the Italian culture, so a comma is the decimal separator
        ' and "12,50" parses as 12.5.
        Dim itCulture As New CultureInfo("it-IT")

        xmlFile = myExcel.LoadExcelFileInfo()

        ' Rows(0) throws IndexOutOfRangeException when LoadExcelFileInfo returns no table rows.
        dtExcel = myExcel.LoadExcelFileContent(xmlFile.Rows(0).Item("TABLE_NAME").ToString.Trim)

        Using tUM As New UnitaMisura(_DBParams)

            ' Row 0 is skipped. With one row or none, the loop does nothing and no header is
            ' created.
            For i As Integer = 1 To dtExcel.Rows.Count - 1  'prima riga descrizione

                rowDtExcel = dtExcel.Rows(i)

                ' numero documento e data documento

                NumDoc = rowDtExcel.Item("F2").ToString.Trim

                ' The cell text must be a two-digit day, two-digit month and four-digit year
                ' separated by dashes. Any other shape throws FormatException.
                DataDoc = Date.ParseExact(rowDtExcel.Item("F3").ToString.Trim, "dd-MM-yyyy", CultureInfo.InvariantCulture)

                newData = DataDoc

                ' This uses the same grouping rule as the text layouts: consecutive rows with
                ' equal number and date share one header.
                If myRowDscDoc Is Nothing OrElse
                myRowDscDoc.Item("Numero").ToString <> NumDoc OrElse
                CDate(myRowDscDoc.Item("Data")) <> newData Then

                    myRowDscDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow
                    myRowDscDoc.Item("IDDocAcqTestata") = GetTemporaryID()
                    myRowDscDoc.Item("IDPV") = _IDPV
                    myRowDscDoc.Item("IDFornitore") = _IDFornitore
                    myRowDscDoc.Item("CodIDMercato") = String.Empty
                    myRowDscDoc.Item("CodStato") = Enumerati.DocAcqTestata_Stato.daValidare.ToString("D")
                    myRowDscDoc.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Acquisto.ToString("D")
                    myRowDscDoc.Item("Numero") = NumDoc
                    myRowDscDoc.Item("Data") = newData
                    myRowDscDoc.Item("DataMov") = newData
                    myRowDscDoc.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                    myRowDscDoc.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                    myRowDscDoc.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                    myRowDscDoc.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                    myRowDscDoc.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                    myRowDscDoc.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                    myRowDscDoc.Item("SpeseTrasportoIVA") = 0D
                    myRowDscDoc.Item("FLMultiForn") = False
                    myRowDscDoc.Item("DataTrasmissione") = New Date(1900, 1, 1)  'data conv di Default per ora
                    myRowDscDoc.Item("Nota") = String.Empty
                    myRowDscDoc.Item("TimeStampCol") = Nothing

                    _dsDocAcq.Tables("DocAcqTestata").Rows.Add(myRowDscDoc)

                End If

                TCod = rowDtExcel.Item("F10").ToString.Trim 'ean pluForn
                ' Only the EAN/PLU from F10 is passed, with Nothing as the article code, so the
                ' lookup has just the alternative code to work with.
                InitAnagArt(Nothing, New String() {TCod}, 1)

                TDsc = rowDtExcel.Item("F11").ToString.Trim 'descr. articolo

                Iva = Decimal.Parse(rowDtExcel.Item("F19").ToString.Trim, itCulture)  'IVA

                RetCost = Decimal.Parse(rowDtExcel.Item("F16").ToString.Trim, itCulture) 'prezzo al ritiro pieno

                ' An empty discount cell leaves the net cost equal to the full price and
                ' ScontoPerc at zero.
                If String.IsNullOrEmpty(rowDtExcel.Item("F17").ToString.Trim) Then 'sconto su prezzo
                    ScontoPerc = 0
                    CostoNetto = RetCost
                Else
                    ScontoPerc = Decimal.Parse(rowDtExcel.Item("F17").ToString.Trim, itCulture)
                    ' The discount is passed as an invariant-culture text, so 10 becomes "10.00",
                    ' together with the full price, zero added costs, 3 and the Standard formula.
                    ' The result becomes CostoNettoSconti.
                    CostoNetto = MathFunctions.ImportoNetto(RetCost, 0D, 0D, 0D, ScontoPerc.ToString("##0.00", CultureInfo.InvariantCulture), String.Empty, 3, MathFunctions.TipoFormula.Standard)
                End If

                Um = rowDtExcel.Item("F12").ToString.ToUpper.Trim

                ' An unknown unit falls back to PZ, as in the SDA reader.
                Dim IDUMAcq As Integer = tUM.GetItemIDBySigla(Um)
                If IDUMAcq = -1 Then IDUMAcq = tUM.GetItemIDBySigla("PZ")

                tUM.GetItem(IDUMAcq)

                Qta = Decimal.Parse(rowDtExcel.Item("F15").ToString.Trim, itCulture)

                'gestione e codifica dell'articolo

                If _Articolo.ID = -1 Then CreaArticoloNonCensito(Nothing, New String() {TCod}, TDsc, Iva, CostoNetto, 1, -1, 0D, Enumerati.Articolo_TipoVend.atvKG, -1)

                ' SetDefault runs before each lookup. Then the latest link for this point of sale,
                ' supplier and article is searched.
                _ArticoloFornitore.SetDefault()
                _ArticoloFornitore.ID = _ArticoliFornitore.GetLastItemID(_IDPV, _Fornitore.ID, _Articolo.ID)

                ' When no link is found, one is added with the article's own code as the supplier
                ' code and the carton count parsed from F13 as an integer. Otherwise the stored
                ' link is loaded. Either way, its CodArtForn and PezziCartone go on the row.
                If _ArticoloFornitore.ID = -1 Then
                    _ArticoloFornitore.IDFornitore = _Fornitore.ID
                    _ArticoloFornitore.IDArt = _Articolo.ID
                    _ArticoloFornitore.CodArtForn = _Articolo.Codice
                    _ArticoloFornitore.PezziCartone = Integer.Parse(rowDtExcel.Item("F13").ToString.Trim, itCulture)
                    _ArticoliFornitore.AddItem(_ArticoloFornitore)
                Else
                    _ArticoloFornitore = _ArticoliFornitore.GetItem(_ArticoloFornitore.ID)
                End If

                myRowDscDoctor = _dsDocAcq.Tables("DocAcqRighe").NewRow
                myRowDscDoctor.Item("IDDocAcqTestata") = myRowDscDoc.Item("IDDocAcqTestata")
                myRowDscDoctor.Item("NumRiga") = GetNumRiga()
                myRowDscDoctor.Item("CodOmaggio") = 0S 'Not Omaggio
                myRowDscDoctor.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Normale.ToString("D")

                myRowDscDoctor.Item("IDArt") = _Articolo.ID
                myRowDscDoctor.Item("IDFornitore") = _IDFornitore
                myRowDscDoctor.Item("IDDeposito") = -1 'TRUCCO PER FAR VEDERE TUTTE LE ROGHE PDV CON  SERVER = -1 (UNO IPOTETICO DEPOSITO)
                myRowDscDoctor.Item("CodArtForn") = _ArticoloFornitore.CodArtForn
                myRowDscDoctor.Item("CodVendita") = TCod
                myRowDscDoctor.Item("CodLetturaTerm") = String.Empty
                myRowDscDoctor.Item("QtaConf") = _Articolo.QtaConf
                myRowDscDoctor.Item("Descrizione") = TDsc
                myRowDscDoctor.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf 'UMConf
                myRowDscDoctor.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                myRowDscDoctor.Item("AliquotaIVA") = Iva
                myRowDscDoctor.Item("FLOrdinabile") = True

                myRowDscDoctor.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.Acquisto.ToString("D")
                ' CostoNettoSconti holds the discounted cost while Costo keeps the full price from
                ' F16. For example, a price of 10 with a discount of 20 gives Costo 10, ScontoPerc
                ' "20.00" and the ImportoNetto result as the net cost.
                myRowDscDoctor.Item("CostoNettoSconti") = CostoNetto
                myRowDscDoctor.Item("CostoAggVal") = 0D
                myRowDscDoctor.Item("CostoAggPerc") = 0D
                myRowDscDoctor.Item("ScontoVal") = 0D
                ' A zero discount is stored as an empty string, as in the text readers. Otherwise
                ' it is stored as two-decimal invariant text.
                If ScontoPerc = 0 Then
                    myRowDscDoctor.Item("ScontoPerc") = String.Empty
                Else
                    myRowDscDoctor.Item("ScontoPerc") = ScontoPerc.ToString("##0.00", CultureInfo.InvariantCulture)
                End If
                myRowDscDoctor.Item("Costo") = RetCost

                myRowDscDoctor.Item("IDUnitaMisuraAcq") = IDUMAcq

                ' Weight-sold articles take the quantity from F15 in Quantita. Others get Quantita
                ' 1 with the quantity in QtaMisura.
                If _Articolo.CodTipoVendArt = Enumerati.Articolo_TipoVend.atvKG Then
                    myRowDscDoctor.Item("Quantita") = Qta
                    myRowDscDoctor.Item("QtaMisura") = 0D
                Else
                    myRowDscDoctor.Item("Quantita") = 1D
                    myRowDscDoctor.Item("QtaMisura") = Qta
                End If

                myRowDscDoctor.Item("FLEsportato") = False
                myRowDscDoctor.Item("Nota") = String.Empty
                myRowDscDoctor.Item("InfoExport") = String.Empty
                myRowDscDoctor.Item("TimeStampCol") = Nothing

                _dsDocAcq.Tables("DocAcqRighe").Rows.Add(myRowDscDoctor)
            Next
        End Using

    End Sub

End Class
