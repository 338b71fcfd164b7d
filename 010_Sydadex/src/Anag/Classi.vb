Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Classi merceologiche (tabella Classe, secondo livello, sotto una categoria).</summary>
    Public Class Classi
        Inherits AnagTabella

        ''' <summary>
        ''' Passes the table name Classe and its key column IDClasse to the base class. The
        ''' inherited Read, Insert, Update and FindOrAdd calls below work on that table.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Classe", "IDClasse")
        End Sub

        ''' <summary>
        ''' Holds one Classe row in memory. Get it from GetItem, or call SetDefault before filling
        ''' it by hand. A newly declared structure has Nothing in its String fields, not "".
        ''' </summary>
        Public Structure Classe
            Dim ID, IDCategoria, IDRepartoCassa As Integer, Codice, Descrizione, Nota As String

            Public Sub SetDefault()
                ' -1 is the marker for "no ID", both for the row's own key and for the category
                ' and cash-department links.
                ID = -1 : IDCategoria = -1 : IDRepartoCassa = -1 : Codice = "" : Descrizione = "" : Nota = ""
            End Sub
        End Structure

        ''' <summary>ID della classe con questo codice nella categoria; se non c'è e AddIfNotExists è True la inserisce.</summary>
        Public Overloads Function GetItemID(IDCategoria As Integer, Codice As String, Optional AddIfNotExists As Boolean = False, Optional Descrizione As String = Nothing) As Integer
            ' The lookup key is the pair of category and trimmed code, so the same code can exist
            ' under different categories. If Descrizione is Nothing, the trimmed code is used as
            ' the description. For example, IDCategoria 3 with Codice " 05 " looks up (3, "05")
            ' and, when inserting, writes "05" as the description. A Nothing Codice throws a
            ' NullReferenceException at Trim.
            Return FindOrAdd(AddIfNotExists, {"IDCategoria", "Codice"}, {IDCategoria, Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice.Trim)})
        End Function

        Public Function GetItem(ID As Integer) As Classe
            ' Defaults are set on the function's own return variable before Read, so any field
            ' that Read does not assign comes back as "" or -1 rather than Nothing.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As Classe)
            ' Item is ByRef so that the caller's copy of this value-type structure receives the
            ' key returned by Insert. ByVal would update only a local copy.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Classe)
            ' The row to update is found through Item's ID, so Item should come from GetItem or
            ' AddItem, not from a structure that still holds ID -1.
            Update(Item)
        End Sub

    End Class

End Namespace
