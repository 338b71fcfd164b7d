/*
 * Spreads receipt-level offer amounts over the articles in _ElencoArticoli. Each article's net
 * price is lowered by a share proportional to its rounded price, and that share is added to the
 * article's discount totals. Each spreading method picks offers from _ElencoOfferte by effect code
 * and delayed-trigger flag, collects the articles to share among, applies cent-rounded shares
 * while tracking a residue, and puts a small leftover on the highest-priced updated article. It
 * then compares the total spread with the negated sum of the selected offers' amounts; on any
 * difference or exception it appends a message to _ElencoErrori and returns -1. A separate group
 * of helpers reads option 119 from an Opzioni.Tab file and uses it to sort or reverse a list of
 * articles by effective price.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        /// <summary>
        /// Spreads each effect-5 offer with fcValid 86 and no delayed trigger over the valid
        /// articles linked to it. Returns 0, or -1 when an exception occurs or the spread total
        /// differs from the offers' total. Articles keep the changes already made even when -1 is
        /// returned.
        /// </summary>
        private int SpalmaOffMxN_Tipo2()
        {
            int Ret = 0;

            // Only offers passing both filters are spread here; every other offer is ignored and
            // also left out of the expected total.
            List<LibUtilitySct.OFFERTA_SCT> ElencoOffMxN = new List<LibUtilitySct.OFFERTA_SCT>();

            for (int ii = 0; ii < _ElencoOfferte.Count; ii++)
            {
                if (_ElencoOfferte[ii].fcValid == 86 && _ElencoOfferte[ii].vsCodiceEffetto == 5)
                {
                    if (_ElencoOfferte[ii].vcScattoRitardato == 0)
                        ElencoOffMxN.Add((LibUtilitySct.OFFERTA_SCT)_ElencoOfferte[ii]);
                }
            }

            // Memorizzo il valore totale
            decimal valoreTotaleSconti = 0;
            // The expected total is the negated sum of the offers' amounts, each rounded to two
            // places: amounts of -1.50 and -2.25 give 3.75. It stays 0 when no offer qualifies, so
            // the final check then passes.
            if (ElencoOffMxN.Count > 0)
            {
                foreach (LibUtilitySct.OFFERTA_SCT o in ElencoOffMxN)
                {
                    valoreTotaleSconti += (decimal)Math.Round(o.vdAmount, 2);
                }

                valoreTotaleSconti = Math.Round((decimal)(-1) * valoreTotaleSconti, 2);
            }

            decimal TotValoreScontiSpalmati = 0;

            try
            {
                foreach (LibUtilitySct.OFFERTA_SCT o in ElencoOffMxN)
                {
                    decimal valoreTotaleArticoliOfferta = 0;
                    List<Articolo> ElencoArt = new List<Articolo>();
                    int Quantita = 0; int k = 0;
                    // ValoreSconto stays fixed as the amount to divide. ResiduoSconto starts equal
                    // to it and shrinks by each applied share, keeping the sign of vdAmount.
                    decimal ValoreSconto = (decimal)Math.Round(o.vdAmount, 2);
                    decimal ResiduoSconto = (decimal)Math.Round(o.vdAmount, 2);
                    int IndiceArticoloMax = -1;
                    decimal PrezzoArticoloMax = 0;

                    // Unit limit is the threshold vdSogliaPluNum times vsNumeroScatti, or just
                    // vsNumeroScatti when the threshold is 0. For example, threshold 2 with 3
                    // triggers gives 6 units.
                    Quantita = (int)o.vdSogliaPluNum;
                    if (Quantita == 0)
                        Quantita = o.vsNumeroScatti;
                    else
                        Quantita = Quantita * o.vsNumeroScatti;

                    // A PLU code on the offer restricts the spread to articles with that code, but
                    // only when at least one receipt article has it; otherwise the code is cleared
                    // and the restriction dropped. Both comparisons trim the code and turn NUL
                    // characters into spaces first.
                    string CodicePluBollino = ConvertiCharArrayToString(o.acCodPluBollCoup).Trim();
                    if (CodicePluBollino != string.Empty)
                    {
                        bool Trovato = false;
                        for (int m = 0; m < _ElencoArticoli.Count; m++)
                        {
                            if (_ElencoArticoli[m].CodicePlu == new string(o.acCodPluBollCoup).Replace('\0', ' ').Trim())
                            {
                                Trovato = true;
                                break;
                            }
                        }
                        if (!Trovato)
                            CodicePluBollino = string.Empty;
                    }

                    // Calcolo il valore degli articoli a cui puo' essere spalmata l'offerta
                    for (int j = 0; j < _ElencoArticoli.Count; j++)
                    {
                        // Eligible articles are valid ('V') and list the offer's code among their
                        // quantity or amount links. Their rounded net prices are summed as the
                        // divisor for the shares, and their quantities are added to k.
                        bool CodPluBollCouOk = true;
                        if (CodicePluBollino != string.Empty && _ElencoArticoli[j].CodicePlu != new string(o.acCodPluBollCoup).Replace('\0', ' ').Trim())
                            CodPluBollCouOk = false;

                        if (CodPluBollCouOk && _ElencoArticoli[j].Validita == 'V')
                        {
                            if (_ElencoArticoli[j].LegameOfferteInQuantita.Contains(o.vsCodice) || _ElencoArticoli[j].LegameOfferteInAmmontare.Contains(o.vsCodice))
                            {
                                valoreTotaleArticoliOfferta += (decimal)Math.Round(_ElencoArticoli[j].PrezzoNettoDiVendita, 2);
                                ElencoArt.Add(_ElencoArticoli[j]);
                                k += (int)_ElencoArticoli[j].Quantita;
                            }
                        }
                        // Collection stops once the accumulated quantity reaches the unit limit,
                        // checked after every article whether eligible or not; with a limit of 0
                        // it stops after the first article.
                        if (k >= Quantita)
                            break;
                    }

                    // k is reset so the spread loop counts discounted units afresh; collected
                    // articles beyond the unit limit get no share.
                    k = 0;
                    // Spalmo l'offerta
                    for (int j = 0; j < ElencoArt.Count; j++)
                    {
                        if (k < Quantita)
                        {
                            Articolo articolo = ElencoArt[j];
                            decimal ValSpalmato = 0;

                            // Share is price times offer amount divided by the eligible total,
                            // rounded to cents. With -3.00 over articles at 4.00 and 6.00 (total
                            // 10.00), the shares are -1.20 and -1.80.
                            ValSpalmato = Math.Round((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) * ValoreSconto / valoreTotaleArticoliOfferta, 2);

                            // A positive-priced article whose share rounds to 0 still gets -0.01
                            // while some residue remains. Otherwise a share larger in magnitude
                            // than the residue is cut to the residue, so the offer is not spread
                            // beyond its amount.
                            if ((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) > 0 && ValSpalmato == 0 && ResiduoSconto != 0)
                                ValSpalmato = (decimal)(-0.01);
                            else if (((decimal)(-1) * ValSpalmato) > ((decimal)(-1) * ResiduoSconto))
                                ValSpalmato = ResiduoSconto;

                            // The share is added to the price and its negation to the automatic
                            // discount total, so with a negative amount the price drops and the
                            // discount total rises.
                            articolo.PrezzoNettoDiVendita = (double)((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) + ValSpalmato);
                            articolo.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiAutomatici, 2) + (decimal)(-1) * ValSpalmato);

                            // Bit 0 of vcFlagCause sends the share to the fidelity old-style total
                            // and counter, otherwise to the automatic old-style ones; both store
                            // the positive value of the share.
                            if (((o.vcFlagCause & 1) == 1))
                            {
                                articolo.ValoreTotaleScontiFidelityOldStile = Math.Round(CommonDefine.SommaDouble(articolo.ValoreTotaleScontiFidelityOldStile, (double)((decimal)(-1) * ValSpalmato)), 2);
                                articolo.NumeroScontiFidelityOldStile++;
                            }
                            else
                            {
                                articolo.ValoreTotaleScontiAutomaticiOldStile = Math.Round(CommonDefine.SommaDouble(articolo.ValoreTotaleScontiAutomaticiOldStile, (double)((decimal)(-1) * ValSpalmato)), 2);
                                articolo.NumeroScontiAutomaticiOldStile++;
                            }

                            // Kept positive so it can be compared directly with valoreTotaleSconti
                            // at the end.
                            TotValoreScontiSpalmati += (decimal)(-1) * ValSpalmato;

                            // Memorizzo le promo qui applicate per mostrarle nel feedback
                            if (!articolo.ElencoLegacyPromoApplicate.ContainsKey(o.vsCodice.ToString()))
                                articolo.ElencoLegacyPromoApplicate.Add(o.vsCodice.ToString(), 0);
                            // The map is keyed by the offer code as text and accumulates positive
                            // amounts, so offers sharing a code add into one entry.
                            articolo.ElencoLegacyPromoApplicate[o.vsCodice.ToString()] += (decimal)(-1) * ValSpalmato;

                            // Memorizzo la quantita' scontata
                            double QuantitaSc = 0;
                            // A line whose integer quantity is 1 counts fully; otherwise it counts
                            // up to the units still allowed, e.g. limit 6, k 4 and quantity 3 give
                            // 2. QuantitaScontata is replaced only when its integer part does not
                            // exceed the new value, so a larger earlier value is kept.
                            if ((int)articolo.Quantita == 1)
                            {
                                QuantitaSc = articolo.Quantita;
                                articolo.QuantitaScontata = articolo.Quantita;
                            }
                            else
                            {
                                if ((Quantita - k) >= (int)articolo.Quantita)
                                    QuantitaSc = articolo.Quantita;
                                else
                                    QuantitaSc = Quantita - k;
                                if ((int)articolo.QuantitaScontata - (int)QuantitaSc <= 0)
                                    articolo.QuantitaScontata = QuantitaSc;

                            }
                            k += (int)QuantitaSc;

                            // The receipt entry with the same PLU code and progressive number is
                            // replaced with the updated article. Its index becomes
                            // IndiceArticoloMax when CommonDefine.SottraiDouble of its new price
                            // and PrezzoArticoloMax exceeds 0.001; this index into _ElencoArticoli
                            // later receives any leftover.
                            for (int m = 0; m < _ElencoArticoli.Count; m++)
                            {
                                if (articolo.CodicePlu.CompareTo(_ElencoArticoli[m].CodicePlu) == 0 && articolo.ProgressivoNelloScontrino == _ElencoArticoli[m].ProgressivoNelloScontrino)
                                {
                                    _ElencoArticoli[m] = articolo;
                                    if (CommonDefine.SottraiDouble(articolo.PrezzoNettoDiVendita, (double)(PrezzoArticoloMax)) > 0.001)
                                    {
                                        IndiceArticoloMax = m;
                                        PrezzoArticoloMax = (decimal)articolo.PrezzoNettoDiVendita;
                                    }
                                }
                            }

                            // In the 4.00 and 6.00 example the residue goes from -3.00 to -1.80
                            // and then to 0.00.
                            ResiduoSconto -= ValSpalmato;
                        }

                    }

                    // A leftover goes to the tracked article only if its price stays non-negative.
                    // For example, -1.00 over three articles at 2.00 gives three shares of -0.33
                    // and leaves -0.01. If the price would go negative, the leftover stays
                    // unspread and the final check reports it.
                    if (ResiduoSconto != 0 && (PrezzoArticoloMax + ResiduoSconto) >= 0)
                    {
                        _ElencoArticoli[IndiceArticoloMax].PrezzoNettoDiVendita = (double)((decimal)Math.Round(_ElencoArticoli[IndiceArticoloMax].PrezzoNettoDiVendita, 2) + ResiduoSconto);
                        _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomatici = (double)Math.Round((decimal)_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomatici - ResiduoSconto, 2);
                        // Only effect-5 offers reach this point, so this test always passes in
                        // this method; unlike the main spread, no discount counter is incremented
                        // for the leftover.
                        if (o.vsCodiceEffetto != 1 && o.vsCodiceEffetto != 3)
                        {
                            if (((o.vcFlagCause & 1) == 1))
                            {
                                _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelity = (double)Math.Round((decimal)_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelity - ResiduoSconto, 2);
                                _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelityOldStile = (double)Math.Round((decimal)_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelityOldStile - ResiduoSconto, 2);
                            }
                            else
                            {
                                _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomaticiOldStile = (double)Math.Round((decimal)_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomaticiOldStile - ResiduoSconto, 2);
                            }
                        }

                        TotValoreScontiSpalmati += (decimal)(-1) * ResiduoSconto;

                        // Memorizzo le promo qui applicate per mostrarle nel feedback
                        if (!_ElencoArticoli[IndiceArticoloMax].ElencoLegacyPromoApplicate.ContainsKey(o.vsCodice.ToString()))
                            _ElencoArticoli[IndiceArticoloMax].ElencoLegacyPromoApplicate.Add(o.vsCodice.ToString(), 0);
                        _ElencoArticoli[IndiceArticoloMax].ElencoLegacyPromoApplicate[o.vsCodice.ToString()] += (decimal)(-1) * ResiduoSconto;

                        ResiduoSconto = 0;

                    }

                }

                // After rounding to nine places, any nonzero difference, shortfall or excess, sets
                // Ret to -1 and logs both totals formatted to two decimals.
                TotValoreScontiSpalmati = Math.Round(TotValoreScontiSpalmati, 9);
                if (Math.Abs(TotValoreScontiSpalmati - valoreTotaleSconti) > 0)
                {
                    Ret = -1;
                    _ElencoErrori.Add("SpalmaOffMxN - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + valoreTotaleSconti.ToString("#0.00") +
                        "\r\nTotale sconti spalmati: " + TotValoreScontiSpalmati.ToString("#0.00"));
                }

            }
            catch (Exception e)
            {
                // An exception stops the spreading of later offers; articles updated before it
                // keep their changes and the exception text is logged.
                Ret = -1;
                _ElencoErrori.Add(e.ToString());
            }

            return Ret;
        }

        /// <summary>
        /// This spreads percentage offers (effects 10, 20, 12, no delayed trigger) across valid
        /// receipt items, in proportion to their share of TotaleArticoli(). Here the offer value is
        /// made positive up front, so shares are subtracted from prices.
        /// </summary>
        private int SpalmaOffertPercEmergenza2()
        {
            // Unlike SpalmaOffMxN_Tipo2, there is no fcValid filter and no per-article link or
            // unit limit: every valid article shares in every selected offer.
            int Ret = 0;

            List<LibUtilitySct.OFFERTA_SCT> ElencoOffPercEme = new List<LibUtilitySct.OFFERTA_SCT>();

            for (int ii = 0; ii < _ElencoOfferte.Count; ii++)
            {
                if (_ElencoOfferte[ii].vsCodiceEffetto == 10 || _ElencoOfferte[ii].vsCodiceEffetto == 20 || _ElencoOfferte[ii].vsCodiceEffetto == 12)
                {
                    if (_ElencoOfferte[ii].vcScattoRitardato == 0)
                        ElencoOffPercEme.Add((LibUtilitySct.OFFERTA_SCT)_ElencoOfferte[ii]);
                }
            }

            // Expected total is built in a second pass with the same filter, as the negated sum of
            // rounded amounts: -2.00 and -0.50 give 2.50.
            decimal valoreTotaleSconti = 0;
            for (int ii = 0; ii < _ElencoOfferte.Count; ii++)
            {
                if (_ElencoOfferte[ii].vsCodiceEffetto == 10 || _ElencoOfferte[ii].vsCodiceEffetto == 20 || _ElencoOfferte[ii].vsCodiceEffetto == 12)
                {
                    if (_ElencoOfferte[ii].vcScattoRitardato == 0)
                        valoreTotaleSconti += (decimal)Math.Round(_ElencoOfferte[ii].vdAmount, 2);
                }
            }
            valoreTotaleSconti = Math.Round((decimal)(-1) * valoreTotaleSconti, 2);

            decimal TotValoreScontiSpalmati = 0;
            decimal ValoreResiduoOfferta = 0;

            try
            {
                foreach (LibUtilitySct.OFFERTA_SCT o in ElencoOffPercEme)
                {
                    int IndiceArticoloMax = -1;
                    decimal PrezzoArticoloMax = 0;
                    // The offer value and its residue are both negated, so for a negative vdAmount
                    // they are positive and shares are subtracted from prices.
                    decimal ValoreSconto = (decimal)(-1) * (decimal)Math.Round(o.vdAmount, 2);
                    // TotaleArticoli() is called again for each offer, so a later offer is
                    // measured against prices already lowered by earlier ones.
                    decimal ValoreTotaleArticoli = (decimal)TotaleArticoli();
                    ValoreResiduoOfferta = (decimal)(-1) * (decimal)Math.Round(o.vdAmount, 2);

                    // Articles are visited in list order until the residue reaches zero or below.
                    for (int j = 0; j < _ElencoArticoli.Count; j++)
                    {
                        if (ValoreResiduoOfferta <= 0)
                            break;

                        Articolo articolo = _ElencoArticoli[j];
                        if (articolo.Validita != 'V')
                            continue;
                        decimal ValSpalmato = 0;

                        // For example, vdAmount -2.00 gives ValoreSconto 2.00. With
                        // TotaleArticoli() at 20.00, an article at 12.00 gets 1.20 and one at 8.00
                        // gets 0.80, leaving 0. Each share is capped at the residue.
                        ValSpalmato = Math.Round((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) * ValoreSconto / ValoreTotaleArticoli, 2);
                        if (ValSpalmato > ValoreResiduoOfferta)
                            ValSpalmato = ValoreResiduoOfferta;

                        if (ValSpalmato != 0)
                        {
                            // A share is applied only when the current price is strictly greater
                            // than it, so no article reaches zero or below; a skipped share stays
                            // in the residue.
                            if (((decimal)articolo.PrezzoNettoDiVendita).CompareTo(ValSpalmato) > 0)
                            {
                                articolo.PrezzoNettoDiVendita = (double)((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) - ValSpalmato);
                                articolo.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiAutomatici, 2) + ValSpalmato);
                                // Counters grow by vsNumeroScatti rather than by one. The highest
                                // remaining price among discounted articles is tracked as the
                                // leftover target, with IndiceArticoloMax indexing _ElencoArticoli
                                // directly.
                                articolo.NumeroScontiAutomatici += o.vsNumeroScatti;

                                if ((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) - PrezzoArticoloMax > 0)
                                {
                                    IndiceArticoloMax = j;
                                    PrezzoArticoloMax = (decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2);
                                }

                                if (((o.vcFlagCause & 1) == 1))
                                {
                                    articolo.NumeroScontiFidelity += o.vsNumeroScatti;
                                    articolo.NumeroScontiFidelityOldStile += o.vsNumeroScatti;
                                    articolo.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiFidelity, 2) + ValSpalmato);
                                    articolo.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiFidelityOldStile, 2) + ValSpalmato);
                                }
                                else
                                {
                                    articolo.NumeroScontiAutomaticiOldStile += o.vsNumeroScatti;
                                    articolo.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiAutomaticiOldStile, 2) + ValSpalmato);
                                }

                                TotValoreScontiSpalmati += ValSpalmato;
                                ValoreResiduoOfferta -= ValSpalmato;

                                // Residues below 0.001, negative ones included, become 0, which
                                // ends the loop at the next article.
                                if (ValoreResiduoOfferta < (decimal)(0.001))
                                {
                                    ValoreResiduoOfferta = 0;
                                }
                            }
                        }


                        // Controllo se c'e' resto
                        if (ValoreResiduoOfferta > 0 && ValoreResiduoOfferta <= (decimal)(0.1) && IndiceArticoloMax != -1)
                        {
                            // This leftover check runs after every article inside the loop. A
                            // residue of 0.10 or less therefore lands on the highest-priced
                            // discounted article as soon as it appears, even before later articles
                            // get a share, and the next iteration stops. A residue above 0.10
                            // after the last article stays unspread.
                            _ElencoArticoli[IndiceArticoloMax].PrezzoNettoDiVendita = (double)((decimal)Math.Round(_ElencoArticoli[IndiceArticoloMax].PrezzoNettoDiVendita, 2) - ValoreResiduoOfferta);
                            _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomatici, 2) + ValoreResiduoOfferta);

                            // Only effects 10, 20 and 12 reach here, so this condition always
                            // holds in this method.
                            if (o.vsCodiceEffetto != 1 && o.vsCodiceEffetto != 3)
                            {
                                if (((o.vcFlagCause & 1) == 1))
                                {
                                    _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelity, 2) + ValoreResiduoOfferta);
                                    _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiFidelityOldStile, 2) + ValoreResiduoOfferta);
                                }
                                else
                                {
                                    _ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(_ElencoArticoli[IndiceArticoloMax].ValoreTotaleScontiAutomaticiOldStile, 2) + ValoreResiduoOfferta);
                                }
                            }

                            TotValoreScontiSpalmati += ValoreResiduoOfferta;

                            ValoreResiduoOfferta = 0;
                        }
                    }
                }

                // Totals are compared at two decimals; any difference sets Ret to -1 and logs both
                // values.
                TotValoreScontiSpalmati = Math.Round(TotValoreScontiSpalmati, 2);
                if ((TotValoreScontiSpalmati - valoreTotaleSconti) != 0)
                {
                    Ret = -1;
                    _ElencoErrori.Add("SpalmaOffertPercEmergenza2 - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + valoreTotaleSconti.ToString("#0.00") +
                        "\r\nTotale sconti subtotale spalmati: " + TotValoreScontiSpalmati.ToString("#0.00"));
                }

            }
            catch (Exception e)
            {
                // An exception ends all remaining offers; articles already changed keep their new
                // prices and the exception text is logged.
                Ret = -1;
                _ElencoErrori.Add(e.ToString());
            }

            return Ret;
        }

        /// <summary>
        /// Spreads the same offers as SpalmaOffertPercEmergenza2, but only over valid articles
        /// linked to each offer and up to a unit limit. Shares are proportional to the linked
        /// articles' summed prices, and discounted quantities are updated as well. Returns 0, or -1
        /// with a message in _ElencoErrori.
        /// </summary>
        private int SpalmaOffertPercEmergenza()
        {
            int Ret = 0;

            List<LibUtilitySct.OFFERTA_SCT> ElencoOffPercEme = new List<LibUtilitySct.OFFERTA_SCT>();

            for (int ii = 0; ii < _ElencoOfferte.Count; ii++)
            {
                if (_ElencoOfferte[ii].vsCodiceEffetto == 10 || _ElencoOfferte[ii].vsCodiceEffetto == 20 || _ElencoOfferte[ii].vsCodiceEffetto == 12)
                {
                    if (_ElencoOfferte[ii].vcScattoRitardato == 0)
                        ElencoOffPercEme.Add((LibUtilitySct.OFFERTA_SCT)_ElencoOfferte[ii]);
                }
            }

            // Expected total comes from a second pass with the same filter, as the negated sum of
            // the rounded amounts.
            decimal valoreTotaleSconti = 0;
            for (int ii = 0; ii < _ElencoOfferte.Count; ii++)
            {
                if (_ElencoOfferte[ii].vsCodiceEffetto == 10 || _ElencoOfferte[ii].vsCodiceEffetto == 20 || _ElencoOfferte[ii].vsCodiceEffetto == 12)
                {
                    if (_ElencoOfferte[ii].vcScattoRitardato == 0)
                        valoreTotaleSconti += (decimal)Math.Round(_ElencoOfferte[ii].vdAmount, 2);
                }
            }
            valoreTotaleSconti = Math.Round((decimal)(-1) * valoreTotaleSconti, 2);

            decimal TotValoreScontiSpalmati = 0;
            decimal ResiduoTotale = 0;

            try
            {
                // Lo sconto perc gratis insieme deve considerare la somma dei prodotti e spalmare lo
                // sconto in base alla somma

                CreabkpArticoli();

                // Each offer starts its own residue and spread total, while
                // TotValoreScontiSpalmati keeps accumulating across all offers for the final
                // check.
                for (int i = 0; i < ElencoOffPercEme.Count; i++)
                {
                    LibUtilitySct.OFFERTA_SCT o = ElencoOffPercEme[i];

                    decimal TotValoreScontiSpalmatiOfferta = 0;
                    // ResiduoTotale starts at the rounded vdAmount with its sign; after the first
                    // share it is recomputed as a positive remainder.
                    ResiduoTotale = (decimal)Math.Round(o.vdAmount, 2);

                    // A trigger count of 0 is treated as 1 and written to o.vsNumeroScatti, so the
                    // unit limit and the counters below never use 0.
                    int numeroScatti = o.vsNumeroScatti;
                    if (numeroScatti == 0)
                        numeroScatti = 1;

                    o.vsNumeroScatti = (short)numeroScatti;
                    // Memorizzo l'articolo su cui spalmare il residuo di offerta
                    int IndiceArticoloMax = -1;
                    decimal PrezzoArticoloMax = 0;

                    decimal ValoreSconto = (decimal)Math.Round(o.vdAmount, 2);
                    decimal valoreTotaleArticoliOfferta = 0;

                    List<Articolo> ElencoArt = new List<Articolo>();

                    int Quantita = 0; int k = 0;

                    // Same unit limit as in SpalmaOffMxN_Tipo2: threshold 2 with 3 triggers gives
                    // 6 units, threshold 0 gives the trigger count.
                    Quantita = (int)o.vdSogliaPluNum;
                    if (Quantita == 0)
                        Quantita = o.vsNumeroScatti;
                    else
                        Quantita = Quantita * o.vsNumeroScatti;

                    // Calcolo il valore degli articoli a cui puo' essere spalmata l'offerta
                    for (int j = 0; j < _ElencoArticoli.Count; j++)
                    {
                        // With fcCumulo 50, only articles whose PLU equals the offer's PLU code
                        // (trimmed, NUL as space) are considered, with no fallback when none
                        // matches.
                        bool PanCoupConsidera = true;

                        if (o.fcCumulo == 50 && _ElencoArticoli[j].CodicePlu != new string(o.acCodPluBollCoup).Replace('\0', ' ').Trim())
                            PanCoupConsidera = false;

                        if (PanCoupConsidera && _ElencoArticoli[j].Validita == 'V')
                        {
                            if (_ElencoArticoli[j].LegameOfferteInQuantita.Contains(o.vsCodice) || _ElencoArticoli[j].LegameOfferteInAmmontare.Contains(o.vsCodice))
                            {
                                valoreTotaleArticoliOfferta += (decimal)Math.Round(_ElencoArticoli[j].PrezzoNettoDiVendita, 2);
                                ElencoArt.Add(_ElencoArticoli[j]);
                                k += (int)_ElencoArticoli[j].Quantita;
                            }
                        }
                        // Collection stops once summed article quantities reach the unit limit,
                        // checked after every article.
                        if (k >= Quantita)
                            break;
                    }

                    // When the eligible articles sum to 0, or none was found, the offer is
                    // skipped; its amount stays in valoreTotaleSconti, so the final check reports
                    // it.
                    if (valoreTotaleArticoliOfferta != 0)
                    {
                        k = 0;
                        // Spalmo l'offerta
                        for (int j = 0; j < ElencoArt.Count; j++)
                        {
                            if (k < Quantita)
                            {
                                Articolo articolo = ElencoArt[j];
                                decimal ValSpalmato = 0;

                                // Shares keep the sign of vdAmount. The cap makes a share no
                                // larger in magnitude than the remaining residue and forces it
                                // negative.
                                ValSpalmato = Math.Round((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) * ValoreSconto / valoreTotaleArticoliOfferta, 2);

                                // Evito che il valore spalmato sia superiore al residuo dell'offerta
                                if (Math.Abs(ValSpalmato) > Math.Abs(ResiduoTotale))
                                    ValSpalmato = (decimal)(-1) * Math.Abs(ResiduoTotale);

                                articolo.PrezzoNettoDiVendita = (double)((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) + ValSpalmato);
                                articolo.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiAutomatici, 2) + (decimal)(-1) * ValSpalmato);

                                articolo.NumeroScontiAutomatici += o.vsNumeroScatti;

                                if (((o.vcFlagCause & 1) == 1))
                                {
                                    articolo.NumeroScontiFidelity += o.vsNumeroScatti;
                                    articolo.NumeroScontiFidelityOldStile += o.vsNumeroScatti;
                                    articolo.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiFidelity, 2) + (decimal)(-1) * ValSpalmato);
                                    articolo.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiFidelityOldStile, 2) + (decimal)(-1) * ValSpalmato);
                                }
                                else
                                {
                                    articolo.NumeroScontiAutomaticiOldStile += o.vsNumeroScatti;
                                    articolo.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(articolo.ValoreTotaleScontiAutomaticiOldStile, 2) + (decimal)(-1) * ValSpalmato);
                                }

                                TotValoreScontiSpalmatiOfferta += (decimal)(-1) * ValSpalmato;
                                TotValoreScontiSpalmati += (decimal)(-1) * ValSpalmato;
                                // The residue is recomputed from scratch as the offer's positive
                                // amount minus what it has spread: with -3.00 over articles at
                                // 4.00 and 6.00, it goes to 1.80 and then to 0.
                                ResiduoTotale = (decimal)(-1) * ValoreSconto - TotValoreScontiSpalmatiOfferta;

                                // Residues below 0.001 are zeroed so tiny decimal remainders do
                                // not trigger the leftover step.
                                if (ResiduoTotale < (decimal)(0.001))
                                {
                                    ResiduoTotale = 0;
                                }

                                // Gestione quantita' scontata
                                double QuantitaSc = 0;
                                // The whole article quantity counts as discounted when it equals
                                // the unit limit or its integer part is 1. Otherwise only the
                                // units still allowed count, e.g. limit 5, k 3 and quantity 4 give
                                // 2. QuantitaScontata is replaced only when its integer part is
                                // not larger.
                                decimal n2 = (decimal)Quantita;
                                decimal n3 = Math.Round(Convert.ToDecimal(articolo.Quantita), 2);
                                if ((n2 == n3) || (int)articolo.Quantita == 1)
                                {
                                    QuantitaSc = articolo.Quantita;
                                    articolo.QuantitaScontata = articolo.Quantita;
                                }
                                else
                                {
                                    if ((Quantita - k) >= (int)articolo.Quantita)
                                        QuantitaSc = articolo.Quantita;
                                    else
                                        QuantitaSc = Quantita - k;
                                    if ((int)articolo.QuantitaScontata - (int)QuantitaSc <= 0)
                                        articolo.QuantitaScontata = QuantitaSc;
                                }

                                k += (int)QuantitaSc;

                                // IndiceArticoloMax here indexes ElencoArt, not _ElencoArticoli,
                                // and is used on ElencoArt in the leftover step.
                                if ((decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2) - PrezzoArticoloMax > 0)
                                {
                                    IndiceArticoloMax = j;
                                    PrezzoArticoloMax = (decimal)Math.Round(articolo.PrezzoNettoDiVendita, 2);
                                }

                                // Entries of _ElencoArticoli with the same PLU code and
                                // progressive number are replaced with the updated article.
                                for (int jj = 0; jj < _ElencoArticoli.Count; jj++)
                                {
                                    if (articolo.CodicePlu.CompareTo(_ElencoArticoli[jj].CodicePlu) == 0 && articolo.ProgressivoNelloScontrino == _ElencoArticoli[jj].ProgressivoNelloScontrino)
                                    {
                                        _ElencoArticoli[jj] = articolo;
                                    }
                                }

                            }
                        }

                        // Controllo se c'e' resto
                        if (ResiduoTotale > 0 && ResiduoTotale <= (decimal)(0.1))
                        {
                            // Runs once per offer after the loop: a positive residue up to 0.10
                            // goes onto the highest-priced spread article, and a larger one stays
                            // unspread for the final check to report.
                            ElencoArt[IndiceArticoloMax].PrezzoNettoDiVendita = (double)((decimal)Math.Round(ElencoArt[IndiceArticoloMax].PrezzoNettoDiVendita, 2) - ResiduoTotale);
                            ElencoArt[IndiceArticoloMax].ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(ElencoArt[IndiceArticoloMax].ValoreTotaleScontiAutomatici, 2) + ResiduoTotale);

                            // Only effects 10, 20 and 12 are selected, so this condition always
                            // holds in this method.
                            if (o.vsCodiceEffetto != 1 && o.vsCodiceEffetto != 3)
                            {
                                if (((o.vcFlagCause & 1) == 1))
                                {
                                    ElencoArt[IndiceArticoloMax].ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(ElencoArt[IndiceArticoloMax].ValoreTotaleScontiFidelity, 2) + ResiduoTotale);
                                    ElencoArt[IndiceArticoloMax].ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(ElencoArt[IndiceArticoloMax].ValoreTotaleScontiFidelityOldStile, 2) + ResiduoTotale);
                                }
                                else
                                {
                                    ElencoArt[IndiceArticoloMax].ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(ElencoArt[IndiceArticoloMax].ValoreTotaleScontiAutomaticiOldStile, 2) + ResiduoTotale);
                                }
                            }

                            TotValoreScontiSpalmati += ResiduoTotale;
                            // After the leftover, the residue is taken from the totals of all
                            // offers so far and zeroed below 0.001; the next offer resets it at
                            // the start of its iteration.
                            ResiduoTotale = valoreTotaleSconti - TotValoreScontiSpalmati;
                            if (ResiduoTotale < (decimal)(0.001))
                            {
                                ResiduoTotale = 0;
                            }
                        }
                    }
                }
                TotValoreScontiSpalmati = Math.Round(TotValoreScontiSpalmati, 2);
                // Any difference between the spread total and the expected total is reported
                // here, a shortfall included.
                if ((TotValoreScontiSpalmati - valoreTotaleSconti) != 0)
                {
                    Ret = -1;
                    _ElencoErrori.Add("SpalmaOffertPercEmergenza - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + valoreTotaleSconti.ToString("#0.00") +
                        "\r\nTotale sconti spalmati: " + TotValoreScontiSpalmati.ToString("#0.00"));
                }

            }
            catch (Exception e)
            {
                // An exception ends all remaining offers; changes already made to articles stay
                // and the exception text is logged.
                Ret = -1;
                _ElencoErrori.Add(e.ToString());
            }

            return Ret;
        }

        /// <summary>
        /// Insertion sort on PrezzoEffettivoPlu, in place: descending when PrezzoDecrescente is
        /// true, ascending otherwise. Comparisons are strict, so equal prices keep their order: 3,
        /// 5a, 5b, 1 sorted descending gives 5a, 5b, 3, 1.
        /// </summary>
        private void InsertionSortArticoli(ref List<Articolo> ElencoArtScontabili, bool PrezzoDecrescente)
        {
            Articolo current;
            int i;
            int arrLength = ElencoArtScontabili.Count;

            for (int index = 0; index < arrLength; index++)
            {

                current = ElencoArtScontabili[index];
                i = index;

                if (PrezzoDecrescente)
                {
                    // Shifts earlier elements right while they are cheaper than current, opening
                    // the slot where current is placed after the loop.
                    while (i > 0 && ElencoArtScontabili[i - 1].PrezzoEffettivoPlu.CompareTo(current.PrezzoEffettivoPlu) < 0)
                    {
                        ElencoArtScontabili[i] = ElencoArtScontabili[i - 1];
                        i--;
                    }
                }
                else
                {
                    while (i > 0 && ElencoArtScontabili[i - 1].PrezzoEffettivoPlu.CompareTo(current.PrezzoEffettivoPlu) > 0)
                    {
                        ElencoArtScontabili[i] = ElencoArtScontabili[i - 1];
                        i--;
                    }
                }

                ElencoArtScontabili[i] = current;
            }
        }

        /// <summary>
        /// Builds a reversed copy and assigns it to the ref parameter, so the caller's variable
        /// then refers to a new list while the original list object keeps its order.
        /// </summary>
        private void InvertiOrdineArticoli(ref List<Articolo> ElencoArtScontabili)
        {

            List<Articolo> Appo = new List<Articolo>();
            for (int i = ElencoArtScontabili.Count - 1; i >= 0; i--)
                Appo.Add(ElencoArtScontabili[i]);

            ElencoArtScontabili = Appo;
        }

        /// <summary>
        /// Looks up an option line in an Opzioni.Tab file. Returns 0 with the text after idRiga in
        /// Valore, or -1 with the exception text in MsgErr; Valore stays empty when no line
        /// matches. Matching is by prefix on the trimmed line: for idRiga "119", a line "119 2"
        /// gives "2", and a line starting "1195" would also match.
        /// </summary>
        private int LeggiOpzioniTAB(string idRiga, out string Valore, out string MsgErr)
        {
            int Ret = 0;
            Valore = string.Empty;
            MsgErr = string.Empty;

            try
            {
                string root = @"c:\syspc\tabelle";
                // When the tables folder exists, only the first subfolder returned is examined. A
                // non-numeric name ends the search with no value; a numeric one has its
                // Opzioni.Tab read, and a missing file there throws and gives -1.
                if (Directory.Exists(root))
                {
                    string[] subdirs = Directory.GetDirectories(root);
                    foreach (string oneLang in subdirs)
                    {
                        string versNum = Path.GetFileName(oneLang);
                        // This break leaves the loop over subfolders, so later subfolders are
                        // never tried.
                        if (!CommonDefine.IsNumeric(versNum)) break;

                        string file = Path.Combine(oneLang, "Opzioni.Tab");
                        string[] righe = File.ReadAllLines(file);
                        List<string> linesBoll = new List<string>(righe);
                        foreach (string riga in linesBoll)
                        {
                            if (riga.Trim().StartsWith(idRiga))
                            {
                                Valore = riga.Trim().Substring(idRiga.Length).Trim();
                                break;
                            }
                        }
                        break;  // esce dal for
                    }
                }
                else
                {
                    // Otherwise the file beside the application base directory is read only if it
                    // exists; a missing file leaves Valore empty and still returns 0.
                    string file = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Opzioni.Tab");
                    if (File.Exists(file))
                    {
                        string[] righe = File.ReadAllLines(file);
                        List<string> linesBoll = new List<string>(righe);
                        foreach (string riga in linesBoll)
                        {
                            if (riga.Trim().StartsWith(idRiga))
                            {
                                Valore = riga.Trim().Substring(idRiga.Length).Trim();
                                break;
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Ret = -1;
                MsgErr = e.ToString();
            }

            return Ret;
        }

        /// <summary>
        /// Returns option 119 as raw text, defaulting to "1" when reading fails or the value is
        /// empty; other values are passed on without checks.
        /// </summary>
        private string TipoScattoScontoOffertaPaniere()
        {
            string valore = string.Empty;
            string errore = string.Empty;

            //QuantitaOffertePaniere = 0 - in alcuni punti unise Valore dell'offerta : Quantita paniere (Lasciato per retrocombatibilita')
            //QuantitaOffertePaniere = 1 - in alcuni punti unise Quantita dell'offerta : Quantita paniere 
            //QuantitaOffertePaniere = 2 - in tutti i punti considerare Valore dell'offerta : Quantita paniere
            if (LeggiOpzioniTAB("119", out valore, out errore) != 0 || valore.CompareTo(string.Empty) == 0)
            {
                valore = "1";
            }

            return valore;
        }

        /// <summary>
        /// Reorders the candidate list by option 119. "2" sorts by descending effective price, "3"
        /// by ascending, and "4" reverses the current order. Any other value, including the default
        /// "1", leaves the list unchanged. For "4" the ref parameter ends up referring to a new
        /// list.
        /// </summary>
        private void OrdinamentoArticoliPerOffertePanniere(ref List<Articolo> ElencoArtScontabili)
        {
            string valore = TipoScattoScontoOffertaPaniere();

            switch (valore)
            {
                case "2":
                    InsertionSortArticoli(ref ElencoArtScontabili, true);
                    break;
                case "3":
                    InsertionSortArticoli(ref ElencoArtScontabili, false);
                    break;
                case "4":
                    InvertiOrdineArticoli(ref ElencoArtScontabili);
                    break;
            }
        }
    }
}
