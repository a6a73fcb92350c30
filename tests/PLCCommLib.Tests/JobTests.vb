Imports Xunit

''' <summary>The jobs of each PLC class against the device stand-in.</summary>
Public Class JobTests
    Inherits StandInTest

    ' One row a path of Open: FINS/TCP with the node exchange, UDP, host link, the MC classes.
    <Theory>
    <InlineData("fins", False)>
    <InlineData("fins", True)>
    <InlineData("hilink", False)>
    <InlineData("mckv", False)>
    Public Sub OpenAndCloseTheLink(kind As String, udp As Boolean)
        Dim p As PLCComm = Create(kind, udp)
        Assert.Equal(0, p.Open())
        Assert.True(p.IsOpened())
        Assert.Equal(0, p.Close())
        Assert.False(p.IsOpened())
    End Sub

    ''' <summary>
    ''' Each row writes three words from one start address and reads them back. The -3 checks that a
    ''' negative Short comes back as the same word in both binary and ASCII framing.
    ''' </summary>
    <Theory>
    <InlineData("fins", False, False, "D100")>
    <InlineData("fins", True, False, "W20")>
    <InlineData("hilink", False, True, "DM100")>
    <InlineData("hilink", True, True, "W1A")>
    <InlineData("mckv", False, False, "DM100")>
    <InlineData("mckv", True, True, "EM100")>
    <InlineData("slmp", False, False, "D100")>
    <InlineData("slmp", True, True, "ZR100")>
    Public Sub WriteBlockThenReadItBack(kind As String, udp As Boolean, ascii As Boolean, device As String)
        Dim p As PLCComm = Open(kind, udp, ascii)
        Dim written As Short() = {1, 2, -3}
        Assert.Equal(0, p.WriteDeviceBlock(device, 3, written))
        ' read(2) has three elements, which matches the count of 3. An array shorter than the
        ' count is refused, so its length must keep pace with the count.
        Dim read(2) As Short
        Assert.Equal(0, p.ReadDeviceBlock(device, 3, read))
        ' Assert.Equal on arrays compares element by element, so both the order and the length of
        ' the words count.
        Assert.Equal(written, read)
    End Sub

    ' Past the per-request limit: FINS 999/996 words, host link 1000 values, MC 960 words; on bit
    ' devices each word is 16 points.
    <Theory>
    <InlineData("fins", False, False, "D0", 2500)>
    <InlineData("hilink", False, True, "DM0", 2500)>
    <InlineData("hilink", True, True, "DM10", 1000)>
    <InlineData("hilink", False, True, "B0", 1001)>
    <InlineData("mckv", False, True, "DM0", 2000)>
    <InlineData("mckv", False, False, "MR0", 1000)>
    <InlineData("slmp", False, False, "D0", 2000)>
    <InlineData("slmp", True, True, "B0", 1000)>
    Public Sub BlocksPastTheRequestLimitAreSplit(kind As String, udp As Boolean, ascii As Boolean, device As String, size As Integer)
        Dim p As PLCComm = Open(kind, udp, ascii)
        ' Values step by 13 from -9000: index 0 gives -9000 and index 2499 gives 2499 * 13 - 9000
        ' = 23487, which still fits a Short. No two words are equal, so a chunk that is dropped,
        ' repeated or shifted changes some element.
        Dim written As Short() = Enumerable.Range(0, size).Select(Function(i) CShort(i * 13 - 9000)).ToArray()
        Assert.Equal(0, p.WriteDeviceBlock(device, size, written))
        ' VB array bounds are upper indices, so read(size - 1) holds exactly size words.
        Dim read(size - 1) As Short
        ' The read is split by the same limits as the write. A matching pair of offsets could
        ' still pass here, which is why the last word is checked again below on its own.
        Assert.Equal(0, p.ReadDeviceBlock(device, size, read))
        Assert.Equal(written, read)
        ' The last word stands where a single request puts it.
        Assert.Equal(written(size - 1) And &HFFFF, ReadWord(p, p.RemakeDeviceWord(device, size - 1)))
    End Sub

    ''' <summary>
    ''' Each row gives a bit address, the word that holds it and that bit's mask. fins W10.03 is bit
    ''' 3 of W10, hence &amp;H8. slmp M100 in the word starting at M96 is bit 100 - 96 = 4, hence
    ''' &amp;H10. X1F in X10 is bit &amp;H1F - &amp;H10 = 15, hence &amp;H8000.
    ''' </summary>
    <Theory>
    <InlineData("fins", False, False, "W10.03", "W10", &H8)>
    <InlineData("fins", True, False, "D200.15", "D200", &H8000)>
    <InlineData("hilink", False, True, "MR1015", "MR01000", &H8000)>
    <InlineData("hilink", True, True, "B12A", "B120", &H400)>
    <InlineData("hilink", False, True, "DM100.3", "DM100", &H8)>
    <InlineData("mckv", False, False, "MR1015", "MR01000", &H8000)>
    <InlineData("mckv", True, True, "R01003", "R01000", &H8)>
    <InlineData("mckv", False, True, "DM200.3", "DM200", &H8)>
    <InlineData("slmp", False, False, "M100", "M96", &H10)>
    <InlineData("slmp", True, True, "X1F", "X10", &H8000)>
    <InlineData("slmp", False, True, "D200.3", "D200", &H8)>
    <InlineData("slmp", True, False, "RD0.1", "RD0", &H2)>
    <InlineData("slmp", False, False, "LSTS3", "LSTS0", &H8)>
    Public Sub SetInverseAndResetChangeExactlyThatPoint(kind As String, udp As Boolean, ascii As Boolean, device As String, word As String, mask As Integer)
        Dim p As PLCComm = Open(kind, udp, ascii)
        ' Every other bit of the word is set and must stay set.
        Dim others As Integer = Not mask And &H7FFF
        ' Masking with &H7FFF keeps bit 15 out of others, so CShort cannot overflow. When mask is
        ' &H8000, others is &H7FFF.
        Assert.Equal(0, p.WriteDeviceBlock(word, 1, {CShort(others)}))
        ' The expected word is others with only the mask added, so any stray change to another bit
        ' fails.
        Assert.Equal(0, p.SetBit(device))
        Assert.Equal(others Or mask, ReadWord(p, word))
        ' InverseBit runs twice to show that it toggles both ways: first clearing the point, then
        ' setting it again.
        Assert.Equal(0, p.InverseBit(device))
        Assert.Equal(others, ReadWord(p, word))
        Assert.Equal(0, p.InverseBit(device))
        Assert.Equal(others Or mask, ReadWord(p, word))
        ' ResetBit after a set brings the word back to others, so the cycle ends where it began.
        Assert.Equal(0, p.ResetBit(device))
        Assert.Equal(others, ReadWord(p, word))
    End Sub

    ' DM100 and EM100 share a row: EM goes out as D past 100000, never onto DM.
    <Theory>
    <InlineData("fins", False, False, "D100", "H5", "TN3")>
    <InlineData("fins", True, False, "TN7", "CN7", "E3_100")>
    <InlineData("hilink", False, True, "DM100", "W1F", "TC5")>
    <InlineData("mckv", False, False, "DM100", "W1F", "TC5")>
    <InlineData("mckv", True, True, "DM100", "EM100", "CC5")>
    <InlineData("slmp", False, False, "D100", "W1A", "ZR100")>
    <InlineData("slmp", True, True, "D100", "W1A", "ZR100")>
    Public Sub WriteRandomThenReadItBack(kind As String, udp As Boolean, ascii As Boolean, d1 As String, d2 As String, d3 As String)
        Dim p As PLCComm = Open(kind, udp, ascii)
        ' The three names may be of different kinds, such as a data word, a relay word and a timer
        ' or counter, so one random request mixes device codes.
        Dim devices As String() = {d1, d2, d3}
        Dim written As Short() = {11, -2, 333}
        Assert.Equal(0, p.WriteDeviceRandom(devices, 3, written))
        Dim read(2) As Short
        Assert.Equal(0, p.ReadDeviceRandom(devices, 3, read))
        Assert.Equal(written, read)
        ' Reading d3 alone by block shows that the random write reached the point a block request
        ' addresses. Random read mirroring random write would not show this.
        Assert.Equal(333, ReadWord(p, d3))
    End Sub

    ''' <summary>
    ''' count is the catalogue size expected for each class. Checking it against the count of
    ''' distinct Names makes any repeated entry fail.
    ''' </summary>
    <Theory>
    <InlineData("fins", 35)>
    <InlineData("hilink", 28)>
    <InlineData("mckv", 15)>
    <InlineData("slmp", 36)>
    Public Sub CatalogueListsEachDeviceOnceAndEachParses(kind As String, count As Integer)
        Dim p As PLCComm = Create(kind)
        Dim info As PLCComm.DeviceInformation() = p.GetAvailableDeviceInfo()
        Assert.Equal(count, info.Length)
        Assert.Equal(count, info.Select(Function(d) d.Name).Distinct().Count())
        ' Appending 1 turns each ComName into an address. The ComName is also the failure message,
        ' so the entry that fails is named.
        Assert.All(info, Sub(d) Assert.True(p.IsDevice(d.ComName & "1"), d.ComName))
    End Sub

    ''' <summary>
    ''' Rows give the expected IsDevice, IsBitDevice, IsWordDevice and IsWordAvailable answers in
    ''' that order. fins W10.03 is a bit address: a device and a bit, but not a word. D100 is a word
    ''' and is also word-available.
    ''' </summary>
    <Theory>
    <InlineData("fins", "W10.03", True, True, False, False)>
    <InlineData("fins", "D100", True, False, True, True)>
    <InlineData("fins", "X1", False, False, False, False)>
    <InlineData("hilink", "MR1015", True, True, False, False)>
    <InlineData("hilink", "DM100", True, False, True, True)>
    <InlineData("hilink", "R01216", False, False, False, False)>
    <InlineData("mckv", "R01000", True, True, False, True)>
    <InlineData("mckv", "DM100.3", True, True, False, False)>
    <InlineData("mckv", "TC5.1", False, False, False, False)>
    <InlineData("slmp", "M32", True, True, False, True)>
    <InlineData("slmp", "D100.A", True, True, False, False)>
    <InlineData("slmp", "RD10.3", True, True, False, False)>
    <InlineData("slmp", "LS5", False, False, False, False)>
    <InlineData("slmp", "LSX", False, False, False, False)>
    Public Sub NameChecks(kind As String, name As String, isDevice As Boolean, isBit As Boolean, isWord As Boolean, wordAvailable As Boolean)
        Dim p As PLCComm = Create(kind)
        Assert.Equal(isDevice, p.IsDevice(name))
        Assert.Equal(isBit, p.IsBitDevice(name))
        Assert.Equal(isWord, p.IsWordDevice(name))
        Assert.Equal(wordAvailable, p.IsWordAvailable(name))
    End Sub

    ''' <summary>
    ''' Rows give a name, an offset and the expected RemakeDevice, RemakeDeviceWord and
    ''' AdjustWordDevice results. For fins W10.03 plus 14 bits, 3 + 14 = 17 is one word and bit 1,
    ''' giving W011.01. Taken as 14 words it gives W024.03, and adjusting drops the bit to give
    ''' W010.
    ''' </summary>
    <Theory>
    <InlineData("fins", "W10.03", 14, "W011.01", "W024.03", "W010")>
    <InlineData("fins", "D100.15", 1, "D00101.00", "D00101.15", "D00100")>
    <InlineData("fins", "0100.03", 0, "0100.03", "0100.03", "0100")>
    <InlineData("fins", "T0005", 1, "TS0006", "TS0006", "TS0005")>
    <InlineData("hilink", "R01203", 14, "R01301", "R02603", "R01200")>
    <InlineData("hilink", "DM100.3", 13, "DM00101.0", "DM00101.0", "DM00100")>
    <InlineData("mckv", "MR1007", 9, "MR01100", "MR01907", "MR01000")>
    <InlineData("slmp", "M100", 5, "M00105", "M00180", "M00096")>
    <InlineData("slmp", "LSTS10", 2, "LSTS0012", "LSTS0042", "LSTS0000")>
    <InlineData("slmp", "D100.3", -5, "D00099.E", "D00099.E", "D00100")>
    Public Sub NameArithmetic(kind As String, name As String, offset As Integer, remade As String, remadeWord As String, adjusted As String)
        Dim p As PLCComm = Create(kind)
        ' The expected strings show the results come back zero-padded. A negative offset is
        ' allowed, as the slmp D100.3 row with -5 shows.
        Assert.Equal(remade, p.RemakeDevice(name, offset))
        Assert.Equal(remadeWord, p.RemakeDeviceWord(name, offset))
        Assert.Equal(adjusted, p.AdjustWordDevice(name))
    End Sub
End Class
