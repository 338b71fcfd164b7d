/*
 * Spreads subtotal discount offers from _ElencoOfferte over the valid item rows of _ElencoArticoli
 * that are linked to each offer, lowering each row's net price and raising its discount counters
 * and totals. For each offer, a first pass picks rows and sums their value according to the
 * cumulation code. A second pass then gives each row a proportional, capped share and puts any
 * leftover cent on the highest-priced row. The applied total is then checked against the expected
 * total. On a mismatch or a negative price, the item list is rebuilt from arrays taken by
 * CreabkpArticoli and three emergency strategies run in turn, with failures recorded in
 * _ElencoErrori. A helper turns NUL-terminated char arrays into strings, and SpalmaModificatori
 * chains the item and subtotal modifier steps.
 */
using System;
using System.Collections.Generic;

using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        #region METODI PRIVATI

        /// <summary>
        /// Spreads every subtotal discount that does not fire late (vcScattoRitardato 0) over the
        /// valid items linked to it. Each item gets a share in proportion to its net price, and any
        /// remainder goes to the item with the highest net price. If the total applied differs from
        /// the expected total, or any involved item ends below zero, the items are restored and the
        /// emergency strategies are tried in order. Returns 0 on success and -1 on exception;
        /// otherwise it returns the result of the last strategy that ran.
        /// </summary>
        private int SpalmaOfferteAmtSuGruppoPLU()
        {
            // Stays 0 when the spread passes both final checks. Otherwise it takes the result of
            // the fallback that ran last, or -1 from the catch block.
            int iEsito = 0;
            // Holds the same offers that the total below adds up, so the amount being spread and
            // the amount later checked come from one filter.
            List<OFFERTA_SCT> ElOffSpalmaSubEan = new List<OFFERTA_SCT>();
            // Only offers whose effect is one of the three subtotal EFFETTO_OFFERTA members and
            // whose vcScattoRitardato is 0 are kept. This method ignores every other offer in
            // _ElencoOfferte.
            for (int idxOff = 0; idxOff < _ElencoOfferte.Count; idxOff++)
            {
                if (_ElencoOfferte[idxOff].vsCodiceEffetto == (int)EFFETTO_OFFERTA.SCONTO_SU_SUBTOTALE_ABSOLUTE || _ElencoOfferte[idxOff].vsCodiceEffetto == (int)EFFETTO_OFFERTA.SCONTO_SU_SUBTOTALE_PERCENT || _ElencoOfferte[idxOff].vsCodiceEffetto == (int)EFFETTO_OFFERTA.SCONTO_SU_SUBTOTALE_TYPE_TRANSITO_MERCE)
                {
                    if (_ElencoOfferte[idxOff].vcScattoRitardato == 0)
                    {
                        //SE SCONTO ACQUISITO IN FASE DI SALDO ALLORA HA UNO SCATTO RITARDATO
                        ElOffSpalmaSubEan.Add((OFFERTA_SCT)_ElencoOfferte[idxOff]);
                    }
                }
            }
            #region TOTALE OFF SUBTOTALE
            // Each offer amount is rounded to cents before it is added. The per-offer amounts used
            // for ldoSfridoInt and ldoTotalePLUCoinvolti are rounded the same way, so the expected
            // total and the applied shares agree to the cent.
            decimal ldoAmmontareSConto = (decimal)0;
            // This loop repeats the filter of the loop above. If the two conditions ever differ,
            // the expected total would include offers that are never spread, and the final
            // comparison would fail every time.
            for (int idxOff = 0; idxOff < _ElencoOfferte.Count; idxOff++)
            {
                if (_ElencoOfferte[idxOff].vsCodiceEffetto == (int)EFFETTO_OFFERTA.SCONTO_SU_SUBTOTALE_ABSOLUTE || _ElencoOfferte[idxOff].vsCodiceEffetto == (int)EFFETTO_OFFERTA.SCONTO_SU_SUBTOTALE_PERCENT || _ElencoOfferte[idxOff].vsCodiceEffetto == (int)EFFETTO_OFFERTA.SCONTO_SU_SUBTOTALE_TYPE_TRANSITO_MERCE)
                {
                    if (_ElencoOfferte[idxOff].vcScattoRitardato == 0)
                    { ldoAmmontareSConto += (decimal)Math.Round(_ElencoOfferte[idxOff].vdAmount, 2); }
                }
            }
            // Offer amounts carry a negative sign, so the expected total is flipped to positive
            // for the later comparison with the applied total. For example, -3.00 and -2.00 give
            // 5.00.
            ldoAmmontareSConto = Math.Round((decimal)-1 * ldoAmmontareSConto, 2);
            #endregion
            // Running positive sum of every share and leftover applied over all offers. It is
            // never reset between offers and is the value compared with ldoAmmontareSConto at the
            // end.
            decimal ldoTotaleSubProdottiPluCoinvolti = (decimal)0;
            // Declared outside the loop so the leftover survives the share loops and the
            // correction step. It is set again from the offer amount at the start of each offer.
            decimal ldoSfridoInt = (decimal)0;
            // Everything from the backups to the last fallback sits in this block. An exception in
            // any strategy therefore also ends in the catch, which overwrites iEsito.
            try
            {
                // There are three separate backups because each fallback must start from the
                // untouched items. A backup already used to restore the list cannot be reused for
                // the next attempt.
                Articolo[] BkpArray = CreabkpArticoli();
                Articolo[] BkpArray2 = CreabkpArticoli();
                Articolo[] BkpArray3 = CreabkpArticoli();
                // Collects the filtered rows of every offer that had a non-zero value total. A row
                // linked to several offers can appear more than once, which does not change the
                // negative-price check.
                List<Articolo> ElArtCoinvolti = new List<Articolo>();
                // Offers run in list order. Each one works on net prices already lowered by the
                // offers before it, because shares are written straight into the rows'
                // PrezzoNettoDiVendita.
                foreach (OFFERTA_SCT mrOffArSp in ElOffSpalmaSubEan)
                {
                    #region IMPORTO SCONTO DA ELIMINARE 
          
                    // The amount still to be applied starts as the whole offer amount. It caps
                    // each share, so the shares together never exceed the offer.
                    ldoSfridoInt = (decimal)Math.Round(mrOffArSp.vdAmount, 2);
                    

                    #endregion
                    // Positive sum of the shares applied for the current offer only. It drives
                    // ldoSfridoInt during the share loops and is not touched by the leftover
                    // correction.
                    decimal ldoApplicatoSConto = (decimal)0;
                    // This is the offer amount, negative. Multiplying it by price / total value
                    // gives each item's negative share.
                    decimal ldoTotalePLUCoinvolti = (decimal)Math.Round(mrOffArSp.vdAmount, 2);
                    // Index into ElArtFiltro, not into _ElencoArticoli, of the row that will
                    // absorb the leftover. A value of -1 means no row has been chosen and blocks
                    // the correction.
                    int lingiIdxArRicSp = -1;
                    // Starts at 0, so a row can be chosen only if its net price after its share is
                    // above 0. A row discounted to zero never absorbs the leftover.
                    decimal ldoMaxValue = (decimal)0;
                    // Sum of the cent-rounded net prices of the selected rows. It is the
                    // denominator of every share for this offer.
                    decimal ldoToTVALOREART = (decimal)0; ;
                    // Rows chosen for this offer, in scan order. The second pass walks this list,
                    // and the leftover index points into it.
                    List<Articolo> ElArtFiltro = new List<Articolo>();
                    // Target number of units to discount. Each case fills it differently, and the
                    // second pass gives no further shares once liUnitaSconto reaches it.
                    int liArtCoinvolti = 0;
                    // Whole units counted so far. The default case uses it during selection, and
                    // every case resets it before applying shares.
                    int liUnitaSconto = 0;
                    // Per-union and per-PLU quantity trackers. Only cases '3' and '4' use them, to
                    // limit which rows of a PLU or union take part.
                    List<UnionePaniere> ArUnioniPanHst = new List<UnionePaniere>();
                    List<ArticoloInPaniere> ArAttPanH = new List<ArticoloInPaniere>();
                    // The cumulation code chooses the selection rule. '3' limits rows per PLU, '4'
                    // limits rows per basket PLU or union, and any other code, including '1' and
                    // '2', takes linked rows until the target units are reached.
                    switch ((char)mrOffArSp.fcCumulo)
                    {
                        #region SCONTO SU OFF AMOUNT + EQUILIB. CONFE
                        // Pack-balancing case: every valid linked row is collected, then per-PLU
                        // trackers limit which rows count toward the value total.
                        case '3'://OFF AMOUNT CAUSALE + EQULIB CO
                            // The units to discount are the PLU threshold times the number of
                            // triggers, or just the number of triggers when the threshold is 0.
                            // For example, threshold 2 with 3 triggers gives 6 units.
                            liArtCoinvolti = (int)mrOffArSp.vdSogliaPluNum;
                            if (liArtCoinvolti == 0)
                            {
                                liArtCoinvolti = mrOffArSp.vsNumeroScatti;
                            }
                            else
                            {
                                liArtCoinvolti = liArtCoinvolti * mrOffArSp.vsNumeroScatti;
                            }
                            // Unlike the default case, rows with a zero net price are not skipped
                            // here and there is no early stop. Every valid row linked by quantity
                            // or amount lands in ElArtFiltro.
                            for (int intI = 0; intI < _ElencoArticoli.Count; intI++)
                            {
                                if (_ElencoArticoli[intI].Validita == 'V')
                                {
                                    if (_ElencoArticoli[intI].LegameOfferteInQuantita.Contains((int)mrOffArSp.vsCodice) || _ElencoArticoli[intI].LegameOfferteInAmmontare.Contains((int)mrOffArSp.vsCodice))
                                    {
                                        ElArtFiltro.Add(_ElencoArticoli[intI]);
                                        // A tracker is built for the row's PLU and added only if
                                        // ArAttPanH does not already contain an equal one, as
                                        // judged by that type's own equality. Its required
                                        // quantity is set in the next loop.
                                        ArticoloInPaniere ldoAttPanTmp = new ArticoloInPaniere();
                                        ldoAttPanTmp.EAN = _ElencoArticoli[intI].CodicePlu;
                                        if (!ArAttPanH.Contains(ldoAttPanTmp))
                                        { ArAttPanH.Add(ldoAttPanTmp); }
                                    }
                                }
                            }
                            for (int intI = 0; intI < ArAttPanH.Count; intI++)
                            {
                                // The threshold is split evenly across the distinct EANs using
                                // integer division. For example, threshold 5 over 2 EANs with 2
                                // triggers gives (5/2)*2 = 4 per EAN, so a remainder unit is
                                // dropped.
                                ArAttPanH[intI].QtaNecessaria = ((int)mrOffArSp.vdSogliaPluNum / ArAttPanH.Count) * (int)mrOffArSp.vsNumeroScatti;
                            }
                            ldoToTVALOREART = (decimal)0;

                            // This pass only sums the value of the rows that fit in each EAN's
                            // remaining quantity. It stops adding an EAN once its quantity is
                            // covered.
                            for (int intI = 0; intI < ArAttPanH.Count; intI++)
                            {
                                // Rows are taken in the order they sit in ElArtFiltro, which in
                                // this case is receipt order, since the rows are not sorted here.
                                foreach (Articolo ldoArtC in ElArtFiltro)
                                {
                                    // The remaining-quantity check comes before the PLU match.
                                    // Once a tracker is covered, no more rows are added for it,
                                    // even rows that share its PLU.
                                    if (ArAttPanH[intI].QtaResidua <= 0)
                                    {
                                        break;
                                    }

                                    if (ldoArtC.CodicePlu == ArAttPanH[intI].EAN)
                                    {

                                        ArAttPanH[intI].QtaProcessata = ArAttPanH[intI].QtaProcessata + ldoArtC.Quantita;
                                        // The whole row price is added, not a per-unit part. With
                                        // one unit still needed and a row of 3 units at 9.00, the
                                        // total grows by 9.00 and the tracker's processed quantity
                                        // grows by 3.
                                        ldoToTVALOREART = ldoToTVALOREART + (decimal)Math.Round(ldoArtC.PrezzoNettoDiVendita, 2);
                                    }
                                }
                            }
                            // The processed quantities are reset because the same counters are
                            // consumed again when the discount is actually applied below.
                            for (int intI = 0; intI < ArAttPanH.Count; intI++)
                            {
                                ArAttPanH[intI].QtaProcessata = (double)0;
                            }
                            break;

                        #endregion

                        #region OFFERTA PANIERE POUR BRACELET
                        // Basket case: each valid linked row is collected. A row is tracked by its
                        // own PLU, or by its basket union when it carries a union code.
                        case '4':
                            {
                                // Same linkage test as the other cases, written with IndexOf.
                                // lbAdd is set when the offer code is in either the quantity or
                                // the amount link list.
                                for (int liIdx = 0; liIdx < _ElencoArticoli.Count; liIdx++)
                                {
                                    bool lbAdd = false;
                                    #region articolo non previsto da offerta
                                    if (_ElencoArticoli[liIdx].Validita == 'V')
                                    {
                                        if (_ElencoArticoli[liIdx].LegameOfferteInQuantita.IndexOf((int)mrOffArSp.vsCodice) >= 0)
                                        {
                                            lbAdd = true;
                                        }
                                        else if (_ElencoArticoli[liIdx].LegameOfferteInAmmontare.IndexOf((int)mrOffArSp.vsCodice) >= 0)
                                        {
                                            lbAdd = true;
                                        }
                                        if (lbAdd)
                                        {
                                            // se selotato
                                            ElArtFiltro.Add(_ElencoArticoli[liIdx]);
                                            // Items without a union code are counted per EAN.
                                            // Items sharing a union code are pooled, so one
                                            // required quantity covers every EAN in the union.
                                            if (_ElencoArticoli[liIdx].CodiceUnionePaniere == string.Empty)
                                            {

                                                //si utilizza eventualmente la constraint su numero scatti
                                                ArticoloInPaniere ldoAttPanTmp = new ArticoloInPaniere();
                                                // The required quantity is the value QtaNelPaniere
                                                // returns for this offer code, times the triggers.
                                                // For example, 2 with 3 triggers gives 6.
                                                ldoAttPanTmp.EAN = _ElencoArticoli[liIdx].CodicePlu;
                                                //la constraint su numero di scatti è stata gestita in precedenza
                                                ldoAttPanTmp.QtaNecessaria = (_ElencoArticoli[liIdx].QtaNelPaniere(mrOffArSp.vsCodice) * mrOffArSp.vsNumeroScatti);
                                                ldoAttPanTmp.QtaProcessata = (double)0;
                                                // Only the row that creates the tracker adds its
                                                // required quantity to liArtCoinvolti. Later rows
                                                // with an equal tracker do not raise the target
                                                // again.
                                                if (!ArAttPanH.Contains(ldoAttPanTmp))
                                                {
                                                    ArAttPanH.Add(ldoAttPanTmp);
                                                    liArtCoinvolti = liArtCoinvolti + (int)ldoAttPanTmp.QtaNecessaria;
                                                }
                                            }
                                            else
                                            {
                                                // This temporary union holds only the current row's
                                                // PLU. It is either stored as a new union or used
                                                // only to merge its PLU into the existing one.
                                                UnionePaniere ldoAttPanTmp = new UnionePaniere();

                                                ldoAttPanTmp.CodiceUnione = _ElencoArticoli[liIdx].CodiceUnionePaniere;
                                                ldoAttPanTmp.ElencoEan.Add(_ElencoArticoli[liIdx].CodicePlu);
                                                // The union's required quantity is the one computed
                                                // for the row that first creates it.
                                                ldoAttPanTmp.QtaNecessaria = _ElencoArticoli[liIdx].QtaNelPaniere(mrOffArSp.vsCodice) * mrOffArSp.vsNumeroScatti;
                                                // When the union is already present, only the new
                                                // EAN is merged into its list. The required quantity
                                                // and the involved units are counted once per union.
                                                if (!ArUnioniPanHst.Contains(ldoAttPanTmp))
                                                {
                                                    ArUnioniPanHst.Add(ldoAttPanTmp);
                                                    liArtCoinvolti = liArtCoinvolti + (int)ldoAttPanTmp.QtaNecessaria;
                                                }
                                                else
                                                {
                                                    // Every stored union with the same code gets the new
                                                    // PLU unless its list already holds it, so each
                                                    // union lists each PLU once.
                                                    for (int liId = 0; liId < ArUnioniPanHst.Count; liId++)
                                                    {
                                                        if (ArUnioniPanHst[liId].CodiceUnione == ldoAttPanTmp.CodiceUnione)
                                                        {
                                                            for (int lidfg = 0; lidfg < ldoAttPanTmp.ElencoEan.Count; lidfg++)
                                                            {
                                                                if (!ArUnioniPanHst[liId].ElencoEan.Contains(ldoAttPanTmp.ElencoEan[lidfg]))
                                                                {
                                                                    ArUnioniPanHst[liId].ElencoEan.Add(ldoAttPanTmp.ElencoEan[lidfg]);
                                                                }
                                                            }

                                                        }
                                                    }
                                                }
                                            }

                                        }
                                    }
                                    #endregion
                                }

                                // The order matters here, because the value sums below stop at the
                                // first rows that cover each required quantity. A different order
                                // picks different rows and gives a different total value.
                                OrdinamentoArticoliPerOffertePanniere(ref ElArtFiltro);
                                // The value total comes from two sources: rows counted through
                                // per-PLU trackers and rows counted through union trackers. Each
                                // source stops once its quantity is covered.
                                ldoToTVALOREART = (decimal)0;
                                for (int intI = 0; intI < ArAttPanH.Count; intI++)
                                {
                                    foreach (Articolo ldoArtC in ElArtFiltro)
                                    {
                                        if (ArAttPanH[intI].QtaResidua <= 0)
                                        {
                                            break;
                                        }

                                        if (ldoArtC.CodicePlu == ArAttPanH[intI].EAN)
                                        {

                                            ArAttPanH[intI].QtaProcessata = ArAttPanH[intI].QtaProcessata + ldoArtC.Quantita;
                                            ldoToTVALOREART = ldoToTVALOREART + (decimal)Math.Round(ldoArtC.PrezzoNettoDiVendita, 2);

                                        }
                                    }
                                }

                                // Unions are created only for non-empty union codes. Rows without
                                // a union code therefore never match here and are counted only by
                                // the per-PLU loop above.
                                for (int intI = 0; intI < ArUnioniPanHst.Count; intI++)
                                {
                                    foreach (Articolo ldoArtC in ElArtFiltro)
                                    {
                                        if (ArUnioniPanHst[intI].QtaResidua <= 0)
                                        {
                                            break;
                                        }

                                        if (ldoArtC.CodiceUnionePaniere == ArUnioniPanHst[intI].CodiceUnione)
                                        {

                                            ArUnioniPanHst[intI].QtaProcessata = ArUnioniPanHst[intI].QtaProcessata + ldoArtC.Quantita;
                                            ldoToTVALOREART = ldoToTVALOREART + (decimal)Math.Round(ldoArtC.PrezzoNettoDiVendita, 2);
                                        }
                                    }


                                }
                                // Both kinds of tracker are cleared, because the second pass
                                // consumes the same QtaProcessata counters to decide which rows
                                // get a share.
                                for (int intI = 0; intI < ArAttPanH.Count; intI++)
                                {
                                    ArAttPanH[intI].QtaProcessata = (double)0;

                                }
                                for (int intI = 0; intI < ArUnioniPanHst.Count; intI++)
                                {
                                    ArUnioniPanHst[intI].QtaProcessata = (double)0;
                                }
                            }
                            break;
            #endregion
                        #region SCONTO SU OFF AMOUNT
                        // Codes '1' and '2' and any code not handled above share this rule. Only
                        // code '2' adds the coupon PLU filter below.
                        case '1':
                        default:

                            liArtCoinvolti = (int)mrOffArSp.vdSogliaPluNum;
                                if (liArtCoinvolti == 0)
                                {
                                    liArtCoinvolti = mrOffArSp.vsNumeroScatti;
                                }
                                else
                                {
                                    liArtCoinvolti = liArtCoinvolti * mrOffArSp.vsNumeroScatti;
                                }
                                for (int intI = 0; intI < _ElencoArticoli.Count; intI++)
                                {
                                // Defaults to true, so for every code except 50 any valid linked
                                // row may be taken.
                                bool ldoFlagDaConsiderare = true;
                                // Cumulation code 50 ('2') limits the offer to the item whose PLU
                                // equals the coupon PLU. That code is read with NULs turned into
                                // spaces and then trimmed.
                                if ((int)mrOffArSp.fcCumulo == 50 && _ElencoArticoli[intI].CodicePlu != new string(mrOffArSp.acCodPluBollCoup).Replace('\0', ' ').Trim())
                                { ldoFlagDaConsiderare = false; }
                                if ((_ElencoArticoli[intI].Validita == 'V') && ldoFlagDaConsiderare)
                                    {
                                    // Items with a zero net price are skipped. They add nothing to
                                    // the total value, and a share would only drive them negative.
                                    if (Math.Round(_ElencoArticoli[intI].PrezzoNettoDiVendita, 2) > 0.001)
                                    {
                                    if (_ElencoArticoli[intI].LegameOfferteInQuantita.Contains((int)mrOffArSp.vsCodice) || _ElencoArticoli[intI].LegameOfferteInAmmontare.Contains((int)mrOffArSp.vsCodice))
                                        {
                                        // Only rows that pass all three tests add to the value
                                        // total and to ElArtFiltro.
                                        ldoToTVALOREART = ldoToTVALOREART + (decimal)Math.Round(_ElencoArticoli[intI].PrezzoNettoDiVendita, 2);
                                        ElArtFiltro.Add(_ElencoArticoli[intI]);
                                        // Quantity is truncated to whole units, so a row of 0.75
                                        // adds 0 units and never helps reach the target.
                                        liUnitaSconto = liUnitaSconto + (int)_ElencoArticoli[intI].Quantita;
                                        }
                                    }
                                }
                                    // Scanning stops once enough units are collected, so later
                                    // linked items get no share.
                                    if (liUnitaSconto >= liArtCoinvolti)
                                    {
                                        // The test runs after each row, whether or not that row
                                        // was taken. With a target of 0 (threshold 0 and 0
                                        // triggers), the scan therefore stops after the first row
                                        // of the receipt.
                                        break;
                                    }
                                }
                                break;

                        #endregion
                    }
                    // A zero total value skips the offer entirely. This also avoids dividing by
                    // zero in the share formula.
                    if (ldoToTVALOREART != (decimal)0)
                    {
                        // Reached only with a non-zero value total. A skipped offer still counts
                        // in ldoAmmontareSConto, so the final check sees a shortfall and the
                        // fallbacks run.
                        switch ((char)mrOffArSp.fcCumulo)
                        {
                            #region SCONTO SU OFF AMOUNT + CONFE
                            case '3'://caso offerta amount caus+equilib conf
                                // Reset because the default selection pass has already counted
                                // units into it. The apply pass counts again from zero.
                                liUnitaSconto = 0;
                                for (int i = 0; i < ElArtFiltro.Count; i++)
                                {
                                    // Once the target is reached, later rows keep their price. The
                                    // loop continues but does nothing for them.
                                    if (liUnitaSconto < liArtCoinvolti)
                                    {
                                        Articolo vArt_i = ElArtFiltro[i];
                                        // A row gets a share only through a tracker with its PLU
                                        // that still has a remaining quantity above 0. Rows past a
                                        // PLU's need are left alone.
                                        for (int c = 0; c < ArAttPanH.Count; c++)
                                        {
                                            if (ArAttPanH[c].EAN == vArt_i.CodicePlu && ArAttPanH[c].QtaResidua > 0)
                                            {
                                                // A single-unit row is marked as fully discounted.
                                                // Larger rows mark only what the tracker still
                                                // needs, capped at the row's whole quantity.
                                                if ((int)vArt_i.Quantita == 1)
                                                {
                                                    vArt_i.QuantitaScontata = vArt_i.Quantita;
                                                }
                                                else
                                                {
                                                    double ldoQtaScontata = (double)0;
                                                    if (ArAttPanH[c].QtaResidua >= (int)vArt_i.Quantita)
                                                    {
                                                        ldoQtaScontata = vArt_i.Quantita;
                                                    }
                                                    else
                                                    {
                                                        // When the tracker needs fewer units than the row
                                                        // holds, only that many are marked. For example, a
                                                        // need of 2 on a row of 5 marks 2.
                                                        ldoQtaScontata = ArAttPanH[c].QtaResidua;
                                                    }
                                                    // The discounted quantity is only ever raised, never
                                                    // lowered, when the same row is hit by more than one
                                                    // offer.
                                                    if (((int)vArt_i.QuantitaScontata - (int)ldoQtaScontata) <= 0)
                                                    {
                                                        vArt_i.QuantitaScontata = ldoQtaScontata;
                                                    }
                                                }
                                                // The tracker consumes the full row quantity even
                                                // when only part of it was marked. This decides
                                                // whether later rows of the same PLU still qualify.
                                                ArAttPanH[c].QtaProcessata = ArAttPanH[c].QtaProcessata + vArt_i.Quantita;
                                                // Each share is the item price times the offer
                                                // amount divided by the total value, rounded to the
                                                // cent. For example, 6.00 * -5.00 / 20.00 gives
                                                // -1.50. It is then capped at what is still left, so
                                                // rounding cannot push the sum past the offer.
                                                decimal prezzo_applicato = Math.Round((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) * ldoTotalePLUCoinvolti / ldoToTVALOREART, 2);
                                                // The cap compares absolute values because the share
                                                // is negative and the leftover positive. Once
                                                // nothing is left, it also brings the share down to
                                                // 0.
                                                if ((Math.Abs(prezzo_applicato) > Math.Abs(ldoSfridoInt)))
                                                {
                                                    prezzo_applicato = (decimal)-1 * Math.Abs(ldoSfridoInt);
                                                }



                                                // The price is rounded to cents before the negative
                                                // share is added, so the stored net price stays at
                                                // two decimals.
                                                vArt_i.PrezzoNettoDiVendita = (double)((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) + prezzo_applicato);
                                                vArt_i.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomatici, 2) + ((decimal)-1 * prezzo_applicato));
                                                // Every discounted row adds the full trigger count.
                                                // With 3 triggers over 2 rows, the counters grow by
                                                // 6 in total.
                                                vArt_i.NumeroScontiAutomatici += mrOffArSp.vsNumeroScatti;
                                                // Bit 1 of the cause flags marks a loyalty-linked
                                                // offer. Its value goes to the fidelity counters
                                                // instead of the old-style automatic ones.
                                                if ((mrOffArSp.vcFlagCause & 1) == 1)
                                                {
                                                    vArt_i.NumeroScontiFidelity += mrOffArSp.vsNumeroScatti;
                                                    vArt_i.NumeroScontiFidelityOldStile += mrOffArSp.vsNumeroScatti;
                                                    vArt_i.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelity, 2) + ((decimal)-1 * prezzo_applicato));
                                                    vArt_i.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelityOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                                }
                                                else
                                                {
                                                    vArt_i.NumeroScontiAutomaticiOldStile += mrOffArSp.vsNumeroScatti;
                                                    vArt_i.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomaticiOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                                }
                                                // Two sums grow by the same positive amount.
                                                // ldoApplicatoSConto feeds this offer's leftover,
                                                // and ldoTotaleSubProdottiPluCoinvolti feeds the
                                                // final check across all offers.
                                                ldoApplicatoSConto = ldoApplicatoSConto + ((decimal)-1 * prezzo_applicato);
                                                ldoTotaleSubProdottiPluCoinvolti = ldoTotaleSubProdottiPluCoinvolti + ((decimal)-1 * prezzo_applicato);

                                                // The per-promotion breakdown is keyed by the offer
                                                // code as a string. It accumulates, so several
                                                // passes of one offer on the same row are summed.
                                                if (!vArt_i.ElencoLegacyPromoApplicate.ContainsKey(mrOffArSp.vsCodice.ToString()))
                                                {
                                                    // A missing key starts at 0, so the += below never
                                                    // hits an absent key.
                                                    vArt_i.ElencoLegacyPromoApplicate.Add(mrOffArSp.vsCodice.ToString(), (decimal)0);
                                                }
                                                vArt_i.ElencoLegacyPromoApplicate[mrOffArSp.vsCodice.ToString()] += ((decimal)-1 * prezzo_applicato);



                                                // The remainder is the expected positive amount
                                                // minus what has been applied so far. Values below
                                                // 0.001 count as zero, so rounding dust does not
                                                // trigger a correction.
                                                ldoSfridoInt = (decimal)-1 * ldoTotalePLUCoinvolti - ldoApplicatoSConto;
                                                if (ldoSfridoInt < (decimal)0.001)
                                                {
                                                    ldoSfridoInt = (decimal)0;
                                                }
                                                //al netto dello sfrido verranno scontate tutte le unità  di quella plu disponibili
                                                liUnitaSconto = liUnitaSconto + (int)vArt_i.Quantita;
                                                // This remembers the row with the highest net price
                                                // after discount. That row absorbs the leftover
                                                // cents at the end.
                                                if ((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) - ldoMaxValue > (decimal)0)
                                                {
                                                    lingiIdxArRicSp = i;
                                                    ldoMaxValue = (decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2);
                                                }
                                            }
                                        }
                                        // The item is written back to the receipt by PLU and
                                        // receipt position together, because one PLU can appear on
                                        // several rows.
                                        for (int c = 0; c < _ElencoArticoli.Count; c++)
                                        {
                                            // CompareTo returns 0 for equal strings under the
                                            // current culture. Both the PLU and the receipt
                                            // position must match for the row to be replaced.
                                            if (vArt_i.CodicePlu.CompareTo(_ElencoArticoli[c].CodicePlu) == 0 && vArt_i.ProgressivoNelloScontrino == _ElencoArticoli[c].ProgressivoNelloScontrino)
                                            {
                                                _ElencoArticoli[c] = vArt_i;
                                            }
                                        }

                                    }
                                }
                                break;
                            #endregion
                            #region SCONTO SU OFF AMOUNT + EQUILIB. PANIERE'
                            // Basket case: rows with a union code draw on their union's pooled
                            // need, and rows without one draw on their own PLU tracker. Both get
                            // the same proportional share.
                            case '4':
                                liUnitaSconto = 0;
                                for (int i = 0; i < ElArtFiltro.Count; i++)
                                {
                                    if (liUnitaSconto < liArtCoinvolti)
                                    {
                                        Articolo vArt_i = ElArtFiltro[i];
                                        if (vArt_i.CodiceUnionePaniere != string.Empty)
                                        {
                                            for (int c = 0; c < ArUnioniPanHst.Count; c++)
                                            {
                                                // The union is found by code, and a row qualifies
                                                // only while that union still reports a remaining
                                                // quantity above 0.
                                                if (ArUnioniPanHst[c].CodiceUnione == vArt_i.CodiceUnionePaniere && ArUnioniPanHst[c].QtaResidua > 0)
                                                {
                                                    if ((int)vArt_i.Quantita == 1)
                                                    {
                                                        vArt_i.QuantitaScontata = vArt_i.Quantita;
                                                    }
                                                    else
                                                    {
                                                        double ldoQtaScontata = (double)0;
                                                        if (ArUnioniPanHst[c].QtaResidua >= (int)vArt_i.Quantita)
                                                        {
                                                            ldoQtaScontata = vArt_i.Quantita;
                                                        }
                                                        else
                                                        {
                                                            ldoQtaScontata = ArUnioniPanHst[c].QtaResidua;
                                                        }
                                                        if (((int)vArt_i.QuantitaScontata - (int)ldoQtaScontata) <= 0)
                                                        {
                                                            vArt_i.QuantitaScontata = ldoQtaScontata;
                                                        }
                                                    }
                                                    // The union's processed count grows by the row's
                                                    // whole quantity, whatever PLU the row has. This is
                                                    // how one pooled need covers several PLUs.
                                                    ArUnioniPanHst[c].QtaProcessata = ArUnioniPanHst[c].QtaProcessata + vArt_i.Quantita;
                                                    // This uses the same proportional share and cap as
                                                    // the pack case, applied to pooled union quantities.
                                                    decimal prezzo_applicato = Math.Round((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) * ldoTotalePLUCoinvolti / ldoToTVALOREART, 2);
                                                    if ((Math.Abs(prezzo_applicato) > Math.Abs(ldoSfridoInt)))
                                                    {
                                                        prezzo_applicato = (decimal)-1 * Math.Abs(ldoSfridoInt);
                                                    }


                                                    vArt_i.PrezzoNettoDiVendita = (double)((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) + prezzo_applicato);
                                                    vArt_i.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomatici, 2) + ((decimal)-1 * prezzo_applicato));
                                                    vArt_i.NumeroScontiAutomatici += mrOffArSp.vsNumeroScatti;
                                                    if ((mrOffArSp.vcFlagCause & 1) == 1)
                                                    {
                                                        vArt_i.NumeroScontiFidelity += mrOffArSp.vsNumeroScatti;
                                                        vArt_i.NumeroScontiFidelityOldStile += mrOffArSp.vsNumeroScatti;
                                                        vArt_i.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelity, 2) + ((decimal)-1 * prezzo_applicato));
                                                        vArt_i.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelityOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                                    }
                                                    else
                                                    {
                                                        vArt_i.NumeroScontiAutomaticiOldStile += mrOffArSp.vsNumeroScatti;
                                                        vArt_i.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomaticiOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                                    }
                                                    ldoApplicatoSConto = ldoApplicatoSConto + ((decimal)-1 * prezzo_applicato);
                                                    ldoTotaleSubProdottiPluCoinvolti = ldoTotaleSubProdottiPluCoinvolti + ((decimal)-1 * prezzo_applicato);

                                                    if (!vArt_i.ElencoLegacyPromoApplicate.ContainsKey(mrOffArSp.vsCodice.ToString()))
                                                    {
                                                        vArt_i.ElencoLegacyPromoApplicate.Add(mrOffArSp.vsCodice.ToString(), (decimal)0);
                                                    }
                                                    vArt_i.ElencoLegacyPromoApplicate[mrOffArSp.vsCodice.ToString()] += ((decimal)-1 * prezzo_applicato);




                                                    ldoSfridoInt = (decimal)-1 * ldoTotalePLUCoinvolti - ldoApplicatoSConto;
                                                    if (ldoSfridoInt < (decimal)0.001)
                                                    {
                                                        ldoSfridoInt = (decimal)0;
                                                    }
                                                    //al netto dello sfrido verranno scontate tutte le unità  di quella plu disponibili
                                                    liUnitaSconto = liUnitaSconto + (int)vArt_i.Quantita;
                                                    if ((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) - ldoMaxValue > (decimal)0)
                                                    {
                                                        lingiIdxArRicSp = i;
                                                        ldoMaxValue = (decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // Rows without a union code follow the same per-PLU
                                            // logic as the pack case.
                                            for (int c = 0; c < ArAttPanH.Count; c++)
                                            {
                                                if (ArAttPanH[c].EAN == vArt_i.CodicePlu && ArAttPanH[c].QtaResidua > 0)
                                                {
                                                    if ((int)vArt_i.Quantita == 1)
                                                    {
                                                        vArt_i.QuantitaScontata = vArt_i.Quantita;
                                                    }
                                                    else
                                                    {
                                                        double ldoQtaScontata = (double)0;
                                                        if (ArAttPanH[c].QtaResidua >= (int)vArt_i.Quantita)
                                                        {
                                                            ldoQtaScontata = vArt_i.Quantita;
                                                        }
                                                        else
                                                        {
                                                            ldoQtaScontata = ArAttPanH[c].QtaResidua;
                                                        }
                                                        if (((int)vArt_i.QuantitaScontata - (int)ldoQtaScontata) <= 0)
                                                        {
                                                            vArt_i.QuantitaScontata = ldoQtaScontata;
                                                        }
                                                    }
                                                    ArAttPanH[c].QtaProcessata = ArAttPanH[c].QtaProcessata + vArt_i.Quantita;
                                                    decimal prezzo_applicato = Math.Round((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) * ldoTotalePLUCoinvolti / ldoToTVALOREART, 2);
                                                    if ((Math.Abs(prezzo_applicato) > Math.Abs(ldoSfridoInt)))
                                                    {
                                                        prezzo_applicato = (decimal)-1 * Math.Abs(ldoSfridoInt);
                                                    }


                                                    vArt_i.PrezzoNettoDiVendita = (double)((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) + prezzo_applicato);
                                                    vArt_i.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomatici, 2) + ((decimal)-1 * prezzo_applicato));
                                                    vArt_i.NumeroScontiAutomatici += mrOffArSp.vsNumeroScatti;
                                                    if ((mrOffArSp.vcFlagCause & 1) == 1)
                                                    {
                                                        vArt_i.NumeroScontiFidelity += mrOffArSp.vsNumeroScatti;
                                                        vArt_i.NumeroScontiFidelityOldStile += mrOffArSp.vsNumeroScatti;
                                                        vArt_i.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelity, 2) + ((decimal)-1 * prezzo_applicato));
                                                        vArt_i.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelityOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                                    }
                                                    else
                                                    {
                                                        vArt_i.NumeroScontiAutomaticiOldStile += mrOffArSp.vsNumeroScatti;
                                                        vArt_i.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomaticiOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                                    }
                                                    ldoApplicatoSConto = ldoApplicatoSConto + ((decimal)-1 * prezzo_applicato);
                                                    ldoTotaleSubProdottiPluCoinvolti = ldoTotaleSubProdottiPluCoinvolti + ((decimal)-1 * prezzo_applicato);

                                                    if (!vArt_i.ElencoLegacyPromoApplicate.ContainsKey(mrOffArSp.vsCodice.ToString()))
                                                    {
                                                        vArt_i.ElencoLegacyPromoApplicate.Add(mrOffArSp.vsCodice.ToString(), (decimal)0);
                                                    }
                                                    vArt_i.ElencoLegacyPromoApplicate[mrOffArSp.vsCodice.ToString()] += ((decimal)-1 * prezzo_applicato);




                                                    ldoSfridoInt = (decimal)-1 * ldoTotalePLUCoinvolti - ldoApplicatoSConto;
                                                    if (ldoSfridoInt < (decimal)0.001)
                                                    {
                                                        ldoSfridoInt = (decimal)0;
                                                    }
                                                    //al netto dello sfrido verranno scontate tutte le unità  di quella plu disponibili
                                                    liUnitaSconto = liUnitaSconto + (int)vArt_i.Quantita;
                                                    if ((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) - ldoMaxValue > (decimal)0)
                                                    {
                                                        lingiIdxArRicSp = i;
                                                        ldoMaxValue = (decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2);
                                                    }
                                                }
                                            }
                                        }
                                        // Same write-back as the pack case. It runs for every row
                                        // under the target, whether or not a tracker matched.
                                        for (int c = 0; c < _ElencoArticoli.Count; c++)
                                        {
                                            if (vArt_i.CodicePlu.CompareTo(_ElencoArticoli[c].CodicePlu) == 0 && vArt_i.ProgressivoNelloScontrino == _ElencoArticoli[c].ProgressivoNelloScontrino)
                                            {
                                                _ElencoArticoli[c] = vArt_i;
                                            }
                                        }

                                    }
                                }

                                break;
                            #endregion
                            #region SCONTO SU OFF AMOUNT
                            // Default case: every row chosen in the first pass gets a share while
                            // the target is not yet reached. There are no per-PLU trackers.
                            default:
                                liUnitaSconto = 0;
                                for (int i = 0; i < ElArtFiltro.Count; i++)
                                {
                                    // The target check uses the units counted in this pass, which
                                    // grow by each row's whole quantity after its share.
                                    if (liUnitaSconto < liArtCoinvolti)
                                    {
                                        Articolo vArt_i = ElArtFiltro[i];

                                        // Math.Round with no mode rounds halves to even, so a
                                        // share of -0.125 becomes -0.12. The cap then keeps the
                                        // share within the leftover. For example, -5.00 over three
                                        // rows of 3.00 gives -1.67, -1.67 and then -1.66.
                                        decimal prezzo_applicato = Math.Round((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) * ldoTotalePLUCoinvolti / ldoToTVALOREART, 2);
                                        if ((Math.Abs(prezzo_applicato) > Math.Abs(ldoSfridoInt)))
                                        {
                                            prezzo_applicato = (decimal)-1 * Math.Abs(ldoSfridoInt);
                                        }


                                        vArt_i.PrezzoNettoDiVendita = (double)((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) + prezzo_applicato);
                                        // Short PLU codes (7 characters or fewer) add the share to
                                        // the automatic total. Longer codes overwrite that total
                                        // with the effective price times the triggers, less the
                                        // share. For example, 4.00 with 2 triggers and a share of
                                        // -1.50 gives 6.50.
                                        if (vArt_i.CodicePlu.Length <= 7)
                                        {
                                            vArt_i.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomatici, 2) + ((decimal)-1 * prezzo_applicato));
                                        }
                                        else
                                        {
                                            vArt_i.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(vArt_i.PrezzoEffettivoPlu, 2) * mrOffArSp.vsNumeroScatti - ((decimal)-1 * prezzo_applicato));
                                        }
                                        // The discount count is the number of triggers divided by
                                        // the number of items, with a minimum of 1. For example, 3
                                        // triggers over 2 items adds 1 to each.
                                        vArt_i.NumeroScontiAutomatici += ((int)mrOffArSp.vsNumeroScatti / ElArtFiltro.Count) < 1 ? 1 : mrOffArSp.vsNumeroScatti / ElArtFiltro.Count;
                                        // Fidelity counters add the full trigger count, while the
                                        // automatic counters above add the per-row split.
                                        if ((mrOffArSp.vcFlagCause & 1) == 1)
                                        {
                                            vArt_i.NumeroScontiFidelity += mrOffArSp.vsNumeroScatti;
                                            vArt_i.NumeroScontiFidelityOldStile += mrOffArSp.vsNumeroScatti;
                                            vArt_i.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelity, 2) + ((decimal)-1 * prezzo_applicato));
                                            vArt_i.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiFidelityOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                        }
                                        else
                                        {
                                            vArt_i.NumeroScontiAutomaticiOldStile += ((int)mrOffArSp.vsNumeroScatti / ElArtFiltro.Count) < 1 ? 1 : mrOffArSp.vsNumeroScatti / ElArtFiltro.Count;
                                            vArt_i.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(vArt_i.ValoreTotaleScontiAutomaticiOldStile, 2) + ((decimal)-1 * prezzo_applicato));
                                        }
                                        ldoApplicatoSConto = ldoApplicatoSConto + ((decimal)-1 * prezzo_applicato);
                                        ldoTotaleSubProdottiPluCoinvolti = ldoTotaleSubProdottiPluCoinvolti + ((decimal)-1 * prezzo_applicato);

                                        if (!vArt_i.ElencoLegacyPromoApplicate.ContainsKey(mrOffArSp.vsCodice.ToString()))
                                        {
                                            vArt_i.ElencoLegacyPromoApplicate.Add(mrOffArSp.vsCodice.ToString(), (decimal)0);
                                        }
                                        vArt_i.ElencoLegacyPromoApplicate[mrOffArSp.vsCodice.ToString()] += ((decimal)-1 * prezzo_applicato);



                                        ldoSfridoInt = (decimal)-1 * ldoTotalePLUCoinvolti - ldoApplicatoSConto;
                                        if (ldoSfridoInt < (decimal)0.001)
                                        {
                                            ldoSfridoInt = (decimal)0;
                                        }

                                        if ((decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2) - ldoMaxValue > (decimal)0)
                                        {
                                            lingiIdxArRicSp = i;
                                            ldoMaxValue = (decimal)Math.Round(vArt_i.PrezzoNettoDiVendita, 2);
                                        }
                                        // The target and the row quantity are compared as
                                        // decimals. The quantity is rounded to two places first,
                                        // so 2.004 units counts as equal to a target of 2.
                                        double liUnitaRimanentiDaScontare = (double)0;
                                        decimal ldoTmpUniScon = (decimal)liArtCoinvolti;
                                        decimal ldoTmpUniSconTrunc = Math.Round(Convert.ToDecimal(vArt_i.Quantita), 2);
                                        // The whole row quantity is marked as discounted when it
                                        // equals the target units or is a single unit. Otherwise
                                        // only the units still missing toward the target are
                                        // marked.
                                        if (ldoTmpUniScon == ldoTmpUniSconTrunc || (int)vArt_i.Quantita == 1)
                                        {
                                            // In this branch the marked quantity is set outright,
                                            // even if an earlier offer had marked more on the same
                                            // row.
                                            liUnitaRimanentiDaScontare = vArt_i.Quantita;
                                            vArt_i.QuantitaScontata = vArt_i.Quantita;
                                        }
                                        else
                                        {
                                            // The units still missing toward the target, taken
                                            // before this row is counted, cap the marked quantity.
                                            // For example, a target of 5 with 3 already counted
                                            // and a row of 4 marks 2.
                                            if ((liArtCoinvolti - liUnitaSconto) >= (int)vArt_i.Quantita)
                                            {
                                                liUnitaRimanentiDaScontare = vArt_i.Quantita;
                                            }
                                            else
                                            {
                                                liUnitaRimanentiDaScontare = (liArtCoinvolti - liUnitaSconto);
                                            }
                                            // If the row overshoots the target, the marked
                                            // quantity falls back to the number of triggers. When
                                            // there are no triggers, it falls back to the row
                                            // quantity.
                                            if ((int)liUnitaRimanentiDaScontare < 0)
                                            {
                                                if (mrOffArSp.vsNumeroScatti > 0)
                                                {
                                                    liUnitaRimanentiDaScontare = (int)mrOffArSp.vsNumeroScatti;
                                                }
                                                else
                                                {
                                                    liUnitaRimanentiDaScontare = vArt_i.Quantita;
                                                }

                                            }
                                            if (((int)vArt_i.QuantitaScontata - (int)liUnitaRimanentiDaScontare) <= 0)
                                            {
                                                vArt_i.QuantitaScontata = (double)liUnitaRimanentiDaScontare;
                                            }
                                        }
                                        // The row's whole quantity counts even when fewer units
                                        // were marked, so the next row sees the target as reached
                                        // sooner.
                                        liUnitaSconto = liUnitaSconto + (int)vArt_i.Quantita;
                                        for (int c = 0; c < _ElencoArticoli.Count; c++)
                                        {
                                            if (vArt_i.CodicePlu.CompareTo(_ElencoArticoli[c].CodicePlu) == 0 && vArt_i.ProgressivoNelloScontrino == _ElencoArticoli[c].ProgressivoNelloScontrino)
                                            {
                                                _ElencoArticoli[c] = vArt_i;
                                            }
                                        }
                                    }
                                }
                                break;
                            #endregion
                        }
                        // The leftover is placed only on the top-priced row, and only if it does
                        // not exceed that row's price. Otherwise the row would go negative, and
                        // the leftover stays unapplied.
                        if (ldoSfridoInt > (decimal)0 && lingiIdxArRicSp >= 0 && (decimal)ldoSfridoInt <= (decimal)ElArtFiltro[lingiIdxArRicSp].PrezzoNettoDiVendita)
                        {
                            // For example, an offer of -1.00 over three rows of 3.00 gives shares
                            // of -0.33 each: 0.99 is applied and 0.01 is left. All rows end at
                            // 2.67, and the first keeps the index because later equal prices are
                            // not greater. That first row drops to 2.66.
                            ElArtFiltro[lingiIdxArRicSp].PrezzoNettoDiVendita = (double)((decimal)Math.Round((ElArtFiltro[lingiIdxArRicSp].PrezzoNettoDiVendita), 2) - ldoSfridoInt);
                            ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round((ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiAutomatici), 2) + ldoSfridoInt);
                            // Price-reduction and PLU-discount effects put the leftover only in
                            // the automatic total, not in the fidelity or old-style totals.
                            if (mrOffArSp.vsCodiceEffetto != (int)Tipo_Promo.RIDUZIONE_PREZZO && mrOffArSp.vsCodiceEffetto != (int)Tipo_Promo.SCONTO_PLU)
                            {
                                if ((mrOffArSp.vcFlagCause & 1) == 1)
                                {
                                    ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiFidelity = (double)((decimal)Math.Round((ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiFidelity), 2) + ldoSfridoInt);
                                    ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round((ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiFidelityOldStile), 2) + ldoSfridoInt);
                                }
                                else
                                {
                                    ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round((ElArtFiltro[lingiIdxArRicSp].ValoreTotaleScontiAutomaticiOldStile), 2) + ldoSfridoInt);
                                }
                            }

                            // Only the all-offer sum takes the leftover. ldoApplicatoSConto is
                            // left as it is and restarts at 0 with the next offer.
                            ldoTotaleSubProdottiPluCoinvolti = ldoTotaleSubProdottiPluCoinvolti + ldoSfridoInt;
                            if (!ElArtFiltro[lingiIdxArRicSp].ElencoLegacyPromoApplicate.ContainsKey(mrOffArSp.vsCodice.ToString()))
                            {
                                ElArtFiltro[lingiIdxArRicSp].ElencoLegacyPromoApplicate.Add(mrOffArSp.vsCodice.ToString(), (decimal)0);
                            }
                            ElArtFiltro[lingiIdxArRicSp].ElencoLegacyPromoApplicate[mrOffArSp.vsCodice.ToString()] += ldoSfridoInt;

                            // After the correction, the remainder is measured against the expected
                            // total of all subtotal offers, not just this one.
                            ldoSfridoInt = ldoAmmontareSConto - ldoTotaleSubProdottiPluCoinvolti;
                            // A negative gap, meaning more was applied than expected, is also
                            // treated as zero here.
                            if (ldoSfridoInt < (decimal)0.001)
                            {
                                ldoSfridoInt = (decimal)0;
                            }
                        }
                        // Involved rows are collected across all offers so the negative-price
                        // check covers each of them.
                        ElArtCoinvolti.AddRange(ElArtFiltro.ToArray());
                    }
                }
                // Rounded to cents so that decimal dust from the shares cannot by itself cause a
                // mismatch.
                ldoTotaleSubProdottiPluCoinvolti = Math.Round(ldoTotaleSubProdottiPluCoinvolti, 2);
                bool lbStopScontiDisapplicati = false;
               
                // The applied total must match the expected total to the cent. Any difference, in
                // either direction, triggers the fallbacks.
                if (ldoTotaleSubProdottiPluCoinvolti - ldoAmmontareSConto != (decimal)0)
                {
                    lbStopScontiDisapplicati = true;
                }
                else
                {
                    // The negative-price scan runs only when the totals match, because a total
                    // mismatch already calls for the fallbacks.
                    for (int intI = 0; intI < ElArtCoinvolti.Count; intI++)
                    {
                        if (ElArtCoinvolti[intI].PrezzoNettoDiVendita < (double)0)
                        {
                            // One negative row is enough, so the scan stops at the first one.
                            lbStopScontiDisapplicati = true;
                            break;
                        }
                    }
                }

                // The fallbacks are tried in order, each on a fresh backup. When one fails, its
                // last error message is removed, so only the final attempt's error is kept.
                if (lbStopScontiDisapplicati)
                {
                    decimal ldoTotArt = (decimal)TotaleArticoli();
                    // The list is replaced by a new list built from the first backup array. This
                    // goes through the ElencoArticoli property rather than the field used above.
                    ElencoArticoli = new List<Articolo>(BkpArray);
                    // A result of 0 ends the chain. Any other value moves on to the next fallback.
                    iEsito = SpalmaOfferteAmtEmergenza();
                    if (iEsito != 0)
                    {
                        if (_ElencoErrori.Count > 0)
                        {
                            // Removes whatever entry is last. The count check only avoids an
                            // exception when the list is empty.
                            _ElencoErrori.RemoveAt(_ElencoErrori.Count - 1);
                        }
                        // The second attempt starts from the second backup array, not from the
                        // state left by the first fallback.
                        ElencoArticoli = new List<Articolo>(BkpArray2);
                        ldoTotArt = (decimal)TotaleArticoli();
                        // Its result decides whether the third strategy is tried.
                        iEsito = SpalmaOfferteAmtEmergenza2();

                        if (iEsito != 0)
                        {
                            if (_ElencoErrori.Count > 0)
                            {
                                _ElencoErrori.RemoveAt(_ElencoErrori.Count - 1);
                            }
                            ElencoArticoli = new List<Articolo>(BkpArray3);
                            ldoTotArt = (decimal)TotaleArticoli();
                            // The third result is returned as it is, and any error this strategy
                            // recorded stays in _ElencoErrori.
                            iEsito = SpalmaOfferteAmtEmergenza3();
                        }
                    }
                }

            }
            catch (Exception EccSpalmaOffSub)
            {
                // Replaces any result a fallback may have set. The exception text, including its
                // stack trace, is appended as an error.
                iEsito = -1;
                _ElencoErrori.Add(EccSpalmaOffSub.ToString());
            }


            // 0 when no fallback was needed or when the last fallback that ran returned 0.
            return iEsito;
        }


        /// <summary>
        /// Builds a string up to the first NUL character. If reading the array throws, for example
        /// on a null array, the result is an empty string.
        /// </summary>
        private string ConvertiCharArrayToString(char[] vCharArray)
        {
            string risultato = string.Empty;
            try
            {
                // The index is an Int16. On arrays longer than Int16.MaxValue it either wraps
                // negative or overflows, and in both cases the exception reaches the catch and the
                // result is empty.
                for (Int16 index = 0; index < vCharArray.Length; ++index)
                {
                    // Text after the first NUL is dropped: {'A','B','\0','C'} gives "AB". This
                    // differs from the coupon PLU read in the subtotal spread, which keeps text
                    // after a NUL.
                    if (vCharArray[index] == 0)
                        break;

                    // Each char is appended to a new string, so the cost grows with the length of
                    // the array.
                    risultato += vCharArray[index];
                }
            }
            catch
            {
                risultato = string.Empty;
            }

            return risultato;
        }

        /// <summary>
        /// Item-level modifiers are spread first. Subtotal modifiers run only if that step returns
        /// 0, and the first non-zero result is returned.
        /// </summary>
        public int SpalmaModificatori()
        {
            int liOut = 0;
            liOut = SpalmaModificatoriSuArticolo();
            if (liOut == 0)
            {
                liOut = SpalmaModificatoriSubtotale();
            }
            // Returns 0 only when both steps returned 0. Otherwise it returns the value of the
            // step that failed.
            return liOut;
        }

        #endregion
    }
}
