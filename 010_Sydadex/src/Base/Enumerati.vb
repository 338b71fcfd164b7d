Namespace Base

    ''' <summary>
    ''' Enumerati condivisi dalle parti del gestionale.
    ''' </summary>
    Public Class Enumerati

        Public Enum DocVendRiga_Tipo As Short
            Merce = 1
            Nota = 2
            FreccGiuInizio = 3
            FreccGiuFine = 4
        End Enum

        Public Enum DocVendRiga_TipoOmaggio As Short
            NonOmaggio = 0
        End Enum

        Public Enum Articolo_TipoVend As Short
            QuantitaFissa = 0
        End Enum

    End Class

End Namespace
