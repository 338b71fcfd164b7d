Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>Transazioni dei cassetti automatici (tabella EDrawerTrans, una riga per transazione).</summary>
    Public Class EDrawerTransactions
        Inherits DocBase

        Public Class EDrawerTransaction
            Public ID As Long = -1
            Public CodTipo As Short
            Public CodPV As String = ""
            Public CodCassetto As Integer
            Public Codice As Integer
            Public Inizio As Date = #1/1/1900#
            Public Fine As Date = #1/1/1900#
            Public ValRichiesti As Decimal
            Public ValInseriti As Decimal
            Public ValErogati As Decimal
            Public ValNonErogati As Decimal
        End Class

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "EDrawerTrans", "EDrawerTrans", "IDEDrawerTrans", {"IDEDrawerTrans"})
        End Sub

        ''' <summary>Transazione del cassetto del PV con quel codice e inizio; -1 se non c'è.</summary>
        Public Function GetItemID(CodPV As String, CodCassetto As Integer, Codice As Integer, Inizio As Date) As Long
            Return FindID("CodPV = @p0 AND CodCassetto = @p1 AND Codice = @p2 AND Inizio = @p3", CodPV, CodCassetto, Codice, Inizio)
        End Function

        Public Sub AddItem(Item As EDrawerTransaction)
            Item.ID = InsertItem(Item)
        End Sub

        ''' <summary>Elimina le transazioni (con i dettagli) del cassetto del PV iniziate nel giorno; restituisce quante erano.</summary>
        Public Function DelItems(CodPV As String, CodCassetto As Integer, Data As Date) As Integer
            Const Wh = "CodPV = @p0 AND CodCassetto = @p1 AND CAST(Inizio AS date) = @p2"
            Return CInt(Scalar($"DELETE FROM EDrawerTransDetail WHERE IDEDrawerTrans IN (SELECT IDEDrawerTrans FROM EDrawerTrans WHERE {Wh}); " &
                               $"DELETE FROM EDrawerTrans WHERE {Wh}; SELECT @@ROWCOUNT", CodPV, CodCassetto, Data.Date))
        End Function

    End Class

End Namespace

Namespace Doc.EDrawerTransactionDetails

    ''' <summary>Tagli (quantità per valore, in centesimi) di una lista della transazione e suo valore totale.</summary>
    Public Class EDrawerTransactionDetail
        Public IDEDrawerTrans As Long
        Public Tipo As EDrawerTransactionDetails_Tipo
        Public Qta00001, Qta00002, Qta00005, Qta00010, Qta00020, Qta00050, Qta00100, Qta00200, Qta00500 As Integer
        Public Qta01000, Qta02000, Qta05000, Qta10000, Qta20000, Qta50000 As Integer
        Public ValTotale As Decimal
    End Class

    ''' <summary>Dettagli delle transazioni dei cassetti (tabella EDrawerTransDetail, chiave IDEDrawerTrans e Tipo).</summary>
    Public Class EDrawerTransactionDetails
        Inherits DocRigheBase

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "EDrawerTransDetail", "EDrawerTransDetail", "IDEDrawerTrans", "Tipo")
        End Sub

        Public Sub AddItem(Item As EDrawerTransactionDetail)
            InsertItem(Item, False)
        End Sub

    End Class

End Namespace
