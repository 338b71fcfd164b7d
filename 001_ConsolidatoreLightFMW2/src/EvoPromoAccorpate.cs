/*
 * Models one promotion as a few numeric header fields plus a list of text tokens cut from a
 * '!'-separated buffer. Each derived property asks SottoInsiemeDati for the tokens that start with
 * a fixed prefix. It then returns their remainders, takes the first one, parses it as an integer,
 * or only checks that one exists. Tokens can be set at construction, replaced through Dati or
 * appended with AggiungiDati, and the properties always read the current list. GetDescrizionePromo
 * reads the title from a raw string without building an object.
 */
using System;
using System.Collections.Generic;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class EvoPromoAccorpate
	{
		#region Attributi

		protected string _Codice;
		protected short _Tipo;
		protected short _Priorita;
		protected double _Effetto;
		protected double _Valore;
		protected double _ValoreNettoSpesa;

		/// <summary>
		/// Tokens in buffer order; prefixes match case-sensitively, so "T_" feeds Descrizione while
		/// "t_" feeds TessereCollegate, and "C_" and "c_" select different tokens.
		/// </summary>
		protected List<string> _Dati;

		protected const string INCIPIT_ARTICOLO = "a_";
		protected const string INCIPIT_CLUSTER = "c_";
		protected const string INCIPIT_TESSERA = "t_";
		protected const string INCIPIT_TITOLO = "T_";
		/// <summary>
		/// These markers have no underscore: their properties only test whether some token starts
		/// with them, and anything after the marker is ignored.
		/// </summary>
		protected const string ESCLUDI_REP_SCONTATI = "ERS";
		protected const string ESCLUDI_PLU_SCONTATI = "EPS";
		protected const string INCIPIT_ORDINE = "o_";
		protected const string PROMO_CONTINGENTATA = "CON";
		protected const string INCIPIT_SCATTI = "V_";
		protected const string NUMERO_ATTIVATORE = "an_";
		private const string SOLO_PLU_SCONTABILI_SUBTOTALE = "SBT";
		protected const string INCIPIT_COLLECTIONFIDPOLVERIZZAZIONE = "cpv_";
		protected const string INCIPIT_VALOREPOLVERIZZAZIONE = "vpv_";
		protected const string INCIPIT_COLLECTIONFID = "C_";

		public const string CODICE_EVOPROMO_FITTIZIA_ARROTONDAMENTO_VENDITA_COME_SCONTO = "1234567890";

		#endregion Attributi;

		#region Costruttori

		public EvoPromoAccorpate()
		{
			_Codice = string.Empty;
			_Tipo = 0;
			_Priorita = 0;
			_Effetto = 0.0;
			_Valore = 0.0;
			_ValoreNettoSpesa = 0.0;
			_Dati = new List<string>();
		}

		/// <summary>
		/// Nulls in the fixed-size char arrays become spaces before trimming. Example: a buffer
		/// "a_800!T_Sconto!ERS" gives three tokens, so CodiciEanCollegati is ["800"], Descrizione
		/// is "Sconto" and EscludiRepartiScontati is true. RemoveEmptyEntries drops the empty
		/// pieces left by "!!" or by a leading or trailing '!'.
		/// </summary>
		public EvoPromoAccorpate(EVOPROMO_SCT dati)
		{
			_Codice = new string(dati.acCodice).Replace('\0', ' ').Trim();
			_Tipo = dati.Tipo;
			_Priorita = dati.Priorita;
			_Effetto = dati.Effetto;
			_Valore = dati.Valore;
			_ValoreNettoSpesa = dati.ValoreNettoSpesa;
			_Dati = new List<string>(new string(dati.BufferDati).Replace('\0', ' ').Trim().Split(new char[] { '!' }, StringSplitOptions.RemoveEmptyEntries));
		}

		#endregion Costruttori

		#region Propereties

		public string Codice
		{
			get { return _Codice; }
			set { _Codice = value; }
		}

		public short Tipo
		{
			get { return _Tipo; }
			set { _Tipo = value; }
		}

		public short Priorita
		{
			get { return _Priorita; }
			set { _Priorita = value; }
		}

		public double Effetto
		{
			get { return _Effetto; }
			set { _Effetto = value; }
		}

		public double Valore
		{
			get { return _Valore; }
			set { _Valore = value; }
		}

		public double ValoreNettoSpesa
		{
			get { return _ValoreNettoSpesa; }
			set { _ValoreNettoSpesa = value; }
		}

		/// <summary>
		/// The getter returns a new array, so editing it leaves the list unchanged; the setter
		/// clears first, and a null value leaves the list empty.
		/// </summary>
		public string[] Dati
		{
			get { return _Dati.ToArray(); }
			set
			{
				_Dati.Clear();
				if (value != null)
				{
					_Dati.AddRange(value);
				}
			}
		}

		public string[] CodiciEanCollegati
		{
			get { return SottoInsiemeDati(INCIPIT_ARTICOLO); }
		}

		public string[] ClusterFidelityCollegati
		{
			get { return SottoInsiemeDati(INCIPIT_CLUSTER); }
		}

		public string[] TessereCollegate
		{
			get { return SottoInsiemeDati(INCIPIT_TESSERA); }
		}

		/// <summary>
		/// True when at least one "c_" or "t_" token exists; each check rescans the whole list.
		/// </summary>
		public bool PromoFidelity
		{
			get
			{
				bool FidelityDefinita = false;
				if (ClusterFidelityCollegati.Length != 0)
				{
					FidelityDefinita = true;
				}
				if (TessereCollegate.Length != 0)
				{
					FidelityDefinita = true;
				}
				return FidelityDefinita;
			}
		}

		/// <summary>
		/// Only the first "T_" token counts; if there is none, the result is an empty string.
		/// </summary>
		public string Descrizione
		{
			get
			{
				string Titolo = string.Empty;
				List<string> Temp = new List<string>(SottoInsiemeDati(INCIPIT_TITOLO));
				if (Temp.Count > 0)
				{
					Titolo = Temp[0];
				}
				return Titolo;
			}
		}

		public bool EscludiPluScontati
		{
			get
			{
				bool EscludiPluScontati = false;
				List<string> Temp = new List<string>(SottoInsiemeDati(ESCLUDI_PLU_SCONTATI));
				if (Temp.Count > 0)
				{
					EscludiPluScontati = true;
				}
				return EscludiPluScontati;
			}
		}

		public bool EscludiRepartiScontati
		{
			get
			{
				bool EscludiRepartiScontati = false;
				List<string> Temp = new List<string>(SottoInsiemeDati(ESCLUDI_REP_SCONTATI));
				if (Temp.Count > 0)
				{
					EscludiRepartiScontati = true;
				}
				return EscludiRepartiScontati;
			}
		}

		public string EscludiArticoliConDescrizione
		{
			get
			{
				string _EscludiArticoliConDescrizione = string.Empty;
				List<string> Temp = new List<string>(SottoInsiemeDati(INCIPIT_ORDINE));
				if (Temp.Count > 0)
				{
					_EscludiArticoliConDescrizione = Temp[0];
				}
				return _EscludiArticoliConDescrizione;
			}
		}

		public bool Contingentata
		{
			get
			{
				bool Contingentata = false;
				List<string> Temp = new List<string>(SottoInsiemeDati(PROMO_CONTINGENTATA));
				if (Temp.Count > 0)
				{
					Contingentata = true;
				}
				return Contingentata;
			}
		}

		/// <summary>
		/// Returns 0 with no "V_" token. A remainder that is not an integer, including the empty
		/// one from a bare "V_", makes Convert.ToInt32 throw, since there is no catch here. The
		/// same holds for the other integer properties below.
		/// </summary>
		public int NumeroScatti
		{
			get
			{
				int NumeroScatti = 0;
				List<string> Temp = new List<string>(SottoInsiemeDati(INCIPIT_SCATTI));
				if (Temp.Count > 0)
				{
					NumeroScatti = Convert.ToInt32(Temp[0]);
				}
				return NumeroScatti;
			}
		}

		public int OrdinalePluAttivatore
		{
			get
			{
				int OrdinalePluAttivatore = 0;
				List<string> Temp = new List<string>(SottoInsiemeDati(NUMERO_ATTIVATORE));
				if (Temp.Count > 0)
				{
					OrdinalePluAttivatore = Convert.ToInt32(Temp[0]);
				}
				return OrdinalePluAttivatore;
			}
		}

		public bool AgisciSoloSuScontabiliSubTot
		{
			get
			{
				bool AgisciSoloSuScontabiliSubTot = false;
				List<string> Temp = new List<string>(SottoInsiemeDati(SOLO_PLU_SCONTABILI_SUBTOTALE));
				if (Temp.Count > 0)
				{
					AgisciSoloSuScontabiliSubTot = true;
				}
				return AgisciSoloSuScontabiliSubTot;
			}
		}

		/// <summary>
		/// "cpv_" and "vpv_" never match "c_" or "V_", because their second characters differ and
		/// case matters.
		/// </summary>
		public int CollectionPolverizzazione
		{
			get
			{
				int CollectionPolverizzazione = 0;
				List<string> Temp = new List<string>(SottoInsiemeDati(INCIPIT_COLLECTIONFIDPOLVERIZZAZIONE));
				if (Temp.Count > 0)
				{
					CollectionPolverizzazione = Convert.ToInt32(Temp[0]);
				}
				return CollectionPolverizzazione;
			}
		}

		public int PuntiPolverizzati
		{
			get
			{
				int PuntiPolverizzati = 0;
				List<string> Temp = new List<string>(SottoInsiemeDati(INCIPIT_VALOREPOLVERIZZAZIONE));
				if (Temp.Count > 0)
				{
					PuntiPolverizzati = Convert.ToInt32(Temp[0]);
				}
				return PuntiPolverizzati;
			}
		}

		public int CollectionFidelityCollegata
		{
			get
			{
				int CollectionFidelityCollegata = 0;
				List<string> Temp = new List<string>(SottoInsiemeDati(INCIPIT_COLLECTIONFID));
				if (Temp.Count > 0)
				{
					CollectionFidelityCollegata = Convert.ToInt32(Temp[0]);
				}
				return CollectionFidelityCollegata;
			}
		}

		#endregion Properties

		#region Funzioni

		/// <summary>
		/// Returns, in list order, the text after the prefix for each matching token; prefix "a_"
		/// on ["a_1","T_x","a_2"] gives ["1","2"]. Any exception in the loop is swallowed, and
		/// whatever was collected so far is returned.
		/// </summary>
		protected string[] SottoInsiemeDati(string Incipit)
		{
			List<string> Risultato = new List<string>();
			try
			{
				foreach (string Dato in _Dati)
				{
					if (Dato.StartsWith(Incipit))
					{
						Risultato.Add(Dato.Substring(Incipit.Length));
					}
				}
			}
			catch
			{
			}
			return Risultato.ToArray();
		}

		/// <summary>
		/// Appends after the existing tokens, so duplicates are kept. Returns 0, or -1 when
		/// splitting fails (for example on null); in that case nothing is appended, because Split
		/// runs before AddRange.
		/// </summary>
		public int AggiungiDati(string Dati)
		{
			int Risultato = 0;
			try
			{
				_Dati.AddRange(Dati.Split(new char[] { '!' }, StringSplitOptions.RemoveEmptyEntries));
			}
			catch
			{
				Risultato = -1;
			}
			return Risultato;
		}

		/// <summary>
		/// Like the string overload, but it first turns the buffer into a string with nulls
		/// replaced by spaces and the result trimmed, as the EVOPROMO_SCT constructor does.
		/// </summary>
		public int AggiungiDati(char[] Dati)
		{
			int Risultato = 0;
			try
			{
				_Dati.AddRange(new string(Dati).Replace('\0', ' ').Trim().Split(new char[] { '!' }, StringSplitOptions.RemoveEmptyEntries));
			}
			catch
			{
				Risultato = -1;
			}
			return Risultato;
		}

		/// <summary>
		/// Returns the text after the first "T_" piece of a raw string, or an empty string. Unlike
		/// the constructor, it neither trims nor replaces nulls. Split runs outside the try, so an
		/// exception there reaches the caller.
		/// </summary>
		public static string GetDescrizionePromo(string Dati)
		{
			string Risultato = string.Empty;
			List<string> TmpElencoSelezionati = new List<string>(Dati.Split(new char[] { '!' }));
			try
			{
				foreach (string RigaSelezionato in TmpElencoSelezionati)
				{
					if (RigaSelezionato.StartsWith(INCIPIT_TITOLO))
					{
						Risultato = RigaSelezionato.Substring(INCIPIT_TITOLO.Length);
						break;
					}
				}
			}
			catch
			{
			}
			return Risultato;
		}

		#endregion Funzioni
	}
}
