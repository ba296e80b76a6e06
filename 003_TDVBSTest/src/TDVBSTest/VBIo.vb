' A console test program that runs one side of a SECS link, host or equipment, through the
' TDVBL.TDS library. Main turns command-line option bits into shared settings. Host or Equip then
' opens the port named by a section of Sample.ini, waits for the Selected state and runs a
' numbered menu of receive, send, continuous send and statistics. Every sent or received message
' goes through DispData, which holds a lock while it prints the header and, through DispSECSMssg,
' the decoded body. When enabled, RecvProcThread polls the port and hands each result to
' CBRecvProc, which answers primaries with the matching SendSxFy builder or with the library's
' auto-response. Both threads share Fd, Md, the option fields and the Break flag, so the thread is
' started only after the port is open and is stopped by setting Break to 1.
Imports System.Threading

Namespace TDVBSTest
Class VBIo
    ''' <summary>
    ''' Win32 Sleep, with the argument in milliseconds; every polling and pacing delay in this class
    ''' goes through it.
    ''' </summary>
    Private Declare Sub Sleep Lib "kernel32" (ByVal ms As Integer)

    ''' <summary>
    ''' Library instance shared by every method; it is created at the start of Main, so nothing else
    ''' may run before Main.
    ''' </summary>
    Private Shared Td As TDVBL.TDS

    Const PARAMFILE As String = "Sample.ini"

    ''' <summary>
    ''' Library calls report these codes negated, so a failure with E_NODEV comes back as -19;
    ''' DispData and the menus compare against the negated values.
    ''' </summary>
    Const E_BADF = 9
    Const E_BUSY = 16
    Const E_NOMEM = 12
    Const E_NODEV = 19
    Const E_2BIG = 7

    'Request number at time of receiving
    Const E_NOTCONNECT = 999
    ''' <summary>
    ''' Codes 999 down to 980, plus 951, are connection and protocol status notices rather than
    ''' errors: DispData reports them together with the port status, and RecvProcThread turns those
    ''' from 999 to 960 into a nonzero req so that CBRecvProc sends no reply.
    ''' </summary>
    Const E_DESELECT = 998
    Const E_REJECT = 997
    Const E_SEPARATE = 996
    Const E_SELECT = 992
    Const E_CONNECT = 991
    Const E_RETRYOVER = 989
    Const E_T8TIMEDOUT = 988          'T8 Timeout occur
    Const E_T7TIMEDOUT = 987          'T7 Timeout occur
    Const E_T6TIMEDOUT = 986          'T6 Timeout occur
    Const E_T5TIMEDOUT = 985          'T5 Timeout occur
    Const E_T4TIMEDOUT = 984          'T4 Timeout occur
    Const E_T3TIMEDOUT = 983          'T3 Timeout occur
    Const E_T2TIMEDOUT = 982          'T2 Timeout occur
    Const E_T1TIMEDOUT = 981          'T1 Timeout occur
    Const E_ILLBLOCK = 980            'Illegal block#
    Const E_NODATA = 951              'No data

    Const SECS_MODE = 1

    'Bit pattern to use for parameters of _TDSUDrvOpen() function
    Const UDRV_MASK = &H8383FFFF
    Const FUNC_TYPE = 1               '0=Use _TDSCommXxxxx() function   1=Use _TDSUDrvXxxx() function
    Const HEADER_BO = 0               '0=System byte order   0x400=Network byte order
    Const MSSG_DISP_TYPE = 32         '0=TDS format display 32=SML format display
    Const MSSG_USE_NEXTL = 1
    Const MSSG_USE_FILE = 0
    Const USE_RECVTHREAD = 1
    Const SYNC_STATUS = 1

    Const SEND_WAIT = 200
    ''' <summary>
    ''' In continuous mode the extra SendSleep pause is taken whenever the pass counter is a
    ''' multiple of this value.
    ''' </summary>
    Const SEND_NO = 10                        'Send S6F11 10 times/1channel per second   (main thread)
    Const SEND_SLEEP = 1000
    ''' <summary>
    ''' Pause in ms after a failed send in continuous mode, on top of the normal pacing.
    ''' </summary>
    Const ERROR_SLEEP = 2000                  'Wait time   (main thread)

    'Bit pattern for option set via command
    Private Shared FuncType As Integer = FUNC_TYPE
    ''' <summary>
    ''' Nonzero adds &amp;H2000 to the send and thread-receive option words and makes menu option 1
    ''' call the HeaderBO conversion on the returned header.
    ''' </summary>
    Private Shared HeaderBO As Integer = HEADER_BO
    ''' <summary>
    ''' 32 (&amp;H20) makes (sp And &amp;H70) exceed &amp;H10 in DispSECSMssg, which turns on the
    ''' printed closing "&gt;" lines for nested lists; 0 turns them off.
    ''' </summary>
    Private Shared MssgDispType As Integer = MSSG_DISP_TYPE
    Private Shared MssgUseNextL As Integer = 1            '0=Not use _TDSMssgNext() function for SECS message display   1=Use
    ''' <summary>
    ''' When &amp;H80, message bodies are built from and decoded against the definition file opened
    ''' into Md, and received primaries with the wait bit get library auto-responses instead of the
    ''' fixed replies.
    ''' </summary>
    Private Shared MssgUseFile As Integer = 0             '0=Not use SECS message definition file   0x80=Use
    ''' <summary>
    ''' 1 starts RecvProcThread once the port is open; 0 leaves all receiving to menu option 1 and
    ''' to the wait-for-Selected loop.
    ''' </summary>
    Private Shared UseRecvThrd As Integer = 1             '0=Main thread executes recv processing   1=Recv processing thread.
    ''' <summary>
    ''' Nonzero makes Host and Equip open the port with &amp;H1002 instead of 2 and skip the receive
    ''' call in their wait loops.
    ''' </summary>
    Private Shared SyncStatus As Integer = 1              '0=No synchronization of connection status

    'Variables related to sending
    Private Shared SendWait As Integer = 200              'Message sending interval
    Private Shared SendSleep As Integer = 1000            'Wait time  (main thread)

    ''' <summary>
    ''' Descriptor returned by the open call; a negative value means the open failed and is printed
    ''' at ENDF, and every later library call on the port takes it.
    ''' </summary>
    Private Shared Fd As Integer = 0                      'SECS port descriptor
    ''' <summary>
    ''' Set by _TDSMDMssgInitialize only when the definition file option is on; it stays 0
    ''' otherwise, which is why cleanup tests Md &gt; 0.
    ''' </summary>
    Private Shared Md As Integer = 0                      'SECS message definition descriptor
    ''' <summary>
    ''' Host sets 0 and Equip sets 1; CBRecvProc reads it to choose which S1F2 body answers an S1F1.
    ''' </summary>
    Private Shared OType As Integer = 0                   'Transmitting message type 0=S1F2 ACK, 1=S1F2 NG
    ''' <summary>
    ''' Written by the main thread and by the Ctrl+C handler, read by the RecvProcThread loop; 1
    ''' ends both that thread and the continuous-send loop.
    ''' </summary>
    Private Shared Break As Integer = 0                   'Stop flag
    ''' <summary>
    ''' Lock object held by DispData for its whole output, so lines printed by the receive thread
    ''' and the main thread do not interleave.
    ''' </summary>
    Private Shared Cs1 As New Object                      'Mutual exclusion flag

    ''' <summary>
    ''' Prints the closing "&gt;" of each SML list level from la down to no+1, indenting level i by
    ''' 2*i spaces, and prints nothing when la &lt;= no. Example: la = 3, no = 1 prints "&gt;" after
    ''' 6 spaces, then "&gt;" after 4 spaces.
    ''' </summary>
    Private Shared Sub DispSECSMssgRightParentheses(ByVal la As Integer, ByVal no As Integer)

        Dim i, j As Integer

        For i = la To no + 1 Step -1
            For j = 1 To i
                Console.Write("  ")
            Next
            Console.WriteLine(">")
        Next

    End Sub

    ''' <summary>
    ''' Prints one header line for a message and then, when len &gt; 0, walks its body item by item.
    ''' tp indexes STYPE (0 SRES, 1 RECV, 2 SEND); sf holds the stream in bits 8-14, the function in
    ''' the low byte and the wait bit in bit 15.
    ''' </summary>
    Private Shared Sub DispSECSMssg(ByVal tp As Integer, ByVal hd() As Byte, ByVal did As Integer, ByVal sf As Integer, _
                             ByVal xid As Integer, ByVal msg() As Byte, ByVal len As Integer)

        Dim STYPE() As String = {"SRES", "RECV", "SEND"}
        Dim sp As Integer
        Dim sb, db As Integer
        Dim nl As Integer
        Dim mdn, sz, txt As String
        Dim dn, tsz, esz As Integer
        Dim wk As String
        Dim k, n As Integer
        Dim d() As Byte
        Dim d1() As SByte
        Dim d2() As Short
        Dim d4() As Integer
        Dim d8() As Long
        Dim u1() As Byte
        Dim u2() As UShort
        Dim u4() As UInteger
        Dim u8() As ULong
        Dim f4() As Single
        Dim f8() As Double
        Dim sxid, scmd As String
        Dim r, m, n_l, c, h As Integer
        Dim nm As String

        ' Scratch buffers: d receives one item's raw bytes (256 are requested), and each typed
        ' array is sized to hold at least as many bytes so Buffer.BlockCopy can refill it from d
        ' for display.
        d = New Byte(256) {}
        d1 = New SByte(256) {}
        d2 = New Short(128) {}
        d4 = New Integer(64) {}
        d8 = New Long(32) {}
        u1 = New Byte(256) {}
        u2 = New UShort(128) {}
        u4 = New UInteger(64) {}
        u8 = New ULong(32) {}
        f4 = New Single(64) {}
        f8 = New Double(32) {}

        sb = 0
        sxid = " "
        ' Bit 15 of the device ID is flagged as R and bit 15 of the stream/function word (the
        ' SECS-II wait bit) as W; these bits are not removed from did before it is printed.
        If ((did And &H8000) <> 0) Then
            sxid = "R"
        End If
        scmd = " "
        If ((sf And &H8000) <> 0) Then
            scmd = "W"
        End If

        ' sp combines the definition-file bit (&H80) with the display format (&H20 for SML) and
        ' later gets a direction flag; only its &H70 bits are tested below.
        sp = MssgUseFile Or MssgDispType

        ' A negative device ID, such as the -1 passed by unsolicited sends, is printed in decimal;
        ' any other is printed in hex, so 1 becomes 0x0001.
        If (did < 0) Then
            mdn = String.Format("{0,6}", did)
        Else
            mdn = String.Format("0x{0:x4}", did)
        End If
        ' Example: sf = &H8231 gives (&H0200)/&H100 = 2 and &H31 = 49, so "S2F49"; the &H7F00 mask
        ' keeps the wait bit out of the stream number.
        sz = String.Format("S{0}F{1}", (sf And &H7F00) / &H100, sf And &HFF)
        ' The 32-bit transaction ID is printed as two 16-bit halves, upper then lower, followed by
        ' the first ten header bytes in hex.
        Console.WriteLine("[{0}]  Dev={1,6}  {2,8}  {3}{4}  XId=0x{5:x4}.{6:x4}  Len={7,4}  Head=0x{8:x2},{9:x2},{10:x2},{11:x2},{12:x2},{13:x2},{14:x2},{15:x2},{16:x2},{17:x2}", _
                          New Object() {STYPE(tp), mdn, sz, sxid, scmd, xid >> 16 And &HFFFF, xid And &HFFFF, len, hd(0), hd(1), hd(2), hd(3), hd(4), hd(5), hd(6), hd(7), hd(8), hd(9)})

        ' nl carries the find options: &H8000 when a definition file is in use, plus &H3000 for
        ' received messages (tp = 1) or &H2000 otherwise; sp gets the same direction flag.
        If ((MssgUseFile And &H80) <> 0) Then
            nl = &H8000
        Else
            nl = 0
        End If

        If (len > 0) Then
            If (tp = 1) Then
                sp = sp Or &H3000
                nl = nl Or &H3000
            Else
                sp = sp Or &H2000
                nl = nl Or &H2000
            End If

            mdn = ""
            ' A positive sb is a handle for the walk below and is passed to _TDSMssgExit once the
            ' walk ends; mdn may come back holding a name, which is then printed in brackets.
            sb = Td._TDSMssgFind(nl, msg, len, Fd, hd, mdn)

            If (sb > 0) Then

                If mdn <> "" Then
                    Console.WriteLine("[{0}]", mdn)
                End If

                k = 0
                Do

                    ' There are two walkers. _TDSMssgNext returns the raw item in d (or its text
                    ' in wk) with its format code and sizes, and this branch formats the first two
                    ' values itself; _TDSMssgNextL returns a ready-made text line. A negative
                    ' return from either ends the loop.
                    If (MssgUseNextL = 0) Then
                        wk = ""
                        db = Td._TDSMssgNext(sb, 0, msg, dn, tsz, esz, d, 256, wk)
                        ' The low six bits are the SECS-II format code that the Select maps: 0
                        ' list, 8 binary, 9 boolean, 16 to 18 text, 24 to 28 signed, 32 and 36
                        ' float, 40 to 44 unsigned.
                        dn = dn And &H3F
                        If (db < 0) Then
                            Exit Do
                        End If

                        Console.Write("0x{0:x2}:{1}*{2,3:d}:", dn, tsz, esz)
                        Select Case dn
                            Case 0
                                Console.WriteLine("L [{0,2:d}]", esz)
                            Case 8
                                Console.WriteLine("B [{0,2:d}]=0x{1,0:x2},{2,0:x2}", esz, d(0), d(1))
                            Case 9
                                Console.WriteLine("T [{0,2:d}]={1,0},{2,0}", esz, d(0), d(1))
                            Case 16
                                Console.WriteLine("A [{0,2:d}]={1}", esz, wk)
                            Case 17
                                Console.WriteLine("J [{0,2:d}]={1}", esz, wk)
                            Case 18
                                ' K items are decoded from the raw bytes as Shift-JIS, with esz as
                                ' the byte count.
                                Console.WriteLine("K [{0,2:d}]={1}", esz, System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(d, 0, esz))
                            Case 24
                                ' Buffer.BlockCopy reinterprets tsz*esz raw bytes as the element
                                ' type; with tsz = 8 and esz = 2, 16 bytes fill d8(0) and d8(1).
                                ' Only the first two values are printed, whatever the count.
                                Buffer.BlockCopy(d, 0, d8, 0, tsz * esz)
                                Console.WriteLine("I8[{0,2:d}]={1},{2}", esz, d8(0), d8(1))
                            Case 25
                                Buffer.BlockCopy(d, 0, d1, 0, tsz * esz)
                                Console.WriteLine("I1[{0,2:d}]={1},{2}", esz, d1(0), d1(1))
                            Case 26
                                Buffer.BlockCopy(d, 0, d2, 0, tsz * esz)
                                Console.WriteLine("I2[{0,2:d}]={1},{2}", esz, d2(0), d2(1))
                            Case 28
                                Buffer.BlockCopy(d, 0, d4, 0, tsz * esz)
                                Console.WriteLine("I4[{0,2:d}]={1},{2}", esz, d4(0), d4(1))
                            Case 32
                                Buffer.BlockCopy(d, 0, f8, 0, tsz * esz)
                                Console.WriteLine("F8[{0,2:d}]={1},{2}", esz, f8(0), f8(1))
                            Case 36
                                Buffer.BlockCopy(d, 0, f4, 0, tsz * esz)
                                Console.WriteLine("F4[{0,2:d}]={1},{2}", esz, f4(0), f4(1))
                            Case 40
                                Buffer.BlockCopy(d, 0, u8, 0, tsz * esz)
                                Console.WriteLine("U8[{0,2:d}]={1},{2}", esz, u8(0), u8(1))
                            Case 41
                                Buffer.BlockCopy(d, 0, u1, 0, tsz * esz)
                                Console.WriteLine("U1[{0,2:d}]={1},{2}", esz, u1(0), u1(1))
                            Case 42
                                Buffer.BlockCopy(d, 0, u2, 0, tsz * esz)
                                Console.WriteLine("U2[{0,2:d}]={1},{2}", esz, u2(0), u2(1))
                            Case 44
                                Buffer.BlockCopy(d, 0, u4, 0, tsz * esz)
                                Console.WriteLine("U4[{0,2:d}]={1},{2}", esz, u4(0), u4(1))
                        End Select
                    Else
                        txt = ""
                        ' The value returned in db serves as the item's nesting level: SML closing
                        ' lines for levels deeper than db are printed first, and k keeps the level
                        ' for the next item.
                        db = Td._TDSMssgNextL(sb, sp, msg, dn, esz, txt)
                        dn = dn And &H3F
                        If (db < 0) Then
                            Exit Do
                        End If

                        ' Only SML display, where (sp And &H70) = &H20, prints closing brackets.
                        ' Example: an item at level 0 that follows items at level 2 (k = 2) first
                        ' closes levels 2 and 1.
                        If ((sp And &H70) > &H10) Then
                            DispSECSMssgRightParentheses(k, db)
                        End If

                        k = db
                        Console.WriteLine("  {0}", txt)

                        ' An empty list (format 0, count 0) opens and closes at once, so its ">"
                        ' is printed right after it at level k+1.
                        If (((sp And &H70) > &H10) And dn = 0 And esz = 0) Then
                            DispSECSMssgRightParentheses(k + 1, k)
                        End If
                    End If

                Loop

                ' After the last item, every level still open down to 1 is closed.
                If (MssgUseNextL <> 0) Then
                    If ((sp And &H70) > &H10) Then
                        DispSECSMssgRightParentheses(k, 0)
                    End If
                End If

                ' Paired with the sb handle from _TDSMssgFind and reached only when sb was
                ' positive.
                Td._TDSMssgExit(sb, 0, msg)

            End If

            ' Named-item lookup through the definition file runs only when the file is on and
            ' _TDSMssgNext mode is used; the wait bit is cleared so that sf matches the plain
            ' values tested below.
            If (((MssgUseFile And &H80) <> 0) And MssgUseNextL = 0) Then
                sf = sf And &H7FFF
                If (Td._TDSMDMssgFind(Md, 0, msg, len, sf, mdn) > 0) Then

                    Console.WriteLine("Message Definition Name = '{0}'", mdn)

                    ' 277 = &H115 is S1F21, 278 = &H116 is S1F22, &H231 is S2F49 and &H60B is
                    ' S6F11. Each _TDSMDMssgNext result r gives how many values to print, and a
                    ' negative r skips that item.
                    If (sf = 277) Then
                        'Function element check source for S1F21 message
                        r = Td._TDSMDMssgNext(Md, 0, msg, "VB", 0, d)
                        If (r >= 0) Then
                            Console.Write("VB          [{0,2:d}]=0x", r)
                            For m = 0 To r - 1
                                Console.Write("{0,0:x2} ", d(m))
                            Next
                            Console.WriteLine("")
                        End If
                        wk = ""
                        r = Td._TDSMDMssgNext(Md, 0, msg, "MDLN", 0, wk)
                        If (r >= 0) Then
                            Console.WriteLine("MDLN        [{0,2:d}]='{1}'", r, wk)
                        End If
                        wk = ""
                        r = Td._TDSMDMssgNext(Md, 0, msg, "SOFTREV", 0, wk)
                        If (r >= 0) Then
                            Console.WriteLine("SOFTREV     [{0,2:d}]='{1}'", r, wk)
                        End If
                        r = Td._TDSMDMssgNext(Md, 0, msg, "VI4", 0, d4)
                        If (r >= 0) Then
                            Console.Write("VI4         [{0,2:d}]=", r)
                            For m = 0 To r - 1
                                Console.Write("{0} ", d4(m))
                            Next
                            Console.WriteLine("")
                        End If
                        r = Td._TDSMDMssgNext(Md, 0, msg, "VF4", 0, f4)
                        If (r >= 0) Then
                            Console.Write("VF4         [{0,2:d}]=", r)
                            For m = 0 To r - 1
                                Console.Write("{0:e} ", f4(m))
                            Next
                            Console.WriteLine("")
                        End If

                    ElseIf (sf = 278) Then
                        'Function element check source for S1F22 message
                        r = Td._TDSMDMssgNext(Md, 0, msg, "VT", 0, d)
                        If (r >= 0) Then
                            Console.Write("VT          [{0,2:d}]=0x", r)
                            For m = 0 To r - 1
                                Console.Write("{0,0:x2} ", d(m))
                            Next
                            Console.WriteLine("")
                        End If
                        wk = ""
                        r = Td._TDSMDMssgNext(Md, 0, msg, "COMMENT", 0, wk)
                        If (r >= 0) Then
                            Console.WriteLine("COMMENT     [{0,2:d}]='{1}'", r, wk)
                        End If
                        r = Td._TDSMDMssgNext(Md, 0, msg, "AU8", 0, u8)
                        If (r >= 0) Then
                            Console.Write("AU8         [{0,2:d}]=", r)
                            For m = 0 To r - 1
                                Console.Write("{0} ", u8(m))
                            Next
                            Console.WriteLine("")
                        End If
                        r = Td._TDSMDMssgNext(Md, 0, msg, "VF8", 0, f8)
                        If (r >= 0) Then
                            Console.Write("VF8         [{0,2:d}]=", r)
                            For m = 0 To r - 1
                                Console.Write("{0:e} ", f8(m))
                            Next
                            Console.WriteLine("")
                        End If

                    ElseIf (sf = &H231) Then
                        ' For S2F49, NOI1 gives the lot count, NOI2:c the wafer count of lot c and
                        ' WAFERID:c:n each wafer ID, the same names SendS2F49 fills, with indexes
                        ' from 1. Example: NOI1 = 2 and NOI2:1 = 3 read WAFERID:1:1 to WAFERID:1:3
                        ' before NOI2:2.
                        If (Td._TDSMDMssgNext(Md, 0, msg, "NOI1", 0, d4) > 0) Then
                            n_l = d4(0)
                            Console.WriteLine("NOI1        [{0,2:d}]", n_l)
                            wk = ""
                            For c = 0 To n_l - 1
                                nm = String.Format("NOI2:{0}", c + 1)
                                If (Td._TDSMDMssgNext(Md, 0, msg, nm, 0, d4) > 0) Then
                                    h = d4(0)
                                    Console.WriteLine("{0,-12:s}[{1,2:d}]", nm, h)
                                    For n = 0 To h - 1
                                        nm = String.Format("WAFERID:{0}:{1}", c + 1, n + 1)
                                        r = Td._TDSMDMssgNext(Md, 0, msg, nm, 0, wk)
                                        If (r >= 0) Then
                                            Console.WriteLine("{0,-12:s}[{1,2:d}]='{2}'", nm, r, wk)
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    ElseIf (sf = &H60B) Then
                        'Function element check source for S6F11 message
                        r = Td._TDSMDMssgNext(Md, 0, msg, "DATAID", 0, d2)
                        If (r >= 0) Then
                            Console.Write("DATAIDB     [{0,2:d}]=", r)
                            For m = 0 To r - 1
                                Console.Write("{0} ", d2(m))
                            Next
                            Console.WriteLine("")
                        End If
                    End If
                    ' Ends the definition lookup started by _TDSMDMssgFind and runs only when that
                    ' find returned a positive value.
                    Td._TDSMDMssgExit(Md, 0, msg)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Common display point for every send and receive result. If rtn &gt;= 0, the message is
    ''' shown; on E_NODEV or E_2BIG, the header is shown with length 0; on a status notice, a status
    ''' line is printed; on any other error, only the code. Always returns 0.
    ''' </summary>
    Private Shared Function DispData(ByVal tp As Integer, ByVal hd() As Byte, ByVal did As Integer, ByVal sf As Integer, _
                              ByVal xid As Integer, ByVal msg() As Byte, ByVal len As Integer, ByVal rtn As Integer) As Integer

        SyncLock Cs1

            Dim rt As Integer = 0

            If (rtn < 0) Then
                rt = 1
                ' Example: -19 (E_NODEV) is above -980, so it counts as an error; -988 (T8) lies
                ' in -999..-980, and -951 is excluded explicitly, so both go to the status branch.
                If ((rtn < -E_NOTCONNECT Or -E_ILLBLOCK < rtn) And rtn <> -E_NODATA) Then
                    Console.Write("ERROR  [{0}]", rtn)
                    If (rtn = -E_NODEV) Then
                        Console.WriteLine(" : No such device ID")
                        ' For these two errors the header is still shown, but len is forced to 0
                        ' so DispSECSMssg skips the body.
                        len = 0
                        rt = 0
                    ElseIf (rtn = -E_2BIG) Then
                        Console.WriteLine(" : Data size to large")
                        len = 0
                        rt = 0
                    Else
                        Console.WriteLine("")
                    End If
                Else
                    ' Status notices are printed with the current port status from the function
                    ' family in use; rt stays 1, so no message is shown for them.
                    Dim st As Integer
                    If (FuncType = 0) Then
                        st = Td._TDSCommStatus(Fd, 0)
                    Else
                        st = Td._TDSUDrvStatus(Fd, 0)
                    End If
                    Console.Write("STATUS = {0},{1} : ", -rtn, st)

                    Select Case -rtn
                        Case E_NODATA
                            Console.WriteLine("No data")
                        Case E_ILLBLOCK
                            Console.WriteLine("Illegal block#")
                        Case E_T1TIMEDOUT
                            Console.WriteLine("T1 Timeout occur")
                        Case E_T2TIMEDOUT
                            Console.WriteLine("T2 Timeout occur")
                        Case E_T3TIMEDOUT
                            Console.WriteLine("T3 Timeout occur")
                        Case E_T4TIMEDOUT
                            Console.WriteLine("T4 Timeout occur")
                        Case E_T5TIMEDOUT
                            Console.WriteLine("T5 Timeout occur")
                        Case E_T6TIMEDOUT
                            Console.WriteLine("T6 Timeout occur")
                        Case E_T7TIMEDOUT
                            Console.WriteLine("T7 Timeout occur")
                        Case E_T8TIMEDOUT
                            Console.WriteLine("T8 Timeout occur")
                        Case E_RETRYOVER
                            Console.WriteLine("Retry over")
                        Case E_CONNECT
                            Console.WriteLine("Connected")
                        Case E_SELECT
                            ' did and xid here are whatever the caller passed along with the
                            ' notice.
                            Console.WriteLine("Selected   (0x{0:x4})", did)
                        Case E_REJECT
                            Console.WriteLine("Rejected XId=0x{0:x4}", xid)
                        Case E_DESELECT
                            Console.WriteLine("Deselected (0x{0:x4})", did)
                        Case E_SEPARATE
                            Console.WriteLine("Separated  (0x{0:x4})", did)
                        Case E_NOTCONNECT
                            Console.WriteLine("Not connected")
                        Case Else
                            Console.WriteLine("")
                    End Select
                End If
            End If

            If (rt = 0) Then
                ' Runs inside the lock, so the whole display of one message stays together.
                DispSECSMssg(tp, hd, did, sf, xid, msg, len)
            End If

        End SyncLock

        Return 0

    End Function

    ''' <summary>
    ''' Sends a header-only S1F1 (req &amp;H8101: stream 1, function 1, wait bit set) with device ID
    ''' -1; rlen is 0, so no body is built.
    ''' </summary>
    Private Shared Function SendS1F1() As Integer

        Dim rhd(12) As Byte
        Dim rlen As Integer
        Dim rmsg(16) As Byte
        Dim req, rtn, ops As Integer

        req = &H8101

        ops = 0
        rlen = 0
        ' &H2000 goes into the send options whenever HeaderBO is on; every Send function repeats
        ' this step.
        If (HeaderBO <> 0) Then
            ops = &H2000
        End If
        If (FuncType = 0) Then
            rtn = Td._TDSCommSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
        Else
            rtn = Td._TDSUDrvSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
        End If

        DispData(2, rhd, -1, req, rtn, rmsg, rlen, rtn)
        Return (rtn)

    End Function

    ''' <summary>
    ''' Host reply to S1F1 (req &amp;H102, no wait bit): an empty list (format 0, count 0), or the
    ''' "S1F2_H" definition when the file is on. did and xid come from the received primary so the
    ''' reply is tied to it.
    ''' </summary>
    Private Shared Function SendS1F2H(ByVal did As Integer, ByVal xid As Integer) As Integer
        Dim rhd(12) As Byte
        Dim rmsg(256) As Byte
        Dim value(32) As Byte
        Dim rlen, h, ops, req, slen As Integer

        req = &H102

        ops = 0
        rlen = 0
        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 256, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 0, value)
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            Td._TDSMDMssgInit(Md, 0, rmsg, 256, "S1F2_H")
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        ' A negative length from the builder is not sent and is handed to DispData as the result,
        ' so a build failure is displayed like a send error; every Send function follows this
        ' pattern.
        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, did, req, slen, rmsg, rlen, slen)
        Return (slen)
    End Function

    ''' <summary>
    ''' Equipment-side reply to S1F1: a list of two 6-character ASCII items, format 16.
    ''' </summary>
    Private Shared Function SendS1F2E(ByVal did As Integer, ByVal xid As Integer) As Integer
        Dim rhd(12) As Byte
        Dim rmsg(256) As Byte
        Dim value(32) As Byte
        Dim rlen, h, ops, req, slen As Integer

        req = &H102

        ops = 0
        rlen = 0
        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 256, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, value)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 6, "EQUIP1")
            Td._TDSMssgBuild(h, 0, rmsg, 16, 6, "11.111")
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            ' With the definition file on, the body comes entirely from the "S1F2_E" entry;
            ' nothing is built here.
            Td._TDSMDMssgInit(Md, 0, rmsg, 256, "S1F2_E")
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, did, req, slen, rmsg, rlen, slen)
        Return (slen)
    End Function

    ''' <summary>
    ''' Sends S1F21 (&amp;H8115, wait bit set) with a body covering every format the Select in
    ''' DispSECSMssg handles, or the "S1F21_HE" definition. Built body: L[5]{L[2]{B[2], BOOLEAN[2]},
    ''' L[3]{A[6], J, K}, L[9]{I1, I2, I4, I8, U1, U2, U4, U8[2], U8[8]}, L[2]{F4, F8}, L[3]{A[300],
    ''' B[300], U2[150]}}; each list count matches the items that follow it.
    ''' </summary>
    Private Shared Function SendS1F21() As Integer

        Dim rhd(12) As Byte
        Dim rmsg(4096) As Byte
        Dim rlen, h, ops, req, slen, i, ch As Integer
        Dim ascii() As Byte = {1, 255}
        Dim ascii2() As Byte = {0, 1}
        Dim asc2 As String = "MSG61"
        Dim jis8 As String = "ｿﾌﾄ 06"
        Dim kanji As String = "これは ｺﾒﾝﾄ (VBIo) です"
        Dim i1() As SByte = {2, -128}
        Dim i2() As Short = {32767, -32768}
        Dim i4() As Integer = {2147483647 - 1, -2}
        Dim i8() As Long = {&H7FFFFFFFFFFFFFFF, &H800080008000800BL}
        Dim u1() As Byte = {&H7F, 255}
        Dim u2() As UShort = {32766, 65534}
        Dim u4() As UInteger = {2147483645, 4294967293}
        Dim u8() As ULong = {9223372036854775807UL, 9223512776490647563UL}
        Dim i8x() As Long = {7, -6, 5, -4, 3, -2, 1, 0}
        Dim f4() As Single = {9.876543E-21F, -8.6420975E+13F}
        Dim f8() As Double = {-1.92837465748392E+123, 9.182736454637282E-213}
        Dim hare(301) As Byte

        req = &H8115
        ops = 0
        rlen = 0
        If ((MssgUseFile And &H80) = 0) Then
            ' Fills hare(0..299) with the printable characters 32 to 126, wrapping back to 32, so
            ' hare(94) = 126 and hare(95) = 32; after the loop i is 300, so hare(300) gets the 0.
            ch = 32
            For i = 0 To 299
                hare(i) = CByte(ch)
                If (ch = 126) Then
                    ch = 32
                Else
                    ch = ch + 1
                End If
            Next
            hare(i) = 0
            h = Td._TDSMssgInit(0, rmsg, 4096, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 5, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 8, 2, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 9, 2, ascii2)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 3, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 6, asc2)
            Td._TDSMssgBuild(h, 0, rmsg, 17, 0, jis8)
            Td._TDSMssgBuild(h, 0, rmsg, 18, 0, kanji)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 9, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 25, 2, i1)
            Td._TDSMssgBuild(h, 0, rmsg, 26, 2, i2)
            Td._TDSMssgBuild(h, 0, rmsg, 28, 2, i4)
            Td._TDSMssgBuild(h, 0, rmsg, 24, 2, i8)
            Td._TDSMssgBuild(h, 0, rmsg, 41, 2, u1)
            Td._TDSMssgBuild(h, 0, rmsg, 42, 2, u2)
            Td._TDSMssgBuild(h, 0, rmsg, 44, 2, u4)
            Td._TDSMssgBuild(h, 0, rmsg, 40, 2, u8)
            ' Format 40 (U8) built from eight Long values, the second U8 item of the L[9].
            Td._TDSMssgBuild(h, 0, rmsg, 40, 8, i8x)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 36, 2, f4)
            Td._TDSMssgBuild(h, 0, rmsg, 32, 2, f8)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 3, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 300, hare)
            Td._TDSMssgBuild(h, 0, rmsg, 8, 300, hare)
            Td._TDSMssgBuild(h, 0, rmsg, 42, 150, hare)
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            Td._TDSMDMssgInit(Md, 0, rmsg, 4096, "S1F21_HE")
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If
        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, -1, req, slen, rmsg, rlen, slen)
        Return (slen)
    End Function

    ''' <summary>
    ''' Reply to S1F21 (req &amp;H116, no wait bit) using the caller's did and xid: an L[4] with the
    ''' same first four sublists as SendS1F21 but with values at or near the limits of each type, or
    ''' the "S1F22_HE" definition.
    ''' </summary>
    Private Shared Function SendS1F22(ByVal did As Integer, ByVal xid As Integer) As Integer

        Dim ascii() As Byte = {2, &HFE}
        Dim ascii2() As Byte = {1, 0}
        Dim asc2 As String = "MSG62"
        Dim jis8 As String = "ﾚﾋﾞｼﾞｮﾝ"
        Dim kanji As String = "This is コメント (VBIo)"
        Dim i1() As SByte = {&H7F, -2}
        Dim i2() As Short = {32767, -32768}
        Dim i4() As Integer = {2147483647 - 1, &H80000000}
        Dim i8() As Long = {&H8000000000000000L, 9223372036854775807 - 1}
        Dim u1() As Byte = {&HFE, 255}
        Dim u2() As UShort = {&HFFFE, 65535}
        Dim u4() As UInteger = {&HFFFFFFFEUI, &HFFFFFFFFUI}
        Dim u8() As ULong = {&HFFFFFFFFFFFFFFFEUL, &HFFFFFFFFFFFFFFFFUL}
        Dim i8x() As Long = {-1, 2, -3, 4, -5, 6, -7, 0}
        Dim f4() As Single = {7.8901235E-12F, -4.321099E+31F}
        Dim f8() As Double = {5.647382910192838E+189, -3.2109876543210986E-179}
        Dim rhd(12) As Byte
        Dim rmsg(4096) As Byte
        Dim rlen, h, ops, req, slen As Integer

        req = &H116

        ops = 0
        rlen = 0
        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 4096, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 4, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 8, 2, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 9, 2, ascii2)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 3, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 6, asc2)
            Td._TDSMssgBuild(h, 0, rmsg, 17, 0, jis8)
            Td._TDSMssgBuild(h, 0, rmsg, 18, 0, kanji)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 9, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 25, 2, i1)
            Td._TDSMssgBuild(h, 0, rmsg, 26, 2, i2)
            Td._TDSMssgBuild(h, 0, rmsg, 28, 2, i4)
            Td._TDSMssgBuild(h, 0, rmsg, 24, 2, i8)
            Td._TDSMssgBuild(h, 0, rmsg, 41, 2, u1)
            Td._TDSMssgBuild(h, 0, rmsg, 42, 2, u2)
            Td._TDSMssgBuild(h, 0, rmsg, 44, 2, u4)
            Td._TDSMssgBuild(h, 0, rmsg, 40, 2, u8)
            Td._TDSMssgBuild(h, 0, rmsg, 40, 8, i8x)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, ascii)
            Td._TDSMssgBuild(h, 0, rmsg, 36, 2, f4)
            Td._TDSMssgBuild(h, 0, rmsg, 32, 2, f8)
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            Td._TDSMDMssgInit(Md, 0, rmsg, 4096, "S1F22_HE")
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            End If
        End If
        DispData(2, rhd, did, req, slen, rmsg, rlen, slen)
        Return (slen)
    End Function

    ''' <summary>
    ''' Sends S2F49 (&amp;H8231, wait bit set) whose size changes with each call. The Static lotid
    ''' counts calls, lots = lotid Mod 2 + 1 and wafs = lotid Mod 10 + 1. Example: the first call
    ''' (lotid = 1) gives 2 lots of 2 wafers; lotid = 10 gives 1 lot of 1 wafer.
    ''' </summary>
    Private Shared Function SendS2F49() As Integer

        Static lotid As Integer = 0
        Dim rhd(12) As Byte
        Dim rmsg(4096) As Byte
        Dim rlen, h, ops, req, slen As Integer
        Dim ii, lot, lots, wafs As Integer
        Dim kk(32) As Byte
        Dim name As String
        Dim mmsg As String
        Dim mv(4) As Integer

        req = &H8231

        ops = 0
        rlen = 0
        lotid = lotid + 1
        lots = lotid Mod 2 + 1
        wafs = lotid Mod 10 + 1
        ' Example: lotid = 7 gives "LOTID (0007)"; wafer and PPID names add the lot and wafer
        ' numbers, as in "-1-03".
        name = String.Format("LOTID ({0,0:d4})", lotid)

        ' Built body: L[3]{B[1]=0, A "LOAD", L[4]{B[1]=1, B[1]=0, A[20] lot name,
        ' L[lots]{L[wafs]{L[2]{A[20] wafer, A[16] PPID}}}}}. kk(0) is set before each binary item
        ' because the same array carries its value.
        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 4096, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 3, kk)
            kk(0) = 0
            Td._TDSMssgBuild(h, 0, rmsg, 8, 1, kk)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 0, "LOAD")
            Td._TDSMssgBuild(h, 0, rmsg, 0, 4, kk)
            kk(0) = 1
            Td._TDSMssgBuild(h, 0, rmsg, 8, 1, kk)
            kk(0) = 0
            Td._TDSMssgBuild(h, 0, rmsg, 8, 1, kk)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 20, name)
            Td._TDSMssgBuild(h, 0, rmsg, 0, lots, kk)
            For ii = 1 To lots
                Td._TDSMssgBuild(h, 0, rmsg, 0, wafs, kk)
                For lot = 1 To wafs
                    Td._TDSMssgBuild(h, 0, rmsg, 0, 2, kk)
                    name = String.Format("WAFER({0,0:d4}-{1,0:d1}-{2,0:d2})", lotid, ii, lot)
                    Td._TDSMssgBuild(h, 0, rmsg, 16, 20, name)
                    name = String.Format("PPID ({0,0:d4}-{1,0:d1}-{2,0:d2})", lotid, ii, lot)
                    Td._TDSMssgBuild(h, 0, rmsg, 16, 16, name)
                Next
            Next
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            ' The definition path fills named items indexed as NOI2:lot, WAFERID:lot:wafer and
            ' PPID:lot:wafer, the names DispSECSMssg reads back; mv(0) carries each count.
            Td._TDSMDMssgInit(Md, 0, rmsg, 4096, "S2F49_H")
            Td._TDSMDMssgBuild(Md, 0, rmsg, "LOTID", 0, name)
            mv(0) = lots
            Td._TDSMDMssgBuild(Md, 0, rmsg, "NOI1", 1, mv)
            For ii = 1 To lots
                mmsg = String.Format("NOI2:{0,0:d1}", ii)
                mv(0) = wafs
                Td._TDSMDMssgBuild(Md, 0, rmsg, mmsg, 1, mv)
                For lot = 1 To wafs
                    mmsg = String.Format("WAFERID:{0,0:d1}:{1,0:d1}", ii, lot)
                    name = String.Format("WAFERID[{0,0:d4}-{1,0:d1}-{2,0:d2}]", lotid, ii, lot)
                    Td._TDSMDMssgBuild(Md, 0, rmsg, mmsg, 0, name)
                    mmsg = String.Format("PPID:{0,0:d1}:{1,0:d1}", ii, lot)
                    name = String.Format("PPID [{0,0:d4}-{1,0:d1}-{2,0:d2}]", lotid, ii, lot)
                    Td._TDSMDMssgBuild(Md, 0, rmsg, mmsg, 0, name)
                Next
            Next
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, -1, req, slen, rmsg, rlen, slen)
        Return (slen)
    End Function

    ''' <summary>
    ''' Reply to S2F49 (req &amp;H232) with the caller's did and xid: L[2]{B[1]=0, L[2]{A[16]
    ''' "PPID", A[20] lot name}}. The lot name is numbered by this function's own Static counter,
    ''' not taken from the received message.
    ''' </summary>
    Private Shared Function SendS2F50(ByVal did As Integer, ByVal xid As Integer) As Integer
        Static lot As Integer = 0
        Dim rhd(12) As Byte
        Dim rmsg(256) As Byte
        Dim kk(32) As Byte
        Dim rlen, h, ops, req, slen As Integer
        Dim name As String

        req = &H232

        ops = 0
        rlen = 0
        lot = lot + 1
        name = String.Format("LOTID ({0,0:d4})", lot)

        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 256, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, kk)
            kk(0) = 0
            Td._TDSMssgBuild(h, 0, rmsg, 8, 1, kk)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 2, kk)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 16, "PPID")
            Td._TDSMssgBuild(h, 0, rmsg, 16, 20, name)
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            Td._TDSMDMssgInit(Md, 0, rmsg, 256, "S2F50_E")
            Td._TDSMDMssgBuild(Md, 0, rmsg, "LOTID", 0, name)
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, did, req, slen, rmsg, rlen, slen)
        Return (slen)
    End Function

    ''' <summary>
    ''' Sends S6F11 carrying a data ID that rises with each call; the Or &amp;H8000 leaves
    ''' &amp;H860B unchanged because its wait bit is already set.
    ''' </summary>
    Private Shared Function SendS6F11() As Integer
        Static id As Integer = 0
        Dim rhd(12) As Byte
        Dim rmsg(256) As Byte
        Dim value2() As Short = {0, 0, 0, 0, 0}
        Dim value3() As UShort = {0, 0, 0, 0, 0}
        Dim rlen, h, ops, req, slen As Integer

        req = &H860B Or &H8000

        ops = 0
        rlen = 0
        id = id + 1
        ' id wraps from 32767 to 0, so it always fits the CShort used on the definition path; the
        ' values run 1..32767, then 0, 1 and so on.
        If (id = 32768) Then
            id = 0
        End If

        ' Built body: L[3]{U2 id, U2 8, L[3]{A[16] "DATA1", A[16] "DATA2", A[14]
        ' "YYYYMMDDhhmmss"}}; value3(0) is overwritten between the two U2 items.
        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 256, Fd)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 3, value2)
            value3(0) = CUShort(id)
            Td._TDSMssgBuild(h, 0, rmsg, 42, 1, value3)
            value3(0) = 8
            Td._TDSMssgBuild(h, 0, rmsg, 42, 1, value3)
            Td._TDSMssgBuild(h, 0, rmsg, 0, 3, value2)
            Td._TDSMssgBuild(h, 0, rmsg, 16, 16, "DATA1")
            Td._TDSMssgBuild(h, 0, rmsg, 16, 16, "DATA2")
            Td._TDSMssgBuild(h, 0, rmsg, 16, 14, "YYYYMMDDhhmmss")
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            Td._TDSMDMssgInit(Md, 0, rmsg, 256, "S6F11_E0")
            value2(0) = CShort(id)
            Td._TDSMDMssgBuild(Md, 0, rmsg, "DATAID", 1, value2)
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, -1, req, 0, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, -1, req, slen, rmsg, rlen, slen)
        Return (slen)

    End Function

    ''' <summary>
    ''' Reply to S6F11 (req &amp;H60C) with the caller's did and xid: one binary item of 0, or the
    ''' "S6F12_H" definition.
    ''' </summary>
    Private Shared Function SendS6F12(ByVal did As Integer, ByVal xid As Integer) As Integer

        Static ack As Integer = 0
        Dim rhd(12) As Byte
        Dim rmsg(256) As Byte
        Dim value(32) As Byte
        Dim rlen, h, ops, req, slen As Integer

        req = &H60C

        ' ops starts at 12 here, unlike the other Send functions, and is replaced by &H2000 when
        ' HeaderBO is on.
        ops = 12
        rlen = 0

        If ((MssgUseFile And &H80) = 0) Then
            h = Td._TDSMssgInit(0, rmsg, 256, Fd)
            value(0) = 0
            Td._TDSMssgBuild(h, 0, rmsg, 8, 1, value)
            rlen = Td._TDSMssgEnd(h, 0, rmsg)
        Else
            Td._TDSMDMssgInit(Md, 0, rmsg, 256, "S6F12_H")
            rlen = Td._TDSMDMssgEnd(Md, 0, rmsg)
        End If

        If (rlen < 0) Then
            slen = rlen
        Else
            If (HeaderBO <> 0) Then
                ops = &H2000
            End If
            If (FuncType = 0) Then
                slen = Td._TDSCommSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            Else
                slen = Td._TDSUDrvSend(Fd, ops, did, req, xid, rmsg, rlen, rhd)
            End If
        End If

        DispData(2, rhd, did, req, slen, rmsg, rlen, slen)
        Return (slen)

    End Function

    ''' <summary>
    ''' Handles one result from RecvProcThread. It displays the result as RECV and replies only to
    ''' an ordinary message (req = 0) that arrived without error. Without a definition file, the
    ''' reply is chosen by the exact stream/function word; with one, any primary with the wait bit
    ''' goes to the library's auto-response. Always returns 0.
    ''' </summary>
    Private Shared Function CBRecvProc(ByVal req As Integer, ByVal rtn As Integer, ByVal did As Integer, _
                                ByVal xsf As Integer, ByVal xid As Integer, ByVal xhd() As Byte, ByVal xmsg() As Byte) As Integer
        Dim hd(12) As Byte
        Dim msg(4096) As Byte
        Dim sdfunc As Integer = 0
        Dim slen As Integer

        DispData(1, xhd, did, xsf, xid, xmsg, rtn, rtn)
        ' Example: a received S1F1 arrives as xsf = &H8101; Host (OType 0) answers with the
        ' empty-list S1F2, and Equip (OType 1) with the two-item S1F2.
        If ((req = 0) And (rtn >= 0)) Then
            If ((MssgUseFile And &H80) = 0) Then
                If ((xsf = &H8101) And (OType = 0)) Then
                    SendS1F2H(did, xid)           'Transmit S1F2 host message
                ElseIf ((xsf = &H8101) And (OType = 1)) Then
                    SendS1F2E(did, xid)           'Transmit S1F2 equipment message
                ElseIf (xsf = &H8115) Then
                    SendS1F22(did, xid)           'Transmit S1F22 message
                ElseIf (xsf = &H8231) Then
                    SendS2F50(did, xid)           'Transmit S2F50 message
                ElseIf (xsf = &H860B) Then
                    SendS6F12(did, xid)           'Transmit S6F12 message
                End If
            ElseIf ((xsf And &H8000) <> 0) Then
                ' Arrays are reference types, so msg now refers to the received buffer, and that
                ' buffer (size 4096) is what _TDSMDMssgAutoRes gets and what is then sent with
                ' slen bytes.
                msg = xmsg
                Dim lnm As String = ""
                Dim mdn As String = ""
                Dim mf As Integer
                slen = Td._TDSMDMssgAutoRes(Md, 0, xhd, msg, rtn, 4096, lnm, mdn, mf)
                If (slen >= 0) Then
                    ' mf is the reply's stream/function word; mf / 256 rounded by CInt is shown as
                    ' the stream and mf And &HFF as the function. Example: mf = &H102 gives
                    ' 1.0078, shown as S1F2.
                    Dim mv As Integer = CInt(mf / 256)
                    Console.WriteLine("RECV {0} ..  Auto respond {1} [S{2}F{3}]", lnm, mdn, mv, mf And &HFF)
                    If (HeaderBO <> 0) Then
                        sdfunc = &H2000
                    End If
                    If (FuncType = 0) Then
                        rtn = Td._TDSCommSend(Fd, sdfunc, did, mf, xid, msg, slen, hd)
                    Else
                        rtn = Td._TDSUDrvSend(Fd, sdfunc, did, mf, xid, msg, slen, hd)
                    End If
                    DispData(2, hd, did, mf, xid, msg, slen, rtn)
                ElseIf (slen <> -930 And slen <> -931) Then
                    Console.WriteLine("RECV Auto response error ({0})", slen)
                End If
            End If
        End If

        Return (0)
    End Function

    ''' <summary>
    ''' Receive loop for the dedicated thread. It polls the port and sleeps 100 ms when nothing is
    ''' waiting. Everything else it reads, whether a message, an error or a status notice, goes to
    ''' CBRecvProc.
    ''' </summary>
    Private Shared Sub RecvProcThread(ByVal param As Object)

        Dim hd(12) As Byte
        Dim msg(4096) As Byte
        Dim rlen As Integer
        Dim did, ops, sf, xid As Integer
        Dim req As Integer

        ' Break is set to 1 at ENDF in Host or Equip, or by Ctrl+C while sending continuously. The
        ' thread finishes any receive call in progress before it sees the flag.
        While Break = 0  'Do until the exit flag is turned ON

            ' req is reset on every pass, so a status code from the previous pass cannot suppress
            ' a later reply.
            req = 0
            If (HeaderBO <> 0) Then
                ops = &H2000
            Else
                ops = 0
            End If

            If (FuncType = 0) Then
                rlen = Td._TDSCommRecv(Fd, ops, did, sf, xid, msg, 4096, hd)
            Else
                rlen = Td._TDSUDrvRecv(Fd, ops, did, sf, xid, msg, 4096, hd)
            End If

            ' -951 (E_NODATA) means the poll found nothing; the sleep keeps the loop from
            ' spinning.
            If (rlen = -E_NODATA) Then
                Sleep(100)
            Else
                ' Results from -999 to -960 are status notices, and req becomes their positive
                ' code minus 900; for example, -992 (Selected) gives 92, which stops CBRecvProc
                ' from replying. Other negative results keep req = 0 but still fail its rtn >= 0
                ' test.
                If ((rlen > -1000) And (rlen < -959)) Then
                    req = -rlen - 900
                End If
                CBRecvProc(req, rlen, did, sf, xid, hd, msg)    'Callback simulation
            End If
        End While

    End Sub

    ''' <summary>
    ''' Entry point. It prints the library version, builds the option bitmask from the compiled
    ''' defaults, lets the command line override options and timings, prints the result and then
    ''' runs Host or Equip according to argv(0). Returns 0 in every case.
    ''' </summary>
    Public Shared Function Main(ByVal argv() As String) As Integer

        Td = New TDVBL.TDS()

        Dim ver As Integer

        Dim sVer, sVBSData, sCompData As String
        Dim sDateVB, sTimeVB, sTimeExt As String
        sVer = ""
        sVBSData = ""
        sCompData = ""
        sDateVB = ""
        sTimeVB = ""
        sTimeExt = ""

        'Output of module version information
        ver = Td._TDSGetVersion(sVer, sVBSData, sCompData, sDateVB, sTimeVB, sTimeExt)
        Console.WriteLine("Version ={0,-20} {1,-20}", sVer, sVBSData)
        Console.WriteLine("Date    ={0,-20} {1,-20}", sCompData, sDateVB)
        Console.WriteLine("Compile ={0,-20} {1,-20}", sTimeVB, sTimeExt)
        Console.WriteLine("#of Bit ={0}", ver)

        Dim ops As Integer
        ' Rebuilds the option word from the current settings so the printout is meaningful even
        ' without an argument; with the compiled defaults it is &H1 + &H4 + &H8 + &H20 + &H8000 =
        ' &H802D (32813).
        ops = 0
        If (FuncType <> 0) Then
            ops = ops Or &H1
        End If
        If (HeaderBO <> 0) Then
            ops = ops Or &H2
        End If
        If (MssgDispType <> 0) Then
            ops = ops Or &H4
        End If
        If (MssgUseNextL <> 0) Then
            ops = ops Or &H8
        End If
        If (MssgUseFile <> 0) Then
            ops = ops Or &H10
        End If
        If (UseRecvThrd <> 0) Then
            ops = ops Or &H20
        End If
        If (SyncStatus <> 0) Then
            ops = ops Or &H8000
        End If

        'Parameter setting conversion
        If (argv.Length > 1) Then
            ' argv(1) may be hex with an "x" or "0x" prefix in either case, or decimal. For
            ' example, "x2d" and "0X2D" both give 45, which sets FuncType, SML display, MssgNextL
            ' and the receive thread and clears the other options, SyncStatus included. Text that
            ' is not a number makes Convert.ToInt32 throw.
            If ((argv(1).Length > 1) And (String.Compare(argv(1).Substring(0, 1), "x", True) = 0)) Then
                ops = Convert.ToInt32(argv(1).Substring(1), 16)
            ElseIf ((argv(1).Length > 2) AndAlso (String.Compare(argv(1).Substring(0, 1), "0", True) = 0) AndAlso (String.Compare(argv(1).Substring(1, 1), "x", True) = 0)) Then
                ops = Convert.ToInt32(argv(1).Substring(2), 16)
            Else
                ops = Convert.ToInt32(argv(1))
            End If
            ' Each bit sets one field; &H4 sets MssgDispType to 32 and &H10 sets MssgUseFile to
            ' &H80, the values DispSECSMssg and the builders test, rather than 1.
            If (ops And &H1) <> 0 Then
                FuncType = &H1
            Else
                FuncType = &H0
            End If
            If (ops And &H2) <> 0 Then
                HeaderBO = &H1
            Else
                HeaderBO = &H0
            End If
            If (ops And &H4) <> 0 Then
                MssgDispType = 32
            Else
                MssgDispType = 0
            End If
            If (ops And &H8) <> 0 Then
                MssgUseNextL = &H1
            Else
                MssgUseNextL = &H0
            End If
            If (ops And &H10) <> 0 Then
                MssgUseFile = &H80
            Else
                MssgUseFile = &H0
            End If
            If (ops And &H20) <> 0 Then
                UseRecvThrd = &H1
            Else
                UseRecvThrd = &H0
            End If
            If (ops And &H8000) <> 0 Then
                SyncStatus = &H1
            Else
                SyncStatus = &H0
            End If
        End If

        ' Timings can be given only after an option value, because they are read from fixed
        ' positions 2 and 3.
        If (argv.Length > 2) Then
            SendWait = Convert.ToInt32(argv(2))
        End If

        If (argv.Length > 3) Then
            SendSleep = Convert.ToInt32(argv(3))
        End If

        Console.WriteLine("option      =0x{0,0:x2},{1}", ops, ops)
        Console.WriteLine("FuncType    ={0}", FuncType)
        Console.WriteLine("HeaderBO    ={0}", HeaderBO)
        Console.WriteLine("MssgDispType=0x{0,0:x2}", MssgDispType)
        Console.WriteLine("MssgUseNextL={0}", MssgUseNextL)
        Console.WriteLine("MssgUseFile =0x{0,0:x2}", MssgUseFile)
        Console.WriteLine("UseRecvThrd ={0}", UseRecvThrd)
        Console.WriteLine("SyncStatus  ={0}", SyncStatus)
        Console.WriteLine("SendWait    ={0}", SendWait)
        Console.WriteLine("SendSleep   ={0}", SendSleep)

        ' argv(0) chooses the side: "h" runs Host, "e" runs Equip, and anything else, or no
        ' argument, prints Usage; the settings above are printed first in every case.
        If argv.Length < 1 Then

            Usage()

        ElseIf ((argv(0) <> "h") And (argv(0) <> "e")) Then

            Usage()

        ElseIf (argv(0) = "h") Then

            Host()

        Else

            Equip()

        End If

        Return (0)

    End Function

    ''' <summary>
    ''' Prints the command syntax and the option bit layout, with the current SendWait and SendSleep
    ''' shown as the defaults.
    ''' </summary>
    Private Shared Sub Usage()

        Console.WriteLine("")
        Console.WriteLine("Usage: VBIo {h|e} [option [send_wait [send_sleep]]]")
        Console.WriteLine("")
        Console.WriteLine("  option")
        Console.WriteLine("   F           54 3210")
        Console.WriteLine("  +----+----+----+----+")
        Console.WriteLine("   |           || |||+-- Function to use")
        Console.WriteLine("   |           || |||    =0: _TDSCommXxxxx()           1:_TDSUDrvXxxx()")
        Console.WriteLine("   |           || ||+--- SECS Header Byte order")
        Console.WriteLine("   |           || ||     =0: System order              1: Network order")
        Console.WriteLine("   |           || |+---- Format for displaying messages in SECS list format")
        Console.WriteLine("   |           || |      =0: TDS Format                1: SML Format")
        Console.WriteLine("   |           || +----- Whether to use MssgNextL() for SECS message display")
        Console.WriteLine("   |           ||        =0: Not use                   1: Use")
        Console.WriteLine("   |           |+------- Whether to use the SECS message definition file")
        Console.WriteLine("   |           |         =0: Not use                   1: Use")
        Console.WriteLine("   |           +-------- Whether to execute SECS message reception in a dedicated thread")
        Console.WriteLine("   |                     =0: No                        1: Yes")
        Console.WriteLine("   +-------------------- Synchronize connection status")
        Console.WriteLine("                         =0: No                        1: Yes")
        Console.WriteLine("  send_wait   : Message sending interval     ({0}ms)\n", SendWait)
        Console.WriteLine("  send_sleep  : Wait time                    ({0}ms)\n", SendSleep)
        Console.WriteLine("")

    End Sub

    ''' <summary>
    ''' Host side. It opens the "HOST" section of Sample.ini, waits passively for the Selected
    ''' state, then runs the menu until 0 is entered or a continuous send ends. ENDF sets Break and
    ''' closes whatever was opened.
    ''' </summary>
    Private Shared Sub Host()

        Dim ii, sv As Integer
        Dim hd(12) As Byte
        Dim msg(4096) As Byte
        Dim ops, rops, rtn, sf As Integer
        Dim did2, xid2, devid, xid As Integer
        Dim stn(16) As Integer
        Dim req As String
        Dim tos, tms As Double
        Dim effts As Integer
        Dim sct As Integer
        Dim status, wsf As Integer
        Dim ii2 As Integer

        OType = 0
        Break = 0

        ' Open options: 2, or &H1002 when status synchronization is on.
        ops = 2
        sf = 0
        If (SyncStatus <> 0) Then
            ops = &H1002
        End If
        If (FuncType = 0) Then
            Fd = Td._TDSCommOpen(ops, PARAMFILE, "HOST")
        Else
            Fd = Td._TDSUDrvOpen(ops, PARAMFILE, "HOST", UDRV_MASK)
        End If
        ' A negative descriptor goes straight to ENDF, which prints it as the error.
        If Fd < 0 Then    'Error occur in an open
            GoTo ENDF
        End If

        Console.WriteLine("(H) Opened ({0})", Fd)

        If ((MssgUseFile And &H80) <> 0) Then
            'Initialization of SECS message definition management
            Md = Td._TDSMDMssgInitialize(16384, Fd, "")
        End If

        'Passive connection processing
        If (UseRecvThrd <> 0) Then    'Start after starting the receiving thread
            ' The thread is a foreground thread, so the process keeps running until it sees Break
            ' = 1 at ENDF; starting it before the wait loop lets it read incoming traffic while
            ' the main thread only polls the status.
            Dim aa As New Thread(AddressOf RecvProcThread)
            aa.Start("")
        End If

        Do

            ' With neither status synchronization nor a receive thread, this receive call, whose
            ' result is discarded, is the only read of the port while waiting.
            If (SyncStatus = 0) And (UseRecvThrd = 0) Then
                If (FuncType = 0) Then
                    Td._TDSCommRecv(Fd, 0, devid, sf, xid, msg, 4096, hd)
                Else
                    Td._TDSUDrvRecv(Fd, 0, devid, sf, xid, msg, 4096, hd)
                End If
            End If

            If (FuncType = 0) Then
                status = Td._TDSCommStatus(Fd, 0)
            Else
                status = Td._TDSUDrvStatus(Fd, 0)
            End If
            If (status < 0) Then
                GoTo ENDF
            End If

            ' 3 is the status value treated as Selected here and in continuous sending; a negative
            ' status ends the program through ENDF.
            If (status = 3) Then        'Exit loop when select instruction is received
                Exit Do
            End If

            Sleep(100)
        Loop

        Console.WriteLine("(H) Selected")

        'Inspection processing
        Do
            rtn = 0

            If (UseRecvThrd = 0) Then
                Console.Write("Req (0:Exit 1:Recv 2:Send 4:Statistic Report) : ")
            Else
                Console.Write("Req (0:Exit 2:Send 3:Continuous 4:Statistic Report) : ")
            End If

            req = Console.ReadLine()

            ' Val gives 0, and so Exit, for empty or non-numeric input.
            sv = Val(req)                 'String to numerical value conversion
            If sv = 0 Then                             'Exit program
                Exit Do

            ElseIf sv = 1 Then                  'Message reception

                rops = 0
                If (FuncType = 0) Then
                    rtn = Td._TDSCommRecv(Fd, rops, devid, sf, xid, msg, 4096, hd)     'Receive message from cable
                Else
                    rtn = Td._TDSUDrvRecv(Fd, rops, devid, sf, xid, msg, 4096, hd)     'Receive message from cable
                End If
                ' When HeaderBO is on, the received header's byte order is converted before
                ' DispData prints it.
                If (HeaderBO <> 0) Then
                    If (FuncType = 0) Then
                        Td._TDSCommHeaderBO(Fd, 0, hd)
                    Else
                        Td._TDSUDrvHeaderBO(Fd, 0, hd)
                    End If
                End If
                ' did2 and xid2 keep the device and transaction IDs of the last message received
                ' without error; menu options 6 to 8 reply with them, and both stay 0 until option
                ' 1 has received something.
                If (rtn >= 0) Then
                    did2 = devid
                    xid2 = xid
                End If
                DispData(1, hd, devid, sf, xid, msg, rtn, rtn)

            ElseIf (sv = 2) Then
                If (UseRecvThrd = 0) Then
                    Console.Write("Message(1:S1F1 2:S1F21 3:S2F49  6:S1F2 7:S1F22 8:S6F12) : ")
                Else
                    Console.Write("Message(1:S1F1 2:S1F21 3:S2F49) : ")
                End If

                req = Console.ReadLine()

                ' Options 6 to 8 are listed only when there is no receive thread, but the Select
                ' accepts them either way; any other value sends nothing, and rtn stays 0.
                Select Case Val(req)     'Transmitting message type selection

                    Case 1
                        rtn = SendS1F1()            'Transmit S1F1 message

                    Case 2
                        rtn = SendS1F21()           'Transmit S1F21 message

                    Case 3
                        rtn = SendS2F49()           'Transmit S2F49 message

                    Case 6
                        rtn = SendS1F2H(did2, xid2)         'Transmit S1F2 host message

                    Case 7
                        rtn = SendS1F22(did2, xid2)         'Transmit S1F22 message

                    Case 8
                        rtn = SendS6F12(did2, xid2)         'Transmit S6F12 message
                End Select

            ElseIf (sv = 3) Then
                Break = 0
                sct = 0
                ' Ctrl+C (Break) ends the sending and the program.
                AddHandler Console.CancelKeyPress, Sub(o, a)
                                                       ' Cancel = True stops the runtime from ending the
                                                       ' process, so the loop can finish and ENDF can close
                                                       ' the port; the same Break flag also stops
                                                       ' RecvProcThread.
                                                       a.Cancel = True
                                                       Break = 1
                                                   End Sub
                While Break = 0       'Do until Break command is entered

                    ' Each pass waits SendWait ms; a message is sent only while the port is
                    ' Selected, but sct counts every pass.
                    Sleep(SendWait)             'Send interval adjustment

                    If (FuncType = 0) Then
                        status = Td._TDSCommStatus(Fd, 0)
                    Else
                        status = Td._TDSUDrvStatus(Fd, 0)
                    End If

                    If (status = 3) Then       'Transmit only during Selected status
                        rtn = SendS2F49()       'Transmit S2F49 message

                        If (rtn < 0) Then            'Wait processing when an error occurs
                            Console.WriteLine("(H) Send error ({0})\n", rtn)
                            Sleep(ERROR_SLEEP)
                        End If
                        ' Because sct starts at 0, the first send is followed at once by the
                        ' SendSleep pause, which then repeats every tenth pass. With the defaults,
                        ' a pass runs every 200 ms, with an extra 1000 ms on passes 0, 10, 20 and
                        ' so on.
                        If ((sct Mod SEND_NO) = 0) Then
                            Sleep(SendSleep)         'Wait processing after sending predetermined number of times
                        End If
                    End If
                    sct = sct + 1
                End While

                ' Continuous mode never returns to the menu; leaving the loop falls through to
                ' ENDF.
                Exit Do

            ElseIf (sv = 4) Then

                sct = 0
                ' ii selects the table, 0 for sent primaries and 1 for received ones. The
                ' stream/function word queried is wsf * 256 + ii2, so stream 6 function 11 is
                ' 1547.
                For ii = 0 To 1
                    If ii = 0 Then
                        Console.WriteLine("")
                        Console.WriteLine("[Sent Primary Message Table]")
                    Else
                        Console.WriteLine("")
                        Console.WriteLine("[Received Primary Message Table]")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("   SC  FC: Primary: Second.:Async T3TO: S9F1   F3   F5   F7   F9  F11  F13:  Total ms (   Ave. ms)")
                    For wsf = 0 To 127
                        For ii2 = 0 To 255
                            If (FuncType = 0) Then
                                rtn = Td._TDSCommSInfoGet(Fd, ii, wsf * 256 + ii2, stn)
                            Else
                                rtn = Td._TDSUDrvSInfoGet(Fd, ii, wsf * 256 + ii2, stn)
                            End If
                            If rtn = 0 Then
                                sv = ii2
                                effts = stn(1)
                                sct = sct + 1
                                ' Raising ii2 inside the For loop skips the next function number
                                ' whenever ii2 is not 0, whether or not the entry was found, so
                                ' the functions queried are 0, 1, 3, 5 and so on up to 255.
                                If (sv <> 0) Then
                                    ii2 = ii2 + 1
                                End If
                                ' The average is stn(14) divided by stn(1), with a zero stn(1)
                                ' counted as 1 so the division never fails; for example, 1200 ms
                                ' over 4 gives 300.0 ms.
                                If (effts = 0) Then
                                    effts = 1
                                End If
                                tos = effts
                                tms = stn(14)
                                Console.WriteLine("  {0,3} {1,3}:{2,8}:{3,8}:{4,5}{5,5}:{6,5}{7,5}{8,5}{9,5}{10,5}{11,5}{12,5}:{13,8}ms ({14,8:0.0}ms)", wsf, sv, stn(0), stn(1), stn(2), stn(3), stn(4), stn(5), stn(6), stn(7), stn(8), stn(9), stn(10), stn(14), tms / tos)
                            Else
                                If (ii2 <> 0) Then
                                    ii2 = ii2 + 1
                                End If
                            End If
                        Next
                    Next
                Next
                ' sct counts the entries returned with rtn = 0; if none was found, the hint about
                ' STATISINFO is printed.
                If sct = 0 Then
                    Console.WriteLine("")
                    Console.WriteLine("Set STATISINFO=1 in the .ini file when using this function.")
                End If
                Console.WriteLine("")
                rtn = 0
            End If

            ' Codes from -999 to -900 are status notices and are not reported here; other negative
            ' results are, so -19 prints and -988 does not.
            If (rtn < -999) Or ((rtn > -900) And (rtn < 0)) Then
                Console.WriteLine("(H) I/O Error ({0})", rtn)
            End If
        Loop

ENDF:

        ' Break = 1 makes RecvProcThread leave its loop once its current receive call returns; the
        ' port is closed only if the open succeeded.
        Break = 1
        If (Fd > 0) Then
            If (FuncType = 0) Then
                Td._TDSCommClose(Fd, 0)      'Close the SECS port
            Else
                Td._TDSUDrvClose(Fd, 0)      'Close the SECS port
            End If
        Else
            Console.WriteLine("(H) Error ({0})", Fd)
        End If
        ' Md is nonzero only when the definition file was initialised.
        If (Md > 0) Then
            Td._TDSMDMssgTerminate(Md, 0)     ' Release the SECS message definition
        End If

    End Sub

    ''' <summary>
    ''' Equipment side, with the same structure as Host but with OType 1, the "EQUIP" section, S6F11
    ''' for sending and S1F2E or S2F50 for manual replies. With the _TDSComm family it also connects
    ''' and requests Select itself, and it separates before closing if the port is still Selected.
    ''' </summary>
    Private Shared Sub Equip()

        Dim ii, sv As Integer
        Dim hd(12) As Byte
        Dim msg(4096) As Byte
        Dim ops, rops, rtn, sf As Integer
        Dim did2, xid2, devid, xid As Integer
        Dim stn(16) As Integer
        Dim req As String
        Dim tos, tms As Double
        Dim effts As Integer
        Dim sct As Integer
        Dim status, wsf As Integer
        Dim ii2 As Integer

        ' OType 1 makes CBRecvProc answer a received S1F1 with the two-item equipment body.
        OType = 1
        Break = 0       'Reset and start the stop flag

        ops = 2
        sf = 0
        If (SyncStatus <> 0) Then   'Use synchronization of connection status
            ops = &H1002
        End If
        If (FuncType = 0) Then
            Fd = Td._TDSCommOpen(ops, PARAMFILE, "EQUIP")   'Open SECS port
        Else
            Fd = Td._TDSUDrvOpen(ops, PARAMFILE, "EQUIP", UDRV_MASK)  'Open SECS port
        End If
        If Fd < 0 Then    'Error occur in the open
            GoTo ENDF
        End If

        Console.WriteLine("(E) Opened ({0})", Fd)

        If ((MssgUseFile And &H80) <> 0) Then
            'Initialization of SECS message definition management
            Md = Td._TDSMDMssgInitialize(16384, Fd, "")
        End If

        'Passive connection processing
        If (UseRecvThrd <> 0) Then    'Start after starting the receiving thread
            Dim aa As New Thread(AddressOf RecvProcThread)
            aa.Start("")
        End If

        ' Only the _TDSComm family takes this active path: send option &H100 connects and &H200
        ' requests Select, each with an empty message, and the loop then waits for status 3. With
        ' the _TDSUDrv family the menu starts at once, without waiting for Selected.
        If (FuncType = 0) Then
            If (Td._TDSCommSend(Fd, &H100, 0, 0, 0, msg, 0, hd) < 0) Then
                GoTo ENDF
            End If
            Console.WriteLine("(E) Connected")

            If (Td._TDSCommSend(Fd, &H200, 0, 0, 0, msg, 0, hd) < 0) Then
                GoTo ENDF
            End If
            Console.WriteLine("(E) Select request")

            Do

                If (SyncStatus = 0) And (UseRecvThrd = 0) Then
                    If (FuncType = 0) Then
                        Td._TDSCommRecv(Fd, 0, devid, sf, xid, msg, 4096, hd)
                    Else
                        Td._TDSUDrvRecv(Fd, 0, devid, sf, xid, msg, 4096, hd)
                    End If
                End If

                If (FuncType = 0) Then
                    status = Td._TDSCommStatus(Fd, 0)
                Else
                    status = Td._TDSUDrvStatus(Fd, 0)
                End If
                If (status < 0) Then
                    GoTo ENDF
                End If

                If (status = 3) Then      'Exit loop when select instruction is received
                    Exit Do
                End If

                Sleep(100)
            Loop
            Console.WriteLine("(E) Selected")
        End If

        'Inspection processing
        Do
            rtn = 0

            If (UseRecvThrd = 0) Then
                Console.Write("Req (0:Exit 1:Recv 2:Send 4:Statistic Report) : ")
            Else
                Console.Write("Req (0:Exit 2:Send 3:Continuous 4:Statistic Report) : ")
            End If

            req = Console.ReadLine()

            sv = Val(req)                 'String to numerical value conversion
            If sv = 0 Then                                 'Exit program
                Exit Do

            ElseIf sv = 1 Then                  'Message reception

                rops = 0
                If (FuncType = 0) Then
                    rtn = Td._TDSCommRecv(Fd, rops, devid, sf, xid, msg, 4096, hd)     'Receive message from cable
                Else
                    rtn = Td._TDSUDrvRecv(Fd, rops, devid, sf, xid, msg, 4096, hd)     'Receive message from cable
                End If
                If (HeaderBO <> 0) Then
                    If (FuncType = 0) Then
                        Td._TDSCommHeaderBO(Fd, 0, hd)
                    Else
                        Td._TDSUDrvHeaderBO(Fd, 0, hd)
                    End If
                End If
                If (rtn >= 0) Then
                    did2 = devid
                    xid2 = xid
                End If
                DispData(1, hd, devid, sf, xid, msg, rtn, rtn)

            ElseIf (sv = 2) Then
                If (UseRecvThrd = 0) Then
                    Console.Write("Message(1:S1F1 2:S1F21 3:S6F11  6:S1F2 7:S1F22 8:S2F50) : ")
                Else
                    Console.Write("Message(1:S1F1 2:S1F21 3:S6F11) : ")
                End If

                req = Console.ReadLine()

                ' Equip's primaries to send are S1F1, S1F21 and S6F11; options 6 to 8 reply with
                ' S1F2 (equipment body), S1F22 and S2F50 using the last received IDs.
                Select Case Val(req)                             'Transmitting message type selection
                    Case 1
                        rtn = SendS1F1()            'Transmit S1F1 message

                    Case 2
                        rtn = SendS1F21()           'Transmit S1F21 message

                    Case 3
                        rtn = SendS6F11()           'Transmit S6F11 message

                    Case 6
                        rtn = SendS1F2E(did2, xid2)         'Transmit S1F2 equipment message

                    Case 7
                        rtn = SendS1F22(did2, xid2)         'Transmit S1F22 message

                    Case 8
                        rtn = SendS2F50(did2, xid2)         'Transmit S2F50 message
                End Select

            ElseIf (sv = 3) Then
                Break = 0
                sct = 0
                ' Ctrl+C (Break) ends the sending and the program.
                AddHandler Console.CancelKeyPress, Sub(o, a)
                                                       ' As in Host, cancelling the key press keeps the
                                                       ' process alive so ENDF can run, and Break also
                                                       ' stops the receive thread.
                                                       a.Cancel = True
                                                       Break = 1
                                                   End Sub
                While Break = 0       'Continue loop until Break command is entered.

                    Sleep(SendWait)             'Adjust send interval

                    If (FuncType = 0) Then
                        status = Td._TDSCommStatus(Fd, 0)
                    Else
                        status = Td._TDSUDrvStatus(Fd, 0)
                    End If

                    If (status = 3) Then       'Transmit only during selected status
                        rtn = SendS6F11()        'Transmit S6F11 message

                        If (rtn < 0) Then             'Wait processing when an error occurs
                            Console.WriteLine("(E) Send error ({0})\n", rtn)
                            Sleep(ERROR_SLEEP)
                        End If
                        ' Same pacing as Host: SendSleep follows passes 0, 10, 20 and so on,
                        ' counted whether or not a message was sent on that pass.
                        If ((sct Mod SEND_NO) = 0) Then
                            Sleep(SendSleep)     'Wait process after sending predetermined number of times
                        End If
                    End If
                    sct = sct + 1
                End While

                Exit Do

            ElseIf (sv = 4) Then

                ' The statistics scan is the same as Host's: both directions, every stream, and
                ' functions 0, 1, 3 and so on up to 255.
                sct = 0
                For ii = 0 To 1
                    If ii = 0 Then
                        Console.WriteLine("")
                        Console.WriteLine("[Sent Primary Message Table]")
                    Else
                        Console.WriteLine("")
                        Console.WriteLine("[Received Primary Message Table]")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("   SC  FC: Primary: Second.:Async T3TO: S9F1   F3   F5   F7   F9  F11  F13:  Total ms (   Ave. ms)")
                    For wsf = 0 To 127
                        For ii2 = 0 To 255
                            If (FuncType = 0) Then
                                rtn = Td._TDSCommSInfoGet(Fd, ii, wsf * 256 + ii2, stn)
                            Else
                                rtn = Td._TDSUDrvSInfoGet(Fd, ii, wsf * 256 + ii2, stn)
                            End If
                            If rtn = 0 Then
                                sv = ii2
                                effts = stn(1)
                                sct = sct + 1
                                If (sv <> 0) Then
                                    ii2 = ii2 + 1
                                End If
                                If (effts = 0) Then
                                    effts = 1
                                End If
                                tos = effts
                                tms = stn(14)
                                Console.WriteLine("  {0,3} {1,3}:{2,8}:{3,8}:{4,5}{5,5}:{6,5}{7,5}{8,5}{9,5}{10,5}{11,5}{12,5}:{13,8}ms ({14,8:0.0}ms)", wsf, sv, stn(0), stn(1), stn(2), stn(3), stn(4), stn(5), stn(6), stn(7), stn(8), stn(9), stn(10), stn(14), tms / tos)
                            Else
                                If (ii2 <> 0) Then
                                    ii2 = ii2 + 1
                                End If
                            End If
                        Next
                    Next
                Next
                If sct = 0 Then
                    Console.WriteLine("")
                    Console.WriteLine("Set STATISINFO=1 in the .ini file when using this function.")
                End If
                Console.WriteLine("")
                rtn = 0
            End If

            If (rtn < -999) Or ((rtn > -900) And (rtn < 0)) Then
                Console.WriteLine("(E) I/O Error ({0})", rtn)
            End If
        Loop

        ' After the menu ends, a port still in status 3 is sent option &H900 with an empty
        ' message, which is printed as Separated; a failed send still reaches ENDF.
        If (FuncType = 0) Then
            status = Td._TDSCommStatus(Fd, 0)
        Else
            status = Td._TDSUDrvStatus(Fd, 0)
        End If
        If (status = 3) Then
            If (FuncType = 0) Then
                rtn = Td._TDSCommSend(Fd, &H900, 0, 0, 0, msg, 0, hd)
            Else
                rtn = Td._TDSUDrvSend(Fd, &H900, 0, 0, 0, msg, 0, hd)
            End If
            If (rtn < 0) Then
                GoTo ENDF
            End If
            Console.WriteLine("(E) Separated")
        End If

ENDF:

        ' Stops the receive thread and any continuous loop; Fd <= 0 here means the open failed,
        ' and its code is printed.
        Break = 1
        If (Fd > 0) Then
            If (FuncType = 0) Then
                Td._TDSCommClose(Fd, 0)      'Close the SECS port
            Else
                Td._TDSUDrvClose(Fd, 0)      'Close the SECS port
            End If
        Else
            Console.WriteLine("(E) Error ({0})", Fd)
        End If
        If (Md > 0) Then
            Td._TDSMDMssgTerminate(Md, 0)     ' Release the SECS message definition
        End If

    End Sub

End Class
End Namespace
