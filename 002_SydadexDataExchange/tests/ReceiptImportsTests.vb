Imports System.IO
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange
Imports Xunit

' Dati DC System fatti a mano nei tracciati che leggono 008 e 001 (come Dc.cs nei test di 001).
Friend Module Dc

    ''' <summary>
    ''' Builds one fixed-length record over a zero-filled Len-byte buffer: length, Tag and 'V' at
    ''' offsets 0 to 2, then the fields Corpo writes, then the length again in the last byte. Len
    ''' must fit in a byte and fields must end before Len - 1, as a MemoryStream over a given array
    ''' cannot grow.
    ''' </summary>
    Private Function Rec(Len As Integer, Tag As Integer, Corpo As Action(Of BinaryWriter)) As Byte()
        Dim ms As New MemoryStream(New Byte(Len - 1) {})
        Dim w As New BinaryWriter(ms)
        w.Write(CByte(Len)) : w.Write(CByte(Tag)) : w.Write(CByte(AscW("V"c)))
        Corpo(w)
        ms.Position = Len - 1 : w.Write(CByte(Len))
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Seeks the shared writer to an absolute offset in the record and returns it so a Write can be
    ''' chained on it.
    ''' </summary>
    Private Function At(b As BinaryWriter, Off As Integer) As BinaryWriter
        b.Seek(Off, SeekOrigin.Begin)
        Return b
    End Function

    ''' <summary>
    ''' Header record (96 bytes, tag 100): TransTag lands at offset 3 where the writer starts, the
    ''' bytes at 39 vary only with Nr Mod 60, and after the twelve digits at 54 Nr follows twice as
    ''' Int32 at 66 and 70.
    ''' </summary>
    Friend Function Testata(Nr As Integer, Optional TransTag As Byte = 1) As Byte()
        Return Rec(96, 100, Sub(b)
                                b.Write(TransTag) : At(b, 39).Write(New Byte() {15, 11, 26, 9, CByte(Nr Mod 60), 0})
                                At(b, 54).Write("000012000034".ToCharArray()) : b.Write(Nr) : b.Write(Nr)
                            End Sub)
    End Function

    ' Vendita di un pezzo; Offerta il codice dell'offerta in quantità a cui è legata.
    Friend Function Plu(Codice As String, Prezzo As Double, Iva As Double, Optional Offerta As Short = 0) As Byte()
        ' Sale record (152 bytes, tag 0): Prezzo as Double at 20 and 36, Iva at 28, quantity 1.0
        ' at 44, the offer code as Int16 at 60, and 'ART ' plus the code from 116.
        Return Rec(152, 0, Sub(b)
                               At(b, 3).Write(Codice.ToCharArray()) : At(b, 20).Write(Prezzo) : b.Write(Iva) : b.Write(Prezzo) : b.Write(1.0)
                               At(b, 60).Write(Offerta) : At(b, 114).Write(CByte(AscW("1"c))) : At(b, 116).Write(("ART " & Codice).ToCharArray()) : At(b, 137).Write("10".ToCharArray())
                           End Sub)
    End Function

    Friend Function Pagamento(Importo As Double) As Byte()
        Return Rec(88, 1, Sub(b)
                              At(b, 3).Write("1".ToCharArray()) : At(b, 20).Write(Importo) : b.Write(1.0)
                              At(b, 51).Write(New Byte() {15, 11, 26, 9, 6, 0}) : At(b, 58).Write(1.0) : At(b, 66).Write("CONTANTI".ToCharArray())
                          End Sub)
    End Function

    ''' <summary>
    ''' Offer record (112 bytes, tag 5): Importo as Double at 28, Codice and Effetto as consecutive
    ''' Int16 at 44 and 46.
    ''' </summary>
    Friend Function Offerta(Codice As Short, Effetto As Short, Importo As Double, Optional Cause As Byte = 8) As Byte()
        Return Rec(112, 5, Sub(b)
                               At(b, 3).Write(("OFFERTA " & Codice).ToCharArray()) : At(b, 24).Write(CByte(AscW("1"c))) : At(b, 26).Write(Cause)
                               At(b, 28).Write(Importo) : At(b, 44).Write(Codice) : b.Write(Effetto) : At(b, 88).Write(1S) : b.Write(1S)
                           End Sub)
    End Function

    Friend Function Ritiro(Codice As String) As Byte()
        Return Rec(54, 41, Sub(b) At(b, 3).Write(Codice.ToCharArray()))
    End Function

    ''' <summary>
    ''' Closure record (tag 46): Corrispettivo at 10, a fixed 2.0 at 42 that the test reads back as
    ''' ValResi, and NumAzzeramento as a Double at 90.
    ''' </summary>
    Friend Function Chiusura(NumAzzeramento As Integer, Corrispettivo As Double) As Byte()
        Return Rec(132, 46, Sub(b)
                                At(b, 10).Write(Corrispettivo) : At(b, 42).Write(2.0) : At(b, 90).Write(CDbl(NumAzzeramento))
                            End Sub)
    End Function

    ''' <summary>
    ''' Tag 71: closure number as UInt32 at 4, Stato at 12 and IDTrasm from 14, which leaves room
    ''' for eleven ASCII characters before the trailing length.
    ''' </summary>
    Friend Function StatoRT(NumAzzeramento As Integer, Stato As Char, IDTrasm As String) As Byte()
        Return Rec(26, 71, Sub(b)
                               At(b, 4).Write(CUInt(NumAzzeramento)) : At(b, 12).Write(CByte(AscW(Stato))) : At(b, 14).Write(IDTrasm.ToCharArray())
                           End Sub)
    End Function

    ''' <summary>
    ''' Tag 72: Aliquota at 75, then Lordo, Imponibile and their difference as consecutive Doubles
    ''' from 91; IvaRT(22, 122, 100) writes 122, 100 and 22.
    ''' </summary>
    Friend Function IvaRT(Aliquota As Double, Lordo As Double, Imponibile As Double) As Byte()
        Return Rec(117, 72, Sub(b)
                                At(b, 3).Write(CByte(AscW("V"c))) : At(b, 75).Write(Aliquota) : At(b, 91).Write(Lordo) : b.Write(Imponibile) : b.Write(Lordo - Imponibile)
                            End Sub)
    End Function

    ''' <summary>
    ''' Closing record (tag 200): three Doubles at 10, 18 and 26 with Totale in the middle, then
    ''' Pezzi as UInt32 at 34.
    ''' </summary>
    Friend Function Chiude(Totale As Double, Pezzi As UInteger) As Byte()
        Return Rec(40, 200, Sub(b)
                                b.Write(New Byte() {15, 11, 26, 9, 7, 0, 0}) : b.Write(0.0) : b.Write(Totale) : b.Write(0.0) : b.Write(Pezzi)
                            End Sub)
    End Function

    ' File DC: intestazione di 48 byte e un blocco con la lunghezza prima e dopo.
    Friend Function FileDC(ParamArray Record As Byte()()) As Byte()
        ' The 48-byte header has only byte 0 set. The block length follows as four bytes in
        ' machine byte order, before and after the data. It counts both length fields, so the 792
        ' bytes of Vendita's records give 800.
        Dim Dati = Record.SelectMany(Function(R) R).ToArray()
        Dim L = BitConverter.GetBytes(Dati.Length + 8)
        Dim H(47) As Byte
        H(0) = 23
        Return H.Concat(L).Concat(Dati).Concat(L).ToArray()
    End Function

    ' Vendita 101: 8001 e 8002 legati all'offerta mix 7 (-1.47), 8003 senza offerta.
    Friend Function Vendita() As Byte()()
        ' The lines sum to 2.50 + 12.20 + 1.00 = 15.70; the -1.47 offer brings this to 14.23, the
        ' amount carried by both the payment and the closing record.
        Return {Testata(101), Plu("8001", 2.5, 4, 7), Plu("8002", 12.2, 22, 7), Plu("8003", 1.0, 10), Offerta(7, 5, -1.47), Pagamento(14.23), Chiude(14.23, 3)}
    End Function

End Module

Public Class ReceiptImportsTests

    Private Shared Function Righe(ds As dsScontrini) As dsScontrini.ScontrinoDettaglioRow()
        Return ds.ScontrinoDettaglio.OrderBy(Function(R) R.NumRiga).ToArray()
    End Function

    ' L'offerta mix va sugli articoli che la portano fra pipe, in proporzione agli importi.
    Private Shared Sub VerificaVendita(ds As dsScontrini)
        Dim T = ds.Scontrino.Single()
        Assert.Equal({"101", "14.23", CStr(Scontrini_Tipo.Vendita)}, {CStr(T.NumTransazione), T.Totale.ToString(Globalization.CultureInfo.InvariantCulture), CStr(T.CodTipo)})
        Dim R = Righe(ds)
        ' Sale lines tied to offer 7 carry its code between pipes; the line with offer 0 carries
        ' an empty string.
        Assert.Equal({"|7|", "|7|", ""}, R.Where(Function(X) X.CodTipo = ScontrinoDettaglio_Tipo.Vendita).Select(Function(X) X.CodiceMIX))
        Dim Quote = R.Where(Function(X) X.CodTipo = ScontrinoDettaglio_Tipo.eSconto).ToArray()
        Assert.Equal({"8001", "8002"}, Quote.Select(Function(X) X.Codice))
        ' Shares of -1.47 follow the line amounts over their 14.70 sum: 1.47 × 2.50 / 14.70 = 0.25
        ' and 1.47 × 12.20 / 14.70 = 1.22, together the whole discount.
        Assert.Equal({-0.25D, -1.22D}, Quote.Select(Function(X) X.Importo))
        Assert.Equal(CShort(OffertaDettaglio_Tipo.MixMatch), Quote(0).CodTipoOfferta)
        Assert.Equal(14.23D, R.Single(Function(X) X.CodTipo = ScontrinoDettaglio_Tipo.Pagamento).Importo)
    End Sub

    <Fact>
    Public Sub SystemDC_Normalizza_VenditaEChiusura()
        Dim Dir = NuovaCartella()
        Dim Nome = Path.Combine(Dir, "CopiaSct.001")
        ' After the sale, transaction 102 (TransTag 16) holds the closure, the RT state, two VAT
        ' records at 22 % and a zero closing record.
        File.WriteAllBytes(Nome, FileDC(Vendita().Concat({Testata(102, 16), Chiusura(35, 1000.5), StatoRT(35, "0"c, "123"), IvaRT(22, 122, 100), IvaRT(22, 12.2, 10), Chiude(0, 0)}).ToArray()))
        Dim Reader As New ImportSystemDC
        Reader.Normalizza(Nome, -1, False)
        Dim ds = Reader.dsScontrini

        Assert.Equal(2, ds.Scontrino.Count)
        Dim Chius = ds.Scontrino.Single(Function(T) T.NumTransazione = 102)
        Assert.Equal(9998S, Chius.CodTipo)
        ' Removing the closure leaves the single Scontrino row that VerificaVendita expects.
        ds.Scontrino.RemoveScontrinoRow(Chius)
        VerificaVendita(ds)
        ' Chiusura fiscale: riga EOD con lo stato RT trasmesso, riepilogo IVA sommato per aliquota.
        Dim Eod = ds.EOD.Single()
        Assert.Equal({"35", "1000.5", "2", CStr(EOD_StatoTrasm.Trasmesso), "123"}, {CStr(Eod.NumChiusura), Eod.Corrispettivo.ToString(Globalization.CultureInfo.InvariantCulture), CStr(Eod.ValResi), CStr(Eod.CodStatoTrasm), CStr(Eod.IDTrasm)})
        Dim Iva = ds.EODRiepilogoIVA.Single()
        ' Both VAT records share aliquota 22 and merge into one row: imponibile 100 + 10 = 110,
        ' imposta 22 + 2.2 = 24.2, total 122 + 12.2 = 134.2.
        Assert.Equal({22D, 110D, 24.2D, 134.2D}, {Iva.Aliquota, Iva.Imponibile, Iva.Imposta, Iva.Totale})
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub SystemDC_ScontrinoJSon()
        Dim Cons As New ConsolidatoreLightFMW2.ElaboratoreDataDC
        Assert.Equal(10, CInt(Cons.ConsDC(Vendita().SelectMany(Function(R) R).ToArray())))
        ' ConsDC builds the receipt from the raw records, without FileDC framing. The receipt goes
        ' to JSON and back through NormalizzaScontrino and must pass the same checks as the file
        ' path.
        Dim Json = Newtonsoft.Json.JsonConvert.SerializeObject(Cons.ElencoScontrini.Single(), New Newtonsoft.Json.JsonSerializerSettings With {.EqualityComparer = New StessoOggetto})

        VerificaVendita(New ImportSystemDC().NormalizzaScontrino(Json))
        ' Text that is not JSON gives Nothing, not an exception.
        Assert.Null(New ImportSystemDC().NormalizzaScontrino("{non json"))
    End Sub

    <Fact>
    Public Sub SystemDC_RitiroPremioSenzaVendite()
        Dim Cons As New ConsolidatoreLightFMW2.ElaboratoreDataDC
        ' A transaction with only a tag-41 record and a zero closing record still yields one
        ' receipt carrying its number.
        Cons.ConsDC({Testata(103), Ritiro("PREMIO1"), Chiude(0, 0)}.SelectMany(Function(R) R).ToArray())
        Dim Json = Newtonsoft.Json.JsonConvert.SerializeObject(Cons.ElencoScontrini.Single(), New Newtonsoft.Json.JsonSerializerSettings With {.EqualityComparer = New StessoOggetto})
        Assert.Equal(103, New ImportSystemDC().NormalizzaScontrino(Json).Scontrino.Single().NumTransazione)
    End Sub

    Private Shared Function Riga(ParamArray Campi As String()) As String
        Return "#" & String.Join("|", Campi)
    End Function

    ' I lettori di testo: lo sconto mix va solo sugli articoli con quel codice; un reso corto senza reparto di default si scarta.
    <Fact>
    Public Sub NetPosEBelteNix_MixEResoCorto()
        Dim Inizio = Riga("100", "V", "1", "12", "", "CASSA01", "", "15", "12", "26", "09", "30", "00", "", "", "", "", "", "900", "5", New String("0"c, 100))
        ' Sale line of type 000: the mix code is the eleventh field, and 22 more pipes add empty
        ' trailing fields.
        Dim Vendita = Function(Codice As String, Prezzo As String, Mix As String) Riga("000", "V", Codice, "ART", Prezzo, "1", "22", "0", "", "03", Mix, "0", "T", "S", "", "0") & New String("|"c, 22)
        Dim FileDC = Path.GetTempFileName()
        ' Only 8001 carries mix 7, so the whole -0.50 of the type-005 record for code 7 lands on
        ' it; the type-200 record closes at 2.00 + 3.00 - 0.50 = 4.50.
        File.WriteAllLines(FileDC, {Inizio, Vendita("8001", "2.00", "7"), Vendita("8002", "3.00", "0"), Riga("005", "V", "7", "MIX", "-0.50", "22", "10"),
                                    Riga("200", "V", "15", "12", "26", "09", "31", "10", "4.50", "", "0", "2")})
        Dim NetPos As New ImportNetPosDC
        NetPos.Normalizza(FileDC, -1, False)
        Dim Quota = NetPos.dsScontrini.ScontrinoDettaglio.Single(Function(R) R.CodTipo = ScontrinoDettaglio_Tipo.eSconto)
        Assert.Equal({"8001", "-0.50"}, {Quota.Codice, Quota.Importo.ToString(Globalization.CultureInfo.InvariantCulture)})
        ' Un modificatore 13 negativo è uno sconto (SD), come il 2 e il 4.
        File.WriteAllLines(FileDC, {Inizio, Vendita("8001", "2.00", "0"), Riga("002", "V", "", "SCONTO", "13", "", "22", "-0.30"), Riga("200", "V", "15", "12", "26", "09", "31", "10", "1.70", "", "0", "1")})
        NetPos.Normalizza(FileDC, -1, False)
        Assert.Equal({CShort(OffertaDettaglio_Tipo.SD)}, NetPos.dsScontrini.ScontrinoDettaglio.Where(Function(R) R.Descrizione = "SCONTO").Select(Function(R) R.CodTipoOfferta))

        File.WriteAllLines(FileDC, {Inizio, Riga("004", "V", "8004", "RESO", "120", "1", "10", "0"), Vendita("8001", "200", "0")})
        Dim Procas As New ImportBelteNix
        Procas.Normalizza(FileDC, -1, False)
        File.Delete(FileDC)
        Assert.Equal({"8001"}, Procas.dsScontrini.ScontrinoDettaglio.Select(Function(R) R.Codice))
    End Sub

    ' ScontrinoWithFRW2.Equals converte l'argomento: il controllo dei cicli confronta i riferimenti.
    Private Class StessoOggetto
        Implements Collections.IEqualityComparer
        Public Shadows Function Equals(a As Object, b As Object) As Boolean Implements Collections.IEqualityComparer.Equals
            Return ReferenceEquals(a, b)
        End Function
        Public Shadows Function GetHashCode(o As Object) As Integer Implements Collections.IEqualityComparer.GetHashCode
            ' The identity hash ignores any GetHashCode override, so reference-equal objects hash
            ' alike, matching Equals above.
            Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(o)
        End Function
    End Class

End Class
