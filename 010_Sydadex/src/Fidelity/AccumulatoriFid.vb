Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Saldi punti per tessera e raccolta (tabella AccumulatoreFid).</summary>
    Public Class AccumulatoriFid
        Inherits AnagBase

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "AccumulatoreFid", "AccumulatoreFid", {"IDTessFid", "IDRaccoltaFid"})
        End Sub

    End Class

End Namespace
