' Converts between bytes, 16-bit words, 32-bit double words, Single and Double values by writing
' their bits into byte arrays with BitConverter and reading them back as another type, so these
' conversions reinterpret bits rather than change numeric value. Multi-part values are built and
' split low part first, in BitConverter's machine byte order. Character codes are packed two to a
' word and unpacked again, with a flag choosing which half of each word holds the first character.
' Binary integers are also converted to and from packed BCD, one decimal digit per four bits. The
' methods keep no state between calls, and the shared constructor registers code-page encodings
' before any member runs.
Imports System.BitConverter
Imports System.Text

''' <summary>
''' ComClass exposes the public methods to COM clients.
''' </summary>
<ComClass()>
Public Class DataConv2
    ''' <summary>
    ''' Chr and Asc map codes 128 to 255 through the current culture's code page, whose encoding
    ''' is only available once this provider is registered.
    ''' </summary>
    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Function Byte2Word(LoByte As Byte, HiByte As Byte) As Int16
        ' Byte 0 is the low byte on a little-endian host, so LoByte &H34 and HiByte &H12 give
        ' &H1234 (4660). A HiByte of &H80 or more gives a negative result.
        Return ToInt16(New Byte() {LoByte, HiByte}, 0)
    End Function

    Public Function Byte2DoubleWord(LLoByte As Byte, LHiByte As Byte, HLoByte As Byte, HHiByte As Byte) As Int32
        ' Bytes go from least to most significant, so &H78, &H56, &H34, &H12 yields &H12345678 on
        ' a little-endian host.
        Return ToInt32(New Byte() {LLoByte, LHiByte, HLoByte, HHiByte}, 0)
    End Function

    Public Function Byte2Single(LLoByte As Byte, LHiByte As Byte, HLoByte As Byte, HHiByte As Byte) As Single
        ' The four bytes are read as an IEEE 754 single's bit pattern, not converted numerically,
        ' so &H00, &H00, &H80, &H3F gives 1.0.
        Return ToSingle(New Byte() {LLoByte, LHiByte, HLoByte, HHiByte}, 0)
    End Function

    ''' <summary>
    ''' The Int16 is widened before masking, and &gt;&gt; is an arithmetic shift, so And &amp;HFF
    ''' removes the copied sign bits. For example, data -2 (&amp;HFFFE) gives LoByte 254 and HiByte
    ''' 255. Word2Ascii calls this overload because its byte buffer is Integer.
    ''' </summary>
    Public Sub Word2Byte(data As Int16, ByRef LoByte As Int32, ByRef HiByte As Int32)
        LoByte = data And &HFF
        HiByte = (data >> 8) And &HFF
    End Sub

    ''' <summary>
    ''' Same masking as the Integer overload, so each output stays between 0 and 255 even though
    ''' Int16 could hold negatives.
    ''' </summary>
    Public Sub Word2Byte(data As Int16, ByRef LoByte As Int16, ByRef HiByte As Int16)
        LoByte = data And &HFF
        HiByte = (data >> 8) And &HFF
    End Sub

    Public Sub Word2Byte(data As Int16, ByRef LoByte As Byte, ByRef HiByte As Byte)
        ' Unlike the two masking overloads, this one depends on GetBytes order, so index 0 is the
        ' low byte only on a little-endian host.
        Dim b() As Byte = GetBytes(data)

        LoByte = b(0)
        HiByte = b(1)
    End Sub

    ''' <summary>
    ''' LoWord fills bytes 0-1 and HiWord fills bytes 2-3, so &amp;H5678 and &amp;H1234 give
    ''' &amp;H12345678. A negative LoWord does not sign-extend into the high half.
    ''' </summary>
    Public Function Word2DoubleWord(LoWord As Int16, HiWord As Int16) As Int32
        Dim data(3) As Byte
        Dim LoB() As Byte = GetBytes(LoWord)
        Dim HiB() As Byte = GetBytes(HiWord)

        data(0) = LoB(0)
        data(1) = LoB(1)
        data(2) = HiB(0)
        data(3) = HiB(1)

        Return ToInt32(data, 0)
    End Function

    ''' <summary>
    ''' Uses the same layout as Word2DoubleWord but reads the bytes as a Single, so LoWord 0 and
    ''' HiWord &amp;H3F80 give 1.0.
    ''' </summary>
    Public Function Word2Single(LoWord As Int16, HiWord As Int16) As Single
        Dim data(3) As Byte
        Dim LoB() As Byte = GetBytes(LoWord)
        Dim HiB() As Byte = GetBytes(HiWord)

        data(0) = LoB(0)
        data(1) = LoB(1)
        data(2) = HiB(0)
        data(3) = HiB(1)

        Return ToSingle(data, 0)
    End Function

    ''' <summary>
    ''' The words fill the eight bytes from least significant (LLoWord) to most significant
    ''' (HHiWord), and the result is the Double with that bit pattern.
    ''' </summary>
    Public Function Word2Double(LLoWord As Int16, LHiWord As Int16, HLoWord As Int16, HHiWord As Int16) As Double
        Dim data(7) As Byte
        Dim LLoB() As Byte = GetBytes(LLoWord)
        Dim LHiB() As Byte = GetBytes(LHiWord)
        Dim HLoB() As Byte = GetBytes(HLoWord)
        Dim HHiB() As Byte = GetBytes(HHiWord)

        data(0) = LLoB(0)
        data(1) = LLoB(1)
        data(2) = LHiB(0)
        data(3) = LHiB(1)
        data(4) = HLoB(0)
        data(5) = HLoB(1)
        data(6) = HHiB(0)
        data(7) = HHiB(1)

        Return ToDouble(data, 0)
    End Function

    Public Function DoubleWord2Byte(data As Int32) As Byte()
        Return GetBytes(data)
    End Function

    Public Sub DoubleWord2Byte(data As Int32, ByRef LLoByte As Byte, ByRef LHiByte As Byte, ByRef HLoByte As Byte, ByRef HHiByte As Byte)
        Dim b() As Byte = GetBytes(data)

        LLoByte = b(0)
        LHiByte = b(1)
        HLoByte = b(2)
        HHiByte = b(3)
    End Sub

    ''' <summary>
    ''' Each output receives an unsigned byte value from 0 to 255, so the wider output types never
    ''' see negatives.
    ''' </summary>
    Public Sub DoubleWord2Byte(data As Int32, ByRef LLoByte As Int16, ByRef LHiByte As Int16, ByRef HLoByte As Int16, ByRef HHiByte As Int16)
        Dim b() As Byte = GetBytes(data)

        LLoByte = b(0)
        LHiByte = b(1)
        HLoByte = b(2)
        HHiByte = b(3)
    End Sub

    Public Sub DoubleWord2Byte(data As Int32, ByRef LLoByte As Int32, ByRef LHiByte As Int32, ByRef HLoByte As Int32, ByRef HHiByte As Int32)
        Dim b() As Byte = GetBytes(data)

        LLoByte = b(0)
        LHiByte = b(1)
        HLoByte = b(2)
        HHiByte = b(3)
    End Sub

    ''' <summary>
    ''' Bytes 0-1 and 2-3 are read back as signed words, so &amp;H12348000 gives LoWord -32768
    ''' (&amp;H8000) and HiWord &amp;H1234.
    ''' </summary>
    Public Sub DoubleWord2Word(data As Int32, ByRef LoWord As Int16, ByRef HiWord As Int16)
        Dim data2() As Byte = GetBytes(data)

        LoWord = ToInt16(data2, 0)
        HiWord = ToInt16(data2, 2)
    End Sub

    ''' <summary>
    ''' Splits the same way as the Int32 overload, which lets values above Int32.MaxValue be passed
    ''' without overflow.
    ''' </summary>
    Public Sub DoubleWord2Word(data As UInt32, ByRef LoWord As Int16, ByRef HiWord As Int16)
        Dim data2() As Byte = GetBytes(data)

        LoWord = ToInt16(data2, 0)
        HiWord = ToInt16(data2, 2)
    End Sub

    ''' <summary>
    ''' Reinterprets the integer's bits as a Single, so &amp;H3F800000 gives 1.0.
    ''' </summary>
    Public Function DoubleWord2Single(data As Int32) As Single
        Dim b() As Byte = GetBytes(data)
        Return ToSingle(b, 0)
    End Function

    ''' <summary>
    ''' LoDWord supplies the low four bytes and HiDWord the high four, so 0 and &amp;H3FF00000 give
    ''' 1.0.
    ''' </summary>
    Public Function DoubleWord2Double(LoDWord As Int32, HiDWord As Int32) As Double
        Dim data(7) As Byte
        Dim LoB() As Byte = GetBytes(LoDWord)
        Dim HiB() As Byte = GetBytes(HiDWord)

        data(0) = LoB(0)
        data(1) = LoB(1)
        data(2) = LoB(2)
        data(3) = LoB(3)
        data(4) = HiB(0)
        data(5) = HiB(1)
        data(6) = HiB(2)
        data(7) = HiB(3)

        Return ToDouble(data, 0)
    End Function

    Public Function Single2Byte(data As Single) As Byte()
        Return GetBytes(data)
    End Function

    Public Sub Single2Byte(data As Single, ByRef LLoByte As Byte, ByRef LHiByte As Byte, ByRef HLoByte As Byte, ByRef HHiByte As Byte)
        Dim b() As Byte = GetBytes(data)

        LLoByte = b(0)
        LHiByte = b(1)
        HLoByte = b(2)
        HHiByte = b(3)
    End Sub

    ''' <summary>
    ''' Splits the Single's bit pattern into halves, the inverse of Word2Single, so 1.0 gives LoWord
    ''' 0 and HiWord &amp;H3F80.
    ''' </summary>
    Public Sub Single2Word(data As Single, ByRef LoWord As Int16, ByRef HiWord As Int16)
        Dim b() As Byte = GetBytes(data)

        LoWord = ToInt16(b, 0)
        HiWord = ToInt16(b, 2)
    End Sub

    ''' <summary>
    ''' Returns the raw bit pattern, the inverse of DoubleWord2Single, so 1.0 gives &amp;H3F800000
    ''' (1065353216).
    ''' </summary>
    Public Function Single2DoubleWord(data As Single) As Int32
        Dim b() As Byte = GetBytes(data)
        Return ToInt32(b, 0)
    End Function

    Public Function Double2Byte(data As Double) As Byte()
        Return GetBytes(data)
    End Function

    Public Sub Double2Byte(data As Double, ByRef Byte0 As Byte, ByRef Byte1 As Byte, ByRef Byte2 As Byte, ByRef Byte3 As Byte, ByRef Byte4 As Byte, ByRef Byte5 As Byte, ByRef Byte6 As Byte, ByRef Byte7 As Byte)
        Dim b() As Byte = GetBytes(data)

        Byte0 = b(0)
        Byte1 = b(1)
        Byte2 = b(2)
        Byte3 = b(3)
        Byte4 = b(4)
        Byte5 = b(5)
        Byte6 = b(6)
        Byte7 = b(7)
    End Sub

    ''' <summary>
    ''' Words are read at offsets 0, 2, 4 and 6, the inverse of Word2Double, so 1.0 gives 0, 0, 0
    ''' and &amp;H3FF0.
    ''' </summary>
    Public Sub Double2Word(data As Double, ByRef LLoWord As Int16, ByRef LHiWord As Int16, ByRef HLoWord As Int16, ByRef HHiWord As Int16)
        Dim b() As Byte = GetBytes(data)

        LLoWord = ToInt16(b, 0)
        LHiWord = ToInt16(b, 2)
        HLoWord = ToInt16(b, 4)
        HHiWord = ToInt16(b, 6)
    End Sub

    ''' <summary>
    ''' The inverse of DoubleWord2Double, so 1.0 gives LoDWord 0 and HiDWord &amp;H3FF00000.
    ''' </summary>
    Public Sub Double2DoubleWord(data As Double, ByRef LoDWord As Int32, ByRef HiDWord As Int32)
        Dim b() As Byte = GetBytes(data)

        LoDWord = ToInt32(b, 0)
        HiDWord = ToInt32(b, 4)
    End Sub

    ''' <summary>
    ''' Reinterprets the two's complement bits rather than converting the number, so -1 gives 65535
    ''' and no overflow occurs. The Int32 and Int64 overloads work the same way at their widths.
    ''' </summary>
    Public Function S2U(data As Int16) As UInt16
        Return ToUInt16(GetBytes(data), 0)
    End Function

    Public Function S2U(data As Int32) As UInt32
        Return ToUInt32(GetBytes(data), 0)
    End Function

    Public Function S2U(data As Int64) As UInt64
        Return ToUInt64(GetBytes(data), 0)
    End Function

    ''' <summary>
    ''' The inverse of S2U, so 65535 gives -1 and 32768 gives -32768.
    ''' </summary>
    Public Function U2S(data As UInt16) As Int16
        Return ToInt16(GetBytes(data), 0)
    End Function

    Public Function U2S(data As UInt32) As Int32
        Return ToInt32(GetBytes(data), 0)
    End Function

    Public Function U2S(data As UInt64) As Int64
        Return ToInt64(GetBytes(data), 0)
    End Function

    ''' <summary>
    ''' Reads each word from StartIndex as two character codes, taking the high byte first when
    ''' fHiLo is True, and appends Chr of each. It stops at the first zero byte, after CharNum
    ''' characters, or at the array's end. Because the count starts at 1, the default -1 never
    ''' matches. For example, words &amp;H4241 and &amp;H0043 give "ABC" with fHiLo False, but "BA"
    ''' with fHiLo True.
    ''' </summary>
    Public Function Word2Ascii(data() As Int16, fHiLo As Boolean, Optional StartIndex As Integer = 0, Optional CharNum As Integer = -1) As String
        Dim i, j As Integer
        Dim btOrder(1), btW(1) As Integer
        Dim sbText As New StringBuilder(256)
        Dim lCharCount As Integer = 0

        If fHiLo Then
            btOrder(0) = 1 : btOrder(1) = 0
        Else
            btOrder(0) = 0 : btOrder(1) = 1
        End If

        'まず，Byteに分解
        For i = StartIndex To data.Length - 1
            'WordをHiLoの順に並び替えながら文字に変換
            Word2Byte(data(i), btW(0), btW(1))
            For j = 0 To 1
                If btW(btOrder(j)) = 0 Then Exit For
                ' Chr maps codes above 127 through the current code page, which is why the shared
                ' constructor registers code-page encodings.
                sbText.Append(Chr(btW(btOrder(j))))

                lCharCount += 1
                If lCharCount = CharNum Then Exit For
            Next
            ' j is still 0 or 1 only when the inner loop left early on a zero byte or the CharNum
            ' limit, so this also ends the outer loop. After a full word, j is 2.
            If j <= 1 Then Exit For
        Next

        ' An empty string is returned when nothing was read, which includes a StartIndex at or
        ' past the end of data.
        If lCharCount = 0 Then
            Return ""
        Else
            Return sbText.ToString(0, lCharCount)
        End If
    End Function

    ''' <summary>
    ''' Packs two character codes per word into the caller's preallocated data array, putting the
    ''' first of each pair in the high byte when fHiLo is True, and returns the number of words
    ''' written. For example, "ABC" with fHiLo False and MinCharNum 6 writes &amp;H4241, &amp;H0043
    ''' and 0, then returns 3. A code outside 0 to 255, or writing past the end of data, returns -1,
    ''' possibly after some words are already written.
    ''' </summary>
    Public Function Ascii2Word(AscString As String, fHiLo As Boolean, MinCharNum As Integer, ByRef data() As Int16) As Integer
        Dim i, iAsc, iIndex, iWN As Integer
        Dim iOrder(1) As Integer
        Dim btData(1) As Byte

        iIndex = 0 : iWN = 0

        If fHiLo Then
            iOrder(0) = 1 : iOrder(1) = 0
        Else
            iOrder(0) = 0 : iOrder(1) = 1
        End If

        Try
            For i = 0 To AscString.Length - 1
                ' Asc gives the code in the current code page, and values that do not fit one byte
                ' are rejected on the next line.
                iAsc = Asc(AscString.Substring(i, 1))

                If iAsc < 0 OrElse iAsc > 255 Then Return -1

                '配列にASCIIコード(16進数)をコピー
                If ((i And 1) = 0) Then
                    btData(iOrder(0)) = iAsc : iWN += 1
                Else
                    btData(iOrder(1)) = iAsc : iWN += 1
                    data(iIndex) = Byte2Word(btData(0), btData(1))
                    iIndex += 1
                    ' Clearing the pair leaves a zero partner byte if the string ends on an odd
                    ' character.
                    btData(0) = 0 : btData(1) = 0
                End If
            Next

            ' The condition is nonzero for odd lengths. iWN also counts the zero pad byte, so it
            ' always counts whole bytes.
            If (AscString.Length And 1) Then
                data(iIndex) = Byte2Word(btData(0), btData(1))
                iIndex += 1
                iWN += 1
            End If

            ' Each zero word counts as two bytes. When MinCharNum is at or below the bytes already
            ' written, no padding is added.
            While MinCharNum > iWN
                data(iIndex) = 0
                iIndex += 1
                iWN += 2
            End While
        Catch ex As Exception
            ' This covers an index past the end of data and a Nothing AscString.
            Return -1
        End Try

        Return iIndex
    End Function

    ''' <summary>
    ''' Reads the nibbles from least significant upward as decimal digits, so &amp;H1234 gives 1234.
    ''' Any nibble above 9 returns False at once and leaves bin unchanged. The sign bit is just part
    ''' of the top nibble, so &amp;H9999 gives 9999.
    ''' </summary>
    Public Function BCD2BIN(bcd As Short, ByRef bin As Short) As Boolean
        Dim i, dgt As Integer, d As Double = 0

        For i = 0 To 3
            dgt = bcd And &HFS
            If IsBCDDigit(dgt) Then
                d += 10 ^ i * dgt
            Else
                Return False
            End If
            bcd >>= 4
        Next

        Try
            ' The Double-to-Short conversion is inside the Try, so a result outside the target
            ' range returns False instead of throwing.
            bin = d
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Function BCD2BIN(bcd As UShort, ByRef bin As UShort) As Boolean
        Dim i, dgt As Integer, d As Double = 0

        For i = 0 To 3
            dgt = bcd And &HFUS
            If IsBCDDigit(dgt) Then
                d += 10 ^ i * dgt
            Else
                Return False
            End If
            bcd >>= 4
        Next

        Try
            bin = d
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Reads eight nibbles, so the largest accepted BCD pattern, &amp;H99999999, gives 99999999.
    ''' </summary>
    Public Function BCD2BIN(bcd As Integer, ByRef bin As Integer) As Boolean
        Dim i, dgt As Integer, d As Double = 0

        For i = 0 To 7
            dgt = bcd And &HFI
            If IsBCDDigit(dgt) Then
                d += 10 ^ i * dgt
            Else
                Return False
            End If
            bcd >>= 4
        Next

        Try
            bin = d
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Function BCD2BIN(bcd As UInteger, ByRef bin As UInteger) As Boolean
        Dim i As Integer, dgt As Integer, d As Double = 0

        For i = 0 To 7
            dgt = bcd And &HFUI
            If IsBCDDigit(dgt) Then
                d += 10 ^ i * dgt
            Else
                Return False
            End If
            bcd >>= 4
        Next

        Try
            bin = d
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' 16進数字が10進数字かどうかを確認します。
    ''' </summary>
    ''' <param name="bcd"></param>
    ''' <returns>10進数字の場合True、そうでない場合False</returns>
    ''' <remarks></remarks>
    Private Function IsBCDDigit(bcd As Integer) As Boolean
        If bcd >= 0 AndAlso bcd <= 9 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Takes decimal digits from the least significant end and puts digit i in nibble i, so 1234
    ''' gives &amp;H1234 (4660). A fifth digit leaves b nonzero and returns False. Negative input
    ''' also returns False, because Mod yields negative digits and Math.Floor of a negative quotient
    ''' never reaches zero.
    ''' </summary>
    Public Function BIN2BCD(bin As Short, ByRef bcd As Short) As Boolean
        Dim i, dgt, b As Integer, d As Double = 0

        Try
            b = bin

            For i = 0 To 3
                dgt = b Mod 10
                d += 16 ^ i * dgt

                b = Math.Floor(b / 10)
                If b = 0 Then Exit For
            Next

            If b <> 0 Then Return False
            ' A four-digit result can reach &H9999 (39321), which is above Short's range, so it is
            ' formed as UInt16 and passed to DataConv.U2S for the Short result.
            bcd = DataConv.U2S(CType(d, UInt16))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Uses the same digit loop without a sign, so 9999 gives &amp;H9999 and 10000 returns False.
    ''' </summary>
    Public Function BIN2BCD(bin As UShort, ByRef bcd As UShort) As Boolean
        Dim i, dgt, b As Integer, d As Double

        Try
            d = 0 : b = bin
            For i = 0 To 3
                dgt = b Mod 10
                d += 16 ^ i * dgt

                b = Math.Floor(b / 10)
                If b = 0 Then Exit For
            Next

            If b <> 0 Then Return False
            bcd = CType(d, UInt16)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Eight digits fit in 32 bits, but the pattern for 99999999 exceeds Int32's range, so it is
    ''' formed as UInt32 and passed to DataConv.U2S.
    ''' </summary>
    Public Function BIN2BCD(bin As Integer, ByRef bcd As Integer) As Boolean
        Dim i, dgt, b As Integer, d As Double = 0

        Try
            b = bin

            For i = 0 To 7
                dgt = b Mod 10
                d += 16 ^ i * dgt

                b = Math.Floor(b / 10)
                If b = 0 Then Exit For
            Next

            If b <> 0 Then Return False

            bcd = DataConv.U2S(CType(d, UInt32))
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Any input above 99999999 leaves b nonzero after the eight-digit loop and returns False.
    ''' </summary>
    Public Function BIN2BCD(bin As UInteger, ByRef bcd As UInteger) As Boolean
        Dim i As Integer, dgt, b As UInteger, d As Double

        Try
            d = 0 : b = bin
            For i = 0 To 7
                dgt = b Mod 10
                d += 16 ^ i * dgt

                b = Math.Floor(b / 10)
                If b = 0 Then Exit For
            Next

            If b <> 0 Then Return False
            bcd = CType(d, UInt32)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Limited to eight digits like the 32-bit overloads, so values above 99999999 return False.
    ''' Negative input returns False for the same reason as in the Short overload.
    ''' </summary>
    Public Function BIN2BCD(bin As Long, ByRef bcd As Long) As Boolean
        Dim i As Integer, dgt, b As Long, d As Double

        Try
            d = 0 : b = bin
            For i = 0 To 7
                dgt = b Mod 10
                d += 16 ^ i * dgt

                b = Math.Floor(b / 10)
                If b = 0 Then Exit For
            Next

            If b <> 0 Then Return False
            bcd = CType(d, UInt32)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Function BIN2BCD(bin As ULong, ByRef bcd As ULong) As Boolean
        Dim i As Integer, dgt, b As ULong, d As Double

        Try
            d = 0 : b = bin
            For i = 0 To 7
                dgt = b Mod 10
                d += 16 ^ i * dgt

                b = Math.Floor(b / 10)
                If b = 0 Then Exit For
            Next

            If b <> 0 Then Return False
            bcd = CType(d, UInt32)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
End Class
