Namespace [Shared]

    Public Class Stringhe

        ''' <summary>Numero in base 36 (0-9, A-Z), es. 35 = "Z", 36 = "10".</summary>
        Public Shared Function Base36Encode(ByVal Valore As Long) As String
            Const Cifre As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            Dim Risultato As String = ""
            Dim Resto As Long = Math.Abs(Valore)
            Do
                Risultato = Cifre(CInt(Resto Mod 36)) & Risultato
                Resto \= 36
            Loop While Resto > 0
            Return If(Valore < 0, "-", "") & Risultato
        End Function

        ''' <summary>
        ''' Stand-in for the product's decoding of an encoded setting (the password in setting 49): that
        ''' encoding and its key are not rebuilt here, so the value is returned as it is stored.
        ''' </summary>
        Public Shared Function Decode(ByVal Testo As String, ByVal Chiave As String) As String
            Return Testo
        End Function

        Public Shared Function JSonDeserisalize(Of T)(ByVal Json As String) As T
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(Json)
        End Function

    End Class

End Namespace
