Imports System.Text
Imports TDVBL

''' <summary>TDVBL over the stand-in, called as VBIo calls it.</summary>
Public Class LibraryTests

    ''' <summary>
    ''' xUnit creates a new LibraryTests, and so a new TDS, for each test method.
    ''' </summary>
    Private ReadOnly Td As New TDS()

    ''' <summary>
    ''' Builds one message into a 4096-byte buffer and sets len to the built length. The message is
    ''' an outer list of 3 holding a list of 2 (forms 8 and 9), an empty list, and a list of 6 mixed
    ''' items.
    ''' </summary>
    Private Function S1F21(ByRef len As Integer) As Byte()
        Dim data(4095) As Byte, f As Byte() = {1, &HFF}, f1 As Byte() = {0, 1}
        Dim mh As Integer = Td._TDSMssgInit(0, data, data.Length, 0)
        Td._TDSMssgBuild(mh, 0, data, 0, 3, f)
        Td._TDSMssgBuild(mh, 0, data, 0, 2, f)
        Td._TDSMssgBuild(mh, 0, data, 8, 2, f)
        Td._TDSMssgBuild(mh, 0, data, 9, 2, f1)
        Td._TDSMssgBuild(mh, 0, data, 0, 0, f)
        Td._TDSMssgBuild(mh, 0, data, 0, 6, f)
        ' The listing shows 'MSG61 ' for this item: nop 6 over a 5-character text comes out padded
        ' with one space.
        Td._TDSMssgBuild(mh, 0, data, 16, 6, "MSG61")
        ' J [6] is the Shift_JIS byte count: 3 half-width kana, 1 space and 2 digits.
        Td._TDSMssgBuild(mh, 0, data, 17, 0, "ｿﾌﾄ 06")
        ' With nop 0, the listing reports K [23], the Shift_JIS byte count: 3 double-byte
        ' characters (6), 4 half-width kana (4), "(VBIo)" (6), 3 spaces (3) and 2 double-byte
        ' characters (4).
        Td._TDSMssgBuild(mh, 0, data, 18, 0, "これは ｺﾒﾝﾄ (VBIo) です")
        Td._TDSMssgBuild(mh, 0, data, 25, 2, New SByte() {2, -128})
        Td._TDSMssgBuild(mh, 0, data, 40, 2, New ULong() {9223372036854775807UL, 9223512776490647563UL})
        Td._TDSMssgBuild(mh, 0, data, 32, 2, New Double() {-1.92837465748392E+123, 9.182736454637282E-213})
        len = Td._TDSMssgEnd(mh, 0, data)
        Return data
    End Function

    <Fact>
    Public Sub GetVersionGivesSixFieldsAndTheBitCount()
        Dim v As String = "", v1 As String = "", d As String = "", d1 As String = "", c As String = "", c1 As String = ""
        Assert.Equal(64, Td._TDSGetVersion(v, v1, d, d1, c, c1))
        Assert.Equal("1.00 (stand-in)", v)
        Assert.All({v1, d, d1, c, c1}, Sub(s) Assert.NotEqual("", s))
    End Sub

    <Fact>
    Public Sub NextLWritesTheSmlTextAsTheProgramPrintsIt()
        Dim len As Integer, msg As Byte() = S1F21(len), name As String = Nothing
        ' With NextL mode &H2020, each line s arrives already indented and opened with "<", so
        ' this loop adds only the closing ">" lines.
        Dim co As Integer = Td._TDSMssgFind(&H2000, msg, len, 0, New Byte(9) {}, name), bx0 As Integer = 0
        Assert.True(co > 0)
        Dim sb As New StringBuilder(), rc As Integer, form As Integer, n As Integer, s As String = ""
        rc = Td._TDSMssgNextL(co, &H2020, msg, form, n, s)
        While rc >= 0
            ' rc is the new item's depth; each level left since the last item is closed. For
            ' example, going from T at depth 2 to "L [0]" at depth 1 emits one ">" indented 4
            ' spaces.
            For bi As Integer = bx0 To rc + 1 Step -1
                sb.Append(New String(" "c, bi * 2) & ">" & vbLf)
            Next
            bx0 = rc
            sb.Append("  " & s & vbLf)
            ' An empty list has nothing inside it, so its ">" is written at once, one level
            ' deeper: "L [0]" at depth 1 closes with 4 spaces.
            If form = 0 AndAlso n = 0 Then sb.Append(New String(" "c, (bx0 + 1) * 2) & ">" & vbLf)
            rc = Td._TDSMssgNextL(co, &H2020, msg, form, n, s)
        End While
        ' Closes the levels still open after the last item; ending at depth 2, this emits 4 spaces
        ' then 2 spaces.
        For bi As Integer = bx0 To 1 Step -1
            sb.Append(New String(" "c, bi * 2) & ">" & vbLf)
        Next
        Td._TDSMssgExit(co, 0, msg)
        Assert.Equal("  <L [3]" & vbLf & "    <L [2]" & vbLf & "      <B [2] 0x01 0xff>" & vbLf & "      <T [2] 0x00 0x01>" & vbLf & "    >" & vbLf &
                     "    <L [0]" & vbLf & "    >" & vbLf & "    <L [6]" & vbLf & "      <A [6] 'MSG61 '>" & vbLf & "      <J [6] 'ｿﾌﾄ 06'>" & vbLf &
                     "      <K [23] 'これは ｺﾒﾝﾄ (VBIo) です'>" & vbLf & "      <I1 [2] 2 -128>" & vbLf &
                     "      <U8 [2] 9223372036854775807 9223512776490647563>" & vbLf &
                     "      <F8 [2] -1.9283746574839201e+123 9.1827364546372823e-213>" & vbLf & "    >" & vbLf & "  >" & vbLf, sb.ToString())
        co = Td._TDSMssgFind(0, msg, len, 0, New Byte(9) {}, name)
        ' With mode 0, the first line has no "<" and no indent.
        Td._TDSMssgNextL(co, 0, msg, form, n, s)
        Assert.Equal("L [3]", s)
        Td._TDSMssgExit(co, 0, msg)
    End Sub

    <Fact>
    Public Sub NextGivesEachItemsValues()
        Dim len As Integer, msg As Byte() = S1F21(len), name As String = Nothing
        Dim co As Integer = Td._TDSMssgFind(0, msg, len, 0, New Byte(9) {}, name)
        Dim u1(256) As Byte, form As Integer, sz As Integer, n As Integer, s As String = Nothing
        Dim texts As New List(Of String), forms As New List(Of Integer)
        ' u1 holds 257 bytes and xlen is 256, so xlen stays within item.Length.
        While Td._TDSMssgNext(co, 0, msg, form, sz, n, u1, &H100, s) = 0
            forms.Add(form)
            texts.Add(s)
            ' Each Double and ULong takes 8 bytes, so the second value starts at offset 8.
            If form = 32 Then Assert.Equal(9.182736454637282E-213, BitConverter.ToDouble(u1, 8))
            If form = 40 Then Assert.Equal(9223512776490647563UL, BitConverter.ToUInt64(u1, 8))
        End While
        Td._TDSMssgExit(co, 0, msg)
        ' The forms come back in build order, and each list item reports form 0.
        Assert.Equal(New Integer() {0, 0, 8, 9, 0, 0, 16, 17, 18, 25, 40, 32}, forms.ToArray())
        Assert.Equal("ｿﾌﾄ 06", texts(7))
        Assert.Equal("これは ｺﾒﾝﾄ (VBIo) です", texts(8))
    End Sub

    <Fact>
    Public Sub BuildLReadsBackEachLine()
        Dim len As Integer, msg As Byte() = S1F21(len), name As String = Nothing, copy(4095) As Byte
        Dim co As Integer = Td._TDSMssgFind(0, msg, len, 0, New Byte(9) {}, name)
        Dim mh As Integer = Td._TDSMssgInit(0, copy, copy.Length, 0), form As Integer, n As Integer, s As String = ""
        ' Lines in mode &H20 are fed to BuildL, and the rebuilt message must match the original
        ' byte for byte.
        While Td._TDSMssgNextL(co, &H20, msg, form, n, s) >= 0
            Assert.Equal(0, Td._TDSMssgBuildL(mh, 0, copy, s))
        End While
        Td._TDSMssgExit(co, 0, msg)
        Assert.Equal(len, Td._TDSMssgEnd(mh, 0, copy))
        Assert.Equal(msg.Take(len), copy.Take(len))
    End Sub

    <Fact>
    Public Sub ABufferTooSmallGivesTheErrorAndNoWritePastIt()
        Dim data(15) As Byte
        ' Byte 10 lies just past the 10-byte limit given to Init and acts as a marker for any
        ' write beyond it.
        data(10) = &H55
        Dim mh As Integer = Td._TDSMssgInit(0, data, 10, 0)
        Assert.Equal(0, Td._TDSMssgBuild(mh, 0, data, 16, 6, "EQUIP1"))
        ' The two UShort values do not fit in the remaining space, so the build returns -7 and the
        ' earlier item is kept.
        Assert.Equal(-7, Td._TDSMssgBuild(mh, 0, data, 42, 2, New UShort() {1, 2}))
        Assert.Equal(8, Td._TDSMssgEnd(mh, 0, data))
        Assert.Equal(&H55, data(10))
    End Sub
End Class
