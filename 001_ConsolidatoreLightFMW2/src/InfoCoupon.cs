/*
 * Builds a COUPON_SCT copy that also carries the caller-supplied position
 * ProgressivoNelloScontrino. The parameterless constructor sets only the position, to 0.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	/// <summary>
	/// classe di supporto per conservare l'ordine dei coupon nello scontrino
	/// </summary>
	public class InfoCoupon : COUPON_SCT
	{
		public int ProgressivoNelloScontrino;

		public InfoCoupon()
		{
			ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// Each field, expiry day, month and year included, is copied one by one; a field added to
		/// COUPON_SCT must also be added here, or it keeps its default.
		/// </summary>
		public InfoCoupon(COUPON_SCT vCoupon, int Posizione)
		{
			ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vCoupon.vcL1;
			this.vcRectag = vCoupon.vcRectag;
			this.fcValid = vCoupon.fcValid;
			this.fcScontabile = vCoupon.fcScontabile;
			this.acCode = vCoupon.acCode;
			this.acDesc = vCoupon.acDesc;
			this.vdPreset = vCoupon.vdPreset;
			this.vdIva = vCoupon.vdIva;
			this.vulPluPointer = vCoupon.vulPluPointer;
			this.acCodePlu = vCoupon.acCodePlu;
			this.vcDay_Scadenza = vCoupon.vcDay_Scadenza;
			this.vcMonth_Scadenza = vCoupon.vcMonth_Scadenza;
			this.vcYear_Scadenza = vCoupon.vcYear_Scadenza;
			this.vcFiller = vCoupon.vcFiller;
			this.vcL2 = vCoupon.vcL2;
		}
	}
}
