Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Titolari delle tessere fidelity (tabella ClienteFid; nome e cognome cifrati con la pass phrase).</summary>
    Public Class ClientiFid
        Inherits AnagBaseItemWithIntIDAndStrCode

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFid", "ClienteFid", "IDClienteFid", "Codice", {"IDClienteFid"})
        End Sub

    End Class

End Namespace
