/*
 * Builds a MODIFIER_SCT copy that also carries a receipt position. The default constructor leaves
 * the base fields untouched and sets the position to 0.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class InfoModificatoreManuale : MODIFIER_SCT
	{
		public int ProgressivoNelloScontrino;

		public InfoModificatoreManuale()
		{
			ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// The position is assigned after the field copy; the order does not matter, since none of
		/// the copied fields reads it.
		/// </summary>
		public InfoModificatoreManuale(MODIFIER_SCT msct, int Posizione)
		{
			this.vcL1 = msct.vcL1;
			this.vcRectag = msct.vcRectag;
			this.fcValid = msct.fcValid;
			this.acCode = msct.acCode;
			this.fcVolte = msct.fcVolte;
			this.vcFiller = msct.vcFiller;
			this.vdAmount = msct.vdAmount;
			this.vdIva = msct.vdIva;
			this.vdResult = msct.vdResult;
			this.vdQty = msct.vdQty;
			this.vulItemPointer = msct.vulItemPointer;
			this.vulPrevItemPointer = msct.vulPrevItemPointer;
			this.vsType = msct.vsType;
			this.acDesc = msct.acDesc;
			this.fcIva = msct.fcIva;
			this.fcScontab = msct.fcScontab;
			this.fcSelet = msct.fcSelet;
			this.fcAzzer = msct.fcAzzer;
			this.vcL2 = msct.vcL2;

			this.ProgressivoNelloScontrino = Posizione;
		}
	}
}
