' Stand-in for the NAV online invoice service (Config NAVOnlineURL) that takes the practice's invoice reports and
' tells their processing status.
Imports System.Net

Namespace NAVOnline

    ''' <summary>
    ''' The service on 127.0.0.1, XML posted to any path. &lt;InvoiceReport User Password&gt;&lt;Invoice Number … Net Gross&gt;
    ''' &lt;Line No … Net Vat Gross/&gt;&lt;/Invoice&gt;&lt;/InvoiceReport&gt; is checked and kept under a new transaction, answered
    ''' &lt;InvoiceReportResult TransactionId/&gt;; &lt;StatusQuery User Password TransactionId/&gt; is answered
    ''' &lt;StatusQueryResult Status="DONE"/&gt;, or Status="ABORTED" with what was wrong: no invoice number, a number
    ''' already reported, no line, a line whose net and VAT don't make its gross, totals that differ from the lines'.
    ''' A wrong login gets HTTP 401, an unknown transaction or request HTTP 400, both as &lt;Error&gt;message&lt;/Error&gt;.
    ''' </summary>
    Public Class NAVOnline
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Transactions As New Dictionary(Of String, (Invoice As XElement, Errors As List(Of String)))
        Private _Counter As Integer

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The one accepted technical user.</summary>
        Public ReadOnly Property User As String
        Public ReadOnly Property Password As String
        ''' <summary>The address for the Config row NAVOnlineURL.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/invoiceService"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, user As String, password As String)
            Me.User = user
            Me.Password = password
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        ''' <summary>The invoices reported and accepted (status DONE), in order.</summary>
        Public Function Invoices() As XElement()
            SyncLock _Transactions
                Return _Transactions.Values.Where(Function(t) t.Errors.Count = 0).Select(Function(t) t.Invoice).ToArray()
            End SyncLock
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As XElement
            type = "text/xml; charset=utf-8"
            Dim req As XElement
            Try
                req = XElement.Parse(LoopbackHttpServer.Text(request))
            Catch
                status = 400
                Return <Error>Hibás kérés.</Error>
            End Try
            If req.@User <> User OrElse req.@Password <> Password Then
                status = 401
                Return <Error>Hibás technikai felhasználó vagy jelszó.</Error>
            End If
            SyncLock _Transactions
                Select Case req.Name.LocalName
                    Case "InvoiceReport"
                        Dim inv = req.<Invoice>.FirstOrDefault()
                        If inv Is Nothing Then Exit Select
                        _Counter += 1
                        Dim id = $"T{Date.Now:yyMMddHHmmss}{_Counter Mod 1000:000}"
                        _Transactions(id) = (inv, Check(inv))
                        Return <InvoiceReportResult TransactionId=<%= id %>/>
                    Case "StatusQuery"
                        Dim t As (Invoice As XElement, Errors As List(Of String)) = Nothing
                        If Not _Transactions.TryGetValue(If(req.@TransactionId, ""), t) Then
                            status = 400
                            Return <Error>Ismeretlen tranzakció: <%= req.@TransactionId %></Error>
                        End If
                        Return <StatusQueryResult Status=<%= If(t.Errors.Count = 0, "DONE", "ABORTED") %>><%= String.Join(" ", t.Errors) %></StatusQueryResult>
                End Select
            End SyncLock
            status = 400
            Return <Error>Ismeretlen kérés: <%= req.Name.LocalName %></Error>
        End Function

        ''' <summary>What is wrong with the invoice (nothing: it is accepted).</summary>
        Private Function Check(inv As XElement) As List(Of String)
            Dim errors As New List(Of String)
            Dim num = Function(x As XElement, a As String) Val(If(CStr(x.Attribute(a)), ""))
            Dim number = If(inv.@Number, "").Trim()
            If number = "" Then errors.Add("Hiányzó számlaszám.")
            If number <> "" AndAlso _Transactions.Values.Any(Function(t) t.Errors.Count = 0 AndAlso t.Invoice.@Number = number) Then errors.Add($"A {number} számla már be lett jelentve.")
            Dim lines = inv.<Line>.ToList()
            If lines.Count = 0 Then errors.Add("A számlán nincs tétel.")
            For Each l In lines
                If Math.Abs(num(l, "Net") + num(l, "Vat") - num(l, "Gross")) > 0.5 Then errors.Add($"A(z) {l.@No}. tétel bruttó összege hibás.")
            Next
            If Math.Abs(lines.Sum(Function(l) num(l, "Net")) - num(inv, "Net")) > 0.5 OrElse Math.Abs(lines.Sum(Function(l) num(l, "Gross")) - num(inv, "Gross")) > 0.5 Then
                errors.Add("A számla végösszege nem egyezik a tételekével.")
            End If
            Return errors
        End Function

        ''' <summary>Stops the service.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>NAVOnline.exe [port] [user] [password]; defaults 18103, nav, nav. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New NAVOnline(If(args.Length > 0, CInt(args(0)), 18103), If(args.Length > 1, args(1), "nav"), If(args.Length > 2, args(2), "nav"))
                Console.WriteLine($"NAV online invoice stand-in on {s.Url}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
