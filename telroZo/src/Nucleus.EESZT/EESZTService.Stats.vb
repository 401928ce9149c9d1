Namespace telroZo.Nucleus.EESZT

    Partial Public Class EESZTService

        ''' <summary>The statistics of the session's EESZT tasks (one for the whole program).</summary>
        Public Shared ReadOnly Property STATS As New TaskStats

        ''' <summary>
        ''' Counts the EESZT tasks of the session by kind and outcome. With a
        ''' <see cref="Logger"/> set each counted task is also written to the log.
        ''' </summary>
        Public Class TaskStats

            Private ReadOnly _lock As New Object
            Private ReadOnly _Sent As New Dictionary(Of String, Integer)
            Private ReadOnly _Failed As New Dictionary(Of String, Integer)

            ''' <summary>Where the counted tasks are logged (Nothing = not logged).</summary>
            Public Property Logger As Action(Of String)

            ''' <summary>Counts a processed task of kind <paramref name="taskType"/>; result &lt; 0 = failed.</summary>
            Public Sub Count(taskType As String, result As Integer, refId As Long)
                Dim line As String
                SyncLock _lock
                    Dim d = If(result < 0, _Failed, _Sent)
                    Dim n As Integer
                    d.TryGetValue(If(taskType, ""), n)
                    d(If(taskType, "")) = n + 1
                    line = $"EESZT {taskType} ({refId}): {If(result < 0, "sikertelen", "elküldve")}; {Summary()}"
                End SyncLock
                Logger?.Invoke(line)
            End Sub

            ''' <summary>The counts so far: "KS 3/1, BS 2/0" (sent/failed per kind), "" before any task.</summary>
            Public Function Summary() As String
                SyncLock _lock
                    Return String.Join(", ", _Sent.Keys.Union(_Failed.Keys).OrderBy(Function(k) k).
                        Select(Function(k) $"{k} {If(_Sent.ContainsKey(k), _Sent(k), 0)}/{If(_Failed.ContainsKey(k), _Failed(k), 0)}"))
                End SyncLock
            End Function

        End Class

    End Class

End Namespace
