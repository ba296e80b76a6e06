Imports TDVBL

''' <summary>TDVBL's link and message definitions over the stand-in, both ends in this process.</summary>
Public Class LinkTests

    Private ReadOnly Td As New TDS()

    ''' <summary>
    ''' Polls the status up to 200 times at 20 ms intervals, about four seconds, and stops early
    ''' once it equals want. It returns one more fresh read, so an assertion on the result shows the
    ''' actual status when the wait ran out.
    ''' </summary>
    Private Function WaitStatus(fd As Integer, want As Integer) As Integer
        For i As Integer = 0 To 199
            If Td._TDSUDrvStatus(fd, 0) = want Then Exit For
            Thread.Sleep(20)
        Next
        Return Td._TDSUDrvStatus(fd, 0)
    End Function

    <Fact>
    Public Sub PassiveAndActiveEndsExchangeAMessage()
        Using env As New Env()
            Dim ini As String = Path.Combine(env.Dir, "Sample.ini")
            Dim msg(63) As Byte, hd(12) As Byte, rb(7) As Byte, rh(12) As Byte
            ' Both ends share one TDS instance and the same ini file; they are told apart by the
            ' section names HOST and EQUIP.
            Dim h As Integer = Td._TDSUDrvOpen(&H1002, ini, "HOST", 0)
            ' Sending before the equipment end is open returns -999 instead of a transaction id.
            Assert.Equal(-999, Td._TDSUDrvSend(h, 0, -1, &H8101, 0, msg, 0, hd))
            Dim e As Integer = Td._TDSUDrvOpen(&H1002, ini, "EQUIP", 0)
            Try
                Assert.Equal(3, WaitStatus(h, 3))
                Assert.Equal(3, WaitStatus(e, 3))
                ' For the equipment handle, select status with argument 1 reports 3, the same
                ' value the link status reached, while argument 2 gives -19.
                Assert.Equal(3, Td._TDSUDrvSelectStatus(e, 0, 1))
                Assert.Equal(-19, Td._TDSUDrvSelectStatus(e, 0, 2))
                Dim mh As Integer = Td._TDSMssgInit(0, msg, 64, h)
                Td._TDSMssgBuild(mh, 0, msg, 16, 0, "EQUIP1")
                Dim len As Integer = Td._TDSMssgEnd(mh, 0, msg)
                ' The header written into hd has device id 1 in bytes 0-1, the high and low bytes
                ' of &H8101 in bytes 2-3 and the transaction id in byte 9, as the next assertion
                ' checks.
                Dim xid As Integer = Td._TDSUDrvSend(h, &H2000, -1, &H8101, 0, msg, len, hd)
                Assert.True(xid > 0)
                Assert.Equal(New Byte() {0, 1, &H81, 1, 0, 0, 0, 0, 0, CByte(xid)}, hd.Take(10))
                Dim rc As Integer, devid As Integer, sf As Integer, rx As Integer
                ' The first two receives on the equipment report -991 and then -992 before any
                ' data. The second also sets devid to 1, which the reply below reuses. After that,
                ' -951 means nothing has arrived yet, so the loop polls every 10 ms.
                Assert.Equal(-991, Td._TDSUDrvRecv(e, 0, devid, sf, rx, rb, 8, rh))
                Assert.Equal(-992, Td._TDSUDrvRecv(e, 0, devid, sf, rx, rb, 8, rh))
                Assert.Equal(1, devid)
                rc = Td._TDSUDrvRecv(e, 0, devid, sf, rx, rb, 8, rh)
                While rc = -951
                    Thread.Sleep(10)
                    rc = Td._TDSUDrvRecv(e, 0, devid, sf, rx, rb, 8, rh)
                End While
                ' A successful receive returns the byte count, here len, and hands back the
                ' sender's device id, stream-function value and transaction id.
                Assert.Equal((len, 1, &H8101, xid), (rc, devid, sf, rx))
                Assert.Equal(msg.Take(len), rb.Take(len))
                ' rh holds the same header in another byte order: the device id bytes are swapped
                ' and the transaction id sits at byte 6 instead of byte 9.
                Assert.Equal(New Byte() {1, 0, &H81, 1, 0, 0, CByte(xid), 0, 0, 0}, rh.Take(10))
                ' Converting rh in place makes its first ten bytes equal to hd; for example bytes
                ' 1,0 become 0,1 and xid moves from byte 6 to byte 9.
                Td._TDSUDrvHeaderBO(e, 0, rh)
                Assert.Equal(hd.Take(10), rh.Take(10))

                ' A reply sent with rx returns the primary's transaction id rather than a new one,
                ' while the following send with devid -1 gets its own positive id.
                Assert.Equal(xid, Td._TDSUDrvSend(e, 0, devid, &H102, rx, msg, 0, hd))
                Assert.True(Td._TDSUDrvSend(e, 0, -1, &H103, 0, msg, len, hd) > 0)
                Dim big(39) As Byte
                ' rc 0 marks the zero-length reply, which arrives before the &H103 message; the
                ' loop sleeps after every call, the successful one included.
                Do
                    rc = Td._TDSUDrvRecv(h, 0, devid, sf, rx, big, 40, rh)
                    Thread.Sleep(10)
                Loop While rc <> 0
                Assert.Equal(&H102, sf)
                ' Offering only 4 bytes, less than the message needs, makes the receive return -7
                ' once the message is there.
                Do
                    rc = Td._TDSUDrvRecv(h, 0, devid, sf, rx, big, 4, rh)
                    Thread.Sleep(10)
                Loop While rc = -951
                Assert.Equal(-7, rc)

                Dim st(16) As Integer
                ' After one exchange, the host's first three statistics read 1, 1, 0; after
                ' SInfoClear the same query returns nonzero.
                Assert.Equal(0, Td._TDSUDrvSInfoGet(h, 0, &H101, st))
                Assert.Equal((1, 1, 0), (st(0), st(1), st(2)))
                Assert.Equal(0, Td._TDSUDrvSInfoGet(e, 1, &H101, st))
                Td._TDSUDrvSInfoClear(h, 0)
                Assert.NotEqual(0, Td._TDSUDrvSInfoGet(h, 0, &H101, st))

                Assert.Equal(0, Td._TDSUDrvUserComment(h, 0, "a comment"))
                Td._TDSCommTrcComment(h, 0, "a trace")
                ' The expected suffix places the " a comment" line directly before the last line
                ' of host.log, which the next assertion shows ends in " a trace". User comments
                ' and trace comments therefore land in the same log, in call order.
                Assert.EndsWith(" a comment" & vbLf & File.ReadAllLines(Path.Combine(env.Dir, "host.log")).Last() & vbLf, File.ReadAllText(Path.Combine(env.Dir, "host.log")))
                Assert.EndsWith(" a trace", File.ReadAllLines(Path.Combine(env.Dir, "host.log")).Last())
            Finally
                ' Closing in the Finally block runs even when an assertion fails, so no handle
                ' stays open into the folder's deletion.
                Td._TDSUDrvClose(e, 0)
                Td._TDSUDrvClose(h, 0)
            End Try
            ' A section name with no entry in the ini gives -2.
            Assert.Equal(-2, Td._TDSCommOpen(2, ini, "NONE"))
        End Using
    End Sub

    <Fact>
    Public Sub DefinitionsBuildFindAndAnswer()
        Using env As New Env()
            Dim fd As Integer = Td._TDSCommOpen(2, Path.Combine(env.Dir, "Sample.ini"), "HOST")
            ' md is a definition handle bound to fd; Find, Next, NextL and AutoRes below all go
            ' through it.
            Dim md As Integer = Td._TDSMDMssgInitialize(&H4000, fd, "")
            Try
                Assert.True(md > 0)
                Dim b(1023) As Byte, name As String = "", s As String = ""
                Td._TDSMDMssgInit(md, 0, b, 1024, "S6F11_E0")
                Td._TDSMDMssgBuild(md, 0, b, "DATAID", 1, New Short() {42})
                Dim len As Integer = Td._TDSMDMssgEnd(md, 0, b)
                ' Find takes the built bytes and the stream-function value &H60B, and returns 1
                ' with the matching definition name.
                Assert.Equal(1, Td._TDSMDMssgFind(md, 0, b, len, &H60B, name))
                Assert.Equal("S6F11_E0", name)
                Dim id(0) As Short
                ' Next reads the named item into id and returns its element count, here 1.
                Assert.Equal(1, Td._TDSMDMssgNext(md, 0, b, "DATAID", 0, id))
                Assert.Equal(42S, id(0))
                Dim form As Integer, n As Integer
                ' With &H20, each NextL call yields one text line. The list header returns 0 and
                ' sets n to its 3 elements; the next line is the U2 item indented two spaces, and
                ' that call returns 1.
                Assert.Equal(0, Td._TDSMDMssgNextL(md, &H20, b, form, n, s))
                Assert.Equal(("<L [3]", 3), (s, n))
                Assert.Equal(1, Td._TDSMDMssgNextL(md, &H20, b, form, n, s))
                Assert.Equal("  <U2 [1] 42>", s)
                Td._TDSMDMssgExit(md, 0, b)
                Dim lb(4095) As Byte
                Td._TDSMDMssgInit(md, 0, lb, 4096, "S2F50_E")
                ' Asking for 2000 characters from a five-character value pads it with spaces to
                ' that length, as the Next result shows; lb has 4096 bytes to hold it.
                Td._TDSMDMssgBuild(md, 0, lb, "LOTID", 2000, "LOT-8")
                Assert.Equal(1, Td._TDSMDMssgFind(md, 0, lb, Td._TDSMDMssgEnd(md, 0, lb), &H232, name))
                Assert.Equal(2000, Td._TDSMDMssgNext(md, 0, lb, "LOTID", 0, s))
                Assert.Equal("LOT-8".PadRight(2000), s)
                Td._TDSMDMssgExit(md, 0, lb)

                Dim rhd As Byte() = {0, 1, &H86, &HB, 0, 0, 0, 0, 0, 1}, rn As String = "", sn As String = "", sf As Integer
                ' From the header bytes &H86, &HB and the body, AutoRes finds the received
                ' definition and the reply to send. It returns the reply's stream-function value
                ' &H60C, one above the &H60B used with Find, and r is 3.
                Dim r As Integer = Td._TDSMDMssgAutoRes(md, 0, rhd, b, len, 1024, rn, sn, sf)
                Assert.Equal(("S6F11_E0", "S6F12_H", &H60C, 3), (rn, sn, sf, r))
                ' Changing the header's low stream-function byte to &HD makes AutoRes return -930
                ' instead of an answer.
                rhd(3) = &HD
                Assert.Equal(-930, Td._TDSMDMssgAutoRes(md, 0, rhd, b, len, 1024, rn, sn, sf))
            Finally
                Td._TDSMDMssgTerminate(md, 0)
                Td._TDSCommClose(fd, 0)
            End Try
        End Using
    End Sub
End Class
