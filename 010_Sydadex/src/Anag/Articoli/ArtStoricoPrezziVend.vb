Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>Storico dei prezzi di vendita per cluster: tabella Articolo_StoricoPrezziVend, chiave IDArtStoricoPrezzoVend.</summary>
    Public Class ArtStoricoPrezziVend
        Inherits ArtBase(Of ArtStoricoPrezzoVend, Long)

        ''' <summary>Origine della variazione di prezzo.</summary>
        Public Enum Causale As Short
            ''' <summary>
            ''' The codes are stored as a Short in CodCausale. SetDefault leaves CodCausale at 0,
            ''' which no name here covers, so the caller must choose a cause.
            ''' </summary>
            PrelListino = 1
            VariazioneCeDi = 2
            PrezzoConsigliatoCeDi = 3
            PromoOfferman = 4
        End Enum

        ''' <summary>
        ''' A history row keeps only the five price levels that include VAT (Ivato), for one
        ''' article, one cluster and one date. Net and purchase prices are not kept.
        ''' </summary>
        Public Structure ArtStoricoPrezzoVend
            Dim ID As Long
            Dim IDArt As Integer
            Dim IDClusterPrezzi As Integer
            Dim Data As Date
            Dim CodCausale As Causale
            Dim PrezzoVendIvato As Decimal
            Dim PrezzoVendIvato2 As Decimal
            Dim PrezzoVendIvato3 As Decimal
            Dim PrezzoVendIvato4 As Decimal
            Dim PrezzoVendIvato5 As Decimal

            Public Sub SetDefault()
                ' Data takes today's date with no time part, so two changes on the same day share
                ' the same Data.
                ID = -1 : IDArt = -1 : IDClusterPrezzi = -1 : Data = Now.Date : CodCausale = 0
                PrezzoVendIvato = 0 : PrezzoVendIvato2 = 0 : PrezzoVendIvato3 = 0 : PrezzoVendIvato4 = 0 : PrezzoVendIvato5 = 0
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Articolo_StoricoPrezziVend", "IDArtStoricoPrezzoVend")
        End Sub

        Protected Overrides Function NewItem() As ArtStoricoPrezzoVend
            NewItem.SetDefault()
        End Function

    End Class

End Namespace
