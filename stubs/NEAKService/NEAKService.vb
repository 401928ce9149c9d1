' Stand-in for the NEAK TAJ entitlement web service (OJOTE): answers TAJ checks and life-path requests from a small table of known TAJ numbers.
Imports System.Net

Namespace NEAKService

    ''' <summary>
    ''' The entitlement service on loopback. Every request is XML posted (text/xml, UTF-8) to any path:
    ''' &lt;TAJInfoKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;TAJ/&gt;&lt;/TAJInfoKeres&gt; is answered by
    ''' &lt;TAJInfoValasz&gt;&lt;TranKod/&gt;&lt;HibaKod&gt;0&lt;/HibaKod&gt;&lt;Kozlemeny/&gt;&lt;Jogviszony/&gt;&lt;/TAJInfoValasz&gt;
    ''' (a TAJ missing from the table gets Jogviszony "0", no entitlement), and
    ''' &lt;SorkivKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;TranKod/&gt;&lt;/SorkivKeres&gt; (the out-of-turn referral
    ''' right of the patient of an earlier check) by &lt;SorkivValasz&gt;&lt;HibaKod/&gt;&lt;Kozlemeny/&gt;&lt;Jogosult/&gt;&lt;/SorkivValasz&gt;
    ''' (HibaKod "1" for a transaction code it never gave), and
    ''' &lt;EletutKeres&gt;&lt;Felhasznalo/&gt;&lt;Jelszo/&gt;&lt;TAJ/&gt;&lt;/EletutKeres&gt; (the life path) by
    ''' &lt;EletutValasz&gt;&lt;TranKod/&gt;&lt;HibaKod&gt;0&lt;/HibaKod&gt;&lt;Kozlemeny/&gt;&lt;Ellatas kezdete vege ellatas_neve/&gt;…&lt;/EletutValasz&gt;,
    ''' an Ellatas for each insurance period of the TAJ. A wrong user or password gets HTTP 401 and a
    ''' malformed request HTTP 400, both with &lt;Hiba&gt;&lt;Kozlemeny/&gt;&lt;/Hiba&gt;.
    ''' The table has a line per TAJ: "TAJ;Jogviszony[;Sorkiv[;period…]]", e.g. "111 111 110;Z;1" (Sorkiv 1 = entitled);
    ''' a period is "start-end name" ("2020.01.01-2023.12.31 Munkaviszony", no end while it lasts);
    ''' blank lines and lines starting with # are skipped.
    ''' </summary>
    Public Class NEAKService
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Table As New Dictionary(Of String, String())
        Private ReadOnly _Checks As New Dictionary(Of String, String)
        Private _Counter As Integer

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The address the client's Config row OjoteURL names.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/ojote"
            End Get
        End Property
        ''' <summary>The one accepted OJOTE login.</summary>
        Public ReadOnly Property User As String
        Public ReadOnly Property Password As String

        ''' <summary>Starts on 127.0.0.1; port 0 takes a free port. tableLines are lines of the table above.</summary>
        Public Sub New(port As Integer, user As String, password As String, tableLines As IEnumerable(Of String))
            Me.User = user
            Me.Password = password
            For Each line In tableLines
                Dim f = line.Split(";"c)
                If line.Trim() = "" OrElse line.TrimStart().StartsWith("#") OrElse f.Length < 2 Then Continue For
                _Table(Digits(f(0))) = {f(1).Trim(), If(f.Length > 2, f(2).Trim(), "0")}.Concat(f.Skip(3)).ToArray()
            Next
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        Private Shared Function Digits(taj As String) As String
            Return New String(taj.Where(AddressOf Char.IsDigit).ToArray())
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As XElement
            type = "text/xml; charset=utf-8"
            Dim req As XElement
            Try
                req = XElement.Parse(LoopbackHttpServer.Text(request))
            Catch
                status = 400
                Return <Hiba><Kozlemeny>Hibás kérés.</Kozlemeny></Hiba>
            End Try
            If req.<Felhasznalo>.Value <> User OrElse req.<Jelszo>.Value <> Password Then
                status = 401
                Return <Hiba><Kozlemeny>Hibás felhasználónév vagy jelszó.</Kozlemeny></Hiba>
            End If
            SyncLock _Checks
                Select Case req.Name.LocalName
                    Case "TAJInfoKeres"
                        Dim taj = Digits(If(req.<TAJ>.Value, ""))
                        _Counter += 1
                        Dim tran = $"{Date.Now:yyyyMMddHHmmss}{_Counter:000000}"
                        _Checks(tran) = taj
                        Dim row As String() = Nothing
                        If _Table.TryGetValue(taj, row) Then
                            Return <TAJInfoValasz><TranKod><%= tran %></TranKod><HibaKod>0</HibaKod><Kozlemeny>Érvényes jogviszony.</Kozlemeny><Jogviszony><%= row(0) %></Jogviszony></TAJInfoValasz>
                        End If
                        Return <TAJInfoValasz><TranKod><%= tran %></TranKod><HibaKod>0</HibaKod><Kozlemeny>A TAJ számhoz nem tartozik jogviszony.</Kozlemeny><Jogviszony>0</Jogviszony></TAJInfoValasz>
                    Case "SorkivKeres"
                        Dim taj As String = Nothing
                        If Not _Checks.TryGetValue(If(req.<TranKod>.Value, ""), taj) Then
                            Return <SorkivValasz><HibaKod>1</HibaKod><Kozlemeny>Ismeretlen tranzakciókód.</Kozlemeny><Jogosult>0</Jogosult></SorkivValasz>
                        End If
                        Dim row As String() = Nothing
                        Dim jog = If(_Table.TryGetValue(taj, row), row(1), "0")
                        Return <SorkivValasz><HibaKod>0</HibaKod><Kozlemeny></Kozlemeny><Jogosult><%= jog %></Jogosult></SorkivValasz>
                    Case "EletutKeres"
                        ' Each insurance period of the TAJ ("start-end name") is an Ellatas.
                        Dim row As String() = Nothing
                        Dim known = _Table.TryGetValue(Digits(If(req.<TAJ>.Value, "")), row)
                        _Counter += 1
                        Return <EletutValasz><TranKod><%= _Counter %></TranKod><HibaKod>0</HibaKod><Kozlemeny><%= If(known, "", "A TAJ számhoz nem tartozik jogviszony.") %></Kozlemeny>
                                   <%= From p In If(known, row.Skip(2), {}) Let f = p.Trim().Split({" "c}, 2) Let d = f(0).Split("-"c)
                                       Select <Ellatas kezdete=<%= d(0) %> vege=<%= d.ElementAtOrDefault(1) %> ellatas_neve=<%= f.ElementAtOrDefault(1) %>/> %>
                               </EletutValasz>
                End Select
            End SyncLock
            status = 400
            Return <Hiba><Kozlemeny>Ismeretlen kérés: <%= req.Name.LocalName %></Kozlemeny></Hiba>
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' NEAKService.exe [table-file] [port] [user] [password]; defaults tajok.txt, 18093, OBVN-00000USER, ojote.
    ''' Enter stops it.
    ''' </summary>
    Module Program
        Sub Main(args As String())
            Dim file = If(args.Length > 0, args(0), "tajok.txt")
            Dim lines = If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
            Using s As New NEAKService(If(args.Length > 1, CInt(args(1)), 18093), If(args.Length > 2, args(2), "OBVN-00000USER"), If(args.Length > 3, args(3), "ojote"), lines)
                Console.WriteLine($"NEAK TAJ stand-in on {s.Url} ({lines.Length} table lines from {file}); Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
