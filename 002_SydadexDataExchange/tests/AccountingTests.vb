Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports FatturaElettronica.Extensions
Imports Sydadex.Anag
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange
Imports Xunit

' The jobs read SQL Server first; their record and XML builders are reached here as the jobs call them.
Public Class AccountingTests

    ''' <summary>
    ''' Calls a non-public instance method by name through reflection, so the tests reach the record
    ''' and XML builders directly. A misspelled name makes GetMethod return Nothing and the call
    ''' fail with NullReferenceException. An overloaded name raises AmbiguousMatchException.
    ''' </summary>
    Private Shared Function Chiama(Obj As Object, Nome As String, ParamArray Args As Object()) As Object
        Return Obj.GetType().GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Obj, Args)
    End Function

    ' Tabella da coppie nome/valore della prima riga; le altre righe danno solo i valori.
    Private Shared Function Tabella(Campi As Object(), ParamArray Altre As Object()()) As DataTable
        Dim T As New DataTable
        For i = 0 To Campi.Length - 1 Step 2
            ' Each column takes the runtime type of its sample value, so the first row cannot hold
            ' Nothing. Later rows must give their values in column order, with compatible types.
            T.Columns.Add(CStr(Campi(i)), Campi(i + 1).GetType())
        Next
        ' Takes the odd positions of Campi: column i reads Campi(2*i+1), so column 1 reads
        ' Campi(3).
        T.Rows.Add(Enumerable.Range(0, T.Columns.Count).Select(Function(i) Campi(2 * i + 1)).ToArray())
        For Each R In Altre : T.Rows.Add(R) : Next
        Return T
    End Function

    ''' <summary>
    ''' The sale document type maps to its FatturaPA TipoDocumento: Fattura gives TD01 and
    ''' NotaCredito gives TD04.
    ''' </summary>
    <Theory>
    <InlineData(DocVendTestata_Tipo.Fattura, "TD01")>
    <InlineData(DocVendTestata_Tipo.NotaCredito, "TD04")>
    Public Sub FatturaPA_Documento_ValidoColTipoFatturaPA(CodTipo As DocVendTestata_Tipo, TipoDocumento As String)
        Dim PV As New PuntiVendita.PuntoVendita
        PV.SetDefault()
        ' The seller's identity and registered office fill CedentePrestatore. RegimeFiscale RF01
        ' is checked in the header at the end.
        PV.FatturaPA_SiglaNazione = "IT" : PV.SiglaNazioneSede = "IT" : PV.PartitaIVA = "09876543210" : PV.CodiceFiscale = "09876543210"
        PV.RagioneSociale = "Market Srl" : PV.FatturaPA_RegimeFiscale = PuntoVendita_FatturaPA_RegimeFiscale.RF01
        PV.IndirizzoSede = "Via Roma 1" : PV.CAPSede = "20100" : PV.CittaSede = "Milano" : PV.ProvinciaSede = "MI"
        ' Totale 24.4 is the line's Imponibile 20 plus Imposta 4.4. Numero 15 with Suffisso A must
        ' come back as 15/A, and Cliente_FatturaPA_Codice abc1234 must come back upper-cased as
        ' CodiceDestinatario.
        Dim Testata = Tabella({"CodTipo", CShort(CodTipo), "Cliente_FatturaPA_CodTipo", 0S, "Cliente_FatturaPA_Codice", "abc1234",
            "Cliente_FatturaPA_IndirizzoPEC", "", "Cliente_PartitaIVA", "01234567890", "Cliente_CodiceFiscale", "",
            "Cliente_FatturaPA_SiglaNazione", "IT", "Cliente_SiglaNazione", "IT", "Cliente_Nominativo", "Cliente d'Italia", "Cliente_Cognome", "",
            "Cliente_Indirizzo", "Via Po 2", "Cliente_CAP", "00100", "Cliente_Citta", "Roma", "Cliente_Provincia", "RM", "Data", #12/15/2026#,
            "Numero", 15L, "Suffisso", "A", "Totale", 24.4D, "FatturaPA_Causale", "", "Cliente_FLPrezziNettoIVA", False,
            "ValCostiScontiSubTot", 0D, "SpeseTrasportoVal", 0D, "SpeseTrasportoPerc", 0D, "SpeseTrasportoIVA", 0D, "SpeseTrasportoCodNaturaIVA", 0S}).Rows(0)
        ' The second row is a description-only line with zero amounts and zero quantity. It must
        ' still appear in DettaglioLinee, with its text upper-cased.
        Dim Righe = Tabella({"NumRiga", 1, "CodTipo", 1S, "Descrizione", "Latte", "Imponibile", 20D, "Imposta", 4.4D, "QtaMisura", 0D, "Quantita", 2D,
            "SiglaUnitaMisura", "PZ", "AliquotaIVA", 22D, "UnitaMisuraFLImballo", False, "PezziImballo", 1, "Prezzo", 12.2D, "PrezzoNetto", 12.2D,
            "CodOmaggio", 0S, "FatturaPA_CodNatura", 0S, "IDScontrino", -1L, "Totale", 24.4D, "ArtCompostoRigaRifCodTipo", 0S},
            {2, 2S, "Consegna al piano", 0D, 0D, 0D, 0D, "", 22D, False, 0, 0D, 0D, 0S, 0S, -1L, 0D, 0S})

        ' The exporter is built with Nothing, and its private _xtw writer is set by reflection.
        ' The export methods then write into this temp file, which is UTF-8 without a byte order
        ' mark.
        Dim Fpa As New FatturaPA_Export(Nothing), FileXml = Path.GetTempFileName()
        Using Xtw As New XmlTextWriter(FileXml, New UTF8Encoding(False))
            GetType(FatturaPA_Export).GetField("_xtw", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(Fpa, Xtw)
            ' The root element, its namespace and versione FPR12 are written by hand, to match the
            ' ordinary invoice for private parties that is read back below.
            Xtw.WriteStartElement("p", "FatturaElettronica", "http://ivaservizi.agenziaentrate.gov.it/docs/xsd/fatture/v1.2")
            Xtw.WriteAttributeString("versione", "FPR12")
            Xtw.WriteStartElement("FatturaElettronicaHeader")
            ' Header sections are written in schema order: transmission data, then seller, then
            ' customer. ExportTrasmittente takes the customer row as well as the store.
            Chiama(Fpa, "ExportTrasmittente", PV, Testata, "1Z")
            Chiama(Fpa, "ExportCedentePrestatore", PV)
            Chiama(Fpa, "ExportCessionarioCommittente", Testata)
            Xtw.WriteEndElement()
            Xtw.WriteStartElement("FatturaElettronicaBody")
            Xtw.WriteStartElement("DatiGenerali")
            Chiama(Fpa, "ExportDocVendDatiGen", Testata, False)
            Xtw.WriteEndElement()
            Xtw.WriteStartElement("DatiBeniServizi")
            Chiama(Fpa, "ExportDocVendRighe", Testata, Righe, False)
            ' DatiRiepilogo comes from the stored VAT summaries (SQL Server).
            Xtw.WriteStartElement("DatiRiepilogo")
            ' The summary matches the single taxable line: 20.00 at 22% gives 4.40. The Using
            ' block ends with DatiRiepilogo, DatiBeniServizi, the body and the root still open,
            ' and disposing the writer closes them before the file is read.
            Xtw.WriteElementString("AliquotaIVA", "22.00") : Xtw.WriteElementString("ImponibileImporto", "20.00") : Xtw.WriteElementString("Imposta", "4.40")
        End Using

        ' The file is loaded into the FatturaElettronica library's ordinary invoice and validated.
        ' On failure the assertion message lists each property with its error.
        Dim Fattura = FatturaElettronica.Ordinaria.FatturaOrdinaria.CreateInstance(FatturaElettronica.Defaults.Instance.Privati)
        Fattura.ReadXml(FileXml)
        Dim Esito = New FatturaElettronica.Validators.FatturaOrdinariaValidator().Validate(Fattura)
        Assert.True(Esito.IsValid, String.Join("; ", Esito.Errors.Select(Function(E) E.PropertyName & ": " & E.ErrorMessage)))
        Dim Corpo = Fattura.FatturaElettronicaBody(0)
        Assert.Equal(TipoDocumento, Corpo.DatiGenerali.DatiGeneraliDocumento.TipoDocumento)
        Assert.Equal("15/A", Corpo.DatiGenerali.DatiGeneraliDocumento.Numero)
        Dim Linea = Corpo.DatiBeniServizi.DettaglioLinee(0)
        ' A Prezzo of 12.2 including 22% VAT is 10.00 per unit, the same as Imponibile 20 over
        ' Quantita 2. Two units give a PrezzoTotale of 20.
        Assert.Equal({10D, 20D}, {Linea.PrezzoUnitario, Linea.PrezzoTotale})
        Assert.Equal("CONSEGNA AL PIANO", Corpo.DatiBeniServizi.DettaglioLinee(1).Descrizione)
        Assert.Equal("ABC1234", Fattura.FatturaElettronicaHeader.DatiTrasmissione.CodiceDestinatario)
        Assert.Equal("RF01", Fattura.FatturaElettronicaHeader.CedentePrestatore.DatiAnagrafici.RegimeFiscale)
        ' The temp file is deleted only when every assertion passes.
        File.Delete(FileXml)
    End Sub

    ' GrandiMagazziniTalsano DC file: header, sale row (CEDI supplier code found through the till code), offer, end.
    <Fact>
    Public Sub Contabilita_GrandiMagazziniTalsano_RecordScontrino()
        ' GetUninitializedObject skips every constructor. Only the two lookup tables set below
        ' exist on the instance.
        Dim EC = CType(FormatterServices.GetUninitializedObject(GetType(ExportContabilita)), ExportContabilita)
        Dim ArtCodCassa = Tabella({"IDArt", 7, "Codice", "8001234567890"})
        ' The till code 8001234567890 is matched to IDArt 7 through this keyed table. Article 7's
        ' supplier row then gives CodArtForn 000123456.
        ArtCodCassa.PrimaryKey = {ArtCodCassa.Columns("Codice")}
        GetType(ExportContabilita).GetField("_dtArtCodCassa", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(EC, ArtCodCassa)
        GetType(ExportContabilita).GetField("_dtArtForn", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(EC, Tabella({"IDArt", 7, "CodArtForn", "000123456"}))
        Dim Scontrino = Tabella({"CodRegCassa", "2", "Inizio", #12/15/2026 10:30:00 AM#, "Fine", #12/15/2026 10:31:00 AM#, "NumFiscale", 42, "Totale", 2.5D}).Rows(0)
        Dim Righe = Tabella({"Codice", "8001234567890", "Descrizione", "Latte intero", "CodRepartoCassa", 3, "Importo", 3D, "Quantita", 2, "Peso", 0D,
            "AliquotaIVA", 4D, "CodTipoInput", 1S, "CodTipoOfferta", CShort(OffertaDettaglio_Tipo.Off_Prezzo_a_valore), "InfoDC", "", "Punti", 0},
            {"999", "Peso variabile", 5, -0.5D, 0, 0.75D, 4D, 1S, 0S, "", 0},
            {"", "Offerta", 3, -1D, 1, 0D, 4D, 2S, CShort(OffertaDettaglio_Tipo.Off_Prezzo_a_valore), "", 0})

        ' CodRegCassa 2 is zero-padded to 16 digits and Inizio gives 15|12|26. NumFiscale 42
        ' becomes 00042, and the blank runs are fixed-width empty fields.
        Assert.Equal("|100|V|001|" & Space(33) & "|0000000000000002|" & Space(8) & "|15|12|26|" & Space(34) & "|00042|", Chiama(EC, "GMF_GetRecTestata", Scontrino))
        ' Importo 3 over Quantita 2 gives a unit price of 1.50. Supplier code 000123456 becomes
        ' 123456, right-aligned in 16 columns. The description is upper-cased and padded to 20,
        ' and VAT 4 is written as 04.00.
        Assert.Equal("|001|V|          123456|LATTE INTERO        |003|         1.50|04.00|         3.00|        2|", Chiama(EC, "GMF_GetRecRigaVend", Righe.Rows(0)))
        ' With no supplier match, till code 999 is kept. The weighed line's 0.50 over Peso 0.75 is
        ' 0.666…, written as 0.67. Importo keeps its minus sign, and the weight fills the quantity
        ' field.
        Assert.Equal("|001|V|             999|PESO VARIABILE      |005|         0.67|04.00|        -0.50|     0.75|", Chiama(EC, "GMF_GetRecRigaVend", Righe.Rows(1)))
        ' The same sale row gives an offer record 005 because its CodTipoOfferta is a value offer.
        ' Only the leading fields of that record are checked.
        Assert.StartsWith("|005|V|00000|LATTE INTERO        |         3.00|04.00|0005|", CStr(Chiama(EC, "GMF_GetRecRigaOfferta", Righe.Rows(0))))
        ' A function-key offer of a type without its own code still gives its record, with code and description empty.
        Assert.Equal("|002|V|" & Space(16) & "|" & Space(20) & "|000|         1.00|04.00|        -1.00|        1|", Chiama(EC, "GMF_GetRecRigaOfferta", Righe.Rows(2)))
        ' The end record uses the Fine time 10:31:00, and Totale 2.5 is zero-padded to
        ' 0000000002.50.
        Assert.Equal("|200|V|15|12|26|10|31|00|0000000002.50|", Chiama(EC, "GMF_GetRecFineScontrino", Scontrino))
    End Sub

    ' EvbeRex record 01 carries the receipt total with its cents.
    <Fact>
    Public Sub Contabilita_EvbeRex_TestataTotaleConCentesimi()
        ' Record 01 is built from the store code argument and the receipt row alone, on an
        ' instance that has no constructor state.
        Dim EC = FormatterServices.GetUninitializedObject(GetType(ExportContabilita))
        Dim Scontrino = Tabella({"CodRegCassa", "2", "NumTransazione", 57, "Inizio", #12/15/2026 10:30:00 AM#, "CodTessera", "", "CodOperatoreRegCassa", "OP1",
            "NumFiscale", 42, "Totale", 12.34D, "NumPezzi", 3}).Rows(0)
        Dim Rec = CStr(Chiama(EC, "EvbeRex_GetRecTestata", "00017", Scontrino))
        Assert.StartsWith("|01|00017|2|57|", Rec)
        ' The key joins store code 00017, underscore padding, date 261215, till 02 and transaction
        ' 000057.
        Assert.Contains("00017_____26121502000057|VEN|", Rec)
        ' Operator OP1, fiscal number 42 and NumPezzi 3 surround the total, which keeps both
        ' decimals.
        Assert.Contains("|OP1|42|0.0|12.34|3|", Rec)
    End Sub

End Class
