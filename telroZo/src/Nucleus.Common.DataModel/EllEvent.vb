Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.DataModel

    ''' <summary>
    ''' Care events of a patient in the EVNT table (PID the patient's root, EVG the two-letter
    ''' group such as 'CV' or 'IN', EVT the one-letter type, DTM the date, REF the record it
    ''' belongs to, KEY, CMT comment, STA state, Prx practice).
    ''' </summary>
    Public Class EllEvent

        ''' <summary>Adds an event in state 0 and returns its EID (-1 on error).</summary>
        Public Shared Function SaveNewEvent(client As DBClient, root As Long, group As String, type As String, [date] As Date, ref As Long, key As String, comment As String, praxis As Integer) As Long
            Return client.RunSqlCmdID("INSERT INTO EVNT (PID,EVG,EVT,DTM,REF,[KEY],CMT,STA,Prx) VALUES (@PID,@EVG,@EVT,@DTM,@REF,@KEY,@CMT,0,@Prx)",
                "@PID", root, "@EVG", group, "@EVT", type, "@DTM", [date], "@REF", ref, "@KEY", key, "@CMT", If(comment, ""), "@Prx", praxis)
        End Function

    End Class

End Namespace
