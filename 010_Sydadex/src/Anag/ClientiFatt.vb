Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Clienti da fatturare (tabella ClienteFatt; la vista aggiunge le sigle delle nazioni).</summary>
    Public Class ClientiFatt
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table ClienteFatt with key IDClienteFatt. GetItemID, SetExportFlag and the read and
            ' write methods all work through this binding.
            MyBase.New(DBParams, "ClienteFatt", "IDClienteFatt")
        End Sub

        Public Class Columns
            ''' <summary>
            ''' Column names as constants, so callers building filters or reading columns spell each
            ''' name in one place.
            ''' </summary>
            Public Const IDClienteFatt = "IDClienteFatt", Codice = "Codice", DocVendExport_CodTipo = "DocVendExport_CodTipo"
        End Class

        Public Structure ClienteFatt
            ''' <summary>
            ''' CodPrezzo is a Short, not an Integer like the IDs, and SetDefault starts it at 1,
            ''' not -1.
            ''' </summary>
            Dim ID, IDClusterPrezzi, IDNazione, FatturaPA_IDNazione, DocVendExport_IDArtTipoCodAlt As Integer, CodPrezzo As Short
            Dim Codice, RagioneSociale, Cognome, Indirizzo, Citta, Provincia, CAP, PartitaIVA, CodiceFiscale, Telefono, IndirizzoEMail, Nota As String
            ''' <summary>
            ''' SiglaNazione and FatturaPA_SiglaNazione are the two names that AddItem and UpdItem
            ''' pass as extra arguments to Insert and Update. Any other field added here that
            ''' belongs only to the view must be added to both calls.
            ''' </summary>
            Dim FatturaPA_Codice, FatturaPA_IndirizzoPEC, DocVendExport_Path, SiglaNazione, FatturaPA_SiglaNazione As String
            Dim FatturaPA_CodTipo As Base.Enumerati.ClienteFatt_FatturaPA_Tipo, FatturaPA_EsigibilitaIVA As Base.Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA
            Dim DocVendExport_CodTipo As Base.Enumerati.ClienteFatt_TipoFileExportDocVend

            Public Sub SetDefault()
                ' CodPrezzo starts at 1, while every ID field starts at -1.
                ID = -1 : IDClusterPrezzi = -1 : IDNazione = -1 : FatturaPA_IDNazione = -1 : DocVendExport_IDArtTipoCodAlt = -1 : CodPrezzo = 1
                Codice = "" : RagioneSociale = "" : Cognome = "" : Indirizzo = "" : Citta = "" : Provincia = "" : CAP = "" : PartitaIVA = "" : CodiceFiscale = "" : Telefono = "" : IndirizzoEMail = "" : Nota = ""
                FatturaPA_Codice = "" : FatturaPA_IndirizzoPEC = "" : DocVendExport_Path = "" : SiglaNazione = "" : FatturaPA_SiglaNazione = ""
                ' Assigning Nothing to an enum field sets it to that enum's zero value, not to a
                ' null.
                FatturaPA_CodTipo = Nothing : FatturaPA_EsigibilitaIVA = Nothing : DocVendExport_CodTipo = Nothing
            End Sub
        End Structure

        ''' <summary>Il cliente con questa partita IVA e questo codice fiscale; -1 se non c'è.</summary>
        Public Overloads Function GetItemID(PartitaIVA As String, CodiceFiscale As String) As Integer
            ' Nothing arguments are turned into "" before Trim, so this overload never throws on a
            ' null input, unlike the Codice.Trim calls in the other classes. Both trimmed values
            ' are passed to FindID in the same call, together with their two column names.
            Return FindID({"PartitaIVA", "CodiceFiscale"}, If(PartitaIVA, "").Trim, If(CodiceFiscale, "").Trim)
        End Function

        Public Sub SetExportFlag(ID As Integer)
            ' Passes the key column name held in _IDField, not a literal string, along with the
            ' customer's ID, to the inherited SetExported.
            SetExported(_IDField, ID)
        End Sub

        Public Function GetItem(ID As Integer) As ClienteFatt
            GetItem.SetDefault()
            ' Defaults are set first, so unassigned fields hold "", -1, CodPrezzo 1 or the enums'
            ' zero values.
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As ClienteFatt)
            ' The new key is written back into the caller's Item. The two country-code names
            ' travel with it, as explained on the structure's fields.
            Item.ID = Insert(Item, "SiglaNazione", "FatturaPA_SiglaNazione")
        End Sub

        Public Sub UpdItem(ByRef Item As ClienteFatt)
            ' Uses the same two extra names as AddItem. Keep both lists in step.
            Update(Item, "SiglaNazione", "FatturaPA_SiglaNazione")
        End Sub

    End Class

End Namespace
