' Parses three supplier purchase-document file layouts into the in-memory dataset _dsDocAcq.
' Header rows go into DocAcqTestata, and item rows go into DocAcqRighe, which link back to their
' header through IDDocAcqTestata. ReadDocVitulano and ReadDocBirImport read fixed-width records
' where every line carries both header and item data. ReadTPDocCliente reads pipe-separated
' records: type 01 opens a header and the following type 02 records add its lines. For each item
' all three call InitAnagArt, call CreaArticoloNonCensito when _Articolo.ID is still -1, then fill
' the row from _Articolo, relying on class state such as _IDPV, _IDFornitore, _DBParams and on
' GetTemporaryID and GetNumRiga.
Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.Articoli.Articoli
Imports Sydadex.Anag.Articoli.ArticoliForn
Imports Sydadex.Anag.FornPuntiVendita
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

Partial Public Class ImportDocAcqForn
    Implements IDisposable

#Region " Declarations "

    'Database Manager

    'Datasets

    'Classi DB di riferimento

#End Region

#Region " Import da Fiere "

    ''' <summary>
    ''' Reads a fixed-width file where each non-empty line is one item that also carries its
    ''' document number (columns 0-7) and date (8-15). All lines with the same number and date share
    ''' one header, whether they are adjacent or not, and so do headers already in the table before
    ''' the call. A line shorter than 124 characters makes Substring throw, and the Finally block
    ''' still closes the reader.
    ''' </summary>
    Private Sub ReadDocVitulano(ByVal FullFileName As String)

        Dim sLine As String
        Dim RowTest As DataRow = Nothing
        Dim RowRighe As DataRow
        Dim sNumero As String
        Dim dData As DateTime
        Dim CodArtForn As String
        Dim Descrizione As String
        Dim CodVendita As String
        Dim ImportoLordo As Decimal
        Dim Qta As Decimal
        Dim AliquotaIVA As Decimal
        Dim PzConf As Integer
        Dim IDMisuraAcq As Integer
        ' Used only for the date parse; every amount below is parsed with InvariantCulture.
        Dim objCulture As New CultureInfo("it-IT")
        Dim UMMan As New UnitaMisura(_DBParams)
        ' The purchase unit is looked up once by the symbol PZ and reused for every line, so the
        ' UnitaMisura instance can be disposed before reading starts.
        IDMisuraAcq = UMMan.GetItemIDBySigla("PZ")
        UMMan.Dispose()
        ' Not wrapped in Using; the Finally below disposes it, so an exception from any Substring
        ' or Parse still closes the file.
        Dim sr As StreamReader = New StreamReader(FullFileName)
        Try
            Do

                sLine = sr.ReadLine
                If sLine Is Nothing Then
                    Exit Do
                End If

                ' Only truly empty lines are skipped; a whitespace-only line is treated as data
                ' and fails at the first Substring if it is shorter than the record.
                If Not String.IsNullOrEmpty(sLine) Then
                    sNumero = sLine.Substring(0, 8)
                    ' The date here is ddMMyyyy, whereas the other two readers expect yyyyMMdd.
                    dData = DateTime.ParseExact(sLine.Substring(8, 8), "ddMMyyyy", objCulture)

                    ' RowTest is carried across lines: when the previous line's header has the
                    ' same Numero and Data it is reused directly and the table scan is skipped.
                    If RowTest Is Nothing OrElse
                   RowTest("Numero").ToString <> sNumero OrElse
                   CDate(RowTest("Data")) <> dData Then


                        'Controllo Testata Esistente
                        If Me._dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                            ' Reset before the scan so that, when no header matches, the Nothing
                            ' check below creates a new header instead of reusing the previous
                            ' document's.
                            RowTest = Nothing
                            ' Linear scan over every header in the table; only Numero and Data are
                            ' compared, CodTipo is not.
                            For I = 0 To Me._dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                With Me._dsDocAcq.Tables("DocAcqTestata").Rows(I)
                                    If .Item("Numero").ToString = sNumero AndAlso
                                    CDate(.Item("Data")) = dData Then

                                        RowTest = Me._dsDocAcq.Tables("DocAcqTestata").Rows(I)
                                        Exit For
                                    End If
                                End With
                            Next
                        End If

                        'Se non la trovo nella tabella temporanea, la inserisco,
                        ' altrimenti inserisco direttamente le righe.
                        If RowTest Is Nothing Then
                            RowTest = Me._dsDocAcq.Tables("DocAcqTestata").NewRow
                            ' GetTemporaryID gives the header key that each item row copies into
                            ' its own IDDocAcqTestata.
                            RowTest("IDDocAcqTestata") = GetTemporaryID()
                            RowTest("IDPV") = _IDPV
                            RowTest("IDFornitore") = _IDFornitore
                            RowTest("CodIDMercato") = String.Empty
                            ' Enum columns store the numeric value as text: CType to the same enum
                            ' type changes nothing and ToString("D") yields the decimal integer.
                            ' Every document from this layout is typed Fattura.
                            RowTest("CodStato") = CType(Enumerati.DocAcqTestata_Stato.DaOrdinare, Enumerati.DocAcqTestata_Stato).ToString("D")
                            RowTest("CodTipo") = CType(Enumerati.DocAcqTestata_Tipo.Fattura, Enumerati.DocAcqTestata_Tipo).ToString("D")
                            RowTest("Numero") = sNumero
                            RowTest("Data") = dData
                            RowTest("DataMov") = dData

                            ' Header surcharge, discount and transport values come from the
                            ' supplier settings in _FornitorePV, not from the file.
                            RowTest("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            RowTest("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            RowTest("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            RowTest("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            RowTest("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            RowTest("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                            RowTest("SpeseTrasportoIVA") = Decimal.Zero
                            RowTest("FLMultiForn") = False
                            RowTest("DataTrasmissione") = New Date(1900, 1, 1)
                            RowTest("Nota") = String.Empty
                            RowTest("TimeStampCol") = Nothing
                            Me._dsDocAcq.Tables("DocAcqTestata").Rows.Add(RowTest)
                        End If
                    End If

                    ' Record layout by zero-based start and length: description 16/50, supplier
                    ' code 66/15, quantity 81/11, amount 92/14, pieces per pack 106/3, VAT rate
                    ' 109/2, sale code 111/13; text fields are trimmed.
                    CodArtForn = sLine.Substring(66, 15).Trim
                    CodVendita = sLine.Substring(111, 13).Trim
                    Descrizione = sLine.Substring(16, 50).Trim
                    ' The amount has three implied decimals: "00000000012500" parses to 12500, and
                    ' dividing by 1000 gives 12.5. It is stored as the cost without dividing by
                    ' quantity, unlike ReadDocBirImport.
                    ImportoLordo = Decimal.Divide(Decimal.Parse(sLine.Substring(92, 14), NumberStyles.Any, CultureInfo.InvariantCulture), 1000D)
                    Qta = Decimal.Parse(sLine.Substring(81, 11), NumberStyles.Any, CultureInfo.InvariantCulture)
                    ' Integer.Parse uses the current culture here. A value of 000 becomes 1, so a
                    ' new article is not created with zero pieces per pack.
                    PzConf = Integer.Parse(sLine.Substring(106, 3))
                    If PzConf = 0 Then PzConf = 1
                    ' The VAT rate is a two-digit whole percentage, so "22" gives 22.
                    AliquotaIVA = Decimal.Parse(sLine.Substring(109, 2), NumberStyles.Any, CultureInfo.InvariantCulture)

                    ' When the sale code passes eBarCode.IsUpcEanOK it is a lookup key and is kept
                    ' on the row. Otherwise the article is searched by supplier code alone and
                    ' CodVendita is blanked, so the row stores no code that failed the check.
                    If eBarCode.IsUpcEanOK(CodVendita) Then
                        Me.InitAnagArt(CodArtForn, {CodVendita}, 1)
                        If Me._Articolo.ID = -1 Then
                            ' If the lookup left _Articolo.ID at -1, the article is created from
                            ' the file data before the row reads _Articolo.
                            Me.CreaArticoloNonCensito(CodArtForn, {CodVendita}, Descrizione, AliquotaIVA, ImportoLordo, PzConf, -1, Decimal.Zero, Enumerati.Articolo_TipoVend.VendibileNoLettura, -1)
                        End If
                    Else
                        Me.InitAnagArt(CodArtForn, {}, 1)
                        CodVendita = String.Empty
                        If Me._Articolo.ID = -1 Then
                            Me.CreaArticoloNonCensito(CodArtForn, {}, Descrizione, AliquotaIVA, ImportoLordo, PzConf, -1, Decimal.Zero, Enumerati.Articolo_TipoVend.VendibileNoLettura, -1)
                        End If
                    End If


                    ' The item row takes IDArt, QtaConf and IDUnitaMisura from _Articolo and
                    ' PezziCartone from _ArticoloFornitore, so it depends on the state InitAnagArt
                    ' and CreaArticoloNonCensito leave in those fields.
                    RowRighe = Me._dsDocAcq.Tables("DocAcqRighe").NewRow
                    RowRighe("IDDocAcqTestata") = RowTest("IDDocAcqTestata")
                    ' GetNumRiga is called for every item row without reference to its header.
                    RowRighe("NumRiga") = GetNumRiga()
                    RowRighe("CodTipo") = CType(Enumerati.DocAcqRiga_Tipo.Normale, Enumerati.DocAcqRiga_Tipo).ToString("D")
                    RowRighe("IDArt") = Me._Articolo.ID
                    RowRighe("IDFornitore") = Me._IDFornitore
                    RowRighe("IDDeposito") = -1
                    RowRighe("CodArtForn") = CodArtForn
                    RowRighe("CodVendita") = CodVendita
                    RowRighe("CodLetturaTerm") = String.Empty
                    RowRighe("QtaConf") = Me._Articolo.QtaConf
                    RowRighe("Descrizione") = Descrizione
                    RowRighe("IDUnitaMisura") = Me._Articolo.IDUnitaMisuraConf
                    RowRighe("PezziCartone") = Me._ArticoloFornitore.PezziCartone
                    RowRighe("AliquotaIVA") = AliquotaIVA
                    RowRighe("FLOrdinabile") = True
                    RowRighe("CodTipoListino") = CType(Enumerati.DocAcqRiga_TipoPrezzo.NonDefinito, Enumerati.DocAcqRiga_TipoPrezzo).ToString("D")
                    RowRighe("CostoAggVal") = Decimal.Zero
                    RowRighe("CostoAggPerc") = Decimal.Zero
                    RowRighe("ScontoVal") = Decimal.Zero
                    RowRighe("ScontoPerc") = String.Empty
                    ' This layout carries no discounts or surcharges, so net cost equals the file
                    ' amount and the discount and surcharge columns are zero or empty.
                    RowRighe("CostoNettoSconti") = ImportoLordo
                    RowRighe("Costo") = ImportoLordo
                    RowRighe("IDUnitaMisuraAcq") = IDMisuraAcq
                    RowRighe("Quantita") = Qta
                    RowRighe("QtaMisura") = Decimal.Zero
                    RowRighe("FLEsportato") = False
                    RowRighe("Nota") = String.Empty
                    RowRighe("InfoExport") = String.Empty
                    RowRighe("TimeStampCol") = Nothing
                    Me._dsDocAcq.Tables("DocAcqRighe").Rows.Add(RowRighe)
                End If

            Loop
        Finally
            ' sr is assigned before the Try, so this check only guards the Dispose call.
            If sr IsNot Nothing Then
                sr.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads a fixed-width file where each non-empty line is an item carrying its document type
    ''' (column 6), number (7-12) and date (13-20). A new header is created whenever number or date
    ''' differs from the previous line's header, and the table is not searched. Lines of one
    ''' document must therefore be adjacent to share a header; the same number appearing again later
    ''' gets a second header.
    ''' </summary>
    Private Sub ReadDocBirImport(ByVal FullFileName As String)
        Dim sLine As String
        Dim RowTest As DataRow = Nothing
        Dim RowRighe As DataRow
        Dim sNumero As String
        Dim dData As DateTime
        Dim CodArtForn As String
        Dim Descrizione As String
        Dim CodVendita As String
        Dim ImportoLordo As Decimal
        Dim Qta As Integer
        Dim AliquotaIVA As Decimal
        Dim PzConf As Integer
        Dim IDMisure As Integer
        ' Kept open for the whole file because the unit of measure is looked up per line; the
        ' outer Finally disposes it after the reader is closed.
        Dim UMMan As New UnitaMisura(_DBParams)
        Try
            Using SR As StreamReader = New StreamReader(FullFileName)

                Do
                    sLine = SR.ReadLine
                    If sLine Is Nothing Then
                        Exit Do
                    End If

                    If Not String.IsNullOrEmpty(sLine) Then
                        ' The number is trimmed, so padding spaces do not affect the comparison
                        ' with the previous header.
                        sNumero = sLine.Substring(7, 6).Trim
                        dData = DateTime.ParseExact(sLine.Substring(13, 8).Trim(), "yyyyMMdd", CultureInfo.InvariantCulture)

                        ' The document type is not compared here. Adjacent documents with the same
                        ' number and date but different type letters share the first one's header.
                        If RowTest Is Nothing OrElse
                           RowTest("Numero").ToString <> sNumero OrElse
                           CDate(RowTest("Data")) <> dData Then

                            RowTest = Me._dsDocAcq.Tables("DocAcqTestata").NewRow
                            RowTest("IDDocAcqTestata") = GetTemporaryID()
                            RowTest("IDPV") = _IDPV
                            RowTest("IDFornitore") = _IDFornitore
                            RowTest("CodIDMercato") = String.Empty
                            RowTest("CodStato") = CType(Enumerati.DocAcqTestata_Stato.DaOrdinare, Enumerati.DocAcqTestata_Stato).ToString("D")
                            ' F maps to Fattura, B to BollaOmaggio and N to Reso; any other letter
                            ' leaves CodTipo unassigned on the new row.
                            Select Case sLine.Substring(6, 1).Trim
                                Case "F"
                                    RowTest("CodTipo") = CType(Enumerati.DocAcqTestata_Tipo.Fattura, Enumerati.DocAcqTestata_Tipo).ToString("D")
                                Case "B"
                                    RowTest("CodTipo") = CType(Enumerati.DocAcqTestata_Tipo.BollaOmaggio, Enumerati.DocAcqTestata_Tipo).ToString("D")
                                Case "N"
                                    RowTest("CodTipo") = CType(Enumerati.DocAcqTestata_Tipo.Reso, Enumerati.DocAcqTestata_Tipo).ToString("D")
                            End Select

                            RowTest("Numero") = sNumero
                            RowTest("Data") = dData
                            RowTest("DataMov") = dData

                            RowTest("SubTotCostoAggPerc") = _FornitorePV.DocAcqCostoAggPerc
                            RowTest("SubTotCostoAggVal") = _FornitorePV.DocAcqCostoAggVal
                            RowTest("SubTotScontoPerc") = _FornitorePV.DocAcqScontoPerc
                            RowTest("SubTotScontoVal") = _FornitorePV.DocAcqScontoVal
                            RowTest("SpeseTrasportoPerc") = _FornitorePV.DocAcqSpeseTrasportoPerc
                            RowTest("SpeseTrasportoVal") = _FornitorePV.DocAcqSpeseTrasportoVal

                            RowTest("SpeseTrasportoIVA") = Decimal.Zero
                            RowTest("FLMultiForn") = False
                            RowTest("DataTrasmissione") = New Date(1900, 1, 1)
                            RowTest("Nota") = String.Empty
                            RowTest("TimeStampCol") = Nothing
                            Me._dsDocAcq.Tables("DocAcqTestata").Rows.Add(RowTest)

                        End If

                        ' Item layout by zero-based start and length: supplier code 41/15,
                        ' description 56/50, free-goods flag 106/1, quantity 107/7, line amount
                        ' 124/10, VAT rate 134/2, sale code 136/13, optional pieces per pack
                        ' 149/3.
                        CodArtForn = sLine.Substring(41, 15).Trim
                        Descrizione = sLine.Substring(56, 50).Trim
                        AliquotaIVA = Decimal.Parse(sLine.Substring(134, 2).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)

                        ' Quantity is a whole number; NumberStyles.Any accepts surrounding spaces,
                        ' and the current culture applies.
                        Qta = Integer.Parse(sLine.Substring(107, 7), NumberStyles.Any)
                        ImportoLordo = Decimal.Parse(sLine.Substring(124, 10).Trim, NumberStyles.Any, CultureInfo.InvariantCulture)
                        ' The field is the line total with three implied decimals, turned into a
                        ' unit cost: raw 10000 gives 10, and with Qta 3 that is 3.3333…, rounded
                        ' to 3.333. A zero quantity makes Decimal.Divide throw
                        ' DivideByZeroException, which leaves the method.
                        ImportoLordo = Decimal.Round(Decimal.Divide(Decimal.Divide(ImportoLordo, 1000D), Qta), 3, MidpointRounding.AwayFromZero)
                        ' Records shorter than 152 characters have no pieces-per-pack field, and 1
                        ' is used.
                        If sLine.Length >= 152 Then
                            PzConf = Integer.Parse(sLine.Substring(149, 3))
                        Else
                            PzConf = 1
                        End If
                        ' More than one piece per pack selects the unit with symbol CT, otherwise
                        ' PZ; the lookup runs again for every line.
                        If PzConf > 1 Then
                            IDMisure = UMMan.GetItemIDBySigla("CT")
                        Else
                            IDMisure = UMMan.GetItemIDBySigla("PZ")
                        End If

                        CodVendita = sLine.Substring(136, 13).Trim

                        ' The sale code is always a lookup key here, with no barcode check as in
                        ' ReadDocVitulano, and a newly created article gets 1 as pieces per pack
                        ' rather than PzConf.
                        Me.InitAnagArt(CodArtForn, {CodVendita}, 1)
                        If Me._Articolo.ID = -1 Then
                            Me.CreaArticoloNonCensito(CodArtForn, {CodVendita}, Descrizione, AliquotaIVA, ImportoLordo, 1, -1, Decimal.Zero, Enumerati.Articolo_TipoVend.VendibileNoLettura, -1)
                        End If

                        RowRighe = Me._dsDocAcq.Tables("DocAcqRighe").NewRow
                        RowRighe("IDDocAcqTestata") = RowTest("IDDocAcqTestata")
                        RowRighe("NumRiga") = GetNumRiga()
                        RowRighe("CodTipo") = CType(Enumerati.DocAcqRiga_Tipo.Normale, Enumerati.DocAcqRiga_Tipo).ToString("D")
                        RowRighe("IDArt") = Me._Articolo.ID
                        RowRighe("IDFornitore") = Me._IDFornitore
                        RowRighe("IDDeposito") = -1
                        RowRighe("CodArtForn") = CodArtForn
                        RowRighe("CodVendita") = CodVendita
                        RowRighe("CodLetturaTerm") = String.Empty
                        RowRighe("QtaConf") = Me._Articolo.QtaConf
                        RowRighe("Descrizione") = Descrizione
                        RowRighe("IDUnitaMisura") = Me._Articolo.IDUnitaMisuraConf
                        ' PezziCartone is the file value, not _ArticoloFornitore as in the other
                        ' two readers.
                        RowRighe("PezziCartone") = PzConf
                        RowRighe("AliquotaIVA") = AliquotaIVA
                        RowRighe("FLOrdinabile") = True
                        RowRighe("CodTipoListino") = CType(Enumerati.DocAcqRiga_TipoPrezzo.NonDefinito, Enumerati.DocAcqRiga_TipoPrezzo).ToString("D")
                        RowRighe("CostoAggVal") = Decimal.Zero
                        RowRighe("CostoAggPerc") = Decimal.Zero
                        RowRighe("ScontoVal") = Decimal.Zero
                        RowRighe("ScontoPerc") = String.Empty
                        RowRighe("CostoNettoSconti") = ImportoLordo
                        RowRighe("Costo") = ImportoLordo
                        RowRighe("IDUnitaMisuraAcq") = IDMisure
                        RowRighe("Quantita") = Qta
                        RowRighe("QtaMisura") = Decimal.Zero
                        RowRighe("FLEsportato") = False

                        ' N means a normal line; any other character, including a space, marks the
                        ' line as Omaggio.
                        If sLine.Substring(106, 1).ToUpper = "N" Then
                            RowRighe("CodOmaggio") = CType(Enumerati.DocAcqRiga_TipoOmaggio.Normale, Enumerati.DocAcqRiga_TipoOmaggio).ToString("D")
                        Else
                            RowRighe("CodOmaggio") = CType(Enumerati.DocAcqRiga_TipoOmaggio.Omaggio, Enumerati.DocAcqRiga_TipoOmaggio).ToString("D")
                        End If

                        RowRighe("Nota") = String.Empty
                        RowRighe("InfoExport") = String.Empty
                        RowRighe("TimeStampCol") = Nothing
                        Me._dsDocAcq.Tables("DocAcqRighe").Rows.Add(RowRighe)


                    End If

                Loop
            End Using
        Finally
            If UMMan IsNot Nothing Then
                UMMan.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads a pipe-separated file whose first field is the record type: 01 opens or reuses a
    ''' header, 02 adds a line to the current header, and other types are ignored. RigaGenericaTest
    ''' holds the current header across records, so 02 records before any 01 are dropped. A missing
    ''' field throws IndexOutOfRangeException and a malformed number or date throws FormatException;
    ''' rows already added are not removed here.
    ''' </summary>
    Private Sub ReadTPDocCliente(ByVal FullFileName As String)

        Dim sLine As String
        Dim TPDocType As Enumerati.DocAcqTestata_Tipo
        Dim TPRecord As String
        Dim TPRecords As String()
        Dim sNumero As String
        Dim dData As DateTime
        Dim RigaGenericaTest As DataRow = Nothing
        Dim RowRighe As DataRow
        Dim CodArtForn As String
        Dim CodVendita As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim CostoLordo As Decimal
        Dim IDMisuraAcq As Integer
        Dim UMMan As New UnitaMisura(_DBParams)
        Try
            ' Decoded as UTF-8; the False argument only concerns emitting a byte order mark when
            ' writing.
            Using sr As StreamReader = New StreamReader(FullFileName, New System.Text.UTF8Encoding(False))
                Do

                    sLine = sr.ReadLine
                    If sLine Is Nothing Then
                        Exit Do
                    End If

                    If Not String.IsNullOrEmpty(sLine) Then

                        ' Split on every pipe with no quoting, so a pipe inside a text field would
                        ' shift all the fields after it.
                        TPRecords = sLine.Split("|"c)
                        TPRecord = TPRecords(0)
                        Select Case TPRecord
                            Case "01"
                                'Testate

                                'Recupero i dati del record
                                sNumero = TPRecords(3).Trim.TrimStart("0"c)
                                ' The number is field 3 without leading zeros, plus "/" and field
                                ' 4 when that is not blank: "000123" and "A" give "123/A".
                                If Not String.IsNullOrEmpty(TPRecords(4).Trim) Then
                                    sNumero &= ("/" & TPRecords(4).Trim)
                                End If
                                ' Field 5 holds the date in yyyyMMdd form.
                                dData = DateTime.ParseExact(TPRecords(5).Trim, "yyyyMMdd", CultureInfo.InvariantCulture)
                                ' Field 2 selects the type: 2 BollaOmaggio, 3 Fattura, 5 Reso. Any
                                ' other value keeps TPDocType from the previous header record, or
                                ' its default of 0 on the first; a non-numeric value throws.
                                Select Case Short.Parse(TPRecords(2))
                                    Case 2
                                        TPDocType = Enumerati.DocAcqTestata_Tipo.BollaOmaggio
                                    Case 3
                                        TPDocType = Enumerati.DocAcqTestata_Tipo.Fattura
                                    Case 5
                                        TPDocType = Enumerati.DocAcqTestata_Tipo.Reso
                                End Select

                                'Se il numero documento e la data sono uguali ad uno precedente e vengono inseriti 
                                ' più record con note, salto la scrittura per non duplicarle.
                                If RigaGenericaTest IsNot Nothing AndAlso RigaGenericaTest("Numero").ToString = sNumero AndAlso
                                   CDate(RigaGenericaTest("Data")) = dData Then
                                    If RigaGenericaTest("Data").ToString = TPDocType.ToString("D") Then
                                        Continue Do
                                    End If
                                End If

                                'Controllo Testata Esistente
                                If Me._dsDocAcq.Tables("DocAcqTestata").Rows.Count > 0 Then
                                    ' Unlike ReadDocVitulano, the scan matches CodTipo as well, so
                                    ' same-numbered documents of different type get separate
                                    ' headers. A matched header is reused as is, and its totals
                                    ' are not read again.
                                    RigaGenericaTest = Nothing
                                    For I = 0 To Me._dsDocAcq.Tables("DocAcqTestata").Rows.Count - 1
                                        With Me._dsDocAcq.Tables("DocAcqTestata").Rows(I)
                                            If .Item("Numero").ToString = sNumero AndAlso
                                               CDate(.Item("Data")) = dData AndAlso
                                               .Item("CodTipo").ToString = TPDocType.ToString("D") Then

                                                RigaGenericaTest = Me._dsDocAcq.Tables("DocAcqTestata").Rows(I)
                                                Exit For
                                            End If
                                        End With
                                    Next
                                End If

                                'Se non la trovo nella tabella temporanea, la inserisco,
                                ' altrimenti inserisco direttamente le righe.
                                If RigaGenericaTest Is Nothing Then
                                    RigaGenericaTest = Me._dsDocAcq.Tables("DocAcqTestata").NewRow
                                    RigaGenericaTest("IDDocAcqTestata") = GetTemporaryID()
                                    RigaGenericaTest("IDPV") = _IDPV
                                    RigaGenericaTest("IDFornitore") = _IDFornitore
                                    RigaGenericaTest("CodIDMercato") = String.Empty
                                    RigaGenericaTest("CodStato") = CType(Enumerati.DocAcqTestata_Stato.DaOrdinare, Enumerati.DocAcqTestata_Stato).ToString("D")
                                    RigaGenericaTest("CodTipo") = TPDocType.ToString("D")
                                    RigaGenericaTest("Numero") = sNumero
                                    RigaGenericaTest("Data") = dData
                                    RigaGenericaTest("DataMov") = dData

                                    ' Subtotal surcharges and discounts are zero for this layout;
                                    ' nothing is taken from _FornitorePV.
                                    RigaGenericaTest("SubTotCostoAggPerc") = Decimal.Zero
                                    RigaGenericaTest("SubTotCostoAggVal") = Decimal.Zero
                                    RigaGenericaTest("SubTotScontoPerc") = Decimal.Zero
                                    RigaGenericaTest("SubTotScontoVal") = Decimal.Zero
                                    RigaGenericaTest("SpeseTrasportoPerc") = Decimal.Zero
                                    ' Fields 6 to 9 are in hundredths: transport cost, transport
                                    ' VAT, taxable amount and tax, so "1550" becomes 15.50.
                                    ' Decimal.Parse has no culture argument here, so the current
                                    ' culture applies.
                                    RigaGenericaTest("SpeseTrasportoVal") = Decimal.Divide(Decimal.Parse(TPRecords(6)), 100D)

                                    RigaGenericaTest("SpeseTrasportoIVA") = Decimal.Divide(Decimal.Parse(TPRecords(7)), 100D)
                                    RigaGenericaTest("Imponibile") = Decimal.Divide(Decimal.Parse(TPRecords(8)), 100D)
                                    RigaGenericaTest("Imposta") = Decimal.Divide(Decimal.Parse(TPRecords(9)), 100D)

                                    RigaGenericaTest("FLMultiForn") = False
                                    RigaGenericaTest("DataTrasmissione") = New Date(1900, 1, 1)
                                    RigaGenericaTest("Nota") = String.Empty
                                    RigaGenericaTest("TimeStampCol") = Nothing

                                    Me._dsDocAcq.Tables("DocAcqTestata").Rows.Add(RigaGenericaTest)
                                End If

                            ' A 02 record attaches to whatever header RigaGenericaTest holds,
                            ' which is the one from the nearest preceding 01 record.
                            Case "02"
                                'Righe

                                'Evito che possano arrivare righe senza trasmissione del padre...
                                If RigaGenericaTest IsNot Nothing Then

                                    Descrizione = TPRecords(4).Trim
                                    ' VAT is in hundredths, so "2200" is 22. Cost is in
                                    ' ten-thousandths rounded to three decimals, so "123456" is
                                    ' 12.3456, stored as 12.346.
                                    AliquotaIVA = Decimal.Divide(Decimal.Parse(TPRecords(5), NumberStyles.Any, CultureInfo.InvariantCulture), 100D)
                                    CostoLordo = Decimal.Round(Decimal.Divide(Decimal.Parse(TPRecords(6)), 10000D), 3, MidpointRounding.AwayFromZero)

                                    ' Only type 1 records carry an article: supplier code in field
                                    ' 2, sale code in 3, pieces per pack in 7 and unit symbol in
                                    ' 8.
                                    If TPRecords(1).Equals("1") Then

                                        CodArtForn = TPRecords(2).Trim
                                        CodVendita = TPRecords(3).Trim
                                        ' The unit symbol is uppercased before the lookup; when
                                        ' GetItemIDBySigla returns -1 for it, the PZ unit is used
                                        ' instead.
                                        IDMisuraAcq = UMMan.GetItemIDBySigla(TPRecords(8).ToUpper.Trim)
                                        If IDMisuraAcq = -1 Then
                                            IDMisuraAcq = UMMan.GetItemIDBySigla("PZ")
                                        End If
                                        Me.InitAnagArt(CodArtForn, {CodVendita}, 1)
                                        If Me._Articolo.ID = -1 Then
                                            ' Field 7 is parsed only when a new article has to be
                                            ' created.
                                            Me.CreaArticoloNonCensito(CodArtForn, {CodVendita}, Descrizione, AliquotaIVA, CostoLordo, Integer.Parse(TPRecords(7)), -1, Decimal.Zero, Enumerati.Articolo_TipoVend.VendibileNoLettura, -1)
                                        End If
                                    Else
                                        'Non inserisco semplicemente niente.
                                        Me._Articolo.SetDefault()
                                        ' Records of type 2 and 3 skip the article lookup. The row
                                        ' then takes IDArt, QtaConf and IDUnitaMisura from
                                        ' _Articolo after SetDefault, with empty codes and a
                                        ' purchase unit of -1.
                                        CodArtForn = String.Empty
                                        CodVendita = String.Empty
                                        IDMisuraAcq = -1
                                    End If

                                    RowRighe = Me._dsDocAcq.Tables("DocAcqRighe").NewRow
                                    RowRighe("IDDocAcqTestata") = RigaGenericaTest("IDDocAcqTestata")
                                    RowRighe("NumRiga") = GetNumRiga()
                                    ' Field 13 is the free-goods flag: 0 normal, 1 Omaggio, 2
                                    ' Campione; any other value, including empty, counts as
                                    ' normal. The field must still be present, since reading index
                                    ' 13 of a shorter array throws.
                                    Select Case TPRecords(13)
                                        Case "0"
                                            RowRighe("CodOmaggio") = CType(Enumerati.DocAcqRiga_TipoOmaggio.Normale, Enumerati.DocAcqRiga_TipoOmaggio).ToString("D") 'Riga normale
                                        Case "1"
                                            RowRighe("CodOmaggio") = CType(Enumerati.DocAcqRiga_TipoOmaggio.Omaggio, Enumerati.DocAcqRiga_TipoOmaggio).ToString("D") 'Riga omaggio
                                        Case "2"
                                            RowRighe("CodOmaggio") = CType(Enumerati.DocAcqRiga_TipoOmaggio.Campione, Enumerati.DocAcqRiga_TipoOmaggio).ToString("D") 'Riga campione
                                        Case Else
                                            'Il campo non è obbligatorio, quindi supporto il formato precedente
                                            RowRighe("CodOmaggio") = CType(Enumerati.DocAcqRiga_TipoOmaggio.Normale, Enumerati.DocAcqRiga_TipoOmaggio).ToString("D")
                                    End Select
                                    ' Field 1 also sets the row type: 1 Normale, 2 CessaD, 3
                                    ' Descrittiva; other values leave CodTipo unassigned.
                                    Select Case TPRecords(1)
                                        Case "1"
                                            RowRighe("CodTipo") = CType(Enumerati.DocAcqRiga_Tipo.Normale, Enumerati.DocAcqRiga_Tipo).ToString("D")
                                        Case "2"
                                            RowRighe("CodTipo") = CType(Enumerati.DocAcqRiga_Tipo.CessaD, Enumerati.DocAcqRiga_Tipo).ToString("D")
                                        Case "3"
                                            RowRighe("CodTipo") = CType(Enumerati.DocAcqRiga_Tipo.Descrittiva, Enumerati.DocAcqRiga_Tipo).ToString("D")
                                    End Select
                                    RowRighe("IDArt") = Me._Articolo.ID
                                    RowRighe("IDFornitore") = Me._IDFornitore
                                    RowRighe("IDDeposito") = -1
                                    RowRighe("CodArtForn") = CodArtForn
                                    RowRighe("CodVendita") = CodVendita
                                    RowRighe("CodLetturaTerm") = String.Empty
                                    RowRighe("QtaConf") = Me._Articolo.QtaConf
                                    RowRighe("Descrizione") = Descrizione
                                    RowRighe("IDUnitaMisura") = Me._Articolo.IDUnitaMisuraConf
                                    RowRighe("PezziCartone") = Me._ArticoloFornitore.PezziCartone
                                    RowRighe("AliquotaIVA") = AliquotaIVA
                                    RowRighe("FLOrdinabile") = True
                                    RowRighe("CodTipoListino") = CType(Enumerati.DocAcqRiga_TipoPrezzo.NonDefinito, Enumerati.DocAcqRiga_TipoPrezzo).ToString("D")
                                    RowRighe("Costo") = CostoLordo
                                    RowRighe("ScontoVal") = Decimal.Zero
                                    RowRighe("ScontoPerc") = String.Empty
                                    RowRighe("CostoAggVal") = Decimal.Zero
                                    RowRighe("CostoAggPerc") = Decimal.Zero
                                    RowRighe("CostoNettoSconti") = CostoLordo
                                    RowRighe("IDUnitaMisuraAcq") = IDMisuraAcq
                                    ' Field 9 is the quantity as written, while field 10,
                                    ' QtaMisura, is in thousandths, so "2500" gives 2.5.
                                    RowRighe("Quantita") = Decimal.Parse(TPRecords(9))
                                    RowRighe("QtaMisura") = Decimal.Divide(Decimal.Parse(TPRecords(10)), 1000D)
                                    RowRighe("FLEsportato") = False
                                    RowRighe("Nota") = String.Empty
                                    RowRighe("InfoExport") = String.Empty
                                    RowRighe("TimeStampCol") = Nothing
                                    Me._dsDocAcq.Tables("DocAcqRighe").Rows.Add(RowRighe)

                                End If

                        End Select
                    End If

                Loop
            End Using
        Finally
            ' Runs after the Using block has closed the reader, whether or not a record failed to
            ' parse.
            If UMMan IsNot Nothing Then
                UMMan.Dispose()
            End If
        End Try
    End Sub

#End Region

End Class
