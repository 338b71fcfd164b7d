Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>
    ''' Ordinabilità degli articoli dei fornitori per punto vendita: tabella
    ''' Fornitore_PuntoVendita_Articoli, chiave IDArtFornPV. DataNPO è la data di fine ordinabilità; il campo Ordinabile è la colonna FLOrdinabile.
    ''' </summary>
    Public Class ArticoliFornPV
        Inherits ArtBase(Of ArticoloFornPV, Long)

        Public Structure ArticoloFornPV
            Dim ID As Long
            Dim IDArtForn As Long
            Dim IDPV As Integer
            Dim IDDepositoForn As Integer
            Dim Ordinabile As Boolean
            Dim DataNPO As Date

            Public Sub SetDefault()
                ID = -1 : IDArtForn = -1 : IDPV = -1 : IDDepositoForn = -1 : Ordinabile = False : DataNPO = #1/1/1900#
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Fornitore_PuntoVendita_Articoli", "IDArtFornPV")
            _FieldCols("Ordinabile") = "FLOrdinabile"
        End Sub

        Protected Overrides Function NewItem() As ArticoloFornPV
            NewItem.SetDefault()
        End Function

        Public Function GetItemID(IDArtForn As Long, IDPV As Integer) As Long
            Return FindID("IDArtForn = @P0 AND IDPV = @P1", IDArtForn, IDPV)
        End Function

        ''' <summary>Riga dell'articolo fornitore nel punto vendita; se non c'è, default per quella coppia.</summary>
        Public Overloads Function GetItem(IDArtForn As Long, IDPV As Integer) As ArticoloFornPV
            GetItem = ReadItem("IDArtForn = @P0 AND IDPV = @P1", IDArtForn, IDPV)
            If GetItem.ID = -1 Then
                GetItem.IDArtForn = IDArtForn
                GetItem.IDPV = IDPV
            End If
        End Function

        ''' <summary>Imposta (aggiungendo la riga se manca) ordinabilità e data; True se qualcosa è cambiato.</summary>
        Public Function SetInfoOrdinabilità(IDArtForn As Long, IDPV As Integer, Ordinabile As Boolean, DataNPO As Date) As Boolean
            Dim Item = GetItem(IDArtForn, IDPV)
            If Item.ID <> -1 AndAlso Item.Ordinabile = Ordinabile AndAlso Item.DataNPO = DataNPO Then Return False
            Item.Ordinabile = Ordinabile
            Item.DataNPO = DataNPO
            If Item.ID = -1 Then AddItem(Item) Else UpdItem(Item)
            Return True
        End Function

        ''' <summary>Rende non ordinabili nel punto vendita tutti gli articoli del fornitore.</summary>
        Public Sub ResetOrdinabilita(IDFornitore As Integer, IDPV As Integer)
            Scalar("UPDATE Fornitore_PuntoVendita_Articoli SET FLOrdinabile = 0 WHERE IDPV = @P1 AND IDArtForn IN " &
                   "(SELECT IDArtForn FROM Fornitore_Articoli WHERE IDFornitore = @P0)", IDFornitore, IDPV)
        End Sub

    End Class

End Namespace
