' Stand-in for the PLCs (not a PLC): answers MC protocol 3E frames, binary or ASCII, with batch
' read (0401) and batch write (1401) in word units (subcommand 0000 Q/L field, 0002 iQ-R field)
' and bit units for writes (0001, 0003), over one device memory.

Friend Class Mc
    Private Shared ReadOnly Codes As New Dictionary(Of String, Integer) From {
        {"SM", &H91}, {"SD", &HA9}, {"X", &H9C}, {"Y", &H9D}, {"M", &H90}, {"L", &H92}, {"F", &H93}, {"V", &H94},
        {"B", &HA0}, {"D", &HA8}, {"W", &HB4}, {"TS", &HC1}, {"TC", &HC0}, {"TN", &HC2}, {"LTS", &H51}, {"LTC", &H50},
        {"LTN", &H52}, {"STS", &HC7}, {"STC", &HC6}, {"STN", &HC8}, {"LSTS", &H59}, {"LSTC", &H58}, {"LSTN", &H5A},
        {"CS", &HC4}, {"CC", &HC3}, {"CN", &HC5}, {"LCS", &H55}, {"LCC", &H54}, {"LCN", &H56}, {"SB", &HA1},
        {"SW", &HB5}, {"S", &H98}, {"DX", &HA2}, {"DY", &HA3}, {"Z", &HCC}, {"LZ", &H62}, {"R", &HAF}, {"ZR", &HB0},
        {"RD", &H2C}}
    Private Shared ReadOnly BitDevices As String() = {"SM", "X", "Y", "M", "L", "F", "V", "B", "TS", "TC", "LTS", "LTC",
        "STS", "STC", "LSTS", "LSTC", "CS", "CC", "LCS", "LCC", "SB", "S", "DX", "DY"}
    ' In ASCII frames these are numbered in hex, all others in decimal.
    Private Shared ReadOnly HexDevices As String() = {"X", "Y", "B", "W", "SB", "SW", "DX", "DY", "ZR"}

    Private Ascii As Boolean
    Private Req As Byte()
    Private Pos As Integer

    ''' <summary>Reads the next field of n bytes (binary, little-endian) or n*2 hex characters.</summary>
    Private Function Field(n As Integer) As Integer
        Dim v As Integer
        If Ascii Then
            v = Convert.ToInt32(Text.Encoding.ASCII.GetString(Req, Pos, 2 * n), 16)
            Pos += 2 * n
        Else
            For i As Integer = n - 1 To 0 Step -1
                v = v * 256 + Req(Pos + i)
            Next
            Pos += n
        End If
        Return v
    End Function

    Private Function Chars(n As Integer) As String
        Pos += n
        Return Text.Encoding.ASCII.GetString(Req, Pos - n, n)
    End Function

    Public Shared Function Answer(req As Byte(), mem As DeviceMemory) As Byte()
        Return New Mc With {.Req = req, .Ascii = req(0) <> &H50}.Reply(mem)
    End Function

    Private Function Reply(mem As DeviceMemory) As Byte()
        ' The route (network, PC, I/O, station) is echoed as it came.
        Dim route As String = ""
        Dim routeBytes As Byte() = Req.Skip(2).Take(5).ToArray()
        Pos = 7
        If Ascii Then
            Pos = 4
            route = Chars(10)
        End If
        Field(2) : Field(2)                        ' length, monitoring timer
        Dim cmd As Integer = Field(2), subcmd As Integer = Field(2)
        Dim endCode As Integer = 0
        Dim data As New List(Of Byte)
        If (cmd = &H401 OrElse cmd = &H1401) AndAlso subcmd <= 3 Then
            Dim iqr As Boolean = subcmd >= 2, bitUnits As Boolean = (subcmd And 1) = 1
            Dim area As String, num As Integer
            If Ascii Then
                area = Chars(If(iqr, 4, 2)).TrimEnd("*"c)
                Dim digits As String = Chars(If(iqr, 8, 6))
                num = If(HexDevices.Contains(area), Convert.ToInt32(digits, 16), CInt(digits))
            Else
                num = Field(If(iqr, 4, 3))
                Dim code As Integer = Field(If(iqr, 2, 1))
                area = Codes.FirstOrDefault(Function(c) c.Value = code).Key
            End If
            Dim count As Integer = Field(2)
            Dim isBit As Boolean = BitDevices.Contains(area)
            ' Unknown device, bit units on a word device, or points past the 24-bit device range.
            If area Is Nothing OrElse Not Codes.ContainsKey(area) OrElse (bitUnits AndAlso Not isBit) OrElse
               num + count * If(isBit AndAlso Not bitUnits, 16, 1) > &H1000000 Then
                endCode = &HC056
            ElseIf bitUnits AndAlso cmd = &H401 Then
                endCode = &HC059
            Else
                For k As Integer = 0 To count - 1
                    Dim first As Integer = If(isBit, num + 16 * k, (num + k) * 16)
                    If bitUnits Then
                        ' ASCII: one character a point; binary: two points a byte, high nibble first.
                        mem.SetBit(area, num + k, If(Ascii, Req(Pos + k) = AscW("1"c), ((Req(Pos + k \ 2) >> If(k Mod 2 = 0, 4, 0)) And 1) = 1))
                    ElseIf cmd = &H1401 Then
                        mem.SetWord(area, first, Field(2))
                    Else
                        Dim w As Integer = mem.GetWord(area, first) And &HFFFF
                        data.AddRange(If(Ascii, Text.Encoding.ASCII.GetBytes(w.ToString("X4")), BitConverter.GetBytes(CUShort(w))))
                    End If
                Next
            End If
        Else
            endCode = &HC059
        End If
        If endCode <> 0 Then
            ' Error information: the route, command and subcommand of the request.
            data.AddRange(If(Ascii, Text.Encoding.ASCII.GetBytes(route & cmd.ToString("X4") & subcmd.ToString("X4")),
                             routeBytes.Concat(BitConverter.GetBytes(CUShort(cmd))).Concat(BitConverter.GetBytes(CUShort(subcmd)))))
        End If
        If Ascii Then
            Return Text.Encoding.ASCII.GetBytes("D000" & route & (4 + data.Count).ToString("X4") & endCode.ToString("X4")).Concat(data).ToArray()
        End If
        Return New Byte() {&HD0, 0}.Concat(routeBytes).Concat(BitConverter.GetBytes(CUShort(2 + data.Count))).
            Concat(BitConverter.GetBytes(CUShort(endCode))).Concat(data).ToArray()
    End Function
End Class
