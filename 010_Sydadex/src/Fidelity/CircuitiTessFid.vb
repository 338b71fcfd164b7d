Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Circuiti delle tessere fidelity (tabella CircuitoTessFid).</summary>
    Public Class CircuitiTessFid
        Inherits AnagBaseItemWithIntIDAndStrCode

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Uses CircuitoTessFid as both table and read source. IDCircuitoTessFid is the integer
            ' ID and key, and Codice is the looked-up code.
            MyBase.New(DBParams, "CircuitoTessFid", "CircuitoTessFid", "IDCircuitoTessFid", "Codice", {"IDCircuitoTessFid"})
        End Sub

    End Class

End Namespace
