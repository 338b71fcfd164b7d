/*
 * Extends RT_VAT_STATUS_SCT with a ProgressivoNelloScontrino position. The copy constructor
 * reproduces the source's listed fields: two description and rate pairs, one suffixed Fpu and one
 * InDbCassa, plus the gross, taxable and tax totals. It takes the position from Posizione. The
 * default constructor leaves the position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class InfoRTVatStatus : RT_VAT_STATUS_SCT
	{
		public Int32 ProgressivoNelloScontrino;

		public InfoRTVatStatus()
			: base()
		{
			this.ProgressivoNelloScontrino = 0;
		}
		public InfoRTVatStatus(RT_VAT_STATUS_SCT vReadDatiRtVatStatus, int Posizione)
		{
			this.ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vReadDatiRtVatStatus.vcL1;
			this.vcRectag = vReadDatiRtVatStatus.vcRectag;
			this.fcValid = vReadDatiRtVatStatus.fcValid;
			this.vcDocType = vReadDatiRtVatStatus.vcDocType;
			this.vsIndiceAliquotaFpu = vReadDatiRtVatStatus.vsIndiceAliquotaFpu;
			this.vcIsProgrammabile = vReadDatiRtVatStatus.vcIsProgrammabile;
			this.vcFiller1 = vReadDatiRtVatStatus.vcFiller1;
			this.acDescrizioneAliquotaDaFpu = vReadDatiRtVatStatus.acDescrizioneAliquotaDaFpu;
			this.acDescrizioneAliquotaInDbCassa = vReadDatiRtVatStatus.acDescrizioneAliquotaInDbCassa;
			this.acAlphaNaturaEsenzione = vReadDatiRtVatStatus.acAlphaNaturaEsenzione;
			this.vcFiller2 = vReadDatiRtVatStatus.vcFiller2;
			// The Fpu and DbCassa rate values are copied side by side with no comparison, so any
			// difference between them is kept, not settled here.
			this.vdAliquotaIvaDaFpu = vReadDatiRtVatStatus.vdAliquotaIvaDaFpu;
			this.vdAliquotaIvaInDbCassa = vReadDatiRtVatStatus.vdAliquotaIvaInDbCassa;
			this.vdTotaleLordo = vReadDatiRtVatStatus.vdTotaleLordo;
			this.vdTotaleImponibile = vReadDatiRtVatStatus.vdTotaleImponibile;
			this.vdTotaleImposta = vReadDatiRtVatStatus.vdTotaleImposta;
			this.vcFiller3 = vReadDatiRtVatStatus.vcFiller3;
			this.vcL2 = vReadDatiRtVatStatus.vcL2;
		}
	}
}
