Imports System.Globalization
Imports System.Text
Imports telroZo.DBConn

Namespace telroZo.Nucleus.nedRecept

    ''' <summary>
    ''' The medication bookkeeping of the prescriptions: the Receptek rows that tie a prescription
    ''' record to the sheets it is written on (Type "A" with Status 0 the permanent therapy, FromID/ToID
    ''' the sheets it runs from/to; "T" acute; "A" with Status 1 a permanent drug marked for printing
    ''' on a sheet, as a web-room request taken onto it is; Status 0 open, bit 1 prescribed (the on-call service writes it
    ''' with the prescription, printing sets it), bit 2 reported; Printed the print or send; Nap
    ''' the days supplied), the eRecept sends (EESZTTasks "RS") and the supply dates in Gyogyszereles
    ''' (ELLATVA, yyyy.MM.dd, the day the patient has the drug until).
    ''' </summary>
    Partial Public Class Gyogyszereles

        ''' <summary>Only derived (alias) classes are made.</summary>
        Protected Sub New()
        End Sub

        Private Shared Function Db() As DBClient
            Return NucleusApplication.NucleusApp.DBConn?.DBClient
        End Function

        Private Shared Function Count(sql As String, ParamArray args() As Object) As Integer
            Dim v = Db()?.RunParametricScalar(sql, args)
            Return If(v Is Nothing OrElse IsDBNull(v), 0, CInt(v))
        End Function

        ''' <summary>The prescription record was printed or sent as eRecept on any sheet.</summary>
        Public Shared Function HasPrintedOrSent(id As Long) As Boolean
            Return Count("SELECT COUNT(*) FROM Receptek WHERE RecordID=@ID AND Printed IS NOT NULL", "@ID", id) > 0 OrElse
                   Count("SELECT COUNT(*) FROM EESZTTasks WHERE TaskType='RS' AND RefID IN (SELECT ID FROM Receptek WHERE RecordID=@ID)", "@ID", id) > 0
        End Function

        ''' <summary>The prescription record was printed or sent; <paramref name="printed"/> gets the last print day (today when never printed).</summary>
        Public Shared Function HasPrintedOrSent(id As Long, ByRef printed As Date) As Boolean
            printed = Today
            Dim v = Db()?.RunParametricScalar("SELECT MAX(Printed) FROM Receptek WHERE RecordID=@ID", "@ID", id)
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then printed = CDate(v)
            Return HasPrintedOrSent(id)
        End Function

        ''' <summary>The prescription record was printed or sent from sheet <paramref name="parent"/>.</summary>
        Public Shared Function HasPrintedOrSent(id As Long, parent As Long) As Boolean
            Return Count("SELECT COUNT(*) FROM Receptek WHERE RecordID=@ID AND Parent=@P AND Printed IS NOT NULL", "@ID", id, "@P", parent) > 0 OrElse
                   Count("SELECT COUNT(*) FROM EESZTTasks WHERE TaskType='RS' AND RefID IN (SELECT ID FROM Receptek WHERE RecordID=@ID AND Parent=@P)", "@ID", id, "@P", parent) > 0
        End Function

        ''' <summary>Some Receptek row still refers to the prescription record.</summary>
        Public Shared Function HasAnyReference(id As Long) As Boolean
            Return Count("SELECT COUNT(*) FROM Receptek WHERE RecordID=@ID", "@ID", id) > 0
        End Function

        ''' <summary>The day the patient <paramref name="root"/> is supplied with drug <paramref name="ttt"/> until (Gyogyszereles); today when unknown or past.</summary>
        Public Shared Function GetEllatottsag(root As Long, ttt As String) As Date
            Dim d = ReadEllatva(root, ttt)
            Return If(d > Today, d, Today)
        End Function

        Private Shared Function HasTable() As Boolean
            Dim conn = NucleusApplication.NucleusApp.DBConn
            Return conn IsNot Nothing AndAlso conn.IsTableExists("Gyogyszereles")
        End Function

        Private Shared Function ReadEllatva(root As Long, ttt As String) As Date
            If Not HasTable() Then Return Date.MinValue
            Dim v = Db().RunParametricScalar("SELECT MAX(ELLATVA) FROM Gyogyszereles WHERE Root=@R AND OEP_TTT=@T", "@R", root, "@T", If(ttt, ""))
            Dim d As Date
            If v Is Nothing OrElse IsDBNull(v) OrElse Not Date.TryParseExact(CStr(v), "yyyy.MM.dd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return Date.MinValue
            Return d
        End Function

        Private Shared Sub WriteEllatva(root As Long, ttt As String, d As Date)
            If Not HasTable() OrElse String.IsNullOrEmpty(ttt) Then Return
            Dim c = Db()
            If Count("SELECT COUNT(*) FROM Gyogyszereles WHERE Root=@R AND OEP_TTT=@T", "@R", root, "@T", ttt) > 0 Then
                c.RunParametricSql("UPDATE Gyogyszereles SET ELLATVA=@E WHERE Root=@R AND OEP_TTT=@T", "@E", d.ToString("yyyy.MM.dd"), "@R", root, "@T", ttt)
            Else
                c.RunParametricSql("INSERT INTO Gyogyszereles (Root, OEP_TTT, ELLATVA) VALUES (@R, @T, @E)", "@R", root, "@T", ttt, "@E", d.ToString("yyyy.MM.dd"))
            End If
        End Sub

        ''' <summary>
        ''' Writes prescription <paramref name="id"/> on sheet <paramref name="parent"/>: a Receptek
        ''' row of type <paramref name="tipus"/> (a permanent drug's "A" with Status 1) with the days it supplies, and (with
        ''' <paramref name="ellatas"/>) the patient's supply of <paramref name="ttt"/> moved from
        ''' <paramref name="ettol"/> by <paramref name="napok"/> days. Returns the row's ID (0 on error).
        ''' </summary>
        Public Shared Function UjGyogyszFelir(ellatas As Boolean, id As Long, root As Long, parent As Long, tipus As String, ttt As String, ettol As Date, napok As Integer, ar50k As Boolean) As Long
            Dim c = Db()
            If c Is Nothing Then Return 0
            Dim rid = c.RunSqlCmdID("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, FromID, Nap) VALUES (@ID, @Root, @Parent, @Type, @St, @Parent, @Nap)",
                                    "@ID", id, "@Root", root, "@Parent", parent, "@Type", If(tipus, "T"), "@St", If(tipus = "A", 1, 0), "@Nap", napok)
            If ellatas AndAlso napok > 0 Then WriteEllatva(root, ttt, If(ettol < Today, Today, ettol).AddDays(napok))
            Return rid
        End Function

        ''' <summary>
        ''' Puts prescription <paramref name="id"/> on the patient's permanent list from sheet
        ''' <paramref name="parent"/> (Receptek type "A", open, FromID the sheet).
        ''' <paramref name="felirva"/> is the print day when already printed (Nothing = not yet).
        ''' </summary>
        Public Shared Function UjAllGyogyszer(id As Long, root As Long, parent As Long, napok As Integer, felirva As Object) As Long
            Dim c = Db()
            If c Is Nothing Then Return 0
            Dim printed As Object = If(felirva Is Nothing OrElse IsDBNull(felirva), DBNull.Value, felirva)
            Return c.RunSqlCmdID("INSERT INTO Receptek (RecordID, Root, Parent, Type, Status, Printed, FromID, Nap) VALUES (@ID, @Root, @Parent, 'A', 0, @Printed, @Parent, @Nap)",
                                 "@ID", id, "@Root", root, "@Parent", parent, "@Printed", printed, "@Nap", napok)
        End Function

        ''' <summary>
        ''' Removes the not yet printed Receptek rows of prescription <paramref name="id"/> written on
        ''' sheet <paramref name="parent"/>, takes their days back from the patient's supply, and
        ''' returns the supply day that remains.
        ''' </summary>
        Public Shared Function TorolGyogyszFelir(id As Long, root As Long, parent As Long) As Date
            Dim c = Db()
            If c Is Nothing Then Return Today
            Dim ttt = NucleusApplication.NucleusApp.DBConn.GetRecordKey(id)
            Dim nap = c.RunParametricScalar("SELECT SUM(Nap) FROM Receptek WHERE RecordID=@ID AND Parent=@P AND (Type<>'A' OR Status<>0) AND Printed IS NULL AND Status>=0", "@ID", id, "@P", parent)
            c.RunParametricSql("DELETE FROM Receptek WHERE RecordID=@ID AND Parent=@P AND Printed IS NULL AND Status>=0 AND (Type<>'A' OR Status<>0 OR FromID<>@P OR FromID IS NULL)", "@ID", id, "@P", parent)
            c.RunParametricSql("DELETE FROM Receptek WHERE RecordID=@ID AND Parent=@P AND Type='A' AND FromID=@P AND Printed IS NULL AND Status=0 AND (SELECT COUNT(*) FROM Receptek X WHERE X.RecordID=@ID)>1", "@ID", id, "@P", parent)
            Dim ell = ReadEllatva(root, ttt)
            If ell <> Date.MinValue AndAlso nap IsNot Nothing AndAlso Not IsDBNull(nap) AndAlso CInt(nap) > 0 Then
                ell = ell.AddDays(-CInt(nap))
                WriteEllatva(root, ttt, ell)
            End If
            Return If(ell > Today, ell, Today)
        End Function

        ''' <summary>The permanent therapy of prescription <paramref name="id"/> starts on sheet <paramref name="parent"/> and supplies <paramref name="napok"/> days.</summary>
        Public Shared Function SetTherapyStart(id As Long, parent As Long, napok As Integer) As Boolean
            Dim c = Db()
            Return c IsNot Nothing AndAlso c.RunParametricSql("UPDATE Receptek SET FromID=@P, Nap=@Nap WHERE RecordID=@ID AND Type='A' AND ToID IS NULL", "@P", parent, "@Nap", napok, "@ID", id)
        End Function

        ''' <summary>The permanent therapy of prescription <paramref name="id"/> ends on sheet <paramref name="parent"/> (leaves the permanent list).</summary>
        Public Shared Function SetTherapyEnd(id As Long, parent As Long) As Boolean
            Dim c = Db()
            Return c IsNot Nothing AndAlso c.RunParametricSql("UPDATE Receptek SET ToID=@P WHERE RecordID=@ID AND Type='A' AND ToID IS NULL", "@P", parent, "@ID", id)
        End Function

        ''' <summary>
        ''' The drugs prescribed on a sheet (VizsgalatiLap.FelirtGyogyszerList: name, dosage,
        ''' quantity) as text for documents, one "name /quantity/: dosage" line each; with
        ''' <paramref name="rtf"/> as an RTF document.
        ''' </summary>
        Public Shared Function FormatAktGyszerList(list As DataTable, rtf As Boolean) As String
            Dim lines As New List(Of String)
            If list IsNot Nothing Then
                For Each r As DataRow In list.Rows
                    Dim f = r.ItemArray.Select(Function(v) If(IsDBNull(v), "", CStr(v).Trim())).ToArray()
                    lines.Add(f(0) & If(f.Length > 2 AndAlso f(2) <> "", $" /{f(2)}/", "") & If(f.Length > 1 AndAlso f(1) <> "", $": {f(1)}", ""))
                Next
            End If
            If Not rtf Then Return String.Join(vbCrLf, lines)
            Dim sb As New StringBuilder(GyszerLists.RtfHead)
            For Each l In lines
                sb.Append(GyszerLists.RtfText(l)).Append("\par ")
            Next
            Return sb.Append("}").ToString()
        End Function

    End Class

End Namespace
