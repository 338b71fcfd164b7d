Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>Distinta base di vendita (componenti degli articoli): tabella Articolo_DistintaBaseVend, chiave IDArtDiBaVend.</summary>
    Public Class ArtDiBaVend
        Inherits ArtBase(Of Componente, Long)

        ''' <summary>
        ''' IDArt is the article the bill belongs to, and IDArtComponente is the article used in it,
        ''' in Quantita of IDUnitaMisura.
        ''' </summary>
        Public Structure Componente
            Dim ID As Long
            Dim IDArt As Integer
            Dim NumRiga As Integer
            Dim IDArtComponente As Integer
            Dim IDUnitaMisura As Integer
            Dim Quantita As Decimal

            Public Sub SetDefault()
                ID = -1 : IDArt = -1 : NumRiga = 0 : IDArtComponente = -1 : IDUnitaMisura = -1 : Quantita = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_DistintaBaseVend", "IDArtDiBaVend")
        End Sub

        Protected Overrides Function NewItem() As Componente
            NewItem.SetDefault()
        End Function

        ''' <summary>Componente con questo numero di riga; -1 se non c'è.</summary>
        Public Function GetItemID(NumRiga As Integer) As Long
            ' The filter is NumRiga alone, not the article, and TOP 1 has no ORDER BY. If several
            ' articles have that row number, any one of their IDs comes back; ToID gives -1 when
            ' there is none.
            Return FindID("NumRiga = @P0", NumRiga)
        End Function

    End Class

End Namespace
