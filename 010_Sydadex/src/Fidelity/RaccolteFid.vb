Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Raccolte punti della fidelity (tabella RaccoltaFid).</summary>
    Public Class RaccolteFid
        Inherits AnagBaseItemWithIntIDAndStrCode

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "RaccoltaFid", "RaccoltaFid", "IDRaccoltaFid", "Codice", {"IDRaccoltaFid"})
        End Sub

        ''' <summary>
        ''' ID della raccolta con questo codice; se non c'è e AddIfNotExists la crea (descrizione = codice, valida
        ''' oggi). Codice vuoto = nessuna raccolta (-1).
        ''' </summary>
        Public Overloads Function GetItemID(Codice As String, AddIfNotExists As Boolean) As Integer
            If String.IsNullOrWhiteSpace(Codice) Then Return -1
            Dim ID = GetItemID(Codice)
            If ID = -1 AndAlso AddIfNotExists Then
                ID = CInt(_MSSqlServer.ExecuteScalar("INSERT INTO RaccoltaFid (Codice, Descrizione, DataInizio, DataFine, DataFineRitiroPremi) " &
                                                     "OUTPUT INSERTED.IDRaccoltaFid VALUES (@Codice, @Codice, @Data, @Data, @Data)",
                                                     _DBConn, {"@Codice", "@Data"}, {Codice.Trim, Date.Today}))
            End If
            Return ID
        End Function

        ''' <summary>ID della raccolta in corso alla data (la più recente se più d'una); -1 se nessuna.</summary>
        Public Overloads Function GetItemID(Data As Date) As Integer
            Dim Value = _MSSqlServer.ExecuteScalar("SELECT TOP 1 IDRaccoltaFid FROM RaccoltaFid WHERE @Data BETWEEN DataInizio AND DataFine ORDER BY DataInizio DESC",
                                                   _DBConn, {"@Data"}, {Data.Date})
            Return If(Value Is Nothing OrElse IsDBNull(Value), -1, CInt(Value))
        End Function

    End Class

End Namespace
