Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Punti vendita (tabella PuntoVendita).</summary>
    Public Class PuntiVendita
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' The key column is IDPV, the same name as Columns.IDPV.
            MyBase.New(DBParams, "PuntoVendita", "IDPV")
        End Sub

        ''' <summary>Nomi delle colonne (anche come FN, FieldName e DBFieldNames).</summary>
        Public Class Columns
            ''' <summary>
            ''' These constants are Shared. Through inheritance they can also be written as
            ''' FN.Codice or FieldName.Codice, and both give the same string.
            ''' </summary>
            Public Const IDPV = "IDPV", Codice = "Codice", PartitaIVA = "PartitaIVA", CodiceFiscale = "CodiceFiscale", FLDeposito = "FLDeposito", FLMagEsterno = "FLMagEsterno"
            Public Const CodModelloCasse = "CodModelloCasse", FatturaPA_FLAbilitaExport = "FatturaPA_FLAbilitaExport"
        End Class
        Public Class FN
            Inherits Columns
        End Class
        Public Class FieldName
            Inherits Columns
        End Class
        ''' <summary>
        ''' This instance lets callers reach the constants through an object
        ''' (pv.DBFieldNames.Codice). Visual Basic allows this with a warning.
        ''' </summary>
        Public ReadOnly DBFieldNames As New Columns

        Public Structure PuntoVendita
            Dim ID, IDClusterPrezzi As Integer
            Dim Codice, Descrizione, RagioneSociale, Indirizzo, Citta, CAP, Provincia, PartitaIVA, CodiceFiscale, IndirizzoEMail, IndirizzoSede, CittaSede, CAPSede, ProvinciaSede, SiglaNazioneSede As String
            Dim FatturaPA_SiglaNazione, CittaRegistroImprese, NumRegistrazioneCCIAA, DocVendSuffissoDDT, DocVendSuffissoFattAcc As String
            Dim DataAttivazione, DataDisattivazione As Date
            Dim CapitaleSociale As Decimal
            Dim FLDeposito, FLMagEsterno, CorrispettiviVentilazioneIVA As Boolean
            Dim CodModelloCasse As Base.Enumerati.PuntoVendita_CodModelloCasse, CodModelloBilance As Base.Enumerati.PuntoVendita_CodModelloBilance, CodModelloEtichette As Base.Enumerati.PuntoVendita_CodModelloEtichette
            Dim FatturaPA_RegimeFiscale As Base.Enumerati.PuntoVendita_FatturaPA_RegimeFiscale, TPVariazioniCodVersione As Base.Enumerati.PuntoVendita_VerTPVariazioni

            Public Sub SetDefault()
                ' IDClusterPrezzi = -1 means no price cluster is set, the same convention as ID.
                ID = -1 : IDClusterPrezzi = -1 : CapitaleSociale = 0 : FLDeposito = False : FLMagEsterno = False : CorrispettiviVentilazioneIVA = False
                ' 1/1/1900 stands for "no date", the same fallback GetUltimaDataImportDocVend
                ' returns.
                DataAttivazione = #1/1/1900# : DataDisattivazione = #1/1/1900#
                ' Nothing on an enum field is 0. That is Nessuno for CodModelloBilance and
                ' CodModelloEtichette, but no named member for CodModelloCasse or
                ' FatturaPA_RegimeFiscale.
                CodModelloCasse = Nothing : CodModelloBilance = Nothing : CodModelloEtichette = Nothing : FatturaPA_RegimeFiscale = Nothing : TPVariazioniCodVersione = Nothing
                Codice = "" : Descrizione = "" : RagioneSociale = "" : Indirizzo = "" : Citta = "" : CAP = "" : Provincia = "" : PartitaIVA = "" : CodiceFiscale = "" : IndirizzoEMail = "" : IndirizzoSede = "" : CittaSede = "" : CAPSede = "" : ProvinciaSede = "" : SiglaNazioneSede = ""
                FatturaPA_SiglaNazione = "" : CittaRegistroImprese = "" : NumRegistrazioneCCIAA = "" : DocVendSuffissoDDT = "" : DocVendSuffissoFattAcc = ""
            End Sub
        End Structure

        ''' <summary>Il primo punto vendita; -1 se non ce ne sono.</summary>
        Public Overloads Function GetItemID() As Integer
            ' ORDER BY on the key makes "first" mean the lowest ID. Only a Nothing result maps to
            ' -1; any other value goes through CInt.
            Dim V = _MSSqlServer.ExecuteScalar($"SELECT TOP 1 {_IDField} FROM {_TableName} ORDER BY {_IDField}", _DBConn)
            Return If(V Is Nothing, -1, CInt(V))
        End Function

        ''' <summary>Il punto vendita con questa partita IVA e questo codice fiscale.</summary>
        Public Overloads Function GetItemID(PartitaIVA As String, CodiceFiscale As String) As Integer
            ' Unlike the other GetItemID lookups, Nothing is allowed here: it becomes "" before
            ' Trim. For example, (Nothing, " 0123 ") looks for an empty PartitaIVA together with
            ' CodiceFiscale "0123". Both columns must match.
            Return FindID({"PartitaIVA", "CodiceFiscale"}, If(PartitaIVA, "").Trim, If(CodiceFiscale, "").Trim)
        End Function

        Public Function GetItemCode(ID As Integer) As String
            Return CStr(GetValue("Codice", ID))
        End Function

        Public Function GetCodModelloCasse(ID As Integer) As Base.Enumerati.PuntoVendita_CodModelloCasse
            ' A Nothing value falls back to 0, which is not a named PuntoVendita_CodModelloCasse
            ' member. A stored 4 comes back as SysEvo (alias eSystem).
            Return CType(CShort(If(GetValue("CodModelloCasse", ID), 0)), Base.Enumerati.PuntoVendita_CodModelloCasse)
        End Function

        ''' <summary>Ultimo progressivo di invio delle fatture elettroniche del punto vendita; -1 se non ne ha ancora.</summary>
        Public Function GetFatturaPA_ProgressivoInvio(ID As Integer) As Integer
            ' The -1 fallback keeps "never sent" apart from a stored progressive of 0.
            Return CInt(If(GetValue("FatturaPA_ProgressivoInvio", ID), -1))
        End Function

        Public Sub UpdFatturaPA_ProgressivoInvio(ID As Integer, ProgressivoInvio As Integer)
            ' SetValue is given the key column and its value, so only the row whose IDPV equals ID
            ' is written.
            SetValue("FatturaPA_ProgressivoInvio", ProgressivoInvio, _IDField, ID)
        End Sub

        ''' <summary>Data dell'ultimo import dei documenti di vendita; 1/1/1900 se non c'è.</summary>
        Public Function GetUltimaDataImportDocVend(ID As Integer) As Date
            ' A Nothing value gives the same 1/1/1900 that SetDefault uses for an empty date.
            Return CDate(If(GetValue("UltimaDataImportDocVend", ID), #1/1/1900#))
        End Function

        Public Sub SetUltimaDataImportDocVend(ID As Integer, Data As Date)
            SetValue("UltimaDataImportDocVend", Data, _IDField, ID)
        End Sub

        Public Function GetItem(ID As Integer) As PuntoVendita
            GetItem.SetDefault()
            ' The fields are defaulted before Read, as in the other GetItem methods.
            Return Read(GetItem, ID)
        End Function

    End Class

End Namespace
