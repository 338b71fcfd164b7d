Imports Sydadex.DB.SqlServer

Namespace Anag

    ''' <summary>
    ''' Informazioni (colonne) che un foglio Excel può fornire per tipo di anagrafica (tabella
    ''' ImpExcelAnagInfo: codice, descrizione, obbligatorietà, controlli numerici, elenco di valori
    ''' ammessi "|A|B|").
    ''' </summary>
    Public Class ImpExcelAnagInfo
        Inherits AnagTabella

        Public Enum TipoAnag As Short
            Articolo = 1
            Offerta = 2
        End Enum

        Public Class Fields
            Public Const CodTipo = "CodTipo", Codice = "Codice", Descrizione = "Descrizione", FLObbligatoria = "FLObbligatoria"
            Public Const FLNumerico = "FLNumerico", FLNumericoPositivo = "FLNumericoPositivo", Enumerato = "Enumerato"
        End Class

        Public Sub New(DBParams As MSSqlServer.DBParams)
            MyBase.New(DBParams, "ImpExcelAnagInfo", "IDImpExcelAnagInfo")
        End Sub

    End Class

End Namespace
