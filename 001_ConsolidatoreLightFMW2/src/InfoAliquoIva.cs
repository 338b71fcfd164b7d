/*
 * Copies every field of an ALIQUOTA_SCT into a derived object and adds the position passed by the
 * caller as ProgressivoNelloScontrino.
 */
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	/// <summary>
	/// Classe di supporto per conservare l'ordine dell'aliquoIva nello scontrino
	/// </summary>
	public class InfoAliquoIva : ALIQUOTA_SCT
	{
		public int ProgressivoNelloScontrino;

		public InfoAliquoIva()
		{
			ProgressivoNelloScontrino = 0;
		}

		/// <summary>
		/// The position is stored as given, with no check for duplicates or negative values.
		/// </summary>
		public InfoAliquoIva(ALIQUOTA_SCT vAliquoIva, int Posizione)
		{
			ProgressivoNelloScontrino = Posizione;

			vcL1 = vAliquoIva.vcL1;
			vcRectag = vAliquoIva.vcRectag;
			fcValid = vAliquoIva.fcValid;
			vcFiller1 = vAliquoIva.vcFiller1;
			vdAliquota = vAliquoIva.vdAliquota;
			vdImponibile = vAliquoIva.vdImponibile;
			vcFiller2 = vAliquoIva.vcFiller2;
			vcL2 = vAliquoIva.vcL2;
		}
	}
}
