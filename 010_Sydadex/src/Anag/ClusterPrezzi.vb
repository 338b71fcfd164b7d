Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Cluster (listini) di prezzi di vendita dei punti vendita (tabella ClusterPrezzi).</summary>
    Public Class ClusterPrezzi
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' Table ClusterPrezzi with key IDClusterPrezzi.
            MyBase.New(DBParams, "ClusterPrezzi", "IDClusterPrezzi")
        End Sub

        Public Structure ClusterPrezzi
            Dim ID As Integer, Codice, Descrizione As String

            Public Sub SetDefault()
                ID = -1 : Codice = "" : Descrizione = ""
            End Sub
        End Structure

        ''' <summary>Il cluster predefinito (FLDefault = 1, altrimenti il primo); -1 se non ce ne sono.</summary>
        Public Overloads Function GetItemID() As Integer
            ' FLDefault DESC puts flagged rows first, and the ID order breaks ties. With clusters
            ' 3 and 7 both flagged, the result is 3. With none flagged, it is the lowest ID. TOP 1
            ' limits the result to a single value. Table and column names come from the object's
            ' own fields, not from callers.
            Dim V = _MSSqlServer.ExecuteScalar($"SELECT TOP 1 {_IDField} FROM {_TableName} ORDER BY FLDefault DESC, {_IDField}", _DBConn)
            ' When ExecuteScalar returns Nothing, the result is -1. Otherwise the value is
            ' converted with CInt.
            Return If(V Is Nothing, -1, CInt(V))
        End Function

        Public Function GetItemCode(ID As Integer) As String
            ' If GetValue returns Nothing, CStr passes Nothing on, not "".
            Return CStr(GetValue("Codice", ID))
        End Function

        Public Function GetItem(ID As Integer) As ClusterPrezzi
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

    End Class

End Namespace
