Imports System.IO
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange
Imports Sydadex.Shared
Imports Xunit

Public Class ImportDCTests

    ' Un record DC: carattere iniziale scartato dal lettore, poi i campi separati da "|" (il primo è il tipo).
    Private Shared Function Rec(ParamArray Fields As String()) As String
        Return "#" & String.Join("|", Fields)
    End Function

    Private Shared Function Inizio(Tipo As String, Cassa As String, NumTrans As String, Ora As String) As String
        ' Start record 100 holds Tipo at field 2, the till at 5 and the date 15/12/26 at 7–9. Ora
        ' and minute 30 follow at 10–11, and NumTrans sits at 19. A hundred zeros pad the end of
        ' the record.
        Return Rec("100", "V", Tipo, "12", "", Cassa, "", "15", "12", "26", Ora, "30", "00", "", "", "", "", "", "900", NumTrans, New String("0"c, 100))
    End Function

    ' Vendita: almeno 38 campi; Peso, Reparto, Mix, Input T/C, Prezzo S/A, Fidelity C e punti.
    Private Shared Function Vendita(Codice As String, Prezzo As String, Qta As String, Optional Mix As String = "0", Optional Fid As String = "", Optional Punti As String = "0") As String
        ' The 16 listed fields plus 22 empty ones from the extra separators make exactly 38.
        ' Reparto is fixed at 03 and VAT at 22.
        Return Rec("000", "V", Codice, "ART " & Codice, Prezzo, Qta, "22", "0", "", "03", Mix, "0", "T", "S", Fid, Punti) & New String("|"c, 22)
    End Function

    Private Shared Function Fine(Totale As String, Resto As String, Pezzi As String, Ora As String) As String
        ' End record: the time is Ora:31:10, then come Totale, an empty field, Resto and Pezzi.
        Return Rec("200", "V", "15", "12", "26", Ora, "31", "10", Totale, "", Resto, Pezzi)
    End Function

    Private Shared Function Leggi(Reader As ImportDC, Righe As String(), Optional RepDefault As Short = 7) As dsScontrini
        Dim FileDC = Path.GetTempFileName()
        File.WriteAllLines(FileDC, Righe)
        Try
            ' The file is deleted in Finally, so a test expecting Normalizza to throw leaves no
            ' temp file. False here is for a plain file, and the compressed test passes True.
            Reader.Normalizza(FileDC, RepDefault, False)
        Finally
            File.Delete(FileDC)
        End Try
        Return Reader.dsScontrini
    End Function

    Private Shared Function Righe(ds As dsScontrini, NumTrans As Integer) As dsScontrini.ScontrinoDettaglioRow()
        ' Single fails unless exactly one receipt has the transaction number. Rows are sorted by
        ' NumRiga so they compare in file order.
        Return ds.Scontrino.Single(Function(T) T.NumTransazione = NumTrans).GetScontrinoDettaglioRows().OrderBy(Function(R) R.NumRiga).ToArray()
    End Function

    <Fact>
    Public Sub NetPos_Normalizza_DueScontrini()
        Dim ds = Leggi(New ImportNetPosDC, {
            Inizio("5", "CASSA01", "7", "09"),
            Vendita("8001", "1.50", "3"),
            Vendita("8003", "5.50", "1", "12"),
            Rec("004", "V", "8004", "RESO", "1.20", "1", "10", "0"),
            Rec("005", "V", "", "SCONTO CASSA", "-1.00", "22", "1"),
            Rec("001", "V", "1", "", "8.80"),
            Rec("014", "V", "0400000012345"),
            Fine("8.80", "0.00", "3", "09"),
            Inizio("1", "CASSA01", "8", "10"),
            Vendita("9001", "1.00", "2", , "C", "10"),
            Rec("002", "V", "", "SCONTO PESO", "12", "", "22", "-0.20"),
            Rec("001", "V", "2", "", "1.00"),
            Fine("1.80", "0.20", "2", "10")})

        Assert.Equal(2, ds.Scontrino.Count)
        Dim T1 = ds.Scontrino.Single(Function(T) T.NumTransazione = 7)
        ' Start type 5 together with a card record 014 gives FiscaleTessera, and the card number
        ' comes from that record.
        Assert.Equal(CShort(Scontrini_Tipo.FiscaleTessera), T1.CodTipo)
        Assert.Equal("0400000012345", T1.CodTessera)
        Assert.Equal(New Date(2026, 12, 15, 9, 31, 10), T1.Fine)
        Assert.Equal(8.8D, T1.Totale)
        Dim R1 = Righe(ds, 7)
        ' 1.50 × 3 = 4.50.
        Assert.Equal(4.5D, R1(0).Importo)
        Assert.Equal("|12|", R1(1).CodiceMIX)
        ' Reso corto: reparto di default, quantità e importo negativi
        Assert.Equal({"7", "-1", "-1.20"}, {R1(2).CodRepartoCassa, R1(2).Quantita.ToString, R1(2).Importo.ToString(Globalization.CultureInfo.InvariantCulture)})
        Assert.Equal(8.8D, R1.Single(Function(R) R.CodTipo = ScontrinoDettaglio_Tipo.Pagamento).Importo)
        ' Lo sconto di scontrino diventa una quota per articolo (10.00 di vendite: -0.45 e -0.55)
        Assert.DoesNotContain(R1, Function(R) R.CodTipo = ScontrinoDettaglio_Tipo.eScontoTotale)
        Dim Quote = R1.Where(Function(R) R.CodTipo = ScontrinoDettaglio_Tipo.eSconto).ToArray()
        Assert.Equal({"8001", "8003"}, Quote.Select(Function(R) R.Codice))
        ' Each sale's share is -1.00 × its amount / 10.00: 4.50 gives -0.45 and 5.50 gives -0.55,
        ' in sale order.
        Assert.Equal({-0.45D, -0.55D}, Quote.Select(Function(R) R.Importo))

        Dim R2 = Righe(ds, 8)
        ' Fid C with Punti 10 on the sale makes its first detail a Fidelity row holding 10 points.
        Assert.Equal(CShort(ScontrinoDettaglio_Tipo.Fidelity), R2(0).CodTipo)
        Assert.Equal(10, R2(0).Punti)
        ' Il modificatore 12 prende codice e reparto dall'ultima vendita
        Assert.Equal({"9001", "03", CStr(OffertaDettaglio_Tipo.SRep)}, {R2(1).Codice, R2(1).CodRepartoCassa, CStr(R2(1).CodTipoOfferta)})
        Assert.Equal(1D, R2(2).Importo) ' il codice del pagamento non fa da quantità
    End Sub

    <Fact>
    Public Sub NetPos_RecordScartatiEErrori()
        Dim ds = Leggi(New ImportNetPosDC, {
            Inizio("3", "CASSA01", "1", "09"),
            Vendita("1", "1.00", "1"),
            Inizio("1", "CASSA01", "2", "09"),
            Rec("004", "V", "8004", "RESO", "1.20", "1", "10", "0"),
            Vendita("2", "1.00", "1")}, -1)
        ' The receipt with start type 3 is dropped together with its sale. With default reparto
        ' -1, the short return record is dropped too. The receipt with no end record is still
        ' kept.
        Assert.Equal(2, ds.Scontrino.Single().NumTransazione)
        Assert.Equal({"2"}, ds.ScontrinoDettaglio.Select(Function(R) R.Codice))

        ' A 005 record ending in 9 instead of 1 makes Normalizza throw. Assert.Throws(Of
        ' Exception) needs that exact type, not a subclass.
        Assert.Throws(Of Exception)(Sub() Leggi(New ImportNetPosDC, {Inizio("1", "CASSA01", "3", "09"), Rec("005", "V", "", "X", "-1.00", "22", "9")}))
    End Sub

    <Fact>
    Public Sub NetPos_NormalizzaFileCompresso()
        Dim Dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Dir)
        Dim FileDC = Path.Combine(Dir, "dcascii.001")
        File.WriteAllLines(FileDC, {Inizio("1", "CASSA02", "4", "09"), Vendita("1", "2.00", "1"), Fine("2.00", "0.00", "1", "09")})
        ' The DC file goes into DA001.zip, and Normalizza gets the archive path with True as its
        ' third argument.
        Call New SevenZipCompress().Compress(FileDC, Path.Combine(Dir, "DA001.zip"), True)

        Dim Reader As New ImportNetPosDC
        Reader.Normalizza(Path.Combine(Dir, "DA001.zip"), -1, True)
        Directory.Delete(Dir, True)
        ' Till CASSA02 and the amount 2.00 show that the file inside the archive was read.
        Assert.Equal("CASSA02", Reader.dsScontrini.Scontrino.Single().CodRegCassa)
        Assert.Equal(2D, Reader.dsScontrini.ScontrinoDettaglio.Single().Importo)
    End Sub

    <Fact>
    Public Sub BelteNix_Normalizza_ImportiInCentesimi()
        ' BelteNix amounts are in cents: 150 × 3 gives 4.50, and the payment of 400 gives 4.00.
        Dim ds = Leggi(New ImportBelteNix, {
            Inizio("5", "01", "11", "09"),
            Vendita("8001", "150", "3"),
            Rec("002", "V", "", "SCONTO REP", "12", "", "n/d", "-50"),
            Rec("005", "V", "", "BOLLINI", "20", "22", "7", "", "", "", "", "", "R01"),
            Rec("001", "V", "1", "", "400"),
            Fine("400", "0", "3", "09")})

        Dim T = ds.Scontrino.Single()
        ' Start type 5 gives Reso here, where this receipt has no 014 card record.
        Assert.Equal(CShort(Scontrini_Tipo.Reso), T.CodTipo)
        Assert.Equal(4D, T.Totale)
        Dim R = Righe(ds, 11)
        Assert.Equal(4.5D, R(0).Importo)
        ' Modificatore senza aliquota leggibile: 22%, importo in centesimi, codice dell'ultima vendita
        Assert.Equal({"8001", "22", "-0.5"}, {R(1).Codice, R(1).AliquotaIVA.ToString(Globalization.CultureInfo.InvariantCulture), R(1).Importo.ToString(Globalization.CultureInfo.InvariantCulture)})
        ' The BOLLINI record 005 turns 20 into -20 points, with collection R01 and a zero amount.
        Assert.Equal({"-20", "R01", "0"}, {CStr(R(2).Punti), R(2).CodRaccoltaFid, CStr(R(2).Importo)})
        Assert.Equal(4D, R(3).Importo)
    End Sub

End Class
