Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports FatturaElettronica.Extensions
Imports FatturaElettronica.Ordinaria
Imports FatturaElettronica.Validators
Imports Sydadex.Anag
Imports Sydadex.DataExchange
Imports Xunit

Public Class Part4SupplierImportsTests

    Const Fattura = "<?xml version=""1.0"" encoding=""UTF-8""?>
<p:FatturaElettronica versione=""FPR12"" xmlns:p=""http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2""><FatturaElettronicaHeader>
<DatiTrasmissione><IdTrasmittente><IdPaese>IT</IdPaese><IdCodice>01234567890</IdCodice></IdTrasmittente><ProgressivoInvio>00042</ProgressivoInvio><FormatoTrasmissione>FPR12</FormatoTrasmissione><CodiceDestinatario>ABC1234</CodiceDestinatario></DatiTrasmissione>
<CedentePrestatore><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>01234567890</IdCodice></IdFiscaleIVA><Anagrafica><Denominazione>Molino Rossi Srl</Denominazione></Anagrafica><RegimeFiscale>RF01</RegimeFiscale></DatiAnagrafici><Sede><Indirizzo>Via Roma 1</Indirizzo><CAP>80100</CAP><Comune>Napoli</Comune><Provincia>NA</Provincia><Nazione>IT</Nazione></Sede></CedentePrestatore>
<CessionarioCommittente><DatiAnagrafici><IdFiscaleIVA><IdPaese>IT</IdPaese><IdCodice>09876543210</IdCodice></IdFiscaleIVA><Anagrafica><Denominazione>Market Bianchi</Denominazione></Anagrafica></DatiAnagrafici><Sede><Indirizzo>Via Po 2</Indirizzo><CAP>00100</CAP><Comune>Roma</Comune><Nazione>IT</Nazione></Sede></CessionarioCommittente>
</FatturaElettronicaHeader><FatturaElettronicaBody>
<DatiGenerali><DatiGeneraliDocumento><TipoDocumento>TD01</TipoDocumento><Divisa>EUR</Divisa><Data>2024-03-15</Data><Numero>123/A</Numero><ImportoTotaleDocumento>32.07</ImportoTotaleDocumento></DatiGeneraliDocumento></DatiGenerali>
<DatiBeniServizi>
<DettaglioLinee><NumeroLinea>1</NumeroLinea><CodiceArticolo><CodiceTipo>EAN</CodiceTipo><CodiceValore>8001234567897</CodiceValore></CodiceArticolo><Descrizione>Farina 00</Descrizione><Quantita>10.00</Quantita><UnitaMisura>PZ</UnitaMisura><PrezzoUnitario>1.50</PrezzoUnitario><PrezzoTotale>15.00</PrezzoTotale><AliquotaIVA>4.00</AliquotaIVA></DettaglioLinee>
<DettaglioLinee><NumeroLinea>2</NumeroLinea><Descrizione>Detersivo</Descrizione><Quantita>5.00</Quantita><PrezzoUnitario>3.00</PrezzoUnitario><ScontoMaggiorazione><Tipo>SC</Tipo><Percentuale>10.00</Percentuale></ScontoMaggiorazione><PrezzoTotale>13.50</PrezzoTotale><AliquotaIVA>22.00</AliquotaIVA></DettaglioLinee>
<DatiRiepilogo><AliquotaIVA>4.00</AliquotaIVA><ImponibileImporto>15.00</ImponibileImporto><Imposta>0.60</Imposta><EsigibilitaIVA>I</EsigibilitaIVA></DatiRiepilogo>
<DatiRiepilogo><AliquotaIVA>22.00</AliquotaIVA><ImponibileImporto>13.50</ImponibileImporto><Imposta>2.97</Imposta><EsigibilitaIVA>I</EsigibilitaIVA></DatiRiepilogo>
</DatiBeniServizi>
<DatiPagamento><CondizioniPagamento>TP02</CondizioniPagamento><DettaglioPagamento><ModalitaPagamento>MP05</ModalitaPagamento><DataScadenzaPagamento>2024-04-15</DataScadenzaPagamento><ImportoPagamento>32.07</ImportoPagamento><IBAN>IT60X0542811101000000123456</IBAN></DettaglioPagamento></DatiPagamento>
</FatturaElettronicaBody></p:FatturaElettronica>"

    Private Shared Function Cartella() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    ' Come FatturaPA_Import.Import: una istanza per file, .xml con ReadXml, .p7m con ReadXmlSigned(path, False)
    Private Shared Function Leggi(FileName As String) As FatturaOrdinaria
        Dim F = FatturaOrdinaria.CreateInstance(FatturaElettronica.Defaults.Instance.Privati)
        If FileName.EndsWith(".p7m") Then F.ReadXmlSigned(FileName, False) Else F.ReadXml(FileName)
        Return F
    End Function

    Private Shared Sub Openssl(Args As String)
        Using P = Process.Start(New ProcessStartInfo("openssl", Args) With {.UseShellExecute = False, .RedirectStandardError = True})
            P.StandardError.ReadToEnd() : P.WaitForExit()
            Assert.Equal(0, P.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub FatturaPA_LettaDaXmlEDaP7m()
        Dim Dir = Cartella()
        Dim Xml = Path.Combine(Dir, "IT01234567890_00042.xml"), Key = Path.Combine(Dir, "k.pem"), Cert = Path.Combine(Dir, "c.pem")
        File.WriteAllText(Xml, Fattura)
        Openssl($"req -x509 -newkey rsa:2048 -nodes -subj /CN=Test -days 1 -keyout ""{Key}"" -out ""{Cert}""")
        Openssl($"cms -sign -binary -nodetach -outform DER -in ""{Xml}"" -signer ""{Cert}"" -inkey ""{Key}"" -out ""{Xml}.p7m""")

        For Each F In {Leggi(Xml), Leggi(Xml & ".p7m")}
            With F.FatturaElettronicaHeader
                Assert.Equal("00042", .DatiTrasmissione.ProgressivoInvio)
                Assert.Equal("01234567890", .CedentePrestatore.DatiAnagrafici.IdFiscaleIVA.IdCodice)
                Assert.Equal("Molino Rossi Srl", .CedentePrestatore.DatiAnagrafici.Anagrafica.Denominazione)
                Assert.Equal("Roma", .CessionarioCommittente.Sede.Comune)
            End With
            Dim Body = F.FatturaElettronicaBody.Single()
            Assert.Equal("123/A", Body.DatiGenerali.DatiGeneraliDocumento.Numero)
            Assert.Equal(#3/15/2024#, Body.DatiGenerali.DatiGeneraliDocumento.Data)
            Dim Linee = Body.DatiBeniServizi.DettaglioLinee
            Assert.Equal({"8001234567897"}, Linee(0).CodiceArticolo.Select(Function(C) C.CodiceValore))
            Assert.Equal({10D, 5D}, Linee.Select(Function(L) L.Quantita.Value))
            Assert.Equal(10D, Linee(1).ScontoMaggiorazione.Single().Percentuale.Value)
            Assert.Equal(3.57D, Body.DatiBeniServizi.DatiRiepilogo.Sum(Function(R) R.Imposta))
            Dim Pag = Body.DatiPagamento.Single().DettaglioPagamento.Single()
            Assert.Equal("MP05", Pag.ModalitaPagamento)
            Assert.Equal(32.07D, Pag.ImportoPagamento)
        Next
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub FatturaPA_Validatore()
        Dim Dir = Cartella(), Xml = Path.Combine(Dir, "f.xml")
        File.WriteAllText(Xml, Fattura)
        Dim F = Leggi(Xml)
        Directory.Delete(Dir, True)
        Assert.True(New FatturaOrdinariaValidator().Validate(F).IsValid)
        ' Numero senza cifre (SdI 00425) e aliquota 0 senza Natura (00400)
        F.FatturaElettronicaBody(0).DatiGenerali.DatiGeneraliDocumento.Numero = "A/B"
        F.FatturaElettronicaBody(0).DatiBeniServizi.DettaglioLinee(0).AliquotaIVA = 0
        Dim Esito = New FatturaOrdinariaValidator().Validate(F)
        Assert.Equal({"00400", "00425"}, Esito.Errors.Select(Function(E) E.ErrorCode).OrderBy(Function(C) C))
    End Sub

    <Fact>
    Public Sub ImportExcel_PuliziaEControlli()
        Dim Imp = New ImportExcel(Nothing)
        Dim Priv = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim Clear = Function(Tipo As ImpExcelAnagInfo.TipoAnag, Cod As String, S As String) CStr(GetType(ImportExcel).GetMethod("ClearInfo", Priv).Invoke(Imp, {Tipo, Cod, S}))
        Assert.Equal("22", Clear(ImpExcelAnagInfo.TipoAnag.Articolo, "008", " 22 %"))
        Assert.Equal("12345678", Clear(ImpExcelAnagInfo.TipoAnag.Articolo, "006", "12 345.678"))
        Assert.Equal("1,50", Clear(ImpExcelAnagInfo.TipoAnag.Offerta, "009", "€ 1,50"))
        Assert.Equal("PZ", Clear(ImpExcelAnagInfo.TipoAnag.Offerta, "006", " pz"))
        Assert.Equal("Pasta  corta", Clear(ImpExcelAnagInfo.TipoAnag.Articolo, "003", "Pasta" & vbCrLf & "corta"))

        ' Profilo articoli: 001 e 008 obbligatori con default, 002 obbligatorio senza, 007 enumerato, 010 numerico positivo
        Dim Info As New DataTable
        For Each C In {"Codice", "Descrizione", "FLObbligatoria", "FLNumerico", "FLNumericoPositivo", "Enumerato"}
            Info.Columns.Add(C)
        Next
        Info.Rows.Add("001", "Fornitore", True, False, False, "")
        Info.Rows.Add("002", "Codice", True, False, False, "")
        Info.Rows.Add("007", "Tipo", False, False, False, "|PESO|VOLUME|")
        Info.Rows.Add("008", "IVA", True, True, False, "")
        Info.Rows.Add("010", "Pezzi", False, False, True, "")
        Dim Norm As New DataTable
        For Each C In {"001", "002", "007", "008", "010", ImportExcel.TableField_ChkErrorMsg}
            Norm.Columns.Add(C)
        Next
        Norm.Columns.Add(ImportExcel.TableField_ChkResponse, GetType(Boolean))
        Norm.Rows.Add("", "A1", "peso", "", "6")
        Norm.Rows.Add("F9", "", "KG", "abc", "0")
        Dim Testata As New ImpExcelTestate.ImpExcelTestata
        Testata.SetDefault() : Testata.CodForn = "F01" : Testata.AliquotaIVA = 10
        GetType(ImportExcel).GetField("_ImpExcelTestata", Priv).SetValue(Imp, Testata)
        GetType(ImportExcel).GetField("_dtImpExcelAnagInfo", Priv).SetValue(Imp, Info)
        GetType(ImportExcel).GetField("_dtNormalize", Priv).SetValue(Imp, Norm)
        GetType(ImportExcel).GetMethod("ValidateNormalizedInfo", Priv).Invoke(Imp, Nothing)

        Assert.Equal({"F01", "10", True, ""}, {Norm.Rows(0)("001"), Norm.Rows(0)("008"), Norm.Rows(0)(ImportExcel.TableField_ChkResponse), Norm.Rows(0)(ImportExcel.TableField_ChkErrorMsg)})
        Assert.False(CBool(Norm.Rows(1)(ImportExcel.TableField_ChkResponse)))
        Assert.Equal({"Informazione obbligatoria 'Codice' non valorizzata.", "'Tipo' valore non ammesso.", "'IVA' non numerico.", "'Pezzi' non numerico positivo."},
                     Norm.Rows(1)(ImportExcel.TableField_ChkErrorMsg).ToString.Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub DocMaiorana_FileCodiciCassa()
        ' Il lettore Maiorana associa i barcode dal file T????????.TXT: codice fornitore [0,9], barcode da 10; EAN non validi scartati
        Dim Dir = Cartella(), T = Path.Combine(Dir, "T20240315.TXT")
        File.WriteAllLines(T, {"000012345 8001234567897", "000012346 8001234567890", "", "corta", "000012347 8012345678907  "})
        Dim Imp = FormatterServices.GetUninitializedObject(GetType(ImportDocAcqForn))
        Dim Dt = CType(GetType(ImportDocAcqForn).GetMethod("Renvivo_GetDataTableCodiciCassa", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Imp, {T}), DataTable)
        Directory.Delete(Dir, True)
        Assert.Equal({"000012345|8001234567897", "000012347|8012345678907"}, Dt.Rows.Cast(Of DataRow).Select(Function(R) R("CodArtForn") & "|" & R("CodiceCassa")))
        Assert.Equal(0, CType(GetType(ImportDocAcqForn).GetMethod("Renvivo_GetDataTableCodiciCassa", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Imp, {T}), DataTable).Rows.Count)
    End Sub

End Class
