Imports Sydadex.DB.SqlServer

Namespace Contabilita

    ''' <summary>Schemi di pagamento dei fornitori (tabella FornSchemaPag).</summary>
    Public Class FornSchemiPag
        Inherits Doc.DocBase

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "FornSchemaPag", "FornSchemaPag", "IDSchemaPagForn", {"IDSchemaPagForn"})
        End Sub

        ''' <summary>ID dello schema predefinito (FLDefault); -1 se non c'è.</summary>
        Public Function GetItemID() As Integer
            Return CInt(FindID("FLDefault = 1"))
        End Function

        ''' <summary>ID dello schema delle note di credito (FLNoteCredito); -1 se non c'è.</summary>
        Public Function GetNoteCreditoItemID() As Integer
            Return CInt(FindID("FLNoteCredito = 1"))
        End Function

    End Class

End Namespace
