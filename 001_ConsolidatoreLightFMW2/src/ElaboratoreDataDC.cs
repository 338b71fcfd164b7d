/*
 * Turns a binary data-collection stream, read from a file or a byte array, into a list of
 * ScontrinoWithFRW2 receipts and derives totals from them. ConsDC opens fs and sr, resets the
 * shared state and calls Processa_Scontrino until it stops returning STORE_OK. Each call reads one
 * length-framed block at m_vlPosDc, unpacks it with ScompattaScontrino when it is compacted, and
 * hands the bytes to Processa_SCT, which walks the tagged records and appends the finished
 * receipts to _ElencoScontrini. After the loop, two passes fix up operators and shutdown tags. The
 * public properties recompute summaries from the list on every read, and diagnostic text collects
 * in the in-memory _msLog.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Runtime.InteropServices;
using System.Xml.Serialization;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    /// <summary>
    /// Holds one consolidation run: the receipts it built, the stream state it reads from, the
    /// exclusion configuration it applies to offers, and the log it writes. An instance can be
    /// reused, because each ConsDC call rebuilds the receipt list and the log while keeping the
    /// configuration and correction date set through the properties.
    /// </summary>
    public class ElaboratoreDataDC
    {
        #region Constructors
        
        /// <summary>
        /// Sets up empty collections and sets the correction date to today, the value
        /// CercaPrimaDataValida falls back to when a trailer carries an unusable date.
        /// </summary>
        public ElaboratoreDataDC()
        {
            InizzializzaVariabiliGlobali(true);
        }

        /// <summary>
        /// The assignment has to come after InizzializzaVariabiliGlobali(true), because that call
        /// overwrites _dataCorrezione with today's date.
        /// </summary>
        public ElaboratoreDataDC(DateTime dataCorrezione)
        {
            InizzializzaVariabiliGlobali(true);
            _dataCorrezione = dataCorrezione;
        }

        #endregion

        #region Metodi di Class

        /// <summary>
        /// Groups the VAT lines of every receipt in memory by rate and sums their vdImponibile,
        /// whatever the receipt's validity flag. The SortedDictionary gives ascending rate order,
        /// so rate 22 lines of 100 and 50 plus a rate 10 line of 30 come out as two entries: 10
        /// with 30, then 22 with 150. The sum is stored in Lordo. The return value is 0 in every
        /// case.
        /// </summary>
        private int ProcessaAliquoteMovimentate()
        {
            int rVal = 0;
            // Rates are keyed as decimal rather than double, so the lookup and the ascending sort
            // work on the converted values. Each rate occurs once in the output.
            SortedDictionary<decimal, decimal> AliquoteRiepilogate = new SortedDictionary<decimal, decimal>();
            // The list is cleared first because the ElencoAliquoteMovimentate getter calls this
            // method on every read, and it must not pile up results from earlier reads.
            this._AliquoteMovimentate.Clear();
            foreach (ScontrinoWithFRW2 scr in _ElencoScontrini)
            {
                foreach (InfoAliquoIva info in scr.ElencoAliquote)
                {
                    decimal aliquota = (decimal)info.vdAliquota;
                    // The first time a rate appears it gets a zero entry, so the += on the next
                    // line always finds the key.
                    if (!AliquoteRiepilogate.ContainsKey((decimal)info.vdAliquota))
                    {
                        AliquoteRiepilogate.Add(aliquota, 0);
                    }
                    AliquoteRiepilogate[aliquota] += (decimal)info.vdImponibile;
                }
            }
            foreach (KeyValuePair<decimal, decimal> item in AliquoteRiepilogate)
            {
                AliquoteMovimentate am = new AliquoteMovimentate();
                // Values are converted from decimal back to double only when the output objects
                // are built. The summing above is done entirely in decimal.
                am.Aliquota = Convert.ToDouble((double)item.Key);
                am.Lordo = Convert.ToDouble((double)item.Value);
                this._AliquoteMovimentate.Add(am);
            }
            return rVal;
        }

        /// <summary>
        /// Same grouping as ProcessaAliquoteMovimentate, but it reads each receipt's
        /// ElencoAliquoteRicalcolate and fills _AliquoteMovimentateRicalcolate. Output is ascending
        /// by rate, and the return value is always 0.
        /// </summary>
        private int ProcessaAliquoteMovimentateRicalcolate()
        {
            int rVal = 0;
            SortedDictionary<decimal, decimal> AliquoteRiepilogate = new SortedDictionary<decimal, decimal>();
            // Cleared for the same reason as the other summary: the
            // ElencoAliquoteMovimentateRicalcolate getter rebuilds it on each access.
            this._AliquoteMovimentateRicalcolate.Clear();
            foreach (ScontrinoWithFRW2 scr in _ElencoScontrini)
            {
                foreach (InfoAliquoIva info in scr.ElencoAliquoteRicalcolate)
                {
                    decimal aliquota = (decimal)info.vdAliquota;
                    if (!AliquoteRiepilogate.ContainsKey((decimal)info.vdAliquota))
                    {
                        AliquoteRiepilogate.Add(aliquota, 0);
                    }
                    AliquoteRiepilogate[aliquota] += (decimal)info.vdImponibile;
                }
            }
            foreach (KeyValuePair<decimal, decimal> item in AliquoteRiepilogate)
            {
                AliquoteMovimentate am = new AliquoteMovimentate();
                am.Aliquota = Convert.ToDouble((double)item.Key);
                am.Lordo = Convert.ToDouble((double)item.Value);
                this._AliquoteMovimentateRicalcolate.Add(am);
            }
            return rVal;
        }

        /// <summary>
        /// Adds up ContatorePezzi for receipts whose header validity flag is 'V', whatever their
        /// transaction tag. Receipts that FiltraSpengimentiAnomali re-flagged to 'A' therefore drop
        /// out of the count.
        /// </summary>
        private int ContaPezzi()
        {
            int rVal = 0;
            foreach (ScontrinoWithFRW2 scr in _ElencoScontrini)
            {
                // A receipt whose header flag is 'N' or 'A' adds nothing here.
                if (scr.HeaderScontrino.fcValid == Convert.ToByte('V'))
                {
                    rVal += scr.ContatorePezzi;
                }
            }
            return rVal;
        }

        /// <summary>
        /// Sums TotaleScontrino only for receipts that are both flagged 'V' and carry transaction
        /// tag 1. A valid receipt with any other tag does not count toward the sold value.
        /// </summary>
        private double TotaleVenduto()
        {
            double rVal = 0;
            foreach (ScontrinoWithFRW2 scr in _ElencoScontrini)
            {
                if (scr.HeaderScontrino.fcValid == Convert.ToByte('V') && scr.HeaderScontrino.vcTranstag == 1)
                {
                    rVal += scr.TotaleScontrino;
                }
            }
            return rVal;
        }

        /// <summary>
        /// Restituisce il numero di errori registrati nella collection di scontrini in memoria
        /// </summary>
        /// <returns></returns>
        private int ContaErrori()
        {
            // Counts error entries across all receipts, valid or not. An empty receipt list gives
            // 0.
            int rVal = 0;
            foreach (ScontrinoWithFRW2 scr in _ElencoScontrini)
            {
                rVal += scr.ElencoErrori.Count;
            }
            return rVal;
        }

        /// <summary>
        /// Metodo di utilità per inizializzare le variabili specifiche di questa class
        /// </summary>
        private void InizzializzaVariabiliGlobali(bool InitDati)
        {
            // A fresh list means every ConsDC call starts from zero receipts. Receipts from an
            // earlier run, or a list assigned through ElencoScontrini, are dropped.
            this._ElencoScontrini = new List<ScontrinoWithFRW2>();
            // Resets the block pointer. ConsDC sets it to 0 again anyway before opening the
            // stream.
            m_vlPosDc = 0;
            // ConsDC passes false, so exclusions loaded through CfgEsclusioniDOS before the call
            // survive. The list is rebuilt only by the constructors, or when it is somehow null,
            // so the CfgEsclusioniDOS setter always has a list to fill.
            if (InitDati || this._cfgEsclusioniDOS == null)
            {
                this._cfgEsclusioniDOS = new List<GestioneEsclusioniMiveZa>();
            }
            // Each run gets a new log stream, so LogMessages shows only the messages of the latest
            // ConsDC call.
            this._msLog = new System.IO.MemoryStream();
            // As with the exclusions, a correction date set through DataCorrezione before ConsDC
            // is kept, because ConsDC passes false.
            if (InitDati)
            {
                this._dataCorrezione = System.DateTime.Today;
            }
            this._AliquoteMovimentate = new List<AliquoteMovimentate>();
            this._AliquoteMovimentateRicalcolate = new List<AliquoteMovimentate>();
        }

        #region metodi scomposti da ScaricaFastFood

        /// <summary>
        /// Scompatta i byte passati nel parametro BufferIn e restituisce il dettaglio in un oggetto di tipo styled List di byte
        /// </summary>
        /// <param name="vlLungBuff"></param>
        /// <param name="BufferIn"></param>
        /// <returns></returns>
        private static List<byte> ScompattaScontrino(long vlLungBuff, byte[] BufferIn)
        {
            // Decodes a byte-oriented predictive stream. Each flag byte controls the next eight
            // output bytes, least significant bit first. A set bit emits the byte that the
            // 2048-entry table remembers for the current context of the two previous output bytes.
            // A clear bit copies the next input byte to the output and records it in the table
            // under that context. So a flag byte 0x00 followed by eight bytes reproduces those
            // eight bytes unchanged. Output grows until vlLungBuff input bytes have been consumed,
            // and buffIn is a copy of BufferIn.
            byte _ucBitLetti;
            byte bFlag = 0;
            byte ucPrec1 = 0;
            byte ucPrec2;
            byte i;
            int d;
            int ucCorrente = 0;
            // The context index (ucPrec1 << 3) ^ ucPrec2 uses at most 11 bits; for example 255 and
            // 255 give 2040 ^ 255 = 1799. That is why the table needs 2048 entries, and why a
            // prediction before any literal has filled an entry yields 0.
            byte[] acDizionario = new byte[2048];
            List<byte> buffIn = new List<byte>(BufferIn);
            List<byte> buffOut = new List<byte>();
            acDizionario.Initialize();
            ucPrec1 = 0;
            ucPrec2 = 0;
            _ucBitLetti = 0;
            i = 8;
            // Holds the bit position at which to resume the flag byte when the inner loop stopped
            // early; 0 means a new flag byte has to be read.
            byte uLetti = 0; //byte letti resto della &b11111111.
            // The bound is the length given by the caller, not BufferIn.Length. Processa_Scontrino
            // passes Len - 8 - 28, which matches the byte count it read for a compacted block.
            while (ucCorrente < vlLungBuff)
            {
                // A new flag byte is read only at a flag boundary. bFlag is cleared after every
                // decoded bit, so it guards only the first pass of a fresh flag.
                if ((uLetti == 0) && (bFlag != 1))
                {
                    byte ucCurr;
                    ucCurr = buffIn[ucCorrente];
                    ucCorrente = ucCorrente + 1;
                    _ucBitLetti = ucCurr;
                    bFlag = 1;
                }
                // Starting at uLetti instead of 0 lets a flag byte be resumed at the bit where
                // processing stopped.
                for (i = uLetti; i < 8; i++)
                {
                    // Set bit: the output byte is predicted from the table and consumes no input
                    // byte.
                    if ((_ucBitLetti & (1 << i)) != 0)
                    {
                        d = acDizionario[(ucPrec1 << 3) ^ ucPrec2];
                        bFlag = 0;
                    }
                    else
                    {
                        // A literal is needed but the input is exhausted. The loop stops with i
                        // below 8, and the outer while ends because ucCorrente has reached the
                        // limit, so the remaining flag bits are ignored.
                        if (vlLungBuff <= ucCorrente)
                        {
                            break;
                        }
                        d = buffIn[ucCorrente];
                        // The literal is stored under the current context before the context
                        // shifts, so the same two-byte history later predicts this byte.
                        acDizionario[(ucPrec1 << 3) ^ ucPrec2] = Convert.ToByte(d);
                        bFlag = 0;
                        ucCorrente++;
                    }
                    buffOut.Add(Convert.ToByte(d));

                    // Shifts the two-byte context: the older byte drops out and the byte just
                    // emitted becomes the most recent. This is done for predicted and literal
                    // bytes alike, so encoder and decoder stay in step.
                    ucPrec1 = ucPrec2;
                    ucPrec2 = Convert.ToByte(d);
                }
                // After the for loop ends naturally, i equals 8, and the next outer pass reads a
                // new flag byte. An early break leaves i below 8 and stores it for resuming.
                if (i >= 8)
                {
                    uLetti = 0;
                }
                else
                {
                    uLetti = i;
                }
            }
            return buffOut;
        }

        /// <summary>
        /// Effettua il binding tra un array di char e una stringa
        /// </summary>
        /// <param name="vCharArray"></param>
        /// <returns></returns>
        private string ConvertiCharArrayToString(char[] vCharArray)
        {
            // Copies characters up to, but not including, the first NUL. For example,
            // '1','2',NUL,'9' gives "12", and an array with no NUL is copied whole. Any exception,
            // such as a null array failing on Length, makes the result an empty string rather than
            // reaching the caller.
            string output = "";
            try
            {
                // The Int16 index limits the loop to arrays of at most 32767 characters before the
                // counter wraps.
                for (Int16 C = 0; C < vCharArray.Length; C++)
                {
                    if (vCharArray[C] == 0) { break; }
                    output = output + vCharArray[C].ToString();
                }
            }
            catch
            {
                output = "";
            }
            return output;
        }

        /// <summary>
        /// Metodo di utilità per raccogliere un log dell'applicazione
        /// </summary>
        /// <param name="pzString"></param>
        /// <param name="vlCodErr"></param>
        /// <param name="Cassa"></param>
        /// <param name="Scontrino"></param>
        private void LogFile(string pzString, long vlCodErr, Int32 Cassa, Int32 Scontrino)
        {
            // Appends one framed entry to _msLog: a 55-character line of '=', the current date and
            // time with the error code, POS and receipt number, the message, and another separator
            // line. Failures while building or writing the entry are swallowed, so logging never
            // interrupts consolidation.
            try
            {
                System.Text.StringBuilder s = new System.Text.StringBuilder(String.Empty, 1000);
                // "=".PadLeft(55, '=') pads a one-character string to 55 characters, which yields
                // a line of exactly 55 '=' signs.
                s.AppendLine("=".PadLeft(55, '='));
                s.Append(System.DateTime.Today.ToShortDateString() + " " + System.DateTime.Now.ToShortTimeString());
                s.AppendLine(" - Errore " + vlCodErr.ToString() + " - Pos " + Cassa.ToString() + " - Sct " + Scontrino.ToString());
                s.AppendLine(pzString);
                s.AppendLine("=".PadLeft(55, '='));
                // The bytes go into the shared in-memory log, which the LogMessages property reads
                // back as text.
                _msLog.Write(System.Text.Encoding.UTF8.GetBytes(s.ToString()), 0, s.Length);
            }
            catch { }
        }

        /// <summary>
        /// Controlla se la data dello scontrino sia valida.
        /// </summary>
        /// <param name="Anno"></param>
        /// <param name="Mese"></param>
        /// <param name="Giorno"></param>
        /// <param name="Ora"></param>
        /// <param name="Minuto"></param>
        /// <param name="secondo"></param>
        /// <returns>dbResult: DB_RETURN_OK se i parametri sono tutti validi</returns>
        private dbResult ControllaVaiditaData(int Anno, int Mese, int Giorno, int Ora, int Minuto, int secondo)
        {
            // Checks each date and time field on its own against a fixed range and returns
            // DB_ERRORE_DATA_SCONTRINO if any one fails; otherwise it returns DB_RETURN_OK. No
            // other dbResult value is produced. The bounds include their ends, so hour 24 and
            // minute or second 60 pass while 25 or 61 fail. Day and month are not checked against
            // each other. Callers compare the result with 0 or with DB_RETURN_OK.
            dbResult _returndata = dbResult.DB_RETURN_OK;
            try
            {
                // Every check runs, even after an earlier one has failed. The result stays the
                // same error value because each failure assigns the same constant.
                if (Anno < 0) { _returndata = dbResult.DB_ERRORE_DATA_SCONTRINO; }
                if ((Mese < 0) || (Mese > 12)) { _returndata = dbResult.DB_ERRORE_DATA_SCONTRINO; }
                if ((Giorno < 0) || (Giorno > 31)) { _returndata = dbResult.DB_ERRORE_DATA_SCONTRINO; }
                if ((Ora < 0) || (Ora > 24)) { _returndata = dbResult.DB_ERRORE_DATA_SCONTRINO; }
                if ((Minuto < 0) || (Minuto > 60)) { _returndata = dbResult.DB_ERRORE_DATA_SCONTRINO; }
                if ((secondo < 0) || (secondo > 60)) { _returndata = dbResult.DB_ERRORE_DATA_SCONTRINO; }
            }
            catch { }
            return _returndata;
        }

        /// <summary>
        /// metodo per cercare la primo tag di testa del DC per poter iniziare il consolidamento.
        /// </summary>
        /// <param name="vlPosSct"></param>
        /// <param name="vlLenFileSct"></param>
        /// <param name="ms"></param>
        /// <param name="sr2"></param>
        /// <returns></returns>
        private int CercaPrimoHeaderLegibile(ref int vlPosSct, int vlLenFileSct, ref MemoryStream ms, ref ScontrinStreamBinaryRead sr2)
        {
            // Scans forward one byte at a time from vlPosSct, reading three bytes at each offset,
            // until the second byte is 100 and the third is 'V', 'N' or 'A', which are the tag
            // value and flags of a receipt header record. On a match, vlPosSct is moved to that
            // offset, the stream is repositioned there, and 96 is returned, which Processa_SCT
            // then uses as the record length. If no match is found it returns 0 and vlPosSct is
            // left unchanged. The caller must have placed the stream at vlPosSct beforehand.
            int _returndata = 0;
            List<Byte> ucat = new List<Byte>();
            // The search stops 95 bytes before the end, so a match always leaves the 96 bytes the
            // caller will read within the buffer.
            for (int retry = vlPosSct; retry < vlLenFileSct - 95; retry++)
            {
                ucat.Clear();
                // Each ReadBytes(3) moves the stream forward by three. The seek at the bottom of
                // the loop moves it back to retry + 1, so the three-byte window slides by one byte
                // per iteration.
                ucat = new List<Byte>(sr2.ReadBytes(3));
                // ucat[0] is the record's length byte. Only the tag in ucat[1] and the flag in
                // ucat[2] decide whether this offset holds a header.
                if (ucat[1] == 100)
                {
                    if ((ucat[2] == Convert.ToByte('V')) || (ucat[2] == Convert.ToByte('N')) || (ucat[2] == Convert.ToByte('A')))
                    {
                        _returndata = 96;
                        vlPosSct = retry;
                        // Repositions to the start of the matched record so the caller's ReadBytes
                        // picks up the length byte first.
                        ms.Seek(vlPosSct, SeekOrigin.Begin);
                        break;
                    }
                }
                ms.Seek(retry + 1, SeekOrigin.Begin);
            }
            return _returndata;
        }
        /// <summary>
        /// Metodo per cercare la prima data valida all'interno dello scontrino da usare come data della movimentazione
        /// </summary>
        /// <param name="vlPosSct"></param>
        /// <param name="vlLenFileSct"></param>
        /// <param name="ms"></param>
        /// <param name="sr2"></param>
        /// <returns></returns>
        private DateTime CercaPrimaDataValida(ref int vlPosSct, int vlLenFileSct, ref MemoryStream ms, ref ScontrinStreamBinaryRead sr2)
        {
            // Searches the records that follow a receipt header for the first tender (1), trailer
            // (200) or subtotal (34) record flagged 'V' whose date passes ControllaVaiditaData,
            // and returns that date with a time of midnight. Month fields are stored zero-based,
            // so 1 is added before checking. If nothing usable is found, the result stays
            // DateTime.Today. In every case the stream is put back at vlPosSct before returning.
            DateTime _returndata = System.DateTime.Today;
            List<Byte> ucat = new List<Byte>();
            SCONTRINOITEM Item = new SCONTRINOITEM();
            // The loop stops three bytes before the end so the three-byte read never runs past the
            // buffer.
            for (int retry = vlPosSct; retry < vlLenFileSct - 3; retry++)
            {
                ucat.Clear();
                ucat = new List<Byte>(sr2.ReadBytes(3));
                if (ucat[2] == Convert.ToByte('V'))
                {
                    if ((ucat[1] == 1) || (ucat[1] == 200) || (ucat[1] == 34))
                    {
                        int ctAnno = 0; int ctMese = 0; int ctGiorno = 0;
                        // ucat[0] is the whole record length including the three bytes already
                        // read, so reading ucat[0] - 3 more completes the record for LeggiItem.
                        ucat.AddRange(sr2.ReadBytes(ucat[0] - 3));
                        Item.aucAll = ucat.ToArray();
                        // LeggiItem decodes aucAll into the typed views (vTender_sct,
                        // vSubtotal_sct, vTrailer_sct) that the switch reads.
                        Item.LeggiItem();
                        switch (ucat[1])
                        {
                            case 34:    //SUBTOTAL_SCT
                                if (ControllaVaiditaData(Item.vSubtotal_sct.vcYear, Item.vSubtotal_sct.vcMonth + 1,
                                    Item.vSubtotal_sct.vcDay, Item.vSubtotal_sct.vcHour, Item.vSubtotal_sct.vcMin,
                                    Item.vSubtotal_sct.vcSec) == 0)
                                {
                                    ctAnno = Item.vSubtotal_sct.vcYear;
                                    ctMese = Item.vSubtotal_sct.vcMonth + 1;
                                    ctGiorno = Item.vSubtotal_sct.vcDay;
                                }
                                break;
                            case 1:     //TENDER_SCT
                                if (ControllaVaiditaData(Item.vTender_sct.vcYear, Item.vTender_sct.vcMonth + 1,
                                    Item.vTender_sct.vcDay, Item.vTender_sct.vcHour, Item.vTender_sct.vcMin,
                                    Item.vTender_sct.vcSec) == 0)
                                {
                                    ctAnno = Item.vTender_sct.vcYear;
                                    ctMese = Item.vTender_sct.vcMonth + 1;
                                    ctGiorno = Item.vTender_sct.vcDay;
                                }
                                break;
                            case 200:   //TRAILER_SCT
                                if (ControllaVaiditaData(Item.vTrailer_sct.vcYear, Item.vTrailer_sct.vcMonth + 1,
                                    Item.vTrailer_sct.vcDay, Item.vTrailer_sct.vcHour, Item.vTrailer_sct.vcMinute,
                                    Item.vTrailer_sct.vcSecond) == 0)
                                {
                                    ctAnno = Item.vTrailer_sct.vcYear;
                                    ctMese = Item.vTrailer_sct.vcMonth + 1;
                                    ctGiorno = Item.vTrailer_sct.vcDay;
                                }
                                else
                                {
                                    // Only a trailer with an invalid date falls back to
                                    // _dataCorrezione, which the constructor or the DataCorrezione
                                    // property set. Tender and subtotal records with bad dates
                                    // leave the fields at 0, so the scan continues.
                                    ctAnno = this._dataCorrezione.Year;
                                    ctMese = this._dataCorrezione.Month;
                                    ctGiorno = this._dataCorrezione.Day;
                                }
                                break;
                        }
                        // Any zero component skips this record. Because continue also skips the
                        // seek at the bottom, the next three-byte read starts right after the
                        // record just consumed rather than one byte after its start.
                        if ((ctAnno == 0) || (ctMese == 0) || (ctGiorno == 0))
                        {
                            //aggiunto per saltare la data se memorizzata in formato &H80808080
                            continue;
                        }
                        else
                        {
                            // Two-digit years are moved into the 2000s by adding 2000, so a stored
                            // year below 100 becomes 2000 plus that value.
                            if (ctAnno < 100) { ctAnno += 2000; }
                            // The DateTime is built from year, month and day only, so its time is
                            // 00:00:00. Processa_SCT copies exactly that time into any record
                            // whose time it replaces.
                            _returndata = new System.DateTime(ctAnno, ctMese, ctGiorno);
                            break;
                        }
                    }
                }
                ms.Seek(retry + 1, SeekOrigin.Begin);
            }
            // Restoring the position lets Processa_SCT continue with the record that follows the
            // header, however far the search has read.
            ms.Seek(vlPosSct, SeekOrigin.Begin);
            return _returndata;
        }

        /// <summary>
        /// Aggiunge l'ultimo operatore a cui sia stato effettuato un signon ad uno scontrino dove è invece stato rilevato un operatore corrotto
        /// </summary>
        private void AttribuisciOperatoreAlloScontrino()
        {
            // Memorizza l'operatore associato all'ultimo signon effettuato sul terminale
            LibUtilitySct.CODE_SCT operatoreCorrente = null;
            // Walks the receipts in stored order and keeps a copy of the first operator of the
            // most recent True_sale_sct receipt that has one. Every Transaction_sct receipt that
            // comes after it gets that same copy appended to its ElencoOperatori. Transactions
            // before the first such receipt get nothing, and receipts of other types are ignored.
            // ConsDC calls it only after all blocks have been read, so the order covers the whole
            // stream.
            for (int i = 0; i < _ElencoScontrini.Count; i++)
            {
                switch ((LibUtilitySct.Tipi_sct)_ElencoScontrini[i].HeaderScontrino.vcTranstag)
                {
                    case Tipi_sct.Transaction_sct:
                        {
                            if (operatoreCorrente != null)
                            {
                                // One CODE_SCT object is shared by all the transactions appended
                                // until the next True_sale_sct receipt replaces it.
                                _ElencoScontrini[i].ElencoOperatori.Add(operatoreCorrente);
                            }
                        }
                        break;
                    case Tipi_sct.True_sale_sct:
                        {
                            // Only True_sale_sct receipts receive operator records in
                            // Processa_SCT, under the operator_sct case, so this is where signons
                            // become visible to the pass.
                            if (_ElencoScontrini[i].ElencoOperatori.Count > 0)
                            {
                                // A new object is built field by field from the first operator,
                                // rather than keeping a reference to the list entry.
                                operatoreCorrente = new LibUtilitySct.CODE_SCT
                                {
                                    acCode = _ElencoScontrini[i].ElencoOperatori[0].acCode,
                                    acDesc = _ElencoScontrini[i].ElencoOperatori[0].acDesc,
                                    fcTipoAttivaz = _ElencoScontrini[i].ElencoOperatori[0].fcTipoAttivaz,
                                    fcValid = _ElencoScontrini[i].ElencoOperatori[0].fcValid,
                                    vcFiller = _ElencoScontrini[i].ElencoOperatori[0].vcFiller,
                                    vcL1 = _ElencoScontrini[i].ElencoOperatori[0].vcL1,
                                    vcL2 = _ElencoScontrini[i].ElencoOperatori[0].vcL2,
                                    vcRectag = _ElencoScontrini[i].ElencoOperatori[0].vcRectag,
                                    vdTotOffCommesso = _ElencoScontrini[i].ElencoOperatori[0].vdTotOffCommesso
                                };
                            }
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// Cerca i tag fiscali di spengimento erroneamente attribuiti ad uno scontrino anzichè all'altro
        /// </summary>
        private void FiltraSpengimentiAnomali()
        {
            // Starts at index 1 because every test compares a receipt with the one before it. When
            // a shutdown receipt that is not G2 directly follows a Transaction_sct receipt with
            // the same idProgressivoScontrino, the previous receipt's trailer
            // ProgressivoNelloScontrino is negative, and the shutdown contains payments, the
            // previous receipt's header is re-flagged 'A'. Re-flagged receipts then drop out of
            // ContaPezzi, TotaleVenduto, the mismatch and negative-price lists, and
            // CercaScontrino, since all of these require 'V'.
            for (int i = 1; i < _ElencoScontrini.Count; i++)
            {   // Trovato contatore di fine missione
                if (!_ElencoScontrini[i].HeaderScontrino.IsG2 // Presumentibilmente e' un tag G1
                    && _ElencoScontrini[i].HeaderScontrino.vcTranstag == Convert.ToByte(Tipi_sct.Shutdown_sct) // e' un tag di spengimento
                    && _ElencoScontrini[i-1].HeaderScontrino.vcTranstag == Convert.ToByte(Tipi_sct.Transaction_sct) // Il tag di spengimento si trova su uno scontrino
                    && _ElencoScontrini[i].idProgressivoScontrino == _ElencoScontrini[i-1].idProgressivoScontrino // in linea rispetto allo scontrino
                    && _ElencoScontrini[i-1].TrailerScontrino.ProgressivoNelloScontrino < 0 // non annullato
                    && _ElencoScontrini[i].ElencoPagamenti.Count != 0) // contiene dei pagamenti
                {
                    // Only the flag of the earlier receipt changes; the shutdown receipt and its
                    // payments remain in the list as they are.
                    _ElencoScontrini[i-1].HeaderScontrino.fcValid = Convert.ToByte('A');
                }
            }
        }

        /// <summary>
        /// Processa il file binario dei dati
        /// </summary>
        /// <param name="_strUltimoErrore"></param>
        /// <returns></returns>
        private RisultatiConsolidatore Processa_Scontrino(out String _strUltimoErrore)
        {
            // Reads and processes one framed block at m_vlPosDc, then advances m_vlPosDc past it.
            // STORE_ENDDC is returned once the position reaches the end of the stream, and that is
            // what ends the ConsDC loop. In the usual layout each block starts and ends with the
            // same Int32 length. A block is either a full receipt header plus records, or a
            // compacted header followed by a payload that has to go through ScompattaScontrino.
            // Whatever Processa_SCT returns becomes this method's result. Exceptions are turned
            // into STORE_READFILEERR with the message in _strUltimoErrore.
            Int32 Len = 0;
            Int32 Len1 = 0;
            RisultatiConsolidatore RisultatoOperazione = RisultatiConsolidatore.STORE_OK;

            // Number of header bytes skipped after the length field: 0 for a full header, 28 for a
            // compacted one.
            int s_4 = 0;
            // True when the stream turns out to be a single uncompressed receipt stream with no
            // length framing. In that case the whole file is treated as one block.
            bool IsG2 = false;
            _strUltimoErrore = String.Empty;

            SCONTRINOITEM item = new SCONTRINOITEM();
            List<byte> marshal_data = new List<byte>();
            List<byte> d = new List<byte>();
            // This format detection runs only while the stream still sits at offset 0, which is
            // the case on the first call after ConsDC has seeked there.
            if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK && fs.Position == 0)
            {
                try
                {
                    // The stream is first tried as a data-collection header. A tag of 23 means
                    // blocks start right after it, and m_vlPosDc takes the position reached by
                    // that read.
                    if (sr.ReadDcHeader().vcRectag == 23)
                    {
                        m_vlPosDc = fs.Position;
                    }
                    else
                    {
                        fs.Seek(0, SeekOrigin.Begin);
                        // A leading Int32 of -1 is a four-byte marker, and blocks start at offset
                        // 4. Any other value means the stream is tried as a bare receipt header
                        // instead.
                        if (sr.ReadInt32() != -1)
                        {
                            fs.Seek(0, SeekOrigin.Begin);
                            item.vHeader_sct = sr.ReadSctHeader();
                            if (item.vHeader_sct.vcRectag == Convert.ToByte(Item_Sct.header_sct))
                            {
                                // Copying the header tag into aucAll[1] makes the later check
                                // treat the data as uncompressed, so it is passed to Processa_SCT
                                // without ScompattaScontrino.
                                item.aucAll[1] = item.vHeader_sct.vcRectag;
                                IsG2 = true;
                                m_vlPosDc = 0;
                            }
                            else
                            {
                                RisultatoOperazione = RisultatiConsolidatore.STORE_READFILEERR;
                                _strUltimoErrore = "DATADC CORROTTO";
                            }
                        }
                        else
                        {
                            m_vlPosDc = 4;
                        }
                    }
                }
                catch (Exception exp)
                {
                    RisultatoOperazione = RisultatiConsolidatore.STORE_READFILEERR;
                    _strUltimoErrore = exp.Message.ToString();
                }
            }
            if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
            {
                Int64 FileSize;
                // Seeking to the end returns the stream length. This also moves the position,
                // which is why every following read seeks first.
                FileSize = fs.Seek(0, SeekOrigin.End);
                if (m_vlPosDc >= FileSize)
                {
                    // STORE_ENDDC is the normal end of the data. ConsDC stops looping on it and
                    // returns it as its result.
                    RisultatoOperazione = RisultatiConsolidatore.STORE_ENDDC;
                }
                else if (m_vlPosDc > FileSize)
                {
                    RisultatoOperazione = RisultatiConsolidatore.STORE_READFILEERR;
                }
                else
                {
                    try
                    {
                        if (!IsG2)
                        {
                            fs.Seek(m_vlPosDc, SeekOrigin.Begin);
                            // In the framed layout the first four bytes at m_vlPosDc hold the
                            // block length Len, counted from the start of that length field.
                            Len = sr.ReadInt32();

                            // The last four bytes of the block repeat the length. For example, a
                            // block at offset 4 with Len 200 has its copy at offset 200, and the
                            // next block begins at 204.
                            fs.Seek(m_vlPosDc + Len - 4, SeekOrigin.Begin);
                            Len1 = sr.ReadInt32();
                        }
                        else
                        {
                            fs.Seek(m_vlPosDc, SeekOrigin.Begin);
                            // For a G2 stream the block covers the whole file, so the integrity
                            // test passes and m_vlPosDc += Len below reaches the end. The next
                            // call then returns STORE_ENDDC.
                            Len = Convert.ToInt32(FileSize);
                            Len1 = Convert.ToInt32(FileSize);
                        }
                        // A block is rejected when the length is negative, extends past the end of
                        // the stream, or differs from its trailing copy. The position then jumps
                        // to the end so the ConsDC loop can finish, and the event is logged with
                        // POS and receipt 0.
                        if (Len < 0 || Len + m_vlPosDc > FileSize || Len != Len1)
                        {
                            m_vlPosDc = FileSize;
                            RisultatoOperazione = RisultatiConsolidatore.STORE_ERRINTEGRITY;
                            _strUltimoErrore = "Errore integrita' data collection. Nuova posizione, byte " + m_vlPosDc.ToString();
                            LogFile(_strUltimoErrore, (int)RisultatoOperazione, 0, 0);
                        }
                        if (!IsG2)
                        {
                            fs.Seek(m_vlPosDc + 4, SeekOrigin.Begin);
                            // The first record after the length field decides the format. A full
                            // header tag means plain records; anything else marks a compacted
                            // block.
                            item.vHeaderPK_sct = sr.ReaderSctHeader_cmp();
                            item.aucAll[1] = item.vHeaderPK_sct.vcRectag;

                            if (item.vHeaderPK_sct.vcRectag != Convert.ToByte(Item_Sct.header_sct))
                            {  //header compattato lascio il vuoto per allineare al dettaglio dell'header X intero
                                s_4 = 28;
                            }
                            fs.Seek(m_vlPosDc + 4 + s_4, SeekOrigin.Begin);
                            // Len - 8 removes the leading and trailing length fields. With Len
                            // 200, a full header block yields 192 bytes starting at offset
                            // m_vlPosDc + 4, and a compacted block yields 164 bytes starting at
                            // m_vlPosDc + 32.
                            marshal_data.AddRange(sr.ReadBytes(Len - 8 - s_4));
                        }
                        else
                        {
                            marshal_data.AddRange(sr.ReadBytes(Convert.ToInt32(FileSize)));
                        }
                        // aucAll[1] holds the header tag for plain blocks and G2 streams, so only
                        // compacted blocks are passed through ScompattaScontrino.
                        if (item.aucAll[1] == Convert.ToByte(Item_Sct.header_sct))
                        {
                            d.Clear();
                            d.AddRange(marshal_data.ToArray());
                        }
                        else
                        {
                            d.Clear();
                            // The length given to the decoder, Len - 8 - 28, equals the byte count
                            // read for a compacted block, so the decoder consumes the whole
                            // payload.
                            d.AddRange(ScompattaScontrino((Len - 8 - 28), marshal_data.ToArray()).ToArray());
                        }
                        // Blocks read from the stream always use Standard duplicate handling.
                        RisultatoOperazione = Processa_SCT(d.ToArray(), out _strUltimoErrore, Controllo_antiduplicazione.Standard);
                        d.Clear();
                        // The position advances by the block length whatever Processa_SCT
                        // returned, so ConsDC can continue with the next block after a recoverable
                        // error.
                        m_vlPosDc += Len;
                    }
                    catch (Exception exp)
                    {
                        RisultatoOperazione = RisultatiConsolidatore.STORE_READFILEERR;
                        _strUltimoErrore = exp.ToString();
                    }
                }
            }

            return RisultatoOperazione;
        }

        /// <summary>
        /// Processa il flusso binario dei dati
        /// </summary>
        /// <param name="m_acBuffOut"></param>
        /// <param name="_strUltimoErrore"></param>
        /// <param name="_Controllo_Doppioni"></param>
        /// <returns></returns>
        private RisultatiConsolidatore Processa_SCT(byte[] m_acBuffOut, out String _strUltimoErrore, Controllo_antiduplicazione _Controllo_Doppioni)
        {
            // Walks the records of one block's bytes and builds a ScontrinoWithFRW2 for each
            // receipt header. Each record starts with its length byte, followed by its tag byte
            // and a validity flag byte. A header opens a receipt, and most later records are
            // attached to the last receipt created until a trailer sets GiraScontrino. Linked
            // records reached through item pointers are patched in place in the buffer, so the
            // main loop later reads the patched versions. All receipts created are finalized and
            // appended to _ElencoScontrini at the end, even when processing stopped on an error.
            _strUltimoErrore = string.Empty;
            bool AzzeraCCDImpostato = false;
            RisultatiConsolidatore RisultatoOperazione = RisultatiConsolidatore.STORE_OK;
            dbResult RisultatoDb = dbResult.DB_RETURN_OK;
            Tipi_sct TipoGenerico = Tipi_sct.Transaction_sct;

            Int32 Lun;
            Int32 Pos = 0;
            short vcLen;
            short cType;

            // The reader and the writer share one MemoryStream over m_acBuffOut, so writes made
            // while following item pointers change the same bytes that the main loop reads later.
            MemoryStream mmstoredata = new MemoryStream(m_acBuffOut);
            ScontrinStreamBinaryRead SCTBinariRead = new ScontrinStreamBinaryRead(mmstoredata);
            ScontrinStreamBinaryWrite SCTBinariWrite = new ScontrinStreamBinaryWrite(mmstoredata);
            Byte[] vcBuf2 = new Byte[2];
            Byte TipoScontrino = 0;
            // Sign applied to cash-drawer amounts and quantities. Each header sets it to 1, or to
            // -1 for an 'N' flagged or training receipt.
            int MoltiplicatoreResi = 0;
            int TotVoceDiretti = 0;
            string strMatricolaCassa = string.Empty;
            Int32 MontantePercXArticoli = 0;
            Int32 QtyMontanteAmt = 0;
            Int32 QtyXDeposito = 0;
            Int32 QtyMontantePerc = 0;
            double MontantePercXOfferteRitardate = 0;
            double ValoreMontanteAmt = 0;
            double MontanteXDepositi = 0;
            double ValoreMontantePerc = 0;
            double MontanteXArticoliNonScontati = 0;
            double MontanteXArticoliDiretti = 0;
            double MontanteXArticoliReparti = 0;
            double MontantePercXArticoliReparti = 0;
            double MontanteXProdottiComprati = 0;
            Int32 MontantePercXProdottiComprati = 0;
            Int32 MontanteQtyXArticoli = 0;
            Int32 NumeroOrdine = 0;
            // Order number of stored records within the current receipt. Each header resets it to
            // 0, and every stored record increments it first, so the first record stored after a
            // header gets 1.
            short ProgressivoItem = 0;
            bool ScontrinoTraining = false;
            // Set only for the first rt_linked_doc_sct record of the block. The PLU case uses it
            // to shift the pointer chain of training receipts.
            bool PrimoDocCollegato = false;
            bool DocCollegatoLetto = false;
            SCONTRINOITEM itemCollegato = new SCONTRINOITEM();
            SCONTRINOITEM item = new SCONTRINOITEM();
            InfoCassetto infoTag = new InfoCassetto();
            List<ScontrinoWithFRW2> ElencoItemAggiunti = new List<ScontrinoWithFRW2>();
            Int32 Scontrino = 0;
            double TotVoceEleScontoNonPI = 0;
            double TotVoceEleScontoNonPIfisici = 0;
            double TotVoceEleSconto = 0;
            double TotVoceEleScontoPIfisici = 0;
            List<OFFERTA_SCT> ElencoOfferte = new List<OFFERTA_SCT>();
            // Cleared when the header's transaction tag is 10. The trailer case reads it.
            bool ArticoliNelloScontrino = true;

            // Set only for duplicates in Approfondito mode. While it is true, the guards in the
            // cases keep records out of the receipt.
            bool bTrovatoScontrino = false;
            DateTime _ControllaDate = DateTime.MinValue;
            // True outside a receipt. Headers clear it and trailers set it, so most cases ignore
            // records that appear between a trailer and the next header.
            bool GiraScontrino = true;

            if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
            {
                AzzeraCCDImpostato = false;
                Lun = m_acBuffOut.Length;
                Pos = 0;
                // Starting as a trailer keeps the first header of the block from logging a missing
                // trailer.
                Item_Sct TagPrecedente = Item_Sct.trailer_sct;
                // Offset of the current header in m_acBuffOut. Item pointers inside the receipt
                // are relative to it.
                int PosInizioScontrino = 0;
                while (Pos < Lun && RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                {
                    // The length byte is peeked and the stream rewound, so the following ReadBytes
                    // reads the whole record, length byte included.
                    mmstoredata.Seek(Pos, SeekOrigin.Begin);
                    vcLen = SCTBinariRead.ReadByte();
                    mmstoredata.Seek(Pos, SeekOrigin.Begin);
                    cType = vcLen;
                    // A record shorter than 3 bytes cannot hold length, tag and flag, so the
                    // stream is resynchronised at the next recognisable header. On success, Pos
                    // moves to that header and the length becomes 96.
                    if (cType < 3)
                    {
                        cType = Convert.ToInt16(CercaPrimoHeaderLegibile(ref Pos, Lun, ref mmstoredata, ref SCTBinariRead));
                        vcLen = cType;
                    }
                    // No header was found in the rest of the block, so processing of this block
                    // stops with STORE_ERRINTEGRITY.
                    if (cType < 3)
                    {
                        RisultatoOperazione = RisultatiConsolidatore.STORE_ERRINTEGRITY;
                        _strUltimoErrore = "Impossibile terminare il consolidamento dello scontrino poichè contiene degli elementi non leggibili";
                        Pos = Lun;
                        break;
                    }
                    item.aucAll.Initialize();
                    //Converte l'array di byte in una struttura dati
                    try
                    {
                        // LeggiItem decodes aucAll into the typed views used by the cases. A
                        // non-zero result raises an exception, which ends the loop with
                        // STORE_FSCTRFDERR.
                        item.aucAll = SCTBinariRead.ReadBytes(Convert.ToInt32(vcLen));
                        // Rewinding to Pos keeps the stream aligned with the record start. The
                        // loop seeks explicitly on each pass anyway.
                        mmstoredata.Seek(Pos, SeekOrigin.Begin);
                        if (item.LeggiItem() != 0) { throw new Exception(item.Errore); }
                    }
                    catch (Exception exp)
                    {
                        RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                        _strUltimoErrore = String.Concat(exp.Message.ToString(), "\r\n");
                        break;
                    }
                    //Incrementa il puntatore
                    Pos += vcLen;
                    //Setta le variabili locali
                    vcBuf2[0] = item.aucAll[2];
                    // A new InfoCassetto per record keeps the fields set for one cash-drawer tag
                    // from carrying over to the next.
                    infoTag = new InfoCassetto();
                    // The tag is saved before the switch so the header case of the next receipt
                    // can see what came just before it.
                    Item_Sct TranstagValues = ((Item_Sct)item.aucAll[1]);

                    //Carica il singolo record nella struttura dati
                    switch ((Item_Sct)item.aucAll[1])
                    {
                        #region CASO 100: Testa dello scontrino

                        // Starts a new receipt: the per-receipt totals, offers, counters and sign
                        // are reset, the header date is validated and, if needed, repaired, and a
                        // new ScontrinoWithFRW2 is appended that all following records attach to.
                        case Item_Sct.header_sct:
                            {
                                GiraScontrino = false;

                                // strMatricolaCassa still holds the previous receipt's value here,
                                // because it is reassigned only further down in this case.
                                if (TagPrecedente != Item_Sct.trailer_sct)
                                {
                                    //viene rilevata la mancanza del trailer di scontrino
                                    LogFile("Manca il trailer per lo scontrino " + Scontrino.ToString(), 0, Int32.Parse(strMatricolaCassa), Scontrino);
                                }
                                TotVoceEleScontoNonPI = 0;
                                TotVoceEleScontoNonPIfisici = 0;
                                TotVoceEleSconto = 0;
                                TotVoceEleScontoPIfisici = 0;
                                ElencoOfferte.Clear();
                                // Pos has already been advanced past the header, so subtracting
                                // vcLen gives the header's own offset, which is the base for item
                                // pointers.
                                PosInizioScontrino = Pos - vcLen;
                                bTrovatoScontrino = false;
                                Scontrino = item.vHeader_sct.vulProgScontrino;

                                TipoScontrino = item.aucAll[2];
                                MoltiplicatoreResi = 1;
                                // Example: in an 'N' flagged receipt, a PLU with amount 5 and
                                // quantity 2 gives a cash-drawer amount of -10.
                                if (vcBuf2[0] == Convert.ToByte('N') || item.vHeader_sct.vcTranstag == Convert.ToByte(Tipi_sct.Training_sct)) { MoltiplicatoreResi = -1; }
                                ScontrinoTraining = (item.vHeader_sct.vcTranstag == Convert.ToByte(Tipi_sct.Training_sct));
                                TipoGenerico = (Tipi_sct)item.vHeader_sct.vcTranstag;

                                ProgressivoItem = 0;
                                // The POS number comes from the header's warehouse field, cut at
                                // the first NUL. LogFile calls parse it as an integer.
                                strMatricolaCassa = ConvertiCharArrayToString(item.vHeader_sct.acWarehouseNum);
                                MontantePercXArticoli = 0;
                                QtyMontanteAmt = 0;
                                QtyXDeposito = 0;
                                QtyMontantePerc = 0;
                                MontantePercXOfferteRitardate = 0;
                                ValoreMontanteAmt = 0;
                                MontanteXDepositi = 0;
                                ValoreMontantePerc = 0;
                                MontanteXArticoliNonScontati = MontanteXArticoliDiretti = 0;
                                MontanteXProdottiComprati = MontantePercXArticoliReparti = MontanteXArticoliReparti = 0;
                                NumeroOrdine = 0;

                                RisultatoDb = ControllaVaiditaData(item.vHeader_sct.vcYear
                                    , item.vHeader_sct.vcMonth
                                    , item.vHeader_sct.vcDay
                                    , item.vHeader_sct.vcHour
                                    , item.vHeader_sct.vcMinute
                                    , item.vHeader_sct.vcSecond);
                                // When the header date fails, the date of the first valid tender,
                                // subtotal or trailer record is written back instead, as a year
                                // offset from 2000, a zero-based month and a day. The time is
                                // replaced only if it is out of range, and then with 00:00:00,
                                // because the found date carries no time. _ControllaDate also
                                // stays available to the later records of this block.
                                if (RisultatoDb == dbResult.DB_ERRORE_DATA_SCONTRINO)
                                {
                                    _ControllaDate = CercaPrimaDataValida(ref Pos, Lun, ref mmstoredata, ref SCTBinariRead);

                                    item.vHeader_sct.vcYear = (byte)(_ControllaDate.Year - 2000);
                                    item.vHeader_sct.vcMonth = (byte)(_ControllaDate.Month - 1);
                                    item.vHeader_sct.vcDay = (byte)_ControllaDate.Day;
                                    if (item.vHeader_sct.vcHour < 0 || item.vHeader_sct.vcHour > 23
                                        || item.vHeader_sct.vcMinute < 0 || item.vHeader_sct.vcMinute > 59
                                        || item.vHeader_sct.vcSecond < 0 || item.vHeader_sct.vcSecond > 59)
                                    {
                                        LogFile("E' stata riscontrata una corruzione del campo Ora scontrino: "
                                            + item.vHeader_sct.vcHour.ToString() + ":" + item.vHeader_sct.vcMinute.ToString()
                                                + ":" + item.vHeader_sct.vcSecond.ToString() + ".\r\nIl valore del campo e' stato modificato in: "
                                            + _ControllaDate.Hour.ToString() + ":" + _ControllaDate.Minute.ToString() + ":" + _ControllaDate.Second.ToString() + "."
                                            , (long)RisultatiConsolidatore.STORE_ERRORE_DATA_SCONTRINO
                                            , int.Parse(strMatricolaCassa), Scontrino);
                                        item.vHeader_sct.vcHour = (byte)_ControllaDate.Hour;
                                        item.vHeader_sct.vcMinute = (byte)_ControllaDate.Minute;
                                        item.vHeader_sct.vcSecond = (byte)_ControllaDate.Second;
                                    }
                                    RisultatoDb = dbResult.DB_RETURN_OK;
                                }
                                if (RisultatoDb == dbResult.DB_ERRORE_DATA_SCONTRINO)
                                {
                                    Pos = Lun;
                                    RisultatoOperazione = RisultatiConsolidatore.STORE_ERRORE_DATA_SCONTRINO;
                                    _strUltimoErrore = "errore nella data dello scontrino, lo scontrino non sarà consolidato.";
                                }
                                else
                                {
                                    if (RisultatoDb == dbResult.DB_SCONTRINO_DUPLICATO)
                                    {
                                        switch (_Controllo_Doppioni)
                                        {
                                            case Controllo_antiduplicazione.Standard:
                                                Pos = Lun;
                                                RisultatoOperazione = RisultatiConsolidatore.STORE_SCONTRINO_DUPLICATO;
                                                _strUltimoErrore = "scontrino presente nel database";
                                                break;
                                            case Controllo_antiduplicazione.Approfondito:
                                                bTrovatoScontrino = true;
                                                break;
                                        }
                                    }
                                    else
                                    {
                                        // Receipts with transaction tag 10 are marked as having no
                                        // articles. The trailer case reads that mark.
                                        if (item.vHeader_sct.vcTranstag == 10) { ArticoliNelloScontrino = false; }
                                        else { ArticoliNelloScontrino = true; }
                                        // Every attaching case below writes into
                                        // ElencoItemAggiunti[Count - 1], so this receipt receives
                                        // all records up to the next trailer.
                                        ElencoItemAggiunti.Add(new ScontrinoWithFRW2());
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].HeaderScontrino = item.vHeader_sct;
                                    }
                                }
                                break;
                            }
                        #endregion

                        #region CASO 59: Linked Doc

                        // Linked Doc                                                   
                        case Item_Sct.rt_linked_doc_sct:
                            {
                                // DocCollegatoLetto is never reset within the call, so only the
                                // first linked-doc record of the whole block sets
                                // PrimoDocCollegato.
                                if (!DocCollegatoLetto)
                                {
                                    DocCollegatoLetto = true;
                                    PrimoDocCollegato = true;
                                }
                                else
                                {
                                    PrimoDocCollegato = false;
                                }
                                // Stores the record only inside an open receipt that is not a
                                // flagged duplicate. A receipt has a single RTDatiLinkedDoc, so a
                                // second linked-doc record replaces the first.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].RTDatiLinkedDoc = new InfoRTLinkedDoc(item.vRtLinkedDoc_sct, ProgressivoItem);
                                }
                            }
                            break;
                        #endregion

                        #region CASO 102: Telemetria

                        // Telematic info
                        case Item_Sct.rt_telematic_info_sct:
                            {
                                // Same guard as the other single-value RT fields. A repeated
                                // telematic record overwrites the previous one.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].RTDatiTelematicInfo = new InfoRTTelematic(item.vRtTelematicInfo_sct, ProgressivoItem);
                                }
                            }
                            break;
                        #endregion

                        #region CASO 70: Contatori scontrino

                        // buffered data
                        case Item_Sct.rt_daily_counters_sct:
                            {
                                // Daily counters are kept as one object per receipt; the last
                                // record wins.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].RTDatiDailyCounters = new InfoRTDailyCounters(item.vRtDailyCounters_sct, ProgressivoItem);
                                }
                            }
                            break;
                        #endregion

                        #region CASO 71: Stato Stampante

                        // Stato Stampante
                        case Item_Sct.rt_file_status_sct:
                            {
                                // Printer file status is kept as one object per receipt; the last
                                // record wins.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].RTDatiFileStatus = new InfoRTFileStatus(item.vRtFileStatus_sct, ProgressivoItem);
                                }
                            }
                            break;
                        #endregion

                        #region CASO 72: Elenco aliquote interne

                        // vat status
                        case Item_Sct.rt_vat_status_sct:
                            {
                                // VAT status records accumulate in a list, so each one is kept
                                // with its own progressive.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoRTVatStatus.Add(new InfoRTVatStatus(item.vRtVatStatus_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 44: Fidelity Card

                        // Fidelity
                        case Item_Sct.fidelity_sct:
                            {
                                // One fidelity object per receipt; a later fidelity record
                                // replaces an earlier one.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].FidelityScontrino = new InfoFidelity(item.vFidelity_sct, ProgressivoItem);
                                }
                            }
                            break;
                        #endregion

                        #region CASO 47: Reboot

                        // Reboot
                        case Item_Sct.dati_boot_rev_sct:
                            {
                                // Reboot records accumulate in a list, in the order they appear.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoReboot.Add(new InfoReboot(item.vBoot_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 38 e 4: Resi

                        // Resi
                        case Item_Sct.returnnonfisc_sct:
                        // Both return tags add a Reso and then follow the chain of linked
                        // modifiers and empties starting at the PLU's item pointer. Valid
                        // modifiers add to the running totals and are patched with the return's
                        // progressive in vulPrevItemPointer. Empties are patched the same way. An
                        // invalid modifier, an unknown tag or a zero pointer ends the chain.
                        // Afterwards a cash-drawer tag records the signed amount and quantity.
                        case Item_Sct.return_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoResi.Add(new Reso(item.vPlu_sct, ProgressivoItem));
                                    //Verifica la presenza di oggetti collegati (modificatori o vuoti)                                        
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK && item.vPlu_sct.vulItemPointer != 0)
                                    {
                                        short ProgressivoPrecedente = ProgressivoItem;
                                        bool UscitoDalLoop = false;
                                        // Item pointers are offsets from the start of the current
                                        // receipt's header, so PosInizioScontrino is added to get
                                        // a position in the buffer.
                                        uint Posizione = Convert.ToUInt32(item.vPlu_sct.vulItemPointer + PosInizioScontrino);
                                        while (!UscitoDalLoop && RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                        {   // Si sposta nella posizione
                                            mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                            vcLen = SCTBinariRead.ReadByte();
                                            mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                            try
                                            {
                                                itemCollegato.aucAll = SCTBinariRead.ReadBytes(Convert.ToInt32(vcLen));
                                                itemCollegato.LeggiItem();
                                                switch ((Item_Sct)itemCollegato.aucAll[1])
                                                {
                                                    case Item_Sct.modifier_sct:
                                                        //Modificatore dell'articolo
                                                        if (itemCollegato.vModifier_sct.fcValid == Convert.ToByte('V')) //verificando di non caricare modificatori di tipo contenitori vuoti
                                                        {
                                                            MontanteXProdottiComprati += itemCollegato.vModifier_sct.vdResult;
                                                            if (item.vPlu_sct.fcScontabSub == Convert.ToByte('1'))
                                                            {//solo i modificatori coinvolti in spalmatura sconto
                                                                MontantePercXArticoliReparti += itemCollegato.vModifier_sct.vdResult;
                                                            }
                                                            // Storing the parent's progressive and writing the
                                                            // record back means the main loop later reads a
                                                            // modifier that knows which item it belongs to.
                                                            itemCollegato.vModifier_sct.vulPrevItemPointer = (uint)ProgressivoPrecedente;
                                                            mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                                            try
                                                            {
                                                                SCTBinariWrite.Write(itemCollegato.vModifier_sct);
                                                                if (itemCollegato.vModifier_sct.vulItemPointer == 0)
                                                                { UscitoDalLoop = true; }
                                                                else
                                                                { Posizione = Convert.ToUInt32(itemCollegato.vModifier_sct.vulItemPointer + PosInizioScontrino); }
                                                                break;
                                                            }
                                                            catch (Exception exp)
                                                            {
                                                                RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                                                                _strUltimoErrore = String.Concat("Errore gestione modificatore collegato ad Articolo: ", exp.Message.ToString(), "\r\n");
                                                                break;
                                                            }
                                                        }
                                                        else
                                                        {
                                                            // In a return's chain an invalid modifier stops the
                                                            // walk, even when it points further along.
                                                            UscitoDalLoop = true;
                                                        }
                                                        break;
                                                    case Item_Sct.vuoti_sct:
                                                        //Vuoto associato all'articolo
                                                        itemCollegato.vVuoti_sct.vulPrevItemPointer = (uint)ProgressivoPrecedente;
                                                        mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                                        try
                                                        {
                                                            // The patched empty is written back so that, when
                                                            // the main loop reaches it, a nonzero
                                                            // vulPrevItemPointer makes the vuoti case count it
                                                            // as a pickup.
                                                            SCTBinariWrite.Write(itemCollegato.vVuoti_sct);
                                                        }
                                                        catch (Exception exp)
                                                        {
                                                            RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                                                            _strUltimoErrore = String.Concat("Errore gestione vuoto collegato ad Articolo: ", exp.Message.ToString(), "\r\n");
                                                        }
                                                        if (itemCollegato.vVuoti_sct.vulItemPointer == 0)
                                                        { UscitoDalLoop = true; }
                                                        else
                                                        { Posizione = itemCollegato.vVuoti_sct.vulItemPointer; }
                                                        // The counter advances for each linked empty, so
                                                        // records stored later get progressives that leave
                                                        // room for it.
                                                        ProgressivoItem++;
                                                        break;
                                                    default:
                                                        UscitoDalLoop = true;
                                                        break;
                                                }
                                            }
                                            catch (Exception exp)
                                            {
                                                // A read or decode failure in the chain stops both
                                                // the chain loop and the main loop, since both test
                                                // RisultatoOperazione.
                                                RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                                                _strUltimoErrore = String.Concat("Errore lettura oggetto collegato a PLU ", exp.Message.ToString(), "\r\n");
                                            }
                                        }
                                    }
                                    NumeroOrdine = 0;
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        infoTag.QuantitaCassetto = item.vPlu_sct.vdQty * MoltiplicatoreResi;
                                        // The tag here is 38 or 4, both nonzero. Tag 38 gives 'F'
                                        // and tag 4 gives 'R'. Example: amount 3.5, quantity 2,
                                        // sign 1 gives a cash-drawer amount of 7.
                                        if (item.aucAll[1] != 0)
                                        {
                                            infoTag.TagCassetto[0] = (item.aucAll[1] == 38) ? 'F' : 'R';
                                            infoTag.AmmontareCassetto = (item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty) * MoltiplicatoreResi;
                                            infoTag.QuantitaCassetto = item.vPlu_sct.vdQty * MoltiplicatoreResi;
                                        }
                                        else
                                        {
                                            if (item.aucAll[2] == 'N' || item.aucAll[2] == 'A')
                                            {
                                                if (item.aucAll[1] == 0)
                                                {
                                                    infoTag.TagCassetto[0] = (item.aucAll[2] == 'N') ? 'N' : 'W';
                                                    infoTag.AmmontareCassetto = (item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty) * MoltiplicatoreResi;
                                                }
                                            }
                                        }
                                        // Each return adds one cash-drawer tag to the current
                                        // receipt once the chain walk has succeeded.
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 40: prenotazione premi

                        // Prize reservations accumulate per receipt, each with its own
                        // progressive.
                        case Item_Sct.preno_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoPrenotazioniPremi.Add(new InfoPrenotazione(item.vPreno_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 41: consegna premi

                        // Prize collections are read through the same vPreno_sct view as
                        // reservations and kept in ElencoPremiRitirati.
                        case Item_Sct.ritiro_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoPremiRitirati.Add(new InfoRitiro(item.vPreno_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 0: Articoli
                        // Tipo struttura DBM = DBM_PLU (PLU)
                        case Item_Sct.plu_sct:
                            {
                                // Adds the article, updates the running totals for valid articles,
                                // then follows the article's pointer chain of modifiers, strings
                                // and empties, patching them in place. A cash-drawer tag is added
                                // only for 'N' or 'A' flagged articles.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    if (item.aucAll[1] != Convert.ToByte(Item_Sct.returnnonfisc_sct)
                                        && item.aucAll[1] != Convert.ToByte(Item_Sct.return_sct))
                                    {
                                        // The article gets its progressive before any linked
                                        // record does, so a linked record's progressive is always
                                        // higher than its article's.
                                        ProgressivoItem++;
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoArticoli.Add(new Articolo(item.vPlu_sct, ProgressivoItem));
                                        if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                        {
                                            if (item.vPlu_sct.fcValid == Convert.ToByte('V'))
                                            {
                                                // Totals use amount times quantity. Example: amount
                                                // 1.20 and quantity 3 add 3.60 to both money totals
                                                // and 3 to MontanteQtyXArticoli, with the quantity
                                                // truncated to an integer.
                                                MontanteXProdottiComprati += item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty;
                                                MontanteXArticoliReparti += item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty;
                                                MontanteQtyXArticoli += (int)item.vPlu_sct.vdQty;
                                                // Articles marked '1' in fcScontabSub are also
                                                // counted in the totals used for spreading
                                                // discounts.
                                                if (item.vPlu_sct.fcScontabSub == Convert.ToByte('1'))
                                                {
                                                    MontantePercXArticoliReparti += item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty;
                                                    MontantePercXProdottiComprati += (int)item.vPlu_sct.vdQty;
                                                }
                                            }
                                        }
                                    }
                                    //Verifica la presenza di oggetti collegati (modificatori del plu)
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK && item.vPlu_sct.vulItemPointer != 0)
                                    {
                                        short ProgressivoPrecedente = ProgressivoItem;
                                        bool UscitoDalLoop = false;
                                        uint Posizione = Convert.ToUInt32(item.vPlu_sct.vulItemPointer + PosInizioScontrino);
                                        // In a training receipt whose block had its first
                                        // linked-doc record, the chain start is moved forward by
                                        // the marshalled size of RT_LINKED_DOC_SCT.
                                        if (ScontrinoTraining && PrimoDocCollegato)
                                            Posizione += Convert.ToUInt32(Marshal.SizeOf(typeof(RT_LINKED_DOC_SCT)));
                                        while (!UscitoDalLoop && RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                        {   // Si sposta nella posizione
                                            mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                            vcLen = SCTBinariRead.ReadByte();
                                            mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                            try
                                            {
                                                itemCollegato.aucAll = SCTBinariRead.ReadBytes(Convert.ToInt32(vcLen));
                                                itemCollegato.LeggiItem();
                                                switch ((Item_Sct)itemCollegato.aucAll[1])
                                                {
                                                    case Item_Sct.modifier_sct:
                                                        //Modificatore dell'articolo
                                                        if (itemCollegato.vModifier_sct.fcValid == Convert.ToByte('V')) //verificando di non caricare modificatori di tipo contenitori vuoti
                                                        {
                                                            MontanteXProdottiComprati += itemCollegato.vModifier_sct.vdResult;
                                                            if (item.vPlu_sct.fcScontabSub == Convert.ToByte('1'))
                                                            {//solo i modificatori coinvolti in spalmatura sconto
                                                                MontantePercXArticoliReparti += itemCollegato.vModifier_sct.vdResult;
                                                            }
                                                            // Same patching as in the return chain: the modifier
                                                            // records the article's progressive so the main loop
                                                            // can later compute its distance from the article.
                                                            itemCollegato.vModifier_sct.vulPrevItemPointer = (uint)ProgressivoPrecedente;
                                                            mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                                            try
                                                            {
                                                                SCTBinariWrite.Write(itemCollegato.vModifier_sct);
                                                                if (itemCollegato.vModifier_sct.vulItemPointer == 0)
                                                                { UscitoDalLoop = true; }
                                                                else
                                                                { Posizione = Convert.ToUInt32(itemCollegato.vModifier_sct.vulItemPointer + PosInizioScontrino); }
                                                                break;
                                                            }
                                                            catch (Exception exp)
                                                            {
                                                                RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                                                                _strUltimoErrore = String.Concat("Errore gestione modificatore collegato ad Articolo: ", exp.Message.ToString(), "\r\n");
                                                                break;
                                                            }
                                                        }
                                                        else
                                                        {
                                                            // Unlike in the return chain, an invalid modifier
                                                            // here does not stop the walk; its pointer is
                                                            // followed when nonzero.
                                                            if (itemCollegato.vModifier_sct.vulItemPointer == 0)
                                                            { UscitoDalLoop = true; }
                                                            else
                                                            { Posizione = Convert.ToUInt32(itemCollegato.vModifier_sct.vulItemPointer + PosInizioScontrino); }
                                                        }
                                                        break;
                                                    case Item_Sct.string_sct:
                                                        //Campo stringa associato all'articolo
                                                        ProgressivoItem++;
                                                        vcBuf2[0] = itemCollegato.aucAll[2];
                                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoStringEntry.Add(new InfoStringEntry(itemCollegato.vString_sct, ProgressivoItem));
                                                        //Verifica se ci sono ancora oggetti da leggere
                                                        if (itemCollegato.vString_sct.vulItemPointer == 0)
                                                        {
                                                            UscitoDalLoop = true;
                                                        }
                                                        else
                                                        {
                                                            // A string pointer past the end of the buffer ends
                                                            // the chain instead of being followed.
                                                            if (itemCollegato.vString_sct.vulItemPointer > Lun) { UscitoDalLoop = true; }
                                                            else Posizione = itemCollegato.vString_sct.vulItemPointer;
                                                        }
                                                        break;
                                                    case Item_Sct.vuoti_sct:
                                                        //Vuoto associato all'articolo
                                                        itemCollegato.vVuoti_sct.vulPrevItemPointer = (uint)ProgressivoPrecedente;
                                                        mmstoredata.Seek(Posizione, SeekOrigin.Begin);
                                                        try
                                                        {
                                                            SCTBinariWrite.Write(itemCollegato.vVuoti_sct);
                                                        }
                                                        catch (Exception exp)
                                                        {
                                                            RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                                                            _strUltimoErrore = String.Concat("Errore gestione vuoto collegato ad Articolo: ", exp.Message.ToString(), "\r\n");
                                                        }
                                                        if (itemCollegato.vVuoti_sct.vulItemPointer == 0)
                                                        { UscitoDalLoop = true; }
                                                        else
                                                        { Posizione = itemCollegato.vVuoti_sct.vulItemPointer; }
                                                        ProgressivoItem++;
                                                        try
                                                        {
                                                            // The empty is linked to the last article of the
                                                            // receipt. If the receipt has no article yet, the
                                                            // index is -1, and the resulting exception is
                                                            // swallowed, so no link is made.
                                                            Int32 IndiceArticolo = ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoArticoli.Count;
                                                            ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoArticoli[IndiceArticolo - 1].InfoVuotoCollegato = new InfoVuoti(itemCollegato.vVuoti_sct, ProgressivoItem);
                                                        }
                                                        catch
                                                        {
                                                        }
                                                        break;
                                                    default:
                                                        UscitoDalLoop = true;
                                                        break;
                                                }
                                            }
                                            catch (Exception exp)
                                            {
                                                RisultatoOperazione = RisultatiConsolidatore.STORE_FSCTRFDERR;
                                                _strUltimoErrore = String.Concat("Errore lettura oggetto collegato a PLU ", exp.Message.ToString(), "\r\n");
                                            }
                                        }
                                    }
                                    // PLU records carry tag 0, so only the else branch below
                                    // applies to them.
                                    NumeroOrdine = 0;
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        infoTag.QuantitaCassetto = item.vPlu_sct.vdQty * MoltiplicatoreResi;
                                        if (item.aucAll[1] != 0)
                                        {
                                            infoTag.TagCassetto[0] = (item.aucAll[1] == 38) ? 'F' : 'R';
                                            infoTag.AmmontareCassetto = (item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty) * MoltiplicatoreResi;
                                            infoTag.QuantitaCassetto = item.vPlu_sct.vdQty * MoltiplicatoreResi;
                                            ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                        }
                                        else
                                        {
                                            // Only 'N' and 'A' flagged articles produce a
                                            // cash-drawer tag: 'N' gives 'N' and 'A' gives 'W'.
                                            // Example: an 'A' article with amount 2, quantity 3
                                            // and sign 1 gives 'W' with amount 6. Valid articles
                                            // add no tag here.
                                            if (item.aucAll[2] == 'N' || item.aucAll[2] == 'A')
                                            {
                                                if (item.aucAll[1] == 0)
                                                {
                                                    infoTag.TagCassetto[0] = (item.aucAll[2] == 'N') ? 'N' : 'W';
                                                    infoTag.AmmontareCassetto = (item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty) * MoltiplicatoreResi;
                                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 1: Tender

                        // Records the payment, fixing an invalid date with the block's
                        // _ControllaDate. The first tender or subtotal of a receipt sets
                        // NumeroOrdine. A valid tender also adds a 'T' cash-drawer tag. Once a
                        // valid payment exists, CheckScontoAccettabile rejects later offers and
                        // evo-promos for the receipt.
                        case Item_Sct.tender_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    //Controlla la validità della della Data
                                    RisultatoDb = ControllaVaiditaData(item.vTender_sct.vcYear, item.vTender_sct.vcMonth
                                        , item.vTender_sct.vcDay, item.vTender_sct.vcHour, item.vTender_sct.vcMin
                                        , item.vTender_sct.vcSec);
                                    if (RisultatoDb == dbResult.DB_ERRORE_DATA_SCONTRINO)
                                    {
                                        // The repair reuses _ControllaDate from the last header
                                        // that needed a date search in this block, with its year
                                        // offset from 2000 and zero-based month.
                                        item.vTender_sct.vcYear = (byte)(_ControllaDate.Year - 2000);
                                        item.vTender_sct.vcMonth = (byte)(_ControllaDate.Month - 1);
                                        item.vTender_sct.vcDay = (byte)_ControllaDate.Day;
                                        item.vTender_sct.vcHour = (byte)_ControllaDate.Hour;
                                        item.vTender_sct.vcMin = (byte)_ControllaDate.Minute;
                                        item.vTender_sct.vcSec = (byte)_ControllaDate.Second;
                                        RisultatoDb = dbResult.DB_RETURN_OK;
                                    }
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoPagamenti.Add(new InfoPagamento(item.vTender_sct, ProgressivoItem));
                                    // Example: a time of 14:05:09 gives NumeroOrdine 140509.
                                    if (NumeroOrdine == 0) { NumeroOrdine = (item.vTender_sct.vcHour * 10000) + (item.vTender_sct.vcMin * 100) + item.vTender_sct.vcSec; }
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        if (item.vTender_sct.fcValid == Convert.ToByte('V'))
                                        {
                                            infoTag.DescrizioneCassetto = item.vTender_sct.acDesc;
                                            infoTag.CodiceTag = item.vTender_sct.acCode;
                                            infoTag.TagCassetto[0] = 'T';
                                            // Amount is amount times quantity times the sign.
                                            // Example: 10 times 2 in a normal receipt gives 20,
                                            // and in an 'N' receipt gives -20.
                                            infoTag.AmmontareCassetto = (item.vTender_sct.vdAmount * item.vTender_sct.vdQty) * MoltiplicatoreResi;
                                            infoTag.ConversioneCassetto = item.vTender_sct.vdConv;
                                            infoTag.QuantitaCassetto = item.vTender_sct.vdQty * MoltiplicatoreResi;
                                            // In receipts with header transaction tag 2, a
                                            // negative tender amount also makes the quantity
                                            // negative. Example: amount -5 with quantity 1 becomes
                                            // quantity -1.
                                            if (ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].HeaderScontrino.vcTranstag == 2 && infoTag.AmmontareCassetto < 0)
                                            {
                                                infoTag.QuantitaCassetto *= -1;
                                            }
                                            ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                        }
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 34: Subtotale

                        // Subtotals get the same date repair as tenders. If no tender came first,
                        // the first subtotal sets NumeroOrdine; no cash-drawer tag is produced.
                        case Item_Sct.subtotal_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {//Controlla la validità della della Data
                                    RisultatoDb = ControllaVaiditaData(item.vSubtotal_sct.vcYear, item.vSubtotal_sct.vcMonth
                                        , item.vSubtotal_sct.vcDay, item.vSubtotal_sct.vcHour, item.vSubtotal_sct.vcMin
                                        , item.vSubtotal_sct.vcSec);
                                    if (RisultatoDb == dbResult.DB_ERRORE_DATA_SCONTRINO)
                                    {
                                        item.vSubtotal_sct.vcYear = (byte)(_ControllaDate.Year - 2000);
                                        item.vSubtotal_sct.vcMonth = (byte)(_ControllaDate.Month - 1);
                                        item.vSubtotal_sct.vcDay = (byte)_ControllaDate.Day;
                                        item.vSubtotal_sct.vcHour = (byte)_ControllaDate.Hour;
                                        item.vSubtotal_sct.vcMin = (byte)_ControllaDate.Minute;
                                        item.vSubtotal_sct.vcSec = (byte)_ControllaDate.Second;
                                        RisultatoDb = dbResult.DB_RETURN_OK;
                                    }
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoSubtotali.Add(new InfoSubTotale(item.vSubtotal_sct, ProgressivoItem));
                                    if (NumeroOrdine == 0) { NumeroOrdine = (item.vSubtotal_sct.vcHour * 10000) + (item.vSubtotal_sct.vcMin * 100) + item.vSubtotal_sct.vcSec; }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 2: Modificatori

                        // Handles a standalone modifier record. Codes MONTANTE_AMT and
                        // MONTANTE_PERC feed their own counters. Valid modifiers of type 1, 3, 11
                        // or 13 go into one of four totals, chosen by fcSelet and fcScontab. Valid
                        // modifiers of other types get vulItemPointer set to their progressive
                        // distance from the parent article. Every modifier, valid or not, is added
                        // to ElencoModificatoreManuale.
                        case Item_Sct.modifier_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        if (ConvertiCharArrayToString(item.vModifier_sct.acCode) == "MONTANTE_AMT")
                                        {
                                            QtyMontanteAmt += (int)item.vModifier_sct.vdQty;
                                            ValoreMontanteAmt += item.vModifier_sct.vdResult;
                                        }
                                        if (ConvertiCharArrayToString(item.vModifier_sct.acCode) == "MONTANTE_PERC")
                                        {
                                            QtyMontantePerc += (int)item.vModifier_sct.vdQty;
                                            ValoreMontantePerc += item.vModifier_sct.vdResult;
                                        }
                                        if (item.vModifier_sct.fcValid == Convert.ToByte('V'))
                                        { // verificando di non caricare modificatori di tipo contenitori vuoti
                                            switch (item.vModifier_sct.vsType)
                                            {
                                                case 1:
                                                case 3:
                                                case 11:
                                                case 13:
                                                    // fcSelet '1' routes the value into the two totals
                                                    // with the suffix fisici, and fcScontab then picks
                                                    // between them. Otherwise fcScontab alone picks
                                                    // between the two totals without that suffix. Values
                                                    // are rounded to 9 decimals before they are added.
                                                    if (item.vModifier_sct.fcSelet == Convert.ToByte('1'))
                                                    {

                                                        if (item.vModifier_sct.fcScontab == Convert.ToByte('1'))
                                                        {
                                                            TotVoceEleScontoPIfisici += Math.Round(item.vModifier_sct.vdResult, 9);
                                                        }
                                                        else
                                                        {
                                                            TotVoceEleScontoNonPIfisici += Math.Round(item.vModifier_sct.vdResult, 9);
                                                        }
                                                    }
                                                    else if (item.vModifier_sct.fcScontab == Convert.ToByte('1'))
                                                    {
                                                        TotVoceEleSconto += Math.Round(item.vModifier_sct.vdResult, 9);
                                                    }
                                                    else
                                                    {
                                                        TotVoceEleScontoNonPI += Math.Round(item.vModifier_sct.vdResult, 9);
                                                    }
                                                    break;
                                                default:
                                                    // vulPrevItemPointer was written by the article's
                                                    // chain walk. Example: an article with progressive 3
                                                    // and a modifier reached at progressive 5 give 2.
                                                    // The value is stored in InfoModificatoreManuale
                                                    // below.
                                                    item.vModifier_sct.vulItemPointer = (uint)ProgressivoItem - item.vModifier_sct.vulPrevItemPointer;
                                                    break;
                                            }
                                        }
                                    }
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK && item.vModifier_sct.fcValid == Convert.ToByte('V'))
                                    {
                                        infoTag.DescrizioneCassetto = item.vModifier_sct.acDesc;
                                        infoTag.CodiceTag = item.vModifier_sct.acCode;
                                        infoTag.TagCassetto[0] = 'M';
                                        // Modifier tags always carry quantity 1. The signed
                                        // vdResult is the amount.
                                        infoTag.AmmontareCassetto = item.vModifier_sct.vdResult * MoltiplicatoreResi;
                                        infoTag.QuantitaCassetto = 1;
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                    }
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoModificatori.Add(new InfoModificatoreManuale(item.vModifier_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 14 - Tessere cliente

                        // Both customer-card tags are read through vCustomer_sct and stored in
                        // ElencoTessere.
                        case Item_Sct.customer_sct:
                        case Item_Sct.customercont_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoTessere.Add(new InfoTesseraCliente(item.vCustomer_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 5: Offerte

                        // Offers are handled only while the receipt has no valid payment, and only
                        // when both the offer code and its effect code are nonzero. An effect 1
                        // offer whose code appears in the exclusion configuration is rewritten
                        // into synthetic evo-promo records. All other offers update the running
                        // totals, are stored as traditional offers, and produce a cash-drawer tag
                        // chosen by effect code.
                        case Item_Sct.offerta_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    if (CheckScontoAccettabile(ElencoItemAggiunti[ElencoItemAggiunti.Count - 1]))
                                    {
                                        ProgressivoItem++;
                                        if (item.vOfferta_sct.vsCodice != 0 && item.vOfferta_sct.vsCodiceEffetto != 0)
                                        {
                                            bool contieneCodicePromo = false;
                                            List<string> elencoRepartiCoinvolti = new List<string>();
                                            if (item.vOfferta_sct.vsCodiceEffetto == 1)
                                            {
                                                // The first configuration entry with a matching code
                                                // wins. Its excluded departments decide which
                                                // articles the synthetic promo lists.
                                                foreach (GestioneEsclusioniMiveZa cfgEsclusioneDOS in _cfgEsclusioniDOS)
                                                {
                                                    if (cfgEsclusioneDOS.CodiceOffertaMiveZa == item.vOfferta_sct.vsCodice)
                                                    {
                                                        contieneCodicePromo = true;
                                                        elencoRepartiCoinvolti.AddRange(cfgEsclusioneDOS.ElencoRepartiEsclusi.ToArray());
                                                        break;
                                                    }
                                                }
                                            }
                                            if (contieneCodicePromo)
                                            {
                                                // The synthetic record is typed 14 and carries the
                                                // offer's value with its sign flipped. The
                                                // cash-drawer amount -Valore times the sign
                                                // therefore equals the offer's vdAmount times the
                                                // sign.
                                                item.vEvoPromo_sct.acCodice = item.vOfferta_sct.vsCodice.ToString().ToCharArray();
                                                item.vEvoPromo_sct.vcRectag = Convert.ToByte(Item_Sct.evopromo_sct);
                                                item.vEvoPromo_sct.fcValid = item.vOfferta_sct.fcValid;
                                                item.vEvoPromo_sct.indexPacchetto = 1;
                                                item.vEvoPromo_sct.UltimoPacchetto = 1;
                                                item.vEvoPromo_sct.Tipo = 14;
                                                item.vEvoPromo_sct.Priorita = 0;
                                                item.vEvoPromo_sct.Effetto = item.vOfferta_sct.adValoreEffetto[0];
                                                item.vEvoPromo_sct.Valore = -1 * item.vOfferta_sct.vdAmount;
                                                item.vEvoPromo_sct.ValoreNettoSpesa = 0.0;

                                                List<string> elencoDescrizioniSplittate = new List<string>();
                                                // The data string is built from "T_" plus the
                                                // description, one "a_" entry per matching article,
                                                // and a closing "EPS".
                                                elencoDescrizioniSplittate.Add(String.Concat("T_", ConvertiCharArrayToString(item.vOfferta_sct.acDesc)));

                                                //Inserisco Sconto su articoli - Articoli solo di reparti coinvolti nella promo in trattazione
                                                foreach (Articolo item1 in ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoArticoli)
                                                {
                                                    // An article is listed once for each time its
                                                    // department occurs in the configured list.
                                                    foreach (string reparto in elencoRepartiCoinvolti)
                                                    {
                                                        if (item1.Reparto == reparto)
                                                        {
                                                            elencoDescrizioniSplittate.Add(String.Concat("a_", item1.CodicePlu));
                                                        }
                                                    }
                                                }
                                                elencoDescrizioniSplittate.Add("EPS");

                                                // Segments are joined with "!" and cut into 199-char
                                                // buffers once the running length exceeds 199.
                                                // Example: segments of 150 and 60 characters flush
                                                // the first one alone before the second is appended.
                                                StringBuilder stringaAppoggio = new StringBuilder(String.Empty, 199);
                                                // Counts each segment plus its '!' separator.
                                                int accumulatore = 0;
                                                foreach (string item1 in elencoDescrizioniSplittate)
                                                {
                                                    accumulatore += item1.Length + 1;
                                                    if (accumulatore > 199)
                                                    {
                                                        // The chunk is padded to exactly 199 characters. The
                                                        // segment that overflowed starts the next chunk,
                                                        // which is why the counter restarts at its length
                                                        // plus one.
                                                        item.vEvoPromo_sct.BufferDati = stringaAppoggio.ToString().PadRight(199, ' ').ToCharArray();
                                                        stringaAppoggio.Remove(0, stringaAppoggio.Length);
                                                        accumulatore = item1.Length + 1;
                                                        if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                        {
                                                            // Synthetic promos are stored only in transaction,
                                                            // after-sale and training receipts. The cash-drawer
                                                            // tag below is added for every receipt type.
                                                            switch (TipoGenerico)
                                                            {
                                                                case Tipi_sct.Transaction_sct:
                                                                case Tipi_sct.AFTER_Sale_sct:
                                                                case Tipi_sct.Training_sct:
                                                                    {
                                                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoEvoPromo.Add(new InfoEvoPromo(item.vEvoPromo_sct, ProgressivoItem));
                                                                    }
                                                                    break;
                                                            }
                                                        }
                                                        infoTag.DescrizioneCassetto = EvoPromoAccorpate.GetDescrizionePromo(ConvertiCharArrayToString(item.vEvoPromo_sct.BufferDati)).ToCharArray();
                                                        infoTag.CodiceTag = item.vEvoPromo_sct.Tipo.ToString().ToCharArray();
                                                        infoTag.TagCassetto[0] = 'G';
                                                        infoTag.AmmontareCassetto = (-1 * item.vEvoPromo_sct.Valore) * MoltiplicatoreResi;
                                                        infoTag.QuantitaCassetto = MoltiplicatoreResi;
                                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                                    }
                                                    stringaAppoggio.Append(item1 + "!");
                                                }

                                                // Emits the last, partly filled chunk. It always
                                                // exists because "EPS" is appended after the loop
                                                // body runs for it.
                                                if (stringaAppoggio.Length > 0)
                                                {
                                                    item.vEvoPromo_sct.BufferDati = stringaAppoggio.ToString().PadRight(199, ' ').ToCharArray();
                                                    stringaAppoggio.Remove(0, stringaAppoggio.Length);
                                                    accumulatore = 0;
                                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                    {
                                                        switch (TipoGenerico)
                                                        {
                                                            case Tipi_sct.Transaction_sct:
                                                            case Tipi_sct.AFTER_Sale_sct:
                                                            case Tipi_sct.Training_sct:
                                                                {
                                                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoEvoPromo.Add(new InfoEvoPromo(item.vEvoPromo_sct, ProgressivoItem));
                                                                }
                                                                break;
                                                        }
                                                    }
                                                    infoTag.DescrizioneCassetto = EvoPromoAccorpate.GetDescrizionePromo(ConvertiCharArrayToString(item.vEvoPromo_sct.BufferDati)).ToCharArray();
                                                    infoTag.CodiceTag = item.vEvoPromo_sct.Tipo.ToString().ToCharArray();
                                                    infoTag.TagCassetto[0] = 'G';
                                                    infoTag.AmmontareCassetto = (-1 * item.vEvoPromo_sct.Valore) * MoltiplicatoreResi;
                                                    infoTag.QuantitaCassetto = MoltiplicatoreResi;
                                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                                }
                                            }
                                            else
                                            {
                                                //alcune offerte sono tradizionali e altre sono dei regali
                                                //Qui caso ritiro premi PLU - NB esiste anche una promozione che ricade in questo caso
                                                if (item.vOfferta_sct.vsCodiceEffetto == 6)
                                                {
                                                    //Inseriamo l'articolo gratuito nella struttura dell offerta
                                                    PLU_SCT articoloRegalo = new PLU_SCT();
                                                    // For effect 6, a free article with department
                                                    // "0000" and quantity vsNumeroScatti is added. It
                                                    // takes the current progressive and the counter
                                                    // moves on afterwards, so the offer record stored
                                                    // next gets the following number.
                                                    articoloRegalo.fcValid = Convert.ToByte('V');
                                                    articoloRegalo.acCode = item.vOfferta_sct.acCodPluBollCoup;
                                                    articoloRegalo.vdQty = Convert.ToDouble(item.vOfferta_sct.vsNumeroScatti);
                                                    articoloRegalo.acDesc = "OFF. REGALO PLU".ToCharArray();
                                                    articoloRegalo.acReparto = "0000".ToCharArray();
                                                    articoloRegalo.acDescrizioneReparto = String.Empty.ToCharArray();

                                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoArticoli.Add(new Articolo(articoloRegalo, ProgressivoItem));
                                                    ProgressivoItem++;
                                                }
                                                if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                {
                                                    switch (TipoGenerico)
                                                    {
                                                        case Tipi_sct.Transaction_sct:
                                                        case Tipi_sct.AFTER_Sale_sct:
                                                        case Tipi_sct.Training_sct:
                                                            {
                                                                // Traditional offers are recorded only in
                                                                // transaction, after-sale and training receipts.
                                                                ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoOfferte.Add(new InfoOffertaTradizionale(item.vOfferta_sct, ProgressivoItem));
                                                            } break;
                                                    }
                                                }


                                                // Delayed offers (vcScattoRitardato at least 1) add
                                                // their trigger count and their amount with the sign
                                                // flipped to one of two pairs of totals, depending
                                                // on the effect code. Other effect codes add
                                                // nothing.
                                                if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK && item.vOfferta_sct.vcScattoRitardato >= 1)
                                                {
                                                    switch (item.vOfferta_sct.vsCodiceEffetto)
                                                    {
                                                        case 1:
                                                        case 2:
                                                        case 5:
                                                        case 11:
                                                        case 21:
                                                        case 31:
                                                            {
                                                                MontantePercXArticoli += item.vOfferta_sct.vsNumeroScatti;
                                                                MontantePercXOfferteRitardate += item.vOfferta_sct.vdAmount * -1;
                                                            }
                                                            break;
                                                        case 3:
                                                        case 4:
                                                        case 10:
                                                        case 20:
                                                            {
                                                                QtyXDeposito += item.vOfferta_sct.vsNumeroScatti;
                                                                MontanteXDepositi += item.vOfferta_sct.vdAmount * -1;
                                                            }
                                                            break;
                                                    }
                                                }

                                                if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                {
                                                    // Effect 1000 and 13 amounts are negated and
                                                    // truncated to an integer. Example: -2.75 adds 2 to
                                                    // TotVoceDiretti.
                                                    if (item.vOfferta_sct.vsCodiceEffetto == 1000 || item.vOfferta_sct.vsCodiceEffetto == 13)
                                                    {
                                                        TotVoceDiretti += (int)(item.vOfferta_sct.vdAmount * -1);
                                                    }
                                                }


                                                // Immediate offers add their negated amount to
                                                // MontanteXArticoliNonScontati. Bit 0 of vcFlagCause
                                                // also adds it to MontanteXArticoliDiretti.
                                                if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK && item.vOfferta_sct.vcScattoRitardato < 1)
                                                {
                                                    switch (item.vOfferta_sct.vsCodiceEffetto)
                                                    {
                                                        case 1:
                                                        case 2:
                                                        case 3:
                                                        case 4:
                                                        case 5:
                                                        case 10:
                                                        case 11:
                                                        case 12:
                                                        case 20:
                                                        case 21:
                                                        case 31:
                                                            {
                                                                MontanteXArticoliNonScontati += item.vOfferta_sct.vdAmount * -1;
                                                                if ((item.vOfferta_sct.vcFlagCause & 0x01) == 1)
                                                                {
                                                                    MontanteXArticoliDiretti += item.vOfferta_sct.vdAmount * -1;
                                                                }
                                                            }
                                                            break;
                                                    }
                                                }
                                                if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                {
                                                    if (item.vOfferta_sct.vsCodiceEffetto == 1 || item.vOfferta_sct.vsCodiceEffetto == 3)
                                                    {
                                                        // Only effect 1 and 3 offers are kept in the
                                                        // per-receipt list. Each header clears that list.
                                                        ElencoOfferte.Add(item.vOfferta_sct);
                                                    }
                                                }
                                                if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                {
                                                    infoTag.QuantitaCassetto = 1;
                                                    // Effects up to 5, or from 10 upward except 1000,
                                                    // become 'G' tags. In receipts with sign -1 the
                                                    // amount stays unset and the quantity stays 1,
                                                    // because the assignments are skipped.
                                                    if ((item.vOfferta_sct.vsCodiceEffetto <= 5 || item.vOfferta_sct.vsCodiceEffetto >= 10)
                                                        && item.vOfferta_sct.vsCodiceEffetto != 1000) //punti ricaricati
                                                    {
                                                        infoTag.DescrizioneCassetto = item.vOfferta_sct.acDesc;
                                                        infoTag.CodiceTag = item.vOfferta_sct.vsCodiceEffetto.ToString().ToCharArray();
                                                        infoTag.TagCassetto[0] = 'G';
                                                        if (MoltiplicatoreResi != -1)//escludo i resi
                                                        {
                                                            infoTag.AmmontareCassetto = item.vOfferta_sct.vdAmount * MoltiplicatoreResi;
                                                            infoTag.QuantitaCassetto = item.vOfferta_sct.vsNumeroScatti * MoltiplicatoreResi;
                                                        }
                                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                                    }
                                                    else if (item.vOfferta_sct.vsCodiceEffetto == 22
                                                        || item.vOfferta_sct.vsCodiceEffetto == 6)
                                                    {
                                                        infoTag.TagCassetto[0] = 'J';
                                                        infoTag.CodiceTag = item.vOfferta_sct.acCodPluBollCoup;
                                                        // Effect 6 gives a 'J' tag whose quantity is the
                                                        // trigger count times the whole part of the first
                                                        // effect value. Example: 2 triggers with an effect
                                                        // value of 3.0 give 6 in a normal receipt.
                                                        infoTag.QuantitaCassetto = item.vOfferta_sct.vsNumeroScatti * (long)item.vOfferta_sct.adValoreEffetto[0] * MoltiplicatoreResi;
                                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                                    }
                                                    else if (item.vOfferta_sct.vsCodiceEffetto == 7
                                                        || item.vOfferta_sct.vsCodiceEffetto == 8
                                                        || item.vOfferta_sct.vsCodiceEffetto == 1000)
                                                    {
                                                        // Effects 7, 8 and 1000 give a quantity-only tag:
                                                        // 'C' for effect 8 and 'B' otherwise. Effect 9
                                                        // matches none of these branches and adds no
                                                        // cash-drawer tag.
                                                        infoTag.QuantitaCassetto = item.vOfferta_sct.vsNumeroScatti * MoltiplicatoreResi;
                                                        infoTag.CodiceTag = item.vOfferta_sct.acCodPluBollCoup;
                                                        if (item.vOfferta_sct.vsCodiceEffetto == 8)
                                                            infoTag.TagCassetto[0] = 'C';
                                                        else
                                                            infoTag.TagCassetto[0] = 'B';
                                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 21: Vuoti

                        // Empties are stored for every flag. Non-valid ones get quantity 1 and
                        // preset 0 first, so their stored values and their cash-drawer amount are
                        // zero money.
                        case Item_Sct.vuoti_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {//Accesso alla struttura DBM_VUOTO per le occorrenze di tipo 1 (DBM_PLU)
                                    ProgressivoItem++;
                                    if (item.vVuoti_sct.fcValid == Convert.ToByte('V'))
                                    {
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoVuoti.Add(new InfoVuoti(item.vVuoti_sct, ProgressivoItem));
                                    }
                                    else
                                    {
                                        item.vVuoti_sct.vdQty = 1;
                                        item.vVuoti_sct.vdPreset = 0;
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoVuoti.Add(new InfoVuoti(item.vVuoti_sct, ProgressivoItem));
                                    }
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        infoTag.TagCassetto[0] = 'D';
                                        infoTag.DescrizioneCassetto = item.vVuoti_sct.acDesc;
                                        infoTag.CodiceTag = item.vVuoti_sct.acCode;
                                        //Sposta la qty sul campo X del Cassetto
                                        infoTag.QuantitaCassetto = item.vVuoti_sct.vdQty * MoltiplicatoreResi;
                                        // An empty linked to an article counts as a pickup with
                                        // amount preset × qty. A standalone one counts as a
                                        // deposit with the same amount.
                                        if (item.vVuoti_sct.vulPrevItemPointer != 0)
                                        {
                                            // Example: a linked empty with preset 0.10, quantity 3
                                            // and sign 1 gives pickup count 3 and amount 0.30. A
                                            // standalone one with the same values gives deposit
                                            // count 3 instead.
                                            infoTag.NumPrelievoCassetto = (int)(item.vVuoti_sct.vdQty * MoltiplicatoreResi);
                                            infoTag.AmmontareCassetto = (item.vVuoti_sct.vdPreset * item.vVuoti_sct.vdQty) * MoltiplicatoreResi;
                                        }
                                        else
                                        {
                                            infoTag.NumVersamentoCassetto = (int)(item.vVuoti_sct.vdQty * MoltiplicatoreResi);
                                            infoTag.AmmontareCassetto = (item.vVuoti_sct.vdPreset * item.vVuoti_sct.vdQty) * MoltiplicatoreResi;
                                        }
                                        //Azzera il montante se lo stato scontrino è annullato
                                        if (item.vVuoti_sct.fcValid != Convert.ToByte('V'))
                                        {
                                            // For non-valid empties the deposit count is zeroed. A
                                            // pickup count on a linked one stays at its quantity
                                            // times the sign, which is 1 times the sign after the
                                            // reset above.
                                            infoTag.AmmontareCassetto = 0;
                                            infoTag.NumVersamentoCassetto = 0;
                                        }
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 22: Coupons (DBM_COUPON)

                        // Each coupon adds a 'C' tag with quantity 1, the preset value times the
                        // sign as amount, and a deposit count of 1 times the sign.
                        case Item_Sct.coupon_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoCoupons.Add(new InfoCoupon(item.vCoupon_sct, ProgressivoItem));

                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        infoTag.TagCassetto[0] = 'C';
                                        infoTag.QuantitaCassetto = 1;
                                        infoTag.DescrizioneCassetto = item.vCoupon_sct.acDesc;
                                        infoTag.CodiceTag = item.vCoupon_sct.acCode;
                                        infoTag.AmmontareCassetto = item.vCoupon_sct.vdPreset * MoltiplicatoreResi;
                                        infoTag.NumVersamentoCassetto = 1 * MoltiplicatoreResi;
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region CASO 24: Aliquote

                        case Item_Sct.aliquota_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    // These VAT lines are what ProcessaAliquoteMovimentate sums by
                                    // rate.
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoAliquote.Add(new InfoAliquoIva(item.vAliquota_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 8: SignON - Carica solo i signon e signoff detti operazionali

                        // Operators are stored only for True_sale_sct receipts.
                        // AttribuisciOperatoreAlloScontrino later takes the first of them and
                        // spreads it to the following transactions.
                        case Item_Sct.operator_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    if (TipoGenerico == Tipi_sct.True_sale_sct && RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoOperatori.Add(item.vCode_sct);
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoSignOn.Add(new InfoSignON(item.vCode_sct, ProgressivoItem));
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region Caso 9: Prestiti Diritti

                        // Rights loans are read through the operator view vCode_sct.
                        case Item_Sct.rightslend_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoPrestitiDiritti.Add(new InfoPrestitoDiritti(item.vCode_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region Caso 10: Ritiri Diritti

                        // Rights withdrawals are read through vCode_sct as well and go into their
                        // own list.
                        case Item_Sct.rightsretir_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoRitiroDiritti.Add(new InfoRiriroDiritti(item.vCode_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region Caso 48 BAP

                        // BAP data records of tag 48 are stored with their progressive.
                        case Item_Sct.dati_bap_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoBAPDATA1.Add(new InfoBAPDATA1(item.vBapData1_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region Caso 50 BAP

                        // BAP data records of tag 50 use a separate list and view from tag 48.
                        case Item_Sct.dati_bap2_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoBAPDATA2.Add(new InfoBAPDATA2(item.vBapData2_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region Caso 51 AUTOCERT

                        // Self-certification records accumulate per receipt.
                        case Item_Sct.autocertificazione_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoAutocertificazione.Add(new InfoAUTOCERTIFICAZIONE(item.vAutocertificazione_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region Caso 28/29: Prelievi e Versamenti Bvd

                        // Only 'V' flagged records count. A loan becomes an 'L' tag in
                        // ElencoVersamenti and a pickup a 'P' tag in ElencoPrelievi. The amount is
                        // amount times quantity with no sign applied.
                        case Item_Sct.tenderpickup_sct:
                        case Item_Sct.tenderloan_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    if (item.aucAll[2] == Convert.ToByte('V'))
                                    {
                                        ProgressivoItem++;
                                        if (item.aucAll[1] == Convert.ToByte(Item_Sct.tenderloan_sct))
                                        {
                                            infoTag.TagCassetto[0] = 'L';
                                            ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoVersamenti.Add(new InfoPrelievoVersamento(item.vTenderPickupLoan_sct, ProgressivoItem));
                                        }
                                        else
                                        {
                                            infoTag.TagCassetto[0] = 'P';
                                            ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoPrelievi.Add(new InfoPrelievoVersamento(item.vTenderPickupLoan_sct, ProgressivoItem));
                                        }
                                        infoTag.QuantitaCassetto = 1;
                                        infoTag.DescrModifCassetto = item.vTenderPickupLoan_sct.acDescModif;
                                        infoTag.CodModifCassetto = item.vTenderPickupLoan_sct.acCodeModif;
                                        infoTag.AmmontareCassetto = item.vTenderPickupLoan_sct.vdAmount * item.vTenderPickupLoan_sct.vdQty;
                                        infoTag.CodiceTag = item.vTenderPickupLoan_sct.acCode;
                                        infoTag.DescrizioneCassetto = item.vTenderPickupLoan_sct.acDesc;
                                        infoTag.ConversioneCassetto = item.vTenderPickupLoan_sct.vdConv;
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region Caso 30/31/32/33: Coupons e bollini

                        // This guard has no GiraScontrino test, so these records also attach to
                        // the last receipt when they come after its trailer. Coupon records set a
                        // deposit count and bollini records a pickup count, both the quantity
                        // truncated to an integer.
                        case Item_Sct.couponpickup_sct:
                        case Item_Sct.couponloan_sct:
                        case Item_Sct.bollinipickup_sct:
                        case Item_Sct.bolliniloan_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0)
                                {
                                    ProgressivoItem++;
                                    if (item.aucAll[1] == Convert.ToByte(Item_Sct.couponloan_sct) || item.aucAll[1] == Convert.ToByte(Item_Sct.couponpickup_sct))
                                    {
                                        infoTag.TagCassetto[0] = 'C';
                                        infoTag.NumVersamentoCassetto = (int)item.vBolcoupPickupLoan_sct.vdQty;
                                    }
                                    else
                                    {
                                        infoTag.TagCassetto[0] = 'B';
                                        infoTag.NumPrelievoCassetto = (int)item.vBolcoupPickupLoan_sct.vdQty;
                                    }
                                    infoTag.QuantitaCassetto = 1;
                                    infoTag.CodiceTag = item.vBolcoupPickupLoan_sct.acCode;
                                    infoTag.DescrizioneCassetto = item.vBolcoupPickupLoan_sct.acDesc;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                }
                            }
                            break;
                        #endregion

                        #region Caso 36/37: AzzeraCCD bollini/coupons
                        // AzzeraCCDImpostato is set once per call, so only the first
                        // declared-count tag of the whole block, among coupon, bollini and tender
                        // ones, carries AzzeraCCD. Like the previous case, these are also accepted
                        // after a trailer.
                        case Item_Sct.couponccd_sct:
                        case Item_Sct.bolliniccd_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0)
                                {
                                    ProgressivoItem++;
                                    if (item.aucAll[1] == Convert.ToByte(Item_Sct.couponccd_sct))
                                    {
                                        infoTag.TagCassetto[0] = 'C';
                                    }
                                    else
                                    {
                                        infoTag.TagCassetto[0] = 'B';
                                    }
                                    infoTag.QuantitaCassetto = 1;
                                    if (!AzzeraCCDImpostato)
                                    {
                                        infoTag.AzzeraCCD = true;
                                        AzzeraCCDImpostato = true;
                                    }
                                    infoTag.CodiceTag = item.vBolcoupPickupLoan_sct.acCode;
                                    infoTag.DescrizioneCassetto = item.vBolcoupPickupLoan_sct.acDesc;
                                    infoTag.AmmDichiaratoCassetto = item.vBolcoupPickupLoan_sct.vdQty;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                }
                            }
                            break;
                        #endregion

                        #region Caso 35: Dichiarato Tender AzzeraCCD
                        // The declared tender amount is amount times quantity. Quantity and unit
                        // value are also kept as decimals in the tag's detail fields.
                        case Item_Sct.tenderccd_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0)
                                {
                                    ProgressivoItem++;
                                    if (!AzzeraCCDImpostato)
                                    {
                                        infoTag.AzzeraCCD = true;
                                        AzzeraCCDImpostato = true;
                                    }
                                    infoTag.AmmDichiaratoCassetto = item.vTenderPickupLoan_sct.vdAmount * item.vTenderPickupLoan_sct.vdQty;
                                    infoTag.CodiceTag = item.vTenderPickupLoan_sct.acCode;
                                    infoTag.DescrizioneCassetto = item.vTenderPickupLoan_sct.acDesc;
                                    infoTag.TagCassetto[0] = 'T';
                                    infoTag.QuantitaCassetto = 1;
                                    infoTag.DettaglioQtaTenderCCD = Convert.ToDecimal(item.vTenderPickupLoan_sct.vdQty);
                                    infoTag.DettaglioValTenderCCD = Convert.ToDecimal(item.vTenderPickupLoan_sct.vdAmount);
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                }
                            }
                            break;
                        #endregion

                        #region Caso 20: Stringhe di scontrino

                        // Strings add an 'S' tag whose amount is just the sign, 1 or -1. They do
                        // not advance the progressive and are accepted after a trailer too.
                        case Item_Sct.string_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0)
                                {
                                    infoTag.CodiceTag = item.vString_sct.acString;
                                    infoTag.TagCassetto[0] = 'S';
                                    infoTag.QuantitaCassetto = 1;
                                    infoTag.AmmontareCassetto = MoltiplicatoreResi;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                }
                            }
                            break;
                        #endregion

                        #region Caso 46: Chiusura fiscale

                        // Fiscal closure records accumulate per receipt.
                        case Item_Sct.dati_chius_fiscale_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoChiusure.Add(new InfoChiusuraFiscale(item.vChiusura_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region Caso 52: Evo Promo

                        // Evo Promo
                        case Item_Sct.evopromo_sct:
                            {
                                // Evo-promo records follow the same payment rule as offers. Every
                                // accepted one is stored, but type 1111 produces no cash-drawer
                                // tag.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    if (CheckScontoAccettabile(ElencoItemAggiunti[ElencoItemAggiunti.Count - 1]))
                                    {
                                        ProgressivoItem++;
                                        ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoEvoPromo.Add(new InfoEvoPromo(item.vEvoPromo_sct, ProgressivoItem));
                                        if (item.vEvoPromo_sct.Tipo != 1111)
                                        {
                                            infoTag.DescrizioneCassetto = EvoPromoAccorpate.GetDescrizionePromo(ConvertiCharArrayToString(item.vEvoPromo_sct.BufferDati)).ToCharArray();
                                            infoTag.CodiceTag = item.vEvoPromo_sct.Tipo.ToString().ToCharArray();
                                            infoTag.TagCassetto[0] = 'G';
                                            infoTag.AmmontareCassetto = (-1 * item.vEvoPromo_sct.Valore) * MoltiplicatoreResi;
                                            infoTag.QuantitaCassetto = MoltiplicatoreResi;
                                            ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].AddTagCassetto(infoTag);
                                        }
                                    }
                                }
                            }
                            break;
                        #endregion

                        #region Caso 12: Rapporto Cassiere
                        // Tipo struttura DBM = Rapporto cassiere
                        case Item_Sct.cassrapp_sct:
                            {
                                // Cashier report records accumulate per receipt.
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    ProgressivoItem++;
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].ElencoRapportoCassiere.Add(new InfoRapportoCassiere(item.vCassrapp_sct, ProgressivoItem));
                                }
                            }
                            break;
                        #endregion

                        #region CASO 200: Trailer di scontrino

                        // Closes the current receipt: GiraScontrino stops most cases from
                        // attaching further records, the trailer date gets the same repair as
                        // tenders, and the trailer is stored with the next progressive.
                        case Item_Sct.trailer_sct:
                            {
                                if (!bTrovatoScontrino && ElencoItemAggiunti.Count > 0 && !GiraScontrino)
                                {
                                    // Non associa piu' nessun header agli items
                                    GiraScontrino = true;
                                    //Controlla la validità della della Data
                                    RisultatoDb = ControllaVaiditaData(item.vTrailer_sct.vcYear, item.vTrailer_sct.vcMonth
                                        , item.vTrailer_sct.vcDay, item.vTrailer_sct.vcHour, item.vTrailer_sct.vcMinute
                                        , item.vTrailer_sct.vcSecond);
                                    if (RisultatoDb == dbResult.DB_ERRORE_DATA_SCONTRINO)
                                    {
                                        item.vTrailer_sct.vcYear = (byte)(_ControllaDate.Year - 2000);
                                        item.vTrailer_sct.vcMonth = (byte)(_ControllaDate.Month - 1);
                                        item.vTrailer_sct.vcDay = (byte)_ControllaDate.Day;
                                        item.vTrailer_sct.vcHour = (byte)_ControllaDate.Hour;
                                        item.vTrailer_sct.vcMinute = (byte)_ControllaDate.Minute;
                                        item.vTrailer_sct.vcSecond = (byte)_ControllaDate.Second;
                                        RisultatoDb = dbResult.DB_RETURN_OK;
                                    }
                                    ProgressivoItem++;
                                    // FiltraSpengimentiAnomali later reads this trailer's
                                    // ProgressivoNelloScontrino for its test.
                                    ElencoItemAggiunti[ElencoItemAggiunti.Count - 1].TrailerScontrino = new InfoTrailer(item.vTrailer_sct, ProgressivoItem);
                                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                    {
                                        switch (TipoGenerico)
                                        {
                                            case Tipi_sct.Transaction_sct:
                                            case Tipi_sct.AFTER_Sale_sct:
                                            case Tipi_sct.Refund_sct:
                                                {
                                                    if (TipoScontrino != 65 && RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                                                    {
                                                        if (ArticoliNelloScontrino)
                                                        {
                                                            RisultatoDb = dbResult.DB_RETURN_OK;
                                                        }

                                                        if (RisultatoDb != dbResult.DB_RETURN_OK)
                                                        {
                                                            //vi sono stati errori nell'arresoso
                                                            RisultatoOperazione = RisultatiConsolidatore.STORE_ERRARRESOSO;
                                                        }
                                                    }
                                                } break;
                                        }
                                    }
                                }
                            }
                            break;
                        #endregion
                    }
                    // Read by the next header to detect a receipt that had no trailer.
                    TagPrecedente = TranstagValues;
                }
            }
            SCTBinariRead = null;
            mmstoredata = null;

            if (ElencoItemAggiunti != null)
            {
                // Each receipt is finalized before it is added, including one left open when the
                // block ended or an error stopped the loop.
                for (int t = 0; t < ElencoItemAggiunti.Count; t++)
                {
                    ElencoItemAggiunti[t].FinalizzaScontrino();
                    _ElencoScontrini.Add(ElencoItemAggiunti[t]);  //aggiunge lo scontrino
                }
            }
            return RisultatoOperazione;
        }

        /// <summary>
        /// Controlla se lo sconto/maggiorazione deve paare da squadratura o viene applicato su articoli.
        /// </summary>
        /// <param name="receiptcontext"></param>
        /// <returns></returns>
        private bool CheckScontoAccettabile(ScontrinoWithFRW2 receiptcontext)
        {
            // Returns true until the receipt holds a payment flagged 'V'. Example: a receipt with
            // one 'N' payment still accepts discounts, but once a valid tender has been recorded,
            // offers and evo-promos that follow are ignored. An empty payment list gives true.
            bool rVal = true;
            foreach (InfoPagamento pagamento in receiptcontext.ElencoPagamenti)
            {
                if (pagamento.fcValid == Convert.ToByte('V'))
                {
                    rVal = false;
                    break;
                }
            }
            return rVal;
        }
        #endregion

        #endregion

        #region Variabili Globali
        #region costanti globali
        private const double EPSILON = 0.001;
        /// <summary>
        /// Tolerance used by ElencoScontriniConSquadrature when it compares a receipt total with
        /// its components.
        /// </summary>
        private const double EPSILONGRANDE = 0.009;
        #endregion
        /// <summary>
        /// Receipts built by the current run, in stream order. The post-passes, the properties and
        /// CercaScontrino all read this list.
        /// </summary>
        private List<ScontrinoWithFRW2> _ElencoScontrini;
        #region Variabili Specifiche della Class

        //Gestidce l'accesso al DC
        Int64 m_vlPosDc = 0; //posizione nel file DC corrente

        //stream file
        Stream fs;
        //Struttura dati per il binding binario
        ScontrinStreamBinaryRead sr;
        /// <summary>
        /// Exclusion entries consulted when effect 1 offers are handled. Filled through
        /// CfgEsclusioniDOS and kept across ConsDC calls.
        /// </summary>
        private List<GestioneEsclusioniMiveZa> _cfgEsclusioniDOS;
        /// <summary>
        /// Fallback date for trailers whose own date is invalid while a header date is being
        /// searched for.
        /// </summary>
        private DateTime _dataCorrezione;
        /// <summary>
        /// Collects the LogFile entries of the current run; read by LogMessages.
        /// </summary>
        private MemoryStream _msLog;
        /// <summary>
        /// Cache rebuilt by ProcessaAliquoteMovimentate each time its property is read.
        /// </summary>
        private List<AliquoteMovimentate> _AliquoteMovimentate;
        /// <summary>
        /// Cache rebuilt by ProcessaAliquoteMovimentateRicalcolate each time its property is read.
        /// </summary>
        private List<AliquoteMovimentate> _AliquoteMovimentateRicalcolate;
        #endregion

        #region Enumerazioni

        /// <summary>
        /// Status codes returned by ConsDC and the processing methods. ConsDC resets 22, 23 and 24
        /// to STORE_OK and keeps going. Any other non-OK value, including the normal STORE_ENDDC,
        /// ends the loop and is returned.
        /// </summary>
        public enum RisultatiConsolidatore : int
        {
            /// <summary>
            /// Risultato positivo: Esempio:  Inserimeto, modifica aggiornamento senza errori
            /// </summary>
            STORE_OK = 0,
            STORE_ERRDBCONN = 1,
            STORE_NOTHINGTODO = 2,
            STORE_ERRNOARRAY = 3,
            STORE_ERRDBSTAT = 4,
            STORE_ERRDBSCT = 5,
            STORE_ERRNOCONFIG = 6,
            STORE_ERRDBPOS = 7,
            STORE_ERRDCDIRLEN = 8,
            STORE_ERROPENDC = 9,
            STORE_ENDDC = 10,
            STORE_READFILEERR = 11,
            STORE_FSCTOPENERR = 12,
            STORE_FSCTWRERR = 13,
            STORE_FSCTRFDERR = 14,
            STORE_ERRNOPOS = 15,
            STORE_ERRARRESOSO = 16,
            STORE_ERRDCASCIIDIRLEN = 17,
            STORE_ERROPENDCASCII = 18,
            STORE_ERRDCFILENAME = 19,
            STORE_ERRSTARTEDCONS = 20,
            STORE_ERRINTEGRITY = 21,
            STORE_SCONTRINO_DUPLICATO = 22,
            STORE_ERRORE_DATA_SCONTRINO = 23,
            STORE_ERRORE_SPALMATURA_SCONTO = 24
        }
        /// <summary>
        /// Standard stops a duplicate receipt's block; Approfondito keeps reading and only
        /// suppresses the duplicate's records.
        /// </summary>
        public enum Controllo_antiduplicazione : int
        {
            Standard=0,
            Approfondito=1,
        }
        /// <summary>
        /// Results of the date and duplicate checks. ControllaVaiditaData produces only
        /// DB_RETURN_OK and DB_ERRORE_DATA_SCONTRINO.
        /// </summary>
        public enum dbResult : int
        {
            DB_RETURN_KO = -1,                //Generico, richiede LOG
            DB_RETURN_OK = 0,
            DB_ERRORE_APERTURA = 1,           //impossibile aprire la connessione dbMaster
            DB_SCONTRINO_DUPLICATO = 2,        //lo scontrino è già presente nel database
            DB_ERRORE_DATA_SCONTRINO = 3, //errore nella data dello scontrino
            DB_ERRORE_SPALMATURA_SCONTO = 4    //sconto non valido
        }

        #endregion

        #region Proprieta' Pubbliche

        /// <summary>
        /// Picks which timestamp CercaScontrino compares and how finely.
        /// </summary>
        public enum TipoRicercaOrarioScontrino : int
        {
            OrarioNonRichiesto = 0,
            OrarioAperturaScontrino = 1,
            OrarioChiusuraScontrino = 2
        }

        /// <summary>
        /// The setter replaces the list, but the next ConsDC call discards it and starts a new one.
        /// </summary>
        public List<ScontrinoWithFRW2> ElencoScontrini
        {
            get
            {
                return _ElencoScontrini;
            }
            set
            {
                _ElencoScontrini = value;
            }
        }
        /// <summary>
        /// Every read rebuilds the summary and returns the same list instance, so a reference kept
        /// from an earlier read changes on the next read.
        /// </summary>
        public List<AliquoteMovimentate> ElencoAliquoteMovimentate
        {
            get
            {
                ProcessaAliquoteMovimentate();
                return this._AliquoteMovimentate;
            }
        }
        public List<AliquoteMovimentate> ElencoAliquoteMovimentateRicalcolate
        {
            get
            {
                ProcessaAliquoteMovimentateRicalcolate();
                return this._AliquoteMovimentateRicalcolate;
            }
        }
        /// <summary>
        /// restituisce la quantita' di articoli venduti per tutti gli scontrini memorizzati
        /// </summary>
        public int ContatoreArticoli
        {
            get
            {
                // Recomputed on each read from the stored receipts.
                return ContaPezzi();
            }
        }
        /// <summary>
        /// restituisce il valore venduto per tutti gli scontrini memorizzati
        /// </summary>
        public double ValoreVenduto
        {
            get
            {
                // Recomputed on each read; see TotaleVenduto for which receipts count.
                return TotaleVenduto();
            }
        }
        /// <summary>
        /// restituisce il numero di errori riscontrati durante il consolidamento
        /// </summary>
        public int ContatoreErrori
        {
            get
            {
                // Recomputed on each read by summing every receipt's error list.
                return ContaErrori();
            }
        }
        /// <summary>
        /// Restituisce la lista di scontrini che hanno evidenziato un problema con la quadratura
        /// </summary>
        public List<ScontrinoWithFRW2> ElencoScontriniConSquadrature
        {
            get
            {
                // Lists valid Transaction_sct receipts whose total differs from articles minus
                // returns minus empties by more than 0.009, with every value rounded to 9
                // decimals. Example: total 10.00, articles 10.50, empties 0.50 gives 0, so the
                // receipt is not listed; total 10.00 with articles 10.02 gives 0.02 and it is
                // listed.
                List<ScontrinoWithFRW2> receiptwithoutclosure = new List<ScontrinoWithFRW2>();
                for (int r2 = 0; r2 < _ElencoScontrini.Count; r2++)
                {
                    if (_ElencoScontrini[r2].HeaderScontrino.fcValid == Convert.ToByte('V')
                        && _ElencoScontrini[r2].HeaderScontrino.vcTranstag == Convert.ToByte(Tipi_sct.Transaction_sct))
                    {
                        double dScontrino = (Math.Round(_ElencoScontrini[r2].TotaleScontrino, 9));
                        double dItems = (Math.Round(_ElencoScontrini[r2].ValoreTotaleArticoli, 9));
                        double dReturns = (Math.Round(_ElencoScontrini[r2].ValoreTotaleResi, 9));
                        double dEmptyDepositReceived = (Math.Round(_ElencoScontrini[r2].ValoreTotaleVuoti, 9));
                        if (Math.Abs(Math.Round((Math.Round(dScontrino, 9)
                            - (Math.Round(dItems, 9) - Math.Round(dReturns, 9) - Math.Round(dEmptyDepositReceived, 9))), 9)) > EPSILONGRANDE)
                        {
                            receiptwithoutclosure.Add(_ElencoScontrini[r2]);
                        }
                    }
                }
                return receiptwithoutclosure;
            }
        }
        /// <summary>
        /// restituisce i codici MiveZa attualmente esclusi dalle campagne con PLU Prezzo
        /// </summary>
        public GestioneEsclusioniMiveZa[] CfgEsclusioniDOS
        {
            get
            {
                // Returns a new array, so changing it does not change the configuration used by
                // consolidation.
                return _cfgEsclusioniDOS.ToArray();
            }
            set
            {
                // The same list object is cleared and refilled, so the configuration is replaced,
                // not merged. Passing null makes AddRange throw after the clear.
                _cfgEsclusioniDOS.Clear();
                _cfgEsclusioniDOS.AddRange(value);
            }
        }

        /// <summary>
        /// restituisce o setta la data di Correzione per i dati fiscali debitamente corretti 
        /// </summary>
        public DateTime DataCorrezione
        {
            get
            {
                return _dataCorrezione;
            }
            set
            {
                _dataCorrezione = value;
            }
        }
        /// <summary>
        /// restituisce i messaggi di log
        /// </summary>
        public string LogMessages
        {
            get
            {
                // The log bytes are decoded as ASCII text.
                return Encoding.ASCII.GetString(_msLog.ToArray());
            }
        }
        /// <summary>
        /// restituisce la lista di scontrini contententi articoli codice a prezzo negativo.
        /// </summary>
        public List<ScontrinoWithFRW2> ElencoScontriniConPluNegativi
        {
            get
            {
                // Lists valid Transaction_sct receipts that contain at least one article with a
                // negative net selling price. The first such article is enough to include the
                // receipt.
                List<ScontrinoWithFRW2> receiptwithpriceneg = new List<ScontrinoWithFRW2>();
                for (int r2 = 0; r2 < _ElencoScontrini.Count; r2++)
                {
                    if (_ElencoScontrini[r2].HeaderScontrino.fcValid == Convert.ToByte('V')
                        && _ElencoScontrini[r2].HeaderScontrino.vcTranstag == Convert.ToByte(Tipi_sct.Transaction_sct))
                    {
                        bool articologratuitooprezzonegativo = false;
                        foreach (Articolo item in _ElencoScontrini[r2].ElencoArticoli)
                        {
                            if (item.PrezzoNettoDiVendita < 0)
                            {
                                articologratuitooprezzonegativo = true;
                                break;
                            }
                        }
                        if (articologratuitooprezzonegativo)
                        {
                            receiptwithpriceneg.Add(_ElencoScontrini[r2]);
                        }
                    }
                }
                return receiptwithpriceneg;
            }
        }
        #endregion

        #region Metodi pubblici

        /// <summary>
        /// Consolidates data held in memory. State is reset while the configuration and correction
        /// date are kept, the bytes are wrapped in a stream, and blocks are processed until a
        /// non-recoverable status or STORE_ENDDC. The two post-passes then run and the stream is
        /// closed. A normal run returns STORE_ENDDC, not STORE_OK.
        /// </summary>
        public RisultatiConsolidatore ConsDC(byte[] Dati)
        {
            RisultatiConsolidatore RisultatoOperazione = RisultatiConsolidatore.STORE_OK;
            InizzializzaVariabiliGlobali(false);
            String MessaggioErrore = string.Empty;
            try
            {
                // Starting at offset 0 lets Processa_Scontrino recognise the format prologue on
                // its first call.
                m_vlPosDc = 0;
                try
                {
                    if (fs == null)
                    {
                        // The MemoryStream is built over the caller's array itself, with writing
                        // allowed.
                        fs = new MemoryStream(Dati, true);
                    }
                    if (sr == null)
                    {
                        sr = new ScontrinStreamBinaryRead(fs);
                    }
                    fs.Seek(m_vlPosDc, SeekOrigin.Begin);
                }
                catch (Exception exp)
                {
                    RisultatoOperazione = RisultatiConsolidatore.STORE_READFILEERR;
                    MessaggioErrore = exp.Message.ToString();
                }
                // Recoverable statuses are turned back into STORE_OK so the next block is read.
                // Any other status ends the loop.
                while (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                {   // Esegue il ciclo solo se la IO e' andata Bene
                    RisultatoOperazione = Processa_Scontrino(out MessaggioErrore);

                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_SCONTRINO_DUPLICATO
                        || RisultatoOperazione == RisultatiConsolidatore.STORE_ERRORE_DATA_SCONTRINO
                        || RisultatoOperazione == RisultatiConsolidatore.STORE_ERRORE_SPALMATURA_SCONTO)
                    {
                        RisultatoOperazione = RisultatiConsolidatore.STORE_OK;
                    }
                }
                // Operators are spread across receipts first, then anomalous shutdowns mark
                // earlier receipts as 'A'. Both passes run even when the loop stopped on an error.
                AttribuisciOperatoreAlloScontrino();
                FiltraSpengimentiAnomali();
            }
            catch (Exception exp)
            {
                MessaggioErrore = exp.ToString();
            }
            finally
            {
                // Closing and clearing fs and sr makes the next ConsDC call open a fresh stream
                // instead of reusing a closed one.
                if (sr != null)
                {
                    sr.Close();
                }
                if (fs != null)
                {
                    fs.Close();
                    fs.Dispose();
                }
                fs = null;
                sr = null;
            }
            return RisultatoOperazione;
        }

        /// <summary>
        /// Metodo per consolidare i dati di data collection
        /// </summary>
        /// <param name="FileDati">filename completo di data collection da leggere</param>
        /// <returns>Restituisce o setta lo stato di STORE_OK</returns>
        public RisultatiConsolidatore ConsDC(string FileDati)
        {
            // Same flow as the byte-array overload, but the data comes from a file.
            RisultatiConsolidatore RisultatoOperazione = RisultatiConsolidatore.STORE_OK;
            InizzializzaVariabiliGlobali(false);
            String MessaggioErrore = string.Empty;
            try
            {
                m_vlPosDc = 0;
                try
                {
                    if (fs == null)
                    {
                        // The file is opened read-only, and FileShare.ReadWrite lets other
                        // processes keep reading and writing it during consolidation.
                        fs = new FileStream(FileDati, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite);
                    }
                    if (sr == null)
                    {
                        sr = new ScontrinStreamBinaryRead(fs);
                    }
                    fs.Seek(m_vlPosDc, SeekOrigin.Begin);
                }
                catch (Exception exp)
                {
                    RisultatoOperazione = RisultatiConsolidatore.STORE_READFILEERR;
                    MessaggioErrore = exp.Message.ToString();
                }
                // Recoverable statuses are reset here in the same way, so a duplicate or date
                // error in one block does not stop the remaining blocks.
                while (RisultatoOperazione == RisultatiConsolidatore.STORE_OK)
                {   // Esegue il ciclo solo se la IO e' andata Bene
                    RisultatoOperazione = Processa_Scontrino(out MessaggioErrore);

                    if (RisultatoOperazione == RisultatiConsolidatore.STORE_SCONTRINO_DUPLICATO
                        || RisultatoOperazione == RisultatiConsolidatore.STORE_ERRORE_DATA_SCONTRINO
                        || RisultatoOperazione == RisultatiConsolidatore.STORE_ERRORE_SPALMATURA_SCONTO)
                    {
                        RisultatoOperazione = RisultatiConsolidatore.STORE_OK;
                    }
                }
                AttribuisciOperatoreAlloScontrino();
                FiltraSpengimentiAnomali();
            }
            catch (Exception exp)
            {
                MessaggioErrore = exp.ToString();
            }
            finally
            {
                if (sr != null)
                {
                    sr.Close();
                }
                if (fs != null)
                {
                    fs.Close();
                    fs.Dispose();
                }
                fs = null;
                sr = null;
            }
            return RisultatoOperazione;
        }


        /// <summary>
        /// restituisce l'indice del'elemento in lista per il numero scontrino specificato fra quelli gia' memorizzati, -1 se non lo trova.
        /// </summary>
        /// <param name="numFiscaleSct">numero fiscale dello scontrino da cercare</param>
        /// <param name="DataOraScontrino">data e ora dello scontrino</param>
        /// <param name="TipoRicercaOra">tipo di data e ora tenuto conto nella ricerca</param>
        /// <param name="CercaUltimo">cerca il numero fiscale dello scontrino fra tutti quelli in memoria</param>
        /// <param name="scontrinoTrovato">l'elemento di lista corrispondente all'indice restituito dalla funzione</param>
        /// <param name="MsgErrore">errore della funzione</param>
        /// <returns>restituisce l'indice del'elemento in lista per il numero scontrino specificato fra quelli già memorizzati, -1 se non lo trova.</returns>
        public Int32 CercaScontrino(Int32 numFiscaleSct, DateTime DataOraScontrino, TipoRicercaOrarioScontrino TipoRicercaOra,
                                    Boolean CercaUltimo, out ScontrinoWithFRW2 scontrinoTrovato, out String MsgErrore)
        {
            // Searches valid Transaction_sct receipts whose vulScontrino equals numFiscaleSct and
            // whose timestamp matches according to TipoRicercaOra. It returns 0 on a match and -1
            // otherwise, not a list index. When CercaUltimo is true the search goes on, so the
            // last match is returned. When nothing matches, scontrinoTrovato is a new empty
            // receipt and MsgErrore keeps its not-found text.
            Int32 rVal = -1;
            scontrinoTrovato = new ScontrinoWithFRW2();
            MsgErrore = "Scontrino non trovato";
            try
            {
                for (int nid = 0; nid < _ElencoScontrini.Count; nid++)
                {
                    if (_ElencoScontrini[nid].HeaderScontrino.vcTranstag == Convert.ToByte(Tipi_sct.Transaction_sct)
                    && _ElencoScontrini[nid].HeaderScontrino.fcValid == Convert.ToByte('V')
                    && _ElencoScontrini[nid].HeaderScontrino.vulScontrino == numFiscaleSct)
                    {
                        bool ContaIfOrario = false;
                        switch (TipoRicercaOra)
                        {
                            case TipoRicercaOrarioScontrino.OrarioNonRichiesto:
                                // With no time requested, only the day, month and year of the
                                // receipt's end timestamp are compared.
                                if (_ElencoScontrini[nid].DataOraFineScontrino.Day == DataOraScontrino.Day
                                    && _ElencoScontrini[nid].DataOraFineScontrino.Month == DataOraScontrino.Month
                                    && _ElencoScontrini[nid].DataOraFineScontrino.Year == DataOraScontrino.Year)
                                {
                                    ContaIfOrario = true;
                                }
                                break;
                            case TipoRicercaOrarioScontrino.OrarioAperturaScontrino:
                                // Opening-time search compares the start timestamp down to the
                                // minute; seconds are ignored.
                                if (_ElencoScontrini[nid].DataOraInizioScontrino.Day == DataOraScontrino.Day
                                    && _ElencoScontrini[nid].DataOraInizioScontrino.Month == DataOraScontrino.Month
                                    && _ElencoScontrini[nid].DataOraInizioScontrino.Year == DataOraScontrino.Year)
                                {
                                    if (_ElencoScontrini[nid].DataOraInizioScontrino.Year == DataOraScontrino.Year)
                                    {
                                        if (_ElencoScontrini[nid].DataOraInizioScontrino.Hour == DataOraScontrino.Hour)
                                        {
                                            if (_ElencoScontrini[nid].DataOraInizioScontrino.Minute == DataOraScontrino.Minute)
                                            {
                                                ContaIfOrario = true;
                                            }
                                        }
                                    }
                                }
                                break;
                            case TipoRicercaOrarioScontrino.OrarioChiusuraScontrino:
                                // Closing-time search compares the end timestamp down to the
                                // minute.
                                if (_ElencoScontrini[nid].DataOraFineScontrino.Day == DataOraScontrino.Day
                                    && _ElencoScontrini[nid].DataOraFineScontrino.Month == DataOraScontrino.Month
                                    && _ElencoScontrini[nid].DataOraFineScontrino.Year == DataOraScontrino.Year)
                                {
                                    if (_ElencoScontrini[nid].DataOraFineScontrino.Year == DataOraScontrino.Year)
                                    {
                                        if (_ElencoScontrini[nid].DataOraFineScontrino.Hour == DataOraScontrino.Hour)
                                        {
                                            if (_ElencoScontrini[nid].DataOraFineScontrino.Minute == DataOraScontrino.Minute)
                                            {
                                                ContaIfOrario = true;
                                            }
                                        }
                                    }
                                }
                                break;
                        }
                        if (ContaIfOrario)
                        {
                            scontrinoTrovato = _ElencoScontrini[nid];
                            rVal = 0;
                            MsgErrore = string.Empty;
                            if (!CercaUltimo)
                            { break; }
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                // An exception during the search reports -1 with the exception text, even if a
                // match had already been stored in scontrinoTrovato.
                rVal = -1;
                MsgErrore = exp.ToString();
            }
            return rVal;
        }
        /// <summary>
        /// restituisce l'indice del'elemento in lista per il numero scontrino specificato fra quelli gia' memorizzati, -1 se non lo trova.
        /// </summary>
        /// <param name="numFiscaleSct">numero fiscale dello scontrino da cercare</param>
        /// <param name="CercaUltimo">cerca il numero fiscale dello scontrino fra tutti quelli in memoria</param>
        /// <param name="scontrinoTrovato">l'elemento di lista corrispondente all'indice restituito dalla funzione</param>
        /// <param name="MsgErrore">errore della funzione</param>
        /// <returns>Restituisce l'indice del'elemento in lista per il numero scontrino specificato fra quelli già memorizzati, -1 se non lo trova.</returns>
        public Int32 CercaScontrino(Int32 numFiscaleSct, Boolean CercaUltimo, out ScontrinoWithFRW2 scontrinoTrovato, out String MsgErrore)
        {
            // Same search as the other overload, matching only the receipt number on valid
            // Transaction_sct receipts, with no timestamp check. It returns 0 on a match and -1
            // otherwise.
            Int32 rVal = -1;
            scontrinoTrovato = new ScontrinoWithFRW2();
            MsgErrore = "Scontrino non trovato";
            try
            {
                for (int nid = 0; nid < _ElencoScontrini.Count; nid++)
                {
                    if (_ElencoScontrini[nid].HeaderScontrino.vcTranstag == Convert.ToByte(Tipi_sct.Transaction_sct)
                    && _ElencoScontrini[nid].HeaderScontrino.fcValid == Convert.ToByte('V')
                    && _ElencoScontrini[nid].HeaderScontrino.vulScontrino == numFiscaleSct)
                    {
                        scontrinoTrovato = _ElencoScontrini[nid];
                        rVal = 0;
                        MsgErrore = string.Empty;
                        if (!CercaUltimo)
                        { break; }
                    }
                }
            }
            catch (Exception exp)
            {
                rVal = -1;
                MsgErrore = exp.ToString();
            }
            return rVal;
        }
        #endregion
        #endregion
    }


}
