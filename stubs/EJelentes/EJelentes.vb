' Stand-in for the NEAK eJelentés service (Config EJelentesURL) that takes the practice's monthly report files.
Imports System.IO
Imports System.Net

Namespace EJelentes

    ''' <summary>
    ''' The upload service on 127.0.0.1. Each report file is XML posted to any path:
    ''' &lt;EJelentesKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;FajlNev/&gt;&lt;Tartalom&gt;base64&lt;/Tartalom&gt;&lt;/EJelentesKeres&gt;. An
    ''' accepted file is stored in the folder under its name and answered
    ''' &lt;EJelentesValasz&gt;&lt;HibaKod&gt;0&lt;/HibaKod&gt;&lt;Kozlemeny&gt;receipt&lt;/Kozlemeny&gt;&lt;/EJelentesValasz&gt;; an empty file
    ''' gets HibaKod 2, a name already taken HibaKod 3 (nothing stored). A wrong login gets HTTP 401 and a malformed
    ''' request HTTP 400, both with &lt;Hiba&gt;&lt;Kozlemeny/&gt;&lt;/Hiba&gt;.
    ''' </summary>
    Public Class EJelentes
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Lock As New Object
        Private _Counter As Integer

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The folder that the accepted files are stored in.</summary>
        Public ReadOnly Property Folder As String
        ''' <summary>The one accepted eJelentés login.</summary>
        Public ReadOnly Property User As String
        Public ReadOnly Property Password As String
        ''' <summary>The address for the Config row EJelentesURL.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/ejelentes"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1, storing into the folder; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, folder As String, user As String, password As String)
            Me.Folder = Path.GetFullPath(folder)
            Directory.CreateDirectory(Me.Folder)
            Me.User = user
            Me.Password = password
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        ''' <summary>The files accepted so far (their paths in the folder).</summary>
        Public Function Received() As String()
            Return Directory.GetFiles(Folder).OrderBy(Function(f) File.GetLastWriteTimeUtc(f)).ToArray()
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As XElement
            type = "text/xml; charset=utf-8"
            Dim req As XElement, content As Byte()
            Try
                req = XElement.Parse(LoopbackHttpServer.Text(request))
                content = Convert.FromBase64String(If(req.<Tartalom>.Value, ""))
            Catch
                status = 400
                Return <Hiba><Kozlemeny>Hibás kérés.</Kozlemeny></Hiba>
            End Try
            If req.Name.LocalName <> "EJelentesKeres" OrElse Path.GetFileName(If(req.<FajlNev>.Value, "")) = "" Then
                status = 400
                Return <Hiba><Kozlemeny>Hibás kérés: fájlnév nélküli vagy ismeretlen kérés.</Kozlemeny></Hiba>
            End If
            If req.<Felhasznalo>.Value <> User OrElse req.<Jelszo>.Value <> Password Then
                status = 401
                Return <Hiba><Kozlemeny>Hibás felhasználónév vagy jelszó.</Kozlemeny></Hiba>
            End If
            Dim name = Path.GetFileName(req.<FajlNev>.Value)
            If content.Length = 0 Then Return <EJelentesValasz><HibaKod>2</HibaKod><Kozlemeny>Üres jelentésfájl: <%= name %></Kozlemeny></EJelentesValasz>
            SyncLock _Lock
                Dim file = Path.Combine(Folder, name)
                If IO.File.Exists(file) Then Return <EJelentesValasz><HibaKod>3</HibaKod><Kozlemeny>A fájl már be lett küldve: <%= name %></Kozlemeny></EJelentesValasz>
                IO.File.WriteAllBytes(file, content)
                _Counter += 1
                Return <EJelentesValasz><HibaKod>0</HibaKod><Kozlemeny>Átvéve: <%= name %>, <%= content.Length %> bájt, érkeztetési szám <%= $"{Date.Now:yyyyMMdd}{_Counter:0000}" %></Kozlemeny></EJelentesValasz>
            End SyncLock
        End Function

        ''' <summary>Stops the service.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>EJelentes.exe [folder] [port] [user] [password]; defaults ejelentes, 18099, ejelentes, ejelentes. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New EJelentes(If(args.Length > 1, CInt(args(1)), 18099), If(args.Length > 0, args(0), "ejelentes"),
                                     If(args.Length > 2, args(2), "ejelentes"), If(args.Length > 3, args(3), "ejelentes"))
                Console.WriteLine($"eJelentés stand-in on {s.Url} storing into {s.Folder}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
