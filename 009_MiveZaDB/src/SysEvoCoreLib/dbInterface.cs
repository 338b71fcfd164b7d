/*
 * Persists the till's archives in a SQLite database and the customer balances in a binary file.
 * Cmd binds parameters and attaches any transaction InTx holds open; Exec and Upsert run
 * statements through it. Per-archive methods map records to rows either by hand or, through Scrivi
 * and Riga, by matching field names to column names. Every Scan shares one cursor engine that
 * remembers, per archive name, the last key returned, and ChiudiDB forgets all cursors. The
 * connection opens on demand in Cmd or InTx, with the path and timeout from the constructor or the
 * last ApriDB.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using Microsoft.Data.Sqlite;
using SysEvoCoreLib.dbInterface.StruttureDati;

namespace SysEvoCoreLib.dbInterface.SysEvo
{
	/// <summary>
	/// The till database evoPosDb.db (SQLite, schema in evoPosDb.sql) and the customer list ListaCli.dat.
	/// Every method returns a MiveZaDB.API.RisultatiDLL value. Write is an upsert; Read and Scan always hand back
	/// an initialised record; each archive keeps one scan cursor.
	/// </summary>
	public class dbInterface
	{
		/// <summary>
		/// Read methods take this but search the code column in every case.
		/// </summary>
		public enum TipoRicerca { Codice }
		/// <summary>
		/// Primo and Ultimo start from the first or last key and ignore the cursor; Avanti and
		/// Indietro move from the key the archive's cursor holds.
		/// </summary>
		public enum DirezioneScan { Primo, Ultimo, Avanti, Indietro }

		// same values as MiveZaDB.API.RisultatiDLL
		const int DLL_OK_DB = 0, GENERR_DB = 6, KEYNOTFOUND_DB = 7, SCANEOF_DB = 18, SCANTOF_DB = 19, DLL_ERROPEN_DB = 1001,
			DLL_FILEDBMISSING = 1009, DLL_ERRPROMOMISSING = 1017, DLL_DBOPENED = 1100, DLL_DBCLOSED = 1101;
		/// <summary>
		/// Dates are stored as text in this form, which also sorts in time order.
		/// </summary>
		const string FMT_DATA = "yyyy-MM-dd HH:mm:ss";
		/// <summary>
		/// Number and date conversions use the invariant culture, so '.' is the decimal separator
		/// whatever the machine's locale.
		/// </summary>
		static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

		public static readonly string PATHFILE_LOG = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiveZaDB.log");
		public string PathFileListaCliDat { get; private set; }

		string _pathDb;
		int _timeout;
		SqliteConnection _conn;
		SqliteTransaction _tx;
		/// <summary>
		/// Archive or table name to the last key Scan returned from it.
		/// </summary>
		readonly Dictionary<string, string> _cursori = new Dictionary<string, string>();

		// timeout: seconds a statement waits for a locked database
		public dbInterface(string pathDb, int timeout, string pathListaCli)
		{
			// Nothing is opened here: the first Cmd or InTx opens pathDb with this timeout.
			_pathDb = pathDb;
			_timeout = timeout;
			PathFileListaCliDat = pathListaCli;
		}

		#region apertura e manutenzione
		static SqliteConnection Connetti(string path, int timeout)
		{
			// With pooling off, disposing the connection closes the database file instead of
			// keeping it open in a pool.
			var c = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = path, DefaultTimeout = timeout, Pooling = false }.ToString());
			c.Open();
			return c;
		}

		// Opens the database, creating the file and its tables when missing; a second call on the open file returns DLL_DBOPENED.
		public int ApriDB(string path, bool riservato, int timeout)
		{
			// A different path closes the current connection first, which also clears the scan
			// cursors.
			if (_conn != null)
			{
				if (path == _pathDb) return DLL_DBOPENED;
				ChiudiDB();
			}
			try
			{
				var c = Connetti(path, timeout);
				// The embedded script runs on every open, so it must succeed against a file whose
				// tables already exist; a missing resource ends up as DLL_ERROPEN_DB through the
				// catch.
				using (var s = new StreamReader(typeof(dbInterface).Assembly.GetManifestResourceStream("evoPosDb.sql")))
				using (var cmd = c.CreateCommand())
				{
					cmd.CommandText = s.ReadToEnd();
					cmd.ExecuteNonQuery();
				}
				// The fields change only after the script has run, so a failed open leaves _conn
				// null and the previous path and timeout in place.
				_conn = c;
				_pathDb = path;
				_timeout = timeout;
				return DLL_OK_DB;
			}
			catch (Exception ex)
			{
				CommonElement.ScriviLog(PATHFILE_LOG, ex.ToString());
				return DLL_ERROPEN_DB;
			}
		}

		public int ChiudiDB()
		{
			if (_conn == null) return DLL_DBCLOSED;
			_conn.Dispose();
			_conn = null;
			// With no cursor left, a later Avanti starts again from the first key and Indietro
			// from the last.
			_cursori.Clear();
			return DLL_OK_DB;
		}

		int SuFile(string path, string sql, ref string errore)
		{
			// Works on any path with its own short-lived connection, independent of _conn.
			if (!File.Exists(path)) { errore = path; return DLL_FILEDBMISSING; }
			try
			{
				using (var c = Connetti(path, _timeout))
				using (var cmd = new SqliteCommand(sql, c))
				{
					string r = Convert.ToString(cmd.ExecuteScalar());
					// VACUUM returns no row, so its empty result counts as success;
					// integrity_check returns "ok" when sound, otherwise its first message is
					// passed back in errore.
					if (sql == "VACUUM" || r == "ok") return DLL_OK_DB;
					errore = r;
					return GENERR_DB;
				}
			}
			catch (Exception ex) { errore = ex.Message; return GENERR_DB; }
		}

		public int IntegrityCheeck(string path, ref string errore) { return SuFile(path, "PRAGMA integrity_check", ref errore); }
		public int ShrinkDB(string path, ref string errore) { return SuFile(path, "VACUUM", ref errore); }

		int Conta(string tab, ref int n, ref string errore)
		{
			// The table name is concatenated, so only the fixed names of the four callers below
			// reach it.
			try { n = Convert.ToInt32(Cmd("SELECT COUNT(*) FROM " + tab).ExecuteScalar()); return DLL_OK_DB; }
			catch (Exception ex) { errore = ex.ToString(); return GENERR_DB; }
		}
		public int ContaPlu(ref int n, ref string errore) { return Conta("Articoli", ref n, ref errore); }
		public int ContaReparti(ref int n, ref string errore) { return Conta("Reparti", ref n, ref errore); }
		public int ContaOfferte(ref int n, ref string errore) { return Conta("LegacyPromo", ref n, ref errore); }
		public int ContaCli(ref int n, ref string errore) { return Conta("Clienti", ref n, ref errore); }
		#endregion

		#region accesso generico
		SqliteCommand Cmd(string sql, params object[] p)
		{
			// Reopens with the last path and timeout when the connection was closed or never
			// opened.
			if (_conn == null) ApriDB(_pathDb, false, _timeout);
			var c = _conn.CreateCommand();
			c.CommandText = sql;
			// Null outside InTx; inside it, every command joins the open transaction.
			c.Transaction = _tx;
			// Parameters are named @p0, @p1 and so on in order; a null value is bound as "" rather
			// than SQL NULL.
			for (int i = 0; i < p.Length; i++) c.Parameters.AddWithValue("@p" + i, p[i] ?? "");
			return c;
		}

		int Exec(string sql, params object[] p) { using (var c = Cmd(sql, p)) return c.ExecuteNonQuery(); }

		int Upsert(string tab, string colonne, params object[] v)
		{
			// INSERT OR REPLACE deletes a row that conflicts on a key and inserts the new one, so
			// columns left out of the list fall back to their defaults; errors throw.
			Exec("INSERT OR REPLACE INTO " + tab + " (" + colonne + ") VALUES (" + string.Join(",", v.Select((x, i) => "@p" + i)) + ")", v);
			return DLL_OK_DB;
		}

		int InTx(Func<int> f)
		{
			if (_conn == null) ApriDB(_pathDb, false, _timeout);
			// Held in a field so that the Cmd calls made inside f pick it up.
			_tx = _conn.BeginTransaction();
			// Commit runs only when f returns; if f throws, disposing the uncommitted transaction
			// rolls back its work and the exception reaches the caller. A KEYNOTFOUND_DB returned
			// by f is still committed.
			try { int r = f(); _tx.Commit(); return r; }
			finally { _tx.Dispose(); _tx = null; }
		}

		static T Nuovo<T>()
		{
			// default(T) is boxed first so that the reflected Inizializza changes the boxed
			// struct, which is then unboxed; T needs a public parameterless Inizializza.
			object o = default(T);
			typeof(T).GetMethod("Inizializza").Invoke(o, null);
			return (T)o;
		}

		static T V<T>(object v)
		{
			if (v == null || v is DBNull) return typeof(T) == typeof(string) ? (T)(object)"" : default(T);
			// SQLite hands back integers as long and reals as double, so this converts them: a
			// stored 12 read as short gives 12, while a value outside the target's range throws
			// OverflowException.
			return (T)Convert.ChangeType(v, typeof(T), Inv);
		}

		/// <summary>
		/// short[] {3, 0, 5} becomes "3;0;5".
		/// </summary>
		static string Lista(Array a) { return string.Join(";", a.Cast<object>().Select(x => Convert.ToString(x, Inv))); }

		static Array Lista(object v, Array a)
		{
			string[] s = V<string>(v).Split(';');
			// Fills the array in place up to the shorter length; empty items keep the element's
			// current value and surplus items are dropped. "3;;5" into a two-element array sets
			// element 0 to 3 and leaves element 1 as it was.
			for (int i = 0; i < a.Length && i < s.Length; i++)
				if (s[i] != "") a.SetValue(Convert.ChangeType(s[i], a.GetType().GetElementType(), Inv), i);
			return a;
		}

		static string Tm(tm_db_short t)
		{
			// Adds back the 1900 year offset and the 0-based month: tm_db_mon 0 is written as
			// month 01.
			return string.Format(Inv, "{0:0000}-{1:00}-{2:00} {3:00}:{4:00}:{5:00}", t.tm_db_year + 1900, t.tm_db_mon + 1, t.tm_db_mday, t.tm_db_hour, t.tm_db_min, t.tm_db_sec);
		}

		static tm_db_short Tm(object v)
		{
			tm_db_short t = new tm_db_short();
			string[] s = V<string>(v).Split('-', ' ', ':');
			// NULL, "" or text with other than six parts gives an all-zero record; a non-numeric
			// part makes short.Parse throw.
			if (s.Length != 6) return t;
			short[] n = s.Select(x => short.Parse(x, Inv)).ToArray();
			t.tm_db_year = (short)(n[0] - 1900); t.tm_db_mon = (short)(n[1] - 1); t.tm_db_mday = n[2];
			t.tm_db_hour = n[3]; t.tm_db_min = n[4]; t.tm_db_sec = n[5];
			DateTime d;
			// Weekday and day of year are not stored, so they are recomputed from the text and
			// stay 0 unless it is exactly in FMT_DATA form.
			if (DateTime.TryParseExact(V<string>(v), FMT_DATA, Inv, DateTimeStyles.None, out d))
			{
				t.tm_db_wday = (short)d.DayOfWeek;
				t.tm_db_yday = (short)(d.DayOfYear - 1);
			}
			return t;
		}

		static string Data(DateTime d) { return d.ToString(FMT_DATA, Inv); }
		/// <summary>
		/// NULL or any non-string gives DateTime.MinValue; a string in another form throws
		/// FormatException.
		/// </summary>
		static DateTime Data(object v) { return v is string ? DateTime.ParseExact((string)v, FMT_DATA, Inv) : DateTime.MinValue; }

		/// <summary>
		/// Public instance fields sorted by metadata token, which follows declaration order; column
		/// lists and the ListaCli.dat layout both depend on it.
		/// </summary>
		static IEnumerable<FieldInfo> Campi(Type t) { return t.GetFields().OrderBy(f => f.MetadataToken); }

		// Tables named only by the API: one column per record field, under the field's name.
		static object ADb(object v)
		{
			// Number arrays become ';' lists and a nested iva keeps only adIva[0]; any other value
			// is bound as it is.
			if (v is DateTime) return Data((DateTime)v);
			if (v is tm_db_short) return Tm((tm_db_short)v);
			if (v is iva) return ((iva)v).adIva[0];
			if (v is Array) return Lista((Array)v);
			return v;
		}

		static T Riga<T>(SqliteDataReader r)
		{
			// Starting from an initialised record gives each array its length before Lista fills
			// it; a field with no column of the same name makes the lookup throw.
			object o = Nuovo<T>();
			foreach (var f in Campi(typeof(T)))
			{
				// cur is a boxed copy, but adIva is an array reference, so writing adIva[0]
				// through the copy lands in the array SetValue stores back; a NULL column leaves a
				// plain field at its initial value.
				object v = r[f.Name], cur = f.GetValue(o);
				if (f.FieldType == typeof(DateTime)) cur = Data(v);
				else if (f.FieldType == typeof(tm_db_short)) cur = Tm(v);
				else if (cur is iva) ((iva)cur).adIva[0] = V<double>(v);
				else if (cur is Array) Lista(v, (Array)cur);
				else cur = v is DBNull ? cur : Convert.ChangeType(v, f.FieldType, Inv);
				f.SetValue(o, cur);
			}
			return (T)o;
		}

		int Scrivi<T>(string tab, T d)
		{
			var f = Campi(typeof(T)).ToArray();
			return Upsert(tab, string.Join(",", f.Select(x => x.Name)), f.Select(x => ADb(x.GetValue(d))).ToArray());
		}

		int Leggi<T>(string tab, string col, string chiave, ref T d, Func<SqliteDataReader, T> riga)
		{
			using (var c = Cmd("SELECT * FROM " + tab + " WHERE " + col + " = @p0", chiave))
			using (var r = c.ExecuteReader())
			{
				// Only the first matching row is used.
				if (r.Read()) { d = riga(r); return DLL_OK_DB; }
			}
			// On a miss d is still overwritten, with an initialised record.
			d = Nuovo<T>();
			return KEYNOTFOUND_DB;
		}

		int Elimina(string tab, string col, object chiave)
		{
			// Found means at least one row was removed.
			return Exec("DELETE FROM " + tab + " WHERE " + col + " = @p0", chiave) > 0 ? DLL_OK_DB : KEYNOTFOUND_DB;
		}

		// vicino(k, indietro): the key after k (before it going back), or the first (last) key when k is null
		int Scan<T>(string archivio, Func<string, bool, string> vicino, Func<string, T> leggi, ref T d, bool circolare, DirezioneScan dir, ref string errore)
		{
			// With keys A, B, C: Primo returns A and stores it, Avanti then returns B and C, and
			// the next Avanti finds nothing after C, returning SCANEOF_DB, or A again when
			// circolare is set.
			bool indietro = dir == DirezioneScan.Ultimo || dir == DirezioneScan.Indietro;
			string cur = null;
			if (dir == DirezioneScan.Avanti || dir == DirezioneScan.Indietro) _cursori.TryGetValue(archivio, out cur);
			string k = vicino(cur, indietro);
			// The wrap is tried only when a cursor existed, so an empty archive does not loop.
			if (k == null && cur != null && circolare) k = vicino(null, indietro);
			if (k == null)
			{
				d = Nuovo<T>();
				errore = archivio + (cur == null ? ": vuoto" : indietro ? ": inizio" : ": fine");
				// An empty archive gives KEYNOTFOUND_DB; past the end the cursor stays on the last
				// key, so Avanti keeps returning SCANEOF_DB while Indietro can still move back.
				return cur == null ? KEYNOTFOUND_DB : indietro ? SCANTOF_DB : SCANEOF_DB;
			}
			// The cursor moves before the record is read; for tables, a key deleted in between
			// still returns DLL_OK_DB with an initialised record.
			_cursori[archivio] = k;
			d = leggi(k);
			return DLL_OK_DB;
		}

		int Scan<T>(string tab, string col, ref T d, bool circolare, DirezioneScan dir, ref string errore, Func<SqliteDataReader, T> riga)
		{
			return Scan(tab, (k, ind) =>
			{
				// One query finds the neighbour: the smallest key above k going forward, the
				// largest below it going back, or the first or last key when k is null. No row
				// gives null, which ends the scan.
				object v = Cmd("SELECT " + col + " FROM " + tab + (k == null ? "" : " WHERE " + col + (ind ? " < " : " > ") + "@p0")
					+ " ORDER BY " + col + (ind ? " DESC" : "") + " LIMIT 1", k).ExecuteScalar();
				return v == null ? null : Convert.ToString(v, Inv);
			}, k => { T x = default(T); Leggi(tab, col, k, ref x, riga); return x; }, ref d, circolare, dir, ref errore);
		}
		#endregion

		#region PLU (Articoli, PrezziDiVendita, CodiceEAN, LinkArticoliLegacyPromo, LinkCollection_Articoli)
		/// <summary>
		/// Entry i is acFlag[i], and the names are spliced into the column list in this order.
		/// </summary>
		static readonly string[] FlagPlu = { "FlagPrezzoObbl", "FlagValiditaObbl", "FlagQuantObbl", "FlagStringaObbl", "FlagReso", "FlagScontabSubtot",
			"FlagScontabile", "FlagEan2", "FlagPrezzoMod", "FlagSingleItem", "FlagItemizer2", "FlagBapPostPlu", "FlagMinAmtSet", "FlagMaxAmtSet", "FlagMultipack" };

		public int WritePlu(plu d, List<EANPlu> listaEan, ref string errore)
		{
			return InTx(() =>
			{
				// Values follow the column list one for one: 15 fixed values, the 15 flags and 10
				// basket quantities, 40 in all.
				var v = new List<object> { d.CodiceArticolo, d.DescrizioneArticolo, d.CodiceReparto, d.Tipo, d.fcStato, d.vIva.adIva[0], d.adHaloLalo[0], d.adHaloLalo[1],
					d.vsNumMolt, d.vsNumMolt, d.vsMaxMolt, d.CodiceVuoto, Lista(d.asNumOfferte), Lista(d.asOfferteAmt), d.vulAccontoBollini };
				v.AddRange(d.acFlag.Cast<object>());
				v.AddRange(d.adPezziPaniere.Take(10).Cast<object>());
				Upsert("Articoli", "Codice,Descrizione,CodiceReparto,Tipo,Stato,AliquotaIva,ValoreMassimo,ValoreMinimo,NumeroDecimali,NumeroMoltiplicazioni,"
					+ "MaxMoltiplicazioni,CodiceVuoto,NumOfferte,OfferteAmt,RegaloBollini," + string.Join(",", FlagPlu) + ",PezziPaniere1,PezziPaniere2,"
					+ "PezziPaniere3,PezziPaniere4,PezziPaniere5,PezziPaniere6,PezziPaniere7,PezziPaniere8,PezziPaniere9,PezziPaniere10", v.ToArray());
				// price 1 is the default price, 2 to 6 the alternative ones
				for (int n = 1; n <= 6; n++)
					Upsert("PrezziDiVendita", "CodiceArticolo,NumeroPrezzo,Valore,Note,PrezzoDiDefault", d.CodiceArticolo, n, n == 1 ? d.vdPrezzo : d.adPrezziAlt[n - 2], "", n == 1 ? 1 : 0);
				// EAN rows, offer links and collection links are deleted and inserted again, so
				// each write replaces them whole.
				Exec("DELETE FROM CodiceEAN WHERE CodiceArticolo = @p0", d.CodiceArticolo);
				foreach (var e in listaEan)
					Upsert("CodiceEAN", "EAN,CodiceArticolo,Descrizione,FlagEAN2,NumeroMoltiplicazioni,MaxMoltiplicazioni,FlagPrezzoObbl,FlagMultiPack",
						e.CodiceEAN, e.CodiceART, e.DescrizioneEAN, e.FlagEan2, e.NumeroDecimali, e.NumeroMoltiplicazioni, e.FlagPrezzoObbligatorio, d.acFlag[14]);
				Exec("DELETE FROM LinkArticoliLegacyPromo WHERE CodiceArticolo = @p0", d.CodiceArticolo);
				// Zero codes are skipped and RigaPlu reads links back in insertion order, so {0,
				// 5, 0, 7} returns as {5, 7, 0, ...}.
				foreach (short o in d.asOfferteNum.Where(x => x != 0))
					Exec("INSERT INTO LinkArticoliLegacyPromo (CodiceArticolo, CodiceOfferta) VALUES (@p0, @p1)", d.CodiceArticolo, o);
				Exec("DELETE FROM LinkCollection_Articoli WHERE CodiceArticolo = @p0", d.CodiceArticolo);
				// Collection code and point cost go in as a pair from the same index; a zero code
				// skips its pair, and reading back packs the pairs to the front.
				for (int i = 0; i < d.ausPromozione.Length; i++)
					if (d.ausPromozione[i] != 0)
						Exec("INSERT INTO LinkCollection_Articoli (CodiceCollection, CodiceArticolo, Bollini) VALUES (@p0, @p1, @p2)", d.ausPromozione[i], d.CodiceArticolo, d.aulCostoBollini[i]);
				return DLL_OK_DB;
			});
		}

		plu RigaPlu(SqliteDataReader r)
		{
			// Columns are looked up by name, so the schema's names must match these strings
			// exactly.
			plu d = Nuovo<plu>();
			d.CodiceArticolo = V<string>(r["Codice"]);
			d.DescrizioneArticolo = V<string>(r["Descrizione"]);
			d.CodiceReparto = V<string>(r["CodiceReparto"]);
			d.Tipo = V<string>(r["Tipo"]);
			d.CodiceVuoto = V<string>(r["CodiceVuoto"]);
			d.fcStato = V<byte>(r["Stato"]);
			for (int i = 0; i < FlagPlu.Length; i++) d.acFlag[i] = V<byte>(r[FlagPlu[i]]);
			for (int i = 0; i < 10; i++) d.adPezziPaniere[i] = V<double>(r["PezziPaniere" + (i + 1)]);
			d.vIva.adIva[0] = V<double>(r["AliquotaIva"]);
			d.adHaloLalo[0] = V<double>(r["ValoreMassimo"]);
			d.adHaloLalo[1] = V<double>(r["ValoreMinimo"]);
			d.vsNumMolt = V<short>(r["NumeroMoltiplicazioni"]);
			d.vsMaxMolt = V<short>(r["MaxMoltiplicazioni"]);
			Lista(r["NumOfferte"], d.asNumOfferte);
			Lista(r["OfferteAmt"], d.asOfferteAmt);
			d.vulAccontoBollini = V<uint>(r["RegaloBollini"]);
			// Only numbers 1 to 6 are read, which keeps the index into adPrezziAlt between 0 and
			// 4.
			using (var p = Cmd("SELECT NumeroPrezzo, Valore FROM PrezziDiVendita WHERE CodiceArticolo = @p0 AND NumeroPrezzo BETWEEN 1 AND 6", d.CodiceArticolo).ExecuteReader())
				while (p.Read())
				{
					if (p.GetInt32(0) == 1) d.vdPrezzo = V<double>(p[1]);
					else d.adPrezziAlt[p.GetInt32(0) - 2] = V<double>(p[1]);
				}
			int n = 0;
			// The n < Length guard stops at the ten slots even when more links exist.
			using (var o = Cmd("SELECT CodiceOfferta FROM LinkArticoliLegacyPromo WHERE CodiceArticolo = @p0 ORDER BY IDLinkArticoliLegacyPromo", d.CodiceArticolo).ExecuteReader())
				while (o.Read() && n < d.asOfferteNum.Length) d.asOfferteNum[n++] = V<short>(o[0]);
			n = 0;
			using (var c = Cmd("SELECT CodiceCollection, Bollini FROM LinkCollection_Articoli WHERE CodiceArticolo = @p0 ORDER BY idLegame", d.CodiceArticolo).ExecuteReader())
				while (c.Read() && n < d.ausPromozione.Length)
				{
					d.ausPromozione[n] = V<ushort>(c[0]);
					d.aulCostoBollini[n++] = V<uint>(c[1]);
				}
			return d;
		}

		public int ReadPlu(TipoRicerca t, string codice, ref plu d, ref string errore) { return Leggi("Articoli", "Codice", codice, ref d, RigaPlu); }
		public int ScanPlu(ref plu d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Articoli", "Codice", ref d, circolare, dir, ref errore, RigaPlu); }

		public int DeletePlu(plu d, ref string errore)
		{
			// Child rows go first and everything commits together; when the article row itself is
			// absent the result is KEYNOTFOUND_DB, yet the child deletions still commit.
			return InTx(() =>
			{
				foreach (string t in new[] { "PrezziDiVendita", "CodiceEAN", "LinkArticoliLegacyPromo", "LinkCollection_Articoli" })
					Exec("DELETE FROM " + t + " WHERE CodiceArticolo = @p0", d.CodiceArticolo);
				return Elimina("Articoli", "Codice", d.CodiceArticolo);
			});
		}
		#endregion

		#region Reparti
		reparto RigaReparto(SqliteDataReader r)
		{
			reparto d = Nuovo<reparto>();
			d.CodiceReparto = V<string>(r["Codice"]);
			d.Descrizione = V<string>(r["Descrizione"]);
			d.CodiceGruppo = V<string>(r["CodiceGruppo"]);
			d.vsOffNum = V<short>(r["OffNumero"]);
			d.vsOffAmt = V<short>(r["OffAmmontare"]);
			return d;
		}
		public int WriteReparto(reparto d, ref string errore)
		{
			// A single upsert, outside any transaction.
			return Upsert("Reparti", "Codice,Descrizione,CodiceGruppo,OffNumero,OffAmmontare", d.CodiceReparto, d.Descrizione, d.CodiceGruppo, d.vsOffNum, d.vsOffAmt);
		}
		public int ReadReparto(TipoRicerca t, string codice, ref reparto d, ref string errore) { return Leggi("Reparti", "Codice", codice, ref d, RigaReparto); }
		public int ScanReparto(ref reparto d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Reparti", "Codice", ref d, circolare, dir, ref errore, RigaReparto); }
		public int DeleteReparto(reparto d, ref string errore) { return Elimina("Reparti", "Codice", d.CodiceReparto); }
		#endregion

		#region Offerte (LegacyPromo)
		public int WriteOfferta(offerta d, int creaOffModif, ref string errore)
		{
			// GiorniAllaSettimana: one '0'/'1' per bit of vBitCampiGiorni, Sunday first, the 8th the coupon bit
			string giorni = new string(Enumerable.Range(0, 8).Select(i => (d.vBitCampiGiorni >> i & 1) == 1 ? '1' : '0').ToArray());
			var v = new List<object> { d.vsCodOff, d.Descrizione, d.vdLalo, d.vdHalo, d.vdSogliaSubtTransaz, d.vdSogliaAttivaz, Tm(d.vTmShortDataInizio), Tm(d.vTmShortDataFine),
				giorni, d.fcStato, d.vsCaso, d.vsCodiceEffetto, d.fsVolte, d.vsLivelloOfferta, d.vsScattoRitardato, d.fcCumulo, d.CodPluBollCoup };
			// Amount thresholds, then number thresholds, then effect values, matching
			// SogliaPluAmt1-4, SogliaPluNum1-4 and ValoreEffetto1-4 in the column list.
			v.AddRange(d.adSogliaPluAmt.Concat(d.adSogliaPluNum).Concat(d.adValoreEffetto).Cast<object>());
			return Upsert("LegacyPromo", "CodiceOfferta,Descrizione,ValoreMinimo,ValoreMassimo,SogliaSubTrans,SogliaAttivazione,DataInizio,DataFine,"
				+ "GiorniAllaSettimana,Attivo,Casualita,CodiceEffetto,NumeroVolte,LivelloOfferta,ScattoRitardato,Cumulo,PluBollCoup,SogliaPluAmt1,SogliaPluAmt2,"
				+ "SogliaPluAmt3,SogliaPluAmt4,SogliaPluNum1,SogliaPluNum2,SogliaPluNum3,SogliaPluNum4,ValoreEffetto1,ValoreEffetto2,ValoreEffetto3,ValoreEffetto4", v.ToArray());
		}

		offerta RigaOfferta(SqliteDataReader r)
		{
			offerta d = Nuovo<offerta>();
			d.vsCodOff = V<short>(r["CodiceOfferta"]);
			d.Descrizione = V<string>(r["Descrizione"]);
			d.CodPluBollCoup = V<string>(r["PluBollCoup"]);
			d.vdLalo = V<double>(r["ValoreMinimo"]);
			d.vdHalo = V<double>(r["ValoreMassimo"]);
			d.vdSogliaSubtTransaz = V<double>(r["SogliaSubTrans"]);
			d.vdSogliaAttivaz = V<double>(r["SogliaAttivazione"]);
			d.vTmShortDataInizio = Tm(r["DataInizio"]);
			d.vTmShortDataFine = Tm(r["DataFine"]);
			string giorni = V<string>(r["GiorniAllaSettimana"]);
			// The reverse of WriteOfferta: "10100000" sets bits 0 and 2, giving 5; characters
			// after the eighth are ignored.
			for (int i = 0; i < giorni.Length && i < 8; i++)
				if (giorni[i] == '1') d.vBitCampiGiorni |= (short)(1 << i);
			d.fcStato = V<byte>(r["Attivo"]);
			d.vsCaso = V<short>(r["Casualita"]);
			d.vsCodiceEffetto = V<short>(r["CodiceEffetto"]);
			d.fsVolte = V<short>(r["NumeroVolte"]);
			d.vsLivelloOfferta = V<short>(r["LivelloOfferta"]);
			d.vsScattoRitardato = V<short>(r["ScattoRitardato"]);
			d.fcCumulo = V<byte>(r["Cumulo"]);
			for (int i = 0; i < 4; i++)
			{
				d.adSogliaPluAmt[i] = V<double>(r["SogliaPluAmt" + (i + 1)]);
				d.adSogliaPluNum[i] = V<double>(r["SogliaPluNum" + (i + 1)]);
				d.adValoreEffetto[i] = V<double>(r["ValoreEffetto" + (i + 1)]);
			}
			return d;
		}
		public int ReadOfferta(TipoRicerca t, string codice, ref offerta d, ref string errore) { return Leggi("LegacyPromo", "CodiceOfferta", codice, ref d, RigaOfferta); }
		public int ScanOfferta(ref offerta d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("LegacyPromo", "CodiceOfferta", ref d, circolare, dir, ref errore, RigaOfferta); }
		public int DeleteOfferta(offerta d, ref string errore)
		{
			return Elimina("LegacyPromo", "CodiceOfferta", d.vsCodOff);
		}
		#endregion

		#region Clienti (Clienti, TessereFidelity, ClusterFidelity, LinkClientiCluster)
		public int WriteLivelloCliIfNotExist(ClusterFid c, ref string errore)
		{
			// An existing cluster keeps its description.
			Exec("INSERT OR IGNORE INTO ClusterFidelity (ClusterFidelity, Descrizione) VALUES (@p0, @p1)", c.CodiceCluster, c.Descrizione);
			return DLL_OK_DB;
		}

		public int WriteCliente(cliente d, List<TESSERAFid> tessere, ref string errore)
		{
			return InTx(() =>
			{
				// The name column is written empty; the whole name goes in CognomeRagSoc.
				Upsert("Clienti", "Codice,CognomeRagSoc,Nome,Indirizzo,NumeroCivico,CAP,Localita,Provincia,PartitaIVA,CodiceFiscale,Attivo,NumContoCorrente,NegozioPerRitiro,Alias",
					d.Codice, d.RagSoc, "", d.Indirizzo, d.NumeroCivico, d.Cap, d.Localita, d.Provincia, d.PartitaIva, d.CodiceFiscale, d.vcStatoCliente, d.NumContoCorrente, d.NegozioPerRitiro, d.Alias);
				// Cards are upserted one by one; cards of this customer not in the list stay in
				// the table.
				foreach (var t in tessere)
					Upsert("TessereFidelity", "CodiiceTessera,CodiceCliente,DataScadenza,CognomeRagSoc,Nome,Attivo", t.CodiceTessera, t.CodiceCliente, Data(t.DataScadenza), t.CognomeRagSoc, t.Nome, t.vcStatoTessera);
				// Cluster links are replaced whole, zero codes skipped.
				Exec("DELETE FROM LinkClientiCluster WHERE CodiceCliente = @p0", d.Codice);
				foreach (short c in d.asTipoCliente.Where(x => x != 0))
					Exec("INSERT INTO LinkClientiCluster (CodiceCliente, ClusterFidelity) VALUES (@p0, @p1)", d.Codice, c);
				return DLL_OK_DB;
			});
		}

		cliente RigaCliente(SqliteDataReader r)
		{
			cliente d = Nuovo<cliente>();
			d.Codice = V<string>(r["Codice"]);
			d.RagSoc = V<string>(r["CognomeRagSoc"]);
			d.Indirizzo = V<string>(r["Indirizzo"]);
			d.NumeroCivico = V<string>(r["NumeroCivico"]);
			d.Cap = V<string>(r["CAP"]);
			d.Localita = V<string>(r["Localita"]);
			d.Provincia = V<string>(r["Provincia"]);
			d.PartitaIva = V<string>(r["PartitaIVA"]);
			d.CodiceFiscale = V<string>(r["CodiceFiscale"]);
			d.Alias = V<string>(r["Alias"]);
			d.NumContoCorrente = V<string>(r["NumContoCorrente"]);
			d.NegozioPerRitiro = V<string>(r["NegozioPerRitiro"]);
			d.vcStatoCliente = V<byte>(r["Attivo"]);
			// the expiry is the customer's card's
			d.DataScadenza = Data(Cmd("SELECT DataScadenza FROM TessereFidelity WHERE CodiceCliente = @p0 ORDER BY CodiiceTessera LIMIT 1", d.Codice).ExecuteScalar());
			int n = 0;
			using (var c = Cmd("SELECT ClusterFidelity FROM LinkClientiCluster WHERE CodiceCliente = @p0 ORDER BY IDLinkClientiCluster", d.Codice).ExecuteReader())
				while (c.Read() && n < d.asTipoCliente.Length) d.asTipoCliente[n++] = V<short>(c[0]);
			return d;
		}
		public int ReadCliente(TipoRicerca t, string codice, ref cliente d, ref string errore) { return Leggi("Clienti", "Codice", codice, ref d, RigaCliente); }
		public int ScanCliente(ref cliente d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Clienti", "Codice", ref d, circolare, dir, ref errore, RigaCliente); }
		public int DeleteCliente(cliente d, ref string errore)
		{
			// Cards and cluster links are deleted with the customer in one transaction.
			return InTx(() =>
			{
				Exec("DELETE FROM TessereFidelity WHERE CodiceCliente = @p0", d.Codice);
				Exec("DELETE FROM LinkClientiCluster WHERE CodiceCliente = @p0", d.Codice);
				return Elimina("Clienti", "Codice", d.Codice);
			});
		}
		#endregion

		#region Promozioni (CollectionFidelity)
		public int WritePromozione(promo d, ref string errore)
		{
			// All three dates are stored as FMT_DATA text.
			return Upsert("CollectionFidelity", "CodicePromo,Descrizione,DataInizio,DataFine,DataFineRitiro", d.vsCodPromo, d.Descrizione, Data(d.DataInizio), Data(d.DataFine), Data(d.DataRitiro));
		}
		promo RigaPromo(SqliteDataReader r)
		{
			promo d = Nuovo<promo>();
			d.vsCodPromo = V<short>(r["CodicePromo"]);
			d.Descrizione = V<string>(r["Descrizione"]);
			d.DataInizio = Data(r["DataInizio"]);
			d.DataFine = Data(r["DataFine"]);
			d.DataRitiro = Data(r["DataFineRitiro"]);
			return d;
		}
		public int ReadPromozione(TipoRicerca t, string codice, ref promo d, ref string errore) { return Leggi("CollectionFidelity", "CodicePromo", codice, ref d, RigaPromo); }
		public int ScanPromozione(ref promo d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("CollectionFidelity", "CodicePromo", ref d, circolare, dir, ref errore, RigaPromo); }
		public int DeletePromozione(promo d, ref string errore) { return Elimina("CollectionFidelity", "CodicePromo", d.vsCodPromo); }
		#endregion

		#region archivi con una colonna per campo
		/// <summary>
		/// Iva has no Read method; its scan key vsNumIva is also a column, as these tables have one
		/// column per field.
		/// </summary>
		public int WriteIva(iva d, ref string errore) { return Scrivi("Iva", d); }
		public int ScanIva(ref iva d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Iva", "vsNumIva", ref d, circolare, dir, ref errore, Riga<iva>); }
		public int DeleteIva(iva d, ref string errore) { return Elimina("Iva", "vsNumIva", d.vsNumIva); }

		public int WriteTender(tender d, ref string errore) { return Scrivi("Tender", d); }
		public int ReadTender(TipoRicerca t, string codice, ref tender d, ref string errore) { return Leggi("Tender", "CodiceTender", codice, ref d, Riga<tender>); }
		public int ScanTender(ref tender d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Tender", "CodiceTender", ref d, circolare, dir, ref errore, Riga<tender>); }
		public int DeleteTender(tender d, ref string errore) { return Elimina("Tender", "CodiceTender", d.CodiceTender); }

		public int WriteModificatore(modificatore d, ref string errore) { return Scrivi("Modificatori", d); }
		public int ReadModificatore(TipoRicerca t, string codice, ref modificatore d, ref string errore) { return Leggi("Modificatori", "CodiceModificatore", codice, ref d, Riga<modificatore>); }
		public int ScanModificatore(ref modificatore d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Modificatori", "CodiceModificatore", ref d, circolare, dir, ref errore, Riga<modificatore>); }
		public int DeleteModificatore(modificatore d, ref string errore) { return Elimina("Modificatori", "CodiceModificatore", d.CodiceModificatore); }

		public int WriteOperatore(operatore d, ref string errore) { return Scrivi("Operatori", d); }
		public int ReadOperatore(TipoRicerca t, string codice, ref operatore d, ref string errore) { return Leggi("Operatori", "CodiceOperatore", codice, ref d, Riga<operatore>); }
		public int ScanOperatore(ref operatore d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Operatori", "CodiceOperatore", ref d, circolare, dir, ref errore, Riga<operatore>); }
		public int DeleteOperatore(operatore d, ref string errore) { return Elimina("Operatori", "CodiceOperatore", d.CodiceOperatore); }

		public int WriteCommesso(commesso d, ref string errore) { return Scrivi("Commessi", d); }
		public int ReadCommesso(TipoRicerca t, string codice, ref commesso d, ref string errore) { return Leggi("Commessi", "CodiceCommesso", codice, ref d, Riga<commesso>); }
		public int ScanCommesso(ref commesso d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Commessi", "CodiceCommesso", ref d, circolare, dir, ref errore, Riga<commesso>); }
		public int DeleteCommesso(commesso d, ref string errore) { return Elimina("Commessi", "CodiceCommesso", d.CodiceCommesso); }

		public int WriteCoupon(coupon d, ref string errore) { return Scrivi("Coupon", d); }
		public int ReadCoupon(TipoRicerca t, string codice, ref coupon d, ref string errore) { return Leggi("Coupon", "CodiceCoupon", codice, ref d, Riga<coupon>); }
		public int ScanCoupon(ref coupon d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Coupon", "CodiceCoupon", ref d, circolare, dir, ref errore, Riga<coupon>); }
		public int DeleteCoupon(coupon d, ref string errore) { return Elimina("Coupon", "CodiceCoupon", d.CodiceCoupon); }

		public int WriteVuoto(vuoti d, ref string errore) { return Scrivi("Vuoti", d); }
		public int ReadVuoto(TipoRicerca t, string codice, ref vuoti d, ref string errore) { return Leggi("Vuoti", "CodiceVuoto", codice, ref d, Riga<vuoti>); }
		public int ScanVuoto(ref vuoti d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Vuoti", "CodiceVuoto", ref d, circolare, dir, ref errore, Riga<vuoti>); }
		public int DeleteVuoto(vuoti d, ref string errore) { return Elimina("Vuoti", "CodiceVuoto", d.CodiceVuoto); }

		public int WriteGruppo(gruppo d, ref string errore) { return Scrivi("Gruppi", d); }
		public int ReadGruppo(TipoRicerca t, string codice, ref gruppo d, ref string errore) { return Leggi("Gruppi", "Codice", codice, ref d, Riga<gruppo>); }
		public int ScanGruppo(ref gruppo d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Gruppi", "Codice", ref d, circolare, dir, ref errore, Riga<gruppo>); }
		public int DeleteGruppo(gruppo d, ref string errore) { return Elimina("Gruppi", "Codice", d.Codice); }

		public int WriteCategoria(categoria d, ref string errore) { return Scrivi("Categorie", d); }
		public int ReadCategoria(TipoRicerca t, string codice, ref categoria d, ref string errore) { return Leggi("Categorie", "Codice", codice, ref d, Riga<categoria>); }
		public int ScanCategoria(ref categoria d, bool circolare, DirezioneScan dir, ref string errore) { return Scan("Categorie", "Codice", ref d, circolare, dir, ref errore, Riga<categoria>); }
		public int DeleteCategoria(categoria d, ref string errore) { return Elimina("Categorie", "Codice", d.Codice); }
		#endregion

		#region Punti (ListaCli.dat)
		// The balances live in ListaCli.dat, not in evoPosDb.db: 002's SysEVOSQLite writes them through DllInsertPunti
		// without OpenDbase while its own write transaction on evoPosDb.db is open (a second writer there would wait on the
		// lock), and it names listacli.dat "the fidelity file". The file holds the cli_dati records one after the other,
		// fields in declaration order: strings as BinaryWriter strings, numbers as doubles, dates as ticks, arrays length first.
		static void Bin(BinaryWriter w, object v, Type t)
		{
			// A null string is written as "", so it reads back as "" and not null.
			if (t == typeof(string)) w.Write((string)v ?? "");
			else if (t == typeof(DateTime)) w.Write(((DateTime)v).Ticks);
			else if (t.IsArray)
			{
				// A null array is written as length 0 and reads back empty, not at the length
				// Inizializza gives.
				var a = (Array)v ?? Array.CreateInstance(t.GetElementType(), 0);
				w.Write(a.Length);
				// Elements follow the same rules, so an array of structs nests their fields;
				// integer values up to 2^53 survive the trip through double exactly.
				foreach (object x in a) Bin(w, x, t.GetElementType());
			}
			else if (t.IsPrimitive) w.Write(Convert.ToDouble(v));
			else foreach (var f in Campi(t)) Bin(w, f.GetValue(v), f.FieldType);
		}

		static object Bin(BinaryReader r, Type t)
		{
			// Reads in exactly the order the writer used, so both methods and the field order of
			// the cli_dati types must change together.
			if (t == typeof(string)) return r.ReadString();
			if (t == typeof(DateTime)) return new DateTime(r.ReadInt64());
			if (t.IsArray)
			{
				// The length comes from the file, so each array takes its stored length.
				var a = Array.CreateInstance(t.GetElementType(), r.ReadInt32());
				for (int i = 0; i < a.Length; i++) a.SetValue(Bin(r, t.GetElementType()), i);
				return a;
			}
			if (t.IsPrimitive) return Convert.ChangeType(r.ReadDouble(), t);
			// Structs get a zeroed boxed instance whose fields are set through reflection and
			// which is returned boxed.
			object o = Activator.CreateInstance(t);
			foreach (var f in Campi(t)) f.SetValue(o, Bin(r, f.FieldType));
			return o;
		}

		SortedDictionary<string, cli_dati> CaricaPunti(string path)
		{
			// Ordinal comparison gives a culture-independent key order for scans and for the
			// file's record order.
			var m = new SortedDictionary<string, cli_dati>(StringComparer.Ordinal);
			// A missing file is an empty archive; the whole file is read on every call, and a
			// truncated last record makes the reader throw.
			if (File.Exists(path))
				using (var r = new BinaryReader(File.OpenRead(path)))
					while (r.BaseStream.Position < r.BaseStream.Length)
					{
						var d = (cli_dati)Bin(r, typeof(cli_dati));
						// A repeated code keeps the last record read.
						m[d.Codice] = d;
					}
			return m;
		}

		void SalvaPunti(string path, SortedDictionary<string, cli_dati> m)
		{
			// File.Create truncates, so the file is rewritten whole in key order.
			using (var w = new BinaryWriter(File.Create(path)))
				foreach (var d in m.Values) Bin(w, d, typeof(cli_dati));
		}

		public int WritePunti(cli_dati d, ref string errore)
		{
			// Load, change, save: each write rewrites the whole file.
			var m = CaricaPunti(PathFileListaCliDat);
			// A null code is stored under the key "", and the writer turns the null Codice into ""
			// as well.
			m[d.Codice ?? ""] = d;
			SalvaPunti(PathFileListaCliDat, m);
			return DLL_OK_DB;
		}

		public int ReadPunti(TipoRicerca t, string codice, ref cli_dati d, ref string errore)
		{
			// TryGetValue leaves d at default on a miss, so it is replaced with an initialised
			// record.
			if (CaricaPunti(PathFileListaCliDat).TryGetValue(codice ?? "", out d)) return DLL_OK_DB;
			d = Nuovo<cli_dati>();
			return KEYNOTFOUND_DB;
		}

		public int ScanPunti(ref cli_dati d, bool circolare, DirezioneScan dir, ref string errore)
		{
			var m = CaricaPunti(PathFileListaCliDat);
			// The shared cursor engine with in-memory neighbours: forward the first key ordinally
			// above k, back the last one below it, null when none. The file is reloaded on each
			// call, so changes between steps are seen by the next one.
			return Scan("ListaCli", (k, ind) => ind ? m.Keys.LastOrDefault(x => k == null || string.CompareOrdinal(x, k) < 0)
				: m.Keys.FirstOrDefault(x => k == null || string.CompareOrdinal(x, k) > 0), k => m[k], ref d, circolare, dir, ref errore);
		}

		public int DeletePunti(cli_dati d, ref string errore)
		{
			var m = CaricaPunti(PathFileListaCliDat);
			// Nothing is rewritten when the code is absent.
			if (!m.Remove(d.Codice ?? "")) return KEYNOTFOUND_DB;
			SalvaPunti(PathFileListaCliDat, m);
			return DLL_OK_DB;
		}

		// Customer promotion upkeep on ListaCli.dat: deleteTotal clears the sales totals; impostaPromo replaces oldPromo
		// (0: a free slot) in each customer's promotions, keeping its points only when sommaPunti is set.
		public int PromoCli(string pathDb, string pathListaCli, short impostaPromo, short tipoOper, short deleteTotal, short oldPromo, short sommaPunti, ref string errore)
		{
			// tipoOper is used only in this check.
			if (tipoOper != 0 && impostaPromo == 0)
			{
				errore = "DllPromocli: tipo promozione senza promozione";
				return DLL_ERRPROMOMISSING;
			}
			var m = CaricaPunti(pathListaCli);
			// Iterates over a copy of the keys, so the assignments to m[k] below do not touch the
			// collection being enumerated.
			foreach (string k in m.Keys.ToList())
			{
				cli_dati d = m[k];
				if (deleteTotal != 0)
					d.vPromoCli.vdVendite = d.vPromoCli.vdVenditePromo = d.vPromoCli.vdMontanteAmt = d.vPromoCli.vdMontantePerc = 0;
				// With oldPromo 0 this finds the first free slot: {7, 0, 0} with impostaPromo 9
				// becomes {7, 9, 0}, and with sommaPunti 0 aulAccumuloBollini[1] is zeroed; only
				// the first match changes.
				int i = Array.IndexOf(d.vPromoCli.ausPromozione, (ushort)oldPromo);
				if (impostaPromo != 0 && i >= 0)
				{
					d.vPromoCli.ausPromozione[i] = (ushort)impostaPromo;
					if (sommaPunti == 0) d.vPromoCli.aulAccumuloBollini[i] = 0;
				}
				// d is a copy of the struct: the arrays were changed in place, but the cleared
				// totals reach the map only through this assignment.
				m[k] = d;
			}
			// The file is rewritten even when no record changed.
			SalvaPunti(pathListaCli, m);
			return DLL_OK_DB;
		}
		#endregion
	}
}
