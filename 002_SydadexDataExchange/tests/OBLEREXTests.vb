Imports System.IO
Imports Sydadex.DataExchange
Imports Xunit

Public Class OBLEREXTests

    <Fact>
    Public Sub Execute_LeggeArticoliEanEFornitori()
        ' Execute takes a file path, so the XML goes to a temporary file: one VAT entry, two
        ' suppliers (the second with no partita_iva) and two articles, the second holding only an
        ' empty LISTA_EAN wrapper.
        Dim FileXml = Path.GetTempFileName()
        File.WriteAllText(FileXml,
            "<?xml version=""1.0"" encoding=""utf-8""?><DATICEDI><DATI>" &
            "<IVA><TABELLA><CODICE>4</CODICE><DESCRIZIONE>IVA 22%</DESCRIZIONE><ALIQUOTA>22</ALIQUOTA></TABELLA></IVA>" &
            "<FORNITORI><ANAGRAFICA_FORNITORE><codice_fornitore>1001</codice_fornitore><ragione_sociale>Molino Rossi</ragione_sociale><partita_iva>01234567890</partita_iva></ANAGRAFICA_FORNITORE>" &
            "<ANAGRAFICA_FORNITORE><codice_fornitore>1002</codice_fornitore><ragione_sociale>Latteria Bianchi</ragione_sociale></ANAGRAFICA_FORNITORE></FORNITORI>" &
            "<ARTICOLO_TAB><ARTICOLO><CODICE_INTERNO_CEDI>A1</CODICE_INTERNO_CEDI><DATI_COMMERCIALI><CODICE_BUYER>300</CODICE_BUYER>" &
            "<ANAGRAFICA_ARTICOLO><codice_fornitore>1001</codice_fornitore><descrizione>Farina 00 1kg</descrizione><codice_iva>4</codice_iva></ANAGRAFICA_ARTICOLO>" &
            "<LISTA_EAN><EAN><codice_ean>8001234567895</codice_ean></EAN><EAN><codice_ean>8001234567901</codice_ean></EAN></LISTA_EAN></DATI_COMMERCIALI></ARTICOLO>" &
            "<ARTICOLO><CODICE_INTERNO_CEDI>A2</CODICE_INTERNO_CEDI><DATI_COMMERCIALI><LISTA_EAN /></DATI_COMMERCIALI></ARTICOLO></ARTICOLO_TAB>" &
            "</DATI></DATICEDI>")

        ' The file is removed as soon as Execute returns, so every check below reads only the
        ' deserialized object graph.
        Dim Dati = New OBLEREXCentroSudSerializzazioneXML().Execute(FileXml).DATI
        File.Delete(FileXml)

        Assert.Equal(22, Dati.IVA(0).ALIQUOTA)
        ' The expected codes carry the UI suffix, so the comparison holds only if codice_fornitore
        ' deserializes to UInteger; both suppliers come back in document order.
        Assert.Equal({1001UI, 1002UI}, Dati.FORNITORI.Select(Function(F) F.codice_fornitore))
        Assert.Equal("Latteria Bianchi", Dati.FORNITORI(1).ragione_sociale)
        Assert.Equal(2, Dati.ARTICOLO_TAB.Length)
        Dim Art = Dati.ARTICOLO_TAB(0).DATI_COMMERCIALI
        ' CODICE_BUYER and codice_iva are compared as UShort; the article's codice_iva 4 is the
        ' same value as the CODICE of the single VAT row.
        Assert.Equal(300US, Art.CODICE_BUYER)
        Assert.Equal("Farina 00 1kg", Art.ANAGRAFICA_ARTICOLO.descrizione)
        Assert.Equal(4US, Art.ANAGRAFICA_ARTICOLO.codice_iva)
        ' EAN codes stay strings, keeping all thirteen digits and their document order.
        Assert.Equal({"8001234567895", "8001234567901"}, Art.LISTA_EAN.Select(Function(E) E.codice_ean))
        ' Wrapper vuoto: elenco vuoto; elemento assente: Nothing
        Assert.Empty(Dati.ARTICOLO_TAB(1).DATI_COMMERCIALI.LISTA_EAN)
        Assert.Null(Dati.ARTICOLO_TAB(1).DATI_COMMERCIALI.ANAGRAFICA_ARTICOLO)
    End Sub

End Class
