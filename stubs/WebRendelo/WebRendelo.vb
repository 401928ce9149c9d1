' Stand-in for the web consulting room (Web Rendelő, Config WebRendeloNev): patients log in with the logins that the
' practice gives them (Data 'WebLogin') and ask for their permanent drugs, which wait in the practice's database as
' prescriptions without a sheet (Receptek Parent -1) until the doctor takes them over on the next exam sheet, where they
' are the sheet's permanent drugs marked for printing (type A, Status 1), as GP marks one itself.
Imports System.Data.Common
Imports System.IO
Imports System.Net

Namespace WebRendelo

    ''' <summary>
    ''' The consulting room on 127.0.0.1 over the practice's database file (through the database stand-in). Every call
    ''' carries login and jelszo (the query or a posted form): the Data row 'WebLogin' whose RecordKey is the login and
    ''' XML the password names the patient (its Root); a wrong pair gets 401. GET gyogyszerek answers the patient's
    ''' permanent drugs (Receptek type A, Status 0, not stopped: GP's list), one a line "RecordID;name"; POST igeny with recordid (repeated)
    ''' asks for those of them: each becomes a Receptek row type A, status 1, Parent -1, and the answer is "OK" and
    ''' their number. Other paths get 404.
    ''' </summary>
    Public Class WebRendeloServer
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The practice's database file.</summary>
        Public ReadOnly Property Database As String
        ''' <summary>The consulting room's address.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1 over the database file; port 0 takes a free port.</summary>
        Public Sub New(port As Integer, database As String)
            Me.Database = Path.GetFullPath(database)
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            Dim text = request.Url.Query.TrimStart("?"c)
            If request.HttpMethod = "POST" Then text &= "&" & LoopbackHttpServer.Text(request)
            Dim values = LoopbackHttpServer.Form(text).ToList()
            Dim value = Function(k As String) values.Where(Function(v) v.Key = k).Select(Function(v) v.Value).FirstOrDefault()
            Using c As New SqlServerCe.CeConnection With {.ConnectionString = "Data Source=" & Database}
                c.Open()
                Dim root = Scalar(c, "SELECT Root FROM Data WHERE RecordType='WebLogin' AND RecordKey=@L AND XML=@P", "@L", If(value("login"), ""), "@P", If(value("jelszo"), ""))
                If root Is Nothing OrElse IsDBNull(root) Then
                    status = 401
                    Return "Hibás azonosító vagy jelszó."
                End If
                Dim drugs As New Dictionary(Of Long, String)
                Using cmd = Command(c, "SELECT DISTINCT R.RecordID, D.RecordKey FROM Receptek R LEFT JOIN Data D ON D.ID=R.RecordID WHERE R.Root=@R AND R.Type='A' AND R.Status=0 AND R.ToID IS NULL ORDER BY D.RecordKey", "@R", root)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            drugs(Convert.ToInt64(rd(0))) = If(IsDBNull(rd(1)), "", CStr(rd(1)))
                        End While
                    End Using
                End Using
                Select Case request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant()
                    Case "gyogyszerek"
                        Return String.Join(vbLf, drugs.Select(Function(d) $"{d.Key};{d.Value}"))
                    Case "igeny"
                        If request.HttpMethod <> "POST" Then Exit Select
                        Dim n = 0
                        For Each id In values.Where(Function(v) v.Key = "recordid").Select(Function(v) Val(v.Value)).Distinct()
                            If Not drugs.ContainsKey(CLng(id)) Then Continue For
                            Using cmd = Command(c, "INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, FromID) VALUES (@ID, @R, -1, 'A', 1, 0)", "@ID", CLng(id), "@R", root)
                                n += cmd.ExecuteNonQuery()
                            End Using
                        Next
                        Return $"OK {n}"
                End Select
            End Using
            status = 404
            Return "Nem található."
        End Function

        Private Shared Function Command(c As DbConnection, sql As String, ParamArray namesAndValues() As Object) As DbCommand
            Dim cmd = c.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To namesAndValues.Length - 2 Step 2
                Dim p = cmd.CreateParameter()
                p.ParameterName = CStr(namesAndValues(i))
                p.Value = namesAndValues(i + 1)
                cmd.Parameters.Add(p)
            Next
            Return cmd
        End Function

        Private Shared Function Scalar(c As DbConnection, sql As String, ParamArray namesAndValues() As Object) As Object
            Using cmd = Command(c, sql, namesAndValues)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Stops the consulting room.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' WebRendelo.exe database-file [port]; default port 18104 (for DBInst server|database the file is server/database).
    ''' Enter stops it.
    ''' </summary>
    Module Program
        Sub Main(args As String())
            Using s As New WebRendeloServer(If(args.Length > 1, CInt(args(1)), 18104), args(0))
                Console.WriteLine($"Web consulting room stand-in on {s.Url} over {s.Database}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
