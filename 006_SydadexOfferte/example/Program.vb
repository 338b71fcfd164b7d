Imports Sydadex.DB.SqlServer
Imports Sydadex.Offerte

Module Program

    ' Uso: SydadexOfferte.Example [server [database [utente [password [IDOffertaTestata]]]]]
    Sub Main(Args As String())
        ' Returns argument i, or Def when fewer arguments were given. For example, with two
        ' arguments, Arg(2, "sa") gives "sa".
        Dim Arg = Function(i As Integer, Def As String) If(Args.Length > i, Args(i), Def)
        ' An empty user name leads to Windows authentication, as shown in OfferteTests.
        Dim Params As New MSSqlServer.DBParams With {.DBServer = Arg(0, "127.0.0.1"), .DBName = Arg(1, "Sydadex"), .DBUserName = Arg(2, "sa"), .DBUserPwd = Arg(3, "")}
        Dim IDTestata = CLng(Arg(4, "1"))
        Console.WriteLine($"Server {Params.DBServer}, database {Params.DBName}: offerta {IDTestata}")
        Try
            ' Both objects are disposed at End Using, and this also happens on the early Return.
            Using Testate As New OfferteTestata(Params), Righe As New OfferteDettaglio(Params)
                Dim Testata = Testate.GetItem(IDTestata)
                ' An ID of -1 means the header was not found.
                If Testata.ID = -1 Then
                    Console.WriteLine("Offerta non trovata")
                    Return
                End If
                Console.WriteLine($"{Testata.Codice} {Testata.Descrizione} dal {Testata.DataInizio:d} al {Testata.DataFine:d}, stato {Testata.CodStato:D}, PV {String.Join(",", Testata.IDPVAttivazione)}")
                ' Gets the row IDs of this header, ordered by IDOffertaDettaglio, and then reads
                ' each row with its own GetItem call.
                For Each IDRiga In Righe.GetItemIDs($"IDOffertaTestata = {IDTestata}", "IDOffertaDettaglio")
                    Dim Riga = Righe.GetItem(IDRiga)
                    Console.WriteLine($"  riga {Riga.ID}: {Riga.CodTipoEntitaAnag} {Riga.IDEntitaAnag}, prezzo {Riga.PrezzoVend}, stato {Riga.CodStato}")
                Next
            End Using
        Catch Ex As SqlClient.SqlException
            ' Only SqlException is caught here; any other error propagates.
            Console.WriteLine("Connessione a SQL Server non riuscita: " & Ex.Message)
        End Try
    End Sub

End Module
