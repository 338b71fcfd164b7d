/*
 * Checks amount-type offers against the value of the goods linked to them, and spreads each
 * accumulated promotion's value over the receipt's articles. SpalmaEvoPromo walks
 * ElencoEvoPromoAccorpate in order and routes each promotion, by Tipo, to a spreading routine; the
 * first non-zero result stops the walk. The spreading routines share ArticoloDaEscludere and
 * CalcolaValoreScontabile, change article prices and discount counters in place on
 * _ElencoArticoli, and write problems to _ElencoErrori. When a spread does not add up,
 * ElencoArticoli is set to the array CreabkpArticoli returned at entry and a second attempt or
 * another routine runs. AppioppaCentesimo separately moves a small receipt-versus-articles gap
 * onto the dearest article and logs a warning.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;


namespace ConsolidatoreLightFMW2
{
    public partial class ScontrinoWithFRW2
    {
        /// <summary>
        /// Sets vsCodiceEffetto to 1 on amount offers whose linked goods are worth less than a
        /// threshold. It gathers offers with effect code 11, 21 or 31 and vcScattoRitardato 0, and
        /// sums their cent-rounded vdAmount. It flips the sign, so amounts stored negative give a
        /// positive threshold. Nothing happens unless that threshold is above zero. Example:
        /// gathered amounts -5.00 and -3.00 give 8.00, and an offer whose goods total 6.50 gets
        /// code 1. Any exception is appended to _ElencoErrori.
        /// </summary>
        private void VerificaConformitaOfferte()
        {
            try
            {
                List<LibUtilitySct.OFFERTA_SCT> elencoOfferteInAmmontare = new List<LibUtilitySct.OFFERTA_SCT>();
                // Selection of the offers to check; the next loop applies the same filter to build
                // the threshold.
                for (int i = 0; i < _ElencoOfferte.Count; i++)
                {

                    if (_ElencoOfferte[i].vsCodiceEffetto == 11 || _ElencoOfferte[i].vsCodiceEffetto == 21 || _ElencoOfferte[i].vsCodiceEffetto == 31)
                    {
                        if (_ElencoOfferte[i].vcScattoRitardato == 0)
                        {
                            elencoOfferteInAmmontare.Add((LibUtilitySct.OFFERTA_SCT)_ElencoOfferte[i]);
                        }
                    }
                }

                decimal TotaleAcquistiInAmmontare = 0m;
                for (int i = 0; i < _ElencoOfferte.Count; i++)
                {
                    if (_ElencoOfferte[i].vsCodiceEffetto == 11 || _ElencoOfferte[i].vsCodiceEffetto == 21 || _ElencoOfferte[i].vsCodiceEffetto == 31)
                    {
                        if (_ElencoOfferte[i].vcScattoRitardato == 0)
                        {
                            // Each amount is rounded to cents before it is added, so the threshold
                            // is a sum of cent values.
                            TotaleAcquistiInAmmontare += (decimal)Math.Round(_ElencoOfferte[i].vdAmount, 2);
                        }
                    }
                }

                TotaleAcquistiInAmmontare = Math.Round(-1m * TotaleAcquistiInAmmontare, 2);
                if (TotaleAcquistiInAmmontare > 0)
                {
                    // Every gathered offer is compared with the combined threshold of all gathered
                    // offers, not with its own amount alone.
                    for (int i = 0; i < elencoOfferteInAmmontare.Count; i++)
                    {
                        LibUtilitySct.OFFERTA_SCT offerta = elencoOfferteInAmmontare[i];

                        // Per-offer working state. somma is the number of pieces the offer needs,
                        // and numArticoliProc counts the pieces already taken in the default
                        // branch.
                        decimal ValoreAcquista = 0m;
                        List<Articolo> elencoArticoliOnAmmountXVER = new List<Articolo>();
                        int somma = 0;
                        int numArticoliProc = 0;
                        List<UnionePaniere> QtaInUnioneP = new List<UnionePaniere>();
                        List<ArticoloInPaniere> QtaInUnionePan = new List<ArticoloInPaniere>();
                        // fcCumulo chooses how the purchase value is built. '3' pools pieces over
                        // all linked codes, and '4' uses a basket need per code or per union. Any
                        // other value takes linked articles in receipt order up to a piece count.
                        switch ((char)offerta.fcCumulo)
                        {
                            case '3':
                                // The piece count is the integer part of vdSogliaPluNum times
                                // vsNumeroScatti, or just vsNumeroScatti when that integer part is
                                // 0. Example: threshold 2.0 with 3 triggers gives 6 pieces.
                                somma = (int)offerta.vdSogliaPluNum;
                                if (somma == 0)
                                    somma = offerta.vsNumeroScatti;
                                else
                                    somma *= offerta.vsNumeroScatti;

                                // Collects the valid articles linked to the offer either by
                                // quantity or by amount, plus one basket entry per code. Whether a
                                // repeated code counts as a duplicate depends on how
                                // ArticoloInPaniere compares.
                                for (int j = 0; j < _ElencoArticoli.Count; j++)
                                {
                                    if (_ElencoArticoli[j].Validita == 'V')
                                    {
                                        if (_ElencoArticoli[j].LegameOfferteInQuantita.Contains(offerta.vsCodice) ||
                                            _ElencoArticoli[j].LegameOfferteInAmmontare.Contains(offerta.vsCodice))
                                        {
                                            elencoArticoliOnAmmountXVER.Add(_ElencoArticoli[j]);

                                            ArticoloInPaniere elem = new ArticoloInPaniere();
                                            elem.EAN = _ElencoArticoli[j].CodicePlu;
                                            if (!QtaInUnionePan.Contains(elem))
                                            {
                                                QtaInUnionePan.Add(elem);
                                            }
                                        }
                                    }
                                }
                                for (int j = 0; j < QtaInUnionePan.Count; j++)
                                {
                                    // Integer division spreads the piece count evenly over the
                                    // distinct codes, with at least one piece per code. For
                                    // example, 5 over 2 codes gives 2 each, and any remainder is lost.
                                    QtaInUnionePan[j].QtaNecessaria = Math.Max(1, somma / QtaInUnionePan.Count);
                                }
                                ValoreAcquista = 0;
                                // For each code, adds the cent-rounded price of each matching
                                // article and grows QtaProcessata by its quantity. The loop for
                                // that code stops once QtaResidua is zero or less. The check comes
                                // before each article, so the article that meets the need is still
                                // valued.
                                for (int i1 = 0; i1 < QtaInUnionePan.Count; i1++)
                                {
                                    for (int i2 = 0; i2 < elencoArticoliOnAmmountXVER.Count; i2++)
                                    {
                                        if (QtaInUnionePan[i1].QtaResidua <= 0) break;
                                        if (elencoArticoliOnAmmountXVER[i2].CodicePlu == QtaInUnionePan[i1].EAN)
                                        {
                                            QtaInUnionePan[i1].QtaProcessata += elencoArticoliOnAmmountXVER[i2].Quantita;
                                            ValoreAcquista += (decimal)Math.Round(elencoArticoliOnAmmountXVER[i2].PrezzoNettoDiVendita, 2);
                                        }
                                    }
                                }

                                for (int i1 = 0; i1 < QtaInUnionePan.Count; i1++)
                                {
                                    QtaInUnionePan[i1].QtaProcessata = 0;
                                }
                                break;
                            // Each code or union gets its own need: QtaNelPaniere for this offer
                            // times vsNumeroScatti.
                            case '4':
                                for (int j = 0; j < _ElencoArticoli.Count; j++)
                                {
                                    bool Aggiungi = false;
                                    if (_ElencoArticoli[j].Validita == 'V')
                                    {
                                        if (_ElencoArticoli[j].LegameOfferteInQuantita.IndexOf(offerta.vsCodice) >= 0)
                                        {
                                            Aggiungi = true;
                                        }
                                        else if (_ElencoArticoli[j].LegameOfferteInAmmontare.IndexOf(offerta.vsCodice) >= 0)
                                        {
                                            Aggiungi = true;
                                        }

                                        if (Aggiungi)
                                        {
                                            elencoArticoliOnAmmountXVER.Add(_ElencoArticoli[j]);

                                            // An empty CodiceUnionePaniere marks an article that
                                            // counts on its own code. Any other article joins a
                                            // UnionePaniere entry that collects every code of its
                                            // union.
                                            if (_ElencoArticoli[j].CodiceUnionePaniere == string.Empty)
                                            {
                                                ArticoloInPaniere elem = new ArticoloInPaniere();
                                                elem.EAN = _ElencoArticoli[j].CodicePlu;
                                                elem.QtaNecessaria = _ElencoArticoli[j].QtaNelPaniere(offerta.vsCodice) * offerta.vsNumeroScatti;
                                                elem.QtaProcessata = 0;
                                                if (!QtaInUnionePan.Contains(elem))
                                                {
                                                    QtaInUnionePan.Add(elem);
                                                    // somma sums the need of each newly added entry,
                                                    // truncated to an integer.
                                                    somma += (int)elem.QtaNecessaria;
                                                }
                                            }
                                            else
                                            {
                                                UnionePaniere elem = new UnionePaniere();
                                                elem.CodiceUnione = _ElencoArticoli[j].CodiceUnionePaniere;
                                                elem.ElencoEan.Add(_ElencoArticoli[j].CodicePlu);
                                                elem.QtaNecessaria = _ElencoArticoli[j].QtaNelPaniere(offerta.vsCodice) * offerta.vsNumeroScatti;
                                                // When an equal union entry already exists, no
                                                // second entry is added. The article's code is
                                                // merged into every existing entry with the same
                                                // CodiceUnione instead.
                                                if (!QtaInUnioneP.Contains(elem))
                                                {
                                                    QtaInUnioneP.Add(elem);
                                                    somma += (int)elem.QtaNecessaria;
                                                }
                                                else
                                                {
                                                    for (int y = 0; y < QtaInUnioneP.Count; y++)
                                                    {
                                                        if (QtaInUnioneP[y].CodiceUnione == elem.CodiceUnione)
                                                        {
                                                            for (int y1 = 0; y1 < elem.ElencoEan.Count; y1++)
                                                            {
                                                                if (!QtaInUnioneP[y].ElencoEan.Contains(elem.ElencoEan[y1]))
                                                                {
                                                                    QtaInUnioneP[y].ElencoEan.Add(elem.ElencoEan[y1]);
                                                                }
                                                            }
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }

                                // Value is summed in two passes. The first covers single-code
                                // entries, matched by EAN. The second covers union entries,
                                // matched by union code. Each pass stops for an entry once its
                                // QtaResidua is zero or less.
                                ValoreAcquista = 0;
                                //Per articoli non in union panier
                                for (int i1 = 0; i1 < QtaInUnionePan.Count; i1++)
                                {
                                    for (int i2 = 0; i2 < elencoArticoliOnAmmountXVER.Count; i2++)
                                    {
                                        if (QtaInUnionePan[i1].QtaResidua <= 0) break;
                                        if (elencoArticoliOnAmmountXVER[i2].CodicePlu == QtaInUnionePan[i1].EAN)
                                        {
                                            QtaInUnionePan[i1].QtaProcessata += elencoArticoliOnAmmountXVER[i2].Quantita;
                                            ValoreAcquista += (decimal)Math.Round(elencoArticoliOnAmmountXVER[i2].PrezzoNettoDiVendita, 2);
                                        }
                                    }
                                }
                                //Per articoli in unionpanier
                                for (int i1 = 0; i1 < QtaInUnioneP.Count; i1++)
                                {
                                    for (int i2 = 0; i2 < elencoArticoliOnAmmountXVER.Count; i2++)
                                    {
                                        if (QtaInUnioneP[i1].QtaResidua <= 0) break;
                                        // Any linked article carrying this union code counts,
                                        // whatever its EAN.
                                        if (elencoArticoliOnAmmountXVER[i2].CodiceUnionePaniere == QtaInUnioneP[i1].CodiceUnione)
                                        {
                                            QtaInUnioneP[i1].QtaProcessata += elencoArticoliOnAmmountXVER[i2].Quantita;
                                            ValoreAcquista += (decimal)Math.Round(elencoArticoliOnAmmountXVER[i2].PrezzoNettoDiVendita, 2);
                                        }
                                    }
                                }

                                for (int i1 = 0; i1 < QtaInUnionePan.Count; i1++)
                                {
                                    QtaInUnionePan[i1].QtaProcessata = 0;
                                }
                                for (int i1 = 0; i1 < QtaInUnioneP.Count; i1++)
                                {
                                    QtaInUnioneP[i1].QtaProcessata = 0;
                                }
                                break;
                            default:
                                //Stessi articoli e quantità 
                                somma = (int)offerta.vdSogliaPluNum;
                                if (somma == 0)
                                    somma = offerta.vsNumeroScatti;
                                else
                                    somma *= offerta.vsNumeroScatti;

                                // Uses the same piece count as case '3', but takes linked articles
                                // in receipt order and stops once the quantities taken reach
                                // somma. Example: somma 6 with linked quantities 4 then 3 stops
                                // after the second article and values both.
                                for (int j = 0; j < _ElencoArticoli.Count; j++)
                                {
                                    bool Aggiungi = true;

                                    // With fcCumulo '2', only articles whose code equals
                                    // acCodPluBollCoup count. The char array becomes a string with
                                    // null characters turned to spaces and then trimmed, so
                                    // padding does not block the match.
                                    if (offerta.fcCumulo == '2')
                                    {
                                        if (_ElencoArticoli[j].CodicePlu != new string(offerta.acCodPluBollCoup).Replace('\0', ' ').Trim())
                                            Aggiungi = false;
                                    }

                                    if (Aggiungi && _ElencoArticoli[j].Validita == 'V')
                                    {
                                        if (_ElencoArticoli[j].LegameOfferteInQuantita.Contains(offerta.vsCodice) ||
                                           _ElencoArticoli[j].LegameOfferteInAmmontare.Contains(offerta.vsCodice))
                                        {
                                            ValoreAcquista += (decimal)Math.Round(_ElencoArticoli[j].PrezzoNettoDiVendita, 2);
                                            elencoArticoliOnAmmountXVER.Add(_ElencoArticoli[j]);
                                            numArticoliProc += (int)_ElencoArticoli[j].Quantita;
                                        }
                                    }

                                    // The check runs after every article, taken or not. So when
                                    // somma is 0 the scan stops after the first article.
                                    if (numArticoliProc >= somma)
                                    {
                                        break;
                                    }
                                }
                                break;
                        }

                        // Offers at or above the combined threshold keep their effect code.
                        if (ValoreAcquista < TotaleAcquistiInAmmontare)
                        {
                            offerta.vsCodiceEffetto = 1;//non ho raggiunto il minimo qva
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _ElencoErrori.Add(ex.ToString());
            }
        }

        /// <summary>
        /// Absorbs a small gap between the receipt total and the article totals. The gap is
        /// TotaleScontrino minus ValoreTotaleArticoli, with ValoreTotaleResi and ValoreTotaleVuoti
        /// taken off the articles, each value rounded to nine places. Only gaps above 0.009 and up
        /// to 0.1 in size are handled; exact matches and larger gaps are left alone. Example:
        /// receipt 10.05 against articles 10.00 gives 0.05, and the dearest article at 6.00 becomes
        /// 6.05. Exceptions are swallowed.
        /// </summary>
        private void AppioppaCentesimo()
        {
            try
            {
                double DifferenzaScontrinoArticoli = Math.Round(Math.Round(TotaleScontrino, 9) - (Math.Round(ValoreTotaleArticoli, 9) - Math.Round(ValoreTotaleResi, 9) - Math.Round(ValoreTotaleVuoti, 9)), 9);
                if (Math.Abs(DifferenzaScontrinoArticoli) > 0.009 && Math.Abs(DifferenzaScontrinoArticoli) <= 0.1)
                {
                    int posizione = -1;
                    double PrezzoArticoloMaggiore = 0;
                    // Keeps the first article with the highest price. A later article replaces it
                    // only if it is dearer by more than 0.001, and articles priced at 0.001 or
                    // less are never picked.
                    for (int i = 0; i < _ElencoArticoli.Count; i++)
                    {
                        if (_ElencoArticoli[i].Validita == 'V'
                            && Math.Round(_ElencoArticoli[i].PrezzoNettoDiVendita, 9) > 0.001
                            && CommonDefine.SottraiDouble(_ElencoArticoli[i].PrezzoNettoDiVendita, PrezzoArticoloMaggiore) > 0.001 )            
                        {
                            posizione = i;
                            PrezzoArticoloMaggiore = _ElencoArticoli[i].PrezzoNettoDiVendita;
                        }


                    }
                    // posizione stays -1 when no article qualifies; then nothing is changed or
                    // logged.
                    if (posizione > -1)
                    {
                        StringBuilder DatiScontrino = new StringBuilder();
                        // The warning block records the receipt number, date and till, and the
                        // sign and size of the gap. It also records the chosen article's code and
                        // position, and its price before and after.
                        DatiScontrino.AppendLine("-".PadLeft(20, '-'));
                        DatiScontrino.AppendLine("SCONTRINO PROGRESSIVO: " + idProgressivoScontrino.ToString());
                        DatiScontrino.AppendLine("DATA: " + DataOraFineScontrino.ToShortDateString());
                        DatiScontrino.AppendLine("CASSA: " + Cassa.ToString());
                        DatiScontrino.AppendLine("PROBLEMA RISCONTRATO:");
                        if (DifferenzaScontrinoArticoli > 0)
                        {
                            DatiScontrino.AppendLine("IL TOTALE DELLO SCONTRINO E' SUPERIORE AL TOTALE DEGLI ARTICOLI DI " + DifferenzaScontrinoArticoli.ToString());
                        }
                        else
                        {
                            DatiScontrino.AppendLine("IL TOTALE DELLO SCONTRINO E' INFERIORE AL TOTALE DEGLI ARTICOLI DI " + DifferenzaScontrinoArticoli.ToString());
                        }
                        DatiScontrino.AppendLine("SOLUZIONE:");
                        DatiScontrino.AppendLine("CODICE EAN: " + _ElencoArticoli[posizione].CodicePlu);
                        DatiScontrino.AppendLine("POSIZIONE NELLO SCONTRINO: " + _ElencoArticoli[posizione].ProgressivoNelloScontrino);
                        DatiScontrino.AppendLine("PREZZO ORIGINARIO: " + _ElencoArticoli[posizione].PrezzoNettoDiVendita);
                        // Both branches move the price by the signed gap: a receipt above the
                        // articles raises the price, and one below lowers it.
                        if (DifferenzaScontrinoArticoli > 0)
                        {
                            _ElencoArticoli[posizione].PrezzoNettoDiVendita = CommonDefine.SommaDouble(_ElencoArticoli[posizione].PrezzoNettoDiVendita, Math.Abs(DifferenzaScontrinoArticoli));
                        }
                        else
                        {
                            _ElencoArticoli[posizione].PrezzoNettoDiVendita = CommonDefine.SottraiDouble(_ElencoArticoli[posizione].PrezzoNettoDiVendita, Math.Abs(DifferenzaScontrinoArticoli));
                        }
                        DatiScontrino.AppendLine("PREZZO MODIFICATO: " + _ElencoArticoli[posizione].PrezzoNettoDiVendita.ToString());
                        DatiScontrino.AppendLine("-".PadLeft(20, '-'));
                        _ElencoWarning.Add(DatiScontrino.ToString());
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Tells whether an article must stay out of a promotion's spread. Three checks run in
        /// turn, and each later one is skipped once an earlier one has matched. With
        /// EscludiRepartiScontati, the article's department must not carry automatic plus manual
        /// discounts beyond 0.009 once subtotal discounts are taken off; a department discounted
        /// only at subtotal therefore passes. With EscludiPluScontati, the article needs no manual
        /// discount over 0.001 and QuantitaScontata either 0 or below Quantita. With
        /// AgisciSoloSuScontabiliSubTot, ScontabileSubtotale must be 1.
        /// </summary>
        private bool ArticoloDaEscludere(Articolo art, EvoPromoAccorpate promo)
        {
            bool Ritorno = false;

            if (!Ritorno && promo.EscludiRepartiScontati)
            {
                // Department codes are compared after trimming both sides. The whole list is
                // scanned, and any matching discounted department flags the article.
                foreach (Reparto r in ElencoRepartiMovimentati())
                {
                    if (    r.Codice.Trim().CompareTo(art.Reparto.Trim()) == 0 &&
                            Math.Abs(Math.Round(r.ValoreTotaleScontiAutomatici + r.ValoreScontiMauali - r.ValoreTotaleScontiAlSubtotale, 9)) > 0.009
                        )
                    {
                        Ritorno = true;
                    }
                }
            }

            if (!Ritorno && promo.EscludiPluScontati)
            {
                if (System.Math.Abs(art.ValoreScontiMauali) > 0.001)
                    Ritorno = true;
                else if (art.QuantitaScontata != 0 && CommonDefine.SottraiDouble(art.QuantitaScontata, art.Quantita) >= 0)
                    Ritorno = true;
            }

            if (!Ritorno && promo.AgisciSoloSuScontabiliSubTot && art.ScontabileSubtotale != 1)
                Ritorno = true;

            return Ritorno;
        }

        /// <summary>
        /// Gives the base each spread divides by. It sums ResiduoNONScontato when the promotion
        /// excludes discounted PLUs, and current net prices otherwise. The callers use the same
        /// measure for each article's share. An empty list gives 0, and the callers then give every
        /// article a zero share.
        /// </summary>
        private decimal CalcolaValoreScontabile(List<Articolo> ElencoScontabili, EvoPromoAccorpate promo)
        {
            decimal RetVal = 0;

            for (int i = 0; i < ElencoScontabili.Count; i++)
            {
                if (promo.EscludiPluScontati)
                {
                    RetVal += (decimal)ElencoScontabili[i].ResiduoNONScontato;
                }
                else
                    RetVal += (decimal)ElencoScontabili[i].PrezzoNettoDiVendita;
            }

            return RetVal;
        }

        /// <summary>
        /// Applies each accumulated promotion by Tipo. Tipo 13 to 16 spread over articles outside
        /// the linked codes, and 19 and 20 go to SpalmaEvoArticoloSuccessivo. 1000, 1111 and 1112
        /// are skipped, and every other Tipo spreads over the linked codes. The first non-zero
        /// result stops the loop, so later promotions are not applied. 0 comes back when all
        /// succeed or the list is empty.
        /// </summary>
        private int SpalmaEvoPromo()
        {
            int Ritorno = 0;

            foreach (EvoPromoAccorpate promo in ElencoEvoPromoAccorpate)
            {
                switch (promo.Tipo)
                {
                    case 13:
                    case 14:
                    case 15:
                    case 16:
                        Ritorno = SpalmaEvoDatiEsclusi(promo);
                        break;
                    case 19:
                    case 20:
                        Ritorno = SpalmaEvoArticoloSuccessivo(promo);
                        break;
                    case 1000:
                        break;
                    case 1111:
                    case 1112:
                        break;
                    default:
                        Ritorno = SpalmaEvoDatiInclusi(promo);
                        break;
                }
                if (Ritorno != 0)
                {
                    break;
                }
            }
            return Ritorno;
        }

        /// <summary>
        /// First attempt: the retry flag is off, so a spread that does not add up can fall back to
        /// one retry.
        /// </summary>
        private int SpalmaEvoDatiEsclusi(EvoPromoAccorpate promo)
        {
            return SpalmaEvoDatiEsclusi(promo, false);
        }

        /// <summary>
        /// Spreads promo.Valore over the eligible articles outside CodiciEanCollegati, in
        /// proportion to each base, then puts the cent remainder on the dearest articles. On the
        /// first call a miss of more than 0.001 triggers a retry: ElencoArticoli is set to the
        /// backup taken at entry and the method calls itself with the flag true. The retry never
        /// retries again, so recursion is one level deep; a second miss returns -1 with an error.
        /// Returns 0 on success.
        /// </summary>
        private int SpalmaEvoDatiEsclusi(EvoPromoAccorpate promo, bool IgnoraVincoloSuScontabili)
        {
            int Ritorno = 0;
            
            try
            {
                decimal ValoreSpalmato = 0;
                // Taken before any price changes; this is the array ElencoArticoli is set to
                // before the retry.
                Articolo[] BkpArticoli = CreabkpArticoli();
                Articolo[] BkpArticoliSenzaSconti = CreabkpArticoli();
                bool TogliArticoliSenzaEAN2 = !string.IsNullOrEmpty(promo.EscludiArticoliConDescrizione);
                decimal TOTXelencoScontabili = 0;

                List<Articolo> ElencoScontabili = new List<Articolo>();
                List<string> lCodiciCollegatiTOTX = new List<string>(promo.CodiciEanCollegati);
                // _InfoScontoArrotondamento is reset only on the first attempt, so the flags set
                // there survive into the retry.
                if (!IgnoraVincoloSuScontabili)
                {
                    _InfoScontoArrotondamento = new InfoScontoArrotondamento();
                }

                // On the retry, promo.Dati lines whose trimmed text starts with EPS are dropped.
                // The filtered array is stored back on the promotion object.
                if (IgnoraVincoloSuScontabili)
                {
                    List<string> lDati = new List<string>();
                    for (int iPosizioneUltimaRiga = 0; iPosizioneUltimaRiga < promo.Dati.Length; iPosizioneUltimaRiga++)
                    {
                        if (!promo.Dati[iPosizioneUltimaRiga].Trim().StartsWith("EPS"))
                        {
                            lDati.Add(promo.Dati[iPosizioneUltimaRiga]);
                        }
                    }
                    promo.Dati = lDati.ToArray();
                }

                // ValoreSpalmare is what still has to be given out. Each share is taken from it,
                // and no share is larger than what remains.
                decimal ValoreSpalmare = (((decimal)promo.Valore));

                for (int i = 0; i < _ElencoArticoli.Count; i++)
                {
                    // An article is eligible when it is valid, is not among the linked codes, and
                    // is not excluded by ArticoloDaEscludere. When EscludiArticoliConDescrizione
                    // is set, its description also must not start with that text.
                    if (!lCodiciCollegatiTOTX.Contains(_ElencoArticoli[i].CodicePlu) && _ElencoArticoli[i].Validita == 'V' && !ArticoloDaEscludere(_ElencoArticoli[i], promo))
                    {
                        bool Aggiungi = false;
                        if (!TogliArticoliSenzaEAN2)
                        {
                            Aggiungi = true;
                        }
                        else
                        {
                            if (!_ElencoArticoli[i].Descrizione.StartsWith(promo.EscludiArticoliConDescrizione))
                                Aggiungi = true;
                        }

                        if (Aggiungi)
                        {
                            ElencoScontabili.Add(_ElencoArticoli[i]);
                        }

                    }
                }
                // The base is summed over the final eligible list, so every article counted in it
                // also receives a share.
                TOTXelencoScontabili = CalcolaValoreScontabile(ElencoScontabili, promo);
                decimal TOTXvaloreScontoSpalmatoIngrandito = 0; //SERVE PER VERIFICA ANOMALIE DOPO SPALMATURA, TIENE INFORMAZIONE SULL'ARTICOLO MAGGIORE
                for (int i = 0; i < ElencoScontabili.Count; i++)
                {
                    Articolo ArtSpalmatura = ElencoScontabili[i];
                    decimal ValoreSconto = 0;
                    if (System.Math.Round(TOTXelencoScontabili, 9) != 0)
                    {
                        decimal TOTXsommaprezzo = 0;
                        if (promo.EscludiPluScontati)
                        {
                            TOTXsommaprezzo = ArtSpalmatura.ResiduoNONScontato ;
                        }
                        else
                        {
                            TOTXsommaprezzo = (decimal)ArtSpalmatura.PrezzoNettoDiVendita;
                        }
                        // Each share is the article's base times the promotion value over the
                        // total base, rounded to cents. Example: Valore 10.00 over bases 30.00 and
                        // 70.00 gives 3.00 and 7.00. Valore 1.00 over three bases of 1.00 gives
                        // 0.33 each and leaves 0.01 for the remainder step.
                        ValoreSconto = System.Math.Round((TOTXsommaprezzo * (decimal)promo.Valore) / TOTXelencoScontabili, 2);
                        if (ValoreSconto > ValoreSpalmare)
                        {
                            ValoreSconto = ValoreSpalmare;
                        }
                    }
                    // When the total base rounds to zero the share is 0, yet the article is still
                    // counted as discounted and linked to the promotion below.
                    ArtSpalmatura.PrezzoNettoDiVendita = (double)((decimal)ArtSpalmatura.PrezzoNettoDiVendita - ValoreSconto);

                    // Only for this promotion code with Tipo 14, and only on the first attempt, a
                    // price pushed below zero is flagged in _InfoScontoArrotondamento.
                    if (ArtSpalmatura.PrezzoNettoDiVendita < 0 && !IgnoraVincoloSuScontabili
                            && promo.Codice == "1234567890" && promo.Tipo == 14)
                    {
                        _InfoScontoArrotondamento.ErroreGeneraPrezzoNettoDiVenditaArticoloScontabileNegativo = true;
                    }

                    ValoreSpalmare -= ValoreSconto;
                    ArtSpalmatura.ValoreTotaleScontiAutomatici = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiAutomatici + ValoreSconto);
                    ArtSpalmatura.NumeroScontiAutomatici += 1;
                    if (promo.PromoFidelity)
                    {
                        ArtSpalmatura.NumeroScontiFidelity += 1;
                        ArtSpalmatura.ValoreTotaleScontiFidelity = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiFidelity + ValoreSconto);
                    }
                    ArtSpalmatura.LegameEvoPromo.Add(promo.Codice);
                    if (CommonDefine.SottraiDouble(ArtSpalmatura.PrezzoNettoDiVendita, (double)TOTXvaloreScontoSpalmatoIngrandito) > 0.001)
                    {
                        TOTXvaloreScontoSpalmatoIngrandito = (decimal)ArtSpalmatura.PrezzoNettoDiVendita;
                    }
                    // Tipo 13 to 16 also add the share to the subtotal-discount total, rounded to
                    // cents; fidelity promotions add it to the old-style fidelity total too. Tipo
                    // values outside 1 to 16 feed the old-style fidelity or automatic counters
                    // instead.
                    if (promo.Tipo == 13 || promo.Tipo == 14 || promo.Tipo == 15 || promo.Tipo == 16)
                    {
                        ArtSpalmatura.ValoreTotaleScontiAlSubtotale = (double)(System.Math.Round((decimal)System.Math.Round(ArtSpalmatura.ValoreTotaleScontiAlSubtotale, 2) + ValoreSconto, 2));
                        if (promo.PromoFidelity)
                        {
                            ArtSpalmatura.ValoreTotaleScontiFidelityOldStile = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiFidelityOldStile + ValoreSconto);
                        }
                    }
                    else
                    {
                        if (promo.Tipo != 1 && promo.Tipo != 2 && promo.Tipo != 3 && promo.Tipo != 4 && promo.Tipo != 5 && promo.Tipo != 6 &&
                            promo.Tipo != 7 && promo.Tipo != 8 && promo.Tipo != 9 && promo.Tipo != 10 && promo.Tipo != 11 && promo.Tipo != 12)
                        {
                            if (promo.PromoFidelity)
                            {
                                ArtSpalmatura.NumeroScontiFidelityOldStile += 1;
                                ArtSpalmatura.ValoreTotaleScontiFidelityOldStile = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiFidelityOldStile + ValoreSconto);
                            }
                            else
                            {
                                ArtSpalmatura.NumeroScontiAutomaticiOldStile += 1;
                                ArtSpalmatura.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiAutomaticiOldStile + ValoreSconto);
                            }
                        }
                    }
                    ValoreSpalmato += ValoreSconto;
                    // ElencoEvoPromoApplicate keeps, per article, the total given by each
                    // promotion code. The entry starts at 0 on first use.
                    if (!ArtSpalmatura.ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                    {
                        ArtSpalmatura.ElencoEvoPromoApplicate.Add(promo.Codice, 0);
                    }
                    ArtSpalmatura.ElencoEvoPromoApplicate[promo.Codice] += ValoreSconto;
                }

                // Remainder step: what cent rounding left goes to the dearest articles first. Each
                // takes at most its current price, so no price goes below zero, until nothing is
                // left. Example: the 0.01 above comes off one of the three 0.67 articles, leaving
                // it at 0.66.
                if (ValoreSpalmare != 0)
                {
                    // Sorting reorders only ElencoScontabili, not _ElencoArticoli.
                    ElencoScontabili.Sort(delegate(Articolo p1, Articolo p2) { return p2.PrezzoNettoDiVendita.CompareTo(p1.PrezzoNettoDiVendita); });
                    decimal TOTXvaloreTransazioneMaggiore = 0;
                    for (int i = 0; i < ElencoScontabili.Count; i++)
                    {
                        decimal ValoreSconto;
                        if (ValoreSpalmare <= 0)
                        {
                            break;
                        }
                        TOTXvaloreTransazioneMaggiore = (decimal)ElencoScontabili[i].PrezzoNettoDiVendita;
                        if (TOTXvaloreTransazioneMaggiore >= ValoreSpalmare)
                        {
                            ValoreSconto = ValoreSpalmare;
                        }
                        else
                        {
                            ValoreSconto = TOTXvaloreTransazioneMaggiore;
                        }
                        TOTXvaloreTransazioneMaggiore -= ValoreSconto;
                        ElencoScontabili[i].PrezzoNettoDiVendita = (double)TOTXvaloreTransazioneMaggiore;
                        // This step does not bump NumeroScontiAutomatici or add to LegameEvoPromo,
                        // since every article here already did so when it got its share.
                        ElencoScontabili[i].ValoreTotaleScontiAutomatici = (double)((decimal)ElencoScontabili[i].ValoreTotaleScontiAutomatici + ValoreSconto);
                        if (promo.PromoFidelity)
                        {
                            ElencoScontabili[i].ValoreTotaleScontiFidelity = (double)((decimal)ElencoScontabili[i].ValoreTotaleScontiFidelity + ValoreSconto);
                        }
                        if (promo.Tipo == 13 || promo.Tipo == 14 || promo.Tipo == 15 || promo.Tipo == 16)
                        {
                            ElencoScontabili[i].ValoreTotaleScontiAlSubtotale = (double)(System.Math.Round((decimal)System.Math.Round(ElencoScontabili[i].ValoreTotaleScontiAlSubtotale, 2) + ValoreSconto, 2));
                            if (promo.PromoFidelity)
                            {
                                ElencoScontabili[i].ValoreTotaleScontiFidelityOldStile = (double)((decimal)ElencoScontabili[i].ValoreTotaleScontiFidelityOldStile + ValoreSconto);
                            }
                        }
                        else
                        {
                            if (promo.Tipo != 1 && promo.Tipo != 2 && promo.Tipo != 3 && promo.Tipo != 4 && promo.Tipo != 5 && promo.Tipo != 6 &&
                                promo.Tipo != 7 && promo.Tipo != 8 && promo.Tipo != 9 && promo.Tipo != 10 && promo.Tipo != 11 && promo.Tipo != 12)
                            {
                                if (promo.PromoFidelity)
                                {
                                    ElencoScontabili[i].NumeroScontiFidelityOldStile += 1;
                                    ElencoScontabili[i].ValoreTotaleScontiFidelityOldStile = (double)((decimal)ElencoScontabili[i].ValoreTotaleScontiFidelityOldStile + ValoreSconto);
                                }
                                else
                                {
                                    ElencoScontabili[i].NumeroScontiAutomaticiOldStile += 1;
                                    ElencoScontabili[i].ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)ElencoScontabili[i].ValoreTotaleScontiAutomaticiOldStile + ValoreSconto);
                                }
                            }
                        }
                        ValoreSpalmato += ValoreSconto;
                        if (!ElencoScontabili[i].ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                        {
                            ElencoScontabili[i].ElencoEvoPromoApplicate.Add(promo.Codice, 0);
                        }
                        ElencoScontabili[i].ElencoEvoPromoApplicate[promo.Codice] += ValoreSconto;
                        ValoreSpalmare -= ValoreSconto;
                    }
                }
                ValoreSpalmato = System.Math.Round(ValoreSpalmato, 9);
                bool ForzaSpalmatura = false;

                // For this promotion code with Tipo 14, the spread total and the promotion are
                // stored in _InfoScontoArrotondamento.
                if (promo.Codice == "1234567890" && promo.Tipo == 14)
                {
                    _InfoScontoArrotondamento.TotaleScontiSpalmati = ValoreSpalmato;
                    _InfoScontoArrotondamento.EvoPromoArrotondamento = promo;
                }

                // The spread misses Valore by more than 0.001 when, for example, nothing is
                // eligible or the prices are too low to absorb it all.
                if (System.Math.Abs(ValoreSpalmato - (decimal)promo.Valore) > 0.001m)
                {
                    if (IgnoraVincoloSuScontabili)
                    {
                        Ritorno = -1;
                        _ElencoErrori.Add("SpalmaEvoDatiEsclusi - Non tutti gli sconti sono stati spalmati" + Environment.NewLine + "Totale Sconti:" + promo.Valore.ToString("#0.00") + Environment.NewLine + "Totale sconti spalmati: " + ValoreSpalmato.ToString("#0.00"));
                    }
                    else
                    {

                        ForzaSpalmatura = true;

                        if (promo.Codice == "1234567890" && promo.Tipo == 14)
                        {
                            _InfoScontoArrotondamento.ErroreSpalmatura = true;
                        }
                    }
                }
                
                // The retry's result becomes this call's result.
                if(ForzaSpalmatura)
                {
                    //leggo il valore prima della spalmatura
                    decimal ValoreRitornato = (decimal) TotaleArticoli();
                    //Reperisco i valori duplicati ad inizio spalmatura
                    ElencoArticoli = new List<Articolo>(BkpArticoli);
                    //Riprovo la spalmatura
                    Ritorno = SpalmaEvoDatiEsclusi(promo, true);
                }
            }
            catch (Exception ex)
            {
                // Any exception fails the promotion with -1, which also stops SpalmaEvoPromo. The
                // error text carries the promotion code.
                Ritorno = -1;
                _ElencoErrori.Add("PROMO " + promo.Codice + " " + ex.ToString());
            }
            return Ritorno;
        }

        /// <summary>
        /// Spreads promo.Valore over the valid, non-excluded articles whose code is in
        /// CodiciEanCollegati, in proportion to each base. Any leftover goes on the single article
        /// left with the highest price. If the spread still misses Valore by more than 0.001, an
        /// error is logged and ElencoArticoli is set to the backup taken at entry.
        /// SpalmaEvoDatiScontoMaggTot then runs, and its result is returned. Exceptions return -1.
        /// </summary>
        private int SpalmaEvoDatiInclusi(EvoPromoAccorpate promo)
        {
            int Ritorno = 0;

            try
            {
                decimal TOTXelencoScontabili = 0;
                List<Articolo> ElencoScontabili = new List<Articolo>();
                List<string> lCodiciCollegatiTOTX = new List<string>(promo.CodiciEanCollegati);
                Articolo[] BkpArticoliAutomatici = CreabkpArticoli();
                Articolo[] BkpArticoliSenzaSconti = CreabkpArticoli();
                bool ForzaSpalmatura = false;

                for (int i = 0; i < _ElencoArticoli.Count; i++)
                {
                    if (lCodiciCollegatiTOTX.Contains(_ElencoArticoli[i].CodicePlu) && _ElencoArticoli[i].Validita == 'V' && !ArticoloDaEscludere(_ElencoArticoli[i], promo))
                    {
                        ElencoScontabili.Add(_ElencoArticoli[i]);
                    }
                }

                // The base is summed before articles are skipped by EscludiArticoliConDescrizione,
                // so a skipped article's share stays in ValoreSpalmare for the leftover step.
                // Example: Valore 6.00 over bases 40 and 20, with the 20 one skipped, gives 4.00
                // in the loop and leaves 2.00.
                TOTXelencoScontabili = CalcolaValoreScontabile(ElencoScontabili, promo);

                decimal ValoreSpalmato = 0;
                decimal ValoreSpalmare = (((decimal)promo.Valore));
                int MaggiorePrezzoVenditaNettoScontato = -1;
                decimal TOTXvaloreScontoSpalmatoIngrandito = 0;
                bool TogliArticoliSenzaEAN2 = !string.IsNullOrEmpty(promo.EscludiArticoliConDescrizione);
                for (int i = 0; i < ElencoScontabili.Count; i++)
                {
                    bool Salta = false;
                    if (!TogliArticoliSenzaEAN2)
                    {
                        Salta = false;
                    }
                    else
                    {
                        if (ElencoScontabili[i].Descrizione.StartsWith(promo.EscludiArticoliConDescrizione))
                            Salta = true;
                    }

                    if (!Salta)
                    {
                        Articolo ArtSpalmatura = ElencoScontabili[i];
                        decimal ValoreSconto = 0;
                        if (System.Math.Round(TOTXelencoScontabili, 9) != 0)
                        {
                            decimal TOTXsommaprezzo = 0;
                            if (promo.EscludiPluScontati)
                            {
                                TOTXsommaprezzo = ArtSpalmatura.ResiduoNONScontato;
                            }
                            else
                            {
                                TOTXsommaprezzo = (decimal)ArtSpalmatura.PrezzoNettoDiVendita;
                            }
                            ValoreSconto = System.Math.Round((TOTXsommaprezzo * (decimal)promo.Valore) / TOTXelencoScontabili, 2);
                            if (ValoreSconto > ValoreSpalmare)
                            {
                                ValoreSconto = ValoreSpalmare;
                            }
                        }
                        ArtSpalmatura.PrezzoNettoDiVendita = (double)((decimal)ArtSpalmatura.PrezzoNettoDiVendita - ValoreSconto);
                        ValoreSpalmare -= ValoreSconto;
                        ArtSpalmatura.ValoreTotaleScontiAutomatici = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiAutomatici + ValoreSconto);
                        ArtSpalmatura.NumeroScontiAutomatici += 1;
                        if (promo.PromoFidelity)
                        {
                            ArtSpalmatura.NumeroScontiFidelity += 1;
                            ArtSpalmatura.ValoreTotaleScontiFidelity = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiFidelity + ValoreSconto);
                        }
                        ArtSpalmatura.LegameEvoPromo.Add(promo.Codice);
                        // Tracks the article whose price after its share is highest. Ties keep the
                        // earlier one, and prices at or below 0.001 never count.
                        if (CommonDefine.SottraiDouble(ArtSpalmatura.PrezzoNettoDiVendita, (double)TOTXvaloreScontoSpalmatoIngrandito) > 0.001)
                        {
                            MaggiorePrezzoVenditaNettoScontato = i;
                            TOTXvaloreScontoSpalmatoIngrandito = (decimal)ArtSpalmatura.PrezzoNettoDiVendita;
                        }

                        ValoreSpalmato += ValoreSconto;
                        if (!ArtSpalmatura.ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                        {
                            ArtSpalmatura.ElencoEvoPromoApplicate.Add(promo.Codice, 0);
                        }
                        ArtSpalmatura.ElencoEvoPromoApplicate[promo.Codice] += ValoreSconto;

                        // Included spreads always feed the old-style counters, fidelity or
                        // automatic, and leave the subtotal-discount total untouched.
                        if (promo.PromoFidelity)
                        {
                            ArtSpalmatura.NumeroScontiFidelityOldStile += 1;
                            ArtSpalmatura.ValoreTotaleScontiFidelityOldStile = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiFidelityOldStile + ValoreSconto);
                        }
                        else
                        {
                            ArtSpalmatura.NumeroScontiAutomaticiOldStile += 1;
                            ArtSpalmatura.ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)ArtSpalmatura.ValoreTotaleScontiAutomaticiOldStile + ValoreSconto);
                        }
                    }
                }

                // The leftover goes to that one article only if its price can take all of it;
                // otherwise it stays unspread and the check below fails. Example: leftover 2.00 on
                // a top price of 3.50 leaves 1.50.
                if (ValoreSpalmare != 0 && TOTXvaloreScontoSpalmatoIngrandito - ValoreSpalmare >= 0)
                {
                    //la promo ha tagliato dando resto qui lo metto
                    decimal TOTXvalorePreSpalmatura2 = (decimal)ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].PrezzoNettoDiVendita;
                    TOTXvalorePreSpalmatura2 -= ValoreSpalmare;
                    ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].PrezzoNettoDiVendita = (double)TOTXvalorePreSpalmatura2;
                    ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiAutomatici = (double)((decimal)ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiAutomatici + ValoreSpalmare);
                    if (promo.PromoFidelity)
                    {
                        ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiFidelity = (double)((decimal)ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiFidelity + ValoreSpalmare);
                        // For fidelity promotions, the old-style fidelity total is set equal to
                        // the full fidelity total rather than increased by the leftover.
                        ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiFidelityOldStile = ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiFidelity;
                    }

                    if (promo.Tipo != 1 && promo.Tipo != 2 && promo.Tipo != 3 && promo.Tipo != 4 && promo.Tipo != 5 && promo.Tipo != 6 &&
                               promo.Tipo != 7 && promo.Tipo != 8 && promo.Tipo != 9 && promo.Tipo != 10 && promo.Tipo != 11 && promo.Tipo != 12)
                    {
                        if (promo.PromoFidelity)
                        {
                            ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiFidelityOldStile = ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiFidelity;
                        }
                        else
                        {
                            ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiAutomaticiOldStile = (double)((decimal)ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ValoreTotaleScontiAutomaticiOldStile + ValoreSpalmare);
                        }
                    }

                    ValoreSpalmato += ValoreSpalmare;
                    if (!ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ElencoEvoPromoApplicate.ContainsKey(promo.Codice))
                    {
                        ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ElencoEvoPromoApplicate.Add(promo.Codice, 0);
                    }
                    ElencoScontabili[MaggiorePrezzoVenditaNettoScontato].ElencoEvoPromoApplicate[promo.Codice] += ValoreSpalmare;

                    ValoreSpalmare = 0;
                }
                ValoreSpalmato = System.Math.Round(ValoreSpalmato, 9);
                //SEgnalazione Anomalie Spalmature Sconti a Quantita
                if (System.Math.Abs(ValoreSpalmato - (decimal)promo.Valore) > 0.001m)
                {
                    // The error stays in _ElencoErrori even when the fallback below succeeds,
                    // because -1 is then replaced by the fallback's result.
                    Ritorno = -1;
                    _ElencoErrori.Add("SpalmaEvoDatiInclusi - Non tutti gli sconti sono stati spalmati" + Environment.NewLine + "Totale Sconti:" + promo.Valore.ToString("#0.00") + Environment.NewLine + "Totale sconti spalmati: " + ValoreSpalmato.ToString("#0.00"));
                    ForzaSpalmatura = true;
                }

                if (ForzaSpalmatura)
                {
                    decimal ValoreRitornato = (decimal)TotaleArticoli();
                    // ElencoArticoli is set to the array taken at entry before
                    // SpalmaEvoDatiScontoMaggTot runs.
                    ElencoArticoli = new List<Articolo>(BkpArticoliAutomatici);
                    Ritorno = SpalmaEvoDatiScontoMaggTot(promo);
                }
            }
            catch (Exception ex)
            {
                // Any exception fails the promotion with -1, which stops SpalmaEvoPromo. The error
                // text carries the promotion code.
                Ritorno = -1;
                _ElencoErrori.Add("PROMO " + promo.Codice + " " + ex.ToString());
            }

            return Ritorno;
        }
    }
}
