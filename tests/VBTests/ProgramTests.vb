''' <summary>VBIo as host and equipment, two processes over the stand-in's link.</summary>
Public Class ProgramTests

    <Fact>
    Public Sub NoArgumentPrintsVersionSettingsAndUsage()
        ' With no arguments, VBIo prints its version, settings and usage. Waiting for the
        ' send_sleep line, the last setting, ensures the lines before it are already in the
        ' output. The default option prints as 0x802d, which is 32813 in decimal.
        Using env As New Env(), p As Side = env.Start("")
            Dim s As String = p.WaitFor("send_sleep  : Wait time")
            Assert.Contains("Version =1.00 (stand-in)      1.00", s)
            Assert.Contains("#of Bit =64", s)
            Assert.Contains("option      =0x802d,32813", s)
            Assert.Contains("Usage: VBIo {h|e} [option [send_wait [send_sleep]]]", s)
            ' With "u 5" as arguments, the option shows up as 0x05,5.
            Using q As Side = env.Start("u 5")
                Assert.Contains("option      =0x05,5", q.WaitFor("Usage: VBIo"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EquipmentIsSelectedAndSeparatesOnExit()
        Using env As New Env(), p As New Pair(env, "")
            Dim h As Side = p.H, e As Side = p.E
            ' By the time the host prints STATUS = 992, its output already holds the Selected
            ' notice for device 0x0001.
            Assert.Contains("Selected   (0x0001)", h.WaitFor("STATUS = 992"))
            e.WaitFor("STATUS = 992")
            ' Menu item 2 on the equipment, with two empty answers to its prompts, separates the
            ' link; the host then reports the separation too.
            e.Send("2", "", "")
            e.WaitFor("(E) Separated")
            h.WaitFor("Separated  (0x0001)")
            h.Exit()
        End Using
    End Sub

    <Fact>
    Public Sub MenuTwoSendsAndThePeerAnswers()
        Using env As New Env(), p As New Pair(env, "")
            Dim h As Side = p.H, e As Side = p.E
            ' Each Send answers a menu and then a submenu. Host item 2-1 gets a reply whose body
            ' holds 'EQUIP1' and ends with '11.111', and the equipment logs that it received the
            ' waiting primary and sent the answer.
            h.Send("2", "1")
            Assert.Contains("<A [6] 'EQUIP1'>", h.WaitFor("'11.111'>"))
            Assert.Contains("[SEND]  Dev=0x0001      S1F2 ", e.WaitFor("[RECV]  Dev=0x0001      S1F1   W"))
            h.Send("2", "2")
            ' The reply to 2-2 carries a 23-character mixed-width Japanese text, which reaches the
            ' test intact through the UTF-8 decoding Side sets up.
            Assert.Contains("<K [23] 'これは ｺﾒﾝﾄ (VBIo) です'>", h.WaitFor("S1F22 "))
            Assert.Contains("<K [23] 'This is コメント (VBIo)'>", h.WaitFor("-3.2109876543210986e-179>"))
            h.Send("2", "3")
            Assert.Contains("<A [20] 'WAFER(0001-2-02)    '>", h.WaitFor("[RECV]  Dev=0x0001     S2F50"))
            ' Equipment 2-3 sends a primary that the host answers; the host's answer is confirmed
            ' by waiting for its U2 item.
            e.Send("2", "3")
            e.WaitFor("[RECV]  Dev=0x0001     S6F12")
            Assert.Contains("[SEND]  Dev=0x0001     S6F12", h.WaitFor("<U2 [1] 1>"))
            e.Exit()
            h.Exit()
        End Using
    End Sub

    <Fact>
    Public Sub WithoutReceiveThreadMenuOneReceivesAndMenuTwoReplies()
        ' Option x800d differs from the default 0x802d only in bit 0x20; in this run, nothing is
        ' received until menu 1 is chosen.
        Using env As New Env(), p As New Pair(env, "x800d")
            Dim h As Side = p.H, e As Side = p.E
            e.Send("2", "3")
            e.WaitFor("S6F11  RW")
            ' Each host menu 1 performs one receive. The first prints STATUS = 991, the second
            ' 992, and only the third shows the equipment's message with transaction id 2, the
            ' same order of results the direct receive calls give in LinkTests.
            h.Send("1")
            h.WaitFor("STATUS = 991")
            h.Send("1")
            h.WaitFor("STATUS = 992")
            h.Send("1")
            h.WaitFor("[RECV]  Dev=0x0001     S6F11   W  XId=0x0000.0002")
            ' Menu 2-8 replies with the received transaction id, which the SEND line repeats as
            ' 0x0000.0002.
            h.Send("2", "8")
            h.WaitFor("[SEND]  Dev=0x0001     S6F12      XId=0x0000.0002")
            ' The equipment picks up that reply through its own menu 1 and two further answers.
            e.Send("1", "1", "1")
            e.WaitFor("[RECV]  Dev=0x0001     S6F12")
            h.Send("2", "1")
            h.WaitFor("S1F1  RW")
            e.Send("1")
            e.WaitFor("[RECV]  Dev=0x0001      S1F1 ")
            ' Equipment 2-6 answers the host's waiting primary with the 'EQUIP1' and '11.111'
            ' body, and host menu 1 then receives it.
            e.Send("2", "6")
            Assert.Contains("'EQUIP1'", e.WaitFor("'11.111'>"))
            h.Send("1")
            h.WaitFor("[RECV]  Dev=0x0001      S1F2 ")
            e.Send("2", "7")
            e.WaitFor("[SEND]  Dev=0x0001     S1F22")
        End Using
    End Sub

    <Fact>
    Public Sub ContinuousSendingAndStatistics()
        Using env As New Env(), p As New Pair(env, "")
            ' Host menu 3 keeps sending until interrupted. Waiting for the equipment's third S2F50
            ' ensures at least three exchanges before Ctrl+C, after which the host must exit with
            ' code 0.
            p.H.Send("3")
            p.E.WaitFor("[SEND]  Dev=0x0001     S2F50", 3)
            Assert.Equal(0, p.H.Interrupt())
            p.E.Send("4")
            p.E.WaitFor("[Received Primary Message Table]")
            ' "Req (" was printed once during Pair's setup, so asking for 2 occurrences waits for
            ' the table's own header line.
            Dim s As String = p.E.WaitFor("Req (", 2)
            ' The row for 2/49 must show two counts of at least 3, matched by [3-9] or any number
            ' of two or more digits, followed by two zeros.
            Assert.Matches("\n    2  49:\s+([3-9]|\d\d+):\s+([3-9]|\d\d+):    0    0:", s)
        End Using
    End Sub

    <Fact>
    Public Sub CommFunctionsConnectAndSelectThroughSend()
        Using env As New Env(), p As New Pair(env, "x802c")
            Dim h As Side = p.H, e As Side = p.E
            Dim s As String = e.Out
            ' Out already holds the equipment's connection log because Pair waited for it; the
            ' select request must appear after the Connected line and no later than the Selected
            ' line.
            Assert.InRange(s.IndexOf("(E) Select request"), s.IndexOf("(E) Connected") + 1, s.IndexOf("(E) Selected"))
            h.Send("2", "1")
            h.WaitFor("[RECV]  Dev=0x0001      S1F2 ")
            e.Exit()
            h.WaitFor("Separated")
        End Using
    End Sub

    <Fact>
    Public Sub NetworkByteOrderHeader()
        Using env As New Env(), p As New Pair(env, "x802f")
            Dim h As Side = p.H, e As Side = p.E
            h.Send("2", "1")
            ' With x802f, the printed reply header puts the device id in bytes 0-1 and transaction
            ' id 2 in the last byte, the same layout as hd in LinkTests.
            Assert.Contains("Head=0x00,01,01,02,00,00,00,00,00,02", h.WaitFor("[RECV]  Dev=0x0001      S1F2 "))
            ' The host's own outgoing header, with 81,01 in bytes 2-3, is already in Out by then.
            Assert.Contains("Head=0x00,01,81,01,00,00,00,00,00,02", h.Out)
        End Using
    End Sub

    <Fact>
    Public Sub PlainTextWithoutLinkEvents()
        Using env As New Env(), p As New Pair(env, "x0029")
            Dim h As Side = p.H, e As Side = p.E
            h.Send("2", "1")
            Dim s As String = h.WaitFor("    A [6] '11.111'")
            ' With x0029, items print as plain indented lines with no angle brackets after the
            ' list header, and no STATUS = 99x lines appear.
            Assert.Contains(vbLf & "  L [2]" & vbLf & "    A [6] 'EQUIP1'" & vbLf, s)
            Assert.DoesNotContain(">", s.Substring(s.IndexOf("L [2]")))
            Assert.DoesNotContain("STATUS = 99", s)
        End Using
    End Sub

    <Fact>
    Public Sub ItemsThroughNext()
        Using env As New Env(), p As New Pair(env, "x8025")
            Dim h As Side = p.H, e As Side = p.E
            h.Send("2", "2")
            Dim s As String = h.WaitFor("S1F22 ")
            ' With x8025, item lines take the forms checked here: the 5-element list, a 6-byte J
            ' item, the 23-character K text and two 64-bit integers.
            Assert.Contains("0x00:0*  5:L [ 5]", s)
            Assert.Contains("0x11:1*  6:J [ 6]=ｿﾌﾄ 06", s)
            Assert.Contains("0x12:1* 23:K [23]=これは ｺﾒﾝﾄ (VBIo) です", s)
            Assert.Contains("0x18:8*  2:I8[ 2]=9223372036854775807,-9223231297218904053", s)
        End Using
    End Sub

    <Fact>
    Public Sub DefinitionFileBuildsNamesAndAnswers()
        Using env As New Env(), p As New Pair(env, "x8035")
            Dim h As Side = p.H, e As Side = p.E
            h.Send("2", "2")
            ' Waiting first for the reply's definition name and then for the VF8 line ensures the
            ' printed primary is complete in s.
            h.WaitFor("Message Definition Name = 'S1F22_HE'")
            Dim s As String = h.WaitFor("VF8         [ 2]=")
            Assert.Contains("Message Definition Name = 'S1F21_HE'" & vbLf & "VB          [ 2]=0x01 ff " & vbLf & "MDLN        [ 6]='MSG51 '" & vbLf & "SOFTREV     [ 6]='ｿﾌﾄ 51'" & vbLf & "VI4         [ 2]=2147483646 -2 ", s)
            Assert.Contains("COMMENT     [23]='This is コメント (CSIo)'", s)
            ' The equipment answers from the definition file without menu input, printing the
            ' received definition name and the reply it chose.
            Assert.Contains("RECV S1F21_HE ..  Auto respond S1F22_HE [S1F22]", e.WaitFor("Auto respond S1F22_HE"))
            h.Send("2", "3")
            s = h.WaitFor("[S2F50_E]")
            ' Items nested in lists are named with colon-separated indexes, such as NOI2:1 and
            ' WAFERID:1:1.
            Assert.Contains("NOI1        [ 2]" & vbLf & "NOI2:1      [ 2]" & vbLf & "WAFERID:1:1 [20]='WAFERID[0001-1-01]  '", s)
            e.WaitFor("RECV S2F49_H ..  Auto respond S2F50_E [S2F50]")
            e.Send("2", "3")
            ' The host auto-responds to the equipment's S6F11_E0 in the same way.
            Assert.Contains("DATAIDB     [ 1]=1 ", h.WaitFor("RECV S6F11_E0 ..  Auto respond S6F12_H [S6F12]"))
        End Using
    End Sub
End Class
