Imports Xunit

''' <summary>The checks, error codes and slips that the jobs rest on.</summary>
Public Class RuleTests
    Inherits StandInTest

    <Theory>
    <InlineData("fins")>
    <InlineData("hilink")>
    <InlineData("mckv")>
    <InlineData("slmp")>
    Public Sub EveryJobNeedsAnOpenLink(kind As String)
        Dim p As PLCComm = Create(kind)
        Dim d(0) As Short
        Dim dev As String = If(kind = "fins", "W1.01", If(kind = "slmp", "D1.1", "DM1.1"))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.ReadDeviceBlock("D1", 1, d))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.WriteDeviceBlock("D1", 1, d))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.SetBit(dev))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.ResetBit(dev))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.InverseBit(dev))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.ReadDeviceRandom({"D1"}, 1, d))
        Assert.Equal(PLCComm.RET_NOT_OPENED, p.WriteDeviceRandom({"D1"}, 1, d))
    End Sub

    <Theory>
    <InlineData("fins")>
    <InlineData("hilink")>
    <InlineData("mckv")>
    <InlineData("slmp")>
    Public Sub BadNamesSizesAndShortDataAreRefused(kind As String)
        Dim p As PLCComm = Open(kind)
        Dim d(1) As Short
        Assert.Equal(PLCComm.RET_INVALID_ARGUMENT, p.ReadDeviceBlock("Q1", 1, d))
        Assert.Equal(PLCComm.RET_INVALID_ARGUMENT, p.WriteDeviceBlock("D1", 0, d))
        Assert.Equal(PLCComm.RET_INVALID_ARGUMENT, p.ReadDeviceBlock("D1", 3, d))
        Assert.Equal(PLCComm.RET_INVALID_ARGUMENT, p.SetBit("Q1"))
        Assert.Equal(PLCComm.RET_INVALID_ARGUMENT, p.ReadDeviceRandom({"D1", "Q1"}, 2, d))
        Assert.Equal(PLCComm.RET_INVALID_ARGUMENT, p.WriteDeviceRandom({"D1"}, 2, d))
    End Sub

    ' Blocks take whole words; single bits take bit addresses. A word without a bit is refused by
    ' SetBit: FINS and host link as the wrong kind, the MC classes as an invalid argument.
    <Theory>
    <InlineData("fins", "D100.03", "D100", PLCComm.RET_DEVICE_CODE_ERROR)>
    <InlineData("hilink", "DM100.3", "T5", PLCComm.RET_DEVICE_CODE_ERROR)>
    <InlineData("mckv", "DM100.3", "DM100", PLCComm.RET_INVALID_ARGUMENT)>
    <InlineData("slmp", "D100.3", "D100", PLCComm.RET_INVALID_ARGUMENT)>
    Public Sub WrongDeviceKindIsRefused(kind As String, wordBit As String, notBit As String, setBitCode As Integer)
        Dim p As PLCComm = Open(kind)
        Dim d(0) As Short
        Assert.Equal(PLCComm.RET_DEVICE_CODE_ERROR, p.ReadDeviceBlock(wordBit, 1, d))
        Assert.Equal(PLCComm.RET_DEVICE_CODE_ERROR, p.WriteDeviceBlock(wordBit, 1, d))
        Assert.Equal(setBitCode, p.SetBit(notBit))
    End Sub

    ' Past the end of the device memory the device answers with its own code.
    <Theory>
    <InlineData("fins", False, False, "D65535", &H1103)>
    <InlineData("fins", True, False, "D65535", &H1103)>
    <InlineData("hilink", False, True, "DM65535", &HE0)>
    <InlineData("mckv", False, False, "DM16777215", &HC056)>
    <InlineData("slmp", True, True, "D16777215", &HC056)>
    Public Sub DeviceErrorCodeIsReturnedAsAPositiveNumber(kind As String, udp As Boolean, ascii As Boolean, device As String, code As Integer)
        Dim p As PLCComm = Open(kind, udp, ascii)
        Dim d(1) As Short
        Assert.Equal(code, p.ReadDeviceBlock(device, 2, d))
        Assert.Equal(code, p.WriteDeviceBlock(device, 2, d))
    End Sub

    ' A TCP port nobody listens on, or a UDP bind port that is taken, fails Open with its code.
    <Fact>
    Public Sub PortNobodyListensOnGivesConnectionTimeout()
        Dim p As PLCComm = Create("fins")
        p.PortNumber = FreePort()
        Assert.Equal(PLCComm.RET_CONNECTION_TIMEOUT, p.Open())
        Assert.False(p.IsOpened())
        Using taken As New Net.Sockets.UdpClient(0)
            p.IsUdp = True
            p.BindPort = CType(taken.Client.LocalEndPoint, Net.IPEndPoint).Port
            Assert.Equal(PLCComm.RET_CONNECTION_TIMEOUT, p.Open())
            Assert.False(p.IsOpened())
        End Using
    End Sub

    <Fact>
    Public Sub HostLinkRefusesBinary()
        Dim p As PLCComm = Create("hilink")
        p.IsAscii = False
        Assert.Equal(PLCComm.RET_PARAMETER_ERROR, p.Open())
        Assert.False(p.IsOpened())
    End Sub

    ' The MC relay R goes out as X in hex in ASCII frames too, EM as D past 100000 and ZR in hex,
    ' so both framings reach one point.
    <Theory>
    <InlineData("mckv", "R01003", "R01000", &H8)>
    <InlineData("mckv", "EM100.3", "EM100", &H8)>
    <InlineData("slmp", "ZR100.3", "ZR100", &H8)>
    <InlineData("slmp", "X1F", "X10", &H8000)>
    <InlineData("slmp", "D100.3", "D100", &H8)>
    Public Sub BinaryAndAsciiReachTheSamePoint(kind As String, device As String, word As String, mask As Integer)
        Assert.Equal(0, Open(kind, False, False).SetBit(device))
        Assert.Equal(mask, ReadWord(Open(kind, False, True), word))
    End Sub

    ' T, C and CTH answer records (contact, current value, setting value); CTHC is sent as CTH.
    <Fact>
    Public Sub HostLinkRecordDevicesGiveContactOrValue()
        Dim p As PLCComm = Open("hilink", True)
        Assert.Equal(0, p.WriteDeviceRandom({"TC5", "CTHC1", "TM10", "Z1"}, 4, {7S, 100S, -5S, 9S}))
        Dim d(6) As Short
        Assert.Equal(0, p.ReadDeviceRandom({"T5", "C3", "TC5", "CTH1", "CTHC1", "CTHS1", "TM10"}, 7, d))
        Assert.Equal(New Short() {0, 0, 7, 0, 100, 0, -5}, d)
        Assert.Equal(9, ReadWord(p, "Z1"))
    End Sub

    ' A relay block longer than one request continues at the next channel.
    <Fact>
    Public Sub HostLinkRelayBlockContinuesChannelByChannel()
        Dim p As PLCComm = Open("hilink")
        Assert.Equal(0, p.SetBit("R100003"))
        Dim d(1000) As Short
        Assert.Equal(0, p.ReadDeviceBlock("R00000", 1001, d))
        Assert.Equal(8, d(1000))
        d(1000) = 0
        d(999) = 5
        Assert.Equal(0, p.WriteDeviceBlock("R00000", 1001, d))
        Assert.Equal(0, ReadWord(p, "R100000"))
        Assert.Equal(5, ReadWord(p, "R99900"))
    End Sub
End Class
