' Builds one FatturaPA XML invoice for each pending sales document and re-invoice of every
' export-enabled point of sale, checks it with the FatturaElettronica validator and routes it to
' backup, accountant and transmission folders. Execute opens the data components and reads the
' folder settings. For each point of sale it selects the documents still marked DaTrasmettere and
' passes each one to ExportDocVend or ExportDocRifat. Those two methods open one XmlTextWriter on
' a temp file and store it in _xtw, then call the Export* helpers in a fixed order, each appending
' its own block to whatever element is open at that moment. Once the writer is closed,
' ControllaDistribuisciFileXML validates the file, copies or moves it and records the outcome on
' the document, using a send counter from GetProgressivoInvio to name the file.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Doc
Imports Sydadex.Settings
Imports Sydadex.Shared
Imports FatturaElettronica.Extensions
Imports FluentValidation.Results

''' <summary>
''' Holds no open resources between runs: the data components and path settings are filled at the
''' start of Execute and released at its end, and the private helpers rely on that state being in
''' place. The shared _xtw writer likewise exists only while a single document is being written.
''' </summary>
Public Class FatturaPA_Export
    Implements IDisposable

    ''' <summary>
    ''' Connection parameters given to the constructor; besides the long-lived components, the
    ''' helpers use them to create short-lived ones (ClienteFattDestinazioni, LogicaGestDoc, the VAT
    ''' summary tables) inside Using blocks.
    ''' </summary>
    Private ReadOnly _DBParams As DB.SqlServer.MSSqlServer.DBParams

    ''' <summary>
    ''' Data components created at the start of Execute, then disposed and set to Nothing at its
    ''' end, so the helpers that read them only work while Execute is running.
    ''' </summary>
    Private _PuntiVendita As PuntiVendita
    Private _DocVendTestate As DocVendTestate
    Private _DocVendRighe As DocVendRighe
    Private _DocRifatTestate As DocRifatTestate
    Private _DocRifatRighe As DocRifatRighe
    Private _Configurazioni As Configurazioni
    Private _Nazioni As Sydadex.Anag.Nazioni

    ''' <summary>
    ''' Folder settings read once per Execute. The transmission path is a template holding
    ''' &lt;piva&gt; and &lt;codpv&gt;; the backup path gets an Invio subfolder and the accountant
    ''' path a FatturaPA_Commercialista subfolder, both created when missing.
    ''' </summary>
    Private _strPathTrasmissioni As String
    Private _strPathBackup As String
    Private _strPathCommercialista As String
    ''' <summary>
    ''' Writer for the document being built. ExportDocVend and ExportDocRifat create it on a temp
    ''' file and close it, and each Export* helper only appends to the element currently open, so
    ''' calling the helpers in another order changes the XML nesting.
    ''' </summary>
    Private _xtw As XmlTextWriter

    ''' <summary>
    ''' Returns the sales headers of one point of sale that are still waiting to be sent, sorted by
    ''' date, type and number, so files and send counters follow document order.
    ''' </summary>
    Private Function GetTestateDocVend(IDPV As Integer) As DataTable
        ' Costruisco la Lista dei TipoDoc validi per la FatturaPA
        Dim arrTipoDoc() As String =
            {
                DocVendTestata_Tipo.Fattura.ToString("D"),
                DocVendTestata_Tipo.NotaCredito.ToString("D"),
                DocVendTestata_Tipo.NotaDebito.ToString("D")
            }

        ' Keeps only positive IDs (re-invoices arrive with negative IDs, see GetTestateDocRifat),
        ' documents from the fixed date floor onward, a positive taxable amount, the three
        ' invoice, credit-note and debit-note types joined as their numeric codes, and
        ' transmission state DaTrasmettere.
        Dim whereClause As String =
            $"{DocVendTestate.FN.IDDocVendTestata} > 0  AND " &
            $"{DocVendTestate.FN.Data} >= '20190101' AND {DocVendTestate.FN.Imponibile} > 0 AND " &
            $"{DocVendTestate.FN.IDPV} = {IDPV} AND {DocVendTestate.FN.CodTipo} IN ({String.Join(",", arrTipoDoc)}) AND " &
            $"{DocVendTestate.FN.FatturaPA_CodStatoTrasm} = {CInt(FatturaPA_StatoTrasm.DaTrasmettere):D}"

        Dim arrOrderBy() As String =
            {
                DocVendTestate.FN.Data, DocVendTestate.FN.CodTipo,
                DocVendTestate.FN.Numero
            }

        ' Reads through the DocVendTestate component with the Italian language setting; each
        ' returned row is later passed whole to the Export* helpers, which read client, totals and
        ' state columns from it by name.
        Return _DocVendTestate.ItemList(Nothing,
                                 whereClause,
                                 String.Join(",", arrOrderBy),
                                 Enumerati.Lingua.Italiano,
                                 "DocVendTestata")
    End Function

    ''' <summary>
    ''' Re-invoice headers are read through the same DocVendTestate listing, told apart by a
    ''' negative IDDocVendTestata and the NotaCreditoFornitore type. ExportDocRifat and
    ''' ExportDocVendRiepilogoIVA flip the sign to reach the re-invoice's own rows. The state filter
    ''' and the ordering are the same as in GetTestateDocVend.
    ''' </summary>
    Private Function GetTestateDocRifat(IDPV As Integer) As DataTable
        Dim whereClause As String =
        $"{DocVendTestate.FN.IDDocVendTestata} < 0  AND " &
        $"{DocVendTestate.FN.Data} >= '20190101' AND {DocVendTestate.FN.Imponibile} > 0 AND " &
        $"{DocVendTestate.FN.IDPV} = {IDPV} AND {DocVendTestate.FN.CodTipo} = {CInt(DocRifatTestate.Tipo.NotaCreditoFornitore):D} AND " &
        $"{DocVendTestate.FN.FatturaPA_CodStatoTrasm} = {CInt(FatturaPA_StatoTrasm.DaTrasmettere):D}"

        Dim arrOrderBy() As String =
            {
                DocVendTestate.FN.Data, DocVendTestate.FN.CodTipo,
                DocVendTestate.FN.Numero
            }

        Return _DocVendTestate.ItemList(Nothing,
                                 whereClause,
                                 String.Join(",", arrOrderBy),
                                 Enumerati.Lingua.Italiano,
                                 "DocVendTestata")
    End Function

    ''' <summary>
    ''' Loads the lines of one sales document in NumRiga order; that order sets the order of the
    ''' DettaglioLinee elements and, through the running counter in ExportDocVendRighe, their
    ''' NumeroLinea.
    ''' </summary>
    Private Function GetRigheDocVend(IDDocVendTestata As Long) As DataTable
        Dim whereClause As String =
            $"{DocVendRighe.FN.IDDocVendTestata} = {IDDocVendTestata}"

        'Recupero le righe del Doc
        Dim RigheDoc As DataTable =
            _DocVendRighe.ItemList(Nothing, whereClause,
                                   DocVendRighe.FN.NumRiga, Nothing, Nothing)
        RigheDoc.TableName = "DocVendRighe"

        Return RigheDoc
    End Function

    ''' <summary>
    ''' Same as GetRigheDocVend but for re-invoice lines; the caller must pass the positive
    ''' re-invoice ID, already flipped from the negative header ID.
    ''' </summary>
    Private Function GetRigheDocRifat(IDDocRifatTestata As Long) As DataTable
        Dim whereClause As String =
            $"{DocRifatRighe.FN.IDDocRifatTestata} = {IDDocRifatTestata}"

        'Recupero le righe del Doc
        Dim RigheDoc As DataTable =
            _DocRifatRighe.ItemList(Nothing, whereClause,
                                   DocRifatRighe.FN.NumRiga)
        RigheDoc.TableName = "DocRifatRighe"

        Return RigheDoc
    End Function

    ''' <summary>
    ''' Writes DatiTrasmissione: sender country and tax code from the point of sale, the send
    ''' counter, a format code picked from the client's FatturaPA type, and the recipient code from
    ''' the header row.
    ''' </summary>
    Private Sub ExportTrasmittente(PuntoVendita As PuntiVendita.PuntoVendita, DocVendTestata As DataRow, ProgressivoInvio As String)

        ' <DatiTrasmissione>
        _xtw.WriteStartElement("DatiTrasmissione")

        ' <IdTrasmittente>
        _xtw.WriteStartElement("IdTrasmittente")
        ' <IdPaese>IT</IdPaese>
        _xtw.WriteElementString("IdPaese", PuntoVendita.FatturaPA_SiglaNazione)
        ' <IdCodice></IdCodice>
        _xtw.WriteElementString("IdCodice", PuntoVendita.CodiceFiscale)
        ' </IdTrasmittente>
        _xtw.WriteEndElement()

        ' <ProgressivoInvio>00001</ProgressivoInvio>
        _xtw.WriteElementString("ProgressivoInvio", ProgressivoInvio)

        ' <FormatoTrasmissione>FPR12</FormatoTrasmissione>
        _xtw.WriteElementString("FormatoTrasmissione",
            If(CShort(DocVendTestata.Item("Cliente_FatturaPA_CodTipo")) = ClienteFatt_FatturaPA_Tipo.PrivatoConCF,
               "FPA12",
               "FPR12"))

        ' <CodiceDestinatario>0000000</CodiceDestinatario>
        Dim strCodiceDestinatario As String = DocVendTestata.Item("Cliente_FatturaPA_Codice").ToString.ToUpper.Trim
        ' The recipient code is uppercased and trimmed before it is written, and the same
        ' normalised value drives the PEC test below.
        _xtw.WriteElementString("CodiceDestinatario", strCodiceDestinatario)

        ' PECDestinatario is added only for this one recipient code, and only when the client's
        ' PEC column still holds text after trimming; for any other code the PEC column is not
        ' read.
        If strCodiceDestinatario.Equals("0000000") Then
            Dim strPECDestinatario As String = DocVendTestata.Item("Cliente_FatturaPA_IndirizzoPEC").ToString.ToUpper.Trim
            If Not String.IsNullOrEmpty(strPECDestinatario) Then
                _xtw.WriteElementString("PECDestinatario", strPECDestinatario)
            End If
        End If

        ' </DatiTrasmissione>
        _xtw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the seller block entirely from the point-of-sale record: VAT ID, optional tax code,
    ''' name, tax regime and head-office address.
    ''' </summary>
    Private Sub ExportCedentePrestatore(PuntoVendita As PuntiVendita.PuntoVendita)
        ' <CedentePrestatore>
        _xtw.WriteStartElement("CedentePrestatore")

        ' <DatiAnagrafici>
        _xtw.WriteStartElement("DatiAnagrafici")

        ' <IdFiscaleIVA>
        _xtw.WriteStartElement("IdFiscaleIVA")
        ' <IdPaese>IT</IdPaese>
        _xtw.WriteElementString("IdPaese", PuntoVendita.FatturaPA_SiglaNazione)
        ' <IdCodice></IdCodice>
        _xtw.WriteElementString("IdCodice", PuntoVendita.PartitaIVA.Trim)
        ' </IdFiscaleIVA>
        _xtw.WriteEndElement()

        ' <CodiceFiscale></CodiceFiscale>
        If Not String.IsNullOrEmpty(PuntoVendita.CodiceFiscale.Trim) Then
            ' Emptiness is tested on the trimmed value, but the written value is only uppercased,
            ' so surrounding spaces stored in the record are kept.
            _xtw.WriteElementString("CodiceFiscale", PuntoVendita.CodiceFiscale.ToUpper)
        End If

        ' <Anagrafica>
        _xtw.WriteStartElement("Anagrafica")
        ' <Denominazione></Denominazione>
        _xtw.WriteElementString("Denominazione", PuntoVendita.RagioneSociale.Trim.ToUpper)
        ' </Anagrafica>
        _xtw.WriteEndElement()

        ' <RegimeFiscale>RF01</RegimeFiscale>
        _xtw.WriteElementString("RegimeFiscale", PuntoVendita.FatturaPA_RegimeFiscale.ToString.ToUpper)

        ' </DatiAnagrafici>
        _xtw.WriteEndElement()

        ' <Sede>
        _xtw.WriteStartElement("Sede")
        ' <Indirizzo></Indirizzo>
        _xtw.WriteElementString("Indirizzo", PuntoVendita.IndirizzoSede.Trim.ToUpper)
        ' <CAP></CAP>
        _xtw.WriteElementString("CAP", PuntoVendita.CAPSede)
        ' <Comune></Comune>
        _xtw.WriteElementString("Comune", PuntoVendita.CittaSede.Trim.ToUpper)
        ' <Provincia></Provincia>
        If PuntoVendita.SiglaNazioneSede.Equals("IT") Then
            ' Provincia is written only for an Italian head office (nation code exactly "IT"); any
            ' other country gets only address, postcode, town and nation.
            _xtw.WriteElementString("Provincia", PuntoVendita.ProvinciaSede.Trim.ToUpper)
        End If

        ' <Nazione>IT</Nazione>
        _xtw.WriteElementString("Nazione", PuntoVendita.SiglaNazioneSede)
        ' </Sede>
        _xtw.WriteEndElement()

        ' </CedentePrestatore>
        _xtw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes the buyer block from the client columns carried on the header row. The identity part
    ''' depends on the client's FatturaPA type; the address part after the Select is the same for
    ''' every type.
    ''' </summary>
    Private Sub ExportCessionarioCommittente(DocVendTestata As DataRow)
        ' <CessionarioCommittente>
        _xtw.WriteStartElement("CessionarioCommittente")

        ' <DatiAnagrafici>
        _xtw.WriteStartElement("DatiAnagrafici")

        ' Both IDs are uppercased and trimmed once here and reused in every branch, where an empty
        ' string means the value is absent.
        Dim strIdCodice As String = DocVendTestata.Item("Cliente_PartitaIVA").ToString.ToUpper.Trim
        Dim strCodiceFiscale As String = DocVendTestata.Item("Cliente_CodiceFiscale").ToString.ToUpper.Trim

        ' Each branch opens and closes its own elements inside DatiAnagrafici, so the single
        ' WriteEndElement after the Select closes DatiAnagrafici whatever the type.
        Select Case CShort(DocVendTestata.Item("Cliente_FatturaPA_CodTipo"))
            Case ClienteFatt_FatturaPA_Tipo.PrivatoConCF
                ' <CodiceFiscale></CodiceFiscale>
                If Not String.IsNullOrEmpty(strCodiceFiscale) Then _
                    _xtw.WriteElementString("CodiceFiscale", strCodiceFiscale)
                ' <Anagrafica>
                _xtw.WriteStartElement("Anagrafica")
                ' <Denominazione></Denominazione>
                _xtw.WriteElementString("Denominazione", PulisciTesto(DocVendTestata.Item("Cliente_Nominativo").ToString.ToUpper))
                ' </Anagrafica>
                _xtw.WriteEndElement()

            ' Person without a VAT ID: name and surname go to separate Nome and Cognome elements,
            ' and unlike the Denominazione branches they are not passed through PulisciTesto.
            Case ClienteFatt_FatturaPA_Tipo.PrivatoSenzaCF
                ' <CodiceFiscale></CodiceFiscale>
                If Not String.IsNullOrEmpty(strCodiceFiscale) Then _
                    _xtw.WriteElementString("CodiceFiscale", strCodiceFiscale)
                ' <Anagrafica>
                _xtw.WriteStartElement("Anagrafica")
                ' <Nome></Nome>
                _xtw.WriteElementString("Nome", DocVendTestata.Item("Cliente_Nominativo").ToString.ToUpper)
                ' <Cognome></Cognome>
                _xtw.WriteElementString("Cognome", DocVendTestata.Item("Cliente_Cognome").ToString.ToUpper)
                ' </Anagrafica>
                _xtw.WriteEndElement()

            ' Non-EU company: IdFiscaleIVA is written only when a VAT ID is present, and its
            ' country comes from the client's FatturaPA nation column rather than from the address
            ' nation.
            Case ClienteFatt_FatturaPA_Tipo.AziendaFuoriUE
                ' <IdFiscaleIVA>
                If Not String.IsNullOrEmpty(strIdCodice) Then
                    _xtw.WriteStartElement("IdFiscaleIVA")
                    ' <IdPaese>DE</IdPaese>
                    _xtw.WriteElementString("IdPaese", DocVendTestata.Item("Cliente_FatturaPA_SiglaNazione").ToString.ToUpper.Trim)
                    ' <IdCodice>9999999</IdCodice>
                    _xtw.WriteElementString("IdCodice", strIdCodice)
                    ' </IdFiscaleIVA>
                    _xtw.WriteEndElement()
                End If

                ' <CodiceFiscale></CodiceFiscale>
                If Not String.IsNullOrEmpty(strCodiceFiscale) Then _
                    _xtw.WriteElementString("CodiceFiscale", strCodiceFiscale)

                ' <Anagrafica>
                _xtw.WriteStartElement("Anagrafica")
                ' <Denominazione></Denominazione>
                _xtw.WriteElementString("Denominazione", PulisciTesto(DocVendTestata.Item("Cliente_Nominativo").ToString.ToUpper))
                ' </Anagrafica>
                _xtw.WriteEndElement()

            ' Any other client type writes IdFiscaleIVA from the FatturaPA nation and the VAT ID
            ' column, then the optional tax code and a cleaned Denominazione.
            Case Else
                ' <IdFiscaleIVA>
                _xtw.WriteStartElement("IdFiscaleIVA")
                ' <IdPaese>DE</IdPaese>
                _xtw.WriteElementString("IdPaese", DocVendTestata.Item("Cliente_FatturaPA_SiglaNazione").ToString.ToUpper.Trim)
                ' <IdCodice>9999999</IdCodice>
                _xtw.WriteElementString("IdCodice", strIdCodice)
                ' </IdFiscaleIVA>
                _xtw.WriteEndElement()

                ' <CodiceFiscale></CodiceFiscale>
                If Not String.IsNullOrEmpty(strCodiceFiscale) Then _
                    _xtw.WriteElementString("CodiceFiscale", strCodiceFiscale)

                ' <Anagrafica>
                _xtw.WriteStartElement("Anagrafica")
                ' <Denominazione></Denominazione>
                _xtw.WriteElementString("Denominazione", PulisciTesto(DocVendTestata.Item("Cliente_Nominativo").ToString.ToUpper))
                ' </Anagrafica>
                _xtw.WriteEndElement()
        End Select

        ' </DatiAnagrafici>
        _xtw.WriteEndElement()

        ' <Sede>
        _xtw.WriteStartElement("Sede")
        ' <Indirizzo></Indirizzo>
        _xtw.WriteElementString("Indirizzo", DocVendTestata.Item("Cliente_Indirizzo").ToString.ToUpper.Trim)
        ' <CAP></CAP>
        _xtw.WriteElementString("CAP", DocVendTestata.Item("Cliente_CAP").ToString.Trim)
        ' <Comune></Comune>
        _xtw.WriteElementString("Comune", DocVendTestata.Item("Cliente_Citta").ToString.ToUpper.Trim)

        'Provincia
        Dim strProvincia As String = DocVendTestata.Item("Cliente_Provincia").ToString.ToUpper.Trim
        ' Unlike in the seller block, Provincia here depends only on the column being non-empty,
        ' not on the nation.
        If Not String.IsNullOrEmpty(strProvincia) Then _xtw.WriteElementString("Provincia", strProvincia)
        ' <Nazione>IT</Nazione>
        _xtw.WriteElementString("Nazione", DocVendTestata.Item("Cliente_SiglaNazione").ToString.ToUpper.Trim)
        ' </Sede>
        _xtw.WriteEndElement()

        ' </CessionarioCommittente>
        _xtw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Adds the third-party issuer block from the FatturaElettronica settings, so every document in
    ''' a run carries the same values.
    ''' </summary>
    Private Sub ExportSoggettoEmittente()
        ' The nation setting is stored as a numeric ID and turned into a country code through the
        ' Nazioni component.
        Dim strSiglaNazione As String = _Nazioni.GetSigla(_Configurazioni.GetValInt32(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_IdPaese))
        Dim strIdCodice As String = _Configurazioni.GetValString(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_TS_IdCodice).Trim
        Dim strCodiceFiscale As String = _Configurazioni.GetValString(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_TS_CodiceFiscale).Trim
        Dim strDenominazione As String = _Configurazioni.GetValString(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_TS_Denominazione).ToUpper.Trim

        ' The block is written only when country, ID code and name are all set; if any of them is
        ' empty nothing is written, and a tax code on its own never triggers it.
        If Not (String.IsNullOrEmpty(strSiglaNazione) OrElse
                String.IsNullOrEmpty(strIdCodice) OrElse
                String.IsNullOrEmpty(strDenominazione)) Then

            ' <TerzoIntermediarioOSoggettoEmittente>
            _xtw.WriteStartElement("TerzoIntermediarioOSoggettoEmittente")

            ' <DatiAnagrafici>
            _xtw.WriteStartElement("DatiAnagrafici")

            ' <IdFiscaleIVA>
            _xtw.WriteStartElement("IdFiscaleIVA")
            ' <IdPaese>IT</IdPaese>
            _xtw.WriteElementString("IdPaese", strSiglaNazione)
            ' <IdCodice></IdCodice>
            _xtw.WriteElementString("IdCodice", strIdCodice)
            ' </IdFiscaleIVA>
            _xtw.WriteEndElement()

            ' <CodiceFiscale></CodiceFiscale>
            If Not String.IsNullOrEmpty(strCodiceFiscale) Then _
                    _xtw.WriteElementString("CodiceFiscale", strCodiceFiscale)

            ' <Anagrafica>
            _xtw.WriteStartElement("Anagrafica")
            ' <Denominazione></Denominazione>
            _xtw.WriteElementString("Denominazione", strDenominazione)
            ' </Anagrafica>
            _xtw.WriteEndElement()

            ' </DatiAnagrafici>
            _xtw.WriteEndElement()

            ' </TerzoIntermediarioOSoggettoEmittente>
            _xtw.WriteEndElement()

        End If
    End Sub

    ''' <summary>
    ''' Writes DatiGeneraliDocumento from the header row: document type, currency, date, number,
    ''' total and optional Causale. ExportDocRifat calls it with IsDocRifat set and a header row
    ''' from GetTestateDocRifat.
    ''' </summary>
    Private Sub ExportDocVendDatiGen(DocVendTestata As DataRow, Optional IsDocRifat As Boolean = False)
        Dim strSuffisso As String
        Dim strNumero As String

        ' <DatiGeneraliDocumento>
        _xtw.WriteStartElement("DatiGeneraliDocumento")

        ' Re-invoices are always TD01. NotaCredito is TD04 and NotaDebito TD05, the codes
        ' FatturaPA_Import reads them by. A CodTipo outside these three would write no
        ' TipoDocumento; GetTestateDocVend selects only these three.
        If IsDocRifat Then
            _xtw.WriteElementString("TipoDocumento", "TD01")
        Else
            Select Case CType(DocVendTestata.Item("CodTipo"), DocVendTestata_Tipo)
                Case DocVendTestata_Tipo.Fattura
                    ' <TipoDocumento>TD01</TipoDocumento>
                    _xtw.WriteElementString("TipoDocumento", "TD01")
                Case DocVendTestata_Tipo.NotaCredito
                    _xtw.WriteElementString("TipoDocumento", "TD04")
                Case DocVendTestata_Tipo.NotaDebito
                    ' <TipoDocumento>TD05</TipoDocumento>
                    _xtw.WriteElementString("TipoDocumento", "TD05")
            End Select
        End If

        ' <Divisa>EUR</Divisa>
        _xtw.WriteElementString("Divisa", "EUR")
        ' <Data>2015-08-02</Data>
        _xtw.WriteElementString("Data", CDate(DocVendTestata.Item("Data")).ToString("yyyy-MM-dd"))
        ' <Numero>2</Numero>
        strSuffisso = DocVendTestata.Item("Suffisso").ToString.Trim
        ' Number and suffix are joined with a slash when a suffix exists: number 12 with suffix B
        ' becomes 12/B, while an empty or blank suffix leaves just 12.
        strNumero = DocVendTestata.Item("Numero").ToString.Trim
        If String.IsNullOrEmpty(strSuffisso) Then
            _xtw.WriteElementString("Numero", strNumero)
        Else
            _xtw.WriteElementString("Numero", strNumero & "/" & strSuffisso)
        End If

        ' <ImportoTotaleDocumento>207.90</ImportoTotaleDocumento>
        _xtw.WriteElementString("ImportoTotaleDocumento", CDec(DocVendTestata.Item("Totale")).ToString("##0.00", Globalization.CultureInfo.InvariantCulture))

        ' <Causale>SPESE A CARICO DEL CLIENTE</Causale>
        Dim strCausale As String = DocVendTestata.Item("FatturaPA_Causale").ToString.Trim
        ' Causale is written only when it is non-blank. The total above uses the invariant culture
        ' with two decimals, so 1234.5 becomes 1234.50 with a dot on any machine culture.
        If Not String.IsNullOrEmpty(strCausale) Then _
                _xtw.WriteElementString("Causale", strCausale)

        ' </DatiGeneraliDocumento>
        _xtw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Writes one DatiDDT for each document linked to this invoice as listed by ItemListDocRif,
    ''' with that document's number (plus any suffix), its date and the NumRiga of each invoice line
    ''' that came from it.
    ''' </summary>
    Private Sub ExportDocVendRif(IDDocVendTestata As Long, RigheDoc As DataTable)
        ' Recupero Eventuali "Consegne Pacchi" x elementi <DatiDDT>
        For Each rowDocVendTestata As DataRow In _DocVendTestate.ItemListDocRif(IDDocVendTestata).Rows
            ' <DatiDDT>
            _xtw.WriteStartElement("DatiDDT")

            '<NumeroDDT>1102</NumeroDDT>
            Dim strSuffisso = rowDocVendTestata.Item("Suffisso").ToString.Trim
            Dim strNumero = rowDocVendTestata.Item("Numero").ToString.Trim
            _xtw.WriteElementString("NumeroDDT", If(String.IsNullOrEmpty(strSuffisso), strNumero, strNumero & "/" & strSuffisso))

            '<DataDDT>2015-08-02</DataDDT>
            _xtw.WriteElementString("DataDDT", CDate(rowDocVendTestata.Item("Data")).ToString("yyyy-MM-dd"))

            ' A line is linked when its IDDocVendTestataRif equals the linked document's ID, and
            ' Note lines are skipped; if no line matches, the DatiDDT holds only number and date.
            Dim lngIDDocVendTestataRif As Long = CLng(rowDocVendTestata.Item("IDDocVendTestata"))
            For Each rowRiga As DataRow In RigheDoc.Rows
                If CShort(rowRiga.Item("CodTipo")) <> DocVendRiga_Tipo.Note Then
                    If CLng(rowRiga.Item("IDDocVendTestataRif")) = lngIDDocVendTestataRif Then
                        '<RiferimentoNumeroLinea>1</RiferimentoNumeroLinea>
                        _xtw.WriteElementString("RiferimentoNumeroLinea", rowRiga.Item("NumRiga").ToString.Trim)
                    End If
                End If
            Next

            ' </DatiDDT>
            _xtw.WriteEndElement()
        Next
    End Sub

    ''' <summary>
    ''' Writes DatiTrasporto/IndirizzoResa only when the header points to an alternative delivery
    ''' address; an ID of -1 means there is none and nothing is written.
    ''' </summary>
    Private Sub ExportDatiTrasporto(DocVendTestata As DataRow)
        'Recupero eventuale Destinazione Alternativa
        Dim intIDClienteFattDest As Integer = CInt(DocVendTestata.Item("IDClienteFattDest"))
        ' The destination is loaded by ID through a component that lives only for this block.
        ' Nazione is written as IT whatever the destination record holds, and Provincia only when
        ' SiglaProv is neither Nothing nor blank.
        If intIDClienteFattDest <> -1 Then
            Using objClienteFattDestinazioni As New ClienteFattDestinazioni(_DBParams)
                Dim ClienteFattDest As ClienteFattDestinazioni.ClienteFattDestinazione = objClienteFattDestinazioni.GetItem(intIDClienteFattDest)

                ' <DatiTrasporto>
                _xtw.WriteStartElement("DatiTrasporto")

                ' <IndirizzoResa>
                _xtw.WriteStartElement("IndirizzoResa")
                ' <Indirizzo></Indirizzo>
                _xtw.WriteElementString("Indirizzo", ClienteFattDest.Indirizzo.Trim.ToUpper)
                ' <CAP/>
                _xtw.WriteElementString("CAP", ClienteFattDest.CAP)
                ' <Comune/>
                _xtw.WriteElementString("Comune", ClienteFattDest.Citta.Trim.ToUpper)
                ' <Provincia/>
                If Not String.IsNullOrEmpty(ClienteFattDest.SiglaProv?.Trim) Then
                    _xtw.WriteElementString("Provincia", ClienteFattDest.SiglaProv.Trim.ToUpper)
                End If

                ' <Nazione>IT</Nazione>
                _xtw.WriteElementString("Nazione", "IT")
                ' </IndirizzoResa>
                _xtw.WriteEndElement()

                ' </DatiTrasporto>
                _xtw.WriteEndElement()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Maps the internal VAT-nature enum to the FatturaPA Natura code, for example Natura2_1 to
    ''' N2.1; a value that is not listed writes no Natura element. Every caller invokes it only when
    ''' the rate is zero.
    ''' </summary>
    Private Sub WriteNaturaElementString(CodNatura As AliquoteIVA_FatturaPA_Natura)
        Select Case CodNatura
            Case AliquoteIVA_FatturaPA_Natura.Natura1
                _xtw.WriteElementString("Natura", "N1")
            Case AliquoteIVA_FatturaPA_Natura.Natura2
                _xtw.WriteElementString("Natura", "N2")
            Case AliquoteIVA_FatturaPA_Natura.Natura2_1
                _xtw.WriteElementString("Natura", "N2.1")
            Case AliquoteIVA_FatturaPA_Natura.Natura2_2
                _xtw.WriteElementString("Natura", "N2.2")
            Case AliquoteIVA_FatturaPA_Natura.Natura3
                _xtw.WriteElementString("Natura", "N3")
            Case AliquoteIVA_FatturaPA_Natura.Natura3_1
                _xtw.WriteElementString("Natura", "N3.1")
            Case AliquoteIVA_FatturaPA_Natura.Natura3_2
                _xtw.WriteElementString("Natura", "N3.2")
            Case AliquoteIVA_FatturaPA_Natura.Natura3_3
                _xtw.WriteElementString("Natura", "N3.3")
            Case AliquoteIVA_FatturaPA_Natura.Natura3_4
                _xtw.WriteElementString("Natura", "N3.4")
            Case AliquoteIVA_FatturaPA_Natura.Natura3_5
                _xtw.WriteElementString("Natura", "N3.5")
            Case AliquoteIVA_FatturaPA_Natura.Natura3_6
                _xtw.WriteElementString("Natura", "N3.6")
            Case AliquoteIVA_FatturaPA_Natura.Natura4
                _xtw.WriteElementString("Natura", "N4")
            Case AliquoteIVA_FatturaPA_Natura.Natura5
                _xtw.WriteElementString("Natura", "N5")
            Case AliquoteIVA_FatturaPA_Natura.Natura6
                _xtw.WriteElementString("Natura", "N6")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_1
                _xtw.WriteElementString("Natura", "N6.1")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_2
                _xtw.WriteElementString("Natura", "N6.2")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_3
                _xtw.WriteElementString("Natura", "N6.3")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_4
                _xtw.WriteElementString("Natura", "N6.4")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_5
                _xtw.WriteElementString("Natura", "N6.5")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_6
                _xtw.WriteElementString("Natura", "N6.6")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_7
                _xtw.WriteElementString("Natura", "N6.7")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_8
                _xtw.WriteElementString("Natura", "N6.8")
            Case AliquoteIVA_FatturaPA_Natura.Natura6_9
                _xtw.WriteElementString("Natura", "N6.9")
            Case AliquoteIVA_FatturaPA_Natura.Natura7
                _xtw.WriteElementString("Natura", "N7")
        End Select
    End Sub

    ''' <summary>
    ''' Writes a separate DettaglioLinee for the gap between a line's list price and its net price.
    ''' The main line can then show the list price while the two lines together still add up to net
    ''' price times quantity.
    ''' </summary>
    Private Sub ExportCostoAggScontoRiga(NumLinea As Integer,
                                         PrezzoUnitario As Decimal, PrezzoUnitarioNetto As Decimal,
                                         Quantita As Decimal, Descrizione As String,
                                         AliquotaIVA As Decimal, CodNatura As AliquoteIVA_FatturaPA_Natura)

        ' <DettaglioLinee>
        _xtw.WriteStartElement("DettaglioLinee")

        ' <NumeroLinea>2</NumeroLinea> 
        _xtw.WriteElementString("NumeroLinea", NumLinea.ToString)

        ' The gap covers the whole quantity: list 10.00, net 8.00 and quantity 3 give (8 − 10) × 3
        ' = −6.00, rounded to 8 decimals. The line has no Quantita element, so the same figure is
        ' written as both PrezzoUnitario and PrezzoTotale.
        Dim dblDiffPrezzo As Decimal = Math.Round((PrezzoUnitarioNetto - PrezzoUnitario) * Quantita, 8)
        ' A negative gap is a discount (SC, description prefixed SCONTO); a zero or positive gap
        ' is an additional cost (AC, description prefixed COSTO AGGIUNTIVO).
        If dblDiffPrezzo < Decimal.Zero Then
            ' <TipoCessionePrestazione>SC</TipoCessionePrestazione>
            _xtw.WriteElementString("TipoCessionePrestazione", "SC")
            ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
            _xtw.WriteElementString("Descrizione", "SCONTO " & Descrizione.ToUpper.Trim)
        Else
            ' <TipoCessionePrestazione>AC</TipoCessionePrestazione>
            _xtw.WriteElementString("TipoCessionePrestazione", "AC")
            ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
            _xtw.WriteElementString("Descrizione", "COSTO AGGIUNTIVO " & Descrizione.ToUpper.Trim)
        End If

        ' <PrezzoUnitario>1.860000</PrezzoUnitario>
        _xtw.WriteElementString("PrezzoUnitario", dblDiffPrezzo.ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))

        ' <PrezzoTotale>0.93</PrezzoTotale>
        _xtw.WriteElementString("PrezzoTotale", dblDiffPrezzo.ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))

        ' <AliquotaIVA>22.00</AliquotaIVA>
        _xtw.WriteElementString("AliquotaIVA", AliquotaIVA.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
        ' <Natura>N2</Natura>
        If AliquotaIVA.Equals(Decimal.Zero) Then
            WriteNaturaElementString(CodNatura)
        End If

        ' </DettaglioLinee>
        _xtw.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Spreads the header's subtotal adjustment (ValCostiScontiSubTot) over the lines in proportion
    ''' to each line's gross total, and writes the resulting share as an SC or AC line.
    ''' </summary>
    Private Sub ExportCostoAggScontoSubTotale(NumLinea As Integer, TotaleMerce As Decimal, ValoreCostoAggSconto As Decimal,
                                              ImponibileRiga As Decimal, ImpostaRiga As Decimal,
                                              Quantita As Decimal, Descrizione As String,
                                              AliquotaIVA As Decimal, CodNatura As AliquoteIVA_FatturaPA_Natura)

        ' The gross line total is taxable plus tax, rounded to cents away from zero; for example
        ' 100.00 + 22.00 = 122.00.
        Dim TotaleRiga As Decimal = Math.Round(ImponibileRiga + ImpostaRiga, 2, MidpointRounding.AwayFromZero)
        ' The line's share is ValoreCostoAggSconto × TotaleRiga / TotaleMerce. With TotaleMerce
        ' 244.00, TotaleRiga 122.00 and an adjustment of −10.00 the share is −5.00, giving 117.00.
        ' That amount per unit goes through MathFunctions.MenoIVA with the line rate, is
        ' multiplied back by the quantity, and the line's taxable amount is subtracted. Decimal
        ' division throws on a zero TotaleMerce or Quantita, and Execute's per-document handler
        ' then logs the exception.
        Dim dblCostoAggScontoRiga As Decimal =
            Math.Round(MathFunctions.MenoIVA(((TotaleRiga + (ValoreCostoAggSconto * (TotaleRiga / TotaleMerce))) / Quantita), AliquotaIVA, 0) * Quantita - ImponibileRiga, 8)

        ' A share that rounds to exactly zero writes nothing. Otherwise the sign picks SC or AC as
        ' in ExportCostoAggScontoRiga, with a format that allows one optional decimal fewer.
        If dblCostoAggScontoRiga <> Decimal.Zero Then
            ' <DettaglioLinee>
            _xtw.WriteStartElement("DettaglioLinee")

            ' <NumeroLinea>2</NumeroLinea> 
            _xtw.WriteElementString("NumeroLinea", NumLinea.ToString)

            If dblCostoAggScontoRiga < Decimal.Zero Then
                ' <TipoCessionePrestazione>SC</TipoCessionePrestazione>
                _xtw.WriteElementString("TipoCessionePrestazione", "SC")
                ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                _xtw.WriteElementString("Descrizione", "SCONTO " & Descrizione.ToUpper.Trim)
            ElseIf dblCostoAggScontoRiga > Decimal.Zero Then
                ' <TipoCessionePrestazione>AC</TipoCessionePrestazione>
                _xtw.WriteElementString("TipoCessionePrestazione", "AC")
                ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                _xtw.WriteElementString("Descrizione", "COSTO AGGIUNTIVO " & Descrizione.ToUpper.Trim)
            End If

            ' <PrezzoUnitario>1.860000</PrezzoUnitario>
            _xtw.WriteElementString("PrezzoUnitario", dblCostoAggScontoRiga.ToString("##0.00#####", Globalization.CultureInfo.InvariantCulture))

            ' <PrezzoTotale>0.93</PrezzoTotale>
            _xtw.WriteElementString("PrezzoTotale", dblCostoAggScontoRiga.ToString("##0.00#####", Globalization.CultureInfo.InvariantCulture))

            ' <AliquotaIVA>22.00</AliquotaIVA>
            _xtw.WriteElementString("AliquotaIVA", AliquotaIVA.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
            ' <Natura>N2</Natura>
            If AliquotaIVA.Equals(Decimal.Zero) Then
                WriteNaturaElementString(CodNatura)
            End If

            ' </DettaglioLinee>
            _xtw.WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Writes every DettaglioLinee of the document plus an optional transport line. intNumLinea is
    ''' a running counter, raised once per source row and again for each extra-cost, discount-share
    ''' or transport line, and NumeroLinea is taken from this counter rather than from the stored
    ''' NumRiga.
    ''' </summary>
    Private Sub ExportDocVendRighe(DocVendTestata As DataRow, RigheDoc As DataTable, Optional ISDocRifat As Boolean = False)
        Using logDoc As New LogicaGestDoc(_DBParams)
            Dim dblPrezzo As Decimal
            Dim dblPrezzoNetto As Decimal
            Dim dblQuantita As Decimal
            Dim dblAliquotaIVA As Decimal
            ' Client flag marking the stored prices as already net of VAT; below, it decides
            ' whether sales-document prices go through MathFunctions.MenoIVA. Re-invoice lines
            ' ignore it.
            Dim flPrezziNettoIVA As Boolean = CBool(DocVendTestata.Item("Cliente_FLPrezziNettoIVA"))
            Dim intNumLinea As Integer = 0

            'Recupero eventuale Scostamento
            Dim dblValCostoScontoSubTot As Decimal = CDec(DocVendTestata.Item("ValCostiScontiSubTot"))
            ' Goods total computed by LogicaGestDoc from all the lines; it is the divisor of each
            ' subtotal share and the base of the percentage transport cost.
            Dim dblTotaleMerce As Decimal = logDoc.DocVend_ComputeTotaleMerce(RigheDoc)

            For Each RowRiga As DataRow In RigheDoc.Rows
                intNumLinea += 1

                ' Only Riga, Sconto and Note rows produce output here; any other CodTipo is
                ' skipped, though the counter has already been raised for it.
                Select Case CShort(RowRiga.Item("CodTipo"))
                    Case DocVendRiga_Tipo.Riga
                        ' Product lines whose taxable amount rounds to zero at 8 decimals are left
                        ' out entirely, together with their extra-cost and subtotal lines.
                        If Math.Round(CDec(RowRiga.Item("Imponibile")), 8) <> 0 Then
                            ' <DettaglioLinee>
                            _xtw.WriteStartElement("DettaglioLinee")

                            ' <NumeroLinea>2</NumeroLinea> 
                            _xtw.WriteElementString("NumeroLinea", intNumLinea.ToString)
                            ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                            _xtw.WriteElementString("Descrizione", PulisciTesto(RowRiga.Item("Descrizione").ToString).ToUpper.Trim)
                            ' <Quantita>1.00</Quantita>
                            dblQuantita = CDec(RowRiga.Item("QtaMisura"))
                            ' The quantity comes from QtaMisura and falls back to Quantita when
                            ' that is zero. Quantita is written as an absolute value, so a
                            ' negative quantity (a goods return) is shown through the sign of the
                            ' price instead.
                            If dblQuantita = 0 Then
                                dblQuantita = CDec(RowRiga.Item("Quantita"))
                            End If
                            _xtw.WriteElementString("Quantita", Math.Abs(dblQuantita).ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                            ' <UnitaMisura>CONF</UnitaMisura>
                            _xtw.WriteElementString("UnitaMisura", RowRiga.Item("SiglaUnitaMisura").ToString)

                            ' ***************************************************
                            ' Esporto SEMPRE prezzi comprensivi di E Tassa/Abuso
                            ' Prelevo e normalizzo i prezzi, che potrebbero comprendere imballo
                            dblAliquotaIVA = CDec(RowRiga.Item("AliquotaIVA"))
                            Dim flUMFLImballo As Boolean = CBool(RowRiga.Item("UnitaMisuraFLImballo"))

                            ' The source of the prices depends on the case: re-invoice lines and
                            ' clients with net-of-VAT prices use the stored values, while the
                            ' others go through MathFunctions.MenoIVA at 8 decimals with the
                            ' line's rate.
                            If ISDocRifat Then
                                dblPrezzoNetto = CDec(RowRiga.Item("PrezzoNetto"))
                                dblPrezzo = CDec(RowRiga.Item("Prezzo"))
                            Else
                                If flPrezziNettoIVA Then
                                    ' Prezzi per FatturaPA già al Netto di IVA
                                    ' !! I prezzi salvati per le DocVendRighe NON le rinormalizzo facendo il reverse (vedi DistinteCassa)
                                    dblPrezzoNetto = CDec(RowRiga.Item("PrezzoNetto"))
                                    dblPrezzo = CDec(RowRiga.Item("Prezzo"))
                                Else
                                    ' Prezzi NON al Netto di IVA: prima li tolgo IVA
                                    dblPrezzoNetto = MathFunctions.MenoIVA(CDec(RowRiga.Item("PrezzoNetto")), CDec(dblAliquotaIVA), 8)
                                    dblPrezzo = MathFunctions.MenoIVA(CDec(RowRiga.Item("Prezzo")), dblAliquotaIVA, 8)
                                End If
                            End If

                            ' NEW 2023.05.10
                            ' se la riga è di un imballo, moltiplico i prz per il n° pz/imballo
                            If flUMFLImballo Then
                                ' For package units the prices are per piece and are scaled up to
                                ' the package: 0.50 per piece with 12 pieces per package gives
                                ' 6.00. This happens after any MenoIVA step and before both the
                                ' main line and the extra-cost line use the prices.
                                Dim intPezziImballo As Integer = CInt(RowRiga.Item("PezziImballo"))
                                dblPrezzoNetto = dblPrezzoNetto * intPezziImballo
                                dblPrezzo = dblPrezzo * intPezziImballo
                            End If

                            ' NEW 2022.02.24: Se la qta del doc è negativa (Reso Merce) allora il prezzo unitario va reso NEGATIVO
                            ' Se il prezzo lo rendo negativo qui, poi lo trata come ScontoMaggiorazione negativo che diventa un MENO positivo
                            If dblQuantita >= Decimal.Zero Then
                                ' <PrezzoUnitario>1.860000</PrezzoUnitario>
                                _xtw.WriteElementString("PrezzoUnitario", dblPrezzo.ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                            Else
                                ' <PrezzoUnitario>-1.860000</PrezzoUnitario>
                                _xtw.WriteElementString("PrezzoUnitario", (Decimal.MinusOne * dblPrezzo).ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                            End If

                            ' Gestione Omaggio
                            Select Case CShort(RowRiga.Item("CodOmaggio"))
                                ' PrezzoTotale depends on whether the list and net prices differ.
                                ' When they are equal the stored Imponibile is written; when they
                                ' differ it is list price × signed quantity, and
                                ' ExportCostoAggScontoRiga below adds the difference. A return of
                                ' 2 pieces at 5.00 is written as Quantita 2.00 and PrezzoUnitario
                                ' −5.00, and with a price gap as PrezzoTotale −10.00.
                                Case DocVendRiga_TipoOmaggio.NO
                                    ' <PrezzoTotale>0.93</PrezzoTotale>
                                    If dblPrezzo = dblPrezzoNetto Then
                                        _xtw.WriteElementString("PrezzoTotale", Math.Round(CDec(RowRiga.Item("Imponibile")), 8).ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                                    Else
                                        _xtw.WriteElementString("PrezzoTotale", Math.Round(dblPrezzo * dblQuantita, 8).ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                                    End If

                                ' A fully free line keeps its PrezzoUnitario but gets a 100% SC
                                ' discount and a zero total; it never gets the extra-cost line,
                                ' which requires CodOmaggio NO.
                                Case DocVendRiga_TipoOmaggio.OmaggioCompleto
                                    ' <ScontoMaggiorazione>
                                    _xtw.WriteStartElement("ScontoMaggiorazione")
                                    ' <Tipo>SC</Tipo>
                                    _xtw.WriteElementString("Tipo", "SC")
                                    ' <Percentuale>100.00</Percentuale>
                                    _xtw.WriteElementString("Percentuale", "100.00")
                                    ' </ScontoMaggiorazione>
                                    _xtw.WriteEndElement()

                                    ' <PrezzoTotale>0.00</PrezzoTotale>
                                    _xtw.WriteElementString("PrezzoTotale", "0.00")
                            End Select

                            ' <AliquotaIVA>22.00</AliquotaIVA>
                            _xtw.WriteElementString("AliquotaIVA", dblAliquotaIVA.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
                            ' <Natura>N2</Natura>
                            If dblAliquotaIVA.Equals(Decimal.Zero) Then
                                ' Natura is read from the line's FatturaPA_CodNatura, and only for
                                ' zero-rate lines.
                                WriteNaturaElementString(CType(RowRiga.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                            End If

                            ' Dati Scontrino - !! SOLO se si tratta di un DocVend NON di un DocRifat
                            If Not ISDocRifat Then
                                ' Receipt references go only on sales documents, and only when the
                                ' line has a receipt (ID other than -1) of type FiscaleEmesso. The
                                ' fiscal number is written both as text and as a number with two
                                ' decimals.
                                If CLng(RowRiga.Item("IDScontrino")) <> -1 Then
                                    If CShort(RowRiga.Item("ScontrinoCodTipo")) = Scontrini.ScontrinoTipo.FiscaleEmesso Then
                                        ' <AltriDatiGestionali>
                                        _xtw.WriteStartElement("AltriDatiGestionali")

                                        ' <TipoDato>SCONTRINO</TipoDato>
                                        _xtw.WriteElementString("TipoDato", "SCONTRINO")

                                        ' <RiferimentoTesto>14</RiferimentoTesto>
                                        _xtw.WriteElementString("RiferimentoTesto", RowRiga.Item("ScontrinoNumFiscale").ToString)
                                        ' <RiferimentoNumero>5.00</RiferimentoNumero>
                                        _xtw.WriteElementString("RiferimentoNumero", CDec(RowRiga.Item("ScontrinoNumFiscale")).ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
                                        ' <RiferimentoData>2015-08-02</RiferimentoData>
                                        _xtw.WriteElementString("RiferimentoData", CDate(RowRiga.Item("ScontrinoInizio")).ToString("yyyy-MM-dd"))

                                        ' </AltriDatiGestionali>
                                        _xtw.WriteEndElement()
                                    End If
                                End If
                            End If

                            ' </DettaglioLinee>
                            _xtw.WriteEndElement()

                            ' NEW 2018.09.10
                            ' Gestione eventuale: Costo Aggiuntivo / Sconto
                            ' scelta strada: portare dentro un costo AGGIUNTIVO / SCONTO ad ogni singola riga 
                            If dblPrezzo <> dblPrezzoNetto AndAlso
                                CShort(RowRiga.Item("CodOmaggio")) = DocVendRiga_TipoOmaggio.NO Then
                                ' <DettaglioLinee>
                                intNumLinea += 1
                                ' Extra-cost or discount line for the list/net gap; it takes the
                                ' next line number and the same rate and nature as the product
                                ' line.
                                ExportCostoAggScontoRiga(intNumLinea, dblPrezzo, dblPrezzoNetto, dblQuantita, RowRiga.Item("Descrizione").ToString,
                                                         dblAliquotaIVA, CType(RowRiga.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                            End If

                            ' Gestione eventuale Scostamento di Riepilogo (SubTot)
                            If dblValCostoScontoSubTot <> Decimal.Zero Then
                                ' The subtotal share gets its own line after each product line.
                                ' The signed quantity is passed on, and
                                ' ExportCostoAggScontoSubTotale divides the gross amount by it.
                                intNumLinea += 1
                                ExportCostoAggScontoSubTotale(intNumLinea, dblTotaleMerce, dblValCostoScontoSubTot,
                                                              CDec(RowRiga.Item("Imponibile")), CDec(RowRiga.Item("Imposta")), dblQuantita, RowRiga.Item("Descrizione").ToString,
                                                              dblAliquotaIVA, CType(RowRiga.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                            End If
                        End If

                    ' Discount-type rows are written from their stored Imponibile alone. A
                    ' positive amount becomes a plain line with no TipoCessionePrestazione and
                    ' also gets a subtotal share with quantity 1. A negative amount becomes an SC
                    ' line with no subtotal share, and zero writes nothing.
                    Case DocVendRiga_Tipo.Sconto
                        Dim dblImponibileRiga As Decimal = Math.Round(CDec(RowRiga.Item("Imponibile")), 8)

                        If dblImponibileRiga > Decimal.Zero Then
                            ' <DettaglioLinee>
                            _xtw.WriteStartElement("DettaglioLinee")
                            ' <NumeroLinea>2</NumeroLinea> 
                            _xtw.WriteElementString("NumeroLinea", intNumLinea.ToString)
                            ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                            _xtw.WriteElementString("Descrizione", PulisciTesto(RowRiga.Item("Descrizione").ToString).ToUpper.Trim)
                            ' <AliquotaIVA>22.00</AliquotaIVA>
                            dblAliquotaIVA = CDec(RowRiga.Item("AliquotaIVA"))
                            ' <PrezzoUnitario>1.860000</PrezzoUnitario>
                            _xtw.WriteElementString("PrezzoUnitario", dblImponibileRiga.ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                            ' <PrezzoTotale>0.93</PrezzoTotale>
                            _xtw.WriteElementString("PrezzoTotale", dblImponibileRiga.ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                            ' <AliquotaIVA>22.00</AliquotaIVA>
                            _xtw.WriteElementString("AliquotaIVA", dblAliquotaIVA.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
                            ' <Natura>N2</Natura>
                            If dblAliquotaIVA.Equals(Decimal.Zero) Then
                                WriteNaturaElementString(CType(RowRiga.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                            End If
                            ' </DettaglioLinee>
                            _xtw.WriteEndElement()

                            ' Gestione eventuale Scostamento di Riepilogo (SubTot)
                            If dblValCostoScontoSubTot <> Decimal.Zero Then
                                intNumLinea += 1
                                ExportCostoAggScontoSubTotale(intNumLinea, dblTotaleMerce, dblValCostoScontoSubTot,
                                                              CDec(RowRiga.Item("Imponibile")), CDec(RowRiga.Item("Imposta")), 1, RowRiga.Item("Descrizione").ToString,
                                                              dblAliquotaIVA, CType(RowRiga.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                            End If

                        ElseIf dblImponibileRiga < Decimal.Zero Then
                            ' <DettaglioLinee>
                            _xtw.WriteStartElement("DettaglioLinee")
                            ' <NumeroLinea>2</NumeroLinea> 
                            _xtw.WriteElementString("NumeroLinea", intNumLinea.ToString)
                            ' <TipoCessionePrestazione>SC</TipoCessionePrestazione>
                            _xtw.WriteElementString("TipoCessionePrestazione", "SC")
                            ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                            _xtw.WriteElementString("Descrizione", PulisciTesto(RowRiga.Item("Descrizione").ToString).ToUpper.Trim)
                            ' <PrezzoUnitario>1.860000</PrezzoUnitario>
                            _xtw.WriteElementString("PrezzoUnitario", dblImponibileRiga.ToString("##0.00#####", Globalization.CultureInfo.InvariantCulture))
                            ' <PrezzoTotale>0.93</PrezzoTotale>
                            _xtw.WriteElementString("PrezzoTotale", dblImponibileRiga.ToString("##0.00#####", Globalization.CultureInfo.InvariantCulture))
                            ' <AliquotaIVA>22.00</AliquotaIVA>
                            dblAliquotaIVA = CDec(RowRiga.Item("AliquotaIVA"))
                            _xtw.WriteElementString("AliquotaIVA", dblAliquotaIVA.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
                            ' <Natura>N2</Natura>
                            If dblAliquotaIVA.Equals(Decimal.Zero) Then
                                WriteNaturaElementString(CType(RowRiga.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                            End If
                            ' </DettaglioLinee>
                            _xtw.WriteEndElement()
                        End If

                    ' Note rows become zero-value lines at a fixed 22.00 rate. When the document
                    ' has no 22% summary, ExportDocVendRiepilogoIVA adds a matching zero one, so
                    ' this rate still has a DatiRiepilogo.
                    Case DocVendRiga_Tipo.Note
                        ' <DettaglioLinee>
                        _xtw.WriteStartElement("DettaglioLinee")
                        ' <NumeroLinea>2</NumeroLinea> 
                        _xtw.WriteElementString("NumeroLinea", intNumLinea.ToString)
                        ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                        If ISDocRifat Then
                            ' In a re-invoice each note is prefixed with the supplier description
                            ' from the header, joined by " - ".
                            _xtw.WriteElementString("Descrizione", (PulisciTesto(DocVendTestata.Item("DescrForn").ToString) &
                                                                    " - " &
                                                                    PulisciTesto(RowRiga.Item("Descrizione").ToString)).ToUpper.Trim)
                        Else
                            _xtw.WriteElementString("Descrizione", PulisciTesto(RowRiga.Item("Descrizione").ToString).ToUpper.Trim)
                        End If

                        ' <PrezzoUnitario>0.00</PrezzoUnitario>
                        _xtw.WriteElementString("PrezzoUnitario", "0.00")
                        ' <PrezzoTotale>0.00</PrezzoTotale>
                        _xtw.WriteElementString("PrezzoTotale", "0.00")
                        ' <AliquotaIVA>22.00</AliquotaIVA>
                        _xtw.WriteElementString("AliquotaIVA", "22.00")

                        ' </DettaglioLinee>
                        _xtw.WriteEndElement()
                End Select
            Next

            ' NEW 2013.12.05
            ' CASO Spese Trasporto
            ' Scrivo SOLO se ci sono
            Dim decSpeseTrasportoVal As Decimal = CDec(DocVendTestata.Item("SpeseTrasportoVal"))
            ' Transport cost is a percentage of the goods total plus a fixed value, both taken
            ' from the header.
            Dim decSpeseTrasportoPerc As Decimal = CDec(DocVendTestata.Item("SpeseTrasportoPerc"))
            Dim decSpeseTrasportoIVA As Decimal = CDec(DocVendTestata.Item("SpeseTrasportoIVA"))

            Dim decSTRiga As Decimal = Decimal.Zero
            If decSpeseTrasportoPerc <> Decimal.Zero Then
                decSTRiga = Math.Round((dblTotaleMerce * decSpeseTrasportoPerc) / 100, 2, MidpointRounding.AwayFromZero)
            End If
            decSTRiga = decSTRiga + decSpeseTrasportoVal

            ' The line is written only for a positive total. Its amount goes through
            ' MathFunctions.MenoIVA with the transport rate, and the same value is written as both
            ' unit and total price.
            If decSTRiga > Decimal.Zero Then
                intNumLinea += 1

                ' <DettaglioLinee>
                _xtw.WriteStartElement("DettaglioLinee")
                ' <NumeroLinea>2</NumeroLinea> 
                _xtw.WriteElementString("NumeroLinea", intNumLinea.ToString)
                ' <Descrizione>DESCRIZIONE PRODOTTO</Descrizione>
                _xtw.WriteElementString("Descrizione", "Spese Trasporto")
                ' <PrezzoUnitario>1.860000</PrezzoUnitario>
                _xtw.WriteElementString("PrezzoUnitario", MathFunctions.MenoIVA(decSTRiga, decSpeseTrasportoIVA, 0).ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                ' <PrezzoTotale>0.93</PrezzoTotale>
                _xtw.WriteElementString("PrezzoTotale", MathFunctions.MenoIVA(decSTRiga, decSpeseTrasportoIVA, 0).ToString("##0.00######", Globalization.CultureInfo.InvariantCulture))
                ' <AliquotaIVA>22.00</AliquotaIVA>
                _xtw.WriteElementString("AliquotaIVA", decSpeseTrasportoIVA.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
                ' <Natura>N2</Natura>
                If decSpeseTrasportoIVA.Equals(Decimal.Zero) Then
                    ' Zero-rate transport takes its nature from the header's own column, not from
                    ' any line.
                    WriteNaturaElementString(CType(DocVendTestata.Item("SpeseTrasportoCodNaturaIVA"), AliquoteIVA_FatturaPA_Natura))
                End If

                ' </DettaglioLinee>
                _xtw.WriteEndElement()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes one DatiRiepilogo for each stored VAT summary row of the document, read in rate order
    ''' from the table that matches the document kind. It also adds a zero 22% summary for documents
    ''' that have Note lines and no 22% row.
    ''' </summary>
    Private Sub ExportDocVendRiepilogoIVA(DocVendTestata As DataRow, RigheDoc As DataTable,
                                          Optional ISDocRifat As Boolean = False)
        Dim decImponibile As Decimal
        Dim decImposta As Decimal
        Dim strNaturaAliquota As String
        Dim strFiltro As String
        Dim tblRiepiloghiIVA As DataTable

        If ISDocRifat Then
            Using DocRifatRiepiloghiIVA As New Doc.DocRifatRiepiloghiIVA(_DBParams)
                ' Re-invoice summaries are keyed by the positive re-invoice ID, so the negative
                ' header ID is flipped here.
                strFiltro = $"{Doc.DocRifatRiepiloghiIVA.FN.IDDocRifatTestata} = {-1 * CLng(DocVendTestata.Item("IDDocVendTestata"))}"
                tblRiepiloghiIVA = DocRifatRiepiloghiIVA.ItemList(Nothing, strFiltro, Doc.DocRifatRiepiloghiIVA.FN.Aliquota)
            End Using
        Else
            Using DocVendRiepiloghiIVA As New Doc.DocVendRiepiloghiIVA(_DBParams)
                strFiltro = $"{Doc.DocVendRiepiloghiIVA.FN.IDDocVendTestata} = {DocVendTestata.Item("IDDocVendTestata")}"
                tblRiepiloghiIVA = DocVendRiepiloghiIVA.ItemList(Nothing, strFiltro, Doc.DocVendRiepiloghiIVA.FN.Aliquota)
            End Using
        End If

        For Each RowRiepilogo As DataRow In tblRiepiloghiIVA.Rows
            decImponibile = CDec(RowRiepilogo.Item("Imponibile"))
            decImposta = CDec(RowRiepilogo.Item("Imposta"))
            ' Summary rows with a zero taxable amount are skipped; the rate is written with two
            ' decimals, and Natura only for a zero rate.
            If decImponibile <> Decimal.Zero Then
                ' <DatiRiepilogo>
                _xtw.WriteStartElement("DatiRiepilogo")

                ' <AliquotaIVA>22.00</AliquotaIVA>
                Dim Aliquota As Decimal =
                    CDec(RowRiepilogo.Item("Aliquota"))
                _xtw.WriteElementString("AliquotaIVA", Aliquota.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))

                ' <Natura>N2</Natura>
                If Aliquota.Equals(Decimal.Zero) Then
                    WriteNaturaElementString(CType(RowRiepilogo.Item("FatturaPA_CodNatura"), AliquoteIVA_FatturaPA_Natura))
                End If

                ' <ImponibileImporto>200.00</ImponibileImporto>
                _xtw.WriteElementString("ImponibileImporto", decImponibile.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))
                ' <Imposta>44.00</Imposta>
                _xtw.WriteElementString("Imposta", decImposta.ToString("##0.00", Globalization.CultureInfo.InvariantCulture))

                ' <EsigibilitaIVA>I</EsigibilitaIVA>
                Dim CodEsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA =
                    CType(
                        DocVendTestata.Item("Cliente_FatturaPA_CodEsigibilitaIVA"),
                        ClienteFatt_FatturaPA_EsigibilitaIVA)
                ' EsigibilitaIVA comes from the client: Immediata gives I, Differita gives D and
                ' ConScissionePagamenti gives S; any other value writes no element.
                Select Case CodEsigibilitaIVA
                    Case ClienteFatt_FatturaPA_EsigibilitaIVA.Immediata
                        _xtw.WriteElementString("EsigibilitaIVA", "I")
                    Case ClienteFatt_FatturaPA_EsigibilitaIVA.Differita
                        _xtw.WriteElementString("EsigibilitaIVA", "D")
                    Case ClienteFatt_FatturaPA_EsigibilitaIVA.ConScissionePagamenti
                        _xtw.WriteElementString("EsigibilitaIVA", "S")
                End Select

                ' <RiferimentoNormativo>Art. 10, comma 1, nn. da 3 a 6, 9 e 27 D.P.R. 633/1972 e successive modificazioni</RiferimentoNormativo>
                If Aliquota.Equals(Decimal.Zero) Then
                    ' A zero-rate summary carries its legal-reference text when the row has one,
                    ' uppercased and trimmed.
                    strNaturaAliquota = RowRiepilogo.Item("FatturaPA_RifNormativo").ToString.ToUpper.Trim
                    If Not String.IsNullOrEmpty(strNaturaAliquota) Then
                        _xtw.WriteElementString("RiferimentoNormativo", strNaturaAliquota)
                    End If
                End If

                ' </DatiRiepilogo>
                _xtw.WriteEndElement()
            End If
        Next

        ' Controllo: se non ho ESE 22% Imponibile 0, e se ci sono righe Note lo metto per evitare
        ' che DEVE esserci ALMENO UN <DatiRiepilogo> per ogni <DettaglioLinee>
        Dim rowsESE22 As DataRow() = tblRiepiloghiIVA.Select(
                                     $"{Doc.DocVendRiepiloghiIVA.FN.Aliquota} = 22")

        ' The zero 22% summary is added only when no summary row has rate 22 and the lines include
        ' at least one Note row, counted with DataTable.Compute on CodTipo.
        If rowsESE22.Length = 0 Then
            If CType(RigheDoc.Compute($"COUNT({DocVendRighe.FN.NumRiga})",
                                      $"{DocVendRighe.FN.CodTipo} = {CInt(DocVendRiga_Tipo.Note):D}"), Integer) > 0 Then
                ' <DatiRiepilogo>
                _xtw.WriteStartElement("DatiRiepilogo")

                ' <AliquotaIVA>22.00</AliquotaIVA>
                _xtw.WriteElementString("AliquotaIVA", "22.00")
                ' <ImponibileImporto>200.00</ImponibileImporto>
                _xtw.WriteElementString("ImponibileImporto", "0.00")
                ' <Imposta>44.00</Imposta>
                _xtw.WriteElementString("Imposta", "0.00")

                ' <EsigibilitaIVA>I</EsigibilitaIVA>
                Select Case CType(DocVendTestata.Item("Cliente_FatturaPA_CodEsigibilitaIVA"), ClienteFatt_FatturaPA_EsigibilitaIVA)
                    Case ClienteFatt_FatturaPA_EsigibilitaIVA.Immediata
                        _xtw.WriteElementString("EsigibilitaIVA", "I")
                    Case ClienteFatt_FatturaPA_EsigibilitaIVA.Differita
                        _xtw.WriteElementString("EsigibilitaIVA", "D")
                    Case ClienteFatt_FatturaPA_EsigibilitaIVA.ConScissionePagamenti
                        _xtw.WriteElementString("EsigibilitaIVA", "S")
                End Select

                ' </DatiRiepilogo>
                _xtw.WriteEndElement()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the temp XML with the FatturaElettronica library. On success it distributes the
    ''' file and marks the document as sent; on failure it keeps an EV_ copy and stores the error
    ''' list on the document. IDDoc is the positive ID of the sales document or re-invoice.
    ''' </summary>
    Private Sub ControllaDistribuisciFileXML(PuntoVendita As PuntiVendita.PuntoVendita,
                                             IDDoc As Long,
                                             TipoCliente As ClienteFatt_FatturaPA_Tipo,
                                             ProgressivoInvio As String,
                                             XMLTempFile As String,
                                             Optional ISDocRifat As Boolean = False)

        'Ripercorro i risultati prodotti
        ' Istanza della classe FatturaOrdinaria
        Dim objFattura As FatturaElettronica.Ordinaria.FatturaOrdinaria =
            FatturaElettronica.Ordinaria.FatturaOrdinaria.CreateInstance(
                If(TipoCliente = ClienteFatt_FatturaPA_Tipo.PrivatoConCF,
                   FatturaElettronica.Defaults.Instance.PubblicaAmministrazione,
                   FatturaElettronica.Defaults.Instance.Privati))

        'Ottengo File XML da quello riempito con le info recuperate da DB
        objFattura.ReadXml(XMLTempFile)

        ' Creo istanza del validatore
        Dim validator = New FatturaElettronica.Validators.FatturaOrdinariaValidator()

        ' Carico e validazione
        Dim result As ValidationResult = validator.Validate(objFattura)
        Dim strFileName As String
        ' On success the file name is built from the VAT number and the zero-padded send counter,
        ' plus the point-of-sale code when the schema-validation setting is 1. A counter of 1A
        ' then becomes 0000001A with the code, or 0001A without it.
        If result.IsValid Then
            ' Leggo C[onfigurazione x Validazione Schema XML prima dell'Invio
            Dim tinValidazioneXMLSchema As Short = _Configurazioni.GetValInt16(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_ValidazioneXMLSchema)
            If tinValidazioneXMLSchema = 1 Then
                ' IT<PIVA>_<CODICEFISCALEPV>_<PROGRESSIVO>.xml
                strFileName = String.Format("IT{0}_{1}_{2}.xml", PuntoVendita.PartitaIVA, PuntoVendita.Codice, ProgressivoInvio.PadLeft(8, "0"c))
            Else
                ' IT<PIVA>_<PROGRESSIVO5>.xml
                strFileName = String.Format("IT{0}_{1}.xml", PuntoVendita.PartitaIVA, ProgressivoInvio.PadLeft(5, "0"c))
            End If

            'Faccio Backup del file XML su path "Tmp" per Invio
            FileIO.FileSystem.CopyFile(XMLTempFile, Path.Combine(_strPathBackup, strFileName))

            'Copio file xml per il Commercialista
            Dim strPathPV As String = Path.Combine(_strPathCommercialista, PuntoVendita.PartitaIVA)
            ' The accountant copy goes under accountant path / VAT number / year and month name /
            ' VENDITA, with the whole path uppercased; the month name follows the current culture
            ' and the export time, not the document date.
            Dim strAnno As String = Now.ToString("yyyy MMMM")
            Dim strPathFinal As String = Path.Combine(Path.Combine(strPathPV, strAnno), "Vendita")
            strPathFinal = strPathFinal.ToUpper
            If Not Directory.Exists(strPathFinal) Then Directory.CreateDirectory(strPathFinal)
            ' FileSystem.CopyFile without overwrite throws when the target name already exists.
            ' The exception reaches Execute before the state update, so the document stays
            ' DaTrasmettere and is selected again on the next run.
            FileIO.FileSystem.CopyFile(XMLTempFile, Path.Combine(strPathFinal, strFileName))

            'Distribuisco File XML
            strPathFinal = _strPathTrasmissioni.ToLower.Replace("<piva>", PuntoVendita.PartitaIVA).Replace("<codpv>", PuntoVendita.Codice.PadLeft(8, "0"c))
            ' The transmission folder comes from the template: the whole path is lowercased, then
            ' <piva> and <codpv> are replaced by the VAT number and by the point-of-sale code
            ' padded to 8 characters. The temp file is moved, not copied, so it is gone once this
            ' step succeeds.
            If Not Directory.Exists(strPathFinal) Then Directory.CreateDirectory(strPathFinal)
            FileIO.FileSystem.MoveFile(XMLTempFile,
                                Path.Combine(strPathFinal, strFileName))

            'Se è un Documento di Acquisto allora aggiorno lo stato del DocVendTestata con StatoTrasmissione NonAncoraTrasmesso
            ' a NonAncoraTrasmesso e Progressivo Invio
            If ISDocRifat Then
                ' Only after the three file steps succeed is the document set to
                ' NonAncoraTrasmesso with its send counter, which takes it out of the
                ' DaTrasmettere selection.
                _DocRifatTestate.FatturaPA_SetInfoTrasmissione(IDDoc, FatturaPA_StatoTrasm.NonAncoraTrasmesso, ProgressivoInvio)
            Else
                _DocVendTestate.FatturaPA_SetInfoTrasmissione(IDDoc, FatturaPA_StatoTrasm.NonAncoraTrasmesso, ProgressivoInvio)
            End If
        Else
            ' Leggo C[onfigurazione x Validazione Schema XML prima dell'Invio
            Dim tinValidazioneXMLSchema As Short = _Configurazioni.GetValInt16(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_ValidazioneXMLSchema)
            ' Failure names repeat the success names with an EV_ prefix, and the file goes only to
            ' the backup folder.
            If tinValidazioneXMLSchema = 1 Then
                ' EV_IT<PIVA>_<CODICEFISCALEPV>_<PROGRESSIVO>.xml
                strFileName = String.Format("EV_IT{0}_{1}_{2}.xml", PuntoVendita.PartitaIVA, PuntoVendita.Codice, ProgressivoInvio.PadLeft(8, "0"c))

            Else
                ' EV_IT<PIVA>_<PROGRESSIVO5>.xml
                strFileName = String.Format("EV_IT{0}_{1}.xml", PuntoVendita.PartitaIVA, ProgressivoInvio.PadLeft(5, "0"c))
            End If

            'Faccio Backup del file XML anche in caso di Errore
            FileIO.FileSystem.CopyFile(XMLTempFile, Path.Combine(_strPathBackup, strFileName))

            'Se ci sono errori nel file XML, restituisco un errore dell'app
            Dim StrErrore As String = "Validazione Locale NON Superata:" & vbCrLf
            ' Each validation error adds one line, "code - message - property", to the text saved
            ' on the document.
            For Each Errore In result.Errors
                StrErrore += vbCrLf & Errore.ErrorCode & " - " & Errore.ErrorMessage & " - " & Errore.PropertyName
            Next
            If ISDocRifat Then
                _DocRifatTestate.FatturaPA_SetErroreValidazione(IDDoc, StrErrore)
            Else
                _DocVendTestate.FatturaPA_SetErroreValidazione(IDDoc, StrErrore)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Cleans free text: straight and curly apostrophes and &amp; become spaces; the euro sign, the
    ''' degree sign and double quotes are removed; an en dash becomes a hyphen. For example, L'ACQUA
    ''' &amp; CO becomes L ACQUA   CO. It calls Replace on its argument, so callers pass ToString
    ''' results rather than Nothing.
    ''' </summary>
    Private Function PulisciTesto(Testo As String) As String
        Return Testo.Replace("'", Space(1)).Replace("’", Space(1)).Replace("€", String.Empty).Replace("°", String.Empty).Replace("&", Space(1)).Replace("""", String.Empty).Replace("–", "-")
    End Function

    ''' <summary>
    ''' Returns the next send counter for a point of sale. When the point of sale reports -1, the
    ''' counter is the global FatturaElettronica setting plus one and that setting is updated: a
    ''' global 41 gives 42, which is stored. Otherwise the point of sale's own counter plus one is
    ''' stored back on it. The counter is taken before the XML is written, so a document that fails
    ''' later still uses up a number.
    ''' </summary>
    Private Function GetProgressivoInvio(IDPV As Integer) As Integer
        Dim lngProgressivoInvio As Integer =
            _PuntiVendita.GetFatturaPA_ProgressivoInvio(IDPV)

        If lngProgressivoInvio = -1 Then
            ' E' il primo doc di IDPV da trasmettere!
            ' Pesco il prossimo
            lngProgressivoInvio = _Configurazioni.GetValInt32(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_ProgressivoInvio) + 1

            ' Lo salvo x la prossima volta
            _Configurazioni.UpdNum(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_ProgressivoInvio, lngProgressivoInvio)
        Else
            ' *****************************************
            ' Ho già un progressivo x IDPV!
            lngProgressivoInvio = lngProgressivoInvio + 1

            ' Lo aggiorno x le prossime volte
            _PuntiVendita.UpdFatturaPA_ProgressivoInvio(IDPV, lngProgressivoInvio)
        End If

        Return lngProgressivoInvio
    End Function

    ''' <summary>
    ''' Builds and distributes the XML for one re-invoice in the same sequence as ExportDocVend. It
    ''' always writes TD01, reads its lines from DocRifatRighe and writes no DDT or delivery-address
    ''' data.
    ''' </summary>
    Private Sub ExportDocRifat(PuntoVendita As PuntiVendita.PuntoVendita,
                                DocRifatTestata As DataRow)
        ' Header rows carry the re-invoice ID with its sign flipped; flipping it back gives the ID
        ' used for the lines, the summaries lookup and the status update.
        Dim lngIDDocVendTestata As Long = -1 * CLng(DocRifatTestata.Item("IDDocVendTestata"))

        'Determino ProgressivoInvio
        Dim strProgressivoInvio As String = Stringhe.Base36Encode(GetProgressivoInvio(PuntoVendita.ID))

        'Creo istanza del Writer
        Dim strTempFile As String = FileIO.FileSystem.GetTempFileName
        ' The temp file comes from FileSystem.GetTempFileName and is written as UTF-8 without BOM,
        ' indented by two spaces, with double-quoted attributes; its path is kept for
        ' ControllaDistribuisciFileXML.
        _xtw = New XmlTextWriter(strTempFile, New UTF8Encoding(False)) With {
            .Formatting = Formatting.Indented,
            .Indentation = 2,
            .QuoteChar = Convert.ToChar(34)
        }

        _xtw.WriteStartDocument()

        ' <p:FatturaElettronica versione="FPR12" xmlns:ds="http://www.w3.org/2000/09/xmldsig#" xmlns:p="http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:schemaLocation="http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2 http://www.fatturapa.gov.it/export/fatturazione/sdi/fatturapa/v1.2/Schema_del_file_xml_FatturaPA_versione_1.2.xsd">
        _xtw.WriteStartElement("p:FatturaElettronica")
        ' versione is FPA12 for the PrivatoConCF client type and FPR12 otherwise. The namespace
        ' declarations are written as plain attributes on the prefixed root element.
        _xtw.WriteAttributeString("versione", If(CShort(DocRifatTestata.Item("Cliente_FatturaPA_CodTipo")) = ClienteFatt_FatturaPA_Tipo.PrivatoConCF,
                                                         "FPA12",
                                                         "FPR12"))
        _xtw.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
        _xtw.WriteAttributeString("xmlns:p", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")
        _xtw.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        _xtw.WriteAttributeString("xmlns:schemaLocation", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2 http://www.fatturapa.gov.it/export/fatturazione/sdi/fatturapa/v1.2/Schema_del_file_xml_FatturaPA_versione_1.2.xsd")

        ' <FatturaElettronicaHeader>
        _xtw.WriteStartElement("FatturaElettronicaHeader")
        ' The header helpers run in schema order: transmission data, seller, buyer, then the
        ' optional issuer block.
        ExportTrasmittente(PuntoVendita, DocRifatTestata, strProgressivoInvio)
        ExportCedentePrestatore(PuntoVendita)
        ExportCessionarioCommittente(DocRifatTestata)
        ExportSoggettoEmittente()
        ' </FatturaElettronicaHeader>
        _xtw.WriteEndElement()

        ' <FatturaElettronicaBody>
        _xtw.WriteStartElement("FatturaElettronicaBody")
        ' <DatiGenerali>
        _xtw.WriteStartElement("DatiGenerali")
        'Recupero RigheDoc
        Dim tblRigheDoc As DataTable =
            GetRigheDocRifat(lngIDDocVendTestata)
        ' The line rows are loaded before DatiGeneraliDocumento is written, but they are used only
        ' inside DatiBeniServizi.
        ExportDocVendDatiGen(DocRifatTestata, True)
        ' </DatiGenerali>
        _xtw.WriteEndElement()

        ' <DatiBeniServizi>
        _xtw.WriteStartElement("DatiBeniServizi")
        ' Lines first, then VAT summaries, both inside DatiBeniServizi and both in re-invoice
        ' mode.
        ExportDocVendRighe(DocRifatTestata, tblRigheDoc, True)
        ExportDocVendRiepilogoIVA(DocRifatTestata, tblRigheDoc, True)
        ' </DatiBeniServizi>
        _xtw.WriteEndElement()
        ' </FatturaElettronicaBody>
        _xtw.WriteEndElement()

        ' </p:FatturaElettronica>
        _xtw.WriteEndElement()

        ' The writer must be closed before validation so the temp file is complete and released;
        ' _xtw is then cleared for the next document.
        _xtw.Close()
        _xtw.Dispose()
        _xtw = Nothing

        'Controllo e distribuisco file XML Installando prima un Backup
        ControllaDistribuisciFileXML(PuntoVendita, lngIDDocVendTestata,
                                     CType(DocRifatTestata.Item("Cliente_FatturaPA_CodTipo"), ClienteFatt_FatturaPA_Tipo),
                                     strProgressivoInvio, strTempFile, True)
    End Sub

    ''' <summary>
    ''' Builds and distributes the XML for one sales document: counter, writer, header, DatiGenerali
    ''' with DDT references and delivery address, lines and summaries, then validation and routing.
    ''' </summary>
    Private Sub ExportDocVend(PuntoVendita As PuntiVendita.PuntoVendita,
                              DocVendTestata As DataRow)
        Dim lngIDDocVendTestata As Long = CLng(DocVendTestata.Item("IDDocVendTestata"))

        'Determino ProgressivoInvio
        Dim strProgressivoInvio As String = Stringhe.Base36Encode(GetProgressivoInvio(PuntoVendita.ID))

        'Creo istanza del Writer
        Dim strTempFile As String = FileIO.FileSystem.GetTempFileName
        _xtw = New XmlTextWriter(strTempFile, New UTF8Encoding(False)) With {
            .Formatting = Formatting.Indented,
            .Indentation = 2,
            .QuoteChar = Convert.ToChar(34)
        }

        _xtw.WriteStartDocument()

        ' <p:FatturaElettronica versione="FPR12" xmlns:ds="http://www.w3.org/2000/09/xmldsig#" xmlns:p="http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:schemaLocation="http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2 http://www.fatturapa.gov.it/export/fatturazione/sdi/fatturapa/v1.2/Schema_del_file_xml_FatturaPA_versione_1.2.xsd">
        _xtw.WriteStartElement("p:FatturaElettronica")
        ' versione is chosen by comparing the client-type column with a fixed numeric code: FPA12
        ' when they match, FPR12 otherwise.
        _xtw.WriteAttributeString("versione", If(CShort(DocVendTestata.Item("Cliente_FatturaPA_CodTipo")) = 2,
                                                         "FPA12",
                                                         "FPR12"))
        _xtw.WriteAttributeString("xmlns:ds", "http://www.w3.org/2000/09/xmldsig#")
        _xtw.WriteAttributeString("xmlns:p", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")
        _xtw.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        _xtw.WriteAttributeString("xmlns:schemaLocation", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2 http://www.fatturapa.gov.it/export/fatturazione/sdi/fatturapa/v1.2/Schema_del_file_xml_FatturaPA_versione_1.2.xsd")

        ' <FatturaElettronicaHeader>
        _xtw.WriteStartElement("FatturaElettronicaHeader")
        ExportTrasmittente(PuntoVendita, DocVendTestata, strProgressivoInvio)
        ExportCedentePrestatore(PuntoVendita)
        ExportCessionarioCommittente(DocVendTestata)
        ExportSoggettoEmittente()
        ' </FatturaElettronicaHeader>
        _xtw.WriteEndElement()

        ' <FatturaElettronicaBody>
        _xtw.WriteStartElement("FatturaElettronicaBody")
        ' <DatiGenerali>
        _xtw.WriteStartElement("DatiGenerali")
        'Recupero RigheDoc
        Dim tblRigheDoc As DataTable =
            GetRigheDocVend(lngIDDocVendTestata)
        ' DatiGeneraliDocumento, then one DatiDDT per linked document, then DatiTrasporto, all
        ' inside the open DatiGenerali element.
        ExportDocVendDatiGen(DocVendTestata)
        ExportDocVendRif(lngIDDocVendTestata, tblRigheDoc)
        ExportDatiTrasporto(DocVendTestata)
        ' </DatiGenerali>
        _xtw.WriteEndElement()

        ' <DatiBeniServizi>
        _xtw.WriteStartElement("DatiBeniServizi")
        ExportDocVendRighe(DocVendTestata, tblRigheDoc)
        ExportDocVendRiepilogoIVA(DocVendTestata, tblRigheDoc)
        ' </DatiBeniServizi>
        _xtw.WriteEndElement()
        ' </FatturaElettronicaBody>
        _xtw.WriteEndElement()

        ' </p:FatturaElettronica>
        _xtw.WriteEndElement()

        _xtw.Close()
        _xtw.Dispose()
        _xtw = Nothing

        'Controllo e distribuisco file XML Installando prima un Backup
        ControllaDistribuisciFileXML(PuntoVendita, lngIDDocVendTestata,
                                     CType(DocVendTestata.Item("Cliente_FatturaPA_CodTipo"), ClienteFatt_FatturaPA_Tipo),
                                     strProgressivoInvio, strTempFile, False)
    End Sub

    ''' <summary>
    ''' Runs one export pass. It creates the data components, reads the folder settings and creates
    ''' the missing folders. Then, for each export-enabled point of sale ordered by code, it exports
    ''' pending sales documents first and re-invoices second, and finally disposes the components.
    ''' </summary>
    Public Sub Execute()
        _PuntiVendita = New PuntiVendita(_DBParams)
        _Nazioni = New Nazioni(_DBParams, Enumerati.Lingua.Italiano, True)
        _Configurazioni = New Configurazioni(_DBParams)
        _DocVendTestate = New DocVendTestate(_DBParams)
        _DocVendRighe = New DocVendRighe(_DBParams)
        _DocRifatTestate = New DocRifatTestate(_DBParams)
        _DocRifatRighe = New DocRifatRighe(_DBParams)

        'Leggo Configurazione _strPathTrasmissioni e _strPathBackup
        _strPathTrasmissioni = _Configurazioni.GetValString(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_PathTrasmissioni)

        ' Backup files go to an Invio subfolder of the configured backup path, which is created
        ' when missing.
        _strPathBackup = Path.Combine(_Configurazioni.GetValString(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Fatt_PA_PathBackupEsportaz), "Invio")
        If Not Directory.Exists(_strPathBackup) Then Directory.CreateDirectory(_strPathBackup)

        'Leggo Configurazione _strPathCommercialista
        _strPathCommercialista = _Configurazioni.GetValString(Configurazioni.TipoConf.FatturaElettronica, Configurazioni.TipoDato.Esp_PathCommercialista)

        _strPathCommercialista = Path.Combine(_strPathCommercialista, "FatturaPA_Commercialista")
        If Not Directory.Exists(_strPathCommercialista) Then Directory.CreateDirectory(_strPathCommercialista)

        ' Scorro tutti i PV AbilitatiExport
        For Each IDPV In _PuntiVendita.GetItemIDs($"{PuntiVendita.FN.FatturaPA_FLAbilitaExport} = 1", PuntiVendita.FN.Codice, 0)
            ' Esporto gli Doc Non ancora trasmessi
            For Each rowDocVendTestata As DataRow In GetTestateDocVend(IDPV).Rows
                ' Each document is exported inside its own Try, so a failure is logged (the
                ' exception to the file log, the document ID to the database log) and the loop
                ' goes on. The point-of-sale record is fetched again with GetItem for every
                ' document.
                Try
                    ExportDocVend(_PuntiVendita.GetItem(IDPV), rowDocVendTestata)
                Catch ex As Exception
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, Nothing, ex, Nothing)
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Database, $"Errore esportazione FatturaPA IDDocVendTestata:{CLng(rowDocVendTestata.Item(DocVendTestate.FN.IDDocVendTestata))}", Nothing, Nothing)
                End Try
            Next

            'esportaz Doc Rifat
            For Each rowDocRifatTestata As DataRow In GetTestateDocRifat(IDPV).Rows
                ' Re-invoice failures are logged with the header's ID, which is negative for these
                ' rows.
                Try
                    ExportDocRifat(_PuntiVendita.GetItem(IDPV), rowDocRifatTestata)
                Catch ex As Exception
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.File, Nothing, ex, Nothing)
                    Log.WriteLog(Log.LevelType.Error, Log.LoggerType.Database, $"Errore esportazione FatturaPA IDDocRifatTestata:{CLng(rowDocRifatTestata.Item(DocVendTestate.FN.IDDocVendTestata))}", Nothing, Nothing)
                End Try
            Next

        Next

        ' The components are disposed and cleared, so a later Execute starts by creating new ones.
        _PuntiVendita.Dispose()
        _PuntiVendita = Nothing

        _Nazioni.Dispose()
        _Nazioni = Nothing

        _Configurazioni.Dispose()
        _Configurazioni = Nothing

        _DocVendTestate.Dispose()
        _DocVendTestate = Nothing

        _DocVendRighe.Dispose()
        _DocVendRighe = Nothing

        _DocRifatTestate.Dispose()
        _DocRifatTestate = Nothing

        _DocRifatRighe.Dispose()
        _DocRifatRighe = Nothing
    End Sub

    ''' <summary>
    ''' Stores only the connection parameters; nothing is opened until Execute runs.
    ''' </summary>
    Public Sub New(DBParams As DB.SqlServer.MSSqlServer.DBParams)

        _DBParams = DBParams
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Flag set by the first call to Dispose(Boolean); later calls find it already set.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Dispose(Boolean) only marks the instance as disposed; the data components are released
        ' at the end of Execute instead.
        If Not disposedValue Then

        End If
        disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
