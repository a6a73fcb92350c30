Imports Xunit

''' <summary>
''' DataConv (shared members) and DataConv2 (the same members on an instance): each test runs on
''' both through late binding.
''' </summary>
Public Class DataConvTests

    ''' <summary>
    ''' Returning Object makes every call below late-bound. DataConv is also created with New, so
    ''' its shared members are reached through an instance.
    ''' </summary>
    Private Shared Function Conv(instance As Boolean) As Object
        Return If(instance, CObj(New DataConv2()), New DataConv())
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub NumbersToAndFromBytesAndWords(instance As Boolean)
        Dim c As Object = Conv(instance)
        Dim lo As Short, hi As Short, b As Integer, b2 As Integer
        Dim w0 As Short, w1 As Short, w2 As Short, w3 As Short, d0 As Integer, d1 As Integer

        ' Byte and word helpers take and give the low part first: bytes 34, 12 make 1234, and FE12
        ' splits into 12 then FE.
        Assert.Equal(&H1234S, c.Byte2Word(CByte(&H34), CByte(&H12)))
        c.Word2Byte(&HFE12S, b, b2)
        Assert.Equal({&H12, &HFE}, {b, b2})
        Assert.Equal(&H12345678, c.Byte2DoubleWord(CByte(&H78), CByte(&H56), CByte(&H34), CByte(&H12)))
        Assert.Equal(New Byte() {&H78, &H56, &H34, &H12}, c.DoubleWord2Byte(&H12345678))
        Dim f As Byte() = BitConverter.GetBytes(1.5F)
        Assert.Equal(1.5F, c.Byte2Single(f(0), f(1), f(2), f(3)))
        Assert.Equal(f, c.Single2Byte(1.5F))
        Assert.Equal(BitConverter.GetBytes(-2.25), c.Double2Byte(-2.25))

        Assert.Equal(&H12345678, c.Word2DoubleWord(&H5678S, &H1234S))
        ' &H8765_4321 is a negative Integer. Its high word comes back as &H8765S, a negative
        ' Short, so the top bit is kept.
        c.DoubleWord2Word(&H8765_4321, lo, hi)
        Assert.Equal({&H4321S, &H8765S}, {lo, hi})
        ' Known words (low word first), then back: -7.5F is &HC0F00000, Math.PI &H400921FB54442D18.
        c.Single2Word(-7.5F, lo, hi)
        Assert.Equal({0S, &HC0F0S}, {lo, hi})
        Assert.Equal(-7.5F, c.Word2Single(lo, hi))
        c.Double2Word(Math.PI, w0, w1, w2, w3)
        Assert.Equal(New Short() {&H2D18, &H5444, &H21FB, &H4009}, {w0, w1, w2, w3})
        Assert.Equal(Math.PI, c.Word2Double(w0, w1, w2, w3))
        ' &HBF800000 is an Integer literal holding the bit pattern of -1.0F.
        Assert.Equal(&HBF800000, c.Single2DoubleWord(-1.0F))
        Assert.Equal(-1.0F, c.DoubleWord2Single(&HBF800000))
        c.Double2DoubleWord(Math.PI, d0, d1)
        ' Double2DoubleWord puts the low doubleword of Math.PI in d0 and the high one in d1.
        Assert.Equal({&H54442D18, &H400921FB}, {d0, d1})
        Assert.Equal(Math.PI, c.DoubleWord2Double(d0, d1))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SignedAndUnsignedViewsKeepTheBits(instance As Boolean)
        Dim c As Object = Conv(instance)
        ' The argument's runtime type picks the overload: Short -1 gives UShort.MaxValue,
        ' Integer.MinValue gives &H80000000UI, and Long -1 gives ULong.MaxValue.
        Assert.Equal(UShort.MaxValue, c.S2U(-1S))
        Assert.Equal(&H80000000UI, c.S2U(Integer.MinValue))
        Assert.Equal(ULong.MaxValue, c.S2U(-1L))
        Assert.Equal(Short.MinValue, c.U2S(&H8000US))
        Assert.Equal(-2, c.U2S(&HFFFFFFFEUI))
        Assert.Equal(-1L, c.U2S(ULong.MaxValue))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub WordsToAndFromAsciiText(instance As Boolean)
        Dim c As Object = Conv(instance)
        Dim w(3) As Short
        ' False packs the low byte first, so "AB" becomes &H4241 and "C" becomes &H43. The 8 pads
        ' the result to 8 bytes, and the return value is 4 words.
        Assert.Equal(4, c.Ascii2Word("ABC", False, 8, w))
        Assert.Equal(New Short() {&H4241, &H43, 0, 0}, w)
        Assert.Equal("ABC", CStr(c.Word2Ascii(w, False)))
        ' With True the high byte comes first. With 0 only the text itself is packed, so "AB"
        ' gives 1 word.
        Assert.Equal(1, c.Ascii2Word("AB", True, 0, w))
        Assert.Equal(&H4142S, w(0))
        ' The third argument is the first word to read and the fourth a character count. A zero
        ' word ends the text early, as the next two asserts show.
        Assert.Equal("CD", CStr(c.Word2Ascii(New Short() {&H4142, &H4344}, True, 1)))
        Assert.Equal("ABC", CStr(c.Word2Ascii(New Short() {&H4142, &H4344}, True, 0, 3)))
        Assert.Equal("AB", CStr(c.Word2Ascii(New Short() {&H4142, 0, &H4344}, True)))
        ' Too small an array is refused with -1.
        Dim small(0) As Short
        Assert.Equal(-1, c.Ascii2Word("ABCD", False, 0, small))
        ' Bytes of &H80 and more go through the culture's code page: one byte each in 1252; in 932
        ' "あ" takes two, which is refused with -1.
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Try
            Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
            ' InvariantCulture's ANSI code page is 1252, where byte &H80 is € and é is &HE9.
            Assert.Equal("A€", CStr(c.Word2Ascii(New Short() {&H4180}, True)))
            Assert.Equal(1, c.Ascii2Word("é", False, 0, w))
            Assert.Equal(&HE9S, w(0))
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("ja-JP")
            Assert.Equal(-1, c.Ascii2Word("あ", False, 0, small))
        Finally
            ' Restoring the culture in Finally keeps a failed assert from leaving ja-JP on this
            ' thread for later tests.
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub BcdConversionsRefuseBadDigitsAndLargeValues(instance As Boolean)
        Dim c As Object = Conv(instance)
        Dim s As Short, i As Integer, u As UShort
        ' &H9999S is a negative Short, yet it still decodes as BCD 9999. Likewise &H87654321
        ' becomes 87654321.
        Assert.True(c.BCD2BIN(&H9999S, s))
        Assert.Equal(9999S, s)
        Assert.True(c.BIN2BCD(1234S, s))
        Assert.Equal(&H1234S, s)
        Assert.True(c.BCD2BIN(&H12345678, i))
        Assert.Equal(12345678, i)
        Assert.True(c.BIN2BCD(87654321, i))
        Assert.Equal(&H87654321, i)
        Assert.True(c.BIN2BCD(42US, u))
        Assert.Equal(&H42US, u)
        ' Each refusal returns False. &H12A4 holds the digit A, &H1000000F ends in F, 10000 needs
        ' five digits, -1 is negative, and 100000000 needs nine digits.
        Assert.False(c.BCD2BIN(&H12A4S, s))
        Assert.False(c.BCD2BIN(&H1000000F, i))
        Assert.False(c.BIN2BCD(10000S, s))
        Assert.False(c.BIN2BCD(-1S, s))
        Assert.False(c.BIN2BCD(100000000, i))
    End Sub
End Class
