Imports System.IO
Imports Sydadex.DataExchange

' Legge un file DC NetPOS (LeonardoWin) e ne stampa gli scontrini; senza argomenti ne scrive uno d'esempio.
Module Program

    Sub Main(args As String())
        Dim FileDC As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "dcascii.001"))
        If args.Length = 0 Then File.WriteAllLines(FileDC, {
            Rec("100", "V", "5", "12", "", "CASSA01", "", "15", "12", "26", "09", "30", "00", "", "", "", "", "", "1234", "7", New String("0"c, 100)),
            Rec("000", "V", "8001", "PANE", "1.50", "3", "4", "0", "", "01", "0", "0", "C", "A", "", "0") & New String("|"c, 22),
            Rec("004", "V", "8002", "LATTE", "1.20", "1", "4", "0"),
            Rec("014", "V", "0400000012345"),
            Rec("001", "V", "1", "", "3.30"),
            Rec("200", "V", "15", "12", "26", "09", "31", "10", "3.30", "", "0", "3")})
        Dim Reader As New ImportNetPosDC
        Reader.Normalizza(FileDC, 1, False)
        For Each T As dsScontrini.ScontrinoRow In Reader.dsScontrini.Scontrino
            Console.WriteLine($"Cassa {T.CodRegCassa} transazione {T.NumTransazione} del {T.Inizio:dd/MM/yyyy HH:mm} tessera '{T.CodTessera}' totale {T.Totale:0.00}")
            For Each R As dsScontrini.ScontrinoDettaglioRow In T.GetScontrinoDettaglioRows()
                Console.WriteLine($"  {R.NumRiga,3} tipo {R.CodTipo,3} {R.Codice,-14} {R.Descrizione,-20} x{R.Quantita} {R.Importo,8:0.00}")
            Next
        Next
    End Sub

    Private Function Rec(ParamArray Fields As String()) As String
        Return "#" & String.Join("|", Fields)
    End Function

End Module
