Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Testate con i campi FatturaPA_ della trasmissione allo SDI (vendita e rifatturazione).</summary>
    Public MustInherit Class DocFatturaPABase
        Inherits DocBase

        ''' <summary>
        ''' Each subclass passes its own ID column as IDField. The base receives it both as the ID
        ''' field and as the only element of the key array. SetColumns later builds its WHERE clause
        ''' on _IDField.
        ''' </summary>
        Protected Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, IDField As String)
            MyBase.New(DBParams, TableName, ViewName, IDField, {IDField})
        End Sub

        Public Sub FatturaPA_SetInfoTrasmissione(ID As Long, Stato As FatturaPA_StatoTrasm, ProgressivoInvio As String)
            ' State and progressive are written in one UPDATE. The field array and the values must
            ' stay in the same order, because SetColumns pairs them by position.
            SetColumns(ID, {"FatturaPA_CodStatoTrasm", "FatturaPA_ProgressivoInvio"}, Stato, ProgressivoInvio)
        End Sub

        Public Sub FatturaPA_SetErroreValidazione(ID As Long, Errore As String)
            ' Only the notes column changes. The transmission state and SDI identifier keep their
            ' values.
            SetColumns(ID, {"FatturaPA_NoteTrasm"}, Errore)
        End Sub

        Public Sub FatturaPA_SetInfoPortale(ID As Long, ProgressivoPortale As String)
            SetColumns(ID, {"FatturaPA_ProgressivoPortale"}, ProgressivoPortale)
        End Sub

        Public Sub FatturaPA_SetErroreSDI(ID As Long, IdentificativoSDI As String, Note As String)
            ' Writes the SDI identifier and the notes and leaves FatturaPA_CodStatoTrasm
            ' unchanged, so recording an SDI error does not move the state.
            SetColumns(ID, {"FatturaPA_IdentificativoSDI", "FatturaPA_NoteTrasm"}, IdentificativoSDI, Note)
        End Sub

        Public Sub FatturaPA_SetWarningSDI(ID As Long, IdentificativoSDI As String, Note As String)
            ' Same columns and same SQL as FatturaPA_SetErroreSDI. The two methods differ only in
            ' name, and neither touches the state.
            SetColumns(ID, {"FatturaPA_IdentificativoSDI", "FatturaPA_NoteTrasm"}, IdentificativoSDI, Note)
        End Sub

        Public Sub FatturaPA_SetTrasmOK(ID As Long, IdentificativoSDI As String, Note As String)
            ' The state is not a parameter: it is always set to RecapitataInvioSDI, together with
            ' the SDI identifier and notes.
            SetColumns(ID, {"FatturaPA_CodStatoTrasm", "FatturaPA_IdentificativoSDI", "FatturaPA_NoteTrasm"}, FatturaPA_StatoTrasm.RecapitataInvioSDI, IdentificativoSDI, Note)
        End Sub

        Protected Sub SetColumns(ID As Long, Fields As String(), ParamArray Values As Object())
            ' Field i becomes "F = @pi" and the ID is appended after Values as @p{Fields.Length}.
            ' For example, Fields {"A","B"}, values x, y and ID 5 give "UPDATE T SET A = @p0, B =
            ' @p1 WHERE key = @p2" with arguments x, y, 5. Values must count exactly
            ' Fields.Length, or the ID binds to the wrong placeholder. Field names go into the SQL
            ' text as written; only the values are parameters.
            Scalar($"UPDATE {_TableName} SET {String.Join(", ", Fields.Select(Function(F, i) $"{F} = @p{i}"))} WHERE {_IDField} = @p{Fields.Length}", Values.Concat({CObj(ID)}).ToArray())
        End Sub

    End Class

    ''' <summary>
    ''' Testate dei documenti di vendita (tabella DocVendTestata). La vista viewDocVendTestata aggiunge
    ''' i codici delle anagrafiche e le testate di rifatturazione (DocRifatTestata) con ID negativo.
    ''' </summary>
    Public Class DocVendTestate
        Inherits DocFatturaPABase

        ''' <summary>
        ''' Four field-to-column pairs shared by the base (through _Renames) and DataRow2Item.
        ''' PrezziNettoIVA is read from the view's Cliente_FLPrezziNettoIVA column, and DataCons
        ''' from DataConsegna.
        ''' </summary>
        Friend Shared ReadOnly Renames As New Dictionary(Of String, String) From {
            {"IsDocRif", "FLIsDocRif"}, {"IsDocEComm", "FLIsDocEComm"}, {"DataCons", "DataConsegna"}, {"PrezziNettoIVA", "Cliente_FLPrezziNettoIVA"}}

        ''' <summary>
        ''' Column names as constants, for callers that build filters or read DataTable columns
        ''' without literal strings.
        ''' </summary>
        Public Class Columns
            Public Const IDDocVendTestata = "IDDocVendTestata", IDPV = "IDPV", CodPV = "CodPV", CodTipo = "CodTipo", Numero = "Numero",
                Data = "Data", Imponibile = "Imponibile", IDClienteFatt = "IDClienteFatt", FLEsportato = "FLEsportato",
                FLExpClienteFatt = "FLExpClienteFatt", FatturaPA_CodStatoTrasm = "FatturaPA_CodStatoTrasm"
        End Class

        ''' <summary>
        ''' FN adds nothing. Columns.X and FN.X are the same constant, so either name can be used.
        ''' </summary>
        Public Class FN
            Inherits Columns
        End Class

        ''' <summary>
        ''' Fields are filled by name from view columns, except the four pairs in Renames. This
        ''' includes the Cod* and SiglaNazione fields that sit alongside the ID fields.
        ''' </summary>
        Public Structure DocVendTestata
            Dim ID As Long
            Dim IDPV As Integer
            Dim CodTipo As DocVendTestata_Tipo
            Dim CodStato As DocVendTestata_Stato
            Dim Numero As Long
            Dim Suffisso As String
            Dim Data As Date
            Dim DataMov As Date
            Dim IDClienteFatt As Integer
            Dim IDClienteFattDest As Integer
            Dim IDSchemaPagClienteFatt As Integer
            Dim IDVettore As Integer
            Dim IDPVRitiro As Integer
            Dim Cliente_Nominativo As String
            Dim Cliente_Cognome As String
            Dim Cliente_Indirizzo As String
            Dim Cliente_Citta As String
            Dim Cliente_Provincia As String
            Dim Cliente_CAP As String
            Dim Cliente_IDNazione As Integer
            Dim Cliente_PartitaIVA As String
            Dim Cliente_CodiceFiscale As String
            Dim Cliente_IndirizzoEMail As String
            Dim Cliente_Telefono As String
            Dim Cliente_FatturaPA_CodTipo As ClienteFatt_FatturaPA_Tipo
            Dim Cliente_FatturaPA_IDNazione As Integer
            Dim Cliente_FatturaPA_Codice As String
            Dim Cliente_FatturaPA_CodEsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA
            Dim Cliente_FatturaPA_IndirizzoPEC As String
            Dim ClienteDest_Nominativo As String
            Dim ClienteDest_Indirizzo As String
            Dim ClienteDest_Citta As String
            Dim ClienteDest_Provincia As String
            Dim ClienteDest_CAP As String
            Dim ClienteDest_IndirizzoEMail As String
            Dim ClienteDest_Telefono As String
            Dim CodAspettoBeni As DocVendTestata_AspettoBeni
            Dim CodTipoPorto As DocVendTestata_Porto
            Dim CodTipoTrasporto As DocVendTestata_TipoTrasporto
            Dim DataTrasporto As Date
            Dim DataCons As Date
            Dim NumColli As Integer
            Dim Peso As Decimal
            Dim Imponibile As Decimal
            Dim Imposta As Decimal
            Dim Acconto As Decimal
            Dim SubTotCostoAggPerc As Decimal
            Dim SubTotCostoAggVal As Decimal
            Dim SubTotScontoPerc As Decimal
            Dim SubTotScontoVal As Decimal
            Dim SpeseTrasportoPerc As Decimal
            Dim SpeseTrasportoVal As Decimal
            Dim SpeseTrasportoIVA As Decimal
            Dim IsDocRif As Boolean
            Dim IsDocEComm As Boolean
            Dim FatturaPA_CodStatoTrasm As FatturaPA_StatoTrasm
            Dim FatturaPA_ProgressivoInvio As String
            Dim FatturaPA_ProgressivoPortale As String
            Dim FatturaPA_IdentificativoSDI As String
            Dim FatturaPA_NoteTrasm As String
            Dim Nota As String
            Dim CodPV As String
            Dim CodClienteFatt As String
            Dim CodClienteFattModPag As String
            Dim CodVettore As String
            Dim CodPVRitiro As String
            Dim Cliente_SiglaNazione As String
            Dim Cliente_FatturaPA_SiglaNazione As String
            Dim PrezziNettoIVA As Boolean

            Public Sub SetDefault()
                ' Data and DataMov both default to today. IDs start at -1 and enums at their zero
                ' value through Nothing.
                ID = -1 : IDPV = -1 : CodTipo = Nothing : CodStato = Nothing : Numero = 0 : Suffisso = "" : Data = Now.Date : DataMov = Now.Date
                IDClienteFatt = -1 : IDClienteFattDest = -1 : IDSchemaPagClienteFatt = -1 : IDVettore = -1 : IDPVRitiro = -1 : Cliente_Nominativo = ""
                Cliente_Cognome = "" : Cliente_Indirizzo = "" : Cliente_Citta = "" : Cliente_Provincia = "" : Cliente_CAP = "" : Cliente_IDNazione = -1
                Cliente_PartitaIVA = "" : Cliente_CodiceFiscale = "" : Cliente_IndirizzoEMail = "" : Cliente_Telefono = "" : Cliente_FatturaPA_CodTipo = Nothing
                Cliente_FatturaPA_IDNazione = -1 : Cliente_FatturaPA_Codice = "" : Cliente_FatturaPA_CodEsigibilitaIVA = Nothing
                Cliente_FatturaPA_IndirizzoPEC = "" : ClienteDest_Nominativo = "" : ClienteDest_Indirizzo = "" : ClienteDest_Citta = ""
                ClienteDest_Provincia = "" : ClienteDest_CAP = "" : ClienteDest_IndirizzoEMail = "" : ClienteDest_Telefono = ""
                ' DataTrasporto and DataCons get 1/1/1900 instead of the Date default (year 1),
                ' which falls outside the SQL Server datetime range.
                CodAspettoBeni = Nothing : CodTipoPorto = Nothing : CodTipoTrasporto = Nothing : DataTrasporto = #1/1/1900# : DataCons = #1/1/1900#
                NumColli = 0 : Peso = 0 : Imponibile = 0 : Imposta = 0 : Acconto = 0 : SubTotCostoAggPerc = 0 : SubTotCostoAggVal = 0
                SubTotScontoPerc = 0 : SubTotScontoVal = 0 : SpeseTrasportoPerc = 0 : SpeseTrasportoVal = 0 : SpeseTrasportoIVA = 0
                IsDocRif = False : IsDocEComm = False : FatturaPA_CodStatoTrasm = Nothing : FatturaPA_ProgressivoInvio = "" : FatturaPA_ProgressivoPortale = ""
                FatturaPA_IdentificativoSDI = "" : FatturaPA_NoteTrasm = "" : Nota = "" : CodPV = "" : CodClienteFatt = "" : CodClienteFattModPag = ""
                CodVettore = "" : CodPVRitiro = "" : Cliente_SiglaNazione = "" : Cliente_FatturaPA_SiglaNazione = "" : PrezziNettoIVA = False
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Goes through DocFatturaPABase, which builds the key array from the ID column.
            ' _Renames then shares the header pairs with the base.
            MyBase.New(DBParams, "DocVendTestata", "viewDocVendTestata", "IDDocVendTestata")
            _Renames = Renames
        End Sub

        ''' <summary>Documento del PV con tipo, numero, suffisso e data; -1 se non c'è.</summary>
        Public Function GetItemID(IDPV As Integer, CodTipo As DocVendTestata_Tipo, Numero As Long, Suffisso As String, Data As Date) As Long
            ' Data.Date drops the time. The five arguments bind in order to @p0..@p4, with CodTipo
            ' passed as its enum value.
            Return FindID("IDPV = @p0 AND CodTipo = @p1 AND Numero = @p2 AND Suffisso = @p3 AND Data = @p4", IDPV, CodTipo, Numero, Suffisso, Data.Date)
        End Function

        ''' <summary>Documento del PV con tipo, numero e data (qualunque suffisso); -1 se non c'è.</summary>
        Public Function GetItemID(IDPV As Integer, CodTipo As DocVendTestata_Tipo, Numero As Long, Data As Date) As Long
            ' Without Suffisso, documents that differ only in suffix all satisfy the filter, and
            ' FindID picks the ID returned.
            Return FindID("IDPV = @p0 AND CodTipo = @p1 AND Numero = @p2 AND Data = @p3", IDPV, CodTipo, Numero, Data.Date)
        End Function

        ''' <summary>
        ''' Fattura (o rifatturazione, con ID negativo) emessa dal PV con questa partita IVA o codice
        ''' fiscale, con numero, suffisso e data; 0 se non c'è.
        ''' </summary>
        Public Function GetItemID(IDFiscaleIVA As String, CodiceFiscale As String, Numero As Long, Suffisso As String, Data As Date) As Long
            ' Matches the issuing point of sale through PuntoVendita by either fiscal code.
            ' Nothing inputs become "", so no parameter is null. If one code is "", any point of
            ' sale whose stored value is also "" satisfies that side of the OR. TOP 1 has no ORDER
            ' BY, so SQL Server picks the row among several matches.
            Dim V = Scalar("SELECT TOP 1 D.IDDocVendTestata FROM viewDocVendTestata D JOIN PuntoVendita P ON P.IDPV = D.IDPV " &
                           "WHERE (P.PartitaIVA = @p0 OR P.CodiceFiscale = @p1) AND D.Numero = @p2 AND D.Suffisso = @p3 AND D.Data = @p4",
                           If(IDFiscaleIVA, ""), If(CodiceFiscale, ""), Numero, If(Suffisso, ""), Data.Date)
            ' Both Nothing (no row) and DBNull give 0, not the -1 of the FindID overloads. Callers
            ' must test for 0 here. A negative result is a re-invoice header from the view.
            Return If(V Is Nothing OrElse IsDBNull(V), 0L, CLng(V))
        End Function

        ''' <summary>Fattura (rifatturazione con ID negativo) trasmessa con questo progressivo d'invio; 0 se non c'è.</summary>
        Public Function FatturaPA_GetItemID(ProgressivoInvio As String) As Long
            ' Same 0-on-absence rule as the fiscal-code lookup. The progressive is compared as an
            ' exact string.
            Dim V = Scalar("SELECT TOP 1 IDDocVendTestata FROM viewDocVendTestata WHERE FatturaPA_ProgressivoInvio = @p0", ProgressivoInvio)
            Return If(V Is Nothing OrElse IsDBNull(V), 0L, CLng(V))
        End Function

        Public Function GetItem(ID As Long, Optional Lingua As Lingua = Nothing) As DocVendTestata
            Return ReadItem(Of DocVendTestata)(ID)
        End Function

        Public Function DataRow2Item(Row As DataRow) As DocVendTestata
            Return Row2Item(Of DocVendTestata)(Row, "IDDocVendTestata", Renames)
        End Function

        Public Sub AddItem(ByRef Item As DocVendTestata)
            ' ByRef, so the new ID from InsertItem is written back into the caller's structure.
            Item.ID = InsertItem(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As DocVendTestata)
            UpdateItem(Item)
        End Sub

        ''' <summary>Documenti (DDT) a cui rimandano le righe del documento.</summary>
        Public Function ItemListDocRif(IDDocVendTestata As Long) As DataTable
            ' The subquery gathers IDDocVendTestataRif from every line of the document. IN keeps
            ' each referenced document once, even if many lines point to it. The result is sorted
            ' by date, then number.
            Return Query("SELECT IDDocVendTestata, Numero, Suffisso, Data FROM viewDocVendTestata WHERE IDDocVendTestata IN " &
                         "(SELECT IDDocVendTestataRif FROM DocVendRiga WHERE IDDocVendTestata = @p0) ORDER BY Data, Numero", IDDocVendTestata)
        End Function

        Public Sub SetFlagEsportato(ID As Long)
            ' Thin wrapper over the inherited SetExportFlag, so FLEsportato is set by the base.
            SetExportFlag(ID)
        End Sub

        Public Sub SetFlagExpClienteFatt(ID As Long)
            ' The column name and the WHERE text go to SetFlag. The ID binds to @p0 in that text.
            SetFlag("FLExpClienteFatt", "IDDocVendTestata = @p0", ID)
        End Sub

        ''' <summary>Info FatturaPA inviata al punto vendita: toglie FLEsportaInfoFatturaPA (ExportInfoFatturePACentralizzazione seleziona = 1).</summary>
        Public Sub SetEsportaInfoFatturaPAFlag(ID As Long)
            ' Uses SetColumns, so the ID binds to @p1 after the single False value.
            SetColumns(ID, {"FLEsportaInfoFatturaPA"}, False)
        End Sub

        ''' <summary>Dati di trasmissione e del cliente ricevuti dalla sede (record 82).</summary>
        Public Sub FatturaPA_UpdateInfo(ID As Long, Stato As FatturaPA_StatoTrasm, ProgressivoPortale As String, IdentificativoSDI As String, NoteTrasm As String,
                                        Nominativo As String, Cognome As String, Indirizzo As String, Citta As String, Provincia As String, CAP As String,
                                        IDNazione As Integer, IndirizzoEMail As String, Telefono As String, FatturaPA_CodTipo As ClienteFatt_FatturaPA_Tipo,
                                        FatturaPA_IDNazione As Integer, FatturaPA_Codice As String, FatturaPA_CodEsigibilitaIVA As ClienteFatt_FatturaPA_EsigibilitaIVA,
                                        FatturaPA_IndirizzoPEC As String)
            ' Eighteen columns and eighteen values, paired by position, with the ID bound as @p18.
            ' To add a column, add it and its value at the same position, or every following value
            ' shifts onto the wrong column. FatturaPA_ProgressivoInvio is not touched.
            SetColumns(ID, {"FatturaPA_CodStatoTrasm", "FatturaPA_ProgressivoPortale", "FatturaPA_IdentificativoSDI", "FatturaPA_NoteTrasm",
                "Cliente_Nominativo", "Cliente_Cognome", "Cliente_Indirizzo", "Cliente_Citta", "Cliente_Provincia", "Cliente_CAP", "Cliente_IDNazione",
                "Cliente_IndirizzoEMail", "Cliente_Telefono", "Cliente_FatturaPA_CodTipo", "Cliente_FatturaPA_IDNazione", "Cliente_FatturaPA_Codice",
                "Cliente_FatturaPA_CodEsigibilitaIVA", "Cliente_FatturaPA_IndirizzoPEC"},
                Stato, ProgressivoPortale, IdentificativoSDI, NoteTrasm, Nominativo, Cognome, Indirizzo, Citta, Provincia, CAP, IDNazione,
                IndirizzoEMail, Telefono, FatturaPA_CodTipo, FatturaPA_IDNazione, FatturaPA_Codice, FatturaPA_CodEsigibilitaIVA, FatturaPA_IndirizzoPEC)
        End Sub

    End Class

    ''' <summary>Righe dei documenti di vendita (tabella DocVendRiga, vista viewDocVendRiga con i dati di articolo, IVA, scontrino e documento di riferimento).</summary>
    Public Class DocVendRighe
        Inherits DocRigheBase

        ''' <summary>
        ''' The structure field TipoOmaggio is read from and written to the column CodOmaggio.
        ''' </summary>
        Friend Shared ReadOnly Renames As New Dictionary(Of String, String) From {{"TipoOmaggio", "CodOmaggio"}}

        ''' <summary>
        ''' Line column names as constants. The DocRif* entries carry data of the referenced
        ''' document.
        ''' </summary>
        Public Class Columns
            Public Const IDDocVendTestata = "IDDocVendTestata", NumRiga = "NumRiga", CodTipo = "CodTipo", IDArt = "IDArt", CodArt = "CodArt",
                Descrizione = "Descrizione", Quantita = "Quantita", QtaMisura = "QtaMisura", PezziImballo = "PezziImballo", Prezzo = "Prezzo",
                PrezzoNetto = "PrezzoNetto", CostoAggPerc = "CostoAggPerc", CostoAggVal = "CostoAggVal", ScontoPerc = "ScontoPerc",
                ScontoVal = "ScontoVal", AliquotaIVA = "AliquotaIVA", DescrAliquotaIVA = "DescrAliquotaIVA", Imponibile = "Imponibile",
                Imposta = "Imposta", Totale = "Totale", CodOmaggio = "CodOmaggio", CodTipoVendArt = "CodTipoVendArt",
                DocRifCodTipo = "DocRifCodTipo", DocRifNumero = "DocRifNumero", DocRifData = "DocRifData",
                DocRifClienteFattInfoExport = "DocRifClienteFattInfoExport", DocRifIDClienteFattDest = "DocRifIDClienteFattDest",
                DocRifClienteFattDestNominativo = "DocRifClienteFattDestNominativo", DocRifClienteFattDestIndirizzo = "DocRifClienteFattDestIndirizzo",
                DocRifClienteFattDestCitta = "DocRifClienteFattDestCitta", DocRifClienteFattDestProv = "DocRifClienteFattDestProv",
                DocRifClienteFattDestCAP = "DocRifClienteFattDestCAP", DocRifClienteFattDestSiglaNazione = "DocRifClienteFattDestSiglaNazione",
                DocRifClienteFattDestInfoExport = "DocRifClienteFattDestInfoExport"
        End Class

        ''' <summary>
        ''' Empty subclass: FN.X and Columns.X are the same constant.
        ''' </summary>
        Public Class FN
            Inherits Columns
        End Class

        ''' <summary>
        ''' A line is keyed by header ID and NumRiga. IDScontrino and IDDocVendTestataRif use -1 for
        ''' "none", as SetDefault sets them.
        ''' </summary>
        Public Structure DocVendRiga
            Dim IDDocVendTestata As Long
            Dim NumRiga As Integer
            Dim CodTipo As DocVendRiga_Tipo
            Dim IDArt As Integer
            Dim CodArt As String
            Dim Descrizione As String
            Dim IDUnitaMisura As Integer
            Dim Quantita As Integer
            Dim QtaMisura As Decimal
            Dim PezziImballo As Integer
            Dim Prezzo As Decimal
            Dim PrezzoNetto As Decimal
            Dim CostoAggPerc As Decimal
            Dim CostoAggVal As Decimal
            Dim ScontoPerc As String
            Dim ScontoVal As Decimal
            Dim AliquotaIVA As Decimal
            Dim CodAliquotaIVA As String
            Dim Imponibile As Decimal
            Dim Imposta As Decimal
            Dim ValVentilazione As Decimal
            Dim TipoOmaggio As DocVendRiga_TipoOmaggio
            Dim IDScontrino As Long
            Dim IDDocVendTestataRif As Long
            Dim NumRigaRif As Integer
            Dim IDLotto As Long
            Dim Nota As String

            Public Sub SetDefault()
                ' IDs start at -1, amounts at 0, strings at "". ScontoPerc is a String, so its
                ' default is "" rather than 0.
                IDDocVendTestata = -1 : NumRiga = 0 : CodTipo = Nothing : IDArt = -1 : CodArt = "" : Descrizione = "" : IDUnitaMisura = -1
                Quantita = 0 : QtaMisura = 0 : PezziImballo = 0 : Prezzo = 0 : PrezzoNetto = 0 : CostoAggPerc = 0 : CostoAggVal = 0
                ScontoPerc = "" : ScontoVal = 0 : AliquotaIVA = 0 : CodAliquotaIVA = "" : Imponibile = 0 : Imposta = 0 : ValVentilazione = 0
                TipoOmaggio = Nothing : IDScontrino = -1 : IDDocVendTestataRif = -1 : NumRigaRif = 0 : IDLotto = -1 : Nota = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Only the header column is passed as key. GetItem adds NumRiga as the second key
            ' value when calling ReadRow.
            MyBase.New(DBParams, "DocVendRiga", "viewDocVendRiga", "IDDocVendTestata")
            _Renames = Renames
        End Sub

        Public Shared Function DataRow2Item(Row As DataRow, IDDocVendTestata As Long) As DocVendRiga
            ' Renames is applied so CodOmaggio fills TipoOmaggio. The header key is then replaced
            ' by the argument, tying the line to the caller's header.
            Dim Item = Row2Item(Of DocVendRiga)(Row, "IDDocVendTestata", Renames)
            Item.IDDocVendTestata = IDDocVendTestata
            Return Item
        End Function

        Public Function GetItem(IDDocVendTestata As Long, NumRiga As Integer) As DocVendRiga
            ' Key values in order: header ID, then line number.
            Return ReadRow(Of DocVendRiga)(IDDocVendTestata, NumRiga)
        End Function

        Public Sub AddItem(Item As DocVendRiga)
            ' The InsertItem result is discarded and Item is ByVal, so the caller must set the
            ' header ID and NumRiga beforehand.
            InsertItem(Item, False)
        End Sub

        ''' <summary>Aggiunge la riga e ne registra l'importo nell'estratto conto del cliente del documento.</summary>
        Public Sub AddItem(Item As DocVendRiga, Data As Date, TipoMovimento As Base.elencoTipiMovimento)
            ' The line is inserted first, then the ledger entry, as two separate statements.
            InsertItem(Item, False)
            ' INSERT ... SELECT takes IDClienteFatt from the header. If no header has that ID, the
            ' SELECT yields no row and no ledger entry is written, but the line insert has already
            ' run. Importo is Imponibile + Imposta; for example, 100 + 22 gives 122. @p3 serves as
            ' both the inserted ID and the filter.
            Scalar("INSERT INTO ClienteFattEstrattoConto (IDClienteFatt, Data, CodTipoMovimento, Importo, IDDocVendTestata, NumRiga) " &
                   "SELECT IDClienteFatt, @p0, @p1, @p2, @p3, @p4 FROM DocVendTestata WHERE IDDocVendTestata = @p3",
                   Data, TipoMovimento, Item.Imponibile + Item.Imposta, Item.IDDocVendTestata, Item.NumRiga)
        End Sub

        Public Sub UpdItem(Item As DocVendRiga)
            UpdateRow(Item)
        End Sub

    End Class

    ''' <summary>Riepiloghi IVA dei documenti di vendita (tabella DocVendRiepilogoIVA, vista con aliquota e descrizione).</summary>
    Public Class DocVendRiepiloghiIVA
        Inherits DocRigheBase

        Public Class Columns
            ''' <summary>
            ''' Summary columns. DescrAliquotaIVA comes from the view, not the table.
            ''' </summary>
            Public Const IDDocVendTestata = "IDDocVendTestata", Aliquota = "Aliquota", DescrAliquotaIVA = "DescrAliquotaIVA",
                Imponibile = "Imponibile", Imposta = "Imposta"
        End Class

        Public Class FN
            Inherits Columns
        End Class

        ''' <summary>
        ''' One summary per header and VAT rate. The constructor passes both columns as key.
        ''' </summary>
        Public Structure DocVendRiepilogoIVA
            Dim IDDocVendTestata As Long
            Dim IDAliquotaIVA As Integer
            Dim Imponibile As Decimal
            Dim Imposta As Decimal

            Public Sub SetDefault()
                IDDocVendTestata = -1 : IDAliquotaIVA = -1 : Imponibile = 0 : Imposta = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Two key columns: the header ID and IDAliquotaIVA identify one summary row.
            MyBase.New(DBParams, "DocVendRiepilogoIVA", "viewDocVendRiepilogoIVA", "IDDocVendTestata", "IDAliquotaIVA")
        End Sub

        Public Sub AddItem(Item As DocVendRiepilogoIVA)
            ' The InsertItem result is discarded and Item is ByVal, so both key fields must be set
            ' before the call.
            InsertItem(Item, False)
        End Sub

    End Class

End Namespace
