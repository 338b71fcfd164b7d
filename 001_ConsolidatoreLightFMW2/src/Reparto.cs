/*
 * Holds per-department totals: quantity, net value, counts and values of manual markups and
 * discounts, and totals of automatic, fidelity and subtotal discounts. It has no logic of its own;
 * callers read and add to the values through plain get/set properties.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class Reparto
	{
		private string _Codice;
		private string _Descrizione;
		private double _QtaArticoli;
		private double _ValoreNetto;
		private int _NumeroMaggiorazioniManualiApplicate;
		private int _NumScontiManualiApplicati;
		private double _ValoreMaggiorazioniManuali;
		private double _ValoreScontiMauali;

		private double _ValoreTotaleScontiAutomatici;
		private double _ValoreTotaleScontiFidelity;
		private double _ValoreTotaleScontiAlSubtotale;

		/// <summary>
		/// Codes start as empty strings and every counter or amount at 0, so a caller can add to
		/// them directly.
		/// </summary>
		public Reparto()
		{
			_Codice = string.Empty;
			_Descrizione = string.Empty;
			_QtaArticoli = 0;
			_ValoreNetto = 0;
			_NumeroMaggiorazioniManualiApplicate = 0;
			_NumScontiManualiApplicati = 0;
			_ValoreMaggiorazioniManuali = 0;
			_ValoreScontiMauali = 0;
			_ValoreTotaleScontiAutomatici = 0;
			_ValoreTotaleScontiFidelity = 0;
			_ValoreTotaleScontiAlSubtotale = 0;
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

		public double QuantitaArticoli
		{
			get { return _QtaArticoli; }
			set { _QtaArticoli = value; }
		}

		/// <summary>
		/// The stored value is returned as is; nothing here recomputes it from the discount or
		/// markup totals.
		/// </summary>
		public double ValoreNetto
		{
			get { return _ValoreNetto; }
			set { _ValoreNetto = value; }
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

		/// <summary>
		/// Property name used as it stands by callers; it maps straight to the field.
		/// </summary>
		public double ValoreScontiMauali
		{
			get { return _ValoreScontiMauali; }
			set { _ValoreScontiMauali = value; }
		}

		public double ValoreTotaleScontiAutomatici
		{
			get { return _ValoreTotaleScontiAutomatici; }
			set { _ValoreTotaleScontiAutomatici = value; }
		}

		public double ValoreTotaleScontiFidelity
		{
			get { return _ValoreTotaleScontiFidelity; }
			set { _ValoreTotaleScontiFidelity = value; }
		}

		public double ValoreTotaleScontiAlSubtotale
		{
			get { return _ValoreTotaleScontiAlSubtotale; }
			set { _ValoreTotaleScontiAlSubtotale = value; }
		}
	}
}
