' Writes three words at the data memory, reads them back, sets and reads a bit.
' Usage: dotnet run --project example -- fins|hilink|mckv|slmp host port [udp] [ascii]
Imports PLCCommLib

Module Program
    Function Main(args As String()) As Integer
        ' Protocol, host and port are required; too few arguments or an unknown protocol exit with
        ' 2, and a failed Open exits with 1.
        If args.Length < 3 Then
            Console.WriteLine("usage: fins|hilink|mckv|slmp host port [udp] [ascii]")
            Return 2
        End If
        Dim plc As PLCComm
        ' These names suit fins and slmp. The hilink and mckv cases swap in DM and MR names, and
        ' slmp takes M100 as its bit.
        Dim dm As String = "D100", bit As String = "D200.3"
        Select Case args(0).ToLower()
            Case "fins" : plc = New PLC_Fins()
            Case "hilink" : plc = New PLC_HiLink() : dm = "DM100" : bit = "MR1015"
            Case "mckv" : plc = New PLC_MCKV() : dm = "DM100" : bit = "MR1015"
            Case "slmp" : plc = New PLC_SLMP() : bit = "M100"
            Case Else
                Console.WriteLine("unknown protocol: " & args(0))
                Return 2
        End Select
        plc.IPAddress = args(1)
        plc.PortNumber = CInt(args(2))
        ' Contains searches the whole args array, so udp and ascii may come in either order.
        ' IsAscii is only ever set, so without ascii the class keeps its own default.
        plc.IsUdp = args.Contains("udp")
        If args.Contains("ascii") Then plc.IsAscii = True

        Dim ret As Integer = plc.Open()
        Console.WriteLine("Open: " & ret)
        ' Nothing is written or read unless Open returned 0, and Close is reached only on this
        ' path.
        If ret <> 0 Then Return 1
        Dim written As Short() = {1, 2, 3}
        Console.WriteLine("WriteDeviceBlock " & dm & " = 1 2 3: " & plc.WriteDeviceBlock(dm, 3, written))
        Dim read(2) As Short
        ret = plc.ReadDeviceBlock(dm, 3, read)
        Console.WriteLine("ReadDeviceBlock " & dm & ": " & ret & " -> " & String.Join(" ", read))
        Console.WriteLine("SetBit " & bit & ": " & plc.SetBit(bit))
        ' The name returned by AdjustWordDevice is read as one word and printed as four hex
        ' digits, so the bit just set shows up within it.
        Dim word As String = plc.AdjustWordDevice(bit)
        Dim w(0) As Short
        ret = plc.ReadDeviceBlock(word, 1, w)
        Console.WriteLine("ReadDeviceBlock " & word & ": " & ret & " -> " & w(0).ToString("X4"))
        plc.Close()
        Return 0
    End Function
End Module
