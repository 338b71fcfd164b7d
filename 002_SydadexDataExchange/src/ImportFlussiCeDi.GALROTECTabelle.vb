' Turns fixed-width records whose fields are separated by "!" into keyed DataTables of prices,
' scale data and label data, and turns offer records into offer header and detail items held in
' the class's shared collections. Each table reader opens the file only if it exists and skips
' lines shorter than a fixed length. It then merges lines that share a key through the table's
' primary key and Rows.Find. GALROTEC_Offerte writes the header first and then a detail line that
' points to the header's ID, so that order must stay.
Partial Public Class ImportFlussiCeDi

#Region "Metodi GALROTEC"
    ''' <summary>
    ''' Builds a price table keyed on supplier article code plus start date; when a later line has
    ''' the same key, it overwrites the prices, so the last one wins.
    ''' </summary>
    Private Function GALROTEC_GetDataTablePrezzi(ByVal FileVar As String) As DataTable
        Dim dt As New DataTable

        dt.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        dt.Columns.Add(New DataColumn("DataDecorrenza", GetType(Date)))
        dt.Columns.Add(New DataColumn("PrzListino", GetType(Decimal)))
        dt.Columns.Add(New DataColumn("PrzVendita", GetType(Decimal)))

        ' The composite primary key lets Rows.Find below locate an existing row, and makes
        ' Rows.Add reject a duplicate key.
        dt.PrimaryKey = New DataColumn() {dt.Columns("CodArtForn"), dt.Columns("DataDecorrenza")}

        ' When the file is missing, the caller gets an empty table that still has all its columns.
        If IO.File.Exists(FileVar) Then
            Using sr As New IO.StreamReader(FileVar)
                Dim str As String
                Do
                    str = sr.ReadLine
                    If str Is Nothing Then Exit Do

                    ' Only the first 433 characters are split, so longer lines are cut and shorter
                    ' ones are dropped whole.
                    If str.Length < 433 Then Continue Do

                    Dim RecParts() As String = str.Substring(0, 433).Split("!"c)
                    ' Field 2 is the record type; only types 01, 04 and 07 produce prices.
                    If RecParts(2) <> "01" And RecParts(2) <> "04" And RecParts(2) <> "07" Then Continue Do

                    ' Leading zeros are stripped so codes match across files, e.g. " 000123 "
                    ' becomes "123"; a code of all zeros becomes an empty string.
                    Dim CodArtForn As String = RecParts(9).Trim.TrimStart("0"c)

                    ' The single "d" in the pattern accepts a one- or two-digit day at the end of
                    ' the field.
                    Dim DataDecorrenza As Date = Date.ParseExact(RecParts(3), "yyyyMMd", System.Globalization.CultureInfo.InvariantCulture)
                    ' The list price is characters 16–21 of field 20 in hundredths, e.g. "001250"
                    ' gives 12.50.
                    Dim PrzListino As Decimal = Decimal.Parse(RecParts(20).Substring(16, 6), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 100
                    ' The selling price is field 13 in thousandths, e.g. "0012500" gives 12.5.
                    Dim PrzVendita As Decimal = Decimal.Parse(RecParts(13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000

                    Dim dr As DataRow = dt.Rows.Find(New Object() {CodArtForn, DataDecorrenza})
                    If dr Is Nothing Then
                        dt.Rows.Add(CodArtForn, DataDecorrenza, PrzListino, PrzVendita)
                    Else
                        dr("PrzListino") = PrzListino
                        dr("PrzVendita") = PrzVendita
                    End If
                Loop
            End Using
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Builds scale data keyed on article, counter and scale code, with the same length and
    ''' record-type filters as the price table; a later matching line overwrites an earlier one.
    ''' </summary>
    Private Function GALROTEC_GetDataTableInfoBilancia(ByVal FileVar As String) As DataTable
        Dim dt As New DataTable

        dt.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        dt.Columns.Add(New DataColumn("CodBanco", GetType(Short)))
        dt.Columns.Add(New DataColumn("Codice", GetType(String)))
        dt.Columns.Add(New DataColumn("CodTipo", GetType(String)))
        dt.Columns.Add(New DataColumn("CodCassa", GetType(String)))
        dt.Columns.Add(New DataColumn("Tara", GetType(Short)))
        dt.Columns.Add(New DataColumn("Tracciabilita", GetType(Boolean)))
        dt.Columns.Add(New DataColumn("LayoutEtichetta", GetType(Short)))

        ' With an empty-string default, rows whose record carries no ingredient flag hold ""
        ' rather than DBNull.
        dt.Columns.Add(New DataColumn("Ingredienti1", GetType(String)) With {.DefaultValue = String.Empty})
        dt.Columns.Add(New DataColumn("Ingredienti2", GetType(String)) With {.DefaultValue = String.Empty})
        dt.Columns.Add(New DataColumn("Ingredienti3", GetType(String)) With {.DefaultValue = String.Empty})
        dt.Columns.Add(New DataColumn("Ingredienti4", GetType(String)) With {.DefaultValue = String.Empty})

        dt.PrimaryKey = New DataColumn() {dt.Columns("CodArtForn"), dt.Columns("CodBanco"), dt.Columns("Codice")}

        If IO.File.Exists(FileVar) Then
            Using sr As New IO.StreamReader(FileVar)
                Dim str As String
                Do
                    str = sr.ReadLine
                    If str Is Nothing Then Exit Do

                    If str.Length < 433 Then Continue Do

                    Dim RecParts() As String = str.Substring(0, 433).Split("!"c)
                    ' The first character of field 20 is the scale type; type "0" lines are
                    ' dropped a few lines below.
                    Dim CodTipo As String = RecParts(20).Substring(0, 1)

                    If RecParts(2) <> "01" And RecParts(2) <> "04" And RecParts(2) <> "07" Then Continue Do
                    ' Only lines whose third character of field 16 is 1 or 3 are kept.
                    If RecParts(16).Substring(2, 1) <> "1" And RecParts(16).Substring(2, 1) <> "3" Then Continue Do
                    If CodTipo = "0" Then Continue Do

                    Dim CodArtForn As String = RecParts(9).Trim.TrimStart("0"c)
                    ' Short.Parse throws on a non-numeric counter code, which stops reading the
                    ' whole file.
                    Dim CodBanco As Short = Short.Parse(RecParts(17).Substring(0, 2).Trim)
                    Dim Codice As String = RecParts(18).Substring(0, 4).Trim

                    ' A missing key gives a new detached row; a found row is updated in place by
                    ' the same assignments.
                    Dim drInfoBilancia As DataRow = dt.Rows.Find(New Object() {CodArtForn, CodBanco, Codice})
                    If drInfoBilancia Is Nothing Then
                        drInfoBilancia = dt.NewRow
                    End If

                    With drInfoBilancia
                        .Item("CodArtForn") = CodArtForn
                        .Item("CodBanco") = CodBanco
                        .Item("Codice") = Codice

                        ' Types 1 and 3 map to LibFunzionalita and any other non-zero type to
                        ' NormaleFunzionalita; "D" stores the enum's numeric value as a string.
                        .Item("CodTipo") = If(CodTipo = "1" OrElse CodTipo = "3", Sydadex.Base.Enumerati.ArtCodiceBilancia_Tipo.LibFunzionalita, Sydadex.Base.Enumerati.ArtCodiceBilancia_Tipo.NormaleFunzionalita).ToString("D")
                        ' Field 20 layout as used here: char 0 type, 1–4 tare, 5–6 label layout,
                        ' 7–13 till code, 14–15 traceability, and 16–21 list price, which the
                        ' price table reads.
                        With RecParts(20)
                            drInfoBilancia.Item("CodCassa") = .Substring(7, 7)
                            ' The four-character string goes into a Short column, which converts
                            ' it, e.g. "0120" becomes 120.
                            drInfoBilancia.Item("Tara") = .Substring(1, 4)
                            drInfoBilancia.Item("Tracciabilita") = (.Substring(14, 2) <> "00")
                            drInfoBilancia.Item("LayoutEtichetta") = Short.Parse(.Substring(5, 2))
                        End With
                        ' A leading "1" in field 19 marks ingredient text; the rest fills three
                        ' 50-character trimmed chunks and Ingredienti4 takes what is left,
                        ' untrimmed. With 130 characters, chunks 1 and 2 take 100, and the
                        ' remaining 30 are under 50, so they skip chunk 3 and go to Ingredienti4.
                        ' Without the flag, an existing row keeps its earlier ingredients.
                        If RecParts(19).Substring(0, 1) = "1" Then
                            Dim strIngredienti As String = RecParts(19).Remove(0, 1)
                            If strIngredienti.Length >= 50 Then
                                .Item("Ingredienti1") = strIngredienti.Substring(0, 50).Trim
                                strIngredienti = strIngredienti.Remove(0, 50)
                            End If
                            If strIngredienti.Length >= 50 Then
                                .Item("Ingredienti2") = strIngredienti.Substring(0, 50).Trim
                                strIngredienti = strIngredienti.Remove(0, 50)
                            End If
                            If strIngredienti.Length >= 50 Then
                                .Item("Ingredienti3") = strIngredienti.Substring(0, 50).Trim
                                strIngredienti = strIngredienti.Remove(0, 50)
                            End If
                            .Item("Ingredienti4") = strIngredienti
                        End If
                    End With

                    ' Only a newly created row is detached; adding a row already in the table
                    ' would throw.
                    If drInfoBilancia.RowState = DataRowState.Detached Then
                        dt.Rows.Add(drInfoBilancia)
                    End If
                Loop
            End Using
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Builds package data keyed on supplier article only; unlike the other readers, the first line
    ''' for a code wins and later ones are ignored.
    ''' </summary>
    Private Function GALROTEC_GetDataTableInfoEtichette(ByVal InfoLabelsFullFileName As String) As DataTable
        Dim dt As New DataTable

        dt.Columns.Add(New DataColumn("CodArtForn", GetType(String)))
        dt.Columns.Add(New DataColumn("UMConf", GetType(String)))
        dt.Columns.Add(New DataColumn("QtaConf", GetType(Decimal)))

        dt.PrimaryKey = New DataColumn() {dt.Columns("CodArtForn")}

        If IO.File.Exists(InfoLabelsFullFileName) Then
            Using sr As New IO.StreamReader(InfoLabelsFullFileName)
                Dim str As String
                Do
                    str = sr.ReadLine
                    If str Is Nothing Then Exit Do

                    ' This file uses fixed positions with no separator, and lines under 450
                    ' characters are skipped.
                    If str.Length < 450 Then Continue Do

                    Dim CodArtForn As String = str.Substring(9, 9).Trim.TrimStart("0"c)
                    ' Empty codes and the code "1" are skipped.
                    If String.IsNullOrEmpty(CodArtForn) OrElse CodArtForn = "1" Then Continue Do

                    Dim drInfoBilancia As DataRow = dt.Rows.Find(New Object() {CodArtForn})
                    If drInfoBilancia Is Nothing Then
                        Dim strUMConf As String = str.Substring(90, 2).ToUpper.Trim
                        ' Characters 92–97 hold the pack quantity in thousandths, e.g. "001500"
                        ' gives 1.5; this parse uses the current culture, and blank text throws.
                        Dim QtaConf As Decimal = Decimal.Divide(Decimal.Parse(str.Substring(92, 6).Trim), 1000)

                        drInfoBilancia = dt.NewRow
                        drInfoBilancia.Item("CodArtForn") = CodArtForn
                        ' A blank unit falls back to "PZ" and a zero quantity to 1.
                        drInfoBilancia.Item("UMConf") = If(String.IsNullOrEmpty(strUMConf), "PZ", strUMConf)
                        drInfoBilancia.Item("QtaConf") = If(QtaConf = 0, 1, QtaConf)

                        dt.Rows.Add(drInfoBilancia)
                    End If
                Loop
            End Using
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Creates or updates one offer header and one detail line from a price record (RecParts) and
    ''' its matching offer record (OffRecParts).
    ''' </summary>
    Private Sub GALROTEC_Offerte(ByVal RecParts() As String,
                            ByVal OffRecParts() As String,
                            ByVal IDClusterPrezzi As Integer,
                            Optional ByVal CodClusterPrezzi As String = Nothing,
                            Optional ByVal OnlyOneClusterPrezzi As Boolean = True
                            )
        Dim OffertaTestata As Sydadex.Offerte.OfferteTestata.OffertaTestata = Nothing
        Dim OffertaDettaglio As Sydadex.Offerte.OfferteDettaglio.OffertaDettaglio = Nothing

        With OffertaTestata
            .SetDefault()
            ' The code joins a 3-digit cluster code (only when several clusters are used, e.g. "5"
            ' becomes "005"), the yyMMdd part of the start and end date fields, offer field 37 or
            ' "000", and field 14.
            .Codice = String.Format("{0}{1}{2}{3}{4}",
                                    If(OnlyOneClusterPrezzi, String.Empty, String.Format("{0}", CodClusterPrezzi.PadLeft(3, "0"c))) _
                                    , RecParts(6).Substring(2, 6) _
                                    , RecParts(7).Substring(2, 6) _
                                    , If(OffRecParts.GetUpperBound(0) >= 37, OffRecParts(37), "000") _
                                    , RecParts(14)
                                   )
            .Descrizione = RecParts(5).Trim
            ' A blank description gives the plain label, otherwise the record's description is
            ' wrapped in parentheses.
            .Descrizione = If(String.IsNullOrEmpty(.Descrizione), "Offerta Ce.Di. Solmarket", String.Format("Offerta Ce.Di. Solmarket ({0})", .Descrizione))

            ' GetItemID returns -1 when no header matches both code and description.
            .ID = _OfferteTestata.GetItemID(.Codice, .Descrizione)
            If .ID <> -1 Then OffertaTestata = _OfferteTestata.GetItem(.ID)
            ' For an existing header that is not active, the record is dropped: neither the header nor its
            ' line is written.
            If .ID <> -1 AndAlso .CodStato <> Sydadex.Base.Enumerati.OffertaTestata_Stato.Attiva Then Exit Sub
        End With

        If OffertaTestata.ID = -1 Then
            ' A new header gets a two-digit suffix counting codes that already start with the same
            ' text, e.g. two such codes give "02". Single quotes are doubled for the LIKE filter.
            Dim QtaOffWithSameCode As Integer = _OfferteTestata.Count(String.Format("{0} LIKE '{1}%'", "Codice", OffertaTestata.Codice.Replace("'", "''")))
            OffertaTestata.Codice &= QtaOffWithSameCode.ToString("00")
        End If

        If OffertaTestata.ID = -1 Then
            ' Dates, price points, state and loyalty links are set only on new headers; an
            ' existing active header keeps its own values.
            OffertaTestata.DataInizio = Date.ParseExact(RecParts(6), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            OffertaTestata.DataFine = Date.ParseExact(RecParts(7), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

            OffertaTestata.IDPVAttivazione = _IDsPVClusterPrezzi
            OffertaTestata.IDClusterPrezzi = IDClusterPrezzi

            OffertaTestata.CodStato = Sydadex.Base.Enumerati.OffertaTestata_Stato.Attiva
            ' The loyalty collection is looked up only when the offer record reaches field 35 and
            ' that field is not "00000"; otherwise -1.
            OffertaTestata.IDRaccoltaFid = If(OffRecParts.GetUpperBound(0) >= 35 AndAlso OffRecParts(35) <> "00000", _RaccolteFid.GetItemID(OffRecParts(35).TrimStart("0"c), True), -1)
            ' Category "00" means no card category, stored as -1.
            OffertaTestata.IDCategoriaTessFid = If(RecParts(14) = "00", -1, _CategorieTessFid.GetItemID(RecParts(14).TrimStart("0"c)))

            OffertaTestata.IDTipoOfferta = -1
            OffertaTestata.IDPromo = -1
        End If

        ' The header is stored before the detail, which takes OffertaTestata.ID as its parent.
        If OffertaTestata.ID = -1 Then
            _OfferteTestata.AddItem(OffertaTestata)
        Else
            _OfferteTestata.UpdItem(OffertaTestata)
        End If

        With OffertaDettaglio
            .SetDefault()
            .IDOffertaTestata = OffertaTestata.ID

            ' Field 1 picks the target: "2" a department (only when _UsaRepCassaCeDi is set), "3"
            ' a merchandise class with no ID, anything else a supplier article. An unresolved
            ' department or article ends the call with the header already saved.
            Select Case RecParts(1)
                Case "2"
                    .CodTipoEntitaAnag = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Reparto
                    .IDEntitaAnag = If(_UsaRepCassaCeDi, _RepartiCassa.GetItemID(Integer.Parse(RecParts(8)), True), -1)
                    If .IDEntitaAnag = -1 Then Exit Sub
                Case "3"
                    .CodTipoEntitaAnag = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ClasseMerceologica
                    .IDEntitaAnag = -1
                Case Else
                    .CodTipoEntitaAnag = Sydadex.Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArticoliForn
                    .IDEntitaAnag = _ArticoliForn.GetItemIDArt(_intIDFornCeDi, RecParts(9).TrimStart("0"c))
                    If .IDEntitaAnag = -1 Then Exit Sub
            End Select

            ' A detail with the same header, entity type and entity is reloaded and then
            ' overwritten with the values below.
            .ID = _OfferteDettaglio.GetItemID(.IDOffertaTestata, .CodTipoEntitaAnag, .IDEntitaAnag)
            If .ID <> -1 Then OffertaDettaglio = _OfferteDettaglio.GetItem(.ID)

            .CodStato = Sydadex.Base.Enumerati.OffertaDettaglio_CodStato.Attivo
            ' Record type 06 is a conditional offer whose reward is the field 13 price; other
            ' types take their kind from field 4.
            Select Case RecParts(2) 'Tipo offerta
                Case "06"
                    .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Condizionale
                    .ValAtt = 1D
                    .ValAttStep = .ValAtt
                    .ValRicompensa = Decimal.Parse(RecParts(13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                Case Else
                    Select Case RecParts(4)
                        ' Code "01", like any code not listed, sets no type or values beyond the
                        ' defaults and the active state.
                        Case "01"
                        Case "02"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Sconto
                            ' ValAtt comes from offer field 23 and the reward is ValAtt minus
                            ' field 31, e.g. 10 and 7 give 3; both parse with the current culture.
                            .ValAtt = Decimal.Parse(OffRecParts(23))
                            .ValAttStep = .ValAtt
                            .ValRicompensa = .ValAtt - Decimal.Parse(OffRecParts(31))
                            .PrezzoVend = Decimal.Parse(RecParts(13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                        Case "03"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Qta
                            .ValAtt = 1D
                            .ValAttStep = .ValAtt
                            .PrezzoVend = Decimal.Parse(RecParts(13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                            ' Field 15 holds the reward in thousandths, e.g. "0000500" gives 0.5.
                            .ValRicompensa = Decimal.Parse(RecParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                        Case "04"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Sottocosto
                            .ValAtt = 1D
                            .ValAttStep = .ValAtt
                            .PrezzoVend = Decimal.Parse(RecParts(13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                            .ValRicompensa = Decimal.Parse(RecParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                        Case "06"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.SottocostoSottoSoglia
                            .ValAtt = 1D
                            .ValAttStep = .ValAtt
                            .PrezzoVend = Decimal.Parse(RecParts(13), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                            .ValRicompensa = Decimal.Parse(RecParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                        Case "07"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Sconto_CartaAgg
                            .ValAtt = 1D
                            .ValAttStep = .ValAtt
                            .ValRicompensa = Decimal.Parse(RecParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                        Case "26"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.Punti
                            .Descrizione = "Punti Fidelity"
                            ' The receipt subtotal threshold is offer field 18 in hundredths, e.g.
                            ' "5000" gives 50; ValAtt 0 with step 1 ties the reward to the
                            ' threshold rather than to a quantity.
                            .SogliaSubtotale = Decimal.Parse(OffRecParts(18)) / 100
                            .ValAtt = 0
                            .ValAttStep = 1D
                            .ValRicompensa = Decimal.Parse(RecParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                        Case "27"
                            .CodTipo = Sydadex.Base.Enumerati.OffertaDettaglio_Tipo.CartaFideltyCumuloBollini
                            .Descrizione = "Bollini"
                            .SogliaSubtotale = Decimal.Parse(OffRecParts(18)) / 100
                            .ValAtt = 0
                            .ValAttStep = 1D
                            .ValRicompensa = Decimal.Parse(RecParts(15), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture) / 1000
                    End Select
            End Select

            ' A -1 ID means no matching detail was found, so the line is added; otherwise the
            ' reloaded one is updated.
            If .ID = -1 Then
                _OfferteDettaglio.AddItem(OffertaDettaglio)
            Else
                _OfferteDettaglio.UpdItem(OffertaDettaglio)
            End If
        End With
    End Sub

#End Region

End Class
