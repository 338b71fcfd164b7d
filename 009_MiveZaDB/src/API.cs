using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using System.Security.Permissions;
using SysEvoCoreLib.dbInterface.StruttureDati;
using SysEvoCoreLib.dbInterface.SysEvo;

namespace MiveZaDB
{
	/// <summary>
	/// Interfaccia di accesso alla base dati del punto cassa
	/// </summary>
	public class API
	{
		#region COSTANTI
		/// <summary>
		/// Posizionamento sul primo record
		/// </summary>
		public const int PRIMO_RECORD = 0;
		/// <summary>
		/// Posizionamento sull'ultimo record
		/// </summary>
		public const int ULTIMO_RECORD = -2;
		/// <summary>
		/// Scansione in avanti
		/// </summary>
		public const int SCAN_AVANTI = 1;
		/// <summary>
		/// Scansione all'indietro
		/// </summary>
		public const int SCAN_INDIETRO = -1;
		/// <summary>
		/// Fine scansione
		/// </summary>
		public const int END_SCAN = 1000;
		/// <summary>
		/// Scansione non circolare
		/// </summary>
		public const int NON_CIRCOLARE = 0;
		/// <summary>
		/// Scansione circolare
		/// </summary>
		public const int CIRCOLARE = 1;
		#endregion

		#region STRUTTURE C#
		/// <summary>
		/// Shared by every entry point below; it is built once, when the class is first touched,
		/// from the paths read in the configuration file, so changing that file takes effect only
		/// for a new process.
		/// </summary>
		private static dbInterface _db = new dbInterface(PathDbFromCfg(), 90, ListaCliFromCfg());

		/// <summary>
		/// Returns the database file path: the first line of MiveZaDB.cfg is taken as a folder and
		/// "evoPosDb.db" is appended to it. With a missing or empty file, or on any read error, the
		/// path falls back to the "db" folder under the application base directory.
		/// </summary>
		private static string PathDbFromCfg()
		{
			// per sicurezza, metto un default del path
			string ret = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db\\evoPosDb.db");
			try
			{
				FileInfo info = new FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiveZaDB.cfg"));
				if (info.Exists && info.Length > 0)
				{
					List<string> lines = new List<string>(File.ReadAllLines(info.FullName));
					// A file holding only blank lines still has one or more lines, so an empty
					// first line is combined with the file name and yields a relative path.
					if (lines.Count >= 1)
					{
						ret = Path.Combine(lines[0], "evoPosDb.db");
					}
				}
			}
			catch (Exception ex)
			{
				// The error goes to the log and is not passed on: a bad configuration must never
				// stop the class from loading.
				SysEvoCoreLib.dbInterface.StruttureDati.CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
				// non faccio nulla -> ritorno il default
				ret = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db\\evoPosDb.db");
			}
			return ret;
		}

		/// <summary>
		/// Returns the customer list file path from the third line of MiveZaDB.cfg, taken as
		/// written. With fewer than three lines, no file or a read error, it falls back to
		/// db\ListaCli.dat under the application base directory.
		/// </summary>
		private static string ListaCliFromCfg()
		{
			// per sicurezza, metto un default del path
			string ret = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db\\ListaCli.dat");
			try
			{
				FileInfo info = new FileInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MiveZaDB.cfg"));
				if (info.Exists && info.Length > 0)
				{
					List<string> lines = new List<string>(File.ReadAllLines(info.FullName));
					// At least three lines are needed because the index is 2; the second line is
					// not read here.
					if (lines.Count >= 3)
					{
						ret = lines[2];
					}
				}
			}
			catch(Exception ex)
			{
				SysEvoCoreLib.dbInterface.StruttureDati.CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
				// non faccio nulla -> ritorno il default
				ret = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "db\\ListaCli.dat");
			}
			return ret;
		}
			

		#region STRUTTURE_DLL

		#region TABELLE_DEL_DB
		/// <summary>
		/// Struttura Dati Clienti per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct cli_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;				// Codice Cliente
			[MarshalAs(UnmanagedType.Struct)]
			public object RagioneSociale;				// Ragione sociale
			[MarshalAs(UnmanagedType.Struct)]
			public object Indirizzo;				// Indirizzo
			[MarshalAs(UnmanagedType.Struct)]
			public object NumeroCivico;				// Numero civico
			[MarshalAs(UnmanagedType.Struct)]
			public object CAP;				// Codice avviamento postale
			[MarshalAs(UnmanagedType.Struct)]
			public object Localita;				// Localita' residenza
			[MarshalAs(UnmanagedType.Struct)]
			public object Provincia;				// Provincia
			[MarshalAs(UnmanagedType.Struct)]
			public object PartitaIva;				// Partita Iva
			[MarshalAs(UnmanagedType.Struct)]
			public object CodiceFiscale;				// __int8 vsCodFisc[LUN_COD_FISCALE+1]
			[MarshalAs(UnmanagedType.Struct)]
			public object AliasCliente;				// Alias Cliente
			[MarshalAs(UnmanagedType.Struct)]
			public object ContoCorrente;				// Conto corrente
			[MarshalAs(UnmanagedType.Struct)]
			public object NegozioPerRitiro;				// Key del negozio dove viene effettuata la promo
			/// <summary>
			/// The array length of 10 must match both the native layout and the 10 slots filled in
			/// ConvertiCLIENTE_SysEvoToSysPc.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public short[] TipoCliente;				// Classi di appartenenza	: short TipoCliente[MAX_CLIENTI]
			/// <summary>
			/// The expiry fields follow C struct tm rules: the year is stored minus 1900 and the
			/// month is zero based. For example, 15 March 2025 is stored as 15 / 2 / 125.
			/// </summary>
			public short GiornoScadenza;				// Giorno scadenza		: short GiornoScadenza
			public short MeseScadenza;				// Mese scadenza		: short MeseScadenza
			public short AnnoScadenza;				// Anno scadenza		: short AnnoScadenza
			public sbyte StatoCliente;				// Stato Cliente		: sbyte StatoCliente
		};

		/// <summary>
		/// Struttura Dati Punti Cliente per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct punti_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Cliente
			/// <summary>
			/// Unlike the other structures, the month here is 1-based and the year is a signed byte
			/// counted from 1900, so only years up to 2027 (127 + 1900) fit.
			/// </summary>
			public sbyte GiornoVendita;					// Giorno vendita
			public sbyte MeseVendita;					// Mese vendita
			public sbyte AnnoVendita;					// Anno vendita
			/// <summary>
			/// The Filler fields only pad the sequential layout; removing any of them shifts every
			/// field that follows.
			/// </summary>
			public sbyte Filler;
			public short NumeroScontrino;					// Ultimo scontrino utilizzato dal cliente
			public sbyte Filler2;
			public sbyte Filler3;
			public double MontantePercen;					// __int32 vlMontancePerc	: Percentuale di condizione montante	
			public double MontanteAmmont;					// __int32 vlMontanteAmt	: Condizione montante importo			
			public double Vendite;					// __int32 vlVendite		: Totale importo vendite
			public double VenditePromo;					// __int32 vlVenditePromo	: Totale importo vendite in regime promozionale
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)] 
			public short[] CodicePromozione;				// short ausPromozione[MAX_PROMO_PER_CLIENTE];	: Informazioni legate alla promozione

			public sbyte Filler4;
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
			public uint[] PuntiAccumulati;				// __int32 aulAccumuloBollini[MAX_RAGGRUPPAMENTI];:Punti gift accumulati per ogni singola promo
			public int PuntatoreMsg; 

			/// <summary>
			/// The 30 and 3 array sizes are matched by the fixed allocations in
			/// ConvertiPUNTI_SysEvoToSysPc.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
			public API.Off_cont[] Off_Conting;					// Struttura Offerte_conting [30]
														// int Codice;                 Codice Offerta	
														// double Rimanenza;           Rimanenza Offerta Contingentata
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
			public API.Prenotazione[] Preno;				// Struttura Prenotazione[3]
														// riservato[_L_BARCODE]		// Codice per la prenotazione
														// Data[10]						// Data  
														// FlagModificato (ATTENZIONE!!! sbyte,sbyte,sbyte)	// marcatore per client
														// Quantita						// quantità da prenotare
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public double[] CampiSuppl;					// Campi Suppl
		};

		/// <summary>
		/// Struttura Dati IVA per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct iva_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;		// Descrizione Iva
			public double Iva;				// Valore percentuale
			public short NumeroIva;			// Numero Iva
		};

		/// <summary>
		/// Struttura Dati Offerte per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct off_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione cliente
			[MarshalAs(UnmanagedType.Struct)]
			public object CodBollinoCoupon;					// Codice bollino per offerte montante 
			public double ValoreMinimo;				// Range di	valori
			public double ValoreMassimo;
			public double SogliaSubTrans;					// Condizione di sottotransazione
			public double SogliaAttivazione;					// Soglia di attivazione offerta
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public double[] SogliaPluNum;					// Condizione sul numero dei plu
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public double[] SogliaPluAmt;					// Condizione su importo dei plu
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 4)]
			public double[] ValoreEffetto;					// Valore Parametri Effetto  
			public short CodiceOfferta;					// Codice dell'offerta
			/// <summary>
			/// The start and end timestamps use C struct tm rules: the year counts from 1900 and
			/// the month runs from 0 to 11. The field order must not change, because the layout is
			/// sequential.
			/// </summary>
			public short tm_secInizio;				// Data di inizio offerta={ sec, min, hour, mday, 
			public short tm_minInizio;					// mon, year, wday, yday, isdst}
			public short tm_hourInizio;					// tm_sec:Seconds after the minute[0,59]
			public short tm_mdayInizio;					// tm_min:	Minutes after the hour[0,59]		
			public short tm_monInizio;					// tm_hour:	Hours after the hour[0,23]
			public short tm_yearInizio;					// Anno in formato Solare - 1900			
			public short tm_wdayInizio;					// tm_mday:	Day of the month[1,31] 
			public short tm_ydayInizio;					// tm_mon:	Months after January Remarks[0,11]
			public short tm_isdstInizio;					// tm_year:	Years after 1900				  
			public short tm_secFine;					// tm_wday:	Days after Sunday[0–6] 
			public short tm_minFine; 					// tm_yDay:	Days since January 1[0,365]
			public short tm_hourFine;					// tm_idst: Daylight Savings Time flag			
			public short tm_mdayFine;					// Stessi campi per gestire la data di fine
			public short tm_monFine;							// tm_sec:Seconds after the minute[0,59]
			public short tm_yearFine;					// tm_min:	Minutes after the hour[0,59]				
			public short tm_wdayFine;										// tm_hour:	Hours after the hour[0,23]
			public short tm_ydayFine;										// Anno in formato Solare - 1900			
			public short tm_isdstFine;										// tm_mday:	Day of the month[1,31]  
			public short GiorniSettimana;					// tm_mon:	Months after January Remarks[0,11]
																			// tm_year:	Years after 1900						
																			// tm_wday:	Days after Sunday[0–6]  
																			// tm_yDay:	Days since January 1[0,365]
																			// tm_idst: Daylight Savings Time flag				
			public short Casualita;					// Casualità offerta		
			public short CodiceEffetto;					// Codice parametro effetto
			public short NumeroVolte;					// Numero volte applicazione offerta			
			public short LivelloOfferta;					// Livello offerta
			public short ScattoRitardato;					// Scatto ritardato
			public sbyte StatoOfferta;					// Stato dell'offerta
			public sbyte Cumulo;					// Cumulo su casualità			
		};

		/// <summary>
		/// Struttura Dati Operatori per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct ope_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// COdice Operatore
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Operatore
			[MarshalAs(UnmanagedType.Struct)]
			public object Password;					// Password
			public double MinimoPrelievo;					// Minimo prelievo	
			public double MassimoPrelievo;					// Massimo prelievo
			public double MinimoVersamento;					// Minimo versamento
			public double MassimoVersamento;					// Massimo versamento
			public double MinimoResi;					// Minimo reso
			public double MassimoResi;					// Massimo reso
			public short NumeroCassetto;					// Numero Cassetto Associato
			public short ClasseTender;					// Classe Tender riservata all'operatore
			public sbyte Stato;					// Stato operatore abilitato/disabilitato
			public sbyte StayDown;					// Stay Down manuale abilitato/disabilitato
			public sbyte DataOra;					// Data/Ora Hhmmss
			public sbyte SuspendRecall;					// Sospendi/Riprendi 			
			public sbyte CambioTender;					// Cambio Tenders			
			public sbyte Vendita;					// Inizio Vendita			
			public sbyte ModifNegativi;					// Modifitori Negativi		
			public sbyte ModifPositivi;					// Modifitori Positivi		
			public sbyte SupLimitiTender;					// Supera Limiti di Tenders   
			public sbyte SupLimitiFido;					// Supera Limiti di Fidelizzazione
			public sbyte Deduzione;					// Deduzione Ammontare Transazione Temporanea
			public sbyte OpzioniGenerali;					// Opzioni generali				
			public sbyte DataBase;					// Gestione della base dati		
			public sbyte AperturaCassetto;					// Gestione della apertura del Cassetto
			public sbyte SupLimitiPlu;					// Supера limiti sul Prezzo Nominale		
			public sbyte Impara;									// Abilitazione a Plu non registrato
			public sbyte AnnullamentoPlu;						// Annullamento di un plu
			public sbyte CorrezionePlu;								// Correzione di un Plu
			public sbyte AnnullamentoTransazione;							// Annulla Transazione
			public sbyte TransazioneInNegativo;								// Transazione in Negativo
			public sbyte Stampe;									// Stampe
			public sbyte Configurazione;							// Configurazione
			public sbyte PrezziAlternativi;							// Prezzi Alternativi Disponibili
			public sbyte IndiceTender;
		};

		/// <summary>
		/// Struttura Dati PLU per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct plu_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice articolo
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Articolo
			[MarshalAs(UnmanagedType.Struct)]
			public object Reparto;					// codice Reparto
			[MarshalAs(UnmanagedType.Struct)]
			public object Tipo;					// Tipo(Chiave tabella articoli pesati) 
			[MarshalAs(UnmanagedType.Struct)]
			public object Vuoto;					// Codice Vuoto 
			/// <summary>
			/// The flag order here is not the order of the acFlag indexes used in the conversions;
			/// the mapping is by name, so adding a flag means updating both conversion methods.
			/// </summary>
			public sbyte Stato;					// Stato Articolo
			public sbyte FlagPrezzoObbl;					// Flag prezzo obbligatorio
			public sbyte FlagValiditaObbl;					// Flag validità obbligatoria
			public sbyte FlagQuantObbl;					// Flag quantità obbligatoria
			public sbyte FlagStringaObbl;					// Flag stringa obbligatoria
			public sbyte FlagReso;					// Flag abilitazione alla gestione storni
			public sbyte FlagScontabSubtot;					// Flag Scontabilità Sottototale
			public sbyte FlagScontabile;					// Flag Scontabilità
			public sbyte FlagEan2;					// Flag Ean2
			public sbyte FlagPrezzoMod; 					// Flag gestione prezzo modificabile
			public sbyte FlagSingleItem;					// Flag SingleItem
			public sbyte FlagItemizer2;					// Flag Itemizer2
			public sbyte FlagBapPostPlu;					// Flag Buoni A punto
			public sbyte FlagMinAmtSet;					// Flag Prezzo minimo Impostabile
			public sbyte FlagMaxAmtSet;					// Flag Prezzo massimo Impostabile
			public sbyte FlagMultipack;					// Flag Multipack
			public sbyte FlagFuture4;					// Spazio di riserva 1
			public sbyte FlagFuture5;					// Spazio di riserva 2
			public sbyte FlagFuture6;					// Spazio di riserva 3
			public double Prezzo;					// Valore Prezzo Articolo
			/// <summary>
			/// The sizes 5, 10, 2, 10, 10, 3 and 3 match the loops in ConvertiPLU_SysEvoToSysPC,
			/// which allocate exactly these lengths.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 5)]
			public double[] ArrayPrezziAlternativi;				// Prezzi alternativi  [NUM_PREZZI_ALT]
			public double Iva;					// Valore Percentuale Iva
			public double ValoreMinimo;					// Valore Minimo Impostabile				
			public double ValoreMassimo;					// Valore Massimo Impostabile				
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public double[] PezziPaniere;					// Numeri paniere  [MAX_NUM_SCONTABILI_IN_PLU]
			public short NumeroDecimali;					// Numero di decimali
			public short NumeroMoltiplicazioni;					// Numero massimo di	 Moltiplicazioni
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
			public short[] ArrayNumOfferte;				// Numeri offerte contigentate [MAX_NUM_CODPLU_IN_PLU]
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public short[] ArrayOfferteNum;				// Numeri Offerte 			    [MAX_OFF_3_FASCE] (Normali, Volantino, Treno)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public short[] ArrayOfferteAmt;				// Ammontare Offerte		    [MAX_OFF_3_FASCE] (Normali, Volantino, Treno)
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
			public int[] ArrayPromozioni;					// Codice promo collegate all'articolo [MAX_PROMOZIONI]
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
			public int[] ArrayCostoBollini;				// Costo bollini				[MAX_COSTOBOLL]
			/// <summary>
			/// Stored as a signed int but converted to and from an unsigned value, so values above
			/// int.MaxValue come back negative.
			/// </summary>
			public int RegaloBollini; //unsigned long		    vulAccontoBollini;			// Regalo bollini				
		};

		/// <summary>
		/// Struttura Dati gruppi per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct gru_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Gruppo
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Gruppo
			[MarshalAs(UnmanagedType.Struct)]
			public object Categ;					// Categoria	
		};
        
		/// <summary>
		/// Struttura Dati Promozioni per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct promo_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione promozione
			public short CodicePromo;					// Codice promozione
			public short GiornoInizio;					// Data inizio promo
			public short MeseInizio;
			public short AnnoInizio;
			public short GiornoFine;					// Data fine promo
			public short MeseFine;
			public short AnnoFine;
			public short GiornoRitiro;					// Data ritiro promo
			public short MeseRitiro;
			public short AnnoRitiro;
		};

		/// <summary>
		/// Struttura Dati Categorie per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct cat_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Categoria
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Categoria
		};

		/// <summary>
		/// Struttura Dati Coupon per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct cou_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;				// Codice
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;				// Descrizione
			[MarshalAs(UnmanagedType.Struct)]
			public object CodicePlu;				// Codice Articolo
			public double Prezzo;				// Valore
			public double Iva;				// Iva
			public short GiornoScadenza;
			public short MeseScadenza;
			public short AnnoScadenza;
		};

		/// <summary>
		/// Struttura Dati Vuoti per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct vuo_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;				// Codice Vuoto
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;				// Descrizione Vuoto
			public double Prezzo;				// Valore Vuoto Articolo
		};

		/// <summary>
		/// Struttura Dati Comessi per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct com_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;				// Codice
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;				// Descrizione
			public sbyte Tipo;				// Tipo
		};

		/// <summary>
		/// Struttura Dati REPARTI per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct rep_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;// Codice Reparto 
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;// Descrizione Reparto 
			[MarshalAs(UnmanagedType.Struct)]
			public object Gruppo;// Associazione Gruppo 
			public short OffNumero;// Massimo numero di sconti in una vendita
			public short OffAmmontare;// Massimo Ammontare di sconti in una vendita
		};

		/// <summary>
		/// Struttura Dati Tenders per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct ten_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Tender
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Tender
			[MarshalAs(UnmanagedType.Struct)]
			public object FormatoDisplay;				// Formato di visualizzazione
			/// <summary>
			/// This conversion factor is copied one to one in both directions; no inversion happens
			/// in this class.
			/// </summary>
			public double FattoreConversione;					// conv ATTENZIONE: Raltiemnti al C, nella struct degli acquisti (formato idl) era invertito
			public double ValorePredefinito;					// Importo Predefinito
			public double RestoMassimo;					// __int32 vdResto				: Resto Massimo 
			public double ValoreMinimo;					// __int32 vdTenderLalo			: Valore Minimo		
			public double ValoreMassimo;					// __int32 vdHalo				: Valore Massimo		
			public short Classe;					// __int16 vsClasse				: Classe Tender
			public sbyte StatoTender;					// __int8 fcValidita			: Stato Tender		
			public sbyte FlagMoltiplicazione;					// Flag Abilitazione Moltiplicazione Tender		
			public sbyte FlagApCassetto;					// Flag Apertura Cassetto Tender				
			public sbyte FlagPagNegativo;					// Flag Pagamento in negativo Tender			
			public sbyte FlagObbligoSubt;					// Flag Obbligo Sottotransazione Tender			
			public sbyte FlagObbligoAmt;					// Flag Obbligo inserimento Importo Tender   	
			public sbyte FlagObbligoStringa;					// Flag Obbligo inserimetno Stringa Tender		
			public sbyte FlagRestoBuoni;					// Flag Resto in buoni sconto Tender			
			public sbyte FlagAssegno;					// Flag Visualizza BAP sul suo assegno
			public sbyte FlagTipo;						// Flag Visualizza BAP sul suo assegno
			public sbyte FlagObbligoCertif;					// Flag Obbligo inserimento Certificazioni
			public sbyte FlagObbligoValidaz;					// Flag Obbligo inserimento validazioni
			public sbyte FlagPagElettr;					// Flag Pagamento elettronico
			/// <summary>
			/// Unlike the offers, only six tm fields are kept here, and no weekday, day of year or
			/// daylight flag.
			/// </summary>
			public short tm_secInizio;					// 	short tm_db_sec;			// tm_sec:Seconds after the minute[0,59]
			public short tm_minInizio;					//	short tm_db_min;			// tm_min:	Minutes after the hour[0,59]		
			public short tm_hourInizio;					//	short tm_db_hour;			// tm_hour:	Hours after the hour[0,23]
			public short tm_mdayInizio;					//	short tm_db_mday;			// tm_mday:	Day of the month[1,31] 
			public short tm_monInizio;					//	short tm_db_mon;			// tm_mon:	Months after January Remarks[0,11]
			public short tm_yearInizio;					//	short tm_db_year;			// tm_year:	Years after 1900				  
			public short tm_secFine;					// 	short tm_db_sec;			// tm_sec:Seconds after the minute[0,59]
			public short tm_minFine; 					//	short tm_db_min;			// tm_min:	Minutes after the hour[0,59]				
			public short tm_hourFine;					//  short tm_db_hour;			// tm_hour:	Hours after the hour[0,23]
			public short tm_mdayFine;					//  short tm_db_mday;			// tm_mday:	Day of the month[1,31]  
			public short tm_monFine;					//  short tm_db_mon;			// tm_mon:	Months after January Remarks[0,11]
			public short tm_yearFine;					//  short tm_db_year;			// tm_year:	Years after 1900						
			public short GiorniSettimana;					// 	short vBitCampiGiorni;		// tm_wday:	Days after Sunday[0–6]  
																//							// tm_yDay:	Days since January 1[0,365]
																//							// tm_idst: Daylight Savings Time flag				
		};

		/// <summary>
		/// Struttura Dati modificatori per C#
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct mod_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Modificatore
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Modificatore
			public double ValoreMinimo;					// Valore Minimo		
			public double ValoreMassimo;					// Valore Massimo		
			public double PrezzoPredefinito;					// Valore Predefinito	
			public double Percentuale;					// Valore Percentuale	
			public double Iva;					// IVA				
			public short Tipo;					// Tipo				
			public sbyte Stato;					// Stato				
			public sbyte Ripetibile;					// Ripetibile				
			public sbyte SuperaLimiti;					// Supera Limiti	
			public sbyte Scontabile;					// Scontabile		
			public sbyte Selettivo;					// Selettivo			
			public sbyte Vidima;					// Vidima				
			public sbyte RipetibileSuArt;					// Ripetibile sullo stesso articolo
			public sbyte AzzeraScontabili;					// Azzera gli scontrabili

			/// <summary>
			/// The validity dates are carried over to the SysEvo modifier but are absent from
			/// mod_raima_dll.
			/// </summary>
			public short tm_secInizio;					// 	short tm_db_sec;			// tm_sec:Seconds after the minute[0,59]
			public short tm_minInizio;					//	short tm_db_min;			// tm_min:	Minutes after the hour[0,59]		
			public short tm_hourInizio;					//	short tm_db_hour;			// tm_hour:	Hours after the hour[0,23]
			public short tm_mdayInizio;					//	short tm_db_mday;			// tm_mday:	Day of the month[1,31] 
			public short tm_monInizio;					//	short tm_db_mon;			// tm_mon:	Months after January Remarks[0,11]
			public short tm_yearInizio;					//	short tm_db_year;			// tm_year:	Years after 1900				  
			public short tm_secFine;					// 	short tm_db_sec;			// tm_sec:Seconds after the minute[0,59]
			public short tm_minFine; 					//	short tm_db_min;			// tm_min:	Minutes after the hour[0,59]				
			public short tm_hourFine;					//  short tm_db_hour;			// tm_hour:	Hours after the hour[0,23]
			public short tm_mdayFine;					//  short tm_db_mday;			// tm_mday:	Day of the month[1,31]  
			public short tm_monFine;					//  short tm_db_mon;			// tm_mon:	Months after January Remarks[0,11]
			public short tm_yearFine;					//  short tm_db_year;			// tm_year:	Years after 1900						
			public short GiorniSettimana;					// 	short vBitCampiGiorni;		// tm_wday:	Days after Sunday[0–6]  
																//							// tm_yDay:	Days since January 1[0,365]
		};
		#endregion

		/// <summary>
		/// Struttura Dati per contrare i records dei vari file
		/// </summary>
		private enum ArchiviContarec
		{
			/// <summary>
			/// The values from 0 to 4 are the file type codes that the caller passes to
			/// DllContaRec, so their order is part of the interface.
			/// </summary>
			Plu = 0,			// Articoli
			PluModif,			// Articoli Modificati
			Offerte,			// Offerte
			Clienti,			// Clienti
			Reparti				// Reparti
		};

		/// <summary>
		/// Struttura Dati Tender per raima dll
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		private struct ten_raima_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Tender
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Tender
			[MarshalAs(UnmanagedType.Struct)]
			public object FormatoDisplay;				// Formato di visualizzazione
			public double FattoreConversione;					// conv ATTENZIONE: Raltiemnti al C, nella struct degli acquisti (formato idl) era invertito
			public double ValorePredefinito;					// Importo Predefinito
			public double RestoMassimo;					// __int32 vdResto				: Resto Massimo 
			public double ValoreMinimo;					// __int32 vdTenderLalo			: Valore Minimo		
			public double ValoreMassimo;					// __int32 vdHalo				: Valore Massimo		
			public short Classe;					// __int16 vsClasse				: Classe Tender
			public sbyte StatoTender;					// __int8 fcValidita			: Stato Tender		
			public sbyte FlagMoltiplicazione;					// Flag Abilitazione Moltiplicazione Tender		
			public sbyte FlagApCassetto;					// Flag Apertura Cassetto Tender				
			public sbyte FlagPagNegativo;					// Flag Pagamento in negativo Tender			
			public sbyte FlagObbligoSubt;					// Flag Obbligo Sottotransazione Tender			
			public sbyte FlagObbligoAmt;					// Flag Obbligo inserimento Importo Tender   	
			public sbyte FlagObbligoStringa;					// Flag Obbligo inserimetno Stringa Tender		
			public sbyte FlagRestoBuoni;					// Flag Resto in buoni sconto Tender			
			public sbyte FlagAssegno;					// Flag Visualizza BAP sul suo assegno
			public sbyte FlagTipo;						// Flag Visualizza BAP sul suo assegno
			public sbyte FlagObbligoCertif;					// Flag Obbligo inserimento Certificazioni
			public sbyte FlagObbligoValidaz;					// Flag Obbligo inserimento validazioni
			public sbyte FlagPagElettr;					// Flag Pagamento elettronico

			/// <summary>
			/// Costruttore dati per una struttura tipo TEN_RAIMA_DLL
			/// </summary>
			public ten_raima_dll(API.ten_dll dati)
			{
				Codice = dati.Codice;
				Descrizione = dati.Descrizione;
				FormatoDisplay = dati.FormatoDisplay;
				FattoreConversione = dati.FattoreConversione;
				ValorePredefinito = dati.ValorePredefinito;
				RestoMassimo = dati.RestoMassimo;
				ValoreMinimo = dati.ValoreMinimo;
				ValoreMassimo = dati.ValoreMassimo;
				Classe = dati.Classe;
				StatoTender = dati.StatoTender;
				FlagMoltiplicazione = dati.FlagMoltiplicazione;
				FlagApCassetto = dati.FlagApCassetto;
				FlagPagNegativo = dati.FlagPagNegativo;
				FlagObbligoSubt = dati.FlagObbligoSubt;
				FlagObbligoAmt = dati.FlagObbligoAmt;
				FlagObbligoStringa = dati.FlagObbligoStringa;
				FlagRestoBuoni = dati.FlagRestoBuoni;
				FlagAssegno = dati.FlagAssegno;
				FlagTipo = dati.FlagTipo;
				FlagObbligoCertif = dati.FlagObbligoCertif;
				FlagObbligoValidaz = dati.FlagObbligoValidaz;
				FlagPagElettr = dati.FlagPagElettr;
			}
		};

		/// <summary>
		/// Struttura Dati Modificatori per raima dll
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		private struct mod_raima_dll
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object Codice;					// Codice Modificatore
			[MarshalAs(UnmanagedType.Struct)]
			public object Descrizione;					// Descrizione Modificatore
			public double ValoreMinimo;					// Valore Minimo		
			public double ValoreMassimo;					// Valore Massimo		
			public double PrezzoPredefinito;					// Valore Predefinito	
			public double Percentuale;					// Valore Percentuale	
			public double Iva;					// IVA				
			public short Tipo;					// Tipo				
			public sbyte Stato;					// Stato				
			public sbyte Ripetibile;					// Ripetibile				
			public sbyte SuperaLimiti;					// Supera Limiti	
			public sbyte Scontabile;					// Scontabile		
			public sbyte Selettivo;					// Selettivo			
			public sbyte Vidima;					// Vidima				
			public sbyte RipetibileSuArt;					// Ripetibile sullo stesso articolo
			public sbyte AzzeraScontabili;					// Azzera gli scontrabili

			/// <summary>
			/// Costruttore dati per una struttura tipo MOD_RAIMA_DLL
			/// </summary>
			public mod_raima_dll(API.mod_dll dati)
			{
				Codice = dati.Codice;
				Descrizione = dati.Descrizione;
				ValoreMinimo = dati.ValoreMinimo;
				ValoreMassimo = dati.ValoreMassimo;
				PrezzoPredefinito = dati.PrezzoPredefinito;
				Percentuale = dati.Percentuale;
				Iva = dati.Iva;
				Tipo = dati.Tipo;
				Stato = dati.Stato;
				Ripetibile = dati.Ripetibile;
				SuperaLimiti = dati.SuperaLimiti;
				Scontabile = dati.Scontabile;
				Selettivo = dati.Selettivo;
				Vidima = dati.Vidima;
				RipetibileSuArt = dati.RipetibileSuArt;
				AzzeraScontabili = dati.AzzeraScontabili;
			}
		};
		#endregion
        
		#endregion

		#region CONVERSIONI
		/// <summary>
		/// Converte un articolo dal formato SysPC al formato SysEvo
		/// </summary>
		private static plu ConvertiPLU_SysPcToSysEvo(API.plu_dll viIn)
		{
			// Inizializza runs before any field is filled, presumably so the arrays indexed below
			// (acFlag, adHaloLalo, vIva.adIva) exist; a plain default struct would leave them
			// null.
			plu ret = default(plu);
			ret.Inizializza();
			// The code is passed on untrimmed and can be null, while the other strings are trimmed
			// only when they are present.
			ret.CodiceArticolo = (string)viIn.Codice;
			if (viIn.Descrizione != null)
				ret.DescrizioneArticolo = ((string)viIn.Descrizione).Trim();
			if (viIn.Reparto != null)
				ret.CodiceReparto = ((string)viIn.Reparto).Trim();
			if (viIn.Tipo != null)
				ret.Tipo = ((string)viIn.Tipo).Trim();
			if (viIn.Vuoto != null)
				ret.CodiceVuoto = ((string)viIn.Vuoto).Trim();
			ret.fcStato = (byte)viIn.Stato;
			ret.acFlag[0] = (byte)viIn.FlagPrezzoObbl;
			ret.acFlag[1] = (byte)viIn.FlagValiditaObbl;
			ret.acFlag[2] = (byte)viIn.FlagQuantObbl;
			ret.acFlag[3] = (byte)viIn.FlagStringaObbl;
			ret.acFlag[4] = (byte)viIn.FlagReso;
			ret.acFlag[5] = (byte)viIn.FlagScontabSubtot;
			ret.acFlag[6] = (byte)viIn.FlagScontabile;
			ret.acFlag[7] = (byte)viIn.FlagEan2;
			ret.acFlag[8] = (byte)viIn.FlagPrezzoMod;
			ret.acFlag[9] = (byte)viIn.FlagSingleItem;
			ret.acFlag[10] = (byte)viIn.FlagItemizer2;
			ret.acFlag[11] = (byte)viIn.FlagBapPostPlu;
			ret.acFlag[12] = (byte)viIn.FlagMinAmtSet;
			ret.acFlag[13] = (byte)viIn.FlagMaxAmtSet;
			ret.acFlag[14] = (byte)viIn.FlagMultipack;
			ret.vdPrezzo = viIn.Prezzo;
			if (viIn.ArrayPrezziAlternativi != null)
				ret.adPrezziAlt = viIn.ArrayPrezziAlternativi;
			ret.vIva.adIva[0] = viIn.Iva;
			// In SysEvo, index 0 holds the maximum and index 1 the minimum ("halo" before "lalo");
			// the same order is used for modifiers and operators.
			ret.adHaloLalo[1] = viIn.ValoreMinimo;
			ret.adHaloLalo[0] = viIn.ValoreMassimo;
			if (viIn.PezziPaniere != null)
				ret.adPezziPaniere = viIn.PezziPaniere;
			// NumeroDecimali goes to vsNumMolt and NumeroMoltiplicazioni to vsMaxMolt; the reverse
			// conversion uses the same pairing, so a round trip keeps the values.
			ret.vsNumMolt = viIn.NumeroDecimali;
			ret.vsMaxMolt = viIn.NumeroMoltiplicazioni;
			if (viIn.ArrayNumOfferte != null)
				ret.asNumOfferte = viIn.ArrayNumOfferte;
			if (viIn.ArrayOfferteNum != null)
				ret.asOfferteNum = viIn.ArrayOfferteNum;
			if (viIn.ArrayOfferteAmt != null)
				ret.asOfferteAmt = viIn.ArrayOfferteAmt;
			if (viIn.ArrayPromozioni != null)
			{
				// Extra elements beyond the target array length are dropped without error, and
				// missing ones keep their initialized value.
				for (int i = 0; i < viIn.ArrayPromozioni.Length; i++)
				{
					if (ret.ausPromozione.Length > i)
						ret.ausPromozione[i] = (ushort)viIn.ArrayPromozioni[i];
				}
			}
			if (viIn.ArrayCostoBollini != null)
			{
				for (int i = 0; i < viIn.ArrayCostoBollini.Length; i++)
				{
					if (ret.aulCostoBollini.Length > i)
						ret.aulCostoBollini[i] = (uint)viIn.ArrayCostoBollini[i];
				}
			}
			ret.vulAccontoBollini = (uint)viIn.RegaloBollini;
			return ret;
		}

		/// <summary>
		/// Converte un articolo dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.plu_dll ConvertiPLU_SysEvoToSysPC(plu dati)
		{
			API.plu_dll ret = default(API.plu_dll);
			ret.Codice = dati.CodiceArticolo.Trim();
			ret.Descrizione = dati.DescrizioneArticolo.Trim();
			ret.Reparto = dati.CodiceReparto.Trim();
			ret.Vuoto = dati.CodiceVuoto.Trim();
			ret.Tipo = dati.Tipo.Trim();
			ret.Prezzo = dati.vdPrezzo;
			ret.Iva = dati.vIva.adIva[0];
			ret.Stato = (sbyte)dati.fcStato;
			ret.ArrayPrezziAlternativi = new double[5];
			for (int i = 0; i < 5; i++)
				ret.ArrayPrezziAlternativi[i] = dati.adPrezziAlt[i];
			ret.ValoreMassimo = dati.adHaloLalo[0];
			ret.ValoreMinimo = dati.adHaloLalo[1];
			ret.NumeroDecimali = dati.vsNumMolt;
			ret.NumeroMoltiplicazioni = dati.vsMaxMolt;
			ret.FlagEan2 = (sbyte)dati.acFlag[7];
			ret.FlagPrezzoMod = (sbyte)dati.acFlag[8];
			ret.FlagPrezzoObbl = (sbyte)dati.acFlag[0];
			ret.FlagQuantObbl = (sbyte)dati.acFlag[2];
			ret.FlagReso = (sbyte)dati.acFlag[4];
			ret.FlagScontabile = (sbyte)dati.acFlag[6];
			ret.FlagScontabSubtot = (sbyte)dati.acFlag[5];
			ret.FlagSingleItem = (sbyte)dati.acFlag[9];
			ret.FlagStringaObbl = (sbyte)dati.acFlag[3];
			ret.FlagValiditaObbl = (sbyte)dati.acFlag[1];
			ret.FlagItemizer2 = (sbyte)dati.acFlag[10];
			ret.FlagBapPostPlu = (sbyte)dati.acFlag[11];
			ret.FlagMinAmtSet = (sbyte)dati.acFlag[12];
			ret.FlagMaxAmtSet = (sbyte)dati.acFlag[13];
			ret.FlagMultipack = (sbyte)dati.acFlag[14];
			ret.ArrayNumOfferte = new short[2];
			for (int i = 0; i < 2; i++)
				ret.ArrayNumOfferte[i] = dati.asNumOfferte[i];
			ret.ArrayOfferteNum = new short[10];
			ret.ArrayOfferteAmt = new short[10];
			ret.PezziPaniere = new double[10];
			for (int i = 0; i < 10; i++)
			{
				ret.ArrayOfferteNum[i] = dati.asOfferteNum[i];
				ret.ArrayOfferteAmt[i] = dati.asOfferteAmt[i];
				ret.PezziPaniere[i] = dati.adPezziPaniere[i];
			}
			ret.RegaloBollini = (int)dati.vulAccontoBollini;
			ret.ArrayPromozioni = new int[3];
			for (int i = 0; i < 3; i++)
				ret.ArrayPromozioni[i] = dati.ausPromozione[i];
			ret.ArrayCostoBollini = new int[3];
			for (int i = 0; i < 3; i++)
				ret.ArrayCostoBollini[i] = (int)dati.aulCostoBollini[i];
			return ret;
		}

		/// <summary>
		/// Converte un reparto dal formato SysPC al formato SysEvo
		/// </summary>
		private static reparto ConvertiREPARTO_SysPcToSysEvo(API.rep_dll viIn)
		{
			reparto ret = default(reparto);
			ret.Inizializza();
			// The casts to string throw InvalidCastException if the caller puts a value of another
			// type into these object fields; the wrapper methods turn that into GENERR_DB.
			ret.CodiceReparto = (string)viIn.Codice;
			ret.Descrizione = (string)viIn.Descrizione;
			ret.CodiceGruppo = (string)viIn.Gruppo;
			ret.vsOffNum = viIn.OffNumero;
			ret.vsOffAmt = viIn.OffAmmontare;
			return ret;
		}

		/// <summary>
		/// Converte un reparto dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.rep_dll ConvertiREPARTO_SysEvoToSysPc(reparto dati)
		{
			API.rep_dll ret = new API.rep_dll();
			ret.Codice = dati.CodiceReparto;
			ret.Descrizione = dati.Descrizione;
			ret.Gruppo = dati.CodiceGruppo;
			ret.OffNumero = dati.vsOffNum;
			ret.OffAmmontare = dati.vsOffAmt;
			return ret;
		}

		/// <summary>
		/// Converte un'aliquota iva dal formato SysPC al formato SysEvo
		/// </summary>
		private static iva ConvertiALIQUOTA_SysPcToSysEvo(API.iva_dll viIn)
		{
			iva ret = default(iva);
			ret.Inizializza();
			ret.DescrizioneIva = (string)viIn.Descrizione;
			ret.adIva[0] = viIn.Iva;
			ret.vsNumIva = viIn.NumeroIva;
			return ret;
		}

		/// <summary>
		/// Converte un'aliquota iva dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.iva_dll ConvertiALIQUOTA_SysEvoToSysPc(iva dati)
		{
			API.iva_dll ret = new API.iva_dll();
			ret.Descrizione = dati.DescrizioneIva;
			ret.Iva = dati.adIva[0];
			ret.NumeroIva = dati.vsNumIva;
			return ret;
		}

		/// <summary>
		/// Converte un'offerta dal formato SysPC al formato SysEvo
		/// </summary>
		private static offerta ConvertiOFFERTA_SysPcToSysEvo(API.off_dll viIn)
		{
			offerta ret = default(offerta);
			ret.Inizializza();
			ret.Descrizione = (string)viIn.Descrizione;
			ret.CodPluBollCoup = (string)viIn.CodBollinoCoupon;
			ret.vdLalo = viIn.ValoreMinimo;
			ret.vdHalo = viIn.ValoreMassimo;
			ret.vdSogliaSubtTransaz = viIn.SogliaSubTrans;
			ret.vdSogliaAttivaz = viIn.SogliaAttivazione;
			// Only the overlapping part of each threshold array is copied, so a shorter input
			// leaves the remaining thresholds at their initialized values.
			if (viIn.SogliaPluNum != null)
			{
				for (int i = 0; i < viIn.SogliaPluNum.Length; i++)
				{
					if (ret.adSogliaPluNum.Length > i)
						ret.adSogliaPluNum[i] = viIn.SogliaPluNum[i];
				}
			}
			if (viIn.SogliaPluAmt != null)
			{
				for (int i = 0; i < viIn.SogliaPluAmt.Length; i++)
				{
					if (ret.adSogliaPluAmt.Length > i)
						ret.adSogliaPluAmt[i] = viIn.SogliaPluAmt[i];
				}
			}
			if (viIn.ValoreEffetto != null)
			{
				for (int i = 0; i < viIn.ValoreEffetto.Length; i++)
				{
					if (ret.adValoreEffetto.Length > i)
						ret.adValoreEffetto[i] = viIn.ValoreEffetto[i];
				}
			}
			ret.vsCodOff = viIn.CodiceOfferta;
			// All nine tm fields are carried over for the offers, including the weekday, day of
			// year and daylight flag.
			ret.vTmShortDataInizio.tm_db_sec = viIn.tm_secInizio;
			ret.vTmShortDataInizio.tm_db_min = viIn.tm_minInizio;
			ret.vTmShortDataInizio.tm_db_hour = viIn.tm_hourInizio;
			ret.vTmShortDataInizio.tm_db_mday = viIn.tm_mdayInizio;
			ret.vTmShortDataInizio.tm_db_mon = viIn.tm_monInizio;
			ret.vTmShortDataInizio.tm_db_year = viIn.tm_yearInizio;
			ret.vTmShortDataInizio.tm_db_wday = viIn.tm_wdayInizio;
			ret.vTmShortDataInizio.tm_db_yday = viIn.tm_ydayInizio;
			ret.vTmShortDataInizio.tm_db_isdst = viIn.tm_isdstInizio;
			ret.vTmShortDataFine.tm_db_sec = viIn.tm_secFine;
			ret.vTmShortDataFine.tm_db_min = viIn.tm_minFine;
			ret.vTmShortDataFine.tm_db_hour = viIn.tm_hourFine;
			ret.vTmShortDataFine.tm_db_mday = viIn.tm_mdayFine;
			ret.vTmShortDataFine.tm_db_mon = viIn.tm_monFine;
			ret.vTmShortDataFine.tm_db_year = viIn.tm_yearFine;
			ret.vTmShortDataFine.tm_db_wday = viIn.tm_wdayFine;
			ret.vTmShortDataFine.tm_db_yday = viIn.tm_ydayFine;
			ret.vTmShortDataFine.tm_db_isdst = viIn.tm_isdstFine;
			ret.vBitCampiGiorni = viIn.GiorniSettimana;
			ret.vsCaso = viIn.Casualita;
			ret.vsCodiceEffetto = viIn.CodiceEffetto;
			ret.fsVolte = viIn.NumeroVolte;
			ret.vsLivelloOfferta = viIn.LivelloOfferta;
			ret.vsScattoRitardato = viIn.ScattoRitardato;
			ret.fcStato = (byte)viIn.StatoOfferta;
			ret.fcCumulo = (byte)viIn.Cumulo;
			return ret;
		}

		/// <summary>
		/// Converte un'offerta dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.off_dll ConvertiOFFERTA_SysEvoToSysPc(offerta dati)
		{
			API.off_dll ret = default(API.off_dll);
			ret.Descrizione = dati.Descrizione;
			ret.CodBollinoCoupon = dati.CodPluBollCoup;
			ret.ValoreMinimo = dati.vdLalo;
			ret.ValoreMassimo = dati.vdHalo;
			ret.SogliaSubTrans = dati.vdSogliaSubtTransaz;
			ret.SogliaAttivazione = dati.vdSogliaAttivaz;
			ret.SogliaPluNum = new double[4];
			for (int i = 0; i < ret.SogliaPluNum.Length; i++)
				ret.SogliaPluNum[i] = dati.adSogliaPluNum[i];
			ret.SogliaPluAmt = new double[4];
			for (int i = 0; i < ret.SogliaPluAmt.Length; i++)
				ret.SogliaPluAmt[i] = dati.adSogliaPluAmt[i];
			ret.ValoreEffetto = new double[4];
			for (int i = 0; i < ret.ValoreEffetto.Length; i++)
				ret.ValoreEffetto[i] = dati.adValoreEffetto[i];
			ret.CodiceOfferta = dati.vsCodOff;
			ret.tm_secInizio = dati.vTmShortDataInizio.tm_db_sec;
			ret.tm_minInizio = dati.vTmShortDataInizio.tm_db_min;
			ret.tm_hourInizio = dati.vTmShortDataInizio.tm_db_hour;
			ret.tm_mdayInizio = dati.vTmShortDataInizio.tm_db_mday;
			ret.tm_monInizio = dati.vTmShortDataInizio.tm_db_mon;
			ret.tm_yearInizio = dati.vTmShortDataInizio.tm_db_year;
			ret.tm_wdayInizio = dati.vTmShortDataInizio.tm_db_wday;
			ret.tm_ydayInizio = dati.vTmShortDataInizio.tm_db_yday;
			ret.tm_isdstInizio = dati.vTmShortDataInizio.tm_db_isdst;
			ret.tm_secFine = dati.vTmShortDataFine.tm_db_sec;
			ret.tm_minFine = dati.vTmShortDataFine.tm_db_min;
			ret.tm_hourFine = dati.vTmShortDataFine.tm_db_hour;
			ret.tm_mdayFine = dati.vTmShortDataFine.tm_db_mday;
			ret.tm_monFine = dati.vTmShortDataFine.tm_db_mon;
			ret.tm_yearFine = dati.vTmShortDataFine.tm_db_year;
			ret.tm_wdayFine = dati.vTmShortDataFine.tm_db_wday;
			ret.tm_ydayFine = dati.vTmShortDataFine.tm_db_yday;
			ret.tm_isdstFine = dati.vTmShortDataFine.tm_db_isdst;
			ret.GiorniSettimana = dati.vBitCampiGiorni;
			ret.Casualita = dati.vsCaso;
			ret.CodiceEffetto = dati.vsCodiceEffetto;
			ret.NumeroVolte = dati.fsVolte;
			ret.LivelloOfferta = dati.vsLivelloOfferta;
			ret.ScattoRitardato = dati.vsScattoRitardato;
			ret.StatoOfferta = (sbyte)dati.fcStato;
			ret.Cumulo = (sbyte)dati.fcCumulo;
			return ret;
		}

		/// <summary>
		/// Converte un cliente dal formato SysPC al formato SysEvo
		/// </summary>
		private static cliente ConvertiCLIENTE_SysPcToSysEvo(API.cli_dll viIn)
		{
			cliente ret = default(cliente);
			ret.Inizializza();
			ret.Codice = (string)viIn.Codice;
			ret.RagSoc = (string)viIn.RagioneSociale;
			ret.Indirizzo = (string)viIn.Indirizzo;
			ret.NumeroCivico = (string)viIn.NumeroCivico;
			ret.Cap = (string)viIn.CAP;
			ret.Localita = (string)viIn.Localita;
			ret.Provincia = (string)viIn.Provincia;
			ret.PartitaIva = (string)viIn.PartitaIva;
			ret.CodiceFiscale = (string)viIn.CodiceFiscale;
			ret.Alias = (string)viIn.AliasCliente;
			ret.NumContoCorrente = (string)viIn.ContoCorrente;
			ret.NegozioPerRitiro = (string)viIn.NegozioPerRitiro;
			// TipoCliente must not be null here, unlike the arrays of the item conversion, which
			// are checked.
			for (int i = 0; i < viIn.TipoCliente.Length; i++)
			{
				if (ret.asTipoCliente.Length > i)
					ret.asTipoCliente[i] = viIn.TipoCliente[i];
			}
			// giorno non impostato -> primo del mese
			if (viIn.GiornoScadenza == 0)
				viIn.GiornoScadenza = 1;
			// Out of range values, such as a month of 12 or an all-zero record where the month
			// becomes 1 but the year stays 1900, either throw or build an early date; a throw
			// becomes GENERR_DB in the caller.
			ret.DataScadenza = new DateTime(viIn.AnnoScadenza + 1900, viIn.MeseScadenza + 1, viIn.GiornoScadenza);
			ret.vcStatoCliente = (byte)viIn.StatoCliente;
			return ret;
		}

		/// <summary>
		/// Converte un cliente dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.cli_dll ConvertiCLIENTE_SysEvoToSysPc(cliente dati)
		{
			API.cli_dll ret = default(API.cli_dll);
			ret.Codice = dati.Codice;
			ret.RagioneSociale = dati.RagSoc;
			ret.Indirizzo = dati.Indirizzo;
			ret.NumeroCivico = dati.NumeroCivico;
			ret.CAP = dati.Cap;
			ret.Localita = dati.Localita;
			ret.Provincia = dati.Provincia;
			ret.PartitaIva = dati.PartitaIva;
			ret.CodiceFiscale = dati.CodiceFiscale;
			ret.AliasCliente = dati.Alias;
			ret.ContoCorrente = dati.NumContoCorrente;
			ret.NegozioPerRitiro = dati.NegozioPerRitiro;
			ret.TipoCliente = new short[10];
			for (int i = 0; i < dati.asTipoCliente.Length; i++)
			{
				if (ret.TipoCliente.Length > i)
					ret.TipoCliente[i] = dati.asTipoCliente[i];
			}
			// This inverts the encoding used on input: year - 1900 and month - 1. For example, 1
			// March 2025 gives 125 / 2 / 1.
			ret.AnnoScadenza = (short)(dati.DataScadenza.Year - 1900);
			ret.MeseScadenza = (short)(dati.DataScadenza.Month - 1);
			ret.GiornoScadenza = (short)dati.DataScadenza.Day;
			ret.StatoCliente = (sbyte)dati.vcStatoCliente;
			return ret;
		}

		/// <summary>
		/// Converte un tender dal formato SysPC al formato SysEvo
		/// </summary>
		private static tender ConvertiTENDER_SysPcToSysEvo(API.ten_dll viIn)
		{
			tender ret = default(tender);
			ret.Inizializza();
			ret.CodiceTender = (string)viIn.Codice;
			ret.DescrizioneTender = (string)viIn.Descrizione;
			ret.FormatoDisplay = (string)viIn.FormatoDisplay;
			ret.vdConv = viIn.FattoreConversione;
			ret.vdPreset = viIn.ValorePredefinito;
			ret.vdResto = viIn.RestoMassimo;
			ret.vdTenderLalo = viIn.ValoreMinimo;
			ret.vdHalo = viIn.ValoreMassimo;
			ret.vsClasse = viIn.Classe;
			ret.fcValidita = (byte)viIn.StatoTender;
			ret.acFlag[0] = (byte)viIn.FlagMoltiplicazione;
			ret.acFlag[1] = (byte)viIn.FlagApCassetto;
			ret.acFlag[2] = (byte)viIn.FlagPagNegativo;
			ret.acFlag[3] = (byte)viIn.FlagObbligoSubt;
			ret.acFlag[4] = (byte)viIn.FlagObbligoAmt;
			ret.acFlag[5] = (byte)viIn.FlagObbligoStringa;
			ret.acFlag[6] = (byte)viIn.FlagRestoBuoni;
			ret.acFlag[7] = (byte)viIn.FlagAssegno;
			ret.acFlag[8] = (byte)viIn.FlagTipo;
			ret.acFlag[9] = (byte)viIn.FlagObbligoCertif;
			ret.acFlag[10] = (byte)viIn.FlagObbligoValidaz;
			ret.acFlag[11] = (byte)viIn.FlagPagElettr;
			// The weekday, day of year and daylight flag of tm_db_short are left at 0, because
			// ten_dll does not carry them.
			ret.vTmShortDataInizio = new tm_db_short
			{
				tm_db_sec = viIn.tm_secInizio,
				tm_db_min = viIn.tm_minInizio,
				tm_db_hour = viIn.tm_hourInizio,
				tm_db_mday = viIn.tm_mdayInizio,
				tm_db_mon = viIn.tm_monInizio,
				tm_db_year = viIn.tm_yearInizio
			};
			ret.vTmShortDataFine = new tm_db_short
			{
				tm_db_sec = viIn.tm_secFine,
				tm_db_min = viIn.tm_minFine,
				tm_db_hour = viIn.tm_hourFine,
				tm_db_mday = viIn.tm_mdayFine,
				tm_db_mon = viIn.tm_monFine,
				tm_db_year = viIn.tm_yearFine
			};
			ret.vBitCampiGiorni = viIn.GiorniSettimana;
			return ret;
		}

		/// <summary>
		/// Converte un tender dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.ten_dll ConvertiTENDER_SysEvoToSysPc(tender dati)
		{
			API.ten_dll ret = new API.ten_dll();
			ret.Codice = dati.CodiceTender;
			ret.Descrizione = dati.DescrizioneTender;
			ret.FormatoDisplay = dati.FormatoDisplay;
			ret.FattoreConversione = dati.vdConv;
			ret.ValorePredefinito = dati.vdPreset;
			ret.RestoMassimo = dati.vdResto;
			ret.ValoreMinimo = dati.vdTenderLalo;
			ret.ValoreMassimo = dati.vdHalo;
			ret.Classe = dati.vsClasse;
			ret.StatoTender = (sbyte)dati.fcValidita;
			ret.FlagMoltiplicazione = (sbyte)dati.acFlag[0];
			ret.FlagApCassetto = (sbyte)dati.acFlag[1];
			ret.FlagPagNegativo = (sbyte)dati.acFlag[2];
			ret.FlagObbligoSubt = (sbyte)dati.acFlag[3];
			ret.FlagObbligoAmt = (sbyte)dati.acFlag[4];
			ret.FlagObbligoStringa = (sbyte)dati.acFlag[5];
			ret.FlagRestoBuoni = (sbyte)dati.acFlag[6];
			ret.FlagAssegno = (sbyte)dati.acFlag[7];
			ret.FlagTipo = (sbyte)dati.acFlag[8];
			ret.FlagObbligoCertif = (sbyte)dati.acFlag[9];
			ret.FlagObbligoValidaz = (sbyte)dati.acFlag[10];
			ret.FlagPagElettr = (sbyte)dati.acFlag[11];
			ret.tm_secInizio = dati.vTmShortDataInizio.tm_db_sec;
			ret.tm_minInizio = dati.vTmShortDataInizio.tm_db_min;
			ret.tm_hourInizio = dati.vTmShortDataInizio.tm_db_hour;
			ret.tm_mdayInizio = dati.vTmShortDataInizio.tm_db_mday;
			ret.tm_monInizio = dati.vTmShortDataInizio.tm_db_mon;
			ret.tm_yearInizio = dati.vTmShortDataInizio.tm_db_year;
			ret.tm_secFine = dati.vTmShortDataFine.tm_db_sec;
			ret.tm_minFine = dati.vTmShortDataFine.tm_db_min;
			ret.tm_hourFine = dati.vTmShortDataFine.tm_db_hour;
			ret.tm_mdayFine = dati.vTmShortDataFine.tm_db_mday;
			ret.tm_monFine = dati.vTmShortDataFine.tm_db_mon;
			ret.tm_yearFine = dati.vTmShortDataFine.tm_db_year;
			ret.GiorniSettimana = dati.vBitCampiGiorni;
			return ret;
		}

		/// <summary>
		/// Converte un modificatore dal formato SysPC al formato SysEvo
		/// </summary>
		private static modificatore ConvertiMOD_SysPcToSysEvo(API.mod_dll viIn)
		{
			modificatore ret = default(modificatore);
			ret.Inizializza();
			ret.CodiceModificatore = (string)viIn.Codice;
			// The modifier description is stored in a member named DescrizioneTender of the SysEvo
			// type; the reverse conversion reads the same member.
			ret.DescrizioneTender = (string)viIn.Descrizione;
			ret.vdHLMod[0] = viIn.ValoreMassimo;
			ret.vdHLMod[1] = viIn.ValoreMinimo;
			ret.vdPreset = viIn.PrezzoPredefinito;
			ret.vdPresetPerc = viIn.Percentuale;
			ret.vIva.adIva[0] = viIn.Iva;
			ret.vsTipo = viIn.Tipo;
			ret.vcStatoMod = (byte)viIn.Stato;
			ret.vcVolte = (byte)viIn.Ripetibile;
			ret.vcSuper = (byte)viIn.SuperaLimiti;
			ret.vcScontab = (byte)viIn.Scontabile;
			ret.vcSelet = (byte)viIn.Selettivo;
			ret.vcVidimaMod = (byte)viIn.Vidima;
			ret.vcRecur = (byte)viIn.RipetibileSuArt;
			ret.vcAzzer = (byte)viIn.AzzeraScontabili;
			ret.vTmShortDataInizio = new tm_db_short
			{
				tm_db_sec = viIn.tm_secInizio,
				tm_db_min = viIn.tm_minInizio,
				tm_db_hour = viIn.tm_hourInizio,
				tm_db_mday = viIn.tm_mdayInizio,
				tm_db_mon = viIn.tm_monInizio,
				tm_db_year = viIn.tm_yearInizio
			};
			ret.vTmShortDataFine = new tm_db_short
			{
				tm_db_sec = viIn.tm_secFine,
				tm_db_min = viIn.tm_minFine,
				tm_db_hour = viIn.tm_hourFine,
				tm_db_mday = viIn.tm_mdayFine,
				tm_db_mon = viIn.tm_monFine,
				tm_db_year = viIn.tm_yearFine
			};
			ret.vBitCampiGiorni = viIn.GiorniSettimana;
			return ret;
		}

		/// <summary>
		/// Converte un modificatore dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.mod_dll ConvertiMOD_SysEvoToSysPc(modificatore dati)
		{
			API.mod_dll ret = new API.mod_dll();
			ret.Codice = dati.CodiceModificatore;
			ret.Descrizione = dati.DescrizioneTender;
			ret.ValoreMassimo = dati.vdHLMod[0];
			ret.ValoreMinimo = dati.vdHLMod[1];
			ret.PrezzoPredefinito = dati.vdPreset;
			ret.Percentuale = dati.vdPresetPerc;
			ret.Iva = dati.vIva.adIva[0];
			ret.Tipo = dati.vsTipo;
			ret.Stato = (sbyte)dati.vcStatoMod;
			ret.Ripetibile = (sbyte)dati.vcVolte;
			ret.SuperaLimiti = (sbyte)dati.vcSuper;
			ret.Scontabile = (sbyte)dati.vcScontab;
			ret.Selettivo = (sbyte)dati.vcSelet;
			ret.Vidima = (sbyte)dati.vcVidimaMod;
			ret.RipetibileSuArt = (sbyte)dati.vcRecur;
			ret.AzzeraScontabili = (sbyte)dati.vcAzzer;
			ret.tm_secInizio = dati.vTmShortDataInizio.tm_db_sec;
			ret.tm_minInizio = dati.vTmShortDataInizio.tm_db_min;
			ret.tm_hourInizio = dati.vTmShortDataInizio.tm_db_hour;
			ret.tm_mdayInizio = dati.vTmShortDataInizio.tm_db_mday;
			ret.tm_monInizio = dati.vTmShortDataInizio.tm_db_mon;
			ret.tm_yearInizio = dati.vTmShortDataInizio.tm_db_year;
			ret.tm_secFine = dati.vTmShortDataFine.tm_db_sec;
			ret.tm_minFine = dati.vTmShortDataFine.tm_db_min;
			ret.tm_hourFine = dati.vTmShortDataFine.tm_db_hour;
			ret.tm_mdayFine = dati.vTmShortDataFine.tm_db_mday;
			ret.tm_monFine = dati.vTmShortDataFine.tm_db_mon;
			ret.tm_yearFine = dati.vTmShortDataFine.tm_db_year;
			ret.GiorniSettimana = dati.vBitCampiGiorni;
			return ret;
		}

		/// <summary>
		/// Converte un operatore dal formato SysPC al formato SysEvo
		/// </summary>
		private static operatore ConvertiOPE_SysPcToSysEvo(API.ope_dll viIn)
		{
			operatore ret = default(operatore);
			ret.Inizializza();
			ret.CodiceOperatore = (string)viIn.Codice;
			ret.DescrizioneOperatore = (string)viIn.Descrizione;
			ret.PwdOperatore = (string)viIn.Password;
			// As with the items, index 0 is the maximum and index 1 the minimum for withdrawals,
			// deposits and returns.
			ret.vdPrelievi[1] = viIn.MinimoPrelievo;
			ret.vdPrelievi[0] = viIn.MassimoPrelievo;
			ret.vdVersam[1] = viIn.MinimoVersamento;
			ret.vdVersam[0] = viIn.MassimoVersamento;
			ret.vdResiFisc[1] = viIn.MinimoResi;
			ret.vdResiFisc[0] = viIn.MassimoResi;
			ret.vsNumCass = viIn.NumeroCassetto;
			ret.vsAbiTender = viIn.ClasseTender;
			ret.vcStato = (byte)viIn.Stato;
			ret.vcAttiv = (byte)viIn.StayDown;
			ret.vcOraData = (byte)viIn.DataOra;
			ret.vcSusRec = (byte)viIn.SuspendRecall;
			ret.vcChangeTender = (byte)viIn.CambioTender;
			ret.vcDirVendita = (byte)viIn.Vendita;
			ret.vcDirModNeg = (byte)viIn.ModifNegativi;
			ret.vcDirModPos = (byte)viIn.ModifPositivi;
			ret.vcDirTender = (byte)viIn.SupLimitiTender;
			ret.vcDirFido = (byte)viIn.SupLimitiFido;
			ret.vcDeduzione = (byte)viIn.Deduzione;
			ret.vcDirOpzioni = (byte)viIn.OpzioniGenerali;
			ret.vcAccDBase = (byte)viIn.DataBase;
			ret.vcOpenCass = (byte)viIn.AperturaCassetto;
			ret.vcSupLim = (byte)viIn.SupLimitiPlu;
			ret.vcModImpara = (byte)viIn.Impara;
			ret.vcAnnPlu = (byte)viIn.AnnullamentoPlu;
			ret.vcCorrPlu = (byte)viIn.CorrezionePlu;
			ret.vcAnnTran = (byte)viIn.AnnullamentoTransazione;
			ret.vcDedAmm = (byte)viIn.TransazioneInNegativo;
			ret.vcStampa = (byte)viIn.Stampe;
			ret.vcConf = (byte)viIn.Configurazione;
			ret.vcPMode = (byte)viIn.PrezziAlternativi;
			ret.vcIndiceTender = (byte)viIn.IndiceTender;
			return ret;
		}

		/// <summary>
		/// Converte un operatore dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.ope_dll ConvertiOPE_SysEvoToSysPc(operatore dati)
		{
			API.ope_dll ret = new API.ope_dll();
			ret.Codice = dati.CodiceOperatore;
			ret.Descrizione = dati.DescrizioneOperatore;
			ret.Password = dati.PwdOperatore;
			ret.MinimoPrelievo = dati.vdPrelievi[1];
			ret.MassimoPrelievo = dati.vdPrelievi[0];
			ret.MinimoVersamento = dati.vdVersam[1];
			ret.MassimoVersamento = dati.vdVersam[0];
			ret.MinimoResi = dati.vdResiFisc[1];
			ret.MassimoResi = dati.vdResiFisc[0];
			ret.NumeroCassetto = dati.vsNumCass;
			ret.ClasseTender = dati.vsAbiTender;
			ret.Stato = (sbyte)dati.vcStato;
			ret.StayDown = (sbyte)dati.vcAttiv;
			ret.DataOra = (sbyte)dati.vcOraData;
			ret.SuspendRecall = (sbyte)dati.vcSusRec;
			ret.CambioTender = (sbyte)dati.vcChangeTender;
			ret.Vendita = (sbyte)dati.vcDirVendita;
			ret.ModifNegativi = (sbyte)dati.vcDirModNeg;
			ret.ModifPositivi = (sbyte)dati.vcDirModPos;
			ret.SupLimitiTender = (sbyte)dati.vcDirTender;
			ret.SupLimitiFido = (sbyte)dati.vcDirFido;
			ret.Deduzione = (sbyte)dati.vcDeduzione;
			ret.OpzioniGenerali = (sbyte)dati.vcDirOpzioni;
			ret.DataBase = (sbyte)dati.vcAccDBase;
			ret.AperturaCassetto = (sbyte)dati.vcOpenCass;
			ret.SupLimitiPlu = (sbyte)dati.vcSupLim;
			ret.Impara = (sbyte)dati.vcModImpara;
			ret.AnnullamentoPlu = (sbyte)dati.vcAnnPlu;
			ret.CorrezionePlu = (sbyte)dati.vcCorrPlu;
			ret.AnnullamentoTransazione = (sbyte)dati.vcAnnTran;
			ret.TransazioneInNegativo = (sbyte)dati.vcDedAmm;
			ret.Stampe = (sbyte)dati.vcStampa;
			ret.Configurazione = (sbyte)dati.vcConf;
			ret.PrezziAlternativi = (sbyte)dati.vcPMode;
			ret.IndiceTender = (sbyte)dati.vcIndiceTender;
			return ret;
		}

		/// <summary>
		/// Converte un commesso dal formato SysPC al formato SysEvo
		/// </summary>
		private static commesso ConvertiCOMMESSO_SysPcToSysEvo(API.com_dll viIn)
		{
			commesso ret = default(commesso);
			ret.Inizializza();
			ret.CodiceCommesso = (string)viIn.Codice;
			ret.DescrizioneCommesso = (string)viIn.Descrizione;
			ret.fcTipoAttivaz = (byte)viIn.Tipo;
			return ret;
		}

		/// <summary>
		/// Converte un commesso dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.com_dll ConvertiCOMMESSO_SysEvoToSysPc(commesso dati)
		{
			API.com_dll ret = new API.com_dll();
			ret.Codice = dati.CodiceCommesso;
			ret.Descrizione = dati.DescrizioneCommesso;
			ret.Tipo = (sbyte)dati.fcTipoAttivaz;
			return ret;
		}

		/// <summary>
		/// Converte un coupon dal formato SysPC al formato SysEvo
		/// </summary>
		private static coupon ConvertiCOUPON_SysPcToSysEvo(API.cou_dll viIn)
		{
			coupon ret = default(coupon);
			ret.Inizializza();
			ret.CodiceCoupon = (string)viIn.Codice;
			ret.DescrizioneCoupon = (string)viIn.Descrizione;
			ret.CodicePlu = (string)viIn.CodicePlu;
			ret.vdPreset = viIn.Prezzo;
			ret.vdIva = viIn.Iva;
			// Unlike the customer conversion, a day of 0 is not replaced here, so an expiry with
			// day 0 makes DateTime throw.
			ret.DataScadenza = new DateTime(viIn.AnnoScadenza + 1900, viIn.MeseScadenza + 1, viIn.GiornoScadenza);
			return ret;
		}

		/// <summary>
		/// Converte un coupon dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.cou_dll ConvertiCOUPON_SysEvoToSysPc(coupon dati)
		{
			API.cou_dll ret = new API.cou_dll();
			ret.Codice = dati.CodiceCoupon;
			ret.Descrizione = dati.DescrizioneCoupon;
			ret.CodicePlu = dati.CodicePlu;
			ret.Prezzo = dati.vdPreset;
			ret.Iva = dati.vdIva;
			ret.AnnoScadenza = (short)(dati.DataScadenza.Year - 1900);
			ret.MeseScadenza = (short)(dati.DataScadenza.Month - 1);
			ret.GiornoScadenza = (short)dati.DataScadenza.Day;
			return ret;
		}

		/// <summary>
		/// Converte un vuoto dal formato SysPC al formato SysEvo
		/// </summary>
		private static vuoti ConvertiVUOTI_SysPcToSysEvo(API.vuo_dll viIn)
		{
			vuoti ret = default(vuoti);
			ret.Inizializza();
			ret.CodiceVuoto = (string)viIn.Codice;
			ret.DescrizioneVuoto = (string)viIn.Descrizione;
			ret.vdPreset = viIn.Prezzo;
			return ret;
		}

		/// <summary>
		/// Converte un vuoto dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.vuo_dll ConvertiVUOTI_SysEvoToSysPc(vuoti dati)
		{
			API.vuo_dll ret = new API.vuo_dll();
			ret.Codice = dati.CodiceVuoto;
			ret.Descrizione = dati.DescrizioneVuoto;
			ret.Prezzo = dati.vdPreset;
			return ret;
		}

		/// <summary>
		/// Converte i punti cliente dal formato SysPC al formato SysEvo
		/// </summary>
		private static cli_dati ConvertiPUNTI_SysPcToSysEvo(API.punti_dll viIn)
		{
			cli_dati ret = default(cli_dati);
			ret.Inizializza();
			ret.Codice = (string)viIn.Codice;
			// A sale date is built only for a positive year, a month from 1 to 12 and a non-zero
			// day; any other input becomes DateTime.MinValue instead of throwing.
			if (viIn.AnnoVendita > 0 && viIn.MeseVendita >= 1 && viIn.MeseVendita <= 12 && viIn.GiornoVendita != 0)
				ret.vPromoCli.DataVendita = new DateTime(viIn.AnnoVendita + 1900, viIn.MeseVendita, viIn.GiornoVendita);
			else
				ret.vPromoCli.DataVendita = DateTime.MinValue;
			ret.vPromoCli.vsNumeroSct = viIn.NumeroScontrino;
			ret.vPromoCli.vdMontantePerc = viIn.MontantePercen;
			ret.vPromoCli.vdMontanteAmt = viIn.MontanteAmmont;
			ret.vPromoCli.vdVendite = viIn.Vendite;
			ret.vPromoCli.vdVenditePromo = viIn.VenditePromo;
			// The loop is fixed at three entries, so Preno must hold at least three elements or an
			// IndexOutOfRangeException is thrown.
			for (int i = 0; i <= 2; i++)
			{
				// Entries without a date are skipped and keep their initialized value.
				if (viIn.Preno[i].Data != null)
				{
					ret.vPrenoCli[i].CodiceArticolo = viIn.Preno[i].CodiceArticolo.ToString();
					// The date characters are encoded as UTF-8, so characters outside ASCII take
					// more than one byte each.
					ret.vPrenoCli[i].acData = System.Text.Encoding.UTF8.GetBytes(viIn.Preno[i].Data);
					ret.vPrenoCli[i].vlQty = viIn.Preno[i].Quantita;
				}
			}
			for (int i = 0; i < viIn.CodicePromozione.Length; i++)
			{
				if (ret.vPromoCli.ausPromozione.Length > i)
					ret.vPromoCli.ausPromozione[i] = (ushort)viIn.CodicePromozione[i];
			}
			for (int i = 0; i < viIn.PuntiAccumulati.Length; i++)
			{
				if (ret.vPromoCli.aulAccumuloBollini.Length > i)
					ret.vPromoCli.aulAccumuloBollini[i] = viIn.PuntiAccumulati[i];
			}
			for (int i = 0; i < viIn.Off_Conting.Length; i++)
			{
				if (ret.vOfferteCli.Length > i)
				{
					ret.vOfferteCli[i].vsCodOff = (short)viIn.Off_Conting[i].Codice;
					ret.vOfferteCli[i].vdRimanenza = viIn.Off_Conting[i].Rimanenza;
				}
			}
			// This second pass runs only for entries whose article code the first loop has already
			// filled; it rewrites the date bytes one character at a time into the existing buffer
			// and adds the modification flag.
			for (int i = 0; i < viIn.Preno.Length; i++)
			{
				if (ret.vPrenoCli.Length > i && !string.IsNullOrEmpty(ret.vPrenoCli[i].CodiceArticolo))
				{
					ret.vPrenoCli[i].CodiceArticolo = (string)viIn.Preno[i].CodiceArticolo;
					if (viIn.Preno[i].Data != null)
					{
						for (int j = 0; j < viIn.Preno[i].Data.Length; j++)
						{
							if (ret.vPrenoCli[i].acData.Length > j)
								ret.vPrenoCli[i].acData[j] = (byte)viIn.Preno[i].Data[j];
						}
					}
					ret.vPrenoCli[i].vcModificato = (byte)viIn.Preno[i].FlagModificato;
					ret.vPrenoCli[i].vlQty = viIn.Preno[i].Quantita;
				}
			}
			ret.vPromoCli.vulPuntaMsg = (uint)viIn.PuntatoreMsg;
			// The array reference is shared, not copied.
			ret.adForPayment = viIn.CampiSuppl;
			return ret;
		}

		/// <summary>
		/// Converte i punti cliente dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.punti_dll ConvertiPUNTI_SysEvoToSysPc(cli_dati dati)
		{
			API.punti_dll ret = default(API.punti_dll);
			ret.Codice = dati.Codice;
			// The year is stored as a signed byte counted from 1900. DateTime.MinValue (year 1)
			// gives -1899, which does not fit and wraps around to an unrelated value; the month is
			// written 1-based, not month - 1.
			ret.AnnoVendita = (sbyte)(dati.vPromoCli.DataVendita.Year - 1900);
			ret.MeseVendita = (sbyte)dati.vPromoCli.DataVendita.Month;
			ret.GiornoVendita = (sbyte)dati.vPromoCli.DataVendita.Day;
			ret.NumeroScontrino = dati.vPromoCli.vsNumeroSct;
			ret.MontantePercen = dati.vPromoCli.vdMontantePerc;
			ret.MontanteAmmont = dati.vPromoCli.vdMontanteAmt;
			ret.Vendite = dati.vPromoCli.vdVendite;
			ret.VenditePromo = dati.vPromoCli.vdVenditePromo;
			ret.CodicePromozione = new short[3];
			for (int i = 0; i < dati.vPromoCli.ausPromozione.Length; i++)
			{
				if (ret.CodicePromozione.Length > i)
					ret.CodicePromozione[i] = (short)dati.vPromoCli.ausPromozione[i];
			}
			ret.PuntiAccumulati = new uint[3];
			// Exactly three accrued point values are read, so a shorter SysEvo array throws.
			for (int i = 0; i < ret.PuntiAccumulati.Length; i++)
				ret.PuntiAccumulati[i] = dati.vPromoCli.aulAccumuloBollini[i];
			ret.Off_Conting = new API.Off_cont[30];
			for (int i = 0; i < dati.vOfferteCli.Length; i++)
			{
				if (ret.Off_Conting.Length > i)
				{
					ret.Off_Conting[i].Codice = dati.vOfferteCli[i].vsCodOff;
					ret.Off_Conting[i].Rimanenza = dati.vOfferteCli[i].vdRimanenza;
				}
			}
			ret.Preno = new API.Prenotazione[3];
			for (int i = 0; i < dati.vPrenoCli.Length; i++)
			{
				if (ret.Preno.Length > i)
				{
					ret.Preno[i].CodiceArticolo = dati.vPrenoCli[i].CodiceArticolo;
					for (int j = 0; j < dati.vPrenoCli[i].acData.Length; j++)
					{
						// The output array is created on the first byte with the full source
						// length; the SizeConst of 3 in Prenotazione still cuts it to three
						// characters when it is marshalled.
						if (ret.Preno[i].Data == null || ret.Preno[i].Data.Length < dati.vPrenoCli[i].acData.Length)
							ret.Preno[i].Data = new char[dati.vPrenoCli[i].acData.Length];
						ret.Preno[i].Data[j] = (char)dati.vPrenoCli[i].acData[j];
					}
					ret.Preno[i].FlagModificato = (sbyte)dati.vPrenoCli[i].vcModificato;
					ret.Preno[i].Quantita = dati.vPrenoCli[i].vlQty;
				}
			}
			ret.PuntatoreMsg = (int)dati.vPromoCli.vulPuntaMsg;
			ret.CampiSuppl = dati.adForPayment;
			return ret;
		}

		/// <summary>
		/// Converte una promozione dal formato SysPC al formato SysEvo
		/// </summary>
		private static promo ConvertiPROMOZIONI_SysPcToSysEvo(API.promo_dll viIn)
		{
			promo ret = default(promo);
			ret.Inizializza();
			ret.vsCodPromo = viIn.CodicePromo;
			ret.Descrizione = (string)viIn.Descrizione;
			// All three dates use the year - 1900 and zero-based month encoding, with no guard for
			// a day of 0, so an empty record throws here.
			ret.DataInizio = new DateTime(viIn.AnnoInizio + 1900, viIn.MeseInizio + 1, viIn.GiornoInizio);
			ret.DataFine = new DateTime(viIn.AnnoFine + 1900, viIn.MeseFine + 1, viIn.GiornoFine);
			ret.DataRitiro = new DateTime(viIn.AnnoRitiro + 1900, viIn.MeseRitiro + 1, viIn.GiornoRitiro);
			return ret;
		}

		/// <summary>
		/// Converte una promozione dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.promo_dll ConvertiPROMOZIONI_SysEvoToSysPc(promo dati)
		{
			API.promo_dll ret = new API.promo_dll();
			ret.CodicePromo = dati.vsCodPromo;
			ret.Descrizione = dati.Descrizione;
			ret.AnnoInizio = (short)(dati.DataInizio.Year - 1900);
			ret.MeseInizio = (short)(dati.DataInizio.Month - 1);
			ret.GiornoInizio = (short)dati.DataInizio.Day;
			ret.AnnoFine = (short)(dati.DataFine.Year - 1900);
			ret.MeseFine = (short)(dati.DataFine.Month - 1);
			ret.GiornoFine = (short)dati.DataFine.Day;
			ret.AnnoRitiro = (short)(dati.DataRitiro.Year - 1900);
			ret.MeseRitiro = (short)(dati.DataRitiro.Month - 1);
			ret.GiornoRitiro = (short)dati.DataRitiro.Day;
			return ret;
		}

		/// <summary>
		/// Converte un gruppo dal formato SysPC al formato SysEvo
		/// </summary>
		private static gruppo ConvertiGRUPPI_SysPcToSysEvo(API.gru_dll viIn)
		{
			gruppo ret = default(gruppo);
			ret.Inizializza();
			ret.Codice = (string)viIn.Codice;
			ret.Descrizione = (string)viIn.Descrizione;
			ret.Categoria = (string)viIn.Categ;
			return ret;
		}

		/// <summary>
		/// Converte un gruppo dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.gru_dll ConvertiGRUPPI_SysEvoToSysPc(gruppo dati)
		{
			API.gru_dll ret = new API.gru_dll();
			ret.Codice = dati.Codice;
			ret.Descrizione = dati.Descrizione;
			ret.Categ = dati.Categoria;
			return ret;
		}

		/// <summary>
		/// Converte una categoria dal formato SysPC al formato SysEvo
		/// </summary>
		private static categoria ConvertiCATEGORIA_SysPcToSysEvo(API.cat_dll viIn)
		{
			categoria ret = default(categoria);
			ret.Inizializza();
			ret.Codice = (string)viIn.Codice;
			ret.Descrizione = (string)viIn.Descrizione;
			return ret;
		}

		/// <summary>
		/// Converte una categoria dal formato SysEvo al formato SysPC
		/// </summary>
		private static API.cat_dll ConvertiCATEGORIA_SysEvoToSysPc(categoria dati)
		{
			API.cat_dll ret = new API.cat_dll();
			ret.Codice = dati.Codice;
			ret.Descrizione = dati.Descrizione;
			return ret;
		}
		#endregion

		#region FUNZIONI API
		/// <summary>
		/// Costruzione chiave: non gestita
		/// </summary>
		public static int DllKeyBuild([MarshalAs(UnmanagedType.Struct)] ref object viIn)
		{
			// Always fails with GENERR_DB, whatever the input, and writes nothing to the log.
			return (int)RisultatiDLL.GENERR_DB;
		}

		/// <summary>
		/// Controllo di integrita' della base dati, seguito dalla compattazione se il controllo e' andato a buon fine
		/// </summary>
		public static int DllDbCheck([MarshalAs(UnmanagedType.Struct)] object pvDizionario)
		{
			string errore = string.Empty;
			// The path is read again from the configuration instead of the one given to _db at
			// startup, so an edit made in between points the check at a different file.
			int ret = _db.IntegrityCheeck(PathDbFromCfg(), ref errore);
			// Compaction runs only after a successful check; its own error text is discarded and
			// the check result is what gets returned.
			if (ret == (int)RisultatiDLL.DLL_OK_DB)
			{
				_db.ShrinkDB(PathDbFromCfg(), ref errore);
			}
			return ret;
		}

		/// <summary>
		/// Gestione promozioni clienti
		/// </summary>
		public static int DllPromocli(short vsImpostaPromo, short vsTipoOper, short vsDeleteTotal, short vsOldPromo, short vsSommaPunti)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				ret = _db.PromoCli(PathDbFromCfg(), _db.PathFileListaCliDat, vsImpostaPromo, vsTipoOper, vsDeleteTotal, vsOldPromo, vsSommaPunti, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		/// <summary>
		/// Conta i record dell'archivio richiesto
		/// </summary>
		public static int DllContaRec(int viTipoFile)
		{
			// Returns the number of records, not a status code: on failure the error is logged and
			// 0 is returned, so the caller cannot tell an error from an empty archive.
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			int numRecord = 0;
			string errore = string.Empty;
			switch (viTipoFile)
			{
				case (int)ArchiviContarec.Plu:
				// The item count is also used for modified items; no separate count exists for
				// them.
				case (int)ArchiviContarec.PluModif:
					ret = _db.ContaPlu(ref numRecord, ref errore);
					break;
				case (int)ArchiviContarec.Reparti:
					ret = _db.ContaReparti(ref numRecord, ref errore);
					break;
				case (int)ArchiviContarec.Offerte:
					ret = _db.ContaOfferte(ref numRecord, ref errore);
					break;
				case (int)ArchiviContarec.Clienti:
					ret = _db.ContaCli(ref numRecord, ref errore);
					break;
			}
			if (ret != (int)RisultatiDLL.DLL_OK_DB)
			{
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
			}
			return numRecord;
		}

		/// <summary>
		/// Apertura della base dati
		/// </summary>
		public static int OpenDbase()
		{
			// The 90 passed here must match the value used to build _db; neither is explained in
			// the code shown.
			return _db.ApriDB(PathDbFromCfg(), false, 90);
		}

		/// <summary>
		/// Chiusura della base dati
		/// </summary>
		public static int CloseDbase()
		{
			return _db.ChiudiDB();
		}

		#region PLU
		public static int DllReadPlu([In, Out] ref API.plu_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				plu dati = default(plu);
				// KEYNOTFOUND_DB is an expected result and is not logged; any other error is.
				ret = _db.ReadPlu(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				// The record is converted even when the read fails, so on a missing key the caller
				// gets back whatever the empty SysEvo record converts to, or GENERR_DB if the
				// conversion throws.
				viIn = ConvertiPLU_SysEvoToSysPC(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		/// <summary>
		/// viCreaPluModif is not used.
		/// </summary>
		public static int DllInsertPlu(ref API.plu_dll viIn, int viCreaPluModif)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				plu dati = ConvertiPLU_SysPcToSysEvo(viIn);
				// Only one barcode is written, using the item code itself as its EAN.
				List<EANPlu> listaEan = new List<EANPlu>();
				listaEan.Add(new EANPlu
				{
					CodiceART = dati.CodiceArticolo,
					CodiceEAN = dati.CodiceArticolo,
					DescrizioneEAN = dati.DescrizioneArticolo,
					FlagPrezzoObbligatorio = dati.acFlag[0],
					FlagEan2 = dati.acFlag[7],
					NumeroDecimali = dati.vsNumMolt,
					NumeroMoltiplicazioni = dati.vsMaxMolt
				});
				ret = _db.WritePlu(dati, listaEan, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanPlu(ref API.plu_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				plu dati = default(plu);
				// Any value other than CIRCOLARE, not only NON_CIRCOLARE, means a non-circular
				// scan.
				bool circolare = (viCircolare == CIRCOLARE);
				// An unrecognized direction keeps the default of a forward scan.
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanPlu(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					// Reaching the end of the scan is a normal outcome and is not logged.
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiPLU_SysEvoToSysPC(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeletePlu(ref API.plu_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				plu dati = ConvertiPLU_SysPcToSysEvo(viIn);
				ret = _db.DeletePlu(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region REPARTI
		public static int DllReadReparto(ref API.rep_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				reparto dati = default(reparto);
				ret = _db.ReadReparto(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				// Only here is the caller's structure replaced just on success; the other read
				// methods overwrite it in every case.
				if (ret == (int)RisultatiDLL.DLL_OK_DB)
				{
					viIn = ConvertiREPARTO_SysEvoToSysPc(dati);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertReparto(ref API.rep_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				reparto dati = ConvertiREPARTO_SysPcToSysEvo(viIn);
				ret = _db.WriteReparto(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteReparto(ref API.rep_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				reparto dati = ConvertiREPARTO_SysPcToSysEvo(viIn);
				ret = _db.DeleteReparto(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanReparti(ref API.rep_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				reparto dati = default(reparto);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanReparto(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiREPARTO_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region IVA
		public static int DllScanIva(ref API.iva_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				iva dati = default(iva);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanIva(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiALIQUOTA_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertIva(ref API.iva_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				iva dati = ConvertiALIQUOTA_SysPcToSysEvo(viIn);
				ret = _db.WriteIva(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		/// <summary>
		/// Cancellazione di tutte le aliquote: non gestita
		/// </summary>
		public static int DllDeleteAllIva()
		{
			CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, "METODO NON IMPLEMENTTO : 'DllDeleteAllIva'");
			return (int)RisultatiDLL.GENERR_DB;
		}

		public static int DllDeleteIva(ref API.iva_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				iva dati = ConvertiALIQUOTA_SysPcToSysEvo(viIn);
				ret = _db.DeleteIva(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region OFFERTE
		public static int DllReadOfferta(ref API.off_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				offerta dati = default(offerta);
				// The offer is looked up by its numeric code turned into text, not by an object
				// key.
				ret = _db.ReadOfferta(dbInterface.TipoRicerca.Codice, viIn.CodiceOfferta.ToString(), ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiOFFERTA_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		/// <summary>
		/// viCreaOffModif is not used, and 0 is always passed to WriteOfferta.
		/// </summary>
		public static int DllInsertOfferta(ref API.off_dll viIn, int viCreaOffModif)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				offerta dati = ConvertiOFFERTA_SysPcToSysEvo(viIn);
				ret = _db.WriteOfferta(dati, 0, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanOfferta(ref API.off_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				offerta dati = default(offerta);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanOfferta(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiOFFERTA_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteOfferta(ref API.off_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				offerta dati = ConvertiOFFERTA_SysPcToSysEvo(viIn);
				ret = _db.DeleteOfferta(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region CLIENTI
		public static int DllReadCliente(ref API.cli_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cliente dati = default(cliente);
				// The requested code is saved before the read so it can be put back afterwards;
				// the conversion would otherwise replace it with the code from the database
				// record.
				string codice = (string)viIn.Codice;
				ret = _db.ReadCliente(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCLIENTE_SysEvoToSysPc(dati);
				// il codice richiesto viene restituito invariato
				viIn.Codice = codice;
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertCliente(ref API.cli_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cliente dati = ConvertiCLIENTE_SysPcToSysEvo(viIn);
				// registra i livelli cliente mancanti
				for (int i = 0; i < viIn.TipoCliente.Length; i++)
				{
					if (viIn.TipoCliente[i] != 0)
					{
						ClusterFid cluster = new ClusterFid
						{
							CodiceCluster = viIn.TipoCliente[i],
							Descrizione = "CLUSTER " + viIn.TipoCliente[i].ToString()
						};
						ret = _db.WriteLivelloCliIfNotExist(cluster, ref errore);
						if (ret != (int)RisultatiDLL.DLL_OK_DB)
							break;
					}
				}
				// The customer is written together with a single card whose number is the customer
				// code.
				if (ret == (int)RisultatiDLL.DLL_OK_DB)
				{
					List<TESSERAFid> tessere = new List<TESSERAFid>();
					tessere.Add(new TESSERAFid
					{
						CodiceCliente = dati.Codice,
						CognomeRagSoc = dati.RagSoc,
						Nome = string.Empty,
						CodiceTessera = dati.Codice,
						DataScadenza = dati.DataScadenza,
						vcStatoTessera = dati.vcStatoCliente
					});
					ret = _db.WriteCliente(dati, tessere, ref errore);
				}
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanCliente(ref API.cli_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cliente dati = default(cliente);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanCliente(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCLIENTE_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteCliente(ref API.cli_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cliente dati = ConvertiCLIENTE_SysPcToSysEvo(viIn);
				ret = _db.DeleteCliente(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region TENDER
		public static int DllReadTender(ref API.ten_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				tender dati = default(tender);
				ret = _db.ReadTender(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiTENDER_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertTender(ref API.ten_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				tender dati = ConvertiTENDER_SysPcToSysEvo(viIn);
				ret = _db.WriteTender(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanTender(ref API.ten_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				tender dati = default(tender);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanTender(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiTENDER_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteTender(ref API.ten_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				tender dati = ConvertiTENDER_SysPcToSysEvo(viIn);
				ret = _db.DeleteTender(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region MODIFICATORI
		public static int DllReadModif(ref API.mod_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				modificatore dati = default(modificatore);
				ret = _db.ReadModificatore(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiMOD_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertModif(ref API.mod_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				modificatore dati = ConvertiMOD_SysPcToSysEvo(viIn);
				ret = _db.WriteModificatore(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanModif(ref API.mod_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				modificatore dati = default(modificatore);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanModificatore(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiMOD_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteModif(ref API.mod_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				modificatore dati = ConvertiMOD_SysPcToSysEvo(viIn);
				ret = _db.DeleteModificatore(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region OPERATORI
		public static int DllReadOperator(ref API.ope_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				operatore dati = default(operatore);
				ret = _db.ReadOperatore(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiOPE_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertOperator(ref API.ope_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				operatore dati = ConvertiOPE_SysPcToSysEvo(viIn);
				ret = _db.WriteOperatore(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanOperator(ref API.ope_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				operatore dati = default(operatore);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanOperatore(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiOPE_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteOperator(ref API.ope_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				operatore dati = ConvertiOPE_SysPcToSysEvo(viIn);
				ret = _db.DeleteOperatore(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region COMMESSI
		public static int DllReadCommesso(ref API.com_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				commesso dati = default(commesso);
				ret = _db.ReadCommesso(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCOMMESSO_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertCommesso(ref API.com_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				commesso dati = ConvertiCOMMESSO_SysPcToSysEvo(viIn);
				ret = _db.WriteCommesso(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanCommessi(ref API.com_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				commesso dati = default(commesso);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanCommesso(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCOMMESSO_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteCommesso(ref API.com_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				commesso dati = ConvertiCOMMESSO_SysPcToSysEvo(viIn);
				ret = _db.DeleteCommesso(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region COUPON
		public static int DllReadCoupon(ref API.cou_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				coupon dati = default(coupon);
				ret = _db.ReadCoupon(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCOUPON_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertCoupon(ref API.cou_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				coupon dati = ConvertiCOUPON_SysPcToSysEvo(viIn);
				ret = _db.WriteCoupon(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanCoupon(ref API.cou_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				coupon dati = default(coupon);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanCoupon(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCOUPON_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteCoupon(ref API.cou_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				coupon dati = ConvertiCOUPON_SysPcToSysEvo(viIn);
				ret = _db.DeleteCoupon(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region VUOTI
		public static int DllReadVuoto(ref API.vuo_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				vuoti dati = default(vuoti);
				ret = _db.ReadVuoto(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiVUOTI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertVuoto(ref API.vuo_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				vuoti dati = ConvertiVUOTI_SysPcToSysEvo(viIn);
				ret = _db.WriteVuoto(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanVuoti(ref API.vuo_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				vuoti dati = default(vuoti);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanVuoto(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiVUOTI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteVuoto(ref API.vuo_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				vuoti dati = ConvertiVUOTI_SysPcToSysEvo(viIn);
				ret = _db.DeleteVuoto(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region PUNTI
		public static int DllReadPunti(ref API.punti_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cli_dati dati = default(cli_dati);
				ret = _db.ReadPunti(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiPUNTI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertPunti(ref API.punti_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cli_dati dati = ConvertiPUNTI_SysPcToSysEvo(viIn);
				ret = _db.WritePunti(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanPunti(ref API.punti_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cli_dati dati = default(cli_dati);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanPunti(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiPUNTI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeletePunti(ref API.punti_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				cli_dati dati = ConvertiPUNTI_SysPcToSysEvo(viIn);
				ret = _db.DeletePunti(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region PROMOZIONI
		public static int DllReadPromozione(ref API.promo_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				promo dati = default(promo);
				// Convert.ToString is used so that the short code becomes the text key for the
				// lookup.
				ret = _db.ReadPromozione(dbInterface.TipoRicerca.Codice, Convert.ToString(viIn.CodicePromo), ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiPROMOZIONI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertPromozione(ref API.promo_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				promo dati = ConvertiPROMOZIONI_SysPcToSysEvo(viIn);
				ret = _db.WritePromozione(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanPromozioni(ref API.promo_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				promo dati = default(promo);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanPromozione(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiPROMOZIONI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeletePromozione(ref API.promo_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				promo dati = ConvertiPROMOZIONI_SysPcToSysEvo(viIn);
				ret = _db.DeletePromozione(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region GRUPPI
		public static int DllReadGruppo(ref API.gru_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				gruppo dati = default(gruppo);
				ret = _db.ReadGruppo(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiGRUPPI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertGruppo(ref API.gru_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				gruppo dati = ConvertiGRUPPI_SysPcToSysEvo(viIn);
				ret = _db.WriteGruppo(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteGruppo(ref API.gru_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				gruppo dati = ConvertiGRUPPI_SysPcToSysEvo(viIn);
				ret = _db.DeleteGruppo(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanGruppi(ref API.gru_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				gruppo dati = default(gruppo);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanGruppo(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiGRUPPI_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#region CATEGORIE
		public static int DllReadCategoria(ref API.cat_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				categoria dati = default(categoria);
				ret = _db.ReadCategoria(dbInterface.TipoRicerca.Codice, (string)viIn.Codice, ref dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCATEGORIA_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllInsertCategoria(ref API.cat_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				categoria dati = ConvertiCATEGORIA_SysPcToSysEvo(viIn);
				ret = _db.WriteCategoria(dati, ref errore);
				if (ret != (int)RisultatiDLL.DLL_OK_DB)
				{
					CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllDeleteCategoria(ref API.cat_dll viIn)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				categoria dati = ConvertiCATEGORIA_SysPcToSysEvo(viIn);
				ret = _db.DeleteCategoria(dati, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}

		public static int DllScanCategorie(ref API.cat_dll viIn, int viCircolare, int viDirezione)
		{
			int ret = (int)RisultatiDLL.DLL_OK_DB;
			try
			{
				string errore = string.Empty;
				categoria dati = default(categoria);
				bool circolare = (viCircolare == CIRCOLARE);
				dbInterface.DirezioneScan direzione = dbInterface.DirezioneScan.Avanti;
				switch (viDirezione)
				{
					case ULTIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Ultimo;
						break;
					case PRIMO_RECORD:
						direzione = dbInterface.DirezioneScan.Primo;
						break;
					case SCAN_AVANTI:
						direzione = dbInterface.DirezioneScan.Avanti;
						break;
					case SCAN_INDIETRO:
						direzione = dbInterface.DirezioneScan.Indietro;
						break;
				}
				ret = _db.ScanCategoria(ref dati, circolare, direzione, ref errore);
				switch (ret)
				{
					case (int)RisultatiDLL.DLL_OK_DB:
					case (int)RisultatiDLL.KEYNOTFOUND_DB:
					case (int)RisultatiDLL.SCANEOF_DB:
						break;
					default:
						CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, errore);
						break;
				}
				viIn = ConvertiCATEGORIA_SysEvoToSysPc(dati);
			}
			catch (Exception ex)
			{
				ret = (int)RisultatiDLL.GENERR_DB;
				CommonElement.ScriviLog(dbInterface.PATHFILE_LOG, ex.ToString());
			}
			return ret;
		}
		#endregion

		#endregion

		#region ENUMERATI C#
		/// <summary>
		/// 0 means success. The codes from 1000 up are added by this library, and those from 1100
		/// up report a database state rather than an error. The numeric values are part of the
		/// contract with the callers.
		/// </summary>
		public enum RisultatiDLL
		{
			// Valori sinistri restituiti da tutte le funzioni API

			/// <summary>
			/// FUNZIONE CORRETTAMENTE ESEGUITA
			/// </summary>
			DLL_OK_DB					= 0,
			/// <summary>
			/// CODICE IVA INESISTENTE
			/// </summary>
			NO_IVA_DB					= 1,
			/// <summary>
			/// CODICE OFFERTA INESISTENTE
			/// </summary>
			NO_OFFERTA_DB				= 2,
			/// <summary>
			/// CODICE PLU INESISTENTE
			/// </summary>
			NO_PLU_DB					= 3,
			/// <summary>
			/// CODICE VUOTO INESISTENTE
			/// </summary>
			NO_VUOTO_DB					= 4,
			/// <summary>
			/// CODICE CLIENTE INESISTENTE
			/// </summary>
			NO_CLIENTE_DB				= 5,
			/// <summary>
			/// ERRORE GENERICO	
			/// </summary>
			GENERR_DB					= 6,
			/// <summary>
			/// ERRORE CHIAVE PLU NON TROVATA, PER LA LETTURA DELLA CHIAVE DATA
			/// </summary>
			KEYNOTFOUND_DB				= 7,
			/// <summary>
			/// CODICE IVA GIA' ESISTENTE
			/// </summary>
			IVA_DUPL_DB					= 8,
			/// <summary>
			/// CONNESSIONE DATABASE ERRATA	
			/// </summary>
			CONNESSIONE_DB				= 9,
			/// <summary>
			/// ERRORE DI UN PARAMETRO PASSATO ALLE FUNZIONI	
			/// </summary>
			PARAMERR_DB					= 10,
			UNDRFLOWPAGE_DB				= 11,
			OVRFLOWPAGE_DB				= 12,
			/// <summary>
			/// ERRORE CODICE TENDER INESISTENTE	
			/// </summary>
			NO_TENDER_DB				= 13,
			TENDERCONN_DB				= 14,
			/// <summary>
			/// ERRORE ID ERRATO DURANTE LA FUNZIONE DI SCAN	
			/// </summary>
			ENDOFSET_DB					= 15,
			NORECPLU_DB					= 16,
			/// <summary>
			/// ERRORE CONNESSIONE DATABASE	
			/// </summary>
			NO_CONNESSIONE_DB			= 17,
			/// <summary>
			/// FINE FILE RAGGIUNTO		
			/// </summary>
			SCANEOF_DB					= 18,
			/// <summary>
			/// INIZIO FILE RAGGIUNTO		
			/// </summary>
			SCANTOF_DB					= 19,
			/// <summary>
			/// ERRORE FALLITA LA LETTURA PER PROBLEMI DI INDICI
			/// </summary>
			ACCESS_DENIED_DB			= 20,
			/// <summary>
			/// ERRORE CODICE PLU ANCORA REFERENZIATO		
			/// </summary>
			PLU_CONNESSO_DB				= 21,
			ERR_IVA_LINK				= 22,
			/// <summary>
			/// ERRORE ARTICOLO CONNESSO A GRUPPO	
			/// </summary>
			GRUPPO_CONNESSO_DB			= 23,
			/// <summary>
			/// ERRORE ARTICOLO CONNESSO A CATEGORIA	
			/// </summary>
			CATEGORIA_CONNESSO_DB		= 24,
			/// <summary>
			/// ERRORE ARTICOLO CONNESSO A REPARTO	
			/// </summary>
			REPARTO_CONNESSO_DB			= 25,
			/// <summary>
			/// ERRORE ASSOCIAZIONE REPARTO-PLU IMPOSSIBILE = CODICE REPARTO INESISTENTE		
			/// </summary>
			NO_REP_TOCONNECT_DB			= 26,
			/// <summary>
			/// ERRORE CODICE REPARTO INESISTENTE	
			/// </summary>
			REPNOTFOUND_DB				= 27,
			/// <summary>
			/// ERRORE CODICE REPARTO NON INSERITO	
			/// </summary>
			REPDEFNOTFOUND_DB			= 28,
			/// <summary>
			/// ERRORE CODICE ALIQUOTA IVA INESISTENTE	
			/// </summary>
			IVANOTFOUND_DB				= 29,
			/// <summary>
			/// ERRORE CODICE CATEGORIA INESISTENTE	
			/// </summary>
			NO_CATEG_DB					= 30,
			/// <summary>
			/// ERRORE CODICE GRUPPO INESISTENTE	
			/// </summary>
			NO_GROUP_DB					= 31,
			/// <summary>
			/// ERRORE CODICE INTERNO INESISTENTE	
			/// </summary>
			NO_INTCODE_DB				= 32,
			/// <summary>
			/// ERRORE NUMERO MOLTIPLICAZIONI SPECIFICATO DALLA BILANCIA
			/// </summary>
			ERR_NUM_MULT_SCALE_DB		= 33,
			/// <summary>
			/// ERRORE NUMERO DECIMALI SPECIFICATO DALLA BILANCIA
			/// </summary>
			ERR_NUM_DEC_SCALE_DB		= 34,
			/// <summary>
			/// ERRORE OBBLIGO PESO IL CODICE LETTO E' DI TIPO PLU-PESATO
			/// </summary>
			ERR_OBBL_PESO_SCALE_DB		= 35,
			/// <summary>
			/// ERRORE IMPOSSIBILE INSERIRE EAN2 SPECIFICATO DALLA BILANCIA
			/// </summary>
			ERR_EAN2_SCALE_DB			= 36,
			/// <summary>
			/// ERRORE IMPOSSIBILE CODICE VUOTO SPECIFICATO DALLA BILANCIA
			/// </summary>
			ERR_VUOTO_SCALE_DB			= 37,

			/// <summary>
			/// ERRORE OFFERTA COL MEDESIMO NUMERO DELLE VOLTE DELLA CASUALITA'
			/// </summary>
			VOLTECASO_DB_ERR			= 100,
			/// <summary>
			/// ERRORE OFFERTA COL MEDESIMO HALO E LALO
			/// </summary>
			HALOLALO_DB_ERR				= 101,
			/// <summary>
			/// ERRORE OFFERTA DESCRIZIONE INESISTENTE
			/// </summary>
			DESCR_DB_ERR				= 102,
			/// <summary>
			/// ERRORE OFFERTA PARAMETRO SOTT-TRANSAZIONE NON IMPOSTATO
			/// </summary>
			SOGLIASUBT_DB_ERR			= 103,
			/// <summary>
			/// ERRORE OFFERTA NUMERO DELLE VOLTE INESISTENTE
			/// </summary>
			VOLTE_DB_ERR				= 104,
			/// <summary>
			/// ERRORE OFFERTA CUMULO SU OFFERTA
			/// </summary>
			CUMULO_SU_OFF				= 105,
			/// <summary>
			/// ERRORE OFFERTA PLU INESISTENTE
			/// </summary>
			NOCODPLU_DB_ERR				= 106,
			/// <summary>
			/// ERRORE OFFERTA CODICE ARTICOLO INESISTENTE
			/// </summary>
			CODPLU_DB_ERR				= 107,
			/// <summary>
			/// ERRORE OFFERTA EFFETTO NON IMPOSTATO
			/// </summary>
			VALEFF_DB_ERR				= 108,
			/// <summary>
			/// ERRORE OFFERTA PARAMETRO COUPON INESISTENTE
			/// </summary>
			CODCOUP_DB_ERR				= 109,
			/// <summary>
			/// ERRORE OFFERTA SOGLIA PREVISTA DALL'EFFETTO NON IMPOSTATA 
			/// </summary>
			SOGLIA_DB_ERR				= 110,
			/// <summary>
			/// ERRORE OFFERTA NUMERO DI PREZZI ALTERNATIVI PREVISTI DALL'EFFETTO NON IMPOSTATO 
			/// </summary>
			PREZZIALT_DB_ERR			= 111,
			/// <summary>
			/// ERRORE OFFERTA CASUALITA' NON AMMESSA
			/// </summary>
			CASO_DB_ERR					= 112,
			/// <summary>
			/// ERRORE OFFERTA INCONGRUENZA DATE  INIZIALE E FINALE
			/// </summary>
			DATAFINE_DB_ERR				= 113,
			/// <summary>
			/// ERRORE OFFERTA NUM MASSIMO VUOTI PER PLU PESATO
			/// </summary>
			VUOTO_MAXM_DB_ERR			= 114,
			/// <summary>
			/// ERRORE OFFERTA NUM MINIMO VUOTI PER PLU PESATO
			/// </summary>
			VUOTO_NUMM_DB_ERR			= 115,
			/// <summary>
			/// ERRORE OFFERTA FATTORE CONVERSIONE PER PLU PESATO
			/// </summary>
			FAT_CONV_DB_ERR				= 116,
			/// <summary>
			/// ERRORE OFFERTA PARAMETRO MOLTIPLICATIVO PREVISTO DALL'EFFETTO NON IMPOSTATO
			/// </summary>
			OFF_MOLT_DB_ERR				= 117,
			/// <summary>
			/// ERRORE OFFERTA PARAMETRO MOLTIPLICATIVO EAN2 NON IMPOSTATO
			/// </summary>
			EAN2_MOLT_DB_ERR			= 118,
			/// <summary>
			/// ERRORE OFFERTA CODICE OPERATORE INESISTENTE
			/// </summary>
			COD_OPERAT_DB_ERR			= 119,
			/// <summary>
			/// ERRORE OFFERTA CODICE CLIENTE INESISTENTE
			/// </summary>
			COD_CLI_DB_ERR				= 120,
			/// <summary>
			/// AVVISO OFFERTA DI TIPO OFF5 ASSOCIATA AD UN EAN2
			/// </summary>
			OFF5_EAN2_DB_ERR			= 122,
			/// <summary>
			/// ERRORE OFFERTA EFFETTO INESISTENTE NELLA STRUTTURA DEGLI EFFETTI PREVISTI DALLA TIPOLOGIA DI OFFERTA USATA	
			/// </summary>
			EFT_DB_ERR					= 137,
			/// <summary>
			/// ERRORE OFFERTA NUMERO DI SOGLIE NON PREVISTO
			/// </summary>
			SOGLIANUM_DB_ERR			= 138,
			/// <summary>
			/// ERRORE OFFERTA NON RIENTRA NEL RANGE DATE VALIDE
			/// </summary>
			DATARANGE_DB_ERR			= 142,
			/// <summary>
			/// OFFERTA VALORE PLU MAGGIORE DELLA SOGLIA DI VENDITA SELETTIVA
			/// </summary>
			VEND_NO_BLOC_DB_ERR			= 144,
			/// <summary>
			/// OFFERTA PROMOZIONE NON ESISTENTE
			/// </summary>
			PROMONOTF_DB_ERR			= 145,
			/// <summary>
			/// MANCATA GENERAZIONE PROMOZIONE!!!
			/// </summary>
			MANCAPROMO_DB_ERR			= 146,
			/// <summary>
			/// GENERICO ERRORE LETTURA FILE PROMOZIONI IN EVOLUTION
			/// </summary>
			PROMO_FILE_ERR				= 147,
			/// <summary>
			/// RENDITA BOLLINI NULLA PER IL REGALO SELEZIONATO
			/// </summary>
			NO_RENDITA_COSTO_DB_ERR		= 148,
			/// <summary>
			/// ERRORE NODO PROMOZIONE NON CONNESSO AD ALCUN NODO PIANO (PROMOZIONE NON PIANIFICATA BE)
			/// </summary>
			PROMO_CONN_ERR				= 149,
			/// <summary>
			/// ERRORE NODO PROMOZIONE GESTITO EXTRA BE PER CUI NON VIENE SALVATO
			/// </summary>
			PROMO_NONSALV_ERR			= 150,
			/// <summary>
			/// MANCANZA DI SCATTO RITARDATO OFFERTE CONTIGENTATE
			/// </summary>
			RITARDOOFF_DB_ERR			= 151,
			MULTISOGLIACAUSA_ERR		= 152,
			/// <summary>
			/// SALVATAGGIO ANAGRAFICA PLU' PESATI SENZA ANCORA IL NUMERO DI MOLTIPLICAZIONI O NUMERO DI DECIMALI 
			/// </summary>
			ER_PLUMESE_DB				= 153,
			/// <summary>
			/// ERRORE PROMOZIONE TIPO0 NO CLIENTE ESTRATTO
			/// </summary>
			CLIEXT_NOFIND_DB_ERR		= 154,
			FORN_NOT_FOUND				= 155,
			PLUBCRDISALL_DB				= 156,
			/// <summary>
			/// ERRORE CODICE TENDER INESISTENTE	
			/// </summary>
			CODTEN_DB_ERR				= 157,

			// CARD
			/// <summary>
			/// ERRORE ID FID NON TROVATO DALLA LETTURA		
			/// </summary>
			CLIFID_NOTFOUND				= 180,

			//VALORI AGGIUNTI DALLA LIBRERIA DLL SYSPC 

			/// <summary>
			/// FUNZIONE ERRATA 
			/// </summary>
			DLL_ERR_DB					= 1000,
			/// <summary>
			/// ERRORE APERTURA
			/// </summary>
			DLL_ERROPEN_DB				= 1001,
			DLL_ERRFILECFG_DB			= 1002,
			/// <summary>
			/// ERRORE GIA LINKATO
			/// </summary>
			DLL_ALREADYLINKED_DB        = 1003,
			/// <summary>
			/// ERRORE CHIAVE NON TROVATA
			/// </summary>
			DLL_KEYNOTFOUND_DB          = 1004,
			/// <summary>
			/// OFFERTA NON ANCORA CONNESSA
			/// </summary>
			DLL_OFFNOTLINKED            = 1005,
			/// <summary>
			/// ERRORE APERTURA DI dW MEMBRI DI INDEX IN modo XCLUSIVE
			/// </summary>
			DLL_ERROPENFILECLI          = 1006,
			/// <summary>
			/// ERRORE CANCELLAZIONE DI UN RECORD
			/// </summary>
			DLL_ERRDBCLI                = 1007,
			/// <summary>
			/// ERRORE APERTURA FILE EvoPluTmp.dat (File Esterno al DataBase)
			/// </summary>
			DLL_ERROPENFILETMP          = 1008,
			/// <summary>
			/// IMPOSSIBILITA APERTURA BASE DATI
			/// </summary>
			DLL_FILEDBMISSING           = 1009,
			/// <summary>
			/// ERRORE APERTURA IN modo XCLUSIVE DB PER FID
			/// </summary>
			DLL_ERROPENDBFID            = 1010,
			/// <summary>
			/// ERRORE PRIMA INZIALIZZAZIONE FID
			/// </summary>
			DLL_ERRWRITE_DB             = 1011,
			DLL_ERROPENFILECLIMSG       = 1012,
			/// <summary>
			/// ERRORE SCRITTURA FILE
			/// </summary>
			DLL_ERRWRITEFILECLI         = 1013,
			/// <summary>
			/// MSG TRANSATO NON RICONOSCIUTO DALLA LISTA FID
			/// </summary>
			DLL_MSGCLINOTEQUAL          = 1014,
			/// <summary>
			/// ERRORE CHIUSURA
			/// </summary>
			DLL_ERRCLOSEDB              = 1015,
			/// <summary>
			/// NO SERIAL NUMBER
			/// </summary>
			DLL_ERRSN                   = 1016,
			/// <summary>
			/// NON ESISTE IL FILE DELLE PROMO
			/// </summary>
			DLL_ERRPROMOMISSING         = 1017,

			// Valori positivi restituiti dalle funzioni di gestione della base dati

			/// <summary>
			/// DATABASE APERTO = 1100
			/// </summary>
			DLL_DBOPENED				=  1100,
			/// <summary>
			/// DATABASE CHIUSO = 1101
			/// </summary>
			DLL_DBCLOSED				=  1101,
			DLL_MULT_INSTANCES_DB		=  1102,
		};

		/// <summary>
		/// Struttura Dati Tipo Plu in raima.dll
		/// </summary>
		public enum TipoPlu
		{
			/// <summary>
			/// The numeric values follow the item type of the older format and must not be
			/// renumbered.
			/// </summary>
			Prezzo_5_Cifre = 0,
			Quantita_5_cifre = 1,
			Intero = 2,
			Prezzo_6_Cifre = 3,
			Quantita_6_cifre = 4,
			Codice_7_Prezzo_5 = 5,
			Codice_7_Quantità_5 = 6,
		}
		#endregion

		#region STRUTTURE C#

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Off_cont
		{
			public int Codice;				// int vsCodice             : Codice Offerta	
			public double Rimanenza;			// __int32	vdRimanenza		: Rimanenza Offerta Contingentata
		}

		/// <summary>
		/// Every member starts at offset 0, so the structure holds only one discount layout at a
		/// time; reading a member other than the one written gives meaningless data.
		/// </summary>
		[StructLayout(LayoutKind.Explicit)]
		public struct Discount
		{
			[FieldOffset(0)] private TransactionDisc_str vTransDisc_str;	/*	Transaction Discount Struct				*/
			[FieldOffset(0)] private MxNDisc_str vMxNDisc_str;			/*	MxN Discount Struct							*/
			[FieldOffset(0)] private MixMatchDisc_str vMixMatchDisc_str;	/*	Mix And Match Discount Struct				*/
			[FieldOffset(0)] private PromoItemDisc_str vPromoItem_str;		/*	Item Prom. Discount Struct					*/
			[FieldOffset(0)] private StampDisc_str vStampDisc_str;			/*	Stamp Discount Struct						*/
			[FieldOffset(0)] private CouponDisc_str vCouponDisc_str;			/*	Coupon Discount Struct						*/
			[FieldOffset(0)] private PriceMetDisc_str vPriceDisc_str;		/*	Price Match Discount Struct					*/
			[FieldOffset(0)] private MultilevelUnitDisc_str vMultiLevDisc_str;	/*	Unit Multilevel Promotion				*/
			[FieldOffset(0)] private MultilevelItemPromoDisc_str vMultiLevItemDisc_str;	/*	Article Multilevel Promotion			*/

		};

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct BookedGift_str
		{											
			[MarshalAs(UnmanagedType.BStr)]
			public string PluID;				// char	PluID[PLU_ID_LEN+1];		/*	Plu ID 	     		  	    	      */	
			public int ItemQty;				// long	ItemQty;					/*	BookedGift item quantity		      */	
			[MarshalAs(UnmanagedType.BStr)]
			public string DateBooking; 			// char	DateBooking[DATE_LEN+1];	/*	BookedGift item quantity		      */
		};										

		/// <summary>
		/// Struttura Dati Cassieri
		/// </summary>
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Cassieri_str
		{
			[MarshalAs(UnmanagedType.BStr)]
			public string UserId;
			public int Status;
			[MarshalAs(UnmanagedType.BStr)]
			public string Password;
			[MarshalAs(UnmanagedType.BStr)]
			public string UserName;
			public sbyte Activation;
			public sbyte WorkMode;
			public sbyte TillID;
			public sbyte DateTimeEdit;
			public sbyte TransactionSuspension;
			public sbyte TenderTransfer;
			public sbyte Sale;
			public sbyte OverrideNegativeModifier;
			public sbyte OverridePositiveModifier;
			public sbyte OverrideTenderLimit;
			public sbyte OverrideCreditLimit;
			public sbyte FidelityAvailability;
			public sbyte SpecialOptions;
			public sbyte DataEdit;
			public sbyte TillOpen;
			public double MaxDrawingLimit;
			public double MinDrawingLimit;
			public double MaxDepositLimit;
			public double MinDepositLimit;
			public double MaxReturnLimit;
			public double MinReturnLimit;
			public sbyte OverrideTransactionAmountLimit;
			public sbyte SecurityClass;
			public sbyte TrainingMode;
			public sbyte LastTransactionItemEdit;
			public sbyte TransactionItemEdit;
			public sbyte TransactionAbort;
			public sbyte NegativeTransaction;
			public sbyte PrintOutput;
			public sbyte PeripheralEdit;
			public sbyte PriceLine;
		};

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct CouponDisc_str
		{								
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Important for alert messages   	     */ 
			public int Randomness;				// long Randomness;					/*	Specifies the promotion frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	    */ 
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds           */
			public double ThresholdAmount;				// double ThresholdAmount;          /*  Specifies the amount threshold              */
			public double CouponValue;				// double CouponValue;              /*  Specifies the discount value                */
			public double ThresholdMinAmount;				// double ThresholdMinAmount;		/*	Specifies the minimum promotional amount     */
			public double ThresholdMaxAmount;				// double ThresholdMaxAmount;		/*	Specifies the maximum promotional amount     */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* ValidDays added to sell in week-end only. BUG129290 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */ 
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if coupon is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Coupon_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string CouponId;				// char	CouponId[COUPON_ID_LEN+1];	/*	Coupon key	     */			
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Important for alert messages			      */ 
			public double CouponValue;				// double CouponValue;              /*  Specifies the discount value                */
			[MarshalAs(UnmanagedType.BStr)]
			public string Plu;				// char Plu[PLU_ID_LEN+1];						/* Article associeted to the coupon.	BUG129178 */
			[MarshalAs(UnmanagedType.BStr)]
			public string ExpirationDate;				// char ExpirationDate[DATE_LEN+1];	/*  Specifies the expiration date of the coupon ( YYYYMMDD ) */
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds           */
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct CustomerClass_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosMessage;				// char	PosMessage[POS_MSG_LEN+1];	/*	Receipt alert message																	 */ 
			public sbyte CustomerClassID;				// unsigned char  CustomerClassID;	/*	CustomerClass ID
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Customer_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string CuystomerId;				// char	CustomerId[CUST_ID_LEN+1];		/*	Customer key	     		*/			
			public int Status;					//   100 aggiunte vardll  char   Status; /* Specifies the entity status                 (0=deleted, 1=added, 2=updated  ) */
			[MarshalAs(UnmanagedType.BStr)]
			public string ExpirationDateTime;				// char ExpirationDateTime[DATE_LEN+TIME_LEN+1]; /* Limit useing date minted (Format yyyymmddhhmmss ) */ 									 
			[MarshalAs(UnmanagedType.BStr)]
			public string CompanyName;				// char CompanyName[CUST_COMPANYNAME_LEN+1];    /* customer name or customer company name       */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string Address;				// char Address[CUST_ADDRESS_LEN+1];            /* Customer street address                      */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string Province;				// char Province[CUST_PROVINCE_LEN+1];          /* Customer invoice address province            */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string City;				// char City[CUST_CITY_LEN+1];                  /* Customer invoice address city                */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string ZIPCode;				// char ZIPCode[CUST_ZIP_CODE_LEN+1];           /* Customer invoice address zip code            */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string FiscalCode;				// char FiscalCode[CUST_FISCAL_CODE_LEN+1];    /* Customer fiscal code                          */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string VATNumber;				// char VATNumber[CUST_VAT_LEN+1];              /* Customer VAT number                          */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string Alias;				// char Alias[CUST_ALIAS_LEN+1];                /* Customer alias                               */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string CANumber;				// char CANumber[CUST_CA_LEN+1];                /* Customer bank account number                 */ 
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 10)]
			public char[] CustomerClass;				// char CustomerClass[MAX_CUSTOMER_CLASS]; /* Specifies the customer class where the customer belong   */
		};

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct DepartmentDiscountLink_str
		{
			public int PosDiscountID;			// signed int PosDiscountID;					/* POS Discount Key */			
			[MarshalAs(UnmanagedType.BStr)]
			public string HierarchyID;			// char HierarchyID[HIER_ID_LEN+1];				/* Code */ 
			public sbyte ThresholdType;			// unsigned char	ThresholdType;				/* threshold type */			
		};							
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Department_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string HierarchyID;				// char	HierarchyID[HIER_ID_LEN+1];		/*	Department Key	   */			
			[MarshalAs(UnmanagedType.BStr)]
			public string Description;				// char	UnitOfMeasure[UOM_LEN+1];		/*	Description		 */			
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct ExtendedPosMessageLink_str
		{
			public int ExtendedPosMessageID;				// signed int		ExtendedPosMessageID;	/*	msg key					 */
			[MarshalAs(UnmanagedType.BStr)]
			public string UserID;				// char			UserID[USER_ID_LEN+1];		/* User ID for messages and notes		*/
		};							
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct ExtendedPosMessage_str
		{							
			public int ExtendedPosMessageID;				// signed int	ExtendedPosMessageID;		/*	Msg key																 */
			[MarshalAs(UnmanagedType.BStr)]
			public string ExtendedPosMessage;				// char	ExtendedPosMessage[EX_POS_MSG_LEN+1];	/*	Variable length field					    */
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct FidelityEvent_str
		{							
			public int EventId;						// Evento Key
			[MarshalAs(UnmanagedType.BStr)]
			public string Description;						// Description
			[MarshalAs(UnmanagedType.BStr)]
			public string StartDateTime;					// Data and time inizio
			[MarshalAs(UnmanagedType.BStr)]
			public string EndDateTime;						// Data and time fine
			[MarshalAs(UnmanagedType.BStr)]
			public string ExpirationDateTime;				// Data and time scadenza
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct ItemDiscountLink_str
		{							
			public int PosDiscount;				// signed int PosDiscount;		/* Item Key */			
			[MarshalAs(UnmanagedType.BStr)]
			public string PLU;				// char PLU[PLU_ID_LEN+1];		/* Code */ 
			public sbyte ThresholdType;				// unsigned char	ThresholdType;	/* threshold type */			
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Item_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string PLU;				// char	PLU[PLU_ID_LEN+1];	/*	Plu Id	     		*/			
			public int Status;					//   100 aggiunte vardll  char   Status; /* Specifies the entity status                 (0=deleted, 1=added, 2=updated  ) */
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;//	char	PosDescription[POS_DESC_LEN+1];	/*	Alphanumeric description 			*/			
			[MarshalAs(UnmanagedType.BStr)]
			public string UnitOfMeasure;				// char	UnitOfMeasure[UOM_LEN+1];		/*	Alphanumeric description			*/			
			[MarshalAs(UnmanagedType.BStr)]
			public string Department;				// char	Department[HIER_ID_LEN+1];		/*	Department		 */			
			[MarshalAs(UnmanagedType.BStr)]
			public string VoidItem;				// char	VoidItem[PLU_ID_LEN+1];			/*	Void Item/Empty Hnadling Cnit Ref	*/			
			public double ItemPrice0;				// double	ItemPrice[PRICE_LINE_DIM];	/*	Item Price			*/			
			public float Percentage;				// float Percentage;					/*	Ppercentage value */
			public double MaxItemPrice;				// double	MaxItemPrice;				/*	Max Item Price A   	*/			
			public double MinItemPrice;				// double	MinItemPrice;				/*	Min Item Price B   	*/			
			public sbyte EANType;				// signed 	char	EANType;				/*	Type field			*/			
			public sbyte ItemPriceDerivation;				// signed	char	ItemPriceDerivation;		/*	price alternative choice (0,1,2,3,4,5)	*/			
			public sbyte PriceLineUse;				// signed	char	PriceLineUse;				/*	use or not price line			*/			
			public sbyte Returnable;				// signed	char	Returnable;					/*	check capability of returns	*/			
			public sbyte Discountable;				// signed	char	Discountable;				/*	check capability of discounts                */			
			public sbyte TransactionDiscountable;				// signed	char	TransactionDiscountable;	/*	check capability of eligibility  */			
			public sbyte StringEntry;				// signed	char	StringEntry;				/*	check capability of string entry */			
			public sbyte Visa;				// signed	char	Visa;						/*	Visa Enable		 */			
			public sbyte TransactionClose;				// signed	char	TransactionClose;			/*	TransactionClose */			
			public sbyte DecimalDigits;				// signed	char	DecimalDigits;				/*  Different display and printing. BUG112929. OBSOLETE */
			public double ItemPrice1;				// double	ItemPrice[PRICE_LINE_DIM];	/*	Item Price			*/			
			public double ItemPrice2;				// double	ItemPrice[PRICE_LINE_DIM];	/*	Item Price			*/			
			public double ItemPrice3;				// double	ItemPrice[PRICE_LINE_DIM];	/*	Item Price			*/			
			public double ItemPrice4;				// double	ItemPrice[PRICE_LINE_DIM];	/*	Item Price			*/			
			public double ItemPrice5;				// double	ItemPrice[PRICE_LINE_DIM];	/*	Item Price			*/			
			public double PointIncome;				// double	PointIncome;				/*	value of points for 1 point in the promo event	*/			
			public int Event;					// signed int 	Event;						/* 	Evento che definisce i punti			*/			
			public double PointValue;				// double PointValue;				    	/*	Value to which a points fidelity transaction is worth*/			
													/*	(generally in currency but can be others) (x) */			
			public sbyte ItemMultiplicationUse;				// unsigned char  ItemMultiplicationUse;/*  Item multiplication allowed */ 
			public sbyte MaxMultiplication;				// unsigned short MaxMultiplication;	/*  Item maximum number of multiplication */ 
        };									
							
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct LimitedDiscount_str
		{							
			public int PosDiscountID;				// signed int PosDiscountID;	/* Pos Discount Key	     */			
			public double DiscountRest;				// double	DiscountRest;		/*	Discount Rest   */
		};							
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct MixMatchDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public int Randomness;				// long Randomness;					/*	Specifies the promotion frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	    */ 
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds			*/			
			public double ThresholdAmount;				// double ThresholdAmount;			/*	Specifies the amount threshold				*/ 
			public double DiscountAmount;				// double DiscountAmount;			/*	Discount amount						*/ 
			public double DiscountPercentage;				// double DiscountPercentage;		/*	Discount percentage					*/ 
			public double ThresholdMinAmount;				// double ThresholdMinAmount;		/*	Specifies the minimum promotional amount	    */
			public double ThresholdMaxAmount;				// double ThresholdMaxAmount;		/*	Specifies the maximum promotional amount	    */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte Deferred;				// unsigned char  Deferred;          /*    Defer the discount (Yes/No)                 */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* Added to allow to sell between 24:00 and 02:00. BUG129100 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Modifier_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string DiscountId;				// char	DiscountId[DISC_VOID_ID_LEN+1];		/*	Discount key */			
			public int Status;					//   100 aggiunte vardll  char   Status; /* Specifies the entity status                 (0=deleted, 1=added, 2=updated  ) */
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;//	char	PosDescription[POS_DESC_LEN+1];	/*	Discount description			*/			
			public double Amount;				// double Amount;					/*	Amount								*/ 
			public float Percentage;				// float Percentage;			/*	Percentage							*/ 
			public float VatPercentage;				// float VatPercentage;			/*	Vat percentage Value				*/ 
			public double MinAmountThreshold;				// double MinAmountThreshold;	/*	Min amount							*/
			public double MaxAmountThreshold;				// double MaxAmountThreshold;	/*	Max percentage value				*/ 
			public sbyte DiscountClass;				// unsigned char	DiscountClass;		/*	Discount class MOD_DISC=0 or MOD_VOID=1	*/			
			public sbyte ItemRepeatable;				// unsigned char	ItemRepeatable;		/*	Multiple modifications	*/			
			public sbyte OverrideLimit;				// unsigned char	OverrideLimit;		/*	Limit override			*/			
			public sbyte Discountable;				// unsigned char	Discountable;		/*	check capability of discounts	*/			
			public sbyte SelectiveDiscountable;				// unsigned char	SelectiveDiscountable;/*double check capability of discounts	*/			
			public sbyte Visa;				// unsigned char	Visa;				/*	Visa Enable				*/			
			public sbyte TransactionRepeatable;				// unsigned char	TransactionRepeatable;		/* Multiple transaction modifications    */
			public sbyte DiscountableAmountReset;				// unsigned char    DiscountableAmountReset;	/*  Resets the discountable amount         */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct MultilevelItemPromoDisc_str
		{
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;    
			public double ThresholdQty1;	/*  Specifies the quantity threshold [1] */
			public double ThresholdQty2;	/*  Specifies the quantity threshold [2] */
			public double ThresholdQty3;	/*  Specifies the quantity threshold [3] */
			public double ThresholdQty4;	/*  Specifies the quantity threshold [4] */
			public double ThresholdAmount1;	/*  Specifies the sale amount threshold [1] */
			public double ThresholdAmount2;	/*  Specifies the sale amount threshold [2] */
			public double ThresholdAmount3;	/*  Specifies the sale amount threshold [3] */
			public double ThresholdAmount4;	/*  Specifies the sale amount threshold [4] */
			public double PromotionQty1;	/*  Specifies the promotion qty apply with threshold [1] */
			public double PromotionQty2;	/*  Specifies the promotion qty apply with threshold [2] */
			public double PromotionQty3;	/*  Specifies the promotion qty apply with threshold [3] */
			public double PromotionQty4;	/*  Specifies the promotion qty apply with threshold [4] */
			public short MaxCustomerDiscount; /*  Specifies the maximum uses for a customer        */ /* Added in Rel. 7.5.5 for BUG126319 */  
			public sbyte ValidDays;		/*  Specifies the days of the week used */ /* ValidDays added to sell in week-end only. BUG129290 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;		/*  Specifies the user class for promotion eligibility  */ /* Eligibility added. BUG129366 */
			public sbyte Cumulative; 		      /*  Specifies if promotion is cumulative (Y/N)                  */ /* Cumulative added. BUG129364 */
		};									
					
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct MultilevelUnitDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public double ThresholdQty1;				// double ThresholdQty1;	/* Specifies the quantity threshold [1] */
			public double ThresholdQty2;				// double ThresholdQty2;	/* Specifies the quantity threshold [2] */
			public double ThresholdQty3;				// double ThresholdQty3;	/* Specifies the quantity threshold [3] */
			public double ThresholdQty4;				// double ThresholdQty4;	/* Specifies the quantity threshold [4] */
			public double ThresholdAmount1;				// double ThresholdAmount1;	/* Specifies the sale amount threshold [1] */
			public double ThresholdAmount2;				// double ThresholdAmount2;	/* Specifies the sale amount threshold [2] */
			public double ThresholdAmount3;			// double ThresholdAmount3;	/* Specifies the sale amount threshold [3] */
			public double ThresholdAmount4;				// double ThresholdAmount4;	/* Specifies the sale amount threshold [4] */
			public double DiscountAmount1;				// double DiscountAmount1;	/* Specifies the disount amount [1] applied with threshold [1] */
			public double DiscountAmount2;				// double DiscountAmount2;	/* Specifies the disount amount [2] applied with threshold [2] */
			public double DiscountAmount3;				// double DiscountAmount3;	/* Specifies the disount amount [3] applied with threshold [3] */
			public double DiscountAmount4;				// double DiscountAmount4;	/* Specifies the disount amount [4] applied with threshold [4] */
			public double DiscountPercentage1;				// double DiscountPercentage1;	/* Specifies the disount percentage [1] applied with threshold [1] */
			public double DiscountPercentage2;			// double DiscountPercentage2;	/* Specifies the disount percentage [2] applied with threshold [2] */
			public double DiscountPercentage3;				// double DiscountPercentage3;	/* Specifies the disount percentage [3] applied with threshold [3] */
			public double DiscountPercentage4;				// double DiscountPercentage4;	/* Specifies the disount percentage [4] applied with threshold [4] */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* ValidDays added to sell in week-end only. BUG129290 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct MxNDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public int Randomness;				// long Randomness;					/*	Specifies the Mx(N-1) frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	     */
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds			*/			
			public double ThresholdAmount;				// double ThresholdAmount;			/*	Specifies the amount threshold				*/ 
			public double QtyPaid;				// double QtyPaid;					/*	Discount percentage					*/ 
			public double ThresholdMinAmount;				// double ThresholdMinAmount;		/*	Specifies the minimum promotional amount	    */
			public double ThresholdMaxAmount;				// double ThresholdMaxAmount;		/*	Specifies the maximum promotional amount	    */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* Added to allow to sell between 24:00 and 02:00. BUG129100 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */ 
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct PosDiscount_str
		{							
			public short PosDiscountID;				// signed int	PosDiscountID;			/*	POS Discount key */			
			public short Status;						//   100 aggiunte vardll  char   Status; /* Specifies the entity status                 (0=deleted, 1=added, 2=updated  ) */
			[MarshalAs(UnmanagedType.BStr)]
			public string StartDateTime;				// char	StartDateTime[DATE_LEN+1];	/*Discount's available starting date */
			[MarshalAs(UnmanagedType.BStr)]
			public string EndDateTime;				// char	EndDateTime[DATE_LEN+1];	/*Discount's available ending date */
			[MarshalAs(UnmanagedType.BStr)]
			public string StartTime;				// char	StartTime[TIME_LEN+1];	/* UBI - Daily promotion start time */

			[MarshalAs(UnmanagedType.BStr)]
			public string EndTime;				// char	EndTime[TIME_LEN+1];	/* UBI - Daily promotion end time */
			public sbyte CustomerClassID;				// signed char	CustomerClassID;		/*Customer Class eligible for discount. Empty for all customers**/			
			public sbyte DiscountClass;				// unsigned char + int	DiscountClass;		/*Class of discount: Transaction, Mx(N-1), Mix&Match, 
			public sbyte PriceLineID;				// signed char	PriceLineID;			/*Specifies the Pric Line for MxNDiscount Only**/			
			[MarshalAs(UnmanagedType.BStr)]
			public string PLU;				// char	PLU[PLU_ID_LEN+1];	/* Code */
			[MarshalAs(UnmanagedType.BStr)]
			public string Coupon;				// char	Coupon[COUPON_ID_LEN+1];	/* Coupon Code. Important for BUG99326 */  
			public int Event;					// signed int 	Event;	/* 	Promo Event */
		};				

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Prenotazione
		{
			[MarshalAs(UnmanagedType.Struct)]
			public object CodiceArticolo;									// char	riservato[_L_BARCODE];
			public int Quantita;											// __int32  vlQty;	
			/// <summary>
			/// The SizeConst of 3 limits the marshalled date to three characters;
			/// ConvertiPUNTI_SysEvoToSysPc builds longer arrays, which are cut to this length when
			/// marshalled.
			/// </summary>
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
			public char[] Data;												// char		Data[10];	
			public sbyte FlagModificato;									// signed char	vcModificato;			
		}									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct PriceMetDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public int Randomness;				// long Randomness;					/*	Specifies the promotion frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	     */ 
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds			*/			
			public double ThresholdAmount;				// double ThresholdAmount;			/*	Specifies the amount threshold				*/ 				
			public double ThresholdMinAmount;				// double ThresholdMinAmount;		/*	Specifies the minimum promotional amount	    */
			public double ThresholdMaxAmount;				// double ThresholdMaxAmount;		/*	Specifies the maximum promotional amount	    */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* Added to allow to sell between 24:00 and 02:00. BUG129100 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct PromoItemDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public int Randomness;				// long Randomness;					/*	Specifies the promotion frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	    */ 
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds			*/			
			public double ThresholdAmount;				// double ThresholdAmount;			/*	Specifies the amount threshold				*/ 
			public double PromotionQty;				// double PromotionQty;				/*	Promotion quantity					*/ 
			public double ThresholdMinAmount;				// double ThresholdMinAmount;		/*	Specifies the minimum promotional amount	    */
			public double ThresholdMaxAmount;				// double ThresholdMaxAmount;		/*	Specifies the maximum promotional amount	    */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* Added to allow to sell between 24:00 and 02:00. BUG129100 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Salesman_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string UserId;				// char	UserId[USER_ID_LEN+1];				/*	Salesman unique key			*/			
			[MarshalAs(UnmanagedType.BStr)]
			public string UserName;				// char	UserName[USER_NAME_LEN+1];			/*	Salesman name	     		*/			
			public sbyte WorkMode;				// unsigned char	WorkMode;				/*	Salesman work mode: LIVE_MODE=0 or TRAINING_MODE=1		*/			
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct StampDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public int Randomness;				// long Randomness;					/*	Specifies the promotion frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	    */ 
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds			*/			
			public double ThresholdAmount;				// double ThresholdAmount;			/*	Specifies the amount threshold				*/ 
			public double StampQty;				// double StampQty;					/*	Amount of discountable stamp				*/ 
			public double ThresholdStampAmount;				// double ThresholdStampAmount;		/*	Discountable Stamp amount Threshold         */
			public double ThresholdMinStamp;				// double ThresholdMinStamp;		/*	Specifies the minimum promotional stamp	    */
			public double ThresholdMaxStamp;				// double ThresholdMaxStamp;		/*	Specifies the maximum promotional stamp	    */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte Deferred;				// unsigned char  Deferred;         /*  Defer the discount (Yes/No)					*/
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* Added to allow to sell between 24:00 and 02:00. BUG129100 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Stamp_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string CustomerId;				// char	CustomerId[CUST_ID_LEN+1];				/*	Customer unique key per CustAcct.	CustomerAccounting */
			[MarshalAs(UnmanagedType.BStr)]
			public string DateLastSale;				// char	DateLastSale[DATE_LEN+1];				/*	Date of the last sale queried by promo. extraarea	"*/
			public double AmountDiscount;				// double	AmountDiscount;						/*	Customer total amount	of discount				*/			
			public double PercentageDiscount;				// double	PercentageDiscount;					/*	Customer total percentage of discount		*/			
			public double AmountSale;				// double	AmountSale;								/*	Customer total amount of sale				*/			
			public double AmountSalePromotional;				// double	AmountSalePromotional;				/*	Customer total amount of promotional saless		*/
			public int Tickets;					// signed int Tickets;								/*	Customer ticket number				*/			
			public int Event1;					// signed int Event1;								/*  Event Number */
			public int Event2;					// signed int Event2;								/*  Event Number */
			public int Event3;					// signed int Event3;								/*  Event Number */ 
			public int StampEvent1;				// signed int StampEvent1;							/*  Event Number */ 
			public int StampEvent2;				// signed int StampEvent2;							/*  Event Number */ 
			public int StampEvent3;				// signed int StampEvent3;							/*  Event Number */
			public int ExtendedPosMessageID;				// signed int ExtendedPosMessageID;			 
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 30)]
			public API.LimitedDiscount_str[] ArrayLimitedDiscount;				// LimitedDiscount_str ArrayLimitedDiscount[MAX_DISC_IN_PLU]; 
			[MarshalAs(UnmanagedType.ByValArray, SizeConst = 3)]
			public API.BookedGift_str[] ArrayBookedGift;				// BookedGift_str ArrayBookedGift[MAX_BOOKED_GIFTS_PER_CUST];
        };									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Tender_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string TenderId;//	char	TenderId[TENDER_ID_LEN+1];	/*	Tender key	     		*/			
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;//	char	PosDescription[POS_DESC_LEN+1];	/*	Important for alert messages	    */ 
			public double Change;				// double	Change;								/*	Tender's change	*/			
			public double PredefinedValue;				// double	PredefinedValue;					/*	value of Tender			*/			
			public double MaxAmountThreshold;				// double	MaxAmountThreshold;					/*	Max Amount handled by the tender	*/			
			public double MinAmountThreshold;				// double	MinAmountThreshold;					/*	Min Amount handled by the tender 	*/			
			public double MaxChange;				// double	MaxChange;						/*	Max value of global change	*/			
			[MarshalAs(UnmanagedType.BStr)]
			public string Prefix;//	char	Prefix[TENDER_FORMAT_LEN+1];		/*	Prefix                      */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string Suffix;//	char	Suffix[TENDER_FORMAT_LEN+1];		/*	Suffix                      */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string DigitGroupingSymbol;	// Simbolo di raggruppamento cifre
			[MarshalAs(UnmanagedType.BStr)]
			public string DecimalSymbol;		// Simbolo decimale
			public sbyte TenderType;//	unsigned	char	TenderType;		/*	Type:PAY=0 or REFUND=1                          */ 
			public sbyte DecimalDigits;				// unsigned char  DecimalDigits;				/*  Specifies the number of decimal digits              */ /* Different display and printing. BUG112929. OBSOLETE */
			public sbyte TenderMultiplicationUse;//	unsigned char  TenderMultiplicationUse;	/*  Tender multiplication allowed with a coefficient defined for each tender   */  
			public sbyte TillOpen;				// unsigned char  TillOpen;					/*  Specifies if till is opened (Yes/No)                */  
			public sbyte Badge;				// unsigned char  Badge;					/*  Determines if badge is to be printed or not (Yes/No)*/
			public sbyte SubtotalEntry;				// unsigned char  SubtotalEntry;			/*  Specifies if subtotal entry is required (Yes/No)    */
			public sbyte AmountEntry;				// unsigned char  AmountEntry;				/*  Specifies if amount entry is required (Yes/No)      */  
			public sbyte CodeEntry;				// unsigned char  CodeEntry;				/*  Specifies if card code entry is required (Yes/No)   */
			public sbyte Certification;				// unsigned char  Certification;			/*  Flag certification required (Yes/No) */
			public sbyte Visa;				// unsigned char  Visa;						/*  Specifies if pos message is required (Yes/No)       */
			public sbyte CheckFilling;				// unsigned char  CheckFilling;				/*  Specifies if free amount is allowed on Back_Check    */ 
			public sbyte RestaurantTicketRest;	// unsigned char  RestaurantTicketRest;		/*  Specifies if restaurant ticket gives rest (Yes/No)   */  
			public sbyte SecurityClass;				// unsigned char  SecurityClass;			/*  Class Tender 0 = not safe  1 = safe	*/
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct TransactionDisc_str
		{									
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Description		*/ 
			public int Randomness;				// long Randomness;					/*	Specifies the promotion frequency    */
			public double TransactionThreshold;				// double TransactionThreshold;		/*	Specifies the sub-transaction threshold	     */ 
			public double ThresholdQty;				// double ThresholdQty;				/*	Specifies the quantity thresholds			*/			
			public double ThresholdAmount;				// double ThresholdAmount;			/*	Specifies the amount threshold				*/ 
			public double DiscountAmount;				// double DiscountAmount;			/*	Discount amount						*/ 
			public double DiscountPercentage;				// double DiscountPercentage;		/*	Discount percentage					*/ 
			public double ThresholdMinAmount;				// double ThresholdMinAmount;		/*  Specifies the minimum promotional amount	        */
			public double ThresholdMaxAmount;				// double ThresholdMaxAmount;		/*  Specifies the maximum promotional amount	        */
			public short MaxCustomerDiscount;				// ushort MaxCustomerDiscount;      /*	Specifies the maximum uses for a customer    */
			public sbyte Deferred;				// unsigned char  Deferred;          /*    Defer the discount */
			public sbyte ValidDays;				// unsigned char  ValidDays;        /*  Specifies the days of the week used          */  /* Added to allow to sell between 24:00 and 02:00. BUG129100 */ /* ValidDays added to sell on certain weeks. BUG129294 */ 
			public sbyte Eligibility;				// unsigned char  Eligibility;      /*  Specifies the user class for promotion eligibility  */
			public sbyte Cumulative;				// unsigned char  Cumulative;       /*  Specifies if promotion is cumulative (Yes/No) */
		};									
									
		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Vat_str
		{							
			public int VatId;				// signed	int	VatId;				/*	Vat key			*/			
			public float Percentage;				// float	Percentage;			/*	Vat percentage	                    */ 
			[MarshalAs(UnmanagedType.BStr)]
			public string Description;				// char	Description[VAT_DESC_LEN+1];		/*	Description		*/ 
		};									

		[StructLayout(LayoutKind.Sequential, Pack = 4)]
		public struct Void_str
		{							
			[MarshalAs(UnmanagedType.BStr)]
			public string VoidId;				// char	VoidId[DISC_VOID_ID_LEN+1];		/*	Void key     			*/			
			[MarshalAs(UnmanagedType.BStr)]
			public string PosDescription;				// char	PosDescription[POS_DESC_LEN+1];	/*	Important for alert messages	    */ 
			public double ItemPrice;				// double	ItemPrice;					/*	Price of the void to add		*/			
		};									
		#endregion		
	}
}
