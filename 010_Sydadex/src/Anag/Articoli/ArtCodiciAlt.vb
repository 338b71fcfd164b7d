Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

    ''' <summary>Codici alternativi degli articoli per tipo di codice: tabella Articolo_CodiciAlt.</summary>
    Public Class ArtCodiciAlt
        Inherits AnagBase

        Public Sub New(DBParams As MSSqlServer.DBParams)
            ' The table and view names are the same, so reads and writes both use
            ' Articolo_CodiciAlt; the key fields passed on are the pair IDArt and IDArtTipoCodAlt.
            MyBase.New(DBParams, "Articolo_CodiciAlt", "Articolo_CodiciAlt", {"IDArt", "IDArtTipoCodAlt"})
        End Sub

        ''' <summary>Codici del tipo dato, per IDArt.</summary>
        Public Function ItemHashList(IDArtTipoCodAlt As Integer) As Hashtable
            Dim List As New Hashtable
            For Each Row As DataRow In _MSSqlServer.GetDataTable(SelectSQL("IDArt, Codice", "IDArtTipoCodAlt = @Tipo", Nothing, 0), _DBConn, Timeout:=360, ParamNames:={"@Tipo"}, ParamValues:={IDArtTipoCodAlt}).Rows
                ' Keys are boxed Integer, so lookups must use an Integer: a boxed Long 5 is a
                ' different Hashtable key from an Integer 5. Codes are trimmed, and a repeated
                ' IDArt keeps the last row read.
                List(CInt(Row("IDArt"))) = Row("Codice").ToString.Trim
            Next
            Return List
        End Function

    End Class

End Namespace
