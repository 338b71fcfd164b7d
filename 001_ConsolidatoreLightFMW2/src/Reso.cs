/*
 * Turns one PLU_SCT record into a returned-item object. It trims text fields, turns flag bits into
 * 0/1 integers and a digit character into a number, and records the receipt position. It also
 * creates empty dictionaries keyed by code for legacy promotions, evolved promotions and
 * modifiers. Counters, dictionaries and identification strings start empty; nothing in this class
 * fills them.
 */
using System;
using LibUtilitySct;
using System.Collections.Generic;

namespace ConsolidatoreLightFMW2
{
	public class Reso
	{
		private char _Validita;
		private int _FlagFiscale;
		private string _Codice;
		private string _Descrizione;
		private double _Prezzo;
		private double _Quantita;
		private double _Iva;
		private double _Peso;
		private int _FasciaVendita;
		private string _Reparto;
		private int _InputSourceBCR;
		private int _PrezzoManuale;

		private int _ProgressivoNelloScontrino;

		private double _PrezzoEffettivoReso;
		private int _ScontabileSubtotale;
		private int _NumeroMaggiorazioniManualiApplicate;
		private int _NumScontiManualiApplicati;
		private double _ValoreMaggiorazioniManuali;
		private double _ValoreScontiMauali;

		/// <summary>
		/// Each dictionary maps a code to a decimal amount; a setter replaces the whole instance,
		/// while the getter hands out the same instance for in-place changes.
		/// </summary>
		private Dictionary<string, decimal> _ElencoLegacyPromoApplicate;
		private Dictionary<string, decimal> _ElencoEvoPromoApplicate;
		private Dictionary<string, decimal> _ElencoModificatoriApplicati;

		private string _CodiceInterno;
		private string _TipoEAN;
		private string _EANIdentificato;

		/// <summary>
		/// The position comes from the caller and is not checked against other items.
		/// </summary>
		public Reso(PLU_SCT dati, int ProgressivoNelloScontrino)
		{
			_Validita = (char)dati.fcValid;
			// Char arrays may be padded with nulls; they become spaces first so Trim removes them.
			_Codice = new string(dati.acCode).Replace('\0', ' ').Trim();
			_Descrizione = new string(dati.acDesc).Replace('\0', ' ').Trim();
			_Prezzo = dati.vdAmount;
			_Quantita = dati.vdQty;
			_Iva = dati.vdIva;
			_Peso = dati.vdPeso;
			_FasciaVendita = dati.vcPriceBand;
			_Reparto = new string(dati.acReparto).Replace('\0', ' ').Trim();

			_ProgressivoNelloScontrino = ProgressivoNelloScontrino;

			// anche il flag di 'prezzo manuale' è contenuto in fcBCRCouponAttivo
			if ((dati.fcBCRCouponAttivo & 0x02) != 0)
			{
				// Bit 0x02 is tested on its own, so other bits in the byte do not matter: 0x06
				// sets both this and PrezzoManuale to 1, while 0x04 sets only PrezzoManuale.
				_InputSourceBCR = 1;
			}
			else
			{
				_InputSourceBCR = 0;
			}

			if ((dati.fcBCRCouponAttivo & 0x04) != 0)
			{
				_PrezzoManuale = 1; 
			}
			else
			{
				_PrezzoManuale = 0;
			}


			// Only an exact 0x04 gives 1; any other value, including one with that bit plus others
			// set, gives 0.
			if (dati.vcRectag == 0x04)
			{
				_FlagFiscale = 1;
			}
			else
			{
				_FlagFiscale = 0;
			}

			// Taken from vdPrezzoUnitario, not from vdAmount, so it can differ from Prezzo.
			_PrezzoEffettivoReso = dati.vdPrezzoUnitario;

			// Subtracting 0x30, the code of '0', turns a digit character into its value: '1' gives
			// 1. A byte below '0', such as a null (-48), is clamped to 0, while bytes above '9'
			// are left unclamped.
			_ScontabileSubtotale = dati.fcScontabSub - 0x30;
			if (_ScontabileSubtotale < 0)
			{
				_ScontabileSubtotale = 0;
			}

			_NumeroMaggiorazioniManualiApplicate = 0;
			_NumScontiManualiApplicati = 0;
			_ValoreMaggiorazioniManuali = 0;
			_ValoreScontiMauali = 0;

			_ElencoLegacyPromoApplicate = new Dictionary<string, decimal>();
			_ElencoEvoPromoApplicate = new Dictionary<string, decimal>();
			_ElencoModificatoriApplicati = new Dictionary<string, decimal>();

			_CodiceInterno = string.Empty;
			_TipoEAN = string.Empty;
			_EANIdentificato = string.Empty;
		}

		public char Validita
		{
			get { return _Validita; }
			set { _Validita = value; }
		}

		public int FlagFiscale
		{
			get { return _FlagFiscale; }
			set { _FlagFiscale = value; }
		}

		public string Codice
		{
			get { return _Codice; }
			set { _Codice = value; }
		}

		public string Descrizione
		{
			get { return _Descrizione; }
			set { _Descrizione = value; }
		}

		public double Prezzo
		{
			get { return _Prezzo; }
			set { _Prezzo = value; }
		}

		public double Quantita
		{
			get { return _Quantita; }
			set { _Quantita = value; }
		}

		public double Iva
		{
			get { return _Iva; }
			set { _Iva = value; }
		}

		public double Peso
		{
			get { return _Peso; }
			set { _Peso = value; }
		}

		public int FasciaVendita
		{
			get { return _FasciaVendita; }
			set { _FasciaVendita = value; }
		}

		public string Reparto
		{
			get { return _Reparto; }
			set { _Reparto = value; }
		}

		public int InputSourceBCR
		{
			get { return _InputSourceBCR; }
			set { _InputSourceBCR = value; }
		}

		public int PrezzoManuale
		{
			get { return _PrezzoManuale; }
			set { _PrezzoManuale = value; }
		}

		public int ProgressivoNelloScontrino
		{
			get { return _ProgressivoNelloScontrino; }
			set { _ProgressivoNelloScontrino = value; }
		}

		public double PrezzoEffettivoReso
		{
			get { return _PrezzoEffettivoReso; }
			set { _PrezzoEffettivoReso = value; }
		}

		public int ScontabileSubtotale
		{
			get { return _ScontabileSubtotale; }
			set { _ScontabileSubtotale = value; }
		}

		public int NumeroMaggiorazioniManualiApplicate
		{
			get { return _NumeroMaggiorazioniManualiApplicate; }
			set { _NumeroMaggiorazioniManualiApplicate = value; }
		}

		public int NumScontiManualiApplicati
		{
			get { return _NumScontiManualiApplicati; }
			set { _NumScontiManualiApplicati = value; }
		}

		public double ValoreMaggiorazioniManuali
		{
			get { return _ValoreMaggiorazioniManuali; }
			set { _ValoreMaggiorazioniManuali = value; }
		}

		public double ValoreScontiMauali
		{
			get { return _ValoreScontiMauali; }
			set { _ValoreScontiMauali = value; }
		}

		public Dictionary<string, decimal> ElencoLegacyPromoApplicate
		{
			get { return _ElencoLegacyPromoApplicate; }
			set { _ElencoLegacyPromoApplicate = value; }
		}

		public Dictionary<string, decimal> ElencoEvoPromoApplicate
		{
			get { return _ElencoEvoPromoApplicate; }
			set { _ElencoEvoPromoApplicate = value; }
		}

		public Dictionary<string, decimal> ElencoModificatoriApplicati
		{
			get { return _ElencoModificatoriApplicati; }
			set { _ElencoModificatoriApplicati = value; }
		}

		public string CodiceInterno
		{
			get { return _CodiceInterno; }
			set { _CodiceInterno = value; }
		}

		public string TipoEAN
		{
			get { return _TipoEAN; }
			set { _TipoEAN = value; }
		}

		public string EANIdentificato
		{
			get { return _EANIdentificato; }
			set { _EANIdentificato = value; }
		}
	}
}
