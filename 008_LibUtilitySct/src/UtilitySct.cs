/*
 * Declares the numeric codes this library shares: record kinds, transaction kinds, validity and
 * drawer tags stored as character codes, length limits, and modifier and offer kinds. A member
 * without an explicit value takes the previous value plus one, so inserting or reordering members
 * shifts every later number.
 */
using System.Windows.Forms;

namespace LibUtilitySct
{
    public enum Item_Sct
    {
        /// <summary>
        /// tender_sct is 1 and modifier_sct is 2; 3 is unused because return_sct is fixed at 4.
        /// </summary>
        plu_sct = 0, tender_sct, modifier_sct,
        return_sct = 4, offerta_sct, operator_sct = 8,
        rightslend_sct, rightsretir_sct, nosale_sct,
        /// <summary>
        /// cassrapp_sct is 12 and 13 is skipped; counting on from customer_sct = 14 makes
        /// aliquota_sct 24.
        /// </summary>
        cassrapp_sct,customer_sct = 14,layaway_sct,
        deduction_sct,payment_sct,clerk_sct,tender2_sct,
        string_sct,vuoti_sct,coupon_sct,dcheader_sct,
        aliquota_sct,
        /// <summary>
        /// error_sct = 27 leaves 25 and 26 unused; the run after it reaches cambio_aliquota_sct =
        /// 45, so dati_chius_fiscale_sct = 46 continues that run while pinning its value.
        /// </summary>
        error_sct = 27,
        tenderpickup_sct, tenderloan_sct, couponpickup_sct,
        couponloan_sct, bollinipickup_sct, bolliniloan_sct,
        subtotal_sct, tenderccd_sct, couponccd_sct,
        bolliniccd_sct,returnnonfisc_sct, customercont_sct,
        preno_sct, ritiro_sct, eft_sct, dati_update_ppos_sct,
        fidelity_sct, cambio_aliquota_sct,
        dati_chius_fiscale_sct = 46,
        dati_boot_rev_sct,
        dati_bap_sct,
        dati_info_sct,
        dati_bap2_sct,
        autocertificazione_sct,
        evopromo_sct,
        /// <summary>
        /// evopromo_sct is 52, so 53 to 58 are unused before 59.
        /// </summary>
        rt_linked_doc_sct = 59,
        rt_daily_counters_sct = 70,
        rt_file_status_sct,
        rt_vat_status_sct,
        /// <summary>
        /// header_cmp_sct is 101 and rt_telematic_info_sct is 102.
        /// </summary>
        header_sct = 100, header_cmp_sct,
        rt_telematic_info_sct,
        trailer_sct = 200,
        /// <summary>
        /// Starts a separate range that runs to anagattr_sct = 1005.
        /// </summary>
        rep_sct = 1001, clustercli_sct,
        negoziocli_sct, groupitem_sct,
        anagattr_sct
    }

    public enum Tipi_sct
    {
        /// <summary>
        /// Members without their own value count on from 1, up to BAP_DATA2_SCT = 20.
        /// </summary>
        REGULARTYPE_SCT = 1, CHTENDERTYPE_SCT, PICKUPTYPE_SCT, LOANTYPE_SCT,
        SIGNON_SCT, SIGNOFF_SCT, VOID_SCT, COMMESSO_SCT, SUSPEND_SCT, RECALL_SCT,
        UNKNOWN_SCT, RAPPORTO_SCT,CCDTYPE_SCT,OUTFISC_EFT_SCT,TRASFERIMENTO_SCT,
        CHIUSURAFISCALE_SCT,BOOTREV_SCT,BAP_DATA1_SCT,INFO_DATA1_SCT,
        BAP_DATA2_SCT,
        // 001's names, valued as 002 reads the tag (1 sale, 5 opening, 6 closing, 7 return); training and
        // after-sale have no known code, so they take codes of their own.
        Transaction_sct = REGULARTYPE_SCT, True_sale_sct = SIGNON_SCT, Shutdown_sct = SIGNOFF_SCT, Refund_sct = VOID_SCT,
        /// <summary>
        /// Training_sct = 21 starts just after BAP_DATA2_SCT, and AFTER_Sale_sct becomes 22. The
        /// four aliases above share values with earlier members, so ToString or Enum.GetName on
        /// such a value may give either name.
        /// </summary>
        Training_sct = 21, AFTER_Sale_sct
    }
    public enum VAL_TAG
    {
        /// <summary>
        /// Each value is a character code: V is 86, N is 78 and A is 65.
        /// </summary>
        VAL_SCT = (int)'V', NOVAL_SCT = (int)'N', ABORT_SCT = (int)'A'
    }

    public enum AUCALL_TAG
    {
        /// <summary>
        /// VALID_SCT is 2 and TRANS_TAG is 3.
        /// </summary>
        REC_TAG = 1, VALID_SCT, TRANS_TAG
    };
    // ----> Enumerazione TAG del cassetto
    public enum Tag_Cassetto
    {
        /// <summary>
        /// Each tag is a distinct letter stored as its character code. 'A' here has the same value
        /// as VAL_TAG.ABORT_SCT, so a bare value does not show which of the two enums it came from.
        /// </summary>
        LORDO_TAG = (int)'K',
        ABORT_TAG = (int)'Z',
        TENDER_TAG = (int)'T',
        ANNSCONTR_TAG = (int)'A',
        PRELIEVO_TAG = (int)'P',
        VERSAMENTO_TAG = (int)'L',
        COUPON_TAG = (int)'C',
        BOLLINI_TAG = (int)'B',
        MODIFIC_TAG = (int)'M',
        VUOTI_TAG = (int)'D',
        OFFERTE_TAG = (int)'G',
        CORR_TAG = (int)'N',
        ANNULL_TAG = (int)'W',
        STR_ENTRY_TAG = (int)'S',
        RESI_TAG = (int)'R',
        RESINF_TAG = (int)'F',
        SIGN_ON_TAG = (int)'O',
        REGALOPLU_TAG = (int)'J',
        CCD_READ_TAG = (int)'X',
        CCD_WRITE_TAG = (int)'Y',
        CLERK_TAG = (int)'I'
    };
    public enum Auxiliar
    {
        /// <summary>
        /// These are enum members, so using one as an array size or count needs an (int) cast.
        /// </summary>
        MAXLEN_SCT = 152,
        MAXDESCR = 21,
        MAXFORM = 10,
        MAXCODICE = 17,
        MAXOFFERTE = 2,
        MAXVALIVA = 2,
        MAXECRSN = 21,
        STORE_NUM = 6,
        NUM_MAG = 6,
        MAX_COD_REP = 5,
        MAXOFFERTEPLU = 10,
        GENERAL_ENTRY = 37,
        MAXSTRING = 32,
        MAX_PROMO = 3,
        MAXREVNUM = 21,
        MAXDESCR_REPARTO = 18,
        MAXLEN_DATICERT = 17,
        MAXLEN_TIPO_PROD_FPU = 31,
        MAXLEN_REV_FW_FPU = 31,
        MAXCLUSTER = 10,
        MAXCODNEG = 7,
        FPRT_MAX_LEN_SER_RT_NUM = 12,
        FPRT_MAX_LEN_SER_83_NUM = 11,
        FPRT_MAX_LEN_NUM_CHIUSURA_FPRT = 5,
        FPRT_MAX_LEN_IN_SERVICE_DATE = 7,
        RT_MAX_LEN_UUID = 9,
        MAX_LEN_LICENZA_PRODOTTO = 31,
        MAX_LEN_LICENZA_TIPO = 6,
        MAX_LEN_LICENZA_DATA_RILASCIO = 11,
        MAX_LEN_LICENZA_DATA_SCADENZA = 11,
        MAX_LEN_LICENZA_GIORNI_RIMANENTI = 11,
        FPRT_MAX_LEN_ZID = 8,
        FPRT_MAX_LEN_ZID_2 = 28,
        MAX_LEN_ALPHA_CODICE_NATURA_ESENZIONE_ALIQUOTA_IVA = 4,
        FPRT_MAX_LEN_DESCRIZ_IVA_FROM_FPU = 31,
        FPRT_MAX_LEN_DESCRIZ_IVA_DB_CASSA = 31
    }

    public enum Tipi_modificatore : short
    {
        /// <summary>
        /// Each Sconto member is its Maggiorazione counterpart plus 10; for example, amount on
        /// subtotal is 1 versus 11, and percentage on item is 4 versus 14.
        /// </summary>
        MaggiorazioneAmmontareSubtotale = 1,
        MaggiorazioneAmmontareArticolo,
        MaggiorazionePercentualeSubtotale,
        MaggiorazionePercentualeArticolo,
        ScontoAmmontareSubtotale = 11,
        ScontoAmmontareArticolo,
        ScontoPercentualeSubtotale,
        ScontoPercentualeArticolo,
        ScontoPercentualeSubtotaleSuArticoliNonScontati = 23,
    };

    public enum Tipi_Offerta : short
    {
        /// <summary>
        /// Ammontare_Subotale is 1 and FasciaPrezzo is 9. Later groups start at 10, 20 and 31,
        /// which leaves 14 to 19 and 23 to 30 unused.
        /// </summary>
        Ammontare_Subotale = 1, Ammontare_Articolo,
        Percentuale_SubTotale, Percentuale_Articolo,
        MxN, RegaloPlu, Bollino, Coupon, FasciaPrezzo,
        PercentualeGruppoArticoli = 10,
        AmmontareGruppoArticoli,
        NettoSuReparto,
        PuntiSuMezzoDiPagamento,
        PercentualeInsiemeArticoliConSoglieDiValiditaCrescenti = 20,
        AmmontareInsiemeArticoliConSoglieDiValiditaCrescenti,
        RegaloPluConSoglieDiValiditaCrescenti,
        TaglioPrezzoLegacy = 31
    }
}
