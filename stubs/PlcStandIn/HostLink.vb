' Stand-in for the PLCs (not a PLC): answers Keyence KV host link commands (RDS, WRS, WR) from
' the device memory. Requests end in CR; replies end in CR LF.

Friend Class HostLink
    ' Longest first, so that "CTH5" is not read as "C" + "TH5".
    Private Shared ReadOnly Prefixes As String() = {"CTH", "CTC", "MR", "LR", "CR", "VB", "DM", "EM", "FM", "ZF", "TM", "TC", "TS",
                                                    "CC", "CS", "AT", "CM", "VM", "R", "B", "W", "Z", "T", "C"}

    ''' <summary>Splits "DM100" or "B12A" (hex for B, VB, W) into prefix and first point.</summary>
    ''' <remarks>Relays R, MR, LR, CR are channel*100+bit: one word a channel of 16 bits. Word
    ''' devices start at number*16. T, C, CTH and CTC keep their number.</remarks>
    Private Shared Function Parse(name As String, ByRef prefix As String, ByRef first As Integer, ByRef num As Integer) As Boolean
        For Each p As String In Prefixes
            If name.StartsWith(p) AndAlso name.Length > p.Length Then
                Dim hex As Boolean = (p = "B" OrElse p = "VB" OrElse p = "W")
                If Not Integer.TryParse(name.Substring(p.Length), If(hex, Globalization.NumberStyles.AllowHexSpecifier, Globalization.NumberStyles.None), Nothing, num) Then Return False
                prefix = p
                Select Case p
                    Case "R", "MR", "LR", "CR"
                        first = (num \ 100) * 16 + num Mod 100
                    Case "B", "VB"
                        first = num
                    Case Else
                        first = num * 16
                End Select
                Return True
            End If
        Next
        Return False
    End Function

    Public Shared Function Answer(req As Byte(), mem As DeviceMemory) As Byte()
        Dim f As String() = Text.Encoding.ASCII.GetString(req).TrimEnd(ChrW(13), ChrW(10)).Split(" "c)
        Dim reply As String
        Dim prefix As String = Nothing, first As Integer, num As Integer
        If f.Length < 3 OrElse Array.IndexOf({"RDS", "WRS", "WR"}, f(0)) < 0 Then
            reply = "E1"
        ElseIf Not Parse(f(1).Split("."c)(0), prefix, first, num) OrElse (f(0) <> "WR" AndAlso first \ 16 + CInt(f(2)) > &HFFFF) Then
            ' Unknown device, or numbers past the end of the device (65535 words).
            reply = "E0"
        Else
            Dim step16 As Integer = If(prefix = "T" OrElse prefix = "C" OrElse prefix = "CTH" OrElse prefix = "CTC", 1, 16)
            Select Case f(0)
                Case "RDS"
                    Dim fields As New List(Of String)
                    For k As Integer = 0 To CInt(f(2)) - 1
                        If step16 = 1 Then
                            ' Record: contact, current value, setting value.
                            fields.Add(If(mem.GetBit(prefix, num + k), "1", "0") & "," &
                                       mem.GetWord(prefix & "C", (num + k) * 16).ToString("X4") & "," &
                                       mem.GetWord(prefix & "S", (num + k) * 16).ToString("X4"))
                        Else
                            fields.Add(mem.GetWord(prefix, first + 16 * k).ToString("X4"))
                        End If
                    Next
                    reply = String.Join(" ", fields)
                Case "WRS"
                    ' T, C, CTH and CTC take the current value.
                    For k As Integer = 0 To CInt(f(2)) - 1
                        mem.SetWord(If(step16 = 1, prefix & "C", prefix), first + 16 * k, Convert.ToInt16(f(3 + k), 16))
                    Next
                    reply = "OK"
                Case Else
                    mem.SetBit(prefix, If(step16 = 1, num, first), f(2) = "1")
                    reply = "OK"
            End Select
        End If
        Return Text.Encoding.ASCII.GetBytes(reply & vbCrLf)
    End Function
End Class
