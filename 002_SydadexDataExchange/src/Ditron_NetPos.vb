' Builds the "!"-separated text records that a point-of-sale system reads for articles, offers,
' fidelity cards, fidelity collections, point balances and till departments, and writes them to
' fixed-name files under _PathExport. Each private GetRecord function turns one DataRow, or a set
' of values, into one line, and every field is followed by "!". The public Applica overrides walk
' the DataSets, call those builders and write the lines. ApplicaVarArt and ApplicaInfoFidelity
' append to existing files, while ApplicaRepartiCassa rewrites its file. ApplicaVarArt also
' changes the CodStato of the article, cash-code and offer rows after it exports them.
Imports Sydadex.Base
Imports Sydadex.DataExchange.ExportsMFBase
Imports Sydadex.Base.Enumerati

Partial Public Class Ditron_NetPos

    Inherits ExportsMFBase

#Region "Member"

    ''' <summary>
    ''' Fixed file names combined with _PathExport. ApplicaVarArt writes the article and offer
    ''' files, ApplicaInfoFidelity writes the customer, collection and balance files, and
    ''' ApplicaRepartiCassa writes the department file.
    ''' </summary>
    Public Const VarArtFileName As String = "ARTICOLI.TXT"
    Public Const OfferteFileName As String = "OFFERTE.TXT"
    Public Const ClientiFileName As String = "CLIENTI.TXT"
    Public Const RaccolteFidFileName As String = "RACCOLTEFID.TXT"
    Public Const SaldiTessFidFileName As String = "SALDITESSFID.TXT"
    Public Const RepartiCassaFileName As String = "REPARTICASSA.TXT"

#End Region

#Region "Proprietà"
    ''' <summary>
    ''' Full path of the article file. ApplicaVarArt builds the same path itself with
    ''' IO.Path.Combine.
    ''' </summary>
    Public ReadOnly Property VarArtFullFileName As String
        Get
            Return IO.Path.Combine(_PathExport, VarArtFileName)
        End Get
    End Property

    ''' <summary>
    ''' Full path of the offer file, built the same way as the one that ApplicaVarArt opens for
    ''' appending.
    ''' </summary>
    Public ReadOnly Property OfferteFullFileName As String
        Get
            Return IO.Path.Combine(_PathExport, OfferteFileName)
        End Get
    End Property

#End Region

#Region "Metodi Privati"

    ''' <summary>
    ''' Builds one article line for a single cash code of an article. drArt gives the VAT rate,
    ''' department, status, sale type and name, and drArtCodCassa gives the barcode, code type,
    ''' price fields and fidelity data. When PrezzoVendOff is non-zero and the code is not a
    ''' fidelity-collection code, it is taken as the offer unit price. When it is zero, the price is
    ''' computed from the article's sale prices. Most fields are fixed constants.
    ''' </summary>
    Private Function GetRecordVariazioneArticolo(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, Optional PrezzoVendOff As Decimal = 0) As String

        Dim str As New Text.StringBuilder

        ' The code type drives the field-1 value, the price source, the offer-slot source,
        ' Conftype and the Abbinabile flag further down.
        Dim TipoCodiceCassa As ArtCodiceCassa_Tipo = drArtCodCassa("CodTipo")
        Dim CodOffertaCassa As Short = drArtCodCassa("CodOffertaCassa")

        'Codice Azione
        If (drArt("CodStato") = Articolo_CodStato.DaCancellare) OrElse (drArtCodCassa("CodStato") = ArtCodiceCassa_Stato.DaCancellare) Then
            str.Append("D!")
        Else
            str.Append("I!")
        End If

        'Codice Articolo
        Dim codice As String = drArtCodCassa("Codice").ToString.Trim
        str.Append(codice & "!")

        'Codice Campo 1
        If TipoCodiceCassa = ArtCodiceCassa_Tipo.RaccoltaFid Then
            str.Append("2!")
        Else
            str.Append("1!")
        End If

        'Descrizione Articolo
        Dim descr As String = GetDescrArtBreve(drArtCodCassa("Descrizione").ToString.Trim, drArt("Descrizione").ToString.Trim, drArt("DescrBreve").ToString.Trim, 20, Not PrezzoVendOff.Equals(0))
        str.Append(descr.PadRight(20) & "!")

        'Prezzo di Vendita
        Dim PrzOff As Decimal
        Dim numPezzi As Integer = CInt(drArtCodCassa("NumPezzi"))

        ' There are three price sources. With no offer price on a normal code, GetPrzVend works it
        ' out from the article's PrezziVendita child rows, the code's price and discounts, and the
        ' piece count. A fidelity-collection code uses its own Prezzo, raised to 0 if negative.
        ' Otherwise the offer unit price is multiplied by the piece count.
        If PrezzoVendOff = 0 AndAlso Not TipoCodiceCassa = ArtCodiceCassa_Tipo.RaccoltaFid Then
            PrzOff = GetPrzVend(drArt.GetChildRows("Articoli_PrezziVendita"), drArtCodCassa("Prezzo"), drArtCodCassa("ScontoVal"), drArtCodCassa("ScontoPerc"), numPezzi, PrezzoVendOff, 1)
        ElseIf TipoCodiceCassa = ArtCodiceCassa_Tipo.RaccoltaFid Then
            PrzOff = CDec(drArtCodCassa("Prezzo"))
            If PrzOff < 0 Then
                PrzOff = 0
            End If
        Else
            ' Example: an offer price of 1.50 on a code with NumPezzi 6 gives 9.00.
            PrzOff = PrezzoVendOff * numPezzi
        End If
        ' The price is sent in cents, truncated and zero-padded to nine digits: 9.00 becomes 900,
        ' which is written as "000000900". Fractions of a cent are dropped, not rounded.
        str.Append((Math.Truncate(PrzOff * 100)).ToString("000000000") & "!")

        'Aliquota IVA
        Dim aliqIVA As Decimal = drArt("AliquotaIVA")
        ' The invariant culture keeps "." as the decimal separator whatever the machine's locale,
        ' so a rate of 22 becomes "22.00000000".
        str.Append(aliqIVA.ToString("00.00000000", Globalization.CultureInfo.InvariantCulture) & "!")

        'Quantita Massima Ammessa
        str.Append("999999999!")

        'Lingua Descrizione Alternativa
        str.Append("0!")

        'Offerte per quantità
        Dim aQtaOfferte As String()
        ' Normal codes list the article's quantity-offer codes from GetCodiciOfferteQta. A
        ' fidelity-collection code lists only its own CodOffertaCassa, so it points at the offer
        ' record that ApplicaVarArt writes for a negative collection price.
        If Not TipoCodiceCassa = ArtCodiceCassa_Tipo.RaccoltaFid Then
            aQtaOfferte = GetCodiciOfferteQta(drArt("IDArt"))
        Else
            aQtaOfferte = {CodOffertaCassa.ToString}
        End If

        ' There are ten fixed offer slots. Slot n holds the nth code when the array has at least n
        ' entries, and "0" when it does not. Codes after the tenth are not written.
        If aQtaOfferte.Length >= 1 Then
            str.Append(aQtaOfferte(0) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 2 Then
            str.Append(aQtaOfferte(1) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 3 Then
            str.Append(aQtaOfferte(2) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 4 Then
            str.Append(aQtaOfferte(3) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 5 Then
            str.Append(aQtaOfferte(4) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 6 Then
            str.Append(aQtaOfferte(5) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 7 Then
            str.Append(aQtaOfferte(6) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 8 Then
            str.Append(aQtaOfferte(7) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 9 Then
            str.Append(aQtaOfferte(8) & "!")
        Else
            str.Append("0!")
        End If

        If aQtaOfferte.Length >= 10 Then
            str.Append(aQtaOfferte(9) & "!")
        Else
            str.Append("0!")
        End If

        'Numero Pianta
        str.Append("0!")

        'Flag Buoni
        str.Append("0!")

        'Trascodifica Pulsante
        str.Append("0!")

        'Descrizione Oppure Messaggio
        str.Append("0!")
        ' These seven "0" fields, together with the one just above, fill the description/message
        ' group.
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")

        'Flag Attivazione Offerta
        str.Append(aQtaOfferte.Length.ToString & "!")

        'Flag Ritorno a Prezzo Intero
        str.Append("0!")

        'Flag Visualizzazioni PLU Sintetiche
        str.Append("3!")

        'Stampa Rimozione
        str.Append("2!")

        'Debit Menu
        str.Append("3!")

        'Debit Riferimento
        str.Append("2!")

        'Debit Accredito
        str.Append("1!")

        'Debit Prelievo
        str.Append("1!")

        'Debit Lettura
        str.Append("1!")

        'Conftype
        Select Case TipoCodiceCassa
            ' The Conftype value depends on both the code type and the length of the trimmed
            ' barcode string: EAN13 codes give "1" for length 6 and "6" for length 7, ITF codes
            ' give "2" and "7", and every other code type gives "3".
            Case ArtCodiceCassa_Tipo.EAN13
                If codice.Length.Equals(6) Then 'EAN8
                    str.Append("1!")
                ElseIf codice.Length.Equals(7) Then 'EAN13
                    str.Append("6!")
                End If
            Case ArtCodiceCassa_Tipo.ITF
                If codice.Length.Equals(6) Then 'EAN8
                    str.Append("2!")
                ElseIf codice.Length.Equals(7) Then 'EAN13
                    str.Append("7!")
                End If
            Case Else
                str.Append("3!")
        End Select

        'Numero Voci Generico
        str.Append("2!")

        'Stampa Vendita
        str.Append("2!")

        'Stampa Rimozione
        str.Append(Space(16) & "!")

        'CONTROLLO SU DATI SENSIBILI
        str.Append("0!")
        ' Together with the "0" above, these make six zero fields for the sensitive-data control
        ' group.
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")
        str.Append("0!")

        'No Resi
        str.Append("0!")

        'CAMPI SPECIFICI

        'Tipo Codice Raccolta Fidelity
        Dim CodRaccoltaFid As String = drArtCodCassa("CodRaccoltaFid").ToString.Trim
        ' The fidelity-collection code is sent when the cash code has one, and "0" when it is
        ' empty or DBNull, because DBNull.ToString gives an empty string.
        If Not String.IsNullOrEmpty(CodRaccoltaFid) Then
            str.Append(CodRaccoltaFid & "!")
        Else
            str.Append("0!")
        End If

        'No Abbinabile
        str.Append("0!")

        'No Negativo
        str.Append("0!")

        'Costo in Punti
        Dim CostoPunti As Integer = drArtCodCassa("CostoPunti")
        ' The points cost is written as a plain integer with no padding. A value of 0 is written
        ' as "0".
        If Not CostoPunti = 0 Then
            str.Append(CostoPunti & "!")
        Else
            str.Append("0!")
        End If

        ' Two more zero fields follow the points cost.
        str.Append("0!")
        str.Append("0!")

        'Venduto A Peso
        Dim CodTipoVendArt As Articolo_TipoVend = drArt("CodTipoVendArt")
        ' Only PesoFisso articles get "3" here. Every other sale type gets "0".
        If CodTipoVendArt = Articolo_TipoVend.PesoFisso Then
            str.Append("3!")
        Else
            str.Append("0!")
        End If

        'Abbinabile
        If TipoCodiceCassa = ArtCodiceCassa_Tipo.EAN13 OrElse TipoCodiceCassa = ArtCodiceCassa_Tipo.ITF Then
            str.Append("0!")
        Else
            str.Append("1!")
        End If

        'Unita di Misura
        str.Append("PZ!")

        'Reparto Assegnato
        str.Append(drArt("CodRepartoCassa").ToString.PadLeft(4, "0"c) & "!")

        'SubReparto Assegnato
        str.Append("!")

        'Nome Articolo Cassa
        Dim nomeArtCassa As String = drArt("Descrizione").ToString
        ' The till name is the article's full description, cut to 40 characters but not trimmed or
        ' padded.
        If nomeArtCassa.Length > 40 Then
            nomeArtCassa = nomeArtCassa.Substring(0, 40)
        End If
        str.Append(nomeArtCassa & "!")

        'Data Attivazione Articolo
        str.Append("!")

        'Data Cessazione Articolo
        str.Append("!")

        'Data Ultimo Giorno di Vendita
        str.Append("!")

        'OFFERTA

        'Numero Promozionale
        str.Append("0!")

        'Importo Fisso
        str.Append("0!")

        'Prezzo A Peso Promo
        str.Append("0!")

        'Buono
        str.Append("0!")

        'Cliente
        str.Append("0!")

        'Operatore
        str.Append("0!")

        'Importo Limite
        str.Append("0!")

        'Consistenza
        str.Append("0!")

        'Targa
        str.Append("0!")

        'Numero Viaggi
        str.Append("0!")

        ' The offer group of ten fields is always zero, so offer pricing on the article line comes
        ' only from the price and the offer slots.
        Return str.ToString

    End Function

    ''' <summary>
    ''' Builds an offer line from plain values instead of DataRows. ApplicaVarArt uses it for the
    ''' promotion that stands behind a fidelity-collection code with a negative price. The action is
    ''' always an insert. The field layout matches the DataRow overload below, but the reward of a
    ''' PromozioneInValuta offer is written in cents.
    ''' </summary>
    Private Function GetRecordVariazioneOfferta(ByVal CodOffertaCasa As Short,
                                                ByVal CodTipoOfferta As OffertaDettaglio_Tipo,
                                                ByVal DataInizio As Date,
                                                ByVal DataFine As Date,
                                                ByVal CodGGAttivazione As Short,
                                                ByVal CodTipoValAtt As OffertaDettaglio_CodTipoValoreAttivazione,
                                                ByVal ValAtt As Double,
                                                ByVal ValAttStep As Double,
                                                ByVal ValRicompensa As Double,
                                                ByVal CodCategoriaTessFid As String,
                                                ByVal CodRaccoltaFid As Short) As String

        Dim str As New Text.StringBuilder

        'Codice Azione
        str.Append("I!")

        'Codice Articolo
        str.Append(CodOffertaCasa & "!")

        'Codice Campo 1
        str.Append("1!")

        'Descrizione Articolo
        str.Append(GetDescOffertaDettaglio(CodTipoOfferta) & "!")

        'Data/Ora Inizio Offerta
        str.Append(DataInizio.ToString("mm!HH!dd!MM!yy") & "!")

        'Data/Ora Fine Offerta
        str.Append(DataFine.ToString("mm!HH!dd!MM!yy") & "!")

        'Giorni di Attivazione
        str.Append(CodGGAttivazione & "!")

        'Quantità Massima
        str.Append("999999999!")

        'Macchinetta in Carico
        str.Append("000000000!")

        'Lingua Descrizione Alternativa
        str.Append("0!")

        'Importo sotto Cui Non Spezza
        If CodTipoOfferta = OffertaDettaglio_Tipo.PuntoFedelta Then
            ' Only PuntoFedelta offers send the step in cents, truncated and unpadded: a step of
            ' 2.5 becomes "250".
            str.Append((Math.Truncate(ValAttStep * 100)).ToString & "!")
        Else
            str.Append("0!")
        End If

        'Buoni Fedeltà
        str.Append("0!")

        'Esecuzione Promozone 2
        str.Append("0!")

        'Esecuzione Promozone 3
        str.Append("0!")

        'Esecuzione Promozone 4
        str.Append("0!")

        'Tipo Attivazione Promozione 3
        Select Case CodTipoOfferta
            ' TipoPrima, Regalo and every unlisted type activate with "1". BuonoFedelta sends its
            ' step value as is, and PuntoFedelta sends "0".
            Case OffertaDettaglio_Tipo.TipoPrima,
                OffertaDettaglio_Tipo.Regalo
                str.Append("1!")
            Case OffertaDettaglio_Tipo.BuonoFedelta
                str.Append(ValAttStep & "!")
            Case OffertaDettaglio_Tipo.PuntoFedelta
                str.Append("0!")
            Case Else
                str.Append("1!")
        End Select

        'No Multiplo Buono Fedeltà
        str.Append("0!")

        'Multiplo Buono Fedeltà
        str.Append("0!")

        'Nessuna Regola
        str.Append("0!")

        'Nessuna Offerta Al Consumo
        str.Append("0!")

        'Tipologia Offerta Bancomat
        Select Case CodTipoOfferta
            ' Each known offer type maps to a fixed code. Any other type, PromozioneInValuta
            ' included, leaves this field empty.
            Case OffertaDettaglio_Tipo.TipoPrima
                str.Append("11!")
            Case OffertaDettaglio_Tipo.Regalo
                str.Append("10!")
            Case OffertaDettaglio_Tipo.BuonoFedelta
                str.Append("5!")
            Case OffertaDettaglio_Tipo.PuntoFedelta
                str.Append("7!")
            Case Else
                str.Append("!")
        End Select

        'Sconta Articoli Sfusi
        str.Append("!")

        'Ridotto da applicare
        If CodTipoOfferta = OffertaDettaglio_Tipo.PuntoFedelta Then
            ' PuntoFedelta uses reduction mode "2". All other types use "1".
            str.Append("2!")
        Else
            str.Append("1!")
        End If

        'Prezzo o di sconto da applicare
        Select Case CodTipoOfferta
            ' Regalo, BuonoFedelta and PuntoFedelta write the reward as a whole number with no
            ' scaling; only TipoPrima and PromozioneInValuta are in cents. A reward of 5 gives
            ' "000000005", or "000000500" for those two.
            Case OffertaDettaglio_Tipo.Regalo
                str.Append(ValRicompensa.ToString("000000000") & "!")
            Case OffertaDettaglio_Tipo.TipoPrima,
                OffertaDettaglio_Tipo.PromozioneInValuta
                str.Append((Math.Truncate(ValRicompensa * 100)).ToString("000000000") & "!")
            Case OffertaDettaglio_Tipo.BuonoFedelta
                str.Append(ValRicompensa.ToString("000000000") & "!")
            Case OffertaDettaglio_Tipo.PuntoFedelta
                str.Append(ValRicompensa.ToString("000000000") & "!")
            Case Else
                str.Append("0!")
        End Select

        'Unità da attivare /massimo ricaricabile
        str.Append("0!")

        'Unità ricaricabili su un biglietto
        str.Append("0!")

        'Unità iniziali da erogare
        str.Append("0!")

        'Utilizza memoria di transizione
        str.Append("2!")

        'Categoria Tessere Fedeltà
        If String.IsNullOrEmpty(CodCategoriaTessFid) Then
            ' An empty category gives "00". Otherwise the text is parsed as a Short and written
            ' with two digits, so "1" becomes "01". Text that is not a number makes Short.Parse
            ' throw.
            str.Append("00!")
        Else
            str.Append(Short.Parse(CodCategoriaTessFid).ToString("00") & "!")
        End If

        'Codice Raccolta Fedeltà
        If CodTipoOfferta = OffertaDettaglio_Tipo.PuntoFedelta Then
            ' The collection code is written only for PuntoFedelta offers. Every other type gets
            ' "00".
            str.Append(CodRaccoltaFid & "!")
        Else
            str.Append("00!")
        End If

        Return str.ToString
    End Function

    ''' <summary>
    ''' Builds one offer line from an offer header and one of its detail rows. Catalogo details
    ''' return an empty string, and the callers skip empty strings. Catalogo prices reach the till
    ''' through the article lines instead. The dates, activation days and fidelity category come
    ''' from the header, and the type, code, step and reward come from the detail.
    ''' </summary>
    Private Function GetRecordVariazioneOfferta(ByVal TestataOfferta As DataRow,
                                                         ByVal DettaglioOfferta As DataRow) As String

        Dim CodTipo As OffertaDettaglio_Tipo = DettaglioOfferta("CodTipo")

        If CodTipo = OffertaDettaglio_Tipo.Catalogo Then
            Return String.Empty

        Else

            Dim str As New Text.StringBuilder

            'Codice Azione
            If TestataOfferta("CodStato") = OffertaTestata_Stato.EliminatodaPC Then
                str.Append("D!")
            Else
                str.Append("I!")
            End If

            'Codice Articolo
            str.Append(DettaglioOfferta("CodOffertaCassa").ToString & "!")

            'Codice Campo 1
            str.Append("1!")

            'Descrizione Articolo
            If CodTipo = OffertaDettaglio_Tipo.PuntoFedelta Then
                ' Points offers use the detail's own trimmed description. Every other type uses
                ' the fixed text that GetDescOffertaDettaglio gives for that type.
                str.Append(DettaglioOfferta("Descrizione").ToString.Trim & "!")
            Else
                str.Append(GetDescOffertaDettaglio(CodTipo) & "!")
            End If

            'Data/Ora Inizio Offerta
            str.Append(CDate(TestataOfferta("DataInizio")).ToString("mm!HH!dd!MM!yy") & "!")

            'Data/Ora Fine Offerta
            str.Append(CDate(TestataOfferta("DataFine")).ToString("mm!HH!dd!MM!yy") & "!")

            'Giorni di Attivazione
            Dim gf As GiorniSettimana = CType(TestataOfferta("CodGGAttivazione"), GiorniSettimana)
            ' The stored day flags are turned into the 1-to-64 bit weights that the till expects.
            str.Append(ComputeGiorniAttivazioneOfferta(gf).ToString & "!")

            'Quantità Massima
            str.Append("999999999!")

            'Macchinetta in Carico
            str.Append("000000000!")

            'Lingua Descrizione Alternativa
            str.Append("0!")

            'Importo sotto Cui Non Spezza
            If CodTipo = OffertaDettaglio_Tipo.PuntoFedelta Then
                ' The step is converted to Single before it is scaled, so the conversion can add
                ' binary rounding, and Truncate then drops any fraction.
                str.Append((Math.Truncate(CType(DettaglioOfferta("ValAttStep"), Single) * 100)).ToString & "!")
            Else
                str.Append("0!")
            End If

            'Buoni Fedeltà
            str.Append("0!")

            'Esecuzione Promozone 2
            str.Append("0!")

            'Esecuzione Promozone 3
            str.Append("0!")

            'Esecuzione Promozone 4
            str.Append("0!")

            'Tipo Attivazione Promozione 3
            Select Case CodTipo
                Case OffertaDettaglio_Tipo.TipoPrima,
                OffertaDettaglio_Tipo.Regalo
                    str.Append("1!")

                Case OffertaDettaglio_Tipo.BuonoFedelta
                    ' The step is written with the default ToString of the stored value, so its
                    ' format follows the column type and the current culture.
                    str.Append(DettaglioOfferta("ValAttStep").ToString & "!")
                Case OffertaDettaglio_Tipo.PuntoFedelta
                    str.Append("0!")
                Case Else
                    str.Append("1!")
            End Select

            'No Multiplo Buono Fedeltà
            str.Append("0!")

            'Multiplo Buono Fedeltà
            str.Append("0!")

            'Nessuna Regola
            str.Append("0!")

            'Nessuna Offerta Al Consumo
            str.Append("0!")

            'Tipologia Offerta Bancomat
            Select Case CodTipo
                Case OffertaDettaglio_Tipo.TipoPrima
                    str.Append("11!")

                Case OffertaDettaglio_Tipo.Regalo
                    str.Append("10!")
                Case OffertaDettaglio_Tipo.BuonoFedelta
                    str.Append("5!")
                Case OffertaDettaglio_Tipo.PuntoFedelta
                    str.Append("7!")
                Case Else
                    str.Append("!")
            End Select

            'Sconta Articoli Sfusi
            str.Append("!")

            'Ridotto da applicare
            If CodTipo = OffertaDettaglio_Tipo.PuntoFedelta Then
                str.Append("2!")
            Else
                str.Append("1!")
            End If

            'Prezzo o di sconto da applicare
            Select Case CodTipo
                ' Unlike the value-based overload, only TipoPrima is in cents here. A
                ' PromozioneInValuta detail falls to Case Else and sends "0".
                Case OffertaDettaglio_Tipo.Regalo
                    str.Append(CDec(DettaglioOfferta("ValRicompensa")).ToString("000000000") & "!")
                Case OffertaDettaglio_Tipo.TipoPrima
                    str.Append((Math.Truncate(CDec(DettaglioOfferta("ValRicompensa")) * 100)).ToString("000000000") & "!")
                Case OffertaDettaglio_Tipo.BuonoFedelta
                    str.Append(CDec(DettaglioOfferta("ValRicompensa")).ToString("000000000") & "!")
                Case OffertaDettaglio_Tipo.PuntoFedelta
                    str.Append(CDec(DettaglioOfferta("ValRicompensa")).ToString("000000000") & "!")
                Case Else
                    str.Append("0!")
            End Select


            'Unità da attivare /massimo ricaricabile
            str.Append("0!")

            'Unità ricaricabili su un biglietto
            str.Append("0!")

            'Unità iniziali da erogare
            str.Append("0!")

            'Utilizza memoria di transizione
            str.Append("2!")

            'Categoria Tessere Fedeltà
            Dim CodCategoria As String = TestataOfferta("CodCategoriaTessFid").ToString
            ' DBNull converts to an empty string, so a missing category gives "00" just like an
            ' empty one.
            If String.IsNullOrEmpty(CodCategoria) Then
                str.Append("00!")
            Else
                str.Append(Short.Parse(CodCategoria).ToString("00") & "!")
            End If

            'Codice Raccolta Fedeltà
            If CodTipo = OffertaDettaglio_Tipo.PuntoFedelta Then
                ' The collection code is written as an unpadded Short, for example "3", and only
                ' for PuntoFedelta offers.
                str.Append(CShort(TestataOfferta("CodRaccoltaFid")) & "!")
            Else
                str.Append("00!")
            End If

            Return str.ToString

        End If

    End Function

    ''' <summary>
    ''' Builds one customer line for a fidelity card: code, status, expiry, a shortened name, empty
    ''' filler fields and the card category.
    ''' </summary>
    Private Function GetRecordClienteFidelity(ByVal TesseraFidelity As DataRow) As String

        Dim str As New Text.StringBuilder

        'Codice Azione
        str.Append("I!")

        'Codice Tessera
        str.Append(TesseraFidelity("Codice").ToString.Trim & "!")

        'Stato Tessera
        If CShort(TesseraFidelity("CodStato")) = 1 Then
            str.Append("1!")
        Else
            str.Append("2!")
        End If

        'Data Scadenza
        str.Append(CDate(TesseraFidelity("DataScadenza")).ToString("dd!MM!yy!"))

        'Nominativo
        Dim nominativo As String
        Dim nome As String = TesseraFidelity("Nome").ToString.Trim
        Dim cognome As String = TesseraFidelity("Cognome").ToString.Trim

        ' There are three cases. A card whose name and surname are the placeholder pair
        ' "Cliente"/"Fidelity" (any letter case) keeps them as typed. If either part is empty, the
        ' name becomes "CLIENTE FIDELITY". Otherwise the name is followed by the surname's
        ' initial, so "ABC" and "XYZ" give "ABC X.".
        If nome.ToUpper.Trim.Equals("CLIENTE") AndAlso cognome.ToUpper.Trim.Equals("FIDELITY") Then
            nominativo = nome & Space(1) & cognome
        ElseIf String.IsNullOrEmpty(nome) OrElse String.IsNullOrEmpty(cognome) Then
            nominativo = "CLIENTE FIDELITY"
        Else
            nominativo = nome & Space(1) & cognome.Substring(0, 1) & "."
        End If
        str.Append(nominativo & "!")

        ' These are eight empty fields between the name and the category.
        str.Append(New String("!"c, 8))

        'Categoria Tessera Fedeltà
        str.Append(CShort(TesseraFidelity("CodCatTessFid")) & New String("!"c, 10))

        Return str.ToString

    End Function

    ''' <summary>
    ''' Builds one fidelity-collection line: the code, a description cut to 20 characters without
    ''' padding, and three dates, each written as separate day, month and year fields.
    ''' </summary>
    Private Function GetRecordRaccoltaFidelity(ByVal RaccoltaFid As DataRow) As String

        Dim str As New Text.StringBuilder

        'Codice Azione
        str.Append("I!")

        'Codice Raccolta
        str.Append(RaccoltaFid("Codice").ToString.Trim & "!")

        'Descrizione Raccolta
        Dim descr As String = RaccoltaFid("Descrizione").ToString.Trim
        If descr.Length > 20 Then
            descr = descr.Substring(0, 20)
        End If
        str.Append(descr & "!")

        'Data Inizio
        str.Append(CDate(RaccoltaFid("DataInizio")).ToString("dd!MM!yy!"))

        'Data Fine
        str.Append(CDate(RaccoltaFid("DataFine")).ToString("dd!MM!yy!"))

        'Data Fine Ritiro Premi
        str.Append(CDate(RaccoltaFid("DataFineRitiroPremi")).ToString("dd!MM!yy!"))

        Return str.ToString

    End Function

    ''' <summary>
    ''' Builds one balance line from a row made by GetPivotSaldiTessFid, which holds up to three
    ''' collection codes and their balances for one card.
    ''' </summary>
    Private Function GetRecordSaldoTesseraFidelity(ByVal SaldoTessFidPivot As DataRow) As String

        Dim saldo1 As Integer
        Dim saldo2 As Integer
        Dim saldo3 As Integer

        ' Each balance is read on its own. A value that cannot be converted to Integer, and any
        ' negative value, becomes 0, so one bad column does not stop the line.
        Try
            saldo1 = CInt(SaldoTessFidPivot("Saldo1"))

            If saldo1 < 0 Then
                saldo1 = 0
            End If
        Catch ex As Exception
            saldo1 = 0
        End Try

        Try
            saldo2 = CInt(SaldoTessFidPivot("Saldo2"))

            If saldo2 < 0 Then
                saldo2 = 0
            End If
        Catch ex As Exception
            saldo2 = 0
        End Try

        Try
            saldo3 = CInt(SaldoTessFidPivot("Saldo3"))

            If saldo3 < 0 Then
                saldo3 = 0
            End If
        Catch ex As Exception
            saldo3 = 0
        End Try

        Dim str As New Text.StringBuilder

        'Codice Azione
        str.Append("I!")

        'Codice Cliente Fidelity
        str.Append(SaldoTessFidPivot("CodTessFid").ToString.Trim & "!")

        'Data Ultima Spesa
        str.Append(SaldoTessFidPivot("DataUltimaSpesa").ToString.Trim & "!")

        'Contatore Visite
        str.Append(New String("!"c, 5))

        'Codice Raccolta Fedelta A
        str.Append(SaldoTessFidPivot("CodRaccoltaFid1").ToString.Trim & "!")

        'Codice Raccolta Fedelta B
        str.Append(SaldoTessFidPivot("CodRaccoltaFid2").ToString.Trim & "!")

        'Codice Raccolta Fedelta C
        str.Append(SaldoTessFidPivot("CodRaccoltaFid3").ToString.Trim & "!")

        'Addebito Punti 1 
        str.Append(saldo1.ToString("00000") & "!")

        'Addebito Punti 2
        str.Append(saldo2.ToString("00000") & "!")

        'Addebito Punti 3
        str.Append(saldo3.ToString("00000") & "!")

        'Addebito Punti Trans
        str.Append("0!")

        'Accredito Buoni Premio
        str.Append(New String("!"c, 71))

        Return str.ToString

    End Function

    ''' <summary>
    ''' Builds one till-department line. A code of zero or less returns an empty string, and
    ''' ApplicaRepartiCassa does not write it.
    ''' </summary>
    Private Function GetRecordRepartoCassa(ByVal RepartoCassa As DataRow) As String

        Dim CodRepartoCassa As Short = RepartoCassa("Codice")

        If CodRepartoCassa <= 0 Then
            Return String.Empty
        End If

        Dim str As New Text.StringBuilder

        'Codice Azione
        str.Append("I!")

        'Codice Reparto Cassa
        str.Append((CodRepartoCassa.ToString("0000").Trim & "!"))

        'Descrizione Reparto Cassa
        Dim desrep As String = RepartoCassa("Descrizione").ToString.Trim
        ' The description is cut to 20 characters, trimmed again and then padded back, so the
        ' field is always exactly 20 characters wide.
        If desrep.Length > 20 Then
            desrep = desrep.Substring(0, 20).Trim
        End If
        str.Append((desrep.PadRight(20) & "!"))

        'Trascodifica Pulsante
        str.Append("0!")

        'Numero Voci in Uscita
        str.Append("0!")

        'Settore di Appartenenza
        str.Append("0000!")

        Return str.ToString

    End Function

    ''' <summary>
    ''' Folds the balance rows of a card into one row per CodTessFid, keyed by that column, with
    ''' three collection slots. The loop index chooses the slot, so the first input row fills slot
    ''' 1, the second slot 2 and the third slot 3, after which the loop stops. With fewer than three
    ''' rows, the remaining slots keep their defaults of an empty code and a zero balance. An empty
    ''' input gives an empty table.
    ''' </summary>
    Private Function GetPivotSaldiTessFid(ByVal SaldiTessere As DataRow()) As DataTable

        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("CodTessFid", GetType(String)))
        dt.Columns.Add(New DataColumn("CodRaccoltaFid1", GetType(String)))
        dt.Columns.Add(New DataColumn("CodRaccoltaFid2", GetType(String)))
        dt.Columns.Add(New DataColumn("CodRaccoltaFid3", GetType(String)))
        dt.Columns.Add(New DataColumn("DataUltimaSpesa", GetType(String)))
        dt.Columns.Add(New DataColumn("Saldo1", GetType(Integer)))
        dt.Columns.Add(New DataColumn("Saldo2", GetType(Integer)))
        dt.Columns.Add(New DataColumn("Saldo3", GetType(Integer)))

        ' The defaults let GetRecordSaldoTesseraFidelity read every slot even when fewer than
        ' three balances exist.
        dt.Columns("CodRaccoltaFid1").DefaultValue = String.Empty
        dt.Columns("CodRaccoltaFid2").DefaultValue = String.Empty
        dt.Columns("CodRaccoltaFid3").DefaultValue = String.Empty
        dt.Columns("Saldo1").DefaultValue = 0
        dt.Columns("Saldo2").DefaultValue = 0
        dt.Columns("Saldo3").DefaultValue = 0

        dt.PrimaryKey = {dt.Columns("CodTessFid")}

        Dim dr As DataRow
        Dim rf As DataRow


        For i As Integer = 0 To SaldiTessere.GetUpperBound(0)

            rf = SaldiTessere(i)

            dr = dt.Rows.Find(rf("CodTessFid").ToString)

            If dr Is Nothing Then

                dr = dt.NewRow
                dr("CodTessFid") = rf("CodTessFid").ToString
                ' Until slot 1 is filled, the last-purchase date is today's date in the same
                ' "dd!MM!yy" form.
                dr("DataUltimaSpesa") = Now.Date.ToString("dd!MM!yy")
                dt.Rows.Add(dr)

            End If

            Select Case i
                Case 0
                    dr("CodRaccoltaFid1") = rf("CodRaccoltaFid").ToString
                    dr("Saldo1") = CInt(rf("SaldoTotale"))
                    ' Only the first input row sets the last-purchase date. Later rows do not
                    ' change it.
                    dr("DataUltimaSpesa") = CDate(rf("DataUltimaSpesa")).ToString("dd!MM!yy")
                Case 1
                    dr("CodRaccoltaFid2") = rf("CodRaccoltaFid").ToString
                    dr("Saldo2") = CInt(rf("SaldoTotale"))
                Case 2
                    dr("CodRaccoltaFid3") = rf("CodRaccoltaFid").ToString
                    dr("Saldo3") = CInt(rf("SaldoTotale"))
                    Exit For
            End Select

        Next

        Return dt

    End Function

    ''' <summary>
    ''' Converts the stored day flags into the till's day mask. Each day adds its own weight, from
    ''' Monday = 1 to Sunday = 64, whatever the enum values are. Monday plus Friday gives 17, and
    ''' all seven days give 127.
    ''' </summary>
    Private Function ComputeGiorniAttivazioneOfferta(ByVal GiorniAttivazioneOfferta As Sydadex.Base.Enumerati.GiorniSettimana) As Short

        Dim GiorniAttivazioneOffertaCass As Short = 0

        'Lunedì
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Lunedi) Then
            GiorniAttivazioneOffertaCass += 1
        End If
        'Martedì
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Martedi) Then
            GiorniAttivazioneOffertaCass += 2
        End If
        'Mercoledì
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Mercoledi) Then
            GiorniAttivazioneOffertaCass += 4
        End If
        'Giovedì
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Giovedi) Then
            GiorniAttivazioneOffertaCass += 8
        End If
        'Venerdì
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Venerdi) Then
            GiorniAttivazioneOffertaCass += 16
        End If
        'Sabato
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Sabato) Then
            GiorniAttivazioneOffertaCass += 32
        End If
        'Domenica
        If (GiorniAttivazioneOfferta And Enumerati.GiorniSettimana.Domenica) Then
            GiorniAttivazioneOffertaCass += 64
        End If

        Return GiorniAttivazioneOffertaCass

    End Function

#End Region

#Region "Metodi pubblici"

    ''' <summary>
    ''' Exports article and offer changes in three passes that must run in this order. First, every
    ''' article linked to an active or deleted offer is written with its offer price and its ID is
    ''' recorded. Second, each changed article whose ID was not recorded in the first pass and whose
    ''' Selection flag is set is written with its normal price, then marked for Cancellazione.
    ''' Third, all offer lines are written and the offer states are moved on. Both files are opened
    ''' for appending.
    ''' </summary>
    Public Overrides Sub ApplicaVarArt()

        Dim RecordOff As String

        Dim ssta(2) As String
        ' ToString("D") gives each state's numeric value, so the filter reads "CodStato IN
        ' (n,n,n)" for DataTable.Select.
        ssta(0) = OffertaTestata_Stato.DaImportare.ToString("D")
        ssta(1) = OffertaTestata_Stato.InCorsoPerValidazioni.ToString("D")
        ssta(2) = OffertaTestata_Stato.EliminatodaPC.ToString("D")
        Dim SSTATA As String = "CodStato" & " IN (" & String.Join(",", ssta) & ")"

        If Not IO.Directory.Exists(_PathExport) Then
            IO.Directory.CreateDirectory(_PathExport)
        End If

        ' This array of article IDs starts empty (upper bound -1) and grows by one for each
        ' article written in the first pass, so the second pass can skip them. The same article
        ' can appear more than once.
        Dim arrIDArtOff(-1) As Integer

        Dim VarsFilePath As String = IO.Path.Combine(_PathExport, VarArtFileName)

        Using swArt As New IO.StreamWriter(VarsFilePath, True)

            Using swOff As New IO.StreamWriter(IO.Path.Combine(_PathExport, OfferteFileName), True)

                Dim PrezzoVendOff As Decimal
                Dim CodTipoOffertaTestata As OffertaDettaglio_Tipo
                Dim CodStatoOffertaTestata As OffertaTestata_Stato
                Dim CodStatoOffertaDettaglio As OffertaDettaglio_CodStato
                Dim CodTipoEntitAnagOffertaDettaglio As OffertaDettaglio_CodTipoEntitaAnag
                Dim artInOff As Boolean
                Dim artCancellabile As Boolean

                For Each dr As DataRow In _dsOfferte.Tables("OffertaTestata").Select(SSTATA)

                    CodStatoOffertaTestata = CType(dr("CodStato"), OffertaTestata_Stato)

                    For Each dro As DataRow In dr.GetChildRows("TestateOff_DettaglioOff")

                        CodTipoOffertaTestata = CType(dro("CodTipo"), OffertaDettaglio_Tipo)
                        CodTipoEntitAnagOffertaDettaglio = CType(dro("CodTipoEntitaAnag"), OffertaDettaglio_CodTipoEntitaAnag)
                        CodStatoOffertaDettaglio = CType(dro("CodStato"), OffertaDettaglio_CodStato)

                        If CodTipoEntitAnagOffertaDettaglio = Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArticoloClone OrElse
                           CodTipoEntitAnagOffertaDettaglio = Enumerati.OffertaDettaglio_CodTipoEntitaAnag.ArticoloNormale Then

                            ' Only details that point at articles, normal or clone, are expanded
                            ' into article lines. Other entity types produce no article lines
                            ' here.
                            For Each drArt As DataRow In dro.GetChildRows("TableRelName_DettaglioOff_Articoli")

                                'Scorre array articoli già inseriti
                                ReDim Preserve arrIDArtOff(arrIDArtOff.GetUpperBound(0) + 1)
                                arrIDArtOff(arrIDArtOff.GetUpperBound(0)) = CInt(drArt("IDArt"))

                                For Each drArtCodCassa As DataRow In drArt.GetChildRows("Articoli_CodiciCassa")

                                    ' Fidelity-collection codes are left out of the offer pass.
                                    ' Their lines come from the second pass.
                                    If CType(drArtCodCassa("CodTipo"), ArtCodiceCassa_Tipo) <> ArtCodiceCassa_Tipo.RaccoltaFid Then

                                        ' A deleted offer, or a detail removed by hand, sends
                                        ' price 0, so the article goes back to its normal price on
                                        ' the till.
                                        If CodStatoOffertaTestata = OffertaTestata_Stato.EliminatodaPC OrElse CodStatoOffertaDettaglio = OffertaDettaglio_CodStato.EliminatoManualmente Then
                                            PrezzoVendOff = Decimal.Zero
                                        Else
                                            ' Catalogo offers pass the reward as the new unit
                                            ' price, TipoPrima, Regalo and BuonoFedelta pass the
                                            ' detail's sale price, and any other type passes 0,
                                            ' which also leaves the normal price.
                                            Select Case CodTipoOffertaTestata
                                                Case OffertaDettaglio_Tipo.Catalogo
                                                    PrezzoVendOff = CDec(dro("ValRicompensa"))
                                                Case OffertaDettaglio_Tipo.TipoPrima,
                                                    OffertaDettaglio_Tipo.Regalo,
                                                    OffertaDettaglio_Tipo.BuonoFedelta
                                                    PrezzoVendOff = CDec(dro("PrezzoVend"))
                                                Case Else
                                                    PrezzoVendOff = 0
                                            End Select
                                        End If

                                        swArt.WriteLine(GetRecordVariazioneArticolo(drArt, drArtCodCassa, PrezzoVendOff))

                                    End If

                                Next
                            Next
                        End If

                    Next
                Next

                For Each dr As DataRow In _dsVarArt.Tables("Articolo").Rows

                    ' An article already written in the offer pass is skipped here, so it is not
                    ' written again at its normal price.
                    artInOff = Not Array.IndexOf(Of Integer)(arrIDArtOff, CInt(dr("IDArt"))) = -1
                    artCancellabile = CBool(dr("Selection"))

                    ' The ID is recorded as well, so a duplicate article row later in the table is
                    ' not written twice.
                    If Not artInOff Then
                        'Aggiunge idArt ad array articoli scaduti senza variaizone
                        ReDim Preserve arrIDArtOff(arrIDArtOff.GetUpperBound(0) + 1)
                        arrIDArtOff(arrIDArtOff.GetUpperBound(0)) = CInt(dr("IDArt"))
                    End If

                    For Each drArtCodCassa As DataRow In dr.GetChildRows("Articoli_CodiciCassa")

                        If Not artInOff Then
                            If artCancellabile Then
                                ' No offer price is passed, so GetRecordVariazioneArticolo uses
                                ' the normal price path, and for a fidelity-collection code it
                                ' uses that code's own price.
                                swArt.WriteLine(GetRecordVariazioneArticolo(dr, drArtCodCassa))

                                If CType(drArtCodCassa("CodTipo"), ArtCodiceCassa_Tipo) = ArtCodiceCassa_Tipo.RaccoltaFid Then
                                    PrezzoVendOff = drArtCodCassa("Prezzo")
                                    ' A negative price on a fidelity-collection code becomes a
                                    ' PromozioneInValuta offer that runs every day (127) between
                                    ' the collection's dates, with category "1" and the absolute
                                    ' value as its reward. A price of -2.50 sends "000000250". The
                                    ' article line for the same code carries price 0 and points at
                                    ' this offer through CodOffertaCassa.
                                    If PrezzoVendOff < 0 Then

                                        'Codice OFF, Tipo OFF, Data inizio , data fine, giorni attivazione, tipo val attivazione, ValAtt, ValAttStep, Val RIcompensa, maxquantity
                                        swOff.WriteLine(GetRecordVariazioneOfferta(CType(drArtCodCassa("CodOffertaCassa"), Short), OffertaDettaglio_Tipo.PromozioneInValuta, CType(drArtCodCassa("RaccoltaFidelity_DataInizio"), Date), CType(drArtCodCassa("RaccoltaFidelity_DataFine"), Date), CType(127, Short), OffertaDettaglio_CodTipoValoreAttivazione.ValImporto, 0, 1, Math.Abs(CDec(PrezzoVendOff)), "1", CType(drArtCodCassa("CodRaccoltaFid"), Short)))

                                    End If
                                End If

                            End If
                        End If

                        'Aggiorna stato se Cancellazione
                        If artCancellabile Then
                            ' The status of every cash code is changed whenever the article's
                            ' Selection flag is set, including for articles already written in the
                            ' offer pass.
                            drArtCodCassa("CodStato") = Enumerati.ArtCodiceCassa_Stato.Cancellazione.ToString("D")
                        End If

                    Next

                    'Aggiorna stato se Cancellazione
                    If artCancellabile Then
                        dr("CodStato") = Enumerati.Articolo_CodStato.Cancellazione.ToString("D")
                    End If

                Next

                ' The same filter is run again. Header states change only in this loop, after both
                ' passes have read them, so the first pass and this one see the same offers.
                For Each drOfferta As DataRow In _dsOfferte.Tables("OffertaTestata").Select(SSTATA)

                    For Each ddroff As DataRow In drOfferta.GetChildRows("TestateOff_DettaglioOff")
                        RecordOff = GetRecordVariazioneOfferta(drOfferta, ddroff)
                        If Not String.IsNullOrEmpty(RecordOff) Then
                            swOff.WriteLine(RecordOff)
                        End If
                        ' Every detail is marked for Cancellazione, including Catalogo details
                        ' that produced no offer line.
                        ddroff("CodStato") = Enumerati.OffertaDettaglio_CodStato.Cancellazione.ToString("D")
                    Next

                    ' Imported or validating offers become InCorso. Offers deleted on the PC
                    ' become Inserita.
                    Select Case CType(drOfferta("CodStato"), OffertaTestata_Stato)
                        Case OffertaTestata_Stato.DaImportare, OffertaTestata_Stato.InCorsoPerValidazioni
                            drOfferta("CodStato") = Enumerati.OffertaTestata_Stato.InCorso.ToString("D")
                        Case OffertaTestata_Stato.EliminatodaPC
                            drOfferta("CodStato") = Enumerati.OffertaTestata_Stato.Inserita.ToString("D")
                    End Select
                Next

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Exports fidelity data by appending to three files. All collections go first, then for each
    ''' card its customer line and its balance line. The balance line comes from pivoting the card's
    ''' balance rows, so a card with no balance rows gets no balance line.
    ''' </summary>
    Public Overrides Sub ApplicaInfoFidelity(ByVal InfoFidelity As DataSet)

        Dim fileNameRaccolte As String = IO.Path.Combine(_PathExport, RaccolteFidFileName)
        Dim fileNameClienti As String = IO.Path.Combine(_PathExport, ClientiFileName)
        Dim fileNameSaldi As String = IO.Path.Combine(_PathExport, SaldiTessFidFileName)

        If Not IO.Directory.Exists(_PathExport) Then
            IO.Directory.CreateDirectory(_PathExport)
        End If

        Using sw As New IO.StreamWriter(fileNameRaccolte, True)
            For Each drr As DataRow In InfoFidelity.Tables("RaccoltaFidelity").Rows
                sw.WriteLine(GetRecordRaccoltaFidelity(drr))
            Next
        End Using

        Using swClienti As New IO.StreamWriter(fileNameClienti, True)
            Using swSaldi As New IO.StreamWriter(fileNameSaldi, True)
                For Each dr As DataRow In InfoFidelity.Tables("TesseraFidelity").Rows
                    swClienti.WriteLine(GetRecordClienteFidelity(dr))
                    ' The pivot gives one row for each distinct CodTessFid among the card's
                    ' balance rows, with at most three collections filled in.
                    For Each drSaldiFid As DataRow In GetPivotSaldiTessFid(dr.GetChildRows("TessereFid_SaldoAccumulatoreFid")).Rows
                        swSaldi.WriteLine(GetRecordSaldoTesseraFidelity(drSaldiFid))
                    Next
                Next
            End Using
        End Using

    End Sub

    Public Overrides Sub ApplicaAliquoteIVA(ByVal AliquoteIVA As DataTable)

    End Sub

    ''' <summary>
    ''' Rewrites the department file each time. Departments are sorted by Codice, and codes that are
    ''' not positive are dropped.
    ''' </summary>
    Public Overrides Sub ApplicaRepartiCassa(ByVal RepartiCassa As DataTable)

        Dim fileName As String = IO.Path.Combine(_PathExport, RepartiCassaFileName)
        Dim sRecord As String

        Using sw As New IO.StreamWriter(fileName, False)

            ' With no filter and "Codice" as the sort, the departments are written in ascending
            ' code order.
            For Each dr As DataRow In RepartiCassa.Select(Nothing, "Codice")
                sRecord = GetRecordRepartoCassa(dr)
                If Not String.IsNullOrEmpty(sRecord) Then
                    sw.WriteLine(sRecord)
                End If
            Next
        End Using

    End Sub

    Public Overrides Sub ApplicaClientiFatt(ByVal ClientiFatturazione As DataTable)

    End Sub

    Public Overrides Sub ApplicaHoReCaCentriPreparazione(ByVal HoReCaCentriPreparazione As DataTable)

    End Sub

    Public Overrides Sub ApplicaHoReCaReparti(ByVal HoReCaReparti As DataTable)

    End Sub

#End Region

#Region "Costruttore"

    Public Sub New()

    End Sub

#End Region

End Class
