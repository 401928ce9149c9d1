Imports System.Net
Imports System.Net.Sockets
Imports telroZo.Nucleus.Common.Net
Imports Xunit

''' <summary>
''' The Nucleus NET listener on a free port of this machine: the status request and each request's log entry,
''' an unknown path, stopping; with SSL and no certificate it refuses, or falls back to HTTP on port + 1.
''' </summary>
Public Class NucleusNetTests

    Private Shared Function FreePort() As Integer
        Dim t As New TcpListener(IPAddress.Loopback, 0)
        t.Start()
        Dim p As Integer = CType(t.LocalEndpoint, IPEndPoint).Port
        t.Stop()
        Return p
    End Function

    ''' <summary>A GET as a client that closes its connection after the answer.</summary>
    Private Shared Function GetText(url As String, ByRef status As Integer) As String
        Try
            Dim req = CType(WebRequest.Create(url), HttpWebRequest)
            req.KeepAlive = False
            Using resp = req.GetResponse(), r As New IO.StreamReader(resp.GetResponseStream(), Text.Encoding.UTF8)
                status = 200
                Return r.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            status = CInt(CType(ex.Response, HttpWebResponse).StatusCode)
            Return ""
        End Try
    End Function

    <Fact>
    Public Sub ListenerServesStatusAndFallsBack()
        Dim port = FreePort()
        Dim status As Integer
        Dim logged As New List(Of NetEventArgs)
        Using net As New NucleusNet(port, False, False)
            AddHandler net.Logging, Sub(s, e)
                                        SyncLock logged
                                            logged.Add(e)
                                        End SyncLock
                                    End Sub
            net.StartListening()
            Assert.True(net.ListenerIsRunning, net.ErrorMsg)
            Assert.Equal("", net.ErrorMsg)

            Dim body = GetText($"http://127.0.0.1:{port}/status", status)
            Assert.Equal(200, status)
            Assert.Contains("Nucleus NET szerver fut", body)
            Assert.Contains("Kiszolgált kérések: 1", body)
            GetText($"http://127.0.0.1:{port}/valami", status)
            Assert.Equal(404, status)

            ' Each request is logged with its line, though its answer and connection are closed before the log.
            Threading.SpinWait.SpinUntil(Function() logged.Count >= 2, 5000)
            Assert.Equal({"GET /status (127.0.0.1)", "GET /valami (127.0.0.1)"}, logged.Select(Function(e) e.Message))
            Assert.Equal("200 OK", logged(0).HTTPResponse)
            Assert.Equal("404 Not Found", logged(1).HTTPResponse)

            net.StopListening()
            Assert.False(net.ListenerIsRunning)
            Assert.ThrowsAny(Of WebException)(Sub() GetText($"http://127.0.0.1:{port}/status", status))
        End Using

        ' SSL without a certificate for the port: no listener, or plain HTTP on the next port.
        Using net As New NucleusNet(port, True, False)
            net.StartListening()
            Assert.False(net.ListenerIsRunning)
            Assert.Contains("tanúsítvány", net.ErrorMsg)
        End Using
        Using net As New NucleusNet(port, True, True)
            net.StartListening()
            Assert.True(net.ListenerIsRunning, net.ErrorMsg)
            Assert.Contains("Tartalék port: HTTP " & (port + 1).ToString, net.ErrorMsg)
            Assert.Contains("Nucleus NET", GetText($"http://127.0.0.1:{port + 1}/", status))
        End Using
    End Sub

End Class
