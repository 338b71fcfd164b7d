Namespace [Shared]

    Public Class MathFunctions

        ''' <summary>
        ''' Scorpora l'IVA da un importo ivato: Importo / (1 + AliquotaIVA / 100).
        ''' </summary>
        ''' <param name="Decimali">Decimali di arrotondamento; 0 = nessun arrotondamento</param>
        Public Shared Function MenoIVA(ByVal Importo As Decimal, ByVal AliquotaIVA As Decimal, ByVal Decimali As Integer) As Decimal
            Dim Valore As Decimal = Importo / (1 + AliquotaIVA / 100)
            If Decimali = 0 Then Return Valore
            Return Math.Round(Valore, Decimali, MidpointRounding.AwayFromZero)
        End Function

    End Class

End Namespace
