/*
 * Walks a receipt buffer as a chain of records, each of which begins with its own length byte and
 * carries its tag in the second byte. MakeSample assembles the input through
 * ScontrinStreamBinaryWrite, mixing typed record objects with raw blocks built by Rec. Main skips
 * a leading DC header when it finds one. It then cuts each record out by its length, lets
 * SCONTRINOITEM.LeggiItem parse it and picks the parsed fields to print by switching on the tag.
 */
using System;
using System.IO;
using System.Linq;
using LibUtilitySct;

// Prints each record of a receipt file (optional 48-byte DC header, then records).
// Without an argument it first writes a small sample receipt file and reads that.
class Program
{
    /// <summary>
    /// Fixed-width text fields are NUL-padded, so NULs become spaces before trimming; a null array
    /// prints as empty.
    /// </summary>
    static string S(char[] c) { return c == null ? "" : new string(c).Replace('\0', ' ').Trim(); }

    /// <summary>
    /// Builds a zero-filled record of exactly len bytes. It starts with the length, the tag and
    /// 'V', then the body, and repeats the length in the last byte, matching the vcL1/vcL2 pair of
    /// the record classes. For example, len 40 puts 40 at offsets 0 and 39. The body must fit in
    /// len - 4 bytes, because a stream over a fixed array cannot grow.
    /// </summary>
    static byte[] Rec(int len, int tag, Action<BinaryWriter> body)
    {
        var ms = new MemoryStream(new byte[len]);
        var w = new BinaryWriter(ms);
        w.Write((byte)len); w.Write((byte)tag); w.Write((byte)'V');
        body(w);
        ms.Position = len - 1; w.Write((byte)len);
        return ms.ToArray();
    }

    static string MakeSample()
    {
        string path = Path.Combine(Path.GetTempPath(), "sample.sct");
        var ms = new MemoryStream();
        var w = new ScontrinStreamBinaryWrite(ms);
        w.Write(new DCheader_dc { vcRectag = 23, vulProgressivoScontrino = 1, vulTotSctFiscali = 1, vdVenduto = 3.3, acDescCassiere = "MARIO".PadRight(21, '\0').ToCharArray() });
        // 96 bytes is the G1 header size, so IsG2 is false for this record.
        w.Write(Rec(96, 100, b => { b.Write((byte)1); b.Write((byte)'V'); b.Write("01".PadRight(34, '\0').ToCharArray());
            b.Write(new byte[] { 15, 11, 26, 9, 30, 0, 0 }); b.Write(new byte[8]); b.Write("000012000034".ToCharArray()); b.Write(345); b.Write(1); }));
        // Seek(116) lands on acDesc inside the 152-byte PLU record, and the fields in between stay
        // zero.
        w.Write(Rec(152, 0, b => { b.Write("8001234567890".PadRight(17, '\0').ToCharArray()); b.Write(1.5); b.Write(4.0); b.Write(1.5); b.Write(2.0);
            b.Seek(116, SeekOrigin.Begin); b.Write("LATTE".PadRight(21, '\0').ToCharArray()); }));
        w.Write(new MODIFIER_SCT { vcL1 = 90, vcRectag = 2, fcValid = (byte)'V', acCode = "SC".PadRight(17).ToCharArray(), vdResult = -0.2, vsType = 12,
            acDesc = "SCONTO".PadRight(21).ToCharArray(), vcL2 = 90 });
        w.Write(new VUOTI_SCT { vcL1 = 66, vcRectag = 21, fcValid = (byte)'V', acCode = "V1".PadRight(17, '\0').ToCharArray(), vdPreset = 0.25, vdQty = 2,
            acDesc = "CASSA".PadRight(21, '\0').ToCharArray(), vcL2 = 66 });
        // A 40-byte trailer record: date bytes and filler, then vdIva, vdTotal, vdChange and
        // vulContPezzi in field order.
        w.Write(Rec(40, 200, b => { b.Write(new byte[] { 15, 11, 26, 9, 31, 0, 0 }); b.Write(0.0); b.Write(3.3); b.Write(0.0); b.Write(3u); }));
        File.WriteAllBytes(path, ms.ToArray());
        return path;
    }

    static void Main(string[] args)
    {
        string path = args.Length > 0 ? args[0] : MakeSample();
        byte[] buf = File.ReadAllBytes(path);
        Console.WriteLine("{0}: {1} bytes", path, buf.Length);
        int pos = 0;
        // A DC header is assumed only when the file is at least 48 bytes long and starts with 23,
        // the vcRectag MakeSample writes. In that case records start at offset 48.
        if (buf.Length >= 48 && buf[0] == 23)
        {
            var h = new ScontrinStreamBinaryRead(new MemoryStream(buf)).ReadDcHeader();
            Console.WriteLine("DC header: receipt {0}, fiscal receipts {1}, sold {2}, cashier {3}", h.vulProgressivoScontrino, h.vulTotSctFiscali, h.vdVenduto, S(h.acDescCassiere));
            pos = 48;
        }
        var item = new SCONTRINOITEM();
        // The loop stops at the end of the buffer, at a length byte under 3 (too short for length,
        // tag and valid flag; a 0 would never advance), or at a record that would run past the
        // buffer.
        while (pos < buf.Length && buf[pos] >= 3 && pos + buf[pos] <= buf.Length)
        {
            // Copies exactly one record into aucAll for LeggiItem, which fills the typed member
            // for the tag and sets Errore when parsing fails.
            item.aucAll = buf.Skip(pos).Take(buf[pos]).ToArray();
            item.LeggiItem();
            string s = "";
            switch ((Item_Sct)item.aucAll[1])
            {
                case Item_Sct.header_sct: var hd = item.vHeader_sct;
                    // Month and year are stored offset, so vcMonth 0 and vcYear 5 print as 01 and
                    // 2005.
                    s = string.Format("type {0}, till {1}, receipt {2}, {3:00}/{4:00}/{5} {6:00}:{7:00}", hd.vcTranstag, S(hd.acWarehouseNum), hd.vulScontrino, hd.vcDay, hd.vcMonth + 1, hd.vcYear + 2000, hd.vcHour, hd.vcMinute); break;
                case Item_Sct.plu_sct: case Item_Sct.return_sct: case Item_Sct.returnnonfisc_sct:
                    s = string.Format("{0} {1} x {2} @ {3}", S(item.vPlu_sct.acCode), S(item.vPlu_sct.acDesc), item.vPlu_sct.vdQty, item.vPlu_sct.vdAmount); break;
                case Item_Sct.tender_sct: s = string.Format("{0} {1}", S(item.vTender_sct.acDesc), item.vTender_sct.vdAmount); break;
                case Item_Sct.modifier_sct: s = string.Format("{0} type {1} result {2}", S(item.vModifier_sct.acDesc), (Tipi_modificatore)item.vModifier_sct.vsType, item.vModifier_sct.vdResult); break;
                case Item_Sct.vuoti_sct: s = string.Format("{0} {1} x {2}", S(item.vVuoti_sct.acDesc), item.vVuoti_sct.vdQty, item.vVuoti_sct.vdPreset); break;
                case Item_Sct.aliquota_sct: s = string.Format("VAT {0}% on {1}", item.vAliquota_sct.vdAliquota, item.vAliquota_sct.vdImponibile); break;
                case Item_Sct.trailer_sct: s = string.Format("total {0}, change {1}, pieces {2}", item.vTrailer_sct.vdTotal, item.vTrailer_sct.vdChange, item.vTrailer_sct.vulContPezzi); break;
            }
            Console.WriteLine("@{0,-5} {1,-18} len {2,-3} {3}{4}", pos, (Item_Sct)item.aucAll[1], item.aucAll[0], s, item.Errore == "" ? "" : " error: " + item.Errore);
            // Advances by the record's own length byte to the next record.
            pos += buf[pos];
        }
    }
}
