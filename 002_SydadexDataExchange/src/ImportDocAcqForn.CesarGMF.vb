' Turns supplier purchase-document files into DocAcqTestata header rows and DocAcqRighe line rows
' in the shared dataset _dsDocAcq, then writes that dataset to the database. ReadDocCesar reads a
' fixed-width layout; ReadDocGMF and ReadDocGMFAffiliati read a pipe-delimited layout. In all
' three readers each file line is one document line that carries its own document number and date,
' and a header row is created whenever these change. Each reader uses _IDPV, _IDFornitore and
' _FornitorePV, calls InitAnagArt before building a row, and then reads _Articolo and
' _ArticoloFornitore. SaveDoc reads the dataset those readers fill, so a reader must run before
' it.
#Region " Imports "

Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.DestinazioniMerce
Imports Sydadex.Anag.FornPuntiVendita
Imports Sydadex.Doc
Imports Sydadex.Doc.DocAcqRighe
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared
Imports Sydadex.Base
Imports System.Globalization

#End Region

Partial Public Class ImportDocAcqForn
    Implements IDisposable


#Region " Members "

#End Region


#Region " Private Methods "


    ''' <summary>
    ''' Reads a fixed-width file one line at a time and takes every field by character position. A
    ''' line shorter than the farthest field read (offset 236 plus 9 characters, so 245 in total)
    ''' makes Substring throw, and the import stops there.
    ''' </summary>
    Private Sub ReadDocCesar(ByVal FullFileName As String)

        Dim rec As String, CodArtForn As String, CodVendita As String, Descrizione As String, NumeroDoc As String, dtDoc As Date, AliquotaIVA As Decimal, CostoNettoSconti As Decimal
        Dim drDoc As DataRow = Nothing
        Dim drRigaDoc As DataRow = Nothing
        Dim IDUMG As Integer

        ' Every row of this format gets the purchase unit found for sigla "PZ". It is fetched
        ' once, before the loop, and reused for IDUnitaMisuraAcq on each row.
        Using oUMG As New Anag.UnitaMisura(_DBParams)
            IDUMG = oUMG.GetItemIDBySigla("PZ")
        End Using

        Using sr As New IO.StreamReader(FullFileName)
            Do
                rec = sr.ReadLine
                If rec Is Nothing Then Exit Do
                ' Characters 194 to 199 hold the document number and characters 200 to 207 hold
                ' the date as yyyyMMdd. ParseExact throws on any other date layout.
                NumeroDoc = rec.Substring(194, 6)
                dtDoc = Date.ParseExact(rec.Substring(200, 8), "yyyyMMdd", CultureInfo.InvariantCulture)

                ' A header is looked up or created only when the number or the date differs from
                ' the current drDoc. Consecutive lines of the same document reuse drDoc without
                ' searching.
                If drDoc Is Nothing OrElse
                   drDoc("Numero").ToString <> NumeroDoc OrElse
                   CDate(drDoc("Data")) <> dtDoc Then

                    ' Existing headers are scanned for the same number and date, so lines of one
                    ' document that are not adjacent in the file still end up under a single
                    ' header.
                    If _dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                        ' Cleared so that a scan that finds nothing leads to a new header below,
                        ' instead of reusing the previous document's row.
                        drDoc = Nothing
                        For r As Integer = 0 To _dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                            With _dsDocAcq.Tables("DocAcqTestata").Rows(r)
                                If .Item("Numero").ToString = NumeroDoc AndAlso
                                   CDate(.Item("Data")) = dtDoc Then
                                    drDoc = _dsDocAcq.Tables("DocAcqTestata").Rows(r)
                                    Exit For
                                End If
                            End With
                        Next
                    End If

                    If drDoc Is Nothing Then

                        ' The temporary ID set here is copied by each of the document's rows as
                        ' their IDDocAcqTestata. The document-level cost, discount and transport
                        ' values come from _FornitorePV.
                        drDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow
                        drDoc.Item("IDDocAcqTestata") = GetTemporaryID()
                        drDoc.Item("IDPV") = _IDPV
                        drDoc.Item("IDFornitore") = _IDFornitore
                        drDoc.Item("CodIDMercato") = String.Empty
                        drDoc.Item("CodStato") = Enumerati.DocAcqTestata_Stato.NonElaborato.ToString("D")
                        drDoc.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Carico.ToString("D")
                        drDoc.Item("Numero") = NumeroDoc
                        drDoc.Item("Data") = dtDoc
                        drDoc.Item("DataMov") = dtDoc
                        drDoc.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                        drDoc.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                        drDoc.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                        drDoc.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                        drDoc.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                        drDoc.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                        drDoc.Item("SpeseTrasportoIVA") = 0D
                        drDoc.Item("FLMultiForn") = False
                        drDoc.Item("DataTrasmissione") = New Date(1900, 1, 1)
                        drDoc.Item("Nota") = String.Empty
                        drDoc.Item("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drDoc)

                    End If

                End If

                If drDoc IsNot Nothing Then

                    ' The supplier article code is taken from characters 6 to 12, the description
                    ' from 13 to 42, and the VAT rate from 107 to 108.
                    CodArtForn = rec.Substring(6, 7).Trim
                    ' Leading zeros are removed, and one zero is put back when 10 or 11 digits
                    ' remain. For example, "0008001234567" becomes "8001234567" (10 characters)
                    ' and then "08001234567". Any other length is kept as trimmed, so a field of
                    ' only zeros becomes empty.
                    CodVendita = rec.Substring(149, 13).TrimStart("0"c)
                    If CodVendita.Length = 10 OrElse
                       CodVendita.Length = 11 Then
                        CodVendita = "0" & CodVendita
                    End If
                    Descrizione = rec.Substring(13, 30).Trim
                    ' The VAT rate is a two-character field, parsed without an explicit culture.
                    AliquotaIVA = Decimal.Parse(rec.Substring(107, 2).Trim)
                    ' A ten-character cost with four implied decimals, for example "0000123450"
                    ' gives 123450 / 10000 = 12.345.
                    CostoNettoSconti = Decimal.Parse(rec.Substring(121, 10), NumberStyles.Any, CultureInfo.InvariantCulture) / 10000

                    ' A code is passed to InitAnagArt and CreaArticoloNonCensito only when
                    ' IsUpcEanOK accepts it. Otherwise the article is matched on the supplier code
                    ' alone, and the row stores an empty CodVendita.
                    If [Shared].eBarCode.IsUpcEanOK(CodVendita) Then
                        InitAnagArt(CodArtForn, New String() {CodVendita}, 1)
                        ' When _Articolo.ID is -1 after InitAnagArt, CreaArticoloNonCensito is
                        ' called with one piece per carton and the piece sale type. The row below
                        ' reads _Articolo and _ArticoloFornitore as they stand after these calls.
                        If _Articolo.ID = -1 Then
                            CreaArticoloNonCensito(CodArtForn, New String() {CodVendita}, Descrizione, AliquotaIVA, CostoNettoSconti, 1, -1, 0D, Enumerati.Articolo_TipoVend.Pezzo, -1)
                        End If
                    Else
                        InitAnagArt(CodArtForn, New String() {}, 1)
                        CodVendita = String.Empty
                        If _Articolo.ID = -1 Then
                            CreaArticoloNonCensito(CodArtForn, New String() {}, Descrizione, AliquotaIVA, CostoNettoSconti, 1, -1, 0D, Enumerati.Articolo_TipoVend.Pezzo, -1)
                        End If
                    End If

                    drRigaDoc = _dsDocAcq.Tables("DocAcqRighe").NewRow
                    drRigaDoc.Item("IDDocAcqTestata") = drDoc.Item("IDDocAcqTestata")
                    drRigaDoc.Item("NumRiga") = GetNumRiga()

                    ' Character 193 marks the line with CodOmaggio 1 when it is "O" in either
                    ' case. Anything else, a space included, gives 0.
                    If rec.Substring(193, 1).ToUpper.Trim.Equals("O") Then
                        drRigaDoc.Item("CodOmaggio") = CShort(1)
                    Else
                        drRigaDoc.Item("CodOmaggio") = CShort(0)
                    End If

                    drRigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Articolo.ToString("D")
                    drRigaDoc.Item("IDArt") = _Articolo.ID
                    drRigaDoc.Item("IDFornitore") = _IDFornitore
                    drRigaDoc.Item("IDDeposito") = -1
                    drRigaDoc.Item("CodArtForn") = CodArtForn
                    If String.IsNullOrEmpty(CodVendita) Then
                        drRigaDoc.Item("CodVendita") = String.Empty
                    Else
                        drRigaDoc.Item("CodVendita") = CodVendita
                    End If
                    drRigaDoc.Item("CodLetturaTerm") = String.Empty
                    drRigaDoc.Item("QtaConf") = _Articolo.QtaConf
                    drRigaDoc.Item("Descrizione") = Descrizione
                    drRigaDoc.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                    drRigaDoc.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                    drRigaDoc.Item("AliquotaIVA") = AliquotaIVA
                    drRigaDoc.Item("FLOrdinabile") = True
                    drRigaDoc.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ListinoConfermato.ToString("D")
                    drRigaDoc.Item("CostoAggVal") = 0D
                    drRigaDoc.Item("CostoAggPerc") = 0D
                    drRigaDoc.Item("ScontoVal") = 0D
                    drRigaDoc.Item("ScontoPerc") = String.Empty
                    drRigaDoc.Item("CostoNettoSconti") = CostoNettoSconti
                    ' Costo equals CostoNettoSconti because this row's added costs and discounts
                    ' are all set to zero.
                    drRigaDoc.Item("Costo") = CostoNettoSconti
                    drRigaDoc.Item("IDUnitaMisuraAcq") = IDUMG
                    ' A nine-character quantity with two implied decimals, for example "000001200"
                    ' gives 1200 / 100 = 12.
                    drRigaDoc.Item("Quantita") = Decimal.Parse(rec.Substring(236, 9), NumberStyles.Any, CultureInfo.InvariantCulture) / 100
                    drRigaDoc.Item("QtaMisura") = 0D
                    drRigaDoc.Item("FLEsportato") = False
                    drRigaDoc.Item("Nota") = String.Empty
                    drRigaDoc.Item("InfoExport") = String.Empty
                    drRigaDoc.Item("TimeStampCol") = Nothing
                    _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRigaDoc)

                End If

            Loop
        End Using

    End Sub

    ''' <summary>
    ''' Reads a pipe-delimited file where each record is one document line. A header is created
    ''' whenever the number or date differs from the previous record only; earlier headers are not
    ''' searched. A document whose records are not contiguous therefore gets two headers with the
    ''' same number and date.
    ''' </summary>
    Private Sub ReadDocGMF(ByVal FullFileName As String)

        ' Kept open for the whole read because each record looks up its own purchase unit from the
        ' sigla in field 6.
        Using oUMG As New Anag.UnitaMisura(_DBParams)

            Dim rec As String, RecVal() As String
            Dim CodArtForn As String, Descrizione As String, NumeroDoc As String, dtDoc As Date
            Dim AliquotaIVA As Decimal, CostoNettoSconti As Decimal, Quantita As Decimal
            Dim TipoOfferta As Enumerati.Articolo_TipoVend, PezziCartone As Integer, IDUnitaMisuraAcq As Integer

            Dim drDoc As DataRow = Nothing
            Dim drRigaDoc As DataRow

            Using sr As New IO.StreamReader(FullFileName)

                Do
                    rec = sr.ReadLine
                    If rec Is Nothing Then Exit Do
                    RecVal = rec.Split("|"c)

                    ' Records with fewer than 16 fields are skipped without error. The fields
                    ' actually read here run from 1 to 12.
                    If RecVal.Length >= 16 Then

                        ' The document number joins fields 1 and 2 with a hyphen, for example "A"
                        ' and "123" give "A-123". The date in field 3 must be exactly yyyyMMdd,
                        ' otherwise ParseExact throws.
                        NumeroDoc = RecVal(1).Trim & "-" & RecVal(2).Trim
                        dtDoc = Date.ParseExact(RecVal(3).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)

                        If drDoc Is Nothing OrElse
                           drDoc("Numero").ToString <> NumeroDoc OrElse
                           CDate(drDoc("Data")) <> dtDoc Then

                            ' The temporary ID set here is copied by each following record's row
                            ' as its IDDocAcqTestata, until the number or date changes.
                            drDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow
                            drDoc.Item("IDDocAcqTestata") = GetTemporaryID()
                            drDoc.Item("IDPV") = _IDPV
                            drDoc.Item("IDFornitore") = _IDFornitore
                            drDoc.Item("CodIDMercato") = String.Empty
                            drDoc.Item("CodStato") = Enumerati.DocAcqTestata_Stato.NonElaborato.ToString("D")
                            drDoc.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Carico
                            drDoc.Item("Numero") = NumeroDoc
                            drDoc.Item("Data") = dtDoc
                            drDoc.Item("DataMov") = dtDoc
                            drDoc.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            drDoc.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            drDoc.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            drDoc.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            drDoc.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            drDoc.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            drDoc.Item("SpeseTrasportoIVA") = 0D
                            drDoc.Item("FLMultiForn") = False
                            drDoc.Item("DataTrasmissione") = New Date(1900, 1, 1)
                            drDoc.Item("Nota") = String.Empty
                            drDoc.Item("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drDoc)

                        End If

                        CodArtForn = RecVal(4).Trim

                        ' For unit "PZ", the first five characters of field 8 give the pieces per
                        ' carton, for example "00012" gives 12, and 0 becomes 1. After trimming,
                        ' field 8 must have at least five characters or Substring throws. Every
                        ' other unit uses 1.
                        If RecVal(6).ToUpper.Trim = "PZ" Then
                            PezziCartone = Integer.Parse(RecVal(8).Trim.Substring(0, 5))
                            If PezziCartone = 0 Then PezziCartone = 1
                        Else
                            PezziCartone = 1
                        End If

                        ' The pieces per carton are passed to InitAnagArt before the article is
                        ' checked, and again to CreaArticoloNonCensito when no article is found.
                        InitAnagArt(CodArtForn, New String() {}, PezziCartone)

                        AliquotaIVA = Decimal.Parse(RecVal(7).Trim, CultureInfo.InvariantCulture)
                        Descrizione = RecVal(5).Trim
                        ' The quantity (field 11) and the amount (field 12) both carry two implied
                        ' decimals. The unit cost is the amount divided by the quantity, for
                        ' example "2450" and "500" give 24.50 / 5.00 = 4.90. A zero quantity makes
                        ' the decimal division throw.
                        Quantita = Decimal.Parse(RecVal(11).Trim, CultureInfo.InvariantCulture) / 100
                        CostoNettoSconti = (Decimal.Parse(RecVal(12).Trim, CultureInfo.InvariantCulture) / 100) / Quantita
                        ' The same trimmed, upper-cased sigla chooses the purchase unit, the sale
                        ' type of a new article and how the quantity is stored below.
                        IDUnitaMisuraAcq = oUMG.GetItemIDBySigla(RecVal(6).ToUpper.Trim)

                        If _Articolo.ID = -1 Then
                            ' For a newly created article, KG, MT and LT map to their own sale
                            ' types, and any other unit, PZ included, maps to pieces.
                            Select Case RecVal(6).ToUpper.Trim
                                Case "KG"
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Kilogrammo
                                Case "MT"
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Metro
                                Case "LT"
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Litro
                                Case Else
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Pezzo
                            End Select
                            CreaArticoloNonCensito(CodArtForn, New String() {}, Descrizione, AliquotaIVA, CostoNettoSconti, PezziCartone,
                                                   IDUnitaMisuraAcq, 0D, TipoOfferta, -1)
                        End If

                        drRigaDoc = _dsDocAcq.Tables("DocAcqRighe").NewRow
                        drRigaDoc.Item("IDDocAcqTestata") = drDoc.Item("IDDocAcqTestata")
                        drRigaDoc.Item("NumRiga") = GetNumRiga()
                        drRigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Articolo.ToString("D")
                        drRigaDoc.Item("IDArt") = _Articolo.ID
                        drRigaDoc.Item("IDFornitore") = _IDFornitore
                        drRigaDoc.Item("IDDeposito") = -1
                        drRigaDoc.Item("CodArtForn") = CodArtForn
                        drRigaDoc.Item("CodLetturaTerm") = String.Empty
                        drRigaDoc.Item("QtaConf") = _Articolo.QtaConf
                        drRigaDoc.Item("Descrizione") = Descrizione
                        drRigaDoc.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        drRigaDoc.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                        drRigaDoc.Item("AliquotaIVA") = AliquotaIVA
                        drRigaDoc.Item("FLOrdinabile") = True
                        drRigaDoc.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ListinoConfermato.ToString("D")
                        drRigaDoc.Item("CostoNettoSconti") = CostoNettoSconti
                        drRigaDoc.Item("CostoAggVal") = 0D
                        drRigaDoc.Item("CostoAggPerc") = 0D
                        drRigaDoc.Item("ScontoVal") = 0D
                        drRigaDoc.Item("ScontoPerc") = String.Empty
                        drRigaDoc.Item("Costo") = CostoNettoSconti
                        drRigaDoc.Item("IDUnitaMisuraAcq") = IDUnitaMisuraAcq
                        ' For pieces the parsed quantity goes to Quantita. For measured units the
                        ' line counts as one, with the measure in QtaMisura, for example KG "250"
                        ' gives Quantita 1 and QtaMisura 2.50.
                        If RecVal(6).ToUpper.Trim.Equals("PZ") Then
                            drRigaDoc.Item("Quantita") = Quantita
                            drRigaDoc.Item("QtaMisura") = 0D
                        Else
                            drRigaDoc.Item("Quantita") = 1
                            drRigaDoc.Item("QtaMisura") = Quantita
                        End If
                        drRigaDoc.Item("FLEsportato") = False
                        drRigaDoc.Item("Nota") = String.Empty
                        drRigaDoc.Item("InfoExport") = String.Empty
                        drRigaDoc.Item("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRigaDoc)

                    End If

                Loop

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Follows the same layout, header grouping and row building as ReadDocGMF. It differs only in
    ''' stripping leading zeros from the supplier article code, and that stripped code is the one
    ''' used for matching, for creating an article and in the stored row.
    ''' </summary>
    Private Sub ReadDocGMFAffiliati(ByVal FullFileName As String)

        Using oUMG As New Anag.UnitaMisura(_DBParams)

            Dim rec As String, RecVal() As String
            Dim CodArtForn As String, Descrizione As String, NumeroDoc As String, dtDoc As Date
            Dim AliquotaIVA As Decimal, CostoNettoSconti As Decimal, Quantita As Decimal
            Dim TipoOfferta As Enumerati.Articolo_TipoVend, PezziCartone As Integer, IDUnitaMisuraAcq As Integer

            Dim drDoc As DataRow = Nothing
            Dim drRigaDoc As DataRow

            Using sr As New IO.StreamReader(FullFileName)

                Do
                    rec = sr.ReadLine
                    If rec Is Nothing Then Exit Do
                    RecVal = rec.Split("|"c)

                    ' Records with fewer than 16 fields are skipped, as in ReadDocGMF.
                    If RecVal.Length >= 16 Then

                        NumeroDoc = RecVal(1).Trim & "-" & RecVal(2).Trim
                        dtDoc = Date.ParseExact(RecVal(3).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)

                        ' Only the previous record's header is compared, so non-contiguous lines
                        ' of one document produce separate headers with the same number and date.
                        If drDoc Is Nothing OrElse
                           drDoc("Numero").ToString <> NumeroDoc OrElse
                           CDate(drDoc("Data")) <> dtDoc Then

                            drDoc = _dsDocAcq.Tables("DocAcqTestata").NewRow
                            drDoc.Item("IDDocAcqTestata") = GetTemporaryID()
                            drDoc.Item("IDPV") = _IDPV
                            drDoc.Item("IDFornitore") = _IDFornitore
                            drDoc.Item("CodIDMercato") = String.Empty
                            drDoc.Item("CodStato") = Enumerati.DocAcqTestata_Stato.NonElaborato.ToString("D")
                            drDoc.Item("CodTipo") = Enumerati.DocAcqTestata_Tipo.Carico
                            drDoc.Item("Numero") = NumeroDoc
                            drDoc.Item("Data") = dtDoc
                            drDoc.Item("DataMov") = dtDoc
                            drDoc.Item("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            drDoc.Item("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            drDoc.Item("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            drDoc.Item("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            drDoc.Item("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            drDoc.Item("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal
                            drDoc.Item("SpeseTrasportoIVA") = 0D
                            drDoc.Item("FLMultiForn") = False
                            drDoc.Item("DataTrasmissione") = New Date(1900, 1, 1)
                            drDoc.Item("Nota") = String.Empty
                            drDoc.Item("TimeStampCol") = Nothing
                            _dsDocAcq.Tables("DocAcqTestata").Rows.Add(drDoc)

                        End If

                        ' For example, "000456" becomes "456". Zeros that follow leading blanks
                        ' are kept, because Trim runs after TrimStart.
                        CodArtForn = RecVal(4).TrimStart("0"c).Trim

                        If RecVal(6).ToUpper.Trim = "PZ" Then
                            ' Pieces per carton come from the first five characters of field 8 for
                            ' "PZ" only, with 0 raised to 1. A shorter field makes Substring
                            ' throw.
                            PezziCartone = Integer.Parse(RecVal(8).Trim.Substring(0, 5))
                            If PezziCartone = 0 Then PezziCartone = 1
                        Else
                            PezziCartone = 1
                        End If

                        InitAnagArt(CodArtForn, New String() {}, PezziCartone)

                        AliquotaIVA = Decimal.Parse(RecVal(7).Trim, CultureInfo.InvariantCulture)
                        Descrizione = RecVal(5).Trim
                        Quantita = Decimal.Parse(RecVal(11).Trim, CultureInfo.InvariantCulture) / 100

                        ' The amount over the quantity gives the unit cost, as in ReadDocGMF. A
                        ' zero quantity throws.
                        CostoNettoSconti = (Decimal.Parse(RecVal(12).Trim, CultureInfo.InvariantCulture) / 100) / Quantita


                        IDUnitaMisuraAcq = oUMG.GetItemIDBySigla(RecVal(6).ToUpper.Trim)

                        ' A new article gets its sale type from the unit sigla, and
                        ' IDUnitaMisuraAcq is passed along, so measured articles are created with
                        ' their own unit.
                        If _Articolo.ID = -1 Then

                            Select Case RecVal(6).ToUpper.Trim
                                Case "KG"
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Kilogrammo
                                Case "MT"
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Metro
                                Case "LT"
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Litro
                                Case Else
                                    TipoOfferta = Enumerati.Articolo_TipoVend.Pezzo
                            End Select

                            CreaArticoloNonCensito(CodArtForn, New String() {}, Descrizione, AliquotaIVA, CostoNettoSconti, PezziCartone,
                                                   IDUnitaMisuraAcq, 0D, TipoOfferta, -1)

                        End If

                        drRigaDoc = _dsDocAcq.Tables("DocAcqRighe").NewRow
                        drRigaDoc.Item("IDDocAcqTestata") = drDoc.Item("IDDocAcqTestata")
                        drRigaDoc.Item("NumRiga") = GetNumRiga()
                        drRigaDoc.Item("CodTipo") = Enumerati.DocAcqRiga_Tipo.Articolo.ToString("D")
                        drRigaDoc.Item("IDArt") = _Articolo.ID
                        drRigaDoc.Item("IDFornitore") = _IDFornitore
                        drRigaDoc.Item("IDDeposito") = -1
                        drRigaDoc.Item("CodArtForn") = CodArtForn
                        drRigaDoc.Item("CodLetturaTerm") = String.Empty
                        drRigaDoc.Item("QtaConf") = _Articolo.QtaConf
                        drRigaDoc.Item("Descrizione") = Descrizione
                        drRigaDoc.Item("IDUnitaMisura") = _Articolo.IDUnitaMisuraConf
                        drRigaDoc.Item("PezziCartone") = _ArticoloFornitore.PezziCartone
                        drRigaDoc.Item("AliquotaIVA") = AliquotaIVA
                        drRigaDoc.Item("FLOrdinabile") = True
                        drRigaDoc.Item("CodTipoListino") = Enumerati.DocAcqRiga_TipoPrezzo.ListinoConfermato.ToString("D")
                        drRigaDoc.Item("CostoNettoSconti") = CostoNettoSconti
                        drRigaDoc.Item("CostoAggVal") = 0D
                        drRigaDoc.Item("CostoAggPerc") = 0D
                        drRigaDoc.Item("ScontoVal") = 0D
                        drRigaDoc.Item("ScontoPerc") = String.Empty
                        drRigaDoc.Item("Costo") = CostoNettoSconti
                        drRigaDoc.Item("IDUnitaMisuraAcq") = IDUnitaMisuraAcq
                        ' Measured units store a count of 1 and put the parsed measure in
                        ' QtaMisura. Pieces keep the quantity in Quantita.
                        If RecVal(6).ToUpper.Trim.Equals("PZ") Then
                            drRigaDoc.Item("Quantita") = Quantita
                            drRigaDoc.Item("QtaMisura") = 0D
                        Else
                            drRigaDoc.Item("Quantita") = 1
                            drRigaDoc.Item("QtaMisura") = Quantita
                        End If
                        drRigaDoc.Item("FLEsportato") = False
                        drRigaDoc.Item("Nota") = String.Empty
                        drRigaDoc.Item("InfoExport") = String.Empty
                        drRigaDoc.Item("TimeStampCol") = Nothing
                        _dsDocAcq.Tables("DocAcqRighe").Rows.Add(drRigaDoc)

                    End If

                Loop

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Walks every header in _dsDocAcq and inserts it, replaces it or leaves it alone, then writes
    ''' its child rows. It must run after one of the readers has filled the dataset.
    ''' </summary>
    Private Sub SaveDoc()

        ' Marks all rows unchanged. The loop below iterates the rows regardless of their state, so
        ' every document that was read is still considered.
        _dsDocAcq.AcceptChanges()
        Using oDTs As New DocAcqTestate(_DBParams)
            Using oDRs As New DocAcqRighe(_DBParams)

                Dim DocAcqTestata As DataRow
                Dim oDoc As DocAcqTestate.DocAcqTestata

                For Each DocAcqTestata In _dsDocAcq.Tables("DocAcqTestata").Rows

                    ' oDoc.ID of -1 sends the document to AddItem. Any other ID is an existing
                    ' document, which is written only when _SovrascriviDocAcqVerificati is set or
                    ' its stored state is NonElaborato; otherwise it is skipped together with its
                    ' rows.
                    oDoc = oDTs.DataRow2Item(DocAcqTestata, _dsDocAcq.Tables("DocAcqRighe"))
                    'Aggiunta in OR l'ultima richiesta su non importare i documenti verificati
                    If oDoc.ID = -1 OrElse
                       (oDoc.ID <> -1 AndAlso _SovrascriviDocAcqVerificati) OrElse
                       (oDoc.ID <> -1 AndAlso Not _SovrascriviDocAcqVerificati AndAlso oDTs.GetStatoDoc(oDoc.ID) = Enumerati.DocAcqTestata_Stato.NonElaborato) Then

                        ' For an existing document, ClearAllRows runs before UpdItem so that the
                        ' rows added below replace the stored ones rather than being added next to
                        ' them.
                        If oDoc.ID = -1 Then
                            oDTs.AddItem(oDoc)
                        Else
                            oDRs.ClearAllRows(oDoc.ID)
                            oDTs.UpdItem(oDoc)
                        End If

                        Dim drRiga As DataRow
                        ' Child rows are reached through the relation "DocAcqTestate-DocAcqRighe",
                        ' which must exist in _dsDocAcq. Each row is saved with oDoc.ID as it
                        ' stands after AddItem or UpdItem, which is why the rows come after the
                        ' header.
                        For Each drRiga In DocAcqTestata.GetChildRows("DocAcqTestate-DocAcqRighe")
                            oDRs.AddItem(DataRow2Item(drRiga, oDoc.ID))
                        Next

                    End If

                Next

            End Using
        End Using

    End Sub

#End Region

End Class
