/*
 * Holds one raw 152-byte receipt record and decodes it into a typed structure. A caller fills
 * aucAll, calls LeggiItem, then checks Errore and reads the typed field that matches the record
 * kind in byte 1. LeggiItem wraps the buffer in a stream, switches on that kind byte and stores
 * the reader's result in one field. Every other field keeps what it held before, so a reused
 * instance can still carry values from earlier records. Failures are reported only through Errore,
 * because the return value never changes.
 */
using System;
using System.IO;

namespace LibUtilitySct
{
	public class SCONTRINOITEM
	{
		// Contiene il generico item

		public byte[] aucAll = new byte[152];
		/// <summary>
		/// Decoded record targets. Each LeggiItem call replaces at most one of them, chosen by the
		/// kind byte. Several kinds share one target; for example plu, return and returnnonfisc all
		/// fill vPlu_sct, so only the kind byte tells them apart.
		/// </summary>
		public SctHeader vHeader_sct = new SctHeader();
		public SctHeader_cmp vHeaderPK_sct = new SctHeader_cmp();		 //pickup
		public PLU_SCT vPlu_sct = new PLU_SCT();
		public PLUSAVE_SCT vPluSave_sct = new PLUSAVE_SCT();
		public TENDER_SCT vTender_sct = new TENDER_SCT();
		public CASSRAPP_SCT vCassrapp_sct = new CASSRAPP_SCT();
		public MODIFIER_SCT vModifier_sct = new MODIFIER_SCT();
		public NOPARAM_SCT vNoparam_sct = new NOPARAM_SCT();
		public CUSTOMER_SCT vCustomer_sct = new CUSTOMER_SCT();
		public CODE_SCT vCode_sct = new CODE_SCT();
		public STRING_SCT vString_sct = new STRING_SCT();
		public OFFERTA_SCT vOfferta_sct = new OFFERTA_SCT();
		public VUOTI_SCT vVuoti_sct = new VUOTI_SCT();
		public ALIQUOTA_SCT vAliquota_sct = new ALIQUOTA_SCT();
		public COUPON_SCT vCoupon_sct = new COUPON_SCT();
		public ERROR_SCT vError_sct = new ERROR_SCT();
		public SUBTOTAL_SCT vSubtotal_sct = new SUBTOTAL_SCT();
		public TRAILER_SCT vTrailer_sct = new TRAILER_SCT();
		public TENDERPICKUPLOAN_SCT vTenderPickupLoan_sct = new TENDERPICKUPLOAN_SCT();
		public BOLCOUPPICKUPLOAN_SCT vBolcoupPickupLoan_sct = new BOLCOUPPICKUPLOAN_SCT();
		public PRENO_SCT vPreno_sct = new PRENO_SCT();
		public TRASFERIMENTO_SCT vTrasferimento_sct = new TRASFERIMENTO_SCT();
		public FIDELITY_SCT vFidelity_sct = new FIDELITY_SCT();
		public CAMBIOALIQUOTA_SCT vCambioAliquota_sct = new CAMBIOALIQUOTA_SCT();
		public CHIUSURA_SCT vChiusura_sct = new CHIUSURA_SCT();
		public BOOT_SCT vBoot_sct = new BOOT_SCT();
		public BAP_DATA1_SCT vBapData1_sct = new BAP_DATA1_SCT();
		public BAP_DATA2_SCT vBapData2_sct = new BAP_DATA2_SCT();
		public INFO_DATA1_SCT vInfoData1_sct = new INFO_DATA1_SCT();
		public AUTOCERTIFICAZIONE_SCT vAutocertificazione_sct = new AUTOCERTIFICAZIONE_SCT();
		public EVOPROMO_SCT vEvoPromo_sct = new EVOPROMO_SCT();
		public RT_TELEMATIC_INFO_SCT vRtTelematicInfo_sct = new RT_TELEMATIC_INFO_SCT();
		public RT_LINKED_DOC_SCT vRtLinkedDoc_sct = new RT_LINKED_DOC_SCT();
		public RT_DAILY_COUNTERS_SCT vRtDailyCounters_sct = new RT_DAILY_COUNTERS_SCT();
		public RT_FILE_STATUS_SCT vRtFileStatus_sct = new RT_FILE_STATUS_SCT();
		public RT_VAT_STATUS_SCT vRtVatStatus_sct = new RT_VAT_STATUS_SCT();

		/// <summary>
		/// Message from the last failed LeggiItem call. It is cleared at the start of each call, so
		/// an empty value means the most recent decode raised no exception.
		/// </summary>
		private string _strErrore = string.Empty;

		public SCONTRINOITEM()
		{
			aucAll.Initialize();
		}

		public string Errore
		{
			get
			{ 
				return _strErrore; 
			}
		}

		/// <summary>
		/// Decodes aucAll into the field that matches its kind byte. It returns 0 whether or not
		/// decoding succeeded, so callers must test Errore instead. A kind with no case leaves all
		/// fields unchanged and Errore empty.
		/// </summary>
		public int LeggiItem()
		{		
			_strErrore = "";

			ScontrinStreamBinaryRead ScontrinStreamBinaryReadObj;

			try
			{
				// A new stream is built over the current buffer on every call, so decoding begins
				// at position 0 of aucAll no matter what earlier calls read.
				ScontrinStreamBinaryReadObj = new ScontrinStreamBinaryRead(new MemoryStream(aucAll));

				// The cast does not validate the byte. A value with no matching Item_Sct member,
				// or a member with no case below, falls through the switch without error.
				switch ((Item_Sct)aucAll[1])
				{
					case Item_Sct.header_sct:
						vHeader_sct = ScontrinStreamBinaryReadObj.ReadSctHeader();
						break;

					// These three kinds share one reader and one target. After the call, only
					// aucAll[1] shows which of them was read.
					case Item_Sct.plu_sct:
					case Item_Sct.return_sct:
					case Item_Sct.returnnonfisc_sct:
						vPlu_sct = ScontrinStreamBinaryReadObj.ReadPlu_sct();
						break;

					case Item_Sct.tender_sct:
						vTender_sct = ScontrinStreamBinaryReadObj.ReadTender_sct();
						break;

					case Item_Sct.subtotal_sct:
						vSubtotal_sct = ScontrinStreamBinaryReadObj.ReadSubtotaleSct();
						break;

					case Item_Sct.modifier_sct:
						vModifier_sct = ScontrinStreamBinaryReadObj.ReadModifierSct();
						break;

					case Item_Sct.customer_sct:
					case Item_Sct.customercont_sct:
						vCustomer_sct = ScontrinStreamBinaryReadObj.ReadCustomerSct();
						break;

					case Item_Sct.offerta_sct:
						vOfferta_sct = ScontrinStreamBinaryReadObj.ReadOffertaSct();
						break;

					case Item_Sct.vuoti_sct:
						vVuoti_sct = ScontrinStreamBinaryReadObj.ReadVuotiSct();
						break;

					case Item_Sct.coupon_sct:
						vCoupon_sct = ScontrinStreamBinaryReadObj.ReadCouponSct();
						break;

					case Item_Sct.aliquota_sct :
						vAliquota_sct = ScontrinStreamBinaryReadObj.ReadAliquotaSct();
						break;

					// Operator and clerk records, and the rightslend and rightsretir cases further
					// down, all decode into vCode_sct. A later record of any of these kinds
					// overwrites an earlier one.
					case Item_Sct.operator_sct:
					case Item_Sct.clerk_sct:
						vCode_sct = ScontrinStreamBinaryReadObj.ReadCodeSct();
						break;

					case Item_Sct.tenderpickup_sct:
					case Item_Sct.tenderloan_sct:
					case Item_Sct.tenderccd_sct:
						vTenderPickupLoan_sct = ScontrinStreamBinaryReadObj.ReadTenderPickupLoansct();
						break;

					case Item_Sct.couponpickup_sct:
					case Item_Sct.couponloan_sct:
					case Item_Sct.bollinipickup_sct:
					case Item_Sct.bolliniloan_sct:
					case Item_Sct.couponccd_sct:
					case Item_Sct.bolliniccd_sct:
						vBolcoupPickupLoan_sct = ScontrinStreamBinaryReadObj.ReadBolCoupPickupLoan();
						break;

					case Item_Sct.string_sct:
						vString_sct = ScontrinStreamBinaryReadObj.ReadStringSct();
						break;
						
					case Item_Sct.dati_chius_fiscale_sct:
						vChiusura_sct = ScontrinStreamBinaryReadObj.ReadChiusura();
						break;

					case Item_Sct.trailer_sct:
						vTrailer_sct = ScontrinStreamBinaryReadObj.ReadTrailerSct();
						break;

					case Item_Sct.dati_boot_rev_sct:
						vBoot_sct = ScontrinStreamBinaryReadObj.ReadBootSct();
						break;

					case Item_Sct.preno_sct:
						vPreno_sct = ScontrinStreamBinaryReadObj.ReadPrenoSct();
						break;

					// Ritiro records use the same reader and the same field as preno records, so
					// either kind replaces the other in vPreno_sct.
					case Item_Sct.ritiro_sct:
						vPreno_sct = ScontrinStreamBinaryReadObj.ReadPrenoSct();
						break;

					case Item_Sct.rightslend_sct:
						vCode_sct = ScontrinStreamBinaryReadObj.ReadCodeSct();
						break;

					case Item_Sct.rightsretir_sct:
						vCode_sct = ScontrinStreamBinaryReadObj.ReadCodeSct();
						break;

					case Item_Sct.dati_bap_sct:
						vBapData1_sct = ScontrinStreamBinaryReadObj.ReadBapDataSct();
						break;

					case Item_Sct.dati_bap2_sct:
						vBapData2_sct = ScontrinStreamBinaryReadObj.ReadBapData2Sct();
						break;

					case Item_Sct.dati_info_sct:
						vInfoData1_sct = ScontrinStreamBinaryReadObj.ReadInfoDataSct();
						break;

					case Item_Sct.dati_update_ppos_sct:
						vTrasferimento_sct = ScontrinStreamBinaryReadObj.ReadTrasferimentoSct();
						break;

					case Item_Sct.autocertificazione_sct:
						vAutocertificazione_sct = ScontrinStreamBinaryReadObj.ReadAutocertificazioneSct();
						break;

					case Item_Sct.error_sct:
						vError_sct = ScontrinStreamBinaryReadObj.ReadErrorSct();
						break;

					case Item_Sct.fidelity_sct:
						vFidelity_sct = ScontrinStreamBinaryReadObj.ReadFidelitySct();
						break;

					case Item_Sct.evopromo_sct :
						vEvoPromo_sct = ScontrinStreamBinaryReadObj.ReadEvoPromoSct();
						break;

					case Item_Sct.cassrapp_sct :
						vCassrapp_sct = ScontrinStreamBinaryReadObj.ReadCassRappSct();
						break;

					case Item_Sct.rt_telematic_info_sct:
						vRtTelematicInfo_sct = ScontrinStreamBinaryReadObj.ReadDatiRTTelematicInfo();
						break;

					case Item_Sct.rt_linked_doc_sct:
						vRtLinkedDoc_sct = ScontrinStreamBinaryReadObj.ReadDatiRTLinkedDoc();
						break;

					case Item_Sct.rt_daily_counters_sct:
						vRtDailyCounters_sct = ScontrinStreamBinaryReadObj.ReadDatiRtDailyCounters();
						break;

					case Item_Sct.rt_file_status_sct:
						vRtFileStatus_sct = ScontrinStreamBinaryReadObj.ReadDatiRtFileStatus();
						break;

					case Item_Sct.rt_vat_status_sct:
						vRtVatStatus_sct = ScontrinStreamBinaryReadObj.ReadDatiRtVatStatus();
						break;
				}
			}
			catch (Exception Err)
			{
				// A target field is assigned only after its reader returns, so on an exception
				// that field keeps its previous value. Only the message is kept, not the exception
				// type or the stack.
				_strErrore = Err.Message.ToString();
			}
			finally
			{
				ScontrinStreamBinaryReadObj = null;
			}

			return 0;
		}
	}
}
