Imports Sydadex.DB.SqlServer

Namespace Doc

    ''' <summary>
    ''' Testate delle rifatturazioni (tabella DocRifatTestata); la vista viewDocVendTestata le mostra
    ''' tra i documenti di vendita con ID negativo.
    ''' </summary>
    Public Class DocRifatTestate
        Inherits DocFatturaPABase

        ' Codes after those of DocVendTestata_Tipo: re-invoices show in viewDocVendTestata.
        Public Enum Tipo As Short
            NotaCreditoFornitore = 13
        End Enum

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocRifatTestata", "viewDocRifatTestata", "IDDocRifatTestata")
        End Sub

    End Class

    ''' <summary>Righe delle rifatturazioni (tabella DocRifatRiga, stesse colonne delle righe di vendita).</summary>
    Public Class DocRifatRighe
        Inherits DocRigheBase

        Public Class FN
            Public Const IDDocRifatTestata = "IDDocRifatTestata", NumRiga = "NumRiga"
        End Class

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocRifatRiga", "viewDocRifatRiga", "IDDocRifatTestata")
        End Sub

    End Class

    ''' <summary>Riepiloghi IVA delle rifatturazioni (tabella DocRifatRiepilogoIVA, vista con aliquota e descrizione).</summary>
    Public Class DocRifatRiepiloghiIVA
        Inherits DocRigheBase

        Public Class FN
            Public Const IDDocRifatTestata = "IDDocRifatTestata", Aliquota = "Aliquota"
        End Class

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "DocRifatRiepilogoIVA", "viewDocRifatRiepilogoIVA", "IDDocRifatTestata", "IDAliquotaIVA")
        End Sub

    End Class

End Namespace
