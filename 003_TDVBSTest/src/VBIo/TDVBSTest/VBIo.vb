' Runs a SECS message test over the TDVBL TDS library as host or equipment, picked by the first
' argument, with an option mask choosing the function family, header byte order, display format
' and receive model. Main decodes the options into shared fields, then Host or Equip opens Fd (and
' Md in definition-file mode), waits for status 3 and runs a numbered menu. Each SendXxx method
' builds a body, sends it and passes the result to DispData. RecvProcThread feeds received
' messages to CBRecvProc, which displays them and answers recognised primaries. DispData prints
' under the Cs1 lock, and Break stops the background loops.
Imports TDVBL

Namespace VBIo.TDVBSTest
Class VBIo
    ''' <summary>
    ''' Codes are kept positive while library calls report them as negatives, so the code compares
    ''' against -E_xxx. DispData treats -999 to -980 and -E_NODATA as connection events rather than
    ''' errors.
    ''' </summary>
    Const E_BADF = 9
    Const E_BUSY = 16
    Const E_NOMEM = 12
    Const E_NODEV = 19
    Const E_2BIG = 7
    Const E_NOTCONNECT = 999
    Const E_DESELECT = 998
    Const E_REJECT = 997
    Const E_SEPARATE = 996
    Const E_SELECT = 992
    Const E_CONNECT = 991
    Const E_RETRYOVER = 989
    Const E_T8TIMEDOUT = 988
    Const E_T7TIMEDOUT = 987
    Const E_T6TIMEDOUT = 986
    Const E_T5TIMEDOUT = 985
    Const E_T4TIMEDOUT = 984
    Const E_T3TIMEDOUT = 983
    Const E_T2TIMEDOUT = 982
    Const E_T1TIMEDOUT = 981
    Const E_ILLBLOCK = 980
    Const E_NODATA = 951
    Const SECS_MODE = 1
    ''' <summary>
    ''' Passed as the last argument of _TDSUDrvOpen by both Host and Equip; the _TDSComm open path
    ''' does not take it.
    ''' </summary>
    Const UDRV_MASK = &H8383FFFF

    ''' <summary>
    ''' Compile-time defaults for the option fields below. Main rebuilds an option mask from them
    ''' and overwrites every field when a second argument is given.
    ''' </summary>
    Const FUNC_TYPE = 1
    Const HEADER_BO = 0
    ''' <summary>
    ''' ORed into the display flags in DispSECSMssg. The bracket-closing output there runs only when
    ''' flg And &amp;H70 exceeds &amp;H10, which this value meets.
    ''' </summary>
    Const MSSG_DISP_TYPE = &H20
    Const MSSG_USE_NEXTL = &H1
    ''' <summary>
    ''' Definition-file mode is tested everywhere as MssgUseFile And &amp;H80, so Main stores
    ''' &amp;H80, not 1, when option bit 4 is set.
    ''' </summary>
    Const MSSG_USE_FILE = &H0
    Const USE_RECVTHREAD = &H1
    Const SYNC_STATUS = &H1
    ''' <summary>
    ''' Milliseconds. SendWait is slept before every pass of the continuous send loop, and SendSleep
    ''' is added on every SEND_NO-th pass; argv(2) and argv(3) override them.
    ''' </summary>
    Const SEND_WAIT = 200
    Const SEND_SLEEP = 1000

    ''' <summary>
    ''' Passed to the open call together with the section name HOST or EQUIP. The statistics report
    ''' asks for STATISINFO=1 in this .ini.
    ''' </summary>
    Const PARAMFILE = "Sample.ini"

    ''' <summary>
    ''' Win32 Sleep in milliseconds, used for the polling delays in both the menu thread and the
    ''' receive thread.
    ''' </summary>
    Private Declare Sub Sleep Lib "kernel32" (ByVal ms As Integer)

    ''' <summary>
    ''' Created in Main before Host or Equip runs, then shared by the menu thread and the receive
    ''' thread.
    ''' </summary>
    Shared Td As TDS
    ''' <summary>
    ''' Set once in Main before Host or Equip starts and only read afterwards. FuncType 0 selects
    ''' the _TDSComm functions throughout, and any other value selects the _TDSUDrv ones.
    ''' </summary>
    Shared FuncType As Integer = FUNC_TYPE
    ''' <summary>
    ''' A nonzero value adds &amp;H2000 to the send and receive flags and makes the manual receive
    ''' pass the header through the HeaderBO call.
    ''' </summary>
    Shared HeaderBO As Integer = HEADER_BO
    Shared MssgDispType As Integer = MSSG_DISP_TYPE
    Shared MssgUseNextL As Integer = MSSG_USE_NEXTL
    Shared MssgUseFile As Integer = MSSG_USE_FILE
    Shared UseRecvThrd As Integer = USE_RECVTHREAD
    Shared SyncStatus As Integer = SYNC_STATUS
    Shared SendWait As Integer = SEND_WAIT
    Shared SendSleep As Integer = SEND_SLEEP

    ''' <summary>
    ''' Pass interval for the extra SendSleep pause. Wait counts from 0, so passes 0, 10, 20 and so
    ''' on pause.
    ''' </summary>
    Const SEND_NO = 10

    ''' <summary>
    ''' Connection handle from the open call. A negative value means the open failed, and Quit
    ''' closes the handle only when it is positive.
    ''' </summary>
    Shared Fd As Integer = 0
    ''' <summary>
    ''' Definition-file handle, set only when MssgUseFile has &amp;H80. It stays 0 otherwise, so
    ''' Quit skips the terminate call.
    ''' </summary>
    Shared Md As Integer = 0
    ''' <summary>
    ''' 0 in Host and 1 in Equip. CBRecvProc uses it to pick which S1F2 reply answers an S1F1.
    ''' </summary>
    Shared OType As Integer = 0
    ''' <summary>
    ''' Stop flag read by RecvProcThread and by the continuous send loop. Ctrl+C sets it to 1 during
    ''' continuous sending, and both Quit labels set it to 1.
    ''' </summary>
    Shared Break As Integer = 0

    ''' <summary>
    ''' Lock taken by DispData, so the lines for a received message and a sent one are never
    ''' interleaved on the console.
    ''' </summary>
    Shared Cs1 As New Object()

    ''' <summary>
    ''' Closes nested SML lists by printing one '&gt;' per level, from la down to no+1, indented two
    ''' spaces per level. Example: la=3 and no=1 print '&gt;' after six spaces, then after four.
    ''' When la &lt;= no nothing is printed.
    ''' </summary>
    Private Shared Sub DispSECSMssgRightParentheses(ByVal la As Integer, ByVal [no] As Integer)
        For i As Integer = la To [no] + 1 Step -1
            For j As Integer = 1 To i Step 1
                Console.Write("  ")
            Next

            Console.WriteLine(">")

        Next

    End Sub

    ''' <summary>
    ''' Reinterprets the item bytes in src as the element type of dst with a block copy of Dp*Lk
    ''' bytes. The copy is capped at the byte length of both buffers, so an oversized item cannot
    ''' overrun them. Example: an I4 item with Dp 4 and Lk 2 copies 8 bytes, which fill i4(0) and
    ''' i4(1).
    ''' </summary>
    Private Shared Sub CopyItem(ByVal src As Byte(), ByVal dst As System.Array, ByVal dp As Integer, ByVal lk As Integer)
        ' Computed in Long so that a large product cannot overflow Integer before the cap is
        ' applied.
        Dim n As Long = CLng(dp) * lk
        n = Math.Min(n, Math.Min(src.Length, System.Buffer.ByteLength(dst)))
        If n > 0 Then
            System.Buffer.BlockCopy(src, 0, dst, 0, CInt(n))
        End If
    End Sub

    ''' <summary>
    ''' Prints one header line for a message, then walks its items with a library cursor.
    ''' _TDSMssgFind opens the cursor, _TDSMssgNext or _TDSMssgNextL returns one item per call until
    ''' a negative result, and _TDSMssgExit releases it. In definition-file mode without NextL it
    ''' also reads named fields of four known messages through the _TDSMDMssg calls. tp indexes
    ''' type, so only 0, 1 and 2 are valid.
    ''' </summary>
    Private Shared Sub DispSECSMssg(ByVal tp As Integer, ByVal hd As Byte(), ByVal did As Integer, ByVal sf As Integer, ByVal xid As Integer, ByVal msg As Byte(), ByVal len As Integer)
        Dim Dp As Integer
        Dim Lv As Integer
        Dim Lk As Integer
        Dim type As String()
        ' Indexed by tp. Callers in this class pass 1 for received messages and 2 for sent ones.
        type = New String() {"SRES", "RECV", "SEND"}

        Dim strMdln As String
        Dim foot As String
        ' Scratch buffers for one item's value. VB bounds are inclusive, so Byte(256) holds 257
        ' bytes, and every buffer here holds at least 256 bytes, which matches the &H100 limit
        ' given to _TDSMssgNext.
        Dim u1 As Byte() = New Byte(256) {}
        Dim i1 As SByte() = New SByte(256) {}
        Dim i2 As Short() = New Short(128) {}
        Dim i4 As Integer() = New Integer(64) {}
        Dim i8 As Long() = New Long(32) {}
        Dim v1 As Byte() = New Byte(256) {}
        Dim v2 As UShort() = New UShort(128) {}
        Dim v4 As UInteger() = New UInteger(64) {}
        Dim v8 As ULong() = New ULong(32) {}
        Dim f4 As Single() = New Single(64) {}
        Dim f8 As Double() = New Double(32) {}
        Dim wfoot As String
        Dim wstrWBit As String
        Dim wstrRBit As String
        Dim mid As Integer
        Dim wstrDevID As String
        Dim wstrMssgID As String
        Dim rc As Integer

        mid = 0
        wstrRBit = " "
        ' Bit 15 of did and bit 15 of sf are flags shown as R and W. Example: sf=&H8101 shows W.
        If (did And &H8000) <> 0 Then
            wstrRBit = "R"
        End If
        wstrWBit = " "
        If (sf And &H8000) <> 0 Then
            wstrWBit = "W"
        End If

        Dim flg As Integer
        flg = MssgUseFile Or MssgDispType
        ' Negative device IDs, such as the -1 used by the primary senders, print as signed
        ' decimal; all others print as four hex digits.
        If did < 0 Then
            wstrDevID = String.Format("{0,6}", did)
        Else
            wstrDevID = String.Format("0x{0:x4}", did)
        End If
        ' Bits 8 to 14 hold the stream and bits 0 to 7 the function, so &H8115 prints S1F21. The /
        ' operator yields a Double, which is exact here because the mask leaves a multiple of 256.
        wstrMssgID = String.Format("S{0}F{1}", (sf And &H7F00) / 256, sf And &HFF)

        ' XId prints as high.low 16-bit halves, e.g. &H00010005 shows as 0x0001.0005.
        Console.WriteLine("[{0}]  Dev={1,6}  {2,8}  {3}{4}  XId=0x{5:x4}.{6:x4}  Len={7,4}  Head=0x{8:x2},{9:x2},{10:x2},{11:x2},{12:x2},{13:x2},{14:x2},{15:x2},{16:x2},{17:x2}", type(tp), wstrDevID, wstrMssgID, wstrRBit, wstrWBit, xid >> 16 And 65535, xid And 65535, _
                          len, hd(0), hd(1), hd(2), hd(3), hd(4), _
                          hd(5), hd(6), hd(7), hd(8), hd(9))

        Dim SFile As Integer

        ' Definition-file mode adds &H8000 to the find flags.
        If (MssgUseFile And &H80) <> 0 Then
            SFile = &H8000
        Else
            SFile = 0
        End If

        ' Items are decoded only when the body is non-empty. Received messages (tp 1) get &H3000
        ' in both flag sets, and all others get &H2000.
        If len > 0 Then
            If tp = 1 Then
                flg = flg Or &H3000
                SFile = SFile Or &H3000
            Else
                flg = flg Or &H2000
                SFile = SFile Or &H2000
            End If


            strMdln = ""
            ' A positive mid is a cursor for the Next calls and must be released with
            ' _TDSMssgExit. strMdln receives a name, which is printed when it is non-empty.
            mid = Td._TDSMssgFind(SFile, msg, len, Fd, hd, _
                                  strMdln)

            ' A mid of 0 or less means the body was not opened for walking, so only the header
            ' line has been printed.
            If mid > 0 Then
                If strMdln <> "" Then
                    Console.WriteLine("[{0}]", strMdln)
                End If

                ' wmd holds the nesting depth returned by the previous _TDSMssgNextL call, so
                ' closing '>' lines can be printed when the depth falls.
                Dim wmd As Integer = 0
                While True

                    ' Without NextL each item is fetched raw. Lv holds the format code (its low 6
                    ' bits are kept), Dp and Lk are the two sizes printed as Dp*Lk, u1 receives up
                    ' to &H100 value bytes, and foot supplies the text printed for A and J items.
                    If MssgUseNextL = 0 Then
                        foot = ""
                        rc = Td._TDSMssgNext(mid, 0, msg, Lv, Dp, Lk, u1, &H100, foot)

                        Lv = (Lv And &H3F)
                        ' A negative result ends the walk, whether it marks the last item or a
                        ' failure. The cursor is released after the loop.
                        If rc < 0 Then
                            Exit While
                        End If
                        Console.Write("0x{0:x2}:{1}*{2,3:d}:", Lv, Dp, Lk)

                        ' Format codes follow the printed labels: 0 list, 8 B, 9 T, &H10 A, &H11
                        ' J, &H12 K, then the signed, float and unsigned numerics. Only the first
                        ' two values are shown. An unlisted code leaves its prefix without a line
                        ' end.
                        Select Case Lv
                            Case 0
                                Console.WriteLine("L [{0,2:d}]", Lk)
                            Case 8
                                ' B and T print only the first two bytes of u1, B in hex and T in
                                ' decimal.
                                Console.WriteLine("B [{0,2:d}]=0x{1,0:x2},{2,0:x2}", Lk, u1(0), u1(1))
                            Case 9
                                Console.WriteLine("T [{0,2:d}]={1,0},{2,0}", Lk, u1(0), u1(1))
                            Case (&H10)
                                Console.WriteLine("A [{0,2:d}]={1}", Lk, foot)
                            Case (&H11)
                                Console.WriteLine("J [{0,2:d}]={1}", Lk, foot)
                            Case (&H12)
                                ' K text is decoded from u1 as Shift-JIS, with the byte count
                                ' clamped to the range 0 to u1.Length.
                                Console.WriteLine("K [{0,2:d}]={1}", Lk, System.Text.Encoding.GetEncoding("SHIFT-JIS").GetString(u1, 0, Math.Max(0, Math.Min(Lk, u1.Length))))
                            Case (&H18)
                                ' Each numeric case copies u1 into the scratch array of matching
                                ' width through CopyItem, then prints that array's first two
                                ' elements.
                                CopyItem(u1, i8, Dp, Lk)
                                Console.WriteLine("I8[{0,2:d}]={1},{2}", Lk, i8(0), i8(1))
                            Case (&H19)
                                CopyItem(u1, i1, Dp, Lk)
                                Console.WriteLine("I1[{0,2:d}]={1},{2}", Lk, i1(0), i1(1))
                            Case (&H1A)
                                CopyItem(u1, i2, Dp, Lk)
                                Console.WriteLine("I2[{0,2:d}]={1},{2}", Lk, i2(0), i2(1))
                            Case (&H1C)
                                CopyItem(u1, i4, Dp, Lk)
                                Console.WriteLine("I4[{0,2:d}]={1},{2}", Lk, i4(0), i4(1))
                            Case (&H20)
                                CopyItem(u1, f8, Dp, Lk)
                                Console.WriteLine("F8[{0,2:d}]={1},{2}", Lk, f8(0), f8(1))
                            Case (&H24)
                                CopyItem(u1, f4, Dp, Lk)
                                Console.WriteLine("F4[{0,2:d}]={1},{2}", Lk, f4(0), f4(1))
                            Case (&H28)
                                CopyItem(u1, v8, Dp, Lk)
                                Console.WriteLine("U8[{0,2:d}]={1},{2}", Lk, v8(0), v8(1))
                            Case (&H29)
                                CopyItem(u1, v1, Dp, Lk)
                                Console.WriteLine("U1[{0,2:d}]={1},{2}", Lk, v1(0), v1(1))
                            Case (&H2A)
                                CopyItem(u1, v2, Dp, Lk)
                                Console.WriteLine("U2[{0,2:d}]={1},{2}", Lk, v2(0), v2(1))
                            Case (&H2C)
                                CopyItem(u1, v4, Dp, Lk)
                                Console.WriteLine("U4[{0,2:d}]={1},{2}", Lk, v4(0), v4(1))
                        End Select

                    Else
                        ' NextL returns the item already formatted in wfoot, and its rc gives the
                        ' item's nesting depth.
                        wfoot = ""
                        rc = Td._TDSMssgNextL(mid, flg, msg, Lv, Lk, wfoot)

                        Lv = (Lv And &H3F)
                        If rc < 0 Then
                            Exit While
                        End If

                        ' Depth-based closing runs only in SML display, when &H20 is present in
                        ' flg. When the depth drops from wmd to rc, levels wmd down to rc+1 are
                        ' closed first. Example: wmd=2 and rc=0 print two '>' lines.
                        If (flg And &H70) > &H10 Then
                            DispSECSMssgRightParentheses(wmd, rc)
                        End If

                        wmd = rc
                        Console.WriteLine("  {0}", wfoot)

                        ' An empty list (format 0, length 0) opens and closes at once, so a single
                        ' '>' is printed at depth wmd+1.
                        If ((flg And &H70) > &H10) And (Lv = 0) And (Lk = 0) Then

                            DispSECSMssgRightParentheses(wmd + 1, wmd)
                        End If

                    End If

                End While

                ' After the last item, any lists still open are closed down to depth 0.
                If MssgUseNextL <> 0 Then
                    If (flg And &H70) > &H10 Then
                        DispSECSMssgRightParentheses(wmd, 0)
                    End If
                End If
                ' Releases the cursor from _TDSMssgFind; this is reached only when mid was
                ' positive.
                Td._TDSMssgExit(mid, 0, msg)
            End If
            ' The named-field lookup runs only in definition-file mode with raw item walking,
            ' whether or not _TDSMssgFind matched.
            If (MssgUseFile And &H80) <> 0 And MssgUseNextL = 0 Then

                Dim nDBId As Integer
                Dim noi1 As Integer
                ' Clearing the W bit lets the checks below match &H115 (S1F21), &H116 (S1F22),
                ' &H231 (S2F49) and &H60B (S6F11) whether or not a reply was requested.
                sf = sf And &H7FFF
                ' A positive result means the body matched a definition, whose name is placed in
                ' strMdln. Each _TDSMDMssgNext call then fetches one named field into the given
                ' buffer, and the code uses its result as the element count, skipping the field
                ' when the result is negative.
                If Td._TDSMDMssgFind(Md, 0, msg, len, sf, strMdln) > 0 Then
                    Console.WriteLine("Message Definition Name = '{0}'", strMdln)
                    If sf = &H115 Then
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "VB", 0, u1)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=0x", "VB", nDBId)

                            ' Math.Min keeps the index inside u1 even if the reported count
                            ' exceeds the buffer.
                            For i As Integer = 0 To Math.Min(nDBId, u1.Length) - 1

                                Console.Write("{0,0:x2} ", u1(i))
                            Next
                            Console.WriteLine("")
                        End If

                        foot = ""
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "MDLN", 0, foot)
                        If nDBId >= 0 Then
                            Console.WriteLine("{0,-12:s}[{1,2:d}]='{2}'", "MDLN", nDBId, foot)
                        End If
                        foot = ""
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "SOFTREV", 0, foot)
                        If nDBId >= 0 Then
                            Console.WriteLine("{0,-12:s}[{1,2:d}]='{2}'", "SOFTREV", nDBId, foot)
                        End If
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "VI4", 0, i4)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=", "VI4", nDBId)

                            For i As Integer = 0 To Math.Min(nDBId, i4.Length) - 1

                                Console.Write("{0} ", i4(i))
                            Next
                            Console.WriteLine("")
                        End If
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "VF4", 0, f4)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=", "VF4", nDBId)

                            For i As Integer = 0 To Math.Min(nDBId, f4.Length) - 1

                                Console.Write("{0:e} ", f4(i))
                            Next
                            Console.WriteLine("")
                        End If
                    ElseIf sf = &H116 Then
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "VT", 0, u1)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=0x", "VT", nDBId)

                            For i As Integer = 0 To Math.Min(nDBId, u1.Length) - 1

                                Console.Write("{0,0:x2} ", u1(i))
                            Next
                            Console.WriteLine("")
                        End If
                        foot = ""
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "COMMENT", 0, foot)
                        If nDBId >= 0 Then
                            Console.WriteLine("{0,-12:s}[{1,2:d}]='{2}'", "COMMENT", nDBId, foot)
                        End If
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "AU8", 0, v8)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=", "AU8", nDBId)

                            For i As Integer = 0 To Math.Min(nDBId, v8.Length) - 1

                                Console.Write("{0} ", v8(i))
                            Next
                            Console.WriteLine("")
                        End If
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "VF8", 0, f8)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=", "VF8", nDBId)

                            For i As Integer = 0 To Math.Min(nDBId, f8.Length) - 1

                                Console.Write("{0:e} ", f8(i))
                            Next
                            Console.WriteLine("")
                        End If
                    ElseIf sf = &H231 Then

                        ' S2F49 fields are nested. NOI1 gives the group count in i4(0), each
                        ' NOI2:i gives the item count of group i, and WAFERID:i:j holds the text
                        ' of item j. Example: NOI1=2 and NOI2:1=3 fetch WAFERID:1:1 to
                        ' WAFERID:1:3.
                        If Td._TDSMDMssgNext(Md, 0, msg, "NOI1", 0, i4) > 0 Then
                            noi1 = i4(0)
                            Console.WriteLine("{0,-12:s}[{1,2:d}]", "NOI1", noi1)
                            foot = ""
                            For i As Integer = 0 To noi1 - 1
                                strMdln = String.Format("NOI2:{0}", i + 1)
                                If Td._TDSMDMssgNext(Md, 0, msg, strMdln, 0, i4) > 0 Then
                                    nDBId = i4(0)
                                    Console.WriteLine("{0,-12:s}[{1,2:d}]", strMdln, nDBId)

                                    ' The For limit is evaluated once, so reassigning nDBId inside
                                    ' the loop does not change how many items are read.
                                    For j As Integer = 0 To nDBId - 1

                                        strMdln = String.Format("WAFERID:{0}:{1}", i + 1, j + 1)
                                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, strMdln, 0, foot)
                                        If nDBId >= 0 Then
                                            Console.WriteLine("{0,-12:s}[{1,2:d}]='{2}'", strMdln, nDBId, foot)
                                        End If
                                    Next
                                End If
                            Next

                        End If
                    ElseIf sf = &H60B Then
                        ' The DATAID field is read as Short values and printed under the label
                        ' DATAIDB.
                        nDBId = Td._TDSMDMssgNext(Md, 0, msg, "DATAID", 0, i2)
                        If nDBId >= 0 Then
                            Console.Write("{0,-12:s}[{1,2:d}]=", "DATAIDB", nDBId)

                            For i As Integer = 0 To Math.Min(nDBId, i2.Length) - 1

                                Console.Write("{0} ", i2(i))
                            Next
                            Console.WriteLine("")
                        End If
                    End If
                    ' Releases the definition cursor opened by the successful _TDSMDMssgFind.
                    Td._TDSMDMssgExit(Md, 0, msg)
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Single display path for every send or receive result. Under Cs1 it classifies a negative rtn
    ''' as an error or a connection event. It then decodes the message through DispSECSMssg only
    ''' when rtn is non-negative or is the device or size error. It returns 0 in every case.
    ''' </summary>
    Private Shared Function DispData(ByVal tp As Integer, ByVal hd As Byte(), ByVal did As Integer, ByVal sf As Integer, ByVal xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal rtn As Integer) As Integer
        Dim DispFull As Integer
        Dim stat As Integer

        SyncLock Cs1
            DispFull = 0
            If rtn < 0 Then
                DispFull = 1
                ' And binds tighter than Or, so this reads as rtn < -999 Or (rtn > -980 And rtn <>
                ' -951). Codes -999 to -980 and -951 go to the STATUS branch, and every other
                ' negative code prints as ERROR. Example: -7 is an error, while -991 is a status.
                If (rtn < -999) Or (-980 < rtn) And (rtn <> -951) Then
                    Console.Write("ERROR  [{0}]", rtn)
                    ' These two errors still show the message header, with len forced to 0 so that
                    ' no items are decoded.
                    If rtn = -E_NODEV Then
                        Console.WriteLine(" : No such device ID")
                        len = 0
                        DispFull = 0
                    ElseIf rtn = -E_2BIG Then
                        Console.WriteLine(" : Data size to large")
                        len = 0
                        DispFull = 0
                    Else
                        Console.WriteLine("")
                    End If
                Else
                    ' The connection status is read from the same function family used for the
                    ' transfer, and printed beside the negated code.
                    If FuncType = 0 Then
                        stat = Td._TDSCommStatus(Fd, 0)
                    Else
                        stat = Td._TDSUDrvStatus(Fd, 0)
                    End If
                    Console.Write("STATUS = {0},{1} : ", -rtn, stat)
                    ' Matches the positive code. Selected, Deselected and Separated also print
                    ' did, and Rejected prints xid.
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

            ' A DispFull of 0 means the header line should be printed, with items too when len is
            ' greater than 0.
            If DispFull = 0 Then
                DispSECSMssg(tp, hd, did, sf, xid, msg, len)
            End If


        End SyncLock
        Return (&H0)
    End Function

    ''' <summary>
    ''' Sends S1F1 with the W bit (&amp;H8101) and an empty body to device -1, letting the send call
    ''' fill hd.
    ''' </summary>
    Private Shared Function SendS1F1() As Integer
        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(16) {}
        Dim ret As Integer
        Dim s As Integer = &H8101
        Dim xid As Integer = &H0
        Dim mlen As Integer = &H0
        Dim flg As Integer = &H0

        ' &H2000 is the same header byte-order flag that RecvProcThread applies when HeaderBO is
        ' set.
        If (HeaderBO <> 0) Then
            flg = (flg Or &H2000)
        End If
        If FuncType = 0 Then
            ret = Td._TDSCommSend(Fd, flg, -1, s, xid, _
                                  msg, mlen, hd)
        Else
            ret = Td._TDSUDrvSend(Fd, flg, -1, s, xid, _
                                  msg, mlen, hd)
        End If
        ' ret is passed both as the XId to show and as the status, so a successful send's return
        ' value appears in the XId column.
        DispData(2, hd, -1, s, ret, _
                 msg, mlen, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Replies to S1F1 from the host side with S1F2 (&amp;H102, no W bit), whose body is an empty
    ''' list, echoing the caller's did and xid. In definition-file mode the body comes from the
    ''' S1F2_H definition instead.
    ''' </summary>
    Private Shared Function SendS1F2H(ByVal did As Integer, ByVal xid As Integer) As Integer
        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(256) {}
        Dim wlv As Byte() = New Byte(32) {}
        Dim ret As Integer
        Dim s As Integer = &H102
        Dim flg As Integer = 0
        Dim ml As Integer = &H0
        Dim mid As Integer

        ' In item mode, Init gives a build cursor over msg with room for &H100 bytes, each Build
        ' call appends one item (format 0 with count 0 is an empty list), and End returns the body
        ' length or a negative error.
        If (MssgUseFile And &H80) = 0 Then
            mid = Td._TDSMssgInit(&H0, msg, &H100, Fd)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 0, wlv)
            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            Td._TDSMDMssgInit(Md, 0, msg, 256, "S1F2_H")
            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If
        ' A negative length from End skips the send. That error reaches DispData as ret, so only
        ' its ERROR or STATUS line prints.
        If ml < 0 Then
            ret = ml
        Else
            If HeaderBO <> 0 Then
                flg = flg Or &H2000
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, did, s, xid, _
                                      msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, did, s, xid, _
                                      msg, ml, hd)
            End If
        End If
        DispData(2, hd, did, s, ret, _
                 msg, ml, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Equipment's S1F2 reply, echoing did and xid. The body is a two-item list of the
    ''' six-character ASCII items EQUIP1 and 11.111, or the S1F2_E definition in file mode.
    ''' </summary>
    Private Shared Function SendS1F2E(ByVal did As Integer, ByVal xid As Integer) As Integer
        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(256) {}
        Dim wlv As Byte() = New Byte(32) {}
        Dim ret As Integer
        Dim s As Integer = &H102
        Dim flg As Integer = 0
        Dim ml As Integer = &H0
        Dim mid As Integer
        If (MssgUseFile And &H80) = 0 Then
            mid = Td._TDSMssgInit(&H0, msg, &H100, Fd)
            ' The list header announces 2 items, matching the two A items built next.
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 2, wlv)
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 6, "EQUIP1")
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 6, "11.111")
            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            Td._TDSMDMssgInit(Md, 0, msg, 256, "S1F2_E")
            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If
        If ml < 0 Then
            ret = ml
        Else
            If HeaderBO <> 0 Then
                flg = flg Or &H2000
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, did, s, xid, _
                                      msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, did, s, xid, _
                                      msg, ml, hd)
            End If
        End If
        DispData(2, hd, did, s, ret, _
                 msg, ml, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Sends S1F21 with the W bit (&amp;H8115) and a test body covering each format that the
    ''' display decodes. Layout: L5 of L2 {B, T}, L3 {A, J, K}, L9 {I1, I2, I4, I8, U1, U2, U4, U8,
    ''' U8 x8}, L2 {F4, F8}, and an L3 of three items of count 300 or 150 built from the same 300
    ''' bytes.
    ''' </summary>
    Private Shared Function SendS1F21() As Integer
        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(4096) {}
        ' i1 supplies the two B bytes and is also the data argument passed for every list item.
        Dim i1 As Byte() = New Byte() {1, &HFF}
        Dim i2 As Byte() = New Byte() {0, 1}
        Dim a As String = "MSG61"
        Dim j As String = "ｿﾌﾄ 06"
        Dim a2 As String = "これは ｺﾒﾝﾄ (VBIo) です"
        Dim k1 As SByte() = New SByte() {2, -128}
        ' i8 holds Short values and is built as I2 (&H1A); i8a holds the Long values built as I8
        ' (&H18).
        Dim i8 As Short() = New Short() {32767, -32768}
        Dim i4 As Integer() = New Integer() {2147483646, -2}
        Dim i8a As Long() = New Long() {9223372036854775807, -9223231297218904053}
        Dim u1 As Byte() = New Byte() {127, 255}
        Dim u2 As UShort() = New UShort() {32766, 65534}
        Dim u4 As UInteger() = New UInteger() {2147483645UI, 4294967293UI}
        Dim u8 As ULong() = New ULong() {9223372036854775807UL, 9223512776490647563UL}
        Dim i8listA As Long() = New Long() {7, -6, 5, -4, 3, -2, 1, _
            0}
        Dim f4 As Single() = New Single() {9.876543E-21F, -86420975000000.0F}
        Dim f8 As Double() = New Double() {-1.92837465748392E+123, 9.182736454637282E-213}
        Dim u1a As Byte() = New Byte(301) {}
        Dim ret As Integer
        Dim s As Integer = &H8115
        Dim flg As Integer = 0
        Dim ml As Integer = &H0
        If (MssgUseFile And &H80) = 0 Then
            Dim i As Integer
            Dim u1Val As Integer = &H20
            ' Fills u1a(0..299) with the printable codes &H20 to &H7E, wrapping back to &H20 after
            ' 95 values, so u1a(95) is &H20 again.
            For i = 0 To 299
                u1a(i) = CByte(u1Val)
                If (u1Val = &H7E) Then
                    u1Val = &H20
                Else
                    u1Val = u1Val + 1
                End If
            Next
            ' After the For loop i equals 300, so this puts a zero after the 300 bytes. u1a has
            ' 302 elements, so index 300 is in range.
            u1a(i) = 0

            Dim mid As Integer
            mid = Td._TDSMssgInit(&H0, msg, &H1000, Fd)
            ' The outer list of 5 matches the five sublists that follow, and each inner list count
            ' matches the items built after it.
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 5, i1)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 2, i1)
            Td._TDSMssgBuild(mid, &H0, msg, &H8, 2, i1)
            Td._TDSMssgBuild(mid, &H0, msg, &H9, 2, i2)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 3, i1)
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 6, a)
            Td._TDSMssgBuild(mid, &H0, msg, &H11, 0, j)
            Td._TDSMssgBuild(mid, &H0, msg, &H12, 0, a2)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 9, i1)
            Td._TDSMssgBuild(mid, &H0, msg, &H19, 2, k1)
            Td._TDSMssgBuild(mid, &H0, msg, &H1A, 2, i8)
            Td._TDSMssgBuild(mid, &H0, msg, &H1C, 2, i4)
            Td._TDSMssgBuild(mid, &H0, msg, &H18, 2, i8a)
            Td._TDSMssgBuild(mid, &H0, msg, &H29, 2, u1)
            Td._TDSMssgBuild(mid, &H0, msg, &H2A, 2, u2)
            Td._TDSMssgBuild(mid, &H0, msg, &H2C, 2, u4)
            Td._TDSMssgBuild(mid, &H0, msg, &H28, 2, u8)
            ' The last element of the L9 list is 8 values built under the U8 code &H28 from
            ' i8listA, a Long array that holds negatives.
            Td._TDSMssgBuild(mid, &H0, msg, &H28, 8, i8listA)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 2, i1)
            Td._TDSMssgBuild(mid, &H0, msg, &H24, 2, f4)
            Td._TDSMssgBuild(mid, &H0, msg, &H20, 2, f8)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 3, i1)
            ' The three final items reuse u1a as A, B and U2 data; 150 two-byte U2 values cover
            ' the same 300 bytes.
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 300, u1a)
            Td._TDSMssgBuild(mid, &H0, msg, &H8, 300, u1a)
            Td._TDSMssgBuild(mid, &H0, msg, &H2A, 150, u1a)

            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            ' File mode builds the whole body from the S1F21_HE definition, with no per-item
            ' calls.
            Td._TDSMDMssgInit(Md, 0, msg, 4096, "S1F21_HE")
            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If
        If ml < 0 Then
            ret = ml
        Else
            If (HeaderBO <> 0) Then
                flg = (flg Or &H2000)
            End If
            If FuncType = 0 Then
                ' Primaries go to device -1 with xid 0.
                ret = Td._TDSCommSend(Fd, flg, -1, s, 0, _
                                      msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, -1, s, 0, _
                                      msg, ml, hd)
            End If
        End If
        DispData(2, hd, -1, s, ret, _
                 msg, ml, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Replies to S1F21 with S1F22 (278 = &amp;H116, no W bit), echoing did and xid. The layout is
    ''' that of SendS1F21 without the final L3; here the header buffer is u1a and the body buffer is
    ''' u1b.
    ''' </summary>
    Private Shared Function SendS1F22(ByVal did As Integer, ByVal xid As Integer) As Integer
        Dim i1 As Byte() = New Byte() {2, 254}
        Dim i2 As Byte() = New Byte() {1, 0}
        Dim a As String = "MSG62"
        Dim j As String = "ﾚﾋﾞｼﾞｮﾝ"
        Dim a2 As String = "This is コメント (VBIo)"
        Dim k1 As SByte() = New SByte() {127, -2}
        Dim i8 As Short() = New Short() {32767, -32768}
        Dim i4 As Integer() = New Integer() {2147483646, -2147483648}
        Dim i8a As Long() = New Long() {Long.MinValue, 9223372036854775806}
        Dim u1 As Byte() = New Byte() {254, 255}
        Dim u2 As UShort() = New UShort() {65534, 65535}
        Dim u4 As UInteger() = New UInteger() {4294967294UI, 4294967295UI}
        Dim u8 As ULong() = New ULong() {18446744073709551614UL, 18446744073709551615UL}
        Dim i8listA As Long() = New Long() {-1, 2, -3, 4, -5, 6, _
            -7, 0}
        Dim f4 As Single() = New Single() {7.8901235E-12F, -43210990000000000000000000000000.0F}
        Dim f8 As Double() = New Double() {5.647382910192838E+189, -3.2109876543210986E-179}
        Dim u1a As Byte() = New Byte(12) {}
        Dim u1b As Byte() = New Byte(4096) {}
        Dim ret As Integer
        Dim s As Integer = 278
        Dim flg As Integer = &H0
        Dim ml As Integer = &H0
        If (MssgUseFile And &H80) = 0 Then
            Dim mid As Integer
            mid = Td._TDSMssgInit(&H0, u1b, &H1000, Fd)
            ' The outer list of 4 matches the four sublists built below.
            Td._TDSMssgBuild(mid, &H0, u1b, &H0, 4, i1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H0, 2, i1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H8, 2, i1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H9, 2, i2)
            Td._TDSMssgBuild(mid, &H0, u1b, &H0, 3, i1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H10, 6, a)
            Td._TDSMssgBuild(mid, &H0, u1b, &H11, 0, j)
            Td._TDSMssgBuild(mid, &H0, u1b, &H12, 0, a2)
            Td._TDSMssgBuild(mid, &H0, u1b, &H0, 9, i1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H19, 2, k1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H1A, 2, i8)
            Td._TDSMssgBuild(mid, &H0, u1b, &H1C, 2, i4)
            Td._TDSMssgBuild(mid, &H0, u1b, &H18, 2, i8a)
            Td._TDSMssgBuild(mid, &H0, u1b, &H29, 2, u1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H2A, 2, u2)
            Td._TDSMssgBuild(mid, &H0, u1b, &H2C, 2, u4)
            Td._TDSMssgBuild(mid, &H0, u1b, &H28, 2, u8)
            Td._TDSMssgBuild(mid, &H0, u1b, &H28, 8, i8listA)
            Td._TDSMssgBuild(mid, &H0, u1b, &H0, 2, i1)
            Td._TDSMssgBuild(mid, &H0, u1b, &H24, 2, f4)
            Td._TDSMssgBuild(mid, &H0, u1b, &H20, 2, f8)
            ml = Td._TDSMssgEnd(mid, &H0, u1b)
        Else
            Td._TDSMDMssgInit(Md, 0, u1b, 4096, "S1F22_HE")
            ml = Td._TDSMDMssgEnd(Md, 0, u1b)
        End If
        If ml < 0 Then
            ret = ml
        Else
            If (HeaderBO <> 0) Then
                flg = (flg Or &H2000)
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, did, s, xid, _
                                      u1b, ml, u1a)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, did, s, xid, _
                                      u1b, ml, u1a)
            End If
        End If
        DispData(2, u1a, did, s, ret, _
                 u1b, ml, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Sends S2F49 with the W bit (&amp;H8231). A per-call counter varies its size, giving the
    ''' receiver nested lists of different shapes. Item layout: L3 {B 0, A LOAD, L4 {B 1, B 0, A lot
    ''' id, L groups {L per group {L2 {A wafer id, A ppid}}}}}. File mode puts the same values into
    ''' S2F49_H by field name.
    ''' </summary>
    Private Shared Function SendS2F49() As Integer
        ' Static, so it persists across calls from both the menu and the continuous loop;
        ' SendS2F50 keeps its own separate counter.
        Static sno As Integer = 0

        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(4096) {}
        Dim wlv As Byte() = New Byte(32) {}

        Dim wStrMdln2 As String

        Dim renzoku() As Integer = New Integer(4) {}

        Dim ret As Integer
        Dim s As Integer = &H8231
        Dim flg As Integer = 0
        Dim ml As Integer = &H0

        sno += 1

        ' sno counts calls, so the shape varies. iFactory is 1 or 2 and iRenzoku is 1..10.
        ' Example: sno=3 gives 2 groups of 4.
        Dim iFactory As Integer = sno Mod 2 + 1
        Dim iRenzoku As Integer = sno Mod 10 + 1
        Dim SubstrateId As String
        Dim niFac, niReZ As Integer
        ' Example: sno=3 gives "LOTID (0003)". In file mode this string is the LOTID value.
        SubstrateId = String.Format("LOTID ({0,0:d4})", sno)
        Dim mid As Integer


        If (MssgUseFile And &H80) = 0 Then
            mid = Td._TDSMssgInit(&H0, msg, &H1000, Fd)
            ' wlv(0) is read as the B value, so it is set just before each B build; the list
            ' builds pass wlv as well.
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 3, wlv)
            wlv(0) = 0
            Td._TDSMssgBuild(mid, &H0, msg, &H8, 1, wlv)
            Td._TDSMssgBuild(mid, &H0, msg, &H10, &H0, "LOAD")
            Td._TDSMssgBuild(mid, &H0, msg, 0, 4, wlv)
            wlv(0) = 1
            Td._TDSMssgBuild(mid, &H0, msg, &H8, 1, wlv)
            wlv(0) = 0
            Td._TDSMssgBuild(mid, &H0, msg, &H8, 1, wlv)
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 20, SubstrateId)

            Td._TDSMssgBuild(mid, &H0, msg, &H0, iFactory, wlv)

            For niFac = 1 To iFactory
                Td._TDSMssgBuild(mid, &H0, msg, &H0, iRenzoku, wlv)

                For niReZ = 1 To iRenzoku

                    Td._TDSMssgBuild(mid, &H0, msg, &H0, 2, wlv)
                    ' Each entry's ids encode the counter, group and index. Example: sno=3, group
                    ' 2, item 4 gives "WAFER(0003-2-04)" and "PPID (0003-2-04)", both 16
                    ' characters, built with lengths 20 and 16.
                    SubstrateId = String.Format("WAFER({0,0:d4}-{1,0:d1}-{2,0:d2})", sno, niFac, niReZ)
                    Td._TDSMssgBuild(mid, &H0, msg, &H10, 20, SubstrateId)

                    SubstrateId = String.Format("PPID ({0,0:d4}-{1,0:d1}-{2,0:d2})", sno, niFac, niReZ)
                    Td._TDSMssgBuild(mid, &H0, msg, &H10, &H10, SubstrateId)


                Next

            Next

            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            Td._TDSMDMssgInit(Md, 0, msg, 4096, "S2F49_H")
            ' SubstrateId still holds the lot id here, because it is reassigned only inside the
            ' loops below.
            Td._TDSMDMssgBuild(Md, 0, msg, "LOTID", 0, SubstrateId)
            ' renzoku is a one-element count buffer, reused for NOI1 and for each NOI2:n. Field
            ' names carry the group and index without padding, such as WAFERID:2:10.
            renzoku(0) = iFactory
            Td._TDSMDMssgBuild(Md, 0, msg, "NOI1", 1, renzoku)
            For niFac = 1 To iFactory
                wStrMdln2 = String.Format("NOI2:{0,0:d1}", niFac)
                renzoku(0) = iRenzoku
                Td._TDSMDMssgBuild(Md, 0, msg, wStrMdln2, 1, renzoku)

                For niReZ = 1 To iRenzoku
                    wStrMdln2 = String.Format("WAFERID:{0,0:d1}:{1,0:d1}", niFac, niReZ)
                    SubstrateId = String.Format("WAFERID[{0,0:d4}-{1,0:d1}-{2,0:d2}]", sno, niFac, niReZ)
                    Td._TDSMDMssgBuild(Md, 0, msg, wStrMdln2, 0, SubstrateId)

                    wStrMdln2 = String.Format("PPID:{0,0:d1}:{1,0:d1}", niFac, niReZ)
                    SubstrateId = String.Format("PPID [{0,0:d4}-{1,0:d1}-{2,0:d2}]", sno, niFac, niReZ)
                    Td._TDSMDMssgBuild(Md, 0, msg, wStrMdln2, 0, SubstrateId)

                Next

            Next


            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If
        If ml < 0 Then
            ret = ml
        Else
            If (HeaderBO <> 0) Then
                flg = (flg Or &H2000)
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, -1, s, 0, _
                    msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, -1, s, 0, _
                    msg, ml, hd)
            End If
        End If
        DispData(2, hd, -1, s, ret, _
            msg, ml, ret)
        Return ret

    End Function

    ''' <summary>
    ''' Replies to S2F49 with S2F50 (562 = &amp;H232), echoing did and xid. The body is L2 {B 0, L2
    ''' {A PPID, A lot id}}, or S2F50_E with a LOTID field in file mode. The lot id comes from this
    ''' method's own call counter, not from the received message.
    ''' </summary>
    Private Shared Function SendS2F50(ByVal did As Integer, ByVal xid As Integer) As Integer
        Static sno As Integer = 0

        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(256) {}
        Dim wlv As Byte() = New Byte(32) {}
        Dim ret As Integer
        Dim s As Integer = 562
        Dim flg As Integer = 0
        Dim ml As Integer = &H0
        Dim wLotId As String
        Dim mid As Integer

        sno += 1

        wLotId = String.Format("LOTID ({0,0:d4})", sno)

        If (MssgUseFile And &H80) = 0 Then
            mid = Td._TDSMssgInit(&H0, msg, &H100, Fd)

            Td._TDSMssgBuild(mid, 0, msg, 0, 2, wlv)
            wlv(0) = 0
            Td._TDSMssgBuild(mid, 0, msg, 8, 1, wlv)
            Td._TDSMssgBuild(mid, 0, msg, 0, 2, wlv)
            Td._TDSMssgBuild(mid, 0, msg, 16, 16, "PPID")
            Td._TDSMssgBuild(mid, 0, msg, 16, 20, wLotId)
            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            Td._TDSMDMssgInit(Md, 0, msg, 256, "S2F50_E")
            Td._TDSMDMssgBuild(Md, 0, msg, "LOTID", 0, wLotId)
            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If

        If ml < 0 Then
            ret = ml
        Else
            If HeaderBO <> 0 Then
                flg = flg Or &H2000
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, did, s, xid, _
                      msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, did, s, xid, _
                      msg, ml, hd)
            End If
        End If
        DispData(2, hd, did, s, ret, msg, ml, ret)

        Return ret
    End Function

    ''' <summary>
    ''' Sends S6F11 with the W bit (&amp;H860B). The body is L3 {U2 data id, U2 8, L3 of three ASCII
    ''' items}. The data id is a per-call counter kept below 32768.
    ''' </summary>
    Private Shared Function SendS6F11() As Integer
        Static dataId As Integer = 0

        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(256) {}
        Dim wlv2 As Short() = New Short(4) {}
        Dim wlv4 As UShort() = New UShort(4) {}
        Dim ret As Integer
        Dim s As Integer = &H860B
        Dim flg As Integer = 0
        Dim ml As Integer = &H0
        Dim mid As Integer

        dataId += 1
        ' Wraps from 32767 to 0, so the call after 32767 sends 0.
        If dataId = 32768 Then
            dataId = 0
        End If
        If (MssgUseFile And &H80) = 0 Then
            mid = Td._TDSMssgInit(&H0, msg, &H100, Fd)
            ' wlv2 is passed with each list build. wlv4(0) carries each U2 value and is rewritten
            ' before each build.
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 3, wlv2)

            wlv4(0) = CUShort(dataId)
            Td._TDSMssgBuild(mid, &H0, msg, &H2A, 1, wlv4)

            wlv4(0) = &H8
            Td._TDSMssgBuild(mid, &H0, msg, &H2A, 1, wlv4)
            Td._TDSMssgBuild(mid, &H0, msg, &H0, 3, wlv2)
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 16, "DATA1")
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 16, "DATA2")
            Td._TDSMssgBuild(mid, &H0, msg, &H10, 14, "YYYYMMDDhhmmss")
            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            Td._TDSMDMssgInit(Md, 0, msg, 256, "S6F11_E0")

            ' The same counter goes into the DATAID field as a Short; the wrap at 32768 keeps
            ' CShort in range.
            wlv2(0) = CShort(dataId)
            Td._TDSMDMssgBuild(Md, 0, msg, "DATAID", 1, wlv2)
            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If

        If ml < 0 Then
            ret = ml
        Else
            If (HeaderBO <> 0) Then
                flg = (flg Or &H2000)
            End If

            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, -1, s, 0, _
                    msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, -1, s, 0, _
                    msg, ml, hd)
            End If
        End If
        DispData(2, hd, -1, s, ret, _
            msg, ml, ret)

        Return ret

    End Function

    ''' <summary>
    ''' Replies to S6F11 with S6F12 (&amp;H60C), echoing did and xid. The body is a single B 0, or
    ''' S6F12_H in file mode.
    ''' </summary>
    Private Shared Function SendS6F12(ByVal did As Integer, ByVal xid As Integer) As Integer
        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(256) {}
        Dim wlv As Byte() = New Byte(32) {}
        Dim ret As Integer
        Dim s As Integer = &H60C
        ' flg starts at &HC. When HeaderBO is set it becomes exactly &H2000, rather than having
        ' &H2000 ORed in.
        Dim flg As Integer = &HC
        Dim ml As Integer = &H0
        Dim mid As Integer
        If (MssgUseFile And &H80) = 0 Then
            mid = Td._TDSMssgInit(&H0, msg, &H100, Fd)

            wlv(0) = 0
            Td._TDSMssgBuild(mid, &H0, msg, &H8, 1, wlv)
            ml = Td._TDSMssgEnd(mid, &H0, msg)
        Else
            Td._TDSMDMssgInit(Md, 0, msg, 256, "S6F12_H")
            ml = Td._TDSMDMssgEnd(Md, 0, msg)
        End If
        If ml < 0 Then
            ret = ml
        Else
            If (HeaderBO <> 0) Then
                flg = &H2000
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, flg, did, s, xid, _
                                      msg, ml, hd)
            Else
                ret = Td._TDSUDrvSend(Fd, flg, did, s, xid, _
                                      msg, ml, hd)
            End If
        End If

        DispData(2, hd, did, s, ret, _
                 msg, ml, ret)
        Return ret
    End Function

    ''' <summary>
    ''' Handles one receive result passed in by RecvProcThread. It always displays the result, then
    ''' replies only when req is 0 and rtn is non-negative. In item mode it picks a reply method by
    ''' the received stream and function with the W bit. In file mode it lets _TDSMDMssgAutoRes
    ''' build a reply for any message with the W bit. It returns 0 in every case.
    ''' </summary>
    Private Shared Function CBRecvProc(ByVal req As Integer, ByVal rtn As Integer, ByVal did As Integer, ByVal xsf As Integer, ByVal xid As Integer, ByVal xhd As Byte(), ByVal xmsg As Byte()) As Integer

        Dim hd As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(4096) {}
        Dim ret As Integer
        Dim strMdln As String
        Dim wSName As String
        Dim s As Integer
        Dim flg As Integer = 0

        ' rtn serves as both the body length and the status for the display.
        DispData(1, xhd, did, xsf, xid, xmsg, rtn, rtn)
        If (req = 0) And (rtn >= 0) Then

            If (MssgUseFile And &H80) = 0 Then
                ' S1F1 is answered according to the side: OType 0 (host) replies with SendS1F2H,
                ' and 1 replies with SendS1F2E.
                If (xsf = &H8101) And (OType = 0) Then
                    SendS1F2H(did, xid)
                ElseIf (xsf = &H8101) And (OType = 1) Then
                    SendS1F2E(did, xid)
                ElseIf xsf = &H8115 Then
                    SendS1F22(did, xid)
                ElseIf xsf = &H8231 Then
                    SendS2F50(did, xid)
                ElseIf xsf = &H860B Then


                    SendS6F12(did, xid)

                End If
            Else
                ' In file mode only messages with the W bit get an automatic reply; all others are
                ' just displayed.
                If (xsf And &H8000) <> 0 Then
                    ' The received body is copied into the local msg, which is then sent as the
                    ' reply body. Both arrays hold 4097 bytes, so 4096 bytes fit.
                    System.Array.Copy(xmsg, msg, 4096)
                    strMdln = ""
                    wSName = ""
                    s = 0
                    ' On success ret is the reply length, strMdln the received definition's name,
                    ' wSName the reply's name and s its stream and function. Results -930 and -931
                    ' are not reported as errors.
                    ret = Td._TDSMDMssgAutoRes(Md, 0, xhd, msg, rtn, _
                                               &H1000, strMdln, wSName, s)

                    If ret < 0 Then
                        If ((ret <> -930) And (ret <> -931)) Then

                            Console.WriteLine("RECV Auto response error ({0})", ret)
                        End If
                    Else

                        ' s/256 is a Double rounded by CType; for s=&H102 this prints S1F2.
                        Console.WriteLine("RECV {0} ..  Auto respond {1} [S{2}F{3}]", strMdln, wSName, CType(s / 256, Integer), s And &HFF)
                        If HeaderBO <> 0 Then
                            flg = flg Or &H2000
                        End If

                        If FuncType = 0 Then

                            rtn = Td._TDSCommSend(Fd, flg, did, s, xid, _
                                                  msg, ret, hd)
                        Else

                            rtn = Td._TDSUDrvSend(Fd, flg, did, s, xid, _
                                                  msg, ret, hd)
                        End If
                        ' Here len is the reply length ret, and the status is the send result rtn.
                        DispData(2, hd, did, s, xid, _
                                 msg, ret, rtn)
                    End If
                End If

            End If


        End If
        Return 0
    End Function

    ''' <summary>
    ''' Receive loop run on its own thread when UseRecvThrd is set. It calls receive until Break is
    ''' nonzero, sleeps 100 ms when there is no data, and hands every other result, including errors
    ''' and connection events, to CBRecvProc. The buffers are reused on each pass, because
    ''' CBRecvProc finishes with them before the next receive.
    ''' </summary>
    Private Shared Sub RecvProcThread(ByVal param As Object)
        Dim rrbuf As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(4096) {}
        Dim ret As Integer
        Dim recvHeadBO As Integer
        Dim did As Integer
        Dim sf As Integer
        Dim xid As Integer
        Dim req As Integer

        While (Break = 0)

            req = 0
            ' Recomputed on each pass from HeaderBO.
            If HeaderBO <> 0 Then
                recvHeadBO = &H2000
            Else
                recvHeadBO = &H0
            End If
            If FuncType = 0 Then
                ret = Td._TDSCommRecv(Fd, recvHeadBO, did, sf, xid, _
                                      msg, &H1000, rrbuf)
            Else
                ret = Td._TDSUDrvRecv(Fd, recvHeadBO, did, sf, xid, _
                                      msg, &H1000, rrbuf)
            End If

            ' -951 is -E_NODATA, meaning no message is waiting, so the thread sleeps 100 ms
            ' instead of displaying it.
            If ret = -E_NODATA Then
                Sleep(100)
            Else

                ' Codes -999 to -960 become a nonzero req, so CBRecvProc displays them but does
                ' not reply. Example: -992 gives req 92. Other negative codes keep req 0 but fail
                ' the rtn >= 0 test there.
                If -1000 < ret And ret < -959 Then
                    req = -ret - 900
                End If

                CBRecvProc(req, ret, did, sf, xid, rrbuf, msg)

            End If

        End While

    End Sub

    ''' <summary>
    ''' Pause in milliseconds after a failed send in the continuous loops.
    ''' </summary>
    Const ERROR_SLEEP = 2000

    ''' <summary>
    ''' argv excludes the program name, so argv(0) is h or e, argv(1) the option mask, and argv(2)
    ''' and argv(3) the send wait and send sleep. Options are applied and printed before the mode is
    ''' checked, so an invalid mode still echoes them before Usage. Returns 0.
    ''' </summary>
    Public Shared Function Main(ByVal argv As String()) As Integer


        Td = New TDVBL.TDS()
        Dim strVer As String = ""
        Dim strBu As String = ""
        Dim strLifeSDate As String = ""
        Dim strLifeEDate As String = ""
        Dim strCDate As String = ""
        Dim strCTime As String = ""
        ' Fills the version, build, date and compile strings by reference; the return value is
        ' printed as the bit count.
        Dim nBit As Integer = Td._TDSGetVersion(strVer, strBu, strLifeSDate, _
                                                strLifeEDate, strCDate, strCTime)
        Console.WriteLine("Version ={0,-20} {1,-20}", strVer, strBu)
        Console.WriteLine("Date    ={0,-20} {1,-20}", strLifeSDate, strLifeEDate)
        Console.WriteLine("Compile ={0,-20} {1,-20}", strCDate, strCTime)
        Console.WriteLine("#of Bit ={0}", nBit)

        Dim optdefaultval As Integer


        ' Rebuilds the mask from the compile-time defaults using the bit layout that Usage prints.
        ' With the defaults here the mask is &H802D, which is bits 0, 2, 3, 5 and 15.
        optdefaultval = 0
        If FuncType <> 0 Then
            optdefaultval = (optdefaultval Or &H1)
        End If
        If HeaderBO <> 0 Then
            optdefaultval = (optdefaultval Or &H2)
        End If
        If MssgDispType <> 0 Then
            optdefaultval = (optdefaultval Or &H4)
        End If
        If MssgUseNextL <> 0 Then
            optdefaultval = (optdefaultval Or &H8)
        End If
        If MssgUseFile <> 0 Then
            optdefaultval = (optdefaultval Or &H10)
        End If
        If UseRecvThrd <> 0 Then
            optdefaultval = (optdefaultval Or &H20)
        End If
        If SyncStatus <> 0 Then
            optdefaultval = (optdefaultval Or &H8000)
        End If

        If argv.Length > 1 Then

            ' Accepts x2d or 0x2d, in either case, as hex, and anything else as decimal.
            ' Convert.ToInt32 throws on text it cannot parse.
            If (argv(1).Length > 1) And (String.Compare(argv(1).Substring(0, 1), "x", True) = 0) Then
                optdefaultval = Convert.ToInt32(argv(1).Substring(1), 16)
            ElseIf (argv(1).Length > 2) AndAlso (String.Compare(argv(1).Substring(0, 1), "0", True) = 0) AndAlso (String.Compare(argv(1).Substring(1, 1), "x", True) = 0) Then
                optdefaultval = Convert.ToInt32(argv(1).Substring(2), 16)
            Else
                optdefaultval = Convert.ToInt32(argv(1))
            End If

            ' Every field is rewritten from the mask, so a given option replaces all the defaults
            ' rather than adding to them. Example: 0x21 selects the _TDSUDrv functions and the
            ' receive thread, with every other option off.
            If (optdefaultval And &H1) <> 0 Then
                FuncType = &H1
            Else
                FuncType = &H0
            End If
            If (optdefaultval And &H2) <> 0 Then
                HeaderBO = &H1
            Else
                HeaderBO = &H0
            End If
            If (optdefaultval And &H4) <> 0 Then
                MssgDispType = &H20
            Else
                MssgDispType = &H0
            End If
            If (optdefaultval And &H8) <> 0 Then
                MssgUseNextL = &H1
            Else
                MssgUseNextL = &H0
            End If
            If (optdefaultval And &H10) <> 0 Then
                MssgUseFile = &H80
            Else
                MssgUseFile = &H0
            End If
            If (optdefaultval And &H20) <> 0 Then
                UseRecvThrd = &H1
            Else
                UseRecvThrd = &H0
            End If
            If (optdefaultval And &H8000) <> 0 Then
                SyncStatus = &H1
            Else
                SyncStatus = &H0
            End If
        End If
        ' Positional: SendWait needs the option argument before it, and SendSleep needs both
        ' earlier arguments.
        If 2 < argv.Length Then
            SendWait = Convert.ToInt32(argv(2))
        End If
        If 3 < argv.Length Then
            SendSleep = Convert.ToInt32(argv(3))
        End If

        ' Prints the decoded mask and the resulting fields, so each run records its configuration.
        Console.WriteLine("option      =0x{0,0:x2},{1}", optdefaultval, optdefaultval)

        Console.WriteLine("FuncType    ={0}", FuncType)
        Console.WriteLine("HeaderBO    ={0}", HeaderBO)
        Console.WriteLine("MssgDispType=0x{0,0:x2}", MssgDispType)
        Console.WriteLine("MssgUseNextL={0}", MssgUseNextL)
        Console.WriteLine("MssgUseFile =0x{0,0:x2}", MssgUseFile)
        Console.WriteLine("UseRecvThrd ={0}", UseRecvThrd)
        Console.WriteLine("SyncStatus  ={0}", SyncStatus)
        Console.WriteLine("SendWait    ={0}", SendWait)
        Console.WriteLine("SendSleep   ={0}", SendSleep)

        ' Any first argument other than h or e shows the usage text and returns without opening a
        ' connection.
        If argv.Length < 1 Then

            Usage()
        ElseIf (argv(0) <> "h") And (argv(0) <> "e") Then

            Usage()
        ElseIf argv(0) = "h" Then

            Host()

        Else

            Equip()

        End If


        Return 0


    End Function 'Main

    ''' <summary>
    ''' Prints the command syntax and the option bit layout that Main decodes, showing the current
    ''' SendWait and SendSleep values as defaults.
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
    ''' Host side. It opens the HOST section of Sample.ini, optionally starts the receive thread and
    ''' waits until the status poll returns 3. It then loops on a numbered menu until the user
    ''' enters 0, continuous sending ends or the status poll fails. Every exit goes through Quit,
    ''' which stops the thread and releases the handles.
    ''' </summary>
    Private Shared Sub Host()
        Dim rrbuf As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(4096) {}
        Dim ret As Integer
        Dim req As Integer
        Dim sflg As Integer
        Dim recvHeadBO As Integer
        Dim did As Integer
        Dim sf As Integer
        Dim xid As Integer
        Dim ssave_xid As Integer
        Dim ssave_did As Integer
        Dim Wait As Integer
        Dim reqcnt As Integer
        Dim status As Integer
        Dim StInfo As Integer() = New Integer(16) {}

        ' OType 0 makes CBRecvProc answer S1F1 with the host S1F2. Break is cleared so that a
        ' receive thread started below keeps running.
        OType = 0
        Break = 0

        ' Open flags are &H2 in every case, plus &H1000 when SyncStatus is set.
        sflg = &H2
        status = 0
        If SyncStatus <> 0 Then
            sflg = (sflg Or &H1000)
        End If
        If FuncType = 0 Then
            Fd = Td._TDSCommOpen(sflg, PARAMFILE, "HOST")
        Else
            Fd = Td._TDSUDrvOpen(sflg, PARAMFILE, "HOST", UDRV_MASK)
        End If

        If Fd < 0 Then
            GoTo Quit
        End If

        Console.WriteLine("(H) Opened ({0})", Fd)

        ' The definition-file handle must exist before any send or display in file mode.
        If MssgUseFile And &H80 Then
            Md = Td._TDSMDMssgInitialize(&H4000, Fd, "")
        End If


        If UseRecvThrd <> 0 Then

            Dim myThread As New System.Threading.Thread(AddressOf RecvProcThread)
            ' The thread is started only after Fd and Md are set, because it uses both on its
            ' first pass. It stops when Break is set at Quit.
            myThread.Start("")

        End If

        ' Polls every 100 ms until the status is 3, which the program prints as Selected; a
        ' negative status quits. When neither SyncStatus nor the receive thread is active, each
        ' pass first makes a receive call whose result is discarded.
        While True

            If (SyncStatus = 0) And (UseRecvThrd = 0) Then
                If FuncType = 0 Then
                    Td._TDSCommRecv(Fd, 0, did, sf, xid, _
                                    msg, &H1000, rrbuf)
                Else
                    Td._TDSUDrvRecv(Fd, 0, did, sf, xid, _
                                    msg, &H1000, rrbuf)
                End If
            End If
            If FuncType = 0 Then
                status = Td._TDSCommStatus(Fd, 0)
            Else
                status = Td._TDSUDrvStatus(Fd, 0)
            End If
            If status < 0 Then
                GoTo Quit
            ElseIf status <> 3 Then

                Sleep(100)

            Else

                Exit While
            End If
        End While

        Console.WriteLine("(H) Selected")

        While True

            ret = 0
            If UseRecvThrd = 0 Then
                Console.Write("Req (0:Exit 1:Recv 2:Send 4:Statistic Report) : ")
            Else
                Console.Write("Req (0:Exit 2:Send 3:Continuous 4:Statistic Report) : ")
            End If
            ' Val gives 0, and so Exit, for empty or non-numeric input.
            req = Val(Console.ReadLine())

            If req = 0 Then
                GoTo Quit
            ElseIf req = 1 Then

                ' The manual receive uses flags 0. When HeaderBO is set, the header is then passed
                ' through the HeaderBO call. A successful receive saves did and xid for replies 6,
                ' 7 and 8; until then both are 0.
                recvHeadBO = 0
                If FuncType = 0 Then
                    ret = Td._TDSCommRecv(Fd, recvHeadBO, _
                                          did, sf, xid, msg, &H1000, rrbuf)
                Else
                    ret = Td._TDSUDrvRecv(Fd, recvHeadBO, _
                                          did, sf, xid, msg, &H1000, rrbuf)
                End If
                If HeaderBO <> 0 Then
                    If FuncType = 0 Then
                        Td._TDSCommHeaderBO(Fd, _
                                            0, rrbuf)
                    Else
                        Td._TDSUDrvHeaderBO(Fd, _
                                            0, rrbuf)
                    End If
                End If
                If ret >= 0 Then
                    ssave_did = did
                    ssave_xid = xid
                End If
                DispData(1, rrbuf, did, sf, xid, _
                         msg, ret, ret)
            ElseIf req = 2 Then

                ' Without the receive thread the prompt lists the reply messages too, because
                ' nothing answers automatically. The Select still accepts 6, 7 and 8 in both
                ' cases, and any other number sends nothing.
                If UseRecvThrd = 0 Then
                    Console.Write("Message" + _
                                  "(1:S1F1 2:S1F21 3:S2F49  6:S1F2 7:S1F22 8:S6F12) : ")
                Else
                    Console.Write("Message(1:S1F1 2:S1F21 3:S2F49) : ")
                End If

                Select Case Val(Console.ReadLine())
                    Case 1
                        ret = SendS1F1()
                    Case 2
                        ret = SendS1F21()
                    Case 3
                        ret = SendS2F49()
                    Case 6
                        ret = SendS1F2H(ssave_did, ssave_xid)
                    Case 7
                        ret = SendS1F22(ssave_did, ssave_xid)
                    Case 8
                        ret = SendS6F12(ssave_did, ssave_xid)
                End Select
            ElseIf req = 3 Then
                ' Each choice of 3 adds another Ctrl+C handler. The loop is left only through
                ' Break, and then control goes to Quit.
                Break = 0
                Wait = 0
                ' Ctrl+C (Break) ends the sending and the program.
                AddHandler Console.CancelKeyPress, Sub(o, a)
                                                       a.Cancel = True
                                                       Break = 1
                                                   End Sub
                ' Each pass sleeps SendWait, sends S2F49 only while the status is 3, backs off
                ' ERROR_SLEEP after a failed send, and adds SendSleep on passes where Wait Mod
                ' SEND_NO is 0. Wait counts passes whether or not a send happened.
                While (Break = 0)
                    Sleep(SendWait)

                    If FuncType = 0 Then
                        status = Td._TDSCommStatus(Fd, 0)
                    Else
                        status = Td._TDSUDrvStatus(Fd, 0)
                    End If
                    If status = 3 Then

                        ret = SendS2F49()
                        If ret < 0 Then
                            Console.WriteLine("(H) Send error ({0})\n", ret)
                            Sleep(ERROR_SLEEP)
                        End If

                        If (Wait Mod SEND_NO) = 0 Then

                            Sleep(SendSleep)
                        End If
                    End If
                    Wait += 1
                End While
                GoTo Quit
            ElseIf req = 4 Then
                ' For the sent table (dirct 0) and the received table (dirct 1), queries every
                ' stream from 0 to 127 with function 0 and the odd functions, and prints a row for
                ' each code whose query returns 0.
                reqcnt = 0
                Dim dirct As Integer
                For dirct = 0 To 1
                    If dirct = 0 Then
                        Console.WriteLine("")
                        Console.WriteLine("[Sent Primary Message Table]")
                    Else
                        Console.WriteLine("")
                        Console.WriteLine("[Received Primary Message Table]")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("   SC  FC: Primary: Second.:Async T3TO: S9F1   F3   F5   F7   F9  F11  F13:  Total ms (   Ave. ms)")

                    Dim iSC As Integer
                    Dim iFC As Integer
                    For iSC = 0 To 127
                        For iFC = 0 To 255
                            If FuncType = 0 Then
                                ret = Td._TDSCommSInfoGet(Fd, dirct, _
                                                          iSC * 256 + iFC, StInfo)
                            Else
                                ret = Td._TDSUDrvSInfoGet(Fd, dirct, _
                                                          iSC * 256 + iFC, StInfo)
                            End If
                            If ret = 0 Then
                                Dim tmpFC, tmpRCnt As Integer
                                Dim avg As Double
                                tmpFC = iFC
                                tmpRCnt = StInfo(1)
                                reqcnt = (reqcnt + 1)
                                ' Advancing iFC here, with Next advancing it again, skips the even
                                ' function that follows. After 0 the loop therefore checks 1, 3, 5
                                ' up to 255, and the ElseIf below does the same when nothing was
                                ' found.
                                If tmpFC <> 0 Then
                                    iFC = (iFC + 1)
                                End If
                                ' The average divides the total StInfo(14) by the secondary count
                                ' StInfo(1), which is treated as 1 when it is 0. Example: a total
                                ' of 300 ms over 4 gives 75.0 ms.
                                If tmpRCnt = 0 Then
                                    tmpRCnt = 1
                                End If
                                avg = tmpRCnt

                                Dim total As Double
                                total = StInfo(14)

                                ' The columns map StInfo(0) to Primary, (1) to Second., (2) to
                                ' Async, (3) to T3TO, (4) to (10) to the S9F1 to S9F13 counts, and
                                ' (14) to the total.
                                Console.WriteLine("  {0,3} {1,3}:{2,8}:{3,8}:{4,5}{5,5}:{6,5}{7,5}{8,5}{9,5}{10,5}{11,5}{12,5}:{13,8}ms ({14,8:0.0}ms)", iSC, tmpFC, StInfo(0), StInfo(1), StInfo(2), StInfo(3), StInfo(4), _
                                                  StInfo(5), StInfo(6), StInfo(7), StInfo(8), StInfo(9), _
                                                  StInfo(10), StInfo(14), total / avg)

                            ElseIf iFC <> 0 Then
                                iFC = (iFC + 1)
                            End If

                        Next

                    Next

                Next

                ' No row in either table means no code returned 0, so the hint names the .ini
                ' setting.
                If reqcnt = 0 Then
                    Console.WriteLine("")
                    Console.WriteLine("Set STATISINFO=1 in the .ini file when using this function.")
                End If

                Console.WriteLine("")
                ret = 0
            End If

            ' Codes -999 to -900 are connection events and are not reported here, while other
            ' negative codes print as I/O errors. ret is reset to 0 at the top of each pass, so an
            ' unrecognised choice prints nothing.
            If (ret < -999) Or (-900 < ret And ret < 0) Then
                Console.WriteLine("(H) I/O Error ({0})", ret)
            End If
        End While

' Setting Break stops the receive thread after its current pass. An Fd of 0 or less is reported as
' an error instead of being closed, and Md is terminated only when it is positive.
Quit:
        Break = 1
        If Fd > 0 Then
            If FuncType = 0 Then
                Td._TDSCommClose(Fd, 0)
            Else
                Td._TDSUDrvClose(Fd, 0)
            End If
        Else
            Console.WriteLine("(H) Error ({0})", Fd)
        End If
        If Md > 0 Then
            Td._TDSMDMssgTerminate(Md, 0)
        End If

    End Sub

    ''' <summary>
    ''' Equipment side, like Host but opening the EQUIP section with OType 1. On the _TDSComm path
    ''' it sends the connect (&amp;H100) and select (&amp;H200) requests itself, then waits for
    ''' status 3; with FuncType nonzero it goes straight to the menu without those steps. Leaving
    ''' the menu sends a separate request (&amp;H900) while still selected, then falls into Quit.
    ''' </summary>
    Private Shared Sub Equip()
        Dim rrbuf As Byte() = New Byte(12) {}
        Dim msg As Byte() = New Byte(4096) {}
        Dim ret As Integer
        Dim req As Integer
        Dim sflg As Integer
        Dim recvHeadBO As Integer
        Dim did As Integer
        Dim sf As Integer
        Dim xid As Integer
        Dim ssave_xid As Integer
        Dim ssave_did As Integer
        Dim Wait As Integer
        Dim reqcnt As Integer
        Dim status As Integer
        Dim StInfo As Integer() = New Integer(16) {}

        OType = 1
        Break = 0

        sflg = &H2
        status = 0
        If SyncStatus <> 0 Then
            sflg = (sflg Or (&H1000))
        End If
        If FuncType = 0 Then
            Fd = Td._TDSCommOpen(sflg, PARAMFILE, "EQUIP")
        Else
            Fd = Td._TDSUDrvOpen(sflg, PARAMFILE, "EQUIP", UDRV_MASK)
        End If


        If Fd < 0 Then
            GoTo Quit
        End If

        Console.WriteLine("(E) Opened ({0})", Fd)

        If MssgUseFile And &H80 Then
            Md = Td._TDSMDMssgInitialize(&H4000, Fd, "")
        End If

        If UseRecvThrd <> 0 Then

            Dim myThread As New System.Threading.Thread(AddressOf RecvProcThread)
            myThread.Start("")

        End If

        If FuncType = 0 Then
            ' Control requests are sends with zero stream and function and an empty body, and the
            ' flag word picks the request. A failure jumps to Quit.
            ret = Td._TDSCommSend(Fd, &H100, &H0, &H0, &H0, _
                                  msg, &H0, rrbuf)
            If ret < 0 Then
                GoTo Quit
            End If
            Console.WriteLine("(E) Connected")
            ret = Td._TDSCommSend(Fd, &H200, &H0, &H0, &H0, _
                                  msg, &H0, rrbuf)
            If ret < 0 Then
                GoTo Quit
            End If
            Console.WriteLine("(E) Select request")
            While True

                ' As in Host, the loop polls every 100 ms until status 3, with a discarded receive
                ' on each pass when neither SyncStatus nor the receive thread is active.
                If (SyncStatus = 0) And (UseRecvThrd = 0) Then

                    If FuncType = 0 Then
                        Td._TDSCommRecv(Fd, 0, did, sf, xid, _
                                        msg, &H1000, rrbuf)
                    Else
                        Td._TDSUDrvRecv(Fd, 0, did, sf, xid, _
                                        msg, &H1000, rrbuf)
                    End If
                End If
                If FuncType = 0 Then
                    status = Td._TDSCommStatus(Fd, 0)
                Else
                    status = Td._TDSUDrvStatus(Fd, 0)
                End If
                If status < 0 Then
                    GoTo Quit
                ElseIf status <> 3 Then
                    Sleep(100)
                Else
                    Exit While
                End If
            End While
            Console.WriteLine("(E) Selected")
        End If

        While True

            ret = 0

            If UseRecvThrd = 0 Then
                Console.Write("Req (0:Exit 1:Recv 2:Send 4:Statistic Report) : ")
            Else
                Console.Write("Req (0:Exit 2:Send 3:Continuous 4:Statistic Report) : ")
            End If
            req = Val(Console.ReadLine())

            ' Unlike Host, both 0 and the end of continuous sending leave the loop, so the
            ' separate request below can still be sent.
            If req = 0 Then
                Exit While
            ElseIf req = 1 Then
                ' Same manual receive as in Host; a successful receive's did and xid feed replies
                ' 6, 7 and 8.
                recvHeadBO = 0
                If FuncType = 0 Then
                    ret = Td._TDSCommRecv(Fd, recvHeadBO, did, _
                                          sf, xid, msg, &H1000, rrbuf)
                Else
                    ret = Td._TDSUDrvRecv(Fd, recvHeadBO, did, _
                                          sf, xid, msg, &H1000, rrbuf)
                End If

                If Not HeaderBO = 0 Then
                    If FuncType = 0 Then
                        Td._TDSCommHeaderBO(Fd, _
                                            0, rrbuf)
                    Else
                        Td._TDSUDrvHeaderBO(Fd, _
                                            0, rrbuf)
                    End If
                End If
                If ret >= 0 Then
                    ssave_did = did
                    ssave_xid = xid
                End If
                DispData(1, rrbuf, did, sf, xid, _
                         msg, ret, ret)
            ElseIf req = 2 Then

                If UseRecvThrd = 0 Then
                    Console.Write("Message" + _
                                  "(1:S1F1 2:S1F21 3:S6F11  6:S1F2 7:S1F22 8:S2F50) : ")
                Else
                    Console.Write("Message(1:S1F1 2:S1F21 3:S6F11) : ")
                End If

                ' Equipment menu: 3 sends S6F11, 6 the equipment S1F2 and 8 S2F50, with the same
                ' unlisted-choice handling as Host.
                Select Case Val(Console.ReadLine())
                    Case 1
                        ret = SendS1F1()
                    Case 2
                        ret = SendS1F21()
                    Case 3
                        ret = SendS6F11()
                    Case 6
                        ret = SendS1F2E(ssave_did, ssave_xid)
                    Case 7
                        ret = SendS1F22(ssave_did, ssave_xid)
                    Case 8
                        ret = SendS2F50(ssave_did, ssave_xid)
                End Select
            ElseIf req = 3 Then
                Break = 0
                Wait = 0
                ' Ctrl+C (Break) ends the sending and the program.
                AddHandler Console.CancelKeyPress, Sub(o, a)
                                                       a.Cancel = True
                                                       Break = 1
                                                   End Sub
                ' Same timing as Host's continuous loop, but sending S6F11.
                While (Break = 0)
                    Sleep(SendWait)
                    If FuncType = 0 Then
                        status = Td._TDSCommStatus(Fd, 0)
                    Else
                        status = Td._TDSUDrvStatus(Fd, 0)
                    End If
                    If status = 3 Then

                        ret = SendS6F11()
                        If ret < 0 Then
                            Console.WriteLine("(E) Send error ({0})\n", ret)
                            Sleep(ERROR_SLEEP)
                        End If

                        If (Wait Mod SEND_NO) = 0 Then

                            Sleep(SendSleep)
                        End If
                    End If
                    Wait += 1
                End While
                Exit While
            ElseIf req = 4 Then
                ' Same statistics walk as in Host, checking function 0 and the odd functions of
                ' each stream.
                reqcnt = 0
                Dim dirct As Integer
                For dirct = 0 To 1
                    If (dirct = 0) Then

                        System.Console.WriteLine("")
                        System.Console.WriteLine("[Sent Primary Message Table]")
                    Else

                        System.Console.WriteLine("")
                        System.Console.WriteLine("[Received Primary Message Table]")
                    End If
                    Console.WriteLine("")
                    Console.WriteLine("   SC  FC: Primary: Second.:Async T3TO: S9F1   F3   F5   F7   F9  F11  F13:  Total ms (   Ave. ms)")
                    Dim iSC As Integer
                    Dim iFC As Integer
                    For iSC = 0 To 127
                        For iFC = 0 To 255
                            If FuncType = 0 Then
                                ret = Td._TDSCommSInfoGet(Fd, dirct, _
                                                          iSC * 256 + iFC, StInfo)
                            Else
                                ret = Td._TDSUDrvSInfoGet(Fd, dirct, _
                                                          iSC * 256 + iFC, StInfo)
                            End If
                            If ret = 0 Then
                                Dim tmpFC, tmpRCnt As Integer
                                Dim avg As Double
                                tmpFC = iFC
                                tmpRCnt = StInfo(1)
                                reqcnt = (reqcnt + 1)
                                If tmpFC <> 0 Then
                                    iFC = (iFC + 1)
                                End If
                                If tmpRCnt = 0 Then
                                    tmpRCnt = 1
                                End If
                                avg = tmpRCnt
                                Dim total As Double
                                total = StInfo(14)
                                Console.WriteLine("  {0,3} {1,3}:{2,8}:{3,8}:{4,5}{5,5}:{6,5}{7,5}{8,5}{9,5}{10,5}{11,5}{12,5}:{13,8}ms ({14,8:0.0}ms)", iSC, tmpFC, StInfo(0), StInfo(1), StInfo(2), StInfo(3), StInfo(4), _
                                                  StInfo(5), StInfo(6), StInfo(7), StInfo(8), StInfo(9), _
                                                  StInfo(10), StInfo(14), total / avg)

                            ElseIf iFC <> 0 Then
                                iFC = (iFC + 1)
                            End If
                        Next

                    Next

                Next

                If reqcnt = 0 Then
                    Console.WriteLine("")
                    Console.WriteLine("Set STATISINFO=1 in the .ini file when using this function.")
                End If

                Console.WriteLine("")
                ret = 0

            End If

            If (ret < -999) Or (-900 < ret And ret < 0) Then
                Console.WriteLine("(E) I/O Error ({0})", ret)
            End If
        End While

        ' The separate request is sent only while the status is 3, and a failure prints nothing.
        If FuncType = 0 Then
            status = Td._TDSCommStatus(Fd, 0)
        Else
            status = Td._TDSUDrvStatus(Fd, 0)
        End If
        If status = 3 Then
            If FuncType = 0 Then
                ret = Td._TDSCommSend(Fd, &H900, &H0, &H0, &H0, _
                                      msg, &H0, rrbuf)
            Else
                ret = Td._TDSUDrvSend(Fd, &H900, &H0, &H0, &H0, _
                                      msg, &H0, rrbuf)
            End If
            If ret >= 0 Then
                Console.WriteLine("(E) Separated")
            End If
        End If

' Reached both by GoTo on failures and by falling through after the menu ends.
Quit:
        Break = 1
        If Fd > 0 Then
            If FuncType = 0 Then
                Td._TDSCommClose(Fd, 0)
            Else
                Td._TDSUDrvClose(Fd, 0)
            End If
        Else
            Console.WriteLine("(E) Error ({0})", Fd)
        End If
        If Md > 0 Then
            Td._TDSMDMssgTerminate(Md, 0)
        End If

    End Sub

End Class
End Namespace
