' Stand-in for the waiting-room patient caller (Config BHivoURL): the doctors' queues and the calls shown on its screen.
Imports System.Net

Namespace PatientCaller

    ''' <summary>
    ''' The caller on 127.0.0.1, kept in memory, one queue per doctor (stamp number). GET registerpatient?stamp&amp;patientid&amp;time
    ''' (yyyyMMddHHmm) puts the patient in the doctor's queue at that time and answers "OK" and the place in it;
    ''' callnext?stamp&amp;patientid&amp;nextpatientid calls the patient to the doctor's room (taking him out of the queue)
    ''' and answers the call and the next patient (nextpatientid, or with "0" the first in the queue);
    ''' serving?stamp&amp;patientid marks the patient as in the room and answers "OK". A GET of the root answers the
    ''' screen: each doctor's called patient and queue. Another command or a missing value gets 400.
    ''' </summary>
    Public Class PatientCaller
        Implements IDisposable

        Private ReadOnly _Server As LoopbackHttpServer
        Private ReadOnly _Queues As New Dictionary(Of String, List(Of (Patient As String, Time As String)))
        Private ReadOnly _Called As New Dictionary(Of String, String)
        Private ReadOnly _Serving As New Dictionary(Of String, String)

        ''' <summary>The port (the one chosen when 0 was asked for).</summary>
        Public ReadOnly Property Port As Integer
        ''' <summary>The address for the Config row BHivoURL (the client appends the command).</summary>
        Public ReadOnly Property Url As String
            Get
                Return $"http://127.0.0.1:{Port}/"
            End Get
        End Property

        ''' <summary>Starts on 127.0.0.1; port 0 takes a free port.</summary>
        Public Sub New(port As Integer)
            _Server = New LoopbackHttpServer(port, AddressOf Answer)
            Me.Port = _Server.Port
        End Sub

        ''' <summary>The patient last called to the doctor's room ("" when none).</summary>
        Public Function Called(stamp As String) As String
            SyncLock _Queues
                Return If(_Called.ContainsKey(stamp), _Called(stamp), "")
            End SyncLock
        End Function

        ''' <summary>The patient in the doctor's room ("" when none).</summary>
        Public Function Serving(stamp As String) As String
            SyncLock _Queues
                Return If(_Serving.ContainsKey(stamp), _Serving(stamp), "")
            End SyncLock
        End Function

        ''' <summary>The doctor's queue, in order of time.</summary>
        Public Function Queue(stamp As String) As String()
            SyncLock _Queues
                Return If(_Queues.ContainsKey(stamp), _Queues(stamp).Select(Function(q) q.Patient).ToArray(), {})
            End SyncLock
        End Function

        Private Function Answer(request As HttpListenerRequest, ByRef status As Integer, ByRef type As String) As String
            Dim q = request.QueryString
            Dim command = request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant()
            SyncLock _Queues
                If command = "" Then
                    Return String.Join(vbLf, _Queues.Keys.Union(_Called.Keys).OrderBy(Function(k) k).Select(
                        Function(d) $"{d}: behívva {Called(d)}, rendelőben {Serving(d)}, várakozik {String.Join(" ", Queue(d))}"))
                End If
                Dim stamp = If(q("stamp"), ""), patient = If(q("patientid"), "")
                If Not {"registerpatient", "callnext", "serving"}.Contains(command) OrElse stamp = "" OrElse patient = "" Then
                    status = 400
                    Return $"Ismeretlen parancs vagy hiányzik az orvos (stamp), a beteg (patientid): {command}"
                End If
                If Not _Queues.ContainsKey(stamp) Then _Queues(stamp) = New List(Of (Patient As String, Time As String))
                Dim line = _Queues(stamp)
                line.RemoveAll(Function(x) x.Patient = patient)
                Select Case command
                    Case "registerpatient"
                        line.Add((patient, If(q("time"), "")))
                        line.Sort(Function(a, b) String.CompareOrdinal(a.Time, b.Time))
                        Return $"OK {line.FindIndex(Function(x) x.Patient = patient) + 1}"
                    Case "callnext"
                        _Called(stamp) = patient
                        Dim nxt = If(q("nextpatientid"), "0")
                        If nxt = "0" Then nxt = If(line.Count > 0, line(0).Patient, "")
                        Return $"Behívva: {patient}; következő: {nxt}"
                    Case Else
                        _Serving(stamp) = patient
                        Return "OK"
                End Select
            End SyncLock
        End Function

        ''' <summary>Stops the caller.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _Server.Dispose()
        End Sub
    End Class

    ''' <summary>PatientCaller.exe [port]; default 18100. Enter stops it.</summary>
    Module Program
        Sub Main(args As String())
            Using s As New PatientCaller(If(args.Length > 0, CInt(args(0)), 18100))
                Console.WriteLine($"Patient caller stand-in on {s.Url}; Enter stops it.")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
