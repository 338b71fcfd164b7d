/*
 * Builds a SUBTOTAL_SCT copy that keeps the subtotal amount and its timestamp fields, plus the
 * caller-supplied receipt position.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	// classe di supporto per conservare qual'era l'ordine dei tastini nello scontrino
	public class InfoSubTotale : SUBTOTAL_SCT
	{
		public int ProgressivoNelloScontrino;

		public InfoSubTotale()
		{
			this.ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// Every field, filler bytes included, is copied one by one; any new SUBTOTAL_SCT field
		/// would have to be added here as well.
		/// </summary>
		public InfoSubTotale(SUBTOTAL_SCT	vSubtotale_Sct, int Posizione)
		{
			this.ProgressivoNelloScontrino = Posizione;

			this.vcL1 = vSubtotale_Sct.vcL1;
			this.vcRectag = vSubtotale_Sct.vcRectag;
			this.fcValid = vSubtotale_Sct.fcValid;
			this.vcFiller1 = vSubtotale_Sct.vcFiller1;
			this.vdSubTotal = vSubtotale_Sct.vdSubTotal;
			this.vcDay = vSubtotale_Sct.vcDay;
			this.vcMonth = vSubtotale_Sct.vcMonth;
			this.vcYear = vSubtotale_Sct.vcYear;
			this.vcHour = vSubtotale_Sct.vcHour;
			this.vcMin = vSubtotale_Sct.vcMin;
			this.vcSec = vSubtotale_Sct.vcSec;
			this.vcFiller2 = vSubtotale_Sct.vcFiller2;
			this.vcL2 = vSubtotale_Sct.vcL2;
		}
	}
}
