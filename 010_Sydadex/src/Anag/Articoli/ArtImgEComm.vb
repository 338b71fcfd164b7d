Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>Immagini e-commerce secondarie degli articoli (IDArt, PathImmagine): tabella Articolo_ECommImg.</summary>
    Public Class ArtImgEComm
        Inherits AnagBase

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_ECommImg", "viewArticolo_ECommImg", {"IDArtECommImg"})
        End Sub

    End Class

End Namespace
