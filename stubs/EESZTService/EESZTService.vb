' Stand-in for the national e-health service EESZT: the sign-in that issues SAML-like tickets, the desk that takes the submissions and the queries that answer from them and from a data file.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace EESZTStandIn

    ''' <summary>
    ''' EESZT on loopback over HTTP, in the plain XML form the client (telroZo.Nucleus.EESZT) sends:
    ''' POST /login (form: user, institution, unit) gives the technical user and the users of the
    ''' data file a ticket (XML Ticket: Token, UserID, UserName, Expires, BCP) and refuses anyone
    ''' else with 403; POST /tasks (a Task element: Type, RefID, Institution … and the sent Record)
    ''' stores the submission and answers a Result with its EESZT identifier (EID) and Message;
    ''' POST /query (a Query element: Type and its attributes) answers from what was stored and
    ''' from the data file (<see cref="EESZTStore"/>). Both need "Authorization: SAML token" of a
    ''' ticket that has not expired (401). A refused request gets its message as the body with
    ''' status 400 (malformed), 403 (DÖR), 404 (unknown patient or identifier) or 409 (state).
    ''' </summary>
    Public Class EESZTServer
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Tickets As New Dictionary(Of String, Date)
        Private ReadOnly _Lock As New Object
        Private ReadOnly _Store As EESZTStore

        ''' <summary>The port listened on.</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The technical user (always allowed to sign in).</summary>
        Public ReadOnly Property TechUser As String
        ''' <summary>The name returned for the technical user.</summary>
        Public ReadOnly Property UserName As String
        ''' <summary>The ticket's lifetime (a test may shorten it or make it negative).</summary>
        Public Property TicketLifetime As TimeSpan = TimeSpan.FromMinutes(60)
        ''' <summary>The tasks and the changing queries taken so far, as they came (read while the listener adds).</summary>
        Public ReadOnly Property Submissions As New Concurrent.ConcurrentQueue(Of XElement)

        ''' <summary>The base address, e.g. http://127.0.0.1:8390/ (the Config row EESZTURL).</summary>
        Public ReadOnly Property URL As String
            Get
                Return $"http://127.0.0.1:{Port}/"
            End Get
        End Property

        ''' <summary>
        ''' Starts listening on 127.0.0.1; port 0 takes a free port. <paramref name="dataLines"/>
        ''' are the lines of a data file (<see cref="EESZTStore"/>).
        ''' </summary>
        Public Sub New(port As Integer, techUser As String, userName As String, Optional dataLines As IEnumerable(Of String) = Nothing)
            _Store = New EESZTStore(If(dataLines, {}))
            Me.TechUser = techUser
            Me.UserName = userName
            _Server = New LoopbackHttpServer(port, AddressOf Answer, concurrent:=True)
            Me.Port = _Server.Port
        End Sub

        ''' <summary>
        ''' Starts the stand-in on <paramref name="port"/> (0: a free one) for technical user
        ''' <paramref name="techUser"/> with the data file <paramref name="dataFile"/> (Nothing or "": none).
        ''' </summary>
        Public Shared Function Start(port As Integer, techUser As String, dataFile As String) As EESZTServer
            Dim lines = If(String.IsNullOrEmpty(dataFile), {}, File.ReadAllLines(dataFile, Encoding.UTF8))
            Return New EESZTServer(port, techUser, "Technikai felhasználó", lines)
        End Function

        ''' <summary>Stops listening.</summary>
        Public Sub [Stop]()
            Dispose()
        End Sub

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            type = "text/xml; charset=utf-8"
            Try
                Dim text = LoopbackHttpServer.Text(request)
                SyncLock _Lock
                    Return Handle(request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant(), text, If(request.Headers("Authorization"), ""))
                End SyncLock
            Catch ex As Refusal
                status = ex.Status
                Return ex.Message
            Catch ex As Exception
                status = 400
                Return ex.Message
            End Try
        End Function

        Private Function Handle(path As String, text As String, auth As String) As String
            If path = "/login" Then Return SignIn(text)
            If path <> "/tasks" AndAlso path <> "/query" Then Throw New Refusal(404, "Nincs ilyen szolgáltatás.")
            Dim token = If(auth.StartsWith("SAML "), auth.Substring(5), "")
            Dim expires As Date
            If Not _Tickets.TryGetValue(token, expires) OrElse expires <= Date.UtcNow Then Throw New Refusal(401, "Érvénytelen vagy lejárt SAML jegy.")
            Dim req = XElement.Parse(text)
            Dim changed As Boolean
            Dim ans = If(path = "/tasks", _Store.Submit(req), _Store.Ask(req, changed))
            If path = "/tasks" OrElse changed Then Submissions.Enqueue(req)
            Return ans.ToString()
        End Function

        Private Function SignIn(text As String) As String
            Dim form = text.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split({"="c}, 2)).
                ToDictionary(Function(p) Uri.UnescapeDataString(p(0)), Function(p) If(p.Length > 1, Uri.UnescapeDataString(p(1).Replace("+", " ")), ""))
            Dim user = If(form.ContainsKey("user"), form("user"), "")
            Dim name As String = Nothing
            If Not _Store.Users.TryGetValue(user, name) Then
                If user = "" OrElse user <> TechUser Then Throw New Refusal(403, "Ismeretlen felhasználó: " & user)
                name = UserName
            End If
            Dim token = Guid.NewGuid().ToString("N")
            Dim expires = Date.UtcNow.Add(TicketLifetime)
            _Tickets(token) = expires
            Return New XElement("Ticket", New XElement("Token", token), New XElement("UserID", user), New XElement("UserName", name),
                                New XElement("Expires", expires.ToString("o")), New XElement("BCP", If(_Store.BCP, "true", "false"))).ToString()
        End Function

        ''' <summary>Stops listening.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Runs the stand-in: EESZTService.exe [port] [technical user] [data file] (defaults 8390,
    ''' TECHUSER, none); Enter stops it.
    ''' </summary>
    Module Program
        Sub Main(args As String())
            Dim port = If(args.Length > 0, CInt(args(0)), 8390)
            Dim user = If(args.Length > 1, args(1), "TECHUSER")
            Using s = EESZTServer.Start(port, user, If(args.Length > 2, args(2), Nothing))
                Console.WriteLine($"EESZT stand-in: {s.URL} (technical user {user}); Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
