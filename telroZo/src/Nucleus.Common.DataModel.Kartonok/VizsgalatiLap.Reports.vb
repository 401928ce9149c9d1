Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>
        ''' The exam sheets (root, place of care) opened between the two days (yyyyMMdd) in
        ''' practice <paramref name="praxis"/> (0 = every practice) at the surgery
        ''' (_ELL_HELY "1"; an empty or unknown place counts as "1") or, with
        ''' <paramref name="rendeloben"/> False, at the patient's home (_ELL_HELY "2").
        ''' </summary>
        Private Shared Function Ellatasok(praxis As Integer, firstDay As String, lastDay As String, rendeloben As Boolean) As List(Of Long)
            Dim result As New List(Of Long)
            Dim dt = NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT K.Root, D.XML FROM Kartonok K INNER JOIN Data D ON K.RecordID=D.ID WHERE K.Type='VizsgalatiLap' AND K.DateOpen BETWEEN @First AND @Last AND (@Prx=0 OR K.Prx=@Prx)",
                "@First", firstDay, "@Last", lastDay, "@Prx", praxis)
            If dt Is Nothing Then Return result
            For Each r As DataRow In dt.Rows
                Dim rec As New DataXml(If(IsDBNull(r(1)), "", CStr(r(1))))
                Dim hely = (CStr(rec("_ELL_HELY")) & "1").Substring(0, 1)
                If Not "1234A".Contains(hely) Then hely = "1"
                If hely = If(rendeloben, "1", "2") Then result.Add(Convert.ToInt64(r(0)))
            Next
            Return result
        End Function

        ''' <summary>The patients (distinct roots) seen at the surgery, or with <paramref name="rendeloben"/> False at home, between the two days (yyyyMMdd).</summary>
        Public Shared Function Ellatottak(praxis As Integer, firstDay As String, lastDay As String, rendeloben As Boolean) As Integer
            Return Ellatasok(praxis, firstDay, lastDay, rendeloben).Distinct().Count()
        End Function

        ''' <summary>The exam sheets (cases) at the surgery, or with <paramref name="rendeloben"/> False at home, between the two days (yyyyMMdd).</summary>
        Public Shared Function Esetszam(praxis As Integer, firstDay As String, lastDay As String, rendeloben As Boolean) As Integer
            Return Ellatasok(praxis, firstDay, lastDay, rendeloben).Count
        End Function

    End Class

End Namespace
