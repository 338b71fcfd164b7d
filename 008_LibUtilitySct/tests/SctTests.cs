/*
 * Exercises the LibUtilitySct receipt format on hand-built byte arrays. Single records are decoded
 * by SCONTRINOITEM.LeggiItem, runs of records by ScontrinStreamBinaryRead, and records written by
 * ScontrinStreamBinaryWrite are read back through that same reader. Receipt records carry their
 * length in the first and last byte, so a buffer is walked by adding the first byte to the
 * position. A theory covers each routed tag in its short and long lengths, and a last test drives
 * ScompDC through its input and output buffers.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using LibUtilitySct;
using Xunit;

public class SctTests
{
    // A record of length len and type tag: vcL1, vcRectag, fcValid 'V', zeros, vcL2 = len.
    static byte[] Rec(int len, int tag)
    {
        var b = new byte[len];
        // The length is stored as one byte, so len must lie between 3 and 255 for the framing, tag
        // and flag to fit.
        b[0] = b[len - 1] = (byte)len; b[1] = (byte)tag; b[2] = (byte)'V';
        return b;
    }
    static void Put(byte[] b, int off, byte[] v) { Array.Copy(v, 0, b, off, v.Length); }
    static void Put(byte[] b, int off, string s) { Put(b, off, Encoding.GetEncoding(28591).GetBytes(s)); }
    /// <summary>
    /// Fixed char fields are padded with NUL by Rec and with spaces in the writer test; trimming
    /// both lets one comparison serve either.
    /// </summary>
    static string Str(char[] c) { return new string(c).TrimEnd('\0', ' '); }

    // Hand-made receipt: header 96 + PLU 152 + TENDER 88 + ALIQUOTA 22 + TRAILER 40.
    static byte[] Receipt()
    {
        // The five records total 398 bytes, and header plus PLU take the first 248, which the
        // stream test skips to start on the tender. BitConverter writes numbers in the machine's
        // byte order.
        var h = Rec(96, 100); h[3] = 1; Put(h, 5, "OP\u00e8"); Put(h, 54, "000012"); Put(h, 66, BitConverter.GetBytes(345));
        var p = Rec(152, 0); Put(p, 3, "8001234567890"); Put(p, 20, BitConverter.GetBytes(2.5)); Put(p, 44, BitConverter.GetBytes(2.0)); Put(p, 116, "LATTE");
        var t = Rec(88, 1); Put(t, 3, "CASH"); Put(t, 20, BitConverter.GetBytes(5.0)); Put(t, 66, "CONTANTI");
        var a = Rec(22, 24); Put(a, 4, BitConverter.GetBytes(4.1)); Put(a, 12, BitConverter.GetBytes(4.8));
        var r = Rec(40, 200); Put(r, 18, BitConverter.GetBytes(5.0)); Put(r, 34, BitConverter.GetBytes(2u));
        return h.Concat(p).Concat(t).Concat(a).Concat(r).ToArray();
    }

    [Fact]
    public void LeggiItem_decodes_each_record_of_a_receipt()
    {
        var buf = Receipt();
        var item = new SCONTRINOITEM();
        var tags = new System.Collections.Generic.List<int>();
        // pos goes 0, 96, 248, 336, 358 and stops at 398, the end of the buffer.
        for (int pos = 0; pos < buf.Length; pos += buf[pos])
        {
            // Each record is handed over alone; the item is reused, so the asserts after the loop
            // see the last value stored in each typed field.
            item.aucAll = buf.Skip(pos).Take(buf[pos]).ToArray();
            item.LeggiItem();
            Assert.Equal("", item.Errore);
            tags.Add(item.aucAll[1]);
        }
        Assert.Equal(new[] { 100, 0, 1, 24, 200 }, tags);
        // The 96-byte header is the short form, so it is not G2.
        Assert.False(item.vHeader_sct.IsG2);
        Assert.Equal("OP\u00e8", Str(item.vHeader_sct.acCodOp));
        // acCodOp keeps its fixed 17-character size however short the written code is.
        Assert.Equal(17, item.vHeader_sct.acCodOp.Length);
        Assert.Equal("000012", new string(item.vHeader_sct.acWarehouseNum));
        Assert.Equal(345, item.vHeader_sct.vulScontrino);
        Assert.Equal("8001234567890", Str(item.vPlu_sct.acCode));
        Assert.Equal("LATTE", Str(item.vPlu_sct.acDesc));
        Assert.Equal(2.5 * 2.0, item.vPlu_sct.vdAmount * item.vPlu_sct.vdQty);
        Assert.Equal("CONTANTI", Str(item.vTender_sct.acDesc));
        Assert.Equal(4.1, item.vAliquota_sct.vdAliquota);
        Assert.Equal(5.0, item.vTrailer_sct.vdTotal);
        Assert.Equal(2u, item.vTrailer_sct.vulContPezzi);
    }

    [Fact]
    public void Reader_reads_consecutive_records_from_a_stream()
    {
        // The DC header has no length framing: 48 bytes, with 23 in the first byte, where the
        // writer test puts vcRectag.
        var dc = new byte[48]; dc[0] = 23; Put(dc, 2, BitConverter.GetBytes(7)); Put(dc, 10, BitConverter.GetBytes(12.34567)); Put(dc, 26, "ROSSI");
        var cmp = Rec(28, 101); Put(cmp, 8, BitConverter.GetBytes(99u)); Put(cmp, 12, BitConverter.GetBytes(5.0));
        var rd = new ScontrinStreamBinaryRead(new MemoryStream(dc.Concat(cmp).Concat(Receipt().Skip(248)).ToArray()));
        var h = rd.ReadDcHeader();
        Assert.Equal(7, h.vulProgressivoScontrino);
        // The stored 12.34567 comes back as 12.346, so the reader rounds this field to three
        // decimals.
        Assert.Equal(12.346, h.vdVenduto);
        Assert.Equal("ROSSI", Str(h.acDescCassiere));
        var c = rd.ReaderSctHeader_cmp();
        Assert.Equal(99u, c.vulNumSct);
        Assert.Equal(28, c.vcL2);
        Assert.Equal("CASH", Str(rd.ReadTender_sct().acCode));
        Assert.Equal(4.8, rd.ReadAliquotaSct().vdImponibile);
        Assert.Equal(40, rd.ReadTrailerSct().vcL2);
        // Ending exactly at the stream's end shows that each read consumed its whole record,
        // trailing length byte included.
        Assert.Equal(rd.BaseStream.Length, rd.BaseStream.Position);
    }

    [Fact]
    public void Writer_round_trips_dc_header_modifier_and_vuoti()
    {
        var ms = new MemoryStream();
        var w = new ScontrinStreamBinaryWrite(ms);
        w.Write(new DCheader_dc { vcRectag = 23, vulTotSctFiscali = 4, vdCassetto = 10.5, acDescCassiere = "BIANCHI".PadRight(21, '\0').ToCharArray() });
        // The DC header is written as 48 bytes whatever its field values.
        Assert.Equal(48, ms.Length);
        w.Write(new MODIFIER_SCT { vcL1 = 90, vcRectag = 2, fcValid = (byte)'V', acCode = "SC10".PadRight(17).ToCharArray(), vdResult = -1.25,
            vulPrevItemPointer = 3, vsType = 12, acDesc = "SCONTO".PadRight(21).ToCharArray(), vcL2 = 90 });
        Assert.Equal(48 + 90, ms.Length);
        w.Write(new VUOTI_SCT { vcL1 = 66, vcRectag = 21, fcValid = (byte)'V', acCode = "V1".PadRight(17, '\0').ToCharArray(), vdPreset = 0.1, vdQty = 6,
            acDesc = "CASSA".PadRight(21, '\0').ToCharArray(), vcL2 = 66 });
        Assert.Equal(48 + 90 + 66, ms.Length);

        var rd = new ScontrinStreamBinaryRead(new MemoryStream(ms.ToArray()));
        var h = rd.ReadDcHeader();
        Assert.Equal(4, h.vulTotSctFiscali);
        Assert.Equal(10.5, h.vdCassetto);
        Assert.Equal("BIANCHI", Str(h.acDescCassiere));
        var m = rd.ReadModifierSct();
        Assert.Equal(-1.25, m.vdResult);
        Assert.Equal(3u, m.vulPrevItemPointer);
        Assert.Equal(12, m.vsType);
        Assert.Equal("SCONTO", Str(m.acDesc));
        var v = rd.ReadVuotiSct();
        // A 66-byte vuoti record is the short form; the theory reads the long one at 80 bytes.
        Assert.False(v.IsLen_B);
        Assert.Equal(6, v.vdQty);
        Assert.Equal("CASSA", Str(v.acDesc));
        Assert.Equal(66, v.vcL2);
    }

    // Every routed type, and the long forms chosen by length: the reader must end on vcL2 within the record.
    [Theory]
    [InlineData(100, 96, "vHeader_sct")] [InlineData(100, 178, "vHeader_sct")]
    [InlineData(0, 152, "vPlu_sct")] [InlineData(0, 154, "vPlu_sct")] [InlineData(0, 234, "vPlu_sct")] [InlineData(0, 252, "vPlu_sct")]
    [InlineData(21, 66, "vVuoti_sct")] [InlineData(21, 80, "vVuoti_sct")]
    [InlineData(14, 34, "vCustomer_sct")] [InlineData(14, 62, "vCustomer_sct")]
    [InlineData(50, 108, "vBapData2_sct")] [InlineData(50, 208, "vBapData2_sct")]
    [InlineData(71, 26, "vRtFileStatus_sct")] [InlineData(71, 46, "vRtFileStatus_sct")]
    [InlineData(1, 88, "vTender_sct")] [InlineData(34, 20, "vSubtotal_sct")] [InlineData(2, 90, "vModifier_sct")]
    [InlineData(5, 112, "vOfferta_sct")] [InlineData(22, 84, "vCoupon_sct")] [InlineData(24, 22, "vAliquota_sct")]
    [InlineData(8, 52, "vCode_sct")] [InlineData(28, 120, "vTenderPickupLoan_sct")] [InlineData(30, 45, "vBolcoupPickupLoan_sct")]
    [InlineData(20, 46, "vString_sct")] [InlineData(46, 132, "vChiusura_sct")] [InlineData(200, 40, "vTrailer_sct")]
    [InlineData(47, 90, "vBoot_sct")] [InlineData(40, 54, "vPreno_sct")] [InlineData(48, 106, "vBapData1_sct")]
    [InlineData(49, 106, "vInfoData1_sct")] [InlineData(43, 8, "vTrasferimento_sct")] [InlineData(51, 22, "vAutocertificazione_sct")]
    [InlineData(27, 8, "vError_sct")] [InlineData(44, 106, "vFidelity_sct")] [InlineData(52, 255, "vEvoPromo_sct")]
    [InlineData(12, 156, "vCassrapp_sct")] [InlineData(102, 60, "vRtTelematicInfo_sct")] [InlineData(59, 38, "vRtLinkedDoc_sct")]
    [InlineData(70, 78, "vRtDailyCounters_sct")] [InlineData(72, 117, "vRtVatStatus_sct")]
    public void LeggiItem_routes_by_type_and_reads_the_form_given_by_length(int tag, int len, string field)
    {
        // Rec zeroes every field except the framing, so only routing by tag and the choice of form
        // by length are tested.
        var item = new SCONTRINOITEM { aucAll = Rec(len, tag) };
        item.LeggiItem();
        Assert.Equal("", item.Errore);
        var rec = typeof(SCONTRINOITEM).GetField(field).GetValue(item);
        // vcL2 is the record's last byte; finding len there means the reader consumed exactly len
        // bytes of the chosen form.
        Assert.Equal((byte)len, rec.GetType().GetField("vcL2").GetValue(rec));
    }

    [Fact]
    public void RiScompatta_expands_literals_and_table_bytes()
    {
        // Group 1: flag 0, eight literals. Group 2: bits 0-3 from the table (keyed by the last two bytes), then 4 literals.
        var input = new byte[] { 0 }.Concat(Encoding.ASCII.GetBytes("abcabcab")).Concat(new byte[] { 0x0F }).Concat(Encoding.ASCII.GetBytes("XYZW")).ToArray();
        var s = new ScompDC();
        Array.Copy(input, s.m_pcBuffIn, input.Length);
        // The result is the count of bytes written to m_acBuffOut: 8 literals, 4 table bytes and 4
        // literals make 16.
        Assert.Equal(16, s.riScompatta(input.Length));
        // The four table bytes trace as 'c' after "ab", 'a' after "bc", 'b' after "ca" and 'c'
        // after "ab", giving "cabc" between the literals.
        Assert.Equal("abcabcabcabcXYZW", Encoding.ASCII.GetString(s.m_acBuffOut, 0, 16));
        // A second buffer on the same instance starts from an empty table: its first byte, taken from the table, is 0.
        input = new byte[] { 0x01 }.Concat(Encoding.ASCII.GetBytes("1234567")).ToArray();
        Array.Copy(input, s.m_pcBuffIn, input.Length);
        // One flag byte and seven literals give eight output bytes.
        Assert.Equal(8, s.riScompatta(input.Length));
        Assert.Equal("\01234567", Encoding.ASCII.GetString(s.m_acBuffOut, 0, 8));
    }
}
