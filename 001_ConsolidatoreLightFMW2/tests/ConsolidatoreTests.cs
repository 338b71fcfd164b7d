/*
 * Feeds byte streams built with the Dc helpers to ElaboratoreDataDC.ConsDC, then checks the
 * consolidated receipts, counters, per-rate totals, searches, drawer tags and error lists it
 * exposes. Each case lays out records in stream order (header, lines, modifiers, offers,
 * promotions, tenders, VAT, trailer), consolidates them through Cons or One, and reads the
 * resulting ScontrinoWithFRW2 views. Cons asserts the result code before anything else, so a case
 * expecting another outcome passes that code explicitly.
 */
using System;
using System.IO;
using System.Linq;
using ConsolidatoreLightFMW2;
using LibUtilitySct;
using Newtonsoft.Json;
using Xunit;
using static Dc;
using R = ConsolidatoreLightFMW2.ElaboratoreDataDC.RisultatiConsolidatore;

public class ConsolidatoreTests
{
    /// <summary>
    /// Asserts the ConsDC result first, STORE_ENDDC unless told otherwise, so a stream that stops
    /// early fails here rather than in a later, less clear assertion.
    /// </summary>
    static ElaboratoreDataDC Cons(byte[] data, R expected = R.STORE_ENDDC)
    {
        var dc = new ElaboratoreDataDC();
        Assert.Equal(expected, dc.ConsDC(data));
        return dc;
    }
    /// <summary>
    /// Single throws unless the stream yields exactly one receipt, so One also checks that no
    /// record was split off into a second receipt.
    /// </summary>
    static ScontrinoWithFRW2 One(params byte[][] records) => Cons(Cat(records)).ElencoScontrini.Single();
    /// <summary>
    /// Rounding to two decimals lets spread discounts, which leave long double tails, compare
    /// exactly with literals such as 2.08.
    /// </summary>
    static double[] Nets(ScontrinoWithFRW2 s) => s.ElencoArticoli.Select(a => Math.Round(a.PrezzoNettoDiVendita, 2)).ToArray();

    [Theory]
    [InlineData("dc header")] [InlineData("marker")] [InlineData("packed")] [InlineData("bare")] [InlineData("file")]
    public void ConsDC_consolidates_each_file_form(string form)
    {
        // Five layouts: a 48-byte DC header before a framed block, the -1 marker before a framed
        // block, the marker before a compressed block, bare records with no framing, and a DC
        // header with two framed sales (101 and 102) that is then read from disk.
        var data = form == "dc header" ? Cat(DcHeader(), Frame(Sale())) : form == "marker" ? Cat(Marker, Frame(Sale()))
            : form == "packed" ? Cat(Marker, Packed(Sale())) : form == "bare" ? Sale() : Cat(DcHeader(), Frame(Sale()), Frame(Sale(102)));
        var dc = new ElaboratoreDataDC();
        if (form == "file")
        {
            string path = Path.GetTempFileName();
            File.WriteAllBytes(path, data);
            Assert.Equal(R.STORE_ENDDC, dc.ConsDC(path));
            File.Delete(path);
        }
        else Assert.Equal(R.STORE_ENDDC, dc.ConsDC(data));
        // Only the file form holds two sales, so every total below is scaled by n.
        int n = form == "file" ? 2 : 1;
        Assert.Equal(n, dc.ElencoScontrini.Count);
        var s = dc.ElencoScontrini[0];
        Assert.Equal(101, s.HeaderScontrino.vulScontrino);
        Assert.Equal(new DateTime(2026, 12, 15, 9, 5, 0), s.DataOraInizioScontrino);
        Assert.Equal(new[] { 2.5, 12.2 }, Nets(s));
        Assert.Equal("CONTANTI", new string(s.ElencoPagamenti[0].acDesc).TrimEnd('\0'));
        Assert.Equal(new[] { 4.0, 22.0 }, s.ElencoAliquoteRicalcolate.Select(v => v.vdAliquota));
        Assert.Equal(2 * n, dc.ContatoreArticoli);
        // 14.7 is 2.5 + 12.2 per sale, compared to nine decimals because it is a double sum.
        Assert.Equal(14.7 * n, dc.ValoreVenduto, 9);
        // Both sales add into the same two rate entries, so dividing Lordo by n gives one sale's
        // share; in the file form the 22 rate holds 24.4, and 24.4 / 2 = 12.2.
        Assert.Equal(new[] { Tuple.Create(4.0, 2.5), Tuple.Create(22.0, 12.2) }, dc.ElencoAliquoteMovimentate.Select(a => Tuple.Create(a.Aliquota, a.Lordo / n)));
        Assert.Equal(0, dc.ContatoreErrori);
        Assert.Empty(dc.ElencoScontriniConSquadrature);
        Assert.Equal("", dc.LogMessages);
    }

    [Fact]
    public void CercaScontrino_finds_a_valid_sale_by_fiscal_number()
    {
        // The third receipt reuses fiscal number 101, opens at minute 40 and totals 1, so lookups
        // can tell it apart from the first 101, which totals 14.7.
        var dc = Cons(Cat(Sale(101), Sale(102), Cat(Header(101, min: 40), Plu("8003", 1, 4), Tender(1), Trailer(1, 1))));
        ScontrinoWithFRW2 s; string msg;
        // With the flag false the first 101 is returned; with it true the one totalling 1 is
        // returned, as the asserted totals show.
        Assert.Equal(0, dc.CercaScontrino(101, false, out s, out msg));
        Assert.Equal(14.7, s.TotaleScontrino);
        Assert.Equal(0, dc.CercaScontrino(101, true, out s, out msg));
        Assert.Equal(1, s.TotaleScontrino);
        Assert.Equal(-1, dc.CercaScontrino(999, false, out s, out msg));
        Assert.Equal("Scontrino non trovato", msg);
        var at = new DateTime(2026, 12, 15, 9, 40, 0);
        // At 9:40 the opening-time search matches only the 101 opened at minute 40; 102 opens at
        // 9:05, so it is found when the time is ignored and missed when the opening time must
        // match.
        Assert.Equal(0, dc.CercaScontrino(101, at, ElaboratoreDataDC.TipoRicercaOrarioScontrino.OrarioAperturaScontrino, false, out s, out msg));
        Assert.Equal(1, s.TotaleScontrino);
        Assert.Equal(0, dc.CercaScontrino(102, at, ElaboratoreDataDC.TipoRicercaOrarioScontrino.OrarioNonRichiesto, false, out s, out msg));
        Assert.Equal(-1, dc.CercaScontrino(102, at, ElaboratoreDataDC.TipoRicercaOrarioScontrino.OrarioAperturaScontrino, false, out s, out msg));
    }

    [Fact]
    public void Consolidated_views_merge_lines_offers_departments_and_evo_packets()
    {
        // 8001 appears twice and offer 7 twice, so the consolidated views merge them: quantity 2
        // and net 5.0 for 8001, two triggers on one offer, and departments "10" and "20". The two
        // P1 promotion records (index 1 and 2) become one entry linked to 8001 and 8002.
        var s = One(Header(101), Plu("8001", 2.5, 4), Plu("8002", 12.2, 22, rep: "20"), Plu("8001", 2.5, 4), Offer(7, 9, 0), Offer(7, 9, 0),
            EvoPromo("P1", 1, 1111, 0, "a_8001!"), EvoPromo("P1", 2, 1111, 0, "a_8002!"), Tender(17.2), Trailer(17.2, 3));
        Articolo a; OFFERTA_SCT o; Reparto r; string msg;
        Assert.Equal(0, s.ArticoloConsolidato("8001", out a, out msg));
        Assert.Equal(Tuple.Create(2.0, 5.0, 2.5), Tuple.Create(a.Quantita, a.PrezzoNettoDiVendita, a.PrezzoEffettivoPlu));
        Assert.Equal(0, s.OffertaConsolidata(7, out o, out msg));
        Assert.Equal(2, o.vsNumeroScatti);
        Assert.Equal(0, s.RepartoConsolidato("10", out r, out msg));
        Assert.Equal(Tuple.Create(2.0, 5.0), Tuple.Create(r.QuantitaArticoli, r.ValoreNetto));
        Assert.Equal(a.DescrizioneReparto, r.Descrizione);
        Assert.Equal(new[] { "8001", "8002" }, s.ElencoArticoliCompatto.Select(x => x.CodicePlu));
        Assert.Equal(2, s.ElencoArticoliCompatto[0].Quantita);
        Assert.Equal(a.DescrizioneReparto, s.ElencoArticoliCompatto[0].DescrizioneReparto);
        Assert.Single(s.ElencoOfferteCompatto);
        Assert.Equal(new[] { "10", "20" }, s.ElencoReparti.Select(x => x.Codice));
        var evo = s.ElencoEvoPromoAccorpate.Single();
        Assert.Equal(new[] { "8001", "8002" }, evo.CodiciEanCollegati);
        // Three line records of one piece each; the total 17.2 is 2.5 + 12.2 + 2.5, as the
        // zero-amount offers change no price.
        Assert.Equal(3, s.ContatorePezzi);
        Assert.Equal(17.2, s.ValoreTotaleArticoli, 9);
        Assert.Equal(17.2, s.TotaleScontrino);
    }

    [Fact]
    public void A_receipt_round_trips_through_json()
    {
        var s = One(Sale());
        // ScontrinoWithFRW2.Equals casts its argument, so the writer compares references when it checks for loops.
        var json = JsonConvert.SerializeObject(s, new JsonSerializerSettings { EqualityComparer = new SameObject() });
        // Reading the JSON back must rebuild the NUL-padded char arrays, the line list and the end
        // time, which the checks below compare with the original.
        var back = JsonConvert.DeserializeObject<ScontrinoWithFRW2>(json);
        Assert.Equal(101, back.HeaderScontrino.vulScontrino);
        Assert.Equal(new[] { "8001", "8002" }, back.ElencoArticoli.Select(x => x.CodicePlu));
        Assert.Equal(Nets(s), Nets(back));
        Assert.Equal("CONTANTI", new string(back.ElencoPagamenti[0].acDesc).TrimEnd('\0'));
        Assert.Equal(14.7, back.TotaleScontrino);
        Assert.Equal(s.DataOraFineScontrino, back.DataOraFineScontrino);
    }

    [Fact]
    public void An_offer_and_a_subtotal_discount_spread_over_both_articles()
    {
        // The tender 12.23 is 14.70 less the 1.47 offer and the 1.00 subtotal discount.
        var s = One(Header(101), Plu("8001", 2.5, 4), Plu("8002", 12.2, 22), Offer(7, 1, -1.47),
            Modifier(11, -1.0), Tender(12.23), Vat(4, 2.5), Vat(22, 12.2), Trailer(12.23, 2));
        // 2.50 − 0.42 = 2.08 and 12.20 − 2.05 = 10.15, the discounts split as the comment below
        // traces.
        Assert.Equal(new[] { 2.08, 10.15 }, Nets(s));
        Assert.Empty(s.ElencoErrori);
        // Offer 1.47 in proportion to 2.50 and 12.20 (0.25, 1.22), then the 1.00 discount in proportion to the net prices (0.17, 0.83).
        Assert.Equal(new[] { 0.42, 2.05 }, s.ElencoArticoli.Select(a => Math.Round(a.ValoreTotaleScontiAlSubtotale, 2)));
    }

    [Fact]
    public void Offers_are_spread_over_valid_lines_only_and_a_shortfall_is_reported()
    {
        // A percentage offer linked to no line falls back to all lines: the voided line in front takes no share.
        var voided = Plu("8002", 12.2, 22); voided[2] = (byte)'A';
        // Overwriting the third byte sets the validity flag written by Rec to 'A'. The whole −1.00
        // falls on 8001 (2.50 → 1.50) and the voided 12.20 keeps its price.
        var s = One(Header(101), voided, Plu("8001", 2.5, 4), Offer(7, 10, -1), Tender(1.5), Trailer(1.5, 1));
        Assert.Equal(new[] { 12.2, 1.5 }, Nets(s));
        // A subtotal discount with no valid line to take it is not spread, and that is reported.
        s = One(Header(101), voided, Offer(7, 1, -1), Tender(0), Trailer(0, 0));
        Assert.Contains(s.ElencoErrori, e => e.StartsWith("SpalmaOfferteSubtotale - Non tutti gli sconti"));
    }

    [Fact]
    public void An_amount_offer_that_falls_back_counts_every_eligible_piece_as_discounted()
    {
        // Offer 7 of 0.90 reaches only the first line, which it would take below zero, so the fallback spreads it over both lines of 3 pieces.
        var s = One(Header(101), Plu("8001", 0.2, 22, offAmt: 7, qty: 3), Plu("8002", 2.0, 22, offAmt: 7, qty: 3), Offer(7, 11, -0.9),
            Tender(5.7), Trailer(5.7, 6));
        // Both lines hold 3 pieces, so the gross is 0.60 and 6.00 of 6.60; 0.90 × 0.60 / 6.60 ≈
        // 0.08 gives 0.60 − 0.08 = 0.52, and 0.90 × 6.00 / 6.60 ≈ 0.82 gives 6.00 − 0.82 = 5.18.
        Assert.Equal(new[] { 0.52, 5.18 }, Nets(s));
        Assert.Equal(new[] { 3.0, 3.0 }, s.ElencoArticoli.Select(a => a.QuantitaScontata));
    }

    [Fact]
    public void A_manual_modifier_goes_to_the_article_it_is_linked_to()
    {
        // The first PLU points at the modifier that follows it (offset 96 + 152 from the header).
        var s = One(Header(101), Plu("8001", 2.5, 4, link: 248), Modifier(12, -0.5), Plu("8002", 12.2, 22), Tender(14.2), Trailer(14.2, 2));
        // The −0.50 lands only on 8001 (2.50 → 2.00), and the modifier's byte-offset link is
        // resolved to that article's progressive number, 1.
        Assert.Equal(new[] { 2.0, 12.2 }, Nets(s));
        Assert.Equal(1u, s.ElencoModificatori[0].vulPrevItemPointer);
        Assert.Empty(s.ElencoErrori);
    }

    [Fact]
    public void Linked_modifier_chains_are_followed_from_the_start_of_their_receipt()
    {
        // A return after a sale: the first surcharge points at the second, 338 bytes into the return receipt.
        var dc = Cons(Cat(Sale(101), Header(102, transtag: 7), Plu("8001", 2.5, 4, link: 248, tag: 4), Modifier(2, 0.3, next: 338),
            Modifier(2, 0.2), Tender(-3), Trailer(-3, 1)));
        var r = dc.ElencoScontrini.Last();
        Assert.Equal(new[] { 1u, 1u }, r.ElencoModificatori.Select(m => m.vulPrevItemPointer));
        Assert.Equal(-0.5, r.ElencoResi.Single().ValoreMaggiorazioniManuali, 9);
        // A sale with a linked document after a training receipt: its modifier is not shifted past the linked document.
        dc = Cons(Cat(Header(101, transtag: 21), Plu("8001", 2.5, 4), Tender(2.5), Trailer(2.5, 1),
            Header(102), LinkedDoc(), Plu("8001", 2.5, 4, link: 286), Modifier(12, -0.5), Tender(2), Trailer(2, 1)));
        var s = dc.ElencoScontrini.Last();
        Assert.Equal(new[] { 2.0 }, Nets(s));
        Assert.Equal(s.ElencoArticoli[0].ProgressivoNelloScontrino, (int)s.ElencoModificatori.Single().vulPrevItemPointer);
    }

    [Fact]
    public void A_voided_receipt_books_a_full_void_and_is_not_sold()
    {
        // A header flagged 'A' voids the whole receipt: its 2.50 is booked under drawer tag 'A',
        // while the sold totals and the fiscal-number search ignore it.
        var dc = Cons(Cat(Header(101, valid: 'A'), Plu("8001", 2.5, 4), Tender(2.5), Trailer(2.5, 1)));
        var s = dc.ElencoScontrini.Single();
        var tag = s.ElencoTagCassetto.Single(t => t.TagCassetto[0] == 'A');
        Assert.Equal(2.5, tag.AmmontareCassetto);
        Assert.Equal(0, dc.ValoreVenduto);
        Assert.Equal(0, dc.ContatoreArticoli);
        ScontrinoWithFRW2 f; string msg;
        Assert.Equal(-1, dc.CercaScontrino(101, false, out f, out msg));
    }

    [Fact]
    public void A_return_receipt_lists_the_returns_and_books_them_in_the_drawer()
    {
        // The return header (transtag 7) and a PLU with tag 4 send the line to ElencoResi, not
        // ElencoArticoli. The returned value is counted as positive 2.5 even though the tender is
        // −2.5, and the trailer carries 0.5 change.
        var s = One(Header(101, transtag: 7), Plu("8001", 2.5, 4, tag: 4), Tender(-2.5), Trailer(-2.5, 1, change: 0.5));
        Assert.Empty(s.ElencoArticoli);
        Assert.Equal("8001", s.ElencoResi.Single().Codice);
        Assert.Equal(2.5, s.ValoreTotaleResi);
        var tags = s.ElencoTagCassetto.Select(t => t.TagCassetto[0] + ":" + t.CodiceTag[0]).ToArray();
        Assert.Contains("R:\0", tags);
        Assert.Contains("N:2", tags);
        Assert.Contains("T:3", tags);
    }

    [Fact]
    public void A_standalone_empty_books_preset_times_quantity_in_the_drawer()
    {
        // Six empties at -0.10 each, linked to no article.
        var s = One(Header(101), Rec(66, 21, 'V', b => { b.Seek(28, SeekOrigin.Begin); b.Write(-0.1); b.Write(6.0); }), Tender(-0.6), Trailer(-0.6, 0));
        Assert.Equal(-0.6, s.ElencoTagCassetto.Single(t => t.TagCassetto[0] == 'D').AmmontareCassetto, 9);
    }

    [Fact]
    public void VAT_is_recalculated_per_rate_after_a_promotion_on_one_article()
    {
        // The promotion takes 1.22 off 8002 (12.20 → 10.98). The recalculated 22 rate follows the
        // new net, while ElencoAliquote keeps the 12.2 from the VAT record.
        var dc = Cons(Cat(Header(101), Plu("8001", 2.5, 4), Plu("8002", 12.2, 22), EvoPromo("P1", 1, 1, 1.22, "a_8002!"),
            Tender(13.48), Vat(4, 2.5), Vat(22, 12.2), Trailer(13.48, 2)));
        var s = dc.ElencoScontrini.Single();
        Assert.Equal(new[] { 2.5, 10.98 }, Nets(s));
        Assert.Equal(new[] { Tuple.Create(4.0, 2.5), Tuple.Create(22.0, 10.98) }, s.ElencoAliquoteRicalcolate.Select(v => Tuple.Create(v.vdAliquota, Math.Round(v.vdImponibile, 2))));
        Assert.Equal(12.2, s.ElencoAliquote[1].vdImponibile);
        Assert.Equal(new[] { 10.98 }, dc.ElencoAliquoteMovimentateRicalcolate.Where(a => a.Aliquota == 22).Select(a => Math.Round(a.Lordo, 2)));
    }

    [Fact]
    public void A_VAT_recalculation_that_fails_is_reported()
    {
        // With this promotion data the VAT recalculation cannot complete, and consolidation
        // records an error naming RicalcolaIVA instead of stopping.
        var s = One(Header(101), Plu("8001", 2.5, 4), EvoPromo("P1", 1, 1111, 0, "VAT_quattro!"), Tender(2.5), Vat(4, 2.5), Trailer(2.5, 1));
        Assert.Contains(s.ElencoErrori, e => e.Contains("RicalcolaIVA"));
    }

    [Fact]
    public void The_basket_quantity_is_read_at_the_position_of_the_offer_code()
    {
        // Quantity offer 5 in slot 0 and amount offer 9 in slot 1 share the basket quantities.
        var plu = new PLU_SCT { acCode = "8001".ToCharArray(), acDesc = new char[0], acReparto = new char[0] };
        plu.asCodOffNum[0] = 5; plu.asCodOffAmt[1] = 9; plu.adPezziPaniere[0] = 2; plu.adPezziPaniere[1] = 3;
        var a = new Articolo(plu, 1);
        // QtaNelPaniere finds code 5 in slot 0 of the quantity-offer codes and code 9 in slot 1 of
        // the amount-offer codes, and reads the basket quantity in that same slot: 2 and 3.
        Assert.Equal(new[] { 2.0, 3.0 }, new[] { a.QtaNelPaniere(5), a.QtaNelPaniere(9) });
    }

    [Fact]
    public void A_damaged_record_resyncs_on_the_next_header_or_stops_the_block()
    {
        var junk = new byte[5];
        // Five stray bytes between two sales are skipped until the next header, so both receipts
        // survive.
        var dc = Cons(Cat(Sale(101), junk, Sale(102)));
        Assert.Equal(new[] { 101, 102 }, dc.ElencoScontrini.Select(x => x.HeaderScontrino.vulScontrino));
        // After the junk come only zero bytes with no header to resync on, so the block stops with
        // STORE_ERRINTEGRITY but keeps the receipt already read.
        dc = Cons(Cat(Sale(101), junk, new byte[100]), R.STORE_ERRINTEGRITY);
        Assert.Equal(101, dc.ElencoScontrini.Single().HeaderScontrino.vulScontrino);
    }

    /// <summary>
    /// `new` hides the static object.Equals(object, object), and RuntimeHelpers.GetHashCode ignores
    /// any overridden GetHashCode, so equality and hashing both go by identity alone.
    /// </summary>
    class SameObject : System.Collections.IEqualityComparer
    {
        public new bool Equals(object a, object b) => ReferenceEquals(a, b);
        public int GetHashCode(object o) => System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(o);
    }
}
