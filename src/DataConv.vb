' Reinterprets the raw bits of integers and floating-point values as bytes, 16-bit words, 32-bit
' double words, Single or Double, packs text into and out of word arrays, and converts packed BCD
' to and from binary. Every member is Shared and the class keeps no fields. The only shared setup
' is the encoding provider registered by the Shared constructor, which the Chr and Asc calls in
' Word2Ascii and Ascii2Word use for codes 128 to 255. Byte splitting and joining go through
' BitConverter, so index 0 is the least significant byte on a little-endian host. The BCD routines
' report failure with a False result and write their ByRef output only on success.
Option Strict On

''' <summary>
''' 데이터변환 클래스
''' </summary>
Public Class DataConv

    ''' <summary>
    ''' Chr, Asc가 128~255를 현재 컬처의 코드페이지로 변환할 수 있도록 인코딩 등록
    ''' </summary>
    Shared Sub New()
        ' Runs once, before any member of the class is first used. On .NET Core and later, the
        ' legacy code pages exist only after CodePagesEncodingProvider is registered, and Chr and
        ' Asc in Word2Ascii and Ascii2Word need those code pages for the current culture.
        Text.Encoding.RegisterProvider(Text.CodePagesEncodingProvider.Instance)
    End Sub

#Region "Word정보 <=> 2바이트 정보 변환"
    ''' <summary>
    ''' Word <= 2Byte 변환
    ''' </summary>
    Public Shared Function Byte2Word(LoByte As Byte, HiByte As Byte) As Short

        ' The first array element becomes the low byte on a little-endian host: LoByte &H34 and
        ' HiByte &H12 give &H1234 (4660). A HiByte of &H80 or more gives a negative Short, so
        ' LoByte 0 and HiByte &HFF give -256.
        Return BitConverter.ToInt16(New Byte() {LoByte, HiByte}, 0)

    End Function
#End Region

#Region "DoubleWord정보 <=> 4바이트 정보 변환"
    ''' <summary>
    ''' DoubleWord <= 4Byte 변환
    ''' </summary>
    Public Shared Function Byte2DoubleWord(LLoByte As Byte, LHiByte As Byte, HLoByte As Byte, HHiByte As Byte) As Integer

        ' Joins the bytes lowest first, so &H78, &H56, &H34, &H12 give &H12345678. A top byte of
        ' &H80 or more gives a negative result.
        Return BitConverter.ToInt32(New Byte() {LLoByte, LHiByte, HLoByte, HHiByte}, 0)

    End Function
#End Region

#Region "Single정보 <=> 4바이트 정보 변환"
    ''' <summary>
    ''' Single <= 4Byte 변환
    ''' </summary>
    Public Shared Function Byte2Single(LLoByte As Byte, LHiByte As Byte, HLoByte As Byte, HHiByte As Byte) As Single

        ' Reads the four bytes as an IEEE 754 bit pattern rather than converting a number: 0, 0,
        ' &H80, &H3F give 1.0F.
        Return BitConverter.ToSingle(New Byte() {LLoByte, LHiByte, HLoByte, HHiByte}, 0)

    End Function
#End Region

#Region "Word정보 <=> 2바이트 정보 변환"
    ''' <summary>
    ''' 2Byte <= Word 변환
    ''' </summary>
    Public Shared Sub Word2Byte(data As Short, ByRef LoByte As Integer, ByRef HiByte As Integer)

        ' Short And Integer widens data to Integer with sign extension, and the mask keeps only
        ' bits 0 to 7, so data -2 (&HFFFE) gives LoByte 254.
        LoByte = data And &HFF
        ' >> on a Short fills from the sign bit, so the mask is what keeps HiByte in 0 to 255: for
        ' -2 the shift gives -1 and the mask gives 255.
        HiByte = (data >> 8) And &HFF

    End Sub

    ''' <summary>
    ''' 2Byte <= Word 변환
    ''' </summary>
    Public Shared Sub Word2Byte(data As Short, ByRef LoByte As Short, ByRef HiByte As Short)

        ' Does the same split as the Integer overload with a Short mask, so both outputs stay in 0
        ' to 255 and are never negative.
        LoByte = data And &HFFS
        HiByte = (data >> 8) And &HFFS

    End Sub

    ''' <summary>
    ''' 2Byte <= Word 변환
    ''' </summary>
    Public Shared Sub Word2Byte(data As Short, ByRef LoByte As Byte, ByRef HiByte As Byte)

        ' GetBytes returns the bytes in host order, so buff(0) is the low byte on a little-endian
        ' host. No mask is needed here because a Byte output cannot carry sign bits.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LoByte = buff(0)
        HiByte = buff(1)

    End Sub
#End Region

#Region "DoubleWord정보 <=> Word정보 변환"
    ''' <summary>
    ''' DoubleWord <= Word 변환
    ''' </summary>
    Public Shared Function Word2DoubleWord(LoWord As Short, HiWord As Short) As Integer

        ' Puts LoWord in bytes 0 to 1 and HiWord in bytes 2 to 3 without sign-extending either
        ' half. LoWord &H5678 with HiWord &H1234 gives &H12345678, and LoWord -1 with HiWord 0
        ' gives 65535, not -1.
        Dim buff(3) As Byte
        Dim LoBytes As Byte() = BitConverter.GetBytes(LoWord)
        Dim HiBytes As Byte() = BitConverter.GetBytes(HiWord)

        buff(0) = LoBytes(0)
        buff(1) = LoBytes(1)
        buff(2) = HiBytes(0)
        buff(3) = HiBytes(1)

        Return BitConverter.ToInt32(buff, 0)

    End Function
#End Region

#Region "Single정보 <=> Word정보 변환"
    ''' <summary>
    ''' Single <= Word 변환
    ''' </summary>
    Public Shared Function Word2Single(LoWord As Short, HiWord As Short) As Single

        ' Uses the same layout as Word2DoubleWord but reads the 32 bits as a Single, so LoWord 0
        ' with HiWord &H3F80 gives 1.0F. Single2Word does the reverse split.
        Dim buff(3) As Byte
        Dim LoBytes As Byte() = BitConverter.GetBytes(LoWord)
        Dim HiBytes As Byte() = BitConverter.GetBytes(HiWord)

        buff(0) = LoBytes(0)
        buff(1) = LoBytes(1)
        buff(2) = HiBytes(0)
        buff(3) = HiBytes(1)

        Return BitConverter.ToSingle(buff, 0)

    End Function
#End Region

#Region "Double정보 <=> Word정보 변환"
    ''' <summary>
    ''' Double <= Word 변환
    ''' </summary>
    Public Shared Function Word2Double(LLoWord As Short, LHiWord As Short, HLoWord As Short, HHiWord As Short) As Double

        ' Fills the eight bytes from least to most significant, starting with LLoWord, and reads
        ' them as a Double. HHiWord &H3FF0 with the other three words 0 gives 1.0, and Double2Word
        ' does the matching split.
        Dim buff(7) As Byte
        Dim LLo As Byte() = BitConverter.GetBytes(LLoWord)
        Dim LHi As Byte() = BitConverter.GetBytes(LHiWord)
        Dim HLo As Byte() = BitConverter.GetBytes(HLoWord)
        Dim HHi As Byte() = BitConverter.GetBytes(HHiWord)

        buff(0) = LLo(0)
        buff(1) = LLo(1)
        buff(2) = LHi(0)
        buff(3) = LHi(1)
        buff(4) = HLo(0)
        buff(5) = HLo(1)
        buff(6) = HHi(0)
        buff(7) = HHi(1)

        Return BitConverter.ToDouble(buff, 0)

    End Function
#End Region

#Region "DoubleWord정보 <=> 4바이트 정보 변환"
    ''' <summary>
    ''' 4Byte <= DoubleWord 변환
    ''' </summary>
    Public Shared Function DoubleWord2Byte(data As Integer) As Byte()

        ' Returns a new four-element array with the least significant byte at index 0 on a
        ' little-endian host.
        Return BitConverter.GetBytes(data)

    End Function

    ''' <summary>
    ''' 4Byte <= DoubleWord 변환
    ''' </summary>
    Public Shared Sub DoubleWord2Byte(data As Integer, ByRef LLoByte As Byte, ByRef LHiByte As Byte, ByRef HLoByte As Byte, ByRef HHiByte As Byte)

        Dim buff As Byte() = BitConverter.GetBytes(data)

        LLoByte = buff(0)
        LHiByte = buff(1)
        HLoByte = buff(2)
        HHiByte = buff(3)

    End Sub

    ''' <summary>
    ''' 4Byte <= DoubleWord 변환
    ''' </summary>
    Public Shared Sub DoubleWord2Byte(data As Integer, ByRef LLoByte As Short, ByRef LHiByte As Short, ByRef HLoByte As Short, ByRef HHiByte As Short)

        ' This overload and the Integer overload widen each byte, so every output is 0 to 255 even
        ' when data is negative.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LLoByte = buff(0)
        LHiByte = buff(1)
        HLoByte = buff(2)
        HHiByte = buff(3)

    End Sub

    ''' <summary>
    ''' 4Byte <= DoubleWord 변환
    ''' </summary>
    Public Shared Sub DoubleWord2Byte(data As Integer, ByRef LLoByte As Integer, ByRef LHiByte As Integer, ByRef HLoByte As Integer, ByRef HHiByte As Integer)

        Dim buff As Byte() = BitConverter.GetBytes(data)

        LLoByte = buff(0)
        LHiByte = buff(1)
        HLoByte = buff(2)
        HHiByte = buff(3)

    End Sub
#End Region

#Region "DoubleWord <= Word 변환"
    ''' <summary>
    ''' Word <= DoubleWord 변환
    ''' </summary>
    Public Shared Sub DoubleWord2Word(data As Integer, ByRef LoWord As Short, ByRef HiWord As Short)

        ' Reads bytes 0 to 1 and bytes 2 to 3 as signed 16-bit values, so a half with its top bit
        ' set comes out negative: &H0001FFFF gives LoWord -1 and HiWord 1.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LoWord = BitConverter.ToInt16(buff, 0)
        HiWord = BitConverter.ToInt16(buff, 2)

    End Sub

    ''' <summary>
    ''' Word <= DoubleWord 변환
    ''' </summary>
    Public Shared Sub DoubleWord2Word(data As UInteger, ByRef LoWord As Short, ByRef HiWord As Short)

        ' Uses the same four-byte layout as the Integer overload, so &HFFFFFFFFUI gives -1 for
        ' both words and no overflow check is involved.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LoWord = BitConverter.ToInt16(buff, 0)
        HiWord = BitConverter.ToInt16(buff, 2)

    End Sub
#End Region

#Region "Single 변환"
    ''' <summary>
    ''' Single <= DoubleWord 변환
    ''' </summary>
    Public Shared Function DoubleWord2Single(data As Integer) As Single

        ' Reinterprets the bits, not the number: &H3F800000 (1065353216) gives 1.0F, while data 1
        ' gives a tiny denormal. Single2DoubleWord restores the original Integer.
        Return BitConverter.ToSingle(BitConverter.GetBytes(data), 0)

    End Function

    ''' <summary>
    ''' Double <= DoubleWord 변환
    ''' </summary>
    Public Shared Function DoubleWord2Double(LoDWord As Integer, HiDWord As Integer) As Double

        ' LoDWord supplies bytes 0 to 3 and HiDWord bytes 4 to 7 of the bit pattern, so LoDWord 0
        ' with HiDWord &H3FF00000 gives 1.0. Double2DoubleWord does the matching split.
        Dim buff(7) As Byte
        Dim bLo As Byte() = BitConverter.GetBytes(LoDWord)
        Dim bHi As Byte() = BitConverter.GetBytes(HiDWord)

        buff(0) = bLo(0)
        buff(1) = bLo(1)
        buff(2) = bLo(2)
        buff(3) = bLo(3)
        buff(4) = bHi(0)
        buff(5) = bHi(1)
        buff(6) = bHi(2)
        buff(7) = bHi(3)

        Return BitConverter.ToDouble(buff, 0)

    End Function
#End Region

#Region "단정도실수정보 <=> 4바이트 정보 변환"
    ''' <summary>
    ''' 4Byte <= Single 변환
    ''' </summary>
    Public Shared Function Single2Byte(data As Single) As Byte()

        ' 1.0F gives {0, 0, &H80, &H3F} on a little-endian host, and Byte2Single turns those bytes
        ' back into 1.0F.
        Return BitConverter.GetBytes(data)

    End Function

    ''' <summary>
    ''' 4Byte <= Single 변환
    ''' </summary>
    Public Shared Sub Single2Byte(data As Single, ByRef LLoByte As Byte, ByRef LHiByte As Byte, ByRef HLoByte As Byte, ByRef HHiByte As Byte)

        Dim buff As Byte() = BitConverter.GetBytes(data)

        LLoByte = buff(0)
        LHiByte = buff(1)
        HLoByte = buff(2)
        HHiByte = buff(3)

    End Sub
#End Region

#Region "Single 변환"
    ''' <summary>
    ''' Word <= Single 변환
    ''' </summary>
    Public Shared Sub Single2Word(data As Single, ByRef LoWord As Short, ByRef HiWord As Short)

        ' Splits the bit pattern into two signed halves: 1.0F gives LoWord 0 and HiWord &H3F80,
        ' which Word2Single joins back into 1.0F.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LoWord = BitConverter.ToInt16(buff, 0)
        HiWord = BitConverter.ToInt16(buff, 2)

    End Sub

    ''' <summary>
    ''' DoubleWord <= Single 변환
    ''' </summary>
    Public Shared Function Single2DoubleWord(data As Single) As Integer

        ' Returns the raw bit pattern, so 1.0F gives &H3F800000 rather than the numeric value 1.
        Return BitConverter.ToInt32(BitConverter.GetBytes(data), 0)

    End Function
#End Region

#Region "배정도실수정보 <=> 8바이트 정보 변환"
    ''' <summary>
    ''' 8Byte <= Double 변환
    ''' </summary>
    Public Shared Function Double2Byte(data As Double) As Byte()

        ' Returns eight bytes, least significant first on a little-endian host: 1.0 gives six zero
        ' bytes followed by &HF0 and &H3F.
        Return BitConverter.GetBytes(data)

    End Function

    ''' <summary>
    ''' 8Byte <= Double 변환
    ''' </summary>
    Public Shared Sub Double2Byte(data As Double, ByRef Byte0 As Byte, ByRef Byte1 As Byte, ByRef Byte2 As Byte, ByRef Byte3 As Byte, ByRef Byte4 As Byte, ByRef Byte5 As Byte, ByRef Byte6 As Byte, ByRef Byte7 As Byte)

        Dim buff As Byte() = BitConverter.GetBytes(data)

        Byte0 = buff(0)
        Byte1 = buff(1)
        Byte2 = buff(2)
        Byte3 = buff(3)
        Byte4 = buff(4)
        Byte5 = buff(5)
        Byte6 = buff(6)
        Byte7 = buff(7)

    End Sub
#End Region

#Region "Double 변환"
    ''' <summary>
    ''' Word <= Double 변환
    ''' </summary>
    Public Shared Sub Double2Word(data As Double, ByRef LLoWord As Short, ByRef LHiWord As Short, ByRef HLoWord As Short, ByRef HHiWord As Short)

        ' Turns each byte pair into a signed word, lowest pair first: 1.0 gives LLoWord, LHiWord
        ' and HLoWord 0 and HHiWord &H3FF0.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LLoWord = BitConverter.ToInt16(buff, 0)
        LHiWord = BitConverter.ToInt16(buff, 2)
        HLoWord = BitConverter.ToInt16(buff, 4)
        HHiWord = BitConverter.ToInt16(buff, 6)

    End Sub

    ''' <summary>
    ''' DoubleWord <= Double 변환
    ''' </summary>
    Public Shared Sub Double2DoubleWord(data As Double, ByRef LoDWord As Integer, ByRef HiDWord As Integer)

        ' Bytes 0 to 3 become LoDWord and bytes 4 to 7 become HiDWord: 1.0 gives 0 and &H3FF00000,
        ' which DoubleWord2Double joins back into 1.0.
        Dim buff As Byte() = BitConverter.GetBytes(data)

        LoDWord = BitConverter.ToInt32(buff, 0)
        HiDWord = BitConverter.ToInt32(buff, 4)

    End Sub
#End Region

#Region "Signed => Unsigned변환"
    ''' <summary>
    ''' Unsigned <= Signed 변환
    ''' </summary>
    Public Shared Function S2U(data As Short) As UShort

        ' Keeps the two's-complement bits and only changes how they are read, so nothing can
        ' overflow: -1S gives 65535, -32768S gives 32768, and non-negative values come back
        ' unchanged.
        Return BitConverter.ToUInt16(BitConverter.GetBytes(data), 0)

    End Function

    ''' <summary>
    ''' Unsigned <= Signed 변환
    ''' </summary>
    Public Shared Function S2U(data As Integer) As UInteger

        Return BitConverter.ToUInt32(BitConverter.GetBytes(data), 0)

    End Function

    ''' <summary>
    ''' Unsigned <= Signed 변환
    ''' </summary>
    Public Shared Function S2U(data As Long) As ULong

        ' -1L gives ULong.MaxValue.
        Return BitConverter.ToUInt64(BitConverter.GetBytes(data), 0)

    End Function
#End Region

#Region "Unsigned => Signed변환"
    ''' <summary>
    ''' Signed <= Unsigned 변환
    ''' </summary>
    Public Shared Function U2S(data As UShort) As Short

        ' Inverse of S2U: values up to the signed maximum come back unchanged and larger ones wrap
        ' to negative, so 65535 gives -1 and &H8000US gives -32768. BIN2BCD relies on this wrap
        ' for BCD patterns whose top nibble is 8 or 9.
        Return BitConverter.ToInt16(BitConverter.GetBytes(data), 0)

    End Function

    ''' <summary>
    ''' Signed <= Unsigned 변환
    ''' </summary>
    Public Shared Function U2S(data As UInteger) As Integer

        Return BitConverter.ToInt32(BitConverter.GetBytes(data), 0)

    End Function

    ''' <summary>
    ''' Signed <= Unsigned 변환
    ''' </summary>
    Public Shared Function U2S(data As ULong) As Long

        Return BitConverter.ToInt64(BitConverter.GetBytes(data), 0)

    End Function
#End Region

#Region "워드데이터 <= String변환"
    ''' <summary>
    ''' String <= WordArray 변환
    ''' </summary>
    ''' <param name="fHiLo">True:상위바이트, False:하위바이트 우선</param>
    ''' <param name="StartIndex">시작문자위치(0~)</param>
    ''' <param name="CharNum">취득문자수(바이트) -1:NULL 만날때까지</param>
    Public Shared Function Word2Ascii(data As Short(), fHiLo As Boolean, Optional ByVal StartIndex As Integer = 0, Optional ByVal CharNum As Integer = -1) As String

        ' Reads two bytes per word, starting at word StartIndex, so StartIndex counts words and
        ' not characters. Each non-zero byte becomes one character through Chr, which maps 128 to
        ' 255 through the current code page. Reading stops at a zero byte, at CharNum characters,
        ' or at the end of data.
        Dim cnt, idx(1) As Integer
        Dim buff(1) As Integer
        Dim oSB As New Text.StringBuilder(256)
        Dim chrNum As Integer = 0

        ' buff(0) holds the low byte and buff(1) the high byte, so idx = {1, 0} reads the high
        ' byte of each word first.
        If fHiLo Then
            ' 상위우선
            idx(0) = 1
            idx(1) = 0
        Else
            ' 하위우선
            idx(0) = 0
            idx(1) = 1
        End If

        ' A StartIndex at or past data.Length skips the loop and returns an empty string. A
        ' negative StartIndex or Nothing for data raises an exception, because nothing here
        ' catches errors. Example: {&H4241, &H0043} with fHiLo False gives "ABC"; with fHiLo True
        ' it gives "BA", because the high byte of the second word is 0.
        For cnt = StartIndex To data.Length - 1
            ' buff is Integer, so this call binds to the Integer overload of Word2Byte, and both
            ' outputs are 0 to 255, ready to pass to Chr.
            Word2Byte(data(cnt), buff(0), buff(1))
            For j = 0 To 1
                If buff(idx(j)) = 0 Then
                    ' GoTo leaves both loops at once, and the zero terminator itself is not
                    ' appended.
                    GoTo Exit_Conv
                End If
                oSB.Append(Chr(buff(idx(j))))

                chrNum += 1
                ' chrNum is incremented before this test, so it is never 0 here: a CharNum of 0 or
                ' any negative value, including the default -1, never matches, and reading runs to
                ' a zero byte or the end of data.
                If chrNum = CharNum Then
                    GoTo Exit_Conv
                End If
            Next j
        Next cnt
Exit_Conv:

        If chrNum = 0 Then
            Word2Ascii = ""
        Else
            ' chrNum equals the builder length here because each Append adds exactly one Char, so
            ' this returns everything appended.
            Word2Ascii = oSB.ToString(0, chrNum)
        End If

    End Function

    ''' <summary>
    ''' WordArray <= String 변환
    ''' </summary>
    Public Shared Function Ascii2Word(AscString As String, fHiLo As Boolean, MinCharNum As Integer, ByRef data As Short()) As Integer

        ' Packs two characters into each word of the caller's array, writing in place without
        ' resizing, so data must already be long enough. Returns the number of words written, or
        ' -1 on a code outside 0 to 255 or on any exception, such as Nothing for AscString or an
        ' index past the end of data. Words written before a failure stay changed. Example: "ABC"
        ' with fHiLo False and MinCharNum 8 writes &H4241, &H0043, 0, 0 and returns 4.
        Dim cnt, wIdx, chrcode As Integer
        Dim idx2(1) As Integer
        Dim temp(1) As Byte

        '워드데이터 초기화
        wIdx = 0

        '문자수
        Dim chrNum As Integer = 0

        ' idx2(0) is the byte slot for the first character of each pair and idx2(1) the slot for
        ' the second. Byte2Word treats temp(0) as the low byte, so fHiLo True puts the first
        ' character in the high byte: "AB" gives &H4142 instead of &H4241.
        If fHiLo Then
            ' 상위호환
            idx2(0) = 1
            idx2(1) = 0
        Else
            ' 하위호환
            idx2(0) = 0
            idx2(1) = 1
        End If

        Try
            For cnt = 0 To AscString.Length - 1 '문자수만큼 LOOP

                '문자코드
                chrcode = Asc(AscString.Substring(cnt, 1))
                ' A code outside 0 to 255 cannot fit in one byte, so the call returns -1 at once
                ' and leaves any words already written in data.
                If chrcode < 0 OrElse chrcode > 255 Then
                    Ascii2Word = -1
                    Exit Function
                End If

                ' Even positions start a word and odd positions complete it. Completing a word
                ' writes it to data(wIdx) and clears temp, so a trailing odd character is paired
                ' with a zero byte.
                If (cnt And 1) = 0 Then
                    '홀수번째: 기록&문자수 갱신
                    temp(idx2(0)) = CType(chrcode, Byte)
                    chrNum += 1
                Else
                    '짝수번째: 기록&문자수 갱신&워드데이터 작성&index증가&temp클리어
                    '제2문자수도 기록
                    temp(idx2(1)) = CType(chrcode, Byte)
                    chrNum += 1
                    data(wIdx) = Byte2Word(temp(0), temp(1))
                    wIdx += 1
                    temp(0) = 0
                    temp(1) = 0
                End If
            Next cnt

            ' An odd-length string leaves one character in temp. Its word is written with the
            ' other byte 0, which is the high byte when fHiLo is False and the low byte when fHiLo
            ' is True. chrNum also counts that zero byte, so it is even from here on.
            If (AscString.Length And 1) <> 0 Then
                '마지막 문자수가 홀수인 경우 하위바이트 0(temp(0)는 설정됨)을 상위바이트에 설정
                '최소문자수 갱신일수 갱신&워드데이터작성&index증가
                data(wIdx) = Byte2Word(temp(0), temp(1))
                wIdx += 1
                chrNum += 1
            End If

            ' Appends zero words, two bytes each, until at least MinCharNum bytes are covered. An
            ' odd MinCharNum rounds up to a whole word, and a MinCharNum at or below chrNum adds
            ' nothing. For "ABC" with MinCharNum 8, chrNum goes 4, 6, 8 and two zero words are
            ' added.
            Do While MinCharNum > chrNum
                data(wIdx) = 0 '0을 set
                wIdx += 1
                chrNum += 2
            Loop

        Catch ex As Exception
            Ascii2Word = -1
            Exit Function
        End Try

        ' wIdx counts every word written, padding included, so an empty string with MinCharNum 0
        ' returns 0 without touching data.
        Ascii2Word = wIdx

    End Function
#End Region

#Region "BCD => BIN 변환"
    ''' <summary>
    ''' BCD => BIN 변환
    ''' </summary>
    Public Shared Function BCD2BIN(bcd As Short, ByRef bin As Short) As Boolean

        ' Decodes four nibbles from the least significant upward, weighting each by 10^i and
        ' summing in a Double, which is exact at these sizes: &H1234 gives 4 + 30 + 200 + 1000 =
        ' 1234. A nibble from A to F returns False at once and leaves bin unchanged. The largest
        ' result, 9999 from &H9999 (the Short -26215), fits in a Short.
        Dim i, value As Integer
        Dim retDouble As Double = 0

        For i = 0 To 3
            ' Short And Integer sign-extends bcd, but the mask still yields only the low nibble, 0
            ' to 15.
            value = bcd And &HF
            '4비트추출
            If IsBCDDigit(value) Then
                '0~9이면
                retDouble += Math.Pow(10, i) * value
            Else
                '1010~1111이면
                BCD2BIN = False
                Exit Function
            End If
            ' The shift on a Short fills from the sign bit, but only four nibbles are read, so the
            ' filled bits never reach a digit.
            bcd = bcd >> 4
        Next

        Try
            bin = CType(retDouble, Short)
        Catch ex As Exception
            BCD2BIN = False
            Exit Function
        End Try

        BCD2BIN = True

    End Function

    ''' <summary>
    ''' BCD => BIN 변환
    ''' </summary>
    Public Shared Function BCD2BIN(bcd As UShort, ByRef bin As UShort) As Boolean

        ' Works like the Short overload except that >> on a UShort fills with zeros; the result is
        ' at most 9999.
        Dim i, value As Integer
        Dim retDouble As Double = 0

        For i = 0 To 3
            value = bcd And &HF
            '4비트추출
            If IsBCDDigit(value) Then
                '0~9이면
                retDouble += Math.Pow(10, i) * value
            Else
                '1010~1111이면
                BCD2BIN = False
                Exit Function
            End If
            bcd = bcd >> 4
        Next

        Try
            bin = CType(retDouble, UShort)
        Catch ex As Exception
            BCD2BIN = False
            Exit Function
        End Try

        BCD2BIN = True

    End Function

    ''' <summary>
    ''' BCD => BIN 변환
    ''' </summary>
    Public Shared Function BCD2BIN(bcd As Integer, ByRef bin As Integer) As Boolean

        ' Reads eight nibbles, up to 99999999, which fits in an Integer: &H12345678 gives
        ' 12345678. A top nibble of 8 or 9 makes bcd negative, but the arithmetic shift only adds
        ' sign copies above the nibbles still to be read.
        Dim i, value As Integer
        Dim retDouble As Double = 0

        For i = 0 To 7
            value = bcd And &HF
            '4비트추출
            If IsBCDDigit(value) Then
                '0~9이면
                retDouble += Math.Pow(10, i) * value
            Else
                '1010~1111이면
                Return False
            End If
            bcd = bcd >> 4
        Next

        Try
            bin = CType(retDouble, Integer)
        Catch ex As Exception
            Return False
        End Try

        BCD2BIN = True

    End Function

    ''' <summary>
    ''' BCD => BIN 변환
    ''' </summary>
    Public Shared Function BCD2BIN(bcd As UInteger, ByRef bin As UInteger) As Boolean

        Dim i, value As Integer
        Dim retDouble As Double = 0

        For i = 0 To 7
            ' UInteger And Integer is evaluated in a wider type, so Option Strict needs the
            ' explicit CType back to Integer; the value is still 0 to 15.
            value = CType(bcd And &HF, Integer)
            '4비트추출
            If IsBCDDigit(value) Then
                '0~9이면
                retDouble += Math.Pow(10, i) * value
            Else
                '1010~1111이면
                Return False
            End If
            bcd = bcd >> 4
        Next

        Try
            bin = CType(retDouble, UInteger)
        Catch ex As Exception
            Return False
        End Try

        BCD2BIN = True

    End Function
    ''' <summary>
    ''' BCD Digit 체크
    ''' </summary>
    Private Shared Function IsBCDDigit(bcd As Integer) As Boolean

        ' Only 0 to 9 are valid BCD digits; &HA to &HF make every BCD2BIN overload return False.
        If 0 <= bcd AndAlso bcd <= 9 Then
            IsBCDDigit = True
        Else
            IsBCDDigit = False
        End If

    End Function
#End Region

#Region "BIN => BCD"
    ''' <summary>
    ''' BIN => BCD
    ''' </summary>
    Public Shared Function BIN2BCD(bin As Short, ByRef bcd As Short) As Boolean

        ' Takes decimal digits from the low end with Mod 10 and puts each in its own nibble,
        ' weighted by 16^i: 1234 gives 4 + 3*16 + 2*256 + 1*4096 = &H1234. A value still non-zero
        ' after four digits means bin exceeds 9999, and the call returns False. An input of 0
        ' stops after one pass with bcd 0.
        Dim i, digit, value As Integer
        Dim calc As Double = 0

        Try
            value = bin
            For i = 0 To 3
                digit = value Mod 10
                calc += Math.Pow(&H10, i) * digit
                ' Floor rounds toward minus infinity, so a negative value never reaches 0: -5
                ' gives digit -5 and then value -1, which stays -1. Every negative input therefore
                ' returns False.
                value = CType(Math.Floor(value / 10), Integer)
                If value = 0 Then
                    Exit For
                End If
            Next
            If value <> 0 Then
                '범위오버
                Return False
            End If
            ' Patterns above &H7FFF, such as &H9999 from 9999, do not fit in a Short as numbers.
            ' The pattern is therefore built as a UShort and reinterpreted with U2S, and 9999
            ' comes back as -26215.
            bcd = U2S(CType(calc, UShort))
        Catch ex As Exception
            Return False
        End Try

        BIN2BCD = True

    End Function

    ''' <summary>
    ''' BIN => BCD
    ''' </summary>
    Public Shared Function BIN2BCD(bin As UShort, ByRef bcd As UShort) As Boolean

        ' Uses the same digit loop as the Short overload: 10000 to 65535 have five digits and
        ' return False, and the largest accepted value, 9999, gives &H9999.
        Dim i, digit, value As Integer
        Dim calc As Double = 0

        Try
            value = bin
            For i = 0 To 3
                digit = value Mod 10
                calc += Math.Pow(&H10, i) * digit
                value = CType(Math.Floor(value / 10), Integer)
                If value = 0 Then
                    Exit For
                End If
            Next
            If value <> 0 Then
                '範囲オーバー
                Return False
            End If
            bcd = CType(calc, UShort)
        Catch ex As Exception
            Return False
        End Try

        BIN2BCD = True

    End Function

    ''' <summary>
    ''' BIN => BCD
    ''' </summary>
    Public Shared Function BIN2BCD(bin As Integer, ByRef bcd As Integer) As Boolean

        ' Accepts up to eight digits: 12345678 gives &H12345678, and 100000000 or more returns
        ' False. As in the Short overload, patterns above &H7FFFFFFF, such as &H99999999, go
        ' through UInteger and U2S and come back negative.
        Dim i, digit, value As Integer
        Dim calc As Double = 0

        Try
            value = bin
            For i = 0 To 7
                digit = value Mod 10
                calc += Math.Pow(&H10, i) * digit
                value = CType(Math.Floor(value / 10), Integer)
                If value = 0 Then
                    Exit For
                End If
            Next
            If value <> 0 Then
                '範囲オーバー
                Return False
            End If
            bcd = U2S(CType(calc, UInteger))
        Catch ex As Exception
            Return False
        End Try

        BIN2BCD = True

    End Function

    ''' <summary>
    ''' BIN => BCD
    ''' </summary>
    Public Shared Function BIN2BCD(bin As UInteger, ByRef bcd As UInteger) As Boolean

        Dim i As Integer
        Dim digit, value As UInteger
        Dim calc As Double = 0

        Try
            value = bin
            For i = 0 To 7
                digit = value Mod 10UI
                calc += Math.Pow(&H10, i) * digit
                ' value / 10 is a Double division that is floored and converted back. An input
                ' above 99999999 still has a remainder after eight digits, so it returns False.
                value = CType(Math.Floor(value / 10), UInteger)
                If value = 0 Then
                    Exit For
                End If
            Next
            If value <> 0 Then
                '範囲オーバー
                Return False
            End If
            bcd = CType(calc, UInteger)
        Catch ex As Exception
            Return False
        End Try

        BIN2BCD = True

    End Function

    ''' <summary>
    ''' BIN => BCD
    ''' </summary>
    Public Shared Function BIN2BCD(bin As Long, ByRef bcd As Long) As Boolean

        Dim i As Integer
        Dim digit, value As Long
        Dim calc As Double = 0

        Try
            value = bin
            ' The loop stops at eight digits, as in the UInteger overload, so only 0 to 99999999
            ' succeed. Negative inputs fail through Floor, as in the Short overload.
            For i = 0 To 7
                digit = value Mod 10
                calc += Math.Pow(&H10, i) * digit
                value = CType(Math.Floor(value / 10), Long)
                If value = 0 Then
                    Exit For
                End If
            Next
            If value <> 0 Then
                '範囲オーバー
                Return False
            End If
            ' The pattern is built as a UInteger and widens into the Long without changing value,
            ' so bcd is never negative.
            bcd = CType(calc, UInteger)
        Catch ex As Exception
            Return False
        End Try

        BIN2BCD = True

    End Function

    ''' <summary>
    ''' BIN => BCD
    ''' </summary>
    Public Shared Function BIN2BCD(bin As ULong, ByRef bcd As ULong) As Boolean

        Dim i As Integer
        Dim digit, value As ULong
        Dim calc As Double = 0

        Try
            value = bin
            For i = 0 To 7
                digit = value Mod 10UL
                calc += Math.Pow(&H10, i) * digit
                value = CType(Math.Floor(value / 10), ULong)
                If value = 0 Then
                    Exit For
                End If
            Next
            If value <> 0 Then
                '範囲オーバー
                Return False
            End If
            ' As in the Long overload, the UInteger pattern widens into the ULong output
            ' unchanged, so at most &H99999999 is returned.
            bcd = CType(calc, UInteger)
        Catch ex As Exception
            Return False
        End Try

        BIN2BCD = True

    End Function

#End Region

End Class
