' Reads fixed-width purchase-document text files in four supplier layouts. Each file becomes
' header rows in DocAcqTestata and line rows in DocAcqRighe of the shared _dsDocAcq dataset. Each
' reader streams its file line by line and opens a header: on a type 1 record in ReadDocGrieco, or
' whenever document number or date change in the others. Every detail row is attached to the most
' recent header through that header's temporary ID. For each detail the item is looked up with
' InitAnagArt, and if _Articolo then has ID -1, CreaArticoloNonCensito is called before the row is
' filled from _Articolo, _ArticoloFornitore and the parsed fields. ReadDocIngromarket and
' ReadDocProdis apply one identical layout.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Partial Public Class ImportDocAcqForn
    Implements IDisposable

#Region " Declarations "

#End Region

#Region " New code "

    ''' <summary>
    ''' Carica i documenti acquisto da file testo prodotto da procedura Grieco Gestionale
    ''' </summary>
    ''' <param name="FullFileName">percorso completo del file da caricare</param>
    ''' <remarks></remarks>
    Private Sub ReadDocGrieco(ByVal FullFileName As String)
        Dim codArtForn, codArt, Descrizione, CodVendita As String
        Dim dCosto, dPezziCartone, dCostoNetto As Decimal
        Dim line As String
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        ' The Using block disposes the reader even though end of file leaves through Exit Sub. Any
        ' parsing exception propagates and leaves the rows already added in _dsDocAcq.
        Using sr As New StreamReader(FullFileName)
            While True
                line = sr.ReadLine()
                ' ReadLine returns Nothing only at end of file, which is the only normal exit from
                ' the endless loop.
                If line Is Nothing Then
                    Exit Sub
                End If
                If Not String.IsNullOrEmpty(line) Then
                    ' The first character selects the record: 1 opens a new header, 2 adds a line
                    ' to the latest header, and any other value is skipped. Offsets are zero-based
                    ' character positions, so a type 1 record needs at least 14 characters and a
                    ' type 2 record at least 134.
                    Select Case line.Substring(0, 1).ToUpper().Trim()
                        Case "1"
                            ' A type 1 record always creates a fresh header, even when its number
                            ' and date repeat an earlier one. GetTemporaryID supplies the key that
                            ' the following type 2 rows copy.
                            rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            rowTestata("IDDocAcqTestata") = GetTemporaryID()
                            rowTestata("IDPV") = _IDPV
                            rowTestata("IDFornitore") = _IDFornitore
                            rowTestata("CodIDMercato") = String.Empty
                            ' CodStato is stored as the enum's numeric text via format D, whereas
                            ' CodTipo receives the enum value itself.
                            rowTestata("CodStato") = DocAcqTestata_Stato.Aperto.ToString("D")
                            rowTestata("CodTipo") = DocAcqTestata_Tipo.Normale
                            rowTestata("Numero") = line.Substring(1, 7).Trim()
                            ' The yyMMdd date at column 8 is parsed with the invariant culture,
                            ' e.g. 240315 gives 15 March 2024. The same value fills both Data and
                            ' DataMov.
                            rowTestata("Data") = Date.ParseExact(line.Substring(8, 6).Trim(), "yyMMdd", CultureInfo.InvariantCulture)
                            rowTestata("DataMov") = Date.ParseExact(line.Substring(8, 6).Trim(), "yyMMdd", CultureInfo.InvariantCulture)
                            ' Header surcharges, discounts and transport costs are copied from the
                            ' _FornitorePV settings, not read from the file. Transport VAT starts
                            ' at zero.
                            rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            rowTestata("SpeseTrasportoIVA") = 0D
                            rowTestata("FLMultiForn") = False

                            ' DataTrasmissione gets the fixed date 1 January 1900 rather than
                            ' being left empty.
                            rowTestata("DataTrasmissione") = #1/1/1900#
                            rowTestata("Nota") = String.Empty
                            rowTestata("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                        Case "2"
                            'riga
                            codArtForn = line.Substring(121, 13).Trim()
                            ' A type 2 record must come after a type 1 record, because its row
                            ' copies IDDocAcqTestata from rowTestata. InitAnagArt is called with
                            ' the supplier code (columns 121–133) and the item code (columns
                            ' 1–13), and the code then reads _Articolo, so this call must precede
                            ' every use of _Articolo below.
                            codArt = line.Substring(1, 13).Trim()
                            InitAnagArt(codArtForn, New String() {codArt}, 1)
                            ' Amounts are digit fields with the sign in the column just before
                            ' them. Commas are stripped first so the parse does not depend on the
                            ' current culture's separators, and the result is scaled by 100:
                            ' '000000012345' gives 123.45, and a '-' in column 79 makes it
                            ' -123.45.
                            dCosto = Decimal.Parse(line.Substring(80, 12).Replace(",", String.Empty)) / 100
                            If line.Substring(79, 1) = "-" Then dCosto *= -1
                            ' The same rule applies to the 10-character field at 56 (sign at 55)
                            ' and, below, to the 12-character field at 67 (sign at 66).
                            dPezziCartone = Decimal.Parse(line.Substring(56, 10).Replace(",", String.Empty)) / 100
                            If line.Substring(55, 1) = "-" Then dPezziCartone *= -1
                            dCostoNetto = Decimal.Parse(line.Substring(67, 12).Replace(",", String.Empty)) / 100
                            If line.Substring(66, 1) = "-" Then dCostoNetto *= -1
                            Descrizione = line.Substring(14, 30).Trim()
                            ' These 14 untrimmed characters from column 92, with commas turned
                            ' into dots, serve as the discount text for the net cost and for
                            ' ScontoPerc. The row's own CodVendita column stays empty.
                            CodVendita = line.Substring(92, 14).Replace(",", ".")

                            ' An ID of -1 means no item matched. CreaArticoloNonCensito is then
                            ' given the default VAT rate _decAliquotaDefault and the parsed cost,
                            ' and the row below takes IDArt, QtaConf and the unit from _Articolo.
                            If _Articolo.ID = -1 Then
                                CreaArticoloNonCensito(codArtForn, New String() {codArt}, Descrizione, _decAliquotaDefault, dCosto, 1, -1, 0, Articolo_TipoVend.Peso, -1)
                            End If
                            rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                            ' The row is linked to whichever header was created last.
                            rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                            rowRiga("NumRiga") = GetNumRiga()
                            rowRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                            rowRiga("IDArt") = _Articolo.ID
                            rowRiga("IDFornitore") = _IDFornitore
                            rowRiga("IDDeposito") = -1
                            rowRiga("CodArtForn") = codArtForn
                            rowRiga("CodVendita") = String.Empty
                            rowRiga("CodLetturaTerm") = String.Empty
                            rowRiga("QtaConf") = _Articolo.QtaConf
                            rowRiga("Descrizione") = Descrizione
                            rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                            rowRiga("PezziCartone") = dPezziCartone
                            ' The two-character VAT rate at column 119 is taken as a whole number
                            ' without scaling, e.g. '22' gives 22.
                            rowRiga("AliquotaIVA") = Decimal.Parse(line.Substring(119, 2).Trim())
                            rowRiga("FLOrdinabile") = True
                            rowRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.ListinoNetto.ToString("D")
                            ' MathFunctions.ImportoNetto derives the net cost from the gross cost
                            ' and the discount text, with zero surcharges and the standard
                            ' formula.
                            rowRiga("CostoNettoSconti") = MathFunctions.ImportoNetto(dCosto, 0, 0, 0, CodVendita, String.Empty, 0, MathFunctions.TipoFormula.Standard)
                            rowRiga("CostoAggVal") = 0D
                            rowRiga("CostoAggPerc") = 0D
                            rowRiga("ScontoVal") = 0D
                            rowRiga("ScontoPerc") = CodVendita
                            rowRiga("Costo") = dCosto
                            ' This reader always uses purchase unit 1, while the other readers
                            ' take the unit from the record.
                            rowRiga("IDUnitaMisuraAcq") = 1
                            ' Quantita receives dCostoNetto, the signed amount from columns 67–78,
                            ' and QtaMisura stays zero.
                            rowRiga("Quantita") = dCostoNetto
                            rowRiga("QtaMisura") = 0D

                            rowRiga("FLEsportato") = False
                            rowRiga("Nota") = String.Empty
                            rowRiga("InfoExport") = String.Empty
                            rowRiga("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)
                    End Select
                End If
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Carica i documenti acquisto da file testo prodotto da procedura InGroup
    ''' </summary>
    ''' <param name="FullFileName">percorso completo del file da caricare</param>
    ''' <remarks></remarks>
    Private Sub ReadDocIngromarket(ByVal FullFileName As String)
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        Dim codArtForn As String
        Dim codArt As String
        Dim Numero As String
        Dim Data As Date
        Dim Descrizione As String
        Dim AliquotaIVA, Costo As Decimal
        Dim clsUM As Sydadex.Anag.UnitaMisura.UnitaMisura
        Dim strLine As String
        ' The unit-of-measure helper is opened with _DBParams and kept for the whole file so each
        ' record's unit code can be resolved. It and the reader are both disposed on exit,
        ' exceptions included.
        Using oUM As New Sydadex.Anag.UnitaMisura(_DBParams)
            Using sr As New StreamReader(FullFileName)
                While True
                    strLine = sr.ReadLine()
                    If strLine Is Nothing Then
                        Exit While
                    End If

                    ' Every non-empty line is a detail record that also carries its document
                    ' number and date; there is no separate header record. A record needs at least
                    ' 147 characters, since the barcode field ends there.
                    If Not String.IsNullOrEmpty(strLine) Then

                        ' The number is the untrimmed six characters at column 10. The date is
                        ' yyyyMMdd at column 2, e.g. '20240315' gives 15 March 2024.
                        Numero = strLine.Substring(10, 6)
                        Data = Date.ParseExact(strLine.Substring(2, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
                        ' A new header starts only when number or date differ from the last header
                        ' built, so records must be grouped by document. Records for documents A,
                        ' A, B, A produce three headers, with the last A kept separate from the
                        ' first.
                        If rowTestata Is Nothing OrElse rowTestata("Numero").ToString() <> Numero OrElse CDate(rowTestata("Data")) <> Data Then
                            rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            rowTestata("IDDocAcqTestata") = GetTemporaryID()
                            rowTestata("IDPV") = _IDPV
                            rowTestata("IDFornitore") = _IDFornitore
                            rowTestata("CodIDMercato") = String.Empty
                            rowTestata("CodStato") = DocAcqTestata_Stato.Aperto.ToString("D")
                            rowTestata("CodTipo") = DocAcqTestata_Tipo.Normale
                            rowTestata("Numero") = Numero
                            rowTestata("Data") = Data
                            rowTestata("DataMov") = Data
                            rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            rowTestata("SpeseTrasportoIVA") = 0D
                            rowTestata("FLMultiForn") = False

                            rowTestata("DataTrasmissione") = #1/1/1900#
                            rowTestata("Nota") = String.Empty
                            rowTestata("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                        End If

                        ' The 20-character code at column 127 is kept only if IsUpcEanOK accepts
                        ' it. Otherwise it is blanked, and both the lookup and the row's
                        ' CodVendita rely on the supplier code from column 24 alone.
                        codArt = strLine.Substring(127, 20).Trim()
                        If Not eBarCode.IsUpcEanOK(codArt) Then codArt = String.Empty
                        codArtForn = strLine.Substring(24, 20).Trim()
                        InitAnagArt(codArtForn, New String() {codArt}, 1)

                        ' The description keeps all 40 characters, including any trailing spaces.
                        Descrizione = strLine.Substring(44, 40)
                        ' VAT has two implied decimals: '2200' gives 22.
                        AliquotaIVA = Decimal.Parse(strLine.Substring(122, 4).Trim()) / 100
                        ' Cost has four implied decimals and is rounded to three: '0000000123456'
                        ' gives 12.3456, stored as 12.346. The parse uses the current culture.
                        Costo = Math.Round(Decimal.Parse(strLine.Substring(94, 13)) / 10000, 3)
                        ' The two-character unit code at column 84 is upper-cased and looked up by
                        ' sigla. When the item obtained has ID -1, unit 1 is used instead.
                        clsUM = oUM.GetItem(oUM.GetItemIDBySigla(strLine.Substring(84, 2).ToUpper().Trim()))
                        If clsUM.ID = -1 Then clsUM = oUM.GetItem(1) 'PEZZI
                        ' For an unknown item, CreaArticoloNonCensito receives this record's own
                        ' VAT rate and cost.
                        If _Articolo.ID = -1 Then
                            CreaArticoloNonCensito(codArtForn, New String() {codArt}, Descrizione, AliquotaIVA, Costo, 1, -1, 0, Articolo_TipoVend.Peso, -1)
                        End If

                        rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                        rowRiga("NumRiga") = GetNumRiga()
                        rowRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                        rowRiga("IDArt") = _Articolo.ID
                        rowRiga("IDFornitore") = _IDFornitore
                        rowRiga("IDDeposito") = -1
                        rowRiga("CodArtForn") = codArtForn
                        rowRiga("CodVendita") = codArt
                        rowRiga("CodLetturaTerm") = String.Empty
                        rowRiga("QtaConf") = _Articolo.QtaConf
                        rowRiga("Descrizione") = Descrizione
                        rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        ' PezziCartone is taken from _ArticoloFornitore, not from the file.
                        rowRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        rowRiga("AliquotaIVA") = AliquotaIVA
                        rowRiga("FLOrdinabile") = True
                        rowRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.ListinoNetto.ToString("D")
                        ' No discounts are read in this layout, so net cost and cost are the same
                        ' value and ScontoPerc is empty.
                        rowRiga("CostoNettoSconti") = Costo
                        rowRiga("CostoAggVal") = 0D
                        rowRiga("CostoAggPerc") = 0D
                        rowRiga("ScontoVal") = 0D
                        rowRiga("ScontoPerc") = String.Empty
                        rowRiga("Costo") = Costo
                        rowRiga("IDUnitaMisuraAcq") = clsUM.ID
                        ' The 8-character quantity at column 86 has three implied decimals
                        ' ('00001500' gives 1.5). It goes to Quantita for items sold by weight and
                        ' to QtaMisura otherwise, with the other column set to zero.
                        If _Articolo.CodTipoVendArt = Articolo_TipoVend.Peso Then
                            rowRiga("Quantita") = Decimal.Parse(strLine.Substring(86, 8).Trim()) / 1000
                            rowRiga("QtaMisura") = 0D
                        Else
                            rowRiga("Quantita") = 0D
                            rowRiga("QtaMisura") = Decimal.Parse(strLine.Substring(86, 8).Trim()) / 1000
                        End If
                        rowRiga("FLEsportato") = False
                        rowRiga("Nota") = String.Empty
                        rowRiga("InfoExport") = String.Empty
                        rowRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

                    End If
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Carica i documenti acquisto da file testo prodotto da procedura INFO PC PRODIS
    ''' </summary>
    ''' <param name="FullFileName">percorso completo del file da caricare</param>
    ''' <remarks></remarks>
    Private Sub ReadDocProdis(ByVal FullFileName As String)
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        Dim codArtForn As String
        Dim codArt As String
        Dim Numero As String
        Dim Data As Date
        Dim Descrizione As String
        Dim AliquotaIVA, Costo As Decimal
        Dim clsUM As Sydadex.Anag.UnitaMisura.UnitaMisura
        Dim strLine As String
        ' Field positions, header grouping and scaling match ReadDocIngromarket exactly, so a
        ' change to either layout has to be weighed against the other.
        Using oUM As New Sydadex.Anag.UnitaMisura(_DBParams)
            Using sr As New StreamReader(FullFileName)
                While True
                    strLine = sr.ReadLine()
                    If strLine Is Nothing Then
                        Exit While
                    End If

                    ' Every non-empty line is a detail record of at least 147 characters that also
                    ' carries its document number and date.
                    If Not String.IsNullOrEmpty(strLine) Then

                        Numero = strLine.Substring(10, 6)
                        Data = Date.ParseExact(strLine.Substring(2, 8), "yyyyMMdd", CultureInfo.InvariantCulture)
                        ' As in the other layouts, a header is created only when number or date
                        ' change from the previous record, so one document's records must be
                        ' consecutive.
                        If rowTestata Is Nothing OrElse rowTestata("Numero").ToString() <> Numero OrElse CDate(rowTestata("Data")) <> Data Then
                            rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                            rowTestata("IDDocAcqTestata") = GetTemporaryID()
                            rowTestata("IDPV") = _IDPV
                            rowTestata("IDFornitore") = _IDFornitore
                            rowTestata("CodIDMercato") = String.Empty
                            rowTestata("CodStato") = DocAcqTestata_Stato.Aperto.ToString("D")
                            rowTestata("CodTipo") = DocAcqTestata_Tipo.Normale
                            rowTestata("Numero") = Numero
                            rowTestata("Data") = Data
                            rowTestata("DataMov") = Data
                            rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            rowTestata("SpeseTrasportoIVA") = 0D
                            rowTestata("FLMultiForn") = False

                            rowTestata("DataTrasmissione") = #1/1/1900#
                            rowTestata("Nota") = String.Empty
                            rowTestata("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                        End If

                        codArt = strLine.Substring(127, 20).Trim()
                        ' A code that IsUpcEanOK rejects is blanked, leaving the supplier code at
                        ' column 24 as the only key.
                        If Not eBarCode.IsUpcEanOK(codArt) Then codArt = String.Empty
                        codArtForn = strLine.Substring(24, 20).Trim()
                        InitAnagArt(codArtForn, New String() {codArt}, 1)

                        Descrizione = strLine.Substring(44, 40)
                        ' VAT has two implied decimals ('2200' gives 22). Cost has four and is
                        ' rounded to three places ('0000000123456' gives 12.346).
                        AliquotaIVA = Decimal.Parse(strLine.Substring(122, 4).Trim()) / 100
                        Costo = Math.Round(Decimal.Parse(strLine.Substring(94, 13)) / 10000, 3)
                        clsUM = oUM.GetItem(oUM.GetItemIDBySigla(strLine.Substring(84, 2).ToUpper().Trim()))
                        ' An unknown two-character unit code falls back to unit 1.
                        If clsUM.ID = -1 Then clsUM = oUM.GetItem(1) 'PEZZI
                        If _Articolo.ID = -1 Then
                            CreaArticoloNonCensito(codArtForn, New String() {codArt}, Descrizione, AliquotaIVA, Costo, 1, -1, 0, Articolo_TipoVend.Peso, -1)
                        End If

                        rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                        rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                        rowRiga("NumRiga") = GetNumRiga()
                        rowRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                        rowRiga("IDArt") = _Articolo.ID
                        rowRiga("IDFornitore") = _IDFornitore
                        rowRiga("IDDeposito") = -1
                        rowRiga("CodArtForn") = codArtForn
                        rowRiga("CodVendita") = codArt
                        rowRiga("CodLetturaTerm") = String.Empty
                        rowRiga("QtaConf") = _Articolo.QtaConf
                        rowRiga("Descrizione") = Descrizione
                        rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        rowRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        rowRiga("AliquotaIVA") = AliquotaIVA
                        rowRiga("FLOrdinabile") = True
                        rowRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.ListinoNetto.ToString("D")
                        rowRiga("CostoNettoSconti") = Costo
                        rowRiga("CostoAggVal") = 0D
                        rowRiga("CostoAggPerc") = 0D
                        rowRiga("ScontoVal") = 0D
                        rowRiga("ScontoPerc") = String.Empty
                        rowRiga("Costo") = Costo
                        rowRiga("IDUnitaMisuraAcq") = clsUM.ID
                        ' The 8-character quantity at column 86 with three implied decimals goes
                        ' to Quantita for weight items, otherwise to QtaMisura.
                        If _Articolo.CodTipoVendArt = Articolo_TipoVend.Peso Then
                            rowRiga("Quantita") = Decimal.Parse(strLine.Substring(86, 8).Trim()) / 1000
                            rowRiga("QtaMisura") = 0D
                        Else
                            rowRiga("Quantita") = 0D
                            rowRiga("QtaMisura") = Decimal.Parse(strLine.Substring(86, 8).Trim()) / 1000
                        End If
                        rowRiga("FLEsportato") = False
                        rowRiga("Nota") = String.Empty
                        rowRiga("InfoExport") = String.Empty
                        rowRiga("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

                    End If
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Carica i documenti acquisto da file testo prodotto da procedura VISCIO BUISENESS SYSTEM
    ''' </summary>
    ''' <param name="FullFileName">percorso completo del file da caricare</param>
    ''' <remarks></remarks>
    Private Sub ReadDocViscio(ByVal FullFileName As String)
        Dim rowTestata As DataRow = Nothing
        Dim rowRiga As DataRow
        Dim codArtForn As String
        Dim codArt As String
        Dim Numero As String
        Dim Data As Date
        Dim Descrizione As String
        Dim AliquotaIVA, Costo As Decimal
        Dim clsUM As Sydadex.Anag.UnitaMisura.UnitaMisura
        ' The three discount fields of the current record are held here. The array is reused
        ' across records but fully overwritten each time.
        Dim arrSconti(2) As String
        Dim strSconti As String
        Dim strLine As String
        Using oUM As New Sydadex.Anag.UnitaMisura(_DBParams)
            Using sr As New StreamReader(FullFileName)
                While True
                    strLine = sr.ReadLine()
                    If strLine Is Nothing Then
                        Exit While
                    End If

                    If Not String.IsNullOrEmpty(strLine) Then

                        ' Records shorter than 180 characters are skipped without error.
                        If strLine.Length >= 180 Then
                            ' The number is the nine characters at column 11, trimmed. The date is
                            ' dd/MM/yyyy at column 0, e.g. '15/03/2024'. A new header opens only
                            ' when either value differs from the last header.
                            Numero = strLine.Substring(11, 9).Trim
                            Data = Date.ParseExact(strLine.Substring(0, 10), "dd/MM/yyyy", CultureInfo.InvariantCulture)
                            If rowTestata Is Nothing OrElse rowTestata("Numero").ToString() <> Numero OrElse CDate(rowTestata("Data")) <> Data Then
                                rowTestata = _dsDocAcq.Tables("DocAcqTestata").NewRow()
                                rowTestata("IDDocAcqTestata") = GetTemporaryID()
                                rowTestata("IDPV") = _IDPV
                                rowTestata("IDFornitore") = _IDFornitore
                                rowTestata("CodIDMercato") = String.Empty
                                rowTestata("CodStato") = DocAcqTestata_Stato.Aperto.ToString("D")
                                rowTestata("CodTipo") = DocAcqTestata_Tipo.Normale
                                rowTestata("Numero") = Numero
                                rowTestata("Data") = Data
                                rowTestata("DataMov") = Data
                                rowTestata("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                rowTestata("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                                rowTestata("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                rowTestata("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                rowTestata("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                rowTestata("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                                rowTestata("SpeseTrasportoIVA") = 0D
                                rowTestata("FLMultiForn") = False

                                rowTestata("DataTrasmissione") = #1/1/1900#
                                rowTestata("Nota") = String.Empty
                                rowTestata("TimeStampCol") = Nothing
                                _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rowTestata)
                            End If

                            ' Barcode and supplier code are both 21 characters, at columns 41 and
                            ' 20. An invalid barcode is blanked as in the other readers.
                            codArt = strLine.Substring(41, 21).Trim()
                            If Not eBarCode.IsUpcEanOK(codArt) Then codArt = String.Empty
                            codArtForn = strLine.Substring(20, 21).Trim()
                            InitAnagArt(codArtForn, New String() {codArt}, 1)

                            ' The description is the 34 characters at column 62, trimmed.
                            Descrizione = strLine.Substring(62, 34).Trim()
                            ' VAT is a two-digit whole number at column 183 and is not scaled.
                            AliquotaIVA = Decimal.Parse(strLine.Substring(183, 2))
                            ' Cost has three implied decimals: '00000000012345' gives 12.345.
                            Costo = Math.Round(Decimal.Parse(strLine.Substring(113, 14)) / 1000, 3)
                            ' The unit code here is three characters at column 96. An unknown code
                            ' falls back to unit 1.
                            clsUM = oUM.GetItem(oUM.GetItemIDBySigla(strLine.Substring(96, 3).ToUpper().Trim()))
                            If clsUM.ID = -1 Then clsUM = oUM.GetItem(1) 'PEZZI

                            'formatto gli sconti
                            strSconti = String.Empty
                            ' Each 14-character discount field loses its leading zeros and
                            ' surrounding spaces, so an all-zero or blank field becomes empty.
                            arrSconti(0) = strLine.Substring(127, 14).TrimStart("0"c).Trim
                            arrSconti(1) = strLine.Substring(141, 14).TrimStart("0"c).Trim
                            arrSconti(2) = strLine.Substring(155, 14).TrimStart("0"c).Trim
                            ' Non-empty discounts are joined with '+'. Fields '00000000000010',
                            ' '00000000000005' and '00000000000000' give '10+5', and three empty
                            ' fields leave the string empty.
                            For i As Integer = 0 To 2
                                If Not String.IsNullOrEmpty(arrSconti(i)) Then
                                    If Not String.IsNullOrEmpty(strSconti) Then strSconti += "+"
                                    strSconti += arrSconti(i)
                                End If
                            Next

                            If _Articolo.ID = -1 Then
                                CreaArticoloNonCensito(codArtForn, New String() {codArt}, Descrizione, AliquotaIVA, Costo, 1, -1, 0, Articolo_TipoVend.Peso, -1)
                            End If

                            rowRiga = _dsDocAcq.Tables("DocAcqRighe").NewRow()
                            rowRiga("IDDocAcqTestata") = rowTestata("IDDocAcqTestata")
                            rowRiga("NumRiga") = GetNumRiga()
                            rowRiga("CodTipo") = DocAcqRiga_Tipo.Articolo.ToString("D")
                            rowRiga("IDArt") = _Articolo.ID
                            rowRiga("IDFornitore") = _IDFornitore
                            rowRiga("IDDeposito") = -1
                            rowRiga("CodArtForn") = codArtForn
                            rowRiga("CodVendita") = codArt
                            rowRiga("CodLetturaTerm") = String.Empty
                            rowRiga("QtaConf") = _Articolo.QtaConf
                            rowRiga("Descrizione") = Descrizione
                            rowRiga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                            rowRiga("PezziCartone") = _ArticoloFornitore.PezziCartone
                            rowRiga("AliquotaIVA") = AliquotaIVA
                            rowRiga("FLOrdinabile") = True
                            rowRiga("CodTipoListino") = DocAcqRiga_TipoPrezzo.ListinoNetto.ToString("D")
                            ' MathFunctions.ImportoNetto computes the net cost from the cost and
                            ' the joined discount string, which is also stored as ScontoPerc.
                            rowRiga("CostoNettoSconti") = MathFunctions.ImportoNetto(Costo, 0, 0, 0, strSconti, String.Empty, 0, MathFunctions.TipoFormula.Standard)
                            rowRiga("CostoAggVal") = 0D
                            rowRiga("CostoAggPerc") = 0D
                            rowRiga("ScontoVal") = 0D
                            rowRiga("ScontoPerc") = strSconti
                            rowRiga("Costo") = Costo
                            rowRiga("IDUnitaMisuraAcq") = clsUM.ID
                            ' The quantity is the 14 characters at column 99, parsed with the
                            ' invariant culture so a dot is the decimal separator ('12.5' gives
                            ' 12.5). It goes to Quantita for weight items and to QtaMisura
                            ' otherwise.
                            If _Articolo.CodTipoVendArt = Articolo_TipoVend.Peso Then
                                rowRiga("Quantita") = Decimal.Parse(strLine.Substring(99, 14).Trim(), CultureInfo.InvariantCulture)
                                rowRiga("QtaMisura") = 0D
                            Else
                                rowRiga("Quantita") = 0D
                                rowRiga("QtaMisura") = Decimal.Parse(strLine.Substring(99, 14).Trim(), CultureInfo.InvariantCulture)
                            End If
                            rowRiga("FLEsportato") = False
                            rowRiga("Nota") = String.Empty
                            rowRiga("InfoExport") = String.Empty
                            rowRiga("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(rowRiga)

                        End If
                    End If
                End While
            End Using
        End Using
    End Sub

#End Region

End Class
