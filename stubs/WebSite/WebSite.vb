' Stand-in for the maker's web site (My.Resources.WebResources, http://localhost:18080/): update and message files,
' drug and master-data update databases, online help pages; and for its usage log service (Config CloudLogURL).
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace WebSite

    ''' <summary>
    ''' The web site on loopback (as 127.0.0.1 and as localhost), served from a folder. A GET answers the file
    ''' that the path names under the folder (for a folder its index.html), 404 when there is none. An update
    ''' database X.sdf that the folder holds as its script X.sdf.sql (T-SQL statements separated by lines holding
    ''' only GO, lines starting with -- are comments) is made from that script for each request, as a SQL Server Compact file of the database
    ''' stand-in. The usage log: a POST of a form to /cloudlog is kept and answered "OK"; a GET of /cloudlog
    ''' answers the reports kept, one a line (name=value pairs joined by ';').
    ''' </summary>
    Public Class WebSite
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Log As New List(Of NameValueCollection)

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The folder served.</summary>
        Public ReadOnly Property Folder As String
        ''' <summary>The site's address (the front-ends' WebResources when the port is 18080).</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://localhost:{Port}/"
            End Get
        End Property
        ''' <summary>The usage log's address, for the Config row CloudLogURL.</summary>
        Public ReadOnly Property CloudLogUrl As String
            Get
                Return $"http://127.0.0.1:{Port}/cloudlog"
            End Get
        End Property

        ''' <summary>Starts serving the folder; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, folder As String)
            Me.Folder = Path.GetFullPath(folder)
            _Server = New LoopbackHttpServer(port, AddressOf Answer, hosts:={"127.0.0.1", "localhost"})
            Me.Port = _Server.Port
        End Sub

        ''' <summary>The usage log reports received, oldest first.</summary>
        Public Function CloudLog() As NameValueCollection()
            SyncLock _Log
                Return _Log.ToArray()
            End SyncLock
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As Byte()
            Dim name = Uri.UnescapeDataString(request.Url.AbsolutePath).Trim("/"c)
            If name.Equals("cloudlog", StringComparison.OrdinalIgnoreCase) Then
                SyncLock _Log
                    If request.HttpMethod = "POST" Then
                        Dim form As New NameValueCollection
                        For Each kv In LoopbackHttpServer.Form(LoopbackHttpServer.Text(request))
                            form.Add(kv.Key, kv.Value)
                        Next
                        _Log.Add(form)
                        Return Encoding.UTF8.GetBytes("OK")
                    End If
                    Return Encoding.UTF8.GetBytes(String.Join(vbLf, _Log.Select(Function(f) String.Join(";", f.AllKeys.Select(Function(k) k & "=" & f(k))))))
                End SyncLock
            End If
            Dim file = Path.Combine(Folder, name)
            If Directory.Exists(file) Then file = Path.Combine(file, "index.html")
            Select Case Path.GetExtension(file).ToLowerInvariant()
                Case ".xml" : type = "text/xml; charset=utf-8"
                Case ".html", ".htm" : type = "text/html; charset=utf-8"
                Case Else : type = "application/octet-stream"
            End Select
            If IO.File.Exists(file) Then Return IO.File.ReadAllBytes(file)
            If file.EndsWith(".sdf", StringComparison.OrdinalIgnoreCase) AndAlso IO.File.Exists(file & ".sql") Then Return MakeDatabase(IO.File.ReadAllText(file & ".sql"))
            status = 404
            type = "text/plain; charset=utf-8"
            Return Encoding.UTF8.GetBytes("Nem található: " & name)
        End Function

        ''' <summary>A database file made by running the script's statements.</summary>
        Private Shared Function MakeDatabase(script As String) As Byte()
            Dim tmp = Path.Combine(Path.GetTempPath(), $"website-{Guid.NewGuid():N}.sdf")
            Try
                Using c As New SqlServerCe.CeConnection With {.ConnectionString = "Data Source=" & tmp}
                    c.Open()
                    script = Regex.Replace(script, "^\s*--.*$", "", RegexOptions.Multiline)
                    For Each statement In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                        If statement.Trim() = "" Then Continue For
                        Using cmd = c.CreateCommand()
                            cmd.CommandText = statement
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                End Using
                Return IO.File.ReadAllBytes(tmp)
            Finally
                IO.File.Delete(tmp)
            End Try
        End Function

        ''' <summary>Stops the site.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' WebSite.exe [folder] [port]; defaults: the folder "site" beside the program (the data this stand-in ships)
    ''' and 18080, the front-ends' WebResources. Enter stops it.
    ''' </summary>
    Module Program
        Sub Main(args As String())
            Dim folder = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site"))
            Using s As New WebSite(If(args.Length > 1, CInt(args(1)), 18080), folder)
                Console.WriteLine($"Web site stand-in on {s.Url} serving {s.Folder}; usage log {s.CloudLogUrl}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
