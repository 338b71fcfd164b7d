Imports Sydadex.Base.Enumerati

Public Class LogicaGestDocBase

#Region "Data Layer"

#End Region

#Region "Metodi"

    Private _dtDocVendTotali As DataTable

    ''' <summary>
    ''' Calcola il valore delle Spese di Trasporto.
    ''' </summary>
    ''' <param name="TotaleMerce">Valore della merce</param>
    ''' <param name="SpeseTraspPerc">Importo percentuale per il calcolo delle spese trasporto</param>
    ''' <param name="SpeseTraspVal">Valore delle spese trasporto</param>
    Public Function DocVend_ComputeSpeseTrasp(ByVal TotaleMerce As Decimal, _
                                        ByVal SpeseTraspPerc As Decimal, _
                                        ByVal SpeseTraspVal As Decimal) As Decimal

        ' Only the percentage part is rounded; the fixed value is added as is. Example: 123.45 at
        ' 10% gives 12.345, rounded to 12.35, plus 5 gives 17.35.
        Return (If(SpeseTraspPerc = 0, 0, Math.Round(TotaleMerce * SpeseTraspPerc / 100, 2, MidpointRounding.AwayFromZero)) + SpeseTraspVal)

    End Function

    ''' <summary>
    ''' Calcolo del totale merce (riferito solo alle righe di tipo Merce e quelle di tipo "Freccia Giu")
    ''' </summary>
    ''' <param name="RigheDoc">Collection delle righe del doc. su cui effettuare i calcoli</param>
    Public Function DocVend_ComputeTotaleMerce(ByVal RigheDoc As DataTable) As Decimal

        ' Counts goods and arrow rows, but excludes rows whose ArtCompostoRigaRifCodTipo is
        ' FreccGiuInizio and any gift rows.
        Dim strFiltroGenerico As String = _
               String.Format("{0} IN ({1:D}, {2:D}, {3:D}) AND ", "CodTipo", DocVendRiga_Tipo.Merce, DocVendRiga_Tipo.FreccGiuInizio, DocVendRiga_Tipo.FreccGiuFine) & _
               String.Format("{0} <> {1:D} AND ", "ArtCompostoRigaRifCodTipo", DocVendRiga_Tipo.FreccGiuInizio) & _
               String.Format("{0} = {1:D}", "CodOmaggio", DocVendRiga_TipoOmaggio.NonOmaggio)


        ' Compute returns DBNull when no row matches, so an empty selection gives 0.
        Dim objValore As Object = RigheDoc.Compute(String.Format("SUM({0})", "Totale"), strFiltroGenerico)
        If Not objValore Is Nothing AndAlso Not IsDBNull(objValore) Then
            Return CDec(objValore)
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Calcola l'imponibile del documento tenendo conto degli sconti globali, dei costi aggiuntivi globali, delle spese di trasporto, dell'iva su queste ultime e di eventuali omaggi
    ''' </summary>
    ''' <param name="RigheDoc">DataTable delle righe del documento su cui effettuare il calcolo</param>
    ''' <param name="TotaleMerce">Totale merce</param>
    ''' <param name="ValoreCostoAggSconto">Valore dei costi aggiuntivi e degli sconti globali sul documento</param>
    ''' <param name="ValoreSpeseTrasp">Valore delle spese di trasporto sul documento</param>
    ''' <param name="AliquotaIVASpeseTrasp">Aliquota IVA da applicare alle spese di trasporto</param>
    Private Function DocVend_ComputeImponibile(ByVal RigheDoc As DataTable, _
                                        ByVal TotaleMerce As Decimal, _
                                        ByVal ValoreCostoAggSconto As Decimal, _
                                        ByVal ValoreSpeseTrasp As Decimal, _
                                        ByVal AliquotaIVASpeseTrasp As Decimal) As Decimal

        Dim ImponibileSped As Decimal = Sydadex.Shared.MathFunctions.MenoIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 2)
        Dim ImportoRigaAggSconto, ImportoRiga, AliquotaIVA, ImponibileRiga As Decimal
        Dim Quantita As Integer
        Dim UnitaDiMisura As Decimal
        ' This filter must stay identical to the one in DocVend_ComputeTotaleMerce. Each row's
        ' share divides by that total, so both must cover the same rows.
        Dim strFiltroGenerico As String = _
               String.Format("{0} IN ({1:D}, {2:D}, {3:D}) AND ", "CodTipo", DocVendRiga_Tipo.Merce, DocVendRiga_Tipo.FreccGiuInizio, DocVendRiga_Tipo.FreccGiuFine) & _
               String.Format("{0} <> {1:D} AND ", "ArtCompostoRigaRifCodTipo", DocVendRiga_Tipo.FreccGiuInizio) & _
               String.Format("{0} = {1:D}", "CodOmaggio", DocVendRiga_TipoOmaggio.NonOmaggio)

        For Each drXRiga As DataRow In RigheDoc.Select(strFiltroGenerico, "NumRiga")

            If Not drXRiga("Totale") Is Nothing AndAlso Not IsDBNull(drXRiga("Totale")) Then

                ImportoRiga = CDec(drXRiga("Totale")) 'Qx*P
                ' Rows with a zero total are skipped. Every other row gets its proportional share.
                ' Example: a row of 200 with TotaleMerce 1000 and a net -50 becomes 200 + (-50 ×
                ' 0.2) = 190.
                If ImportoRiga <> 0 Then

                    AliquotaIVA = CDec(drXRiga("AliquotaIVA"))

                    'Associo la quota parte del costo aggiuntivo o sconto complessivo alla riga, calcolandola in proporzione al valore della riga rispetto al totale merce.
                    ImportoRigaAggSconto = ImportoRiga + _
                                        If(ValoreCostoAggSconto = 0, 0, ValoreCostoAggSconto * (ImportoRiga / TotaleMerce))

                    If CDec(drXRiga("QtaMisura")).Equals(0D) Then

                        'Caso delle righe di MERCE  non confezionata e non a peso

                        'Ricavo il prezzo della unità di vendita
                        Quantita = CInt(drXRiga("Quantita"))
                        ' A zero quantity is treated as 1 so the division below cannot throw
                        ' DivideByZeroException.
                        If Quantita = 0 Then Quantita = 1

                        ' Goods sold by the package are converted to pieces, so the per-unit value
                        ' below refers to a single piece.
                        If CBool(drXRiga("UnitaMisuraFLImballo")) Then
                            'Nel caso che la riga di merce sia venduta per imballo ricavo il valore riferito al pezzo
                            Quantita = Quantita * CInt(drXRiga("PezziImballo"))
                        End If

                        ' The conversion is applied to the per-unit value and then multiplied back
                        ' by the quantity, with a last argument of 0 instead of the 2 used for
                        ' shipping.
                        ImponibileRiga = Sydadex.Shared.MathFunctions.MenoIVA((ImportoRigaAggSconto / Quantita), AliquotaIVA, 0) * Quantita

                    Else

                        'Righe di MERCE confezionata o a peso
                        'Ricavo il prezzo della unità di misura
                        UnitaDiMisura = CDec(drXRiga("QtaMisura"))

                        ImponibileRiga = Sydadex.Shared.MathFunctions.MenoIVA((ImportoRigaAggSconto / UnitaDiMisura), AliquotaIVA, 0) * UnitaDiMisura

                    End If

                    ImponibileSped = ImponibileSped + ImponibileRiga
                End If
            End If
        Next

        ' Only the accumulated sum is rounded, to 2 decimals away from zero. The per-row values
        ' are added unrounded.
        Return Math.Round(ImponibileSped, 2, MidpointRounding.AwayFromZero)

    End Function

    ''' <summary>
    ''' Calcolo dei totali. Si utilizza come "layer fisico" il DataTable dei Totali.
    ''' </summary>
    ''' <param name="Righe">Righe doc. vendita sulle quali effettuare il calcolo</param>
    ''' <param name="SubTotCostoAggPerc">Valore Percentuale Costo Agg. globale</param>
    ''' <param name="SubTotCostoAggVal">Valore Costo Agg. globale</param>
    ''' <param name="SubTotScontoPerc">Valore Percentuale Sconto globale</param>
    ''' <param name="SubTotScontoVal">Valore Sconto globale</param>
    ''' <param name="SpeseTraspPerc">Valore percentuale delle spese di trasporto</param>
    ''' <param name="SpeseTraspVal">Valore delle spese di trasporto</param>
    ''' <returns>DataTable contenente i totali aggiornati</returns>
    Public Function DocVend_ComputeTotali(ByRef Righe As DataTable, _
                                           ByVal SubTotCostoAggPerc As Decimal, ByVal SubTotCostoAggVal As Decimal, _
                                           ByVal SubTotScontoPerc As Decimal, ByVal SubTotScontoVal As Decimal, _
                                           ByVal SpeseTraspPerc As Decimal, ByVal SpeseTraspVal As Decimal, _
                                           ByVal AliquotaIVASpeseTrasp As Decimal, _
                                           ByVal EseguiVentilazioneCostiAggSconti As Boolean) As DataTable


        ' The same DataTable instance is reused and cleared on every call, so a table returned
        ' earlier is overwritten by the next computation.
        If _dtDocVendTotali Is Nothing Then

            'Creo la struttura fisica del DataTable 
            _dtDocVendTotali = New DataTable()
            _dtDocVendTotali.BeginInit()
            _dtDocVendTotali.Columns.Add(New DataColumn("Codice", GetType(Integer)))
            _dtDocVendTotali.Columns.Add(New DataColumn("Descrizione", GetType(String)))
            _dtDocVendTotali.Columns.Add(New DataColumn("Valore", GetType(Decimal)))
            With _dtDocVendTotali
                ' The key on Codice lets LoadDataRow update the row with that code if it exists or
                ' add it if not.
                .PrimaryKey = New DataColumn() {.Columns("Codice")}
            End With
            _dtDocVendTotali.EndInit()

        Else
            'Azzero i valori
            _dtDocVendTotali.Clear()
        End If

        'array dei totali
        'Codice; Descrizione; Valore
        '0   Num. Pezzi (Num Righe)          
        '1   Merce
        '2   Costi/Sconti
        '3   Spese Trasporto
        '4   Totale
        '5   Imponibile
        '6   Imposta


        Dim dblTotaleMerce, dblValoreCostoSpeseTrasporto, _
            dblValoreCostoSconto, dblImpSpedizione, dblTotale As Decimal
        Dim intNumQuantitaPezzi As Object

        dblTotaleMerce = DocVend_ComputeTotaleMerce(Righe)
        ' Example: goods 1000, a 5% discount plus 10 gives 60, a 2% surcharge gives 20 and
        ' shipping of 15 gives a total of 1000 + 15 + 20 - 60 = 975.
        dblValoreCostoSconto = If(SubTotScontoPerc = 0, 0, Math.Round(dblTotaleMerce * SubTotScontoPerc / 100, 2, MidpointRounding.AwayFromZero)) + SubTotScontoVal
        dblValoreCostoSpeseTrasporto = If(SubTotCostoAggPerc = 0, 0, Math.Round(dblTotaleMerce * SubTotCostoAggPerc / 100, 2, MidpointRounding.AwayFromZero)) + SubTotCostoAggVal
        dblImpSpedizione = DocVend_ComputeSpeseTrasp(dblTotaleMerce, SpeseTraspPerc, SpeseTraspVal)
        dblTotale = dblTotaleMerce + dblImpSpedizione + dblValoreCostoSpeseTrasporto - dblValoreCostoSconto

        'In questo caso il costo agg. non è sommato, perchè i costi aggiuntivi e lo sconto globali
        'diventano parte integrante della merce, non vanno a sommarsi.

        'Calcolo l'imponibile
        '(Quota-odl-proporzionale-sulla-riga-del-costo-agg.-o-sconto-globale / Quantità) calcolata poi per la Quantità
        Dim dblImponibileMerci As Decimal = DocVend_ComputeImponibile(Righe, dblTotaleMerce, _
                                                                        dblValoreCostoSpeseTrasporto - dblValoreCostoSconto, dblImpSpedizione, AliquotaIVASpeseTrasp)

        ' Only Merce rows are summed, including gift rows. CInt rounds a fractional sum to the
        ' nearest even integer.
        intNumQuantitaPezzi = Righe.Compute(String.Format("SUM({0})", "Quantita"), _
                                                String.Format("{0} = {1:D}", "CodTipo", DocVendRiga_Tipo.Merce))

        _dtDocVendTotali.BeginLoadData()
        _dtDocVendTotali.LoadDataRow(New Object() {0, "Num. Pezzi", _
                                        If(intNumQuantitaPezzi Is Nothing OrElse IsDBNull(intNumQuantitaPezzi), 0, CInt(intNumQuantitaPezzi))}, True)
        _dtDocVendTotali.LoadDataRow(New Object() {1, "Merce", dblTotaleMerce}, True)
        _dtDocVendTotali.LoadDataRow(New Object() {2, "Costi\Sconti", _
                                            dblValoreCostoSpeseTrasporto - dblValoreCostoSconto}, True)
        _dtDocVendTotali.LoadDataRow(New Object() {3, "Spese Trasp.", _
                                            dblImpSpedizione}, True)
        _dtDocVendTotali.LoadDataRow(New Object() {4, "Totale", dblTotale}, True)
        _dtDocVendTotali.LoadDataRow(New Object() {5, "Imponibile", dblImponibileMerci}, True)
        ' The tax is the total minus the taxable amount, not a sum of row taxes, so rounding
        ' differences end up here.
        _dtDocVendTotali.LoadDataRow(New Object() {6, "Imposta", dblTotale - dblImponibileMerci}, True)
        _dtDocVendTotali.EndLoadData()

        'Ora distribuisco proporzionalmente sulle righe dell'rdv il costo aggiuntivo o lo sconto
        'dichiarato globalmente nella testata.
        If EseguiVentilazioneCostiAggSconti Then
            ' This runs after the totals are loaded and writes ValVentilazione straight into the
            ' caller's rows. It uses the same net surcharge minus discount that was passed to the
            ' taxable amount.
            DocVend_VentilaCostiAggSconti(dblTotaleMerce, dblValoreCostoSpeseTrasporto - dblValoreCostoSconto, Righe)
        End If

        Return _dtDocVendTotali
    End Function

    ''' <summary>
    ''' Procedura che man mano che si aggiunge una riga di documento a video aggiorna o attribuisce il valore totale dello sconto/costo aggiuntivo globale
    ''' alle righe stesse (calcolandone il proporzionale in rapporto al valore della singola riga).
    ''' </summary>
    ''' <param name="ValoreMerce">Valore totale delle righe di merce dell'rdv.</param>
    ''' <param name="ValCostoAggSconti">Valore complessivo dei costi aggiuntivi e degli sconti globali</param>
    Private Sub DocVend_VentilaCostiAggSconti(ByVal ValoreMerce As Decimal, _
                                  ByVal ValCostoAggSconti As Decimal, ByRef Righe As DataTable)

        ' Declared outside the loop so that after the loop it still holds the last selected row in
        ' NumRiga order, which takes the remainder. If no row matches, it stays Nothing and no
        ' remainder is written.
        Dim drxRiga As DataRow = Nothing
        Dim I As Integer

        'Scarico -esclusivamente- delle righe della merce e costi aggiuntivi manuali usate nella tipologia di ventilazione automatica dei costi aggiuntivi "Ripartisci su righe manualix."
        'prima dell'operazione di ventilazione e ricalcolo dei totali come impostazione predefinita.
        If ValCostoAggSconti = 0 Then
            ' With no global surcharge or discount, ValVentilazione is reset on every row of every
            ' type, not just on goods rows.
            For I = 0 To Righe.Rows.Count - 1
                drxRiga = Righe.Rows(I)
                drxRiga("ValVentilazione") = 0D
            Next
            Return
        End If

        Dim strCodTipoRighe() As String = New String() {DocVendRiga_Tipo.Merce.ToString("D"), _
                                                        DocVendRiga_Tipo.FreccGiuInizio.ToString("D"), _
                                                        DocVendRiga_Tipo.FreccGiuFine.ToString("D")}
        Dim strFiltroRighe As String = String.Format("{0} IN ({1}) AND {2} <> 0 AND {3} = {4:D}", _
                                            "CodTipo", String.Join(",", strCodTipoRighe), _
                                            "Totale", "CodOmaggio", DocVendRiga_TipoOmaggio.NonOmaggio)

        Dim decValTotRighe As Decimal = 0
        Dim decPercVentilazione, decValVentilazione As Decimal

        For Each drxRiga In Righe.Select(strFiltroRighe, "NumRiga")

            decPercVentilazione = CDec(drxRiga("Totale")) / ValoreMerce
            ' Each share is rounded to 8 decimals. Example: 10 spread over three equal rows gives
            ' 3.33333333 each, which sums to 9.99999999, so the last row becomes 3.33333334.
            decValVentilazione = Math.Round(ValCostoAggSconti * decPercVentilazione, 8, MidpointRounding.AwayFromZero)
            drxRiga("ValVentilazione") = decValVentilazione

            decValTotRighe += decValVentilazione

        Next

        'Se il totale delle ventilazioni risulta diverso dallo sconto/costo aggiuntivo globale complessivo allora
        'metto l'eventuale differenza nell'ultima riga.
        If Not drxRiga Is Nothing AndAlso ValCostoAggSconti <> decValTotRighe Then drxRiga("ValVentilazione") = CDec(drxRiga("ValVentilazione")) + (ValCostoAggSconti - decValTotRighe)

    End Sub

    ''' <summary>
    '''  Ritorna il prossimo numero di riga disponibile
    ''' </summary>
    ''' <param name="Righe">DataTable delle righe dell'Rdv.</param>
    Public Function DocVend_ComputeNumRiga(ByRef Righe As DataTable) As Integer

        Dim objNumRiga As Object = Righe.Compute( _
                                        String.Format("MAX({0})", "NumRiga"), String.Empty)
        If Not objNumRiga Is Nothing AndAlso Not IsDBNull(objNumRiga) Then
            ' The next number is the maximum plus 1, so gaps left by deleted rows are not reused.
            ' An empty table gives 1.
            Return CInt(objNumRiga) + 1
        End If

        Return 1

    End Function

    ''' <summary>
    ''' Crea una nuova riga di tipo Nota per l'Rdv.
    ''' </summary>
    ''' <param name="Nota">Testo della nota</param>
    ''' <param name="Righe">DataTable delle righe dell'Rdv.</param>
    ''' <param name="CodTipo">Codice del tipo di riga</param>
    ''' <param name="NumRiga">Riga insert della nota</param>
    ''' <param name="IDDocVendTestata">ID della testata Rdv.</param>
    ''' <param name="IDDocVendTestataRif">ID della testata RdV per riferimento nella riga (Servizio, Stampa, ecc...)</param>
    Public Function DocVend_AddRigaNota(ByVal Nota As String, _
                                         ByRef Righe As DataTable, _
                                         Optional ByVal CodTipo As DocVendRiga_Tipo = DocVendRiga_Tipo.Nota, _
                                         Optional ByVal NumRiga As Integer = -1, _
                                         Optional ByVal IDDocVendTestata As Long = -1, _
                                         Optional ByVal IDDocVendTestataRif As Long = -1, _
                                         Optional ByVal IDScontrino As Long = -1) As DataRow

        Dim drXRiga As DataRow = Righe.NewRow

        drXRiga("IDDocVendTestata") = IDDocVendTestata
        ' -1 asks for the next free number. The new row is not yet in Righe, so it does not count
        ' toward the maximum.
        drXRiga("NumRiga") = If(NumRiga = -1, DocVend_ComputeNumRiga(Righe), NumRiga)
        ' CodTipo is stored as the numeric value of the enum in text form, which the "D" filters
        ' elsewhere compare against.
        drXRiga("CodTipo") = CodTipo.ToString("D")
        drXRiga("IDArt") = -1
        drXRiga("Descrizione") = Nota
        drXRiga("IDUnitaMisura") = -1
        drXRiga("CodAliquotaIVA") = String.Empty
        drXRiga("AliquotaIVA") = -1D
        drXRiga("Prezzo") = 0D
        drXRiga("ScontoVal") = 0D
        drXRiga("ScontoPerc") = 0D
        drXRiga("CostoAggVal") = 0D
        drXRiga("CostoAggPerc") = 0D
        drXRiga("PrezzoNetto") = 0D
        drXRiga("Quantita") = 0D
        drXRiga("QtaMisura") = 0D
        drXRiga("Imponibile") = 0D
        drXRiga("Imposta") = 0D
        drXRiga("IDScontrino") = IDScontrino
        drXRiga("Nota") = String.Empty
        drXRiga("IDDocVendTestataRif") = IDDocVendTestataRif
        drXRiga("NumRigaRif") = -1
        drXRiga("ArtCompostoNumRigaRif") = -1
        drXRiga("SiglaUnitaMisura") = String.Empty
        drXRiga("CodArt") = String.Empty
        drXRiga("CodTipoVendArt") = Articolo_TipoVend.QuantitaFissa.ToString("D")
        drXRiga("CodOmaggio") = DocVendRiga_TipoOmaggio.NonOmaggio.ToString("D")
        drXRiga("Lotto") = String.Empty
        drXRiga("DataLotto") = #1/1/1900#
        drXRiga("DataScadenzaLotto") = #1/1/1900#

        ' A zero Totale keeps the note out of the goods total and out of the cost and discount
        ' distribution.
        drXRiga("Totale") = 0D

        ' The row is added to the caller's table, so a later call with NumRiga = -1 numbers after
        ' it.
        Righe.Rows.Add(drXRiga)

        Return drXRiga

    End Function

#End Region


End Class
