/*
 * Builds an OFFERTA_SCT copy that also carries a receipt position. Along the way it normalises the
 * step count, so a copy never keeps a negative vsNumeroScatti.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	/// <summary>
	/// classe di supporto per conservare qual'era l'ordine delle promozioni de dispositivi classici (killprice/multiprice)
	/// </summary>
	public class InfoOffertaTradizionale : OFFERTA_SCT
	{
		public int ProgressivoNelloScontrino;

		public InfoOffertaTradizionale()
		{
			ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// Fields are copied one by one; any OFFERTA_SCT field missing from this list keeps its
		/// default in the copy.
		/// </summary>
		public InfoOffertaTradizionale(OFFERTA_SCT vofferta, int Posizione)
		{
			ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vofferta.vcL1;
			this.vcRectag = vofferta.vcRectag;
			this.fcValid = vofferta.fcValid;
			this.acDesc = vofferta.acDesc;
			this.fcCumulo = vofferta.fcCumulo;
			this.fcIva = vofferta.fcIva;
			this.vcFlagCause = vofferta.vcFlagCause;
			this.vcFiller1 = vofferta.vcFiller1;
			this.vdAmount = vofferta.vdAmount;
			this.vdIva = vofferta.vdIva;
			this.vsCodice = vofferta.vsCodice;
			this.vsCodiceEffetto = vofferta.vsCodiceEffetto;
			this.adValoreEffetto = vofferta.adValoreEffetto;
			this.vdSogliaPluNum = vofferta.vdSogliaPluNum;
			this.vsNumeroScatti = vofferta.vsNumeroScatti;
			this.vsVolte = vofferta.vsVolte;
			this.acCodPluBollCoup = vofferta.acCodPluBollCoup;
			this.vcScattoRitardato = vofferta.vcScattoRitardato;
			this.vcFiller2 = vofferta.vcFiller2;
			this.vcL2 = vofferta.vcL2;

			// A negative count becomes 1 while zero is kept: -3 gives 1, 0 stays 0 and 2 stays 2.
			// The check runs after the copy, so it sees the source value.
			if (this.vsNumeroScatti < 0)
			{
				this.vsNumeroScatti = 1;
			}
		}
	}
}
