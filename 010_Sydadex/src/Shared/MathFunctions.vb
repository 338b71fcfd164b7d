Namespace [Shared]

    Public Class MathFunctions

        ' Standard and the other names: every caller means the same formula, the discount
        ' percentages applied in cascade (10+5 = x 0.90 x 0.95), as ImportoNetto computes it.
        Public Enum TipoFormula
            Standard = 0
            PrzMinoriSconti = 0
            Sconto_1_Sconto_2 = 0
            Moltiplicazione = 0
            CostoScortaPiena = 0
            NoPromo = 0
        End Enum

        Public Structure TotaliRiga
            Public Totale As Decimal
        End Structure

        ''' <summary>
        ''' Scorpora l'IVA da un importo ivato: Importo / (1 + AliquotaIVA / 100).
        ''' </summary>
        ''' <param name="Decimali">Decimali di arrotondamento (2 se omesso, come per i prezzi); 0 = nessun arrotondamento</param>
        Public Shared Function MenoIVA(ByVal Importo As Decimal, ByVal AliquotaIVA As Decimal, Optional ByVal Decimali As Integer = 2) As Decimal
            Dim Valore As Decimal = Importo / (1 + AliquotaIVA / 100)
            Return Arrotonda(Valore, Decimali)
        End Function

        ''' <summary>Aggiunge l'IVA a un imponibile: Importo * (1 + AliquotaIVA / 100).</summary>
        Public Shared Function PiuIVA(ByVal Importo As Decimal, ByVal AliquotaIVA As Decimal, ByVal Decimali As Integer) As Decimal
            Return Arrotonda(Importo * (1 + AliquotaIVA / 100), Decimali)
        End Function

        ''' <summary>Toglie una percentuale calcolata sull'importo stesso (es. l'aggio sul prezzo di vendita).</summary>
        Public Shared Function MenoPercentuale(ByVal Importo As Decimal, ByVal Percentuale As Decimal, ByVal Decimali As Integer) As Decimal
            Return Arrotonda(Importo * (1 - Percentuale / 100), Decimali)
        End Function

        ''' <summary>
        ''' Prezzo netto: Importo con gli sconti percentuali in cascata (ScontoPerc e ScontoMerce, "10+5"),
        ''' meno ScontoVal, più CostoAggPerc (sull'importo) e CostoAggVal.
        ''' </summary>
        Public Shared Function ImportoNetto(ByVal Importo As Decimal, ByVal CostoAggVal As Decimal, ByVal CostoAggPerc As Decimal,
                                            ByVal ScontoVal As Decimal, ByVal ScontoPerc As String, Optional ByVal ScontoMerce As String = "",
                                            Optional ByVal Decimali As Integer = 0, Optional ByVal Formula As TipoFormula = TipoFormula.Standard) As Decimal
            Return Arrotonda(Importo * FattoreSconti(ScontoPerc, ScontoMerce) - ScontoVal + Importo * CostoAggPerc / 100 + CostoAggVal, Decimali)
        End Function

        ''' <summary>Inversa di ImportoNetto: il prezzo lordo che con gli stessi costi e sconti dà il netto Importo.</summary>
        Public Shared Function ImportoLordo(ByVal Importo As Decimal, ByVal CostoAggVal As Decimal, ByVal CostoAggPerc As Decimal,
                                            ByVal ScontoVal As Decimal, ByVal ScontoPerc As String, Optional ByVal ScontoMerce As String = "",
                                            Optional ByVal Decimali As Integer = 0, Optional ByVal Formula As TipoFormula = TipoFormula.Standard) As Decimal
            Return Arrotonda((Importo + ScontoVal - CostoAggVal) / (FattoreSconti(ScontoPerc, ScontoMerce) + CostoAggPerc / 100), Decimali)
        End Function

        ''' <summary>
        ''' Importo di riga: Prezzo * Quantita, per QtaMisura quando l'articolo non è venduto a sola quantità
        ''' (SoloQuantita False); con Scorporo l'IVA viene tolta dal totale.
        ''' </summary>
        Public Shared Function ImportoRiga(ByVal Prezzo As Decimal, ByVal Quantita As Decimal, ByVal QtaMisura As Decimal, ByVal AliquotaIVA As Decimal,
                                           ByVal SoloQuantita As Boolean, ByVal Scorporo As Boolean) As TotaliRiga
            Dim Totale As Decimal = Prezzo * Quantita * If(SoloQuantita, 1D, QtaMisura)
            If Scorporo Then Totale = MenoIVA(Totale, AliquotaIVA, 0)
            Return New TotaliRiga With {.Totale = Arrotonda(Totale, 2)}
        End Function

        ' Prodotto dei fattori (1 - p/100) di ogni percentuale delle catene "p1+p2+..." (punto o virgola decimale).
        Private Shared Function FattoreSconti(ParamArray Catene() As String) As Decimal
            Dim Fattore As Decimal = 1
            For Each Catena In Catene
                If String.IsNullOrWhiteSpace(Catena) Then Continue For
                For Each Parte In Catena.Split("+"c)
                    If Parte.Trim() <> "" Then Fattore *= 1 - Decimal.Parse(Parte.Trim().Replace(",", "."), Globalization.CultureInfo.InvariantCulture) / 100
                Next
            Next
            Return Fattore
        End Function

        Private Shared Function Arrotonda(Valore As Decimal, Decimali As Integer) As Decimal
            If Decimali = 0 Then Return Valore
            Return Math.Round(Valore, Decimali, MidpointRounding.AwayFromZero)
        End Function

    End Class

End Namespace
