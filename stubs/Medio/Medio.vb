' Stand-in for the Medio GlobalAPI, the outside patient-data service that NucleusMD and NucleusNetService connect to
' (Config Medio: ResourceName the endpoint).
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace Medio

    ''' <summary>
    ''' A plain stand-in on 127.0.0.1: a GET of the endpoint (/globalapi/) answers the service's state as JSON
    ''' (its name, start time and the number of calls so far); other paths get 404. Every request is kept.
    ''' </summary>
    Public Class MedioServer
        Implements IDisposable

        Private ReadOnly _Listener As New HttpListener
        Private ReadOnly _Requests As New List(Of String)
        Private ReadOnly _Started As Date = Date.Now

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The endpoint, for the Config row Medio's ResourceName.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/globalapi/"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(port As Integer)
            If port = 0 Then
                Dim t As New TcpListener(IPAddress.Loopback, 0)
                t.Start()
                port = CType(t.LocalEndpoint, IPEndPoint).Port
                t.Stop()
            End If
            Me.Port = port
            _Listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            _Listener.Start()
            Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
            th.Start()
        End Sub

        ''' <summary>The requests received ("METHOD path"), oldest first.</summary>
        Public Function Requests() As String()
            SyncLock _Requests
                Return _Requests.ToArray()
            End SyncLock
        End Function

        Private Sub Serve()
            Do
                Dim ctx As HttpListenerContext
                Try
                    ctx = _Listener.GetContext()
                Catch
                    Return
                End Try
                Try
                    Dim text As String
                    SyncLock _Requests
                        _Requests.Add($"{ctx.Request.HttpMethod} {ctx.Request.Url.PathAndQuery}")
                        If ctx.Request.HttpMethod = "GET" AndAlso ctx.Request.Url.AbsolutePath.TrimEnd("/"c) = "/globalapi" Then
                            text = $"{{""service"":""Medio GlobalAPI"",""started"":""{_Started:s}"",""calls"":{_Requests.Count}}}"
                        Else
                            ctx.Response.StatusCode = 404
                            text = "{""error"":""not found""}"
                        End If
                    End SyncLock
                    Dim body = Encoding.UTF8.GetBytes(text)
                    ctx.Response.ContentType = "application/json; charset=utf-8"
                    ctx.Response.ContentLength64 = body.Length
                    ctx.Response.OutputStream.Write(body, 0, body.Length)
                    ctx.Response.Close()
                Catch
                    ctx.Response.Abort()
                End Try
            Loop
        End Sub

        ''' <summary>Stops the server.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Listener.Close()
        End Sub
    End Class

    ''' <summary>Medio.exe [port]; default 18102. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New MedioServer(If(args.Length > 0, CInt(args(0)), 18102))
                Console.WriteLine($"Medio GlobalAPI stand-in on {s.Url}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
