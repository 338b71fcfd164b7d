/*
 * Extends RT_LINKED_DOC_SCT with a position. The copy constructor copies the listed fields of an
 * existing record and records Posizione. The default constructor leaves the position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class InfoRTLinkedDoc : RT_LINKED_DOC_SCT
	{
		public Int32 ProgressivoNelloScontrino;

		public InfoRTLinkedDoc()
			: base()
		{
			this.ProgressivoNelloScontrino = 0;
		}
		public InfoRTLinkedDoc(RT_LINKED_DOC_SCT vReadDatiRtLinkedDoc, int Posizione)
		{
			this.ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vReadDatiRtLinkedDoc.vcL1;
			this.vcRectag = vReadDatiRtLinkedDoc.vcRectag;
			this.fcValid = vReadDatiRtLinkedDoc.fcValid;
			this.vcFiller1 = vReadDatiRtLinkedDoc.vcFiller1;
			this.acSerNum_RT = vReadDatiRtLinkedDoc.acSerNum_RT;
			this.vuiFiscalClosingNumber = vReadDatiRtLinkedDoc.vuiFiscalClosingNumber;
			this.vuiDocumentNumber = vReadDatiRtLinkedDoc.vuiDocumentNumber;
			// Day, month and year are carried as three separate fields, exactly as in the source.
			// No date is built or validated here.
			this.vucGG = vReadDatiRtLinkedDoc.vucGG;
			this.vucMM = vReadDatiRtLinkedDoc.vucMM;
			this.vucAA = vReadDatiRtLinkedDoc.vucAA;
			this.vcIsResoConforme = vReadDatiRtLinkedDoc.vcIsResoConforme;
			this.acUuid = vReadDatiRtLinkedDoc.acUuid;
			this.vcL2 = vReadDatiRtLinkedDoc.vcL2;
		}
	}
}
