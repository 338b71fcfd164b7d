/*
 * Extends RT_TELEMATIC_INFO_SCT with a ProgressivoNelloScontrino position. The copy constructor
 * carries over the source's state flags, identifiers and counters field by field and takes the
 * position from Posizione. The default constructor leaves the position 0 and the base fields at
 * the base constructor's values.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class InfoRTTelematic : RT_TELEMATIC_INFO_SCT
	{
		public Int32 ProgressivoNelloScontrino;

		public InfoRTTelematic()
			: base()
		{
			this.ProgressivoNelloScontrino = 0;
		}
		public InfoRTTelematic(RT_TELEMATIC_INFO_SCT vReadDatiRtTelematicInfo, int Posizione)
		{
			// The base parameterless constructor has already run, so each assignment below
			// overwrites a default. A member left out of this list keeps that default, and
			// reference-typed members are shared with the source.
			this.ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vReadDatiRtTelematicInfo.vcL1;
			this.vcRectag = vReadDatiRtTelematicInfo.vcRectag;
			this.fcValid = vReadDatiRtTelematicInfo.fcValid;
			this.fcState_RT = vReadDatiRtTelematicInfo.fcState_RT;
			this.acSerNum_RT = vReadDatiRtTelematicInfo.acSerNum_RT;
			this.acSerNum_83 = vReadDatiRtTelematicInfo.acSerNum_83;
			this.fcPrivate_Key = vReadDatiRtTelematicInfo.fcPrivate_Key;
			this.fcCensus = vReadDatiRtTelematicInfo.fcCensus;
			this.fcActivation = vReadDatiRtTelematicInfo.fcActivation;
			this.fcInService = vReadDatiRtTelematicInfo.fcInService;
			this.acInServiceDate = vReadDatiRtTelematicInfo.acInServiceDate;
			this.fcSimulation = vReadDatiRtTelematicInfo.fcSimulation;
			this.fcDemoMode = vReadDatiRtTelematicInfo.fcDemoMode;
			this.fcNextTicket = vReadDatiRtTelematicInfo.fcNextTicket;
			this.fcVatSplit = vReadDatiRtTelematicInfo.fcVatSplit;
			this.vuiFiscalClosingNumber = vReadDatiRtTelematicInfo.vuiFiscalClosingNumber;
			this.vuiDocumentNumber = vReadDatiRtTelematicInfo.vuiDocumentNumber;
			this.acUuid = vReadDatiRtTelematicInfo.acUuid;
			this.vcL2 = vReadDatiRtTelematicInfo.vcL2;
		}
	}
}
