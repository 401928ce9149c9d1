Imports telroZo.Common.Models
Imports telroZo.DBConn

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    ''' <summary>The reads the cards' lists share: EESZT marks, documents and prescriptions.</summary>
    Friend Module KartonData

        ''' <summary>The database client.</summary>
        Friend ReadOnly Property Db As DBClient
            Get
                Return NucleusApplication.NucleusApp.DBConn.DBClient
            End Get
        End Property

        ''' <summary>A database value as text ("" for NULL).</summary>
        Friend Function Txt(v As Object) As String
            Return If(v Is Nothing OrElse IsDBNull(v), "", Convert.ToString(v))
        End Function

        ''' <summary>
        ''' The EESZT mark of a record from the state of its tasks (EESZTTasks.Status of the task
        ''' of kind <paramref name="taskType"/> on <paramref name="refId"/>, or on the ids the
        ''' subquery <paramref name="refIn"/> gives): "X" sent, "!" failed, <paramref name="waiting"/>
        ''' while queued and <paramref name="none"/> when there is no task. An eKatalógus entry ("KS")
        ''' counts from its last deletion ("KD") on.
        ''' </summary>
        Friend Function EESZTMark(taskType As String, refId As Long, none As String, waiting As String, Optional refIn As String = Nothing) As String
            Dim st = Db.RunSqlToList("SELECT Status FROM EESZTTasks WHERE TaskType=@Type AND RefID" & If(refIn Is Nothing, "=@Ref", " IN (" & refIn & ")") &
                                     If(taskType = "KS", Global.telroZo.Nucleus.EESZT.EESZTService.SinceKatDelete, ""),
                                     "@Type", taskType, "@Ref", refId)
            If st Is Nothing OrElse st.Count = 0 Then Return none
            If st.Contains("1") Then Return "X"
            If st.Contains("-1") Then Return "!"
            Return waiting
        End Function

        ''' <summary>Sets a record's EESZT mark, coloured as the sending results show it (green sent, red failed).</summary>
        Friend Sub SetMark(rec As EESZTRec, mark As String)
            rec.EESZT.Value = mark
            If mark = "X" OrElse mark = "!" Then
                rec.EESZT.BackColor = If(mark = "X", Color.Green, Color.Red)
                rec.EESZT.ForeColor = Color.White
            End If
        End Sub

        ''' <summary>
        ''' The documents of the patient <paramref name="root"/>, newest first, chosen by the
        ''' table's document filter: "A vizs…" those of the sheet <paramref name="parent"/> (none before it is saved),
        ''' "" or "Minden…" all of them, anything else those of that document type.
        ''' </summary>
        Friend Function Dokumentumok(root As Long, parent As Long, filter As String) As List(Of RecordView)
            filter = If(filter, "")
            Dim where = "Root=@Root"
            If filter.StartsWith("A vizs") Then
                where &= " AND Parent=@Parent AND Parent<>0"
            ElseIf filter <> "" AndAlso Not filter.StartsWith("Minden") Then
                where &= " AND DocType=@Type"
            End If
            Dim dt = Db.RunSqlToTable("SELECT ID, Created, DocType, Description FROM Dokumentumok WHERE " & where & " ORDER BY Created DESC, ID DESC",
                                      "@Root", root, "@Parent", parent, "@Type", filter)
            Dim list As New List(Of RecordView)
            If dt Is Nothing Then Return list
            For Each r As DataRow In dt.Rows
                list.Add(New DokumentumRec(CLng(r("ID")), If(IsDBNull(r("Created")), Nothing, r("Created")), Txt(r("DocType")), Txt(r("Description"))))
            Next
            Return list
        End Function

        ''' <summary>
        ''' Prescription rows (ID the prescription's Data record) of the Receptek rows matching
        ''' <paramref name="where"/> (on Receptek R), in the order written; Feliras is the day it was
        ''' printed (else recorded). The EESZT mark follows the profile task ("PR") for permanent
        ''' medication and the eRecept task ("RS") for the others, "V" once it was revoked ("RR").
        ''' </summary>
        Friend Function Gyogyszerek(where As String, ParamArray args() As Object) As List(Of RecordView)
            Dim dt = Db.RunSqlToTable("SELECT D.ID, R.Type, D.Created, R.Printed, D.XML FROM Receptek R INNER JOIN Data D ON R.RecordID=D.ID WHERE " & where & " ORDER BY R.ID", args)
            Dim list As New List(Of RecordView)
            If dt Is Nothing Then Return list
            Dim seen As New HashSet(Of Long)
            For Each r As DataRow In dt.Rows
                Dim id = CLng(r("ID"))
                If Not seen.Add(id) Then Continue For
                Dim allando = Txt(r("Type")) = "A"
                Dim d = If(IsDBNull(r("Printed")), r("Created"), r("Printed"))
                Dim xml = Txt(r("XML"))
                Dim rec As New GyogyszerRec With {.ID = id, .Allando = allando, .Feliras = New FieldView(If(IsDBNull(d), "", CDate(d).ToString("yyyy.MM.dd"))),
                    .Gyogyszer = New FieldView(NucleusApplication.GyszerNev(xml)),
                    .Mennyiseg = New FieldView(XmlFunctions.GetXMLAttribute(xml, "MENNYISEG")), .Adagolas = New FieldView(XmlFunctions.GetXMLAttribute(xml, "DOZIS"))}
                Dim revoked = Not allando AndAlso EESZTMark("RR", id, "", "", "SELECT ID FROM Receptek WHERE RecordID=@Ref") = "X"
                SetMark(rec, If(allando, EESZTMark("PR", id, "", "?"), If(revoked, "V", EESZTMark("RS", id, "", "+", "SELECT ID FROM Receptek WHERE RecordID=@Ref"))))
                list.Add(rec)
            Next
            Return list
        End Function

    End Module

End Namespace
