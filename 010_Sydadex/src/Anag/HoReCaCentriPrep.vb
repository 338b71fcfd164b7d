Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Centri di preparazione HoReCa per punto vendita (tabella HoReCa_CentroPreparazione).</summary>
    Public Class HoReCaCentriPrep
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table HoReCa_CentroPreparazione with key IDHoReCaCentroPrep.
            MyBase.New(DBParams, "HoReCa_CentroPreparazione", "IDHoReCaCentroPrep")
        End Sub

        Public Structure HoReCaCentroPrep
            ''' <summary>
            ''' IDPV ties each centre to one sales point and is part of the lookup key.
            ''' </summary>
            Dim ID, IDPV As Integer, Codice, Descrizione As String

            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : Codice = "" : Descrizione = ""
            End Sub
        End Structure

        ''' <summary>ID del centro di preparazione del punto vendita; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(IDPV As Integer, Codice As String, Descrizione As String, AddIfNotExists As Boolean) As Integer
            ' The key is sales point plus trimmed code. Unlike the other classes, the description
            ' is trimmed too, after falling back to the code. For example, (4, "BAR", Nothing)
            ' stores "BAR", and (4, "BAR", " Bar ") stores "Bar". Descrizione is a required
            ' parameter but may be Nothing.
            Return FindOrAdd(AddIfNotExists, {"IDPV", "Codice"}, {IDPV, Codice.Trim}, {"Descrizione"}, {If(Descrizione, Codice).Trim})
        End Function

        Public Function GetItem(ID As Integer) As HoReCaCentroPrep
            ' SetDefault first, so unassigned fields hold "" or -1.
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As HoReCaCentroPrep)
            ' ByRef so the caller's Item receives the new key.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As HoReCaCentroPrep)
            ' The row is found through Item's ID.
            Update(Item)
        End Sub

    End Class

End Namespace
