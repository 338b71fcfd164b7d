Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Operatori di cassa per punto vendita (tabella OperatoreRegCassa).</summary>
    Public Class OperatoriRegCassa
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "OperatoreRegCassa", "IDOperatoreRegCassa")
        End Sub

        ''' <summary>ID del codice nel punto vendita; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(Codice As String, IDPV As Integer, AddIfNotExists As Boolean) As Integer
            Return FindOrAdd(AddIfNotExists, {"IDPV", "Codice"}, {IDPV, Codice.Trim}, {"Descrizione"}, {Codice.Trim})
        End Function

    End Class

End Namespace
