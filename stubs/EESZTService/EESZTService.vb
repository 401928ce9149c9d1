' Stand-in for the national e-health service EESZT: a login that issues SAML-like tickets and a desk that takes the queue's tasks.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace EESZTStandIn

    ''' <summary>
    ''' EESZT on loopback over HTTP. POST /login (form: user, institution, unit) gives the named
    ''' technical user a ticket (XML Ticket: Token, UserID, UserName, Expires) and refuses anyone
    ''' else with 403; POST /tasks with "Authorization: SAML token" takes a Task element and
    ''' answers with a Result holding the new EESZT identifier (EID), 401 without a valid ticket.
    ''' </summary>
    Public Class EESZTServer
        Implements IDisposable

        Private ReadOnly _Listener As New HttpListener
        Private ReadOnly _Tickets As New Dictionary(Of String, Date)
        Private ReadOnly _Lock As New Object

        ''' <summary>The port listened on.</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The only user that may log in.</summary>
        Public ReadOnly Property TechUser As String
        ''' <summary>The name returned for the user.</summary>
        Public ReadOnly Property UserName As String
        ''' <summary>The ticket's lifetime.</summary>
        Public Property TicketLifetime As TimeSpan = TimeSpan.FromMinutes(60)
        ''' <summary>The task elements taken so far.</summary>
        Public ReadOnly Property Submissions As New List(Of XElement)

        ''' <summary>The base address, e.g. http://127.0.0.1:8390/ (the Config row EESZTURL).</summary>
        Public ReadOnly Property URL As String
            Get
                Return $"http://127.0.0.1:{Port}/"
            End Get
        End Property

        ''' <summary>Starts listening on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, techUser As String, userName As String)
            If port = 0 Then
                Dim t As New TcpListener(IPAddress.Loopback, 0)
                t.Start()
                port = DirectCast(t.LocalEndpoint, IPEndPoint).Port
                t.Stop()
            End If
            Me.Port = port
            Me.TechUser = techUser
            Me.UserName = userName
            _Listener.Prefixes.Add(URL)
            _Listener.Start()
            Dim th As New Thread(AddressOf Serve) With {.IsBackground = True}
            th.Start()
        End Sub

        Private Sub Serve()
            Do
                Dim ctx As HttpListenerContext
                Try
                    ctx = _Listener.GetContext()
                Catch
                    Return
                End Try
                ThreadPool.QueueUserWorkItem(Sub() Answer(ctx))
            Loop
        End Sub

        Private Sub Answer(ctx As HttpListenerContext)
            Dim status = 200, body = ""
            Try
                Dim text As String
                Using r As New StreamReader(ctx.Request.InputStream, Encoding.UTF8)
                    text = r.ReadToEnd()
                End Using
                Select Case ctx.Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
                    Case "/login"
                        Dim form = text.Split("&"c).Select(Function(p) p.Split({"="c}, 2)).
                            ToDictionary(Function(p) Uri.UnescapeDataString(p(0)), Function(p) If(p.Length > 1, Uri.UnescapeDataString(p(1).Replace("+", " ")), ""))
                        Dim user = If(form.ContainsKey("user"), form("user"), "")
                        If user <> TechUser Then
                            status = 403
                            body = "Ismeretlen felhasználó: " & user
                        Else
                            Dim token = Guid.NewGuid().ToString("N")
                            Dim expires = Date.UtcNow.Add(TicketLifetime)
                            SyncLock _Lock
                                _Tickets(token) = expires
                            End SyncLock
                            body = New XElement("Ticket", New XElement("Token", token), New XElement("UserID", user),
                                                New XElement("UserName", UserName), New XElement("Expires", expires.ToString("o"))).ToString()
                        End If
                    Case "/tasks"
                        Dim auth = If(ctx.Request.Headers("Authorization"), "")
                        Dim token = If(auth.StartsWith("SAML "), auth.Substring(5), "")
                        Dim expires As Date
                        Dim valid As Boolean
                        SyncLock _Lock
                            valid = _Tickets.TryGetValue(token, expires) AndAlso expires > Date.UtcNow
                        End SyncLock
                        If Not valid Then
                            status = 401
                            body = "Érvénytelen vagy lejárt SAML jegy."
                        Else
                            Dim task = XElement.Parse(text)
                            Dim n As Integer
                            SyncLock _Lock
                                Submissions.Add(task)
                                n = Submissions.Count
                            End SyncLock
                            body = New XElement("Result", New XElement("EID", $"{task.@Type}-{n:D6}")).ToString()
                        End If
                    Case Else
                        status = 404
                        body = "Nincs ilyen szolgáltatás."
                End Select
            Catch ex As Exception
                status = 400
                body = ex.Message
            End Try
            Try
                Dim data = Encoding.UTF8.GetBytes(body)
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ctx.Response.ContentLength64 = data.Length
                ctx.Response.OutputStream.Write(data, 0, data.Length)
                ctx.Response.Close()
            Catch
            End Try
        End Sub

        ''' <summary>Stops listening.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                _Listener.Stop()
                _Listener.Close()
            Catch
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Runs the stand-in: EESZTService.exe [port] [technical user] [user name] (defaults 8390,
    ''' TECHUSER, "Technikai felhasználó"); Enter stops it.
    ''' </summary>
    Module Program
        Sub Main(args As String())
            Dim port = If(args.Length > 0, CInt(args(0)), 8390)
            Dim user = If(args.Length > 1, args(1), "TECHUSER")
            Dim name = If(args.Length > 2, args(2), "Technikai felhasználó")
            Using s As New EESZTServer(port, user, name)
                Console.WriteLine($"EESZT stand-in: {s.URL} (user {user}); Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
