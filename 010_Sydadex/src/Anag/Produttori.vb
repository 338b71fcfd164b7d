Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Produttori (tabella Produttore).</summary>
    Public Class Produttori
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table Produttore with key IDProduttore.
            MyBase.New(DBParams, "Produttore", "IDProduttore")
        End Sub

        Public Structure Produttore
            ''' <summary>
            ''' Compared with Fornitore, it holds only code, description and address, with no VAT
            ''' number, tax code or phone fields.
            ''' </summary>
            Dim ID As Integer, Codice, Descrizione, Indirizzo, Citta, CAP As String
            ''' <summary>
            ''' Five contact blocks of six fields each are stored as flat fields, like Fornitore.
            ''' Adding a field means also changing SetDefault.
            ''' </summary>
            Dim Referente1_Nominativo, Referente1_Titolo, Referente1_NumTelUff, Referente1_NumTelCell, Referente1_NumTelFax, Referente1_IndEMail, Referente2_Nominativo, Referente2_Titolo, Referente2_NumTelUff, Referente2_NumTelCell, Referente2_NumTelFax, Referente2_IndEMail, Referente3_Nominativo, Referente3_Titolo, Referente3_NumTelUff, Referente3_NumTelCell, Referente3_NumTelFax, Referente3_IndEMail, Referente4_Nominativo, Referente4_Titolo, Referente4_NumTelUff, Referente4_NumTelCell, Referente4_NumTelFax, Referente4_IndEMail, Referente5_Nominativo, Referente5_Titolo, Referente5_NumTelUff, Referente5_NumTelCell, Referente5_NumTelFax, Referente5_IndEMail As String

            Public Sub SetDefault()
                ' -1 means no key. Every string starts as "" so none is left as Nothing.
                ID = -1 : Codice = "" : Descrizione = "" : Indirizzo = "" : Citta = "" : CAP = ""
                Referente1_Nominativo = "" : Referente1_Titolo = "" : Referente1_NumTelUff = "" : Referente1_NumTelCell = "" : Referente1_NumTelFax = "" : Referente1_IndEMail = ""
                Referente2_Nominativo = "" : Referente2_Titolo = "" : Referente2_NumTelUff = "" : Referente2_NumTelCell = "" : Referente2_NumTelFax = "" : Referente2_IndEMail = ""
                Referente3_Nominativo = "" : Referente3_Titolo = "" : Referente3_NumTelUff = "" : Referente3_NumTelCell = "" : Referente3_NumTelFax = "" : Referente3_IndEMail = ""
                Referente4_Nominativo = "" : Referente4_Titolo = "" : Referente4_NumTelUff = "" : Referente4_NumTelCell = "" : Referente4_NumTelFax = "" : Referente4_IndEMail = ""
                Referente5_Nominativo = "" : Referente5_Titolo = "" : Referente5_NumTelUff = "" : Referente5_NumTelCell = "" : Referente5_NumTelFax = "" : Referente5_IndEMail = ""
            End Sub
        End Structure

        ''' <summary>ID del codice; se non c'è e AddIfNotExists è True lo inserisce (descrizione: Descrizione o il codice).</summary>
        Public Overloads Function GetItemID(Codice As String, AddIfNotExists As Boolean, Optional Descrizione As String = Nothing) As Integer
            ' Looks up by trimmed code. A new producer gets Descrizione as given, untrimmed, or
            ' else the trimmed code. For example, " P10 " with no description inserts "P10" as
            ' both code and description. A Nothing Codice throws at Trim.
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice.Trim)})
        End Function

        Public Function GetItem(ID As Integer) As Produttore
            ' SetDefault before Read keeps unassigned fields at "" or -1.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As Produttore)
            ' ByRef so the caller's Item receives the key returned by Insert.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Produttore)
            ' The row is found through Item's ID.
            Update(Item)
        End Sub

    End Class

End Namespace
