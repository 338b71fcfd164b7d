Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>Nazioni (tabella Nazione; Sigla è il codice ISO a due lettere, come IT).</summary>
    Public Class Nazioni
        Inherits AnagTabella

        Public Class Columns
            Public Const IDNazione = "IDNazione", Sigla = "Sigla"
        End Class
        Public ReadOnly DBFieldNames As New Columns

        ''' <summary>Lingua e SoloAttive sono le opzioni dei chiamanti; le ricerche sono per sigla ISO.</summary>
        Public Sub New(DBParams As MSSqlServer.DBParams, Lingua As Base.Enumerati.Lingua, SoloAttive As Boolean)
            MyBase.New(DBParams, "Nazione", "IDNazione", "Sigla")
        End Sub

        Public Function GetSigla(ID As Integer) As String
            Return CStr(GetValue("Sigla", ID))
        End Function

    End Class

End Namespace
