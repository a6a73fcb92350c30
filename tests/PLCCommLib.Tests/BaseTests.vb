Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>What PLCComm gives every class: the log, the processing time and the route.</summary>
Public Class BaseTests
    Inherits StandInTest

    <Fact>
    Public Sub FinsTcpLogShowsOpenNodeExchangeFramesAndClose()
        Dim p As PLCComm = Create("fins")
        Dim d(0) As Short
        Dim lines As String() = LogOf(p, Sub()
                                             Assert.Equal(0, p.Open())
                                             Assert.Equal(0, p.ReadDeviceBlock("D0", 1, d))
                                             p.Close()
                                         End Sub)
        ' Six lines are expected: open, the node exchange request and its reply, the read frame
        ' and its reply, and close.
        Assert.Equal(6, lines.Length)
        Assert.EndsWith("Conn: Connection Opened.", lines(0))
        ' This is the node address request: FINS, length 12, command 0, error 0, and a client node
        ' of 0, which asks the server to assign one.
        Assert.EndsWith("Send: 46 49 4E 53 00 00 00 0C 00 00 00 00 00 00 00 00 00 00 00 00 (20byte)", lines(1))
        Assert.Contains("Recv: 46 49 4E 53 00 00 00 10 00 00 00 01 00 00 00 00 00 00 00 ", lines(2))
        ' The node the exchange assigned is the source node (SA1) of every later frame.
        Dim node As String = lines(2).Substring(lines(2).IndexOf("Recv: ") + 6 + 19 * 3, 2)
        ' Length 1A (26) is the 8 bytes of command and error fields plus 18 FINS bytes. Those 18
        ' are 10 header bytes, command 0101, area 82, address 0000 bit 00, and count 0001.
        Assert.Contains("Send: 46 49 4E 53 00 00 00 1A 00 00 00 02 00 00 00 00 80 00 02 00 00 00 00 " & node & " 00 00 01 01 82 00 00 00 00 01 (34byte)", lines(3))
        ' The reply is 32 bytes: a 16-byte FINS/TCP header, 10 header bytes, command, end code and
        ' one data word.
        Assert.Contains("(32byte)", lines(4))
        Assert.EndsWith("Conn: Connection Closed.", lines(5))
    End Sub

    <Fact>
    Public Sub AsciiLogShowsControlCharacters()
        Dim p As PLCComm = Open("hilink")
        Dim d(0) As Short
        Dim lines As String() = LogOf(p, Sub() p.ReadDeviceBlock("DM0", 1, d))
        ' "RDS DM0.H 1" is 11 bytes, and CR makes 12. The log names CR and LF, so the 6-byte reply
        ' is 0000 CR LF.
        Assert.EndsWith("Send: RDS DM0.H 1[CR] (12byte)", lines(0))
        Assert.EndsWith("Recv: 0000[CR][LF] (6byte)", lines(1))
    End Sub

    ' A peer that takes the request and never answers: each job times out and reports the time.
    <Theory>
    <InlineData("fins", "read")>
    <InlineData("fins", "random")>
    <InlineData("fins", "bit")>
    <InlineData("hilink", "read")>
    <InlineData("hilink", "random")>
    <InlineData("mckv", "read")>
    <InlineData("mckv", "random")>
    <InlineData("slmp", "read")>
    <InlineData("slmp", "bit")>
    Public Sub ProcessingTimeIsSetWhenNoReplyComes(kind As String, job As String)
        ' A bound UDP socket that nothing reads stands in for a PLC that never answers.
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim p As PLCComm = Create(kind, True, kind = "hilink")
            p.PortNumber = CType(silent.Client.LocalEndPoint, IPEndPoint).Port
            p.Timeout = 300
            Assert.Equal(0, p.Open())
            Dim d(0) As Short
            Dim ret As Integer
            Select Case job
                Case "read" : ret = p.ReadDeviceBlock("D100", 1, d)
                Case "random" : ret = p.WriteDeviceRandom({"D100"}, 1, d)
                Case Else : ret = p.SetBit(If(kind = "fins", "W1.01", "M1"))
            End Select
            Assert.Equal(PLCComm.RET_COMMUNICATION_TIMEOUT, ret)
            ' With a 300 ms timeout, the range allows the measured time to come in up to 50 ms
            ' short of the timeout.
            Assert.InRange(p.GetLastProcessingTime(), 250, 5000)
        End Using
    End Sub

    ''' <summary>
    ''' In the SLMP frame, I/O 3E0 goes low byte first as E0 03 and timer 10 as 10 00. Its length 0E
    ''' (14) is timer 2, command 2, subcommand 0002 (2), a 4-byte number, a 2-byte code and count 2.
    ''' In the ASCII frame, 0018 (24 characters) is 4 each for timer, command and subcommand, then
    ''' D*, 000000 and a 4-character count.
    ''' </summary>
    <Theory>
    <InlineData("fins", False, "Send: 80 00 02 01 02 03 00 FE 00 00 01 01 ")>
    <InlineData("slmp", False, "Send: 50 00 01 02 E0 03 04 0E 00 10 00 01 04 02 00 ")>
    <InlineData("mckv", True, "Send: 5000010203E0040018001004010000D*000000")>
    Public Sub RouteSettingsReachTheFrames(kind As String, ascii As Boolean, frame As String)
        Dim p As PLCComm = Create(kind, True, ascii)
        p.DNA = 1 : p.DA1 = 2 : p.DA2 = 3
        p.NetworkNumber = 1 : p.PCNumber = 2 : p.ReqUnitIONumber = &H3E0 : p.ReqUnitStnNumber = 4 : p.CPUCheckTime = &H10
        Dim d(0) As Short
        Dim lines As String() = LogOf(p, Sub()
                                             Assert.Equal(0, p.Open())
                                             Assert.Equal(0, p.ReadDeviceBlock("D0", 1, d))
                                         End Sub)
        Assert.Contains(frame, lines(1))
    End Sub
End Class
