Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Fornitori (tabella Fornitore).</summary>
    Public Class Fornitori
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table Fornitore with key IDFornitore.
            MyBase.New(DBParams, "Fornitore", "IDFornitore")
        End Sub

        Public Structure Fornitore
            ''' <summary>
            ''' A supplier created by GetItemID has Codice, Descrizione and RagioneSociale all equal
            ''' to the trimmed code. The other fields are left to the database.
            ''' </summary>
            Dim ID As Integer, Codice, Descrizione, RagioneSociale, Indirizzo, Citta, CAP, CodiceFiscale, PartitaIVA, Telefono1, Telefono2, IndirizzoMail, Nota, PathFileAnag, FileAnag As String
            ''' <summary>
            ''' Five contact blocks of six fields each are stored as flat fields, not as an array.
            ''' Adding a field or a block means also changing SetDefault.
            ''' </summary>
            Dim Referente1_Nominativo, Referente1_Titolo, Referente1_NumTelUff, Referente1_NumTelCell, Referente1_NumTelFax, Referente1_IndEMail, Referente2_Nominativo, Referente2_Titolo, Referente2_NumTelUff, Referente2_NumTelCell, Referente2_NumTelFax, Referente2_IndEMail, Referente3_Nominativo, Referente3_Titolo, Referente3_NumTelUff, Referente3_NumTelCell, Referente3_NumTelFax, Referente3_IndEMail, Referente4_Nominativo, Referente4_Titolo, Referente4_NumTelUff, Referente4_NumTelCell, Referente4_NumTelFax, Referente4_IndEMail, Referente5_Nominativo, Referente5_Titolo, Referente5_NumTelUff, Referente5_NumTelCell, Referente5_NumTelFax, Referente5_IndEMail As String
            Dim CodTipoFileAnag As Base.Enumerati.Fornitore_TipoFileAnagArt, CodTipoFileDoc As Base.Enumerati.Fornitore_TipoFileDoc

            Public Sub SetDefault()
                ' Nothing sets both enum fields to their zero values.
                ID = -1 : CodTipoFileAnag = Nothing : CodTipoFileDoc = Nothing
                Codice = "" : Descrizione = "" : RagioneSociale = "" : Indirizzo = "" : Citta = "" : CAP = "" : CodiceFiscale = "" : PartitaIVA = "" : Telefono1 = "" : Telefono2 = "" : IndirizzoMail = "" : Nota = "" : PathFileAnag = "" : FileAnag = ""
                Referente1_Nominativo = "" : Referente1_Titolo = "" : Referente1_NumTelUff = "" : Referente1_NumTelCell = "" : Referente1_NumTelFax = "" : Referente1_IndEMail = ""
                Referente2_Nominativo = "" : Referente2_Titolo = "" : Referente2_NumTelUff = "" : Referente2_NumTelCell = "" : Referente2_NumTelFax = "" : Referente2_IndEMail = ""
                Referente3_Nominativo = "" : Referente3_Titolo = "" : Referente3_NumTelUff = "" : Referente3_NumTelCell = "" : Referente3_NumTelFax = "" : Referente3_IndEMail = ""
                Referente4_Nominativo = "" : Referente4_Titolo = "" : Referente4_NumTelUff = "" : Referente4_NumTelCell = "" : Referente4_NumTelFax = "" : Referente4_IndEMail = ""
                Referente5_Nominativo = "" : Referente5_Titolo = "" : Referente5_NumTelUff = "" : Referente5_NumTelCell = "" : Referente5_NumTelFax = "" : Referente5_IndEMail = ""
            End Sub
        End Structure

        ''' <summary>ID del codice; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(Codice As String, AddIfNotExists As Boolean) As Integer
            ' A supplier inserted here gets the trimmed code in all three text columns. For
            ' example, " F001 " looks up "F001" and inserts Codice, Descrizione and RagioneSociale
            ' as "F001". A Nothing Codice throws at Trim.
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice.Trim}, {"Descrizione", "RagioneSociale"}, {Codice.Trim, Codice.Trim})
        End Function

        ''' <summary>Il fornitore Ce.Di. (magazzino centrale, FLCeDi = 1); se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Function GetItemIDCeDi(AddIfNotExists As Boolean) As Integer
            ' The search is by the FLCeDi flag, not by code. The central-warehouse supplier is
            ' found whatever its code is, and a supplier coded CEDI without the flag does not
            ' match. Only on insert are the fixed code CEDI and the name CE.DI. used.
            Return FindOrAdd(AddIfNotExists, {"FLCeDi"}, {True}, {"Codice", "Descrizione", "RagioneSociale"}, {"CEDI", "CE.DI.", "CE.DI."})
        End Function

        ''' <summary>Il fornitore generico dei tabacchi (FLTabacchi = 1); se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Function GetItemIDTabacchi(AddIfNotExists As Boolean) As Integer
            ' Same pattern as GetItemIDCeDi, but with the FLTabacchi flag. An inserted row gets
            ' TABACCHI in all three text columns.
            Return FindOrAdd(AddIfNotExists, {"FLTabacchi"}, {True}, {"Codice", "Descrizione", "RagioneSociale"}, {"TABACCHI", "TABACCHI", "TABACCHI"})
        End Function

        ''' <summary>Lo schema di pagamento del fornitore; -1 se non ne ha.</summary>
        Public Function GetItemIDSchemaPagForn(IDFornitore As Integer) As Integer
            ' When GetValue gives Nothing, the result is -1. Otherwise the returned value is
            ' converted to Integer on return.
            Return If(GetValue("IDSchemaPagForn", IDFornitore), -1)
        End Function

        Public Function GetItem(ID As Integer) As Fornitore
            GetItem.SetDefault()
            ' SetDefault first, so unassigned strings are "" and the enums are at zero.
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As Fornitore)
            ' ByRef so the caller's Item receives the new key.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Fornitore)
            ' The row is found through Item's ID.
            Update(Item)
        End Sub

    End Class

End Namespace
