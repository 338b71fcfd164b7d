/*
 * Exercises the API record layer end to end against a throwaway SQLite database. Cassa's static
 * constructor empties a "cassa" folder and writes MiveZaDB.cfg. Each test instance forces that
 * constructor to run before it opens the database through API. Each test then inserts records
 * through API calls, reads them back and checks result codes. Cassa.Sql queries the tables
 * directly to confirm how values were stored. All tests share one database, so a test must not
 * depend on rows written by another.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using Microsoft.Data.Sqlite;
using MiveZaDB;
using Xunit;

/// <summary>
/// Owns the test database location and the configuration file that points API at it.
/// </summary>
static class Cassa
{
	// API reads MiveZaDB.cfg once, when first touched: it must be written before that
	public static readonly string Dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cassa");
	public static string Db { get { return Path.Combine(Dir, "evoPosDb.db"); } }

	static Cassa()
	{
		// Removing leftovers means every run starts from an empty folder and a new evoPosDb.db.
		if (Directory.Exists(Dir)) Directory.Delete(Dir, true);
		Directory.CreateDirectory(Dir);
		// The configuration has three lines: the database folder, an empty line, then the
		// ListaCli.dat path that Punti_InListaCli_EManutenzionePromo later expects to exist.
		File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiveZaDB.cfg"), new[] { Dir, "", Path.Combine(Dir, "ListaCli.dat") });
	}

	public static object Sql(string sql)
	{
		// With Pooling=False, disposing the connection really closes the file instead of keeping
		// it open in a pool alongside API's own connection.
		using (var c = new SqliteConnection("Data Source=" + Db + ";Pooling=False"))
		{
			c.Open();
			// ExecuteScalar gives the first column of the first row, and SQLite integers come back
			// as long, hence the 0L and 2L in the assertions.
			return new SqliteCommand(sql, c).ExecuteScalar();
		}
	}
}

public class ApiTests
{
	public ApiTests()
	{
		// This forces the configuration to be written before the first touch of API in Apri below.
		RuntimeHelpers.RunClassConstructor(typeof(Cassa).TypeHandle);
		Apri();
	}

	/// <summary>
	/// Apri is a separate, non-inlined method, so the reference to API stays outside the
	/// constructor body and is reached only after the class constructor call.
	/// </summary>
	[MethodImpl(MethodImplOptions.NoInlining)]
	static void Apri() { API.OpenDbase(); }

	/// <summary>
	/// The last alternative price copies prezzo, so reading back P1002 at 3.0 gives { 1, 2, 3, 4, 3
	/// }.
	/// </summary>
	static API.plu_dll Plu(string codice, string descr, double prezzo)
	{
		return new API.plu_dll
		{
			Codice = codice, Descrizione = descr, Reparto = "0001", Tipo = "PZ", Vuoto = "", Prezzo = prezzo, Iva = 22, FlagEan2 = 49,
			ArrayPrezziAlternativi = new[] { 1.0, 2, 3, 4, prezzo }, ArrayOfferteNum = new short[] { 12, 0, 0, 0, 0, 0, 0, 0, 0, 0 },
			ArrayPromozioni = new[] { 7, 0, 0 }, ArrayCostoBollini = new[] { 150, 0, 0 }
		};
	}

	[Fact]
	public void Articoli_InseritiERiletti()
	{
		// The constructor has already opened the database, so a second open must report
		// DLL_DBOPENED.
		Assert.Equal((int)API.RisultatiDLL.DLL_DBOPENED, API.OpenDbase());
		var a = Plu("P1001", "MELE", 2.5);
		var b = Plu("P1002", "PERE", 3.0);
		Assert.Equal(0, API.DllInsertPlu(ref a, 0));
		Assert.Equal(0, API.DllInsertPlu(ref b, 0));
		var r = new API.plu_dll { Codice = "P1002" };
		Assert.Equal(0, API.DllReadPlu(ref r));
		Assert.Equal("PERE", r.Descrizione);
		Assert.Equal(3.0, r.Prezzo);
		Assert.Equal(new[] { 1.0, 2, 3, 4, 3 }, r.ArrayPrezziAlternativi);
		Assert.Equal(12, r.ArrayOfferteNum[0]);
		Assert.Equal(new[] { 7, 0, 0 }, r.ArrayPromozioni);
		Assert.Equal(150, r.ArrayCostoBollini[0]);
		Assert.Equal(49, r.FlagEan2);
		// Inserting an article also adds a CodiceEAN row that maps the code to itself.
		Assert.Equal("P1002", Cassa.Sql("SELECT CodiceArticolo FROM CodiceEAN WHERE EAN = 'P1002'"));
	}

	[Fact]
	public void Scrittura_DiUnCodiceEsistente_LoAggiornaEConta()
	{
		// The count is taken first, because other tests may have added articles already.
		int prima = API.DllContaRec(0);
		var a = Plu("P2001", "VECCHIA", 1);
		API.DllInsertPlu(ref a, 0);
		a.Descrizione = "NUOVA";
		// An all-zero offers array must replace the 12 that Plu stored.
		a.ArrayOfferteNum = new short[10];
		Assert.Equal(0, API.DllInsertPlu(ref a, 0));
		var r = new API.plu_dll { Codice = "P2001" };
		API.DllReadPlu(ref r);
		Assert.Equal("NUOVA", r.Descrizione);
		Assert.Equal(0, r.ArrayOfferteNum[0]);
		// Rewriting the same code updates it in place, so only one record is added.
		Assert.Equal(prima + 1, API.DllContaRec(0));
	}

	[Fact]
	public void Lettura_DiUnCodiceMancante_Da7ConRecordInizializzato()
	{
		var p = new API.plu_dll { Codice = "MANCA" };
		// Result 7 means not found: the article record is reset, clearing Codice but still sizing
		// the arrays. A missing client keeps the code it was asked for.
		Assert.Equal(7, API.DllReadPlu(ref p));
		Assert.Equal("", p.Codice);
		Assert.Equal(5, p.ArrayPrezziAlternativi.Length);
		var c = new API.cli_dll { Codice = "MANCA" };
		Assert.Equal(7, API.DllReadCliente(ref c));
		Assert.Equal("MANCA", c.Codice);
	}

	[Fact]
	public void Scansione_AvantiEIndietro_ConESenzaGiro()
	{
		// The groups are inserted out of order; scanning must return them sorted as G1, G2, G3.
		foreach (string c in new[] { "G2", "G1", "G3" })
		{
			var g = new API.gru_dll { Codice = c, Descrizione = "GRUPPO " + c, Categ = "C1" };
			API.DllInsertGruppo(ref g);
		}
		var r = new API.gru_dll();
		// The same r is passed on every call. The lambda joins the result code and the code read,
		// so a failed step shows as "18 " with an empty code.
		Func<int, int, string> scan = (circ, dir) => API.DllScanGruppi(ref r, circ, dir) + " " + r.Codice;
		Assert.Equal("0 G1", scan(API.NON_CIRCOLARE, API.PRIMO_RECORD));
		Assert.Equal("0 G2", scan(API.NON_CIRCOLARE, API.SCAN_AVANTI));
		Assert.Equal("0 G3", scan(API.NON_CIRCOLARE, API.SCAN_AVANTI));
		// Stepping past the last record without wrap gives 18. With CIRCOLARE it wraps to G1.
		Assert.Equal("18 ", scan(API.NON_CIRCOLARE, API.SCAN_AVANTI));
		Assert.Equal("0 G1", scan(API.CIRCOLARE, API.SCAN_AVANTI));
		Assert.Equal("0 G3", scan(API.NON_CIRCOLARE, API.ULTIMO_RECORD));
		Assert.Equal("0 G2", scan(API.NON_CIRCOLARE, API.SCAN_INDIETRO));
		Assert.Equal("0 G1", scan(API.NON_CIRCOLARE, API.SCAN_INDIETRO));
		// Stepping before the first record gives 19. With CIRCOLARE, backwards wraps to the last
		// record, G3.
		Assert.Equal("19 ", scan(API.NON_CIRCOLARE, API.SCAN_INDIETRO));
		Assert.Equal("0 G3", scan(API.CIRCOLARE, API.SCAN_INDIETRO));
	}

	[Fact]
	public void Cancellazione_TogliePrezziEDa7AllaSeconda()
	{
		var p = Plu("P3001", "DA CANCELLARE", 1);
		API.DllInsertPlu(ref p, 0);
		Assert.Equal(0, API.DllDeletePlu(ref p));
		// Deleting an article must also remove its PrezziDiVendita rows.
		Assert.Equal(0L, Cassa.Sql("SELECT COUNT(*) FROM PrezziDiVendita WHERE CodiceArticolo = 'P3001'"));
		var rep = new API.rep_dll { Codice = "0099", Descrizione = "DA CANCELLARE", Gruppo = "0000" };
		API.DllInsertReparto(ref rep);
		Assert.Equal(0, API.DllDeleteReparto(ref rep));
		var x = new API.rep_dll { Codice = "0099" };
		Assert.Equal(7, API.DllReadReparto(ref x));
		// Deleting a record that is already gone gives 7, as reading it does.
		Assert.Equal(7, API.DllDeleteReparto(ref rep));
	}

	[Fact]
	public void ControlloIntegrita()
	{
		Assert.Equal(0, API.DllDbCheck(null));
	}

	[Fact]
	public void Clienti_ConTesseraECluster()
	{
		// The expiry uses struct tm counting: year 127 is 2027 and month 11 is December. So day 31
		// becomes 2027-12-31, as checked below.
		var c = new API.cli_dll { Codice = "C001", RagioneSociale = "ROSSI MARIO", TipoCliente = new short[] { 3, 5 }, GiornoScadenza = 31, MeseScadenza = 11, AnnoScadenza = 127, StatoCliente = 49 };
		Assert.Equal(0, API.DllInsertCliente(ref c));
		var r = new API.cli_dll { Codice = "C001" };
		Assert.Equal(0, API.DllReadCliente(ref r));
		Assert.Equal("ROSSI MARIO", r.RagioneSociale);
		// Two cluster entries go in, and reading pads them with zeros to ten.
		Assert.Equal(new short[] { 3, 5, 0, 0, 0, 0, 0, 0, 0, 0 }, r.TipoCliente);
		Assert.Equal(new short[] { 31, 11, 127 }, new[] { r.GiornoScadenza, r.MeseScadenza, r.AnnoScadenza });
		Assert.Equal(49, r.StatoCliente);
		// Each nonzero TipoCliente entry gives one ClusterFidelity row.
		Assert.Equal(2L, Cassa.Sql("SELECT COUNT(*) FROM ClusterFidelity WHERE ClusterFidelity IN (3, 5)"));
		Assert.Equal("2027-12-31 00:00:00", Cassa.Sql("SELECT DataScadenza FROM TessereFidelity WHERE CodiiceTessera = 'C001'"));
	}

	[Fact]
	public void Offerte_ConDateEGiorni()
	{
		// As with struct tm, month 2 is March and year 126 is 2026. So the start is 2026-03-01.
		var o = new API.off_dll
		{
			CodiceOfferta = 42, Descrizione = "3X2", CodBollinoCoupon = "", tm_mdayInizio = 1, tm_monInizio = 2, tm_yearInizio = 126,
			tm_mdayFine = 31, tm_monFine = 2, tm_yearFine = 126, tm_hourFine = 23, tm_minFine = 59, GiorniSettimana = 0x85, StatoOfferta = 49, ValoreEffetto = new[] { 3.0, 2 }
		};
		Assert.Equal(0, API.DllInsertOfferta(ref o, 0));
		var r = new API.off_dll { CodiceOfferta = 42 };
		Assert.Equal(0, API.DllReadOfferta(ref r));
		Assert.Equal(new short[] { 1, 2, 126, 0, 31, 23, 59 }, new[] { r.tm_mdayInizio, r.tm_monInizio, r.tm_yearInizio, r.tm_wdayInizio, r.tm_mdayFine, r.tm_hourFine, r.tm_minFine });
		// 0x85 sets bits 0, 2 and 7; stored with bit 0 first, the string is "10100001".
		Assert.Equal(0x85, r.GiorniSettimana);
		// Both values round-trip and ValoreEffetto is padded with zeros to four.
		Assert.Equal(new[] { 3.0, 2, 0, 0 }, r.ValoreEffetto);
		Assert.Equal("10100001", Cassa.Sql("SELECT GiorniAllaSettimana FROM LegacyPromo WHERE CodiceOfferta = 42"));
		Assert.Equal("2026-03-01 00:00:00", Cassa.Sql("SELECT DataInizio FROM LegacyPromo WHERE CodiceOfferta = 42"));
	}

	[Fact]
	public void Archivi_ConUnaColonnaPerCampo()
	{
		// Each field is stored in its own column and must round-trip unchanged.
		var m = new API.mod_dll { Codice = "M1", Descrizione = "SCONTO 10%", Percentuale = 10, Iva = 22, ValoreMassimo = 50, ValoreMinimo = 1, tm_mdayInizio = 15, tm_monInizio = 5, tm_yearInizio = 126, GiorniSettimana = 62 };
		Assert.Equal(0, API.DllInsertModif(ref m));
		var rm = new API.mod_dll { Codice = "M1" };
		Assert.Equal(0, API.DllReadModif(ref rm));
		Assert.Equal(new object[] { "SCONTO 10%", 10.0, 22.0, 50.0, 1.0, (short)15, (short)5, (short)62 },
			new object[] { rm.Descrizione, rm.Percentuale, rm.Iva, rm.ValoreMassimo, rm.ValoreMinimo, rm.tm_mdayInizio, rm.tm_monInizio, rm.GiorniSettimana });
		var c = new API.cou_dll { Codice = "CP1", Descrizione = "BUONO", CodicePlu = "P1001", Prezzo = 5, GiornoScadenza = 30, MeseScadenza = 5, AnnoScadenza = 126 };
		Assert.Equal(0, API.DllInsertCoupon(ref c));
		var rc = new API.cou_dll { Codice = "CP1" };
		Assert.Equal(0, API.DllReadCoupon(ref rc));
		Assert.Equal(new object[] { "BUONO", 5.0, (short)30, (short)5, (short)126 }, new object[] { rc.Descrizione, rc.Prezzo, rc.GiornoScadenza, rc.MeseScadenza, rc.AnnoScadenza });
	}

	[Fact]
	public void Punti_InListaCli_EManutenzionePromo()
	{
		// Points records are kept in ListaCli.dat from the configuration, not in SQLite.
		var p = new API.punti_dll
		{
			Codice = "C900", Vendite = 120.5, CodicePromozione = new short[] { 4, 0, 0 }, PuntiAccumulati = new uint[] { 250, 0, 0 },
			Off_Conting = new API.Off_cont[30], Preno = new API.Prenotazione[3], CampiSuppl = new double[0]
		};
		Assert.Equal(0, API.DllInsertPunti(ref p));
		Assert.True(File.Exists(Path.Combine(Cassa.Dir, "ListaCli.dat")));
		var r = new API.punti_dll { Codice = "C900" };
		Assert.Equal(0, API.DllReadPunti(ref r));
		Assert.Equal(120.5, r.Vendite);
		Assert.Equal(250u, r.PuntiAccumulati[0]);
		// Promotion 0 must be reported as missing.
		Assert.Equal((int)API.RisultatiDLL.DLL_ERRPROMOMISSING, API.DllPromocli(0, 1, 0, 0, 0));
		// With these arguments the client's promotion 4 becomes 9. The 250 points stay and Vendite
		// drops to 0.
		Assert.Equal(0, API.DllPromocli(9, 1, 1, 4, 1));
		API.DllReadPunti(ref r);
		Assert.Equal(new object[] { (short)9, 250u, 0.0 }, new object[] { r.CodicePromozione[0], r.PuntiAccumulati[0], r.Vendite });
	}
}
