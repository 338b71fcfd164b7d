/*
 * Plain records passed between MiveZaDB.API and dbInterface. dbInterface creates the structs that
 * have Inizializza through a reflection helper; callers build the classes EANPlu, ClusterFid and
 * TESSERAFid and pass them in lists. Field names and declaration order carry meaning outside this
 * file: for archives stored with one column per field, each field name is a column name, and the
 * cli_dati family is written to ListaCli.dat field by field in declaration order. Renaming, adding
 * or reordering fields therefore changes the stored layout. Fields that Inizializza does not touch
 * keep their zero defaults.
 */
using System;
using System.IO;

// Record structures of the SysEvo till database, as MiveZaDB.API fills and reads them.
// Inizializza gives every string "" and every array its full length.
namespace SysEvoCoreLib.dbInterface.StruttureDati
{
	public static class CommonElement
	{
		// Appends a line to the log; it never throws, since callers use it inside their catch blocks.
		public static void ScriviLog(string path, string testo)
		{
			try { File.AppendAllText(path, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss ") + testo + Environment.NewLine); }
			catch { }
		}
	}

	// C struct tm: year - 1900, month 0-11
	public struct tm_db_short
	{
		/// <summary>
		/// dbInterface stores only the date and time parts; weekday and day of year are recomputed
		/// on read, and tm_db_isdst is not filled there.
		/// </summary>
		public short tm_db_sec, tm_db_min, tm_db_hour, tm_db_mday, tm_db_mon, tm_db_year, tm_db_wday, tm_db_yday, tm_db_isdst;
	}

	public struct iva
	{
		public string DescrizioneIva;
		/// <summary>
		/// The PLU and modifier paths keep only adIva[0]; the Iva archive itself stores the whole
		/// array as a ';' list.
		/// </summary>
		public double[] adIva;
		/// <summary>
		/// Key of the Iva archive.
		/// </summary>
		public short vsNumIva;
		public void Inizializza() { DescrizioneIva = ""; adIva = new double[1]; vsNumIva = 0; }
	}

	public struct plu
	{
		public string CodiceArticolo, DescrizioneArticolo, CodiceReparto, Tipo, CodiceVuoto;
		public byte fcStato;
		/// <summary>
		/// Fifteen entries, entry i matching the i-th name in dbInterface.FlagPlu; entry 14 is also
		/// copied into every EAN row.
		/// </summary>
		public byte[] acFlag;
		public double vdPrezzo;
		/// <summary>
		/// adPrezziAlt holds prices 2 to 6 of PrezziDiVendita, adHaloLalo[0] the maximum and [1]
		/// the minimum value, and adPezziPaniere the columns PezziPaniere1 to 10.
		/// </summary>
		public double[] adPrezziAlt, adHaloLalo, adPezziPaniere;
		public iva vIva;
		public short vsNumMolt, vsMaxMolt;
		/// <summary>
		/// Non-zero codes of asOfferteNum become link rows and come back packed to the front in
		/// link order; asNumOfferte and asOfferteAmt are stored as ';' lists.
		/// </summary>
		public short[] asNumOfferte, asOfferteNum, asOfferteAmt;
		/// <summary>
		/// Paired by index with aulCostoBollini: a collection code and its points cost.
		/// </summary>
		public ushort[] ausPromozione;
		public uint[] aulCostoBollini;
		public uint vulAccontoBollini;
		public void Inizializza()
		{
			CodiceArticolo = DescrizioneArticolo = CodiceReparto = Tipo = CodiceVuoto = "";
			acFlag = new byte[15]; adPrezziAlt = new double[5]; adHaloLalo = new double[2]; adPezziPaniere = new double[10];
			// Called on the field itself, so the nested iva is initialised in place and not on a
			// copy.
			vIva.Inizializza();
			asNumOfferte = new short[2]; asOfferteNum = new short[10]; asOfferteAmt = new short[10];
			ausPromozione = new ushort[3]; aulCostoBollini = new uint[3];
		}
	}

	/// <summary>
	/// No Inizializza: string fields left null are bound as "" by dbInterface.
	/// </summary>
	public class EANPlu
	{
		public string CodiceART, CodiceEAN, DescrizioneEAN;
		public byte FlagPrezzoObbligatorio, FlagEan2;
		public short NumeroDecimali, NumeroMoltiplicazioni;
	}

	public struct reparto
	{
		public string CodiceReparto, Descrizione, CodiceGruppo;
		public short vsOffNum, vsOffAmt;
		public void Inizializza() { CodiceReparto = Descrizione = CodiceGruppo = ""; }
	}

	public struct offerta
	{
		public string Descrizione, CodPluBollCoup;
		public double vdLalo, vdHalo, vdSogliaSubtTransaz, vdSogliaAttivaz;
		/// <summary>
		/// Four entries each, saved to the columns numbered 1 to 4.
		/// </summary>
		public double[] adSogliaPluNum, adSogliaPluAmt, adValoreEffetto;
		public short vsCodOff;
		public tm_db_short vTmShortDataInizio, vTmShortDataFine;
		/// <summary>
		/// Only the low 8 bits of vBitCampiGiorni are stored, as a string of '0' and '1'.
		/// </summary>
		public short vBitCampiGiorni, vsCaso, vsCodiceEffetto, fsVolte, vsLivelloOfferta, vsScattoRitardato;
		public byte fcStato, fcCumulo;
		public void Inizializza()
		{
			Descrizione = CodPluBollCoup = "";
			adSogliaPluNum = new double[4]; adSogliaPluAmt = new double[4]; adValoreEffetto = new double[4];
		}
	}

	public struct cliente
	{
		public string Codice, RagSoc, Indirizzo, NumeroCivico, Cap, Localita, Provincia, PartitaIva, CodiceFiscale, Alias, NumContoCorrente, NegozioPerRitiro;
		/// <summary>
		/// Up to ten cluster codes; zeros are not stored.
		/// </summary>
		public short[] asTipoCliente;
		public DateTime DataScadenza;
		public byte vcStatoCliente;
		public void Inizializza()
		{
			Codice = RagSoc = Indirizzo = NumeroCivico = Cap = Localita = Provincia = PartitaIva = CodiceFiscale = Alias = NumContoCorrente = NegozioPerRitiro = "";
			asTipoCliente = new short[10];
		}
	}

	public class ClusterFid
	{
		public short CodiceCluster;
		public string Descrizione;
	}

	public class TESSERAFid
	{
		public string CodiceCliente, CognomeRagSoc, Nome, CodiceTessera;
		public DateTime DataScadenza;
		public byte vcStatoTessera;
	}

	public struct tender
	{
		public string CodiceTender, DescrizioneTender, FormatoDisplay;
		public double vdConv, vdPreset, vdResto, vdTenderLalo, vdHalo;
		public short vsClasse;
		public byte fcValidita;
		/// <summary>
		/// Stored as one ';' list column, since tender records go through the one-column-per-field
		/// path.
		/// </summary>
		public byte[] acFlag;
		public tm_db_short vTmShortDataInizio, vTmShortDataFine;
		public short vBitCampiGiorni;
		public void Inizializza() { CodiceTender = DescrizioneTender = FormatoDisplay = ""; acFlag = new byte[12]; }
	}

	public struct modificatore
	{
		// DescrizioneTender holds the modifier's description
		public string CodiceModificatore, DescrizioneTender;
		public double[] vdHLMod;
		public double vdPreset, vdPresetPerc;
		/// <summary>
		/// Only its first rate reaches the column named vIva.
		/// </summary>
		public iva vIva;
		public short vsTipo;
		public byte vcStatoMod, vcVolte, vcSuper, vcScontab, vcSelet, vcVidimaMod, vcRecur, vcAzzer;
		public tm_db_short vTmShortDataInizio, vTmShortDataFine;
		public short vBitCampiGiorni;
		public void Inizializza() { CodiceModificatore = DescrizioneTender = ""; vdHLMod = new double[2]; vIva.Inizializza(); }
	}

	public struct operatore
	{
		public string CodiceOperatore, DescrizioneOperatore, PwdOperatore;
		/// <summary>
		/// Each two-element array is stored as one ';' list column.
		/// </summary>
		public double[] vdPrelievi, vdVersam, vdResiFisc;
		public short vsNumCass, vsAbiTender;
		public byte vcStato, vcAttiv, vcOraData, vcSusRec, vcChangeTender, vcDirVendita, vcDirModNeg, vcDirModPos, vcDirTender, vcDirFido, vcDeduzione, vcDirOpzioni,
			vcAccDBase, vcOpenCass, vcSupLim, vcModImpara, vcAnnPlu, vcCorrPlu, vcAnnTran, vcDedAmm, vcStampa, vcConf, vcPMode, vcIndiceTender;
		public void Inizializza()
		{
			CodiceOperatore = DescrizioneOperatore = PwdOperatore = "";
			vdPrelievi = new double[2]; vdVersam = new double[2]; vdResiFisc = new double[2];
		}
	}

	public struct commesso
	{
		public string CodiceCommesso, DescrizioneCommesso;
		public byte fcTipoAttivaz;
		public void Inizializza() { CodiceCommesso = DescrizioneCommesso = ""; }
	}

	public struct coupon
	{
		public string CodiceCoupon, DescrizioneCoupon, CodicePlu;
		public double vdPreset, vdIva;
		public DateTime DataScadenza;
		public void Inizializza() { CodiceCoupon = DescrizioneCoupon = CodicePlu = ""; }
	}

	public struct vuoti
	{
		public string CodiceVuoto, DescrizioneVuoto;
		public double vdPreset;
		public void Inizializza() { CodiceVuoto = DescrizioneVuoto = ""; }
	}

	// Fidelity balances of one customer (a record of ListaCli.dat)
	public struct cli_dati
	{
		/// <summary>
		/// Key of the record in ListaCli.dat, where records are kept in ordinal order of this code.
		/// </summary>
		public string Codice;
		public cli_promo vPromoCli;
		/// <summary>
		/// On disk each array carries its own length, so a record read back has the lengths it was
		/// written with, not necessarily those set here.
		/// </summary>
		public cli_offerta[] vOfferteCli;
		public cli_preno[] vPrenoCli;
		public double[] adForPayment;
		public void Inizializza()
		{
			Codice = "";
			// cli_promo has no Inizializza of its own, so its two arrays are created here; its
			// other fields stay zero.
			vPromoCli.ausPromozione = new ushort[3]; vPromoCli.aulAccumuloBollini = new uint[3];
			vOfferteCli = new cli_offerta[30];
			vPrenoCli = new cli_preno[3];
			// Each booking slot gets its string and ten-byte array; the thirty offer slots need
			// nothing, holding only numbers.
			for (int i = 0; i < vPrenoCli.Length; i++) { vPrenoCli[i].CodiceArticolo = ""; vPrenoCli[i].acData = new byte[10]; }
			adForPayment = new double[4];
		}
	}

	public struct cli_promo
	{
		public DateTime DataVendita;
		public short vsNumeroSct;
		public double vdMontantePerc, vdMontanteAmt, vdVendite, vdVenditePromo;
		public ushort[] ausPromozione;
		public uint[] aulAccumuloBollini;
		public uint vulPuntaMsg;
	}

	public struct cli_offerta
	{
		public short vsCodOff;
		public double vdRimanenza;
	}

	public struct cli_preno
	{
		public string CodiceArticolo;
		public byte[] acData;
		public byte vcModificato;
		public int vlQty;
	}

	public struct promo
	{
		public short vsCodPromo;
		public string Descrizione;
		public DateTime DataInizio, DataFine, DataRitiro;
		public void Inizializza() { Descrizione = ""; }
	}

	public struct gruppo
	{
		public string Codice, Descrizione, Categoria;
		public void Inizializza() { Codice = Descrizione = Categoria = ""; }
	}

	public struct categoria
	{
		public string Codice, Descrizione;
		public void Inizializza() { Codice = Descrizione = ""; }
	}
}
