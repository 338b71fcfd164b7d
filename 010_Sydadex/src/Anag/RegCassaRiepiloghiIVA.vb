Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Riepiloghi IVA delle chiusure di cassa (tabella RegistratoreCassa_RiepilogoIVA).</summary>
    Public Class RegCassaRiepiloghiIVA
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' The summaries belong to a closure through IDRegCassaEOD, the key of RegsCassaEOD.
            MyBase.New(DBParams, "RegistratoreCassa_RiepilogoIVA", "IDRegCassaRiepilogoIVA")
        End Sub

        Public Structure RegCassaRiepilogoIVA
            ''' <summary>
            ''' The IDs are Long, matching RegCassaEOD.ID, unlike the Integer IDs of the lookup
            ''' tables.
            ''' </summary>
            Dim ID, IDRegCassaEOD As Long, Aliquota, Imponibile, Imposta, Totale As Decimal

            Public Sub SetDefault()
                ' IDRegCassaEOD = -1 means the summary is not yet tied to a closure.
                ID = -1 : IDRegCassaEOD = -1 : Aliquota = 0 : Imponibile = 0 : Imposta = 0 : Totale = 0
            End Sub
        End Structure

        ''' <summary>ID del riepilogo della chiusura per l'aliquota; -1 se non c'è.</summary>
        Public Overloads Function GetItemID(IDRegCassaEOD As Long, Aliquota As Decimal) As Long
            ' The lookup key is the pair (closure, rate), so one closure holds at most one row
            ' found per rate. For example, (15, 22) and (15, 10) are separate rows.
            Return FindID({"IDRegCassaEOD", "Aliquota"}, IDRegCassaEOD, Aliquota)
        End Function

        ''' <summary>Segna come esportati i riepiloghi della chiusura.</summary>
        Public Sub SetExportFlag(IDRegCassaEOD As Long)
            ' Rows are selected by IDRegCassaEOD, not by their own key, so one call marks every
            ' summary of the closure. RegsCassaEOD.SetExportFlag, by contrast, marks a single row.
            SetExported("IDRegCassaEOD", IDRegCassaEOD)
        End Sub

        Public Function GetItem(ID As Long) As RegCassaRiepilogoIVA
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

        Public Sub AddItem(ByRef Item As RegCassaRiepilogoIVA)
            ' ByRef returns the new Long ID to the caller's structure.
            Item.ID = Insert(Item)
        End Sub

        Public Sub UpdItem(ByRef Item As RegCassaRiepilogoIVA)
            Update(Item)
        End Sub

    End Class

End Namespace
