' Stand-in for the Medio GlobalAPI, the outside patient-data service that NucleusMD and NucleusNetService connect to
' (Config Medio: ResourceName the endpoint).
Imports System.Net

Namespace Medio

    ''' <summary>
    ''' A plain stand-in on 127.0.0.1: a GET of the endpoint (/globalapi/) answers the service's state as JSON
    ''' (its name, start time and the number of calls so far); other paths get 404. Every request is kept.
    ''' </summary>
    Public Class MedioServer
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Requests As New List(Of String)
        Private ReadOnly _Started As Date = Date.Now

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The endpoint, for the Config row Medio's ResourceName.</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/globalapi/"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(port As Integer)
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        ''' <summary>The requests received ("METHOD path"), oldest first.</summary>
        Public Function Requests() As String()
            SyncLock _Requests
                Return _Requests.ToArray()
            End SyncLock
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            type = "application/json; charset=utf-8"
            SyncLock _Requests
                _Requests.Add($"{request.HttpMethod} {request.Url.PathAndQuery}")
                If request.HttpMethod = "GET" AndAlso request.Url.AbsolutePath.TrimEnd("/"c) = "/globalapi" Then
                    Return $"{{""service"":""Medio GlobalAPI"",""started"":""{_Started:s}"",""calls"":{_Requests.Count}}}"
                End If
                status = 404
                Return "{""error"":""not found""}"
            End SyncLock
        End Function

        ''' <summary>Stops the server.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>Medio.exe [port]; default 18102. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New MedioServer(If(args.Length > 0, CInt(args(0)), 18102))
                Console.WriteLine($"Medio GlobalAPI stand-in on {s.Url}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
