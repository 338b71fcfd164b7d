Imports Sydadex.Base.Enumerati
Imports Sydadex.Doc.Base
Imports Xunit

Public Class LogicaGestDocBaseTests

    Private ReadOnly Logica As New LogicaGestDocBase()

    ''' <summary>Righe di un documento di vendita con le colonne lette e scritte da LogicaGestDocBase.</summary>
    Friend Shared Function NuoveRighe() As DataTable
        Dim dt As New DataTable()
        For Each Nome In {"IDDocVendTestata", "IDArt", "IDUnitaMisura", "IDScontrino", "IDDocVendTestataRif"}
            dt.Columns.Add(Nome, GetType(Long))
        Next
        For Each Nome In {"NumRiga", "NumRigaRif", "ArtCompostoNumRigaRif", "PezziImballo"}
            dt.Columns.Add(Nome, GetType(Integer)).DefaultValue = 1
        Next
        For Each Nome In {"CodTipo", "CodTipoVendArt", "CodOmaggio", "ArtCompostoRigaRifCodTipo"}
            ' The codes default to 0 here, and ArtCompostoRigaRifCodTipo alone is then moved to
            ' -1, so only the row that sets it in the goods-total test carries FreccGiuInizio
            ' there.
            dt.Columns.Add(Nome, GetType(Short)).DefaultValue = 0
        Next
        dt.Columns("ArtCompostoRigaRifCodTipo").DefaultValue = -1
        For Each Nome In {"AliquotaIVA", "Prezzo", "ScontoVal", "ScontoPerc", "CostoAggVal", "CostoAggPerc", "PrezzoNetto",
                          "Quantita", "QtaMisura", "Imponibile", "Imposta", "Totale", "ValVentilazione"}
            dt.Columns.Add(Nome, GetType(Decimal)).DefaultValue = 0D
        Next
        For Each Nome In {"Descrizione", "CodAliquotaIVA", "Nota", "SiglaUnitaMisura", "CodArt", "Lotto"}
            dt.Columns.Add(Nome, GetType(String))
        Next
        dt.Columns.Add("DataLotto", GetType(Date))
        dt.Columns.Add("DataScadenzaLotto", GetType(Date))
        dt.Columns.Add("UnitaMisuraFLImballo", GetType(Boolean)).DefaultValue = False
        Return dt
    End Function

    Friend Shared Function AddMerce(Righe As DataTable, Totale As Decimal, AliquotaIVA As Decimal, Quantita As Decimal,
                                    Optional CodTipo As DocVendRiga_Tipo = DocVendRiga_Tipo.Merce,
                                    Optional CodOmaggio As Short = DocVendRiga_TipoOmaggio.NonOmaggio) As DataRow
        Dim dr = Righe.NewRow()
        ' Count plus one numbers the rows 1, 2, 3 only while they are added in order with no gaps,
        ' whereas DocVend_ComputeNumRiga uses the maximum.
        dr("NumRiga") = Righe.Rows.Count + 1
        dr("CodTipo") = CodTipo
        dr("CodOmaggio") = CodOmaggio
        dr("Totale") = Totale
        dr("AliquotaIVA") = AliquotaIVA
        dr("Quantita") = Quantita
        Righe.Rows.Add(dr)
        Return dr
    End Function

    Private Shared Function Valore(Totali As DataTable, Codice As Integer) As Decimal
        ' Rows.Find needs the totals table to have a primary key, which is searched here with the
        ' integer codes 0 to 6.
        Return CDec(Totali.Rows.Find(Codice)("Valore"))
    End Function

    <Fact>
    Public Sub SpeseTrasp_ArrotondaSoloLaPercentuale()
        ' 10% of 123.45 is 12.345, and the test expects 12.35, so the half rounds up rather than
        ' to even; the fixed 5 is added unrounded, giving 17.35. With 0%, only the fixed 5
        ' remains.
        Assert.Equal(17.35D, Logica.DocVend_ComputeSpeseTrasp(123.45D, 10D, 5D))
        Assert.Equal(5D, Logica.DocVend_ComputeSpeseTrasp(123.45D, 0D, 5D))
    End Sub

    <Fact>
    Public Sub TotaleMerce_ContaMerceEFrecceSenzaOmaggiNeComponentiDiFrecciaInizio()
        Dim Righe = NuoveRighe()
        ' An empty table gives a goods total of 0.
        Assert.Equal(0D, Logica.DocVend_ComputeTotaleMerce(Righe))
        AddMerce(Righe, 100D, 22D, 1D)
        AddMerce(Righe, 30D, 22D, 1D, DocVendRiga_Tipo.FreccGiuFine)
        AddMerce(Righe, 50D, 22D, 1D, CodOmaggio:=1)
        AddMerce(Righe, 70D, 22D, 1D)("ArtCompostoRigaRifCodTipo") = DocVendRiga_Tipo.FreccGiuInizio
        Logica.DocVend_AddRigaNota("nota", Righe)("Totale") = 9D
        ' Only the plain goods row and the FreccGiuFine row count, 100 + 30; the gift, the row
        ' whose ArtCompostoRigaRifCodTipo is FreccGiuInizio and the note with Totale 9 are all
        ' left out.
        Assert.Equal(130D, Logica.DocVend_ComputeTotaleMerce(Righe))
    End Sub

    <Fact>
    Public Sub ComputeTotali_TotaleImponibileImpostaEVentilazione()
        Dim Righe = NuoveRighe()
        AddMerce(Righe, 600D, 22D, 2D)
        AddMerce(Righe, 400D, 10D, 1D)
        AddMerce(Righe, 80D, 22D, 3D, CodOmaggio:=1)

        ' Sconto 5% + 10 = 60, costo aggiuntivo 2% = 20, trasporto 15 al 22%.
        Dim Totali = Logica.DocVend_ComputeTotali(Righe, 2D, 0D, 5D, 10D, 0D, 15D, 22D, True)

        ' Code 0 is 6, the sum of the quantities 2 + 1 + 3, including the free gift's.
        Assert.Equal(6, CInt(Valore(Totali, 0)))
        ' Code 1 is the goods total without the gift: 600 + 400.
        Assert.Equal(1000D, Valore(Totali, 1))
        ' Code 2 nets the discount against the added cost: -(5% of 1000 + 10) + 2% of 1000 = -60 +
        ' 20.
        Assert.Equal(-40D, Valore(Totali, 2))
        Assert.Equal(15D, Valore(Totali, 3))
        ' Code 4 is 1000 - 40 + 15.
        Assert.Equal(975D, Valore(Totali, 4))
        ' 15/1,22 = 12,30; (600-24)/1,22 = 472,1311...; (400-16)/1,10 = 349,0909...
        Assert.Equal(833.52D, Valore(Totali, 5))
        ' Code 6 is the tax, 975 - 833.52; the net of code 5 sums the gross-to-net splits per
        ' rate, 12.30 + 472.1311 + 349.0909, rounded to 833.52, and the gift adds nothing to it.
        Assert.Equal(141.48D, Valore(Totali, 6))
        ' The -40 is spread by each row's share of the goods total: 600/1000 gives -24, 400/1000
        ' gives -16 and the gift gets 0.
        Assert.Equal({-24D, -16D, 0D}, Righe.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ValVentilazione"))))
    End Sub

    <Fact>
    Public Sub ComputeTotali_ImballoEPesoSonoRiportatiAllUnita()
        Dim Righe = NuoveRighe()
        Dim Imballo = AddMerce(Righe, 122D, 22D, 2D)
        Imballo("UnitaMisuraFLImballo") = True
        Imballo("PezziImballo") = 6
        AddMerce(Righe, 55D, 10D, 1D)("QtaMisura") = 2.5D
        AddMerce(Righe, 11D, 10D, 0D)

        Dim Totali = Logica.DocVend_ComputeTotali(Righe, 0D, 0D, 0D, 0D, 0D, 0D, 22D, False)

        ' Codes 5 and 6 follow the row totals alone, whatever the pack size, measured quantity or
        ' zero quantity: 122/1.22 + 55/1.10 + 11/1.10 = 100 + 50 + 10 net and 22 + 5 + 1 tax.
        Assert.Equal(160D, Valore(Totali, 5))
        Assert.Equal(28D, Valore(Totali, 6))
    End Sub

    <Fact>
    Public Sub Ventilazione_ResiduoSullUltimaRigaEAzzeramentoSenzaSconti()
        Dim Righe = NuoveRighe()
        For I = 1 To 3
            AddMerce(Righe, 100D, 22D, 1D)
        Next
        Logica.DocVend_ComputeTotali(Righe, 0D, 10D, 0D, 0D, 0D, 0D, 22D, True)
        ' The 10 is split over three equal rows as 3.33333333 each at eight decimals, and the last
        ' row takes the remainder 10 - 6.66666666.
        Assert.Equal({3.33333333D, 3.33333333D, 3.33333334D}, Righe.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ValVentilazione"))))

        Logica.DocVend_AddRigaNota("nota", Righe)("ValVentilazione") = 1D
        Logica.DocVend_ComputeTotali(Righe, 0D, 0D, 0D, 0D, 0D, 0D, 22D, True)
        ' With no discount and no added cost, every share is reset to 0, including the note row's
        ' 1.
        Assert.All(Righe.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(0D, CDec(r("ValVentilazione"))))
    End Sub

    <Fact>
    Public Sub Ventilazione_ComprendeLeRigheFrecciaInizioContateNelTotaleMerce()
        Dim Righe = NuoveRighe()
        AddMerce(Righe, 100D, 22D, 1D, DocVendRiga_Tipo.FreccGiuInizio)
        AddMerce(Righe, 100D, 22D, 1D)
        Logica.DocVend_ComputeTotali(Righe, 0D, 0D, 0D, 20D, 0D, 0D, 22D, True)
        ' The FreccGiuInizio row shares the 20 discount equally with the plain row, -10 each.
        Assert.Equal({-10D, -10D}, Righe.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ValVentilazione"))))
    End Sub

    <Fact>
    Public Sub Ventilazione_EscludeGliOmaggiNonContatiNelTotaleMerce()
        Dim Righe = NuoveRighe()
        AddMerce(Righe, 100D, 22D, 1D, CodOmaggio:=1)
        AddMerce(Righe, 100D, 22D, 1D)
        Logica.DocVend_ComputeTotali(Righe, 0D, 0D, 0D, 20D, 0D, 0D, 22D, True)
        ' The gift gets 0 and the other row takes the whole -20.
        Assert.Equal({0D, -20D}, Righe.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ValVentilazione"))))
        ' Con soli omaggi il totale merce è zero: nessuna quota e nessuna divisione per zero.
        Righe.Rows(1).Delete()
        Logica.DocVend_ComputeTotali(Righe, 0D, 0D, 0D, 20D, 0D, 0D, 22D, True)
        Assert.Equal(0D, CDec(Righe.Rows(0)("ValVentilazione")))
    End Sub

    <Fact>
    Public Sub ComputeNumRiga_MassimoPiuUno()
        Dim Righe = NuoveRighe()
        Assert.Equal(1, Logica.DocVend_ComputeNumRiga(Righe))
        AddMerce(Righe, 1D, 22D, 1D)("NumRiga") = 7
        Assert.Equal(8, Logica.DocVend_ComputeNumRiga(Righe))
    End Sub

    <Fact>
    Public Sub AddRigaNota_AggiungeUnaRigaNotaNumerataSenzaValore()
        Dim Righe = NuoveRighe()
        AddMerce(Righe, 10D, 22D, 1D)

        ' Named arguments pass the header id and leave NumRiga to the method.
        Dim Riga = Logica.DocVend_AddRigaNota("Consegna al piano", Righe, IDDocVendTestata:=42)

        Assert.Same(Riga, Righe.Rows(1))
        ' The default is the maximum plus one, 2, after the single goods row.
        Assert.Equal(2, Riga("NumRiga"))
        Assert.Equal(CShort(DocVendRiga_Tipo.Nota), Riga("CodTipo"))
        Assert.Equal("Consegna al piano", Riga("Descrizione"))
        Assert.Equal(42L, Riga("IDDocVendTestata"))
        ' The note row adds nothing to the goods total.
        Assert.Equal(10D, Logica.DocVend_ComputeTotaleMerce(Righe))
        ' An explicit NumRiga is kept as given, even though the maximum plus one would be 3.
        Assert.Equal(5, Logica.DocVend_AddRigaNota("x", Righe, NumRiga:=5)("NumRiga"))
    End Sub

End Class
