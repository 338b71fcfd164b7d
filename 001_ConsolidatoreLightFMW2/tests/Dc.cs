/*
 * Builds byte images of DC records and of the wrappers around them for the consolidation tests.
 * Rec lays out each record in a zeroed buffer of fixed length, with the length, tag and validity
 * byte first and the length again in the last byte, and the typed builders fill their fields at
 * fixed offsets. Cat joins records in stream order; Frame, DcHeader, Marker and Packed give the
 * outer forms, and Sale gives a whole two-article receipt.
 */
using System;
using System.IO;
using System.Linq;

// Hand-made DC data in the record layouts that 008's readers fix (little-endian, ASCII text, NUL padded).
static class Dc
{
    /// <summary>
    /// The stream wraps a fixed array and cannot grow, so a body that writes past len throws. Since
    /// len is stored in one byte, it must stay at most 255. Any field not written stays zero, which
    /// is also the NUL padding for text.
    /// </summary>
    public static byte[] Rec(int len, int tag, char valid, Action<BinaryWriter> body)
    {
        var ms = new MemoryStream(new byte[len]);
        var w = new BinaryWriter(ms);
        w.Write((byte)len); w.Write((byte)tag); w.Write((byte)valid);
        body(w);
        // Writing the last byte after the body keeps the closing length correct even if the body
        // wrote there.
        ms.Position = len - 1; w.Write((byte)len);
        return ms.ToArray();
    }
    /// <summary>
    /// Offsets are absolute from the record start, so they include the three-byte prefix.
    /// </summary>
    static BinaryWriter At(this BinaryWriter b, int off) { b.Seek(off, SeekOrigin.Begin); return b; }
    /// <summary>
    /// Writing a char array adds no length prefix, and the writer's default UTF-8 puts each ASCII
    /// char in one byte.
    /// </summary>
    static void Text(this BinaryWriter b, int off, string s) { b.At(off).Write(s.ToCharArray()); }

    public static byte[] Header(int nr, byte transtag = 1, char valid = 'V', byte min = 5) => Rec(96, 100, valid, b => {
        // min sets the minute of the opening time: the default gives 9:05, and min 40 gives the
        // 9:40 that the search test matches.
        b.Write(transtag); b.At(39).Write(new byte[] { 15, 11, 26, 9, min, 0 }); b.Text(54, "000012000034"); b.Write(nr); b.Write(nr); });
    /// <summary>
    /// link is the byte offset, counted from the receipt header, of the modifier the line points
    /// to; the price goes both at 20 and after the rate.
    /// </summary>
    public static byte[] Plu(string code, double price, double vat, uint link = 0, int tag = 0, string rep = "10", short offAmt = 0, double qty = 1) => Rec(152, tag, 'V', b => {
        b.Text(3, code); b.At(20).Write(price); b.Write(vat); b.Write(price); b.Write(qty); b.At(80).Write(offAmt);
        b.At(100).Write(link); b.At(114).Write((byte)'1'); b.Text(116, "ART " + code); b.Text(137, rep); });
    public static byte[] Tender(double amount, string desc = "CONTANTI") => Rec(88, 1, 'V', b => {
        b.Text(3, "1"); b.At(20).Write(amount); b.Write(1.0); b.At(51).Write(new byte[] { 15, 11, 26, 9, 6, 0 }); b.At(58).Write(1.0); b.Text(66, desc); });
    public static byte[] Modifier(short type, double result, string code = "SC", char selet = '0', uint next = 0) => Rec(90, 2, 'V', b => {
        b.Text(3, code); b.At(38).Write(result); b.At(46).Write(1.0); b.At(54).Write(next); b.At(62).Write(type); b.Text(64, "MOD " + code); b.At(86).Write(new[] { (byte)'1', (byte)selet }); });
    /// <summary>
    /// The offer code and its effect are written back to back from offset 44.
    /// </summary>
    public static byte[] Offer(short code, short effect, double amount) => Rec(112, 5, 'V', b => {
        b.Text(3, "OFFERTA " + code); b.At(24).Write((byte)'1'); b.At(28).Write(amount); b.At(44).Write(code); b.Write(effect); b.At(88).Write((short)1); b.Write((short)1); });
    public static byte[] EvoPromo(string code, byte index, short tipo, double valore, string dati) => Rec(255, 52, 'V', b => {
        b.Write(index); b.Write((byte)1); b.Text(5, code); b.At(26).Write(tipo); b.At(38).Write(valore); b.Text(54, dati); });
    public static byte[] LinkedDoc() => Rec(38, 59, 'V', b => { });
    public static byte[] Vat(double rate, double taxable) => Rec(22, 24, 'V', b => { b.At(4).Write(rate); b.Write(taxable); });
    public static byte[] Trailer(double total, uint pieces, double change = 0) => Rec(40, 200, 'V', b => {
        b.Write(new byte[] { 15, 11, 26, 9, 7, 0, 0 }); b.Write(0.0); b.Write(total); b.Write(change); b.Write(pieces); });

    public static byte[] Cat(params byte[][] parts) => parts.SelectMany(p => p).ToArray();
    /// <summary>
    /// The length field before and after the payload counts both four-byte copies, hence +8.
    /// </summary>
    public static byte[] Frame(byte[] payload) { var l = BitConverter.GetBytes(payload.Length + 8); return Cat(l, payload, l); }
    public static byte[] DcHeader() { var h = new byte[48]; h[0] = 23; return h; }
    /// <summary>
    /// −1 as four little-endian bytes, all 0xFF.
    /// </summary>
    public static readonly byte[] Marker = BitConverter.GetBytes(-1);
    // A compressed block: 28-byte compact header (tag 101), then the records packed as literals (flag 0 per 8 bytes).
    public static byte[] Packed(byte[] records) => Frame(Cat(Rec(28, 101, 'V', b => { }),
        Enumerable.Range(0, (records.Length + 7) / 8).SelectMany(i => new byte[] { 0 }.Concat(records.Skip(i * 8).Take(8))).ToArray()));
    // Two articles 2.50 (VAT 4) and 12.20 (VAT 22), paid 14.70.
    public static byte[] Sale(int nr = 101) => Cat(Header(nr), Plu("8001", 2.5, 4), Plu("8002", 12.2, 22), Tender(14.7), Vat(4, 2.5), Vat(22, 12.2), Trailer(14.7, 2));
}
