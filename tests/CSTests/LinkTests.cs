/*
 * Tests the link and message-definition calls with both ends opened in one process from the
 * Sample.ini in env.Dir. One test opens a host end and an equipment end, sends a message each way,
 * and checks headers, transaction ids, errors, counters and the log. The other builds, finds,
 * reads and automatically answers messages through the MD and SM definition calls.
 */
using TDCSL;
using Xunit;

namespace CSTests;

/// TDCSL's link and message definitions over the stand-in, both ends in this process.
public class LinkTests
{
    /// <summary>
    /// Polls up to 200 times at 20 ms, about four seconds, and returns the last status. The
    /// caller's assertion then shows the value actually reached instead of hanging.
    /// </summary>
    static int WaitStatus(int fd, int want)
    {
        for (int i = 0; i < 200 && TDS._UDrvStatus(fd, 0) != want; i++) Thread.Sleep(20);
        return TDS._UDrvStatus(fd, 0);
    }

    [Fact]
    public void PassiveAndActiveEndsExchangeAMessage()
    {
        using var env = new Env();
        string ini = Path.Combine(env.Dir, "Sample.ini");
        byte[] msg = new byte[64], hd = new byte[12], rb = new byte[8], rh = new byte[12];
        int h = TDS._UDrvOpen(0x1002, ini, "HOST", 0);
        // With only the host end open, a send returns -999.
        Assert.Equal(-999, TDS._UDrvSend(h, 0, -1, 0x8101, 0, msg, 0, ref hd));
        int e = TDS._UDrvOpen(0x1002, ini, "EQUIP", 0);
        try
        {
            // Both ends must reach status 3 before the test sends anything.
            Assert.Equal(3, WaitStatus(h, 3));
            Assert.Equal(3, WaitStatus(e, 3));
            int mh = TDS._MssgInit(0, ref msg, 64, h);
            TDS._MssgBuild(mh, 0, ref msg, 16, 0, "EQUIP1");
            int len = TDS._MssgEnd(mh, 0, ref msg);
            // The returned transaction id is positive, and hd[9] equals it cast to a byte.
            int xid = TDS._UDrvSend(h, 0x2000, -1, 0x8101, 0, msg, len, ref hd);
            Assert.True(xid > 0);
            Assert.Equal(new byte[] { 0, 1, 0x81, 1, 0, 0, 0, 0, 0, (byte)xid }, hd[..10]);
            int rc, devid, sf; uint rx;
            // The first two receives on the equipment end return -991 and then -992 and already
            // set devid to 1. The loop after them retries every 10 ms while the result is -951.
            Assert.Equal(-991, TDS._UDrvRecv(e, 0, out devid, out sf, out rx, ref rb, 8, ref rh));
            Assert.Equal(-992, TDS._UDrvRecv(e, 0, out devid, out sf, out rx, ref rb, 8, ref rh));
            Assert.Equal(1, devid);
            while ((rc = TDS._UDrvRecv(e, 0, out devid, out sf, out rx, ref rb, 8, ref rh)) == -951) Thread.Sleep(10);
            // A successful receive returns the body length, the same len the sender built.
            Assert.Equal((len, 1, 0x8101, (uint)xid), (rc, devid, sf, rx));
            Assert.Equal(msg[..len], rb[..len]);
            Assert.Equal(new byte[] { 1, 0, 0x81, 1, 0, 0, (byte)xid, 0, 0, 0 }, rh[..10]);
            // The received header holds the sent bytes in another order, and HeaderBO rewrites it
            // in place to match the sender's.
            TDS._UDrvHeaderBO(e, 0, rh);
            Assert.Equal(hd[..10], rh[..10]);

            // Answering with the received devid and rx returns the original transaction id.
            Assert.Equal(xid, TDS._UDrvSend(e, 0, devid, 0x0102, rx, msg, 0, ref hd));
            byte[] big = new byte[40];
            Assert.True(TDS._UDrvSend(e, 0, -1, 0x0103, 0, msg, len, ref hd) > 0);
            while ((rc = TDS._UDrvRecv(h, 0, out devid, out sf, out rx, ref big, 40, ref rh)) != 0) Thread.Sleep(10);
            Assert.Equal(0x0102, sf);
            while ((rc = TDS._UDrvRecv(h, 0, out devid, out sf, out rx, ref big, 4, ref rh)) == -951) Thread.Sleep(10);
            Assert.Equal(-7, rc);

            int[] st = new int[15];
            // The host's counters for 0x0101 in mode 0 read 1, 1 and 0; mode 1 succeeds on the
            // equipment end but not on the host end.
            Assert.Equal(0, TDS._UDrvSInfoGet(h, 0, 0x0101, st));
            Assert.Equal((1, 1, 0), (st[0], st[1], st[2]));
            Assert.Equal(0, TDS._UDrvSInfoGet(e, 1, 0x0101, st));
            Assert.NotEqual(0, TDS._UDrvSInfoGet(h, 1, 0x0101, st));

            // The comment is appended to host.log in env.Dir, after a prefix that ends in a space.
            Assert.Equal(0, TDS._UDrvUserComment(h, 0, "a comment"));
            Assert.EndsWith(" a comment\n", File.ReadAllText(Path.Combine(env.Dir, "host.log")));
            // An unknown descriptor gives -9.
            Assert.Equal(-9, TDS._CommStatus(99, 0));
        }
        finally
        {
            // Both ends are closed even when an assertion fails, equipment first.
            TDS._UDrvClose(e, 0);
            TDS._UDrvClose(h, 0);
        }
        // A section name of NONE makes the open fail with -2.
        Assert.Equal(-2, TDS._CommOpen(2, Path.Combine(env.Dir, "Sample.ini"), "NONE"));
    }

    [Fact]
    public void DefinitionsBuildFindAndAnswer()
    {
        using var env = new Env();
        int fd = TDS._CommOpen(2, Path.Combine(env.Dir, "Sample.ini"), "EQUIP");
        // The MD handle is made on the open link's descriptor with an empty definition argument.
        // It and the descriptor are released in finally.
        int md = TDS._MDMssgInitialize(0x4000, fd, "");
        try
        {
            Assert.True(md > 0);
            byte[] b = new byte[1024];
            // An unknown message name makes Init return a negative value.
            Assert.True(TDS._MDMssgInit(md, 0, ref b, 1024, "NONE") < 0);
            TDS._MDMssgInit(md, 0, ref b, 1024, "S2F49_H");
            TDS._MDMssgBuild(md, 0, ref b, "LOTID", 0, "LOT-7");
            TDS._MDMssgBuild(md, 0, ref b, "NOI1", 1, new[] { 1 });
            // Names with :i and :i:j address repeated entries, and the values built here are read
            // back below by the same names.
            TDS._MDMssgBuild(md, 0, ref b, "NOI2:1", 1, new[] { 2 });
            TDS._MDMssgBuild(md, 0, ref b, "WAFERID:1:2", 0, "W12");
            int len = TDS._MDMssgEnd(md, 0, ref b);
            Assert.Equal(1, TDS._MDMssgFind(md, 0, b, len, 0x0231, out string name));
            Assert.Equal("S2F49_H", name);
            int[] n = new int[1];
            Assert.Equal(1, TDS._MDMssgNext(md, 0, b, "NOI2:1", 0, ref n));
            Assert.Equal(2, n[0]);
            // A string built with noi 0 reads back as 20 characters padded with spaces, and Next
            // returns that length.
            Assert.Equal(20, TDS._MDMssgNext(md, 0, b, "WAFERID:1:2", 0, out string w));
            Assert.Equal("W12".PadRight(20), w);
            TDS._MDMssgNext(md, 0, b, "LOTID", 0, out string lot);
            Assert.Equal("LOT-7".PadRight(20), lot);
            // WAFERID:1:3 was never built, so the read fails.
            Assert.True(TDS._MDMssgNext(md, 0, b, "WAFERID:1:3", 0, out w) < 0);
            TDS._MDMssgExit(md, 0, b);
            byte[] lb = new byte[4096];
            TDS._MDMssgInit(md, 0, ref lb, 4096, "S2F50_E");
            // noi 2000 makes the item 2000 characters long, and Next returns 2000.
            TDS._MDMssgBuild(md, 0, ref lb, "LOTID", 2000, "LOT-8");
            Assert.Equal(1, TDS._MDMssgFind(md, 0, lb, TDS._MDMssgEnd(md, 0, ref lb), 0x0232, out name));
            Assert.Equal(2000, TDS._MDMssgNext(md, 0, lb, "LOTID", 0, out lot));
            Assert.Equal("LOT-8".PadRight(2000), lot);
            TDS._MDMssgExit(md, 0, lb);

            byte[] rhd = { 0, 1, 0x82, 0x31, 0, 0, 0, 0, 0, 1 };
            // AutoRes takes the received header rhd and the message in b, then writes the answer
            // into b and returns its length. It also reports the received and answering names and
            // the answer's function code.
            int r = TDS._MDMssgAutoRes(md, 0, rhd, ref b, len, 1024, out string rn, out string sn, out int sf);
            Assert.Equal(("S2F49_H", "S2F50_E", 0x0232), (rn, sn, sf));
            Assert.Equal(1, TDS._MDMssgFind(md, 0, b, r, sf, out name));
            Assert.Equal("S2F50_E", name);
            TDS._MDMssgExit(md, 0, b);
            // Changing the fourth header byte makes AutoRes return -930.
            rhd[3] = 0x33;
            Assert.Equal(-930, TDS._MDMssgAutoRes(md, 0, rhd, ref b, len, 1024, out rn, out sn, out sf));

            // The SM handle takes a definition file path instead and is terminated inside the try
            // block.
            int sm = TDS._SMMssgInitialize(0, fd, Path.Combine(env.Dir, "Sample.def"));
            TDS._SMMssgInit(sm, 0, ref b, 1024, "S6F11_E0");
            TDS._SMMssgBuild(sm, 0, ref b, "DATAID", 1, new ushort[] { 77 });
            len = TDS._SMMssgEnd(sm, 0, ref b);
            Assert.Equal(1, TDS._SMMssgFind(sm, 0, b, len, 0x060b, out name));
            ushort[] id = new ushort[1];
            Assert.Equal(1, TDS._SMMssgNext(sm, 0, b, "DATAID", 0, ref id));
            Assert.Equal(77, id[0]);
            TDS._SMMssgTerminate(sm, 0);
        }
        finally
        {
            TDS._MDMssgTerminate(md, 0);
            TDS._CommClose(fd, 0);
        }
    }
}
