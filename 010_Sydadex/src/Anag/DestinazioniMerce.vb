Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Destinazioni della merce (tabella DestinazioneMerce).</summary>
    Public Class DestinazioniMerce
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Sets only the table DestinazioneMerce and its key. Every operation comes from the
            ' inherited AnagTabella members, because this class adds none.
            MyBase.New(DBParams, "DestinazioneMerce", "IDDestinazioneMerce")
        End Sub

    End Class

End Namespace
