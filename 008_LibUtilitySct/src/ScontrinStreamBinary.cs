/*
 * Decodes and encodes the fixed-layout binary records of a receipt stream, one record type per
 * method, by calling BinaryReader and BinaryWriter primitives in the exact order of the stored
 * fields. Each reader method consumes bytes from the current stream position and returns a filled
 * record object, so the caller must already know which record type comes next and call the
 * matching method; a wrong choice misaligns every later read. Apart from ReadDcHeader, records are
 * framed by a leading vcL1 byte and a trailing vcL2 byte. A few readers choose between a shorter
 * and a longer layout using vcL1, a flag on the partly read record or the total stream length. The
 * writer class covers only three record types, and its field order must stay identical to the
 * matching reader for data to round-trip.
 */
using System;
using System.IO;
using System.Text;

namespace LibUtilitySct {
    /// <summary>
    /// Contiene le funzioni (estensioni) di accesso in lettura allo stream binario dello scontrino,
    /// utilizzare la stessa modalità per la scrittura / lettura dei dati del partitario
    /// </summary>
    public class ScontrinStreamBinaryRead : BinaryReader {
        /// <summary>
        /// Uses BinaryReader's Stream constructor, so ReadChars decodes with UTF-8 and disposing
        /// this reader also closes the stream. Primitive reads such as ReadByte, ReadInt32 and
        /// ReadDouble throw EndOfStreamException when the stream runs out, while ReadBytes(n)
        /// returns a shorter array instead.
        /// </summary>
        public ScontrinStreamBinaryRead(Stream st) : base(st) { }

        /// <summary>
        /// Legge dallo stream un dati di tipo DCheader_dc
        /// </summary>
        /// <returns></returns>
        public DCheader_dc ReadDcHeader() {
            // The DC header has no vcL1/vcL2 framing and starts directly with vcRectag. Both
            // amounts are rounded to three decimals as they are read, so 12.34567 in the stream
            // becomes 12.346. C# evaluates object initializer members in textual order, which is
            // what ties each line here, and in the other initializers below, to a byte position;
            // reordering lines changes which bytes land in which field.
            DCheader_dc _ret = new DCheader_dc() {
                vcRectag = ReadByte(),
                vcFiller = ReadByte(),
                vulProgressivoScontrino = ReadInt32(),
                vulTotSctFiscali = ReadInt32(),
                vdVenduto = Math.Round(ReadDouble(), 3),
                vdCassetto = Math.Round(ReadDouble(), 3),
                acDescCassiere = this.ReadBytes(21).GetCharsDefaultEncoding(),
                vcFiller2 = ReadByte()
            };
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo SctHeader_cmp
        /// </summary>
        /// <returns></returns>
        public SctHeader_cmp ReaderSctHeader_cmp() {
            // The compact receipt header holds the transaction tag, a signed progressive number,
            // an unsigned receipt number and the transaction total, then a timestamp stored one
            // byte per part. Because the year has a single byte, only values 0 to 255 fit, so it
            // cannot carry a four-digit year.
            SctHeader_cmp _ret = new SctHeader_cmp() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcTranstag = ReadByte(),
                vlNumProg = ReadInt32(),
                vulNumSct = ReadUInt32(),
                vdTotTrans = ReadDouble(),
                vcCliente = ReadByte(),
                vcDay = ReadByte(),
                vcMonth = ReadByte(),
                vcYear = ReadByte(),
                vcHour = ReadByte(),
                vcMinute = ReadByte(),
                vcSecond = ReadByte(),
                vcL2 = ReadByte()
                };

            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo SctHeader
        /// </summary>
        /// <returns></returns>
        public SctHeader ReadSctHeader() {
            // The header is built statement by statement rather than with an initializer because
            // the tail of the layout depends on IsG2, which is queried only after the fixed part
            // has already been read into _ret.
            SctHeader _ret = new SctHeader();
            _ret.vcL1 = ReadByte();
            _ret.vcRectag = ReadByte();
            _ret.fcValid = ReadByte();
            _ret.vcTranstag = ReadByte();
            _ret.fcValidOperator = ReadByte();
            // Operator codes take 17 bytes each; reading through ReadBytes keeps the stream
            // advance fixed at 17 bytes per field regardless of how the characters decode.
            _ret.acCodOp = this.ReadBytes(17).GetCharsDefaultEncoding();
            _ret.acCodOpSave = this.ReadBytes(17).GetCharsDefaultEncoding();
            _ret.vcDay = ReadByte();
            _ret.vcMonth = ReadByte();
            _ret.vcYear = ReadByte();
            _ret.vcHour = ReadByte();
            _ret.vcMinute = ReadByte();
            _ret.vcSecond = ReadByte();
            _ret.fcIncorporo = ReadByte();
            // Four 16-bit counters follow; each ReadInt16 consumes two bytes in little-endian
            // order, as BinaryReader always does.
            _ret.csDisplay = ReadInt16();
            _ret.csVoid = ReadInt16();
            _ret.csCorrect = ReadInt16();
            _ret.csNoSale = ReadInt16();
            // Warehouse and store numbers are 6 bytes each, followed by two 32-bit receipt
            // counters and the 21-byte serial number that closes the fixed part.
            _ret.acWarehouseNum = this.ReadBytes(6).GetCharsDefaultEncoding();
            _ret.acStoreNum = this.ReadBytes(6).GetCharsDefaultEncoding();
            _ret.vulScontrino = ReadInt32();
            _ret.vulProgScontrino = ReadInt32();
            _ret.acSerialNumber = this.ReadBytes(21).GetCharsDefaultEncoding();
            // The extended block is 82 bytes (three dummy bytes interleaved with a 37-byte GUID
            // text and two 21-byte operator descriptions) and is read only when IsG2 is true;
            // otherwise nothing is consumed here and the next byte becomes vcL2.
            if (_ret.IsG2) {
                _ret.vcDummy1 = ReadByte();
                _ret.acGuid = this.ReadBytes(37).GetCharsDefaultEncoding();
                _ret.vcDummy2 = ReadByte();
                _ret.acDescrizCodOp = this.ReadBytes(21).GetCharsDefaultEncoding();
                _ret.vcDummy3 = ReadByte();
                _ret.acDescrizCodOpSave = this.ReadBytes(21).GetCharsDefaultEncoding();
            }
            // vcL2 is read last in both layouts, directly after either the serial number or the
            // extended block.
            _ret.vcL2 = ReadByte();
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo PLU_SCT
        /// </summary>
        /// <returns></returns>
        public PLU_SCT ReadPlu_sct() {
            // Sold-item record. Its optional tail fields are chosen by the total length of the
            // underlying stream, not by vcL1 or by the bytes still left, so the same choice is
            // made wherever in the stream this record starts.
            PLU_SCT _ret = new PLU_SCT();
            _ret.vcL1 = ReadByte();
            _ret.vcRectag = ReadByte();
            _ret.fcValid = ReadByte();
            // A 17-byte item code precedes five doubles (amount, VAT, unit price, quantity,
            // weight) of 8 bytes each.
            _ret.acCode = this.ReadBytes(17).GetCharsDefaultEncoding();
            _ret.vdAmount = ReadDouble();
            _ret.vdIva = ReadDouble();
            _ret.vdPrezzoUnitario = ReadDouble();
            _ret.vdQty = ReadDouble();
            _ret.vdPeso = ReadDouble();
            // Two runs of ten Int16 values fill asCodOffNum and then asCodOffAmt by index, so both
            // arrays must already exist with at least ten elements when PLU_SCT is constructed.
            for (short _ii = 0; _ii < 10; _ii++) {
                _ret.asCodOffNum[_ii] = ReadInt16();
            }
            for (short _ii = 0; _ii < 10; _ii++) {
                _ret.asCodOffAmt[_ii] = ReadInt16();
            }
			_ret.vulItemPointer = ReadUInt32();
			//Non può essere maggiore di 190000
			if (_ret.vulItemPointer > 190000) {
				_ret.vulItemPointer = 0;
			}
            // The coupon pointer is taken as stored, with no range check like the one applied to
            // vulItemPointer.
            _ret.vulCouponPointer = ReadUInt32();
            _ret.vsTotPromo = ReadInt16();
            _ret.fcBCRCouponAttivo = ReadByte();
            _ret.fcMinAmtSet = ReadByte();
            _ret.vusCodicePromo = ReadUInt16();
            _ret.fcScontabSub = ReadByte();
            _ret.vcPriceBand = ReadByte();
            // Description (21 bytes) and department code (5 bytes) go through ReadBytes, so each
            // advances the stream by its byte width while data remains.
            _ret.acDesc = this.ReadBytes(21).GetCharsDefaultEncoding();
            _ret.acReparto = this.ReadBytes(5).GetCharsDefaultEncoding();
            _ret.vdNumCouponAttivi = ReadDouble();
            // Thresholds by total stream length: 152 bytes or fewer skips both flags and the
            // basket array; 153 or 154 bytes reads the two flags only; 155 bytes or more also
            // reads ten doubles (80 bytes) into adPezziPaniere.
            if (BaseStream.Length > 152L) {
                _ret.fcItemizer2 = ReadByte();
                _ret.fcBapPostPlu = ReadByte();
            }
            if (BaseStream.Length > 154L) {
                for (short _ii = 0; _ii < 10; _ii++) {
                    _ret.adPezziPaniere[_ii] = ReadDouble();
                }
            }
            // The 18-byte department description is read only when the stream holds at least 252
            // bytes; this comparison is inclusive, unlike the strict ones above.
            if(BaseStream.Length >= 252L) {
                _ret.acDescrizioneReparto = this.ReadBytes(18).GetCharsDefaultEncoding();
            }
            else {
                // In the short layout nothing is read for the department description, so
                // fcMaxAmtSet comes straight after the last field that was read.
                _ret.acDescrizioneReparto.Initialize();
            }
            // fcMaxAmtSet and vcL2 close the record in every layout.
            _ret.fcMaxAmtSet = ReadByte();
            _ret.vcL2 = ReadByte();

            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo TENDER_SCT
        /// </summary>
        /// <returns></returns>
        public TENDER_SCT ReadTender_sct() {
            // Tender record. Its text fields use ReadChars, which returns the requested number of
            // characters decoded as UTF-8; the byte width of each such field equals its character
            // count only when every stored byte is plain ASCII.
            TENDER_SCT _ret = new TENDER_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = ReadChars(17),
                vdAmount = ReadDouble(),
                vdConv = ReadDouble(),
                vulItemPointer = ReadUInt32(),
                acFormato = ReadChars(10),
                fcTipoTender = ReadByte(),
                vcDay = ReadByte(),
                vcMonth = ReadByte(),
                vcYear = ReadByte(),
                vcHour = ReadByte(),
                vcMin = ReadByte(),
                vcSec = ReadByte(),
                vcFiller = ReadByte(),
                vdQty = ReadDouble(),
                acDesc = ReadChars(21),
                vcL2 = ReadByte()
            };
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo CASSRAPP_SCT
        /// </summary>
        /// <returns></returns>
        public CASSRAPP_SCT ReadCassRappSct() {
            // Cash-report record with a nested drawer block. The nested initializer assigns into
            // the existing vCassetto member instead of creating a new one, and its reads run
            // between the outer vcTag and vcFiller, matching the byte layout.
            CASSRAPP_SCT ret = new CASSRAPP_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcTag = ReadByte(),
                vCassetto = {
                    vcTag = ReadByte(),
                    acCodOp = ReadChars(17),
                    vdAmmontare = ReadDouble(),
                    vdAmmDichiarato = ReadDouble(),
                    acGeneralCode = ReadChars(37),
                    acGeneralDescr = ReadChars(21),
                    vlNumeroPrelievo = ReadInt32(),
                    vsNumeroVersamento = ReadInt16(),
                    vsNumeroDichiarato = ReadInt16(),
                    acCodModif = ReadChars(17),
                    acDescrModif = ReadChars(21),
                    vdConv = ReadDouble(),
                    vsNaz = ReadInt16(),
                    vsTipo = ReadInt16()
                },
                vcFiller = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo MODIFIER_SCT
        /// </summary>
        /// <returns></returns>
        public MODIFIER_SCT ReadModifierSct() {
            // Code and description are decoded as ASCII and right-padded with spaces to 17 and 21
            // characters; if the stream ends and ReadBytes returns only 10 code bytes, acCode
            // becomes those 10 characters plus 7 spaces. ASCII decoding turns every byte above
            // 0x7F into '?'.
            MODIFIER_SCT ret = new MODIFIER_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = Encoding.ASCII.GetString(ReadBytes(17)).PadRight(17, ' ').ToCharArray(),
                fcVolte = ReadByte(),
                vcFiller = ReadByte(),
                vdAmount = ReadDouble(),
                vdIva = ReadDouble(),
                vdResult = ReadDouble(),
                vdQty = ReadDouble(),
                vulItemPointer = ReadUInt32(),
                vulPrevItemPointer = ReadUInt32(),
                vsType = ReadInt16(),
                acDesc = Encoding.ASCII.GetString(ReadBytes(21)).PadRight(21, ' ').ToCharArray(),
                fcIva = ReadByte(),
                fcScontab = ReadByte(),
                fcSelet = ReadByte(),
                fcAzzer = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo NOPARAM_SCT
        /// </summary>
        /// <returns></returns>
        public NOPARAM_SCT ReadNoParamSct() {
            // Smallest record: only the framing and status bytes, with no payload between fcValid
            // and vcL2.
            NOPARAM_SCT ret = new NOPARAM_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo CUSTOMER_SCT
        /// </summary>
        /// <returns></returns>
        public CUSTOMER_SCT ReadCustomerSct() {
            // Customer record; the fixed part is read in the initializer and the optional block
            // afterwards, because that block depends on the stream length.
            CUSTOMER_SCT _ret = new CUSTOMER_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = ReadChars(17),
                vdIva = ReadDouble(),
                vcFiller1 = ReadByte(),
                vcFiller2 = ReadByte(),
                vsType = ReadInt16()
            };
            // A stream longer than 34 bytes adds 28 bytes: a 7-byte pickup-store code, one filler
            // and ten Int16 customer types. The short layout is 32 bytes up to vsType when the
            // 17-character code is single-byte, plus vcFiller3 and vcL2, which makes 34.
            if (BaseStream.Length > 34L) {
                _ret.acNegozioPerRitiro = this.ReadBytes(7).GetCharsDefaultEncoding();
                _ret.vcFiller4 = ReadByte();
                for (short _ii = 0; _ii < 10; _ii++) {
                    _ret.asTipoCliente[_ii] = ReadInt16();
                }
            }
            _ret.vcFiller3 = ReadByte();
            _ret.vcL2 = ReadByte();
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo CODE_SCT
        /// </summary>
        /// <returns></returns>
        public CODE_SCT ReadCodeSct() {
            // Code record: a 17-character code and a 21-character description via ReadChars, an
            // activation-type byte and a double total.
            CODE_SCT ret = new CODE_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = ReadChars(17),
                acDesc = ReadChars(21),
                fcTipoAttivaz = ReadByte(),
                vdTotOffCommesso = ReadDouble(),
                vcFiller = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo STRING_SCT
        /// </summary>
        /// <returns></returns>
        public STRING_SCT ReadStringSct() {
            // String record carrying a 32-character text plus two 32-bit item pointers.
            STRING_SCT ret = new STRING_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller1 = ReadByte(),
                acString = ReadChars(32),
                vulItemPointer = ReadUInt32(),
                vulPrevItemPointer = ReadUInt32(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo OFFERTA_SCT
        /// </summary>
        /// <returns></returns>
        public OFFERTA_SCT ReadOffertaSct() {
            // Offer record read statement by statement so that vsNumeroScatti can be corrected
            // before the remaining fields are read.
            OFFERTA_SCT _ret = new OFFERTA_SCT();
            _ret.vcL1 = ReadByte();
            _ret.vcRectag = ReadByte();
            _ret.fcValid = ReadByte();
            _ret.acDesc = ReadChars(21);
            _ret.fcCumulo = ReadByte();
            _ret.fcIva = ReadByte();
            _ret.vcFlagCause = ReadByte();
            _ret.vcFiller1 = ReadByte();
            _ret.vdAmount = ReadDouble();
            _ret.vdIva = ReadDouble();
            _ret.vsCodice = ReadInt16();
            _ret.vsCodiceEffetto = ReadInt16();
            // Four 8-byte effect values; adValoreEffetto must already have at least four elements.
            for (short _ii = 0; _ii < 4; _ii++) {
                _ret.adValoreEffetto[_ii] = ReadDouble();
            }
            _ret.vdSogliaPluNum = ReadDouble();
            _ret.vsNumeroScatti = ReadInt16();
            // A negative count is forced to 1, so -3 read from the stream becomes 1; zero and
            // positive values are kept as stored.
            if(_ret.vsNumeroScatti < 0) {
                _ret.vsNumeroScatti = 1;
            }
            _ret.vsVolte = ReadInt16();
            _ret.acCodPluBollCoup = ReadChars(17);
            _ret.vcScattoRitardato = ReadByte();
            _ret.vcFiller2 = ReadByte();
            _ret.vcL2 = ReadByte();
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo VUOTI_SCT
        /// </summary>
        /// <returns></returns>
        public VUOTI_SCT ReadVuotiSct() {
            // The fixed part ends with the 21-character description; the tail is chosen by IsLen_B
            // on the partly filled record.
            VUOTI_SCT _ret = new VUOTI_SCT();
            _ret.vcL1 = ReadByte();
            _ret.vcRectag = ReadByte();
            _ret.fcValid = ReadByte();
            _ret.acCode = ReadChars(17);
            _ret.vulItemPointer = ReadUInt32();
            _ret.vulPrevItemPointer = ReadUInt32();
            _ret.vdPreset = ReadDouble();
            _ret.vdQty = ReadDouble();
            _ret.acDesc = ReadChars(21);

            // The long layout inserts 14 bytes before vcL2 (filler, 8-byte VAT rate, 4-character
            // exemption nature, filler) when the characters are single-byte; the short layout goes
            // straight to vcL2.
            if (_ret.IsLen_B) {
                _ret.vcFiller1 = ReadByte();
                _ret.vdAliquotaIva = ReadDouble();
                _ret.acAlphaNaturaEsenzione = ReadChars(4);
                _ret.vcFiller2 = ReadByte();
                _ret.vcL2 = ReadByte();
            }
            else {
                _ret.vcL2 = ReadByte();
            }
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo ALIQUOTA_SCT
        /// </summary>
        /// <returns></returns>
        public ALIQUOTA_SCT ReadAliquotaSct() {
            // VAT-rate record: rate and taxable amount as doubles between filler bytes.
            ALIQUOTA_SCT ret = new ALIQUOTA_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller1 = ReadByte(),
                vdAliquota = ReadDouble(),
                vdImponibile = ReadDouble(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo COUPON_SCT
        /// </summary>
        /// <returns></returns>
        public COUPON_SCT ReadCouponSct() {
            // Coupon record; the expiry date is three single bytes (day, month, year) read after
            // the linked item code and pointer.
            COUPON_SCT ret = new COUPON_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                fcScontabile = ReadByte(),
                acCode = ReadChars(17),
                acDesc = ReadChars(21),
                vdPreset = ReadDouble(),
                vdIva = ReadDouble(),
                vulPluPointer = ReadUInt32(),
                acCodePlu = ReadChars(17),
                vcDay_Scadenza = ReadByte(),
                vcMonth_Scadenza = ReadByte(),
                vcYear_Scadenza = ReadByte(),
                vcFiller = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo ERROR_SCT
        /// </summary>
        /// <returns></returns>
        public ERROR_SCT ReadErrorSct() {
            // Error record holding one Int16 error code between fillers.
            ERROR_SCT ret = new ERROR_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller1 = ReadByte(),
                vsErrorCode = ReadInt16(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };

            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo SUBTOTAL_SCT
        /// </summary>
        /// <returns></returns>
        public SUBTOTAL_SCT ReadSubtotaleSct() {
            // Subtotal record: the amount followed by a six-byte timestamp.
            SUBTOTAL_SCT ret = new SUBTOTAL_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller1 = ReadByte(),
                vdSubTotal = ReadDouble(),
                vcDay = ReadByte(),
                vcMonth = ReadByte(),
                vcYear = ReadByte(),
                vcHour = ReadByte(),
                vcMin = ReadByte(),
                vcSec = ReadByte(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo TRAILER_SCT
        /// </summary>
        /// <returns></returns>
        public TRAILER_SCT ReadTrailerSct() {
            // Trailer record: timestamp, then VAT, total and change as doubles, a 32-bit piece
            // counter and a change-key flag.
            TRAILER_SCT ret = new TRAILER_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcDay = ReadByte(),
                vcMonth = ReadByte(),
                vcYear = ReadByte(),
                vcHour = ReadByte(),
                vcMinute = ReadByte(),
                vcSecond = ReadByte(),
                vcFiller = ReadByte(),
                vdIva = ReadDouble(),
                vdTotal = ReadDouble(),
                vdChange = ReadDouble(),
                vulContPezzi = ReadUInt32(),
                fcChangeKey = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo TENDERPICKUPLOAN_SCT
        /// </summary>
        /// <returns></returns>
        public TENDERPICKUPLOAN_SCT ReadTenderPickupLoansct() {
            // Same leading fields as ReadTender_sct but without the timestamp bytes, and with a
            // 17-character modifier code and a 21-character modifier description before vcL2.
            TENDERPICKUPLOAN_SCT ret = new TENDERPICKUPLOAN_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = ReadChars(17),
                vdAmount = ReadDouble(),
                vdConv = ReadDouble(),
                vulItemPointer = ReadUInt32(),
                acFormato = ReadChars(10),
                fcTipoTender = ReadByte(),
                vcFiller = ReadByte(),
                vdQty = ReadDouble(),
                acDesc = ReadChars(21),
                acCodeModif = ReadChars(17),
                acDescModif = ReadChars(21),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo BOLCOUPPICKUPLOAN_SCT
        /// </summary>
        /// <returns></returns>
        public BOLCOUPPICKUPLOAN_SCT ReadBolCoupPickupLoan() {
            // A single byte is read for vdQty, so only quantities 0 to 255 can be represented in
            // this record.
            BOLCOUPPICKUPLOAN_SCT ret = new BOLCOUPPICKUPLOAN_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = ReadChars(17),
                acDesc = ReadChars(21),
                vcFiller1 = ReadByte(),
                vdQty = ReadByte(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo PRENO_SCT
        /// </summary>
        /// <returns></returns>
        public PRENO_SCT ReadPrenoSct() {
            // Cost and quantity are read as signed 32-bit integers rather than doubles, followed
            // by a 16-bit promotion code.
            PRENO_SCT ret = new PRENO_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                acCode = ReadChars(17),
                vlCosto = ReadInt32(),
                acDesc = ReadChars(21),
                vcFiller1 = ReadByte(),
                vlQty = ReadInt32(),
                vusCodicePromo = ReadUInt16(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo TRASFERIMENTO_SCT
        /// </summary>
        /// <returns></returns>
        public TRASFERIMENTO_SCT ReadTrasferimentoSct() {
            // Transfer record: a type byte and an Int16 outcome.
            TRASFERIMENTO_SCT ret = new TRASFERIMENTO_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcTipo = ReadByte(),
                vsEsito = ReadInt16(),
                vcFiller = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo FIDELITY_SCT
        /// </summary>
        /// <returns></returns>
        public FIDELITY_SCT ReadFidelitySct() {
            // Fidelity record: four doubles, then six groups of three values, each written into a
            // preallocated array by index.
            FIDELITY_SCT _ret = new FIDELITY_SCT();
            _ret.vcL1 = ReadByte();
            _ret.vcRectag = ReadByte();
            _ret.fcValid = ReadByte();
            _ret.vcFileRemoto = ReadByte();
            _ret.vsNumeroSct = ReadInt16();
            _ret.vdMontantePerc = ReadDouble();
            _ret.vdMontanteAmt = ReadDouble();
            _ret.vdVendite = ReadDouble();
            _ret.vdVenditePromo = ReadDouble();
            // Each of these loops reads three Int32 values (12 bytes); every target array must
            // already hold at least three elements.
            for (int _ii = 0; _ii < 3; _ii++) {
                _ret.alBolliniSpesi[_ii] = ReadInt32();
            }
            for (int _ii = 0; _ii < 3; _ii++) {
                _ret.alPuntiArticolo[_ii] = ReadInt32();
            }
            for (int _ii = 0; _ii < 3; _ii++) {
                _ret.alPuntiSet[_ii] = ReadInt32();
            }
            for (int _ii = 0; _ii < 3; _ii++) {
                _ret.alPuntiSpesa[_ii] = ReadInt32();
            }
            // Promotion codes are 16-bit (6 bytes for the group) and accumulators are unsigned
            // 32-bit (12 bytes).
            for (int _ii = 0; _ii < 3; _ii++) {
                _ret.ausPromozione[_ii] = ReadUInt16();
            }
            for (int _ii = 0; _ii < 3; _ii++) {
                _ret.aulAccumuloBollini[_ii] = ReadUInt32();
            }
            _ret.vcFiller = ReadByte();
            _ret.vcL2 = ReadByte();
            return _ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo CAMBIOALIQUOTA_SCT
        /// </summary>
        /// <returns></returns>
        public CAMBIOALIQUOTA_SCT ReadCambioAliquota() {
            // Rate-change record with a single change-type byte.
            CAMBIOALIQUOTA_SCT ret = new CAMBIOALIQUOTA_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                fcTipoCambio = ReadByte(),
                vcFiller = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo CHIUSURA_SCT
        /// </summary>
        /// <returns></returns>
        public CHIUSURA_SCT ReadChiusura() {
            // Closing record: a 6-character warehouse number, then fifteen doubles (120 bytes),
            // with counts such as zeroings and fiscal receipts also stored as doubles.
            CHIUSURA_SCT ret = new CHIUSURA_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcProvenienza = ReadByte(),
                acWarehouseNum = ReadChars(6),
                vdCorrispettivo = ReadDouble(),
                vdProgressivo = ReadDouble(),
                vdLordoVendite = ReadDouble(),
                vdAnnullamenti = ReadDouble(),
                vdResi = ReadDouble(),
                vdSconti = ReadDouble(),
                vdPagamRiscossi = ReadDouble(),
                vdPagamNonRiscossi = ReadDouble(),
                vdNumTransazAbort = ReadDouble(),
                vdImpTransazAbort = ReadDouble(),
                vdNumeroAzzeramento = ReadDouble(),
                vdNumeroScontrFisc = ReadDouble(),
                vdNumeroRipristini = ReadDouble(),
                vdMatricolaFiscale = ReadDouble(),
                vdLineeResidueGe = ReadDouble(),
                vcFiller = ReadByte(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo BOOT_SCT
        /// </summary>
        /// <returns></returns>
        public BOOT_SCT ReadBootSct() {
            // _curByteRead counts bytes consumed so far, starting with vcL1 itself; each field is
            // read only if it still fits inside the total length declared by vcL1, which as a byte
            // is at most 255.
            int _curByteRead = 0;
            BOOT_SCT ret = new BOOT_SCT();
            ret.vcL1 = ReadByte();
            _curByteRead += sizeof(byte);
            // With vcL1 = 90 the four single bytes bring the count to 4, acPposRev to 25, the two
            // 31-character fields to 56 and 87, the last two bytes to 88 and 89, and vcL2 is read
            // as byte 90. With vcL1 of 0 or 1 only vcL1 is read.
            if (_curByteRead + sizeof(byte) <= ret.vcL1) {
                ret.vcRectag = ReadByte();
                _curByteRead += sizeof(byte);
                if (_curByteRead + sizeof(byte) <= ret.vcL1) {
                    ret.fcValid = ReadByte();
                    _curByteRead += sizeof(byte);
                    if (_curByteRead + sizeof(byte) <= ret.vcL1) {
                        ret.vcFiller = ReadByte();
                        _curByteRead += sizeof(byte);
                        // The first field that does not fit stops all later ones: with vcL1 = 26
                        // the count reaches 25 after acPposRev, the next field would need 56, so
                        // reading stops there.
                        if (_curByteRead + 21 <= ret.vcL1) {
                            ret.acPposRev = ReadChars(21);
                            _curByteRead += 21;
                            if (_curByteRead + 31 <= ret.vcL1) {
                                ret.acTipo_Produttore_FPU = ReadChars(31);
                                _curByteRead += 31;
                                if (_curByteRead + 31 <= ret.vcL1) {
                                    ret.acRevFirmware_FPU = ReadChars(31);
                                    _curByteRead += 31;
                                    if (_curByteRead + sizeof(byte) <= ret.vcL1) {
                                        ret.vcFlussoDati = ReadByte();
                                        _curByteRead += sizeof(byte);
                                        if (_curByteRead + sizeof(byte) <= ret.vcL1) {
                                            ret.vcFiller2 = ReadByte();
                                            _curByteRead += sizeof(byte);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // vcL2 sits outside the nesting and is read whenever one more byte fits, so with vcL1
            // = 26 it is byte 26. With vcL1 = 4 the count is already 4, vcL2 is not read, and the
            // stream is left right after vcFiller.
            if (_curByteRead + sizeof(byte) <= ret.vcL1) {
                ret.vcL2 = ReadByte();
                _curByteRead += sizeof(byte);
            }
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo BAP_DATA1_SCT
        /// </summary>
        /// <returns></returns>
        public BAP_DATA1_SCT ReadBapDataSct() {
            // BAP data record with a fixed 101-character payload.
            BAP_DATA1_SCT ret = new BAP_DATA1_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller = ReadByte(),
                acDato = ReadChars(101),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo BAP_DATA2_SCT
        /// </summary>
        /// <returns></returns>
        public BAP_DATA2_SCT ReadBapData2Sct() {
            // The fixed part here is 6 bytes (four single bytes plus the UInt16 vusTipo); the
            // payload width is chosen next.
            BAP_DATA2_SCT ret = new BAP_DATA2_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller = ReadByte(),
                vusTipo = ReadUInt16()
            };
            // A short record is 6 + 101 + 1 = 108 bytes, so any vcL1 above 108, such as 208 = 6 +
            // 201 + 1, selects the 201-byte payload. The declared vcL1 decides this, not the bytes
            // left in the stream.
            ret.acDato = ret.vcL1 > 108 ? ReadBytes(201).GetCharsDefaultEncoding() : ReadBytes(101).GetCharsDefaultEncoding();
            ret.vcL2 = ReadByte();
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo AUTOCERTIFICAZIONE_SCT
        /// </summary>
        /// <returns></returns>
        public AUTOCERTIFICAZIONE_SCT ReadAutocertificazioneSct() {
            // Self-certification record: 17 bytes of data between the framing bytes.
            AUTOCERTIFICAZIONE_SCT ret = new AUTOCERTIFICAZIONE_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller = ReadByte(),
                acDatiAutoCertificazione = ReadBytes(17).GetCharsDefaultEncoding(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo INFO_DATA1_SCT
        /// </summary>
        /// <returns></returns>
        public INFO_DATA1_SCT ReadInfoDataSct() {
            // Info record: a type byte and a 101-byte payload.
            INFO_DATA1_SCT ret = new INFO_DATA1_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcInfoType = ReadByte(),
                acDato = ReadBytes(101).GetCharsDefaultEncoding(),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo EVOPROMO_SCT
        /// </summary>
        /// <returns></returns>
        public EVOPROMO_SCT ReadEvoPromoSct() {
            // acCodice decodes 19 bytes with Encoding.Default, whose code page depends on the
            // runtime and system.
            EVOPROMO_SCT ret = new EVOPROMO_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                indexPacchetto = ReadByte(),
                UltimoPacchetto = ReadByte(),
                acCodice = Encoding.Default.GetChars(ReadBytes(19))
            };
            ReadByte(); //Gestione allineamento dati in codutil, non va trasmesso
            // Both padding bytes must be consumed; without either read, Tipo, Priorita and every
            // later field would be taken one byte off.
            ReadByte();
            ret.Tipo = ReadInt16();
            ret.Priorita = ReadInt16();
            ret.Effetto = ReadDouble();
            ret.Valore = ReadDouble();
            ret.ValoreNettoSpesa = ReadDouble();
            // A 199-byte buffer, then one more padding byte discarded before vcL2.
            ret.BufferDati = ReadBytes(199).GetCharsDefaultEncoding();
            ReadByte(); //Gestione allineamento non va trasmesso
            ret.vcL2 = ReadByte();
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo RT_TELEMATIC_INFO_SCT
        /// </summary>
        /// <returns></returns>
        public RT_TELEMATIC_INFO_SCT ReadDatiRTTelematicInfo() {
            // Serial numbers, service date and UUID stay as raw byte arrays of 12, 11, 7 and 9
            // bytes with no text decoding.
            RT_TELEMATIC_INFO_SCT ret = new RT_TELEMATIC_INFO_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                fcState_RT = ReadByte(),
                acSerNum_RT = ReadBytes(12),
                acSerNum_83 = ReadBytes(11),
                fcPrivate_Key = ReadByte(),
                fcCensus = ReadByte(),
                fcActivation = ReadByte(),
                fcInService = ReadByte(),
                acInServiceDate = ReadBytes(7),
                fcSimulation = ReadByte(),
                fcDemoMode = ReadByte(),
                fcNextTicket = ReadByte(),
                fcVatSplit = ReadByte(),
                vuiFiscalClosingNumber = ReadUInt32(),
                vuiDocumentNumber = ReadUInt32(),
                acUuid = ReadBytes(9),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo RT_LINKED_DOC_SCT
        /// </summary>
        /// <returns></returns>
        public RT_LINKED_DOC_SCT ReadDatiRTLinkedDoc() {
            // Holds an RT serial, closing and document numbers, a three-byte date, a conformity
            // flag and a 9-byte UUID, all without text decoding.
            RT_LINKED_DOC_SCT ret = new RT_LINKED_DOC_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller1 = ReadByte(),
                acSerNum_RT = ReadBytes(12),
                vuiFiscalClosingNumber = ReadUInt32(),
                vuiDocumentNumber = ReadUInt32(),
                vucGG = ReadByte(),
                vucMM = ReadByte(),
                vucAA = ReadByte(),
                vcIsResoConforme = ReadByte(),
                acUuid = ReadBytes(9),
                vcL2 = ReadByte()
            };
            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo RT_DAILY_COUNTERS_SCT
        /// </summary>
        /// <returns></returns>
        public RT_DAILY_COUNTERS_SCT ReadDatiRtDailyCounters() {
            // Six pairs of a UInt32 count followed by a double total, 12 bytes per pair and 72
            // bytes in all.
            RT_DAILY_COUNTERS_SCT ret = new RT_DAILY_COUNTERS_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcFiller1 = ReadByte(),
                vulReceiptsNumber = ReadUInt32(),
                vdReceiptsTotal = ReadDouble(),
                vulCreditNoteNumber = ReadUInt32(),
                vdCreditNoteTotal = ReadDouble(),
                vulCancelledReceiptsNumber = ReadUInt32(),
                vdCancelledReceiptsTotal = ReadDouble(),
                vulFoundationDiscountNumber = ReadUInt32(),
                vdFoundationDiscountTotal = ReadDouble(),
                vulTelematicCancelReceiptsNumber = ReadUInt32(),
                vdTelematicCancelReceiptsTotal = ReadDouble(),
                vulTelematicRefundReceiptsNumber = ReadUInt32(),
                vdTelematicRefundReceiptsTotal = ReadDouble(),
                vcFiller2 = ReadByte(),
                vcL2 = ReadByte()
            };

            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo RT_FILE_STATUS_SCT
        /// </summary>
        /// <returns></returns>
        public RT_FILE_STATUS_SCT ReadDatiRtFileStatus() {
            // Assigned step by step so IsLen_B can choose the width of acZerosetId after the fixed
            // part has been read.
            RT_FILE_STATUS_SCT ret = new RT_FILE_STATUS_SCT();

            ret.vcL1 = ReadByte();
            ret.vcRectag = ReadByte();
            ret.fcValid = ReadByte();
            ret.vcFiller1 = ReadByte();
            ret.vulNumberOfZeroSet = ReadUInt32();
            ret.vulNumberOfDocumentForInvoice = ReadUInt32();
            ret.vcDailyZeroSetStatus = ReadByte();
            ret.vcDailyInvoiceStatus = ReadByte();

            // The long layout reads a 28-byte id and the short one 8 bytes; the three fillers and
            // vcL2 follow in both, so the two layouts differ by exactly 20 bytes.
            if (ret.IsLen_B) {
                ret.acZerosetId = ReadBytes(28);
                ret.vcFiller2 = ReadByte();
                ret.vcFiller3 = ReadByte();
                ret.vcFiller4 = ReadByte();
                ret.vcL2 = ReadByte();
            }
            else {
                ret.acZerosetId = ReadBytes(8);
                ret.vcFiller2 = ReadByte();
                ret.vcFiller3 = ReadByte();
                ret.vcFiller4 = ReadByte();
                ret.vcL2 = ReadByte();
            }

            return ret;
        }

        /// <summary>
        /// Legge dallo stream un dati di tipo RT_VAT_STATUS_SCT
        /// </summary>
        /// <returns></returns>
        public RT_VAT_STATUS_SCT ReadDatiRtVatStatus() {
            // Both 31-byte descriptions and the 4-byte exemption nature are kept as raw bytes,
            // followed by five doubles.
            RT_VAT_STATUS_SCT ret = new RT_VAT_STATUS_SCT() {
                vcL1 = ReadByte(),
                vcRectag = ReadByte(),
                fcValid = ReadByte(),
                vcDocType = ReadByte(),
                vsIndiceAliquotaFpu = ReadInt16(),
                vcIsProgrammabile = ReadByte(),
                vcFiller1 = ReadByte(),
                acDescrizioneAliquotaDaFpu = ReadBytes(31),
                acDescrizioneAliquotaInDbCassa = ReadBytes(31),
                acAlphaNaturaEsenzione = ReadBytes(4),
                vcFiller2 = ReadByte(),
                vdAliquotaIvaDaFpu = ReadDouble(),
                vdAliquotaIvaInDbCassa = ReadDouble(),
                vdTotaleLordo = ReadDouble(),
                vdTotaleImponibile = ReadDouble(),
                vdTotaleImposta = ReadDouble(),
                vcFiller3 = ReadByte(),
                vcL2 = ReadByte()
            };

            return ret;
        }
    }

    /// <summary>
    /// Scrive i dati nello stream in formato binario
    /// </summary>
    public class ScontrinStreamBinaryWrite: BinaryWriter {
        /// <summary>
        /// The parameterless base constructor writes to Stream.Null, so anything written through
        /// such an instance is discarded.
        /// </summary>
        public ScontrinStreamBinaryWrite() : base() { }
        /// <summary>
        /// Char arrays are encoded with BinaryWriter's default UTF-8 encoding, and disposing the
        /// writer also closes the stream.
        /// </summary>
        public ScontrinStreamBinaryWrite(Stream st) : base(st) { }

        /// <summary>
        /// Scrive sullo stream i dati relativi a DCheader_dc
        /// </summary> 
        /// <param name="vDcHeader"></param>
        public void Write(DCheader_dc vDcHeader) {
            // Fields follow ReadDcHeader's order, with no vcL1/vcL2. Doubles are written
            // unrounded, since rounding happens only on read. acDescCassiere occupies 21 bytes
            // only if it holds 21 single-byte characters.
            base.Write(vDcHeader.vcRectag);
            base.Write(vDcHeader.vcFiller);
            base.Write(vDcHeader.vulProgressivoScontrino);
            base.Write(vDcHeader.vulTotSctFiscali);
            base.Write(vDcHeader.vdVenduto);
            base.Write(vDcHeader.vdCassetto);
            base.Write(vDcHeader.acDescCassiere);
            base.Write(vDcHeader.vcFiller2);
        }

        /// <summary>
        /// Scrive sullo stream i dati relativi a MODIFIER_SCT
        /// </summary>
        /// <param name="vModifierSct"></param>
        public void Write(MODIFIER_SCT vModifierSct) {
            // Field order mirrors ReadModifierSct. acCode and acDesc match the 17- and 21-byte
            // reads when they hold exactly that many ASCII characters, which is what
            // ReadModifierSct's padding and ASCII decoding produce.
            base.Write(vModifierSct.vcL1);
            base.Write(vModifierSct.vcRectag);
            base.Write(vModifierSct.fcValid);
            base.Write(vModifierSct.acCode);
            base.Write(vModifierSct.fcVolte);
            base.Write(vModifierSct.vcFiller);
            base.Write(vModifierSct.vdAmount);
            base.Write(vModifierSct.vdIva);
            base.Write(vModifierSct.vdResult);
            base.Write(vModifierSct.vdQty);
            base.Write(vModifierSct.vulItemPointer);
            base.Write(vModifierSct.vulPrevItemPointer);
            base.Write(vModifierSct.vsType);
            base.Write(vModifierSct.acDesc);
            base.Write(vModifierSct.fcIva);
            base.Write(vModifierSct.fcScontab);
            base.Write(vModifierSct.fcSelet);
            base.Write(vModifierSct.fcAzzer);
            base.Write(vModifierSct.vcL2);
        }

        /// <summary>
        /// Scrive sullo stream i dati relativi a VUOTI_SCT
        /// </summary>
        /// <param name="vVuotiSct"></param>
        public void Write(VUOTI_SCT vVuotiSct) {
            // Emits the short VUOTI layout: acDesc is followed directly by vcL2, with none of the
            // fields that ReadVuotiSct reads under IsLen_B.
            base.Write(vVuotiSct.vcL1);
            base.Write(vVuotiSct.vcRectag);
            base.Write(vVuotiSct.fcValid);
            base.Write(vVuotiSct.acCode);
            base.Write(vVuotiSct.vulItemPointer);
            base.Write(vVuotiSct.vulPrevItemPointer);
            base.Write(vVuotiSct.vdPreset);
            base.Write(vVuotiSct.vdQty);
            base.Write(vVuotiSct.acDesc);
            base.Write(vVuotiSct.vcL2);
        }
    }
}
