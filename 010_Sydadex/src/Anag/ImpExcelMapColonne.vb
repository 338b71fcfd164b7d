Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Colonna del foglio (F1, F2, ...) di ogni informazione di un profilo Excel (tabella ImpExcelMapColonne).</summary>
    Public Class ImpExcelMapColonne
        Inherits AnagTabella

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ImpExcelMapColonne", "IDImpExcelMapColonne")
        End Sub

        ''' <summary>La colonna del foglio per l'informazione del profilo; "" se non è mappata.</summary>
        Public Function GetItemCode(IDImpExcelTestata As Integer, CodInfoAnag As String) As String
            Return If(CStr(GetValue("Codice", FindID({"IDImpExcelTestata", "CodInfoAnag"}, IDImpExcelTestata, CodInfoAnag))), "")
        End Function

    End Class

End Namespace
