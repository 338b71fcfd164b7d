Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared
Imports Sydadex.Shared.Log

Public Class TeldarioProfimax
    Inherits ExportEtichetteElettronicheBase

    ''' <summary>
    ''' Fixed Italian culture for all prices and quantities, independent of the machine's settings.
    ''' 1234.5 with "#,##0.00" becomes "1.234,50", and 0.5 with "#,##0.###" becomes "0,5".
    ''' </summary>
    Private _CultureInfo As CultureInfo = New System.Globalization.CultureInfo("it-IT")

    ' Collection per tenere traccia degli articolo per cui è stata riportata una variazione di prezzo
    ' oppure compreso in un'offerta
    Private IDArtVarOff As Collection(Of Integer)

    Private _sw As StreamWriter = Nothing
    ''' <summary>
    ''' Layouts exported, held as the numeric strings of the enum values so they can be compared
    ''' with CShort(...).ToString of the article's layout.
    ''' </summary>
    Private ReadOnly arrTipiLayout As String() = {LayoutEtichette.TipoLayout.LayoutEtichetta12x14.ToString("D"), LayoutEtichette.TipoLayout.LayoutEtichetta18x24.ToString("D"), LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Vertc.ToString("D"), LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Obliq.ToString("D"), LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Oriz.ToString("D")}

    ''' <summary>
    ''' Read through its backing field _CodPersonalizzazione in Execute. 1 selects
    ''' ScriviVarArtPers1.
    ''' </summary>
    Public Property CodPersonalizzazione As Short = 0

    ''' <summary>
    ''' The output is ";"-separated, so any ";" in free text becomes "," to keep the 53-field count.
    ''' Callers pass DataRow values through ToString, so DBNull arrives as an empty string.
    ''' </summary>
    Private Function PulisciTesto(ByVal Testo As String) As String
        Return Testo.Replace(";", ",").Trim()
    End Function
    ''' <summary>
    ''' Fills the scale fields 38 to 41, 43 and 46 from the scale code of the article and cash code.
    ''' When no scale code row is found, the values come from SetDefault.
    ''' </summary>
    Private Function GetInfoCodBilancia(ByVal drArt As DataRow, ByVal drArtCodCassa As DataRow) As InfoCodBilancia
        Dim iCassaTipo As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iLayoutTipo As LayoutEtichette.TipoLayout

        Dim drCodBil As DataRow

        Dim i As InfoCodBilancia = Nothing

        If drArtCodCassa IsNot Nothing Then
            iCassaTipo = CShort(drArtCodCassa("CodTipo"))
        Else
            iCassaTipo = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        iLayoutTipo = CInt(drArt("CodTipoLayoutEtichettaStandard"))

        ' -1 stands for "no cash code" when the article has no cash code row.
        drCodBil = GetCodiceBilancia(drArt, If(drArtCodCassa Is Nothing, -1, CInt(drArtCodCassa("IDArtCodCassa"))))
        If drCodBil Is Nothing Then
            i.SetDefault()
        Else
            i.Origine = drCodBil("Origine").ToString.Trim()
            i.Categoria = drCodBil("Categoria").ToString.Trim()

            i.Calibro = drCodBil("Calibro").ToString.Trim()

            i.CodTasto = drCodBil("CodTasto").ToString.Trim()
            ' A key code of "0" is sent as an empty field rather than "0".
            i.CodTasto = If(i.CodTasto.Equals("0"), String.Empty, i.CodTasto)

            i.CodBilancia = drCodBil("Codice").ToString.Trim()

            ' Only cash codes of scale types 7 and 9 choose the template from the scale code type.
            ' Prepacked items follow the label layout, loose items use "Q", and any other scale
            ' code type leaves the template empty.
            If iCassaTipo = Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json Or iCassaTipo = Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_pesoprev_tipo_9_json Then
                Select Case CType(drCodBil("CodTipo"), Base.Enumerati.ArtCodiceBilancia_Tipo)
                    Case Base.Enumerati.ArtCodiceBilancia_Tipo.Preconfezionamento
                        Select Case iLayoutTipo
                            Case LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Vertc
                                i.CodTipoLayoutEtichettaBil = "M"
                            Case LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Obliq
                                i.CodTipoLayoutEtichettaBil = "O"
                            Case LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Oriz
                                i.CodTipoLayoutEtichettaBil = "P"
                            Case Else
                                ' Layouts outside the three 20x30 variants fall back to the same
                                ' letter as the oblique 20x30.
                                i.CodTipoLayoutEtichettaBil = "O"
                        End Select
                    Case Base.Enumerati.ArtCodiceBilancia_Tipo.Sfuso
                        i.CodTipoLayoutEtichettaBil = "Q"

                    Case Else
                        i.CodTipoLayoutEtichettaBil = String.Empty
                End Select
            Else
                ' Cassa non bilancia
                If CShort(drArt("CodTipoVendArt")) = 1 Then ' a Peso
                    ' For other cash types, an item sold by weight always gets the loose template,
                    ' whatever its label layout.
                    i.CodTipoLayoutEtichettaBil = "Q"
                Else ' A Pezzi
                    Select Case iLayoutTipo
                        Case LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Vertc
                            i.CodTipoLayoutEtichettaBil = "M"
                        Case LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Obliq
                            i.CodTipoLayoutEtichettaBil = "O"
                        Case LayoutEtichette.TipoLayout.LayoutEtichetta20x30_Oriz
                            i.CodTipoLayoutEtichettaBil = "P"
                        Case Else
                            i.CodTipoLayoutEtichettaBil = "O"
                    End Select
                End If
            End If
        End If
        Return i
    End Function
    ''' <summary>
    ''' Price-cut line. Field 22 takes the price passed in, field 24 the full price, and the scale
    ''' fields are filled. Field 21 and the card-holder fields stay empty.
    ''' </summary>
    Private Sub ScriviOffertaTaglioPrezzo(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, ByVal Inizio As DateTime, ByVal Fine As DateTime, ByVal PrezzoVendOff As Decimal)
        Dim iTipoCassa As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iNumPezzi As Integer
        Dim dScontoVal As Decimal
        Dim dScontoPerc As Decimal
        Dim dPrezzo As Decimal
        Dim CodiceCassa As String
        Dim CodiceArt As String
        Dim strCodBilancia As String
        Dim Prezzo As Decimal
        Dim PrezzoAlKg As Decimal
        Dim CoeffConv As Decimal
        Dim Quant As Decimal

        If drArtCodCassa IsNot Nothing Then
            iTipoCassa = CShort(drArtCodCassa("CodTipo"))
        Else
            iTipoCassa = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        iNumPezzi = drArtCodCassa("NumPezzi")
        dScontoVal = CDec(drArtCodCassa("ScontoVal"))
        dScontoPerc = CDec(drArtCodCassa("ScontoPerc"))
        dPrezzo = CDec(drArtCodCassa("Prezzo"))

        ' The plain article code is used only when the cash code is a single piece with no
        ' discount and no fixed price. Otherwise the cash code is appended, for example
        ' "12345_8001", so each cash code of one article gives a distinct external code.
        If iNumPezzi.Equals(1) AndAlso dScontoVal.Equals(0) AndAlso dScontoPerc.Equals(0) AndAlso dPrezzo.Equals(0) Then
            CodiceArt = drArt("Codice").ToString.Trim
        Else
            CodiceArt = String.Format("{0}_{1}", drArt("Codice").ToString.Trim(), drArtCodCassa("Codice").ToString.Trim())
        End If


        ' Full price, with no offer price passed (0).
        Prezzo = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)

        'Calcolo il prezzo della confezione in quanto le quantità si trovano sull'etichetta come prezzo/Kg
        PrezzoAlKg = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, PrezzoVendOff, 1)
        ' When the coefficient is not 1, the package price is turned into a price per reference
        ' unit, rounded to cents away from zero. For example, 2.49 for QtaConf 500 with
        ' coefficient 0.001 gives 2.49 / 0.5 = 4.98. A zero QtaConf or coefficient raises a
        ' division-by-zero error, since the values are Decimal.
        CoeffConv = CDec(drArt("CoefConvUnitaMisuraConfRef"))
        Quant = CDec(drArt("QtaConf"))


        ' Se coeff != 1 vuol dire che la qta conf è espressa in un ambito diverso da quello del campo di riferimento (Kg/Lt)
        ' quindi vuol dire che il prezzo di vendita che impostiamo in cassa dovrà essere quello della confezione

        If CoeffConv = 1 Then
            'Nel caso di articolo misurato a peso, l'etichetta viene stampata sulla base del prezzo al kg.
        Else
            'Calcolo del prezzo al kg
            PrezzoAlKg = Math.Round(PrezzoAlKg / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
        End If

        ' Scale cash types 7 and 11 get the code right-padded with "0" to 13 characters, for
        ' example "2012" becomes "2012000000000". Other types send the code as it is.
        Select Case iTipoCassa
            Case Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json, Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_bil_prezzot_tipo_11_json
                ' Cassa bilanciasa
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim().PadRight(13, "0"c)

            Case Else
                ' Cassa non bilancia
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim()
        End Select

        Dim infoBilancia As ExportEtichetteElettronicheBase.InfoCodBilancia = GetInfoCodBilancia(drArt, drArtCodCassa)

        strCodBilancia = CodiceCassa

        ' 53 fields, indexes 0 to 52. Unused fields must still be present as empty strings, so
        ' every line has 52 separators and the positions stay fixed.
        Dim Codes() As String = New String(52) {}

        '0 - Codice Esterno dell’articolo (* obbligatorio)
        'Campo numerico di 13 cifre univoco che consente il riconoscimento dell’articolo. (normalmente il codice EAN).
        'Nel caso in cui il codice contenga meno di 13 cifre il tracciato dovrà essere completato con 0.
        Codes(0) = CodiceArt

        '1 - Codice Interno dell’articolo(* obbligatorio)
        'Campo numerico di 13 cifre che definisce articoli nei dispositivi periferici di Profimax.
        Codes(1) = strCodBilancia

        '2 - Tipo di promozione(* obbligatorio)
        'Campo numerico che definisce le grandezze di misura.Quando il tipo offerta è 0 il campo deve obbligatoriamente essere impostato a vuoto.
        Codes(2) = String.Empty

        '3 - Descrizione(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il nome dell’articolo e le indicazioni su
        'specifiche promozioni attive.
        Codes(3) = PulisciTesto(drArt("Descrizione").ToString)

        '4 - Codice Alfanumerico(* obbligatorio)
        'Campo aggiuntivo alfanumerico di 20 caratteri che consente l’inserimento di un ulteriore
        'codice articolo rispetto a quelli numerici inseriti nel codice articolo esterno e interno
        Codes(4) = String.Empty

        '5 - Codice lotto(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il numero identificativo lotto.
        Codes(5) = String.Empty

        '6 - Articolo usura(* obbligatorio)
        'Indicazione alfanumerica del tipo di articolo coinvolto nella variazione.
        Codes(6) = String.Empty

        '7 - Ultimo livello gerarchia anagrafica in cui è incluso (* obbligatorio)
        Codes(7) = String.Empty

        '8 - Data ultimo acquisto articolo(* obbligatorio)
        Codes(8) = String.Empty

        '9 - Unità di misura del prezzo a peso(* obbligatorio)
        '
        Codes(9) = drArt("UnitaMisuraConfRef").ToString

        '10 - Quantità di riferimento per il prezzo visualizzato nell’etichetta(* obbligatorio)
        'Campo numerico che specifica quale sia la quantità di riferimento per il prezzo visualizzato
        'nell’etichetta prodotto.
        'Es.Quantitàdiriferimento 1kg Prezzo € 2,99 equivale a 1 kilogrammo costa € 2,99
        'Per un’articolo venduto a peso la riga di codice dovrà riportare il riferimento in Kg
        '(c.so “1” = “1 kg”) per un’articolo venduto a Pezzo il riferimento è espresso in Euro
        '(c.so “1” = “1 €”)
        Codes(10) = (Quant * CoeffConv).ToString("#,##0.###", _CultureInfo)

        '11 - Unità di misura decimale (* obbligatorio)
        Codes(11) = String.Empty

        '12 - Descrizione basso livello anagrafico(* obbligatorio)
        Codes(12) = String.Empty

        '13 - Reparto (* Obbligatorio)
        Codes(13) = PulisciTesto(drArt("DescrRepartoCassa").ToString)

        '14 - Colore(* obbligatorio)
        'Campo dedicato all’indicazione del colore in cui verrà stampata l’etichetta.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato come vuoto.
        '(* obbligatorio)
        Codes(14) = String.Empty

        '15 - Codice Lingua(* obbligatorio)
        'Campo riservato all’inserimento del codice Lingua che verrà utilizzato per l’etichetta prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        '(* obbligatorio)
        Codes(15) = String.Empty

        '16 - Data inserimento prodotto(* obbligatorio)
        Codes(16) = Now.Date.ToString("dd-MM-yyyy")

        '17 - Data inizio offerta(* obbligatorio)
        Codes(17) = Inizio.ToString("dd-MM-yyyy")

        '18 - Data fine offerta(* obbligatorio)
        Codes(18) = Fine.ToString("dd-MM-yyyy")

        '19 - Formato immagine(* obbligatorio)
        'Campo riservato all’inserimento del codice del formato immagine che verrà utilizzata per
        'l’etichetta prodotto e per le varie indicazioni sullo stato promozionale del prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(19) = String.Empty

        '20 - Formato indicatore prezzo al kg.(* obbligatorio)
        'Campo riservato all’inserimento del formato indicatore del prezzo al Kg.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(20) = String.Empty

        ' FORMATO ETICHETTA
        ' ---------------------------------
        '21 - Tipo formato etichetta(* obbligatorio)
        '1 Standard con prezzo vendita e prezzo al Kg
        '2 Standard con prezzo vendita e prezzo al Kg compreso di sconto
        '3 Standard con prezzo vendita, sconto applicato e prezzo al Kg finale
        '4 Standard con prezzo vendita compreso di sconto e indicazione
        'della confezione
        '5 Articolo fresco
        '6 Standard con prezzo vendita , prezzo al Kg normale e
        'compreso di sconto
        '7 Standard con prezzo vendita, prezzo al Kg normale e
        'compreso di sconto con percentuale di sconto
        '8 Standard con indicazione della soglia e prezzi al pezzo e Kg
        '9 Standard Promozione “Prendi X paghi Y”

        'Campo riservato all’inserimento del formato etichetta che verrà utilizzato per il modello
        'dell’etichetta prodotto.
        '(rispettare l’impaginazione definita nel documento “GlobalFuturaAllegato1_IT.pdf”)
        Codes(21) = String.Empty

        '22 - Prezzo(* obbligatorio)
        '“Invia “23” se non obbligatorio”
        Codes(22) = PrezzoVendOff.ToString("#,##0.00", _CultureInfo)

        '23 - Prezzo al Kg. (* obbligatorio)
        '“Invia “24” se non obbligatorio”
        Codes(23) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)

        '24 - Prezzo pieno(* obbligatorio)
        '“Invia “25” se non obbligatorio”
        Codes(24) = Prezzo.ToString("#,##0.00", _CultureInfo)

        '25 - Prezzo pieno al Kg.(* obbligatorio)
        '“Invia “26” se non obbligatorio”
        Codes(25) = String.Empty

        '26 - Prezzo Sottoscorta.(* obbligatorio)
        '“Invia “27” se non obbligatorio”
        Codes(26) = String.Empty

        '27 - Prezzo Sottoscorta al Kg.(* obbligatorio)
        '“Invia “28” se non obbligatorio”
        Codes(27) = String.Empty

        '28 - Variazione prezzo (Ultimo prezzo in ordine temporale tra Promo, Soglia, Sottoscorta).(* obbligatorio)
        Codes(28) = String.Empty

        '29 - Prezzo soglia.(* obbligatorio)
        '“Invia “30” se non obbligatorio”
        Codes(29) = String.Empty

        '30 - Prezzo soglia al Kg.(* obbligatorio)
        '“Invia “31” se non obbligatorio”
        Codes(30) = String.Empty

        '31 - Data inizio prezzo sottoscorta.(* obbligatorio)
        '“Invia “32” se non obbligatorio”
        Codes(31) = String.Empty

        '32 - Data inizio data soglia.(* obbligatorio)
        '“Invia “33” se non obbligatorio”
        Codes(32) = String.Empty

        '33 - Quantità di riferimento
        'Campo numerico che specifica il numero di confezioni articolo nella singola promozione
        Codes(33) = "1"

        '34 - Indicazione di promozione N x M
        '“Invia “34” se non obbligatorio”
        Codes(34) = String.Empty

        '35 - Indicazione della confezione (* obbligatorio)
        Codes(35) = String.Format("{0} {1}", drArt("UnitaMisuraConf"), CDec(drArt("QtaConf")).ToString("#,##0.###", _CultureInfo))

        '36 - Indicazione percentuale promozionale sul prodotto (* obbligatorio)
        '“Invia “37” se non obbligatorio”
        Codes(36) = String.Empty

        '37 - Indicazione soglia sulla confezione.(* obbligatorio)
        '“Invia “38” se non obbligatorio”
        Codes(37) = String.Empty

        '38 - Origine. (* Obbligatorio)
        '“Invia “39” se non obbligatorio”
        Codes(38) = infoBilancia.Origine

        '39 - Categoria. (* Obbligatorio)
        '“Invia “40” se non obbligatorio”
        Codes(39) = infoBilancia.Categoria

        '40 - Calibro. (* Obbligatorio)
        '“Invia “41” se non obbligatorio”
        Codes(40) = infoBilancia.Calibro

        '41 - Codice Tasto. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(41) = infoBilancia.CodTasto

        '42 - Codice carta. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(42) = String.Empty

        '43 - Codice bilancia. (* Obbligatorio)
        '“Invia “43” se non obbligatorio”
        Codes(43) = infoBilancia.CodBilancia

        '44 - Settore (* Obbligatorio)
        Codes(44) = String.Empty

        '45 - Famiglia (* Obbligatorio)
        Codes(45) = String.Empty

        '46 - Template (* Obbligatorio)
        Codes(46) = infoBilancia.CodTipoLayoutEtichettaBil

        '47 - BestBefore (* Obbligatorio)
        Codes(47) = String.Empty

        '48 - Comparto. (* Obbligatoria)
        Codes(48) = String.Empty

        '49 - %Produzione locale. (* Obbligatoria)
        Codes(49) = String.Empty

        '50 - Iva. (* Obbligatoria)
        Codes(50) = String.Empty

        '51 - Livello. (* Obbligatoria)
        Codes(51) = String.Empty

        '52 - Dominio. (* Obbligatoria)
        Codes(52) = String.Empty

        ' One line per cash code. Join writes an empty string for each empty field.
        _sw.WriteLine(String.Join(";", Codes))

    End Sub
    ''' <summary>
    ''' Value-discount line. Without a loyalty category the discounted price is the selling price
    ''' (format 2), and the full price goes in 24 and 25. With a category the full price stays in 22
    ''' and 23 (format 6), the discounted price goes in 28 and the discount in 30.
    ''' </summary>
    Private Sub ScriviOffertaScontoValore(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, ByVal CodCatTessFid As String, ByVal Inizio As DateTime, ByVal Fine As DateTime, ByVal PrezzoVendOff As Decimal, ByVal ValSconto As Decimal)
        Dim iTipoCassa As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iNumPezzi As Integer
        Dim dScontoVal As Decimal
        Dim dScontoPerc As Decimal
        Dim dPrezzo As Decimal
        Dim CodiceCassa As String
        Dim CodiceArt As String
        Dim strCodBilancia As String
        Dim Prezzo As Decimal
        Dim PrezzoOff As Decimal
        Dim PrezzoAlKg As Decimal
        Dim PrezzoAlKgOff As Decimal
        Dim CoeffConv As Decimal
        Dim Quant As Decimal

        If drArtCodCassa IsNot Nothing Then
            iTipoCassa = CShort(drArtCodCassa("CodTipo"))
        Else
            iTipoCassa = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        iNumPezzi = drArtCodCassa("NumPezzi")
        dScontoVal = CDec(drArtCodCassa("ScontoVal"))
        dScontoPerc = CDec(drArtCodCassa("ScontoPerc"))
        dPrezzo = CDec(drArtCodCassa("Prezzo"))


        If iNumPezzi.Equals(1) AndAlso dScontoVal.Equals(0) AndAlso dScontoPerc.Equals(0) AndAlso dPrezzo.Equals(0) Then
            CodiceArt = drArt("Codice").ToString.Trim
        Else
            CodiceArt = String.Format("{0}_{1}", drArt("Codice").ToString.Trim(), drArtCodCassa("Codice").ToString.Trim())
        End If

        Prezzo = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        ' The discount applies once per piece in the pack. Price 3.00, discount 0.50 and 2 pieces
        ' give 3.00 − 1.00 = 2.00.
        PrezzoOff = Prezzo - (ValSconto * iNumPezzi)

        'Calcolo il prezzo della confezione in quanto le quantità si trovano sull'etichetta come prezzo/Kg
        PrezzoAlKg = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        ' The discount is taken from the package price before the per-unit division below. The
        ' per-kg offer price is therefore (package − discount) / quantity.
        PrezzoAlKgOff = PrezzoAlKg - (ValSconto * iNumPezzi)
        CoeffConv = CDec(drArt("CoefConvUnitaMisuraConfRef"))
        Quant = CDec(drArt("QtaConf"))
        ' Se coeff != 1 vuol dire che la qta conf è espressa in un ambito diverso da quello del campo di riferimento (Kg/Lt)
        ' quindi vuol dire che il prezzo di vendita che impostiamo in cassa dovrà essere quello della confezione

        If CoeffConv = 1 Then
            'Nel caso di articolo misurato a peso, l'etichetta viene stampata sulla base del prezzo al kg.
        Else
            'Calcolo del prezzo al kg
            PrezzoAlKg = Math.Round(PrezzoAlKg / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
            ' For example, package 2.00 for 0.5 kg gives 4.00 per kg.
            PrezzoAlKgOff = Math.Round(PrezzoAlKgOff / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
        End If

        Select Case iTipoCassa
            Case Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json, Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_bil_prezzot_tipo_11_json
                ' Cassa bilanciasa
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim().PadRight(13, "0"c)

            Case Else
                ' Cassa non bilancia
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim()
        End Select

        Dim infoBilancia As ExportEtichetteElettronicheBase.InfoCodBilancia = GetInfoCodBilancia(drArt, drArtCodCassa)

        strCodBilancia = CodiceCassa

        Dim Codes() As String = New String(52) {}

        '0 - Codice Esterno dell’articolo (* obbligatorio)
        'Campo numerico di 13 cifre univoco che consente il riconoscimento dell’articolo. (normalmente il codice EAN).
        'Nel caso in cui il codice contenga meno di 13 cifre il tracciato dovrà essere completato con 0.
        Codes(0) = CodiceArt

        '1 - Codice Interno dell’articolo(* obbligatorio)
        'Campo numerico di 13 cifre che definisce articoli nei dispositivi periferici di Profimax.
        Codes(1) = strCodBilancia

        '2 - Tipo di promozione(* obbligatorio)
        'Campo numerico che definisce le grandezze di misura.Quando il tipo offerta è 0 il campo deve obbligatoriamente essere impostato a vuoto.
        Codes(2) = String.Empty

        '3 - Descrizione(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il nome dell’articolo e le indicazioni su
        'specifiche promozioni attive.
        Codes(3) = PulisciTesto(drArt("Descrizione").ToString)

        '4 - Codice Alfanumerico(* obbligatorio)
        'Campo aggiuntivo alfanumerico di 20 caratteri che consente l’inserimento di un ulteriore
        'codice articolo rispetto a quelli numerici inseriti nel codice articolo esterno e interno
        Codes(4) = String.Empty

        '5 - Codice lotto(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il numero identificativo lotto.
        Codes(5) = String.Empty

        '6 - Articolo usura(* obbligatorio)
        'Indicazione alfanumerica del tipo di articolo coinvolto nella variazione.
        Codes(6) = String.Empty

        '7 - Ultimo livello gerarchia anagrafica in cui è incluso (* obbligatorio)
        Codes(7) = String.Empty

        '8 - Data ultimo acquisto articolo(* obbligatorio)
        Codes(8) = String.Empty

        '9 - Unità di misura del prezzo a peso(* obbligatorio)
        '
        Codes(9) = drArt("UnitaMisuraConfRef").ToString

        '10 - Quantità di riferimento per il prezzo visualizzato nell’etichetta(* obbligatorio)
        'Campo numerico che specifica quale sia la quantità di riferimento per il prezzo visualizzato
        'nell’etichetta prodotto.
        'Es.Quantitàdiriferimento 1kg Prezzo € 2,99 equivale a 1 kilogrammo costa € 2,99
        'Per un’articolo venduto a peso la riga di codice dovrà riportare il riferimento in Kg
        '(c.so “1” = “1 kg”) per un’articolo venduto a Pezzo il riferimento è espresso in Euro
        '(c.so “1” = “1 €”)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            ' With a loyalty category the reference quantity is left empty.
            Codes(10) = (Quant * CoeffConv).ToString("#,##0.###", _CultureInfo)
        Else
            Codes(10) = String.Empty
        End If

        '11 - Unità di misura decimale (* obbligatorio)
        Codes(11) = String.Empty

        '12 - Descrizione basso livello anagrafico(* obbligatorio)
        Codes(12) = String.Empty

        '13 - Reparto (* Obbligatorio)
        Codes(13) = PulisciTesto(drArt("DescrRepartoCassa").ToString)

        '14 - Colore(* obbligatorio)
        'Campo dedicato all’indicazione del colore in cui verrà stampata l’etichetta.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato come vuoto.
        '(* obbligatorio)
        Codes(14) = String.Empty

        '15 - Codice Lingua(* obbligatorio)
        'Campo riservato all’inserimento del codice Lingua che verrà utilizzato per l’etichetta prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        '(* obbligatorio)
        Codes(15) = String.Empty

        '16 - Data inserimento prodotto(* obbligatorio)
        Codes(16) = Now.Date.ToString("dd-MM-yyyy")

        '17 - Data inizio offerta(* obbligatorio)
        Codes(17) = Inizio.ToString("dd-MM-yyyy")

        '18 - Data fine offerta(* obbligatorio)
        Codes(18) = Fine.ToString("dd-MM-yyyy")

        '19 - Formato immagine(* obbligatorio)
        'Campo riservato all’inserimento del codice del formato immagine che verrà utilizzata per
        'l’etichetta prodotto e per le varie indicazioni sullo stato promozionale del prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(19) = String.Empty

        '20 - Formato indicatore prezzo al kg.(* obbligatorio)
        'Campo riservato all’inserimento del formato indicatore del prezzo al Kg.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(20) = String.Empty

        ' FORMATO ETICHETTA
        ' ---------------------------------
        '21 - Tipo formato etichetta(* obbligatorio)
        '1 Standard con prezzo vendita e prezzo al Kg
        '2 Standard con prezzo vendita e prezzo al Kg compreso di sconto
        '3 Standard con prezzo vendita, sconto applicato e prezzo al Kg finale
        '4 Standard con prezzo vendita compreso di sconto e indicazione
        'della confezione
        '5 Articolo fresco
        '6 Standard con prezzo vendita , prezzo al Kg normale e
        'compreso di sconto
        '7 Standard con prezzo vendita, prezzo al Kg normale e
        'compreso di sconto con percentuale di sconto
        '8 Standard con indicazione della soglia e prezzi al pezzo e Kg
        '9 Standard Promozione “Prendi X paghi Y”

        'Campo riservato all’inserimento del formato etichetta che verrà utilizzato per il modello
        'dell’etichetta prodotto.
        '(rispettare l’impaginazione definita nel documento “GlobalFuturaAllegato1_IT.pdf”)
        '
        ' Stiamo facendo uno sconto valore, quindi se c'é una categoria di tesseramento 
        If String.IsNullOrEmpty(CodCatTessFid) Then
            ' 2 shows price and per-kg price with the discount; 6 shows normal and discounted
            ' per-kg prices.
            Codes(21) = "2"
        Else
            Codes(21) = "6"
        End If

        '22 - Prezzo(* obbligatorio)
        '“Invia “23” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(22) = PrezzoOff.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(22) = Prezzo.ToString("#,##0.00", _CultureInfo)
        End If


        '23 - Prezzo al Kg. (* obbligatorio)
        '“Invia “24” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(23) = PrezzoAlKgOff.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(23) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)
        End If


        '24 - Prezzo pieno(* obbligatorio)
        '“Invia “25” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(24) = Prezzo.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(24) = String.Empty
        End If


        '25 - Prezzo pieno al Kg.(* obbligatorio)
        '“Invia “26” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(25) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(25) = String.Empty
        End If


        '26 - Prezzo Sottoscorta.(* obbligatorio)
        '“Invia “27” se non obbligatorio”
        Codes(26) = String.Empty

        '27 - Prezzo Sottoscorta al Kg.(* obbligatorio)
        '“Invia “28” se non obbligatorio”
        Codes(27) = String.Empty

        '28 - Variazione prezzo (Ultimo prezzo in ordine temporale tra Promo, Soglia, Sottoscorta).(* obbligatorio)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(28) = String.Empty
        Else
            ' Discounted price shown next to the full price only when the offer is tied to a
            ' loyalty category.
            Codes(28) = PrezzoOff.ToString("#,##0.00", _CultureInfo)
        End If


        '29 - Prezzo soglia.(* obbligatorio)
        '“Invia “30” se non obbligatorio”
        Codes(29) = If(String.IsNullOrEmpty(CodCatTessFid), ValSconto.ToString("#,##0.00", _CultureInfo), String.Empty)

        '30 - Prezzo soglia al Kg.(* obbligatorio)
        '“Invia “31” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(30) = String.Empty
        Else
            ' Discount value, in this field only when a loyalty category is set.
            Codes(30) = ValSconto.ToString("#,##0.00", _CultureInfo)
        End If


        '31 - Data inizio prezzo sottoscorta.(* obbligatorio)
        '“Invia “32” se non obbligatorio”
        Codes(31) = String.Empty

        '32 - Data inizio data soglia.(* obbligatorio)
        '“Invia “33” se non obbligatorio”
        Codes(32) = String.Empty

        '33 - Quantità di riferimento
        'Campo numerico che specifica il numero di confezioni articolo nella singola promozione
        Codes(33) = "1"

        '34 - Indicazione di promozione N x M
        '“Invia “34” se non obbligatorio”
        Codes(34) = String.Empty

        '35 - Indicazione della confezione (* obbligatorio)
        Codes(35) = String.Format("{0} {1}", drArt("UnitaMisuraConf"), CDec(drArt("QtaConf")).ToString("#,##0.###", _CultureInfo))

        '36 - Indicazione percentuale promozionale sul prodotto (* obbligatorio)
        '“Invia “37” se non obbligatorio”
        Codes(36) = String.Empty

        '37 - Indicazione soglia sulla confezione.(* obbligatorio)
        '“Invia “38” se non obbligatorio”
        Codes(37) = String.Empty

        '38 - Origine. (* Obbligatorio)
        '“Invia “39” se non obbligatorio”
        Codes(38) = String.Empty

        '39 - Categoria. (* Obbligatorio)
        '“Invia “40” se non obbligatorio”
        Codes(39) = String.Empty

        '40 - Calibro. (* Obbligatorio)
        '“Invia “41” se non obbligatorio”
        Codes(40) = String.Empty

        '41 - Codice Tasto. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(41) = String.Empty

        '42 - Codice carta. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(42) = String.Empty

        '43 - Codice bilancia. (* Obbligatorio)
        '“Invia “43” se non obbligatorio”
        Codes(43) = String.Empty

        '44 - Settore (* Obbligatorio)
        Codes(44) = String.Empty

        '45 - Famiglia (* Obbligatorio)
        Codes(45) = String.Empty

        '46 - Template (* Obbligatorio)
        Codes(46) = String.Empty

        '47 - BestBefore (* Obbligatorio)
        Codes(47) = String.Empty

        '48 - Comparto. (* Obbligatoria)
        Codes(48) = String.Empty

        '49 - %Produzione locale. (* Obbligatoria)
        Codes(49) = String.Empty

        '50 - Iva. (* Obbligatoria)
        Codes(50) = String.Empty

        '51 - Livello. (* Obbligatoria)
        Codes(51) = String.Empty

        '52 - Dominio. (* Obbligatoria)
        Codes(52) = String.Empty

        _sw.WriteLine(String.Join(";", Codes))

    End Sub
    ''' <summary>
    ''' Percentage-discount line. Same layout as the value discount, with formats 3 and 7, and the
    ''' percentage in field 29 when no loyalty category is set.
    ''' </summary>
    Private Sub ScriviOffertaScontoPerc(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, ByVal CodCatTessFid As String, ByVal Inizio As DateTime, ByVal Fine As DateTime, ByVal PrezzoVendOff As Decimal, ByVal PercSconto As Decimal)
        Dim iTipoCassa As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iNumPezzi As Integer
        Dim dScontoVal As Decimal
        Dim dScontoPerc As Decimal
        Dim dPrezzo As Decimal
        Dim CodiceCassa As String
        Dim CodiceArt As String
        Dim strCodBilancia As String
        Dim Prezzo As Decimal
        Dim PrezzoOff As Decimal
        Dim PrezzoAlKg As Decimal
        Dim PrezzoAlKgOff As Decimal
        Dim CoeffConv As Decimal
        Dim Quant As Decimal

        If drArtCodCassa IsNot Nothing Then
            iTipoCassa = CShort(drArtCodCassa("CodTipo"))
        Else
            iTipoCassa = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        iNumPezzi = drArtCodCassa("NumPezzi")
        dScontoVal = CDec(drArtCodCassa("ScontoVal"))
        dScontoPerc = CDec(drArtCodCassa("ScontoPerc"))
        dPrezzo = CDec(drArtCodCassa("Prezzo"))

        If iNumPezzi.Equals(1) AndAlso dScontoVal.Equals(0) AndAlso dScontoPerc.Equals(0) AndAlso dPrezzo.Equals(0) Then
            CodiceArt = drArt("Codice").ToString.Trim
        Else
            CodiceArt = String.Format("{0}_{1}", drArt("Codice").ToString.Trim(), drArtCodCassa("Codice").ToString.Trim())
        End If


        Prezzo = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        ' The discount is rounded to cents before it is subtracted. 2.99 at 15% gives 0.4485,
        ' rounded to 0.45, so the offer price is 2.54.
        PrezzoOff = Prezzo - Math.Round(Prezzo * PercSconto / 100, 2, MidpointRounding.AwayFromZero)

        'Calcolo il prezzo della confezione in quanto le quantità si trovano sull'etichetta come prezzo/Kg
        PrezzoAlKg = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        ' Rounded on the package price first, then divided by the quantity below. The per-kg offer
        ' follows the rounded package offer.
        PrezzoAlKgOff = PrezzoAlKg - Math.Round(PrezzoAlKg * PercSconto / 100, 2, MidpointRounding.AwayFromZero)
        CoeffConv = CDec(drArt("CoefConvUnitaMisuraConfRef"))
        Quant = CDec(drArt("QtaConf"))
        ' Se coeff != 1 vuol dire che la qta conf è espressa in un ambito diverso da quello del campo di riferimento (Kg/Lt)
        ' quindi vuol dire che il prezzo di vendita che impostiamo in cassa dovrà essere quello della confezione

        If CoeffConv = 1 Then
            'Nel caso di articolo misurato a peso, l'etichetta viene stampata sulla base del prezzo al kg.
        Else
            'Calcolo del prezzo al kg
            PrezzoAlKg = Math.Round(PrezzoAlKg / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
            PrezzoAlKgOff = Math.Round(PrezzoAlKgOff / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
        End If

        Select Case iTipoCassa
            Case Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json, Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_bil_prezzot_tipo_11_json
                ' Cassa bilanciasa
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim().PadRight(13, "0"c)

            Case Else
                ' Cassa non bilancia
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim()
        End Select

        Dim infoBilancia As ExportEtichetteElettronicheBase.InfoCodBilancia = GetInfoCodBilancia(drArt, drArtCodCassa)

        strCodBilancia = CodiceCassa

        Dim Codes() As String = New String(52) {}

        '0 - Codice Esterno dell’articolo (* obbligatorio)
        'Campo numerico di 13 cifre univoco che consente il riconoscimento dell’articolo. (normalmente il codice EAN).
        'Nel caso in cui il codice contenga meno di 13 cifre il tracciato dovrà essere completato con 0.
        Codes(0) = CodiceArt

        '1 - Codice Interno dell’articolo(* obbligatorio)
        'Campo numerico di 13 cifre che definisce articoli nei dispositivi periferici di Profimax.
        Codes(1) = strCodBilancia

        '2 - Tipo di promozione(* obbligatorio)
        'Campo numerico che definisce le grandezze di misura.Quando il tipo offerta è 0 il campo deve obbligatoriamente essere impostato a vuoto.
        Codes(2) = String.Empty

        '3 - Descrizione(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il nome dell’articolo e le indicazioni su
        'specifiche promozioni attive.
        Codes(3) = PulisciTesto(drArt("Descrizione").ToString)

        '4 - Codice Alfanumerico(* obbligatorio)
        'Campo aggiuntivo alfanumerico di 20 caratteri che consente l’inserimento di un ulteriore
        'codice articolo rispetto a quelli numerici inseriti nel codice articolo esterno e interno
        Codes(4) = String.Empty

        '5 - Codice lotto(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il numero identificativo lotto.
        Codes(5) = String.Empty

        '6 - Articolo usura(* obbligatorio)
        'Indicazione alfanumerica del tipo di articolo coinvolto nella variazione.
        Codes(6) = String.Empty

        '7 - Ultimo livello gerarchia anagrafica in cui è incluso (* obbligatorio)
        Codes(7) = String.Empty

        '8 - Data ultimo acquisto articolo(* obbligatorio)
        Codes(8) = String.Empty

        '9 - Unità di misura del prezzo a peso(* obbligatorio)
        '
        Codes(9) = drArt("UnitaMisuraConfRef").ToString

        '10 - Quantità di riferimento per il prezzo visualizzato nell’etichetta(* obbligatorio)
        'Campo numerico che specifica quale sia la quantità di riferimento per il prezzo visualizzato
        'nell’etichetta prodotto.
        'Es.Quantitàdiriferimento 1kg Prezzo € 2,99 equivale a 1 kilogrammo costa € 2,99
        'Per un’articolo venduto a peso la riga di codice dovrà riportare il riferimento in Kg
        '(c.so “1” = “1 kg”) per un’articolo venduto a Pezzo il riferimento è espresso in Euro
        '(c.so “1” = “1 €”)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(10) = (Quant * CoeffConv).ToString("#,##0.###", _CultureInfo)
        Else
            Codes(10) = String.Empty
        End If

        '11 - Unità di misura decimale (* obbligatorio)
        Codes(11) = String.Empty

        '12 - Descrizione basso livello anagrafico(* obbligatorio)
        Codes(12) = String.Empty

        '13 - Reparto (* Obbligatorio)
        Codes(13) = PulisciTesto(drArt("DescrRepartoCassa").ToString)

        '14 - Colore(* obbligatorio)
        'Campo dedicato all’indicazione del colore in cui verrà stampata l’etichetta.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato come vuoto.
        '(* obbligatorio)
        Codes(14) = String.Empty

        '15 - Codice Lingua(* obbligatorio)
        'Campo riservato all’inserimento del codice Lingua che verrà utilizzato per l’etichetta prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        '(* obbligatorio)
        Codes(15) = String.Empty

        '16 - Data inserimento prodotto(* obbligatorio)
        Codes(16) = Now.Date.ToString("dd-MM-yyyy")

        '17 - Data inizio offerta(* obbligatorio)
        Codes(17) = Inizio.ToString("dd-MM-yyyy")

        '18 - Data fine offerta(* obbligatorio)
        Codes(18) = Fine.ToString("dd-MM-yyyy")

        '19 - Formato immagine(* obbligatorio)
        'Campo riservato all’inserimento del codice del formato immagine che verrà utilizzata per
        'l’etichetta prodotto e per le varie indicazioni sullo stato promozionale del prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(19) = String.Empty

        '20 - Formato indicatore prezzo al kg.(* obbligatorio)
        'Campo riservato all’inserimento del formato indicatore del prezzo al Kg.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(20) = String.Empty

        ' FORMATO ETICHETTA
        ' ---------------------------------
        '21 - Tipo formato etichetta(* obbligatorio)
        '1 Standard con prezzo vendita e prezzo al Kg
        '2 Standard con prezzo vendita e prezzo al Kg compreso di sconto
        '3 Standard con prezzo vendita, sconto applicato e prezzo al Kg finale
        '4 Standard con prezzo vendita compreso di sconto e indicazione
        'della confezione
        '5 Articolo fresco
        '6 Standard con prezzo vendita , prezzo al Kg normale e
        'compreso di sconto
        '7 Standard con prezzo vendita, prezzo al Kg normale e
        'compreso di sconto con percentuale di sconto
        '8 Standard con indicazione della soglia e prezzi al pezzo e Kg
        '9 Standard Promozione “Prendi X paghi Y”

        'Campo riservato all’inserimento del formato etichetta che verrà utilizzato per il modello
        'dell’etichetta prodotto.
        '(rispettare l’impaginazione definita nel documento “GlobalFuturaAllegato1_IT.pdf”)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            ' 3 shows price, discount applied and final per-kg price; 7 adds the percentage with a
            ' loyalty category.
            Codes(21) = "3"
        Else
            Codes(21) = "7"
        End If

        '22 - Prezzo(* obbligatorio)
        '“Invia “23” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(22) = PrezzoOff.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(22) = Prezzo.ToString("#,##0.00", _CultureInfo)
        End If


        '23 - Prezzo al Kg. (* obbligatorio)
        '“Invia “24” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(23) = PrezzoAlKgOff.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(23) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)
        End If


        '24 - Prezzo pieno(* obbligatorio)
        '“Invia “25” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(24) = Prezzo.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(24) = String.Empty
        End If


        '25 - Prezzo pieno al Kg.(* obbligatorio)
        '“Invia “26” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(25) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(25) = String.Empty
        End If


        '26 - Prezzo Sottoscorta.(* obbligatorio)
        '“Invia “27” se non obbligatorio”
        Codes(26) = String.Empty

        '27 - Prezzo Sottoscorta al Kg.(* obbligatorio)
        '“Invia “28” se non obbligatorio”
        Codes(27) = String.Empty

        '28 - Variazione prezzo (Ultimo prezzo in ordine temporale tra Promo, Soglia, Sottoscorta).(* obbligatorio)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(28) = String.Empty
        Else
            Codes(28) = PrezzoOff.ToString("#,##0.00", _CultureInfo)
        End If


        '29 - Prezzo soglia.(* obbligatorio)
        '“Invia “30” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            ' The percentage itself, for example 15 is written "15,00".
            Codes(29) = PercSconto.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(29) = String.Empty
        End If


        '30 - Prezzo soglia al Kg.(* obbligatorio)
        '“Invia “31” se non obbligatorio”
        Codes(30) = String.Empty

        '31 - Data inizio prezzo sottoscorta.(* obbligatorio)
        '“Invia “32” se non obbligatorio”
        Codes(31) = String.Empty

        '32 - Data inizio data soglia.(* obbligatorio)
        '“Invia “33” se non obbligatorio”
        Codes(32) = String.Empty

        '33 - Quantità di riferimento
        'Campo numerico che specifica il numero di confezioni articolo nella singola promozione
        Codes(33) = "1"

        '34 - Indicazione di promozione N x M
        '“Invia “34” se non obbligatorio”
        Codes(34) = String.Empty

        '35 - Indicazione della confezione (* obbligatorio)
        Codes(35) = String.Format("{0} {1}", drArt("UnitaMisuraConf"), CDec(drArt("QtaConf")).ToString("#,##0.###", _CultureInfo))

        '36 - Indicazione percentuale promozionale sul prodotto (* obbligatorio)
        '“Invia “37” se non obbligatorio”
        Codes(36) = String.Empty

        '37 - Indicazione soglia sulla confezione.(* obbligatorio)
        '“Invia “38” se non obbligatorio”
        Codes(37) = String.Empty

        '38 - Origine. (* Obbligatorio)
        '“Invia “39” se non obbligatorio”
        Codes(38) = String.Empty

        '39 - Categoria. (* Obbligatorio)
        '“Invia “40” se non obbligatorio”
        Codes(39) = String.Empty

        '40 - Calibro. (* Obbligatorio)
        '“Invia “41” se non obbligatorio”
        Codes(40) = String.Empty

        '41 - Codice Tasto. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(41) = String.Empty

        '42 - Codice carta. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(42) = String.Empty

        '43 - Codice bilancia. (* Obbligatorio)
        '“Invia “43” se non obbligatorio”
        Codes(43) = String.Empty

        '44 - Settore (* Obbligatorio)
        Codes(44) = String.Empty

        '45 - Famiglia (* Obbligatorio)
        Codes(45) = String.Empty

        '46 - Template (* Obbligatorio)
        Codes(46) = String.Empty

        '47 - BestBefore (* Obbligatorio)
        Codes(47) = String.Empty

        '48 - Comparto. (* Obbligatoria)
        Codes(48) = String.Empty

        '49 - %Produzione locale. (* Obbligatoria)
        Codes(49) = String.Empty

        '50 - Iva. (* Obbligatoria)
        Codes(50) = String.Empty

        '51 - Livello. (* Obbligatoria)
        Codes(51) = String.Empty

        '52 - Dominio. (* Obbligatoria)
        Codes(52) = String.Empty

        _sw.WriteLine(String.Join(";", Codes))

    End Sub
    ''' <summary>
    ''' Buy-N-pay-M line. Prices come from GetPrezzoVendita with and without the offer price, and
    ''' field 34 shows "M x N". Label format is 4, or 8 with a loyalty category.
    ''' </summary>
    Private Sub ScriviOffertaMixMatch(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow, ByVal CodCatTessFid As String, ByVal Inizio As DateTime, ByVal Fine As DateTime, ByVal PrezzoVendOff As Decimal, ByVal M As Decimal, ByVal N As Decimal)
        Dim iTipoCassa As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iNumPezzi As Integer
        Dim dScontoVal As Decimal
        Dim dScontoPerc As Decimal
        Dim dPrezzo As Decimal
        Dim CodiceCassa As String
        Dim CodiceArt As String
        Dim strCodBilancia As String
        Dim Prezzo As Decimal
        Dim PrezzoOff As Decimal
        Dim PrezzoAlKg As Decimal
        Dim PrezzoAlKgOff As Decimal
        Dim CoeffConv As Decimal
        Dim Quant As Decimal

        If drArtCodCassa IsNot Nothing Then
            iTipoCassa = CShort(drArtCodCassa("CodTipo"))
        Else
            iTipoCassa = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        iNumPezzi = drArtCodCassa("NumPezzi")
        dScontoVal = CDec(drArtCodCassa("ScontoVal"))
        dScontoPerc = CDec(drArtCodCassa("ScontoPerc"))
        dPrezzo = CDec(drArtCodCassa("Prezzo"))

        If iNumPezzi.Equals(1) AndAlso dScontoVal.Equals(0) AndAlso dScontoPerc.Equals(0) AndAlso dPrezzo.Equals(0) Then
            CodiceArt = drArt("Codice").ToString.Trim
        Else
            CodiceArt = String.Format("{0}_{1}", drArt("Codice").ToString.Trim(), drArtCodCassa("Codice").ToString.Trim())
        End If

        Prezzo = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        ' Offer price, with PrezzoVendOff passed; the line above passes 0 for the full price.
        PrezzoOff = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, PrezzoVendOff, 1)

        'Calcolo il prezzo della confezione in quanto le quantità si trovano sull'etichetta come prezzo/Kg
        PrezzoAlKg = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        PrezzoAlKgOff = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, PrezzoVendOff, 1)
        CoeffConv = CDec(drArt("CoefConvUnitaMisuraConfRef"))
        Quant = CDec(drArt("QtaConf"))
        ' Se coeff != 1 vuol dire che la qta conf è espressa in un ambito diverso da quello del campo di riferimento (Kg/Lt)
        ' quindi vuol dire che il prezzo di vendita che impostiamo in cassa dovrà essere quello della confezione

        If CoeffConv = 1 Then
            'Nel caso di articolo misurato a peso, l'etichetta viene stampata sulla base del prezzo al kg.
        Else
            'Calcolo del prezzo al kg
            PrezzoAlKg = Math.Round(PrezzoAlKg / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
            PrezzoAlKgOff = Math.Round(PrezzoAlKgOff / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
        End If

        Select Case iTipoCassa
            Case Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json, Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_bil_prezzot_tipo_11_json
                ' Cassa bilanciasa
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim().PadRight(13, "0"c)

            Case Else
                ' Cassa non bilancia
                CodiceCassa = drArtCodCassa("Codice").ToString.Trim()
        End Select

        Dim infoBilancia As ExportEtichetteElettronicheBase.InfoCodBilancia = GetInfoCodBilancia(drArt, drArtCodCassa)

        strCodBilancia = CodiceCassa

        Dim Codes() As String = New String(52) {}

        '0 - Codice Esterno dell’articolo (* obbligatorio)
        'Campo numerico di 13 cifre univoco che consente il riconoscimento dell’articolo. (normalmente il codice EAN).
        'Nel caso in cui il codice contenga meno di 13 cifre il tracciato dovrà essere completato con 0.
        Codes(0) = CodiceArt

        '1 - Codice Interno dell’articolo(* obbligatorio)
        'Campo numerico di 13 cifre che definisce articoli nei dispositivi periferici di Profimax.
        Codes(1) = strCodBilancia

        '2 - Tipo di promozione(* obbligatorio)
        'Campo numerico che definisce le grandezze di misura.Quando il tipo offerta è 0 il campo deve obbligatoriamente essere impostato a vuoto.
        Codes(2) = String.Empty

        '3 - Descrizione(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il nome dell’articolo e le indicazioni su
        'specifiche promozioni attive.
        Codes(3) = PulisciTesto(drArt("Descrizione").ToString)

        '4 - Codice Alfanumerico(* obbligatorio)
        'Campo aggiuntivo alfanumerico di 20 caratteri che consente l’inserimento di un ulteriore
        'codice articolo rispetto a quelli numerici inseriti nel codice articolo esterno e interno
        Codes(4) = String.Empty

        '5 - Codice lotto(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il numero identificativo lotto.
        Codes(5) = String.Empty

        '6 - Articolo usura(* obbligatorio)
        'Indicazione alfanumerica del tipo di articolo coinvolto nella variazione.
        Codes(6) = String.Empty

        '7 - Ultimo livello gerarchia anagrafica in cui è incluso (* obbligatorio)
        Codes(7) = String.Empty

        '8 - Data ultimo acquisto articolo(* obbligatorio)
        Codes(8) = String.Empty

        '9 - Unità di misura del prezzo a peso(* obbligatorio)
        '
        Codes(9) = drArt("UnitaMisuraConfRef").ToString

        '10 - Quantità di riferimento per il prezzo visualizzato nell’etichetta(* obbligatorio)
        'Campo numerico che specifica quale sia la quantità di riferimento per il prezzo visualizzato
        'nell’etichetta prodotto.
        'Es.Quantitàdiriferimento 1kg Prezzo € 2,99 equivale a 1 kilogrammo costa € 2,99
        'Per un’articolo venduto a peso la riga di codice dovrà riportare il riferimento in Kg
        '(c.so “1” = “1 kg”) per un’articolo venduto a Pezzo il riferimento è espresso in Euro
        '(c.so “1” = “1 €”)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(10) = (Quant * CoeffConv).ToString("#,##0.###", _CultureInfo)
        Else
            Codes(10) = String.Empty
        End If

        '11 - Unità di misura decimale (* obbligatorio)
        Codes(11) = String.Empty

        '12 - Descrizione basso livello anagrafico(* obbligatorio)
        Codes(12) = String.Empty

        '13 - Reparto (* Obbligatorio)
        Codes(13) = PulisciTesto(drArt("DescrRepartoCassa").ToString)

        '14 - Colore(* obbligatorio)
        'Campo dedicato all’indicazione del colore in cui verrà stampata l’etichetta.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato come vuoto.
        '(* obbligatorio)
        Codes(14) = String.Empty

        '15 - Codice Lingua(* obbligatorio)
        'Campo riservato all’inserimento del codice Lingua che verrà utilizzato per l’etichetta prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        '(* obbligatorio)
        Codes(15) = String.Empty

        '16 - Data inserimento prodotto(* obbligatorio)
        Codes(16) = Now.Date.ToString("dd-MM-yyyy")

        '17 - Data inizio offerta(* obbligatorio)
        Codes(17) = Inizio.ToString("dd-MM-yyyy")

        '18 - Data fine offerta(* obbligatorio)
        Codes(18) = Fine.ToString("dd-MM-yyyy")

        '19 - Formato immagine(* obbligatorio)
        'Campo riservato all’inserimento del codice del formato immagine che verrà utilizzata per
        'l’etichetta prodotto e per le varie indicazioni sullo stato promozionale del prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(19) = String.Empty

        '20 - Formato indicatore prezzo al kg.(* obbligatorio)
        'Campo riservato all’inserimento del formato indicatore del prezzo al Kg.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(20) = String.Empty

        ' FORMATO ETICHETTA
        ' ---------------------------------
        '21 - Tipo formato etichetta(* obbligatorio)
        '1 Standard con prezzo vendita e prezzo al Kg
        '2 Standard con prezzo vendita e prezzo al Kg compreso di sconto
        '3 Standard con prezzo vendita, sconto applicato e prezzo al Kg finale
        '4 Standard con prezzo vendita compreso di sconto e indicazione
        'della confezione
        '5 Articolo fresco
        '6 Standard con prezzo vendita , prezzo al Kg normale e
        'compreso di sconto
        '7 Standard con prezzo vendita, prezzo al Kg normale e
        'compreso di sconto con percentuale di sconto
        '8 Standard con indicazione della soglia e prezzi al pezzo e Kg
        '9 Standard Promozione “Prendi X paghi Y”

        'Campo riservato all’inserimento del formato etichetta che verrà utilizzato per il modello
        'dell’etichetta prodotto.
        '(rispettare l’impaginazione definita nel documento “GlobalFuturaAllegato1_IT.pdf”)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            ' 4 shows the discounted price with the pack description; 8 shows threshold and
            ' per-piece and per-kg prices.
            Codes(21) = "4"
        Else
            Codes(21) = "8"
        End If

        '22 - Prezzo(* obbligatorio)
        '“Invia “23” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(22) = PrezzoOff.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(22) = Prezzo.ToString("#,##0.00", _CultureInfo)
        End If


        '23 - Prezzo al Kg. (* obbligatorio)
        '“Invia “24” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(23) = PrezzoAlKgOff.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(23) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)
        End If


        '24 - Prezzo pieno(* obbligatorio)
        '“Invia “25” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(24) = Prezzo.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(24) = String.Empty
        End If


        '25 - Prezzo pieno al Kg.(* obbligatorio)
        '“Invia “26” se non obbligatorio”
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(25) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)
        Else
            Codes(25) = String.Empty
        End If


        '26 - Prezzo Sottoscorta.(* obbligatorio)
        '“Invia “27” se non obbligatorio”
        Codes(26) = String.Empty

        '27 - Prezzo Sottoscorta al Kg.(* obbligatorio)
        '“Invia “28” se non obbligatorio”
        Codes(27) = String.Empty

        '28 - Variazione prezzo (Ultimo prezzo in ordine temporale tra Promo, Soglia, Sottoscorta).(* obbligatorio)
        If String.IsNullOrEmpty(CodCatTessFid) Then
            Codes(28) = String.Empty
        Else
            Codes(28) = PrezzoOff.ToString("#,##0.00", _CultureInfo)
        End If


        '29 - Prezzo soglia.(* obbligatorio)
        '“Invia “30” se non obbligatorio”
        Codes(29) = String.Empty

        '30 - Prezzo soglia al Kg.(* obbligatorio)
        '“Invia “31” se non obbligatorio”
        Codes(30) = String.Empty

        '31 - Data inizio prezzo sottoscorta.(* obbligatorio)
        '“Invia “32” se non obbligatorio”
        Codes(31) = String.Empty

        '32 - Data inizio data soglia.(* obbligatorio)
        '“Invia “33” se non obbligatorio”
        Codes(32) = String.Empty

        '33 - Quantità di riferimento
        'Campo numerico che specifica il numero di confezioni articolo nella singola promozione
        Codes(33) = "1"

        '34 - Indicazione di promozione N x M
        '“Invia “34” se non obbligatorio”
        Codes(34) = String.Format("{0:#0} x {1:#0}", M, N)

        '35 - Indicazione della confezione (* obbligatorio)
        Codes(35) = String.Format("{0} {1}", drArt("UnitaMisuraConf"), CDec(drArt("QtaConf")).ToString("#,##0.###", _CultureInfo))

        '36 - Indicazione percentuale promozionale sul prodotto (* obbligatorio)
        '“Invia “37” se non obbligatorio”
        Codes(36) = String.Empty

        '37 - Indicazione soglia sulla confezione.(* obbligatorio)
        '“Invia “38” se non obbligatorio”
        Codes(37) = String.Empty

        '38 - Origine. (* Obbligatorio)
        '“Invia “39” se non obbligatorio”
        Codes(38) = String.Empty

        '39 - Categoria. (* Obbligatorio)
        '“Invia “40” se non obbligatorio”
        Codes(39) = String.Empty

        '40 - Calibro. (* Obbligatorio)
        '“Invia “41” se non obbligatorio”
        Codes(40) = String.Empty

        '41 - Codice Tasto. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(41) = String.Empty

        '42 - Codice carta. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(42) = String.Empty

        '43 - Codice bilancia. (* Obbligatorio)
        '“Invia “43” se non obbligatorio”
        Codes(43) = String.Empty

        '44 - Settore (* Obbligatorio)
        Codes(44) = String.Empty

        '45 - Famiglia (* Obbligatorio)
        Codes(45) = String.Empty

        '46 - Template (* Obbligatorio)
        Codes(46) = String.Empty

        '47 - BestBefore (* Obbligatorio)
        Codes(47) = String.Empty

        '48 - Comparto. (* Obbligatoria)
        Codes(48) = String.Empty

        '49 - %Produzione locale. (* Obbligatoria)
        Codes(49) = String.Empty

        '50 - Iva. (* Obbligatoria)
        Codes(50) = String.Empty

        '51 - Livello. (* Obbligatoria)
        Codes(51) = String.Empty

        '52 - Dominio. (* Obbligatoria)
        Codes(52) = String.Empty

        _sw.WriteLine(String.Join(";", Codes))

    End Sub
    ''' <summary>
    ''' Writes one line per cash code for each article of each offer detail in this header. It does
    ''' so only when the header belongs to this store's price cluster and lists this store.
    ''' </summary>
    Private Sub ScriviOfferta(ByRef TestataOff As DataRow)
        Dim IDArt As Integer

        Dim i As Integer = CInt(TestataOff("IDClusterPrezzi"))
        ' IDPVAttivazione holds store IDs separated by "|", for example "3|7|12". The test is an
        ' exact string match against _intIDPV.ToString, so "07" would not match 7.
        Dim PVss() As String = TestataOff("IDPVAttivazione").ToString.Split("|"c)

        If i = _intIDClusterPrezzi AndAlso (Array.IndexOf(PVss, _intIDPV.ToString) <> -1) Then

            Dim iTestataStato As OffertaTestata_Stato = CShort(TestataOff("CodStato"))
            Dim Inizio As DateTime = TestataOff("DataInizio")
            Dim Fine As DateTime = TestataOff("DataFine")

            If Inizio = #1/1/1900# Then
                Inizio = CDate(TestataOff("DataInizio"))
            End If
            If Fine = #1/1/1900# Then
                Fine = CDate(TestataOff("DataFine"))
            End If

            For Each drOff As DataRow In TestataOff.GetChildRows("TestateOff_DettaglioOff")

                Dim DettStato As OffertaDettaglio_CodStato = CShort(drOff("CodStato"))
                Dim TipoEntAnag As OffertaDettaglio_CodTipoEntitaAnag = CShort(drOff("CodTipoEntitaAnag"))
                Dim PrezzoPieno As Decimal = CDec(drOff("ValAtt"))
                Dim dValRicompensa As Decimal = CDec(drOff("ValRicompensa"))
                Dim PrezzoVendOff As Decimal = CDec(drOff("PrezzoVend"))

                Select Case TipoEntAnag
                        Case Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Repo, Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Gruppo, Base.Enumerati.OffertaDettaglio_CodTipoEntitaAnag.Articolo

                            For Each drArt As DataRow In drOff.GetChildRows("TableRelName_DettaglioOff_Articoli")
                                ' The layout is compared as the numeric string of the enum value,
                                ' the same form as arrTipiLayout ("D" format). Articles with any
                                ' other layout are left out of the offer file.
                                If Array.IndexOf(arrTipiLayout, CShort(drArt("CodTipoLayoutEtichettaStandard")).ToString) <> -1 Then
                                    IDArt = CInt(drArt("IDArt"))
                                    For Each drArtCodCassa As DataRow In drArt.GetChildRows("Articoli_CodiciCassa")

                                        ' A suspended header or detail writes the article's normal
                                        ' price line instead of the promotion. The ID is not added
                                        ' to IDArtVarOff here, so the variation pass can write the
                                        ' same article again.
                                        If iTestataStato = OffertaTestata_Stato.Sospesa Or DettStato = OffertaDettaglio_CodStato.Sospesa Then
                                            ScriviVarArt(drArt, drArtCodCassa)
                                        Else
                                            ' Only the four offer types listed write a line. For
                                            ' any other type nothing is written, but the ID below
                                            ' is still recorded, so the variation pass also skips
                                            ' its cash codes.
                                            Select Case CShort(drOff("CodTipo"))
                                                Case Base.Enumerati.OffertaDettaglio_Tipo.Taglio_prezzo
                                                    ' For Taglio_prezzo the value passed as the offer
                                                    ' price is ValRicompensa, not PrezzoVend.
                                                    ScriviOffertaTaglioPrezzo(drArt, drArtCodCassa, Inizio, Fine, dValRicompensa)
                                                Case Base.Enumerati.OffertaDettaglio_Tipo.Sconto_Perc
                                                    ScriviOffertaScontoPerc(drArt, drArtCodCassa, TestataOff("CodCategoriaTessFid").ToString, Inizio, Fine, PrezzoVendOff, dValRicompensa)
                                                Case Base.Enumerati.OffertaDettaglio_Tipo.Sconto_Val
                                                    ScriviOffertaScontoValore(drArt, drArtCodCassa, TestataOff("CodCategoriaTessFid").ToString, Inizio, Fine, PrezzoVendOff, dValRicompensa)
                                                Case Base.Enumerati.OffertaDettaglio_Tipo.Mix_Match
                                                    ' M is ValAtt and N is ValAtt minus ValRicompensa.
                                                    ' For example, ValAtt 3 and ValRicompensa 1 give "3
                                                    ' x 2" in field 34.
                                                    ScriviOffertaMixMatch(drArt, drArtCodCassa, TestataOff("CodCategoriaTessFid").ToString, Inizio, Fine, PrezzoVendOff, PrezzoPieno, PrezzoPieno - dValRicompensa)
                                            End Select

                                            ' Records that the article was written with an offer,
                                            ' so Execute does not write its cash codes a second
                                            ' time.
                                            If IDArtVarOff.IndexOf(IDArt) = -1 Then
                                                IDArtVarOff.Add(IDArt)
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        ' Offer details on any other entity type are ignored.
                        Case Else
                            ' scarto
                    End Select
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes the article's current price with no promotion. Offer dates, label format and
    ''' full-price fields stay empty, and field 33 is "0" where offer lines put "1".
    ''' </summary>
    Private Sub ScriviVarArt(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow)
        Dim iTipoCassa As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iNumPezzi As Integer
        Dim dScontoVal As Decimal
        Dim dScontoPerc As Decimal
        Dim dPrezzo As Decimal
        Dim CodiceCassa As String
        Dim CodiceArt As String
        Dim strCodBilancia As String
        Dim Prezzo As Decimal
        Dim PrezzoAlKg As Decimal
        Dim CoeffConv As Decimal
        Dim Quant As Decimal

        If drArtCodCassa IsNot Nothing Then
            iTipoCassa = CShort(drArtCodCassa("CodTipo"))
        Else
            iTipoCassa = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        ' With no cash code row the defaults are 1 piece, no discount and no fixed price. These
        ' meet the plain-code test below, so the branch that reads drArtCodCassa("Codice") is
        ' reached only when the row exists.
        iNumPezzi = If(drArtCodCassa Is Nothing, 1, CInt(drArtCodCassa("NumPezzi")))
        dScontoVal = If(drArtCodCassa Is Nothing, 0, CDec(drArtCodCassa("ScontoVal")))
        dScontoPerc = If(drArtCodCassa Is Nothing, 0, CDec(drArtCodCassa("ScontoPerc")))
        dPrezzo = If(drArtCodCassa Is Nothing, 0, CDec(drArtCodCassa("Prezzo")))


        If iNumPezzi.Equals(1) AndAlso dScontoVal.Equals(0) AndAlso dScontoPerc.Equals(0) AndAlso dPrezzo.Equals(0) Then
            CodiceArt = drArt("Codice").ToString.Trim
        Else
            CodiceArt = String.Format("{0}_{1}", drArt("Codice").ToString.Trim(), drArtCodCassa("Codice").ToString.Trim())
        End If

        Prezzo = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)

        'Calcolo il prezzo della confezione in quanto le quantità si trovano sull'etichetta come prezzo/Kg
        PrezzoAlKg = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        CoeffConv = CDec(drArt("CoefConvUnitaMisuraConfRef"))
        Quant = CDec(drArt("QtaConf"))

        ' Se coeff != 1 vuol dire che la qta conf è espressa in un ambito diverso da quello del campo di riferimento (Kg/Lt)
        ' quindi vuol dire che il prezzo di vendita che impostiamo in cassa dovrà essere quello della confezione

        If CoeffConv = 1 Then
            'Nel caso di articolo misurato a peso, l'etichetta viene stampata sulla base del prezzo al kg.
        Else
            'Calcolo del prezzo al kg
            PrezzoAlKg = Math.Round(PrezzoAlKg / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
        End If

        If drArtCodCassa Is Nothing Then
            ' With no cash code the internal code is the external code prefixed, for example
            ' "ART-12345". This keeps field 1 non-empty.
            CodiceCassa = String.Format("ART-{0}", CodiceArt)
        Else
            Select Case iTipoCassa
                Case Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json, Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_bil_prezzot_tipo_11_json
                    ' Cassa bilanciasa
                    CodiceCassa = drArtCodCassa("Codice").ToString.Trim().PadRight(13, "0"c)
                Case Else
                    ' Cassa non bilancia
                    CodiceCassa = drArtCodCassa("Codice").ToString.Trim()
            End Select

        End If

        Dim infoBilancia As ExportEtichetteElettronicheBase.InfoCodBilancia = GetInfoCodBilancia(drArt, drArtCodCassa)

        strCodBilancia = CodiceCassa

        ' Same 53-field layout as the offer lines.
        Dim Codes() As String = New String(52) {}

        '0 - Codice Esterno dell’articolo (* obbligatorio)
        'Campo numerico di 13 cifre univoco che consente il riconoscimento dell’articolo. (normalmente il codice EAN).
        'Nel caso in cui il codice contenga meno di 13 cifre il tracciato dovrà essere completato con 0.
        Codes(0) = CodiceArt

        '1 - Codice Interno dell’articolo(* obbligatorio)
        'Campo numerico di 13 cifre che definisce articoli nei dispositivi periferici di Profimax.
        Codes(1) = strCodBilancia

        '2 - Tipo di promozione(* obbligatorio)
        'Campo numerico che definisce le grandezze di misura.Quando il tipo offerta è 0 il campo deve obbligatoriamente essere impostato a vuoto.
        Codes(2) = String.Empty

        '3 - Descrizione(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il nome dell’articolo e le indicazioni su
        'specifiche promozioni attive.
        Codes(3) = PulisciTesto(drArt("Descrizione").ToString)

        '4 - Codice Alfanumerico(* obbligatorio)
        'Campo aggiuntivo alfanumerico di 20 caratteri che consente l’inserimento di un ulteriore
        'codice articolo rispetto a quelli numerici inseriti nel codice articolo esterno e interno
        Codes(4) = String.Empty

        '5 - Codice lotto(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il numero identificativo lotto.
        Codes(5) = String.Empty

        '6 - Articolo usura(* obbligatorio)
        'Indicazione alfanumerica del tipo di articolo coinvolto nella variazione.
        Codes(6) = String.Empty

        '7 - Ultimo livello gerarchia anagrafica in cui è incluso (* obbligatorio)
        Codes(7) = String.Empty

        '8 - Data ultimo acquisto articolo(* obbligatorio)
        Codes(8) = String.Empty

        '9 - Unità di misura del prezzo a peso(* obbligatorio)
        '
        Codes(9) = drArt("UnitaMisuraConfRef").ToString

        '10 - Quantità di riferimento per il prezzo visualizzato nell’etichetta(* obbligatorio)
        'Campo numerico che specifica quale sia la quantità di riferimento per il prezzo visualizzato
        'nell’etichetta prodotto.
        'Es.Quantitàdiriferimento 1kg Prezzo € 2,99 equivale a 1 kilogrammo costa € 2,99
        'Per un’articolo venduto a peso la riga di codice dovrà riportare il riferimento in Kg
        '(c.so “1” = “1 kg”) per un’articolo venduto a Pezzo il riferimento è espresso in Euro
        '(c.so “1” = “1 €”)
        Codes(10) = (Quant * CoeffConv).ToString("#,##0.###", _CultureInfo)

        '11 - Unità di misura decimale (* obbligatorio)
        Codes(11) = String.Empty

        '12 - Descrizione basso livello anagrafico(* obbligatorio)
        Codes(12) = String.Empty

        '13 - Reparto (* Obbligatorio)
        Codes(13) = PulisciTesto(drArt("DescrRepartoCassa").ToString)

        '14 - Colore(* obbligatorio)
        'Campo dedicato all’indicazione del colore in cui verrà stampata l’etichetta.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato come vuoto.
        '(* obbligatorio)
        Codes(14) = String.Empty

        '15 - Codice Lingua(* obbligatorio)
        'Campo riservato all’inserimento del codice Lingua che verrà utilizzato per l’etichetta prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        '(* obbligatorio)
        Codes(15) = String.Empty

        '16 - Data inserimento prodotto(* obbligatorio)
        Codes(16) = Now.Date.ToString("dd-MM-yyyy")

        '17 - Data inizio offerta(* obbligatorio)
        Codes(17) = String.Empty

        '18 - Data fine offerta(* obbligatorio)
        Codes(18) = String.Empty

        '19 - Formato immagine(* obbligatorio)
        'Campo riservato all’inserimento del codice del formato immagine che verrà utilizzata per
        'l’etichetta prodotto e per le varie indicazioni sullo stato promozionale del prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(19) = String.Empty

        '20 - Formato indicatore prezzo al kg.(* obbligatorio)
        'Campo riservato all’inserimento del formato indicatore del prezzo al Kg.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(20) = String.Empty

        ' FORMATO ETICHETTA
        ' ---------------------------------
        '21 - Tipo formato etichetta(* obbligatorio)
        '1 Standard con prezzo vendita e prezzo al Kg
        '2 Standard con prezzo vendita e prezzo al Kg compreso di sconto
        '3 Standard con prezzo vendita, sconto applicato e prezzo al Kg finale
        '4 Standard con prezzo vendita compreso di sconto e indicazione
        'della confezione
        '5 Articolo fresco
        '6 Standard con prezzo vendita , prezzo al Kg normale e
        'compreso di sconto
        '7 Standard con prezzo vendita, prezzo al Kg normale e
        'compreso di sconto con percentuale di sconto
        '8 Standard con indicazione della soglia e prezzi al pezzo e Kg
        '9 Standard Promozione “Prendi X paghi Y”

        'Campo riservato all’inserimento del formato etichetta che verrà utilizzato per il modello
        'dell’etichetta prodotto.
        '(rispettare l’impaginazione definita nel documento “GlobalFuturaAllegato1_IT.pdf”)
        Codes(21) = String.Empty

        '22 - Prezzo(* obbligatorio)
        '“Invia “23” se non obbligatorio”
        Codes(22) = Prezzo.ToString("#,##0.00", _CultureInfo)

        '23 - Prezzo al Kg. (* obbligatorio)
        '“Invia “24” se non obbligatorio”
        Codes(23) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)

        '24 - Prezzo pieno(* obbligatorio)
        '“Invia “25” se non obbligatorio”
        Codes(24) = String.Empty

        '25 - Prezzo pieno al Kg.(* obbligatorio)
        '“Invia “26” se non obbligatorio”
        Codes(25) = String.Empty

        '26 - Prezzo Sottoscorta.(* obbligatorio)
        '“Invia “27” se non obbligatorio”
        Codes(26) = String.Empty

        '27 - Prezzo Sottoscorta al Kg.(* obbligatorio)
        '“Invia “28” se non obbligatorio”
        Codes(27) = String.Empty

        '28 - Variazione prezzo (Ultimo prezzo in ordine temporale tra Promo, Soglia, Sottoscorta).(* obbligatorio)
        Codes(28) = String.Empty

        '29 - Prezzo soglia.(* obbligatorio)
        '“Invia “30” se non obbligatorio”
        Codes(29) = String.Empty

        '30 - Prezzo soglia al Kg.(* obbligatorio)
        '“Invia “31” se non obbligatorio”
        Codes(30) = String.Empty

        '31 - Data inizio prezzo sottoscorta.(* obbligatorio)
        '“Invia “32” se non obbligatorio”
        Codes(31) = String.Empty

        '32 - Data inizio data soglia.(* obbligatorio)
        '“Invia “33” se non obbligatorio”
        Codes(32) = String.Empty

        '33 - Quantità di riferimento
        'Campo numerico che specifica il numero di confezioni articolo nella singola promozione
        Codes(33) = "0"

        '34 - Indicazione di promozione N x M
        '“Invia “34” se non obbligatorio”
        Codes(34) = String.Empty

        '35 - Indicazione della confezione (* obbligatorio)
        Codes(35) = String.Format("{0} {1}", drArt("UnitaMisuraConf"), CDec(drArt("QtaConf")).ToString("#,##0.###", _CultureInfo))

        '36 - Indicazione percentuale promozionale sul prodotto (* obbligatorio)
        '“Invia “37” se non obbligatorio”
        Codes(36) = String.Empty

        '37 - Indicazione soglia sulla confezione.(* obbligatorio)
        '“Invia “38” se non obbligatorio”
        Codes(37) = String.Empty

        '38 - Origine. (* Obbligatorio)
        '“Invia “39” se non obbligatorio”
        Codes(38) = infoBilancia.Origine

        '39 - Categoria. (* Obbligatorio)
        '“Invia “40” se non obbligatorio”
        Codes(39) = infoBilancia.Categoria

        '40 - Calibro. (* Obbligatorio)
        '“Invia “41” se non obbligatorio”
        Codes(40) = infoBilancia.Calibro

        '41 - Codice Tasto. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(41) = infoBilancia.CodTasto

        '42 - Codice carta. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(42) = String.Empty

        '43 - Codice bilancia. (* Obbligatorio)
        '“Invia “43” se non obbligatorio”
        Codes(43) = infoBilancia.CodBilancia

        '44 - Settore (* Obbligatorio)
        Codes(44) = String.Empty

        '45 - Famiglia (* Obbligatorio)
        Codes(45) = String.Empty

        '46 - Template (* Obbligatorio)
        Codes(46) = infoBilancia.CodTipoLayoutEtichettaBil

        '47 - BestBefore (* Obbligatorio)
        Codes(47) = String.Empty

        '48 - Comparto. (* Obbligatoria)
        Codes(48) = String.Empty

        '49 - %Produzione locale. (* Obbligatoria)
        Codes(49) = String.Empty

        '50 - Iva. (* Obbligatoria)
        Codes(50) = String.Empty

        '51 - Livello. (* Obbligatoria)
        Codes(51) = String.Empty

        '52 - Dominio. (* Obbligatoria)
        Codes(52) = String.Empty

        _sw.WriteLine(String.Join(";", Codes))
    End Sub
    ''' <summary>
    ''' Same line as ScriviVarArt except field 4 carries the trimmed article code and field 14
    ''' carries CodRepartoCassa. Execute uses it when _CodPersonalizzazione is 1.
    ''' </summary>
    Private Sub ScriviVarArtPers1(ByRef drArt As DataRow, ByRef drArtCodCassa As DataRow)
        Dim iTipoCassa As Base.Enumerati.ArtCodiceCassa_Tipo

        Dim iNumPezzi As Integer
        Dim dScontoVal As Decimal
        Dim dScontoPerc As Decimal
        Dim dPrezzo As Decimal
        Dim CodiceCassa As String
        Dim CodiceArt As String
        Dim strCodBilancia As String
        Dim Prezzo As Decimal
        Dim PrezzoAlKg As Decimal
        Dim CoeffConv As Decimal
        Dim Quant As Decimal


        If drArtCodCassa IsNot Nothing Then
            iTipoCassa = CShort(drArtCodCassa("CodTipo"))
        Else
            iTipoCassa = Base.Enumerati.ArtCodiceCassa_Tipo.Non_definito
        End If

        iNumPezzi = If(drArtCodCassa Is Nothing, 1, CInt(drArtCodCassa("NumPezzi")))
        dScontoVal = If(drArtCodCassa Is Nothing, 0, CDec(drArtCodCassa("ScontoVal")))
        dScontoPerc = If(drArtCodCassa Is Nothing, 0, CDec(drArtCodCassa("ScontoPerc")))
        dPrezzo = If(drArtCodCassa Is Nothing, 0, CDec(drArtCodCassa("Prezzo")))


        ' Same defaults as ScriviVarArt. A missing cash code row always yields the plain article
        ' code, so the composite format is not reached with Nothing.
        If iNumPezzi.Equals(1) AndAlso dScontoVal.Equals(0) AndAlso dScontoPerc.Equals(0) AndAlso dPrezzo.Equals(0) Then
            CodiceArt = drArt("Codice").ToString.Trim
        Else
            CodiceArt = String.Format("{0}_{1}", drArt("Codice").ToString.Trim(), drArtCodCassa("Codice").ToString.Trim())
        End If

        Prezzo = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)

        'Calcolo il prezzo della confezione in quanto le quantità si trovano sull'etichetta come prezzo/Kg
        PrezzoAlKg = GetPrezzoVendita(drArt.GetChildRows("Articoli_PrezziVendita"), dPrezzo, dScontoVal, dScontoPerc, iNumPezzi, 0, 1)
        CoeffConv = CDec(drArt("CoefConvUnitaMisuraConfRef"))
        Quant = CDec(drArt("QtaConf"))

        ' Se coeff != 1 vuol dire che la qta conf è espressa in un ambito diverso da quello del campo di riferimento (Kg/Lt)
        ' quindi vuol dire che il prezzo di vendita che impostiamo in cassa dovrà essere quello della confezione

        If CoeffConv = 1 Then
            'Nel caso di articolo misurato a peso, l'etichetta viene stampata sulla base del prezzo al kg.
        Else
            'Calcolo del prezzo al kg
            PrezzoAlKg = Math.Round(PrezzoAlKg / (Quant * CoeffConv), 2, MidpointRounding.AwayFromZero)
        End If

        If drArtCodCassa Is Nothing Then
            CodiceCassa = String.Format("ART-{0}", CodiceArt)
        Else
            Select Case iTipoCassa
                Case Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_Bil_preval_tipo_7_json, Base.Enumerati.ArtCodiceCassa_Tipo.Monouso_bil_prezzot_tipo_11_json
                    ' Cassa bilanciasa
                    CodiceCassa = drArtCodCassa("Codice").ToString.Trim().PadRight(13, "0"c)

                Case Else
                    ' Cassa non bilancia
                    CodiceCassa = drArtCodCassa("Codice").ToString.Trim()
            End Select

        End If

        Dim infoBilancia As ExportEtichetteElettronicheBase.InfoCodBilancia = GetInfoCodBilancia(drArt, drArtCodCassa)

        strCodBilancia = CodiceCassa

        Dim Codes() As String = New String(52) {}

        '0 - Codice Esterno dell’articolo (* obbligatorio)
        'Campo numerico di 13 cifre univoco che consente il riconoscimento dell’articolo. (normalmente il codice EAN).
        'Nel caso in cui il codice contenga meno di 13 cifre il tracciato dovrà essere completato con 0.
        Codes(0) = CodiceArt

        '1 - Codice Interno dell’articolo(* obbligatorio)
        'Campo numerico di 13 cifre che definisce articoli nei dispositivi periferici di Profimax.
        Codes(1) = strCodBilancia

        '2 - Tipo di promozione(* obbligatorio)
        'Campo numerico che definisce le grandezze di misura.Quando il tipo offerta è 0 il campo deve obbligatoriamente essere impostato a vuoto.
        Codes(2) = String.Empty

        '3 - Descrizione(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il nome dell’articolo e le indicazioni su
        'specifiche promozioni attive.
        Codes(3) = PulisciTesto(drArt("Descrizione").ToString)

        '4 - Codice Alfanumerico(* obbligatorio)
        'Campo aggiuntivo alfanumerico di 20 caratteri che consente l’inserimento di un ulteriore
        'codice articolo rispetto a quelli numerici inseriti nel codice articolo esterno e interno
        Codes(4) = drArt("Codice").ToString.Trim

        '5 - Codice lotto(* obbligatorio)
        'Campo alfanumerico di 40 caratteri che specifica il numero identificativo lotto.
        Codes(5) = String.Empty

        '6 - Articolo usura(* obbligatorio)
        'Indicazione alfanumerica del tipo di articolo coinvolto nella variazione.
        Codes(6) = String.Empty

        '7 - Ultimo livello gerarchia anagrafica in cui è incluso (* obbligatorio)
        Codes(7) = String.Empty

        '8 - Data ultimo acquisto articolo(* obbligatorio)
        Codes(8) = String.Empty

        '9 - Unità di misura del prezzo a peso(* obbligatorio)
        '
        Codes(9) = drArt("UnitaMisuraConfRef").ToString

        '10 - Quantità di riferimento per il prezzo visualizzato nell’etichetta(* obbligatorio)
        'Campo numerico che specifica quale sia la quantità di riferimento per il prezzo visualizzato
        'nell’etichetta prodotto.
        'Es.Quantitàdiriferimento 1kg Prezzo € 2,99 equivale a 1 kilogrammo costa € 2,99
        'Per un’articolo venduto a peso la riga di codice dovrà riportare il riferimento in Kg
        '(c.so “1” = “1 kg”) per un’articolo venduto a Pezzo il riferimento è espresso in Euro
        '(c.so “1” = “1 €”)
        Codes(10) = (Quant * CoeffConv).ToString("#,##0.###", _CultureInfo)

        '11 - Unità di misura decimale (* obbligatorio)
        Codes(11) = String.Empty

        '12 - Descrizione basso livello anagrafico(* obbligatorio)
        Codes(12) = String.Empty

        '13 - Reparto (* Obbligatorio)
        Codes(13) = PulisciTesto(drArt("DescrRepartoCassa").ToString)

        '14 - Colore(* obbligatorio)
        'Campo dedicato all’indicazione del colore in cui verrà stampata l’etichetta.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato come vuoto.
        '(* obbligatorio)
        Codes(14) = drArt("CodRepartoCassa").ToString

        '15 - Codice Lingua(* obbligatorio)
        'Campo riservato all’inserimento del codice Lingua che verrà utilizzato per l’etichetta prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        '(* obbligatorio)
        Codes(15) = String.Empty

        '16 - Data inserimento prodotto(* obbligatorio)
        Codes(16) = Now.Date.ToString("dd-MM-yyyy")

        '17 - Data inizio offerta(* obbligatorio)
        Codes(17) = String.Empty

        '18 - Data fine offerta(* obbligatorio)
        Codes(18) = String.Empty

        '19 - Formato immagine(* obbligatorio)
        'Campo riservato all’inserimento del codice del formato immagine che verrà utilizzata per
        'l’etichetta prodotto e per le varie indicazioni sullo stato promozionale del prodotto.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(19) = String.Empty

        '20 - Formato indicatore prezzo al kg.(* obbligatorio)
        'Campo riservato all’inserimento del formato indicatore del prezzo al Kg.
        'Nel caso in cui non sia richiesta nessuna indicazione specifica il campo deve essere impostato
        'come vuoto.
        Codes(20) = String.Empty

        ' FORMATO ETICHETTA
        ' ---------------------------------
        '21 - Tipo formato etichetta(* obbligatorio)
        '1 Standard con prezzo vendita e prezzo al Kg
        '2 Standard con prezzo vendita e prezzo al Kg compreso di sconto
        '3 Standard con prezzo vendita, sconto applicato e prezzo al Kg finale
        '4 Standard con prezzo vendita compreso di sconto e indicazione
        'della confezione
        '5 Articolo fresco
        '6 Standard con prezzo vendita , prezzo al Kg normale e
        'compreso di sconto
        '7 Standard con prezzo vendita, prezzo al Kg normale e
        'compreso di sconto con percentuale di sconto
        '8 Standard con indicazione della soglia e prezzi al pezzo e Kg
        '9 Standard Promozione “Prendi X paghi Y”

        'Campo riservato all’inserimento del formato etichetta che verrà utilizzato per il modello
        'dell’etichetta prodotto.
        '(rispettare l’impaginazione definita nel documento “GlobalFuturaAllegato1_IT.pdf”)
        Codes(21) = String.Empty

        '22 - Prezzo(* obbligatorio)
        '“Invia “23” se non obbligatorio”
        Codes(22) = Prezzo.ToString("#,##0.00", _CultureInfo)

        '23 - Prezzo al Kg. (* obbligatorio)
        '“Invia “24” se non obbligatorio”
        Codes(23) = PrezzoAlKg.ToString("#,##0.00", _CultureInfo)

        '24 - Prezzo pieno(* obbligatorio)
        '“Invia “25” se non obbligatorio”
        Codes(24) = String.Empty

        '25 - Prezzo pieno al Kg.(* obbligatorio)
        '“Invia “26” se non obbligatorio”
        Codes(25) = String.Empty

        '26 - Prezzo Sottoscorta.(* obbligatorio)
        '“Invia “27” se non obbligatorio”
        Codes(26) = String.Empty

        '27 - Prezzo Sottoscorta al Kg.(* obbligatorio)
        '“Invia “28” se non obbligatorio”
        Codes(27) = String.Empty

        '28 - Variazione prezzo (Ultimo prezzo in ordine temporale tra Promo, Soglia, Sottoscorta).(* obbligatorio)
        Codes(28) = String.Empty

        '29 - Prezzo soglia.(* obbligatorio)
        '“Invia “30” se non obbligatorio”
        Codes(29) = String.Empty

        '30 - Prezzo soglia al Kg.(* obbligatorio)
        '“Invia “31” se non obbligatorio”
        Codes(30) = String.Empty

        '31 - Data inizio prezzo sottoscorta.(* obbligatorio)
        '“Invia “32” se non obbligatorio”
        Codes(31) = String.Empty

        '32 - Data inizio data soglia.(* obbligatorio)
        '“Invia “33” se non obbligatorio”
        Codes(32) = String.Empty

        '33 - Quantità di riferimento
        'Campo numerico che specifica il numero di confezioni articolo nella singola promozione
        Codes(33) = "0"

        '34 - Indicazione di promozione N x M
        '“Invia “34” se non obbligatorio”
        Codes(34) = String.Empty

        '35 - Indicazione della confezione (* obbligatorio)
        Codes(35) = String.Format("{0} {1}", drArt("UnitaMisuraConf"), CDec(drArt("QtaConf")).ToString("#,##0.###", _CultureInfo))

        '36 - Indicazione percentuale promozionale sul prodotto (* obbligatorio)
        '“Invia “37” se non obbligatorio”
        Codes(36) = String.Empty

        '37 - Indicazione soglia sulla confezione.(* obbligatorio)
        '“Invia “38” se non obbligatorio”
        Codes(37) = String.Empty

        '38 - Origine. (* Obbligatorio)
        '“Invia “39” se non obbligatorio”
        Codes(38) = infoBilancia.Origine

        '39 - Categoria. (* Obbligatorio)
        '“Invia “40” se non obbligatorio”
        Codes(39) = infoBilancia.Categoria

        '40 - Calibro. (* Obbligatorio)
        '“Invia “41” se non obbligatorio”
        Codes(40) = infoBilancia.Calibro

        '41 - Codice Tasto. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(41) = infoBilancia.CodTasto

        '42 - Codice carta. (* Obbligatorio)
        '“Invia “42” se non obbligatorio”
        Codes(42) = String.Empty

        '43 - Codice bilancia. (* Obbligatorio)
        '“Invia “43” se non obbligatorio”
        Codes(43) = infoBilancia.CodBilancia

        '44 - Settore (* Obbligatorio)
        Codes(44) = String.Empty

        '45 - Famiglia (* Obbligatorio)
        Codes(45) = String.Empty

        '46 - Template (* Obbligatorio)
        Codes(46) = infoBilancia.CodTipoLayoutEtichettaBil

        '47 - BestBefore (* Obbligatorio)
        Codes(47) = String.Empty

        '48 - Comparto. (* Obbligatoria)
        Codes(48) = String.Empty

        '49 - %Produzione locale. (* Obbligatoria)
        Codes(49) = String.Empty

        '50 - Iva. (* Obbligatoria)
        Codes(50) = String.Empty

        '51 - Livello. (* Obbligatoria)
        Codes(51) = String.Empty

        '52 - Dominio. (* Obbligatoria)
        Codes(52) = String.Empty

        _sw.WriteLine(String.Join(";", Codes))
    End Sub

    ''' <summary>
    ''' Entry point. It writes every offer line first and every article-variation line after, into a
    ''' temporary file. The file is then moved under the application folder, or deleted if nothing
    ''' was written.
    ''' </summary>
    Public Overrides Sub ApplicaVarArticolo()

        ' Lines go to a temporary file first. The destination only ever receives a complete file,
        ' or none.
        Dim strFilePath As String = FileIO.FileSystem.GetTempFileName()

        ' UTF-8 Senza BOM
        _sw = New StreamWriter(strFilePath, False, New System.Text.UTF8Encoding(False))
        Try

        ' A new collection on each call, so IDs from an earlier Execute do not carry over.
        IDArtVarOff = New Collection(Of Integer)

        Dim arrStati As String() = {OffertaTestata_Stato.Aperto.ToString("D"), OffertaTestata_Stato.Attiva.ToString("D"), OffertaTestata_Stato.Sospesa.ToString("D")}
        ' DataTable.Select filter built from the numeric values of Aperto, Attiva and Sospesa,
        ' giving "CodStato IN (a, b, c)". Headers in any other state are never read.
        Dim strFilterOff As String = "CodStato" & " IN (" & String.Join(", ", arrStati) & ")"

        Dim blnExistVarOff As Boolean


        Dim intIDArt As Integer

        WriteLog(LevelType.Info, LoggerType.Database, "Inizio scrittura flusso offerte.", Nothing, Nothing)
        Dim drTest As DataRow
        ' Offers must run before the variation pass. ScriviOfferta fills IDArtVarOff, and the
        ' variation pass reads it to leave out cash codes already written with an offer.
        For Each drTest In _dsOfferte.Tables("OffertaTestata").Select(strFilterOff)
            WriteLog(LevelType.Info, LoggerType.Database, "Inizio scrittura Offerte ID " & drTest("IDOffertaTestata").ToString, Nothing, Nothing)
            ScriviOfferta(drTest)
            WriteLog(LevelType.Info, LoggerType.Database, "Fine scrittura Offerte ID " & drTest("IDOffertaTestata").ToString, Nothing, Nothing)
        Next

        WriteLog(LevelType.Info, LoggerType.Database, "Fine scrittura flusso offerte.", Nothing, Nothing)

        ' Variation pass. Only articles whose label layout is in arrTipiLayout are considered, the
        ' same filter the offer pass uses.
        For Each drArt As DataRow In _dsVariazioniArt.Tables("Articolo").Rows

            If Array.IndexOf(arrTipiLayout, CShort(drArt("CodTipoLayoutEtichettaStandard")).ToString) <> -1 Then

                intIDArt = CInt(drArt("IDArt"))

                ' True when the article was already written by an offer, or met earlier in this
                ' loop.
                blnExistVarOff = (IDArtVarOff.IndexOf(intIDArt) <> -1)

                Dim blnSelected As Boolean = CBool(drArt("Selection"))


                ' The ID is added before the Selection check. A second row with the same IDArt
                ' therefore finds it present, and its cash codes are not written, even when the
                ' first row was not selected.
                If Not blnExistVarOff Then
                    IDArtVarOff.Add(intIDArt)
                End If
                If blnSelected Then

                    Dim CassaChilds() As DataRow = drArt.GetChildRows("Articoli_CodiciCassa")

                    ' Se l'articolo ha codici cassa specifici
                    ' NON scrivo i codici articolo che compaiono nell'insieme delle offerte
                    If CassaChilds.Length > 0 Then

                        For Each drArtCodCassa As DataRow In CassaChilds
                            ' Each cash code of an article already seen is skipped. The whole
                            ' article is either written here or not at all.
                            If Not blnExistVarOff Then

                                ' _CodPersonalizzazione is the backing field Visual Basic creates
                                ' for the auto-implemented CodPersonalizzazione. Value 1 selects
                                ' the layout with the article code and the department code filled
                                ' in; any other value selects the standard layout.
                                Select Case _CodPersonalizzazione
                                    Case 1
                                        ScriviVarArtPers1(drArt, drArtCodCassa)
                                    Case Else
                                        ScriviVarArt(drArt, drArtCodCassa)
                                End Select

                            End If
                        Next
                    Else

                        ' With no cash codes the article is written whether or not it was already
                        ' in an offer. blnExistVarOff is not checked on this branch, and the line
                        ' carries an "ART-" internal code.
                        Select Case _CodPersonalizzazione
                            Case 1
                                ScriviVarArtPers1(drArt, Nothing)
                            Case Else
                                ScriviVarArt(drArt, Nothing)
                        End Select

                    End If
                End If
            End If

        Next

        Catch
            _sw.Dispose()
            _sw = Nothing
            FileIO.FileSystem.DeleteFile(strFilePath)
            Throw
        End Try

        ' The writer is disposed before the size check and the move. This flushes buffered lines
        ' to disk and releases the file handle, which the move needs.
        _sw.Dispose()
        _sw = Nothing

        ' File name stamped to the second, for example Import_20240131143005.txt. Overwrite is on
        ' in MoveFile, so a second run within the same second replaces the first file.
        Dim strDestFilePath As String = Path.Combine(Path.Combine(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Agg"), "Etichette"), String.Format("Import_{0:yyyyMMddHHmmss}.txt", Now))

        ' A zero-length file means no offer or variation line was written. It is deleted, so no
        ' empty import is left for the labels.
        If FileIO.FileSystem.GetFileInfo(strFilePath).Length > 0 Then
            FileIO.FileSystem.MoveFile(strFilePath, strDestFilePath, True)
        Else
            FileIO.FileSystem.DeleteFile(strFilePath)
        End If

    End Sub

    Public Sub New(ByVal VariazioniArt As DataSet, ByVal Offerte As DataSet, ByVal IDPV As Integer, ByVal IDClusterPrezzi As Integer)
        MyBase.New(VariazioniArt, Offerte, IDPV, IDClusterPrezzi)
    End Sub
End Class
