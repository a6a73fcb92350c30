' Stand-in for the PLCs (not a PLC): starts the device stand-in on 127.0.0.1 and runs until stopped.
' Arguments: [finsPort [hostLinkPort [mcPort]]] (defaults 9600, 8501, 5000).
Module Program
    Sub Main(args As String())
        Dim ports As Integer() = {9600, 8501, 5000}
        For i As Integer = 0 To Math.Min(args.Length, 3) - 1
            ports(i) = CInt(args(i))
        Next
        Dim standIn As New StandIn
        standIn.Start(ports(0), ports(1), ports(2))
        Console.WriteLine("PLC stand-in on 127.0.0.1 (TCP and UDP): FINS " & standIn.FinsPort &
                          ", KV host link " & standIn.HostLinkPort & ", MC 3E frame " & standIn.McPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
