/*
 * Spreads promotion and offer discounts across the lines in _ElencoArticoli. Each method picks the
 * eligible lines and gives each a share proportional to its net price, rounded to cents and capped
 * at what is still left. Any rounding leftover goes onto the line that was tracked as having the
 * highest resulting net price. EVO promos carry positive values that are subtracted from prices,
 * while legacy offers from _ElencoOfferte carry amounts that are added to prices and recorded with
 * the sign flipped. Every method returns 0 on success, or -1 after appending a message to
 * _ElencoErrori. SpalmaOfferte chains the offer steps in a fixed order, so the subtotal step works
 * on net prices already lowered by the per-article step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        #region EVO

        /// <summary>
        /// Spreads one EVO promotion's Valore over every valid line with a positive
        /// PrezzoEffettivoPlu and updates each line's discount counters and totals. Returns 0 when
        /// the amount spread matches promo.Valore within 0.001. Otherwise it returns -1 with a
        /// message in _ElencoErrori. Exceptions are caught and reported the same way, with the
        /// promo code prefixed.
        /// </summary>
        int SpalmaEvoDatiScontoMaggTot(EvoPromoAccorpate promo)
        {
            int Result = 0;
            try
            {
                decimal ValoreScontabilelTot = 0;

                List<Articolo> ElencoArticoliAttivatoriVendibili = new List<Articolo>();
                List<string> PlunCollegati = new List<string>(promo.CodiciEanCollegati);

                CreabkpArticoli();
                CreabkpArticoli();

                List<Articolo> ElencoSportelloApoggio = new List<Articolo>();
                // Only lines marked 'V' with a positive PrezzoEffettivoPlu take part. Articolo is
                // a reference type, as the writes through list indexers below show, so the changes
                // made through this local list land on the objects held in _ElencoArticoli.
                for (int i = 0; i < _ElencoArticoli.Count; i++)
                {
                    if (_ElencoArticoli[i].PrezzoEffettivoPlu > 0 && _ElencoArticoli[i].Validita == 'V')
                    {
                        ElencoArticoliAttivatoriVendibili.Add(_ElencoArticoli[i]);
                    }
                }

                // The base for the proportions comes from CalcolaValoreScontabile over the chosen
                // lines.
                ValoreScontabilelTot = CalcolaValoreScontabile(ElencoArticoliAttivatoriVendibili, promo);
                //valore gia con FID lista
                decimal ValoreTotaleSpalmato = 0;
                // ValoreDaSpalmare is the part of the promo still to place; it shrinks as each
                // share is applied.
                decimal ValoreDaSpalmare = (decimal)promo.Valore;

                // Index into the local list of the line picked to absorb the rounding leftover; it
                // stays -1 until a line's net price rises above 0.001.
                int indiceUltimoArticoliAll_xFI = -1;
                decimal PrezzoNettoMax_xEvoAllEAN = 0;

                #region senza esclusioni
                for (int i = 0; i < ElencoArticoliAttivatoriVendibili.Count; i++)
                {
                    Articolo ArticoloDaScontare = ElencoArticoliAttivatoriVendibili[i];
                    decimal ValoreDaScontare = 0;//valore sconto da aggiungere al articolo
                    // When the base rounds to zero, no division takes place: every share stays 0
                    // and the whole value is left for the leftover step.
                    if (Math.Round(ValoreScontabilelTot, 9) != 0)
                    {
                        decimal TotaleScontabileDaListaEFidelity = 0;
                        if (promo.EscludiPluScontati)
                        {
                            // With EscludiPluScontati the base of the share is the line's
                            // ResiduoNONScontato; otherwise it is the current net price.
                            TotaleScontabileDaListaEFidelity = ArticoloDaScontare.ResiduoNONScontato;
                        }
                        else
                        {
                            TotaleScontabileDaListaEFidelity = (decimal)ArticoloDaScontare.PrezzoNettoDiVendita;
                        }
                        // The share is round(base × Valore / total, 2). Example: Valore 10.00 over
                        // three lines of 10.00 with a total of 30.00 gives 3.33 each, so 9.99 is
                        // spread and 0.01 is left over.
                        ValoreDaScontare = Math.Round(TotaleScontabileDaListaEFidelity * (decimal)promo.Valore / ValoreScontabilelTot, 2);

                        // A share is cut to the remainder so that the lines together never receive
                        // more than promo.Valore.
                        if (ValoreDaScontare > ValoreDaSpalmare)
                            ValoreDaScontare = ValoreDaSpalmare;
                    }

                    // EVO values are subtracted from the net price, so a positive promo.Valore
                    // lowers the price. The sum is done in decimal to avoid double rounding drift.
                    ArticoloDaScontare.PrezzoNettoDiVendita = (double)((decimal)ArticoloDaScontare.PrezzoNettoDiVendita - ValoreDaScontare);
                    ValoreDaSpalmare = ValoreDaSpalmare - ValoreDaScontare;

                    ArticoloDaScontare.ValoreTotaleScontiAutomatici = (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiAutomatici + ValoreDaScontare);
                    ArticoloDaScontare.NumeroScontiAutomatici += 1;
                    if (promo.PromoFidelity)
                    {
                        ArticoloDaScontare.NumeroScontiFidelity += 1;
                        ArticoloDaScontare.ValoreTotaleScontiFidelity = (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiFidelity + ValoreDaScontare);
                    }
                    // The promo code is appended once per line for each call, so a promo applied
                    // twice to the same line appears twice.
                    ArticoloDaScontare.LegameEvoPromo.Add(promo.Codice);

                    // Tracks the line with the highest net price after its share. A later line
                    // replaces it only when it is higher by more than 0.001, so on ties the first
                    // line wins. In the 3 × 10.00 example all three lines end at 6.67 and the
                    // first one is kept.
                    if (CommonDefine.SottraiDouble(ArticoloDaScontare.PrezzoNettoDiVendita, (double)PrezzoNettoMax_xEvoAllEAN) > 0.001)
                    {
                        indiceUltimoArticoliAll_xFI = i;
                        PrezzoNettoMax_xEvoAllEAN = (decimal)ArticoloDaScontare.PrezzoNettoDiVendita;
                    }

                    ValoreTotaleSpalmato = ValoreTotaleSpalmato + ValoreDaScontare;

                    #region DatiOldForStoreTLB
                    // Per-line amount for each promo code. The entry is created at 0 on first use
                    // so that repeated promos with the same code add up.
                    if (!ArticoloDaScontare.ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                        ArticoloDaScontare.ElencoEvoPromoApplicate.Add(promo.Codice, 0);

                    ArticoloDaScontare.ElencoEvoPromoApplicate[promo.Codice] += ValoreDaScontare;

                    // The old-style counters are split by the fidelity flag: fidelity promos
                    // update the fidelity pair and all others the automatic pair, never both.
                    if (promo.PromoFidelity)
                    {
                        ArticoloDaScontare.NumeroScontiFidelityOldStile += 1;
                        ArticoloDaScontare.ValoreTotaleScontiFidelityOldStile =
                            (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiFidelityOldStile + ValoreDaScontare);
                    }
                    else
                    {
                        ArticoloDaScontare.NumeroScontiAutomaticiOldStile += 1;
                        ArticoloDaScontare.ValoreTotaleScontiAutomaticiOldStile =
                            (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiAutomaticiOldStile + ValoreDaScontare);
                    }
                    #endregion
                }
                #endregion

                // The rounding leftover goes entirely onto the tracked line if its net price can
                // absorb it without dropping below zero. In the example the first line goes from
                // 6.67 to 6.66. Otherwise the remainder stays and the final check reports it.
                if (ValoreDaSpalmare != 0)
                {
                    if ((PrezzoNettoMax_xEvoAllEAN - ValoreDaSpalmare) >= 0)
                    {
                        decimal PrezzoNetto = (decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].PrezzoNettoDiVendita;
                        PrezzoNetto -= ValoreDaSpalmare;
                        ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].PrezzoNettoDiVendita = (double)PrezzoNetto;

                        // The leftover is added to the money totals but not to the NumeroSconti
                        // counters, so the counts reflect only the proportional pass.
                        ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomatici =
                            (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomatici + ValoreDaSpalmare);
                        if (promo.PromoFidelity)
                        {
                            ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelity =
                                (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelity + ValoreDaSpalmare);
                        }

                        // Old-style totals receive the leftover only for Tipo values outside 1 to
                        // 12. The per-promo dictionary below receives it for every type.
                        if (promo.Tipo != 1
                            && promo.Tipo != 2
                            && promo.Tipo != 3
                            && promo.Tipo != 4
                            && promo.Tipo != 5
                            && promo.Tipo != 6
                            && promo.Tipo != 7
                            && promo.Tipo != 8
                            && promo.Tipo != 9
                            && promo.Tipo != 10
                            && promo.Tipo != 11
                            && promo.Tipo != 12
                            )
                        {
                            if (promo.PromoFidelity)
                            {
                                ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelityOldStile =
                                  (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelityOldStile +
                                                           ValoreDaSpalmare);
                            }
                            else
                            {
                                ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomaticiOldStile =
                                  (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomaticiOldStile +
                                                           ValoreDaSpalmare);
                            }
                        }

                        ValoreTotaleSpalmato = ValoreTotaleSpalmato + ValoreDaSpalmare;

                        #region DatiOldForStoreTLB
                        if (!ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                            ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ElencoEvoPromoApplicate.Add(promo.Codice, 0);
                        ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ElencoEvoPromoApplicate[promo.Codice] += ValoreDaSpalmare;
                        #endregion

                        ValoreDaSpalmare = 0;
                    }

                }
                // The spread total is rounded to 9 places before the comparison. A gap above 0.001
                // from promo.Valore marks the call as failed, but the prices already changed are
                // left as they are.
                ValoreTotaleSpalmato = Math.Round(ValoreTotaleSpalmato, 9);
                if (Math.Abs(ValoreTotaleSpalmato - (decimal)promo.Valore) > 0.001M)
                {
                    Result = -1;
                    _ElencoErrori.Add("SpalmaEvoDatiInclusi - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        "Totale Sconti:" + promo.Valore.ToString("#0.00")
                        + "\r\n" + "Totale sconti spalmati: " + ValoreTotaleSpalmato.ToString("#0.00"));
                }
            }
            catch (Exception ex)
            {
                // Any exception, for example from a bad line index, ends the method with -1 and a
                // message that includes the promo code.
                Result = -1;
                _ElencoErrori.Add("PROMO " + promo.Codice + " " + ex.ToString());
            }
            return Result;
        }

        /// <summary>
        /// Discounts a single line, picked by its position just before an activator code, and
        /// spreads promo.Valore on it the same way as SpalmaEvoDatiScontoMaggTot. Lines can also be
        /// excluded by a description prefix. The return convention is the same: 0, or -1 with a
        /// message.
        /// </summary>
        int SpalmaEvoArticoloSuccessivo(EvoPromoAccorpate promo)
        {
            int Result = 0;
            try
            {
                decimal ValoreScontabile = 0;

                List<Articolo> ElencoArticoliAttivatoriVendibili = new List<Articolo>();
                List<string> CodiciDaScontare = new List<string>();
                List<string> CodiciAttivatori = new List<string>();
                //suddivido codice per scontare e codici attivatori
                for (int i = 0; i < promo.CodiciEanCollegati.Length; i++)
                {
                    // The linked codes alternate. Entries at even indexes (0, 2, …) are activators
                    // and entries at odd indexes are the codes to discount. Example: [A, X, B, Y]
                    // gives activators A and B and targets X and Y. The pairing is not kept, so
                    // any activator can trigger any target.
                    if ((i + 1) % 2 == 0)
                    {
                        CodiciDaScontare.Add(promo.CodiciEanCollegati[i]);
                    }
                    else
                    {
                        CodiciAttivatori.Add(promo.CodiciEanCollegati[i]);
                    }
                }

                int contatore = 0;
                // Counts activator lines in receipt order. Once the count reaches
                // OrdinalePluAttivatore, the line just before the current activator is checked.
                // Example: with ordinal 2 and the receipt X, A, X, A, the X at index 2 is picked.
                for (int i = 0; i < _ElencoArticoli.Count; i++)
                {
                    if (CodiciAttivatori.Contains(_ElencoArticoli[i].CodicePlu))
                    {
                        contatore++;
                        // An activator at index 0 has no line before it and cannot trigger. The
                        // first candidate that is a target, marked 'V' and not rejected by
                        // ArticoloDaEscludere ends the scan, so at most one line is chosen.
                        if (i > 0 && contatore >= promo.OrdinalePluAttivatore)
                        {
                            Articolo ArticoloDaScontare = _ElencoArticoli[i - 1];//gli sconti lo richiedono "precedente" alla variabile attivatore

                            if (CodiciDaScontare.Contains(ArticoloDaScontare.CodicePlu) && ArticoloDaScontare.Validita == 'V' && !ArticoloDaEscludere(ArticoloDaScontare, promo))
                            {
                                ElencoArticoliAttivatoriVendibili.Add(ArticoloDaScontare);
                                break;
                            }
                        }
                    }
                }

                // With no line chosen, the loops below do nothing, and a positive value ends in
                // the mismatch error.
                ValoreScontabile = CalcolaValoreScontabile(ElencoArticoliAttivatoriVendibili, promo);
                //valore gia con FID lista
                decimal ValoreTotaleSpalmato = 0;
                decimal ValoreDaSpalmare = (decimal)promo.Valore;

                int indiceUltimoArticoliAll_xFI = -1;
                decimal PrezzoNettoMax_xEvoAllEAN = 0;

                // An empty or null EscludiArticoliConDescrizione turns the exclusion off.
                // Otherwise, a line whose Descrizione starts with that text gets no share.
                bool EsclusioneAbilitata = !string.IsNullOrEmpty(promo.EscludiArticoliConDescrizione);
                for (int i = 0; i < ElencoArticoliAttivatoriVendibili.Count; i++)
                {
                    bool Cont = false;
                    if (!EsclusioneAbilitata)
                    {
                        Cont = true;
                    }
                    else
                    {
                        //escude articoli da descrizione
                        if (!ElencoArticoliAttivatoriVendibili[i].Descrizione.StartsWith(promo.EscludiArticoliConDescrizione))
                        {
                            Cont = true;
                        }
                    }
                    if (Cont)
                    {
                        Articolo ArticoloDaScontare = ElencoArticoliAttivatoriVendibili[i];
                        decimal ValoreDaScontare = 0;//valore sconto da aggindere al articolo
                        // The zero check on the base prevents a division by zero. The share
                        // formula and the cap match the all-lines method.
                        if (Math.Round(ValoreScontabile, 9) != 0)
                        {
                            decimal TotaleScontabileDaListaEFidelity = 0;
                            if (promo.EscludiPluScontati)
                            {
                                TotaleScontabileDaListaEFidelity = ArticoloDaScontare.ResiduoNONScontato;
                            }
                            else
                            {
                                TotaleScontabileDaListaEFidelity = (decimal)ArticoloDaScontare.PrezzoNettoDiVendita;
                            }
                            ValoreDaScontare = Math.Round(TotaleScontabileDaListaEFidelity * (decimal)promo.Valore / ValoreScontabile, 2);

                            if (ValoreDaScontare > ValoreDaSpalmare)
                                ValoreDaScontare = ValoreDaSpalmare;
                        }

                        ArticoloDaScontare.PrezzoNettoDiVendita = (double)((decimal)ArticoloDaScontare.PrezzoNettoDiVendita - ValoreDaScontare);
                        ValoreDaSpalmare = ValoreDaSpalmare - ValoreDaScontare;

                        ArticoloDaScontare.ValoreTotaleScontiAutomatici = (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiAutomatici + ValoreDaScontare);
                        ArticoloDaScontare.NumeroScontiAutomatici += 1;
                        if (promo.PromoFidelity)
                        {
                            ArticoloDaScontare.NumeroScontiFidelity += 1;
                            ArticoloDaScontare.ValoreTotaleScontiFidelity = (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiFidelity + ValoreDaScontare);
                        }
                        ArticoloDaScontare.LegameEvoPromo.Add(promo.Codice);

                        // The tracked index refers to the local list of chosen lines, which the
                        // leftover step below indexes.
                        if (CommonDefine.SottraiDouble(ArticoloDaScontare.PrezzoNettoDiVendita, (double)PrezzoNettoMax_xEvoAllEAN) > 0.001)
                        {
                            indiceUltimoArticoliAll_xFI = i;
                            PrezzoNettoMax_xEvoAllEAN = (decimal)ArticoloDaScontare.PrezzoNettoDiVendita;
                        }

                        ValoreTotaleSpalmato = ValoreTotaleSpalmato + ValoreDaScontare;

                        #region DatiOldForStoreTLB
                        if (!ArticoloDaScontare.ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                            ArticoloDaScontare.ElencoEvoPromoApplicate.Add(promo.Codice, 0);

                        ArticoloDaScontare.ElencoEvoPromoApplicate[promo.Codice] += ValoreDaScontare;

                        if (promo.PromoFidelity)
                        {
                            ArticoloDaScontare.NumeroScontiFidelityOldStile += 1;
                            ArticoloDaScontare.ValoreTotaleScontiFidelityOldStile =
                                (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiFidelityOldStile + ValoreDaScontare);
                        }
                        else
                        {
                            ArticoloDaScontare.NumeroScontiAutomaticiOldStile += 1;
                            ArticoloDaScontare.ValoreTotaleScontiAutomaticiOldStile =
                                (double)((decimal)ArticoloDaScontare.ValoreTotaleScontiAutomaticiOldStile + ValoreDaScontare);
                        }
                        #endregion
                    }
                }

                // The leftover is handled as in the all-lines method: it goes onto the tracked
                // line only if that line's net price covers it.
                if (ValoreDaSpalmare != 0)
                {
                    if ((PrezzoNettoMax_xEvoAllEAN - ValoreDaSpalmare) >= 0)
                    {
                        decimal PrezzoNetto = (decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].PrezzoNettoDiVendita;
                        PrezzoNetto -= ValoreDaSpalmare;
                        ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].PrezzoNettoDiVendita = (double)PrezzoNetto;

                        ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomatici =
                            (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomatici + ValoreDaSpalmare);
                        if (promo.PromoFidelity)
                        {
                            ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelity =
                                (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelity + ValoreDaSpalmare);
                        }

                        // The same Tipo rule applies: the old-style totals get the leftover only
                        // for types outside 1 to 12.
                        if (promo.Tipo != 1
                            && promo.Tipo != 2
                            && promo.Tipo != 3
                            && promo.Tipo != 4
                            && promo.Tipo != 5
                            && promo.Tipo != 6
                            && promo.Tipo != 7
                            && promo.Tipo != 8
                            && promo.Tipo != 9
                            && promo.Tipo != 10
                            && promo.Tipo != 11
                            && promo.Tipo != 12
                            )
                        {
                            if (promo.PromoFidelity)
                            {
                                ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelityOldStile =
                                  (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiFidelityOldStile +
                                                           ValoreDaSpalmare);
                            }
                            else
                            {
                                ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomaticiOldStile =
                                  (double)((decimal)ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ValoreTotaleScontiAutomaticiOldStile +
                                                           ValoreDaSpalmare);
                            }
                        }

                        ValoreTotaleSpalmato = ValoreTotaleSpalmato + ValoreDaSpalmare;

                        #region DatiOldForStoreTLB
                        if (!ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                            ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ElencoEvoPromoApplicate.Add(promo.Codice, 0);
                        ElencoArticoliAttivatoriVendibili[indiceUltimoArticoliAll_xFI].ElencoEvoPromoApplicate[promo.Codice] += ValoreDaSpalmare;
                        #endregion

                        ValoreDaSpalmare = 0;
                    }

                }
                // The same 0.001 tolerance check applies; the message names this method.
                ValoreTotaleSpalmato = Math.Round(ValoreTotaleSpalmato, 9);
                if (Math.Abs(ValoreTotaleSpalmato - (decimal)promo.Valore) > 0.001M)
                {
                    Result = -1;
                    _ElencoErrori.Add("SpalmaEvoArticoloSuccessivo - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        "Totale Sconti:" + promo.Valore.ToString("#0.00")
                        + "\r\n" + "Totale sconti spalmati: " + ValoreTotaleSpalmato.ToString("#0.00"));
                }
            }
            catch (Exception ex)
            {
                Result = -1;
                _ElencoErrori.Add("PROMO " + promo.Codice + " " + ex.ToString());
            }
            return Result;
        }

        #endregion


        #region OFFERTE

        /// <summary>
        /// Runs the offer steps in a fixed order and stops at the first one that does not return 0,
        /// returning that result. SpalmaOfferteSuArticolo runs before SpalmaOfferteSubtotale, so
        /// the subtotal shares are based on net prices it has already lowered.
        /// </summary>
        int SpalmaOfferte()
        {
            int Result = 0;

            Result = SpalmaOffMxN_Tipo2();
            if (Result == 0)
            {
                Result = SpalmaOfferteSuArticolo();
            }
            if (Result == 0)
            {
                Result = SpalmaOffertePercSuGruppoPLU();
            }
            if (Result == 0)
            {
                Result = SpalmaOfferteAmtSuGruppoPLU();
            }
            if (Result == 0)
            {
                Result = SpalmaOfferteSubtotale();
            }
            return Result;
        }

        /// <summary>
        /// Spreads each immediate offer (vcScattoRitardato 0) with effect code 2 or 4 over the
        /// receipt lines that carry the offer's PLU, up to the quantity the offer needs. Amounts
        /// are added to net prices and recorded with the sign flipped, so a negative amount is a
        /// discount. Returns -1 and logs when the total spread and the expected total differ by
        /// more than 0.001, or when an exception occurs.
        /// </summary>
        int SpalmaOfferteSuArticolo()
        {
            int Result = 0;

            List<OFFERTA_SCT> _ListaSconti = new List<OFFERTA_SCT>();

            for (int i = 0; i < _ElencoOfferte.Count; i++)
            {
                if (_ElencoOfferte[i].vsCodiceEffetto == 4 || _ElencoOfferte[i].vsCodiceEffetto == 2)
                {
                    if (_ElencoOfferte[i].vcScattoRitardato == 0)
                    {
                        _ListaSconti.Add((OFFERTA_SCT)_ElencoOfferte[i]);
                    }
                }
            }

            decimal TotaleSconti = 0;
            // The expected total is the sum of the same offers' amounts rounded to cents, with the
            // sign flipped. It covers all offers together, so the final check cannot tell which
            // offer fell short.
            for (int i = 0; i < _ElencoOfferte.Count; i++)
            {
                if (_ElencoOfferte[i].vsCodiceEffetto == 4 || _ElencoOfferte[i].vsCodiceEffetto == 2)
                {
                    if (_ElencoOfferte[i].vcScattoRitardato == 0)
                    {
                        TotaleSconti = TotaleSconti + (decimal)Math.Round(_ElencoOfferte[i].vdAmount, 2);
                    }
                }
            }
            TotaleSconti = Math.Round(-1m * TotaleSconti, 2);

            decimal ValoreTotaleSpalmato = 0;
            try
            {
                foreach (OFFERTA_SCT OffertaScelta in _ListaSconti)
                {
                    // ValoreDaSpalmare holds the part of this offer still to place and moves
                    // toward 0 as shares are applied.
                    decimal ValoreDaSpalmare = (decimal)Math.Round(OffertaScelta.vdAmount, 2);
                    int indiceUltimoArticoliSominDaStccare = -1;
                    decimal PrezzoNettoMax = 0;
                    decimal ImportoDaScontare = 0;
                    List<Articolo> ListaArticoli_xOfferta = new List<Articolo>();
                    // The required quantity is vdSogliaPluNum × vsNumeroScatti, or just
                    // vsNumeroScatti when the threshold is 0. Example: a threshold of 3 with 2
                    // triggers needs 6 units; a threshold of 0 with 2 triggers needs 2.
                    decimal QtaMinimaDaStaccare = (decimal)OffertaScelta.vdSogliaPluNum;//Qta plu richiesta NEGLI SCONTI VALORE
                    if (QtaMinimaDaStaccare == 0)
                    {
                        QtaMinimaDaStaccare = OffertaScelta.vsNumeroScatti;
                    }
                    else
                    {
                        QtaMinimaDaStaccare = QtaMinimaDaStaccare * OffertaScelta.vsNumeroScatti;
                    }
                    decimal TotaleQtaDaScattoScontoCoupon = 0;
                    // Gathers the matching valid lines in receipt order, summing their net prices
                    // and whole quantities. It stops as soon as the quantity reaches the
                    // requirement, so a requirement of 0 stops after the first receipt line.
                    for (int i = 0; i < _ElencoArticoli.Count; i++)
                    {
                        // The PLU comes from a fixed char array: NUL characters become spaces and
                        // the result is trimmed before the comparison.
                        string PlunOfferta =
                        new string(OffertaScelta.acCodPluBollCoup).Replace('\0', ' ').Trim();
                        if (_ElencoArticoli[i].CodicePlu == PlunOfferta && _ElencoArticoli[i].Validita == 'V')
                        {
                            ImportoDaScontare = ImportoDaScontare + (decimal)_ElencoArticoli[i].PrezzoNettoDiVendita;
                            ListaArticoli_xOfferta.Add(_ElencoArticoli[i]);
                            TotaleQtaDaScattoScontoCoupon = TotaleQtaDaScattoScontoCoupon + (int)_ElencoArticoli[i].Quantita;
                        }
                        if (TotaleQtaDaScattoScontoCoupon >= QtaMinimaDaStaccare)
                        {
                            break;
                        }
                    }

                    // The quantity counter is reset so the second pass can track how much of the
                    // requirement each line uses up.
                    TotaleQtaDaScattoScontoCoupon = 0;

                    for (int i = 0; i < ListaArticoli_xOfferta.Count; i++)
                    {
                        if (TotaleQtaDaScattoScontoCoupon < QtaMinimaDaStaccare)
                        {
                            Articolo ArticoloDaScontare = ListaArticoli_xOfferta[i];
                            decimal ValoreDaScontare = 0;//valore sconto da aggindere al articolo
                            if (ImportoDaScontare != 0)
                            {
                                // The share is the line's part of the gathered net total, rounded
                                // to cents. Example: an offer of -1.00 over three lines of 1.00
                                // gives -0.33 each, so -0.99 is placed and -0.01 is left.
                                ValoreDaScontare =
                                      Math.Round(((decimal)ArticoloDaScontare.PrezzoNettoDiVendita * (decimal)Math.Round(OffertaScelta.vdAmount, 2) / ImportoDaScontare), 2);
                            }
                            else
                            {
                                // When the gathered total is zero, the share follows quantity
                                // instead and is not rounded. Example: a 2-unit line out of 6
                                // required takes a third of the amount.
                                ValoreDaScontare =
                                    ((decimal)ArticoloDaScontare.Quantita / QtaMinimaDaStaccare * (decimal)Math.Round(OffertaScelta.vdAmount, 2));
                            }
                            // new Decimal(1, 0, 0, true, 2) is -0.01. A positive-priced line whose
                            // share rounds to 0 still takes one cent as long as something remains.
                            // Otherwise, a share more negative than the remainder is cut to the
                            // remainder.
                            if (Math.Round(ArticoloDaScontare.PrezzoNettoDiVendita, 2) > 0 && ValoreDaScontare == 0 && ValoreDaSpalmare != 0)
                            {
                                //copre caso prezzo netto piu basso di 0.01 e tutto lo sconto viene inserito dal piu alto
                                ValoreDaScontare = new Decimal(1, 0, 0, true, 2);
                            }
                            else if ((-1 * ValoreDaScontare) > (-1 * ValoreDaSpalmare))
                            {
                                ValoreDaScontare = ValoreDaSpalmare;
                            }

                            // The net price is rounded to cents after the share is added. The
                            // automatic total grows by the share's magnitude, and the count grows
                            // by the offer's number of triggers.
                            ArticoloDaScontare.PrezzoNettoDiVendita = (double)Math.Round((decimal)ArticoloDaScontare.PrezzoNettoDiVendita + ValoreDaScontare, 2);
                            ArticoloDaScontare.ValoreTotaleScontiAutomatici = CommonDefine.SommaDouble(ArticoloDaScontare.ValoreTotaleScontiAutomatici, (-1) * (double)ValoreDaScontare);
                            ArticoloDaScontare.NumeroScontiAutomatici += OffertaScelta.vsNumeroScatti;

                            //a livello fidelity
                            if ((OffertaScelta.vcFlagCause & 1) == 1)
                            {
                                ArticoloDaScontare.ValoreTotaleScontiFidelity = CommonDefine.SommaDouble(ArticoloDaScontare.ValoreTotaleScontiFidelity, (-1) * (double)ValoreDaScontare);
                                ArticoloDaScontare.NumeroScontiFidelity += OffertaScelta.vsNumeroScatti;
                                ArticoloDaScontare.ValoreTotaleScontiFidelityOldStile = CommonDefine.SommaDouble(ArticoloDaScontare.ValoreTotaleScontiFidelityOldStile,
                                    (-1) * (double)ValoreDaScontare);
                                ArticoloDaScontare.NumeroScontiFidelityOldStile += OffertaScelta.vsNumeroScatti;
                            }
                            else
                            {
                                ArticoloDaScontare.ValoreTotaleScontiAutomaticiOldStile = CommonDefine.SommaDouble(ArticoloDaScontare.ValoreTotaleScontiAutomaticiOldStile,
                                    (-1) * (double)ValoreDaScontare);
                                ArticoloDaScontare.NumeroScontiAutomaticiOldStile += OffertaScelta.vsNumeroScatti;
                            }
                            // Both the spread total and the per-code dictionary store the positive
                            // magnitude. The dictionary is keyed by vsCodice as text.
                            ValoreTotaleSpalmato = ValoreTotaleSpalmato + -1m * ValoreDaScontare;
                            if (!ArticoloDaScontare.ElencoLegacyPromoApplicate.ContainsKey(OffertaScelta.vsCodice.ToString()))
                                ArticoloDaScontare.ElencoLegacyPromoApplicate.Add(OffertaScelta.vsCodice.ToString(), 0);
                            ArticoloDaScontare.ElencoLegacyPromoApplicate[OffertaScelta.vsCodice.ToString()] += -1m * ValoreDaScontare;

                            //spalmo qta richiesta da listino
                            double QtaDaScsaldare = 0;
                            // A single-unit line uses its whole quantity and sets QuantitaScontata
                            // to it. For a larger line, only what is still needed is used.
                            // Example: with 6 required, 4 already used and a line of 3, 2 units
                            // are used. QuantitaScontata is set to that number only if, in whole
                            // units, it does not already exceed it.
                            if ((int)ArticoloDaScontare.Quantita == 1)
                            {
                                QtaDaScsaldare = ArticoloDaScontare.Quantita;
                                ArticoloDaScontare.QuantitaScontata = ArticoloDaScontare.Quantita;
                            }
                            else
                            {
                                if (QtaMinimaDaStaccare - TotaleQtaDaScattoScontoCoupon >= (decimal)(int)ArticoloDaScontare.Quantita)
                                {
                                    QtaDaScsaldare = ArticoloDaScontare.Quantita;
                                }
                                else
                                {
                                    QtaDaScsaldare = (double)(QtaMinimaDaStaccare - TotaleQtaDaScattoScontoCoupon);
                                }
                                if ((int)ArticoloDaScontare.QuantitaScontata - (int)QtaDaScsaldare <= 0)
                                {
                                    ArticoloDaScontare.QuantitaScontata = QtaDaScsaldare;
                                }
                            }
                            TotaleQtaDaScattoScontoCoupon = TotaleQtaDaScattoScontoCoupon + (decimal)QtaDaScsaldare;

                            // The line is found again in _ElencoArticoli by PLU and
                            // ProgressivoNelloScontrino, written back, and checked for the highest
                            // net price. Here the tracked index points into _ElencoArticoli. In
                            // the -0.33 example every line ends at 0.67 and the first keeps the
                            // index.
                            for (int j = 0; j < _ElencoArticoli.Count; j++)
                            {
                                if (ArticoloDaScontare.CodicePlu.CompareTo(_ElencoArticoli[j].CodicePlu) == 0 &&
                                    ArticoloDaScontare.ProgressivoNelloScontrino == _ElencoArticoli[j].ProgressivoNelloScontrino)
                                {
                                    _ElencoArticoli[j] = ArticoloDaScontare;

                                    if (CommonDefine.SottraiDouble(ArticoloDaScontare.PrezzoNettoDiVendita, (double)PrezzoNettoMax) > 0.001)
                                    {
                                        indiceUltimoArticoliSominDaStccare = j;
                                        PrezzoNettoMax = (decimal)ArticoloDaScontare.PrezzoNettoDiVendita;
                                    }
                                }
                            }
                            // Subtracting a negative share moves the remainder toward zero; the
                            // cap above keeps it from overshooting.
                            ValoreDaSpalmare -= ValoreDaScontare;
                        }
                    }

                    // The leftover goes onto the tracked line when that line's net price stays
                    // above zero afterwards. In the example it drops from 0.67 to 0.66. If the
                    // price would not stay above zero, the leftover remains and the final check
                    // reports it.
                    if (ValoreDaSpalmare != 0 && (PrezzoNettoMax + ValoreDaSpalmare) > 0)
                    {
                        //PARTE SU SINGOLO ARTICOLO

                        _ElencoArticoli[indiceUltimoArticoliSominDaStccare].PrezzoNettoDiVendita =
                            (double)((decimal)Math.Round(_ElencoArticoli[indiceUltimoArticoliSominDaStccare].PrezzoNettoDiVendita, 2) + ValoreDaSpalmare);

                        _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiAutomatici =
                            (double)Math.Round((decimal)_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiAutomatici - ValoreDaSpalmare, 2);

                        // Only effect codes 2 and 4 reach this method, so this test always passes.
                        // The leftover therefore always reaches the fidelity or old-style totals,
                        // but the counters are not incremented.
                        if (OffertaScelta.vsCodiceEffetto != 1 && OffertaScelta.vsCodiceEffetto != 3)
                        {
                            if ((OffertaScelta.vcFlagCause & 1) == 1)
                            {
                                _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiFidelity =
                                    (double)Math.Round((decimal)_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiFidelity - ValoreDaSpalmare, 2);

                                //a livello fidelity
                                _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiFidelityOldStile =
                                    (double)Math.Round((decimal)_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiFidelityOldStile - ValoreDaSpalmare, 2);
                            }
                            else
                            {
                                _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiAutomaticiOldStile =
                                    (double)Math.Round((decimal)_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiAutomaticiOldStile - ValoreDaSpalmare, 2);
                            }
                        }
                        ValoreTotaleSpalmato = ValoreTotaleSpalmato + -1m * ValoreDaSpalmare;

                        if (!_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ElencoLegacyPromoApplicate.ContainsKey(OffertaScelta.vsCodice.ToString()))
                            _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ElencoLegacyPromoApplicate.Add(OffertaScelta.vsCodice.ToString(), 0);
                        _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ElencoLegacyPromoApplicate[OffertaScelta.vsCodice.ToString()] += -1m * ValoreDaSpalmare;

                        ValoreDaSpalmare = 0;
                    }
                }

                // Compares the combined spread of all offers with the expected total. A gap above
                // 0.001 marks the call as failed, and the prices already applied are left in
                // place.
                if (Math.Abs(ValoreTotaleSpalmato - TotaleSconti) > 0.001M)
                {
                    Result = -1;
                    _ElencoErrori.Add("SpalmaOfferteSuArticolo - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        " Totale su articolo "
                        + ":" + TotaleSconti.ToString("#0.00")
                        + "\r\n" + "Totale sconti subtotale spalmati: " + ValoreTotaleSpalmato.ToString("#0.00"));
                }
            }
            catch (Exception ex)
            {
                Result = -1;
                // The message carries only the exception text, without the offer code.
                _ElencoErrori.Add(ex.ToString());
            }
            return Result;
        }

        /// <summary>
        /// Spreads each immediate offer with effect code 1 or 3 over the whole receipt, and only
        /// offers with a non-positive amount are processed. It works on PozzoAppoggioCalcoli as a
        /// scratch copy of each net price and copies it back into PrezzoNettoDiVendita at the end.
        /// Returns -1 when the spread differs from the expected total, or when an exception occurs.
        /// </summary>
        int SpalmaOfferteSubtotale()
        {

            int Result = 0;

            List<OFFERTA_SCT> _ListaSconti = new List<OFFERTA_SCT>();

            for (int i = 0; i < _ElencoOfferte.Count; i++)
            {
                if (_ElencoOfferte[i].vsCodiceEffetto == 3 || _ElencoOfferte[i].vsCodiceEffetto == 1)
                {
                    if (_ElencoOfferte[i].vcScattoRitardato == 0)
                    {
                        _ListaSconti.Add((OFFERTA_SCT)_ElencoOfferte[i]);
                    }
                }
            }
            decimal ImportoTotaleComplessivo = 0;//DEVONO ESSERE SCONTABILE SUBTOTALE E VENDIBILE
            decimal TotaleVendibile = 0;//LA SOMMA SE NON CREO ECCESSIVI ERRORI può essere sommato a l'altro valore
            decimal MaxImportoTotaleComplessivo_xRipartizione = 0;

            // Each scratch copy is reset from the current net price. TotaleVendibile sums the
            // valid lines priced above zero after rounding to cents. ImportoTotaleComplessivo sums
            // the subset with ScontabileSubtotale 1. Both sums are computed once, so later offers
            // use the same bases even after earlier offers have applied.
            for (int i = 0; i < _ElencoArticoli.Count; i++)
            {
                _ElencoArticoli[i].PozzoAppoggioCalcoli = _ElencoArticoli[i].PrezzoNettoDiVendita;
                decimal PrezzoNettoDiVendita = (decimal)Math.Round(_ElencoArticoli[i].PrezzoNettoDiVendita, 2);
                if (_ElencoArticoli[i].Validita == 'V' && PrezzoNettoDiVendita > 0)
                {
                    TotaleVendibile = TotaleVendibile + (decimal)Math.Round(_ElencoArticoli[i].PrezzoNettoDiVendita, 2);
                    if (_ElencoArticoli[i].ScontabileSubtotale == 1)
                    {
                        ImportoTotaleComplessivo = ImportoTotaleComplessivo + (decimal)Math.Round(_ElencoArticoli[i].PrezzoNettoDiVendita, 2);
                    }
                }
            }
            // The expected total counts only negative amounts, matching the loop below, which
            // skips positive ones. Zero amounts add nothing.
            decimal TotaleSconti = 0;
            for (int i = 0; i < _ElencoOfferte.Count; i++)
            {
                if (_ElencoOfferte[i].vsCodiceEffetto == 3 || _ElencoOfferte[i].vsCodiceEffetto == 1)
                {
                    if (_ElencoOfferte[i].vcScattoRitardato == 0)
                    {
                        decimal _ValoreDaAggSln = (decimal)Math.Round(_ElencoOfferte[i].vdAmount, 2);
                        if (_ValoreDaAggSln < 0)
                            TotaleSconti = TotaleSconti + _ValoreDaAggSln;
                    }
                }
            }
            TotaleSconti = Math.Round(-1m * TotaleSconti, 9);
            decimal ValoreTotaleSpalmato = 0;
            try
            {
                foreach (OFFERTA_SCT OffertaScelta in _ListaSconti)
                {
                    // ValoreDaSpalmare keeps the full amount as the numerator of every share.
                    // ValoreDaSpalmareOriginale is the remainder, reduced as shares are placed.
                    decimal ValoreDaSpalmare = (decimal)Math.Round(OffertaScelta.vdAmount, 2);
                    decimal ValoreDaSpalmareOriginale = (decimal)Math.Round(OffertaScelta.vdAmount, 2);
                    if (!(ValoreDaSpalmare > 0))
                    {
                        int indiceUltimoArticoliSominDaStccare = -1;
                        decimal PrezzoNettoMax = 0;
                        bool ScontabileSubtotale = false;
                        // se = prima valuto se posso ripartire al netto o deveo inserire tutto al lordo
                        if (ImportoTotaleComplessivo - -1m * ValoreDaSpalmare >= 0 && ImportoTotaleComplessivo > 0)
                        {
                            ScontabileSubtotale = true;
                            MaxImportoTotaleComplessivo_xRipartizione = ImportoTotaleComplessivo;
                        }
                        else
                        {
                            //non calcolo quello a meno
                            MaxImportoTotaleComplessivo_xRipartizione = TotaleVendibile;
                        }
                        // With nothing to spread over, all remaining offers are skipped, not just
                        // this one. The final check then reports the shortfall.
                        if (MaxImportoTotaleComplessivo_xRipartizione == 0)
                            break;
                        // Eligibility is tested on PrezzoNettoDiVendita, which this loop never
                        // changes, so the same lines qualify for every offer.
                        for (int i = 0; i < _ElencoArticoli.Count; i++)
                        {
                            if (_ElencoArticoli[i].Validita == 'V' && (decimal)Math.Round(_ElencoArticoli[i].PrezzoNettoDiVendita, 2) > 0)//metto controllo ma non necesserio
                            {
                                if (ScontabileSubtotale && _ElencoArticoli[i].ScontabileSubtotale != 1)
                                {
                                    continue;
                                }
                                Articolo ArticoloDaScontare = _ElencoArticoli[i];
                                decimal ValoreDaScontare = 0;//valore sconto da aggindere al articolo
                                if (MaxImportoTotaleComplessivo_xRipartizione != 0)
                                {
                                    // The share is the line's rounded net price × the full amount
                                    // / the base, rounded to cents. Example: -5.00 over lines of
                                    // 30.00 and 20.00 (base 50.00) gives -3.00 and -2.00.
                                    ValoreDaScontare =
                                        Math.Round((
                                        (decimal)Math.Round(ArticoloDaScontare.PrezzoNettoDiVendita, 2) * ValoreDaSpalmare / MaxImportoTotaleComplessivo_xRipartizione),
                                        2);
                                    // A positive-priced line whose share rounds to 0 takes -0.01
                                    // while a remainder is left. Otherwise, a share larger in size
                                    // than the remainder is cut to the remainder.
                                    if (Math.Round(ArticoloDaScontare.PrezzoNettoDiVendita, 2) > 0 && ValoreDaScontare == 0 && ValoreDaSpalmareOriginale != 0)
                                    {
                                        //copre caso prezzo netto piu basso di 0.01 e tutto lo sconto viene inserito dal piu alto
                                        ValoreDaScontare = new Decimal(1, 0, 0, true, 2);
                                    }
                                    else if (Math.Abs(ValoreDaScontare) > Math.Abs(ValoreDaSpalmareOriginale))
                                    {
                                        ValoreDaScontare = ValoreDaSpalmareOriginale;
                                    }
                                }

                                // A zero share leaves the line untouched and keeps it out of the
                                // highest-price tracking.
                                if (ValoreDaScontare != 0)
                                {
                                    ArticoloDaScontare.PozzoAppoggioCalcoli = (double)((decimal)Math.Round(ArticoloDaScontare.PozzoAppoggioCalcoli, 2) + ValoreDaScontare);
                                    ArticoloDaScontare.ValoreTotaleScontiAlSubtotale =
                                        (double)Math.Round((decimal)Math.Round(ArticoloDaScontare.ValoreTotaleScontiAlSubtotale, 2) - ValoreDaScontare, 2);
                                    ValoreTotaleSpalmato = ValoreTotaleSpalmato - ValoreDaScontare;
                                    if (!ArticoloDaScontare.ElencoLegacyPromoApplicate.ContainsKey(OffertaScelta.vsCodice.ToString()))
                                        ArticoloDaScontare.ElencoLegacyPromoApplicate.Add(OffertaScelta.vsCodice.ToString(), 0);
                                    ArticoloDaScontare.ElencoLegacyPromoApplicate[OffertaScelta.vsCodice.ToString()] += -1m * ValoreDaScontare;
                                    //a livello fidelity
                                    if ((OffertaScelta.vcFlagCause & 1) == 1)
                                    {
                                        ArticoloDaScontare.ValoreTotaleScontiFidelity = (double)Math.Round((decimal)Math.Round(ArticoloDaScontare.ValoreTotaleScontiFidelity, 2) - ValoreDaScontare, 2);
                                    }

                                    // The highest-price tracking uses the scratch value, with a
                                    // strict 0.001 margin, so the first line wins on ties.
                                    // Example: -1.00 over three lines of 1.00 gives -0.33 each;
                                    // all end at 0.67, the first line is kept and -0.01 remains.
                                    if (CommonDefine.SottraiDouble(ArticoloDaScontare.PozzoAppoggioCalcoli, (double)PrezzoNettoMax) > 0.001)
                                    {
                                        indiceUltimoArticoliSominDaStccare = i;
                                        PrezzoNettoMax = (decimal)ArticoloDaScontare.PozzoAppoggioCalcoli;
                                    }
                                    _ElencoArticoli[i] = ArticoloDaScontare;
                                    ValoreDaSpalmareOriginale = ValoreDaSpalmareOriginale - ValoreDaScontare;
                                }
                                // Once the remainder is exactly 0, later lines get no share for
                                // this offer.
                                if (ValoreDaSpalmareOriginale == 0)
                                    break;
                            }
                        }

                        // The leftover goes onto the tracked line if its scratch price does not go
                        // below zero. In the example it drops from 0.67 to 0.66. Unlike the
                        // per-article step, an end price of exactly zero is allowed here. The
                        // line's subtotal and fidelity totals take the leftover, but no counts
                        // change.
                        if (ValoreDaSpalmareOriginale != 0 && (PrezzoNettoMax + ValoreDaSpalmareOriginale) >= 0)
                        {
                            //errori di aggiustamento fine modifico quello con prezzo netto piu alto anche se saltuale
                            _ElencoArticoli[indiceUltimoArticoliSominDaStccare].PozzoAppoggioCalcoli =
                                (double)((decimal)Math.Round(_ElencoArticoli[indiceUltimoArticoliSominDaStccare].PozzoAppoggioCalcoli, 2) + ValoreDaSpalmareOriginale);
                            _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiAlSubtotale =
                                (double)Math.Round((decimal)_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiAlSubtotale - ValoreDaSpalmareOriginale, 2);

                            //a livello fidelity
                            if ((OffertaScelta.vcFlagCause & 1) == 1)
                            {
                                _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiFidelity =
                                    (double)Math.Round((decimal)Math.Round(_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ValoreTotaleScontiFidelity, 2) - ValoreDaSpalmareOriginale, 2);
                            }
                            ValoreTotaleSpalmato = ValoreTotaleSpalmato + -1m * ValoreDaSpalmareOriginale;

                            if (!_ElencoArticoli[indiceUltimoArticoliSominDaStccare].ElencoLegacyPromoApplicate.ContainsKey(OffertaScelta.vsCodice.ToString()))
                                _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ElencoLegacyPromoApplicate.Add(OffertaScelta.vsCodice.ToString(), 0);
                            _ElencoArticoli[indiceUltimoArticoliSominDaStccare].ElencoLegacyPromoApplicate[OffertaScelta.vsCodice.ToString()] += -1m * ValoreDaSpalmareOriginale;

                            ValoreDaSpalmareOriginale = 0;
                        }
                    }
                }
                // Lines that took no share get back the price they had at the start, because the
                // scratch value was copied from it.
                for (int i = 0; i < _ElencoArticoli.Count; i++)
                {
                    //in alto applico per ultima cosa prezzocalcolato - pozzoApp per avere la ripartizione
                    _ElencoArticoli[i].PrezzoNettoDiVendita = _ElencoArticoli[i].PozzoAppoggioCalcoli;
                }
                // After rounding to 9 places, any difference fails, even one below a cent. This is
                // stricter than the 0.001 tolerance used by the other steps.
                ValoreTotaleSpalmato = Math.Round(ValoreTotaleSpalmato, 9);
                // Spreading more or less than the expected total is reported as an error.
                if (ValoreTotaleSpalmato - TotaleSconti != 0)
                {
                    Result = -1;
                    _ElencoErrori.Add("SpalmaOfferteSubtotale - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        " Totale Sconti subtotale "
                        + ":" + TotaleSconti.ToString("#0.00")
                        + "\r\n" + "Totale sconti subtotale spalmati: " + ValoreTotaleSpalmato.ToString("#0.00"));
                }
            }
            catch (Exception ex)
            {
                // The message carries only the exception text, without the offer code.
                Result = -1;
                _ElencoErrori.Add(ex.ToString());
            }
            return Result;
        }
        #endregion


    }
}
