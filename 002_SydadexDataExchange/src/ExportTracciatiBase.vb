Imports System.Data.Common
Imports Sydadex.Anag.Articoli.ArtStoricoLotti
Imports Sydadex.Base

''' <summary>
''' Each Friend function turns one entity into one text record. The first field is a two-digit
''' record code, and the rest sit at positions given by the array index, joined with "|". A
''' field's meaning comes only from its position, so adding, removing or reordering an element
''' shifts every field after it.
''' </summary>
Public MustInherit Class ExportTracciatiBase

#Region "Movimenti in Entrata/Uscita per Ricevimento/Produzione e Consegna/Vendita Lotti Articoli"

    ''' <summary>
    ''' Record 80, 28 fields. Fields 1 to 15 describe the lot and the document that loaded it,
    ''' and they come from Lotto. Fields 16 to 27 describe the document that unloads it, and
    ''' they come from the parameters. All dates are yyyyMMdd.
    ''' </summary>
    Friend Function GetRecordLottoArticolo(Lotto As Lotto,
                                      DocRif_TipoDocRif As Enumerati.ArtStoricoLotti_TipoDoc, DocRif_DocCodPV As String, DocRif_DocCodPV2 As String,
                                      DocRif_CodClienteFatt As String, DocRif_DocCodForn As String, DocRif_CodTipo As String,
                                      DocRif_DocCodRepartoProd As String, DocRif_DocCodMagazzinoProd As String, DocRif_DocCodOperatoreProd As String,
                                      DocRif_Data As Date, DocRif_Numero As String, DocRif_NumRiga As Integer) As String

        ' arr(27) holds 28 elements, indices 0 to 27, so the record has 28 fields and 27
        ' pipes.
        Dim arr(27) As String
        arr(0) = "80"                                                           'CODICE RECORD
        arr(1) = Lotto.CodArt                                                   'CODICE ARTICOLO
        arr(2) = Lotto.CodTipo.ToString("D")                                    'CODICE TIPO ARTICOLO (xCONSEGNA: 0=ARTICOLI DI VENDITA, 1=kIT)
        arr(3) = Lotto.Codice.ToString                                          'CODICE LOTTO ARTICOLO
        arr(4) = Lotto.Data.ToString("yyyyMMdd")                                'DATA PRODUZIONE LOTTO ARTICOLO
        arr(5) = Lotto.DataScadenza.ToString("yyyyMMdd")                        'DATA SCADENZA LOTTO ARTICOLO
        arr(6) = Lotto.CodTipoDoc.ToString("D")                                 'CODICE TIPO DOCUMENTO INSERIMENTO LOTTO (xCONSEGNA: SEMPRE 2=PRODUZIONE)
        arr(7) = Lotto.DocCodPV                                                 'CODICE PUNTO VENDITA ENTE ROOT DOCUMENTO INSERIMENTO LOTTO (xCONSEGNA: PUNTO VENDITA RETE VENDITA)
        arr(8) = Lotto.DocCodPV2                                                'CODICE PUNTO VENDITA DOCUMENTO INSERIMENTO LOTTO
        arr(9) = Lotto.DocCodForn                                               'CODICE FORNITORE DOCUMENTO INSERIMENTO LOTTO (xCONSEGNA: VUOTO)
        arr(10) = Lotto.DocCodTipoDocAcq.ToString("D")                          'CODICE TIPO DOCUMENTO ACQUISTO INSERIMENTO LOTTO (xCONSEGNA: VUOTO)
        arr(11) = Lotto.DocCodRepartoProd                                       'CODICE REPARTO PRODUZIONE DOCUMENTO INSERIMENTO LOTTO (xCONSEGNA: VUOTO)
        arr(12) = Lotto.DocCodMagazzinoProd                                     'CODICE MAGAZZINO INTERNO ZONA PRODUZIONE DOCUMENTO INSERIMENTO LOTTO (xCONSEGNA: VUOTO)
        arr(13) = Lotto.DocCodOperatoreProd                                     'CODICE OPERATORE PRODUZIONE DOCUMENTO INSERIMENTO LOTTO (xCONSEGNA: VUOTO)
        arr(14) = Lotto.DocData.ToString("yyyyMMdd")                            'DATA DOCUMENTO INSERIMENTO LOTTO
        arr(15) = Lotto.DocNumero                                               'NUMERO DOCUMENTO INSERIMENTO LOTTO
        arr(16) = DocRif_TipoDocRif.ToString("D")                               'CODICE TIPO DOCUMENTO RIFERIMENTO SCARICO LOTTO
        arr(17) = DocRif_DocCodPV                                               'CODICE PUNTO VENDITA ENTE ROOT DOCUMENTO RIFERIMENTO SCARICO LOTTO
        arr(18) = DocRif_DocCodPV2                                              'CODICE PUNTO VENDITA DOCUMENTO RIFERIMENTO SCARICO LOTTO
        arr(19) = DocRif_CodClienteFatt                                         'CODICE CLIENTE FATTURAZIONE DOCUMENTO RIFERIMENTO SCARICO LOTTO (xCONSEGNA: VUOTO)
        arr(20) = DocRif_DocCodForn                                             'CODICE FORNITORE DOCUMENTO RIFERIMENTO SCARICO LOTTO (xCONSEGNA: VUOTO)
        arr(21) = DocRif_CodTipo                                                'CODICE TIPO DOCUMENTO ACQUISTO SCARICO LOTTO (xCONSEGNA: VUOTO)
        arr(22) = DocRif_DocCodRepartoProd                                      'CODICE REPARTO PRODUZIONE DOCUMENTO SCARICO LOTTO
        arr(23) = DocRif_DocCodMagazzinoProd                                    'CODICE MAGAZZINO INTERNO ZONA PRODUZIONE DOCUMENTO SCARICO LOTTO
        arr(24) = DocRif_DocCodOperatoreProd                                    'CODICE OPERATORE PRODUZIONE DOCUMENTO SCARICO LOTTO
        arr(25) = DocRif_Data.ToString("yyyyMMdd")                              'DATA DOCUMENTO SCARICO LOTTO
        ' DocRif_Numero is already a String. ToString throws if it is Nothing, so callers must
        ' pass at least an empty string.
        arr(26) = DocRif_Numero.ToString                                        'NUMERO DOCUMENTO SCARICO LOTTO
        arr(27) = DocRif_NumRiga.ToString                                       'NUMERO RIGA SCARICO LOTTO

        ' Lotto and parameter values are joined as they are. A pipe inside one of them would
        ' shift every later field by one.
        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

#End Region

#Region "Movimenti di Vendita"

    ''' <summary>
    ''' Restituisce il record con i dati dello scontrino
    ''' </summary>
    Friend Function GetRecordScontrino(Scontrino As Doc.Scontrini.Scontrino) As String
        ' Record 91, 15 fields. Timestamps use the 24-hour yyyyMMddHHmmss format.
        Dim arr(14) As String
        arr(0) = "91"                                               'CODICE RECORD
        arr(1) = Scontrino.CodTipo.ToString("D")                    'CODICE TIPO SCONTRINO
        arr(2) = Scontrino.CodStato.ToString("D")                   'CODICE STATO SCONTRINO
        arr(3) = Scontrino.CodPV.ToString                           'CODICE PUNTO VENDITA
        arr(4) = Scontrino.CodRegCassa.ToString                     'CODICE REGISTRATORE
        arr(5) = Scontrino.CodOperatoreRegCassa.ToString            'CODICE OPERATORE 
        arr(6) = Scontrino.CodTessera                               'CODICE TESSERA
        arr(7) = Scontrino.CodClienteFatt                           'CODICE CLIENTE FATTURAZIONE
        arr(8) = Scontrino.Inizio.ToString("yyyyMMddHHmmss")        'DATAORA INIZIO TRANSAZIONE SCONTRINO
        arr(9) = Scontrino.Fine.ToString("yyyyMMddHHmmss")          'DATAORA FINE TRANSAZIONE SCONTRINO
        arr(10) = Scontrino.NumTransazione.ToString                 'NUMERO TRANSAZIONE SCONTRINO
        arr(11) = Scontrino.NumFiscale.ToString                     'NUMERO FISCALE SCONTRINO
        ' Amounts become integer cents by truncation toward zero. 12.999 becomes 1299, and
        ' -12.999 becomes -1299.
        arr(12) = Decimal.Truncate(Scontrino.Totale * 100).ToString 'TOTALE SCONTRINO
        arr(13) = Decimal.Truncate(Scontrino.Resto * 100).ToString  'RESTO SCONTRINO
        arr(14) = Scontrino.NumPezzi.ToString                       'NUMERO PEZZI SCONTRINO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 92, 17 fields, built from a DataRow. Every named column must exist, or the
    ''' indexer throws ArgumentException. Columns read through CDec or CType must not be DBNull.
    ''' </summary>
    Friend Function GetRecordScontrinoDettaglio(ScontrinoDettaglio As DataRow) As String
        Dim CodDocElenco As String
        ' CodTipo is compared as text against the enum's numeric form ("D" format), so the
        ' column must hold exactly that digit string. Tender rows take their code from
        ' CodTender, every other row from Codice.
        If ScontrinoDettaglio("CodTipo").ToString.Equals(Enumerati.ScontrinoDettaglio_Tipo.Tender.ToString("D")) Then
            CodDocElenco = ScontrinoDettaglio("CodTender").ToString.Trim
        Else
            CodDocElenco = ScontrinoDettaglio("Codice").ToString.Trim
        End If

        Dim arr(16) As String
        arr(0) = "92"                                                               'CODICE RECORD 
        arr(1) = ScontrinoDettaglio("NumRiga").ToString                             'NUMERO RIGA VENDITA
        arr(2) = ScontrinoDettaglio("CodTipo").ToString                             'CODICE TIPO RIGA  
        arr(3) = ScontrinoDettaglio("CodStato").ToString                            'CODICE STATO
        arr(4) = CodDocElenco                                                       'CODICE DOCUMENTO ELENCO (ARTICOLO O TENDER)
        ' The pipe is replaced before trimming, so a trailing pipe turns into a space and is
        ' then trimmed away.
        arr(5) = ScontrinoDettaglio("Descrizione").ToString.Replace("|", Space(1)).Trim   'DESCRIZIONE RIGA
        ' The amount carries four implied decimals. 1.2345 becomes 12345, and so does 1.23456,
        ' because digits past the fourth are dropped, not rounded.
        arr(6) = Decimal.Truncate(CDec(ScontrinoDettaglio("Importo")) * 10000).ToString        'IMPORTO
        ' The rate has two implied decimals: 22 becomes 2200.
        arr(7) = Decimal.Truncate(CDec(ScontrinoDettaglio("AliquotaIVA")) * 100).ToString      'CODICE ALIQUOTA IVA LEGATA AL DOCUMENTO ELENCO
        ' CType to Integer rounds to the nearest value, with ties going to even, instead of
        ' truncating like the amounts do. So 2.5 becomes 2 and 3.5 becomes 4. A DBNull column
        ' throws InvalidCastException.
        arr(8) = CType(ScontrinoDettaglio("Quantita"), Integer).ToString            'QUANTITÀ VENDITA
        arr(9) = Decimal.Truncate(CDec(ScontrinoDettaglio("Peso")) * 1000).ToString            'PESO VENDITO O RECUPERATO TRAMITE ETICHETTA IN VENDITA BANCO
        arr(10) = CType(ScontrinoDettaglio("CodRepartoCassa"), Integer).ToString    'CODICE REPARTO LEGATO AL DOCUMENTO ELENCO
        arr(11) = ScontrinoDettaglio("CodTipoInput").ToString                       'CODICE TIPO INPUT CODICE
        arr(12) = ScontrinoDettaglio("CodTipoPrezzo").ToString                      'CODICE TIPO PREZZO UTILIZZATO
        arr(13) = ScontrinoDettaglio("CodTipoOfferta").ToString                     'CODICE TIPO OFFERTA APPLICATA
        ' Left empty so the loyalty points and collection code stay at positions 15 and 16.
        arr(14) = String.Empty
        arr(15) = CType(ScontrinoDettaglio("Punti"), Integer).ToString              'NUMERO PUNTI FEDELTA’ LEGATI ALLA RIGA SCONTRINO
        arr(16) = ScontrinoDettaglio("CodRaccoltaFidelity").ToString.Trim                'CODICE RACCOLTA FEDELTA’ TRAMITE LA QUALE SONO STATI ACQUISITI I PUNTI FEDELTA’ SULLA RIGA SCONTRINO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 83, one per till fiscal closure, 14 fields. Amounts are in cents, truncated.
    ''' </summary>
    Friend Function GetRecordChiusuraSerale(ChiusuraSerale As DataRow) As String
        Dim arr(13) As String
        arr(0) = "83"
        arr(1) = ChiusuraSerale("CodPV").ToString                                       'CODICE PUNTO VENDITA
        arr(2) = ChiusuraSerale("CodRegCassa").ToString                                 'CODICE REGISTRATORE
        arr(3) = CType(ChiusuraSerale("NumChiusura"), Integer).ToString                 'NUMERO CHIUSURA FISCALE DEL DRIVER DI SCARICO
        arr(4) = CDate(ChiusuraSerale("Data")).ToString("yyyyMMddHHmmss")               'DATA ORA CHIUSURA FISCALE DEL DRIVER DI SCARICO
        arr(5) = Decimal.Truncate(CDec(ChiusuraSerale("Corrispettivo")) * 100).ToString      'IMPORTO CORRISPETTIVO DEL DRIVER DI SCARICO, SCONTRINI NETTI + SENZA SCONTRINO
        arr(6) = Decimal.Truncate(CDec(ChiusuraSerale("Progressivo")) * 100).ToString        'IMPORTO PROGRESSIVO DEL DRIVER DI SCARICO, SCONTRINI LORDI + SENZA SCONTRINO
        arr(7) = Decimal.Truncate(CDec(ChiusuraSerale("ValAnnulli")) * 100).ToString         'IMPORTO ANNULLI
        arr(8) = Decimal.Truncate(CDec(ChiusuraSerale("ValResi")) * 100).ToString            'IMPORTO RESI
        arr(9) = Decimal.Truncate(CDec(ChiusuraSerale("ValSconti")) * 100).ToString          'IMPORTO SCONTI SUL TOTALE
        ' Short conversion: a count above 32767 throws OverflowException, and DBNull throws
        ' InvalidCastException.
        arr(10) = CType(ChiusuraSerale("NumTransAbortite"), Short).ToString             'NUMERO TRANSAZIONI ABORTITE
        arr(11) = Decimal.Truncate(CDec(ChiusuraSerale("ValTransAbortite")) * 100).ToString  'IMPORTO TRANSAZIONI ABORTITE
        arr(12) = ChiusuraSerale("CodStatoTrasm").ToString                              'CODICE STATO TRASMISSIONE
        ' CType to Long throws InvalidCastException on DBNull, so every closure row needs an
        ' IDTrasm value.
        arr(13) = CType(ChiusuraSerale("IDTrasm"), Long).ToString                       'CODICE IDENTIFICAVTIVO DELLA RESTITUZIONE TRANSACTION DEL DRIVER

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 84, one per VAT rate of a closure, 9 fields. Fields 1 to 4 use the same columns
    ''' and formats as record 83.
    ''' </summary>
    Friend Function GetRecordRiepilogoIVACasse(RiepilogoIVA As DataRow) As String
        Dim arr(8) As String
        arr(0) = "84"
        arr(1) = RiepilogoIVA("CodPV").ToString                                         'CODICE PUNTO VENDITA
        arr(2) = RiepilogoIVA("CodRegCassa").ToString                                   'CODICE REGISTRATORE
        arr(3) = CType(RiepilogoIVA("NumChiusura"), Integer).ToString                   'NUMERO CHIUSURA FISCALE DEL DRIVER DI SCARICO
        arr(4) = CDate(RiepilogoIVA("Data")).ToString("yyyyMMddHHmmss")                 'DATA ORA CHIUSURA FISCALE DEL DRIVER DI SCARICO
        ' The rate has two implied decimals: 22 becomes 2200.
        arr(5) = Decimal.Truncate(CDec(RiepilogoIVA("Aliquota")) * 100).ToString             'ALIQUOTA IVA DEL DRIVER DI SCARICO
        arr(6) = Decimal.Truncate(CDec(RiepilogoIVA("Imponibile")) * 100).ToString           'IMPONIBILE ALIQUOTA IVA DEL DRIVER DI SCARICO
        arr(7) = Decimal.Truncate(CDec(RiepilogoIVA("Imposta")) * 100).ToString              'IMPOSTA ALIQUOTA IVA DEL DRIVER DI SCARICO
        arr(8) = Decimal.Truncate(CDec(RiepilogoIVA("Totale")) * 100).ToString               'TOTALE ALIQUOTA IVA DEL DRIVER DI SCARICO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

#End Region

#Region "Documenti di Acquisto"

    ''' <summary>
    ''' Record 93, 21 fields. Amounts and percentages are in hundredths, truncated.
    ''' </summary>
    Friend Function GetRecordDocAcqTestata(DocAcqTestata As Doc.DocAcqTestate.DocAcqTestata) As String
        Dim arr(20) As String
        arr(0) = "93"                                                           'CODICE RECORD 
        arr(1) = DocAcqTestata.CodPV                                            'CODICE PUNTO VENDITA 
        arr(2) = DocAcqTestata.CodForn                                          'CODICE FORNITORE 
        arr(3) = DocAcqTestata.CodFornCeDi                                      'CODICE FORNITORE CE.DI.
        arr(4) = DocAcqTestata.CodTipo.ToString("D")                            'CODICE TIPO 
        arr(5) = DocAcqTestata.Numero                                           'NUMERO 
        arr(6) = DocAcqTestata.Data.ToString("yyyyMMdd")                        'DATA 
        arr(7) = DocAcqTestata.DataMov.ToString("yyyyMMdd")                     'DATA MOVIMENTAZIONE
        ' Positions 8 and 9 are kept as empty fields so taxable and tax stay at 10 and 11.
        arr(8) = String.Empty
        arr(9) = String.Empty
        arr(10) = Math.Truncate(DocAcqTestata.Imponibile * 100).ToString        'IMPONIBILE DOCUMENTO
        arr(11) = Math.Truncate(DocAcqTestata.Imposta * 100).ToString           'IMPOSTA DOCUMENTO
        ' IIf returns Object, which is why ToString follows. Both branches are constants.
        arr(12) = IIf(DocAcqTestata.IsDocRif, "1", "0").ToString                'DOCUMENTO DA CAMBIARE
        arr(13) = Math.Truncate(DocAcqTestata.SubTotCostoAggPerc * 100).ToString        'PERCENTUALE PER SUBTOT. COSTO AGGIUNTIVO DOCUMENTO
        arr(14) = Math.Truncate(DocAcqTestata.SubTotCostoAggVal * 100).ToString         'VALORE PER SUBTOT. COSTO AGGIUNTIVO DOCUMENTO
        arr(15) = Math.Truncate(DocAcqTestata.SubTotScontoPerc * 100).ToString          'PERCENTUALE PER SUBTOT. SCONTO DOCUMENTO
        arr(16) = Math.Truncate(DocAcqTestata.SubTotScontoVal * 100).ToString           'VALORE PER SUBTOT. SCONTO DOCUMENTO
        arr(17) = Math.Truncate(DocAcqTestata.SpeseTrasportoPerc * 100).ToString        'PERCENTUALE PER SPESE DI TRASPORTO DOCUMENTO
        arr(18) = Math.Truncate(DocAcqTestata.SpeseTrasportoVal * 100).ToString         'VALORE PER SPESE DI TRASPORTO DOCUMENTO
        arr(19) = Math.Truncate(DocAcqTestata.SpeseTrasportoIVA * 100).ToString         'VALORE PER IVA DA APPLICARE A SPESE DI TRASPORTO DOCUMENTO
        ' Three-digit zero-padded field: 2 becomes "002".
        arr(20) = DocAcqTestata.DecArrotondamento.ToString("000")               'DECIMALI DI ARROTONDAMENTO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 94, 30 fields. Quantities, costs and cost or discount figures are in thousandths,
    ''' so a cost of 1.2345 becomes 1234. The VAT rate is in hundredths.
    ''' </summary>
    Friend Function GetRecordDocAcqRiga(DocAcqRiga As DataRow) As String
        Dim DocAcqRifCodTipo As String = DocAcqRiga("DocAcqRifCodTipo").ToString
        ' A reference type of "0" is written as an empty field, so 0 and a blank column export
        ' the same way.
        If DocAcqRifCodTipo.Equals("0") Then DocAcqRifCodTipo = String.Empty

        Dim DocAcqRifDataStr As String
        Dim DocAcqRifData As Date = CDate(DocAcqRiga("DocAcqRifData"))
        ' A date of 1/1/1900 means the row has no reference document, and it is written as an
        ' empty field rather than 19000101.
        If DocAcqRifData = #1/1/1900# Then
            DocAcqRifDataStr = String.Empty
        Else
            DocAcqRifDataStr = DocAcqRifData.ToString("yyyyMMdd")
        End If

        Dim arr(29) As String
        arr(0) = "94"                                                                           'CODICE RECORD
        arr(1) = DocAcqRiga("NumRiga").ToString                                                 'NUMERO RIGA
        arr(2) = DocAcqRiga("CodTipo").ToString                                                 'CODICE TIPO RIGA
        arr(3) = DocAcqRiga("CodArt").ToString                                                  'CODICE ARTICOLO
        ' This empty placeholder keeps the supplier article codes at positions 5 and 6.
        arr(4) = String.Empty
        arr(5) = DocAcqRiga("CodArtForn").ToString                                              'CODICE ARTICOLO FORNITORE
        arr(6) = DocAcqRiga("CodArtFornCeDi").ToString                                          'CODICE ARTICOLO FORNITORE CEDI
        arr(7) = DocAcqRiga("CodVendita").ToString                                              'CODICE EAN VENDITA
        arr(8) = DocAcqRiga("CodLetturaTerm").ToString                                          'CODICE EAN COLLO
        arr(9) = Math.Truncate(CDec(DocAcqRiga("QtaConf")) * 1000).ToString                     'QUANTITA DI CONFEZIONAMENTO
        ' Pipes become spaces, but the text is not trimmed, so leading and trailing spaces are
        ' kept.
        arr(10) = DocAcqRiga("Descrizione").ToString.Replace("|", Space(1))                   'DESCRIZIONE
        arr(11) = DocAcqRiga("SiglaUnitaMisura").ToString                                       'CODICE UNITA MISURA CONFEZIONAMENTO
        arr(12) = CType(DocAcqRiga("PezziCartone"), Integer).ToString                           'CODICE NUMERO PEZZI PER CARTONE
        arr(13) = Math.Truncate(CDec(DocAcqRiga("AliquotaIVA")) * 100).ToString                 'CODICE ALIQUOTA IVA
        arr(14) = Math.Truncate(CDec(DocAcqRiga("Costo")) * 1000).ToString                      'COSTO UNITARIO
        arr(15) = Math.Truncate(CDec(DocAcqRiga("CostoAggVal")) * 1000).ToString                'COSTO AGGIUNTIVO VALORE
        arr(16) = Math.Truncate(CDec(DocAcqRiga("CostoAggPerc")) * 1000).ToString               'COSTO AGGIUNTIVO PERCENTUALE
        arr(17) = Math.Truncate(CDec(DocAcqRiga("ScontoVal")) * 1000).ToString                  'SCONTO VAORE
        ' This field is not scaled. The value's own ToString is written, so a fractional
        ' percentage keeps the current culture's decimal separator, for example "12,5" under
        ' an Italian culture.
        arr(18) = DocAcqRiga("ScontoPerc").ToString                                             'SCONTO PERCENTUALE
        arr(19) = DocAcqRiga("ScontoMerce").ToString                                            'SCONTO MERCE
        arr(20) = Math.Truncate(CDec(DocAcqRiga("CostoNettoSconti")) * 1000).ToString           'COSTO NETTO DOPO SCONTI
        arr(21) = DocAcqRiga("SiglaUnitaMisuraAcq").ToString                                    'CODICE UNITA MISURA PER ACQUISTO
        arr(22) = CType(DocAcqRiga("Quantita"), Integer).ToString                               'QUANTITA’ IN PEZZI
        arr(23) = Math.Truncate(CDec(DocAcqRiga("QtaMisura")) * 1000).ToString                  'QUANTITA’ IN MISURA
        arr(24) = DocAcqRiga("CodOmaggio").ToString                                             'CODICE OMAGGIO, 1 PER ABILITARE, 0 NO 
        arr(25) = DocAcqRiga("DocAcqRifCodForn").ToString                                       'CODICE FORNITORE PER I DOCUMENTI DI RIFERIMENTO
        arr(26) = DocAcqRifCodTipo                                                              'CODICE TIPO DOCUMENTO DI RIFERIMENTO
        arr(27) = DocAcqRiga("DocAcqRifNumero").ToString                                        'NUMERO DOCUMENTO DI RIFERIMENTO
        arr(28) = DocAcqRifDataStr                                                              'DATA DOCUMENTO DI RIFERIMENTO
        arr(29) = DocAcqRiga("NumRigaRif").ToString                                            'NUMERO RIGA DOCUMENTO RIFERIMENTO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

#End Region

#Region "Documenti di Vendita"

    ''' <summary>
    ''' Record 97, 20 fields. Free-text fields have pipes turned into spaces. Codes and numbers
    ''' are written as stored.
    ''' </summary>
    Friend Function GetRecordClientiFatt(ClienteFatt As Anag.ClientiFatt.ClienteFatt) As String
        Dim arr(19) As String
        arr(0) = "97"                                                                       'CODICE RECORD
        arr(1) = ClienteFatt.Codice                                                         'CODICE CLIENTE
        arr(2) = ClienteFatt.RagioneSociale.Replace("|", Space(1)).Trim                     'RAGIONE SOCIALE/NOMINATIVO
        arr(3) = ClienteFatt.Cognome.Replace("|", Space(1)).Trim                            'COGNOME
        arr(4) = ClienteFatt.Indirizzo.Replace("|", Space(1)).Trim                          'INDIRIZZO
        arr(5) = ClienteFatt.Citta.Replace("|", Space(1)).Trim                              'CITTA’
        arr(6) = ClienteFatt.Provincia.Replace("|", Space(1))                               'PROVINCIA
        arr(7) = ClienteFatt.CAP                                                            'CAP
        arr(8) = ClienteFatt.SiglaNazione                                                   'PAESE
        arr(9) = ClienteFatt.PartitaIVA                                                     'PARTITA IVA
        arr(10) = ClienteFatt.CodiceFiscale                                                 'CODICE FISCALE
        arr(11) = ClienteFatt.Telefono                                                      'NUMERO TELEFONO
        arr(12) = ClienteFatt.IndirizzoEMail.Replace("|", Space(1)).Trim                    'E-MAIL
        arr(13) = ClienteFatt.CodPrezzo.ToString                                            'CODICE LISTINO PREZZO
        arr(14) = ClienteFatt.FatturaPA_CodTipo.ToString("D")                               'TIPOLOGIA ENTE (P.A.)
        arr(15) = ClienteFatt.FatturaPA_SiglaNazione                                        'SIGLA ISO NAZIONE (P.A.)
        arr(16) = ClienteFatt.FatturaPA_Codice                                              'CODICE IPA (P.A.)
        arr(17) = ClienteFatt.FatturaPA_IndirizzoPEC                                        'CODICE PEC (P.A.)
        arr(18) = ClienteFatt.FatturaPA_EsigibilitaIVA.ToString("D")                        'ESIGIBILITA IVA
        arr(19) = ClienteFatt.Nota.Replace("|", Space(1)).Trim                              'NOTE SUL CLIENTE

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 95, 59 fields, indices 0 to 58.
    ''' </summary>
    Friend Function GetRecordDocVendTestata(DocVendTestata As Doc.DocVendTestate.DocVendTestata) As String
        Dim arr(58) As String
        arr(0) = "95"                                                           'CODICE RECORD 
        arr(1) = DocVendTestata.CodPV                                           'CODICE PUNTO VENDITA 
        arr(2) = DocVendTestata.Cliente_PartitaIVA                              'CODICE PARTITA IVA CLIENTE
        arr(3) = DocVendTestata.Cliente_CodiceFiscale                           'CODICE FISCALE CLIENTE 
        arr(4) = DocVendTestata.FatturaPA_CodStatoTrasm.ToString("D")           'STATO DOCUMENTO RISPETTO A FATTURAZIONE PA 
        ' CR and LF are replaced one at a time, so a CRLF pair becomes two spaces. The field
        ' ends up with no line breaks and no pipes.
        arr(5) = DocVendTestata.FatturaPA_NoteTrasm.Replace(Chr(13), Space(1)).Replace(Chr(10), Space(1)).Replace("|", Space(1))
                                                                                'NOTE QUANDO DOCUMENTO GENERA DEI MESSAGGI DI ERRORE
        arr(6) = DocVendTestata.FatturaPA_ProgressivoInvio                      'PROGRESSIVO INVIO NEI DOCUMENTI INVIATI CON LIBRERIA VALIDATA 
        arr(7) = DocVendTestata.FatturaPA_ProgressivoPortale                    'PROGRESSIVO INVIO FATTURA PUBBLICA 
        arr(8) = DocVendTestata.FatturaPA_IdentificativoSDI                     'ID_SDI PER EMISSIONE FATTURELLE 
        arr(9) = DocVendTestata.Cliente_Nominativo.ToUpper.Trim                 'NOME E COGNOME O RAGIONE SOCIALE CLIENTE 
        arr(10) = DocVendTestata.Cliente_Cognome.ToUpper.Trim                   'ALIAS / NOMIGNOLO CLIENTE
        arr(11) = DocVendTestata.CodVettore                                     'CODICE ANAG_VETT_CLIENTI - 0 NON PREVISTO VETTORE 
        arr(12) = DocVendTestata.CodClienteFatt                                 'CODICE ANAG_CLIENTI_FATT 
        arr(13) = DocVendTestata.CodClienteFattModPag.Trim                      'MODALITA' PAGAMENTO FISCALE DEL CLIENTE 
        arr(14) = DocVendTestata.CodTipo.ToString("D")                          'CODICE TIPO DOCUMENTO 
        arr(15) = DocVendTestata.CodStato.ToString("D")                         'STATO DOCUMENTO 
        arr(16) = DocVendTestata.CodAspettoBeni.ToString("D")                   'ASPETTO FISICO DI TRASPORTO 
        arr(17) = DocVendTestata.CodTipoPorto.ToString("D")                     'TIPO PORTO 
        arr(18) = DocVendTestata.CodTipoTrasporto.ToString("D")                 'TIPO TRASPORTO
        ' Minute precision here (yyyyMMddHHmm), unlike the seconds used in the receipt and
        ' closure records.
        arr(19) = DocVendTestata.DataTrasporto.ToString("yyyyMMddHHmm")         'DATA E ORA INIZIO TRASPORTO LOGISTICO 
        arr(20) = DocVendTestata.Numero.ToString                                'NUMERO DOCUMENTO 
        arr(21) = DocVendTestata.Suffisso                                       'SUFFISSO DISASSOCIATO DAL NUMERO, CORRISPONDE AL SETTORE UTILIZZATO IN VENDITA 
        arr(22) = DocVendTestata.Data.ToString("yyyyMMdd")                      'DATA INIZIALE PER DOCUMENTI IMMEDIATI, DATA FINALE PER DOCUMENTI A DISTANZA 
        arr(23) = DocVendTestata.DataCons.ToString("yyyyMMddHHmm")              'DATA ORA PRENOTAZIONE E CONSEGNA CLIENTE 
        arr(24) = Math.Truncate(DocVendTestata.SubTotCostoAggPerc * 100).ToString   'PERCENTUALE PER SUBTOT. COSTO AGGIUNTIVO DOCUMENTO 
        arr(25) = Math.Truncate(DocVendTestata.SubTotCostoAggVal * 100).ToString    'VALORE PER SUBTOT. COSTO AGGIUNTIVO DOCUMENTO
        arr(26) = Math.Truncate(DocVendTestata.SubTotScontoPerc * 100).ToString     'PERCENTUALE PER SUBTOT. SCONTO DOCUMENTO 
        arr(27) = Math.Truncate(DocVendTestata.SubTotScontoVal * 100).ToString      'VALORE PER SUBTOT. SCONTO DOCUMENTO 
        arr(28) = Math.Truncate(DocVendTestata.SpeseTrasportoPerc * 100).ToString   'PERCENTUALE PER SPESE DI TRASPORTO DOCUMENTO 
        arr(29) = Math.Truncate(DocVendTestata.SpeseTrasportoVal * 100).ToString    'VALORE PER SPESA TRASPORTO DOCUMENTO 
        arr(30) = Math.Truncate(DocVendTestata.SpeseTrasportoIVA * 100).ToString    'VALORE PER IVA DA APPLICARE A SPESE DI TRASPORTO DOCUMENTO
        arr(31) = Math.Truncate(DocVendTestata.Imponibile * 100).ToString           'VALORE IMPONIBILE TOTALE DOCUMENTO 
        arr(32) = Math.Truncate(DocVendTestata.Imposta * 100).ToString              'VALORE IVA TOTALE DOCUMENTO 
        arr(33) = Math.Truncate(DocVendTestata.Acconto * 100).ToString              'VALORE PER ACCONTO SU DOCUMENTO 
        ' Weight is in thousandths, while money fields in this record are in hundredths.
        arr(34) = Math.Truncate(DocVendTestata.Peso * 1000).ToString                'PESO DOCUMENTO, NON DI AUSILIO ALLA BILANCIA 
        arr(35) = DocVendTestata.NumColli.ToString                                  'NUMERO DI COLLI
        arr(36) = IIf(DocVendTestata.IsDocRif, "1", "0").ToString                   'DOCUMENTO DA CAMBIARE 
        arr(37) = DocVendTestata.Cliente_Indirizzo.Replace("|", Space(1)).Trim      'INDIRIZZO PRINCIPALE CLIENTE 
        arr(38) = DocVendTestata.Cliente_Citta.Replace("|", Space(1)).Trim          'CITTA' DI RECAPITO CLIENTE 
        arr(39) = DocVendTestata.Cliente_Provincia.Replace("|", Space(1)).Trim      'PROVINCIA DI RECAPITO CLIENTE 
        arr(40) = DocVendTestata.Cliente_CAP.Replace("|", Space(1)).Trim            'CAP DI RECAPITO CLIENTE 
        arr(41) = DocVendTestata.Cliente_SiglaNazione                               'SUGLA DELLA LINGUA NAZIONE PER UTILIZZO DEL PREFISSO NR VERSO DI RECAPITO CLIENTE 
        arr(42) = DocVendTestata.Cliente_IndirizzoEMail.Replace("|", Space(1)).Trim 'INDIRIZZO E-MAIL DI RECAPITO CLIENTE 
        arr(43) = DocVendTestata.Cliente_Telefono.Replace("|", Space(1)).Trim       'NUMERO DI TELEFONO PRINCIPALE DI RECAPITO CLIENTE 
        arr(44) = DocVendTestata.Cliente_FatturaPA_CodTipo.ToString("D")            'TIPOLOGIA ENTE P.A. DI RECAPITO CLIENTE 
        arr(45) = DocVendTestata.Cliente_FatturaPA_SiglaNazione                     'SIGLA LINGUA NAZIONE ENTE P.A. DI RECAPITO CLIENTE 
        arr(46) = DocVendTestata.Cliente_FatturaPA_Codice                           'CODICE UNIVOCO UFFICIO ENTE P.A. DI RECAPITO CLIENTE 
        arr(47) = DocVendTestata.Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D")  'CODICE ESIGIBILITA IVA RECAPITO CLIENTE 
        arr(48) = DocVendTestata.Cliente_FatturaPA_IndirizzoPEC.Replace("|", String.Empty).ToUpper.Trim
        arr(49) = DocVendTestata.ClienteDest_Nominativo.Replace("|", Space(1)).Trim 'NOMINATIVO DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA 
        arr(50) = DocVendTestata.ClienteDest_Indirizzo.Replace("|", Space(1)).Trim  'INDIRIZZO DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA 
        arr(51) = DocVendTestata.ClienteDest_Citta.Replace("|", Space(1)).Trim      'CITTA' DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA 
        arr(52) = DocVendTestata.ClienteDest_Provincia.Replace("|", Space(1)).Trim  'PROVINCIA DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA 
        arr(53) = DocVendTestata.ClienteDest_CAP.Replace("|", Space(1)).Trim      'CAP DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA
        arr(54) = DocVendTestata.ClienteDest_IndirizzoEMail.Replace("|", Space(1)).Trim 'INDIRIZZO E-MAIL DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA 
        arr(55) = DocVendTestata.ClienteDest_Telefono.Replace("|", Space(1)).Trim   'NUMERO TELEFONICO DEL DESTINATARIO PER DOCUMENTI DI TIPO FATTURA 
        ' Only complete CRLF pairs are replaced here. A lone CR or LF stays in the note.
        arr(56) = DocVendTestata.Nota.Replace("|", Space(1)).Replace(vbCrLf, Space(1)).Trim  'NOTE DOCUMENTO 
        ' If returns a typed String, unlike IIf in field 36. Both yield "1" or "0".
        arr(57) = If(DocVendTestata.IsDocEComm, "1", "0")                           'DOCUMENTO PER E-COMM
        arr(58) = DocVendTestata.CodPVRitiro

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 96, 29 fields. Prices and discount values are in hundredths, quantities in
    ''' thousandths, and taxable, tax and ventilation values in hundred-millionths.
    ''' </summary>
    Friend Function GetRecordDocVendRiga(DocVendRiga As DataRow) As String
        Dim DocRifCodTipo As String = DocVendRiga("DocRifCodTipo").ToString
        ' A reference type of "0" becomes an empty field, so 0 and a blank column look alike
        ' in the record.
        If DocRifCodTipo.Equals("0") Then DocRifCodTipo = String.Empty

        Dim DocRifDataStr As String
        Dim DocRifData As Date = CDate(DocVendRiga("DocRifData"))
        ' A date of 1/1/1900 means no reference document and becomes an empty field, as in
        ' record 94.
        If DocRifData = #1/1/1900# Then
            DocRifDataStr = String.Empty
        Else
            DocRifDataStr = DocRifData.ToString("yyyyMMdd")
        End If

        Dim DocRifNumero As Long = CLng(DocVendRiga("DocRifNumero"))
        ' Number 0 means no reference document and becomes an empty field. CLng throws on
        ' DBNull, so the column must always hold a number.
        Dim DocRifNumeroStr As String = If(DocRifNumero = 0, String.Empty, DocRifNumero.ToString)

        Dim NumRigaRif As Integer = CInt(DocVendRiga("NumRigaRif"))
        ' Here -1, not 0, means no reference row, so row 0 is still written as "0".
        Dim NumRigaRifStr As String = If(NumRigaRif = -1, String.Empty, NumRigaRif.ToString)

        Dim arr(28) As String
        arr(0) = "96"                                                           'CODICE RECORD
        arr(1) = DocVendRiga("NumRiga").ToString                                'NUMERO RIGA LISTINO
        arr(2) = DocVendRiga("CodTipo").ToString                                'CODICE TIPO RIGA 
        arr(3) = DocVendRiga("CodArt").ToString                                 'CODICE ARTICOLO 
        ' Pipes become spaces, but the text is not trimmed here.
        arr(4) = DocVendRiga("Descrizione").ToString.Replace("|", Space(1))   'DESCRIZIONE 
        arr(5) = DocVendRiga("SiglaUnitaMisura").ToString                       'CODICE UNITA’ DI MISURA 
        arr(6) = DocVendRiga("CodAliquotaIVA").ToString                         'CODICE ALIQUOTA IVA 
        arr(7) = Math.Truncate(CDec(DocVendRiga("AliquotaIVA")) * 100).ToString    'PERCENTUALE IVA 
        arr(8) = Math.Truncate(CDec(DocVendRiga("Prezzo")) * 100).ToString      'PREZZO INIZIALE PRODOTTO 
        arr(9) = Math.Truncate(CDec(DocVendRiga("ScontoVal")) * 100).ToString    'SCONTO VALORE 
        ' Written unscaled through the value's ToString, so a fractional percentage keeps the
        ' current culture's decimal separator.
        arr(10) = DocVendRiga("ScontoPerc").ToString                            'SCONTO PERCENTUALE 
        arr(11) = Math.Truncate(CDec(DocVendRiga("CostoAggVal")) * 100).ToString     'COSTO AGGIUNTIVO CALCOLATO IN VALORE 
        arr(12) = Math.Truncate(CDec(DocVendRiga("CostoAggPerc")) * 100).ToString    'COSTO AGGIUNTIVO CALCOLATO IN PERCENTUALE 
        arr(13) = Math.Truncate(CDec(DocVendRiga("PrezzoNetto")) * 100).ToString   'PREZZO NETTO PRODOTTO 
        arr(14) = Math.Truncate(CDec(DocVendRiga("Quantita")) * 1000).ToString  'QUANTITA’ PEZZI DISPONIBILI 
        arr(15) = Math.Truncate(CDec(DocVendRiga("QtaMisura")) * 1000).ToString 'QUANTITA’ VENDITA 
        ' Eight implied decimals: 0.123456789 becomes 12345678.
        arr(16) = Math.Truncate(CDec(DocVendRiga("Imponibile")) * 100000000).ToString 'IMPONIBILE PER QTA MARGINALIZZATA 
        arr(17) = Math.Truncate(CDec(DocVendRiga("Imposta")) * 100000000).ToString 'IMPOSTA PER QTA MARGINALIZZATA  
        arr(18) = DocVendRiga("ScontrinoCodRegCassa").ToString.Trim             'CODICE DISPOSITIVO DI VENDITA SCONTRINO 
        arr(19) = DocVendRiga("ScontrinoNumTransazione").ToString.Trim          'NUMERO TRANSAZIONE DELLA VENDITA SU SCONTRINO 
        arr(20) = DocVendRiga("ScontrinoNumFiscale").ToString.Trim              'NUMERO RIEPILOGO FISCALE DELLA CHIUSURA 
        ' CDate throws on DBNull, so ScontrinoInizio must always hold a date.
        arr(21) = CDate(DocVendRiga("ScontrinoInizio")).ToString("yyyyMMddHHmmss")  'DATA ORA DI INIZIO DELLO SCONTRINO 
        arr(22) = DocVendRiga("Nota").ToString.Replace("|", Space(1)).Trim            'NOTE PRODOTTO
        arr(23) = DocRifCodTipo                                                 'CODICE TIPO DOCUMENTO DI RIFERIMENTO 
        arr(24) = DocRifNumeroStr                                               'NUMERO DOCUMENTO DI RIFERIMENTO 
        arr(25) = DocRifDataStr                                                 'DATA DOCUMENTO DI RIFERIMENTO 
        arr(26) = NumRigaRifStr                                                 'NUMERO RIGA DOCUMENTO DI RIFERIMENTO 
        arr(27) = DocVendRiga("CodOmaggio").ToString                            'CODICE OMAGGIO, 1 PER ABILITARE, 0 NO 
        ' Same eight-decimal truncation as the taxable and tax fields: 0.5 becomes 50000000.
        arr(28) = Math.Truncate(CDec(DocVendRiga("ValVentilazione")) * 100000000).ToString      'VALORE PER VENTILAZIONE PER QTA MARGINALIZZATA 

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 81, one per VAT rate of a sales document, 5 fields, all amounts in hundredths.
    ''' </summary>
    Friend Function GetRecordDocVendRiepilogoIVA(DocVendRiepilogoIVA As DataRow) As String
        Dim arr(4) As String
        arr(0) = "81"
        arr(1) = DocVendRiepilogoIVA("CodAliquota").ToString                        'CODICE ALIQUOTA
        arr(2) = Math.Truncate(CDec(DocVendRiepilogoIVA("Aliquota")) * 100).ToString        'VALORE PERCENTUALE DI ALIQUOTA
        arr(3) = Math.Truncate(CDec(DocVendRiepilogoIVA("Imponibile")) * 100).ToString      'IMPONIBILE ALIQUOTA
        arr(4) = Math.Truncate(CDec(DocVendRiepilogoIVA("Imposta")) * 100).ToString         'IMPOSTA ALIQUOTA

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 82, 24 fields. The client fields are copied as stored, without the pipe
    ''' replacement, trimming and upper-casing used for the same values in record 95.
    ''' </summary>
    Friend Function GetRecordInfoFatturaPA(DocVendTestata As Doc.DocVendTestate.DocVendTestata) As String
        Dim arr(23) As String
        arr(0) = "82"
        arr(1) = DocVendTestata.CodPV                                       'CODICE PUNTO VENDITA
        arr(2) = DocVendTestata.CodTipo.ToString("D")                       'CODICE TIPO DOCUMENTO
        arr(3) = DocVendTestata.Numero.ToString()                           'NUMERO DOCUMENTO
        arr(4) = DocVendTestata.Suffisso                                    'SUFFISSO DISASSOCIATO DAL NUMERO, CORRISPONDE AL SETTORE UTILIZZATO IN VENDITA
        arr(5) = DocVendTestata.Data.ToString("yyyyMMdd")                   'DATA INIZIALE PER DOCUMENTI IMMEDIATI, DATA FINALE PER DOCUMENTI A DISTANZA
        arr(6) = DocVendTestata.FatturaPA_CodStatoTrasm.ToString("D")       'STATO DOCUMENTO RISPETTO A FATTURAZIONE PA
        arr(7) = DocVendTestata.FatturaPA_ProgressivoPortale                'PROGRESSIVO INVIO FATTURA PUBBLICA
        arr(8) = DocVendTestata.FatturaPA_IdentificativoSDI                 'ID_SDI PER EMISSIONE FATTURELLE
        ' Same line-break and pipe cleaning as field 5 of record 95.
        arr(9) = DocVendTestata.FatturaPA_NoteTrasm.Replace(Chr(13), Space(1)).Replace(Chr(10), Space(1)).Replace("|", Space(1))
        'NOTE QUANDO DOCUMENTO GENERA DEI MESSAGGI DI ERRORE
        arr(10) = DocVendTestata.Cliente_Nominativo                         'NOME E COGNOME O RAGIONE SOCIALE CLIENTE
        arr(11) = DocVendTestata.Cliente_Cognome                            'ALIAS / NOMIGNOLO CLIENTE
        arr(12) = DocVendTestata.Cliente_Indirizzo                          'INDIRIZZO PRINCIPALE CLIENTE
        arr(13) = DocVendTestata.Cliente_Citta                              'CITTA' DI RECAPITO CLIENTE
        arr(14) = DocVendTestata.Cliente_Provincia                          'PROVINCIA DI RECAPITO CLIENTE
        arr(15) = DocVendTestata.Cliente_CAP                                'CAP DI RECAPITO CLIENTE
        arr(16) = DocVendTestata.Cliente_SiglaNazione                       'SUGLA DELLA LINGUA NAZIONE PER UTILIZZO DEL PREFISSO NR VERSO DI RECAPITO CLIENTE
        arr(17) = DocVendTestata.Cliente_IndirizzoEMail                     'INDIRIZZO E-MAIL DI RECAPITO CLIENTE
        arr(18) = DocVendTestata.Cliente_Telefono                           'NUMERO DI TELEFONO PRINCIPALE DI RECAPITO CLIENTE
        arr(19) = DocVendTestata.Cliente_FatturaPA_CodTipo.ToString("D")    'TIPOLOGIA ENTE P.A. DI RECAPITO CLIENTE
        arr(20) = DocVendTestata.Cliente_FatturaPA_SiglaNazione             'SIGLA LINGUA NAZIONE ENTE P.A. DI RECAPITO CLIENTE
        arr(21) = DocVendTestata.Cliente_FatturaPA_Codice                   'CODICE UNIVOCO UFFICIO ENTE P.A. DI RECAPITO CLIENTE
        arr(22) = DocVendTestata.Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D") 'CODICE ESIGIBILITA IVA RECAPITO CLIENTE
        arr(23) = DocVendTestata.Cliente_FatturaPA_IndirizzoPEC             'PEC

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

#End Region

#Region "Inventari"

    ''' <summary>
    ''' Record 88, inventory header, 8 fields.
    ''' </summary>
    Friend Function GetRecordInventario(Inventario As Sydadex.Doc.Inventari.Inventario) As String
        Dim arr(7) As String
        arr(0) = "88"                                                           'CODICE RECORD 
        arr(1) = Inventario.CodPV                                               'CODICE PUNTO VENDITA 
        arr(2) = Inventario.CodTipo.ToString("D")                              'CODICE TIPO   
        arr(3) = Inventario.CodStato.ToString("D")                             'CODICE STATO 
        arr(4) = Inventario.Numero.ToString                                     'NUMERO  
        arr(5) = Inventario.Data.ToString("yyyyMMdd")                           'DATA DI CHIUSURA INVENTARIO  
        arr(6) = Inventario.DataAtt.ToString("yyyyMMdd")                        'DATA L’ATTIVAZIONE DELL’INVENTARIO
        arr(7) = Inventario.Nota.Replace("|", Space(1)).Trim                   'NOTE 

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 89, one per inventory list, 4 fields.
    ''' </summary>
    Friend Function GetRecordListaInventario(ListaInventario As DataRow) As String
        Dim arr(3) As String
        arr(0) = "89"                                                           'CODICE RECORD 
        arr(1) = ListaInventario("Codice").ToString                             'CODICE LISTA INVENTARIO 
        arr(2) = ListaInventario("Descrizione").ToString.Replace("|", Space(1)).Trim    'DESCRIZIONE LISTA INVENTARIO
        arr(3) = ListaInventario("Nota").ToString.Replace("|", Space(1)).Trim           'NOTE INVENTARIO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

    ''' <summary>
    ''' Record 90, 10 fields. QtaConf and Quantita are in thousandths, so 1.5 becomes 1500.
    ''' </summary>
    Friend Function GetRecordArtListaInventario(ArtListaInventario As DataRow) As String
        Dim arr(9) As String
        arr(0) = "90"                                                           'CODICE RECORD 
        arr(1) = ArtListaInventario("CodArt").ToString                          'CODICE PRODOTTO 
        arr(2) = ArtListaInventario("Descrizione").ToString                     'DESCRIZIONE PRODOTTO 
        arr(3) = ArtListaInventario("CodCassa").ToString                        'CODICE CASSA SCONTO ASSOCIATA AL PRODOTTO  
        arr(4) = ArtListaInventario("CodLetturaTerm").ToString                  'CODICE DI LETTURA AL TERMINALE DEL PRODOTTO
        arr(5) = ArtListaInventario("SiglaUnitaMisuraConf").ToString            'SIGLA UNITA' DI MISURA DI SNELLIMENTO DEL PRODOTTO, AD ES. KG, LT, ECC  
        arr(6) = Math.Truncate(CDec(ArtListaInventario("QtaConf")) * 1000).ToString 'VALORE DI SNELLIMENTO DEL PRODOTTO
        ' The rate is scaled by 10 here, giving one implied decimal, while the other records
        ' use 100. So 22 becomes 220 and 4.5 becomes 45.
        arr(7) = Math.Truncate(CDec(ArtListaInventario("AliquotaIVA")) * 10).ToString 'CODICE DELL’ALIQUOTA IVA AFFERENTE AL PRODOTTO 
        arr(8) = Math.Truncate(CDec(ArtListaInventario("Quantita")) * 1000).ToString 'QUANTITA’ IMPUTATA NEL DOCUMENTO 
        arr(9) = ArtListaInventario("Nota").ToString.Replace("|", Space(1)).Trim 'NOTE INVENTARIO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

#End Region

    ''' <summary>
    ''' Record 85, 8 fields. Flags are "1" or "0", and timestamps use yyyyMMddHHmmss.
    ''' </summary>
    Friend Function GetRecordArtDataScadenza(ArtDataScadenza As Anag.Articoli.ArtDateScadenza.ArtDataScadenza) As String
        Dim arr(7) As String
        arr(0) = "85"                                                           'CODICE RECORD
        arr(1) = ArtDataScadenza.CodPV                                          'CODICE PUNTO VENDITA 
        arr(2) = ArtDataScadenza.CodArt                                         'CODICE PRODOTTO 
        arr(3) = ArtDataScadenza.Data.ToString("yyyyMMdd")                      'DATA DI SCADENZA
        arr(4) = If(ArtDataScadenza.Esaurito, "1", "0")                         'ARTICOLO ESAURITO
        ' Written even when Esaurito is false, so the field carries whatever DataEsaurito
        ' holds at that point.
        arr(5) = ArtDataScadenza.DataEsaurito.ToString("yyyyMMddHHmmss")        'DATA E ORA DI ESAURIMENTO
        arr(6) = ArtDataScadenza.DataIns.ToString("yyyyMMddHHmmss")             'DATA E ORA INSERT RECORD
        arr(7) = If(ArtDataScadenza.Cancellato, "1", "0")                       'RECORD CANCELLATO

        Dim rec As String = Join(arr, "|")
        Return rec
    End Function

End Class
