Namespace [Shared]

    ''' <summary>Controlli sui codici a barre letti da file e da cassa.</summary>
    Public Class eBarCode

        ''' <summary>
        ''' True per un EAN-8, UPC-A (12) o EAN-13 numerico con la cifra di controllo giusta: le cifre,
        ''' da destra esclusa l'ultima, pesano alternativamente 3 e 1; il controllo porta la somma al multiplo di 10.
        ''' </summary>
        Public Shared Function IsUpcEanOK(ByVal Codice As String) As Boolean
            If Codice Is Nothing OrElse Not {8, 12, 13}.Contains(Codice.Length) OrElse Not Codice.All(Function(c) c >= "0"c AndAlso c <= "9"c) Then Return False
            Dim Somma As Integer = 0
            For i = 0 To Codice.Length - 2
                Somma += (AscW(Codice(Codice.Length - 2 - i)) - 48) * If(i Mod 2 = 0, 3, 1)
            Next
            Return (10 - Somma Mod 10) Mod 10 = AscW(Codice(Codice.Length - 1)) - 48
        End Function

        ''' <summary>
        ''' True per un codice bilancia: "2" seguito da 6 cifre, la parte fissa (prefisso e codice articolo)
        ''' dell'EAN-13 a peso o prezzo variabile, di cui le bilance aggiungono importo e controllo.
        ''' </summary>
        Public Shared Function ISBilanciaBarCode(ByVal Codice As String) As Boolean
            Return Codice IsNot Nothing AndAlso Codice.Length = 7 AndAlso Codice.StartsWith("2") AndAlso Codice.All(Function(c) c >= "0"c AndAlso c <= "9"c)
        End Function

    End Class

End Namespace
