' Console test program that runs as either the host or the equipment side of a SECS message link
' through a TDS object. main picks the side; Host or Equip opens the link from Sample.ini, sets up
' a message-definition handle, starts RecvProcThread, then loops on menu choices that call the
' Send functions. Each Send function builds a message with the _TDSMDMssg calls, sends it with
' _TDSCommSend and shows the result through DispData, which decodes the message with DispSECSMssg.
' The receive thread polls _TDSCommRecv and hands each result to CBRecvProc, which shows it and
' can send an automatic reply. Td, Fd and Md are used by both threads, Break tells the thread to
' stop, and Cs1 keeps their console output from interleaving.
Imports System.Runtime.InteropServices

Module VBIoProgram

#Region " DECLARE "
    ''' <summary>
    ''' Parameter file handed to _TDSCommOpen together with the section name "HOST" or "EQUIP".
    ''' </summary>
    Private Const PARAMFILE As String = "Sample.ini"

    ' Error codes
    Private Const EBADF As Integer = 9
    ''' <summary>
    ''' The codes here are positive; library calls return them negated, so DispData tests rtn
    ''' against -ENODEV and -E2BIG, and the 951 and 980 to 999 values appear as the cases of its
    ''' status list.
    ''' </summary>
    Private Const EBUSY As Integer = 16
    Private Const ENOMEM As Integer = 12
    Private Const ENODEV As Integer = 19
    Private Const E2BIG As Integer = 7
    Private Const E_NOTCONNECT As Integer = 999
    Private Const E_DESELECT As Integer = 998
    Private Const E_REJECT As Integer = 997
    Private Const E_SELECT As Integer = 992
    Private Const E_CONNECT As Integer = 991
    Private Const E_RETRYOVER As Integer = 989
    Private Const E_T8TIMEDOUT As Integer = 988
    Private Const E_T7TIMEDOUT As Integer = 987
    Private Const E_T6TIMEDOUT As Integer = 986
    Private Const E_T5TIMEDOUT As Integer = 985
    Private Const E_T4TIMEDOUT As Integer = 984
    Private Const E_T3TIMEDOUT As Integer = 983
    Private Const E_T2TIMEDOUT As Integer = 982
    Private Const E_T1TIMEDOUT As Integer = 981
    Private Const E_ILLBLOCK As Integer = 980
    Private Const E_NODATA As Integer = 951

    ' Define for _TDSMssgEdit
    Private Const SECS_MODE As Integer = 1
    Private Const FUNC_TYPE As Integer = 0
    Private Const UDRV_MASK As Integer = &H8383FFFF
    Private Const USE_CALLBACK As Integer = 1

    ' Define for _TDSMDMssgMssgEdit
    Private Const MSSG_USE_FILE As Integer = 128
    Private Const MSSG_DISP_TYPE As Integer = 32
    Private Const MSSG_USE_NEXTL As Integer = 1

#End Region

#Region " PRIVATE VALUES "
    ''' <summary>
    ''' Library object created in main before Host or Equip runs; every other routine calls through
    ''' it.
    ''' </summary>
    Private Td As TDS
    ''' <summary>
    ''' Communication descriptor returned by _TDSCommOpen, where a negative value means the open
    ''' failed; it is passed to every send, receive and status call.
    ''' </summary>
    Private Fd As Integer = 0
    ''' <summary>
    ''' Message-definition handle from _TDSMDMssgInitialize, used by each Send function and by the
    ''' auto reply in CBRecvProc.
    ''' </summary>
    Private Md As Integer = 0
    ''' <summary>
    ''' Stop flag shared with RecvProcThread: Host and Equip clear it before starting the thread and
    ''' set it to 1 after their loops, and the thread leaves its loop at its next check.
    ''' </summary>
    Private Break As Integer = 0
    ''' <summary>
    ''' Set to 0 by Host and 1 by Equip.
    ''' </summary>
    Private OType As Integer = 0

    ''' <summary>
    ''' Lock object taken by DispData so lines printed by the receive thread and the main thread do
    ''' not interleave.
    ''' </summary>
    Private Cs1 As New Object()
#End Region

#Region " DISP "

#Region " API Functions for Sleep() "
    ''' <summary>
    ''' Win32 Sleep in milliseconds; the receive thread waits 100 ms with it when no data is
    ''' present.
    ''' </summary>
    Private Declare Sub Sleep Lib "kernel32" ( _
                        ByVal ms As Integer)
#End Region

    ''' <summary>
    ''' Prints one "&gt;" line for each nesting level from la down to no + 1, indented two spaces
    ''' per level, to close lists in the decoded output. For la = 3 and no = 1 it prints "&gt;"
    ''' after six spaces, then after four; when la &lt;= no nothing is printed.
    ''' </summary>
    Private Sub DispSECSMssgRightParentheses( _
                            ByVal la As Integer, _
                            ByVal no As Integer)
        Dim j, i As Integer
        For j = la To no + 1 Step -1
            For i = 1 To j
                Console.Write("  ")
            Next i
            Console.WriteLine(">")
        Next j
    End Sub

    ''' <summary>
    ''' Prints one header line for a message and then, when len &gt; 0, walks its items and prints
    ''' each decoded value. tp picks the label from PRDD: 0 SRES, 1 RECV, 2 SEND.
    ''' </summary>
    Private Sub DispSECSMssg( _
                        ByVal tp As Integer, ByVal hd() As Byte, _
                        ByVal did As Integer, ByVal sf As Integer, _
                        ByVal xid As Integer, ByVal msg() As Byte, _
                        ByVal len As Integer)

        Dim PRDD() As String = {"SRES", "RECV", "SEND"}
        Dim kid(64) As Byte
        Dim ids(32) As Short
        Dim idy(16) As Integer
        Dim idl(8) As Long
        Dim idf(16) As Single
        Dim idd(8) As Double
        Dim idx As Integer
        Dim p As String
        Dim w As Integer
        Dim ro, said, cnt, i As Integer
        Dim kd As String
        Dim ph, pw As String
        Dim ft As Integer
        Dim value As String

        cnt = 0

        ph = " "
        ' Bit &H8000 of did adds the R mark and is masked off the printed device ID, and bit
        ' &H8000 of sf adds W. For sf = &H8101 the stream is (&H100) / &H100 = 1 and the function
        ' is the low byte 1, so kd is S1F1 with W.
        If (did And &H8000) <> 0 Then ph = "R"
        pw = " "
        If (sf And &H8000) <> 0 Then pw = "W"
        ' said carries the options for _TDSMssgNextL and ro those for _TDSMssgFind; both get
        ' &H3000 for received messages and &H2000 otherwise.
        said = &HA0
        kd = String.Format("S{0}F{1}", (sf And &H7F00) / &H100, (sf And &HFF))
        Console.WriteLine("[{0}]  Dev=0x{1:x4}" & _
            "  {2,8}  {3}{4}  XId=0x{5:x4}  Len={6,4}", _
            PRDD(tp), did And &H7FFF, kd, ph, pw, xid, len)

        ro = &H8000
        If (len > 0) Then
            If (tp = 1) Then
                said = said Or &H3000
                ro = ro Or &H3000
            Else
                said = said Or &H2000
                ro = ro Or &H2000
            End If
            p = ""
            ' cnt is a handle for the walk, and p receives a name that is printed in brackets when
            ' not empty. When cnt <= 0 nothing past the header is printed.
            cnt = Td._TDSMssgFind(ro, msg, len, Fd, hd, p)
            If (cnt > 0) Then
                If (p <> "") Then
                    Console.WriteLine("[{0}]", p)
                End If
                w = 0
                While (True)
                    value = ""
                    ' Returns the nesting level of the next item and fills value with its text; a
                    ' negative return after the last item ends the loop.
                    i = Td._TDSMssgNextL(cnt, said, msg, _
                                        idx, ft, value)
                    If (i < 0) Then Exit While
                    ' &HA0 masked with &H70 gives &H20, which is above &H10, so closing brackets
                    ' are printed. When the level drops from w to i, levels w down to i + 1 are
                    ' closed before the value; for example w = 3 and i = 1 closes levels 3 and 2.
                    If ((said And &H70) > &H10) Then
                        DispSECSMssgRightParentheses(w, i)
                    End If
                    w = i
                    Console.WriteLine("  {0}", value)
                    ' When idx and ft both come back 0 after an item, one ">" one level deeper
                    ' than w is printed at once.
                    If (((said And &H70) > &H10) And _
                                (idx = 0) And (ft = 0)) Then
                        DispSECSMssgRightParentheses(w + 1, w)
                    End If
                End While
                ' Closes every level still open after the last item, down to level 1.
                If ((said And &H70) > &H10) Then
                    DispSECSMssgRightParentheses(w, 0)
                End If
                ' Releases the walk handle from _TDSMssgFind; only reached when cnt > 0.
                Td._TDSMssgExit(cnt, 0, msg)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prints the outcome of a send or receive under the Cs1 lock and returns 0. A negative rtn is
    ''' reported first: codes outside -999 to -980 other than -951 print as ERROR, and the rest
    ''' print as STATUS with a text from the list below. The message itself is printed only while r1
    ''' stays 0.
    ''' </summary>
    Private Function DispData( _
                        ByVal tp As Integer, ByVal hd() As Byte, _
                        ByVal did As Integer, ByVal sf As Integer, _
                        ByVal xid As Integer, ByVal msg() As Byte, _
                        ByVal len As Integer, ByVal rtn As Integer) _
                        As Integer

        Dim r, r1 As Integer

        SyncLock (Cs1)
            r1 = 0
            If (rtn < 0) Then
                r1 = 1
                ' rtn = -985 falls inside the range and prints "STATUS = 985,r : T5 Timeout
                ' occur"; rtn = -19 falls outside it and prints "ERROR  [-19] : No such device
                ' ID".
                If ((rtn < -999 Or -980 < rtn) And (rtn <> -951)) Then
                    Console.Write("ERROR  [{0}]", rtn)
                    If (rtn = -ENODEV) Then
                        Console.WriteLine(" : No such device ID")
                        ' For these two errors len is zeroed and r1 reset, so DispSECSMssg still
                        ' prints the header line but decodes no items.
                        len = 0
                        r1 = 0
                    ElseIf (rtn = -E2BIG) Then
                        Console.WriteLine(" : Data size to large")
                        len = 0
                        r1 = 0
                    Else
                        Console.WriteLine("")
                    End If
                Else
                    If (1 <> 0) Then
                        ' r is a status value read from the link and printed next to the code.
                        r = Td._TDSCommStatus(Fd, 0)
                    Else
                        r = Td._TDSUDrvStatus(Fd, 0)
                    End If
                    Console.Write("STATUS = {0},{1} : ", (-rtn), r)
                    Select Case (-rtn)
                        Case 951
                            Console.WriteLine("No data")
                        Case 980
                            Console.WriteLine("Illegal block#")
                        Case 981
                            Console.WriteLine("T1 Timeout occur")
                        Case 982
                            Console.WriteLine("T2 Timeout occur")
                        Case 983
                            Console.WriteLine("T3 Timeout occur")
                        Case 984
                            Console.WriteLine("T4 Timeout occur")
                        Case 985
                            Console.WriteLine("T5 Timeout occur")
                        Case 986
                            Console.WriteLine("T6 Timeout occur")
                        Case 987
                            Console.WriteLine("T7 Timeout occur")
                        Case 988
                            Console.WriteLine("T8 Timeout occur")
                        Case 989
                            Console.WriteLine("Retry over")
                        Case 991
                            Console.WriteLine("Connected")
                        Case 992
                            Console.WriteLine("Selected   (0x{0:x4})", did)
                        Case 997
                            Console.WriteLine("Rejected XId=0x{0:x4}", xid)
                        Case 998
                            Console.WriteLine("Deselected (0x{0:x4})", did)
                        Case 999
                            Console.WriteLine("Not connected")
                        Case Else
                            Console.WriteLine("")
                    End Select
                End If
            End If

            If (r1 = 0) Then
                DispSECSMssg(tp, hd, did, sf, xid, msg, len)
            End If
        End SyncLock
        DispData = 0
    End Function
#End Region

#Region " SEND "
    ''' <summary>
    ''' Sends S1F1 with the W bit (&amp;H8101), no body, and device ID and transaction ID 0, then
    ''' returns the _TDSCommSend result. Like every Send function, it shows the result through
    ''' DispData with tp = 2.
    ''' </summary>
    Private Function SendS1F1() As Integer

        Dim hd(12) As Byte
        Dim msg(16) As Byte
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H8101
        len = 0
        rtn = Td._TDSCommSend(Fd, 0, 0, sf, 0, msg, len, hd)
        DispData(2, hd, 0, sf, rtn, msg, len, rtn)
        SendS1F1 = rtn
    End Function

    ''' <summary>
    ''' Replies to a received message with S1F2 (&amp;H102, no W bit) built from the "S1F2_H"
    ''' definition, reusing the caller's did and xid. When _TDSMDMssgEnd returns a negative length,
    ''' nothing is sent and that value becomes the result.
    ''' </summary>
    Private Function SendS1F2H( _
                            ByVal did As Integer, _
                            ByVal xid As Integer) As Integer

        Dim hd(12) As Byte
        Dim msg(256) As Byte
        Dim kid(32) As Byte
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H102
        len = 0
        Td._TDSMDMssgInit(Md, 0, msg, 256, "S1F2_H")
        len = Td._TDSMDMssgEnd(Md, 0, msg)
        If (len < 0) Then
            rtn = len
        Else
            rtn = Td._TDSCommSend(Fd, 0, did, sf, xid, msg, len, hd)
        End If
        DispData(2, hd, did, sf, rtn, msg, len, rtn)
        SendS1F2H = rtn
    End Function

    ''' <summary>
    ''' Same as SendS1F2H but built from the "S1F2_E" definition; Equip uses this one and Host uses
    ''' the other.
    ''' </summary>
    Private Function SendS1F2E( _
                            ByVal did As Integer, _
                            ByVal xid As Integer) As Integer

        Dim hd(12) As Byte
        Dim msg(256) As Byte
        Dim kid(32) As Byte
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H102
        len = 0
        Td._TDSMDMssgInit(Md, 0, msg, 256, "S1F2_E")
        len = Td._TDSMDMssgEnd(Md, 0, msg)
        If (len < 0) Then
            rtn = len
        Else
            rtn = Td._TDSCommSend(Fd, 0, did, sf, xid, msg, len, hd)
        End If
        DispData(2, hd, did, sf, rtn, msg, len, rtn)
        SendS1F2E = rtn
    End Function

    ''' <summary>
    ''' Builds and sends S2F49 with the W bit. The static ct grows by one per call and sets the item
    ''' counts: ns = ct Mod 2 + 1 groups and nd = ct Mod 10 + 1 entries per group. For ct = 3, ns =
    ''' 2 and nd = 4, giving "LOTID (0003)", NOI1 = 2, and in each group NOI2 = 4 plus four WAFERID
    ''' and PPID pairs such as "WAFERID[0003-1-02]".
    ''' </summary>
    Private Function SendS2F49() As Integer

        Static ct As Integer
        Dim hd(12) As Byte
        Dim msg(1024) As Byte
        Dim kid(32) As Byte
        Dim ids(4) As Integer
        Dim ds, ks As String
        Dim ns, nd, i, j As Integer
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H8231
        len = 0
        ct += 1
        ns = (ct Mod 2) + 1
        nd = (ct Mod 10) + 1
        ds = String.Format("LOTID ({0,0:d4})", ct)
        Td._TDSMDMssgInit(Md, 0, msg, 1024, "S2F49")
        ' Strings are passed to _TDSMDMssgBuild with 0 as the fifth argument and arrays with 1;
        ' the key names the item, and the ":j" or ":j:i" suffix selects the group and entry.
        Td._TDSMDMssgBuild(Md, 0, msg, "LOTID", 0, ds)
        ids(0) = ns
        Td._TDSMDMssgBuild(Md, 0, msg, "NOI1", 1, ids)
        For j = 1 To ns
            ks = String.Format("NOI2:{0,0:d1}", j)
            ids(0) = nd
            Td._TDSMDMssgBuild(Md, 0, msg, ks, 1, ids)
            For i = 1 To nd
                ks = String.Format("WAFERID:{0,0:d1}:{1,0:d1}", j, i)
                ds = String.Format("WAFERID[{0,0:d4}-{1,0:d1}-{2,0:d2}]", ct, j, i)
                Td._TDSMDMssgBuild(Md, 0, msg, ks, 0, ds)
                ks = String.Format("PPID:{0,0:d1}:{1,0:d1}", j, i)
                ds = String.Format("PPID [{0,0:d4}-{1,0:d1}-{2,0:d2}]", ct, j, i)
                Td._TDSMDMssgBuild(Md, 0, msg, ks, 0, ds)
            Next i
        Next j
        ' Returns the built length, or a negative code that is passed on as the result without
        ' sending.
        len = Td._TDSMDMssgEnd(Md, 0, msg)
        If (len < 0) Then
            rtn = len
        Else
            rtn = Td._TDSCommSend(Fd, 0, 0, sf, 0, msg, len, hd)
        End If
        DispData(2, hd, 0, sf, rtn, msg, len, rtn)
        SendS2F49 = rtn
    End Function

    ''' <summary>
    ''' Replies with S2F50 (&amp;H232) to the given did and xid, carrying a LOTID from its own
    ''' static counter, which is numbered separately from SendS2F49's.
    ''' </summary>
    Private Function SendS2F50( _
                            ByVal did As Integer, _
                            ByVal xid As Integer) As Integer

        Static ct As Integer
        Dim hd(12) As Byte
        Dim msg(256) As Byte
        Dim kid(32) As Byte
        Dim ds As String
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H232
        len = 0
        ct += 1
        ds = String.Format("LOTID ({0,0:d4})", ct)
        Td._TDSMDMssgInit(Md, 0, msg, 256, "S2F50")
        Td._TDSMDMssgBuild(Md, 0, msg, "LOTID", 0, ds)
        len = Td._TDSMDMssgEnd(Md, 0, msg)
        If (len < 0) Then
            rtn = len
        Else
            rtn = Td._TDSCommSend(Fd, 0, did, sf, xid, msg, len, hd)
        End If
        DispData(2, hd, did, sf, rtn, msg, len, rtn)
        SendS2F50 = rtn
    End Function

    ''' <summary>
    ''' Sends S6F11 with the W bit, carrying DATAID from a static counter. The counter goes back to
    ''' 0 when it reaches &amp;H8000, so CShort never sees a value above 32767.
    ''' </summary>
    Private Function SendS6F11() As Integer

        Static ds As Integer
        Dim hd(12) As Byte
        Dim msg(256) As Byte
        Dim ids(4) As Short
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H860B
        len = 0
        ds += 1
        If (ds = &H8000) Then
            ds = 0
        End If
        Td._TDSMDMssgInit(Md, 0, msg, 256, "S6F11")
        ids(0) = CShort(ds)
        Td._TDSMDMssgBuild(Md, 0, msg, "DATAID", 1, ids)
        len = Td._TDSMDMssgEnd(Md, 0, msg)
        If (len < 0) Then
            rtn = len
        Else
            rtn = Td._TDSCommSend(Fd, 0, 0, sf, 0, msg, len, hd)
        End If
        DispData(2, hd, 0, sf, rtn, msg, len, rtn)
        SendS6F11 = rtn
    End Function

    ''' <summary>
    ''' Replies with S6F12 (&amp;H60C) built from the "S6F12" definition to the given did and xid.
    ''' </summary>
    Private Function SendS6F12( _
                            ByVal did As Integer, _
                            ByVal xid As Integer) As Integer

        Static cc As Integer
        Dim hd(12) As Byte
        Dim msg(256) As Byte
        Dim kid(32) As Byte
        Dim len, rtn As Integer
        Dim sf As Integer

        sf = &H60C
        len = 0
        Td._TDSMDMssgInit(Md, 0, msg, 256, "S6F12")
        len = Td._TDSMDMssgEnd(Md, 0, msg)
        If (len < 0) Then
            rtn = len
        Else
            rtn = Td._TDSCommSend(Fd, 0, did, sf, xid, msg, len, hd)
        End If
        DispData(2, hd, did, sf, rtn, msg, len, rtn)
        SendS6F12 = rtn
    End Function

#End Region

#Region " CALLBACK "

    ''' <summary>
    ''' Handles one result from the receive thread by showing it with tp = 1. When req is 0, rtn is
    ''' a non-negative length and xsf has the W bit &amp;H8000, it builds an automatic reply with
    ''' _TDSMDMssgAutoRes and sends it back with the same did and xid. The reply's key, name and
    ''' function code come back in kid, sf1 and sf2.
    ''' </summary>
    Private Function CBRecvProc( _
                            ByVal req As Integer, ByVal rtn As Integer, _
                            ByVal did As Integer, ByVal xsf As Integer, _
                            ByVal xid As Integer, ByVal xhd() As Byte, _
                            ByVal xmsg() As Byte) As Integer
        Dim hd(12) As Byte
        Dim msg(256) As Byte
        Dim kid As String
        Dim sf1 As String
        Dim st1, sf2 As Integer
        Dim len As Integer

        DispData(1, xhd, did, xsf, xid, xmsg, rtn, rtn)
        If ((req = 0) And (rtn >= 0)) Then
            If ((xsf And &H8000) <> 0) Then
                ' Auto respond.
                msg = xmsg
                kid = ""
                sf1 = ""
                len = Td._TDSMDMssgAutoRes(Md, 0, xhd, msg, rtn, 1024, kid, sf1, sf2)
                If (len >= 0) Then
                    ' sf2 holds stream and function in the same layout as sf; for example, sf2 =
                    ' &H102 prints S1F2.
                    st1 = CInt(sf2 / &H100)
                    Console.WriteLine("RECV {0} ..  Auto respond {1} [S{2}F{3}]", _
                                    kid, sf1, st1, sf2 And &HFF)
                    rtn = Td._TDSCommSend(Fd, 0, did, sf2, xid, msg, len, hd)
                    DispData(2, hd, did, sf2, xid, msg, len, rtn)
                Else
                    ' Result codes -930 and -931 are passed over without a message; any other
                    ' negative result is printed.
                    If ((len <> -930) And (len <> -931)) Then
                        Console.WriteLine("RECV Auto response error ({0})", len)
                    End If
                End If
            End If
        End If
        CBRecvProc = 0
    End Function

    ' Receive process thread.
    Private Sub RecvProcThread(ByVal param As Object)
        ' Polls _TDSCommRecv until Break is nonzero, waits 100 ms whenever it returns -951, and
        ' passes every other result to CBRecvProc.
        Dim hd(12) As Byte
        Dim msg(1024) As Byte
        Dim did, said, xid As Integer
        Dim fun, rtn As Integer

        While (Break = 0)
            fun = 0
            rtn = Td._TDSCommRecv(Fd, 0, did, said, xid, msg, 1024, hd)
            If (rtn = -951) Then
                ' No data.
                Sleep(100)
            Else
                ' Codes from -999 to -960 become req = -rtn - 900 (for example, -991 gives 91), so
                ' CBRecvProc shows them but does not auto-reply; all other results keep req = 0.
                If ((-1000 < rtn) And (rtn < -959)) Then
                    fun = -rtn - 900
                End If
                CBRecvProc(fun, rtn, did, said, xid, hd, msg)
            End If
        End While
    End Sub
#End Region

#Region "MAIN "
    ''' <summary>
    ''' Expects "h" for host or "e" for equipment as the first argument, and prints usage for
    ''' anything else. Td is created before either side runs, and the function returns 0 in every
    ''' case.
    ''' </summary>
    Public Function main(ByVal argv() As String) As Integer

        If (argv.Length() < 1) Then
            Console.WriteLine("Usage: VBIo {h|e}")
        Else
            If ((argv(0) <> "h") And (argv(0) <> "e")) Then
                Console.WriteLine("Usage: VBIo {h|e}")
            Else
                Td = New TDS
                If (argv(0) = "h") Then
                    Host()
                Else
                    Equip()
                End If
            End If
        End If
        main = 0
    End Function
#End Region

#Region " HOST "
    ''' <summary>
    ''' Runs the host side: opens the link with the "HOST" section, starts the receive thread, then
    ''' loops on menu input until 0 is entered. When the open fails, the loop is skipped. On exit it
    ''' sets Break and releases the message handle and the link.
    ''' </summary>
    Private Sub Host()

        Dim did, a_did, xid, a_xid As Integer
        Dim hd(12) As Byte
        Dim msg(1024) As Byte
        Dim sel, sf, rtn As Integer
        Dim inp As String

        OType = 0 : Break = 0
        sf = 0

        Fd = Td._TDSCommOpen(2, PARAMFILE, "HOST")
        If (Fd >= 0) Then
            Console.WriteLine("(H) Opened ({0})", Fd)

            ' 32 * 512 = 16384 is passed as the first argument together with Fd.
            Md = Td._TDSMDMssgInitialize(32 * 512, Fd, "")
            Dim th As New Threading.Thread( _
                    New Threading.ParameterizedThreadStart(AddressOf RecvProcThread))
            th.Start("")

            While (True)
                rtn = 0
                Console.Write("Req (0:Exit 2:Send) : ")
                inp = Console.ReadLine
                ' Empty or non-numeric input gives 0, and so Exit.
                sel = Val(inp)

                If (sel = 0) Then
                    Exit While

                ElseIf (sel = 1) Then
                    ' Choice 1 receives directly; on success, did and xid are kept in a_did and
                    ' a_xid for the reply choices 6 and 7.
                    rtn = Td._TDSCommRecv(Fd, 0, did, sf, xid, msg, 1024, hd)
                    If (rtn >= 0) Then
                        a_did = did
                        a_xid = xid
                    End If
                    DispData(1, hd, did, sf, xid, msg, rtn, rtn)

                ElseIf (sel = 2) Then
                    Console.Write("Message(1:S1F1 2:S2F49) : ")
                    inp = Console.ReadLine

                    Select Case Val(inp)
                        Case 1
                            rtn = SendS1F1()

                        Case 2
                            rtn = SendS2F49()

                        ' Choices 6 and 7 are not listed in the prompt; they answer the last
                        ' message received through choice 1.
                        Case 6
                            rtn = SendS1F2H(a_did, a_xid)

                        Case 7
                            rtn = SendS6F12(a_did, a_xid)
                    End Select
                End If

                ' Reports results below -999 or from -899 to -1; the -900 to -999 status codes
                ' were already shown by DispData. For example, -19 is reported and -951 is not.
                If ((rtn < -999) Or ((-900 < rtn) And (rtn < 0))) Then
                    Console.WriteLine("(H) I/O Error ({0})", rtn)
                End If
            End While
        End If

        Break = 1

        If (Md > 0) Then
            Td._TDSMDMssgTerminate(Md, 0)
        End If

        If (Fd > 0) Then
            Td._TDSCommClose(Fd, 0)
        Else
            Console.WriteLine("(H) Error ({0})", Fd)
        End If
    End Sub
#End Region

#Region " EQUIP "

    ''' <summary>
    ''' Runs the equipment side like Host, using the "EQUIP" section. Before the menu it sends two
    ''' requests with no body, &amp;H100 and then &amp;H200, printing "Connected" and "Selected";
    ''' the menu runs only when both return &gt;= 0. After the menu, &amp;H900 is sent and
    ''' "Separate" is printed on success.
    ''' </summary>
    Private Sub Equip()

        Dim did, a_did, xid, a_xid As Integer
        Dim hd(12) As Byte
        Dim msg(1024) As Byte
        Dim sel, sf, rtn As Integer
        Dim inp As String

        OType = 1 : Break = 0
        sf = 0

        Fd = Td._TDSCommOpen(2, PARAMFILE, "EQUIP")
        If (Fd >= 0) Then
            Console.WriteLine("(E) Opened ({0})", Fd)

            Md = Td._TDSMDMssgInitialize(32 * 512, Fd, "")
            Dim th As New Threading.Thread( _
                    New Threading.ParameterizedThreadStart(AddressOf RecvProcThread))
            th.Start("")

            If (Td._TDSCommSend(Fd, &H100, 0, 0, 0, msg, 0, hd) >= 0) Then
                Console.WriteLine("(E) Connected")

                ' The second request is made only after the first succeeds, so a failed first
                ' request goes straight to cleanup.
                If (Td._TDSCommSend(Fd, &H200, 0, 0, 0, msg, 0, hd) >= 0) Then
                    Console.WriteLine("(E) Selected")

                    While (True)
                        rtn = 0
                        Console.Write("Req (0:Exit 2:Send) : ")
                        inp = Console.ReadLine
                        sel = Val(inp)

                        If (sel = 0) Then
                            Exit While

                        ElseIf (sel = 1) Then
                            rtn = Td._TDSCommRecv(Fd, 0, did, sf, xid, msg, 1024, hd)
                            If (rtn >= 0) Then
                                a_did = did
                                a_xid = xid
                            End If
                            DispData(1, hd, did, sf, xid, msg, rtn, rtn)

                        ElseIf (sel = 2) Then
                            Console.Write("Message(1:S1F1 2:S6F11) : ")
                            inp = Console.ReadLine

                            Select Case Val(inp)
                                Case 1
                                    rtn = SendS1F1()

                                Case 2
                                    rtn = SendS6F11()

                                ' Choices 6 and 7 reply to the last message received through
                                ' choice 1, with S1F2 from "S1F2_E" or with S2F50.
                                Case 6
                                    rtn = SendS1F2E(a_did, a_xid)

                                Case 7
                                    rtn = SendS2F50(a_did, a_xid)
                            End Select
                        End If

                        If ((rtn < -999) Or ((-900 < rtn) And (rtn < 0))) Then
                            Console.WriteLine("(E) I/O Error ({0})", rtn)
                        End If
                    End While

                    rtn = Td._TDSCommSend(Fd, &H900, 0, 0, 0, msg, 0, hd)
                    If (rtn >= 0) Then
                        Console.WriteLine("(E) Separate")
                    End If
                End If
            End If
        End If

        ' Cleanup runs on every path, including a failed open, connect or select.
        Break = 1

        If (Md > 0) Then
            Td._TDSMDMssgTerminate(Md, 0)
        End If

        If (Fd > 0) Then
            Td._TDSCommClose(Fd, 0)
        Else
            Console.WriteLine("(E) Error ({0})", Fd)
        End If
    End Sub
#End Region

End Module
