/*
 * Extends RT_FILE_STATUS_SCT with a ProgressivoNelloScontrino position. The copy constructor
 * copies the source's listed fields and takes the position from Posizione. The default constructor
 * leaves the position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class InfoRTFileStatus : RT_FILE_STATUS_SCT
	{
		public Int32 ProgressivoNelloScontrino;

		public InfoRTFileStatus()
			: base()
		{
			this.ProgressivoNelloScontrino = 0;
		}
		public InfoRTFileStatus(RT_FILE_STATUS_SCT vReadDatiRtFileStatus, int Posizione)
		{
			// All four filler fields are copied along with the data, so the listed members equal
			// the source. Reference-typed members end up shared with it.
			this.ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vReadDatiRtFileStatus.vcL1;
			this.vcRectag = vReadDatiRtFileStatus.vcRectag;
			this.fcValid = vReadDatiRtFileStatus.fcValid;
			this.vcFiller1 = vReadDatiRtFileStatus.vcFiller1;
			this.vulNumberOfZeroSet = vReadDatiRtFileStatus.vulNumberOfZeroSet;
			this.vulNumberOfDocumentForInvoice = vReadDatiRtFileStatus.vulNumberOfDocumentForInvoice;
			this.vcDailyZeroSetStatus = vReadDatiRtFileStatus.vcDailyZeroSetStatus;
			this.vcDailyInvoiceStatus = vReadDatiRtFileStatus.vcDailyInvoiceStatus;
			this.acZerosetId = vReadDatiRtFileStatus.acZerosetId;
			this.vcFiller2 = vReadDatiRtFileStatus.vcFiller2;
			this.vcFiller3 = vReadDatiRtFileStatus.vcFiller3;
			this.vcFiller4 = vReadDatiRtFileStatus.vcFiller4;
			this.vcL2 = vReadDatiRtFileStatus.vcL2;
		}
	}
}
