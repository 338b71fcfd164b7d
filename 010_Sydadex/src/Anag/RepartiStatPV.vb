Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Reparti statistici per punto vendita (tabella RepartoStatPV).</summary>
    Public Class RepartiStatPV
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "RepartoStatPV", "IDRepStatPV")
        End Sub

        ''' <summary>ID del reparto statistico del punto vendita; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(IDPV As Integer, Codice As String, AddIfNotExists As Boolean) As Integer
            Return FindOrAdd(AddIfNotExists, {"IDPV", "Codice"}, {IDPV, Codice.Trim}, {"Descrizione"}, {Codice.Trim})
        End Function

    End Class

End Namespace
