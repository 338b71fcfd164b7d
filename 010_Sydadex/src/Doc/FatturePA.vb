Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Fatture elettroniche ricevute dai fornitori (tabella FatturaPA).</summary>
    Public Class FatturePA
        Inherits DocBase

        ''' <summary>
        ''' One received electronic invoice header, grouped into transmitter, recipient, seller
        ''' (Cedente) and buyer (Committente) data, then discounts and totals. Because it is a
        ''' structure, GetItem returns a copy, and AddItem and UpdItem take it ByRef.
        ''' </summary>
        Public Structure FatturaPA
            Dim ID As Long
            Dim CodTipo As FatturePA_Tipo
            Dim Numero As String
            Dim Data As Date
            Dim IDPV As Integer
            Dim IDFornitore As Integer
            Dim IDSchemaPagForn As Integer
            Dim ProgressivoInvio As String
            Dim Trasmittente_IDPaese As Integer
            Dim Trasmittente_IDCodice As String
            Dim Trasmittente_Telefono As String
            Dim Trasmittente_EMail As String
            Dim Destinatario_Codice As String
            Dim Destinatario_IndirizzoPEC As String
            Dim Cedente_IDPaese As Integer
            Dim Cedente_IDCodice As String
            Dim Cedente_CodiceFiscale As String
            Dim Cedente_Denominazione As String
            Dim Cedente_Nome As String
            Dim Cedente_Cognome As String
            Dim Cedente_Titolo As String
            Dim Cedente_SedeIndirizzo As String
            Dim Cedente_SedeCAP As String
            Dim Cedente_SedeComune As String
            Dim Cedente_SedeProvincia As String
            Dim Cedente_SedeIDNazione As Integer
            Dim Committente_IDPaese As Integer
            Dim Committente_IDCodice As String
            Dim Committente_CodiceFiscale As String
            Dim Committente_Denominazione As String
            Dim Committente_Nome As String
            Dim Committente_Cognome As String
            Dim Committente_Titolo As String
            Dim Committente_SedeIndirizzo As String
            Dim Committente_SedeCAP As String
            Dim Committente_SedeComune As String
            Dim Committente_SedeProvincia As String
            Dim Committente_SedeIDNazione As Integer
            Dim Divisa As String
            Dim Causale As String
            Dim FLArt73 As Boolean
            Dim ScontoPerc As String
            Dim ScontoVal As Decimal
            Dim MaggiorazionePerc As Decimal
            Dim MaggiorazioneVal As Decimal
            Dim ImportoTotale As Decimal
            Dim Arrotondamento As Decimal
            Dim ImponibileTotale As Decimal
            Dim ImpostaTotale As Decimal

            ''' <summary>
            ''' A structure has no parameterless constructor, so a bare one holds Nothing strings
            ''' and zero dates. Call this first to get -1 in every ID and country or nation field,
            ''' empty strings, the 1900 sentinel in Data, and the enum value 0 in CodTipo.
            ''' </summary>
            Public Sub SetDefault()
                ID = -1 : CodTipo = Nothing : Numero = "" : Data = #1/1/1900# : IDPV = -1 : IDFornitore = -1 : IDSchemaPagForn = -1
                ProgressivoInvio = "" : Trasmittente_IDPaese = -1 : Trasmittente_IDCodice = "" : Trasmittente_Telefono = "" : Trasmittente_EMail = ""
                Destinatario_Codice = "" : Destinatario_IndirizzoPEC = "" : Cedente_IDPaese = -1 : Cedente_IDCodice = "" : Cedente_CodiceFiscale = ""
                Cedente_Denominazione = "" : Cedente_Nome = "" : Cedente_Cognome = "" : Cedente_Titolo = "" : Cedente_SedeIndirizzo = ""
                Cedente_SedeCAP = "" : Cedente_SedeComune = "" : Cedente_SedeProvincia = "" : Cedente_SedeIDNazione = -1 : Committente_IDPaese = -1
                Committente_IDCodice = "" : Committente_CodiceFiscale = "" : Committente_Denominazione = "" : Committente_Nome = ""
                Committente_Cognome = "" : Committente_Titolo = "" : Committente_SedeIndirizzo = "" : Committente_SedeCAP = "" : Committente_SedeComune = ""
                Committente_SedeProvincia = "" : Committente_SedeIDNazione = -1 : Divisa = "" : Causale = "" : FLArt73 = False : ScontoPerc = ""
                ScontoVal = 0 : MaggiorazionePerc = 0 : MaggiorazioneVal = 0 : ImportoTotale = 0 : Arrotondamento = 0 : ImponibileTotale = 0
                ImpostaTotale = 0
            End Sub
        End Structure

        ''' <summary>
        ''' Hands DocBase the table FatturaPA, the view viewFatturaPA, and IDFatturaPA as both ID
        ''' column and only key column; every method below relies on these names.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "FatturaPA", "viewFatturaPA", "IDFatturaPA", {"IDFatturaPA"})
        End Sub

        ''' <summary>Fattura con tipo, numero, data e partita IVA del cedente; -1 se non c'è.</summary>
        Public Function GetItemID(CodTipo As FatturePA_Tipo, Numero As String, Data As Date, Cedente_IDCodice As String) As Long
            ' Data.Date drops the time, so an argument at 14:30 still matches the row for that
            ' day. Numero and Cedente_IDCodice are passed as given, without trimming.
            Return FindID("CodTipo = @p0 AND Numero = @p1 AND Data = @p2 AND Cedente_IDCodice = @p3", CodTipo, Numero, Data.Date, Cedente_IDCodice)
        End Function

        ''' <summary>
        ''' ID is the value AddItem wrote back or GetItemID found.
        ''' </summary>
        Public Function GetItem(ID As Long) As FatturaPA
            Return ReadItem(Of FatturaPA)(ID)
        End Function

        ''' <summary>
        ''' ByRef is what lets the new ID from InsertItem reach the caller's variable; with ByVal
        ''' only a copy of the structure would get it.
        ''' </summary>
        Public Sub AddItem(ByRef Item As FatturaPA)
            Item.ID = InsertItem(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As FatturaPA)
            UpdateItem(Item)
        End Sub

    End Class

    ''' <summary>Righe delle fatture elettroniche ricevute (tabella FatturaPA_Riga, numerate per fattura).</summary>
    Public Class FatturaPA_Righe
        Inherits DocRigheBase

        ''' <summary>
        ''' One invoice line. IDFatturaPA ties it to its FatturaPA header, and NumRiga orders the
        ''' lines within that invoice.
        ''' </summary>
        Public Structure FatturaPARiga
            Dim IDFatturaPA As Long
            Dim NumRiga As Integer
            Dim Descrizione As String
            Dim CodiceArt As String
            Dim CodiceEAN As String
            Dim Quantita As Decimal
            Dim UnitaMisura As String
            Dim DataInizioPeriodo As Date
            Dim DataFinePeriodo As Date
            Dim PrezzoUnitario As Decimal
            Dim ScontoPerc As String
            Dim ScontoVal As Decimal
            Dim MaggiorazionePerc As Decimal
            Dim MaggiorazioneVal As Decimal
            Dim PrezzoTotale As Decimal
            Dim AliquotaIVA As Decimal

            ''' <summary>
            ''' Same defaults pattern as FatturaPA.SetDefault. AddItem replaces NumRiga 0 in any
            ''' case.
            ''' </summary>
            Public Sub SetDefault()
                IDFatturaPA = -1 : NumRiga = 0 : Descrizione = "" : CodiceArt = "" : CodiceEAN = "" : Quantita = 0 : UnitaMisura = ""
                DataInizioPeriodo = #1/1/1900# : DataFinePeriodo = #1/1/1900# : PrezzoUnitario = 0 : ScontoPerc = "" : ScontoVal = 0
                MaggiorazionePerc = 0 : MaggiorazioneVal = 0 : PrezzoTotale = 0 : AliquotaIVA = 0
            End Sub
        End Structure

        ''' <summary>
        ''' IDFatturaPA is the parent column, the same value NextNumRiga receives when numbering
        ''' lines per invoice.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "FatturaPA_Riga", "viewFatturaPA_Riga", "IDFatturaPA")
        End Sub

        ''' <summary>Aggiunge la riga in coda alla fattura (NumRiga successivo).</summary>
        Public Sub AddItem(Item As FatturaPARiga)
            Item.NumRiga = NextNumRiga(Item.IDFatturaPA)
            ' The return value is ignored because the structure has no ID field of its own; a line
            ' is identified by IDFatturaPA and NumRiga.
            InsertItem(Item, False)
        End Sub

    End Class

    ''' <summary>Dettagli di pagamento delle fatture elettroniche ricevute (tabella FatturaPA_InfoPagamento, numerati per fattura).</summary>
    Public Class FatturaPA_InfoPagamento
        Inherits DocRigheBase

        ''' <summary>
        ''' One payment detail of an invoice: condition, method, terms, due date, amount, bank
        ''' coordinates, and early-payment or penalty terms.
        ''' </summary>
        Public Structure FatturaPA_InfoPagamento
            Dim IDFatturaPA As Long
            Dim NumRiga As Integer
            Dim CodCondizione As FatturaPA_InfoPagamento_Condizioni
            Dim CodModalita As FatturaPA_InfoPagamento_Modalita
            Dim Beneficiario As String
            Dim DataRifTermini As Date
            Dim GGTermini As Integer
            Dim DataScadenza As Date
            Dim Importo As Decimal
            Dim IBAN As String
            Dim ABI As String
            Dim CAB As String
            Dim ScontoPagAnticipato As Decimal
            Dim DataLimitePagAnticipato As Date
            Dim PenalitaPagRitardato As Decimal
            Dim DataDecorrenzaPenale As Date
            Dim Codice As String

            ''' <summary>
            ''' CodCondizione and CodModalita start at the enum value 0, and all four dates start at
            ''' the 1900 sentinel.
            ''' </summary>
            Public Sub SetDefault()
                IDFatturaPA = -1 : NumRiga = 0 : CodCondizione = Nothing : CodModalita = Nothing : Beneficiario = "" : DataRifTermini = #1/1/1900#
                GGTermini = 0 : DataScadenza = #1/1/1900# : Importo = 0 : IBAN = "" : ABI = "" : CAB = "" : ScontoPagAnticipato = 0
                DataLimitePagAnticipato = #1/1/1900# : PenalitaPagRitardato = 0 : DataDecorrenzaPenale = #1/1/1900# : Codice = ""
            End Sub
        End Structure

        ''' <summary>
        ''' IDFatturaPA is the parent column that NextNumRiga uses to number details per invoice.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "FatturaPA_InfoPagamento", "viewFatturaPA_InfoPagamento", "IDFatturaPA")
        End Sub

        ''' <summary>Aggiunge il dettaglio in coda alla fattura (NumRiga successivo).</summary>
        Public Sub AddItem(Item As FatturaPA_InfoPagamento)
            ' Numbered like invoice lines: with details 1 and 2 already stored for the invoice,
            ' this one becomes 3. Only the ByVal copy receives the number.
            Item.NumRiga = NextNumRiga(Item.IDFatturaPA)
            InsertItem(Item, False)
        End Sub

    End Class

End Namespace
