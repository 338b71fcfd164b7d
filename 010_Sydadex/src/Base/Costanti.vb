Namespace Base

    ''' <summary>
    ''' Costanti condivise (visibili con Imports Sydadex.Base).
    ''' </summary>
    Public Module Costanti
        ' ID restituito da GetItemID quando l'elemento non esiste.
        Public Const GENERIC_ID_NOT_VALID As Integer = -1
        Public Const FormatYYMMDD As String = "yyMMdd"
        Public Const FormatYYYYMMDD As String = "yyyyMMdd"
    End Module

    ' Tipi di movimento di magazzino delle righe di vendita (DocVendRighe.AddItem).
    Public Enum elencoTipiMovimento As Short
        FatturatoAcquisito = 1
    End Enum

End Namespace
