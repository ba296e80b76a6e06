''' <summary>
''' Instance wrapper over TDS.dll with no fields. Each public _TDS member forwards to its __TDS
''' declaration, adding only Shift_JIS conversion, fixed-size result buffers and return-code
''' handling.
''' </summary>
Partial Public Class TDS

    ''' <summary>
    ''' Registers the code-page encodings once, before the class is first used, so that each
    ''' GetEncoding("Shift_JIS") call in SetBytes, GetString and the text wrappers can find
    ''' Shift_JIS.
    ''' </summary>
    Shared Sub New()
        ' On .NET Core and later only a few encodings are built in, and GetEncoding("Shift_JIS")
        ' throws until this provider is registered.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
    End Sub

    ''' <summary>
    ''' Text parameters are declared Byte() rather than String, so the runtime does no string
    ''' conversion. Every string is encoded here as Shift_JIS with a trailing zero by GetBytes.
    ''' </summary>
    Declare Function __TDSGetVersion Lib "TDS.dll" Alias "_TDSGetVersionC" (ByVal inf As Byte()) As Integer
    ''' <summary>
    ''' The six trailing Integers reach the driver as plain 32-bit values, passed exactly as the
    ''' caller gives them.
    ''' </summary>
    Declare Function __TDSCommOpen Lib "TDS.dll" Alias "_TDSCommOpenC" (ByVal mode As Integer, ByVal ini As Byte(), ByVal sect As Byte(), ByVal cbrecv As Integer, ByVal parrecv As Integer, ByVal cbsend As Integer, ByVal parsend As Integer, ByVal fnctrc As Integer, ByVal partrc As Integer) As Integer
    Declare Function __TDSCommOpen0 Lib "TDS.dll" Alias "_TDSCommOpen0C" (ByVal mode As Integer, ByVal ini As Byte(), ByVal sect As Byte()) As Integer
    Declare Function __TDSCommClose Lib "TDS.dll" Alias "_TDSCommCloseC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    ''' <summary>
    ''' devid, sf and xid are ByRef so the driver can return them. msg and hd are arrays the driver
    ''' reads from or writes into in place.
    ''' </summary>
    Declare Function __TDSCommRecv Lib "TDS.dll" Alias "_TDSCommRecvC" (ByVal fd As Integer, ByVal mode As Integer, ByRef devid As Integer, ByRef sf As Integer, ByRef xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal hd As Byte()) As Integer
    ''' <summary>
    ''' Send has the same parameters as Recv, but devid, sf and xid are ByVal here, so nothing comes
    ''' back through them; len is passed on unchecked.
    ''' </summary>
    Declare Function __TDSCommSend Lib "TDS.dll" Alias "_TDSCommSendC" (ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal hd As Byte()) As Integer
    Declare Function __TDSCommSendError Lib "TDS.dll" Alias "_TDSCommSendErrorC" (ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal rhd As Byte(), ByVal shd As Integer, ByVal sdt As Integer) As Integer
    ''' <summary>
    ''' comm and file are two separate zero-terminated byte buffers, while line goes as a number.
    ''' </summary>
    Declare Function __TDSCommSendComment Lib "TDS.dll" Alias "_TDSCommSendCommentC" (ByVal fd As Integer, ByVal mode As Integer, ByVal comm As Byte(), ByVal file As Byte(), ByVal line As Integer) As Integer
    Declare Function __TDSCommStatus Lib "TDS.dll" Alias "_TDSCommStatusC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    Declare Function __TDSCommSelectStatus Lib "TDS.dll" Alias "_TDSCommSelectStatusC" (ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer) As Integer
    Declare Function __TDSCommHeaderBO Lib "TDS.dll" Alias "_TDSCommHeaderBOC" (ByVal fd As Integer, ByVal mode As Integer, ByVal rhd As Byte()) As Integer
    Declare Function __TDSCommSInfoClear Lib "TDS.dll" Alias "_TDSCommSInfoClearC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    ''' <summary>
    ''' stinf is an Integer array the driver fills; its needed length is not checked here.
    ''' </summary>
    Declare Function __TDSCommSInfoGet Lib "TDS.dll" Alias "_TDSCommSInfoGetC" (ByVal fd As Integer, ByVal mode As Integer, ByVal sf As Integer, ByVal stinf As Integer()) As Integer
    Declare Function __TDSCommSInfoOut Lib "TDS.dll" Alias "_TDSCommSInfoOutC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    Declare Function __TDSCommTrcComment Lib "TDS.dll" Alias "_TDSCommTrcCommentC" (ByVal fd As Integer, ByVal mode As Integer, ByVal comm As Byte()) As Integer
    Declare Function __TDSCommTrcAcb Lib "TDS.dll" Alias "_TDSCommTrcAcbC" (ByVal fd As Integer, ByVal mode As Integer, ByVal comm As Byte()) As Integer
    ''' <summary>
    ''' As the tests use it, the result of this call is the md passed to later Build, BuildL and End
    ''' calls, and xlen caps what may be written to smsg. With xlen 10, a build that would pass it
    ''' returns -7 and leaves byte 10 untouched.
    ''' </summary>
    Declare Function __TDSMssgInit Lib "TDS.dll" Alias "_TDSMssgInitC" (ByVal mode As Integer, ByVal smsg As Byte(), ByVal xlen As Integer, ByVal fds As Integer) As Integer
    Declare Function __TDSMssgEnd Lib "TDS.dll" Alias "_TDSMssgEndC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte()) As Integer
    ''' <summary>
    ''' This Byte() declaration has the same signature and entry as BuildStr and BuildByte below, so
    ''' the three are interchangeable; their names only record what the bytes hold.
    ''' </summary>
    Declare Function __TDSMssgBuild Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Byte()) As Integer
    ''' <summary>
    ''' The Build declarations from here on bind to the one native entry _TDSMssgBuildC. They differ
    ''' only in the element type of item, and each _TDSMssgBuild overload picks one by the array
    ''' type the caller holds. Nothing here checks that this element type agrees with form; both
    ''' pass through as given.
    ''' </summary>
    Declare Function __TDSMssgBuildStr Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Byte()) As Integer
    Declare Function __TDSMssgBuildSByte Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As SByte()) As Integer
    Declare Function __TDSMssgBuildByte Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Byte()) As Integer
    Declare Function __TDSMssgBuildShort Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Short()) As Integer
    Declare Function __TDSMssgBuildUShort Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As UShort()) As Integer
    Declare Function __TDSMssgBuildInt Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Integer()) As Integer
    Declare Function __TDSMssgBuildUInt Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As UInteger()) As Integer
    Declare Function __TDSMssgBuildLong Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Long()) As Integer
    Declare Function __TDSMssgBuildULong Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As ULong()) As Integer
    Declare Function __TDSMssgBuildFloat Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Single()) As Integer
    Declare Function __TDSMssgBuildDouble Lib "TDS.dll" Alias "_TDSMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As Double()) As Integer
    ''' <summary>
    ''' BuildL takes one line of text in str, in the form NextL writes it. The tests rebuild a whole
    ''' message byte for byte by feeding each NextL line back through it.
    ''' </summary>
    Declare Function __TDSMssgBuildL Lib "TDS.dll" Alias "_TDSMssgBuildLC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal str As Byte()) As Integer
    ''' <summary>
    ''' In the tests a positive result is the handle later passed as md to Next, NextL and Exit;
    ''' mname is a caller buffer the driver writes a name into.
    ''' </summary>
    Declare Function __TDSMssgFind Lib "TDS.dll" Alias "_TDSMssgFindC" (ByVal mode As Integer, ByVal smsg As Byte(), ByVal xlen As Integer, ByVal fds As Integer, ByVal hd As Byte(), ByVal mname As Byte()) As Integer
    Declare Function __TDSMssgExit Lib "TDS.dll" Alias "_TDSMssgExitC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte()) As Integer
    ''' <summary>
    ''' Called again and again with the same md, this steps through a message one item at a time. In
    ''' the tests it returns 0 for each item and stops returning 0 once the items run out.
    ''' </summary>
    Declare Function __TDSMssgNext Lib "TDS.dll" Alias "_TDSMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByRef sform As Integer, ByRef sz As Integer, ByRef snop As Integer, ByVal item As Byte(), ByVal xlen As Integer) As Integer
    ''' <summary>
    ''' Unlike Next, there is no sz here; each call writes one text line into str. The tests treat a
    ''' non-negative result as the item's nesting depth and a negative one as the end.
    ''' </summary>
    Declare Function __TDSMssgNextL Lib "TDS.dll" Alias "_TDSMssgNextLC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByRef sform As Integer, ByRef snop As Integer, ByVal str As Byte(), ByVal xlen As Integer) As Integer
    Declare Function __TDSMDMssgInitialize Lib "TDS.dll" Alias "_TDSMDMssgInitializeC" (ByVal mode As Integer, ByVal fds As Integer, ByVal path As Byte()) As Integer
    Declare Function __TDSMDMssgTerminate Lib "TDS.dll" Alias "_TDSMDMssgTerminateC" (ByVal md As Integer, ByVal mode As Integer) As Integer
    Declare Function __TDSMDMssgTableDump Lib "TDS.dll" Alias "_TDSMDMssgTableDumpC" (ByVal md As Integer, ByVal mode As Integer, ByVal fp As Integer) As Integer
    ''' <summary>
    ''' MssgInit returns the md in the tests, but this call receives md as an argument along with a
    ''' message name in mname.
    ''' </summary>
    Declare Function __TDSMDMssgInit Lib "TDS.dll" Alias "_TDSMDMssgInitC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal xlen As Integer, ByVal mname As Byte()) As Integer
    Declare Function __TDSMDMssgEnd Lib "TDS.dll" Alias "_TDSMDMssgEndC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte()) As Integer
    ''' <summary>
    ''' Where MssgBuild takes a numeric form, this takes an item name in iname, passed as encoded
    ''' bytes.
    ''' </summary>
    Declare Function __TDSMDMssgBuild Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Byte()) As Integer
    ''' <summary>
    ''' As with _TDSMssgBuildC above, these declarations share _TDSMDMssgBuildC and differ only in
    ''' the element type of item.
    ''' </summary>
    Declare Function __TDSMDMssgBuildStr Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Byte()) As Integer
    Declare Function __TDSMDMssgBuildSByte Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As SByte()) As Integer
    Declare Function __TDSMDMssgBuildByte Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Byte()) As Integer
    Declare Function __TDSMDMssgBuildShort Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Short()) As Integer
    Declare Function __TDSMDMssgBuildUShort Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As UShort()) As Integer
    Declare Function __TDSMDMssgBuildInt Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Integer()) As Integer
    Declare Function __TDSMDMssgBuildUInt Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As UInteger()) As Integer
    Declare Function __TDSMDMssgBuildLong Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Long()) As Integer
    Declare Function __TDSMDMssgBuildULong Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As ULong()) As Integer
    Declare Function __TDSMDMssgBuildFloat Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Single()) As Integer
    Declare Function __TDSMDMssgBuildDouble Lib "TDS.dll" Alias "_TDSMDMssgBuildC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Double()) As Integer
    ''' <summary>
    ''' len and sf are passed by value here, unlike CommRecv, where sf comes back by reference.
    ''' </summary>
    Declare Function __TDSMDMssgFind Lib "TDS.dll" Alias "_TDSMDMssgFindC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal sf As Integer, ByVal mname As Byte()) As Integer
    Declare Function __TDSMDMssgExit Lib "TDS.dll" Alias "_TDSMDMssgExitC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte()) As Integer
    Declare Function __TDSMDMssgNext Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Byte()) As Integer
    ''' <summary>
    ''' These share _TDSMDMssgNextC and differ only in the element type of the item array the driver
    ''' writes into.
    ''' </summary>
    Declare Function __TDSMDMssgNextStr Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Byte()) As Integer
    ''' <summary>
    ''' The naming differs from the Build set here: NextByte takes SByte() and NextUByte takes
    ''' Byte(), whereas Build uses BuildSByte and BuildByte for those same two types.
    ''' </summary>
    Declare Function __TDSMDMssgNextByte Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As SByte()) As Integer
    Declare Function __TDSMDMssgNextUByte Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Byte()) As Integer
    Declare Function __TDSMDMssgNextShort Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Short()) As Integer
    Declare Function __TDSMDMssgNextUShort Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As UShort()) As Integer
    Declare Function __TDSMDMssgNextInt Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Integer()) As Integer
    Declare Function __TDSMDMssgNextUInt Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As UInteger()) As Integer
    Declare Function __TDSMDMssgNextLong Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Long()) As Integer
    Declare Function __TDSMDMssgNextULong Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As ULong()) As Integer
    Declare Function __TDSMDMssgNextFloat Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Single()) As Integer
    Declare Function __TDSMDMssgNextDouble Lib "TDS.dll" Alias "_TDSMDMssgNextC" (ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As Byte(), ByVal nop As Integer, ByVal item As Double()) As Integer
    ''' <summary>
    ''' Same parameters as __TDSMssgNextL with md first, and sform and snop again come back by
    ''' reference.
    ''' </summary>
    Declare Function __TDSMDMssgNextL Lib "TDS.dll" Alias "_TDSMDMssgNextLC" (ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByRef sform As Integer, ByRef snop As Integer, ByVal str As Byte(), ByVal xlen As Integer) As Integer
    ''' <summary>
    ''' sfcd is the only value returned by reference. rlen and xlen pass through unchecked against
    ''' the lengths of rhd and msg.
    ''' </summary>
    Declare Function __TDSMDMssgAutoRes Lib "TDS.dll" Alias "_TDSMDMssgAutoResC" (ByVal md As Integer, ByVal mode As Integer, ByVal rhd As Byte(), ByVal msg As Byte(), ByVal rlen As Integer, ByVal xlen As Integer, ByVal rname As Byte(), ByVal sname As Byte(), ByRef sfcd As Integer) As Integer
    ''' <summary>
    ''' This takes the same mode, ini and sect as __TDSCommOpen0 plus a mask. Each UDrv declaration
    ''' after it matches a Comm declaration in name and parameters but binds its own native entry.
    ''' </summary>
    Declare Function __TDSUDrvOpen Lib "TDS.dll" Alias "_TDSUDrvOpenC" (ByVal mode As Integer, ByVal ini As Byte(), ByVal sect As Byte(), ByVal mask As Integer) As Integer
    Declare Function __TDSUDrvClose Lib "TDS.dll" Alias "_TDSUDrvCloseC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    Declare Function __TDSUDrvRecv Lib "TDS.dll" Alias "_TDSUDrvRecvC" (ByVal fd As Integer, ByVal mode As Integer, ByRef devid As Integer, ByRef sf As Integer, ByRef xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal hd As Byte()) As Integer
    Declare Function __TDSUDrvSend Lib "TDS.dll" Alias "_TDSUDrvSendC" (ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal xid As Integer, ByVal msg As Byte(), ByVal len As Integer, ByVal hd As Byte()) As Integer
    Declare Function __TDSUDrvSendError Lib "TDS.dll" Alias "_TDSUDrvSendErrorC" (ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer, ByVal sf As Integer, ByVal rhd As Byte(), ByVal shd As Integer, ByVal sdt As Integer) As Integer
    Declare Function __TDSUDrvSendComment Lib "TDS.dll" Alias "_TDSUDrvSendCommentC" (ByVal fd As Integer, ByVal mode As Integer, ByVal comm As Byte(), ByVal file As Byte(), ByVal line As Integer) As Integer
    Declare Function __TDSUDrvStatus Lib "TDS.dll" Alias "_TDSUDrvStatusC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    Declare Function __TDSUDrvSelectStatus Lib "TDS.dll" Alias "_TDSUDrvSelectStatusC" (ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer) As Integer
    Declare Function __TDSUDrvHeaderBO Lib "TDS.dll" Alias "_TDSUDrvHeaderBOC" (ByVal fd As Integer, ByVal mode As Integer, ByVal rhd As Byte()) As Integer
    Declare Function __TDSUDrvSInfoClear Lib "TDS.dll" Alias "_TDSUDrvSInfoClearC" (ByVal fd As Integer, ByVal mode As Integer) As Integer
    Declare Function __TDSUDrvSInfoGet Lib "TDS.dll" Alias "_TDSUDrvSInfoGetC" (ByVal fd As Integer, ByVal mode As Integer, ByVal sf As Integer, ByVal stinf As Integer()) As Integer
    Declare Function __TDSUDrvSInfoOut Lib "TDS.dll" Alias "_TDSUDrvSInfoOutC" (ByVal fd As Integer, ByVal mode As Integer) As Integer

    ''' <summary>
    ''' If str needs more bytes than bt holds from index 0, Encoding.GetBytes throws
    ''' ArgumentException, and a null str fails at str.Length.
    ''' </summary>
    Private Sub SetBytes(ByVal bt As Byte(), ByVal str As String)
        ' Writes the raw encoded bytes into the caller's buffer and adds no terminator. bt must
        ' have room for GetByteCount(str) bytes from index 0, and bytes after them keep their
        ' previous values.
        System.Text.Encoding.GetEncoding("Shift_JIS").GetBytes(str, 0, str.Length, bt, 0)
    End Sub


    ''' <summary>
    ''' Returns the text of the zero-terminated field that starts at off. For example, bytes 41 42
    ''' 00 at off give sz 2 and the string "AB".
    ''' </summary>
    Private Function GetString(ByVal bt As Byte(), ByVal off As Integer) As String
        Dim sz As Integer, str As String
        ' strlen counts bytes, not characters, so a double-byte Shift_JIS character adds 2.
        ' Shift_JIS trail bytes are never zero, so the first zero cannot fall inside a character.
        sz = strlen(bt, off)
        ' Decodes from off up to, but not including, the first zero byte.
        str = System.Text.Encoding.GetEncoding("Shift_JIS").GetString(bt, off, sz)
        GetString = str
    End Function


    Private Function strlen(ByVal str As Byte(), ByVal off As Integer) As Integer
        Dim i As Integer
        ' The scan starts at off, so bytes before the field, such as an earlier version field, are
        ' never looked at.
        i = off
        ' No bound is checked. The buffer must contain a zero byte at or after off, otherwise
        ' indexing past the end throws IndexOutOfRangeException. A zero at off gives length 0.
        While (str(i) <> 0)
            ' Each step counts one byte. For example, with off 32 and the first zero at index 37,
            ' i stops at 37.
            i = i + 1
        End While
        ' In that example the result is 37 - 32 = 5, the byte count GetString then decodes.
        Return i - off
    End Function



    '
    ' COMMON DRIVER
    '-------------------------------------------------------------------------------
    Public Function _TDSGetVersion(ByRef tvers As String, ByRef svers As String, ByRef tdate As String, ByRef sdate As String, ByRef tcomp As String, ByRef scomp As String) As Integer
        ' inf holds 257 bytes and starts all zero. Six zero-terminated fields are read from it at
        ' 32-byte steps: offsets 0, 32, 64, 96, 128 and 160.
        Dim inf(256) As Byte, rtn As Integer
        ' The driver receives only the array, with no length, so it must write within these 257
        ' bytes.
        rtn = __TDSGetVersion(inf)
        ' The fields are decoded whatever rtn is. Since the array starts zeroed, a field the
        ' driver leaves unwritten reads back as an empty string.
        tvers = GetString(inf, 0)
        ' Each field decodes up to its first zero, so it stays separate from the next field only
        ' if the driver ends it within its 32 bytes.
        svers = GetString(inf, 32)
        tdate = GetString(inf, 64)
        sdate = GetString(inf, 96)
        tcomp = GetString(inf, 128)
        scomp = GetString(inf, 160)
        ' The native result goes back unchanged; the tests expect 64 here.
        Return rtn
    End Function
    ''' <summary>
    ''' Passes the native result straight back, unlike the SInfoClear and SInfoOut wrappers, which
    ''' replace it with 0.
    ''' </summary>
    Public Function _TDSCommSelectStatus(ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer) As Integer
        Return __TDSCommSelectStatus(fd, mode, devid)
    End Function

    ''' <summary>
    ''' hd is the caller's own byte array, pinned for the call, so anything the driver writes into
    ''' it is what the caller sees afterward.
    ''' </summary>
    Public Function _TDSCommHeaderBO(ByVal fd As Integer, ByVal mode As Integer, ByVal hd As Byte()) As Integer
        Return __TDSCommHeaderBO(fd, mode, hd)
    End Function
    Public Function _TDSCommSInfoClear(ByVal fd As Integer, ByVal mode As Integer) As Integer
        ' The native result is discarded and 0 is always returned, so a failure here never reaches
        ' the caller.
        __TDSCommSInfoClear(fd, mode)
        Return 0
    End Function
    ''' <summary>
    ''' The native result is returned unchanged, so unlike _TDSCommSInfoClear and _TDSCommSInfoOut,
    ''' a failure here does reach the caller.
    ''' </summary>
    Public Function _TDSCommSInfoGet(ByVal fd As Integer, ByVal mode As Integer, ByVal sf As Integer, ByVal stinf As Integer()) As Integer
        Return __TDSCommSInfoGet(fd, mode, sf, stinf)
    End Function
    Public Function _TDSCommSInfoOut(ByVal fd As Integer, ByVal mode As Integer) As Integer
        ' The native result is discarded; this always returns 0.
        __TDSCommSInfoOut(fd, mode)
        Return 0
    End Function
    Public Function _TDSCommTrcComment(ByVal fd As Integer, ByVal mode As Integer, ByVal comm As String) As Integer
        ' The native result is discarded; this always returns 0.
        __TDSCommTrcComment(fd, mode, GetBytes(comm))
        Return 0
    End Function
    Public Function _TDSCommTrcAcb(ByVal fd As Integer, ByVal mode As Integer, ByVal comm As String) As Integer
        ' The native result is discarded; this always returns 0.
        __TDSCommTrcAcb(fd, mode, GetBytes(comm))
        Return 0
    End Function

    '
    ' FUNCTION MESSAGE
    '-------------------------------------------------------------------------------
    Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As SByte()) As Integer
        Return __TDSMssgBuildSByte(md, mode, smsg, form, nop, item)
    End Function
    ''' <summary>
    ''' UShort() goes to __TDSMssgBuildUShort. In the tests, a two-value UShort build into a 10-byte
    ''' limit returns -7.
    ''' </summary>
    Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As UShort()) As Integer
        Return __TDSMssgBuildUShort(md, mode, smsg, form, nop, item)
    End Function
    ''' <summary>
    ''' UInteger() goes to __TDSMssgBuildUInt; form and nop pass as given.
    ''' </summary>
    Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As UInteger()) As Integer
        Return __TDSMssgBuildUInt(md, mode, smsg, form, nop, item)
    End Function
    ''' <summary>
    ''' ULong() keeps values above Long.MaxValue intact: the tests build 9223512776490647563 with
    ''' form 40 and read it back unchanged, listed as U8.
    ''' </summary>
    Public Function _TDSMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal form As Integer, ByVal nop As Integer, ByVal item As ULong()) As Integer
        Return __TDSMssgBuildULong(md, mode, smsg, form, nop, item)
    End Function
    ''' <summary>
    ''' The driver's result goes back as is; in the tests, a positive result is the handle later
    ''' passed to _TDSMssgNext, _TDSMssgNextL and _TDSMssgExit.
    ''' </summary>
    Public Function _TDSMssgFind(ByVal mode As Integer, ByVal msg As Byte(), ByVal xlen As Integer, ByVal fds As Integer, ByVal hd As Byte(), ByRef mname As String) As Integer
        ' name has 65 bytes and starts zeroed, so a name the driver does not write decodes as
        ' empty.
        Dim name(64) As Byte, rtn As Integer
        ' name goes to the driver with no length, so a name must fit in 64 bytes plus its zero for
        ' the decode to stay inside the array.
        rtn = __TDSMssgFind(mode, msg, xlen, fds, hd, name)
        ' Only a positive result counts as found here, so 0 also yields an empty name. The other
        ' wrappers test differently: _TDSMssgNext tests = 0, and the L variants and
        ' _TDSMDMssgAutoRes test >= 0. Check each return convention before making these tests
        ' alike.
        If (rtn > 0) Then
            mname = GetString(name)
        Else
            mname = ""
        End If
        Return rtn
    End Function
    ''' <summary>
    ''' Meant for a loop on one md: each call reports the next item's form, size and count and fills
    ''' item. The tests stop looping when the result is no longer 0.
    ''' </summary>
    Public Function _TDSMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByRef sform As Integer, ByRef sz As Integer, ByRef snop As Integer, ByVal item As Byte(), ByVal xlen As Integer, ByRef sitem As String) As Integer
        Dim rtn As Integer

        ' Cleared first, so a failed call or a non-text item never leaves the caller's earlier
        ' text in sitem.
        sitem = ""
        ' sform, sz and snop come back by reference, and item is filled in place. xlen is passed
        ' as given, so it must not exceed item.Length.
        rtn = __TDSMssgNext(md, mode, smsg, sform, sz, snop, item, xlen)
        ' Text is decoded only when the call returns exactly 0 and sform is 16, 17 or 18. For any
        ' other form, sitem stays empty and the value is read from item. When text is decoded,
        ' item must hold a zero byte within its length, or strlen runs off the end.
        If (rtn = 0 AndAlso (sform = 16 Or sform = 17 Or sform = 18)) Then
            ' For example, with sform 18 and item holding a text's Shift_JIS bytes followed by 0,
            ' sitem gets that text; the tests read forms 17 and 18 back this way.
            sitem = GetString(item)
        End If
        ' rtn is returned whether or not any text was decoded.
        Return rtn

    End Function

    '
    ' MDM FUNCTION
    '-------------------------------------------------------------------------------
    Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As String) As Integer
        ' iname and item are each encoded separately with their own trailing zero. nop is passed
        ' unchanged.
        Return __TDSMDMssgBuildStr(md, mode, msg, GetBytes(iname), nop, GetBytes(item))
    End Function
    ''' <summary>
    ''' Only iname is encoded; the SByte values go to the driver as they are, and nop is not
    ''' compared with item.Length.
    ''' </summary>
    Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As SByte()) As Integer
        Return __TDSMDMssgBuildSByte(md, mode, msg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' Same as the SByte overload, but for UShort() values.
    ''' </summary>
    Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As UShort()) As Integer
        Return __TDSMDMssgBuildUShort(md, mode, msg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' Same pattern, for UInteger() values.
    ''' </summary>
    Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As UInteger()) As Integer
        Return __TDSMDMssgBuildUInt(md, mode, msg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' Same pattern, for ULong() values, which keep their full unsigned range.
    ''' </summary>
    Public Function _TDSMDMssgBuild(ByVal md As Integer, ByVal mode As Integer, ByVal msg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As ULong()) As Integer
        Return __TDSMDMssgBuildULong(md, mode, msg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' SByte() reaches __TDSMDMssgNextByte. The driver writes into item, and nothing here compares
    ''' nop with item.Length.
    ''' </summary>
    Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As SByte()) As Integer
        Return __TDSMDMssgNextByte(md, mode, smsg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' A Byte() caller lands here through __TDSMDMssgNextUByte. Unlike _TDSMssgNext, no text is
    ''' decoded, so any string in item has to be read by the caller.
    ''' </summary>
    Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As Byte()) As Integer
        Return __TDSMDMssgNextUByte(md, mode, smsg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' Same as the SByte() overload, but for UShort() values.
    ''' </summary>
    Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As UShort()) As Integer
        Return __TDSMDMssgNextUShort(md, mode, smsg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' Same pattern, for UInteger() values.
    ''' </summary>
    Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As UInteger()) As Integer
        Return __TDSMDMssgNextUInt(md, mode, smsg, GetBytes(iname), nop, item)
    End Function
    ''' <summary>
    ''' Same pattern, for ULong() values.
    ''' </summary>
    Public Function _TDSMDMssgNext(ByVal md As Integer, ByVal mode As Integer, ByVal smsg As Byte(), ByVal iname As String, ByVal nop As Integer, ByVal item As ULong()) As Integer
        Return __TDSMDMssgNextULong(md, mode, smsg, GetBytes(iname), nop, item)
    End Function

    '
    ' INDIVIDUAL DRIVER
    '-------------------------------------------------------------------------------
    Public Function _TDSUDrvSelectStatus(ByVal fd As Integer, ByVal mode As Integer, ByVal devid As Integer) As Integer
        Return __TDSUDrvSelectStatus(fd, mode, devid)
    End Function
    ''' <summary>
    ''' As with _TDSCommHeaderBO, hd is the caller's array, so any driver writes show up there.
    ''' </summary>
    Public Function _TDSUDrvHeaderBO(ByVal fd As Integer, ByVal mode As Integer, ByVal hd As Byte()) As Integer
        Return __TDSUDrvHeaderBO(fd, mode, hd)
    End Function
    Public Function _TDSUDrvSInfoClear(ByVal fd As Integer, ByVal mode As Integer) As Integer
        ' The native result is discarded; this always returns 0.
        __TDSUDrvSInfoClear(fd, mode)
        Return 0
    End Function
    ''' <summary>
    ''' The native result is returned unchanged, unlike the two UDrv wrappers that return 0.
    ''' </summary>
    Public Function _TDSUDrvSInfoGet(ByVal fd As Integer, ByVal mode As Integer, ByVal sf As Integer, ByVal stinf As Integer()) As Integer
        Return __TDSUDrvSInfoGet(fd, mode, sf, stinf)
    End Function
    Public Function _TDSUDrvSInfoOut(ByVal fd As Integer, ByVal mode As Integer) As Integer
        ' The native result is discarded; this always returns 0.
        __TDSUDrvSInfoOut(fd, mode)
        Return 0
    End Function

End Class
