Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Depositi (magazzini) dei fornitori (tabella Fornitore_Deposito).</summary>
    Public Class FornDepositi
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table Fornitore_Deposito with key IDDepositoForn.
            MyBase.New(DBParams, "Fornitore_Deposito", "IDDepositoForn")
        End Sub

        Public Structure FornDeposito
            ''' <summary>
            ''' IDFornitore links each deposit to its supplier and is part of GetItemID's lookup
            ''' key.
            ''' </summary>
            Dim ID, IDFornitore As Integer, Codice, Descrizione As String

            Public Sub SetDefault()
                ID = -1 : IDFornitore = -1 : Codice = "" : Descrizione = ""
            End Sub
        End Structure

        ''' <summary>ID del deposito del fornitore con questo codice; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(IDFornitore As Integer, Codice As String, AddIfNotExists As Boolean) As Integer
            ' The lookup is made per supplier, so two suppliers can each have a deposit with the
            ' same code. There is no description parameter, so a new deposit gets its trimmed code
            ' as its description. For example, (12, " D1") looks up and inserts code "D1" with
            ' description "D1".
            Return FindOrAdd(AddIfNotExists, {"IDFornitore", "Codice"}, {IDFornitore, Codice.Trim}, {"Descrizione"}, {Codice.Trim})
        End Function

        Public Function GetItem(ID As Integer) As FornDeposito
            ' SetDefault first, so unassigned fields are "" or -1.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As FornDeposito)
            ' ByRef so the caller's Item receives the new key.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As FornDeposito)
            ' The row is found through Item's ID.
            Update(Item)
        End Sub

    End Class

End Namespace
