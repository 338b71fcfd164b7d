/*
 * Holds everything read for one receipt: a header, a trailer, one list per kind of record, and
 * fields for fidelity, rounding discount and RT status. The methods here turn those lists into
 * totals and per-code summaries, counting only records whose validity field marks them valid.
 * FinalizzaScontrino is the entry point. For receipts whose header transaction tag is 1 or 7, it
 * rebuilds the trailer with discounts, links internal codes from type-300 BAP records, then runs
 * the spreading and VAT steps in a fixed order. For any other receipt it only rebuilds the
 * trailer, without discounts. Rebuilding the trailer also appends the drawer entries that match
 * the receipt's transaction tag.
 */
using FWAdapter;
using LibUtilitySct;
using System.Collections.Generic;
using System;

namespace ConsolidatoreLightFMW2
{
    /// <summary>
    /// La classe "Scontrino" rende disponibile
    /// uno scontrino Sct2003 contenente un unico scontrino.
    /// </summary>
    public partial class ScontrinoWithFRW2
    {
        /// <summary>
        /// Tipo di cumulo da calcolare su "dw_msgfw!"
        /// </summary>
        private const char TIPOCUMULO_SI = '1';
        private const char TIPOCUMULO_NO = '2';
        private const char TIPOCUMULO_SET = '3';
        private const char TIPOCUMULO_PAN = '4';
        private const int CLIENTE_CAUSA = 1;

        /// <summary>
        /// Header dello scontrino Sct
        /// </summary>
        private SctHeader _HeaderScontrino;
        /// <summary>
        /// Elenco moviemntazioni relative ai plu dello scontrino
        /// </summary>
        private List<Articolo> _ElencoArticoli;
        /// <summary>
        /// Elenco moviemntazioni relative ai Resi dello scontrino
        /// </summary>
        private List<Reso> _ElencoResi;
        /// <summary>
        /// Elenco moviemntazioni relative ai Pagamenti dello scontrino
        /// </summary>
        private List<InfoPagamento> _ElencoPagamenti;
        /// <summary>
        /// Elenco moviemntazioni relative ai modificatori dello scontrino
        /// </summary>
        private List<InfoModificatoreManuale> _ElencoModificatori;
        /// <summary>
        /// Elenco moviemntazioni relative ai codici Tessera dello scontrino
        /// </summary>
        private List<InfoTesseraCliente> _ElencoTessere;
        /// <summary>
        /// Elenco moviemntazioni relative ai subtotali dello scontrino
        /// </summary>
        private List<InfoSubTotale> _ElencoSubtotali;
        /// <summary>
        /// Elenco moviemntazioni relative alle offerte tradizionali dello scontrino
        /// </summary>
        private List<InfoOffertaTradizionale> _ElencoOfferte;
        /// <summary>
        /// Elenco moviemntazioni relative ai vuoti dello scontrino
        /// </summary>
        private List<InfoVuoti> _ElencoVuoti;
        /// <summary>
        /// Elenco moviemntazioni relative alle aliquote dello scontrino
        /// </summary>
        private List<InfoAliquoIva> _ElencoAliquote;
        /// <summary>
        /// Elenco moviemntazioni relative ai coupon dello scontrino
        /// </summary>
        private List<InfoCoupon> _ElencoCoupons;
        /// <summary>
        /// Elenco moviemntazioni relative alle prenotazioni dei premi dello scontrino
        /// </summary>
        private List<InfoPrenotazione> _ElencoPrenotazioniPremi;
        /// <summary>
        /// Elenco moviemntazioni relative ai premi ritirati dello scontrino
        /// </summary>
        private List<InfoRitiro> _ElencoPremiRitirati;
        /// <summary>
        /// Elenco moviemntazioni relative alla chiusura fiscale dello scontrino
        /// </summary>
        private List<InfoChiusuraFiscale> _ElencoChiusure;
        /// <summary>
        /// Elenco movimentazioni relative ad offerte e2
        /// </summary>
        private List<InfoEvoPromo> _ElencoEvoPromo;
        /// <summary>
        /// Elenco movimentazioni relative ai prelievi
        /// </summary>
        private List<InfoPrelievoVersamento> _ElencoPrelievi;
        /// <summary>
        /// Elenco movimentazioni relative ai versamenti
        /// </summary>
        private List<InfoPrelievoVersamento> _ElencoVersamenti;
        /// <summary>
        /// Trailer dello scontrino sct
        /// </summary>
        private InfoTrailer _TrailerScontrino;
        /// <summary>
        /// Elenco degli eventi sul cassetto che possono intercorrere all'interno di uno scontrino
        /// </summary>
        private List<InfoCassetto> _ElencoTagCassetto;
        /// <summary>
        /// Elenco degli operatori che possono intercorrere all'interno di uno scontrino
        /// </summary>
        private List<CODE_SCT> _ElencoOperatori;
        /// <summary>
        /// Elenco degli sign ON
        /// </summary>
        private List<InfoSignON> _ElencoSignOn;
        /// <summary>
        /// Elenco delle string entry
        /// </summary>
        private List<InfoStringEntry> _ElencoStringEntry;
        /// <summary>
        /// Elenco dei reboot
        /// </summary>
        private List<InfoReboot> _ElencoReboot;
        /// <summary>
        /// Dettagli dei tipo 500
        /// </summary>
        private List<InfoBAPDATA1> _ElencoBAPDATA1;
        /// <summary>
        /// Dettagli dei tipo 40, 200, 300
        /// </summary>
        private List<InfoBAPDATA2> _ElencoBAPDATA2;
        /// <summary>
        /// Elenco delle autocertificazioni
        /// </summary>
        private List<InfoAUTOCERTIFICAZIONE> _ElencoAutocertificazione;
        /// <summary>
        /// Informazioni delle fidelity
        /// </summary>
        private InfoFidelity _FidelityScontrino;
        /// <summary>
        /// Informazioni dei transferdiritti
        /// </summary>
        private List<InfoPrestitoDiritti> _ElencoPrestitiDiritti;
        /// <summary>
        /// Informazioni dei transferdiritti
        /// </summary>
        private List<InfoRiriroDiritti> _ElencoRitiroDiritti;

        /// <summary>
        /// Informazioni del rapporto cassiere
        /// </summary>
        private List<InfoRapportoCassiere> _ElencoRapportoCassiere;
        /// <summary>
        /// Elenco delle informazioni relative a eventuali errori
        /// </summary>
        private List<string> _ElencoErrori;
        /// <summary>
        /// Elenco delle informazioni relative ad eventuali warning
        /// </summary>
        private List<string> _ElencoWarning;
        /// <summary>
        /// Informazione relativa allo sconto arrotondamento
        /// </summary>
        private InfoScontoArrotondamento _InfoScontoArrotondamento;
        /// <summary>
        /// Elenco delle aliquote restituite dai calcoli dell'iva inclusa
        /// </summary>
        private List<InfoAliquoIva> _ElencoAliquoteRicalcolate;
        /// <summary>
        /// Informazioni relative al documento associato
        /// </summary>
        private InfoRTLinkedDoc _RTDatiLinkedDoc;
        /// <summary>
        /// Informazioni telematiche
        /// </summary>
        private InfoRTTelematic _RTDatiTelematicInfo;
        /// <summary>
        /// Informazioni relative ai contatori giornalieri
        /// </summary>
        private InfoRTDailyCounters _RTDatiDailyCounters;
        /// <summary>
        /// Informazioni relative allo stato findle
        /// </summary>
        private InfoRTFileStatus _RTDatiFileStatus;
        /// <summary>
        /// Informazioni relative ai contatori per ogni aliquota
        /// </summary>
        private List<InfoRTVatStatus> _ElencoRTVatStatus;

        /// <summary>
        /// Costante utilizzta come commento nello sconto monetario dui coupon
        /// </summary>
        private const int COMMENTO_SCONTO_COUPON = 32000;

        /// <summary>
        /// Effetto effettivo sulla spesa
        /// </summary>
        private const string COUPON_EFFETTO_SPESA = "S#";
        /// <summary>
        /// Effetto sull'articolo
        /// </summary>
        private const string COUPON_EFFETTO_ARTICOLO = "A#";
        /// <summary>
        /// Effetto sul reparto
        /// </summary>
        private const string COUPON_EFFETTO_REPARTO = "R#";

        /// <summary>
        /// Costruttore
        /// </summary>
        public ScontrinoWithFRW2()
        {
            // Every list and record object is created here, because the methods below iterate and
            // index these fields without any null checks.
            _ElencoErrori = new List<string>();
            _ElencoTagCassetto = new List<InfoCassetto>();
            _HeaderScontrino = new SctHeader();
            _ElencoArticoli = new List<Articolo>();
            _ElencoResi = new List<Reso>();
            _ElencoPagamenti = new List<InfoPagamento>();
            _ElencoModificatori = new List<InfoModificatoreManuale>();
            _ElencoTessere = new List<InfoTesseraCliente>();
            _ElencoOfferte = new List<InfoOffertaTradizionale>();
            _ElencoVuoti = new List<InfoVuoti>();
            _ElencoAliquote = new List<InfoAliquoIva>();
            _ElencoCoupons = new List<InfoCoupon>();
            _ElencoSubtotali = new List<InfoSubTotale>();
            _ElencoPrenotazioniPremi = new List<InfoPrenotazione>();
            _ElencoPremiRitirati = new List<InfoRitiro>();
            _ElencoEvoPromo = new List<InfoEvoPromo>();
            _ElencoChiusure = new List<InfoChiusuraFiscale>();
            _ElencoPrelievi = new List<InfoPrelievoVersamento>();
            _ElencoVersamenti = new List<InfoPrelievoVersamento>();
            // This trailer starts empty; VerificaTrailer rebuilds it from the lists unless its
            // fcValid already equals 86.
            _TrailerScontrino = new InfoTrailer();
            _ElencoOperatori = new List<CODE_SCT>();
            _ElencoStringEntry = new List<InfoStringEntry>();
            _ElencoWarning = new List<string>();
            _ElencoReboot = new List<InfoReboot>();
            _ElencoBAPDATA1 = new List<InfoBAPDATA1>();
            _ElencoBAPDATA2 = new List<InfoBAPDATA2>();
            _ElencoAutocertificazione = new List<InfoAUTOCERTIFICAZIONE>();
            _FidelityScontrino = new InfoFidelity();
            _ElencoPrestitiDiritti = new List<InfoPrestitoDiritti>();
            _ElencoRitiroDiritti = new List<InfoRiriroDiritti>();
            _ElencoSignOn = new List<InfoSignON>();
            _ElencoRapportoCassiere = new List<InfoRapportoCassiere>();
            _InfoScontoArrotondamento = new InfoScontoArrotondamento();
            _ElencoAliquoteRicalcolate = new List<InfoAliquoIva>();
            _RTDatiLinkedDoc = new InfoRTLinkedDoc();
            _RTDatiTelematicInfo = new InfoRTTelematic();
            _RTDatiDailyCounters = new InfoRTDailyCounters();
            _RTDatiFileStatus = new InfoRTFileStatus();
            _ElencoRTVatStatus = new List<InfoRTVatStatus>();
        }

        /// <summary>
        /// Effettua un arrotondamento matematico al numero di decimali indicato
        /// </summary>
        /// <param name="vdVal"></param>
        /// <param name="vsArr"></param>
        /// <returns></returns>
        protected Double rdArrMat(Double vdVal, Int32 vsArr)
        {
            // Rounds half away from zero: the absolute value is scaled by 10^vsArr and rounded,
            // and the sign is put back at the end, so negative amounts round the same way as
            // positive ones.
            Double vdRet, ldDiv = Math.Pow(10, vsArr), ldSign;

            if (vdVal < 0)
                ldSign = -1.0;
            else
                ldSign = 1.0;

            // The added 0.000001 absorbs binary error just below a half. For example, 2.345 with
            // vsArr 2 scales to about 234.4999999, and adding 0.5000001 gives 235.0000009, which
            // floors to 235 and returns 2.35. For -2.345 the result is -2.35.
            vdRet = Math.Floor(Math.Abs(vdVal) * ldDiv + 0.000001 + 0.5) / (Double)ldDiv;
            return vdRet * ldSign;
        }

        /// <summary>
        /// Restituisce l'elenco delle offerte compattato
        /// </summary>
        /// <returns></returns>
        private List<OFFERTA_SCT> ElencoOfferteCompattato()
        {
            // Groups the valid traditional offers by vsCodice into new OFFERTA_SCT objects, so the
            // source records are never modified; an empty or all-invalid list gives an empty
            // result.
            Dictionary<short, OFFERTA_SCT> Coda = new Dictionary<short, OFFERTA_SCT>();
            foreach (OFFERTA_SCT ItemOfferta in _ElencoOfferte)
            {
                // Only records whose fcValid equals 86 count; every other value is skipped, here
                // and in the other offer and empties totals.
                if (ItemOfferta.fcValid == 86)
                {
                    short LiCodice = ItemOfferta.vsCodice;
                    if (Coda.ContainsKey(LiCodice))
                    {
                        // A repeated code adds its trigger count and amount to the first entry.
                        // For example, two records of code 7 with 1 trigger and -0.50 each become
                        // one entry with 2 triggers and -1.00.
                        Coda[LiCodice].vsNumeroScatti += ItemOfferta.vsNumeroScatti;
                        Coda[LiCodice].vdAmount += ItemOfferta.vdAmount;
                    }
                    else
                    {
                        // Description and effect code come from the first record seen for this
                        // code; later records with the same code only add to the counters.
                        OFFERTA_SCT TipoOfferta = new OFFERTA_SCT();
                        TipoOfferta.vsCodice = LiCodice;
                        TipoOfferta.acDesc = ItemOfferta.acDesc;
                        TipoOfferta.vsNumeroScatti = ItemOfferta.vsNumeroScatti;
                        TipoOfferta.vdAmount = ItemOfferta.vdAmount;
                        TipoOfferta.vsCodiceEffetto = ItemOfferta.vsCodiceEffetto;
                        Coda.Add(LiCodice, TipoOfferta);
                    }
                }
            }
            // The result has one element per distinct code; its order follows the dictionary's
            // enumeration, not any field of the offers.
            return new List<OFFERTA_SCT>(Coda.Values);
        }

        /// <summary>
        /// Restituisce l'elenco delle offerte mxn compattato
        /// </summary>
        /// <returns></returns>
        private List<OFFERTA_SCT> ElencoOfferteMxNCompattato()
        {
            // Same grouping as ElencoOfferteCompattato, restricted to offers with effect code 5
            // that are not delayed (vcScattoRitardato equal to 0).
            Dictionary<short, OFFERTA_SCT> Coda = new Dictionary<short, OFFERTA_SCT>();
            foreach (OFFERTA_SCT ItemOfferta in _ElencoOfferte)
            {
                // All three conditions must hold. A delayed effect-5 offer is excluded here but
                // still counted by ElencoOfferteCompattato.
                if (ItemOfferta.fcValid == 86
                    && ItemOfferta.vsCodiceEffetto == 5
                    && ItemOfferta.vcScattoRitardato == 0)
                {
                    short LiCodice = ItemOfferta.vsCodice;
                    if (Coda.ContainsKey(LiCodice))
                    {
                        Coda[LiCodice].vsNumeroScatti += ItemOfferta.vsNumeroScatti;
                        Coda[LiCodice].vdAmount += ItemOfferta.vdAmount;
                    }
                    else
                    {
                        OFFERTA_SCT TipoOfferta = new OFFERTA_SCT();
                        TipoOfferta.vsCodice = LiCodice;
                        TipoOfferta.acDesc = ItemOfferta.acDesc;
                        TipoOfferta.vsNumeroScatti = ItemOfferta.vsNumeroScatti;
                        TipoOfferta.vdAmount = ItemOfferta.vdAmount;
                        TipoOfferta.vsCodiceEffetto = ItemOfferta.vsCodiceEffetto;
                        Coda.Add(LiCodice, TipoOfferta);
                    }
                }
            }
            // Returns an empty list when no offer matches.
            return new List<OFFERTA_SCT>(Coda.Values);
        }

        /// <summary>
        /// Restituisce l'elenco degli articoli compattato
        /// </summary>
        /// <returns></returns>
        private List<Articolo> ElencoArticoliCompattato()
        {
            // Merges the valid article lines ('V') by trimmed PLU code into new Articolo objects.
            // Quantities, net prices and each discount or surcharge total are summed, so the
            // originals stay untouched.
            Dictionary<string, Articolo> Coda = new Dictionary<string, Articolo>();
            foreach (Articolo ItemArticolo in _ElencoArticoli)
            {
                if (ItemArticolo.Validita == 'V')
                {
                    // The key is trimmed, so codes that differ only by surrounding spaces merge.
                    // The merged object stores the trimmed code.
                    string LiCodice = ItemArticolo.CodicePlu.Trim();
                    if (Coda.ContainsKey(LiCodice))
                    {
                        Coda[LiCodice].Quantita += ItemArticolo.Quantita;
                        Coda[LiCodice].PrezzoNettoDiVendita += ItemArticolo.PrezzoNettoDiVendita;
                        // The unit price is recomputed from the running totals after each merge.
                        // For example, 2 pieces for 3.00 plus 1 piece for 1.50 gives 4.50 / 3 =
                        // 1.5. A total quantity of zero makes this a division by zero.
                        Coda[LiCodice].PrezzoEffettivoPlu = Math.Round(Coda[LiCodice].PrezzoNettoDiVendita / Coda[LiCodice].Quantita, 9);
                        // Each discount and surcharge total is accumulated and rounded to 9
                        // decimals at every step, which keeps floating-point noise out of the
                        // sums.
                        Coda[LiCodice].ValoreMaggiorazioniManuali = Math.Round(Coda[LiCodice].ValoreMaggiorazioniManuali + ItemArticolo.ValoreMaggiorazioniManuali, 9);
                        Coda[LiCodice].ValoreScontiMauali = Math.Round(Coda[LiCodice].ValoreScontiMauali + ItemArticolo.ValoreScontiMauali, 9);
                        Coda[LiCodice].ValoreTotaleScontiAlSubtotale = Math.Round(Coda[LiCodice].ValoreTotaleScontiAlSubtotale + ItemArticolo.ValoreTotaleScontiAlSubtotale, 9);
                        Coda[LiCodice].ValoreTotaleScontiAutomatici = Math.Round(Coda[LiCodice].ValoreTotaleScontiAutomatici + ItemArticolo.ValoreTotaleScontiAutomatici, 9);
                        Coda[LiCodice].ValoreTotaleScontiFidelity = Math.Round(Coda[LiCodice].ValoreTotaleScontiFidelity + ItemArticolo.ValoreTotaleScontiFidelity, 9);
                    }
                    else
                    {
                        // The first line for a code supplies the description and department
                        // fields. Later lines only add quantities and amounts.
                        Articolo TipoPlu = new Articolo();
                        TipoPlu.CodicePlu = LiCodice;
                        TipoPlu.Descrizione = ItemArticolo.Descrizione;
                        TipoPlu.Quantita = ItemArticolo.Quantita;
                        TipoPlu.Reparto = ItemArticolo.Reparto;
                        TipoPlu.DescrizioneReparto = ItemArticolo.DescrizioneReparto;
                        TipoPlu.PrezzoNettoDiVendita = ItemArticolo.PrezzoNettoDiVendita;
                        // Computed the same way as in the merge branch, so a single-line PLU gets
                        // net price divided by quantity, for example 2.40 / 2 = 1.2.
                        TipoPlu.PrezzoEffettivoPlu = Math.Round(TipoPlu.PrezzoNettoDiVendita / TipoPlu.Quantita, 9);
                        TipoPlu.Validita = ItemArticolo.Validita;
                        TipoPlu.ValoreMaggiorazioniManuali = ItemArticolo.ValoreMaggiorazioniManuali;
                        TipoPlu.ValoreScontiMauali = ItemArticolo.ValoreScontiMauali;
                        TipoPlu.ValoreTotaleScontiAlSubtotale = ItemArticolo.ValoreTotaleScontiAlSubtotale;
                        TipoPlu.ValoreTotaleScontiAutomatici = ItemArticolo.ValoreTotaleScontiAutomatici;
                        TipoPlu.ValoreTotaleScontiFidelity = ItemArticolo.ValoreTotaleScontiFidelity;
                        Coda.Add(LiCodice, TipoPlu);
                    }
                }
            }
            return new List<Articolo>(Coda.Values);
        }

        /// <summary>
        /// Per ogni reparto viene costruito un elenco di oggetti che rappresentano un compattamento 
        /// dei plu a read da scontrino
        /// </summary>
        /// <returns></returns>
        private List<Reparto> ElencoRepartiMovimentati()
        {
            // Builds one Reparto per trimmed department code from the valid article lines ('V').
            // It sums quantities, net value, the counts of manual discounts and surcharges, and
            // each discount value.
            Dictionary<string, Reparto> Coda = new Dictionary<string, Reparto>();
            foreach (Articolo ItemPlu in _ElencoArticoli)
            {
                if (ItemPlu.Validita == 'V')
                {
                    // Lines whose department codes differ only in surrounding spaces fall into the
                    // same department.
                    string LiCodice = ItemPlu.Reparto.Trim();
                    if (Coda.ContainsKey(LiCodice))
                    {
                        // Counts and quantities are summed as they are; the money fields are
                        // rounded to 9 decimals after each addition.
                        Coda[LiCodice].QuantitaArticoli += ItemPlu.Quantita;
                        Coda[LiCodice].ValoreNetto += ItemPlu.PrezzoNettoDiVendita;
                        Coda[LiCodice].NumeroMaggiorazioniManualiApplicate += ItemPlu.NumeroMaggiorazioniManualiApplicate;
                        Coda[LiCodice].NumScontiManualiApplicati += ItemPlu.NumScontiManualiApplicati;
                        Coda[LiCodice].ValoreMaggiorazioniManuali = Math.Round(Coda[LiCodice].ValoreMaggiorazioniManuali + ItemPlu.ValoreMaggiorazioniManuali, 9);
                        Coda[LiCodice].ValoreScontiMauali = Math.Round(Coda[LiCodice].ValoreScontiMauali + ItemPlu.ValoreScontiMauali, 9);
                        Coda[LiCodice].ValoreTotaleScontiAutomatici = Math.Round(Coda[LiCodice].ValoreTotaleScontiAutomatici + ItemPlu.ValoreTotaleScontiAutomatici, 9);
                        Coda[LiCodice].ValoreTotaleScontiFidelity = Math.Round(Coda[LiCodice].ValoreTotaleScontiFidelity + ItemPlu.ValoreTotaleScontiFidelity, 9);
                        Coda[LiCodice].ValoreTotaleScontiAlSubtotale = Math.Round(Coda[LiCodice].ValoreTotaleScontiAlSubtotale + ItemPlu.ValoreTotaleScontiAlSubtotale, 9);
                    }
                    else
                    {
                        // The department description is taken from the first valid article seen in
                        // that department.
                        Reparto TipoRep = new Reparto();
                        TipoRep.Codice = LiCodice;
                        TipoRep.Descrizione = ItemPlu.DescrizioneReparto;
                        TipoRep.QuantitaArticoli = ItemPlu.Quantita;
                        TipoRep.ValoreNetto = ItemPlu.PrezzoNettoDiVendita;
                        TipoRep.NumeroMaggiorazioniManualiApplicate = ItemPlu.NumeroMaggiorazioniManualiApplicate;
                        TipoRep.NumScontiManualiApplicati = ItemPlu.NumScontiManualiApplicati;
                        TipoRep.ValoreMaggiorazioniManuali = ItemPlu.ValoreMaggiorazioniManuali;
                        TipoRep.ValoreScontiMauali = ItemPlu.ValoreScontiMauali;
                        TipoRep.ValoreTotaleScontiAutomatici = ItemPlu.ValoreTotaleScontiAutomatici;
                        TipoRep.ValoreTotaleScontiFidelity = ItemPlu.ValoreTotaleScontiFidelity;
                        TipoRep.ValoreTotaleScontiAlSubtotale = ItemPlu.ValoreTotaleScontiAlSubtotale;
                        Coda.Add(LiCodice, TipoRep);
                    }
                }
            }
            return new List<Reparto>(Coda.Values);
        }

        /// <summary>
        /// Contatore plu venduti
        /// </summary>
        /// <returns></returns>
        private int contaPlu()
        {
            // Counts pieces sold over valid article lines only; returns are not subtracted here.
            int Num_pezzi = 0;
            foreach (Articolo ItemArticolo in _ElencoArticoli)
            {
                if (ItemArticolo.Validita == 'V')
                {
                    // Each line's quantity goes through Convert.ToInt32 separately, so any
                    // fractional part is rounded on that line rather than on the final sum.
                    Num_pezzi += Convert.ToInt32(ItemArticolo.Quantita);
                }
            }
            return Num_pezzi;
        }

        /// <summary>
        /// Calcora il totale degli articoli
        /// </summary>
        /// <returns></returns>
        private Double TotaleArticoli()
        {
            // Sums the net sale price of valid article lines. VerificaTrailer uses this as the
            // starting point of the trailer total.
            Double Importo = 0;
            foreach (Articolo ItemArticolo in _ElencoArticoli)
            {
                if (ItemArticolo.Validita == 'V')
                {
                    Importo += ItemArticolo.PrezzoNettoDiVendita;
                }
            }
            // Rounding only once at the end trims accumulated binary error to 9 decimals.
            Importo = Math.Round(Importo, 9);
            return Importo;
        }

        /// <summary>
        /// Calcora il totale degli articoli lordo
        /// </summary>
        /// <returns></returns>
        private Double TotaleArticoliLordo()
        {
            // Gross total of the valid lines: the unit amount VdAmount is multiplied by quantity,
            // and the running sum is rounded to 9 decimals at each step. InfoCassettoTrailer uses
            // it as the ITEM amount.
            Double Importo = 0;
            foreach (Articolo ItemArticolo in _ElencoArticoli)
            {
                if (ItemArticolo.Validita == 'V')
                {
                    // For example, a line with VdAmount 1.20 and quantity 3 adds 3.60.
                    Importo = Math.Round(Importo + ItemArticolo.VdAmount * ItemArticolo.Quantita, 9);
                }
            }
            return Importo;
        }

        /// <summary>
        /// Somma i valori assolui dei resi
        /// </summary>
        /// <returns></returns>
        private Double TotaleResi()
        {
            // Sums price times quantity over valid returns ('V'). VerificaTrailer subtracts the
            // result from the article total, so the value is added here exactly as price and
            // quantity give it.
            Double Importo = 0;
            foreach (Reso ItemReso in _ElencoResi)
            {
                if (ItemReso.Validita == 'V')
                {
                    // For example, a return of 2 pieces at 1.75 adds 3.50.
                    Importo += ItemReso.Prezzo * ItemReso.Quantita;
                }
            }
            Importo = Math.Round(Importo, 9);
            return Importo;
        }

        /// <summary>
        /// Somma i valori assolui dei vuoti
        /// </summary>
        /// <returns></returns>
        private Double TotaleVuoti()
        {
            // Sums the preset value of valid empties. VerificaTrailer adds this to the trailer
            // total.
            Double Importo = 0;
            foreach (VUOTI_SCT ItemVuoto in _ElencoVuoti)
            {
                if (ItemVuoto.fcValid == 86)
                {
                    // Only vdPreset is used; any quantity the record may have is not applied.
                    Importo += ItemVuoto.vdPreset;
                }
            }
            Importo = Math.Round(Importo,9);
            return Importo;
        }

        /// <summary>
        /// Calcola il totale delle offerte monetarie
        /// </summary>
        /// <returns></returns>
        public Double TotaleOfferteMonetarie()
        {
            // Adds the legacy offers and the E2 promotions in decimal and rounds to 9 decimals
            // before converting back to double. For example, legacy -1.00 plus E2 -0.70 gives
            // -1.70.
            return (Double)Math.Round(TotaleOfferteMonetarieLegacy()+TotaleOfferteMonetarieEvoPromo(),9);
        }

        /// <summary>
        /// Calcola il totale delle offerte monetarie legacy
        /// </summary>
        /// <returns></returns>
        private decimal TotaleOfferteMonetarieLegacy()
        {
            // Sums the amounts of legacy offers that are valid, not delayed, and have one of the
            // listed effect codes. The amounts are converted to decimal so the sum does not pick
            // up binary rounding.
            decimal Importo = 0;
            foreach (OFFERTA_SCT ItemOfferta in _ElencoOfferte)
            {
                if (ItemOfferta.fcValid == 86)
                {
                    // Delayed offers (non-zero vcScattoRitardato) are left out whatever their
                    // effect code.
                    if (ItemOfferta.vcScattoRitardato == 0)
                    {
                        // Only effect codes 1–5, 10–12, 20, 21 and 31 contribute; every other code
                        // adds nothing to the total.
                        if (ItemOfferta.vsCodiceEffetto == 1
                            || ItemOfferta.vsCodiceEffetto == 2
                            || ItemOfferta.vsCodiceEffetto == 3
                            || ItemOfferta.vsCodiceEffetto == 4
                            || ItemOfferta.vsCodiceEffetto == 5
                            || ItemOfferta.vsCodiceEffetto == 10
                            || ItemOfferta.vsCodiceEffetto == 11
                            || ItemOfferta.vsCodiceEffetto == 12
                            || ItemOfferta.vsCodiceEffetto == 20
                            || ItemOfferta.vsCodiceEffetto == 21
                            || ItemOfferta.vsCodiceEffetto == 31)
                        {
                            Importo += (decimal)ItemOfferta.vdAmount;
                        }
                    }
                }
            }
            return Importo;
        }

        /// <summary>
        /// Calcola il totale delle offerte e2
        /// </summary>
        /// <returns></returns>
        private decimal TotaleOfferteMonetarieEvoPromo()
        {
            // Sums Valore of the E2 promotion records with indexPacchetto equal to 1 and returns
            // the sum with its sign flipped. Records with any other index are ignored.
            decimal Importo = 0;
            foreach (InfoEvoPromo ItemEvoPromo in _ElencoEvoPromo)
            {
                // Only package index 1 is read, so each promotion package contributes just that
                // record.
                if (ItemEvoPromo.indexPacchetto == 1)
                {
                    switch (ItemEvoPromo.Tipo)
                    {
                        // Types 1000, 1111 and 1112 are skipped.
                        case 1000:
                        case 1111:
                        case 1112:
                            break;
                        // Types 13–16 share the default branch, so they are added just like any
                        // type not excluded above.
                        case 13:
                        case 14:
                        case 15:
                        case 16:
                        default:
                            Importo += (decimal)ItemEvoPromo.Valore;
                            break;
                    }
                }
            }
            // Negation turns the summed values into the opposite sign. For example, values 0.50
            // and 1.20 return -1.70.
            return Importo*-1;
        }

        /// <summary>
        /// Calcola il totale delle offerte monetarie non contate in TotaleOfferteMonetarie
        /// perchè non incidenti
        /// </summary>
        /// <returns></returns>
        public Double TotaleModificatori()
        {
            // Sums vdResult over valid manual modifiers; VerificaTrailer adds this total together
            // with the offers when discounts are considered.
            Double Importo = 0;
            foreach (MODIFIER_SCT ItemModificatore in _ElencoModificatori)
            {
                if (ItemModificatore.fcValid == 86)
                {
                    // The running sum is rounded to 2 decimals after every addition with
                    // Math.Round's default midpoint rule (to even), so 0.125 becomes 0.12. The
                    // final 9-decimal rounding therefore changes nothing further.
                    Importo = Math.Round(Importo + ItemModificatore.vdResult, 2);
                }
            }
            Importo = Math.Round(Importo, 9);
            return Importo;
        }

        /// <summary>
        /// Emula i comandi provenienti dal vecchio SCT cassetto
        /// </summary>
        private void InfoCassettoTrailer()
        {
            // Appends drawer entries chosen by the header's transaction tag. Any tag other than
            // the three handled cases adds nothing.
            InfoCassetto GestCassettoTrailer = new InfoCassetto();
            // Ordinary and no-goods receipts share one branch; the receipt-return tag has its own
            // branch.
            switch (HeaderScontrino.vcTranstag)
            {
                case SCT_ORDINARIO:
                case SCT_NO_MERCE:
                    // A voided receipt produces a single full-reversal entry for quantity 1,
                    // carrying the trailer total plus VAT.
                    if (HeaderScontrino.fcValid == STATO_ANNULLATO)
                    {
                        // Annullo scontrino
                        GestCassettoTrailer.TagCassetto[0] = CassCDV.STORNO_COMPLETO;
                        GestCassettoTrailer.QuantitaCassetto = 1.0;
                        GestCassettoTrailer.AmmontareCassetto = TrailerScontrino.vdTotal + TrailerScontrino.vdIva;
                        AddTagCassetto(GestCassettoTrailer);
                    }
                    else
                    {
                        // A sale that is not voided produces an ITEM entry carrying the gross
                        // article total; QuantitaCassetto is left as the new InfoCassetto has it.
                        GestCassettoTrailer.TagCassetto[0] = CassCDV.ITEM;

                        // Totale calcolato a partire dagli articoli non privati dell' iva
                        GestCassettoTrailer.AmmontareCassetto = TotaleArticoliLordo();
                        AddTagCassetto(GestCassettoTrailer);

                        // Gestisce il resto
                        if (TrailerScontrino.vdChange > 0.0001)
                        {
                            // The 0.0001 threshold treats zero or float noise as no change, so the
                            // extra entry appears only for real change.
                            InfoCassetto GestCassettoTrailerResto = new InfoCassetto();
                            GestCassettoTrailerResto.TagCassetto[0] = CassCDV.TOTAL;
                            GestCassettoTrailerResto.CodiceTag[0] =  CassCDV.TOTAL3;
                            GestCassettoTrailerResto.ConversioneCassetto = 1.0;
                            // On a sale the change is stored as a negative amount, for example
                            // 2.50 of change becomes -2.50.
                            GestCassettoTrailerResto.AmmontareCassetto = (-1) * TrailerScontrino.vdChange;
                            AddTagCassetto(GestCassettoTrailerResto);
                        }

                    }
                    break;

                // A receipt return produces a correction entry for quantity 1, carrying the
                // trailer total plus VAT.
                case SCT_RECEIPT_RETURN:
                    GestCassettoTrailer.TagCassetto[0] = CassCDV.SKIMM_CORR;
                    GestCassettoTrailer.AmmontareCassetto = TrailerScontrino.vdIva + TrailerScontrino.vdTotal;
                    GestCassettoTrailer.CodiceTag[0] = CassCDV.SKIMM_CORR2;
                    GestCassettoTrailer.QuantitaCassetto = 1.0;
                    AddTagCassetto(GestCassettoTrailer);

                    // Gestisce il resto
                    if (TrailerScontrino.vdChange > 0.0001)
                    {
                        // Same change test as for sales, but here the change amount keeps its
                        // positive sign.
                        InfoCassetto GestCassettoTrailerResto = new InfoCassetto();
                        GestCassettoTrailerResto.TagCassetto[0] = CassCDV.TOTAL;
                        GestCassettoTrailerResto.CodiceTag[0] = CassCDV.TOTAL3;
                        GestCassettoTrailerResto.ConversioneCassetto = 1.0;
                        GestCassettoTrailerResto.AmmontareCassetto = TrailerScontrino.vdChange;
                        AddTagCassetto(GestCassettoTrailerResto);
                    }
                    break;
            }
        }

        /// <summary>
        /// Verifica i campi del trailer
        /// </summary>
        /// <param name="ConsideraSconti"></param>
        private void VerificaTrailer(Boolean ConsideraSconti)
        {
            // Any exception inside is caught and discarded, so the caller gets no signal and the
            // trailer keeps whatever fields were set before the failure. The drawer step at the
            // end runs on every call, whether or not the trailer was rebuilt.
            try
            {
                // The trailer is rebuilt only if it is not already marked valid, so a trailer read
                // as valid keeps its own totals and date.
                if (_TrailerScontrino.fcValid != 86)
                {
                    // The trailer is marked valid before the totals are computed, so a second call
                    // skips the rebuild even if this one fails partway.
                    _TrailerScontrino.fcValid = 86;
                    _TrailerScontrino.vulContPezzi = (uint)contaPlu();
                    // The base total is articles minus returns plus empties, for example 10.00 -
                    // 2.00 + 0.50 = 8.50.
                    _TrailerScontrino.vdTotal = TotaleArticoli() - TotaleResi() + TotaleVuoti();

                    if (_TrailerScontrino.ProgressivoNelloScontrino == 0)
                    {
                        // A progressive of 0 is replaced with -99.
                        _TrailerScontrino.ProgressivoNelloScontrino = -99;
                    }

                    // With discounts on, offers and modifiers are added to the base. For example,
                    // 8.50 + (-1.00) + (-0.20) = 7.30.
                    if (ConsideraSconti)
                    {
                        _TrailerScontrino.vdTotal += TotaleOfferteMonetarie();
                        _TrailerScontrino.vdTotal += TotaleModificatori();
                    }
                    // The trailer takes its date and time from the last payment in the list; with
                    // no payments it falls back to the header's timestamp.
                    if (_ElencoPagamenti.Count > 0)
                    {
                        _TrailerScontrino.vcDay = _ElencoPagamenti[_ElencoPagamenti.Count - 1].vcDay;
                        _TrailerScontrino.vcMonth = _ElencoPagamenti[_ElencoPagamenti.Count - 1].vcMonth;
                        _TrailerScontrino.vcYear = _ElencoPagamenti[_ElencoPagamenti.Count - 1].vcYear;
                        _TrailerScontrino.vcHour = _ElencoPagamenti[_ElencoPagamenti.Count - 1].vcHour;
                        _TrailerScontrino.vcMinute = _ElencoPagamenti[_ElencoPagamenti.Count - 1].vcMin;
                        _TrailerScontrino.vcSecond = _ElencoPagamenti[_ElencoPagamenti.Count - 1].vcSec;
                    }
                    else
                    {
                        _TrailerScontrino.vcDay = _HeaderScontrino.vcDay;
                        _TrailerScontrino.vcMonth = _HeaderScontrino.vcMonth;
                        _TrailerScontrino.vcYear = _HeaderScontrino.vcYear;
                        _TrailerScontrino.vcHour = _HeaderScontrino.vcHour;
                        _TrailerScontrino.vcMinute = _HeaderScontrino.vcMinute;
                        _TrailerScontrino.vcSecond = _HeaderScontrino.vcSecond;
                    }
                }
                // Parte da usare poi per emulare il vecchio SCT cassetto
                InfoCassettoTrailer();
            }
            catch
            { }
        }

        /// <summary>
        /// Attribuisce il codice interno ai plu
        /// </summary>
        public void AttribuisciCodiceInternoAiPlu()
        {
            // For each BAP record of type 300, copies its internal code and EAN fields onto
            // earlier articles and returns with the same code. Any exception, such as a record
            // with too few fields, is swallowed and stops the remaining records from being
            // processed.
            try
            {
                // BAP records are handled in list order, and a line that already has an internal
                // code is never overwritten. So each line gets its values from the first matching
                // type-300 record after it.
                for (int i = 0; i < ElencoBAPDATA2.Count; i++)
                {
                    InfoBAPDATA2 GestBapInfo2 = ElencoBAPDATA2[i];

                    // Trovato bap con evento 300
                    if (GestBapInfo2.vusTipo == 300)
                    {
                        // The data is split on '!'. Pieces 1 to 4 are used and piece 0 is ignored;
                        // for "a!B!C!D!E" the code is B, the internal code is C, the EAN type is
                        // D, and the exact EAN is E.
                        string[] Pezzi = GestBapInfo2.stringaDati.Split(Convert.ToChar("!"));

                        // A string with fewer than five pieces throws IndexOutOfRangeException
                        // here, which the outer catch swallows.
                        string codice = Pezzi[1];
                        string codicePulito = Pezzi[2];
                        string tipoParte2 = Pezzi[3];
                        string tipoEsatto = Pezzi[4];

                        // The loop stops at the first article whose progressive exceeds the BAP's,
                        // which only works if articles are ordered by progressive.
                        for (int y = 0; y < ElencoArticoli.Count; y++)
                        {
                            Articolo Plu = ElencoArticoli[y];
                            // Only lines strictly before the BAP record can match. An article with
                            // the same progressive is neither matched nor a reason to stop.
                            if (Plu.ProgressivoNelloScontrino > GestBapInfo2.ProgressivoNelloScontrino)
                            {
                                break;
                            }
                            else if (Plu.ProgressivoNelloScontrino < GestBapInfo2.ProgressivoNelloScontrino
                                && Plu.CodicePlu == codice)
                            {
                                // The PLU code is compared exactly, without trimming, unlike the
                                // compaction methods above.
                                if (string.IsNullOrEmpty(Plu.CodiceInterno))
                                {
                                    Plu.CodiceInterno = codicePulito;
                                    Plu.TipoEAN = tipoParte2;
                                    Plu.EANIdentificato = tipoEsatto;
                                }
                            }
                        }

                        // Returns get the same treatment, matched on Reso.Codice and subject to
                        // the same ordering assumption.
                        for (int y = 0; y < ElencoResi.Count; y++)
                        {
                            Reso Reso = ElencoResi[y];
                            // The scan stops at the first return after the BAP record, as with
                            // articles.
                            if (Reso.ProgressivoNelloScontrino > GestBapInfo2.ProgressivoNelloScontrino)
                            {
                                break;
                            }
                            else if (Reso.ProgressivoNelloScontrino < GestBapInfo2.ProgressivoNelloScontrino
                                && Reso.Codice == codice)
                            {
                                if (string.IsNullOrEmpty(Reso.CodiceInterno))
                                {
                                    Reso.CodiceInterno = codicePulito;
                                    Reso.TipoEAN = tipoParte2;
                                    Reso.EANIdentificato = tipoEsatto;
                                }
                            }
                        }
                    }
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Finalizzazione dello scontrino
        /// </summary>
        public int FinalizzaScontrino()
        {
            // A result of 0 means every spreading step succeeded. A non-zero code stops the later
            // spreading steps and is returned to the caller.
            int retCode = 0;
            // Entra nel caso di scontrino di vendita
            if (HeaderScontrino.vcTranstag == 1
                || HeaderScontrino.vcTranstag == 7)
            {
                // The trailer totals are computed, with discounts, from the lists before any
                // spreading step runs.
                VerificaTrailer(true);
                AttribuisciCodiceInternoAiPlu();
                // The steps run in a fixed order: offers, then modifiers, then E2 promotions. Each
                // one runs only if the previous one returned 0.
                retCode = SpalmaOfferte();
                if (retCode == 0)
                {
                    retCode = SpalmaModificatori();
                }
                if (retCode == 0)
                {
                    retCode = SpalmaEvoPromo();
                }
                if (retCode == 0)
                {
                    // The cent adjustment runs only when all three spreading steps returned 0.
                    AppioppaCentesimo();
                }
                // VAT is recalculated in the sale branch even when a spreading step failed, and
                // the result replaces the recalculated rates list.
                _ElencoAliquoteRicalcolate = this.RicalcolaIVA();
            }
            else //Entra nel caso di qualsiasi altro documento
            {
                // Receipts with any other tag only get the trailer check without discounts, so
                // retCode stays 0.
                VerificaTrailer(false);
            }
            // Returns 0 unless a spreading step in the sale branch returned a non-zero code.
            return retCode;
        }
    }
}
