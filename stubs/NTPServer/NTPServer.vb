' Stand-in for the public time server (time.google.com) that the front-ends' start asks: SNTP (RFC 4330) over UDP.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace NTPServer

    ''' <summary>
    ''' An SNTP server on 127.0.0.1: each client request (48 bytes, mode 3) is answered in mode 4 with its
    ''' receive and transmit times taken from this machine's clock moved by <see cref="OffsetMilliseconds"/>, so a
    ''' client measures that offset as its clock's drift.
    ''' </summary>
    Public Class NTPServer
        Implements IDisposable

        Private ReadOnly _Udp As UdpClient
        Private _Requests As Integer

        ''' <summary>The UDP port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>How far the served time is ahead of this machine's clock (negative: behind).</summary>
        Public Property OffsetMilliseconds As Integer
        ''' <summary>The address for the Config row NTPServer ("127.0.0.1:port").</summary>
        Public ReadOnly Property Address As String
            Get
                Return $"127.0.0.1:{Port}"
            End Get
        End Property
        ''' <summary>The number of requests answered.</summary>
        Public ReadOnly Property Requests As Integer
            Get
                Return _Requests
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, offsetMilliseconds As Integer)
            Me.OffsetMilliseconds = offsetMilliseconds
            _Udp = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
            Me.Port = CType(_Udp.Client.LocalEndPoint, IPEndPoint).Port
            Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
            th.Start()
        End Sub

        Private Sub Serve()
            Do
                Dim client As IPEndPoint = Nothing
                Dim req As Byte()
                Try
                    req = _Udp.Receive(client)
                Catch ex As ObjectDisposedException
                    Return
                Catch ex As SocketException
                    If _Udp.Client Is Nothing Then Return
                    Continue Do
                End Try
                If req.Length < 48 OrElse (req(0) And 7) <> 3 Then Continue Do
                Dim received = Date.UtcNow.AddMilliseconds(OffsetMilliseconds)
                Dim ans(47) As Byte
                ans(0) = CByte((req(0) And &H38) Or 4) ' LI 0, the client's version, mode 4 (server)
                ans(1) = 1 ' stratum 1: a reference clock
                ans(2) = req(2)
                ans(3) = &HEC ' precision about a microsecond
                Text.Encoding.ASCII.GetBytes("LOCL").CopyTo(ans, 12)
                Array.Copy(req, 40, ans, 24, 8) ' originate: the client's transmit time
                NtpTime(received).CopyTo(ans, 16)
                NtpTime(received).CopyTo(ans, 32)
                NtpTime(Date.UtcNow.AddMilliseconds(OffsetMilliseconds)).CopyTo(ans, 40)
                Try
                    _Udp.Send(ans, ans.Length, client)
                    Interlocked.Increment(_Requests)
                Catch ex As Exception
                End Try
            Loop
        End Sub

        ''' <summary>The time as an NTP timestamp: seconds and fraction since 1900, big-endian.</summary>
        Private Shared Function NtpTime(t As Date) As Byte()
            Dim ms = (t - New Date(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds
            Dim sec = CULng(Math.Floor(ms / 1000)), frac = CULng((ms / 1000 - Math.Floor(ms / 1000)) * 4294967296.0)
            Dim b(7) As Byte
            For i = 0 To 3
                b(3 - i) = CByte((sec >> (8 * i)) And &HFF)
                b(7 - i) = CByte((frac >> (8 * i)) And &HFF)
            Next
            Return b
        End Function

        ''' <summary>Stops the server.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Udp.Close()
        End Sub
    End Class

    ''' <summary>NTPServer.exe [port] [offset ms]; defaults 11123 and 0. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New NTPServer(If(args.Length > 0, CInt(args(0)), 11123), If(args.Length > 1, CInt(args(1)), 0))
                Console.WriteLine($"SNTP stand-in on {s.Address} (offset {s.OffsetMilliseconds} ms); Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
