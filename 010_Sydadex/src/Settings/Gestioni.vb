Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Settings

    ''' <summary>Aree di gestione abilitate (tabella Gestioni, codici di Base.Enumerati.Gestioni).</summary>
    Public Class Gestioni
        Inherits AnagBase

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Gestioni", "Gestioni", {"CodGestione"})
        End Sub

        ''' <summary>True se la gestione è abilitata; False se non è in tabella.</summary>
        Public Function GetCodAbilitazione(CodGestione As Integer) As Boolean
            Dim Value = _MSSqlServer.ExecuteScalar("SELECT CodAbilitazione FROM Gestioni WHERE CodGestione = @CodGestione", _DBConn, {"@CodGestione"}, {CodGestione})
            Return Value IsNot Nothing AndAlso Not IsDBNull(Value) AndAlso CBool(Value)
        End Function

    End Class

End Namespace
