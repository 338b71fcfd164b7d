Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Aliquote IVA (tabella AliquotaIVA).</summary>
    Public Class AliquoteIVA
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "AliquotaIVA", "IDAliquotaIVA")
        End Sub

        Public Structure AliquotaIVA
            Dim ID As Integer, Codice, Descrizione As String, Aliquota As Decimal, FatturaPA_Natura As Base.Enumerati.AliquoteIVA_FatturaPA_Natura

            Public Sub SetDefault()
                ID = -1 : Codice = "" : Descrizione = "" : Aliquota = 0 : FatturaPA_Natura = Nothing
            End Sub
        End Structure

        ''' <summary>
        ''' ID dell'aliquota (e del codice, se dato); se non c'è e AddIfNotExists è True la inserisce
        ''' con quel codice (o l'aliquota come codice).
        ''' </summary>
        Public Overloads Function GetItemID(Aliquota As Decimal, Optional Codice As String = Nothing, Optional AddIfNotExists As Boolean = False) As Integer
            Dim Cod = If(Codice, "").Trim
            If Cod = "" Then Return FindOrAdd(AddIfNotExists, {"Aliquota"}, {Aliquota}, {"Codice", "Descrizione"}, {Aliquota.ToString, "IVA " & Aliquota.ToString})
            Return FindOrAdd(AddIfNotExists, {"Aliquota", "Codice"}, {Aliquota, Cod}, {"Descrizione"}, {"IVA " & Aliquota.ToString})
        End Function

        ''' <summary>La prima aliquota con questa natura FatturaPA (operazioni non imponibili/esenti).</summary>
        Public Overloads Function GetItemID(Natura As Base.Enumerati.AliquoteIVA_FatturaPA_Natura) As Integer
            Return FindID({"FatturaPA_Natura"}, CShort(Natura))
        End Function

        ''' <summary>L'aliquota predefinita (FLDefault = 1).</summary>
        Public Function GetDefaultItemID() As Integer
            Return FindID({"FLDefault"}, True)
        End Function

        ''' <summary>Il valore dell'aliquota predefinita; 0 se non c'è.</summary>
        Public Function GetAliquotaDefault() As Decimal
            Return CDec(If(GetValue("Aliquota", GetDefaultItemID()), 0D))
        End Function

        Public Function GetItem(ID As Integer) As AliquotaIVA
            GetItem.SetDefault()
            Return Read(GetItem, ID)
        End Function

    End Class

End Namespace
