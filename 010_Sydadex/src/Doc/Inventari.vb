Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Inventari dei PV (tabella Inventario, vista viewInventario con il codice del PV).</summary>
    Public Class Inventari
        Inherits DocBase

        ''' <summary>
        ''' Inventory header. IDPV ties it to a store, while CodPV holds the store code.
        ''' </summary>
        Public Structure Inventario
            Dim ID As Long
            Dim IDPV As Integer
            Dim CodTipo As Inventario_Tipo
            Dim CodStato As Inventario_Stato
            Dim Numero As Integer
            Dim Data As Date
            Dim DataAtt As Date
            Dim Nota As String
            Dim CodPV As String

            ''' <summary>
            ''' Unlike the other structures here, both dates default to today rather than a 1900
            ''' sentinel, and a new inventory starts in state Bozza.
            ''' </summary>
            Public Sub SetDefault()
                ID = -1 : IDPV = -1 : CodTipo = Nothing : CodStato = Inventario_Stato.Bozza : Numero = 0 : Data = Now.Date : DataAtt = Now.Date
                Nota = "" : CodPV = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "Inventario", "viewInventario", "IDInventario", {"IDInventario"})
        End Sub

        ''' <summary>Inventario del PV con numero e data; -1 se non c'è.</summary>
        Public Function GetItemID(IDPV As Integer, Numero As Integer, Data As Date) As Long
            ' Data.Date removes the time, so a call with Now finds today's inventory with that
            ' number.
            Return FindID("IDPV = @p0 AND Numero = @p1 AND Data = @p2", IDPV, Numero, Data.Date)
        End Function

        Public Function GetItem(ID As Long) As Inventario
            Return ReadItem(Of Inventario)(ID)
        End Function

        ''' <summary>
        ''' ByRef returns the new ID to the caller's variable.
        ''' </summary>
        Public Sub AddItem(ByRef Item As Inventario)
            Item.ID = InsertItem(Item)
        End Sub

        ''' <summary>Elimina l'inventario con le sue liste e i loro articoli.</summary>
        Public Sub DelItem(ByRef Item As Inventario)
            ' Deletes bottom up in one batch: first the articles (reached through their list's
            ' IDInventario), then the lists, then the inventory. This order leaves no row pointing
            ' at a removed parent. Item.ID keeps its value afterwards.
            Scalar("DELETE A FROM InventarioListaArticolo A JOIN InventarioLista L ON L.IDListaInv = A.IDListaInv WHERE L.IDInventario = @p0; " &
                   "DELETE FROM InventarioLista WHERE IDInventario = @p0; DELETE FROM Inventario WHERE IDInventario = @p0", Item.ID)
        End Sub

    End Class

    ''' <summary>Liste di un inventario (tabella InventarioLista).</summary>
    Public Class InventarioListe
        Inherits DocBase

        ''' <summary>
        ''' One list of an inventory. InventarioListaArticolo rows point to its ID through
        ''' IDListaInv, as the join in DelItem shows.
        ''' </summary>
        Public Structure InventarioLista
            Dim ID As Long
            Dim IDInventario As Long
            Dim Codice As String
            Dim Descrizione As String
            Dim Nota As String

            Public Sub SetDefault()
                ID = -1 : IDInventario = -1 : Codice = "" : Descrizione = "" : Nota = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "InventarioLista", "viewInventarioLista", "IDListaInv", {"IDListaInv"})
        End Sub

        ''' <summary>
        ''' The ID is written back so that articles can then be added with IDListaInv set to it.
        ''' </summary>
        Public Sub AddItem(ByRef Item As InventarioLista)
            Item.ID = InsertItem(Item)
        End Sub

    End Class

    ''' <summary>Articoli contati in una lista d'inventario (tabella InventarioListaArticolo, numerati per lista).</summary>
    Public Class InventarioListaArticoli
        Inherits DocRigheBase

        ''' <summary>
        ''' One counted article in a list. NumRiga orders the articles within the list, and QtaConf
        ''' and Quantita are Decimal, so fractional counts fit.
        ''' </summary>
        Public Structure InventarioListaArticolo
            Dim IDListaInv As Long
            Dim NumRiga As Integer
            Dim IDArt As Integer
            Dim CodCassa As String
            Dim CodLetturaTerm As String
            Dim Descrizione As String
            Dim IDUnitaMisuraConf As Integer
            Dim QtaConf As Decimal
            Dim Quantita As Decimal
            Dim AliquotaIVA As Decimal
            Dim Nota As String

            Public Sub SetDefault()
                IDListaInv = -1 : NumRiga = 0 : IDArt = -1 : CodCassa = "" : CodLetturaTerm = "" : Descrizione = "" : IDUnitaMisuraConf = -1
                QtaConf = 0 : Quantita = 0 : AliquotaIVA = 0 : Nota = ""
            End Sub
        End Structure

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "InventarioListaArticolo", "viewInventarioListaArticolo", "IDListaInv")
        End Sub

        ''' <summary>Aggiunge l'articolo in coda alla lista (NumRiga successivo).</summary>
        Public Sub AddItem(Item As InventarioListaArticolo)
            ' Gives the article the number after those already in the list. The caller's copy
            ' keeps its old NumRiga because Item is passed ByVal.
            Item.NumRiga = NextNumRiga(Item.IDListaInv)
            InsertItem(Item, False)
        End Sub

    End Class

End Namespace
