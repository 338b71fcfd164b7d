Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Reparti cassa (tabella RepartoCassa; Codice è il numero del reparto sulle casse).</summary>
    Public Class RepartiCassa
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "RepartoCassa", "IDRepartoCassa")
        End Sub

        Public Structure RepartoCassa
            Dim ID, Codice As Integer, Descrizione As String, AliquotaIVA, PercMargine As Decimal

            Public Sub SetDefault()
                ID = -1 : Codice = 0 : Descrizione = "" : AliquotaIVA = 0 : PercMargine = 0
            End Sub
        End Structure

        ''' <summary>ID del reparto con questo codice cassa; se non c'è e AddIfNotExists è True lo inserisce.</summary>
        Public Overloads Function GetItemID(Codice As Integer, Optional AddIfNotExists As Boolean = False) As Integer
            Return FindOrAdd(AddIfNotExists, {"Codice"}, {Codice}, {"Descrizione"}, {"REPARTO " & Codice})
        End Function

        ''' <summary>Il reparto predefinito (FLDefault = 1).</summary>
        Public Function GetDefaultItemID() As Integer
            Return FindID({"FLDefault"}, True)
        End Function

        ''' <summary>Il reparto dei tabacchi (FLTabacchi = 1).</summary>
        Public Function GetItemID_Tabacchi() As Integer
            Return FindID({"FLTabacchi"}, True)
        End Function

        ''' <summary>Il banco bilancia del reparto; -1 se non ne ha.</summary>
        Public Function GetItemIDBancoBilancia(IDRepartoCassa As Integer) As Integer
            Return If(GetValue("IDBancoBilancia", IDRepartoCassa), -1)
        End Function

        ''' <summary>Il codice cassa del reparto, come testo.</summary>
        Public Function GetItemCodiceCassa(IDRepartoCassa As Integer) As String
            Return CStr(GetValue("Codice", IDRepartoCassa))
        End Function

        Public Function GetItem(ID As Integer) As RepartoCassa
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As RepartoCassa)
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As RepartoCassa)
            Update(Item)
        End Sub

    End Class

End Namespace
