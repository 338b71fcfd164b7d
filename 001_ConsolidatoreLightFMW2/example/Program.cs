/*
 * Builds or takes a DC file, consolidates it with ElaboratoreDataDC.ConsDC and prints the overall
 * result, then each receipt's articles, payments, total, recalculated VAT rates and any log text.
 * Receipt assembles one receipt from fixed-size records made by Rec, and MakeSample writes two
 * such receipts after a zeroed header. Every record and every payload offset is built here, so
 * changing a layout means changing the matching Seek offsets.
 */
using System;
using System.IO;
using System.Linq;
using ConsolidatoreLightFMW2;

// Consolidates a DC file and prints each receipt. Without an argument it first writes a two-receipt DC file
// (48-byte DC header, then one length-framed block per receipt) to the temp folder and consolidates that.
class Program
{
    /// <summary>
    /// The record is a zero-filled buffer of len bytes, with len in its first and last byte and tag
    /// and 'V' in bytes 1 and 2. The stream cannot grow, so a body writing past len throws, and len
    /// must fit in a byte.
    /// </summary>
    static byte[] Rec(int len, int tag, Action<BinaryWriter> body)
    {
        var ms = new MemoryStream(new byte[len]);
        var w = new BinaryWriter(ms);
        w.Write((byte)len); w.Write((byte)tag); w.Write((byte)'V');
        body(w);
        // ToArray returns all len bytes, because a stream over a fixed array has that array's
        // length.
        ms.Position = len - 1; w.Write((byte)len);
        return ms.ToArray();
    }
    static void Text(BinaryWriter b, int at, string s) { b.Seek(at, SeekOrigin.Begin); b.Write(s.ToCharArray()); }

    static byte[] Receipt(int nr, byte min, string[] codes, double[] prices, double[] vat, double discount, string tender)
    {
        var recs = new System.Collections.Generic.List<byte[]>();
        // After header byte 1 at offset 3, the six bytes at 39 carry min fifth, and nr is written
        // twice right after the 12 characters at 54.
        recs.Add(Rec(96, 100, b => { b.Write((byte)1); b.Seek(39, SeekOrigin.Begin); b.Write(new byte[] { 15, 11, 26, 9, min, 0 });
            Text(b, 54, "000012000034"); b.Write(nr); b.Write(nr); }));
        double total = 0;
        for (int i = 0; i < codes.Length; i++)
        {
            int k = i; total += prices[k];
            recs.Add(Rec(152, 0, b => { Text(b, 3, codes[k]); b.Seek(20, SeekOrigin.Begin); b.Write(prices[k]); b.Write(vat[k]); b.Write(prices[k]); b.Write(1.0);
                b.Seek(114, SeekOrigin.Begin); b.Write((byte)'1'); Text(b, 116, "ART " + codes[k]); }));
        }
        if (discount != 0)  // a subtotal discount (modifier type 11), spread over the articles by their prices
        {
            total += discount;
            recs.Add(Rec(90, 2, b => { Text(b, 3, "SC"); b.Seek(38, SeekOrigin.Begin); b.Write(discount); b.Write(1.0); b.Seek(62, SeekOrigin.Begin);
                b.Write((short)11); Text(b, 64, "SCONTO"); b.Seek(86, SeekOrigin.Begin); b.Write((byte)'1'); b.Write((byte)'0'); }));
        }
        // The payment carries the running total, discount included: for receipt 101, 2.5 + 12.2 -
        // 1.47 = 13.23.
        recs.Add(Rec(88, 1, b => { b.Seek(20, SeekOrigin.Begin); b.Write(total); b.Write(1.0); b.Seek(58, SeekOrigin.Begin); b.Write(1.0); Text(b, 66, tender); }));
        // One VAT record is made per distinct rate, with the summed prices, discount excluded:
        // receipt 101 gets 4.0 on 2.5 and 22.0 on 12.2.
        foreach (var g in vat.Zip(prices, (v, p) => new { v, p }).GroupBy(x => x.v))
            recs.Add(Rec(22, 24, b => { b.Seek(4, SeekOrigin.Begin); b.Write(g.Key); b.Write(g.Sum(x => x.p)); }));
        recs.Add(Rec(40, 200, b => { b.Write(new byte[] { 15, 11, 26, 9, min, 30, 0 }); b.Write(0.0); b.Write(total); b.Write(0.0); b.Write((uint)codes.Length); }));
        var payload = recs.SelectMany(r => r).ToArray();
        // The length counts the payload plus both 4-byte frames, and it is written before and
        // after the payload.
        var len = BitConverter.GetBytes(payload.Length + 8);
        return len.Concat(payload).Concat(len).ToArray();
    }

    static string MakeSample()
    {
        string path = Path.Combine(Path.GetTempPath(), "sample.dc");
        var dc = new byte[48]; dc[0] = 23;
        File.WriteAllBytes(path, dc.Concat(Receipt(101, 5, new[] { "8001234567890", "8009876543210" }, new[] { 2.5, 12.2 }, new[] { 4.0, 22.0 }, -1.47, "CONTANTI"))
            .Concat(Receipt(102, 12, new[] { "8005555555555" }, new[] { 6.1 }, new[] { 22.0 }, 0, "CARTA")).ToArray());
        return path;
    }

    static void Main(string[] args)
    {
        string path = args.Length > 0 ? args[0] : MakeSample();
        var dc = new ElaboratoreDataDC();
        var esito = dc.ConsDC(path);
        Console.WriteLine("{0}: result {1}, {2} receipts, {3} pieces, sold {4:0.00}", path, esito, dc.ElencoScontrini.Count, dc.ContatoreArticoli, dc.ValoreVenduto);
        foreach (var s in dc.ElencoScontrini)
        {
            Console.WriteLine("Receipt {0} ({1:yyyy-MM-dd HH:mm}), till {2}, type {3}", s.HeaderScontrino.vulScontrino, s.DataOraFineScontrino, s.Cassa, s.HeaderScontrino.vcTranstag);
            foreach (var a in s.ElencoArticoli)
                Console.WriteLine("  {0,-14} {1,-20} x{2} net {3,8:0.00}  VAT {4}%", a.CodicePlu, a.Descrizione, a.Quantita, a.PrezzoNettoDiVendita, a.Iva);
            foreach (var p in s.ElencoPagamenti)
                Console.WriteLine("  paid {0,-20} {1,8:0.00}", new string(p.acDesc).TrimEnd('\0', ' '), p.vdAmount);
            Console.WriteLine("  total {0:0.00}", s.TotaleScontrino);
            foreach (var v in s.ElencoAliquoteRicalcolate)
                Console.WriteLine("  VAT {0,5}% on {1,8:0.00}", v.vdAliquota, v.vdImponibile);
        }
        if (dc.LogMessages.Length > 0) Console.WriteLine("Log: " + dc.LogMessages);
    }
}
