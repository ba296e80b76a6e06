/*
 * Runs the CSIo program as two processes, one as host and one as equipment, and checks what each
 * prints. Env starts each with command-line arguments, and Send types menu choices. WaitFor blocks
 * until a text appears and returns output that the assertions search. Each test starts a pair with
 * Pair, drives the menus and waits for matching lines on both sides, with the option argument
 * switching program modes.
 */
using Xunit;

namespace CSTests;

/// CSIo as host and equipment, two processes over the stand-in's link.
public class ProgramTests
{
    /// <summary>
    /// The host must report itself opened before the equipment starts. Both must then reach the
    /// selected state and the equipment's 'Req (' prompt before a test sends input.
    /// </summary>
    static (Side h, Side e) Pair(Env env, string opt)
    {
        var h = env.Start("h " + opt);
        h.WaitFor("(H) Opened");
        var e = env.Start("e " + opt);
        h.WaitFor("(H) Selected");
        e.WaitFor("Req (");
        return (h, e);
    }

    [Fact]
    public void NoArgumentPrintsVersionSettingsAndUsage()
    {
        using var env = new Env();
        using var p = env.Start("");
        // With no argument the program prints version data, its settings and usage; this text is
        // the last usage line.
        string s = p.WaitFor("send_sleep  : Wait time");
        TDCSL.TDS._GetVersion(out var v, out var v1, out var d, out var d1, out var c, out var c1);
        // Each first field is left-aligned in 20 columns, matching {v,-20} here.
        Assert.Contains($"Version = {v,-20} {v1}", s);
        Assert.Contains($"Date    = {d,-20} {d1}", s);
        Assert.Contains($"Compile = {c,-20} {c1}", s);
        Assert.Contains("#of Bit = 64", s);
        // The default option prints in hex and decimal: 0x802d is 32813.
        Assert.Contains("option      =0x802d,32813", s);
        Assert.Contains("MssgDispType=0x20", s);
        Assert.Contains("Usage: CSIo {h|e} [option [send_wait [send_sleep]]]", s);
    }

    [Fact]
    public void EquipmentIsSelectedAndSeparatesOnExit()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "");
        using (h) using (e)
        {
            // The host's output up to the status 992 line includes the selected state of device
            // 0x0001.
            Assert.Contains("Selected   (0x0001)", h.WaitFor("STATUS = 992"));
            e.WaitFor("STATUS = 992");
            // Menu 2 on the equipment with two empty answers is followed by separation on both
            // sides.
            e.Send("2", "", "");
            e.WaitFor("(E) Separated");
            h.WaitFor("Separated  (0x0001)");
            h.Exit();
        }
    }

    [Fact]
    public void MenuTwoSendsAndThePeerAnswers()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "");
        using (h) using (e)
        {
            // Menu 2 choice 1 on the host sends a message that the equipment answers with S1F2,
            // seen on both sides.
            h.Send("2", "1");
            h.WaitFor("[RECV]  Dev=0x0001  S1F2 ");
            Assert.Contains("<A [6] 'EQUIP1'>", h.WaitFor("'01.000'>"));
            Assert.Contains("[SEND]  Dev=0x0001  S1F2 ", e.WaitFor("[RECV]  Dev=0x0001  S1F1       W"));
            h.Send("2", "2");
            string s = h.WaitFor("S1F22 ");
            Assert.Contains("<K [23] 'これは ｺﾒﾝﾄ (CSIo) です'>", s);
            // The S1F22 answer prints both comment items and ends with a double in exponent form.
            Assert.Contains("<K [23] 'This is コメント (CSIo)'>", h.WaitFor("-3.2109876543210986e-179>"));
            h.Send("2", "3");
            s = h.WaitFor("[RECV]  Dev=0x0001  S2F50");
            // Strings in the S2F50 answer are padded to 20 characters.
            Assert.Contains("<A [20] 'LOTID (0001)        '>", s);
            Assert.Contains("'WAFER(0001-1-01)    '>", s);
            Assert.Contains("'WAFER(0001-1-02)    '>", s);
            e.Send("2", "3");
            e.WaitFor("[RECV]  Dev=0x0001  S6F12");
            Assert.Contains("[SEND]  Dev=0x0001  S6F12", h.WaitFor("<U2 [1] 1>"));
            e.Exit();
            h.Exit();
        }
    }

    [Fact]
    public void WithoutReceiveThreadMenuOneReceivesAndMenuTwoReplies()
    {
        using var env = new Env();
        // x800d differs from the default 0x802d only in bit 0x20. With it the host reports one
        // event or message per menu 1 choice, as the 991, 992 and S6F11 lines below show.
        var (h, e) = Pair(env, "x800d");
        using (h) using (e)
        {
            e.Send("2", "3");
            e.WaitFor("[SEND]  Dev=    -1  S6F11");
            h.Send("1");
            h.WaitFor("STATUS = 991");
            h.Send("1");
            h.WaitFor("STATUS = 992");
            h.Send("1");
            h.WaitFor("[RECV]  Dev=0x0001  S6F11      W  XId=0x0000.0002");
            // Menu 2 choice 8 replies to the received S6F11 with its transaction id 0x0000.0002.
            h.Send("2", "8");
            h.WaitFor("[SEND]  Dev=0x0001  S6F12         XId=0x0000.0002");
            e.Send("1", "1", "1");
            e.WaitFor("[RECV]  Dev=0x0001  S6F12");
            h.Send("2", "1");
            h.WaitFor("S1F1      RW");
            e.Send("1");
            e.WaitFor("[RECV]  Dev=0x0001  S1F1 ");
            e.Send("2", "6");
            Assert.Contains("'EQUIP1'", e.WaitFor("'01.000'>"));
            h.Send("1");
            h.WaitFor("[RECV]  Dev=0x0001  S1F2 ");
            e.Send("2", "7");
            e.WaitFor("[SEND]  Dev=0x0001  S1F22");
        }
    }

    [Fact]
    public void ContinuousSendingAndStatistics()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "");
        using (e)
        {
            using (h)
            {
                // Menu 3 sends continuously until the host is interrupted, and Interrupt must
                // return 0.
                h.Send("3");
                e.WaitFor("[SEND]  Dev=0x0001  S2F50", 3);
                Assert.Equal(0, h.Interrupt());
            }
            // Menu 4 prints the received-message table. The regex requires row '2  49' to show at
            // least 3 in its first two counts, matched as [3-9] or two or more digits, and 0 in
            // the last two.
            e.Send("4");
            string s = e.WaitFor("[Received Primary Message Table]");
            s = e.WaitFor("Req (", 2);
            Assert.Matches(@"\n    2  49:\s+([3-9]|\d\d+):\s+([3-9]|\d\d+):    0    0:", s);
        }
    }

    [Fact]
    public void CommFunctionsConnectAndSelectThroughSend()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "x802c");
        using (h) using (e)
        {
            string s = e.Out;
            // With x802c the equipment's select request must appear after it connects and before
            // it is selected.
            Assert.InRange(s.IndexOf("(E) Select request"), s.IndexOf("(E) Connected") + 1, s.IndexOf("(E) Selected"));
            h.Send("2", "1");
            h.WaitFor("[RECV]  Dev=0x0001  S1F2 ");
            e.Exit();
            h.WaitFor("Separated");
        }
    }

    [Fact]
    public void NetworkByteOrderHeader()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "x802f");
        using (h) using (e)
        {
            h.Send("2", "1");
            // With x802f both header lines appear in the host's output exactly as shown.
            Assert.Contains("Head=0x00,01,81,01,00,00,00,00,00,02", h.WaitFor("[RECV]  Dev=0x0001  S1F2 "));
            Assert.Contains("Head=0x00,01,01,02,00,00,00,00,00,02", h.Out);
        }
    }

    [Fact]
    public void PlainTextWithoutLinkEvents()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "x0029");
        using (h) using (e)
        {
            h.Send("2", "1");
            string s = h.WaitFor("    A [6] '01.000'");
            // x0029 prints items without angle brackets, indented two spaces per level, and prints
            // no STATUS lines.
            Assert.Contains("\n  L [2]\n    A [6] 'EQUIP1'\n", s);
            Assert.DoesNotContain(">", s.Substring(s.IndexOf("L [2]")));
            Assert.DoesNotContain("STATUS = 99", s);
        }
    }

    [Fact]
    public void ItemsThroughNext()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "x8025");
        using (h) using (e)
        {
            h.Send("2", "2");
            string s = h.WaitFor("S1F22 ");
            // x8025 prints one line per item read with Next, with the item's values after '='.
            Assert.Contains("000:0*  5:L [ 5]", s);
            Assert.Contains("021:1*  6:J [ 6]=ｿﾌﾄ 51", s);
            Assert.Contains("022:1* 23:K [23]=これは ｺﾒﾝﾄ (CSIo) です", s);
            Assert.Contains("030:8*  2:I8[ 2]=9223372036854775807,-9223231297218904053", s);
        }
    }

    [Fact]
    public void DefinitionFileBuildsNamesAndAnswers()
    {
        using var env = new Env();
        var (h, e) = Pair(env, "x8035");
        using (h) using (e)
        {
            h.Send("2", "2");
            // x8035 names messages from definitions. The host prints each item by its definition
            // name, and the equipment logs each automatic answer with the received and answering
            // names.
            h.WaitFor("Message Definition Name = 'S1F22_HE'");
            string s = h.WaitFor("VF8         [ 2]=");
            Assert.Contains("Message Definition Name = 'S1F21_HE'\nVB          [ 2]=0x01 ff \nMDLN        [ 6]='MSG51 '\nSOFTREV     [ 6]='ｿﾌﾄ 51'\nVI4         [ 2]=2147483646 -2 \nVF4         [ 2]=9.876543e-21 -8.642097e+13 ", s);
            Assert.Contains("COMMENT     [23]='This is コメント (CSIo)'", h.WaitFor("VF8         [ 2]=5.647383e+189 -3.210988e-179 "));
            Assert.Contains("VT          [ 2]=0x01 00 ", s);
            Assert.Contains("RECV S1F21_HE ..  Auto respond S1F22_HE [S1F22]", e.WaitFor("Auto respond S1F22_HE"));
            h.Send("2", "3");
            s = h.WaitFor("[S2F50_E]");
            // Repeated entries print with :i and :i:j suffixes in build order.
            Assert.Contains("NOI1        [ 2]\nNOI2:1      [ 2]\nWAFERID:1:1 [20]='WAFERID[0001-1-01]  '\nWAFERID:1:2 [20]='WAFERID[0001-1-02]  '\nNOI2:2      [ 2]", s);
            e.WaitFor("RECV S2F49_H ..  Auto respond S2F50_E [S2F50]");
            e.Send("2", "3");
            // The equipment's S6F11 is answered automatically by the host with S6F12_H.
            Assert.Contains("DATAIDB     [ 1]=1 ", h.WaitFor("RECV S6F11_E0 ..  Auto respond S6F12_H [S6F12]"));
            e.WaitFor("[S6F12_H]");
            h.Send("2", "1");
            e.WaitFor("RECV S1F1_HE ..  Auto respond S1F2_E [S1F2]");
            Assert.Contains("MDLN", h.WaitFor("[S1F2_E]"));
        }
    }
}
