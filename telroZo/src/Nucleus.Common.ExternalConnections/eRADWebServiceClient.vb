Imports System.Net
Imports telroZo.Nucleus.Common.ExternalConnections.eRADWebService

Namespace telroZo.Nucleus.Common.ExternalConnections

    ''' <summary>
    ''' The SOAP 1.1 client of the eRad web service (Config "eRad WS"; credentials in Config "eRad
    ''' Credentials": Resource the user, ConfigString the password). GetReport posts
    ''' &lt;GetReport&gt;&lt;UserName/&gt;&lt;Password/&gt;&lt;AccessionNumber/&gt;&lt;/GetReport&gt; and reads
    ''' the answer's Status and FieldIDValuePair (Colid, Value) elements, whatever their namespace.
    ''' </summary>
    Partial Public Class eRADWebServiceClient
        Implements IDisposable

        Private Const Ns As String = "http://erad.hu/webservice/"
        Private ReadOnly _url As String, _user As String, _pwd As String
        Private _wc As New WebClient With {.Encoding = Text.Encoding.UTF8}

        ''' <summary>A client of the service at the address with the user's credentials.</summary>
        Public Sub New(url As String, user As String, password As String)
            _url = url : _user = user : _pwd = password
        End Sub

        ''' <summary>
        ''' Asks for the report of the accession number: fields gets its fields (Nothing when there is
        ''' no report), status the answer's status. False when the call failed.
        ''' </summary>
        Public Function GetReport(accn As String, ByRef fields As FieldIDValuePairType(), ByRef status As String) As Boolean
            Dim s As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/", n As XNamespace = Ns
            Dim env = New XElement(s + "Envelope", New XElement(s + "Body", New XElement(n + "GetReport",
                        New XElement(n + "UserName", _user), New XElement(n + "Password", _pwd), New XElement(n + "AccessionNumber", accn))))
            Try
                _wc.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
                _wc.Headers("SOAPAction") = """" & Ns & "GetReport"""
                Dim answer = XElement.Parse(_wc.UploadString(_url, env.ToString(SaveOptions.DisableFormatting)))
                status = answer.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Status")?.Value
                Dim pairs = answer.Descendants().Where(Function(e) e.Name.LocalName = "FieldIDValuePair").
                    Select(Function(e) New FieldIDValuePairType With {
                        .Colid = If(e.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "Colid")?.Value, ""),
                        .Value = If(e.Elements().FirstOrDefault(Function(c) c.Name.LocalName = "Value")?.Value, "")}).ToArray()
                fields = If(pairs.Length = 0, Nothing, pairs)
                Return True
            Catch ex As Exception When TypeOf ex Is WebException OrElse TypeOf ex Is Xml.XmlException
                NucleusApplication.NucleusApp.LogLog($"eRad WS {_url}: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>Releases the connection.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _wc?.Dispose()
            _wc = Nothing
        End Sub

    End Class

End Namespace
