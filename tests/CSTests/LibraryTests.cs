/*
 * Tests the message library through the calls the CSIo program makes. S1F21 builds one sample
 * message and returns its bytes and length. The tests walk it with NextL and Next, rebuild it line
 * by line with BuildL, and also check version data and a buffer-too-small error. Each walk opens a
 * cursor with _MssgFind and releases it with _MssgExit.
 */
using System.Text;
using TDCSL;
using Xunit;

namespace CSTests;

/// TDCSL over the stand-in, called as CSIo calls it.
public class LibraryTests
{
    /// <summary>
    /// Nesting comes from nop on list items: the outer list holds 3 entries, which are a list of 2,
    /// an empty list and a list of 6. The expected text maps the format codes to types: 0 L, 8 B, 9
    /// T, 16 A, 17 J, 18 K, 25 I1, 24 I8 and 36 F4.
    /// </summary>
    static byte[] S1F21(out int len)
    {
        byte[] data = new byte[4096], f = { 0x01, 0xff }, f1 = { 0x00, 0x01 };
        int mh = TDS._MssgInit(0, ref data, data.Length, 0);
        TDS._MssgBuild(mh, 0, ref data, 0, 3, f);
        TDS._MssgBuild(mh, 0, ref data, 0, 2, f);
        TDS._MssgBuild(mh, 0, ref data, 8, 2, f);
        TDS._MssgBuild(mh, 0, ref data, 9, 2, f1);
        TDS._MssgBuild(mh, 0, ref data, 0, 0, f);
        TDS._MssgBuild(mh, 0, ref data, 0, 6, f);
        // nop 6 fixes the length, so 'MSG51' is padded to 'MSG51 '. nop 0 on the next two lines
        // takes the length from the string.
        TDS._MssgBuild(mh, 0, ref data, 16, 6, "MSG51");
        TDS._MssgBuild(mh, 0, ref data, 17, 0, "ｿﾌﾄ 51");
        TDS._MssgBuild(mh, 0, ref data, 18, 0, "これは ｺﾒﾝﾄ (CSIo) です");
        TDS._MssgBuild(mh, 0, ref data, 25, 2, new sbyte[] { 2, -128 });
        TDS._MssgBuild(mh, 0, ref data, 24, 2, new long[] { 9223372036854775807, -9223231297218904053 });
        TDS._MssgBuild(mh, 0, ref data, 36, 2, new float[] { 9.876543e-021f, -8.6420975e+013f });
        len = TDS._MssgEnd(mh, 0, ref data);
        return data;
    }

    [Fact]
    public void GetVersionGivesSixFieldsAndTheBitCount()
    {
        // The native result is the bit count, 64, rather than a status.
        Assert.Equal(64, TDS._GetVersion(out var v, out var v1, out var d, out var d1, out var c, out var c1));
        Assert.Equal("1.00 (stand-in)", v);
        Assert.All(new[] { v1, d, d1, c, c1 }, s => Assert.NotEqual("", s));
    }

    [Fact]
    public void NextLWritesTheSmlTextAsTheProgramPrintsIt()
    {
        byte[] msg = S1F21(out int len);
        int co = TDS._MssgFind(0x2000, msg, len, 0, new byte[10], out string name), bx0 = 0;
        Assert.True(co > 0);
        Assert.Equal("", name);
        var sb = new StringBuilder();
        int rc;
        // rc is the nesting depth of the line just read. When it drops, one '>' line is written
        // for each level left, indented two spaces per level.
        while ((rc = TDS._MssgNextL(co, 0x2020, msg, out int form, out int n, out string s)) >= 0)
        {
            for (int bi = bx0; bi > rc; bi--) sb.Append(new string(' ', bi * 2) + ">\n");
            bx0 = rc;
            sb.Append("  " + s + "\n");
            // An empty list gets its '>' at once, one level deeper than its own line.
            if (form == 0 && n == 0) sb.Append(new string(' ', (bx0 + 1) * 2) + ">\n");
        }
        // Closes the levels still open after the last item.
        for (int bi = bx0; bi > 0; bi--) sb.Append(new string(' ', bi * 2) + ">\n");
        TDS._MssgExit(co, 0, msg);
        Assert.Equal(
            "  <L [3]\n    <L [2]\n      <B [2] 0x01 0xff>\n      <T [2] 0x00 0x01>\n    >\n    <L [0]\n    >\n" +
            "    <L [6]\n      <A [6] 'MSG51 '>\n      <J [6] 'ｿﾌﾄ 51'>\n      <K [23] 'これは ｺﾒﾝﾄ (CSIo) です'>\n" +
            "      <I1 [2] 2 -128>\n      <I8 [2] 9223372036854775807 -9223231297218904053>\n" +
            "      <F4 [2] 9.87654298e-21 -8.64209747e+13>\n    >\n  >\n", sb.ToString());

        // Mode 0 gives the same line without angle brackets.
        co = TDS._MssgFind(0, msg, len, 0, new byte[10], out name);
        TDS._MssgNextL(co, 0, msg, out _, out _, out string plain);
        Assert.Equal("L [3]", plain);
        TDS._MssgExit(co, 0, msg);
    }

    [Fact]
    public unsafe void NextGivesEachItemsValues()
    {
        byte[] msg = S1F21(out int len), bc = new byte[1024];
        int co = TDS._MssgFind(0, msg, len, 0, new byte[10], out _);
        var items = new List<(int form, int sz, int n, string s, byte[] v)>();
        // bc is pinned once for the whole walk. Each item's values are copied out as sz * n bytes
        // before the next call overwrites them.
        fixed (byte* p = bc)
            while (TDS._MssgNext(co, 0, msg, out int form, out int sz, out int n, p, bc.Length, out string s) == 0)
                items.Add((form, sz, n, s, bc[..(sz * n)]));
        TDS._MssgExit(co, 0, msg);
        // There are 12 entries: four lists and eight value items in order, with the empty list at
        // index 4.
        Assert.Equal(12, items.Count);
        Assert.Equal((17, 1, 6, "ｿﾌﾄ 51"), (items[7].form, items[7].sz, items[7].n, items[7].s));
        Assert.Equal((18, "これは ｺﾒﾝﾄ (CSIo) です"), (items[8].form, items[8].s));
        Assert.Equal(new long[] { 9223372036854775807, -9223231297218904053 }, new[] { BitConverter.ToInt64(items[10].v, 0), BitConverter.ToInt64(items[10].v, 8) });
        // The second F4 value starts at byte 4 because each F4 value takes 4 bytes.
        Assert.Equal(-8.6420975e+013f, BitConverter.ToSingle(items[11].v, 4));
        Assert.Equal((0, 0), (items[4].form, items[4].n));
    }

    [Fact]
    public void BuildLReadsBackEachLine()
    {
        byte[] msg = S1F21(out int len), copy = new byte[4096];
        int co = TDS._MssgFind(0, msg, len, 0, new byte[10], out _), mh = TDS._MssgInit(0, ref copy, copy.Length, 0);
        // Mode 0x20 reads only the first line, then mode 0 continues from the same cursor, so
        // BuildL is given both line forms.
        foreach (int mode in new[] { 0x20, 0 })
            while (TDS._MssgNextL(co, mode, msg, out _, out _, out string s) >= 0)
            {
                Assert.Equal(0, TDS._MssgBuildL(mh, 0, ref copy, s));
                if (mode == 0x20) break;
            }
        TDS._MssgExit(co, 0, msg);
        Assert.Equal(len, TDS._MssgEnd(mh, 0, ref copy));
        // The rebuilt bytes must equal the original up to its length.
        Assert.Equal(msg[..len], copy[..len]);
    }

    [Fact]
    public void ABufferTooSmallGivesTheErrorAndNoWritePastIt()
    {
        byte[] data = new byte[16];
        data[10] = 0x55;
        // The usable length is 10 although the array has 16 bytes. data[10] is a marker that must
        // stay 0x55.
        int mh = TDS._MssgInit(0, ref data, 10, 0);
        Assert.Equal(0, TDS._MssgBuild(mh, 0, ref data, 16, 6, "EQUIP1"));
        // The second item does not fit in 10 bytes and gives -7. The end length 8 is what the
        // first item alone produced, and data[8], where the second item would have started, stays
        // zero.
        Assert.Equal(-7, TDS._MssgBuild(mh, 0, ref data, 16, 6, "01.000"));
        Assert.Equal(8, TDS._MssgEnd(mh, 0, ref data));
        Assert.Equal(0x55, data[10]);
        Assert.Equal(0, data[8]);
    }
}
