' Turns store master-data DataSets into flat records for point-of-sale and e-commerce exchange.
' Each GetRecord method formats one DataRow, or a set of rows, as a line of pipe-terminated fields
' led by a two-digit record type. Amounts become truncated scaled integers and dates become
' yyyyMMdd. Execute appends lookup, article, offer, coupon and centralization records to
' TPVariazioni.txt in a store folder under PathExport. ExportInfoECommerce writes a text, XML or
' CSV feed chosen by TipoECommerce. PuntoVendita and IDsRepartiEsclusi must be set first, several
' methods rewrite CodStato on the rows they export, and Execute's first offer pass collects
' article IDs that its later offer pass reads.
#Region "Imports"

Imports System.IO
Imports System.Text
Imports Sydadex.DB.SqlServer
Imports Sydadex.Anag
Imports System.Globalization
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange.OperazioniCentralizzazione
Imports System.Xml

#End Region

''' <summary>
''' Holds the target store, the excluded cash departments, the export root and the change DataSets.
''' Callers set these properties and then run Execute or ExportInfoECommerce, which read them
''' through the record builders below.
''' </summary>
Public Class ExportTPVariazioni
    ''' <summary>
    ''' Selects the e-commerce feed format in ExportInfoECommerce; None, or any value without a Case
    ''' there, writes nothing.
    ''' </summary>
    Public Enum TipoECommerce As Short
        None = 0
        Generico
        MagentoCMD
        WooCommerceSL
    End Enum

    ''' <summary>
    ''' Connection parameters received by the constructor and used to open the PuntiVendita,
    ''' OperazioniCentralizzazione and ArtImgEComm helpers; only read after construction.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Target store. Its ID is matched against IDPV and the pipe lists in IDPVAttivazione,
    ''' IDClusterPrezzi picks the price rows and offers, Codice names the export folder and matches
    ''' supplier rows, and TPVariazioniCodVersione chooses the article price layout. It must be set
    ''' before Execute or any record method that reads it.
    ''' </summary>
    Public Property PuntoVendita As PuntiVendita.PuntoVendita
    ''' <summary>
    ''' Cash-department IDs held as strings and compared with IDRepartoCassa.ToString; an article
    ''' whose department is listed is not written. It must not be Nothing when Execute runs, since
    ''' Array.IndexOf throws on a Nothing array.
    ''' </summary>
    Public Property IDsRepartiEsclusi As String()
    ''' <summary>
    ''' Root folder for every export. Each store gets a subfolder named by its code padded on the
    ''' left with zeros to eight characters, so code 123 becomes 00000123.
    ''' </summary>
    Public Property PathExport As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Flussi")
    ''' <summary>
    ''' Changed articles. Execute reads its Articolo table, writing only rows whose Selection flag
    ''' is true, and follows the child relations for cash codes, scale codes, bills of sale, HoReCa
    ''' settings and suppliers; Nothing skips that section.
    ''' </summary>
    Public Property VarArt As DataSet = Nothing
    ''' <summary>
    ''' Offers. Execute reads the OffertaTestata rows whose state is in its three-state filter and
    ''' reaches details and their articles through child relations; Nothing skips both offer passes.
    ''' </summary>
    Public Property VarOfferte As DataSet = Nothing
    ''' <summary>
    ''' Coupons. Execute examines every row of its Coupon table and reaches messages, thresholds,
    ''' benefit values, articles, departments and card categories as child rows; Nothing skips the
    ''' section.
    ''' </summary>
    Public Property VarCoupons As DataSet = Nothing
    ''' <summary>
    ''' Secondary lookups such as departments, categories, classes, producers, label layouts,
    ''' suppliers and HoReCa tables, written at the head of the file by Execute; Nothing skips them.
    ''' </summary>
    Public Property VarAnagArtSecondarie As DataSet = Nothing
    Public Property InfoFidelity As DataSet = Nothing

    ''' <summary>
    ''' Builds the 00 record for one article. It writes codes, descriptions with pipes replaced by
    ''' spaces, quantities and rates as truncated scaled integers, the store's seven price fields,
    ''' label layouts, stock, HoReCa values and the bare image file name. Fields are positional, so
    ''' every branch writes the same number of them. The row must carry the Articoli_PrezziVendita
    ''' relation.
    ''' </summary>
    Public Function GetRecordArticolo(Articolo As DataRow) As String
        Dim Ret As New StringBuilder(400)
        Dim Row As DataRow
        Dim Rows As DataRow()
        Dim RowsCount As Integer
        Dim I As Integer

        ' Scaling keeps decimals out of the text: quantities are multiplied by 1000 and rates or
        ' amounts by 100, then truncated toward zero. QtaConf 1.2345 becomes 1234, AliquotaIVA 22
        ' becomes 2200 and -1.2345 becomes -1234.
        With Ret
            .Clear()
            'Tipo Record
            .Append("00|")
            'Codice
            .Append(Articolo("Codice").ToString & "|")
            'Stato
            .Append(Articolo("CodStato").ToString & "|")
            'Descrizione
            .Append(Articolo("Descrizione").ToString.Replace("|", Space(1)).Trim & "|")
            'Descrizione Breve
            .Append(Articolo("DescrBreve").ToString.Replace("|", Space(1)).Trim & "|")
            'Tip Vend Art
            .Append(Articolo("CodTipoVendArt").ToString.Trim & "|")
            'Unit Misura Conf
            .Append(Articolo("CodUnitaMisuraConf").ToString.Trim & "|")
            'Qta Conf
            .Append(Math.Truncate((CDec(Articolo("QtaConf")) * 1000)).ToString & "|")
            'A iva
            .Append(Articolo("CodAliquotaIVA").ToString.Trim & "|")
            'Aliquota Iva
            .Append(Math.Truncate((CDec(Articolo("AliquotaIVA")) * 100)).ToString & "|")
            'CodGruppoArticoli
            .Append(Articolo("CodGruppoArticoli").ToString.Trim & "|")
            'CodCategoria
            .Append(Articolo("CodCategoria").ToString.Trim & "|")
            'CodClasse
            .Append(Articolo("CodClasse").ToString.Trim & "|")
            'CodSottoClasse
            .Append(Articolo("CodSottoClasse").ToString.Trim & "|")
            'CodRepartoCassa
            .Append(Articolo("CodRepartoCassa").ToString.Trim & "|")
            ' Only the first price row for the store's cluster is used. If there is none, the
            ' seven price fields are written empty, so every later field keeps its place.
            Rows = Articolo.GetChildRows("Articoli_PrezziVendita")
            ' GetUpperBound on an empty array is -1, so the loop below runs zero times when the
            ' article has no price rows.
            RowsCount = Rows.GetUpperBound(0)
            For I = 0 To RowsCount
                Row = Rows(I)
                ' The cluster ID is compared as an integer with the store's cluster. The first
                ' matching row wins because of the Exit For below.
                If CInt(Row("IDClusterPrezzi")) = _PuntoVendita.IDClusterPrezzi Then
                    ' The version code decides which columns fill the seven price fields. For
                    ' TpVariazioni_99_9_99_999 the first field comes from PrezzoVend2 and four
                    ' cost fields are fixed zeros. Otherwise the fields come from PrezzoAcq and
                    ' PrezzoVendIvato2 to PrezzoVendIvato5. Both branches write seven fields, as
                    ' does the empty fallback.
                    If PuntoVendita.TPVariazioniCodVersione = PuntoVendita_VerTPVariazioni.TpVariazioni_99_9_99_999 Then
                        'Prezzo di Vendita
                        .Append(Math.Truncate((CDec(Row("PrezzoVend2")) * 1000)).ToString & "|")
                        'Prezzo di Acquisto
                        .Append(Math.Truncate((CDec(Row("PrezzoVendIvato")) * 100)).ToString & "|")
                        'Prezzo Acquisto RSP
                        .Append("0|")
                        'Costo Azienda
                        .Append("0|")
                        'Costo Logistica
                        .Append("0|")
                        'Costo Amm Fisso
                        .Append("0|")
                        'Codice Stato Assortimento
                        .Append(Row("CodStatoAssortimento").ToString.Trim & "|")
                    Else
                        'Prezzo di Vendita
                        .Append(Math.Truncate((CDec(Row("PrezzoAcq")) * 1000)).ToString & "|")
                        'Prezzo di Acquisto
                        .Append(Math.Truncate((CDec(Row("PrezzoVendIvato")) * 100)).ToString & "|")
                        'Prezzo Acquisto RSP
                        .Append(Math.Truncate((CDec(Row("PrezzoVendIvato2")) * 100)).ToString & "|")
                        'Costo Azienda
                        .Append(Math.Truncate((CDec(Row("PrezzoVendIvato3")) * 100)).ToString & "|")
                        'Costo Logistica
                        .Append(Math.Truncate((CDec(Row("PrezzoVendIvato4")) * 100)).ToString & "|")
                        'Costo Amm Fisso
                        .Append(Math.Truncate((CDec(Row("PrezzoVendIvato5")) * 100)).ToString & "|")
                        'Codice Stato Assortimento
                        .Append(Row("CodStatoAssortimento").ToString.Trim & "|")
                    End If
                    Exit For
                End If
            Next
            If I > RowsCount Then .Append("|||||||")
            'Codice Slayout Etichetta Standard
            .Append(Articolo("CodiceLayoutEtichettaStandard").ToString.Trim & "|")
            'Codice Slayout Etichetta Offerta
            .Append(Articolo("CodiceLayoutEtichettaOfferta").ToString.Trim & "|")
            'Codice Slayout Etichetta Produttore
            .Append(Articolo("CodiceLayoutEtichettaProdotto").ToString.Trim & "|")
            'Unit Misura Acq - Se Default Vuoto
            Dim CodUMAcq = CInt(Articolo("CodUnitaMisuraAcq"))
            ' A zero unit code is written as an empty field rather than as 0, so code 5 gives "5|"
            ' and code 0 gives "|".
            If CodUMAcq <> 0 Then
                .Append(CodUMAcq.ToString.Trim & "|")
            Else
                .Append("|")
            End If
            'Ultimo Cod Cassa
            .Append(Articolo("UltimoCodiceCassa").ToString.Trim & "|")
            'Giacenza
            .Append(CInt(Articolo("QtaGiacenza")).ToString.Trim & "|")
            'Giacenza UMI
            .Append(Math.Truncate((CDec(Articolo("QtaMisuraGiacenza")) * 1000)).ToString.Trim & "|")
            'Produttore
            .Append(Articolo("CodProduttore").ToString.Trim & "|")
            'Provenienza
            .Append(Articolo("CodProvenienza").ToString.Trim & "|")
            'Composizione
            .Append(Articolo("CodComposizione").ToString.Trim & "|")


            ' Holds the trimmed PathImmagine value and then only its file name for the last field.
            Dim ArtConsWarning As String
            'Codice Tipo Art HoReCa
            .Append(Articolo("HoReCaCodTipoArt").ToString.Trim & "|")
            'Codice Variante HoReCa
            .Append(Articolo("HoReCaCodiceVariante").ToString.Trim & "|")
            'Codice Tipo Variante HoReCa
            .Append(Articolo("HoReCaCodTipoVariante").ToString.Trim & "|")
            'Codice Variante HoReCa Incremento
            .Append(Math.Truncate((CDec(Articolo("HoReCaVarianteIncremento")) * 100)).ToString & "|")
            'Codice Variante HoReCa Decremento
            .Append(Math.Truncate((CDec(Articolo("HoReCaVarianteDecremento")) * 100)).ToString & "|")
            'FLag Preferiti HoReCa
            .Append(If(CBool(Articolo("HoReCaHoReCaPreferiti")), "1", "0") & "|")
            'Immagine
            '  Serve che venga passato solo il nome file
            ArtConsWarning = Articolo("PathImmagine").ToString.Trim
            ' Only the file name goes into the record, so img\a.jpg is written as a.jpg; the image
            ' file itself is copied separately by ExportImmagineArt. An empty path stays empty and
            ' skips GetFileName.
            If Not String.IsNullOrEmpty(ArtConsWarning) Then ArtConsWarning = Path.GetFileName(ArtConsWarning)
            .Append(ArtConsWarning & "|")
        End With

        ' Returns a single line without a terminator; the callers add it with WriteLine.
        Return Ret.ToString
    End Function

    ''' <summary>
    ''' Builds one 01 record per cash-code row, in input order. After formatting each row it sets
    ''' that row's CodStato to DaNonEsportare, so the record carries the state the row had before
    ''' this call. An empty input gives an empty array.
    ''' </summary>
    Public Function GetRecordCodiciCassa(CodiciCassa() As DataRow) As String()

        ' One builder is reused for every row; Clear at the start of each pass drops the previous
        ' record.
        Dim Ret As New StringBuilder(400)
        ' Starts as a zero-length array so that GetUpperBound returns -1 and the first ReDim
        ' Preserve makes room for exactly one element.
        Dim RetArray As String() = New String() {}
        Dim Row As DataRow

        For Each Row In CodiciCassa
            With Ret
                .Clear()
                'Tipo Record
                .Append("01|")
                'Codice Art
                .Append(Row("CodArt").ToString & "|")
                'Codice
                .Append(Row("Codice").ToString & "|")
                'Cod Tipo
                .Append(Row("CodTipo").ToString & "|")
                'Stato
                .Append(Row("CodStato").ToString & "|")
                'Descrizione
                .Append(Row("Descrizione").ToString.Replace("|", Space(1)).Trim & "|")
                'Numero Pezzi
                .Append(Row("NumPezzi").ToString & "|")
                'Prezzo
                .Append(Math.Truncate((CDec(Row("Prezzo")) * 100)).ToString & "|")
                'Sconto Val
                .Append(Math.Truncate((CDec(Row("ScontoVal")) * 100)).ToString & "|")
                'Sconto Perc
                .Append(Math.Truncate((CDec(Row("ScontoPerc")) * 100)).ToString & "|")
                'CodiceLayoutEtichettaStandard
                .Append(Row("CodiceLayoutEtichettaStandard").ToString.Trim & "|")
                'CodiceLayoutEtichettaOfferta
                .Append(Row("CodiceLayoutEtichettaOfferta").ToString.Trim & "|")
                'CostoPunti per Fidelity Card
                .Append(CInt(Row("CostoPunti")).ToString & "|")
                'Codice Raccolta Fid per Fidelity Card
                .Append(Row("CodRaccoltaFid").ToString & "|")
                'Categoria Tessera Raccolta FID per Fidelity Card
                .Append(Row("CodCategoriaTessFid").ToString & "|")
                'Enqueue
                ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                ' The array grows by one slot per record and the new string goes into the last
                ' slot. The row's state is changed only after its text has been captured.
                RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
                'Update Stato Row
                Row("CodStato") = ArtCodiceCassa_Stato.DaNonEsportare.ToString("D")
            End With
        Next

        Return RetArray

    End Function
    ''' <summary>
    ''' Builds one 02 record per scale-code row, with ten label text lines, a traceability flag and
    ''' calibration fields. Tara is scaled by 10000, so 0.0125 becomes 125, while Prezzo and
    ''' ScontoVal are scaled by 100. As with the cash codes, each row's CodStato is set to
    ''' DaNonEsportare after its record is built.
    ''' </summary>
    Private Function GetRecordCodiciBilancia(CodiciBilancia() As DataRow) As String()

        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}
        Dim Row As DataRow

        ' Text fields here have pipes replaced by spaces but are not trimmed, so leading and
        ' trailing spaces of the column values are kept in the record.
        For Each Row In CodiciBilancia
            With Ret
                .Clear()
                'Tipo Record
                .Append("02|")
                'Codice Art
                .Append(Row("CodArt").ToString & "|")
                'Cod Art Cod Cassa
                .Append(Row("ArtCodiceCassa").ToString & "|")
                'Cod Stato
                .Append(Row("CodStato").ToString & "|")
                'Num Banco Bilancia
                .Append(Row("NumBancoBilancia").ToString & "|")
                'Codice Tipo 
                .Append(Row("CodTipo").ToString & "|")
                'Codice
                .Append(Row("Codice").ToString & "|")
                'Codice Tasto
                .Append(Row("CodTasto").ToString & "|")
                'Descrizione
                .Append(Row("Descrizione").ToString.Replace("|", Space(1)) & "|")
                'Prezzo 
                .Append(Math.Truncate((CDec(Row("Prezzo")) * 100)).ToString & "|")
                'Sconto Val
                .Append(Math.Truncate((CDec(Row("ScontoVal")) * 100)).ToString & "|")
                'Giorni Conservazione 
                .Append(Row("GGConservazione").ToString & "|")
                'Codice Layout Etichetta 
                .Append(Row("CodLayout").ToString & "|")
                'Tara
                .Append(Math.Truncate((CDec(Row("Tara")) * 10000)).ToString & "|")
                'Testo Etichetta 1 
                .Append(Row("Etichetta1").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 2 
                .Append(Row("Etichetta2").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 3 
                .Append(Row("Etichetta3").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 4 
                .Append(Row("Etichetta4").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 5 
                .Append(Row("Etichetta5").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 6 
                .Append(Row("Etichetta6").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 7 
                .Append(Row("Etichetta7").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 8 
                .Append(Row("Etichetta8").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta 9 
                .Append(Row("Etichetta9").ToString.Replace("|", Space(1)) & "|")
                'Testo Etichetta10 
                .Append(Row("Etichetta10").ToString.Replace("|", Space(1)) & "|")
                'Flag Tracciabilit
                .Append(If(CBool(Row("FLTracciabilita")), "1", "0") & "|")
                'Varieta
                .Append(Row("Varieta").ToString.Replace("|", Space(1)) & "|")
                'Origine
                .Append(Row("Origine").ToString.Replace("|", Space(1)) & "|")
                'Categoria per Calibrazione
                .Append(Row("Categoria").ToString.Replace("|", Space(1)) & "|")
                'Calibro
                .Append(Row("Calibro").ToString.Replace("|", Space(1)) & "|")
                'Enqueue
                ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                ' Same growth step as the cash codes: one slot is added per row and the record is
                ' stored before the state update.
                RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
                'Update Stato Row
                Row("CodStato") = ArtCodiceBilancia_Stato.DaNonEsportare.ToString("D")
            End With
        Next

        Return RetArray

    End Function
    ''' <summary>
    ''' Builds the 03 record with the e-commerce flag, the descriptions and the warning and removal
    ''' thresholds scaled by 1000. Carriage returns and line feeds are stripped from the extended
    ''' description so the record stays on one line of the file.
    ''' </summary>
    Public Function GetRecordInfoECommerce(Articolo As DataRow) As String
        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}

        With Ret
            .Clear()
            'Tipo Record
            .Append("03|")
            'Codice
            .Append(Articolo("Codice").ToString & "|")
            ' EComm_FLAttivo is written as 1 when true and 0 when false.
            .Append(If(CBool(Articolo("EComm_FLAttivo")), "1", "0") & "|")
            'Descrizione
            .Append(Articolo("EComm_Descrizione").ToString.Replace("|", Space(1)).Trim & "|")
            'Descrizione Estesa
            .Append(Articolo("EComm_DescrEstesa").ToString.Replace("|", Space(1)).Replace(Chr(10), String.Empty).Replace(Chr(13), String.Empty).Trim & "|")
            'Qta Warning
            .Append(Math.Truncate((CDec(Articolo("EComm_QtaSaleWarning")) * 1000)).ToString.Trim & "|")
            'Qta Remove
            .Append(Math.Truncate((CDec(Articolo("EComm_QtaSaleRemove")) * 1000)).ToString.Trim & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 07 record for one secondary e-commerce image: the article code and only the
    ''' file-name part of PathImmagine.
    ''' </summary>
    Public Function GetRecordImgECommerce(ImgEComm As DataRow) As String
        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}

        With Ret
            .Clear()
            'Tipo Record
            .Append("07|")
            'Codice Articolo
            .Append(ImgEComm("CodArt").ToString & "|")
            'PathImmagine
            .Append(Path.GetFileName(ImgEComm("PathImmagine").ToString) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds one 04 record per bill-of-sale row with the unit symbol and the quantity scaled by
    ''' 10000, so 0.25 becomes 2500. Unlike the cash and scale codes, it leaves the rows' CodStato
    ''' unchanged.
    ''' </summary>
    Private Function GetRecordDiBaVend(DiBaVend() As DataRow) As String()
        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}
        Dim Row As DataRow

        For Each Row In DiBaVend
            With Ret
                .Clear()
                'Tipo Record
                .Append("04|")
                'Codice Art
                .Append(Row("CodArt").ToString & "|")
                'Codice
                .Append(Row("Codice").ToString & "|")
                'Numero Riga
                .Append(Row("NumRiga").ToString & "|")

                'Codice Unit Misura
                .Append(Row("SiglaUM").ToString & "|")
                'Qta in UDM
                .Append(Math.Truncate((CDec(Row("Quantita")) * 10000)).ToString & "|")

                'Enqueue
                ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
            End With
        Next

        Return RetArray

    End Function
    ''' <summary>
    ''' Emits HoReCa settings for the current store only. The first row whose IDPV equals the store
    ''' ID gives one 05 record, followed by one 06 record per child row of
    ''' Articolo_ArtPVHoReCaArtComposto. Rows for other stores add nothing, and the scan stops after
    ''' the first match. With no matching row the result is empty.
    ''' </summary>
    Public Function GetRecordArtHoReCA(ArtHoReCA() As DataRow) As String()
        Dim RetArray As String() = New String() {}
        Dim Ret As New StringBuilder(400)
        Dim I As Integer
        Dim RowTesta As DataRow
        Dim RowsDett As DataRow()
        Dim RowDett As DataRow

        With Ret
            ' Cleared once before the loop. Rows for other stores append nothing, so the first
            ' matching row starts from an empty builder.
            .Clear()
            For Each RowTesta In ArtHoReCA
                I = CInt(RowTesta("IDPV"))
                If I.Equals(_PuntoVendita.ID) Then
                    .Append("05|")
                    'CodArt
                    .Append(RowTesta("CodArt").ToString & "|")
                    'CodPV
                    .Append(RowTesta("CodPV").ToString & "|")
                    'FLAttivo
                    .Append(If(CBool(RowTesta("FLAttivo")), "1", "0") & "|")
                    'FLAbilitaGestGiacenze
                    .Append(If(CBool(RowTesta("FLAbilitaGestGiacenze")), "1", "0") & "|")
                    'FLTastoColoriPersonalizzati
                    .Append(If(CBool(RowTesta("FLTastoColoriPersonalizzati")), "1", "0") & "|")
                    'TastoColoreSfondo
                    .Append(RowTesta("TastoColoreSfondo").ToString & "|")
                    'TastoColoreCarattere
                    .Append(RowTesta("TastoColoreCarattere").ToString & "|")
                    'FLPreferitiBAR
                    .Append(If(CBool(RowTesta("FLPreferitiBAR")), "1", "0") & "|")
                    'FLPreferitiTavolo
                    .Append(If(CBool(RowTesta("FLPreferitiTavoli")), "1", "0") & "|")
                    'FLPreferitiPalmari
                    .Append(If(CBool(RowTesta("FLPreferitiPalmari")), "1", "0") & "|")
                    'CodCentroPrep
                    .Append(RowTesta("HoreCaCodCentroPrep").ToString & "|")
                    'CodCentroPrep2
                    .Append(RowTesta("HoreCaCodCentroPrep2").ToString & "|")
                    'CodRepCassa
                    .Append(RowTesta("CodRepCassa").ToString & "|")
                    'CodRep
                    .Append(RowTesta("HoreCaCodReparto").ToString & "|")
                    'CodTipoCalcoloPrezzo
                    .Append(RowTesta("CodTipoCalcoloPrezzoArtCombinazione").ToString & "|")
                    'MaxGusti
                    .Append(RowTesta("MaxGustiArtCombinazione").ToString & "|")
                    'Enqueue Testata
                    ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                    ' The header is stored before the builder is cleared for the first detail.
                    RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
                    'Articolo_ArtPVHoReCaArtComposto
                    RowsDett = RowTesta.GetChildRows("Articolo_ArtPVHoReCaArtComposto")
                    For I = 0 To RowsDett.Length - 1
                        RowDett = RowsDett(I)
                        ' Each detail starts a fresh record because the header text was already
                        ' copied into the array.
                        .Clear()
                        'Tipo Record
                        .Append("06|")
                        'CodArtPadre
                        .Append(RowDett("CodArtPadre").ToString & "|")
                        'CodPV
                        .Append(RowDett("CodPV").ToString & "|")
                        'CodMenu
                        .Append(RowDett("CodSottoMenu").ToString & "|")
                        'NumRiga
                        .Append(RowDett("NumRiga").ToString & "|")
                        'codTipoEntita
                        .Append(RowDett("CodTipoEntitaAnag").ToString & "|")
                        'CodArt
                        .Append(RowDett("CodArt").ToString & "|")
                        'Enqueue Dettaglio
                        ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                        RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
                    Next
                    ' Stops at the first row for this store, so a second row with the same IDPV is
                    ' not exported.
                    Exit For
                End If
            Next
        End With

        Return RetArray

    End Function
    ''' <summary>
    ''' Builds the 10 header record for an offer. It writes codes, fidelity category and collection,
    ''' start and end dates as yyyyMMdd (eight digits, no separators), activation-days code, offer
    ''' type and promotion type.
    ''' </summary>
    Private Function GetRecordTestataOfferta(TestataOfferta As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()

            'Tipo Record
            .Append("10|")

            'Codice Offerta 
            .Append(TestataOfferta("Codice").ToString & "|")
            'Codice Stato Offerta 
            .Append(TestataOfferta("CodStato").ToString & "|")
            'Descrizione 
            .Append(TestataOfferta("Descrizione").ToString.Replace("|", Space(1)) & "|")
            'Codice Categoria Tessera Fidelity 
            .Append(TestataOfferta("CodCategoriaTessFid").ToString & "|")
            'Codice Raccolta Fid 
            .Append(TestataOfferta("CodRaccoltaFid").ToString & "|")
            'Data Inizio 
            .Append(CDate(TestataOfferta("DataInizio")).ToString("yyyyMMdd") & "|")
            'Data Fine 
            .Append(CDate(TestataOfferta("DataFine")).ToString("yyyyMMdd") & "|")
            'Codice Tipo Giorni Attivazione 
            .Append(TestataOfferta("CodGGAttivazione").ToString & "|")
            'Codice Tipo Offerta 
            .Append(TestataOfferta("CodTipoOfferta").ToString & "|")
            'Codice Tipo Promozione 
            .Append(TestataOfferta("CodPromozione").ToString & "|")
        End With
        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds one 11 record per offer detail. Article details whose IDArt is in
    ''' IDsArtOffertaEsclusi are skipped, and details of any other entity type are written
    ''' regardless of IDArt. Amounts and thresholds are scaled by 100 and truncated. Every detail
    ''' row, written or skipped, has its CodStato set to DaNonEsportare.
    ''' </summary>
    Private Function GetRecordDettaglioOfferta(CodiceOffertaTestata As String, DettaglioOfferta() As DataRow, IDsArtOffertaEsclusi() As Integer) As String()
        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}
        Dim CodTipoEntitaAnag As OffertaDettaglio_CodTipoEntitaAnag
        Dim IDArt As Integer

        For Each RowDett In DettaglioOfferta
            ' The detail's entity type is read as a Short and held as the enum so that it can be
            ' compared with Articolo.
            CodTipoEntitaAnag = CShort(RowDett("CodTipoEntitaAnag"))
            IDArt = CInt(RowDett("IDArt"))
            ' The test reduces to "not an article, or an article not in the exclusion list". With
            ' IDsArtOffertaEsclusi {12, 40}, an article detail for IDArt 40 is skipped, one for
            ' IDArt 7 is written, and a non-article detail is written whatever its IDArt.
            If CodTipoEntitaAnag <> OffertaDettaglio_CodTipoEntitaAnag.Articolo OrElse (CodTipoEntitaAnag = OffertaDettaglio_CodTipoEntitaAnag.Articolo AndAlso Array.IndexOf(Of Integer)(IDsArtOffertaEsclusi, IDArt) = -1) Then
                With Ret
                    .Clear()
                    'Tipo Record
                    .Append("11|")
                    'Codice Offerta Testata
                    .Append(CodiceOffertaTestata & "|")
                    'Codice TIpi 
                    .Append(RowDett("CodTipo").ToString & "|")
                    'Codice Stato
                    .Append(RowDett("CodStato").ToString & "|")
                    'CodTipoEntitaAnag 
                    .Append(RowDett("CodTipoEntitaAnag").ToString & "|")
                    'Codice 
                    .Append(RowDett("Codice").ToString & "|")
                    'DataInizio 
                    .Append(CDate(RowDett("DataInizio")).ToString("yyyyMMdd") & "|")
                    'DataFine 
                    .Append(CDate(RowDett("DataFine")).ToString("yyyyMMdd") & "|")
                    'Prezzo Vendita
                    .Append(Math.Truncate((CDec(RowDett("PrezzoVend")) * 100)).ToString & "|")
                    'Codice Tipo Valore Attivazione
                    .Append(RowDett("CodTipoValAtt").ToString & "|")
                    'Valore Attivazione
                    .Append(Math.Truncate((CDec(RowDett("ValAtt")) * 100)).ToString & "|")
                    'Valore Attivazione Step
                    .Append(Math.Truncate((CDec(RowDett("ValAttStep")) * 100)).ToString & "|")
                    'Valore Ricompensa
                    .Append(Math.Truncate((CDec(RowDett("ValRicompensa")) * 100)).ToString & "|")
                    'Soglia Attivazione
                    .Append(Math.Truncate((CDec(RowDett("SogliaAtt")) * 100)).ToString & "|")
                    'Soglia Subtotale
                    .Append(Math.Truncate((CDec(RowDett("SogliaSubtotale")) * 100)).ToString & "|")
                    'Descrizione
                    .Append(RowDett("Descrizione").ToString.Replace("|", Space(1)) & "|")
                    'Codice MIX
                    .Append(RowDett("CodiceMIX").ToString & "|")
                    'Valore Attivazione 2
                    .Append(Math.Truncate((CDec(RowDett("ValAtt2")) * 100)).ToString & "|")
                    'Valore Ricompensa 2
                    .Append(Math.Truncate((CDec(RowDett("ValRicompensa2")) * 100)).ToString & "|")
                    'Valore Attivazione 3
                    .Append(Math.Truncate((CDec(RowDett("ValAtt3")) * 100)).ToString & "|")
                    'Valore Ricompensa 3
                    .Append(Math.Truncate((CDec(RowDett("ValRicompensa3")) * 100)).ToString & "|")
                    'Valore Attivazione 4
                    .Append(Math.Truncate((CDec(RowDett("ValAtt4")) * 100)).ToString & "|")
                    'Valore Ricompensa 4
                    .Append(Math.Truncate((CDec(RowDett("ValRicompensa4")) * 100)).ToString & "|")
                    'Flag Calcola Valore Offerta sul Netto
                    .Append(If(CBool(RowDett("FLCalcolaValOffSuNetto")), "1", "0") & "|")
                    'Flag Escudi Articoli con Sconto
                    .Append(If(CBool(RowDett("FLEscludiArtConSconto")), "1", "0") & "|")
                    'Flag Escludi Reparto di Cassa con Sconto
                    .Append(If(CBool(RowDett("FLEscludiRepCassaConSconto")), "1", "0") & "|")
                    'Flag Escsludi Articoli Non Scontabili
                    .Append(If(CBool(RowDett("FLEscludiArtNonScontabili")), "1", "0") & "|")

                    ' Same one-slot growth as the other multi-row builders, so the output keeps
                    ' the order of the detail rows.
                    ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                    RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
                End With
            End If

            ' This runs outside the If, so excluded article details are also closed. The header
            ' code passed in is the only field tying each 11 record to its 10 record.
            RowDett("CodStato") = CInt(OffertaDettaglio_CodStato.DaNonEsportare).ToString("D")

        Next

        Return RetArray

    End Function
    ''' <summary>
    ''' Builds the 13 record for a provenance: the code and the description, with pipes in the
    ''' description replaced by spaces so the field count stays fixed.
    ''' </summary>
    Private Function GetRecordProvenienze(Provenienze As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()
            'Tipo Record
            .Append("13|")

            'Codice Categoria 
            .Append(Provenienze("Codice").ToString & "|")
            'Descrizione 
            .Append(Provenienze("Descrizione").ToString.Replace("|", Space(1)) & "|")
        End With
        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 14 record for a composition, with the same code and description layout as the
    ''' provenance record.
    ''' </summary>
    Private Function GetRecordComposizioni(Composizioni As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()
            'Tipo Record
            .Append("14|")

            'Codice
            .Append(Composizioni("Codice").ToString & "|")
            'Descrizione
            .Append(Composizioni("Descrizione").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 15 record for an article group: the code and the description without pipes.
    ''' </summary>
    Private Function GetRecordGruppoArticoli(GruppoArticoli As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()
            'Tipo Record
            .Append("15|")

            'Codice Gruppo Articoli 
            .Append(GruppoArticoli("Codice").ToString & "|")
            'Descrizione 
            .Append(GruppoArticoli("Descrizione").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 16 record for a cash department. The VAT rate is scaled by 100 and truncated, so
    ''' 22 becomes 2200 and 4.5 becomes 450.
    ''' </summary>
    Private Function GetRecordRepartoCassa(RepartoCassa As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'Codice 
        'Descrizione 
        'Aliquota IVA 

        With Ret
            .Clear()
            'Tipo Record
            .Append("16|")

            'Codice 
            .Append(RepartoCassa("Codice").ToString & "|")
            'Descrizione 
            .Append(RepartoCassa("Descrizione").ToString.Replace("|", Space(1)) & "|")
            'Aliquota IVA 
            .Append(Math.Truncate((CDec(RepartoCassa("AliquotaIVA")) * 100)).ToString & "|")
        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 40 record for a HoReCa preparation centre: the code, store code and description.
    ''' Execute passes only rows whose IDPV is the current store.
    ''' </summary>
    Private Function GetRecordHoReCaCentroPreparazione(HoReCaCentroPreparazione As DataRow) As String
        Dim Ret As New StringBuilder(400)
        With Ret
            .Clear()
            .Append("40|")
            .Append(HoReCaCentroPreparazione("Codice").ToString & "|")
            .Append(HoReCaCentroPreparazione("CodPV").ToString & "|")
            .Append(HoReCaCentroPreparazione("Descrizione").ToString.Replace("|", Space(1)) & "|")
        End With
        Return Ret.ToString
    End Function
    ''' <summary>
    ''' Builds the 41 record for a HoReCa department. It writes codes and description, six flags as
    ''' 1 or 0, key size, colours and font settings, then the sales and serving VAT codes with their
    ''' rates scaled by 100. The column list above gives the order in which the fields are written.
    ''' </summary>
    Private Function GetRecordHoReCaReparto(HoReCaReparto As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CODICE                                      
        'CodPV 
        'CodRepCassa 
        'DESCRIZIONE                                                       
        'FLLotterie 
        'FLBanco 
        'FLTavoli 
        'FLProfiloTerm1 
        'FLProfiloTerm2 
        'FLProfiloTerm3 
        'TastoCodDimensione                                                         
        'TastoColoreSfondo 
        'TastoColoreCarattere 
        'TastoFontFLPredefinito 
        'TastoFontSize 
        'TastoFontName 
        'TastoFontFLGrassetto 
        'CodAliquotaIVAVendita 
        'AliquotaIVAVendita 
        'CodAliquotaIVAMescita 
        'AliquotaIVAMescita 

        With Ret
            .Clear()
            'Tipo Record
            .Append("41|")

            .Append(HoReCaReparto("Codice").ToString & "|")
            .Append(HoReCaReparto("CodPV").ToString & "|")
            .Append(HoReCaReparto("CodRepCassa").ToString & "|")
            .Append(HoReCaReparto("Descrizione").ToString.Replace("|", Space(1)) & "|")

            .Append(If(CBool(HoReCaReparto("FLLotterie")), "1", "0") & "|")
            .Append(If(CBool(HoReCaReparto("FLBanco")), "1", "0") & "|")
            .Append(If(CBool(HoReCaReparto("FLTavoli")), "1", "0") & "|")
            .Append(If(CBool(HoReCaReparto("FLProfiloTerm1")), "1", "0") & "|")
            .Append(If(CBool(HoReCaReparto("FLProfiloTerm2")), "1", "0") & "|")
            .Append(If(CBool(HoReCaReparto("FLProfiloTerm3")), "1", "0") & "|")
            .Append(HoReCaReparto("TastoCodDimensione").ToString & "|")

            .Append(HoReCaReparto("TastoColoreSfondo").ToString & "|")
            .Append(HoReCaReparto("TastoColoreCarattere").ToString & "|")

            .Append(If(CBool(HoReCaReparto("TastoFontFLPredefinito")), "1", "0") & "|")
            .Append(HoReCaReparto("TastoFontSize").ToString & "|")
            .Append(HoReCaReparto("TastoFontName").ToString & "|")
            .Append(If(CBool(HoReCaReparto("TastoFontFLGrassetto")), "1", "0") & "|")

            .Append(HoReCaReparto("CodAliquotaIVAVendita").ToString & "|")
            .Append(Math.Truncate((CDec(HoReCaReparto("AliquotaIVAVendita")) * 100)).ToString & "|")
            .Append(HoReCaReparto("CodAliquotaIVAMescita").ToString & "|")
            .Append(Math.Truncate((CDec(HoReCaReparto("AliquotaIVAMescita")) * 100)).ToString & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 17 record for a category: the code and the description.
    ''' </summary>
    Private Function GetRecordCategoria(Categoria As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'Codice 
        'Descrizione 

        With Ret
            .Clear()
            'Tipo Record
            .Append("17|")

            'Codice 
            .Append(Categoria("Codice").ToString & "|")
            'Descrizione 
            .Append(Categoria("Descrizione").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 18 record for a class: the category code, the class code and the description.
    ''' </summary>
    Private Function GetRecordClasse(Classe As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()
            'Tipo Record
            .Append("18|")

            'Codice Categoria
            .Append(Classe("CodCategoria").ToString & "|")
            'Codice 
            .Append(Classe("Codice").ToString & "|")
            'Descrizione 
            .Append(Classe("Descrizione").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 19 record for a subclass: the category, class and subclass codes followed by the
    ''' description.
    ''' </summary>
    Private Function GetRecordSottoClasse(SottoClasse As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()
            'Tipo Record
            .Append("19|")

            'Codice Categoria
            .Append(SottoClasse("CodCategoria").ToString & "|")
            'Codice Classe
            .Append(SottoClasse("CodClasse").ToString & "|")
            'Codice 
            .Append(SottoClasse("Codice").ToString & "|")
            'Descrizione 
            .Append(SottoClasse("Descrizione").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 20 record for a supplier. It writes eight identity and address fields, three
    ''' contact fields, and five contact blocks of six fields each, for 41 fields after the record
    ''' type. Free-text fields have pipes replaced by spaces; Codice, CAP, tax code and VAT number
    ''' are copied as they are.
    ''' </summary>
    Public Function GetRecordFornitore(Fornitore As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()
            'Tipo Record
            .Append("20|")

            'Codice 
            .Append(Fornitore("Codice").ToString & "|")
            'Descrizione 
            .Append(Fornitore("Descrizione").ToString.Replace("|", Space(1)) & "|")
            'Ragione Sociale 
            .Append(Fornitore("RagioneSociale").ToString.Replace("|", Space(1)) & "|")
            'Indirizzo 
            .Append(Fornitore("Indirizzo").ToString.Replace("|", Space(1)) & "|")
            'Cap 
            .Append(Fornitore("CAP").ToString & "|")
            'Citt 
            .Append(Fornitore("Citta").ToString.Replace("|", Space(1)) & "|")
            'CodFiscale 
            .Append(Fornitore("CodiceFiscale").ToString & "|")
            'PIVA
            .Append(Fornitore("PartitaIVA").ToString & "|")

            'Telefono1 
            .Append(Fornitore("Telefono1").ToString.Replace("|", Space(1)) & "|")
            'Telefono2 
            .Append(Fornitore("Telefono2").ToString.Replace("|", Space(1)) & "|")
            'IndirizzoMail 
            .Append(Fornitore("IndirizzoMail").ToString.Replace("|", Space(1)) & "|")

            'Referente1_Nominativo 
            .Append(Fornitore("Referente1_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente1_Titolo 
            .Append(Fornitore("Referente1_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente1_NumTelUff 
            .Append(Fornitore("Referente1_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente1_NumTelCell 
            .Append(Fornitore("Referente1_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente1_NumTelFax 
            .Append(Fornitore("Referente1_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente1_IndEMail 
            .Append(Fornitore("Referente1_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente2_Nominativo 
            .Append(Fornitore("Referente2_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente2_Titolo 
            .Append(Fornitore("Referente2_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente2_NumTelUff 
            .Append(Fornitore("Referente2_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente2_NumTelCell 
            .Append(Fornitore("Referente2_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente2_NumTelFax 
            .Append(Fornitore("Referente2_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente2_IndEMail 
            .Append(Fornitore("Referente2_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente3_Nominativo 
            .Append(Fornitore("Referente3_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente3_Titolo 
            .Append(Fornitore("Referente3_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente3_NumTelUff 
            .Append(Fornitore("Referente3_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente3_NumTelCell 
            .Append(Fornitore("Referente3_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente3_NumTelFax 
            .Append(Fornitore("Referente3_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente3_IndEMail 
            .Append(Fornitore("Referente3_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente4_Nominativo 
            .Append(Fornitore("Referente4_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente4_Titolo 
            .Append(Fornitore("Referente4_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente4_NumTelUff 
            .Append(Fornitore("Referente4_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente4_NumTelCell 
            .Append(Fornitore("Referente4_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente4_NumTelFax 
            .Append(Fornitore("Referente4_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente4_IndEMail 
            .Append(Fornitore("Referente4_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente5_Nominativo 
            .Append(Fornitore("Referente5_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente5_Titolo 
            .Append(Fornitore("Referente5_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente5_NumTelUff 
            .Append(Fornitore("Referente5_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente5_NumTelCell 
            .Append(Fornitore("Referente5_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente5_NumTelFax 
            .Append(Fornitore("Referente5_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente5_IndEMail 
            .Append(Fornitore("Referente5_IndEMail").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds one 22 record per supplier-article row and places its 25 price-list lines right after
    ''' it, so each 22 is followed by its own 25 lines. Store-specific fields come from the
    ''' Articoli_ArticoliFornitoriPV child rows whose trimmed CodPV equals the store code.
    ''' </summary>
    Public Function GetRecordArticoliFornitori(ArticoliFornitori() As DataRow) As String()

        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}
        Dim RowsArtFornPVs As DataRow()
        Dim RowArtFornPV As DataRow

        For Each Row In ArticoliFornitori
            With Ret
                .Clear()
                'Tipo Record
                .Append("22|")

                'Codice Fornitore 
                .Append(Row("CodForn").ToString & "|")
                'Codice Artcolo 
                .Append(Row("CodArt").ToString & "|")
                'Codice Articolo Fornitore 
                .Append(Row("CodArtForn").ToString & "|")
                'PezziCartone
                .Append(Row("PezziCartone").ToString & "|")
                'FLAttivo
                .Append(If(CBool(Row("FLAttivo")), "1", "0") & "|")
                'Descrizione 
                .Append(Row("Descrizione").ToString.Replace("|", Space(1)).Trim & "|")

                'FindChilds
                RowsArtFornPVs = Row.GetChildRows("Articoli_ArticoliFornitoriPV")
                ' Each matching store row adds the orderable flag, the new-order-policy date as
                ' yyyyMMdd and the supplier depot. With no matching row the record ends after the
                ' description.
                For I = 0 To RowsArtFornPVs.Length - 1
                    RowArtFornPV = RowsArtFornPVs(I)
                    ' CodPV is trimmed before the comparison while the store code is used as it
                    ' is, and String.Equals compares ordinally and with case.
                    If RowArtFornPV("CodPV").ToString.Trim.Equals(_PuntoVendita.Codice) Then
                        'FLordinabile
                        .Append(If(CBool(RowArtFornPV("FLOrdinabile")), "1", "0") & "|")
                        'Data Nuova Politica Ordini
                        .Append(CDate(RowArtFornPV("DataNPO")).ToString("yyyyMMdd") & "|")
                        'CodDepositoForn
                        .Append(RowArtFornPV("CodDepositoForn").ToString.Trim & "|")
                    End If
                Next

                'Enqueue ArtForn
                ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                ' The 22 record is stored before its price lines are added.
                RetArray(RetArray.GetUpperBound(0)) = Ret.ToString

                'FindChilds ArtForn_PrezziListino
                '  Artcoli Fornitore Prezzi Listino
                For Each R In GetRecordArtFornPrzListino(Row.GetChildRows("ArtForn_ArtFornPrzListino"))
                    ' Each price-list line returned by GetRecordArtFornPrzListino is appended in
                    ' turn, one slot at a time.
                    ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
                    RetArray(RetArray.GetUpperBound(0)) = R
                Next

            End With
        Next

        Return RetArray

    End Function
    ''' <summary>
    ''' Builds the 23 record for a producer. It writes code, description, address, city and CAP,
    ''' then five contact blocks of six fields, for 35 fields after the record type, each with pipes
    ''' replaced by spaces.
    ''' </summary>
    Private Function GetRecordProduttore(Produttore As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'Codice 
        'Descrizione                                                       
        'Indirizzo                                                         
        'Citt                                                              
        'Cap 
        'Referente1_Nominativo                                             
        'Referente1_Titolo                                                 
        'Referente1_NumTelUff                                              
        'Referente1_NumTelCell                                             
        'Referente1_NumTelFax                                              
        'Referente1_IndEMail 
        'Referente2_Nominativo                                             
        'Referente2_Titolo                                                 
        'Referente2_NumTelUff                                              
        'Referente2_NumTelCell                                             
        'Referente2_NumTelFax                                              
        'Referente2_IndEMail 
        'Referente3_Nominativo                                             
        'Referente3_Titolo                                                 
        'Referente3_NumTelUff                                              
        'Referente3_NumTelCell                                             
        'Referente3_NumTelFax                                              
        'Referente3_IndEMail 
        'Referente4_Nominativo                                             
        'Referente4_Titolo                                                 
        'Referente4_NumTelUff                                              
        'Referente4_NumTelCell                                             
        'Referente4_NumTelFax                                              
        'Referente4_IndEMail 
        'Referente5_Nominativo                                             
        'Referente5_Titolo                                                 
        'Referente5_NumTelUff                                              
        'Referente5_NumTelCell                                             
        'Referente5_NumTelFax                                              
        'Referente5_IndEMail 

        With Ret
            .Clear()
            'Tipo Record
            .Append("23|")

            'Codice 
            .Append(Produttore("Codice").ToString & "|")
            'Descrizione 
            .Append(Produttore("Descrizione").ToString.Replace("|", Space(1)) & "|")
            'Indirizzo
            .Append(Produttore("Indirizzo").ToString.Replace("|", Space(1)) & "|")
            'Citta
            .Append(Produttore("Citta").ToString.Replace("|", Space(1)) & "|")
            'Cap
            .Append(Produttore("CAP").ToString.Replace("|", Space(1)) & "|")

            'Referente1_Nominativo 
            .Append(Produttore("Referente1_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente1_Titolo 
            .Append(Produttore("Referente1_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente1_NumTelUff 
            .Append(Produttore("Referente1_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente1_NumTelCell 
            .Append(Produttore("Referente1_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente1_NumTelFax 
            .Append(Produttore("Referente1_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente1_IndEMail 
            .Append(Produttore("Referente1_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente2_Nominativo 
            .Append(Produttore("Referente2_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente2_Titolo 
            .Append(Produttore("Referente2_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente2_NumTelUff 
            .Append(Produttore("Referente2_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente2_NumTelCell 
            .Append(Produttore("Referente2_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente2_NumTelFax 
            .Append(Produttore("Referente2_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente2_IndEMail 
            .Append(Produttore("Referente2_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente3_Nominativo 
            .Append(Produttore("Referente3_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente3_Titolo 
            .Append(Produttore("Referente3_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente3_NumTelUff 
            .Append(Produttore("Referente3_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente3_NumTelCell 
            .Append(Produttore("Referente3_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente3_NumTelFax 
            .Append(Produttore("Referente3_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente3_IndEMail 
            .Append(Produttore("Referente3_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente4_Nominativo 
            .Append(Produttore("Referente4_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente4_Titolo 
            .Append(Produttore("Referente4_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente4_NumTelUff 
            .Append(Produttore("Referente4_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente4_NumTelCell 
            .Append(Produttore("Referente4_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente4_NumTelFax 
            .Append(Produttore("Referente4_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente4_IndEMail 
            .Append(Produttore("Referente4_IndEMail").ToString.Replace("|", Space(1)) & "|")

            'Referente5_Nominativo 
            .Append(Produttore("Referente5_Nominativo").ToString.Replace("|", Space(1)) & "|")
            'Referente5_Titolo 
            .Append(Produttore("Referente5_Titolo").ToString.Replace("|", Space(1)) & "|")
            'Referente5_NumTelUff 
            .Append(Produttore("Referente5_NumTelUff").ToString.Replace("|", Space(1)) & "|")
            'Referente5_NumTelCell 
            .Append(Produttore("Referente5_NumTelCell").ToString.Replace("|", Space(1)) & "|")
            'Referente5_NumTelFax 
            .Append(Produttore("Referente5_NumTelFax").ToString.Replace("|", Space(1)) & "|")
            'Referente5_IndEMail 
            .Append(Produttore("Referente5_IndEMail").ToString.Replace("|", Space(1)) & "|")

        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds the 24 record for a label layout: the type, code, description, trimmed layout file
    ''' and default flag. The flag is the last field and has no trailing pipe, unlike the other
    ''' record types here.
    ''' </summary>
    Private Function GetRecordLayoutEtichette(Layout As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'Cod Tipo
        'Codice 
        'Descrizione 
        'FileLayout 
        'FLDefault   

        With Ret
            .Clear()
            'Tipo Record
            .Append("24|")

            'Codice Tipo
            .Append(Layout("CodTipo").ToString & "|")
            'Codice Layout
            .Append(Layout("Codice").ToString & "|")
            'Descrizione Layout
            .Append(Layout("Descrizione").ToString.Replace("|", Space(1)) & "|")
            'FetPath Layout
            .Append(Layout("FileLayout").ToString.Trim & "|")
            'FLDefault
            .Append(If(CBool(Layout("FLDefault")), "1", "0"))
        End With

        Return Ret.ToString

    End Function
    ''' <summary>
    ''' Builds one 25 record per supplier price-list row. Price, added cost value, added cost
    ''' percentage and discount value are scaled by 1000 and truncated, so 1.2345 becomes 1234.
    ''' Validity dates are written as yyyyMMdd, and ScontoPerc is written with its own ToString,
    ''' unscaled.
    ''' </summary>
    Public Function GetRecordArtFornPrzListino(ArticoliFornitoriPrezziListino() As DataRow) As String()

        Dim Ret As New StringBuilder(400)
        Dim RetArray As String() = New String() {}

        For Each Row In ArticoliFornitoriPrezziListino
            With Ret
                .Clear()
                'Tipo Record
                .Append("25|")

                'Codice Fornitore
                .Append(Row("CodForn").ToString & "|")
                'Codice Art Forn
                .Append(Row("CodArtForn").ToString & "|")
                'Codice Cluster Prezzi
                .Append(Row("CodClusterPrezzi").ToString & "|")
                'Codice Tipo
                .Append(Row("CodTipo").ToString & "|")

                'Prezzo
                .Append((Math.Truncate((CDec(Row("Prezzo")) * 1000))).ToString & "|")
                'DataInizioValidita
                .Append(CDate(Row("DataInizioValidita")).ToString("yyyyMMdd") & "|")
                'DataFineValidita
                .Append(CDate(Row("DataFineValidita")).ToString("yyyyMMdd") & "|")
                'CostoAggVal
                .Append((Math.Truncate((CDec(Row("CostoAggVal")) * 1000))).ToString & "|")
                'CostoAggPerc
                .Append((Math.Truncate((CDec(Row("CostoAggPerc")) * 1000))).ToString & "|")
                'ScontoVal
                .Append((Math.Truncate((CDec(Row("ScontoVal")) * 1000))).ToString & "|")
                'ScontoPerc
                .Append(Row("ScontoPerc").ToString & "|")

            End With

            'Enqueue
            ReDim Preserve RetArray(RetArray.GetUpperBound(0) + 1)
            RetArray(RetArray.GetUpperBound(0)) = Ret.ToString
        Next

        Return RetArray

    End Function

    ''' <summary>
    ''' Builds the 70 record for a centralization operation: the type code and two trimmed info
    ''' fields.
    ''' </summary>
    Private Function GetRecordOperazioneCentralizzazione(OperazioneCentralizzazione As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'Tipo 
        'Info 1 
        'Info 2 

        With Ret
            .Clear()
            'Tipo Record
            .Append("70|")

            'Tipo 
            .Append(OperazioneCentralizzazione("CodTipo").ToString & "|")
            'Info 1 
            .Append(OperazioneCentralizzazione("Info1").ToString.Trim & "|")
            'Info 2 
            .Append(OperazioneCentralizzazione("Info2").ToString.Trim & "|")

        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 26 record for a coupon with its emission and redemption rules. Amounts are scaled
    ''' by 100 and truncated, dates use yyyyMMdd, times use HHmm and flags are 1 or 0. The column
    ''' list below gives the field order, except for CodTipo, which is written right after the code.
    ''' </summary>
    Private Function GetRecordCoupon(Coupon As DataRow) As String

        Dim Ret As New StringBuilder(400)

        With Ret
            .Clear()

            'Codice 
            'CodStato 
            'Descrizione 
            'DescrBreve 
            'Emissione_PrioritaCasse 
            'Emissione_GGValidita 
            'Emissione_MaxScatti 
            'Emissione_MaxVal 
            'Emissione_NumStampare 
            'Emissione_FLAccorpaScatti 
            'Emissione_FLSoloPLUScontSubTot 
            'Emissione_FLAbilita 
            'Emissione_GGSettimana 
            'Emissione_DataInizio 
            'Emissione_DataFine 
            'Emissione_OraInizio 
            'Emissione_OraFine 
            'Emissione_NumArtScontrino 
            'Emissione_FLEscludiArtConSconto 
            'Emissione_FLEscludiRepCassaConSconto 
            'Redenzione_MaxScatti 
            'Redenzione_MaxVal 
            'Redenzione_MinVal 
            'Redenzione_FLSoloPLUScontSubTot 
            'Redenzione_FLAbilita 
            'Redenzione_GGSettimana 
            'Redenzione_DataInizio 
            'Redenzione_DataFine 
            'Redenzione_OraInizio 
            'Redenzione_OraFine 
            'Redenzione_CodTipo 
            'Redenzione_CodRifContabCassa 
            'Redenzione_FLEscludiArtConSconto 
            'Redenzione_FLEscludiRepCassaConSconto 
            'Beneficio_CodTipoImportoCalcolo 
            'Beneficio_CodTipoCalcolo 
            'Nota                     

            'Tipo Record
            .Append("26|")
            'Codice 
            .Append(Coupon("Codice").ToString & "|")
            'Codice Tipo Coupon 
            .Append(Coupon("CodTipo").ToString & "|")
            'Codice Stato  
            .Append(Coupon("CodStato").ToString & "|")
            'Descrizione 
            .Append(Coupon("Descrizione").ToString.Replace("|", Space(1)) & "|")
            'DescrBreve
            .Append(Coupon("DescrBreve").ToString.Replace("|", Space(1)) & "|")
            'Emissione_PrioritaCasse 
            .Append(Coupon("Emissione_PrioritaCasse").ToString & "|")
            'Emissione_GGValidita 
            .Append(Coupon("Emissione_GGValidita").ToString & "|")
            'Emissione_MaxScatti 
            .Append(Coupon("Emissione_MaxScatti").ToString & "|")
            'Emissione_MaxVal 
            Dim V As Decimal = Math.Truncate(CDec(Coupon("Emissione_MaxVal")) * 100)
            ' The emission maximum value is scaled by 100 with truncation, so 15.999 becomes 1599;
            ' the last digit is dropped rather than rounded.
            .Append(V.ToString & "|")
            'Emissione_NumStampare 
            .Append(Coupon("Emissione_NumStampare").ToString & "|")
            'Emissione_FLAccorpaScatti 
            .Append(If(CBool(Coupon("Emissione_FLAccorpaScatti")), "1", "0") & "|")
            'Emissione_FLSoloPLUScontSubTot 
            .Append(If(CBool(Coupon("Emissione_FLSoloPLUScontSubTot")), "1", "0") & "|")
            'Emissione_FLAbilita 
            .Append(If(CBool(Coupon("Emissione_FLAbilita")), "1", "0") & "|")
            'Emissione_GGSettimana 
            .Append(Coupon("Emissione_GGSettimana").ToString & "|")
            'Emissione_DataInizio 
            Dim DH As Date = CDate(Coupon("Emissione_DataInizio"))
            ' DH is reused for every date and time field of the coupon; dates are formatted as
            ' yyyyMMdd.
            .Append(DH.ToString("yyyyMMdd") & "|")
            'Emissione_DataFine 
            DH = CDate(Coupon("Emissione_DataFine"))
            .Append(DH.ToString("yyyyMMdd") & "|")
            'Emissione_OraInizio 
            DH = New Date(1900, 1, 1)
            ' A time column is added to a fixed base date so that HHmm can format it. A DBNull
            ' time adds a zero span and is written as 0000, and 14:30 is written as 1430.
            DH = DH.Add(If(IsDBNull(Coupon("Emissione_OraInizio")), New TimeSpan(), Coupon("Emissione_OraInizio")))
            .Append(DH.ToString("HHmm") & "|")
            'Emissione_OraFine 
            DH = New Date(1900, 1, 1)
            ' The end time uses the same base-date conversion, so DBNull also becomes 0000.
            DH = DH.Add(If(IsDBNull(Coupon("Emissione_OraFine")), New TimeSpan(), Coupon("Emissione_OraFine")))
            .Append(DH.ToString("HHmm") & "|")
            'Emissione_NumArtScontrino 
            .Append(Coupon("Emissione_NumArtScontrino").ToString & "|")
            'Emissione_FLEscludiArtConSconto 
            .Append(If(CBool(Coupon("Emissione_FLEscludiArtConSconto")), "1", "0") & "|")
            'Emissione_FLEscludiRepCassaConSconto 
            .Append(If(CBool(Coupon("Emissione_FLEscludiRepCassaConSconto")), "1", "0") & "|")
            'Redenzione_MaxScatti 
            .Append(Coupon("Redenzione_MaxScatti").ToString & "|")
            'Redenzione_MaxVal 
            V = Math.Truncate(CDec(Coupon("Redenzione_MaxVal")) * 100)
            ' The redemption maximum and minimum values use the same times-100 truncation as the
            ' emission maximum.
            .Append(V.ToString & "|")
            'Redenzione_MinVal 
            V = Math.Truncate(CDec(Coupon("Redenzione_MinVal")) * 100)
            .Append(V.ToString & "|")
            'Redenzione_FLSoloPLUScontSubTot 
            .Append(If(CBool(Coupon("Redenzione_FLSoloPLUScontSubTot")), "1", "0") & "|")
            'Redenzione_FLAbilita 
            .Append(If(CBool(Coupon("Redenzione_FLAbilita")), "1", "0") & "|")
            'Redenzione_GGSettimana 
            .Append(Coupon("Redenzione_GGSettimana").ToString & "|")
            'Redenzione_DataInizio 
            DH = CDate(Coupon("Redenzione_DataInizio"))
            .Append(DH.ToString("yyyyMMdd") & "|")
            'Redenzione_DataFine 
            DH = CDate(Coupon("Redenzione_DataFine"))
            .Append(DH.ToString("yyyyMMdd") & "|")
            'Redenzione_OraInizio 
            DH = New Date(1900, 1, 1)
            ' Redemption start and end times go through the same base-date and HHmm conversion as
            ' the emission times.
            DH = DH.Add(If(IsDBNull(Coupon("Redenzione_OraInizio")), New TimeSpan(), Coupon("Redenzione_OraInizio")))
            .Append(DH.ToString("HHmm") & "|")
            'Redenzione_OraFine 
            DH = New Date(1900, 1, 1)
            DH = DH.Add(If(IsDBNull(Coupon("Redenzione_OraFine")), New TimeSpan(), Coupon("Redenzione_OraFine")))
            .Append(DH.ToString("HHmm") & "|")
            'Redenzione_CodTipo 
            .Append(Coupon("Redenzione_CodTipo").ToString & "|")
            'Redenzione_CodRifContabCassa 
            .Append(Coupon("Redenzione_CodRifContabCassa").ToString & "|")
            'Redenzione_FLEscludiArtConSconto 
            .Append(If(CBool(Coupon("Redenzione_FLEscludiArtConSconto")), "1", "0") & "|")
            'Redenzione_FLEscludiRepCassaConSconto 
            .Append(If(CBool(Coupon("Redenzione_FLEscludiRepCassaConSconto")), "1", "0") & "|")
            'Beneficio_CodTipoImportoCalcolo 
            .Append(Coupon("Beneficio_CodTipoImportoCalcolo").ToString & "|")
            'Beneficio_CodTipoCalcolo 
            .Append(Coupon("Beneficio_CodTipoCalcolo").ToString & "|")
            'Nota
            .Append(Coupon("Nota").ToString.Replace("|", Space(1)) & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 27 record for one receipt message line of a coupon: the coupon code, line number,
    ''' text without pipes, style code and alignment code.
    ''' </summary>
    Private Function GetRecordCouponMsgScontrino(CouponMsgScontrino As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CodCoupon 
        'NumRiga 
        'Testo 
        'CodStile 
        'CodAllinea

        With Ret
            .Clear()
            'Tipo Record
            .Append("27|")

            'CodCoupon 
            .Append(CouponMsgScontrino("CodCoupon").ToString & "|")
            'NumRiga 
            .Append(CouponMsgScontrino("NumRiga").ToString & "|")
            'Testo 
            .Append(CouponMsgScontrino("Testo").ToString.Replace("|", Space(1)) & "|")
            'CodStile 
            .Append(CouponMsgScontrino("CodStile").ToString & "|")
            'CodAllinea
            .Append(CouponMsgScontrino("CodAllinea").ToString & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 28 record for one spending threshold of a coupon. Valore is scaled by 100, so 50
    ''' becomes 5000, and the mandatory flag is written as 1 or 0.
    ''' </summary>
    Private Function GetRecordCouponSogliaSpesa(CouponSogliaSpesa As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CodCoupon 
        'CodTipo 
        'NumRiga 
        'Valore 
        'FLObbligatorio 

        With Ret
            .Clear()
            'Tipo Record
            .Append("28|")

            'CodCoupon 
            .Append(CouponSogliaSpesa("CodCoupon").ToString & "|")
            'CodTipo
            .Append(CouponSogliaSpesa("CodTipo").ToString & "|")
            'NumRiga 
            .Append(CouponSogliaSpesa("NumRiga").ToString & "|")
            'Valore 
            .Append(Math.Truncate((CDec(CouponSogliaSpesa("Valore")) * 100)).ToString & "|")
            'FLObbligatorio 
            .Append(If(CBool(CouponSogliaSpesa("FLObbligatorio")), "1", "0") & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 29 record for one benefit value of a coupon, with the value scaled by 100 and
    ''' truncated.
    ''' </summary>
    Private Function GetRecordCouponValBeneficio(CouponValBeneficio As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CodCoupon 
        'NumRiga 
        'Val 

        With Ret
            .Clear()
            'Tipo Record
            .Append("29|")

            'CodCoupon 
            .Append(CouponValBeneficio("CodCoupon").ToString & "|")
            'NumRiga 
            .Append(CouponValBeneficio("NumRiga").ToString & "|")
            'Valore 
            .Append(Math.Truncate((CDec(CouponValBeneficio("Valore")) * 100)).ToString & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 30 record that ties an article to a coupon. SogliaQta goes through CInt, which
    ''' rounds to the nearest integer with halves going to even, so 2.5 becomes 2; SogliaVal is
    ''' scaled by 100 and truncated.
    ''' </summary>
    Private Function GetRecordCouponArt(CouponArt As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CodCoupon 
        'CodTipo 
        'CodArt 
        'NumRiga 
        'SogliaQta 
        'SogliaVal 
        'FLObbligatorio 

        With Ret
            .Clear()
            'Tipo Record
            .Append("30|")

            'CodCoupon 
            .Append(CouponArt("CodCoupon").ToString & "|")
            'CodTipo 
            .Append(CouponArt("CodTipo").ToString & "|")
            'CodArt 
            .Append(CouponArt("CodArt").ToString & "|")
            'NumRiga 
            .Append(CouponArt("NumRiga").ToString & "|")
            'SogliaQta 
            .Append(CInt(CouponArt("SogliaQta")).ToString & "|")
            'SogliaVal 
            .Append(Math.Truncate((CDec(CouponArt("SogliaVal")) * 100)).ToString & "|")
            'FLObbligatorio
            .Append(If(CBool(CouponArt("FLObbligatorio")), "1", "0") & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 31 record that ties a cash department to a coupon, using the same quantity and
    ''' value conversions as the article record.
    ''' </summary>
    Private Function GetRecordCouponRepCassa(CouponRepCassa As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CodCoupon 
        'CodTipo 
        'CodRepCassa 
        'NumRiga 
        'SogliaQta 
        'SogliaVal 
        'FLObbligatorio 

        With Ret
            .Clear()
            'Tipo Record
            .Append("31|")

            'CodCoupon 
            .Append(CouponRepCassa("CodCoupon").ToString & "|")
            'CodTipo 
            .Append(CouponRepCassa("CodTipo").ToString & "|")
            'CodRepCassa 
            .Append(CouponRepCassa("CodRepCassa").ToString & "|")
            'NumRiga 
            .Append(CouponRepCassa("NumRiga").ToString & "|")
            'SogliaQta 
            .Append(CInt(CouponRepCassa("SogliaQta")).ToString & "|")
            'SogliaVal 
            .Append(Math.Truncate((CDec(CouponRepCassa("SogliaVal")) * 100)).ToString & "|")
            'FLObbligatorio
            .Append(If(CBool(CouponRepCassa("FLObbligatorio")), "1", "0") & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Builds the 32 record that links a coupon to a fidelity card category, with its mandatory
    ''' flag.
    ''' </summary>
    Private Function GetRecordCouponCatTessFid(CouponCatTessFid As DataRow) As String

        Dim Ret As New StringBuilder(400)

        'CodCoupon 
        'CodCatTessFid 
        'FLObbligatorio 

        With Ret
            .Clear()
            'Tipo Record
            .Append("32|")

            'CodCoupon 
            .Append(CouponCatTessFid("CodCoupon").ToString & "|")
            'CodCatTessFid
            .Append(CouponCatTessFid("CodCatTessFid").ToString & "|")
            'FLObbligatorio
            .Append(If(CBool(CouponCatTessFid("FLObbligatorio")), "1", "0") & "|")
        End With

        Return Ret.ToString

    End Function

    ''' <summary>
    ''' Writes the generic feed TPVarEComm.txt in the store folder, overwriting any earlier file. It
    ''' first writes the department, group, category, class, subclass and producer lookups, then for
    ''' every article its 00 and 03 records and one 07 per secondary image. Unlike the other two
    ''' feeds it applies no reference date, so every row of the Articolo table is written.
    ''' </summary>
    Private Sub ExportInfoECommGenerico(CodicePV As String, VariazioniArt As DataSet, AnagArtSecondarie As DataSet)

        'Creo Path di Export se non esiste
        Dim PathExport As String = Path.Combine(_PathExport, CodicePV.PadLeft(8, "0"c))
        ' The store folder is created on first use; CreateDirectory also builds any missing parent
        ' folders.
        If Not Directory.Exists(PathExport) Then Directory.CreateDirectory(PathExport)

        Dim FileName As String = Path.Combine(PathExport, "TPVarEComm.txt")

        ' False opens the file for overwrite, and UTF8Encoding(False) writes UTF-8 without a
        ' byte-order mark.
        Using FS As New StreamWriter(FileName, False, New UTF8Encoding(False))
            'Reparti Cassa
            If AnagArtSecondarie IsNot Nothing Then
                ' Tables are looked up by name, so when AnagArtSecondarie is given it must contain
                ' each of these tables.
                With AnagArtSecondarie.Tables("RepartiCassa")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordRepartoCassa(.Rows(I)))
                    Next
                End With
                'Gruppo Articoli
                With AnagArtSecondarie.Tables("GruppoArticoli")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordGruppoArticoli(.Rows(I)))
                    Next
                End With
                'Categorie
                With AnagArtSecondarie.Tables("Categoria")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordCategoria(.Rows(I)))
                    Next
                End With
                'Classi
                With AnagArtSecondarie.Tables("Classe")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordClasse(.Rows(I)))
                    Next
                End With
                'Sottoclassi
                With AnagArtSecondarie.Tables("SottoClasse")
                    For I = 0 To .Rows.Count - 1

                        FS.WriteLine(GetRecordSottoClasse(.Rows(I)))
                    Next
                End With

                '  Produttori
                With AnagArtSecondarie.Tables("Produttore")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordProduttore(.Rows(I)))
                    Next
                End With


            End If

            'VariazioniArt
            If VariazioniArt IsNot Nothing Then

                '  Anagrafica Articolo - Per ogni Articolo
                With VariazioniArt.Tables("Articolo")
                    For I = 0 To .Rows.Count - 1
                        '  Record Articolo
                        FS.WriteLine(GetRecordArticolo(.Rows(I)))
                        '  Record Info eCommerce
                        FS.WriteLine(GetRecordInfoECommerce(.Rows(I)))
                        '  Immagini eCommerce Secondarie
                        For Each RowImgEComm In .Rows(I).GetChildRows("Articoli_ImgEComm")
                            FS.WriteLine(GetRecordImgECommerce(RowImgEComm))
                        Next
                        ' The main image is copied into ArtImages only when FLImgToEComm is true;
                        ' the 00 record carries its file name either way.
                        If CBool(.Rows(I)("FLImgToEComm")) Then ExportImmagineArt(.Rows(I)("PathImmagine").ToString.Trim, PathExport)
                    Next
                End With
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Writes two XML stock feeds for the articles whose EComm_DataUltimoUpdMov is on or after
    ''' DataRiferimentoExport. One goes in the store folder with the list price, the other in its
    ''' STOCK subfolder with price 0.00. Each item carries sku, status, available quantity,
    ''' availability, website 1, the given store code and empty special-price fields. A file that
    ''' ends up with no items is deleted.
    ''' </summary>
    Private Sub ExportInfoECommCMD(CodicePV As String, CodiceStore As String, VariazioniArt As DataSet, DataRiferimentoExport As Date)

        '  File XML Stock
        'Creo Path di Export se non esiste
        Dim CurrQty As Integer
        ' Counts the items written to the current file; it is reset before the second file, so
        ' each deletion test applies to one file.
        Dim NumRecordExported As Integer = 0

        Dim PathExport As String = Path.Combine(_PathExport, CodicePV.PadLeft(8, "0"c))
        If Not Directory.Exists(PathExport) Then Directory.CreateDirectory(PathExport)

        ' The name carries the time to the minute as yyMMddHHmm, so two runs in the same minute
        ' produce the same file name.
        Dim FileName As String = Path.Combine(PathExport, $"TPVarEComm_{Now:yyMMddHHmm}.XML")
        ' Creazione  file XMl con XMlTextWriter
        Using SWI As New XmlTextWriter(FileName, New UTF8Encoding(False)) With {.Formatting = Xml.Formatting.Indented, .Indentation = 6, .QuoteChar = Chr(34)}

            'VariazioniArt
            SWI.WriteStartDocument()

            ' This feed reads only the Articolo table; the per-item structure below is repeated in
            ' the second file.
            With VariazioniArt.Tables("Articolo")

                ' Root element items, holding one item per article that passes the date test.
                SWI.WriteStartElement("items")
                '  Anagrafica Articolo - Per ogni Articolo
                For I = 0 To .Rows.Count - 1

                    ' Exporto solo i aticoli variati dopo la data di riferimento
                    If CDate(.Rows(I)("EComm_DataUltimoUpdMov")) >= DataRiferimentoExport Then
                        ' The date test is inclusive: an article updated exactly at
                        ' DataRiferimentoExport is exported.
                        SWI.WriteStartElement("item")
                        SWI.WriteElementString("sku", .Rows(I)("Codice").ToString.Trim)
                        ' Status is 1 for an active e-commerce article and 2 otherwise.
                        SWI.WriteElementString("status", If(CBool(.Rows(I)("EComm_FLAttivo")), "1", "2"))

                        ' Calcolo Qta Giacenza da Commerce
                        CurrQty = CInt(.Rows(I)("QtaGiacenza"))
                        ' Available quantity is stock, less the committed quantity, less the
                        ' e-commerce removal threshold, floored at zero. For example, 10 - 3 - 2
                        ' gives 5 with availability 1, while 2 - 3 - 0 gives 0 with availability
                        ' 0. CInt rounds each value to the nearest integer, halves to even, before
                        ' the subtraction.
                        CurrQty -= CInt(.Rows(I)("QtaImpegnata"))
                        CurrQty -= CInt(.Rows(I)("EComm_QtaSaleRemove"))
                        If CurrQty < 0 Then CurrQty = 0
                        SWI.WriteElementString("inventory_qty", CurrQty.ToString.Trim)
                        SWI.WriteElementString("inventory_stock_availability", If(CurrQty > 0, "1", "0"))

                        SWI.WriteStartElement("website")
                        ' website is fixed at 1 and store takes CodiceStore as its value
                        ' attribute; both elements stay open until the end of the item.
                        SWI.WriteAttributeString("value", "1")
                        SWI.WriteStartElement("store")
                        SWI.WriteAttributeString("value", CodiceStore)

                        ' Tag price con il prezzo listino
                        For Each RowPrzListino In .Rows(I).GetChildRows("Articoli_PrezziVendita")
                            ' The price is read from the first price row of the store's cluster.
                            ' With no row for the cluster, the item has no price element.
                            If CInt(RowPrzListino("IDClusterPrezzi")) = _PuntoVendita.IDClusterPrezzi Then
                                ' The price is PrezzoVendIvato with two decimals and a dot
                                ' separator regardless of the server culture, so 3.5 becomes 3.50
                                ' and 1234.567 becomes 1234.57.
                                SWI.WriteElementString("price", CDec(RowPrzListino("PrezzoVendIvato")).ToString("##0.00", CultureInfo.InvariantCulture).Trim)
                                Exit For
                            End If
                        Next

                        ' The special price and its dates are written as empty elements rather
                        ' than left out.
                        SWI.WriteElementString("special_price", String.Empty)
                        SWI.WriteElementString("special_from_date", String.Empty)
                        SWI.WriteElementString("special_to_date", String.Empty)


                        ' The three closes match the store, website and item opened above,
                        ' innermost first.
                        SWI.WriteEndElement() ' </store>
                        SWI.WriteEndElement() ' </website>
                        SWI.WriteEndElement() ' </item>

                        NumRecordExported += 1
                    End If
                Next
                ' Closes items. Once the writer is disposed, a file with zero items is deleted, so
                ' no empty feed is left in the store folder.
                SWI.WriteEndElement()
            End With
        End Using

        'Se nessun record esportato elimino il file
        If NumRecordExported = 0 Then File.Delete(FileName)


        ' File XMl Info
        'Creo Path di Export se non esiste
        PathExport = Path.Combine(Path.Combine(_PathExport, CodicePV.PadLeft(8, "0"c)), "STOCK")
        ' The second feed goes to a STOCK subfolder of the store folder, which is created if
        ' missing.
        If Not Directory.Exists(PathExport) Then Directory.CreateDirectory(PathExport)

        ' Uses the same time-based name with a lower-case extension, in a different folder from
        ' the first file.
        FileName = Path.Combine(PathExport, $"TPVarEComm_{Now:yyMMddHHmm}.xml")

        NumRecordExported = 0

        Using SWI As New XmlTextWriter(FileName, New UTF8Encoding(False)) With {.Formatting = Xml.Formatting.Indented, .Indentation = 6, .QuoteChar = Chr(34)}

            'VariazioniArt
            SWI.WriteStartDocument()

            With VariazioniArt.Tables("Articolo")

                SWI.WriteStartElement("items")
                '  Anagrafica Articolo - Per ogni Articolo
                For I = 0 To .Rows.Count - 1

                    ' Exporto solo i aticoli variati dopo la data di riferimento
                    If CDate(.Rows(I)("EComm_DataUltimoUpdMov")) >= DataRiferimentoExport Then
                        SWI.WriteStartElement("item")
                        SWI.WriteElementString("sku", .Rows(I)("Codice").ToString.Trim)
                        SWI.WriteElementString("status", If(CBool(.Rows(I)("EComm_FLAttivo")), "1", "2"))

                        ' Calcolo Qta Giacenza da Commerce
                        CurrQty = CInt(.Rows(I)("QtaGiacenza"))
                        CurrQty -= CInt(.Rows(I)("QtaImpegnata"))
                        CurrQty -= CInt(.Rows(I)("EComm_QtaSaleRemove"))
                        If CurrQty < 0 Then CurrQty = 0
                        SWI.WriteElementString("inventory_qty", CurrQty.ToString.Trim)
                        SWI.WriteElementString("inventory_stock_availability", If(CurrQty > 0, "1", "0"))

                        SWI.WriteStartElement("website")
                        SWI.WriteAttributeString("value", "1")
                        SWI.WriteStartElement("store")
                        SWI.WriteAttributeString("value", CodiceStore)

                        ' In price sempre 0.00
                        SWI.WriteElementString("price", "0.00") ' PrezzoVendIvato

                        SWI.WriteElementString("special_price", String.Empty)
                        SWI.WriteElementString("special_from_date", String.Empty)
                        SWI.WriteElementString("special_to_date", String.Empty)


                        SWI.WriteEndElement() ' </store>
                        SWI.WriteEndElement() ' </website>
                        SWI.WriteEndElement() ' </item>

                        NumRecordExported += 1
                    End If
                Next
                SWI.WriteEndElement()
            End With
        End Using

        'Se nessun record esportato elimino il file
        If NumRecordExported = 0 Then File.Delete(FileName)
    End Sub

    ''' <summary>
    ''' Writes TPVarEComm.csv in the store folder, overwriting it, with one semicolon-terminated
    ''' line per article changed on or after DataRiferimentoExport. Each line holds texts with
    ''' semicolons replaced by spaces, quantities and prices with two invariant-culture decimals,
    ''' lookup descriptions, available stock, producer and up to eleven image file names. The images
    ''' are copied to ArtImages. Lookup descriptions come from AnagArtSecondarie, which must be
    ''' given here.
    ''' </summary>
    Private Sub ExportInfoECommWooCommerceSL(CodicePV As String, VariazioniArt As DataSet, AnagArtSecondarie As DataSet, DataRiferimentoExport As Date)
        'Creo Path di Export se non esiste
        Dim PathExport As String = Path.Combine(_PathExport, CodicePV.PadLeft(8, "0"c))
        If Not Directory.Exists(PathExport) Then Directory.CreateDirectory(PathExport)

        Dim FileName As String = Path.Combine(PathExport, "TPVarEComm.csv")
        Dim Rec As New StringBuilder(400)
        Dim RowArt As DataRow
        ' Holds the trimmed e-commerce description first and then each image path.
        Dim ArtImg As String
        Dim RowCat As DataRow
        Dim CurrQty As Integer

        ' One ArtImgEComm instance serves every article's secondary-image query and is disposed
        ' after the file is closed.
        Using TArtImg As New Articoli.ArtImgEComm(_DBParams)

            Using FS As New StreamWriter(FileName, False, New UTF8Encoding(False))
                'VariazioniArt
                If VariazioniArt IsNot Nothing Then
                    '  Anagrafica Articolo - Per ogni Articolo
                    For I = 0 To VariazioniArt.Tables("Articolo").Rows.Count - 1
                        RowArt = VariazioniArt.Tables("Articolo").Rows(I)
                        ' Exporto solo i aticoli variati dopo la data di riferimento
                        If CDate(RowArt("EComm_DataUltimoUpdMov")) >= DataRiferimentoExport Then
                            With Rec
                                .Clear()

                                'Codice Articolo
                                .Append(RowArt("Codice").ToString & ";")
                                'E_Commerce
                                .Append(If(CBool(RowArt("EComm_FLAttivo")), "1", "0") & ";")
                                'Descrizione
                                ArtImg = RowArt("EComm_Descrizione").ToString.Replace(";", Space(1)).Replace(Chr(10), String.Empty).Replace(Chr(13), String.Empty).Trim
                                ' An empty or whitespace-only e-commerce description falls back to
                                ' the article description, because the value was trimmed before
                                ' this test.
                                If Not String.IsNullOrEmpty(ArtImg) Then
                                    .Append(ArtImg & ";")
                                Else
                                    .Append(RowArt("Descrizione").ToString.Replace(";", Space(1)).Trim & ";")
                                End If
                                'Info Estesa
                                .Append(RowArt("EComm_DescrEstesa").ToString.Replace(";", Space(1)).Replace(Chr(10), String.Empty).Replace(Chr(13), String.Empty).Trim & ";")
                                'Qta WarningGiacenza
                                .Append(CDec(RowArt("EComm_QtaSaleWarning")).ToString("##0.00", CultureInfo.InvariantCulture).Trim & ";")
                                'Tipo Vendita Articolo
                                .Append(RowArt("CodTipoVendArt").ToString.Trim & ";")
                                'UnitMisuraConf
                                .Append(RowArt("CodUnitaMisuraConf").ToString.Trim & ";")
                                'QtaConf
                                .Append(CDec(RowArt("QtaConf")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                'Codice AliquotaIVA
                                .Append(RowArt("CodAliquotaIVA").ToString.Trim & ";")
                                'AliquotaIVA
                                .Append(CDec(RowArt("AliquotaIVA")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                'CodCategoria
                                .Append(RowArt("CodCategoria").ToString.Trim & ";")
                                'Descrizione Categoria
                                RowCat = AnagArtSecondarie.Tables("Categoria").Rows.Find(RowArt("IDCategoria"))
                                ' Rows.Find searches by the table's primary key, so each lookup
                                ' table needs one. A missing row writes an empty column, which
                                ' keeps the column count.
                                If RowCat Is Nothing Then
                                    .Append(";")
                                Else
                                    .Append(RowCat.Item("Descrizione").ToString.Replace(";", Space(1)).Trim & ";")
                                End If
                                'Codice Classe
                                .Append(RowArt("CodClasse").ToString.Trim & ";")
                                '  Descrizione Classe
                                RowCat = AnagArtSecondarie.Tables("Classe").Rows.Find(RowArt("IDClasse"))
                                If RowCat Is Nothing Then
                                    .Append(";")
                                Else
                                    .Append(RowCat.Item("Descrizione").ToString.Replace(";", Space(1)).Trim & ";")
                                End If
                                'Codice SottoClasse
                                .Append(RowArt("CodSottoClasse").ToString.Trim & ";")
                                ' Descrizione Sottoclasse
                                RowCat = AnagArtSecondarie.Tables("SottoClasse").Rows.Find(RowArt("IDSottoClasse"))
                                If RowCat Is Nothing Then
                                    .Append(";")
                                Else
                                    .Append(RowCat.Item("Descrizione").ToString.Replace(";", Space(1)).Trim & ";")
                                End If
                                'Codice RepCassa
                                .Append(RowArt("CodRepartoCassa").ToString.Trim & ";")
                                ' Descrizione RepCass
                                RowCat = AnagArtSecondarie.Tables("RepartiCassa").Rows.Find(RowArt("IDRepartoCassa"))
                                If RowCat Is Nothing Then
                                    .Append(";")
                                Else
                                    .Append(RowCat.Item("Descrizione").ToString.Replace(";", Space(1)).Trim & ";")
                                End If
                                '  Prezzi Vendita
                                For Each RowPrezzoVendita In RowArt.GetChildRows("Articoli_PrezziVendita")
                                    ' Five price columns are written for the first price row of
                                    ' the store's cluster. With no such row, the five columns are
                                    ' written empty, so the later columns stay in place.
                                    If CInt(RowPrezzoVendita("IDClusterPrezzi")) = _PuntoVendita.IDClusterPrezzi Then
                                        .Append(CDec(RowPrezzoVendita("PrezzoVendIvato")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                        .Append(CDec(RowPrezzoVendita("PrezzoVendIvato2")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                        .Append(CDec(RowPrezzoVendita("PrezzoVendIvato3")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                        .Append(CDec(RowPrezzoVendita("PrezzoVendIvato4")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                        .Append(CDec(RowPrezzoVendita("PrezzoVendIvato5")).ToString("##0.00", CultureInfo.InvariantCulture) & ";")
                                        Exit For
                                    End If
                                Next
                                ' The child rows are searched again for any row of the store's
                                ' cluster, and five empty columns are added only when none exists.
                                If Not RowArt.GetChildRows("Articoli_PrezziVendita").Any(Function(R) CInt(R("IDClusterPrezzi")) = _PuntoVendita.IDClusterPrezzi) Then .Append(";;;;;")

                                'Ultimo Cod Cassa
                                .Append(RowArt("UltimoCodiceCassa").ToString.Trim & ";")
                                'ListinoMinimo
                                .Append(";")
                                'Giacenza
                                CurrQty = CInt(RowArt("QtaGiacenza"))
                                ' Uses the same available-stock rule as the XML feeds: stock, less
                                ' committed quantity, less the removal threshold, floored at zero.
                                CurrQty -= CInt(RowArt("QtaImpegnata"))
                                CurrQty -= CInt(RowArt("EComm_QtaSaleRemove"))
                                If CurrQty < 0 Then CurrQty = 0
                                .Append(CurrQty.ToString.Trim & ";")
                                'Produttore
                                .Append(RowArt("CodProduttore").ToString.Trim & ";")
                                ' Descrizione Produttore
                                RowCat = AnagArtSecondarie.Tables("Produttore").Rows.Find(RowArt("IDProduttore"))
                                If RowCat Is Nothing Then
                                    .Append(";")
                                Else
                                    .Append(RowCat.Item("Descrizione").ToString.Replace(";", Space(1)).Trim & ";")
                                End If

                                'Immagini
                                ArtImg = RowArt("PathImmagine").ToString.Trim
                                ' The main image is copied when its source file exists, and the
                                ' column gets only its file name; a missing or empty path gives an
                                ' empty column.
                                ExportImmagineArt(ArtImg, PathExport)
                                If File.Exists(ArtImg) Then
                                    .Append(Path.GetFileName(ArtImg) & ";")
                                Else
                                    .Append(";")
                                End If
                                '  Images Secondarie
                                Using TA As DataTable = TArtImg.ItemList(Nothing, "IDArt" & " = " & CInt(RowArt("IDArt")), Nothing)
                                    ' Exactly ten secondary-image columns are written, taken from
                                    ' ArtImgEComm rows filtered on the article's IDArt in the
                                    ' order ItemList returns them. Rows beyond the tenth are
                                    ' ignored and unused slots stay empty, so an article with
                                    ' three existing images gets three names and seven empty
                                    ' columns.
                                    For KK As Integer = 0 To 9
                                        If TA.Rows.Count >= KK + 1 Then
                                            ArtImg = TA.Rows(KK).Item("PathImmagine").ToString.Trim
                                            ExportImmagineArt(ArtImg, PathExport)
                                            If File.Exists(ArtImg) Then
                                                .Append(Path.GetFileName(ArtImg) & ";")
                                            Else
                                                .Append(";")
                                            End If
                                        Else
                                            .Append(";")
                                        End If
                                    Next
                                End Using

                                ' The whole line is written at once after all of its columns have
                                ' been appended.
                                FS.WriteLine(.ToString)
                            End With
                        End If
                    Next
                End If
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Entry point for the e-commerce feeds, which picks the writer by TipoECommerce. The generic
    ''' writer does not receive CodiceStore or DataRiferimentoExport, the CMD writer does not
    ''' receive AnagArtSecondarie, and None writes nothing.
    ''' </summary>
    Public Sub ExportInfoECommerce(CodicePV As String, CodiceStore As String, VariazioniArt As DataSet, AnagArtSecondarie As DataSet, TipoECommerce As TipoECommerce, DataRiferimentoExport As Date)

        Select Case TipoECommerce
            Case TipoECommerce.Generico

                ExportInfoECommGenerico(CodicePV, VariazioniArt, AnagArtSecondarie)

            Case TipoECommerce.MagentoCMD
                ExportInfoECommCMD(CodicePV, CodiceStore, VariazioniArt, DataRiferimentoExport)
            Case TipoECommerce.WooCommerceSL
                ExportInfoECommWooCommerceSL(CodicePV, VariazioniArt, AnagArtSecondarie, DataRiferimentoExport)
        End Select

    End Sub
    ''' <summary>
    ''' Copies an image into the ArtImages subfolder of ExportPath under its own file name. An empty
    ''' name or a missing source file is skipped without error.
    ''' </summary>
    Private Sub ExportImmagineArt(ImmagineFullFileName As String, ExportPath As String)

        Dim DestPath As String

        'Immagine Articolo
        If Not String.IsNullOrEmpty(ImmagineFullFileName) Then
            If File.Exists(ImmagineFullFileName) Then
                DestPath = Path.Combine(ExportPath, "ArtImages")
                If Not Directory.Exists(DestPath) Then Directory.CreateDirectory(DestPath)
                DestPath = Path.Combine(DestPath, Path.GetFileName(ImmagineFullFileName))
                ' True allows overwriting, so two source images with the same file name leave only
                ' the one copied last.
                FileIO.FileSystem.CopyFile(ImmagineFullFileName, DestPath, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the store's change file TPVariazioni.txt in a fixed order: secondary lookups,
    ''' articles reached through this store's offers, selected changed articles, offer headers and
    ''' details, coupons with their sub-records, and pending centralization operations. Along the
    ''' way it rewrites CodStato on the rows it handles and sets the export flag of each written
    ''' operation. The DataSet changes are not saved here.
    ''' </summary>
    Public Sub Execute()

        'Creo Path di Export se non esiste
        Dim PathExport As String = Path.Combine(_PathExport, PuntoVendita.Codice.PadLeft(8, "0"c))
        If Not Directory.Exists(PathExport) Then Directory.CreateDirectory(PathExport)

        Dim FileName As String = Path.Combine(PathExport, "TPVariazioni.txt")
        Dim RecArt As String
        ' The filter selects headers whose CodStato is one of three states. The D format writes
        ' each enum value as its number, which gives a DataTable expression of the form CodStato
        ' IN (a,b,c).
        Const KeyFilter1 As String = "{0} IN ({1:D},{2:D},{3:D})"
        Dim CommandFilter As String = String.Format(KeyFilter1, "CodStato", OffertaTestata_Stato.DaAttivare, OffertaTestata_Stato.Pubblicato, OffertaTestata_Stato.Terminato)
        ' Collects the IDArt values of offer articles whose department is excluded. The first
        ' offer pass fills it and the second reads it, so the two passes must keep their order.
        Dim ArrOfferteEscludere() As Integer = New Integer() {}
        ' Holds a row's IDPV while the HoReCa tables are filtered by store.
        Dim J As Integer
        Dim RowCoupon As DataRow

        ' True appends to an existing TPVariazioni.txt, so records from an earlier run still in
        ' the folder come before these.
        Using FS As New StreamWriter(FileName, True, New UTF8Encoding(False))

            'Reparti Cassa
            If VarAnagArtSecondarie IsNot Nothing Then

                ' Each lookup table is written in full, one record per row, with no state check or
                ' store filter.
                With VarAnagArtSecondarie.Tables("RepartiCassa")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordRepartoCassa(.Rows(I)))
                    Next
                End With

                'Provenienze
                With VarAnagArtSecondarie.Tables("Provenienza")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordProvenienze(.Rows(I)))
                    Next
                End With
                'Composizioni
                With VarAnagArtSecondarie.Tables("Composizione")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordComposizioni(.Rows(I)))
                    Next
                End With
                'Gruppo Articoli
                With VarAnagArtSecondarie.Tables("GruppoArticoli")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordGruppoArticoli(.Rows(I)))
                    Next
                End With

                'Categorie
                With VarAnagArtSecondarie.Tables("Categoria")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordCategoria(.Rows(I)))
                    Next
                End With
                'Classi
                With VarAnagArtSecondarie.Tables("Classe")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordClasse(.Rows(I)))
                    Next
                End With
                'Sottoclassi
                With VarAnagArtSecondarie.Tables("SottoClasse")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordSottoClasse(.Rows(I)))
                    Next
                End With


                '  Produttori
                With VarAnagArtSecondarie.Tables("Produttore")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordProduttore(.Rows(I)))
                    Next
                End With

                '  Layout Etichette
                With VarAnagArtSecondarie.Tables("Etichetta_Layout")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordLayoutEtichette(.Rows(I)))
                    Next
                End With

                'Fornitori
                With VarAnagArtSecondarie.Tables("Fornitore")
                    For I = 0 To .Rows.Count - 1
                        FS.WriteLine(GetRecordFornitore(.Rows(I)))
                    Next
                End With

                'Centro Preparazione
                With VarAnagArtSecondarie.Tables("HoReCa_CentroPreparazione")
                    For I = 0 To .Rows.Count - 1
                        ' Preparation centres and HoReCa departments are filtered by store: only
                        ' rows whose IDPV equals the store ID are written.
                        J = CInt(.Rows(I)("IDPV"))
                        If J.Equals(_PuntoVendita.ID) Then
                            FS.WriteLine(GetRecordHoReCaCentroPreparazione(.Rows(I)))
                        End If
                    Next
                End With
                'Reparto
                With VarAnagArtSecondarie.Tables("HoReCa_Reparto")
                    For I = 0 To .Rows.Count - 1
                        J = CInt(.Rows(I)("IDPV"))
                        If J.Equals(_PuntoVendita.ID) Then
                            FS.WriteLine(GetRecordHoReCaReparto(.Rows(I)))
                        End If
                    Next
                End With
            End If

            'Articoli In offerta
            If VarOfferte IsNot Nothing Then
                ' First offer pass. It writes the full data of each article used in an offer for
                ' this store, so these article records come before the offer records that list
                ' them.
                With VarOfferte.Tables("OffertaTestata")
                    ' A header qualifies when its cluster matches the store and the store ID
                    ' appears in IDPVAttivazione, a pipe-separated list of IDs. With the list
                    ' 3|7|12, a store with ID 7 qualifies and one with ID 1 does not.
                    For Each RowOffTestata In .Select(CommandFilter)
                        '  SOLO PER PV CORRENTE
                        If CInt(RowOffTestata("IDClusterPrezzi")) = _PuntoVendita.IDClusterPrezzi _
                            AndAlso Not Array.IndexOf(Of String)(RowOffTestata("IDPVAttivazione").ToString.Split({"|"c}, StringSplitOptions.None), _PuntoVendita.ID.ToString) = -1 Then
                            For Each RowDett In RowOffTestata.GetChildRows("TestateOff_DettaglioOff")
                                ' Articles whose cash department is in IDsRepartiEsclusi are not
                                ' written; their IDArt is recorded instead, so the matching offer
                                ' details are left out in the second pass.
                                For Each RowArt As DataRow In RowDett.GetChildRows("TableRelName_DettaglioOff_Articoli")
                                    ' Verifica Reparto Escluso da Ambiente di Vendita
                                    '  Gestione Reparti Fake del Fornitore Dispatcher
                                    If Array.IndexOf(Of String)(IDsRepartiEsclusi, RowArt("IDRepartoCassa").ToString) = -1 Then

                                        ' For an offer article the file gets the 00 record, HoReCa
                                        ' 05/06, cash codes 01 and supplier 22/25 records. Scale
                                        ' codes and bills of sale are written only in the
                                        ' selected-articles pass.
                                        FS.WriteLine(GetRecordArticolo(RowArt))

                                        ExportImmagineArt(RowArt("PathImmagine").ToString.Trim, PathExport)
                                        'Articoli_ArtPVHoreCa
                                        For Each RecArt In GetRecordArtHoReCA(RowArt.GetChildRows("Articolo_ArtPVHoreCa"))
                                            FS.WriteLine(RecArt)
                                        Next
                                        'Articoli_CodiciCassa
                                        For Each RecArt In GetRecordCodiciCassa(RowArt.GetChildRows("Articoli_CodiciCassa"))
                                            ' GetRecordCodiciCassa also sets each cash code's
                                            ' CodStato to DaNonEsportare.
                                            FS.WriteLine(RecArt)
                                        Next
                                        'Articoli_ArticoliFornitori
                                        For Each RecArt In GetRecordArticoliFornitori(RowArt.GetChildRows("Articoli_ArticoliFornitori"))
                                            FS.WriteLine(RecArt)
                                        Next
                                    Else
                                        'QUESTO IDENTIFICA GLI ARTICOLI CHE DOVREI ESPORTARE PER SCARTO DI ANAGRAFICA PV O FORZATURA MANUALE
                                        '  Isolamento Articoli Fake in Offerta
                                        '  Qui non disabilito gli articoli "Fake" nell'operazione si esportazione
                                        '  che comunque non verrà esportato, ma lo annoto e poi nel ciclo successivo di esportazione
                                        '  delle offerte, oltre a non esportare il dettaglio dell'offerta
                                        '  creerò i bind tra l'Articolo di Vendita e l'articolo Fake di Fornitore Singolo
                                        '  tramite esportazione dell'Articolo di Vendita con I record basati sull'articolo Fake del Fornitore
                                        ReDim Preserve ArrOfferteEscludere(ArrOfferteEscludere.GetUpperBound(0) + 1)
                                        ' The same IDArt can be added more than once when it
                                        ' appears in several offers; the later lookup only tests
                                        ' whether it is present.
                                        ArrOfferteEscludere(ArrOfferteEscludere.GetUpperBound(0)) = CInt(RowArt("IDArt"))
                                    End If
                                Next
                            Next
                        End If
                    Next
                End With
            End If


            'VariazioniArt
            If VarArt IsNot Nothing Then
                ' Selected-articles pass. Only rows with Selection true are touched, and every
                ' touched article ends with CodStato DaNonEsportare, whether it was written or
                ' not.
                With VarArt.Tables("Articolo")
                    For I = 0 To .Rows.Count - 1
                        If CBool(.Rows(I)("Selection")) Then
                            ' Uses the same department check as the offer pass, comparing
                            ' IDRepartoCassa as a string.
                            If Array.IndexOf(Of String)(IDsRepartiEsclusi, .Rows(I)("IDRepartoCassa").ToString) = -1 Then

                                '  Record Articolo
                                FS.WriteLine(GetRecordArticolo(.Rows(I)))
                                '  Immagini
                                ExportImmagineArt(.Rows(I)("PathImmagine").ToString.Trim, PathExport)
                                ' Sub-records follow the article in a fixed order: HoReCa 05/06,
                                ' cash codes 01, scale codes 02, bill of sale 04 and suppliers
                                ' 22/25. The cash and scale builders change their rows' CodStato
                                ' as they go.
                                With .Rows(I)
                                    'Articoli_ArtPVHoreCa
                                    For Each RecArt In GetRecordArtHoReCA(.GetChildRows("Articolo_ArtPVHoreCa"))
                                        FS.WriteLine(RecArt)
                                    Next
                                    'Articoli_CodiciCassa
                                    For Each RecArt In GetRecordCodiciCassa(.GetChildRows("Articoli_CodiciCassa"))
                                        FS.WriteLine(RecArt)
                                    Next
                                    'Articoli_CodiciBilancia
                                    For Each RecArt In GetRecordCodiciBilancia(.GetChildRows("Articoli_CodiciBilancia"))
                                        FS.WriteLine(RecArt)
                                    Next
                                    'Articoli_DiBaVend
                                    For Each RecArt In GetRecordDiBaVend(.GetChildRows("Articoli_DiBaVend"))
                                        FS.WriteLine(RecArt)
                                    Next
                                    'Articoli_ArticoliFornitori
                                    For Each RecArt In GetRecordArticoliFornitori(.GetChildRows("Articoli_ArticoliFornitori"))
                                        FS.WriteLine(RecArt)
                                    Next
                                End With
                                ' Set after the sub-records, so the 00 record written above
                                ' already carries the previous state.
                                .Rows(I)("CodStato") = CInt(Articolo_CodStato.DaNonEsportare).ToString("D")
                            Else
                                '  Reparto escluso per PV
                                With .Rows(I)
                                    ' For an excluded department nothing is written, but the cash
                                    ' codes, scale codes and the article itself are still set to
                                    ' DaNonEsportare, as if they had been exported.
                                    For Each RowArtCC In .GetChildRows("Articoli_CodiciCassa")
                                        RowArtCC("CodStato") = CInt(ArtCodiceCassa_Stato.DaNonEsportare).ToString("D")
                                    Next
                                    For Each RowArtCB In .GetChildRows("Articoli_CodiciBilancia")
                                        RowArtCB("CodStato") = CInt(ArtCodiceBilancia_Stato.DaNonEsportare).ToString("D")
                                    Next
                                End With
                                .Rows(I)("CodStato") = CInt(Articolo_CodStato.DaNonEsportare).ToString("D")
                            End If
                        End If
                    Next
                End With
            End If

            'Articoli_In offerta
            If VarOfferte IsNot Nothing Then
                ' Second offer pass over the same filtered headers. It writes the 10 record and
                ' its 11 details for this store's headers, using the exclusion list built by the
                ' first pass.
                With VarOfferte.Tables("OffertaTestata")
                    For Each RowOffTestata In .Select(CommandFilter)
                        If CInt(RowOffTestata("IDClusterPrezzi")) = _PuntoVendita.IDClusterPrezzi Then
                            If Not Array.IndexOf(Of String)(RowOffTestata("IDPVAttivazione").ToString.Split({"|"c}, StringSplitOptions.None), _PuntoVendita.ID.ToString) = -1 Then
                                FS.WriteLine(GetRecordTestataOfferta(RowOffTestata))
                                ' The trimmed header code is passed so that each 11 record names
                                ' its offer; GetRecordDettaglioOfferta also closes every detail
                                ' row.
                                For Each RecArt In GetRecordDettaglioOfferta(RowOffTestata("Codice").ToString.Trim, RowOffTestata.GetChildRows("TestateOff_DettaglioOff"), ArrOfferteEscludere)
                                    FS.WriteLine(RecArt)
                                Next
                            Else
                                'Chiudo subito le offerte non inerenti al punto vendita
                                For Each RowDett As DataRow In RowOffTestata.GetChildRows("TestateOff_DettaglioOff")
                                    ' For headers activated for other stores, the details are
                                    ' closed and nothing is written.
                                    RowDett("CodStato") = CInt(OffertaDettaglio_CodStato.DaNonEsportare).ToString("D")
                                Next
                            End If
                        Else
                            'Chiudo subito le offerte non inerenti al punto vendita
                            For Each RowDett As DataRow In RowOffTestata.GetChildRows("TestateOff_DettaglioOff")
                                RowDett("CodStato") = CInt(OffertaDettaglio_CodStato.DaNonEsportare).ToString("D")
                            Next
                        End If

                        ' The header's state changes whether or not the header belonged to this
                        ' store: DaAttivare and Pubblicato become DaAzzerare, Terminato becomes
                        ' DaNonEsportare, and other states stay as they are.
                        Select Case CType(RowOffTestata("CodStato"), OffertaTestata_Stato)
                            Case OffertaTestata_Stato.DaAttivare, OffertaTestata_Stato.Pubblicato
                                RowOffTestata("CodStato") = CInt(OffertaTestata_Stato.DaAzzerare).ToString("D")
                            Case OffertaTestata_Stato.Terminato
                                RowOffTestata("CodStato") = CInt(OffertaTestata_Stato.DaNonEsportare).ToString("D")
                            Case Else
                        End Select
                    Next
                End With
            End If

            'Coupons
            If VarCoupons IsNot Nothing Then
                ' Every coupon row is examined; unlike the offers, no state filter is applied
                ' before the store test.
                With VarCoupons.Tables("Coupon")
                    'Estraggo TUTTI I Coupon da esportare 
                    'Verifico PV Attivazione Coupon per eventualmente rifiutare il Coupon 
                    '  caso di Coupon non attivato su punto vendita lo accontento fittiziamente 
                    '  mettendo come Stato Coupon 99 
                    For I = 0 To .Rows.Count - 1
                        RowCoupon = .Rows(I)
                        ' Uses the same pipe-list test on IDPVAttivazione as the offers. A coupon
                        ' for this store is written with the 26 record first and then its 27 to 32
                        ' sub-records grouped by type; a coupon for any other store is only set to
                        ' DaNonEsportare.
                        If Not Array.IndexOf(Of String)(RowCoupon("IDPVAttivazione").ToString.Split({"|"c}, StringSplitOptions.None), _PuntoVendita.ID.ToString) = -1 Then
                            'Coupons
                            FS.WriteLine(GetRecordCoupon(RowCoupon))
                            '  Messagi Scontrino                 
                            For Each RowMsgScontrino In RowCoupon.GetChildRows("Coupon_CouponMsgScontrino")
                                FS.WriteLine(GetRecordCouponMsgScontrino(RowMsgScontrino))
                            Next
                            '  Soglie Spesa                 
                            For Each RowSogliaSpesa In RowCoupon.GetChildRows("Coupon_CouponSoglieSpesa")
                                FS.WriteLine(GetRecordCouponSogliaSpesa(RowSogliaSpesa))
                            Next
                            '  Valore Beneficio                 
                            For Each RowValBeneficio In RowCoupon.GetChildRows("Coupon_CouponValoriBeneficioconst")
                                FS.WriteLine(GetRecordCouponValBeneficio(RowValBeneficio))
                            Next
                            '  Articoli                 
                            For Each RowArticoli In RowCoupon.GetChildRows("Coupon_CouponArts")
                                FS.WriteLine(GetRecordCouponArt(RowArticoli))
                            Next
                            '  Reparti Cassa                 
                            For Each RowRepCassa In RowCoupon.GetChildRows("Coupon_CouponRepsCassa")
                                FS.WriteLine(GetRecordCouponRepCassa(RowRepCassa))
                            Next
                            '  Categoria Tessera Fidelity                 
                            For Each RowCatTessFid In RowCoupon.GetChildRows("Coupon_CouponCatTessFid")
                                FS.WriteLine(GetRecordCouponCatTessFid(RowCatTessFid))
                            Next
                            'Stato Coupon
                            Select Case CType(RowCoupon("CodStato"), OffertaTestata_Stato)
                                ' The coupon state follows the offer header rule, using the
                                ' OffertaTestata_Stato values.
                                Case OffertaTestata_Stato.DaAttivare, OffertaTestata_Stato.Pubblicato
                                    RowCoupon("CodStato") = CInt(OffertaTestata_Stato.DaAzzerare).ToString("D")
                                Case OffertaTestata_Stato.Terminato
                                    RowCoupon("CodStato") = CInt(OffertaTestata_Stato.DaNonEsportare).ToString("D")
                                Case Else
                            End Select
                        Else
                            ' Coupon da non piu pubblicare
                            RowCoupon("CodStato") = CInt(OffertaTestata_Stato.DaNonEsportare).ToString("D")
                        End If
                    Next
                End With
            End If

            ' Export Operazioni Centralizzazione PV (Per sola testa cassa pv primario) 

            ' Ottieni Id del PV inerente l'esportatore (per sicurezza non lo passiamo come parametro) 

            Using xPV As New PuntiVendita(_DBParams)
                Dim IDPV As Integer = xPV.GetItemID(PuntoVendita.Codice)
                Using xOpCent As New OperazioniCentralizzazione(_DBParams)

                    ' Filter text for ItemList: operations of this store that are not yet
                    ' exported, sorted by DataInserimento so the oldest come first.
                    Dim KeyFilter As String = "IDPV" & " = " & IDPV &
                                              " AND " & "FLEsportato" & " = " & "0"
                    Dim SortList As String = "DataInserimento"
                    Dim T As DataTable = xOpCent.ItemList(Nothing, KeyFilter, SortList)
                    ' Each operation gets its 70 record and is then flagged as exported by its
                    ' IDPVOpCentralizzazione, one at a time, while the file is still open.
                    For Each Row As DataRow In T.Rows
                        FS.WriteLine(GetRecordOperazioneCentralizzazione(Row))
                        xOpCent.SetExportFlag(CLng(Row("IDPVOpCentralizzazione")))
                    Next

                End Using
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Stores only the connection parameters; the caller sets the other properties afterwards.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
    End Sub

End Class
