/*
 * Plain field containers, one class per receipt record type plus the DC file header, and a helper
 * that maps raw bytes to chars one for one. Most records begin with vcL1 (length), vcRectag (tag)
 * and fcValid and end with vcL2, a second copy of the length. Where a record type has two sizes,
 * IsG2 or IsLen_B chooses between them from vcL1. Only RT_LINKED_DOC_SCT declares a marshalling
 * layout; no class here reads or writes bytes itself.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace LibUtilitySct
{
    // Receipt records as the readers and writer of ScontrinStreamBinary.cs lay them out, fields in wire order.
    public static class SctExtensions
    {
        /// <summary>One char per byte: the default (ANSI) encoding, or Latin-1 where the default is multi-byte.</summary>
        public static char[] GetCharsDefaultEncoding(this byte[] b)
        {
            // On .NET Core Encoding.Default is UTF-8, so Latin-1 is used there instead, mapping
            // each byte 0–255 to the same code point and keeping fixed-width text fields exactly
            // as many chars as bytes.
            return (Encoding.Default.IsSingleByte ? Encoding.Default : Encoding.GetEncoding(28591)).GetChars(b);
        }
    }

    /// <summary>
    /// The example reader expects this header at offset 0, 48 bytes long with vcRectag 23, and
    /// reads records only after it.
    /// </summary>
    public class DCheader_dc
    {
        public byte vcRectag, vcFiller;
        public int vulProgressivoScontrino, vulTotSctFiscali;
        public double vdVenduto, vdCassetto;
        /// <summary>
        /// Fixed-width cashier text; the sample fills 21 chars, NUL-padded.
        /// </summary>
        public char[] acDescCassiere;
        public byte vcFiller2;
    }

    public class SctHeader_cmp
    {
        public byte vcL1, vcRectag, fcValid, vcTranstag;
        public int vlNumProg;
        public uint vulNumSct;
        public double vdTotTrans;
        public byte vcCliente, vcDay, vcMonth, vcYear, vcHour, vcMinute, vcSecond, vcL2;
    }

    /// <summary>
    /// The transaction header record, tag 100 in the sample. Date and time are separate bytes, with
    /// the month counted from 0 and the year from 2000, as the example prints them.
    /// </summary>
    public class SctHeader
    {
        public byte vcL1, vcRectag, fcValid, vcTranstag, fcValidOperator;
        public char[] acCodOp, acCodOpSave;
        public byte vcDay, vcMonth, vcYear, vcHour, vcMinute, vcSecond, fcIncorporo;
        public short csDisplay, csVoid, csCorrect, csNoSale;
        public char[] acWarehouseNum, acStoreNum;
        public int vulScontrino, vulProgScontrino;
        public char[] acSerialNumber;
        public byte vcDummy1;
        public char[] acGuid;
        public byte vcDummy2;
        public char[] acDescrizCodOp;
        public byte vcDummy3;
        public char[] acDescrizCodOpSave;
        public byte vcL2;
        /// <summary>The 178-byte header (G2) carries GUID and operator descriptions after the 96-byte G1 form.</summary>
        public bool IsG2 { get { return vcL1 > 96; } }
    }

    /// <summary>
    /// An item line, also used by the example for return and non-fiscal return tags. With a 17-char
    /// code, the 3 framing bytes, 17, five doubles (40), twenty offer shorts (40), two uints (8), a
    /// short, two bytes, a ushort and two bytes add up to offset 116 for acDesc, where the sample
    /// seeks.
    /// </summary>
    public class PLU_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public double vdAmount, vdIva, vdPrezzoUnitario, vdQty, vdPeso;
        /// <summary>
        /// The arrays are created with their wire counts (10, 10, 10 and 18 chars), so they are
        /// non-null before any field is filled.
        /// </summary>
        public short[] asCodOffNum = new short[10], asCodOffAmt = new short[10];
        public uint vulItemPointer, vulCouponPointer;
        public short vsTotPromo;
        public byte fcBCRCouponAttivo, fcMinAmtSet;
        public ushort vusCodicePromo;
        public byte fcScontabSub, vcPriceBand;
        public char[] acDesc, acReparto;
        public double vdNumCouponAttivi;
        public byte fcItemizer2, fcBapPostPlu;
        public double[] adPezziPaniere = new double[10];
        public char[] acDescrizioneReparto = new char[18];
        public byte fcMaxAmtSet, vcL2;
    }

    public class PLUSAVE_SCT { }

    /// <summary>
    /// A payment line; the timestamp is held in separate byte fields, as in the header.
    /// </summary>
    public class TENDER_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public double vdAmount, vdConv;
        public uint vulItemPointer;
        public char[] acFormato;
        public byte fcTipoTender, vcDay, vcMonth, vcYear, vcHour, vcMin, vcSec, vcFiller;
        public double vdQty;
        public char[] acDesc;
        public byte vcL2;
    }

    /// <summary>
    /// vCassetto is created with the record, so the drawer fields can be set directly; the outer
    /// vcTag and the drawer's vcTag are separate bytes.
    /// </summary>
    public class CASSRAPP_SCT
    {
        /// <summary>The drawer block inside the cashier report record.</summary>
        public class CASSETTO_SCT
        {
            public byte vcTag;
            public char[] acCodOp;
            public double vdAmmontare, vdAmmDichiarato;
            public char[] acGeneralCode, acGeneralDescr;
            public int vlNumeroPrelievo;
            public short vsNumeroVersamento, vsNumeroDichiarato;
            public char[] acCodModif, acDescrModif;
            public double vdConv;
            public short vsNaz, vsTipo;
        }
        public byte vcL1, vcRectag, fcValid, vcTag;
        public CASSETTO_SCT vCassetto = new CASSETTO_SCT();
        public byte vcFiller, vcL2;
    }

    /// <summary>
    /// With a 17-char code and a 21-char description, the fields add up to 3+17+2+32+8+2+21+5 = 90
    /// bytes, the vcL1 the sample writes; vdResult holds the signed effect, -0.2 in the sample, and
    /// vsType is printed as Tipi_modificatore.
    /// </summary>
    public class MODIFIER_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public byte fcVolte, vcFiller;
        public double vdAmount, vdIva, vdResult, vdQty;
        public uint vulItemPointer, vulPrevItemPointer;
        public short vsType;
        public char[] acDesc;
        public byte fcIva, fcScontab, fcSelet, fcAzzer, vcL2;
    }

    /// <summary>
    /// Only framing bytes and no payload, so one class serves every payload-free tag.
    /// </summary>
    public class NOPARAM_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcL2;
    }

    /// <summary>
    /// asTipoCliente is created with its ten slots.
    /// </summary>
    public class CUSTOMER_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public double vdIva;
        public byte vcFiller1, vcFiller2;
        public short vsType;
        public char[] acNegozioPerRitiro;
        public byte vcFiller4;
        public short[] asTipoCliente = new short[10];
        public byte vcFiller3, vcL2;
    }

    public class CODE_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode, acDesc;
        public byte fcTipoAttivaz;
        public double vdTotOffCommesso;
        public byte vcFiller, vcL2;
    }

    public class STRING_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        public char[] acString;
        public uint vulItemPointer, vulPrevItemPointer;
        public byte vcFiller2, vcL2;
    }

    /// <summary>
    /// vsCodiceEffetto takes the TipoOfferta codes, and adValoreEffetto is created with its four
    /// effect values.
    /// </summary>
    public class OFFERTA_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acDesc;
        public byte fcCumulo, fcIva, vcFlagCause, vcFiller1;
        public double vdAmount, vdIva;
        public short vsCodice, vsCodiceEffetto;
        public double[] adValoreEffetto = new double[4];
        public double vdSogliaPluNum;
        public short vsNumeroScatti, vsVolte;
        public char[] acCodPluBollCoup;
        public byte vcScattoRitardato, vcFiller2, vcL2;
    }

    public class VUOTI_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public uint vulItemPointer, vulPrevItemPointer;
        public double vdPreset, vdQty;
        public char[] acDesc;
        public byte vcFiller1;
        public double vdAliquotaIva;
        public char[] acAlphaNaturaEsenzione;
        public byte vcFiller2, vcL2;
        /// <summary>The 80-byte form, which adds VAT rate and exemption nature to the 66-byte one.</summary>
        public bool IsLen_B { get { return vcL1 > 66; } }
    }

    /// <summary>
    /// The example prints vdAliquota followed by %, so the rate is held as a percentage figure
    /// applied to vdImponibile.
    /// </summary>
    public class ALIQUOTA_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        public double vdAliquota, vdImponibile;
        public byte vcFiller2, vcL2;
    }

    /// <summary>
    /// The expiry date is three separate bytes, and vulPluPointer together with acCodePlu ties the
    /// coupon to an item.
    /// </summary>
    public class COUPON_SCT
    {
        public byte vcL1, vcRectag, fcValid, fcScontabile;
        public char[] acCode, acDesc;
        public double vdPreset, vdIva;
        public uint vulPluPointer;
        public char[] acCodePlu;
        public byte vcDay_Scadenza, vcMonth_Scadenza, vcYear_Scadenza, vcFiller, vcL2;
    }

    public class ERROR_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        public short vsErrorCode;
        public byte vcFiller2, vcL2;
    }

    public class SUBTOTAL_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        public double vdSubTotal;
        public byte vcDay, vcMonth, vcYear, vcHour, vcMin, vcSec, vcFiller2, vcL2;
    }

    /// <summary>
    /// Field sizes 3 + 7 date and filler bytes + three doubles (24) + 4 + fcChangeKey + vcL2 give
    /// the 40 bytes the sample writes.
    /// </summary>
    public class TRAILER_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcDay, vcMonth, vcYear, vcHour, vcMinute, vcSecond, vcFiller;
        public double vdIva, vdTotal, vdChange;
        public uint vulContPezzi;
        public byte fcChangeKey, vcL2;
    }

    /// <summary>
    /// Like TENDER_SCT without the timestamp, plus the code and description of a modifier.
    /// </summary>
    public class TENDERPICKUPLOAN_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public double vdAmount, vdConv;
        public uint vulItemPointer;
        public char[] acFormato;
        public byte fcTipoTender, vcFiller;
        public double vdQty;
        public char[] acDesc, acCodeModif, acDescModif;
        public byte vcL2;
    }

    public class BOLCOUPPICKUPLOAN_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode, acDesc;
        public byte vcFiller1;
        /// <summary>Stored in one byte.</summary>
        public double vdQty;
        public byte vcFiller2, vcL2;
    }

    /// <summary>
    /// Cost and quantity are held as integers here, unlike the double amounts elsewhere.
    /// </summary>
    public class PRENO_SCT
    {
        public byte vcL1, vcRectag, fcValid;
        public char[] acCode;
        public int vlCosto;
        public char[] acDesc;
        public byte vcFiller1;
        public int vlQty;
        public ushort vusCodicePromo;
        public byte vcFiller2, vcL2;
    }

    public class TRASFERIMENTO_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcTipo;
        public short vsEsito;
        public byte vcFiller, vcL2;
    }

    /// <summary>
    /// Each loyalty array has three slots, created with the record.
    /// </summary>
    public class FIDELITY_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFileRemoto;
        public short vsNumeroSct;
        public double vdMontantePerc, vdMontanteAmt, vdVendite, vdVenditePromo;
        public int[] alBolliniSpesi = new int[3], alPuntiArticolo = new int[3], alPuntiSet = new int[3], alPuntiSpesa = new int[3];
        public ushort[] ausPromozione = new ushort[3];
        public uint[] aulAccumuloBollini = new uint[3];
        public byte vcFiller, vcL2;
    }

    public class CAMBIOALIQUOTA_SCT
    {
        public byte vcL1, vcRectag, fcValid, fcTipoCambio, vcFiller, vcL2;
    }

    /// <summary>
    /// Every total and counter is a double, including counts such as vdNumeroAzzeramento.
    /// </summary>
    public class CHIUSURA_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcProvenienza;
        public char[] acWarehouseNum;
        public double vdCorrispettivo, vdProgressivo, vdLordoVendite, vdAnnullamenti, vdResi, vdSconti,
            vdPagamRiscossi, vdPagamNonRiscossi, vdNumTransazAbort, vdImpTransazAbort, vdNumeroAzzeramento,
            vdNumeroScontrFisc, vdNumeroRipristini, vdMatricolaFiscale, vdLineeResidueGe;
        public byte vcFiller, vcL2;
    }

    public class BOOT_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller;
        public char[] acPposRev, acTipo_Produttore_FPU, acRevFirmware_FPU;
        public byte vcFlussoDati, vcFiller2, vcL2;
    }

    public class BAP_DATA1_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller;
        public char[] acDato;
        public byte vcL2;
    }

    public class BAP_DATA2_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller;
        public ushort vusTipo;
        public char[] acDato;
        public byte vcL2;
    }

    public class AUTOCERTIFICAZIONE_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller;
        public char[] acDatiAutoCertificazione;
        public byte vcL2;
    }

    public class INFO_DATA1_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcInfoType;
        public char[] acDato;
        public byte vcL2;
    }

    public class EVOPROMO_SCT
    {
        public byte vcL1, vcRectag, fcValid, indexPacchetto, UltimoPacchetto;
        public char[] acCodice;
        public short Tipo, Priorita;
        public double Effetto, Valore, ValoreNettoSpesa;
        public char[] BufferDati;
        public byte vcL2;
    }

    /// <summary>
    /// The serial numbers, the in-service date and the UUID are byte arrays rather than char
    /// arrays, so they stay as raw bytes.
    /// </summary>
    public class RT_TELEMATIC_INFO_SCT
    {
        public byte vcL1, vcRectag, fcValid, fcState_RT;
        public byte[] acSerNum_RT, acSerNum_83;
        public byte fcPrivate_Key, fcCensus, fcActivation, fcInService;
        public byte[] acInServiceDate;
        public byte fcSimulation, fcDemoMode, fcNextTicket, fcVatSplit;
        public uint vuiFiscalClosingNumber, vuiDocumentNumber;
        public byte[] acUuid;
        public byte vcL2;
    }

    /// <summary>Marshal.SizeOf gives the 38-byte wire length, so keep the layout and add no field.</summary>
    [StructLayout(LayoutKind.Sequential, Pack = 1)]
    public class RT_LINKED_DOC_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        /// <summary>
        /// With Pack = 1 there is no padding before the uints, so 4 + 12 + 8 + 4 + 9 + 1 gives the
        /// 38 bytes.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 12)]
        public byte[] acSerNum_RT;
        public uint vuiFiscalClosingNumber, vuiDocumentNumber;
        public byte vucGG, vucMM, vucAA, vcIsResoConforme;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9)]
        public byte[] acUuid;
        public byte vcL2;
    }

    /// <summary>
    /// Six count-and-total pairs, each a uint count followed by a double total.
    /// </summary>
    public class RT_DAILY_COUNTERS_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        public uint vulReceiptsNumber;
        public double vdReceiptsTotal;
        public uint vulCreditNoteNumber;
        public double vdCreditNoteTotal;
        public uint vulCancelledReceiptsNumber;
        public double vdCancelledReceiptsTotal;
        public uint vulFoundationDiscountNumber;
        public double vdFoundationDiscountTotal;
        public uint vulTelematicCancelReceiptsNumber;
        public double vdTelematicCancelReceiptsTotal;
        public uint vulTelematicRefundReceiptsNumber;
        public double vdTelematicRefundReceiptsTotal;
        public byte vcFiller2, vcL2;
    }

    /// <summary>
    /// 4 leading bytes, two uints (8), two status bytes, the id and four closing bytes give
    /// 4+8+2+8+4 = 26, or 4+8+2+28+4 = 46.
    /// </summary>
    public class RT_FILE_STATUS_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcFiller1;
        public uint vulNumberOfZeroSet, vulNumberOfDocumentForInvoice;
        public byte vcDailyZeroSetStatus, vcDailyInvoiceStatus;
        public byte[] acZerosetId;
        public byte vcFiller2, vcFiller3, vcFiller4, vcL2;
        /// <summary>The 46-byte form with the 28-byte zero-set id instead of the 26-byte one with 8.</summary>
        public bool IsLen_B { get { return vcL1 > 26; } }
    }

    /// <summary>
    /// Holds each VAT rate twice, as read from the printer (DaFpu) and as stored in the till
    /// database (InDbCassa), alongside the gross, taxable and tax totals.
    /// </summary>
    public class RT_VAT_STATUS_SCT
    {
        public byte vcL1, vcRectag, fcValid, vcDocType;
        public short vsIndiceAliquotaFpu;
        public byte vcIsProgrammabile, vcFiller1;
        public byte[] acDescrizioneAliquotaDaFpu, acDescrizioneAliquotaInDbCassa, acAlphaNaturaEsenzione;
        public byte vcFiller2;
        public double vdAliquotaIvaDaFpu, vdAliquotaIvaInDbCassa, vdTotaleLordo, vdTotaleImponibile, vdTotaleImposta;
        public byte vcFiller3, vcL2;
    }
}
