' Turns three supplier text-file formats into purchase documents: header rows in the DocAcqTestata
' table and detail rows in the DocAcqRighe table of _dsDocAcq. The formats are fixed-width with
' barcode slots, fixed-width with lines tagged "FE", and pipe-delimited. Each reader works the
' same way. It parses a line, starts a new header when the document number or date changes, and
' looks up the article with InitAnagArt. If none is found, CreaArticoloNonCensito creates it. The
' detail row then takes its values from _Articolo and _ArticoloFornitore. All readers share class
' state: _dsDocAcq, _IDPV, _IDFornitore, _FornitorePV, GetTemporaryID and GetNumRiga.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.XPath
Imports Sydadex.Anag
Imports Sydadex.Anag.FornPuntiVendita
Imports Sydadex.Base
Imports Sydadex.Doc.Base
Imports Sydadex.DB.SQLite
Imports Sydadex.Base.Enumerati
Imports System.Globalization
Imports Sydadex.Shared

Partial Public Class ImportDocAcqForn
    Implements IDisposable

    ''' <summary>
    ''' Importa Documenti da Gottardo
    ''' </summary>
    Private Sub ReadDocGottardo(ByVal FullFileName As String)

        ' Reads a fixed-width file in which every non-empty line is one detail row and also
        ' carries its document number and date. The offsets are fixed, so a line shorter than the
        ' last field read makes Substring throw.
        Dim fxt As Integer

        Dim strLine As String
        Dim Numero As String
        Dim Data As Date
        Dim CodArtForn As String
        Dim Descrizione As String
        Dim PrezzoLordoScontiAcq As Decimal
        Dim CostoNettoSconti As Decimal
        Dim CodVendita As String
        Dim CodVendita_ar As String()
        Dim VUMCartacea As String
        Dim IDVUMArt As Integer
        Dim pzconf As Decimal
        ' Starts as Nothing so that the first data line always creates a header. After that it
        ' holds the header of the most recent line.
        Dim rigaDoc As DataRow = Nothing
        Dim newriga As DataRow
        Dim qtald As Decimal

        Dim IDUMacq As Integer


        ' Two lookups are kept open for the whole file: one for the unit printed on the article
        ' and one for the purchase unit. Both are disposed when reading ends or when a parse error
        ' escapes.
        Using UMart = New Anag.UnitaMisura(_DBParams)

            Using UMacq = New Anag.UnitaMisura(_DBParams)

                Using fr As New StreamReader(FullFileName)

                    Do

                        strLine = fr.ReadLine

                        ' ReadLine returns Nothing only at end of file. Blank lines are skipped by
                        ' the next test rather than ending the loop.
                        If strLine Is Nothing Then
                            Exit Do
                        End If

                        If Not String.IsNullOrEmpty(strLine) Then

                            ' Leading zeros are stripped so the number compares as text, e.g.
                            ' "00000012345" gives "12345".
                            Numero = strLine.Substring(20, 11).Trim.TrimStart("0"c)
                            Data = Date.ParseExact(strLine.Substring(31, 8).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)

                            ' Lines are grouped only while they are consecutive. If number 12345
                            ' dated 20240105 appears, then another document, then 12345 again, two
                            ' separate headers are created for it.
                            If rigaDoc Is Nothing OrElse Not rigaDoc("Numero").ToString = Numero OrElse Not CDate(rigaDoc("Data")) = Data Then

                                rigaDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow

                                ' This temporary ID is the only link between the header and its
                                ' detail rows, which copy it into their own IDDocAcqTestata.
                                rigaDoc("IDDocAcqTestata") = GetTemporaryID()
                                rigaDoc("IDPV") = _IDPV
                                rigaDoc("IDFornitore") = _IDFornitore
                                rigaDoc("CodIDMercato") = String.Empty
                                ' Status and type are stored as the numeric text of the enum
                                ' values because ToString("D") is used, so 2 becomes "2".
                                rigaDoc("CodStato") = CType(999, DocAcqTestata_Stato).ToString("D")
                                rigaDoc("CodTipo") = CType(2, DocAcqTestata_Tipo).ToString("D")
                                rigaDoc("Numero") = Numero
                                rigaDoc("Data") = Data
                                rigaDoc("DataMov") = Data
                                ' Cost add-ons, discounts and transport charges on the header
                                ' start from the supplier's defaults for this point of sale.
                                rigaDoc("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                                rigaDoc("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal

                                rigaDoc("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                                rigaDoc("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                                rigaDoc("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                                rigaDoc("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                                rigaDoc("SpeseTrasportoIVA") = 0D
                                rigaDoc("FLMultiForn") = False
                                rigaDoc("DataTrasmissione") = #1/1/1900#
                                rigaDoc("Nota") = String.Empty

                                rigaDoc("TimeStampCol") = Nothing

                                ' The header is added before any of its detail rows, so a later
                                ' row can always copy its ID.
                                _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rigaDoc)

                            End If

                            CodArtForn = strLine.Substring(53, 6).Trim
                            Descrizione = strLine.Substring(59, 30).Trim

                            ' A single Replace pass only halves a run of spaces, so the loop
                            ' repeats until no double space is left. For example, "A    B" becomes
                            ' "A  B" and then "A B".
                            Do While Descrizione.IndexOf(Space(2)) <> -1
                                Descrizione = Descrizione.Replace(Space(2), Space(1))
                            Loop

                            'formato accorpato della confezione
                            pzconf = Decimal.Parse(strLine.Substring(111, 3).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                            'quantita' ordinata
                            qtald = (Decimal.Parse(strLine.Substring(131, 8), NumberStyles.Any) / 100)

                            ' The field holds thousandths: "00012345" gives 12.345.
                            CostoNettoSconti = Decimal.Parse(strLine.Substring(114, 8).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 1000

                            ' The unit of the article is read from columns 93-94. When blank it
                            ' defaults to "PZ", and an unknown abbreviation (lookup -1) also falls
                            ' back to "PZ".
                            VUMCartacea = strLine.Substring(93, 2).ToUpper.Trim

                            If String.IsNullOrEmpty(VUMCartacea) Then VUMCartacea = "PZ"

                            IDVUMArt = UMart.GetItemIDBySigla(VUMCartacea)

                            If IDVUMArt = -1 Then
                                IDVUMArt = UMart.GetItemIDBySigla("PZ")
                            End If

                            ' The field holds hundredths: "00001250" gives 12.5.
                            PrezzoLordoScontiAcq = (Decimal.Parse(strLine.Substring(95, 8), NumberStyles.Any) / 100)

                            'unita' di misura quantitaordinta
                            IDUMacq = UMacq.GetItemIDBySigla(strLine.Substring(91, 2).ToUpper.Trim)

                            ' The purchase unit comes from columns 91-92 and uses the same "PZ"
                            ' fallback when the abbreviation is not found.
                            If IDUMacq = -1 Then
                                IDUMacq = UMacq.GetItemIDBySigla("PZ")
                            End If

                            Dim vum = UMacq.GetItem(IDUMacq)

                            ' Starts at zero length, so GetUpperBound(0) is -1. The first ReDim
                            ' Preserve then makes room for exactly one code.
                            CodVendita_ar = New String() {}
                            ' The fourteen 13-character barcode slots start at offset 139, right
                            ' after the quantity, and the last ends at offset 321, so any line
                            ' shorter than 321 characters makes Substring throw.
                            For fxt = 0 To 13
                                CodVendita = strLine.Substring(139 + (fxt * 13), 13).Trim.TrimStart("0"c)

                                ' The two padding steps run in this order, so a code gains at most
                                ' one zero: 11 digits become 12, and 10 digits become 11. For
                                ' example, "0012345678901" trims to "12345678901" and is stored as
                                ' "012345678901".
                                If CodVendita.Length.Equals(11) Then CodVendita = "0" & CodVendita


                                If CodVendita.Length.Equals(10) Then CodVendita = "0" & CodVendita

                                ' Blank or all-zero slots trim to empty and are skipped, so the
                                ' array holds only the codes actually present, in slot order.
                                If Not String.IsNullOrEmpty(CodVendita) Then

                                    ReDim Preserve CodVendita_ar(CodVendita_ar.GetUpperBound(0) + 1)
                                    CodVendita_ar(CodVendita_ar.GetUpperBound(0)) = CodVendita

                                End If

                            Next

                            ' All non-empty barcodes are passed for the article lookup, not just
                            ' the first.
                            InitAnagArt(CodArtForn, CodVendita_ar, 1)

                            ' The code treats an ID of -1 as "no article found". The row built
                            ' below reads _Articolo.ID again, so it relies on
                            ' CreaArticoloNonCensito leaving _Articolo describing the new article.
                            If _Articolo.ID = -1 Then

                                CreaArticoloNonCensito( _
                                    CodArtForn, _
                                    CodVendita_ar, _
                                    Descrizione, _
                                    pzconf, _
                                    CostoNettoSconti, _
                                    1, _
                                    IDVUMArt, _
                                    PrezzoLordoScontiAcq, _
                                    Articolo_TipoVend.NonaMisura, _
                                    -1)
                            End If

                            newriga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                            newriga("IDDocAcqTestata") = rigaDoc("IDDocAcqTestata")
                            ' GetNumRiga supplies the line number, so rows are numbered in the
                            ' order the file lists them.
                            newriga("NumRiga") = GetNumRiga()
                            newriga("CodTipo") = CType(1, DocAcqRiga_Tipo).ToString("D")
                            newriga("IDArt") = _Articolo.ID
                            newriga("IDFornitore") = _IDFornitore
                            newriga("IDDeposito") = -1
                            newriga("CodArtForn") = CodArtForn
                            ' Only the first barcode found is stored on the row. When no slot held
                            ' a code, the field is set to an empty string rather than left unset.
                            If CodVendita_ar.Length > 0 Then newriga("CodVendita") = CodVendita_ar(0) Else newriga("CodVendita") = String.Empty

                            newriga("CodLetturaTerm") = String.Empty
                            ' Pack quantity, sale unit and pieces per carton come from the article
                            ' records loaded by InitAnagArt or CreaArticoloNonCensito, not from
                            ' the file.
                            newriga("QtaConf") = _Articolo.QtaConf

                            newriga("Descrizione") = Descrizione
                            newriga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                            newriga("PezziCartone") = _ArticoloFornitore.PezziCartone
                            newriga("AliquotaIVA") = pzconf
                            newriga("FLOrdinabile") = True
                            newriga("CodTipoListino") = CType(3, DocAcqRiga_TipoPrezzo).ToString("D")
                            newriga("CostoAggVal") = 0D
                            newriga("CostoAggPerc") = 0D
                            newriga("ScontoVal") = 0D
                            newriga("ScontoPerc") = String.Empty
                            newriga("CostoNettoSconti") = CostoNettoSconti
                            newriga("Costo") = CostoNettoSconti
                            newriga("IDUnitaMisuraAcq") = IDUMacq

                            ' For an article not sold by measure the quantity is truncated and
                            ' QtaMisura is 0. Otherwise one unit is recorded, and the file's
                            ' quantity goes into QtaMisura. For example, 2.75 becomes Quantita 2,
                            ' or Quantita 1 with QtaMisura 2.75.
                            If _Articolo.CodTipoVendArt = Articolo_TipoVend.NonaMisura Then
                                newriga("Quantita") = Math.Truncate(qtald)
                                newriga("QtaMisura") = 0D
                            Else
                                newriga("Quantita") = 1
                                newriga("QtaMisura") = qtald
                            End If

                            newriga("CodOmaggio") = 0
                            newriga("FLEsportato") = False
                            newriga("Nota") = String.Empty
                            newriga("InfoExport") = String.Empty
                            newriga("TimeStampCol") = Nothing

                            ' The row is appended to the in-memory table only. Nothing here writes
                            ' to the database.
                            _dsDocAcq.Tables("DocAcqRighe").Rows.Add(newriga)

                        End If

                    Loop

                End Using

            End Using

        End Using

        Exit Sub

    End Sub

    ''' <summary>
    ''' Importa Documenti da Pratesi
    ''' </summary>
    Private Sub ReadDocPratesi(ByVal FullFileName As String)

        ' Reads a fixed-width file where only lines starting with "FE" are used. Every such line
        ' can open a header, but only lines with "D" at offset 24 add a detail row.
        Dim fxt As Integer

        Dim strLine As String
        Dim Numero As String
        Dim Data As Date
        Dim CodArtForn As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim PrezzoLordoScontiAcq As Decimal
        Dim CostoNettoSconti As Decimal
        Dim CodVendita As String
        Dim Quantita As Decimal
        Dim ScontoPerc_Str As String

        ' Holds the five discount fields of the current detail line. They are overwritten on every
        ' line, so nothing carries over between rows.
        Dim Sconti_ar As String() = New String(4) {}

        Dim rigaDoc As DataRow = Nothing
        Dim newriga As DataRow

        Dim IDUM As Integer
        Dim IVA As Decimal
        Dim UMSconto As Decimal
        Dim PrezzoNetto As Decimal
        Dim PezziCartone As Integer

        ' Every row from this format is bought in the "PZ" unit, looked up once before reading
        ' starts.
        Using UM As New Anag.UnitaMisura(_DBParams)
            IDUM = UM.GetItemIDBySigla("PZ")
        End Using

        ' The default VAT rate is read once and written as the transport VAT of every header this
        ' file creates.
        Using AliqIVA As New Anag.AliquoteIVA(_DBParams)
            IVA = AliqIVA.GetAliquotaDefault
        End Using

        Using fr As New StreamReader(FullFileName)

            Do

                strLine = fr.ReadLine

                If strLine Is Nothing Then
                    Exit Do
                End If

                If Not String.IsNullOrEmpty(strLine) AndAlso strLine.StartsWith("FE") Then

                    ' The number comes from columns 8-13 and the date from columns 14-19 as
                    ' yyMMdd, e.g. "240105" gives 5 January 2024.
                    Numero = strLine.Substring(8, 6).Trim.TrimStart("0"c)
                    Data = Date.ParseExact(strLine.Substring(14, 6).Trim, "yyMMdd", CultureInfo.InvariantCulture)
                    ' Four digits in hundredths, e.g. "0250" gives 2.5. This value only scales the
                    ' line's unit discount added to the header below.
                    PrezzoNetto = (Decimal.Parse(strLine.Substring(20, 4), NumberStyles.Any) / 100)

                    ' The header is chosen before the record type is checked, so an "FE" line that
                    ' is not a detail row can still open a new, possibly empty, header.
                    If rigaDoc Is Nothing OrElse Not rigaDoc("Numero").ToString = Numero OrElse Not CDate(rigaDoc("Data")) = Data Then

                        rigaDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow

                        rigaDoc("IDDocAcqTestata") = GetTemporaryID()
                        rigaDoc("IDPV") = _IDPV
                        rigaDoc("IDFornitore") = _IDFornitore
                        rigaDoc("CodIDMercato") = String.Empty
                        rigaDoc("CodStato") = CType(999, DocAcqTestata_Stato).ToString("D")
                        rigaDoc("CodTipo") = CType(3, DocAcqTestata_Tipo).ToString("D")
                        rigaDoc("Numero") = Numero
                        rigaDoc("Data") = Data
                        rigaDoc("DataMov") = Data
                        rigaDoc("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                        rigaDoc("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal

                        rigaDoc("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                        rigaDoc("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                        rigaDoc("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                        rigaDoc("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                        rigaDoc("SpeseTrasportoIVA") = IVA
                        rigaDoc("FLMultiForn") = False
                        rigaDoc("DataTrasmissione") = #1/1/1900#
                        rigaDoc("Nota") = String.Empty

                        rigaDoc("TimeStampCol") = Nothing

                        _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rigaDoc)

                    End If

                    If strLine.Substring(24, 1).Equals("D") Then
                        CodArtForn = strLine.Substring(25, 8).Trim
                        ' The article code is read from columns 25-32 and the description from
                        ' columns 46-80. The description's repeated spaces are collapsed below, as
                        ' in the first reader.
                        Descrizione = strLine.Substring(46, 35).Trim

                        Do While Descrizione.IndexOf(Space(2)) <> -1
                            Descrizione = Descrizione.Replace(Space(2), Space(1))
                        Loop

                        ' VAT is in hundredths, e.g. "2200" gives 22.
                        AliquotaIVA = (Decimal.Parse(strLine.Substring(93, 4).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 100)

                        ' The quantity is in thousandths, e.g. "0000012000" gives 12. It is later
                        ' truncated to a whole number.
                        Quantita = (Decimal.Parse(strLine.Substring(81, 10), NumberStyles.Any) / 1000)

                        ' The gross price is in thousandths over 12 columns, e.g. "000000012345"
                        ' gives 12.345.
                        PrezzoLordoScontiAcq = (Decimal.Parse(strLine.Substring(120, 12).Trim, NumberStyles.Any, CultureInfo.InvariantCulture) / 1000)

                        ScontoPerc_Str = String.Empty

                        ' Each discount is four digits in hundredths. Stripping zeros turns "0000"
                        ' into an empty string, which the loop below treats as no discount.
                        Sconti_ar(0) = strLine.Substring(100, 4).TrimStart("0"c).Trim
                        Sconti_ar(1) = strLine.Substring(104, 4).TrimStart("0"c).Trim
                        Sconti_ar(2) = strLine.Substring(108, 4).TrimStart("0"c).Trim
                        Sconti_ar(3) = strLine.Substring(112, 4).TrimStart("0"c).Trim
                        Sconti_ar(4) = strLine.Substring(116, 4).TrimStart("0"c).Trim

                        ' All five discounts are used. They are joined with "+", so "1000",
                        ' "0550", "0000" give "10+5.5".
                        For fxt = 0 To 4
                            If Not String.IsNullOrEmpty(Sconti_ar(fxt)) Then
                                If Not String.IsNullOrEmpty(ScontoPerc_Str) Then ScontoPerc_Str &= "+"
                                ScontoPerc_Str &= (Decimal.Parse(Sconti_ar(fxt)) / 100).ToString(CultureInfo.InvariantCulture)
                            End If
                        Next

                        ' The net cost is derived from the gross price and the discount chain
                        ' string. The row then stores the net value as CostoNettoSconti but keeps
                        ' the gross price as Costo.
                        CostoNettoSconti = MathFunctions.ImportoNetto(PrezzoLordoScontiAcq, 0, 0, 0, ScontoPerc_Str, String.Empty, 0, MathFunctions.TipoFormula.NoPromo)

                        ' Unless columns 132-133 read "NS", a per-line discount is added to the
                        ' header's value discount. This total accumulates over every detail line
                        ' of the same document, on top of the supplier default.
                        If Not strLine.Substring(132, 2).Trim.Equals("NS") Then

                            UMSconto = (Decimal.Parse(strLine.Substring(134, 9), NumberStyles.Any) / 100)

                            ' Example: a field of "000000500" gives 5 and a PrezzoNetto of 2.5
                            ' gives 2.5. The header's SubTotScontoVal therefore grows by 5 × 2.5 /
                            ' 100 = 0.125.
                            rigaDoc("SubTotScontoVal") = CDec(rigaDoc("SubTotScontoVal")) + ((UMSconto * PrezzoNetto) / 100)

                        End If


                        ' Integer.Parse is used without a fallback, so a blank or non-numeric
                        ' carton field throws.
                        PezziCartone = Integer.Parse(strLine.Substring(97, 3).Trim)

                        CodVendita = strLine.Substring(33, 13).Trim.TrimStart("0"c)

                        ' Codes of 12 or 11 digits get one leading zero. For example,
                        ' "0800123456789" trims to "800123456789" and is restored to
                        ' "0800123456789".
                        If CodVendita.Length.Equals(12) OrElse CodVendita.Length.Equals(11) Then CodVendita = "0" & CodVendita

                        InitAnagArt(CodArtForn, New String() {CodVendita}, 1)

                        If _Articolo.ID = -1 Then

                            ' Articles created here take the file's VAT, gross price and carton
                            ' count.
                            CreaArticoloNonCensito( _
                                CodArtForn, _
                                New String() {CodVendita}, _
                                Descrizione, _
                                AliquotaIVA, _
                                PrezzoLordoScontiAcq, _
                                PezziCartone, _
                                -1, _
                                0, _
                                Articolo_TipoVend.NonaMisura, _
                                -1)
                        End If


                        newriga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                        newriga("IDDocAcqTestata") = rigaDoc("IDDocAcqTestata")
                        newriga("NumRiga") = GetNumRiga()
                        newriga("CodTipo") = CType(1, DocAcqRiga_Tipo).ToString("D")
                        newriga("IDArt") = _Articolo.ID
                        newriga("IDFornitore") = _IDFornitore
                        newriga("IDDeposito") = -1
                        newriga("CodArtForn") = CodArtForn

                        newriga("CodVendita") = CodVendita

                        newriga("CodLetturaTerm") = String.Empty
                        newriga("QtaConf") = _Articolo.QtaConf

                        newriga("Descrizione") = Descrizione
                        newriga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        newriga("PezziCartone") = _ArticoloFornitore.PezziCartone
                        newriga("AliquotaIVA") = AliquotaIVA
                        newriga("FLOrdinabile") = True
                        newriga("CodTipoListino") = CType(3, DocAcqRiga_TipoPrezzo).ToString("D")
                        newriga("CostoAggVal") = 0D
                        newriga("CostoAggPerc") = 0D
                        newriga("ScontoVal") = 0D
                        newriga("ScontoPerc") = ScontoPerc_Str
                        newriga("CostoNettoSconti") = CostoNettoSconti
                        newriga("Costo") = PrezzoLordoScontiAcq

                        ' The unit looked up before the loop is used for every row, and the
                        ' quantity is always stored as a truncated whole number.
                        newriga("IDUnitaMisuraAcq") = IDUM
                        newriga("Quantita") = Math.Truncate(Quantita)
                        newriga("QtaMisura") = 0D
                        newriga("CodOmaggio") = 0
                        newriga("FLEsportato") = False
                        newriga("Nota") = String.Empty
                        newriga("InfoExport") = String.Empty
                        newriga("TimeStampCol") = Nothing

                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(newriga)
                    End If


                End If

            Loop

        End Using

        Exit Sub

    End Sub

    ''' <summary>
    ''' Importa Documenti da Star Holding
    ''' </summary>
    Private Sub ReadDocStarHolding(ByVal FullFileName As String)

        ' Reads a pipe-delimited file. Fields 0-7 are article code, description, number, date,
        ' quantity, net cost, barcode and VAT. A line with fewer than eight fields throws when the
        ' missing index is read.
        Dim strLine As String
        Dim Numero As String
        Dim Data As Date
        Dim CodArtForn As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim CostoNettoSconti As Decimal
        Dim CodVendita As String
        Dim Quantita As Decimal

        Dim rigaDoc As DataRow = Nothing
        Dim newriga As DataRow
        Dim arr As String()
        ' Italian culture is used only to parse the cost field, where a comma is the decimal
        ' separator.
        Dim dateinfo As CultureInfo = New CultureInfo("it-IT")

        Dim IDUnitaMisura As Integer

        ' As in the second reader, every row uses the "PZ" unit looked up once before reading.
        Using UM As New Anag.UnitaMisura(_DBParams)
            IDUnitaMisura = UM.GetItemIDBySigla("PZ")
        End Using

        Using fr As New StreamReader(FullFileName)

            Do

                strLine = fr.ReadLine

                If strLine Is Nothing Then
                    Exit Do
                End If

                If Not String.IsNullOrEmpty(strLine) Then

                    ' Split does not remove empty entries, so field positions stay fixed even when
                    ' a field is blank.
                    arr = strLine.Split("|"c)

                    ' Headers are grouped by consecutive number and date, with leading zeros
                    ' stripped from the number, exactly as in the fixed-width readers.
                    Numero = arr(2).Trim.TrimStart("0"c)
                    Data = Date.ParseExact(arr(3).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)

                    If rigaDoc Is Nothing OrElse Not rigaDoc("Numero").ToString = Numero OrElse Not CDate(rigaDoc("Data")) = Data Then

                        rigaDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow

                        rigaDoc("IDDocAcqTestata") = GetTemporaryID()
                        rigaDoc("IDPV") = _IDPV
                        rigaDoc("IDFornitore") = _IDFornitore
                        rigaDoc("CodIDMercato") = String.Empty
                        rigaDoc("CodStato") = CType(999, DocAcqTestata_Stato).ToString("D")
                        rigaDoc("CodTipo") = CType(3, DocAcqTestata_Tipo).ToString("D")
                        rigaDoc("Numero") = Numero
                        rigaDoc("Data") = Data
                        rigaDoc("DataMov") = Data
                        rigaDoc("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                        rigaDoc("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal

                        rigaDoc("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                        rigaDoc("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                        rigaDoc("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                        rigaDoc("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                        rigaDoc("SpeseTrasportoIVA") = 0D
                        rigaDoc("FLMultiForn") = False
                        rigaDoc("DataTrasmissione") = #1/1/1900#
                        rigaDoc("Nota") = String.Empty

                        rigaDoc("TimeStampCol") = Nothing

                        _dsDocAcq.Tables("DocAcqTestata").Rows.Add(rigaDoc)

                    End If

                    CodArtForn = arr(0).Trim
                    Descrizione = arr(1).Trim


                    ' VAT is parsed with the invariant culture, so a value such as "22" or "22.00"
                    ' gives 22.
                    AliquotaIVA = Decimal.Parse(arr(7), NumberStyles.Any, CultureInfo.InvariantCulture)
                    Quantita = Decimal.Parse(arr(4), NumberStyles.Any)

                    ' With it-IT formatting, "1,50" gives 1.5 and "1.250,00" gives 1250.
                    CostoNettoSconti = Decimal.Parse(arr(5).Trim, NumberStyles.Any, dateinfo)
                    CodVendita = arr(6).Trim.TrimStart("0"c)

                    ' Codes of 12 or 11 digits are padded with one leading zero after the zeros
                    ' are stripped, matching the second reader.
                    If CodVendita.Length.Equals(12) OrElse CodVendita.Length.Equals(11) Then CodVendita = "0" & CodVendita

                    InitAnagArt(CodArtForn, New String() {CodVendita}, 1)

                    ' An ID of -1 means the lookup found nothing. The new article is then created
                    ' from the file's description, VAT and net cost before the row reads
                    ' _Articolo.
                    If _Articolo.ID = -1 Then

                        CreaArticoloNonCensito( _
                            CodArtForn, _
                            New String() {CodVendita}, _
                            Descrizione, _
                            AliquotaIVA, _
                            CostoNettoSconti, _
                            1, _
                            -1, _
                            0, _
                            Articolo_TipoVend.NonaMisura, _
                            -1)

                    End If

                    newriga = _dsDocAcq.Tables("DocAcqRighe").NewRow

                    newriga("IDDocAcqTestata") = rigaDoc("IDDocAcqTestata")
                    newriga("NumRiga") = GetNumRiga()
                    newriga("CodTipo") = CType(1, DocAcqRiga_Tipo).ToString("D")
                    newriga("IDArt") = _Articolo.ID
                    newriga("IDFornitore") = _IDFornitore
                    newriga("IDDeposito") = -1
                    newriga("CodArtForn") = CodArtForn
                    newriga("CodVendita") = CodVendita
                    newriga("CodLetturaTerm") = String.Empty
                    newriga("QtaConf") = _Articolo.QtaConf

                    newriga("Descrizione") = Descrizione
                    newriga("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                    newriga("PezziCartone") = _ArticoloFornitore.PezziCartone
                    newriga("AliquotaIVA") = AliquotaIVA
                    newriga("FLOrdinabile") = True
                    newriga("CodTipoListino") = CType(3, DocAcqRiga_TipoPrezzo).ToString("D")
                    newriga("CostoAggVal") = 0D
                    newriga("CostoAggPerc") = 0D
                    newriga("ScontoVal") = 0D
                    newriga("ScontoPerc") = String.Empty
                    newriga("CostoNettoSconti") = CostoNettoSconti
                    ' No gross price is given in this format, so both cost columns hold the net
                    ' cost and the discount string stays empty.
                    newriga("Costo") = CostoNettoSconti

                    newriga("IDUnitaMisuraAcq") = IDUnitaMisura
                    ' A fractional quantity is truncated, e.g. 3.9 is stored as 3.
                    newriga("Quantita") = Math.Truncate(Quantita)
                    newriga("QtaMisura") = 0D
                    newriga("CodOmaggio") = 0
                    newriga("FLEsportato") = False
                    newriga("Nota") = String.Empty
                    newriga("InfoExport") = String.Empty
                    newriga("TimeStampCol") = Nothing

                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(newriga)

                End If

            Loop

        End Using

        Exit Sub

    End Sub


End Class
