Imports System.IO
Imports Microsoft.Data.Sqlite
Imports Sydadex.Base.Enumerati
Imports Sydadex.DataExchange
Imports Xunit

' Le casse System sul loro evoPosDb.db (schema di 009): SysEVO tramite MiveZaDB.API, SysEVOSQLite in SQL.
' API legge MiveZaDB.cfg al primo uso: la cartella della cassa è fissata prima.
Public Class TillDbTests

    ''' <summary>
    ''' Till folder under the test base directory; the configuration written below points the API at
    ''' it.
    ''' </summary>
    Private Shared ReadOnly Cassa As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cassa")

    ''' <summary>
    ''' Runs once before any test in this class. It starts from an empty till folder and writes the
    ''' three-line configuration (the folder, an empty line, the ListaCli path) that the API reads
    ''' on first use.
    ''' </summary>
    Shared Sub New()
        If Directory.Exists(Cassa) Then Directory.Delete(Cassa, True)
        Directory.CreateDirectory(Cassa)
        File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiveZaDB.cfg"), {Cassa, "", Path.Combine(Cassa, "ListaCli.dat")})
    End Sub

    ''' <summary>
    ''' Runs one query and returns the first column of the first row. Pooling=False closes the file
    ''' together with the connection, so the test directory can be deleted at the end.
    ''' </summary>
    Private Shared Function Sql(Db As String, Testo As String) As Object
        Using C As New SqliteConnection("Data Source=" & Db & ";Pooling=False")
            C.Open()
            Return New SqliteCommand(Testo, C).ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub SysEVOSQLite_ScriveArticoliEOfferteNelDbCassa()
        ' SysEVOSQLite apre sempre "c:\SysPc\DbCasse\evoPosDb.db": su Linux è un nome di file nella cartella corrente.
        Dim Dir = NuovaCartella(), Corrente = Environment.CurrentDirectory
        Dim Db = Path.Combine(Dir, "c:\SysPc\DbCasse\evoPosDb.db")
        ' The schema script is an embedded resource of the API assembly and runs as a single
        ' command.
        Using S As New StreamReader(GetType(MiveZaDB.API).Assembly.GetManifestResourceStream("evoPosDb.sql"))
            Using C As New SqliteConnection("Data Source=" & Db & ";Pooling=False")
                C.Open()
                Call New SqliteCommand(S.ReadToEnd(), C).ExecuteNonQuery()
            End Using
        End Using
        ' The offer dataset holds article 1 with AliquotaIVA 5.5; under the it-IT culture set
        ' below, the stored rate must still read back as 5.5.
        Dim Art = VarArt(), Off = Offerte(OffertaTestata_Stato.DatiCaricati, OffertaDettaglio_Tipo.SconValN)
        Off.Tables("Articolo").Rows(0)("AliquotaIVA") = 5.5D
        Dim Export As New SysEVOSQLite With {.PuntoVendita = Negozio(), .VarArt = Art, .Offerte = Off}
        Dim Cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        ' The relative database name resolves against the current directory; culture and directory
        ' are restored in Finally even if the export throws.
        Environment.CurrentDirectory = Dir
        Try
            Export.ApplicaVarArt()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Cultura
            Environment.CurrentDirectory = Corrente
        End Try

        ' L'articolo in offerta ha il prezzo d'offerta, l'aliquota con il punto decimale e il legame all'offerta 12.
        Dim Cod = CStr(Sql(Db, "SELECT CodiceArticolo FROM CodiceEAN WHERE EAN = '8001234567890'"))
        Assert.Equal(5.5, CDbl(Sql(Db, $"SELECT AliquotaIva FROM Articoli WHERE Codice = '{Cod}'")))
        ' Article 1 carries the offer price 1.99 in place of its list price 2.50.
        Assert.Equal(1.99, CDbl(Sql(Db, $"SELECT Valore FROM PrezziDiVendita WHERE CodiceArticolo = '{Cod}' AND NumeroPrezzo = 1")))
        Assert.Equal("12", CStr(Sql(Db, $"SELECT CodiceOfferta FROM LinkArticoliLegacyPromo WHERE CodiceArticolo = '{Cod}'")))
        ' COUNT comes back from SQLite as Int64, hence 1L.
        Assert.Equal(1L, Sql(Db, "SELECT COUNT(*) FROM LegacyPromo WHERE CodiceOfferta = '12'"))
        Dim Cod2 = CStr(Sql(Db, "SELECT CodiceArticolo FROM CodiceEAN WHERE EAN = '200123'"))
        Assert.Equal(1.2, CDbl(Sql(Db, $"SELECT Valore FROM PrezziDiVendita WHERE CodiceArticolo = '{Cod2}' AND NumeroPrezzo = 1")))
        ' PANE is sold by weight (CodTipoVendArt Peso), so its type is KG; MELE is PZ.
        Assert.Equal({"PZ", "KG"}, {CStr(Sql(Db, $"SELECT Tipo FROM Articoli WHERE Codice = '{Cod}'")), CStr(Sql(Db, $"SELECT Tipo FROM Articoli WHERE Codice = '{Cod2}'"))})
        Assert.Equal(CShort(OffertaTestata_Stato.Variato), Off.Tables("OffertaTestata").Rows(0)("CodStato"))
        ' Row 1 of the cash codes is PANE's 200123.
        Assert.Equal(CShort(ArtCodiceCassa_Stato.Variato), Art.Tables("Articolo_CodiciCassa").Rows(1)("CodStato"))
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub SysEVO_ScriveArticoliEPromoSubtotale()
        Dim Dir = NuovaCartella()
        ' The offer targets the store entity with value 5, and its activation value is raised to
        ' 30; these become the value and the threshold in the promo file.
        Dim Art = VarArt(), Off = Offerte(OffertaTestata_Stato.UsoAutomatico, OffertaDettaglio_Tipo.SconValSubtot, OffertaDettaglio_CodTipoEntitaAnag.PuntoVendita, 5D)
        Off.Tables("OffertaDettaglio").Rows(0)("ValAtt") = 30D
        ' Un codice offerta a prezzo negativo dà l'offerta fidelity 40, valida fino alla fine della raccolta.
        Riga(Art.Tables("Articolo_CodiciCassa"), "IDArt", 1, "IDArtCodCassa", 12, "Codice", "2900001", "CodTipo", ArtCodiceCassa_Tipo.CodCassaOfferta, "Prezzo", -5D,
             "CodOffertaCassa", 40S, "RaccoltaFidelity_DataFine", #12/31/2026#, "RaccoltaFidelity_DataFineRitiroPremi", #1/31/2027#)
        ' The database checked below is the one in the configured till folder, while the promo XML
        ' is looked for in PathExport.
        Dim Export As New SysEVO With {.PuntoVendita = Negozio(), .VarArt = Art, .Offerte = Off, .PathExport = Dir}
        Export.ApplicaVarArt()

        Dim Db = Path.Combine(Cassa, "evoPosDb.db")
        Dim Cod = CStr(Sql(Db, "SELECT CodiceArticolo FROM CodiceEAN WHERE EAN = '8001234567890'"))
        ' The till description comes from DescrBreve, not from Descrizione.
        Assert.Equal("MELE", CStr(Sql(Db, $"SELECT Descrizione FROM Articoli WHERE Codice = '{Cod}'")))
        Assert.Equal(2.5, CDbl(Sql(Db, $"SELECT Valore FROM PrezziDiVendita WHERE CodiceArticolo = '{Cod}' AND NumeroPrezzo = 1")))
        Assert.StartsWith("2026-12-31", CStr(Sql(Db, "SELECT DataFine FROM LegacyPromo WHERE CodiceOfferta = 40")))
        ' Lo sconto sul subtotale va nel file EvoPromo: 5.00 oltre 30.00, lunedì e mercoledì.
        Dim Promo = XDocument.Load(Directory.GetFiles(Dir, "EvoPromo*.XML").Single()).Descendants("Promozione").Single()
        ' GiorniValidita derives from CodGGAttivazione, which Offerte sets to Monday Or Wednesday.
        Assert.Equal({"12", "true", "1010000", "30"}, {Promo.Element("CodicePromo").Value, Promo.Element("Controlli").Element("PromoAttiva").Value,
                     Promo.Element("Controlli").Element("GiorniValidita").Value, Promo.Element("Cause").Element("OggettoScontrino").Attribute("SogliaValore").Value})
        Assert.Equal({"5", "ValoreFisso"}, {Promo.Element("ValoriPromo").Value, Promo.Element("Beneficio").Element("TipologiaSconto").Value})
        ' The header, the detail and the article row passed in all have their CodStato rewritten.
        Assert.Equal(CShort(OffertaTestata_Stato.Confermato), Off.Tables("OffertaTestata").Rows(0)("CodStato"))
        Assert.Equal(CShort(OffertaDettaglio_CodStato.Elaborato), Off.Tables("OffertaDettaglio").Rows(0)("CodStato"))
        Assert.Equal(CShort(Articolo_CodStato.Elaborato), Art.Tables("Articolo").Rows(0)("CodStato"))
        ' Un'offerta confermata di un altro negozio ("70" non è "7") non entra nel file.
        Dim Altra = Offerte(OffertaTestata_Stato.Confermato, OffertaDettaglio_Tipo.SconPercSubtot, OffertaDettaglio_CodTipoEntitaAnag.PuntoVendita)
        ' The activation list is pipe-separated and matched by whole entries.
        Altra.Tables("OffertaTestata").Rows(0)("IDPVAttivazione") = "1|70"
        Dim Dir2 = NuovaCartella()
        Dim Export2 As New SysEVO With {.PuntoVendita = Negozio(), .VarArt = VarArt(), .Offerte = Altra, .PathExport = Dir2}
        Export2.ApplicaVarArt()
        ' The promo file is still written, with no Promozione element.
        Assert.Empty(XDocument.Load(Directory.GetFiles(Dir2, "EvoPromo*.XML").Single()).Descendants("Promozione"))
        Directory.Delete(Dir, True) : Directory.Delete(Dir2, True)
    End Sub

End Class
