Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Componenti (sottomenu) degli articoli HoReCa composti per punto vendita: tabella
    ''' Articolo_PuntoVendita_HoReCaArtComposto, chiave IDArtPVHoReCaArtComposto.
    ''' </summary>
    Public Class ArtPVHoReCaArtComposto
        Inherits ArtBase(Of ArtHoReCaArtComposto, Long)

        ''' <summary>Tipo dell'entità componente (IDEntitaAnag).</summary>
        Public Enum TipoEntitaAnag As Short
            ''' <summary>
            ''' The only named code. SetDefault picks it, so a new component points to an article
            ''' unless the caller sets another code.
            ''' </summary>
            Articolo = 1
        End Enum

        ''' <summary>
        ''' A component is tied to its composed article by the pair IDPV and IDArt. CodSottoMenu and
        ''' NumRiga place it within that article. CodTipoEntitaAnag and IDEntitaAnag say which
        ''' record it is.
        ''' </summary>
        Public Structure ArtHoReCaArtComposto
            Dim ID As Long
            Dim IDPV As Integer
            Dim IDArt As Integer
            Dim CodSottoMenu As Byte
            Dim NumRiga As Integer
            Dim CodTipoEntitaAnag As TipoEntitaAnag
            Dim IDEntitaAnag As Integer

            Public Sub SetDefault()
                ' An ID of -1 marks a row not yet stored and links not yet set. CodSottoMenu and
                ' NumRiga start at 0, so the caller must assign them.
                ID = -1 : IDPV = -1 : IDArt = -1 : CodSottoMenu = 0 : NumRiga = 0 : CodTipoEntitaAnag = TipoEntitaAnag.Articolo : IDEntitaAnag = -1
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Passes the table and the key column to the base class, which builds its queries on
            ' them.
            MyBase.New(DBParams, "Articolo_PuntoVendita_HoReCaArtComposto", "IDArtPVHoReCaArtComposto")
        End Sub

        Protected Overrides Function NewItem() As ArtHoReCaArtComposto
            NewItem.SetDefault()
        End Function

        ''' <summary>Elimina tutti i componenti dell'articolo nel punto vendita.</summary>
        Public Sub ClearAllRows(IDPV As Integer, IDArt As Integer)
            ' A single statement removes every row of the pair, whatever its submenu or row
            ' number. A pair with no components deletes nothing.
            Scalar("DELETE FROM Articolo_PuntoVendita_HoReCaArtComposto WHERE IDPV = @P0 AND IDArt = @P1", IDPV, IDArt)
        End Sub

    End Class

End Namespace
