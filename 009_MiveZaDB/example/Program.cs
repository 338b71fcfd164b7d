/*
 * Prepares a database folder and the MiveZaDB.cfg file beside the executable, then hands over to
 * Esegui. Esegui opens the database, inserts two departments and three items, scans both archives
 * forward from the first record, and prints the counts and a database check before closing. Every
 * API return code is printed as it comes back.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using MiveZaDB;

class Program
{
	static void Main()
	{
		// MiveZaDB.cfg must be in place before API is first touched: line 1 the database folder, line 3 ListaCli.dat
		string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cassa");
		Directory.CreateDirectory(dir);
		File.WriteAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiveZaDB.cfg"), new[] { dir, "", Path.Combine(dir, "ListaCli.dat") });
		Esegui();
	}

	/// <summary>
	/// Kept out of line so that the code referring to API is compiled and run only after Main has
	/// written the configuration file.
	/// </summary>
	[MethodImpl(MethodImplOptions.NoInlining)]
	static void Esegui()
	{
		Console.WriteLine("OpenDbase: " + API.OpenDbase());
		string[] reparti = { "0001", "FRUTTA", "0002", "PANE" };
		for (int i = 0; i < reparti.Length; i += 2)
		{
			var r = new API.rep_dll { Codice = reparti[i], Descrizione = reparti[i + 1], Gruppo = "0000" };
			Console.WriteLine("DllInsertReparto " + reparti[i] + ": " + API.DllInsertReparto(ref r));
		}
		// Four entries per item: code, description, department and price; the price must be a
		// boxed double for the cast below to unbox it.
		object[] articoli = { "8001", "MELE GOLDEN", "0001", 2.49, "8002", "PANE CASERECCIO", "0002", 3.10, "8003", "BANANE", "0001", 1.89 };
		for (int i = 0; i < articoli.Length; i += 4)
		{
			var p = new API.plu_dll { Codice = articoli[i], Descrizione = articoli[i + 1], Reparto = articoli[i + 2], Tipo = "PZ", Vuoto = "", Prezzo = (double)articoli[i + 3], Iva = 4 };
			Console.WriteLine("DllInsertPlu " + articoli[i] + ": " + API.DllInsertPlu(ref p, 0));
		}
		var rep = new API.rep_dll();
		// A scan starts with PRIMO_RECORD and continues with SCAN_AVANTI while the result is 0;
		// the first non-zero result ends the loop.
		for (int ret = API.DllScanReparti(ref rep, API.NON_CIRCOLARE, API.PRIMO_RECORD); ret == 0; ret = API.DllScanReparti(ref rep, API.NON_CIRCOLARE, API.SCAN_AVANTI))
			Console.WriteLine("Reparto " + rep.Codice + " " + rep.Descrizione);
		var plu = new API.plu_dll();
		int esito;
		for (esito = API.DllScanPlu(ref plu, API.NON_CIRCOLARE, API.PRIMO_RECORD); esito == 0; esito = API.DllScanPlu(ref plu, API.NON_CIRCOLARE, API.SCAN_AVANTI))
			Console.WriteLine("Articolo " + plu.Codice + " " + plu.Descrizione + " rep " + plu.Reparto + " prezzo " + plu.Prezzo.ToString("0.00") + " iva " + plu.Iva);
		// The code that ended the item scan, printed by its RisultatiDLL name.
		Console.WriteLine("fine scansione: " + (API.RisultatiDLL)esito);
		Console.WriteLine("DllContaRec articoli: " + API.DllContaRec(0) + ", reparti: " + API.DllContaRec(4));
		Console.WriteLine("DllDbCheck: " + API.DllDbCheck(null));
		Console.WriteLine("CloseDbase: " + API.CloseDbase());
	}
}
