Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Provenienze degli articoli (tabella Provenienza).</summary>
    Public Class Provenienze
        Inherits AnagTabella

        ''' <summary>
        ''' The table name and key column passed to the base constructor decide which table every
        ''' inherited call here reads and writes. No method in this class names a table of its own.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Provenienza", "IDProvenienza")
        End Sub

        Public Structure Provenienza
            Dim ID As Integer, Codice, Descrizione As String

            Public Sub SetDefault()
                ' ID = -1 matches GENERIC_ID_NOT_VALID, the "not found" value in Costanti. AddItem
                ' replaces it with Insert's result.
                ID = -1 : Codice = "" : Descrizione = ""
            End Sub
        End Structure

        ''' <summary>ID del codice; se non c'è e AddIfNotExists è True lo inserisce (descrizione: Descrizione o il codice).</summary>
        Public Overloads Function GetItemID(Codice As String, AddIfNotExists As Boolean, Optional Descrizione As String = Nothing) As Integer
            ' Codice.Trim fails on a Nothing code. The key is trimmed, so " A1 " and "A1" look up
            ' the same row. When Descrizione is Nothing the new row gets the trimmed code as its
            ' description; a Descrizione that is passed is stored untrimmed.
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice.Trim)})
        End Function

        Public Function GetItem(ID As Integer) As Provenienza
            ' GetItem is the function's implicit result variable. Defaulting it first means any
            ' field Read leaves unset holds "" or -1 instead of Nothing.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As Provenienza)
            ' Item is ByRef because the structure is a value type. With ByVal, only a copy would
            ' get the new ID and the caller's item would keep -1.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As Provenienza)
            Update(Item)
        End Sub

    End Class

End Namespace
