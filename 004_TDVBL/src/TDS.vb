' Wraps the double-underscore routines of the TDS class in public underscore-prefixed functions,
' grouped under the TDSCOMM, TDSMSSG, TDSMDMSSG and TDSUDRV headings. Strings passed in are turned
' by GetBytes into zero-terminated Shift_JIS byte arrays. Text returned by a routine lands in a
' byte buffer that GetString decodes up to the first zero byte. Handles, numbers and array
' arguments are passed straight through. Every wrapper hands back the routine's integer result
' unchanged, except _TDSMDMssgTableDump, which always returns 0.
Imports System.Text

Partial Public Class TDS

  ' SET/GET STRING 
  ''' <summary>
  ''' Converts text to a zero-terminated Shift_JIS byte array for the native calls. A null string
  ''' throws ArgumentNullException. Characters that Shift_JIS cannot represent become '?' under the
  ''' encoding's default fallback.
  ''' </summary>
  Private Function GetBytes(ByVal str As String) As Byte()
    Dim bt() As Byte
    Dim bsz As Integer
    Dim ec As Encoding = Encoding.GetEncoding("Shift_JIS")
    bsz = ec.GetByteCount(str)
    ' ReDim takes an upper bound, so the array holds bsz + 1 bytes, and the last one is left at
    ' zero as the terminator. For example, "abc" counts 3 bytes, gets a 4-byte array, and bt(3)
    ' stays 0.
    ReDim bt(bsz)
    ec.GetBytes(str, 0, str.Length, bt, 0)
    Return bt
  End Function

  ''' <summary>
  ''' Decodes Shift_JIS bytes from the start of the buffer up to, but not including, the first zero
  ''' byte. A buffer whose first byte is zero gives an empty string. The buffer must contain a zero
  ''' byte; otherwise the scan in strlen runs past the end and throws IndexOutOfRangeException.
  ''' </summary>
  Private Function GetString(ByVal bt As Byte()) As String
    Dim bsz As Integer
    Dim str As String
    Dim ec As Encoding = Encoding.GetEncoding("Shift_JIS")
    bsz = strlen(bt)
    str = ec.GetString(bt, 0, bsz)
    Return str
  End Function

  ''' <summary>
  ''' Counts bytes before the first zero, like the C function of the same name. For the bytes 65,
  ''' 66, 0, 67 it returns 2. It never checks the array's length, so it relies on a terminator being
  ''' present.
  ''' </summary>
  Private Function strlen(ByVal str As Byte()) As Integer
    Dim i As Integer
    i = 0
    Do
      If str(i) = 0 Then
        Exit Do
      End If
      i += 1
    Loop
    Return i
  End Function

  ''' <summary>
  ''' Copies s into d up to and including the first zero byte, then stops. d must be long enough to
  ''' hold all of that, and s must contain a zero. Otherwise an index beyond either array throws.
  ''' </summary>
  Private Sub strcpy(ByRef d As Byte(), ByVal s As Byte())
    Dim i As Integer

    i = 0
    Do
      d(i) = s(i)
      If d(i) = 0 Then Exit Do
      i += 1
    Loop
  End Sub

  ' TDSCOMM.C
  Public Function _TDSCommOpen(ByVal mode As Integer, ByVal ini As String, ByVal sect As String) As Integer
    Dim ini_ As Byte()
    Dim sect_ As Byte()
    Dim ret As Integer
    ' Both strings are encoded with their terminators before the call, so the routine receives
    ' C-style strings.
    ini_ = GetBytes(ini)
    sect_ = GetBytes(sect)
    ret = __TDSCommOpen0(mode, ini_, sect_)
    Return ret
  End Function

  Public Function _TDSCommClose(ByVal fd As Integer, ByVal mode As Integer) As Integer
    Dim ret As Integer
    ret = __TDSCommClose(fd, mode)
    Return ret
  End Function

  Public Function _TDSCommRecv(ByVal fd As Integer, ByVal mode As Integer, ByRef devid As Integer, ByRef sf As Integer, ByRef xid As Integer, ByRef msg As Byte(), ByVal len As Integer, ByRef hd As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSCommRecv(fd, mode, devid, sf, xid, msg, len, hd)
    Return ret
  End Function

  Public Function _TDSCommSend(ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal hd As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSCommSend(fd, mode, devid, sf, xid, msg, len, hd)
    Return ret
  End Function

  Public Function _TDSCommSendError(ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal rhd As Byte()) As Integer
    Dim ret As Integer
    ' Only the received header is forwarded; the last two arguments are always passed as zero.
    ret = __TDSCommSendError(fd, mode, devid, sf, rhd, 0, 0)
    Return ret
  End Function

  Public Function _TDSCommUserComment(ByVal fd As Integer, ByVal mode As Integer, ByVal comm As String) As Integer
    Dim ret As Integer
    ' dmy has upper bound 1, so it holds two bytes, both zero. It goes to the routine together
    ' with a length of 0, so only the encoded comment carries content.
    Dim dmy(1) As Byte
    dmy(0) = 0

    ret = __TDSCommSendComment(fd, mode, GetBytes(comm), dmy, 0)
    Return ret
  End Function

  Public Function _TDSCommStatus(ByVal fd As Integer, ByVal mode As Integer) As Integer
    Dim ret As Integer
    ret = __TDSCommStatus(fd, mode)
    Return ret
  End Function

  'TDSMSSG.C
  Public Function _TDSMssgInit(ByVal mode As Integer, ByVal msg As Byte(), ByVal xlen As Integer, ByVal fds As Integer) As Integer
    Dim ret As Integer
    ret = __TDSMssgInit(mode, msg, xlen, fds)
    Return ret
  End Function

  Public Function _TDSMssgEnd(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSMssgEnd(md, mode, msg)
    Return ret
  End Function

  ''' <summary>
  ''' The _TDSMssgBuild overloads differ only in the type of item, and each type goes to its own
  ''' routine. A String is first encoded to zero-terminated Shift_JIS; byte and numeric arrays are
  ''' passed as they are. The form and nop values are forwarded without any check.
  ''' </summary>
  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As String) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildStr(md, mode, smsg, form, nop, GetBytes(item))
    Return ret
  End Function

  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildByte(md, mode, smsg, form, nop, item)
    Return ret
  End Function

  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Short()) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildShort(md, mode, smsg, form, nop, item)
    Return ret
  End Function

  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Integer()) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildInt(md, mode, smsg, form, nop, item)
    Return ret
  End Function

  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Long()) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildLong(md, mode, smsg, form, nop, item)
    Return ret
  End Function

  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Single()) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildFloat(md, mode, smsg, form, nop, item)
    Return ret
  End Function

  Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Double()) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildDouble(md, mode, smsg, form, nop, item)
    Return ret
  End Function

  ''' <summary>
  ''' str is encoded to zero-terminated Shift_JIS and passed without form or nop values.
  ''' </summary>
  Public Function _TDSMssgBuildL(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal str As String) As Integer
    Dim ret As Integer
    ret = __TDSMssgBuildL(md, mode, smsg, GetBytes(str))
    Return ret
  End Function


  Public Function _TDSMssgExit(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSMssgExit(md, mode, msg)
    Return ret
  End Function


  Public Function _TDSMssgNextL(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByRef sform As Integer, ByRef snop As Integer, ByRef str As String) As Integer
    Dim ret As Integer

    ' The upper bound 1024 gives a 1025-byte buffer, and str_.Length, which is 1025, is passed as
    ' its capacity.
    Dim str_(1024) As Byte

    ret = __TDSMssgNextL(md, mode, smsg, sform, snop, str_, str_.Length)

    ' A return of zero still counts as success here, so the buffer is decoded. Any negative return
    ' gives an empty string instead.
    If ret >= 0 Then
      str = GetString(str_)
    Else
      str = ""
    End If

    Return ret
  End Function

  ' TDSMDMSSG.C
  Public Function _TDSMDMssgInitialize(ByVal mode As Integer, ByVal fds As Integer, ByVal path As String) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgInitialize(mode, fds, GetBytes(path))
    Return ret
  End Function

  Public Function _TDSMDMssgTerminate(ByVal md As Integer, ByVal mode As Integer) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgTerminate(md, mode)
    Return ret
  End Function

  Public Function _TDSMDMssgTableDump(ByVal md As Integer, ByVal mode As Integer) As Integer
    Dim ret As Integer
    ' The routine's result is discarded. Callers always get 0, whatever the dump reported.
    ret = __TDSMDMssgTableDump(md, mode, 0)
    ret = 0
    Return ret
  End Function

  ''' <summary>
  ''' msg is passed ByRef, and so is every msg in the MD message wrappers that follow, while mname
  ''' is encoded to zero-terminated Shift_JIS.
  ''' </summary>
  Public Function _TDSMDMssgInit(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal xlen As Integer, ByVal mname As String) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgInit(md, mode, msg, xlen, GetBytes(mname))
    Return ret
  End Function

  Public Function _TDSMDMssgEnd(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgEnd(md, mode, msg)
    Return ret
  End Function


  ''' <summary>
  ''' The MD build overloads name the item with an encoded string, iname, instead of the form code
  ''' used by _TDSMssgBuild. Each element type of item goes to its own routine.
  ''' </summary>
  Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgBuildByte(md, mode, msg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Short()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgBuildShort(md, mode, msg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Integer()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgBuildInt(md, mode, msg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Long()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgBuildLong(md, mode, msg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Single()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgBuildFloat(md, mode, msg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByRef msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Double()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgBuildDouble(md, mode, msg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgFind(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal len As Integer, _
        ByVal sf As Integer, ByRef mname As String) As Integer
    Dim ret As Integer
    ' The upper bound 64 gives a 65-byte name buffer, and no size is passed with it.
    Dim mname_(64) As Byte

    ret = __TDSMDMssgFind(md, mode, msg, len, sf, mname_)
    ' Only a positive return decodes the name. Zero or a negative value leaves mname as an empty
    ' string.
    If ret > 0 Then
      mname = GetString(mname_)
    Else
      mname = ""
    End If

    Return ret
  End Function

  Public Function _TDSMDMssgExit(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSMDMssgExit(md, mode, msg)
    Return ret
  End Function

  Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByRef item As String) As Integer
    Dim ret As Integer
    Dim item_ As Byte()

    ' ReDim takes an upper bound: at least 1025 bytes, and room for an item as long as the whole
    ' message. The value is decoded only when ret is positive; zero or negative gives an empty
    ' item. NextL, by contrast, also decodes on zero.
    ReDim item_(Math.Max(1024, smsg.Length))

    ' Unlike the NextL wrappers, no buffer length is passed to this routine.
    ret = __TDSMDMssgNextStr(md, mode, smsg, GetBytes(iname), nop, item_)
    If ret > 0 Then
      item = GetString(item_)
    Else
      item = ""
    End If

    Return ret
  End Function


  ''' <summary>
  ''' The numeric _TDSMDMssgNext overloads pass the caller's array ByRef straight to the typed
  ''' routine. No buffer is allocated here, so the array must be prepared by the caller.
  ''' </summary>
  Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByRef item As Short()) As Integer
    Dim ret As Integer

    ret = __TDSMDMssgNextShort(md, mode, smsg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByRef item As Integer()) As Integer
    Dim ret As Integer

    ret = __TDSMDMssgNextInt(md, mode, smsg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByRef item As Long()) As Integer
    Dim ret As Integer

    ret = __TDSMDMssgNextLong(md, mode, smsg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByRef item As Single()) As Integer
    Dim ret As Integer

    ret = __TDSMDMssgNextFloat(md, mode, smsg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByRef item As Double()) As Integer
    Dim ret As Integer

    ret = __TDSMDMssgNextDouble(md, mode, smsg, GetBytes(iname), nop, item)
    Return ret
  End Function

  Public Function _TDSMDMssgNextL(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByRef sform As Integer, ByRef snop As Integer, ByRef str As String) As Integer
    Dim ret As Integer

    ' As in _TDSMssgNextL, this is a 1025-byte buffer, and its full length goes to the routine as
    ' the limit.
    Dim str_(1024) As Byte

    ret = __TDSMDMssgNextL(md, mode, smsg, sform, snop, str_, str_.Length)

    ' Zero or more decodes the buffer, so a zero return gives whatever text the routine left in
    ' it, which is an empty string if nothing was written.
    If ret >= 0 Then
      str = GetString(str_)
    Else
      str = ""
    End If

    Return ret
  End Function

  Public Function _TDSMDMssgAutoRes(ByVal md As Integer, ByVal mode As Integer, ByVal rhd As Byte(), ByRef msg As Byte(), ByVal rlen As Integer, ByVal xlen As Integer, _
                             ByRef rname As String, ByRef sname As String, ByRef sf As Integer) As Integer
    Dim ret As Integer
    ' Each name buffer has upper bound 64, so each holds 65 bytes. Both start zeroed, so a name
    ' the routine leaves untouched decodes as empty.
    Dim rname_(64) As Byte, sname_(64) As Byte

    ret = __TDSMDMssgAutoRes(md, mode, rhd, msg, rlen, xlen, rname_, sname_, sf)

    ' Unlike _TDSMDMssgFind, a zero return also decodes both names. sf is returned through ByRef
    ' whatever the result.
    If ret >= 0 Then
      rname = GetString(rname_)
      sname = GetString(sname_)
    Else
      rname = ""
      sname = ""
    End If

    Return ret
  End Function

  ' TDSUDRV.C
  Public Function _TDSUDrvOpen(ByVal mode As Integer, ByVal ini As String, ByVal sect As String, ByVal mask As Integer) As Integer
    ' ini and sect are encoded the same way as in _TDSCommOpen. The mask is forwarded unchanged.
    Dim ret As Integer
    ret = __TDSUDrvOpen(mode, GetBytes(ini), GetBytes(sect), mask)
    Return ret
  End Function

  Public Function _TDSUDrvClose(ByVal fd As Integer, ByVal mode As Integer) As Integer
    Dim ret As Integer
    ret = __TDSUDrvClose(fd, mode)
    Return ret
  End Function

  ''' <summary>
  ''' The UDrv receive and send wrappers pass every argument straight through, just like the TDSCOMM
  ''' ones. msg and hd are the caller's buffers, and len is forwarded without being checked against
  ''' msg.
  ''' </summary>
  Public Function _TDSUDrvRecv(ByVal fd As Integer, ByVal mode As Integer, ByRef devid As Integer, ByRef sf As Integer, ByRef xid As Integer, ByRef msg As Byte(), ByVal len As Integer, ByRef hd As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSUDrvRecv(fd, mode, devid, sf, xid, msg, len, hd)
    Return ret
  End Function

  Public Function _TDSUDrvSend(ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal hd As Byte()) As Integer
    Dim ret As Integer
    ret = __TDSUDrvSend(fd, mode, devid, sf, xid, msg, len, hd)
    Return ret
  End Function

  Public Function _TDSUDrvSendError(ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal rhd As Byte()) As Integer
    Dim ret As Integer
    ' Only the received header is forwarded, as in _TDSCommSendError, with the last two arguments
    ' fixed at zero.
    ret = __TDSUDrvSendError(fd, mode, devid, sf, rhd, 0, 0)
    Return ret
  End Function

  Public Function _TDSUDrvUserComment(ByVal fd As Integer, ByVal mode As Integer, ByVal comm As String) As Integer
    Dim ret As Integer
    ' This is the same two-byte zero array with zero length that _TDSCommUserComment uses, paired
    ' with the encoded comment.
    Dim dmy(1) As Byte
    dmy(0) = 0

    ret = __TDSUDrvSendComment(fd, mode, GetBytes(comm), dmy, 0)
    Return ret
  End Function

  Public Function _TDSUDrvStatus(ByVal fd As Integer, ByVal mode As Integer) As Integer
    Dim ret As Integer
    ret = __TDSUDrvStatus(fd, mode)
    Return ret
  End Function
End Class
