/*
 * Extends RT_DAILY_COUNTERS_SCT with a ProgressivoNelloScontrino position. The copy constructor
 * reproduces each listed count and total pair from an existing record, together with the filler
 * and marker fields, and records the caller's Posizione. The default constructor leaves the
 * position 0.
 */
using System;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public class InfoRTDailyCounters : RT_DAILY_COUNTERS_SCT
	{
		public Int32 ProgressivoNelloScontrino;

		public InfoRTDailyCounters()
			: base()
		{
			this.ProgressivoNelloScontrino = 0;
		}
		/// <summary>
		/// Each count and its total are copied as separate fields with no cross-check. A nonzero
		/// total is kept as it is, even if its count is zero.
		/// </summary>
		public InfoRTDailyCounters(RT_DAILY_COUNTERS_SCT vReadDatiRtDailyCounters, int Posizione)
		{
			this.ProgressivoNelloScontrino = Posizione;
			this.vcL1 = vReadDatiRtDailyCounters.vcL1;
			this.vcRectag = vReadDatiRtDailyCounters.vcRectag;
			this.fcValid = vReadDatiRtDailyCounters.fcValid;
			this.vcFiller1 = vReadDatiRtDailyCounters.vcFiller1;
			this.vulReceiptsNumber = vReadDatiRtDailyCounters.vulReceiptsNumber;
			this.vdReceiptsTotal = vReadDatiRtDailyCounters.vdReceiptsTotal;
			this.vulCreditNoteNumber = vReadDatiRtDailyCounters.vulCreditNoteNumber;
			this.vdCreditNoteTotal = vReadDatiRtDailyCounters.vdCreditNoteTotal;
			this.vulCancelledReceiptsNumber = vReadDatiRtDailyCounters.vulCancelledReceiptsNumber;
			this.vdCancelledReceiptsTotal = vReadDatiRtDailyCounters.vdCancelledReceiptsTotal;
			this.vulFoundationDiscountNumber = vReadDatiRtDailyCounters.vulFoundationDiscountNumber;
			this.vdFoundationDiscountTotal = vReadDatiRtDailyCounters.vdFoundationDiscountTotal;
			this.vulTelematicCancelReceiptsNumber = vReadDatiRtDailyCounters.vulTelematicCancelReceiptsNumber;
			this.vdTelematicCancelReceiptsTotal = vReadDatiRtDailyCounters.vdTelematicCancelReceiptsTotal;
			this.vulTelematicRefundReceiptsNumber = vReadDatiRtDailyCounters.vulTelematicRefundReceiptsNumber;
			this.vdTelematicRefundReceiptsTotal = vReadDatiRtDailyCounters.vdTelematicRefundReceiptsTotal;
			// The fillers are copied too, so every member listed here matches
			// vReadDatiRtDailyCounters. A member not listed keeps the value the base constructor
			// gave it.
			this.vcFiller2 = vReadDatiRtDailyCounters.vcFiller2;
			this.vcL2 = vReadDatiRtDailyCounters.vcL2;
		}
	}
}
