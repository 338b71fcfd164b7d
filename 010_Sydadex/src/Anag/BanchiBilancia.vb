Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Banchi bilancia (tabella BancoBilancia; Codice è il numero del banco).</summary>
    Public Class BanchiBilancia
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "BancoBilancia", "IDBancoBilancia")
        End Sub

        ''' <summary>ID del banco con questo numero; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(Codice As Byte, AddIfNotExists As Boolean) As Integer
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice}, {"Descrizione"}, {"BANCO " & Codice})
        End Function

    End Class

End Namespace
