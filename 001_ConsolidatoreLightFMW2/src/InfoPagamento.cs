/*
 * Builds a TENDER_SCT copy, amount, conversion, type and timestamp fields included, plus the
 * position supplied by the caller. The default constructor sets only that position, to 0.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	/// <summary>
	/// classe di supporto per conservare l'ordine dei pagamenti
	/// </summary>
	public class InfoPagamento : TENDER_SCT
	{
		public int ProgressivoNelloScontrino;

		public InfoPagamento()
		{
			ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// The position is stored without validation; ordering by it is left to whoever holds these
		/// objects.
		/// </summary>
		public InfoPagamento(TENDER_SCT vTender, int Posizione)
		{
			ProgressivoNelloScontrino = Posizione;
			vcL1 = vTender.vcL1;
			vcRectag = vTender.vcRectag;
			fcValid = vTender.fcValid;
			acCode = vTender.acCode;
			vdAmount = vTender.vdAmount;
			vdConv = vTender.vdConv;
			vulItemPointer = vTender.vulItemPointer;
			acFormato = vTender.acFormato;
			fcTipoTender = vTender.fcTipoTender;
			vcDay = vTender.vcDay;
			vcMonth = vTender.vcMonth;
			vcYear = vTender.vcYear;
			vcHour = vTender.vcHour;
			vcMin = vTender.vcMin;
			vcSec = vTender.vcSec;
			vcFiller = vTender.vcFiller;
			vdQty = vTender.vdQty;
			acDesc = vTender.acDesc;
			vcL2 = vTender.vcL2;
		}
	}
}
