/*
 * Spreads subtotal amount discounts over the receipt's articles using three alternative
 * strategies, plus a helper that deep-copies the article list. Each strategy picks from
 * _ElencoOfferte the offers whose vsCodiceEffetto is 11, 21 or 31 and whose vcScattoRitardato is
 * 0, and sums their rounded amounts as the expected total. It then walks the articles, lowering
 * PrezzoNettoDiVendita and raising the discount totals, counters and ElencoLegacyPromoApplicate of
 * each article it touches. A rounding leftover of at most 0.10 goes to the touched article with
 * the highest positive residual price. Finally the spread total is compared with the expected one;
 * a mismatch or any exception adds a message to _ElencoErrori and returns -1, otherwise 0.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        /// <summary>
        /// Builds an independent copy of every article in _ElencoArticoli, in the same order, and
        /// returns an empty array when the list is empty. Scalar members are assigned one by one.
        /// The three promo dictionaries and the four link lists are rebuilt as new collections, so
        /// adding or removing entries on the copy leaves the original collections untouched. Any
        /// Articolo member not named in the initializer is not copied and keeps whatever the
        /// parameterless constructor gives it.
        /// </summary>
        private Articolo[] CreabkpArticoli()
        {
            List<Articolo> BkpArticoli = new List<Articolo>();
            for (int k = 0; k < this._ElencoArticoli.Count; k++)
            {
                // Each dictionary is copied entry by entry into a fresh instance. Add cannot meet
                // a duplicate key here because the source keys already come from a dictionary.
                Dictionary<string, decimal> bkpEvo = new Dictionary<string, decimal>();
                foreach (string s in this._ElencoArticoli[k].ElencoEvoPromoApplicate.Keys)
                    bkpEvo.Add(s, this._ElencoArticoli[k].ElencoEvoPromoApplicate[s]);
                Dictionary<string, decimal> bkpLeg = new Dictionary<string, decimal>();
                foreach (string s in this._ElencoArticoli[k].ElencoLegacyPromoApplicate.Keys)
                    bkpLeg.Add(s, this._ElencoArticoli[k].ElencoLegacyPromoApplicate[s]);
                Dictionary<string, decimal> bkpMod = new Dictionary<string, decimal>();
                foreach (string s in this._ElencoArticoli[k].ElencoModificatoriApplicati.Keys)
                    bkpMod.Add(s, this._ElencoArticoli[k].ElencoModificatoriApplicati[s]);

                // The link lists go through ToArray into new List instances, so the copy owns its
                // own lists; their int, double and string elements are carried over as values.
                Articolo artBkp = new Articolo()
                {
                    // devo ricopiarmi all'interno di una nuova istanza tutti i dati dello scontrino originale
                    Validita = this._ElencoArticoli[k].Validita,
                    CodicePlu = this._ElencoArticoli[k].CodicePlu,
                    Descrizione = this._ElencoArticoli[k].Descrizione,
                    PrezzoPrimario = this._ElencoArticoli[k].PrezzoPrimario,
                    Quantita = this._ElencoArticoli[k].Quantita,
                    Iva = this._ElencoArticoli[k].Iva,
                    PesoPlu = this._ElencoArticoli[k].PesoPlu,
                    FasciaVendita = this._ElencoArticoli[k].FasciaVendita,
                    Reparto = this._ElencoArticoli[k].Reparto,
                    DescrizioneReparto = this._ElencoArticoli[k].DescrizioneReparto,
                    ScontabileSubtotale = this._ElencoArticoli[k].ScontabileSubtotale,
                    PrezzoEffettivoPlu = this._ElencoArticoli[k].PrezzoEffettivoPlu,
                    CodicePromozioneFidelity = this._ElencoArticoli[k].CodicePromozioneFidelity,
                    NumeroCouponAttivi = this._ElencoArticoli[k].NumeroCouponAttivi,
                    InputSourceBCR = this._ElencoArticoli[k].InputSourceBCR,
                    PrezzoManuale = this._ElencoArticoli[k].PrezzoManuale,
                    BolliniRegalati = this._ElencoArticoli[k].BolliniRegalati,
                    BolliniSpesi = this._ElencoArticoli[k].BolliniSpesi,
                    PrezzoNettoDiVendita = this._ElencoArticoli[k].PrezzoNettoDiVendita,
                    NumeroMaggiorazioniManualiApplicate = this._ElencoArticoli[k].NumeroMaggiorazioniManualiApplicate,
                    NumScontiManualiApplicati = this._ElencoArticoli[k].NumScontiManualiApplicati,
                    ValoreMaggiorazioniManuali = this._ElencoArticoli[k].ValoreMaggiorazioniManuali,
                    ValoreScontiMauali = this._ElencoArticoli[k].ValoreScontiMauali,
                    ValoreTotaleScontiAutomatici = this._ElencoArticoli[k].ValoreTotaleScontiAutomatici,
                    ValoreTotaleScontiFidelity = this._ElencoArticoli[k].ValoreTotaleScontiFidelity,
                    ValoreTotaleScontiAlSubtotale = this._ElencoArticoli[k].ValoreTotaleScontiAlSubtotale,
                    ProgressivoNelloScontrino = this._ElencoArticoli[k].ProgressivoNelloScontrino,
                    NumeroScontiAutomatici = this._ElencoArticoli[k].NumeroScontiAutomatici,
                    NumeroScontiFidelity = this._ElencoArticoli[k].NumeroScontiFidelity,
                    NumeroScontiAutomaticiOldStile = this._ElencoArticoli[k].NumeroScontiAutomaticiOldStile,
                    NumeroScontiFidelityOldStile = this._ElencoArticoli[k].NumeroScontiFidelityOldStile,
                    ValoreTotaleScontiAutomaticiOldStile = this._ElencoArticoli[k].ValoreTotaleScontiAutomaticiOldStile,
                    ValoreTotaleScontiFidelityOldStile = this._ElencoArticoli[k].ValoreTotaleScontiFidelityOldStile,
                    ValoreTotaleScontiAlSubtotaleOldStile = this._ElencoArticoli[k].ValoreTotaleScontiAlSubtotaleOldStile,
                    PozzoAppoggioCalcoli = this._ElencoArticoli[k].PozzoAppoggioCalcoli,
                    VdAmount = this._ElencoArticoli[k].VdAmount,
                    QuantitaScontata = this._ElencoArticoli[k].QuantitaScontata,
                    LegameOfferteInQuantita = new List<int>(this._ElencoArticoli[k].LegameOfferteInQuantita.ToArray()),
                    LegameOfferteInAmmontare = new List<int>(this._ElencoArticoli[k].LegameOfferteInAmmontare.ToArray()),
                    PezziPaniere = new List<double>(this._ElencoArticoli[k].PezziPaniere.ToArray()),
                    LegameEvoPromo = new List<string>(this._ElencoArticoli[k].LegameEvoPromo.ToArray()),
                    ElencoLegacyPromoApplicate = bkpLeg,
                    ElencoEvoPromoApplicate = bkpEvo,
                    ElencoModificatoriApplicati = bkpMod,
                    CodiceInterno = this._ElencoArticoli[k].CodiceInterno,
                    TipoEAN = this._ElencoArticoli[k].TipoEAN,
                    EANIdentificato = this._ElencoArticoli[k].EANIdentificato
                };
                BkpArticoli.Add(artBkp);
            }
            return BkpArticoli.ToArray();
        }

        /// <summary>
        /// Greedy variant. For each offer it gives the discount to the most expensive valid
        /// articles first, taking from each at most its rounded net price, until the offer's amount
        /// is used up. It walks a sorted copy of the list that holds the same Articolo objects, so
        /// every change lands on the articles of _ElencoArticoli. Returns 0 when the spread total
        /// equals the expected total, -1 otherwise.
        /// </summary>
        private int SpalmaOfferteAmtEmergenza3()
        {
            int toReturn = 0;
            List<OFFERTA_SCT> elencoOfferteAmt = new List<OFFERTA_SCT>();
            // The cast assumes every selected entry of _ElencoOfferte is an OFFERTA_SCT. This loop
            // sits outside the try, so an InvalidCastException here leaves the method instead of
            // being recorded in _ElencoErrori.
            for (int x = 0; x < this._ElencoOfferte.Count; x++)
            {
                if (this._ElencoOfferte[x].vsCodiceEffetto == 11 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 21 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 31)
                    if (this._ElencoOfferte[x].vcScattoRitardato == 0)
                        elencoOfferteAmt.Add((OFFERTA_SCT)this._ElencoOfferte[x]);
            }

            // K first sum what should be the discounted total amount
            decimal firsum = 0;
            // Uses the same filter to total the offers' amounts, rounding each amount to two
            // decimals before adding it so the total matches the rounded amounts spread below.
            for (int x = 0; x < this._ElencoOfferte.Count; x++)
            {
                if (this._ElencoOfferte[x].vsCodiceEffetto == 11 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 21 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 31)
                    if (this._ElencoOfferte[x].vcScattoRitardato == 0)
                        firsum += (decimal)Math.Round(this._ElencoOfferte[x].vdAmount, 2);
            }
            // The loop below only spreads an offer whose vdAmount is negative, so the sum is
            // negated into a positive figure: offers of -3.00 and -1.50 give firsum 4.50.
            firsum = Math.Round(-1 * firsum, 2);
            // newsum accumulates what is actually taken off the articles across all offers, to be
            // checked against firsum at the end.
            decimal newsum = 0;

            decimal sumToDiscount = 0;
            try
            {
                foreach (OFFERTA_SCT offAmt in elencoOfferteAmt)
                {
                    // pointerToMaxChange indexes copiaListaArticoli at the discounted article with
                    // the highest residual net price, and valueOfMax is that price. The index
                    // stays -1 until some article keeps a price above zero after its cut.
                    int pointerToMaxChange = -1;
                    decimal valueOfMax = 0;
                    // discountValue is the offer's full amount as a positive number. sumToDiscount
                    // is what is still left to place and shrinks as articles absorb it. A vdAmount
                    // of zero or more makes sumToDiscount zero or negative, so the article loop
                    // exits at once.
                    decimal discountValue = -1 * (decimal)Math.Round(offAmt.vdAmount, 2);
                    decimal totalToDiscount = (decimal)TotaleArticoli();
                    sumToDiscount = -1 * (decimal)Math.Round(offAmt.vdAmount, 2);

                    // This is a shallow copy. Sorting and reversing reorder only the copy, while
                    // the Articolo objects are shared. Ascending sort followed by Reverse puts the
                    // highest net price first; List.Sort is not stable, so articles with equal
                    // prices may come in any order.
                    List<Articolo> copiaListaArticoli = new List<Articolo>(this._ElencoArticoli.ToArray());
                    copiaListaArticoli.Sort(delegate(Articolo art1, Articolo art2)
                    {
                        return art1.PrezzoNettoDiVendita.CompareTo(art2.PrezzoNettoDiVendita);
                    });
                    copiaListaArticoli.Reverse();

                    for (int i = 0; i < copiaListaArticoli.Count; i++)
                    {
                        // Stops as soon as the whole offer has been placed.
                        if (sumToDiscount <= 0) break;
                        Articolo art = copiaListaArticoli[i];
                        // Only articles with Validita 'V' take a discount; all others are skipped
                        // and do not count toward the placed amount.
                        if (art.Validita != 'V')
                        {
                            continue;
                        }
                        decimal itemToApply = 0;

                        // An article whose rounded price covers the whole offer takes all of it;
                        // otherwise it takes its rounded price and drops to zero. A zero price
                        // leaves itemToApply at 0. Example: offer 10.00, articles 7.50 then 4.00.
                        // The first gives 7.50, leaving 2.50. The second would give 4.00 but is
                        // capped to 2.50 just below, and ends at 1.50.
                        if (art.PrezzoNettoDiVendita != 0)
                            if ((decimal)Math.Round(art.PrezzoNettoDiVendita, 2)
                                >= discountValue)
                            {
                                itemToApply = discountValue;
                            }
                            else
                            {
                                itemToApply = (decimal)Math.Round(art.PrezzoNettoDiVendita, 2);
                            }
                        // Never places more than what is still left of the offer.
                        if (itemToApply > sumToDiscount)
                            itemToApply = sumToDiscount;
                        if (itemToApply != 0)
                        {
                            // The arithmetic runs in decimal on the values rounded to two places,
                            // and the result is stored back as double.
                            art.PrezzoNettoDiVendita =
                                (double)((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) - itemToApply);
                            art.ValoreTotaleScontiAutomatici =
                                (double)((decimal)Math.Round(art.ValoreTotaleScontiAutomatici, 2) + itemToApply);
                            // The counter grows by the offer's vsNumeroScatti, not by one, for
                            // each article the offer touches.
                            art.NumeroScontiAutomatici += offAmt.vsNumeroScatti;

                            // Remembers the article left with the highest positive residual price
                            // as the target for a rounding leftover.
                            if ((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) - valueOfMax > 0)
                            {
                                pointerToMaxChange = i;
                                valueOfMax = (decimal)Math.Round(art.PrezzoNettoDiVendita, 2);
                            }

                            // When bit 0 of vcFlagCause is set, the amount also goes to the
                            // fidelity totals and counters, both current and old-style. Otherwise
                            // it goes to the old-style automatic ones only.
                            // ValoreTotaleScontiAutomatici above is raised in both cases.
                            if ((offAmt.vcFlagCause & 1) == 1)
                            {
                                art.NumeroScontiFidelity += offAmt.vsNumeroScatti;
                                art.NumeroScontiFidelityOldStile += offAmt.vsNumeroScatti;
                                art.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(art.ValoreTotaleScontiFidelity, 2) + itemToApply);
                                art.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(art.ValoreTotaleScontiFidelityOldStile, 2) + itemToApply);
                            }
                            else
                            {
                                art.NumeroScontiAutomaticiOldStile += offAmt.vsNumeroScatti;
                                art.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(art.ValoreTotaleScontiAutomaticiOldStile, 2) + itemToApply);
                            }

                            newsum += itemToApply;

                            // The per-offer entry is keyed by vsCodice as text. It is created at 0
                            // on first use and then accumulates the placed amount as a negative
                            // value.
                            if (!art.ElencoLegacyPromoApplicate.ContainsKey(offAmt.vsCodice.ToString()))
                                art.ElencoLegacyPromoApplicate.Add(offAmt.vsCodice.ToString(), 0);
                            art.ElencoLegacyPromoApplicate[offAmt.vsCodice.ToString()] += -1 * itemToApply;

                            sumToDiscount -= itemToApply;
                            // A remainder under 0.001 counts as fully placed, so decimal residue
                            // cannot keep the loop going.
                            if (sumToDiscount < 0.001M) sumToDiscount = 0;
                        }

                        #region Nesting overflow discount - mind the subtle "if" logic
                        /* Il "pezzetto" di sconto che rimane è decisamente basso
                         * Molto probabile che si verifichino abbastanza spesso queste situazioni
                         * Quindi vengono gestite a livello di Consolidatore
                         * Contemporaneamente se ottenibile anche a livello di Messa In Coda 
                        */
                        if (sumToDiscount > 0
                              && sumToDiscount <= 0.10M
                              && pointerToMaxChange != -1)
                        {
                            // This check runs after each article. When the leftover is above 0 and
                            // at most 0.10 and some article kept a positive price, the leftover is
                            // taken from that article. Only its price and discount totals change
                            // here; its NumeroScontiAutomatici and ElencoLegacyPromoApplicate do
                            // not receive the leftover.
                            copiaListaArticoli[pointerToMaxChange].PrezzoNettoDiVendita =
                                (double)((decimal)Math.Round(copiaListaArticoli[pointerToMaxChange].PrezzoNettoDiVendita, 2) - sumToDiscount);
                            copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiAutomatici =
                                (double)((decimal)Math.Round(copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiAutomatici, 2) + sumToDiscount);

                            // Only offers with codes 11, 21 and 31 reach this method, so this test
                            // always passes here.
                            if (offAmt.vsCodiceEffetto != 1
                                && offAmt.vsCodiceEffetto != 3)
                            {
                                if ((offAmt.vcFlagCause & 1) == 1)
                                {
                                    copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiFidelity =
                                        (double)((decimal)Math.Round(copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiFidelity, 2) + sumToDiscount);
                                    copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiFidelityOldStile =
                                        (double)((decimal)Math.Round(copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiFidelityOldStile, 2) + sumToDiscount);
                                }
                                else
                                {
                                    copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiAutomaticiOldStile =
                                        (double)((decimal)Math.Round(copiaListaArticoli[pointerToMaxChange].ValoreTotaleScontiAutomaticiOldStile, 2) + sumToDiscount);
                                }
                            }

                            // The leftover counts toward newsum and the offer is treated as fully
                            // placed, which ends the article loop at its next step.
                            newsum += sumToDiscount;
                            sumToDiscount = 0; // !!! NB: At the last articles the last value is discounted more than the truncated one!
                        }
                        #endregion
                    }
                }

                // The totals over all offers are compared as a single figure after rounding. Any
                // difference, even one cent, marks the whole spread as failed.
                newsum = Math.Round(newsum, 2);
                if (newsum - firsum != 0)
                {
                    toReturn = -1;
                    // The message reports both totals with two decimals. The articles keep
                    // whatever was already applied, since nothing in this method rolls them back.
                    this._ElencoErrori.Add("SpalmaOfferteAmtSuGruppoPLU - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        " Totale Sconti:" + firsum.ToString("#0.00") + "\r\n" +
                        "Totale sconti subtotale spalmati: " + newsum.ToString("#0.00"));
                }
            }
            catch (Exception e)
            {
                // Any exception raised during the spread is recorded with its full text and
                // reported as -1. Changes already made to the articles stay.
                toReturn = -1;
                this._ElencoErrori.Add(e.ToString());
            }
            return toReturn;
        }

        /// <summary>
        /// Proportional variant. Each offer is split across valid articles in receipt order, in
        /// proportion to each article's rounded net price over TotaleArticoli(), with each share
        /// rounded to cents. A rounding leftover of at most 0.10 is pushed onto the article with
        /// the highest residual price. Articles are changed directly in _ElencoArticoli. Returns 0
        /// when the spread and expected totals match, -1 otherwise.
        /// </summary>
        private int SpalmaOfferteAmtEmergenza2()
        {
            int toReturn = 0;
            List<OFFERTA_SCT> elencoOfferteAmt = new List<OFFERTA_SCT>();
            // Same selection as in SpalmaOfferteAmtEmergenza3. The OFFERTA_SCT cast here also sits
            // outside the try.
            for (int x = 0; x < this._ElencoOfferte.Count; x++)
            {
                if (this._ElencoOfferte[x].vsCodiceEffetto == 11 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 21 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 31)
                    if (this._ElencoOfferte[x].vcScattoRitardato == 0)
                        elencoOfferteAmt.Add((OFFERTA_SCT)this._ElencoOfferte[x]);
            }

            // K first sum what should be the discounted total amount
            decimal firsum = 0;
            for (int x = 0; x < this._ElencoOfferte.Count; x++)
            {
                if (this._ElencoOfferte[x].vsCodiceEffetto == 11 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 21 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 31)
                    if (this._ElencoOfferte[x].vcScattoRitardato == 0)
                        firsum += (decimal)Math.Round(this._ElencoOfferte[x].vdAmount, 2);
            }
            firsum = Math.Round(-1 * firsum, 2);
            decimal newsum = 0;

            decimal sumToDiscount = 0;
            try
            {
                foreach (OFFERTA_SCT offAmt in elencoOfferteAmt)
                {
                    // pointerToMaxChange indexes _ElencoArticoli directly, since this variant does
                    // not reorder the articles.
                    int pointerToMaxChange = -1;
                    decimal valueOfMax = 0;
                    // It can not debit a positive sum! thus the negation
                    // And than the correction is done on the AMT discount.

                    // The discount operation is executed dividing to distribute "equally"
                    // the same amount on all the involved items
                    // Start the discount of an array of items

                    // N starting sum to discount like the negation of 
                    // the amount. A division is performed first on this sum, after this, the 
                    // sum of the one same is summed to a
                    // variance that identify how much money we were able to discount to 
                    // the items until that moment and this represent the "refrigerator" 
                    // of the leftovers.
                    // In the case the leftover becames greater than .10 the 
                    // remaining total is divided again at the next item.
                    // But if whilst the discount proceeds, the "frogeratore" become
                    // lesser than .10, the leftover in addition remains
                    // on the "refrigerator" until the end of the loop, ready to be
                    // added to the item of maximum amount of the bunch
                    decimal discountValue = -1 * (decimal)Math.Round(offAmt.vdAmount, 2);
                    // totalToDiscount is the denominator of every share. If it is 0 when a valid
                    // article is reached, the decimal division throws DivideByZeroException, and
                    // the catch records it and returns -1.
                    decimal totalToDiscount = (decimal)TotaleArticoli();
                    sumToDiscount = -1 * (decimal)Math.Round(offAmt.vdAmount, 2);
                    for (int i = 0; i < this._ElencoArticoli.Count; i++)
                    {
                        if (sumToDiscount <= 0) break;
                        Articolo art = this._ElencoArticoli[i];
                        if (art.Validita != 'V')
                        {
                            continue;
                        }

                        // This article's share is its rounded price × the offer ÷ the total,
                        // rounded to cents. Example: an offer of 1.00 over three articles of
                        // 10.00, with a total of 30.00, gives 0.33 each and leaves 0.01 after the
                        // third. That cent goes to the first article, the first to reach the
                        // highest residual of 9.67, which ends at 9.66.
                        decimal itemToApply = Math.Round((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) * discountValue / totalToDiscount, 2);

                        if (itemToApply > sumToDiscount)
                            itemToApply = sumToDiscount;

                        if (itemToApply != 0)
                        {
                            // The share is applied only if the unrounded net price is strictly
                            // greater than it. Otherwise the article is skipped, and its share
                            // stays unplaced because later articles compute their own share from
                            // the full offer.
                            if (((decimal)art.PrezzoNettoDiVendita).CompareTo(itemToApply) > 0)
                            {
                                art.PrezzoNettoDiVendita =
                                    (double)((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) - itemToApply);
                                art.ValoreTotaleScontiAutomatici =
                                    (double)((decimal)Math.Round(art.ValoreTotaleScontiAutomatici, 2) + itemToApply);
                                art.NumeroScontiAutomatici += offAmt.vsNumeroScatti;

                                // Tracks the first article that reaches the highest positive
                                // residual price; a later article with an equal residual does not
                                // replace it.
                                if ((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) - valueOfMax > 0)
                                {
                                    pointerToMaxChange = i;
                                    valueOfMax = (decimal)Math.Round(art.PrezzoNettoDiVendita, 2);
                                }

                                // Bit 0 of vcFlagCause chooses between the fidelity totals and the
                                // old-style automatic totals, as in the greedy variant.
                                if ((offAmt.vcFlagCause & 1) == 1)
                                {
                                    art.NumeroScontiFidelity += offAmt.vsNumeroScatti;
                                    art.NumeroScontiFidelityOldStile += offAmt.vsNumeroScatti;
                                    art.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(art.ValoreTotaleScontiFidelity, 2) + itemToApply);
                                    art.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(art.ValoreTotaleScontiFidelityOldStile, 2) + itemToApply);
                                }
                                else
                                {
                                    art.NumeroScontiAutomaticiOldStile += offAmt.vsNumeroScatti;
                                    art.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(art.ValoreTotaleScontiAutomaticiOldStile, 2) + itemToApply);
                                }

                                newsum += itemToApply;

                                if (!art.ElencoLegacyPromoApplicate.ContainsKey(offAmt.vsCodice.ToString()))
                                    art.ElencoLegacyPromoApplicate.Add(offAmt.vsCodice.ToString(), 0);
                                // The placed amount is added as a negative value under the offer's
                                // code, which is created at 0 on first use.
                                art.ElencoLegacyPromoApplicate[offAmt.vsCodice.ToString()] += -1*itemToApply;

                                sumToDiscount -= itemToApply;
                                // A remainder under 0.001 counts as fully placed.
                                if (sumToDiscount < 0.001M) sumToDiscount = 0;
                            }
                        }

                        #region Nesting overflow discount - mind the subtle "if" logic
                        /* Il "pezzetto" di sconto che rimane è decisamente basso
                         * Molto probabile che si verifichino abbastanza spesso queste situazioni
                         * Quindi vengono gestite a livello di Consolidatore
                         * Contemporaneamente se ottenibile anche a livello di Messa In Coda 
                        */
                        if (sumToDiscount > 0
                              && sumToDiscount <= 0.10M
                              && pointerToMaxChange != -1)
                        {
                            // This is checked after every article, not only at the end. As soon as
                            // the leftover falls between 0 and 0.10 inclusive, it is taken from
                            // the highest-residual article seen so far. sumToDiscount then becomes
                            // 0, which ends the loop at the next article.
                            this._ElencoArticoli[pointerToMaxChange].PrezzoNettoDiVendita =
                                (double)((decimal)Math.Round(this._ElencoArticoli[pointerToMaxChange].PrezzoNettoDiVendita, 2) - sumToDiscount);
                            this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiAutomatici =
                                (double)((decimal)Math.Round(this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiAutomatici, 2) + sumToDiscount);

                            // Always true here, because only codes 11, 21 and 31 were selected.
                            if (offAmt.vsCodiceEffetto != 1
                                && offAmt.vsCodiceEffetto != 3)
                            {
                                if ((offAmt.vcFlagCause & 1) == 1)
                                {
                                    this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiFidelity =
                                        (double)((decimal)Math.Round(this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiFidelity, 2) + sumToDiscount);
                                    this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiFidelityOldStile =
                                        (double)((decimal)Math.Round(this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiFidelityOldStile, 2) + sumToDiscount);
                                }
                                else
                                {
                                    this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiAutomaticiOldStile =
                                        (double)((decimal)Math.Round(this._ElencoArticoli[pointerToMaxChange].ValoreTotaleScontiAutomaticiOldStile, 2) + sumToDiscount);
                                }
                            }

                            newsum += sumToDiscount;
                            sumToDiscount = 0; // !!! NB: At the last articles the last value is discounted more than the truncated one!
                        }
                        #endregion
                    }
                }

                // The check covers all offers together; any cent of difference yields -1 and the
                // message below.
                newsum = Math.Round(newsum, 2);
                if (newsum - firsum != 0)
                {
                    toReturn = -1;
                    this._ElencoErrori.Add("SpalmaOfferteAmtSuGruppoPLU - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        " Totale Sconti:" + firsum.ToString("#0.00") + "\r\n" +
                        "Totale sconti subtotale spalmati: " + newsum.ToString("#0.00"));
                }
            }
            catch (Exception e)
            {
                // The exception text is recorded and the method reports -1; articles already
                // changed keep their new values.
                toReturn = -1;
                this._ElencoErrori.Add(e.ToString());
            }
            return toReturn;
        }

        /// <summary>
        /// Variant that spreads each offer only over the articles bound to it. An article qualifies
        /// if it is valid, has a positive rounded price, and lists the offer's vsCodice in
        /// LegameOfferteInQuantita or LegameOfferteInAmmontare. When fcCumulo is 50 it must also
        /// have a CodicePlu matching the offer's acCodPluBollCoup. Each qualifying article gets a
        /// share proportional to its rounded price over the group total, and the rounding leftover
        /// goes to the highest-residual article. QuantitaScontata is derived from the article
        /// quantities. Returns 0 when the spread and expected totals match, -1 otherwise.
        /// </summary>
        private int SpalmaOfferteAmtEmergenza()
        {
            int toReturn = 0;
            List<OFFERTA_SCT> elencoOfferteAmt = new List<OFFERTA_SCT>();
            // Same offer selection as the other two variants, again outside the try.
            for (int x = 0; x < this._ElencoOfferte.Count; x++)
            {
                if (this._ElencoOfferte[x].vsCodiceEffetto == 11 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 21 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 31)
                    if (this._ElencoOfferte[x].vcScattoRitardato == 0)
                        elencoOfferteAmt.Add((OFFERTA_SCT)this._ElencoOfferte[x]);
            }

            // K first sum what should be the discounted total amount
            decimal firsum = 0;
            for (int x = 0; x < this._ElencoOfferte.Count; x++)
            {
                if (this._ElencoOfferte[x].vsCodiceEffetto == 11 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 21 ||
                    this._ElencoOfferte[x].vsCodiceEffetto == 31)
                    if (this._ElencoOfferte[x].vcScattoRitardato == 0)
                        firsum += (decimal)Math.Round(this._ElencoOfferte[x].vdAmount, 2);
            }
            firsum = Math.Round(-1 * firsum, 2);
            decimal newsum = 0;
            decimal sumToDiscount = 0;
            try
            {
#region Reserve Bkp
                // First copy
                Articolo[] articoliBkp = CreabkpArticoli();
#endregion
                // Collects every article of every group that received a share, in offer order; an
                // article bound to several offers appears once per offer.
                List<Articolo> ElencoArticoliScontatiAmt = new List<Articolo>();
                foreach (OFFERTA_SCT offAmt in elencoOfferteAmt)
                {
                    // Here discountValue keeps the sign of vdAmount, so for a discount it is
                    // negative and so are the shares below. sumToDiscount holds the positive
                    // amount still to place.
                    decimal discountValue = (decimal)Math.Round(offAmt.vdAmount, 2);
                    int pointerToMaxChange = -1;
                    decimal valueOfMax = 0;
                    // It can not debit a positive sum! thus the negation 
                    // And than the correction is done on the AMT discount.

                    // The discount operation is executed dividing to distribute "equally" 
                    // the same amount on all the involved items 
                    // Start the discount of an array of items
                    // N starting sum to discount like the negation of 
                    // the amount. A division is performed first on this sum, after this, the 
                    // sum of the one same is summed to a
                    // variance that identify how much money we were able to discount to 
                    // the items until that moment and this represent the "refrigerator" 
                    // of the leftovers.
                    // In the case the leftover becames greater than .10 the 
                    // remaining total is divided again at the next item.
                    // But if whilst the discount proceeds, the "frogeratore" become
                    // lesser than .10, the leftover in addition remains
                    // on the "refrigerator" until the end of the loop, ready to be 
                    // added to the item of maximum amount of the bunch
                    sumToDiscount = -1 * (decimal)Math.Round(offAmt.vdAmount, 2);
                    
                    // totalToDiscount will hold the sum of the group's rounded net prices, the
                    // denominator of every share.
                    decimal totalToDiscount = 0;

                    // This integer represent the sum of quantities of each article
                    List<Articolo> arrayToDiscount = new List<Articolo>(); 
                    // numItemsToDiscount becomes the group size, itemsDiscounted counts the
                    // articles processed, and sumDiscounted is the positive amount placed for this
                    // offer alone.
                    int numItemsToDiscount = 0;
                    int itemsDiscounted = 0;
                    decimal sumQToDiscount = 0;
                    decimal sumDiscounted = 0;
                    for (int i = 0; i < this._ElencoArticoli.Count; i++)
                    {
                        bool flag = true;
                        // With fcCumulo 50 the offer applies to a single PLU. The char array
                        // acCodPluBollCoup is turned into a string with NUL characters replaced by
                        // spaces and then trimmed, and it must equal CodicePlu exactly.
                        if(offAmt.fcCumulo == 50)
                        {
                            if(this._ElencoArticoli[i].CodicePlu != new string(offAmt.acCodPluBollCoup).Replace('\0',' ').Trim())
                            {
                                flag = false; // active and not scanned, the item not pass the condition.
                            }
                        }
                        if (flag && this._ElencoArticoli[i].Validita == 'V')
                        {
                            // The price rounded to cents must be at least 0.01, so a group total
                            // of 0 means no article qualified.
                            if(Math.Round(this._ElencoArticoli[i].PrezzoNettoDiVendita,2) > 0.001)
                            if (this._ElencoArticoli[i].LegameOfferteInQuantita.Contains((int)offAmt.vsCodice) ||
                                this._ElencoArticoli[i].LegameOfferteInAmmontare.Contains((int)offAmt.vsCodice))
                            {
                                // We need the total sum of items
                                totalToDiscount += (decimal)Math.Round(this._ElencoArticoli[i].PrezzoNettoDiVendita, 2);
                                arrayToDiscount.Add(this._ElencoArticoli[i]);
                                
                                // Adds each quantity's integer part, but this sum is reset to 0
                                // below before it is used.
                                sumQToDiscount += (int)this._ElencoArticoli[i].Quantita;
                            }
                        }
                    }
                    // An offer with no qualifying article is skipped entirely. Nothing is placed
                    // for it, so unless its amount is zero it shows up as a mismatch against
                    // firsum.
                    if (totalToDiscount != 0)
                    {
                        numItemsToDiscount = arrayToDiscount.Count;
                        // Reset to 0 and never changed again. With at least one article in the
                        // group, the continue branch below is never taken and every article is
                        // processed.
                        sumQToDiscount = 0;

                        // SumQObtainable is the group's total quantity, and itemsDiscountedPezzi
                        // is the quantity of the articles already processed. Their difference is
                        // what remains for this article and the later ones.
                        decimal SumQObtainable = 0;
                        for (int i = 0; i < arrayToDiscount.Count; i++)
                        {
                            SumQObtainable += (decimal)arrayToDiscount[i].Quantita;
                        

                        }
                        decimal itemsDiscountedPezzi = 0;
                        for (int i = 0; i < arrayToDiscount.Count; i++)
                        {
                            if (sumQToDiscount >= numItemsToDiscount)
                            {
                                continue;
                            }
                            else
                            {
                                
                                Articolo art = arrayToDiscount[i];

                                // The share carries the negative sign: rounded price ×
                                // discountValue ÷ group total, rounded to cents. Example: an offer
                                // of -3.00 over articles of 10.00 and 5.00 gives -2.00 and -1.00.
                                // The prices become 8.00 and 4.00, and sumToDiscount reaches 0.
                                decimal itemToApply = Math.Round((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) * discountValue / totalToDiscount, 2);
                                // A share larger in size than what remains is cut to the remainder
                                // and negated again to keep its sign.
                                if (Math.Abs(itemToApply) > Math.Abs(sumToDiscount))
                                {
                                    itemToApply = -1 * Math.Abs(sumToDiscount);
                                }

                                // Adding the negative share lowers the price, and the discount
                                // totals receive its negation, a positive amount.
                                art.PrezzoNettoDiVendita =
                                    (double)((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) + itemToApply);
                                art.ValoreTotaleScontiAutomatici =
                                    (double)((decimal)Math.Round(art.ValoreTotaleScontiAutomatici, 2) + -1 * itemToApply);
                                art.NumeroScontiAutomatici += offAmt.vsNumeroScatti;

                                // Bit 0 of vcFlagCause routes the positive amount to the fidelity
                                // totals, or otherwise to the old-style automatic totals.
                                if ((offAmt.vcFlagCause & 1) == 1)
                                {
                                    art.NumeroScontiFidelity += offAmt.vsNumeroScatti;
                                    art.NumeroScontiFidelityOldStile += offAmt.vsNumeroScatti;
                                    art.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(art.ValoreTotaleScontiFidelity, 2) + -1 * itemToApply);
                                    art.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(art.ValoreTotaleScontiFidelityOldStile, 2) + -1 * itemToApply);
                                }
                                else
                                {
                                    art.NumeroScontiAutomaticiOldStile += offAmt.vsNumeroScatti;
                                    art.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(art.ValoreTotaleScontiAutomaticiOldStile, 2) + -1 * itemToApply);
                                }

                                // sumDiscounted tracks this offer only, while newsum spans all
                                // offers.
                                sumDiscounted += -1 * itemToApply;
                                newsum += -1 * itemToApply;

                                if (!art.ElencoLegacyPromoApplicate.ContainsKey(offAmt.vsCodice.ToString()))
                                    art.ElencoLegacyPromoApplicate.Add(offAmt.vsCodice.ToString(), 0);
                                // itemToApply is negative here, so the entry under the offer's
                                // code grows by the positive amount placed.
                                art.ElencoLegacyPromoApplicate[offAmt.vsCodice.ToString()] += -1 * itemToApply;

                                // The remainder is recomputed from the offer's full amount instead
                                // of being decremented, so it always equals the amount minus
                                // everything placed so far for this offer.
                                sumToDiscount = -1 * discountValue - sumDiscounted;
                                if (sumToDiscount < 0.001M) sumToDiscount = 0;

                                itemsDiscounted++;

                                // The index here points into arrayToDiscount, not into
                                // _ElencoArticoli.
                                if ((decimal)Math.Round(art.PrezzoNettoDiVendita, 2) - valueOfMax > 0)
                                {
                                    pointerToMaxChange = i;
                                    valueOfMax = (decimal)Math.Round(art.PrezzoNettoDiVendita, 2);
                                }
                                double sumPezziDaScontare = 0;
                                // When the group size equals the article's quantity rounded to
                                // cents, or the quantity's integer part is 1, the whole quantity
                                // counts as discounted.
                                decimal totaleArticoliProm = (decimal)numItemsToDiscount;
                                decimal artConQuantitaScontata = Math.Round(Convert.ToDecimal(art.Quantita), 2);
                                if ((totaleArticoliProm == artConQuantitaScontata) || ((int)art.Quantita == 1))
                                {
                                    sumPezziDaScontare = art.Quantita;
                                    art.QuantitaScontata = art.Quantita;
                                }
                                else
                                {

                                    // Otherwise the discounted pieces are the article's quantity,
                                    // limited by the quantity still left in the group.
                                    if (SumQObtainable - itemsDiscountedPezzi >= (decimal)art.Quantita)
                                    {
                                        sumPezziDaScontare = art.Quantita;
                                    }

                                    else
                                    {
                                        
                                        sumPezziDaScontare = (double)(SumQObtainable - itemsDiscountedPezzi);

                                    }
                                    // QuantitaScontata is replaced only if its integer part does
                                    // not exceed that of the new value, so a larger value set by
                                    // an earlier offer is kept. Example: a group of three,
                                    // quantity 2.5 and a QuantitaScontata of 3 from before gives 3
                                    // - 2 = 1 > 0, so it stays 3; with a QuantitaScontata of 0 it
                                    // becomes 2.5.
                                    if (((int)art.QuantitaScontata - (int)sumPezziDaScontare) <= 0)
                                    {
                                        art.QuantitaScontata = sumPezziDaScontare;
                                    }

                                }
                                // The article's full quantity is counted as used, even when fewer
                                // pieces were marked as discounted.
                                itemsDiscountedPezzi += (decimal)art.Quantita;

                                // Stores this article object into every slot of _ElencoArticoli
                                // that has the same CodicePlu and ProgressivoNelloScontrino.
                                for (int j = 0; j < this._ElencoArticoli.Count; j++)
                                {
                                    if (art.CodicePlu.CompareTo(this._ElencoArticoli[j].CodicePlu) == 0 &&
                                        art.ProgressivoNelloScontrino == this._ElencoArticoli[j].ProgressivoNelloScontrino)
                                        this._ElencoArticoli[j] = art;
                                }
                            }
                        }
                        if (sumToDiscount > 0
                            && sumToDiscount <= 0.10M)
                        {
                            // This runs once per offer, after the group loop. A leftover between 0
                            // and 0.10 inclusive is taken from the highest-residual article. There
                            // is no pointerToMaxChange != -1 test here; with -1 the list indexer
                            // throws ArgumentOutOfRangeException, which the catch records as -1.
                            arrayToDiscount[pointerToMaxChange].PrezzoNettoDiVendita =
                                (double)((decimal)Math.Round(arrayToDiscount[pointerToMaxChange].PrezzoNettoDiVendita, 2) - sumToDiscount);
                            arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiAutomatici =
                                (double)((decimal)Math.Round(arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiAutomatici, 2) + sumToDiscount);

                            // Always true here, since only codes 11, 21 and 31 were selected.
                            if (offAmt.vsCodiceEffetto != 1
                                && offAmt.vsCodiceEffetto != 3)
                            {
                                if ((offAmt.vcFlagCause & 1) == 1)
                                {
                                    arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiFidelity =
                                        (double)((decimal)Math.Round(arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiFidelity, 2) + sumToDiscount);
                                    arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiFidelityOldStile =
                                        (double)((decimal)Math.Round(arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiFidelityOldStile, 2) + sumToDiscount);
                                }
                                else
                                {
                                    arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiAutomaticiOldStile =
                                        (double)((decimal)Math.Round(arrayToDiscount[pointerToMaxChange].ValoreTotaleScontiAutomaticiOldStile, 2) + sumToDiscount);
                                }
                            }

                            newsum += sumToDiscount;
                            // sumToDiscount becomes the gap between the expected total over all
                            // offers and everything placed so far, and is reset from the next
                            // offer's amount when the loop continues.
                            sumToDiscount = firsum - newsum; // !!! NB: At the last articles the last value is discounted more than the truncated one!
                            if (sumToDiscount < 0.001M) sumToDiscount = 0;
                        }
                        // The whole group, including any article cut by the leftover, is appended
                        // to ElencoArticoliScontatiAmt.
                        ElencoArticoliScontatiAmt.AddRange(arrayToDiscount.ToArray());
                    }
                }
                // The rounded total placed over all offers must equal firsum exactly; otherwise
                // the result is -1 and both figures are logged.
                newsum = Math.Round(newsum, 2);
                if (newsum - firsum != 0)
                {
                    toReturn = -1;
                    this._ElencoErrori.Add("SpalmaOfferteAmtSuGruppoPLU - Non tutti gli sconti sono stati spalmati" + "\r\n" +
                        " Totale Sconti:" + firsum.ToString("#0.00") + "\r\n" +
                        "Totale sconti subtotale spalmati: " + newsum.ToString("#0.00"));
                }
            }
            catch (Exception e)
            {
                // Exceptions, including a failed leftover index, are recorded with their full
                // text, and the method reports -1.
                toReturn = -1;
                this._ElencoErrori.Add(e.ToString());
            }
            return toReturn;
        }
    }
}
