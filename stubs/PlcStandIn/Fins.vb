' Stand-in for the PLCs (not a PLC): answers OMRON FINS frames (node exchange on TCP, 0101,
' 0102, 0104) from the device memory. Multi-byte fields are high byte first.

Friend Class Fins
    Private Shared ReadOnly WordAreas As New Dictionary(Of Integer, String)
    Private Shared ReadOnly BitAreas As New Dictionary(Of Integer, String)
    Private Shared ReadOnly Magic As Byte() = Text.Encoding.ASCII.GetBytes("FINS")
    Private Shared lastNode As Integer = 1

    Shared Sub New()
        Dim names As String() = {"CIO", "W", "H", "A"}
        For i As Integer = 0 To 3
            WordAreas(&HB0 + i) = names(i)
            BitAreas(&H30 + i) = names(i)
        Next
        WordAreas(&H82) = "D" : BitAreas(&H2) = "D"
        WordAreas(&H98) = "E" : BitAreas(&HA) = "E"
        For k As Integer = 0 To 15
            WordAreas(&HA0 + k) = "E" & k : BitAreas(&H20 + k) = "E" & k
        Next
        For k As Integer = 0 To 8
            WordAreas(&H60 + k) = "E" & (16 + k) : BitAreas(&HE0 + k) = "E" & (16 + k)
        Next
        ' Timers and counters share area 89; a counter address has bit 15 set.
        WordAreas(&H89) = "TN"
    End Sub

    Private Shared Function Get16(b As Byte(), i As Integer) As Integer
        Return b(i) * 256 + b(i + 1)
    End Function

    Private Shared Function BigEndian(v As Integer, n As Integer) As Byte()
        Dim r(n - 1) As Byte
        For i As Integer = 0 To n - 1
            r(i) = CByte((v >> (8 * (n - 1 - i))) And &HFF)
        Next
        Return r
    End Function

    ''' <summary>Word area name for an area code and address, or Nothing.</summary>
    Private Shared Function WordArea(code As Integer, ByRef addr As Integer) As String
        If Not WordAreas.ContainsKey(code) Then Return Nothing
        If code = &H89 AndAlso (addr And &H8000) <> 0 Then
            addr = addr And &H7FFF
            Return "CN"
        End If
        Return WordAreas(code)
    End Function

    Public Shared Function Answer(req As Byte(), tcp As Boolean, mem As DeviceMemory) As Byte()
        Dim h As Integer = 0
        If tcp Then
            If Get16(req, 10) = 0 Then
                ' Node address exchange: the client gets the next node 2..254, the server is 1.
                Dim node As Integer = Threading.Interlocked.Increment(lastNode)
                node = (node - 2) Mod 253 + 2
                Return Join(Magic, BigEndian(16, 4), BigEndian(1, 4), BigEndian(0, 4), BigEndian(node, 4), BigEndian(1, 4))
            End If
            h = 16
        End If
        Dim cmd As Integer = Get16(req, h + 10)
        Dim p As Integer = h + 12
        Dim endCode As Integer = 0
        Dim data As New List(Of Byte)
        Dim addr As Integer, area As String
        Select Case cmd
            Case &H101, &H102
                addr = Get16(req, p + 1)
                Dim count As Integer = Get16(req, p + 4)
                area = WordArea(req(p), addr)
                ' Only addresses past word 65535 are refused here, while a real PLC also refuses,
                ' with 1103, any address past the size of that area.
                If addr + count > &H10000 Then
                    endCode = &H1103                ' past the end of the area
                ElseIf area IsNot Nothing Then
                    For k As Integer = 0 To count - 1
                        If cmd = &H101 Then
                            data.AddRange(BigEndian(mem.GetWord(area, (addr + k) * 16), 2))
                        Else
                            mem.SetWord(area, (addr + k) * 16, Get16(req, p + 6 + 2 * k))
                        End If
                    Next
                ElseIf cmd = &H102 AndAlso BitAreas.ContainsKey(req(p)) Then
                    ' Bit area: one byte a bit (01 on, 00 off) from addr.bit on.
                    For k As Integer = 0 To count - 1
                        mem.SetBit(BitAreas(req(p)), addr * 16 + req(p + 3) + k, req(p + 6 + k) <> 0)
                    Next
                Else
                    ' A read (0101) with a bit area code ends with 1101 here, while a real PLC
                    ' answers it with one byte a bit.
                    endCode = &H1101
                End If
            Case &H104
                Do While p + 4 <= req.Length AndAlso endCode = 0
                    addr = Get16(req, p + 1)
                    area = WordArea(req(p), addr)
                    If area Is Nothing Then endCode = &H1101 : Exit Do
                    data.Add(req(p))
                    data.AddRange(BigEndian(mem.GetWord(area, addr * 16), 2))
                    p += 4
                Loop
            Case Else
                endCode = &H401
        End Select
        If endCode <> 0 Then data.Clear()
        ' Response: ICF C0, the addresses swapped back, SID and command echoed, end code, data.
        Dim f As Byte() = Join(New Byte() {&HC0, 0, 2, req(h + 6), req(h + 7), req(h + 8), req(h + 3), req(h + 4), req(h + 5), req(h + 9)},
                               BigEndian(cmd, 2), BigEndian(endCode, 2), data.ToArray())
        If Not tcp Then Return f
        Return Join(Magic, BigEndian(f.Length + 8, 4), BigEndian(2, 4), BigEndian(0, 4), f)
    End Function

    Private Shared Function Join(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(b) b).ToArray()
    End Function
End Class
