Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer

Namespace Fidelity

    ''' <summary>Movimenti delle tessere fidelity (tabella TessFidMov).</summary>
    Public Class TessFidMovs
        Inherits AnagBaseItemWithInt64ID

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "TessFidMov", "TessFidMov", "IDTessFidMov", {"IDTessFidMov"})
        End Sub

        ''' <summary>Segna il movimento come inviato alle casse.</summary>
        Public Sub SetExportFlag(IDTessFidMov As Long)
            _MSSqlServer.ExecuteScalar("UPDATE TessFidMov SET FLExport = 1 WHERE IDTessFidMov = @ID", _DBConn, {"@ID"}, {IDTessFidMov})
        End Sub

    End Class

End Namespace
