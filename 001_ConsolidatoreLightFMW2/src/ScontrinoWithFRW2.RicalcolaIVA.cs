/*
 * Builds a per-VAT-rate taxable breakdown for a receipt and exposes the receipt's parsed records.
 * `RicalcolaIVA` gathers signed amounts into one dictionary keyed by VAT rate, then merges it with
 * the receipt's existing VAT records. Items, basket offers from BAPDATA2 records, legacy and evo
 * promotions, modifiers, returns and deposits all feed that dictionary. The properties mostly wrap
 * private fields, while the read-only ones compute totals, dates and identity values from the
 * header, trailer and lists. `Equals` and `GetHashCode` compare receipts by progressive, store,
 * till and start and end time. The nested struct parses pipe-separated coupon data from a BAPDATA2
 * record.
 */
using System;
using System.Text;
using System.Collections.Generic;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        #region metodi_pubblici
        /// <summary>
        /// Ricalcola le aliqote partendo da elenco Articoli e modificatori (usato per RT)
        /// </summary>
        /// <returns></returns>
        public List<InfoAliquoIva> RicalcolaIVA()
        {
            // normalMaxProg becomes the highest ProgressivoNelloScontrino among the existing VAT
            // records, and j counts the new rates added, so the first new rate is numbered
            // normalMaxProg + 1.
            int normalMaxProg = 0;
            int j = 0;
            // The result list is returned empty when the header check below fails, and partly
            // built when an exception interrupts the work.
            List<InfoAliquoIva> elencoIvaCalcolato = new List<InfoAliquoIva>();
            try
            {
                // Only a header with fcValid 'V' and vcTranstag 0x01 or 0x07 is processed; any
                // other receipt returns the empty list without adding anything to ElencoErrori.
                if (HeaderScontrino.fcValid != 'V'
                    || (HeaderScontrino.vcTranstag != 0x01 && HeaderScontrino.vcTranstag != 0x07))
                    return elencoIvaCalcolato;

                // Accumulator keyed by VAT rate, holding the signed taxable amount for that rate;
                // every later step adds to or subtracts from it, and its keys decide which new VAT
                // records are created and what every record's vdImponibile becomes.
                Dictionary<decimal, decimal> diffOffertePerIvaArticolo = new Dictionary<decimal, decimal>();
                // PLU codes of basket articles found for ARTICOLO_CESTO records; articles with
                // these codes are skipped in the item loop, because their price has already been
                // split across the offered items' rates here.
                List<string> elencoCodiciCestiPromo = new List<string>();

                // Correzione del calcolo dell'iva nel caso di promo misto arti : offerte del cesto che hanno trovato articoli con iva > 0 lato vendita
                for (int i = 0; i < ElencoBAPDATA2.Count; i++)
                {
                    InfoBAPDATA2 infoBap2 = ElencoBAPDATA2[i];
                    // Only BAPDATA2 records of type ARTICOLO_CESTO take part in the basket split;
                    // other record types are ignored by this method.
                    if (infoBap2.vusTipo == (UInt16)TipoEffettoSoggettoPrevioMultiplo.ARTICOLO_CESTO)
                    {
                        // The search walks ElencoArticoli from the start and keeps the last valid
                        // article whose progressive is lower than the record's, stopping at the
                        // first article that is not valid or not lower.
                        Articolo cestoArticolo = null;
                        for (int j_busbap2 = 0; j_busbap2 < ElencoArticoli.Count; j_busbap2++)
                        {
                            Articolo itemArt = ElencoArticoli[j_busbap2];
                            if (itemArt.Validita == 'V'
                                && itemArt.ProgressivoNelloScontrino < infoBap2.ProgressivoNelloScontrino)
                            {
                                cestoArticolo = itemArt;
                            }
                            else
                            {
                                break;
                            }
                        }
                        // When no preceding article is found, the BAPDATA2 record contributes
                        // nothing.
                        if (cestoArticolo != null)
                        {
                            bool erroreBAPDATA2 = false;
                            if (!elencoCodiciCestiPromo.Contains(cestoArticolo.CodicePlu))
                            {
                                elencoCodiciCestiPromo.Add(cestoArticolo.CodicePlu);
                            }
                            // Entries are '|'-separated with empty ones dropped; each must be
                            // exactly 8 characters, the first four being the VAT rate times 100
                            // and the last four the share percentage times 100, e.g. "22005000"
                            // gives rate 22.00 and share 50.00.
                            string[] itemsInOfferta = infoBap2.stringaDati.Split(new char[] { '|' }, StringSplitOptions.RemoveEmptyEntries);
                            // The remaining value starts at the basket's net price and shrinks as
                            // each entry takes its share; whatever is left at the end is booked at
                            // the rate of the largest share.
                            decimal valoreCestoRimanente = (Decimal)(cestoArticolo.PrezzoNettoDiVendita);

                            //Sommo il prezzo dell item a quello dell articolo
                            decimal ivaMaggiore, valoreMaggiore;
                            // These track the largest share seen so far and its rate; because the
                            // comparison is strict, a tie keeps the earlier entry's rate.
                            ivaMaggiore = valoreMaggiore = 0m;
                            foreach (string sItemInOfferta in itemsInOfferta)
                            {
                                // A wrongly sized entry fills the StringBuilder, clears both
                                // collections, sets the error flag and stops this record's
                                // entries.
                                if (sItemInOfferta.Length != 8)
                                {
                                    #region TraceLogError
                                    StringBuilder valoreErrorBAPData2 = new StringBuilder();
                                    valoreErrorBAPData2.AppendLine("Stringa intera:" + infoBap2.stringaDati);
                                    valoreErrorBAPData2.AppendLine("Record errore: " + sItemInOfferta);
                                    valoreErrorBAPData2.AppendLine("CESTO: " + cestoArticolo.CodicePlu + ", " + cestoArticolo.Descrizione);
                                    valoreErrorBAPData2.AppendLine("Descrizione errore: Lunghezza record errata");

                                    // Clearing here drops the totals and basket codes gathered
                                    // from every earlier ARTICOLO_CESTO record too, so those
                                    // basket articles fall back to being counted at their own rate
                                    // in the item loop; later records still add normally.
                                    elencoCodiciCestiPromo.Clear();
                                    diffOffertePerIvaArticolo.Clear();

                                    erroreBAPDATA2 = true;
                                    break;
                                    #endregion
                                }
                                // Non-numeric characters make Convert.ToDecimal throw, which ends
                                // the whole computation in the outer catch.
                                decimal ivaArticoloOfferto = Convert.ToDecimal(sItemInOfferta.Substring(0, 4)) / 100m;
                                decimal percentualeOffertaArticolo = Convert.ToDecimal(sItemInOfferta.Substring(4, 4)) / 100m;
                                // The share is the basket price times the percentage, rounded to 2
                                // decimals with Math.Round's default to-even rule, e.g. price
                                // 10.00 at 30.00 percent gives 10 / 100 × 30 = 3.00.
                                decimal valoreVenditaArticoloDopoOfferta = Math.Round((decimal)cestoArticolo.PrezzoNettoDiVendita / 100m * percentualeOffertaArticolo, 2);
                                // Capping at the remaining value keeps the sum of all shares from
                                // exceeding the basket price.
                                if (valoreVenditaArticoloDopoOfferta > valoreCestoRimanente)
                                {
                                    valoreVenditaArticoloDopoOfferta = valoreCestoRimanente;
                                }
                                // The rate is chosen before valoreMaggiore is updated on the next
                                // line, so both lines compare against the previous largest share;
                                // swapping them would never change ivaMaggiore.
                                ivaMaggiore = (valoreMaggiore < valoreVenditaArticoloDopoOfferta) ? ivaArticoloOfferto : ivaMaggiore;
                                valoreMaggiore = (valoreMaggiore < valoreVenditaArticoloDopoOfferta) ? valoreVenditaArticoloDopoOfferta : valoreMaggiore;
                                valoreCestoRimanente -= valoreVenditaArticoloDopoOfferta;
                                if (!diffOffertePerIvaArticolo.ContainsKey(ivaArticoloOfferto))
                                {
                                    diffOffertePerIvaArticolo.Add(ivaArticoloOfferto, Decimal.Zero);
                                }
                                diffOffertePerIvaArticolo[ivaArticoloOfferto] += valoreVenditaArticoloDopoOfferta;

                            }
                            // Example: price 10.00 with entries 40 percent at 22 and 40 percent at
                            // 10 gives shares 4.00 and 4.00, leaving 2.00; the tie keeps rate 22,
                            // so 22 ends with 6.00 and 10 with 4.00. Nothing is added after a
                            // length error.
                            if (valoreCestoRimanente != Decimal.Zero && !erroreBAPDATA2)
                            {
                                diffOffertePerIvaArticolo[ivaMaggiore] += valoreCestoRimanente;
                            }
                        }
                    }
                }

                #region Evo Promo
                // Maps each accorpated evo promo code to the VAT taken from its first "VAT_"
                // entry, e.g. "VAT_10" gives 10; later entries for the same code are ignored, and
                // the number is parsed with the current culture's format.
                Dictionary<String, Double> evoPromoAssoclaIvaBAP3 = new Dictionary<String, Double>();
                // ElencoEvoPromoAccorpate calls AccorpaEvoPromo on every read; it is read once
                // here and the loop works on that result.
                foreach (EvoPromoAccorpate thisEvoPromo in this.ElencoEvoPromoAccorpate)
                {
                    foreach (String thisDatiEvoPromo in thisEvoPromo.Dati)
                    {
                        if (thisDatiEvoPromo.StartsWith("VAT_"))
                        {
                            int lunghezzaIntestazioneVAT = "VAT_".Length;
                            Double thisVATEvoPromo = Convert.ToDouble(thisDatiEvoPromo.Substring(lunghezzaIntestazioneVAT, thisDatiEvoPromo.Length - lunghezzaIntestazioneVAT));
                            String thisCodiceEvoPromo = thisEvoPromo.Codice;
                            if (!evoPromoAssoclaIvaBAP3.ContainsKey(thisCodiceEvoPromo))
                            {
                                evoPromoAssoclaIvaBAP3.Add(thisCodiceEvoPromo, thisVATEvoPromo);
                            }
                        }
                    }
                }
                #endregion Evo Promo

                // moveIva is reset for each evo promo entry, so it only records whether the
                // current discount was moved to another rate.
                Boolean moveIva = false;

                //Sommo il prezzo degli articoli (escludendo quello degli articoli che fanno parte di un cesto)
                //ed eventuali modificatori applicati
                foreach (Articolo thisArticolo in ElencoArticoli)
                {
                    // Matching is by PLU code, so every article with a basket's code is skipped,
                    // together with its legacy promos, modifiers and evo promos.
                    if (elencoCodiciCestiPromo.Contains(thisArticolo.CodicePlu))
                        continue;//hai trovato un articolo di un plu cesto, e questo lo salta

                    // Only articles with Validita 'V' count, both for their price and for the
                    // discounts attached to them.
                    if (thisArticolo.Validita != 'V' )//skippo l'articolo che è stato cancellato, o comunque non è da calcolare
                        continue;

                    // Rounding to 8 decimals before the decimal conversion lets tiny double
                    // differences in the same rate map to one dictionary key.
                    decimal thisIva = (decimal)Math.Round(thisArticolo.Iva, 8);
                    if (!diffOffertePerIvaArticolo.ContainsKey(thisIva))
                    {
                        diffOffertePerIvaArticolo.Add(thisIva, Decimal.Zero);
                    }
                    // The gross amount is PrezzoPrimario × Quantita rounded to 2 decimals, e.g.
                    // 1.99 × 3 = 5.97; the discounts below are then subtracted at the same rate.
                    diffOffertePerIvaArticolo[thisIva] += (decimal)Math.Round(thisArticolo.PrezzoPrimario * thisArticolo.Quantita, 2);

                    #region legacyPromo
                    // Legacy promotion values are subtracted at the article's own rate.
                    foreach (KeyValuePair<String, decimal> legacyPromo in thisArticolo.ElencoLegacyPromoApplicate)
                    {
                        if (!diffOffertePerIvaArticolo.ContainsKey(thisIva))
                        {
                            diffOffertePerIvaArticolo.Add(thisIva, Decimal.Zero);
                        }
                        diffOffertePerIvaArticolo[thisIva] -= legacyPromo.Value;
                    }
#endregion legacyPromo

#region modificatori
                    // Each applied modifier's Value is subtracted at the article's own rate, just
                    // like the legacy promotions.
                    foreach (var thisModificatore in thisArticolo.ElencoModificatoriApplicati)
                    {
                        if (!diffOffertePerIvaArticolo.ContainsKey(thisIva))
                        {
                            diffOffertePerIvaArticolo.Add(thisIva, Decimal.Zero);
                        }


                        diffOffertePerIvaArticolo[thisIva] -= thisModificatore.Value;
                    }
#endregion modificatori

                    #region Evo Promo
                    // An evo promo whose code carries a "VAT_" rate different from the article's
                    // is booked at the promo's rate; otherwise at the article's. Example: an
                    // article at 22 with a 1.00 promo whose code has VAT_10 keeps its gross at 22,
                    // while 10 gets −1.00.
                    foreach (KeyValuePair<String, decimal> evoPromoItem in thisArticolo.ElencoEvoPromoApplicate)
                    {
                        moveIva = false;
                        // The promo rate is a double cast to decimal for the comparison, so 10.0
                        // and an article rate of 10 are equal and the discount stays on the
                        // article's rate.
                        if (evoPromoAssoclaIvaBAP3.ContainsKey(evoPromoItem.Key) && thisIva != (Decimal)evoPromoAssoclaIvaBAP3[evoPromoItem.Key])
                        {
                            Decimal forceVATEvoPromo = (Decimal)evoPromoAssoclaIvaBAP3[evoPromoItem.Key];
                            if (!diffOffertePerIvaArticolo.ContainsKey(forceVATEvoPromo))
                            {
                                diffOffertePerIvaArticolo.Add(forceVATEvoPromo, Decimal.Zero);
                            }
                            diffOffertePerIvaArticolo[forceVATEvoPromo] -= evoPromoItem.Value;
                            moveIva = true;
                        }

                        if (!moveIva)
                        {
                            if (!diffOffertePerIvaArticolo.ContainsKey(thisIva))
                            {
                                diffOffertePerIvaArticolo.Add(thisIva, Decimal.Zero);
                            }
                            diffOffertePerIvaArticolo[thisIva] -= evoPromoItem.Value;
                        }

                    }
#endregion Evo Promo
                }

                //Sommo il valore dei resi
                foreach (Reso itemReso in ElencoResi)
                {
                    // Only returns with Validita 'V' reduce the totals.
                    if (itemReso.Validita != 'V')//skippo il reso eliminato o non da applicare
                        continue;
                    // The return's VAT is rounded to 8 decimals in the same way as the articles'
                    // VAT, so both map to the same key.
                    decimal thisReso = (decimal)Math.Round(itemReso.Iva, 8);
                    if (!diffOffertePerIvaArticolo.ContainsKey(thisReso))
                    {
                        diffOffertePerIvaArticolo.Add(thisReso, Decimal.Zero);
                    }
                    // A return subtracts Prezzo × Quantita, rounded to 2 decimals, at the return's
                    // own rate, e.g. 2.50 × 2 removes 5.00.
                    diffOffertePerIvaArticolo[thisReso] -= (decimal)Math.Round((itemReso.Prezzo * itemReso.Quantita), 2);
                }

                //Gestione Vuoti, eventualmente forzati
                foreach (InfoVuoti itemVuoti in ElencoVuoti)
                {
                    // A deposit with IsLen_B is booked at its own vdAliquotaIva, with its preset
                    // added with the sign it is stored with; its fcValid is not checked.
                    if (itemVuoti.IsLen_B) //VUOTO CHE ACCOMPAGNA DI1
                    {
                        decimal thisVuoto = (decimal)Math.Round(itemVuoti.vdAliquotaIva, 8);
                        if (!diffOffertePerIvaArticolo.ContainsKey(thisVuoto))
                        {
                            diffOffertePerIvaArticolo.Add(thisVuoto, Decimal.Zero);
                        }
                        diffOffertePerIvaArticolo[thisVuoto] += (decimal)Math.Round(itemVuoti.vdPreset, 2);
                    }
                    else //OTHERWISE
                    {
                        Articolo tmpArt = null;

                        // A valid deposit not linked to an item with a preset of zero or less (a
                        // deposit coming in) is booked at VAT 0.
                        if (itemVuoti.vulPrevItemPointer == 0 && itemVuoti.vdPreset <= 0 && itemVuoti.fcValid == 'V')
                        {
                            // Math.Round(0d, 8) is zero, so these deposits use the 0 rate key.
                            decimal thisVuoto = (decimal)Math.Round(0d, 8);
                            if (!diffOffertePerIvaArticolo.ContainsKey(thisVuoto))
                            {
                                diffOffertePerIvaArticolo.Add(thisVuoto, Decimal.Zero);
                            }
                            diffOffertePerIvaArticolo[thisVuoto] += (decimal)Math.Round(itemVuoti.vdPreset, 2);
                        }
                        else
                        {
                            // Otherwise the first valid article whose progressive equals
                            // vulPrevItemPointer gives the rate, and only if the deposit itself is
                            // valid; a pointer of 0 with a positive preset, an invalid deposit or
                            // no matching article books nothing.
                            foreach (Articolo itemArticolo in ElencoArticoli)
                            {
                                if (itemVuoti.vulPrevItemPointer != 0 && itemArticolo.ProgressivoNelloScontrino == itemVuoti.vulPrevItemPointer && itemArticolo.Validita == 'V' && itemVuoti.fcValid == 'V')
                                {
                                    tmpArt = itemArticolo;
                                    break;
                                }
                            }
                            if (tmpArt != null)
                            {
                                decimal thisVuoto = (decimal)Math.Round(tmpArt.Iva, 8);
                                if (!diffOffertePerIvaArticolo.ContainsKey(thisVuoto))
                                {
                                    diffOffertePerIvaArticolo.Add(thisVuoto, Decimal.Zero);
                                }
                                diffOffertePerIvaArticolo[thisVuoto] += (decimal)Math.Round(itemVuoti.vdPreset, 2);

                            }
                        }
                    }
                }

                // elencoIVeccedenti lists the rates already present on the receipt's VAT records,
                // and aliquotaBase is the first of those records, used as the template for the
                // filler, length and tag fields of new records.
                List<decimal> elencoIVeccedenti = new List<decimal>();
                List<InfoAliquoIva> newAliquoteSetForRT = new List<InfoAliquoIva>();

                InfoAliquoIva aliquotaBase = null;

                for (int j_iva = 0; j_iva < ElencoAliquote.Count; j_iva++)
                {
                    if (aliquotaBase == null)
                    {
                        aliquotaBase = ElencoAliquote[j_iva];
                    }
                    // The double rate is cast to decimal, and Contains compares by value, so 22.0
                    // and 22 match.
                    elencoIVeccedenti.Add((decimal)(ElencoAliquote[j_iva].vdAliquota));
                    if (normalMaxProg < ElencoAliquote[j_iva].ProgressivoNelloScontrino)
                    {
                        normalMaxProg = ElencoAliquote[j_iva].ProgressivoNelloScontrino;
                    }
                }

                // Each accumulated rate with no existing record gets a new record, numbered
                // normalMaxProg + j in the order the dictionary yields its keys.
                foreach (decimal keyAliquota in diffOffertePerIvaArticolo.Keys)
                {
                    if (!elencoIVeccedenti.Contains(keyAliquota))
                    {
                        j++;
                        // With no existing records, a template with zero fields is built once.
                        // Progressives then come out negative, e.g. two new rates are numbered −1
                        // and −2, while with existing records up to progressive 3 they would be 4
                        // and 5.
                        if (aliquotaBase == null)
                        {
                            //non ho niente da clonare, mi invento il vuoto, e asegno progressivo scontrino unitario.
                            normalMaxProg = 0;
                            aliquotaBase = new InfoAliquoIva()
                            {
                                fcValid = (byte)'V',
                                vcFiller1 = 0,
                                vcFiller2 = 0,
                                vcL1 = 0,
                                vcL2 = 0,
                                vcRectag = 0x00,
                                vdAliquota = 0,
                                vdImponibile = 0,
                                ProgressivoNelloScontrino = 0
                            };
                        }
                        int progressivo = (normalMaxProg + j);
                        newAliquoteSetForRT.Add(new InfoAliquoIva()
                        {
                            fcValid = (byte)'V',
                            vcFiller1 = aliquotaBase.vcFiller1,
                            vcFiller2 = aliquotaBase.vcFiller2,
                            vcL1 = aliquotaBase.vcL1,
                            vcL2 = aliquotaBase.vcL2,
                            vcRectag = aliquotaBase.vcRectag,
                            vdAliquota = (double)keyAliquota,
                            vdImponibile = (double)diffOffertePerIvaArticolo[keyAliquota],
                            ProgressivoNelloScontrino = (normalMaxProg == 0) ? -1 * progressivo : progressivo //numerazione alternativa (negativa) quando non ci sono aliquote originali
                        });
                    }
                }

                // Existing records come first, in ElencoAliquote order, each passed through
                // MakeClone; the new rates follow.
                foreach (InfoAliquoIva itemAliquotaProtagonistaDotata in ElencoAliquote)
                {
                    elencoIvaCalcolato.Add(UtilityFunctions.CloneExtension.MakeClone(itemAliquotaProtagonistaDotata));
                }

                if (newAliquoteSetForRT.Count > 0)
                    elencoIvaCalcolato.AddRange(newAliquoteSetForRT);

                // Every record's vdImponibile becomes the accumulated total for its rate, or 0
                // when nothing touched that rate, so existing records are recomputed as well.
                // Writing back through the indexer keeps the change whether InfoAliquoIva is a
                // class or a struct.
                for (int i = 0; i < elencoIvaCalcolato.Count; i++)
                {
                    InfoAliquoIva tmpAliquotaIva = elencoIvaCalcolato[i];
                    // The lookup casts the double rate to decimal; two records with the same rate
                    // both receive the full total for that rate.
                    if (diffOffertePerIvaArticolo.ContainsKey((Decimal)tmpAliquotaIva.vdAliquota))
                    {
                        tmpAliquotaIva.vdImponibile = (double)(diffOffertePerIvaArticolo[((Decimal)tmpAliquotaIva.vdAliquota)]);
                        elencoIvaCalcolato[i] = tmpAliquotaIva;
                    }
                    else
                    {
                        tmpAliquotaIva.vdImponibile = 0;
                        elencoIvaCalcolato[i] = tmpAliquotaIva;
                    }
                }
            }
            catch (Exception E)
            {
                // The full exception text, including its stack trace, is appended to the receipt's
                // error list.
                _ElencoErrori.Add(E.ToString());
            }

            // On any exception, the error is added to ElencoErrori and the list is returned as
            // built so far, and it may be partial or empty.
            return elencoIvaCalcolato;
        }

        #endregion metodi_pubblici

        #region propietà_readwrite

        /// <summary>
        /// Header dello scontrino
        /// </summary>
        public SctHeader HeaderScontrino
        {
            get
            {
                return _HeaderScontrino;
            }
            set
            {
                _HeaderScontrino = value;
            }
        }

        /// <summary>
        /// Elenco dei pagamenti
        /// </summary>
        public List<InfoPagamento> ElencoPagamenti
        {
            get
            {
                return _ElencoPagamenti;
            }
            set
            {
                _ElencoPagamenti = value;
            }
        }

        /// <summary>
        /// Elenco degli articoli
        /// </summary>
        public List<Articolo> ElencoArticoli
        {
            get
            {
                return _ElencoArticoli;
            }
            set
            {
                _ElencoArticoli = value;
            }
        }

        /// <summary>
        /// Elenco dei resi
        /// </summary>
        public List<Reso> ElencoResi
        {
            get { return _ElencoResi; }
            set { _ElencoResi = value; }
        }

        /// <summary>
        /// Elenco dei Modificatori di vendita usati nello scontrino
        /// </summary>
        public List<InfoModificatoreManuale> ElencoModificatori
        {
            get
            {
                return _ElencoModificatori;
            }
            set
            {
                _ElencoModificatori = value;
            }
        }

        /// <summary>
        /// Elenco delle tessere cliente nello scontrino
        /// </summary>
        public List<InfoTesseraCliente> ElencoTessere
        {
            get
            {
                return _ElencoTessere;
            }
            set
            {
                _ElencoTessere = value;
            }
        }

        /// <summary>
        /// Elenco delle offerte tradizionali
        /// </summary>
        public List<InfoOffertaTradizionale> ElencoOfferte
        {
            get
            {
                return _ElencoOfferte;
            }
            set
            {
                _ElencoOfferte = value;
            }
        }

        /// <summary>
        /// Elenco dei vuoti
        /// </summary>
        public List<InfoVuoti> ElencoVuoti
        {
            // ElencoVuoti is read both by RicalcolaIVA and by the two deposit totals below.
            get
            {
                return _ElencoVuoti;
            }
            set
            {
                _ElencoVuoti = value;
            }
        }

        /// <summary>
        /// Elenco aliquote iva dello scontrino
        /// </summary>
        public List<InfoAliquoIva> ElencoAliquote
        {
            get
            {
                return _ElencoAliquote;
            }
            set
            {
                _ElencoAliquote = value;
            }
        }

        /// <summary>
        /// Elenco dei coupons prodotti nello scontrino
        /// </summary>
        public List<InfoCoupon> ElencoCoupons
        {
            get { return _ElencoCoupons; }
            set { _ElencoCoupons = value; }
        }


        /// <summary>
        /// Elenco dei subtotali intermedi dello scontrino
        /// </summary>
        public List<InfoSubTotale> ElencoSubtotali
        {
            get { return _ElencoSubtotali; }
            set { _ElencoSubtotali = value; }
        }

        /// <summary>
        /// Elenco dei premi prenotati
        /// </summary>
        public List<InfoPrenotazione> ElencoPrenotazioniPremi
        {
            get { return _ElencoPrenotazioniPremi; }
            set { _ElencoPrenotazioniPremi = value; }
        }

        /// <summary>
        /// Elenco dei premi ritirati
        /// </summary>
        public List<InfoRitiro> ElencoPremiRitirati
        {
            get { return _ElencoPremiRitirati; }
            set { _ElencoPremiRitirati = value; }
        }

        /// <summary>
        /// Elenco Reparti movimentati nello scontrino
        /// </summary>
        public List<Reparto> ElencoReparti
        {
            get
            {
                // There is no backing field: every read calls ElencoRepartiMovimentati again.
                return ElencoRepartiMovimentati();
            }
        }

        /// <summary>
        /// Elenco compattato degli articoli
        /// </summary>
        public List<Articolo> ElencoArticoliCompatto
        {
            // Every read calls ElencoArticoliCompattato again rather than returning a stored list.
            get { return ElencoArticoliCompattato(); }
        }

        /// <summary>
        /// Elenco compattato delle offerte
        /// </summary>
        public List<OFFERTA_SCT> ElencoOfferteCompatto
        {
            get
            {
                // Every read calls ElencoOfferteCompattato again.
                return ElencoOfferteCompattato();
            }
        }

        /// <summary>
        /// Elenco delle chiusure fiscali interne allo scontrino
        /// </summary>
        public List<InfoChiusuraFiscale> ElencoChiusure
        {
            get { return _ElencoChiusure; }
            set { _ElencoChiusure = value; }
        }

        /// <summary>
        /// Elenco promozioni Evoluzioni
        /// </summary>
        public List<InfoEvoPromo> ElencoEvoPromo
        {
            get { return _ElencoEvoPromo; }
            set { _ElencoEvoPromo = value; }
        }

        /// <summary>
        /// Elenco prelievi (valori movimenti valuta)
        /// </summary>
        public List<InfoPrelievoVersamento> ElencoPrelievi
        {
            get { return _ElencoPrelievi; }
            set { _ElencoPrelievi = value; }
        }

        /// <summary>
        /// Elenco versamenti (valori movimenti valuta)
        /// </summary>
        public List<InfoPrelievoVersamento> ElencoVersamenti
        {
            get { return _ElencoVersamenti; }
            set { _ElencoVersamenti = value; }
        }

        /// <summary>
        /// Informazioni sul cassetto registrate nello scontrino
        /// </summary>
        public List<InfoCassetto> ElencoTagCassetto
        {
            get { return _ElencoTagCassetto; }
            set { _ElencoTagCassetto = value; }
        }

        /// <summary>
        /// Trailer dello scontrino
        /// </summary>
        public InfoTrailer TrailerScontrino
        {
            get { return _TrailerScontrino; }
            set { _TrailerScontrino = value; }
        }

        /// <summary>
        /// Elenco degli errori durante la lettura dello scontrino con with FR
        /// </summary>
        public List<String> ElencoErrori
        {
            // RicalcolaIVA adds to the backing field _ElencoErrori directly, so replacing the list
            // here changes where its errors go.
            get { return _ElencoErrori; }
            set { _ElencoErrori = value; }
        }

        /// <summary>
        /// Elenco dei cambi di operatore per il solo scontrino analizzato
        /// </summary>
        public List<CODE_SCT> ElencoOperatori
        {
            get { return _ElencoOperatori; }
            set { _ElencoOperatori = value; }
        }

        /// <summary>
        /// Elenco delle string entry dello scontrino
        /// </summary>
        public List<InfoStringEntry> ElencoStringEntry
        {
            get { return _ElencoStringEntry; }
            set { _ElencoStringEntry = value; }
        }

        /// <summary>
        /// Elenco delle segnalazioni di Reboot di cassa
        /// </summary>
        public List<InfoReboot> ElencoReboot
        {
            get { return _ElencoReboot; }
            set { _ElencoReboot = value; }
        }



        /// <summary>
        /// Elenco delle segnalazioni di Warning: non significano che lo scontrino è da considerarsi non sufficiente
        /// al calcolo del passo successivo del consolidamento.
        /// </summary>
        public List<String> ElencoWarning
        {
            get { return _ElencoWarning; }
            set { _ElencoWarning = value; }
        }

        /// <summary>
        /// Elenco dei record BAPDATA1
        /// </summary>
        public List<InfoBAPDATA1> ElencoBAPDATA1
        {
            get { return _ElencoBAPDATA1; }
            set { _ElencoBAPDATA1 = value; }
        }

        /// <summary>
        /// Elenco dei record BAPDATA2
        /// </summary>
        public List<InfoBAPDATA2> ElencoBAPDATA2
        {
            // RicalcolaIVA reads these records for the ARTICOLO_CESTO basket split.
            get { return _ElencoBAPDATA2; }
            set { _ElencoBAPDATA2 = value; }
        }

        /// <summary>
        /// Elenco come da input
        /// </summary>
        public List<InfoAUTOCERTIFICAZIONE> ElencoAutocertificazione
        {
            get { return _ElencoAutocertificazione; }
            set { _ElencoAutocertificazione = value; }
        }

        /// <summary>
        /// Dati fidelity dello scontrino
        /// </summary>
        public InfoFidelity FidelityScontrino
        {
            get { return _FidelityScontrino; }
            set { _FidelityScontrino = value; }
        }

        /// <summary>
        /// Elenco dei Prestiti di Diritti aggregati (per modificatore e plu)
        /// </summary>
        public List<InfoPrestitoDiritti> ElencoPrestitiDiritti
        {
            get { return _ElencoPrestitiDiritti; }
            set { _ElencoPrestitiDiritti = value; }
        }

        /// <summary>
        /// Elenco dei ritiri di diritti aggregati (per modificatore)
        /// </summary>
        public List<InfoRiriroDiritti> ElencoRitiroDiritti
        {
            get { return _ElencoRitiroDiritti; }
            set { _ElencoRitiroDiritti = value; }
        }

        /// <summary>
        /// Elenco dei signon, se ripetuto inaspettatamente segnala il crash della cassa durante l'utilizzo
        /// </summary>
        public List<InfoSignON> ElencoSignOn
        {
            get { return _ElencoSignOn; }
            set { _ElencoSignOn = value; }
        }

        /// <summary>
        /// Elenco dei Rapporti Cassiere, se presenti
        /// </summary>
        public List<InfoRapportoCassiere> ElencoRapportoCassiere
        {
            get { return _ElencoRapportoCassiere; }
            set { _ElencoRapportoCassiere = value; }
        }

        /// <summary>
        /// RicalcolaIVA returns its result and does not assign this property; a caller has to store
        /// the result here.
        /// </summary>
        public List<InfoAliquoIva> ElencoAliquoteRicalcolate
        {
            get { return _ElencoAliquoteRicalcolate; }
            set { _ElencoAliquoteRicalcolate = value; }
        }

        #region RegistratoreTelematico

        /// <summary>
        /// Info sui documenti collegati
        /// </summary>
        public InfoRTLinkedDoc RTDatiLinkedDoc
        {
            get
            {
                return _RTDatiLinkedDoc;
            }
            set
            {
                _RTDatiLinkedDoc = value;
            }
        }

        /// <summary>
        /// Info sulla trasmissione
        /// </summary>
        public InfoRTTelematic RTDatiTelematicInfo
        {
            get
            {
                return _RTDatiTelematicInfo;
            }
            set
            {
                _RTDatiTelematicInfo = value;
            }
        }

        public InfoRTDailyCounters RTDatiDailyCounters
        {
            get
            {
                return _RTDatiDailyCounters;
            }
            set
            {
                _RTDatiDailyCounters = value;
            }
        }

        public InfoRTFileStatus RTDatiFileStatus
        {
            get
            {
                return _RTDatiFileStatus;
            }
            set
            {
                _RTDatiFileStatus = value;
            }
        }

        public List<InfoRTVatStatus> ElencoRTVatStatus
        {
            get
            {
                return _ElencoRTVatStatus;
            }
            set
            {
                _ElencoRTVatStatus = value;
            }
        }

        #endregion RegistratoreTelematico
        #endregion propietà_readwrite

        #region propietà_readonly
        /// <summary>
        /// Restituisce il numero dei pezzi venduti nello scontrino (memorizzato sul Trailer)
        /// </summary>
        public int ContatorePezzi
        {
            // The count stored in the trailer is returned as is, not counted from the articles.
            get { return (int)_TrailerScontrino.vulContPezzi; }
        }

        /// <summary>
        /// Restituisce il totale dello scontrino (memorizzato sul Trailer)
        /// </summary>
        public double TotaleScontrino
        {
            get { return _TrailerScontrino.vdTotal; }
        }

        /// <summary>
        /// Restituisce la data/ora di inizio scontrino (tratta dal'header)
        /// </summary>
        public DateTime DataOraInizioScontrino
        {
            get
            {
                try
                {
                    // The header stores the year as an offset from 2000 and the month as 0–11,
                    // hence the +2000 and +1; a combination DateTime rejects yields
                    // DateTime.MinValue.
                    return new DateTime(HeaderScontrino.vcYear + 2000,
                        HeaderScontrino.vcMonth + 1,
                        HeaderScontrino.vcDay,
                        HeaderScontrino.vcHour,
                        HeaderScontrino.vcMinute,
                        HeaderScontrino.vcSecond);
                }
                catch
                {
                    return DateTime.MinValue;
                }
            }
        }

        /// <summary>
        /// Restituisce la data/ora di fine scontrino (tratta dal trailer)
        /// </summary>
        public DateTime DataOraFineScontrino
        {
            get
            {
                try
                {
                    // Same conversion as the start time, using the trailer's fields; an invalid
                    // combination also yields DateTime.MinValue.
                    return new DateTime(TrailerScontrino.vcYear + 2000,
                        TrailerScontrino.vcMonth + 1,
                        TrailerScontrino.vcDay,
                        TrailerScontrino.vcHour,
                        TrailerScontrino.vcMinute,
                        TrailerScontrino.vcSecond);
                }
                catch
                {
                    return DateTime.MinValue;
                }
            }
        }

        /// <summary>
        /// Restituisce il totale di tutti gli articoli venduti nello scontrino
        /// </summary>
        public double ValoreTotaleArticoli
        {
            get
            {
                double totaleArticoli = 0;
                foreach (Articolo itemSale in _ElencoArticoli)
                {
                    if (itemSale.Validita == 'V') //ready for calculation
                    {
                        // Only the net sale price of each valid article is accumulated into
                        // totaleArticoli through CommonDefine.SommaDouble.
                        totaleArticoli = CommonDefine.SommaDouble(totaleArticoli,
                            itemSale.PrezzoNettoDiVendita);
                        CommonDefine.SommaDouble(totaleArticoli,
                            itemSale.PrezzoEffettivoPlu * itemSale.Quantita);
                    }
                }
                return totaleArticoli;
            }
        }

        /// <summary>
        /// Restituisce il totale dei resi nello scontrino
        /// </summary>
        public double ValoreTotaleResi
        {
            get
            {
                double totaleResi = 0;
                foreach (Reso itemReso in _ElencoResi)
                {
                    if (itemReso.Validita == 'V') //ready for calculation
                    {
                        // Plain double arithmetic with no rounding, over returns with Validita
                        // 'V'.
                        totaleResi += itemReso.Prezzo * itemReso.Quantita;
                    }
                }
                return totaleResi;
            }
        }

        /// <summary>
        /// Restituisce il totale ps dei vuoti dello scontrino
        /// </summary>
        public double ValoreTotaleVuoti
        {
            get
            {
                double totaleVuoti = 0;
                foreach (InfoVuoti itemVuoti in _ElencoVuoti)
                {
                    if (itemVuoti.fcValid == 'V') //CHECK VALIDITY
                    {
                        // The preset sign is inverted and the running sum is rounded to 9 decimals
                        // at each step, e.g. presets −0.10 and −0.25 give 0.35.
                        totaleVuoti = Math.Round(totaleVuoti + (-1 * itemVuoti.vdPreset), 9);
                    }
                }
                return totaleVuoti;
            }
        }

        /// <summary>
        /// Restituisce il totale dei soli vuoti entranti dello scontrino
        /// </summary>
        public double ValoreTotaleDeiSoliVuotiEntranti
        {
            get
            {
                double totaleVuoti = 0;
                foreach (InfoVuoti itemVuoti in _ElencoVuoti)
                {
                    // Only valid deposits with a negative preset count, and the sum stays
                    // negative, e.g. −0.10 and −0.25 give −0.35.
                    if (itemVuoti.fcValid == 'V' && (decimal)itemVuoti.vdPreset < decimal.Zero) //CHECK VALIDITY and ENTRANTI
                    {
                        totaleVuoti = Math.Round(totaleVuoti + itemVuoti.vdPreset, 9);
                    }
                }
                return totaleVuoti;
            }
        }

        /// <summary>
        /// Elenco delle promozioni Evoluzioni accorpate
        /// </summary>
        public List<EvoPromoAccorpate> ElencoEvoPromoAccorpate
        {
            get
            {
                // AccorpaEvoPromo's log message is discarded, and the grouping is recomputed on
                // every read.
                string dummyLogMessage = string.Empty;
                return AccorpaEvoPromo(out dummyLogMessage);
            }
        }

        /// <summary>
        /// Contiene il numero progressivo dello scontrino in elaborazione
        /// </summary>
        public int idProgressivoScontrino
        {
            get { return HeaderScontrino.vulProgScontrino; }
        }

        /// <summary>
        /// Contiene il codice del negozio dello scontrino in elaborazione
        /// </summary>
        public String Negozio
        {
            get { return ConvertiCharArrayToString(HeaderScontrino.acStoreNum); }
        }

        /// <summary>
        /// Contiene il numero della cassa dello scontrino in elaborazione
        /// </summary>
        public int Cassa
        {
            // Convert.ToInt32 throws when the warehouse characters do not form an integer.
            get { return Convert.ToInt32(ConvertiCharArrayToString(HeaderScontrino.acWarehouseNum)); }
        }

        /// <summary>
        /// Restituisce il numero di bollini regalati dallo scontrino
        /// </summary>
        public int TotaleBolliniJolly
        {
            get
            {
                int totaleBolliniStemmati = 0;
                foreach (Articolo itemArticolo in _ElencoArticoli)
                {
                    if (itemArticolo.Validita == 'V') //ready for calculation
                    {
                        // Sums BolliniRegalati over articles with Validita 'V'.
                        totaleBolliniStemmati += itemArticolo.BolliniRegalati;
                    }
                }
                return totaleBolliniStemmati;
            }
        }

        /// <summary>
        /// Restituisce il numero di bollini spesi dallo scontrino
        /// </summary>
        public int TotaleBolliniSpesi
        {
            get
            {
                int totaleBolliniSpesi = 0;
                foreach (Articolo itemArticolo in _ElencoArticoli)
                {
                    if (itemArticolo.Validita == 'V') //ready for calculation
                    {
                        // Sums BolliniSpesi over articles with Validita 'V'.
                        totaleBolliniSpesi += itemArticolo.BolliniSpesi;
                    }
                }
                return totaleBolliniSpesi;
            }
        }

        /// <summary>
        /// Restituisce il numero di bollini spesi in offerte
        /// </summary>
        public int TotaleBolliniDaOfferte
        {
            get
            {
                int totaleBolliniSpesi = 0;
                foreach (InfoOffertaTradizionale itemOfferta in _ElencoOfferte)
                {
                    if (itemOfferta.fcValid == 'V') //ready for calculation
                    {
                        // Only valid offers with a flat or percentage discount effect count;
                        // vdAmount is negated and the int cast truncates toward zero, e.g. −3.7
                        // counts as 3.
                        if (itemOfferta.vsCodiceEffetto == (Int16)TipoOffertaTradizionaleEffetto.SCONTOFORFAIT
                            || itemOfferta.vsCodiceEffetto == (Int16)TipoOffertaTradizionaleEffetto.SCONTOPERCENTUALE)
                        {
                            totaleBolliniSpesi += (int)-itemOfferta.vdAmount;
                        }
                    }
                }
                return totaleBolliniSpesi;
            }
        }

        /// <summary>
        /// Restituisce informazioni sull'arrotondamento al totale scontrino
        /// </summary>
        public InfoScontoArrotondamento InfoScontoArrotondamento
        {
            get { return _InfoScontoArrotondamento; }
        }
        #endregion propietà_readonly

        public override bool Equals(object obj)
        {
            bool _retVal = false;
            ScontrinoWithFRW2 tmpObj = (ScontrinoWithFRW2)obj;
            if (this.idProgressivoScontrino == tmpObj.idProgressivoScontrino &&
                this.Negozio == tmpObj.Negozio &&
                this.Cassa == tmpObj.Cassa &&
                this.DataOraInizioScontrino == tmpObj.DataOraInizioScontrino &&
                this.DataOraFineScontrino == tmpObj.DataOraFineScontrino)
            {
                _retVal = true;
            }
            return _retVal;
        }

        /// <summary>
        /// The hash uses the same fields as Equals, but the dates go through ToLongDateString, so
        /// times of day are left out; receipts that Equals treats as equal still get equal hashes.
        /// </summary>
        public override int GetHashCode()
        {
            return (this.idProgressivoScontrino.ToString()
                + this.Negozio
                + this.Cassa.ToString()
                + this.DataOraInizioScontrino.ToLongDateString()
                + this.DataOraFineScontrino.ToLongDateString()).GetHashCode();
        }

        #region classi interne

        /// <summary>
        /// Coupon spread settings parsed from '|'-separated BAPDATA2 data: field 5 is the effect, 6
        /// the affected item codes, 8 and 9 flags, 10 excluded departments, 11 excluded articles
        /// and 12 the optional algorithm.
        /// </summary>
        struct datiSpalmaturaEvoCoupon
        {
            public String EffettoSconto
            {
                get { return _EffettoSconto; }
                set { _EffettoSconto = value; }
            }

            public Boolean EscludiArticoliScontati
            {
                get { return _EscludiArticoliScontati; }
                set { _EscludiArticoliScontati = value; }
            }

            public Boolean AgisciSoloSuScontabiliSubtot
            {
                get { return _AgisciSoloSuScontabiliSubtot; }
                set { _AgisciSoloSuScontabiliSubtot = value; }
            }

            public List<String> CodiciItemAffetti
            {
                get { return _CodiciItemAffetti; }
                set { _CodiciItemAffetti = value; }
            }

            public List<String> CodiceRepartiEsclusi
            {
                get { return _CodiceRepartiEsclusi; }
                set { _CodiceRepartiEsclusi = value; }
            }

            public List<String> CodiciArticoliEsclusi
            {
                get { return _CodiciArticoliEsclusi; }
                set { _CodiciArticoliEsclusi = value; }
            }

            public String Algoritmo
            {
                get { return _Algoritmo; }
                set { _Algoritmo = value; }
            }

            #region membri_privati

            private String _EffettoSconto;
            private Boolean _EscludiArticoliScontati;
            private Boolean _AgisciSoloSuScontabiliSubtot;
            private List<String> _CodiciItemAffetti;
            private List<String> _CodiceRepartiEsclusi;
            private List<String> _CodiciArticoliEsclusi;
            private String _Algoritmo;
            #endregion membri_privati

            #region metodi_privati

            private static String EffettoScontoCoupon(String dati)
            {
                // Field 5 is returned as is; data with fewer than six fields makes the index throw
                // IndexOutOfRangeException.
                return dati.Split(new char[] { '|' })[5];
            }

            private static String[] ElencoCodiciItemAffetti(String dati)
            {
                // Field 6 is split on ',', each code is trimmed and blank codes are dropped, e.g.
                // "A, ,B " gives "A" and "B".
                List<String> availableItems = new List<string>(dati.Split(new char[] { '|' })[6].Split(new char[] { ',' }));
                List<String> elenco = new List<String>();
                for (Int32 i = 0; i < availableItems.Count; i++)
                {
                    if (!String.IsNullOrEmpty(availableItems[i].Trim()))
                    {
                        elenco.Add(availableItems[i].Trim());
                    }

                }
                return elenco.ToArray();
            }

            private static Boolean FlagEscludiArticoliScontati(String dati)
            {
                // The flag is true only when field 8 is exactly "1"; "01" or " 1" count as false.
                if (dati.Split(new char[] { '|' })[8] == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }

            private static Boolean FlagAgisciSoloSuScontabiliSubtot(String dati)
            {
                // Same rule for field 9: only the exact text "1" is true.
                if (dati.Split(new char[] { '|' })[9] == "1")
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }

            private static String[] ElencoCodiciRepartiEsclusi(String dati)
            {
                // Field 10 is split on ',', trimmed and stripped of blanks, as for the affected
                // items.
                List<String> availableSESs = new List<string>(dati.Split(new char[] { '|' })[10].Split(new char[] { ',' }));
                List<String> elenco = new List<String>();
                for (Int32 i = 0; i < availableSESs.Count; i++)
                {
                    if (!String.IsNullOrEmpty(availableSESs[i].Trim()))
                    {
                        elenco.Add(availableSESs[i].Trim());
                    }

                }
                return elenco.ToArray();
            }

            private static String[] ElencoCodiciArticoliEsclusi(String dati)
            {
                // Field 11 follows the same split, trim and blank-removal steps.
                List<String> availableSESs = new List<string>(dati.Split(new char[] { '|' })[11].Split(new char[] { ',' }));
                List<String> elenco = new List<String>();
                for (Int32 i = 0; i < availableSESs.Count; i++)
                {
                    if (!String.IsNullOrEmpty(availableSESs[i].Trim()))
                    {
                        elenco.Add(availableSESs[i].Trim());
                    }

                }
                return elenco.ToArray();
            }

            private static String AlgoritmoCoupon(String dati)
            {
                String algSca = String.Empty;
                String[] subDati = dati.Split(new char[] { '|' });
                // Unlike the other fields, the algorithm is optional: with fewer than 13 fields
                // the result is an empty string rather than an exception.
                if (subDati.Length >= 13)
                {
                    algSca = subDati[12];
                }
                return algSca;
            }

            #endregion metodi_privati

            #region costruttori

            /// <summary>
            /// Every field is parsed from modif2.stringaDati, each helper splitting the string
            /// again on its own.
            /// </summary>
            public datiSpalmaturaEvoCoupon(InfoModificatoreManuale modif1, InfoBAPDATA2 modif2)
            {
                _EffettoSconto = ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.EffettoScontoCoupon(modif2.stringaDati);
                this._CodiciItemAffetti = new List<string>(
                    ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.ElencoCodiciItemAffetti(modif2.stringaDati)
                    );
                _EscludiArticoliScontati = ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.FlagEscludiArticoliScontati(modif2.stringaDati);
                _AgisciSoloSuScontabiliSubtot = ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.FlagAgisciSoloSuScontabiliSubtot(modif2.stringaDati);
                this._CodiceRepartiEsclusi = new List<string>(
                    ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.ElencoCodiciRepartiEsclusi(modif2.stringaDati)
                    );
                this._CodiciArticoliEsclusi = new List<string>(
                    ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.ElencoCodiciArticoliEsclusi(modif2.stringaDati)
                    );
                _Algoritmo = ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.AlgoritmoCoupon(modif2.stringaDati);
            }
            #endregion costruttori

            #region MetodiPubblici

            //metodo usato per aggiungere i vari plu 
            public void aggiungiDati(InfoBAPDATA2 modif2)
            {
                // Appends the item codes, excluded departments and excluded articles of another
                // record, keeping duplicates; the effect, flags and algorithm stay as set by the
                // constructor. It needs a struct built by the constructor, since a default struct
                // has null lists.
                this._CodiciItemAffetti.AddRange(new List<string>(
                    ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.ElencoCodiciItemAffetti(modif2.stringaDati)));

                this._CodiceRepartiEsclusi.AddRange(new List<string>(
                    ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.ElencoCodiciRepartiEsclusi(modif2.stringaDati)));

                this._CodiciArticoliEsclusi.AddRange(new List<string>(
                    ScontrinoWithFRW2.datiSpalmaturaEvoCoupon.ElencoCodiciArticoliEsclusi(modif2.stringaDati)));
            }

            #endregion MetodiPubblici
        }
        #endregion classi interne
    }
}
