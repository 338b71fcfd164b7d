Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Composizioni degli articoli (tabella Composizione).</summary>
    Public Class Composizioni
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table Composizione with key IDComposizione.
            MyBase.New(DBParams, "Composizione", "IDComposizione")
        End Sub

        Public Structure Composizione
            ''' <summary>
            ''' Codice is the lookup key used by GetItemID.
            ''' </summary>
            Dim ID As Integer, Codice, Descrizione As String

            Public Sub SetDefault()
                ID = -1 : Codice = "" : Descrizione = ""
            End Sub
        End Structure

        ''' <summary>ID del codice; se non c'è e AddIfNotExists è True lo inserisce (descrizione: Descrizione o il codice).</summary>
        Public Overloads Function GetItemID(Codice As String, AddIfNotExists As Boolean, Optional Descrizione As String = Nothing) As Integer
            ' Unlike the Classi overload, AddIfNotExists has no default here. The code is trimmed
            ' but the description is not. For example, Codice "LANA " with Descrizione " Lana "
            ' looks up "LANA" and, when inserting, stores " Lana " as the description. With
            ' Descrizione Nothing, it stores "LANA".
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice.Trim)})
        End Function

        Public Function GetItem(ID As Integer) As Composizione
            ' SetDefault before Read gives "" and -1 for any field that Read does not assign.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As Composizione)
            ' ByRef so the key from Insert reaches the caller's copy of the structure.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Composizione)
            Update(Item)
        End Sub

    End Class

End Namespace
