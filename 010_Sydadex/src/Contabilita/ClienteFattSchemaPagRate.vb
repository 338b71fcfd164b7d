Imports Sydadex.DB.SqlServer

Namespace Contabilita

    ''' <summary>Rate degli schemi di pagamento dei clienti fatturati (tabella ClienteFattSchemaPagRata).</summary>
    Public Class ClienteFattSchemaPagRate
        Inherits Doc.DocBase

        Public Structure ClienteFattSchemaPagRata
            Dim Giorni As Short
            Dim FineMese As Boolean
            ''' <summary>Quota della rata in percentuale (50 = metà).</summary>
            Dim Percentuale As Decimal
        End Structure

        ''' <summary>
        ''' Table and key column are passed by name, the key column also being the only entry of the
        ''' key array handed to the base.
        ''' </summary>
        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ClienteFattSchemaPagRata", "ClienteFattSchemaPagRata", "IDSchemaPagClienteFattRata", {"IDSchemaPagClienteFattRata"})
        End Sub

        Public Function GetItem(ID As Integer) As ClienteFattSchemaPagRata
            ' The item comes back as a structure, so the caller gets its own copy and changing its
            ' fields alters nothing held elsewhere.
            Return ReadItem(Of ClienteFattSchemaPagRata)(ID)
        End Function

    End Class

End Namespace
