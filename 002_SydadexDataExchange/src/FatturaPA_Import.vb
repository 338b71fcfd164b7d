' Imports supplier invoices in the Italian e-invoice XML format (plain .xml or signed .p7m) into
' the database, one store at a time. Execute creates the shared data-access objects and the
' working folders, then finds each store's invoice files and hands them one by one to Import.
' Import copies each file to a processing folder and parses it. It saves each invoice body as a
' header record with payment and line detail rows, then moves the source file into the
' accountant's folder for that store. Import uses the fields set up by Execute, so Execute is the
' only entry point, and it disposes those objects again before returning.
Imports System.IO
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports FatturaElettronica.Defaults
Imports FatturaElettronica.Extensions

''' <summary>
''' The data-access fields are null outside an Execute call. Execute creates them before any import
''' and disposes them at the end.
''' </summary>
Public Class FatturaPA_Import
    Implements IDisposable

    ''' <summary>
    ''' Connection parameters given to the constructor. Every data-access object that Execute
    ''' creates uses them.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams

    ''' <summary>
    ''' Used by Import to count stores that match the customer's VAT code and fiscal code. Execute
    ''' enumerates stores through a separate instance.
    ''' </summary>
    Private _PuntiVendita As Sydadex.Anag.PuntiVendita
    Private _Fornitori As Sydadex.Anag.Fornitori
    Private _FornSchemiPag As Sydadex.Contabilita.FornSchemiPag
    Private _Configurazioni As Sydadex.Settings.Configurazioni
    Private _FatturePA As Sydadex.Doc.FatturePA
    Private _FatturaPAPagamenti As Sydadex.Doc.FatturaPA_InfoPagamento
    Private _FatturaPARighe As Sydadex.Doc.FatturaPA_Righe
    Private _Nazioni As Sydadex.Anag.Nazioni

    ''' <summary>
    ''' Store whose folder is being scanned. Import reads its PartitaIVA to build the accountant
    ''' target folder, so each file is filed under the store it was found for.
    ''' </summary>
    Private _PuntoVendita As Sydadex.Anag.PuntiVendita.PuntoVendita

    ''' <summary>
    ''' Folder that receives a working copy of each file before parsing. Import parses that copy
    ''' rather than the source file.
    ''' </summary>
    Private _strPathElaborazione As String
    ''' <summary>
    ''' Root of the accountant folders. Import adds the store's VAT code, the month and "Acquisto"
    ''' below it.
    ''' </summary>
    Private _strPathCommercialista As String

    ''' <summary>
    ''' Handles one file end to end. Any exception is logged and swallowed, so Execute goes on with
    ''' the next file. On failure the delete at the end is never reached, so the source file stays
    ''' in the store folder and is picked up again on the next Execute.
    ''' </summary>
    Private Overloads Sub Import(ByVal FullFileName As String)

        Dim FatturaPA As New Sydadex.Doc.FatturePA.FatturaPA
        Dim FatturaPA_InfoPagamento As New Sydadex.Doc.FatturaPA_InfoPagamento.FatturaPA_InfoPagamento
        Dim FatturaPA_Riga As New Sydadex.Doc.FatturaPA_Righe.FatturaPARiga
        Dim strWhere As String
        ' The parsed document is created empty here and filled by ReadXml or ReadXmlSigned below.
        Dim _FatturaPA As FatturaElettronica.Ordinaria.FatturaOrdinaria = FatturaElettronica.Ordinaria.FatturaOrdinaria.CreateInstance(Instance.Privati)

        Try

            Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, $"Importazione file: {FullFileName}", Nothing, Nothing)

            ' The working copy keeps the source file name. Overwrite is on, so re-importing the
            ' same name replaces the earlier copy.
            Dim strFileIntoProcPath As String = Path.Combine(_strPathElaborazione, Path.GetFileName(FullFileName))

            File.Copy(FullFileName, strFileIntoProcPath, True)

            ' The extension is upper-cased, so ".xml" and ".XML" both match. Execute only passes
            ' .xml and .p7m files, so one of the two readers always runs.
            Select Case Path.GetExtension(strFileIntoProcPath).ToUpper()
                Case ".XML"
                    _FatturaPA.ReadXml(strFileIntoProcPath)
                Case ".P7M"
                    _FatturaPA.ReadXmlSigned(strFileIntoProcPath, False)
            End Select

            ' A file can carry several bodies under one header. Each body becomes its own invoice
            ' record, and every one of them gets the same transmitter, supplier and customer data.
            For Each _FatturaPA_Body In _FatturaPA.FatturaElettronicaBody

                ' The same object is reset for each body. After a match it is the object returned
                ' by GetItem, and that object is reset on the next pass.
                FatturaPA.SetDefault()

                ' Only TD01 to TD06 are mapped. Any other document type leaves CodTipo at whatever
                ' SetDefault set, and that value then takes part in the duplicate lookup below.
                Select Case _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.TipoDocumento

                    Case "TD01" : FatturaPA.CodTipo = Enumerati.FatturePA_Tipo.Fattura
                    Case "TD02" : FatturaPA.CodTipo = Enumerati.FatturePA_Tipo.Acconto_Anticipo
                    Case "TD03" : FatturaPA.CodTipo = Enumerati.FatturePA_Tipo.Acconto_Anticipo_Su_Parcella
                    Case "TD04" : FatturaPA.CodTipo = Enumerati.FatturePA_Tipo.NotaDiCredito
                    Case "TD05" : FatturaPA.CodTipo = Enumerati.FatturePA_Tipo.NotaDiDebito
                    Case "TD06" : FatturaPA.CodTipo = Enumerati.FatturePA_Tipo.Parcella

                End Select

                FatturaPA.Numero = _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Numero
                FatturaPA.Data = _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Data

                ' An invoice is identified by type, number, date and the supplier's VAT code. When
                ' a match exists, the stored record is reloaded so the fields below overwrite it and
                ' it is updated instead of inserted. When there is no match, ID stays -1,
                ' which selects AddItem when saving.
                FatturaPA.ID = _FatturePA.GetItemID(FatturaPA.CodTipo, FatturaPA.Numero, FatturaPA.Data, CType(_FatturaPA.FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdCodice)

                ' The loaded record replaces the local object. Every field assigned from here on
                ' overwrites the stored values, while fields the file does not set keep their
                ' stored content.
                If FatturaPA.ID <> -1 Then
                    FatturaPA = _FatturePA.GetItem(FatturaPA.ID)
                End If

                FatturaPA.Divisa = _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Divisa

                ' Emptied first so that several percentage discounts join with "+". For example,
                ' SC 10 followed by SC 5 gives "10+5". An amount discount or any MG entry keeps
                ' only the last value seen.
                FatturaPA.ScontoPerc = String.Empty
                For Each ScontoMaggiorazione In _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.ScontoMaggiorazione

                    Select Case ScontoMaggiorazione.Tipo.ToUpper()
                        Case "SC"
                            If ScontoMaggiorazione.Importo IsNot Nothing Then FatturaPA.ScontoVal = ScontoMaggiorazione.Importo
                            If ScontoMaggiorazione.Percentuale IsNot Nothing Then
                                If Not String.IsNullOrEmpty(FatturaPA.ScontoPerc) Then
                                    FatturaPA.ScontoPerc &= "+"
                                End If
                                FatturaPA.ScontoPerc &= ScontoMaggiorazione.Percentuale.ToString()
                            End If

                        Case "MG"
                            If ScontoMaggiorazione.Importo IsNot Nothing Then FatturaPA.MaggiorazioneVal = ScontoMaggiorazione.Importo
                            If ScontoMaggiorazione.Percentuale IsNot Nothing Then FatturaPA.MaggiorazionePerc = ScontoMaggiorazione.Percentuale
                    End Select

                Next

                ' Optional values are copied only when present, so on an update the stored total
                ' or rounding survives when the file omits it.
                If _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.ImportoTotaleDocumento IsNot Nothing Then
                    FatturaPA.ImportoTotale = _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.ImportoTotaleDocumento
                End If
                If _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Arrotondamento IsNot Nothing Then FatturaPA.Arrotondamento = _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Arrotondamento

                ' Multiple causale entries are joined with CRLF into one text. It is cleared first
                ' so that an updated record does not keep its old text.
                FatturaPA.Causale = String.Empty
                For Each Causale In _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Causale
                    If Not String.IsNullOrEmpty(FatturaPA.Causale) Then
                        FatturaPA.Causale &= vbCrLf
                    End If
                    FatturaPA.Causale &= Causale
                Next

                ' Case-insensitive: "SI" or "si" sets the flag to true, any other value sets it to
                ' false, and a missing element leaves it unchanged.
                If _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Art73 IsNot Nothing Then FatturaPA.FLArt73 = _FatturaPA_Body.DatiGenerali.DatiGeneraliDocumento.Art73.ToUpper().Equals("SI")

                ' Trasmissioni
                '-------------------------------------------------------
                With _FatturaPA.FatturaElettronicaHeader
                    ' Country codes are turned into nation IDs through _Nazioni. The transmitter
                    ' ID and the customer and supplier identities are cast to the library's common
                    ' types to reach their fields.
                    FatturaPA.Trasmittente_IDPaese = _Nazioni.GetItemID(CType(.DatiTrasmissione.IdTrasmittente, FatturaElettronica.Common.IdFiscaleIVA).IdPaese)
                    FatturaPA.Trasmittente_IDCodice = CType(.DatiTrasmissione.IdTrasmittente, FatturaElettronica.Common.IdFiscaleIVA).IdCodice
                    If .DatiTrasmissione.ContattiTrasmittente.Telefono IsNot Nothing Then FatturaPA.Trasmittente_Telefono = .DatiTrasmissione.ContattiTrasmittente.Telefono
                    If .DatiTrasmissione.ContattiTrasmittente.Email IsNot Nothing Then FatturaPA.Trasmittente_EMail = .DatiTrasmissione.ContattiTrasmittente.Email
                    FatturaPA.ProgressivoInvio = .DatiTrasmissione.ProgressivoInvio
                    FatturaPA.Destinatario_Codice = .DatiTrasmissione.CodiceDestinatario
                    If .DatiTrasmissione.PECDestinatario IsNot Nothing Then FatturaPA.Destinatario_IndirizzoPEC = .DatiTrasmissione.PECDestinatario

                    ' Cedente
                    '-------------------------------------------------------

                    FatturaPA.Cedente_IDPaese = _Nazioni.GetItemID(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdPaese)
                    FatturaPA.Cedente_IDCodice = CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdCodice
                    ' The supplier is looked up by the VAT code alone. When no supplier matches,
                    ' IDFornitore stays -1 and no payment scheme is assigned.
                    FatturaPA.IDFornitore = _Fornitori.GetItemID(FatturaPA.Cedente_IDCodice)
                    If FatturaPA.IDFornitore <> -1 Then
                        ' A credit note always takes the credit-note scheme, whatever the
                        ' supplier's own scheme is. Other types use the scheme stored on the
                        ' supplier.
                        FatturaPA.IDSchemaPagForn = If(FatturaPA.CodTipo = Sydadex.Base.Enumerati.FatturePA_Tipo.NotaDiCredito,
                                                           _FornSchemiPag.GetNoteCreditoItemID(),
                                                           _Fornitori.GetItemIDSchemaPagForn(FatturaPA.IDFornitore))
                        ' When neither lookup gives a scheme, the parameterless GetItemID supplies
                        ' a fallback, so a known supplier never ends with -1 here.
                        If FatturaPA.IDSchemaPagForn = -1 Then FatturaPA.IDSchemaPagForn = _FornSchemiPag.GetItemID()
                    End If
                    If CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).CodiceFiscale IsNot Nothing Then FatturaPA.Cedente_CodiceFiscale = CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).CodiceFiscale

                    ' A company has a Denominazione. When it is empty, the combined
                    ' surname-and-name of a person is used, so the name field is filled for either
                    ' kind of party.
                    FatturaPA.Cedente_Denominazione = If(String.IsNullOrEmpty(CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Denominazione),
                                                             CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).CognomeNome,
                                                             CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Denominazione)

                    If CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Nome IsNot Nothing Then FatturaPA.Cedente_Nome = CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Nome
                    If CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Cognome IsNot Nothing Then FatturaPA.Cedente_Cognome = CType(CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Cognome
                    If CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica.Titolo IsNot Nothing Then FatturaPA.Cedente_Titolo = CType(.CedentePrestatore.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica.Titolo

                    FatturaPA.Cedente_SedeIndirizzo = CType(.CedentePrestatore.Sede, FatturaElettronica.Common.Località).Indirizzo
                    FatturaPA.Cedente_SedeCAP = CType(.CedentePrestatore.Sede, FatturaElettronica.Common.Località).CAP
                    FatturaPA.Cedente_SedeComune = CType(.CedentePrestatore.Sede, FatturaElettronica.Common.Località).Comune
                    If CType(.CedentePrestatore.Sede, FatturaElettronica.Common.Località).Provincia IsNot Nothing Then FatturaPA.Cedente_SedeProvincia = CType(.CedentePrestatore.Sede, FatturaElettronica.Common.Località).Provincia
                    FatturaPA.Cedente_SedeIDNazione = _Nazioni.GetItemID(CType(.CedentePrestatore.Sede, FatturaElettronica.Common.Località).Nazione)

                    ' Committente
                    '-------------------------------------------------------
                    If CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdPaese IsNot Nothing Then FatturaPA.Committente_IDPaese = _Nazioni.GetItemID(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdPaese)
                    If CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdCodice IsNot Nothing Then FatturaPA.Committente_IDCodice = CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).IdFiscaleIVA.IdCodice
                    If CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).CodiceFiscale IsNot Nothing Then FatturaPA.Committente_CodiceFiscale = CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).CodiceFiscale

                    ' The store (IDPV) is linked only when the customer has a VAT code. Without
                    ' one, IDPV keeps its default or stored value.
                    If Not String.IsNullOrEmpty(FatturaPA.Committente_IDCodice) Then
                        ' Single quotes are doubled to keep the values valid SQL literals, so AB'C
                        ' becomes AB''C. The fiscal-code condition is added only when the file
                        ' carries a fiscal code.
                        strWhere = $"{_PuntiVendita.DBFieldNames.PartitaIVA} = '{FatturaPA.Committente_IDCodice.Replace("'", "''")}'" & If(String.IsNullOrEmpty(FatturaPA.Committente_CodiceFiscale), String.Empty, $" AND {_PuntiVendita.DBFieldNames.CodiceFiscale} = '{FatturaPA.Committente_CodiceFiscale.Replace("'", "''")}'")
                        Dim numPV As Integer = _PuntiVendita.Count(strWhere)

                        ' The link is set only on exactly one match. Zero or several stores with
                        ' the same codes leave IDPV unchanged rather than picking one.
                        If numPV.Equals(1) Then

                            FatturaPA.IDPV = _PuntiVendita.GetItemID(FatturaPA.Committente_IDCodice, FatturaPA.Committente_CodiceFiscale)
                        End If

                    End If

                    FatturaPA.Committente_Denominazione = If(String.IsNullOrEmpty(CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Denominazione),
                                                                 CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).CognomeNome,
                                                                 CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Denominazione)

                    If CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Nome IsNot Nothing Then FatturaPA.Committente_Nome = CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Nome
                    If CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Cognome IsNot Nothing Then FatturaPA.Committente_Cognome = CType(CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica, FatturaElettronica.Common.DenominazioneNomeCognome).Cognome
                    If CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica.Titolo IsNot Nothing Then FatturaPA.Committente_Titolo = CType(.CessionarioCommittente.DatiAnagrafici, FatturaElettronica.Common.DatiAnagrafici).Anagrafica.Titolo

                    FatturaPA.Committente_SedeIndirizzo = CType(.CessionarioCommittente.Sede, FatturaElettronica.Common.Località).Indirizzo
                    FatturaPA.Committente_SedeCAP = CType(.CessionarioCommittente.Sede, FatturaElettronica.Common.Località).CAP
                    FatturaPA.Committente_SedeComune = CType(.CessionarioCommittente.Sede, FatturaElettronica.Common.Località).Comune
                    If CType(.CessionarioCommittente.Sede, FatturaElettronica.Common.Località).Provincia IsNot Nothing Then FatturaPA.Committente_SedeProvincia = CType(.CessionarioCommittente.Sede, FatturaElettronica.Common.Località).Provincia
                    FatturaPA.Committente_SedeIDNazione = _Nazioni.GetItemID(CType(.CessionarioCommittente.Sede, FatturaElettronica.Common.Località).Nazione)

                    ' Importi
                    '-------------------------------------------------------
                    FatturaPA.ImponibileTotale = 0
                    ' Totals are rebuilt from the summary lines, not taken from the file. Two
                    ' summary lines with taxable amounts 100 and 50 and tax 22 and 5.5 give 150
                    ' and 27.5.
                    FatturaPA.ImpostaTotale = 0
                    For Each DatoRiepilogo In _FatturaPA_Body.DatiBeniServizi.DatiRiepilogo
                        FatturaPA.ImponibileTotale += DatoRiepilogo.ImponibileImporto
                        FatturaPA.ImpostaTotale += DatoRiepilogo.Imposta
                    Next

                End With

                ' Salvataggio della fattura
                '-------------------------------------------------------
                If FatturaPA.ID = -1 Then
                    ' The detail rows below take FatturaPA.ID, so the header is saved before any
                    ' payment or line row is written.
                    _FatturePA.AddItem(FatturaPA)
                Else
                    _FatturePA.UpdItem(FatturaPA)
                    ' On re-import the old payments and lines are removed first. The rows added
                    ' below then replace them instead of being appended twice.
                    _FatturaPAPagamenti.ClearAllRows(FatturaPA.ID)
                    _FatturaPARighe.ClearAllRows(FatturaPA.ID)
                End If

                ' Dettaglio
                '-------------------------------------------------------

                ' Pagamenti
                '-----------------------------------
                For Each DatiPagamento In _FatturaPA_Body.DatiPagamento
                    ' One payment row is written per DettaglioPagamento. The condition comes from
                    ' the DatiPagamento group that contains it.
                    For Each DettaglioPagamento In DatiPagamento.DettaglioPagamento

                        ' The same payment object is reused for every row. SetDefault clears
                        ' values from the previous row before the optional fields, which are
                        ' copied only when present.
                        FatturaPA_InfoPagamento.SetDefault()
                        FatturaPA_InfoPagamento.IDFatturaPA = FatturaPA.ID
                        ' Codes outside TP01 to TP03 leave CodCondizione at its SetDefault value.
                        ' The same goes for modes outside MP01 to MP22 in the next Select.
                        Select Case DatiPagamento.CondizioniPagamento.ToUpper()
                            Case "TP01" : FatturaPA_InfoPagamento.CodCondizione = Enumerati.FatturaPA_InfoPagamento_Condizioni.PagamentoAFunPagamento
                            Case "TP02" : FatturaPA_InfoPagamento.CodCondizione = Enumerati.FatturaPA_InfoPagamento_Condizioni.PagamentoRateale
                            Case "TP03" : FatturaPA_InfoPagamento.CodCondizione = Enumerati.FatturaPA_InfoPagamento_Condizioni.AnticipoDoc
                        End Select
                        If DettaglioPagamento.Beneficiario IsNot Nothing Then FatturaPA_InfoPagamento.Beneficiario = DettaglioPagamento.Beneficiario
                        Select Case DettaglioPagamento.ModalitaPagamento.ToUpper()
                            Case "MP01" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Contanti
                            Case "MP02" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.AssegnoBancarioLiberoIntrasferibile
                            Case "MP03" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.AssegnoCirolare
                            Case "MP04" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Caccidifondi
                            Case "MP05" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Bonifico
                            Case "MP06" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.AssegnoBancario
                            Case "MP07" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.BollettinoBancaPostale
                            Case "MP08" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.ManRID
                            Case "MP09" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.AccreditoSuContoBancoPosta
                            Case "MP10" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.BonificoBancoPosta
                            Case "MP11" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Sdd
                            Case "MP12" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Lottopagamento
                            Case "MP13" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.PresentazioneDominio
                            Case "MP14" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.SepaDirectDebit
                            Case "MP15" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.SepaDirectDebitB2B
                            Case "MP16" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Procedura
                            Case "MP17" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Vaglia
                            Case "MP18" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Posta
                            Case "MP19" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.Annullo
                            Case "MP20" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.SepaDirectDebitCore
                            Case "MP21" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.PagoPA
                            Case "MP22" : FatturaPA_InfoPagamento.CodModalita = Enumerati.FatturaPA_InfoPagamento_Modalita.IPTHiddenModeMBT
                        End Select
                        If DettaglioPagamento.DataRiferimentoTerminiPagamento IsNot Nothing Then FatturaPA_InfoPagamento.DataRifTermini = DettaglioPagamento.DataRiferimentoTerminiPagamento
                        If DettaglioPagamento.GiorniTerminiPagamento IsNot Nothing Then FatturaPA_InfoPagamento.GGTermini = DettaglioPagamento.GiorniTerminiPagamento
                        If DettaglioPagamento.DataScadenzaPagamento IsNot Nothing Then FatturaPA_InfoPagamento.DataScadenza = DettaglioPagamento.DataScadenzaPagamento
                        FatturaPA_InfoPagamento.Importo = DettaglioPagamento.ImportoPagamento
                        If DettaglioPagamento.IBAN IsNot Nothing Then FatturaPA_InfoPagamento.IBAN = DettaglioPagamento.IBAN
                        If DettaglioPagamento.ABI IsNot Nothing Then FatturaPA_InfoPagamento.ABI = DettaglioPagamento.ABI
                        If DettaglioPagamento.CAB IsNot Nothing Then FatturaPA_InfoPagamento.CAB = DettaglioPagamento.CAB
                        If DettaglioPagamento.ScontoPagamentoAnticipato IsNot Nothing Then FatturaPA_InfoPagamento.ScontoPagAnticipato = DettaglioPagamento.ScontoPagamentoAnticipato
                        If DettaglioPagamento.DataLimitePagamentoAnticipato IsNot Nothing Then FatturaPA_InfoPagamento.DataLimitePagAnticipato = DettaglioPagamento.DataLimitePagamentoAnticipato
                        If DettaglioPagamento.PenalitaPagamentiRitardati IsNot Nothing Then FatturaPA_InfoPagamento.PenalitaPagRitardato = DettaglioPagamento.PenalitaPagamentiRitardati
                        If DettaglioPagamento.DataDecorrenzaPenale IsNot Nothing Then FatturaPA_InfoPagamento.DataDecorrenzaPenale = DettaglioPagamento.DataDecorrenzaPenale
                        If DettaglioPagamento.CodicePagamento IsNot Nothing Then FatturaPA_InfoPagamento.Codice = DettaglioPagamento.CodicePagamento

                        ' Each payment row is inserted as new, because the old rows of this
                        ' invoice were cleared above when it already existed.
                        _FatturaPAPagamenti.AddItem(FatturaPA_InfoPagamento)

                    Next
                Next

                ' Righe
                '-----------------------------------

                For Each DatiOrdineAcquisto In _FatturaPA_Body.DatiGenerali.DatiOrdineAcquisto

                    ' Purchase order references and DDT references are stored first as
                    ' description-only rows, and the goods and service lines follow them in file
                    ' order.
                    FatturaPA_Riga.SetDefault()

                    FatturaPA_Riga.IDFatturaPA = FatturaPA.ID
                    ' The order reference is cast to the library's common document type to read
                    ' its number and date. The date is written as dd/MM/yyyy after "del".
                    FatturaPA_Riga.Descrizione = $"Riferimento Ordine Numero {CType(DatiOrdineAcquisto, FatturaElettronica.Common.DatiDocumento).IdDocumento} del {CType(DatiOrdineAcquisto, FatturaElettronica.Common.DatiDocumento).Data:dd/MM/yyyy} "

                    _FatturaPARighe.AddItem(FatturaPA_Riga)

                Next

                For Each DatiDDT In _FatturaPA_Body.DatiGenerali.DatiDDT

                    FatturaPA_Riga.SetDefault()

                    FatturaPA_Riga.IDFatturaPA = FatturaPA.ID
                    ' Same text pattern as the order rows, built from the DDT number and DDT date.
                    FatturaPA_Riga.Descrizione = $"Riferimento D.D.T. Numero {DatiDDT.NumeroDDT} del {DatiDDT.DataDDT:dd/MM/yyyy} "

                    _FatturaPARighe.AddItem(FatturaPA_Riga)

                Next

                ' One row per invoice line, filled from defaults and then from the line's optional
                ' fields.
                For Each DettaglioLinee In _FatturaPA_Body.DatiBeniServizi.DettaglioLinee

                    FatturaPA_Riga.SetDefault()

                    FatturaPA_Riga.IDFatturaPA = FatturaPA.ID

                    ' An EAN code goes to CodiceEAN and any other code type goes to CodiceArt.
                    ' When a line lists several codes of the same kind, the last one is kept.
                    For Each CodiceArticolo In DettaglioLinee.CodiceArticolo
                        Select Case CodiceArticolo.CodiceTipo.ToUpper()
                            Case "EAN" : FatturaPA_Riga.CodiceEAN = CodiceArticolo.CodiceValore
                            Case Else : FatturaPA_Riga.CodiceArt = CodiceArticolo.CodiceValore
                        End Select
                    Next

                    FatturaPA_Riga.Descrizione = DettaglioLinee.Descrizione
                    If DettaglioLinee.Quantita IsNot Nothing Then FatturaPA_Riga.Quantita = DettaglioLinee.Quantita
                    If DettaglioLinee.UnitaMisura IsNot Nothing Then FatturaPA_Riga.UnitaMisura = DettaglioLinee.UnitaMisura
                    If DettaglioLinee.DataInizioPeriodo IsNot Nothing Then FatturaPA_Riga.DataInizioPeriodo = DettaglioLinee.DataInizioPeriodo
                    If DettaglioLinee.DataFinePeriodo IsNot Nothing Then FatturaPA_Riga.DataFinePeriodo = DettaglioLinee.DataFinePeriodo
                    FatturaPA_Riga.PrezzoUnitario = DettaglioLinee.PrezzoUnitario
                    ' Line discounts follow the same rule as the document discount. Percentages
                    ' join with "+", while amounts and surcharges keep the last value.
                    For Each ScontoMaggiorazione In DettaglioLinee.ScontoMaggiorazione
                        Select Case ScontoMaggiorazione.Tipo.ToUpper()
                            Case "SC"
                                If ScontoMaggiorazione.Importo IsNot Nothing Then FatturaPA_Riga.ScontoVal = ScontoMaggiorazione.Importo
                                If ScontoMaggiorazione.Percentuale IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(FatturaPA_Riga.ScontoPerc) Then
                                        FatturaPA_Riga.ScontoPerc &= "+"
                                    End If
                                    FatturaPA_Riga.ScontoPerc &= ScontoMaggiorazione.Percentuale.ToString()
                                End If

                            Case "MG"
                                If ScontoMaggiorazione.Importo IsNot Nothing Then FatturaPA_Riga.MaggiorazioneVal = ScontoMaggiorazione.Importo
                                If ScontoMaggiorazione.Percentuale IsNot Nothing Then FatturaPA_Riga.MaggiorazionePerc = ScontoMaggiorazione.Percentuale
                        End Select
                    Next
                    FatturaPA_Riga.AliquotaIVA = DettaglioLinee.AliquotaIVA
                    FatturaPA_Riga.PrezzoTotale = DettaglioLinee.PrezzoTotale

                    _FatturaPARighe.AddItem(FatturaPA_Riga)

                Next

            Next

            ' Spostamento del file su una directory riservata al commercialista
            '------------------------------------------------------------
            Dim strPathCommercialista_PV As String = Path.Combine(_strPathCommercialista, _PuntoVendita.PartitaIVA)
            ' The path is base\VAT code\"yyyy MMMM" of the current date with the month name in the
            ' current culture\Acquisto. The whole path is upper-cased, so the folder is grouped by
            ' import month, not by invoice date.
            Dim strPathTarget As String = Path.Combine(Path.Combine(strPathCommercialista_PV, Now.ToString("yyyy MMMM")), "Acquisto").ToUpper()
            If Not Directory.Exists(strPathTarget) Then
                Directory.CreateDirectory(strPathTarget)
            End If


            ' The original file, not the working copy, goes to the accountant folder. Overwrite is
            ' on, so a file with the same name replaces the earlier one.
            FileIO.FileSystem.CopyFile(FullFileName, Path.Combine(strPathTarget, Path.GetFileName(FullFileName)), True)
            ' The source is deleted only after the copy succeeds, so an error in the copy leaves
            ' the file in place for the next run.
            File.Delete(FullFileName)

            ' gestione errori
            '------------------------------------------------------------
        Catch ex As Exception
            ' The message goes to the database log and the full exception to the system log.
            ' Neither is rethrown.
            Log.WriteLog(Log.LevelType.Error, Log.LoggerType.DB, ex.Message, Nothing, Nothing)
            Log.WriteLog(Log.LevelType.Error, Log.LoggerType.System, Nothing, ex, Nothing)
        End Try


    End Sub

    ''' <summary>
    ''' Sets up shared state, scans every store that is not an external warehouse, and imports its
    ''' files. The data-access objects are then disposed and the fields cleared, so any later run
    ''' must go through Execute again.
    ''' </summary>
    Public Sub Execute()

        ' Every object shares _DBParams. Import depends on all of these being created before the
        ' first file is processed.
        _PuntiVendita = New Sydadex.Anag.PuntiVendita(_DBParams)
        _Fornitori = New Sydadex.Anag.Fornitori(_DBParams)
        _FornSchemiPag = New Sydadex.Contabilita.FornSchemiPag(_DBParams)
        _Configurazioni = New Sydadex.Settings.Configurazioni(_DBParams)
        _FatturePA = New Sydadex.Doc.FatturePA(_DBParams)
        _FatturaPAPagamenti = New Sydadex.Doc.FatturaPA_InfoPagamento(_DBParams)
        _FatturaPARighe = New Sydadex.Doc.FatturaPA_Righe(_DBParams)
        _Nazioni = New Sydadex.Anag.Nazioni(_DBParams, Sydadex.Base.Enumerati.Lingua.IT, True)

        ' Parametri di elaborazione
        '--------------------------------------------------
        _strPathElaborazione = Path.Combine(_Configurazioni.GetValString(Sydadex.Settings.Configurazioni.TipoConf.PathConf, 59), "Ricezione")
        ' The folders are created when missing, so File.Copy into the processing folder and the
        ' later accountant copy do not fail for want of a directory.
        If Not Directory.Exists(_strPathElaborazione) Then
            Directory.CreateDirectory(_strPathElaborazione)
        End If

        _strPathCommercialista = _Configurazioni.GetValString(Sydadex.Settings.Configurazioni.TipoConf.PathConf, 28)
        ' A fixed "FatturaPA_Commercialista" subfolder is added under the configured path. Each
        ' store's VAT-code folder is created below it on demand in Import.
        _strPathCommercialista = Path.Combine(_strPathCommercialista, "FatturaPA_Commercialista")
        If Not Directory.Exists(_strPathCommercialista) Then
            Directory.CreateDirectory(_strPathCommercialista)
        End If

        Dim strPathFatturePA As String

        ' A separate store instance is used for enumeration, so the _PuntiVendita queries inside
        ' Import run on their own object. The nation table is loaded once and reused for every
        ' store.
        Using objPuntiVendita As New Sydadex.Anag.PuntiVendita(_DBParams),
                dtNazioni = _Nazioni.ItemList({_Nazioni.DBFieldNames.IDNazione,
                                                   _Nazioni.DBFieldNames.Sigla}, Nothing, Nothing, Nothing, Nothing)

            ' Only stores whose FLMagEsterno is 0 are scanned. _PuntoVendita is set before any of
            ' that store's files are imported.
            For Each PuntoVenditaID In objPuntiVendita.GetItemIDs($"{objPuntiVendita.DBFieldNames.FLMagEsterno} = 0", Nothing, 0)
                _PuntoVendita = objPuntiVendita.GetItem(PuntoVenditaID)
                ' The folder template is read again for each store.
                strPathFatturePA = _Configurazioni.GetValString(Sydadex.Settings.Configurazioni.TipoConf.PathConf, 61)
                ' The whole path is lower-cased before the "<piva>" placeholder is replaced, so
                ' the placeholder is matched in any case. The rest of the path is lower-cased too.
                strPathFatturePA = strPathFatturePA.ToLower.Replace("<piva>", _PuntoVendita.PartitaIVA)
                If Not Directory.Exists(strPathFatturePA) Then
                    Directory.CreateDirectory(strPathFatturePA)
                End If

                ' The file names are expected to start with a country code. Each nation code in
                ' the table is tried as a prefix in turn.
                For Each dr As DataRow In dtNazioni.Rows
                    ' With nation code IT the pattern is "IT*_?????.xml", which means exactly five
                    ' characters between the last underscore and ".xml". Files named in any other
                    ' way are not imported.
                    For Each FileName As String In FileIO.FileSystem.GetFiles(strPathFatturePA, FileIO.SearchOption.SearchTopLevelOnly, New String() {$"{dr("Sigla").ToString.ToUpper}*_?????.xml"})
                        Import(FileName)
                    Next
                    ' Signed files only need the country prefix and the .p7m extension, with no
                    ' five-character suffix rule.
                    For Each FileName As String In FileIO.FileSystem.GetFiles(strPathFatturePA, FileIO.SearchOption.SearchTopLevelOnly, New String() {$"{dr("Sigla").ToString.ToUpper}*.p7m"})
                        Import(FileName)
                    Next
                Next

            Next

        End Using

        ' Disposal happens here rather than in Dispose. If an exception escapes earlier in
        ' Execute, these objects are not released.
        _PuntiVendita.Dispose()
        _PuntiVendita = Nothing
        _Fornitori.Dispose()
        _Fornitori = Nothing
        _FornSchemiPag.Dispose()
        _FornSchemiPag = Nothing
        _Configurazioni.Dispose()
        _Configurazioni = Nothing
        _FatturePA.Dispose()
        _FatturePA = Nothing
        _FatturaPAPagamenti.Dispose()
        _FatturaPAPagamenti = Nothing
        _FatturaPARighe.Dispose()
        _FatturaPARighe = Nothing
        _Nazioni.Dispose()
        _Nazioni = Nothing

    End Sub

    ''' <summary>
    ''' Only stores the connection parameters. All data-access objects are created later by Execute.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
    End Sub

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call so that later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The disposing branch is empty, so Dispose releases nothing. The data-access objects are
        ' freed at the end of Execute instead.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(disposing As Boolean).
        Dispose(True)
        ' The class has no finalizer of its own, so this call only follows the standard Dispose
        ' pattern.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
