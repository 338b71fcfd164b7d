/*
 * Models one sale line of a receipt: code, description, price, quantity, VAT, department, flags,
 * discount counters and totals, and offer and basket links. The parameterless constructor starts
 * everything empty or zero. The other constructor decodes a LibUtilitySct.PLU_SCT record: it trims
 * its character arrays, splits one flag byte into separate fields, rounds the net sale price and
 * copies offer codes and basket pieces position by position. Clona overwrites an instance with
 * most values of another, and Equals and GetHashCode identify a line by PLU code alone.
 * QtaNelPaniere, CodiceUnionePaniere and ResiduoNONScontato derive values from the stored lists
 * and totals.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

namespace ConsolidatoreLightFMW2
{
    /// <summary>
    /// Classe per il PLU e quindi l' articolo di vendita
    /// </summary>
    public class Articolo
    {
        // variabili di istanza
        private char _Validita;
        private string _CodicePlu;
        private string _Descrizione;
        private double _PrezzoPrimario;
        /// <summary>
        /// Can be fractional or negative. In the struct constructor its fractional part switches
        /// the net price to two-decimal rounding, and a magnitude within 0.001 makes
        /// ResiduoNONScontato return 0.
        /// </summary>
        private double _Quantita;
        private double _Iva;
        private double _PesoPlu;
        private int _FasciaVendita;
        private string _Reparto;
        private string _DescrizioneReparto;
        private int _ScontabileSubtotale;
        private double _PrezzoEffettivoPlu;
        private int _CodicePromozioneFidelity;
        private double _NumeroCouponAttivi;
        private int _InputSourceBCR;
        private int _PrezzoManuale;
        private int _BolliniRegalati;
        private int _BolliniSpesi;
        private double _PrezzoNettoDiVendita;
        private int _NumeroMaggiorazioniManualiApplicate;
        private int _NumScontiManualiApplicati;
        private double _ValoreMaggiorazioniManuali;
        private double _ValoreScontiMauali;
        private int _NumeroScontiAutomatici;
        private int _NumeroScontiFidelity;
        private double _ValoreTotaleScontiAutomatici;
        private double _ValoreTotaleScontiFidelity;
        private double _ValoreTotaleScontiAlSubtotale;
        private int _ProgressivoNelloScontrino;
        /// <summary>
        /// Offer codes in quantity and in amount, and the basket pieces below, are kept position by
        /// position as in the source arrays. QtaNelPaniere pairs an index in either code list with
        /// the same index in _PezziPaniere.
        /// </summary>
        private List<int> _LegameOfferteInQuantita;
        private List<int> _LegameOfferteInAmmontare;
        private List<double> _PezziPaniere;
        private int _NumeroScontiAutomaticiOldStile;
        private int _NumeroScontiFidelityOldStile;
        private double _ValoreTotaleScontiAutomaticiOldStile;
        private double _ValoreTotaleScontiFidelityOldStile;
        private double _ValoreTotaleScontiAlSubtotaleOldStile;
        /// <summary>
        /// Starts empty in both constructors and is not filled from the record.
        /// </summary>
        private List<string> _LegameEvoPromo;
        private double _PozzoAppoggioCalcoli; // Utilizzato per il conteggio nei passaggi di percentuali di sconto
        private double _vdAmount;
        private double _QuantitaScontata;
        /// <summary>
        /// Raw flag bytes are copied unchanged from the record; only _fcBCRCouponAttivo is also
        /// decoded, at construction time, into InputSourceBCR, PrezzoManuale and the stamp
        /// counters.
        /// </summary>
        private Byte _fcBCRCouponAttivo;
        private Byte _fcMinAmtSet;
        private Byte _fcItemizer2;
        private Byte _fcBapPostPlu;
        private Byte _fcMaxAmtSet;
        // Non serializzabili
        private Dictionary<string, decimal> _ElencoLegacyPromoApplicate;
        private Dictionary<string, decimal> _ElencoEvoPromoApplicate;
        private Dictionary<String, Decimal> _ElencoModificatoriApplicati;
        private String _CodiceInterno;
        private InfoVuoti _InfoVuotoCollegato;
        private string _TipoEAN;
        private string _EANIdentificato;

        /// <summary>
        /// Costruttore vuoto. Da utilizzare per le istanze da completare a post
        /// </summary>
        public Articolo()
        {
            // Every string starts empty, every list and dictionary is allocated and
            // InfoVuotoCollegato is a new InfoVuoti, so callers can add to them without null
            // checks. XmlSerializer also needs this public parameterless form to rebuild an
            // instance. Validita starts as 'N'.
            _Validita = 'N';
            _CodicePlu = String.Empty;
            _Descrizione = String.Empty;
            _PrezzoPrimario = 0;
            _Quantita = 0;
            _Iva = 0;
            _PesoPlu = 0;
            _FasciaVendita = 0;
            _Reparto = String.Empty;
            _DescrizioneReparto = String.Empty;
            _ScontabileSubtotale = 0;
            _PrezzoEffettivoPlu = 0;
            _CodicePromozioneFidelity = 0;
            _NumeroCouponAttivi = 0;
            _InputSourceBCR = 0;
            _PrezzoManuale = 0;
            _BolliniRegalati = 0;
            _BolliniSpesi = 0;
            _PrezzoNettoDiVendita = 0;
            _NumeroMaggiorazioniManualiApplicate = 0;
            _NumScontiManualiApplicati = 0;
            _ValoreMaggiorazioniManuali = 0;
            _ValoreScontiMauali = 0;
            _ValoreTotaleScontiAutomatici = 0;
            _ValoreTotaleScontiFidelity = 0;
            _ValoreTotaleScontiAlSubtotale = 0;
            _ProgressivoNelloScontrino = 0;
            _LegameOfferteInQuantita = new List<int>();
            _LegameOfferteInAmmontare = new List<int>();
            _PezziPaniere = new List<double>();
            _NumeroScontiAutomatici = 0;
            _NumeroScontiFidelity = 0;
            _NumeroScontiAutomaticiOldStile = 0;
            _NumeroScontiFidelityOldStile = 0;
            _ValoreTotaleScontiAutomaticiOldStile = 0;
            _ValoreTotaleScontiFidelityOldStile = 0;
            _ValoreTotaleScontiAlSubtotaleOldStile = 0;
            _LegameEvoPromo = new List<string>();
            _PozzoAppoggioCalcoli = 0;
            _vdAmount = 0;
            // Flag bytes start at 0 here, so a blank article reports no bits set in
            // FcBCRCouponAttivo.
            this._QuantitaScontata = 0;
            this._fcBCRCouponAttivo = 0;
            this._fcMinAmtSet = 0;
            this._fcItemizer2 = 0;
            this._fcBapPostPlu = 0;
            this._fcMaxAmtSet = 0;
            this._ElencoLegacyPromoApplicate = new Dictionary<string, decimal>();
            this._ElencoEvoPromoApplicate = new Dictionary<string, decimal>();
            this._ElencoModificatoriApplicati = new Dictionary<string, decimal>();
            this._CodiceInterno = string.Empty;
            this._InfoVuotoCollegato = new InfoVuoti();
            this._TipoEAN = string.Empty;
            this._EANIdentificato = string.Empty;
        }

        /// <summary>
        /// Costruttore da QueueName.PLU
        /// Per un costruttore delle classi PLU2 -> classe Articolo
        /// </summary>
        /// <param name="dati"></param>
        public Articolo(LibUtilitySct.PLU_SCT dati, int ProgressivoNelloScontrino)
        {
            // Truncation goes toward zero, so 2.7 gives 2 and -1.5 gives -1; only the fractional
            // part decides the rounding precision below.
            double integerQta = Math.Truncate(dati.vdQty);
            // Starts at 9 decimals and whole quantities keep it, so 1.2345 * 2 stays 2.469 instead
            // of becoming 2.47.
            int coeffArrot = ConsolidatoreLightFMW2.CommonDefine.PRECISIONE_ARROTONDAMENTI;
            // Example: qty 1.5 gives 1.50 - 1 = 0.5, which exceeds EPSILON, so 2 decimals are
            // used. Then amount 2.40 * 1.5 = 3.60. With qty 3 the difference is 0 and the
            // precision stays at 9. A negative fractional qty such as -1.5 gives -0.5, whose
            // magnitude exceeds EPSILON, so it also uses 2.
            if (Math.Abs(Math.Round(dati.vdQty, 2, MidpointRounding.AwayFromZero) - integerQta) > CommonDefine.EPSILON)
                coeffArrot = 2;
            // Rounding goes away from zero at midpoints: amount 1.25 with quantity 0.5 gives
            // 0.625, which becomes 0.63; with quantity -0.5 it becomes -0.63.
            _PrezzoNettoDiVendita = Math.Round(dati.vdAmount * dati.vdQty, coeffArrot, MidpointRounding.AwayFromZero);

            // The position of the line within the receipt comes from the caller rather than from
            // the record.
            _ProgressivoNelloScontrino = ProgressivoNelloScontrino;
            // The record's fcValid value is taken as a character code, so 78 becomes 'N'.
            _Validita = (char)dati.fcValid;
            // NUL padding is replaced by spaces and then trimmed, so "AB\0\0" gives "AB". A NUL
            // between characters becomes an inner space rather than ending the string.
            _CodicePlu = (new string(dati.acCode)).Replace('\0', ' ').Trim();
            _Descrizione = (new string(dati.acDesc)).Replace('\0', ' ').Trim();
            _PrezzoPrimario = dati.vdAmount;
            _Quantita = dati.vdQty;
            _Iva = dati.vdIva;
            _PesoPlu = dati.vdPeso;
            _FasciaVendita = (int)dati.vcPriceBand;
            _Reparto = (new string(dati.acReparto)).Replace('\0', ' ').Trim();
            _DescrizioneReparto = (new string(dati.acDescrizioneReparto)).Replace('\0', ' ').Trim();
            _ScontabileSubtotale = (int)dati.fcScontabSub - (int)'0';
            // Any character below '0', such as a NUL that yields -48, is clamped to 0; characters
            // above '9' pass through as larger numbers.
            if (_ScontabileSubtotale < 0)
                _ScontabileSubtotale = 0;
            // PrezzoEffettivoPlu takes the record's unit price as is, while PrezzoPrimario and
            // VdAmount take vdAmount; none of them is rounded here.
            _PrezzoEffettivoPlu = dati.vdPrezzoUnitario;
            _CodicePromozioneFidelity = (int)dati.vusCodicePromo;
            // Passing through short drops any fractional part before the value is widened back to
            // double.
            _NumeroCouponAttivi = (short)dati.vdNumCouponAttivi;
            // Bits of fcBCRCouponAttivo are tested one at a time: 0x02 sets InputSourceBCR, 0x04
            // sets PrezzoManuale, and 0x08 and 0x10 copy vsTotPromo into BolliniRegalati and
            // BolliniSpesi. For 0x0A, InputSourceBCR and BolliniRegalati are set while
            // PrezzoManuale and BolliniSpesi stay 0.
            if ((dati.fcBCRCouponAttivo & (int)'\x02') != 0)
                _InputSourceBCR = 1;
            else
                _InputSourceBCR = 0;
            if ((dati.fcBCRCouponAttivo & (int)'\x04') != 0)
                _PrezzoManuale = 1;
            else
                _PrezzoManuale = 0;
            if ((dati.fcBCRCouponAttivo & (int)'\x08') != 0)
                _BolliniRegalati = dati.vsTotPromo;
            else
                _BolliniRegalati = 0;
            // If both 0x08 and 0x10 are set, BolliniRegalati and BolliniSpesi both receive the
            // same vsTotPromo.
            if ((dati.fcBCRCouponAttivo & (int)'\x10') != 0)
                _BolliniSpesi = dati.vsTotPromo;
            else
                _BolliniSpesi = 0;
            // The lists are allocated anew here because this constructor does not run the
            // parameterless one.
            this._LegameOfferteInAmmontare = new List<int>();
            // Every code is copied, zeros included, so these lists keep the same positions as
            // the source arrays and as PezziPaniere below.
            foreach (int legameOffAmm in dati.asCodOffAmt)
            {
                this._LegameOfferteInAmmontare.Add(legameOffAmm);
            }
            this._LegameOfferteInQuantita = new List<int>();
            foreach (int legameOffNum in dati.asCodOffNum)
            {
                this._LegameOfferteInQuantita.Add(legameOffNum);
            }
            // CodiceUnionePaniere also reads entry 9 of this list, which needs at least ten
            // entries.
            this._PezziPaniere = new List<double>();
            foreach(double d in dati.adPezziPaniere)
            {
                this._PezziPaniere.Add(d);
            }
            // Discount counters and totals start at zero and are set only through the properties.
            // NumeroScontiAutomatici and NumeroScontiFidelity are not listed and stay at their
            // default 0.
            _NumeroMaggiorazioniManualiApplicate = 0;
            _NumScontiManualiApplicati = 0;
            _ValoreMaggiorazioniManuali = 0;
            _ValoreScontiMauali = 0;
            _ValoreTotaleScontiAutomatici = 0;
            _ValoreTotaleScontiFidelity = 0;
            _ValoreTotaleScontiAlSubtotale = 0;
            _NumeroScontiAutomaticiOldStile = 0;
            _NumeroScontiFidelityOldStile = 0;
            _ValoreTotaleScontiAutomaticiOldStile = 0;
            _ValoreTotaleScontiFidelityOldStile = 0;
            _ValoreTotaleScontiAlSubtotaleOldStile = 0;
            _LegameEvoPromo = new List<string>();
            _PozzoAppoggioCalcoli = 0;
            // VdAmount starts equal to PrezzoPrimario, but the two are separate fields and can
            // later diverge.
            _vdAmount = dati.vdAmount;
            this._QuantitaScontata = 0;
            // The raw byte is kept next to the decoded fields. Setting FcBCRCouponAttivo later
            // does not recompute InputSourceBCR, PrezzoManuale or the stamp counters.
            this._fcBCRCouponAttivo = dati.fcBCRCouponAttivo;
            this._fcMinAmtSet = dati.fcMinAmtSet;
            this._fcItemizer2 = dati.fcItemizer2;
            this._fcBapPostPlu = dati.fcBapPostPlu;
            this._fcMaxAmtSet = dati.fcMaxAmtSet;
            // Each instance gets fresh dictionaries, so none shares applied-promotion collections
            // at creation.
            this._ElencoLegacyPromoApplicate = new Dictionary<string, decimal>();
            this._ElencoEvoPromoApplicate=new Dictionary<string,decimal>();
            this._ElencoModificatoriApplicati=new Dictionary<string,decimal>();
            this._CodiceInterno = string.Empty;
            this._TipoEAN = string.Empty;
            this._EANIdentificato = string.Empty;
        }

        /// <summary>
        /// Validita' riga
        /// </summary>
        public char Validita
        {
            get { return _Validita; }
            set { _Validita = value; }
        }

        /// <summary>
        /// Codice Plu
        /// </summary>
        public string CodicePlu
        {
            get { return _CodicePlu; }
            set { _CodicePlu = value; }
        }

        /// <summary>
        /// Descrizione
        /// </summary>
        public string Descrizione
        {
            get { return _Descrizione; }
            set { _Descrizione = value; }
        }

        /// <summary>
        /// Prezzo Primario
        /// </summary>
        public double PrezzoPrimario
        {
            get { return _PrezzoPrimario; }
            set { _PrezzoPrimario = value; }
        }

        /// <summary>
        /// Quantita
        /// </summary>
        public double Quantita
        {
            get { return _Quantita; }
            set { _Quantita = value; }
        }

        /// <summary>
        /// Iva
        /// </summary>
        public double Iva
        {
            get { return _Iva; }
            set { _Iva = value; }
        }

        /// <summary>
        /// Peso Plu
        /// </summary>
        public double PesoPlu
        {
            get { return _PesoPlu; }
            set { _PesoPlu = value; }
        }

        /// <summary>
        /// Fascia di Vendita
        /// </summary>
        public int FasciaVendita
        {
            get { return _FasciaVendita; }
            set { _FasciaVendita = value; }
        }

        /// <summary>
        /// Reparto
        /// </summary>
        public string Reparto
        {
            get { return _Reparto; }
            set { _Reparto = value; }
        }

        /// <summary>
        /// DescrizioneReparto
        /// </summary>
        public string DescrizioneReparto
        {
            get { return _DescrizioneReparto; }
            set { _DescrizioneReparto = value; }
        }

        /// <summary>
        /// Scontabile al Subtotale
        /// </summary>
        public int ScontabileSubtotale
        {
            // The setter takes any int; the clamp to 0 happens only in the struct constructor.
            get { return _ScontabileSubtotale; }
            set { _ScontabileSubtotale = value; }
        }

        /// <summary>
        /// Prezzo Effettivo PLU
        /// </summary>
        public double PrezzoEffettivoPlu
        {
            get { return _PrezzoEffettivoPlu; }
            set { _PrezzoEffettivoPlu = value; }
        }

        /// <summary>
        /// Codice Promozione Fidelity
        /// </summary>
        public int CodicePromozioneFidelity
        {
            get { return _CodicePromozioneFidelity; }
            set { _CodicePromozioneFidelity = value; }
        }

        /// <summary>
        /// Numero di Coupon Attivi
        /// </summary>
        public double NumeroCouponAttivi
        {
            get { return _NumeroCouponAttivi; }
            set { _NumeroCouponAttivi = value; }
        }

        /// <summary>
        /// Input Source BCR
        /// </summary>
        public int InputSourceBCR
        {
            // Holds 0 or 1 when built from the record; the setter accepts any value and does not
            // update FcBCRCouponAttivo.
            get { return _InputSourceBCR; }
            set { _InputSourceBCR = value; }
        }

        /// <summary>
        /// Prezzo Manuale
        /// </summary>
        public int PrezzoManuale
        {
            get { return _PrezzoManuale; }
            set { _PrezzoManuale = value; }
        }

        /// <summary>
        /// BolliniRegalati
        /// </summary>
        public int BolliniRegalati
        {
            get { return _BolliniRegalati; }
            set { _BolliniRegalati = value; }
        }

        /// <summary>
        /// BolliniSpesi
        /// </summary>
        public int BolliniSpesi
        {
            get { return _BolliniSpesi; }
            set { _BolliniSpesi = value; }
        }

        /// <summary>
        /// Prezzo Netto di Vendita
        /// </summary>
        public double PrezzoNettoDiVendita
        {
            // The value is already rounded when built from the record; the setter stores the value
            // as given, with no rounding.
            get { return _PrezzoNettoDiVendita; }
            set { _PrezzoNettoDiVendita = value; }
        }

        /// <summary>
        /// Numero Maggiorazioni Manuali Applicate
        /// </summary>
        public int NumeroMaggiorazioniManualiApplicate
        {
            get { return _NumeroMaggiorazioniManualiApplicate; }
            set { _NumeroMaggiorazioniManualiApplicate = value; }
        }

        /// <summary>
        /// NumScontiManualiApplicati
        /// </summary>
        public int NumScontiManualiApplicati
        {
            get { return _NumScontiManualiApplicati; }
            set { _NumScontiManualiApplicati = value; }
        }

        /// <summary>
        /// Valore Maggiorazioni Manuali
        /// </summary>
        public double ValoreMaggiorazioniManuali
        {
            get { return _ValoreMaggiorazioniManuali; }
            set { _ValoreMaggiorazioniManuali = value; }
        }

        /// <summary>
        /// Valore Sconti Manuali
        /// </summary>
        public double ValoreScontiMauali
        {
            get { return _ValoreScontiMauali; }
            set { _ValoreScontiMauali = value; }
        }

        /// <summary>
        /// Valore Totale Sconti Automatici
        /// </summary>
        public double ValoreTotaleScontiAutomatici
        {
            get { return _ValoreTotaleScontiAutomatici; }
            set { _ValoreTotaleScontiAutomatici = value; }
        }

        /// <summary>
        /// Valore Totale Sconti Fidelity
        /// </summary>
        public double ValoreTotaleScontiFidelity
        {
            get { return _ValoreTotaleScontiFidelity; }
            set { _ValoreTotaleScontiFidelity = value; }
        }

        /// <summary>
        /// Valore Totale Sconti al Subtotale
        /// </summary>
        public double ValoreTotaleScontiAlSubtotale
        {
            // ResiduoNONScontato subtracts this total, whereas it adds the automatic and manual
            // discount totals.
            get { return _ValoreTotaleScontiAlSubtotale; }
            set { _ValoreTotaleScontiAlSubtotale = value; }
        }

        /// <summary>
        /// Offerte in Quantita
        /// </summary>
        public List<int> LegameOfferteInQuantita
        {
            // The setter keeps the caller's list reference, so later changes to that list show
            // here, and Clona will clear and refill that same list in place.
            get { return _LegameOfferteInQuantita; }
            set { _LegameOfferteInQuantita = value; }
        }

        /// <summary>
        /// Offerte in Ammontare
        /// </summary>
        public List<int> LegameOfferteInAmmontare
        {
            get { return _LegameOfferteInAmmontare; }
            set { _LegameOfferteInAmmontare = value; }
        }

        /// <summary>
        /// Pezzi paniere
        /// </summary>
        public List<double> PezziPaniere
        {
            // Must stay aligned by index with the two offer lists for QtaNelPaniere to pair codes
            // and quantities; a lookup past the end of a shorter list returns 0.
            get { return _PezziPaniere; }
            set { _PezziPaniere = value; }
        }

        /// <summary>
        /// Progressivo nello scontrino del PLU
        /// </summary>
        public int ProgressivoNelloScontrino
        {
            get { return _ProgressivoNelloScontrino; }
            set { _ProgressivoNelloScontrino = value; }
        }
        
        /// <summary>
        /// Numero di sconti automatici
        /// </summary>
        public int NumeroScontiAutomatici
        {
            get { return _NumeroScontiAutomatici; }
            set { _NumeroScontiAutomatici = value; }
        }

        /// <summary>
        /// Numero di sconti fidelity
        /// </summary>
        public int NumeroScontiFidelity
        {
            get { return _NumeroScontiFidelity; }
            set { _NumeroScontiFidelity = value; }
        }

        /// <summary>
        /// Numero di sconti automatici
        /// </summary>
        public int NumeroScontiAutomaticiOldStile
        {
            get { return _NumeroScontiAutomaticiOldStile; }
            set { _NumeroScontiAutomaticiOldStile = value; }
        }

        /// <summary>
        /// Numero di sconti fidelity
        /// </summary>
        public int NumeroScontiFidelityOldStile
        {
            get { return _NumeroScontiFidelityOldStile; }
            set { _NumeroScontiFidelityOldStile = value; }
        }

        public double ValoreTotaleScontiAutomaticiOldStile
        {
            get { return _ValoreTotaleScontiAutomaticiOldStile; }
            set { _ValoreTotaleScontiAutomaticiOldStile = value; }
        }

        public double ValoreTotaleScontiFidelityOldStile
        {
            get { return _ValoreTotaleScontiFidelityOldStile; }
            set { _ValoreTotaleScontiFidelityOldStile = value; }
        }

        public double ValoreTotaleScontiAlSubtotaleOldStile
        {
            get { return _ValoreTotaleScontiAlSubtotaleOldStile; }
            set { _ValoreTotaleScontiAlSubtotaleOldStile = value; }
        }

        public List<string> LegameEvoPromo
        {
            get { return _LegameEvoPromo; }
            set { _LegameEvoPromo = value; }
        }

        public double PozzoAppoggioCalcoli
        {
            get { return _PozzoAppoggioCalcoli; }
            set { _PozzoAppoggioCalcoli = value; }
        }

        public double VdAmount
        {
            // Clona copies it together with PrezzoPrimario, but it is stored separately, so each
            // must be updated on its own.
            get { return _vdAmount; }
            set { _vdAmount = value; }
        }

        public double QuantitaScontata
        {
            get { return _QuantitaScontata; }
            set { _QuantitaScontata = value; }
        }

        public string CodiceUnionePaniere
        {
            get
            {
                // Returns entry 9 as text only when there are at least ten entries and it is not
                // zero, so 42 gives "42"; otherwise it returns the empty string. ToString uses the
                // current culture, so 1.5 may appear as "1,5".
                String wRis=String.Empty;
                if (PezziPaniere.Count>=10 && PezziPaniere[9] !=0)
                {
                    wRis = PezziPaniere[9].ToString();
                }
                return wRis;
            }
        }

        public decimal ResiduoNONScontato
        {
            get {
                Decimal wRis;
                wRis=0;
                // Casting a double that is NaN, infinite or beyond the decimal range throws
                // OverflowException, and the empty catch then returns 0.
                try
                {
                    // Quantities within 0.001 of zero leave the result 0. Otherwise it is the net
                    // price plus the automatic and manual discount totals minus the subtotal
                    // discount total, e.g. 10 + 1.5 + 0.5 - 2 = 10. Fidelity discounts and manual
                    // surcharges do not enter.
                    if (Math.Abs(this.Quantita)>0.001)
                        wRis=(Decimal)this.PrezzoNettoDiVendita+((Decimal)this.ValoreTotaleScontiAutomatici+(Decimal)this.ValoreScontiMauali-(Decimal)this.ValoreTotaleScontiAlSubtotale);
                }
                catch
                {
                }
                return wRis;
            }
        }

        public Byte FcBCRCouponAttivo
        {
            get { return _fcBCRCouponAttivo; }
            set { _fcBCRCouponAttivo = value; }
        }

        public Byte FcMinAmtSet
        {
            get { return _fcMinAmtSet; }
            set { _fcMinAmtSet = value; }
        }

        public Byte FcItemizer2
        {
            get { return _fcItemizer2; }
            set { _fcItemizer2 = value; }
        }

        public Byte FcBapPostPlu
        {
            get
            {
                return _fcBapPostPlu;
            }
            set
            {
                _fcBapPostPlu = value;
            }
        }

        public Byte FcMaxAmtSet
        {
            get
            {
                return _fcMaxAmtSet;
            }
            set
            {
                _fcMaxAmtSet = value;
            }
        }

        /// <summary>
        /// XmlSerializer cannot handle Dictionary types, so the three dictionaries are marked
        /// XmlIgnore; without it, building a serializer for Articolo would fail. After
        /// deserialization they hold the empty dictionaries from the parameterless constructor.
        /// </summary>
        [XmlIgnore]
        public Dictionary<string, decimal> ElencoLegacyPromoApplicate
        {
            get
            {
                return _ElencoLegacyPromoApplicate;
            }
            set
            {
                _ElencoLegacyPromoApplicate = value;
            }
        }

        [XmlIgnore]
        public Dictionary<string, decimal> ElencoEvoPromoApplicate
        {
            get
            {
                return _ElencoEvoPromoApplicate;
            }
            set
            {
                _ElencoEvoPromoApplicate = value;
            }
        }

        [XmlIgnore]
        public Dictionary<String, Decimal> ElencoModificatoriApplicati
        {
            get
            {
                return _ElencoModificatoriApplicati;
            }
            set
            {
                _ElencoModificatoriApplicati = value;
            }
        }

        public String CodiceInterno
        {
            get
            {
                return _CodiceInterno;
            }
            set
            {
                _CodiceInterno = value;
            }
        }

        public InfoVuoti InfoVuotoCollegato
        {
            get
            {
                return _InfoVuotoCollegato;
            }
            set
            {
                _InfoVuotoCollegato = value;
            }
        }

        /// <summary>
        /// Serialized with the article because, unlike the three dictionaries, it has no XmlIgnore.
        /// </summary>
        public string TipoEAN
        {
            get
            {
                return _TipoEAN;
            }
            set
            {
                _TipoEAN = value;
            }
        }

        public string EANIdentificato
        {
            get
            {
                return _EANIdentificato;
            }
            set
            {
                _EANIdentificato = value;
            }
        }

        public override bool Equals(object obj)
        {
            //Se il parametro della chiamata è nullo si ritorna false.
            bool wRis = false;
            // Different runtime types never match, so a subclass instance is not equal to a plain
            // Articolo even with the same PLU.
            if (obj == null ||  GetType() != obj.GetType())
                return wRis;
            else
            {
                // Only CodicePlu is compared, with ordinal string equality, so lines with
                // different quantities, prices or positions are equal. List.IndexOf, Contains and
                // Dictionary keys treat them as one article.
                Articolo tmpArt = (Articolo)obj;
                // I parametri minimi per vedere chi combacia e il PLU
                if (this._CodicePlu == tmpArt.CodicePlu)
                    wRis = true;
            }
            return wRis;
        }

        public override int GetHashCode()
        {
 	        // The hash comes from the PLU code to match Equals. Changing CodicePlu while the
 	        // article sits in a HashSet or as a Dictionary key leaves it under the old hash, and
 	        // lookups will miss it.
 	        return this._CodicePlu.GetHashCode();
        }

        /// <summary>
        /// Clona un articolo reinizializzando tutti i valori
        /// </summary>
        /// <param name="x"></param>
        public void Clona(Articolo x)
        {
            // Only the fields assigned here are copied. NumeroScontiAutomatici,
            // NumeroScontiFidelity, the OldStile values, LegameEvoPromo, the flag bytes, the
            // dictionaries, CodiceInterno and the EAN fields keep this instance's values.
            _Validita = x.Validita;
            _CodicePlu = x.CodicePlu;
            _Descrizione = x.Descrizione;
            _PrezzoPrimario = x.PrezzoPrimario;
            _Quantita = x.Quantita;
            _Iva = x.Iva;
            _PesoPlu = x.PesoPlu;
            _FasciaVendita = x.FasciaVendita;
            _Reparto = x.Reparto;
            _DescrizioneReparto = x.DescrizioneReparto;
            _ScontabileSubtotale = x.ScontabileSubtotale;
            _PrezzoEffettivoPlu = x.PrezzoEffettivoPlu;
            _CodicePromozioneFidelity = x.CodicePromozioneFidelity;
            _NumeroCouponAttivi = x.NumeroCouponAttivi;
            _InputSourceBCR = x.InputSourceBCR;
            _PrezzoManuale = x.PrezzoManuale;
            _BolliniRegalati = x.BolliniRegalati;
            _BolliniSpesi = x.BolliniSpesi;
            _PrezzoNettoDiVendita = x.PrezzoNettoDiVendita;
            _NumeroMaggiorazioniManualiApplicate = x.NumeroMaggiorazioniManualiApplicate;
            _NumScontiManualiApplicati = x.NumScontiManualiApplicati;
            _ValoreMaggiorazioniManuali = x.ValoreMaggiorazioniManuali;
            _ValoreScontiMauali = x.ValoreScontiMauali;
            _ValoreTotaleScontiAutomatici = x.ValoreTotaleScontiAutomatici;
            _ValoreTotaleScontiFidelity = x.ValoreTotaleScontiFidelity;
            _ValoreTotaleScontiAlSubtotale = x.ValoreTotaleScontiAlSubtotale;
            _ProgressivoNelloScontrino = x.ProgressivoNelloScontrino;
            // Lists are cleared and refilled in place rather than replaced, so this instance keeps
            // its own list objects and later changes to x's lists do not reach it; ToArray takes a
            // snapshot before adding.
            _LegameOfferteInQuantita.Clear();
            _LegameOfferteInQuantita.AddRange(x.LegameOfferteInQuantita.ToArray());
            _LegameOfferteInAmmontare.Clear();
            _LegameOfferteInAmmontare.AddRange(x._LegameOfferteInAmmontare.ToArray());
            _PezziPaniere.Clear();
            _PezziPaniere.AddRange(x._PezziPaniere.ToArray());
            _PozzoAppoggioCalcoli = x.PozzoAppoggioCalcoli;
            _vdAmount=x.VdAmount;
            _QuantitaScontata = x.QuantitaScontata;
            // Only the reference is copied, so both articles then share one InfoVuoti and a change
            // through either shows in both.
            _InfoVuotoCollegato = x._InfoVuotoCollegato;
        }

        /// <summary>
        /// Returns the basket quantity at the same position as the offer code in
        /// LegameOfferteInQuantita, or else in LegameOfferteInAmmontare. It returns 0 when the code is absent.
        /// </summary>
        public double QtaNelPaniere(int CodiceOfferta)
        {
            // Zero codes are kept in the lists, so asking for code 0 returns the quantity at the
            // first zero slot rather than 0.
            double wRis = 0;
            // If PezziPaniere is shorter than the code list, indexing throws
            // ArgumentOutOfRangeException and the empty catch leaves the result 0.
            try
            {
                // Gestione promo con in definizione 2 legami paniere
                int index = this.LegameOfferteInQuantita.IndexOf(CodiceOfferta);
                // IndexOf returns the first match, and the quantity list is searched first. A code
                // present in both lists therefore takes its quantity from its position in the
                // quantity list.
                if (index >= 0)
                {
                    wRis = this.PezziPaniere[index];
                }
                else
                {
                    index = this.LegameOfferteInAmmontare.IndexOf(CodiceOfferta);
                    if (index >= 0)
                    {
                        wRis = this.PezziPaniere[index];
                    }
                }
            }
            catch
            {
            }

            // Returns 0 for an absent code, an index past the end of PezziPaniere, or a basket
            // quantity that is itself 0; callers cannot tell these apart.
            return wRis;
        }
    }
}
