Imports System.IO
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange

' Legge un file DC NetPOS (LeonardoWin) e ne stampa gli scontrini; senza argomenti ne scrive uno d'esempio.
' Poi esporta due articoli per la cassa Ditron NetPOS (ARTICOLI.TXT) e ne stampa i record.
Module Program

    Sub Main(args As String())
        Dim FileDC As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "dcascii.001"))
        ' Only when no path is given is a sample written: six records, each built by Rec. The
        ' "000" record gets 22 extra trailing pipes after its sixteen fields.
        If args.Length = 0 Then File.WriteAllLines(FileDC, {
            Rec("100", "V", "5", "12", "", "CASSA01", "", "15", "12", "26", "09", "30", "00", "", "", "", "", "", "1234", "7", New String("0"c, 100)),
            Rec("000", "V", "8001", "PANE", "1.50", "3", "4", "0", "", "01", "0", "0", "C", "A", "", "0") & New String("|"c, 22),
            Rec("004", "V", "8002", "LATTE", "1.20", "1", "4", "0"),
            Rec("014", "V", "0400000012345"),
            Rec("001", "V", "1", "", "3.30"),
            Rec("200", "V", "15", "12", "26", "09", "31", "10", "3.30", "", "0", "3")})
        Dim Reader As New ImportNetPosDC
        ' The parsed receipts land in Reader.dsScontrini, which the loops below read. The meaning
        ' of the 1 and False arguments is not shown here.
        Reader.Normalizza(FileDC, 1, False)
        For Each T As dsScontrini.ScontrinoRow In Reader.dsScontrini.Scontrino
            Console.WriteLine($"Cassa {T.CodRegCassa} transazione {T.NumTransazione} del {T.Inizio:dd/MM/yyyy HH:mm} tessera '{T.CodTessera}' totale {T.Totale:0.00}")
            ' Detail rows come through the dataset relation from each receipt row.
            For Each R As dsScontrini.ScontrinoDettaglioRow In T.GetScontrinoDettaglioRows()
                ' NumRiga is right-aligned in 3 characters, Codice is left-aligned in 14,
                ' Descrizione in 20, and Importo sits in 8 characters with two decimals.
                Console.WriteLine($"  {R.NumRiga,3} tipo {R.CodTipo,3} {R.Codice,-14} {R.Descrizione,-20} x{R.Quantita} {R.Importo,8:0.00}")
            Next
        Next
        EsportaNetPos()
    End Sub

    ' Articoli, codici cassa e prezzi del cluster legati su IDArt, come li prepara VarArt; nessuna offerta.
    Private Sub EsportaNetPos()
        Dim Art As New DataSet
        ' Columns are added without a type, so every value below is stored as text in String
        ' columns.
        Dim A = Art.Tables.Add("Articolo"), C = Art.Tables.Add("Articolo_CodiciCassa"), P = Art.Tables.Add("Articolo_PrezzoVendCluster")
        For Each Col In "IDArt,Selection,CodStato,Descrizione,DescrBreve,AliquotaIVA,CodRepartoCassa,CodTipoVendArt".Split(","c) : A.Columns.Add(Col) : Next
        For Each Col In "IDArt,Codice,CodTipo,CodStato,Descrizione,NumPezzi,Prezzo,ScontoVal,ScontoPerc,CodOffertaCassa,CodRaccoltaFid,CostoPunti".Split(","c) : C.Columns.Add(Col) : Next
        For Each Col In "IDArt,IDClusterPrezzi,PrezzoVendIvato".Split(","c) : P.Columns.Add(Col) : Next
        A.Rows.Add(1, True, 1, "MELE GOLDEN", "MELE", 4, 3, CInt(Articolo_TipoVend.Unita)) : A.Rows.Add(2, True, 1, "PANE", "", 10, 5, CInt(Articolo_TipoVend.Peso))
        C.Rows.Add(1, "8001234567890", CInt(ArtCodiceCassa_Tipo.EAN13), 1, "", 1, 0, 0, 0, 0, "", 0) : C.Rows.Add(2, "200123", CInt(ArtCodiceCassa_Tipo.EAN13), 1, "", 1, 0, 0, 10, 0, "", 0)
        ' Both prices use cluster 1, the same IDClusterPrezzi given to the point of sale further
        ' down.
        P.Rows.Add(1, 1, 2.5) : P.Rows.Add(2, 1, 1.2)
        ' The relations link articles to their till codes and prices by IDArt, and the relation
        ' names are the ones the exporter looks up.
        Art.Relations.Add("Articoli_CodiciCassa", A.Columns("IDArt"), C.Columns("IDArt"))
        Art.Relations.Add("Articoli_PrezziVendita", A.Columns("IDArt"), P.Columns("IDArt"))
        Dim Off As New DataSet
        ' The offers dataset has a single empty OffertaTestata table, so the export runs with no
        ' offers.
        Off.Tables.Add("OffertaTestata").Columns.Add("CodStato")

        Dim PV As New Sydadex.Anag.PuntiVendita.PuntoVendita With {.ID = 1, .Codice = "001", .IDClusterPrezzi = 1}
        Dim Dir = Path.Combine(Path.GetTempPath(), "NetPos")
        Directory.CreateDirectory(Dir)
        Dim Export As New Ditron_NetPos With {.PuntoVendita = PV, .VarArt = Art, .Offerte = Off, .PathExport = Dir}
        ' Any file left by an earlier run is removed first. File.Delete does nothing when the file
        ' does not exist.
        File.Delete(Export.VarArtFullFileName)
        Export.ApplicaVarArt()
        Console.WriteLine($"Ditron NetPOS: {Export.VarArtFullFileName}")
        For Each Riga In File.ReadAllLines(Export.VarArtFullFileName)
            ' Only the first eight "!"-separated fields of each record are printed.
            Console.WriteLine("  " & String.Join("!", Riga.Split("!"c).Take(8)) & "!...")
        Next
    End Sub

    ''' <summary>
    ''' Rec("014", "V", "0400000012345") returns "#014|V|0400000012345".
    ''' </summary>
    Private Function Rec(ParamArray Fields As String()) As String
        Return "#" & String.Join("|", Fields)
    End Function

End Module
