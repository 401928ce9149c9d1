' Stand-in for the systems that give patients' results by HTTP GET: the DIAGON laboratory download (Config DiagonLaborURL)
' and the eMedworks link (Config eMedWorksConf…), both answered from one result file.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text

Namespace ResultServer

    ''' <summary>
    ''' A server on 127.0.0.1 over a result file: one result a line, "TAJ;yyyy.MM.dd;test;value;unit" (the form of a
    ''' FőnixWeb result file, UTF-8; lines starting with # are skipped), read at each request. A GET with
    ''' from=yyyy.MM.dd (DIAGON) answers the lines of that day and later, as they are; a GET with taj=NNNNNNNNN
    ''' (eMedworks) answers the patient's results as text, newest first ("Nincs adat" when there is none).
    ''' Anything else gets 400.
    ''' </summary>
    Public Class ResultServer
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private Shared ReadOnly Hu As CultureInfo = CultureInfo.GetCultureInfo("hu-HU")

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The result file.</summary>
        Public ReadOnly Property File As String
        ''' <summary>The address for DiagonLaborURL and the eMedWorksConf rows.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1 over the result file; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, file As String)
            Me.File = Path.GetFullPath(file)
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        ''' <summary>The results of the file: TAJ (digits), day and the line's fields.</summary>
        Private Iterator Function Results() As IEnumerable(Of (Taj As String, Day As Date, Fields As String()))
            If Not IO.File.Exists(File) Then Return
            For Each line In IO.File.ReadAllLines(File, Encoding.UTF8)
                Dim f = line.Split(";"c)
                Dim d As Date
                If line.TrimStart().StartsWith("#") OrElse f.Length < 4 OrElse Not Date.TryParse(f(1).Trim(), Hu, DateTimeStyles.None, d) Then Continue For
                Yield (New String(f(0).Where(AddressOf Char.IsDigit).ToArray()), d, f)
            Next
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            Dim from As Date
            If request.QueryString("from") IsNot Nothing AndAlso Date.TryParse(request.QueryString("from"), Hu, DateTimeStyles.None, from) Then
                Return String.Join(vbLf, Results().Where(Function(r) r.Day >= from).Select(Function(r) String.Join(";", r.Fields)))
            End If
            If request.QueryString("taj") IsNot Nothing Then
                Dim taj = New String(request.QueryString("taj").Where(AddressOf Char.IsDigit).ToArray())
                Dim rows = Results().Where(Function(r) r.Taj = taj).OrderByDescending(Function(r) r.Day).ToList()
                If rows.Count = 0 Then Return $"Nincs adat a {taj} TAJ számhoz."
                Return $"TAJ: {taj}" & vbLf & String.Join(vbLf, rows.Select(Function(r) $"{r.Day:yyyy.MM.dd}  {r.Fields(2).Trim()}: {r.Fields(3).Trim()} {If(r.Fields.Length > 4, r.Fields(4).Trim(), "")}".TrimEnd()))
            End If
            status = 400
            Return "Hibás kérés: from=éééé.hh.nn vagy taj=TAJ szám kell."
        End Function

        ''' <summary>Stops the server.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>ResultServer.exe [result file] [port]; defaults leletek.txt and 18095. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New ResultServer(If(args.Length > 1, CInt(args(1)), 18095), If(args.Length > 0, args(0), "leletek.txt"))
                Console.WriteLine($"DIAGON and eMedworks stand-in on {s.Url} answering from {s.File}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
