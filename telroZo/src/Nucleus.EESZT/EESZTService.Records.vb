Imports System.Net
Imports System.Text
Imports telroZo.Nucleus.Common.DataModel

Namespace telroZo.Nucleus.EESZT

    Partial Public Class EESZTService

        ''' <summary>
        ''' What a task submits: the record it belongs to as a Record element (its row's columns
        ''' and its XML's attributes and elements) with the patient's TAJ, and its image (the
        ''' stored document: the structured EESZTDoc record <paramref name="imgId"/>, else the
        ''' document of that Dokumentumok ID with its report's values, an RTF document's "text")
        ''' as a Document element; a DS, and a BS queued without an image, sends its document as its image. The record is
        ''' the XMLSD row of PA, PO, SZ, the DIAG row of PB, PK, the Receptek row of RS (with its
        ''' drug's data), the Dokumentumok row of DS, BS and XS (a referral and a structured
        ''' document are stored documents) and the Data row otherwise.
        ''' </summary>
        Friend Shared Function TaskRecord(taskType As String, refId As Long, imgId As Long) As XElement
            Dim db = NucleusApplication.NucleusApp.DBConn
            Dim src As String() = RecordSource(taskType)
            Dim rec As New XElement("Record")
            Dim root As Long = 0
            Dim t = If(db.IsTableExists(src(0)), db.DBClient.RunSqlToTable($"SELECT * FROM {src(0)} WHERE {src(1)}=@ID", "@ID", Math.Abs(refId)), Nothing)
            If t IsNot Nothing AndAlso t.Rows.Count > 0 Then
                For Each c As DataColumn In t.Columns
                    Dim v = t.Rows(0)(c)
                    If IsDBNull(v) Then Continue For
                    If c.ColumnName.Equals(src(2), StringComparison.OrdinalIgnoreCase) Then root = Convert.ToInt64(v)
                    If c.ColumnName.Equals("XML", StringComparison.OrdinalIgnoreCase) Then
                        AddXml(rec, CStr(v))
                    ElseIf Not c.ColumnName.Equals("LargeXml", StringComparison.OrdinalIgnoreCase) Then
                        rec.SetAttributeValue(c.ColumnName, If(TypeOf v Is Date, CDate(v).ToString("yyyy.MM.dd HH:mm"), Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
                    End If
                Next
                If taskType = "RS" Then AddXml(rec, Convert.ToString(db.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE ID=@ID", "@ID", t.Rows(0)("RecordID"))))
            End If
            If imgId = 0 AndAlso taskType = "BS" Then imgId = refId
            If imgId > 0 Then
                Dim doc As New XElement("Document")
                Dim x = db.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE ID=@ID AND RecordType='EESZTDoc'", "@ID", imgId)
                Dim d = If(x Is Nothing, db.DBClient.RunSqlToRow("SELECT Description, DocType, ArchiveFile, ReportRecordID FROM Dokumentumok WHERE ID=@ID", "@ID", imgId), Nothing)
                If x IsNot Nothing Then AddXml(doc, Convert.ToString(x))
                If d IsNot Nothing Then
                    For i = 0 To 2
                        If Not IsDBNull(d(i)) Then doc.SetAttributeValue({"Description", "DocType", "ArchiveFile"}(i), If(i = 2, IO.Path.GetFileName(CStr(d(i))), CStr(d(i))))
                    Next
                    If Not IsDBNull(d(3)) Then AddXml(doc, Convert.ToString(db.DBClient.RunParametricScalar("SELECT XML FROM Data WHERE ID=@ID", "@ID", d(3))))
                End If
                rec.Add(doc)
            End If
            Dim taj = If(root > 0, Person.GetTAJ(root), "")
            If taj = "" Then taj = If(rec.Descendants("Beteg").FirstOrDefault()?.@TAJ, If(rec.@TAJ, ""))
            rec.SetAttributeValue("TAJ", If(taj = "", Nothing, taj))
            Return rec
        End Function

        ''' <summary>The table, key column and patient column of a task's record.</summary>
        Private Shared Function RecordSource(taskType As String) As String()
            Select Case taskType
                Case "PA", "PO", "SZ" : Return {"XMLSD", "XID", "PID"}
                Case "PB", "PK" : Return {"DIAG", "DID", "PID"}
                Case "RS" : Return {"Receptek", "ID", "Root"}
                Case "DS", "BS", "XS" : Return {"Dokumentumok", "ID", "Root"}
                Case Else : Return {"Data", "ID", "Root"}
            End Select
        End Function

        ''' <summary>Adds the attributes and elements of stored XML to <paramref name="target"/> (unparsable text as its value).</summary>
        Private Shared Sub AddXml(target As XElement, xml As String)
            If String.IsNullOrWhiteSpace(xml) Then Return
            Try
                Dim x = XElement.Parse(xml)
                If x.Name.LocalName = "Record" Then
                    For Each a In x.Attributes()
                        target.SetAttributeValue(a.Name, a.Value)
                    Next
                    target.Add(x.Elements())
                Else
                    target.Add(x)
                End If
            Catch ex As Xml.XmlException
                target.Add(New XElement("Text", xml))
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the outcome of a task where the front-ends read it: the task's row in EETD (kind,
        ''' record, state 1 sent / -1 failed, image, EESZT identifier) and a line of EETL with
        ''' EESZT's answer or error, when the front-end's upgrades made those tables.
        ''' </summary>
        Private Shared Sub LogEETD(taskType As String, refId As Long, imgId As Long, result As Integer, eid As String, message As String, user As String)
            Dim db = NucleusApplication.NucleusApp.DBConn
            If db Is Nothing OrElse Not db.IsTableExists("EETD") Then Return
            Dim eed = db.DBClient.RunParametricScalar("SELECT EED FROM EETD WHERE ETY=@T AND REF=@R", "@T", taskType, "@R", refId)
            If eed Is Nothing OrElse IsDBNull(eed) Then
                eed = db.DBClient.RunSqlCmdID("INSERT INTO EETD (ETY,REF,DTM,STA,EEP,EID) VALUES (@T,@R,@Now,@S,@I,@E)",
                                              "@T", taskType, "@R", refId, "@Now", Date.Now, "@S", result, "@I", imgId, "@E", If(result > 0, eid, Nothing))
            Else
                db.RunParametricSql("UPDATE EETD SET DTM=@Now, STA=@S, EEP=@I, EID=COALESCE(@E, EID) WHERE EED=@EED",
                                    "@Now", Date.Now, "@S", result, "@I", imgId, "@E", If(result > 0, eid, Nothing), "@EED", eed)
            End If
            If db.IsTableExists("EETL") Then
                db.RunParametricSql("INSERT INTO EETL (EED,UID,RES,ERR,DTM) VALUES (@EED,@U,@Res,@Err,@Now)",
                                    "@EED", eed, "@U", Left(If(user, ""), 15), "@Res", result, "@Err", Left(If(message, ""), 1000), "@Now", Date.Now)
            End If
        End Sub

        ''' <summary>
        ''' Shows EESZT's answer of <paramref name="taskType"/> as HTML: a table of its items (the
        ''' eProfile's entries with their take-over, edit and delete links, about:get_EID,
        ''' about:edt_EID_VER, about:del_EID_VER) and the fields of their documents; the answer's
        ''' own Html when it has no items, Nothing when neither.
        ''' </summary>
        Friend Shared Function AnswerHtml(taskType As String, ans As XElement) As String
            Dim items = ans.Elements("Item").ToList()
            If items.Count = 0 Then Return CStr(ans.Element("Html"))
            Dim sb As New StringBuilder("<!DOCTYPE html><html><body style=""font-family: Segoe UI"">")
            If CStr(ans.Element("Message")) <> "" Then sb.Append("<p>").Append(WebUtility.HtmlEncode(CStr(ans.Element("Message")))).Append("</p>")
            sb.Append("<table border=""1"" cellspacing=""0"" cellpadding=""3""><tr>")
            For Each a In items(0).Attributes()
                sb.Append("<th>").Append(WebUtility.HtmlEncode(a.Name.LocalName)).Append("</th>")
            Next
            sb.Append("</tr>")
            For Each it In items
                sb.Append("<tr>")
                For Each a In it.Attributes()
                    sb.Append("<td>").Append(WebUtility.HtmlEncode(a.Value)).Append("</td>")
                Next
                If taskType = "PG" Then sb.Append($"<td><a href=""about:get_{it.@EID}"">átvétel</a> <a href=""about:edt_{it.@EID}_{it.@Ver}"">módosítás</a> <a href=""about:del_{it.@EID}_{it.@Ver}"">törlés</a></td>")
                sb.Append("</tr>")
            Next
            sb.Append("</table>")
            For Each leaf In items.SelectMany(Function(i) i.Elements().SelectMany(Function(d) d.DescendantsAndSelf())).Where(Function(d) Not d.HasElements)
                sb.Append("<p><b>").Append(WebUtility.HtmlEncode(leaf.Name.LocalName)).Append("</b>: ").Append(WebUtility.HtmlEncode(leaf.Value))
                For Each a In leaf.Attributes()
                    sb.Append($" {WebUtility.HtmlEncode(a.Name.LocalName)}={WebUtility.HtmlEncode(a.Value)}")
                Next
                sb.Append("</p>")
            Next
            Return sb.Append("</body></html>").ToString()
        End Function

    End Class

End Namespace
