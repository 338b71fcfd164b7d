/*
 * Spreads receipt-level price modifiers (item discounts and surcharges, subtotal discounts and
 * surcharges, and coupon discounts) onto the individual articles and returns they apply to, and
 * offers read-only aggregations of the consolidated lines. SpalmaModificatoriSuArticolo and
 * SpalmaModificatoriSubtotale both read _ElencoModificatori and write back into the Articolo and
 * Reso objects in _ElencoArticoli and _ElencoResi, so the net prices they leave are the inputs of
 * any later pass. The coupon path uses ProgressivoSctUltimoAlgoritmo to find how far down the
 * receipt a coupon reaches and CalcolaValoreScontabileCoupon to find the base it is spread over.
 * Each spreading method returns 0 on success or -1 after appending a message to _ElencoErrori, and
 * keeps going through the other modifiers even when one is out of balance. The public methods sum
 * valid lines by PLU, offer code or department, group EvoPromo packets, and append drawer tags.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Xml.Serialization;
using System.Xml.Schema;
using LibUtilitySct; 

namespace ConsolidatoreLightFMW2
{        
    public partial class ScontrinoWithFRW2
    {        
        #region SPALMA MODIFICATORI

        /// <summary>
        /// Applies each valid item-level modifier to the one article or return it points at and
        /// then checks that the amounts applied add up to the modifiers' total. Returns 0 when
        /// every amount balances, or -1 when the totals differ or an exception is thrown.
        /// </summary>
        private int SpalmaModificatoriSuArticolo()
        {
            int Ret = 0;
            // Holds only the item-level modifiers that pass both filters below. The second loop
            // applies the same filters to compute the expected total the spread amounts are
            // checked against.
            List<MODIFIER_SCT> lstMod = new List<MODIFIER_SCT>();
            for (int i = 0; i < _ElencoModificatori.Count; i++)
            {
                // Only the four article-level types (amount and percent discount, amount and
                // percent surcharge) are handled here. Subtotal types are left to
                // SpalmaModificatoriSubtotale.
                if (_ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoAmmontareArticolo || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoPercentualeArticolo || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazionePercentualeArticolo || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazioneAmmontareArticolo)
                {
                    // A modifier counts only when it is marked 'V' and has a positive
                    // vulItemPointer. The line it is applied to is found through
                    // vulPrevItemPointer, not through this field.
                    if (_ElencoModificatori[i].fcValid == 'V' && _ElencoModificatori[i].vulItemPointer > 0)
                    {
                        lstMod.Add((MODIFIER_SCT)_ElencoModificatori[i]);
                    }
                }
            }

            // Sums the same modifiers, rounded to cents, so the expected total uses the same
            // rounding as the amounts applied below.
            decimal totaleModificatori = 0;
            for (int i = 0; i < _ElencoModificatori.Count; i++)
            {
                if (_ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoAmmontareArticolo || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoPercentualeArticolo || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazionePercentualeArticolo || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazioneAmmontareArticolo)
                {
                    if (_ElencoModificatori[i].fcValid == 'V' && _ElencoModificatori[i].vulItemPointer > 0)
                    {
                        totaleModificatori += (decimal)Math.Round(_ElencoModificatori[i].vdResult, 2);
                    }
                }
            }
            // Negated so it has the same sign as dScontiSpalmati, which adds up -1 * sctRig. For
            // example, a discount of vdResult -1.50 gives an expected total of 1.50.
            totaleModificatori = Math.Round(-1 * totaleModificatori, 9);

            // Running total of applied amounts with the sign flipped. It must equal
            // totaleModificatori at the end or an error is logged.
            decimal dScontiSpalmati = 0;
            try
            {
                foreach (MODIFIER_SCT Rig in lstMod)
                {
                    // The modifier amount in cents. It is negative for a discount and positive for
                    // a surcharge, and the same value is used for both price and counters.
                    decimal sctRig = (decimal)Math.Round(Rig.vdResult, 2);
                    Articolo artSct = null;
                    // Only the first valid article whose receipt position equals the modifier's
                    // vulPrevItemPointer gets the amount. If no article matches, nothing is added
                    // to dScontiSpalmati for the article.
                    foreach (Articolo art in _ElencoArticoli)
                    {
                        if (art.ProgressivoNelloScontrino == Rig.vulPrevItemPointer && art.Validita == 'V')
                        {
                            artSct = art;
                            break;
                        }

                    }
                    if (artSct != null)
                    {
                        // The amount is added to the article's net price rounded to cents. For
                        // example, 10.00 with a sctRig of -1.50 becomes 8.50.
                        artSct.PrezzoNettoDiVendita = (double)((decimal)Math.Round(artSct.PrezzoNettoDiVendita, 2) + sctRig);
                        // Records 1.50 for the example above, so that discount balances against
                        // totaleModificatori.
                        dScontiSpalmati += -1 * sctRig;

                        //spalmo anche su immagini
                        if (!artSct.ElencoModificatoriApplicati.ContainsKey(ConvertiCharArrayToString(Rig.acCode)))
                        { artSct.ElencoModificatoriApplicati.Add(ConvertiCharArrayToString(Rig.acCode), 0); }

                        // Keeps a per-article total for each modifier code, with the sign flipped
                        // like dScontiSpalmati, so one article can carry several modifiers side by
                        // side.
                        artSct.ElencoModificatoriApplicati[ConvertiCharArrayToString(Rig.acCode)] += -1 * sctRig;


                        //sistemo valore sconti al plu
                        switch ((Tipi_modificatore)Rig.vsType)
                        {
                            // For surcharges the positive sctRig is added to the manual surcharge
                            // value. The count grows by the modifier's vdQty converted to int.
                            case Tipi_modificatore.MaggiorazioneAmmontareArticolo:
                            case Tipi_modificatore.MaggiorazionePercentualeArticolo:
                                // Surcharge value is based on the current surcharge value, so
                                // the previous surcharge is accumulated.
                                artSct.ValoreMaggiorazioniManuali = (double)((decimal)Math.Round(artSct.ValoreMaggiorazioniManuali, 2) + sctRig);
                                artSct.NumeroMaggiorazioniManualiApplicate += Convert.ToInt32(Rig.vdQty);
                                break;
                            // Discounts add -1 * sctRig, so a discount of -1.50 raises
                            // ValoreScontiMauali by 1.50.
                            default:
                                artSct.ValoreScontiMauali = (double)((decimal)Math.Round(artSct.ValoreScontiMauali, 2) + -1 * sctRig);
                                artSct.NumScontiManualiApplicati += Convert.ToInt32(Rig.vdQty);
                                break;
                        }

                        // The whole quantity of an article that got any item modifier is marked as
                        // discounted.
                        artSct.QuantitaScontata = artSct.Quantita;


                    }



                    // The same modifier is also looked up among valid returns at the same receipt
                    // position. A match there adds to dScontiSpalmati a second time, independently
                    // of the article match above.
                    Reso resoSct = null;
                    foreach (Reso rs in _ElencoResi)
                    {
                        if (rs.ProgressivoNelloScontrino == Rig.vulPrevItemPointer && rs.Validita == 'V')
                        {
                            resoSct = rs;
                            break;
                        }
                    }

                    if (resoSct != null)
                    {
                        // A single-unit return has its price changed directly. Here sctRig is
                        // subtracted, so Prezzo 10.00 with sctRig -1.50 becomes 11.50.
                        if (resoSct.Quantita == 1)
                        {
                            // Opposite sign to the article branch: the price moves by -sctRig, not
                            // +sctRig.
                            resoSct.Prezzo = (double)((decimal)Math.Round(resoSct.Prezzo, 2) - sctRig);
                            dScontiSpalmati += -1 * sctRig;

                            //spalmo anche su immagini
                            if (!resoSct.ElencoModificatoriApplicati.ContainsKey(ConvertiCharArrayToString(Rig.acCode)))
                            { resoSct.ElencoModificatoriApplicati.Add(ConvertiCharArrayToString(Rig.acCode), 0); }

                            resoSct.ElencoModificatoriApplicati[ConvertiCharArrayToString(Rig.acCode)] += -1 * sctRig;

                            //sistemo valore sconti al plu
                            switch ((Tipi_modificatore)Rig.vsType)
                            {
                                case Tipi_modificatore.MaggiorazioneAmmontareArticolo:
                                case Tipi_modificatore.MaggiorazionePercentualeArticolo:
                                    // In the single-unit return branch, surcharges add -sctRig to
                                    // the surcharge value, the reverse of the article branch.
                                    resoSct.ValoreMaggiorazioniManuali = (double)((decimal)Math.Round(resoSct.ValoreMaggiorazioniManuali, 2) + -1 * sctRig);
                                    resoSct.NumeroMaggiorazioniManualiApplicate += Convert.ToInt32(Rig.vdQty);
                                    break;
                                default:
                                    // In the single-unit return branch, discounts add sctRig to
                                    // the discount value, the reverse of the article branch.
                                    resoSct.ValoreScontiMauali = (double)((decimal)Math.Round(resoSct.ValoreScontiMauali, 2) + sctRig);
                                    resoSct.NumScontiManualiApplicati += Convert.ToInt32(Rig.vdQty);
                                    break;
                            }
                        }
                        else
                        {
                            // A multi-unit return is changed through its line total and then
                            // turned back into a unit price. A quantity of zero is skipped, which
                            // avoids a division by zero.
                            if (resoSct.Quantita != 0)
                            {
                                // Example: Prezzo 3.00 × Quantita 3 = 9.00. With sctRig -1.00 the
                                // total becomes 10.00, and the new unit price is 10.00 / 3, stored
                                // without rounding.
                                decimal dtotalePlu = Math.Round((decimal)resoSct.Prezzo * (decimal)resoSct.Quantita, 2);
                                dtotalePlu -= sctRig;
                                resoSct.Prezzo = (double)(dtotalePlu / (decimal)resoSct.Quantita);
                                dScontiSpalmati += -1 * sctRig;

                                //spalmo anche su immagini
                                if (!resoSct.ElencoModificatoriApplicati.ContainsKey(ConvertiCharArrayToString(Rig.acCode)))
                                { resoSct.ElencoModificatoriApplicati.Add(ConvertiCharArrayToString(Rig.acCode), 0); }

                                resoSct.ElencoModificatoriApplicati[ConvertiCharArrayToString(Rig.acCode)] += -1 * sctRig;

                                //sistemo valore sconti al plu
                                switch ((Tipi_modificatore)Rig.vsType)
                                {
                                    case Tipi_modificatore.MaggiorazioneAmmontareArticolo:
                                    case Tipi_modificatore.MaggiorazionePercentualeArticolo:
                                        // In the multi-unit return branch, surcharges add sctRig
                                        // as the article branch does, unlike the single-unit
                                        // return branch above.
                                        resoSct.ValoreMaggiorazioniManuali = (double)((decimal)Math.Round(resoSct.ValoreMaggiorazioniManuali, 2) + sctRig);
                                        resoSct.NumeroMaggiorazioniManualiApplicate += Convert.ToInt32(Rig.vdQty);
                                        break;
                                    default:
                                        resoSct.ValoreScontiMauali = (double)((decimal)Math.Round(resoSct.ValoreScontiMauali, 2) + -1 * sctRig);
                                        resoSct.NumScontiManualiApplicati += Convert.ToInt32(Rig.vdQty);
                                        break;
                                }

                            }
                        }
                    }
                }

                // Any difference between spread amounts and the expected total is reported,
                // whether an excess or a shortfall.
                if (dScontiSpalmati -totaleModificatori != 0)
                {
                    Ret = -1;
                    // The message shows both totals with two decimals so the imbalance can be read
                    // from the error list.
                    _ElencoErrori.Add("SpalmaModificatoriSuArticolo - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + totaleModificatori.ToString("#0.00") + "\r\nTotale sconti spalmati: " + dScontiSpalmati.ToString("#0.00"));
                }
            }
            catch (Exception ex)
            {
                // Prices and counters already changed before the exception keep their new values.
                // Only the return code and the error list report the failure.
                Ret = -1;
                _ElencoErrori.Add(ex.ToString());
            }
            return Ret;
        }

        /// <summary>
        /// Returns the highest receipt position of a coupon comment line that directly follows a
        /// valid percent subtotal discount whose decoded algorithm equals Algoritmo. Returns 0 when
        /// there is none. For example, discounts at 5 and 12 followed by comments at 6 and 13 that
        /// both carry the same algorithm give 13.
        /// </summary>
        private int ProgressivoSctUltimoAlgoritmo(string Algoritmo)
        {
            int CurrentProgr = 0;
            for (int i = 0; i < _ElencoModificatori.Count; i++)
            {
                if (_ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoPercentualeSubtotale && _ElencoModificatori[i].fcValid == 'V')
                {
                    for (int j = 0; j < _ElencoBAPDATA2.Count; j++)
                    {
                        // Only coupon comment entries are considered. The check below requires the
                        // comment to sit exactly one position after the discount.
                        if (_ElencoBAPDATA2[j].vusTipo == COMMENTO_SCONTO_COUPON)
                        {
                            InfoBAPDATA2 adata = _ElencoBAPDATA2[j];
                            if (adata.ProgressivoNelloScontrino == (_ElencoModificatori[i].ProgressivoNelloScontrino + 1) && _ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoPercentualeSubtotale && adata.vusTipo == COMMENTO_SCONTO_COUPON && _ElencoModificatori[i].fcValid == 'V')
                            {
                                // The coupon data is decoded from the discount and its first
                                // comment only, so it is compared on that first comment's
                                // algorithm.
                                ScontrinoWithFRW2.datiSpalmaturaEvoCoupon datiSetForSpalma = new ScontrinoWithFRW2.datiSpalmaturaEvoCoupon(_ElencoModificatori[i], adata);
                                if (datiSetForSpalma.Algoritmo == Algoritmo && adata.ProgressivoNelloScontrino > CurrentProgr)
                                {
                                    CurrentProgr = adata.ProgressivoNelloScontrino;
                                }
                                // Stops after the first matching comment for this discount,
                                // whether or not its algorithm matched.
                                break;
                            }
                        }
                    }
                }
            }
            return CurrentProgr;
        }

        /// <summary>
        /// Adds up the current net price of every valid, positively priced article located before
        /// ProgressivoNelloScontrino that the coupon applies to, and returns the same articles in
        /// datiAffetti. The caller uses the sum as the base for proportional spreading.
        /// </summary>
        private decimal CalcolaValoreScontabileCoupon(ScontrinoWithFRW2.datiSpalmaturaEvoCoupon datiPerSpalmatura, int ProgressivoNelloScontrino, out List<Articolo> datiAffetti)
        {
            decimal Retvalue = 0;

            // Always reset, so the caller gets an empty list when no article qualifies and the
            // return value is 0.
            datiAffetti = new List<Articolo>();
            switch (datiPerSpalmatura.EffettoSconto)
            {
                // Article effect: the article's PLU must be in CodiciItemAffetti, and the PLU and
                // department exclusion lists still apply.
                case (COUPON_EFFETTO_ARTICOLO): //AGISCE SU QUESTI ARTICOLI
                    for (int i = 0; i < _ElencoArticoli.Count; i++)
                    {
                        Articolo art = _ElencoArticoli[i];
                        if (art.Validita == 'V' && art.PrezzoPrimario > 0 && art.ProgressivoNelloScontrino < ProgressivoNelloScontrino)
                        {
                            if (datiPerSpalmatura.CodiciItemAffetti.Contains(art.CodicePlu) && (!datiPerSpalmatura.CodiciArticoliEsclusi.Contains(art.CodicePlu)) && (!datiPerSpalmatura.CodiceRepartiEsclusi.Contains(art.Reparto)))
                            {
                                // When the coupon is limited to subtotal-discountable items, only
                                // articles with ScontabileSubtotale equal to 1 or 49 are counted.
                                if (!datiPerSpalmatura.AgisciSoloSuScontabiliSubtot)
                                {
                                    // The net price is added unrounded, unlike the cent-rounded
                                    // totals used in SpalmaModificatoriSubtotale.
                                    Retvalue += (decimal)art.PrezzoNettoDiVendita;
                                    datiAffetti.Add(art);
                                }
                                else
                                {
                                    if (art.ScontabileSubtotale == 1 || art.ScontabileSubtotale == 49)
                                    {
                                        Retvalue += (decimal)art.PrezzoNettoDiVendita;
                                        datiAffetti.Add(art);
                                    }
                                }
                            }
                        }
                    }
                    break;

                // Department effect: same rules as above, but CodiciItemAffetti is matched against
                // the article's department instead of its PLU.
                case (COUPON_EFFETTO_REPARTO): //AGISCE SU QUESTI REPARTO
                    for (int i = 0; i < _ElencoArticoli.Count; i++)
                    {
                        Articolo art = _ElencoArticoli[i];
                        if (art.Validita == 'V' && art.PrezzoPrimario > 0 && art.ProgressivoNelloScontrino < ProgressivoNelloScontrino)
                        {
                            if (datiPerSpalmatura.CodiciItemAffetti.Contains(art.Reparto) && (!datiPerSpalmatura.CodiciArticoliEsclusi.Contains(art.CodicePlu)) && (!datiPerSpalmatura.CodiceRepartiEsclusi.Contains(art.Reparto)))
                            {
                                if (!datiPerSpalmatura.AgisciSoloSuScontabiliSubtot)
                                {
                                    Retvalue += (decimal)art.PrezzoNettoDiVendita;
                                    datiAffetti.Add(art);
                                }
                                else
                                {
                                    if (art.ScontabileSubtotale == 1 || art.ScontabileSubtotale == 49)
                                    {
                                        Retvalue += (decimal)art.PrezzoNettoDiVendita;
                                        datiAffetti.Add(art);
                                    }
                                }
                            }
                        }
                    }
                    break;

                // Any effect code other than the two above is treated as whole-purchase: every
                // article qualifies unless it is excluded by PLU or department.
                default:
                case (COUPON_EFFETTO_SPESA): //AGISCE SU TUTTO
                    for (int i = 0; i < _ElencoArticoli.Count; i++)
                    {
                        Articolo art = _ElencoArticoli[i];
                        if (art.Validita == 'V' && art.PrezzoPrimario > 0 && art.ProgressivoNelloScontrino < ProgressivoNelloScontrino)
                        {
                            if ((!datiPerSpalmatura.CodiciArticoliEsclusi.Contains(art.CodicePlu)) && (!datiPerSpalmatura.CodiceRepartiEsclusi.Contains(art.Reparto)))
                            {
                                if (!datiPerSpalmatura.AgisciSoloSuScontabiliSubtot)
                                {
                                    Retvalue += (decimal)art.PrezzoNettoDiVendita;
                                    datiAffetti.Add(art);
                                }
                                else
                                {
                                    if (art.ScontabileSubtotale == 1 || art.ScontabileSubtotale == 49)
                                    {
                                        Retvalue += (decimal)art.PrezzoNettoDiVendita;
                                        datiAffetti.Add(art);
                                    }
                                }
                            }
                        }
                    }
                    break;
            }


            // Articles already brought to zero or below still count here if PrezzoPrimario is
            // positive, so the base can include zero or negative net prices.
            return Retvalue;
        }

        /// <summary>
        /// Spreads every valid non-item modifier across the articles before its cut-off position,
        /// either in proportion to their net prices or, for coupons, over the coupon's affected
        /// articles. It then checks that the non-coupon amounts balance. Returns 0 on success or -1
        /// after logging.
        /// </summary>
        private int SpalmaModificatoriSubtotale()
        {
            int Ret = 0;
            decimal dScontiSpalmati = 0;
            decimal totaleModificatori = 0;
            try
            {
                for (int i = 0; i < _ElencoModificatori.Count; i++)
                {
                    // These per-modifier accumulators are reset for each modifier, so one
                    // modifier's base never includes another's totals.
                    decimal dTotArticoliSconto = 0;
                    decimal dTotSpesaSconto = 0;
                    decimal dSctRig = 0;
                    decimal valorePlu = 0;

                    int ProgressivoNelloScontrino = 0;

                    
                    // Every valid modifier goes through the coupon detection, whatever its type.
                    // Non-subtotal types get no cut-off below and are then skipped by the
                    // zero-base check.
                    if (_ElencoModificatori[i].fcValid == 'V')
                    {
                        //controllo che non vi sia uno sconto Coupon associato 
                        //Se ci sono 2 o piu' Bap con commento è un sconto Coupon
                        //La seconda mi indica l'algoritmo da applicare
                        bool ScontoCoupon = false;
                        ScontrinoWithFRW2.datiSpalmaturaEvoCoupon datiSetForSpalma = new datiSpalmaturaEvoCoupon();
                        bool firstBap = true;
                        // The scan moves forward one position at a time. A comment at p+1 moves
                        // the expected position to p+2, so a run of adjacent coupon comments is
                        // collected, provided they appear in increasing order in _ElencoBAPDATA2.
                        int progressivoSctCorrente = _ElencoModificatori[i].ProgressivoNelloScontrino;
                        for (int j = 0; j < _ElencoBAPDATA2.Count; j++)
                        {
                            InfoBAPDATA2 adata = _ElencoBAPDATA2[j];
                            if (adata.ProgressivoNelloScontrino == (progressivoSctCorrente + 1) && adata.vusTipo == COMMENTO_SCONTO_COUPON)
                            {
                                ScontoCoupon = true;
                                if (firstBap)
                                { datiSetForSpalma = new datiSpalmaturaEvoCoupon(_ElencoModificatori[i], adata); }
                                else
                                {
                                    datiSetForSpalma.aggiungiDati(adata);

                                }
                                //continuo a ciclare, al termine di ciclo ho i dati dell'ultimo algoritmo impostato
                                firstBap = false;
                                // Recomputed after every comment, so the cut-off finally used
                                // comes from the algorithm set by the last comment in the run.
                                ProgressivoNelloScontrino = ProgressivoSctUltimoAlgoritmo(datiSetForSpalma.Algoritmo);

                                progressivoSctCorrente = adata.ProgressivoNelloScontrino;
                            }

                        }

                        if (ScontoCoupon == false)
                        {

                            // Percent subtotal modifiers reach up to the trailer position, so
                            // every article on the receipt can take part.
                            if (_ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoPercentualeSubtotale || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazionePercentualeSubtotale)
                            {
                                ProgressivoNelloScontrino = _TrailerScontrino.ProgressivoNelloScontrino;
                            }

                            // Amount subtotal modifiers reach only the articles recorded before
                            // the modifier itself.
                            if (_ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazioneAmmontareSubtotale || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoAmmontareSubtotale)
                            {
                                ProgressivoNelloScontrino = _ElencoModificatori[i].ProgressivoNelloScontrino;
                            }

                            // A position of -99 is turned into Int32.MaxValue, which removes the
                            // upper limit.
                            if (ProgressivoNelloScontrino == -99) { ProgressivoNelloScontrino = Int32.MaxValue; }

                            if (_ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoPercentualeSubtotale || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazionePercentualeSubtotale
                                || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.MaggiorazioneAmmontareSubtotale || _ElencoModificatori[i].vsType == (short)Tipi_modificatore.ScontoAmmontareSubtotale)
                            {
                                // Builds two bases in cents: dTotArticoliSconto counts only
                                // articles with ScontabileSubtotale 1, and dTotSpesaSconto counts
                                // every eligible article.
                                foreach (Articolo art in _ElencoArticoli)
                                {
                                    if (art.Validita == 'V' && art.PrezzoPrimario > 0 && art.ProgressivoNelloScontrino < ProgressivoNelloScontrino)
                                    {
                                        //calcolo articoli su cui spalmare lo sconto
                                        if (art.ScontabileSubtotale == 1)
                                        {
                                            dTotArticoliSconto += (decimal)Math.Round(art.PrezzoNettoDiVendita, 2);
                                        }

                                        dTotSpesaSconto += (decimal)Math.Round(art.PrezzoNettoDiVendita, 2);
                                    }
                                }
                            }


                            // Picks the base for proportional spreading. sottrazione is set only
                            // for percent types and is used later to decide whether
                            // non-discountable articles may be skipped.
                            decimal dRepartoSconto = 0;
                            bool sottrazione = false;
                            switch ((Tipi_modificatore)_ElencoModificatori[i].vsType)
                            {
                                //sconto a livello di spesa
                                case Tipi_modificatore.MaggiorazionePercentualeSubtotale:
                                case Tipi_modificatore.ScontoPercentualeSubtotale:
                                    sottrazione = true;
                                    dRepartoSconto = dTotSpesaSconto;
                                    break;

                                //sconto a livello di articolo
                                case Tipi_modificatore.MaggiorazioneAmmontareSubtotale:
                                // For amount types, fcSelet '1' limits the base to
                                // subtotal-discountable articles, and any other value uses the
                                // whole purchase.
                                case Tipi_modificatore.ScontoAmmontareSubtotale:

                                    //SCONTO A LIVELLO DI REPARTO
                                    if (_ElencoModificatori[i].fcSelet == '1')
                                    {

                                        dRepartoSconto = dTotArticoliSconto;
                                    }
                                    //SCONTO A LIVELLO DI ARTICOLO
                                    else
                                    {

                                        dRepartoSconto = dTotSpesaSconto;
                                    }
                                    break;
                            }


                            // A zero base, including every modifier type not handled above, skips
                            // the modifier completely. Its amount is then added to neither side of
                            // the final balance check.
                            if (Math.Abs(dRepartoSconto) > 0)
                            {
                                dSctRig = (decimal)Math.Round(_ElencoModificatori[i].vdResult, 2);
                                decimal residuoSct = dSctRig;
                                // The expected total uses the flipped sign, matching how
                                // dScontiSpalmati adds -1 * valorePlu.
                                totaleModificatori += -1 * dSctRig;

                                // These trackers live outside the retry loop, so the article
                                // picked to absorb the rounding remainder is the best one seen
                                // over all passes.
                                int progrMaxConSct = -1;
                                decimal minResiduoConSct = 0;
                                int progrMaxConSctReso = -1;
                                int nProvaSpalma = 0;
                                // Up to 10 passes are made. Each pass shares the remaining amount
                                // again over articles whose price is still above 0.001, which
                                // covers amounts left over after articles hit zero.
                                while (residuoSct != 0 && nProvaSpalma < 10)//provo per massimo 10 volte
                                {
                                    nProvaSpalma++;


                                    for (int j = 0; j < _ElencoArticoli.Count; j++)
                                    {
                                        if (residuoSct == 0) { break; }

                                        // Articles already at or below 0.001 are not touched, so a
                                        // discount never goes below zero through this loop.
                                        if (_ElencoArticoli[j].ProgressivoNelloScontrino < ProgressivoNelloScontrino && _ElencoArticoli[j].Validita == 'V' && Math.Round(_ElencoArticoli[j].PrezzoNettoDiVendita, 9) > 0.001)
                                        {
                                            bool saltaArticolo = false;
                                            Articolo art = _ElencoArticoli[j];
                                            // Only amount modifiers with fcSelet '1' skip
                                            // non-discountable articles. Percent modifiers spread
                                            // over every eligible article.
                                            if (!sottrazione && _ElencoModificatori[i].fcSelet == '1' && art.ScontabileSubtotale != 1)
                                            {
                                                //lo salto se è uno sconto a reparto e l'artcolo non è scontabile a subtotale
                                                saltaArticolo = true;
                                            }

                                            if (!saltaArticolo)
                                            {

                                                // Proportional share in cents. For example, dSctRig
                                                // -3.00 over a base of 30.00 gives -1.00 to a 10.00
                                                // article and -2.00 to a 20.00 article.
                                                valorePlu = Math.Round((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) * dSctRig / dRepartoSconto, 2);
                                                //in caso di rese al subtotale lo sconto si potrebbe scontrare con il reso quindi riportiamo verso lo 0 i valori dello sconto
                                                if (-1 * valorePlu > -1 * residuoSct) //se lo sconto calcolato al plu supera lo sconto rimanente 
                                                {
                                                    valorePlu = residuoSct;
                                                }
                                                if ((decimal)art.PrezzoNettoDiVendita < (-1 * valorePlu)) // se il valore dello sconto calcolato supera il valore dell'articolo 
                                                {
                                                    // The share is capped at the article's price, so the
                                                    // article ends at exactly 0 and the rest stays in
                                                    // residuoSct for the next article or pass.
                                                    valorePlu = -1 * (decimal)art.PrezzoNettoDiVendita;
                                                }

                                                // The net price is rounded to cents before the share
                                                // is added, which keeps article prices at two
                                                // decimals.
                                                decimal PrezzoPlu = (decimal)Math.Round(art.PrezzoNettoDiVendita, 2) + valorePlu;
                                                art.PrezzoNettoDiVendita = (double)PrezzoPlu;
                                                // Subtracting the negative share raises the subtotal
                                                // discount value by the amount taken off the price.
                                                art.ValoreTotaleScontiAlSubtotale = (double)((decimal)Math.Round(art.ValoreTotaleScontiAlSubtotale, 2) - valorePlu);

                                                //recuperiamo l'articolo con minore plu negativo attualmente
                                                if (CommonDefine.SottraiDouble(art.PrezzoNettoDiVendita, (double)minResiduoConSct) > 0.001)
                                                {
                                                    // Keeps the index and price of the highest-priced
                                                    // article after discount. It is updated only when an
                                                    // article beats the stored price by more than 0.001.
                                                    progrMaxConSct = j;
                                                    minResiduoConSct = Math.Round((decimal)art.PrezzoNettoDiVendita, 2);
                                                }



                                                // Rounded to cents on every step so the final
                                                // comparison with totaleModificatori is not thrown
                                                // off by decimal noise.
                                                dScontiSpalmati = Math.Round(dScontiSpalmati + -1 * valorePlu, 2);

                                                if (!art.ElencoModificatoriApplicati.ContainsKey(ConvertiCharArrayToString(_ElencoModificatori[i].acCode)))
                                                { art.ElencoModificatoriApplicati.Add(ConvertiCharArrayToString(_ElencoModificatori[i].acCode), 0); }

                                                // Accumulates per modifier code with the sign
                                                // flipped, in the same convention as the item-level
                                                // spreading.
                                                art.ElencoModificatoriApplicati[ConvertiCharArrayToString(_ElencoModificatori[i].acCode)] += Math.Round(-1 * valorePlu, 2);
                                                // Puts the updated article back into the list at the
                                                // same index.
                                                _ElencoArticoli[j] = art;



                                                // Subtracting a negative share brings the remainder
                                                // toward zero. The for loop stops as soon as it
                                                // reaches exactly zero.
                                                residuoSct -= valorePlu;
                                            }
                                        }
                                    }
                                    //in caso ci fossero se plu negativo dovuti a rese al subtotale può succedere che ci sia ancora qualcosa da spalmare
                                    if (residuoSct != 0 && minResiduoConSct + residuoSct >= 0 && progrMaxConSct >= 0 && progrMaxConSct <= _ElencoArticoli.Count) //se a seguito di queto sconto negativo l'articolo risulta essere aanche solo 0 lo accetto altrimenti no
                                    {
                                        // Gives the rounding remainder to the highest-priced
                                        // article, provided it stays at or above zero. Example:
                                        // -1.00 over three 1.00 articles gives -0.33 each, leaving
                                        // -0.01. An article at 0.67 absorbs it and becomes 0.66.
                                        if (!_ElencoArticoli[progrMaxConSct].ElencoModificatoriApplicati.ContainsKey(ConvertiCharArrayToString(_ElencoModificatori[i].acCode)))
                                        { _ElencoArticoli[progrMaxConSct].ElencoModificatoriApplicati.Add(ConvertiCharArrayToString(_ElencoModificatori[i].acCode), 0); }

                                        _ElencoArticoli[progrMaxConSct].ElencoModificatoriApplicati[ConvertiCharArrayToString(_ElencoModificatori[i].acCode)] -= residuoSct;
                                        _ElencoArticoli[progrMaxConSct].PrezzoNettoDiVendita = (double)((decimal)Math.Round(_ElencoArticoli[progrMaxConSct].PrezzoNettoDiVendita, 2) + residuoSct);
                                        _ElencoArticoli[progrMaxConSct].ValoreTotaleScontiAlSubtotale = (double)((decimal)Math.Round(_ElencoArticoli[progrMaxConSct].ValoreTotaleScontiAlSubtotale, 2) - residuoSct);

                                        dScontiSpalmati += -1 * residuoSct;
                                        residuoSct = 0;
                                    }
                                    //in caso ci fossero se plu negativo dovuti a rese al subtotale può succedere che ci sia ancora qualcosa da spalmare
                                    if (residuoSct != 0 && progrMaxConSctReso >= 0 && progrMaxConSctReso <= _ElencoResi.Count) //se a seguito di queto sconto negativo l'articolo risulta essere aanche solo 0 lo accetto altrimenti no
                                    {
                                        decimal residuoSctUni = Math.Round((decimal)Math.Round(_ElencoResi[progrMaxConSctReso].Prezzo, 2) * (decimal)_ElencoResi[progrMaxConSctReso].Quantita, 2); //riconverto la scrittura in tts

                                        valorePlu = residuoSct;
                                        decimal PrezzoPlu = (decimal)Math.Round(_ElencoResi[progrMaxConSctReso].Prezzo, 2) + Math.Round(valorePlu / (decimal)_ElencoResi[progrMaxConSctReso].Quantita, 2);
                                        _ElencoResi[progrMaxConSctReso].Prezzo = (double)PrezzoPlu;
                                        dScontiSpalmati += -1 * valorePlu;
                                        residuoSct = 0;
                                    }
                                    // Once the remainder is cleared no further pass is made.
                                    // Otherwise another pass runs, up to the limit of 10.
                                    if (residuoSct == 0)
                                    {
                                        break;
                                    }
                                }
                                dTotArticoliSconto += dSctRig;
                                dTotSpesaSconto += dSctRig;
                            }
                        }
                        else
                        {
                            //Siamo in presenza di uno sconto evo coupon			                    

                            List<Articolo> datiAffettiIn = new List<Articolo>();

                            //Step 1 prima cerco tutto il valore scontabile dell'articolo.
                            decimal valoreScontabileAffetto = CalcolaValoreScontabileCoupon(datiSetForSpalma, ProgressivoNelloScontrino, out datiAffettiIn);
                            // The coupon base is the unrounded sum of the affected articles' net
                            // prices from CalcolaValoreScontabileCoupon.
                            decimal dRepartoSconto;
                            dRepartoSconto = valoreScontabileAffetto;

                            //Step 2 calcolo il residuo la prima volta e lo spalmo tra i vari articoli previsti.
                            decimal importoSconto = (decimal)Math.Round(_ElencoModificatori[i].vdResult, 2);
                            // The coupon amount is made positive here, so in this branch
                            // residuoSct and totArticoli count up as positive values.
                            importoSconto = importoSconto * (decimal)-1.0;
                            dSctRig = importoSconto;
                            // Total actually applied by this coupon. It is checked against
                            // importoSconto at the end of the branch and is not added to
                            // totaleModificatori or dScontiSpalmati.
                            decimal totArticoli = 0;
                            decimal minResiduoConSct = 0;
                            int maxConSct = -1;
                            decimal residuoSct = dSctRig;
                            //Step 3 in questo passaggio se avanza qualcosa lo toglio.
                            for (int j = 0; j < _ElencoArticoli.Count; j++)
                            {
                                // Stops walking the articles once the applied total reaches the
                                // coupon amount.
                                if (totArticoli >= importoSconto)
                                    break;

                                Articolo art = _ElencoArticoli[j];
                                foreach (Articolo artFind in datiAffettiIn)
                                //INIZIO                                          
                                {
                                    // Articles are matched to the affected list by PLU and receipt
                                    // position. Only the first match is handled for each article
                                    // because both branches below break.
                                    if (art.CodicePlu == artFind.CodicePlu && art.ProgressivoNelloScontrino == artFind.ProgressivoNelloScontrino)
                                    {

                                        valorePlu = (decimal)art.PrezzoNettoDiVendita;
                                        // Example: a 10.00 article, coupon 3.00, base 30.00 gives
                                        // round(10.00 × 3.00 / 30.00, 2) = 1.00. A zero base with
                                        // an affected article throws DivideByZeroException, which
                                        // the outer catch turns into -1.
                                        valorePlu = Math.Round((valorePlu * importoSconto) / dRepartoSconto, 2);

                                        // The share is capped at what is still left of the coupon.
                                        // Unlike the subtotal spreading, there is no cap at the
                                        // article's price.
                                        if (residuoSct < valorePlu)
                                            valorePlu = residuoSct;

                                        valorePlu = -1 * valorePlu;

                                        decimal PrezzoPlu = (decimal)art.PrezzoNettoDiVendita;
                                        PrezzoPlu = PrezzoPlu + valorePlu;
                                        // totArticoli goes up by the positive share, and
                                        // residuoSct goes down by the same amount below.
                                        totArticoli += (-1) * valorePlu;

                                        art.PrezzoNettoDiVendita = (double)PrezzoPlu;
                                        art.ValoreScontiMauali = (double)((decimal)art.ValoreScontiMauali + (-1) * valorePlu);
                                        // Coupon shares are recorded as manual discounts, and the
                                        // count grows by the modifier's vdQty converted to int.
                                        art.NumScontiManualiApplicati += Convert.ToInt32(_ElencoModificatori[i].vdQty);
                                        residuoSct += valorePlu;

                                        // Marks the whole quantity as discounted only when a
                                        // non-zero share was actually applied.
                                        if (valorePlu < 0)
                                        {
                                            art.QuantitaScontata = art.Quantita;
                                        }

                                        // Keeps the highest post-discount article, using the same
                                        // 0.001 tolerance as the subtotal spreading, as the one
                                        // that will absorb the remainder.
                                        if (!(CommonDefine.SottraiDouble(art.PrezzoNettoDiVendita, (double)minResiduoConSct) > 0.001)) //riutilizzo la precisione usata nelle js
                                            break;

                                        else
                                        {
                                            maxConSct = j;
                                            minResiduoConSct = Math.Round((decimal)art.PrezzoNettoDiVendita, 2);
                                            break;
                                        }
                                    }
                                    //FINE
                                }
                            }



                            // Takes the positive remainder off the highest-priced affected article
                            // if its price stays non-negative. For example, a 1.00 coupon over
                            // three 1.00 articles leaves 0.01, and the 0.67 article drops to 0.66.
                            if (residuoSct != 0 && minResiduoConSct + residuoSct >= 0 && maxConSct >= 0 && maxConSct <= _ElencoArticoli.Count) //se a seguito di queto sconto negativo l'articolo risulta essere aanche solo 0 lo accetto altrimenti no
                            {
                                _ElencoArticoli[maxConSct].PrezzoNettoDiVendita = (double)((decimal)Math.Round(_ElencoArticoli[maxConSct].PrezzoNettoDiVendita, 2) - residuoSct);
                                _ElencoArticoli[maxConSct].ValoreScontiMauali = (double)((decimal)_ElencoArticoli[maxConSct].ValoreScontiMauali + (residuoSct));
                                totArticoli = totArticoli + residuoSct;
                                residuoSct = 0;
                            }
                            totArticoli = Math.Round(totArticoli, 2);
                            // The coupon is checked on its own, with the applied total rounded to
                            // cents. A mismatch logs an error, and processing carries on with the
                            // next modifier.
                            if (totArticoli != importoSconto)
                            {
                                Ret = -1;
                                _ElencoErrori.Add("Spalma EVOCOUPON - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + importoSconto.ToString("#0.00") + "\r\nTotale sconti spalmati: " + totArticoli.ToString("#0.00"));
                            }
                        }





                    }
                }




                // Balance check for the non-coupon modifiers, comparing absolute values. Any
                // difference, even one cent, sets -1 and logs both totals.
                if (Math.Abs(Math.Abs(totaleModificatori) - Math.Abs(dScontiSpalmati)) > 0)
                {
                    Ret = -1;
                    _ElencoErrori.Add("SpalmaModificatoriSubtotale - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + totaleModificatori.ToString("#0.00") + "\r\nTotale sconti subtotale spalmati: " + dScontiSpalmati.ToString("#0.00"));
                }
            }
            catch (Exception ex)
            {
                // An exception stops the modifier loop. Articles already changed keep their new
                // prices.
                Ret = -1;
                _ElencoErrori.Add(ex.ToString());
            }
            return Ret;
        }
        #endregion


        //**************************************************************************************************************************************
        // ArticoliConsolidati
        // 
        //
        //  estensioni public
        //
        //**************************************************************************************************************************************
        public int ArticoloConsolidato(string CodiceEan, out Articolo Art, out string Msg)
        {
            // Sums every valid article whose trimmed PLU equals CodiceEan (which is not trimmed)
            // into a new Articolo. Returns 0 with default fields when nothing matches, and -1 with
            // the exception text in Msg on failure.
            int Ret = 0;

            Art = new Articolo();
            Msg = string.Empty;

            try
            {

                foreach (Articolo a in _ElencoArticoli)
                {
                    if (a.Validita == 'V')
                    {
                        // Descriptive fields are overwritten by each match, so they come from the
                        // last matching line. Quantities and prices are summed.
                        if (CodiceEan == a.CodicePlu.Trim())
                        {
                            Art.CodicePlu = a.CodicePlu;
                            Art.Descrizione = a.Descrizione;
                            Art.Reparto = a.Reparto;
                            Art.DescrizioneReparto = a.DescrizioneReparto;
                            Art.Quantita = CommonDefine.SommaDouble(Art.Quantita, a.Quantita);

                            Art.PrezzoNettoDiVendita = CommonDefine.SommaDouble(Art.PrezzoNettoDiVendita, a.PrezzoNettoDiVendita);
                            // Recomputed after every match. For example, two lines of 2 × 4.00 and
                            // 1 × 1.00 give a net total of 5.00 over 3 units, so about 1.67 each.
                            Art.PrezzoEffettivoPlu = CommonDefine.DividiDouble(Art.PrezzoNettoDiVendita, Art.Quantita);
                            Art.QuantitaScontata = CommonDefine.SommaDouble(Art.QuantitaScontata, a.QuantitaScontata);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Ret = -1;
                Msg = ex.ToString();
            }

            return Ret;
        }

        //**************************************************************************************************************************************
        // OfferteConsolidati
        // 
        //
        //  estensioni public
        //
        //**************************************************************************************************************************************

        public int OffertaConsolidata(int CodiceOfferta, out OFFERTA_SCT Off, out string Msg)
        {
            // Builds one consolidated offer from every valid offer with the given code, summing
            // counts and amounts. Returns 0 even when nothing matches, and -1 with the exception
            // text on failure.
            int Ret = 0;
            Off = new LibUtilitySct.OFFERTA_SCT();
            Msg = string.Empty;

            try
            {
                foreach (OFFERTA_SCT o in _ElencoOfferte)
                {
                    if (o.fcValid == 'V')
                    {
                        // Description and effect code come from the last matching offer.
                        // vsNumeroScatti and vdAmount add up across all matches.
                        if (CodiceOfferta == o.vsCodice)
                        {
                            Off.vsCodice = o.vsCodice;
                            Off.acDesc = o.acDesc;
                            Off.vsNumeroScatti += o.vsNumeroScatti;
                            Off.vdAmount += o.vdAmount;
                            Off.vsCodiceEffetto = o.vsCodiceEffetto;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Ret = -1;
                Msg = ex.ToString();
            }

            return Ret;
        }

        //**************************************************************************************************************************************
        // RepartoConsolidati
        // 
        //
        // metodi  estensioni public
        //
        //***************************************************************************************************
        public int RepartoConsolidato(string Reparto, out Reparto Rep, out string Msg)
        {
            // Totals quantity and net value of all valid articles whose trimmed department equals
            // Reparto. The code and description are taken from the last match, and the return
            // codes follow the same rules as the other consolidation methods.
            int Ret = 0;
            Rep = new Reparto();
            Msg = string.Empty;

            try
            {
                foreach (Articolo a in _ElencoArticoli)
                {
                    if (a.Validita == 'V')
                    {
                        if (Reparto == a.Reparto.Trim())
                        {
                            Rep.Codice = a.Reparto;
                            Rep.Descrizione = a.DescrizioneReparto;
                            Rep.QuantitaArticoli += a.Quantita;
                            // Plain double addition is used here, not the CommonDefine helpers
                            // used by ArticoloConsolidato.
                            Rep.ValoreNetto += a.PrezzoNettoDiVendita;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Ret = -1;
                Msg = ex.ToString();
            }

            return Ret;
        }

        //******************************************************
        //Metodo: AccorpaEvoPromo
        //******************************************************
        public List<EvoPromoAccorpate> AccorpaEvoPromo(out string Msg)
        {
            // Groups EvoPromo records into packets. A record with indexPacchetto 1 opens a new
            // group, and any other record appends its buffer to the most recent group with the
            // same code.
            List<EvoPromoAccorpate> l = new List<EvoPromoAccorpate>();
            Msg = string.Empty;

            try
            {

                foreach (EVOPROMO_SCT iEvo in _ElencoEvoPromo)
                {
                    // Every first-index record starts a separate group, even when a group with the
                    // same code already exists.
                    if (iEvo.indexPacchetto == 1)
                    {
                        EvoPromoAccorpate e = new EvoPromoAccorpate(iEvo);
                        l.Add(e);

                    }
                    else
                    {
                        // The fixed-length code is turned into a string, with NUL characters
                        // replaced by spaces and then trimmed, so it can be compared with the
                        // group's Codice.
                        string clCod = (new string(iEvo.acCodice)).Replace('\0', ' ').Trim();
                        // The search runs backwards so a continuation attaches to the latest open
                        // group with that code. If no group matches, the record is dropped.
                        for (int j = l.Count - 1; j >= 0; j--)
                        {
                            if (l[j].Codice == clCod)
                            {
                                l[j].AggiungiDati(iEvo.BufferDati);
                                break;
                            }
                        }

                    }

                }

            }
            catch (Exception ex)
            {
                // On any exception the partial list is emptied, so the caller gets an empty list
                // together with an "ERRORE: " message.
                l.Clear();
                Msg = "ERRORE: " + ex.ToString(); ;

            }

            return l;
        }

        /// <summary>
        /// Creates a new InfoCassetto, sets each field from the argument one by one, and appends it
        /// to ElencoTagCassetto.
        /// </summary>
        public void AddTagCassetto(InfoCassetto vInfoCassetto)
        {

            InfoCassetto infoCassetto = new InfoCassetto();
            infoCassetto.TagCassetto = vInfoCassetto.TagCassetto;
            infoCassetto.CodiceTag = vInfoCassetto.CodiceTag;
            infoCassetto.DescrizioneCassetto = vInfoCassetto.DescrizioneCassetto;
            infoCassetto.CodModifCassetto = vInfoCassetto.CodModifCassetto;
            infoCassetto.DescrModifCassetto = vInfoCassetto.DescrModifCassetto;
            infoCassetto.QuantitaCassetto = vInfoCassetto.QuantitaCassetto;
            infoCassetto.AmmontareCassetto = vInfoCassetto.AmmontareCassetto;
            infoCassetto.ConversioneCassetto = vInfoCassetto.ConversioneCassetto;
            infoCassetto.AmmDichiaratoCassetto = vInfoCassetto.AmmDichiaratoCassetto;
            infoCassetto.NumPrelievoCassetto = vInfoCassetto.NumPrelievoCassetto;
            infoCassetto.NumVersamentoCassetto = vInfoCassetto.NumVersamentoCassetto;
            infoCassetto.AzzeraCCD = vInfoCassetto.AzzeraCCD;
            infoCassetto.DettaglioQtaTenderCCD = vInfoCassetto.DettaglioQtaTenderCCD;
            infoCassetto.DettaglioValTenderCCD = vInfoCassetto.DettaglioValTenderCCD;
            ElencoTagCassetto.Add(infoCassetto);
        }
    }



}
