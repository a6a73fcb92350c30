' Stand-in for the PLCs (not a PLC): listens on 127.0.0.1 for FINS, KV host link and MC 3E frames,
' over TCP and UDP on the same port numbers, and answers each request in one write or datagram.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Starts and stops the listeners of the device stand-in; port 0 takes a free port.</summary>
Public Class StandIn
    Implements IDisposable

    Private ReadOnly Memory As New DeviceMemory
    Private ReadOnly Closers As New List(Of Action)

    Public Property FinsPort As Integer
    Public Property HostLinkPort As Integer
    Public Property McPort As Integer

    Public Sub Start(Optional finsPort As Integer = 9600, Optional hostLinkPort As Integer = 8501, Optional mcPort As Integer = 5000)
        Me.FinsPort = Serve(finsPort, AddressOf ReadFins, Function(r, tcp) Fins.Answer(r, tcp, Memory))
        Me.HostLinkPort = Serve(hostLinkPort, AddressOf ReadHostLink, Function(r, tcp) HostLink.Answer(r, Memory))
        Me.McPort = Serve(mcPort, AddressOf ReadMc, Function(r, tcp) Mc.Answer(r, Memory))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Closers
            For Each close As Action In Closers
                Try
                    close()
                Catch ex As Exception
                End Try
            Next
            Closers.Clear()
        End SyncLock
    End Sub

    Private Sub AddCloser(close As Action)
        SyncLock Closers
            Closers.Add(close)
        End SyncLock
    End Sub

    ''' <summary>Runs work on a background thread until it ends or throws (a closed socket).</summary>
    Private Shared Sub Run(work As Action)
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As Exception
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Function Serve(port As Integer, readRequest As Func(Of Stream, Byte()), answer As Func(Of Byte(), Boolean, Byte())) As Integer
        Dim listener As TcpListener, udp As UdpClient
        Do
            listener = New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            Try
                udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port))
                Exit Do
            Catch ex As SocketException When port = 0
                ' The free TCP port is taken for UDP: try another one.
                listener.Stop()
            End Try
        Loop
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        AddCloser(AddressOf listener.Stop)
        AddCloser(AddressOf udp.Close)
        Run(Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    AddCloser(AddressOf client.Close)
                    Run(Sub()
                            Using client
                                Dim stream As NetworkStream = client.GetStream()
                                Do
                                    Dim reply As Byte() = answer(readRequest(stream), True)
                                    stream.Write(reply, 0, reply.Length)
                                Loop
                            End Using
                        End Sub)
                Loop
            End Sub)
        Run(Sub()
                Do
                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                    Dim reply As Byte() = answer(udp.Receive(from), False)
                    udp.Send(reply, reply.Length, from)
                Loop
            End Sub)
        Return port
    End Function

    Private Shared Function ReadBytes(s As Stream, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        s.ReadExactly(b, 0, n)
        Return b
    End Function

    ''' <summary>FINS/TCP: "FINS", a length (high byte first), then that many bytes.</summary>
    Private Shared Function ReadFins(s As Stream) As Byte()
        Dim head As Byte() = ReadBytes(s, 8)
        Return head.Concat(ReadBytes(s, (CInt(head(4)) << 24) Or (CInt(head(5)) << 16) Or (CInt(head(6)) << 8) Or head(7))).ToArray()
    End Function

    ''' <summary>Host link: everything up to and including CR.</summary>
    Private Shared Function ReadHostLink(s As Stream) As Byte()
        Dim r As New List(Of Byte)
        Do
            r.Add(ReadBytes(s, 1)(0))
        Loop Until r(r.Count - 1) = 13
        Return r.ToArray()
    End Function

    ''' <summary>MC 3E: binary (50 00) with the length at bytes 7-8, or ASCII with it at 14-17.</summary>
    Private Shared Function ReadMc(s As Stream) As Byte()
        Dim head As Byte() = ReadBytes(s, 1)
        If head(0) = &H50 Then
            head = head.Concat(ReadBytes(s, 8)).ToArray()
            Return head.Concat(ReadBytes(s, head(7) Or (CInt(head(8)) << 8))).ToArray()
        End If
        head = head.Concat(ReadBytes(s, 17)).ToArray()
        Return head.Concat(ReadBytes(s, Convert.ToInt32(Text.Encoding.ASCII.GetString(head, 14, 4), 16))).ToArray()
    End Function
End Class
