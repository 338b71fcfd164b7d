Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Categorie merceologiche (tabella Categoria, primo livello).</summary>
    Public Class Categorie
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Passes the table and the key column to AnagTabella.
            MyBase.New(DBParams, "Categoria", "IDCategoria")
        End Sub

        Public Structure Categoria
            ''' <summary>
            ''' ID is Integer; Codice, Descrizione and Nota are all String.
            ''' </summary>
            Dim ID As Integer, Codice, Descrizione, Nota As String

            Public Sub SetDefault()
                ID = -1 : Codice = "" : Descrizione = "" : Nota = ""
            End Sub
        End Structure

        ''' <summary>ID del codice; se non c'è e AddIfNotExists è True lo inserisce (descrizione: Descrizione o il codice).</summary>
        Public Overloads Function GetItemID(Codice As String, AddIfNotExists As Boolean, Optional Descrizione As String = Nothing) As Integer
            ' The code is trimmed both for the search and for the insert. The description is not
            ' trimmed. Example: " 01 " with no description finds or adds "01" with description
            ' "01".
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice.Trim)})
        End Function

        Public Function GetItemID_ByDescr(Descrizione As String) As Integer
            ' The description is trimmed before the search. A Nothing value throws.
            Return FindID({"Descrizione"}, Descrizione.Trim)
        End Function

        ''' <summary>La categoria dei tabacchi (FLTabacchi = 1).</summary>
        Public Function GetItemID_Tabaccchi() As Integer
            ' Searches on the FLTabacchi flag only.
            Return FindID({"FLTabacchi"}, True)
        End Function

        Public Function GetItem(ID As Integer) As Categoria
            ' Defaults are set first, so Read starts from ID -1 and empty strings. The method
            ' returns what Read returns.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As Categoria)
            ' Insert's result becomes the ID. Because Item is ByRef, the caller sees the new ID.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Categoria)
            ' Update's result is not used.
            Update(Item)
        End Sub

    End Class

End Namespace
