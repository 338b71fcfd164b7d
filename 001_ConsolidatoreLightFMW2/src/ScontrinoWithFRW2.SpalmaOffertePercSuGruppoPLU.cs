/*
 * Spreads each qualifying receipt-level offer discount over the receipt lines of that offer's
 * group, lowering each line's net price and raising its discount counters and totals. It is one
 * method of a partial class and works on the shared lists _ElencoOfferte, _ElencoArticoli and
 * _ElencoErrori. Offers are filtered and summed first, then each one in turn selects its lines by
 * group type, takes their subtotal and gives each line a share rounded to cents, capped by what is
 * still left of the offer. Any small remainder goes to the highest-priced line. At the end the
 * amount spread is compared with the expected total, and on a mismatch the lines are restored from
 * a backup and one or two emergency routines are run instead.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using LibUtilitySct;

namespace ConsolidatoreLightFMW2
{
	public partial class ScontrinoWithFRW2
	{
		#region metodi di spalmo delle varie gestioni sui gruppi plu

        /// <summary>
        /// Returns 0 when the spread matches the expected total, -1 when an exception is caught
        /// (its text is appended to _ElencoErrori), or the result of the last emergency routine
        /// that ran after a mismatch.
        /// </summary>
        private int SpalmaOffertePercSuGruppoPLU()
        {
            // Stays 0 on the normal path; only the emergency fallback and the exception handler
            // change it.
            int retVal = 0;
            // Offers whose amount is spread here; filled by the first loop and walked by the main
            // loop in the same order as _ElencoOfferte.
            List<OFFERTA_SCT> elencoOfferteSpalmabili = new List<OFFERTA_SCT>();

            // totSconti is the expected grand total of all spreadable offers, and
            // sommaScontiSpalmati collects what was actually applied to lines across every offer;
            // the two are compared exactly, to the cent, once every offer is done.
            decimal totSconti = 0;
            decimal sommaScontiSpalmati = 0;

            // An offer qualifies when its effect code is IN_SCONTR, MEG_COMBO or SC_PERC_SUL_COMBO
            // and vcScattoRitardato is 0; each match is cast to OFFERTA_SCT so its group fields
            // can be read.
            for (int i = 0; i < _ElencoOfferte.Count; i++)
            {
                if (_ElencoOfferte[i].vsCodiceEffetto == (int)LibUtilitySct.Costanti.TipoOfferta.IN_SCONTR || _ElencoOfferte[i].vsCodiceEffetto == (int)LibUtilitySct.Costanti.TipoOfferta.MEG_COMBO || _ElencoOfferte[i].vsCodiceEffetto == (int)LibUtilitySct.Costanti.TipoOfferta.SC_PERC_SUL_COMBO)
                    if (_ElencoOfferte[i].vcScattoRitardato == 0)
                        elencoOfferteSpalmabili.Add((OFFERTA_SCT)_ElencoOfferte[i]);
            }

            // Same filter as the loop above, so totSconti covers exactly the offers the main loop
            // processes; if one filter is changed the other must follow, or the final comparison
            // will always fail.
            for (int i = 0; i < _ElencoOfferte.Count; i++)
            {
                if (_ElencoOfferte[i].vsCodiceEffetto == (int)LibUtilitySct.Costanti.TipoOfferta.IN_SCONTR || _ElencoOfferte[i].vsCodiceEffetto == (int)LibUtilitySct.Costanti.TipoOfferta.MEG_COMBO || _ElencoOfferte[i].vsCodiceEffetto == (int)LibUtilitySct.Costanti.TipoOfferta.SC_PERC_SUL_COMBO)
                    if (_ElencoOfferte[i].vcScattoRitardato == 0)
                        totSconti += (decimal)Math.Round(_ElencoOfferte[i].vdAmount, 2);
            }

            // Lines get prices plus Ris, so a discount is carried as a negative amount; flipping
            // the sign makes totSconti positive and comparable with sommaScontiSpalmati, which
            // adds -Ris. Example: amounts -1.50 and -0.75 give totSconti 2.25.
            totSconti = Math.Round(-1 * totSconti, 2);

            // Ris is the signed share of the current offer given to the current line; it is
            // recomputed for every line and capped before use.
            decimal Ris = 0;

            // aggiustoDec is what is still left to spread of the current offer, reset from the
            // offer amount at the start of each iteration and recomputed after every line.
            decimal aggiustoDec = 0;

            try
            {
                // Both snapshots are taken before any line is changed: bkp is what ElencoArticoli
                // is rebuilt from before the first emergency routine, bkpBis before the second.
                Articolo[] bkp = CreabkpArticoli();
                //creo un backup dei dati originali per poterli ripristinare in caso di situazioni di arrotondamenti anomali

                //creo un altro backup dei dati originali per ripetere il ciclo in caso di emergenza
                Articolo[] bkpBis = CreabkpArticoli();

                List<Articolo> elencoArticoliFittizi = new List<Articolo>();

                // Offers are handled one after another on the same lines, so a line in several
                // groups has its net price lowered by each offer in turn, and later offers share
                // their amount out on prices already reduced by earlier ones.
                for (int i = 0; i < elencoOfferteSpalmabili.Count; i++)
                {
                    OFFERTA_SCT offerta = elencoOfferteSpalmabili[i];

                    // aggiustoFinale is the positive total already given to lines for this offer;
                    // with totaleSconto it yields the remainder after each line.
                    decimal aggiustoFinale = 0;
                    // totaleSconto keeps the full signed amount of the offer as the numerator of
                    // every share; aggiustoDec starts as the same value and, from the first
                    // processed line on, holds the positive remainder.
                    decimal totaleSconto = (decimal)Math.Round(offerta.vdAmount, 2);
                    aggiustoDec = (decimal)Math.Round(offerta.vdAmount, 2);
                    // vsNumeroScatti is how many times the offer fired; 0 is forced to 1 and
                    // written back, so group sizes multiply by at least 1 and every counter below
                    // rises by at least 1.
                    int numPluGruppo = offerta.vsNumeroScatti;

                    if (numPluGruppo == 0) numPluGruppo = 1;
                    offerta.vsNumeroScatti = (short)numPluGruppo;

                    #region creo dei riferimenti agli articoli oggetto di applicazione dello sconto come parte del gruppo e dell'offerta
                    // Index in articoliInOfferta of the processed line with the highest net price
                    // after its share; ties keep the earlier line and, as ultimoPrezzo starts at
                    // 0, a line whose price ends at 0 or below is never picked. The final
                    // remainder goes here.
                    int ultimoArticolo = -1; //indica l'ultimo articolo a pagamento, agisco quindi così per evitare problematiche sull'aggimento y di sconto
                    decimal ultimoPrezzo = 0;
                    // Sum of the cent-rounded net prices of the selected lines; it is the divisor
                    // of every share, so each line gets roughly price / subtotal of the offer.
                    decimal totaleSubtotale = 0;
                    //elenco articoli a cui spalmare lo sconto e si calcola il subtotale
                    List<Articolo> articoliInOfferta = new List<Articolo>();
                    // qtaArtNelGruppoOriginale is the number of units the offer covers;
                    // cntArtNelGruppoeffettivo counts units already taken, and both passes stop
                    // taking lines once it reaches the group size.
                    int qtaArtNelGruppoOriginale = 0;
                    int cntArtNelGruppoeffettivo = 0;
                    #endregion

                    #region calcoliamo quali sono le plu che fanno parte dell'offerta e il subtotale
                    // Demand trackers for the current offer: one entry per plain PLU and one per
                    // basket union; the loops stop on an entry once its QtaResidua is no longer
                    // positive, and raise its QtaProcessata as they go.
                    List<UnionePaniere> UnioniDaConsiderare = new List<UnionePaniere>();
                    List<ArticoloInPaniere> PaniDaConsiderare = new List<ArticoloInPaniere>();

                    // The cumulation code of the offer picks how its lines and group size are
                    // found; the same switch appears again for the distribution pass and the two
                    // must stay paired.
                    switch ((char)offerta.fcCumulo)
                    {
                        //----------
                        //CIBO 3 - SPALMO SU PLU CHIAVE DEI PANINI
                        case (char)TipoGruppoUniforme.GRUPPOCHIAVE:
                            // Group size is the PLU threshold times the trigger count, or just the
                            // trigger count if the threshold is 0. Example: threshold 4 and 2
                            // triggers give 8 units.
                            qtaArtNelGruppoOriginale = (int)offerta.vdSogliaPluNum;

                            if (qtaArtNelGruppoOriginale == 0)
                                qtaArtNelGruppoOriginale = offerta.vsNumeroScatti;
                            else
                                qtaArtNelGruppoOriginale *= offerta.vsNumeroScatti;

                            //estraggo gli articoli coinvolti in questo gruppo chiave
                            for (int j = 0; j < _ElencoArticoli.Count; j++)
                            {
                                // Only lines with Validita 'V' that list this offer code among
                                // their quantity or amount links join the group.
                                if (_ElencoArticoli[j].Validita == 'V')
                                {
                                    if (_ElencoArticoli[j].LegameOfferteInQuantita.Contains(offerta.vsCodice) || _ElencoArticoli[j].LegameOfferteInAmmontare.Contains(offerta.vsCodice))
                                    {
                                        articoliInOfferta.Add(_ElencoArticoli[j]);
                                        // One tracker per PLU code; duplicates are filtered
                                        // through List.Contains, which relies on
                                        // ArticoloInPaniere's Equals.
                                        ArticoloInPaniere prodEle1 = new ArticoloInPaniere();
                                        prodEle1.EAN = _ElencoArticoli[j].CodicePlu;
                                        if (!PaniDaConsiderare.Contains(prodEle1))
                                        {
                                            PaniDaConsiderare.Add(prodEle1);
                                        }
                                    }
                                }
                            }
                            //calcoliamo la quantita necessaria per ogni gruppo chiave
                            for (int h = 0; h < PaniDaConsiderare.Count; h++)
                            {
                                // The threshold is split evenly over the distinct PLUs with
                                // integer division, then multiplied by the triggers. Example:
                                // threshold 6, 4 PLUs, 2 triggers gives 6 / 4 = 1, times 2 = 2
                                // units per PLU, and the remainder of 2 is dropped.
                                PaniDaConsiderare[h].QtaNecessaria = ((int)offerta.vdSogliaPluNum / (PaniDaConsiderare.Count)) * offerta.vsNumeroScatti;
                            }
                            //calcoliamo quale è l'imponibile per lo spalmo della scontistica
                            totaleSubtotale = 0;
                            // For each PLU, matching lines are added to the subtotal in list order
                            // until the tracker's QtaResidua is no longer positive; a line's whole
                            // rounded price is added even when only part of its quantity is
                            // needed.
                            for (int h = 0; h < PaniDaConsiderare.Count; h++)
                            {
                                foreach (Articolo itemA in articoliInOfferta)
                                {
                                    if (PaniDaConsiderare[h].QtaResidua <= 0) break;
                                    if (itemA.CodicePlu == PaniDaConsiderare[h].EAN)
                                    {
                                        PaniDaConsiderare[h].QtaProcessata += itemA.Quantita;
                                        totaleSubtotale += (decimal)Math.Round(itemA.PrezzoNettoDiVendita, 2);
                                    }
                                }
                            }

                            // QtaProcessata is cleared so the distribution pass below can consume
                            // the same demands again from zero.
                            for (int h = 0; h < PaniDaConsiderare.Count; h++)
                            {
                                PaniDaConsiderare[h].QtaProcessata = 0;
                            }
                            break;

                        //----------
                        //CIBO 4 - SPALMO SU UNIONI PANINERE
                        case (char)TipoGruppoUniforme.ELENCOPLU:
                            // For a PLU list, lines without a union code are tracked per PLU, and
                            // lines that share a union code are tracked together under that union.
                            for (int j = 0; j < _ElencoArticoli.Count; j++)
                            {
                                bool AggiungiArticolo = false;
                                if (_ElencoArticoli[j].Validita == 'V')
                                {
                                    if (_ElencoArticoli[j].LegameOfferteInQuantita.IndexOf(offerta.vsCodice) >= 0)
                                        AggiungiArticolo = true;
                                    else if (_ElencoArticoli[j].LegameOfferteInAmmontare.IndexOf(offerta.vsCodice) >= 0)
                                        AggiungiArticolo = true;

                                    if (AggiungiArticolo)
                                    {
                                        articoliInOfferta.Add(_ElencoArticoli[j]);
                                        //calcoliamo la quantità necessaria dagli elenchi
                                        if (_ElencoArticoli[j].CodiceUnionePaniere == string.Empty)
                                        {
                                            ArticoloInPaniere prodEle = new ArticoloInPaniere();
                                            prodEle.EAN = _ElencoArticoli[j].CodicePlu;
                                            prodEle.QtaNecessaria = _ElencoArticoli[j].QtaNelPaniere(offerta.vsCodice) * offerta.vsNumeroScatti;
                                            prodEle.QtaProcessata = 0;
                                            if (!PaniDaConsiderare.Contains(prodEle))
                                            {
                                                PaniDaConsiderare.Add(prodEle);
                                                // The group size grows only when a new tracker is
                                                // added, so repeated lines of the same PLU do not
                                                // count its demand twice.
                                                qtaArtNelGruppoOriginale += (int)prodEle.QtaNecessaria;
                                            }
                                        }
                                        else
                                        {
                                            // A fresh union is built for each line and compared
                                            // through List.Contains; if an equal one is already
                                            // listed, only its EAN codes are merged in and the
                                            // demand is not added again.
                                            UnionePaniere union = new UnionePaniere();
                                            union.CodiceUnione = _ElencoArticoli[j].CodiceUnionePaniere;
                                            union.ElencoEan.Add(_ElencoArticoli[j].CodicePlu);
                                            union.QtaNecessaria = _ElencoArticoli[j].QtaNelPaniere(offerta.vsCodice) * offerta.vsNumeroScatti;
                                            if (!UnioniDaConsiderare.Contains(union))
                                            {
                                                UnioniDaConsiderare.Add(union);
                                                qtaArtNelGruppoOriginale += (int)union.QtaNecessaria;
                                            }
                                            else
                                            {
                                                // Merge step: every union with the same code
                                                // receives the PLU codes of this line that it does
                                                // not yet hold.
                                                for (int ind = 0; ind < UnioniDaConsiderare.Count; ind++)
                                                {
                                                    if (UnioniDaConsiderare[ind].CodiceUnione == union.CodiceUnione)
                                                    {
                                                        for (int con = 0; con < union.ElencoEan.Count; con++)
                                                        {
                                                            if (!UnioniDaConsiderare[ind].ElencoEan.Contains(union.ElencoEan[con]))
                                                                UnioniDaConsiderare[ind].ElencoEan.Add(union.ElencoEan[con]);
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            // The selected lines are reordered before the subtotal and the
                            // distribution, so which lines fill each demand first follows this
                            // order.
                            OrdinamentoArticoliPerOffertePanniere(ref articoliInOfferta);
                            //calcoliamo quale è l'imponibile per lo spalmo della scontistica
                            totaleSubtotale = 0;
                            // Subtotal for plain PLU trackers, built the same way as in the
                            // key-group case: whole line prices are added until the demand is
                            // covered.
                            for (int h = 0; h < PaniDaConsiderare.Count; h++)
                            {
                                foreach (Articolo itemA in articoliInOfferta)
                                {
                                    if (PaniDaConsiderare[h].QtaResidua <= 0) break;
                                    if (itemA.CodicePlu == PaniDaConsiderare[h].EAN)
                                    {
                                        PaniDaConsiderare[h].QtaProcessata += itemA.Quantita;
                                        totaleSubtotale += (decimal)Math.Round(itemA.PrezzoNettoDiVendita, 2);
                                    }
                                }

                            }

                            // Union trackers match lines on CodiceUnionePaniere instead of the PLU
                            // code, so any PLU of the union can fill its demand.
                            for (int u = 0; u < UnioniDaConsiderare.Count; u++)
                            {
                                foreach (Articolo itemA in articoliInOfferta)
                                {
                                    if (UnioniDaConsiderare[u].QtaResidua <= 0) break;
                                    if (itemA.CodiceUnionePaniere == UnioniDaConsiderare[u].CodiceUnione)
                                    {
                                        UnioniDaConsiderare[u].QtaProcessata += itemA.Quantita;
                                        totaleSubtotale += (decimal)Math.Round(itemA.PrezzoNettoDiVendita, 2);
                                    }
                                }

                            }

                            // Both tracker kinds are cleared so the distribution pass starts from
                            // zero processed units.
                            for (int h = 0; h < PaniDaConsiderare.Count; h++)
                            {
                                PaniDaConsiderare[h].QtaProcessata = 0;
                            }
                            for (int u = 0; u < UnioniDaConsiderare.Count; u++)
                            {
                                UnioniDaConsiderare[u].QtaProcessata = 0;
                            }

                            break;
                        //----------
                        //CIBO 1 - SPALMO SU PARTENZA A ARTICOLO SINGOLO O SU BUFFET
                        case (char)TipoGruppoUniforme.SINGOLO:
                        // Single-item and buffet offers, and any other cumulation code, are
                        // handled here; the coupon-stamp check below only applies to offers that
                        // fall into this branch.
                        case (char)TipoGruppoUniforme.BUFFET:
                        default:
                            // Group size is worked out as in the key-group case: threshold times
                            // triggers, or triggers alone when the threshold is 0.
                            qtaArtNelGruppoOriginale = (int)offerta.vdSogliaPluNum;

                            if (qtaArtNelGruppoOriginale == 0)
                                qtaArtNelGruppoOriginale = offerta.vsNumeroScatti;
                            else
                                qtaArtNelGruppoOriginale *= offerta.vsNumeroScatti;

                            //estraggo gli articoli coinvolti in questo gruppo di applicazione
                            for (int j = 0; j < _ElencoArticoli.Count; j++)
                            {
                                // True means the line may join the group; it turns false only for
                                // a coupon-stamp offer when the line's PLU differs from
                                // acCodPluBollCoup, read from its char array with NUL characters
                                // turned into spaces and trimmed, so such offers only take that
                                // one PLU.
                                bool skipArticolo = true;

                                // case bollino coupon: considero solo il plu padre codplubollcoup
                                if (offerta.fcCumulo == (char)TipoGruppoUniforme.COUPONBOLLINO)
                                    if (_ElencoArticoli[j].CodicePlu != new string(offerta.acCodPluBollCoup).Replace('\0', ' ').Trim())
                                        skipArticolo = false;

                                if (skipArticolo && _ElencoArticoli[j].Validita == 'V')
                                {
                                    if (_ElencoArticoli[j].LegameOfferteInQuantita.Contains(offerta.vsCodice) || _ElencoArticoli[j].LegameOfferteInAmmontare.Contains(offerta.vsCodice))
                                    {
                                        // Here the subtotal is built while lines are selected,
                                        // each selected line adding its whole rounded price and
                                        // whole quantity.
                                        totaleSubtotale += (decimal)Math.Round(_ElencoArticoli[j].PrezzoNettoDiVendita, 2);
                                        articoliInOfferta.Add(_ElencoArticoli[j]);
                                        cntArtNelGruppoeffettivo += (int)_ElencoArticoli[j].Quantita;

                                    }
                                }

                                // Selection stops once the units reach the group size, so the last
                                // line may overshoot. Example: group of 3 and lines of 2 and 2
                                // units: both are taken (4 units) and the scan stops.
                                if (cntArtNelGruppoeffettivo >= qtaArtNelGruppoOriginale)
                                    break;
                            }

                            break;
                    }
                    #endregion

                    #region ok calcoliamo quale è l'imponibile per lo spalmo della scontistica e processiamo

                    // With a zero subtotal nothing is spread for this offer, which also avoids
                    // dividing by zero; its amount is still in totSconti, so the final check then
                    // finds a mismatch.
                    if (totaleSubtotale != 0)
                    {
                        switch ((char)offerta.fcCumulo)
                        {
                            //----------
                            //CIBO 3 - SPALMO SU PLU CHIAVE DEI PANINI
                            case (char)TipoGruppoUniforme.GRUPPOCHIAVE:
                                // The count restarts because the selection above used its own
                                // counting (or none); here it rises by each matched line's whole
                                // quantity.
                                cntArtNelGruppoeffettivo = 0;
                                //scorro gli articoli in offerta e calcolo lo spalmo
                                for (int j = 0; j < articoliInOfferta.Count; j++)
                                {
                                    // Lines past the group size are skipped but still visited, so
                                    // the loop always runs to the end of articoliInOfferta.
                                    if (cntArtNelGruppoeffettivo < qtaArtNelGruppoOriginale)
                                    {
                                        Articolo itemArt = articoliInOfferta[j];

                                        // A line gets a share only when a PLU tracker with its
                                        // code still has demand left; lines without one are still
                                        // copied back below unchanged.
                                        for (int z = 0; z < PaniDaConsiderare.Count; z++)
                                        {
                                            if (PaniDaConsiderare[z].EAN == itemArt.CodicePlu && PaniDaConsiderare[z].QtaResidua > 0)
                                            {
                                                //backup iniziale dei dati delle quantità
                                                if ((int)itemArt.Quantita == 1)
                                                {
                                                    itemArt.QuantitaScontata = itemArt.Quantita;
                                                }
                                                else
                                                {
                                                    double qtaOttimale = 0;

                                                    if (PaniDaConsiderare[z].QtaResidua >= (int)itemArt.Quantita)
                                                        qtaOttimale = itemArt.Quantita;
                                                    else
                                                        qtaOttimale = PaniDaConsiderare[z].QtaResidua;

                                                    if ((int)itemArt.QuantitaScontata - (int)qtaOttimale <= 0)
                                                        itemArt.QuantitaScontata = qtaOttimale;
                                                }

                                                // The whole line quantity is counted as processed,
                                                // even when less was needed.
                                                PaniDaConsiderare[z].QtaProcessata = PaniDaConsiderare[z].QtaProcessata + itemArt.Quantita;

                                                //calcoliamo arrotondamento
                                                Ris = Math.Round((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) * totaleSconto / totaleSubtotale, 2);

                                                //se l'arrotondamento sul decimale è maggiore di quanto da fare va bene lo spalmo altrimenti va forzato al aggiustoDec quindi al massimo spalmBile
                                                if (Math.Abs(Ris) > Math.Abs(aggiustoDec))
                                                    Ris = -1 * Math.Abs(aggiustoDec);

                                                // Ris is the share rounded to cents with ToEven
                                                // midpoints, then capped by the remainder. Example:
                                                // offer -0.07 over two lines of 0.05 (subtotal
                                                // 0.10): first share is -0.035 rounded to -0.04,
                                                // leaving 0.03; the second share of -0.04 exceeds it
                                                // and is cut to -0.03, so 0.07 is spread exactly.
                                                itemArt.PrezzoNettoDiVendita = (double)((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) + Ris);
                                                // The discount totals rise by the same positive
                                                // amount the price drops by; each value is rounded
                                                // to cents before the update so float drift does not
                                                // build up.
                                                itemArt.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomatici, 2) - Ris);
                                                // Counters rise by the trigger count of the offer,
                                                // not by the line quantity.
                                                itemArt.NumeroScontiAutomatici += offerta.vsNumeroScatti;

                                                // Bit 0 of vcFlagCause sends the amount to the
                                                // fidelity totals (new and old style) as well;
                                                // without it only the old-style automatic totals
                                                // receive it.
                                                if ((offerta.vcFlagCause & 1) == 1)
                                                {
                                                    itemArt.NumeroScontiFidelity += offerta.vsNumeroScatti;
                                                    itemArt.NumeroScontiFidelityOldStile += offerta.vsNumeroScatti; //visto che è fidelity dovrà andare su VSN_ Value_Discounts...  GESTIONE_SCONTRINO_ITEM - creo entrambi gli ingressi
                                                    itemArt.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelity, 2) - Ris);
                                                    itemArt.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelityOldStile, 2) - Ris);
                                                }
                                                else
                                                {
                                                    itemArt.NumeroScontiAutomaticiOldStile += offerta.vsNumeroScatti;
                                                    itemArt.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomaticiOldStile, 2) - Ris);
                                                }

                                                // sommaScontiSpalmati collects across all offers for
                                                // the final check; aggiustoFinale only for this
                                                // offer, to work out its remainder.
                                                sommaScontiSpalmati += -1 * Ris;
                                                aggiustoFinale += -1 * Ris;
                                                // Per line, the amount each offer gave is collected
                                                // under the offer code as text; the entry is created
                                                // at 0 the first time.
                                                if (!itemArt.ElencoLegacyPromoApplicate.ContainsKey(offerta.vsCodice.ToString()))
                                                    itemArt.ElencoLegacyPromoApplicate.Add(offerta.vsCodice.ToString(), 0);
                                                itemArt.ElencoLegacyPromoApplicate[offerta.vsCodice.ToString()] += -1 * Ris;

                                                aggiustoDec = -1 * totaleSconto - aggiustoFinale;
                                                if (aggiustoDec < 0.001M)
                                                    aggiustoDec = 0;
                                                // The whole line quantity counts toward the group,
                                                // so one large line can fill the group by itself.
                                                cntArtNelGruppoeffettivo += (int)itemArt.Quantita;

                                                // Keeps the processed line with the highest
                                                // post-share price as the receiver of the final
                                                // remainder.
                                                if ((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) - Math.Round(ultimoPrezzo, 2) > 0)
                                                {
                                                    ultimoArticolo = j;
                                                    ultimoPrezzo = (decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2);
                                                }
                                            }
                                        }

                                        #region riporto il lavoro fatto fuori dal ciclo sulla struttura ArticoloInad es: PaniDaConsiderare
                                        // The changed line is written back to every entry of
                                        // _ElencoArticoli with the same PLU code and
                                        // ProgressivoNelloScontrino, so the receipt list carries
                                        // this offer's effect into later offers and the final
                                        // checks.
                                        for (int d = 0; d < _ElencoArticoli.Count; d++)
                                        {
                                            if (itemArt.CodicePlu.CompareTo(_ElencoArticoli[d].CodicePlu) == 0 && itemArt.ProgressivoNelloScontrino == _ElencoArticoli[d].ProgressivoNelloScontrino)
                                            {
                                                _ElencoArticoli[d] = itemArt;
                                            }
                                        }
                                        #endregion

                                    }

                                }
                                break;
                            //----------
                            //CIBO 4 - SPALMO SU UNIONI PANINERE
                            case (char)TipoGruppoUniforme.ELENCOPLU:
                                // Same share-out as the key-group case, split by whether the line
                                // belongs to a basket union.
                                cntArtNelGruppoeffettivo = 0;
                                //scorro gli articoli in offerta e calcolo lo spalmo
                                for (int j = 0; j < articoliInOfferta.Count; j++)
                                {
                                    if (cntArtNelGruppoeffettivo < qtaArtNelGruppoOriginale)
                                    {
                                        Articolo itemArt = articoliInOfferta[j];

                                        // Lines with a union code draw on their union's demand;
                                        // the others draw on their PLU tracker.
                                        if (itemArt.CodiceUnionePaniere != string.Empty)
                                        {
                                            for (int z = 0; z < UnioniDaConsiderare.Count; z++)
                                            {
                                                // Match on the union code with demand left;
                                                // QuantitaScontata follows the same rule as in the
                                                // key-group case.
                                                if (UnioniDaConsiderare[z].CodiceUnione == itemArt.CodiceUnionePaniere && UnioniDaConsiderare[z].QtaResidua > 0)
                                                {
                                                    //backup iniziale dei dati delle quantità
                                                    if ((int)itemArt.Quantita == 1)
                                                    {
                                                        itemArt.QuantitaScontata = itemArt.Quantita;
                                                    }
                                                    else
                                                    {
                                                        double qtaOttimale = 0;

                                                        if (UnioniDaConsiderare[z].QtaResidua >= (int)itemArt.Quantita)
                                                            qtaOttimale = itemArt.Quantita;
                                                        else
                                                            qtaOttimale = UnioniDaConsiderare[z].QtaResidua;

                                                        if ((int)itemArt.QuantitaScontata - (int)qtaOttimale <= 0)
                                                            itemArt.QuantitaScontata = qtaOttimale;
                                                    }

                                                    // As for PLUs, the whole line quantity is counted
                                                    // against the union's demand.
                                                    UnioniDaConsiderare[z].QtaProcessata = UnioniDaConsiderare[z].QtaProcessata + itemArt.Quantita;

                                                    //calcoliamo arrotondamento
                                                    Ris = Math.Round((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) * totaleSconto / totaleSubtotale, 2);
                                                    //se l'arrotondamento sul decimale è maggiore di quanto da fare va bene lo spalmo altrimenti va forzato al aggiustoDec quindi al massimo spalmBile
                                                    if (Math.Abs(Ris) > Math.Abs(aggiustoDec))
                                                        Ris = -1 * Math.Abs(aggiustoDec);

                                                    //controllo per evitare che gli sconti siano negativi
                                                    if ((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) + Ris < 0)
                                                        Ris = Math.Round(-1 * (decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2), 2);

                                                    // Only this union branch also clamps the share to
                                                    // the line's price after the cap, so a price of 0.30
                                                    // with a share of -0.45 gets a share of -0.30 and
                                                    // ends at 0.
                                                    itemArt.PrezzoNettoDiVendita = (double)((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) + Ris);
                                                    itemArt.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomatici, 2) - Ris);
                                                    // Counters and totals are then updated exactly as in
                                                    // the key-group case.
                                                    itemArt.NumeroScontiAutomatici += offerta.vsNumeroScatti;

                                                    if ((offerta.vcFlagCause & 1) == 1)
                                                    {
                                                        itemArt.NumeroScontiFidelity += offerta.vsNumeroScatti;
                                                        itemArt.NumeroScontiFidelityOldStile += offerta.vsNumeroScatti; //visto che è fidelity dovrà andare su VSN_ Value_Discounts...  GESTIONE_SCONTRINO_ITEM - creo entrambi gli ingressi
                                                        itemArt.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelity, 2) - Ris);
                                                        itemArt.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelityOldStile, 2) - Ris);
                                                    }
                                                    else
                                                    {
                                                        itemArt.NumeroScontiAutomaticiOldStile += offerta.vsNumeroScatti;
                                                        itemArt.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomaticiOldStile, 2) - Ris);
                                                    }

                                                    sommaScontiSpalmati += -1 * Ris;
                                                    aggiustoFinale += -1 * Ris;
                                                    if (!itemArt.ElencoLegacyPromoApplicate.ContainsKey(offerta.vsCodice.ToString()))
                                                        itemArt.ElencoLegacyPromoApplicate.Add(offerta.vsCodice.ToString(), 0);
                                                    itemArt.ElencoLegacyPromoApplicate[offerta.vsCodice.ToString()] += -1 * Ris;

                                                    // Remainder is recomputed and clamped below 0.001 to
                                                    // 0, as in the other branches.
                                                    aggiustoDec = -1 * totaleSconto - aggiustoFinale;
                                                    if (aggiustoDec < 0.001M)
                                                        aggiustoDec = 0;
                                                    // Union lines add their whole quantity to the group
                                                    // count, unlike plain PLU lines below.
                                                    cntArtNelGruppoeffettivo += (int)itemArt.Quantita;

                                                    if ((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) - Math.Round(ultimoPrezzo, 2) > 0)
                                                    {
                                                        ultimoArticolo = j;
                                                        ultimoPrezzo = (decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            for (int z = 0; z < PaniDaConsiderare.Count; z++)
                                            {
                                                if (PaniDaConsiderare[z].EAN == itemArt.CodicePlu && PaniDaConsiderare[z].QtaResidua > 0)
                                                {
                                                    // qtaAppoggio is the number of units this line
                                                    // really covers: its quantity for a one-unit line,
                                                    // otherwise the smaller of quantity and remaining
                                                    // demand; it is added to the group count instead of
                                                    // the whole quantity.
                                                    decimal qtaAppoggio = 0;

                                                    //backup iniziale dei dati delle quantità
                                                    if ((int)itemArt.Quantita == 1)
                                                    {
                                                        itemArt.QuantitaScontata = itemArt.Quantita;
                                                        qtaAppoggio = (decimal)itemArt.Quantita;
                                                    }
                                                    else
                                                    {
                                                        double qtaOttimale = 0;

                                                        if (PaniDaConsiderare[z].QtaResidua >= (int)itemArt.Quantita)
                                                        {
                                                            qtaOttimale = itemArt.Quantita;
                                                            qtaAppoggio = (decimal)itemArt.Quantita;
                                                        }
                                                        else
                                                        {
                                                            qtaOttimale = PaniDaConsiderare[z].QtaResidua;
                                                            qtaAppoggio = (decimal)PaniDaConsiderare[z].QtaResidua;
                                                        }

                                                        if ((int)itemArt.QuantitaScontata - (int)qtaOttimale <= 0)
                                                            itemArt.QuantitaScontata = qtaOttimale;
                                                    }
                                                    // The tracker still gains the whole quantity, so its
                                                    // demand closes even when only part of the line was
                                                    // counted toward the group.
                                                    PaniDaConsiderare[z].QtaProcessata = PaniDaConsiderare[z].QtaProcessata + itemArt.Quantita;

                                                    //calcoliamo arrotondamento
                                                    Ris = Math.Round((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) * totaleSconto / totaleSubtotale, 2);
                                                    //se l'arrotondamento sul decimale è maggiore di quanto da fare va bene lo spalmo altrimenti va forzato al aggiustoDec quindi al massimo spalmBile
                                                    if (Math.Abs(Ris) > Math.Abs(aggiustoDec))
                                                        Ris = -1 * Math.Abs(aggiustoDec);

                                                    itemArt.PrezzoNettoDiVendita = (double)((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) + Ris);
                                                    itemArt.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomatici, 2) - Ris);
                                                    itemArt.NumeroScontiAutomatici += offerta.vsNumeroScatti;

                                                    if ((offerta.vcFlagCause & 1) == 1)
                                                    {
                                                        itemArt.NumeroScontiFidelity += offerta.vsNumeroScatti;
                                                        itemArt.NumeroScontiFidelityOldStile += offerta.vsNumeroScatti; //visto che è fidelity dovrà andare su VSN_ Value_Discounts...  GESTIONE_SCONTRINO_ITEM - creo entrambi gli ingressi
                                                        itemArt.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelity, 2) - Ris);
                                                        itemArt.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelityOldStile, 2) - Ris);
                                                    }
                                                    else
                                                    {
                                                        itemArt.NumeroScontiAutomaticiOldStile += offerta.vsNumeroScatti;
                                                        itemArt.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomaticiOldStile, 2) - Ris);
                                                    }

                                                    sommaScontiSpalmati += -1 * Ris;
                                                    aggiustoFinale += -1 * Ris;
                                                    if (!itemArt.ElencoLegacyPromoApplicate.ContainsKey(offerta.vsCodice.ToString()))
                                                        itemArt.ElencoLegacyPromoApplicate.Add(offerta.vsCodice.ToString(), 0);
                                                    itemArt.ElencoLegacyPromoApplicate[offerta.vsCodice.ToString()] += -1 * Ris;

                                                    // Remainder is recomputed after every line; once it
                                                    // reaches 0 every later share is capped to 0.
                                                    aggiustoDec = -1 * totaleSconto - aggiustoFinale;
                                                    if (aggiustoDec < 0.001M)
                                                        aggiustoDec = 0;
                                                    // Example: line of 4 units with 3 units of demand
                                                    // left adds 3 to the group count, not 4.
                                                    cntArtNelGruppoeffettivo += (int)qtaAppoggio;

                                                    // Same highest-price tracking as the other branches,
                                                    // used for the final remainder.
                                                    if ((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) - Math.Round(ultimoPrezzo, 2) > 0)
                                                    {
                                                        ultimoArticolo = j;
                                                        ultimoPrezzo = (decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2);
                                                    }
                                                }
                                            }
                                        }
                                        #region riporto il lavoro fatto fuori dal ciclo sulla struttura ArticoloInad es: PaniDaConsiderare
                                        // Copies the changed line back into the receipt list by
                                        // PLU code and progressive number.
                                        for (int d = 0; d < _ElencoArticoli.Count; d++)
                                        {
                                            if (itemArt.CodicePlu.CompareTo(_ElencoArticoli[d].CodicePlu) == 0 && itemArt.ProgressivoNelloScontrino == _ElencoArticoli[d].ProgressivoNelloScontrino)
                                            {
                                                _ElencoArticoli[d] = itemArt;
                                            }
                                        }
                                        #endregion
                                    }
                                }
                                break;
                            //----------
                            //CIBO 1 - SPALMO SU PARTENZA A ARTICOLO SINGOLO O SU BUFFET
                            default:
                                // No trackers here: every selected line takes a share until the
                                // group count reaches the group size.
                                cntArtNelGruppoeffettivo = 0;
                                //scorro gli articoli in offerta e calcolo lo spalmo
                                for (int j = 0; j < articoliInOfferta.Count; j++)
                                {
                                    if (cntArtNelGruppoeffettivo < qtaArtNelGruppoOriginale)
                                    {
                                        Articolo itemArt = articoliInOfferta[j];

                                        //calcoliamo arrotondamento
                                        Ris = Math.Round((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) * totaleSconto / totaleSubtotale, 2);
                                        //se l'arrotondamento sul decimale è maggiore di quanto da fare va bene lo spalmo altrimenti va forzato al aggiustoDec quindi al massimo spalmBile
                                        if (Math.Abs(Ris) > Math.Abs(aggiustoDec))
                                            Ris = -1 * Math.Abs(aggiustoDec);

                                        // Price and totals are updated straight from the capped
                                        // share; no clamp to the line's price is applied in this
                                        // branch.
                                        itemArt.PrezzoNettoDiVendita = (double)((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) + Ris);
                                        itemArt.ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomatici, 2) - Ris);
                                        itemArt.NumeroScontiAutomatici += offerta.vsNumeroScatti;

                                        if ((offerta.vcFlagCause & 1) == 1)
                                        {
                                            itemArt.NumeroScontiFidelity += offerta.vsNumeroScatti;
                                            itemArt.NumeroScontiFidelityOldStile += offerta.vsNumeroScatti; //visto che è fidelity dovrà andare su VSN_ Value_Discounts...  GESTIONE_SCONTRINO_ITEM - creo entrambi gli ingressi
                                            itemArt.ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelity, 2) - Ris);
                                            itemArt.ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiFidelityOldStile, 2) - Ris);
                                        }
                                        else
                                        {
                                            itemArt.NumeroScontiAutomaticiOldStile += offerta.vsNumeroScatti;
                                            itemArt.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(itemArt.ValoreTotaleScontiAutomaticiOldStile, 2) - Ris);
                                        }

                                        sommaScontiSpalmati += -1 * Ris;
                                        aggiustoFinale += -1 * Ris;
                                        if (!itemArt.ElencoLegacyPromoApplicate.ContainsKey(offerta.vsCodice.ToString()))
                                            itemArt.ElencoLegacyPromoApplicate.Add(offerta.vsCodice.ToString(), 0);
                                        itemArt.ElencoLegacyPromoApplicate[offerta.vsCodice.ToString()] += -1 * Ris;

                                        // Remainder is recomputed here too; the covered quantity
                                        // is only worked out after the share has been applied.
                                        aggiustoDec = -1 * totaleSconto - aggiustoFinale;
                                        if (aggiustoDec < 0.001M)
                                            aggiustoDec = 0;

                                        #region backup iniziale dei dati delle quantità
                                        // Covered quantity: the whole line when the group size
                                        // equals the line quantity or the line has one unit;
                                        // otherwise the smaller of quantity and units still
                                        // missing. Example: group 3, 2 counted, line of 4 units
                                        // gives 1.
                                        double qtaOttimale = 0;

                                        decimal divQtaGruppoOrginale = qtaArtNelGruppoOriginale;
                                        decimal occQtaGruppoOriginale = Math.Round(Convert.ToDecimal(itemArt.Quantita), 2);
                                        if (divQtaGruppoOrginale == occQtaGruppoOriginale || (int)itemArt.Quantita == 1)
                                        {
                                            qtaOttimale = itemArt.Quantita;
                                            itemArt.QuantitaScontata = itemArt.Quantita;
                                        }
                                        else
                                        {
                                            if (qtaArtNelGruppoOriginale - cntArtNelGruppoeffettivo >= (int)itemArt.Quantita)
                                                qtaOttimale = itemArt.Quantita;
                                            else
                                                qtaOttimale = qtaArtNelGruppoOriginale - cntArtNelGruppoeffettivo;

                                            // In this multi-unit branch QuantitaScontata is only
                                            // raised, never lowered, by the int-truncated
                                            // comparison.
                                            if ((int)itemArt.QuantitaScontata - (int)qtaOttimale <= 0)
                                                itemArt.QuantitaScontata = qtaOttimale;
                                        }
                                        #endregion

                                        // Only the covered units count here, so with group 3 a
                                        // first line of 2 units leaves room for one more unit.
                                        cntArtNelGruppoeffettivo += (int)qtaOttimale;

                                        // Highest-price tracking for the final remainder, as in
                                        // the other cases.
                                        if ((decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2) - Math.Round(ultimoPrezzo, 2) > 0)
                                        {
                                            ultimoArticolo = j;
                                            ultimoPrezzo = (decimal)Math.Round(itemArt.PrezzoNettoDiVendita, 2);
                                        }

                                        #region riporto il lavoro fatto fuori dal ciclo sulla struttura ArticoloInad es: PaniDaConsiderare
                                        // Changed line is written back to the receipt list by PLU
                                        // code and progressive number.
                                        for (int d = 0; d < _ElencoArticoli.Count; d++)
                                        {
                                            if (itemArt.CodicePlu.CompareTo(_ElencoArticoli[d].CodicePlu) == 0 && itemArt.ProgressivoNelloScontrino == _ElencoArticoli[d].ProgressivoNelloScontrino)
                                            {
                                                _ElencoArticoli[d] = itemArt;
                                            }
                                        }
                                        #endregion
                                    }
                                }
                                break;
                        }

                        //--------------------------------------------------
                        decimal limiteMinSpallatura = Convert.ToDecimal(0.1);
                        // Largest remainder that may be pushed onto a single line: 0.10 per
                        // started block of 100 units of group size. Example: 40 units give 0.10,
                        // 250 units give 0.30.
                        decimal DoublepNumPlu = Convert.ToDecimal(qtaArtNelGruppoOriginale);
                        decimal divisoreArrotondamento = Math.Truncate(DoublepNumPlu / 100) + 1;
                        limiteMinSpallatura *= divisoreArrotondamento;

                        // The remainder goes to the highest-priced line only when it is positive,
                        // within that limit, such a line exists and its price can absorb it.
                        // Example: -1.00 over three lines of 1.00 gives -0.33 each, leaving 0.01
                        // for the last tracked line.
                        if (aggiustoDec > 0 && aggiustoDec <= limiteMinSpallatura &&
                            ultimoArticolo != -1 && aggiustoDec <= ((decimal)articoliInOfferta[ultimoArticolo].PrezzoNettoDiVendita))
                        {
                            // Price drops and automatic total rises by the remainder, while the
                            // discount counters stay the same.
                            articoliInOfferta[ultimoArticolo].PrezzoNettoDiVendita = (double)((decimal)Math.Round(articoliInOfferta[ultimoArticolo].PrezzoNettoDiVendita, 2) - aggiustoDec);
                            articoliInOfferta[ultimoArticolo].ValoreTotaleScontiAutomatici = (double)((decimal)Math.Round(articoliInOfferta[ultimoArticolo].ValoreTotaleScontiAutomatici, 2) + aggiustoDec);

                            // Fidelity or old-style totals also take the remainder, except for
                            // VAL_X_IMP and VAL_X_QTA effect codes; the automatic total above is
                            // updated in every case.
                            if (offerta.vsCodiceEffetto != (int)LibUtilitySct.Costanti.TipoOfferta.VAL_X_IMP && offerta.vsCodiceEffetto != (int)LibUtilitySct.Costanti.TipoOfferta.VAL_X_QTA)
                            {
                                if ((offerta.vcFlagCause & 1) == 1)
                                {
                                    articoliInOfferta[ultimoArticolo].ValoreTotaleScontiFidelity = (double)((decimal)Math.Round(articoliInOfferta[ultimoArticolo].ValoreTotaleScontiFidelity, 2) + aggiustoDec);
                                    articoliInOfferta[ultimoArticolo].ValoreTotaleScontiFidelityOldStile = (double)((decimal)Math.Round(articoliInOfferta[ultimoArticolo].ValoreTotaleScontiFidelityOldStile, 2) + aggiustoDec);
                                }
                                else
                                {
                                    articoliInOfferta[ultimoArticolo].ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)Math.Round(articoliInOfferta[ultimoArticolo].ValoreTotaleScontiAutomaticiOldStile, 2) + aggiustoDec);
                                }
                            }

                            // The remainder joins the grand total so the final comparison includes
                            // it.
                            sommaScontiSpalmati += aggiustoDec;
                            // The per-offer entry of that line also gains the remainder, so it
                            // equals the full share the line received.
                            if (!articoliInOfferta[ultimoArticolo].ElencoLegacyPromoApplicate.ContainsKey(offerta.vsCodice.ToString()))
                                articoliInOfferta[ultimoArticolo].ElencoLegacyPromoApplicate.Add(offerta.vsCodice.ToString(), 0);
                            articoliInOfferta[ultimoArticolo].ElencoLegacyPromoApplicate[offerta.vsCodice.ToString()] += aggiustoDec;

                            aggiustoDec = totSconti - sommaScontiSpalmati;
                            if (aggiustoDec < 0.001M)
                                aggiustoDec = 0;
                        }
                    }

                    #endregion
                }
                //controlliamo che non ci siano errori di arrotondamento nei calcoli da parte sella SP che predispone gli elenchi degli articoli incassabili
                sommaScontiSpalmati = Math.Round(sommaScontiSpalmati, 2);

                // Set by the total check below; when set, the work done above is dropped and the
                // emergency routines take over.
                bool erroreRilevato = false;
                string strAppo = string.Empty;

                // Exact comparison after rounding both to cents, so even 0.01 left unspread (for
                // example when a remainder was above the limit) sends every offer to the fallback.
                if (sommaScontiSpalmati - totSconti != 0)
                {
                    erroreRilevato = true;
                    strAppo = "SpalmaOffertePercSuGruppoPLU - Non tutti gli sconti sono stati spalmati\r\n Totale Sconti:" + totSconti.ToString("#0.00") + "\r\nTotale sconti subtotale spalmati: " + sommaScontiSpalmati.ToString("#0.00");
                }
                else
                {
                    for (int i = 0; i < elencoArticoliFittizi.Count; i++)
                    {
                        if (elencoArticoliFittizi[i].PrezzoNettoDiVendita < 0)
                        {
                            erroreRilevato = true;
                            strAppo = "SpalmaOffertePercSuGruppoPLU - Articolo con presso finale negativo\r\n Codice:" + elencoArticoliFittizi[i].CodicePlu + "\r\nValore netto: " + elencoArticoliFittizi[i].PrezzoNettoDiVendita.ToString();
                            break;
                        }
                    }
                }


                // On error, ElencoArticoli is rebuilt from bkp and the first emergency routine
                // runs; if it returns non-zero, the most recent error entry is removed when there
                // is one, the list is rebuilt from bkpBis and the second routine runs, and its
                // result is returned.
                if (erroreRilevato)
                {
                    decimal ttrDueControllo = (decimal)TotaleArticoli();
                    ElencoArticoli = new List<Articolo>(bkp);
                    retVal = SpalmaOffertPercEmergenza();
                    if (retVal != 0)
                    {
                        if (_ElencoErrori.Count > 0)
                            _ElencoErrori.RemoveAt(_ElencoErrori.Count - 1);
                        ElencoArticoli = new List<Articolo>(bkpBis);
                        decimal ttrTreControllo = (decimal)TotaleArticoli();
                        retVal = SpalmaOffertPercEmergenza2();
                    }
                }

            }
            catch (Exception Ex)
            {
                // On an exception the lines are not restored from the backups: they keep whatever
                // changes were made before the throw, and the caller sees -1 with the exception
                // text in _ElencoErrori.
                retVal = -1;
                _ElencoErrori.Add(Ex.ToString());
            }

            // 0 when everything was spread, otherwise -1 or the result of the emergency routine
            // that ran last.
            return retVal;
        }
		#endregion
	
	
    }
}
