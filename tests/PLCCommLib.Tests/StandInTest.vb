Imports System.Net
Imports System.Net.Sockets
Imports PlcStandIn
Imports Xunit

''' <summary>
''' Base of the tests that talk to a PLC: each test gets its own device stand-in, started on free
''' ports of 127.0.0.1 and stopped after the test.
''' </summary>
Public MustInherit Class StandInTest
    Implements IDisposable

    Private ReadOnly Stand As New StandIn

    Protected Sub New()
        Stand.Start(0, 0, 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stand.Dispose()
    End Sub

    ''' <summary>The class of kind (fins, hilink, mckv, slmp) pointed at the stand-in, not opened.</summary>
    Protected Function Create(kind As String, Optional udp As Boolean = False, Optional ascii As Boolean = False) As PLCComm
        Dim p As PLCComm
        Select Case kind
            Case "fins" : p = New PLC_Fins() : p.PortNumber = Stand.FinsPort
            Case "hilink" : p = New PLC_HiLink() : p.PortNumber = Stand.HostLinkPort
            Case "mckv" : p = New PLC_MCKV() : p.PortNumber = Stand.McPort
            Case Else : p = New PLC_SLMP() : p.PortNumber = Stand.McPort
        End Select
        p.IPAddress = "127.0.0.1"
        p.IsUdp = udp
        If kind <> "hilink" Then p.IsAscii = ascii
        Return p
    End Function

    Protected Function Open(kind As String, Optional udp As Boolean = False, Optional ascii As Boolean = False) As PLCComm
        Dim p As PLCComm = Create(kind, udp, ascii)
        Assert.Equal(0, p.Open())
        Return p
    End Function

    ''' <summary>The word read from device as 0..&amp;HFFFF.</summary>
    Protected Shared Function ReadWord(p As PLCComm, device As String) As Integer
        Dim d(0) As Short
        Assert.Equal(0, p.ReadDeviceBlock(device, 1, d))
        Return d(0) And &HFFFF
    End Function

    ''' <summary>A port of 127.0.0.1 that nobody listens on.</summary>
    Protected Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>Runs job with logging into a new folder and returns the log lines.</summary>
    Protected Shared Function LogOf(p As PLCComm, job As Action) As String()
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(dir)
        p.LogPath = dir
        p.IsLogging = True
        job()
        Dim lines As String() = IO.Directory.GetFiles(dir, "ComLog_*.log").SelectMany(Function(f) IO.File.ReadAllLines(f)).ToArray()
        IO.Directory.Delete(dir, True)
        Return lines
    End Function
End Class
