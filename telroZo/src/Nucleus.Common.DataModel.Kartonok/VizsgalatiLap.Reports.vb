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

        ''' <summary>
        ''' The exam sheets opened between the two days (yyyyMMdd) in practice
        ''' <paramref name="praxis"/> (0 = every practice), by day: RecordID (the sheet), ROOT (the
        ''' patient), DateOpen. The NEAK reports read each sheet's record for what they send.
        ''' </summary>
        Private Shared Function Lapok(praxis As Integer, firstDay As String, lastDay As String) As DataTable
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT RecordID, Root AS ROOT, DateOpen FROM Kartonok WHERE Type='VizsgalatiLap' AND DateOpen BETWEEN @First AND @Last AND (@Prx=0 OR Prx=@Prx) ORDER BY DateOpen, RecordID",
                "@First", firstDay, "@Last", lastDay, "@Prx", praxis)
        End Function

        ''' <summary>The sheets of the ambulatory log (A_100) of the period: RecordID, ROOT, DateOpen (see <see cref="Lapok"/>).</summary>
        Public Shared Function AMBJelentes(praxis As Integer, firstDay As String, lastDay As String) As DataTable
            Return Lapok(praxis, firstDay, lastDay)
        End Function

        ''' <summary>The sheets the EU report of the period is made from: RecordID, ROOT, DateOpen (see <see cref="Lapok"/>).</summary>
        Public Shared Function EUJelentes(praxis As Integer, firstDay As String, lastDay As String) As DataTable
            Return Lapok(praxis, firstDay, lastDay)
        End Function

        ''' <summary>
        ''' The sheets of the B300 report between the two days (yyyyMMdd): RecordID (the sheet),
        ''' ROOT (the patient), RecordKey (the patient's register number, "Ambuláns" for an
        ''' outpatient card), XML1 (the sheet's record), XML2 (the patient's 'SzemAdatok' record),
        ''' DateOpen; by day.
        ''' </summary>
        Public Shared Function B300Jelentes(praxis As Integer, firstDay As String, lastDay As String) As DataTable
            Return NucleusApplication.NucleusApp.DBConn.DBClient.RunSqlToTable(
                "SELECT K.RecordID, K.Root AS ROOT, R.RecordKey, D1.XML AS XML1, D2.XML AS XML2, K.DateOpen FROM Kartonok K " &
                "INNER JOIN Data D1 ON D1.ID=K.RecordID LEFT JOIN Data R ON R.ID=K.Root " &
                "LEFT JOIN Data D2 ON D2.Root=K.Root AND D2.RecordType='SzemAdatok' " &
                "WHERE K.Type='VizsgalatiLap' AND K.DateOpen BETWEEN @First AND @Last AND (@Prx=0 OR K.Prx=@Prx) ORDER BY K.DateOpen, K.RecordID",
                "@First", firstDay, "@Last", lastDay, "@Prx", praxis)
        End Function

    End Class

End Namespace
