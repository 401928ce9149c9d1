Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Namespace telroZo.Nucleus.Common.Net

    ''' <summary>
    ''' One event of the listener: a request served (Message = method, path and client address,
    ''' HTTPResponse = the status sent back) or an error (Message = "Hiba", HTTPResponse = the error text).
    ''' </summary>
    Public Class NetEventArgs
        Inherits EventArgs

        ''' <summary>The request line and client, or "Hiba".</summary>
        Public Property Message As String = ""
        ''' <summary>The HTTP status sent back ("200 OK"), or the error text.</summary>
        Public Property HTTPResponse As String = ""

        Public Sub New(message As String, httpResponse As String)
            Me.Message = message
            Me.HTTPResponse = httpResponse
        End Sub
    End Class

    ''' <summary>
    ''' The Nucleus NET HTTP(S) listener on this machine's port <c>Config NucleusNETEnabled.Version</c>.
    ''' It answers a GET of the root or of "status" with the server's status text, and anything else
    ''' with 404; every request is reported through <see cref="Logging"/>.
    ''' With SSL the port needs a certificate (under Mono: ApplicationData\.mono\httplistener\port.cer/.pvk).
    ''' When the configured listening can't start (no certificate, port in use) and the fallback flag is
    ''' set, it listens with plain HTTP on the next port (port + 1) and says so in <see cref="ErrorMsg"/>.
    ''' </summary>
    Public Class NucleusNet
        Implements IDisposable

        Private ReadOnly Port As Integer
        Private ReadOnly UseSSL As Boolean
        Private ReadOnly FallbackPort As Boolean
        Private Listener As HttpListener
        Private Worker As Thread
        Private StartTime As Date
        Private Requests As Integer
        Private ListeningPort As Integer

        ''' <summary>Raised for each request served and for each error of the listener (on the listener's thread).</summary>
        Public Event Logging As EventHandler(Of NetEventArgs)

        ''' <summary>Why the listener didn't start, or why it runs on the fallback port ("" when all is well).</summary>
        Public Property ErrorMsg As String = ""

        ''' <param name="version">The listening port (Config NucleusNETEnabled.Version).</param>
        ''' <param name="useSSL">Listen with HTTPS (Config NucleusNETUseSSL).</param>
        ''' <param name="fallbackPort">When the port can't be used, listen with HTTP on port + 1 (Config NucleusNETFallbackPort).</param>
        Public Sub New(version As Integer, useSSL As Boolean, fallbackPort As Boolean)
            Port = version
            Me.UseSSL = useSSL
            Me.FallbackPort = fallbackPort
        End Sub

        ''' <summary>True while the listener accepts requests.</summary>
        Public ReadOnly Property ListenerIsRunning As Boolean
            Get
                Return Listener IsNot Nothing AndAlso Listener.IsListening
            End Get
        End Property

        ''' <summary>Starts listening; on failure ListenerIsRunning stays false and ErrorMsg says why.</summary>
        Public Sub StartListening()
            If ListenerIsRunning Then Return
            ErrorMsg = ""
            Dim err As String = TryListen(UseSSL, Port)
            If err <> "" AndAlso FallbackPort Then
                Dim err2 As String = TryListen(False, Port + 1)
                If err2 = "" Then
                    err &= " Tartalék port: HTTP " & (Port + 1).ToString & "."
                Else
                    err &= " " & err2
                End If
            End If
            ErrorMsg = err
            If Not ListenerIsRunning Then Return
            StartTime = Now
            Requests = 0
            Worker = New Thread(AddressOf Serve) With {.IsBackground = True, .Name = "NucleusNet"}
            Worker.Start()
        End Sub

        ''' <summary>Stops listening; the port is freed.</summary>
        Public Sub StopListening()
            Dim l As HttpListener = Listener
            Listener = Nothing
            ListeningPort = 0
            If l IsNot Nothing Then
                Try
                    l.Close()
                Catch
                End Try
            End If
            If Worker IsNot Nothing AndAlso Worker IsNot Thread.CurrentThread Then Worker.Join(2000)
            Worker = Nothing
        End Sub

        ''' <summary>Starts an HttpListener on <paramref name="onPort"/>; returns "" or the reason it failed.</summary>
        Private Function TryListen(ssl As Boolean, onPort As Integer) As String
            If ssl AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then
                Dim certFile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\.mono\httplistener\" & onPort.ToString
                If Not File.Exists(certFile & ".cer") OrElse Not File.Exists(certFile & ".pvk") Then
                    Return "Nincs tanúsítvány a " & onPort.ToString & " HTTPS porthoz."
                End If
            End If
            Dim l As New HttpListener
            Try
                l.Prefixes.Add(If(ssl, "https", "http") & "://+:" & onPort.ToString & "/")
                l.Start()
                Listener = l
                ListeningPort = onPort
                Return ""
            Catch ex As Exception
                l.Close()
                Return "A " & onPort.ToString & " port figyelése nem indult el: " & ex.Message
            End Try
        End Function

        ''' <summary>The listener's loop: one request at a time until the listener is closed.</summary>
        Private Sub Serve()
            Dim l As HttpListener = Listener
            While l IsNot Nothing AndAlso l.IsListening
                Dim ctx As HttpListenerContext
                Try
                    ctx = l.GetContext()
                Catch ex As Exception
                    If l Is Listener Then RaiseEvent Logging(Me, New NetEventArgs("Hiba", ex.Message))
                    Exit While
                End Try
                Try
                    Answer(ctx)
                Catch ex As Exception
                    RaiseEvent Logging(Me, New NetEventArgs("Hiba", ex.Message))
                End Try
            End While
        End Sub

        ''' <summary>Answers one request: the status text for GET / and GET /status, 404 otherwise.</summary>
        Private Sub Answer(ctx As HttpListenerContext)
            Dim req As HttpListenerRequest = ctx.Request
            ' The request line is read before the answer goes out: a client that closes early leaves no remote end.
            Dim line As String = req.HttpMethod & " " & req.Url.PathAndQuery & " (" & req.RemoteEndPoint.Address.ToString & ")"
            Dim path As String = req.Url.AbsolutePath.Trim("/"c).ToLowerInvariant
            Dim text As String
            If req.HttpMethod = "GET" AndAlso (path = "" OrElse path = "status") Then
                Requests += 1
                ctx.Response.StatusCode = 200
                text = "Nucleus NET szerver fut" & vbCrLf &
                       "Indítva: " & StartTime.ToString("yyyy.MM.dd HH:mm:ss") & vbCrLf &
                       "Port: " & ListeningPort.ToString & If(req.IsSecureConnection, " (HTTPS)", " (HTTP)") & vbCrLf &
                       "Kiszolgált kérések: " & Requests.ToString & vbCrLf
            Else
                ctx.Response.StatusCode = 404
                text = "Nem található." & vbCrLf
            End If
            Dim body As Byte() = Encoding.UTF8.GetBytes(text)
            ctx.Response.ContentType = "text/plain; charset=utf-8"
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            Dim status As String = ctx.Response.StatusCode.ToString & If(ctx.Response.StatusCode = 200, " OK", " Not Found")
            ctx.Response.Close()
            RaiseEvent Logging(Me, New NetEventArgs(line, status))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopListening()
        End Sub
    End Class

End Namespace
