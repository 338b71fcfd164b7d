Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Sottoclassi merceologiche (tabella SottoClasse, terzo livello, sotto una classe).</summary>
    Public Class SottoClassi
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' The key is IDSottoClasse; the parent link is the IDClasse column.
            MyBase.New(DBParams, "SottoClasse", "IDSottoClasse")
        End Sub

        Public Structure SottoClasse
            ''' <summary>
            ''' IDClasse links the subclass to its parent class.
            ''' </summary>
            Dim ID, IDClasse As Integer, Codice, Descrizione, Nota As String

            Public Sub SetDefault()
                ' IDClasse = -1 means no parent class is set yet.
                ID = -1 : IDClasse = -1 : Codice = "" : Descrizione = "" : Nota = ""
            End Sub
        End Structure

        ''' <summary>ID della sottoclasse con questo codice nella classe; se non c'è e AddIfNotExists è True la inserisce.</summary>
        Public Overloads Function GetItemID(IDClasse As Integer, Codice As String, Optional AddIfNotExists As Boolean = False, Optional Descrizione As String = Nothing) As Integer
            ' Codice is looked up only within IDClasse, so the same code under two classes gives
            ' two rows. A Nothing code fails on Trim. Without Descrizione the new row gets the
            ' trimmed code as its description.
            Return FindOrAdd(AddIfNotExists, {"IDClasse", "Codice"}, {IDClasse, Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice.Trim)})
        End Function

        Public Function GetItem(ID As Integer) As SottoClasse
            GetItem.SetDefault()
            ' Defaulting before Read keeps unset strings at "" instead of Nothing.
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As SottoClasse)
            ' ByRef sends the ID from Insert back to the caller.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As SottoClasse)
            ' Item is ByRef, but Update assigns nothing back to it here.
            Update(Item)
        End Sub

    End Class

End Namespace
