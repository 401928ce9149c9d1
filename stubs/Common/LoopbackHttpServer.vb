' Shared by the HTTP stand-ins (linked into each of their projects): the loopback HTTP server that each of them runs,
' handing every request to the stand-in's own answer.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A stand-in's answer to a request: the body (bytes as they are, an XElement unformatted, else its text in UTF-8),
''' with the HTTP status (200 unless set) and the content type (UTF-8 plain text unless set).
''' </summary>
Friend Delegate Function LoopbackAnswer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As Object

''' <summary>
''' An HttpListener for one stand-in at http://host:port/ for each host given (127.0.0.1 when none); port 0 takes a free
''' port. A background thread takes the requests one after another (concurrent: hands each to the thread pool) and
''' writes each answer; a request whose answer fails is aborted. Dispose stops it.
''' </summary>
Friend NotInheritable Class LoopbackHttpServer
    Implements IDisposable

    Private ReadOnly _Listener As New HttpListener
    Private ReadOnly _Answer As LoopbackAnswer
    Private ReadOnly _Concurrent As Boolean

    ''' <summary>The port (the one chosen when 0 was asked for).</summary>
    Public ReadOnly Property Port As Integer

    ''' <summary>Starts listening and serving.</summary>
    Public Sub New(port As Integer, answer As LoopbackAnswer, Optional concurrent As Boolean = False, Optional hosts As String() = Nothing)
        If port = 0 Then
            Dim t As New TcpListener(IPAddress.Loopback, 0)
            t.Start()
            port = CType(t.LocalEndpoint, IPEndPoint).Port
            t.Stop()
        End If
        Me.Port = port
        _Answer = answer
        _Concurrent = concurrent
        For Each host In If(hosts, {"127.0.0.1"})
            _Listener.Prefixes.Add($"http://{host}:{port}/")
        Next
        _Listener.Start()
        Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
        th.Start()
    End Sub

    ''' <summary>The request's body as UTF-8 text.</summary>
    Public Shared Function Text(request As HttpListenerRequest) As String
        Using r As New StreamReader(request.InputStream, Encoding.UTF8)
            Return r.ReadToEnd()
        End Using
    End Function

    ''' <summary>The name=value pairs of a form or query ("a=1&amp;b=2"), URL-decoded, in order.</summary>
    Public Shared Iterator Function Form(text As String) As IEnumerable(Of KeyValuePair(Of String, String))
        For Each pair In text.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim kv = pair.Split({"="c}, 2)
            Yield New KeyValuePair(Of String, String)(WebUtility.UrlDecode(kv(0)), If(kv.Length > 1, WebUtility.UrlDecode(kv(1)), ""))
        Next
    End Function

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = _Listener.GetContext()
            Catch
                Return
            End Try
            If _Concurrent Then
                ThreadPool.QueueUserWorkItem(Sub() Reply(ctx))
            Else
                Reply(ctx)
            End If
        Loop
    End Sub

    Private Sub Reply(ctx As HttpListenerContext)
        Try
            Dim status = 200, type = "text/plain; charset=utf-8"
            Dim body = _Answer(ctx.Request, status, type)
            Dim bytes = If(TryCast(body, Byte()), Encoding.UTF8.GetBytes(If(TryCast(body, XElement)?.ToString(SaveOptions.DisableFormatting), CStr(body))))
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = type
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Catch
            ctx.Response.Abort()
        End Try
    End Sub

    ''' <summary>Stops listening.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Listener.Close()
    End Sub
End Class
