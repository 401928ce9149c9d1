Imports System.Net
Imports System.Net.Sockets

Namespace telroZo.Nucleus.Common.NTP

    ''' <summary>
    ''' A plain SNTP client (RFC 4330) that measures how far the local clock is off. The server is
    ''' the Config row "NTPServer" when set, else the name given.
    ''' </summary>
    Partial Public Class Client

        Private ReadOnly _server As String

        ''' <summary>A client of the time server (name or address; the Config row "NTPServer" overrides it).</summary>
        Public Sub New(server As String)
            Dim cfg = NucleusApplication.NucleusApp.DBConn?.GetConfig("NTPServer")
            _server = If(String.IsNullOrEmpty(cfg), server, cfg)
        End Sub

        ''' <summary>
        ''' Asks the server for the time; drift is the server's time minus the local time in
        ''' milliseconds. False when the server does not answer.
        ''' </summary>
        Public Function CheckTime(ByRef drift As Integer) As Boolean
            Dim parts = _server.Split(":"c)
            Dim port = If(parts.Length > 1, CInt(parts(1)), 123)
            Dim req(47) As Byte
            req(0) = &H1B ' LI 0, version 3, mode 3 (client)
            Try
                Using udp As New UdpClient()
                    udp.Client.ReceiveTimeout = 5000
                    udp.Connect(parts(0), port)
                    Dim t1 = DateTime.UtcNow
                    udp.Send(req, req.Length)
                    Dim ep As IPEndPoint = Nothing
                    Dim resp = udp.Receive(ep)
                    Dim t4 = DateTime.UtcNow
                    If resp.Length < 48 Then Return False
                    Dim t2 = NtpTime(resp, 32), t3 = NtpTime(resp, 40)
                    ' Clock offset: ((t2 - t1) + (t3 - t4)) / 2
                    drift = CInt(((t2 - t1).TotalMilliseconds + (t3 - t4).TotalMilliseconds) / 2)
                    Return True
                End Using
            Catch ex As Exception
                NucleusApplication.NucleusApp.LogLog($"NTP {_server}: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>The NTP timestamp (seconds and fraction since 1900, big-endian) at offset as UTC.</summary>
        Private Shared Function NtpTime(b As Byte(), offset As Integer) As DateTime
            Dim sec As ULong = 0, frac As ULong = 0
            For i = 0 To 3
                sec = (sec << 8) Or b(offset + i)
                frac = (frac << 8) Or b(offset + 4 + i)
            Next
            Return New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(sec * 1000.0 + frac * 1000.0 / 4294967296.0)
        End Function

    End Class

End Namespace
