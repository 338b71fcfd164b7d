Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Categorie delle tessere fidelity (tabella CategoriaTessFid); GetItemID(Codice) dalla base.</summary>
    Public Class CategorieTessFid
        Inherits AnagBaseItemWithIntIDAndStrCode

        ''' <summary>
        ''' Both table arguments are CategoriaTessFid. IDCategoriaTessFid is the integer ID and key,
        ''' and Codice is the string code that GetItemID looks up.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "CategoriaTessFid", "CategoriaTessFid", "IDCategoriaTessFid", "Codice", {"IDCategoriaTessFid"})
        End Sub

    End Class

End Namespace
