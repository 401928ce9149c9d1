' Stand-in for the eRad radiology system: its HTTP interface (Config "eRad IFACE") and its SOAP web service (Config
' "eRad WS", login in Config "eRad Credentials"), both answering from a file of studies and their reports.
Imports System.IO
Imports System.Net

Namespace ERadService

    ''' <summary>
    ''' A server on 127.0.0.1 over a study file, read at each request:
    ''' &lt;Studies&gt;&lt;Study Accn="exam id" Date="yyyy-MM-dd HH:mm" UID="study UID" Status="F" Doctor="code name"&gt;
    ''' &lt;ObservationResult&gt;findings&lt;/ObservationResult&gt;&lt;Impression&gt;opinion&lt;/Impression&gt;&lt;/Study&gt;&lt;/Studies&gt;
    ''' (Status empty: no report yet; F… or V…: final, else a draft).
    ''' The interface, GET: cmd=study&amp;accn=… answers "yyyyMMdd HHmm&lt;tab&gt;UID" ("" for an unknown exam);
    ''' cmd=report&amp;uid=… answers &lt;Report UID Status Doctor&gt;&lt;ObservationResult/&gt;&lt;Impression/&gt;&lt;/Report&gt; ("" when
    ''' there is no report). The web service, a SOAP POST of GetReport (UserName, Password, AccessionNumber): the
    ''' answer's Status is OK with FieldIDValuePair elements ISTI (APPROVED for a final report, else DRAFT), SRFT
    ''' findings, SRIT opinion, IADT date, ITAN doctor, or NOT_FOUND without them; a wrong login gets a SOAP fault (500).
    ''' </summary>
    Public Class ERadService
        Implements IDisposable

        Private Const Ns As String = "http://erad.hu/webservice/"
        Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
        Private ReadOnly _Server As LoopbackHttpServer

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The study file.</summary>
        Public ReadOnly Property File As String
        ''' <summary>The web service's one accepted login.</summary>
        Public ReadOnly Property User As String
        Public ReadOnly Property Password As String
        ''' <summary>The address for the Config rows "eRad IFACE" and "eRad WS".</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/erad"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1 over the study file; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, file As String, user As String, password As String)
            Me.File = Path.GetFullPath(file)
            Me.User = user
            Me.Password = password
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            Return If(request.HttpMethod = "POST", WebService(request, status, type), Query(request))
        End Function

        Private Function Studies() As IEnumerable(Of XElement)
            If Not IO.File.Exists(File) Then Return Enumerable.Empty(Of XElement)()
            Return XElement.Load(File).Elements("Study")
        End Function

        Private Shared Function HasReport(s As XElement) As Boolean
            Return CStr(s.Attribute("Status")) <> ""
        End Function

        Private Function Query(request As HttpListenerRequest) As String
            Select Case request.QueryString("cmd")
                Case "study"
                    Dim s = Studies().FirstOrDefault(Function(x) CStr(x.Attribute("Accn")) = request.QueryString("accn"))
                    If s Is Nothing Then Return ""
                    Return Date.Parse(CStr(s.Attribute("Date")), Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMdd HHmm") & vbTab & CStr(s.Attribute("UID"))
                Case "report"
                    Dim s = Studies().FirstOrDefault(Function(x) CStr(x.Attribute("UID")) = request.QueryString("uid") AndAlso HasReport(x))
                    If s Is Nothing Then Return ""
                    Return New XElement("Report", New XAttribute("UID", CStr(s.Attribute("UID"))), New XAttribute("Status", CStr(s.Attribute("Status"))),
                                        New XAttribute("Doctor", If(CStr(s.Attribute("Doctor")), "")), s.Element("ObservationResult"), s.Element("Impression")).ToString()
            End Select
            Return ""
        End Function

        Private Function WebService(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            type = "text/xml; charset=utf-8"
            Dim n As XNamespace = Ns
            Dim req As XElement
            req = XElement.Parse(LoopbackHttpServer.Text(request)).Descendants(n + "GetReport").First()
            If req.Element(n + "UserName")?.Value <> User OrElse req.Element(n + "Password")?.Value <> Password Then
                status = 500
                Return New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", New XElement(Soap + "Fault",
                    New XElement("faultcode", "soap:Client"), New XElement("faultstring", "Hibás felhasználónév vagy jelszó.")))).ToString()
            End If
            Dim s = Studies().FirstOrDefault(Function(x) CStr(x.Attribute("Accn")) = req.Element(n + "AccessionNumber")?.Value AndAlso HasReport(x))
            Dim res As New XElement(n + "GetReportResponse", New XElement(n + "Status", If(s Is Nothing, "NOT_FOUND", "OK")))
            If s IsNot Nothing Then
                Dim final = CStr(s.Attribute("Status")).StartsWith("F") OrElse CStr(s.Attribute("Status")).StartsWith("V")
                Dim fields As New XElement(n + "Fields")
                For Each f In {("ISTI", If(final, "APPROVED", "DRAFT")), ("SRFT", s.Element("ObservationResult")?.Value), ("SRIT", s.Element("Impression")?.Value),
                               ("IADT", Date.Parse(CStr(s.Attribute("Date")), Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd HH:mm")), ("ITAN", CStr(s.Attribute("Doctor")))}
                    fields.Add(New XElement(n + "FieldIDValuePair", New XElement(n + "Colid", f.Item1), New XElement(n + "Value", If(f.Item2, ""))))
                Next
                res.Add(fields)
            End If
            Return New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", res)).ToString()
        End Function

        ''' <summary>Stops the server.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>ERadService.exe [study file] [port] [user] [password]; defaults vizsgalatok.xml, 18097, erad, erad. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New ERadService(If(args.Length > 1, CInt(args(1)), 18097), If(args.Length > 0, args(0), "vizsgalatok.xml"),
                                       If(args.Length > 2, args(2), "erad"), If(args.Length > 3, args(3), "erad"))
                Console.WriteLine($"eRad stand-in on {s.Url} answering from {s.File}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
