Imports telroZo.Common.nedForms
Imports telroZo.Common.nedForms.Controls
Imports telroZo.Nucleus.Common

Namespace telroZo.Nucleus.Common.DataModel.Kartonok

    Partial Public Class VizsgalatiLap

        ''' <summary>"yyyy.MM.dd HH:mm (first diagnosis)" of an earlier card: its creation and its Diagnozis record's XML (Nothing/DBNull: the time alone).</summary>
        Private Shared Function HistoryLabel(created As Object, diagXml As Object) As String
            Dim t = If(IsDBNull(created), "", CDate(created).ToString("yyyy.MM.dd HH:mm"))
            If diagXml Is Nothing OrElse IsDBNull(diagXml) Then Return t
            Return t & " (" & XmlFunctions.GetXMLListFirstItemFormatted(CStr(diagXml), "DIAGNOZIS", "{0} - {1}", "BNO", "BNO_NEV") & ")"
        End Function

        ''' <summary>
        ''' Shows in a popup at <paramref name="target"/> what the patient <paramref name="root"/>
        ''' had earlier:
        ''' <list type="bullet">
        ''' <item>for the attendances table (_MEGJELENESEK) the chosen exam sheet as RTF;</item>
        ''' <item>for a button (e.g. "RegiVizsglapok") the patient's earlier cards of the window's
        ''' kind, each as RTF;</item>
        ''' <item>for a field (or a table, e.g. DIAGNOZIS) its values on the patient's 15 latest
        ''' earlier cards of the window's kind (the record of the panel's type; a rich text field
        ''' by its "_" plain twin), each with the card's time and first diagnosis; a diagnosis
        ''' list can be taken over.</item>
        ''' </list>
        ''' Nothing is shown when there is nothing earlier.
        ''' </summary>
        Public Shared Sub ShowHistoryPopup(root As Long, panel As nedFormPanel, target As Control)
            If panel Is Nothing OrElse target Is Nothing Then Return
            Dim db = KartonData.Db
            Dim table = If(TryCast(target, nedTableView), TryCast(target.Parent, nedTableView))
            Dim field = If(table IsNot Nothing, table.Name, target.Name)
            Dim form = TryCast(panel.FindForm(), nedForm)
            Dim recID = If(form?.RecID, 0L)
            Dim kind = If(recID > 0, KartonData.Txt(db.RunParametricScalar("SELECT Type FROM Kartonok WHERE RecordID=@ID", "@ID", recID)), "")
            If kind = "" Then kind = "VizsgalatiLap"
            Const diagJoin = " LEFT JOIN Data D2 ON D2.Root=K.RecordID AND D2.RecordType='Diagnozis'"

            If field = "_MEGJELENESEK" OrElse TypeOf target Is ButtonBase Then
                Dim dt As DataTable
                If field = "_MEGJELENESEK" Then
                    Dim sel = If(table?.SelectedID, 0L)
                    If sel <= 0 Then Return
                    dt = db.RunSqlToTable("SELECT K.RecordID, D1.Created, D2.XML FROM Kartonok K INNER JOIN Data D1 ON D1.ID=K.RecordID" & diagJoin & " WHERE K.RecordID=@ID", "@ID", sel)
                Else
                    dt = db.RunSqlToTable("SELECT TOP(15) K.RecordID, D1.Created, D2.XML FROM Kartonok K INNER JOIN Data D1 ON D1.ID=K.RecordID" & diagJoin &
                                          " WHERE K.Root=@Root AND K.Type=@Type AND (@Rec=0 OR K.RecordID<@Rec) ORDER BY D1.Created DESC", "@Root", root, "@Type", kind, "@Rec", recID)
                End If
                Dim rows = If(dt?.Rows.Cast(Of DataRow)(), Enumerable.Empty(Of DataRow)()).
                    Select(Function(r) {HistoryLabel(r("Created"), r("XML")), GetVizsgLapRtf(root, CLng(r("RecordID")), 0, "Arial", 9)}).ToList()
                If rows.Count = 0 Then Return
                Dim values(rows.Count - 1, 1) As String
                For i = 0 To rows.Count - 1
                    values(i, 0) = rows(i)(0)
                    values(i, 1) = rows(i)(1)
                Next
                NucleusApplication.ShowPopup(New FieldHistoryCtlRtf(target, values), target)
                Return
            End If

            If TypeOf target Is RichTextBox Then field = "_" & field
            Dim hist = db.RunSqlToTable("SELECT TOP(15) D3.XML AS XML3, D2.XML AS XML2, D1.Created FROM Kartonok K INNER JOIN Data D1 ON D1.ID=K.RecordID" & diagJoin &
                                        " INNER JOIN Data D3 ON D3.Root=K.RecordID AND D3.RecordType=@RecType WHERE K.Root=@Root AND K.Type=@Type AND (@Rec=0 OR D3.ID<@Rec) ORDER BY D1.Created DESC",
                                        "@RecType", panel.RecordType, "@Root", root, "@Type", kind, "@Rec", panel.RecordID)
            If hist Is Nothing Then Return
            Dim found As New List(Of String())
            For Each r As DataRow In hist.Rows
                Dim xml3 = KartonData.Txt(r("XML3"))
                Dim value As String, listXml = ""
                If field = "DIAGNOZIS" Then
                    listXml = "<Record DIAGNOZIS="""">" & XmlFunctions.GetXMLListItemNode(xml3, "Record", field) & "</Record>"
                    value = String.Concat(XmlFunctions.GetXMLAllListItemsFormatted(listXml, "DIAGNOZIS", "{0} - {1}", "BNO", "BNO_NEV").
                                          Select(Function(l) If(l.Length > 55, l.Substring(0, 55) & "...", l) & vbCrLf))
                Else
                    value = XmlFunctions.GetXMLAttribute(xml3, field)
                End If
                If Not String.IsNullOrEmpty(value) Then found.Add({HistoryLabel(r("Created"), r("XML2")), value, listXml})
            Next
            If found.Count = 0 Then Return
            Dim vals(found.Count - 1, 2) As String
            For i = 0 To found.Count - 1
                For j = 0 To 2
                    vals(i, j) = found(i)(j)
                Next
            Next
            NucleusApplication.ShowPopup(New FieldHistoryCtl(target, vals, 230), target)
        End Sub

    End Class

End Namespace
